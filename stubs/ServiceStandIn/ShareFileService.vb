' Stand-in for the ShareFile REST service at https://<account>.sf-api.com: /oauth/token, /sf/v3 and
' the upload address it hands out. It answers what ShareFileClass, cShareFileUploader and the
' cShareFile* classes send, from its own folders, files, users, shares, access controls and mail.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.WebUtilities

Public Class SfItem
    Public Id As String
    Public StreamID As String
    Public Name As String
    Public Description As String
    Public IsFolder As Boolean
    Public ParentId As String
    Public Content As Byte() = {}
    Public CreationDate As Date = Date.UtcNow
    Public ClientCreatedDate As Date
    Public ClientModifiedDate As Date
    Public CreatorNameShort As String
    ''' <summary>A folder's right to take uploads, downloads and deletes; the shared root has none.</summary>
    Public CanUpload As Boolean = True
    Public AccessControls As New List(Of Object)
End Class

Module ShareFileService
    ''' <summary>
    ''' The allshared root is the only fixed item, and Find matches only ids and stream ids, so
    ''' other ShareFile aliases such as home, top or favorites give 404 here, while ShareFile
    ''' resolves them.
    ''' </summary>
    Private ReadOnly Items As New List(Of SfItem) From {New SfItem With {.Id = "allshared", .Name = "Root", .IsFolder = True, .CanUpload = False}}
    Private ReadOnly Tokens As New Dictionary(Of String, Date)
    Private ReadOnly Uploads As New Dictionary(Of String, SfItem)
    Private ReadOnly Users As New List(Of Dictionary(Of String, Object))
    Private ReadOnly Shares As New List(Of Dictionary(Of String, Object))
    Private ReadOnly Mail As New List(Of Dictionary(Of String, Object))

    Public Function State() As Object
        Return Obj("Items", Items.Select(Function(i) Obj("Id", i.Id, "StreamID", i.StreamID, "Name", i.Name, "ParentId", i.ParentId, "IsFolder", i.IsFolder, "Size", i.Content.Length, "AccessControls", i.AccessControls)),
                   "Users", Users, "Shares", Shares, "Mail", Mail)
    End Function

    ''' <summary>
    ''' Nothing when the request is not for this service.
    ''' </summary>
    Public Function Handle(oRequest As HttpRequest, aBody As Byte()) As Reply
        Dim sPath As String = oRequest.Path.Value
        Dim sHost As String = oRequest.Host.Value
        If sPath = "/oauth/token" Then Return SignIn(QueryHelpers.ParseQuery(Encoding.UTF8.GetString(aBody)))
        If sPath = "/sf-upload" Then Return ReceiveUpload(oRequest, aBody)
        If Not sPath.StartsWith("/sf/v3/") Then Return Nothing
        Dim sToken As String = oRequest.Headers.Authorization.ToString().Replace("Bearer ", "")
        If Not Tokens.ContainsKey(sToken) OrElse Tokens(sToken) < Date.UtcNow Then Return Empty(401)
        Dim oBody As JsonNode = If(aBody.Length > 0, JsonNode.Parse(aBody), Nothing)
        sPath = sPath.Substring("/sf/v3".Length)
        Dim oMatch As Match = Regex.Match(sPath, "^/Items\(([^)]*)\)(/.*)?$")
        If oMatch.Success Then
            Dim oItem As SfItem = Find(oMatch.Groups(1).Value)
            If oItem Is Nothing Then Return Empty(404)
            Return ItemRequest(oRequest.Method & " " & oMatch.Groups(2).Value, oItem, oRequest.Query, oBody, sHost)
        End If
        Select Case oRequest.Method & " " & sPath
            Case "POST /Items/AdvancedSearch"
                Return Search(oBody("Query"))
            Case "GET /Accounts/Employees"
                Return Json(Obj("odata.metadata", $"https://{sHost}/sf/v3/$metadata#Contacts", "value",
                                Settings.ShareFile.Employees.Select(Function(e) Obj("odata.type", "ShareFile.Api.Models.Contact", "Id", e("Id").ToString(), "FirstName", e("FirstName").ToString(), "LastName", e("LastName").ToString(),
                                                                                    "Name", $"{e("FirstName")} {e("LastName")}", "Email", e("Email").ToString(), "IsConfirmed", e("IsConfirmed"), "IsDisabled", e("IsDisabled")))))
            Case "POST /Users"
                Dim sEmail As String = Text(oBody, "Email")
                Dim oUser As Dictionary(Of String, Object) = Users.FirstOrDefault(Function(u) String.Equals(u("Email"), sEmail, StringComparison.OrdinalIgnoreCase))
                If oUser IsNot Nothing Then Return If(oRequest.Query("ifNecessary") = "true", Json(oUser), Empty(409))
                oUser = Obj("Id", NewId("us"), "Email", sEmail, "FirstName", Text(oBody, "FirstName"), "LastName", Text(oBody, "LastName"))
                Users.Add(oUser)
                Return Json(oUser)
            Case "POST /Shares"
                Dim oShare As Dictionary(Of String, Object) = NewShare(Text(oBody, "ShareType"), Text(oBody, "Title"), sHost)
                If oShare("ShareType") = "Request" Then
                    oShare("FolderId") = Find(Text(oBody("Parent"), "Id"))?.Id
                    If oShare("FolderId") Is Nothing Then Return Empty(404)
                Else
                    oShare("ItemIds") = oBody("Items").AsArray().Select(Function(i) Find(Text(i, "Id"))?.Id).ToList()
                    If oShare("ItemIds").Contains(Nothing) Then Return Empty(404)
                End If
                oShare("UserIds") = oBody("Recipients").AsArray().Select(Function(r) Text(r("User"), "Id")).ToList()
                Return Json(oShare)
            Case "POST /Shares/Request"
                Dim oFolder As SfItem = Find(Text(oBody, "FolderId"))
                If oFolder Is Nothing OrElse Not oFolder.IsFolder Then Return Empty(404)
                Dim oShare As Dictionary(Of String, Object) = NewShare("Request", Text(oBody, "Subject"), sHost)
                oShare("FolderId") = oFolder.Id
                For Each oEmail As JsonNode In oBody("Emails").AsArray()
                    Mail.Add(Obj("To", oEmail.ToString(), "Subject", Text(oBody, "Subject"), "Body", Text(oBody, "Body") & vbLf & oShare("Uri")))
                Next
                Return Json(oShare)
        End Select
        Return Empty(404)
    End Function

    Private Function ItemRequest(sRoute As String, oItem As SfItem, oQuery As IQueryCollection, oBody As JsonNode, sHost As String) As Reply
        Select Case sRoute
            Case "GET "
                ' Children are expanded only when $expand is exactly Children; a list such as
                ' Children,Parent gives no Children here, unlike ShareFile's OData interface,
                ' which takes comma-separated expansions.
                Return Json(ItemJson(oItem, sHost, oQuery("$expand") = "Children"))
            Case "GET /Download"
                If oItem.IsFolder Then Return Empty(404)
                ' The bytes come back in this reply at once, whereas ShareFile by default answers
                ' a download with a redirect to an address on its storage zone.
                Return New Reply With {.ContentType = "application/octet-stream", .Body = oItem.Content}
            Case "POST /Folder"
                If Not oItem.IsFolder Then Return Empty(400)
                Dim oFolder As New SfItem With {.Id = NewId("fo"), .Name = Text(oBody, "Name"), .Description = Text(oBody, "Description"), .IsFolder = True, .ParentId = oItem.Id, .CreatorNameShort = CreatorName()}
                Items.Add(oFolder)
                Return Json(ItemJson(oFolder, sHost, False))
            Case "GET /Upload"
                If Not oItem.IsFolder OrElse Not oItem.CanUpload Then Return Empty(403)
                Dim sUpload As String = NewId("up")
                Uploads(sUpload) = New SfItem With {.ParentId = oItem.Id, .Description = oQuery("details"),
                    .ClientCreatedDate = ClientDate(oQuery("clientCreatedDateUTC")), .ClientModifiedDate = ClientDate(oQuery("clientModifiedDateUTC"))}
                Return Json(Obj("odata.type", "ShareFile.Api.Models.UploadSpecification", "Method", "Standard", "ChunkUri", $"https://{sHost}/sf-upload?uploadid={sUpload}",
                                "ProgressData", "", "IsResume", False, "ResumeIndex", 0, "ResumeOffset", 0, "ResumeFileHash", "", "MaxNumberOfThreads", 1))
            Case "PATCH "
                Dim sName As String = Text(oBody, "Name")
                Dim oSame As SfItem = Items.FirstOrDefault(Function(i) i IsNot oItem AndAlso i.ParentId = oItem.ParentId AndAlso String.Equals(i.Name, sName, StringComparison.OrdinalIgnoreCase))
                If oSame IsNot Nothing Then
                    If oQuery("overwrite") <> "true" Then Return Empty(409)
                    Items.Remove(oSame)
                End If
                oItem.Name = sName
                Return Json(ItemJson(oItem, sHost, False))
            Case "DELETE "
                ' The item and everything under it are removed for good at once, whereas ShareFile
                ' by default moves deleted items to its recycle bin.
                Items.RemoveAll(Function(i) i Is oItem OrElse IsUnder(i, oItem))
                Return Empty(204)
            Case "POST /WebAppLink"
                Return Json(Obj("odata.type", "ShareFile.Api.Models.Redirection", "Uri", $"https://{WebHost(sHost)}/home/shared/{oItem.Id}", "SessionCheck", False, "Available", True))
            Case "POST /AccessControls/BulkSet"
                For Each oParameter As JsonNode In oBody("AccessControlParams").AsArray()
                    Dim oControl As JsonNode = oParameter("AccessControl")
                    Dim sPrincipal As String = Text(oControl("Principal"), "Id")
                    oItem.AccessControls.RemoveAll(Function(a) a("PrincipalId") = sPrincipal)
                    oItem.AccessControls.Add(Obj("PrincipalId", sPrincipal, "CanUpload", CBool(oControl("CanUpload")), "CanDownload", CBool(oControl("CanDownload")), "CanView", CBool(oControl("CanView"))))
                Next
                Return Json(Obj("value", oItem.AccessControls))
        End Select
        Return Empty(404)
    End Function

    Private Function SignIn(oForm As Dictionary(Of String, Microsoft.Extensions.Primitives.StringValues)) As Reply
        Dim oAccount As ServiceAccount = Settings.ShareFile
        Dim Field As Func(Of String, String) = Function(sName) If(oForm.ContainsKey(sName), oForm(sName).ToString(), "")
        ' Only the password grant is taken, so the refresh token returned below is never accepted
        ' back, unlike ShareFile, whose token endpoint also takes grant_type refresh_token.
        If Field("grant_type") <> "password" OrElse Field("client_id") <> oAccount.ClientId OrElse Field("client_secret") <> oAccount.ClientSecret OrElse
           Field("username") <> oAccount.Username OrElse Field("password") <> oAccount.Password Then
            Return Json(Obj("error", "invalid_grant", "error_description", "The sign-in was refused."), 400)
        End If
        Dim sToken As String = NewId("tk")
        Tokens(sToken) = Date.UtcNow.AddSeconds(oAccount.TokenSeconds)
        Return Json(Obj("access_token", sToken, "refresh_token", NewId("rt"), "token_type", "bearer", "appcp", "sharefile.com", "apicp", "sf-api.com",
                        "expires_in", oAccount.TokenSeconds, "access_files_folders", True, "modify_files_folders", True))
    End Function

    ''' <summary>
    ''' The POST to an upload's ChunkUri. The upload id in its query is what lets it in.
    ''' </summary>
    Private Function ReceiveUpload(oRequest As HttpRequest, aBody As Byte()) As Reply
        Dim sUpload As String = oRequest.Query("uploadid")
        Dim oUpload As SfItem = Nothing
        If Not Uploads.TryGetValue(sUpload, oUpload) Then Return Empty(404)
        Uploads.Remove(sUpload)
        Dim oPart As FormPart = Multipart(oRequest.ContentType, aBody).FirstOrDefault(Function(p) p.Name = "File1")
        If oPart Is Nothing Then Return Json(Obj("error", True, "errorMessage", "No File1 part"))
        Dim sName As String = LeafName(oPart.FileName)
        Dim oFile As SfItem = Items.FirstOrDefault(Function(i) Not i.IsFolder AndAlso i.ParentId = oUpload.ParentId AndAlso String.Equals(i.Name, sName, StringComparison.OrdinalIgnoreCase))
        If oFile Is Nothing Then
            oFile = New SfItem With {.Id = NewId("fi"), .StreamID = NewId("st"), .Name = sName, .ParentId = oUpload.ParentId, .CreatorNameShort = CreatorName()}
            Items.Add(oFile)
        End If
        oFile.Content = oPart.Data
        oFile.Description = oUpload.Description
        oFile.ClientCreatedDate = oUpload.ClientCreatedDate
        oFile.ClientModifiedDate = oUpload.ClientModifiedDate
        Return Json(Obj("error", False, "value", {Obj("uploadid", sUpload, "parentid", oFile.ParentId, "id", oFile.Id, "filename", oFile.Name, "displayname", oFile.Name,
                                                     "size", oFile.Content.Length, "md5", Md5Hex(oFile.Content))}))
    End Function

    ''' <summary>
    ''' Files (or folders) under the given parents, at any depth, made at or after CreateStartDate,
    ''' which the client writes in its local time.
    ''' </summary>
    Private Function Search(oQuery As JsonNode) As Reply
        Dim oParents As List(Of SfItem) = oQuery("ParentID").AsArray().Select(Function(p) Find(p.ToString())).Where(Function(p) p IsNot Nothing).ToList()
        Dim bFolders As Boolean = oQuery("ItemTypes").AsArray().Any(Function(t) t.ToString() = "Folder")
        Dim dFrom As Date = Date.ParseExact(Text(oQuery, "CreateStartDate"), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal).ToUniversalTime()
        Dim sText As String = Text(oQuery, "SearchQuery").Replace("*", "")
        Dim oFound = Items.Where(Function(i) i.IsFolder = bFolders AndAlso i.CreationDate >= dFrom AndAlso i.Name.Contains(sText, StringComparison.OrdinalIgnoreCase) AndAlso oParents.Any(Function(p) IsUnder(i, p)))
        Return Json(Obj("PartialResults", False, "TimedOut", False, "Results",
                        oFound.Select(Function(i) Obj("ItemID", i.Id, "ParentID", i.ParentId, "ParentName", Find(i.ParentId).Name, "FileName", i.Name, "DisplayName", i.Name, "StreamID", i.StreamID))))
    End Function

    Private Function ItemJson(oItem As SfItem, sHost As String, bWithChildren As Boolean) As Dictionary(Of String, Object)
        Dim sType As String = If(oItem.IsFolder, "Folder", "File")
        Dim oJson As Dictionary(Of String, Object) = Obj("odata.metadata", $"https://{sHost}/sf/v3/$metadata#Items/ShareFile.Api.Models.{sType}@Element", "odata.type", "ShareFile.Api.Models." & sType,
                                                         "Id", oItem.Id, "Name", oItem.Name, "FileName", oItem.Name, "Description", oItem.Description, "CreationDate", Iso(oItem.CreationDate),
                                                         "CreatorNameShort", oItem.CreatorNameShort, "url", $"https://{sHost}/sf/v3/Items({oItem.Id})")
        If oItem.ParentId IsNot Nothing Then oJson("Parent") = Obj("Id", oItem.ParentId, "url", $"https://{sHost}/sf/v3/Items({oItem.ParentId})")
        If oItem.IsFolder Then
            Dim oChildren As List(Of SfItem) = Items.Where(Function(i) i.ParentId = oItem.Id).ToList()
            oJson("FileCount") = oChildren.Count
            oJson("Path") = ServerPath(oItem)
            oJson("Info") = Obj("CanAddFolder", True, "CanView", True, "CanUpload", oItem.CanUpload, "CanDownload", oItem.CanUpload, "CanDeleteChildItems", oItem.CanUpload,
                                "IsAccountRoot", oItem.ParentId Is Nothing)
            If bWithChildren Then oJson("Children") = oChildren.Select(Function(i) ItemJson(i, sHost, False)).ToList()
        Else
            oJson("StreamID") = oItem.StreamID
            oJson("FileSizeBytes") = oItem.Content.Length
            oJson("Hash") = Md5Hex(oItem.Content)
            oJson("ClientCreatedDate") = Iso(oItem.ClientCreatedDate)
            oJson("ClientModifiedDate") = Iso(oItem.ClientModifiedDate)
        End If
        Return oJson
    End Function

    ''' <summary>
    ''' An item by its Id, or a file by its StreamID.
    ''' </summary>
    Private Function Find(sId As String) As SfItem
        Return Items.FirstOrDefault(Function(i) i.Id = sId OrElse (i.StreamID IsNot Nothing AndAlso i.StreamID = sId))
    End Function

    Private Function IsUnder(oItem As SfItem, oAncestor As SfItem) As Boolean
        Dim oParent As SfItem = Find(oItem.ParentId)
        Do Until oParent Is Nothing
            If oParent Is oAncestor Then Return True
            oParent = Find(oParent.ParentId)
        Loop
        Return False
    End Function

    ''' <summary>
    ''' The ids from the root down to the folder: /allshared/fo1/fo2.
    ''' </summary>
    Private Function ServerPath(oFolder As SfItem) As String
        Return If(oFolder.ParentId Is Nothing, "", ServerPath(Find(oFolder.ParentId))) & "/" & oFolder.Id
    End Function

    Private Function NewShare(sType As String, sTitle As String, sHost As String) As Dictionary(Of String, Object)
        Dim sId As String = NewId("s")
        Dim oShare As Dictionary(Of String, Object) = Obj("odata.type", "ShareFile.Api.Models.Share", "Id", sId, "AliasID", sId, "ShareType", sType, "Title", sTitle,
                                                          "Uri", $"https://{WebHost(sHost)}/{If(sType = "Request", "r", "d")}-{sId}")
        Shares.Add(oShare)
        Return oShare
    End Function

    Private Function ClientDate(sDate As String) As Date
        Return Date.Parse(sDate, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
    End Function

    Private Function CreatorName() As String
        Return $"{Settings.ShareFile.FirstName} {Settings.ShareFile.LastName.Substring(0, 1)}."
    End Function

    ''' <summary>
    ''' The account's web address for its API address: acme.sf-api.com gives acme.sharefile.com.
    ''' </summary>
    Private Function WebHost(sHost As String) As String
        Return sHost.Replace(".sf-api.com", ".sharefile.com")
    End Function

End Module
