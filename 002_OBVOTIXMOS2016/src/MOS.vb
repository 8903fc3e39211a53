' Builds a redirected Windows profile around test sessions, undoes it afterwards, and supplies the
' helpers those sessions use. SetupDocumentRegistry substs a spare drive letter onto %TEMP%\MOS,
' points the shell folder registry values at folders on that drive, and imports policy .reg text
' through regedit. It keeps every original it overwrites with SaveSetting under "MOS", and
' RestoreDocumentRegistry reads those entries back and reverses each step. A shared counter lets
' nested setups share one environment, and only the last restore cleans up. DestroyOfficeDialogs
' and DetectOfficeDialogs walk the hooked window list for stray dialogs. The zip helpers mirror
' watched document changes into an encrypted project archive through a "~" temp copy, which
' UnpackageProjectFiles can recover from.
#Region "Imports directives"
Imports Microsoft.Win32
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Ionic.Zip
Imports VELTADOR.Storage
#End Region

''' <summary>
''' All members shown are Shared, so the fields below act as process-wide state shared by setup,
''' restore and the dialog helpers; nothing here locks them.
''' </summary>
Public Class MOS
#Region "Constants and Types, Public Variables"

    ''' <summary>
    ''' Prefix for resource names, which are built as "OfficeConfig/&lt;item&gt;"; RecordVersions
    ''' also logs the config file's timestamp under this name.
    ''' </summary>
    Public Const OfficeConfigConainer As String = "OfficeConfig"

    ''' <summary>
    ''' Hook that DestroyOfficeDialogs invokes when a whole pass over the windows acted on nothing,
    ''' before it checks one last time for remaining dialogs.
    ''' </summary>
    Public Delegate Sub ApplicationSpecificDestroy()

    Public Enum OfficeApplicationIndicator
        None
        Access
        Excel
        Outlook
        PowerPoint
        Word
        MSProject
        FrontPage
    End Enum

    ''' <summary>
    ''' Escalation steps used by ShowOfficeRecoveryDialog: each call moves DetectingDialogs to
    ''' Level1, Level1 to Level2, Level2 to Level3, and anything later to Force, which then stays
    ''' put.
    ''' </summary>
    Public Enum RecoveryLevels
        DetectingDialogs
        Level1
        Level2
        Level3
        Force
        ' Names the callers use: None (no recovery yet) in Excel; Restart (dialogs force a
        ' restart) and NoRestart (nothing saved or scored) in the engine.
        None = DetectingDialogs
        NoRestart = Level3
        Restart = Force
    End Enum

    ''' <summary>
    ''' Current escalation step, shared by all callers; in the shown code only
    ''' ShowOfficeRecoveryDialog changes it, and nothing here resets it.
    ''' </summary>
    Public Shared RecoveryLevel As RecoveryLevels = RecoveryLevels.DetectingDialogs
#End Region

#Region "Constants and Dim's, Timeout values"
    ''' <summary>
    ''' Redirected folder paths on the subst drive. SetupDocumentRegistry fills them, or
    ''' ForceRegistryRestore fills them from the live registry after a crash;
    ''' RestoreDocumentRegistry uses them to find the desktop.ini files and the drive letter to
    ''' unsubst.
    ''' </summary>
    Friend Shared _myDocumentsDirectory As String
    Friend Shared _myPicturesDirectory As String
    Friend Shared _myVideoDirectory As String
    Friend Shared _my3DObjectsDirectory As String
    ''' <summary>
    ''' Raw Personal value read back from User Shell Folders; Normal.dot is renamed to and from
    ''' Normal.its inside this folder.
    ''' </summary>
    Friend Shared _wordTemplateDirectory As String
    ''' <summary>
    ''' Expanded AppData user shell folder with "\Microsoft" appended, built during setup.
    ''' </summary>
    Friend Shared _microsoftAppPath As String
    ''' <summary>
    ''' Drive letter alone, without a colon, e.g. "Q"; restore uses it to spot saved originals that
    ''' themselves point at the subst drive.
    ''' </summary>
    Friend Shared _substDrive As String

    ''' <summary>
    ''' Originals of the Shell Folders values that setup overwrote, mirrored in SaveSetting("MOS",
    ''' "Shell Folders", ...). An empty value means nothing was overwritten, and restore then leaves
    ''' that registry value alone.
    ''' </summary>
    Friend Shared _oldMyDocumentsDirectory As String
    Friend Shared _oldMyPicturesDirectory As String
    Friend Shared _oldMyVideoDirectory As String
    ''' <summary>
    ''' The Common ones are HKLM values; setup points them at the same per-user redirected folders.
    ''' </summary>
    Friend Shared _oldCommonDocumentsDirectory As String
    Friend Shared _oldCommonPicturesDirectory As String
    Friend Shared _oldCommonVideoDirectory As String

    ''' <summary>
    ''' Originals of the User Shell Folders values, which are REG_EXPAND_SZ.
    ''' _oldUser3DObjectsDirectory may hold "DELETE", which tells restore to remove the value
    ''' because none existed before setup.
    ''' </summary>
    Friend Shared _oldUserMyDocumentsDirectory As String
    Friend Shared _oldUserMyPicturesDirectory As String
    Friend Shared _oldUserMyVideoDirectory As String
    Friend Shared _oldUser3DObjectsDirectory As String
    Friend Shared _oldUserCommonDocumentsDirectory As String
    Friend Shared _oldUserCommonPicturesDirectory As String
    Friend Shared _oldUserCommonVideoDirectory As String

    ''' <summary>
    ''' Either .reg text that puts the captured registry values back, or "~" when the config lists
    ''' none; it is persisted under "MOS\Registry\Restore" so it survives a crash.
    ''' </summary>
    Friend Shared _registryRestoreString As String

    ''' <summary>
    ''' Milliseconds; RunRegedit waits this long for regedit to exit.
    ''' </summary>
    Friend Const _comOpeningTimeout As Integer = 30000
    ''' <summary>
    ''' Both of these are 10 seconds.
    ''' </summary>
    Friend Const _comLongTimeout As Integer = 10000
    Friend Const _comShortTimeout As Integer = 10000

    ''' <summary>
    ''' Encrypted form of the zip password; every project zip helper passes it through
    ''' BRIDATOR.Data.EncryptionHelper.DecryptWithALP before setting ZipFile.Password.
    ''' </summary>
    Private Const _zipLock As String = "ENCRYPTED_ZIP_PASSWORD_PLACEHOLDER"

    ''' <summary>
    ''' Cache for IsTerminalServicesEnabled: the first call runs the OS check and sets both fields,
    ''' and later calls return the stored answer.
    ''' </summary>
    Private Shared _checkedTerminalServices As Boolean = False
    Private Shared _isTerminalServicesEnabled As Boolean = False

    ''' <summary>
    ''' Reference count of environment setups. SetupDocumentRegistry does the work only when it is 0
    ''' and adds 1 after success; RestoreDocumentRegistry subtracts 1 and cleans up only on reaching
    ''' 0, so three setups need three restores.
    ''' </summary>
    Friend Shared _totalSetupsCalled As Integer = 0

#End Region

#Region "COM helper subs and functions"
    ''' <summary>
    ''' Engine hook that TryUntilSuccess uses once to hide the transition screen; TryUntilSuccess
    ''' sets it to Nothing after that call, so a later exhausted budget rethrows instead.
    ''' </summary>
    Public Shared EngineCallback As EngineCallbackSub = Nothing

    ''' <summary>
    ''' Wait does not cancel the action. On timeout the action keeps running on the thread pool
    ''' and False is returned. An exception from the action comes out of Wait wrapped in an
    ''' AggregateException and is rethrown unwrapped. CInt throws OverflowException for timeouts above Integer.MaxValue
    ''' milliseconds.
    ''' </summary>
    Public Shared Function RunActionWithTimeout(action As Action, timeoutInMilliseconds As Long) As Boolean
        ' The filter admits only a single inner exception; an AggregateException holding several
        ' passes through unchanged.
        Try
            ' Task.Run queues the action on the thread pool, and Wait returns False once the time
            ' has passed; a value of -1 waits without limit.
            Return Task.Run(action).Wait(CInt(timeoutInMilliseconds))
        Catch ex As AggregateException When ex.InnerExceptions.Count = 1
            ' The action's own exception, so that callers can tell COM errors apart.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            ' Not reached, because the dispatch above always throws.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Retries the action while it fails with selected COM error codes, giving each attempt only
    ''' what is left of the overall budget. Example with a 10000 ms budget: an attempt fails with
    ''' code 1004 after 3000 ms, the loop sleeps 500 ms, and the next attempt gets about 6500 ms.
    ''' The loop is left once an attempt succeeds while some budget is still left.
    ''' </summary>
    Public Shared Sub TryUntilSuccess(ByVal action As Action, ByVal timeoutInMilliseconds As Long)
        Dim success As Boolean = False
        ' Measures the whole retry session rather than a single attempt; it is restarted only in
        ' the one-shot callback branch below.
        Dim elapsedWatch As Stopwatch = Stopwatch.StartNew
        Dim currentTimeout As Long = timeoutInMilliseconds
        Do
            Try
                ' The first attempt gets the full budget; later attempts get currentTimeout as
                ' recomputed at the bottom of the loop.
                success = RunActionWithTimeout(action, currentTimeout)

                If success = False Then
                    ' A timeout becomes a plain Exception, which the COMException handler below
                    ' does not catch, so a timed-out attempt ends the method rather than being
                    ' retried.
                    Throw New Exception("Timed out")
                End If
            Catch ex As COMException
                ' Once the budget is spent (counting the 500 ms pause below, after which no
                ' time would be left for another try), the first time through hides the transition
                ' screen through EngineCallback. It then clears the callback so this happens
                ' only once and restarts the stopwatch for one more full budget. Without a
                ' callback, the COM error is rethrown.
                If elapsedWatch.ElapsedMilliseconds + 500 >= timeoutInMilliseconds Then
                    If EngineCallback IsNot Nothing Then
                        EngineCallback.Invoke(New Object() {"HideTransitionScreen"})
                        EngineCallback = Nothing
                        elapsedWatch = Stopwatch.StartNew
                    Else
                        Throw ex
                    End If
                End If


                ' ErrorCode is an HRESULT; masking with 65535 keeps its low 16 bits, so &H800A03EC
                ' becomes &H3EC, which is 1004 and is in the retried list.
                Dim exceptionCode As Integer = ex.ErrorCode And 65535
                ' Listed codes fall through to the pause and another attempt; any other code is
                ' rethrown at once, however much time remains.
                Select Case exceptionCode
                    Case 1
                    Case 266
                    Case 1004
                    Case 50290
                    Case Else
                        Throw ex
                End Select
                ' Pause before the next attempt; this is the 500 ms that the budget check above
                ' allows for.
                Thread.Sleep(500)
                success = False
            End Try
            '=== Set our currentTimeout to the difference between the stopwatch
            '=== and our timeoutInMilliseconds
            currentTimeout = timeoutInMilliseconds - elapsedWatch.ElapsedMilliseconds
        Loop While success = False OrElse currentTimeout <= 0
    End Sub

#End Region

#Region "Record Application Versions in Log"
    ''' <summary>
    ''' Writes one log line per component version: the installed application's product version,
    ''' found through its App Paths registration, and the last-write times of the test container,
    ''' OfficeConfig and OfficeUI files. When the test's Group points at other containers for its
    ''' test master or user interface, their times are logged as well. Each lookup fails on its own
    ''' into "Error Retrieving" or silence, so one missing file does not stop the others.
    ''' </summary>
    Friend Shared Sub RecordVersions(ByVal officeApplicationFilename As String, ByVal container As String, ByVal formName As String, ByVal veltadorStorage As VELTADOR.Storage.Storage)
        Try
            Dim context As IStorage = veltadorStorage

            '=== Obtain the physical file location for the field editor item
            Dim sourceFilename As String = context.GetResourceLocation(container)
            ' These three lookups sit only in the outer Try, so a failure here ends the whole
            ' method through the LogError handler.
            Dim configFilename As String = context.GetResourceLocation("OfficeConfig")
            Dim officeUIFilename As String = context.GetResourceLocation("OfficeUI")

            '=== Obtain the version information for the office application
            Try
                '=== Obtain the physical file location for the office application
                Dim applicationFilename As String
                ' CreateSubKey is used rather than OpenSubKey, so a missing App Paths key is
                ' created and its default value then reads as empty, which skips the version line.
                ' Any failure here, including missing rights to create under HKLM, is swallowed by
                ' the surrounding Try.
                Using officeKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey($"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\{officeApplicationFilename}\", RegistryKeyPermissionCheck.ReadSubTree)
                    ' The unnamed default value holds the full path of the executable.
                    applicationFilename = CStr(officeKey.GetValue("", ""))
                End Using

                If Not String.IsNullOrEmpty(applicationFilename) Then
                    '=== Obtain the file version information for the office application
                    Dim vInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(applicationFilename)
                    If Not vInfo Is Nothing Then
                        LogDriver($"Version: {officeApplicationFilename.ToUpperInvariant} - {vInfo.ProductVersion}")
                    End If
                End If
            Catch
            End Try

            '=== Obtain the file version information for the field editor item
            Dim fileDateString As String
            Try
                ' The "O" format gives an ISO 8601 round-trip stamp with fractional seconds and
                ' offset. A missing file does not throw here; File.GetLastWriteTime returns a
                ' fixed default time, so "Error Retrieving" appears only for errors such as a
                ' Nothing or malformed path.
                fileDateString = IO.File.GetLastWriteTime(sourceFilename).ToString("O")
            Catch
                fileDateString = "Error Retrieving"
            End Try
            LogDriver($"Version: {container} - {fileDateString}")

            '=== Obtain the file version information for the office config item
            Try
                fileDateString = IO.File.GetLastWriteTime(configFilename).ToString("O")
            Catch
                fileDateString = "Error Retrieving"
            End Try
            LogDriver($"Version: {OfficeConfigConainer} - {fileDateString}")

            '=== Obtain the file version information for the office ui item
            Try
                fileDateString = IO.File.GetLastWriteTime(officeUIFilename).ToString("O")
            Catch
                fileDateString = "Error Retrieving"
            End Try
            LogDriver($"Version: OfficeUI - {fileDateString}")

            '=== Obtain the test definition and extract the test master and office user interface
            Try
                ' GetTest returns the test definition XML; the XPath is relative to the document
                ' element, so the Group sits two levels below the root.
                Dim testDefinition As String = veltadorStorage.GetTest(container, formName)
                Dim testData As New XmlDocument
                ' LoadXml throws on malformed text, and the enclosing Try then drops both the test
                ' master and the user interface lines.
                testData.LoadXml(testDefinition)

                Dim testNode As XmlElement = DirectCast(testData.DocumentElement.SelectSingleNode("Test/Group"), XmlElement)
                If testNode IsNot Nothing Then
                    Dim testMaster As String = VELTADORUtility.GetPropertyValue(testNode, "TestMaster", "", False)
                    ' Only a TestMaster value of the form "URID:<reference>" is followed; other
                    ' values are ignored.
                    If Not String.IsNullOrEmpty(testMaster) AndAlso testMaster.StartsWith("URID:", StringComparison.OrdinalIgnoreCase) Then
                        Dim testMasterContainer As String = String.Empty
                        Dim testMasterDescriptor As String = String.Empty

                        '=== Obtain the field editor item information referenced by the test master item
                        Dim testMasterSourceFilename As String = String.Empty
                        ' Substring(5) removes exactly the "URID:" prefix that StartsWith has just
                        ' confirmed.
                        Dim tempString As String = testMaster.Substring(5)
                        VELTADORUtility.SplitURID(tempString, testMasterContainer, testMasterDescriptor, String.Empty)
                        ' A test master in the test's own container would repeat the line already
                        ' logged, so only a different container is reported.
                        If Not testMasterContainer.Equals(container, StringComparison.OrdinalIgnoreCase) Then
                            '=== Obtain version information of the field editor item referenced by the test master item
                            '=== The test master item is located in a different resource container id from the test item
                            Try
                                ' Resolves the other container through storage and logs its
                                ' last-write time.
                                testMasterSourceFilename = IO.File.GetLastWriteTime(context.GetResourceLocation(testMasterContainer)).ToString("O")
                            Catch
                                testMasterSourceFilename = "Error Retrieving"
                            End Try
                            LogDriver($"Version: TestMasterOverride ({testMasterContainer}) - {testMasterSourceFilename}")
                        End If
                    End If

                    '=== Obtain the office user interface item information referenced by the test item
                    Dim userInterface As String = VELTADORUtility.GetPropertyValue(testNode, "UserInterface", "", False)
                    ' Unlike TestMaster, UserInterface goes to SplitURID as it is, with no "URID:"
                    ' prefix removed.
                    If Not String.IsNullOrEmpty(userInterface) Then
                        Dim userInterfaceContainer As String = String.Empty
                        Dim userInterfaceDescriptor As String = String.Empty

                        Dim userInterfaceSourceFilename As String = String.Empty
                        VELTADORUtility.SplitURID(userInterface, userInterfaceContainer, userInterfaceDescriptor, String.Empty)
                        If Not userInterfaceContainer.Equals(container, StringComparison.OrdinalIgnoreCase) Then
                            Try
                                userInterfaceSourceFilename = IO.File.GetLastWriteTime(context.GetResourceLocation(userInterfaceContainer)).ToString("O")
                            Catch
                                userInterfaceSourceFilename = "Error Retrieving"
                            End Try
                            LogDriver($"Version: UserInterface ({userInterfaceContainer}) - {userInterfaceSourceFilename}")
                        End If
                    End If

                End If
            Catch
            End Try

        Catch ex As Exception
            ' Only errors raised outside the inner Try blocks, such as GetResourceLocation
            ' failing, arrive here.
            LogError(ex.Message)
        End Try
    End Sub


#End Region

#Region "MOS Application Control"

#Region "Support Special Characters"

    '''Restart explorer after document desktops are removed
    Private Shared Sub RestartExplorer()
        ' Kills every explorer process and makes sure one runs again afterwards. AutoRestartShell
        ' is set to 0 first, so Winlogon does not relaunch the shell while the rest are still
        ' being killed. The Finally puts the read value back, and explorer is then started by hand
        ' only if none came back by itself. RestoreDocumentRegistry calls this as its last step.
        Dim explorerFound As Boolean = False
        Dim autoRestartShell As UInteger = 1

        Try
            '=== Temporarily disable explorer restart until all explorer processes are killed
            Using winLogonKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                ' A missing value counts as 1, the enabled state; a stored 0 is left alone and
                ' never written back.
                autoRestartShell = CType(winLogonKey.GetValue("AutoRestartShell", 1), UInteger)
                If autoRestartShell <> 0 Then
                    ' Written as DWORD 0 before any process is killed.
                    winLogonKey.SetValue("AutoRestartShell", 0, RegistryValueKind.DWord)
                End If
            End Using

            '=== Kill and wait for all explorer processes to exit
            Dim currentProcessList As Diagnostics.Process() = Process.GetProcesses()
            ' Each kill waits up to 5 s for the process to exit; processes that have already gone
            ' or cannot be killed are skipped through the empty Catch.
            For Each p As Diagnostics.Process In currentProcessList
                Try
                    ' Process names carry no ".exe", and this comparison is case-sensitive.
                    If p.ProcessName.Equals("explorer") Then
                        p.Kill()
                        p.WaitForExit(5000)
                    End If
                Catch
                End Try
            Next

            '=== Check whether an explorer process is running again
            For Each p As Diagnostics.Process In Process.GetProcesses()
                ' A fresh snapshot checks whether an explorer process exists again.
                ' Process.GetProcesses lists every session on the machine, so an explorer in any
                ' session counts, and no second copy is started below.
                Try
                    If p.ProcessName.Equals("explorer") Then
                        explorerFound = True
                        Exit For
                    End If
                Catch
                End Try
            Next

        Finally
            ' AutoRestartShell is restored even when killing failed; errors while writing it are
            ' ignored.
            Try
                If autoRestartShell <> 0 Then
                    Using winLogonKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        winLogonKey.SetValue("AutoRestartShell", autoRestartShell, RegistryValueKind.DWord)
                    End Using
                End If
            Catch
            End Try
        End Try

        '=== If explorer isn't running start it
        If explorerFound = False Then
            Try
                ' A failure to start the shell is ignored.
                Process.Start("explorer.exe")
            Catch
            End Try

        End If

    End Sub

#End Region

#Region "Basic Security Elements"

    ''' <summary>
    ''' Terminal Services session of the current process, taken from Process.SessionId.
    ''' </summary>
    Public Shared Function GetWTSSessionId() As Integer
        Return System.Diagnostics.Process.GetCurrentProcess.SessionId
    End Function

    ''' <summary>
    ''' Any exception from the storage lookup yields defaultValue, so callers never see storage
    ''' errors from here.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal veltadorStorage As IStorage, ByVal resourceName As String, ByVal language As String, Optional defaultValue As String = "") As String
        Dim returnResource As String

        Try
            returnResource = veltadorStorage.GetString(resourceName, language)
        Catch
            returnResource = defaultValue
        End Try

        Return returnResource
    End Function

    ''' <summary>
    ''' Same fallback as GetResourceString, for binary media; the caching flag that GetMedia returns
    ''' is read into a local and dropped.
    ''' </summary>
    Public Shared Function GetResourceMedia(ByVal veltadorStorage As IStorage, ByVal resourceName As String, ByVal language As String, Optional defaultValue As Byte() = Nothing) As Byte()
        Dim returnResource As Byte()
        Dim unsecuredCaching As Boolean

        Try
            returnResource = veltadorStorage.GetMedia(resourceName, language, unsecuredCaching)
        Catch
            returnResource = defaultValue
        End Try

        Return returnResource
    End Function

    ''' <summary>
    ''' The result is cached in two shared fields, so changes to the machine after the first call
    ''' are not seen within the process.
    ''' </summary>
    Public Shared Function IsTerminalServicesEnabled() As Boolean
        If _checkedTerminalServices = False Then
            Dim osvi As New WinAPI.OsVersionInfoEx
            ' The structure size must be filled in before VerifyVersionInfo reads the structure.
            osvi.OSVersionInfoSize = CUInt(Marshal.SizeOf(osvi))
            osvi.SuiteMask = 16 '=== VER_SUITE_TERMINAL
            Dim dwlConditionMask As ULong = WinAPI.VerSetConditionMask(0, 64, 6) '=== VER_SUITENAME, VER_AND
            ' With the suite-name type bit (64) and VER_AND, the call returns True only when the
            ' running system's suite mask contains bit 16.
            _isTerminalServicesEnabled = WinAPI.VerifyVersionInfo(osvi, 64, dwlConditionMask)

            _checkedTerminalServices = True
        End If

        Return _isTerminalServicesEnabled
    End Function

    ''' <summary>
    ''' Returns True when the running Windows version is at least majorVersion.minorVersion with
    ''' servicePackMajor, comparing the three fields as one ordered version; for example, (6, 1, 0)
    ''' is True on 6.1 and on every later version.
    ''' </summary>
    Public Shared Function IsWindowsVersionOrGreater(ByVal majorVersion As UInteger, ByVal minorVersion As UInteger, ByVal servicePackMajor As UShort) As Boolean
        Dim osvi As New WinAPI.OsVersionInfoEx
        osvi.OSVersionInfoSize = CUInt(Marshal.SizeOf(osvi))
        osvi.MajorVersion = majorVersion
        osvi.MinorVersion = minorVersion
        osvi.ServicePackMajor = servicePackMajor

        '=== VER_MAJORVERSION = 2, VER_MINORVERSION = 1, VER_SERVICEPACKMAJOR = 32, VER_GREATER_EQUAL = 3
        Dim dwlConditionMask As ULong = 0
        ' Each VerSetConditionMask call adds one field's comparison to the mask; all three use
        ' greater-or-equal (3).
        dwlConditionMask = WinAPI.VerSetConditionMask(dwlConditionMask, 2, 3)
        dwlConditionMask = WinAPI.VerSetConditionMask(dwlConditionMask, 1, 3)
        dwlConditionMask = WinAPI.VerSetConditionMask(dwlConditionMask, 32, 3)

        ' 35 = 32 + 2 + 1, the service pack, major and minor type bits together, so all three
        ' conditions in the mask are checked.
        Dim typeMask As UInteger = 35
        Return WinAPI.VerifyVersionInfo(osvi, typeMask, dwlConditionMask)
    End Function

    ''' <summary>
    ''' True for any product type other than workstation: the check asks whether the product type
    ''' equals 1 and negates the answer, so servers and domain controllers both count.
    ''' </summary>
    Public Shared ReadOnly Property IsWindowsServer() As Boolean
        Get
            Dim osvi As New WinAPI.OsVersionInfoEx
            osvi.OSVersionInfoSize = CUInt(Marshal.SizeOf(osvi))
            osvi.ProductType = 1 '=== VER_NT_WORKSTATION

            Dim dwlConditionMask As ULong = WinAPI.VerSetConditionMask(0, 128, 1) '=== VER_PRODUCT_TYPE, VER_EQUAL

            Return Not WinAPI.VerifyVersionInfo(osvi, 128, dwlConditionMask)
        End Get
    End Property
#End Region

#Region "Execute APPSScript"

    ''' <summary>
    ''' Runs one named function of a VBScript text through ITS.Scripting.ScriptEngine, with a
    ''' ProfileScriptInterface exposed to it as the global "ScriptVariables". Nothing runs for a
    ''' Nothing script or one whose text lacks the function name; that check is a case-insensitive
    ''' substring test, so the name appearing only in a comment still starts the engine. A script
    ''' error comes back as an Exception with the ScriptException as its inner exception.
    ''' </summary>
    Private Shared Sub RunAppsScript(ByVal appsScript As String, ByVal scriptFunction As String, ByVal veltadorStorage As IStorage, ByVal testLanguage As String, ByVal sessionId As String, ByVal numStarts As Integer, ByVal testContainer As String, ByVal formName As String, ByVal engineCallback As EngineCallbackSub)
        If appsScript IsNot Nothing Then

            '=== If the script contains the scriptFunction run the script
            If appsScript.IndexOf(scriptFunction, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' A new interface object is built for each call; numStarts and engineCallback pass
                ' through to the script.
                Dim scriptInterface As New ProfileScriptInterface(veltadorStorage, sessionId, testContainer, formName, testLanguage, numStarts, engineCallback)
                Dim engine As ITS.Scripting.ScriptEngine = Nothing

                ' The script works relative to the redirected documents folder; a call before
                ' setup has filled _myDocumentsDirectory hands it Nothing here.
                scriptInterface.VirtualPath = _myDocumentsDirectory
                scriptInterface.DefaultContainer = testContainer

                Try
                    ' The engine is created only after the name check, so a script without the
                    ' function costs nothing.
                    engine = New ITS.Scripting.ScriptEngine("vbscript")
                    engine.SetGlobalItem("ScriptVariables", scriptInterface)

                    ' The function's return value is converted to text and then discarded; only
                    ' its effects through ScriptVariables remain.
                    Dim result As String = Convert.ToString(engine.Parse(appsScript).CallMethod(scriptFunction))

                Catch sx As ITS.Scripting.ScriptException
                    ' The message gathers every ScriptException field on its own tab-indented
                    ' line, under a "Script Error" heading.
                    Dim sb As New StringBuilder()
                    sb.Append(vbCrLf)
                    sb.Append("Script Error")
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Function: ")
                    sb.Append(scriptFunction)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Number: ")
                    sb.Append(sx.Number)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Source: ")
                    sb.Append(sx.Source)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Description: ")
                    sb.Append(sx.Description)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Line: ")
                    sb.Append(sx.Line)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Column: ")
                    sb.Append(sx.Column)
                    sb.Append(vbCrLf)
                    sb.Append(vbTab)
                    sb.Append("Text: ")
                    sb.Append(sx.Text)
                    sb.Append(vbCrLf)

                    Throw New Exception(sb.ToString, sx)
                Catch ex As Exception
                    Throw
                Finally
                    ' Dispose runs on success and on every error path, so the script engine never
                    ' outlives the call.
                    If engine IsNot Nothing Then
                        engine.Dispose()
                        engine = Nothing
                    End If
                End Try
                scriptInterface = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the script's BeforeAppsLoad function inside the "_AppScripts.vbs" logging scope;
    ''' SetupDocumentRegistry calls it as its last step.
    ''' </summary>
    Public Shared Sub RunBeforeAppsLoadScript(ByVal appsScript As String, ByVal veltadorStorage As IStorage, ByVal testLanguage As String, ByVal sessionId As String, ByVal numStarts As Integer, ByVal testContainer As String, ByVal formName As String, ByVal engineCallback As EngineCallbackSub)
        Logging.AddScope("_AppScripts.vbs")
        LogDriver("Start BeforeAppsLoad Script")
        RunAppsScript(appsScript, "BeforeAppsLoad", veltadorStorage, testLanguage, sessionId, numStarts, testContainer, formName, engineCallback)
        LogDriver("End BeforeAppsLoad Script")
        Logging.RemoveScope("_AppScripts.vbs")
    End Sub

    ''' <summary>
    ''' Counterpart of RunBeforeAppsLoadScript for the AfterAppsUnload function;
    ''' RestoreDocumentRegistry calls it first, before undoing any setting.
    ''' </summary>
    Public Shared Sub RunAfterAppsUnloadScript(ByVal appsScript As String, ByVal veltadorStorage As IStorage, ByVal testLanguage As String, ByVal sessionId As String, ByVal numStarts As Integer, ByVal testContainer As String, ByVal formName As String, ByVal engineCallback As EngineCallbackSub)
        Logging.AddScope("_AppScripts.vbs")
        LogDriver("Start AfterAppsUnload Script")

        RunAppsScript(appsScript, "AfterAppsUnload", veltadorStorage, testLanguage, sessionId, numStarts, testContainer, formName, engineCallback)
        LogDriver("End AfterAppsUnload Script")
        Logging.RemoveScope("_AppScripts.vbs")
    End Sub

#End Region

#Region "Registry settings for MOUS compliant environment"
    ''' <summary>
    ''' Imports .reg text without prompts by writing it to a unique temp file and running regedit on
    ''' it. Success means only that regedit exited within 30 s; its exit code is not checked. On a
    ''' timeout, the exception names regDescription and the temp file stays in place.
    ''' </summary>
    Friend Shared Sub RunRegedit(ByVal regFileData As String, ByVal regDescription As String)
        LogDriver($"Start RunRegedit for {regDescription}")
        '=== Write the registry settings to a temp file
        Dim tempRegFile As String = IO.Path.GetTempPath & Guid.NewGuid.ToString & ".reg"

        ' Encoding.Unicode writes UTF-16 with a byte-order mark.
        File.WriteAllText(tempRegFile, regFileData, System.Text.Encoding.Unicode)

        '=== Execute the regedit to load our settings
        Dim regeditProcess As New Process
        ' /S suppresses regedit's confirmation prompts; the path is quoted so a temp folder with
        ' spaces still works.
        Dim regeditProcessStartInfo As New ProcessStartInfo With {.FileName = "regedit", .Arguments = "/S """ & tempRegFile & """"}
        regeditProcess.StartInfo = regeditProcessStartInfo
        regeditProcess.Start()
        ' Waits up to _comOpeningTimeout, 30000 ms.
        If regeditProcess.WaitForExit(_comOpeningTimeout) = False Then
            Throw New Exception($"An error occurred while registering the {regDescription}.")
        Else
            Try
                ' The temp file is removed only after regedit exits in time; a failed delete is
                ' ignored.
                File.Delete(tempRegFile)
            Catch
            End Try
        End If
        LogDriver($"End RunRegedit for {regDescription}")
    End Sub

    ''' <summary>
    ''' Builds the policy .reg text from OfficeConfig resources and imports it through RunRegedit.
    ''' On a restart (numRestarts &gt; 0), RestartPolicies is tried first and Policies is the
    ''' fallback. A script resource can append more lines, and two fixed hex byte sequences in the
    ''' text are replaced by the hex forms of the documents and pictures paths.
    ''' </summary>
    Public Shared Sub UpdateRegistryPoliciesForMOUS(ByVal veltadorStorage As IStorage, ByVal language As String, ByVal numRestarts As Integer, ByVal strMyDocuments As String, ByVal strMyPictures As String, ByVal strMyVideo As String, ByVal strMy3DObjects As String, ByVal testContainer As String, ByVal applicationBuildVersion As Int16, ByVal scriptInterface As ProfileScriptInterface)
        LogDriver("Start UpdateRegistryPolicies")
        Dim registryFileData As String = String.Empty
        Dim tempHexString As String

        '=== Retrieve standard office registry settings to write
        If numRestarts > 0 Then
            ' SetupDocumentRegistry passes numStarts - 1, so the first start reads Policies and
            ' later starts read RestartPolicies.
            registryFileData = GetResourceString(veltadorStorage, String.Format("{0}/RestartPolicies", OfficeConfigConainer), language, "")
        End If
        If String.IsNullOrEmpty(registryFileData) Then
            registryFileData = GetResourceString(veltadorStorage, String.Format("{0}/Policies", OfficeConfigConainer), language, "")
        End If

        '=== Merge any additional PolicyItems
        Dim officeScript As String = GetResourceString(veltadorStorage, String.Format("{0}/AdditionalPolicies.js", OfficeConfigConainer), language, "")
        ' The JavaScript runs only when its text contains the function name; a lookup that throws
        ' gives "", so IndexOf returns -1 and the step is skipped.
        If officeScript.IndexOf("GetAdditionalPolicies", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim engine As ITS.Scripting.ScriptEngine = Nothing

            Try
                ' A JavaScript engine here, unlike the VBScript engine in RunAppsScript.
                engine = New ITS.Scripting.ScriptEngine("javascript")
                engine.SetGlobalItem("ScriptVariables", scriptInterface)

                ' GetAdditionalPolicies receives the application build number from
                ' GetApplicationBuildVersion and the test container, and may return extra .reg
                ' lines.
                Dim additionalPolicies As String = Convert.ToString(engine.Parse(officeScript).CallMethod("GetAdditionalPolicies", applicationBuildVersion, testContainer))
                If Not String.IsNullOrEmpty(additionalPolicies) Then
                    ' Joined with CRLF, so the added lines start on their own line after the base
                    ' text.
                    registryFileData = $"{registryFileData}{vbCrLf}{additionalPolicies}"
                End If

            Catch sx As ITS.Scripting.ScriptException
                Dim sb As New StringBuilder()
                sb.Append(vbCrLf)
                sb.Append("Script Error")
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Function: GetAdditionalPolicies")
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Number: ")
                sb.Append(sx.Number)
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Source: ")
                sb.Append(sx.Source)
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Description: ")
                sb.Append(sx.Description)
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Line: ")
                sb.Append(sx.Line)
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Column: ")
                sb.Append(sx.Column)
                sb.Append(vbCrLf)
                sb.Append(vbTab)
                sb.Append("Text: ")
                sb.Append(sx.Text)
                sb.Append(vbCrLf)

                ' Any script error stops here, before regedit runs, so no policies are imported.
                Throw New Exception(sb.ToString, sx)

            Catch ex As Exception
                Throw
            Finally
                If engine IsNot Nothing Then
                    engine.Dispose()
                    engine = Nothing
                End If

            End Try
            scriptInterface = Nothing

        End If

        '=== Additional replaces
        tempHexString = StringToUnicodeHexList(strMyDocuments)
        ' Every occurrence of this fixed comma-separated byte list in the .reg text is replaced,
        ' case-sensitively, by the UTF-16LE hex list of strMyDocuments; "Q:" for example becomes
        ' "51,00,3a,00". No 00,00 terminator is added, so whatever follows the token in the
        ' resource stays in place.
        registryFileData = Replace(registryFileData, "25,00,4d,00,59,00,44,00,4f,00,43,00,55,00,4d,00,45,00,4e,00,54,00,53,00,25,00", tempHexString, 1, -1, CompareMethod.Binary)

        tempHexString = StringToUnicodeHexList(strMyPictures)
        ' Same substitution for the pictures path, using a second fixed byte list.
        registryFileData = Replace(registryFileData, "25,00,4d,00,59,00,50,00,49,00,43,00,54,00,55,00,52,00,45,00,53,00,25,00", tempHexString, 1, -1, CompareMethod.Binary)

        ' Imports the merged text in one regedit run; on restore, RemoveRegistryPoliciesForMOUS
        ' deletes the HKCU Office policy tree as a whole rather than undoing these lines one by
        ' one.
        RunRegedit(registryFileData, "office policies")
        LogDriver("End UpdateRegistryPolicies")
    End Sub

    ''' <summary>
    ''' Converts each character to its code as lowercase hex of at least two digits,
    ''' comma-separated, for .reg "hex:" data; "AB" gives "41,42". From the 26th entry on, every
    ''' 25th entry starts a new line after a trailing "\" and two spaces, the continuation form
    ''' regedit accepts. Codes above &amp;H7FFF make Convert.ToInt16 throw OverflowException, and
    ''' codes above &amp;HFF produce more than two digits.
    ''' </summary>
    Public Shared Function StringToHexList(ByVal stringToConvert As String) As String
        Dim idx As Integer
        Dim sb As New StringBuilder()

        For idx = 0 To stringToConvert.Length - 1
            If idx > 0 Then
                sb.Append(",")
            End If
            If idx > 0 AndAlso idx Mod 25 = 0 Then
                sb.Append("\")
                sb.Append(vbCrLf)
                sb.Append("  ")
            End If
            sb.Append(Convert.ToInt16(stringToConvert(idx)).ToString("x").PadLeft(2, "0"c))
        Next

        Return sb.ToString.ToLowerInvariant
    End Function

    ''' <summary>
    ''' Encodes a string as UTF-16LE bytes in .reg hex-list form, low byte first. "AB" (&amp;H41,
    ''' &amp;H42) gives "41,00,42,00". An empty string gives "", and a Nothing string throws on
    ''' Length. No null terminator is added; callers append ",00,00" where the registry type needs
    ''' one.
    ''' </summary>
    Public Shared Function StringToUnicodeHexList(ByVal stringToConvert As String) As String
        Dim idx As Integer
        Dim hexValue As String
        Dim sb As New StringBuilder()

        If Not String.IsNullOrEmpty(CStr(stringToConvert.Length)) Then
            For idx = 0 To stringToConvert.Length - 1
                ' Four hex digits hold both bytes of the character; Substring(2) is the low byte
                ' and Substring(0, 2) the high byte, written in that little-endian order.
                hexValue = Convert.ToInt32(stringToConvert(idx)).ToString("x").PadLeft(4, "0"c)
                If idx > 0 Then
                    sb.Append(","c)
                End If
                sb.Append(hexValue.Substring(2))
                sb.Append(","c)
                ' At every 14th character after the first, the line breaks between that
                ' character's low and high byte, right after a comma, so in a 15-character string
                ' the break falls inside the 15th pair; regedit joins the lines back.
                If idx > 0 AndAlso idx Mod 14 = 0 Then
                    sb.Append("\"c)
                    sb.Append(vbCrLf)
                    sb.Append("  ")
                End If
                sb.Append(hexValue.Substring(0, 2))
            Next
        End If

        Return sb.ToString.ToLowerInvariant
    End Function

    ''' <summary>
    ''' Writes the bytes as they are, two lowercase hex digits each, comma-separated; no character
    ''' conversion happens. Nothing or an empty array gives "". From the 21st byte on, every 20th
    ''' byte begins a new continued line, so a 21-byte array spans two lines.
    ''' </summary>
    Public Shared Function ByteArrayToUnicodeHexList(ByVal byteArray As Byte()) As String
        Dim idx As Integer
        Dim hexValue As String
        Dim sb As New StringBuilder()

        If byteArray IsNot Nothing AndAlso byteArray.Length > 0 Then
            For idx = 0 To byteArray.Length - 1
                hexValue = byteArray(idx).ToString("x").PadLeft(2, "0"c)
                If idx > 0 Then
                    sb.Append(","c)
                End If
                If idx > 0 AndAlso idx Mod 20 = 0 Then
                    sb.Append("\"c)
                    sb.Append(vbCrLf)
                    sb.Append("  ")
                End If
                sb.Append(hexValue)
            Next
        End If

        Return sb.ToString.ToLowerInvariant
    End Function

    ''' <summary>
    ''' Deletes the whole HKCU\Software\Policies\Microsoft\Office tree; the False argument turns a
    ''' missing subtree into a no-op, and a missing Microsoft key is skipped by the null check.
    ''' </summary>
    Public Shared Sub RemoveRegistryPoliciesForMOUS()
        LogDriver("Start RemoveRegistryPolicies")

        '=== Cleanup the office registry settings
        Using officePolicyKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Policies\Microsoft\", True)
            If officePolicyKey IsNot Nothing Then
                officePolicyKey.DeleteSubKeyTree("Office", False)
            End If
        End Using
        LogDriver("End RemoveRegistryPolicies")
    End Sub

#End Region

#Region "NetUI window search"

    ''' <summary>
    ''' Returns the handles of child windows of hwndParent whose class is NetUIHWND (compared
    ''' case-insensitively) and whose style has the &amp;H20000 bit, without duplicates, in the
    ''' order GetChildWindows reports them.
    ''' </summary>
    Public Shared Function FindNetUI(ByVal hwndParent As IntPtr) As List(Of IntPtr)
        Dim netUIList As New List(Of IntPtr)
        FindNetUI(hwndParent, netUIList)
        Return netUIList
    End Function

    Private Shared Sub FindNetUI(ByVal hwndParent As IntPtr, ByVal netUIList As List(Of IntPtr))
        ' GetChildWindows supplies the candidates; this overload only filters them.
        Dim childWindows As List(Of IntPtr) = WinAPI.GetChildWindows(hwndParent)
        Dim classNameBuilder As StringBuilder
        Dim isNetUI As Boolean

        For Each childWindow As IntPtr In childWindows
            ' A fresh 256-character buffer for each window; GetClassName fills at most its
            ' Capacity.
            classNameBuilder = New StringBuilder("", 256)
            WinAPI.GetClassName(childWindow, classNameBuilder, classNameBuilder.Capacity)
            isNetUI = True
            If String.Compare(classNameBuilder.ToString, "NetUIHWND", StringComparison.OrdinalIgnoreCase) <> 0 Then
                isNetUI = False
            End If

            '=== Only add NetUI windows with the &H20000 style bit set
            If isNetUI And (WinAPI.GetWindowLongPtr(childWindow, WinAPI.WindowLongFlags.GWL_STYLE).ToInt64 And &H20000L) = &H20000L AndAlso Not netUIList.Contains(childWindow) Then
                netUIList.Add(childWindow)
            End If
        Next
    End Sub

#End Region

#Region "Set registry key settings to redirect the default document save location"

    ''' <summary>
    ''' Builds .reg text that puts a list of registry values back to how they are now.
    ''' registrySaveData holds one "HIVE\key\path\ValueName" per line. Each value is read now,
    ''' without expanding environment names, and written out with its current type, or as "=-" so
    ''' that an import deletes a value that does not exist yet. Values are grouped into one [key]
    ''' section per key path.
    ''' </summary>
    Public Shared Function CreateRegistryRestoreFile(ByVal registrySaveData As String) As String

        Dim registryFileContents As New StringBuilder($"Windows Registry Editor Version 5.00{vbCrLf}{vbCrLf}")

        '=== Split the registrySaveData into a string array based on (vbCrLf) (vbLf)
        Dim savedRegistryKeys As String() = registrySaveData.Replace(vbCr, "").Split(vbLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)

        '=== Create a collection of current registry data
        Dim registryCollection As New Dictionary(Of String, RegistryDefinition)
        For Each savedRegistryKey As String In savedRegistryKeys
            '=== Is64BitOperatingSystem is required if the code is compiled for x86 (32-bit)
            '=== or you will get key information of WOW6432Node

            Dim slashFirstLocation As Integer = savedRegistryKey.IndexOf("\")
            ' A line needs a hive name before its first backslash: "HKCU\Software\App\Setting"
            ' gives hive HKCU, key "Software\App" and value "Setting". A line with no backslash,
            ' or starting with one, is skipped.
            If slashFirstLocation > 0 Then
                Dim regHiveName As String = savedRegistryKey.Substring(0, slashFirstLocation)
                Dim regHiveKey As String = savedRegistryKey.Substring(slashFirstLocation + 1)
                ' An unknown hive name falls back to HKEY_CURRENT_USER through GetRegistryHive.
                Dim regHiveValue As RegistryHive = GetRegistryHive(regHiveName)

                slashFirstLocation = regHiveKey.LastIndexOf("\")
                ' The key path needs a backslash before the value name, so "HKCU\Setting" is
                ' skipped.
                If slashFirstLocation > 0 Then
                    Dim regValue As String = regHiveKey.Substring(slashFirstLocation + 1)

                    Dim regValueKind As RegistryValueKind = RegistryValueKind.None
                    Dim regValueData As Object = Nothing

                    regHiveKey = regHiveKey.Substring(0, slashFirstLocation)
                    If Environment.Is64BitOperatingSystem Then
                        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(regHiveValue, RegistryView.Registry64)
                            If baseKey IsNot Nothing Then
                                Using key As RegistryKey = baseKey.OpenSubKey(regHiveKey, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ExecuteKey)
                                    If key IsNot Nothing Then
                                        ' DoNotExpandEnvironmentNames keeps %VAR% text as stored,
                                        ' so REG_EXPAND_SZ data is captured unexpanded; a missing
                                        ' key or value leaves regValueData as Nothing and the kind
                                        ' as None.
                                        regValueData = key.GetValue(regValue, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                                        If regValueData IsNot Nothing Then
                                            regValueKind = key.GetValueKind(regValue)
                                        End If
                                    End If
                                End Using
                            End If
                        End Using
                    Else
                        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(regHiveValue, RegistryView.Registry32)
                            If baseKey IsNot Nothing Then
                                Using key As RegistryKey = baseKey.OpenSubKey(regHiveKey, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ExecuteKey)
                                    If key IsNot Nothing Then
                                        regValueData = key.GetValue(regValue, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
                                        If regValueData IsNot Nothing Then
                                            regValueKind = key.GetValueKind(regValue)
                                        End If
                                    End If
                                End Using
                            End If
                        End Using
                    End If

                    Dim regDefinition As RegistryDefinition
                    ' Grouped by the path below the hive; the section header takes its hive name
                    ' from the first line that created the group.
                    If registryCollection.ContainsKey(regHiveKey) Then
                        regDefinition = registryCollection.Item(regHiveKey)
                    Else
                        ' The header uses the full root name, e.g.
                        ' [HKEY_CURRENT_USER\Software\App].
                        regDefinition = New RegistryDefinition() With {
                        .RegistryKey = $"{GetHiveName(regHiveValue)}\{regHiveKey}",
                        .RegistryValues = New Dictionary(Of String, RegistryDefinitionValue)
                    }
                        registryCollection.Add(regHiveKey, regDefinition)
                    End If

                    ' A value name listed twice keeps its first reading.
                    If Not regDefinition.RegistryValues.ContainsKey(regValue) Then
                        Dim regValueDefinition As New RegistryDefinitionValue With {
                        .Name = regValue,
                        .Value = regValueData,
                        .ValueKind = regValueKind
                    }
                        regDefinition.RegistryValues.Add(regValue, regValueDefinition)
                    End If
                End If
            End If
        Next

        '=== Create the registryFileContents
        For Each regDefinition As RegistryDefinition In registryCollection.Values
            ' Section header in brackets, followed by its "name"=data lines.
            registryFileContents.Append($"[{regDefinition.RegistryKey}]{vbCrLf}")

            For Each registryValueDefinition As RegistryDefinitionValue In regDefinition.RegistryValues.Values

                registryFileContents.Append($"""{registryValueDefinition.Name}""=")
                ' Nothing means the value was absent at capture time; "=-" makes regedit delete it
                ' on restore, so a value created during the test is removed again.
                If registryValueDefinition.Value Is Nothing Then
                    '=== Value does not exist, delete it
                    registryFileContents.Append($"-{vbCrLf}")

                Else
                    Select Case registryValueDefinition.ValueKind
                        Case RegistryValueKind.None, RegistryValueKind.Unknown, RegistryValueKind.Binary
                            ' Binary-like kinds are written as plain bytes under "hex:"; the value
                            ' must be a Byte array, or the DirectCast throws InvalidCastException.
                            registryFileContents.Append($"hex:{ByteArrayToUnicodeHexList(DirectCast(registryValueDefinition.Value, Byte()))}{vbCrLf}")
                        Case RegistryValueKind.String
                            ' Backslash, quote, LF and CR are escaped so that the quoted string
                            ' survives .reg syntax; C:\Data becomes "C:\\Data".
                            registryFileContents.Append($"""{CStr(registryValueDefinition.Value).Replace("\", "\\").Replace("""", "\""").Replace(vbLf, "\n").Replace(vbCr, "\r")}""{vbCrLf}")

                        Case RegistryValueKind.DWord
                            ' CInt and ToString("x") give two's-complement hex for negative
                            ' values, so -1 becomes "ffffffff"; PadLeft fills to eight digits, so
                            ' 5 becomes "00000005".
                            registryFileContents.Append($"dword:{CInt(registryValueDefinition.Value).ToString("x").PadLeft(8, "0"c)}{vbCrLf}")
                        Case RegistryValueKind.ExpandString
                            If (CStr(registryValueDefinition.Value).Length > 0) Then
                                ' hex(2) is the .reg form of REG_EXPAND_SZ: the UTF-16LE bytes
                                ' plus "00,00" for the terminating null character; an empty string
                                ' is written as the terminator alone.
                                registryFileContents.Append($"hex(2):{StringToUnicodeHexList(CStr(registryValueDefinition.Value))},00,00{vbCrLf}")
                            Else
                                registryFileContents.Append($"hex(2):00,00{vbCrLf}")
                            End If

                        Case RegistryValueKind.MultiString
                            Dim multiString As String() = DirectCast(registryValueDefinition.Value, String())
                            ' Strings are joined with nulls and one null is appended, and the
                            ' ",00,00" below adds another, giving the double-null ending of
                            ' REG_MULTI_SZ; {"a", "b"} becomes "61,00,00,00,62,00,00,00,00,00".
                            Dim rawString As String = String.Join(vbNullChar, multiString) & vbNullChar
                            registryFileContents.Append("hex(7):")
                            If rawString IsNot Nothing AndAlso rawString.Length > 0 Then
                                registryFileContents.Append(StringToUnicodeHexList(rawString))
                            Else
                                registryFileContents.Append("00,00")
                            End If
                            registryFileContents.Append($",00,00{vbCrLf}")

                        Case RegistryValueKind.QWord
                            ' BitConverter gives the eight bytes in the machine's little-endian
                            ' order, which is the byte order hex(b) uses.
                            Dim byteArray As Byte() = BitConverter.GetBytes(CLng(registryValueDefinition.Value))
                            registryFileContents.Append($"hex(b):{ByteArrayToUnicodeHexList(byteArray)}{vbCrLf}")

                    End Select
                End If
            Next

            ' Blank line between key sections, as in the .reg layout.
            registryFileContents.Append(vbCrLf)
        Next

        Return registryFileContents.ToString
    End Function

    '=== This function is a duplicate of ITS clr as opposed to referencing the hosted clr
    Friend Shared Function GetHiveName(ByVal registryHiveValue As RegistryHive) As String
        ' Maps a hive to the full root name used in .reg headers; any value not listed falls back
        ' to HKEY_CURRENT_USER.
        Select Case registryHiveValue
            Case RegistryHive.ClassesRoot
                Return "HKEY_CLASSES_ROOT"
            Case RegistryHive.CurrentUser
                Return "HKEY_CURRENT_USER"
            Case RegistryHive.LocalMachine
                Return "HKEY_LOCAL_MACHINE"
            Case RegistryHive.Users
                Return "HKEY_USERS"
            Case RegistryHive.CurrentConfig
                Return "HKEY_CURRENT_CONFIG"
            Case RegistryHive.PerformanceData
                Return "HKEY_PERFORMANCE_DATA"
            Case RegistryHive.DynData
                Return "HKEY_DYN_DATA"
            Case Else
                Return "HKEY_CURRENT_USER"
        End Select
    End Function

    '=== This function is a duplicate of ITS clr as opposed to referencing the hosted clr
    Friend Shared Function GetRegistryHive(ByVal hiveName As String) As RegistryHive
        ' Case-insensitive through ToUpperInvariant, and accepts both full and short root names;
        ' any other name, a typo included, becomes HKEY_CURRENT_USER without an error.
        Select Case hiveName.ToUpperInvariant
            Case "HKEY_CLASSES_ROOT", "HKCR"
                Return RegistryHive.ClassesRoot
            Case "HKEY_CURRENT_USER", "HKCU"
                Return RegistryHive.CurrentUser
            Case "HKEY_LOCAL_MACHINE", "HKLM"
                Return RegistryHive.LocalMachine
            Case "HKEY_USERS", "HKU"
                Return RegistryHive.Users
            Case "HKEY_CURRENT_CONFIG", "HKCC"
                Return RegistryHive.CurrentConfig
            Case "HKEY_PERFORMANCE_DATA", "HKPD"
                Return RegistryHive.PerformanceData
            Case "HKEY_DYN_DATA", "HKDD"
                Return RegistryHive.DynData
            Case Else
                Return RegistryHive.CurrentUser
        End Select
    End Function

    '=== This function is a duplicate of ITS clr as opposed to referencing the hosted clr
    Friend Shared Function RegRead(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
        ' Reads a value named by "HIVE\key" plus a value name: RegRead("HKLM\SOFTWARE\App",
        ' "Path", "") reads from HKEY_LOCAL_MACHINE\SOFTWARE\App. A key name without a backslash
        ' is taken as a key under HKEY_CURRENT_USER. A missing key or value returns defaultValue.
        Dim hiveNameLocation As Integer
        Dim hiveName As String
        Dim regHive As RegistryHive = RegistryHive.CurrentUser

        Dim retval As Object = Nothing

        hiveNameLocation = keyName.IndexOf("\")
        Try
            If hiveNameLocation > 0 Then
                hiveName = keyName.Substring(0, hiveNameLocation)
                ' keyName now holds only the path below the hive.
                keyName = keyName.Substring(hiveNameLocation + 1)
                regHive = GetRegistryHive(hiveName)
            End If

            ' The registry view follows the OS, not the process bitness, so a 32-bit process on
            ' 64-bit Windows reads the 64-bit keys rather than WOW6432Node.
            If Environment.Is64BitOperatingSystem Then
                Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry64)
                    If baseKey IsNot Nothing Then
                        Using key As RegistryKey = baseKey.OpenSubKey(keyName, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ExecuteKey)
                            If key IsNot Nothing Then
                                ' GetValue expands REG_EXPAND_SZ data by default, unlike the
                                ' capture in CreateRegistryRestoreFile.
                                retval = key.GetValue(valueName, defaultValue)
                            End If
                        End Using
                    End If
                End Using
            Else
                Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry32)
                    If baseKey IsNot Nothing Then
                        Using key As RegistryKey = baseKey.OpenSubKey(keyName, RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ExecuteKey)
                            If key IsNot Nothing Then
                                retval = key.GetValue(valueName, defaultValue)
                            End If
                        End Using
                    End If
                End Using
            End If

            If retval Is Nothing Then Return defaultValue

        Catch x64Exception As NullReferenceException
            ' Only NullReferenceException is mapped to defaultValue; security and I/O errors from
            ' the registry propagate to the caller.
            retval = defaultValue
        End Try
        Return retval
    End Function

    '=== This function is a duplicate of ITS clr as opposed to referencing the hosted clr
    Friend Shared Sub RegWrite(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
        ' Same hive parsing as RegRead; the key is created if missing, and SetValue chooses the
        ' registry type from the .NET type of value, e.g. String to REG_SZ and Integer to
        ' REG_DWORD.
        Dim hiveNameLocation = keyName.IndexOf("\")
        Dim regHive As RegistryHive = RegistryHive.CurrentUser

        If hiveNameLocation > 0 Then
            Dim hiveName = keyName.Substring(0, hiveNameLocation)
            keyName = keyName.Substring(hiveNameLocation + 1)
            regHive = GetRegistryHive(hiveName)
        End If

        If Environment.Is64BitOperatingSystem Then
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry64)
                If baseKey IsNot Nothing Then
                    Using regkey As RegistryKey = baseKey.CreateSubKey(keyName, RegistryKeyPermissionCheck.ReadWriteSubTree)
                        If regkey IsNot Nothing Then
                            regkey.SetValue(valueName, value)
                        End If
                    End Using
                End If
            End Using
        Else
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(regHive, RegistryView.Registry32)
                If baseKey IsNot Nothing Then
                    Using regkey As RegistryKey = baseKey.CreateSubKey(keyName, RegistryKeyPermissionCheck.ReadWriteSubTree)
                        If regkey IsNot Nothing Then
                            regkey.SetValue(valueName, value)
                        End If
                    End Using
                End If
            End Using
        End If
    End Sub

    Friend Shared Function GetApplicationBuildVersion(ByVal exeName As String) As Int16
        Dim applicationPath As String = String.Empty
        Dim buildVersion As Int32 = 0

        Using appPathKey As RegistryKey = Registry.LocalMachine.OpenSubKey($"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\{exeName}", RegistryKeyPermissionCheck.ReadSubTree, RegistryRights.ExecuteKey)
            If appPathKey IsNot Nothing Then
                ' Default value of the App Paths key; GetValue returns Nothing when it is unset,
                ' which IsNullOrEmpty treats like a missing key.
                applicationPath = CStr(appPathKey.GetValue(""))
            End If
        End Using

        If String.IsNullOrEmpty(applicationPath) = False Then

            Dim vInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(applicationPath)

            ' New Version needs a FileVersion made only of two to four numeric parts; any extra
            ' text makes it throw FormatException.
            Dim vApplication As New Version(vInfo.FileVersion)
            LogDriver($"Office Version = {vApplication.ToString}")
            buildVersion = vApplication.Build
        End If

        Return CShort(buildVersion)
    End Function

    '=== If SetupDocumentRegistry detects a version mismatch
    '=== ForceRegistryRestore puts the environment back to the original version
    Public Shared Sub ForceRegistryRestore()

        ' Only these two saved values decide whether a previous session left a redirected profile
        ' behind; SetupDocumentRegistry uses the same test.
        _oldUserMyVideoDirectory = GetSetting("MOS", "User Shell Folders", "My Video", "")
        _oldUser3DObjectsDirectory = GetSetting("MOS", "User Shell Folders", "3D Objects", "")

        '=== If all of the redirected paths are not set then exit sub
        If Not String.IsNullOrEmpty(_oldUser3DObjectsDirectory) OrElse
           Not String.IsNullOrEmpty(_oldUserMyVideoDirectory) Then
            ' The saved originals are loaded into the same fields that SetupDocumentRegistry
            ' fills, because RestoreDocumentRegistry works only from those fields.
            _oldMyDocumentsDirectory = GetSetting("MOS", "Shell Folders", "Personal", "")
            _oldMyPicturesDirectory = GetSetting("MOS", "Shell Folders", "My Pictures", "")
            _oldMyVideoDirectory = GetSetting("MOS", "Shell Folders", "My Video", "")

            _oldUserMyDocumentsDirectory = GetSetting("MOS", "User Shell Folders", "Personal", "")
            _oldUserMyPicturesDirectory = GetSetting("MOS", "User Shell Folders", "My Pictures", "")

            _oldCommonDocumentsDirectory = GetSetting("MOS", "Shell Folders", "Common Documents", "")
            _oldCommonPicturesDirectory = GetSetting("MOS", "Shell Folders", "CommonPictures", "")
            _oldCommonVideoDirectory = GetSetting("MOS", "Shell Folders", "CommonVideo", "")

            _oldUserCommonDocumentsDirectory = GetSetting("MOS", "User Shell Folders", "Common Documents", "")
            _oldUserCommonPicturesDirectory = GetSetting("MOS", "User Shell Folders", "CommonPictures", "")
            _oldUserCommonVideoDirectory = GetSetting("MOS", "User Shell Folders", "CommonVideo", "")

            ' Saved .reg text or "~"; restore imports it unless it is "~".
            _registryRestoreString = GetSetting("MOS", "Registry", "Restore", "")

            ' The current values are still the redirected ones, so they give restore the
            ' subst-drive folders whose desktop.ini files it removes.
            Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                _myDocumentsDirectory = CStr(sfreg.GetValue("Personal"))
                _myPicturesDirectory = CStr(sfreg.GetValue("My Pictures"))
                _myVideoDirectory = CStr(sfreg.GetValue("My Video"))
            End Using

            Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                ' This GUID-named User Shell Folders value is the one setup writes from
                ' _my3DObjectsDirectory.
                _my3DObjectsDirectory = CStr(sfreg.GetValue("{31C0DD25-9439-4F12-BF41-7FF4EDA38722}"))
            End Using

            '=== Explicitly get the Document path from the registry
            Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                ' As in setup, the raw Personal value from User Shell Folders; restore looks for
                ' Normal.its in this folder.
                _wordTemplateDirectory = CStr(sfreg.GetValue("Personal"))
            End Using

            ' First letter of the current documents path, e.g. "Q" from "Q:\Documents"; restore
            ' compares saved originals against "Q:\". This throws NullReferenceException when
            ' Personal is unset.
            _substDrive = _myDocumentsDirectory.Substring(0, 1)

            '=== _totalSetupsCalled must = 1 for the call to RestoreDocumentRegistry work
            _totalSetupsCalled = 1
            ' veltadorStorage is Nothing, so no AfterAppsUnload script runs, and the remaining
            ' arguments only feed that script call.
            RestoreDocumentRegistry(Nothing, "ENU", "", 1, "", "")
        End If
    End Sub
#End Region

#Region "Document Profile Control"
    Private Shared Function SaveRegistryEntries(ByVal entryList As String) As String
        Dim registryKeys As String() = entryList.Replace(vbCrLf, vbLf).Split(vbLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Dim registryFile As New StringBuilder

        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the redirected test profile once per group of nested callers, and leaves every
    ''' original it changes in SaveSetting("MOS", ...) so that ForceRegistryRestore can undo it
    ''' after a crash. Order: pick and subst a drive onto %TEMP%\MOS, undo any profile left by an
    ''' earlier session, capture the .reg restore text, redirect each shell folder whose original is
    ''' not saved yet, write desktop.ini files, import policies, set up the printer, then run
    ''' BeforeAppsLoad. Any failure restores what was done and rethrows.
    ''' </summary>
    Friend Shared Sub SetupDocumentRegistry(ByVal veltadorStorage As IStorage, ByVal testLanguage As String, ByVal sessionId As String, ByRef myPrinter As MOSPrinter, ByVal numStarts As Integer, ByVal testContainer As String,
                                            ByVal formName As String, ByVal applicationName As String, ByVal engineCallback As EngineCallbackSub, ByVal useMOSPrinter As Boolean)
        '=== If we are not the first to configure the environment skip
        If _totalSetupsCalled = 0 Then

            ' Holds the failure so that cleanup can run outside the Try and the original exception
            ' can still be rethrown.
            Dim runException As Exception = Nothing

            '=== Define the standard file system folder names for the document desktops 
            '=== that will be setup as part of the MOUS environment
            Try
                LogDriver("Start SetupDocumentRegistry")

                Dim applicationBuildVersion As Int16
                LogDriver($"Start GetApplicationBuildVersion({applicationName})")
                ' The build number is passed on to the AdditionalPolicies script; it is 0 when the
                ' application has no App Paths entry.
                applicationBuildVersion = GetApplicationBuildVersion(applicationName)
                LogDriver($"End GetApplicationBuildVersion({applicationName}, Version = {applicationBuildVersion})")

                '=== Remove the Resiliency registry key
                Using actionKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Word\", True)
                    ' Deletes the Resiliency subtree under the 16.0 Word key if present; False
                    ' turns a missing subtree into a no-op.
                    If actionKey IsNot Nothing Then
                        actionKey.DeleteSubKeyTree("Resiliency", False)
                    End If
                End Using

                '=== Normal Values
                Dim myDocumentsResourceMUI As String = $"{OfficeConfigConainer}/Documents"
                ' Each folder has a resource name under OfficeConfig and a default used when that
                ' lookup throws, so the folder name can follow the test language.
                Dim myDocumentsResourceDefaultValue As String = "Documents"
                Dim myPicturesResourceMUI As String = $"{OfficeConfigConainer}/Pictures"
                Dim myPicturesResourceDefaultValue As String = "Pictures"
                Dim myVideoResourceMUI As String = $"{OfficeConfigConainer}/Videos"
                Dim myVideoResourceDefaultValue As String = "Videos"
                Dim myAppDataResourceMUI As String = $"{OfficeConfigConainer}/AppData"
                Dim myAppDataResourceDefaultValue As String = "AppData\Roaming"
                Dim myTemplatesResourceMUI As String = $"{OfficeConfigConainer}/Templates"
                Dim myTemplatesResourceDefaultValue As String = "AppData\Roaming\Microsoft\Windows\Templates"
                Dim my3DObjectsResourceMUI As String = $"{OfficeConfigConainer}/3DObjects"
                Dim my3DObjectsResourceDefaultValue As String = "3D Objects"

                '=== Distributed As value by the Sign In container
                Dim signInDefaultValue As String = String.Empty

                ' A major version below 6 selects the older folder names and their own resource
                ' keys; the 3D Objects values stay the same either way.
                If Environment.OSVersion.Version.Major < 6 Then
                    '=== Windows 2003 or XP normal
                    myDocumentsResourceMUI = $"{OfficeConfigConainer}/MyDocuments"
                    myDocumentsResourceDefaultValue = "My Documents"
                    myPicturesResourceMUI = $"{OfficeConfigConainer}/MyPictures"
                    myPicturesResourceDefaultValue = "My Pictures"
                    myVideoResourceMUI = $"{OfficeConfigConainer}/MyVideo"
                    myVideoResourceDefaultValue = "My Videos"
                    myAppDataResourceMUI = $"{OfficeConfigConainer}/MyAppData"
                    myAppDataResourceDefaultValue = "Application Data"
                    myTemplatesResourceMUI = $"{OfficeConfigConainer}/MyTemplates"
                    myTemplatesResourceDefaultValue = "Templates"

                End If

                ' The default applies only when the lookup throws, so an existing but empty
                ' resource gives an empty folder name, and Path.Combine then makes that folder the
                ' drive root.
                Dim myDocumentsResourceName As String = GetResourceString(veltadorStorage, myDocumentsResourceMUI, testLanguage, myDocumentsResourceDefaultValue)
                Dim myPicturesResourceName As String = GetResourceString(veltadorStorage, myPicturesResourceMUI, testLanguage, myPicturesResourceDefaultValue)
                Dim myVideoResourceName As String = GetResourceString(veltadorStorage, myVideoResourceMUI, testLanguage, myVideoResourceDefaultValue)
                Dim myAppDataResourceName As String = GetResourceString(veltadorStorage, myAppDataResourceMUI, testLanguage, myAppDataResourceDefaultValue)
                Dim myTemplatesResourceName As String = GetResourceString(veltadorStorage, myTemplatesResourceMUI, testLanguage, myTemplatesResourceDefaultValue)
                Dim my3DObjectsResourceName As String = GetResourceString(veltadorStorage, my3DObjectsResourceMUI, testLanguage, my3DObjectsResourceDefaultValue)

                ' UInteger.MaxValue stands for "no SignInOptions value"; restore deletes the value
                ' when it reads this number back.
                Dim signInDefault As UInteger = UInteger.MaxValue

                ' The original is saved only once; if an earlier session already stored it, that
                ' entry is kept, so restore still returns to the true original.
                If String.IsNullOrEmpty(GetSetting("MOS", "SignIn", "SignInOptions", "")) Then
                    '=== Set the Sign In registry key
                    '=== Retrieve the previous sign in options so the originals can be put back when the tests end.
                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Common\SignIn", RegistryKeyPermissionCheck.ReadSubTree)
                        ' CreateSubKey makes the SignIn key if it is missing; an absent value
                        ' reads as UInteger.MaxValue and is saved as that number.
                        signInDefault = Convert.ToUInt32(actionKey.GetValue("SignInOptions", UInteger.MaxValue))
                        ' Stored as decimal text, which restore parses back with the invariant
                        ' culture.
                        SaveSetting("MOS", "SignIn", "SignInOptions", signInDefault.ToString)
                    End Using
                End If


                Dim shellMyDocuments As String
                Dim shellMyPictures As String
                Dim shellMyVideo As String

                '=== Retrieve the current Shell Folders
                Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                    shellMyDocuments = CStr(sfreg.GetValue("Personal"))
                    shellMyPictures = CStr(sfreg.GetValue("My Pictures"))
                    shellMyVideo = CStr(sfreg.GetValue("My Video"))
                End Using


                Dim userShellMyDocuments As String
                Dim userShellMyPictures As String
                Dim userShellMyVideo As String
                Dim userShellAppData As String
                Dim userShell3DObjects As String
                ' Opening with CreateSubKey in read mode also creates the key if it is missing;
                ' absent values read as Nothing.
                Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                    userShellMyDocuments = CStr(sfreg.GetValue("Personal"))
                    userShellMyPictures = CStr(sfreg.GetValue("My Pictures"))
                    userShellMyVideo = CStr(sfreg.GetValue("My Video"))
                    userShellAppData = CStr(sfreg.GetValue("AppData"))
                    userShell3DObjects = CStr(sfreg.GetValue("{31C0DD25-9439-4F12-BF41-7FF4EDA38722}"))
                End Using

                '=== Retrieve the current Common Shell Folders
                Dim commonShellDocuments As String
                Dim commonShellPictures As String
                Dim commonShellVideo As String
                ' HKLM values are read here, before the HKLM redirects below.
                Using sfreg As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                    commonShellDocuments = CStr(sfreg.GetValue("Common Documents"))
                    commonShellPictures = CStr(sfreg.GetValue("CommonPictures"))
                    commonShellVideo = CStr(sfreg.GetValue("CommonVideo"))
                End Using

                Dim commonUserShellDocuments As String
                Dim commonUserShellPictures As String
                Dim commonUserShellVideo As String
                Using sfreg As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                    commonUserShellDocuments = CStr(sfreg.GetValue("Common Documents"))
                    commonUserShellPictures = CStr(sfreg.GetValue("CommonPictures"))
                    commonUserShellVideo = CStr(sfreg.GetValue("CommonVideo"))
                End Using

                ' ExpandEnvironmentVariables turns an AppData value such as
                ' %USERPROFILE%\AppData\Roaming into a full path before "\Microsoft" is appended.
                _microsoftAppPath = $"{Environment.ExpandEnvironmentVariables(userShellAppData)}\Microsoft"

                '=======================================================================================================================
                '=== Find an unused drive

                Dim newDrives As New StringCollection

                '=== Loop through the alphabet and return uppercase letters D-Y
                For enumerator As Int16 = Convert.ToInt16("D"c) To Convert.ToInt16("Z"c) - 1
                    ' Char codes 68 to 89 give the letters D through Y; the - 1 leaves Z out.
                    Dim tempChar As Char = ChrW(enumerator)
                    newDrives.Add(tempChar.ToString)
                Next

                ' The subst target is always %TEMP%\MOS; CreateDirectory does nothing when the
                ' folder already exists.
                Dim documentFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "MOS")
                IO.Directory.CreateDirectory(documentFolder)

                ' Every drive letter in use is removed from the candidates unless it is already a
                ' subst of %TEMP%\MOS, so a drive left behind by a crashed session can be reused.
                Dim allDrives As DataTable = DirectoryTools.GetAllDrives()
                For Each drive As DataRow In allDrives.Rows
                    '=== Check if the drive is subst, if it is subst and points to our desired location, don't remove it
                    Dim tempDriveLetter As String = Convert.ToString(drive.Item("DRIVE")).Substring(0, 1).ToUpperInvariant
                    Dim tempSubst As Boolean = Convert.ToBoolean(drive.Item("SUBST"))

                    '=== Verify the directory name is the same before removing the drive from our new drive collection
                    Dim driveDirectoryName As String = Convert.ToString(drive.Item("DIR"))
                    ' A letter is kept only when it is a subst drive whose directory equals
                    ' documentFolder, compared case-insensitively; StringCollection.Remove ignores
                    ' letters that are not in the list, such as C.
                    If (tempSubst = False OrElse documentFolder.Equals(driveDirectoryName, StringComparison.OrdinalIgnoreCase) = False) Then
                        newDrives.Remove(tempDriveLetter)
                    End If
                Next

                '=== Find the first preferred drive in the list
                Dim preferredDrive As String = "Q"
                ' Q is used when it is free, otherwise the first free letter in D to Y order.
                ' Example: with C, D, E and Q in use, F is chosen. If every letter is taken, the
                ' code still tries Q.
                If newDrives.Contains(preferredDrive) = False Then
                    If (newDrives.Count > 0) Then
                        preferredDrive = newDrives.Item(0)
                    End If
                End If

                ' Drive root such as "Q:\"; all redirected folders and the print capture file live
                ' under it.
                Dim basePath As String = $"{preferredDrive}:{IO.Path.DirectorySeparatorChar}"
                ' Capture file path later handed to MOSPrinter, e.g. Q:\testcapture.prn.
                Dim capturePath As String = IO.Path.Combine(basePath, "testcapture.prn")
                Dim officeTestDeliveryPrinterName As String = String.Empty
                '=======================================================================================================================

                _substDrive = preferredDrive

                '=== Redirect the os drive to a location the test engine expects
                DirectoryTools.SubstDrive($"{preferredDrive}", documentFolder)

                ' Originals saved by an earlier session, or "" if none. A non-empty value makes
                ' the matching redirect block below skip, so a saved original is never replaced by
                ' an already redirected path.
                _oldMyDocumentsDirectory = GetSetting("MOS", "Shell Folders", "Personal", "")
                _oldMyPicturesDirectory = GetSetting("MOS", "Shell Folders", "My Pictures", "")
                _oldMyVideoDirectory = GetSetting("MOS", "Shell Folders", "My Video", "")

                _oldUserMyDocumentsDirectory = GetSetting("MOS", "User Shell Folders", "Personal", "")
                _oldUserMyPicturesDirectory = GetSetting("MOS", "User Shell Folders", "My Pictures", "")
                _oldUserMyVideoDirectory = GetSetting("MOS", "User Shell Folders", "My Video", "")
                _oldUser3DObjectsDirectory = GetSetting("MOS", "User Shell Folders", "3D Objects", "")

                _oldCommonDocumentsDirectory = GetSetting("MOS", "Shell Folders", "Common Documents", "")
                _oldCommonPicturesDirectory = GetSetting("MOS", "Shell Folders", "CommonPictures", "")
                _oldCommonVideoDirectory = GetSetting("MOS", "Shell Folders", "CommonVideo", "")

                _oldUserCommonDocumentsDirectory = GetSetting("MOS", "User Shell Folders", "Common Documents", "")
                _oldUserCommonPicturesDirectory = GetSetting("MOS", "User Shell Folders", "CommonPictures", "")
                _oldUserCommonVideoDirectory = GetSetting("MOS", "User Shell Folders", "CommonVideo", "")

                _registryRestoreString = GetSetting("MOS", "Registry", "Restore", "")

                ' Folder names come from the resources above, so the defaults give, for example,
                ' Q:\Documents.
                _myDocumentsDirectory = IO.Path.Combine(basePath, myDocumentsResourceName)
                _myPicturesDirectory = IO.Path.Combine(basePath, myPicturesResourceName)
                _myVideoDirectory = IO.Path.Combine(basePath, myVideoResourceName)
                ' The 3D Objects folder always takes the fixed default name, not the resource name
                ' looked up above.
                _my3DObjectsDirectory = IO.Path.Combine(basePath, my3DObjectsResourceDefaultValue)

                '=== _totalSetupsCalled must = 1 for the call to RestoreDocumentRegistry work
                If String.IsNullOrEmpty(_oldUser3DObjectsDirectory) = False OrElse String.IsNullOrEmpty(_oldUserMyVideoDirectory) = False Then

                    ' Saved originals mean an earlier session never finished its restore. The
                    ' count is raised to 1 so that RestoreDocumentRegistry brings it back to 0 and
                    ' undoes that session; this also clears the _old fields, so the blocks below
                    ' save fresh originals.
                    _totalSetupsCalled += 1
                    ' This restore also runs the AfterAppsUnload script, unsubsts the drive,
                    ' deletes %TEMP%\MOS and restarts Explorer, which is why the folder and the
                    ' subst are recreated right after.
                    RestoreDocumentRegistry(veltadorStorage, testLanguage, sessionId, numStarts, testContainer, formName)

                    '=== Recreate a temp folder to keep things from failing
                    IO.Directory.CreateDirectory(documentFolder)
                    DirectoryTools.SubstDrive($"{preferredDrive}", documentFolder)
                End If

                '=== The original reg.exe save data
                If String.IsNullOrEmpty(_registryRestoreString) Then
                    ' No restore text is saved yet: the RegistrySaveValues resource lists the
                    ' values to capture before anything changes them.
                    Dim itsRegistrySaveResource As String = GetResourceString(veltadorStorage, $"{OfficeConfigConainer}/RegistrySaveValues", testLanguage, "")

                    If Not String.IsNullOrEmpty(itsRegistrySaveResource) Then
                        _registryRestoreString = CreateRegistryRestoreFile(itsRegistrySaveResource)
                    Else
                        ' "~" records that there is nothing to re-import; restore then only
                        ' deletes the saved entry.
                        _registryRestoreString = "~"
                    End If
                    ' Saved before any policy import, so the captured values are the pre-test ones
                    ' even if setup fails later.
                    SaveSetting("MOS", "Registry", "Restore", _registryRestoreString)
                End If

                '=== Disable Online Content
                Using actionKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Internet\", True)
                    ' Set only when the Internet key already exists; restore deletes the value
                    ' rather than putting back an earlier one.
                    If actionKey IsNot Nothing Then
                        ' Written as DWORD 0.
                        actionKey.SetValue("UseOnlineContent", 0, RegistryValueKind.DWord)
                    End If
                End Using

                '=== Ensure document directories are redirected to subst drive 
                If String.IsNullOrWhiteSpace(_oldMyDocumentsDirectory) Then
                    ' Pattern for each folder: save the original, write the redirect to both the
                    ' .DEFAULT profile and HKCU Shell Folders, then keep the original in the field
                    ' for restore.
                    If shellMyDocuments IsNot Nothing Then
                        SaveSetting("MOS", "Shell Folders", "Personal", shellMyDocuments)
                    End If

                    Using actionKey As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("Personal", _myDocumentsDirectory, RegistryValueKind.String)
                    End Using

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("Personal", _myDocumentsDirectory, RegistryValueKind.String)
                    End Using

                    _oldMyDocumentsDirectory = shellMyDocuments

                End If

                '=== MyPictures
                If String.IsNullOrEmpty(_oldMyPicturesDirectory) Then
                    If shellMyPictures IsNot Nothing Then
                        SaveSetting("MOS", "Shell Folders", "My Pictures", shellMyPictures)
                    End If

                    Using actionKey As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("My Pictures", _myPicturesDirectory, RegistryValueKind.String)
                    End Using

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("My Pictures", _myPicturesDirectory, RegistryValueKind.String)
                    End Using

                    _oldMyPicturesDirectory = shellMyPictures
                End If

                ' The same pattern repeats for the remaining folders; from here IsNullOrEmpty is
                ' the test, so a whitespace-only saved original counts as present.
                If String.IsNullOrEmpty(_oldMyVideoDirectory) Then
                    If shellMyVideo IsNot Nothing Then
                        SaveSetting("MOS", "Shell Folders", "My Video", shellMyVideo)
                    End If

                    Using actionKey As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("My Video", _myVideoDirectory, RegistryValueKind.String)
                    End Using

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("My Video", _myVideoDirectory, RegistryValueKind.String)
                    End Using

                    _oldMyVideoDirectory = shellMyVideo
                End If

                ' Common folders are HKLM values, pointed at the same per-user redirected folders
                ' as the values above.
                If String.IsNullOrEmpty(_oldCommonDocumentsDirectory) Then
                    If commonShellDocuments IsNot Nothing Then
                        SaveSetting("MOS", "Shell Folders", "Common Documents", commonShellDocuments)
                    End If

                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("Common Documents", _myDocumentsDirectory, RegistryValueKind.String)
                    End Using

                    _oldCommonDocumentsDirectory = commonShellDocuments
                End If

                If String.IsNullOrEmpty(_oldCommonPicturesDirectory) Then
                    If commonShellPictures IsNot Nothing Then
                        SaveSetting("MOS", "Shell Folders", "CommonPictures", commonShellPictures)
                    End If

                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("CommonPictures", _myPicturesDirectory, RegistryValueKind.String)
                    End Using

                    _oldCommonPicturesDirectory = commonShellPictures
                End If

                If String.IsNullOrEmpty(_oldCommonVideoDirectory) Then
                    If commonShellVideo IsNot Nothing Then
                        SaveSetting("MOS", "Shell Folders", "CommonVideo", commonShellVideo)
                    End If

                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("CommonVideo", _myVideoDirectory, RegistryValueKind.String)
                    End Using

                    _oldCommonVideoDirectory = commonShellVideo
                End If

                '=== Set In Progress must always be user, policy based redirection not supported
                If String.IsNullOrEmpty(_oldUserMyDocumentsDirectory) Then
                    If userShellMyDocuments IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "Personal", userShellMyDocuments)
                    End If

                    ' User Shell Folders values are written as REG_EXPAND_SZ, under the legacy
                    ' name here and under a GUID name next.
                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("Personal", _myDocumentsDirectory, RegistryValueKind.ExpandString)
                    End Using

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        ' The GUID-named value gets the same path as Personal; restore sets both
                        ' from _oldUserMyDocumentsDirectory.
                        actionKey.SetValue("{F42EE2D3-909F-4907-8871-4C22FC0BF756}", _myDocumentsDirectory, RegistryValueKind.ExpandString)
                    End Using

                    _oldUserMyDocumentsDirectory = userShellMyDocuments
                End If

                If String.IsNullOrEmpty(_oldUserMyPicturesDirectory) Then
                    If userShellMyPictures IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "My Pictures", userShellMyPictures)
                    End If

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("My Pictures", _myPicturesDirectory, RegistryValueKind.ExpandString)
                    End Using

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("{0DDD015D-B06C-45D5-8C4C-F59713854639}", _myPicturesDirectory, RegistryValueKind.ExpandString)
                    End Using

                    _oldUserMyPicturesDirectory = userShellMyPictures
                End If

                If String.IsNullOrEmpty(_oldUserMyVideoDirectory) Then
                    If userShellMyVideo IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "My Video", userShellMyVideo)
                    End If

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("My Video", _myVideoDirectory, RegistryValueKind.ExpandString)
                    End Using

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("{35286A68-3C57-41A1-BBB1-0EAE73D76C95}", _myVideoDirectory, RegistryValueKind.ExpandString)
                    End Using

                    _oldUserMyVideoDirectory = userShellMyVideo
                End If

                ' 3D Objects has only the GUID-named value, with no legacy name.
                If String.IsNullOrEmpty(_oldUser3DObjectsDirectory) Then

                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("{31C0DD25-9439-4F12-BF41-7FF4EDA38722}", _my3DObjectsDirectory, RegistryValueKind.ExpandString)
                    End Using

                    If Not String.IsNullOrEmpty(userShell3DObjects) Then
                        _oldUser3DObjectsDirectory = userShell3DObjects
                    Else
                        ' An empty original becomes "DELETE", so restore removes the GUID-named
                        ' value instead of writing an empty path.
                        _oldUser3DObjectsDirectory = "DELETE"
                    End If

                    ' The saved setting keeps the raw original; when that is Nothing, nothing is
                    ' saved and only the field carries "DELETE".
                    If userShell3DObjects IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "3D Objects", userShell3DObjects)
                    End If

                End If

                If String.IsNullOrEmpty(_oldUserCommonDocumentsDirectory) Then
                    If commonUserShellDocuments IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "Common Documents", commonUserShellDocuments)
                    End If

                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("Common Documents", _myDocumentsDirectory, RegistryValueKind.ExpandString)
                    End Using

                    _oldUserCommonDocumentsDirectory = commonUserShellDocuments
                End If

                If String.IsNullOrEmpty(_oldUserCommonPicturesDirectory) Then
                    If commonUserShellPictures IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "CommonPictures", commonUserShellPictures)
                    End If

                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("CommonPictures", _myPicturesDirectory, RegistryValueKind.ExpandString)
                    End Using

                    _oldUserCommonPicturesDirectory = commonUserShellPictures
                End If

                If String.IsNullOrEmpty(_oldUserCommonVideoDirectory) Then
                    If commonUserShellVideo IsNot Nothing Then
                        SaveSetting("MOS", "User Shell Folders", "CommonVideo", commonUserShellVideo)
                    End If

                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue("CommonVideo", _myVideoDirectory, RegistryValueKind.ExpandString)
                    End Using

                    _oldUserCommonVideoDirectory = commonUserShellVideo
                End If

                '=== Explicitly get the Document path from the registry
                Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadSubTree)
                    ' Read after the redirect writes, so when the Personal block ran this is the
                    ' subst-drive documents folder, and the Normal.dot handling below works there.
                    _wordTemplateDirectory = CStr(sfreg.GetValue("Personal"))
                End Using

                '=== Create new desktop.ini files for the document directories
                Dim myDesktopPath As String()() = {
                    New String() {_myDocumentsDirectory, My.Resources.DocumentsDesktop},
                    New String() {_myPicturesDirectory, My.Resources.PicturesDesktop},
                    New String() {_myVideoDirectory, My.Resources.VideoDesktop},
                    New String() {_my3DObjectsDirectory, My.Resources.ThreeDObjectsDesktop}}
                ' Each folder gets its desktop.ini from the bundled resources only if it has none
                ' yet, so rerunning setup does not overwrite one.
                For idx As Integer = 0 To 3
                    Dim dirPath As String = myDesktopPath(idx)(0)
                    Dim dirDesktop As String = myDesktopPath(idx)(1)

                    ' CreateDirectory makes the folder on the subst drive, which lies inside
                    ' %TEMP%\MOS.
                    IO.Directory.CreateDirectory(dirPath)

                    Dim dirPathIni As String = IO.Path.Combine(dirPath, "desktop.ini")
                    If IO.File.Exists(dirPathIni) = False Then
                        File.WriteAllText(dirPathIni, dirDesktop, System.Text.Encoding.Unicode)
                        File.SetAttributes(dirPathIni, IO.FileAttributes.ReadOnly Or FileAttributes.Hidden Or FileAttributes.System)

                        ' Desktop.ini takes affect if the Read-only
                        Dim dInfo As IO.DirectoryInfo = New IO.DirectoryInfo(dirPath)
                        dInfo.Attributes = dInfo.Attributes Or IO.FileAttributes.ReadOnly

                    End If
                Next

                ' Normal.its holds the saved Normal.dot. If that backup already exists from an
                ' earlier run, the current Normal.dot is discarded; otherwise the current one
                ' becomes the backup. Either way no Normal.dot remains in the folder for the test,
                ' and restore moves the backup back.
                If File.Exists(IO.Path.Combine(_wordTemplateDirectory, "Normal.its")) Then
                    File.Delete(IO.Path.Combine(_wordTemplateDirectory, "Normal.dot"))
                ElseIf File.Exists(IO.Path.Combine(_wordTemplateDirectory, "Normal.dot")) Then
                    File.Move(IO.Path.Combine(_wordTemplateDirectory, "Normal.dot"), IO.Path.Combine(_wordTemplateDirectory, "Normal.its"))
                End If

                ' This ProfileScriptInterface is handed only to the AdditionalPolicies script,
                ' pointed at the redirected documents folder.
                Dim scriptInterface As New ProfileScriptInterface(veltadorStorage, sessionId, testContainer, formName, testLanguage, numStarts, engineCallback)
                scriptInterface.VirtualPath = _myDocumentsDirectory
                scriptInterface.DefaultContainer = testContainer

                '=== Update reg.exe policies necessary for test to run in the MOUS redirected Documents environment
                UpdateRegistryPoliciesForMOUS(veltadorStorage, testLanguage, numStarts - 1, _myDocumentsDirectory, _myPicturesDirectory, _myVideoDirectory, _my3DObjectsDirectory, testContainer, applicationBuildVersion, scriptInterface)


                '=== Retrieve "Local AppData" from the current Shell Folders
                Dim localAppDataPath As String
                ' Opened for writing, because a missing Local AppData value is filled in with the
                ' expanded default %USERPROFILE%\AppData\Local before use.
                Using sfreg As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    localAppDataPath = CStr(sfreg.GetValue("Local AppData"))
                    If String.IsNullOrWhiteSpace(localAppDataPath) Then
                        localAppDataPath = Environment.ExpandEnvironmentVariables("%USERPROFILE%\AppData\Local")
                        sfreg.SetValue("Local AppData", localAppDataPath, RegistryValueKind.String)
                    End If
                End Using
                ' Folder named by a fixed number under Local AppData; it is created when missing,
                ' otherwise emptied of its *.qat files so that each session starts without them.
                Dim qatPath As String = IO.Path.Combine(localAppDataPath, CStr(548026))
                If IO.Directory.Exists(qatPath) = False Then
                    Directory.CreateDirectory(qatPath)
                Else
                    Dim qatFiles As String() = Directory.GetFiles(qatPath, "*.qat")
                    If qatFiles.Length > 0 Then
                        For Each fileName As String In qatFiles
                            File.Delete(fileName)
                        Next
                    End If
                End If

                '=== Remove any PowerPoint broadcast registry key
                Using actionKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\PowerPoint\", True)
                    ' Removes the PowerPoint Broadcast subtree if present; restore does not bring
                    ' it back.
                    If actionKey IsNot Nothing Then
                        actionKey.DeleteSubKeyTree("Broadcast", False)
                    End If
                End Using

                ' myPrinter is replaced only with useMOSPrinter; otherwise the caller's reference
                ' is left as passed.
                If useMOSPrinter Then
                    LogDriver("Start SetupTestDeliveryPrinter")

                    ' Major.Minor of the running OS, in the form "major.minor", selects an
                    ' OS-specific driver resource that is tried before the generic one.
                    Dim osVersion As String = $"{Environment.OSVersion.Version.Major}.{Environment.OSVersion.Version.Minor}"
                    officeTestDeliveryPrinterName = GetResourceString(veltadorStorage, $"{OfficeConfigConainer}/16PrintDriver-{osVersion}", testLanguage, String.Empty)
                    If String.IsNullOrEmpty(officeTestDeliveryPrinterName) Then
                        ' Generic driver resource, used when no OS-specific one is found.
                        officeTestDeliveryPrinterName = GetResourceString(veltadorStorage, $"{OfficeConfigConainer}/16PrintDriver", testLanguage, String.Empty)

                        '=== If the name is still empty use the default driver
                        If String.IsNullOrEmpty(officeTestDeliveryPrinterName) Then
                            ' Last fallback when neither resource names a driver.
                            officeTestDeliveryPrinterName = "Microsoft XPS Document Writer v4"
                        End If
                    End If

                    '=== Create the mos print device
                    myPrinter = New MOSPrinter("Test Delivery Printer 2016", officeTestDeliveryPrinterName, capturePath)
                    LogDriver("End SetupTestDeliveryPrinter")
                End If

                LogDriver("End SetupDocumentRegistry")

                ' Runs last, so BeforeAppsLoad sees the fully redirected profile; the resource
                ' name uses a backslash, and a script that cannot be read is passed as Nothing and
                ' skipped.
                RunBeforeAppsLoadScript(GetResourceString(veltadorStorage, $"{testContainer}\_AppScripts.vbs", testLanguage, Nothing), veltadorStorage, testLanguage, sessionId, numStarts, testContainer, formName, engineCallback)

            Catch ex As Exception
                runException = ex
            End Try

            '=== If a runException was thrown as part of the setup activity restore the document registry to
            '=== the original setup
            If runException IsNot Nothing Then
                ' Forcing the count to 1 makes this restore do full cleanup even though the final
                ' increment never ran; a cleanup error is dropped, so the setup failure is what
                ' the caller sees.
                Try
                    '=== _totalSetupsCalled must = 1 for the call to RestoreDocumentRegistry work
                    _totalSetupsCalled = 1
                    RestoreDocumentRegistry(veltadorStorage, testLanguage, sessionId, numStarts, testContainer, formName)
                Catch
                End Try
                ' The increment below is skipped, so the count stays at 0 after a failed setup.
                Throw runException
            End If
        End If

        ' Runs for the first caller after a successful setup and for every nested caller; each of
        ' them needs a matching RestoreDocumentRegistry.
        _totalSetupsCalled += 1
    End Sub

    ''' <summary>
    ''' Reads a whole file that another process may still have open for writing, thanks to
    ''' FileShare.ReadWrite. An empty file gives an empty array through ReDim to -1, and a file over
    ''' Integer.MaxValue bytes makes Convert.ToInt32 throw OverflowException.
    ''' </summary>
    Friend Shared Function ReadFileToByteArray(ByVal path As String) As Byte()
        Dim documentData As Byte() = Nothing
        Using documentStream As FileStream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim dataLength As Int32 = Convert.ToInt32(documentStream.Length)
            ReDim documentData(dataLength - 1)
            documentStream.Read(documentData, 0, dataLength)
        End Using

        Return documentData
    End Function

    ''' <summary>
    ''' Undoes SetupDocumentRegistry once the setup count drops to 0, in this order: the
    ''' AfterAppsUnload script, Normal.dot, online content, every shell folder value, the default
    ''' printer, sign-in options, policies, the captured .reg values, desktop.ini files, the subst
    ''' drive and %TEMP%\MOS, and finally Explorer. Each restored value also has its SaveSetting
    ''' entry deleted and its field cleared, so a second restore finds nothing to undo.
    ''' </summary>
    Friend Shared Sub RestoreDocumentRegistry(ByVal veltadorStorage As IStorage, ByVal testLanguage As String, ByVal sessionId As String, ByVal numStarts As Integer, ByVal testContainer As String, ByVal formName As String)
        ' Decrement first; a call that leaves the count above 0 does nothing else, and an
        ' unmatched restore takes it below 0 and cleans nothing.
        _totalSetupsCalled -= 1
        '=== If we are not the last to call restore we skip
        If _totalSetupsCalled = 0 Then
            '=== Cleanup all created items

            If veltadorStorage IsNot Nothing Then
                ' Skipped when veltadorStorage is Nothing, as from ForceRegistryRestore, because
                ' the script is read from storage.
                RunAfterAppsUnloadScript(GetResourceString(veltadorStorage, $"{testContainer}\_AppScripts.vbs", testLanguage, Nothing), veltadorStorage, testLanguage, sessionId, numStarts, testContainer, formName, Nothing)
            End If


            LogDriver("Start RestoreDocumentRegistry")

            '=== Restore the original Normal.dot
            Try
                ' Only when a backup exists is the test's Normal.dot deleted and the backup moved
                ' back; errors are ignored so that the rest of the restore still runs.
                If File.Exists(IO.Path.Combine(_wordTemplateDirectory, "Normal.its")) Then
                    File.Delete(IO.Path.Combine(_wordTemplateDirectory, "Normal.dot"))
                    File.Move(IO.Path.Combine(_wordTemplateDirectory, "Normal.its"), IO.Path.Combine(_wordTemplateDirectory, "Normal.dot"))
                End If
            Catch
            End Try

            '=== Remove UseOnlineContent
            Try
                Using actionKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Common\Internet\", True)
                    If actionKey IsNot Nothing Then
                        ' DeleteValue with False ignores a missing value; setup had set it to 0.
                        actionKey.DeleteValue("UseOnlineContent", False)

                    End If
                End Using
            Catch
            End Try

            '=== Restore document directories
            Dim originalDrive As String = _myDocumentsDirectory.Substring(0, 1)

            '=== MyDocuments
            If _oldMyDocumentsDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                ' A saved original that itself points at the subst drive is mapped back under the
                ' user profile: with _substDrive "Q", "Q:\Documents" becomes
                ' "%USERPROFILE%\Documents" and is then expanded, since Shell Folders values are
                ' plain strings.
                _oldMyDocumentsDirectory = Environment.ExpandEnvironmentVariables(_oldMyDocumentsDirectory.Replace($"{_substDrive}:", "%USERPROFILE%"))
            End If

            If String.IsNullOrEmpty(_oldMyDocumentsDirectory) = False Then

                Using actionKey As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        ' Written back to both places that setup changed, the .DEFAULT profile and
                        ' HKCU.
                        actionKey.SetValue("Personal", _oldMyDocumentsDirectory, RegistryValueKind.String)
                    End If
                End Using

                Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("Personal", _oldMyDocumentsDirectory, RegistryValueKind.String)
                    End If
                End Using

                Try
                    ' The saved entry is removed once the value is back; a failure, such as an
                    ' entry that is already gone, is ignored.
                    DeleteSetting("MOS", "Shell Folders", "Personal")
                Catch
                End Try
                ' Cleared so that a later restore or setup does not act on it again.
                _oldMyDocumentsDirectory = String.Empty
            End If

            '=== MyPictures
            If _oldMyPicturesDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                ' Same subst-drive mapping as for Documents.
                _oldMyPicturesDirectory = Environment.ExpandEnvironmentVariables(_oldMyPicturesDirectory.Replace($"{_substDrive}:", "%USERPROFILE%"))
            End If

            If String.IsNullOrEmpty(_oldMyPicturesDirectory) = False Then

                Using actionKey As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("My Pictures", _oldMyPicturesDirectory, RegistryValueKind.String)
                    End If
                End Using

                Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("My Pictures", _oldMyPicturesDirectory, RegistryValueKind.String)
                    End If
                End Using

                Try
                    DeleteSetting("MOS", "Shell Folders", "My Pictures")
                Catch
                End Try
                _oldMyPicturesDirectory = String.Empty
            End If

            '=== My Video
            If _oldMyVideoDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                _oldMyVideoDirectory = Environment.ExpandEnvironmentVariables(_oldMyVideoDirectory.Replace($"{_substDrive}:", "%USERPROFILE%"))
            End If

            If String.IsNullOrEmpty(_oldMyVideoDirectory) = False Then

                Using actionKey As RegistryKey = Registry.Users.CreateSubKey(".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("My Video", _oldMyVideoDirectory, RegistryValueKind.String)
                    End If
                End Using

                Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("My Video", _oldMyVideoDirectory, RegistryValueKind.String)
                    End If
                End Using

                Try
                    DeleteSetting("MOS", "Shell Folders", "My Video")
                Catch
                End Try
                _oldMyVideoDirectory = String.Empty
            End If

            '=== User MyDocuments
            If _oldUserMyDocumentsDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                ' User Shell Folders values stay unexpanded, because the %USERPROFILE% form is
                ' written back as REG_EXPAND_SZ.
                _oldUserMyDocumentsDirectory = _oldUserMyDocumentsDirectory.Replace($"{_substDrive}:", "%USERPROFILE%")
            End If

            If String.IsNullOrEmpty(_oldUserMyDocumentsDirectory) = False Then

                Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        ' The legacy-named and GUID-named values both get the one original, as
                        ' setup wrote both.
                        actionKey.SetValue("Personal", _oldUserMyDocumentsDirectory, RegistryValueKind.ExpandString)
                        actionKey.SetValue("{F42EE2D3-909F-4907-8871-4C22FC0BF756}", _oldUserMyDocumentsDirectory, RegistryValueKind.ExpandString)
                    End If
                End Using

                Try
                    DeleteSetting("MOS", "User Shell Folders", "Personal")
                Catch
                End Try
                _oldUserMyDocumentsDirectory = String.Empty
            End If

            '=== User MyPictures
            If _oldUserMyPicturesDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                _oldUserMyPicturesDirectory = _oldUserMyPicturesDirectory.Replace($"{_substDrive}:", "%USERPROFILE%")
            End If

            If String.IsNullOrEmpty(_oldUserMyPicturesDirectory) = False Then

                Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("My Pictures", _oldUserMyPicturesDirectory, RegistryValueKind.ExpandString)
                        actionKey.SetValue("{0DDD015D-B06C-45D5-8C4C-F59713854639}", _oldUserMyPicturesDirectory, RegistryValueKind.ExpandString)
                    End If
                End Using

                Try
                    DeleteSetting("MOS", "User Shell Folders", "My Pictures")
                Catch
                End Try
                _oldUserMyPicturesDirectory = String.Empty
            End If

            '=== My User Video
            If _oldUserMyVideoDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                _oldUserMyVideoDirectory = _oldUserMyVideoDirectory.Replace($"{_substDrive}:", "%USERPROFILE%")
            End If

            If String.IsNullOrEmpty(_oldUserMyVideoDirectory) = False Then

                Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    If actionKey IsNot Nothing Then
                        actionKey.SetValue("My Video", _oldUserMyVideoDirectory, RegistryValueKind.ExpandString)
                        actionKey.SetValue("{35286A68-3C57-41A1-BBB1-0EAE73D76C95}", _oldUserMyVideoDirectory, RegistryValueKind.ExpandString)
                    End If
                End Using

                Try
                    DeleteSetting("MOS", "User Shell Folders", "My Video")
                Catch
                End Try
                _oldUserMyVideoDirectory = String.Empty
            End If

            '=== My User 3D Objects
            If _oldUser3DObjectsDirectory.StartsWith($"{_substDrive}:{IO.Path.DirectorySeparatorChar}", StringComparison.OrdinalIgnoreCase) Then
                _oldUser3DObjectsDirectory = _oldUser3DObjectsDirectory.Replace($"{_substDrive}:", "%USERPROFILE%")
            End If

            If String.IsNullOrEmpty(_oldUser3DObjectsDirectory) = False Then
                ' "DELETE" means no value existed before setup, so the GUID-named value is removed
                ' rather than written.
                If _oldUser3DObjectsDirectory.Equals("DELETE") = False Then
                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        If actionKey IsNot Nothing Then
                            actionKey.SetValue("{31C0DD25-9439-4F12-BF41-7FF4EDA38722}", _oldUser3DObjectsDirectory, RegistryValueKind.ExpandString)
                        End If
                    End Using
                Else
                    Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        If actionKey IsNot Nothing Then
                            ' False ignores a value that is already missing.
                            actionKey.DeleteValue("{31C0DD25-9439-4F12-BF41-7FF4EDA38722}", False)
                        End If
                    End Using
                End If

                Try
                    DeleteSetting("MOS", "User Shell Folders", "3D Objects")
                Catch
                End Try
                _oldUser3DObjectsDirectory = String.Empty
            End If

            '=== Restore the common document directories, kept by setup like the user's own
            For Each commonFolder As String() In {
                    New String() {"Shell Folders", "Common Documents", _oldCommonDocumentsDirectory},
                    New String() {"Shell Folders", "CommonPictures", _oldCommonPicturesDirectory},
                    New String() {"Shell Folders", "CommonVideo", _oldCommonVideoDirectory},
                    New String() {"User Shell Folders", "Common Documents", _oldUserCommonDocumentsDirectory},
                    New String() {"User Shell Folders", "CommonPictures", _oldUserCommonPicturesDirectory},
                    New String() {"User Shell Folders", "CommonVideo", _oldUserCommonVideoDirectory}}
                ' Each entry is {subkey, value name, original}, and empty originals are skipped.
                ' Shell Folders values go back as REG_SZ and User Shell Folders values as
                ' REG_EXPAND_SZ, the kinds setup used for its redirects.
                If String.IsNullOrEmpty(commonFolder(2)) = False Then
                    Using actionKey As RegistryKey = Registry.LocalMachine.CreateSubKey($"Software\Microsoft\Windows\CurrentVersion\Explorer\{commonFolder(0)}\", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        actionKey.SetValue(commonFolder(1), commonFolder(2), If(commonFolder(0) = "Shell Folders", RegistryValueKind.String, RegistryValueKind.ExpandString))
                    End Using

                    Try
                        ' The settings section matches the subkey name, as setup saved it.
                        DeleteSetting("MOS", commonFolder(0), commonFolder(1))
                    Catch
                    End Try
                End If
            Next
            ' The loop does not touch the fields themselves, so they are reset here.
            _oldCommonDocumentsDirectory = String.Empty
            _oldCommonPicturesDirectory = String.Empty
            _oldCommonVideoDirectory = String.Empty
            _oldUserCommonDocumentsDirectory = String.Empty
            _oldUserCommonPicturesDirectory = String.Empty
            _oldUserCommonVideoDirectory = String.Empty

            '=== Restore the default printer that the capture printer replaced
            Dim savedDefaultPrinter As String = GetSetting("MOS", "Setup", "DefaultPrinter", "")
            ' Acts only when a DefaultPrinter entry exists; setting the printer and deleting the
            ' entry share one Try, so a failure keeps the entry.
            If String.IsNullOrEmpty(savedDefaultPrinter) = False Then
                Try
                    Utilities.PrinterSettings.SetDefaultPrinter(savedDefaultPrinter)
                    DeleteSetting("MOS", "Setup", "DefaultPrinter")
                Catch
                End Try
            End If

            '=== Restore the Sign in options
            Dim signInOptions As String = GetSetting("MOS", "SignIn", "SignInOptions", "")
            Dim signInDefaultValue As UInteger = UInteger.MaxValue

            ' With no saved value, UInteger.MaxValue remains and the SignInOptions value is
            ' deleted, the same as for a saved "absent" marker; any other saved number is parsed
            ' with the invariant culture and written back as a DWORD, and text that does not parse
            ' throws.
            If String.IsNullOrEmpty(signInOptions) = False Then
                signInDefaultValue = UInteger.Parse(signInOptions, System.Globalization.CultureInfo.InvariantCulture)
            End If

            Using actionKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\16.0\Common\SignIn", RegistryKeyPermissionCheck.ReadWriteSubTree)
                If actionKey IsNot Nothing Then
                    If signInDefaultValue = UInteger.MaxValue Then
                        actionKey.DeleteValue("SignInOptions", False)
                    Else
                        actionKey.SetValue("SignInOptions", signInDefaultValue, RegistryValueKind.DWord)
                    End If
                End If

                Try
                    DeleteSetting("MOS", "SignIn", "SignInOptions")
                Catch
                End Try
            End Using

            ' The policy tree is removed after the per-folder values and before the captured .reg
            ' values are imported again.
            RemoveRegistryPoliciesForMOUS()

            '=== Restore the original reg.exe settings
            If String.IsNullOrEmpty(_registryRestoreString) = False Then
                ' The "~" marker means nothing was captured; only the saved entry is removed.
                If _registryRestoreString.Equals("~") = False Then
                    ' If regedit does not exit within 30 s, RunRegedit throws here, which ends the
                    ' restore before desktop.ini files, the subst drive and the temp folder are
                    ' handled.
                    RunRegedit(_registryRestoreString, "saved registry values")
                End If

                '=== Delete the reg.exe SaveList from the users Registry
                Try
                    DeleteSetting("MOS", "Registry", "Restore")
                Catch
                End Try
                _registryRestoreString = String.Empty
            End If

            '=== Remove any created files
            For Each dirName As String In {_myPicturesDirectory, _myVideoDirectory, _myDocumentsDirectory, _my3DObjectsDirectory}
                Dim dirInfo As New IO.DirectoryInfo(dirName)
                Dim dirPathIni As String = IO.Path.Combine(dirName, "desktop.ini")

                If dirInfo IsNot Nothing AndAlso
                           IO.File.Exists(dirPathIni) Then

                    ' The read-only flag that setup put on the folder is cleared before the file's
                    ' attributes are reset and the file is deleted; the folders themselves go with
                    ' the recursive delete of %TEMP%\MOS below.
                    dirInfo.Attributes = dirInfo.Attributes And Not FileAttributes.ReadOnly

                    '=== If Desktop.ini file exists set to have normal attributes
                    '=== and delete the file
                    File.SetAttributes(dirPathIni, IO.FileAttributes.Normal)
                    IO.File.Delete(dirPathIni)
                End If
            Next

            ' UnSubstDrive gets the first letter of _myDocumentsDirectory, which setup placed on
            ' the subst drive; if it fails, the Finally still deletes %TEMP%\MOS, the error is
            ' rethrown and Explorer is not restarted.
            Try
                '=== Remove Subst drive assignment 
                DirectoryTools.UnSubstDrive(originalDrive)
            Catch ex As Exception
                Throw
            Finally
                '=== Remove MOUS temp folder
                Dim documentFolder As String = IO.Path.Combine(IO.Path.GetTempPath, "MOS")
                Try
                    ' Recursive delete of the subst target; errors such as files still open are
                    ' ignored.
                    IO.Directory.Delete(documentFolder, True)

                Catch ex As Exception
                End Try
            End Try


            ' Runs after every registry value is back and the subst drive is gone.
            RestartExplorer()
            LogDriver("End RestoreDocumentRegistry")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Processes pending Windows messages once through DoEvents and returns without waiting.
    ''' </summary>
    Friend Shared Sub SafeSleep(Optional ByVal waitMilliseconds As UInteger = 1)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    '=== The method is used to clear the application from memory
    Friend Shared Sub ClearApplicationFromMemory(ByVal processId As Integer, ByVal processName As String)
        ' Kills the process with processId, retrying until GetProcessById throws because the
        ' process is gone, then kills every process named processName until none is left. Both
        ' phases share one 10-second window measured from the start, so a slow first phase leaves
        ' the second little or no time; any exception, including a failed Kill, ends the current
        ' phase.
        Dim lclActivated As Boolean = True
        Dim lcStartDateTime As DateTime = DateTime.UtcNow


        Dim Process2Close_List As Process()
        Do
            Try
                Process.GetProcessById(processId).Kill()
                ' No real delay happens between attempts; the loop repeats until the process is
                ' gone or 10 s pass.
                SafeSleep()

            Catch ex As Exception
                lclActivated = False
            End Try
        Loop While lclActivated And (Date.UtcNow - lcStartDateTime).TotalSeconds < 10

        ' Still True here only when the 10 s ran out while the process was still found, so one
        ' last kill is tried.
        If lclActivated Then
            Try
                Process.GetProcessById(processId).Kill()
            Catch ex As Exception

            End Try
        End If

        processId = 0

        lclActivated = True
        Do
            Try
                Process2Close_List = Process.GetProcessesByName(processName)
                ' Each pass kills all current matches; the loop ends when a lookup finds none.
                If Process2Close_List.Count > 0 Then
                    For Each p As Process In Process2Close_List
                        p.Kill()
                        SafeSleep()
                    Next p
                Else
                    lclActivated = False
                End If
            Catch ex As Exception
                ' Any error, e.g. a process exiting between lookup and Kill, ends this phase.
                lclActivated = False
            End Try
        Loop While lclActivated And (Date.UtcNow - lcStartDateTime).TotalSeconds < 10
    End Sub

    ''' <summary>
    ''' Closes visible, dialog-like windows from the hooked window list that belong to another
    ''' process and are not officeWindow or a main application frame. Each window goes through
    ''' escalating steps: an Esc press by message, Esc typed while it is in front, its default or
    ''' Yes button through WM_COMMAND, then WM_CLOSE. Passes repeat while some window was acted on,
    ''' up to the starting window count plus 2; reaching that last pass counts as failure, whatever
    ''' the pass found.
    ''' </summary>
    Friend Shared Function DestroyOfficeDialogs(ByVal openWindows As Dictionary(Of IntPtr, WindowHookEventArgs), ByVal officeWindow As IntPtr, ByVal appSpecificDestroy As ApplicationSpecificDestroy, ByVal veltadorStorage As IStorage, ByVal testLanguage As String, Optional blnReturnOnError As Boolean = False) As Boolean
        Dim lastWindow As IntPtr
        Dim lastClosedWindow As IntPtr

        LogDriver("Start MOS-DestroyOfficeDialogs")
        Try
            Dim windowsDestroyed As Boolean
            Dim defaultButton As IntPtr
            Dim yesButton As IntPtr
            Dim windowIndex As Long
            Dim loopIndex As Integer
            ' Windows of this process, such as the test's own dialogs, are never targets.
            Dim currentProcessId As Integer = Process.GetCurrentProcess.Id
            Dim windowProcessId As Integer = 0
            Dim windowProcessThread As Long = 0
            ' Budget for the blocking WM_KEYUP send; after one send times out it drops to 100 ms
            ' for the rest of the call, so a single hung window does not stall every later one for
            ' 10 s.
            Dim windowsClosedTimeout As Integer = 10000
            Dim maxLoopIndex As Integer = 0

            '=== Set the floater dialogue and main window to the foreground
            WindowHookNet.Instance.FireWindowThread()
            SafeSleep()

            Dim windowsToCheck As New List(Of WindowHookEventArgs)(openWindows.Values)
            ' Example: 3 windows at the start give a cap of 5 passes, and a fifth pass means
            ' failure; the window list itself is re-read on every pass.
            maxLoopIndex = windowsToCheck.Count + 2
            loopIndex = 0

            Do
                '=== Set the active window
                loopIndex += 1

                Dim currentThreadId As Integer = Thread.CurrentThread.ManagedThreadId
                ' Attach input, SetForegroundWindow, detach: the pattern used here and below
                ' whenever a window is put in front.
                Dim officeWindowThreadId As Integer = WinAPI.GetWindowThreadProcessId(officeWindow, windowProcessThread)
                WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, True)
                WinAPI.SetForegroundWindow(officeWindow)
                WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, False)

                WindowHookNet.Instance.FireWindowThread()
                SafeSleep()

                '=== Get the list of windows to work on
                windowsToCheck = New List(Of WindowHookEventArgs)(openWindows.Values)


                '=== Remove windows that are hidden, that are the office window or that belong to our own process
                windowIndex = windowsToCheck.Count
                ' Reset on each pass; any step taken on a window below sets it and earns another
                ' pass.
                windowsDestroyed = False
                If windowIndex > 0 Then

                    ' Walks from the end, so RemoveAt never shifts an entry that has not been
                    ' visited yet.
                    windowIndex -= 1
                    Do
                        If WinAPI.IsWindowVisible(windowsToCheck(windowIndex).Handle) = False OrElse
                            windowsToCheck(windowIndex).Handle = officeWindow Then
                            '=== Only close visible windows that are not the Main Office window
                            windowsToCheck.RemoveAt(windowIndex)
                        Else
                            WinAPI.GetWindowThreadProcessId(windowsToCheck(windowIndex).Handle, windowProcessId)
                            If windowProcessId = currentProcessId Then
                                '=== We don't want to close our own dialog for completing a test!!!
                                windowsToCheck.RemoveAt(windowIndex)
                            Else

                                Dim bIsWindowCloaked As Boolean = False
                                ' DWM reports through the Boolean whether the window is cloaked,
                                ' that is present but not shown; cloaked windows are not targets.
                                WinAPI.DwmGetWindowAttribute(windowsToCheck(windowIndex).Handle, WinAPI.DWMWINDOWATTRIBUTE.Cloaked, bIsWindowCloaked, Marshal.SizeOf(bIsWindowCloaked))

                                If bIsWindowCloaked Then
                                    '=== The window is cloaked we should ignore it
                                    windowsToCheck.RemoveAt(windowIndex)
                                Else
                                    Dim className As String = WindowHookNet.GetClassName(windowsToCheck(windowIndex).Handle)
                                    ' Windows without a class name, or of class
                                    ' ApplicationFrameWindow, are never targets.
                                    If String.IsNullOrEmpty(className) OrElse className.Equals("ApplicationFrameWindow") Then
                                        windowsToCheck.RemoveAt(windowIndex)
                                    End If
                                End If
                            End If
                        End If

                        windowIndex -= 1
                    Loop While windowIndex >= 0
                End If

                '=== If there are windows left to close
                windowIndex = windowsToCheck.Count
                If windowIndex > 0L Then

                    windowIndex -= 1
                    Do

                        Dim wclass As String
                        WinAPI.GetWindowThreadProcessId(windowsToCheck(windowIndex).Handle, windowProcessId)
                        '=== Check if the window may be a critical window for the Office Application.  If it
                        '=== not then try to close it
                        wclass = WindowHookNet.GetClassName(windowsToCheck(windowIndex).Handle).ToUpperInvariant

                        ' Main application frames and the desktop are never closed; an
                        ' RCTRL_RENWND32 window is a target only when it has a direct #32770
                        ' dialog child.
                        Select Case wclass
                            Case "OPUSAPP", "PROGMAN", "INTERNET EXPLORER_HIDDEN", "XLMAIN", "PPTFRAMECLASS", "OMAIN"
                                '=== Don't process this window but continue checking the next window
                                windowIndex -= 1
                                ' When the skipped window is at index 0, the decrement leaves -1,
                                ' so the Continue is not taken; the guard below then blocks any
                                ' action, the focus step still runs, and the second decrement ends
                                ' the loop.
                                If windowIndex >= 0L Then Continue Do
                            Case "RCTRL_RENWND32"
                                If WinAPI.FindDirectChildWindow(windowsToCheck(windowIndex).Handle, "#32770", "").Equals(IntPtr.Zero) Then
                                    '=== No dialog child, continue checking the next window
                                    windowIndex -= 1
                                    If windowIndex >= 0L Then Continue Do
                                End If
                        End Select

                        ' Acts only on a real index whose handle still names a window; an earlier
                        ' step may already have closed it.
                        If windowIndex >= 0L AndAlso WinAPI.IsWindow(windowsToCheck(windowIndex).Handle) Then
                            Try
                                '=== Send an escape key down (WM_KEYDOWN) and key up (WM_KEYUP) to the window
                                WinAPI.PostMessage(windowsToCheck.Item(windowIndex).Handle, &H100UI, New IntPtr(27), New IntPtr(&H401B0001))
                                If Not RunActionWithTimeout(Sub() WinAPI.SendMessage(windowsToCheck(windowIndex).Handle, &H101UI, New IntPtr(27), New IntPtr(&HC01B0001)), windowsClosedTimeout) Then
                                    ' After the first timeout, every later send gets only 100 ms.
                                    windowsClosedTimeout = 100
                                End If
                            Catch
                            End Try

                            '=== Verify that if the window is not closed that a specific set of escape messages are sent to the window
                            If WinAPI.IsWindow(windowsToCheck(windowIndex).Handle) Then
                                ' Second step, only if the window survived: bring it to the front
                                ' and type Esc through SendKeysA, key down then key up.
                                windowProcessThread = 0
                                officeWindowThreadId = WinAPI.GetWindowThreadProcessId(windowsToCheck(windowIndex).Handle, windowProcessThread)
                                WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, True)
                                WinAPI.SetForegroundWindow(windowsToCheck(windowIndex).Handle)
                                WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, False)

                                WinAPI.SendKeysA(27S, True)
                                WinAPI.SendKeysA(27S, False)

                                If WinAPI.IsWindow(windowsToCheck(windowIndex).Handle) Then
                                    ' A window that is also the last one handled, typically the
                                    ' same window on the next pass, skips the buttons and goes
                                    ' straight to WM_CLOSE.
                                    If lastWindow <> windowsToCheck(windowIndex).Handle Then
                                        '=== Press the default button, then the Yes button, otherwise close the window (WM_COMMAND / WM_CLOSE)
                                        defaultButton = WinAPI.GetDlgItem(windowsToCheck(windowIndex).Handle, CType(0, WinAPI.DialogBoxCommandID))
                                        If WinAPI.IsWindowEnabled(defaultButton) Then
                                            Try
                                                ' Posting returns at once; whether the dialog closed
                                                ' is seen only on a later pass.
                                                WinAPI.PostMessage(windowsToCheck(windowIndex).Handle, &H111UI, New IntPtr(0), defaultButton)
                                            Catch
                                            End Try
                                            windowsDestroyed = True
                                        Else
                                            yesButton = WinAPI.GetDlgItem(windowsToCheck(windowIndex).Handle, WinAPI.DialogBoxCommandID.IDYES)
                                            If WinAPI.IsWindowEnabled(yesButton) Then
                                                Try
                                                    WinAPI.PostMessage(windowsToCheck(windowIndex).Handle, &H111UI, New IntPtr(6), yesButton)
                                                Catch
                                                End Try
                                                windowsDestroyed = True
                                            ElseIf lastClosedWindow <> windowsToCheck(windowIndex).Handle Then
                                                Try
                                                    WinAPI.PostMessage(windowsToCheck(windowIndex).Handle, &H10UI, IntPtr.Zero, IntPtr.Zero)
                                                Catch
                                                End Try
                                                lastClosedWindow = windowsToCheck(windowIndex).Handle
                                                windowsDestroyed = True
                                            End If
                                        End If
                                    ElseIf lastClosedWindow <> windowsToCheck(windowIndex).Handle Then
                                        Try
                                            WinAPI.PostMessage(windowsToCheck(windowIndex).Handle, &H10UI, IntPtr.Zero, IntPtr.Zero)
                                        Catch
                                        End Try
                                        lastClosedWindow = windowsToCheck(windowIndex).Handle
                                        windowsDestroyed = True
                                    End If
                                Else
                                    ' Typing Esc into the front window closed it.
                                    windowsDestroyed = True
                                End If
                            Else
                                '=== The window CloseMessage was successfully received and the window is now destroyed
                                windowsDestroyed = True
                            End If
                            ' Remembered so that the next attempt at the same handle skips the
                            ' button presses.
                            lastWindow = windowsToCheck(windowIndex).Handle
                        End If

                        '=== Set the focus to the office window
                        officeWindowThreadId = WinAPI.GetWindowThreadProcessId(officeWindow, windowProcessThread)
                        WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, True)
                        WinAPI.SetForegroundWindow(officeWindow)
                        WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, False)

                        SafeSleep()

                        windowIndex -= 1
                    Loop Until windowIndex <= -1L

                    ' Nothing was acted on in this pass: the application hook gets a turn, then
                    ' the list is checked again, and a remaining dialog-like window marks the pass
                    ' as productive so the outer loop tries once more.
                    If windowsDestroyed = False Then
                        If appSpecificDestroy IsNot Nothing Then
                            appSpecificDestroy.Invoke()
                        End If

                        ' The hook list is refreshed before the check, so it sees windows opened
                        ' or closed since the snapshot.
                        WindowHookNet.Instance.FireWindowThread()
                        SafeSleep()

                        '=== Check whether any possible dialog remains open
                        windowsToCheck = New List(Of WindowHookEventArgs)(openWindows.Values)
                        windowIndex = windowsToCheck.Count
                        windowIndex -= 1
                        Do While windowIndex >= 0L
                            WinAPI.GetWindowThreadProcessId(windowsToCheck(windowIndex).Handle, windowProcessId)
                            ' Same tests as the filter above except the cloak and empty-class
                            ' checks; an unknown class, or an RCTRL_RENWND32 with a #32770 child,
                            ' stops the scan at that index.
                            If WinAPI.IsWindowVisible(windowsToCheck(windowIndex).Handle) AndAlso windowProcessId <> currentProcessId AndAlso windowsToCheck(windowIndex).Handle <> officeWindow Then
                                Dim remainingClass As String = WindowHookNet.GetClassName(windowsToCheck(windowIndex).Handle).ToUpperInvariant
                                Select Case remainingClass
                                    Case "OPUSAPP", "PROGMAN", "INTERNET EXPLORER_HIDDEN", "XLMAIN", "PPTFRAMECLASS", "OMAIN"
                                        '=== Not a dialog, continue checking the next window
                                    Case "RCTRL_RENWND32"
                                        If Not WinAPI.FindDirectChildWindow(windowsToCheck(windowIndex).Handle, "#32770", "").Equals(IntPtr.Zero) Then
                                            Exit Do
                                        End If
                                    Case Else
                                        Exit Do
                                End Select
                            End If

                            windowIndex -= 1
                        Loop

                        ' windowIndex stays at 0 or above only when Exit Do found such a window.
                        If windowIndex >= 0L Then
                            windowsDestroyed = True
                        End If
                    End If
                End If
                '=== Continue while windows are being closed and the loop limit has not been reached
            Loop While windowsDestroyed And loopIndex < maxLoopIndex


            '=== Check that there are no more windows that could be dialogs that we could not close

            If loopIndex >= maxLoopIndex Then
                ' blnReturnOnError chooses between a localized exception and a False result once
                ' the passes are used up.
                If blnReturnOnError = False Then
                    ' The message text comes from the OfficeConfig/MsgDriverError resource in the
                    ' test language, with the English text as fallback.
                    Dim msgDriverError As String = GetResourceString(veltadorStorage, $"{OfficeConfigConainer}/MsgDriverError", testLanguage, "Unable to close windows in DestroyOfficeDialogs.")
                    LogDriver($"Error MOS-DestroyOfficeDialogs - {msgDriverError}")
                    Throw New Exception(msgDriverError)
                Else
                    LogDriver("End MOS-DestroyOfficeDialogs - Failed")
                    Return False
                End If
            End If

        Catch ex As Exception
            ' Errors from window calls are handled the same way: rethrown unless blnReturnOnError
            ' asks for False.
            If blnReturnOnError = False Then
                LogDriver($"Error MOS-DestroyOfficeDialogs - {ex.Message}")
                Throw
            Else
                LogDriver("End MOS-DestroyOfficeDialogs - Failed")
                Return False
            End If
        End Try

        LogDriver("End MOS-DestroyOfficeDialogs")
        Return True
    End Function
#Region "Document File locations"

    ''' <summary>
    ''' Returns the media resource bytes for urid, or the PNG bytes of defaultResource when the
    ''' storage lookup yields Nothing or throws.
    ''' </summary>
    Private Shared Function GetRecoveryImage(ByVal veltadorStorage As IStorage, ByVal urid As String, ByVal language As String, ByVal defaultResource As Bitmap) As Byte()
        Dim resource As Byte() = GetResourceMedia(veltadorStorage, urid, language, Nothing)

        If resource Is Nothing Then
            resource = ImageToByte2(defaultResource)
        End If

        Return resource
    End Function

    Friend Shared Sub SetLastTickCount(ByVal engineCallback As EngineCallbackSub)
        ' Commands go to the engine as an object array whose first element names the action.
        engineCallback.Invoke(New Object() {"SetLastTickCount"})
    End Sub

    Friend Shared Sub ShowOfficeRecoveredDialog(ByVal engineCallback As EngineCallbackSub)
        ' Sends the engine the "ShowGraphicMessage" command for the "Recovered" graphic.
        engineCallback.Invoke(New Object() {"ShowGraphicMessage", "Recovered"})
    End Sub

    Friend Shared Sub ShowOfficeRecoveryDialog(ByVal engineCallback As EngineCallbackSub)
        ' Each call shows the message for the current level and moves one level on; from Level3 on
        ' no message is shown and the level becomes Force. Example: three calls starting at
        ' DetectingDialogs show Dialog1, Dialog2 and Recovering, leaving Level3.
        Select Case RecoveryLevel
            Case RecoveryLevels.DetectingDialogs
                engineCallback.Invoke(New Object() {"ShowGraphicMessage", "Dialog1"})
                RecoveryLevel = RecoveryLevels.Level1

            Case RecoveryLevels.Level1
                engineCallback.Invoke(New Object() {"ShowGraphicMessage", "Dialog2"})
                RecoveryLevel = RecoveryLevels.Level2

            Case RecoveryLevels.Level2
                engineCallback.Invoke(New Object() {"ShowGraphicMessage", "Recovering"})
                RecoveryLevel = RecoveryLevels.Level3

            Case Else
                RecoveryLevel = RecoveryLevels.Force
        End Select

    End Sub

    ''' <summary>
    ''' Encodes the image as PNG in memory and returns the bytes, whatever format the source had.
    ''' </summary>
    Public Shared Function ImageToByte2(ByVal img As Image) As Byte()
        Using imageStream As New MemoryStream()
            img.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png)
            Return imageStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Filters the list in place, from the end so that removals skip nothing. It keeps visible,
    ''' uncloaked windows with a class name other than ApplicationFrameWindow that are not
    ''' officeWindow and not owned by this process. With a nonzero officeProcessId only that
    ''' process's windows stay; with 0, windows of any other process are kept.
    ''' </summary>
    Private Shared Sub RemoveUnnecessaryWindows(ByVal windowsToCheck As List(Of WindowHookEventArgs), ByVal officeWindow As IntPtr, ByVal officeProcessId As Int32, ByVal currentProcessId As Int32)
        Dim windowIndex As Integer = windowsToCheck.Count
        Dim windowProcessId As Integer = 0

        If windowIndex > 0 Then
            windowIndex -= 1
            Do
                If WinAPI.IsWindowVisible(windowsToCheck(windowIndex).Handle) = False OrElse
                        windowsToCheck(windowIndex).Handle = officeWindow Then
                    '=== Only close visible windows that are not the Main Office window
                    windowsToCheck.RemoveAt(windowIndex)
                Else
                    WinAPI.GetWindowThreadProcessId(windowsToCheck(windowIndex).Handle, windowProcessId)
                    If (officeProcessId <> 0 AndAlso windowProcessId <> officeProcessId) OrElse
                    (windowProcessId = currentProcessId) Then
                        '=== The window belongs to another process or to our own process
                        windowsToCheck.RemoveAt(windowIndex)
                    Else

                        Dim bIsWindowCloaked As Boolean = False
                        WinAPI.DwmGetWindowAttribute(windowsToCheck(windowIndex).Handle, WinAPI.DWMWINDOWATTRIBUTE.Cloaked, bIsWindowCloaked, Marshal.SizeOf(bIsWindowCloaked))

                        If bIsWindowCloaked Then
                            '=== The window is cloaked we should ignore it
                            windowsToCheck.RemoveAt(windowIndex)
                        Else
                            Dim className As String = WindowHookNet.GetClassName(windowsToCheck(windowIndex).Handle)
                            If String.IsNullOrEmpty(className) OrElse className.Equals("ApplicationFrameWindow") Then
                                windowsToCheck.RemoveAt(windowIndex)
                            End If
                        End If
                    End If
                End If

                windowIndex -= 1
            Loop While windowIndex >= 0
        End If
    End Sub

    ''' <summary>
    ''' Detects MOS Dialogs and returns true if a dialog detected
    ''' </summary>
    Friend Shared Function DetectOfficeDialogs(ByVal openWindows As Dictionary(Of IntPtr, WindowHookEventArgs), ByVal officeWindow As IntPtr, ByVal officeProcessId As Int32) As Boolean
        ' Uses the same class rules as DestroyOfficeDialogs but only looks: the first window that
        ' is not a main frame, or an RCTRL_RENWND32 with a #32770 child, returns True. Any
        ' exception also returns True, so a failed check reads as a dialog being present.
        LogDriver("Start MOS-DetectOfficeDialogs")

        Try
            Dim currentProcessId As Integer = Process.GetCurrentProcess.Id
            Dim windowProcessId As Integer = 0
            Dim windowProcessThread As Long = 0

            '=== Set the active window
            Dim currentThreadId As Integer = Thread.CurrentThread.ManagedThreadId

            ' The office window is put in front and the hook list refreshed before the snapshot,
            ' as in DestroyOfficeDialogs.
            Dim officeWindowThreadId As Integer = WinAPI.GetWindowThreadProcessId(officeWindow, windowProcessThread)
            WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, True)
            WinAPI.SetForegroundWindow(officeWindow)
            WinAPI.AttachThreadInput(currentThreadId, officeWindowThreadId, False)

            WindowHookNet.Instance.FireWindowThread()
            SafeSleep()

            '=== Get the list of windows to work on
            Dim windowsToCheck As New List(Of WindowHookEventArgs)(openWindows.Values)

            '=== Remove windows that don't belong, that are not visible or that are hidden
            RemoveUnnecessaryWindows(windowsToCheck, officeWindow, officeProcessId, currentProcessId)

            ' Walks from the last window; the first match ends the search.
            Dim windowIndex As Long = windowsToCheck.Count
            If windowIndex > 0L Then

                windowIndex -= 1
                Do
                    Dim wclass As String
                    WinAPI.GetWindowThreadProcessId(windowsToCheck(windowIndex).Handle, windowProcessId)
                    '=== Check if the window may be a critical window for the Office Application
                    wclass = WindowHookNet.GetClassName(windowsToCheck(windowIndex).Handle).ToUpperInvariant
                    Select Case wclass
                        Case "OPUSAPP", "PROGMAN", "INTERNET EXPLORER_HIDDEN", "XLMAIN", "PPTFRAMECLASS", "OMAIN"
                            '=== Don't process this window but continue checking the next window
                        Case "RCTRL_RENWND32"
                            If WinAPI.FindDirectChildWindow(windowsToCheck(windowIndex).Handle, "#32770", "").Equals(IntPtr.Zero) Then
                                '=== No dialog child, continue checking the next window
                            Else
                                LogDriver("End MOS-DetectOfficeDialogs (True)")
                                Return True
                            End If
                        Case Else
                            LogDriver("End MOS-DetectOfficeDialogs (True)")
                            Return True
                    End Select

                    windowIndex -= 1
                Loop While windowIndex >= 0L

            End If

        Catch ex As Exception
            LogDriver($"Error: {ex.Message}")
            LogDriver("End MOS-DetectOfficeDialogs (True)")
            Return True
        End Try

        LogDriver("End MOS-DetectOfficeDialogs (False)")
        Return False
    End Function
#End Region

#Region "Support File Types"

    ''' <summary>
    ''' Turns a file name into its full path in the redirected folder that matches its type, and
    ''' reports that type. The media type before "/" in the content type decides: "image" goes to
    ''' Pictures as "Image", "video" to Videos as "Video", and 3D model extensions to 3D Objects
    ''' while staying "Document"; everything else goes to Documents. Example: "chart.png" with
    ''' content type "image/png" becomes _myPicturesDirectory\chart.png.
    ''' </summary>
    Friend Shared Sub GetDocumentFilenameAndType(ByRef documentFilename As String, ByRef fileType As String)
        Dim contentType As String = VELTADOR.PublicUtility.GetContentType(IO.Path.GetExtension(documentFilename).ToLowerInvariant)
        ' A content type without "/" gives -1 here, and Substring then throws
        ' ArgumentOutOfRangeException.
        Dim typeLen As Integer = contentType.IndexOf("/", StringComparison.Ordinal)
        Dim mediaType As String = contentType.Substring(0, typeLen)

        fileType = "Document"
        Select Case mediaType
            Case "image"
                fileType = "Image"
                ' Path.Combine returns documentFilename unchanged when it is already rooted.
                documentFilename = IO.Path.Combine(_myPicturesDirectory, documentFilename)
                Exit Sub

            Case "video"
                fileType = "Video"
                documentFilename = IO.Path.Combine(_myVideoDirectory, documentFilename)
                Exit Sub

            Case Else
                Dim lclExt As String = IO.Path.GetExtension(documentFilename)
                If lclExt IsNot Nothing Then
                    Select Case lclExt.ToLowerInvariant
                        ' 3D extensions are matched case-insensitively; fileType keeps its
                        ' "Document" value for them.
                        Case ".fbx", ".obj", ".3mf", ".ply", ".stl", ".glb"
                            documentFilename = IO.Path.Combine(_my3DObjectsDirectory, documentFilename)

                            Exit Sub
                        Case Else
                            documentFilename = IO.Path.Combine(_myDocumentsDirectory, documentFilename)
                    End Select
                Else
                    documentFilename = IO.Path.Combine(_myDocumentsDirectory, documentFilename)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Deletes files matching *.extension, with the extension given without its dot, in the folder
    ''' itself but not in subfolders. A missing folder does nothing, and files that cannot be
    ''' deleted stay. With a three-letter extension, Directory.GetFiles also matches longer
    ''' extensions that start with it, so "doc" also finds .docx files.
    ''' </summary>
    Public Shared Sub DeleteFilesInPathByExtension(ByVal pathToDelete As String, ByVal [extension] As String)
        If Directory.Exists(pathToDelete) Then
            Dim folderFiles As String() = Directory.GetFiles(pathToDelete, $"*.{[extension]}", SearchOption.TopDirectoryOnly)
            For Each fileName As String In folderFiles
                Try
                    IO.File.Delete(fileName)
                Catch ex As Exception
                    '=== Unable to delete file
                End Try

            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Restores the in-progress documents by extracting the encrypted project zip into rootPath,
    ''' after settling which copy to trust. The "~"-prefixed copy next to projectFile is what the
    ''' save helpers write before replacing the original: a valid one wins and replaces projectFile,
    ''' and an invalid one is deleted. Returns True only when a zip was extracted; any error is
    ''' logged and gives False.
    ''' </summary>
    Friend Shared Function UnpackageProjectFiles(ByVal projectFile As String, ByVal projectName As String, ByVal rootPath As String) As Boolean
        Dim success As Boolean = False
        Try

            ' Example: C:\Work\proj.zip has the temp copy C:\Work\~proj.zip.
            Dim tempZipFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(projectFile), $"~{IO.Path.GetFileName(projectFile)}")
            Dim tempZipFileExists As Boolean = IO.File.Exists(tempZipFile)
            Dim projectZipFileExists As Boolean = IO.File.Exists(projectFile)

            '=== Verify the temp zip file is a valid zip file
            If tempZipFileExists = True AndAlso ZipFile.IsZipFile(tempZipFile) = False Then
                LogDriver($"Invalid Temp Zip File, Deleting - {tempZipFile}")
                tempZipFileExists = False
                ' An invalid temp copy is deleted so that it cannot replace a good project file.
                IO.File.Delete(tempZipFile)
            End If

            If projectZipFileExists Then
                '=== Verify the projectZipFile is a valid zip file
                If tempZipFileExists = True OrElse
               ZipFile.IsZipFile(projectFile) = False Then
                    ' Reached when a valid temp copy exists, which replaces the project below, or
                    ' when the project file is not a valid zip.
                    LogDriver($"Invalid Project Zip File, Deleting - {projectFile}")
                    IO.File.Delete(projectFile)
                    projectZipFileExists = False
                End If
            End If

            '=== If the tempZipFile Exists replace the project Zip File
            If tempZipFileExists Then
                LogDriver($"Restoring Temp Zip File To Project - {projectFile}")
                ' File.Move cannot overwrite, which is why projectFile was deleted above.
                IO.File.Move(tempZipFile, projectFile)
                projectZipFileExists = True
            End If

            '=== If the project does not contain a ZipFile skip the logic to unpackage the data
            If projectZipFileExists Then
                LogDriver($"Start Restoring In Progress Documents - {projectName}")

                ' The password is decrypted from _zipLock on each call and used to read the
                ' entries.
                Dim validatedPassword As String = BRIDATOR.Data.EncryptionHelper.DecryptWithALP(_zipLock)

                Using projectZip As New ZipFile(projectFile)
                    ' UTF-8 entry names, the same settings the packaging helpers use when writing.
                    projectZip.AlternateEncoding = System.Text.Encoding.UTF8
                    projectZip.AlternateEncodingUsage = ZipOption.Always
                    projectZip.Password = validatedPassword
                    projectZip.Encryption = EncryptionAlgorithm.WinZipAes256
                    ' Existing files under rootPath are overwritten without prompting.
                    projectZip.ExtractAll(rootPath, ExtractExistingFileAction.OverwriteSilently)
                End Using
                LogDriver($"End Restoring In Progress Documents - {projectName}")
                success = True
            End If

        Catch ex As Exception
            success = False
            LogError(ex.Message)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Promotes the temp copy: when tempZipFile exists, it replaces originalZipFile, after deleting
    ''' that file because File.Move does not overwrite; with no temp copy, nothing changes.
    ''' </summary>
    Friend Shared Sub RenameToOriginalFile(ByVal tempZipFile As String, ByVal originalZipFile As String)
        Dim tempZipFileExists As Boolean = IO.File.Exists(tempZipFile)

        If IO.File.Exists(originalZipFile) Then
            If tempZipFileExists = True Then
                IO.File.Delete(originalZipFile)
            End If
        End If

        If tempZipFileExists = True Then
            IO.File.Move(tempZipFile, originalZipFile)
        End If
    End Sub

    ''' <summary>
    ''' Writes every non-hidden file under rootPath, recursively, into the project zip through a
    ''' temp copy, so projectFile stays intact until the new zip is saved and RenameToOriginalFile
    ''' swaps it in. With no projectFile, new ZipFile on the missing temp path starts an empty
    ''' archive that Save creates. Entry names drop everything up to the first backslash, so
    ''' Q:\Documents\a.docx is stored as Documents\a.docx.
    ''' </summary>
    Friend Shared Sub PackageProjectFiles(ByVal projectFile As String, ByVal rootPath As String, Optional ByVal excludedExtensions As String() = Nothing)
        Dim validatedPassword As String = BRIDATOR.Data.EncryptionHelper.DecryptWithALP(_zipLock)

        ' Same "~" naming that UnpackageProjectFiles treats as the newer copy after an
        ' interruption.
        Dim tempZipFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(projectFile), $"~{IO.Path.GetFileName(projectFile)}")

        If IO.File.Exists(projectFile) Then
            ' File.Copy does not overwrite, so a "~" copy left behind by an interrupted run makes
            ' it throw IOException.
            IO.File.Copy(projectFile, tempZipFile)
        End If

        Using projectZip As New ZipFile(tempZipFile)
            projectZip.AlternateEncoding = System.Text.Encoding.UTF8
            projectZip.AlternateEncodingUsage = ZipOption.Always
            projectZip.Password = validatedPassword
            projectZip.Encryption = EncryptionAlgorithm.WinZipAes256

            ' Recursive listing of rootPath, taken once as an array before any entry is written.
            Dim fileList As String() = Directory.GetFiles(rootPath, "*.*", SearchOption.AllDirectories)

            If excludedExtensions IsNot Nothing Then
                ' Excluded extensions are compared with their dot, e.g. ".tmp",
                ' case-insensitively.
                fileList = fileList.Where(Function(s) Not excludedExtensions.Contains(IO.Path.GetExtension(s), StringComparer.OrdinalIgnoreCase)).ToArray
            End If

            For Each fileName As String In fileList
                '=== Only update non-hidden files
                If (File.GetAttributes(fileName) And FileAttributes.Hidden) <> FileAttributes.Hidden Then
                    Dim fileData As Byte() = ReadFileToByteArray(fileName)
                    Dim pathIndex As Integer = fileName.IndexOf("\")
                    Dim projectFileName As String = fileName.Substring(pathIndex + 1)
                    ' UpdateEntry adds the entry or replaces one with the same name, so every
                    ' listed file is written again.
                    projectZip.UpdateEntry(projectFileName, fileData)
                End If
            Next
            ' Save writes the temp zip; only after that does the swap below replace projectFile.
            projectZip.Save()
        End Using

        RenameToOriginalFile(tempZipFile, projectFile)
    End Sub

    ''' <summary>
    ''' Adds or replaces one document in the project zip through the same temp-copy swap; with
    ''' oldFileName given, the entry under the old name is removed as well, which makes the update a
    ''' rename. Entry names are cut at the first backslash as in PackageProjectFiles, so
    ''' Q:\Documents\old.docx becomes Documents\old.docx.
    ''' </summary>
    Friend Shared Sub UpdateProjectFile(ByVal projectFile As String, ByVal fileName As String, ByVal fileData As Byte(), Optional ByVal oldFileName As String = Nothing)
        Dim validatedPassword As String = BRIDATOR.Data.EncryptionHelper.DecryptWithALP(_zipLock)
        Dim tempZipFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(projectFile), $"~{IO.Path.GetFileName(projectFile)}")


        If IO.File.Exists(projectFile) Then
            IO.File.Copy(projectFile, tempZipFile)
        End If

        Using projectZip As ZipFile = New ZipFile(tempZipFile)
            projectZip.AlternateEncoding = System.Text.Encoding.UTF8
            projectZip.AlternateEncodingUsage = ZipOption.Always
            projectZip.Password = validatedPassword
            projectZip.Encryption = EncryptionAlgorithm.WinZipAes256

            Dim pathIndex As Integer = fileName.IndexOf("\")
            Dim projectFileName As String = fileName.Substring(pathIndex + 1)

            projectZip.UpdateEntry(projectFileName, fileData)

            If Not String.IsNullOrEmpty(oldFileName) Then
                pathIndex = oldFileName.IndexOf("\")
                projectFileName = oldFileName.Substring(pathIndex + 1)
                ' The old entry is removed only when it is present.
                If projectZip.ContainsEntry(projectFileName) Then
                    projectZip.RemoveEntry(projectFileName)
                End If
            End If

            projectZip.Save()
        End Using

        RenameToOriginalFile(tempZipFile, projectFile)
    End Sub

    ''' <summary>
    ''' Removes one document's entry. The zip is saved only when the entry existed, but the temp
    ''' copy still replaces projectFile afterwards, with unchanged content in that case.
    ''' </summary>
    Friend Shared Sub DeleteProjectFile(ByVal projectFile As String, ByVal fileName As String)
        Dim validatedPassword As String = BRIDATOR.Data.EncryptionHelper.DecryptWithALP(_zipLock)
        Dim tempZipFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(projectFile), $"~{IO.Path.GetFileName(projectFile)}")


        If IO.File.Exists(projectFile) Then
            IO.File.Copy(projectFile, tempZipFile)
        End If

        Using projectZip As ZipFile = New ZipFile(tempZipFile)
            projectZip.AlternateEncoding = System.Text.Encoding.UTF8
            projectZip.AlternateEncodingUsage = ZipOption.Always
            projectZip.Password = validatedPassword
            projectZip.Encryption = EncryptionAlgorithm.WinZipAes256

            Dim pathIndex As Integer = fileName.IndexOf("\")
            Dim projectFileName As String = fileName.Substring(pathIndex + 1)

            If projectZip.ContainsEntry(projectFileName) Then
                projectZip.RemoveEntry(projectFileName)
                projectZip.Save()
            End If

        End Using

        RenameToOriginalFile(tempZipFile, projectFile)
    End Sub

    ''' <summary>
    ''' FileSystemWatcher rename handler that mirrors the renamed document into the project zip.
    ''' Directories and new names starting with "~" are ignored. A rename from a "~" name only
    ''' stores the new content, while an ordinary rename also drops the old entry. Errors are logged
    ''' and swallowed so that the event handler never throws.
    ''' </summary>
    Friend Shared Sub OnRenamed(ByVal projectFile As String, ByVal projectDocuments As List(Of String), ByVal engineCallback As EngineCallbackSub, ByVal e As RenamedEventArgs)
        Dim fileName As String = IO.Path.GetFileName(e.FullPath)
        Dim oldName As String = IO.Path.GetFileName(e.OldFullPath)

        If IO.Directory.Exists(e.FullPath) = False AndAlso
                   fileName.StartsWith("~") = False Then
            LogDriver($"Start RenameDocument - From {oldName} to {fileName}")
            Try
                If IO.File.Exists(e.FullPath) Then
                    Dim fileData As Byte() = ReadFileToByteArray(e.FullPath)
                    If oldName.StartsWith("~") Then
                        UpdateProjectFile(projectFile, e.FullPath, fileData, Nothing)
                    Else
                        UpdateProjectFile(projectFile, e.FullPath, fileData, e.OldFullPath)
                    End If

                    ' Only documents listed in projectDocuments, compared case-insensitively, send
                    ' the engine the "SetLastTickCount" command.
                    If projectDocuments IsNot Nothing AndAlso
                    projectDocuments.Contains(fileName, StringComparer.OrdinalIgnoreCase) Then
                        SetLastTickCount(engineCallback)
                    End If
                End If
            Catch ex As Exception
                LogDriver($"Error - RenameDocument - From {oldName} to {fileName}: {ex.Message}")
            End Try
            LogDriver($"End RenameDocument - From {oldName} to {fileName}")
        End If
    End Sub

    ''' <summary>
    ''' Created and Changed both store the file's current bytes in the project zip, and Deleted
    ''' removes its entry; directories and "~" names are skipped, and other change kinds do nothing
    ''' here.
    ''' </summary>
    Friend Shared Sub OnChanged(ByVal projectFile As String, ByVal projectDocuments As List(Of String), ByVal engineCallback As EngineCallbackSub, ByVal e As FileSystemEventArgs)
        Dim fileName As String = IO.Path.GetFileName(e.FullPath)

        If IO.Directory.Exists(e.FullPath) = False AndAlso
                   fileName.StartsWith("~") = False Then
            Select Case e.ChangeType
                Case WatcherChangeTypes.Created, WatcherChangeTypes.Changed
                    LogDriver($"Start SaveChangedOrCreatedDocument - {fileName}")
                    Try
                        ' The file may be gone by the time the event is handled; then nothing is
                        ' stored.
                        If IO.File.Exists(e.FullPath) Then
                            Dim fileData As Byte() = ReadFileToByteArray(e.FullPath)
                            UpdateProjectFile(projectFile, e.FullPath, fileData)

                            If projectDocuments IsNot Nothing AndAlso
                        projectDocuments.Contains(fileName, StringComparer.OrdinalIgnoreCase) Then
                                SetLastTickCount(engineCallback)
                            End If
                        End If
                    Catch ex As Exception
                        LogDriver($"Error - SaveChangedOrCreatedDocument - {fileName}: {ex.Message}")
                    End Try
                    LogDriver($"End SaveChangedOrCreatedDocument - {fileName}")

                Case WatcherChangeTypes.Deleted
                    LogDriver($"Start DeletingDocument - {fileName}")
                    Try
                        ' No existence check is needed here: DeleteProjectFile skips the save when
                        ' no entry matches.
                        DeleteProjectFile(projectFile, e.FullPath)
                    Catch ex As Exception
                        LogDriver($"Error - DeletingDocument - {fileName}: {ex.Message}")
                    End Try

                    LogDriver($"End DeletingDocument - {fileName}")
            End Select
        End If
    End Sub
#End Region
End Class
