' Gives exam scripts a COM-visible object for a Word task. It holds the Word Application handle,
' score totals with per-category points, a response with its completion flag, and script variables
' with a separate record of the ones changed. The constructor receives storage, session, language,
' variables, printer, start count and test flags. The Word application, reset and read-only state
' and virtual path are set later through Friend setters. Scoring calls feed GetPointsString, which
' serializes the totals to JSON. Resource lookups go through MOS.GetResourceString with the
' configured language, print checks go to the printer if one was supplied, and transition-screen
' requests go to the engine callback.
Imports System.IO
Imports Microsoft.Win32

Imports OBVOTIX.WinAPI.WinAPI
Imports System.Runtime.InteropServices

Imports Microsoft.Office
Imports MOS = OBVOTIX.MOS2016.MOS

'Word references
Imports WordAPI = Microsoft.Office.Interop.Word
Imports VELTADOR.Storage
Imports Newtonsoft.Json
Imports ITS.Scripting

''' <summary>
''' Allows for creating a word script interface for scripting
''' </summary>
<ComVisible(True)>
Public Class WordScriptInterface

	'ScriptInterface variable
	Private _isReadOnly As Boolean = False
	Private _isReset As Boolean = False
	Private _actionInTimer As Boolean = False
	Private _wordApplication As WordAPI.Application = Nothing
	''' <summary>
	''' Holds late-bound action objects that TheyDidAction matches by their ID member; ClearActions
	''' swaps in a new collection, so references taken earlier through Actions keep the old items.
	''' </summary>
	Private _actions As New Collection
	Private _specifiedTrappedActions As New Collection
	Private _genericTrappedActions As New Collection
	Private _action As Long
	Private _virtualPath As String
	Private _defaultContainer As String
	Private _extensiveLogging As Boolean = False
	Private _officeApplicationhWnd As Integer
	Private _numStarts As Integer
	Private _sessionId As String

	Private _officeApplicationType As MOS.OfficeApplicationIndicator
	' Scoring
	Private _score As Double = 0
	Private _rawScore As Double = 0
	''' <summary>
	''' _response and _completed change together in setResponse: completion is true only while the
	''' response has non-whitespace text.
	''' </summary>
	Private _response As String = String.Empty
	Private _completed As Boolean = False
	''' <summary>
	''' Per-category point totals built by Award and replaced with an empty dictionary by
	''' ResetScore.
	''' </summary>
	Private _categories As New Dictionary(Of String, Double)

	' Resources
	Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
	''' <summary>
	''' Overwritten by the constructor and passed to every resource lookup in QueryString.
	''' </summary>
	Private _language As String = "ENU"
	''' <summary>
	''' ReadOnly but assigned in the constructor, which the language permits; ExamStartDate and
	''' CalculateDate both start from it.
	''' </summary>
	Private ReadOnly _examStartDate As DateTime = DateTime.Now

	'Printing
	Private _mosPrinter As MOSPrinter = Nothing

	'Variables
	Friend _variables As Dictionary(Of String, String) = Nothing
	''' <summary>
	''' Records only keys written through the default Variables property since construction, each
	''' with its latest value.
	''' </summary>
	Friend _changedVariables As Dictionary(Of String, String) = Nothing
	''' <summary>
	''' Invoked with a one-element array naming the screen request; when it is Nothing, the
	''' transition requests do nothing.
	''' </summary>
	Friend _engineCallback As EngineCallbackSub = Nothing
	Private ReadOnly _container As String = String.Empty
	Private ReadOnly _formName As String = String.Empty
	Private ReadOnly _testOptions As Int64 = 0
	''' <summary>
	''' Bit flags from the constructor; DebugMode reads one bit of them.
	''' </summary>
	Private ReadOnly _testOverrides As Int64 = 0


	Public Sub LogActivity(message As String)
		Logging.LogActivity(message)
	End Sub

#Region "Script Object Variables"

	Friend Property DefaultContainer As String
		Get
			Return _defaultContainer
		End Get
		Set(value As String)
			_defaultContainer = value
		End Set
	End Property

	Public Property ExtensiveLogging As Boolean
		Get
			Return _extensiveLogging
		End Get
		Set(value As Boolean)
			_extensiveLogging = value
		End Set
	End Property

#End Region

#Region "Script Object Properties"

	''' <summary>
	''' Returns true if the object is re-entering after an exit
	''' </summary>
	Public Property IsReset As Boolean
		Get
			Return _isReset
		End Get
		Friend Set(value As Boolean)
			_isReset = value
		End Set
	End Property

	''' <summary>
	''' Returns true if the object is in read only mode
	''' </summary>
	Public Property IsReadOnly As Boolean
		Get
			Return _isReadOnly
		End Get
		Friend Set(value As Boolean)
			_isReadOnly = value
		End Set
	End Property

	''' <summary>
	''' Returns number of starts
	''' </summary>
	Public Property NumStarts As Integer
		Get
			Return _numStarts
		End Get
		Friend Set(value As Integer)
			_numStarts = value
		End Set
	End Property

	''' <summary>
	''' Reads a value from the specified registry key path
	''' </summary>
	''' <param name="keyName"></param>
	''' <param name="valueName"></param>
	''' <param name="defaultValue"></param>
	Public Function RegRead(keyName As String, valueName As String, defaultValue As Object) As Object
		Return MOS.RegRead(keyName, valueName, defaultValue)
	End Function

	''' <summary>
	''' Writes a value to the specified registry key path
	''' </summary>
	''' <param name="keyName"></param>
	''' <param name="valueName"></param>
	''' <param name="value"></param>
	Public Sub RegWrite(keyName As String, valueName As String, value As Object)
		MOS.RegWrite(keyName, valueName, value)
	End Sub

	Public Function NormalizeString(s As String) As String
		' String.Normalize with no argument uses Unicode form C, so composed and decomposed
		' spellings of the same text come out alike.
		Return s.Normalize()
	End Function

	Public Function NormalizeIndexOf(s As String, subStr As String) As Integer
		' Both strings are normalized so accented characters match whichever form each side used;
		' returns -1 when the substring is not found.
		Return s.Normalize.IndexOf(subStr.Normalize)
	End Function

	Public Property SessionId As String
		Get
			Return _sessionId
		End Get
		Friend Set(value As String)
			_sessionId = value
		End Set
	End Property

	Public Function ToPoints(str As String) As Double
		'parses and converts a string to points
		Dim val As String = str.Substring(0, str.Length - 2)
		Dim unit As String = str.Substring(str.Length - 2).ToUpperInvariant

		Select Case unit
			Case "IN"
				Return _wordApplication.InchesToPoints(CSng(val))
			Case "CM"
				Return _wordApplication.CentimetersToPoints(CSng(val))
			Case "MM"
				Return _wordApplication.MillimetersToPoints(CSng(val))
			' Any other unit, including "pt", gives 0 instead of an error; the recognized units
			' need _wordApplication to be set.
			Case Else
				Return 0
		End Select
	End Function

	Public Function GetPointsString() As String
		' Only the score, raw score and categories go into the JSON; the response and completion
		' flag are not included.
		Dim scoring As ScoreReturn = New ScoreReturn

		' Add observed values
		scoring.RawScore = _rawScore
		scoring.Score = _score
		scoring.Categories = _categories
		Return JsonConvert.SerializeObject(scoring)
	End Function

	''' <summary>
	''' Score, raw score and the award's category all add up every award, so Award(2, "A") then
	''' Award(3, "A") leaves the category and the totals at 5.
	''' </summary>
	Public Sub Award(Points As Double, Optional Category As String = "")
		_score += Points
		_rawScore += Points
		' An empty or missing category changes only the two totals.
		If Not String.IsNullOrEmpty(Category) Then
			If _categories.ContainsKey(Category) Then
				_categories(Category) += Points
			Else
				_categories.Add(Category, Points)
			End If
		End If
	End Sub

#End Region

#Region "Script Object Actions"

	Public ReadOnly Property OfficeApplicationName As String
		Get
			Return "Word"
		End Get
	End Property

	''' <summary>
	''' Gets a collection of strings containing the actions performed by the user
	''' </summary>
	Public ReadOnly Property Actions As Collection
		Get
			Return _actions
		End Get
	End Property

	''' <summary>
	''' Gets the office application being run
	''' </summary>
	Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator
		Get
			Return MOS.OfficeApplicationIndicator.Word
		End Get
	End Property

	''' <summary>
	''' Gets or sets the window handle of the office application
	''' </summary>
	Public Property hwndOfficeApplication As Integer
		Get
			Return _officeApplicationhWnd
		End Get
		Set(ByVal Value As Integer)
			_officeApplicationhWnd = Value
		End Set
	End Property

	''' <summary>
	''' Allows access to the application object
	''' </summary>
	Public ReadOnly Property Application As WordAPI.Application
		Get
			Return _wordApplication
		End Get
	End Property

	''' <summary>
	''' Returns the same field as Application; only Friend code can replace it.
	''' </summary>
	Public Property OfficeApplication As WordAPI.Application
		Get
			Return _wordApplication
		End Get
		Friend Set(value As WordAPI.Application)
			_wordApplication = value
		End Set
	End Property

	Public ReadOnly Property IsTerminalServer As Boolean
		Get
			Return MOS.IsTerminalServicesEnabled()
		End Get
	End Property

	''' <summary>
	''' Loads a resource string by the supplied id
	''' </summary>
	''' <param name="urid"></param>
	Public Function QueryString(urid As String) As String
		If Not String.IsNullOrEmpty(urid) Then
			' An id with either slash is taken as a full path; a bare id is prefixed, so "Q1" with
			' default container "Task3" looks up "Task3/Q1". An empty id, or a bare id with no
			' default container, gives an empty string.
			If urid.Contains("\") OrElse urid.Contains("/") Then
				Return MOS.GetResourceString(_veltadorStorage, urid, _language, String.Empty)
			ElseIf Not String.IsNullOrEmpty(_defaultContainer) Then
				Return MOS.GetResourceString(_veltadorStorage, _defaultContainer + "/" + urid, _language, String.Empty)
			End If
		End If

		Return String.Empty
	End Function

	''' <summary>
	''' Sets the Score
	''' </summary>
	''' <param name="Score">The Score to set the Score Value to</param>
	Public Sub setScore(Score As Double)
		' Changes only _score, so afterwards the score and raw score in GetPointsString can
		' differ, and category totals are left as they were.
		_score = Score
	End Sub

	''' <summary>
	''' Gets the Score
	''' </summary>
	''' <returns>The Score</returns>
	Public Function getScore() As Double
		Return _score
	End Function

	Public Sub setRawScore(RawScore As Double)
		_rawScore = RawScore
	End Sub

	Public Function getRawScore() As Double
		Return _rawScore
	End Function

	Public Sub setResponse(Response As String)
		_response = Response
		If Not String.IsNullOrWhiteSpace(Response) Then
			_completed = True
		Else
			_completed = False
		End If
	End Sub

	Public Function getResponse() As String
		Return _response
	End Function

	''' <summary>
	''' Clears the action collection
	''' </summary>
	Friend Sub ClearActions()
		' Only the action and specified-trapped collections are replaced.
		_actions = New Collection
		_specifiedTrappedActions = New Collection
	End Sub

	''' <summary>
	''' Returns true if the type of action occurred
	''' </summary>
	''' <param name="code">The code to check if it occurred</param>
	Public Function TheyDidAction(code As Long) As Boolean
		Dim result As Boolean = False

		' Access to ID is late-bound, so each item needs an ID member; the loop stops at the first
		' match.
		For Each itm As Object In _actions
			If itm.ID = code Then
				result = True
				Exit For
			End If
		Next
		Return result
	End Function

	''' <summary>
	''' Resets the score to zero
	''' </summary>
	Public Sub ResetScore()
		' Zeroes both totals and drops all categories; the response and completion flag are kept.
		_score = 0
		_rawScore = 0
		_categories = New Dictionary(Of String, Double)
	End Sub

	Public Property VirtualPath As String
		Get
			Return _virtualPath
		End Get
		Friend Set(value As String)
			_virtualPath = value
		End Set
	End Property

	Public ReadOnly Property UserInterface As Object
		Get
			Return Nothing
		End Get
	End Property

	Public Sub Yield()
		' Calls MOS.SafeSleep with 1 so a script can pause briefly between steps.
		MOS.SafeSleep(1)
	End Sub

	Public Function PrintFileExists() As Boolean
		' When no printer was supplied, each print helper returns a neutral value: False, 0, the
		' current time, or an empty string, and DeletePrintFile does nothing.
		If _mosPrinter IsNot Nothing Then
			Return _mosPrinter.DoesCaptureFileExist()
		End If
		Return False
	End Function

	Public Function PrintFileSize() As Integer
		If _mosPrinter IsNot Nothing Then
			Return _mosPrinter.GetCaptureFileSize()
		End If
		Return 0
	End Function

	Public Function PrintFileDateTime() As DateTime
		If _mosPrinter IsNot Nothing Then
			Return _mosPrinter.GetCaptureFileDateTime()
		End If
		' With no printer this is the current time, not a file time.
		Return DateTime.Now
	End Function

	Public Function PrintFileContainsText(strTextToFind As String, Optional blnCaseSensitive As Boolean = False) As Boolean
		If _mosPrinter IsNot Nothing Then
			Return _mosPrinter.DoesCaptureFileContain(strTextToFind, blnCaseSensitive)
		End If
		Return False
	End Function

	Public Sub DeletePrintFile()
		If _mosPrinter IsNot Nothing Then
			_mosPrinter.DeleteCaptureFile()
		End If
	End Sub

	Public Function PrintFileContents() As String
		If _mosPrinter IsNot Nothing Then
			Return _mosPrinter.GetCaptureFileContents()
		End If
		Return String.Empty
	End Function

	Public ReadOnly Property ChangedVariables() As Dictionary(Of String, String)
		Get
			Return _changedVariables
		End Get
	End Property

	Default Public Property Variables(ByVal variableKey As String) As String
		Get
			' A missing key and a key stored with an empty value both read back as an empty
			' string; a Nothing key throws.
			If _variables.ContainsKey(variableKey) Then
				Return _variables(variableKey)
			End If
			Return String.Empty
		End Get
		Set(value As String)
			' Each write goes to both dictionaries, so ChangedVariables shows what the script set.
			' If the constructor was given a dictionary, writes land in that same object the
			' caller holds.
			If Not _variables.ContainsKey(variableKey) Then
				_variables.Add(variableKey, value)
			Else
				_variables.Item(variableKey) = value
			End If

			If Not _changedVariables.ContainsKey(variableKey) Then
				_changedVariables.Add(variableKey, value)
			Else
				_changedVariables.Item(variableKey) = value
			End If
		End Set
	End Property

	Public ReadOnly Property DebugMode As Boolean
		Get
			' True only when that single bit is set in the test overrides; other bits have no
			' effect here.
			Return (_testOverrides And 262144L) = 262144L
		End Get
	End Property

	Public Sub ShowTransitionScreen()
		If _engineCallback IsNot Nothing Then
			' The engine receives only the command name; nothing is returned to the script.
			_engineCallback.Invoke(New Object() {"ShowTransitionScreen"})
		End If
	End Sub

	Public Sub HideTransitionScreen()
		If _engineCallback IsNot Nothing Then
			_engineCallback.Invoke(New Object() {"HideTransitionScreen"})
		End If
	End Sub

	Public ReadOnly Property TestContainer As String
		Get
			Return _container
		End Get
	End Property

	Public ReadOnly Property FormName As String
		Get
			Return _formName
		End Get
	End Property

	Public ReadOnly Property ExamStartDate As Long
		Get
			' The start time is converted to UTC, turned into milliseconds from DateTime's zero
			' point, and shifted by the constant to milliseconds since the Unix epoch. The
			' floating division is rounded by CLng.
			Return CLng(_examStartDate.ToUniversalTime.Ticks / TimeSpan.TicksPerMillisecond - 62135596800000)
		End Get
	End Property

	Public Function CalculateDate(wkDay As Integer, Optional ByVal addDays As Integer = 0) As Double
		' The time of day of the exam start is kept in the result.
		Dim result As DateTime = _examStartDate

		' 0 to 6 map to DayOfWeek Sunday through Saturday. The loop adds at least one day, so
		' asking for the start's own weekday gives the date a week later; for a Monday start with
		' wkDay 1, the result is 7 days on.
		If wkDay >= 0 AndAlso wkDay <= 6 Then
			Dim wd As DayOfWeek = CType(wkDay, DayOfWeek)
			Do
				result = result.AddDays(1)
			Loop While result.DayOfWeek <> wd
		End If

		' Applied after the weekday search, or straight to the start date when wkDay is out of
		' range; negative values move backward.
		result = result.AddDays(addDays)

		' Returned as an OLE Automation date, a day count stored as a Double.
		Return result.ToOADate
	End Function

	Public Function ConvertString(str As String, conversion As Integer, Optional ByVal localeID As Integer = 0) As String
		' The integer is cast to VbStrConv flags, so combined flag values pass through to StrConv
		' unchanged.
		Return StrConv(str, CType(conversion, VbStrConv), localeID)
	End Function

#End Region

#Region "Constructor and Destructor"

	Public Sub New(veltadorStorage As IStorage, sessionId As String, testContainer As String, formName As String, language As String, variables As Dictionary(Of String, String), myPrinter As MOSPrinter, totalStarts As Integer, testOptions As Int64, testOverrides As Int64, examStartDate As DateTime)
		' The cast requires the concrete Storage type; any other IStorage implementation throws
		' InvalidCastException here.
		_veltadorStorage = CType(veltadorStorage, VELTADOR.Storage.Storage)
		_sessionId = sessionId
		_language = language
		_examStartDate = examStartDate

		If variables IsNot Nothing Then
			' The caller's dictionary is kept, not copied.
			_variables = variables
		Else
			_variables = New Dictionary(Of String, String)()
		End If

		' Starts empty on each construction, so ChangedVariables lists only this session's writes.
		_changedVariables = New Dictionary(Of String, String)()

		_mosPrinter = myPrinter
		_numStarts = totalStarts

		_testOptions = testOptions
		_testOverrides = testOverrides
		_container = testContainer
		_formName = formName
	End Sub

#End Region

End Class 'WordScriptInterface
