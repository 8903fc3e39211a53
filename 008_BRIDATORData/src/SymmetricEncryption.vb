Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Each value picks the provider SetSymmetricAlgorithm creates. The three AES values all use
''' RijndaelManaged with a 128-bit block and differ only in key size, so GetLegalKey builds a 16-,
''' 24- or 32-byte key.
''' </summary>
Public Enum EncryptionType
    DES
    RC2
    AES128
    AES192
    AES256
    TripleDES
End Enum

NotInheritable Public Class SymmetricEncryption

    ''' <summary>
    ''' Assigning the SymmetricType property instead of the field runs its setter, and the setter is
    ''' what creates the AES-256 instance; the field initializer alone leaves _symmetricAlgorithm as
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        ' Set the default type to be AES 256
        SymmetricType = EncryptionType.AES256
    End Sub

    Sub New(Type As EncryptionType)
        ' Set provider now
        SetSymmetricAlgorithm(Type)
    End Sub

    ''' <summary>
    ''' The caller's algorithm instance is used as is, so its Key and IV are overwritten on every
    ''' Encrypt or Decrypt call.
    ''' </summary>
    Sub New(ServiceProvider As SymmetricAlgorithm)
        ' Set provider
        _symmetricAlgorithm = ServiceProvider
    End Sub

    Private _symmetricAlgorithm As SymmetricAlgorithm

    ''' <summary>
    ''' GetLegalIV pads or truncates this text to the algorithm's IV length. Encryption and
    ''' decryption must use the same value.
    ''' </summary>
    Private _initialIV As String = "12345678"
    Public Property InitialIV() As String
        Get
            Return _initialIV
        End Get
        Set(value As String)
            _initialIV = value
        End Set
    End Property

    Private _symmetricType As EncryptionType = EncryptionType.AES256
    Public Property SymmetricType() As EncryptionType
        Get
            Return _symmetricType
        End Get
        Set(value As EncryptionType)
            _symmetricType = value
            SetSymmetricAlgorithm(_symmetricType)
        End Set
    End Property

    Private Sub SetSymmetricAlgorithm(Type As EncryptionType)
        Select Case Type

            Case EncryptionType.DES
                _symmetricAlgorithm = New DESCryptoServiceProvider

            Case EncryptionType.RC2
                _symmetricAlgorithm = New RC2CryptoServiceProvider

            Case EncryptionType.AES128
                _symmetricAlgorithm = New RijndaelManaged()
                _symmetricAlgorithm.BlockSize = 128
                _symmetricAlgorithm.KeySize = 128

            Case EncryptionType.AES192
                _symmetricAlgorithm = New RijndaelManaged()
                _symmetricAlgorithm.BlockSize = 128
                _symmetricAlgorithm.KeySize = 192

            Case EncryptionType.AES256
                _symmetricAlgorithm = New RijndaelManaged()
                _symmetricAlgorithm.BlockSize = 128
                _symmetricAlgorithm.KeySize = 256

            Case EncryptionType.TripleDES
                _symmetricAlgorithm = New TripleDESCryptoServiceProvider()

        End Select
    End Sub

    ''' <summary>
    ''' The string is turned into UTF-16 bytes, encrypted and Base64 encoded. For example, 3
    ''' characters give 6 bytes, AES pads them to one 16-byte block, and Base64 turns that block
    ''' into 24 characters. DecryptString needs the same key, InitialIV and algorithm to reverse it.
    ''' </summary>
    Public Function EncryptString(contents As String, key As String) As String
        Dim fromBuffer As Byte() = Encoding.Unicode.GetBytes(contents)
        Dim toBuffer As Byte() = Me.Encrypt(fromBuffer, key)
        Return Convert.ToBase64String(toBuffer)
    End Function

    Public Function Encrypt(ByRef contents As Byte(), key As String) As Byte()
        Using encryptedStream As New MemoryStream()

            ' The key and IV are derived again on every call, before CreateEncryptor captures
            ' them, so the same key string always gives the same key bytes.
            _symmetricAlgorithm.Key = GetLegalKey(key)
            _symmetricAlgorithm.IV = GetLegalIV()

            Using transform As ICryptoTransform = _symmetricAlgorithm.CreateEncryptor()
                Using cryptoStream As New CryptoStream(encryptedStream, transform, CryptoStreamMode.Write)
                    cryptoStream.Write(contents, 0, contents.Length)
                    cryptoStream.FlushFinalBlock()
                    encryptedStream.Close()
                    Return encryptedStream.ToArray()
                End Using
            End Using
        End Using
    End Function

    Public Function DecryptString(contents As String, key As String) As String
        Dim binaryBuffer As Byte() = Convert.FromBase64String(contents)
        Dim plainBuffer As Byte() = Me.Decrypt(binaryBuffer, key)
        Return Encoding.Unicode.GetString(plainBuffer)
    End Function

    Public Function Decrypt(ByRef contents As Byte(), key As String) As Byte()
        Using encryptedStream As New MemoryStream(contents, 0, contents.Length)

            _symmetricAlgorithm.Key = GetLegalKey(key)
            _symmetricAlgorithm.IV = GetLegalIV()

            Using transform As ICryptoTransform = _symmetricAlgorithm.CreateDecryptor()
                Using cryptoStream As New CryptoStream(encryptedStream, transform, CryptoStreamMode.Read)
                    Using binaryReader As New BinaryReader(cryptoStream)
                        ' The ciphertext length is an upper bound on the plaintext length, because
                        ' padding only adds bytes. ReadBytes stops at the end of the decrypted
                        ' stream and returns just the plaintext.
                        Return binaryReader.ReadBytes(CType(encryptedStream.Length, Integer))
                    End Using
                End Using
            End Using
        End Using
    End Function


    'Adapted from the MSDN documents, Q301070 ... "BTW: Exception Thrown When Key Is 
    'Imported with CryptImportKey in a Visual Basic .NET Application"
    Private Function GetLegalKey(Key As String) As Byte()
        Dim sTemp As String = Key

        ' GenerateKey is called only so that Key.Length reports the byte length for the current
        ' KeySize (32 for AES256, 8 for DES). The random key it makes is then discarded.
        _symmetricAlgorithm.GenerateKey()

        Dim intKeyLength As Integer = _symmetricAlgorithm.Key.Length

        ' The key string is cut or space-padded to that many characters, so ASCII encoding at one
        ' byte per character gives exactly the needed length. For a 32-byte key, "secret" becomes
        ' "secret" plus 26 spaces.
        If sTemp.Length > intKeyLength Then

            sTemp = sTemp.Substring(0, intKeyLength)
        ElseIf sTemp.Length < intKeyLength Then
            sTemp = sTemp.PadRight(intKeyLength, " "c)
        End If

        Return Encoding.ASCII.GetBytes(sTemp)
    End Function

    Private Function GetLegalIV() As Byte()

        Dim sTemp As String = InitialIV

        ' The IV length follows BlockSize: 16 bytes for the AES settings and 8 for DES, RC2 and
        ' TripleDES. An 8-character InitialIV is used unchanged for the 8-byte ones and padded
        ' with 8 spaces for AES.
        _symmetricAlgorithm.GenerateIV()

        Dim intIVLength As Integer = _symmetricAlgorithm.IV.Length

        If sTemp.Length > intIVLength Then

            sTemp = sTemp.Substring(0, intIVLength)
        ElseIf sTemp.Length < intIVLength Then
            sTemp = sTemp.PadRight(intIVLength, " "c)
        End If

        Return Encoding.ASCII.GetBytes(sTemp)
    End Function

End Class
