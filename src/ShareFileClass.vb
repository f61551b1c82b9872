Imports System.Net


''' <summary>
''' This is the REST client behind iKHShare. Each operation builds one HTTP request carrying the
''' bearer token from Login, reads the whole reply as text and parses it. Failures are logged and
''' returned as Nothing, False or an empty string rather than thrown. Constructing an instance also
''' makes it the shared KHShare and prepares the daily log file.
''' </summary>
Friend Class ShareFileClass
    Implements iKHShare

    Public Property SiteID As String Implements iKHShare.SiteID
    ''' <summary>
    ''' This is a template until Hostname is set. RootURL and every request URL are built from it,
    ''' so Hostname must be assigned before Login or any other call.
    ''' </summary>
    Private msRootURL As String = "https://{0}.sf-api.com/sf/v3"
    Private msAuthorisationURL As String = "https://{0}.sf-api.com/oauth/token"
    Private msHostname As String = String.Empty
    Private msUsername As String = String.Empty
    Private msPassword As String = String.Empty
    Private Const msSharefileApplicationName As String = "Evlavel Framework"
    Private msSharefileClientID As String = String.Empty
    Private msSharefileClientSecret As String = String.Empty
    Private Const msSharefileRedirectURL As String = "https://secure.sharefile.com/oauth/oauthcomplete.aspx"
    ''' <summary>
    ''' This is shared, so the last constructed instance decides the log file for every instance.
    ''' </summary>
    Private Shared msLogFile As String = String.Empty
    Public Property ClientID As String Implements iKHShare.ClientID
        Get
            Return msSharefileClientID
        End Get
        Set(value As String)
            msSharefileClientID = value
        End Set
    End Property
    Public Property ClientSecret As String Implements iKHShare.ClientSecret
        Get
            Return msSharefileClientSecret
        End Get
        Set(value As String)
            msSharefileClientSecret = value
        End Set
    End Property
    Public ReadOnly Property RootURL As String Implements iKHShare.RootURL
        Get
            Return msRootURL
        End Get
    End Property
    Public ReadOnly Property AuthorisationURL As String Implements iKHShare.AuthorisationURL
        Get
            Return msAuthorisationURL
        End Get
    End Property
    Public Property Hostname As String Implements iKHShare.Hostname
        Get
            Return msHostname
        End Get
        Set(value As String)
            msHostname = value
            ' Formatting overwrites the template itself. After the first assignment no {0} is
            ' left, so a later assignment changes msHostname only and both URLs keep the first
            ' host.
            msRootURL = String.Format(msRootURL, value)
            msAuthorisationURL = String.Format(msAuthorisationURL, value)
        End Set
    End Property
    Public Property Username As String Implements iKHShare.Username
        Get
            Return msUsername
        End Get
        Set(value As String)
            msUsername = value
        End Set
    End Property
    Public Property Password As String Implements iKHShare.Password
        Get
            Return msPassword
        End Get
        Set(value As String)
            msPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Any failure here, including a missing log file, clears the global FileShareHandler.mbLogging
    ''' flag. That turns logging off for every instance, and nothing in this class turns it back on.
    ''' </summary>
    Private Sub LogData(ByVal sLogText As String)
        If Not FileShareHandler.mbLogging Then Exit Sub
        Try
            If Not System.IO.File.Exists(msLogFile) Then
                FileShareHandler.mbLogging = False
                Exit Sub
            End If
        Catch
            FileShareHandler.mbLogging = False
            Exit Sub
        End Try
        Try
            System.IO.File.AppendAllText(msLogFile, vbNewLine & sLogText)
        Catch
            FileShareHandler.mbLogging = False
        End Try
    End Sub

    Public Function Login() As Boolean Implements iKHShare.Login
        ' An unexpired token is reused without contacting the server, so callers can call Login
        ' before every operation.
        If Not moAuth Is Nothing Then
            If Not moAuth.Expired Then
                Return True
            End If
        End If
        ' SecurityProtocol is process-wide, so from the first login on this setting also applies
        ' to every other HTTPS call in the process.
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sPostData As New System.Text.StringBuilder

        ' This is a form-encoded password grant. Each value is URL-encoded so that characters such
        ' as & or = in a password cannot split the body into extra fields.
        sPostData.Append("grant_type=password&")
        sPostData.Append("client_id=")
        sPostData.Append(System.Web.HttpUtility.UrlEncode(msSharefileClientID))
        sPostData.Append("&client_secret=")
        sPostData.Append(System.Web.HttpUtility.UrlEncode(msSharefileClientSecret))
        sPostData.Append("&username=")
        sPostData.Append(System.Web.HttpUtility.UrlEncode(msUsername))
        sPostData.Append("&password=")
        sPostData.Append(System.Web.HttpUtility.UrlEncode(msPassword))
        Try
            ' Login is the only method that posts to the token URL. Every other request is built
            ' from msRootURL, so the two templates must both be formatted by Hostname before any
            ' call.
            oRequest = System.Net.WebRequest.Create(msAuthorisationURL)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/x-www-form-urlencoded"
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sPostData.ToString)
            ' Dropping the builder lets the plain-text form string holding the credentials be
            ' collected. The byte array still holds the same data until the method ends.
            sPostData = Nothing
            ' ContentLength is the byte count of the UTF-8 body, not a character count; an "é"
            ' counts as 2. It must be set before GetRequestStream, because setting it after
            ' writing has started throws.
            oRequest.ContentLength = byteArray.Length
            ' The body must be written and the stream closed before GetResponse is called, because
            ' closing the request stream completes the body the server reads.
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                ' Dispose after Close does no further work on a stream. It is wrapped so that
                ' nothing here can turn a completed write into a failed login.
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' GetResponse throws WebException for 4xx and 5xx replies. A rejected login therefore
            ' leaves sResponseText empty, and the method returns False.
            oResponse = oRequest.GetResponse()
            ' Clearing oRequest is the signal the Finally block uses. A non-Nothing oRequest there
            ' means the call failed before a response arrived.
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                ' StreamReader(Stream) decodes as UTF-8 and detects a byte-order mark. Any charset
                ' named in the reply's Content-Type is not consulted.
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            End If
            ' Closing the reader also closes the response stream beneath it. Each later Close or
            ' Dispose of the response stream sits in its own Try, so one failure cannot skip the
            ' remaining steps.
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                ' Dispose is called through Object, so it binds at run time. Any failure is
                ' ignored because the stream is already closed above.
                Dim omeResponse As Object = oResponse
                Try
                    omeResponse.Dispose()
                Catch
                End Try
                omeResponse = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            ' Only the exception message is logged, with no stack trace. sResponseText is still
            ' empty, so the method falls through to return False.
            LogData("ShareFileClass.Login" & ex.Message)
        Finally
            ' oRequest is cleared right after GetResponse succeeds, so this branch runs only when
            ' the call failed earlier. GetRequestStream can itself throw here, for example on a
            ' GET, so each step sits in its own Try.
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            ' On the normal path oSR is already Nothing, so this cleanup runs only for a reader
            ' left open by an exception, for example one thrown during ReadToEnd.
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            ' oResponse is cleared at the end of the normal path. This branch therefore handles
            ' only a response obtained before an exception, such as a failure while reading the
            ' body.
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        ' A failed login leaves any earlier moAuth in place, even an expired one. Expired then
        ' stays True.
        If Not String.IsNullOrEmpty(sResponseText) Then
            Dim oAuth As cShareFileAuthorisation = Nothing
            Try
                ' NewAuthorisation parses the JSON token reply. Its exceptions are swallowed
                ' without logging, so a malformed reply shows up only as a False result.
                oAuth = cShareFileAuthorisation.NewAuthorisation(sResponseText)
            Catch ex As Exception
            End Try
            If oAuth Is Nothing Then Return False
            ' A reply that parses but carries no access_token counts as a failure.
            If String.IsNullOrEmpty(oAuth.access_token) Then Return False
            ' This is the only place a token is stored. From here on, AuthorisationHeader builds
            ' every request's bearer header from this object.
            moAuth = oAuth
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' This holds the current token for this instance only; two instances must each call Login. It
    ''' is Nothing until the first successful Login and again after Logout.
    ''' </summary>
    Private moAuth As cShareFileAuthorisation = Nothing
    ''' <summary>
    ''' This only forgets the token locally; no request is sent to revoke it.
    ''' </summary>
    Public Sub Logout() Implements iKHShare.Logout
        ' Afterwards Expired is True and AuthorisationHeader is empty. Any request sent before the
        ' next Login therefore fails when its header is added.
        moAuth = Nothing
    End Sub
    Public ReadOnly Property Expired As Boolean Implements iKHShare.Expired
        Get
            ' Never having logged in counts as expired.
            If moAuth Is Nothing Then Return True
            ' How expiry is measured is decided by cShareFileAuthorisation; this property only
            ' passes its answer on.
            Return moAuth.Expired
        End Get
    End Property
    Public ReadOnly Property AuthorisationHeader As String Implements iKHShare.AuthorisationHeader
        Get
            If moAuth Is Nothing Then Return String.Empty
            ' This is a single "Name: value" string, the form that WebHeaderCollection.Add(String)
            ' accepts. It is empty when not logged in.
            Return String.Format("Authorization: Bearer {0}", moAuth.access_token)
        End Get
    End Property
    ''' <summary>
    ''' Fetches one item by id, optionally with its children, and parses it as a folder. Returns
    ''' Nothing on any failure or when the item has no name.
    ''' </summary>
    Public Function ShareFolder(ByVal sId As String, ByVal bWithChildren As Boolean) As cShareFileFolder
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        ' With no id, the request targets /Items itself.
        If Not String.IsNullOrEmpty(sId) Then
            sRequest.Append("(")
            ' The id is inserted verbatim, not URL-encoded, so it must already be a valid path
            ' segment. Example: sId "abc" with bWithChildren True gives
            ' {root}/Items(abc)?$expand=Children, and with False gives {root}/Items(abc).
            sRequest.Append(sId)
            sRequest.Append(")")
        End If
        If bWithChildren Then
            ' OData $expand returns the child items in the same response, so no second call is
            ' needed.
            sRequest.Append("?$expand=Children")
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            ' With no token the header string is empty. WebHeaderCollection.Add(String) throws on
            ' an empty string, so an unauthenticated call fails here, inside the Try, before
            ' anything is sent, and ends with an empty response.
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"
            ' An invalid or expired token, or an unknown id, comes back as a 4xx status.
            ' GetResponse raises it as a WebException, which the Catch below logs.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            ' The logged message is the exception text only. For HTTP failures this is the status
            ' line from the WebException, not the server's error body.
            LogData("ShareFileClass.ShareFolder" & ex.Message)
        Finally
            ' This is the same cleanup as in Login. Only resources left open by an exception are
            ' still non-Nothing when this block runs.
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        ' Every failure above ends here as an empty response: an exception, an HTTP error status
        ' or a rejected token.
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.ShareFolder No Response Received")
            Return Nothing
        End If
        Dim oResult As cShareFileFolder = Nothing
        Try
            ' NewFolder turns the JSON item into a cShareFileFolder. A parse exception is logged
            ' and leaves oResult as Nothing, so the caller sees the same Nothing as for a failed
            ' request.
            oResult = cShareFileFolder.NewFolder(sResponseText)
        Catch ex As Exception
            LogData("ShareFileClass.ShareFolder - NewFolder " & ex.Message)
        End Try
        If oResult Is Nothing Then Return Nothing
        ' A parsed item without a Name is treated as a failed lookup.
        If String.IsNullOrEmpty(oResult.Name) Then
            LogData("ShareFileClass.ShareFolder Blank Folder Name")
            Return Nothing
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Posts an advanced search for files under sId, with CreateStartDate taken from dChangedAfter.
    ''' Returns Nothing on a request or parse failure.
    ''' </summary>
    Public Function RecentlyChangedFiles(ByVal sId As String, dChangedAfter As DateTime) As cShareFileQueryResult
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        ' The search endpoint is fixed. The parent id and date filter travel in the JSON body, not
        ' in the URL.
        sRequest.Append(msRootURL)
        sRequest.Append("/Items/AdvancedSearch")
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            ' JavaScriptSerializer writes the public properties of these nested objects as JSON.
            ' The property names of cShareFileSearchForRecentFiles and
            ' cShareFileQueryForRecentFiles therefore become the request's keys.
            Dim oRecent As New cShareFileSearchForRecentFiles
            oRecent.Query = New cShareFileQueryForRecentFiles
            oRecent.Query.ItemTypes.Add("File") 'or Folder
            ' The search is confined to a single parent id, which is added as given, even when it
            ' is empty or Nothing.
            oRecent.Query.ParentID.Add(sId)
            ' The wildcard matches every name under the parent; the date filter does the
            ' narrowing.
            oRecent.Query.SearchQuery = "*"
            ' The date is local time, with no offset and no T separator, and is sent as written.
            oRecent.Query.CreateStartDate = dChangedAfter.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim sRecentSearchString As String = javaScriptSerializer.Serialize(oRecent)
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sRecentSearchString)
            ' The URL builder is no longer needed once the request exists. The body comes from the
            ' serialized search object instead.
            sRequest = Nothing
            ' The length is the UTF-8 byte count of the JSON text and is set before the stream is
            ' opened, as in Login.
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' A rejected search, such as one with an unknown parent id or an invalid token, raises
            ' a WebException here. The Catch logs it and sResponseText stays empty.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.RecentlyChangedFiles - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            ' After this log line, the method continues to the empty-response check and returns
            ' Nothing.
            LogData("ShareFileClass.RecentlyChangedFiles " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.RecentlyChangedFiles Empty Response")
            Return Nothing
        End If
        Dim oResult As cShareFileQueryResult = Nothing
        ' A fresh serializer is used for the reply so that the raised MaxJsonLength below applies
        ' only to this parse.
        Dim javaScriptSerialiser As New System.Web.Script.Serialization.JavaScriptSerializer
        Try
            ' JavaScriptSerializer matches JSON keys to property names, and a dotted key such as
            ' odata.metadata cannot match one. Renaming lets those fields bind to MetaData and
            ' DataType. The replace is plain text, so the same text inside any value is rewritten
            ' as well.
            sResponseText = sResponseText.Replace("odata.metadata", "MetaData")
            sResponseText = sResponseText.Replace("odata.type", "DataType")
            ' The serializer's default limit of 2,097,152 characters could reject a large result
            ' set.
            javaScriptSerialiser.MaxJsonLength = Int32.MaxValue
            ' JavaScriptSerializer binds JSON keys to properties by name and ignores keys that
            ' have no matching property. Only the renamed metadata fields and keys that match
            ' cShareFileQueryResult carry data through.
            oResult = javaScriptSerialiser.Deserialize(Of cShareFileQueryResult)(sResponseText)
        Catch ex As Exception
            ' The full reply is written to the log, so on a parse failure the log holds the
            ' listing contents.
            LogData("ShareFileClass.RecentlyChangedFiles - Serialising Response " & vbNewLine & sResponseText &
                    vbNewLine & ex.Message)
        End Try
        ' A Nothing result is still returned, after this log line, so callers must test for
        ' Nothing themselves.
        If oResult Is Nothing Then
            LogData("ShareFileClass.RecentlyChangedFiles Result Is Nothing")
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Fetches one item by id and parses it as a child. Returns Nothing on failure or when the item
    ''' has no name.
    ''' </summary>
    Public Function ShareFile(ByVal sId As String) As cShareFileChild
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        ' Unlike GetFile, this method accepts an empty id and then requests /Items itself, parsing
        ' that reply as a single child.
        If Not String.IsNullOrEmpty(sId) Then
            sRequest.Append("(")
            sRequest.Append(sId)
            sRequest.Append(")")
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            ' The bearer header is added on every request, so a call made after Logout or before
            ' Login fails at this line.
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.ShareFile Response Is Nothing")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.ShareFile " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.ShareFile Empty Reponse String")
            Return Nothing
        End If
        Dim oResult As cShareFileChild = Nothing
        Try
            ' NewChild parses the JSON item. Its exceptions are logged, and the item is then
            ' rejected the same way as a missing one.
            oResult = cShareFileChild.NewChild(sResponseText)
        Catch ex As Exception
            LogData("ShareFileClass.ShareFile NewChild " & ex.Message)
        End Try
        If oResult Is Nothing Then
            LogData("ShareFileClass.ShareFile Child Is Nothing")
            Return Nothing
        End If
        ' A parsed child without a Name is treated as a failed lookup, the same rule ShareFolder
        ' applies to folders.
        If String.IsNullOrEmpty(oResult.Name) Then
            LogData("ShareFileClass.ShareFile Child Name Is Empty")
            Return Nothing
        End If
        Return oResult
    End Function


    ''' <summary>
    ''' Downloads to sToFolder\sFileName, streaming 8 KB at a time.
    ''' </summary>
    Public Function DownloadFile(ByVal sId As String, ByVal sToFolder As String, ByVal sFileName As String, ByRef sDownloadedTo As String) As Boolean
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        ' This runs before the Try, so Nothing for either argument throws straight to the caller.
        ' If sFileName is rooted, Path.Combine returns it alone. Example: "C:\Temp" and "a.txt"
        ' give C:\Temp\a.txt.
        Dim sToFile As String = System.IO.Path.Combine(sToFolder, sFileName)
        ' This is set only after the copy loop reads to the end without an exception. A failed
        ' read or write leaves it False.
        Dim bWritten As Boolean = False
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        ' The Download segment is added only when there is an id.
        If Not String.IsNullOrEmpty(sId) Then
            sRequest.Append("(")
            sRequest.Append(sId)
            sRequest.Append(")")
            sRequest.Append("/Download")
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"
            ' The download URL usually redirects to the file content. HttpWebRequest follows that
            ' redirect itself, so the bytes read below are the file.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                ' HttpWebRequest follows redirects by default, so the final status is normally
                ' 200, though 302 is accepted too. Any other 2xx skips the copy. A non-2xx status
                ' raises WebException in GetResponse and goes to the outer Catch.
                If oResponse.StatusCode = Net.HttpStatusCode.Found Or oResponse.StatusCode = Net.HttpStatusCode.OK Then
                    ' A fixed 8192-byte read size keeps memory use constant whatever the file's
                    ' size.
                    Dim iBuffer As Integer = 1024 * 8
                    Dim iRead As Integer
                    ' VB array bounds are inclusive, so byteArray(iBuffer) holds 8193 bytes. Each
                    ' read asks for at most 8192 (1024 * 8).
                    Dim byteArray(iBuffer) As Byte
                    Dim oBuffer As System.IO.BufferedStream = Nothing
                    Dim oStream As System.IO.FileStream = Nothing
                    Try
                        ' BufferedStream adds a read buffer over the network stream. Read can
                        ' still return fewer bytes than requested, which the loop below allows
                        ' for.
                        oBuffer = New System.IO.BufferedStream(oResponse.GetResponseStream)
                    Catch ex As Exception
                        LogData("ShareFileClass.DownloadFile get response stream " & ex.Message)
                    End Try
                    If oBuffer IsNot Nothing Then
                        Try
                            ' CreateNew throws when sToFile already exists. That failure is
                            ' logged, oStream stays Nothing and no bytes are written, so an
                            ' existing file is never overwritten.
                            oStream = New System.IO.FileStream(sToFile, IO.FileMode.CreateNew)
                        Catch ex As Exception
                            LogData("ShareFileClass.DownloadFile Create Filestream " & ex.Message)
                        End Try
                    End If
                    If oStream IsNot Nothing Then
                        Try
                            Do
                                ' Read returns 0 only at the end of the stream, which ends the
                                ' loop. Each chunk is written at its actual length iRead. Example:
                                ' a 20000-byte file may arrive as 8192, 8192 and 3616 bytes, then
                                ' 0.
                                iRead = oBuffer.Read(byteArray, 0, iBuffer)
                                If iRead > 0 Then
                                    oStream.Write(byteArray, 0, iRead)
                                End If
                            Loop Until iRead = 0
                            ' This is reached only when the final Read returned 0 with no
                            ' exception, so the whole reply has been written.
                            bWritten = True
                        Catch ex As Exception
                            ' On a read or write failure the partly written file stays on disk.
                            ' The method still returns False, because bWritten was never set.
                            LogData("ShareFileClass.DownloadFile Read " & ex.Message)
                        End Try
                    End If
                    If oStream IsNot Nothing Then
                        Try
                            ' Closing the FileStream flushes its buffer to disk. It must happen
                            ' before the existence check at the end of the method.
                            oStream.Close()
                        Catch
                        End Try
                        Try
                            oStream.Dispose()
                        Catch
                        End Try
                        Try
                            oStream = Nothing
                        Catch
                        End Try
                    End If
                    If oBuffer IsNot Nothing Then
                        Try
                            ' Closing the BufferedStream also closes the response stream it wraps.
                            ' The later Close calls on GetResponseStream are repeats, each in its
                            ' own Try.
                            oBuffer.Close()
                        Catch
                        End Try
                        Try
                            oBuffer.Dispose()
                        Catch
                        End Try
                        Try
                            oBuffer = Nothing
                        Catch
                        End Try
                    End If
                End If
            End If
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            ' A WebException from GetResponse lands here, for example a 404 for an unknown id.
            ' Nothing has been written yet, so bWritten stays False.
            LogData("ShareFileClass.DownloadFile " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        ' True only when this call wrote the whole reply to sToFile. sDownloadedTo is set on True
        ' and cleared on False.
        If bWritten AndAlso KHNetworkSecurity.NetworkSecurity.FileExists(sToFile) Then
            sDownloadedTo = sToFile
            Return True
        Else
            LogData("ShareFileClass.DownloadFile Target File not found: " & sToFile)
            sDownloadedTo = String.Empty
            Return False
        End If
    End Function
    ''' <summary>
    ''' Creates a folder under sParentID and returns the folder parsed from the reply. Returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function ShareCreateFolder(ByVal sParentID As String, ByVal sName As String, ByVal sDescription As String) As cShareFileFolder
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        ' With no parent, no request is sent and Nothing is returned at once.
        If String.IsNullOrEmpty(sParentID) Then
            Return Nothing
        Else
            sRequest.Append("(")
            sRequest.Append(sParentID)
            ' Example: parent "p1" gives {root}/Items(p1)/Folder. It is sent as a POST whose JSON
            ' body holds Name and Description.
            sRequest.Append(")/Folder")
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"
            Dim oNewFolder As New cShareFileAddFolder
            ' JavaScriptSerializer escapes quotes, backslashes and control characters, so any name
            ' or description text produces valid JSON.
            oNewFolder.Name = sName
            oNewFolder.Description = sDescription
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim sNewFolder As String = javaScriptSerializer.Serialize(oNewFolder)
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sNewFolder)
            sRequest = Nothing
            ' The JSON byte count must be set before GetRequestStream. Setting it after the stream
            ' is opened throws.
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' A rejected creation raises a WebException here and ends with an empty response, so
            ' the method returns Nothing. An example is a parent the token cannot write to.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.ShareCreateFolder - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.ShareCreateFolder " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.ShareCreateFolder - Empty Response")
            Return Nothing
        End If
        Dim oResult As cShareFileFolder = Nothing
        Try
            ' The reply describes the new folder and is parsed with the same NewFolder used when
            ' ShareFolder reads an existing one.
            oResult = cShareFileFolder.NewFolder(sResponseText)
        Catch ex As Exception
            LogData("ShareFileClass.ShareCreateFolder - NewFolder error " & ex.Message)
        End Try
        If oResult Is Nothing Then
            LogData("ShareFileClass.ShareCreateFolder - Folder Is Nothing")
            Return Nothing
        End If
        ' A created folder whose reply lacks a Name is reported as Nothing, even though the server
        ' may already have created it.
        If String.IsNullOrEmpty(oResult.Name) Then
            LogData("ShareFileClass.ShareCreateFolder - Folder Name is Empty")
            Return Nothing
        End If
        Return oResult
    End Function
    ''' <summary>
    ''' Creates a client user for one recipient and returns the new user's Id, trimmed. Any failure
    ''' returns an empty string, and every failure writes a log line.
    ''' </summary>
    Public Function ShareCreateUser(ByVal oRecipient As FileShareRecipient) As String
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        ' The user-creation options are fixed literals in the query string. Changing any of them
        ' means editing this string, since no parameter of the method affects them.
        sRequest.Append("/Users?pushCreatorDefaultSettings=false&addshared=true&notify=true&ifNecessary=true&addPersonal=true")
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"
            ' Only Email, FirstName and LastName are copied. A Nothing oRecipient throws here
            ' inside the Try, which is logged, and the method returns an empty string.
            Dim oNewUser As New cShareFileCreateUser
            oNewUser.Email = oRecipient.Email
            oNewUser.FirstName = oRecipient.FirstName
            oNewUser.LastName = oRecipient.LastName
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            ' The JSON keys are the property names of cShareFileCreateUser.
            Dim sNewUser As String = javaScriptSerializer.Serialize(oNewUser)
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sNewUser)
            sRequest = Nothing
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' A refused creation raises a WebException here and ends with an empty reply, so the
            ' method returns an empty string. An invalid email is one such case.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.ShareCreateUser - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.ShareCreateUser - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.ShareCreateUser - Empty Response")
            Return String.Empty
        End If
        Dim sReturn As String
        Try
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            ' Deserialize(Of Object) turns a JSON object into a string-keyed dictionary. Its
            ' values keep their JSON types, so ToString is needed before Trim.
            Dim jsonObj As Object = javaScriptSerializer.Deserialize(Of Object)(sResponseText)
            ' Deserialize(Of Object) yields a dictionary for a JSON object, which is read here by
            ' late binding. A missing Id key throws, and the method returns an empty string.
            sReturn = jsonObj.item("Id").ToString.Trim
        Catch ex As Exception
            LogData("ShareFileClass.ShareCreateUser - Deserialisation error " & ex.Message)
            Return String.Empty
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Creates a login-required share of sParentID for the given recipients and returns its Uri.
    ''' Returns an empty string on failure.
    ''' </summary>
    Public Function ShareCreateLink(ByVal sParentID As String, ByVal sEmails As List(Of FileShareRecipient)) As String
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        ' Shares created here never ask the service to send notifications; the fixed notify=false
        ' flag is in the URL.
        sRequest.Append("/Shares?notify=false")
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"
            ' The share body is built fully before any request for it is made. The user-creation
            ' calls in the loop run first, each as its own request.
            Dim oLink As New cShareFileAPIMailItemFreeShare

            ' The link lapses 30 days after the local date today, date only.
            oLink.ExpirationDate = Date.Now.AddDays(30).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            oLink.RequireLogin = True
            Dim oParent As New cShareFileItem
            ' Only the one item given by sParentID is shared. Its id is not checked, so an empty
            ' id is sent as is.
            oParent.Id = sParentID
            oLink.Items.Add(oParent)
            ' If sEmails is Nothing this loop throws; the exception is caught below and the method
            ' returns an empty string.
            For Each oEmail In sEmails
                ' Each recipient wraps a user object that carries only the Id returned by
                ' ShareCreateUser.
                Dim oRecipient As New cShareFileRecipient
                Dim oUser As New cShareFileUser
                oRecipient.User = oUser
                ' A separate user-creation request is sent for each recipient before the share
                ' itself. An empty Id from a failed creation is still added as a recipient.
                oUser.Id = ShareCreateUser(oEmail)
                oLink.Recipients.Add(oRecipient)
            Next
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            ' The link is serialized after every user-creation call has finished, so the body
            ' lists one recipient for each entry of sEmails.
            Dim sNewLink As String = javaScriptSerializer.Serialize(oLink)
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sNewLink)
            sRequest = Nothing
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' The share is created only here, after all user requests. If creating the share
            ' fails, the users created above remain.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.ShareCreateLink - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.ShareCreateLink - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.ShareCreateLink - Empty Response")
            Return String.Empty
        End If
        Dim sLink As String
        Try
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim jsonObj As Object = javaScriptSerializer.Deserialize(Of Object)(sResponseText)
            ' The reply must carry a Uri key; without one the method returns an empty string.
            sLink = jsonObj.item("Uri").ToString.Trim
        Catch ex As Exception
            LogData("ShareFileClass.ShareCreateLink - Serialisation error " & ex.Message)
            Return String.Empty
        End Try
        Return sLink
    End Function
    ''' <summary>
    ''' Returns the folder without its children, as the interface type. ShareFolder handles its own
    ''' failures, so this Catch sees only exceptions that escape it.
    ''' </summary>
    Public Function GetFolder(ByVal sId As String) As iKHShareFolder Implements iKHShare.GetFolder
        Dim oSharefileFolder As cShareFileFolder = Nothing
        Dim oResult As iKHShareFolder = Nothing
        Try
            ' bWithChildren False means the reply holds the folder alone. Children need a separate
            ' fetch.
            oSharefileFolder = ShareFolder(sId, False)
        Catch ex As Exception
            LogData("ShareFileClass.GetFolder - ShareFolder - " & ex.Message)
        End Try
        ' This is Nothing whenever ShareFolder fails.
        oResult = oSharefileFolder
        Return oResult
    End Function
    Public Function SharingRootFolder() As iKHShareFolder Implements iKHShare.SharingRootFolder
        Try
            ' "allshared" is passed through as an ordinary item id.
            Return GetFolder("allshared")
        Catch ex As Exception
            LogData("ShareFileClass.SharingRootFolder - " & ex.Message)
        End Try
        Return Nothing
    End Function
    Public Function GetFile(ByVal sId As String) As iKHShareFile Implements iKHShare.GetFile
        Dim oSharefileFile As cShareFileChild = Nothing
        Dim oResult As iKHShareFile = Nothing
        ' An empty id is refused here, whereas ShareFolder given an empty id would fetch /Items.
        If Not String.IsNullOrEmpty(sId) Then
            Try
                ' ShareFile logs and returns Nothing on its own failures. The Catch here covers
                ' only exceptions that escape it.
                oSharefileFile = ShareFile(sId)
            Catch ex As Exception
                LogData("ShareFileClass.GetFile - ShareFile Error - " & ex.Message)
            End Try
            oResult = oSharefileFile
        Else
            LogData("ShareFileClass.GetFile - Empty ID")
        End If
        ' Both the empty-id case and a failed lookup end here with the same log line and a Nothing
        ' result.
        If oResult Is Nothing Then
            LogData("ShareFileClass.GetFile - Returning Nothing")
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Uploads in two steps. A GET obtains an upload specification, then cShareFileUploader sends
    ''' the file. Returns the uploaded items re-read from the server, or Nothing on failure.
    ''' </summary>
    Public Function UploadFile(ByVal sFolderID As String, ByVal sLocalPath As String, ByVal sTitle As String, ByVal sDescription As String) As List(Of iKHShareFile) Implements iKHShare.UploadFile
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim bFirst As Boolean = False
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        ' Without a folder id the URL stays /Items with no /Upload segment, and the query string
        ' is still appended to it.
        If Not String.IsNullOrEmpty(sFolderID) Then
            sRequest.Append("(")
            sRequest.Append(sFolderID)
            sRequest.Append(")")
            sRequest.Append("/Upload")
        End If
        ' bFirst records whether "?" has been written: the first parameter gets "?" and the rest
        ' get "&". The two date parameters are always appended, so the URL always has a query
        ' string.
        If Not String.IsNullOrEmpty(sTitle) Then
            If Not bFirst Then
                sRequest.Append("?")
                bFirst = True
            Else
                sRequest.Append("&")
            End If
            sRequest.Append("title=")
            ' Example: the title "Q1 report" is encoded as Q1+report, because UrlEncode writes a
            ' space as +. A title with & or = cannot break the query.
            sRequest.Append(System.Web.HttpUtility.UrlEncode(sTitle))
        End If
        If Not String.IsNullOrEmpty(sDescription) Then
            If Not bFirst Then
                sRequest.Append("?")
                bFirst = True
            Else
                sRequest.Append("&")
            End If
            sRequest.Append("details=")
            ' Example: with both title and description given, the query so far reads
            ' ?title=...&details=..., and the date parameters follow with &.
            sRequest.Append(System.Web.HttpUtility.UrlEncode(sDescription))
        End If
        If Not bFirst Then
            sRequest.Append("?")
            bFirst = True
        Else
            sRequest.Append("&")
        End If
        ' The creation time is read twice, once for the date and once for the time. These reads
        ' run before the Try, so a failure on sLocalPath reaches the caller. Example: 09:05:03 UTC
        ' becomes T09%3a05%3a03Z.
        sRequest.Append("clientCreatedDateUTC=")
        ' The creation time is written in UTC as yyyy-MM-ddTHH:mm:ssZ, at whole seconds, then
        ' URL-encoded so that each ':' becomes %3a.
        sRequest.Append(System.Web.HttpUtility.UrlEncode(KHNetworkSecurity.NetworkSecurity.FileGetCreationTimeUtc(sLocalPath).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "T" & KHNetworkSecurity.NetworkSecurity.FileGetCreationTimeUtc(sLocalPath).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "Z"))
        If Not bFirst Then
            sRequest.Append("?")
            bFirst = True
        Else
            sRequest.Append("&")
        End If
        sRequest.Append("clientModifiedDateUTC=")
        ' The last-write time uses the same UTC format. Example: with no title or description the
        ' URL ends ?clientCreatedDateUTC=...&clientModifiedDateUTC=...
        sRequest.Append(System.Web.HttpUtility.UrlEncode(KHNetworkSecurity.NetworkSecurity.FileGetLastWriteTimeUtc(sLocalPath).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "T" & KHNetworkSecurity.NetworkSecurity.FileGetLastWriteTimeUtc(sLocalPath).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "Z"))
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            ' The upload specification is requested with the same bearer token, so Login must have
            ' succeeded first.
            oRequest.Headers.Add(AuthorisationHeader)
            ' This GET only asks where and how to upload. The file bytes are sent by Upload, using
            ' the ChunkUri from this reply.
            oRequest.Method = "GET"
            ' A rejected specification request raises a WebException here, which the Catch logs.
            ' The method then returns Nothing before any file data is read.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.UploadFile - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.UploadFile - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.UploadFile - Empty Response")
            Return Nothing
        End If
        Dim oUploader As cShareFileUploader = Nothing
        Try
            ' NewUploader parses the specification reply. A parse exception is logged and ends the
            ' upload with Nothing.
            oUploader = cShareFileUploader.NewUploader(sResponseText)
        Catch ex As Exception
            LogData("ShareFileClass.UploadFile - Creating New Uploader - " & ex.Message)
        End Try
        If oUploader Is Nothing Then
            LogData("ShareFileClass.UploadFile - No Uploader")
            Return Nothing
        End If
        ' The uploader is given a reference back to this instance before Upload runs, so it can
        ' reach this connection's members during the upload.
        oUploader.MyShare = Me
        ' Without a ChunkUri there is nowhere to send the data, so nothing is uploaded.
        If String.IsNullOrEmpty(oUploader.ChunkUri) Then
            LogData("ShareFileClass.UploadFile - No ChunkUri")
            Return Nothing
        End If
        Dim oUploadResult As cShareFileUploadResult = Nothing
        Dim oReturn As New List(Of iKHShareFile)
        Try
            ' Upload gets the folder id and local path again. The target address is already held
            ' in the uploader from the specification reply.
            oUploadResult = oUploader.Upload(sFolderID, sLocalPath)
        Catch ex As Exception
            LogData("ShareFileClass.UploadFile - Uploader.Upload - " & ex.Message)
        End Try
        If oUploader IsNot Nothing Then
            oUploader = Nothing
        End If
        If oUploadResult IsNot Nothing Then
            ' Nothing signals failure. An error-free result that lists no files yields an empty
            ' list.
            If Not oUploadResult.UploadError Then
                ' When UploadError is False, UploadedFiles must not be Nothing. This loop is
                ' outside any Try, so an exception here goes straight to the caller.
                For Each oItem In oUploadResult.UploadedFiles
                    ' The lookup goes through this connection. A Nothing from GetFile is still
                    ' added, so the list can hold Nothing entries.
                    Dim oFile As iKHShareFile = GetFile(oItem.id)
                    oReturn.Add(oFile)
                Next
                ' The list holds one entry per uploaded item, in the order the upload result lists
                ' them.
                Return oReturn
            Else
                LogData("ShareFileClass.UploadFile - UploadResult.UploadError = True")
            End If
        Else
            LogData("ShareFileClass.UploadFile - No Upload Result")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A thin interface wrapper. ShareCreateFolder already returns Nothing on its own failures, so
    ''' this Catch covers only exceptions that escape it.
    ''' </summary>
    Public Function CreateFolder(ByVal sParentID As String, ByVal sName As String, ByVal sDescription As String) As iKHShareFolder Implements iKHShare.CreateFolder
        Try
            Return ShareCreateFolder(sParentID, sName, sDescription)
        Catch ex As Exception
            LogData("ShareFileClass.CreateFolder - " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing means the list has not been fetched yet. Employees replaces it with a list on every
    ''' path that returns normally.
    ''' </summary>
    Private moEmployees As List(Of cShareFileEmployee)
    Private Function Employees() As List(Of cShareFileEmployee)
        ' The list is cached for the life of the instance, including an empty list after a failed
        ' fetch, so the staff list is fetched at most once per instance.
        If moEmployees IsNot Nothing Then Return moEmployees
        Dim oEmployees As cShareFileEmployeeList = Nothing
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        ' The staff list comes from one fixed endpoint. The reply is an OData list whose value
        ' array holds the employees.
        sRequest.Append("/Accounts/Employees")
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "GET"
            ' A failed request leaves sResponseText empty, and the empty Catch below discards the
            ' exception without a log line.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        ' Request errors above are swallowed without logging. This deserialization is not wrapped,
        ' so a parse exception reaches the caller.
        Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
        ' Keys are renamed as in RecentlyChangedFiles, so the metadata fields of
        ' cShareFileEmployeeList can bind.
        sResponseText = sResponseText.Replace("odata.metadata", "MetaData")
        sResponseText = sResponseText.Replace("odata.type", "DataType")
        ' Parse failures propagate from here. When Employees is called from DoShare, that caller's
        ' Catch logs them.
        oEmployees = javaScriptSerializer.Deserialize(Of cShareFileEmployeeList)(sResponseText)
        If oEmployees Is Nothing Then
            moEmployees = New List(Of cShareFileEmployee)
            Return moEmployees
        End If
        ' If the reply has no value array, an empty list is cached, and DoShare then sends no
        ' access entries.
        If oEmployees.value Is Nothing Then
            moEmployees = New List(Of cShareFileEmployee)
            Return moEmployees
        End If
        moEmployees = oEmployees.value
        Return moEmployees
    End Function

    ''' <summary>
    ''' Grants folder access to every eligible employee in one BulkSet call. Every path returns
    ''' Nothing, so success or failure shows only in the log.
    ''' </summary>
    Public Function DoShare(ByVal sParentID As String, ByVal sFolderName As String)
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        ' An empty parent returns before any request is made.
        If String.IsNullOrEmpty(sParentID) Then
            Return Nothing
        Else
            sRequest.Append("(")
            sRequest.Append(sParentID)
            ' Example: parent "p1" gives {root}/Items(p1)/AccessControls/BulkSet. The whole set of
            ' access entries is sent in this one POST.
            sRequest.Append(")/AccessControls/BulkSet")
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"

            Dim javaScriptSerializer As System.Web.Script.Serialization.JavaScriptSerializer
            Dim oDoShare As New cShareFileAccessShare
            ' The folder name appears only in the notification text. The folder itself is
            ' identified by sParentID in the URL.
            oDoShare.NotifyMessage = "Sharing Folder: " & sFolderName
            ' Employees may send its own request here, inside this Try. A parse exception from it
            ' is caught and logged by this method's Catch, and no BulkSet is sent.
            For Each oPerson In Employees()
                ' Only confirmed, enabled staff are given access.
                If oPerson.IsConfirmed AndAlso Not oPerson.IsDisabled Then
                    Dim oACP As New cShareFileAccessControlParameter
                    Dim oUId As New cShareFileSendShareRecipientUserUser
                    oUId.Id = oPerson.Id
                    ' AccessControl is used without being created here, so
                    ' cShareFileAccessControlParameter must create it. Only the principal's id is
                    ' set for each employee.
                    oACP.AccessControl.Principal = oUId
                    oDoShare.AccessControlParams.Add(oACP)
                End If
            Next
            javaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer
            ' When no employee is eligible, the list of access entries is empty and the request is
            ' still sent.
            Dim sNewFolder As String = javaScriptSerializer.Serialize(oDoShare)
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sNewFolder)
            sRequest = Nothing
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' A refused BulkSet raises a WebException here. The Catch logs it, and the method
            ' returns Nothing like every other path.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.DoShare - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.DoShare - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.DoShare - Empty Response")
            Return Nothing
        End If

        ' A non-empty reply is not parsed. Both outcomes return Nothing and differ only in whether
        ' the empty-response line is logged.
        Return Nothing
    End Function
    ''' <summary>
    ''' Renames an item in place, refusing to overwrite, and returns a fresh copy read from the
    ''' server. oFile itself is not modified here.
    ''' </summary>
    Public Function RenameFile(ByVal oFile As cShareFileChild, ByVal sNewName As String) As cShareFileChild
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        ' oFile must not be Nothing. Its StreamID is read before the Try, so a Nothing argument
        ' throws to the caller.
        sRequest.Append("/Items")
        ' The item is addressed by StreamID, and the refreshed copy is fetched by that same value.
        If String.IsNullOrEmpty(oFile.StreamID) Then
            LogData("ShareFileClass.RenameFile - Empty Stream ID")
            Return Nothing
        End If
        sRequest.Append("(")
        sRequest.Append(oFile.StreamID)
        ' Example: StreamID "s1" gives {root}/Items(s1)?overwrite=false, sent as a PATCH with the
        ' new name in a JSON body.
        sRequest.Append(")?overwrite=false")
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            ' HttpWebRequest accepts PATCH as a custom method string. A request body is allowed
            ' because the method is not GET or HEAD.
            oRequest.Method = "PATCH"
            oRequest.ContentType = "application/json"
            ' cShareFileRename takes the new name in its constructor. Its property names become
            ' the JSON keys that JavaScriptSerializer writes.
            Dim oRename As New cShareFileRename(sNewName)
            Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim sRename As String = javaScriptSerializer.Serialize(oRename)
            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sRename)
            sRequest = Nothing
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' A name clash or an unknown id raises a WebException here. The Catch logs it, and the
            ' method returns Nothing without the second fetch.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.RenameFile - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.RenameFile - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.RenameFile - Empty Response")
            Return Nothing
        End If
        ' A successful reply is followed by a second request, so the caller gets the server's
        ' current state of the item.
        Return GetFile(oFile.StreamID)
    End Function

    Public Sub New()
        ' This runs before the logging check, so the shared KHShare always points at the most
        ' recently constructed instance, even with logging off. The folders, files and search
        ' results it hands out reach their connection through it.
        KHCitrixShareFileConnection.KHShare = Me
        ' With logging already off, the constructor stops here. msLogFile keeps whatever path an
        ' earlier instance set.
        If Not FileShareHandler.mbLogging Then Exit Sub
        Try
            ' Every failure below turns logging off for the whole process, so a temp folder that
            ' cannot be written disables logging for all instances.
            If Not System.IO.Directory.Exists(System.IO.Path.GetTempPath()) Then
                FileShareHandler.mbLogging = False
                Exit Sub
            End If
            ' The FileShareLogging folder under the user's temp path is created on first use and
            ' reused afterwards.
            If Not System.IO.Directory.Exists(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "FileShareLogging")) Then
                Try
                    System.IO.Directory.CreateDirectory(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "FileShareLogging"))
                Catch
                    FileShareHandler.mbLogging = False
                    Exit Sub
                End Try
            End If
            Dim sLogFolder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "FileShareLogging")
            Try
                ' There is one folder per day of construction:
                ' Temp\FileShareLogging\FSyyyyMMdd\FileShareLogging.txt. Later LogData calls keep
                ' writing to that file after midnight.
                sLogFolder = System.IO.Path.Combine(sLogFolder, "FS" & Date.Now.ToString("yyyyMMdd"))
            Catch
                FileShareHandler.mbLogging = False
                Exit Sub
            End Try
            If Not System.IO.Directory.Exists(sLogFolder) Then
                Try
                    ' Each day's folder is created the first time an instance is constructed that
                    ' day.
                    System.IO.Directory.CreateDirectory(sLogFolder)
                Catch
                    FileShareHandler.mbLogging = False
                    Exit Sub
                End Try
            End If
            Try
                ' Example: a temp path of C:\Temp on a given day gives C:\Temp\FileShareLogging\FS
                ' followed by that day's yyyyMMdd, then \FileShareLogging.txt.
                sLogFolder = System.IO.Path.Combine(sLogFolder, "FileShareLogging.txt")
            Catch
                FileShareHandler.mbLogging = False
                Exit Sub
            End Try
            ' An existing file for the day is appended to, so instances created on the same day
            ' share one file, each adding its own "Logging started" line.
            If Not System.IO.File.Exists(sLogFolder) Then
                Try
                    ' No culture is passed to ToString, so the current culture's calendar and time
                    ' separator shape this timestamp and the folder name above.
                    System.IO.File.WriteAllText(sLogFolder, vbNewLine & "Logging started " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Catch
                    FileShareHandler.mbLogging = False
                    Exit Sub
                End Try
            Else
                Try
                    System.IO.File.AppendAllText(sLogFolder, vbNewLine & "Logging started " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                Catch ex As Exception
                    FileShareHandler.mbLogging = False
                    Exit Sub
                End Try
            End If
            ' This is assigned only after every step above succeeded. An early exit leaves the
            ' previous shared path in place with logging turned off.
            msLogFile = sLogFolder
        Catch
            ' Any unexpected exception in the setup also turns logging off, and msLogFile is left
            ' unchanged.
            FileShareHandler.mbLogging = False
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one item. Returns False for an empty id or any exception.
    ''' </summary>
    Public Function DeleteFile(ByVal sId As String) As Boolean
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        ' This stays True unless the request throws. A non-2xx status raises WebException, so only
        ' a 2xx reply returns True; the reply body is ignored.
        Dim bReturn As Boolean = True
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        If String.IsNullOrEmpty(sId) Then
            Return False
        Else
            sRequest.Append("(")
            sRequest.Append(sId)
            sRequest.Append(")")
        End If
        ' The two flags are fixed. Example: id "f1" gives
        ' {root}/Items(f1)?singleversion=false&forceSync=false.
        sRequest.Append("?singleversion=false&forceSync=false")
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            ' A DELETE carries no body, so neither ContentLength nor a request stream is used.
            oRequest.Method = "DELETE"
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                ' The reply is read only so that the response can be closed; its text is never
                ' examined.
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.DeleteFile - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.DeleteFile - " & ex.Message)
            ' Any exception counts as failure, including an empty header before Login and a 404
            ' for an unknown id.
            bReturn = False
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Asks the service for a web link to the folder.
    ''' </summary>
    Public Function KHFolderAccessURL(ByVal folderid As String) As String Implements iKHShare.KHFolderAccessURL
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        Dim sResponseText As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        sRequest.Append("/Items")
        If String.IsNullOrEmpty(folderid) Then
            LogData("ShareFileClass.KHFolderAccessURL - Empty FolderID")
            ' An empty id or empty reply gives Nothing, while a parse failure or missing Uri gives
            ' an empty string. Test the result with String.IsNullOrEmpty.
            Return Nothing
        Else
            sRequest.Append("(")
            sRequest.Append(folderid)
            ' Example: id "d1" gives {root}/Items(d1)/WebAppLink.
            sRequest.Append(")/WebAppLink")
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            ' No body is written, so the zero length is set explicitly for this POST.
            oRequest.ContentLength = 0
            ' A refused link request raises a WebException here. The Catch logs it, and the method
            ' returns Nothing.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResponseText = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.KHFolderAccessURL - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.KHFolderAccessURL - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResponseText) Then
            LogData("ShareFileClass.KHFolderAccessURL - Empty Response String")
            Return Nothing
        End If
        ' Keys are renamed as elsewhere so that the metadata fields of cShareFileFolderLink can
        ' bind.
        sResponseText = sResponseText.Replace("odata.metadata", "MetaData")
        sResponseText = sResponseText.Replace("odata.type", "DataType")
        Dim javaScriptSerialiser As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oFolderLink As cShareFileFolderLink = Nothing
        Try
            oFolderLink = javaScriptSerialiser.Deserialize(Of cShareFileFolderLink)(sResponseText)
        Catch ex As Exception
            ' As in RecentlyChangedFiles, the full reply text is written to the log when parsing
            ' fails.
            LogData("ShareFileClass.KHFolderAccessURL - Serialisation Error - " & vbNewLine & sResponseText & vbNewLine & ex.Message)
        End Try
        If oFolderLink Is Nothing Then
            LogData("ShareFileClass.KHFolderAccessURL - No Link")
            Return String.Empty
        End If
        If String.IsNullOrEmpty(oFolderLink.Uri) Then
            LogData("ShareFileClass.KHFolderAccessURL - Empty Link")
            Return String.Empty
        End If
        Return oFolderLink.Uri
    End Function
    ''' <summary>
    ''' Always returns an empty string, without sending a request or checking folderid.
    ''' </summary>
    Public Function KHFolderPermissionsURL(ByVal folderid As String) As String Implements iKHShare.KHFolderPermissionsURL
        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates an upload request on sFolderID and returns the parsed reply, or Nothing on failure.
    ''' </summary>
    Public Function ShareRequest(ByVal bEmailThroughAPI As Boolean, sFolderID As String, ByVal sSubject As String, ByVal sBody As String, ByVal sUsers As List(Of String)) As cShareFileRequest
        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oSR As System.IO.StreamReader = Nothing
        ' This holds the raw reply text. It stays empty when the request fails, and the method
        ' then returns Nothing.
        Dim sResult As String = String.Empty
        Dim sRequest As New System.Text.StringBuilder
        sRequest.Append(msRootURL)
        ' The flag picks the endpoint. /Shares/Request has the service email the users; otherwise
        ' a request share is created with notify=false.
        If bEmailThroughAPI Then
            sRequest.Append("/Shares/Request")
        Else
            sRequest.Append("/Shares?notify=false")
        End If
        ' The folder id is checked after the URL is built but before any request is created.
        If String.IsNullOrEmpty(sFolderID) Then
            LogData("ShareFileClass.ShareRequest - No Folder ID")
            Return Nothing
        End If
        Try
            oRequest = System.Net.WebRequest.Create(sRequest.ToString)
            FileShareHandler.SetProxy(oRequest, Me)
            oRequest.Headers.Add(AuthorisationHeader)
            oRequest.Method = "POST"
            oRequest.ContentType = "application/json"
            Dim sRequestString As String
            Dim javaScriptSerializer As System.Web.Script.Serialization.JavaScriptSerializer
            If bEmailThroughAPI Then
                Dim oEmails As New List(Of String)
                ' In this branch sUsers must not be Nothing. For Each over Nothing throws, the
                ' Catch logs it, and the method returns Nothing.
                For Each sEMail As String In sUsers
                    If Not String.IsNullOrEmpty(sEMail) Then
                        ' Entries that are empty or lack '@' are dropped silently. If every entry
                        ' is dropped, the request is still sent with no emails.
                        If sEMail.IndexOf("@") > -1 Then
                            oEmails.Add(sEMail)
                        End If
                    End If
                Next

                Dim oRequestMail As New cShareFileAPIMailRequest
                oRequestMail.FolderId = sFolderID
                oRequestMail.Emails = oEmails
                oRequestMail.Subject = sSubject
                oRequestMail.Body = sBody
                ' These options are fixed: the sender is not copied, uploads trigger notification,
                ' recipients need no login but must give user information, and ExpirationDays is
                ' sent as -1.
                oRequestMail.CCSender = False
                oRequestMail.NotifyOnUpload = True
                oRequestMail.RequireLogin = False
                oRequestMail.RequireUserInfo = True
                oRequestMail.ExpirationDays = -1
                javaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer
                sRequestString = javaScriptSerializer.Serialize(oRequestMail)
            Else
                Dim oParent As New cShareFileParent
                oParent.Id = sFolderID
                ' sUsers is not used in this branch; the recipient list is sent empty.
                Dim oRecipients As New List(Of cShareFileRecipient)
                Dim oRequestNoMail As New cShareFileAPINonMailRequest
                ' This branch sends the share type as the literal "Request" and uses the subject
                ' as the title. sBody is not sent.
                oRequestNoMail.ShareType = "Request"
                oRequestNoMail.Title = sSubject
                oRequestNoMail.Recipients = oRecipients
                oRequestNoMail.Parent = oParent
                ' Expiry and tracking both end 7 days after the local date today, date only.
                oRequestNoMail.ExpirationDate = DateAdd(DateInterval.Day, 7, Date.Now).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                oRequestNoMail.RequireLogin = False
                oRequestNoMail.RequireUserInfo = True
                oRequestNoMail.TrackUntilDate = DateAdd(DateInterval.Day, 7, Date.Now).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                oRequestNoMail.SendFrequency = -1
                oRequestNoMail.SendInterval = -1
                ' Each branch uses its own request class, so the JSON keys differ between the two
                ' endpoints.
                javaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer
                sRequestString = javaScriptSerializer.Serialize(oRequestNoMail)
            End If

            Dim byteArray() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(sRequestString)
            sRequest = Nothing
            ' The length is the UTF-8 byte count of whichever body was built, set before the
            ' stream is opened.
            oRequest.ContentLength = byteArray.Length
            Dim oStream As System.IO.Stream = oRequest.GetRequestStream()
            oStream.Write(byteArray, 0, byteArray.Length)
            oStream.Close()
            Try
                oStream.Dispose()
            Catch ex As Exception
            End Try
            oStream = Nothing
            ' A refused request raises a WebException here. The Catch logs it, and the empty
            ' sResult makes the method return Nothing.
            oResponse = oRequest.GetResponse()
            oRequest = Nothing
            If oResponse IsNot Nothing Then
                oSR = New System.IO.StreamReader(oResponse.GetResponseStream())
                sResult = oSR.ReadToEnd()
            Else
                LogData("ShareFileClass.ShareRequest - No Response")
            End If
            Try
                oSR.Close()
            Catch
            End Try
            Try
                oSR.Dispose()
            Catch
            End Try
            Try
                oSR = Nothing
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Close()
            Catch
            End Try
            Try
                oResponse.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim ome As Object = oResponse
                Try
                    ome.Dispose()
                Catch
                End Try
                ome = Nothing
            Catch
            End Try
            Try
                oResponse = Nothing
            Catch
            End Try
        Catch ex As Exception
            LogData("ShareFileClass.ShareRequest - " & ex.Message)
        Finally
            If oRequest IsNot Nothing Then
                Try
                    If oRequest.GetRequestStream IsNot Nothing Then
                        Try
                            oRequest.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oRequest.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oRequest = Nothing
                Catch
                End Try
            End If
            If oSR IsNot Nothing Then
                Try
                    oSR.Close()
                Catch
                End Try
                Try
                    oSR.Dispose()
                Catch
                End Try
                Try
                    oSR = Nothing
                Catch
                End Try
            End If
            If oResponse IsNot Nothing Then
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim ome As Object = oResponse
                        Try
                            ome.Dispose()
                        Catch
                        End Try
                        ome = Nothing
                    Catch
                    End Try
                    Try
                        oResponse = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
        If String.IsNullOrEmpty(sResult) Then
            LogData("ShareFileClass.ShareRequest - Empty Response String")
            Return Nothing
        End If
        Dim javaScriptSerialiser As New System.Web.Script.Serialization.JavaScriptSerializer
        ' Keys are renamed so that the metadata fields of cShareFileRequest can bind.
        sResult = sResult.Replace("odata.metadata", "MetaData")
        sResult = sResult.Replace("odata.type", "DataType")
        Dim oReturn As cShareFileRequest = Nothing
        If String.IsNullOrEmpty(sResult) Then
            LogData("ShareFileClass.ShareRequest - Empty response string")
        Else
            Try
                ' This parse keeps the serializer's default MaxJsonLength, unlike
                ' RecentlyChangedFiles, which raises it. A parse failure is logged and returns
                ' Nothing.
                oReturn = javaScriptSerialiser.Deserialize(Of cShareFileRequest)(sResult)
            Catch ex As Exception
                LogData("ShareFileClass.ShareRequest - Serialisation Error " & ex.Message)
            End Try
        End If

        Return oReturn
    End Function
#Region "ProxyForXMLAPI"
    Public Event GetAuthorisationKey(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String, ByRef sCode As String) Implements iKHShare.GetAuthorisationKey
    ''' <summary>
    ''' No member of this class reads these values directly. Each request instead passes Me to
    ''' FileShareHandler.SetProxy.
    ''' </summary>
    Public Property Domain() As String Implements iKHShare.Domain
    Public Property ProxyPort() As Int32 Implements iKHShare.ProxyPort
    Public Property ProxyServer() As String Implements iKHShare.ProxyServer
    Public Property ProxyType() As KHFileShareInterfaces.ProxyTypes Implements iKHShare.ProxyType
#End Region
#Region "ShareProgress"
    Public Event LargeFileUpload(ByVal sFile As String, ByRef bContinue As Boolean) Implements iKHShare.LargeFileUpload
    ''' <summary>
    ''' VB lets only the declaring class raise its events, so this public wrapper lets other code
    ''' trigger LargeFileUpload. bContinue is ByRef, so a handler's answer comes back to the caller.
    ''' </summary>
    Public Sub RaiseLargeFileUpload(ByVal sFile As String, ByRef bContinue As Boolean)
        ' With no handler attached, RaiseEvent does nothing and bContinue keeps the value the
        ' caller passed in.
        RaiseEvent LargeFileUpload(sFile, bContinue)
    End Sub
#End Region

End Class
