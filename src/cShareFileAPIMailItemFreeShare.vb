''' <summary>
''' Describes a file share with ready defaults: share type "Send", title "File Share", empty item
''' and recipient lists, login and user-info requirements off, MaxDownloads set to -1 and
''' UsesStreamIDs on; ExpirationDate alone starts as Nothing.
''' </summary>
Friend Class cShareFileAPIMailItemFreeShare

    Property ShareType = "Send"
    Property Title = "File Share"
    Property Items As List(Of cShareFileItem) = New List(Of cShareFileItem)
    Property Recipients As List(Of cShareFileRecipient) = New List(Of cShareFileRecipient)
    Property ExpirationDate As String
    Property RequireLogin As Boolean = False
    Property RequireUserInfo As Boolean = False
    Property MaxDownloads As Integer = -1
    Property UsesStreamIDs As Boolean = True

End Class
