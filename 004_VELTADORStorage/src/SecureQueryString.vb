Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports BRIDATOR.Data

''' <summary>
''' Holds one set of values decoded from a signed, comma-separated string. The shared methods build
''' that string and the instance Parse methods fill the fields from it; a new instance holds nothing
''' until one of them runs.
''' </summary>
Public Class SecureQueryString

  ''' <summary>
  ''' Only ParseData writes these fields. Before any parse the String fields are Nothing and the
  ''' rest are 0 or False.
  ''' </summary>
  Private mlngResultID As Long
  Private mlngProgramID As Long
  Private mlngFormID As Long
  Private mstrLanguage As String
  Private mstrValidationGuid As String
  Private mstrMediaUrlOverride As String
  Private mlngTestOptions As Long
  Private mlngFlags As Long
  Private mlngCustomOptions As Long
  Private mstrErrorUrl As String
  Private mstrUIStyle As String
  Private mstrContainerVersion As String
  Private mstrHtmlStrict As String
  Private mstrMetaIE As String
  Private mblnScrambled As Boolean
  Private mlngQueryOptions As Long
  Private mblnUsesAdminPassword As Boolean
  Private mlngTestOverrides As Long
  Private mlngDeliveryModes As Long
  Private mlngTools As Long
  Private mstrExtendableQueryString As String

  Private Shared Function GetSBPrivateKey() As Byte()
    ' A Static local is initialised on the first call, and later calls return that same array
    ' instance.
    Static aryKey() As Byte = Encoding.UTF8.GetBytes("REPLACE_WITH_SB_PRIVATE_KEY")
    Return aryKey
  End Function

  Private Shared Function GetUSBPrivateKey() As Byte()
    Static aryKey() As Byte = Encoding.UTF8.GetBytes("REPLACE_WITH_USB_PRIVATE_KEY")
    Return aryKey
  End Function

  ''' <summary>
  ''' Every encode and decode in this class uses this key. A value therefore verifies only where the
  ''' key that built it matches.
  ''' </summary>
  Private Shared Function GetUrlEncryptionKey() As String
    Static strKeyPart1() As Char = "REPLACE_WITH_URL_KEY_PART".ToCharArray()
    ' The result of EncryptionHelper.GetMultiPartEncryptionKey is cached in the Static local, so
    ' the helper runs once per process rather than on each call.
    Static strKey As String = EncryptionHelper.GetMultiPartEncryptionKey({New String(strKeyPart1)})
    Return strKey
  End Function

  ''' <summary>
  ''' The payload is Base64-encoded, not encrypted. The HMAC tag makes changes detectable but does
  ''' not hide the content. The output is "data-tag", with both parts in Base64.
  ''' </summary>
  Private Shared Function TamperProofStringEncode(ByVal value As String, ByVal key As String) As String
    Dim aryData() As Byte = Encoding.UTF8.GetBytes(value)
    Using objHMAC As New HMACSHA256(Encoding.UTF8.GetBytes(key))
      ' Base64 never contains "-", so a single "-" always splits the data from its HMAC-SHA256
      ' tag.
      Return Convert.ToBase64String(aryData) & "-" & Convert.ToBase64String(objHMAC.ComputeHash(aryData))
    End Using
  End Function

  ''' <summary>
  ''' Every byte is compared even after a mismatch, so the time taken does not depend on where the
  ''' hashes first differ.
  ''' </summary>
  Private Shared Function HashesEqual(ByVal a() As Byte, ByVal b() As Byte) As Boolean
    ' A null array or a length mismatch fails at once. HMAC-SHA256 tags are 32 bytes, so a tag of
    ' any other length is rejected here.
    If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
    Dim intDiff As Integer = 0
    For i As Integer = 0 To a.Length - 1
      ' Any differing bit in any position stays set in intDiff, so one mismatched byte is enough
      ' to make the result False.
      intDiff = intDiff Or (CInt(a(i)) Xor CInt(b(i)))
    Next
    Return intDiff = 0
  End Function

  ''' <summary>
  ''' This returns "" for every kind of failure: a null value, bad Base64, a missing tag or a tag
  ''' mismatch. Callers treat "" as rejected data.
  ''' </summary>
  Private Shared Function TamperProofStringDecode(ByVal value As String, ByVal key As String) As String
    Dim strData As String = ""
    Try
      ' Only the first two parts are read. A missing tag throws, and the catch turns that into "".
      Dim aryParts() As String = value.Split("-"c)
      Dim aryData() As Byte = Convert.FromBase64String(aryParts(0))
      Dim aryHash() As Byte = Convert.FromBase64String(aryParts(1))
      Dim aryNewHash() As Byte
      Using objHMAC As New HMACSHA256(Encoding.UTF8.GetBytes(key))
        aryNewHash = objHMAC.ComputeHash(aryData)
      End Using
      ' The tag is recomputed from the decoded data with the same key and compared with the
      ' received one.
      If Not HashesEqual(aryHash, aryNewHash) Then Throw New ArgumentException("Hash value does not match")
      strData = Encoding.UTF8.GetString(aryData)
    Catch ex As Exception
      Return ""
    End Try
    Return strData
  End Function

  ''' <summary>
  ''' The result is URL-encoded. For example, "+" becomes "%2b".
  ''' </summary>
  Public Shared Function QueryStringEncode(ByVal value As String) As String
    Dim strTemp As String
    strTemp = TamperProofStringEncode(value, GetUrlEncryptionKey)
    ' Base64 can contain "+", "/" and "=", so the value is URL-encoded before it goes in a query
    ' string.
    Return HttpUtility.UrlEncode(strTemp)
  End Function

  ''' <summary>
  ''' This does not URL-decode. The caller must pass the value after URL decoding, or the Base64
  ''' parts will not parse.
  ''' </summary>
  Public Shared Function QueryStringDecode(ByVal value As String) As String
    Return TamperProofStringDecode(value, GetUrlEncryptionKey)
  End Function

  ''' <summary>
  ''' Language and ValidationGuid must not contain ",", or the fields after them shift when parsed.
  ''' </summary>
  Public Shared Function BuildQueryStringData(ByVal ResultID As Long, ByVal ProgramID As Long, ByVal Language As String, ByVal ValidationGuid As String,
                                              Optional ByVal MediaUrlOverride As String = "", Optional ByVal TestOptions As Long = 0, Optional ByVal FormID As Long = 0,
                                              Optional ByVal Flags As Long = 0, Optional ByVal CustomOptions As Long = 0, Optional ByVal ErrorUrl As String = "",
                                              Optional ByVal UIStyle As String = "", Optional ByVal ContainerVersion As String = "", Optional ByVal Html5Strict As String = "",
                                              Optional ByVal MetaIE As String = "", Optional ByVal Scrambled As Boolean = False, Optional ByVal QueryOptions As Long = 0,
                                              Optional ByVal UsesAdminPassword As Boolean = False, Optional ByVal TestOverrides As Long = 0, Optional ByVal DeliveryModes As Long = 0,
                                              Optional ByVal Tools As Long = 0, Optional ByVal ExtendableQueryString As String = "") As String
    ' The packed fields are signed and URL-encoded in one step. Only ParseQueryStringData reads
    ' the result back.
    Return QueryStringEncode(BuildData(ResultID, ProgramID, Language, ValidationGuid, MediaUrlOverride, TestOptions, FormID, Flags, CustomOptions, ErrorUrl, UIStyle,
                                       ContainerVersion, Html5Strict, MetaIE, Scrambled, QueryOptions, UsesAdminPassword, TestOverrides, DeliveryModes, Tools, ExtendableQueryString))
  End Function

  ''' <summary>
  ''' The fields after ValidationGuid are URL-encoded, so they may hold ",".
  ''' </summary>
  Private Shared Function BuildData(ByVal ResultID As Long, ByVal ProgramID As Long, ByVal Language As String, ByVal ValidationGuid As String,
                                    ByVal MediaUrlOverride As String, ByVal TestOptions As Long, ByVal FormID As Long, ByVal Flags As Long, ByVal CustomOptions As Long,
                                    ByVal ErrorUrl As String, ByVal UIStyle As String, ByVal ContainerVersion As String, ByVal Html5Strict As String, ByVal MetaIE As String,
                                    ByVal Scrambled As Boolean, ByVal QueryOptions As Long, ByVal UsesAdminPassword As Boolean, ByVal TestOverrides As Long,
                                    ByVal DeliveryModes As Long, ByVal Tools As Long, ByVal ExtendableQueryString As String) As String
    Dim sb As New StringBuilder

    ' A random first field means the same inputs give a different value each time.
    sb.Append(VELTADORUtility.rndGen.Next())         ' Random number to make this string unique
    sb.Append(",")                              ' Separator
    ' Field 1 holds the assembly version. ParseQueryStringData rejects values built by any other
    ' version.
    sb.Append(Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString) ' Version
    sb.Append(",")                              ' Separator
    ' ResultID, ProgramID and FormID are written as plain numbers. ParseData reads them from
    ' positions 2, 3 and 4 with Convert.ToInt64.
    sb.Append(ResultID)                         ' Result ID
    sb.Append(",")                              ' Separator
    sb.Append(ProgramID)                        ' Program ID
    sb.Append(",")                              ' Separator
    sb.Append(FormID)                           ' Form ID
    sb.Append(",")                              ' Separator
    ' Language is appended raw, and ParseData reads it back raw from position 5.
    sb.Append(Language)                         ' Language code
    sb.Append(",")                              ' Separator
    ' The separator before this field is always appended. An empty or null ValidationGuid leaves
    ' an empty field 6, so the later positions do not move.
    If Not String.IsNullOrEmpty(ValidationGuid) Then ' Validation guid
      sb.Append(ValidationGuid)                 ' Validation guid
    End If
    ' These 16 values fill positions 7 to 22 in this order. That order must match the aryExtra
    ' indexes in ParseData, so change both together. A null string becomes "". Booleans become
    ' "True" or "False" under the invariant culture.
    For Each value As Object In New Object() {MediaUrlOverride, TestOptions, Flags, CustomOptions, ErrorUrl, UIStyle, ContainerVersion, Html5Strict, MetaIE,
                                              Scrambled, QueryOptions, UsesAdminPassword, TestOverrides, DeliveryModes, Tools, ExtendableQueryString}
      sb.Append(",")
      sb.Append(HttpUtility.UrlEncode(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)))
    Next
    ' For example, random 42, ResultID 7, ProgramID 3, FormID 0, Language "en" and no guid start
    ' the result as "42,<version>,7,3,0,en,". Then 16 more comma-led fields follow, giving 23 in
    ' all.
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Builds tamper-proof data from the query string members of source (a CMD or anything with
  ''' the same properties) that ParseTimeBasedData accepts for the given number of hours.
  ''' </summary>
  Public Shared Function BuildTimeBasedSecurityData(ByVal source As Object, ByVal hours As Long) As String
    ' Each member is read by name at run time. A member that is absent or Nothing falls back to
    ' the default shown. Tools is taken from the member named "ConfiguredTools".
    Dim strData As String = BuildData(ReadMember(source, "ResultID", 0L), ReadMember(source, "ProgramID", 0L), ReadMember(source, "Language", ""),
                                      ReadMember(source, "ValidationGuid", ""), ReadMember(source, "MediaUrlOverride", ""), ReadMember(source, "TestOptions", 0L),
                                      ReadMember(source, "FormID", 0L), ReadMember(source, "Flags", 0L), ReadMember(source, "CustomOptions", 0L),
                                      ReadMember(source, "ErrorUrl", ""), ReadMember(source, "UIStyle", ""), ReadMember(source, "ContainerVersion", ""),
                                      ReadMember(source, "Html5Strict", ""), ReadMember(source, "MetaIE", ""), ReadMember(source, "Scrambled", False),
                                      ReadMember(source, "QueryOptions", 0L), ReadMember(source, "UsesAdminPassword", False), ReadMember(source, "TestOverrides", 0L),
                                      ReadMember(source, "DeliveryModes", 0L), ReadMember(source, "ConfiguredTools", 0L), ReadMember(source, "ExtendableQueryString", ""))
    ' The expiry is now plus hours, as UTC ticks, placed before ";". For example, hours 2 gives
    ' ticks two hours ahead, and a negative value gives data that is already expired. Unlike
    ' QueryStringEncode, this result is not URL-encoded.
    Return TamperProofStringEncode(DateTime.UtcNow.AddHours(hours).Ticks.ToString(System.Globalization.CultureInfo.InvariantCulture) & ";" & strData, GetUrlEncryptionKey)
  End Function

  Private Shared Function ReadMember(ByVal source As Object, ByVal name As String, ByVal defaultValue As Object) As Object
    Try
      ' This is a late-bound property get. A missing member, a getter that throws or a null source
      ' all land in the catch.
      Dim value As Object = CallByName(source, name, CallType.Get)
      Return If(value, defaultValue)
    Catch ex As Exception
      Return defaultValue
    End Try
  End Function

  ''' <summary>
  ''' Reads data from BuildTimeBasedSecurityData. Tampered or expired data leaves every member
  ''' at 0 or "".
  ''' </summary>
  Public Sub ParseTimeBasedData(ByVal Data As String)
    ' Rejected data decodes to "". IndexOf then gives -1, and the data is parsed as empty.
    Dim strTemp As String = TamperProofStringDecode(Data, GetUrlEncryptionKey)
    Dim intPos As Integer = strTemp.IndexOf(";"c)
    Dim lngExpires As Long = 0
    ' The first ";" always ends the tick count, because the ticks are digits and the fields after
    ' the guid are URL-encoded. Data is refused if the prefix is not a Long or if its time is
    ' already past.
    If intPos < 0 OrElse Not Long.TryParse(strTemp.Substring(0, intPos), lngExpires) OrElse lngExpires < DateTime.UtcNow.Ticks Then
      ParseData("")
    Else
      ' Only the text after the first ";" goes on, which is the same layout that BuildData
      ' produces.
      ParseData(strTemp.Substring(intPos + 1))
    End If
  End Sub

  Public Sub ParseQueryStringData(ByVal Data As String)
    ' Input that fails the signature check reaches ParseData as "", which resets every member.
    ParseData(QueryStringDecode(Data))
  End Sub

  Private Sub ParseData(ByVal strTemp As String)
    Dim aryElements() As String

    ' A rejected value decodes to "", which splits into one element, so the version check below
    ' fails.
    aryElements = strTemp.Split(",".ToCharArray)

    'Reset all values
    mlngResultID = 0
    mlngProgramID = 0
    mlngFormID = 0
    mstrLanguage = ""
    mstrValidationGuid = ""
    ' Slot i holds element i + 7. All 16 slots start as "", so fields that are absent read as ""
    ' or 0.
    Dim aryExtra(15) As String
    For i As Integer = 0 To aryExtra.Length - 1
      aryExtra(i) = ""
    Next
    ' The reset runs before this check, so a rejected value leaves 0 or "" rather than values from
    ' an earlier parse.
    If aryElements.Length > 1 AndAlso Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString.Equals(aryElements(1), StringComparison.Ordinal) Then
      'Convert values to local variables
      If aryElements.Length > 2 Then
        ' Convert.ToInt64 throws on text that is not a number, whereas ToLong returns 0. BuildData
        ' always writes digits here, and only data with a valid signature gets this far.
        mlngResultID = Convert.ToInt64(aryElements(2))
      End If
      If aryElements.Length > 3 Then
        mlngProgramID = Convert.ToInt64(aryElements(3))
      End If
      If aryElements.Length > 4 Then
        mlngFormID = Convert.ToInt64(aryElements(4))
      End If
      If aryElements.Length > 5 Then
        ' Language and ValidationGuid are kept as sent, without URL decoding, to match how
        ' BuildData writes them.
        mstrLanguage = aryElements(5)
      End If
      If aryElements.Length > 6 Then
        mstrValidationGuid = aryElements(6)
      End If
      ' The upper bound stops at the last element or at index 22, whichever comes first. With 23
      ' elements, i runs from 7 to 22 and fills all 16 slots. Any extra elements are ignored.
      For i As Integer = 7 To Math.Min(aryElements.Length - 1, 6 + aryExtra.Length)
        aryExtra(i - 7) = HttpUtility.UrlDecode(aryElements(i))
      Next
    End If
    ' These assignments sit outside the If, so rejected data sets them from the reset slots to ""
    ' or 0.
    mstrMediaUrlOverride = aryExtra(0)
    mlngTestOptions = ToLong(aryExtra(1))
    mlngFlags = ToLong(aryExtra(2))
    mlngCustomOptions = ToLong(aryExtra(3))
    mstrErrorUrl = aryExtra(4)
    mstrUIStyle = aryExtra(5)
    mstrContainerVersion = aryExtra(6)
    mstrHtmlStrict = aryExtra(7)
    mstrMetaIE = aryExtra(8)
    ' Only a case-insensitive "True" gives True. An empty or any other value gives False.
    mblnScrambled = aryExtra(9).Equals("True", StringComparison.OrdinalIgnoreCase)
    mlngQueryOptions = ToLong(aryExtra(10))
    mblnUsesAdminPassword = aryExtra(11).Equals("True", StringComparison.OrdinalIgnoreCase)
    mlngTestOverrides = ToLong(aryExtra(12))
    mlngDeliveryModes = ToLong(aryExtra(13))
    mlngTools = ToLong(aryExtra(14))
    mstrExtendableQueryString = aryExtra(15)
  End Sub

  ''' <summary>
  ''' Empty or non-integer text gives 0. The invariant culture allows a leading sign and surrounding
  ''' white space, but not thousands separators.
  ''' </summary>
  Private Shared Function ToLong(ByVal value As String) As Long
    Dim lngValue As Long = 0
    Long.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lngValue)
    Return lngValue
  End Function

  ''' <summary>
  ''' Every property returns the value from the last parse, or the field default if nothing has been
  ''' parsed.
  ''' </summary>
  Public ReadOnly Property ResultID As Long
    Get
      Return mlngResultID
    End Get
  End Property

  Public ReadOnly Property ProgramID As Long
    Get
      Return mlngProgramID
    End Get
  End Property

  Public ReadOnly Property FormID As Long
    Get
      Return mlngFormID
    End Get
  End Property

  Public ReadOnly Property Language As String
    Get
      Return mstrLanguage
    End Get
  End Property

  Public ReadOnly Property ValidationGuid As String
    Get
      Return mstrValidationGuid
    End Get
  End Property

  Public ReadOnly Property MediaUrlOverride As String
    Get
      Return mstrMediaUrlOverride
    End Get
  End Property

  Public ReadOnly Property TestOptions As Long
    Get
      Return mlngTestOptions
    End Get
  End Property

  Public ReadOnly Property Flags As Long
    Get
      Return mlngFlags
    End Get
  End Property

  Public ReadOnly Property CustomOptions As Long
    Get
      Return mlngCustomOptions
    End Get
  End Property

  Public ReadOnly Property ErrorUrl As String
    Get
      Return mstrErrorUrl
    End Get
  End Property

  Public ReadOnly Property UIStyle As String
    Get
      Return mstrUIStyle
    End Get
  End Property

  Public ReadOnly Property ContainerVersion As String
    Get
      Return mstrContainerVersion
    End Get
  End Property

  Public ReadOnly Property HtmlStrict As String
    Get
      Return mstrHtmlStrict
    End Get
  End Property

  Public ReadOnly Property MetaIE As String
    Get
      Return mstrMetaIE
    End Get
  End Property

  Public ReadOnly Property Scrambled As Boolean
    Get
      Return mblnScrambled
    End Get
  End Property

  Public ReadOnly Property QueryOptions As Long
    Get
      Return mlngQueryOptions
    End Get
  End Property

  Public ReadOnly Property UsesAdminPassword As Boolean
    Get
      Return mblnUsesAdminPassword
    End Get
  End Property

  Public ReadOnly Property TestOverrides As Long
    Get
      Return mlngTestOverrides
    End Get
  End Property

  Public ReadOnly Property DeliveryModes As Long
    Get
      Return mlngDeliveryModes
    End Get
  End Property

  Public ReadOnly Property Tools As Long
    Get
      Return mlngTools
    End Get
  End Property

  Public ReadOnly Property ExtendableQueryString As String
    Get
      Return mstrExtendableQueryString
    End Get
  End Property

End Class
