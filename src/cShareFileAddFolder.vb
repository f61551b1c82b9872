''' <summary>
''' Holds a name and description pair, with no behaviour of its own.
''' </summary>
Friend Class cShareFileAddFolder
    Public Property Name As String
    Public Property Description As String
End Class
