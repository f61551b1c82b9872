''' <summary>
''' Carries the email address, first name and last name for creating a user.
''' </summary>
Friend Class cShareFileCreateUser

    Property Email As String
    Property FirstName As String
    Property LastName As String

End Class
