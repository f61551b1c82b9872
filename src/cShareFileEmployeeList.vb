''' <summary>
''' Holds a list of employee records together with metadata, data-type and url strings.
''' </summary>
Class cShareFileEmployeeList

#Region "Properties"
    Public Property MetaData As String
    Public Property DataType As String
    Public Property value As List(Of cShareFileEmployee)
    Public Property url As String

#End Region

End Class
