' Represents one file or folder entry from a ShareFile JSON response and exposes it through
' iKHShareFile. NewChild renames the odata.metadata and odata.type keys to MetaData and DataType
' before deserialising, so those values land in ordinary properties. DataType then decides which
' identifier addresses the entry. Download, rename, delete and link creation all go through the
' shared KHCitrixShareFileConnection.KHShare, cast to ShareFileClass. A successful download path
' is kept on the instance so later download calls return at once.
Imports System.Web.Script.Serialization
Imports KHNetworkSecurity
Friend Class cShareFileChild
    Implements iKHShareFile

    ''' <summary>
    ''' Any exception, including one from calling Replace on a Nothing string, is swallowed and
    ''' Nothing is returned, so callers must check the result.
    ''' </summary>
    Public Shared Function NewChild(sResponseString As String) As cShareFileChild
        Dim oJSS As JavaScriptSerializer

        oJSS = New JavaScriptSerializer
        NewChild = Nothing

        Try
            ' The replacement works on the raw text, so every occurrence in the response is
            ' renamed, nested objects such as Parent included.
            sResponseString = sResponseString.Replace("odata.metadata", "MetaData")
            sResponseString = sResponseString.Replace("odata.type", "DataType")

            NewChild = oJSS.Deserialize(Of cShareFileChild)(sResponseString)
        Catch
        End Try
    End Function

    Public Property Hash As String
    Public Property VirusStatus As String
    Public Property Name As String
    Public Property FileName As String
    Public Property Id As String
    Public Property StreamID As String
    Public Property MetaData As String
    Public Property DataType As String
    Public Property url As String
    Public Property Parent As cShareFileParent
    ''' <summary>
    ''' A Date set to Nothing holds DateTime.MinValue, which KHModificationDate treats as unset.
    ''' </summary>
    Public Property CreationDate As Date = Nothing
    Public Property CreatorNameShort As String
    Public Property ClientCreatedDate As Date = Nothing
    Public Property ClientModifiedDate As Date = Nothing

    ''' <summary>
    ''' The base temp folder comes from CreateATempFolder on first read and is kept in
    ''' msDownloadFolder. Each read then builds a new subfolder path named after the current tick
    ''' count, passes it to NetworkSecurity.DirectoryCreate and returns it, so separate downloads
    ''' get separate folders.
    ''' </summary>
    ReadOnly Property DownloadFolder As String
        Get
            If String.IsNullOrEmpty(msDownloadFolder) Then
                msDownloadFolder = CreateATempFolder(True)
            End If

            Dim sFolder As String
            sFolder = IO.Path.Combine(msDownloadFolder, DateTime.Now.Ticks.ToString)
            NetworkSecurity.DirectoryCreate(sFolder)
            Return sFolder
        End Get
    End Property
    Private msDownloadFolder As String = Nothing


    ''' <summary>
    ''' Gives an empty string rather than Nothing when there is no parent or parent id, so callers
    ''' need only an emptiness test.
    ''' </summary>
    ReadOnly Property KHParentId As String Implements iKHShareFile.KHParentId
        Get
            If Parent Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(Parent.Id) Then Return String.Empty
            Return Parent.Id
        End Get
    End Property

    Public ReadOnly Property KHFileName As String Implements iKHShareFile.KHFileName
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Entries typed as files are addressed by StreamID; every other type, folders included, is
    ''' addressed by Id.
    ''' </summary>
    Public ReadOnly Property KHFileId As String Implements iKHShareFile.KHFileId
        Get
            If DataType = "ShareFile.Api.Models.File" Then Return StreamID
            Return Id
        End Get
    End Property

    Public ReadOnly Property KHCreator As String Implements iKHShareFile.KHCreator
        Get
            If String.IsNullOrEmpty(CreatorNameShort) Then Return String.Empty
            Return CreatorNameShort
        End Get
    End Property

    ''' <summary>
    ''' Without a parent id it returns Nothing; otherwise the parent is resolved through
    ''' KHShare.GetFolder on the read.
    ''' </summary>
    Public ReadOnly Property KHParent() As iKHShareFolder Implements iKHShareFile.KHParent
        Get
            If moKHParent IsNot Nothing Then Return moKHParent
            If Parent Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(Parent.Id) Then Return Nothing

            Return KHCitrixShareFileConnection.KHShare.GetFolder(Parent.Id)
        End Get
    End Property
    Private moKHParent As iKHShareFolder = Nothing

    ''' <summary>
    ''' Once a path has been recorded this returns True with no network call. Otherwise DownloadFile
    ''' saves into a fresh DownloadFolder, and the path it reports is stored only on success, so a
    ''' failed attempt can be retried.
    ''' </summary>
    Public Function KHDownload() As Boolean Implements iKHShareFile.KHDownload
        Dim sDownloadedTo As String = String.Empty

        If msKHDownloadedTo IsNot Nothing Then Return True
        Dim bDownloaded As Boolean = TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).DownloadFile(KHFileId, DownloadFolder, KHFileName, sDownloadedTo)

        If bDownloaded Then msKHDownloadedTo = sDownloadedTo
        Return bDownloaded
    End Function

    ReadOnly Property KHDownloadedTo As String Implements iKHShareFile.KHDownloadedTo
        Get
            If msKHDownloadedTo Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(msKHDownloadedTo) Then Return String.Empty
            Return msKHDownloadedTo
        End Get
    End Property
    ''' <summary>
    ''' Stays Nothing until a download succeeds, and serves as the already-downloaded marker checked
    ''' by KHDownload.
    ''' </summary>
    Private msKHDownloadedTo As String = Nothing

    ''' <summary>
    ''' Prefers the client modified date. When that is MinValue it falls back to CreationDate, which
    ''' may itself be MinValue.
    ''' </summary>
    Public ReadOnly Property KHModificationDate As Date Implements iKHShareFile.KHModificationDate
        Get
            If ClientModifiedDate = Nothing Then Return CreationDate
            Return ClientModifiedDate
        End Get
    End Property

    ''' <summary>
    ''' Returns what RenameFile gives back; this instance's own Name is not changed here.
    ''' </summary>
    Public Function KHRename(sNewName As String) As iKHShareFile Implements iKHShareFile.KHRename
        Return TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).RenameFile(Me, sNewName)
    End Function

    ''' <summary>
    ''' Delete and link creation pass StreamID directly rather than KHFileId.
    ''' </summary>
    Public Function KHDelete() As Boolean Implements iKHShareFile.KHDelete
        Return TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).DeleteFile(StreamID)
    End Function

    Public Function KHCreateLink(sEmails As List(Of FileShareRecipient)) As String Implements iKHShareFile.KHCreateLink
        Return TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).ShareCreateLink(StreamID, sEmails)
    End Function
End Class
