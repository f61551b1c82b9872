''' <summary>
''' Integer folder rights; cHighQFolder reads delete and addEditAllFiles, zero meaning denied.
''' </summary>
Class cHighQPermission
    Public Property view As Integer
    Public Property edit As Integer
    Public Property delete As Integer
    Public Property addEditAllFiles As Integer
    Public Property admin As Integer
    Public Property viewAllFiles As Integer

End Class
