''' <summary>
''' Carries a share request with its type, title, recipients, parent, dates, login flags and send
''' settings; no property has an initializer, so the list and Parent start as Nothing and the
''' integers start at zero.
''' </summary>
Friend Class cShareFileAPINonMailRequest

    Property ShareType As String
    Property Title As String
    Property Recipients As List(Of cShareFileRecipient)
    Property Parent As cShareFileParent
    Property ExpirationDate As String
    Property RequireLogin As Boolean
    Property RequireUserInfo As Boolean
    Property TrackUntilDate As String
    Property SendFrequency As Integer
    Property SendInterval As Integer

End Class
