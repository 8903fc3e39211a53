Imports ITS.Packages
Imports ITS.Scripting
Imports VELTADOR.Storage
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports BRIDATOR.Utilities.Names
Imports BRIDATOR.Utilities
Imports BRIDATOR.Utilities.Files
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports OBVOTIX.Utilities

' ReSharper disable InconsistentNaming
<ComVisible(True)>
Public Class AccessScriptInterface
    ''' <summary>
    ''' Script-facing object handed to exam scripts for an Access item. It is ComVisible so the
    ''' script host can call its public members. PowerPointScriptInterface repeats these members
    ''' one for one, so a change here usually needs the same change there.
    ''' </summary>
    Private _isReset As Boolean = False
    Private _isReadOnly As Boolean = False
    Private _inActionInTimer As Boolean = False
    Private _accessApplication As Microsoft.Office.Interop.Access.Application = Nothing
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
    ''' <summary>
    ''' Award raises both totals together, but setScore and setRawScore each change only their
    ''' own, so the two totals can differ.
    ''' </summary>
    Private _score As Double = 0
    Private _rawScore As Double = 0
    Private _response As String = String.Empty
    Private _completed As Boolean = False
    Private _categories As New Dictionary(Of String, Double)

    Public Sub LogActivity(ByVal message As String)
        Logging.LogActivity(message)
    End Sub

#Region "Script Control Properties"
    ''' <summary>
    ''' Default Container for resources.
    ''' </summary>
    Friend Property DefaultContainer() As String
        Get
            Return _defaultContainer
        End Get
        Set(ByVal value As String)
            _defaultContainer = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on extensive logging for activity
    ''' </summary>
    Public Property ExtensiveLogging() As Boolean
        Get
            Return _extensiveLogging
        End Get
        Set(ByVal value As Boolean)
            _extensiveLogging = value
        End Set
    End Property

#End Region

#Region "Reset and ReadOnly Properties"

    ''' <summary>
    ''' Gets whether or not a reset has been requested.
    ''' </summary>
    Public Property IsReset() As Boolean
        Get
            Return _isReset
        End Get
        Friend Set(ByVal value As Boolean)
            _isReset = value
        End Set
    End Property

    ''' <summary>
    ''' Used to turn on Read Only Script Mode.
    ''' </summary>
    Public Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
        Friend Set(ByVal value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Set/get number of starts for a test form
    ''' </summary>
    Public Property NumStarts As Integer
        Get
            Return _numStarts
        End Get
        Friend Set(ByVal value As Integer)
            _numStarts = value
        End Set
    End Property

#End Region

#Region "Scripting Properties and Helpers"
    Public Function RegRead(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
        Return MOS.RegRead(keyName, valueName, defaultValue)
    End Function

    Public Sub RegWrite(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
        MOS.RegWrite(keyName, valueName, value)
    End Sub

    ''' <summary>
    ''' Normalizes a string so that it can be used for indexOf and replace tasks
    ''' </summary>
    Public Function NormalizeString(ByVal s As String) As String
        ' Normalize() uses Unicode form C, so a precomposed letter and the same letter spelled
        ' as base plus combining mark compare equal afterwards. A null s throws.
        Return s.Normalize()
    End Function

    ''' <summary>
    ''' Normalize and find
    ''' </summary>
    Public Function NormalizeIndexOf(s As String, subStr As String) As Integer
        ' Both sides go to form C before the search. Otherwise an "é" typed as e plus a
        ' combining accent would not be found in text holding the single-code-point "é".
        ' IndexOf(String) is culture-sensitive, returns -1 when nothing is found and returns 0
        ' for an empty subStr.
        Return s.Normalize().IndexOf(subStr.Normalize())
    End Function

    ''' <summary>
    ''' Returns the current session id
    ''' </summary>
    Public Property SessionId() As String
        Get
            Return _sessionId
        End Get
        Friend Set(ByVal value As String)
            _sessionId = value
        End Set
    End Property

    Public Function ToPoints(ByVal str As String) As Double
        Return 0.0
    End Function

    ''' <summary>
    ''' Safely returns a points object of the model:
    ''' { "Score" : number, "RawScore" : <number>,"Categories":{ "Category1Name" : number, "Category2Name" : number, "Category3Name" : number } 
    ''' </summary>
    ''' <returns>Points Object</returns>
    Public Function GetPointsString() As String
        ' Serializes the totals and categories as they stand at this moment. The categories
        ' dictionary becomes a JSON object keyed by category name, e.g.
        ' "Categories":{"Formatting":2}.
        Return JsonConvert.SerializeObject(New ScoreReturn() With {
                                            .RawScore = _rawScore,
                                            .Score = _score,
                                            .Categories = _categories})
    End Function

    ''' <summary>
    ''' Awards points
    ''' </summary>
    ''' <param name="Points"></param>
    Public Sub Award(ByVal Points As Double, Optional Category As String = "")
        ' Both totals take Points whatever the category, so a negative value lowers them.
        _score += Points
        _rawScore += Points

        ' A null or empty category changes only the totals.
        If Not String.IsNullOrEmpty(Category) Then
            If Me._categories.ContainsKey(Category) Then
                Me._categories.Item(Category) += Points
            Else
                Me._categories.Add(Category, Points)
            End If
        End If

    End Sub

#End Region

#Region "Expose MOS scripting variables from OBVOTIXScriptInterface"

    '---------------------------------------------------------------------------------------------------
    ' 
    '      B              N
    ' EEEEEE GGGGGGG IIIII NNN   NN PPPPPP  RRRRRR   OOOOO   XX XX 
    ' EE     GG        I   NNNN  NN PP   PP RR   RR OO   OO   XXX  
    ' EEEE   GG GGG    I   NN NN NN PPPPPP  RRRRRR  OO   OO   XXX  
    ' EE     GG   GG   I   NN  NNNN PP      RR  RR  OO   OO  XX XX 
    ' EEEEEE  GGGGGG IIIII NN   NNN PP      RR   RR  OOO0O  XX  XX 
    ' 
    '---------------------------------------------------------------------------------------------------

#Region "Variable Properties and Helpers"
    ''' <summary>
    ''' Gets an incrementing unique Action code. Action Codes are longs that are typically
    ''' user defined and available to the user application to track the type of action completed.
    ''' In this case, they are defined on the MOS engine and are hidden from the app, as well as
    ''' not being user defined. This allows the App to display information to the user about
    ''' the Action while allowing the MOS Engine to track what action has occurred. Action Codes
    ''' include such items as "Menu Selected", "Dialog Box Canceled", "Chart created", etc.
    ''' </summary>
    Public ReadOnly Property Actions() As Collection
        Get
            Return _actions
        End Get
    End Property

    ''' <summary>
    ''' Get the application Registry Name
    ''' </summary>
    Public ReadOnly Property OfficeApplicationName As String
        Get
            Return ("Access")
        End Get
    End Property

    ''' <summary>
    ''' Get the application Office Name ID as defined in OfficeApplicationIdx
    ''' </summary>
    Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator
        Get
            Return MOS.OfficeApplicationIndicator.Access
        End Get
    End Property

    ''' <summary>
    ''' Handle to office application top most window
    ''' </summary>
    Public Property hwndOfficeApplication() As Integer
        Get
            Return _officeApplicationhWnd
        End Get
        Set(value As Integer)
            _officeApplicationhWnd = value
        End Set
    End Property

    ''' <summary>
    ''' The Access Application Object; provides access to all Access objects
    ''' </summary>
    Public ReadOnly Property Application() As Microsoft.Office.Interop.Access.Application
        Get
            Return _accessApplication
        End Get
    End Property

    ''' <summary>
    ''' Original name for Access Object model access variable, same as current Application property
    ''' </summary>
    Public Property OfficeApplication() As Microsoft.Office.Interop.Access.Application
        Get
            Return _accessApplication
        End Get
        Friend Set(ByVal value As Microsoft.Office.Interop.Access.Application)
            _accessApplication = value
        End Set
    End Property

    ''' <summary>
    ''' Check if machine running on terminal server
    ''' </summary>
    Public ReadOnly Property IsTerminalServer() As Boolean
        Get
            Return MOS.IsTerminalServicesEnabled()
        End Get
    End Property

#End Region

#Region "Resource Query Functions"

    ''' <summary>
    '''  Returns a resource identified by the specified URID
    ''' </summary>
    ''' <param name="urid"></param>
    ''' <remarks>
    ''' Used to retrieve resource references by language ID
    ''' If a string begins with a "/" that indicates a root based URL
    ''' for the storage, rather than a qualifier for current session
    '''</remarks>
    Public Function QueryString(ByVal urid As String) As String

        'Safest if we trap for an empty URID here and return empty string
        If String.IsNullOrEmpty(urid) = False Then ' see if we have a valid string
            ' Any slash or backslash means the caller gave a full path, so the default
            ' container is not prepended.
            If urid.Contains("\") OrElse urid.Contains("/") Then ' we already have a full URID
                Return MOS.GetResourceString(_veltadorStorage, urid, _language, String.Empty)

            ElseIf (String.IsNullOrEmpty(_defaultContainer) = False) Then ' make sure we have a default container for the test
                ' A bare name is looked up under the default container, e.g. container "Q1"
                ' and urid "Title" give "Q1/Title".
                Return MOS.GetResourceString(_veltadorStorage, _defaultContainer & "/" & urid, _language, String.Empty)

            End If
        End If
        ' Reached for an empty urid, and for a bare name when no default container has been
        ' set.
        Return String.Empty

    End Function
#End Region

#Region "Score Handling Methods"

    ''' <summary>
    ''' Set the score.
    ''' </summary>
    Public Sub setScore(ByVal Score As Double)
        _score = Score
    End Sub

    ''' <summary>
    ''' Get the score.
    ''' </summary>
    Public Function getScore() As Double
        Return _score
    End Function

    ''' <summary>
    ''' Set the raw score.
    ''' </summary>
    Public Sub setRawScore(ByVal RawScore As Double)
        _rawScore = RawScore
    End Sub

    ''' <summary>
    ''' Get the RawScore
    ''' </summary>
    Public Function getRawScore() As Double
        Return _rawScore
    End Function

    ''' <summary>
    ''' Save the response xml.
    ''' </summary>
    Public Sub setResponse(ByVal Response As String)
        _response = Response

        ' If there is a string, then we consider completed to be true: it's easier 
        ' to think of in this way as it prevents empty content if this is called.
        If String.IsNullOrWhiteSpace(Response) = False Then
            _completed = True
        Else
            _completed = False
        End If
    End Sub

    Public Function getResponse() As String
        Return _response
    End Function

#End Region

#Region "Actions Properties and Helpers"

    ''' <summary>
    ''' Clears the actions in this form
    ''' </summary>
    Friend Sub ClearActions()
        ' New collections replace the old ones, so a collection a script got from Actions
        ' before this call keeps its old entries. _genericTrappedActions is left as it is.
        _actions = New Collection
        _specifiedTrappedActions = New Collection
    End Sub

    ''' <summary>
    ''' Checks to see if the user did a particular action
    ''' </summary>
    ''' <param name="code">Action code</param>
    ''' <returns>True/False if the user either performed the action
    ''' or a similar one</returns>
    Public Function TheyDidAction(ByVal code As Long) As Boolean
        ' If the collection is empty or nothing matches, the loop falls through and False is
        ' returned.
        TheyDidAction = False
        For Each action In _actions
            ' Items are late-bound: each must expose an ID comparable to a Long. The first
            ' match ends the search.
            If action.ID = code Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Resets the score back to zero
    ''' </summary>
    Public Sub ResetScore()
        _score = 0
        _rawScore = 0
        ' A fresh dictionary drops every category, so GetPointsString shows no categories
        ' until Award adds one again.
        _categories = New Dictionary(Of String, Double)
    End Sub

#End Region

#Region "Application Properties and Methods"

    ''' <summary>
    ''' This is the path to the virtual path of the file
    ''' </summary>
    Public Property VirtualPath() As String
        Get
            Return _virtualPath
        End Get
        Friend Set(ByVal value As String)
            _virtualPath = value
        End Set
    End Property

    ''' <summary>
    ''' Provides limited access to the User Interface for the Office Application.
    ''' In some Office applications the only property that may be used is the statusbar.
    ''' BUT THE STATUSBAR SHOULD NOT BE USED AS AN INTERFACE TO THE USER!! MOS ASSURES
    ''' THAT NO DATA IS PASSED TO THE STATUS BAR.
    '''
    ''' </summary>
    Public ReadOnly Property UserInterface As Object
        'NOTE: In MOS the statusbar was accessed by departure from normal coding rules
        '      and there is no getting around it. DO NOT USE THE STATUSBAR FOR INFORMATION
        '      RELATING TO STUDENT RESPONSES!!!!!
        '
        '      In this case, this property has no meaning in this context
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Let the system yield
    ''' </summary>
    Public Sub Yield()
        MOS.SafeSleep(1)
    End Sub

#End Region

#Region "Printer Capture Methods"

    Private _mosPrinter As MOSPrinter

    ''' <summary>
    ''' Determines whether or not the print capture file exists.
    ''' </summary>
    ''' <returns>True if the physical file exists</returns>
    Public Function PrintFileExists() As Boolean
        ' With no printer, every print query answers as if nothing was printed.
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.DoesCaptureFileExist()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets the size of the print capture file in bytes
    ''' </summary>
    ''' <returns>Size of the file on the printer capture file in bytes</returns>
    Public Function PrintFileSize() As Integer
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileSize()
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the modified date/time of the print capture file
    ''' </summary>
    ''' <returns>Modified Date/time of the printer capture file</returns>
    Public Function PrintFileDateTime() As Date
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileDateTime()
        Else
            ' With no printer this returns the current time rather than a fixed marker, so
            ' check PrintFileExists before comparing timestamps.
            Return Date.Now
        End If
    End Function

    ''' <summary>
    ''' Determines whether or not the physical print capture file contains the specified
    ''' text.
    ''' </summary>
    ''' <param name="strTextToFind">Text to find in file</param>
    ''' <returns>True if the specified text is found in the file; False if not</returns>
    Public Function PrintFileContainsText(ByVal strTextToFind As String,
                                   Optional ByVal blnCaseSensitive As Boolean = False
                                   ) As Boolean
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.DoesCaptureFileContain(strTextToFind, blnCaseSensitive)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes the print capture file.
    ''' </summary>
    Public Sub DeletePrintFile()
        If _mosPrinter IsNot Nothing Then
            _mosPrinter.DeleteCaptureFile()
        End If
    End Sub

    ''' <summary>
    ''' Gets the contents of the printer capture file as a string
    ''' </summary>
    ''' <returns>Contents of the file.  If the file does not exist or does not have any contents,
    ''' an empty string will be returned</returns>
    Public Function PrintFileContents() As String
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileContents()
        Else
            Return String.Empty
        End If
    End Function


#End Region

#Region "Variable Properties and Helpers"

    ''' <summary>
    ''' The constructor stores the caller's dictionary itself, not a copy, so writes through
    ''' Variables reach the caller.
    ''' </summary>
    Friend _variables As Dictionary(Of String, String)
    ''' <summary>
    ''' Holds only the keys written through Variables since construction, each with its latest
    ''' value.
    ''' </summary>
    Friend _changedVariables As Dictionary(Of String, String)
    Friend _engineCallback As EngineCallbackSub

    ''' <summary>
    ''' Get the change variables
    ''' </summary>
    Public ReadOnly Property ChangedVariables As Dictionary(Of String, String)
        Get
            Return _changedVariables
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets the value of the variable mapped to this question script
    ''' </summary>
    Default Public Property Variables(variableKey As String) As String
        Get
            ' A missing key and a key stored with an empty value both read as String.Empty. A
            ' null key throws.
            If _variables.ContainsKey(variableKey) Then
                Return _variables(variableKey)
            End If
            Return String.Empty
        End Get
        Set(value As String)
            ' Writes go to both dictionaries so the full set and the change list stay in step.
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

    ''' <summary>
    ''' Return true if the session is in debug mode
    ''' </summary>
    Public ReadOnly Property DebugMode As Boolean
        Get
            ' True only when bit 18 (&H40000) is set; other bits are ignored. For example,
            ' 262145 gives True and 131072 gives False.
            Return (_testOverrides And 262144L) = 262144L
        End Get
    End Property

    ''' <summary>
    ''' Used to show the transition screen.
    ''' </summary>
    ''' <remarks>
    '''  Available only for form scripts; not available in question scripts
    ''' </remarks>
    Public Sub ShowTransitionScreen()
        ' With no callback set this does nothing.
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"ShowTransitionScreen"})
        End If
    End Sub

    ''' <summary>
    ''' Used to close a transition screen that was kept open using ShowTransitionScreen()
    ''' </summary>
    ''' <remarks>
    ''' Available only for form scripts; not available in question scripts
    ''' </remarks>
    Public Sub HideTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"HideTransitionScreen"})
        End If
    End Sub

#End Region

#Region "Script Exam Data Exposure"


    Private _container As String = String.Empty
    Private _formName As String = String.Empty

    ''' <summary>
    ''' Returns the test container
    ''' </summary>
    Public ReadOnly Property TestContainer As String
        Get
            Return _container
        End Get
    End Property

    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0

    ''' <summary>
    ''' Returns the name of the form
    ''' </summary>
    Public ReadOnly Property FormName() As String
        Get
            Return _formName
        End Get
    End Property

    Private _examStartDate As DateTime = DateTime.Now

    ''' <summary>
    ''' Returns as a long the date of the exam start
    ''' This can be converted into a JAVASCRIPT INTERNAL (because the exam scripts are run in a Javascript runtime)
    ''' </summary>
    Public ReadOnly Property ExamStartDate As Long
        Get
            ' Gives milliseconds since 1970-01-01 UTC, the value a JavaScript Date is built
            ' from. Ticks count 100 ns from 0001-01-01, so dividing by 10000 gives
            ' milliseconds. 62135596800000 is the millisecond count from 0001-01-01 to
            ' 1970-01-01. For example, 2000-01-01 00:00 UTC gives 946684800000. A local or
            ' unspecified Kind is converted from local time first. The Double quotient is
            ' rounded, not truncated, when returned as Long.
            Return _examStartDate.ToUniversalTime().Ticks / TimeSpan.TicksPerMillisecond - 62135596800000
        End Get
    End Property

    ''' <summary>
    ''' Calculates a date based on the start date of the exam
    ''' </summary>
    ''' <param name="wkDay">The day of the week - 0 = Sunday,1 = Monday, et al</param>
    ''' <param name="addDays">The additional numbers of day that should be added to the date which is identified by wkDay</param>
    Public Function CalculateDate(ByVal wkDay As Integer, Optional ByVal addDays As Integer = 0) As Double

        Dim runningDate As Date = Me._examStartDate
        ' Values outside 0..6 skip the weekday search, and only addDays is applied to the
        ' start date.
        If (wkDay >= 0 AndAlso wkDay <= 6) Then
            Dim dow As DayOfWeek = CType(wkDay, DayOfWeek)
            ' The first step comes before the test, so the result lands 1 to 7 days after the
            ' start and never on the start day itself. A Wednesday start with wkDay 3 yields
            ' the next Wednesday, and with wkDay 1 it yields the Monday 5 days later.
            Do
                runningDate = runningDate.AddDays(1)
            Loop Until runningDate.DayOfWeek = dow
        End If
        ' addDays may be negative. The time of day from the start date is kept.
        runningDate = runningDate.AddDays(addDays)
        ' OLE Automation date: whole days since 1899-12-30 plus the time as a fraction.
        Return runningDate.ToOADate
    End Function
#End Region

#Region "Script Utilities"
    ''' <summary>
    ''' Converts a string by the appropriate conversion
    ''' </summary>
    ''' <param name="str"></param>
    ''' <param name="conversion"></param>
    ''' <param name="localeID"></param>
    Public Function ConvertString(str As String, conversion As Integer, Optional localeID As Integer = 0) As String
        ' conversion is cast to VbStrConv without checking, e.g. 1 is upper case, 2 lower case
        ' and 3 proper case.
        Return StrConv(str, CType(conversion, VbStrConv), localeID)
    End Function
#End Region

#Region " Constructor and Finalize "
    ''' <summary>
    ''' Initializes the Access objects
    ''' </summary>
    ''' <param name="veltadorStorage"></param>
    ''' <param name="sessionId"></param>
    ''' <param name="language"></param>
    ''' <param name="variables"></param>
    ''' <param name="myPrinter"></param>
    Friend Sub New(veltadorStorage As IStorage, sessionId As String, testContainer As String, formName As String, language As String,
                   variables As Dictionary(Of String, String), myPrinter As MOSPrinter, totalStarts As Integer, testOptions As Long,
                   testOverrides As Long, examStartDate As Date)

        '---------------------------------------------------------------------------------------------------
        ' 
        '      B              N
        ' EEEEEE GGGGGGG IIIII NNN   NN PPPPPP  RRRRRR   OOOOO   XX XX 
        ' EE     GG        I   NNNN  NN PP   PP RR   RR OO   OO   XXX  
        ' EEEE   GG GGG    I   NN NN NN PPPPPP  RRRRRR  OO   OO   XXX  
        ' EE     GG   GG   I   NN  NNNN PP      RR  RR  OO   OO  XX XX 
        ' EEEEEE  GGGGGG IIIII NN   NNN PP      RR   RR  OOO0O  XX  XX 
        ' 
        '---------------------------------------------------------------------------------------------------
        Me._veltadorStorage = veltadorStorage
        ' Field initializers have already run, so these assignments replace the "ENU" language
        ' and the DateTime.Now start date, even when an argument is Nothing.
        _sessionId = sessionId
        _language = language
        _examStartDate = examStartDate

        'Variables Code
        If variables IsNot Nothing Then _variables = variables Else _variables = New Dictionary(Of String, String)
        ' Starts empty even when variables arrive pre-filled, so it lists only the writes made
        ' through this object.
        _changedVariables = New Dictionary(Of String, String)

        ' Get the printer we need to watch, might be nothing
        _mosPrinter = myPrinter

        _numStarts = totalStarts
        _testOptions = testOptions
        _testOverrides = testOverrides
        _container = testContainer
        _formName = formName

    End Sub

    ''' <summary>
    ''' Declared after the constructor, but still initialized before the constructor body runs.
    ''' </summary>
    Private _veltadorStorage As Storage = Nothing
    Private _language As String = "ENU"

#End Region

#End Region

End Class

''' <summary>
''' Script-facing object for a PowerPoint item. It mirrors AccessScriptInterface member for
''' member, so the rules noted there hold here too and changes should be made in both.
''' </summary>
<ComVisible(True)>
Public Class PowerPointScriptInterface
    Private _isReset As Boolean = False
    Private _isReadOnly As Boolean = False
    Private _inActionInTimer As Boolean = False
    Private _powerPointApplication As Microsoft.Office.Interop.PowerPoint.Application = Nothing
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
    ''' <summary>
    ''' Award raises both totals together, but setScore and setRawScore each change only their
    ''' own.
    ''' </summary>
    Private _score As Double = 0
    Private _rawScore As Double = 0
    Private _response As String = String.Empty
    Private _completed As Boolean = False
    Private _categories As New Dictionary(Of String, Double)

    Public Sub LogActivity(ByVal message As String)
        Logging.LogActivity(message)
    End Sub

#Region "Script Control Properties"
    ''' <summary>
    ''' Default Container for resources.
    ''' </summary>
    Friend Property DefaultContainer() As String
        Get
            Return _defaultContainer
        End Get
        Set(ByVal value As String)
            _defaultContainer = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on extensive logging for activity
    ''' </summary>
    Public Property ExtensiveLogging() As Boolean
        Get
            Return _extensiveLogging
        End Get
        Set(ByVal value As Boolean)
            _extensiveLogging = value
        End Set
    End Property
#End Region

#Region "Reset and ReadOnly Properties"

    ''' <summary>
    ''' Gets whether or not a reset has been requested.
    ''' </summary>
    Public Property IsReset() As Boolean
        Get
            Return _isReset
        End Get
        Friend Set(ByVal value As Boolean)
            _isReset = value
        End Set
    End Property

    ''' <summary>
    ''' Used to turn on Read Only Script Mode.
    ''' </summary>
    Public Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
        Friend Set(ByVal value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Set/get number of starts for a test form
    ''' </summary>
    Public Property NumStarts As Integer
        Get
            Return _numStarts
        End Get
        Friend Set(ByVal value As Integer)
            _numStarts = value
        End Set
    End Property

#End Region

#Region "Scripting Properties and Helpers"
    Public Function RegRead(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
        Return MOS.RegRead(keyName, valueName, defaultValue)
    End Function

    Public Sub RegWrite(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
        MOS.RegWrite(keyName, valueName, value)
    End Sub

    ''' <summary>
    ''' Normalizes a string so that it can be used for indexOf and replace tasks
    ''' </summary>
    Public Function NormalizeString(ByVal s As String) As String
        Return s.Normalize()
    End Function

    ''' <summary>
    ''' Normalize and find
    ''' </summary>
    Public Function NormalizeIndexOf(s As String, subStr As String) As Integer
        ' Both sides go to Unicode form C so composed and decomposed spellings match. Returns
        ' -1 when nothing is found and 0 for an empty subStr; a null argument throws.
        Return s.Normalize().IndexOf(subStr.Normalize())
    End Function

    ''' <summary>
    ''' Returns the current session id
    ''' </summary>
    Public Property SessionId() As String
        Get
            Return _sessionId
        End Get
        Friend Set(ByVal value As String)
            _sessionId = value
        End Set
    End Property

    Public Function ToPoints(ByVal str As String) As Double
        Return 0.0
    End Function

    ''' <summary>
    ''' Safely returns a points object of the model:
    ''' { "Score" : number, "RawScore" : <number>,"Categories":{ "Category1Name" : number, "Category2Name" : number, "Category3Name" : number } 
    ''' </summary>
    ''' <returns>Points Object</returns>
    Public Function GetPointsString() As String
        Return JsonConvert.SerializeObject(New ScoreReturn() With {
                                           .RawScore = _rawScore,
                                           .Score = _score,
                                           .Categories = _categories})
    End Function

    ''' <summary>
    ''' Awards points
    ''' </summary>
    ''' <param name="Points"></param>
    Public Sub Award(ByVal Points As Double, Optional Category As String = "")
        ' Both totals take Points whatever the category, so a negative value lowers them.
        _score += Points
        _rawScore += Points

        ' A null or empty category changes only the totals.
        If Not String.IsNullOrEmpty(Category) Then
            If Me._categories.ContainsKey(Category) Then
                Me._categories.Item(Category) += Points
            Else
                Me._categories.Add(Category, Points)
            End If
        End If
    End Sub

#End Region

#Region "Expose MOS scripting variables from OBVOTIXScriptInterface"

    '---------------------------------------------------------------------------------------------------
    ' 
    '      B              N
    ' EEEEEE GGGGGGG IIIII NNN   NN PPPPPP  RRRRRR   OOOOO   XX XX 
    ' EE     GG        I   NNNN  NN PP   PP RR   RR OO   OO   XXX  
    ' EEEE   GG GGG    I   NN NN NN PPPPPP  RRRRRR  OO   OO   XXX  
    ' EE     GG   GG   I   NN  NNNN PP      RR  RR  OO   OO  XX XX 
    ' EEEEEE  GGGGGG IIIII NN   NNN PP      RR   RR  OOO0O  XX  XX 
    ' 
    '---------------------------------------------------------------------------------------------------

#Region "Variable Properties and Helpers"
    ''' <summary>
    ''' Gets an incrementing unique Action code. Action Codes are longs that are typically
    ''' user defined and available to the user application to track the type of action completed.
    ''' In this case, they are defined on the MOS engine and are hidden from the app, as well as
    ''' not being user defined. This allows the App to display information to the user about
    ''' the Action while allowing the MOS Engine to track what action has occurred. Action Codes
    ''' include such items as "Menu Selected", "Dialog Box Canceled", "Chart created", etc.
    ''' </summary>
    Public ReadOnly Property Actions() As Collection
        Get
            Return _actions
        End Get
    End Property

    ''' <summary>
    ''' Get the application Registry Name
    ''' </summary>
    Public ReadOnly Property OfficeApplicationName As String
        Get
            Return ("PowerPoint")
        End Get
    End Property

    ''' <summary>
    ''' Get the application Office Name ID as defined in OfficeApplicationIdx
    ''' </summary>
    Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator
        Get
            Return MOS.OfficeApplicationIndicator.PowerPoint
        End Get
    End Property

    ''' <summary>
    ''' Handle to office application top most window
    ''' </summary>
    Public Property hwndOfficeApplication() As Integer
        Get
            Return _officeApplicationhWnd
        End Get
        Set(value As Integer)
            _officeApplicationhWnd = value
        End Set
    End Property

    ''' <summary>
    ''' The PowerPoint Application Object; provides access to all PowerPoint objects
    ''' </summary>
    Public ReadOnly Property Application() As Microsoft.Office.Interop.PowerPoint.Application
        Get
            Return _powerPointApplication
        End Get
    End Property

    ''' <summary>
    ''' Original name for PowerPoint Object model access variable, same as current Application property
    ''' </summary>
    Public Property OfficeApplication() As Microsoft.Office.Interop.PowerPoint.Application
        Get
            Return _powerPointApplication
        End Get
        Friend Set(ByVal value As Microsoft.Office.Interop.PowerPoint.Application)
            _powerPointApplication = value
        End Set
    End Property

    ''' <summary>
    ''' Check if machine running on terminal server
    ''' </summary>
    Public ReadOnly Property IsTerminalServer() As Boolean
        Get
            Return MOS.IsTerminalServicesEnabled()
        End Get
    End Property

#End Region

#Region "Resource Query Functions"
    ''' <summary>
    '''  Returns a resource identified by the specified URID
    ''' </summary>
    ''' <param name="urid"></param>
    ''' <remarks>
    ''' Used to retrieve resource references by language ID
    ''' If a string begins with a "/" that indicates a root based URL
    ''' for the storage, rather than a qualifier for current session
    '''</remarks>
    Public Function QueryString(ByVal urid As String) As String

        'Safest if we trap for an empty URID here and return empty string
        If String.IsNullOrEmpty(urid) = False Then ' see if we have a valid string
            ' Any slash or backslash means a full path, so the default container is not
            ' prepended.
            If urid.Contains("\") OrElse urid.Contains("/") Then ' we already have a full URID
                Return MOS.GetResourceString(_veltadorStorage, urid, _language, String.Empty)

            ElseIf (String.IsNullOrEmpty(_defaultContainer) = False) Then ' make sure we have a default container for the test
                ' A bare name is looked up under the default container, e.g. "Q1" and "Title"
                ' give "Q1/Title".
                Return MOS.GetResourceString(_veltadorStorage, _defaultContainer & "/" & urid, _language, String.Empty)

            End If
        End If
        ' Reached for an empty urid, and for a bare name when no default container has been
        ' set.
        Return String.Empty
    End Function
#End Region

#Region "Score Handling Methods"
    ''' <summary>
    ''' Set the score.
    ''' </summary>
    Public Sub setScore(ByVal Score As Double)
        _score = Score
    End Sub

    ''' <summary>
    ''' Get the score.
    ''' </summary>
    Public Function getScore() As Double
        Return _score
    End Function

    ''' <summary>
    ''' Set the raw score.
    ''' </summary>
    Public Sub setRawScore(ByVal RawScore As Double)
        _rawScore = RawScore
    End Sub

    ''' <summary>
    ''' Return the raw score.
    ''' </summary>
    Public Function getRawScore() As Double
        Return _rawScore
    End Function

    ''' <summary>
    ''' Save the response xml.
    ''' </summary>
    Public Sub setResponse(ByVal Response As String)
        _response = Response

        ' If there is a string, then we consider completed to be true: it's easier 
        ' to think of in this way as it prevents empty content if this is called.
        If String.IsNullOrWhiteSpace(Response) = False Then
            _completed = True
        Else
            _completed = False
        End If
    End Sub

    Public Function getResponse() As String
        Return _response
    End Function
#End Region

#Region "Actions Properties and Helpers"
    ''' <summary>
    ''' Clears the actions in this form
    ''' </summary>
    Friend Sub ClearActions()
        ' New collections replace the old ones, so a collection taken from Actions earlier
        ' keeps its old entries. _genericTrappedActions is left as it is.
        _actions = New Collection
        _specifiedTrappedActions = New Collection
    End Sub

    ''' <summary>
    ''' Checks to see if the user did a particular action
    ''' </summary>
    ''' <param name="code">Action code</param>
    ''' <returns>True/False if the user either performed the action
    ''' or a similar one</returns>
    Public Function TheyDidAction(ByVal code As Long) As Boolean
        TheyDidAction = False
        For Each action In _actions
            ' Items are late-bound and must expose an ID comparable to a Long. The first match
            ' ends the search; an empty collection returns False.
            If action.ID = code Then
                Return True
            End If
        Next
    End Function
    ''' <summary>
    ''' Resets the score back to zero
    ''' </summary>
    Public Sub ResetScore()
        _score = 0
        _rawScore = 0
        ' A fresh dictionary drops every category until Award adds one again.
        _categories = New Dictionary(Of String, Double)
    End Sub

#End Region

#Region "Application Properties and Methods"
    ''' <summary>
    ''' This is the path to the virtual path of the file
    ''' </summary>
    Public Property VirtualPath() As String
        Get
            Return _virtualPath
        End Get
        Friend Set(ByVal value As String)
            _virtualPath = value
        End Set
    End Property

    ''' <summary>
    ''' Provides limited access to the User Interface for the Office Application.
    ''' In some Office applications the only property that may be used is the statusbar.
    ''' BUT THE STATUSBAR SHOULD NOT BE USED AS AN INTERFACE TO THE USER!! MOS ASSURES
    ''' THAT NO DATA IS PASSED TO THE STATUS BAR.
    '''
    ''' </summary>
    Public ReadOnly Property UserInterface As Object
        'NOTE: In MOS the statusbar was accessed by departure from normal coding rules
        '      and there is no getting around it. DO NOT USE THE STATUSBAR FOR INFORMATION
        '      RELATING TO STUDENT RESPONSES!!!!!
        '
        '      In this case, this property has no meaning in this context
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Let the system yield
    ''' </summary>
    Public Sub Yield()
        MOS.SafeSleep(1)
    End Sub
#End Region

#Region "Printer Capture Methods"

    Private _mosPrinter As MOSPrinter

    ''' <summary>
    ''' Determines whether or not the print capture file exists.
    ''' </summary>
    ''' <returns>True if the physical file exists</returns>
    Public Function PrintFileExists() As Boolean
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.DoesCaptureFileExist()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets the size of the print capture file in bytes
    ''' </summary>
    ''' <returns>Size of the file on the printer capture file in bytes</returns>
    Public Function PrintFileSize() As Integer
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileSize()
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Gets the modified date/time of the print capture file
    ''' </summary>
    ''' <returns>Modified Date/time of the printer capture file</returns>
    Public Function PrintFileDateTime() As Date
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileDateTime()
        Else
            ' With no printer this returns the current time rather than a fixed marker, so
            ' check PrintFileExists before comparing timestamps.
            Return Date.Now
        End If
    End Function

    ''' <summary>
    ''' Determines whether or not the physical print capture file contains the specified
    ''' text.
    ''' </summary>
    ''' <param name="strTextToFind">Text to find in file</param>
    ''' <returns>True if the specified text is found in the file; False if not</returns>
    Public Function PrintFileContainsText(ByVal strTextToFind As String,
                                       Optional ByVal blnCaseSensitive As Boolean = False
                                       ) As Boolean
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.DoesCaptureFileContain(strTextToFind, blnCaseSensitive)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes the print capture file.
    ''' </summary>
    Public Sub DeletePrintFile()
        If _mosPrinter IsNot Nothing Then
            _mosPrinter.DeleteCaptureFile()
        End If
    End Sub

    ''' <summary>
    ''' Gets the contents of the printer capture file as a string
    ''' </summary>
    ''' <returns>Contents of the file.  If the file does not exist or does not have any contents,
    ''' an empty string will be returned</returns>
    Public Function PrintFileContents() As String
        If _mosPrinter IsNot Nothing Then
            Return _mosPrinter.GetCaptureFileContents()
        Else
            Return String.Empty
        End If
    End Function


#End Region

#Region "Variable Properties and Helpers"
    ''' <summary>
    ''' The constructor stores the caller's dictionary, not a copy, so writes through Variables
    ''' reach the caller.
    ''' </summary>
    Friend _variables As Dictionary(Of String, String)
    Friend _changedVariables As Dictionary(Of String, String)
    Friend _engineCallback As EngineCallbackSub

    ''' <summary>
    ''' Get the change variables
    ''' </summary>
    Public ReadOnly Property ChangedVariables As Dictionary(Of String, String)
        Get
            Return _changedVariables
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets the value of the variable mapped to this question script
    ''' </summary>
    Default Public Property Variables(variableKey As String) As String
        Get
            ' A missing key and an empty stored value both read as String.Empty. A null key
            ' throws.
            If _variables.ContainsKey(variableKey) Then
                Return _variables(variableKey)
            End If
            Return String.Empty
        End Get
        Set(value As String)
            ' Writes go to both dictionaries so the full set and the change list stay in step.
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

    ''' <summary>
    ''' Return true if the session is in debug mode
    ''' </summary>
    Public ReadOnly Property DebugMode As Boolean
        Get
            ' True only when bit 18 (&H40000) is set, e.g. 262145 gives True and 131072 gives
            ' False.
            Return (_testOverrides And 262144L) = 262144L
        End Get
    End Property

    ''' <summary>
    ''' Used to show the transition screen.
    ''' </summary>
    ''' <remarks>
    '''  Available only for form scripts; not available in question scripts
    ''' </remarks>
    Public Sub ShowTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"ShowTransitionScreen"})
        End If
    End Sub

    ''' <summary>
    ''' Used to close a transition screen that was kept open using ShowTransitionScreen()
    ''' </summary>
    ''' <remarks>
    ''' Available only for form scripts; not available in question scripts
    ''' </remarks>
    Public Sub HideTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"HideTransitionScreen"})
        End If
    End Sub
#End Region

#Region "Script Exam Data Exposure"

    Private _container As String = String.Empty
    Private _formName As String = String.Empty
    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0
    Private _examStartDate As DateTime = DateTime.Now

    ''' <summary>
    ''' Returns the test container
    ''' </summary>
    Public ReadOnly Property TestContainer As String
        Get
            Return _container
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the form
    ''' </summary>
    Public ReadOnly Property FormName() As String
        Get
            Return _formName
        End Get
    End Property

    ''' <summary>
    ''' Returns as a long the date of the exam start
    ''' This can be converted into a JAVASCRIPT INTERNAL (because the exam scripts are run in a Javascript runtime)
    ''' </summary>
    Public ReadOnly Property ExamStartDate As Long
        Get
            ' Milliseconds since 1970-01-01 UTC for a JavaScript Date. Ticks divided by 10000
            ' give milliseconds since 0001-01-01, and subtracting 62135596800000 moves the
            ' origin to 1970. For example, 2000-01-01 00:00 UTC gives 946684800000.
            Return _examStartDate.ToUniversalTime().Ticks / TimeSpan.TicksPerMillisecond - 62135596800000
        End Get
    End Property

    ''' <summary>
    ''' Calculates a date based on the start date of the exam
    ''' </summary>
    ''' <param name="wkDay">The day of the week - 0 = Sunday,1 = Monday, et al</param>
    ''' <param name="addDays">The additional numbers of day that should be added to the date which is identified by wkDay</param>
    Public Function CalculateDate(ByVal wkDay As Integer, Optional ByVal addDays As Integer = 0) As Double

        Dim runningDate As Date = Me._examStartDate
        ' Values outside 0..6 skip the weekday search, and only addDays is applied.
        If (wkDay >= 0 AndAlso wkDay <= 6) Then
            Dim dow As DayOfWeek = CType(wkDay, DayOfWeek)
            ' Stepping before testing puts the result 1 to 7 days after the start, never on
            ' the start day: a Wednesday start with wkDay 3 gives the next Wednesday.
            Do
                runningDate = runningDate.AddDays(1)
            Loop Until runningDate.DayOfWeek = dow
        End If
        runningDate = runningDate.AddDays(addDays)
        ' OLE Automation date: days since 1899-12-30 with the time of day as a fraction.
        Return runningDate.ToOADate
    End Function
#End Region

#Region "Script Utilities"
    ''' <summary>
    ''' Converts a string by the appropriate conversion
    ''' </summary>
    ''' <param name="str"></param>
    ''' <param name="conversion"></param>
    ''' <param name="localeID"></param>
    Public Function ConvertString(str As String, conversion As Integer, Optional localeID As Integer = 0) As String
        ' conversion is cast to VbStrConv without checking, e.g. 1 upper, 2 lower, 3 proper
        ' case.
        Return StrConv(str, CType(conversion, VbStrConv), localeID)
    End Function
#End Region

#Region " Constructor and Finalize "
    ''' <summary>
    ''' Initializes the PowerPoint objects
    ''' </summary>
    ''' <param name="veltadorStorage"></param>
    ''' <param name="sessionId"></param>
    ''' <param name="language"></param>
    ''' <param name="variables"></param>
    ''' <param name="myPrinter"></param>
    Friend Sub New(veltadorStorage As IStorage, sessionId As String, testContainer As String, formName As String, language As String,
                   variables As Dictionary(Of String, String), myPrinter As MOSPrinter, totalStarts As Integer, testOptions As Long,
                   testOverrides As Long, examStartDate As Date)

        '---------------------------------------------------------------------------------------------------
        ' 
        '      B              N
        ' EEEEEE GGGGGGG IIIII NNN   NN PPPPPP  RRRRRR   OOOOO   XX XX 
        ' EE     GG        I   NNNN  NN PP   PP RR   RR OO   OO   XXX  
        ' EEEE   GG GGG    I   NN NN NN PPPPPP  RRRRRR  OO   OO   XXX  
        ' EE     GG   GG   I   NN  NNNN PP      RR  RR  OO   OO  XX XX 
        ' EEEEEE  GGGGGG IIIII NN   NNN PP      RR   RR  OOO0O  XX  XX 
        ' 
        '---------------------------------------------------------------------------------------------------
        Me._veltadorStorage = veltadorStorage
        ' Field initializers have already run, so these assignments replace the "ENU" language
        ' and DateTime.Now start date even when an argument is Nothing.
        _sessionId = sessionId
        _language = language
        _examStartDate = examStartDate

        'Variables Code
        If variables IsNot Nothing Then _variables = variables Else _variables = New Dictionary(Of String, String)
        ' Starts empty even when variables arrive pre-filled, so it lists only writes made
        ' through this object.
        _changedVariables = New Dictionary(Of String, String)

        ' Get the printer we need to watch, might be nothing
        _mosPrinter = myPrinter

        _numStarts = totalStarts
        _testOptions = testOptions
        _testOverrides = testOverrides
        _container = testContainer
        _formName = formName

    End Sub

    Private _veltadorStorage As Storage = Nothing
    Private _language As String = "ENU"

#End Region

#End Region

End Class
' ReSharper restore InconsistentNaming
