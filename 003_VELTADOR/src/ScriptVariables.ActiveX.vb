' Exposes test, result and reporting data to page scripts through a COM-visible object, in builds
' that leave ITSAPP undefined. Most members read or write two shared XmlDocuments, the result XML
' and the test XML, held in Friend fields alongside the hierarchy objects the scripts navigate.
' Classification XML, diagnostics, dynamic breaks, the secured query string and item statistics
' are each built on first use and then cached on the instance. Several accessors hand back one
' shared object after setting its key or index, and most failures are logged as warnings and
' rethrown wrapped in a new exception.
#If Not ITSAPP Then

Imports System.Text
Imports System.Math
Imports System.Xml
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Web
Imports System.Runtime.InteropServices

Imports VELTADOR.Storage
Imports BRIDATOR.BrowserInformation
Imports ITS.Scripting

''' <summary>
''' ClassInterfaceType.None generates no class interface, so COM clients reach these members only
''' through late binding (IDispatch). That is how the script engine calls them.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class ScriptVariables

  'In VELTADOR subassembly, these parts of the ScriptVariables class are those parts
  'referenced by the JavaScript scripting language. Since they use a friendly
  'names, the JScript environment needs to understand that when the case of
  '_JS_reference_ varies from the case of the actual names, unless they are distinct
  '(ignoring case) then no great trouble would be encountered. However since JScript
  'is case-sensitive even if the javascript doesn't know it. They may realize things
  'are broken if the script doesn't run correctly!

  Private Class DiagnosticStringData
    ''' <summary>
    ''' Code read from the test's DiagnosticString entry; 0 marks the bucket for errors that matched
    ''' no code.
    ''' </summary>
    Public DiagnosticCode As Integer
    Public DiagnosticString As String
    ' Percent value as an integer (i.e., 50% equals 50, not .5)
    Public DiagnosticPercent As Double
    ''' <summary>
    ''' Number of incorrect result items counted under this code; for the first bucket, the
    ''' incorrect total left over after the coded matches.
    ''' </summary>
    Public Count As Integer
  End Class


  ''' <summary>
  ''' Held weakly so this object does not keep the navigator alive. NavigatorObject reads Target
  ''' each time, and once the navigator has been collected, every member that uses it gets Nothing.
  ''' </summary>
  Friend WeakNavigator As WeakReference
#Region "Member Variables"

  ''' <summary>
  ''' Filled lazily by SetupClassificationXml on the first classification lookup, then reused for
  ''' the rest of this instance's life.
  ''' </summary>
  Private mobjClassificationXml As XmlDocument = Nothing

  Friend ProgramID As Long
  Friend FormID As Long
  Friend ResultID As Long

#End Region ' Member Variables

#Region "Imported Functions"

#Region "Hierarchy Methods"

  ''' <summary>
  ''' Several of these, such as the item, section, essay and report objects, are single shared
  ''' instances. Accessors like Item(...) or Section(...) retarget them by setting Key or Index, so
  ''' a reference a script kept from an earlier call now points at the new key.
  ''' </summary>
  Friend mobjTest As TestObject
  Friend mobjItem As ItemObject
  Friend mobjCohort As CohortObject
  Friend mobjCourse As CourseObject
  Friend mobjEvent As EventObject
  Friend mobjCenter As CenterObject
  Friend mobjReport As ReportObject
  Friend mobjScoring As Report
  Friend mobjSection As SectionObject
  Friend mobjRoot As RootObject
  Friend mobjScenario As ScenarioObject
  Friend mobjCandidate As CandidateObject
  Friend mobjCurrentGroup As DeliveryObject
  Friend mobjStorage As IStorage
  Friend mobjEssay As EssayObject
  Friend mobjOrderProduct As OrderProductObject
  Friend mobjCurrentReport As ReportObject
  Friend mobjEssayReport As EssayReportObject
  Friend mobjExternalReport As ExternalReportObject
  Friend mobjDynamicBreakSection As DynamicBreakSectionObject

  'Result information ( from ResultObject )
  Friend mobjResultXml As XmlDocument
  ''' <summary>
  ''' Test definition XML, read by Constants, Properties (as a fallback), DynamicBreaks and the
  ''' diagnostics set-up. Its root is queried as both "Result/..." and DocumentElement-relative
  ''' paths.
  ''' </summary>
  Friend mobjTestXml As XmlDocument
  Friend mstrLanguage As String
  Friend mstrErrorLogMachineName As String = "."
  Friend mstrRestrictedConnection As String = ""
  Friend resultItemElement As XmlElement
  ' JSON data dictionary for a particular item
  Private itemStatsJson As Dictionary(Of String, String) = Nothing
  ''' <summary>
  ''' Name of the item whose statistics sit in itemStatsJson. ItemStats downloads again only when a
  ''' different name is asked for.
  ''' </summary>
  Private lastItemStatsName As String = String.Empty

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Loads once, keyed by the navigator's test URID, program and language; later changes to those
  ''' navigator values do not reload the cached document.
  ''' </summary>
  Private Sub SetupClassificationXml()
    If mobjClassificationXml Is Nothing Then
      mobjClassificationXml = GetClassificationsXml(mobjStorage, NavigatorObject.TestURID, NavigatorObject.ProgramID, NavigatorObject.Language)
    End If
  End Sub

  ''' <summary>
  ''' Converts a JScript array by late binding: it reads its "length" property, then each element
  ''' through a property named by its index ("0", "1", ...). This is how the script engine exposes
  ''' array members.
  ''' </summary>
  Public Function JSArrayToStringArray(ByVal jsArray As Object) As String()

    Dim arrayLength As Integer = jsArray.GetType().InvokeMember("length", Reflection.BindingFlags.GetProperty, Nothing, jsArray, New Object() {})
    ' An empty script array gives length 0, so this declares a zero-length array (upper bound -1)
    ' and the loop below does not run.
    Dim vbArray(arrayLength - 1) As String

    For i As Integer = 0 To arrayLength - 1
      vbArray(i) = jsArray.GetType().InvokeMember(i.ToString(), Reflection.BindingFlags.GetProperty, Nothing, jsArray, New Object() {})
    Next

    Return vbArray

  End Function

  Public Function JSArrayToDoubleArray(ByVal jsArray As Object) As Double()

    Dim arrayLength As Integer = jsArray.GetType().InvokeMember("length", Reflection.BindingFlags.GetProperty, Nothing, jsArray, New Object() {})
    Dim vbArray(arrayLength - 1) As Double

    For i As Integer = 0 To arrayLength - 1
      vbArray(i) = Convert.ToDouble(jsArray.GetType().InvokeMember(i.ToString(), Reflection.BindingFlags.GetProperty, Nothing, jsArray, New Object() {}))
    Next

    Return vbArray

  End Function

  ''' <summary>
  ''' Returns the Description attribute of the named Classification element, or "" when no element
  ''' matches. The name is concatenated straight into the XPath predicate.
  ''' </summary>
  Public Function GetClassificationDescription(ByVal ClassificationName As String) As String

    SetupClassificationXml()

    Dim objElement As XmlElement = CType(mobjClassificationXml.DocumentElement.SelectSingleNode("Classification[@Name='" & ClassificationName & "']"), XmlElement)

    If Not objElement Is Nothing Then
      Return GetAttributeValue(objElement, "Description")
    End If

    Return ""
  End Function

  Public Function GetListItemDescription(ByVal ClassificationName As String, ByVal IndexCode As String) As String

    SetupClassificationXml()

    ' Goes two levels deep: the named Classification, then its ListItem whose Code equals
    ' IndexCode. Either level missing yields "".
    Dim objElement As XmlElement = CType(mobjClassificationXml.DocumentElement.SelectSingleNode("Classification[@Name='" & ClassificationName & "']/ListItem[@Code='" & IndexCode & "']"), XmlElement)

    If Not objElement Is Nothing Then
      Return GetAttributeValue(objElement, "Description")
    End If

    Return ""
  End Function

  ''' <summary>
  ''' Resolves the weakly held navigator on every call, with no null check, so callers assume it is
  ''' still alive.
  ''' </summary>
  Private ReadOnly Property NavigatorObject() As Navigator
    Get
      Return CType(WeakNavigator.Target, Navigator)
    End Get
  End Property


  ''' <summary>
  ''' Escape and Unescape pass through to Utility; the HTML and URL helpers below pass through to
  ''' System.Web.HttpUtility, so scripts get the same encoding as server code.
  ''' </summary>
  Public Function Escape(ByVal toEscape As String) As String
    Return Utility.Escape(toEscape)
  End Function

  Public Function Unescape(ByVal toUnescape As String) As String
    Return Utility.Unescape(toUnescape)
  End Function

  Public Function HtmlEncode(ByVal toEncode As String) As String
    Return HttpUtility.HtmlEncode(toEncode)
  End Function

  Public Function HtmlAttributeEncode(ByVal toEncode As String) As String
    Return HttpUtility.HtmlAttributeEncode(toEncode)
  End Function


  Public Function HtmlDecode(ByVal toDecode As String) As String
    Return HttpUtility.HtmlDecode(toDecode)
  End Function

  Public Function UrlEncode(ByVal toEncode As String) As String
    Return HttpUtility.UrlEncode(toEncode)
  End Function

  Public Function UrlDecode(ByVal toDecode As String) As String
    Return HttpUtility.UrlDecode(toDecode)
  End Function

  Public Function UrlPathEncode(ByVal toEncode As String) As String
    Return HttpUtility.UrlPathEncode(toEncode)

  End Function

#End Region ' Hierarchy Methods


#Region "Diagnostic Methods"

  ''' <summary>
  ''' Named StringBuilders created by StartString and looked up by name in this VB Collection. It
  ''' stays Nothing until the first StartString.
  ''' </summary>
  Private mcolStringBuilders As Collection
  ''' <summary>
  ''' One-based list of DiagnosticStringData. Entry 1 is always the "No error response given"
  ''' bucket, and entries 2 onward are the codes that matched at least one incorrect item.
  ''' </summary>
  Private mcolDiagnostics As Collection
  ''' <summary>
  ''' Builds the diagnostic table once per instance. Every Diagnostic* property calls this first, so
  ''' the table reflects the result XML as it was at the first such call.
  ''' </summary>
  Private Sub InitializeDiagnostics()

    Try
      If Not mblnDiagnosticsInitialized Then
        mcolDiagnostics = New Collection


        Dim objDiagnostic As DiagnosticStringData
        ' Total incorrect count taken from the reporting group keyed "!!!" in the scoring object.
        ' It is the denominator against which the coded matches are subtracted below.
        Dim lngTotalIncorrect As Integer = mobjScoring.ReportingGroup("!!!").TotalIncorrect
        Dim qlngMeasureErrorCount As Integer
        Dim qlngDiagnosticCount As Integer
        ' Diagnostic definitions come from the root group, the one without a Parent attribute, of
        ' the test XML. This is a ';'-separated list whose code entries have the form "code|text".
        Dim QstrDiagnosticString As String =
          GetAttributeValue(CType(mobjTestXml.SelectSingleNode("Result/Props/Group[not(@Parent)]"), XmlElement), "DiagnosticString")
        Dim qstrDiagnostics() As String
        Dim qstrProperty() As String


        ' Entry 1 is added before anything else so the code-0 bucket always exists, even when the
        ' count of incorrect answers is zero.
        objDiagnostic = New DiagnosticStringData()
        objDiagnostic.DiagnosticCode = 0
        objDiagnostic.DiagnosticString = "No error response given"
        mcolDiagnostics.Add(objDiagnostic)

        ' Both an incorrect total and a definition string are needed to split errors by code;
        ' otherwise the else branch puts every incorrect answer in entry 1.
        If lngTotalIncorrect <> 0 AndAlso QstrDiagnosticString.Length <> 0 Then
          Dim lngIndex As Integer
          qstrDiagnostics = QstrDiagnosticString.Split(";".ToCharArray)
          qlngMeasureErrorCount = 0

          ' Only segments 2 through the second-to-last are read as codes. For example,
          ' "a;b;10|X;20|Y;" splits into five parts (upper bound 4), so only parts 2 and 3, "10|X"
          ' and "20|Y", are examined.
          For lngIndex = 2 To qstrDiagnostics.GetUpperBound(0) - 1
            qstrProperty = qstrDiagnostics(lngIndex).Split("|".ToCharArray)
            ' Counts result items that are not marked correct (no Correct attribute, or
            ' Correct='0') and whose DiagnosticCode equals this code with non-printing characters
            ' trimmed.
            qlngDiagnosticCount = mobjResultXml.SelectNodes(
              "Result/Props/Item[(not(@Correct) or @Correct='0') and @DiagnosticCode='" & TrimNonPrintChar(qstrProperty(0)) & "']"
              ).Count
            ' The Integer count is used as a Boolean here, so any non-zero count adds an entry.
            ' Codes with no matches are left out of the table entirely.
            If qlngDiagnosticCount Then
              qlngMeasureErrorCount += qlngDiagnosticCount
              objDiagnostic = New DiagnosticStringData()
              objDiagnostic.DiagnosticCode = Convert.ToInt32(TrimNonPrintChar(qstrProperty(0)))
              objDiagnostic.DiagnosticString = qstrProperty(1)
              objDiagnostic.DiagnosticPercent = 0
              objDiagnostic.Count = qlngDiagnosticCount
              mcolDiagnostics.Add(objDiagnostic)
            End If
          Next

          qstrProperty = qstrDiagnostics(1).Split("|".ToCharArray)


          ' The first bucket gets whatever incorrect answers the codes did not explain. With 10
          ' incorrect and codes matching 2 and 1 items, its Count becomes 10 - 3 = 7 and its
          ' percent stays 0.
          objDiagnostic = CType(mcolDiagnostics(1), DiagnosticStringData)

          objDiagnostic.Count = lngTotalIncorrect - qlngMeasureErrorCount
          objDiagnostic.DiagnosticPercent = 0

          If qlngMeasureErrorCount Then
            For lngIndex = 2 To mcolDiagnostics.Count
              objDiagnostic = CType(mcolDiagnostics(lngIndex), DiagnosticStringData)
              ' Each coded entry's share of the coded errors is rounded to two decimals and then
              ' scaled. With counts 2 and 1 out of 3, this gives 0.67 → 67 and 0.33 → 33. When
              ' nothing matched, the loop is skipped and no coded entries exist.
              objDiagnostic.DiagnosticPercent =
                     Utility.Round(Convert.ToDecimal(objDiagnostic.Count) / Convert.ToDecimal(qlngMeasureErrorCount), 2) * 100

            Next
          End If
        Else
          ' If there is no info at all for diagnostics scoring, assign all of the error points to the no-info case
          objDiagnostic = CType(mcolDiagnostics(1), DiagnosticStringData)

          ' With no breakdown possible, the code-0 bucket holds the whole incorrect total at 100
          ' percent, and the table has just that one entry.
          objDiagnostic.Count = lngTotalIncorrect
          objDiagnostic.DiagnosticPercent = 100
        End If

        ' Set only after the table is complete. A failure part-way leaves the flag False, so the
        ' next call starts over with a fresh collection.
        mblnDiagnosticsInitialized = True

      End If

    Catch e As Exception
      ' Logged as a scripting warning, then rethrown wrapped so the script sees an error rather
      ' than a half-built table.
      LogException("InitializeDiagnostics", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")
      Throw New Exception("Initializeiagnostics", e)
    End Try

  End Sub
  Private mblnDiagnosticsInitialized As Boolean

#End Region

#End Region
#Region " Properties "


  ' Allows external clients in this assembly to access the mstrRestrictedConnection string.
  Public ReadOnly Property RestrictedConnection As String
    Get
      Return mstrRestrictedConnection
    End Get
  End Property

  Public ReadOnly Property [CurrentGroup]() As DeliveryObject
    Get
      Return mobjCurrentGroup
    End Get
  End Property

  ''' <summary>
  ''' Returns the current item's answer date as a short date in the result's language, or the raw
  ''' attribute text when it cannot be parsed, or "" when there is no current item or no date.
  ''' </summary>
  Public ReadOnly Property [DateAnswered]() As String
    Get
      Dim date_answered As String = ""

      If Me.resultItemElement IsNot Nothing Then
        date_answered = GetAttributeValue(GetResultElement(resultItemElement, Me.mobjResultXml), "dateans")

        If Not String.IsNullOrEmpty(date_answered) Then

          ' UTCO is an offset in minutes added to the UTC time. For a time shortly after midnight
          ' UTC, an offset of -300 moves it back five hours, so the short date shown can fall on
          ' the previous day.
          Dim nMinutesToUtc As Integer = Convert.ToInt32(GetAttributeValue(Me.mobjResultXml.DocumentElement, "UTCO", "0"))
          Dim culture As CultureInfo = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(
            GetAttributeValue(Me.mobjResultXml.DocumentElement, "Language", "ENU"))

          Dim dateValue As DateTime = DateTime.MinValue
          ' Parsed with the invariant culture and treated as UTC, so the stored text is read the
          ' same way whatever the server's culture is. Only the output uses the language culture,
          ' defaulting to "ENU".
          If DateTime.TryParse(date_answered, CultureInfo.InvariantCulture,
                               DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dateValue) Then
            dateValue = dateValue.AddMinutes(nMinutesToUtc)
            date_answered = dateValue.ToString("d", culture)
          End If
        End If
      End If

      Return date_answered
    End Get
  End Property

  Public ReadOnly Property [CurrentReport]() As ReportObject
    Get
      Return mobjCurrentReport
    End Get

  End Property
  Public ReadOnly Property [LanguageCode]() As String
    Get
      Return mstrLanguage
    End Get
  End Property

  ''' <summary>
  ''' For an Integer, Value &lt;&gt; Nothing means Value &lt;&gt; 0, so setting index 0 leaves the
  ''' current report unchanged. Any other value replaces it with a fresh ReportByIndex object.
  ''' </summary>
  Friend WriteOnly Property [CurrentReportIndex]() As Integer
    Set(ByVal Value As Integer)
      If Value <> Nothing Then
        mobjCurrentReport = ReportByIndex(Value)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Default property, so scripts can write Constants("Name"). It reads the attribute with that
  ''' name from the test XML's Cons element.
  ''' </summary>
  Public ReadOnly Default Property [Constants](ByVal strConstantName As String) As String
    Get
      Return GetAttributeValue(CType(mobjTestXml.DocumentElement.SelectSingleNode("Cons"), XmlElement), strConstantName)
    End Get
  End Property
  ''' <summary>
  ''' Options, Overrides, Modes and Tools return the raw navigator numbers; the same-named string
  ''' properties below return them as text.
  ''' </summary>
  Public ReadOnly Property [Options]() As Long
    Get
      Return NavigatorObject.TestOptions
    End Get
  End Property
  Public ReadOnly Property [Overrides]() As Long
    Get
      Return NavigatorObject.TestOverrides
    End Get
  End Property
  Public ReadOnly Property [Modes]() As Long
    Get
      Return NavigatorObject.DeliveryModes
    End Get
  End Property
  Public ReadOnly Property [Tools]() As Long
    Get
      Return NavigatorObject.ConfiguredTools
    End Get
  End Property


  ''' <summary>
  ''' Returns the same text as TestOptions; both format NavigatorObject.TestOptions.
  ''' </summary>
  Public ReadOnly Property [ExtendedTestOptions]() As String
    Get
      Return NavigatorObject.TestOptions.ToString()
    End Get
  End Property

  Public ReadOnly Property [TestOptions]() As String
    Get
      Return NavigatorObject.TestOptions.ToString()
    End Get
  End Property
  Public ReadOnly Property [TestOverrides]() As String
    Get
      Return NavigatorObject.TestOverrides.ToString()
    End Get
  End Property

  Public ReadOnly Property [Flags]() As String
    Get
      Return NavigatorObject.Flags.ToString()
    End Get
  End Property

  Public ReadOnly Property [ConfigurableTools]() As String
    Get
      Return NavigatorObject.ConfigurableTools.ToString()
    End Get
  End Property

  Public ReadOnly Property [EnabledTools]() As String
    Get
      Return NavigatorObject.EnabledTools.ToString()
    End Get
  End Property

  ''' <summary>
  ''' Reads an attribute from the root of the result XML and returns String.Empty rather than
  ''' Nothing when the attribute is absent.
  ''' </summary>
  Public ReadOnly Property [ResultAttribute](ByVal attributeName As String) As String
    Get
      Dim attr As XmlAttribute = mobjResultXml.DocumentElement.GetAttributeNode(attributeName)
      If attr IsNot Nothing Then
        Return attr.Value
      Else
        Return String.Empty
      End If
    End Get
  End Property

  ''' <summary>
  ''' The getter looks in the result's Props first and falls back to the test's Props, returning
  ''' Nothing if neither has the attribute. A value present in the result, even an empty one, hides
  ''' the test's value.
  ''' </summary>
  Public Property [Properties](ByVal propertyName As String) As String
    Get
      Dim value As String = Nothing

      Dim objElement As XmlElement = CType(mobjResultXml.SelectSingleNode("Result/Props"), XmlElement)
      If Not objElement Is Nothing Then
        Dim objAttribute As XmlAttribute = objElement.GetAttributeNode(propertyName)
        If Not objAttribute Is Nothing Then
          value = objAttribute.Value
        End If
      End If

      If value Is Nothing Then
        objElement = CType(mobjTestXml.SelectSingleNode("Result/Props"), XmlElement)
        If Not objElement Is Nothing Then
          Dim objAttribute As XmlAttribute = objElement.GetAttributeNode(propertyName)
          If Not objAttribute Is Nothing Then
            value = objAttribute.Value
          End If
        End If
      End If

      Return value
    End Get
    Set(ByVal Value As String)
      ' Writes only to the result XML's Props element (under the document root). Later reads then
      ' find the new value before any test default.
      SetAttributeValue(CType(mobjResultXml.DocumentElement.SelectSingleNode("Props"), XmlElement),
        propertyName, Value)
    End Set

  End Property

  ''' <summary>
  ''' Always at least 1 once initialisation succeeds, because the "No error response given" entry is
  ''' always present.
  ''' </summary>
  Public ReadOnly Property [TotalDiagnostics]() As Integer
    Get
      Try
        InitializeDiagnostics()
        Return mcolDiagnostics.Count
      Catch e As Exception
        LogException("TotalDiagnostics", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("TotalDiagnostics", e)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Indexes are one-based to match the VB Collection. Any index outside 1..TotalDiagnostics
  ''' returns 0 instead of throwing.
  ''' </summary>
  Public ReadOnly Property [DiagnosticCount](ByVal Index As Integer) As Integer
    Get
      Try
        InitializeDiagnostics()
        If Index > 0 AndAlso Index <= mcolDiagnostics.Count Then
          Return CType(mcolDiagnostics.Item(Index), DiagnosticStringData).Count
        End If

        Return 0
      Catch e As Exception
        LogException("DiagnosticCount", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("DiagnosticCount", e)
      End Try
    End Get
  End Property

  Public ReadOnly Property [DiagnosticString](ByVal Index As Integer) As String
    Get
      Try
        InitializeDiagnostics()
        If Index > 0 AndAlso Index <= mcolDiagnostics.Count Then
          Return CType(mcolDiagnostics.Item(Index), DiagnosticStringData).DiagnosticString
        End If

        Return ""
      Catch e As Exception
        LogException("DiagnosticString", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("DiagnosticString", e)
      End Try
    End Get
  End Property

  Public ReadOnly Property [DiagnosticCode](ByVal Index As Integer) As Integer
    Get
      Try
        InitializeDiagnostics()

        If Index > 0 AndAlso Index <= mcolDiagnostics.Count Then
          Return CType(mcolDiagnostics.Item(Index), DiagnosticStringData).DiagnosticCode
        Else
          Return 0
        End If
      Catch e As Exception
        LogException("DiagnosticCode", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("DiagnosticCode", e)
      End Try
    End Get
  End Property
  Public ReadOnly Property [DiagnosticPercent](ByVal Index As Integer) As Double
    Get
      Try
        InitializeDiagnostics()
        If Index > 0 AndAlso Index <= mcolDiagnostics.Count Then

          Return CType(mcolDiagnostics.Item(Index), DiagnosticStringData).DiagnosticPercent
        Else
          Return 0.0
        End If
      Catch e As Exception
        LogException("DiagnosticPercent", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("DiagnosticPercent", e)
      End Try
    End Get
  End Property

  Private mcolDynamicBreaks As Collection = Nothing

  ''' <summary>
  ''' Navigator ValidationGuid that mstrQueryStringData was built for; a change of guid forces a
  ''' rebuild.
  ''' </summary>
  Private mstrValidationGuid As String = String.Empty
  Private mstrQueryStringData As String = String.Empty

  ''' <summary>
  ''' Returns the QueryString which is shared between the URL strings used for the retrieval of assets as well
  ''' as internal Item data.
  ''' </summary>
  ''' <returns>The secured querystring content.</returns>
  Private Function GetQueryStringData() As String
    Dim objNavigator As Navigator = Me.NavigatorObject
    ' Rebuilds the secured data string when nothing is cached yet or the navigator's
    ' ValidationGuid has changed since the last build. Otherwise the cached string is reused for
    ' every asset and item URL.
    If mstrQueryStringData Is Nothing OrElse mstrQueryStringData.Length = 0 OrElse
       Not objNavigator.ValidationGuid.Equals(mstrValidationGuid, StringComparison.Ordinal) Then
      mstrQueryStringData = SecureQueryString.BuildQueryStringData(
          objNavigator.ResultID,
          objNavigator.ProgramID,
          objNavigator.Language,
          objNavigator.ValidationGuid,
          objNavigator.MediaUrlOverride,
          objNavigator.TestOptions,
          objNavigator.FormID,
          objNavigator.Flags,
          objNavigator.CustomOptions,
          objNavigator.ErrorUrl,
          objNavigator.UIStyle,
          objNavigator.ContainerVersion,
          objNavigator.Html5Strict,
          objNavigator.MetaIE,
          objNavigator.Scrambled,
          objNavigator.QueryOptions,
          objNavigator.UsesAdminPassword,
          objNavigator.TestOverrides,
          objNavigator.DeliveryModes,
          objNavigator.ConfiguredTools,
          objNavigator.ExtendableQueryString
          )
    End If
    Return mstrQueryStringData
  End Function

  ''' <summary>
  ''' (Mostly) internal method that generically obtains the URL of a test design resource.
  ''' </summary>
  ''' <param name="strCommand">Command descriptor indicating the type of resource being referenced. MEDIA|LINKED|etc.</param>
  ''' <param name="strURID">The URID of the referenced resource.</param>
  Public Function [GetCommandURL](ByVal strCommand As String, ByVal strURID As String) As String

    Try
      ' Commands are matched in upper case, so "media" and "Media" both take the MEDIA branch, and
      ' the upper-cased form is what goes into the cmd= parameter.
      strCommand = strCommand.ToUpperInvariant()

      If strURID.StartsWith("its://", StringComparison.Ordinal) AndAlso strURID.Length > 6 Then
        strURID = strURID.Substring(6)
      End If

      Select Case strCommand

        Case "MEDIA"
          Dim catalog As String = Nothing
          Dim category As String = Nothing
          Dim id As String = ""
          ' Splits the URID into catalog, category and id. Only catalog and category are used:
          ' catalog selects the storage media URL, and the URL-encoded category is appended to the
          ' end of it.
          VELTADORUtility.SplitURID(strURID, catalog, category, id)
          Return mobjStorage.GetMediaUrl(mstrLanguage,
                                         GetQueryStringData(),
                                         catalog, NavigatorObject.FormID,
                                         GetAttributeValue(mobjTestXml.DocumentElement, "Version", ""),
                                         GetConditionalHtmlCacheKeys(NavigatorObject.TestOptions, NavigatorObject.UIStyle, NavigatorObject.UserAgent, NavigatorObject.QueryOptions, NavigatorObject.TestOverrides, NavigatorObject.DeliveryModes, NavigatorObject.ConfiguredTools)) + HttpUtility.UrlEncode(category)

        Case Else
          ' Every command other than MEDIA is served through veltador.aspx with the shared secured data
          ' string.
          Return "veltador.aspx" & "?cmd=" & strCommand & "&data=" & GetQueryStringData() & "&language=" & mstrLanguage & "&urid=" & strURID

      End Select

    Catch e As Exception
      ' Any failure, including a null command or URID, is logged and rethrown wrapped as
      ' "GetCommandURL".
      LogException("GetCommandURL", e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("GetCommandURL", e)
    End Try
  End Function

  ''' <summary>
  ''' The (Dynamic) Breaks interface allows the test design to explicitly refer to and display each of the
  ''' dynamic breaks, typically at menus. This interface serves as the building blocks of the larger Dynamic
  ''' Section (formerly Pseudo) Breaks functionality.
  ''' </summary>
  Public ReadOnly Property [DynamicBreaks]() As Collection
    Get
      ' Built once per instance and then returned as is, so changes to the result XML after the
      ' first read, such as a new current item or visits, are not reflected.
      If mcolDynamicBreaks Is Nothing Then
        Dim blnNonRESectionStrategy As Boolean = False
        Dim blnComplete As Boolean = GetAttributeValue(Me.mobjResultXml.DocumentElement, "Complete", "0").Equals("1", StringComparison.Ordinal)
        mcolDynamicBreaks = New Collection

        ' First we look for regular break groups.
        Dim nodelist As XmlNodeList = Me.mobjTestXml.DocumentElement.SelectNodes("Props/*[@DBS=1 or @DB=1]")
        ' Falls back to top-level Group elements with OT=2 only when the test defines no DBS or DB
        ' break nodes at all; the two strategies are never mixed.
        If nodelist.Count = 0 Then
          ' In the non-Reading Enhanced use case there will be no break groups, we need to find
          ' Sections instead. These need to be at the immediate child level of the assessment, not
          ' nested more deeply.
          nodelist = Me.mobjTestXml.DocumentElement.SelectNodes("Props/Group[@OT=2]")
          blnNonRESectionStrategy = True
        End If
        ' Each test node is paired with its counterpart in the result XML. Visit state, MaxTime
        ' and the current position are all read from the result side.
        For Each objGroup As XmlElement In nodelist
          Dim resultGroupElement As XmlElement = GetResultElement(objGroup, mobjResultXml)
          Dim condition As Boolean = True

          If blnNonRESectionStrategy Then
            ' Under the fallback strategy, a section becomes a break only if it holds at least one
            ' sequenced OT=4 item that is neither tutorial nor survey (Tut and Svy absent or 0).
            ' Sections without one are skipped.
            condition = CountChildElementsMatchingQuery(resultGroupElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0)]") > 0
          End If

          If condition Then
            Dim objDynamicBreakSection As New DynamicBreak
            ' The label is Description, falling back to Name, then to "".
            objDynamicBreakSection.Description = GetAttributeValue(objGroup, "Description", GetAttributeValue(objGroup, "Name", ""))
            objDynamicBreakSection.MaxTime = Convert.ToInt32(GetAttributeValue(resultGroupElement, "MaxTime", "0"))

            ' Crucially, was this section "Visited". This status generally applies to a traditional dynamic breaks,
            ' the section becomes "Visited" if the current item is within the section OR if there are items visited beyond the break.
            ' In the non-RE strategy, each section behaves much more like a regular item, it is "Visited" if the user has visited
            ' that item.  If there are no other items visited after the break, we need to _not_ mark it visited.
            Dim strCurPath As String = Me.mobjResultXml.DocumentElement.GetAttribute("Cur")
            ' The result root's Cur attribute holds an XPath to the current element. An empty
            ' value leaves objResultCur as Nothing and takes the no-current-position branch below.
            Dim objResultCur As XmlElement = Nothing
            If Not String.IsNullOrEmpty(strCurPath) Then
              objResultCur = CType(Me.mobjResultXml.SelectSingleNode(strCurPath), XmlElement)
            End If
            ' Group breaks count their sequenced OT=4 items, while any other element is treated as
            ' a single break item with zero items.
            If resultGroupElement.Name.Equals("Group", StringComparison.Ordinal) Then
              objDynamicBreakSection.NumberOfItems = CountChildElementsMatchingQuery(resultGroupElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq]")
              If objResultCur IsNot Nothing Then

                ' A group counts as visited when the test is complete, or when the candidate is
                ' outside it (the current element is neither the group nor one of its items,
                ' matched by Key) and at least one of its items has Visits > 0.
                objDynamicBreakSection.WasVisited = (blnComplete) OrElse
                ((Not objResultCur Is resultGroupElement) AndAlso
                 (GetFirstChildElementsMatchingQuery(resultGroupElement, "Result/Props/Item[@Parent='%parent%' and @Key=""" & GetAttributeValue(objResultCur, "Key", "") & """]") Is Nothing) AndAlso
                 (GetFirstChildElementsMatchingQuery(resultGroupElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and @Visits > 0]") IsNot Nothing)
                )

                ' In the section when the current element is the group itself or one of its child
                ' items with the same Key.
                objDynamicBreakSection.InSection = (objResultCur Is resultGroupElement) OrElse
                (Not (GetFirstChildElementsMatchingQuery(resultGroupElement, "Result/Props/Item[@Parent='%parent%' and @Key=""" & GetAttributeValue(objResultCur, "Key", "") & """]") Is Nothing))
              Else
                ' Without a current position, visited depends only on completion or any child item
                ' having Visits > 0.
                objDynamicBreakSection.WasVisited = blnComplete OrElse
                                                     GetFirstChildElementsMatchingQuery(resultGroupElement, "Result/Props/Item[@Parent='%parent%' and @OT=4 and @Seq and @Visits > 0]") IsNot Nothing
                objDynamicBreakSection.InSection = False
              End If

              objDynamicBreakSection.IsBreakItem = False
            Else
              objDynamicBreakSection.NumberOfItems = 0
              ' A break item counts as visited when the test is complete, when it is the current
              ' element, or when its own Visits attribute is positive.
              objDynamicBreakSection.WasVisited = (blnComplete OrElse objResultCur Is resultGroupElement) OrElse
                                                   Convert.ToInt32(GetAttributeValue(resultGroupElement, "Visits", "0")) > 0
              objDynamicBreakSection.IsBreakItem = True
            End If
            mcolDynamicBreaks.Add(objDynamicBreakSection)
          End If
        Next

      End If

      Return mcolDynamicBreaks
    End Get
  End Property

  ''' <summary>
  ''' Registers a new empty builder under strName. Starting a name that already exists makes
  ''' Collection.Add throw, which is logged and rethrown.
  ''' </summary>
  Public Sub [StartString](ByVal strName As String)
    Try
      If mcolStringBuilders Is Nothing Then
        mcolStringBuilders = New Collection
      End If

      mcolStringBuilders.Add(New StringBuilder(), strName)

    Catch e As Exception

      LogException("StartString (" & strName & ")",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("StartString", e)
    End Try
  End Sub

  ''' <summary>
  ''' AppendString, ReplaceString, GetString and EndString all look the builder up by name. An
  ''' unknown name, or any call before the first StartString, fails, and the error is logged and
  ''' rethrown.
  ''' </summary>
  Public Sub [AppendString](ByVal strName As String, ByVal strAppend As String)
    Try
      CType(mcolStringBuilders.Item(strName), StringBuilder).Append(strAppend)

    Catch e As Exception

      LogException("AppendString (" & strName & "," & strAppend & ")",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("AppendString", e)
    End Try
  End Sub

  Public Sub [ReplaceString](ByVal strName As String, ByVal strOldValue As String, ByVal strNewValue As String)
    Try
      Dim objStr As StringBuilder = CType(mcolStringBuilders.Item(strName), StringBuilder)
      objStr.Replace(strOldValue, strNewValue)

    Catch e As Exception

      LogException("ReplaceString (" & strName & "," & strOldValue & "," & strNewValue & ")",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("ReplaceString", e)
    End Try
  End Sub

  Public Function [GetString](ByVal strName As String) As String
    Try
      Return CType(mcolStringBuilders.Item(strName), StringBuilder).ToString

    Catch e As Exception

      LogException("GetString (" & strName & ")",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("GetString", e)
    End Try
  End Function

  ''' <summary>
  ''' Removes the builder so the name can be started again; its text is lost unless GetString was
  ''' called first.
  ''' </summary>
  Public Sub [EndString](ByVal strName As String)
    Try
      mcolStringBuilders.Remove(strName)

    Catch e As Exception

      LogException("EndString (" & strName & ")",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("EndString", e)
    End Try
  End Sub

  Public Function QueryString(ByVal URID As String) As String
    Try
      If URID.StartsWith("its://", StringComparison.OrdinalIgnoreCase) AndAlso URID.Length > 6 Then
        URID = URID.Substring(6)
      End If
      Return mobjStorage.GetString(URID, mstrLanguage)
    Catch e As Exception

      LogException("QueryString (" & URID & ")",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("QueryString", e)

    End Try
  End Function

#Region "Item Methods"

  Private Sub SetupItem()


  End Sub


#End Region

#Region "FACETS Methods"

  ''' <summary>
  ''' Creates a new FACETS.FACETSWrapper with the given endpoint and credentials on every call. The
  ''' three-letter LanguageCode is converted to a browser language code before scoring.
  ''' </summary>
  Public Function ScoreFACETS(ByVal EndPointUri As String, ByVal ClientId As String, ByVal Password As String,
                               ByVal programCandidateId As String, ByVal testCode As String, ByVal responseString As String) As String
    Dim wrapper = New FACETS.FACETSWrapper(EndPointUri, ClientId, Password)
    Dim browserLanguage As String = PublicUtility.ConvertThreeLetterLanguageToBrowserLanguage(LanguageCode)
    Return wrapper.CalculateStaticScore(testCode, browserLanguage, programCandidateId, responseString)
  End Function

#End Region

#Region "Script Helper Functions"

  ''' <summary>
  ''' Both values are evaluated by the script before the call, so this chooses between results; it
  ''' does not skip evaluating either one.
  ''' </summary>
  Public Function InLineIf(ByVal Expression As Boolean, ByVal TrueReturnValue As Object,
                           ByVal FalseReturnValue As Object) As Object
    Try
      If (Expression) Then
        Return TrueReturnValue
      Else
        Return FalseReturnValue
      End If
    Catch e As Exception
      LogException("InLineIf ()",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")
      Throw New Exception("InLineIf", e)
    End Try
  End Function

  ''' <summary>
  ''' All four Cast* helpers do the same CType to TestObject. An incompatible object raises an
  ''' InvalidCastException, which is logged and rethrown under the helper's name.
  ''' </summary>
  Public Function CastDeliveryGroup(ByRef varObject As Object) As TestObject
    Try
      Return CType(varObject, TestObject)
    Catch e As Exception

      LogException("CastDeliveryGroup ()",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")
      Throw New Exception("CastDeliveryGroup", e)
    End Try
  End Function

  Public Function CastDeliveryElement(ByRef varObject As Object) As TestObject

    Try
      Return CType(varObject, TestObject)
    Catch e As Exception

      LogException("CastDeliveryElement ()",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("CastDeliveryElement", e)
    End Try
  End Function

  Public Function CastDeliveryDefinitionGroup(ByRef varObject As Object) As TestObject
    Try
      Return CType(varObject, TestObject)
    Catch e As Exception
      LogException("CastDeliveryDefinitionGroup ()",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")
      Throw New Exception("CastDeliveryDefinitionGroup", e)
    End Try
  End Function

  Public Function CastDeliveryDefinitionElement(ByRef varObject As Object) As TestObject

    Try
      Return CType(varObject, TestObject)
    Catch e As Exception

      LogException("CastDeliveryDefinitionElement ()",
                   e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

      Throw New Exception("CastDeliveryDefinitionElement", e)
    End Try
  End Function
#End Region


  Public ReadOnly Property Candidate As CandidateObject
    Get
      Return mobjCandidate
    End Get
  End Property

  Public ReadOnly Property Cohort As CohortObject
    Get
      Return mobjCohort
    End Get
  End Property

  Public ReadOnly Property Course As CourseObject
    Get
      Return mobjCourse
    End Get
  End Property

  Public ReadOnly Property Root As RootObject
    Get
      Return mobjRoot
    End Get
  End Property

  Public ReadOnly Property TestEvent As EventObject
    Get
      Return mobjEvent
    End Get
  End Property

#Region "Section Methods"

  ''' <summary>
  ''' Retargets the shared section object, so an earlier reference returned by Section or
  ''' SectionByIndex now reflects this index.
  ''' </summary>
  Public ReadOnly Property [SectionByIndex](ByVal Index As Integer) As SectionObject
    Get
      Try
        mobjSection.Index = Index
        Return mobjSection
      Catch e As Exception

        LogException("SectionByIndex (" & Index.ToString & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("SectionByIndex", e)
      End Try
    End Get

  End Property

  Public ReadOnly Property [SectionByOriginalIndex](ByVal Index As Integer) As SectionObject
    Get
      Try
        ' The original (authored) index is first mapped to the current section index through the
        ' scoring object. The shared section object is then retargeted as in SectionByIndex.
        mobjSection.Index = mobjScoring.GetSectionIndexByOriginalIndex(Index)
        Return mobjSection
      Catch e As Exception

        LogException("SectionByIndex (" & Index.ToString & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("SectionByIndex", e)
      End Try
    End Get

  End Property

#End Region

#Region "Help Methods"

  Friend mstrHelpContentURID As String = ""

  Public ReadOnly Property [HelpContentURID]() As String
    Get
      Return mstrHelpContentURID
    End Get
  End Property

#End Region
#Region "Scenario Methods"

  Public ReadOnly Property Scenario As ScenarioObject
    Get
      Try
        Return mobjScenario
      Catch e As Exception

        LogException("Scenario",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("Scenario", e)
      End Try
    End Get

  End Property

#End Region

#Region "Essay Methods"

  ''' <summary>
  ''' Sets ItemID on the one shared essay object and returns it; there is no error wrapping here.
  ''' </summary>
  Public ReadOnly Property [Essay](ByVal ItemID As String) As EssayObject
    Get

      mobjEssay.ItemID = ItemID
      Return mobjEssay
    End Get
  End Property

#End Region

  Public ReadOnly Property [ExternalCenterID]() As String
    Get
      Return GetAttributeValue(mobjResultXml.DocumentElement, "ECID")
    End Get
  End Property

  Public ReadOnly Property [ExternalRegistrationID]() As String
    Get
      Return GetAttributeValue(mobjResultXml.DocumentElement, "ERID")
    End Get
  End Property

  ''' <summary>
  ''' Bitwise test of two flag sets: 6 And 4 = 4 gives True, 6 And 1 = 0 gives False.
  ''' </summary>
  Public Function [AndValue](ByVal longOption1 As Int64, ByVal longOption2 As Int64) As Boolean

    Return (longOption1 And longOption2) <> 0

  End Function

  Public ReadOnly Property OrderProduct As OrderProductObject
    Get
      Return mobjOrderProduct
    End Get
  End Property

#Region "ItemStats Methods"

  ''' Method to get ItemStats JSON from endpoint, deserialize into a Dictionary, and obtain the value for the given key
  Public ReadOnly Property ItemStats(ByVal ItemName As String, ByVal Key As String) As String
    Get

      Dim ItemStatsVal As String = String.Empty

      ' Fall back to the current item's name if none is given.
      If String.IsNullOrEmpty(ItemName) Then
        ' With no ItemName given, the current result item's Name attribute is used.
        ItemName = GetAttributeValue(resultItemElement, "Name")
      End If

      If (Not String.IsNullOrEmpty(ItemName)) Then

        ' Retrieve ItemStats JSON if first retrieval or ItemName is new.
        If itemStatsJson Is Nothing OrElse Not lastItemStatsName.Equals(ItemName) Then

          Dim jsonString As String = "{}"
          Dim isurl As String = GetAttributeValue(mobjResultXml.DocumentElement, "ISURL", "")
          ' The name is recorded, and the old dictionary dropped, before the download. If the
          ' download or parse throws, itemStatsJson stays Nothing and the next call tries again.
          lastItemStatsName = ItemName
          itemStatsJson = Nothing

          If Not String.IsNullOrEmpty(isurl) Then

            Dim urlBase As String = "{0}?ProgramID={1}&ResultID={2}&ItemName={3}"
            ' When ISURL already carries a query part, the template's '?' becomes '&' so
            ' ProgramID, ResultID and ItemName are appended to the existing parameters.
            If isurl.IndexOf("?") >= 0 Then
              urlBase = urlBase.Replace("?", "&")
            End If

            isurl = String.Format(urlBase, isurl, ProgramID, ResultID, HttpUtility.UrlEncode(ItemName))

            ' A blocking HTTP GET on each cache miss. The endpoint must return a flat JSON object
            ' whose values deserialize as strings.
            Using wc As Net.WebClient = New Net.WebClient()
              jsonString = wc.DownloadString(isurl)
            End Using
          End If

          ' When ISURL is empty, jsonString stays "{}", which gives an empty dictionary; every key
          ' then returns "" until a different item is requested.
          itemStatsJson = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String)) _
                          (jsonString)

        End If

      End If

      If (itemStatsJson IsNot Nothing) Then
        Try
          ' A key missing from the statistics returns "" rather than an error; other failures
          ' propagate.
          ItemStatsVal = itemStatsJson(Key)
        Catch ex As Collections.Generic.KeyNotFoundException
          ItemStatsVal = String.Empty
        Catch ex As Exception
          Throw
        End Try
      End If

      Return ItemStatsVal

    End Get


  End Property

#End Region

  ''' <summary>
  ''' Sets Key on the shared item object and returns it; ItemDef returns the same thing.
  ''' </summary>
  Public ReadOnly Property [Item](ByVal ItemID As String) As ItemObject
    Get

      mobjItem.Key = ItemID
      Return mobjItem
    End Get
  End Property
  Public ReadOnly Property [ItemDef](ByVal ItemID As String) As ItemObject
    Get
      Return Item(ItemID)
    End Get
  End Property


#Region "Dynamic Break Methods."

  Public ReadOnly Property [DynamicBreakSection]() As DynamicBreakSectionObject
    Get
      Return mobjDynamicBreakSection
    End Get
  End Property


#End Region

#Region "Section Methods"


  Public ReadOnly Property [Section](ByVal Key As String) As SectionObject
    Get
      Try
        mobjSection.Key = Key
        Return mobjSection
      Catch e As Exception

        LogException("Section (" & Key & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("Section", e)
      End Try


    End Get
  End Property

  Public ReadOnly Property [SectionDef](ByVal Key As String) As SectionObject
    Get
      Return Section(Key)
    End Get
  End Property

  Public ReadOnly Property [SectionScore](ByVal Key As String) As SectionObject
    Get
      Return Section(Key)
    End Get
  End Property
#End Region


#Region "Test Methods"

  Public ReadOnly Property [Test]() As TestObject
    Get
      Return mobjTest
    End Get
  End Property

  Public ReadOnly Property [TestDef]() As TestObject
    Get
      Return Test
    End Get
  End Property

  Public ReadOnly Property [TestScore]() As TestObject
    Get
      Return Test
    End Get

  End Property

  Public ReadOnly Property [TestMaster]() As String
    Get
      Return ""
    End Get

  End Property

#End Region


  ''' <summary>
  ''' Unlike the section and essay accessors, each call builds a new ReportObject wired to the
  ''' scoring object and both XML documents. Separate references to different reports therefore do
  ''' not interfere.
  ''' </summary>
  Public ReadOnly Property [ReportByIndex](ByVal Index As Integer) As ReportObject
    Get
      Dim objReportByIndex As New ReportObject
      Try
        objReportByIndex.Scoring = mobjScoring
        objReportByIndex.Index = Index
        objReportByIndex.ResultXml = mobjResultXml
        objReportByIndex.TestXml = mobjTestXml
        Return objReportByIndex
      Catch e As Exception

        LogException("ReportByIndex (" & Index.ToString & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("ReportByIndex", e)
      End Try
    End Get

  End Property

  Public ReadOnly Property [ReportByOriginalIndex](ByVal Index As Integer) As ReportObject
    Get
      Dim objReportByIndex As New ReportObject
      Try
        objReportByIndex.Scoring = mobjScoring
        ' The original index is translated to the current reporting-group index before the new
        ' report object is built.
        objReportByIndex.Index = mobjScoring.GetReportingGroupIndexByOriginalIndex(Index)
        objReportByIndex.ResultXml = mobjResultXml
        objReportByIndex.TestXml = mobjTestXml
        Return objReportByIndex
      Catch e As Exception
        LogException("ReportByIndex (" & Index.ToString & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("ReportByIndex", e)
      End Try
    End Get

  End Property

  Public ReadOnly Property [Report](ByVal Key As String) As ReportObject
    Get
      Try

        Dim objReport As New ReportObject


        ' A non-empty key yields a new report object for that key, while Nothing or "" returns the
        ' shared mobjReport.
        If Key IsNot Nothing AndAlso Key.Length <> 0 Then
          objReport.Scoring = mobjScoring
          objReport.Key = Key
          objReport.ResultXml = mobjResultXml
          objReport.TestXml = mobjTestXml
          Return objReport
        Else
          Return mobjReport
        End If

      Catch e As Exception

        LogException("Report (" & Key & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("Report", e)
      End Try


    End Get
  End Property

  Public ReadOnly Property [ReportDef](ByVal Key As String) As ReportObject
    Get
      Return Report(Key)
    End Get
  End Property

  Public ReadOnly Property [ReportScore](ByVal Key As String) As ReportObject
    Get
      Return Report(Key)
    End Get
  End Property

#Region "Essay Report Methods"

  Public ReadOnly Property [EssayReportByIndex](ByVal Index As Integer) As EssayReportObject
    Get
      Try
        mobjEssayReport.Index = Index
        Return mobjEssayReport
      Catch e As Exception
        LogException("EssayReportByIndex (" & Index.ToString & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("EssayReportByIndex", e)
      End Try
    End Get
  End Property

  Public ReadOnly Property [EssayReport](ByVal Key As String) As EssayReportObject
    Get
      Try
        ' An empty key leaves the shared essay report's previous key in place and returns it
        ' unchanged. ExternalReport behaves the same way.
        If (Key IsNot Nothing) AndAlso (Key.Length <> 0) Then
          mobjEssayReport.Key = Key
        End If
        Return mobjEssayReport
      Catch e As Exception
        LogException("EssayReport (" & Key & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("EssayReport", e)
      End Try
    End Get
  End Property

#End Region

#Region "External Report Methods"

  Public ReadOnly Property [ExternalReportByIndex](ByVal Index As Integer) As ExternalReportObject
    Get
      Try
        mobjExternalReport.Index = Index
        Return mobjExternalReport
      Catch e As Exception
        LogException("ExternalReportByIndex (" & Index.ToString & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("ExternalReportByIndex", e)
      End Try
    End Get
  End Property

  Public ReadOnly Property [ExternalReport](ByVal Key As String) As ExternalReportObject
    Get
      Try
        If (Key IsNot Nothing) AndAlso (Key.Length <> 0) Then
          mobjExternalReport.Key = Key
        End If
        Return mobjExternalReport
      Catch e As Exception
        LogException("ExternalReport (" & Key & ")",
                     e, EventLogEntryType.Warning, ErrorNumbers.ScriptingError, ".")

        Throw New Exception("ExternalReport", e)
      End Try
    End Get
  End Property

#End Region

  Public ReadOnly Property TimeFactor As Double
    Get
      Return Convert.ToDouble(GetAttributeValue(mobjResultXml.DocumentElement, "TF", "0"))
    End Get
  End Property


  ''' <summary>
  ''' Builds a time of day on the DateTime minimum date. When the split gives hours of 24 or more,
  ''' the constructor throws and the catch returns tick 0, which is midnight on the same date.
  ''' </summary>
  Public Function GetTimeFromMilliseconds(ByRef lngMilliseconds As Integer) As DateTime
    Try
      Dim hours, minutes, seconds As Integer
      VELTADORUtility.ConvertMilliSeconds(lngMilliseconds, hours, minutes, seconds)
      Return New DateTime(1, 1, 1, hours, minutes, seconds)
    Catch
      Return New DateTime(0)
    End Try
  End Function

  ''' <summary>
  ''' Executes the stored procedure passing the ResultID of the current row as the key for the query.
  ''' </summary>
  ''' <param name="storedProcedureName">
  ''' A string parameter specifying the stored procedure name
  ''' </param>
  ''' <returns>
  ''' A string representing the XML result of the query
  ''' </returns>
  Public Function [CustomStoredProcedure](ByVal storedProcedureName As String) As String
    ' Always keys the procedure by the navigator's ResultID; scripts choose only the procedure
    ' name.
    Return Me.NavigatorObject.StorageObject.CustomStoredProcedure(storedProcedureName, Me.NavigatorObject.ResultID)
  End Function

  ''' <summary>
  ''' Executes the stored procedure passing the ResultID of the current row as the key.
  ''' </summary>
  ''' <param name="storedProcedureName">
  ''' A string parameter specifying the stored procedure name
  ''' </param>
  ''' <param name="parameterXml">
  ''' A string parameter specifying the parameters and their names to pass to the stored procedure
  ''' </param>
  Public Sub [NonQueryStoredProcedure](ByVal storedProcedureName As String, ByVal parameterXml As String)
    Me.NavigatorObject.StorageObject.ExecuteNonQueryStoredProcedure(storedProcedureName, Me.NavigatorObject.ResultID, parameterXml)
  End Sub
  ''' <summary>
  ''' Returns the sets list for a section.
  ''' </summary>
  ''' <param name="sectionName">
  ''' The name of the section
  ''' </param>
  ''' <returns>String</returns>
  Public Function [GetSetList](ByVal sectionName As String) As String
    ' The set list is looked up by section name for the navigator's ResultID through mobjStorage.
    Return Sets.GetSetList(sectionName, NavigatorObject.ResultID, mobjStorage)
  End Function
  Public Property [Variables](ByVal variableKey As String) As String
    Get


      Dim objResultVariablesElement As XmlElement = Nothing
      Dim objVariableElement As XmlElement = Nothing
      Dim objAttribute As XmlAttribute = Nothing
      Dim value As String = Nothing

      ' The key is concatenated into the XPath, and an absent variable or Value attribute yields
      ' Nothing rather than "".
      objVariableElement =
        CType(mobjResultXml.SelectSingleNode("Result/Variables/Variable[@Key='" + variableKey + "']"), XmlElement)

      If Not objVariableElement Is Nothing Then
        objAttribute = objVariableElement.GetAttributeNode("Value")
        If Not objAttribute Is Nothing Then
          value = objAttribute.Value
        End If
      End If

      Return value
    End Get
    Set(ByVal Value As String)


      Dim objVariablesElement As XmlElement = Nothing
      Dim objNewVariablesElement As XmlElement = Nothing
      Dim objVariableElement As XmlElement = Nothing
      Dim objNewVariableElement As XmlElement = Nothing


      ' A Variables element is created under the document root on first write, so later reads
      ' through "Result/Variables" find it when the root element is Result.
      objVariablesElement = CType(mobjResultXml.SelectSingleNode("Result/Variables"), XmlElement)

      If objVariablesElement Is Nothing Then
        objNewVariablesElement = mobjResultXml.CreateElement("Variables")
        mobjResultXml.DocumentElement.AppendChild(objNewVariablesElement)
      Else
        objNewVariablesElement = objVariablesElement
      End If

      ' A variable with this Key is reused if present; otherwise a new Variable element is
      ' appended and given the Key before its value is set.
      objVariableElement = CType(objNewVariablesElement.SelectSingleNode(
            "Variable[@Key='" + variableKey + "']"), XmlElement)
      If objVariableElement Is Nothing Then
        objNewVariableElement = mobjResultXml.CreateElement("Variable")
        objNewVariablesElement.AppendChild(objNewVariableElement)
        SetAttributeValue(objNewVariableElement, "Key", variableKey)
      Else
        objNewVariableElement = objVariableElement
      End If
      SetAttributeValue(objNewVariableElement, "Value", Value)

      ' set attribute to indicate we want to send this to the server during the next save.
      SetAttributeValue(objNewVariableElement, "Send", "1")

    End Set
  End Property

  ''' <summary>Returns the exhibits seen ratio as a number between 0 and 1 representing what percentage of exhibits were viewed.</summary>
  Public ReadOnly Property ExhibitsSeenRatio() As Double
    Get
      ' Totals exhibit counts only for answers marked correct. For example, a correct item with
      ' ExhibitCount 4 and ExhibitsSeen 3, plus a group with counts 2 and 0 that has a correct
      ' child, give 3 / 6 = 0.5.
      Dim objResultElement As XmlElement = Me.mobjResultXml.DocumentElement
      Dim childNodesWithExhibits As XmlNodeList = objResultElement.SelectNodes("Props/*[@ExhibitCount > 0]")
      Dim totalExhibitCount As Integer = 0
      Dim totalExhibitsSeen As Integer = 0

      For Each childNodeWithExhibits As XmlElement In childNodesWithExhibits
        If childNodeWithExhibits.Name.Equals("Item", StringComparison.Ordinal) AndAlso GetAttributeValue(childNodeWithExhibits, "Correct", "0").Equals("1", StringComparison.Ordinal) Then
          totalExhibitCount += Convert.ToInt32(GetAttributeValue(childNodeWithExhibits, "ExhibitCount", "0"))
          totalExhibitsSeen += Convert.ToInt32(GetAttributeValue(childNodeWithExhibits, "ExhibitsSeen", "0"))
        ElseIf childNodeWithExhibits.Name.Equals("Group", StringComparison.Ordinal) Then
          ' For a group, the group's own ExhibitCount and ExhibitsSeen are added once, as soon as
          ' any child is found with Correct='1'. A group with no correct child adds nothing.
          Dim allChildNodes As XmlNodeList = GetChildren(childNodeWithExhibits)
          For Each child As XmlElement In allChildNodes
            If GetAttributeValue(child, "Correct", "0").Equals("1", StringComparison.Ordinal) Then
              totalExhibitCount += Convert.ToInt32(GetAttributeValue(childNodeWithExhibits, "ExhibitCount", "0"))
              totalExhibitsSeen += Convert.ToInt32(GetAttributeValue(childNodeWithExhibits, "ExhibitsSeen", "0"))
              Exit For ' Only add the group's exhibit count once.
            End If
          Next
        End If
      Next

      If totalExhibitCount > 0 Then
        Return Convert.ToDouble(totalExhibitsSeen) / Convert.ToDouble(totalExhibitCount)
      End If

      ' With no exhibits counted (none present, or none on correct answers), the ratio is reported
      ' as 1, which avoids dividing by zero.
      Return 1
    End Get
  End Property
#End Region
End Class
#End If
