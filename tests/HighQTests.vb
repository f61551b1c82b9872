Imports System.IO
Imports Xunit

''' <summary>
''' Each "HighQ" job, run as a host program runs it, against the HighQ stand-in.
''' </summary>
Public Class HighQTests

    ''' <summary>
    ''' A signed-in connection, the newest one, so that the items it hands out go through it.
    ''' </summary>
    Private Function SignedIn(Optional sSiteID As String = Nothing, Optional iUser As Integer = 0) As iKHShare
        Dim oConnection As iKHShare = HighQShare(If(sSiteID, "site-" & Guid.NewGuid().ToString("N")), iUser).FileShareConnection
        AddHandler oConnection.GetAuthorisationKey, AddressOf SignInAtUrl
        Assert.True(oConnection.Login())
        Return oConnection
    End Function

    ''' <summary>
    ''' A new folder under the site's root folder, with its id.
    ''' </summary>
    Private Function NewFolder(oConnection As iKHShare) As String
        Dim sName As String = "Client Docs " & Guid.NewGuid().ToString("N")
        ' The parent id comes from the root folder's name; the folder CreateFolder returns is not
        ' used, and its id is looked up by name on the next line.
        oConnection.CreateFolder(HighQFolderId(oConnection.SharingRootFolder().KHFolderName), sName, "made by a test")
        Return HighQFolderId(sName)
    End Function

    Private Function Upload(oConnection As iKHShare, sFolderId As String, sName As String, sText As String) As iKHShareFile
        ' UploadFile returns a collection, and Single fails the test unless exactly one file came
        ' back; title and details are left empty.
        Return oConnection.UploadFile(sFolderId, LocalFile(sName, sText), "", "").Single()
    End Function

    <Fact>
    Public Sub LoginNeedsACodeAndAnExpiredShareSignsInAgain()
        Dim oShare As FileShare = HighQShare("site-login")
        Dim oConnection As iKHShare = oShare.FileShareConnection
        ' With no GetAuthorisationKey handler there is no code to sign in with, so Login returns
        ' False.
        Assert.False(oConnection.Login())
        AddHandler oConnection.GetAuthorisationKey, AddressOf SignInAtUrl
        Assert.True(oConnection.Login())
        ' Logout leaves the connection expired, which sets up the re-sign-in below.
        oConnection.Logout()
        Assert.True(oConnection.Expired)

        ' The handler goes on FileShareHandler's shared event because GetDisconnectedFileShare
        ' signs in again itself. It is removed in Finally so it can't reach other tests, which run
        ' one at a time.
        AddHandler FileShareHandler.GetAuthorisationKey, AddressOf SignInAtUrl
        Try
            Dim oAgain As FileShare = FileShareHandler.GetDisconnectedFileShare("", "", oShare.FileShareName, "HighQ", 2, "", "", "")
            Assert.Same(oShare, oAgain)
            Assert.NotSame(oConnection, oAgain.FileShareConnection)
            Assert.False(oAgain.FileShareConnection.Expired)
        Finally
            RemoveHandler FileShareHandler.GetAuthorisationKey, AddressOf SignInAtUrl
        End Try
    End Sub

    <Fact>
    Public Sub SharingRootFolderFindsOrMakesTheSite()
        Dim sSite As String = "site-" & Guid.NewGuid().ToString("N")
        Dim oFirst As iKHShare = SignedIn(sSite)
        ' The site is made under a culture whose month names aren't English.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Assert.Equal(sSite, oFirst.SharingRootFolder().KHFolderName)
        Finally
            ' The thread culture outlives the test, so it is put back even when the assertion
            ' fails.
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
        Dim iSiteId As Integer
        ' After the site is found or made, SiteID holds its numeric id.
        Assert.True(Integer.TryParse(oFirst.SiteID, iSiteId))

        Dim oSecond As iKHShare = SignedIn(sSite)
        Assert.Equal(sSite, oSecond.SharingRootFolder().KHFolderName)
        Assert.Equal(oFirst.SiteID, oSecond.SiteID)
        Dim oSite As Object = CType(State()("HighQ")("Sites"), Object()).Single(Function(s) s("sitename") = sSite)
        Assert.True(Date.TryParseExact(oSite("startdate"), "dd MMM yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing))

        ' Passing the numeric site id in place of a name must reach the same site.
        Assert.Equal(sSite, SignedIn(oFirst.SiteID).SharingRootFolder().KHFolderName)
    End Sub

    <Fact>
    Public Sub GetFolderListsChildrenAndRights()
        Dim oConnection As iKHShare = SignedIn()
        Dim oRoot As iKHShareFolder = oConnection.SharingRootFolder()
        Dim sFolderId As String = NewFolder(oConnection)
        oConnection.CreateFolder(sFolderId, "Inner", "")
        Upload(oConnection, sFolderId, "a.txt", "x")

        Dim oFolder As iKHShareFolder = oConnection.GetFolder(sFolderId)
        Assert.Equal({"Inner"}, oFolder.KHChildFolders.Select(Function(f) f.KHFolderName))
        Assert.Equal({"a.txt"}, oFolder.KHFiles.Select(Function(f) f.KHFileName))
        ' The root allows adding folders but not deleting files; the new folder allows both.
        Assert.True(oRoot.KHCanAddFolder)
        Assert.False(oRoot.KHCanDeleteFiles)
        Assert.True(oFolder.KHCanAddFolder And oFolder.KHCanDeleteFiles)
    End Sub

    <Fact>
    Public Sub GetFileShowsTheModifierBeforeTheCreator()
        Dim sSite As String = "site-" & Guid.NewGuid().ToString("N")
        Dim oConnection As iKHShare = SignedIn(sSite)
        Dim sFolderId As String = NewFolder(oConnection)
        ' Going back to the start of the current minute and one more second keeps the range valid
        ' even if the modification date is cut to whole minutes. For example, at 10:15:42 this
        ' gives 10:14:59.
        Dim dBefore As Date = Date.Now.AddSeconds(-Date.Now.Second - 1)
        Dim sId As String = Upload(oConnection, sFolderId, "report.txt", "first").KHFileId

        Dim oFile As iKHShareFile = oConnection.GetFile(sId)
        Assert.Equal("report.txt", oFile.KHFileName)
        Assert.Equal("Hannah Holder", oFile.KHCreator)
        Assert.InRange(oFile.KHModificationDate, dBefore, Date.Now)
        Assert.Equal(sFolderId, oFile.KHParentId)
        ' KHParent must resolve to the same folder that GetFolder returns for KHParentId.
        Assert.Equal(oConnection.GetFolder(sFolderId).KHFolderName, oFile.KHParent.KHFolderName)

        Dim oOther As iKHShare = SignedIn(sSite, 1)
        Upload(oOther, sFolderId, "report.txt", "second")
        Assert.Equal("Mark Modifier", oOther.GetFile(sId).KHCreator)
    End Sub

    <Fact>
    Public Sub DownloadWritesTheUploadedBytes()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFile As iKHShareFile = Upload(oConnection, NewFolder(oConnection), "down.txt", "bytes to fetch")
        Assert.True(oFile.KHDownload())
        Assert.Equal("bytes to fetch", File.ReadAllText(oFile.KHDownloadedTo))
    End Sub

    <Fact>
    Public Sub UploadOfANameTheFolderHoldsAddsAVersion()
        Dim oConnection As iKHShare = SignedIn()
        Dim sFolderId As String = NewFolder(oConnection)
        Dim sId As String = Upload(oConnection, sFolderId, "notes.txt", "one").KHFileId
        ' Uploading a name the folder already holds must give the same file id rather than a
        ' second file.
        Assert.Equal(sId, Upload(oConnection, sFolderId, "notes.txt", "two").KHFileId)

        Dim oFile As iKHShareFile = oConnection.GetFolder(sFolderId).KHFiles.Single()
        Assert.True(oFile.KHDownload())
        Assert.Equal("two", File.ReadAllText(oFile.KHDownloadedTo))
        Assert.Equal(2, CType(State()("HighQ")("Items"), Object()).Single(Function(i) i("Id") = sId)("Versions"))
    End Sub

    <Fact>
    Public Sub CreateFolderMakesAChildFolder()
        Dim oConnection As iKHShare = SignedIn()
        Dim sParentId As String = NewFolder(oConnection)
        Assert.Equal("Child", oConnection.CreateFolder(sParentId, "Child", "a child").KHFolderName)
    End Sub

    <Fact>
    Public Sub RenameKeepsOneExtension()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFile As iKHShareFile = Upload(oConnection, NewFolder(oConnection), "old.txt", "x")
        ' A new name that already carries the extension must not get a second one, so it stays
        ' "renamed.txt" and not "renamed.txt.txt".
        Assert.Equal("renamed.txt", oFile.KHRename("renamed.txt").KHFileName)
    End Sub

    <Fact>
    Public Sub DeleteEmptiesTheRecycleBinToo()
        Dim oConnection As iKHShare = SignedIn()
        Dim sFolderId As String = NewFolder(oConnection)
        Dim oFile As iKHShareFile = Upload(oConnection, sFolderId, "gone.txt", "x")
        Assert.True(oFile.KHDelete())
        Assert.Empty(oConnection.GetFolder(sFolderId).KHFiles)
        Assert.Empty(CType(State()("HighQ")("Items"), Object()).Where(Function(i) i("Id") = oFile.KHFileId))
    End Sub

    <Fact>
    Public Sub GrantAccessLooksUpTheFoldersGroup()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = oConnection.GetFolder(NewFolder(oConnection))
        Dim oEmails As New List(Of String) From {"ann@client.example"}
        ' GrantAccessToEmails hands back the very list it was given.
        Assert.Same(oEmails, oFolder.GrantAccessToEmails(oEmails))
        ' The folder's group is looked up by its name with spaces as "+". A folder named "Client
        ' Docs abc" is requested as "Client+Docs+abc_FolderAccess", and the request must have
        ' returned 200.
        Assert.Contains($"GET /firm/api/2/groups/{oFolder.KHFolderName.Replace(" ", "+")}_FolderAccess 200", CType(State()("Requests"), Object()))
    End Sub

End Class
