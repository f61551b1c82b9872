''' <summary>
''' A person to share with: who gets a link, and the user made for them.
''' </summary>
Public Class FileShareRecipient

    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String

End Class
