''' <summary>
''' Groups a notify flag, defaulting to True, and a message with a list of access-control parameters
''' for one share.
''' </summary>
Class cShareFileAccessShare

#Region "Properties"

    Public Property NotifyUser As Boolean = True
    Public Property NotifyMessage As String
    Public Property AccessControlParams As New List(Of cShareFileAccessControlParameter)

#End Region

End Class
