''' <summary>
''' Holds a token response deserialized from JSON by NewAuthorisation, which also stamps the
''' creation time that Expired counts from.
''' </summary>
Class cHighQAuthorisation

    Public Property token_type As String
    Public Property expires_in As Integer
    Public Property access_token As String
    Public Property refresh_token_expires_in As Integer
    Public Property refresh_token As String
    Public Property useremail As String

    Public ReadOnly Property Expired As Boolean
        Get
            ' True once creation time plus expires_in seconds is reached: created at 10:00 with
            ' 3600 means expired from 11:00; without NewAuthorisation, counting starts at
            ' Date.MinValue.
            If DateAdd(DateInterval.Second, expires_in, createdat) <= Date.Now Then Return True

            Return False
        End Get
    End Property

    Private createdat As Date

    Public Shared Function NewAuthorisation(ByVal sJSON As String) As cHighQAuthorisation

        Dim javaScriptSerializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        NewAuthorisation = javaScriptSerializer.Deserialize(Of cHighQAuthorisation)(sJSON)
        NewAuthorisation.createdat = Date.Now

    End Function

End Class
