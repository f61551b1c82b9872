' Stand-in for the HighQ REST service at https://<host>/<instance>: authorize.action, api/oauth2/token
' and api/2. It answers what HighQClass and the cHighQ* classes send, from its own sites, folders,
' files with their versions and bytes, recycle bin and groups: JSON where a request asks for it, XML
' where the code posts XML and reads the reply.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.WebUtilities

Public Class HqItem
    Public Id As String
    Public Name As String
    ''' <summary>A file's extension, without its dot.</summary>
    Public Type As String
    Public IsFolder As Boolean
    Public ParentId As String
    Public SiteId As String
    Public Versions As New List(Of Byte())
    Public CreatedBy As Dictionary(Of String, Object)
    Public ModifiedBy As Dictionary(Of String, Object)
    Public Created As Date = Date.UtcNow
    Public Modified As Date = Date.UtcNow
    Public Permission As Dictionary(Of String, Object)
    Public InRecycleBin As Boolean
End Class

''' <summary>
''' All sites, folders, files, groups, codes and tokens live only in these in-memory lists for the
''' life of the process, so every start begins with no sites, unlike HighQ, which keeps its content.
''' </summary>
Module HighQService
    Private ReadOnly Sites As New List(Of Dictionary(Of String, Object))
    Private ReadOnly Items As New List(Of HqItem)
    Private ReadOnly Groups As New List(Of Dictionary(Of String, Object))
    Private ReadOnly Codes As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly Tokens As New Dictionary(Of String, (User As Dictionary(Of String, Object), Expiry As Date))
    Private miLastId As Integer = 1000

    Public Function State() As Object
        Return Obj("Sites", Sites, "Groups", Groups, "Items", Items.Select(Function(i) Obj("Id", i.Id, "Name", i.Name, "Type", i.Type, "ParentId", i.ParentId, "IsFolder", i.IsFolder,
                                                                                             "Versions", i.Versions.Count, "InRecycleBin", i.InRecycleBin)))
    End Function

    ''' <summary>
    ''' Nothing when the request is not for this service. The first segment of the path is the
    ''' instance, as in https://host/instance/api/2.
    ''' </summary>
    Public Function Handle(oRequest As HttpRequest, aBody As Byte()) As Reply
        Dim oMatch As Match = Regex.Match(oRequest.Path.Value, "^/[^/]+(/authorize\.action|/api/oauth2/token|/api/2/(.*))$")
        If Not oMatch.Success Then Return Nothing
        If oMatch.Groups(1).Value = "/authorize.action" Then Return Authorize(oRequest, aBody)
        If oMatch.Groups(1).Value = "/api/oauth2/token" Then
            Dim oForm As Dictionary(Of String, Microsoft.Extensions.Primitives.StringValues) = QueryHelpers.ParseQuery(Encoding.UTF8.GetString(aBody))
            Dim Field As Func(Of String, String) = Function(sName) If(oForm.ContainsKey(sName), oForm(sName).ToString(), "")
            ' Only the authorization_code grant is taken, so the refresh token handed out below
            ' can never be traded for a new access token here, unlike HighQ, whose token endpoint
            ' also takes grant_type refresh_token.
            If Field("grant_type") <> "authorization_code" OrElse Field("client_id") <> Settings.HighQ.ClientId OrElse Field("client_secret") <> Settings.HighQ.ClientSecret OrElse
               Not Codes.ContainsKey(Field("code")) Then Return Json(Obj("error", "invalid_grant"), 400)
            Dim sToken As String = NewId("hq")
            Tokens(sToken) = (Codes(Field("code")), Date.UtcNow.AddSeconds(Settings.HighQ.TokenSeconds))
            Codes.Remove(Field("code"))
            Return Json(Obj("token_type", "bearer", "expires_in", Settings.HighQ.TokenSeconds, "access_token", sToken, "refresh_token", NewId("hr"),
                            "refresh_token_expires_in", Settings.HighQ.TokenSeconds * 24, "useremail", Tokens(sToken).User("email")))
        End If
        Dim sBearer As String = oRequest.Headers.Authorization.ToString().Replace("Bearer ", "")
        If Not Tokens.ContainsKey(sBearer) OrElse Tokens(sBearer).Expiry < Date.UtcNow Then Return Empty(401)
        Return Api(oRequest, aBody, oMatch.Groups(2).Value.TrimEnd("/"c).Split("/"c), Tokens(sBearer).User)
    End Function

    ''' <summary>
    ''' The sign-in page: the username and password, posted as a form or sent by basic
    ''' authentication, lead back to the redirect_uri with a one-time code.
    ''' </summary>
    Private Function Authorize(oRequest As HttpRequest, aBody As Byte()) As Reply
        If oRequest.Query("response_type") <> "code" OrElse oRequest.Query("client_id") <> Settings.HighQ.ClientId Then Return Empty(400)
        Dim sUser As String = "", sPassword As String = ""
        Dim sBasic As String = oRequest.Headers.Authorization.ToString()
        If sBasic.StartsWith("Basic ") Then
            Dim asPair As String() = Encoding.UTF8.GetString(Convert.FromBase64String(sBasic.Substring(6))).Split(":"c, 2)
            sUser = asPair(0)
            sPassword = asPair(1)
        ElseIf oRequest.Method = "POST" Then
            Dim oForm As Dictionary(Of String, Microsoft.Extensions.Primitives.StringValues) = QueryHelpers.ParseQuery(Encoding.UTF8.GetString(aBody))
            If oForm.ContainsKey("username") Then sUser = oForm("username")
            If oForm.ContainsKey("password") Then sPassword = oForm("password")
        Else
            Return New Reply With {.ContentType = "text/html", .Body = Encoding.UTF8.GetBytes(
                "<form method=""post""><input name=""username""><input name=""password"" type=""password""><button>Sign in</button></form>")}
        End If
        Dim oUser As Dictionary(Of String, Object) = Settings.HighQ.Users.FirstOrDefault(Function(u) u("Username").ToString() = sUser AndAlso u("Password").ToString() = sPassword)
        If oUser Is Nothing Then Return Empty(401)
        Dim sCode As String = NewId("code")
        Codes(sCode) = Obj("firstname", oUser("FirstName").ToString(), "lastname", oUser("LastName").ToString(), "email", sUser)
        Dim sRedirect As String = oRequest.Query("redirect_uri")
        Return New Reply With {.Status = 302, .Location = sRedirect & If(sRedirect.Contains("?"), "&", "?") & "code=" & sCode}
    End Function

    Private Function Api(oRequest As HttpRequest, aBody As Byte(), asPath As String(), oUser As Dictionary(Of String, Object)) As Reply
        If asPath(0) = "groups" AndAlso asPath.Length = 2 Then
            Dim oGroup As Dictionary(Of String, Object) = Groups.FirstOrDefault(Function(g) g("name") = asPath(1).Replace("+", " "))
            Return If(oGroup Is Nothing, Empty(404), Json(oGroup))
        End If
        Dim oItem As HqItem = Nothing
        Dim oSite As Dictionary(Of String, Object) = Nothing
        If asPath.Length > 1 AndAlso asPath(1) <> "content" Then
            oItem = Items.FirstOrDefault(Function(i) i.Id = asPath(1) AndAlso Not i.InRecycleBin AndAlso i.IsFolder = (asPath(0) = "folders"))
            oSite = Sites.FirstOrDefault(Function(s) s("id") = asPath(1))
            If If(asPath(0) = "sites", oSite Is Nothing, oItem Is Nothing) AndAlso Not (asPath.Length = 3 AndAlso asPath(2) = "recycle") Then Return Empty(404)
        End If
        Dim oXml As XElement = If(oRequest.ContentType = "application/xml", XElement.Parse(Encoding.UTF8.GetString(aBody)), Nothing)
        Select Case oRequest.Method & " " & String.Join("/", asPath.Select(Function(s, i) If(i = 1 AndAlso s <> "content", "{id}", s)))
            Case "GET sites"
                Return Json(Obj("site", Sites))
            Case "GET sites/{id}"
                Return Json(oSite)
            Case "POST sites"
                Dim oRoot As HqItem = NewFolder(oXml.<sitename>.Value, Nothing, Nothing, oUser, Obj("view", 1, "edit", 1, "delete", 0, "addEditAllFiles", 1, "admin", 0, "viewAllFiles", 1))
                oSite = Obj("id", NextId(), "sitename", oXml.<sitename>.Value, "sitedescription", oXml.<sitedescription>.Value, "sitefolderID", oRoot.Id, "role", "Admin",
                            "category", Obj("id", oXml.<category>.<id>.Value), "startdate", oXml.<startdate>.Value, "enddate", oXml.<enddate>.Value,
                            "createddate", Date.UtcNow.ToString("dd MMM yyyy", CultureInfo.InvariantCulture), "type", oXml.<type>.Value, "landingpage", oXml.<landingpage>.Value,
                            "status", "Active", "siteowner", oUser)
                oRoot.SiteId = oSite("id")
                Sites.Add(oSite)
                Return XmlReply(<site><id><%= oSite("id") %></id><sitename><%= oSite("sitename") %></sitename><sitefolderID><%= oRoot.Id %></sitefolderID></site>)
            Case "GET folders/{id}"
                Return Json(FolderJson(oItem))
            Case "GET folders/{id}/items"
                Return Json(Obj("folder", Items.Where(Function(i) i.IsFolder AndAlso i.ParentId = oItem.Id).Select(AddressOf FolderJson)))
            Case "POST folders"
                Dim oParent As HqItem = Items.FirstOrDefault(Function(i) i.IsFolder AndAlso i.Id = oRequest.Query("parentfolderid"))
                If oParent Is Nothing Then Return Empty(404)
                Dim oFolder As HqItem = NewFolder(oXml.<name>.Value, oParent.Id, oParent.SiteId, oUser, Obj("view", 1, "edit", 1, "delete", 1, "addEditAllFiles", 1, "admin", 1, "viewAllFiles", 1))
                Return XmlReply(<folder><id><%= oFolder.Id %></id><name><%= oFolder.Name %></name></folder>)
            Case "GET files"
                Dim sFolder As String = Regex.Match(oRequest.Query("q").ToString(), "folderid=(\d+)").Groups(1).Value
                Dim oFiles As List(Of Object) = Items.Where(Function(i) Not i.IsFolder AndAlso Not i.InRecycleBin AndAlso (sFolder = "" OrElse i.ParentId = sFolder)).Select(AddressOf FileJson).ToList()
                Return Json(Obj("filetotal", oFiles.Count, "file", oFiles))
            Case "GET files/{id}"
                Return Json(FileJson(oItem))
            Case "GET files/{id}/content"
                Return New Reply With {.ContentType = "application/octet-stream", .Body = oItem.Versions.Last()}
            Case "POST files/content", "POST files/{id}/content"
                Dim oParts As List(Of FormPart) = Multipart(oRequest.ContentType, aBody)
                Dim oPart As FormPart = oParts.FirstOrDefault(Function(p) p.Name = "file")
                If oPart Is Nothing Then Return Empty(400)
                If oItem Is Nothing Then
                    If Not Items.Any(Function(i) i.IsFolder AndAlso i.Id = oRequest.Query("parentfolderid")) Then Return Empty(404)
                    Dim oNamePart As FormPart = oParts.FirstOrDefault(Function(p) p.Name = "filename")
                    Dim sName As String = If(oNamePart Is Nothing, IO.Path.GetFileNameWithoutExtension(LeafName(oPart.FileName)), Encoding.UTF8.GetString(oNamePart.Data))
                    oItem = New HqItem With {.Id = NextId(), .Name = sName, .Type = IO.Path.GetExtension(LeafName(oPart.FileName)).TrimStart("."c), .ParentId = oRequest.Query("parentfolderid"), .CreatedBy = oUser}
                    oItem.SiteId = Items.First(Function(i) i.Id = oItem.ParentId).SiteId
                    Items.Add(oItem)
                Else
                    oItem.ModifiedBy = oUser
                    oItem.Modified = Date.UtcNow
                End If
                oItem.Versions.Add(oPart.Data)
                Return XmlReply(<file><fileid><%= oItem.Id %></fileid></file>)
            Case "PUT files/{id}"
                oItem.Name = oXml.<filename>.Value
                oItem.ModifiedBy = oUser
                oItem.Modified = Date.UtcNow
                Return XmlReply(<file><fileid><%= oItem.Id %></fileid><filename><%= oItem.Name %></filename></file>)
            Case "DELETE files/{id}"
                If Items.First(Function(i) i.Id = oItem.ParentId).Permission("delete") = 0 Then Return Empty(403)
                oItem.InRecycleBin = True
                Return Empty(200)
            Case "DELETE files/{id}/recycle"
                Return Empty(If(Items.RemoveAll(Function(i) i.Id = asPath(1) AndAlso i.InRecycleBin) = 1, 200, 404))
        End Select
        Return Empty(404)
    End Function

    Private Function NewFolder(sName As String, sParentId As String, sSiteId As String, oUser As Dictionary(Of String, Object), oPermission As Dictionary(Of String, Object)) As HqItem
        Dim oFolder As New HqItem With {.Id = NextId(), .Name = sName, .IsFolder = True, .ParentId = sParentId, .SiteId = sSiteId, .CreatedBy = oUser, .Permission = oPermission}
        Items.Add(oFolder)
        Groups.Add(Obj("id", NextId(), "name", sName & "_FolderAccess", "folderid", oFolder.Id, "users", New List(Of Object)))
        Return oFolder
    End Function

    Private Function FolderJson(oFolder As HqItem) As Object
        Return Obj("id", oFolder.Id, "name", oFolder.Name, "parentFolderID", If(oFolder.ParentId, "0"), "accessInherited", 1, "createddate", HqDate(oFolder.Created), "modifieddate", HqDate(oFolder.Modified),
                   "child", Items.Where(Function(i) i.ParentId = oFolder.Id AndAlso Not i.InRecycleBin).Count().ToString(), "createdby", oFolder.CreatedBy, "modifiedby", oFolder.ModifiedBy,
                   "location", $"/{oFolder.SiteId}/{oFolder.Id}", "permission", oFolder.Permission)
    End Function

    Private Function FileJson(oFile As HqItem) As Object
        Return Obj("id", oFile.Id, "name", oFile.Name, "type", oFile.Type, "originaltype", oFile.Type, "folderID", oFile.ParentId, "siteid", oFile.SiteId, "createddate", HqDate(oFile.Created),
                   "modifieddate", HqDate(oFile.Modified), "createdby", oFile.CreatedBy, "modifiedby", oFile.ModifiedBy, "location", $"/{oFile.SiteId}/{oFile.ParentId}/{oFile.Id}",
                   "version", oFile.Versions.Count.ToString(), "size", oFile.Versions.Last().Length.ToString())
    End Function

    ''' <summary>
    ''' Dates as the service writes them, in UTC: 15 Dec 2026 09:30.
    ''' </summary>
    Private Function HqDate(dDate As Date) As String
        Return dDate.ToString("dd MMM yyyy HH:mm", CultureInfo.InvariantCulture)
    End Function

    Private Function NextId() As String
        miLastId += 1
        Return miLastId.ToString()
    End Function

    Private Function XmlReply(oXml As XElement) As Reply
        Return New Reply With {.ContentType = "application/xml", .Body = Encoding.UTF8.GetBytes(oXml.ToString())}
    End Function

End Module
