' Drives Microsoft Excel through COM automation for an exam session run by a host engine. It
' starts and hides Excel, writes and opens the item's workbooks, and keeps them from being closed,
' then saves, repackages and closes them. The engine calls the IOfficeApplication members in a set
' order: SetupDocuments (which starts Excel through CheckIfApplicationIsRunning), then repeated
' SaveDocuments and dialog checks while the candidate works, then ResetApplication or
' CloseApplication. Scripted hooks go through InitializeScripting, RunScript and
' TerminateScripting, which share one ExcelScriptInterface that must exist before any script call.
' Shared state links the parts: a list of unclosable workbook names guards the close event, a file
' watcher reports changes on the working drive, and a map of hooked windows feeds dialog
' detection.
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports VELTADOR.Storage.Interfaces
Imports BRIDATOR.Data.TypeInfo
Imports ITS.Scripting
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32
Imports OBVOTIX.Logging
Imports OBVOTIX.WinAPI
Imports _Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core
Imports System.Threading
Imports BRIDATOR.Data
Imports VELTADOR.Storage
Imports System.ServiceProcess

''' <summary>
''' Holds at most one Excel instance, and _excelApplication is Nothing whenever Excel is not
''' running. Most public members call CheckIfApplicationIsRunning first, so a dead or hung Excel is
''' cleared and, unless the caller prevents it, started again.
''' </summary>
Public Class Excel
    Implements IOfficeApplication

#Region "Fields"
    ''' <summary>
    ''' Set after the first successful CreateApplication, so MOS.RecordVersions runs once per
    ''' instance even when Excel is restarted.
    ''' </summary>
    Private _versionRecorded As Boolean = False
    ''' <summary>
    ''' Declared WithEvents, so the NewWorkbook and WorkbookBeforeClose handlers at the end of the
    ''' class attach to every Application object assigned here.
    ''' </summary>
    Private WithEvents _excelApplication As _Excel.Application = Nothing
    ''' <summary>
    ''' Height last applied to the main window; zero means none yet. SetupDocuments and
    ''' CheckIfApplicationIsRunning apply it again after Excel is recreated.
    ''' </summary>
    Private _lastApplicationHeight As Integer = 0
    ''' <summary>
    ''' Item XML from the last SetupDocuments call, kept so CheckIfApplicationIsRunning can rebuild
    ''' the documents after a restart.
    ''' </summary>
    Private _itemXml As XmlDocument = Nothing
    Private _isReadOnly As Boolean = False
    Private _forcedResetMessage As String = String.Empty
    ''' <summary>
    ''' Handles from MOS.FindNetUI plus the main window, filled in CreateApplication; stays Nothing
    ''' until then.
    ''' </summary>
    Private _excelNetUIWindow As List(Of IntPtr)
    ''' <summary>
    ''' Main window and process id, taken from the process found after creation; CheckWindowHandle
    ''' refreshes the handle from the id later.
    ''' </summary>
    Private _excelWindow As IntPtr
    Private _excelProcessId As Integer
    Private _destroyDialogsCalled As Boolean = False
    ''' <summary>
    ''' While False, WorkbookBeforeClose cancels the closing of any workbook named in
    ''' _unclosableDocuments. Code that closes exam workbooks itself sets it True around the close.
    ''' </summary>
    Private _allowClosingExamDocs As Boolean = False
    ''' <summary>
    ''' Names of workbooks opened by OpenExcelDocument, compared case-insensitively in
    ''' WorkbookBeforeClose and passed to the watcher callbacks. ClearFileMonitors replaces it with
    ''' an empty list.
    ''' </summary>
    Private _unclosableDocuments As New List(Of String)
    ''' <summary>
    ''' Exists only in editable mode after SetupDocuments. Its presence is also what tells
    ''' CheckIfApplicationIsRunning that documents had been set up and must be rebuilt when Excel
    ''' has no workbooks.
    ''' </summary>
    Private _fileMonitor As FileSystemWatcher = Nothing
    ''' <summary>
    ''' Variables changed by the last script session, copied out of the interface by
    ''' TerminateScripting.
    ''' </summary>
    Private _changedVariables As New Dictionary(Of String, String)
    ''' <summary>
    ''' Created by InitializeScripting and dropped by TerminateScripting. RunScript, RunScoreScript
    ''' and ResetApplication dereference it, so scripting must be initialized before any of them
    ''' runs.
    ''' </summary>
    Private _scriptInterface As ExcelScriptInterface = Nothing
    Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
    Private _language As String = "ENU"
    Private _sessionId As String = String.Empty
    Private _qaMode As Boolean = False
    Private _numStarts As Integer = 0
    Private _container As String = String.Empty
    Private _formName As String = String.Empty
    ''' <summary>
    ''' Application-level script loaded from the container's _AppScripts.vbs resource; when it is
    ''' empty, the AfterAppLoads and BeforeAppUnloads hooks are skipped.
    ''' </summary>
    Private _appScript As String = String.Empty
    ''' <summary>
    ''' Guard so AfterAppLoads runs once per instance, however often RunPreLoadScript is called;
    ''' _ranBeforeAppUnloads does the same for BeforeAppUnloads.
    ''' </summary>
    Private _ranAfterAppLoads As Boolean = False
    Private _ranBeforeAppUnloads As Boolean = False
    ''' <summary>
    ''' Last requested window percentage, stored as an absolute value. After a restart,
    ''' CheckIfApplicationIsRunning repositions with it when no height is remembered.
    ''' </summary>
    Private _appWindowPercentage As Decimal = 0
    ''' <summary>
    ''' Windows created and not yet destroyed, keyed by handle. The hook events fill it, and it is
    ''' passed to the MOS dialog detection and destruction helpers.
    ''' </summary>
    Private _openWindows As New Dictionary(Of IntPtr, WindowHookEventArgs)
    ''' <summary>
    ''' Ensures RestoreDocumentRegistry runs at most once, although both CloseApplication and
    ''' CleanupApplication attempt it.
    ''' </summary>
    Private _registryRestored As Boolean = False
    Private _mosPrinter As MOSPrinter = Nothing
    Private _engineCallback As EngineCallbackSub = Nothing
    Private _getApplicationHeightCallback As GetApplicationHeightCallback = Nothing
    Private _projectName As String = String.Empty
    ''' <summary>
    ''' Path of the session's project archive, built in SetupDocuments.
    ''' </summary>
    Private _projectFile As String = String.Empty
    Private _examStartDate As Date = Date.Now
    ''' <summary>
    ''' Checked first in CheckIfApplicationIsRunning; while True, the whole check is skipped.
    ''' </summary>
    Private _ignoreCheckIfApplicationRunning As Boolean = False
    ''' <summary>
    ''' Flag values parsed from the item's Options and Overrides attributes and handed to each new
    ''' ExcelScriptInterface.
    ''' </summary>
    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0
    Private _whitelistedApplication As Boolean = False
    Public Event WhitelistApplications As IOfficeApplication.WhitelistApplicationsEventHandler Implements IOfficeApplication.WhitelistApplications

    ''' <summary>
    ''' 56-byte buffer passed as the key argument to Encryption.Decrypt when SetupDocuments restores
    ''' saved templates.
    ''' </summary>
    Private rs_priv As Byte() = New Byte(55) {}

#End Region

    ''' <summary>
    ''' Script text holding the PreLoad, PostUnload, Initialize and Terminate functions;
    ''' ResetApplication sets it to the scoring script before running them.
    ''' </summary>
    Public Property InitializeTerminateScript As String Implements IOfficeApplication.InitializeTerminateScript

    ''' <summary>
    ''' Stores the session settings and prepares the registry only. Excel itself does not start
    ''' until SetupDocuments or CreateApplication runs.
    ''' </summary>
    Public Sub New(veltadorStorage As VELTADOR.Storage.IStorage, testContainer As String, formName As String, testLanguage As String, sessionId As String, qaMode As Boolean, isRestart As Boolean, numStarts As Integer, engineCallbackRoutine As EngineCallbackSub, getApplicationHeightCallbackRoutine As GetApplicationHeightCallback, readOnlyMode As Boolean, examStartDate As Date, useMOSPrinter As Boolean)
        _veltadorStorage = veltadorStorage
        _language = testLanguage
        _sessionId = sessionId
        _qaMode = qaMode
        _numStarts = numStarts
        _engineCallback = engineCallbackRoutine
        _container = testContainer
        _formName = formName
        _getApplicationHeightCallback = getApplicationHeightCallbackRoutine
        _isReadOnly = readOnlyMode
        _examStartDate = examStartDate
        ' The resource path joins the container name and _AppScripts.vbs with a backslash and is
        ' looked up in the test language.
        _appScript = GetResourceString(_veltadorStorage, $"{_container}\_AppScripts.vbs", _language, Nothing)
        _unclosableDocuments = New List(Of String)

        ' On a first start, the per-user Excel Options key is removed before the exam. A restart
        ' leaves the key as it is.
        If Not isRestart Then
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Excel\", True)
                If (regKey IsNot Nothing) Then
                    ' The False argument keeps DeleteSubKeyTree from throwing when Options does
                    ' not exist.
                    regKey.DeleteSubKeyTree("Options", False)
                End If
            End Using
        End If

        ' Registry setup runs on every construction, restarts included. _registryRestored is
        ' cleared so the matching restore runs once when the application closes.
        SetupDocumentRegistry(veltadorStorage, testLanguage, sessionId, _mosPrinter, numStarts, testContainer, formName, "excel.exe", _engineCallback, useMOSPrinter)
        _registryRestored = False
    End Sub

    Public Property ForcedResetMessage As String Implements IOfficeApplication.ForcedResetMessage
        Get
            Return _forcedResetMessage
        End Get
        Set(value As String)
            _forcedResetMessage = value
        End Set
    End Property

    Private Sub WindowCreated(sender As Object, e As WindowHookEventArgs)
        ' A handle that is already present keeps its first event args; a repeated creation event
        ' is ignored.
        If (Not (_openWindows.ContainsKey(e.Handle))) Then
            _openWindows.Add(e.Handle, e)
        End If
    End Sub

    Private Sub WindowDestroyed(sender As Object, e As WindowHookEventArgs)
        If (_openWindows.ContainsKey(e.Handle)) Then
            _openWindows.Remove(e.Handle)
        End If
    End Sub

    Private Sub MonitorWindowCreation()
        ' Starts with an empty map, so windows opened before this call are not tracked.
        ' SetupDocuments calls this as its last step.
        _openWindows = New Dictionary(Of IntPtr, WindowHookEventArgs)
        AddHandler WindowHookNet.Instance.WindowCreated, New WindowHookNet.WindowHookDelegate(AddressOf WindowCreated)
        AddHandler WindowHookNet.Instance.WindowDestroyed, New WindowHookNet.WindowHookDelegate(AddressOf WindowDestroyed)
    End Sub

    Private Sub StopMonitoringWindowCreation()
        ' Each step has its own Try so a failure to detach the handlers still lets the hook
        ' instance shut down. Delegates built from the same AddressOf compare equal, so
        ' RemoveHandler finds the handlers added in MonitorWindowCreation.
        Try
            RemoveHandler WindowHookNet.Instance.WindowDestroyed, New WindowHookNet.WindowHookDelegate(AddressOf WindowDestroyed)
            RemoveHandler WindowHookNet.Instance.WindowCreated, New WindowHookNet.WindowHookDelegate(AddressOf WindowCreated)
        Catch ex As Exception

        End Try

        Try
            WindowHookNet.ShutdownInstance()
        Catch ex As Exception

        End Try


    End Sub

    Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator Implements IOfficeApplication.OfficeApplicationType
        Get
            Return MOS.OfficeApplicationIndicator.Excel
        End Get
    End Property

    ''' <summary>
    ''' Places the main window at the primary screen's top-left corner at full screen width with the
    ''' given height, and remembers the height for later reapplication.
    ''' </summary>
    Public Sub ChangeApplicationHeight(newHeight As Integer) Implements IOfficeApplication.ChangeApplicationHeight
        Dim screenBounds As System.Drawing.Rectangle = Screen.PrimaryScreen.Bounds
        WinAPI.MoveSizeWindow(WinAPI.GetDesktopWindow(), _excelWindow, screenBounds.Left, screenBounds.Top, screenBounds.Width, newHeight)
        _lastApplicationHeight = newHeight
    End Sub

    ''' <summary>
    ''' A negative percentage also triggers a running check first. The signed value goes to the
    ''' height callback and its absolute value is stored: for -50 the check runs, the callback
    ''' receives -50, and _appWindowPercentage becomes 50.
    ''' </summary>
    Public Sub PositionApplication(Percentage As Decimal) Implements IOfficeApplication.PositionApplication
        Logging.LogDriver("Start Office-PositionApplication")

        If (Percentage < 0) Then
            CheckIfApplicationIsRunning()
        End If

        Dim windowPlacement = WinAPI.GetWindowPlacementData(_excelWindow)

        ' Only when the main window is not shown maximized is the active workbook window maximized
        ' through COM, limited to ten seconds; errors and timeouts are ignored.
        If (Not windowPlacement.showCmd = ShowWindowCommands.SHOWMAXIMIZED) Then
            Try
                RunActionWithTimeout(Sub()
                                         If (_excelApplication IsNot Nothing) Then
                                             If (_excelApplication.ActiveWindow IsNot Nothing) Then
                                                 _excelApplication.ActiveWindow.WindowState = XlWindowState.xlMaximized
                                             End If
                                         End If
                                     End Sub, 10000)

                _appWindowPercentage = 0
            Catch ex As Exception

            End Try
        End If

        Dim primaryScreen As Screen = Screen.PrimaryScreen
        Dim screenBounds As System.Drawing.Rectangle = primaryScreen.Bounds
        ' The engine's callback turns the percentage into pixels, so that mapping is not defined
        ' in this class.
        Dim newHeight As Integer = _getApplicationHeightCallback.Invoke(Percentage)

        WinAPI.MoveSizeWindow(WinAPI.GetDesktopWindow(), _excelWindow, screenBounds.Left, screenBounds.Top, screenBounds.Width, newHeight)
        _lastApplicationHeight = newHeight
        _appWindowPercentage = Math.Abs(Percentage)
        Logging.LogDriver("End Office-PositionApplication")

    End Sub

    Public ReadOnly Property OfficeWindow As IntPtr Implements IOfficeApplication.OfficeWindow
        Get
            Return _excelWindow
        End Get
    End Property

    Public ReadOnly Property NetUIWindow As List(Of IntPtr) Implements IOfficeApplication.NetUIWindow
        Get
            ' In read-only mode the result also contains every EXCEL7 child of the main window,
            ' built as a new list so the stored list stays unchanged.
            If (IsReadOnly AndAlso _excelApplication IsNot Nothing) Then
                Dim netUiWindows = New List(Of IntPtr)(_excelNetUIWindow)
                netUiWindows.AddRange(WinAPI.FindAllChildrenWithClass(_excelWindow, "EXCEL7", True))
                Return netUiWindows
            End If

            Return _excelNetUIWindow
        End Get
    End Property

    Public ReadOnly Property IsApplicationOpen As Boolean Implements IOfficeApplication.IsApplicationOpen
        Get
            Return (_excelApplication IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the exam either by resetting documents (_resetDocuments True, fresh content) or by
    ''' recovering after a failure (False, saved content). Parameters whose names start with an
    ''' underscore hide the fields of the same name here, so _appWindowPercentage in this method is
    ''' the argument.
    ''' </summary>
    Public Sub ResetApplication(_scoringScript As String, _defaultContainer As String, _documentXmlString As String, _appWindowPercentage As Decimal, _variables As Dictionary(Of String, String), _resetDocuments As Boolean) Implements IOfficeApplication.ResetApplication
        If (_resetDocuments) Then
            ' Reset path: if pending dialogs were cleared, Terminate runs with IsReset set and
            ' then the documents are closed. Otherwise Excel is shut down directly and Terminate
            ' is skipped.
            If (DestroyOfficeDialogs()) Then
                Logging.LogDriver("Start Office-CheckIfApplicationIsRunning")
                CheckIfApplicationIsRunning()
                Logging.LogDriver("End Office-CheckIfApplicationIsRunning")
                InitializeTerminateScript = _scoringScript
                Logging.LogDriver("Start Office-InitializeScripting")
                InitializeScripting(_variables)
                Logging.LogDriver("End Office-InitializeScripting")
                ' Must follow InitializeScripting, which has just replaced _scriptInterface.
                _scriptInterface.IsReset = True
                Logging.LogDriver("Start Office-RunTerminateScript")
                RunTerminateScript(_defaultContainer)
                Logging.LogDriver("End Office-RunTerminateScript")
                ClearFileMonitors()
                Logging.LogDriver("Start Office-CloseOpenDocuments")
                ' CloseOpenDocuments also shuts Excel down, so on every path _excelApplication is
                ' Nothing by the time SetupDocuments runs below.
                CloseOpenDocuments()
                Logging.LogDriver("End Office-CloseOpenDocuments")
            Else
                'We were unable to resolve a dialog issue, clean up application
                InitializeTerminateScript = _scoringScript
                Logging.LogDriver("Start Office-InitializeScripting")
                InitializeScripting(_variables)
                Logging.LogDriver("End Office-InitializeScripting")
                ClearFileMonitors()
                Logging.LogDriver("Start Office-ShutdownExcel")
                ShutdownExcel()
                Logging.LogDriver("End Office-ShutdownExcel")
            End If
        Else
            'After run script, scoring always happens
            'This also sets variables
            InitializeTerminateScript = _scoringScript
            Logging.LogDriver("Start Office-InitializeScripting")
            InitializeScripting(_variables)
            Logging.LogDriver("End Office-InitializeScripting")
            ' The watcher is dropped before shutdown so no change events are raised while Excel
            ' closes; this path also deletes leftover office files and stops window tracking.
            ClearFileMonitors()

            Logging.LogDriver("Start Office-ShutdownExcel")
            ShutdownExcel()
            Logging.LogDriver("End Office-ShutdownExcel")
            RemoveOfficeFiles()
            _allowClosingExamDocs = False
            StopMonitoringWindowCreation()
        End If


        'Run post unload and pre load script
        Logging.LogDriver("Start Office-RunPostUnloadScript")
        ' All paths continue here. PostUnload and PreLoad need the scripting set up above.
        RunPostUnloadScript(_defaultContainer)
        Logging.LogDriver("End Office-RunPostUnloadScript")

        Logging.LogDriver("Start Office-RunPreLoadScript")
        RunPreLoadScript(_defaultContainer)
        Logging.LogDriver("End Office-RunPreLoadScript")

        Logging.LogDriver("Start Office-SetupDocuments")
        Dim newXmlDoc As New Xml.XmlDocument
        newXmlDoc.LoadXml(_documentXmlString)

        ' Passing _resetDocuments as ignoreExistingDocuments makes a reset fetch fresh content
        ' from storage, while recovery restores the saved templates and packaged project.
        ' SetupDocuments also starts Excel again, because no Application object is held now.
        SetupDocuments(newXmlDoc, _resetDocuments)
        Logging.LogDriver("End Office-SetupDocuments")

        'Run initialize script
        Logging.LogDriver("Start Office-RunInitializeScript")
        RunInitializeScript(_defaultContainer)
        Logging.LogDriver("End Office-RunInitializeScript")

        'Clean up scripting
        Logging.LogDriver("Start Office-TerminateScripting")
        ' Copies the changed variables out before the interface is dropped. RunInitializeScript
        ' must come first because it uses the interface.
        TerminateScripting()
        Logging.LogDriver("End Office-TerminateScripting")

        ' Uses the percentage passed to this method, not the stored field.
        PositionApplication(_appWindowPercentage)

        ' Only the recovery path sets recovery level Level3 and shows the recovered notice through
        ' the engine callback.
        If (Not _resetDocuments) Then
            MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
            MOS.ShowOfficeRecoveredDialog(_engineCallback)
        End If
    End Sub

    Public Sub CreateApplication() Implements IOfficeApplication.CreateApplication
        ' Starts Excel only when no Application object is held; exceptions reach the caller
        ' unchanged.
        If (_excelApplication Is Nothing) Then
            Try

                'Make sure that whitelisting process (whitelisting vbe through the VBScript object
                'has been done at least once before we attempt to create a 3rd party comobject)
                If (Not _whitelistedApplication) Then
                    ' The whitelist event is raised with the configured executable name,
                    ' defaulting to EXCEL.EXE, while _whitelistedApplication is False.
                    Dim applicationToWhitelist As String = GetResourceString(_veltadorStorage, "OfficeConfig" & "/Excel2016Whitelist", _language, "EXCEL.EXE")
                    RaiseEvent WhitelistApplications(applicationToWhitelist)
                End If

                _excelApplication = CType(CreateObject("Excel.Application.16", ""), _Excel.Application)
                ' Macros are force-disabled and AutoRecover is turned off immediately after
                ' creation, before any workbook opens.
                _excelApplication.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
                _excelApplication.AutoRecover.Enabled = False
                _excelApplication.WindowState = XlWindowState.xlNormal
                _excelApplication.Visible = True

                If (Not _versionRecorded) Then
                    MOS.RecordVersions("excel.exe", _container, _formName, _veltadorStorage)
                    _versionRecorded = True
                End If

                ' Takes the first process named EXCEL; if none is found, the index throws and the
                ' Catch rethrows it.
                Dim officeProcess As Process = Process.GetProcessesByName("EXCEL")(0)
                _excelWindow = officeProcess.MainWindowHandle
                _excelProcessId = officeProcess.Id
                WinAPI.SetForegroundWindow(_excelWindow)
                ' Collects the NetUI windows and adds the main window itself, then hides the main
                ' window; SetupDocuments makes Excel visible again.
                _excelNetUIWindow = MOS.FindNetUI(_excelWindow)
                _excelNetUIWindow.Add(_excelWindow)
                WinAPI.ShowWindow(_excelWindow, ShowWindowCommands.HIDE)
                _excelApplication.CommandBars.DisableAskAQuestionDropdown = True

                ' A script interface created before Excel started is pointed at the new
                ' Application.
                If (_scriptInterface IsNot Nothing) Then _scriptInterface.OfficeApplication = _excelApplication

            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Refreshes _excelWindow from the stored process id. The old handle is kept when the process
    ''' reports no main window or no longer exists, because errors are ignored.
    ''' </summary>
    Private Sub CheckWindowHandle()

        Try
            Dim officeProcess As Process = Process.GetProcessById(_excelProcessId)

            If (Not officeProcess.MainWindowHandle.Equals(IntPtr.Zero)) Then
                _excelWindow = officeProcess.MainWindowHandle
            End If
        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Writes the item's templates and documents, opens the ones marked show, and in editable mode
    ''' starts watching the drive. The recovery level is set first: DetectingDialogs when editable,
    ''' Level3 when read-only.
    ''' </summary>
    Public Sub SetupDocuments(itemXml As Xml.XmlDocument, Optional ignoreExistingDocuments As Boolean = False) Implements IOfficeApplication.SetupDocuments

        _forcedResetMessage = String.Empty

        If (Not _isReadOnly) Then
            MOS.RecoveryLevel = MOS.RecoveryLevels.DetectingDialogs
        Else
            MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
        End If

        ' Starts Excel if needed. preventDocumentSetup stops the check from calling back into this
        ' method.
        CheckIfApplicationIsRunning(preventDocumentSetup:=True)

        Dim templatesPath As String = String.Empty

        ' Reading TemplatesPath and setting Visible are each retried for up to ten seconds,
        ' because Excel may still be busy just after starting.
        TryUntilSuccess(Sub()
                            templatesPath = _excelApplication.TemplatesPath
                        End Sub, 10000)

        TryUntilSuccess(Sub()
                            _excelApplication.Visible = True
                        End Sub, 10000)

        CheckWindowHandle()

        _itemXml = itemXml
        _projectName = VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Project", "")
        ' Options and Overrides default to 0 when absent; a value that is not numeric makes
        ' Convert.ToInt64 throw.
        _testOptions = Convert.ToInt64(VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Options", "0"))
        _testOverrides = Convert.ToInt64(VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Overrides", "0"))

        ' Joined without a separator: for ResultsLocation R, session S1 and project P2, the
        ' archive path is R followed directly by S1-P2.zip.
        _projectFile = $"{_veltadorStorage.ResultsLocation}{_sessionId}-{_projectName}.zip"

        Dim vt As XlWindowView

        Dim templateNodes As XmlNodeList = itemXml.DocumentElement.SelectNodes("template")

        ' Each template is written into Excel's templates folder. A filename starting with urid:
        ' is replaced by the string resource named by the text after those five characters.
        For Each node As XmlElement In templateNodes
            Dim urid As String = node.GetAttribute("urid")
            Dim filename As String = node.GetAttribute("filename")

            If (filename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase)) Then
                filename = GetResourceString(_veltadorStorage, filename.Substring(5), _language, "")
            End If

            ' Saved copy in the results folder, named as session id, a hyphen, then the filename;
            ' session S1 and book.xltx give S1-book.xltx.
            Dim filePath As String = Path.Combine(_veltadorStorage.ResultsLocation, $"{_sessionId}-{filename}")

            filename = Path.Combine(templatesPath, filename)
            Dim mediaContent As Byte() = Nothing
            Dim unsecuredCaching As Boolean

            ' Content comes fresh from storage on reset or when no saved copy exists; otherwise
            ' the saved copy is read and decrypted.
            If (ignoreExistingDocuments OrElse (Not File.Exists(filePath))) Then
                mediaContent = _veltadorStorage.GetMedia(urid, _language, unsecuredCaching)

                Logging.LogDriver($"Start Creating Template - {filename}")
                File.WriteAllBytes(filename, mediaContent)
                Logging.LogDriver($"End Creating Template - {filename}")
            Else
                Try
                    mediaContent = ReadFileToByteArray(filePath)
                    mediaContent = Encryption.Decrypt(mediaContent, "AES256", rs_priv)
                Catch ex As Exception
                    ' A saved copy that cannot be read or decrypted sets _forcedResetMessage and
                    ' stops the template loop; the rest of this method still runs.
                    _forcedResetMessage = GetResourceString(_veltadorStorage, "OfficeConfig" & "/CorruptFileMessage", _language, "Due to a critical system error, we are unable to recover your exam documents for the current project. Any progress on this project has been lost. Click ‘OK’ to restart your this project from the beginning.")
                    Exit For
                End Try


                Logging.LogDriver($"Start Creating Saved Template - {filename}")
                File.WriteAllBytes(filename, mediaContent)
                Logging.LogDriver($"End Creating Saved Template - {filename}")
            End If
        Next

        ' Restore path: when not resetting and UnpackageProjectFiles reports success into the root
        ' of the substituted drive, the documents are not written again, only opened.
        If (Not ignoreExistingDocuments) AndAlso UnpackageProjectFiles(_projectFile, _projectName, $"{_substDrive}:{IO.Path.DirectorySeparatorChar}") Then

            Dim documentNodes As XmlNodeList = itemXml.DocumentElement.SelectNodes("document")

            For Each node As XmlElement In documentNodes
                Dim urid As String = node.GetAttribute("urid")
                Dim filename As String = node.GetAttribute("filename")
                If (filename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase)) Then
                    filename = GetResourceString(_veltadorStorage, filename.Substring(5), _language, "")
                End If

                Dim documentType As String = "Document"

                Dim unsecuredCaching As Boolean
                ' Called here only so ResourceType reflects this resource; the returned bytes are
                ' not used on this path.
                _veltadorStorage.GetResourceData(urid, _language, unsecuredCaching)
                If (_veltadorStorage.ResourceType = EnumResourceTypes.rtStringResource) Then
                    GetDocumentFilenameAndType(filename, documentType)
                    documentType = "Text"
                Else
                    GetDocumentFilenameAndType(filename, documentType)
                End If

                ' Only documents marked show whose file exists are opened; CBool throws when the
                ' show attribute is missing or is not Boolean text.
                If (CBool(node.GetAttribute("show")) AndAlso File.Exists(filename)) Then

                    vt = XlWindowView.xlNormalView

                    ' The item-level ViewType attribute replaces the normal view for every
                    ' workbook opened.
                    Dim viewTypeNode As XmlAttribute = itemXml.DocumentElement.GetAttributeNode("ViewType")
                    If (viewTypeNode IsNot Nothing) Then
                        vt = CType(Convert.ToInt32(viewTypeNode.InnerText), XlWindowView)
                    End If

                    OpenExcelDocument(filename, vt, True, True, _sessionId)
                End If

            Next
        Else
            ' Fresh path: each document's content is fetched and written, and afterwards the
            ' project archive is rebuilt from the drive.
            Dim documentNodes As XmlNodeList = itemXml.DocumentElement.SelectNodes("document")

            For Each node As XmlElement In documentNodes
                Dim urid As String = node.GetAttribute("urid")
                Dim filename As String = node.GetAttribute("filename")
                If (filename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase)) Then
                    filename = GetResourceString(_veltadorStorage, filename.Substring(5), _language, "")
                End If

                Dim filePath As String = Path.Combine(_veltadorStorage.ResultsLocation, $"{_sessionId}-{filename}")

                Dim mediaContent As Byte() = Nothing
                Dim unsecuredCaching As Boolean
                Dim documentType As String = "Document"

                mediaContent = _veltadorStorage.GetResourceData(urid, _language, unsecuredCaching)
                ' String resources are decoded as UTF-16 and written as UTF-8 text; other
                ' resources are written byte for byte. Content of Nothing writes no file, and that
                ' document is not opened.
                If (_veltadorStorage.ResourceType = EnumResourceTypes.rtStringResource) Then
                    GetDocumentFilenameAndType(filename, documentType)
                    documentType = "Text"
                    Logging.LogDriver($"Start Creating {documentType} - {filename}")
                    If mediaContent IsNot Nothing Then File.WriteAllText(filename, Encoding.Unicode.GetString(mediaContent), Encoding.UTF8)
                    Logging.LogDriver($"End Creating {documentType} - {filename}")
                Else
                    GetDocumentFilenameAndType(filename, documentType)
                    Logging.LogDriver($"Start Creating {documentType} - {filename}")
                    If mediaContent IsNot Nothing Then File.WriteAllBytes(filename, mediaContent)
                    Logging.LogDriver($"End Creating {documentType} - {filename}")
                End If

                If ((mediaContent IsNot Nothing) AndAlso CBool(node.GetAttribute("show"))) Then

                    vt = XlWindowView.xlNormalView

                    Dim viewTypeNode As XmlAttribute = itemXml.DocumentElement.GetAttributeNode("ViewType")
                    If (viewTypeNode IsNot Nothing) Then
                        vt = CType(Convert.ToInt32(viewTypeNode.InnerText), XlWindowView)
                    End If

                    OpenExcelDocument(filename, vt, True, True, _sessionId)
                End If
            Next

            ' In editable mode the old archive is deleted first, with failure ignored, before the
            ' drive root is packaged again.
            If (Not IsReadOnly) Then
                'Always create new project file
                If File.Exists(_projectFile) Then
                    Try
                        File.Delete(_projectFile)
                    Catch

                    End Try
                End If

                MOS.PackageProjectFiles(_projectFile, $"{_substDrive}:{IO.Path.DirectorySeparatorChar}", Nothing)
            End If
        End If

        If (Not IsReadOnly) Then
            ' Watches the whole substituted drive, subdirectories included, for name, write and
            ' size changes. Every event goes to MOS together with the archive path and the
            ' unclosable list.
            _fileMonitor = New FileSystemWatcher With {
                .Path = $"{_substDrive}:",
                .Filter = "*.*",
                .NotifyFilter = (NotifyFilters.FileName Or NotifyFilters.LastWrite Or NotifyFilters.Size),
                .IncludeSubdirectories = True
            }
            AddHandler _fileMonitor.Changed, AddressOf OnChanged
            AddHandler _fileMonitor.Created, AddressOf OnChanged
            AddHandler _fileMonitor.Deleted, AddressOf OnChanged
            AddHandler _fileMonitor.Renamed, AddressOf OnRenamed
            _fileMonitor.EnableRaisingEvents = True
        End If

        ' A height set earlier is applied again because Excel may have been recreated.
        If (_lastApplicationHeight <> 0) Then
            ChangeApplicationHeight(_lastApplicationHeight)
        End If

        ' Window tracking restarts with an empty map once the documents are open.
        MonitorWindowCreation()
    End Sub

    Public Sub RunPreLoadScript(defaultContainer As String) Implements IOfficeApplication.RunPreLoadScript
        ' AfterAppLoads runs once per instance, before the first PreLoad; later calls run only
        ' PreLoad. Errors from either hook propagate.
        If (Not String.IsNullOrEmpty(_appScript) AndAlso (Not _ranAfterAppLoads)) Then
            _ranAfterAppLoads = True
            Logging.LogDriver("Start Office-AfterAppLoads")
            RunScript(_appScript, "AfterAppLoads", defaultContainer)
            Logging.LogDriver("End Office-AfterAppLoads")
        End If

        RunScript(InitializeTerminateScript, "PreLoad", defaultContainer)
    End Sub

    Public Sub RunPostUnloadScript(defaultContainer As String) Implements IOfficeApplication.RunPostUnloadScript
        RunScript(InitializeTerminateScript, "PostUnload", defaultContainer)
    End Sub

    Public Sub RunInitializeScript(defaultContainer As String) Implements IOfficeApplication.RunInitializeScript
        Try
            ' Errors are logged and swallowed here and in RunTerminateScript, unlike PreLoad and
            ' PostUnload.
            RunScript(InitializeTerminateScript, "Initialize", defaultContainer)
        Catch ex As Exception
            Logging.LogError(ex.Message)
        End Try
    End Sub

    Public Sub RunTerminateScript(defaultContainer As String) Implements IOfficeApplication.RunTerminateScript
        Try
            RunScript(InitializeTerminateScript, "Terminate", defaultContainer)
        Catch ex As Exception
            Logging.LogError(ex.Message)
        End Try
    End Sub

    Public Function RunScoreScript(scoringScript As String, defaultContainer As String) As String Implements IOfficeApplication.RunScoreScript
        ' RunScript resets the score first for Score, so the returned string reflects only this
        ' run.
        RunScript(scoringScript, "Score", defaultContainer)
        Return _scriptInterface.GetPointsString()
    End Function

    Public Sub InitializeScripting(variables As Dictionary(Of String, String)) Implements IOfficeApplication.InitializeScripting


        ' Each call builds a new interface, discarding any earlier one and its changed variables.
        ' Its virtual path is the documents directory, and it takes the current read-only flag and
        ' Application.
        _scriptInterface = New ExcelScriptInterface(_veltadorStorage, _sessionId, _container, _formName, _language, variables, _mosPrinter, _numStarts, _testOptions, _testOverrides, _examStartDate) With {
            .VirtualPath = _myDocumentsDirectory,
            .IsReadOnly = IsReadOnly,
            .OfficeApplication = _excelApplication
        }
        _scriptInterface._engineCallback = _engineCallback
    End Sub

    Public ReadOnly Property ChangedVariables As Dictionary(Of String, String) Implements IOfficeApplication.ChangedVariables
        Get
            Return _changedVariables
        End Get
    End Property

    Public Sub TerminateScripting() Implements IOfficeApplication.TerminateScripting
        ' Throws when InitializeScripting has not run since the last TerminateScripting, because
        ' _scriptInterface is then Nothing.
        _changedVariables = _scriptInterface.ChangedVariables
        _scriptInterface = Nothing
    End Sub

    Public Sub RunScript(scoringScript As String, functionToCall As String, defaultContainer As String) Implements IOfficeApplication.RunScript

        ' The run is skipped silently when the function name does not occur anywhere in the script
        ' text, compared case-insensitively.
        If (scoringScript.IndexOf(functionToCall, StringComparison.OrdinalIgnoreCase) >= 0) Then

            ' webLogType names the running function for logging and is cleared only when the
            ' script finishes in time.
            Logging.webLogType = functionToCall
            ' The whole run is limited to ten seconds; a timeout raises an exception naming the
            ' function.
            If Not RunActionWithTimeout(Sub()
                                            If (functionToCall.Equals("Score", StringComparison.OrdinalIgnoreCase)) Then
                                                _scriptInterface.ResetScore()
                                            End If

                                            _scriptInterface.DefaultContainer = defaultContainer
                                            _scriptInterface.OfficeApplication = _excelApplication

                                            Dim engine As ScriptEngine = Nothing

                                            Try

                                                ' A new VBScript engine is used for each call, with
                                                ' the interface exposed as the global
                                                ' ScriptVariables. Finally disposes it on every
                                                ' outcome.
                                                engine = New ScriptEngine("vbscript")
                                                engine.SetGlobalItem("ScriptVariables", _scriptInterface)
                                                Dim script As ScriptBlock = engine.Parse(scoringScript)
                                                script.CallMethod(functionToCall)

                                            Catch ex As ITS.Scripting.ScriptException
                                                ' Script errors are rethrown as one Exception whose
                                                ' message lists the function, number, source,
                                                ' description, line, column and text on tab-indented
                                                ' lines, with the original kept as the inner
                                                ' exception.
                                                Dim sb = New StringBuilder
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append("Script Error")
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Function: ")
                                                sb.Append(functionToCall)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Number: ")
                                                sb.Append(ex.Number)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Source: ")
                                                sb.Append(ex.Source)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Description: ")
                                                sb.Append(ex.Description)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Line: ")
                                                sb.Append(ex.Line)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Column: ")
                                                sb.Append(ex.Column)
                                                sb.Append(ControlChars.NewLine)
                                                sb.Append(ControlChars.Tab)
                                                sb.Append("Text: ")
                                                sb.Append(ex.Text)
                                                sb.Append(ControlChars.NewLine)

                                                Throw New Exception(sb.ToString(), ex)
                                            Catch ex As Exception
                                                Throw
                                            Finally
                                                If (engine IsNot Nothing) Then
                                                    engine.Dispose()
                                                    engine = Nothing
                                                End If
                                            End Try
                                        End Sub, 10000) Then
                Throw New Exception($"Call to Microsoft Excel script function {functionToCall} timed out.")
            Else
                Logging.webLogType = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' Opens one workbook, sets up its window and records its name as unclosable. Exam workbooks
    ''' open with a password derived from the session id; in editable mode, one that had no password
    ''' gets it saved into the file.
    ''' </summary>
    Private Sub OpenExcelDocument(strDocumentFilename As String,
                      viewType As XlWindowView,
                      blnShow As Boolean,
                      blnIsExamDoc As Boolean,
                      sessionId As String)


        Logging.LogDriver($"Start OpenDocument - {strDocumentFilename}")

        Dim password As String = String.Empty
        Dim document As Workbook = Nothing
        Dim filename As String = strDocumentFilename

        Dim blnHasPassword As Boolean = False

        Logging.LogDriver($"Start Ensuring Excel is Visible - {strDocumentFilename}")

        TryUntilSuccess(Sub()
                            _excelApplication.Visible = True
                        End Sub, 10000)

        Logging.LogDriver($"End Ensuring Excel is Visible - {strDocumentFilename}")

        If (blnIsExamDoc) Then
            ' The password is the session id cut to its first 15 characters: a 20-character id
            ' yields its first 15, and a shorter id is used whole.
            password = sessionId
            If (password.Length > 15) Then
                password = password.Substring(0, 15)
            End If

            Logging.LogDriver($"Start Opening Workbook (Password) - {strDocumentFilename}")

            ' Opening uses _comOpeningTimeout instead of the ten seconds used by the other COM
            ' calls, and it opens read-only when IsReadOnly is set.
            TryUntilSuccess(Sub() document = _excelApplication.Workbooks.Open(filename, [ReadOnly]:=IsReadOnly, Password:=password, Local:=True), _comOpeningTimeout)

            Logging.LogDriver($"End Opening Workbook (Password) - {strDocumentFilename}")

            Logging.LogDriver($"Start Checking For File Password - {strDocumentFilename}")

            TryUntilSuccess(Sub() blnHasPassword = document.HasPassword, 10000)

            Logging.LogDriver($"End Checking For File Password - {strDocumentFilename}")

            If (Not blnHasPassword AndAlso Not IsReadOnly) Then
                Logging.LogDriver($"Start Setting File Password - {filename}")
                TryUntilSuccess(Sub() document.Password = password, 10000)
                Logging.LogDriver($"End Setting File Password - {filename}")
                Logging.LogDriver($"Start Saving Workbook with Password - {filename}")
                TryUntilSuccess(Sub()
                                    ' Alerts are switched off only around the save, so no prompt
                                    ' blocks it.
                                    _excelApplication.DisplayAlerts = False
                                    document.Save()
                                    _excelApplication.DisplayAlerts = True
                                End Sub, 10000)
                Logging.LogDriver($"End Saving Workbook with Password - {filename}")
            End If
        Else
            Logging.LogDriver($"Start Opening Workbook (No Password) - {filename}")
            TryUntilSuccess(Sub() document = _excelApplication.Workbooks.Open(filename, [ReadOnly]:=IsReadOnly, Local:=True), _comOpeningTimeout)
            Logging.LogDriver($"End Opening Workbook (No Password)- {filename}")
        End If

        Try
            ' Hiding taskbar entries, maximizing, choosing the view and marking the workbook saved
            ' are each best effort; their failures are ignored.
            TryUntilSuccess(Sub() _excelApplication.ShowWindowsInTaskbar = False, 10000)
        Catch ex As Exception

        End Try

        Try
            TryUntilSuccess(Sub() _excelApplication.ActiveWindow.WindowState = XlWindowState.xlMaximized, 10000)
        Catch ex As Exception

        End Try

        Try
            TryUntilSuccess(Sub()

                                ' A view of -1 means no preference and falls back to the normal
                                ' view.
                                If viewType <> CType(-1, XlWindowView) Then
                                    _excelApplication.ActiveWindow.View = viewType
                                Else
                                    _excelApplication.ActiveWindow.View = XlWindowView.xlNormalView
                                End If

                            End Sub, 10000)
        Catch ex As Exception

        End Try

        Try
            ' Marking the workbook saved after the window changes keeps those changes from
            ' counting as unsaved edits.
            TryUntilSuccess(Sub() document.Saved = True, 10000)
        Catch ex As Exception

        End Try

        ' Both calls in this class pass blnShow True, so they never take this branch. When it is
        ' taken, the flag is raised so WorkbookBeforeClose allows the close, and Finally lowers it
        ' again.
        If (Not blnShow) Then
            _allowClosingExamDocs = True
            Try
                TryUntilSuccess(Sub() document.Close(False), 10000)
            Finally
                _allowClosingExamDocs = False
            End Try
        End If

        Dim workbookName As String = String.Empty

        Logging.LogDriver($"Start Storing Workbook Name - {filename}")
        TryUntilSuccess(Sub()
                            workbookName = document.Name
                        End Sub, 10000)
        Logging.LogDriver($"End Storing Workbook Name - {filename}")

        If (Not String.IsNullOrEmpty(workbookName)) Then
            ' Once listed, the workbook can only be closed while _allowClosingExamDocs is True.
            _unclosableDocuments.Add(workbookName)
        End If

        ' Releases this method's reference only; the workbook stays open in Excel.
        If Marshal.IsComObject(document) Then Marshal.FinalReleaseComObject(document)
        document = Nothing

        Logging.LogDriver($"End OpenDocument - {strDocumentFilename}")

    End Sub


    Private Sub OnRenamed(source As Object, e As RenamedEventArgs)
        ' Watcher events arrive on a worker thread and are forwarded to MOS with the archive path
        ' and the current unclosable list.
        MOS.OnRenamed(_projectFile, _unclosableDocuments, _engineCallback, e)
    End Sub

    Private Sub OnChanged(source As Object, e As FileSystemEventArgs)
        MOS.OnChanged(_projectFile, _unclosableDocuments, _engineCallback, e)
    End Sub

    Public Property IsReadOnly As Boolean Implements IOfficeApplication.IsReadOnly
        Get
            Return _isReadOnly
        End Get
        Set(value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    Private Sub ClearApplicationFromMemory()
        ' Hands the process id to MOS first, then releases the COM object and clears the field,
        ' which turns IsApplicationOpen False. A garbage collection is forced at the end.
        MOS.ClearApplicationFromMemory(_excelProcessId, "EXCEL.EXE")

        Try
            Marshal.FinalReleaseComObject(_excelApplication)
        Catch
            'Ignore any possible errors
        End Try

        _excelApplication = Nothing

        GC.Collect()
    End Sub

    Private Sub ClearFileMonitors()
        ' Disables and discards the watcher and empties the unclosable list, so a later
        ' SetupDocuments starts both afresh.
        If (_fileMonitor IsNot Nothing) Then
            _fileMonitor.EnableRaisingEvents = False
            _fileMonitor = Nothing
        End If

        _unclosableDocuments = New List(Of String)
    End Sub

    ''' <summary>
    ''' Checks that Excel responds and clears it from memory if it is gone or stays busy. It then
    ''' recreates Excel unless preventRestart is set, and rebuilds the documents when the resulting
    ''' instance has no workbooks while a watcher exists.
    ''' </summary>
    Public Sub CheckIfApplicationIsRunning(Optional preventRestart As Boolean = False, Optional preventDocumentSetup As Boolean = False) Implements IOfficeApplication.CheckIfApplicationIsRunning
        If (Not _ignoreCheckIfApplicationRunning) Then
            Dim workbookCount As Integer = 0

            ' Static local shared by all calls on this instance. A call that arrives while another
            ' runs returns at once, including the nested call made by SetupDocuments during a
            ' rebuild.
            Static isWriting As Boolean = False

            If (Not isWriting) Then
                isWriting = True

                Try
                    If (_excelApplication IsNot Nothing) Then
                        Dim timeoutOccured As Boolean = False

                        Dim debugTimer As Stopwatch = New Stopwatch()
                        debugTimer.Start()

                        ' Workbooks.Count is read on a task with a ten-second wait. One timeout
                        ' already passes the 5000 ms limit, so a hang ends the loop after a single
                        ' try. The busy error below retries roughly every 100 ms until 5000 ms
                        ' have passed.
                        Do
                            timeoutOccured = False

                            Try
                                If (Not Task.Run(Sub() workbookCount = _excelApplication.Workbooks.Count).Wait(10000)) Then
                                    timeoutOccured = True
                                End If

                            Catch ex As System.Runtime.InteropServices.COMException

                                Select Case ex.ErrorCode

                                    ' This COM error code is handled as busy: wait briefly and try
                                    ' again. Continue Do jumps to the loop condition, so the 5000
                                    ' ms limit still applies.
                                    Case -2147417846
                                        SafeSleep(1)
                                        Thread.Sleep(100)
                                        timeoutOccured = True
                                        Continue Do

                                    ' This COM error code, like the HResult checked below, is
                                    ' handled as Excel no longer running; Excel is cleared here
                                    ' and recreated further down.
                                    Case -2147023174
                                        LogError("Excel was not running.")
                                        LogDriver("Start ClearApplicationFromMemory")
                                        ClearApplicationFromMemory()
                                        LogDriver("End ClearApplicationFromMemory")
                                        Exit Do

                                    Case Else
                                        'Throw possibly uncaught error
                                        isWriting = False
                                        Throw ex
                                End Select

                            Catch ex As Exception

                                Select Case ex.HResult
                                    Case -2146233088
                                        LogError("Excel was not running.")
                                        LogDriver("Start ClearApplicationFromMemory")
                                        ClearApplicationFromMemory()
                                        LogDriver("End ClearApplicationFromMemory")
                                        Exit Do
                                    Case Else
                                        'Throw possibly uncaught error
                                        isWriting = False
                                        Throw ex
                                End Select

                            End Try
                        Loop While (timeoutOccured AndAlso debugTimer.ElapsedMilliseconds < 5000)

                        debugTimer.Stop()

                        ' A hang or busy state lasting past the limit discards Excel, unless
                        ' preventRestart asks to leave it alone.
                        If (timeoutOccured AndAlso (Not preventRestart)) Then
                            LogError("Excel was too busy to respond.")
                            LogDriver("Start ClearApplicationFromMemory")
                            ClearApplicationFromMemory()
                            LogDriver("End ClearApplicationFromMemory")
                        End If

                        ' A surviving Excel that was hidden is made visible again.
                        TryUntilSuccess(Sub()
                                            If _excelApplication IsNot Nothing Then
                                                If _excelApplication.Visible = False Then
                                                    _excelApplication.Visible = True
                                                End If
                                            End If
                                        End Sub, 10000)


                    End If

                    ' With no Application object, window tracking stops and Excel starts again
                    ' unless preventRestart is set.
                    If (_excelApplication Is Nothing) Then
                        StopMonitoringWindowCreation()
                        If Not preventRestart Then
                            LogDriver("Start Office-CreateApplication")
                            CreateApplication()
                            LogDriver("End Office-CreateApplication")

                        End If

                    End If

                    'If the file monitor is used AND we're able to create the application
                    'and no documents are open AND the We're not asked to prevent file setup
                    If (Not preventRestart AndAlso Not preventDocumentSetup) Then
                        ' Example: Excel crashed and was recreated, so workbookCount is still 0
                        ' and the editable-mode watcher exists; the documents are restored from
                        ' their saved copies through _itemXml and the window is resized. In
                        ' read-only mode no watcher exists, so no rebuild happens.
                        If _excelApplication IsNot Nothing AndAlso
                        workbookCount = 0 AndAlso
                        _fileMonitor IsNot Nothing Then
                            ClearFileMonitors()
                            LogDriver("Start Office-SetupDocuments")
                            SetupDocuments(_itemXml)
                            LogDriver("End Office-SetupDocuments")
                            If _lastApplicationHeight <> 0 Then
                                ChangeApplicationHeight(_lastApplicationHeight)
                            Else
                                PositionApplication(_appWindowPercentage)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    isWriting = False
                    Throw ex
                End Try

                isWriting = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns True on success, or after a failure when the recovery level is Force; otherwise
    ''' False. The watcher is paused for the whole save and Finally enables it again, so saves made
    ''' here raise no change events.
    ''' </summary>
    Public Function SaveDocuments() As Boolean Implements IOfficeApplication.SaveDocuments
        Try
            If (_fileMonitor IsNot Nothing) Then _fileMonitor.EnableRaisingEvents = False

            ' preventRestart clears a dead Excel without recreating it, and then nothing is saved.
            CheckIfApplicationIsRunning(True)

            If (_excelApplication IsNot Nothing) Then
                Try
                    ' Posts one message carrying VK_ESCAPE and sends a second under a ten-second
                    ' limit; failures are ignored.
                    WinAPI.PostMessage(_excelWindow, &H100, New IntPtr(VK_ESCAPE), New IntPtr(&H401B0001))
                    RunActionWithTimeout(Sub() WinAPI.SendMessage(_excelWindow, &H101, New IntPtr(VK_ESCAPE), New IntPtr(&HC01B0001)), 10000)
                Catch
                End Try

                Dim document As Workbook = Nothing



                Dim docCount As Integer = _excelApplication.Workbooks.Count

                If (docCount > 0) Then
                    ' Workbooks is indexed from 1. In each workbook, the OLE objects of every
                    ' worksheet are deleted from the last sheet down, and then the workbook is
                    ' saved with alerts off unless read-only.
                    For docIndex As Integer = 1 To docCount
                        TryUntilSuccess(Sub() document = _excelApplication.Workbooks.Item(docIndex), 10000)

                        Dim worksheetCount As Integer = -1

                        TryUntilSuccess(Sub() worksheetCount = document.Worksheets.Count, 10000)

                        TryUntilSuccess(Sub()
                                            For i As Integer = worksheetCount To 1 Step -1
                                                Try
                                                    If (document.Worksheets(i).OLEObjects.Count > 0) Then
                                                        document.Worksheets(i).OLEObjects.Delete()
                                                    End If
                                                Catch
                                                    'Do nothing
                                                End Try
                                            Next
                                        End Sub, 10000)

                        If (Not IsReadOnly) Then
                            TryUntilSuccess(Sub()
                                                _excelApplication.DisplayAlerts = False
                                                document.Save()
                                                _excelApplication.DisplayAlerts = True
                                            End Sub, 10000)
                        End If


                        If Marshal.IsComObject(document) Then Marshal.FinalReleaseComObject(document)
                        document = Nothing
                    Next
                End If

                ' The archive is rebuilt after all saves so it packages the saved files.
                If (Not IsReadOnly) Then
                    PackageProjectFiles(_projectFile, $"{_substDrive}:{IO.Path.DirectorySeparatorChar}", Nothing)
                End If
            End If


            ' Exit Try still runs Finally and then reaches the final Return True.
            Exit Try
        Catch ex As Exception
            LogError(ex.Message)

            ' After a failure, the recovery dialog runs first, and the recovery level is read only
            ' after it returns.
            ShowOfficeRecoveryDialog(_engineCallback)

            If (RecoveryLevel = RecoveryLevels.Force) Then
                Return True
            End If

            Return False
        Finally
            If _fileMonitor IsNot Nothing Then _fileMonitor.EnableRaisingEvents = True
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Closes every workbook without saving, then shuts Excel down and deletes the files in the
    ''' office folders. _allowClosingExamDocs stays raised for the whole process, so the close
    ''' handler does not cancel.
    ''' </summary>
    Public Sub CloseOpenDocuments() Implements IOfficeApplication.CloseOpenDocuments

        CheckIfApplicationIsRunning(True)

        If (_excelApplication IsNot Nothing) Then
            _allowClosingExamDocs = True

            Try
                WinAPI.PostMessage(_excelWindow, &H100, New IntPtr(VK_ESCAPE), New IntPtr(&H401B0001))
                RunActionWithTimeout(Sub() WinAPI.SendMessage(_excelWindow, &H101, New IntPtr(VK_ESCAPE), New IntPtr(&HC01B0001)), 10000)
            Catch
            End Try


            Dim document As Workbook = Nothing
            document = Nothing

            ' In editable mode the watcher is dropped first, so no change events reach MOS while
            ' workbooks close; this also empties the unclosable list.
            If (Not IsReadOnly) Then
                ClearFileMonitors()
            End If

            Try
                Dim docCount As Integer = 0

                TryUntilSuccess(Sub()
                                    docCount = _excelApplication.Workbooks.Count
                                End Sub, 10000)

                If (docCount > 0) Then

                    ' Always takes the last workbook and reads the count again after each close
                    ' instead of counting down, so the loop follows Excel's actual collection.
                    While (docCount > 0)

                        Try
                            TryUntilSuccess(Sub() document = _excelApplication.Workbooks(docCount), 10000)
                        Catch
                            document = Nothing
                        End Try
                        If (document IsNot Nothing) Then

                            Dim worksheetCount As Integer = -1

                            TryUntilSuccess(Sub() worksheetCount = document.Worksheets.Count, 10000)

                            TryUntilSuccess(Sub()
                                                For i As Integer = worksheetCount To 1 Step -1
                                                    Try
                                                        If (document.Worksheets(i).OLEObjects.Count > 0) Then
                                                            document.Worksheets(i).OLEObjects.Delete()
                                                        End If
                                                    Catch
                                                        'Do nothing
                                                    End Try
                                                Next
                                            End Sub, 10000)

                            Try
                                ' Closed with SaveChanges False, after its OLE objects were
                                ' deleted.
                                TryUntilSuccess(Sub() document.Close(False), 10000)
                            Catch
                                'Do Nothing
                            End Try

                            If Marshal.IsComObject(document) Then Marshal.FinalReleaseComObject(document)
                        End If

                        document = Nothing
                        TryUntilSuccess(Sub() docCount = _excelApplication.Workbooks.Count, 10000)
                    End While
                End If
            Catch ex As Exception
                LogError(ex.Message)
            End Try

            ' Shutdown, file removal and the end of window tracking happen only when an
            ' Application object was present at the start.
            ShutdownExcel()

            RemoveOfficeFiles()

            _allowClosingExamDocs = False
            StopMonitoringWindowCreation()
        End If
    End Sub

    ''' <summary>
    ''' Deletes every file, recursively, under the documents, pictures and video folders; a file
    ''' that cannot be deleted is skipped, and the folders themselves are left.
    ''' </summary>
    Private Sub RemoveOfficeFiles()
        LogDriver("Start RemoveOfficeFiles")
        'Clean up office folders
        For Each officeFile In Directory.GetFiles(_myDocumentsDirectory, "*.*", SearchOption.AllDirectories)
            Try
                File.Delete(officeFile)
            Catch ex As Exception

            End Try
        Next

        For Each officeFile In Directory.GetFiles(_myPicturesDirectory, "*.*", SearchOption.AllDirectories)
            Try
                File.Delete(officeFile)
            Catch ex As Exception

            End Try
        Next

        For Each officeFile In Directory.GetFiles(_myVideoDirectory, "*.*", SearchOption.AllDirectories)
            Try
                File.Delete(officeFile)
            Catch ex As Exception

            End Try
        Next
        LogDriver("End RemoveOfficeFiles")
    End Sub

    ''' <summary>
    ''' Quit is attempted only when Excel answers a Workbooks.Count read within ten seconds; in
    ''' every case the process and COM object are then cleared from memory.
    ''' </summary>
    Private Sub ShutdownExcel(Optional quitTimeout As Integer = 10000)
        If (_excelApplication IsNot Nothing) Then
            Try
                If (RunActionWithTimeout(Sub()
                                             Dim count As Integer = _excelApplication.Workbooks.Count
                                         End Sub, 10000)) Then
                    TryUntilSuccess(Sub() _excelApplication.Quit(), quitTimeout)
                End If
            Catch

            End Try

            ClearApplicationFromMemory()
        End If
    End Sub

    ''' <summary>The name the engine closes this application by.</summary>
    Public Sub CloseExcel()
        CloseApplication()
    End Sub

    ''' <summary>
    ''' Order: window tracking stops, workbooks close with errors ignored, BeforeAppUnloads runs
    ''' once with scripting set up briefly on an empty variable set, Excel is shut down, and the
    ''' registry is restored once.
    ''' </summary>
    Public Sub CloseApplication() Implements IOfficeApplication.CloseApplication

        StopMonitoringWindowCreation()

        Try
            CloseOpenDocuments()
        Catch

        End Try


        ' CloseOpenDocuments has already shut Excel down by this point, so the hook runs with no
        ' Application object held.
        If (Not String.IsNullOrEmpty(_appScript)) AndAlso (Not _ranBeforeAppUnloads) Then
            _ranBeforeAppUnloads = True

            Try
                LogDriver("Start Office-InitializeScripting")
                InitializeScripting(New Dictionary(Of String, String)())
                LogDriver("End Office-InitializeScripting")
                LogDriver("Start Office-BeforeAppUnloads")
                RunScript(_appScript, "BeforeAppUnloads", _container)
                LogDriver("End Office-BeforeAppUnloads")
                LogDriver("Start Office-TerminateScripting")
                TerminateScripting()
                LogDriver("End Office-TerminateScripting")
            Catch

            End Try

        End If

        Try
            ShutdownExcel()
        Catch

        End Try


        ' The printer reference is dropped together with the restore, and the flag keeps
        ' CleanupApplication from restoring a second time.
        If (Not _registryRestored) Then
            Try
                RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
            Catch

            End Try

            _mosPrinter = Nothing
            _registryRestored = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a dialog problem is reported to the candidate. A reported problem under
    ''' recovery level Force instead shuts Excel down and returns False.
    ''' </summary>
    Public Function DetectOfficeDialogs() As Boolean Implements IOfficeApplication.DetectOfficeDialogs
        Dim returnValue As Boolean = False

        ' With level None, a dialog found at once shows the recovery dialog. When none is found,
        ' copy mode is cleared, Escape is sent and detection repeats; a hit on the second pass
        ' also shows it.
        If (RecoveryLevel = RecoveryLevels.None) Then
            If (Not MOS.DetectOfficeDialogs(_openWindows, _excelWindow, _excelProcessId)) Then

                CheckIfApplicationIsRunning(True)

                If (_excelApplication IsNot Nothing) AndAlso IsWindow(_excelWindow) Then
                    Try
                        TryUntilSuccess(Sub()
                                            If (_excelApplication.CutCopyMode > 0) Then
                                                _excelApplication.CutCopyMode = 0
                                            End If
                                        End Sub, 10000)
                    Catch

                    End Try

                    Try
                        WinAPI.PostMessage(_excelWindow, &H100, New IntPtr(VK_ESCAPE), New IntPtr(&H401B0001))
                        RunActionWithTimeout(Sub() WinAPI.SendMessage(_excelWindow, &H101, New IntPtr(VK_ESCAPE), New IntPtr(&HC01B0001)), 10000)
                    Catch

                    End Try

                    If MOS.DetectOfficeDialogs(_openWindows, _excelWindow, _excelProcessId) Then
                        MOS.ShowOfficeRecoveryDialog(_engineCallback)
                        returnValue = True
                    End If
                End If
            Else
                MOS.ShowOfficeRecoveryDialog(_engineCallback)
                returnValue = True
            End If
        ElseIf Not DestroyOfficeDialogs() Then
            MOS.ShowOfficeRecoveryDialog(_engineCallback)
            returnValue = True
        End If

        If (returnValue AndAlso RecoveryLevel = RecoveryLevels.Force) Then
            returnValue = False
            ShutdownExcel()
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the result of MOS.DestroyOfficeDialogs; the copy-mode and Escape cleanup follow
    ''' whatever that result is. Any exception makes the result False.
    ''' </summary>
    Public Function DestroyOfficeDialogs() As Boolean Implements IOfficeApplication.DestroyOfficeDialogs
        Dim returnValue As Boolean = False

        Try
            returnValue = MOS.DestroyOfficeDialogs(_openWindows, _excelWindow, Nothing, _veltadorStorage, _language, True)

            ' preventRestart: a dead Excel is cleared but not started again, and then the cleanup
            ' below is skipped.
            CheckIfApplicationIsRunning(True)

            If (_excelApplication IsNot Nothing) AndAlso
                IsWindow(_excelWindow) Then
                Try
                    TryUntilSuccess(Sub()
                                        If (_excelApplication.CutCopyMode > 0) Then
                                            _excelApplication.CutCopyMode = 0
                                        End If
                                    End Sub, 10000)
                Catch

                End Try

                Try
                    WinAPI.PostMessage(_excelWindow, &H100, New IntPtr(VK_ESCAPE), New IntPtr(&H401B0001))
                    RunActionWithTimeout(Sub() WinAPI.SendMessage(_excelWindow, &H101, New IntPtr(VK_ESCAPE), New IntPtr(&HC01B0001)), 10000)
                Catch

                End Try
            End If
        Catch ex As Exception
            returnValue = False
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' CloseApplication runs again if an Application object survived the first call, then a direct
    ''' shutdown follows if one still remains, and finally the registry is restored if that has not
    ''' happened yet.
    ''' </summary>
    Public Sub CleanupApplication() Implements IOfficeApplication.CleanupApplication

        CloseApplication()
        If (_excelApplication IsNot Nothing) Then
            Try
                CloseApplication()
            Catch

            End Try
        End If

        If (_excelApplication IsNot Nothing) Then
            Try
                ShutdownExcel()
            Catch

            End Try

        End If

        If (Not _registryRestored) Then
            Try
                _totalSetupsCalled = 1
                RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
                _mosPrinter = Nothing
                _registryRestored = True
            Catch

            End Try

        End If

    End Sub


    ''' <summary>
    ''' Any workbook Excel creates is closed at once without saving. The flag is raised for that
    ''' close so WorkbookBeforeClose does not cancel it, then restored to its earlier value.
    ''' </summary>
    Private Sub _excelApplication_NewWorkbook(Wb As Workbook) Handles _excelApplication.NewWorkbook
        Dim AllowClosing As Boolean = _allowClosingExamDocs
        _allowClosingExamDocs = True
        Wb.Close(False)
        _allowClosingExamDocs = AllowClosing
    End Sub

    ''' <summary>
    ''' Cancels the closing of a workbook whose name is in the unclosable list, compared
    ''' case-insensitively, unless closing is currently allowed.
    ''' </summary>
    Private Sub _excelApplication_WorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean) Handles _excelApplication.WorkbookBeforeClose
        If (Not _allowClosingExamDocs) Then
            If (_unclosableDocuments IsNot Nothing) Then
                If _unclosableDocuments.Contains(Wb.Name, StringComparer.OrdinalIgnoreCase) Then
                    Cancel = True
                End If
            End If
        End If
    End Sub
End Class
