Imports System.Text

Public Module EncryptionHelper

#Region "Key Routines"
    ' ------------------------------------------------------------------------
    ' GENERAL COMMENTS:
    ' ------------------------------------------------------------------------
    '
    ' The "Key" methods take the values stuffed throughout 
    ' various variables and methods and assembles them into
    ' a final value.
    ' 
    ' They are the first step in providing key data.
    '  

    ''' <summary>
    ''' This method contains the FIRST value used
    ''' to make our key. It is a string value
    ''' </summary>
    ''' <returns>String value</returns>
    ''' <remarks>
    ''' KEY SET 1
    ''' </remarks>
    Private Function GetInternalKey() As String
        Static g_cInternal() As Char = "INTERNAL_KEY_PLACEHOLDER".ToCharArray()

        Return New String(g_cInternal)
    End Function

    ''' <summary>
    ''' This method contains the portion of the salt 
    ''' used in our encryption
    ''' internal LITE version
    ''' </summary>
    ''' <returns>Returns last portion of salt</returns>
    ''' <remarks>
    ''' KEY SET 4
    ''' </remarks>
    Friend Function GetAESIV() As String
        Static g_cSecond() As Char = "IV_PLACEHOLDER__".ToCharArray()

        Return New String(g_cSecond)

    End Function

    Public Sub SetupInternalKey()
    End Sub

    ''' <summary>
    ''' Returns a multi-part encryption key by
    ''' XOR-ing each string into a base encryption
    ''' key.
    ''' </summary>
    ''' <param name="parts">The parts to apply o the base key</param>
    ''' <returns>The encrypted key</returns>
    Public Function GetMultiPartEncryptionKey(ByVal ParamArray parts As String()) As String
        Dim strResult As String = GetInternalKey()

        For Each part As String In parts
            If Not String.IsNullOrEmpty(part) Then XORString(part, strResult)
        Next
        Return strResult
    End Function

#End Region

#Region "Encryption Routines"

    ''' <summary>
    ''' Fast byte XOR at native machine speed
    ''' XORs potentially quite large values fairly fast
    ''' Buffer is modified by the routine
    ''' </summary>
    ''' <param name="bytXORValue"></param>
    ''' <param name="bytBuffer"></param>
    ''' <remarks></remarks>
    Public Sub XORBytes(ByVal bytXORValue() As Byte,
                        ByVal bytBuffer() As Byte)
        'Allocate local variables
        Dim iBufferPointer As Integer
        Dim iXORValuePointer As Integer
        Dim iBufferArraySize As Integer = bytBuffer.GetUpperBound(0)
        Dim iXORArraySize As Integer

        ' ------------------------------------------------------------------------
        ' OKAY WE HAVE A STRING TO XOR 
        ' ------------------------------------------------------------------------
        If iBufferArraySize >= 0 Then
            ' ----------------------------------------------------------------------
            ' WE HAVE A XOR VALUE SO LETS MOVE ON AND ENCRYPT
            ' ----------------------------------------------------------------------
            iXORArraySize = bytXORValue.GetUpperBound(0)

            If iXORArraySize >= 0 Then
                iBufferPointer = bytBuffer.GetLowerBound(0)
                iXORValuePointer = bytXORValue.GetLowerBound(0)

                Do While (iBufferPointer <= iBufferArraySize)
                    bytBuffer(iBufferPointer) = bytBuffer(iBufferPointer) Xor bytXORValue(iXORValuePointer)
                    iBufferPointer += 1
                    iXORValuePointer += 1
                    If iXORValuePointer > iXORArraySize Then iXORValuePointer = bytXORValue.GetLowerBound(0)
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Encrypts or decrypts strings by xoring values at
    ''' native machine speed - IMPORTANT
    ''' bytBuffer is updated with the encoded value
    ''' </summary>
    ''' <param name="strXORValue">
    ''' Uses the value in strXORValue to encode
    ''' So just call the function again with the same strXOR value
    ''' to decode</param>
    ''' <param name="strBuffer">Return value</param>
    Public Sub XORString(ByVal strXORValue As String, ByRef strBuffer As String)
        'Allocate local variables
        Dim iBufferPointer As Integer = 0
        Dim iBufferArraySize As Integer
        Dim iXORValuePointer As Integer = 0
        Dim iXORArraySize As Integer
        Dim achBuffer() As Char

        iBufferArraySize = strBuffer.Length

        If iBufferArraySize <= 0 Then Exit Sub

        iXORArraySize = strXORValue.Length

        If iXORArraySize > 0 Then
            achBuffer = strBuffer.ToCharArray()

            Do While iBufferPointer < iBufferArraySize
                achBuffer(iBufferPointer) = Convert.ToChar(Convert.ToInt16(strBuffer(iBufferPointer)) Xor Convert.ToInt16(strXORValue(iXORValuePointer)))

                iBufferPointer += 1
                iXORValuePointer = (iXORValuePointer + 1) Mod iXORArraySize
            Loop

            strBuffer = New String(achBuffer)
        End If
    End Sub

    ''' <summary>'
    ''' Encrypts a standard ITS header INPLACE with a
    ''' random component, hopefully adding an essential
    ''' level of security - USED FOR ITS BACKUPS ONLY
    ''' </summary>
    ''' <param name="udt">ITS STANDARD HEADER WITH CRITICAL FIELDS LOADED</param>
    Public Sub EncryptITSHeader(ByVal udt As TypeInfo.TypeBRIDATORStandardHeader)
        Dim bytXOR() As Byte
        Dim strValue As String
        Dim iUpperBound As Integer
        Dim i As Integer
        Dim bytTempArray() As Byte
        Dim bytBuffer(KEY_BUFFER_SIZE - 1) As Byte
        Dim rnd As Random

        If udt.MajorVer = 1 AndAlso udt.MinorVer >= 1 Then
            rnd = New Random
            ' ------------------------------------------------------------------------
            ' SALT VALUE => FILETYPE + STANDARD INTERNAL SALT
            ' ------------------------------------------------------------------------
            strValue = GetInternalKey()
            XORString(udt.FileType, strValue)

            bytTempArray = System.Text.Encoding.Unicode.GetBytes(strValue)
            ReDim bytXOR(bytTempArray.GetUpperBound(0) \ 2)

            For i = 0 To bytXOR.GetUpperBound(0)
                bytXOR(i) = bytTempArray(i * 2)
            Next i

            bytTempArray = Nothing
            ' ------------------------------------------------------------------------
            ' SHUFFLE THE SALT VALUE RANDOMLY THROUGHOUT 492 BYTES
            ' IN BLOCKS OF FOUR - END VALUES ARE FILLED WITH RANDOM DATA
            ' ------------------------------------------------------------------------.
            iUpperBound = FindEndOfData(udt) ' GET END OF USED DATA

            For i = 0 To &H7A
                If i < iUpperBound Then
                    bytBuffer(i * 4) = udt.KeyValues(i)
                Else
                    bytBuffer(i * 4) = Convert.ToByte(rnd.Next(0, 255))
                End If

                If (i + &H7B) < iUpperBound Then
                    bytBuffer(i * 4 + 1) = udt.KeyValues((i + &H7B))
                Else
                    bytBuffer(i * 4 + 1) = Convert.ToByte(rnd.Next(0, 255))
                End If

                If (i + &HF6) < iUpperBound Then
                    bytBuffer(i * 4 + 2) = udt.KeyValues((i + &HF6))
                Else
                    bytBuffer(i * 4 + 2) = Convert.ToByte(rnd.Next(0, 255))
                End If

                If (i + &H171) < iUpperBound Then
                    bytBuffer(i * 4 + 3) = udt.KeyValues((i + &H171))
                Else
                    bytBuffer(i * 4 + 3) = Convert.ToByte(rnd.Next(0, 255))
                End If
            Next i

            XORBytes(bytXOR, bytBuffer)
            Array.Copy(bytBuffer, 0, udt.KeyValues, 0, bytBuffer.Length)
            bytXOR = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Decrypts a standard ITS header inplace
    ''' </summary>
    ''' <param name="udt">ITS STANDARD HEADER WITH CRITICAL FIELDS LOADED</param>
    ''' <remarks>USED FOR ITS BACKUPS ONLY</remarks>
    Public Sub DecryptITSHeader(ByVal udt As TypeInfo.TypeBRIDATORStandardHeader)
        Dim bytXOR() As Byte
        Dim bytTempArray() As Byte
        Dim strValue As String
        Dim i As Integer
        Dim bytBuffer() As Byte

        If udt.MajorVer = 1 AndAlso udt.MinorVer >= 1 Then
            strValue = GetInternalKey()
            XORString(udt.FileType, strValue)
            bytTempArray = System.Text.Encoding.Unicode.GetBytes(strValue)
            ReDim bytXOR(bytTempArray.GetUpperBound(0) \ 2)

            If bytTempArray.GetUpperBound(0) <> 0 Then
                For i = 0 To bytXOR.GetUpperBound(0)
                    bytXOR(i) = bytTempArray(i * 2)
                Next i
            End If

            bytTempArray = Nothing
            ReDim bytBuffer(udt.KeyValues.GetUpperBound(0))
            udt.KeyValues.CopyTo(bytBuffer, 0)
            XORBytes(bytXOR, bytBuffer)

            ' PUT DATA BACK IN UDT VARIABLE
            For i = 0 To &H7A
                udt.KeyValues(i) = bytBuffer(i * 4)
                udt.KeyValues((i + &H7B)) = bytBuffer(i * 4 + 1)
                udt.KeyValues((i + &HF6)) = bytBuffer(i * 4 + 2)
                udt.KeyValues((i + &H171)) = bytBuffer(i * 4 + 3)
            Next i

            ' throw away our work area
            bytXOR = Nothing
            bytBuffer = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Find where the user data ends within the encrypted area
    ''' </summary>
    ''' <param name="udt"></param>
    ''' <returns></returns>
    Private Function FindEndOfData(ByVal udt As TypeInfo.TypeBRIDATORStandardHeader) As Integer
        ' Create buffer to access our value easily
        Dim mbufXOR As ManagedBuffer = BufferManagement.OpenBuffer(udt.KeyValues)

        ' We seek through the buffer until we reach our
        ' end of valid data - then return current position
        For i As Integer = 1 To udt.NumberKeyValue
            BufferManagement.GetVariant(mbufXOR, False)
            BufferManagement.GetVariant(mbufXOR, False)
        Next i

        ' Record current position
        FindEndOfData = BufferManagement.SeekBufferPos(mbufXOR)

        ' close our buffer
        BufferManagement.CloseBuffer(mbufXOR)
    End Function

    ''' <summary>
    ''' Generates a random key for arbitrary encryption
    ''' This function has NOTHING to do with our key
    ''' system
    ''' </summary>
    ''' <returns>Returns a random string</returns>
    Public Function GenerateRandomKey() As String
        ' Goes backwards because I sometimes forget
        ' the Step -1 argument which causes an infinite
        ' loop - debugging is fun....
        Dim strTemp As StringBuilder = New StringBuilder
        Dim iLastVal As Integer = SecureNext(8, 16)

        Do While (iLastVal > 0)
            strTemp.Append(Convert.ToChar(SecureNext(0, 255)))
            iLastVal -= 1
        Loop

        GenerateRandomKey = strTemp.ToString()
    End Function

    ''' <summary>
    ''' Returns a cryptographically random value from minValue
    ''' up to but not including maxValue
    ''' </summary>
    Private Function SecureNext(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Dim bytRandom(3) As Byte

        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytRandom)
        End Using

        Return minValue + CInt(BitConverter.ToUInt32(bytRandom, 0) Mod CUInt(maxValue - minValue))
    End Function
#End Region

#Region " DETERMINING DOUBLE CHARACTERS "
    ''' <summary>
    ''' Returns a pointer to the first possible Double Byte Character
    ''' in the string
    ''' </summary>
    ''' <param name="strInput"></param>
    ''' <returns>Returns a pointer to the first possible Double Byte Character
    ''' in the string - value of -1 = string does not contain a double characters
    ''' </returns>
    ''' <remarks>This function determines whether or not the high-order
    ''' byte of every character in a string is actually 0 - a non zero value
    ''' indicates a possible double byte character (DBCS) - the first such occurrence
    ''' is returned.</remarks>
    Public Function ContainsDoubleByteChars(ByVal strInput As String) As Integer
        Dim bytBuffer() As Byte
        Dim i As Integer

        ' get array as a block
        bytBuffer = Encoding.Unicode.GetBytes(strInput)

        ' Significant performance impact when checking assigned char
        For i = 1 To bytBuffer.GetUpperBound(0) Step 2
            If bytBuffer(i) <> 0 Then
                Return ((i + 1) \ 2)
            End If
        Next i

        Return -1
    End Function
#End Region

#Region " LONG PASSWORD PROTECTION "

    ''' <summary>
    ''' Encrypts data using a specialized encryption method 
    ''' Which provides a form of security within a database
    ''' designed to resist queries = IE THIS SYSTEM CANNOT
    ''' SUPPORT QUERIES
    ''' </summary>
    ''' <param name="strData">Returns an encrypted string which can be inserted
    ''' into the database</param>
    ''' <returns>A string containing the encrypted data</returns>
    ''' <remarks></remarks>
    Public Function EncryptWithALP(ByVal strData As String) As String
        Dim n As StringBuilder = New StringBuilder
        Dim r As StringBuilder = New StringBuilder
        Dim imawn As StringBuilder = New StringBuilder
        Dim iKentron As Integer
        Dim bXona As Boolean
        Dim iStih As Integer
        Dim iEfyfismeno As Integer
        Dim iArtho As Integer
        Dim rnd As New Random
        Dim iOriaTimh As Integer = 256
        Dim iNumBytes As Integer = 2
        Dim iAnwTimh As Integer = 255

        ' Double byte characters need four hex digits each
        If ContainsDoubleByteChars(strData) > -1 Then
            iOriaTimh = 65536
            iAnwTimh = 65535
            iNumBytes = 4
        End If

        iStih = 8
        If strData.Length = 0 Then
            Return String.Empty
        End If

        For iKentron = 1 To iStih
            r.Append(rnd.Next(0, 16).ToString("x").ToUpperInvariant)
            imawn.Append(rnd.Next(0, 1).ToString())
        Next

        iKentron = 0
        iEfyfismeno = 0
        Do While (iEfyfismeno < strData.Length)
            bXona = Not bXona
            If bXona Then
                iArtho = Convert.ToInt32(strData.Chars(iEfyfismeno)) + Convert.ToInt32(r.Chars(iKentron))
            Else
                iArtho = Convert.ToInt32(strData.Chars(iEfyfismeno)) - Convert.ToInt32(r.Chars(iKentron))
            End If

            If iArtho > iAnwTimh Then
                iArtho -= iOriaTimh
            ElseIf iArtho < 0 Then
                iArtho += iOriaTimh
            End If

            n.Append(iArtho.ToString("x").PadLeft(iNumBytes, "0"c).ToUpperInvariant)

            iEfyfismeno += 1
            iKentron = (iKentron + 1) Mod iStih
        Loop

        For iKentron = 0 To iStih - 1
            If imawn.Chars(iKentron) = "1"c Then
                n.Insert(0, r.Chars(iKentron))
            Else
                n.Append(r.Chars(iKentron))
            End If
        Next

        ' n stores the data - r stores the key
        n.Insert(0, BinaryToLong(imawn.ToString()).ToString("x").
                                PadLeft(iNumBytes, "0"c).ToUpperInvariant())
        If iNumBytes = 2 Then
            n.Insert(0, "I")
        Else
            n.Insert(0, "U")
        End If

        EncryptWithALP = n.ToString()
    End Function

    Private Function BinaryToLong(ByVal strData As String) As Long
        Dim lngResult As Long
        Dim i As Integer
        Dim j As Integer

        i = strData.Length
        j = 0

        Do While (i > 0)
            i -= 1
            If strData.Chars(i) = "1"c Then
                lngResult += Convert.ToInt64(2 ^ j)
            End If
            j += 1
        Loop

        Return lngResult
    End Function

    ''' <summary>
    ''' Decrypts data using a specialized encryption method 
    ''' Which provides a form of security within a database
    ''' designed to resist queries
    ''' </summary>
    ''' <param name="strData"></param>
    ''' <returns></returns>
    Public Function DecryptWithALP(ByVal strData As String) As String
        Dim x As StringBuilder = New StringBuilder
        Dim imawn As String
        Dim iKentron As Integer
        Dim iEfyfismeny As Integer
        Dim bSomething As Boolean
        Dim XortoKolisou As StringBuilder = New StringBuilder
        Dim iArtho As Integer
        Dim iStih As Integer
        Dim iOriaTimh As Integer = 255
        Dim iArtho2 As Integer = 2
        Dim iAnwTimh As Integer = 255

        iStih = 8
        If strData.Length = 0 Then
            Return String.Empty
        End If

        If String.Compare(strData.Substring(0, 1), "I",
                          StringComparison.OrdinalIgnoreCase) = 0 Then
            iOriaTimh = 256
            strData = strData.Substring(1)
        ElseIf String.Compare(strData.Substring(0, 1), "U",
                              StringComparison.OrdinalIgnoreCase) = 0 Then
            iArtho2 = 4
            iOriaTimh = 65536
            iAnwTimh = 65535
            strData = strData.Substring(1)
        End If

        If strData.Length = 0 Then
            Return String.Empty
        End If

        imawn = LongToBinary(Convert.ToInt64(strData.Substring(0, iArtho2), 16)).PadLeft(iStih, "0"c)
        strData = strData.Substring(iArtho2)

        For iKentron = iStih - 1 To 0 Step -1
            If imawn.Chars(iKentron) = "1"c Then
                x.Insert(0, strData.Chars(0))
                strData = strData.Substring(1)
            Else
                x.Insert(0, strData.Chars(strData.Length - 1))
                strData = strData.Substring(0, strData.Length - 1)
            End If
        Next

        ' strData stores the data - x stores the key
        '
        iKentron = 0
        iEfyfismeny = 0
        Do While (iEfyfismeny < strData.Length)
            bSomething = Not bSomething
            If bSomething Then
                iArtho = Convert.ToInt32(strData.Substring(iEfyfismeny, iArtho2), 16) - Convert.ToInt32(x.Chars(iKentron))
            Else
                iArtho = Convert.ToInt32(strData.Substring(iEfyfismeny, iArtho2), 16) + Convert.ToInt32(x.Chars(iKentron))
            End If

            If iArtho > iAnwTimh Then
                iArtho -= iOriaTimh
            ElseIf iArtho < 0 Then
                iArtho = (iArtho + iOriaTimh)
            End If

            XortoKolisou.Append(Convert.ToChar(iArtho))

            iKentron = (iKentron + 1) Mod iStih
            iEfyfismeny += iArtho2
        Loop

        Return XortoKolisou.ToString()
    End Function

    Private Function LongToBinary(ByVal lngData As Long) As String
        Dim x As StringBuilder = New StringBuilder
        Dim kappa As Long

        Do While (2 ^ kappa <= lngData)
            If (Convert.ToInt64(2 ^ kappa) And lngData) > 0 Then
                x.Insert(0, "1")
            Else
                x.Insert(0, "0")
            End If
            kappa += 1
        Loop

        Return x.ToString()
    End Function

#End Region

#Region "XOR and byte to Hex value conversion"

    ''' <summary>
    ''' Performs an XOR encryption using two strings
    ''' </summary>
    ''' <param name="strValueA">String to encrypt or data
    ''' to decrypt</param>
    ''' <param name="strValueB">XOR value</param>
    ''' <returns>Encrypted data value in string format
    ''' </returns>
    Public Function XOREncrypt(ByVal strValueA As String, ByVal strValueB As String) As String
        Dim nLenPass As Integer
        Dim nLenArg As Integer
        Dim arg_A As Char
        Dim arg_B As Char
        Dim arg_C As Integer
        Dim retval As StringBuilder = New StringBuilder

        nLenPass = 0
        For nLenArg = 0 To strValueA.Length - 1
            arg_A = strValueA.Chars(nLenArg)
            arg_B = strValueB.Chars(nLenPass)
            arg_C = Convert.ToInt32(arg_A) Xor Convert.ToInt32(arg_B)
            retval.Append(Convert.ToChar(arg_C))
            nLenPass = (nLenPass + 1) Mod strValueB.Length
        Next

        Return retval.ToString()
    End Function

    ''' <summary>
    ''' Generates an integer array containing the hexadecimal values 
    ''' from a series of hexadecimal words supplied as a string '
    ''' </summary>
    ''' <param name="sHex">Hex string 8 characters per word</param>
    ''' <returns>Integer array containing the words</returns>
    Public Function WordsFromHex(ByVal sHex As String) As Integer()
        Dim lpWords(-1) As Integer
        Dim i As Integer
        Dim iNoWords As Integer

        iNoWords = sHex.Length \ 8

        If iNoWords <= 0 Then
            WordsFromHex = lpWords
            Exit Function
        End If

        ReDim lpWords(iNoWords - 1)

        For i = 0 To iNoWords - 1
            lpWords(i) = Convert.ToInt32(sHex.Substring(i * 8, 8), 16)
        Next i

        WordsFromHex = lpWords
    End Function

    ''' <summary>
    ''' Returns a string containing hex values from the 
    ''' word array supplied
    ''' </summary>
    ''' <param name="aWords">Words hex array to convert</param>
    ''' <returns>String values of words as hexadecimal 
    ''' - eight characters per word</returns>
    Public Function HexFromWords(ByVal aWords() As Integer) As String
        Dim i As Integer
        Dim sTemp As StringBuilder = New StringBuilder

        If Not aWords Is Nothing Then
            If aWords.Length > 0 Then
                For i = 0 To aWords.GetUpperBound(0) - aWords.GetLowerBound(0)
                    sTemp.Append(aWords(i).ToString("x").PadLeft(8, "0"c).ToUpperInvariant)
                Next
            End If
        End If

        Return sTemp.ToString()

    End Function

    ''' <summary>
    ''' Encrypts a string as Unicode characters – passwords
    ''' </summary>
    ''' <param name="strData">Unicode characters to encrypt
    ''' data</param>
    ''' <returns>Returns a hexadecimal representation of the
    ''' unicode data as ANSI bytes</returns>
    Public Function HexFromString(ByVal strData As String) As String
        Dim i As Integer
        Dim x As StringBuilder = New StringBuilder

        For i = 0 To strData.Length - 1
            x.Append(HexFromByte(Convert.ToByte(Convert.ToInt32(strData.Chars(i)) And 255)))
        Next

        HexFromString = x.ToString()
    End Function

    ''' <summary>
    ''' Returns a unicode string value from a hexadecimal
    ''' string
    ''' </summary>
    ''' <param name="strHex">Hexadecimal string of original
    ''' </param>
    ''' <returns>Normal string</returns>
    Public Function StringFromHex(ByVal strHex As String) As String
        Dim i As Integer
        Dim sTemp As StringBuilder = New StringBuilder

        For i = 0 To (strHex.Length \ 2) - 1
            sTemp.Append(Convert.ToChar(Convert.ToInt16(strHex.Substring(i * 2, 2), 16)))
        Next

        StringFromHex = sTemp.ToString()
    End Function

    ''' <summary>
    ''' Returns a hexadecimal string from a series of bytes
    ''' stored as a byte array
    ''' </summary>
    ''' <param name="bytData">Bytes array to convert to 
    ''' hex
    ''' </param>
    ''' <returns>Hexadecimal value of bytes in string
    ''' format</returns>
    Public Function HexFromBytes(ByVal bytData() As Byte) As String
        Dim i As Integer
        Dim x As StringBuilder = New StringBuilder

        For i = 0 To bytData.Length - 1
            x.Append(HexFromByte(bytData(i)))
        Next

        HexFromBytes = x.ToString()
    End Function

    ''' <summary>
    ''' Returns an array bytes from a hexadecimal string
    ''' </summary>
    ''' <param name="strHex">Hex value as string</param>
    ''' <returns>Array of bytes</returns>
    Public Function BytesFromHex(ByVal strHex As String) As Byte()
        Dim iLen As Integer = strHex.Length \ 2
        Dim i As Integer
        Dim aBytes(iLen - 1) As Byte

        For i = 0 To iLen - 1
            aBytes(i) = Convert.ToByte(Convert.ToInt16(strHex.Substring(i * 2, 2), 16))
        Next

        BytesFromHex = aBytes
    End Function

    ''' <summary>
    ''' Returns a byte from a hexadecimal number 
    ''' we return it as a byte
    ''' </summary>
    ''' <param name="sInputHex">Hex string
    ''' </param>
    ''' <param name="iIndex">
    ''' Index into the array - two elements is considered
    ''' one char wide
    ''' </param>
    ''' <returns>Byte</returns>
    ''' <remarks>Returns 0 if an index is outside the string
    ''' boundaries</remarks>
    Public Function GetHexByte(ByVal sInputHex As String, ByVal iIndex As Integer) As Byte
        Dim iPos As Integer = 2 * iIndex

        If iPos + 2 > sInputHex.Length Or iPos < 0 Then
            Return 0
        End If

        Return Convert.ToByte(Convert.ToInt16(sInputHex.Substring(iPos, 2), 16))
    End Function

    ''' <summary>
    ''' Returns a hex string from a single byte
    ''' value
    ''' </summary>
    ''' <param name="x">Byte value to convert</param>
    ''' <returns>Two byte string</returns>
    Public Function HexFromByte(ByVal x As Byte) As String
        Return (x And Convert.ToByte(255S)).ToString("x").PadLeft(2, "0"c).ToUpperInvariant
    End Function
#End Region

#Region "StringALP <-> Bytes ALP"
    ' ------------------------------------------------------------------------
    ' Functions to convert from base unicode and byte encoding to ANSI
    ' ------------------------------------------------------------------------
    ' ------------------------------------------------------------------------

    ''' <summary>
    ''' Converts a string to an array of byte chars
    ''' </summary>
    ''' <param name="ansiString">String value which will be converted to a byte
    ''' array</param>
    ''' <returns>Byte array containing the bytes of the string</returns>
    ''' <remarks>Strips the high byte from the return value</remarks>
    Public Function StringToBytes(ByVal ansiString As String) As Byte()
        Dim i As Integer
        Dim ByteArray() As Byte

        ' Exit early if zero length
        If ansiString.Length = 0 Then
            Return Nothing
        End If

        ' Set up byte array to return
        ReDim ByteArray(ansiString.Length - 1)

        For i = 0 To ansiString.Length - 1
            ByteArray(i) = Convert.ToByte(Convert.ToInt64(ansiString.Chars(i)) And 255)
        Next i

        Return ByteArray
    End Function

    ''' <summary>
    ''' Converts a byte array to a string
    ''' </summary>
    ''' <param name="ansiBytes">Byte array to convert
    ''' </param>
    ''' <returns>Returns a string representation of the 
    ''' byte array</returns>
    Public Function BytesToString(ByVal ansiBytes As Byte()) As String
        Dim i As Integer
        Dim CharArray() As Char

        If ansiBytes Is Nothing OrElse ansiBytes.Length = 0 Then
            Return String.Empty
        End If

        ReDim CharArray(ansiBytes.Length - 1)

        For i = 0 To ansiBytes.Length - 1
            CharArray(i) = Convert.ToChar(ansiBytes(i))
        Next i

        Return New String(CharArray)
    End Function

#End Region

#Region " EXTERNAL SECURITY CODE "

    ''' <summary>
    ''' Positional string padding - yes strings have length 
    ''' and so do numbers!!!
    ''' </summary>
    ''' <param name="strSrc">String to pad</param>
    ''' <returns>String value with padding</returns>
    ''' <remarks>INTERNAL PRIVATE Use only!!
    ''' Codifies the pad length by prepending it to 
    ''' the beginning of the string
    ''' </remarks>
    Private Function PadString(ByVal strSrc As String) As String
        Dim strTemp As String = ""
        Dim lPadLen As Integer

        lPadLen = (strSrc.Length() + 1) Mod 8

        If lPadLen <> 0 Then
            strTemp = strTemp.PadRight(lPadLen, Convert.ToChar("A"))
        End If

        PadString = Convert.ToString(lPadLen) & strSrc & strTemp
    End Function

    ''' <summary>
    ''' Decrypts the general security code produced by
    ''' EncryptExternalSecurityCode
    ''' </summary>
    ''' <param name="iFlags"></param>
    ''' <param name="strSrcCode">Hex representation of the
    ''' encrypted security code</param>
    ''' <returns>Returns the decrypted security code or an
    ''' error text when the code has expired</returns>
    Public Function DecryptExternalSecurityCode(iFlags As Short, strSrcCode As String) As String
        Dim threx_Lite As Cryptor = New Cryptor
        Dim bytData As Byte()
        Dim aeExtcCode As StringBuilder = New StringBuilder
        Dim i As Integer
        Dim Stemp() As Byte
        Dim cLength As Char
        Dim TimeCodeString As StringBuilder = New StringBuilder
        Dim LTimeCode As Long
        Dim lSysCode As Long

        ' - extract srccode from hex representation
        bytData = BytesFromHex(strSrcCode)

        ' - decrypt the data using the static key
        Stemp = threx_Lite.Decrypt(bytData, "", "STATIC_KEY_PLACEHOLDER")

        ' extract length
        cLength = Convert.ToChar(Stemp(0))

        ' extract data
        For i = 1 To Stemp.GetUpperBound(0) - Convert.ToInt16(Convert.ToString(cLength)) - 1 - 16
            aeExtcCode.Append(Convert.ToChar(Stemp(i)))
        Next

        For i = Stemp.GetUpperBound(0) - 16 To Stemp.GetUpperBound(0)
            TimeCodeString.Append(Convert.ToChar(Stemp(i)))
        Next

        LTimeCode = Convert.ToInt64(TimeCodeString.ToString())
        lSysCode = Convert.ToInt64(PadTime())

        If lSysCode - LTimeCode >= 0 And lSysCode - LTimeCode < 480 Then
            Return aeExtcCode.ToString()
        Else
            Return "ERROR: TIME EXPIRED"
        End If


    End Function

    ''' <summary>
    ''' Encrypts the general security code up to a maximum 
    ''' length of around two hundred or so characters.
    ''' Only letters and numbers allowed - NO SPACES.
    ''' </summary>
    ''' <param name="iflags">Not used</param>
    ''' <param name="strSrcCode">String Code used to 
    ''' Generate the encryption data</param>
    ''' <returns>Returns a string containing the hex
    ''' representation of the encryption code</returns>
    ''' <remarks></remarks>
    Public Function EncryptExternalSecurityCode(ByVal iFlags As Short,
                                                strSrcCode As String) As String
        Dim threx_Lite As Cryptor = New Cryptor
        Dim bytData As Byte()
        Dim bytEnc As Byte()
        Dim i As Integer

        ' create padded src data
        strSrcCode = PadString(strSrcCode) & PadTime()

        ' Instantiate the byte array and set the length.
        ReDim bytData(strSrcCode.Length)

        ' Set the elements of the array to the
        ' characters in strSrcCode.
        For i = 1 To strSrcCode.Length
            bytData(i - 1) = Convert.ToByte(strSrcCode.Chars(i - 1))
        Next

        Dim strStaticKey As String = "STATIC_KEY_PLACEHOLDER"

        bytEnc = threx_Lite.Encrypt(bytData, "", strStaticKey)
        EncryptExternalSecurityCode = HexFromBytes(bytEnc)
    End Function

    ''' <summary>
    ''' Transform length to standard format using pad numbers
    ''' </summary>
    ''' <param name="lngNumber">Source number</param>
    ''' <param name="nSize">Final size of output string value
    ''' </param>
    ''' <returns>String representation - 32768 with a size of 8
    ''' would be "00032768"</returns>
    Private Function PadNumber(lngNumber As Long, nSize As Integer) As String
        Dim temp As String = lngNumber.ToString().PadLeft(nSize, Convert.ToChar("0"))
        Return temp
    End Function

    ''' <summary>
    ''' We encode the year followed by the day number, hour
    ''' and minute, padded to sixteen characters.
    ''' </summary>
    ''' <returns>Returns a string value</returns>
    Private Function PadTime() As String
        Dim tTime As DateTime = New DateTime()
        tTime = Now()
        PadTime = (tTime.Year & PadNumber(tTime.DayOfYear, 3) &
                   PadNumber(tTime.Hour, 2) & PadNumber(tTime.Minute, 2)).
                   PadLeft(16, Convert.ToChar("0"))
    End Function
#End Region

End Module
