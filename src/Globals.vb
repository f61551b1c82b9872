Imports System.Diagnostics
Imports System.IO
Imports KHNetworkSecurity.NetworkSecurity

Friend Class Globals

	''' <summary>
	''' Returns the process name cut at the first dot, for example "App.Host" becomes "App". It
	''' supplies a folder name for the temp path.
	''' </summary>
	Public Shared Function GetMyRunName() As String
		Dim oProcess As Process = Process.GetCurrentProcess()

		Dim sResult As String = oProcess.ProcessName
		Dim iDot As Integer

		iDot = sResult.IndexOf(".")
		If iDot > -1 Then
			sResult = sResult.Substring(0, iDot)
		End If

		Return sResult

	End Function

	Private Shared msEvlavelTempFolderPath As String
	''' <summary>
	''' Builds and creates LocalApplicationData (or the system temp path) \Evlavel\&lt;run
	''' name&gt;\Temp. It returns an empty string on any failure.
	''' </summary>
	Public Shared ReadOnly Property EvlavelTempFolderPath As String
		Get
			Dim sResult As String = ""
			' Only a successful result is cached, so a failed attempt is retried on the next read.
			If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
				Return msEvlavelTempFolderPath
			End If

			Try
				sResult = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
			Catch ex As Exception
			End Try

			If sResult = "" Then
				Try
					sResult = System.IO.Path.GetTempPath()

				Catch ex As Exception
				End Try

			End If

			Dim bReturn As Boolean = False

			If sResult = "" Then
				'we couldn't access a temp folder
				Return ""
			End If

			Try
				' A trailing backslash is trimmed before the existence check, for example
				' "X:\Data\" becomes "X:\Data".
				If Right(sResult, 1) = "\" Then
					sResult = sResult.Substring(0, sResult.Length - 1)
				End If
			Catch ex As Exception
			End Try

			Try
				bReturn = DirectoryExists(sResult)
			Catch ex As Exception
			End Try

			If Not bReturn Then
				Return ""
			End If

			sResult = System.IO.Path.Combine(sResult, "Evlavel")
			Try
				If Not DirectoryExists(sResult) Then
					Call DirectoryCreate(sResult)
				End If

			Catch ex As Exception
				Return ""
			End Try

			sResult = System.IO.Path.Combine(sResult, GetMyRunName())
			Try
				If Not DirectoryExists(sResult) Then
					Call DirectoryCreate(sResult)
				End If

			Catch ex As Exception
				Return ""
			End Try

			sResult = System.IO.Path.Combine(sResult, "Temp")
			Try
				If Not DirectoryExists(sResult) Then
					Call DirectoryCreate(sResult)
				End If

			Catch ex As Exception
				Return ""
			End Try

			' The path is cached only after all three levels exist.
			msEvlavelTempFolderPath = sResult

			Return sResult
		End Get
	End Property

	''' <summary>
	''' Deletes every file and, recursively, every subfolder of sPath, and removes sPath itself only
	''' when bDeleteFolderItself is set. Each failure is swallowed so that the remaining items are
	''' still tried.
	''' </summary>
	Public Shared Sub ClearFolder(ByVal sPath As String, bDeleteFolderItself As Boolean)
		If Not DirectoryExists(sPath) Then
			Exit Sub
		End If

		Dim iDirectory As Integer
		Dim iFile As Integer
		Dim oDirectories As IEnumerable(Of String)
		Dim lstDirectories As List(Of String)
		' The enumeration is copied into a list before any deletion, so the deletions run against
		' a fixed snapshot.
		Dim oFiles As IEnumerable(Of String) = DirectoryEnumerateFiles(sPath)
		Dim lstFiles As New List(Of String)

		iFile = 0
		While iFile < oFiles.Count
			lstFiles.Add(oFiles.ElementAtOrDefault(iFile))
			iFile += 1
		End While

		iFile = 0
		While iFile < lstFiles.Count
			Try
				DeleteFileHard(lstFiles(iFile))
			Catch ex As Exception
			End Try
			iFile += 1
		End While

		oDirectories = DirectoryEnumerateDirectories(sPath)
		lstDirectories = New List(Of String)

		iDirectory = 0
		While iDirectory < oDirectories.Count
			lstDirectories.Add(oDirectories.ElementAtOrDefault(iDirectory))
			iDirectory += 1
		End While

		iDirectory = 0
		While iDirectory < lstDirectories.Count
			Try
				' Subfolders always pass True, so they are removed entirely, not just emptied.
				ClearFolder(lstDirectories(iDirectory), True)
			Catch ex As Exception
			End Try
			iDirectory += 1
		End While

		Try
			If bDeleteFolderItself Then
				DirectoryDelete(sPath, True)
			End If
		Catch
		End Try
	End Sub

	''' <summary>
	''' Creates a uniquely named folder under the shared temp root and returns its path, or an empty
	''' string if creation fails. When bClear is set, every existing subfolder of the root is
	''' removed first.
	''' </summary>
	Public Shared Function CreateATempFolder(bClear As Boolean) As String
		Dim sTempPath As String = EvlavelTempFolderPath
		Dim sSubDirectory As String
		Dim iLoop As Integer
		Dim asDirectories() As String

		If bClear Then
			Try
				asDirectories = DirectoryGetDirectories(sTempPath)
				For iLoop = 0 To asDirectories.Count - 1
					sSubDirectory = asDirectories(iLoop)
					Try
						ClearFolder(sSubDirectory.ToString, True)
					Catch
					End Try
				Next
			Catch ex As Exception
			End Try
		End If

		' Removing the dashes from the GUID leaves 32 hexadecimal characters as the folder name.
		sSubDirectory = sTempPath & "\" & Guid.NewGuid().ToString.Replace("-", "")
		Try
			DirectoryCreate(sSubDirectory)
		Catch ex As Exception
			Return ""
		End Try

		Return sSubDirectory
	End Function

End Class
