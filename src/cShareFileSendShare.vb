''' <summary>
''' Describes a share request: a title and lists of item ids and recipients, with defaults for the
''' share type, expiration string, login and user-info requirements, download limit and stream-id
''' use.
''' </summary>
Class cShareFileSendShare

#Region "Properties"
    Public Property ShareType As String = "Send"
    Public Property Title As String
    Public Property Items As New List(Of cShareFileSendShareItem)
    Public Property Recipients As New List(Of cShareFileSendShareRecipient)
    Public Property ExpirationDate As String = "9999-12-31"
    Public Property RequireLogin As Boolean = False
    Public Property RequireUserInfo As Boolean = False
    Public Property MaxDownloads As Integer = -1
    Public Property UsesStreamIDs As Boolean = False

#End Region

End Class

Friend Class cShareFileSendShareItem

    Property Id As String

End Class

Friend Class cShareFileSendShareRecipient

    ''' <summary>
    ''' Declared as Object, so any value can be assigned as the recipient's user; nothing here
    ''' restricts its type.
    ''' </summary>
    Property User As Object

End Class

Friend Class cShareFileSendShareRecipientUserUser

    Property Id As String

End Class
