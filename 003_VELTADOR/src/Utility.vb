' Collects module-level helpers that classify a client from its user-agent string, remap answer
' keys and responses onto a shuffled option order, clamp and round numeric values, escape text for
' XML, look up a culture, update a per-strand ability estimate, and merge pool properties into a
' test XML document. The user-agent helpers are independent substring or regex tests that treat a
' null or empty agent as no match. GetOperatingSystem is the exception: it walks the ordered
' osMatchStrings table and falls back to the browser-reported platform.
' CalculateAIRAdaptiveParameters mutates a caller-owned StrandAdaptiveData item by item, so its
' result depends on the order of the list and on the Theta and Information values the caller
' leaves in it. MergePoolIntoTestXml edits the test document in place, while BuildAdaptiveItemXml
' only pulls three columns from a row and hands them to another overload.
Imports System.Text
Imports System.Xml
Imports BRIDATOR.Data
Imports BRIDATOR.Utilities
Imports System.Reflection
Imports VELTADOR.Storage
Imports System.Diagnostics
Imports System.Web
Imports System.IO
Imports System.IO.MemoryStream
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Drawing.Imaging
Imports ITS.TagParsing
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports BRIDATOR.BrowserInformation
Imports Newtonsoft.Json.Linq
Imports ITS.Scripting

Partial Module Utility

    ' Mask for 52 bit integers that can be used for DShockwave scoring bit flags
    Public Const BitFlagOverflowMask As Long = &HFFFFFFFFFFFFFL

    Private Const OLD_ADAPTIVE_SECTIONS As Integer = 0
    Private Const OLD_ADAPTIVE_ITEMS As Integer = 1
    Private Const OLD_ADAPTIVE_STRANDS As Integer = 2
    Private Const OLD_ADAPTIVE_REPORTITEMS As Integer = 3
    Private Const OLD_ADAPTIVE_REPORTGROUPS As Integer = 4
    Private Const OLD_ADAPTIVE_REPORTGROUP_SCALES As Integer = 5
    Private Const OLD_ADAPTIVE_REPORTGROUP_SCOREINTS As Integer = 6
    Private Const OLD_ADAPTIVE_ITEMSETS As Integer = 7

    ''' <summary>
    ''' Relative to the OLD_ADAPTIVE_ values, this set has no item-set or report-item entries and
    ''' moves items from position 1 to the last position, 5.
    ''' </summary>
    Private Const ADAPTIVE_SECTIONS As Integer = 0
    Private Const ADAPTIVE_STRANDS As Integer = 1
    Private Const ADAPTIVE_REPORTGROUPS As Integer = 2
    Private Const ADAPTIVE_REPORTGROUP_SCALES As Integer = 3
    Private Const ADAPTIVE_REPORTGROUP_SCOREINTS As Integer = 4
    Private Const ADAPTIVE_ITEMS As Integer = 5

    Private Const ADAPTIVEDATA_SETS As Integer = 0
    Private Const ADAPTIVEDATA_ITEMS As Integer = 1
    Private Const ADAPTIVEDATA_REPORTGROUPS As Integer = 2
    Private Const ADAPTIVEDATA_REPORTITEMS As Integer = 3

    Public Const OBJECT_TYPE_SCOREREPORT As Short = 8
    Public Const OBJECT_TYPE_END_TEST_DISPLAY As Short = 16

    Friend Const DConstant As Decimal = 1.702D

    Friend Const NullDiscrimination As Decimal = 0.5875440658049353701527614571D

    Friend Const NullGuessProbability As Decimal = 0D

    Private lockReferences As New Hashtable(New CaseInsensitiveEqualityComparer())

#Region "osMatchStrings"

    ''' <summary>
    ''' Each Convert.ToChar call yields the control character with that code point, e.g. 9 is the
    ''' horizontal tab and 13 the carriage return; these are mutable Public fields, not constants.
    ''' </summary>
    Public NullChar As Char = Convert.ToChar(0)
    Public TabChar As Char = Convert.ToChar(9)
    Public LfChar As Char = Convert.ToChar(10)
    Public VerticalTabChar As Char = Convert.ToChar(11)
    Public FormFeedChar As Char = Convert.ToChar(12)
    Public CrChar As Char = Convert.ToChar(13)
    ''' <summary>
    ''' Initialised once from CrChar and LfChar, which are set first because they appear earlier in
    ''' the module, so it is always the two-character CR LF pair regardless of Environment.NewLine.
    ''' </summary>
    Public ReadOnly Property NewLine As String = $"{CrChar}{LfChar}"

    ''' <summary>
    ''' Column 0 is the name returned and column 1 a regular expression tested against the user
    ''' agent. Rows are tried top to bottom and the first hit wins, so narrower patterns must stay
    ''' above broader ones: an agent containing "Windows NT 6.1" matches the third row before the
    ''' bare "(Windows NT)" alternative further down could claim it.
    ''' </summary>
    Private osMatchStrings As String(,) = New String(,) {{"Windows 8.1", "(Windows NT 6.3)"},
                                                         {"Windows 8", "(Windows NT 6.2)"},
                                                         {"Windows 7", "(Windows NT 6.1)"},
                                                         {"Windows Vista", "(Windows NT 6.0)"},
                                                         {"Windows Server 2003", "(Windows NT 5.2)"},
                                                         {"Windows XP", "(Windows NT 5.1)|(Windows XP)"},
                                                         {"Windows 2000", "(Windows NT 5.0)|(Windows 2000)"},
                                                         {"Windows NT 4.0", "(Windows NT 4.0)|(WinNT4.0)|(WinNT)|(Windows NT)"},
                                                         {"Windows ME", "Windows ME"},
                                                         {"Windows 98", "(Windows 98)|(Win98)"},
                                                         {"Windows 95", "(Windows 95)|(Win95)|(Windows_95)"},
                                                         {"Windows 3.11", "Win16"},
                                                         {"Mac OS", "(Mac_PowerPC)|(Macintosh)"},
                                                         {"Open BSD", "OpenBSD"},
                                                         {"Sun OS", "SunOS"},
                                                         {"Linux", "(Linux)|(X11)"},
                                                         {"QNX", "QNX"},
                                                         {"BeOS", "BeOS"},
                                                         {"OS/2", "OS/2"},
                                                         {"Search Bot", "(nuhk)|(Googlebot)|(Yammybot)|(Openbot)|(Slurp)|(MSNBot)|(Ask Jeeves/Teoma)|(ia_archiver)"}}

#End Region

    ''' <summary>
    ''' Case-insensitive ordinal substring test for either of the two handheld tokens; a null or
    ''' empty agent returns False rather than throwing.
    ''' </summary>
    Public Function IsiOSDevice(UserAgent As String) As Boolean
        If Not String.IsNullOrEmpty(UserAgent) Then
            If UserAgent.IndexOf("iPhone", StringComparison.OrdinalIgnoreCase) >= 0 OrElse UserAgent.IndexOf("iPad", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Tokens are tested in a fixed order and the first one found is returned, so an agent carrying
    ''' both the second and fourth tokens reports the second; an empty string means none matched or
    ''' no agent was given.
    ''' </summary>
    Public Function GetMobileDevice(UserAgent As String) As String
        If Not String.IsNullOrEmpty(UserAgent) Then
            If UserAgent.IndexOf("iPhone", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "iPhone"
            If UserAgent.IndexOf("iPad", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "iPad"
            If UserAgent.IndexOf("Chromebook", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Chromebook"
            If UserAgent.IndexOf("Android", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Android"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' True when any listed handheld token appears; the first token counts only when the laptop
    ''' token is absent, so a laptop agent that also carries that OS token is not treated as mobile.
    ''' </summary>
    Public Function IsMobileDevice(UserAgent As String) As Boolean
        If Not String.IsNullOrEmpty(UserAgent) Then
            Return (UserAgent.IndexOf("Android", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso UserAgent.IndexOf("Chromebook", StringComparison.OrdinalIgnoreCase) < 0) OrElse
                   UserAgent.IndexOf("webOS", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   UserAgent.IndexOf("iPhone", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   UserAgent.IndexOf("iPad", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   UserAgent.IndexOf("iPod", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   UserAgent.IndexOf("BlackBerry", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   UserAgent.IndexOf("Windows Phone", StringComparison.OrdinalIgnoreCase) >= 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Requires the app marker token; the parenthesised test then fails only when both the OS token
    ''' and the laptop token are present, so the marker alone is enough.
    ''' </summary>
    Public Function IsITSMobile(UserAgent As String) As Boolean
        If Not String.IsNullOrEmpty(UserAgent) Then
            Return (UserAgent.IndexOf("ITSMobile", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso (UserAgent.IndexOf("Android", StringComparison.OrdinalIgnoreCase) < 0 OrElse UserAgent.IndexOf("Chromebook", StringComparison.OrdinalIgnoreCase) < 0))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps a Double onto the Decimal range: NaN becomes 0, infinities and out-of-range finite
    ''' values clamp to Decimal.MaxValue or MinValue, and anything in range goes through
    ''' Convert.ToDecimal. Example: 1E+30 exceeds CDbl(Decimal.MaxValue) and returns
    ''' Decimal.MaxValue instead of raising OverflowException.
    ''' </summary>
    Public Function ConvertDoubleToDecimal(doubleValue As Double) As Decimal
        If Double.IsNaN(doubleValue) Then
            Return 0
        ElseIf Double.IsPositiveInfinity(doubleValue) Then
            '.net and sql wih mark these as infinity or exceptions when used
            '(sql doesn't save Infinity or NaN)
            '.net decimal has max values of 79228162514264337593543950335 , -79228162514264337593543950335
            '.net double has max values of 1.7976931348623157E+308, -1.7976931348623157E+308
            Return decimal.MaxValue
        ElseIf Double.IsNegativeInfinity(doubleValue) Then
            Return decimal.MinValue
        ElseIf doubleValue < CDbl(Decimal.MinValue) Then
            'doubles can for exampl be exactly 79228162514264337593543950340 which is larger than 
            'a .net decimal can be.
            Return decimal.MinValue
        ElseIf doubleValue > CDbl(Decimal.MaxValue) Then
            'doubles can for exampl be exactly 79228162514264337593543950340 which is larger than 
            'a .net decimal can be.
            Return decimal.MaxValue
        End If

        '.net decimal has max values of 79228162514264337593543950335 , -79228162514264337593543950335
        '.net double has max values of 1.7976931348623157E+308, -1.7976931348623157E+308

        Return Convert.ToDecimal(doubleValue)


    End Function
    ''' <summary>
    ''' Only agents carrying the app marker are classified; the "like Mac OS X" token is checked
    ''' before the OS token, so an agent with both yields "iOS", and anything else returns an empty
    ''' string.
    ''' </summary>
    Public Function GetMobileType(UserAgent As String) As String
        If Not String.IsNullOrEmpty(UserAgent) AndAlso UserAgent.IndexOf("ITSMobile", StringComparison.OrdinalIgnoreCase) >= 0 Then
            If UserAgent.IndexOf("like Mac OS X", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "iOS"
            If UserAgent.IndexOf("Android", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "Android"
        End If
        Return ""
    End Function

    Public Function GetCordovaVersion(UserAgent As String) As String
        If Not String.IsNullOrEmpty(UserAgent) Then
            Dim i As Integer = UserAgent.IndexOf("Cordova/", StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then
                'eg ITSMobile Widget Cordova/3.5.0_0
                ' +8 gets up to the 3
                'look for the first space
                'Return "Cordova/3.5.0_0" between the 3 and the space before Widget
                Dim j As Integer = UserAgent.IndexOf(" ", i + 8, StringComparison.Ordinal)
                ' The offset 8 is the length of the marker including its slash, so the version
                ' begins right after it. Example: marker at index 20 and next space at 33 gives
                ' Substring(28, 5). If no space follows the version, as when it ends the agent, j
                ' is -1 and the default below is returned instead.
                If j >= 0 Then Return UserAgent.Substring(i + 8, j - i - 8)
            End If
        End If
        Return "1.8.1" 'default to the last version from before we started putting Cordova in the UserAgent
    End Function


    ''' <summary>
    ''' Starts from BrowserCaps.Platform and replaces it with the name of the first osMatchStrings
    ''' row whose pattern matches, refining the Mac OS row from the agent's version tokens. Any
    ''' exception inside the Try, such as a null UserAgent reaching Regex.IsMatch, restores the
    ''' platform value, which is also the result when no row matches.
    ''' </summary>
    Public Function GetOperatingSystem(
            UserAgent As String,
            BrowserCaps As HttpBrowserCapabilities) _
    As String
        Dim Result As String = BrowserCaps.Platform
        Dim Matches As Match = Nothing
        Dim MajorVersion As String
        Try
            Dim Index, UpperBound As Integer
            UpperBound = osMatchStrings.GetUpperBound(0)
            For Index = 0 To UpperBound
                If Regex.IsMatch(UserAgent, osMatchStrings(Index, 1)) Then
                    Result = osMatchStrings(Index, 0)
                    ' Only the Mac row gets extra parsing; every other match returns the table
                    ' name unchanged via the Exit For below.
                    If Result.Equals("Mac OS", StringComparison.Ordinal) Then
                        ' Mac's need user agent parsing because "Mac OS" is returned
                        '  on IIS systems and doesn't specify which version!
                        Dim macRegex As New Regex("(?: Mac OS X )([^ ;]+)")
                        ' Necessary to feed a "string" object to System.Text.RegularExpressions
                        '  .Match object because VB.NET coerces the UserAgent to a char
                        Matches = macRegex.Match(UserAgent)
                        If Matches.Success AndAlso
                           Matches.Groups.Count > 1 Then
                            MajorVersion = Matches.Groups(1).Value
                            ' Underscore-separated versions are normalised, e.g. a captured
                            ' "10_6_8" yields "Mac OS X 10.6.8"; the pattern needs a space on both
                            ' sides of "Mac OS X" and ends the capture at a space or semicolon.
                            Result &= " X " & MajorVersion.Replace("_", ".")
                        Else
                            ' There are four possibilities at this point:
                            '  1. Internet Explorer 5.2 for Macintosh
                            '  2. iCab browser
                            '  3. Netscape 7 (Built on Gecko, not WebKit)
                            '  4. Mac webKit-based browser (Safari, OmniWeb, OrangeSoda, etc)
                            Dim regex2 As New Regex("(?: AppleWebKit/)([^ ]+)")
                            ' Fallback when no OS version token exists: the engine build number
                            ' after the "AppleWebKit/" token is mapped to an OS release by its
                            ' leading characters.
                            Matches = regex2.Match(UserAgent)
                            If Matches.Success AndAlso
                               Matches.Groups.Count > 1 Then
                                MajorVersion = Matches.Groups(1).Value
                                ' Checked before the first-digit switch because builds starting
                                ' with 85 begin with 8, which the switch has no case for; this
                                ' branch exits immediately with its own name.
                                If MajorVersion.StartsWith("85", StringComparison.Ordinal) Then
                                    Result = "Mac OS X 10.2"
                                    Exit For
                                End If
                                If MajorVersion.Length > 0 Then
                                    ' Maps by first digit only, e.g. build "312.8" gives "3" and
                                    ' "Mac OS X 10.3.9"; a leading 0, 9, or 8 without the 85
                                    ' prefix leaves Result as plain "Mac OS".
                                    Select Case MajorVersion.Substring(0, 1)
                                        Case "1", "2"
                                            Result = "Mac OS X 10.3"
                                        Case "3"
                                            Result = "Mac OS X 10.3.9"
                                        Case "4"
                                            Result = "Mac OS X 10.4"
                                        Case "5"
                                            Result = "Mac OS X 10.5"
                                        Case "6"
                                            Result = "Mac OS X 10.6"
                                        Case "7"
                                            Result = "Mac OS X 10.7"
                                    End Select
                                End If
                            End If
                        End If
                    End If
                    ' Leaves after the first matching row whether or not the Mac refinement
                    ' succeeded.
                    Exit For
                End If
            Next
        Catch ex As Exception
            Result = BrowserCaps.Platform
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Rewrites an answer key whose groups are separated by semicolons and values by commas. Each
    ''' value becomes its 1-based position in the comma-separated randomOptionOrder, then each group
    ''' is sorted with ItemAnswerSort before rejoining. Example: key "B,D;A" with order "D,A,B"
    ''' turns the groups into "3","1" and "2" before sorting. randomOptionOrder must not be Nothing
    ''' when the key is non-empty, since it is split unconditionally.
    ''' </summary>
    Public Function ConvertKeyToRandomOptionKey(currentKey As String, randomOptionOrder As String) As String
        If Not String.IsNullOrEmpty(currentKey) Then
            Dim sb As New StringBuilder()
            Dim keyGroups As String() = currentKey.Split(";".ToCharArray())
            Dim order As String() = randomOptionOrder.Split(",".ToCharArray())
            For Each keyGroup As String In keyGroups
                If sb.Length > 0 Then sb.Append(";")
                Dim current As String() = keyGroup.Split(",".ToCharArray())
                Dim updatedGroup As String() = New String(current.Length - 1) {}
                Dim i As Integer = 0
                For Each value As String In current
                    ' Array.IndexOf is an exact, case-sensitive match; a value absent from the
                    ' order gives -1 + 1 = 0, so unknown options come out as "0" rather than
                    ' failing.
                    Dim answer As Integer = Array.IndexOf(order, value) + 1
                    updatedGroup(i) = answer.ToString()
                    i += 1
                Next
                Array.Sort(updatedGroup, New ItemAnswerSort())
                sb.Append(String.Join(",", updatedGroup))
            Next
            Return sb.ToString()
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Same mapping as ConvertKeyToRandomOptionKey for a single comma-separated response with no
    ''' semicolon groups; a semicolon inside the response stays part of a value, which then maps to
    ''' 0.
    ''' </summary>
    Public Function ConvertResponseToRandomOptionResponse(currentResponse As String, randomOptionOrder As String) As String
        If Not String.IsNullOrEmpty(currentResponse) Then
            Dim current As String() = currentResponse.Split(",".ToCharArray())
            Dim order As String() = randomOptionOrder.Split(",".ToCharArray())
            Dim updated As String() = New String(current.Length - 1) {}
            Dim i As Integer = 0
            For Each value As String In current
                Dim answer As Integer = Array.IndexOf(order, value) + 1
                updated(i) = answer.ToString()
                i += 1
            Next
            Array.Sort(updated, New ItemAnswerSort())
            Return String.Join(",", updated)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fills the two ByRef outputs from the version token after the secure-browser marker and the
    ''' word that may follow it. When there is no match, or an exception such as one from a null
    ''' UserAgent is swallowed, both keep the caller's values.
    ''' </summary>
    Public Sub SetSecureBrowserInformation(
            UserAgent As String,
            ByRef SecureBrowserVersion As String,
            ByRef SecureBrowserIdentifier As String)
        Dim Matches As Match = Nothing
        Try
            ' Group 1 runs up to a space, closing parenthesis or semicolon; after optional spaces,
            ' group 2 takes the next run of characters that are not space, semicolon or
            ' parenthesis, and may be empty.
            Dim browserRegex As New Regex("(?: SecureBrowser/)([^ );]+)[ ]*([^ ;)]*)")
            ' Necessary to feed a "string" object to System.Text.RegularExpressions
            '  .Match object because VB.NET coerces the UserAgent to a char
            Matches = browserRegex.Match(UserAgent)
            If Matches.Success AndAlso
               Matches.Groups.Count > 1 Then
                SecureBrowserVersion = Matches.Groups(1).Value
                ' Groups.Count counts the pattern's two groups plus the whole match, so with this
                ' pattern it is 3 on any success and the identifier may be set to an empty string.
                If Matches.Groups.Count > 2 Then
                    SecureBrowserIdentifier = Matches.Groups(2).Value
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <param name="alItems">Collecion of items to pull data from</param>
    ''' <param name="strandData">Strand data to store results</param>
    ''' <remarks>Assumes Theta has already been set</remarks>
    Public Sub CalculateAIRAdaptiveParameters(alItems As ArrayList, ByRef strandData As VELTADOR.StrandAdaptiveData)
        ' A Nothing list leaves strandData completely unchanged. Lambda and ItemsDelivered are
        ' reset, but Theta and Information are not, so the caller's Theta is the starting estimate
        ' and any Information already present is added to.
        If Not (alItems Is Nothing) Then
            ' Initialize strandData
            strandData.Lambda = 0
            strandData.ItemsDelivered = 0

            For Each item As VELTADOR.AdaptiveItemData In alItems
                ' A Strand of zero or less takes every item; a positive strand takes only items
                ' tagged with that strand.
                If (strandData.Strand <= 0 OrElse item.Strand = strandData.Strand) Then
                    ' Calculate Probability of successs and cum sum squares
                    Dim successProbability As Decimal = 0
                    Dim Difficulty As Decimal = 0

                    ' ConvertFromRIT decides whether item difficulties pass through RITToLogit
                    ' before the probability is computed.
                    If strandData.ConvertFromRIT Then
                        Difficulty = RITToLogit(item.Difficulty)
                    Else
                        Difficulty = item.Difficulty
                    End If

                    ' The probability is taken at Theta as it stands before this item's update,
                    ' and it feeds both the information sum and the step below.
                    successProbability = ProbabilityOfSuccess(Difficulty, strandData.Theta, "Rasch", 0D, 0D)

                    strandData.ItemsDelivered += 1
                    strandData.Information += GetInformation(successProbability, item.Discrimination, item.GuessProbability)

                    If strandData.Information <> 0 Then
                        ' One score-over-information step per item: CInt(True) is -1 in VB, so
                        ' Math.Abs turns the answer into 1 or 0. Example: a correct answer with p
                        ' = 0.6 and Information = 2.5 moves Theta up by 0.4 / 2.5 = 0.16, while an
                        ' incorrect one moves it down by 0.24. The check avoids dividing by zero
                        ' while Information is still zero.
                        strandData.Theta += (Math.Abs(CInt(item.Correct)) - successProbability) / strandData.Information
                    End If

                    ' Lambda is accumulated for any non-zero strand, including negative ones,
                    ' which also took every item above.
                    If strandData.Strand <> 0 Then
                        If item.Correct Then
                            ' Adds twice the log-likelihood ratio of the updated Theta against
                            ' ThetaCut for this response, using p for a correct answer and 1 - p
                            ' otherwise; Math.Max drops negative contributions, so Lambda never
                            ' decreases. Example: p(Theta) = 0.7 and p(ThetaCut) = 0.5 on a
                            ' correct answer add 2 ln 0.7 - 2 ln 0.5, about 0.67.
                            strandData.Lambda += Math.Max(0, (2 * Math.Log(ProbabilityOfSuccess(Difficulty, strandData.Theta, "Rasch", 0D, 0D)) - 2 * Math.Log(ProbabilityOfSuccess(Difficulty, strandData.ThetaCut, "Rasch", 0D, 0D))))
                        Else
                            strandData.Lambda += Math.Max(0, (2 * Math.Log((1 - ProbabilityOfSuccess(Difficulty, strandData.Theta, "Rasch", 0D, 0D))) - 2 * Math.Log((1 - ProbabilityOfSuccess(Difficulty, strandData.ThetaCut, "Rasch", 0D, 0D)))))
                        End If
                    End If
                End If
            Next item
        End If
    End Sub

    Public Function GetCultureInfoByThreeLetterWindowsLanguageName(ThreeLetterWindowsLanguageName As String) As CultureInfo
        'in vb11 or vb 12 we can use a swich statement with const strings, but not in vb10. 
        'we use string constants to help with translations
        ' "RUE" and "ESP" are done as const strings because they are used in Nova as well. We used 
        'a const string vs constant can't be casted to string and this would generate warnings for the user
        Const ruStr As String = "RUE"
        Const esStr As String = "ESP"
        Select Case ThreeLetterWindowsLanguageName
            Case ruStr
                ThreeLetterWindowsLanguageName = "ETI" 'estonian is wrong translation. better than english though
            Case esStr
                ThreeLetterWindowsLanguageName = "ESN"
        End Select
        ' After the two codes above are remapped, a case-sensitive ordinal scan of specific
        ' cultures returns the first whose Windows three-letter code matches. When several share a
        ' code, enumeration order decides, and an unknown or Nothing code falls back to the
        ' current thread culture.
        For Each ci As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
            If ci.ThreeLetterWindowsLanguageName.Equals(ThreeLetterWindowsLanguageName, StringComparison.Ordinal) Then
                Return ci
            End If
        Next
        Return CultureInfo.CurrentCulture
    End Function

    ''' <summary>
    ''' Looks for each group wrapped in double tildes, so entries in the list must be delimited that
    ''' way, e.g. "~~A~~B~~". The delimiters stop "AB" from matching inside "~~ABC~~". The search is
    ''' ordinal and case-sensitive, an empty list returns False, and an empty array skips the loop
    ''' because its upper bound is -1.
    ''' </summary>
    Public Function RPListContainsReportingGroup(strRPList As String, strReportingGroups As String()) As Boolean
        If Not String.IsNullOrEmpty(strRPList) Then
            Dim iReportingGroup As Integer
            For iReportingGroup = 0 To strReportingGroups.GetUpperBound(0)
                If strRPList.IndexOf("~~" + strReportingGroups(iReportingGroup) + "~~", StringComparison.Ordinal) <> -1 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lets XmlTextWriter escape the value as an attribute, then drops the first two characters and
    ''' the last one of the writer's output, leaving only the escaped value without the markup
    ''' around it.
    ''' </summary>
    Public Function EncodeXmlAttibute(stringToEncode As String) As String
        Dim sWriter As New StringWriter()
        Dim xmlWriter As New XmlTextWriter(sWriter)
        xmlWriter.WriteAttributeString("", stringToEncode)
        Dim tmp As String = sWriter.ToString().Substring(2)
        Return (tmp.Substring(0, tmp.Length - 1))
    End Function

    ''' <summary>
    ''' Escapes the value as element text rather than attribute content and returns everything the
    ''' writer produced, with no trimming.
    ''' </summary>
    Public Function EncodeXmlText(stringToEncode As String) As String
        Dim sWriter As New StringWriter()
        Dim xmlWriter As New XmlTextWriter(sWriter)
        xmlWriter.WriteString(stringToEncode)
        Return (sWriter.ToString())
    End Function

    ''' <summary>
    ''' Method 0 returns the value unchanged, 2 truncates toward zero, 3 floors, and any other value
    ''' (default 1) rounds half away from zero. Example with -2.345 and Precision 2: method 2 gives
    ''' -2.34, method 3 gives -2.35, and the default gives -2.35. Methods 2 and 3 scale by 10 ^
    ''' Precision computed as a Double, while the default converts Precision to Integer; no ByRef
    ''' argument is modified.
    ''' </summary>
    Public Function Round(ByRef Value As Decimal, Optional ByRef Precision As Decimal = 2D, Optional ByRef Method As Integer = 1) As Decimal
        Dim tmp As Decimal = Value
        Dim tmpResult As Decimal
        Select Case Method
            Case 0
                tmpResult = Value
            Case 2
                tmpResult = Math.Truncate(tmp * CType(10 ^ Precision, Decimal)) / (CType(10 ^ Precision, Decimal))
            Case 3
                tmpResult = Math.Floor(tmp * CType(10 ^ Precision, Decimal)) / (CType(10 ^ Precision, Decimal))
            Case Else
                tmpResult = Math.Round(tmp, CType(Precision, Integer), MidpointRounding.AwayFromZero)
        End Select
        Return tmpResult
    End Function

    ''' <summary>
    ''' Copies pool data into the test document in place. Each pool constant becomes a Key=Value
    ''' attribute on a new Cons element appended to the test root. Each Property of a named pool
    ''' item is written as a "Pool-"-prefixed attribute on every test Props/Item carrying the same
    ''' Name. It returns True on every completed path, so failures surface only as exceptions.
    ''' </summary>
    Private Function MergePoolIntoTestXml(
            objPoolXml As XmlDocument,
            objTestXml As XmlDocument) _
    As Boolean
        ' Process Constant properties

        Dim objConstantNodes As XmlNodeList = Nothing
        Dim objConstantNode As IEnumerator = Nothing
        Dim objItemNodes As XmlNodeList = Nothing
        Dim objItemNode As IEnumerator = Nothing
        Dim objTestItemNode As XmlElement = Nothing
        Dim objSourceElement As XmlElement = Nothing
        Dim strItemName As String = Nothing


        objConstantNodes = objPoolXml.DocumentElement.SelectNodes("Constants/Property")

        ' Count is converted to Boolean, so the Cons element is created only when at least one
        ' constant exists.
        If objConstantNodes.Count Then
            Dim objTestConstantsNode As XmlElement =
                objTestXml.CreateElement("Cons")
            objTestXml.DocumentElement.AppendChild(objTestConstantsNode)

            objConstantNode = objConstantNodes.GetEnumerator()
            While objConstantNode.MoveNext()
                objSourceElement = DirectCast(objConstantNode.Current, XmlElement)
                VELTADORUtility.SetAttributeValue(
                    objTestConstantsNode,
                    VELTADORUtility.GetAttributeValue(
                        objSourceElement,
                        "Key",
                        ""),
                    VELTADORUtility.GetAttributeValue(
                        objSourceElement,
                        "Value",
                        ""))
            End While
        End If

        ' Process Item properties
        Dim objTestItemList As XmlNodeList
        objItemNodes = objPoolXml.DocumentElement.SelectNodes("Items/Item")

        If objItemNodes.Count Then
            objItemNode = objItemNodes.GetEnumerator()
            While objItemNode.MoveNext()
                ' Despite its name, this variable holds the pool's item element; the matching test
                ' elements are found through objTestItemList below.
                objTestItemNode = DirectCast(objItemNode.Current, XmlElement)
                strItemName = VELTADORUtility.GetAttributeValue(objTestItemNode, "Name", "")

                ' Pool items with an empty Name are skipped.
                If strItemName IsNot Nothing AndAlso strItemName.Length Then
                    objTestItemList =
                        objTestXml.DocumentElement.SelectNodes(
                            "Props" &
                            "/Item" &
                            "[" &
                            "@Name='" &
                            strItemName &
                            "'" &
                            "]")

                    If objTestItemList.Count Then
                        objConstantNodes = objTestItemNode.SelectNodes("Property")

                        If objConstantNodes.Count Then
                            Dim objItemEnumerator As IEnumerator =
                                objTestItemList.GetEnumerator()

                            objConstantNode = objConstantNodes.GetEnumerator()
                            ' The enumerator over matching test items is reset for each property,
                            ' so every pool property is written to every duplicate instance of the
                            ' item, not only the first.
                            While objConstantNode.MoveNext()
                                objSourceElement = DirectCast(objConstantNode.Current, XmlElement)
                                ' Push property to all instances
                                objItemEnumerator.Reset()

                                While objItemEnumerator.MoveNext()
                                    VELTADORUtility.SetAttributeValue(
                                        DirectCast(
                                            objItemEnumerator.Current,
                                            XmlElement),
                                        "Pool-" &
                                        VELTADORUtility.GetAttributeValue(
                                            objSourceElement,
                                            "Key",
                                            ""),
                                        VELTADORUtility.GetAttributeValue(
                                            objSourceElement,
                                            "Value",
                                            ""))
                                End While
                            End While
                        End If
                    End If
                End If
            End While
        End If

        Return True
    End Function

    Private Function BuildAdaptiveItemXml(
            objTestXml As XmlDocument,
            sectionItem As DataRow,
            adaptiveData As DataSet,
            objStorage As IStorage,
            LanguageCode As String,
            xmlItemUpdate As XmlDocument) _
    As XmlDocumentFragment

        ' Pulls Name, URID and AdaptiveItemID from the row and delegates to the overload that
        ' takes them. A DBNull AdaptiveItemID makes Convert.ToInt64 throw, while DBNull text
        ' columns become empty strings.
        Dim Name As String = Convert.ToString(sectionItem("Name"))
        Dim URID As String = Convert.ToString(sectionItem("URID"))
        Dim adaptiveItemID As Long = Convert.ToInt64(sectionItem("AdaptiveItemID"))
        Dim content As XmlDocumentFragment = BuildAdaptiveItemXml(
                                                objTestXml,
                                                Name,
                                                URID,
                                                adaptiveItemID,
                                                adaptiveData,
                                                objStorage,
                                                LanguageCode,
                                                xmlItemUpdate)
        Return content
    End Function

End Module
