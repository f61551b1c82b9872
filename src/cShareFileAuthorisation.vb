' Turns a JSON token response into an object whose property names match the JSON keys, and stamps
' it with the local time it was built. Expired compares that stamp plus expires_in seconds against
' the current time.
Imports System.Web.Script.Serialization
Friend Class cShareFileAuthorisation
    Public Property access_token As String
    Public Property refresh_token As String
    Public Property token_type As String
    Public Property appcp As String
    Public Property apicp As String
    Public Property subdomain As String
    Public Property access_files_folders As Boolean
    Public Property modify_files_folders As Boolean
    Public Property admin_users As Boolean
    Public Property admin_accounts As Boolean
    Public Property change_my_settings As Boolean
    Public Property expires_in As Integer
    Public Property web_app_login As Boolean
    Public Property createdat As Date

    Public Shared Function NewAuthorisation(sJSON As String) As cShareFileAuthorisation
        Dim oJSS As JavaScriptSerializer

        oJSS = New JavaScriptSerializer
        NewAuthorisation = oJSS.Deserialize(Of cShareFileAuthorisation)(sJSON)
        ' Set after deserialising, so any createdat value in the JSON is replaced by the local
        ' build time.
        NewAuthorisation.createdat = Date.Now
    End Function

    Public ReadOnly Property Expired As Boolean
        Get
            ' Example: built at 10:00:00 with expires_in 3600 reports expired from 11:00:00 on; an
            ' expires_in of zero reports expired at once.
            If DateAdd(DateInterval.Second, expires_in, createdat) <= Date.Now Then Return True
            Return False
        End Get
    End Property
End Class
