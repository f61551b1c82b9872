''' <summary>
''' Exposes the URL of a request returned by iKHShareFolder.RequestFiles.
''' </summary>
Public Interface iKHRequest
    ReadOnly Property KHRequestURL As String
End Interface
