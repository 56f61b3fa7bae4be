Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
Public Module EncryptDecrypt

    Private SymSP As SymmetricAlgorithm

    Private __cryptoKey As String
    Private __cryptoIV As String

    Public WriteOnly Property CryptoKey As String
        Set(value As String)
            __cryptoKey = value
        End Set
    End Property
    Public WriteOnly Property CryptoIV As String
        Set(value As String)
            __cryptoIV = value
        End Set
    End Property

    ''' <summary>
    ''' This function will use the current CryptoKey to decrypt the data you pass in
    ''' </summary>
    ''' <param name="s">string to decrypt</param>
    ''' <returns>Original string if failed; Decrypted string if success</returns>
    Public Function Decrypt(s As String) As String
        Return Decrypt(s, "")
    End Function

    ''' <summary>
    ''' This function will use the current CryptoKey to decrypt the data you pass in
    ''' </summary>
    ''' <param name="s">string to decrypt</param>
    ''' <param name="result">exception message if error occurs</param>
    ''' <returns>Original string if failed; Decrypted string if success</returns>
    Public Function Decrypt(s As String, ByRef result As String) As String
        result = ""

        Try
            SymSP = New TripleDESCryptoServiceProvider()
            SymSP.Key = Convert.FromBase64String(__cryptoKey)

            SymSP.IV = Convert.FromBase64String(__cryptoIV)
            Dim decryptor As ICryptoTransform = SymSP.CreateDecryptor(SymSP.Key, SymSP.IV)

            Dim encMessage As Byte() = Convert.FromBase64String(s)

            Dim msDecrypt = New MemoryStream()
            Dim csDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Write)

            csDecrypt.Write(encMessage, 0, encMessage.Length)
            csDecrypt.FlushFinalBlock()
            csDecrypt.Dispose()
            Return Encoding.UTF8.GetString(msDecrypt.ToArray())

        Catch ex As Exception
            result = ex.Message
            Return s
        End Try

    End Function


    ''' <summary>
    ''' This function will use the current CryptoKey to encrypt the data you pass in
    ''' </summary>
    ''' <param name="s">string to encrypt</param>
    ''' <returns>Original string if failed; Encrypted string if success</returns>
    Public Function Encrypt(s As String) As String
        Return Encrypt(s, "")
    End Function

    ''' <summary>
    ''' This function will use the current CryptoKey to encrypt the data you pass in
    ''' </summary>
    ''' <param name="s">string to encrypt</param>
    ''' <param name="result">exception message if error occurs</param>
    ''' <returns>Original string if failed; Encrypted string if success</returns>
    Public Function Encrypt(s As String, ByRef result As String) As String
        result = ""

        Try
            SymSP = New TripleDESCryptoServiceProvider()
            SymSP.Key = Convert.FromBase64String(__cryptoKey)
            SymSP.IV = Convert.FromBase64String(__cryptoIV)

            'Create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = SymSP.CreateEncryptor(SymSP.Key, SymSP.IV)

            'convert the plain text into bytes so it can read in the memory stream object
            Dim plainText As Byte() = Encoding.UTF8.GetBytes(s)

            'create the memory and crypto stream objects that will hold cipher text (encrypted message)
            Dim msEncrypt = New MemoryStream()
            Dim csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)

            'write to the crypto stream object which transforms the input plain text into bytes
            'written into the memory stream object as cipher text (encrypted message)
            csEncrypt.Write(plainText, 0, plainText.Length)
            csEncrypt.FlushFinalBlock()
            csEncrypt.Dispose()
            Return Convert.ToBase64String(msEncrypt.ToArray())
        Catch ex As Exception
            result = ex.Message
            Return s
        End Try
    End Function

End Module
End Namespace
