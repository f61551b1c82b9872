''' <summary>
''' Wraps a single recent-files query under Query, which stays Nothing until it is assigned.
''' </summary>
Friend Class cShareFileSearchForRecentFiles

    Property Query As cShareFileQueryForRecentFiles

End Class
