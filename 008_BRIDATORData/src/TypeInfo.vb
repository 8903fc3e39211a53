''' <summary>
''' Defines the fixed-width binary records of the BRIDATOR file formats and converts each one
''' between a ManagedBuffer and a structure. It does this by calling the BufferManagement readers
''' and writers field by field, in one fixed order per record. For the current layouts, the widths a
''' Get_ routine reads add up to its structure's ByteLength, counting a Boolean as 2 bytes, and the
''' matching Put_ routine writes the same fields in the same order, padding or truncating strings to
''' their slot widths. An optional Version of 100 (and, for resource entries, 101) selects alternate
''' layouts. Version 101 also remaps group object IDs between their stored values and a range
''' starting at 1879048192. ValidBRIDATORHeader checks a header read by Get_ITStandardHeader against
''' the expected signature, file type and version range.
''' </summary>
Public Module TypeInfo
#Region "'Type Definitions'"

    ''' <summary>
    ''' Values 13 to 16 are the unencrypted kinds named in the comment below. rtMedia and rtGraphic
    ''' share the value 2, so the two names are interchangeable in comparisons and in Select Case.
    ''' </summary>
    Public Enum EnumResourceTypes
        rtCachedString = -4
        rtPlaceholder = -3
        rtCachedMedia = -2
        rtInvalid = -1
        rtTestDefinition = 0
        rtElement = 1
        rtMedia = 2
        rtGraphic = 2
        rtAddInDefinition = 3
        rtStringResource = 4
        rtNone = 5
        rtContainer = 6
        rtResource = 7
        rtItem = 8
        restAdaptive = 9
        rtSecureMedia = 10
        rtSecureString = 11
        rtXSLTParameters = 12
        ' Unencrypted string and media resources (Storage.2.2)
        srString = 13
        srStringLong = 14
        srMedia = 15
        srResumeMedia = 16
    End Enum

    ''' <summary>
    ''' Stored in the ObjectType field of object and report headers. The version-101 ID remapping
    ''' tests for 0 in object headers and 2 in report headers, and Get_TypeObjectHeader0100 derives
    ''' 0, 1 or 2.
    ''' </summary>
    Public Enum EnumTypeObjectType
        etotGroup = 0
        etotElement = 1
        etotLinkedGroup = 2
        etotExternal = 3
    End Enum

    ''' <summary>
    ''' The numbering has gaps: 14 to 29 are unassigned, and 8888 and 9999 sit apart from the other
    ''' values.
    ''' </summary>
    Public Enum EnumMediaTypes
        emtWindowsBMP = 0
        emtJPEG = 1
        emtGIF = 2
        emtWMF = 3
        emtIcon = 4
        emtCursor = 5
        emtAVI = 6
        emtMPEG = 7
        emtMOV = 8
        emtASF = 9
        emtQTM = 10
        emtWAV = 11
        emtMP3 = 12
        emtMIDI = 13
        emtWord = 30
        emtWordTemplate = 31
        emtRTF = 32
        emtExcel = 33
        emtExcelTemplate = 34
        emtPowerPoint = 35
        emtPowerPointShow = 36
        emtPowerPointTemplate = 37
        emtAccess = 38
        emtAccessMPT = 39
        emtAccessADE = 40
        emtAccessADN = 41
        emtAccessADP = 42
        emtPDF = 43
        emtStreaming = 8888
        emtOther = 9999
    End Enum

    Public Enum EnumFormSelectionMethods
        fsmFormRandom = 0
        fsmFormSpecified = 1
        fsmFormBlocked = 2
    End Enum

    ''' <summary>
    ''' ValidBRIDATORHeader compares a header's signature, and a file-type code such as the ones
    ''' below, ordinally and case-sensitively.
    ''' </summary>
    Public Const BRIDATOR_FILE_SIGNATURE As String = "ITSFF"
    Public Const BRIDATOR_RESOURCE_FILETYPE As String = "RES"
    Public Const BRIDATOR_RESTART_FILETYPE As String = "RST"
    Public Const BRIDATOR_RESULT_FILETYPE As String = "RSU"
    ''' <summary>
    ''' ValidBRIDATORHeader requires MajorVer to equal CURRENT_MAJOR_VERSION but accepts any
    ''' MinorVer from 0 to 3, not just CURRENT_MINOR_VERSION.
    ''' </summary>
    Public Const CURRENT_MAJOR_VERSION As Integer = 1
    Public Const CURRENT_MINOR_VERSION As Integer = 2
    ''' <summary>
    ''' This is the 512-byte standard header minus the 20 bytes of fixed fields that come before
    ''' KeyValues.
    ''' </summary>
    Public Const KEY_BUFFER_SIZE As Integer = 492

    ''' <summary>
    ''' The byte widths in the field comments follow the read order of Get_ITStandardHeader and
    ''' Put_ITStandardHeader. Initialize must run before KeyValues is used, since a New structure
    ''' has KeyValues as Nothing.
    ''' </summary>
    Public Structure TypeBRIDATORStandardHeader
        Friend Signature As String    '   5 Bytes
        Friend FileType As String    '   3 Bytes
        Public MajorVer As Int16      '   2 Bytes
        Public MinorVer As Int16      '   2 Bytes = 12 Bytes
        Friend CheckSum As Integer     '   4 Bytes
        Friend NumberKeyValue As Integer     '   4 Bytes = 20
        Friend KeyValues() As Byte    ' 492 Bytes = 512 Bytes

        ''' <summary>
        ''' This size is a constant, not computed, so it must change together with the Get_ and Put_
        ''' routines if any field width changes.
        ''' </summary>
        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 512
            End Get
        End Property

        Public Sub Initialize()
            ReDim KeyValues(KEY_BUFFER_SIZE - 1)
        End Sub
    End Structure

    ''' <summary>
    ''' Stored as a 4-byte count, a 128-character container ID and a 2-byte version, which add up to
    ''' the ByteLength of 134.
    ''' </summary>
    Public Structure TypeResourceHeader
        Public NumberIndexEntries As Integer
        Public ContainerID As String
        Public Version As Int16

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 134
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' ResourceID (64), a 56-character slot, Version (8), LanguageCode (3), the type (2), the
    ''' offset (4) and the length (4) add up to 141. Reads skip the 56-character slot, so Buffer is
    ''' never filled on read.
    ''' </summary>
    Public Structure TypeResourceEntry
        Public ResourceID As String
        Public Buffer As String
        Public Version As String
        Public LanguageCode As String
        Public ResourceType As Int16
        Public Offset As Integer
        Public Length As Integer

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 141
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The 64-character ID, two 4-byte IDs and four 2-byte fields add up to 80 bytes. TestObjectID
    ''' is the field remapped for version 101.
    ''' </summary>
    Public Structure TypeReportObjectHeader
        Public ReportID As String
        Public ObjectID As Integer
        Public TestObjectID As Integer
        Public ObjectType As Int16
        Public NumberObjects As Int16
        Public NumberProperties As Int16
        Public NumberAddIns As Int16

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 80
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' 2 + 2 + 128 + 2 = 134, with the Boolean Buffer counted as 2 bytes.
    ''' </summary>
    Public Structure TypeTestDefinitionHeader
        Public NumberForms As Int16
        Public FormSelectionMethod As Int16
        Public LanguagesSupported As String
        Public Buffer As Boolean

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 134
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The current form record is 32 + 4 + 2 = 38 bytes. TypeForm0100 describes the 36-byte
    ''' version-100 record without HasReportingGroups, although Get_TypeForm still returns that
    ''' record as a TypeForm.
    ''' </summary>
    Public Structure TypeForm
        Public FormName As String
        Public Offset As Integer
        Public HasReportingGroups As Boolean

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 38
            End Get
        End Property
    End Structure

    Public Structure TypeForm0100
        Public FormName As String
        Public Offset As Integer

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 36
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The 120-character LinkID and the 2-character Buffer fill the 128 bytes that the version-100
    ''' header gives to LinkID alone, so both layouts total 136 bytes.
    ''' </summary>
    Public Structure TypeObjectHeader
        Public LinkID As String
        Public Buffer As String
        Public ObjectID As Integer
        Public ObjectType As Int16
        Public DeferLoadingLink As Boolean
        Public NumberObjects As Int16
        Public NumberProperties As Int16
        Public NumberAddIns As Int16

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 136
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Both strings are 128-character slots: 128 + 2 + 128 + 2 = 260 bytes.
    ''' </summary>
    Public Structure TypeAddInHeader
        Public LinkID As String
        Public AddInType As Int16
        Public AddInProgID As String
        Public NumberProperties As Int16

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 260
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Three count/offset/length triples of 2 + 4 + 4 bytes, plus a 4-byte data offset and a 4-byte
    ''' data length, make 38 bytes.
    ''' </summary>
    Public Structure TypeElementHeader
        Public NumGeneralProperties As Int16
        Public OffsetGeneralProperties As Integer
        Public LengthGeneralProperties As Integer
        Public NumCustomProperties As Int16
        Public OffsetCustomProperties As Integer
        Public LengthCustomProperties As Integer
        Public NumDisplayProperties As Int16
        Public OffsetDisplayProperties As Integer
        Public LengthDisplayProperties As Integer
        Public OffsetData As Integer
        Public LengthData As Integer

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 38
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' 2 + 4 + 4 + 2 + 2 + 4 + 4 = 22 bytes, with the Boolean Cache counted as 2.
    ''' </summary>
    Public Structure TypeMediaHeader
        Public MediaType As Int16
        Public Width As Integer
        Public Height As Integer
        Public Colors As Int16
        Public Cache As Boolean
        Public Offset As Integer
        Public Length As Integer

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 22
            End Get
        End Property
    End Structure

    Public Structure TypeStringHeader
        Public Offset As Integer
        Public Length As Integer

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 8
            End Get
        End Property
    End Structure

#End Region

#Region "'General Type Handling Functions'"

    ''' <summary>
    ''' IndexOf finds the first NUL character; everything from it onward is dropped and the rest is
    ''' trimmed, so "ABC  " followed by NULs becomes "ABC". With no NUL, only the blanks are
    ''' trimmed, and an empty string comes back empty.
    ''' </summary>
    Private Function TypeTrimNull(strString As String) As String
        Dim lngPosition As Integer

        'Find the first <>0 char
        lngPosition = strString.IndexOf(Convert.ToChar(0).ToString(), StringComparison.Ordinal)
        If lngPosition >= 0 Then
            'Strip off the Trailing Characters after the Terminator
            Return strString.Substring(0, lngPosition).Trim()
        Else
            'Just Trim off any leading or trailing Blanks
            Return strString.Trim()
        End If
    End Function

#End Region

#Region "'Get Type Information Functions'"

    ''' <summary>
    ''' Reads the 512-byte header in the same field order that Put_ITStandardHeader writes.
    ''' Initialize allocates KEY_BUFFER_SIZE bytes for KeyValues before Get_Buffer receives it.
    ''' Nothing is validated here; pass the result to ValidBRIDATORHeader.
    ''' </summary>
    Public Function Get_ITStandardHeader(typBuffer As ManagedBuffer) As TypeBRIDATORStandardHeader
        Dim typValue As New TypeBRIDATORStandardHeader
        typValue.Initialize()

        typValue.Signature = BufferManagement.GetFixedLengthString(typBuffer, 5, False)
        typValue.FileType = BufferManagement.GetFixedLengthString(typBuffer, 3, False)
        typValue.MajorVer = BufferManagement.GetInteger(typBuffer)
        typValue.MinorVer = BufferManagement.GetInteger(typBuffer)
        typValue.CheckSum = BufferManagement.GetLong(typBuffer)
        typValue.NumberKeyValue = BufferManagement.GetLong(typBuffer)
        BufferManagement.Get_Buffer(typBuffer, KEY_BUFFER_SIZE, typValue.KeyValues)

        Return typValue
    End Function

    Public Function Get_TypeResourceHeader(typBuffer As ManagedBuffer) As TypeResourceHeader
        Dim typValue As TypeResourceHeader

        typValue.NumberIndexEntries = BufferManagement.GetLong(typBuffer)
        typValue.ContainerID = BufferManagement.GetFixedLengthString(typBuffer, 128, False)
        typValue.Version = BufferManagement.GetInteger(typBuffer)

        Return typValue
    End Function

    Public Function Get_TypeResourceEntry(typBuffer As ManagedBuffer, Optional Version As Short = 0) As TypeResourceEntry
        Dim typValue As New TypeResourceEntry

        ' Both branches consume 128 bytes before LanguageCode, so the record is 141 bytes for
        ' every version.
        Select Case Version
            ' Versions 100 and 101 carry no version text. All 64 bytes after the ID are skipped
            ' and Version is set to "1.000".
            Case 100, 101
                typValue.ResourceID = BufferManagement.GetFixedLengthString(typBuffer, 64, False)
                BufferManagement.GetFixedLengthString(typBuffer, 64, False)
                typValue.Version = "1.000"
            Case Else
                typValue.ResourceID = BufferManagement.GetFixedLengthString(typBuffer, 64, False)
                ' The 56-character slot is read and discarded, which leaves Buffer as Nothing.
                BufferManagement.GetFixedLengthString(typBuffer, 56, False)
                typValue.Version = BufferManagement.GetFixedLengthString(typBuffer, 8, False)
        End Select

        typValue.LanguageCode = BufferManagement.GetFixedLengthString(typBuffer, 3, False)
        typValue.ResourceType = BufferManagement.GetInteger(typBuffer)
        typValue.Offset = BufferManagement.GetLong(typBuffer)
        typValue.Length = BufferManagement.GetLong(typBuffer)

        Return typValue
    End Function

    Public Function Get_TypeTestDefinitionHeader(typBuffer As ManagedBuffer) As TypeTestDefinitionHeader
        Dim typValue As TypeTestDefinitionHeader

        typValue.NumberForms = BufferManagement.GetInteger(typBuffer)
        typValue.FormSelectionMethod = BufferManagement.GetInteger(typBuffer)
        typValue.LanguagesSupported = BufferManagement.GetFixedLengthString(typBuffer, 128, False)
        typValue.Buffer = BufferManagement.GetBoolean(typBuffer)

        Return typValue
    End Function

    Public Function Get_TypeForm(typBuffer As ManagedBuffer, Optional Version As Short = 0) As TypeForm
        Dim typValue As TypeForm

        ' Only Version 100 selects the 36-byte record. Versions 0, 101 and any other value read
        ' the 38-byte record with HasReportingGroups.
        If Version = 100 Then
            Return Get_TypeForm0100(typBuffer)
        End If

        typValue.FormName = BufferManagement.GetFixedLengthString(typBuffer, 32, False)
        typValue.Offset = BufferManagement.GetLong(typBuffer)
        typValue.HasReportingGroups = BufferManagement.GetBoolean(typBuffer)

        Return typValue
    End Function

    ''' <summary>
    ''' Reads 36 bytes, which matches TypeForm0100.ByteLength rather than the 38 of the TypeForm it
    ''' returns.
    ''' </summary>
    Private Function Get_TypeForm0100(typBuffer As ManagedBuffer) As TypeForm
        Dim typValue As TypeForm

        typValue.FormName = BufferManagement.GetFixedLengthString(typBuffer, 32, False)
        typValue.Offset = BufferManagement.GetLong(typBuffer)
        typValue.HasReportingGroups = False

        Return typValue
    End Function

    Public Function Get_TypeObjectHeader(typBuffer As ManagedBuffer, Optional Version As Short = 0) As TypeObjectHeader
        Dim typValue As TypeObjectHeader

        ' Version-100 records carry no ObjectID or ObjectType, so a separate reader rebuilds them.
        If Version = 100 Then
            Return Get_TypeObjectHeader0100(typBuffer)
        End If

        typValue.LinkID = BufferManagement.GetFixedLengthString(typBuffer, 120, False)
        typValue.Buffer = BufferManagement.GetFixedLengthString(typBuffer, 2, False)
        typValue.ObjectID = BufferManagement.GetLong(typBuffer)
        typValue.ObjectType = BufferManagement.GetInteger(typBuffer)
        typValue.DeferLoadingLink = BufferManagement.GetBoolean(typBuffer)
        typValue.NumberObjects = BufferManagement.GetInteger(typBuffer)
        typValue.NumberProperties = BufferManagement.GetInteger(typBuffer)
        typValue.NumberAddIns = BufferManagement.GetInteger(typBuffer)
        ' For version 101, group IDs below 1879048192 are moved into the range starting there,
        ' after first removing a 1000000 offset if one is present. For example, 1000005 becomes 5
        ' and then 1879048197. Put_TypeObjectHeader applies the reverse for version-101 groups.
        If Version = 101 AndAlso typValue.ObjectType = 0 AndAlso typValue.ObjectID < 1879048192 Then
            If typValue.ObjectID >= 1000000 Then
                typValue.ObjectID = typValue.ObjectID - 1000000
            End If
            typValue.ObjectID = typValue.ObjectID + 1879048192
        End If
        Return typValue
    End Function

    ''' <summary>
    ''' Version only affects the ID remapping below; the layout is the same 80 bytes for every
    ''' version.
    ''' </summary>
    Public Function Get_TypeReportObjectHeader(typBuffer As ManagedBuffer, Optional Version As Short = 0) As TypeReportObjectHeader
        Dim typValue As TypeReportObjectHeader

        typValue.ReportID = BufferManagement.GetFixedLengthString(typBuffer, 64, False)
        typValue.ObjectID = BufferManagement.GetLong(typBuffer)
        typValue.TestObjectID = BufferManagement.GetLong(typBuffer)
        typValue.ObjectType = BufferManagement.GetInteger(typBuffer)
        typValue.NumberObjects = BufferManagement.GetInteger(typBuffer)
        typValue.NumberProperties = BufferManagement.GetInteger(typBuffer)
        typValue.NumberAddIns = BufferManagement.GetInteger(typBuffer)

        ' This is the same remapping as for object headers, applied to TestObjectID of type-2
        ' report objects. For example, 1000042 becomes 42 and then 1879048234.
        If Version = 101 AndAlso typValue.ObjectType = 2 AndAlso typValue.TestObjectID < 1879048192 Then
            If typValue.TestObjectID >= 1000000 Then
                typValue.TestObjectID = typValue.TestObjectID - 1000000
            End If
            typValue.TestObjectID = typValue.TestObjectID + 1879048192
        End If

        Return typValue
    End Function


    ''' <summary>
    ''' Layout of the 136-byte version-100 object header (128 + 2 + 2 + 2 + 2). It is used only as a
    ''' staging value by Get_TypeObjectHeader0100.
    ''' </summary>
    Public Structure TypeObjectHeader0100
        Public LinkID As String      ' 128 Bytes
        Public DeferLoadingLink As Boolean     '   2 Bytes
        Public NumberObjects As Int16         '   2 Bytes
        Public NumberProperties As Int16      '   2 Bytes
        Public NumberAddIns As Int16          '   2 Bytes; 136 Bytes

        Public ReadOnly Property ByteLength() As Integer
            Get
                Return 136
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Converts the version-100 record into a TypeObjectHeader. ObjectID is set to 0 and Buffer is
    ''' left as Nothing, because the version-100 record has neither.
    ''' </summary>
    Private Function Get_TypeObjectHeader0100(typBuffer As ManagedBuffer) As TypeObjectHeader
        Dim udtTempHeader As TypeObjectHeader0100
        Dim udtValue As New TypeObjectHeader

        udtTempHeader.LinkID = BufferManagement.GetFixedLengthString(typBuffer, 128, False)
        udtTempHeader.DeferLoadingLink = BufferManagement.GetBoolean(typBuffer)
        udtTempHeader.NumberObjects = BufferManagement.GetInteger(typBuffer)
        udtTempHeader.NumberProperties = BufferManagement.GetInteger(typBuffer)
        udtTempHeader.NumberAddIns = BufferManagement.GetInteger(typBuffer)

        ' Only this path strips a NUL terminator from LinkID; the current-layout reader does not
        ' call TypeTrimNull.
        udtValue.LinkID = TypeTrimNull(udtTempHeader.LinkID)
        udtValue.DeferLoadingLink = udtTempHeader.DeferLoadingLink
        udtValue.ObjectID = 0
        udtValue.NumberAddIns = udtTempHeader.NumberAddIns
        udtValue.NumberProperties = udtTempHeader.NumberProperties
        udtValue.NumberObjects = udtTempHeader.NumberObjects
        ' ObjectType is inferred: a non-blank LinkID means a linked group, otherwise any child
        ' objects make it a group, and no child objects make it an element. For example, an empty
        ' LinkID with NumberObjects 3 gives etotGroup (0).
        If Not udtValue.LinkID.Trim().Length() = 0 Then
            udtValue.ObjectType = Convert.ToInt16(EnumTypeObjectType.etotLinkedGroup)
        Else
            If udtValue.NumberObjects > 0 Then
                udtValue.ObjectType = Convert.ToInt16(EnumTypeObjectType.etotGroup)
            Else
                udtValue.ObjectType = Convert.ToInt16(EnumTypeObjectType.etotElement)
            End If
        End If

        Return udtValue
    End Function

    Public Function Get_TypeAddInHeader(typBuffer As ManagedBuffer) As TypeAddInHeader
        Dim typValue As TypeAddInHeader

        typValue.LinkID = BufferManagement.GetFixedLengthString(typBuffer, 128, False)
        typValue.AddInType = BufferManagement.GetInteger(typBuffer)
        typValue.AddInProgID = BufferManagement.GetFixedLengthString(typBuffer, 128, False)
        typValue.NumberProperties = BufferManagement.GetInteger(typBuffer)

        Return typValue
    End Function

    Public Function Get_TypeElementHeader(typBuffer As ManagedBuffer) As TypeElementHeader
        Dim typValue As TypeElementHeader

        typValue.NumGeneralProperties = BufferManagement.GetInteger(typBuffer)
        typValue.OffsetGeneralProperties = BufferManagement.GetLong(typBuffer)
        typValue.LengthGeneralProperties = BufferManagement.GetLong(typBuffer)

        typValue.NumCustomProperties = BufferManagement.GetInteger(typBuffer)
        typValue.OffsetCustomProperties = BufferManagement.GetLong(typBuffer)
        typValue.LengthCustomProperties = BufferManagement.GetLong(typBuffer)

        typValue.NumDisplayProperties = BufferManagement.GetInteger(typBuffer)
        typValue.OffsetDisplayProperties = BufferManagement.GetLong(typBuffer)
        typValue.LengthDisplayProperties = BufferManagement.GetLong(typBuffer)

        typValue.OffsetData = BufferManagement.GetLong(typBuffer)
        typValue.LengthData = BufferManagement.GetLong(typBuffer)

        Return typValue
    End Function

    Public Function Get_TypeMediaHeader(typBuffer As ManagedBuffer) As TypeMediaHeader
        Dim typValue As TypeMediaHeader

        typValue.MediaType = BufferManagement.GetInteger(typBuffer)
        typValue.Width = BufferManagement.GetLong(typBuffer)
        typValue.Height = BufferManagement.GetLong(typBuffer)
        typValue.Colors = BufferManagement.GetInteger(typBuffer)
        typValue.Cache = BufferManagement.GetBoolean(typBuffer)
        typValue.Offset = BufferManagement.GetLong(typBuffer)
        typValue.Length = BufferManagement.GetLong(typBuffer)

        Return typValue
    End Function

    Public Function Get_TypeStringHeader(typBuffer As ManagedBuffer) As TypeStringHeader
        Dim typValue As TypeStringHeader

        typValue.Offset = BufferManagement.GetLong(typBuffer)
        typValue.Length = BufferManagement.GetLong(typBuffer)

        Return typValue
    End Function

    ''' <summary>
    ''' Reads lngStringLength bytes and decodes them as UTF-16 at two bytes per character, so a
    ''' length of 10 gives a 5-character string.
    ''' </summary>
    Public Function Get_StringFromByte(typBuffer As ManagedBuffer, lngStringLength As Integer) As String
        Dim bytTemp() As Byte = New Byte() {}
        BufferManagement.Get_Buffer(typBuffer, lngStringLength, bytTemp)
        Get_StringFromByte = System.Text.Encoding.Unicode.GetString(bytTemp)
        bytTemp = Nothing
    End Function

#End Region

#Region "'Put Type Information Functions'"

    ''' <summary>
    ''' PadRight followed by Substring forces each string to exactly its slot width by padding with
    ''' spaces or truncating; for example, a FileType of "RS" is written as "RS " and "RESX" as
    ''' "RES". A Nothing string raises a NullReferenceException at this point.
    ''' </summary>
    Public Sub Put_ITStandardHeader(typBuffer As ManagedBuffer, udt As TypeBRIDATORStandardHeader)
        BufferManagement.PutFixedLengthString(typBuffer, udt.Signature.PadRight(5).Substring(0, 5), False)
        BufferManagement.PutFixedLengthString(typBuffer, udt.FileType.PadRight(3).Substring(0, 3), False)
        BufferManagement.PutInteger(typBuffer, udt.MajorVer)
        BufferManagement.PutInteger(typBuffer, udt.MinorVer)
        BufferManagement.PutLong(typBuffer, udt.CheckSum)
        BufferManagement.PutLong(typBuffer, udt.NumberKeyValue)
        BufferManagement.Put_Buffer(typBuffer, KEY_BUFFER_SIZE, udt.KeyValues)
    End Sub

    Public Sub Put_TypeResourceHeader(typBuffer As ManagedBuffer, udt As TypeResourceHeader)
        With udt
            BufferManagement.PutLong(typBuffer, .NumberIndexEntries)
            ' A ContainerID over 128 characters is cut to 128 and a shorter one is space-padded,
            ' matching the 128-character read in Get_TypeResourceHeader.
            BufferManagement.PutFixedLengthString(typBuffer, .ContainerID.PadRight(128).Substring(0, 128), False)
            BufferManagement.PutInteger(typBuffer, .Version)
        End With
    End Sub

    ''' <summary>
    ''' Always writes the current 141-byte layout, so an entry read as version 100 or 101 is written
    ''' back with "1.000" in the 8-character Version slot.
    ''' </summary>
    Public Sub Put_TypeResourceEntry(typBuffer As ManagedBuffer, udt As TypeResourceEntry)
        With udt
            BufferManagement.PutFixedLengthString(typBuffer, .ResourceID.PadRight(64).Substring(0, 64), False)
            ' Buffer falls back to an empty string because Get_TypeResourceEntry never sets it, so
            ' it is Nothing after a read.
            BufferManagement.PutFixedLengthString(typBuffer, If(.Buffer, String.Empty).PadRight(56).Substring(0, 56), False)
            BufferManagement.PutFixedLengthString(typBuffer, .Version.PadRight(8).Substring(0, 8), False)
            BufferManagement.PutFixedLengthString(typBuffer, .LanguageCode.PadRight(3).Substring(0, 3), False)
            BufferManagement.PutInteger(typBuffer, .ResourceType)
            BufferManagement.PutLong(typBuffer, .Offset)
            BufferManagement.PutLong(typBuffer, .Length)
        End With
    End Sub

    Public Sub Put_TypeTestDefinitionHeader(typBuffer As ManagedBuffer, udt As TypeTestDefinitionHeader)
        With udt
            BufferManagement.PutInteger(typBuffer, .NumberForms)
            BufferManagement.PutInteger(typBuffer, .FormSelectionMethod)
            BufferManagement.PutFixedLengthString(typBuffer, .LanguagesSupported.PadRight(128).Substring(0, 128), False)
            BufferManagement.PutBoolean(typBuffer, .Buffer)
        End With
    End Sub

    ''' <summary>
    ''' Always writes the 38-byte form record, including HasReportingGroups, whichever layout the
    ''' form was read from.
    ''' </summary>
    Public Sub Put_TypeForm(typBuffer As ManagedBuffer, udt As TypeForm)
        With udt
            BufferManagement.PutFixedLengthString(typBuffer, .FormName.PadRight(32).Substring(0, 32), False)
            BufferManagement.PutLong(typBuffer, .Offset)
            BufferManagement.PutBoolean(typBuffer, .HasReportingGroups)
        End With
    End Sub

    Public Sub Put_TypeObjectHeader(typBuffer As ManagedBuffer, udt As TypeObjectHeader, Optional intVersion As Short = 0)
        With udt
            ' udt is a structure passed ByVal, so this reverse remapping changes only the local
            ' copy. For example, 1879048197 is written as 1000005, and the caller's ObjectID is
            ' left untouched.
            If intVersion = 101 AndAlso .ObjectType = TypeInfo.EnumTypeObjectType.etotGroup Then
                .ObjectID = .ObjectID - 1879048192
                .ObjectID = .ObjectID + 1000000
            End If

            BufferManagement.PutFixedLengthString(typBuffer, .LinkID.PadRight(120).Substring(0, 120), False)
            BufferManagement.PutFixedLengthString(typBuffer, .Buffer.PadRight(2).Substring(0, 2), False)
            BufferManagement.PutLong(typBuffer, .ObjectID)
            BufferManagement.PutInteger(typBuffer, .ObjectType)
            BufferManagement.PutBoolean(typBuffer, .DeferLoadingLink)
            BufferManagement.PutInteger(typBuffer, .NumberObjects)
            BufferManagement.PutInteger(typBuffer, .NumberProperties)
            BufferManagement.PutInteger(typBuffer, .NumberAddIns)
        End With
    End Sub

    Public Sub Put_TypeReportObjectHeader(typBuffer As ManagedBuffer, udt As TypeReportObjectHeader, Optional intVersion As Short = 0)
        With udt
            ' This reverses the TestObjectID remapping in Get_TypeReportObjectHeader and is keyed
            ' on etotLinkedGroup, whose value 2 is the type tested there. As above, only the ByVal
            ' copy changes.
            If intVersion = 101 AndAlso .ObjectType = TypeInfo.EnumTypeObjectType.etotLinkedGroup Then
                .TestObjectID = .TestObjectID - 1879048192
                .TestObjectID = .TestObjectID + 1000000
            End If

            BufferManagement.PutFixedLengthString(typBuffer, .ReportID.PadRight(64).Substring(0, 64), False)
            BufferManagement.PutLong(typBuffer, .ObjectID)
            BufferManagement.PutLong(typBuffer, .TestObjectID)
            BufferManagement.PutInteger(typBuffer, .ObjectType)
            BufferManagement.PutInteger(typBuffer, .NumberObjects)
            BufferManagement.PutInteger(typBuffer, .NumberProperties)
            BufferManagement.PutInteger(typBuffer, .NumberAddIns)
        End With
    End Sub

    Public Sub Put_TypeAddInHeader(typBuffer As ManagedBuffer, udt As TypeAddInHeader)
        With udt
            BufferManagement.PutFixedLengthString(typBuffer, .LinkID.PadRight(128).Substring(0, 128), False)
            BufferManagement.PutInteger(typBuffer, .AddInType)
            BufferManagement.PutFixedLengthString(typBuffer, .AddInProgID.PadRight(128).Substring(0, 128), False)
            BufferManagement.PutInteger(typBuffer, .NumberProperties)
        End With
    End Sub

    ''' <summary>
    ''' The write order must stay the same as in Get_TypeElementHeader: each property group's count,
    ''' offset and length, then the data offset and length.
    ''' </summary>
    Public Sub Put_TypeElementHeader(typBuffer As ManagedBuffer, udt As TypeElementHeader)
        With udt
            BufferManagement.PutInteger(typBuffer, .NumGeneralProperties)
            BufferManagement.PutLong(typBuffer, .OffsetGeneralProperties)
            BufferManagement.PutLong(typBuffer, .LengthGeneralProperties)

            BufferManagement.PutInteger(typBuffer, .NumCustomProperties)
            BufferManagement.PutLong(typBuffer, .OffsetCustomProperties)
            BufferManagement.PutLong(typBuffer, .LengthCustomProperties)

            BufferManagement.PutInteger(typBuffer, .NumDisplayProperties)
            BufferManagement.PutLong(typBuffer, .OffsetDisplayProperties)
            BufferManagement.PutLong(typBuffer, .LengthDisplayProperties)

            BufferManagement.PutLong(typBuffer, .OffsetData)
            BufferManagement.PutLong(typBuffer, .LengthData)
        End With
    End Sub

    Public Sub Put_TypeMediaHeader(typBuffer As ManagedBuffer, udt As TypeMediaHeader)
        With udt
            BufferManagement.PutInteger(typBuffer, .MediaType)
            BufferManagement.PutLong(typBuffer, .Width)
            BufferManagement.PutLong(typBuffer, .Height)
            BufferManagement.PutInteger(typBuffer, .Colors)
            BufferManagement.PutBoolean(typBuffer, .Cache)
            BufferManagement.PutLong(typBuffer, .Offset)
            BufferManagement.PutLong(typBuffer, .Length)
        End With
    End Sub

    Public Sub Put_TypeStringHeader(typBuffer As ManagedBuffer, udt As TypeStringHeader)
        With udt
            BufferManagement.PutLong(typBuffer, .Offset)
            BufferManagement.PutLong(typBuffer, .Length)
        End With
    End Sub

#End Region

#Region "'Validation Functions'"

    ''' <summary>
    ''' Signature and FileType must match exactly (ordinal, case-sensitive, no trimming), MajorVer
    ''' must be 1, and MinorVer must be 0 to 3. For example, "ITSFF" with "RES" at version 1.2
    ''' passes, while 1.4 or 2.0 fails. CheckSum and KeyValues are not examined.
    ''' </summary>
    Public Function ValidBRIDATORHeader(udt As TypeBRIDATORStandardHeader, FileType As String) As Boolean
        With udt
            If (String.Compare(.Signature, BRIDATOR_FILE_SIGNATURE, StringComparison.Ordinal) = 0) AndAlso (String.Compare(.FileType, FileType, StringComparison.Ordinal) = 0) AndAlso (.MajorVer = CURRENT_MAJOR_VERSION) AndAlso (.MinorVer >= 0) AndAlso (.MinorVer <= 3) Then
                Return True
            End If
        End With

        Return False
    End Function

#End Region

End Module
