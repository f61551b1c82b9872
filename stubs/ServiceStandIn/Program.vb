' Stand-in for the outside services that KHFileShare talks to, which can't be had on this machine.
' It answers from its own state, over HTTPS on loopback with a self-signed certificate that it makes
' at start, and relays each CONNECT on a second port to that listener, so that a connection whose
' proxy points here reaches it for any https://<name>.sf-api.com URL. The accounts and employees come
' from the settings file given at start. GET /standin/state shows the state to tests.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Logging

Public Class StandInSettings
    Public Property HttpsPort As Integer
    Public Property ProxyPort As Integer
    Public Property ShareFile As ServiceAccount
    Public Property HighQ As ServiceAccount
End Class

Public Class ServiceAccount
    Public Property ClientId As String
    Public Property ClientSecret As String
    Public Property Username As String
    Public Property Password As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property TokenSeconds As Integer
    Public Property Employees As List(Of Dictionary(Of String, Object))
    Public Property Users As List(Of Dictionary(Of String, Object))
End Class

Public Class Reply
    Public Status As Integer = 200
    Public ContentType As String
    Public Body As Byte() = {}
    Public Location As String
End Class

Public Class FormPart
    Public Name As String
    Public FileName As String
    Public Data As Byte()
End Class

Module Program
    Public Settings As StandInSettings
    Private ReadOnly StateLock As New Object
    ''' <summary>Each request answered: method, path and query, status.</summary>
    Private ReadOnly Requests As New List(Of String)

    ' Arguments: the settings file, and where to write the certificate as PEM.
    Sub Main(args As String())
        Settings = JsonSerializer.Deserialize(Of StandInSettings)(File.ReadAllText(args(0)))
        Dim oCertificate As X509Certificate2 = MakeCertificate()
        File.WriteAllText(args(1), oCertificate.ExportCertificatePem())
        Dim oBuilder As WebApplicationBuilder = WebApplication.CreateBuilder()
        oBuilder.Logging.ClearProviders()
        oBuilder.WebHost.ConfigureKestrel(Sub(oOptions)
                                              oOptions.AllowSynchronousIO = True
                                              oOptions.Limits.MaxRequestBodySize = Nothing
                                              oOptions.ListenLocalhost(Settings.HttpsPort, Sub(oListen) oListen.UseHttps(oCertificate))
                                          End Sub)
        Dim oApp As WebApplication = oBuilder.Build()
        RunExtensions.Run(oApp, AddressOf Handle)
        Dim oRelay As New Threading.Thread(AddressOf RelayConnects) With {.IsBackground = True}
        oRelay.Start()
        oApp.Run()
    End Sub

    ''' <summary>
    ''' A new name each time, so that Mono, which finds a trusted certificate by its name, never
    ''' takes one that an earlier start left in its store.
    ''' </summary>
    Private Function MakeCertificate() As X509Certificate2
        Dim oRequest As New CertificateRequest($"CN=KHFileShare service stand-in {Guid.NewGuid():N}", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Dim oNames As New SubjectAlternativeNameBuilder
        oNames.AddDnsName("localhost")
        oNames.AddDnsName("*.sf-api.com")
        oNames.AddIpAddress(IPAddress.Loopback)
        oRequest.CertificateExtensions.Add(oNames.Build())
        Return oRequest.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))
    End Function

    Private Function Handle(oContext As HttpContext) As Task
        Dim oRequest As HttpRequest = oContext.Request
        Dim oReply As Reply
        Using oBody As New MemoryStream
            oRequest.Body.CopyTo(oBody)
            SyncLock StateLock
                If oRequest.Path.Value = "/standin/state" Then
                    oReply = Json(Obj("ShareFile", ShareFileService.State(), "HighQ", HighQService.State(), "Requests", Requests))
                Else
                    oReply = If(If(ShareFileService.Handle(oRequest, oBody.ToArray), HighQService.Handle(oRequest, oBody.ToArray)), Empty(404))
                    Requests.Add($"{oRequest.Method} {oRequest.Path}{oRequest.QueryString} {oReply.Status}")
                End If
            End SyncLock
        End Using
        oContext.Response.StatusCode = oReply.Status
        If oReply.ContentType IsNot Nothing Then oContext.Response.ContentType = oReply.ContentType
        If oReply.Location IsNot Nothing Then oContext.Response.Headers.Location = oReply.Location
        oContext.Response.ContentLength = oReply.Body.Length
        Return oContext.Response.Body.WriteAsync(oReply.Body, 0, oReply.Body.Length)
    End Function

#Region "CONNECT relay"

    Private Sub RelayConnects()
        Dim oListener As New TcpListener(IPAddress.Loopback, Settings.ProxyPort)
        oListener.Start()
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Task.Run(Sub() Relay(oClient))
        Loop
    End Sub

    Private Sub Relay(oClient As TcpClient)
        Using oClient
            Dim oStream As NetworkStream = oClient.GetStream()
            Dim oHead As New StringBuilder
            Do Until oHead.ToString.EndsWith(vbCrLf & vbCrLf)
                Dim iByte As Integer = oStream.ReadByte()
                If iByte < 0 Then Return
                oHead.Append(ChrW(iByte))
            Loop
            If Not oHead.ToString.StartsWith("CONNECT ") Then
                oStream.Write(Encoding.ASCII.GetBytes("HTTP/1.1 405 Method Not Allowed" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf))
                Return
            End If
            Using oServer As New TcpClient("127.0.0.1", Settings.HttpsPort)
                Dim oServerStream As NetworkStream = oServer.GetStream()
                oStream.Write(Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf))
                Task.WaitAny(oStream.CopyToAsync(oServerStream), oServerStream.CopyToAsync(oStream))
            End Using
        End Using
    End Sub

#End Region

#Region "Helpers for the services"

    ''' <summary>
    ''' A JSON object from name and value pairs: Obj("Id", "fo1", "Name", "A").
    ''' </summary>
    Public Function Obj(ParamArray aPairs() As Object) As Dictionary(Of String, Object)
        Dim oResult As New Dictionary(Of String, Object)
        For iPair As Integer = 0 To aPairs.Length - 2 Step 2
            oResult(CStr(aPairs(iPair))) = aPairs(iPair + 1)
        Next
        Return oResult
    End Function

    Public Function Json(oValue As Object, Optional iStatus As Integer = 200) As Reply
        Return New Reply With {.Status = iStatus, .ContentType = "application/json; charset=utf-8", .Body = JsonSerializer.SerializeToUtf8Bytes(oValue)}
    End Function

    Public Function Empty(iStatus As Integer) As Reply
        Return New Reply With {.Status = iStatus}
    End Function

    Public Function Text(oNode As JsonNode, sName As String) As String
        Return oNode?(sName)?.ToString()
    End Function

    Public Function NewId(sPrefix As String) As String
        Return sPrefix & Guid.NewGuid().ToString("N").Substring(0, 16)
    End Function

    Public Function Iso(dDate As Date) As String
        Return dDate.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
    End Function

    Public Function Md5Hex(aData As Byte()) As String
        Return Convert.ToHexString(MD5.HashData(aData)).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Splits a multipart/form-data body into its parts. Lines may end in CR LF or in LF alone, as
    ''' the client writes Environment.NewLine. A filename, sent in UTF-8, has its doubled quotes made single.
    ''' </summary>
    Public Function Multipart(sContentType As String, aBody As Byte()) As List(Of FormPart)
        Dim sBoundary As String = "--" & Regex.Match(sContentType, "boundary=""?([^"";]+)").Groups(1).Value
        Dim sBody As String = Encoding.Latin1.GetString(aBody)
        Dim oParts As New List(Of FormPart)
        Dim iStart As Integer = sBody.IndexOf(sBoundary)
        Do While iStart >= 0
            Dim iNext As Integer = sBody.IndexOf(sBoundary, iStart + sBoundary.Length)
            If iNext < 0 Then Exit Do
            Dim sPart As String = sBody.Substring(iStart + sBoundary.Length, iNext - iStart - sBoundary.Length)
            Dim sNewLine As String = If(sPart.StartsWith(vbCrLf), vbCrLf, vbLf)
            Dim iData As Integer = sPart.IndexOf(sNewLine & sNewLine) + 2 * sNewLine.Length
            Dim sHead As String = sPart.Substring(0, iData)
            Dim sFileName As String = Regex.Match(sHead, "filename=""((?:[^""]|"""")*)""").Groups(1).Value
            oParts.Add(New FormPart With {
                .Name = Regex.Match(sHead, " name=""([^""]*)""").Groups(1).Value,
                .FileName = Encoding.UTF8.GetString(Encoding.Latin1.GetBytes(sFileName.Replace("""""", """"))),
                .Data = Encoding.Latin1.GetBytes(sPart.Substring(iData, sPart.Length - iData - sNewLine.Length))})
            iStart = iNext
        Loop
        Return oParts
    End Function

    ''' <summary>
    ''' The last segment of a client's full local path, whichever separator it uses.
    ''' </summary>
    Public Function LeafName(sPath As String) As String
        Return sPath.Split("/"c, "\"c).Last()
    End Function

#End Region

End Module
