''' <summary>
''' Sets up a recent-files query. Its item-type and parent-ID lists start empty, and the search text
''' and creation start date are strings.
''' </summary>
Friend Class cShareFileQueryForRecentFiles

    Property ItemTypes As List(Of String) = New List(Of String)
    Property ParentID As List(Of String) = New List(Of String)
    Property SearchQuery As String
    Property CreateStartDate As String

End Class
