' Models a remote file record, whose string properties hold raw field values and nested cHighQUser
' objects, plus a list wrapper for an array of such records. The iKHShareFile members turn this
' data into the shared interface: dates are parsed from text, a display creator is built from the
' user names, and delete, download, rename and parent lookup are passed to the HighQClass instance
' held in KHHighQConnection.KHShare. A download succeeds at most once per instance and remembers
' where the file went; each attempt lands in a new subfolder of one temporary folder.
Imports System.Globalization
Imports KHNetworkSecurity

Class cHighQFile
    Implements iKHShareFile

    Public Property name As String
    Public Property id As String
    Public Property folderID As String
    Public Property siteid As String
    Public Property createddate As String
    Public Property modifieddate As String
    Public Property type As String
    Public Property originaltype As String
    Public Property location As String
    Public Property createdby As cHighQUser
    Public Property modifiedby As cHighQUser

    ''' <summary>
    ''' Reads createddate as two-digit day, abbreviated invariant month name, four-digit year and
    ''' 24-hour time; empty or unparsable text gives Date.MinValue. The setter writes the same
    ''' pattern, so seconds are dropped.
    ''' </summary>
    Public Property CreatedDateDate As Date
        Get
            Dim myCI As CultureInfo = CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(createddate) Then Return Date.MinValue

            Try

                Return Date.ParseExact(createddate, "dd MMM yyyy HH:mm", myCI)

            Catch ex As Exception

            End Try

            Return Date.MinValue

        End Get
        Set(value As Date)
            createddate = value.ToString("dd MMM yyyy HH:mm", CultureInfo.InvariantCulture)
        End Set
    End Property

    ''' <summary>
    ''' Same format and Date.MinValue fallback as CreatedDateDate, applied to modifieddate.
    ''' </summary>
    Public Property ModifiedDateDate As Date
        Get
            Dim myCI As CultureInfo = CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(modifieddate) Then Return Date.MinValue

            Try

                Return Date.ParseExact(modifieddate, "dd MMM yyyy HH:mm", myCI)

            Catch ex As Exception

            End Try


            Return Date.MinValue

        End Get
        Set(value As Date)
            modifieddate = value.ToString("dd MMM yyyy HH:mm", CultureInfo.InvariantCulture)
        End Set
    End Property

    Private msDownloadFolder As String = Nothing
    ''' <summary>
    ''' The temporary base folder is created once per instance, but every read makes and returns a
    ''' new subfolder named after the current tick count, so two reads give two different folders.
    ''' </summary>
    Public ReadOnly Property DownloadFolder As String
        Get
            If String.IsNullOrEmpty(msDownloadFolder) Then msDownloadFolder = CreateATempFolder(True)
            Dim sFolder As String = IO.Path.Combine(msDownloadFolder, Date.Now.Ticks.ToString)
            NetworkSecurity.DirectoryCreate(sFolder)
            Return sFolder
        End Get
    End Property

    ''' <summary>
    ''' Takes the modifier over the creator, and joins the trimmed first and last names with one
    ''' space: first " Ann " and last "Lee" give "Ann Lee"; only a last name gives just that name.
    ''' </summary>
    Public ReadOnly Property KHCreator As String Implements iKHShareFile.KHCreator
        Get

            Dim objUser As cHighQUser
            If modifiedby IsNot Nothing Then
                objUser = modifiedby
            ElseIf createdby IsNot Nothing Then
                objUser = createdby
            Else
                Return String.Empty
            End If

            Dim sCreator As String = String.Empty

            If Not String.IsNullOrEmpty(objUser.firstname) Then sCreator = objUser.firstname.ToString.Trim
            If Not String.IsNullOrEmpty(objUser.lastname) Then
                If Not String.IsNullOrEmpty(sCreator) Then sCreator += " "
                sCreator += objUser.lastname.ToString.Trim
                sCreator = sCreator.Trim
            End If

            Return sCreator

        End Get
    End Property

    ''' <summary>
    ''' Deletes in two steps; the second call runs only when the first reports success, and its
    ''' result becomes the return value.
    ''' </summary>
    Public Function KHDelete() As Boolean Implements iKHShareFile.KHDelete
        KHDelete = TryCast(KHHighQConnection.KHShare, HighQClass).DeleteFile(Me.id)

        If KHDelete Then
            KHDelete = TryCast(KHHighQConnection.KHShare, HighQClass).DeleteDeletedFile(Me.id)
        End If


    End Function

    Private msKHDownloadedTo As String = Nothing
    Public Function KHDownload() As Boolean Implements iKHShareFile.KHDownload

        Dim sError As String = String.Empty

        ' Once a download has succeeded, later calls return True without fetching again.
        If msKHDownloadedTo IsNot Nothing Then Return True

        ' Reading DownloadFolder here creates a fresh subfolder for every attempt, including ones
        ' that fail.
        KHDownload = TryCast(KHHighQConnection.KHShare, HighQClass).DownloadFile(Me.KHFileId, Me.DownloadFolder, Me.KHFileName, sError)

        ' On success, whatever sError holds after the call is kept as the download location shown
        ' by KHDownloadedTo.
        If KHDownload Then msKHDownloadedTo = sError


    End Function

    ''' <summary>
    ''' Empty until KHDownload has succeeded.
    ''' </summary>
    Public ReadOnly Property KHDownloadedTo As String Implements iKHShareFile.KHDownloadedTo
        Get
            If msKHDownloadedTo Is Nothing Then Return String.Empty
            If String.IsNullOrEmpty(msKHDownloadedTo) Then Return String.Empty

            Return msKHDownloadedTo
        End Get
    End Property

    Public ReadOnly Property KHFileId As String Implements iKHShareFile.KHFileId
        Get
            If String.IsNullOrEmpty(Me.id) Then Return String.Empty
            Return Me.id
        End Get
    End Property

    ''' <summary>
    ''' Appends type as an extension: name "report" with type "pdf" gives "report.pdf". No type
    ''' gives the bare name; no name gives an empty string even when a type is set.
    ''' </summary>
    Public ReadOnly Property KHFileName As String Implements iKHShareFile.KHFileName
        Get
            If String.IsNullOrEmpty(Me.name) Then Return String.Empty
            If String.IsNullOrEmpty(Me.type) Then Return Me.name
            Return Me.name + "." + Me.type
        End Get
    End Property


    Public ReadOnly Property KHModificationDate As Date Implements iKHShareFile.KHModificationDate
        Get
            ' The parsed date has no kind, and ToLocalTime treats such a value as UTC, so the
            ' stored time is shifted by the local offset.
            Return Me.ModifiedDateDate.ToLocalTime
        End Get
    End Property

    Public ReadOnly Property KHParent As iKHShareFolder Implements iKHShareFile.KHParent
        Get
            ' Nothing without a folder id; otherwise the folder is fetched again on every read,
            ' with no caching.
            If String.IsNullOrEmpty(Me.folderID) Then Return Nothing
            Return TryCast(KHHighQConnection.KHShare, HighQClass).GetFolder(Me.folderID)
        End Get
    End Property

    Public ReadOnly Property KHParentId As String Implements iKHShareFile.KHParentId
        Get
            If String.IsNullOrEmpty(Me.folderID) Then Return String.Empty
            Return Me.folderID
        End Get
    End Property

    Public Function KHRename(sNewName As String) As iKHShareFile Implements iKHShareFile.KHRename
        Return TryCast(KHHighQConnection.KHShare, HighQClass).RenameFile(Me, sNewName)
    End Function

    Public Function KHCreateLink(sEmails As System.Collections.Generic.List(Of FileShareRecipient)) As String Implements iKHShareFile.KHCreateLink
        Return String.Empty
    End Function
End Class

''' <summary>
''' Wrapper for a deserialized file array; MyFiles builds a new interface-typed list on every read,
''' and yields an empty list when the array is missing or empty.
''' </summary>
Friend Class cHighQFileList
    Public Property filetotal As Integer
    Public Property file As cHighQFile()

    Public ReadOnly Property MyFiles As List(Of iKHShareFile)
        Get

            If file Is Nothing Then Return New List(Of iKHShareFile)
            If file.Count = 0 Then Return New List(Of iKHShareFile)

            Dim objList As New List(Of iKHShareFile)
            objList.AddRange(file.ToList)
            Return objList

        End Get
    End Property
End Class
