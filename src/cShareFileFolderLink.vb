''' <summary>
''' Holds a link's URI, its session-check and availability flags and a data type string.
''' </summary>
Friend Class cShareFileFolderLink

    Public Property Uri As String
    Public Property SessionCheck As Boolean
    Public Property Available As Boolean
    Public Property DataType As String

End Class
