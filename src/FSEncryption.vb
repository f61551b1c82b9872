Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
''' <summary>
''' The private constructor stops code outside the class from creating instances; every member is
''' Shared.
''' </summary>
Class FSEncryption
    Private Sub New()

    End Sub
#Region "Shared Encryption variables"

    ''' <summary>
    ''' Encrypt and Decrypt derive the key and IV from these same shared values, so changing any of
    ''' them makes strings encrypted earlier undecryptable.
    ''' </summary>
    Private Shared passPhrase As String = "<passphrase>"
    Private Shared saltValue As String = "<salt value>"
    Private Shared hashAlgorithm As String = "MD5"
    Private Shared passwordIterations As Integer = 5
    ''' <summary>
    ''' Its ASCII bytes become the CBC IV, so it must encode to exactly 16 bytes, the
    ''' RijndaelManaged default block size.
    ''' </summary>
    Private Shared initVector As String = "<init-vector-16>"
    ''' <summary>
    ''' Measured in bits: keySize \ 8 requests 32 derived bytes, which selects a 256-bit Rijndael
    ''' key.
    ''' </summary>
    Private Shared keySize As Integer = 256

#End Region
#Region "Shared Functions"

    ''' <summary>
    ''' The text is UTF-8 encoded, CBC-encrypted with the default PKCS7 padding and returned as
    ''' Base64. For example, 5 bytes pad to 16 and give 24 Base64 characters, and empty input still
    ''' yields one block.
    ''' </summary>
    Public Shared Function Encrypt(plaintext As String) As String
        Dim cipherText As String
        ' Convert strings defining encryption key characteristics.

        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

        Dim plainTextBytes As Byte() = UTF8Encoding.UTF8.GetBytes(plaintext)

        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream()
        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' The padded last block is written only here, so the buffer must be read after this call.
        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes As Byte() = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()

        cipherText = Convert.ToBase64String(cipherTextBytes)

        Return cipherText

    End Function

    ''' <summary>
    ''' Reverses Encrypt with the same derived key and IV. Malformed Base64 throws FormatException,
    ''' and a wrong key or damaged data usually fails on padding.
    ''' </summary>
    Public Shared Function Decrypt(cipherText As String) As String
        ' Convert strings defining encryption key characteristics.

        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

        Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}

        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memoryStream.Close()
        cryptoStream.Close()

        ' Only the bytes actually read are decoded, which drops the unused tail of the oversized
        ' buffer.
        Dim plaintext As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        Return plaintext

    End Function

#End Region

End Class
