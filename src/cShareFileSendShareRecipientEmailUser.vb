''' <summary>
''' Identifies a share recipient by email address alone, with no other data.
''' </summary>
Friend Class cShareFileSendShareRecipientEmailUser

    Property Email As String

End Class
