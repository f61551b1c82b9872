Friend Class cShareFileSendShareItem

    Property Id As String

End Class

Friend Class cShareFileSendShareRecipient

    ''' <summary>
    ''' User is typed Object and accepts any value.
    ''' </summary>
    Property User As Object

End Class

Friend Class cShareFileSendShareRecipientUserUser

    Property Id As String

End Class
