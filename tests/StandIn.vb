Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

''' <summary>
''' Reaches the service stand-in in stubs/ (started by stubs/start.sh) as a host program would, with
''' the settings it was started with.
''' </summary>
Module StandIn

    Public ReadOnly Settings As Object = New JavaScriptSerializer().DeserializeObject(File.ReadAllText(
        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "ServiceStandIn", "standin.settings.json")))

    ''' <summary>
    ''' What the stand-in holds now, through its read-only state request.
    ''' </summary>
    Public Function State() As Object
        Using oClient As New WebClient
            Return New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(oClient.DownloadString($"https://localhost:{Settings("HttpsPort")}/standin/state"))
        End Using
    End Function

    ''' <summary>
    ''' A new "Citrix ShareFile" share of the account "acme", its connection pointed at the stand-in
    ''' through its proxy setting.
    ''' </summary>
    Public Function ShareFileShare(Optional sPassword As String = Nothing) As FileShare
        Dim oAccount As Object = Settings("ShareFile")
        Dim oShare As FileShare = FileShareHandler.GetDisconnectedFileShare("acme", "", "sf-" & Guid.NewGuid().ToString("N"), "Citrix ShareFile", 1, "", oAccount("ClientId"), oAccount("ClientSecret"))
        oShare.Username = oAccount("Username")
        oShare.Password = If(sPassword, oAccount("Password"))
        oShare.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.SpecifiedProxy
        oShare.FileShareConnection.ProxyServer = "127.0.0.1"
        oShare.FileShareConnection.ProxyPort = Settings("ProxyPort")
        Return oShare
    End Function

    ''' <summary>
    ''' A new "HighQ" share of the instance "firm", its Hostname pointing at the stand-in, signed in
    ''' as the account's user of that index.
    ''' </summary>
    Public Function HighQShare(sSiteID As String, Optional iUser As Integer = 0) As FileShare
        Dim oAccount As Object = Settings("HighQ")
        Dim oShare As FileShare = FileShareHandler.GetDisconnectedFileShare($"localhost:{Settings("HttpsPort")}/firm", "", "hq-" & Guid.NewGuid().ToString("N"), "HighQ", 2, sSiteID, oAccount("ClientId"), oAccount("ClientSecret"))
        oShare.Username = oAccount("Users")(iUser)("Username")
        oShare.Password = oAccount("Users")(iUser)("Password")
        Return oShare
    End Function

    ''' <summary>
    ''' Signs in at the URL given, as a person would in a browser, and hands back the code from the
    ''' address it leads to. A refused sign-in gives no code.
    ''' </summary>
    Public Sub SignInAtUrl(sURL As String, sUserName As String, sPassword As String, ByRef sCode As String)
        Dim oRequest As HttpWebRequest = WebRequest.Create(sURL)
        oRequest.AllowAutoRedirect = False
        oRequest.Method = "POST"
        oRequest.ContentType = "application/x-www-form-urlencoded"
        Using oForm As New StreamWriter(oRequest.GetRequestStream())
            oForm.Write($"username={Uri.EscapeDataString(sUserName)}&password={Uri.EscapeDataString(sPassword)}")
        End Using
        Try
            Using oResponse As HttpWebResponse = oRequest.GetResponse()
                Dim sLocation As String = oResponse.Headers("Location")
                If sLocation IsNot Nothing Then sCode = sLocation.Substring(sLocation.IndexOf("code=") + 5)
            End Using
        Catch ex As WebException
        End Try
    End Sub

    ''' <summary>
    ''' The id of the HighQ folder of that (unique) name, from the stand-in's state.
    ''' </summary>
    Public Function HighQFolderId(sName As String) As String
        Return CType(State()("HighQ")("Items"), Object()).Single(Function(i) i("IsFolder") AndAlso i("Name") = sName)("Id")
    End Function

    ''' <summary>
    ''' The id of a folder, the last segment of its server path.
    ''' </summary>
    Public Function FolderId(oFolder As iKHShareFolder) As String
        Return oFolder.KHServerPath.Split("/"c).Last()
    End Function

    ''' <summary>
    ''' A local file of the given text, in a folder of its own.
    ''' </summary>
    Public Function LocalFile(sName As String, sText As String) As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "khfileshare-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        File.WriteAllText(Path.Combine(sFolder, sName), sText)
        Return Path.Combine(sFolder, sName)
    End Function

End Module
