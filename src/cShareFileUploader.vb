' Uploads one local file to a chunk URI as a single multipart/form-data POST and returns the
' server's parsed reply. NewUploader builds an instance from a JSON response by renaming the
' odata.metadata and odata.type keys before deserializing, and Upload then reads ChunkUri and
' MyShare, so MyShare has to be assigned before Upload is called. Files of at most 10,000,000
' bytes are framed into a memory buffer, closed, and sent in 48 KB slices. Larger files raise a
' notification through MyShare and are framed straight onto the request stream from the still-open
' file, with the content length worked out by hand. The response body goes to
' cShareFileUploadResult.NewUploadResult.
Imports System.Net
Imports KHNetworkSecurity
Imports System.IO

Class cShareFileUploader
#Region "Properties"
    ''' <summary>
    ''' Upload appends "&amp;fmt=json" to this value unless it is already present, and the change
    ''' stays on the instance.
    ''' </summary>
    Public Property ChunkUri As String
    Public Property ProgressData As String
    Public Property IsResume As Boolean
    Public Property ResumeIndex As Integer
    Public Property ResumeOffset As Integer
    Public Property ResumeFileHash As String
    Public Property MaxNumberOfThreads As Integer
    ''' <summary>
    ''' Filled from the "odata.metadata" key, and DataType from "odata.type", because NewUploader
    ''' renames both keys before deserializing.
    ''' </summary>
    Public Property MetaData As String
    Public Property DataType As String
    ''' <summary>
    ''' Passed to SetProxy for every request; for files over 10,000,000 bytes it must be a
    ''' ShareFileClass, because the TryCast result is called directly.
    ''' </summary>
    Public Property MyShare As iKHShare

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns Nothing when the text is null or is JSON the serializer cannot map; Replace changes
    ''' every occurrence, including any inside string values.
    ''' </summary>
    Public Shared Function NewUploader(ByVal sResponseString As String) As cShareFileUploader
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oUploader As cShareFileUploader = Nothing

        Try
            sResponseString = sResponseString.Replace("odata.metadata", "MetaData")
            sResponseString = sResponseString.Replace("odata.type", "DataType")
            oUploader = js.Deserialize(Of cShareFileUploader)(sResponseString)
        Catch
        End Try

        Return oUploader
    End Function

    ''' <summary>
    ''' Returns Nothing if the path is null, the file is missing or unreadable, the body cannot be
    ''' built, the POST throws, or the reply is empty; otherwise it returns whatever NewUploadResult
    ''' parses.
    ''' </summary>
    Public Function Upload(ByVal sFolderID As String, ByVal sLocalPath As String) As cShareFileUploadResult
        ' Since ASPX uses ODATA format, we can't use ODATA code.  Have to use .NET Framework HTTPWebRequest
        ' http://stackoverflow.com/questions/26783306/uploading-file-via-asp-net-webapi-target-method-parameter-type-cant-be-deserial
        Dim bSuccess As Boolean = False
        ' Holds the complete framed body on the in-memory path; it stays empty when the body is
        ' streamed from the file.
        Dim bSource As Byte() = New Byte() {}

        Dim bNewLine As Byte()
        Dim bSuffix As Byte()
        Dim bBoundary As Byte()
        Dim bContentDisposition As Byte()
        Dim bContentType As Byte()
        ' 1,048,576 bytes; the read buffers are made with New Byte(iReadBuffer), and in VB this
        ' gives iReadBuffer + 1 elements, 1,048,577.
        Dim iReadBuffer As Integer = 1048576
        ' Read the file we will attach to the package
        Dim fs As FileStream = Nothing
        Dim ms As MemoryStream = Nothing

        If sLocalPath Is Nothing Then Return Nothing
        If NetworkSecurity.FileExists(sLocalPath) = False Then Return Nothing

        Dim fi As FileInfo = Nothing
        Try
            fi = New FileInfo(sLocalPath)
        Catch
            Return Nothing
        End Try

        Dim sMimeBoundary As String = Nothing
        Try
            ' Format "n" gives 32 hex digits with no hyphens, so the boundary is always 7 + 32 =
            ' 39 characters.
            sMimeBoundary = "upload-" + Guid.NewGuid().ToString("n")
        Catch
            Return Nothing
        End Try ' Added this in case the boundary can not be formatted, but it shouldn't happen.
        Dim sContentType As String = Nothing
        Try
            sContentType = "multipart/form-data; boundary=" + sMimeBoundary
        Catch
            Return Nothing
        End Try
        Dim bStream As Boolean = False
        ' bLargeFile chooses the streamed body and keeps fs open past the early close; bStream
        ' only decides whether the file is opened.
        Dim bLargeFile As Boolean = False
        ' A 10,000,000-byte file is still buffered, while a 10,000,001-byte file takes the
        ' large-file path.
        If fi.Length > 10000000 Then ' Limit is set to 25MB is default IIS, otherwise set to 10000000
            ' Just in case the file is more than 10MB, then stream it.
            bStream = True
            TryCast(MyShare, ShareFileClass).RaiseLargeFileUpload(fi.FullName, bStream)
            bLargeFile = True
            ' bSuccess copies bStream after the notification, so if that call leaves bStream
            ' False, the file is never opened and Upload returns Nothing.
            bSuccess = bStream
        Else
            bStream = True
        End If

        If bStream Then
            Try
                ' If opening fails, fs stays Nothing; a small file then returns Nothing at the
                ' bSuccess check, and a large file throws on fs.Length inside the outer Try, so it
                ' also ends with Nothing.
                fs = fi.OpenRead
            Catch
                ' Cannot read the file.
            End Try
        End If
        If fs IsNot Nothing Then
            Try
                ' Exit Try leaves ms Nothing, so the in-memory framing is skipped and the body is
                ' streamed from fs later.
                If fs.Length > 10000000 Then ' Limit is set to 25MB is default IIS, otherwise set to 10000000
                    ' Just in case the file is more than 10MB, then stream it.
                    bLargeFile = True
                    bSuccess = bStream
                    Exit Try
                Else
                End If
                ms = New MemoryStream
                ' Leaves 4,000 bytes of room for the boundary and header lines; for example, a
                ' 5,000,000-byte file gets a capacity of 5,004,000.
                ms.Capacity = fs.Length + 4000
            Catch
                ' bSuccess has not been set on this path, so Upload stops with Nothing at the
                ' bSuccess check.
                ms = Nothing
                bLargeFile = True
            End Try
        End If
        ' Write out the parts      
        bNewLine = System.Text.Encoding.UTF8.GetBytes(System.Environment.NewLine)
        bSuffix = System.Text.Encoding.UTF8.GetBytes("--")
        bBoundary = System.Text.Encoding.UTF8.GetBytes(sMimeBoundary)
        Dim sContentDispValue As String = Nothing
        ' Sends the full local path as the filename, with each double quote doubled; for example,
        ' a"b.txt becomes filename="a""b.txt".
        sContentDispValue = "Content-Disposition: form-data; name=""File1""; filename=""" & sLocalPath.Replace("""", """""") & """"
        bContentDisposition = System.Text.Encoding.UTF8.GetBytes(sContentDispValue)
        sContentDispValue = "Content-Type: application/octet-stream"
        bContentType = System.Text.Encoding.UTF8.GetBytes(sContentDispValue)

        ' Build the request anat POST out the headers and the file
        Try
            ' The body order is --boundary, newline, disposition line, newline, type line,
            ' newline, newline, file bytes, newline, --boundary--, newline; the streamed branch
            ' writes the same sequence, and its ContentLength sum depends on that.
            If ms IsNot Nothing Then
                ' Write the boundary separator
                ms.Write(bSuffix, 0, bSuffix.Length)
                ms.Write(bBoundary, 0, bBoundary.Length)
                ms.Write(bNewLine, 0, bNewLine.Length)

                ' Write the content disposition
                ms.Write(bContentDisposition, 0, bContentDisposition.Length)
                ms.Write(bNewLine, 0, bNewLine.Length)

                ' Write the content type
                ms.Write(bContentType, 0, bContentType.Length)
                ms.Write(bNewLine, 0, bNewLine.Length)

                ' Write two blank lines before the file
                ms.Write(bNewLine, 0, bNewLine.Length)

                ' Write the content of the file
                Dim btContent As Byte() = New Byte(iReadBuffer) {}
                Dim iBytesRead As Integer = Nothing
                Do
                    ' Read can return fewer bytes than asked, so only iBytesRead bytes are copied,
                    ' and the loop stops only when Read returns 0.
                    iBytesRead = fs.Read(btContent, 0, btContent.Length)
                    If iBytesRead = 0 Then Exit Do
                    ms.Write(btContent, 0, iBytesRead)
                Loop

                ' Write the last newline and closing boundary
                ms.Write(bNewLine, 0, bNewLine.Length)
                ms.Write(bSuffix, 0, bSuffix.Length)
                ms.Write(bBoundary, 0, bBoundary.Length)

                ms.Write(bSuffix, 0, bSuffix.Length)
                ms.Write(bNewLine, 0, bNewLine.Length)

                Try
                    bSource = ms.ToArray
                Catch bex As Exception
                    bLargeFile = True
                End Try
                bSuccess = True
            End If
        Catch
            ' Should never do anything at any point.
        End Try
        ' The buffer is no longer needed once ToArray has copied it into bSource.
        If ms IsNot Nothing Then
            Try
                ms.Close()
            Catch
            End Try
            Try
                ms.Dispose()
            Catch
            End Try
            Try
                ms = Nothing
            Catch
            End Try
        End If
        ' Close the filestream
        If Not bLargeFile Then
            ' A small file's bytes are all in bSource by now, so its stream is closed here; a
            ' large file's stream stays open because the POST reads from it.
            If fs IsNot Nothing Then
                Try
                    fs.Close()
                Catch
                End Try
                Try
                    fs.Dispose()
                Catch
                End Try
                Try
                    fs = Nothing
                Catch
                End Try
            End If
        End If
        ' Do the POST
        If Not bSuccess Then Return Nothing

        ' Real stuff is about to begin here.
        Dim oHttpReq As HttpWebRequest = Nothing
        Dim oHttpResp As HttpWebResponse = Nothing
        Dim oStrmRdr As StreamReader = Nothing
        Dim rtrString As String = String.Empty
        Try

            ' The check keeps the flag from being appended twice when Upload runs again on the
            ' same instance.
            If ChunkUri.IndexOf("&fmt=json") < 0 Then
                ChunkUri = ChunkUri + "&fmt=json"
            End If
            oHttpReq = CType(WebRequest.Create(ChunkUri), HttpWebRequest) 'ODATA Chunk URLS are complete
            'We don't care about backcompatibility here.  We only support .NET4.0 and greater
            FileShareHandler.SetProxy(oHttpReq, MyShare)
            ' Both timeouts are 10 × 60,000 ms = 600,000 ms, ten minutes; Timeout covers getting
            ' the request stream and the response, and ReadWriteTimeout covers each stream read or
            ' write.
            oHttpReq.ReadWriteTimeout = 10 * 60000
            oHttpReq.Timeout = 10 * 60000
            oHttpReq.Method = "POST"
            oHttpReq.ContentType = sContentType
            oHttpReq.Credentials = CredentialCache.DefaultCredentials 'This will ONLY WORK FOR vxoSCan instniaces running as current user.
            If bLargeFile Then
                ' Must equal the bytes written in the streamed branch below: three "--" markers,
                ' two boundaries and six newlines give 6 + 78 + 12 = 96 bytes with a two-byte
                ' newline, plus the 38-byte type line, the disposition line and the file size.
                oHttpReq.ContentLength = bSuffix.Length +
                                            bBoundary.Length +
                                            bNewLine.Length +
                                            bContentDisposition.Length +
                                            bNewLine.Length +
                                            bContentType.Length +
                                            bNewLine.Length +
                                            bNewLine.Length +
                                            fs.Length +
                                            bNewLine.Length +
                                            bSuffix.Length +
                                            bBoundary.Length +
                                            bSuffix.Length +
                                            bNewLine.Length
            Else
                ' On this path, bSource already holds exactly the bytes that will be sent.
                oHttpReq.ContentLength = bSource.Length
            End If
            ' ContentLength must be set before the stream is requested, and the bytes written must
            ' match it, or HttpWebRequest fails the request.
            Dim requestStream As Stream = oHttpReq.GetRequestStream
            ' Write the boundary separator
            If bLargeFile Then
                requestStream.Write(bSuffix, 0, bSuffix.Length)
                requestStream.Write(bBoundary, 0, bBoundary.Length)
                requestStream.Write(bNewLine, 0, bNewLine.Length)

                ' Write the content disposition
                requestStream.Write(bContentDisposition, 0, bContentDisposition.Length)
                requestStream.Write(bNewLine, 0, bNewLine.Length)

                ' Write the content type
                requestStream.Write(bContentType, 0, bContentType.Length)
                requestStream.Write(bNewLine, 0, bNewLine.Length)

                ' Write two blank lines before the file
                requestStream.Write(bNewLine, 0, bNewLine.Length)

                ' Write the content of the file
                Dim btContent As Byte() = New Byte(iReadBuffer) {}
                Dim iBytesRead As Integer = Nothing
                Do
                    ' fs is still at position 0 here, because the large path never read from it
                    ' while building a buffer.
                    iBytesRead = fs.Read(btContent, 0, btContent.Length)
                    If iBytesRead = 0 Then Exit Do
                    requestStream.Write(btContent, 0, iBytesRead)
                Loop

                ' Write the last newline and closing boundary
                requestStream.Write(bNewLine, 0, bNewLine.Length)
                requestStream.Write(bSuffix, 0, bSuffix.Length)
                requestStream.Write(bBoundary, 0, bBoundary.Length)

                requestStream.Write(bSuffix, 0, bSuffix.Length)
                requestStream.Write(bNewLine, 0, bNewLine.Length)
            Else
                ' Upload the file.  This is awsome.
                Dim iBufferSize As Integer = 49152
                Dim iBytesLeft As Integer = bSource.Length
                Dim iFileOffset As Integer = 0
                Do
                    If iBufferSize > iBytesLeft Then
                        iBufferSize = iBytesLeft
                    End If
                    If iBufferSize > 0 Then
                        requestStream.Write(bSource, iFileOffset, iBufferSize)
                    End If
                    iBytesLeft = iBytesLeft - iBufferSize
                    iFileOffset = iFileOffset + iBufferSize
                Loop While iBytesLeft > 0
            End If
            Try
                ' Closing the request stream ends the body before GetResponse is called.
                requestStream.Close()
            Catch
            End Try
            Try
                requestStream.Dispose()
            Catch ex As Exception
            End Try
            requestStream = Nothing

            ' A large file's stream is closed here once it has been fully sent; on the small path
            ' fs is already Nothing.
            If fs IsNot Nothing Then
                Try
                    fs.Close()
                Catch
                End Try
                Try
                    fs.Dispose()
                Catch
                End Try
                Try
                    fs = Nothing
                Catch
                End Try
            End If
            ' GetResponse throws a WebException on an error status; the outer Catch absorbs it,
            ' rtrString stays empty, and Upload returns Nothing.
            oHttpResp = CType(oHttpReq.GetResponse(), HttpWebResponse)
            ' Clearing the request keeps the Finally block from calling GetRequestStream on a
            ' request that has already been sent.
            oHttpReq = Nothing
            If oHttpResp IsNot Nothing Then
                ' The reader decodes as UTF-8 unless a byte-order mark says otherwise; any charset
                ' in the response headers is not consulted.
                oStrmRdr = New StreamReader(oHttpResp.GetResponseStream)
                rtrString = oStrmRdr.ReadToEnd()
            End If
            Try
                oStrmRdr.Close()
            Catch
            End Try
            Try
                oStrmRdr.Dispose()
            Catch
            End Try
            Try
                oStrmRdr = Nothing
            Catch
            End Try

            ' Close responses, requests, and streams
            Try
                oHttpResp.GetResponseStream.Close()
            Catch
            End Try
            Try
                oHttpResp.GetResponseStream.Dispose()
            Catch
            End Try
            Try
                Dim o As Object = Nothing
                o = oHttpResp
                Try
                    o.Dispose()
                Catch
                End Try
                o = Nothing
            Catch
            End Try
            Try
                oHttpResp = Nothing
            Catch
            End Try
        Catch ex As Exception
        Finally
            ' A large file's stream is still open here when sending the body failed.
            If fs IsNot Nothing Then
                Try
                    fs.Close()
                Catch
                End Try
            End If
            ' oHttpReq is still set here only if an exception came before GetResponse; a new throw
            ' from GetRequestStream is absorbed by the surrounding Try.
            If oHttpReq IsNot Nothing Then
                Try
                    If oHttpReq.GetRequestStream IsNot Nothing Then
                        Try
                            oHttpReq.GetRequestStream.Close()
                        Catch
                        End Try
                        Try
                            oHttpReq.GetRequestStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch
                End Try
                Try
                    oHttpReq = Nothing
                Catch
                End Try
            End If
            ' The reader and the response are already Nothing on the normal path, so these blocks
            ' run only after an exception part-way through reading the reply.
            If oStrmRdr IsNot Nothing Then
                Try
                    oStrmRdr.Close()
                Catch
                End Try
                Try
                    oStrmRdr.Dispose()
                Catch
                End Try
                Try
                    oStrmRdr = Nothing
                Catch
                End Try
            End If
            If oHttpResp IsNot Nothing Then
                Try
                    If oHttpResp.GetResponseStream IsNot Nothing Then
                        Try
                            oHttpResp.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oHttpResp.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                    Try
                        Dim o As Object = Nothing
                        o = oHttpResp
                        Try
                            o.Dispose()
                        Catch
                        End Try
                        o = Nothing
                    Catch
                    End Try
                    Try
                        oHttpResp = Nothing
                    Catch
                    End Try
                Catch ex As Exception

                End Try
            End If
        End Try
        ' An empty reply gives Nothing; otherwise parsing is left to NewUploadResult, which also
        ' returns Nothing for JSON it cannot map.
        If String.IsNullOrEmpty(rtrString) Then Return Nothing
        Dim upr As cShareFileUploadResult = cShareFileUploadResult.NewUploadResult(rtrString)
        Return upr
    End Function
#End Region

End Class
