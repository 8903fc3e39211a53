Imports System.Threading
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Win32
Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Drawing
Imports ITS.Scripting

Imports OBVOTIX.WinAPI
Imports OBVOTIX.Logging

Public Class Access
    Implements IOfficeApplication


#Region " Properties and Variables "

    Private _versionRecorded As Boolean = False
    Private _accessApplication As Microsoft.Office.Interop.Access.Application = Nothing
    Private _lastApplicationHeight As Integer = 0
    Private _itemXml As XmlDocument = Nothing

    'Used to track read-only mode.
    Private _isReadOnly As Boolean = False


    'This one is used not to allow Access to close on user actions 
    'other than when exam doc is being closed
    Private _forcedResetMessage As String = String.Empty
    Private _accessNetUIWindow As List(Of IntPtr)
    Private _ribbonWindow As IntPtr = IntPtr.Zero
    Private _accessWindow As IntPtr = IntPtr.Zero
    Private _accessProcessId As Integer
    Private _destroyDialogsCalled As Boolean = False
    Private _allowClosingExamDocs As Boolean = False
    'List of docs we couldn’t close in CloseDocument
    Private _unclosableDocuments As New List(Of String)
    Private _fileMonitor As FileSystemWatcher = Nothing
    Private _changedVariables As New Dictionary(Of String, String)

    Private _scriptInterface As AccessScriptInterface = Nothing
    Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
    Private _language As String = "ENU"
    Private _sessionId As String = String.Empty
    Private _qaMode As Boolean = False
    Private _numStarts As Integer = 0
    Private _container As String = String.Empty
    Private _formName As String = String.Empty

    Private _appWindowPercentage As Decimal = 0

    Private _openWindows As Dictionary(Of IntPtr, WindowHookEventArgs) = New Dictionary(Of IntPtr, WindowHookEventArgs)

    Private _registryRestored As Boolean = False

    Private _mosPrinter As MOSPrinter = Nothing
    Private _engineCallback As EngineCallbackSub = Nothing

    Private _getApplicationHeightCallback As GetApplicationHeightCallback = Nothing

    Private _projectName As String = String.Empty
    Private _projectFile As String = String.Empty
    Private _examStartDate As DateTime = DateTime.Now
    Private _ignoreCheckIfApplicationRunning As Boolean = False
    Private _testOptions As Long = 0
    Private _testOverrides As Long = 0

    Private _whitelistedApplication As Boolean = False

    Private _appScript As String = String.Empty
    Private _ranAfterAppLoads As Boolean = False
    Private _ranBeforeAppUnloads As Boolean = False

    Public Event WhitelistApplications As IOfficeApplication.WhitelistApplicationsEventHandler Implements IOfficeApplication.WhitelistApplications

    Public Property InitializeTerminateScript As String Implements IOfficeApplication.InitializeTerminateScript

    Private rs_priv As Byte() = New Byte(55) {}

#End Region

#Region " Constructor "
    Public Sub New(veltadorStorage As VELTADOR.Storage.IStorage, testContainer As String, formName As String, testLanguage As String, sessionId As String, qaMode As Boolean, isRestart As Boolean, numStarts As Integer, engineCallbackRoutine As EngineCallbackSub, getApplicationHeightCallbackRoutine As GetApplicationHeightCallback, readOnlyMode As Boolean, examStartDate As DateTime, useMOSPrinter As Boolean)
        'Initialize the things we used to get from the Initial Document
        _veltadorStorage = CType(veltadorStorage, VELTADOR.Storage.Storage)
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
        _unclosableDocuments = New List(Of String)

        ' If this is empty, AfterAppLoads and BeforeAppUnloads never run.
        _appScript = MOS.GetResourceString(_veltadorStorage, String.Format("{0}\_AppScripts.vbs", _container), _language, Nothing)

        'If we are starting up, wipeout user Registry settings for Access
        If Not isRestart Then
            ' Only on a first start: Access's per-user Options key under Office 16.0 is deleted so
            ' Access starts with default options. Restarts keep them. A missing key is skipped,
            ' and DeleteSubKeyTree with False does not throw when Options is absent.
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\", True)
                If Not regKey Is Nothing Then regKey.DeleteSubKeyTree("Options", False)
            End Using
        End If

        'This is common with all Office Apllications
        MOS.SetupDocumentRegistry(veltadorStorage, testLanguage, sessionId, _mosPrinter, numStarts, testContainer, formName, "MSACCESS.EXE", _engineCallback, useMOSPrinter)
        _registryRestored = False
    End Sub
#End Region


    ''' <summary>
    ''' Use an API to get the class name of a Window/Dialog
    ''' </summary>
    ''' <param name="hWnd">Window/Dialog</param>
    Public Shared Function GetClassName(hWnd As IntPtr) As String
        Dim className As New StringBuilder(255)
        Dim length As Integer = WinAPI.GetClassName(hWnd, className, className.Capacity + 1)
        ' Trimmed to the length returned. A failed call returns 0, which gives an empty string.
        className.Length = length
        Return className.ToString()
    End Function

    'Detect when an Office Window is created
    Private Sub WindowCreated(sender As Object, e As WindowHookEventArgs)
        ' A handle already present keeps its first event data.
        If Not _openWindows.ContainsKey(e.Handle) Then
            _openWindows.Add(e.Handle, e)
        End If
    End Sub

    'Detect when an Office Window is destroyed
    Private Sub WindowDestroyed(sender As Object, e As WindowHookEventArgs)
        If _openWindows.ContainsKey(e.Handle) Then
            _openWindows.Remove(e.Handle)
        End If
    End Sub

    Private Sub MonitorWindowCreation()

        ' A new dictionary drops handles from any earlier monitoring period.
        _openWindows = New Dictionary(Of IntPtr, WindowHookEventArgs)

        AddHandler WindowHookNet.Instance.WindowCreated, AddressOf Me.WindowCreated
        AddHandler WindowHookNet.Instance.WindowDestroyed, AddressOf Me.WindowDestroyed
    End Sub

    ''' <summary>
    ''' Both steps swallow errors, so this can be called repeatedly or when nothing is being
    ''' monitored.
    ''' </summary>
    Private Sub StopMonitoringWindowCreation()
        Try
            RemoveHandler WindowHookNet.Instance.WindowDestroyed, AddressOf Me.WindowDestroyed
            RemoveHandler WindowHookNet.Instance.WindowCreated, AddressOf Me.WindowCreated
        Catch
        End Try

        Try
            WindowHookNet.ShutdownInstance()
        Catch
        End Try
    End Sub


#Region " Resize Routines "

    Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator Implements IOfficeApplication.OfficeApplicationType
        Get
            Return MOS.OfficeApplicationIndicator.Access
        End Get
    End Property

#Disable Warning BC42301 ' XML comment block is not well-formed. This is a failure of the internal XML well-formedness checker and may be due to a bug.
    ''' <summary>
    '''     Will change the height of access
    ''' </summary>
    ''' <param name="newHeight">
    '''     <para>
    '''         Height to change to. Height
    '''         may be changed to be the top of an
    '''         open exam item.
    '''     </para>
    ''' </param>
#Enable Warning BC42301 ' XML comment block is not well-formed.
    Public Sub ChangeApplicationHeight(ByVal newHeight As Integer) Implements IOfficeApplication.ChangeApplicationHeight
        'If a commandline height is not provided then just use the current height
        Dim _screen As Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds

        ' Moved to the primary screen's top-left at full screen width. The height is stored so
        ' resets can reapply it.
        WinAPI.MoveSizeWindow(WinAPI.GetDesktopWindow(), _accessWindow, _screen.Left, _screen.Top, _screen.Width, newHeight)
        _lastApplicationHeight = newHeight
    End Sub

#Disable Warning BC42301 ' XML comment block is not well-formed. This is a failure of the internal XML well-formedness checker and may be due to a bug.
    ''' <summary>
    '''     Determines screen height and screen width and then positions
    '''     the application according to the Percentage parameter.
    '''     <para>
    '''         Positioning is done in terms of the fraction of the screen height 
    '''         with respect to the full window height for the application.
    '''         Thus a 100 percent height for the window will occupy the
    '''         full screen while a 50 percent height the window will
    '''         occupy only half the screen.  Thus Middle of the screen
    '''         is at 50 percent, Upper one third is at 33.3 percent.
    '''     </para>
    '''     <para>Width of application window is always the full screen width</para>
    '''     <para>Example:</para>
    ''' 	<para>Percentage can be 
    ''' 		<list type="bullet">
    ''' 			<item>
    ''' 				One of 100, 66.7 or 50 which is height with respect to 
    ''' 				full screen height for the window.
    ''' 			</item>
    ''' 			<item>
    ''' 				Negative of the above indicating that the same positioning is wanted
    ''' 				but <b>no activation of window is to be done</b>.  This latter case
    ''' 				is used to build a list of unique Application windows that are open
    ''' 				during the Engine process.
    ''' 			</item>
    ''' 		</list>
    ''' 	</para>
    ''' </summary>
#Enable Warning BC42301 ' XML comment block is not well-formed.
    Public Sub PositionApplication(Percentage As Decimal) Implements IOfficeApplication.PositionApplication
        Logging.LogDriver("Start Office-PositionApplication")

        'Ensure we can locate the current window of app
        If Percentage < 0 Then CheckIfApplicationIsRunning()

        'Must always be shown maximized at this point
        If WinAPI.GetWindowPlacementData(_accessWindow).showCmd <> WinAPI.ShowWindowCommands.ShowMaximized Then
            ' Needing to maximize means the stored percentage no longer holds, so it is reset to
            ' 0.
            WinAPI.ShowWindow(_accessWindow, WinAPI.ShowWindowCommands.ShowMaximized)
            _appWindowPercentage = 0
        End If

        'Get dimensions for current Primary Screen
        Dim primaryScreen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.PrimaryScreen

        ' We are just going to bring the application to top
        Dim screen As Rectangle = primaryScreen.Bounds
        ' The callback receives the signed value. Only the absolute value is stored, so -50 is
        ' stored as 50.
        Dim newHeight As Integer = _getApplicationHeightCallback.Invoke(Percentage)
        WinAPI.MoveSizeWindow(WinAPI.GetDesktopWindow(), _accessWindow, screen.Left, screen.Top, screen.Width, newHeight)
        _lastApplicationHeight = newHeight

        _appWindowPercentage = Math.Abs(Percentage)

        Logging.LogDriver("End Office-PositionApplication")
    End Sub

    'Property to return the Window associated with the Office Application.
    Public ReadOnly Property OfficeWindow As IntPtr Implements IOfficeApplication.OfficeWindow
        Get
            Return _accessWindow
        End Get
    End Property

    Public ReadOnly Property NetUIWindow As List(Of IntPtr) Implements IOfficeApplication.NetUIWindow
        Get
            If IsReadOnly AndAlso _accessApplication IsNot Nothing Then
                ' A copy, so the stored list is not changed when the MDIClient children are added.
                ' _accessNetUIWindow must already be set by CreateApplication.
                Dim _documentWindows As New List(Of IntPtr)(_accessNetUIWindow)
                _documentWindows.AddRange(WinAPI.FindAllChildrenWithClass(_accessWindow, "MDIClient", True))
                Return _documentWindows
            Else
                Return _accessNetUIWindow
            End If
        End Get
    End Property

    'Property to see if Application is Open or not
    Public ReadOnly Property IsApplicationOpen As Boolean Implements IOfficeApplication.IsApplicationOpen
        Get
            Return _accessApplication IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' This subroutine resets the environment to a clean state.  It
    ''' detects possible error or alert dialogs or windows and closes
    ''' then. It causes the scoring script to run setting the base score and
    ''' clears the DebugOutput. This initializes the scoring with
    ''' a freshly loaded copy of the scoring script. It also closes
    ''' open and active exam documents and reopens documents to
    ''' reinitialized state.
    ''' </summary>
    ''' <param name="_scoringScript">Scoring script string</param>
    ''' <param name="_defaultContainer">Default container string</param>
    ''' <param name="_documentXmlString">Document Xml string</param>
    Public Sub ResetApplication(_scoringScript As String, _defaultContainer As String, _
                                ByVal _documentXmlString As String, _
                                _appWindowPercentage As Decimal, _
                                _variables As Dictionary(Of String, String), _resetDocuments As Boolean) Implements IOfficeApplication.ResetApplication
        'The steps to Reset an Office application are covered in this one call
        If _resetDocuments Then
            ' Access is kept and its documents closed the normal way only when every dialog was
            ' dismissed. Otherwise Access is shut down outright, because closing with a dialog up
            ' can throw.
            If DestroyOfficeDialogs() Then
                'We have all the Office Dialogs under control.  We can now close the open application
                'since to do so causes an exception from Access and possibly other applications.
                'At least in Word that appears to be the case at present.

                'Check if there is an Access Application open that is usable and if
                'so operate in a manner that does not allow dialogs to surface in a 
                'way that affects the Engine User 
                Logging.LogDriver("Start Office-CheckIfApplicationIsRunning")
                CheckIfApplicationIsRunning()
                Logging.LogDriver("End Office-CheckIfApplicationIsRunning")

                ' Initialize InitializeTerminate script, globals, the two prebuilt
                ' script functions, and create a Class from InitializeTerminate script

                'We set the InitializeTerminateScript so that the Compile property called
                'from the RunScript operates correctly.
                InitializeTerminateScript = _scoringScript
                Logging.LogDriver("Start Office-InitializeScripting")
                InitializeScripting(_variables)
                Logging.LogDriver("End Office-InitializeScripting")

                ' Run the Terminate function
                _scriptInterface.IsReset = True
                Logging.LogDriver("Start Office-RunTerminateScript")
                RunTerminateScript(_defaultContainer)
                Logging.LogDriver("End Office-RunTerminateScript")

                ' Get rid of field activity monitors for the Open Exam Form file components
                ' and reset to null all current references to them
                ClearFileMonitors()

                Logging.LogDriver("Start Office-CloseOpenDocuments")
                CloseOpenDocuments()
                Logging.LogDriver("End Office-CloseOpenDocuments")
            Else
                InitializeTerminateScript = _scoringScript
                InitializeScripting(_variables)
                ClearFileMonitors()

                ' Close Access
                Logging.LogDriver("Start Office-ShutdownAccess")
                ' Leaves _accessApplication as Nothing. The later SetupDocuments call creates a
                ' fresh instance through CheckIfApplicationIsRunning or CreateApplication.
                ShutdownAccess()
                Logging.LogDriver("End Office-ShutdownAccess")
            End If
        Else
            'We set the InitializeTerminateScript so that the Compile property called
            'from the RunScript operates correctly.
            InitializeTerminateScript = _scoringScript

            'This is a Resume so we need to
            '   1. Reset the variables (we need them later for the new Document setup)
            '   2. Close the Application
            '   3. Reopen and the recreate the Dictionary and Run the Initialize
            Logging.LogDriver("Start Office-InitializeScripting")
            InitializeScripting(_variables)
            Logging.LogDriver("End Office-InitializeScripting")
            ClearFileMonitors()

            ' Close Access
            Logging.LogDriver("Start Office-ShutdownAccess")
            ShutdownAccess()
            Logging.LogDriver("End Office-ShutdownAccess")

            'Now remove Files 
            RemoveOfficeFiles()
            StopMonitoringWindowCreation()
        End If

        ' Run the Post-Unload function on this App for the engine 
        ' User's Container
        Logging.LogDriver("Start Office-RunPostUnloadScript")
        ' The order PostUnload, PreLoad, SetupDocuments, Initialize relies on _scriptInterface
        ' created by InitializeScripting in both branches above. TerminateScripting below drops
        ' it, so no script call may follow.
        RunPostUnloadScript(_defaultContainer)
        Logging.LogDriver("End Office-RunPostUnloadScript")

        ' Run the PreLoad function on this App for the engine 
        ' User's Container
        Logging.LogDriver("Start Office-RunPreLoadScript")
        RunPreLoadScript(_defaultContainer)
        Logging.LogDriver("End Office-RunPreLoadScript")

        ' Reload document into new Application window, reopen current 
        ' documents, and set the application window location and size
        Logging.LogDriver("Start Office-SetupDocuments")
        ' This local hides the _itemXml field. SetupDocuments copies it into the field, and
        ' CheckIfApplicationIsRunning reuses that copy on a restart.
        Dim _itemXml As XmlDocument = New XmlDocument()
        _itemXml.LoadXml(_documentXmlString)
        ' _resetDocuments is passed as ignoreExistingDocuments. A reset rebuilds fresh documents
        ' from storage. A resume (False) unpacks the saved project zip, so the candidate's earlier
        ' work reappears.
        SetupDocuments(_itemXml, _resetDocuments)
        Logging.LogDriver("End Office-SetupDocuments")

        ' Run the Initialize function. If the return is True, initialization 
        ' is complete. If False, the initialization must wait for a later reset.
        Logging.LogDriver("Start Office-RunInitializeScript")
        RunInitializeScript(_defaultContainer)
        Logging.LogDriver("End Office-RunInitializeScript")

        ' Rebuild the Engine Main procedure class and tear down the initialize/terminate script.
        Logging.LogDriver("Start Office-TerminateScripting")
        TerminateScripting()
        Logging.LogDriver("End Office-TerminateScripting")


        ' Here _appWindowPercentage is the parameter, which hides the field of the same name. A
        ' non-zero last height always wins over the percentage.
        If _lastApplicationHeight <> 0 Then
            ChangeApplicationHeight(_lastApplicationHeight)
        Else
            PositionApplication(_appWindowPercentage)

        End If


        ' Only on resume: the recovery level is raised to Level3 and the user is told Office was
        ' recovered.
        If _resetDocuments = False Then
            MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
            MOS.ShowOfficeRecoveredDialog(_engineCallback)
        End If

    End Sub

    ''' <summary>
    ''' Creates Application object for Access
    ''' </summary>
    Public Sub CreateApplication() Implements IOfficeApplication.CreateApplication
        'Create an Application if we have not started one yet
        If _accessApplication Is Nothing Then
            Try
                ' Create the App
                If Not _whitelistedApplication Then
                    Dim appName As String = MOS.GetResourceString(_veltadorStorage, "OfficeConfig" & "/Access2016Whitelist", _language, "MSACCESS.EXE")
                    RaiseEvent WhitelistApplications(appName)
                End If
                ' The ".16" ProgID binds to the Office 16.0 Access automation server.
                _accessApplication = CType(CreateObject("Access.Application.16"), Microsoft.Office.Interop.Access.Application)
                ' ForceDisable keeps macros and code in files opened through this object from
                ' running.
                _accessApplication.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
                _accessApplication.Visible = True

                ' Versions are recorded once per instance, even across restarts.
                If _versionRecorded = False Then
                    MOS.RecordVersions("MSACCESS.EXE", _container, _formName, _veltadorStorage)
                    _versionRecorded = True
                End If

                ' Takes the first process named MSACCESS. If none is found, indexing throws and
                ' the exception propagates.
                Dim accessProcess As Process = Process.GetProcessesByName("MSACCESS")(0)
                _accessWindow = accessProcess.MainWindowHandle
                _accessProcessId = accessProcess.Id
                _ribbonWindow = WinAPI.FindChildWindow(_accessWindow, "MsoWorkPane", "Ribbon")

                ' Bring the application window forward
                WinAPI.SetForegroundWindow(_accessWindow)

                ' Find any NetUI windows inside of the base window
                _accessNetUIWindow = MOS.FindNetUI(_accessWindow)

                ' The main window is added to the NetUI list so callers treat it like the other UI
                ' windows.
                _accessNetUIWindow.Add(_accessWindow)

                ' Make sure that the Office Assistant (paper clip) is turned off
                _accessApplication.Assistant.On = False
                _accessApplication.CommandBars.DisableAskAQuestionDropdown = True

                'Now make sure the Script references the new object
                If _scriptInterface IsNot Nothing Then _scriptInterface.OfficeApplication = _accessApplication

            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Setup Exam Documents
    ''' </summary>
    ''' <param name="itemXml">Document Xml</param>
    ''' <param name="ignoreExistingDocuments">Ignore Existing Documents</param>
    Public Sub SetupDocuments(itemXml As XmlDocument, Optional ignoreExistingDocuments As Boolean = False) Implements IOfficeApplication.SetupDocuments

        _forcedResetMessage = String.Empty
        If _isReadOnly = False Then
            MOS.RecoveryLevel = MOS.RecoveryLevels.DetectingDialogs
        Else
            MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
        End If

        ' The the current user documents directory
        Dim _documentsDirectory As String = MOS._myDocumentsDirectory

        _itemXml = itemXml

        'This call is here just to ensure if an old application is still open or
        'if Blank New file needs to be reopened (which is the case when we Close
        'the last open document) the new Application layer objects and the new
        'Access object are created.
        CheckIfApplicationIsRunning(True)
        If _accessApplication Is Nothing Then
            CreateApplication()
        End If

        _projectName = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Project", "")
        ' Convert.ToInt64 throws on a non-numeric attribute. A missing attribute gives 0.
        _testOptions = Convert.ToInt64(VELTADOR.Storage.VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Options", "0"))
        _testOverrides = Convert.ToInt64(VELTADOR.Storage.VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Overrides", "0"))
        ' Plain concatenation, so ResultsLocation must already end with a path separator. Example:
        ' "R:\Out\" & "S1" & "-" & "Db" & ".zip" gives "R:\Out\S1-Db.zip".
        _projectFile = _veltadorStorage.ResultsLocation & _sessionId & "-" & _projectName & ".zip"

        'If there is a Project file, copy it and then we need all the XML elements to
        'decide whether we need to close open and save the project file with the new
        'copied files.  If the copy operation fails to find the project file then we should
        'not save the copies of documents at the end of run.
        Dim showDialog As Microsoft.Office.Interop.Access.AcView
        ' Branch one unpacks the existing project zip onto the subst drive root and only reopens
        ' the shown documents. Branch two runs on a reset or when nothing could be unpacked: it
        ' rebuilds templates and documents from storage and repackages the zip.
        If Not ignoreExistingDocuments AndAlso MOS.UnpackageProjectFiles(_projectFile, _projectName, String.Format("{0}:{1}", MOS._substDrive, IO.Path.DirectorySeparatorChar)) Then

            Dim documentsNodeList As XmlNodeList = itemXml.DocumentElement.SelectNodes("document")

            For Each document As XmlElement In documentsNodeList
                'Get the File ID of this document and store it
                Dim logicalName As String = document.GetAttribute("urid")
                Dim documentFilename As String = document.GetAttribute("filename")
                Dim documentType As String = "Document"      ' Default value

                If documentFilename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                    documentFilename = MOS.GetResourceString(_veltadorStorage, documentFilename.Substring(5), _language, "")
                End If

                'Here is where we handle situations where we have log-able content
                Dim unsecuredCaching As Boolean
                ' The returned data is ignored. The call is made only so ResourceType reflects
                ' this resource, which decides the Text versus file handling below.
                _veltadorStorage.GetResourceData(logicalName, _language, unsecuredCaching)
                If _veltadorStorage.ResourceType = BRIDATOR.Data.TypeInfo.EnumResourceTypes.rtStringResource Then
                    'If Text flag then add the buffer in the Document List Field of the TokenDictionary
                    MOS.GetDocumentFilenameAndType(documentFilename, documentType)
                    documentType = "Text"
                Else
                    'If it is a Buffer then get File name and type as normal
                    MOS.GetDocumentFilenameAndType(documentFilename, documentType)
                End If

                ' CBool throws if "show" is missing or is not a Boolean string. Only files that
                ' actually exist after unpacking are opened.
                If CBool(document.GetAttribute("show")) AndAlso File.Exists(documentFilename) Then

                    showDialog = CType(-1, Microsoft.Office.Interop.Access.AcView)

                    'If this attribute exists then we are expected to use that view type
                    'to show the dialog.
                    Dim viewType As XmlAttribute = itemXml.DocumentElement.GetAttributeNode("ViewType")
                    If viewType IsNot Nothing Then
                        showDialog = CType(Convert.ToInt32(viewType.InnerText), Microsoft.Office.Interop.Access.AcView)
                    End If

                    'Open document
                    OpenAccessDocument(documentFilename, showDialog, True, True, _sessionId)

                End If

            Next

        Else

            'If this is not a readonly version then we need to check the original list of templates
            'recreate any that are missing this can happen when Summary review is being done for
            'second or third times for the same test.  It is generally only the formulas.xml file
            'that does not get recreated but we recreate all if any are not there.
            Dim templatesNodeList As XmlNodeList = itemXml.DocumentElement.SelectNodes("template")
            For Each templateElement As XmlElement In templatesNodeList

                'Get the File ID of this resource and store it
                Dim logicalName As String = templateElement.GetAttribute("urid")

                'Get the filename of this resource
                Dim templateFilename As String = templateElement.GetAttribute("filename")
                If templateFilename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                    templateFilename = MOS.GetResourceString(_veltadorStorage, templateFilename.Substring(5), _language, "")
                End If

                'Create the full path for the document
                templateFilename = Path.Combine(_documentsDirectory, templateFilename)
                Dim projectDocument As String = Path.Combine(_veltadorStorage.ResultsLocation, _sessionId & "-" & templateFilename)

                '************************ ORGANIZATIONAL NOTE *****************************
                'Notes: I plan to break the following lines from here down up into two
                '       distinct parts once a pending design issue is handled.
                '          1.  Templates,  need to be created only once since they are 
                '              self-sufficient.  We do recreate them if they do not
                '              exist since that handles a generally unimportant edge case.
                '          2.  Documents, need to be created every time since they are
                '              (or at least for now) populated to the Project file once
                '              the test has completed.  Every test restart exactly
                '              replicates the environment of the Project file when that
                '              test concludes.
                '********************* END ORGANIZATIONAL NOTE ****************************

                Dim templateBuffer() As Byte = Nothing
                Dim unsecuredCaching As Boolean

                'Get the Buffer for this resource
                templateBuffer = _veltadorStorage.GetMedia(logicalName, _language, unsecuredCaching)

                'First create the file as Viewer-Word might need it.
                Logging.LogDriver(String.Format("Start Creating Template - {0}", templateFilename))
                ' Templates are rewritten every time this branch runs, whether or not they already
                ' exist.
                File.WriteAllBytes(templateFilename, templateBuffer)
                Logging.LogDriver(String.Format("End Creating Template - {0}", templateFilename))
            Next

            ' Create the new, empty exam documents
            Dim documentsNodeList As XmlNodeList = itemXml.DocumentElement.SelectNodes("document")
            For Each documentElement As XmlElement In documentsNodeList

                'Get the File ID of this resource
                Dim strLogicalName As String = documentElement.GetAttribute("urid")

                'Get the name of this resource
                Dim documentFilename As String = documentElement.GetAttribute("filename")

                ' The default (old, pre-text) type
                Dim documentType As String = "Document"

                If documentFilename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
                    documentFilename = MOS.GetResourceString(_veltadorStorage, documentFilename.Substring(5), _language, "")
                End If

                Dim documentProjectFile As String = Path.Combine(_veltadorStorage.ResultsLocation, _sessionId & "-" & documentFilename)

                '************************ ORGANIZATIONAL NOTE *****************************
                'Notes: This is the second piece of the code I refered to above in the 
                '       Templates section.
                '********************* END ORGANIZATIONAL NOTE ****************************
                'Get the data
                Dim documentBuffer() As Byte = Nothing
                Dim unsecuredCaching As Boolean
                documentBuffer = _veltadorStorage.GetResourceData(strLogicalName, _language, unsecuredCaching)

                'Here is where we handle situations where we have log-able content
                'If it is a Text flag then add the buffer in the Document List Field of the TokenDictionary
                If _veltadorStorage.ResourceType = BRIDATOR.Data.TypeInfo.EnumResourceTypes.rtStringResource Then
                    MOS.GetDocumentFilenameAndType(documentFilename, documentType)
                    documentType = "Text"


                    Logging.LogDriver(String.Format("Start Creating {0} - {1}", documentType, documentFilename))
                    ' Text resources are decoded and written as UTF-16 (Encoding.Unicode), so the
                    ' file carries a UTF-16 byte order mark.
                    If documentBuffer IsNot Nothing Then File.WriteAllText(documentFilename, Encoding.Unicode.GetString(documentBuffer), Encoding.Unicode)
                    Logging.LogDriver(String.Format("End Creating {0} - {1}", documentType, documentFilename))
                Else
                    'If it is a Buffer then get File name and type as normal
                    MOS.GetDocumentFilenameAndType(documentFilename, documentType)

                    Logging.LogDriver(String.Format("Start Creating {0} - {1}", documentType, documentFilename))
                    If documentBuffer IsNot Nothing Then File.WriteAllBytes(documentFilename, documentBuffer)
                    Logging.LogDriver(String.Format("End Creating {0} - {1}", documentType, documentFilename))
                End If


                If documentBuffer IsNot Nothing Then
                    If CBool(documentElement.GetAttribute("show")) Then
                        showDialog = CType(-1, Microsoft.Office.Interop.Access.AcView)
                        'Open document
                        Dim viewType As XmlAttribute = itemXml.DocumentElement.GetAttributeNode("ViewType")
                        If viewType IsNot Nothing Then
                            showDialog = CType(Convert.ToInt32(viewType.InnerText), Microsoft.Office.Interop.Access.AcView)
                        End If

                        'Open document
                        OpenAccessDocument(documentFilename, showDialog, True, True, _sessionId)
                    End If
                End If
            Next

            'If this is not a read only copy then package the new files into the project
            If Not IsReadOnly Then
                ' The old zip is removed before repackaging. A failed delete is ignored and
                ' packaging still runs.
                If File.Exists(_projectFile) Then
                    Try
                        File.Delete(_projectFile)
                    Catch
                    End Try
                End If
                ' Packaging right after creation makes the zip hold the starting state before any
                ' candidate edit.
                MOS.PackageProjectFiles(_projectFile, String.Format("{0}:{1}", MOS._substDrive, IO.Path.DirectorySeparatorChar), Nothing)
            End If
        End If

        'If we are running in read-only mode don't monitor any files.
        If Not IsReadOnly Then
            ' Watches the whole subst drive, including subfolders. Events are passed to MOS
            ' together with the project file and the list of databases opened here.
            _fileMonitor = New FileSystemWatcher
            _fileMonitor.Path = String.Format("{0}:", MOS._substDrive)
            _fileMonitor.Filter = "*.*"
            _fileMonitor.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite
            _fileMonitor.IncludeSubdirectories = True

            AddHandler _fileMonitor.Changed, AddressOf OnChanged
            AddHandler _fileMonitor.Created, AddressOf OnChanged
            AddHandler _fileMonitor.Deleted, AddressOf OnChanged
            AddHandler _fileMonitor.Renamed, AddressOf OnRenamed

            _fileMonitor.EnableRaisingEvents = True
        End If

        ' Reapplies the last height. 0 means no height was ever set.
        If _lastApplicationHeight <> 0 Then
            ChangeApplicationHeight(_lastApplicationHeight)

        End If
        ' Start monitoring window creation for the list of open dialog windows
        MonitorWindowCreation()
    End Sub


    ''' <summary>
    ''' This subroutine calls the script function AfterAppLoads in the application
    ''' script of the project resource. This script function 
    ''' is normally used to set variable constants needed in the test.  
    ''' </summary>
    ''' <param name="defaultContainer">
    ''' Container prefix for Initial Document or obtained from Tokens in script
    ''' </param>
    ''' <remarks>
    ''' This function is run only once per engine exection even with Resets to
    ''' reduce any run-time overhead.
    ''' </remarks>
    Public Sub RunPreLoadScript(defaultContainer As String) Implements IOfficeApplication.RunPreLoadScript


        ' The flag is set before running, so a failing AfterAppLoads is never retried. PreLoad
        ' below runs on every call.
        If Not String.IsNullOrEmpty(_appScript) AndAlso _ranAfterAppLoads = False Then
            _ranAfterAppLoads = True
            Logging.LogDriver("Start Office-AfterAppLoads")
            RunScript(_appScript, "AfterAppLoads", defaultContainer)
            Logging.LogDriver("End Office-AfterAppLoads")
        End If


        RunScript(InitializeTerminateScript, "PreLoad", defaultContainer)

    End Sub

    ''' <summary>
    ''' This subroutine calls the script function PostUnload in the initialize/terminate
    ''' project resource.  It is currently only used from within this resource to set score. 
    ''' The subroutine is called once when first loaded or reloaded in this application. 
    ''' </summary>
    ''' <param name="defaultContainer">
    ''' Container prefix for Initial Document or obtained from Tokens in script
    ''' </param>
    ''' <remarks>
    ''' This function is run at each engine resart but is expected to be 
    ''' idempotent and provide the same results each time since it is only
    ''' setting variables or values. If called a second  time after creating new dynamic
    ''' classes during the engine run it should produce the same results; 
    ''' </remarks>
    Public Sub RunPostUnloadScript(defaultContainer As String) Implements IOfficeApplication.RunPostUnloadScript
        RunScript(InitializeTerminateScript, "PostUnload", defaultContainer)
    End Sub


    ''' <summary>
    ''' This subroutine calls the script function Initialize in the initialize/terminate
    ''' project resource it implements any dynamic class activations or initializations
    ''' needed for access to the OfficeProcessor and other Class objects defined in 
    ''' the Initialize function.  The subroutine is called once when first loaded or then
    ''' also as needed during a reset process.
    ''' </summary>
    ''' <param name="defaultContainer">
    ''' Container prefix for Initial Document or obtained from Tokens in script
    ''' </param>
    ''' <remarks>
    ''' This function is run at each engine resart but is excepted to be idempotent 
    ''' and provide the same results each time since it is only creating one class object
    ''' called OfficeProcessor. If called a second  time after creating new dynamic classes 
    ''' during the engine run it should produce the same results; 
    ''' </remarks>
    Public Sub RunInitializeScript(defaultContainer As String) Implements IOfficeApplication.RunInitializeScript
        Try
            ' Errors, including the timeout, are only logged, so a reset carries on. PreLoad and
            ' PostUnload failures propagate instead.
            RunScript(InitializeTerminateScript, "Initialize", defaultContainer)
        Catch ex As Exception
            Logging.LogError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' This subroutine calls the script function Terminate in the initialize/terminate
    ''' project resource.  It gets rid of dynamic class activations or initializations
    ''' done in the Initialize function and prepares the script for re-initialization.
    ''' The subroutine is called once before reloading the task pane document and then
    ''' also as needed during a reset process.
    ''' </summary>
    ''' <param name="defaultContainer">
    ''' Container prefix for Initial Document or obtained from Tokens in script
    ''' </param>
    ''' <remarks>
    ''' This function is run at each reset since the initialize function that activates 
    ''' the OfficeProcessor or other objects is always run once after each reset.  
    ''' If called a second  time before the new dynamic classes are created 
    ''' in the reset then it should return the same results; 
    ''' </remarks>
    Public Sub RunTerminateScript(defaultContainer As String) Implements IOfficeApplication.RunTerminateScript
        Try
            ' Errors are only logged, so the reset still closes documents afterwards.
            RunScript(InitializeTerminateScript, "Terminate", defaultContainer)
        Catch ex As Exception
            Logging.LogError(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' This subroutine calls the script function Score in the Scoring project 
    ''' resource.  It will not be called if the engine user answer has timed out
    ''' in which case time-out code is provided for in the engine itself.
    ''' </summary>
    ''' <param name="defaultContainer">
    ''' Container prefix for Initial Document or obtained from Tokens in script
    ''' </param>
    Public Function RunScoreScript(scoringScript As String, defaultContainer As String) As String Implements IOfficeApplication.RunScoreScript
        ' Run the Score function on this App for the engine User's Container
        RunScript(scoringScript, "Score", defaultContainer)

        ' Needs InitializeScripting first. After TerminateScripting, _scriptInterface is Nothing
        ' and this line throws NullReferenceException.
        Return _scriptInterface.GetPointsString()

    End Function

    Public Sub InitializeScripting(variables As Dictionary(Of String, String)) Implements IOfficeApplication.InitializeScripting
        ' A new interface on every call. Changes from the previous one are kept only if
        ' TerminateScripting captured them first.
        _scriptInterface = New AccessScriptInterface(_veltadorStorage, _sessionId, _container, _formName, _language, variables, _mosPrinter, _numStarts, _testOptions, _testOverrides, _examStartDate)


        ' Set the Virtual Path to the Engine directory.  This insures that
        ' the scoring script gets the right path for reading in files in a 
        ' user virtual path
        _scriptInterface.VirtualPath = MOS._myDocumentsDirectory
        _scriptInterface.IsReadOnly = IsReadOnly
        _scriptInterface.OfficeApplication = _accessApplication
        _scriptInterface._engineCallback = _engineCallback
    End Sub

    Public ReadOnly Property ChangedVariables As Dictionary(Of String, String) Implements IOfficeApplication.ChangedVariables
        Get
            Return _changedVariables
        End Get
    End Property

    Public Sub TerminateScripting() Implements IOfficeApplication.TerminateScripting
        ' Must be captured before the interface is dropped. ChangedVariables returns this last
        ' snapshot until the next TerminateScripting.
        _changedVariables = _scriptInterface.ChangedVariables
        _scriptInterface = Nothing
    End Sub


    ''' <summary>
    ''' This sub syncronously runs a single script function call on
    ''' the scoring script code passed to the compiler
    ''' </summary>
    ''' <param name="scoringScript">
    ''' Compiled sciript code passed to script engine
    ''' </param>
    ''' <param name="functionToCall">
    ''' The name of the function to be run.
    ''' </param>
    ''' <param name="defaultContainer">
    ''' The name of the default Container.
    ''' </param>
    Public Sub RunScript(scoringScript As String, functionToCall As String, defaultContainer As String) Implements IOfficeApplication.RunScript
        ' Case-insensitive substring test over the whole script. A script that lacks the name is
        ' skipped without error, while a name that appears only in a comment or string still leads
        ' to CallMethod. scoringScript must not be Nothing.
        If scoringScript.IndexOf(functionToCall, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Logging.webLogType = functionToCall
            ' Run the Score function on this App for the engine User's Container
            If Not MOS.RunActionWithTimeout(
                New Action(
                    Sub()
                        ' If this is the score function being called, reset the score
                        If functionToCall.Equals("Score", StringComparison.OrdinalIgnoreCase) Then
                            ' The score is reset before each Score run, so repeated scoring does
                            ' not add up.
                            _scriptInterface.ResetScore()
                        End If

                        'Always guarantee the default Container is set for each
                        'call that has no container.
                        _scriptInterface.DefaultContainer = defaultContainer

                        ' Initialize the active document and use to get the new item on the form
                        _scriptInterface.OfficeApplication = _accessApplication

                        ' Initialize the interface to the ScriptEngine
                        Dim scriptEngine As ScriptEngine = Nothing
                        Try
                            'ScriptVariables needs to be set up as a Global Item in the running script environment before you parse the script
                            scriptEngine = New ScriptEngine("vbscript")
                            ' Registered before Parse so that top-level script code can already
                            ' use ScriptVariables.
                            scriptEngine.SetGlobalItem("ScriptVariables", _scriptInterface)

                            ' Run the Score function and get the score
                            scriptEngine.Parse(scoringScript).CallMethod(functionToCall)

                        Catch ex As ScriptException
                            Dim message As New StringBuilder()
                            message.Append(ControlChars.NewLine)
                            message.Append("Script Error")
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Function: ")
                            message.Append(functionToCall)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Number: ")
                            message.Append(ex.Number)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Source: ")
                            message.Append(ex.Source)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Description: ")
                            message.Append(ex.Description)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Line: ")
                            message.Append(ex.Line)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Column: ")
                            message.Append(ex.Column)
                            message.Append(ControlChars.NewLine)
                            message.Append(ControlChars.Tab)
                            message.Append("Text: ")
                            message.Append(ex.Text)
                            message.Append(ControlChars.NewLine)
                            ' Script errors are rethrown as a plain Exception holding every detail
                            ' in the message, with the original as InnerException.
                            Throw New Exception(message.ToString(), ex)
                        Catch ex As Exception
                            Throw
                        Finally
                            ' The engine is disposed on every path, including timeouts that finish
                            ' late and errors.
                            If scriptEngine IsNot Nothing Then
                                scriptEngine.Dispose()
                                scriptEngine = Nothing
                            End If
                        End Try
                    End Sub),
                    10000) Then
                Throw New Exception(String.Format("Call to Microsoft Access script function {0} timed out.", functionToCall))

            End If
            Logging.webLogType = functionToCall
        End If

    End Sub


    ''' <summary>
    ''' Opens the exam document in Access
    ''' </summary>
    ''' <param name="strDocumentFilename">Document name to be opened</param>
    ''' <param name="viewType">The type of view to show the document on</param>
    ''' <param name="blnShow">Show document or not</param>
    ''' <param name="blnIsExamDoc">Is this one of the documents being taken</param>
    ''' <param name="sessionId">Session Id of the exam</param>
    ''' <remarks>OpenAccessDocument</remarks>
    Private Sub OpenAccessDocument(strDocumentFilename As String, viewType As Microsoft.Office.Interop.Access.AcView, blnShow As Boolean, blnIsExamDoc As Boolean, ByVal sessionId As String)
        Logging.LogDriver(String.Format("Start OpenDocument - {0}", strDocumentFilename))

        ' Open the document

        Logging.LogDriver(String.Format("Start Ensure Access is Visible - {0}", strDocumentFilename))
        MOS.TryUntilSuccess(Sub()
                                ' Make the Access window visible
                                _accessApplication.Visible = True
                                WinAPI.ShowWindow(_accessWindow, WinAPI.ShowWindowCommands.Show)
                            End Sub,
                            10000)
        Logging.LogDriver(String.Format("End Ensure Access is Visible - {0}", strDocumentFilename))

        ' Access holds one current database, so any open one is closed first. Auto Compact is
        ' turned off so closing does not compact the file, and warnings are off so no confirmation
        ' stops the close.
        Logging.LogDriver("Start Closing Open Database")
        MOS.TryUntilSuccess(Sub()
                                If _accessApplication.CurrentDb() IsNot Nothing Then
                                    _accessApplication.DoCmd.SetWarnings(False)

                                    _accessApplication.SetOption("Auto Compact", False)
                                    _accessApplication.CloseCurrentDatabase()
                                End If
                            End Sub,
                            10000)
        Logging.LogDriver("End Closing Open Database")

        If blnShow Then
            Dim strDatabaseName As String

            Logging.LogDriver(String.Format("Start Opening Database - {0}", strDocumentFilename))
            ' Opening gets 30 seconds instead of 10. The False argument opens the database
            ' non-exclusively.
            MOS.TryUntilSuccess(Sub()
                                    ' Open the Access document
                                    _accessApplication.OpenCurrentDatabase(strDocumentFilename, False)
                                End Sub,
                                MOS._comOpeningTimeout)
            Logging.LogDriver(String.Format("End Opening Database - {0}", strDocumentFilename))

            Logging.LogDriver(String.Format("Start Set Warnings - {0}", strDocumentFilename))
            MOS.TryUntilSuccess(Sub()
                                    'Turn off warning messages
                                    _accessApplication.DoCmd.SetWarnings(False)
                                End Sub,
                                10000)
            Logging.LogDriver(String.Format("End Set Warnings - {0}", strDocumentFilename))

            'Although not documented, this call errors under certain circumstances if we are running a Snapshot database
            Try
                MOS.TryUntilSuccess(Sub()
                                        ' The MoveSize arguments are in twips (1440 per inch). Any
                                        ' failure, including running past the retry time, is
                                        ' swallowed.
                                        _accessApplication.DoCmd.MoveSize(720, 1400)
                                    End Sub,
                                    10000)
            Catch

            End Try

            ' Maximized again because MoveSize and the earlier Show can leave the window in
            ' another state.
            WinAPI.ShowWindow(_accessWindow, WinAPI.ShowWindowCommands.ShowMaximized)

            strDatabaseName = String.Empty
            Logging.LogDriver(String.Format("Start Storing Database Name - {0}", strDocumentFilename))
            MOS.TryUntilSuccess(Sub()
                                    ' Store the name of the current database
                                    strDatabaseName = _accessApplication.CurrentDb().Name
                                End Sub,
                                10000)
            Logging.LogDriver(String.Format("End Storing Database Name - {0}", strDocumentFilename))

            ' The name is recorded for the file-change handlers. ClearFileMonitors empties this
            ' list, so it only holds databases opened since the last clear.
            If Not String.IsNullOrEmpty(strDatabaseName) Then _unclosableDocuments.Add(strDatabaseName)

        End If

        Logging.LogDriver(String.Format("End OpenDocument - {0}", strDocumentFilename))
    End Sub


    'This event triggers only when files are renamed 
    'triggers only for documents on USB drive
    Private Sub OnRenamed(source As Object, e As RenamedEventArgs)
        MOS.OnRenamed(_projectFile, _unclosableDocuments, _engineCallback, e)
    End Sub

    'This event triggers when we save the test documents,
    'when we close them at the end or when we change selected text style
    'and save the file
    'Triggers only for documents on USB drive
    Private Sub OnChanged(source As Object, e As FileSystemEventArgs)
        MOS.OnChanged(_projectFile, _unclosableDocuments, _engineCallback, e)
    End Sub


    'If we are in read only mode we will want to block the closing of
    'some documents using Access.
    Public Property IsReadOnly As Boolean Implements IOfficeApplication.IsReadOnly
        Get
            Return _isReadOnly
        End Get
        Set(value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    'This method blocks accidental Closing of Access.
    Public Property ForcedResetMessage As String Implements IOfficeApplication.ForcedResetMessage
        Get
            Return _forcedResetMessage
        End Get
        Set(value As String)
            _forcedResetMessage = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Clears all file monitors
    ''' </summary>
    Private Sub ClearFileMonitors()

        If Not _fileMonitor Is Nothing Then
            ' Events are disabled before the reference is dropped, so no handler runs afterwards.
            _fileMonitor.EnableRaisingEvents = False
            _fileMonitor = Nothing
        End If

        ' Also empties the open-database list used by the change handlers.
        _unclosableDocuments = New List(Of String)
    End Sub


    ''' <summary>
    ''' Check for the existence of Access in the task list
    ''' This can occur between setups
    ''' </summary>
    Public Sub CheckIfApplicationIsRunning(Optional preventRestart As Boolean = False, Optional preventDocumentSetup As Boolean = False) Implements IOfficeApplication.CheckIfApplicationIsRunning
        If Not _ignoreCheckIfApplicationRunning Then
            Dim _accessDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
            ' Static local, one flag per instance, kept between calls. It blocks re-entry, because
            ' SetupDocuments (called further down) calls this method again while the outer call is
            ' still running. Every exit, including each rethrow, must clear it, or all later
            ' checks silently do nothing.
            Static m_isRunningCheck As Boolean = False
            If Not m_isRunningCheck Then
                m_isRunningCheck = True
                Try
                    If _accessApplication IsNot Nothing Then
                        Dim isFrozen As Boolean = False
                        'need to know if response times out 10 seconds
                        Dim stopWatch As New Stopwatch
                        stopWatch.Start()

                        Do
                            isFrozen = False
                            Try
                                'we are going to test to see if the Access objects are still responding
                                If Not Task.Run(New Action(Sub() _accessDB = _accessApplication.CurrentDb())).Wait(10000) Then isFrozen = True
                                'this detects gracefully the just plain closing of the application 
                                'such that the object and its parent Access Application rotobj is
                                'still there.
                            Catch e1 As System.Runtime.InteropServices.COMException
                                Select Case e1.ErrorCode
                                    ' Treated as a transient busy reply: sleep briefly and mark
                                    ' frozen, so the loop probes again while time remains.
                                    Case &H8001010A
                                        'Just sleep on this one since usually this error
                                        'clears up.

                                        'The SafeSleep is a holdover from VBSCRIPT days.  0 is no longer allowed so sending
                                        'this with a parameter of 1 which is wasteful and should be fixed in a subsequent
                                        'clean-up of the system really.

                                        MOS.SafeSleep(1)

                                        'In a normal run we don't wantto do the 15 second wait that application does even
                                        'when React to response is in use so just sleep CPU for 100 milliseconds.
                                        Thread.Sleep(100)
                                        isFrozen = True
                                    ' The process is gone. Drop the dead reference and leave the
                                    ' loop, so the block below can create a new instance unless
                                    ' preventRestart is set.
                                    Case &H800706BA
                                        ' Server unavailable.
                                        Logging.LogError("Access was not running.")
                                        Logging.LogDriver("Start ClearApplicationFromMemory")
                                        ClearApplicationFromMemory()
                                        Logging.LogDriver("End ClearApplicationFromMemory")
                                        Exit Do
                                    Case Else
                                        ' We can't count on anything in the likely event of this one except a massive problem 
                                        'the closure of the application from a runaway dialog

                                        'Get out of here and use the next line as a warning on
                                        'internal failure points.
                                        m_isRunningCheck = False
                                        ' Any other COM error is not recoverable here. Clear the
                                        ' guard first, then propagate.
                                        Throw e1
                                End Select

                            Catch e As Exception
                                If e.HResult = &H80131500 Then
                                    ' Server call failed.
                                    Logging.LogError("Access was not running.")
                                    Logging.LogDriver("Start ClearApplicationFromMemory")
                                    ClearApplicationFromMemory()
                                    Logging.LogDriver("End ClearApplicationFromMemory")
                                    Exit Do
                                Else
                                    ' Otherwise, we don't want to mask the exception,
                                    ' so restore our state and re-throw.
                                    m_isRunningCheck = False
                                    Throw e
                                End If
                            End Try
                        Loop While isFrozen AndAlso stopWatch.ElapsedMilliseconds < 5000
                        stopWatch.Stop()

                        ' Still unresponsive after the retry window, so the process is killed and
                        ' the reference cleared. The block below recreates Access unless
                        ' preventRestart is set.
                        If isFrozen Then
                            Logging.LogError("Access was too busy to respond.")
                            Logging.LogDriver("Start ClearApplicationFromMemory")
                            ClearApplicationFromMemory()
                            Logging.LogDriver("End ClearApplicationFromMemory")
                        End If

                        'Ensure Visible. This is necessary in the event this is a visible=false 
                        'application that has had visibility turned on
                        MOS.TryUntilSuccess(Sub()
                                                'Check if the Application became invisible.
                                                If _accessApplication IsNot Nothing AndAlso Not _accessApplication.Visible Then
                                                    _accessApplication.Visible = True
                                                End If
                                            End Sub,
                                            10000)

                    End If
                    'Handle the two cases where we can actually find the application.
                    If _accessApplication Is Nothing Then
                        'If no application is found and the restart is permitted we need to Create the application
                        StopMonitoringWindowCreation()
                        If Not preventRestart Then
                            Logging.LogDriver("Start Office-CreateApplication")
                            CreateApplication()

                            Logging.LogDriver("End Office-CreateApplication")
                        End If
                    End If

                    'If the application just got closed, pull the past test documents again and re-enable the file
                    'event first.
                    'Note: calls NOT BEING MADE WHEN PREVENTDOCUMENTSETUP is true

                    If Not preventRestart AndAlso Not preventDocumentSetup AndAlso _accessApplication IsNot Nothing AndAlso _accessDB Is Nothing AndAlso _fileMonitor IsNot Nothing Then
                        ClearFileMonitors()
                        Logging.LogDriver("Start Office-SetupDocuments")
                        Dim itemXml As XmlDocument = _itemXml
                        SetupDocuments(itemXml)
                        Logging.LogDriver("End Office-SetupDocuments")
                        If _lastApplicationHeight <> 0 Then
                            ChangeApplicationHeight(_lastApplicationHeight)
                        Else
                            PositionApplication(_appWindowPercentage)
                        End If

                    End If
                Catch x As System.Exception
                    m_isRunningCheck = False
                    Throw x
                End Try
                m_isRunningCheck = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' In cases where we need to clear the Access application from memory because Access
    ''' cannot be retrieved or put into a known state.  This is the routine we will call.
    ''' </summary>
    Private Sub ClearApplicationFromMemory()

        ' The process recorded at creation is ended first, then the COM wrapper is released,
        ' ignoring errors. Afterwards IsApplicationOpen returns False.
        MOS.ClearApplicationFromMemory(_accessProcessId, "MSACCESS.EXE")

        Try
            Runtime.InteropServices.Marshal.FinalReleaseComObject(_accessApplication)
        Catch
        End Try

        _accessApplication = Nothing

        'This is a call to try to mop up some memory issues
        GC.Collect()
    End Sub

    ''' <summary>
    ''' This forces all open blank and exam documents to be saved in Access.
    ''' If they are not saved and the application is affected in a way that 
    ''' requires restart or application level recovery the lost documents will
    ''' have to be recreated in theory by using the AutoRecover function in the next
    ''' application run within he Documents and Settings directory tree. 
    ''' </summary>
    ''' <returns>
    ''' True if all open documents are saved without error, false in the case
    ''' of an alert dialog, or any application level error.  The alert dialog
    ''' return can occur even when Access resorts to AutoRecovery or other
    ''' error dialogs.
    ''' </returns>
    ''' <remarks>
    ''' This code currently normally not handling graphics objects and will barf
    ''' on them. This is a design issue that must be surmounted to handle graphs.
    ''' </remarks>
    Public Function SaveDocuments() As Boolean Implements IOfficeApplication.SaveDocuments
        Try
            ' Make sure that Access is running
            CheckIfApplicationIsRunning(True)

            ' Save all the open documents without saving the blank document
            If _accessApplication IsNot Nothing Then
                Try
                    ' Remove the context menu if it is displayed
                    WinAPI.PostMessage(_accessWindow, 256UI, New IntPtr(27), New IntPtr(&H401B0001))
                    MOS.RunActionWithTimeout( _
                        New Action( _
                            Sub()
                                WinAPI.SendMessage(_accessWindow, 257UI, New IntPtr(27), New IntPtr(&HC01B0001))
                            End Sub),
                        10000)
                Catch
                End Try
            End If

        Catch ex As Exception
            Logging.LogError(ex.Message)
            MOS.ShowOfficeRecoveryDialog(_engineCallback)
            ' False only when an exception occurred and the recovery level is not Force.
            If MOS.RecoveryLevel <> MOS.RecoveryLevels.Force Then
                Return False
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes exam documents in Access
    ''' </summary>
    Public Sub CloseOpenDocuments() Implements IOfficeApplication.CloseOpenDocuments
        ' Make sure that Access is running
        CheckIfApplicationIsRunning(True)

        'Check the base Access application
        If _accessApplication IsNot Nothing Then
            ' Set the flag saying that we are expecting a close/reset.
            _allowClosingExamDocs = True

            ' Try to close the active exam document window
            Try
                ' Escape is posted as key down and sent as key up, with a 10 second limit, to
                ' dismiss menus or pending edits before closing. Failures are ignored.
                WinAPI.PostMessage(_accessWindow, 256UI, New IntPtr(27), New IntPtr(&H401B0001))
                MOS.RunActionWithTimeout( _
                    New Action( _
                        Sub()
                            WinAPI.SendMessage(_accessWindow, 257UI, New IntPtr(27), New IntPtr(&HC01B0001))
                        End Sub),
                    10000)
            Catch
            End Try

            'In read only mode we can't save the Project documents, so don't waste our time trying.
            If Not IsReadOnly Then

                ' Monitoring stops before Quit saves everything, so those saves reach no change
                ' handler. The open-database list is cleared too.
                ClearFileMonitors()

                Dim databaseOpen As Boolean = False
                MOS.TryUntilSuccess(Sub()
                                        databaseOpen = _accessApplication.CurrentDb() IsNot Nothing
                                    End Sub,
                                    10000)

                If databaseOpen Then
                    Dim databasePath As String = String.Empty

                    'Added close the forms on the current database.
                    Dim accessForm As Microsoft.Office.Interop.Access.Form
                    Dim dirtyField As Boolean
                    MOS.TryUntilSuccess(Sub()
                                            databasePath = _accessApplication.CurrentProject.FullName

                                            ' Close all the open forms or save them to disk
                                            _accessApplication.DoCmd.SetWarnings(False)
                                            For Each accessForm In _accessApplication.Forms
                                                dirtyField = False

                                                Try
                                                    'even though this was not previously flagged as being 
                                                    'within a *Try* error handler the code errored with a 
                                                    'simple unedited Access blank document.
                                                    dirtyField = accessForm.Dirty
                                                Catch x As System.Exception
                                                    dirtyField = False

                                                End Try
                                                ' Forms with unsaved edits get Escape before Quit.
                                                If dirtyField Then
                                                    WinAPI.PostMessage(New IntPtr(accessForm.Hwnd), 256UI, New IntPtr(27), New IntPtr(&H401B0001))

                                                    'Run an action through our fail-safe timeout mechanism.
                                                    MOS.RunActionWithTimeout(New Action(Sub() WinAPI.SendMessage(New IntPtr(accessForm.Hwnd), 257UI, New IntPtr(27), New IntPtr(&HC01B0001))), 10000)
                                                End If
                                            Next

                                            _accessApplication.SetOption("Auto Compact", False)

                                            'After we have handled any unsaved forms quit and save everything
                                            _accessApplication.DoCmd.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveAll)
                                        End Sub,
                                        10000)

                    ' Quit may not finish within the retry time. ShutdownAccess then kills the
                    ' process either way.
                    ShutdownAccess()

                    'Wait until the database file can be opened again
                    Logging.LogDriver(String.Format("Start EnsureDatabaseClosed - {0}", databasePath))
                    Dim startTime As DateTime = DateTime.UtcNow
                    ' Polls until the file opens for reading while allowing other writers, for
                    ' about 5 seconds. After that it carries on regardless. This gives Access time
                    ' to release the file before it is packaged below.
                    If File.Exists(databasePath) Then
                        Do
                            Dim databaseStream As FileStream = Nothing
                            Try
                                databaseStream = File.Open(databasePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Exit Do
                            Catch ex As IOException
                            Finally
                                If databaseStream IsNot Nothing Then
                                    databaseStream.Close()
                                End If
                            End Try
                            MOS.SafeSleep(1)
                        Loop Until (DateTime.UtcNow - startTime).TotalSeconds > 5
                    End If
                    Logging.LogDriver(String.Format("End EnsureDatabaseClosed - {0}", databasePath))
                End If
            End If

            ' close the current DB if it is still open
            If _accessApplication IsNot Nothing AndAlso _accessApplication.CurrentDb() IsNot Nothing Then
                Try
                    MOS.TryUntilSuccess(Sub()
                                            _accessApplication.SetOption("Auto Compact", False)
                                            _accessApplication.DoCmd.SetWarnings(False)
                                        End Sub,
                                        10000)
                Catch ex As Exception
                    Logging.LogError(ex.Message)
                End Try

                ' Quit the application but do not save anything
                ShutdownAccess()
            End If

            'If editing the project then invoke the packaging code here.
            If Not IsReadOnly Then
                ' Packaged after the database file has been released, so the zip holds the saved
                ' state.
                MOS.PackageProjectFiles(_projectFile, String.Format("{0}:{1}", MOS._substDrive, IO.Path.DirectorySeparatorChar), Nothing)

            End If

            ' Remove any document files from storage
            RemoveOfficeFiles()

            ' Set the flag to indicate we want a reset after the documents are closed
            _allowClosingExamDocs = False

            ' Stop monitoring window creation for the list of open dialog windows
            StopMonitoringWindowCreation()

        End If

    End Sub


    ''' <summary>
    ''' Removes all of the exam document files from storage
    ''' </summary>
    Private Sub RemoveOfficeFiles()
        Logging.LogDriver("Start RemoveOfficeFiles")
        ' Remove the exam documents from the Documents and Settings\All Users\Documents directory
        For Each fileName As String In Directory.GetFiles(MOS._myDocumentsDirectory, "*.*", SearchOption.AllDirectories)
            ' Files that cannot be deleted are skipped. Folders are left in place.
            Try
                File.Delete(fileName)
            Catch ex As Exception

            End Try
        Next

        ' Remove the pictures from the Documents and Settings\All Users\My Pictures directory
        For Each fileName As String In Directory.GetFiles(MOS._myPicturesDirectory, "*.*", SearchOption.AllDirectories)
            Try
                File.Delete(fileName)
            Catch ex As Exception

            End Try
        Next

        ' Remove the videos from the Documents and Settings\All Users\My Videos directory
        For Each fileName As String In Directory.GetFiles(MOS._myVideoDirectory, "*.*", SearchOption.AllDirectories)
            Try
                File.Delete(fileName)
            Catch ex As Exception

            End Try
        Next

        Logging.LogDriver("End RemoveOfficeFiles")
    End Sub

    ''' <summary>
    ''' Try to exit access gracefully for quitTimeout milliseconds, then force quit
    ''' </summary>
    ''' <param name="quitTimeout">
    ''' [optional] Time "Access.Quit" will run for before we shut the process
    ''' down by force. We gave the App an initial 30 seconds
    ''' to close down at the end of each session in which it
    ''' is used.  We have reduced this because it was
    ''' causing 30 second extra delays in shut-down.
    ''' 15 seconds was sometimes sufficient for restart.
    ''' We have not seen any problems lately - even though
    ''' we still have slow machines that are Viewer systems
    ''' to run on.  Thus the change from 15 to 10 seconds.
    ''' </param>
    Private Sub ShutdownAccess(Optional quitTimeout As Integer = 10000)
        If Not _accessApplication Is Nothing Then
            Try
                ' Check if the instance is sane by calling a simple property.
                If MOS.RunActionWithTimeout( _
                       New Action( _
                           Sub()
                               'Get Dao.Database as an Access specific property to check timeout sanity.
                               Dim daoDatabase = _accessApplication.CurrentDb()
                           End Sub),
                    10000) Then

                    MOS.TryUntilSuccess(Sub()
                                            ' Quit the application but do not save anything
                                            CType(_accessApplication, Microsoft.Office.Interop.Access._Application).Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
                                        End Sub,
                                        quitTimeout)
                End If
            Catch

            End Try
            ClearApplicationFromMemory()
            ' -1 makes the next PositionApplication call take its negative path, which rechecks
            ' Access before positioning.
            _appWindowPercentage = -1

        End If
    End Sub

    ''' <summary>
    ''' This subroutine shuts down an open Microsoft Access application and does
    ''' closure processing that loops including calls to SaveDocuments, CloseOpenDocuments,
    ''' the Terminate function call, any dirty forms and then finally the same state check
    ''' on the application itself and sets the other status flags which are necessary as
    ''' preconditions for InitialSetup anew.
    ''' Applications need to do any needed special processing before calling this routine
    ''' from outside
    ''' </summary>
    ''' <summary>The name the engine closes this application by.</summary>
    Public Sub CloseAccess()
        CloseApplication()
    End Sub

    Public Sub CloseApplication() Implements IOfficeApplication.CloseApplication
        ' Stop monitoring window creation for the list of open dialog windows
        StopMonitoringWindowCreation()

        'First try the CloseOpenDocument routine
        Try
            ' The order is close documents, run BeforeAppUnloads, kill Access, restore the
            ' registry. Each step swallows its errors so the later ones still run.
            CloseOpenDocuments()
        Catch

        End Try

        ' BeforeAppUnloads runs at most once per instance, on a fresh interface with no variables.
        If (Not String.IsNullOrEmpty(_appScript)) AndAlso _ranBeforeAppUnloads = False Then
            _ranBeforeAppUnloads = True
            'This is a last ditch effort to shutdown cleanly since we may or may 
            'not succeed
            Try
                Logging.LogDriver("Start Office-InitializeScripting")
                InitializeScripting(New Dictionary(Of String, String))
                Logging.LogDriver("End Office-InitializeScripting")
                Logging.LogDriver("Start Office-BeforeAppUnloads")
                RunScript(_appScript, "BeforeAppUnloads", _container)
                Logging.LogDriver("End Office-BeforeAppUnloads")
                Logging.LogDriver("Start Office-TerminateScripting")
                TerminateScripting()
                Logging.LogDriver("End Office-TerminateScripting")

            Catch

            End Try
        End If

        'Then ShutdownAccess as a last extreme measure
        Try
            ShutdownAccess()
        Catch

        End Try

        ' The registry is restored once per instance. The flag is set even if the restore threw.
        If Not _registryRestored Then
            Try
                ' Before exiting, restore the document registry flags
                MOS.RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
            Catch

            End Try

            _mosPrinter = Nothing

            _registryRestored = True
        End If
    End Sub

    Public Function DetectOfficeDialogs() As Boolean Implements IOfficeApplication.DetectOfficeDialogs
        Dim dialogDetected As Boolean = False

        ' Level 0 only detects dialogs. Any other level tries to destroy them instead.
        If MOS.RecoveryLevel = 0 Then
            If MOS.DetectOfficeDialogs(_openWindows, _accessWindow, _accessProcessId) = False Then
                If _accessApplication IsNot Nothing _
          AndAlso WinAPI.IsWindow(_accessWindow) Then
                    Try
                        'Always close the Save File As dialog
                        WinAPI.PostMessage(_accessWindow, 256UI, New IntPtr(13), New IntPtr(&H401B0001))
                        MOS.RunActionWithTimeout( _
                        New Action( _
                            Sub()
                                ' No need to check anything. Clicking Save must be enough.
                                WinAPI.SendMessage(_accessWindow, 257UI, New IntPtr(13), New IntPtr(&HC01B0001))
                            End Sub),
                        10000)

                    Catch

                    End Try
                    ' Checked again after Enter. A dialog still present triggers the recovery
                    ' dialog.
                    If MOS.DetectOfficeDialogs(_openWindows, _accessWindow, _accessProcessId) Then
                        MOS.ShowOfficeRecoveryDialog(_engineCallback)
                        dialogDetected = True
                    End If
                End If
            Else
                MOS.ShowOfficeRecoveryDialog(_engineCallback)
                dialogDetected = True
            End If

        ElseIf Not DestroyOfficeDialogs() Then
            MOS.ShowOfficeRecoveryDialog(_engineCallback)
            dialogDetected = True
        End If

        ' At Force level Access is shut down and no dialog is reported.
        If dialogDetected AndAlso MOS.RecoveryLevel = MOS.RecoveryLevels.Force Then
            ShutdownAccess()
            dialogDetected = False
        End If

        Return dialogDetected
    End Function

    Public Function DestroyOfficeDialogs() As Boolean Implements IOfficeApplication.DestroyOfficeDialogs
        Dim closedDialogs As Boolean = False
        Try
            ' The result reflects MOS alone. The Escape sent below cannot change it.
            closedDialogs = MOS.DestroyOfficeDialogs(_openWindows, _accessWindow, Nothing, _veltadorStorage, _language, True)

            If _accessApplication IsNot Nothing _
            AndAlso WinAPI.IsWindow(_accessWindow) Then
                Try
                    WinAPI.PostMessage(_accessWindow, 256UI, New IntPtr(27), New IntPtr(&H401B0001))
                    MOS.RunActionWithTimeout( _
                    New Action( _
                        Sub()
                            WinAPI.SendMessage(_accessWindow, 257UI, New IntPtr(27), New IntPtr(&HC01B0001))
                        End Sub),
                    10000)

                Catch

                End Try

            End If

        Catch ex As Exception
            ' Any exception counts as failure, which makes ResetApplication shut Access down.
            closedDialogs = False

        End Try

        Return closedDialogs
    End Function


    Public Sub CleanupApplication() Implements IOfficeApplication.CleanupApplication
        CloseApplication()

        ' A second CloseApplication only if Access survived the first. The once-only flags keep
        ' the script and the registry restore from repeating.
        If _accessApplication IsNot Nothing Then
            Try
                CloseApplication()
            Catch

            End Try
        End If

        If _accessApplication IsNot Nothing Then
            Try
                ShutdownAccess()
            Catch

            End Try
        End If

        If Not _registryRestored Then
            Try
                MOS._totalSetupsCalled = 1
                MOS.RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
                _mosPrinter = Nothing
                _registryRestored = True
            Catch

            End Try
        End If
    End Sub
End Class
