Imports System.Collections.Generic
Imports System.Net
Imports KHFileShare.KHFileShareInterfaces

Public Class FileShareHandler

#Region "Properties"

	Public Shared Property mbLogging As Boolean = False

	''' <summary>
	''' A process-wide cache of shares keyed by FileShareName. GetDisconnectedFileShare adds to it,
	''' while GetFileShare and FileShare.Kill remove from it.
	''' </summary>
	Public Shared Property FileShares As Dictionary(Of String, FileShare) = New Dictionary(Of String, FileShare)

#End Region

#Region "Events"

	''' <summary>
	''' sCode is ByRef, so a subscriber can hand an authorisation code back to the connection that
	''' is logging in.
	''' </summary>
	Public Shared Event GetAuthorisationKey(sURL As String, sUserName As String, sPassword As String, ByRef sCode As String)

	''' <summary>
	''' A subscriber can set bContinue to pass a decision back to the share connection about the
	''' named file.
	''' </summary>
	Public Shared Event LargeFileUpload(sFile As String, ByRef bContinue As Boolean)

#End Region

#Region "Public Shared Functions"

	''' <summary>
	''' Looks a share up by name and renews its connection when that connection reports Expired. It
	''' returns Nothing, and evicts the entry, when the share has no usable connection.
	''' </summary>
	Private Shared Function GetFileShare(sName As String) As FileShare
		Dim oNewFileShare As FileShare = Nothing
		If FileShares.ContainsKey(sName) Then
			oNewFileShare = FileShares(sName)
			If oNewFileShare.FileShareConnection IsNot Nothing AndAlso oNewFileShare.FileShareConnection.Expired Then

				Dim sClientID As String
				Dim sClientSecret As String

				' Credentials are read from the expiring connection, not from the FileShare's
				' private fields, before that connection is replaced.
				Dim sServer As String = oNewFileShare.FileShareConnection.Hostname
				Dim sUsername As String = oNewFileShare.FileShareConnection.Username
				Dim sPassword As String = oNewFileShare.FileShareConnection.Password
				Dim sSiteID As String = oNewFileShare.FileShareConnection.SiteID
				sClientID = oNewFileShare.FileShareConnection.ClientID
				sClientSecret = oNewFileShare.FileShareConnection.ClientSecret

				' An unknown FileShareType gives Nothing here, which skips the login and leads to
				' eviction below.
				oNewFileShare.FileShareConnection = GetNewFileShareConnectionForType(oNewFileShare.FileShareType)

				If oNewFileShare.FileShareConnection IsNot Nothing Then

					oNewFileShare.FileShareConnection.Hostname = sServer
					oNewFileShare.FileShareConnection.Username = sUsername
					oNewFileShare.FileShareConnection.Password = sPassword
					oNewFileShare.FileShareConnection.SiteID = sSiteID
					oNewFileShare.FileShareConnection.ClientID = sClientID
					oNewFileShare.FileShareConnection.ClientSecret = sClientSecret

					' The authorisation-key bridge is attached only for the duration of Login and
					' is detached on both outcomes.
					AddHandler oNewFileShare.FileShareConnection.GetAuthorisationKey, AddressOf GetShareAuthorisationKey
					If oNewFileShare.FileShareConnection.Login() Then
						RemoveHandler oNewFileShare.FileShareConnection.GetAuthorisationKey, AddressOf GetShareAuthorisationKey
					Else
						RemoveHandler oNewFileShare.FileShareConnection.GetAuthorisationKey, AddressOf GetShareAuthorisationKey
						oNewFileShare.FileShareConnection = Nothing
					End If

				End If

			End If

			' This covers an unknown type, a failed login, and a share cached without a
			' connection; the caller then receives Nothing.
			If oNewFileShare.FileShareConnection Is Nothing Then
				FileShares.Remove(sName)
				oNewFileShare = Nothing
			End If

		End If
		Return oNewFileShare
	End Function

	''' <summary>
	''' Returns the cached share when one exists under sName, ignoring every other argument.
	''' Otherwise it builds and caches a new share without logging in.
	''' </summary>
	Public Shared Function GetDisconnectedFileShare(sServer As String, sDomain As String, sName As String, sType As String, iTypeID As Integer, sSiteID As String, sClientID As String, sClientSecret As String) As FileShare
		Dim oNewFileShare As FileShare = Nothing
		oNewFileShare = GetFileShare(sName)
		If oNewFileShare IsNot Nothing Then
			Return oNewFileShare
		End If

		oNewFileShare = New FileShare
		' The connection must be attached before the setters below, because they forward values
		' only to an existing connection.
		oNewFileShare.FileShareConnection = GetNewFileShareConnectionForType(sType)
		oNewFileShare.Hostname = sServer
		oNewFileShare.Domain = sDomain
		oNewFileShare.FileShareName = sName
		oNewFileShare.FileShareType = sType
		oNewFileShare.FileShareTypeId = iTypeID
		oNewFileShare.ClientID = sClientID
		oNewFileShare.ClientSecret = sClientSecret
		oNewFileShare.SiteID = sSiteID

		' Add throws on a duplicate key, but GetFileShare has just returned the existing entry or
		' removed it.
		FileShares.Add(sName, oNewFileShare)

		Return oNewFileShare
	End Function

#End Region

#Region "Private Shared Functions"

       ''' <summary>
       ''' Maps the exact type strings to connection classes. Any other string, including Nothing,
       ''' returns Nothing.
       ''' </summary>
       Private Shared Function GetNewFileShareConnectionForType(ByVal sServerType As String) As iKHShare
           Dim oReturn As iKHShare = Nothing

           Select Case sServerType
               Case "Citrix ShareFile"
                   oReturn = New ShareFileClass
               Case "HighQ"
                   oReturn = New HighQClass
           End Select

           ' The large-file bridge stays attached for the connection's whole life, unlike the
           ' authorisation bridge.
           If oReturn IsNot Nothing Then AddHandler oReturn.LargeFileUpload, AddressOf ShareLargeFileUpload
           Return oReturn
       End Function

	Private Shared Sub GetShareAuthorisationKey(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String, ByRef sCode As String)
		RaiseEvent GetAuthorisationKey(sURL, sUserName, sPassword, sCode)
	End Sub

	Private Shared Sub ShareLargeFileUpload(ByVal sFile As String, ByRef bContinue As Boolean)
		RaiseEvent LargeFileUpload(sFile, bContinue)
	End Sub

#End Region

#Region "Proxy Interface"

	''' <summary>
	''' Applies the share's proxy choice to a single request. Any exception from building the
	''' specified proxy leaves the request's proxy unchanged.
	''' </summary>
	Friend Shared Sub SetProxy(ByVal oRequest As System.Net.HttpWebRequest, ByVal oShare As iKHShare)

		Select Case oShare.ProxyType

			Case ProxyTypes.DefaultProxy
				'No action means that the system default proxy would be used
				Return

			Case ProxyTypes.NoProxy
				'Establish a webproxy anyway - this would mean that no proxy would be defined
				oRequest.Proxy = New WebProxy()

			Case ProxyTypes.SpecifiedProxy
				'set up a proxy
				Try
					oRequest.Proxy = New WebProxy(oShare.ProxyServer, oShare.ProxyPort)
				Catch
				End Try

		End Select

	End Sub

#End Region

End Class
