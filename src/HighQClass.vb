' Implements the iKHShare file-share contract against a remote REST API, covering OAuth2 login,
' sites, folders and files, all through HttpWebRequest. Hostname must be set first, because its
' setter builds the root, token and authorize URLs that every request uses. Login must succeed
' next, because every later call reads the bearer token in moAuth through AuthorisationHeader.
' Each request method follows one pattern: build a URL from msRootURL, apply the proxy, send, read
' the whole reply into a string, then parse it as JSON or XML, with any exception swallowed so it
' surfaces as Nothing, False or an empty list. Calls chain: SharingRootFolder goes through
' GetSite, which may call CreateSite, and CreateFolder, RenameFile and AddFile re-read what they
' changed through GetFolder or GetFile.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Linq
Imports KHNetworkSecurity
Imports System.Text
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Web.Script.Serialization
Imports System.Net

''' <summary>
''' Instances share state: msConnectionURL is Shared, so one instance's Hostname or Domain change
''' alters the login URL for all of them. The constructor also publishes each new instance to
''' KHHighQConnection.KHShare.
''' </summary>
Friend Class HighQClass
    Implements iKHShare

    'the connectionstring to connect to HighQ, administrators can modify this if they need to 
    'pull anything out, we just need to get goiing and get the Oath token

    'In production the redirect_uri parameter needs to be replaced with the live Site URL
    'https://stackoverflow.com/questions/18681969/i-am-confused-by-redirect-uri-for-using-google-api

    Private Shared msConnectionURL As String = "https://%02.highq.com/%02/authorize.action?response_type=code&client_id=%01&redirect_uri=https://www.vendor.example/images/header.jpg"
    Private msRootURL As String = "https://{0}.highq.com/{0}/api/2"


    Private msHighQClientID As String = String.Empty
    Private msHighQClientSecret As String = String.Empty

    ''' <summary>
    ''' Login posts the authorization code to this token endpoint. It is rebuilt together with
    ''' msRootURL and the Shared msConnectionURL whenever Hostname is assigned. In msConnectionURL,
    ''' Login replaces the %02 token with Hostname and the %01 token with ClientID.
    ''' </summary>
    Private msAuthorisationURL As String = "https://{0}.highq.com/{0}/api/oauth2/token"
    Private msHostname As String = String.Empty

    ''' <summary>
    ''' Holds the current token set. Nothing means no successful Login since construction, or a
    ''' Logout since then. AuthorisationHeader and Expired both read it, and Login replaces it only
    ''' when the new reply has a non-empty access_token, so a failed login leaves the previous value
    ''' in place.
    ''' </summary>
    Private moAuth As cHighQAuthorisation = Nothing

    Private _Password As String
    Private _SiteID As String
    Private _Username As String
    Public Event GetAuthorisationKey As iKHShare.GetAuthorisationKeyEventHandler Implements iKHShare.GetAuthorisationKey
    Private msDomain As String = String.Empty
    Private _ProxyPort As Integer
    Private _ProxyServer As String
    Private _ProxyType As KHFileShareInterfaces.ProxyTypes
    Public Event LargeFileUpload As iKHShare.LargeFileUploadEventHandler Implements iKHShare.LargeFileUpload

    ''' <summary>
    ''' Each new instance stores itself in KHHighQConnection.KHShare, so that slot holds whichever
    ''' instance was constructed most recently.
    ''' </summary>
    Public Sub New()
        KHHighQConnection.KHShare = Me
    End Sub

    ''' <summary>
    ''' Built as one 'Name:Value' string so each request method can pass it straight to Headers.Add.
    ''' For token abc the result is 'Authorization:Bearer abc'. Before any successful Login it is
    ''' the empty string.
    ''' </summary>
    Public ReadOnly Property AuthorisationHeader As String Implements iKHShare.AuthorisationHeader
        Get
            If moAuth Is Nothing Then
                Return String.Empty
            Else
                Return String.Format("Authorization:Bearer {0}", moAuth.access_token)
            End If
        End Get
    End Property

    Public ReadOnly Property AuthorisationURL As String Implements iKHShare.AuthorisationURL
        Get
            Return String.Empty
        End Get
    End Property

    Public Property ClientID() As String Implements iKHShare.ClientID
        Get
            Return msHighQClientID
        End Get
        Set(ByVal value As String)
            msHighQClientID = value
        End Set
    End Property

    Public Property ClientSecret() As String Implements iKHShare.ClientSecret
        Get
            Return msHighQClientSecret
        End Get
        Set(ByVal value As String)
            msHighQClientSecret = value
        End Set
    End Property

    ''' <summary>
    ''' Posts an XML folder description, then returns the folder re-read through GetFolder. The XML
    ''' reply only supplies the new id, and GetFolder turns that id into a cHighQFolder from its
    ''' JSON form. Returns Nothing when the post fails for any reason, because that leaves sResult
    ''' empty.
    ''' </summary>
    Public Function CreateFolder(sParentID As String, sName As String, sDescription As String) As iKHShareFolder Implements iKHShare.CreateFolder
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/folders")

        ' Without a parent id the folder is posted to /folders with no query. With parent 17 the
        ' URL ends in /folders?parentfolderid=17.
        If Not String.IsNullOrEmpty(sParentID) Then
            sb.Append("?parentfolderid=")
            sb.Append(sParentID)
        End If

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.ContentType = "application/xml"
            oHWR.Accept = "application/xml"
            oHWR.Method = "POST"

            Dim oXMLDoc As XmlDocument
            Dim oNode As XmlElement
            Dim oParent As XmlElement

            oXMLDoc = New XmlDocument
            oParent = oXMLDoc.CreateElement("folder")
            oXMLDoc.AppendChild(oParent)

            oNode = oXMLDoc.CreateElement("name")
            oNode.InnerText = sName
            oParent.AppendChild(oNode)

            oNode = oXMLDoc.CreateElement("description")
            oNode.InnerText = sDescription
            oParent.AppendChild(oNode)

            oNode = oXMLDoc.CreateElement("accessInherited")
            oNode.InnerText = "1"
            oParent.AppendChild(oNode)

            Dim aPost As Byte()
            ' The UTF-8 byte count, not the character count, must go into ContentLength. Names
            ' with non-ASCII characters encode to more bytes than characters, and a shorter length
            ' would cut the body off.
            aPost = System.Text.Encoding.UTF8.GetBytes(oXMLDoc.OuterXml)
            oXMLDoc = Nothing

            oHWR.ContentLength = aPost.Length

            Dim oReqStream As IO.Stream
            oReqStream = oHWR.GetRequestStream
            oReqStream.Write(aPost, 0, aPost.Length)
            oReqStream.Close()

            Try
                oReqStream.Dispose()
            Catch ex As Exception
            End Try
            oReqStream = Nothing

            ' GetResponse throws a WebException for 4xx and 5xx statuses. The bare Catch below
            ' absorbs it, so any server-side refusal leaves sResult empty and the method returns
            ' Nothing.
            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try
        Catch
        Finally
            ' oHWR is cleared as soon as a response arrives, so it is still set here only when the
            ' call failed before or during GetResponse. Every close and dispose is wrapped on its
            ' own so cleanup errors never escape the Finally.
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        ' This parsing sits outside the Try. A reply that is not XML, or that has no folder/id
        ' element, raises an exception to the caller instead of returning Nothing.
        If Not String.IsNullOrEmpty(sResult) Then
            Dim oXMLDoc As XmlDocument
            oXMLDoc = New XmlDocument
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.LoadXml(sResult)
            Return GetFolder(oXMLDoc.SelectSingleNode("folder/id").InnerText)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Reports True when no Login has succeeded yet, so callers that test Expired before a request
    ''' are pushed to log in first.
    ''' </summary>
    Public ReadOnly Property Expired As Boolean Implements iKHShare.Expired
        Get
            If moAuth Is Nothing Then
                Return True
            End If
            Return moAuth.Expired
        End Get
    End Property

    ''' <summary>
    ''' Streams /files/&lt;id&gt;/content into sToFolder\sFileName. Success means that this call
    ''' wrote the whole reply to a new file at that path.
    ''' </summary>
    Public Function DownloadFile(sId As String, sToFolder As String, sFileName As String, ByRef sDownloadedTo As String) As Boolean
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        ' Path.Combine joins the folder and name with a separator when needed. If sFileName is an
        ' absolute path, it replaces sToFolder entirely.
        Dim sPath As String = IO.Path.Combine(sToFolder, sFileName)
        Dim bWritten As Boolean = False

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/files/")

        ' With an empty id the URL stays at /files/ and no /content suffix is added.
        If Not String.IsNullOrEmpty(sId) Then
            sb.Append(sId)
            sb.Append("/content")
        End If

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse, Net.HttpWebResponse)
            oHWR = Nothing

            ' A reply that is neither OK nor Found skips the copy, leaving bWritten False, so the
            ' method returns False.
            If oHWSR IsNot Nothing AndAlso (oHWSR.StatusCode = System.Net.HttpStatusCode.Found Or oHWSR.StatusCode = System.Net.HttpStatusCode.OK) Then
                Dim oBS As BufferedStream = Nothing
                Dim oFS As FileStream = Nothing
                Const iBufferSize As Integer = 8192
                Dim baData(iBufferSize) As Byte
                Dim iBytesRead As Integer

                Try
                    oBS = New BufferedStream(oHWSR.GetResponseStream)
                Catch
                End Try
                If oBS IsNot Nothing Then
                    Try
                        ' CreateNew throws when a file already exists at sPath. That is swallowed,
                        ' nothing is downloaded and the call returns False.
                        oFS = New FileStream(sPath, FileMode.CreateNew)
                    Catch
                    End Try
                End If
                ' Copies in chunks of at most 8192 bytes until Read returns 0. Memory use stays
                ' flat however large the download is.
                If oFS IsNot Nothing Then
                    Try
                        Do
                            iBytesRead = oBS.Read(baData, 0, iBufferSize)
                            If iBytesRead > 0 Then oFS.Write(baData, 0, iBytesRead)
                        Loop Until iBytesRead = 0
                        ' Set only when the loop reaches end of stream. A read or write failure
                        ' part-way leaves the partial file at sPath, but the method still reports
                        ' False.
                        bWritten = True
                    Catch
                    End Try
                End If


                If oFS IsNot Nothing Then
                    Try
                        oFS.Close()
                    Catch
                    End Try
                    Try
                        oFS.Dispose()
                    Catch
                    End Try
                    Try
                        oFS = Nothing
                    Catch
                    End Try
                End If

                If oBS IsNot Nothing Then
                    Try
                        oBS.Close()
                    Catch
                    End Try
                    Try
                        oBS.Dispose()
                    Catch
                    End Try
                    Try
                        oBS = Nothing
                    Catch
                    End Try
                End If
            End If

            Try
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try
        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
                Catch
                End Try

            End If

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try

        ' Success needs both a completed copy and the file still being present through
        ' NetworkSecurity.FileExists. sDownloadedTo is always assigned, either to the path or to
        ' the empty string.
        If bWritten AndAlso KHNetworkSecurity.NetworkSecurity.FileExists(sPath) Then
            sDownloadedTo = sPath
            Return True
        Else
            sDownloadedTo = String.Empty
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fetches a file's metadata as JSON and maps it onto cHighQFile. AddFile and RenameFile use
    ''' this to return fresh server state after they change a file.
    ''' </summary>
    Public Function GetFile(sId As String) As iKHShareFile Implements iKHShare.GetFile
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty
        Dim oFile As cHighQFile

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/files/")

        ' Without an id the request goes to /files/, whose reply is unlikely to deserialize as a
        ' single cHighQFile. In that case the result is Nothing.
        If Not String.IsNullOrEmpty(sId) Then
            sb.Append(sId)
        End If

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        ' An empty reply and a reply that JavaScriptSerializer cannot map both end as Nothing, so
        ' callers cannot tell a network failure from a format mismatch.
        If Not String.IsNullOrEmpty(sResult) Then
            oFile = Nothing
            Try
                Dim js As JavaScriptSerializer
                js = New JavaScriptSerializer()
                oFile = js.Deserialize(Of cHighQFile)(sResult)
            Catch ex As Exception
            End Try
            Return oFile
        Else
            Return Nothing
        End If


    End Function

    ''' <summary>
    ''' Sends a PUT with an XML body holding only the new filename, then re-reads the file with
    ''' GetFile so the caller gets the server's view after the change.
    ''' </summary>
    Public Function RenameFile(oFile As cHighQFile, sNewName As String) As cHighQFile
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/files/")
        ' An empty id returns Nothing before any request is built or sent.
        If String.IsNullOrEmpty(oFile.id) Then Return Nothing
        sb.Append(oFile.id)

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Method = "PUT"
            oHWR.ContentType = "application/xml"

            'can't just strip the type and leave the initial period in, and can't strip the entire .type because some filenames have a period in....
            If Not String.IsNullOrEmpty(oFile.type) Then
                ' The extension is removed only when the name ends with the file's type, compared
                ' case-insensitively, together with the one character before it. With type pdf,
                ' 'Report.v2.PDF' becomes 'Report.v2' and 'notes.txt' is left as is. A name
                ' shorter than the type makes Substring throw, which the outer Catch absorbs, and
                ' the method returns Nothing.
                If sNewName.Substring(sNewName.Length - oFile.type.Length).ToLower = oFile.type.ToLower Then
                    sNewName = sNewName.Substring(0, sNewName.Length - oFile.type.Length - 1)
                End If
            End If

            Dim oXMLDoc As XmlDocument
            Dim oNode As XmlElement
            oXMLDoc = New XmlDocument
            Dim oParent As XmlElement
            oParent = oXMLDoc.CreateElement("file")
            oXMLDoc.AppendChild(oParent)

            oNode = oXMLDoc.CreateElement("filename")
            oNode.InnerText = sNewName
            oParent.AppendChild(oNode)

            Dim aPost As Byte()
            aPost = System.Text.Encoding.UTF8.GetBytes(oXMLDoc.OuterXml)
            sb = Nothing

            oHWR.ContentLength = aPost.Length

            Dim oReqStream As IO.Stream
            oReqStream = oHWR.GetRequestStream
            oReqStream.Write(aPost, 0, aPost.Length)
            oReqStream.Close()

            Try
                oReqStream.Dispose()
            Catch ex As Exception
            End Try
            oReqStream = Nothing

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try
        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        ' Any non-empty reply counts as success. The returned object comes from a separate GET, so
        ' it is Nothing if that second call fails.
        If String.IsNullOrEmpty(sResult) Then
            Return Nothing
        Else
            Return CType(GetFile(oFile.id), cHighQFile)
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the DELETE gets a 200 reply. A success status other than 200, such as
    ''' 204, also yields False, as does any exception, including the WebException thrown for error
    ''' statuses.
    ''' </summary>
    Public Function DeleteFile(sId As String) As Boolean
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing

        ' The VB function-name variable starts True and is lowered to False by the checks below.
        ' Whatever it holds when the Finally completes is returned.
        DeleteFile = True

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/files/")
        If Not String.IsNullOrEmpty(sId) Then sb.Append(sId)

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "DELETE"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            ' The status is checked before the response is disposed, because the status cannot be
            ' read reliably once the response is closed.
            If oHWSR IsNot Nothing AndAlso oHWSR.StatusCode <> Net.HttpStatusCode.OK Then
                DeleteFile = False
            End If

            Try
                If oHWSR.GetResponseStream IsNot Nothing Then
                    Try
                        oHWSR.GetResponseStream.Close()
                    Catch
                    End Try
                    oHWSR.GetResponseStream.Dispose()
                End If
            Catch
            End Try
            Try
                Dim oTemp As Object
                oTemp = oHWSR
                Try
                    oTemp.Dispose()
                Catch
                End Try
                oTemp = Nothing
                oHWSR = Nothing
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try

        Catch
            DeleteFile = False
        Finally
            If oHWR IsNot Nothing Then
                Try
                    oHWR = Nothing
                Catch ex As Exception
                End Try
            End If

            If oHWSR IsNot Nothing Then
                Try
                    Try
                        If oHWSR.GetResponseStream IsNot Nothing Then
                            Try
                                oHWSR.GetResponseStream.Close()
                            Catch

                            End Try
                            oHWSR.GetResponseStream.Dispose()
                        End If
                    Catch
                    End Try
                    Try
                        Dim oTemp As Object
                        oTemp = oHWSR
                        Try
                            oTemp.Dispose()
                        Catch

                        End Try
                        oTemp = Nothing
                        oHWSR = Nothing
                    Catch
                    End Try
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same flow and return rule as DeleteFile, but it targets /files/&lt;id&gt;/recycle. A 200
    ''' reply gives True, and any other status or exception gives False.
    ''' </summary>
    Public Function DeleteDeletedFile(sId As String) As Boolean
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing

        DeleteDeletedFile = True

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/files/")
        ' With an empty id the /recycle suffix is dropped too, so the DELETE goes to the bare
        ' /files/ path.
        If Not String.IsNullOrEmpty(sId) Then
            sb.Append(sId)
            sb.Append("/recycle")
        End If

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "DELETE"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If oHWSR IsNot Nothing AndAlso oHWSR.StatusCode <> Net.HttpStatusCode.OK Then
                DeleteDeletedFile = False
            End If

            Try
                If oHWSR.GetResponseStream IsNot Nothing Then
                    Try
                        oHWSR.GetResponseStream.Close()
                    Catch
                    End Try
                    oHWSR.GetResponseStream.Dispose()
                End If
            Catch
            End Try
            Try
                Dim oTemp As Object
                oTemp = oHWSR
                Try
                    oTemp.Dispose()
                Catch
                End Try
                oTemp = Nothing
                oHWSR = Nothing
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try

        Catch
            DeleteDeletedFile = False
        Finally
            If oHWR IsNot Nothing Then
                Try
                    oHWR = Nothing
                Catch ex As Exception
                End Try
            End If

            If oHWSR IsNot Nothing Then
                Try
                    Try
                        If oHWSR.GetResponseStream IsNot Nothing Then
                            Try
                                oHWSR.GetResponseStream.Close()
                            Catch

                            End Try
                            oHWSR.GetResponseStream.Dispose()
                        End If
                    Catch
                    End Try
                    Try
                        Dim oTemp As Object
                        oTemp = oHWSR
                        Try
                            oTemp.Dispose()
                        Catch

                        End Try
                        oTemp = Nothing
                        oHWSR = Nothing
                    Catch
                    End Try
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try
    End Function


    ''' <summary>
    ''' Reads one folder as JSON into cHighQFolder. CreateFolder and SharingRootFolder both rely on
    ''' it to turn a folder id into a full folder object.
    ''' </summary>
    Public Function GetFolder(sId As String) As iKHShareFolder Implements iKHShare.GetFolder
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty
        Dim oFolder As cHighQFolder

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/folders/")

        If Not String.IsNullOrEmpty(sId) Then sb.Append(sId)

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        If Not String.IsNullOrEmpty(sResult) Then
            oFolder = Nothing
            Try
                Dim js As JavaScriptSerializer
                js = New JavaScriptSerializer
                oFolder = js.Deserialize(Of cHighQFolder)(sResult)
            Catch ex As Exception
            End Try

            ' A reply that deserializes but has no id is treated as not found. This guards callers
            ' from placeholder objects built out of error JSON.
            If oFolder Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(oFolder.id) Then Return Nothing

            Return oFolder
        Else
            Return Nothing
        End If
    End Function

    Public Property Hostname As String Implements iKHShare.Hostname
        Get
            Return msHostname
        End Get
        Set(value As String)
            msHostname = value
            msRootURL = "https://" & msHostname & "/api/2"
            msAuthorisationURL = "https://" & msHostname & "/api/oauth2/token"
            msConnectionURL = "https://" & msHostname & "/authorize.action?response_type=code&client_id=%01&redirect_uri=https://www.vendor.example/images/header.jpg"
        End Set
    End Property
    Public Function KHFolderAccessURL(sFolderID As String) As String Implements iKHShare.KHFolderAccessURL
        Return String.Empty
    End Function

    Public Function KHFolderPermissionsURL(sFolderID As String) As String Implements iKHShare.KHFolderPermissionsURL
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns True at once while an unexpired token is held. Otherwise it runs the
    ''' authorization-code flow: the host supplies a code through the GetAuthorisationKey event, and
    ''' that code is exchanged for tokens at msAuthorisationURL.
    ''' </summary>
    Public Function Login() As Boolean Implements iKHShare.Login
        If Me.moAuth IsNot Nothing AndAlso Me.moAuth.Expired = False Then
            Return True
        End If

        'Unccessary in .net 4.6.1
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        Dim responseKey As String = String.Empty
        ' After Hostname has been set, the template no longer contains %02, so only the client id
        ' substitution has any effect.
        Dim sConnectionString As String = msConnectionURL
        sConnectionString = sConnectionString.Replace("%02", Me.Hostname)
        sConnectionString = sConnectionString.Replace("%01", Me.ClientID)
        ' The handler receives the authorize URL and the stored credentials, and it hands back the
        ' authorization code through the ByRef responseKey. If no handler is attached, or the
        ' handler leaves the key empty, Login returns False without any network call.
        RaiseEvent GetAuthorisationKey(sConnectionString, Me.Username, Me.Password, responseKey)

        If String.IsNullOrEmpty(responseKey) Then
            Return False
        End If

        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty

        Dim sb As StringBuilder
        sb = New StringBuilder

        ' Each value is URL-encoded because the body is form-encoded. A secret containing & or =
        ' would otherwise split into extra form fields.
        sb.Append("grant_type=authorization_code&client_id=")
        sb.Append(UrlEncode(msHighQClientID))
        sb.Append("&client_secret=")
        sb.Append(UrlEncode(msHighQClientSecret))
        sb.Append("&code=")
        sb.Append(UrlEncode(responseKey))

        Try
            oHWR = CType(Net.WebRequest.Create(msAuthorisationURL), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Method = "POST"
            oHWR.ContentType = "application/x-www-form-urlencoded"

            Dim aFormData As Byte()

            aFormData = System.Text.Encoding.UTF8.GetBytes(sb.ToString)
            sb = Nothing

            oHWR.ContentLength = aFormData.Length

            Dim oReqStream As IO.Stream
            oReqStream = oHWR.GetRequestStream
            oReqStream.Write(aFormData, 0, aFormData.Length)
            oReqStream.Close()
            Try
                oReqStream.Dispose()
            Catch ex As Exception
            End Try
            oReqStream = Nothing


            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try
        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        ' A token is stored only when the reply parses through
        ' cHighQAuthorisation.NewAuthorisation and carries a non-empty access_token. Every other
        ' outcome returns False and leaves moAuth unchanged.
        If Not String.IsNullOrEmpty(sResult) Then
            Dim oAuthorisation As cHighQAuthorisation = Nothing
            Try
                oAuthorisation = cHighQAuthorisation.NewAuthorisation(sResult)
            Catch ex As Exception

            End Try

            If oAuthorisation Is Nothing Then
                Return False
            End If
            If String.IsNullOrEmpty(oAuthorisation.access_token) Then
                Return False
            End If
            Me.moAuth = oAuthorisation
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub Logout() Implements iKHShare.Logout
        ' Clearing moAuth makes Expired return True and AuthorisationHeader return empty, so the
        ' next Login runs the full authorization flow again.
        Me.moAuth = Nothing
    End Sub
    Public Property Password() As String Implements iKHShare.Password
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public ReadOnly Property RootURL As String Implements iKHShare.RootURL
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Resolving the site can create one as a side effect, because GetSite falls back to CreateSite
    ''' when no site name matches SiteID.
    ''' </summary>
    Public Function SharingRootFolder() As iKHShareFolder Implements iKHShare.SharingRootFolder
        Dim oSite As cHighQSite = Me.GetSite()
        If oSite IsNot Nothing Then
            Return GetFolder(oSite.sitefolderID)
        End If
        Return Nothing
    End Function

    Public Property SiteID As String Implements iKHShare.SiteID
        Get
            Return _SiteID
        End Get
        Set(value As String)
            _SiteID = value
        End Set
    End Property
    Public Function UploadFile(sFolderID As String, sLocalPath As String, sTitle As String, sDescription As String) As System.Collections.Generic.List(Of iKHShareFile) Implements iKHShare.UploadFile
        Dim sFileID As String = String.Empty
        ' Scans the target folder for a name equal to the local file's name, compared
        ' case-insensitively, so the upload replaces that file's content instead of adding a
        ' duplicate. When several names match, the last one wins.
        For Each oFile As iKHShareFile In Me.GetChildFiles(sFolderID)
            If oFile.KHFileName.ToLower = IO.Path.GetFileName(sLocalPath).ToLower Then
                sFileID = oFile.KHFileId
            End If
        Next
        Dim oUploaded As New List(Of iKHShareFile)
        Dim oAdded As iKHShareFile = Nothing
        Try
            oAdded = AddFile(sFolderID, sFileID, sLocalPath)
        Catch ex As Exception
        End Try

        If oAdded IsNot Nothing Then
            oUploaded.Add(oAdded)
        End If

        ' Callers get Nothing rather than an empty list when the upload produced no file, so they
        ' must test for Nothing before reading Count.
        If oUploaded.Count = 0 Then
            Return Nothing
        Else
            Return oUploaded
        End If

    End Function

    ''' <summary>
    ''' Streams a local file to the server as multipart/form-data. It replaces the content of file
    ''' sFileID when a real id is given, and otherwise creates a new file in sFolderID. It returns
    ''' the stored file re-read through GetFile, or Nothing on any failure.
    ''' </summary>
    Public Function AddFile(sFolderID As String, sFileID As String, sLocalPath As String) As iKHShareFile
        Dim oFI As IO.FileInfo

        Dim sBoundryMarker As String = "--"

        If sLocalPath Is Nothing Then
            Return Nothing
        End If
        If NetworkSecurity.FileExists(sLocalPath) = False Then
            Return Nothing
        End If

        oFI = Nothing
        Try
            oFI = New IO.FileInfo(sLocalPath)
        Catch ex As Exception
            Return Nothing
        End Try

        Dim sBoundry As String = Nothing
        Try
            ' A fresh GUID in "n" format, 32 hex digits with no dashes, makes the boundary unique
            ' per request, so it cannot plausibly occur inside the file bytes.
            sBoundry = "upload-" + Guid.NewGuid().ToString("n")
        Catch ex As Exception
            Return Nothing
        End Try

        Dim sContentType As String = Nothing
        Try
            sContentType = "multipart/form-data; boundary=" & sBoundry
        Catch ex As Exception
            Return Nothing
        End Try

        Dim sHeader As String = sBoundryMarker + sBoundry + Environment.NewLine
        Const sDisposition As String = "Content-Disposition: form-data; name=""file"""
        ' The filename parameter carries the full local path, with any double quote doubled. For
        ' C:\docs\a.pdf the part header reads filename="C:\docs\a.pdf".
        Dim sFileDisposition As String = sDisposition & "; filename=""" + sLocalPath.Replace("""", """""") & """" + Environment.NewLine
        Dim sContentLine As String = Environment.NewLine
        Dim sClose As String = sBoundryMarker + sBoundry + sBoundryMarker + Environment.NewLine
        Dim sTypeDeclaration As String = "Content-Type: content/stream;" & Environment.NewLine
        ' A second form field, filename, carries the name without its extension. For C:\docs\a.pdf
        ' that value is 'a'.
        Dim sNameheader As String = "Content-Disposition: form-data; name=""filename""" & Environment.NewLine & Environment.NewLine & Path.GetFileNameWithoutExtension(sLocalPath)

        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty

        Try
            Dim baHeader As Byte()
            Dim baTail As Byte()
            Dim iTotalSize As Integer
            Dim iThisChunk As Integer
            Dim sHeaderData As String
            Dim oFS As FileStream
            Dim baThisChunk As Byte()

            Dim sb As StringBuilder
            sb = New StringBuilder

            sb.Append(msRootURL)
            sb.Append("/files")
            ' Nothing, empty and "0" all mean "no existing file" and are normalised to empty. Any
            ' other id selects /files/<id>/content.
            If sFileID IsNot Nothing Then
                If Not String.IsNullOrEmpty(sFileID) Then
                    If sFileID <> "0" Then
                        sb.Append("/")
                        sb.Append(sFileID)
                    Else
                        sFileID = String.Empty
                    End If
                Else
                    sFileID = String.Empty
                End If
            Else
                sFileID = String.Empty
            End If

            sb.Append("/content")
            ' The parent folder is sent only for new files. For example, folder 17 with no file id
            ' gives /files/content?parentfolderid=17, while file 42 gives /files/42/content.
            If String.IsNullOrEmpty(sFileID) And Not String.IsNullOrEmpty(sFolderID) Then
                sb.Append("?parentfolderid=")
                sb.Append(sFolderID)
            End If

            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Credentials = Net.CredentialCache.DefaultCredentials


            oHWR.ContentType = sContentType
            oHWR.Method = "POST"
            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/xml"
            ' Both timeouts are ten minutes, expressed in milliseconds, so slow uploads of large
            ' files are not cut off by the shorter defaults.
            oHWR.ReadWriteTimeout = 10 * 60 * 1000
            oHWR.Timeout = 10 * 60 * 1000

            sHeaderData = sHeader + sFileDisposition + sTypeDeclaration + sContentLine

            baHeader = System.Text.Encoding.UTF8.GetBytes(sHeaderData)

            ' The tail is encoded as ASCII, so any non-ASCII character in the filename field value
            ' becomes '?'. The header part is encoded as UTF-8, so the path in it survives.
            baTail = System.Text.Encoding.ASCII.GetBytes(sContentLine + sHeader + sNameheader + sContentLine + sClose)

            oFS = oFI.OpenRead()
            ' ContentLength must equal header plus file plus tail exactly. The sum is narrowed to
            ' Integer, so a body beyond Integer.MaxValue bytes throws here, the outer Catch
            ' swallows it, and the method returns Nothing.
            iTotalSize = baHeader.Length + oFS.Length + baTail.Length
            oHWR.ContentLength = iTotalSize

            Dim oReqStream As IO.Stream
            oReqStream = oHWR.GetRequestStream

            ' Write the Header and Tail to the bufer
            oReqStream.Write(baHeader, 0, baHeader.Length)

            ' The VB bound is inclusive, so the buffer holds 1,048,577 bytes. The file is copied
            ' in pieces of up to that size, so it is never held in memory whole.
            ReDim baThisChunk(1024 * 1024)
            Do
                iThisChunk = oFS.Read(baThisChunk, 0, baThisChunk.Length)
                If iThisChunk = 0 Then Exit Do
                oReqStream.Write(baThisChunk, 0, iThisChunk)
            Loop

            ' Write the Tail to the bufer
            oReqStream.Write(baTail, 0, baTail.Length)

            Try
                oReqStream.Close()
            Catch
            End Try
            Try
                oReqStream.Dispose()
            Catch ex As Exception
            End Try
            oReqStream = Nothing

            If oFS IsNot Nothing Then
                Try
                    oFS.Close()
                Catch
                End Try
                Try
                    oFS.Dispose()
                Catch
                End Try
                oFS = Nothing
            End If

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch
            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try

        ' The upload reply is parsed as XML outside the Try. A non-XML reply raises an exception
        ' to the caller, while a missing file or fileid element leaves the result as Nothing.
        If String.IsNullOrEmpty(sResult) Then
            Return Nothing
        End If

        Dim oFile As iKHShareFile = Nothing

        Dim oXMLDocument As XmlDocument
        oXMLDocument = New XmlDocument
        oXMLDocument.XmlResolver = Nothing
        oXMLDocument.LoadXml(sResult)
        Dim oRoot As XmlElement
        oRoot = CType(oXMLDocument.SelectSingleNode("file"), XmlElement)
        If oRoot IsNot Nothing Then
            Dim oFileIDElement As XmlElement
            oFileIDElement = CType(oRoot.SelectSingleNode("fileid"), XmlElement)
            If oFileIDElement IsNot Nothing Then
                Dim sUploadedFileID As String
                sUploadedFileID = oFileIDElement.InnerText
                Try
                    oFile = GetFile(sUploadedFileID)
                Catch ex As Exception
                End Try
            End If
        End If
        Return oFile
    End Function

    Public Property Username() As String Implements iKHShare.Username
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property


    ''' <summary>
    ''' Resolves the configured site. A numeric SiteID is fetched directly, and any other SiteID is
    ''' looked up by name among the listed sites, with CreateSite as the fallback. On success it
    ''' rewrites SiteID to the site's numeric id.
    ''' </summary>
    Private Function GetSite() As cHighQSite
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty
        Dim oSite As cHighQSite
        Dim oSites As cHighQSiteList = Nothing

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/sites/")

        Dim iSiteID As Integer = 0
        If Not String.IsNullOrEmpty(Me.SiteID) Then
            Try
                ' Only a canonical integer string counts as an id. '42' fetches /sites/42, while
                ' '042' parses to 42 but fails the round-trip comparison and falls back to a name
                ' search, as do '0' and any non-numeric name.
                If Integer.TryParse(Me.SiteID, iSiteID) Then
                    If Me.SiteID <> iSiteID.ToString Then
                        iSiteID = 0
                    End If
                End If
            Catch ex As Exception
            End Try
            If iSiteID > 0 Then sb.Append(Me.SiteID)
        End If

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch

            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        If Not String.IsNullOrEmpty(sResult) Then
            oSite = Nothing
            Try
                Dim js As JavaScriptSerializer
                js = New JavaScriptSerializer()
                If iSiteID > 0 Then
                    oSite = js.Deserialize(Of cHighQSite)(sResult)
                Else
                    oSites = js.Deserialize(Of cHighQSiteList)(sResult)
                    ' When several sites share the name, the last one listed is kept.
                    For Each oMySite As cHighQSite In oSites.MySites
                        If oMySite.sitename = Me.SiteID Then
                            oSite = oMySite
                        End If
                    Next
                    ' No site named SiteID exists, so one is created under that name. A failure
                    ' there leaves oSite as Nothing, and the method returns Nothing.
                    If oSite Is Nothing Then
                        oSite = CreateSite()
                    End If
                End If
            Catch ex As Exception
            End Try

            If oSite Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(oSite.id) Then Return Nothing
            If String.IsNullOrEmpty(oSite.sitefolderID) Then Return Nothing
            ' Storing the numeric id means later calls take the direct /sites/<id> path instead of
            ' listing and searching again.
            Me.SiteID = oSite.id.ToString
            Return oSite
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Posts an XML site definition named after SiteID and returns the id, name and root folder id
    ''' read from the XML reply. GetSite rejects the result if any of these is missing.
    ''' </summary>
    Private Function CreateSite() As cHighQSite
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/sites")

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.ContentType = "application/xml"
            oHWR.Accept = "application/xml"
            oHWR.Method = "POST"

            Dim oXMLDoc As XmlDocument
            Dim oNode As XmlElement
            Dim oParent As XmlElement
            oXMLDoc = New XmlDocument
            oParent = oXMLDoc.CreateElement("site")
            oXMLDoc.AppendChild(oParent)

            'set the site name to customer - <sitename>5487</sitename>
            oNode = oXMLDoc.CreateElement("sitename")
            ' SiteID is still the plain name at this point, so the site's name and description are
            ' both set to it.
            oNode.InnerText = Me.SiteID
            oParent.AppendChild(oNode)

            'do we need a description <sitedescription>First Name Last Name</sitedescription>
            oNode = oXMLDoc.CreateElement("sitedescription")
            oNode.InnerText = Me.SiteID
            oParent.AppendChild(oNode)

            'There is no folder available for entering the category for the created site so get an error on the blank entity.
            'category as a blank entry <category /> needs to be 
            Dim oCategory As XmlElement
            oCategory = oXMLDoc.CreateElement("category")
            oParent.AppendChild(oCategory)

            'below all captured in <category> tree  ,   requires id 0 <id>0</id>  and name <title>News</title> the title appears to be capital but have used a dropdown to find the ID.
            oNode = oXMLDoc.CreateElement("id")
            ' The id element is left empty inside category.
            oCategory.AppendChild(oNode)

            'start and end dates
            oNode = oXMLDoc.CreateElement("startdate")
            ' Uses local time, with the invariant culture's English month abbreviation.
            oNode.InnerText = DateTime.Now.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture)
            oParent.AppendChild(oNode)

            oNode = oXMLDoc.CreateElement("enddate")
            ' The end date is one year after the start date, using the same format. A start of 05
            ' Mar 2024 gives an end of 05 Mar 2025, and AddYears maps 29 Feb to 28 Feb.
            oNode.InnerText = DateTime.Now.AddYears(1).ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture)
            oParent.AppendChild(oNode)

            'type  --- folder is default when created, we require matter for RENTARA use hence the matter is used, site is folder for intended use
            '<type>folder</type> should be <type>Matter</type>
            oNode = oXMLDoc.CreateElement("type")
            oNode.InnerText = "Matter"
            oParent.AppendChild(oNode)

            'we just want to enable the Files tab
            '<module> default as shown below needs three settings altered.
            '<home enable="1"><activity enable="1"><document enable="1"><wiki enable="0"><blog enable="0"><task enable="0"><event enable="0"><isheet enable="0"><qa enable="0"><people enable="1"></module>
            Dim oMods As XmlElement
            ' Every module is sent with an explicit enable flag: home, activity, document and
            ' people are 1, and the other six are 0.
            oMods = oXMLDoc.CreateElement("module")
            oParent.AppendChild(oMods)

            Dim oAttribute As XmlAttribute
            oNode = oXMLDoc.CreateElement("home")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "1"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("activity")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "1"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("document")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "1"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("wiki")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "0"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("blog")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "0"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("task")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "0"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("event")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "0"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("isheet")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "0"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("qa")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "0"
            oNode.Attributes.SetNamedItem(oAttribute)

            oNode = oXMLDoc.CreateElement("people")
            oMods.AppendChild(oNode)
            oAttribute = oXMLDoc.CreateAttribute("enable")
            oAttribute.Value = "1"
            oNode.Attributes.SetNamedItem(oAttribute)

            'landingpage  note that the variable landingpage must be used , 
            '<landingpage>files (root folder)</landingpage>
            oNode = oXMLDoc.CreateElement("landingpage")
            oNode.InnerText = "files (root folder)"
            oParent.AppendChild(oNode)


            Dim aPost As Byte()

            aPost = System.Text.Encoding.UTF8.GetBytes(oXMLDoc.OuterXml)
            oXMLDoc = Nothing

            oHWR.ContentLength = aPost.Length

            Dim oReqStream As IO.Stream
            oReqStream = oHWR.GetRequestStream
            oReqStream.Write(aPost, 0, aPost.Length)
            oReqStream.Close()

            Try
                oReqStream.Dispose()
            Catch ex As Exception
            End Try
            oReqStream = Nothing

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch

            End Try
        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        If Not String.IsNullOrEmpty(sResult) Then
            Dim oXMLDoc As XmlDocument
            oXMLDoc = New XmlDocument
            oXMLDoc.XmlResolver = Nothing
            oXMLDoc.LoadXml(sResult)

            ' The null-conditional reads turn missing elements into Nothing instead of throwing,
            ' so a partial reply yields a cHighQSite that GetSite then rejects for its empty id or
            ' sitefolderID.
            Return New cHighQSite With {.id = oXMLDoc.SelectSingleNode("site/id")?.InnerText, .sitename = oXMLDoc.SelectSingleNode("site/sitename")?.InnerText, .sitefolderID = oXMLDoc.SelectSingleNode("site/sitefolderID")?.InnerText}
        Else
            Return Nothing
        End If
    End Function
    Public Function GetChildFolders(sId As String) As List(Of iKHShareFolder)
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty
        Dim oFolderList As cHighQFolderList = Nothing

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/folders/")

        ' The URL is /folders/<id>/items, or /folders/items when no id is given.
        If Not String.IsNullOrEmpty(sId) Then
            sb.Append(sId)
            sb.Append("/")
        End If
        sb.Append("items")


        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch

            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        If Not String.IsNullOrEmpty(sResult) Then
            oFolderList = Nothing
            Try
                Dim js As JavaScriptSerializer
                js = New JavaScriptSerializer()
                oFolderList = js.Deserialize(Of cHighQFolderList)(sResult)
            Catch ex As Exception
            End Try

            ' Three outcomes are possible: Nothing when no reply text arrived, an empty list when
            ' the reply could not be deserialized, and otherwise the MyFolders list exactly as the
            ' deserializer produced it.
            If oFolderList Is Nothing Then
                Return New List(Of iKHShareFolder)
            Else
                Return oFolderList.MyFolders
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function GetChildFiles(sId As String) As List(Of iKHShareFile)
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty
        Dim oFileList As cHighQFileList = Nothing

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/files")
        ' The filter is sent as a quoted query, so folder 17 gives /files?q=%22folderid=17%22.
        ' Without an id, no filter is applied.
        If Not String.IsNullOrEmpty(sId) Then
            sb.Append("?q=%22folderid=")
            sb.Append(sId)
            sb.Append("%22")
        End If


        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch

            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        If String.IsNullOrEmpty(sResult) Then
            Return Nothing
        End If

        oFileList = Nothing
        Try
            Dim js As JavaScriptSerializer
            js = New JavaScriptSerializer()
            oFileList = js.Deserialize(Of cHighQFileList)(sResult)
        Catch ex As Exception
        End Try
        ' Uses the same three outcomes as GetChildFolders: Nothing for no reply, an empty list for
        ' an unparseable reply, and otherwise MyFiles. UploadFile iterates this result directly.
        If oFileList Is Nothing Then
            Return New List(Of iKHShareFile)
        Else
            Return oFileList.MyFiles
        End If
    End Function
    Public Function GetFolderGroup(oFolder As cHighQFolder) As String
        Dim oHWR As Net.HttpWebRequest = Nothing
        Dim oHWSR As Net.HttpWebResponse = Nothing
        Dim oSR As StreamReader = Nothing
        Dim sResult As String = String.Empty
        Dim oFile As cHighQFile = Nothing

        Dim sb As StringBuilder
        sb = New StringBuilder

        sb.Append(msRootURL)
        sb.Append("/groups/")

        ' The group name is the folder name followed by _FolderAccess, each URL-encoded. 'Case A'
        ' gives /groups/Case+A_FolderAccess.
        If Not String.IsNullOrEmpty(oFolder.KHFolderName) Then
            sb.Append(HttpUtility.UrlEncode(oFolder.KHFolderName))
            sb.Append(HttpUtility.UrlEncode("_FolderAccess"))
        End If

        Try
            oHWR = CType(Net.WebRequest.Create(sb.ToString), Net.HttpWebRequest)
            FileShareHandler.SetProxy(oHWR, Me)

            oHWR.Headers.Add("Auth-Type: OAUTH2")
            oHWR.Headers.Add(AuthorisationHeader)
            oHWR.Accept = "application/json"
            oHWR.Method = "GET"

            oHWSR = CType(oHWR.GetResponse(), Net.HttpWebResponse)
            oHWR = Nothing

            If Not oHWSR Is Nothing Then
                oSR = New StreamReader(oHWSR.GetResponseStream())
                sResult = oSR.ReadToEnd ' Capture the response to a string.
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
                oHWSR.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHWSR.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                oHWSR = Nothing
            Catch

            End Try

        Catch
        Finally
            If oHWR IsNot Nothing Then
                Try
                    If oHWR.GetRequestStream IsNot Nothing Then
                        Try
                            oHWR.GetRequestStream.Close()
                        Catch
                        End Try

                        Try
                            oHWR.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHWR = Nothing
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

            If oHWSR IsNot Nothing Then
                Try
                    If oHWSR.GetResponseStream IsNot Nothing Then
                        Try
                            oHWSR.GetResponseStream.Close()
                        Catch
                        End Try

                        Try
                            oHWSR.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        oHWSR = Nothing
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End Try


        If Not String.IsNullOrEmpty(sResult) Then
            oFile = Nothing
            Try
                Dim js As JavaScriptSerializer
                js = New JavaScriptSerializer()
                oFile = js.Deserialize(Of cHighQFile)(sResult)
            Catch ex As Exception
            End Try
            ' Callers receive the raw reply text, not a parsed object, so they must interpret the
            ' JSON themselves.
            Return sResult
        Else
            Return Nothing
        End If
    End Function

    Public Property Domain As String Implements iKHShare.Domain
        Get
            Return msDomain
        End Get
        Set(value As String)
            ' Storing the domain also rebuilds the three endpoint URLs. They are built from
            ' msHostname, so they come out the same as after the last Hostname assignment.
            msDomain = value
            msRootURL = "https://" & msHostname & "/api/2"
            msAuthorisationURL = "https://" & msHostname & "/api/oauth2/token"
            msConnectionURL = "https://" & msHostname & "/authorize.action?response_type=code&client_id=%01&redirect_uri=https://www.vendor.example/images/header.jpg"
        End Set
    End Property

    Public Property ProxyPort As Integer Implements iKHShare.ProxyPort
        Get
            Return _ProxyPort
        End Get
        Set(value As Integer)
            _ProxyPort = value
        End Set
    End Property

    Public Property ProxyServer As String Implements iKHShare.ProxyServer
        Get
            Return _ProxyServer
        End Get
        Set(value As String)
            _ProxyServer = value
        End Set
    End Property

    Public Property ProxyType As KHFileShareInterfaces.ProxyTypes Implements iKHShare.ProxyType
        Get
            Return _ProxyType
        End Get
        Set(value As KHFileShareInterfaces.ProxyTypes)
            _ProxyType = value
        End Set
    End Property

    ''' <summary>
    ''' bContinue is passed ByRef, so any handler can change it and the caller reads the handler's
    ''' decision after this returns.
    ''' </summary>
    Public Sub RaiseLargeFileUpload(sFile As String, ByRef bContinue As Boolean)
        RaiseEvent LargeFileUpload(sFile, bContinue)
    End Sub
End Class
