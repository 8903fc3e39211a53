''' <summary>
''' Exposes an Outlook exam task's state to COM script callers: scoring, per-category points, the
''' response, key/value variables, print-capture checks, resource strings and date helpers anchored
''' at the exam start. The constructor injects the storage, session, language, variables, printer,
''' option bits and start date. Friend setters let the host assign the Outlook application, reset
''' and read-only flags. Scripts raise scores through Award or set them directly, and the host reads
''' them back through the getters or GetPointsString. Writes through the default Variables property
''' are mirrored into ChangedVariables, so the host can tell which keys a script set.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class OutlookScriptInterface

    Private _isReset As Boolean = False
    Private _isReadOnly As Boolean = False
    Private _inActionInTimer As Boolean = False
    Private _outlookApplication As Microsoft.Office.Interop.Outlook.Application = Nothing
    ''' <summary>
    ''' Recorded actions that TheyDidAction searches by ID; ClearActions replaces the object, so a
    ''' reference taken earlier from Actions keeps the old contents.
    ''' </summary>
    Private _actions As Collection = New Collection()
    Private _specifiedTrappedActions As Collection = New Collection()
    Private _genericTrappedActions As Collection = New Collection()
    Private _action As Long
    Private _virtualPath As String
    Private _defaultContainer As String
    Private _extensiveLogging As Boolean = False
    Private _officeApplicationhWnd As Integer
    Private _numStarts As Integer
    Private _sessionId As String
    Private _officeApplicationType As MOS.OfficeApplicationIndicator
    ''' <summary>
    ''' Award raises both totals together, while setScore and setRawScore change one without the
    ''' other.
    ''' </summary>
    Private _score As Double = 0
    Private _rawScore As Double = 0
    Private _response As String = String.Empty
    Private _completed As Boolean = False
    ''' <summary>
    ''' Point totals keyed by category name; GetPointsString serializes them and ResetScore replaces
    ''' them with an empty dictionary.
    ''' </summary>
    Private _categories As New Dictionary(Of String, Double)
    Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
    Private _language As String = "ENU"
    Private _examStartDate As Date = Date.Now
    Private _mosPrinter As MOSPrinter = Nothing
    Private _container As String = String.Empty
    Private _formName As String = String.Empty
    ''' <summary>
    ''' When the constructor receives a dictionary it stores that same object, so writes through
    ''' Variables show up in the caller's dictionary.
    ''' </summary>
    Friend _variables As Dictionary(Of String, String) = Nothing
    Friend _changedVariables As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Invoked with a one-element object array holding a command name; calls are skipped while it
    ''' is Nothing.
    ''' </summary>
    Friend _engineCallback As EngineCallbackSub = Nothing ' pointer to the engine's callback method
    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0

    Public Sub LogActivity(message As String)
        Logging.LogActivity(message)
    End Sub

    Friend Property DefaultContainer() As String
        Get
            Return _defaultContainer
        End Get
        Set(ByVal value As String)
            _defaultContainer = value
        End Set
    End Property

    Public Property ExtensiveLogging() As Boolean
        Get
            Return _extensiveLogging
        End Get
        Set(ByVal value As Boolean)
            _extensiveLogging = value
        End Set
    End Property

    Public Property IsReset() As Boolean
        Get
            Return _isReset
        End Get
        Friend Set(value As Boolean)
            _isReset = value
        End Set
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
        Friend Set(ByVal value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    Public Property NumStarts() As Integer
        Get
            Return _numStarts
        End Get
        Friend Set(ByVal value As Integer)
            _numStarts = value
        End Set
    End Property

    ''' <summary>
    ''' Universal registry read of HKCU
    ''' </summary>
    Public Function RegRead(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
        Return MOS.RegRead(keyName, valueName, defaultValue)
    End Function
    ''' <summary>
    ''' Universal registry write of HKCU
    ''' </summary>
    Public Sub RegWrite(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
        MOS.RegWrite(keyName, valueName, value)
    End Sub

    Public Function NormalizeString(s As String) As String
        Return s.Normalize()
    End Function

    Public Function NormalizeIndexOf(s As String, subStr As String) As Integer
        ' Both strings are normalized to the same Unicode form, so a precomposed "é" is found
        ' inside text that spells it with a combining accent; the result is -1 when there is no
        ' match.
        Return s.Normalize().IndexOf(subStr.Normalize())
    End Function

    Public Property SessionId() As String
        Get
            Return _sessionId
        End Get
        Friend Set(ByVal value As String)
            _sessionId = value
        End Set
    End Property

    Public Function ToPoints(str As String) As Double
        Return 0.0R
    End Function

    Public Function GetPointsString() As String
        ' Serializes a snapshot of the current raw score, score and category map into one JSON
        ' string.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(New ScoreReturn() With {.RawScore = _rawScore, .Score = _score, .Categories = _categories})
    End Function
    ''' <summary>
    ''' Points add to Score, RawScore and the category given.
    ''' Example: Award(2, "A") then Award(3, "A") leaves Score 5 and A = 5.
    ''' </summary>
    Public Sub Award(Points As Double, Optional Category As String = "")
        _score += Points
        _rawScore += Points
        ' A Nothing or empty category raises only the two totals.
        If String.IsNullOrEmpty(Category) = False Then
            If _categories.ContainsKey(Category) Then
                _categories(Category) += Points
            Else
                _categories.Add(Category, Points)
            End If
        End If
    End Sub

    Public ReadOnly Property OfficeApplicationName() As String
        Get
            Return "Outlook"
        End Get
    End Property

    Public ReadOnly Property Actions() As Collection
        Get
            Return _actions
        End Get
    End Property

    Public ReadOnly Property OfficeApplicationType() As MOS.OfficeApplicationIndicator
        Get
            Return MOS.OfficeApplicationIndicator.Outlook
        End Get
    End Property

    Public Property hwndOfficeApplication() As Integer
        Get
            Return _officeApplicationhWnd
        End Get
        Set(value As Integer)
            _officeApplicationhWnd = value
        End Set
    End Property

    Public ReadOnly Property Application() As Microsoft.Office.Interop.Outlook.Application
        Get
            Return _outlookApplication
        End Get
    End Property

    Public Property OfficeApplication() As Microsoft.Office.Interop.Outlook.Application
        Get
            Return _outlookApplication
        End Get
        Friend Set(ByVal value As Microsoft.Office.Interop.Outlook.Application)
            _outlookApplication = value
        End Set
    End Property

    Public ReadOnly Property IsTerminalServer() As Boolean
        Get
            Return MOS.IsTerminalServicesEnabled()
        End Get
    End Property

    Public Function QueryString(urid As String) As String
        If String.IsNullOrEmpty(urid) = False Then
            ' A urid containing a slash or backslash is used as a full path. A bare urid such as
            ' "Q1" with default container "Tasks" becomes "Tasks/Q1". With no default container it
            ' falls through to an empty string.
            If urid.Contains("\") OrElse urid.Contains("/") Then
                Return MOS.GetResourceString(_veltadorStorage, urid, _language, String.Empty)
            Else
                If String.IsNullOrEmpty(_defaultContainer) = False Then
                    Return MOS.GetResourceString(_veltadorStorage, _defaultContainer & "/" & urid, _language, String.Empty)
                End If
            End If
        End If
        Return String.Empty ' default for all cases not satisfied
    End Function

    Public Sub setScore(Score As Double)
        _score = Score
    End Sub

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
        ' The completed flag follows the response: whitespace-only or empty text marks the task as
        ' not completed.
        If String.IsNullOrWhiteSpace(Response) = False Then
            _completed = True
        Else
            _completed = False
        End If
    End Sub

    Public Function getResponse() As String
        Return _response
    End Function

    Friend Sub ClearActions()
        _actions = New Collection()
        ' _genericTrappedActions is not replaced here.
        _specifiedTrappedActions = New Collection()
    End Sub

    Public Function TheyDidAction(code As Long) As Boolean
        For Each action As Object In _actions

            ' ID is read late-bound, so each stored item must expose an ID member or this throws
            ' at run time; the first match returns, and an empty collection gives False.
            If action.ID = code Then
                Return True
            End If

        Next

        Return False
    End Function

    Public Sub ResetScore()
        _score = 0.0R
        _rawScore = 0.0R
        _categories = New Dictionary(Of String, Double)
    End Sub

    Public Property VirtualPath() As String
        Get
            Return _virtualPath
        End Get
        Friend Set(ByVal value As String)
            _virtualPath = value
        End Set
    End Property

    Public ReadOnly Property UserInterface() As Object
        Get
            Return Nothing
        End Get
    End Property

    Public Sub Yield()
        MOS.SafeSleep(1)
    End Sub

    Public Function PrintFileExists() As Boolean
        ' Every print-capture member falls back when no printer was supplied: False, 0, the
        ' current time, an empty string, or no action for the delete.
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.DoesCaptureFileExist()
        End If
        Return False
    End Function

    Public Function PrintFileSize() As Integer
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileSize
        End If
        Return 0
    End Function

    Public Function PrintFileDateTime() As Date
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileDateTime
        End If
        Return Date.Now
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

    Default Public Property Variables(variableKey As String) As String
        Get
            ' A missing key and a key stored with an empty value both read as an empty string.
            If _variables.ContainsKey(variableKey) Then
                Return _variables(variableKey)
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            ' The setter adds or overwrites the key in both _variables and _changedVariables,
            ' which the constructor always creates.
            If _variables.ContainsKey(variableKey) = False Then
                _variables.Add(variableKey, value)
            Else
                _variables(variableKey) = value
            End If
            If _changedVariables.ContainsKey(variableKey) = False Then
                _changedVariables.Add(variableKey, value)
            Else
                _changedVariables(variableKey) = value
            End If
        End Set
    End Property

    Public ReadOnly Property DebugMode() As Boolean
        Get
            ' True only when bit value 262144 is set in the test override flags.
            Return (_testOverrides And 262144L) = 262144L
        End Get
    End Property

    Public Sub ShowTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"ShowTransitionScreen"})
        End If
    End Sub

    Public Sub HideTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"HideTransitionScreen"})
        End If
    End Sub

    ''' <summary>
    '''  Returns the container of the Note Item
    ''' </summary>
    Public ReadOnly Property TestContainer() As String
        Get
            Return _container
        End Get
    End Property
    ''' <summary>
    '''     Returns the form code from NoteItem.InternalName
    ''' </summary>
    Public ReadOnly Property FormName() As String
        Get
            Return _formName
        End Get
    End Property
    ''' <summary>
    ''' Returns the exam start date 
    ''' </summary>
    Public ReadOnly Property ExamStartDate() As Long
        Get
            ' Ticks divided by ticks per millisecond gives milliseconds since 0001-01-01 UTC.
            ' Subtracting 62135596800000 (719162 days × 86400000 ms) rebases the result to
            ' 1970-01-01 UTC. A start date of Unspecified kind is treated as local time by
            ' ToUniversalTime.
            Return CLng(_examStartDate.ToUniversalTime().Ticks / TimeSpan.TicksPerMillisecond - 62135596800000L)
        End Get
    End Property
    ''' <summary>
    ''' Calculates date using the exam start date as anchor. wkDay (0-6) specifies day of week to return; addDays will add additional days to the return date
    ''' </summary>
    Public Function CalculateDate(wkDay As Integer, Optional addDays As Integer = 0) As Double
        Dim dt As DateTime = _examStartDate
        ' For example, if the exam starts on a Monday, wkDay 1 (Monday) lands 7 days later and
        ' wkDay 3 (Wednesday) lands 2 days later. A value outside 0–6 skips the search and only
        ' adds addDays. The time of day of the start date is kept in the OLE Automation date
        ' returned.
        If wkDay >= 0 AndAlso wkDay <= 6 Then
            ' if wkDay is in the range of 0-6, starting with the exam start date's day of week as current day
            Dim dow As DayOfWeek = CType(wkDay, DayOfWeek)
            ' advance to the next occurrence of wkDay, always advancing at least one day
            Do
                dt = dt.AddDays(1)
            Loop While dt.DayOfWeek <> dow
        End If
        dt = dt.AddDays(addDays)
        Return dt.ToOADate()
    End Function


    Public Function ConvertString(str As String, conversion As Integer, Optional localeID As Integer = 0) As String
        ' The integer is passed straight through as VbStrConv flags, so script callers can use
        ' numeric codes; combinations that StrConv rejects throw from that call.
        Return StrConv(str, CType(conversion, VbStrConv), localeID)
    End Function

    Public Sub New(ByVal veltadorStorage As VELTADOR.Storage.IStorage, ByVal sessionId As String, testContainer As String, formName As String, ByVal language As String,
                   ByVal variables As Dictionary(Of String, String), ByVal myPrinter As MOSPrinter, ByVal totalStarts As Integer,
                   ByVal testOptions As Long, ByVal testOverrides As Long,
                   examStartDate As Date)


        ' CType requires the concrete VELTADOR.Storage.Storage type; any other IStorage
        ' implementation throws InvalidCastException here.
        _veltadorStorage = CType(veltadorStorage, VELTADOR.Storage.Storage)
        _sessionId = sessionId
        _language = language
        _examStartDate = examStartDate

        ' Falls back to an empty dictionary, so the Variables getter and setter never meet
        ' Nothing.
        If variables IsNot Nothing Then
            _variables = variables
        Else
            _variables = New Dictionary(Of String, String)
        End If
        ' _variables contains both the external variables and the computed score, response and other variables
        _changedVariables = New Dictionary(Of String, String)
        ' May be Nothing, in which case the print-capture members return their fallbacks.
        _mosPrinter = myPrinter
        _numStarts = totalStarts
        _testOptions = testOptions
        _testOverrides = testOverrides
        _container = testContainer
        _formName = formName
    End Sub
End Class
