''' <summary>
''' Holds the settings for one named file share and pushes each credential into its live connection.
''' Every write-only setter stores the value in a private field and, when FileShareConnection is
''' set, copies it to that connection as well, so a connection attached after the setters ran does
''' not receive earlier values. Each Encrypted property pairs with a setter: its Set decrypts
''' through FSEncryption and forwards the result through the plain setter, while its Get re-encrypts
''' the stored field or returns an empty string when that field is empty. Kill removes the share
''' from FileShareHandler's shared FileShares cache by FileShareName and ignores any error.
''' </summary>
Public Class FileShare
	Private msHostName As String
	Private msDomain As String
	Private msUsername As String
	Private msPassword As String
	Private msClientID As String
	Private msClientSecret As String
	Private msSiteID As String

	Public Property FileShareType As String
	Public Property FileShareTypeId As Integer
	Public Property FileShareName As String

	Public Property FileShareConnection As iKHShare

#Region "Public Functions"

	Public Sub Kill()
		Try
			If FileShareHandler.FileShares Is Nothing Then
				Exit Sub
			End If
			If FileShareHandler.FileShares.ContainsKey(FileShareName) Then
				FileShareHandler.FileShares.Remove(FileShareName)
			End If
		Catch
		End Try

	End Sub

#End Region

#Region "Properties"

	Public Property EncryptedSiteID As String
		Set(value As String)
			SiteID = FSEncryption.Decrypt(value)
		End Set
		Get
			If String.IsNullOrEmpty(msSiteID) Then
				Return String.Empty
			End If
			Return FSEncryption.Encrypt(msSiteID)
		End Get
	End Property

	Public WriteOnly Property SiteID As String
		Set(value As String)
			msSiteID = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.SiteID = value
		End Set
	End Property

	Public Property EncryptedHostname As String
		Set(value As String)
			Hostname = FSEncryption.Decrypt(value)
		End Set
		Get
			If String.IsNullOrEmpty(msHostName) Then
				Return String.Empty
			End If
			Return FSEncryption.Encrypt(msHostName)
		End Get
	End Property

	Public WriteOnly Property Hostname As String
		Set(value As String)
			msHostName = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.Hostname = value
		End Set
	End Property

	Public WriteOnly Property Domain As String
		Set(value As String)
			msDomain = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.Domain = value
		End Set
	End Property

	Public Property EncryptedUsername As String
		Set(value As String)
			Username = FSEncryption.Decrypt(value)
		End Set
		Get
			If String.IsNullOrEmpty(msUsername) Then
				Return String.Empty
			End If
			Return FSEncryption.Encrypt(msUsername)
		End Get
	End Property

	Public WriteOnly Property Username As String
		Set(value As String)
			msUsername = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.Username = value
		End Set
	End Property

	Public Property EncryptedPassword As String
		Set(value As String)
			Password = FSEncryption.Decrypt(value)
		End Set
		Get
			If String.IsNullOrEmpty(msPassword) Then
				Return String.Empty
			End If
			Return FSEncryption.Encrypt(msPassword)
		End Get
	End Property

	Public WriteOnly Property Password As String
		Set(value As String)
			msPassword = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.Password = value
		End Set
	End Property

	Public WriteOnly Property ClientID As String
		Set(value As String)
			msClientID = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.ClientID = value
		End Set
	End Property

	Public Property EncryptedClientID As String
		Set(value As String)
			ClientID = FSEncryption.Decrypt(value)
		End Set
		Get
			If String.IsNullOrEmpty(msClientID) Then
				Return String.Empty
			End If
			Return FSEncryption.Encrypt(msClientID)
		End Get
	End Property

	Public WriteOnly Property ClientSecret As String
		Set(value As String)
			msClientSecret = value
			If FileShareConnection IsNot Nothing Then FileShareConnection.ClientSecret = value
		End Set
	End Property

	Public Property EncryptedClientSecret As String
		Set(value As String)
			ClientSecret = FSEncryption.Decrypt(value)
		End Set
		Get
			If String.IsNullOrEmpty(msClientSecret) Then
				Return String.Empty
			End If
			Return FSEncryption.Encrypt(msClientSecret)
		End Get
	End Property

#End Region

End Class
