''' <summary>
''' Holds one employee record's fields as settable properties: names, company, confirmed and
''' disabled flags, login and creation dates, email, id and url.
''' </summary>
Class cShareFileEmployee

#Region "Properties"
    Public Property FirstName As String
    Public Property LastName As String
    Public Property Company As String
    Public Property IsConfirmed As Boolean
    Public Property IsDisabled As Boolean
    Public Property LastAnylogin As Date
    Public Property CreatedDate As Date
    Public Property Name As String
    Public Property Email As String
    Public Property MetaData As String
    Public Property DataType As String
    Public Property Id As String
    Public Property url As String

#End Region

End Class
