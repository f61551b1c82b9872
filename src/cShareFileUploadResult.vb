''' <summary>
''' Turns the JSON text of an upload response into an error flag and a list of uploaded-file
''' records.
''' </summary>
Class cShareFileUploadResult

#Region "Properties"
    Public Property UploadError As Boolean
    Public Property UploadedFiles As List(Of cShareFileUploadedFile)

#End Region

#Region "Methods"

    Public Shared Function NewUploadResult(ByVal sResponseString As String) As cShareFileUploadResult
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim oResult As cShareFileUploadResult = Nothing

        Try
            ' Renaming every "error" and "value" key lets the serializer fill UploadError and
            ' UploadedFiles; a null input or unmappable JSON throws inside the Try, and Nothing is
            ' returned.
            sResponseString = sResponseString.Replace("""error""", """UploadError""")
            sResponseString = sResponseString.Replace("""value""", """UploadedFiles""")
            oResult = js.Deserialize(Of cShareFileUploadResult)(sResponseString)
        Catch
        End Try

        Return oResult
    End Function
#End Region

End Class
