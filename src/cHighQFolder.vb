' Models a remote folder record and its list wrapper, exposing it through iKHShareFolder. Dates
' use the same text format as cHighQFile, and child folders and files are fetched lazily from the
' HighQClass instance in KHHighQConnection.KHShare, then cached on the instance. Add and delete
' rights come from the nested cHighQPermission, while several other interface members return fixed
' values. The access URL and group lookup also go through the shared connection.
Imports System.Globalization
Class cHighQFolder
    Implements iKHShareFolder
    Public Property name As String
    Public Property parentFolderID As String
    Public Property accessInherited As Integer
    Public Property id As String
    Public Property createddate As String
    Public Property modifieddate As String
    Public Property child As String

    Public Property createdby As cHighQUser
    Public Property modifiedby As cHighQUser

    Public Property location As String
    Public Property permission As cHighQPermission

    ''' <summary>
    ''' Parses createddate in the same pattern as cHighQFile; empty or unparsable text gives
    ''' Date.MinValue, and the setter drops seconds.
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
    ''' Same rule as CreatedDateDate, applied to modifieddate.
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

    ''' <summary>
    ''' Nothing means not loaded yet. After the first successful read it holds a list, possibly
    ''' empty, which is returned on every later read.
    ''' </summary>
    Private moChildFolders As List(Of iKHShareFolder) = Nothing
    Public ReadOnly Property KHChildFolders As List(Of iKHShareFolder) Implements iKHShareFolder.KHChildFolders
        Get
            If moChildFolders IsNot Nothing Then Return moChildFolders

            Try

                ' Besides an exception, a Nothing result from GetChildFolders also leaves the
                ' cache unset, so the next read asks again.
                moChildFolders = TryCast(KHHighQConnection.KHShare, HighQClass).GetChildFolders(Me.id)

            Catch

            End Try

            ' After a failure an empty list is returned but not cached, so a later read fetches
            ' again.
            If moChildFolders Is Nothing Then Return New List(Of iKHShareFolder)
            ' The cached list itself is returned, so a caller that changes it changes what later
            ' reads see.
            Return moChildFolders
        End Get
    End Property

    Private moChildFiles As List(Of iKHShareFile) = Nothing
    Public ReadOnly Property KHFiles As List(Of iKHShareFile) Implements iKHShareFolder.KHFiles
        Get
            ' Same caching rule as KHChildFolders: the first result is kept, and a failure gives
            ' an empty list that is not kept.
            If moChildFiles IsNot Nothing Then Return moChildFiles

            Try

                ' A Nothing result here is treated like a failure and is not cached either.
                moChildFiles = TryCast(KHHighQConnection.KHShare, HighQClass).GetChildFiles(Me.id)

            Catch

            End Try

            If moChildFiles Is Nothing Then Return New List(Of iKHShareFile)
            ' As with KHChildFolders, callers share the cached list object.
            Return moChildFiles
        End Get
    End Property

    Public Function KHFolderAccessURL() As String Implements iKHShareFolder.KHFolderAccessURL
        ' Passes KHFolderId, so a folder without an id is looked up with an empty string.
        Return TryCast(KHHighQConnection.KHShare, HighQClass).KHFolderAccessURL(Me.KHFolderId)
    End Function

    ''' <summary>
    ''' Not part of iKHShareFolder; it maps a missing id to an empty string so callers never get
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property KHFolderId As String
        Get
            If String.IsNullOrEmpty(Me.id) Then Return String.Empty
            Return Me.id
        End Get
    End Property


    Public ReadOnly Property KHFolderName As String Implements iKHShareFolder.KHFolderName
        Get
            If String.IsNullOrEmpty(Me.name) Then Return String.Empty
            Return Me.name
        End Get

    End Property

    Public Function KHFolderPermissionsURL() As String Implements iKHShareFolder.KHFolderPermissionsURL
        Return String.Empty
    End Function

    Public ReadOnly Property KHFullPath As String Implements iKHShareFolder.KHFullPath
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property KHParentId As String Implements iKHShareFolder.KHParentId
        Get
            Return String.Empty
        End Get

    End Property

    Public ReadOnly Property KHServerPath As String Implements iKHShareFolder.KHServerPath
        Get
            Return String.Empty
        End Get

    End Property

    Public Function RequestFiles(bEmailThroughAPI As Boolean, sTitle As String, sBody As String, sUsers As List(Of String)) As iKHRequest Implements iKHShareFolder.RequestFiles
        Return Nothing
    End Function

    Public Sub Share() Implements iKHShareFolder.Share

    End Sub

    ''' <summary>
    ''' Derived from addEditAllFiles: a missing permission object or a value of zero gives False,
    ''' and any other value, negative included, gives True.
    ''' </summary>
    Public ReadOnly Property KHCanAddFolder As Boolean Implements iKHShareFolder.KHCanAddFolder
        Get
            If permission Is Nothing Then Return False
            If permission.addEditAllFiles = 0 Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Same rule as KHCanAddFolder, using the delete flag.
    ''' </summary>
    Public ReadOnly Property KHCanDeleteFiles As Boolean Implements iKHShareFolder.KHCanDeleteFiles
        Get
            If permission Is Nothing Then Return False
            If permission.delete = 0 Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always True, without consulting permission.
    ''' </summary>
    Public ReadOnly Property KHCanDownload As Boolean Implements iKHShareFolder.KHCanDownload
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always True, without consulting permission.
    ''' </summary>
    Public ReadOnly Property KHCanUpload As Boolean Implements iKHShareFolder.KHCanUpload
        Get
            Return True
        End Get
    End Property

    Public Function GrantAccessToEmails(sEmails As System.Collections.Generic.List(Of String)) As System.Collections.Generic.List(Of String) Implements iKHShareFolder.GrantAccessToEmails

        ' The group lookup is made with this folder on every call, and the same list object that
        ' was passed in is returned.
        Dim groupid As String = TryCast(KHHighQConnection.KHShare, HighQClass).GetFolderGroup(Me)


        Return sEmails

    End Function

    Public Function KHRecentFiles(dFromDate As Date) As iKHSearchResults Implements iKHShareFolder.KHRecentFiles
        Return Nothing
    End Function
End Class

''' <summary>
''' Wrapper for a deserialized folder array; MyFolders returns a new interface-typed list on each
''' read, and an empty one when the array is missing or empty.
''' </summary>
Class cHighQFolderList
    Public Property folder As cHighQFolder()

    Public ReadOnly Property MyFolders As List(Of iKHShareFolder)
        Get

            If folder Is Nothing Then Return New List(Of iKHShareFolder)
            If folder.Count = 0 Then Return New List(Of iKHShareFolder)

            Dim objList As New List(Of iKHShareFolder)
            objList.AddRange(folder.ToList)
            Return objList

        End Get
    End Property
End Class
