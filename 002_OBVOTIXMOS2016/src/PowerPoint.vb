Imports OBVOTIX.MOS.MOS.ComStreamWrapper
Imports Microsoft.Office.Core

''' <summary>
''' Drives one PowerPoint instance over COM for an exam session. The constructor prepares the
''' registry. SetupDocuments writes and opens the item's presentations, and
''' CheckIfApplicationIsRunning restarts PowerPoint when it dies or hangs. SaveDocuments and
''' CloseOpenDocuments save and tear down, and CloseApplication or CleanupApplication restore the
''' registry at the end. Scripts run through a PowerPointScriptInterface that exists only between
''' InitializeScripting and TerminateScripting.
''' </summary>
Public Class PowerPoint
	Implements IOfficeApplication

	''' <summary>
	''' Set after the first successful CreateApplication, so MOS.RecordVersions runs once per
	''' instance even when PowerPoint is restarted later.
	''' </summary>
	Private _versionRecorded As Boolean = False

	''' <summary>
	''' Declared WithEvents so the AfterNewPresentation and PresentationBeforeClose handlers at the
	''' end of the class attach to whatever instance is assigned here. Nothing means there is no
	''' live application; IsApplicationOpen, CreateApplication and CheckIfApplicationIsRunning all
	''' test for it.
	''' </summary>
	Private WithEvents _powerPointApplication As Microsoft.Office.Interop.PowerPoint.Application = Nothing
	''' <summary>
	''' Holds the height last applied by ChangeApplicationHeight or PositionApplication. Zero means
	''' no height was applied yet. SetupDocuments and the restart path of
	''' CheckIfApplicationIsRunning reapply any nonzero value.
	''' </summary>
	Private _lastApplicationHeight As Integer = 0

	''' <summary>
	''' Holds the item XML from the last SetupDocuments call, so CheckIfApplicationIsRunning can
	''' rebuild the same documents after PowerPoint was restarted.
	''' </summary>
	Private _itemXml As Xml.XmlDocument = Nothing
	Private _isReadOnly As Boolean = False
	''' <summary>
	''' Cleared at the start of each SetupDocuments call and set there only when a saved template
	''' copy cannot be read or decrypted; callers read it through ForcedResetMessage afterwards.
	''' </summary>
	Private _forcedResetMessage As String = String.Empty
	''' <summary>
	''' Windows handed out by NetUIWindow: the list MOS.FindNetUI returns for the main window, with
	''' the main window appended, built in CreateApplication.
	''' </summary>
	Private _powerPointNetUIWindow As List(Of IntPtr)
	Private _powerPointWindow As IntPtr
	''' <summary>
	''' Found in CreateApplication together with the main window handle. CheckWindowHandle uses it
	''' to refresh that handle, and it goes to MOS for dialog detection and for ending the process.
	''' </summary>
	Private _powerPointProcessId As Integer

	Private _destroyDialogsCalled As Boolean = False
	''' <summary>
	''' While True, PresentationBeforeClose lets any presentation close. It is set around every
	''' deliberate close (OpenPowerPointDocument, CloseOpenDocuments, AfterNewPresentation) and set
	''' back to False afterwards.
	''' </summary>
	Private _allowClosingExamDocs As Boolean = False
	''' <summary>
	''' Names, not paths, of the exam presentations opened by OpenPowerPointDocument.
	''' PresentationBeforeClose cancels closing any of them unless closing is allowed, and the list
	''' is also passed to the MOS file-change handlers. ClearFileMonitors replaces it with an empty
	''' list.
	''' </summary>
	Private _unclosableDocuments As List(Of String) = New List(Of String)
	''' <summary>
	''' Created by SetupDocuments only when not read-only. Besides watching the subst drive, a
	''' non-Nothing value tells CheckIfApplicationIsRunning that documents were set up before and
	''' may be rebuilt after a restart.
	''' </summary>
	Private _fileMonitor As FileSystemWatcher = Nothing
	''' <summary>
	''' Holds the variables the script interface reported at the last TerminateScripting; it stays
	''' empty until then.
	''' </summary>
	Private _changedVariables As New Dictionary(Of String, String)
	''' <summary>
	''' Exists only between InitializeScripting and TerminateScripting. RunScript, RunScoreScript
	''' and the IsReset assignment dereference it, so they must run inside that window.
	''' </summary>
	Private _scriptInterface As PowerPointScriptInterface = Nothing
	Private _veltadorStorage As VELTADOR.Storage.Storage = Nothing
	Private _language As String = "ENU"
	Private _sessionId As String = String.Empty
	Private _qaMode As Boolean = False
	Private _numStarts As Integer = 0
	Private _container As String = String.Empty
	Private _formName As String = String.Empty
	''' <summary>
	''' Holds the application-level script loaded from the container's _AppScripts.vbs resource. Its
	''' AfterAppLoads and BeforeAppUnloads functions each run at most once per instance, guarded by
	''' the next two flags.
	''' </summary>
	Private _appScript As String = String.Empty
	Private _ranAfterAppLoads As Boolean = False
	Private _ranBeforeAppUnloads As Boolean = False
	''' <summary>
	''' Stores the absolute value of the last percentage given to PositionApplication.
	''' CheckIfApplicationIsRunning repositions with it when no explicit height has been stored.
	''' </summary>
	Private _appWindowPercentage As Decimal = 0
	''' <summary>
	''' Top-level windows reported by WindowHookNet between MonitorWindowCreation and
	''' StopMonitoringWindowCreation, keyed by handle, and passed to MOS.DetectOfficeDialogs and
	''' MOS.DestroyOfficeDialogs.
	''' </summary>
	Private _openWindows As New Dictionary(Of IntPtr, WindowHookEventArgs)
	''' <summary>
	''' Guards MOS.RestoreDocumentRegistry, so CloseApplication and CleanupApplication undo the
	''' constructor's registry setup only once between them.
	''' </summary>
	Private _registryRestored As Boolean = False
	Private _mosPrinter As MOSPrinter = Nothing
	Private _engineCallback As EngineCallbackSub = Nothing
	Private _getApplicationHeightCallback As GetApplicationHeightCallback = Nothing
	Private _projectName As String = String.Empty
	Private _projectFile As String = String.Empty
	Private _examStartDate As DateTime = DateTime.Now
	Private _ignoreCheckIfApplicationRunning As Boolean = False
	''' <summary>
	''' Read from the item XML's Options attribute in SetupDocuments, like the Overrides value
	''' below. Both are handed to every new script interface, so before the first SetupDocuments the
	''' interface receives zero.
	''' </summary>
	Private _testOptions As Int64 = 0
	Private _testOverrides As Int64 = 0
	Private _whitelistedApplication As Boolean = False
	''' <summary>
	''' Key bytes passed to the AES256 decryption of saved template copies in SetupDocuments.
	''' </summary>
	Private rs_priv As Byte() = System.Text.Encoding.ASCII.GetBytes("REPLACE_WITH_ENCRYPTION_KEY")

	''' <summary>
	''' Script whose PreLoad, PostUnload, Initialize and Terminate functions the Run*Script methods
	''' call; ResetApplication sets it to the scoring script it receives.
	''' </summary>
	Public Property InitializeTerminateScript As String Implements IOfficeApplication.InitializeTerminateScript
	''' <summary>
	''' Raised by CreateApplication before PowerPoint starts, carrying the whitelist resource
	''' string, which defaults to POWERPNT.EXE.
	''' </summary>
	Public Event WhitelistApplications As IOfficeApplication.WhitelistApplicationsEventHandler Implements IOfficeApplication.WhitelistApplications

	''' <summary>
	''' Stores the session settings and loads the app script, then prepares the document registry
	''' through MOS. It does not start PowerPoint; CreateApplication, usually reached through
	''' CheckIfApplicationIsRunning, does that later.
	''' </summary>
	Public Sub New(
	  veltadorStorage As VELTADOR.Storage.IStorage,
	  testContainer As String,
	  formName As String,
	  testLanguage As String,
	  sessionId As String,
	  qaMode As Boolean,
	  isRestart As Boolean,
	  numStarts As Integer,
	  engineCallbackRoutine As EngineCallbackSub,
	  getApplicationHeightCallbackRoutine As GetApplicationHeightCallback,
	  readOnlyMode As Boolean,
	  examStartDate As DateTime,
	  useMOSPrinter As Boolean)

		_veltadorStorage = veltadorStorage
		_language = testLanguage
		_sessionId = sessionId
		_qaMode = qaMode
		_numStarts = numStarts
		_engineCallback = engineCallbackRoutine
		_getApplicationHeightCallback = getApplicationHeightCallbackRoutine
		_container = testContainer
		_formName = formName
		_isReadOnly = readOnlyMode
		_examStartDate = examStartDate
		' The result is only ever tested with String.IsNullOrEmpty, so an empty or Nothing result
		' simply skips the AfterAppLoads and BeforeAppUnloads hooks.
		_appScript = MOS.GetResourceString(_veltadorStorage, $"{_container}\_AppScripts.vbs", _language, Nothing)
		_unclosableDocuments = New List(Of String)

		' Only on a first start, the current user's PowerPoint Options subtree and Common Roaming
		' Identities subtree are deleted. A missing parent key makes OpenSubKey return Nothing and
		' is skipped, and passing False to DeleteSubKeyTree means a missing subkey does not throw.
		If Not isRestart Then
			Using registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\PowerPoint\", True)
				If registryKey IsNot Nothing Then registryKey.DeleteSubKeyTree("Options", False)
			End Using

			Using registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Roaming\", True)
				If registryKey IsNot Nothing Then registryKey.DeleteSubKeyTree("Identities", False)
			End Using
		End If

		MOS.SetupDocumentRegistry(veltadorStorage, testLanguage, sessionId, _mosPrinter, numStarts, testContainer, formName, "powerpnt.exe", _engineCallback, useMOSPrinter)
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

	''' <summary>
	''' The ContainsKey checks keep a repeated creation notice from throwing in Dictionary.Add and
	''' make removing an unknown handle a no-op.
	''' </summary>
	Private Sub WindowCreated(sender As Object, e As WindowHookEventArgs)
		If Not _openWindows.ContainsKey(e.Handle) Then
			_openWindows.Add(e.Handle, e)
		End If
	End Sub

	Private Sub WindowDestroyed(sender As Object, e As WindowHookEventArgs)
		If _openWindows.ContainsKey(e.Handle) Then
			_openWindows.Remove(e.Handle)
		End If
	End Sub

	''' <summary>
	''' Replacing the dictionary forgets windows seen in an earlier monitoring period before the
	''' handlers subscribe again.
	''' </summary>
	Private Sub MonitorWindowCreation()
		_openWindows = New Dictionary(Of IntPtr, WindowHookEventArgs)
		AddHandler WindowHookNet.Instance.WindowCreated, AddressOf WindowCreated
		AddHandler WindowHookNet.Instance.WindowDestroyed, AddressOf WindowDestroyed
	End Sub

	''' <summary>
	''' Unsubscribing and shutting down the hook swallow their own errors, so teardown goes on even
	''' when the hook was never started or is already gone.
	''' </summary>
	Private Sub StopMonitoringWindowCreation()
		Try
			RemoveHandler WindowHookNet.Instance.WindowDestroyed, AddressOf WindowDestroyed
			RemoveHandler WindowHookNet.Instance.WindowCreated, AddressOf WindowCreated
		Catch
		End Try

		Try
			WindowHookNet.ShutdownInstance()
		Catch
		End Try
	End Sub

	Public ReadOnly Property OfficeApplicationType As MOS.OfficeApplicationIndicator Implements IOfficeApplication.OfficeApplicationType
		Get
			Return MOS.OfficeApplicationIndicator.PowerPoint
		End Get
	End Property

	''' <summary>
	''' Moves the main window to the primary monitor's top-left corner at full monitor width. For
	''' example, on a 1920 by 1080 screen with newHeight 700 it covers 0,0 to 1920,700. The height
	''' is remembered for reapplying after documents are reopened.
	''' </summary>
	Public Sub ChangeApplicationHeight(newHeight As Integer) Implements IOfficeApplication.ChangeApplicationHeight
		Dim primaryMonitorArea As Drawing.Rectangle = Screen.PrimaryScreen.Bounds

		WinAPI.MoveSizeWindow(
		  WinAPI.GetDesktopWindow(), _powerPointWindow, primaryMonitorArea.Left, primaryMonitorArea.Top,
		  primaryMonitorArea.Width, newHeight)
		_lastApplicationHeight = newHeight
	End Sub

	''' <summary>
	''' The engine callback turns the signed percentage into a pixel height. A negative value also
	''' makes this run a running check first. For example, -40 checks the application, asks the
	''' callback for the height for -40, and stores 40 as the percentage.
	''' </summary>
	Public Sub PositionApplication(Percentage As Decimal) Implements IOfficeApplication.PositionApplication
		Logging.LogDriver("Start Office-PositionApplication")

		If Percentage < 0 Then CheckIfApplicationIsRunning()

		' If the frame is not maximized, the document window is maximized through COM within 10
		' seconds. Failure is ignored because MoveSizeWindow below sizes the frame anyway.
		If WinAPI.GetWindowPlacementData(_powerPointWindow).showCmd <> WinAPI.ShowWindowCommands.Maximize Then
			Try
				MOS.RunActionWithTimeout(
				  Sub()
					  If _powerPointApplication IsNot Nothing AndAlso _powerPointApplication.ActiveWindow IsNot Nothing Then _powerPointApplication.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
				  End Sub, 10000)
				_appWindowPercentage = 0
				_appWindowPercentage = 0
			Catch
			End Try
		End If

		Dim primaryMonitorArea As Drawing.Rectangle = Screen.PrimaryScreen.Bounds
		Dim newHeight As Integer = _getApplicationHeightCallback.Invoke(Percentage)

		WinAPI.MoveSizeWindow(
		  WinAPI.GetDesktopWindow(), _powerPointWindow, primaryMonitorArea.Left, primaryMonitorArea.Top,
		  primaryMonitorArea.Width, newHeight)
		_lastApplicationHeight = newHeight
		_appWindowPercentage = Math.Abs(Percentage)
		Logging.LogDriver("End Office-PositionApplication")
	End Sub

	Public ReadOnly Property OfficeWindow As IntPtr Implements IOfficeApplication.OfficeWindow
		Get
			Return _powerPointWindow
		End Get
	End Property

	''' <summary>
	''' In read-only mode with a live application, this returns a new list with the stored windows
	''' plus every child of the main window whose class is mdiClass. Otherwise it returns the stored
	''' list itself, so a caller that modifies it changes the field.
	''' </summary>
	Public ReadOnly Property NetUIWindow As List(Of IntPtr) Implements IOfficeApplication.NetUIWindow
		Get
			If IsReadOnly AndAlso _powerPointApplication IsNot Nothing Then
				Dim returnSet As New List(Of IntPtr)(_powerPointNetUIWindow)

				returnSet.AddRange(WinAPI.FindAllChildrenWithClass(_powerPointWindow, "mdiClass", True))
				Return returnSet
			Else
				Return _powerPointNetUIWindow
			End If
		End Get
	End Property

	''' <summary>
	''' This reflects only the field. A PowerPoint process that has died still reads True until
	''' CheckIfApplicationIsRunning or a shutdown clears the reference.
	''' </summary>
	Public ReadOnly Property IsApplicationOpen As Boolean Implements IOfficeApplication.IsApplicationOpen
		Get
			Return _powerPointApplication IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' When _resetDocuments is set and dialogs are cleared, Terminate runs with IsReset set, then
	''' CloseOpenDocuments closes everything and shuts PowerPoint down. If dialogs cannot be
	''' cleared, PowerPoint is shut down without running Terminate. Without a reset, the user's
	''' document, picture and video files are also deleted and window monitoring stops. Every path
	''' then runs PostUnload, PreLoad, SetupDocuments, Initialize and TerminateScripting in that
	''' order.
	''' </summary>
	Public Sub ResetApplication(
	  _scoringScript As String,
	  _defaultContainer As String,
	  _documentXmlString As String,
	  _appWindowPercentage As Decimal,
	  _variables As Dictionary(Of String, String),
	  _resetDocuments As Boolean) Implements IOfficeApplication.ResetApplication

		If _resetDocuments Then
			If DestroyOfficeDialogs() Then
				Logging.LogDriver("Start Office-CheckIfApplicationIsRunning")
				CheckIfApplicationIsRunning()
				Logging.LogDriver("End Office-CheckIfApplicationIsRunning")

				InitializeTerminateScript = _scoringScript

				Logging.LogDriver("Start Office-InitializeScripting")
				InitializeScripting(_variables)
				Logging.LogDriver("End Office-InitializeScripting")

				' IsReset is set only on the interface created just above and only on this path,
				' before Terminate runs.
				_scriptInterface.IsReset = True
				Logging.LogDriver("Start Office-RunTerminateScript")
				RunTerminateScript(_defaultContainer)
				Logging.LogDriver("End Office-RunTerminateScript")

				ClearFileMonitors()
				Logging.LogDriver("Start Office-CloseOpenDocuments")
				CloseOpenDocuments()
				Logging.LogDriver("End Office-CloseOpenDocuments")
			Else
				InitializeTerminateScript = _scoringScript
				InitializeScripting(_variables)
				ClearFileMonitors()
				Logging.LogDriver("Start Office-ShutdownPowerPoint")
				ShutdownPowerPoint()
				Logging.LogDriver("End Office-ShutdownPowerPoint")

			End If
		Else
			InitializeTerminateScript = _scoringScript

			Logging.LogDriver("Start Office-InitializeScripting")
			InitializeScripting(_variables)
			Logging.LogDriver("End Office-InitializeScripting")

			ClearFileMonitors()
			Logging.LogDriver("Start Office-ShutdownPowerPoint")
			ShutdownPowerPoint()
			Logging.LogDriver("End Office-ShutdownPowerPoint")

			RemoveOfficeFiles()

			StopMonitoringWindowCreation()
		End If

		Logging.LogDriver("Start Office-RunPostUnloadScript")
		RunPostUnloadScript(_defaultContainer)
		Logging.LogDriver("End Office-RunPostUnloadScript")

		Logging.LogDriver("Start Office-RunPreLoadScript")
		RunPreLoadScript(_defaultContainer)
		Logging.LogDriver("End Office-RunPreLoadScript")

		' _resetDocuments becomes ignoreExistingDocuments, so a reset rebuilds every document from
		' storage instead of unpacking the session's saved project zip.
		Logging.LogDriver("Start Office-SetupDocuments")
		Dim documentXml As Xml.XmlDocument = New Xml.XmlDocument
		' LoadXml throws on malformed text, and by this point PowerPoint has already been shut
		' down or its documents closed.
		documentXml.LoadXml(_documentXmlString)
		SetupDocuments(documentXml, _resetDocuments)
		Logging.LogDriver("End Office-SetupDocuments")

		Logging.LogDriver("Start Office-RunInitializeScript")
		RunInitializeScript(_defaultContainer)
		Logging.LogDriver("End Office-RunInitializeScript")

		Logging.LogDriver("Start Office-TerminateScripting")
		' TerminateScripting copies the changed variables and drops the interface, so it has to
		' follow the last script call.
		TerminateScripting()
		Logging.LogDriver("End Office-TerminateScripting")

		' Only the non-reset path raises the recovery level to 3 and shows the recovered dialog
		' through the engine callback.
		If Not _resetDocuments Then
			MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
			MOS.ShowOfficeRecoveredDialog(_engineCallback)
		End If

	End Sub

	''' <summary>
	''' Does nothing when an instance already exists. Creation is retried every 100 ms, and once 10
	''' seconds have passed since the first attempt the exception from the current attempt
	''' propagates. The new instance has macros forced off, is shown in normal state, and its main
	''' window is then located and hidden until SetupDocuments maximizes it.
	''' </summary>
	Public Sub CreateApplication() Implements IOfficeApplication.CreateApplication
		If _powerPointApplication Is Nothing Then
			Try
				If Not _whitelistedApplication Then
					RaiseEvent WhitelistApplications(MOS.GetResourceString(_veltadorStorage, "OfficeConfig/PowerPoint2016Whitelist", _language, "POWERPNT.EXE"))
				End If

				Dim createdApplication As Boolean = False
				Dim creationAttemptStartTime As DateTime = DateTime.UtcNow

				Do
					Try
						' Uses the version-specific ProgID PowerPoint.Application.16 through
						' late-bound CreateObject.
						_powerPointApplication = CreateObject("PowerPoint.Application.16")
						createdApplication = True
					Catch ex As System.Exception
						If (DateTime.UtcNow - creationAttemptStartTime).TotalSeconds >= 10 Then
							Throw
						End If
						Threading.Thread.Sleep(100)
					End Try
				Loop Until createdApplication

				_powerPointApplication.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
				_powerPointApplication.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowNormal
				_powerPointApplication.Visible = Microsoft.Office.Core.MsoTriState.msoTrue

				' Versions are recorded only after the first successful creation, not after each
				' restart.
				If Not _versionRecorded Then
					MOS.RecordVersions("powerpnt.exe", _container, _formName, _veltadorStorage)
					_versionRecorded = True
				End If
				' Takes the first process named POWERPNT. An empty result throws
				' IndexOutOfRangeException, which the surrounding Catch rethrows.
				Dim powerpointProcess As Process = Process.GetProcessesByName("POWERPNT")(0)
				_powerPointWindow = powerpointProcess.MainWindowHandle
				_powerPointProcessId = powerpointProcess.Id
				WinAPI.SetForegroundWindow(_powerPointWindow)
				_powerPointNetUIWindow = MOS.FindNetUI(_powerPointWindow)
				' The main window is appended to the NetUI list, so NetUIWindow always includes
				' it.
				_powerPointNetUIWindow.Add(_powerPointWindow)
				' The window stays hidden until SetupDocuments shows and maximizes it.
				WinAPI.ShowWindow(_powerPointWindow, WinAPI.ShowWindowCommands.Hide)

				_powerPointApplication.CommandBars.DisableAskAQuestionDropdown = True

				' An interface created before this instance existed receives the new COM object
				' here. Otherwise it would keep the old or Nothing reference until RunScript sets
				' it again.
				If _scriptInterface IsNot Nothing Then
					_scriptInterface.OfficeApplication = _powerPointApplication
				End If

			Catch ex As Exception
				Throw
			End Try
		End If
	End Sub

	''' <summary>
	''' Refreshes the main window handle from the stored process id once PowerPoint is visible. The
	''' old handle is kept when the process has no main window yet or no longer exists, and every
	''' error is swallowed.
	''' </summary>
	Private Sub CheckWindowHandle()
		Try
			Try
				Dim powerpointProcess As Process = Process.GetProcessById(_powerPointProcessId)

				If powerpointProcess.MainWindowHandle <> IntPtr.Zero Then _powerPointWindow = powerpointProcess.MainWindowHandle
			Catch
			End Try
		Catch
		End Try

	End Sub

	''' <summary>
	''' There are two sources. Unless ignoreExistingDocuments is set, the session's project zip is
	''' unpacked onto the subst drive and the files found there are opened. Otherwise, or when
	''' unpacking fails, templates and documents are written from storage or from saved copies,
	''' opened, and packaged into a fresh zip. Outside read-only mode a file watcher starts
	''' afterwards, the last height is reapplied and window monitoring begins.
	''' </summary>
	Public Sub SetupDocuments(
	  itemXml As Xml.XmlDocument,
	  Optional ignoreExistingDocuments As Boolean = False) Implements IOfficeApplication.SetupDocuments

		_forcedResetMessage = String.Empty

		' DetectOfficeDialogs branches on this level, so writable sessions go through dialog
		' detection while read-only sessions start at level 3.
		If Not _isReadOnly Then
			MOS.RecoveryLevel = MOS.RecoveryLevels.DetectingDialogs
		Else
			MOS.RecoveryLevel = MOS.RecoveryLevels.Level3
		End If

		Dim documentDirectory As String = MOS._myDocumentsDirectory

		' preventDocumentSetup keeps CheckIfApplicationIsRunning from calling back into
		' SetupDocuments, while restart is still allowed, so a missing PowerPoint is created here.
		CheckIfApplicationIsRunning(False, True)

		' Shows and maximizes the frame that CreateApplication left hidden.
		WinAPI.ShowWindow(_powerPointWindow, WinAPI.ShowWindowCommands.Maximize)

		MOS.TryUntilSuccess(
		  Sub()
			  _powerPointApplication.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
		  End Sub, 10000)

		CheckWindowHandle()

		_itemXml = itemXml
		_projectName = VELTADOR.Storage.VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Project", "")
		' Missing Options and Overrides attributes default to 0, but a non-numeric value makes
		' Convert.ToInt64 throw.
		_testOptions = Convert.ToInt64(VELTADOR.Storage.VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Options", "0"))
		_testOverrides = Convert.ToInt64(VELTADOR.Storage.VELTADORUtility.GetAttributeValue(_itemXml.DocumentElement, "Overrides", "0"))
		' Built by plain concatenation: ResultsLocation R:\ with session S1 and project P2 gives
		' R:\S1-P2.zip. ResultsLocation therefore has to end with its own separator.
		_projectFile = _veltadorStorage.ResultsLocation & _sessionId & "-" & _projectName & ".zip"

		' AndAlso short-circuits, so the project zip is unpacked only when existing documents are
		' not ignored. A False result from unpacking falls through to the rebuild branch.
		If Not ignoreExistingDocuments AndAlso
		   MOS.UnpackageProjectFiles(_projectFile, _projectName, $"{MOS._substDrive}:{IO.Path.DirectorySeparatorChar}") Then
			Dim documentNodeList As Xml.XmlNodeList = itemXml.DocumentElement.SelectNodes("document")

			For Each documentElement As Xml.XmlElement In documentNodeList
				Dim documentUrid As String = documentElement.GetAttribute("urid")
				Dim documentFilename As String = documentElement.GetAttribute("filename")
				' A filename starting with urid: names a string resource. The text after the
				' five-character prefix, for example Doc1 from urid:Doc1, is looked up, with an
				' empty default.
				If documentFilename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
					documentFilename = MOS.GetResourceString(_veltadorStorage, documentFilename.Substring(5), _language, "")
				End If
				Dim resourceType As String = "Document"
				Dim unsecuredCaching As Boolean

				' Called for its effect on ResourceType. The returned data is discarded because
				' the file already came from the unpacked zip.
				_veltadorStorage.GetResourceData(documentUrid, _language, unsecuredCaching)

				If _veltadorStorage.ResourceType = BRIDATOR.Data.TypeInfo.EnumResourceTypes.rtStringResource Then
					MOS.GetDocumentFilenameAndType(documentFilename, resourceType)
					resourceType = "Text"
				Else
					MOS.GetDocumentFilenameAndType(documentFilename, resourceType)
				End If
				' The show attribute must parse as a Boolean such as True or False. CBool throws
				' on anything else, including the empty string a missing attribute yields.
				Dim show As Boolean = CBool(documentElement.GetAttribute("show"))

				' Only shown documents that exist after unpacking are opened; the other files stay
				' on disk untouched.
				If show AndAlso IO.File.Exists(documentFilename) Then

					' Added the following two lines to allow the test taker to open the powerpoint in
					' reading view if the test taker closes the powerpoint.
					Dim viewType As Microsoft.Office.Interop.PowerPoint.PpViewType = -1
					' -1 marks a missing ViewType attribute, which OpenPowerPointDocument maps to
					' normal view. Because the attribute is read from the root element, one view
					' type applies to every document of the item.
					Dim viewTypeAttribute As Xml.XmlAttribute = itemXml.DocumentElement.GetAttributeNode("ViewType")

					If viewTypeAttribute IsNot Nothing Then
						viewType = Convert.ToInt32(viewTypeAttribute.InnerText)
					End If

					OpenPowerPointDocument(documentFilename, viewType, True, True, _sessionId)

				End If

			Next
		Else
			Dim templateNodeList As Xml.XmlNodeList = itemXml.DocumentElement.SelectNodes("template")

			For Each templateElement As Xml.XmlElement In templateNodeList
				Dim templateUrid As String = templateElement.GetAttribute("urid")
				Dim templateName As String = templateElement.GetAttribute("filename")
				If templateName.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
					templateName = MOS.GetResourceString(_veltadorStorage, templateName.Substring(5), _language, "")
				End If
				' The template is written into the documents directory under its bare name. Its
				' saved copy is ResultsLocation combined with session-dash-file name: for example,
				' session S1 and Theme.potx look for S1-Theme.potx.
				templateName = IO.Path.Combine(documentDirectory, templateName)
				Dim unsecuredCaching As Boolean
				Dim templateSavedFilename As String = IO.Path.Combine(_veltadorStorage.ResultsLocation, _sessionId & "-" & IO.Path.GetFileName(templateName))
				Dim templateData As Byte() = Nothing

				' A fresh template comes from storage when existing documents are ignored or no
				' saved copy exists. Otherwise the saved copy is read and decrypted.
				If ignoreExistingDocuments OrElse Not IO.File.Exists(templateSavedFilename) Then
					templateData = _veltadorStorage.GetMedia(templateUrid, _language, unsecuredCaching)
					Logging.LogDriver($"Start Creating Template - {templateName}")
					IO.File.WriteAllBytes(templateName, templateData)
					Logging.LogDriver($"End Creating Template - {templateName}")
				Else
					Try
						templateData = MOS.ReadFileToByteArray(templateSavedFilename)
						templateData = BRIDATOR.Data.Encryption.Decrypt(templateData, "AES256", rs_priv)
					Catch eX As Exception
						' A saved copy that cannot be read or decrypted sets the forced-reset
						' message and stops processing further templates. The document loop below
						' still runs.
						_forcedResetMessage = MOS.GetResourceString(_veltadorStorage, "OfficeConfig/CorruptFileMessage", _language, "Due to a critical system error, we are unable to recover your exam documents for the current project. Any progress on this project has been lost. Click ‘OK’ to restart your this project from the beginning.")
						Exit For
					End Try

					Logging.LogDriver($"Start Creating Saved Template - {templateName}")
					IO.File.WriteAllBytes(templateName, templateData)
					Logging.LogDriver($"End Creating Saved Template - {templateName}")
				End If
			Next

			Dim documentNodeList As Xml.XmlNodeList = itemXml.DocumentElement.SelectNodes("document")

			For Each documentElement As Xml.XmlElement In documentNodeList
				Dim documentUrid As String = documentElement.GetAttribute("urid")
				Dim documentFilename As String = documentElement.GetAttribute("filename")
				If documentFilename.StartsWith("urid:", StringComparison.OrdinalIgnoreCase) Then
					documentFilename = MOS.GetResourceString(_veltadorStorage, documentFilename.Substring(5), _language, "")
				End If
				Dim documentFilenameOnStorage As String = IO.Path.Combine(_veltadorStorage.ResultsLocation, _sessionId & "-" & documentFilename)
				Dim documentData As Byte() = Nothing
				Dim resourceType As String = "Document"
				Dim unsecuredCaching As Boolean

				' Unlike the unpack branch, the returned data is kept here and written to disk.
				documentData = _veltadorStorage.GetResourceData(documentUrid, _language, unsecuredCaching)

				If _veltadorStorage.ResourceType = BRIDATOR.Data.TypeInfo.EnumResourceTypes.rtStringResource Then
					MOS.GetDocumentFilenameAndType(documentFilename, resourceType)
					resourceType = "Text"
					Logging.LogDriver($"Start Creating {resourceType} - {documentFilename}")
					' String resources are decoded as UTF-16 and written as UTF-8 text, and other
					' resources are written as raw bytes. A Nothing result writes nothing, and the
					' document is then not opened.
					If documentData IsNot Nothing Then System.IO.File.WriteAllText(documentFilename, System.Text.Encoding.Unicode.GetString(documentData), System.Text.Encoding.UTF8)
					Logging.LogDriver($"End Creating {resourceType} - {documentFilename}")
				Else
					MOS.GetDocumentFilenameAndType(documentFilename, resourceType)
					Logging.LogDriver($"Start Creating {resourceType} - {documentFilename}")
					If documentData IsNot Nothing Then IO.File.WriteAllBytes(documentFilename, documentData)
					Logging.LogDriver($"End Creating {resourceType} - {documentFilename}")
				End If

				' A document is opened only when its data arrived and its show attribute is true;
				' the show attribute is parsed only when data arrived.
				If documentData IsNot Nothing AndAlso CBool(documentElement.GetAttribute("show")) Then

					Dim viewType As Microsoft.Office.Interop.PowerPoint.PpViewType = -1
					Dim viewTypeAttribute As Xml.XmlAttribute = itemXml.DocumentElement.GetAttributeNode("ViewType")

					If viewTypeAttribute IsNot Nothing Then
						viewType = Convert.ToInt32(viewTypeAttribute.InnerText)
					End If

					OpenPowerPointDocument(documentFilename, viewType, True, True, _sessionId)
				End If

			Next

			' Any old zip is deleted, with errors ignored, and the subst drive is packaged again.
			' The next SetupDocuments without ignore therefore unpacks these freshly written
			' files.
			If Not IsReadOnly Then
				If IO.File.Exists(_projectFile) Then
					Try
						IO.File.Delete(_projectFile)
					Catch
					End Try
				End If

				MOS.PackageProjectFiles(_projectFile, $"{MOS._substDrive}:{IO.Path.DirectorySeparatorChar}", Nothing)
			End If
		End If

		If Not IsReadOnly Then
			' Watches the whole subst drive, subfolders included, for name, size and write
			' changes. Every event goes to the MOS handlers together with the project zip path and
			' the unclosable list.
			_fileMonitor = New System.IO.FileSystemWatcher() With {
				.Path = $"{MOS._substDrive}:",
				.Filter = "*.*",
				.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite,
				.IncludeSubdirectories = True
			}

			AddHandler _fileMonitor.Changed, AddressOf OnChanged
			AddHandler _fileMonitor.Created, AddressOf OnChanged
			AddHandler _fileMonitor.Deleted, AddressOf OnChanged
			AddHandler _fileMonitor.Renamed, AddressOf OnRenamed
			_fileMonitor.EnableRaisingEvents = True
		End If

		' Reapplies the last stored height after the Maximize above; zero means no height was ever
		' set.
		If _lastApplicationHeight <> 0 Then
			ChangeApplicationHeight(_lastApplicationHeight)
		End If

		' Starts recording windows for dialog detection. The dictionary is replaced, so windows
		' created before this point are not tracked.
		MonitorWindowCreation()

	End Sub

	''' <summary>
	''' AfterAppLoads runs at most once per instance, before the first PreLoad. The flag is set
	''' before the call, so a script that throws is not run again.
	''' </summary>
	Public Sub RunPreLoadScript(defaultContainer As String) Implements IOfficeApplication.RunPreLoadScript
		If Not String.IsNullOrEmpty(_appScript) AndAlso Not _ranAfterAppLoads Then
			_ranAfterAppLoads = True
			Logging.LogDriver("Start Office-AfterAppLoads")
			RunScript(_appScript, "AfterAppLoads", defaultContainer)
			Logging.LogDriver("End Office-AfterAppLoads")
		End If
		' Nothing happens when the script text does not contain PreLoad; see the gate in
		' RunScript.
		RunScript(InitializeTerminateScript, "PreLoad", defaultContainer)
	End Sub

	Public Sub RunPostUnloadScript(defaultContainer As String) Implements IOfficeApplication.RunPostUnloadScript
		RunScript(InitializeTerminateScript, "PostUnload", defaultContainer)
	End Sub

	Public Sub RunInitializeScript(defaultContainer As String) Implements IOfficeApplication.RunInitializeScript
		RunScript(InitializeTerminateScript, "Initialize", defaultContainer)
	End Sub

	''' <summary>
	''' Terminate errors are logged and swallowed, while the other Run*Script methods let their
	''' exceptions propagate.
	''' </summary>
	Public Sub RunTerminateScript(defaultContainer As String) Implements IOfficeApplication.RunTerminateScript
		Try
			RunScript(InitializeTerminateScript, "Terminate", defaultContainer)
		Catch ex As Exception
			Logging.LogError(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' RunScript calls ResetScore before a Score function runs, so the points string covers only
	''' this run. If the script text never mentions Score, the string is whatever the interface
	''' already held.
	''' </summary>
	Public Function RunScoreScript(scoringScript As String, defaultContainer As String) As String Implements IOfficeApplication.RunScoreScript
		RunScript(scoringScript, "Score", defaultContainer)
		Return _scriptInterface.GetPointsString()
	End Function

	''' <summary>
	''' Builds a new interface from the session state on each call, discarding any earlier one. It
	''' uses the options and overrides read by the last SetupDocuments and the application reference
	''' current at this moment.
	''' </summary>
	Public Sub InitializeScripting(variables As Dictionary(Of String, String)) Implements IOfficeApplication.InitializeScripting
		_scriptInterface = New PowerPointScriptInterface(_veltadorStorage, _sessionId, _container, _formName, _language, variables, _mosPrinter, _numStarts, _testOptions, _testOverrides, _examStartDate)
		_scriptInterface.VirtualPath = MOS._myDocumentsDirectory
		_scriptInterface.IsReadOnly = IsReadOnly
		_scriptInterface.OfficeApplication = _powerPointApplication
		_scriptInterface._engineCallback = _engineCallback
	End Sub

	''' <summary>
	''' Returns the dictionary captured by the last TerminateScripting, or the initial empty one
	''' before any.
	''' </summary>
	Public ReadOnly Property ChangedVariables As Dictionary(Of String, String) Implements IOfficeApplication.ChangedVariables
		Get
			Return _changedVariables
		End Get
	End Property

	''' <summary>
	''' With no preceding InitializeScripting the interface is Nothing and this throws
	''' NullReferenceException.
	''' </summary>
	Public Sub TerminateScripting() Implements IOfficeApplication.TerminateScripting
		_changedVariables = _scriptInterface.ChangedVariables
		_scriptInterface = Nothing
	End Sub

	''' <summary>
	''' The gate is a case-insensitive substring search over the whole script text. For example,
	''' Score is found in Function Score() but also inside a longer name like ScoreTotal. A new
	''' VBScript engine is created for each run, with the interface exposed as the global
	''' ScriptVariables.
	''' </summary>
	Public Sub RunScript(scoringScript As String, functionToCall As String, defaultContainer As String) Implements IOfficeApplication.RunScript
		If scoringScript.IndexOf(functionToCall, StringComparison.OrdinalIgnoreCase) >= 0 Then
			Logging.webLogType = functionToCall
			' The entire engine run is limited to 10 seconds. A False result from
			' RunActionWithTimeout becomes an exception naming the function.
			If Not MOS.RunActionWithTimeout(
			  Sub()
				  If functionToCall.Equals("Score", StringComparison.OrdinalIgnoreCase) Then
					  _scriptInterface.ResetScore()
				  End If

				  _scriptInterface.DefaultContainer = defaultContainer
				  _scriptInterface.OfficeApplication = _powerPointApplication

				  Dim scriptEngine As ITS.Scripting.ScriptEngine = Nothing

				  Try
					  scriptEngine = New ITS.Scripting.ScriptEngine("vbscript")
					  scriptEngine.SetGlobalItem("ScriptVariables", _scriptInterface)
					  scriptEngine.Parse(scoringScript).CallMethod(functionToCall)
				  Catch ex As ITS.Scripting.ScriptException
					  Dim errorMessageBuilder As New Text.StringBuilder

					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append("Script Error")
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Function: ")
					  errorMessageBuilder.Append(functionToCall)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Number: ")
					  errorMessageBuilder.Append(ex.Number)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Source: ")
					  errorMessageBuilder.Append(ex.Source)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Description: ")
					  errorMessageBuilder.Append(ex.Description)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Line: ")
					  errorMessageBuilder.Append(ex.Line)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Column: ")
					  errorMessageBuilder.Append(ex.Column)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))
					  errorMessageBuilder.Append(Chr(9))
					  errorMessageBuilder.Append("Text: ")
					  errorMessageBuilder.Append(ex.Text)
					  errorMessageBuilder.Append(Chr(13) & Chr(10))

					  Throw New Exception(errorMessageBuilder.ToString, ex)
				  Catch ex As Exception
					  Throw
				  Finally
					  ' The engine is disposed on every path, including after a script error.
					  If scriptEngine IsNot Nothing Then
						  scriptEngine.Dispose()
						  scriptEngine = Nothing
					  End If
				  End Try
			  End Sub, 10000) Then
				Throw New Exception($"Call to Microsoft PowerPoint script function {functionToCall} timed out.")
			End If

			' Reached only on success; when an exception propagates, webLogType keeps the function
			' name.
			Logging.webLogType = ""

		End If
	End Sub

	''' <summary>
	''' Presentations.Open receives the read-only flag, Untitled set to false and WithWindow set to
	''' true, so the file opens under its own name in a window. The window is then maximized, the
	''' view set, the presentation marked saved and its name recorded in the unclosable list.
	''' </summary>
	Private Sub OpenPowerPointDocument(
	  strDocumentFilename As String,
	  viewType As Microsoft.Office.Interop.PowerPoint.PpViewType,
	  blnShow As Boolean,
	  blnIsExamDoc As Boolean,
	  sessionId As String)

		Logging.LogDriver($"Start OpenDocument - {strDocumentFilename}")


		'Open the document.
		Dim powerpointDocument As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
		Dim documentPath As String = strDocumentFilename
		Dim viewReadOnly As Microsoft.Office.Core.MsoTriState = MsoTriState.msoFalse

		Logging.LogDriver($"Start Opening Presentation - {documentPath}")

		If Me.IsReadOnly Then
			viewReadOnly = MsoTriState.msoTrue
		End If

		' The open is retried until it succeeds or MOS._comOpeningTimeout passes. Unlike the steps
		' after it, it is not wrapped in Try, so a failure to open propagates to the caller.
		MOS.TryUntilSuccess(
		  Sub()
			  powerpointDocument = _powerPointApplication.Presentations.Open(
				  documentPath,
				  viewReadOnly,
				  MsoTriState.msoFalse,
				  MsoTriState.msoTrue)
		  End Sub, MOS._comOpeningTimeout)

		Logging.LogDriver($"End Opening Presentation - {documentPath}")

		' Maximizing, setting the view and marking the presentation saved are each retried for up
		' to 10 seconds, and their failures are ignored.
		Try
			MOS.TryUntilSuccess(
			  Sub()
				  _powerPointApplication.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			  End Sub, 10000)
		Catch
		End Try

		Try
			MOS.TryUntilSuccess(
			  Sub()
				  If viewType <> -1 Then
					  _powerPointApplication.ActiveWindow.ViewType = viewType
				  Else
					  _powerPointApplication.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal
				  End If
			  End Sub, 10000)
		Catch
		End Try

		Try
			MOS.TryUntilSuccess(
			  Sub()
				  ' Marking it saved means SaveDocuments, which saves only presentations whose
				  ' Saved is not true, skips it until it is edited.
				  powerpointDocument.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
			  End Sub, 10000)
		Catch
		End Try

		' With blnShow False the presentation is closed right after opening, with closing allowed
		' around it. Both calls in this class pass True.
		If Not blnShow Then
			_allowClosingExamDocs = True
			Try
				MOS.TryUntilSuccess(
				  Sub()
					  powerpointDocument.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
					  powerpointDocument.Close()
				  End Sub, 10000)
			Finally
				_allowClosingExamDocs = False
			End Try
		End If

		Dim powerpointDocumentName As String = String.Empty

		Logging.LogDriver($"Start Storing Presentation Name - {documentPath}")
		MOS.TryUntilSuccess(
		  Sub()
			  powerpointDocumentName = powerpointDocument.Name
		  End Sub, 10000)

		Logging.LogDriver($"End Storing Presentation Name - {documentPath}")

		' Only the presentation name goes into the list, matching how PresentationBeforeClose
		' compares names.
		If Not String.IsNullOrEmpty(powerpointDocumentName) Then
			_unclosableDocuments.Add(powerpointDocumentName)
		End If

		' Releases this process's reference to the presentation object; the presentation itself
		' stays open in PowerPoint.
		If Runtime.InteropServices.Marshal.IsComObject(powerpointDocument) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(powerpointDocument)
		powerpointDocument = Nothing
		Logging.LogDriver($"End OpenDocument - {strDocumentFilename}")

	End Sub

	''' <summary>
	''' Both watcher handlers forward to shared MOS logic with the project zip path, the current
	''' unclosable list and the engine callback.
	''' </summary>
	Private Sub OnRenamed(ByVal source As Object, ByVal e As System.IO.RenamedEventArgs)
		MOS.OnRenamed(_projectFile, _unclosableDocuments, _engineCallback, e)
	End Sub

	Private Sub OnChanged(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
		MOS.OnChanged(_projectFile, _unclosableDocuments, _engineCallback, e)
	End Sub

	''' <summary>
	''' Read at the time of each operation, so the value current then decides open mode, saving,
	''' packaging and watcher creation.
	''' </summary>
	Public Property IsReadOnly As Boolean Implements IOfficeApplication.IsReadOnly
		Get
			Return _isReadOnly
		End Get
		Set(value As Boolean)
			_isReadOnly = value
		End Set
	End Property

	''' <summary>
	''' Turns off watcher events before dropping the reference. It also empties the unclosable list,
	''' so earlier exam documents can close freely until OpenPowerPointDocument records them again.
	''' </summary>
	Private Sub ClearFileMonitors()
		If _fileMonitor IsNot Nothing Then
			_fileMonitor.EnableRaisingEvents = False
			_fileMonitor = Nothing
		End If
		_unclosableDocuments = New List(Of String)
	End Sub

	''' <summary>
	''' The process is ended through MOS using the stored id first. Then the COM reference is
	''' released, with errors ignored, and the field set to Nothing, which
	''' CheckIfApplicationIsRunning and CreateApplication treat as needing a new instance.
	''' </summary>
	Private Sub ClearApplicationFromMemory()
		MOS.ClearApplicationFromMemory(_powerPointProcessId, "POWERPNT.EXE")
		Try
			Runtime.InteropServices.Marshal.FinalReleaseComObject(_powerPointApplication)
		Catch
		End Try
		_powerPointApplication = Nothing
		GC.Collect()
	End Sub

	Public Sub CheckIfApplicationIsRunning(
	  Optional preventRestart As Boolean = False,
	  Optional preventDocumentSetup As Boolean = False) Implements IOfficeApplication.CheckIfApplicationIsRunning

		If Not _ignoreCheckIfApplicationRunning Then
			Dim count As Integer = 0

			' A Static local keeps its value across calls on this instance and blocks reentry.
			' Nested calls from SetupDocuments and PositionApplication below therefore return at
			' once. Every exit path sets it back to False.
			Static checkIfApplicationRunning As Boolean = False

			If Not checkIfApplicationRunning Then
				checkIfApplicationRunning = True

				Try
					If _powerPointApplication IsNot Nothing Then
						Dim restart As Boolean = False
						Dim sw As New Stopwatch
						sw.Start()
						Do
							restart = False
							Try
								' Presentations.Count is read on a pool thread. If the read does
								' not finish within 10 seconds PowerPoint is treated as hung, and
								' count keeps its value of zero.
								If Not Threading.Tasks.Task.Run(Sub() count = _powerPointApplication.Presentations.Count).Wait(10000) Then
									restart = True
								End If
							Catch comException As Runtime.InteropServices.COMException
								' The first error code is treated as transient: sleep and probe
								' again. The code marked RPC server unavailable clears the dead
								' instance and stops probing. Any other COM error resets the
								' reentry flag and propagates.
								Select Case comException.ErrorCode
									Case -2147417846
										MOS.SafeSleep(1)
										Threading.Thread.Sleep(100)
										restart = True
									Case -2147023174
										' The RPC server is not available.
										Logging.LogError("PowerPoint was not running.")
										Logging.LogDriver("Start ClearApplicationFromMemory")
										ClearApplicationFromMemory()
										Logging.LogDriver("End ClearApplicationFromMemory")
										Exit Do
									Case Else
										checkIfApplicationRunning = False
										Throw comException
								End Select
							Catch ex As Exception
								' An exception with this HResult is handled like the unavailable
								' server; any other exception resets the flag and propagates.
								Select Case ex.HResult
									Case -2146233088
										Logging.LogError("PowerPoint was not running.")
										Logging.LogDriver("Start ClearApplicationFromMemory")
										ClearApplicationFromMemory()
										Logging.LogDriver("End ClearApplicationFromMemory")
										Exit Do
									Case Else
										checkIfApplicationRunning = False
										Throw ex
								End Select
							End Try
						Loop While restart AndAlso sw.ElapsedMilliseconds < 5000
						sw.Stop()
						' With preventRestart a hung instance is left alone. Otherwise it is
						' ended, leaving the field Nothing so a new instance is created below.
						If restart AndAlso Not preventRestart Then
							Logging.LogError("PowerPoint was too busy to respond.")
							Logging.LogDriver("Start ClearApplicationFromMemory")
							ClearApplicationFromMemory()
							Logging.LogDriver("End ClearApplicationFromMemory")
						End If

						' A live instance that became invisible is shown again.
						MOS.TryUntilSuccess(
						  Sub()
							  If _powerPointApplication IsNot Nothing AndAlso _powerPointApplication.Visible <> Microsoft.Office.Core.MsoTriState.msoTrue Then
								  _powerPointApplication.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
							  End If
						  End Sub, 10000)
					End If

					' Once the application is gone, whether never started, ended above or found
					' dead, window monitoring stops. Unless restart is prevented, a new instance
					' is then created.
					If _powerPointApplication Is Nothing Then
						StopMonitoringWindowCreation()

						If Not preventRestart Then
							Logging.LogDriver("Start Office-CreateApplication")
							CreateApplication()
							Logging.LogDriver("End Office-CreateApplication")
						End If
					End If

					' Below block is used to setup Documents if PowerPoint was closed
					If Not preventRestart AndAlso Not preventDocumentSetup AndAlso
					   _powerPointApplication IsNot Nothing AndAlso
					   count = 0 AndAlso
					   _fileMonitor IsNot Nothing Then
						' Documents are rebuilt only when the probe saw zero presentations, which
						' includes a fresh restart, and a file watcher shows an earlier writable
						' setup. The stored item XML is reused with ignore False, so the saved
						' project zip is unpacked when present. Afterwards the stored height is
						' reapplied, or the stored percentage used when no height was set.
						ClearFileMonitors()
						Logging.LogDriver("Start Office-SetupDocuments")
						Dim itemXML As Xml.XmlDocument = _itemXml
						SetupDocuments(itemXML, False)
						Logging.LogDriver("End Office-SetupDocuments")
						If _lastApplicationHeight <> 0 Then
							ChangeApplicationHeight(_lastApplicationHeight)
						Else
							PositionApplication(_appWindowPercentage)
						End If
					End If
				Catch ex As Exception
					checkIfApplicationRunning = False
					Throw ex
				End Try
				checkIfApplicationRunning = False
			End If
		End If
	End Sub

	''' <summary>
	''' Pauses the file watcher and checks the application without restarting it. It then sends
	''' Escape to the main window, saves each presentation not marked saved, and repackages the
	''' project zip in writable mode. The watcher is re-enabled in Finally on every path, and an
	''' error returns False unless the recovery level is Force.
	''' </summary>
	Public Function SaveDocuments() As Boolean Implements IOfficeApplication.SaveDocuments
		Try
			If _fileMonitor IsNot Nothing Then
				_fileMonitor.EnableRaisingEvents = False
			End If
			CheckIfApplicationIsRunning(True)

			If _powerPointApplication IsNot Nothing Then
				Dim count As Integer = -1
				Dim document As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

				Try
					' The Escape key-down is posted and the key-up sent, within 10 seconds; any
					' failure is ignored.
					WinAPI.PostMessage(_powerPointWindow, WinAPI.WM_KEYDOWN, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&H401B0001))
					MOS.RunActionWithTimeout(
					  Sub()
						  WinAPI.SendMessage(_powerPointWindow, WinAPI.WM_KEYUP, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&HC01B0001))
					  End Sub, 10000)
				Catch
				End Try

				MOS.TryUntilSuccess(
				  Sub()
					  count = _powerPointApplication.Presentations.Count
				  End Sub, 10000)

				If count > 0 Then
					' The Presentations collection is 1-based, so indices run from 1 to count.
					For documentIndex As Integer = 1 To count
						Dim shouldBeSaved As Boolean = False
						MOS.TryUntilSuccess(
						  Sub()
							  document = _powerPointApplication.Presentations(documentIndex)
						  End Sub, 10000)

						MOS.TryUntilSuccess(
						  Sub()
							  ' In read-only mode nothing is saved; each presentation is only
							  ' marked saved.
							  shouldBeSaved = Not Me.IsReadOnly AndAlso document.Saved <> Microsoft.Office.Core.MsoTriState.msoTrue
						  End Sub, 10000)

						If shouldBeSaved Then
							MOS.TryUntilSuccess(
							  Sub()
								  ' Alerts are turned off only around Save, so PowerPoint shows no
								  ' prompt during the COM call.
								  _powerPointApplication.DisplayAlerts = False
								  document.Save()
								  _powerPointApplication.DisplayAlerts = True
							  End Sub, 10000)
						Else
							Try
								MOS.TryUntilSuccess(
								  Sub()
									  document.Saved = True
								  End Sub, 10000)
							Catch
							End Try
						End If
						If Runtime.InteropServices.Marshal.IsComObject(document) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(document)
						document = Nothing
					Next
				End If

				If Not IsReadOnly Then
					MOS.PackageProjectFiles(_projectFile, $"{MOS._substDrive}:{IO.Path.DirectorySeparatorChar}", Nothing)
				End If
			End If

		Catch ex As Exception
			Logging.LogError(ex.Message)
			MOS.ShowOfficeRecoveryDialog(_engineCallback)

			' At the Force recovery level the method reports True even after an error.
			If MOS.RecoveryLevel <> MOS.RecoveryLevels.Force Then
				Return False
			End If
		Finally
			If _fileMonitor IsNot Nothing Then
				_fileMonitor.EnableRaisingEvents = True
			End If
		End Try

		Return True

	End Function

	''' <summary>
	''' Runs a running check that cannot restart PowerPoint, so nothing happens when no instance
	''' exists. Otherwise every presentation is marked saved and closed with closing allowed. Then
	''' PowerPoint is shut down, the user's document, picture and video files are deleted, the
	''' Roaming Identities subtree is removed and window monitoring stops.
	''' </summary>
	Public Sub CloseOpenDocuments() Implements IOfficeApplication.CloseOpenDocuments
		CheckIfApplicationIsRunning(True)

		If _powerPointApplication IsNot Nothing Then

			_allowClosingExamDocs = True

			Try
				WinAPI.PostMessage(_powerPointWindow, WinAPI.WM_KEYDOWN, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&H401B0001))
				MOS.RunActionWithTimeout(
				  Sub()
					  WinAPI.SendMessage(_powerPointWindow, WinAPI.WM_KEYUP, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&HC01B0001))
				  End Sub, 10000)
			Catch
			End Try

			Dim document As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

			' In writable mode the watcher stops before anything closes, and its unclosable list
			' is emptied with it.
			If Not IsReadOnly Then
				ClearFileMonitors()
			End If

			Try
				Dim count As Integer = -1

				MOS.TryUntilSuccess(
				  Sub()
					  count = _powerPointApplication.Presentations.Count
				  End Sub, 10000)

				If count > 0 Then
					' Closes from the highest index down: with 3 presentations it closes 3, then
					' 2, then 1, so closing one never shifts the index of the next.
					While count > 0
						MOS.TryUntilSuccess(
						  Sub()
							  document = _powerPointApplication.Presentations(count)
						  End Sub, 10000)

						Try
							MOS.TryUntilSuccess(
							  Sub()
								  document.Saved = True
							  End Sub, 10000)
						Catch
						End Try

						Try
							MOS.TryUntilSuccess(
							  Sub()
								  document.Close()
							  End Sub, 10000)
						Catch
						End Try
						If Runtime.InteropServices.Marshal.IsComObject(document) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(document)
						document = Nothing
						count -= 1
					End While
				End If
			Catch ex As Exception
				Logging.LogError(ex.Message)
			End Try

			ShutdownPowerPoint()

			RemoveOfficeFiles()

			Using registryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Roaming\", True)
				If registryKey IsNot Nothing Then
					registryKey.DeleteSubKeyTree("Identities", False)
				End If
			End Using

			_allowClosingExamDocs = False
			StopMonitoringWindowCreation()
		End If
	End Sub

	''' <summary>
	''' Quit is asked for only when a Count probe answers within 10 seconds, so a hung instance is
	''' not sent a Quit. In either case ClearApplicationFromMemory ends the process and drops the
	''' reference.
	''' </summary>
	Private Sub ShutdownPowerPoint(Optional quitTimeout As Integer = 10000)
		If _powerPointApplication IsNot Nothing Then
			Try
				If MOS.RunActionWithTimeout(
				  Sub()
					  Dim count As Integer = _powerPointApplication.Presentations.Count
				  End Sub, 10000) Then
					MOS.TryUntilSuccess(
					  Sub()
						  _powerPointApplication.Quit()
					  End Sub, quitTimeout)
				End If
			Catch
			End Try

			ClearApplicationFromMemory()
		End If
	End Sub

	''' <summary>
	''' Deletes every file, not folder, under the Documents, Pictures and Video directories,
	''' recursively. Files that cannot be deleted are skipped, but a missing directory makes
	''' GetFiles throw.
	''' </summary>
	Private Sub RemoveOfficeFiles()
		Logging.LogDriver("Start RemoveOfficeFiles")
		Dim files As String() = IO.Directory.GetFiles(MOS._myDocumentsDirectory, "*.*", IO.SearchOption.AllDirectories)

		For count As Integer = 0 To files.Length - 1
			Dim file As String = files(count)

			Try
				IO.File.Delete(file)
			Catch ex As Exception
			End Try
		Next

		files = IO.Directory.GetFiles(MOS._myPicturesDirectory, "*.*", IO.SearchOption.AllDirectories)

		For count As Integer = 0 To files.Length - 1
			Dim file As String = files(count)

			Try
				IO.File.Delete(file)
			Catch ex As Exception
			End Try
		Next

		files = IO.Directory.GetFiles(MOS._myVideoDirectory, "*.*", IO.SearchOption.AllDirectories)

		For Each file As String In files
			Try
				IO.File.Delete(file)
			Catch ex As Exception
			End Try
		Next
		Logging.LogDriver("End RemoveOfficeFiles")
	End Sub

	''' <summary>The name the engine closes this application by.</summary>
	Public Sub ClosePowerPoint()
		CloseApplication()
	End Sub

	''' <summary>
	''' Each step swallows its own errors, so the later steps still run. BeforeAppUnloads runs at
	''' most once, on a fresh interface with no variables and the constructor's container. The
	''' registry is restored and the printer reference dropped only once.
	''' </summary>
	Public Sub CloseApplication() Implements IOfficeApplication.CloseApplication
		StopMonitoringWindowCreation()

		Try
			CloseOpenDocuments()
		Catch
		End Try

		If Not String.IsNullOrEmpty(_appScript) AndAlso Not _ranBeforeAppUnloads Then
			_ranBeforeAppUnloads = True
			Try
				Logging.LogDriver("Start Office-InitializeScripting")
				InitializeScripting(New Dictionary(Of String, String))
				Logging.LogDriver("End Office-InitializeScripting")
				Logging.LogDriver("Start Office-BeforeAppUnloads")
				Me.RunScript(_appScript, "BeforeAppUnloads", _container)
				Logging.LogDriver("End Office-BeforeAppUnloads")
				Logging.LogDriver("Start Office-TerminateScripting")
				TerminateScripting()
				Logging.LogDriver("End Office-TerminateScripting")
			Catch
			End Try
		End If

		Try
			ShutdownPowerPoint()
		Catch
		End Try

		If Not _registryRestored Then
			Try
				MOS.RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
			Catch
			End Try

			_mosPrinter = Nothing
			_registryRestored = True
		End If
	End Sub

	''' <summary>
	''' Returns True when a dialog was reported and the recovery dialog shown. At level 0, if MOS
	''' finds no dialog, visible NUIDialogs and slide shows are closed, Escape is sent and detection
	''' runs again. At other levels the dialogs are destroyed, and the recovery dialog appears if
	''' that fails. At Force a detection returns False and PowerPoint is shut down instead.
	''' </summary>
	Public Function DetectOfficeDialogs() As Boolean Implements IOfficeApplication.DetectOfficeDialogs
		Dim functionReturnValue As Boolean = False

		If MOS.RecoveryLevel = 0 Then
			If Not MOS.DetectOfficeDialogs(_openWindows, _powerPointWindow, _powerPointProcessId) Then
				CheckIfApplicationIsRunning(True)

				If _powerPointApplication IsNot Nothing AndAlso WinAPI.IsWindow(_powerPointWindow) Then
					' A visible NUIDialog first receives Escape. If it is still visible after a
					' pause, this thread's input is attached to the dialog's thread, so
					' SetForegroundWindow and the synthesized Escape reach it, and then detached.
					Dim nUIDialog As IntPtr = WinAPI.FindChildWindow(WinAPI.GetDesktopWindow(), "NUIDialog", "")

					If Not nUIDialog.Equals(IntPtr.Zero) AndAlso WinAPI.IsWindowVisible(nUIDialog) Then
						Try
							WinAPI.PostMessage(nUIDialog, WinAPI.WM_KEYDOWN, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&H401B0001))
							MOS.RunActionWithTimeout(
							  Sub()
								  WinAPI.SendMessage(nUIDialog, WinAPI.WM_KEYUP, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&HC01B0001))
							  End Sub, 10000)
						Catch
						End Try

						MOS.SafeSleep(1)

						If WinAPI.IsWindowVisible(nUIDialog) Then
							MOS.RunActionWithTimeout(
							  Sub()
								  Dim processId As Long = 0
								  Dim currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
								  Dim windowThreadId As Integer = WinAPI.GetWindowThreadProcessId(nUIDialog, processId)

								  WinAPI.AttachThreadInput(CUInt(currentThreadId), CUInt(windowThreadId), True)
								  WinAPI.SetForegroundWindow(nUIDialog)
								  WinAPI.SendKeysA(WinAPI.Keys.Escape, True)
								  WinAPI.SendKeysA(WinAPI.Keys.Escape, False)
								  WinAPI.AttachThreadInput(CUInt(currentThreadId), CUInt(windowThreadId), False)
							  End Sub, 10000)

							MOS.SafeSleep(1)
						End If
					End If

					If WinAPI.IsWindow(_powerPointWindow) Then
						Try
							Dim count As Integer = 0

							MOS.RunActionWithTimeout(
							  Sub()
								  count = _powerPointApplication.SlideShowWindows.Count
							  End Sub, 10000)

							' Slide show windows are exited from the highest index down, for
							' example 2 then 1, so the shrinking collection skips none.
							Dim loopCounter As Integer = count

							While loopCounter > 0
								MOS.RunActionWithTimeout(
								  Sub()
									  _powerPointApplication.SlideShowWindows(loopCounter).View.Exit()
								  End Sub, 10000)
								loopCounter -= 1
							End While
						Catch
						End Try

						Try
							WinAPI.PostMessage(_powerPointWindow, WinAPI.WM_KEYDOWN, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&H401B0001))
							MOS.RunActionWithTimeout(
							  Sub()
								  WinAPI.SendMessage(_powerPointWindow, WinAPI.WM_KEYUP, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&HC01B0001))
							  End Sub, 10000)
						Catch
						End Try
					End If

					' Only a dialog still present after this cleanup is reported.
					If MOS.DetectOfficeDialogs(_openWindows, _powerPointWindow, _powerPointProcessId) Then
						MOS.ShowOfficeRecoveryDialog(_engineCallback)
						functionReturnValue = True
					End If
				End If
			Else
				MOS.ShowOfficeRecoveryDialog(_engineCallback)
				functionReturnValue = True
			End If
		Else
			If Not DestroyOfficeDialogs() Then
				MOS.ShowOfficeRecoveryDialog(_engineCallback)
				functionReturnValue = True
			End If
		End If

		' At Force a detection is not reported; PowerPoint is shut down, and the next running
		' check creates a new instance.
		If functionReturnValue AndAlso MOS.RecoveryLevel = MOS.RecoveryLevels.Force Then
			functionReturnValue = False
			ShutdownPowerPoint()
		End If

		Return functionReturnValue

	End Function

	''' <summary>
	''' Returns what MOS.DestroyOfficeDialogs reports, then performs the same NUIDialog, slide show
	''' and Escape cleanup as DetectOfficeDialogs. Any exception turns the result into False.
	''' ResetApplication uses the result to choose between the Terminate-and-close path and a plain
	''' shutdown.
	''' </summary>
	Public Function DestroyOfficeDialogs() As Boolean Implements IOfficeApplication.DestroyOfficeDialogs
		Dim functionReturnValue As Boolean = False

		Try
			functionReturnValue = MOS.DestroyOfficeDialogs(_openWindows, _powerPointWindow, Nothing, _veltadorStorage, _language, True)

			MOS.SafeSleep(1)

			CheckIfApplicationIsRunning(True)

			If _powerPointApplication IsNot Nothing AndAlso WinAPI.IsWindow(_powerPointWindow) Then
				Dim nUIDialog As IntPtr = WinAPI.FindChildWindow(WinAPI.GetDesktopWindow(), "NUIDialog", "")

				If Not nUIDialog.Equals(IntPtr.Zero) AndAlso WinAPI.IsWindowVisible(nUIDialog) Then
					Try
						WinAPI.PostMessage(nUIDialog, WinAPI.WM_KEYDOWN, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&H401B0001))
						MOS.RunActionWithTimeout(
						  Sub()
							  WinAPI.SendMessage(nUIDialog, WinAPI.WM_KEYUP, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&HC01B0001))
						  End Sub, 10000)
					Catch
					End Try

					MOS.SafeSleep(1)

					If WinAPI.IsWindowVisible(nUIDialog) Then
						MOS.RunActionWithTimeout(
						  Sub()
							  Dim processId As Long = 0
							  Dim currentThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
							  Dim windowThreadId As Integer = WinAPI.GetWindowThreadProcessId(nUIDialog, processId)

							  WinAPI.AttachThreadInput(CUInt(currentThreadId), CUInt(windowThreadId), True)
							  WinAPI.SetForegroundWindow(nUIDialog)
							  WinAPI.SendKeysA(WinAPI.Keys.Escape, True)
							  WinAPI.SendKeysA(WinAPI.Keys.Escape, False)
							  WinAPI.AttachThreadInput(CUInt(currentThreadId), CUInt(windowThreadId), False)
						  End Sub, 10000)

						MOS.SafeSleep(1)
					End If
				End If

				If WinAPI.IsWindow(_powerPointWindow) Then
					Try
						Dim count As Integer = 0

						MOS.RunActionWithTimeout(
						  Sub()
							  count = _powerPointApplication.SlideShowWindows.Count
						  End Sub, 10000)

						Dim loopCounter As Integer = count

						While loopCounter > 0
							MOS.RunActionWithTimeout(
							  Sub()
								  _powerPointApplication.SlideShowWindows(loopCounter).View.Exit()
							  End Sub, 10000)
							loopCounter -= 1
						End While
					Catch
					End Try

					Try
						WinAPI.PostMessage(_powerPointWindow, WinAPI.WM_KEYDOWN, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&H401B0001))
						MOS.RunActionWithTimeout(
						  Sub()
							  WinAPI.SendMessage(_powerPointWindow, WinAPI.WM_KEYUP, New IntPtr(WinAPI.Keys.Escape), New IntPtr(&HC01B0001))
						  End Sub, 10000)
					Catch
					End Try
				End If
			End If
		Catch ex As Exception
			functionReturnValue = False
		End Try

		Return functionReturnValue
	End Function

	''' <summary>
	''' Calls CloseApplication, and again if an instance still exists; the second call skips
	''' BeforeAppUnloads because its flag is already set. A remaining instance is then shut down,
	''' and the registry restored if CloseApplication did not manage it.
	''' </summary>
	Public Sub CleanupApplication() Implements IOfficeApplication.CleanupApplication
		CloseApplication()

		If _powerPointApplication IsNot Nothing Then
			Try
				CloseApplication()
			Catch
			End Try
		End If

		If _powerPointApplication IsNot Nothing Then
			Try
				ShutdownPowerPoint()
			Catch
			End Try
		End If

		If Not _registryRestored Then
			Try
				' MOS._totalSetupsCalled is set to 1 just before this restore, which
				' CloseApplication does not do.
				MOS._totalSetupsCalled = 1
				MOS.RestoreDocumentRegistry(_veltadorStorage, _language, _sessionId, _numStarts, _container, _formName)
				_mosPrinter = Nothing
				_registryRestored = True
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Any newly created presentation is closed at once, marked saved so no prompt appears. Closing
	''' is allowed around it and always disallowed afterwards, whatever the earlier value.
	''' </summary>
	Private Sub _powerPointApplication_AfterNewPresentation(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles _powerPointApplication.AfterNewPresentation
		Dim allowClosing As Boolean = _allowClosingExamDocs
		_allowClosingExamDocs = True
		Pres.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
		Pres.Close()
		_allowClosingExamDocs = False
	End Sub

	''' <summary>
	''' Cancels closing a recorded exam presentation, matched by name case-insensitively, unless
	''' closing is allowed. Presentations not in the list close normally.
	''' </summary>
	Private Sub _powerPointApplication_PresentationBeforeClose(Pres As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef Cancel As Boolean) Handles _powerPointApplication.PresentationBeforeClose
		If Not _allowClosingExamDocs Then
			If _unclosableDocuments IsNot Nothing Then
				If _unclosableDocuments.Contains(Pres.Name, StringComparer.OrdinalIgnoreCase) Then
					Cancel = True
				End If
			End If
		End If
	End Sub

End Class
