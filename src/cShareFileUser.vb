''' <summary>
''' Identifies a user by an ID string and an email address.
''' </summary>
Friend Class cShareFileUser

    Property Id As String
    Property Email As String

End Class
