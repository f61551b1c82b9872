Imports System.IO
Imports Xunit

''' <summary>
''' Each "Citrix ShareFile" job, run as a host program runs it, against the ShareFile stand-in.
''' </summary>
Public Class ShareFileTests

    ''' <summary>
    ''' A signed-in connection, the newest one, so that the items it hands out go through it.
    ''' </summary>
    Private Function SignedIn() As iKHShare
        ' Unlike HighQ, no GetAuthorisationKey handler is needed; Login signs in with the share's
        ' own credentials.
        Dim oConnection As iKHShare = ShareFileShare().FileShareConnection
        Assert.True(oConnection.Login())
        Return oConnection
    End Function

    Private Function NewFolder(oConnection As iKHShare) As iKHShareFolder
        ' New folders go under the parent id "allshared" with a unique name, so tests don't see
        ' each other's folders.
        Return oConnection.CreateFolder("allshared", "t-" & Guid.NewGuid().ToString("N"), "made by a test")
    End Function

    Private Function Upload(oConnection As iKHShare, oFolder As iKHShareFolder, sName As String, sText As String) As iKHShareFile
        ' FolderId turns the folder object into the id UploadFile expects; title and details are
        ' filled in here, unlike the HighQ helper.
        Return oConnection.UploadFile(FolderId(oFolder), LocalFile(sName, sText), "title", "details").Single()
    End Function

    <Fact>
    Public Sub LoginRefusesAWrongPasswordAndLogoutExpires()
        Dim oShare As FileShare = ShareFileShare()
        Assert.True(oShare.FileShareConnection.Login())
        Assert.False(oShare.FileShareConnection.Expired)
        ' While the share is signed in, asking for it by name with blank settings must return the
        ' same share object.
        Assert.Same(oShare, FileShareHandler.GetDisconnectedFileShare("acme", "", oShare.FileShareName, "Citrix ShareFile", 1, "", "", ""))
        oShare.FileShareConnection.Logout()
        Assert.True(oShare.FileShareConnection.Expired)

        Dim oWrong As iKHShare = ShareFileShare("wrong").FileShareConnection
        Assert.False(oWrong.Login())
        Assert.True(oWrong.Expired)
    End Sub

    <Fact>
    Public Sub FoldersShowTheirPathsChildrenAndRights()
        Dim oConnection As iKHShare = SignedIn()
        Dim oRoot As iKHShareFolder = oConnection.SharingRootFolder()
        Dim oA As iKHShareFolder = NewFolder(oConnection)
        oConnection.CreateFolder(FolderId(oA), "B", "")
        Upload(oConnection, oA, "a.txt", "in A")

        Dim oReadA As iKHShareFolder = oConnection.GetFolder(FolderId(oA))
        Assert.Equal({"B"}, oReadA.KHChildFolders.Select(Function(f) f.KHFolderName))
        Assert.Equal({"a.txt"}, oReadA.KHFiles.Select(Function(f) f.KHFileName))
        Dim oB As iKHShareFolder = oReadA.KHChildFolders(0)
        Assert.Equal(oRoot.KHFolderName & "\" & oA.KHFolderName & "\B", oB.KHFullPath)
        Assert.Equal($"/allshared/{FolderId(oA)}/{FolderId(oB)}", oB.KHServerPath)
        Assert.Contains(oA.KHFolderName, oRoot.KHChildFolders.Select(Function(f) f.KHFolderName))

        Assert.True(oRoot.KHCanAddFolder)
        ' The root only lets folders be added; the folder made inside a test folder has full file
        ' rights.
        Assert.False(oRoot.KHCanUpload Or oRoot.KHCanDownload Or oRoot.KHCanDeleteFiles)
        Assert.True(oB.KHCanUpload And oB.KHCanDownload And oB.KHCanDeleteFiles)
    End Sub

    <Fact>
    Public Sub GetFileReadsTheFile()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Dim sLocal As String = LocalFile("report.txt", "text")
        Dim sId As String = oConnection.UploadFile(FolderId(oFolder), sLocal, "", "").Single().KHFileId

        Dim oFile As iKHShareFile = oConnection.GetFile(sId)
        Assert.Equal("report.txt", oFile.KHFileName)
        Assert.Equal(sId, oFile.KHFileId)
        Assert.Equal(FolderId(oFolder), oFile.KHParentId)
        Assert.Equal(oFolder.KHFolderName, oFile.KHParent.KHFolderName)
        Assert.Equal("Olive O.", oFile.KHCreator)
        Dim dWritten As Date = File.GetLastWriteTimeUtc(sLocal)
        ' The modification date keeps only whole seconds. So the local write time is cut the same
        ' way before comparing in UTC; a write at 12.34 seconds past the minute compares as 12
        ' seconds.
        Assert.Equal(dWritten.AddTicks(-(dWritten.Ticks Mod TimeSpan.TicksPerSecond)), oFile.KHModificationDate.ToUniversalTime())
        ' An empty id gives Nothing, not an exception.
        Assert.Null(oConnection.GetFile(""))
    End Sub

    <Fact>
    Public Sub DownloadWritesTheUploadedBytes()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFile As iKHShareFile = Upload(oConnection, NewFolder(oConnection), "down.txt", "bytes to fetch")
        Assert.True(oFile.KHDownload())
        Assert.Equal("bytes to fetch", File.ReadAllText(oFile.KHDownloadedTo))
        ' The downloaded copy keeps the file's name on the share.
        Assert.Equal("down.txt", Path.GetFileName(oFile.KHDownloadedTo))
    End Sub

    ''' <summary>
    ''' mbAnswer and msAsked are set by the test and the LargeFileUpload handler, so the test can
    ''' pick the answer and see which file was asked about.
    ''' </summary>
    Private mbAnswer As Boolean
    Private msAsked As String

    ''' <summary>
    ''' The ByRef flag is how the handler tells the upload whether to go on.
    ''' </summary>
    Private Sub AnswerLargeFile(sFile As String, ByRef bContinue As Boolean)
        msAsked = sFile
        bContinue = mbAnswer
    End Sub

    <Fact>
    Public Sub UploadRefusesAMissingFileAndAsksBeforeALargeOne()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Assert.Equal("up.txt", Upload(oConnection, oFolder, "up.txt", "small").KHFileName)
        ' A local path that doesn't exist makes UploadFile return Nothing.
        Assert.Null(oConnection.UploadFile(FolderId(oFolder), Path.Combine(Path.GetTempPath(), "no-such-file.txt"), "", ""))

        Dim sLarge As String = LocalFile("large.bin", "")
        File.WriteAllBytes(sLarge, New Byte(10000000) {})
        AddHandler FileShareHandler.LargeFileUpload, AddressOf AnswerLargeFile
        Try
            mbAnswer = False
            ' When the handler says no, UploadFile returns Nothing. The folder then still lists
            ' only the small file, so the refusal stops the upload altogether.
            Assert.Null(oConnection.UploadFile(FolderId(oFolder), sLarge, "", ""))
            Assert.Equal(sLarge, msAsked)
            Assert.Equal({"up.txt"}, oConnection.GetFolder(FolderId(oFolder)).KHFiles.Select(Function(f) f.KHFileName))

            mbAnswer = True
            Dim oLarge As iKHShareFile = oConnection.UploadFile(FolderId(oFolder), sLarge, "", "").Single()
            Assert.True(oLarge.KHDownload())
            Assert.Equal(10000001, New FileInfo(oLarge.KHDownloadedTo).Length)
        Finally
            ' The handler is on a shared event, so it is removed even on failure, or other tests
            ' would get this test's answer.
            RemoveHandler FileShareHandler.LargeFileUpload, AddressOf AnswerLargeFile
        End Try
    End Sub

    <Fact>
    Public Sub CreateFolderMakesAChildFolder()
        Dim oConnection As iKHShare = SignedIn()
        Dim oParent As iKHShareFolder = NewFolder(oConnection)
        Dim oChild As iKHShareFolder = oConnection.CreateFolder(FolderId(oParent), "Child", "a child")
        Assert.Equal("Child", oChild.KHFolderName)
        Assert.Equal(FolderId(oParent), oChild.KHParentId)
    End Sub

    <Fact>
    Public Sub RenameRefusesANameTheFolderHolds()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Dim oFile As iKHShareFile = Upload(oConnection, oFolder, "old.txt", "one")
        Upload(oConnection, oFolder, "taken.txt", "two")

        Assert.Equal("new.txt", oFile.KHRename("new.txt").KHFileName)
        Assert.Null(oFile.KHRename("taken.txt"))
        Assert.Equal({"new.txt", "taken.txt"}, oConnection.GetFolder(FolderId(oFolder)).KHFiles.Select(Function(f) f.KHFileName).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub DeleteTakesTheFileOut()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Dim oFile As iKHShareFile = Upload(oConnection, oFolder, "gone.txt", "x")
        Assert.True(oFile.KHDelete())
        Assert.Empty(oConnection.GetFolder(FolderId(oFolder)).KHFiles)
        ' Once deleted, the id no longer resolves, and GetFile returns Nothing.
        Assert.Null(oConnection.GetFile(oFile.KHFileId))
    End Sub

    <Fact>
    Public Sub CreateLinkMakesAUserForEachRecipientAndAShare()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFile As iKHShareFile = Upload(oConnection, NewFolder(oConnection), "linked.txt", "x")
        ' The tag picks this test's users out of the server state, which all tests share.
        Dim sTag As String = Guid.NewGuid().ToString("N")
        Dim oRecipients As New List(Of FileShareRecipient) From {
            New FileShareRecipient With {.Email = $"ann.{sTag}@client.example", .FirstName = "Ann", .LastName = "One"},
            New FileShareRecipient With {.Email = $"bob.{sTag}@client.example", .FirstName = "Bob", .LastName = "Two"}}

        Dim sUri As String = oFile.KHCreateLink(oRecipients)
        Assert.StartsWith("https://acme.sharefile.com/d-", sUri)
        Dim oState As Object = State()("ShareFile")
        Dim oUsers = CType(oState("Users"), Object()).Where(Function(u) u("Email").Contains(sTag)).ToList()
        Assert.Equal(2, oUsers.Count)
        Dim oShare As Object = CType(oState("Shares"), Object()).Single(Function(s) s("Uri") = sUri)
        Assert.Equal(oUsers.Select(Function(u) u("Id")), CType(oShare("UserIds"), Object()))
        Assert.Equal("Send", oShare("ShareType"))
    End Sub

    <Fact>
    Public Sub RecentFilesAreThoseMadeAfterTheDate()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Upload(oConnection, oFolder, "older.txt", "x")
        ' More than a second passes so that dFrom falls clearly after the first upload, even if
        ' times are kept to whole seconds.
        Threading.Thread.Sleep(1100)
        Dim dFrom As Date = Date.Now
        Upload(oConnection, oFolder, "newer.txt", "y")

        Dim oResults As iKHSearchResults = oConnection.GetFolder(FolderId(oFolder)).KHRecentFiles(dFrom)
        Assert.Equal({"newer.txt"}, oResults.KHResults.Select(Function(r) r.KHFile.KHFileName))

        ' The dates sent keep their form under a culture that writes times as 21.05.03.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' fi-FI writes times with dots, as the comment above shows. The dates sent must still be
        ' formatted independently of culture, or the query would miss the files; both later files
        ' must be found.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fi-FI")
        Try
            Upload(oConnection, oFolder, "later.txt", "z")
            oResults = oConnection.GetFolder(FolderId(oFolder)).KHRecentFiles(dFrom)
            Assert.Equal({"later.txt", "newer.txt"}, oResults.KHResults.Select(Function(r) r.KHFile.KHFileName).OrderBy(Function(n) n))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    <Fact>
    Public Sub ShareGivesAccessToConfirmedEnabledEmployeesOnly()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        oFolder.Share()
        Dim oItem As Object = CType(State()("ShareFile")("Items"), Object()).Single(Function(i) i("Id") = FolderId(oFolder))
        ' Sharing must add an access control only for the employee that is both confirmed and
        ' enabled.
        Assert.Equal({"em-confirmed"}, CType(oItem("AccessControls"), Object()).Select(Function(a) a("PrincipalId")))
    End Sub

    <Fact>
    Public Sub RequestFilesMailsOnlyRealAddressesOrMakesARequestShare()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Dim sAddress As String = Guid.NewGuid().ToString("N") & "@client.example"

        ' "not-an-address" and the empty string are skipped, so only the real address gets mail.
        ' Each mail is matched by its body ending with the request URL.
        Dim oMailed As iKHRequest = oFolder.RequestFiles(True, "Please send", "The files", New List(Of String) From {sAddress, "not-an-address", ""})
        Assert.StartsWith("https://acme.sharefile.com/r-", oMailed.KHRequestURL)
        Dim oMail = CType(State()("ShareFile")("Mail"), Object()).Where(Function(m) m("Body").EndsWith(oMailed.KHRequestURL)).ToList()
        Assert.Equal({sAddress}, oMail.Select(Function(m) m("To")))

        ' With mailing off, a request URL is still made but no mail ends with it.
        Dim oUnmailed As iKHRequest = oFolder.RequestFiles(False, "No mail", "", New List(Of String) From {sAddress})
        Assert.StartsWith("https://acme.sharefile.com/r-", oUnmailed.KHRequestURL)
        Assert.Empty(CType(State()("ShareFile")("Mail"), Object()).Where(Function(m) m("Body").EndsWith(oUnmailed.KHRequestURL)))
    End Sub

    <Fact>
    Public Sub FolderAccessUrlIsTheFoldersWebLinkAndThereIsNoPermissionsUrl()
        Dim oConnection As iKHShare = SignedIn()
        Dim oFolder As iKHShareFolder = NewFolder(oConnection)
        Assert.Equal("https://acme.sharefile.com/home/shared/" & FolderId(oFolder), oFolder.KHFolderAccessURL())
        ' ShareFile folders give an empty string for the permissions URL.
        Assert.Equal("", oFolder.KHFolderPermissionsURL())
    End Sub

    <Fact>
    Public Sub LoggingWritesAFailedCallToTheDaysLog()
        ' mbLogging is a shared field, so it is switched off in Finally to keep logging out of
        ' other tests.
        FileShareHandler.mbLogging = True
        Try
            Dim oConnection As iKHShare = SignedIn()
            ' The log lives under the temp folder in a daily subfolder named "FS" plus year, month
            ' and day digits. Only text added after iBefore is searched, so older entries can't
            ' satisfy the check.
            Dim sLog As String = Path.Combine(Path.GetTempPath(), "FileShareLogging", "FS" & Date.Now.ToString("yyyyMMdd"), "FileShareLogging.txt")
            Dim iBefore As Integer = File.ReadAllText(sLog).Length
            ' An unknown id makes GetFile return Nothing, and the failed call must log an entry
            ' naming the ShareFile method.
            Assert.Null(oConnection.GetFile("fi-missing"))
            Assert.Contains("ShareFileClass.ShareFile", File.ReadAllText(sLog).Substring(iBefore))
        Finally
            FileShareHandler.mbLogging = False
        End Try
    End Sub

End Class
