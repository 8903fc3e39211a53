Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Parameters

''' <summary>
''' Password-based encryption in managed code, in place of the CryptoAPI
''' provider the callers name: the key is the MD5 hash of the password and
''' the cipher is RC4, the Base provider's defaults. The provider name is
''' accepted and not used.
''' </summary>
Public Class Cryptor

    Public Function Encrypt(ByVal data As Byte(), ByVal providerName As String, ByVal password As String) As Byte()
        Return Transform(data, password)
    End Function

    Public Function Decrypt(ByVal data As Byte(), ByVal providerName As String, ByVal password As String) As Byte()
        Return Transform(data, password)
    End Function

    Private Shared Function Transform(ByVal data As Byte(), ByVal password As String) As Byte()
        Dim key As Byte()
        Using md5 As New MD5CryptoServiceProvider()
            key = md5.ComputeHash(Encoding.Unicode.GetBytes(password))
        End Using

        Dim rc4 As New RC4Engine()
        rc4.Init(True, New KeyParameter(key))
        Dim output(data.Length - 1) As Byte
        rc4.ProcessBytes(data, 0, data.Length, output, 0)
        Return output
    End Function

End Class
