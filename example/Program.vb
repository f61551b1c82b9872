Imports System.Net
Imports System.Text

''' <summary>
''' A host program's part, and no more: get a share through FileShareHandler, sign in and print the
''' root folder's child folders and files.
''' </summary>
Module Program

    Function Main(asArgs As String()) As Integer
        If asArgs.Length < 7 Then
            Console.Error.WriteLine("usage: KHFileShareExample.exe <""Citrix ShareFile"" | HighQ> <Hostname> <username> <password> <client id> <client secret> <proxy port | site>")
            Return 2
        End If
        Dim sType As String = asArgs(0)
        Dim oShare As FileShare = FileShareHandler.GetDisconnectedFileShare(asArgs(1), "", "example", sType, 0, If(sType = "HighQ", asArgs(6), ""), asArgs(4), asArgs(5))
        Dim oConnection As iKHShare = oShare.FileShareConnection
        If oConnection Is Nothing Then
            Console.Error.WriteLine("Unknown service type: " & sType)
            Return 2
        End If
        oShare.Username = asArgs(2)
        oShare.Password = asArgs(3)
        If sType = "Citrix ShareFile" Then
            oConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.SpecifiedProxy
            oConnection.ProxyServer = "127.0.0.1"
            oConnection.ProxyPort = CInt(asArgs(6))
        End If
        AddHandler oConnection.GetAuthorisationKey, AddressOf SignIn

        If Not oConnection.Login() Then
            Console.WriteLine("Sign-in failed.")
            Return 1
        End If
        Dim oRoot As iKHShareFolder = oConnection.SharingRootFolder()
        If oRoot Is Nothing Then
            Console.WriteLine("The root folder could not be read.")
            Return 1
        End If
        Console.WriteLine(oRoot.KHFolderName)
        For Each oFolder As iKHShareFolder In oRoot.KHChildFolders
            Console.WriteLine("  [" & oFolder.KHFolderName & "]")
        Next
        For Each oFile As iKHShareFile In oRoot.KHFiles
            Console.WriteLine("  " & oFile.KHFileName)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Signs in at the URL the connection gives, with basic authentication, and hands back the code
    ''' from the address the sign-in leads to. A refused sign-in gives no code.
    ''' </summary>
    Private Sub SignIn(sURL As String, sUserName As String, sPassword As String, ByRef sCode As String)
        Dim oRequest As HttpWebRequest = WebRequest.Create(sURL)
        oRequest.AllowAutoRedirect = False
        oRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(sUserName & ":" & sPassword))
        Try
            Using oResponse As HttpWebResponse = oRequest.GetResponse()
                Dim sLocation As String = oResponse.Headers("Location")
                If sLocation IsNot Nothing Then sCode = sLocation.Substring(sLocation.IndexOf("code=") + 5)
            End Using
        Catch ex As WebException
        End Try
    End Sub

End Module
