' Represents a ShareFile folder deserialised from JSON and exposes it through iKHShareFolder,
' building its listings and full path lazily on first use. The response's child list is split by
' DataType into files and subfolders. If the response had no children, ProcessChildren fetches the
' folder again through ShareFileClass.ShareFolder. Subfolders become full folder objects via
' KHShare.GetFolder, while file entries are used directly as iKHShareFile. The full path is built
' by walking parent ids upward, and sharing, file requests, URLs and recent-file searches all
' delegate to the shared KHShare connection with this folder's Id.
Imports System.Web.Script.Serialization
Friend Class cShareFileFolder
    Implements iKHShareFolder

    Public Property FileCount As Integer
    Public Property Name As String
    Public Property FileName As String
    Public Property MetaData As String
    Public Property DataType As String
    Public Property Id As String
    Public Property Info As cShareFileInfo
    Public Property Children As List(Of cShareFileChild)
    Public Property Path As String
    Public Property Parent As cShareFileParent

    ''' <summary>
    ''' The result is cached after the first read, so later changes to Children are not seen. When
    ''' Children is Nothing, FindAll throws and an empty list is cached instead.
    ''' </summary>
    Public ReadOnly Property Files As List(Of cShareFileChild)
        Get
            If moFiles IsNot Nothing Then Return moFiles
            Try
                moFiles = Children.FindAll(Function(oChild) oChild.DataType = "ShareFile.Api.Models.File")
            Catch
                moFiles = New List(Of cShareFileChild)
            End Try
            Return moFiles
        End Get
    End Property
    Private moFiles As List(Of cShareFileChild)

    ''' <summary>
    ''' Uses the same caching and empty-on-Nothing rule as Files, but matches the folder type name.
    ''' </summary>
    Public ReadOnly Property ChildFolders As List(Of cShareFileChild)
        Get
            If moChildFolders IsNot Nothing Then Return moChildFolders
            Try
                moChildFolders = Children.FindAll(Function(oChild) oChild.DataType = "ShareFile.Api.Models.Folder")
            Catch
                moChildFolders = New List(Of cShareFileChild)
            End Try
            Return moChildFolders
        End Get
    End Property
    Private moChildFolders As List(Of cShareFileChild)

    ''' <summary>
    ''' The serializer's length limit is lifted to Int32.MaxValue so that large responses with many
    ''' children still deserialise. Any failure, including Nothing input, returns Nothing.
    ''' </summary>
    Public Shared Function NewFolder(sResponseString As String) As cShareFileFolder
        Dim oJSS As JavaScriptSerializer

        oJSS = New JavaScriptSerializer
        NewFolder = Nothing

        Try
            sResponseString = sResponseString.Replace("odata.metadata", "MetaData")
            sResponseString = sResponseString.Replace("odata.type", "DataType")

            oJSS.MaxJsonLength = Int32.MaxValue
            NewFolder = oJSS.Deserialize(Of cShareFileFolder)(sResponseString)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Fills both KH lists in one pass, so reading either KHChildFolders or KHFiles first prepares
    ''' the other as well.
    ''' </summary>
    Private Sub ProcessChildren()
        Dim oShareFileFolder As cShareFileFolder
        Dim oFolderChild As cShareFileChild
        Dim oKHFolder As iKHShareFolder
        Dim oKHFile As iKHShareFile

        moKHChildFolders = New List(Of iKHShareFolder)
        moKHFiles = New List(Of iKHShareFile)

        ' A refetch happens only when the response carried no children. A failed fetch leaves
        ' Children Nothing, which Files and ChildFolders turn into empty lists. If either of those
        ' was read earlier, its cached list is used and the refetched children are ignored.
        If Children Is Nothing Then
            oShareFileFolder = Nothing
            Try
                oShareFileFolder = TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).ShareFolder(Id, True)
            Catch
            End Try
            If oShareFileFolder IsNot Nothing Then
                Children = oShareFileFolder.Children
            Else
                Children = Nothing
            End If
        End If

        ' Each subfolder costs one GetFolder lookup, and whatever GetFolder returns is added to
        ' the list.
        For Each oFolderChild In ChildFolders
            oKHFolder = KHCitrixShareFileConnection.KHShare.GetFolder(oFolderChild.Id)
            moKHChildFolders.Add(oKHFolder)
        Next

        For Each oFolderChild In Files
            oKHFile = oFolderChild
            moKHFiles.Add(oKHFile)
        Next
    End Sub
    Private moKHChildFolders As List(Of iKHShareFolder)
    Private moKHFiles As List(Of iKHShareFile)

    ''' <summary>
    ''' Walks from this folder upward, prepending each non-empty name with a backslash separator.
    ''' Example: a folder named Reports whose parent is Clients, and Clients has no parent id, gives
    ''' Clients\Reports. The walk stops at an empty parent id or when KHShare is Nothing.
    ''' </summary>
    Private Sub ProcessFullPath()
        Dim oFolder As iKHShareFolder
        Dim sFullPath As String

        sFullPath = String.Empty
        oFolder = Me

        Do Until oFolder Is Nothing
            If oFolder.KHFolderName IsNot Nothing Then
                If Not String.IsNullOrEmpty(oFolder.KHFolderName) Then
                    If Not String.IsNullOrEmpty(sFullPath) Then sFullPath = "\" & sFullPath
                    sFullPath = oFolder.KHFolderName & sFullPath
                End If
            End If
            If oFolder.KHParentId Is Nothing Then
                oFolder = Nothing
            ElseIf String.IsNullOrEmpty(oFolder.KHParentId) Then
                oFolder = Nothing
            ElseIf KHCitrixShareFileConnection.KHShare Is Nothing Then
                oFolder = Nothing
            Else
                oFolder = KHCitrixShareFileConnection.KHShare.GetFolder(oFolder.KHParentId)
            End If
        Loop

        msKHFullPath = sFullPath
    End Sub
    ''' <summary>
    ''' Nothing means not yet computed; after the first computation KHFullPath ensures it holds at
    ''' least an empty string.
    ''' </summary>
    Private msKHFullPath As String = Nothing

    ''' <summary>
    ''' If KHShare is not a ShareFileClass, TryCast yields Nothing and this call throws
    ''' NullReferenceException; the same holds for the other delegating members here.
    ''' </summary>
    Public Sub Share() Implements iKHShareFolder.Share
        TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).DoShare(KHFolderId, KHFolderName)
    End Sub

    ''' <summary>
    ''' Returns whatever ShareRequest produces, with this folder's Id as the target.
    ''' </summary>
    Public Function RequestFiles(bEmailThroughAPI As Boolean, sTitle As String, sBody As String, sUsers As List(Of String)) As iKHRequest Implements iKHShareFolder.RequestFiles
        RequestFiles = TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).ShareRequest(bEmailThroughAPI, KHFolderId, sTitle, sBody, sUsers)
    End Function

    Public Function KHFolderAccessURL() As String Implements iKHShareFolder.KHFolderAccessURL
        Return TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).KHFolderAccessURL(KHFolderId)
    End Function

    Public Function KHFolderPermissionsURL() As String Implements iKHShareFolder.KHFolderPermissionsURL
        Return TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).KHFolderPermissionsURL(KHFolderId)
    End Function


    Public ReadOnly Property KHFolderId As String
        Get
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' Mirrors cShareFileChild.KHParentId: an empty string, never Nothing, signals the top of the
    ''' chain, which ends the walk in ProcessFullPath.
    ''' </summary>
    Public ReadOnly Property KHParentId As String Implements iKHShareFolder.KHParentId
        Get
            If Parent Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(Parent.Id) Then Return String.Empty
            Return Parent.Id
        End Get
    End Property

    Public ReadOnly Property KHFolderName() As String Implements iKHShareFolder.KHFolderName
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Computed once and then cached, including an empty result, so renames of ancestors made later
    ''' are not reflected.
    ''' </summary>
    Public ReadOnly Property KHFullPath As String Implements iKHShareFolder.KHFullPath
        Get
            If msKHFullPath IsNot Nothing Then Return msKHFullPath
            ProcessFullPath()
            If msKHFullPath Is Nothing Then msKHFullPath = String.Empty
            If String.IsNullOrEmpty(msKHFullPath) Then msKHFullPath = String.Empty
            Return msKHFullPath
        End Get
    End Property

    Public ReadOnly Property KHServerPath As String Implements iKHShareFolder.KHServerPath
        Get
            Return Path
        End Get
    End Property

    ''' <summary>
    ''' Built lazily by ProcessChildren; see that method for when a refetch happens.
    ''' </summary>
    Public ReadOnly Property KHChildFolders As List(Of iKHShareFolder) Implements iKHShareFolder.KHChildFolders
        Get
            If moKHChildFolders IsNot Nothing Then Return moKHChildFolders
            ProcessChildren()
            Return moKHChildFolders
        End Get
    End Property

    Public ReadOnly Property KHFiles As List(Of iKHShareFile) Implements iKHShareFolder.KHFiles
        Get
            If moKHFiles IsNot Nothing Then Return moKHFiles
            ProcessChildren()
            Return moKHFiles
        End Get
    End Property

    ''' <summary>
    ''' Each capability check reports False when the response had no Info block.
    ''' </summary>
    Public ReadOnly Property KHCanAddFolder As Boolean Implements iKHShareFolder.KHCanAddFolder
        Get
            If Info Is Nothing Then Return False
            Return Info.CanAddFolder
        End Get
    End Property

    Public ReadOnly Property KHCanDeleteFiles As Boolean Implements iKHShareFolder.KHCanDeleteFiles
        Get
            If Info Is Nothing Then Return False
            Return Info.CanDeleteChildItems
        End Get
    End Property

    Public ReadOnly Property KHCanDownload As Boolean Implements iKHShareFolder.KHCanDownload
        Get
            If Info Is Nothing Then Return False
            Return Info.CanDownload
        End Get
    End Property

    Public ReadOnly Property KHCanUpload As Boolean Implements iKHShareFolder.KHCanUpload
        Get
            If Info Is Nothing Then Return False
            Return Info.CanUpload
        End Get
    End Property

    Public Function GrantAccessToEmails(sEmails As List(Of String)) As List(Of String) Implements iKHShareFolder.GrantAccessToEmails
        Return sEmails
    End Function

    ''' <summary>
    ''' Any exception from the search is swallowed and Nothing is returned. This includes the case
    ''' where KHShare is not a ShareFileClass and the TryCast result is Nothing.
    ''' </summary>
    Public Function KHRecentFiles(dFromDate As Date) As iKHSearchResults Implements iKHShareFolder.KHRecentFiles
        Dim oResult As cShareFileQueryResult

        oResult = Nothing

        Try
            oResult = TryCast(KHCitrixShareFileConnection.KHShare, ShareFileClass).RecentlyChangedFiles(KHFolderId, dFromDate)
        Catch
        End Try

        Return oResult
    End Function
End Class
