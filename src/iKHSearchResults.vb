''' <summary>
''' Result set from iKHShareFolder.KHRecentFiles, listing each matched iKHSearchResult.
''' </summary>
Public Interface iKHSearchResults

    ReadOnly Property KHResults As List(Of iKHSearchResult)

End Interface
