Imports System.Text
Imports BRIDATOR.Data
Imports Xunit

''' <summary>
''' BRIDATOR.Data jobs: VB6-style buffers, the container header (TypeInfo) and the
''' encryption helpers.
''' </summary>
Public Class DataTests

    ''' <summary>
    ''' Tests the buffer, header and encryption routines of BRIDATOR.Data through round trips:
    ''' values are written into a buffer, the bytes are taken out and reopened, and each value must
    ''' come back in the order and type it went in. HeaderBytes builds container header bytes with
    ''' the same Put calls, so the header reader and validator are checked against known content.
    ''' Buffers are read from the start after reopening, so every Get must match its Put in
    ''' sequence.
    ''' </summary>
    <Fact>
    Public Sub ValuesWrittenIntoABufferAreReadBackInOrder()
        Dim buffer As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        BufferManagement.PutLong(buffer, 123456)
        BufferManagement.PutString(buffer, "Grüße")
        ' 40000 is above 32767, the largest Short, so this string is longer than any 16-bit signed
        ' count can hold.
        BufferManagement.PutString(buffer, New String("x"c, 40000))
        BufferManagement.PutBoolean(buffer, True)
        ' 29 February 2020 is a leap day, so the date must come back exactly and not be rolled
        ' over to 1 March.
        BufferManagement.PutDate(buffer, New Date(2020, 2, 29, 13, 45, 0))
        BufferManagement.PutVariant(buffer, "key")
        ' 42S is a Short, and Assert.Equal on the returned Object compares types too, so the
        ' variant must keep Short and not widen it to Integer.
        BufferManagement.PutVariant(buffer, 42S)

        ' Reopening on the bytes from GetBuffer starts reading at position 0, so the Get calls
        ' below must follow the Put order above.
        buffer = BufferManagement.OpenBuffer(BufferManagement.GetBuffer(buffer))
        Assert.Equal(123456, BufferManagement.GetLong(buffer))
        Assert.Equal("Grüße", BufferManagement.GetString(buffer))
        Assert.Equal(40000, BufferManagement.GetString(buffer).Length)
        Assert.True(BufferManagement.GetBoolean(buffer))
        Assert.Equal(New Date(2020, 2, 29, 13, 45, 0), BufferManagement.GetDate(buffer))
        Assert.Equal("key", BufferManagement.GetVariant(buffer))
        Assert.Equal(42S, BufferManagement.GetVariant(buffer))
    End Sub

    <Fact>
    Public Sub ArraysWrittenAsVariantsAreReadBack()
        Dim grid(,) As Integer = {{1, 2, 3}, {4, 5, 6}}
        Dim buffer As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        BufferManagement.PutVariant(buffer, New Integer() {7, 8, 9})
        BufferManagement.PutVariant(buffer, grid)

        buffer = BufferManagement.OpenBuffer(BufferManagement.GetBuffer(buffer))
        Assert.Equal(New Integer() {7, 8, 9}, CType(BufferManagement.GetVariant(buffer), Integer()))
        Dim back(,) As Integer = CType(BufferManagement.GetVariant(buffer), Integer(,))
        Assert.Equal(grid, back)
        ' back(1, 2) is row 1, column 2 of {{1,2,3},{4,5,6}}, which is 6, so both dimensions come
        ' back in their original order.
        Assert.Equal(6, back(1, 2))
    End Sub

    ''' <summary>
    ''' A 512-byte standard header as a container starts: signature, file type, version,
    ''' checksum, key count and the key/value variants.
    ''' </summary>
    Private Shared Function HeaderBytes(fileType As String, minorVersion As Short, ParamArray keyValues As String()) As Byte()
        Dim buffer As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        BufferManagement.PutFixedLengthString(buffer, TypeInfo.BRIDATOR_FILE_SIGNATURE)
        BufferManagement.PutFixedLengthString(buffer, fileType)
        BufferManagement.PutInteger(buffer, 1S)
        BufferManagement.PutInteger(buffer, minorVersion)
        ' The checksum is written as 0.
        BufferManagement.PutLong(buffer, 0)
        ' Keys and values alternate in keyValues, so six strings give a key count of 3.
        BufferManagement.PutLong(buffer, keyValues.Length \ 2)
        For Each value As String In keyValues
            BufferManagement.PutVariant(buffer, value)
        Next
        Dim bytes(511) As Byte
        ' SeekBufferPos gives the count of bytes written, and only that many are copied; the rest
        ' of the 512 bytes stay zero.
        Array.Copy(BufferManagement.GetBuffer(buffer), bytes, BufferManagement.SeekBufferPos(buffer))
        Return bytes
    End Function

    <Fact>
    Public Sub ContainerHeaderIsCheckedAndItsScrambledKeysAreRead()
        Dim header As TypeInfo.TypeBRIDATORStandardHeader = TypeInfo.Get_ITStandardHeader(BufferManagement.OpenBuffer(HeaderBytes("RES", 2S, "cm", "GZip", "em", "Blowfish", "ek", "secret")))
        Assert.True(TypeInfo.ValidBRIDATORHeader(header, TypeInfo.BRIDATOR_RESOURCE_FILETYPE))
        Assert.False(TypeInfo.ValidBRIDATORHeader(header, TypeInfo.BRIDATOR_RESULT_FILETYPE))
        ' This header differs from the first only in minor version 4 against 2, and the validator
        ' rejects it.
        Assert.False(TypeInfo.ValidBRIDATORHeader(TypeInfo.Get_ITStandardHeader(BufferManagement.OpenBuffer(HeaderBytes("RES", 4S))), "RES"))

        ' Version 1.1 and later keep the key values scrambled in the file.
        EncryptionHelper.EncryptITSHeader(header)
        Dim author As String = "", compression As String = "", encryption As String = "", key As String = ""
        Dim adminPassword As Boolean, externalKey As Boolean
        ' Encrypting and then decrypting must leave the header's keys as they were, so
        ' GetHeaderInformation reads the plain values.
        EncryptionHelper.DecryptITSHeader(header)
        BufferManagement.GetHeaderInformation(header, author, compression, encryption, key, adminPassword, externalKey)
        Assert.Equal("GZip", compression)
        Assert.Equal("Blowfish", encryption)
        Assert.Equal("secret", key)
        Assert.False(adminPassword)
    End Sub

    <Theory>
    <InlineData("Blowfish")>
    <InlineData("AES256")>
    Public Sub EncryptedDataDecryptsOnlyWithItsKey(method As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes("<Result><Local ValidationGuid=""A"" /></Result>")
        Dim key As Byte() = Encoding.ASCII.GetBytes("RESOURCE_KEY_PLACEHOLDER")

        Dim encrypted As Byte() = Encryption.Encrypt(Compression.Compress(data, "GZip"), method, key)
        Assert.NotEqual(data, encrypted)
        Assert.Equal(data, Compression.Decompress(Encryption.Decrypt(encrypted, method, key), "GZip"))

        Dim other As Byte() = Encoding.ASCII.GetBytes("ANOTHER_KEY_PLACEHOLDER!")
        Dim decrypted As Byte() = Nothing
        ' A wrong key may throw or return other bytes; if it throws, decrypted stays Nothing,
        ' which still differs from the correct result.
        Try
            decrypted = Encryption.Decrypt(encrypted, method, other)
        Catch ex As Exception
        End Try
        Assert.NotEqual(Encryption.Decrypt(encrypted, method, key), decrypted)
    End Sub

    <Fact>
    Public Sub EncryptionHelperRoundTrips()
        Dim code As String = EncryptionHelper.EncryptExternalSecurityCode(0S, "PROCTOR42")
        ' The code must consist of hex digits only.
        Assert.Matches("^[0-9A-Fa-f]+$", code)
        Assert.Equal("PROCTOR42", EncryptionHelper.DecryptExternalSecurityCode(0S, code))

        Assert.Equal("Exam data 123", EncryptionHelper.DecryptWithALP(EncryptionHelper.EncryptWithALP("Exam data 123")))
    End Sub

End Class
