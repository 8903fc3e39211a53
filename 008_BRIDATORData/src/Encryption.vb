Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters

''' <summary>
''' Encrypts and decrypts data with the method a container header or caller
''' names: "Blowfish" (BouncyCastle, ECB, PKCS7 padding) or "AES256"
''' (Rijndael, CBC, PKCS7 padding, IV from GetAESIV).
''' </summary>
Public Module Encryption

    ''' <summary>
    ''' All four overloads end in Transform with a direction flag. The String overloads first turn
    ''' the key into bytes with EncryptionHelper.StringToBytes.
    ''' </summary>
    Public Function Encrypt(ByVal data As Byte(), ByVal method As String, ByVal key As Byte()) As Byte()
        Return Transform(data, method, key, True)
    End Function

    Public Function Encrypt(ByVal data As Byte(), ByVal method As String, ByVal key As String) As Byte()
        Return Transform(data, method, EncryptionHelper.StringToBytes(key), True)
    End Function

    Public Function Decrypt(ByVal data As Byte(), ByVal method As String, ByVal key As Byte()) As Byte()
        Return Transform(data, method, key, False)
    End Function

    Public Function Decrypt(ByVal data As Byte(), ByVal method As String, ByVal key As String) As Byte()
        Return Transform(data, method, EncryptionHelper.StringToBytes(key), False)
    End Function

    Private Function Transform(ByVal data As Byte(), ByVal method As String, ByVal key As Byte(), ByVal forEncryption As Boolean) As Byte()
        Select Case If(method, "").Trim().ToLowerInvariant()
            ' The method name is trimmed and lower-cased first, so " AES256 " matches. Empty,
            ' Nothing or "none" hands back the same array instance, unencrypted.
            Case "", "none"
                Return data
            Case "blowfish"
                ' Each 8-byte Blowfish block is ciphered on its own, with no IV. PKCS7 pads the
                ' input to a multiple of 8, so 10 bytes become 16. DoFinal processes the whole
                ' input in one call.
                Dim cipher As New PaddedBufferedBlockCipher(New BlowfishEngine(), New Pkcs7Padding())
                cipher.Init(forEncryption, New KeyParameter(key))
                Return cipher.DoFinal(data)
            Case "aes256"
                Using aes As New RijndaelManaged()
                    aes.KeySize = 256
                    aes.BlockSize = 128
                    aes.Mode = CipherMode.CBC
                    aes.Padding = PaddingMode.PKCS7
                    ' A key of another length than 32 bytes is hashed to 32.
                    aes.Key = If(key.Length = 32, key, New SHA256Managed().ComputeHash(key))
                    ' The ASCII bytes of GetAESIV's string must number exactly 16 to match the
                    ' 128-bit block, or the IV setter throws. Encrypting and decrypting must get
                    ' the same string.
                    aes.IV = Encoding.ASCII.GetBytes(GetAESIV())
                    Using t As ICryptoTransform = If(forEncryption, aes.CreateEncryptor(), aes.CreateDecryptor())
                        ' PKCS7 always adds padding, so 20 bytes encrypt to 32 and 32 bytes to 48.
                        ' Decrypting with a wrong key or IV usually fails the padding check and
                        ' throws CryptographicException.
                        Return t.TransformFinalBlock(data, 0, data.Length)
                    End Using
                End Using
            Case Else
                ' An unknown method name throws instead of passing the data through.
                Throw New NotSupportedException("Encryption method not supported: " & method)
        End Select
    End Function

End Module
