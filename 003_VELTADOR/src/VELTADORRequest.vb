' Turns the posted form fields of a test-delivery page into typed values, so page code reads
' answers, timings, marks and scores without touching the raw request. All reads go through one
' NameValueCollection. It can come from the live HttpRequest, from a caller-supplied collection,
' or from a background-save XML document, and one of those setters must run before any
' form-reading property is used. Several scalar values are read once and cached with a "got" flag,
' so they survive later swaps of the form source. ItemAnswer combines the per-item fields,
' MaxSelectionAllowed and the "ai" query-string indicators into one encoded answer string for each
' item type.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.XPath
Imports VELTADOR.Storage.VELTADORUtility
Imports BRIDATOR.Utilities
Imports System.Web

''' <summary>
''' Wraps the HttpRequest object so that action page code only interacts with the VELTADORRequest class
''' </summary>
Public Class VELTADORRequest

       ''' <summary>
       ''' Posted TimeoutAction values map onto these members by their implicit numbers, 0 and 1, so
       ''' 0 (also the default when nothing is posted) means ExitTimedOutObject.
       ''' </summary>
       Public Enum EnumTimeoutActions
           ExitTimedOutObject
           ContinueAndDisableTiming
       End Enum

       ''' <summary>
       ''' Kept so ResetFormToRequest can restore the live form and so IsPost and UserAgent can read
       ''' the HTTP method and server variables.
       ''' </summary>
       Private mobjRequest As System.Web.HttpRequest = Nothing
       ''' <summary>
       ''' Single source for every form-reading property. It stays Nothing until FormVars,
       ''' RequestObject, BackgroundSaveXml or ResetFormToRequest assigns it.
       ''' </summary>
       Private mobjFormVars As Collections.Specialized.NameValueCollection = Nothing
       Private mblnContinuousPlay As Boolean = False
       ''' <summary>
       ''' Holds the value passed to the constructor.
       ''' </summary>
       Private mlngTestOptions As Long = 0
       ''' <summary>
       ''' Each mblnGot flag marks that its paired value has been parsed from the form. Once set,
       ''' the cached value is returned even if the form source is later replaced.
       ''' </summary>
       Private mblnGotAnnotations As Boolean
       Private mblnGotTimeSpentOnObject As Boolean
       Private mblnGotRationaleTimeSpent As Boolean
       Private mblnGotCountTimeSpent As Boolean
       Private mblnGotTimeoutAction As Boolean
       Private mblnGotResultID As Boolean
       Private mblnGotProgramID As Boolean
       ''' <summary>
       ''' Stays 0 until a numeric TimeoutAction is read, so the enum's first member is the
       ''' fallback.
       ''' </summary>
       Private mlngTimeoutAction As Integer = 0
       Private mlngTimeSpentOnObject As Integer = 0
       Private mlngRationaleTimeSpent As Integer = 0
       Private mlngCountTimeSpent As Integer = 0
       Private mstrAnnotations As String
       Private mlngResultID As Long = 0
       Private mlngProgramID As Long = 0
       Private mblnGotServerTime As Boolean = False
       Private mblnGotElapsedTime As Boolean = False
       ''' <summary>
       ''' Milliseconds computed by ServerTime, or -1 when they could not be computed; cached on the
       ''' first read either way.
       ''' </summary>
       Private mlngServerTime As Integer = 0
       Private mintElapsedTime As Integer = 0
       ''' <summary>
       ''' Lazily filled by AnswerIndicator from the "ai" query string. After the first read it is
       ''' an empty array rather than Nothing when no indicators were sent, so the split runs at
       ''' most once.
       ''' </summary>
       Private mstrAnswerIndicators() As String = Nothing

       ''' <summary>
       ''' sets the form variables data structure
       ''' </summary>
       Public WriteOnly Property FormVars() As Collections.Specialized.NameValueCollection
           Set
               ' A Nothing collection is replaced by an empty one, so later lookups return Nothing
               ' for every key instead of failing on a null collection.
               If Value IsNot Nothing Then
                   mobjFormVars = Value
               Else
                   mobjFormVars = New Collections.Specialized.NameValueCollection
               End If
           End Set
       End Property

       ''' <summary>
       ''' sets the request object
       ''' </summary>
       Public WriteOnly Property RequestObject() As System.Web.HttpRequest
           Set
               mobjRequest = Value
               ' Points the form source at the live request's Form, replacing any collection set
               ' earlier.
               mobjFormVars = mobjRequest.Form
           End Set
       End Property

       ''' <summary>
       ''' deserializes the XML string into a form NameValueCollection, similar to the real Form collection
       ''' </summary>
       ''' <value>Sets the background save xml deserialization into the form variables</value>
       Public WriteOnly Property BackgroundSaveXml() As String
           Set(Value As String)
               'Deserialize the XML string to populate the form variables
               mobjFormVars = New Collections.Specialized.NameValueCollection
               ' Each child element of the document's root becomes one form variable, named after
               ' the element and valued with its text. For example,
               ' <BackgroundSave><ResultID>42</ResultID></BackgroundSave> makes ResultID read
               ' "42".
               Dim sr As System.IO.StringReader = Nothing
               sr = New System.IO.StringReader(Value)
               Dim d As XPathDocument = New XPathDocument(sr)
               Dim nav As XPathNavigator = d.CreateNavigator()
               Dim ni As XPathNodeIterator = nav.Select(GetXPathExpression("BackgroundSaveProperties_XPR", "/BackgroundSave/*", nav))
               While ni.MoveNext()
                   nav = ni.Current
                   ' NameValueCollection.Add appends rather than overwrites, so two elements with
                   ' the same name are read back as one comma-joined value, which the
                   ' comma-splitting properties will then treat as a list.
                   mobjFormVars.Add(nav.Name, nav.Value)
               End While
           End Set
       End Property

       ''' <summary>
       ''' sets the form variables reference to the original ASP.NET request object's form variables
       ''' </summary>
       Public Sub ResetFormToRequest()
           ' Used after BackgroundSaveXml or FormVars has swapped the source. Without a request
           ' object the form becomes empty rather than Nothing.
           If mobjRequest IsNot Nothing Then
               mobjFormVars = mobjRequest.Form
           Else
               mobjFormVars = New Collections.Specialized.NameValueCollection
           End If
       End Sub

       ''' <summary>
       ''' Indicates whether the page was posted from the client with a form
       ''' </summary>
       Public ReadOnly Property IsPost() As Boolean
           Get
               ' Depends only on the stored request. With form data supplied through FormVars or
               ' BackgroundSaveXml and no request object, this is False.
               If mobjRequest IsNot Nothing AndAlso String.Compare(mobjRequest.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) = 0 Then
                   Return True
               Else
                   Return False
               End If
           End Get
       End Property

       ''' <summary>
       ''' the ID of the object that the user clicked
       ''' </summary>
       Public ReadOnly Property DomcItem() As String
           Get
               ' Missing fields come back as "" here, so callers can compare without a null check.
               Dim strDomcItem As String = mobjFormVars("DOMCItem")
               If strDomcItem IsNot Nothing Then
                   Return strDomcItem
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' the current selected option
       ''' </summary>
       Public ReadOnly Property DomcOption() As Integer
           Get
               Dim strDomcOption As String = mobjFormVars("DOMCOption")
               ' Non-numeric or absent values give 0 rather than an exception.
               If strDomcOption IsNot Nothing AndAlso Utility.IsStringNumeric(strDomcOption) Then
                   Return Convert.ToInt32(strDomcOption)
               Else
                   Return 0
               End If
           End Get
       End Property

       ''' <summary>
       ''' the user's current answer
       ''' </summary>
       Public ReadOnly Property DomcAnswer() As String
           Get
               Dim strDomcAnswer As String = mobjFormVars("DOMCAnswer")
               If strDomcAnswer IsNot Nothing Then
                   Return strDomcAnswer
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' a random number
       ''' </summary>
       Public ReadOnly Property DomcRandom() As Decimal
           Get
               Dim strDomcRandom As String = mobjFormVars("DOMCRandom")
               If strDomcRandom IsNot Nothing AndAlso Utility.IsStringNumeric(strDomcRandom) Then
                   ' Parsed with the invariant culture, so a posted "0.25" means one quarter
                   ' whatever the server's locale. Absent or non-numeric input yields 0.5.
                   Return Convert.ToDecimal(strDomcRandom, CultureInfo.InvariantCulture)
               Else
                   Return 0.5
               End If
           End Get
       End Property

       ''' <summary>
       ''' comma-delimited list of seen content object IDs
       ''' </summary>
       Public ReadOnly Property ExhibitList() As String
           Get
               ' Unlike most string properties here, an absent field returns Nothing, not "".
               Return mobjFormVars("ExhibitList")
           End Get
       End Property

       ''' <summary>
       ''' Number of exhibits seen by the student on the current item screen
       ''' </summary>
       Public ReadOnly Property ExhibitsSeen() As Long
           Get
               ' No numeric check is made. An empty or missing field gives 0, but a non-numeric
               ' value reaches Convert.ToInt64, which throws FormatException.
               Dim strExhibitsSeen As String = mobjFormVars("ExhibitsSeen")
               If Not String.IsNullOrEmpty(strExhibitsSeen) Then
                   Return Convert.ToInt64(strExhibitsSeen)
               Else
                   Return 0
               End If
           End Get
       End Property

       ''' <summary>
       ''' comma-delimited list of current item IDs
       ''' </summary>
       Public ReadOnly Property CurrentItems() As String
           Get
               Dim strCurrentItems As String = mobjFormVars("CurrentItems")
               If strCurrentItems IsNot Nothing Then
                   Return strCurrentItems
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' comma-delimited list of current item options
       ''' </summary>
       Public ReadOnly Property CurrentIWItems() As String
           Get
               ' Reads the CurrentIWItems field.
               Dim strCurrentItems As String = mobjFormVars("CurrentIWItems")
               If strCurrentItems IsNot Nothing Then
                   Return strCurrentItems
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' comma-delimited list of current item keys
       ''' </summary>
       Public ReadOnly Property CurrentItemKeys() As String
           Get
               Dim strCurrentItemKeys As String = mobjFormVars("CurrentItemKeys")
               If strCurrentItemKeys IsNot Nothing Then
                   Return strCurrentItemKeys
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>a comma-delimited list of variable names to import into the package</item></list>
       ''' </summary>
       Public ReadOnly Property Variables() As String
           Get
               Dim strValue As String = mobjFormVars("Variables")
               If strValue IsNot Nothing Then
                   Return strValue
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>the amount of time to multiply the screen's TimeToAdd by.  decimal value, withminvalue '-1'.</item></list>
       ''' </summary>
       Public ReadOnly Property TimeFactor() As Decimal
           Get
               Dim strValue As String = mobjFormVars("TimeFactor")
               Dim dblTimeFactor As Decimal
               ' Decimal.TryParse without a culture argument uses the server's current culture. -1
               ' signals that no usable factor was posted.
               If strValue IsNot Nothing AndAlso Decimal.TryParse(strValue, dblTimeFactor) Then
                   Return dblTimeFactor
               Else
                   Return -1
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>the amount of time to add to the response object only.  int value, but withminvalue '-1'.</item></list>
       ''' </summary>
       Public ReadOnly Property TimeToAdd() As Integer
           Get
               Dim strValue As String = mobjFormVars("TimeToAdd")
               Dim intTimeToAdd As Integer
               ' -1 is the sentinel for absent or unparseable input, so a posted 0 stays
               ' distinguishable from "not sent".
               If strValue IsNot Nothing AndAlso Integer.TryParse(strValue, intTimeToAdd) Then
                   Return intTimeToAdd
               Else
                   Return -1
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>the amount of time to add to the updated response object only.  int value, but withminvalue '-1'.</item></list>
       ''' </summary>
       Public ReadOnly Property CurrentTimeToAdd() As Integer
           Get
               Dim strValue As String = mobjFormVars("CurrentTimeToAdd")
               Dim intTimeToAdd As Integer
               ' Same parsing and -1 sentinel as TimeToAdd, read from the CurrentTimeToAdd field.
               If strValue IsNot Nothing AndAlso Integer.TryParse(strValue, intTimeToAdd) Then
                   Return intTimeToAdd
               Else
                   Return -1
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>a boolean indicating whether timer should be enabled</item></list>
       ''' </summary>
       Public ReadOnly Property ToggleTiming() As Integer
           Get
               Dim strValue As String = mobjFormVars("ToggleTiming")
               Dim intToggleTiming As Integer
               ' Returned as an integer, not a Boolean, so callers get three states: the posted
               ' number, or -1 when nothing parseable was sent.
               If strValue IsNot Nothing AndAlso Integer.TryParse(strValue, intToggleTiming) Then
                   Return intToggleTiming
               Else
                   Return -1
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>the amount of time to multiply the screen object's TimeToAdd
       '''                     by. Decimal value, but withminvalue '-1'.
       '''  </item></list>
       ''' </summary>
       Public ReadOnly Property ZoomFactor() As Decimal
           Get
               Dim strValue As String = mobjFormVars("ZoomFactor")
               Dim dblZoomFactor As Decimal
               ' Same current-culture parse and -1 sentinel as TimeFactor.
               If strValue IsNot Nothing AndAlso Decimal.TryParse(strValue, dblZoomFactor) Then
                   Return dblZoomFactor
               Else
                   Return -1
               End If
           End Get
       End Property

       ''' <summary>
       ''' <list><item>the user interface style. the style is actually a core version, and a style identifier (optional)</item></list>
       ''' </summary>
       Public ReadOnly Property UIStyle() As String
           Get
               ' Returns Nothing when the field is absent.
               Return mobjFormVars("UIStyle")
           End Get
       End Property

       ''' <summary>
       ''' Default indexed property over a comma list with 1-based positions. For "1,3,2", index 2
       ''' returns 3. A value with no comma is returned for every index, and an index past the list
       ''' end throws.
       ''' </summary>
       Default Public ReadOnly Property MinSelectionRequired(ByVal index As Integer) As Int16
           Get
               Dim strMinSelectionRequired As String = mobjFormVars("MinSelectionRequired")
               If strMinSelectionRequired IsNot Nothing Then
                   ' Only a list that actually contains a comma is split. A single value skips the
                   ' split so any index works for it.
                   If strMinSelectionRequired.IndexOf(",", StringComparison.Ordinal) <> -1 Then
                       Return Convert.ToInt16(strMinSelectionRequired.Split(",".ToCharArray)(index - 1))
                   ElseIf Utility.IsStringNumeric(strMinSelectionRequired) Then        'if it doesn't contain ",", make sure that it is a number.
                       Return Convert.ToInt16(strMinSelectionRequired)
                   Else
                       Return 0
                   End If
               Else
                   Return 0
               End If
           End Get
       End Property

       ''' <summary>
       ''' Same 1-based list rules as MinSelectionRequired. ItemAnswer calls this to choose between
       ''' single- and multi-selection handling, and gets 0 when the field is absent.
       ''' </summary>
       Public ReadOnly Property MaxSelectionAllowed(ByVal index As Integer) As Int16
           Get
               Dim strMaxSelectionAllowed As String = mobjFormVars("MaxSelectionAllowed")
               If strMaxSelectionAllowed IsNot Nothing Then
                   If strMaxSelectionAllowed.IndexOf(",", StringComparison.Ordinal) <> -1 Then
                       Return Convert.ToInt16(strMaxSelectionAllowed.Split(",".ToCharArray)(index - 1))
                   ElseIf Utility.IsStringNumeric(strMaxSelectionAllowed) Then 'if it doesn't contain ",", make sure that it is a number.
                       Return Convert.ToInt16(strMaxSelectionAllowed)
                   Else
                       Return 0
                   End If
               Else
                   Return 0
               End If
           End Get
       End Property

       Public ReadOnly Property ResultID() As Long
           Get
               ' Cached only after a successful numeric parse. While the field is missing or
               ' non-numeric, every call re-checks the current form and returns 0.
               If Not mblnGotResultID AndAlso mobjFormVars("ResultID") IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars("ResultID")) Then
                   mlngResultID = Convert.ToInt64(mobjFormVars("ResultID"))
                   mblnGotResultID = True
               End If

               Return mlngResultID
           End Get
       End Property

       Public ReadOnly Property ProgramID() As Long
           Get
               ' Same read-once caching as ResultID.
               If Not mblnGotProgramID AndAlso mobjFormVars("ProgramID") IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars("ProgramID")) Then
                   mlngProgramID = Convert.ToInt64(mobjFormVars("ProgramID"))
                   mblnGotProgramID = True
               End If

               Return mlngProgramID
           End Get
       End Property

       Public ReadOnly Property TimeSpentOnObject() As Integer
           Get
               ' Same read-once caching: the first numeric value wins for the life of this
               ' instance.
               If Not mblnGotTimeSpentOnObject AndAlso mobjFormVars("TimeSpentOnObject") IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars("TimeSpentOnObject")) Then
                   mlngTimeSpentOnObject = Convert.ToInt32(mobjFormVars("TimeSpentOnObject"))
                   mblnGotTimeSpentOnObject = True
               End If

               Return mlngTimeSpentOnObject
           End Get
       End Property

       Public ReadOnly Property RationaleTimeSpent() As Integer
           Get
               If Not mblnGotRationaleTimeSpent AndAlso mobjFormVars("RationaleTimeSpent") IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars("RationaleTimeSpent")) Then
                   mlngRationaleTimeSpent = Convert.ToInt32(mobjFormVars("RationaleTimeSpent"))
                   mblnGotRationaleTimeSpent = True
               End If

               Return mlngRationaleTimeSpent
           End Get
       End Property

       Public ReadOnly Property ServerTime() As Integer
           Get
               ' Unlike the other cached values, the result is cached even when it is -1, so later
               ' form changes are never re-examined.
               If Not mblnGotServerTime Then
                   ' Needs a ServerTime value that parses as a date in the invariant culture and a
                   ' current HttpContext. Otherwise the result is -1.
                   If (mobjFormVars("ServerTime") IsNot Nothing) AndAlso (Utility.IsStringDate(mobjFormVars("ServerTime"), CultureInfo.InvariantCulture)) AndAlso System.Web.HttpContext.Current IsNot Nothing Then
                       'determine the elapsed time, penalizing clock skews and bogus client date time values in the ServerTime
                       Dim dblDelta As Double = Math.Round(System.Web.HttpContext.Current.Timestamp.ToUniversalTime().Subtract(Convert.ToDateTime(mobjFormVars("ServerTime"), CultureInfo.InvariantCulture)).TotalMilliseconds, 0, MidpointRounding.AwayFromZero)
                       ' The elapsed value is the request timestamp in UTC minus the posted time,
                       ' rounded to whole milliseconds. A posted time 5.25 seconds earlier gives
                       ' 5250. Zero, negative (the posted time is ahead of the server) or over
                       ' Integer.MaxValue gives -1.
                       If dblDelta > 0 AndAlso dblDelta <= Integer.MaxValue Then
                           mlngServerTime = Convert.ToInt32(dblDelta)
                       Else
                           mlngServerTime = -1
                       End If
                   Else
                       mlngServerTime = -1 'first iteration
                   End If
                   mblnGotServerTime = True
               End If

               Return mlngServerTime
           End Get
       End Property


       Public ReadOnly Property CountTimeSpent() As Integer
           Get
               ' Same read-once caching as the other timing fields.
               If Not mblnGotCountTimeSpent AndAlso mobjFormVars("CountTimeSpent") IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars("CountTimeSpent")) Then
                   mlngCountTimeSpent = Convert.ToInt32(mobjFormVars("CountTimeSpent"))
                   mblnGotCountTimeSpent = True
               End If

               Return mlngCountTimeSpent
           End Get
       End Property


       Public ReadOnly Property TimeSpent(ByVal Index As Integer) As Integer
           Get
               ' The field name is "TimeSpent" plus the index, so index 3 reads TimeSpent3.
               ' Missing or non-numeric gives 0.
               Dim strTimeSpent As String = "TimeSpent" + Index.ToString()
               If mobjFormVars(strTimeSpent) IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars(strTimeSpent)) Then
                   Return Convert.ToInt32(mobjFormVars(strTimeSpent))
               Else
                   Return 0
               End If
           End Get
       End Property


       Public ReadOnly Property Visits(ByVal Index As Integer) As Integer
           Get
               ' Read from "Visits" plus the index, for example Visits2, with the same 0 fallback.
               Dim strVisits As String = "Visits" + Index.ToString()
               If mobjFormVars(strVisits) IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars(strVisits)) Then
                   Return Convert.ToInt32(mobjFormVars(strVisits))
               Else
                   Return 0
               End If
           End Get
       End Property


       Public ReadOnly Property TimeoutAction() As EnumTimeoutActions
           Get
               ' Parsed once. Any integer is accepted, so a number outside the enum's two members
               ' is still cast through unchanged.
               If Not mblnGotTimeoutAction AndAlso (mobjFormVars("TimeoutAction") IsNot Nothing) AndAlso (Utility.IsStringNumeric(mobjFormVars("TimeoutAction"))) Then
                   mlngTimeoutAction = Convert.ToInt32(mobjFormVars("TimeoutAction"))
                   mblnGotTimeoutAction = True
               End If

               Return DirectCast(mlngTimeoutAction, EnumTimeoutActions)
           End Get
       End Property

       Public ReadOnly Property UTCOffset() As Integer?
           Get
               ' Nullable so callers can tell a missing offset (Nothing) from a posted 0.
               If mobjFormVars("UTCO") IsNot Nothing AndAlso Utility.IsStringNumeric(mobjFormVars("UTCO")) Then
                   Return Convert.ToInt32(mobjFormVars("UTCO"))
               Else
                   Return Nothing
               End If
           End Get
       End Property

       ''' <summary>
       ''' Annotations from the user
       ''' </summary>
       Public ReadOnly Property Annotations() As String
           Get
               ' Cached on first read even when absent, in which case it stays "" for this
               ' instance.
               If Not mblnGotAnnotations Then
                   mstrAnnotations = mobjFormVars("Annotations")
                   If mstrAnnotations Is Nothing Then
                       mstrAnnotations = ""
                   End If
                   mblnGotAnnotations = True
               End If
               Return mstrAnnotations
           End Get
       End Property

       Public ReadOnly Property UserAgent() As String
           Get
               ' Reads the request's server variables directly, so it needs RequestObject to have
               ' been set; form data supplied any other way does not provide it.
               Return mobjRequest.ServerVariables("HTTP_USER_AGENT")
           End Get
       End Property

       Public ReadOnly Property CheckAudioCapture() As Int32
           Get
               ' Convert.ToInt32 turns a missing (Nothing) string into 0. A non-numeric value
               ' throws.
               Return Convert.ToInt32(mobjFormVars("CheckAudioCapture"))
           End Get
       End Property

       ''' <summary>
       ''' whether the user marked the current object
       ''' </summary>
       Public ReadOnly Property ItemMark(ByVal index As Long) As Boolean
           Get
               ' Any non-empty C{index} value counts as marked, whereas ReviewItemMark below
               ' accepts only "1".
               Return Not String.IsNullOrEmpty(mobjFormVars("C" + index.ToString()))
           End Get
       End Property

       Public ReadOnly Property ReviewItemMark(ByVal index As Long) As Boolean
           Get
               Dim value As String = mobjFormVars("C" + index.ToString())
               ' Stricter than ItemMark: only the exact string "1" in C{index} counts, so "0" or
               ' "true" read as unmarked here.
               Return Not String.IsNullOrEmpty(value) AndAlso value.Equals("1", StringComparison.Ordinal)
           End Get
       End Property

       Public ReadOnly Property ItemMarkForComment(ByVal index As Integer) As Boolean
           Get
               Dim value As String = mobjFormVars("CM" + index.ToString())
               ' Reads CM{index} and is True only for exactly "1".
               Return Not String.IsNullOrEmpty(value) AndAlso value.Equals("1", StringComparison.Ordinal)
           End Get
       End Property

       Public ReadOnly Property QSurveyAnswers(ByVal index As Integer) As String
           Get
               ' Returns Nothing when SQ{index} is absent.
               Return mobjFormVars("SQ" + index.ToString())
           End Get
       End Property

       Public ReadOnly Property MarkPage() As Boolean
           Get
               If Not String.IsNullOrEmpty(mobjFormVars("MarkPage")) Then
                   ' Convert.ToBoolean accepts only "True" or "False" in any letter case. A value
                   ' such as "1" throws FormatException.
                   Return Convert.ToBoolean(mobjFormVars("MarkPage"))
               Else
                   Return False
               End If
           End Get
       End Property



       ''' <summary>
       ''' returns the user's option value
       ''' </summary>
       Public ReadOnly Property OptionValue(ByVal index As Integer) As String
           Get
               ' Concatenating with "" turns a missing field into "" instead of Nothing.
               Return "" & mobjFormVars("OV" + index.ToString())
           End Get
       End Property

       Public ReadOnly Property CustomAnswerCount() As Integer
           Get
               ' Reads the CACount field. The "" & concatenation makes the string non-Nothing, so
               ' only the numeric check decides between the count and 0.
               Dim strCACount As String = "" & mobjFormVars("CACount")
               If strCACount IsNot Nothing AndAlso Utility.IsStringNumeric(strCACount) Then
                   Return Convert.ToInt32(strCACount)
               Else
                   Return 0
               End If
           End Get
       End Property

       Public ReadOnly Property CustomAnswer(ByVal index As Integer) As String
           Get
               ' Reads CA{index}, with "" for a missing field.
               Return "" & mobjFormVars("CA" + index.ToString())
           End Get
       End Property

       Public ReadOnly Property PassageHighlight(ByVal index As Integer) As String
           Get
               ' Reads PH{index}, with "" for a missing field.
               Return "" & mobjFormVars("PH" + index.ToString())
           End Get
       End Property

       ''' <summary>
       ''' Returns the user's json data
       ''' </summary>
       ''' <param name="index">Object index</param>
       ''' <param name="ItemType">Type of the item</param>
       Public ReadOnly Property ItemData(ByVal index As Integer, ByVal ItemType As String) As String
           Get
               Dim sData As String = String.Empty
               ' Only pointclick and external items carry IDATA{index}. Every other type gets an
               ' empty string. Matching ignores letter case.
               Select Case ItemType.ToLowerInvariant()
                   Case "pointclick", "external"
                       sData = "" & mobjFormVars("IDATA" + index.ToString())
               End Select
               Return sData
           End Get
       End Property

       Public ReadOnly Property EssayIsFile(ByVal index As Integer) As Boolean
           Get
               ' True only for exactly "1" in EIF{index}.
               Dim value As String = "" & mobjFormVars("EIF" + index.ToString())
               Return value.Equals("1", StringComparison.Ordinal)
           End Get
       End Property

       ''' <summary>
       ''' For answer types "1" and "2", strips every character outside the kept set. The kept set
       ''' is digits, comma, hyphen, period, slash, caret, apostrophe, dollar sign and space, so
       ''' "12a,5" becomes "12,5". Any other type string returns the input unchanged.
       ''' </summary>
       Private Function FixInputNumber(ByVal strNumber As String, ByVal strType As String) As String
           Dim rx As Regex = Nothing
           Select Case strType
               Case "1", "2"
                   ' Inside the brackets only the leading caret negates; the later carets are
                   ' literal, which is why the caret itself survives filtering.
                   rx = New Regex("[^\x2C-\x39^\x27^\x24^\x20]")
           End Select
           If rx IsNot Nothing Then
               Return rx.Replace(strNumber, String.Empty)
           Else
               Return strNumber
           End If
       End Function

       ''' <summary>
       ''' user's complete status
       ''' </summary>
       ''' <param name="index">object index</param>
       ''' <param name="ItemType">Type of the item</param>
       Public ReadOnly Property ItemComplete(ByVal index As Integer, ByVal ItemType As String) As Boolean
           Get
               Select Case ItemType.ToLowerInvariant()
                   ' Only these interactive types report completion through CMP{index}. Any other
                   ' type is always False here.
                   Case "hotarea", "dragdrop", "buildlist", "activescreen", "programming", "liveapplication", "activearea", "lab"
                       'here we check the completeness of the item with mobjFormVars("CMP" + index.ToString()).
                       If ("" & mobjFormVars("CMP" + index.ToString())).Equals("1", StringComparison.Ordinal) Then
                           Return True
                       End If
               End Select
               Return False
           End Get
       End Property

       Private ReadOnly Property AnswerIndicator(ByVal index As Integer) As String
           Get
               ' The indicators come from HttpContext.Current's query string, not the stored
               ' request object, and are split on commas once per instance.
               If mstrAnswerIndicators Is Nothing Then
                   If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Request IsNot Nothing AndAlso Not String.IsNullOrEmpty(HttpContext.Current.Request.QueryString("ai")) Then
                       mstrAnswerIndicators = HttpContext.Current.Request.QueryString("ai").Split(",".ToCharArray, StringSplitOptions.None)
                   Else
                       ReDim mstrAnswerIndicators(-1)
                   End If
               End If
               ' Positions are 1-based: for "ai=1,0,1", index 3 returns "1".
               Dim idx As Integer = index - 1
               If idx < mstrAnswerIndicators.Length Then
                   Return mstrAnswerIndicators(idx)
               Else
                   ' Indexes beyond the indicator list return "", which never equals "1", so
                   ' ItemAnswer then skips its required-answer check.
                   Return "" ' Handles Pre-21.1 Content with Post-21.1 Core.
               End If
           End Get
       End Property

       ''' <summary>
       ''' user's response data
       ''' </summary>
       ''' <param name="index">object index</param>
       ''' <param name="ItemType">Type of the item</param>
       Public ReadOnly Property ItemAnswer(ByVal index As Integer, ByVal ItemType As String) As String
           Get
               ' Starts as Nothing, so an item type not listed in any Case returns Nothing rather
               ' than "".
               Dim strAnswer As String = Nothing
               Dim strKey As String
               Dim strAnswerArray() As String
               Dim intUBound As Integer
               Select Case ItemType.ToLowerInvariant()
                   Case "multiplechoice", "pointclick", "hotarea", "dragdrop", "buildlist", "activescreen", "programming", "activearea", "interlinear", "wordselect", "sequencing"
                       strAnswer = "" & mobjFormVars("R" + index.ToString())

                       ' Zero or one allowed selections (0 also when MaxSelectionAllowed is
                       ' absent) means R{index} holds a single option, and its free text sits in
                       ' O{index}{option}.
                       If MaxSelectionAllowed(index) < 2 Then
                           strKey = ("O" + index.ToString()) & mobjFormVars("R" + index.ToString())
                           Dim value As String
                           If mobjFormVars(strKey) IsNot Nothing AndAlso (mobjFormVars(strKey).Length > 0) Then
                               ' Characters not allowed in XML are dropped. Commas and pipes are
                               ' then percent-encoded so they cannot be confused with the answer
                               ' separators. With R2="3" and O23="yes, other" the result is
                               ' "3|yes%2C other".
                               value = mobjFormVars(strKey).Where(Function(ch) XmlConvert.IsXmlChar(ch)).Aggregate(New StringBuilder(), Function(sb, ch) sb.Append(ch), Function(sb) sb.ToString())
                               strAnswer = strAnswer + "|" + value.Replace(",", "%2C").Replace("|", "%7C")
                           End If
                       Else
                           ' For multiple selections only the last chosen option can carry free
                           ' text. For R2="1,4" the text key is O24.
                           strAnswerArray = strAnswer.Split(New Char() {System.Convert.ToChar(",")})
                           intUBound = strAnswerArray.GetUpperBound(0)
                           strKey = "O" + index.ToString() + strAnswerArray(intUBound).ToString()
                           Dim value As String
                           If mobjFormVars(strKey) IsNot Nothing AndAlso (mobjFormVars(strKey).Length > 0) Then
                               value = mobjFormVars(strKey).Where(Function(ch) XmlConvert.IsXmlChar(ch)).Aggregate(New StringBuilder(), Function(sb, ch) sb.Append(ch), Function(sb) sb.ToString())
                               strAnswer = strAnswer + "|" + value.Replace(",", "%2C").Replace("|", "%7C")
                           End If
                       End If
                       ' When the "ai" indicator for this item is "1", an empty answer is treated
                       ' as an error rather than returned.
                       If AnswerIndicator(index).Equals("1") AndAlso String.IsNullOrEmpty(strAnswer) Then
                           Throw New Exception("Expected an answer, but no answer was found.")
                       End If
                   Case "essay", "comment", "essayselect", "liveapplication", "griddedresponse", "customitem", "customreview", "external"
                       strAnswer = "" & mobjFormVars("R" + index.ToString())
                       If AnswerIndicator(index).Equals("1") AndAlso String.IsNullOrEmpty(strAnswer) Then
                           Throw New Exception("Expected an answer, but no answer was found.")
                       End If
                   Case "inputnumber", "inputtext", "inputfraction", "shortanswer"
                       Dim strCount As String
                       Dim sb As StringBuilder
                       Dim intCount As Integer
                       Dim bolFoundAnswer As Boolean
                       ' AnswerCountR{index} says how many blanks were posted. A missing or
                       ' non-numeric count leaves it 0, so nothing is collected and the answer is
                       ' empty.
                       strCount = mobjFormVars("AnswerCountR" + index.ToString())
                       sb = New StringBuilder()
                       intCount = 0
                       bolFoundAnswer = False

                       If Utility.IsStringNumeric(strCount) Then
                           intCount = Convert.ToInt32(strCount)
                       End If

                       ' Blanks are numbered from 1 and joined with commas, so any comma inside a
                       ' blank's own value is encoded as %2C first.
                       For idx As Integer = 1 To intCount
                           If idx > 1 Then
                               sb.Append(",")
                           End If
                           strKey = ("R" + index.ToString()) & "_" & idx.ToString()

                           If Not ItemType.Equals("inputfraction", StringComparison.OrdinalIgnoreCase) Then
                               ' Each blank's type in AT{index}_{idx} decides whether
                               ' FixInputNumber filters it. For example, AT1_1="1" with
                               ' R1_1="1,000" adds "1%2C000".
                               Dim strType As String = "" & mobjFormVars(("AT" + index.ToString()) & "_" & idx.ToString())
                               Dim strNumber As String = "" & mobjFormVars(strKey)
                               If Not String.IsNullOrEmpty(strNumber) Then
                                   bolFoundAnswer = True
                               End If
                               sb.Append(FixInputNumber(strNumber, strType).Replace(",", "%2C"))
                           Else
                               ' A fraction blank adds "-" when IsNegativeR{index}_{idx} is
                               ' exactly "true", then numerator and denominator joined by "&". A
                               ' negative three quarters gives "-3&4".
                               Dim strIsNegative As String = "IsNegativeR" + index.ToString() & "_" & idx.ToString()
                               If mobjFormVars(strIsNegative) IsNot Nothing AndAlso (mobjFormVars(strIsNegative).Equals("true", StringComparison.Ordinal)) Then
                                   bolFoundAnswer = True
                                   sb.Append("-")
                               End If

                               Dim strNumerator As String = "" & mobjFormVars(strKey & "N")
                               Dim strNumeratorType As String = "" & mobjFormVars(("AT" + index.ToString()) & "_" & idx.ToString() & "N")
                               Dim strDenominator As String = "" & mobjFormVars(strKey & "D")
                               Dim strDenominatorType As String = "" & mobjFormVars(("AT" + index.ToString()) & "_" & idx.ToString() & "D")

                               ' A sign, numerator or denominator counts as an answer. Blanks that
                               ' are all empty still add their separators, but the found flag
                               ' below discards the whole string.
                               If (Not String.IsNullOrEmpty(strNumerator)) OrElse (Not String.IsNullOrEmpty(strDenominator)) Then
                                   bolFoundAnswer = True
                               End If

                               sb.Append(FixInputNumber(strNumerator, strNumeratorType).Replace(",", "%2C"))
                               sb.Append("&")
                               sb.Append(FixInputNumber(strDenominator, strDenominatorType).Replace(",", "%2C"))
                           End If
                       Next

                       ' If every blank was empty, the joined separators (such as "," or "&") are
                       ' replaced by an empty answer, so the required-answer check below can
                       ' detect it.
                       If bolFoundAnswer Then
                           strAnswer = sb.ToString()
                       Else
                           strAnswer = String.Empty
                       End If

                       If AnswerIndicator(index).Equals("1") AndAlso String.IsNullOrEmpty(strAnswer) Then
                           Throw New Exception("Expected an answer, but no answer was found.")
                       End If
                   Case "optionselect", "matrix", "passageselect", "matching", "insertsentence", "passagehighlight"
                       strAnswer = "" & mobjFormVars("R" + index.ToString())
                       If AnswerIndicator(index).Equals("1") AndAlso String.IsNullOrEmpty(strAnswer) Then
                           Throw New Exception("Expected an answer, but no answer was found.")
                       End If
                   Case "htmlsimulation", "simulationhost", "remoteitem"
                       strAnswer = "" & mobjFormVars("R" + index.ToString())
                       If AnswerIndicator(index).Equals("1") AndAlso String.IsNullOrEmpty(strAnswer) Then
                           Throw New Exception("Expected an answer, but no answer was found.")
                       End If
               End Select
               Return strAnswer
           End Get
       End Property

       ''' <summary>
       ''' User-supplied strikeout data.  Empty for other item types
       ''' </summary>
       Public ReadOnly Property ItemStrikeouts(ByVal index As Integer, ByVal ItemType As String) As String
           Get
               Dim strStrikeouts As String = String.Empty
               Select Case ItemType.ToLowerInvariant()
                   Case "multiplechoice"
                       ' Only multiple-choice items post strikeouts, in SO{index}.
                       strStrikeouts = "" & mobjFormVars("SO" + index.ToString())
               End Select
               Return strStrikeouts
           End Get
       End Property


       Public ReadOnly Property ItemDiagnostic(ByVal index As Integer) As String
           Get
               ' Reads D{index}, with "" when absent.
               Dim strItemDiagnostic As String = mobjFormVars("D" + index.ToString())
               If strItemDiagnostic IsNot Nothing Then
                   Return strItemDiagnostic
               Else
                   Return ""
               End If
           End Get
       End Property


       Public ReadOnly Property ItemScore(ByVal index As Integer) As Decimal
           Get
               Dim strItemScore As String = mobjFormVars("S" + index.ToString())
               If (Not String.IsNullOrEmpty(strItemScore)) AndAlso (Utility.IsStringNumeric(strItemScore)) Then
                   ' Convert.ToDecimal here uses the server's current culture, unlike DomcRandom's
                   ' invariant parse. Missing or non-numeric scores give 0.
                   Return Convert.ToDecimal(strItemScore)
               Else
                   Return 0
               End If
           End Get
       End Property


       Public ReadOnly Property ItemVisits(ByVal index As Integer, ByVal ItemType As String) As Integer
           Get
               Dim strValue As String = String.Empty
               ' The only branch is Case Else, so every item type reads V{index}. ItemType affects
               ' only that ToLowerInvariant runs on it.
               Select Case ItemType.ToLowerInvariant()
                   Case Else
                       strValue = "" & mobjFormVars("V" + index.ToString())
               End Select
               If (Utility.IsStringNumeric(strValue)) Then
                   Return Convert.ToInt32(strValue)
               Else
                   Return 0
               End If
           End Get
       End Property


       Public ReadOnly Property ItemReadOnly(ByVal index As Integer, ByVal ItemType As String) As Boolean
           Get
               Dim strValue As String = String.Empty
               Select Case ItemType.ToLowerInvariant()
                   Case Else 'this is for default display
                       ' Every type reads RO{index}.
                       strValue = "" & mobjFormVars("RO" + index.ToString())
               End Select

               If (Utility.IsStringNumeric(strValue)) Then
                   ' Any nonzero number means read-only. "0" is False, and so is any non-numeric
                   ' or missing value.
                   Return Convert.ToBoolean(Convert.ToInt32(strValue))
               Else
                   Return False
               End If
           End Get
       End Property

       Public ReadOnly Property Actions() As String
           Get
               ' Returns the Actions field, or "" when it is absent.
               Dim strActions As String = mobjFormVars("Actions")
               If strActions IsNot Nothing Then
                   Return strActions
               Else
                   Return ""
               End If
           End Get
       End Property

       Public ReadOnly Property Notes() As String
           Get
               ' Returns the Notes field, or "" when it is absent.
               Dim strNotes As String = mobjFormVars("Notes")
               If strNotes IsNot Nothing Then
                   Return strNotes
               Else
                   Return ""
               End If
           End Get
       End Property

       ''' <summary>
       ''' Leaves the form source unset, so callers must assign RequestObject, FormVars or
       ''' BackgroundSaveXml before reading any form property.
       ''' </summary>
       Public Sub New(ByVal testOptions As Long)
           MyBase.New()
           mlngTestOptions = testOptions
       End Sub
   End Class ' VELTADORRequest
