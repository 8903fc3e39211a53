Imports System
Imports System.Text


Public Module BufferManagement

    Private Const MODULE_NAME As String = "BufferManagement"

    '==========================================================================================================================
    '  DATAMAN Functions
    '  All these functions convert from datatypes to Byte Arrays.
    '
    '  What you have to remember is that in VB6, Currency is 64bits, but in VB.NET it's 128bits, so currency
    '  is stored as a Long in the ManagedBuffer to retain compatibility
    '
    '  These functions are an addition to those provided in VB.NET. I only included them because I didn't think some datatypes
    '  were necessary to keep, however, they come in very handy when writing to buffers
    Public Function OpenBuffer(ByteArray() As Byte) As ManagedBuffer

        Dim NewBuffer As ManagedBuffer

        NewBuffer = New ManagedBuffer
        If Not IsInitialized(ByteArray) Then
            ReDim ByteArray(0)
        End If

        NewBuffer.Buffer = ByteArray
        NewBuffer.lngNextPos = ByteArray.GetLowerBound(0)

        OpenBuffer = NewBuffer

    End Function

    Public Sub GetHeaderInformation(ByVal udt As TypeInfo.TypeBRIDATORStandardHeader, ByRef Author As String,
             ByRef CompressionMethod As String, ByRef EncryptionMethod As String,
             ByRef EncryptionKey As String, ByRef RequiresAdminPassword As Boolean,
             ByRef UseExternalKey As Boolean)
        Const PROCEDURE_NAME As String = "GetHeaderInformation"


        Dim Buff As ManagedBuffer
        Dim i As Integer
        Dim strKey As String
        Dim VariantValue As String

        Buff = OpenBuffer(udt.KeyValues)

        Author = ""
        CompressionMethod = ""
        EncryptionMethod = ""
        EncryptionKey = ""

        For i = 1 To udt.NumberKeyValue

            strKey = Convert.ToString(GetVariant(Buff, False)).ToLowerInvariant()
            VariantValue = Convert.ToString(GetVariant(Buff, False))

            If strKey = "cm" Then
                CompressionMethod = VariantValue

            ElseIf strKey = "em" Then
                EncryptionMethod = VariantValue

            ElseIf strKey = "ek" Then
                EncryptionKey = VariantValue

            ElseIf strKey = "author" Then
                Author = VariantValue.Trim()

            ElseIf strKey = "rap" Then
                RequiresAdminPassword = Convert.ToBoolean(VariantValue)

            ElseIf strKey = "ue" Then
                UseExternalKey = Convert.ToBoolean(VariantValue)

            End If

        Next i

        CloseBuffer(Buff)

    End Sub

    Public Sub SeekBuffer(Buffer As ManagedBuffer, Pos As Integer)

        Buffer.lngNextPos = Pos

    End Sub

    Public Function SeekBufferPos(Buffer As ManagedBuffer) As Integer

        SeekBufferPos = Buffer.lngNextPos

    End Function

    Public Function EOB(Buffer As ManagedBuffer) As Boolean

        If Buffer.lngNextPos >= Buffer.Buffer.GetUpperBound(0) Then
            EOB = True
        End If

    End Function

    Public Function LOB(Buffer As ManagedBuffer) As Integer

        LOB = Buffer.Buffer.Length

    End Function

    Public Function GetBuffer(Buffer As ManagedBuffer) As Byte()

        GetBuffer = Buffer.Buffer

    End Function

    Public Sub CloseBuffer(ByRef Buffer As ManagedBuffer)

        Buffer = Nothing

    End Sub

    Public Function GetVariant(Buffer As ManagedBuffer, Optional blnUnicode As Boolean = False) As Object
        Const PROCEDURE_NAME As String = "GetVariant"

        Dim lngCount As Integer
        Dim shtVT As Int16
        Dim shtDimensions As Int16
        Dim shtOffset As Int16
        Dim lngTempDimension() As Integer
        Dim lngDimensionLength() As Integer
        Dim lngCount2 As Integer

        Dim barrFiller() As Byte
        ReDim barrFiller(-1)

        'Reads a Variant from a ManagedBuffer in vb6 and returnes the
        'data as an object
        shtVT = BitConverter.ToInt16(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 2

        Select Case shtVT
            Case Microsoft.VisualBasic.VariantType.Boolean 'bool
                GetVariant = GetBoolean(Buffer)
            Case Microsoft.VisualBasic.VariantType.Byte 'Byte
                GetVariant = GetByte(Buffer)
            Case Microsoft.VisualBasic.VariantType.Decimal 'Decimal
                GetVariant = GetCurrency(Buffer)
            Case Microsoft.VisualBasic.VariantType.Date 'Date
                GetVariant = GetDate(Buffer)
            Case Microsoft.VisualBasic.VariantType.Double 'double
                GetVariant = GetDouble(Buffer)
            Case Microsoft.VisualBasic.VariantType.Short 'Short
                GetVariant = GetInteger(Buffer)
            Case Microsoft.VisualBasic.VariantType.Integer 'Integer
                GetVariant = GetLong(Buffer)
            Case Microsoft.VisualBasic.VariantType.Single 'Single
                GetVariant = GetSingle(Buffer)
            Case Microsoft.VisualBasic.VariantType.String 'string
                GetVariant = GetString(Buffer, blnUnicode)
            Case CType(32766, Int16)    'Raw Byte Array uses this, so handle it like string
                GetVariant = Encoding.Unicode.GetString(CType(GetVariant(Buffer, blnUnicode), Byte()))
            Case Else
                shtOffset = CShort(shtVT - 8192)

                'number of Dimensions
                shtDimensions = BitConverter.ToInt16(Buffer.Buffer, Buffer.lngNextPos)
                Buffer.lngNextPos += 2

                If shtDimensions > 0 Then
                    ReDim lngTempDimension(shtDimensions)
                    ReDim lngDimensionLength(shtDimensions)
                    'First get the Info on the dimensions
                    For lngCount = 1 To shtDimensions
                        'get offset
                        lngTempDimension(lngCount) = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos) - 1  '-1 becasue arrays start at one, but .net arrays start at zero
                        Buffer.lngNextPos += 4

                        'Size of Dimension
                        lngDimensionLength(lngCount) = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos)
                        Buffer.lngNextPos += 4
                    Next

                    'Every element takes at least one byte, so the element count can not exceed the remaining data
                    Dim lngElements As Long = 1
                    Dim lngRemaining As Long = CLng(Buffer.Buffer.Length) - CLng(Buffer.lngNextPos)
                    For lngCount = 1 To shtDimensions
                        If lngTempDimension(lngCount) < -1 Then
                            Throw New ArgumentException("Array dimension length is negative.", "Buffer")
                        End If
                        lngElements *= CLng(lngTempDimension(lngCount)) + 1
                        If lngElements > lngRemaining Then
                            Throw New ArgumentException("Array dimension length exceeds the buffer data.", "Buffer")
                        End If
                    Next

                    Select Case shtDimensions
                        Case 1
                            Select Case CType(shtOffset, VariantType)
                                Case Microsoft.VisualBasic.VariantType.Boolean
                                    Dim values() As Boolean
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetBoolean(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Byte
                                    Get_Buffer(Buffer, lngTempDimension(1) + 1, barrFiller)
                                    GetVariant = barrFiller
                                Case Microsoft.VisualBasic.VariantType.Decimal
                                    Dim values() As Decimal
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetCurrency(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Date
                                    Dim values() As Date
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetDate(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Double
                                    Dim values() As Double
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetDouble(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Short
                                    Dim values() As Int16
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetInteger(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Integer
                                    Dim values() As Int32
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetLong(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Single
                                    Dim values() As Single
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetSingle(Buffer)
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.String
                                    Dim values() As String
                                    ReDim values(lngDimensionLength(1) + lngTempDimension(1))
                                    For lngCount = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        values(lngCount) = GetString(Buffer, blnUnicode)
                                    Next
                                    GetVariant = values
                            End Select
                        Case 2
                            Select Case CType(shtOffset, VariantType)
                                Case Microsoft.VisualBasic.VariantType.Boolean
                                    Dim values(,) As Boolean

                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetBoolean(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Byte
                                    Dim values(,) As Byte
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetByte(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Decimal
                                    Dim values(,) As Decimal
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetCurrency(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Date
                                    Dim values(,) As Date
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetDate(Buffer)

                                        Next
                                    Next
                                    GetVariant = values

                                Case Microsoft.VisualBasic.VariantType.Double
                                    Dim values(,) As Double
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetDouble(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Short
                                    Dim values(,) As Int16
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetInteger(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Integer
                                    Dim values(,) As Int32
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetLong(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.Single
                                    Dim values(,) As Single
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetSingle(Buffer)

                                        Next
                                    Next
                                    GetVariant = values
                                Case Microsoft.VisualBasic.VariantType.String
                                    Dim values(,) As String
                                    ReDim values(lngDimensionLength(2) + lngTempDimension(2), lngDimensionLength(1) + lngTempDimension(1))

                                    For lngCount2 = lngDimensionLength(1) To lngDimensionLength(1) + lngTempDimension(1)
                                        For lngCount = lngDimensionLength(2) To lngDimensionLength(2) + lngTempDimension(2)

                                            values(lngCount, lngCount2) = GetString(Buffer, blnUnicode)

                                        Next
                                    Next
                                    GetVariant = values
                            End Select
                    End Select

                    Erase lngTempDimension
                    Erase lngDimensionLength
                Else
                    GetVariant = Nothing
                End If

        End Select

    End Function

    Public Function GetBoolean(Buffer As ManagedBuffer) As Boolean
        'This function gets a boolean from a ManagedBuffer in VB6

        If Buffer.Buffer(Buffer.lngNextPos) = 0 Then
            GetBoolean = False
        Else
            GetBoolean = True
        End If

        Buffer.lngNextPos += 2

    End Function

    Public Sub PutBoolean(Buffer As ManagedBuffer, value As Boolean)

        'This adds a boolean to a ManagedBuffer where the other program
        'can read it as a boolean type
        AddBufferLen(Buffer, 2)

        If value = True Then
            Buffer.Buffer(Buffer.lngNextPos) = 255
            Buffer.Buffer(Buffer.lngNextPos + 1) = 255
        Else
            Buffer.Buffer(Buffer.lngNextPos) = 0
            Buffer.Buffer(Buffer.lngNextPos + 1) = 0
        End If

        Buffer.lngNextPos += 2

    End Sub

    Public Function GetByte(Buffer As ManagedBuffer) As Byte
        'This function gets a byte from a ManagedBuffer in VB6

        GetByte = Buffer.Buffer(Buffer.lngNextPos)
        Buffer.lngNextPos += 1

    End Function

    Public Sub PutByte(Buffer As ManagedBuffer, value As Byte)

        'This adds a byte to a ManagedBuffer where the other program
        'can read it as a byte type
        AddBufferLen(Buffer, 1)

        Buffer.Buffer(Buffer.lngNextPos) = value
        Buffer.lngNextPos += 1

    End Sub

    Public Function GetCurrency(Buffer As ManagedBuffer) As Decimal
        'This function gets a currency value from a ManagedBuffer in VB6

        GetCurrency = Decimal.FromOACurrency(BitConverter.ToInt64(Buffer.Buffer, Buffer.lngNextPos))
        Buffer.lngNextPos += 8

    End Function

    Public Sub PutCurrency(Buffer As ManagedBuffer, value As Decimal)
        'This adds a currency value to a ManagedBuffer where the other program
        'can read it as a 64bit currency type
        AddBufferLen(Buffer, 8)

        Array.Copy(BitConverter.GetBytes(Decimal.ToOACurrency(value)), 0, Buffer.Buffer, Buffer.lngNextPos, 8)
        Buffer.lngNextPos += 8

    End Sub

    Public Function GetDate(Buffer As ManagedBuffer) As Date
        'This function gets a Date from a Manged Buffer in VB6
        GetDate = DateTime.FromOADate(BitConverter.ToDouble(Buffer.Buffer, Buffer.lngNextPos))
        Buffer.lngNextPos += 8
    End Function

    Public Sub PutDate(Buffer As ManagedBuffer, value As Date)
        'This adds a Date to a ManagedBuffer where the other program
        'can read it as a 64bit Date type
        AddBufferLen(Buffer, 8)
        Array.Copy(BitConverter.GetBytes(value.ToOADate), 0, Buffer.Buffer, Buffer.lngNextPos, 8)
        Buffer.lngNextPos += 8
    End Sub

    Public Function GetDecimal(Buffer As ManagedBuffer) As Decimal
        'This function gets a decimal value from the ManagedBuffer.
        '
        Dim varBits() As Int32
        ReDim varBits(3)

        varBits(0) = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 4
        varBits(1) = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 4
        varBits(2) = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 4
        varBits(3) = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 4

        GetDecimal = New Decimal(varBits)

    End Function

    Public Function GetDouble(Buffer As ManagedBuffer) As Double
        'This function gets a double value from a ManagedBuffer in VB6
        'A double value is a 64BIT FLOAT
        GetDouble = BitConverter.ToDouble(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 8
    End Function

    Public Sub PutDouble(Buffer As ManagedBuffer, value As Double)
        'This adds a Double to a ManagedBuffer where the other program
        'can read it as a 64bit Double type
        AddBufferLen(Buffer, 8)
        Array.Copy(BitConverter.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, 8)
        Buffer.lngNextPos += 8
    End Sub

    Public Sub PutDecimal(Buffer As ManagedBuffer, value As Decimal)
        'This adds a Decimal to a ManagedBuffer where the other program
        'can read it as a 128bit Decimal type
        Dim varBits() As Int32
        varBits = Decimal.GetBits(value)
        AddBufferLen(Buffer, 16)
        Array.Copy(BitConverter.GetBytes(varBits(0)), 0, Buffer.Buffer, Buffer.lngNextPos, 4)
        Buffer.lngNextPos += 4
        Array.Copy(BitConverter.GetBytes(varBits(1)), 0, Buffer.Buffer, Buffer.lngNextPos, 4)
        Buffer.lngNextPos += 4
        Array.Copy(BitConverter.GetBytes(varBits(2)), 0, Buffer.Buffer, Buffer.lngNextPos, 4)
        Buffer.lngNextPos += 4
        Array.Copy(BitConverter.GetBytes(varBits(3)), 0, Buffer.Buffer, Buffer.lngNextPos, 4)
        Buffer.lngNextPos += 4
    End Sub

    Public Function GetInteger(Buffer As ManagedBuffer) As Int16
        'This function gets an Integer value from a ManagedBuffer in VB6
        'A Integer value is a 16BIT INTEGER
        GetInteger = BitConverter.ToInt16(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 2
    End Function

    Public Sub PutInteger(Buffer As ManagedBuffer, value As Int16)
        'This adds an Integer to a ManagedBuffer where the other program
        'can read it as a 16bit Integer type
        AddBufferLen(Buffer, 2)
        Array.Copy(BitConverter.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, 2)
        Buffer.lngNextPos += 2
    End Sub

    Public Function GetLong(Buffer As ManagedBuffer) As Int32
        'This function gets a Long value from a ManagedBuffer in VB6
        'A Long value is a 32BIT INTEGER
        GetLong = BitConverter.ToInt32(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 4
    End Function

    Public Sub PutLong(Buffer As ManagedBuffer, value As Int32)
        'This adds an Long to a ManagedBuffer where the other program
        'can read it as a 32bit Long type
        AddBufferLen(Buffer, 4)
        Array.Copy(BitConverter.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, 4)
        Buffer.lngNextPos += 4
    End Sub

    Public Function GetLong64(Buffer As ManagedBuffer) As Int64
        'This function gets a 64bit Long value from a ManagedBuffer
        'A Long64 value is a 64BIT INTEGER
        GetLong64 = BitConverter.ToInt64(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 8
    End Function

    Public Sub PutLong64(Buffer As ManagedBuffer, value As Int64)
        'This adds a 64bit Long to a ManagedBuffer where the other program
        'can read it as a 64bit Long type
        AddBufferLen(Buffer, 8)
        Array.Copy(BitConverter.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, 8)
        Buffer.lngNextPos += 8
    End Sub

    Public Function GetSingle(Buffer As ManagedBuffer) As Single
        'This function gets a Single value from a ManagedBuffer in VB6
        'A Single value is a 32BIT FLOAT
        GetSingle = BitConverter.ToSingle(Buffer.Buffer, Buffer.lngNextPos)
        Buffer.lngNextPos += 4
    End Function

    Public Sub PutSingle(Buffer As ManagedBuffer, value As Single)
        'This adds an Single to a ManagedBuffer where the other program
        'can read it as a 32bit Single type
        AddBufferLen(Buffer, 4)
        Array.Copy(BitConverter.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, 4)
        Buffer.lngNextPos += 4
    End Sub

    Public Function GetString(Buffer As ManagedBuffer, Optional blnUnicode As Boolean = False) As String

        Dim lngLength As Integer
        Dim shtLength As Int16

        'This function returns what looks like a string in VB6 and .NET

        lngLength = 0
        shtLength = GetInteger(Buffer)
        'The length of the string is read first. If the length is -1, that
        'is a flag that says a Long 32 bit length was used
        If shtLength = -1 Then
            lngLength = GetLong(Buffer)
        Else
            lngLength = shtLength
        End If

        If blnUnicode Then
            If lngLength > 0 Then
                GetString = Encoding.Unicode.GetString(Buffer.Buffer, Buffer.lngNextPos, lngLength * 2)
            Else
                GetString = ""
            End If
            Buffer.lngNextPos += lngLength * 2
        Else
            If lngLength > 0 Then
                GetString = Encoding.GetEncoding(1252).GetString(Buffer.Buffer, Buffer.lngNextPos, lngLength)
            Else
                GetString = ""
            End If
            Buffer.lngNextPos += lngLength
        End If

    End Function

    Public Function GetFixedLengthString(Buffer As ManagedBuffer, lngLength As Integer, Optional blnUnicode As Boolean = False) As String

        ' This function returns a fixed size string. No length is written in the buffer for this string
        GetFixedLengthString = String.Empty


        If blnUnicode Then
            If lngLength > 0 Then
                GetFixedLengthString = Encoding.Unicode.GetString(Buffer.Buffer, Buffer.lngNextPos, lngLength * 2)
            End If
            Buffer.lngNextPos += lngLength * 2
        Else
            If lngLength > 0 Then
                GetFixedLengthString = Encoding.GetEncoding(1252).GetString(Buffer.Buffer, Buffer.lngNextPos, lngLength)
            End If
            Buffer.lngNextPos += lngLength
        End If


    End Function

    Public Sub PutString(Buffer As ManagedBuffer, value As String, Optional blnUnicode As Boolean = False)
        '  This function adds a VB6 String to the buffer

        Dim lngLength As Integer
        Dim shtLength As Int16

        lngLength = value.Length

        '  First we save the length of the string. If the length does not fit
        '  in an Int16, we save the length as a Int16 -1, then we save the length
        '  as an Int32
        If lngLength < 32768 Then
            shtLength = CType(lngLength, Int16)
            PutInteger(Buffer, shtLength)
        Else
            shtLength = -1
            PutInteger(Buffer, shtLength)
            PutLong(Buffer, CType(lngLength, Int32))
        End If

        If blnUnicode Then
            If lngLength > 0 Then
                AddBufferLen(Buffer, lngLength * 2)
                Array.Copy(Encoding.Unicode.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, lngLength * 2)
                Buffer.lngNextPos += lngLength * 2

            End If


        Else
            If lngLength > 0 Then

                AddBufferLen(Buffer, lngLength)
                Array.Copy(Encoding.GetEncoding(1252).GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, lngLength)
                Buffer.lngNextPos += lngLength
            End If

        End If

    End Sub

    Public Sub PutFixedLengthString(Buffer As ManagedBuffer, value As String, Optional blnUnicode As Boolean = False)
        '  This function adds a VB6 String to the buffer

        Dim lngLength As Integer

        lngLength = value.Length
        If blnUnicode Then
            If lngLength > 0 Then
                AddBufferLen(Buffer, lngLength * 2)
                Array.Copy(Encoding.Unicode.GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, lngLength * 2)
                Buffer.lngNextPos += lngLength * 2
            End If
        Else
            If lngLength > 0 Then
                AddBufferLen(Buffer, lngLength)
                Array.Copy(Encoding.GetEncoding(1252).GetBytes(value), 0, Buffer.Buffer, Buffer.lngNextPos, lngLength)
                Buffer.lngNextPos += lngLength
            End If
        End If

    End Sub

    Public Sub AddBufferLen(Buffer As ManagedBuffer, lngAmount As Integer)
        Dim lngLoop1 As Integer
        Dim lngAdditional As Integer

        'This routine is like VB6's ReDim Preserve  except it's for ManagedBuffer
        'The reason it's necessay in this library is because VB6 can only
        'allocate arrays that are less than two gigs long, plus the overhead
        'of certain Active Directory/COM functions insures problems

        'Get the number of elements that need to be added
        'Buffer.Buffer.GetUpperBound(0) returns the highest position in the array
        'NextPos hold the next spot to be read/written. If those two values
        'are added together, and the sum is larger than the highest possible
        '  position, the array needs to be reallocated
        If (Buffer.lngNextPos + lngAmount) > (Buffer.Buffer.GetUpperBound(0) + 1) Then
            lngLoop1 = Buffer.Buffer.GetUpperBound(0)
            'Since we know NextPos has to be less than or equal to the size of the
            'array, the minimum about of space that needs to be added is
            'After subracting NextPos from the highest array slot, I'm adding one
            'so the highest slot index becomes the total size
            lngAdditional = Buffer.lngNextPos
            lngAdditional = (lngLoop1 - lngAdditional) + 1
            'Number of values that need to be added
            lngAdditional = lngAmount - lngAdditional
            'add the highest position to the number of elements needed
            lngLoop1 += lngAdditional

            'we don't want to lose any information already stored in the buffer, so preserve some
            'of the original array
            ReDim Preserve Buffer.Buffer(lngLoop1)
        End If

    End Sub

    Public Sub Get_Buffer(Buffer As ManagedBuffer, lngBufferLength As Integer, ByRef barrBuffer() As Byte)

        'This routine reads a Buffer of size lngBufferLength from the
        'ManagedBuffer

        If lngBufferLength > 0 Then
            If CLng(lngBufferLength) > CLng(Buffer.Buffer.Length) - CLng(Buffer.lngNextPos) Then
                Throw New ArgumentException("Buffer length exceeds the buffer data.", "lngBufferLength")
            End If
            If Not (IsInitialized(barrBuffer)) Then
                ReDim barrBuffer(lngBufferLength - 1)
            Else
                If (barrBuffer.GetUpperBound(0) - barrBuffer.GetLowerBound(0) + 1) < lngBufferLength Then
                    ReDim barrBuffer(lngBufferLength - 1)
                End If
            End If
            Array.Copy(Buffer.Buffer, Buffer.lngNextPos, barrBuffer, 0, lngBufferLength)
            Buffer.lngNextPos += lngBufferLength
        End If

    End Sub

    Public Sub Put_Buffer(Buffer As ManagedBuffer, lngBufferLength As Integer, barrBuffer() As Byte)

        'This adds a Buffer to a ManagedBuffer where the other program
        'can read it as a buffer.
        If lngBufferLength > 0 Then
            AddBufferLen(Buffer, lngBufferLength)
            Array.Copy(barrBuffer, barrBuffer.GetLowerBound(0), Buffer.Buffer, Buffer.lngNextPos, lngBufferLength)
            Buffer.lngNextPos += lngBufferLength
        End If

    End Sub

    Public Sub PutVariant(Buffer As ManagedBuffer, Value As Object, Optional blnUnicode As Boolean = False)
        Const PROCEDURE_NAME As String = "PutVariant"

        Dim lngCount As Integer
        Dim lngCount2 As Integer
        Dim shtVarType As Int16
        Dim shtVT As Int16
        Dim shtDimensions As Int16
        Dim lngDimensions() As Integer
        Dim lngLBound() As Integer
        Dim barrData() As Byte

        Dim bolTemp As Boolean
        Dim cbyTemp As Byte
        Dim curTemp As Decimal
        Dim datTemp As Date
        Dim dblTemp As Double
        Dim sngTemp As Single
        Dim shtTemp As Int16
        Dim lngTemp As Int32
        Dim strTemp As String

        Dim objTemp As System.Array


        AddBufferLen(Buffer, 2)

        'This stores a Varient in the ManagedBuffer so that VB6 programs can read it

        'Find VT type (which simply tells VB6 what type of variable
        'Refer To VariantType Enum in MSDN Library
        shtVT = Convert.ToInt16(CInt(VarType(Value)))

        PutInteger(Buffer, shtVT)

        'For objects that have only one value, save it now
        Select Case CType(shtVT, VariantType)
            Case Microsoft.VisualBasic.VariantType.Boolean
                bolTemp = Convert.ToBoolean(Value)
                PutBoolean(Buffer, bolTemp)
            Case Microsoft.VisualBasic.VariantType.Byte
                cbyTemp = Convert.ToByte(Value)
                PutByte(Buffer, cbyTemp)
            Case Microsoft.VisualBasic.VariantType.Decimal
                curTemp = Convert.ToDecimal(Value, System.Globalization.CultureInfo.InvariantCulture)
                PutCurrency(Buffer, curTemp)
            Case Microsoft.VisualBasic.VariantType.Date
                datTemp = Convert.ToDateTime(Value, System.Globalization.CultureInfo.InvariantCulture)
                PutDate(Buffer, datTemp)
            Case Microsoft.VisualBasic.VariantType.Double
                dblTemp = Convert.ToDouble(Value, System.Globalization.CultureInfo.InvariantCulture)
                PutDouble(Buffer, dblTemp)
            Case Microsoft.VisualBasic.VariantType.Short
                shtTemp = Convert.ToInt16(Value, System.Globalization.CultureInfo.InvariantCulture)
                PutInteger(Buffer, shtTemp)
            Case Microsoft.VisualBasic.VariantType.Integer
                lngTemp = Convert.ToInt32(Value, System.Globalization.CultureInfo.InvariantCulture)
                PutLong(Buffer, lngTemp)
            Case Microsoft.VisualBasic.VariantType.Single
                sngTemp = Convert.ToSingle(Value, System.Globalization.CultureInfo.InvariantCulture)
                PutSingle(Buffer, sngTemp)
            Case Microsoft.VisualBasic.VariantType.String
                strTemp = Convert.ToString(Value)
                PutString(Buffer, strTemp, blnUnicode)
            Case Else
                'if it's an array, we'll need to save the array type, number of dimensions, length of each dimension, and
                'lower bound of each dimension

                objTemp = CType(Value, System.Array)

                'We need to remove the 8192 (or check if bytes are greater than 8192)
                shtVarType = shtVT - Convert.ToInt16(8192)

                shtDimensions = Convert.ToInt16(objTemp.Rank)

                'number of Dimensions
                PutInteger(Buffer, shtDimensions)

                'If shtDimensions < 1, then there's no data to save, so we don't save that information
                If shtDimensions > 0 Then
                    'Resize these two variables to hold all information
                    ReDim lngDimensions(shtDimensions)
                    ReDim lngLBound(shtDimensions)

                    'now save dimension information
                    For lngCount = shtDimensions To 1 Step -1

                        'Size of Dimension
                        lngLBound(lngCount) = objTemp.GetLowerBound(lngCount - 1)
                        lngDimensions(lngCount) = objTemp.GetUpperBound(lngCount - 1) - lngLBound(lngCount) + 1

                        PutLong(Buffer, lngDimensions(lngCount))

                        'Offset
                        PutLong(Buffer, lngLBound(lngCount))
                    Next

                    'Now save data. To make things easier, we'll have several digits to convert branch statements
                    'This may look redundant and sloppy, but it cuts down on the number of IF..THEN.. statement,
                    'and number of comparisons we need to make
                    Select Case shtDimensions
                        Case 1

                            Select Case CType(shtVarType, VariantType)

                                Case Microsoft.VisualBasic.VariantType.Boolean
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1

                                        bolTemp = Convert.ToBoolean(objTemp.GetValue(lngCount))
                                        PutBoolean(Buffer, bolTemp)
                                    Next

                                Case Microsoft.VisualBasic.VariantType.Byte
                                    barrData = CType(Value, Byte())
                                    If lngDimensions(1) <> 0 Then
                                        Put_Buffer(Buffer, lngDimensions(1), barrData)
                                    End If
                                    barrData = Nothing


                                Case Microsoft.VisualBasic.VariantType.Decimal
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        curTemp = Convert.ToDecimal(objTemp.GetValue(lngCount), System.Globalization.CultureInfo.InvariantCulture)
                                        PutCurrency(Buffer, curTemp)
                                    Next

                                Case Microsoft.VisualBasic.VariantType.Date
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        datTemp = Convert.ToDateTime(objTemp.GetValue(lngCount), System.Globalization.CultureInfo.InvariantCulture)
                                        PutDate(Buffer, datTemp)
                                    Next
                                Case Microsoft.VisualBasic.VariantType.Double
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        dblTemp = Convert.ToDouble(objTemp.GetValue(lngCount), System.Globalization.CultureInfo.InvariantCulture)
                                        PutDouble(Buffer, dblTemp)
                                    Next

                                Case Microsoft.VisualBasic.VariantType.Short
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        shtTemp = Convert.ToInt16(objTemp.GetValue(lngCount), System.Globalization.CultureInfo.InvariantCulture)
                                        PutInteger(Buffer, shtTemp)
                                    Next

                                Case Microsoft.VisualBasic.VariantType.Integer
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        lngTemp = Convert.ToInt32(objTemp.GetValue(lngCount), System.Globalization.CultureInfo.InvariantCulture)
                                        PutLong(Buffer, lngTemp)
                                    Next

                                Case Microsoft.VisualBasic.VariantType.Single
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        sngTemp = Convert.ToSingle(objTemp.GetValue(lngCount), System.Globalization.CultureInfo.InvariantCulture)
                                        PutSingle(Buffer, sngTemp)
                                    Next


                                Case Microsoft.VisualBasic.VariantType.String
                                    For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                        strTemp = Convert.ToString(objTemp.GetValue(lngCount))
                                        PutString(Buffer, strTemp, blnUnicode)
                                    Next
                            End Select
                        Case 2
                            'make sure the array isn't completely emty. If seond array is zero, then first dimension is zero too
                            If lngDimensions(1) <> 0 AndAlso lngDimensions(2) <> 0 Then
                                Select Case CType(shtVarType, VariantType)
                                    Case Microsoft.VisualBasic.VariantType.Boolean
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                bolTemp = Convert.ToBoolean(objTemp.GetValue(lngCount, lngCount2))
                                                PutBoolean(Buffer, bolTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.Byte
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                cbyTemp = Convert.ToByte(objTemp.GetValue(lngCount, lngCount2))
                                                PutByte(Buffer, cbyTemp)
                                            Next
                                        Next


                                    Case Microsoft.VisualBasic.VariantType.Decimal
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                curTemp = Convert.ToDecimal(objTemp.GetValue(lngCount, lngCount2), System.Globalization.CultureInfo.InvariantCulture)
                                                PutCurrency(Buffer, curTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.Date
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                datTemp = Convert.ToDateTime(objTemp.GetValue(lngCount, lngCount2), System.Globalization.CultureInfo.InvariantCulture)
                                                PutDate(Buffer, datTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.Double
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                dblTemp = Convert.ToDouble(objTemp.GetValue(lngCount, lngCount2), System.Globalization.CultureInfo.InvariantCulture)
                                                PutDouble(Buffer, dblTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.Short
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                shtTemp = Convert.ToInt16(objTemp.GetValue(lngCount, lngCount2), System.Globalization.CultureInfo.InvariantCulture)
                                                PutInteger(Buffer, shtTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.Integer
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                lngTemp = Convert.ToInt32(objTemp.GetValue(lngCount, lngCount2), System.Globalization.CultureInfo.InvariantCulture)
                                                PutLong(Buffer, lngTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.Single
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                sngTemp = Convert.ToSingle(objTemp.GetValue(lngCount, lngCount2), System.Globalization.CultureInfo.InvariantCulture)
                                                PutSingle(Buffer, sngTemp)
                                            Next
                                        Next

                                    Case Microsoft.VisualBasic.VariantType.String
                                        For lngCount2 = lngLBound(2) To lngLBound(2) + lngDimensions(2) - 1
                                            For lngCount = lngLBound(1) To lngLBound(1) + lngDimensions(1) - 1
                                                strTemp = Convert.ToString(objTemp.GetValue(lngCount, lngCount2))
                                                PutString(Buffer, strTemp, blnUnicode)
                                            Next
                                        Next

                                End Select
                            End If
                    End Select
                    Erase lngDimensions
                    Erase lngLBound
                End If
        End Select

    End Sub

    Public Function IsInitialized(v() As Byte) As Boolean
        If v Is Nothing Then Return False
        Return True
    End Function

End Module
