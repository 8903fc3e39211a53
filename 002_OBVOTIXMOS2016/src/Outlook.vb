Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Microsoft.Win32
Imports ITS.Scripting
Imports BRIDATOR.Data
Imports BRIDATOR.Data.TypeInfo
Imports VELTADOR.Storage
Imports OutlookAPI = Microsoft.Office.Interop.Outlook

''' <summary>
''' The Outlook 2016 driver: it starts Outlook, writes the exam items (mail files) of an item on
''' the substituted drive, opens the shown ones in their own windows, runs the item's scripts
''' against OutlookScriptInterface and saves, resets and closes Outlook, as the Word driver does
''' for documents.
''' </summary>
Public Class Outlook
    Implements IOfficeApplication

#Region "Fields"
    ''' <summary>
    ''' Set after the first CreateApplication, so MOS.RecordVersions runs once per instance even
    ''' when Outlook is restarted.
    ''' </summary>
    Private _versionRecorded As Boolean = False
    Private _outlookApplication As OutlookAPI.Application = Nothing
    ''' <summary>
    ''' Zero means the window has not been sized yet. SetupDocuments and CheckIfApplicationIsRunning
    ''' reapply a nonzero value after a restart instead of recomputing it from the percentage.
    ''' </summary>
    Private _lastApplicationHeight As Integer = 0
    ''' <summary>
    ''' Kept so that CheckIfApplicationIsRunning can call SetupDocuments again with the same item
    ''' after it restarts Outlook.
    ''' </summary>
    Private _itemXml As XmlDocument = Nothing
    Private _isReadOnly As Boolean = False
    Private _forcedResetMessage As String = String.Empty
    ''' <summary>
    ''' Filled in CreateApplication with the NetUI windows MOS.FindNetUI finds, plus the main window
    ''' itself; it stays Nothing until then.
    ''' </summary>
    Private _outlookNetUIWindow As List(Of IntPtr)
    Private _outlookWindow As IntPtr
    Private _outlookProcessId As Integer
    Private _allowClosingExamDocs As Boolean = False
    ''' <summary>
    ''' Bare file names (no folder) of the items opened in windows; the list is passed to
    ''' MOS.OnChanged and MOS.OnRenamed with every watcher event.
    ''' </summary>
    Private _unclosableDocuments As New List(Of String)
    Private _fileMonitor As FileSystemWatcher = Nothing
    Private _changedVariables As New Dictionary(Of String, String)
    ''' <summary>
    ''' Exists only between InitializeScripting and TerminateScripting; RunScript and RunScoreScript
    ''' use it without a null check.
    ''' </summary>
    Private _scriptInterface As OutlookScriptInterface = Nothing
    Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
    Private _language As String = "ENU"
    Private _sessionId As String = String.Empty
    Private _numStarts As Integer = 0
    Private _container As String = String.Empty
    Private _formName As String = String.Empty
    Private _appScript As String = String.Empty
    ''' <summary>
    ''' Guards the AfterAppLoads call in RunPreLoadScript so it runs once per instance;
    ''' _ranBeforeAppUnloads does the same for BeforeAppUnloads in CloseApplication.
    ''' </summary>
    Private _ranAfterAppLoads As Boolean = False
    Private _ranBeforeAppUnloads As Boolean = False
    ''' <summary>
    ''' Stored without its sign by PositionApplication and reused by CheckIfApplicationIsRunning
    ''' when no height has been remembered.
    ''' </summary>
    Private _appWindowPercentage As Decimal = 0
    ''' <summary>
    ''' Handle-to-event map kept up by the window hook handlers and read by MOS.DetectOfficeDialogs
    ''' and MOS.DestroyOfficeDialogs.
    ''' </summary>
    Private _openWindows As New Dictionary(Of IntPtr, WindowHookEventArgs)
    ''' <summary>
    ''' Ensures RestoreDocumentRegistry runs at most once, whichever of CloseApplication or
    ''' CleanupApplication gets there first.
    ''' </summary>
    Private _registryRestored As Boolean = False
    Private _mosPrinter As MOSPrinter = Nothing
    Private _engineCallback As EngineCallbackSub = Nothing
    Private _getApplicationHeightCallback As GetApplicationHeightCallback = Nothing
    Private _projectName As String = String.Empty
    Private _projectFile As String = String.Empty
    Private _examStartDate As Date = Date.Now
    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0
    Private _whitelistedApplication As Boolean = False
    Public Event WhitelistApplications As IOfficeApplication.WhitelistApplicationsEventHandler Implements IOfficeApplication.WhitelistApplications

    ''' <summary>
    ''' Passed as the key argument to Encryption.Decrypt when SetupDocuments reads a saved template
    ''' back from the results folder.
    ''' </summary>
    Private rs_priv As Byte() = New Byte(55) {}
#End Region

    Public Property InitializeTerminateScript As String Implements IOfficeApplication.InitializeTerminateScript

    Public Sub New(veltadorStorage As VELTADOR.Storage.IStorage, testContainer As String, formName As String, testLanguage As String, sessionId As String, qaMode As Boolean, isRestart As Boolean, numStarts As Integer, engineCallbackRoutine As EngineCallbackSub, getApplicationHeightCallbackRoutine As GetApplicationHeightCallback, readOnlyMode As Boolean, examStartDate As Date, useMOSPrinter As Boolean)
        _veltadorStorage = veltadorStorage
        _language = testLanguage
        _sessionId = sessionId
        _numStarts = numStarts
        _engineCallback = engineCallbackRoutine
        _container = testContainer
        _formName = formName
        _getApplicationHeightCallback = getApplicationHeightCallbackRoutine
        _isReadOnly = readOnlyMode
        _examStartDate = examStartDate
        ' Passing Nothing as the fallback leaves _appScript empty when the container has no
        ' _AppScripts.vbs. RunPreLoadScript and CloseApplication then skip the AfterAppLoads and
        ' BeforeAppUnloads calls.
        _appScript = GetResourceString(_veltadorStorage, $"{_container}\_AppScripts.vbs", _language, Nothing)

        ' As for Excel: the first start runs Outlook with default options.
        If Not isRestart Then
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Outlook\", True)
                If (regKey IsNot Nothing) Then
                    ' With throwOnMissingSubKey set to False, a missing Options key is not an
                    ' error.
                    regKey.DeleteSubKeyTree("Options", False)
                End If
            End Using
        End If

        SetupDocumentRegistry(veltadorStorage, testLanguage, sessionId, _mosPrinter, numStarts, testContainer, formName, "outlook.exe", _engineCallback, useMOSPrinter)
        ' Arms the one-time registry restore that CloseApplication and CleanupApplication perform.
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

    Public Property IsReadOnly As Boolean Implements IOfficeApplication.IsReadOnly
        Get
            Return _isReadOnly
        End Get
        Set(value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator Implements IOfficeApplication.OfficeApplicationType
        Get
            Return MOS.OfficeApplicationIndicator.Outlook
        End Get
    End Property

    Public ReadOnly Property OfficeWindow As IntPtr Implements IOfficeApplication.OfficeWindow
        Get
            Return _outlookWindow
        End Get
    End Property

    Public ReadOnly Property NetUIWindow As List(Of IntPtr) Implements IOfficeApplication.NetUIWindow
        Get
            Return _outlookNetUIWindow
        End Get
    End Property

    Public ReadOnly Property IsApplicationOpen As Boolean Implements IOfficeApplication.IsApplicationOpen
        Get
            ' Checks only that a COM reference is held. An Outlook process that has died still
            ' counts as open until CheckIfApplicationIsRunning clears the reference.
            Return (_outlookApplication IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property ChangedVariables As Dictionary(Of String, String) Implements IOfficeApplication.ChangedVariables
        Get
            Return _changedVariables
        End Get
    End Property

#Region "Windows"
    Private Sub WindowCreated(sender As Object, e As WindowHookEventArgs)
        ' A handle reported twice is kept with its first event args.
        If (Not (_openWindows.ContainsKey(e.Handle))) Then _openWindows.Add(e.Handle, e)
    End Sub

    Private Sub WindowDestroyed(sender As Object, e As WindowHookEventArgs)
        If (_openWindows.ContainsKey(e.Handle)) Then _openWindows.Remove(e.Handle)
    End Sub

    Private Sub MonitorWindowCreation()
        _openWindows = New Dictionary(Of IntPtr, WindowHookEventArgs)
        ' MonitorWindowCreation replaces the map before subscribing, so windows recorded before a
        ' reset are forgotten.
        AddHandler WindowHookNet.Instance.WindowCreated, New WindowHookNet.WindowHookDelegate(AddressOf WindowCreated)
        AddHandler WindowHookNet.Instance.WindowDestroyed, New WindowHookNet.WindowHookDelegate(AddressOf WindowDestroyed)
    End Sub

    Private Sub StopMonitoringWindowCreation()
        Try
            ' A new delegate to the same method compares equal, so RemoveHandler detaches the
            ' handler added in MonitorWindowCreation. Any failure here, including a hook that was
            ' never started, is ignored.
            RemoveHandler WindowHookNet.Instance.WindowDestroyed, New WindowHookNet.WindowHookDelegate(AddressOf WindowDestroyed)
            RemoveHandler WindowHookNet.Instance.WindowCreated, New WindowHookNet.WindowHookDelegate(AddressOf WindowCreated)
            WindowHookNet.ShutdownInstance()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ChangeApplicationHeight(newHeight As Integer) Implements IOfficeApplication.ChangeApplicationHeight
        Dim screenBounds As System.Drawing.Rectangle = Screen.PrimaryScreen.Bounds
        ' The window is pinned to the primary screen's top-left corner at full width, so only the
        ' height varies.
        WinAPI.MoveSizeWindow(WinAPI.GetDesktopWindow(), _outlookWindow, screenBounds.Left, screenBounds.Top, screenBounds.Width, newHeight)
        _lastApplicationHeight = newHeight
    End Sub

    Public Sub PositionApplication(Percentage As Decimal) Implements IOfficeApplication.PositionApplication
        Logging.LogDriver("Start Office-PositionApplication")
        ' A negative percentage makes the method check that Outlook is still running (restarting
        ' it if needed) before sizing. For example, -50 checks first, passes -50 to the height
        ' callback, and stores 50.
        If (Percentage < 0) Then CheckIfApplicationIsRunning()

        ' The window is maximized first, which also shows it after CreateApplication hid it, and
        ' then it is resized to the computed height.
        If (WinAPI.GetWindowPlacementData(_outlookWindow).showCmd <> WinAPI.ShowWindowCommands.ShowMaximized) Then
            WinAPI.ShowWindow(_outlookWindow, WinAPI.ShowWindowCommands.ShowMaximized)
        End If

        Dim screenBounds As System.Drawing.Rectangle = Screen.PrimaryScreen.Bounds
        Dim newHeight As Integer = _getApplicationHeightCallback.Invoke(Percentage)
        WinAPI.MoveSizeWindow(WinAPI.GetDesktopWindow(), _outlookWindow, screenBounds.Left, screenBounds.Top, screenBounds.Width, newHeight)
        _lastApplicationHeight = newHeight
        _appWindowPercentage = Math.Abs(Percentage)
        Logging.LogDriver("End Office-PositionApplication")
    End Sub

    Private Sub CheckWindowHandle()
        Try
            Dim officeProcess As Process = Process.GetProcessById(_outlookProcessId)
            ' The main window handle changes when Outlook opens new windows. A zero handle or a
            ' process that has gone leaves the stored handle as it was.
            If (Not officeProcess.MainWindowHandle.Equals(IntPtr.Zero)) Then _outlookWindow = officeProcess.MainWindowHandle
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Public Sub CreateApplication() Implements IOfficeApplication.CreateApplication
        If (_outlookApplication Is Nothing) Then
            If (Not _whitelistedApplication) Then
                ' Raised before the COM object is created whenever _whitelistedApplication is
                ' False. The whitelist resource falls back to the single name OUTLOOK.EXE.
                RaiseEvent WhitelistApplications(GetResourceString(_veltadorStorage, "OfficeConfig" & "/Outlook2016Whitelist", _language, "OUTLOOK.EXE"))
            End If

            _outlookApplication = CType(CreateObject("Outlook.Application.16"), OutlookAPI.Application)

            If (Not _versionRecorded) Then
                MOS.RecordVersions("outlook.exe", _container, _formName, _veltadorStorage)
                _versionRecorded = True
            End If

            ' Takes the first process named OUTLOOK; if none is found, indexing the empty array
            ' throws.
            Dim officeProcess As Process = Process.GetProcessesByName("OUTLOOK")(0)
            _outlookWindow = officeProcess.MainWindowHandle
            _outlookProcessId = officeProcess.Id
            WinAPI.SetForegroundWindow(_outlookWindow)
            _outlookNetUIWindow = MOS.FindNetUI(_outlookWindow)
            _outlookNetUIWindow.Add(_outlookWindow)
            ' Outlook stays hidden until PositionApplication maximizes and sizes it.
            WinAPI.ShowWindow(_outlookWindow, WinAPI.ShowWindowCommands.Hide)

            ' A script interface that already exists is pointed at the new Outlook, so scripts
            ' running across a restart reach the live instance.
            If (_scriptInterface IsNot Nothing) Then _scriptInterface.OfficeApplication = _outlookApplication
        End If
    End Sub

    Public Sub ResetApplication(_scoringScript As String, _defaultContainer As String, _documentXmlString As String, _appWindowPercentage As Decimal, _variables As Dictionary(Of String, String), _resetDocuments As Boolean) Implements IOfficeApplication.ResetApplication
        ' As for Excel: with documents reset the Terminate script runs and the items close;
        ' otherwise, or when a dialog cannot be cleared, Outlook is shut down and started again.
        If (_resetDocuments) AndAlso DestroyOfficeDialogs() Then
            ' A successful dialog cleanup leaves Outlook running. The Terminate script then runs
            ' against the open items before they are closed and Outlook is shut down.
            CheckIfApplicationIsRunning()
            InitializeTerminateScript = _scoringScript
            InitializeScripting(_variables)
            _scriptInterface.IsReset = True
            RunTerminateScript(_defaultContainer)
            ClearFileMonitors()
            CloseOpenDocuments()
        ElseIf (_resetDocuments) Then
            ' When a dialog could not be destroyed, Terminate is skipped and Outlook is shut down
            ' at once. The mail files and window hooks are left in place.
            InitializeTerminateScript = _scoringScript
            InitializeScripting(_variables)
            ClearFileMonitors()
            ShutdownOutlook()
        Else
            InitializeTerminateScript = _scoringScript
            InitializeScripting(_variables)
            ClearFileMonitors()
            ShutdownOutlook()
            ' A full reset also deletes every file in the Documents, Pictures and Video folders,
            ' so SetupDocuments starts from fresh resources.
            RemoveOfficeFiles()
            _allowClosingExamDocs = False
            StopMonitoringWindowCreation()
        End If

        ' After any branch, the scripts run in this order: PostUnload, PreLoad, setup, Initialize.
        ' TerminateScripting then saves the changed variables before the window is positioned.
        RunPostUnloadScript(_defaultContainer)
        RunPreLoadScript(_defaultContainer)

        Dim newXmlDoc As New Xml.XmlDocument
        newXmlDoc.LoadXml(_documentXmlString)
        ' In a full reset _resetDocuments is False, so the saved project may be unpacked. In a
        ' document reset it is True, so resources are written fresh and the project zip is
        ' rebuilt.
        SetupDocuments(newXmlDoc, _resetDocuments)

        RunInitializeScript(_defaultContainer)
        TerminateScripting()
        PositionApplication(_appWindowPercentage)

        If (Not _resetDocuments) Then
            ' Only a full restart shows the recovered dialog, at recovery level 3.
            MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
            MOS.ShowOfficeRecoveredDialog(_engineCallback)
        End If
    End Sub

    ''' <summary>
    ''' Writes the item's templates to Office's user templates folder and its mail items to the
    ''' substituted drive (or unpacks the saved project), opens the shown ones and watches the drive
    ''' so the project zip stays up to date.
    ''' </summary>
    Public Sub SetupDocuments(itemXml As Xml.XmlDocument, Optional ignoreExistingDocuments As Boolean = False) Implements IOfficeApplication.SetupDocuments
        _forcedResetMessage = String.Empty
        ' A read-only session starts at level 3. Otherwise dialogs are watched for
        ' (DetectingDialogs), which DetectOfficeDialogs acts on.
        MOS.RecoveryLevel = If(_isReadOnly, MOS.RecoveryLevels.Level3, MOS.RecoveryLevels.DetectingDialogs)

        ' preventDocumentSetup stops the running check from calling SetupDocuments again while
        ' this setup is in progress.
        CheckIfApplicationIsRunning(preventDocumentSetup:=True)
        CheckWindowHandle()

        _itemXml = itemXml
        _projectName = VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Project", "")
        _testOptions = Convert.ToInt64(VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Options", "0"))
        _testOverrides = Convert.ToInt64(VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Overrides", "0"))
        ' ResultsLocation is joined with no separator added. For example, ResultsLocation "R\",
        ' session "S1" and project "P" give "R\S1-P.zip".
        _projectFile = $"{_veltadorStorage.ResultsLocation}{_sessionId}-{_projectName}.zip"

        Dim templatesPath As String = Path.Combine(_microsoftAppPath, "Templates")
        Directory.CreateDirectory(templatesPath)

        For Each node As XmlElement In itemXml.DocumentElement.SelectNodes("template")
            Dim urid As String = node.GetAttribute("urid")
            Dim filename As String = node.GetAttribute("filename")
            ' A "urid:" prefix means the name is itself a resource key. For example, "urid:Abc"
            ' looks up "Abc", and an unknown key yields an empty name.
            If (filename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase)) Then filename = GetResourceString(_veltadorStorage, filename.Substring(5), _language, "")
            filename = Path.Combine(templatesPath, filename)

            ' A template saved earlier sits in the results folder under the session id plus the
            ' file name, stored encrypted.
            Dim filePath As String = Path.Combine(_veltadorStorage.ResultsLocation, $"{_sessionId}-{Path.GetFileName(filename)}")
            Dim mediaContent As Byte() = Nothing
            Dim unsecuredCaching As Boolean
            If (ignoreExistingDocuments OrElse (Not File.Exists(filePath))) Then
                mediaContent = _veltadorStorage.GetMedia(urid, _language, unsecuredCaching)
            Else
                Try
                    mediaContent = Encryption.Decrypt(ReadFileToByteArray(filePath), "AES256", rs_priv)
                Catch ex As Exception
                    _forcedResetMessage = GetResourceString(_veltadorStorage, "OfficeConfig" & "/CorruptFileMessage", _language, "Due to a critical system error, we are unable to recover your exam documents for the current project. Any progress on this project has been lost. Click ‘OK’ to restart your this project from the beginning.")
                    ' If a saved template cannot be decrypted, the forced-reset message is set and
                    ' the remaining templates are skipped. The document loop still runs.
                    Exit For
                End Try
            End If
            File.WriteAllBytes(filename, mediaContent)
        Next

        ' When the call returns True, the candidate's saved files are already on the drive. The
        ' document loop then only opens them, and no new zip is packed.
        Dim unpacked As Boolean = (Not ignoreExistingDocuments) AndAlso UnpackageProjectFiles(_projectFile, _projectName, $"{_substDrive}:{IO.Path.DirectorySeparatorChar}")

        For Each node As XmlElement In itemXml.DocumentElement.SelectNodes("document")
            Dim urid As String = node.GetAttribute("urid")
            Dim filename As String = node.GetAttribute("filename")
            If (filename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase)) Then filename = GetResourceString(_veltadorStorage, filename.Substring(5), _language, "")

            Dim documentType As String = "Document"
            Dim unsecuredCaching As Boolean
            Dim mediaContent As Byte() = _veltadorStorage.GetResourceData(urid, _language, unsecuredCaching)
            Dim isText As Boolean = (_veltadorStorage.ResourceType = EnumResourceTypes.rtStringResource)
            GetDocumentFilenameAndType(filename, documentType)

            ' An unpacked project already holds the candidate's documents; otherwise they are
            ' written fresh (text resources decoded from UTF-16 and written as UTF-8).
            If (Not unpacked) Then
                Logging.LogDriver($"Start Creating {If(isText, "Text", documentType)} - {filename}")
                If isText Then
                    File.WriteAllText(filename, Encoding.Unicode.GetString(mediaContent), Encoding.UTF8)
                Else
                    File.WriteAllBytes(filename, mediaContent)
                End If
            End If

            ' The show attribute must parse as a Boolean, since CBool throws on an empty or
            ' missing value. A file missing from the drive is not opened.
            If (CBool(node.GetAttribute("show")) AndAlso File.Exists(filename)) Then
                OpenOutlookItem(filename)
            End If
        Next

        If (Not unpacked) AndAlso (Not IsReadOnly) Then
            If File.Exists(_projectFile) Then
                Try
                    ' An old zip that cannot be deleted is left in place. PackageProjectFiles then
                    ' builds the zip from the freshly written drive.
                    File.Delete(_projectFile)
                Catch
                End Try
            End If
            MOS.PackageProjectFiles(_projectFile, $"{_substDrive}:{IO.Path.DirectorySeparatorChar}", Nothing)
        End If

        If (Not IsReadOnly) Then
            ' The watcher covers the whole substituted drive, subfolders included. Each name,
            ' write or size change goes through MOS.OnChanged or MOS.OnRenamed, which receive the
            ' project zip path.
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

        ' After a restart, the height from before is reapplied rather than the percentage being
        ' recomputed.
        If (_lastApplicationHeight <> 0) Then ChangeApplicationHeight(_lastApplicationHeight)
        ' Window tracking restarts with an empty map, which the dialog detection and cleanup rely
        ' on.
        MonitorWindowCreation()
    End Sub

    ''' <summary>
    ''' Opens a mail item file in its own window; the candidate cannot close it.
    ''' </summary>
    Private Sub OpenOutlookItem(filename As String)
        Logging.LogDriver($"Start OpenDocument - {filename}")
        Dim item As OutlookAPI.MailItem = Nothing
        ' OpenSharedItem opens the file without importing it into a mailbox folder. Each step is
        ' retried until it succeeds or its timeout (_comOpeningTimeout, then 10000) runs out.
        TryUntilSuccess(Sub() item = _outlookApplication.Session.OpenSharedItem(filename), _comOpeningTimeout)
        TryUntilSuccess(Sub() item.Display(), 10000)
        ' Only the bare file name is recorded, so an item with the same name in another folder of
        ' the drive also matches.
        _unclosableDocuments.Add(Path.GetFileName(filename))
        Logging.LogDriver($"End OpenDocument - {filename}")
    End Sub

    Private Sub OnRenamed(source As Object, e As RenamedEventArgs)
        MOS.OnRenamed(_projectFile, _unclosableDocuments, _engineCallback, e)
    End Sub

    Private Sub OnChanged(source As Object, e As FileSystemEventArgs)
        MOS.OnChanged(_projectFile, _unclosableDocuments, _engineCallback, e)
    End Sub

#Region "Scripts"
    Public Sub RunPreLoadScript(defaultContainer As String) Implements IOfficeApplication.RunPreLoadScript
        ' AfterAppLoads runs once per instance, before the first PreLoad.
        If (Not String.IsNullOrEmpty(_appScript) AndAlso (Not _ranAfterAppLoads)) Then
            _ranAfterAppLoads = True
            RunScript(_appScript, "AfterAppLoads", defaultContainer)
        End If
        RunScript(InitializeTerminateScript, "PreLoad", defaultContainer)
    End Sub

    Public Sub RunPostUnloadScript(defaultContainer As String) Implements IOfficeApplication.RunPostUnloadScript
        RunScript(InitializeTerminateScript, "PostUnload", defaultContainer)
    End Sub

    Public Sub RunInitializeScript(defaultContainer As String) Implements IOfficeApplication.RunInitializeScript
        Try
            ' Initialize and Terminate failures are logged and swallowed, whereas PreLoad,
            ' PostUnload and Score errors reach the caller.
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
        ' RunScript clears the score before a Score call, so the returned string holds only this
        ' run's points. If the script never mentions "Score", nothing runs and the current points
        ' are returned.
        RunScript(scoringScript, "Score", defaultContainer)
        Return _scriptInterface.GetPointsString()
    End Function

    Public Sub InitializeScripting(variables As Dictionary(Of String, String)) Implements IOfficeApplication.InitializeScripting
        ' A fresh interface is built on each call, with the variables handed in and whatever
        ' Outlook reference is current (possibly Nothing). Any earlier interface and its changes
        ' are dropped.
        _scriptInterface = New OutlookScriptInterface(_veltadorStorage, _sessionId, _container, _formName, _language, variables, _mosPrinter, _numStarts, _testOptions, _testOverrides, _examStartDate) With {
            .VirtualPath = _myDocumentsDirectory,
            .IsReadOnly = IsReadOnly,
            .OfficeApplication = _outlookApplication
        }
        _scriptInterface._engineCallback = _engineCallback
    End Sub

    Public Sub TerminateScripting() Implements IOfficeApplication.TerminateScripting
        ' Must follow InitializeScripting; the changed variables are kept for ChangedVariables
        ' after the interface is released.
        _changedVariables = _scriptInterface.ChangedVariables
        _scriptInterface = Nothing
    End Sub

    ''' <summary>
    ''' Calls functionToCall in the VBScript scoringScript, with OutlookScriptInterface as
    ''' ScriptVariables, within 10 seconds. A script that does not mention the function is skipped.
    ''' </summary>
    Public Sub RunScript(scoringScript As String, functionToCall As String, defaultContainer As String) Implements IOfficeApplication.RunScript
        ' This is a plain case-insensitive substring test over the whole script text, comments
        ' included. Any occurrence of the name therefore leads to a call.
        If (scoringScript.IndexOf(functionToCall, StringComparison.OrdinalIgnoreCase) >= 0) Then
            Logging.webLogType = functionToCall
            If Not RunActionWithTimeout(Sub()
                                            ' The script interface, Outlook reference and
                                            ' container are set inside the timed action, so they
                                            ' are current for the call.
                                            If (functionToCall.Equals("Score", StringComparison.OrdinalIgnoreCase)) Then _scriptInterface.ResetScore()
                                            _scriptInterface.DefaultContainer = defaultContainer
                                            _scriptInterface.OfficeApplication = _outlookApplication

                                            Dim engine As ScriptEngine = Nothing
                                            Try
                                                engine = New ScriptEngine("vbscript")
                                                engine.SetGlobalItem("ScriptVariables", _scriptInterface)
                                                engine.Parse(scoringScript).CallMethod(functionToCall)
                                            Catch ex As ITS.Scripting.ScriptException
                                                ' Script errors are rethrown with the function,
                                                ' number, source, description, line, column and text
                                                ' from the ScriptException, and the original is kept
                                                ' as the inner exception.
                                                Throw New Exception($"{vbCrLf}Script Error{vbCrLf}{vbCrLf}{vbTab}Function: {functionToCall}{vbCrLf}{vbTab}Number: {ex.Number}{vbCrLf}{vbTab}Source: {ex.Source}{vbCrLf}{vbTab}Description: {ex.Description}{vbCrLf}{vbTab}Line: {ex.Line}{vbCrLf}{vbTab}Column: {ex.Column}{vbCrLf}{vbTab}Text: {ex.Text}{vbCrLf}", ex)
                                            Finally
                                                If (engine IsNot Nothing) Then engine.Dispose()
                                            End Try
                                        End Sub, 10000) Then
                ' If the script has not finished within 10000 ms, this exception is thrown and
                ' Logging.webLogType keeps the function name.
                Throw New Exception($"Call to Microsoft Outlook script function {functionToCall} timed out.")
            Else
                Logging.webLogType = ""
            End If
        End If
    End Sub
#End Region

#Region "Running, saving and closing"
    Private Sub ClearApplicationFromMemory()
        ' MOS ends the Outlook process by its recorded id. The reference is then dropped and a
        ' collection is forced, so no stale COM wrapper is reused.
        MOS.ClearApplicationFromMemory(_outlookProcessId, "OUTLOOK.EXE")
        _outlookApplication = Nothing
        GC.Collect()
    End Sub

    Private Sub ClearFileMonitors()
        If (_fileMonitor IsNot Nothing) Then
            ' Events are switched off before the watcher is dropped, so no more project updates
            ' are triggered.
            _fileMonitor.EnableRaisingEvents = False
            _fileMonitor = Nothing
        End If
        ' The next SetupDocuments fills the unclosable list again from the items it opens.
        _unclosableDocuments = New List(Of String)
    End Sub

    ''' <summary>
    ''' An Outlook that does not answer within 10 seconds, or is gone, is cleared, and (unless
    ''' preventRestart) started again, with its items set up again when none are open.
    ''' </summary>
    Public Sub CheckIfApplicationIsRunning(Optional preventRestart As Boolean = False, Optional preventDocumentSetup As Boolean = False) Implements IOfficeApplication.CheckIfApplicationIsRunning
        ' A Static local is kept per instance. It stops re-entry through CreateApplication,
        ' SetupDocuments and PositionApplication, which call back into this method.
        Static isWriting As Boolean = False
        If isWriting Then Return
        isWriting = True
        Try
            Dim documentCount As Integer = 0
            If (_outlookApplication IsNot Nothing) Then
                Dim answered As Boolean = False
                Try
                    ' The inspector count is read on a background task limited to 10000 ms. A COM
                    ' failure surfaces from Wait and is treated as Outlook having gone away.
                    answered = Task.Run(Sub() documentCount = _outlookApplication.Inspectors.Count).Wait(10000)
                Catch ex As Exception
                    LogError("Outlook was not running.")
                    ClearApplicationFromMemory()
                End Try
                ' If Outlook is only slow and preventRestart is set, it is left running.
                If (Not answered) AndAlso (_outlookApplication IsNot Nothing) AndAlso (Not preventRestart) Then
                    LogError("Outlook was too busy to respond.")
                    ClearApplicationFromMemory()
                End If
            End If

            If (_outlookApplication Is Nothing) AndAlso (Not preventRestart) Then
                ' Old window hooks are shut down before a new Outlook is created, so
                ' SetupDocuments can start them again.
                StopMonitoringWindowCreation()
                CreateApplication()
            End If

            ' Items are set up again only when Outlook shows no open windows and a watcher exists,
            ' meaning a writable setup was active. For example, after a crash the count stays 0,
            ' Outlook is recreated and _itemXml is set up again.
            If (Not preventRestart AndAlso Not preventDocumentSetup) AndAlso _outlookApplication IsNot Nothing AndAlso documentCount = 0 AndAlso _fileMonitor IsNot Nothing Then
                ClearFileMonitors()
                SetupDocuments(_itemXml)
                If _lastApplicationHeight <> 0 Then
                    ChangeApplicationHeight(_lastApplicationHeight)
                Else
                    PositionApplication(_appWindowPercentage)
                End If
            End If
        Finally
            isWriting = False
        End Try
    End Sub

    Public Function SaveDocuments() As Boolean Implements IOfficeApplication.SaveDocuments
        Try
            ' The watcher is paused so the saves and repacking below do not trigger OnChanged for
            ' this method's own writes.
            If (_fileMonitor IsNot Nothing) Then _fileMonitor.EnableRaisingEvents = False
            CheckIfApplicationIsRunning(True)

            If (_outlookApplication IsNot Nothing) Then
                If (Not IsReadOnly) Then
                    ' The inspectors are copied to a list first, so the loop does not iterate the
                    ' live COM collection while saving.
                    For Each inspector As OutlookAPI.Inspector In _outlookApplication.Inspectors.Cast(Of OutlookAPI.Inspector)().ToList()
                        TryUntilSuccess(Sub() inspector.CurrentItem.Save(), 10000)
                    Next
                    PackageProjectFiles(_projectFile, $"{_substDrive}:{IO.Path.DirectorySeparatorChar}", Nothing)
                End If
            End If
        Catch ex As Exception
            LogError(ex.Message)
            ShowOfficeRecoveryDialog(_engineCallback)
            ' After a failure, True is returned only if the recovery dialog left the level at
            ' Force.
            Return (RecoveryLevel = RecoveryLevels.Force)
        Finally
            ' The watcher is switched back on whether the save succeeded or not.
            If _fileMonitor IsNot Nothing Then _fileMonitor.EnableRaisingEvents = True
        End Try
        Return True
    End Function

    Public Sub CloseOpenDocuments() Implements IOfficeApplication.CloseOpenDocuments
        CheckIfApplicationIsRunning(True)

        If (_outlookApplication IsNot Nothing) Then
            ' _allowClosingExamDocs stays True while the exam items are being closed and is reset
            ' once Outlook is gone.
            _allowClosingExamDocs = True
            If (Not IsReadOnly) Then ClearFileMonitors()

            Try
                For Each inspector As OutlookAPI.Inspector In _outlookApplication.Inspectors.Cast(Of OutlookAPI.Inspector)().Reverse().ToList()
                    Try
                        ' olDiscard closes without saving, so work reaches the project zip only
                        ' through an earlier SaveDocuments. A window that fails to close is
                        ' skipped.
                        TryUntilSuccess(Sub() inspector.Close(OutlookAPI.OlInspectorClose.olDiscard), 10000)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                LogError(ex.Message)
            End Try

            ShutdownOutlook()
            RemoveOfficeFiles()
            _allowClosingExamDocs = False
            StopMonitoringWindowCreation()
        End If
    End Sub

    Private Sub RemoveOfficeFiles()
        ' Every file in these folders and their subfolders is deleted, while the folders
        ' themselves stay. A locked file is skipped, but a missing folder makes GetFiles throw.
        For Each officeFolder As String In {_myDocumentsDirectory, _myPicturesDirectory, _myVideoDirectory}
            For Each officeFile In Directory.GetFiles(officeFolder, "*.*", SearchOption.AllDirectories)
                Try
                    File.Delete(officeFile)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

    Private Sub ShutdownOutlook(Optional quitTimeout As Integer = 10000)
        If (_outlookApplication IsNot Nothing) Then
            Try
                ' Quit is sent only if Outlook answers a cheap property read within 10000 ms. The
                ' process is cleared from memory either way.
                If (RunActionWithTimeout(Sub()
                                             Dim count As Integer = _outlookApplication.Inspectors.Count
                                         End Sub, 10000)) Then
                    TryUntilSuccess(Sub() _outlookApplication.Quit(), quitTimeout)
                End If
            Catch
            End Try
            ClearApplicationFromMemory()
        End If
    End Sub

    ''' <summary>The name the engine closes this application by.</summary>
    Public Sub CloseOutlook()
        CloseApplication()
    End Sub

    Public Sub CloseApplication() Implements IOfficeApplication.CloseApplication
        ' Tears down in this order: window hooks, exam items, BeforeAppUnloads, Outlook and then
        ' the registry. Each step's errors are ignored, so the steps after it still run.
        StopMonitoringWindowCreation()
        Try
            CloseOpenDocuments()
        Catch
        End Try

        If (Not String.IsNullOrEmpty(_appScript)) AndAlso (Not _ranBeforeAppUnloads) Then
            _ranBeforeAppUnloads = True
            Try
                ' CloseOpenDocuments has already shut Outlook down when it was running, so
                ' BeforeAppUnloads runs with an empty variable set and no Outlook reference.
                InitializeScripting(New Dictionary(Of String, String)())
                RunScript(_appScript, "BeforeAppUnloads", _container)
                TerminateScripting()
            Catch
            End Try
        End If

        Try
            ShutdownOutlook()
        Catch
        End Try

        If (Not _registryRestored) Then
            Try
                ' The printer reference is dropped and the flag is set even when the restore
                ' throws, so the restore is not attempted again.
                RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
            Catch
            End Try
            _mosPrinter = Nothing
            _registryRestored = True
        End If
    End Sub

    Public Sub CleanupApplication() Implements IOfficeApplication.CleanupApplication
        ' If CloseApplication failed to stop Outlook or restore the registry, both are tried once
        ' more here.
        CloseApplication()
        If (_outlookApplication IsNot Nothing) Then
            Try
                ShutdownOutlook()
            Catch
            End Try
        End If

        If (Not _registryRestored) Then
            Try
                ' _totalSetupsCalled is set to 1 before this second restore attempt, and the flag
                ' is set only if the restore succeeds.
                _totalSetupsCalled = 1
                RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
                _mosPrinter = Nothing
                _registryRestored = True
            Catch
            End Try
        End If
    End Sub
#End Region

#Region "Dialogs"
    Public Function DetectOfficeDialogs() As Boolean Implements IOfficeApplication.DetectOfficeDialogs
        Dim returnValue As Boolean = False

        ' At level None, dialogs are only detected. At any other level they are destroyed, and the
        ' recovery dialog appears only when that fails.
        If (RecoveryLevel = RecoveryLevels.None) Then
            If MOS.DetectOfficeDialogs(_openWindows, _outlookWindow, _outlookProcessId) Then
                MOS.ShowOfficeRecoveryDialog(_engineCallback)
                returnValue = True
            End If
        ElseIf Not DestroyOfficeDialogs() Then
            MOS.ShowOfficeRecoveryDialog(_engineCallback)
            returnValue = True
        End If

        ' At Force level, Outlook is shut down and False is returned, so the caller goes on as if
        ' no dialog had been found.
        If (returnValue AndAlso RecoveryLevel = RecoveryLevels.Force) Then
            returnValue = False
            ShutdownOutlook()
        End If
        Return returnValue
    End Function

    Public Function DestroyOfficeDialogs() As Boolean Implements IOfficeApplication.DestroyOfficeDialogs
        Try
            ' The check after cleanup never restarts Outlook. Any exception counts as failure,
            ' which makes ResetApplication take its shutdown branch.
            Dim returnValue As Boolean = MOS.DestroyOfficeDialogs(_openWindows, _outlookWindow, Nothing, _veltadorStorage, _language, True)
            CheckIfApplicationIsRunning(True)
            Return returnValue
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Class
