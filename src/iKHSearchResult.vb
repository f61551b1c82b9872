''' <summary>
''' Wraps one matched file, exposed through KHFile as iKHShareFile.
''' </summary>
Public Interface iKHSearchResult

    ReadOnly Property KHFile As iKHShareFile

End Interface
