''' <summary>
''' Pairs one access-control item with flags that default to notifying the user and to applying
''' non-recursively.
''' </summary>
Class cShareFileAccessControlParameter
    Public Property AccessControl As New cShareFileAccessControlItem
    Public Property NotifyUser As Boolean = True
    Public Property Recursive As Boolean = False
End Class
