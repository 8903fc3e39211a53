Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports BRIDATOR.Data

Friend Class SecureQueryString

  Private mlngResultID As Long
  Private mlngProgramID As Long
  Private mlngFormID As Long
  Private mstrLanguage As String
  Private mstrValidationGuid As String

  Private Shared Function GetSBPrivateKey() As Byte()
    Static aryKey() As Byte = Encoding.UTF8.GetBytes("REPLACE_WITH_SB_PRIVATE_KEY")
    Return aryKey
  End Function

  Private Shared Function GetUSBPrivateKey() As Byte()
    Static aryKey() As Byte = Encoding.UTF8.GetBytes("REPLACE_WITH_USB_PRIVATE_KEY")
    Return aryKey
  End Function

  Private Shared Function GetUrlEncryptionKey() As String
    Static strKeyPart1() As Char = "REPLACE_WITH_URL_KEY_PART".ToCharArray()
    Static strKey As String = EncryptionHelper.GetMultiPartEncryptionKey({New String(strKeyPart1)})
    Return strKey
  End Function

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
    If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
    Dim intDiff As Integer = 0
    For i As Integer = 0 To a.Length - 1
      intDiff = intDiff Or (CInt(a(i)) Xor CInt(b(i)))
    Next
    Return intDiff = 0
  End Function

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
      If Not HashesEqual(aryHash, aryNewHash) Then Throw New ArgumentException("Hash value does not match")
      strData = Encoding.UTF8.GetString(aryData)
    Catch ex As Exception
      Return ""
    End Try
    Return strData
  End Function

  Private Shared Function QueryStringEncode(ByVal value As String) As String
    Dim strTemp As String
    strTemp = TamperProofStringEncode(value, GetUrlEncryptionKey)
    ' Base64 can contain "+", "/" and "=", so the value is URL-encoded before it goes in a query
    ' string.
    Return HttpUtility.UrlEncode(strTemp)
  End Function

  Private Shared Function QueryStringDecode(ByVal value As String) As String
    Return TamperProofStringDecode(value, GetUrlEncryptionKey)
  End Function

  ''' <summary>
  ''' Language and ValidationGuid must not contain ",", or the fields after them shift when parsed.
  ''' </summary>
  Public Shared Function BuildQueryStringData(ByVal ResultID As Long, ByVal ProgramID As Long, ByVal Language As String, ByVal ValidationGuid As String) As String
    Dim sb As New StringBuilder

    ' A random first field means the same inputs give a different value each time.
    sb.Append(VELTADORUtility.rndGen.Next())         ' Random number to make this string unique
    sb.Append(",")                              ' Separator
    ' Field 1 holds the assembly version. ParseQueryStringData rejects values built by any other
    ' version.
    sb.Append(Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString) ' Version
    sb.Append(",")                              ' Separator
    sb.Append(ResultID)                         ' Result ID
    sb.Append(",")                              ' Separator
    sb.Append(ProgramID)                        ' Program ID
    sb.Append(",")                              ' Separator
    sb.Append(0)                                ' Form ID
    sb.Append(",")                              ' Separator
    sb.Append(Language)                         ' Language code
    sb.Append(",")                              ' Separator
    If Not String.IsNullOrEmpty(ValidationGuid) Then ' Validation guid
      sb.Append(ValidationGuid)                 ' Validation guid
    End If
    Return QueryStringEncode(sb.ToString)
  End Function

  Public Sub ParseQueryStringData(ByVal Data As String)
    Dim aryElements() As String

    Dim strTemp As String = QueryStringDecode(Data)
    ' A rejected value decodes to "", which splits into one element, so the version check below
    ' fails.
    aryElements = strTemp.Split(",".ToCharArray)

    'Reset all values
    mlngResultID = 0
    mlngProgramID = 0
    mlngFormID = 0
    mstrLanguage = ""
    mstrValidationGuid = ""
    ' The reset runs before this check, so a rejected value leaves 0 or "" rather than values from
    ' an earlier parse.
    If aryElements.Length > 1 AndAlso Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString.Equals(aryElements(1), StringComparison.Ordinal) Then
      'Convert values to local variables
      If aryElements.Length > 2 Then
        mlngResultID = Convert.ToInt64(aryElements(2))
      End If
      If aryElements.Length > 3 Then
        mlngProgramID = Convert.ToInt64(aryElements(3))
      End If
      If aryElements.Length > 4 Then
        mlngFormID = Convert.ToInt64(aryElements(4))
      End If
      If aryElements.Length > 5 Then
        mstrLanguage = aryElements(5)
      End If
      If aryElements.Length > 6 Then
        mstrValidationGuid = aryElements(6)
      End If
    End If
  End Sub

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

End Class
