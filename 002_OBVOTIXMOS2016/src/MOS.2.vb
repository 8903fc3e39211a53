' Exposes an Excel session to COM-visible exam scripts. ExcelScriptInterface holds the Excel
' application, score totals, per-category points, the session's variables and recorded actions,
' and forwards registry, resource and print-capture queries to helpers. Scores accumulate through
' Award or are set outright, and GetPointsString serializes the current totals as JSON. Variable
' writes go both to the shared variable dictionary and to a per-instance change set, so the host
' can see what a script altered. MOSPrinter installs a file-backed printer as the default and lets
' the interface inspect or delete the file that printing produces.
Imports ITS.Scripting
Imports System.IO
Imports Ionic.Zip
Imports OBVOTIX.WinAPI
Imports Microsoft.Win32
Imports OBVOTIX.Logging
Imports OBVOTIX.MOS2016.Utilities
Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel
Imports System.Management
Imports System.Security.Principal
Imports Newtonsoft.Json
Imports OBVOTIX.MOS2016.MOSFolders

''' <summary>
''' Scripts can call every public member through COM, but setters marked Friend stay writable only
''' from this assembly. So scripts can read state such as IsReset, NumStarts or SessionId but cannot
''' change it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class ExcelScriptInterface

    Private _isReset As Boolean = False
    Private _isReadOnly As Boolean = False
    Private _inActionInTimer As Boolean = False
    Private _excelApplication As Microsoft.Office.Interop.Excel.Application = Nothing
    ''' <summary>
    ''' Recorded actions searched by TheyDidAction; each item's ID member is read late-bound.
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
    Private _officeApplicationType As OfficeApplicationIndicator
    ''' <summary>
    ''' Score and raw score move together under Award and ResetScore but can diverge through
    ''' setScore and setRawScore.
    ''' </summary>
    Private _score As Double = 0
    Private _rawScore As Double = 0
    Private _response As String = String.Empty
    ''' <summary>
    ''' Mirrors whether the last text given to setResponse had any non-whitespace content.
    ''' </summary>
    Private _completed As Boolean = False
    Private _categories As New Dictionary(Of String, Double)
    Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
    Private _language As String = "ENU"
    Private _examStartDate As Date = Date.Now
    Private _mosPrinter As MOSPrinter = Nothing
    Private _container As String = String.Empty
    Private _formName As String = String.Empty
    ''' <summary>
    ''' The dictionary passed to the constructor is kept by reference, so indexer writes are visible
    ''' to whoever supplied it.
    ''' </summary>
    Friend _variables As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Starts empty for each instance and holds only keys set through the default indexer, each
    ''' with its latest value.
    ''' </summary>
    Friend _changedVariables As Dictionary(Of String, String) = Nothing
    Friend _engineCallback As EngineCallbackSub = Nothing
    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0

    Public Sub LogActivity(ByVal message As String)
        Logging.LogActivity(message)
    End Sub

    Friend Property DefaultContainer() As String
        Get
            Return _defaultContainer
        End Get
        Set(value As String)
            _defaultContainer = value
        End Set
    End Property

    Public Property ExtensiveLogging() As Boolean
        Get
            Return _extensiveLogging
        End Get
        Set(value As Boolean)
            _extensiveLogging = value
        End Set
    End Property


    Public Property IsReset() As Boolean
        Get
            Return _isReset
        End Get

        Friend Set(ByVal value As Boolean)
            _isReset = value
        End Set
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
        Friend Set(value As Boolean)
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
    ''' Registry reads and writes are forwarded unchanged to the shared MOS helpers.
    ''' </summary>
    Public Function RegRead(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
        Return MOS.RegRead(keyName, valueName, defaultValue)
    End Function

    Public Sub RegWrite(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
        MOS.RegWrite(keyName, valueName, value)
    End Sub


    Public Function NormalizeString(ByVal s As String) As String
        ' Normalize with no argument uses Unicode form C, so composed and decomposed spellings of
        ' the same text become identical; a null string throws.
        Return s.Normalize
    End Function

    Public Function NormalizeIndexOf(ByVal s As String, ByVal subStr As String) As Integer
        ' Both strings are normalized first, so an accented letter stored precomposed still
        ' matches its decomposed form; the result is -1 when absent and 0 for an empty subStr.
        Return s.Normalize.IndexOf(subStr.Normalize)
    End Function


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
    ''' The snapshot holds raw score, score and the category dictionary; categories appear only when
    ''' Award was given a non-empty category.
    ''' </summary>
    Public Function GetPointsString() As String
        'JSON serialization
        Return JsonConvert.SerializeObject(New ScoreReturn() With {
                .RawScore = _rawScore, .Score = _score, .Categories = _categories})
    End Function

    ''' <summary>
    ''' Adds Points to both totals, then to the named category. For example, Award(2, "Formulas")
    ''' followed by Award(3, "Formulas") leaves score 5 and Formulas at 5, while an empty category
    ''' changes the totals only.
    ''' </summary>
    Public Sub Award(Points As Double, Optional Category As String = "")
        Me._score += Points
        Me._rawScore += Points

        If Not String.IsNullOrEmpty(Category) Then
            If _categories.ContainsKey(Category) Then

                _categories(Category) += Points
            Else
                _categories.Add(Category, Points)
            End If
        End If
    End Sub

    Public ReadOnly Property OfficeApplicationName() As String
        Get
            Return "Excel"
        End Get
    End Property

    Public ReadOnly Property Actions() As Collection
        Get
            Return _actions
        End Get
    End Property

    Public ReadOnly Property OfficeApplicationType() As OfficeApplicationIndicator
        Get
            Return OfficeApplicationIndicator.Excel
        End Get
    End Property

    Public Property hwndOfficeApplication() As Integer
        Get
            Return _officeApplicationhWnd
        End Get
        Set(ByVal value As Integer)
            _officeApplicationhWnd = value
        End Set
    End Property


    ''' <summary>
    ''' Application and OfficeApplication read the same field; only OfficeApplication can assign it,
    ''' and only from within the assembly.
    ''' </summary>
    Public ReadOnly Property Application() As Microsoft.Office.Interop.Excel.Application
        Get
            Return _excelApplication
        End Get
    End Property


    '******************** 
    'Added 8/6/12 as alternative access to Excel to support 2010 exams
    '********************
    Public Property OfficeApplication() As Microsoft.Office.Interop.Excel.Application
        Get
            Return _excelApplication
        End Get
        Friend Set(ByVal value As Microsoft.Office.Interop.Excel.Application)
            _excelApplication = value
        End Set
    End Property

    Public ReadOnly Property IsTerminalServer() As Boolean
        Get
            Return MOS.IsTerminalServicesEnabled
        End Get
    End Property

    ''' <summary>
    ''' Resolves a resource id to localized text through GetResourceString, using the session's
    ''' storage and language. An id containing either slash is taken as complete; otherwise
    ''' DefaultContainer is prefixed, so container Exam and id Q1 become Exam/Q1. An empty id, or a
    ''' relative id with no default container, yields an empty string.
    ''' </summary>
    Public Function QueryString(ByVal urid As String) As String
        If Not String.IsNullOrEmpty(urid) Then
            If urid.Contains("\") OrElse urid.Contains("/") Then
                'We have a full URID already, just return it
                Return GetResourceString(_veltadorStorage, urid, _language, String.Empty)
            Else
                'We have a relative path, so build the full path using the default folder
                If Not String.IsNullOrEmpty(_defaultContainer) Then
                    Dim fullUrid As String = _defaultContainer & "/" & urid
                    Return GetResourceString(_veltadorStorage, fullUrid, _language, String.Empty)
                End If
            End If
        End If
        'If we get here, the urid passed was not valid.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Overwrites only the score total; raw score and categories keep their values.
    ''' </summary>
    Public Sub setScore(ByVal Score As Double)
        _score = Score
    End Sub

    Public Function getScore() As Double
        Return _score
    End Function

    Public Sub setRawScore(ByVal RawScore As Double)
        _rawScore = RawScore
    End Sub

    Public Function getRawScore() As Double
        Return _rawScore
    End Function

    ''' <summary>
    ''' The response is stored verbatim, so whitespace-only text is kept but still leaves the test
    ''' marked incomplete.
    ''' </summary>
    Public Sub setResponse(ByVal Response As String)
        _response = Response

        'For queuing tests, completed functionality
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
    ''' Replaces the collections with new ones rather than emptying them, so a collection obtained
    ''' earlier through Actions keeps its old items.
    ''' </summary>
    Friend Sub ClearActions()
        Me._actions = New Collection()
        Me._specifiedTrappedActions = New Collection()
    End Sub

    ''' <summary>
    ''' Scans recorded actions in order and stops at the first whose ID equals code. The ID lookup
    ''' is late-bound, so every item must expose an ID member.
    ''' </summary>
    Public Function TheyDidAction(ByVal code As Long) As Boolean
        Dim bResult As Boolean = False

        For Each a In Me._actions
            If a.ID = code Then
                bResult = True
                Exit For
            End If
        Next

        TheyDidAction = bResult

    End Function

    ''' <summary>
    ''' Zeroes both totals and swaps in a new category dictionary, so the next GetPointsString
    ''' reports zeros and no categories.
    ''' </summary>
    Public Sub ResetScore()

        Me._score = 0
        Me._rawScore = 0
        Me._categories = New Dictionary(Of String, Double)

    End Sub

#Region "Non-API Functions"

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

    ''' <summary>
    ''' The print-capture members delegate to the MOSPrinter given to the constructor. Without one,
    ''' they report no file: False, 0, the current time or empty text.
    ''' </summary>
    Public Function PrintFileExists() As Boolean
        If Not _mosPrinter Is Nothing Then
            Return _mosPrinter.DoesCaptureFileExist()
        Else
            Return False
        End If
    End Function

    Public Function PrintFileSize() As Integer
        If Not _mosPrinter Is Nothing Then
            Return _mosPrinter.GetCaptureFileSize()
        Else
            Return 0
        End If
    End Function

    Public Function PrintFileDateTime() As Date
        If Not _mosPrinter Is Nothing Then
            Return _mosPrinter.GetCaptureFileDateTime()
        Else
            Return Date.Now
        End If
    End Function

    Public Function PrintFileContainsText(ByVal strTextToFind As String, Optional ByVal blnCaseSensitive As Boolean = False) As Boolean
        If Not _mosPrinter Is Nothing Then
            Return _mosPrinter.DoesCaptureFileContain(strTextToFind, blnCaseSensitive)
        Else
            Return False
        End If
    End Function

    Public Sub DeletePrintFile()
        If Not _mosPrinter Is Nothing Then
            _mosPrinter.DeleteCaptureFile()
        End If
    End Sub

    Public Function PrintFileContents() As String
        If Not _mosPrinter Is Nothing Then
            Return _mosPrinter.GetCaptureFileContents()
        Else
            Return String.Empty
        End If
    End Function

    'to use, copy to the arrayVariables.set array
    Public ReadOnly Property ChangedVariables As Dictionary(Of String, String)
        Get
            Return _changedVariables
        End Get
    End Property

    ''' <summary>
    ''' Reading an unknown key returns an empty string rather than throwing. Each write updates both
    ''' _variables and _changedVariables, adding the key where missing.
    ''' </summary>
    Default Public Property Variables(ByVal variableKey As String) As String
        Get

            Dim retVal As String = String.Empty

            If _variables.ContainsKey(variableKey) Then
                retVal = _variables.Item(variableKey)
            End If

            Return retVal

        End Get
        Set(ByVal value As String)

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

    Public ReadOnly Property DebugMode() As Boolean
        Get
            ' True only when the 262144 bit is set in the test overrides passed to the
            ' constructor; other bits are ignored.
            Return ((_testOverrides And 262144L) = 262144L)
        End Get
    End Property

    Public ReadOnly Property TestContainer() As String
        Get
            Return _container
        End Get
    End Property

    Public ReadOnly Property FormName() As String
        Get
            Return _formName
        End Get
    End Property

    Public ReadOnly Property ExamStartDate() As Long
        Get
            ' Converts the exam start to UTC, turns its ticks into milliseconds with floating
            ' division and subtracts a fixed millisecond offset. CLng then rounds the result to a
            ' whole number.
            Return CLng((_examStartDate.ToUniversalTime().Ticks / TimeSpan.TicksPerMillisecond) - 62135596800000.0)
        End Get
    End Property

    ''' <summary>
    ''' Finds the first date strictly after the exam start that falls on weekday wkDay, where 0 is
    ''' Sunday through 6 Saturday. It then adds addDays, keeps the time of day and returns an OLE
    ''' Automation date. Because the loop steps a day before testing, a Monday start with wkDay 1
    ''' gives the following Monday, seven days on. A wkDay outside 0 to 6 skips the search, so only
    ''' addDays applies.
    ''' </summary>
    Public Function CalculateDate(ByVal wkDay As Integer, Optional ByVal addDays As Integer = 0) As Double
        Dim dt As Date = _examStartDate

        If (wkDay >= 0 AndAlso wkDay <= 6) Then
            Dim dow As DayOfWeek = CType(wkDay, DayOfWeek)

            Do
                dt = dt.AddDays(1)
            Loop Until (dt.DayOfWeek = dow)
        End If

        dt = dt.AddDays(addDays)

        Return dt.ToOADate
    End Function

    Public Function ConvertString(ByVal str As String, ByVal conversion As Integer, Optional ByVal localeID As Integer = 0) As String
        ' conversion is cast straight to VbStrConv, so callers pass that enum's numeric flags,
        ' combined as needed.
        Return StrConv(str, CType(conversion, VbStrConv), localeID)
    End Function

#End Region

    Public Sub New(ByVal veltadorStorage As VELTADOR.Storage.IStorage, ByVal sessionId As String, ByVal testContainer As String, ByVal formName As String, ByVal language As String, ByVal variables As Dictionary(Of String, String), ByVal myPrinter As MOSPrinter, ByVal totalStarts As Integer, ByVal testOptions As Long, ByVal testOverrides As Long, ByVal examStartDate As Date)
        ' The cast throws InvalidCastException for any IStorage that is not a VELTADOR
        ' Storage.
        _veltadorStorage = CType(veltadorStorage, VELTADOR.Storage.Storage)
        _sessionId = sessionId
        _language = language
        _examStartDate = examStartDate

        ' A null variable set becomes a fresh empty dictionary, so the indexer never has to check
        ' for null.
        If Not variables Is Nothing Then
            _variables = variables
        Else
            _variables = New Dictionary(Of String, String)()
        End If

        ' Change tracking always starts empty, even when variables are supplied.
        _changedVariables = New Dictionary(Of String, String)()
        _mosPrinter = myPrinter
        _numStarts = totalStarts
        _testOptions = testOptions
        _testOverrides = testOverrides
        _container = testContainer
        _formName = formName

    End Sub
End Class

''' <summary>
''' Wraps a printer that prints to a capture file: the constructor installs and selects it, and the
''' other members read, test or delete that file.
''' </summary>
Public Class MOSPrinter

    Private _captureFilename As String = String.Empty
    Private _printerName As String = String.Empty

    Public Function GetCaptureFileContents() As String
        If File.Exists(_captureFilename) Then
            Return (File.ReadAllText(_captureFilename))
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Reads the whole file on each call and compares ordinally, ignoring case unless
    ''' blnCaseSensitive is set. A missing file reads as empty text, which matches only an empty
    ''' strToFind.
    ''' </summary>
    Public Function DoesCaptureFileContain(ByVal strToFind As String, Optional ByVal blnCaseSensitive As Boolean = False) As Boolean
        Dim strContents As String = GetCaptureFileContents()

        If Not blnCaseSensitive Then
            Return (strContents.IndexOf(strToFind, StringComparison.OrdinalIgnoreCase) >= 0)
        Else
            Return (strContents.IndexOf(strToFind, StringComparison.Ordinal) >= 0)
        End If
    End Function

    Public Function GetCaptureFileDateTime() As Date
        Dim myFile As FileInfo = New FileInfo(_captureFilename)
        If myFile.Exists() Then
            ' LastWriteTime is local time; a missing file reports the current time instead.
            Return myFile.LastWriteTime
        Else
            Return Date.Now
        End If
    End Function

    Public Function GetCaptureFileSize() As Integer
        Dim myFile As FileInfo = New FileInfo(_captureFilename)
        If myFile.Exists() Then
            Return CInt(myFile.Length)
        Else
            Return 0
        End If
    End Function

    Public Function DoesCaptureFileExist() As Boolean
        Return (File.Exists(_captureFilename))
    End Function

    Public Sub DeleteCaptureFile()
        ' Any failure, such as an empty path or a locked file, is swallowed, so callers can delete
        ' unconditionally; File.Delete itself does nothing when the file is absent.
        Try
            File.Delete(_captureFilename)
        Catch
            'don't do anything
        End Try
    End Sub

    ''' <summary>
    ''' The prior default printer is saved under MOS\Setup only when no value is stored there, so
    ''' repeated constructions keep the first recorded printer. This must run before
    ''' SetDefaultPrinter, or the capture printer would be recorded instead.
    ''' </summary>
    Public Sub New(ByVal printerName As String, ByVal printerDriver As String, ByVal fileName As String)
        Dim myDefaultPrinter As String = GetSetting("MOS", "Setup", "DefaultPrinter", "")

        _captureFilename = fileName
        _printerName = printerName

        If String.IsNullOrEmpty(myDefaultPrinter) Then
            SaveSetting("MOS", "Setup", "DefaultPrinter", PrinterSettings.GetDefaultPrinter())
        End If

        ' Removes any capture file left from an earlier run before the printer is added, so the
        ' file checks see only new output.
        DeleteCaptureFile()

        PrinterSettings.AddPrinter(printerName, printerDriver, fileName)
        PrinterSettings.SetDefaultPrinter(printerName)
    End Sub

End Class
