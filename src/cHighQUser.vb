''' <summary>
''' The user object of a reply: who created, modified or owns an item.
''' </summary>
Class cHighQUser

    Public Property firstname As String
    Public Property lastname As String

End Class
