' Contracts for a file-sharing service client: a connection object holds host, credential and
' proxy settings, logs in and out, exposes an authorisation header, and hands out folder and file
' objects by ID. Folders expose their child folders, files, permission flags, sharing, file
' requests and grants of access by email. Files expose metadata, download, rename, delete and link
' creation. Two events let the hosting code take part in a call: one supplies an authorisation
' code and one decides whether a large upload goes ahead.
Imports KHNetworkSecurity.KHNetworkSecurityInterfaces

Public Interface iKHShare

	ReadOnly Property RootURL() As String
	ReadOnly Property AuthorisationURL() As String

	Property Hostname() As String
	Property Username() As String
	Property Password() As String
       Property ClientID() As String
       Property ClientSecret() As String
       Property SiteID() As String

       Property Domain() As String
	Property ProxyType() As KHFileShareInterfaces.ProxyTypes
	Property ProxyServer() As String
	Property ProxyPort() As Integer


	ReadOnly Property Expired() As Boolean

	Function Login() As Boolean
	Sub Logout()
	ReadOnly Property AuthorisationHeader() As String

	Function SharingRootFolder() As iKHShareFolder
	Function GetFolder(ByVal sId As String) As iKHShareFolder
	Function GetFile(ByVal sId As String) As iKHShareFile
       Function UploadFile(ByVal sFolderID As String, ByVal sLocalPath As String, ByVal sTitle As String, ByVal sDescription As String) As List(Of iKHShareFile)
       Function CreateFolder(ByVal sParentID As String, ByVal sName As String, ByVal sDescription As String) As iKHShareFolder

	''' <summary>
	''' These take a folder ID, while the matching members on iKHShareFolder take none and so need a
	''' folder object first.
	''' </summary>
	Function KHFolderAccessURL(ByVal sFolderID As String) As String
       Function KHFolderPermissionsURL(ByVal sFolderID As String) As String

       ''' <summary>
       ''' Events cannot return values, so a handler passes the code back by assigning the ByRef
       ''' sCode argument.
       ''' </summary>
       Event GetAuthorisationKey(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String, ByRef sCode As String)
       ''' <summary>
       ''' A handler signals its decision by assigning the ByRef bContinue argument.
       ''' </summary>
       Event LargeFileUpload(ByVal sFile As String, ByRef bContinue As Boolean)

End Interface

Public Interface iKHShareFile

	ReadOnly Property KHFileId() As String
	ReadOnly Property KHParentId() As String
	ReadOnly Property KHFileName() As String
	ReadOnly Property KHParent() As iKHShareFolder

	ReadOnly Property KHCreator() As String
	ReadOnly Property KHModificationDate() As Date

	Function KHDownload() As Boolean

	''' <summary>
	''' Returns a file object rather than nothing, so callers use the returned value after a rename.
	''' </summary>
	Function KHRename(ByVal sNewName As String) As iKHShareFile

	Function KHDelete() As Boolean
       Function KHCreateLink(ByVal sEmails As List(Of FileShareRecipient)) As String

	ReadOnly Property KHDownloadedTo() As String

   End Interface

Public Interface iKHShareFolder

	ReadOnly Property KHParentId() As String
	ReadOnly Property KHFolderName() As String
	ReadOnly Property KHFullPath() As String
	ReadOnly Property KHServerPath() As String
	ReadOnly Property KHChildFolders() As List(Of iKHShareFolder)
	ReadOnly Property KHFiles() As List(Of iKHShareFile)
	Function KHRecentFiles(ByVal dFromDate As Date) As iKHSearchResults

	Function KHFolderAccessURL() As String
       Function KHFolderPermissionsURL() As String

       Sub Share()
       Function RequestFiles(ByVal bEmailThroughAPI As Boolean, ByVal sTitle As String, ByVal sBody As String, ByVal sUsers As List(Of String)) As iKHRequest
	ReadOnly Property KHCanAddFolder() As Boolean
	ReadOnly Property KHCanDeleteFiles() As Boolean
	ReadOnly Property KHCanDownload() As Boolean
	ReadOnly Property KHCanUpload() As Boolean
       ''' <summary>
       ''' Takes and returns lists of email strings.
       ''' </summary>
       Function GrantAccessToEmails(ByVal sEmails As List(Of String)) As List(Of String)

End Interface
