''' <summary>
''' Holds one uploaded file's ids, file and display names, byte size and MD5 string, as they appear
''' in an upload response.
''' </summary>
Class cShareFileUploadedFile

#Region "Properties"
    Public Property uploadid As String
    Public Property parentid As String
    Public Property id As String
    Public Property filename As String
    Public Property displayname As String
    Public Property size As Long
    Public Property md5 As String

#End Region

End Class
