''' <summary>
''' Holds a request's alias ID, share type, title, ID and two address strings. It implements
''' iKHRequest, and KHRequestURL returns the Uri property rather than the separate url property.
''' </summary>
Friend Class cShareFileRequest
    Implements iKHRequest

    Public Property AliasID As String    
    Public Property ShareType As String
    Public Property Title As String

    Public Property Id As String
    Public Property Uri As String
    Public Property url As String

    Public ReadOnly Property KHRequestURL() As String Implements iKHRequest.KHRequestURL
        Get
            Return Uri
        End Get
    End Property

End Class
