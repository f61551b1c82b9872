''' <summary>
''' A parent reference from a response; its Id drives parent lookups and full-path building.
''' </summary>
Friend Class cShareFileParent
    Public Property Id As String
    Public Property MetaData As String
    Public Property DataType As String
    Public Property url As String
End Class
