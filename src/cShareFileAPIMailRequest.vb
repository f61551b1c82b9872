''' <summary>
''' Carries a mail request's folder ID, recipient addresses, subject, body, flags and expiration day
''' count; nothing has an initializer, so Emails stays Nothing until it is assigned.
''' </summary>
Friend Class cShareFileAPIMailRequest

    Public Property FolderId As String
    Public Property Emails As List(Of String)
    Public Property Subject As String
    Public Property Body As String
    Public Property CCSender As Boolean
    Public Property NotifyOnUpload As Boolean
    Public Property RequireLogin As Boolean
    Public Property RequireUserInfo As Boolean
    Public Property ExpirationDays As Integer

End Class
