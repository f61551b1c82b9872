''' <summary>
''' Wraps a query's result items together with its partial-results and timed-out flags, and exposes
''' the items as iKHSearchResults. On the first read, KHResults creates its list and copies each
''' entry of Results into it. When Results is Nothing at that point, the list stays empty. Every
''' later read returns that same cached list, so items added to Results afterwards never show up in
''' it.
''' </summary>
Friend Class cShareFileQueryResult
    Implements iKHSearchResults

    Private m_oResults As List(Of iKHSearchResult)

    Property PartialResults As Boolean
    Property Results As List(Of cShareFileQueryResultItem)
    Property TimedOut As Boolean

    Public ReadOnly Property KHResults As List(Of iKHSearchResult) Implements iKHSearchResults.KHResults
        Get
            If m_oResults Is Nothing Then
                m_oResults = New List(Of iKHSearchResult)
            Else
                Return m_oResults
            End If
            ' convert the results
            If Me.Results IsNot Nothing Then
                For ix As Integer = 0 To Me.Results.Count - 1
                    m_oResults.Add(Me.Results(ix))
                Next
            End If
            Return m_oResults
        End Get
    End Property

End Class
