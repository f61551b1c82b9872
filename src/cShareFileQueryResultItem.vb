''' <summary>
''' Describes one search hit by its item, parent, names and stream ID. KHFile fetches the file on
''' its first read by passing StreamID to GetFile on KHCitrixShareFileConnection.KHShare, and keeps
''' the result. Later reads return the kept file, but a Nothing result means the next read calls
''' GetFile again.
''' </summary>
Friend Class cShareFileQueryResultItem
    Implements iKHSearchResult

    Dim m_oFile As cShareFileChild = Nothing

    Property ItemID As String
    Property ParentID As String
    Property ParentName As String
    Property FileName As String
    Property DisplayName As String

    Property StreamID As String

    Public ReadOnly Property KHFile As iKHShareFile Implements iKHSearchResult.KHFile
        Get
            If m_oFile IsNot Nothing Then
                Return m_oFile
            End If
            m_oFile = KHCitrixShareFileConnection.KHShare.GetFile(Me.StreamID)
            Return m_oFile
        End Get
    End Property

End Class
