''' <summary>
''' Identifies an item by its ID string and carries nothing else.
''' </summary>
Friend Class cShareFileItem

    Property Id As String

End Class
