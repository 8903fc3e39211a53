/*
 * Hosts the exam page in a borderless CefSharp Chromium window sized to the screen. On load it
 * edits Windows policy registry values, starts SecureConfiguration, registers global hotkeys and
 * exposes an ExternalObject to page script as "external". That object's events drive the overlay
 * forms and a docked mode, where the window becomes a bottom-edge strip sized by a percentage of
 * screen height. A background ping task passes pause, resume and shutdown commands to the UI
 * thread through private window messages; WndProc runs the matching page script and returns the
 * outcome through resultQueue. Closing tears down only for non-user close reasons: it restores the
 * registry values, stops ping and security, releases hotkeys and disposes the browser.
 */
using BRIDATOR.SecurityConfiguration;
using CefSharp;
using CefSharp.WinForms;
using Microsoft.Win32;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Management;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using OBVOTIX.ITS;

namespace OBVOTIX.Driver
{
    using WinAPI = OBVOTIX.WinAPI.WinAPI;

    /// <summary>
    /// Exam browser window.
    /// </summary>
    public partial class BrowserForm : Form
    {
        private const string DefaultUrlForAddedTabs = "https://www.google.com";
        private const double ZoomIncrement = 0.1;

        /// <summary>
        /// Private window-message ids that WndProc switches on. PingConsole posts the pause, resume
        /// and shutdown ids (1524 to 1526) to this window, and WndProc answers each one by pushing
        /// a script result onto resultQueue.
        /// </summary>
        private const int WM_SECURITY_VIOLATION = 1125;
        private const int WM_NOTIFY_CTRL_ALT_DEL = 1126;
        /// <summary>
        /// WM_INVALID_DOMAIN, WM_UNLOCK_WINDOW and WM_REFRESH_WINDOW have empty cases in WndProc,
        /// so they never reach base.WndProc. WM_ACTIVE_WINDOW_LIST has no case at all and falls
        /// through to the default branch.
        /// </summary>
        private const int WM_INVALID_DOMAIN = 1127;
        private const int WM_CLOSE_BROWSER = 1128;
        private const int WM_ZOOM_BROWSER = 1129;
        private const int WM_UNLOCK_WINDOW = 1130;
        private const int WM_REFRESH_WINDOW = 1131;
        private const int WM_ACTIVE_WINDOW_LIST = 1132;
        private const int WM_PAUSE_TIMER = 1524;
        private const int WM_RESUME_TIMER = 1525;
        private const int WM_SHUTDOWN_DRIVER = 1526;

        /// <summary>
        /// BrowserFormLoad sets this to the ChromiumWebBrowser it adds to Controls. FormClosing
        /// disposes the control and sets this back to null, so code that runs after closing sees
        /// null here.
        /// </summary>
        public IWinFormsWebBrowser Browser { get; private set; }

        /// <summary>
        /// The setter stores the form in ownerForm as well as in Owner. OnAppWindowChanged clears
        /// Owner when the window docks and reassigns ownerForm when it returns to full screen, so
        /// the field is what carries the owner through the docked period.
        /// </summary>
        public Form OwnerForm
        {
            get
            {
                return ownerForm;
            }
            internal set
            {
                ownerForm = value;
                Owner = value;
            }
        }

        /// <summary>
        /// Holds the absolute percentage that OnAppWindowChanged last applied; a request that
        /// repeats it skips the resize. Several paths store -1 here. Math.Abs never returns -1, so
        /// the next request of any percentage is applied again, even a repeated one.
        /// </summary>
        private decimal appWindowPercentage = 0.0M;
        /// <summary>
        /// Script bridge registered under the name "external". Its events call the On... handlers
        /// below, and WndProc calls back into it on display changes and on Windows 7 size changes.
        /// </summary>
        internal ExternalObject external = null;
        /// <summary>
        /// Captured in OnBrowserHandleCreated. OnIsBrowserInitializedChanged uses it as the root
        /// when it searches for the Chromium child widget.
        /// </summary>
        private IntPtr browserHandle;
        Transition _transitionScreen = null;
        Waiting _waitingIcon = null;
        MessageDisplay _messageDisplay = null;
        /// <summary>
        /// Stays false until the first page load finishes, so OnShowWaitingIcon does nothing before
        /// then.
        /// </summary>
        Boolean _waitingIconAllowed = false;
        /// <summary>
        /// OnBeforeJSDialog sets this when it hides a transition screen. OnAfterJSDialog then knows
        /// to show one again and clears it.
        /// </summary>
        Boolean _transitionScreenWasDisplayed = false;
        /// <summary>
        /// Latches on the first WM_SECURITY_VIOLATION. Later violation messages then show no
        /// further box and post no further message.
        /// </summary>
        Boolean _securityViolationOccurred = false;
        SecureConfiguration _security = null;
        LogDisplay _activityLog = null;
        LogDisplay _driverLog = null;
        /// <summary>
        /// Created on a pool thread in OnIsBrowserInitializedChanged and released in the Dispose
        /// override.
        /// </summary>
        ChromeWidgetMessageInterceptor messageInterceptor;
        CancellationTokenSource _cancelPingTask = null;
        /// <summary>
        /// True while OnAppWindowChanged resizes the window. The Windows 7 WM_SIZE/WM_SIZING branch
        /// skips its height report while this holds.
        /// </summary>
        Boolean _inAppChangedEvent = false;
        /// <summary>
        /// Clamp range for the window top. In docked mode _minTop keeps the window no taller than
        /// _calculatedMaxHeight and _maxTop keeps it no shorter than _calculatedMinHeight.
        /// Full-screen mode resets the range to 0 through the screen bottom.
        /// </summary>
        int _minTop = 0;
        int _calculatedMaxHeight = 0;
        /// <summary>
        /// ABSetPos records the top it applies here. The app-bar position-changed notification in
        /// WndProc moves the window back to this value.
        /// </summary>
        int _lastSetTop = 0;
        int _maxTop = 0;
        int _calculatedMinHeight = 0;

        Task _pingTask = null;
        Boolean _isAppReadOnly = false;
        Boolean _zoomFunctionRegistered = false;
        /// <summary>
        /// uCallBack is the message id that RegisterWindowMessage returns in RegisterBar; WndProc's
        /// default branch compares against it. fBarRegistered records that ABM_NEW was sent, so
        /// UnregisterBar sends ABM_REMOVE only after a real registration.
        /// </summary>
        int uCallBack = 0;
        Boolean fBarRegistered = false;
        /// <summary>
        /// RegisterBar saves the handle here, so UnregisterBar builds its ABM_REMOVE request for
        /// that same handle.
        /// </summary>
        IntPtr formHwnd = IntPtr.Zero;
        /// <summary>
        /// Ensures the task switch buttons are created once, on the first Shown event in read-only
        /// mode.
        /// </summary>
        Boolean taskBarCreated = false;
        /// <summary>
        /// Handshake between PingConsole and the UI thread. The ping thread enqueues a job name
        /// when it posts a command message, and WndProc's continuation enqueues "True" or "False"
        /// into resultQueue. The ping thread dequeues one of each before reporting back, and while
        /// jobQueue is non-empty it polls every 100 ms instead of pinging.
        /// </summary>
        ConcurrentQueue<String> jobQueue = new ConcurrentQueue<String>();
        ConcurrentQueue<String> resultQueue = new ConcurrentQueue<String>();
        Boolean multiThreadedMessageLoopEnabled;
        /// <summary>
        /// Gap between the bottom of the screen bounds and the bottom of the work area; for example
        /// 1080 - 1040 gives 40. It stays 0 in QA exam-debugging mode, which skips the measurement.
        /// </summary>
        int _taskbarHeight = 0;
        /// <summary>
        /// HookWindow sets these from the hooked window and its owning process. UnhookWindow clears
        /// only the window handle.
        /// </summary>
        IntPtr _mainOfficeWindow = IntPtr.Zero;
        IntPtr _mainDocumentWindow = IntPtr.Zero;
        int _mainOfficeProcess = 0;
        /// <summary>
        /// screenBounds is the area the full-screen window covers, and every percentage is taken
        /// against its height. It equals the work area in exam-debugging mode and in read-only
        /// mode.
        /// </summary>
        Rectangle screenWorkArea;
        Rectangle screenBounds;
        /// <summary>
        /// True for OS version 6.1. On that version RegisterBar skips ABM_NEW, ABSetPos skips the
        /// shell query and set calls, and WM_SIZE/WM_SIZING report the application height to the
        /// page.
        /// </summary>
        bool _isWindows7 = false;
        GraphicMessage _graphicMessageScreen = null;
        Form ownerForm = null;
        /// <summary>
        /// Zoom steps that ZoomBrowser walks. Both searches assume ascending order and treat the
        /// first and last entries (-4.0 and 4.0) as hard limits; 0.0 sits at index 9.
        /// </summary>
        double[] zoomLevels = new double[]
        {
            -4.0,
            -3.0,
            -2.0,
            -1.5,
            -1.0,
            -0.75,
            -0.5,
            -0.25,
            -0.10,
            0.0,
            0.10,
            0.25,
            0.50,
            0.75,
            1.0,
            1.5,
            2.0,
            3.0,
            4.0
        };

        /// <summary>
        /// The flag stored here decides later choices. BrowserFormLoad uses it to pick between
        /// installing the keyboard handler and clearing the focus handler, and
        /// OnIsBrowserInitializedChanged uses it to decide whether to attach the Chromium message
        /// interceptor.
        /// </summary>
        public BrowserForm(Boolean multiThreadedMessageLoopEnabled)
        {
            InitializeComponent();
            // Form Load event
            Load += BrowserFormLoad;

            this.WindowState = FormWindowState.Normal;
            // Layout is suspended when a user drag-resize begins and resumed once when it ends.
            // Docked children are then laid out after the drag rather than on every step.
            this.ResizeBegin += (s,e) => this.SuspendLayout();
            this.ResizeEnd += (s,e) => this.ResumeLayout(true);
            this.multiThreadedMessageLoopEnabled = multiThreadedMessageLoopEnabled;
        }

        /// <summary>
        /// Stops security monitoring when the form is finalized while _security is still set.
        /// FormClosing and the two close hotkeys also call StopSecurity on the same object.
        /// </summary>
        ~BrowserForm()
        {
            if (_security != null) // Stop security if the browser is exited
            {
                Engine.LogDriver("Start StopSecurity");
                _security.StopSecurity();
                Engine.LogDriver("End StopSecurity");
            }
        }
        // Load event - used to set up initial values and create the 
        // CefSharp.Browser.ChromiumWebBrowser instance.
        // 
        void BrowserFormLoad(Object sender, EventArgs e)
        {
            this.AllowTransparency = false;
            // The work area is read first so that each mode below can derive screenBounds and the
            // taskbar gap from it.
            screenWorkArea = Screen.FromControl(this).WorkingArea;
            // Major 6 with minor 1 identifies Windows 7 and selects the app-bar workarounds.
            if (Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor == 1)
                _isWindows7 = true;

            // Exam debugging requires qaMode plus every bit of ModeOptions.ExamDebugging in
            // testOptions. The same test recurs here and later to skip full screen, the registry
            // edits, security, transition screens and the restore step at close.
            if (OBVOTIX.ITS.Engine.qaMode &&
                ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.ExamDebugging)) == ((long)ModeOptions.ExamDebugging)))
            {
                // Do not use full screen mode
            }
            else
            {
                screenBounds = Screen.FromControl(this).Bounds;
                // Measured against the full bounds before read-only mode can shrink screenBounds,
                // so the taskbar height is kept even when the window is anchored to the work area.
                _taskbarHeight = screenBounds.Bottom - screenWorkArea.Bottom;
                // Screen bounds anchored to desktop
                if (((OBVOTIX.ITS.Engine.compassOptions & ((long)CompassDeviceOptions.ReadOnlyMode)) != 0))
                    screenBounds = screenWorkArea;

                Engine.LogDriver("Start Disabling Task Manager");

                try
                {
                    // Opening the machine key for writing can fail; a null key is skipped and any
                    // exception is swallowed, so loading always continues. Each registry write has
                    // its own try, so one failure does not stop the other.
                    using (RegistryKey localMachineKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\", true))
                    {
                        if (localMachineKey != null)
                            localMachineKey.SetValue("HideFastUserSwitching", "1", RegistryValueKind.DWord);
                    }
                }
                catch { }
                try
                {
                    // DisableTaskMgr is written under the current user's key. FormClosing writes 0
                    // to both values again, using CreateSubKey, so the restore works even when a
                    // key was missing here.
                    using (RegistryKey registryKey = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Policies\System\", true))
                    {
                        if (registryKey != null)
                            registryKey.SetValue("DisableTaskMgr", "1", RegistryValueKind.DWord);
                    }
                }
                catch { }

                Engine.LogDriver("End Disabling Task Manager");
            }

            if (OBVOTIX.ITS.Engine.qaMode &&
                ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.ExamDebugging)) == ((long)ModeOptions.ExamDebugging)))
            {
                // Debugging mode covers only the work area, and _taskbarHeight stays 0 because the
                // measuring branch above was skipped.
                screenBounds = screenWorkArea;
            }

            String platform = (Environment.Is64BitProcess) ? "x64" : "x86";
            this.WindowState = FormWindowState.Normal;
            // The security component reports through these callbacks. Both route to
            // Engine.LogDriver through UIThreadInvoke.
            SecureConfiguration.CallBacklog sbLogDelegate = new SecureConfiguration.CallBacklog(SBLog);
            SecureConfiguration.CallBackError sbErrorLogDelegate = new SecureConfiguration.CallBackError(SBErrorLog);
            
            if (OBVOTIX.ITS.Engine.qaMode &&
                ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.ExamDebugging)) == ((long)ModeOptions.ExamDebugging)))
            {
                // Do not use Browser Security for QA Exam Debugging
            }
            else
            {
                // True when every AllowInvalidDomainExam bit is set in testOptions; it selects the
                // three-argument StartSecurity call below. The environment string is "QA" only in
                // qaMode.
                Boolean domainCheckingEnabled = ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.AllowInvalidDomainExam)) == ((long)ModeOptions.AllowInvalidDomainExam));
                String environment = "Production";
                if (OBVOTIX.ITS.Engine.qaMode)
                    environment = "QA";

                Engine.LogDriver(String.Format("Before Start Security Call - Environment: {0}, ProgramID: {1}", environment, OBVOTIX.ITS.Engine.programId));

                
                // Read from the program's config file: under Mono, System.Web's first use (HttpUtility)
                // puts the web configuration behind ConfigurationManager.AppSettings.
                _security = new SecureConfiguration(System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None).AppSettings.Settings["SecureConfigurationUrl"]?.Value ?? "https://config.example/sbrowser/ws/GetConfiguration.aspx",
                    "APP_ID_PLACEHOLDER", OBVOTIX.ITS.Engine.programId, environment, "",
                    0, 0, sbLogDelegate, sbErrorLogDelegate, OBVOTIX.ITS.Engine.examLanguage);
                // The security log sits in workingPath and is named after resultId; for example, a
                // resultId of 42 gives "42.securitylog".
                _security.SetLoggingPath(Path.Combine(OBVOTIX.ITS.Engine.workingPath, OBVOTIX.ITS.Engine.resultId.ToString() + ".securitylog"));
                
                // Pipe-separated process names passed to SetAdditionalWhiteLists. When a debugger
                // is attached, developer tool names are appended. OnWhitelistApplications later
                // hands another list from page script to the same call.
                StringBuilder additionalWhiteList = new StringBuilder(
                    "TestHarness.exe" +
                    "|CefSharp.BrowserSubprocess.exe"
                    );

                if (Debugger.IsAttached)
                    additionalWhiteList.Append("|devenv.exe" +
                        "|notepad.exe" +
                        "|chrome.exe" +
                        "|Fiddler.exe"
                    );

                _security.SetAdditionalWhiteLists(additionalWhiteList.ToString());
                
                // Security starts with this form's handle before the browser control exists.
                if (domainCheckingEnabled)
                    _security.StartSecurity(true, this.Handle, true);
                else
                    _security.StartSecurity(true, this.Handle);

                Engine.LogDriver(String.Format("After Start Security Call - Environment: {0}, ProgramID: {1}", environment, OBVOTIX.ITS.Engine.programId));

            }

            // Every ExternalObject event is subscribed here, before the object is registered with
            // the browser further down.
            external = new ExternalObject();
            external.AppWindowChanged += OnAppWindowChanged;
            external.SetWindowTitleChanged += OnSetWindowTitleChanged;
            external.GetApplicationHeightCalled += OnGetApplicationHeight;
            external.BrowserWindowHandle = this.Handle;
            external.HideTransitionScreenCalled += OnHideTransitionScreen;
            external.ShowTransitionScreenCalled += OnShowTransitionScreen;
            external.RegisterZoomHandlerCalled += OnRegisterZoomHandler;
            external.HookOfficeApplication += OnHookOfficeApplication;
            external.UnhookOfficeApplication += OnUnhookOfficeApplication;
            external.ClearOfficeApplicationHooks += OnClearOfficeApplication;
            external.ShowActivityLogCalled += OnShowActivityLog;
            external.ShowDriverLogCalled += OnShowDriverLog;
            external.ShowCopyStatus += OnShowCopyStatus;
            external.CopyComplete += OnCopyComplete;
            external.CopyLog += OnCopyLog;
            external.ClipboardClear += OnClearClipboard;
            external.NavigationCompleteCalled += OnNavigationComplete;
            external.WhitelistApplications += OnWhitelistApplications;
            external.ShowErrorMessage += OnShowErrorMessage;
            external.ShowGraphicMessage += OnShowGraphicMessage;

            // The control loads a local start page. Dock.Fill overrides the explicit Left, Top,
            // Width and Height once layout runs.
            ChromiumWebBrowser browserPanel = new ChromiumWebBrowser("http://itslocal/VELTADORStart.aspx")
            {
                Dock = DockStyle.Fill,
                IsAccessible = true,
                Left = 0,
                Top = 0,
                Width = ClientSize.Width,
                Height = ClientSize.Height,
                BrowserSettings = new BrowserSettings
                {
                    DefaultEncoding = "UTF-8",
                    TextAreaResize = CefState.Enabled,
                    JavascriptCloseWindows = CefState.Enabled,
                    Javascript = CefState.Enabled,
                    JavascriptDomPaste = CefState.Enabled,
                    JavascriptAccessClipboard = CefState.Enabled
                }
            };

            this.Controls.Add(browserPanel);
            Browser = browserPanel;
            browserPanel.MenuHandler = new OBVOTIX.Driver.Handlers.MenuHandler();
            browserPanel.RequestHandler = new ITS.RequestHandler();
            // The dialog handler's events bracket every script dialog: the transition screen is
            // hidden before the dialog and shown again afterwards.
            ITS.JsDialogHandler jsdHandler = new ITS.JsDialogHandler();
            jsdHandler.BeforeJSDialog += OnBeforeJSDialog;
            jsdHandler.AfterJSDialog += OnAfterJSDialog;
            browserPanel.JsDialogHandler = jsdHandler;
            browserPanel.DownloadHandler = new ITS.DownloadHandler();

            // With the multi-threaded message loop, keyboard input goes to KeyboardHandler, which
            // receives this form. Otherwise the focus handler is set to null.
            if (multiThreadedMessageLoopEnabled)
            {
                browserPanel.KeyboardHandler = new OBVOTIX.Driver.Handlers.KeyboardHandler(this);
            }
            else
            {
                browserPanel.FocusHandler = null;
            }
            browserPanel.LifeSpanHandler = new OBVOTIX.Driver.Handlers.LifeSpanHandler();
            browserPanel.RenderProcessMessageHandler = new ITS.RenderProcessMessageHandler();
            browserPanel.DisplayHandler = new OBVOTIX.Driver.Handlers.DisplayHandler();
            browserPanel.HandleCreated += OnBrowserHandleCreated;
            browserPanel.LoadingStateChanged += OnBrowserLoadingStateChanged;
            browserPanel.ConsoleMessage += OnBrowserConsoleMessage;
            browserPanel.TitleChanged += OnBrowserTitleChanged;
            browserPanel.AddressChanged += OnBrowserAddressChanged;
            browserPanel.StatusMessage += OnBrowserStatusMessage;
            browserPanel.IsBrowserInitializedChanged += OnIsBrowserInitializedChanged;
            browserPanel.LoadError += OnLoadError;
            browserPanel.DragHandler = new ITS.DragHandler();

            // External object will have all object and event inside it
            BindingOptions doNotCamelCase = new BindingOptions()
            {
                CamelCaseJavascriptNames = false
            };

            // Setting CamelCaseJavascriptNames to false keeps member names exactly as declared in
            // C#, so page script calls external members with their .NET casing.
            browserPanel.RegisterJsObject("external", external, doNotCamelCase);

            // display browser version information
            String browserVersionString = string.Format(
                "OBVOTIX: {0}, Chromium: {1}, CEF: {2}, CefSharp: {3}, OS: {4}, System Language: {5}",
                Assembly.GetExecutingAssembly().GetName().Version.ToString(),
                Cef.ChromiumVersion, Cef.CefVersion, Cef.CefSharpVersion,
                Environment.OSVersion.ToString(), CultureInfo.InstalledUICulture.ThreeLetterWindowsLanguageName);

            DisplayOutput(browserVersionString);
            // Covers screenBounds exactly. Together with FormBorderStyle.None this is the
            // full-screen layout that OnAppWindowChanged later replaces or restores.
            Location = new Point(screenBounds.Left, screenBounds.Top);
            Size = new Size(screenBounds.Width, screenBounds.Height);

            // Publishes this form to Engine. FormClosing sets it back to null.
            Engine.browserForm = this;

            // Global hotkeys handled under WM_HOTKEY in WndProc: Ctrl+Shift+F1 opens the admin
            // interface, Ctrl with plus, minus or 0 controls zoom, and Alt+PageUp/PageDown change
            // the docked height. Keypad and main-keyboard forms are both registered, and WndProc
            // maps each pair to one action.
            Keys keys = Keys.F1 | Keys.Shift | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.Add | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.Oemplus | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.Subtract | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.OemMinus | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.NumPad0 | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.D0 | Keys.Control;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.PageUp | Keys.Alt;
            WinAPI.RegisterHotKey(this, keys);
            keys = Keys.PageDown | Keys.Alt;
            WinAPI.RegisterHotKey(this, keys);

            // The two close-browser combinations are registered only in exam-debugging mode.
            if (OBVOTIX.ITS.Engine.qaMode && ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.ExamDebugging)) == ((long)ModeOptions.ExamDebugging)))
            {
                keys = Keys.F10 | Keys.Shift | Keys.Control | Keys.Alt;
                WinAPI.RegisterHotKey(this, keys);
                keys = Keys.Q | Keys.Shift | Keys.Control;
                WinAPI.RegisterHotKey(this, keys);
            }
        }

        /// <summary>
        /// Runs on the long-running task that OnNavigationComplete starts, until _cancelPingTask is
        /// cancelled. With no job pending it pings Engine, and on a pause, resume or shutdown
        /// command it queues a job and posts the matching message. With a job pending it waits for
        /// the result and reports it. Exceptions in a pass are swallowed and the loop carries on.
        /// </summary>
        private void PingConsole()
        {
            // Holds the command from the last Engine reply. It selects which report call receives
            // a result, because the job strings are never inspected.
            DriverFunction desiredFunction = DriverFunction.Ping;
            int pingInterval;

            while (!_cancelPingTask.Token.IsCancellationRequested)
            {
                // Polls every 5 s, or every 100 ms while a job waits for its result. WaitOne
                // returns true on cancellation, which skips the body and ends the loop.
                pingInterval = 5000;
                if(jobQueue.Count > 0)
                    pingInterval = 100;

                if (!_cancelPingTask.Token.WaitHandle.WaitOne(pingInterval))
                {
                    try
                    {
                        WebRequest ws = null;
                        dynamic responseDataObject = null;

                        // This branch runs only with an empty jobQueue, so a job enqueued here is
                        // the only entry and each catch's TryDequeue removes exactly that job.
                        if (jobQueue.Count == 0)
                        {
                            switch (desiredFunction)
                            {
                                case DriverFunction.Ping:
                                case DriverFunction.NextTest:
                                case DriverFunction.PreviousTest:
                                default:
                                    IntPtr windowHandle = IntPtr.Zero;
                                    // Engine.Ping produces the request, GetConsoleRequest turns it
                                    // into reply data, and Engine._nextDriverFunction then names
                                    // the command. The reply data stays in responseDataObject for
                                    // the later report call.
                                    ws = Engine.Ping();
                                    responseDataObject = Engine.GetConsoleRequest(ws);
                                    desiredFunction = Engine._nextDriverFunction;

                                    switch (desiredFunction)
                                    {
                                        case DriverFunction.PauseExam:
                                            Engine.LogDriver("Received Ping PAUSE Command");
                                            try
                                            {
                                                // The form handle is fetched through UIThreadInvoke.
                                                // The job is queued before PostMessage, so the
                                                // result that WndProc enqueues finds its job already
                                                // waiting.
                                                this.UIThreadInvoke(() => { windowHandle = this.Handle; });
                                                jobQueue.Enqueue("PAUSE");
                                                WinAPI.PostMessage(windowHandle, ((UInt32)WM_PAUSE_TIMER), new IntPtr(0), new IntPtr(0));
                                            }
                                            catch
                                            {
                                                // If any step above throws, the job just queued is
                                                // removed again and the loop returns to plain
                                                // pinging.
                                                String discardedJob = String.Empty;
                                                jobQueue.TryDequeue(out discardedJob);
                                            }
                                            break;
                                        case DriverFunction.ResumeExam:
                                            Engine.LogDriver("Received Ping RESUME Command");

                                            try
                                            {
                                                this.UIThreadInvoke(() => { windowHandle = this.Handle; });
                                                jobQueue.Enqueue("RESUME");
                                                Int64 timeValue;
                                                // The reply is either a bare number or an object
                                                // with TimeinSeconds, and the string test picks the
                                                // form. For example, a reply of 300 gives 300, while
                                                // {TimeinSeconds: 120} gives 120. The seconds travel
                                                // in LParam, and ResumeExamTimer converts them to
                                                // milliseconds.
                                                if (!((String)responseDataObject.ToString()).Contains("TimeinSeconds"))
                                                    timeValue = Convert.ToInt64(responseDataObject);
                                                else
                                                    timeValue = Convert.ToInt64(responseDataObject.TimeinSeconds);
                                                WinAPI.PostMessage(windowHandle, ((UInt32)WM_RESUME_TIMER), new IntPtr(0), new IntPtr(timeValue));
                                            }
                                            catch
                                            {
                                                String discardedJob = String.Empty;
                                                jobQueue.TryDequeue(out discardedJob);
                                            }
                                            break;
                                        case DriverFunction.ShutdownExam:
                                            Engine.LogDriver("Received Ping SHUTDOWN Command");

                                            try
                                            {
                                                this.UIThreadInvoke(() => { windowHandle = this.Handle; });
                                                jobQueue.Enqueue("SHUTDOWN");
                                                WinAPI.PostMessage(windowHandle, ((UInt32)WM_SHUTDOWN_DRIVER), new IntPtr(0), new IntPtr(0));
                                            }
                                            catch
                                            {
                                                String discardedJob = String.Empty;
                                                jobQueue.TryDequeue(out discardedJob);
                                            }
                                            break;
                                    }
                                    break;
                            }
                        }
                        else
                        {
                            // Nothing happens until WndProc's continuation has enqueued a result;
                            // the job and the result are then consumed as a pair.
                            if (resultQueue.Count > 0)
                            {
                                String job = String.Empty;
                                String result = String.Empty;

                                if (jobQueue.TryDequeue(out job))
                                {
                                    // If a job is taken but no result can be dequeued, the job is
                                    // enqueued again at the back and paired on a later pass.
                                    if (resultQueue.TryDequeue(out result))
                                    {
                                        // WndProc builds results with bool.ToString, which gives
                                        // "True" or "False", and Convert.ToBoolean parses them
                                        // back.
                                        Boolean jsResult = Convert.ToBoolean(result);
                                        // desiredFunction still names the command that queued the
                                        // job. The result therefore goes to the matching Engine
                                        // report together with the reply data saved at that time,
                                        // and the reply to that report sets the next command.
                                        switch (desiredFunction)
                                        {
                                            case DriverFunction.PauseExam:
                                                ws = Engine.PauseTime(responseDataObject, jsResult);
                                                responseDataObject = Engine.GetConsoleRequest(ws);
                                                desiredFunction = Engine._nextDriverFunction;
                                                break;
                                            case DriverFunction.ResumeExam:
                                                ws = Engine.ResumeTime(responseDataObject, jsResult);
                                                responseDataObject = Engine.GetConsoleRequest(ws);
                                                desiredFunction = Engine._nextDriverFunction;
                                                break;
                                            case DriverFunction.ShutdownExam:
                                                ws = Engine.ShutdownResponse(responseDataObject, jsResult);
                                                responseDataObject = Engine.GetConsoleRequest(ws);
                                                desiredFunction = Engine._nextDriverFunction;
                                                break;
                                        }
                                    }
                                    else
                                        jobQueue.Enqueue(job);
                                }
                            }
                        }
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// The security component may call this from another thread, so the message is handed to
        /// UIThreadInvoke before it is logged.
        /// </summary>
        private void SBErrorLog(String msg)
        {
            this.UIThreadInvoke(() =>
            {
                Engine.LogDriver(msg);
            });
        }

        /// <summary>
        /// Same routing as SBErrorLog: messages from the security component are logged through
        /// UIThreadInvoke.
        /// </summary>
        private void SBLog(String msg)
        {
            this.UIThreadInvoke(() =>
            {
                Engine.LogDriver(msg);
            });
        }

        /// <summary>
        /// Answers the page's height query by filling args. The height is the percentage of
        /// screenBounds.Height, rounded away from zero, then clamped into the _minTop.._maxTop
        /// range. For example, 25 on a 1080 screen gives 270; while docked with _minTop at 540 the
        /// answer becomes 540. The sign of the percentage is dropped.
        /// </summary>
        void OnGetApplicationHeight(object sender, GetApplicationHeightArgs args)
        {
            this.UIThreadInvoke(() =>
            {
                decimal delta = Math.Abs(args.Percentage) / 100;
                int windowHeight = Convert.ToInt32(Math.Round(screenBounds.Height * delta, MidpointRounding.AwayFromZero));

                if (windowHeight < _minTop)
                    windowHeight = _minTop;
                else if (windowHeight >  _maxTop)
                    windowHeight = _maxTop;

                args.WindowHeight = windowHeight;
            });
        }

        /// <summary>
        /// The title from page script becomes the form's Text on the UI thread. BrowserForm_Shown
        /// passes that Text to the task switch buttons.
        /// </summary>
        void OnSetWindowTitleChanged(object sender, SetWindowTitleEventArgs args)
        {
            this.UIThread(() =>
            {
                this.Text = args.WindowTitle;
            });
        }

        /// <summary>
        /// Copies the rectangle edge by edge into a WinAPI.RECT and passes it to
        /// WinAPI.SetWorkspace.
        /// </summary>
        private void SetWorkingArea(Rectangle workingArea)
        {
            WinAPI.RECT workspace = new WinAPI.RECT();
            workspace.Bottom = workingArea.Bottom;
            workspace.Top = workingArea.Top;
            workspace.Left = workingArea.Left;
            workspace.Right = workingArea.Right;
            WinAPI.SetWorkspace(workspace);
        }

        /// <summary>
        /// Switches between full screen (percentage 0) and a bottom-docked strip whose top sits at
        /// the given percentage of screen height. A request that repeats appWindowPercentage only
        /// raises and repaints the window. Docking makes the form sizable, fixes its height limits,
        /// registers the app bar and makes it topmost with no owner. Zero undoes all of that and
        /// restores ownerForm.
        /// </summary>
        void OnAppWindowChanged(object sender, AppWindowChangedEventArgs args)
        {
            this.UIThread(() =>
            {
                _inAppChangedEvent = true;

                if (args.Percentage != appWindowPercentage)
                {
                    // Pending Chromium and WinForms messages are processed before the resize and
                    // again after it.
                    Cef.DoMessageLoopWork();
                    System.Windows.Forms.Application.DoEvents();
                    decimal delta = Math.Abs(args.Percentage) / 100;
                    
                    int borderWidth = 0;
                    int titleBarHeight = 0;
                    
                    if (delta > 0)
                    {
                        this.FormBorderStyle = FormBorderStyle.Sizable;
                        // Border width is measured after switching to Sizable; for example, (1936
                        // - 1920) / 2 gives 8.
                        borderWidth = (this.Width - this.ClientSize.Width) / 2;
                        titleBarHeight = this.Height - this.ClientSize.Height - (borderWidth * 2);
                        // Worked case with screenBounds 0..1080 and a taskbar of 40: the maximum
                        // height 540 gives _minTop 540, and the minimum height max(40, 54) = 54
                        // gives _maxTop 1026. The docked window therefore ranges from half the
                        // screen down to 5 percent or the taskbar height, whichever is larger.
                        _calculatedMaxHeight = Convert.ToInt32(Math.Round(screenBounds.Height * 0.5, MidpointRounding.AwayFromZero));
                        _minTop = screenBounds.Bottom - _calculatedMaxHeight;
                        
                        _calculatedMinHeight = Math.Max(_taskbarHeight, Convert.ToInt32(Math.Round(screenBounds.Height * 0.05, MidpointRounding.AwayFromZero)));
                        _maxTop = screenBounds.Bottom - _calculatedMinHeight;
                        
                        // The width pushes a border outside the screen on each side. Each height
                        // limit adds one borderWidth, matching the windowHeight formula below.
                        this.MaximumSize = new Size(screenBounds.Width + borderWidth * 2, _calculatedMaxHeight + borderWidth);
                        this.MinimumSize = new Size(screenBounds.Width + borderWidth * 2, _calculatedMinHeight + borderWidth);

                        // RegisterBar runs here and again after the final resize, so ABSetPos
                        // realigns the window to its new size.
                        RegisterBar();

                        // Owner is cleared so the topmost docked window no longer depends on
                        // ownerForm.
                        this.Owner = null;
                        this.TopMost = true;
                        this.ShowInTaskbar = true;
                    }
                    else
                    {
                        // Full-screen case: the top clamps to 0..screen bottom, and minimum and
                        // maximum sizes of 0 remove the limits again.
                        _lastSetTop = 0;
                        _minTop = 0;
                        _maxTop = screenBounds.Bottom;
                        UnregisterBar();
                        this.FormBorderStyle = FormBorderStyle.None;
                        this.TopMost = false;
                        this.Owner = ownerForm;
                        this.MinimumSize = new Size(0, 0);
                        this.MaximumSize = new Size(0, 0);
                    }

                    // The top is the percentage of screen height clamped into the allowed top
                    // range.
                    int windowTop = Convert.ToInt32(Math.Round(screenBounds.Height * delta, MidpointRounding.AwayFromZero));
                    // For example, 30 percent of 1080 gives 324, which is raised to _minTop 540
                    // when docked; 0 percent gives 0 in full screen, so the window covers
                    // screenBounds.
                    if (windowTop < _minTop)
                        windowTop = _minTop;
                    else if (windowTop > _maxTop)
                        windowTop = _maxTop;

                    // The height runs from the top to the screen bottom plus one border width, and
                    // the left edge moves out by borderWidth. With borderWidth 8 and top 540 on a
                    // 1080 screen, the window is 548 tall at x = -8.
                    int windowHeight = (screenBounds.Bottom - windowTop) + borderWidth;
                    this.Location = new Point(screenBounds.Left - borderWidth, windowTop);
                    this.Size = new Size(screenBounds.Width + borderWidth * 2, windowHeight);
                    // The absolute value is stored, matching the comparison at the top of this
                    // handler.
                    appWindowPercentage = Math.Abs(args.Percentage);
                    WindowState = FormWindowState.Normal;
                    this.BringToFront();
                    this.Refresh();

                    if (delta > 0)
                        RegisterBar();

                    Cef.DoMessageLoopWork();
                    System.Windows.Forms.Application.DoEvents();
                }
                else
                {
                    WindowState = FormWindowState.Normal;
                    this.BringToFront();
                    this.Refresh();                    
                }
            });
            // Cleared after the UIThread call, outside the lambda.
            _inAppChangedEvent = false;
        }

        /// <summary>
        /// Closes and disposes the copy-status window and nulls the field, so the next
        /// OnShowCopyStatus creates a fresh one. Errors during teardown are swallowed.
        /// </summary>
        void HideMessageDisplay()
        {
            this.UIThreadInvoke(() =>
            {
                if (_messageDisplay != null)
                {
                    try
                    {
                        _messageDisplay.Hide();
                        _messageDisplay.Close();
                        _messageDisplay.Dispose();
                        _messageDisplay = null;
                        this.BringToFront();
                        this.Refresh();
                    }
                    catch { }
                }
            });
        }

        /// <summary>
        /// Puts a black, borderless, topmost form over screenBounds and makes it the owner of a
        /// system-modal message box. After m.Show returns, the backdrop is disposed and this window
        /// is raised and repainted.
        /// </summary>
        void OnShowErrorMessage(object sender, ShowErrorMessageArgs args)
        {
            this.UIThreadInvoke(() =>
            {
                Form tempScreen = new Form();
                tempScreen.StartPosition = FormStartPosition.Manual;
                tempScreen.Size = new Size(screenBounds.Size.Width, screenBounds.Size.Height);
                tempScreen.Location = new Point(screenBounds.Location.X, screenBounds.Location.Y);
                tempScreen.Owner = null;
                tempScreen.ControlBox = false;
                tempScreen.MinimizeBox = false;
                tempScreen.MaximizeBox = false;
                tempScreen.WindowState = FormWindowState.Normal;
                tempScreen.FormBorderStyle = FormBorderStyle.None;
                tempScreen.ShowInTaskbar = false;
                tempScreen.TopMost = true;
                tempScreen.BackColor = Color.Black;
                tempScreen.Show();
                //IWin32Window is used to set win32 owner
                OBVOTIX.ITS.MessageBoxIndirect m = new OBVOTIX.ITS.MessageBoxIndirect(tempScreen, args.Message, args.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                m.Modality = OBVOTIX.ITS.MessageBoxIndirect.MessageBoxExModality.MB_SYSTEMMODAL;
                m.Show();
                try
                {
                    tempScreen.Hide();
                    tempScreen.Close();
                    tempScreen.Dispose();
                    tempScreen = null;
                    this.BringToFront();
                    this.Refresh();
                }
                catch { }
            });
        }

        /// <summary>
        /// Replaces any graphic message already shown. With a bottomGraphic the screen is a modal
        /// dialog that is disposed as soon as it closes. Without one it stays open in
        /// _graphicMessageScreen until HideGraphicMessageScreen, which HideTransitionScreen also
        /// calls. This form owns it only while TopMost, which is the docked state.
        /// </summary>
        void CreateGraphicMessage(byte[] topGraphic, String topMessage, byte[] bottomGraphic, String bottomMessage)
        {
            this.UIThreadInvoke(() =>
            {
                HideGraphicMessageScreen();

                Engine.LogDriver("Start CreateGraphicMessage");
                    
                _graphicMessageScreen = new GraphicMessage(topGraphic, topMessage, bottomGraphic, bottomMessage);

                if (bottomGraphic != null)
                {
                    if (this.TopMost)
                        _graphicMessageScreen.ShowDialog(this);
                    else
                        _graphicMessageScreen.ShowDialog();

                    _graphicMessageScreen.Dispose();
                    _graphicMessageScreen = null;
                }
                else
                {
                    if (this.TopMost)
                        _graphicMessageScreen.Show(this);
                    else
                        _graphicMessageScreen.Show();

                    _graphicMessageScreen.Refresh();
                }

                Engine.LogDriver("End CreateGraphicMessage");
            });
        }

        void OnShowGraphicMessage(object sender, ShowGraphicMessageArgs args)
        {
            this.CreateGraphicMessage(args.TopGraphic, args.TopMessage, args.BottomGraphic, args.BottomMessage);
        }

        /// <summary>
        /// The status window is created on the first message and reused for later ones until
        /// OnCopyComplete closes it. Each message is also logged.
        /// </summary>
        void OnShowCopyStatus(object sender, ShowCopyStatusArgs args)
        {
            this.UIThreadInvoke(() =>
            {
                if (_messageDisplay == null)
                {
                    _messageDisplay = new MessageDisplay();
                    _messageDisplay.Show(this);
                }

                _messageDisplay.messageLabel.Text = args.Message;
                _messageDisplay.Refresh();
                Engine.LogDriver(args.Message);
            });
        }

        void OnCopyComplete(object sender, EventArgs args)
        {
            HideMessageDisplay();
            this.UIThreadInvoke(() => Engine.LogDriver("Copy Complete"));
        }

        /// <summary>
        /// The list from page script reaches the security component only when security was started;
        /// in exam-debugging mode _security is null and the call is skipped.
        /// </summary>
        void OnWhitelistApplications(object sender, WhitelistApplicationsArgs args)
        {
            this.UIThreadInvoke(() =>
            {
                if (_security != null)
                    _security.SetAdditionalWhiteLists(args.Whitelist);
            });
        }

        void OnCopyLog(object sender, CopyLogArgs args)
        {
            this.UIThreadInvoke(() => Engine.LogDriver(args.Log));
        }

        void OnClearClipboard(object sender, EventArgs args)
        {
            this.UIThreadInvoke(() => WinAPI.ClearClipboard());
        }

        void ExitMenuItemClick(object sender, EventArgs e)
        {
            ExitApplication();
        }

        void ExitApplication()
        {
            this.Close();
        }

        /// <summary>
        /// Hides the transition screen around a script dialog and remembers that it did so.
        /// </summary>
        void OnBeforeJSDialog(object sender, EventArgs e)
        {
            if (_transitionScreen != null)
            {
                _transitionScreenWasDisplayed = true;
                OnHideTransitionScreen(sender, e);
            }
        }

        /// <summary>
        /// Shows the screen again with the arguments of the dialog event, then clears the flag. A
        /// dialog that began with no transition screen shows none afterwards.
        /// </summary>
        void OnAfterJSDialog(object sender, ShowTransitionScreenArgs e)
        {
            if (_transitionScreenWasDisplayed)
            {
                OnShowTransitionScreen(sender, e);
                _transitionScreenWasDisplayed = false;
            }
        }

        /// <summary>
        /// The activity log window is shown without an owner, while CreateDriverLog passes this
        /// form as owner.
        /// </summary>
        void CreateActivityLog()
        {
            this.UIThread(() =>
            {
                Engine.LogDriver("Start CreateActivityLog");
                _activityLog = new LogDisplay(false, "Activity Log");
                _activityLog.Show();
                _activityLog.DisplayLog();
                Engine.LogDriver("End CreateActivityLog");
            });
        }

        void DisplayActivityLog()
        {
            _activityLog.UIThread(() =>
            {
                Engine.LogDriver("Start DisplayActivityLog");
                _activityLog.DisplayLog();
                Engine.LogDriver("End DisplayActivityLog");
            });
        }

        /// <summary>
        /// A new window is built when none exists or the last one was closed and disposed;
        /// otherwise the open window redisplays its log on its own thread.
        /// </summary>
        void OnShowActivityLog(Object sender, EventArgs e)
        {
            if (_activityLog == null || _activityLog.IsDisposed)
                CreateActivityLog();
            else
                DisplayActivityLog();
        }

        void CreateDriverLog()
        {
            this.UIThread(() =>
            {
                Engine.LogDriver("Start CreateDriverLog");
                _driverLog = new LogDisplay(true, "Driver Log");
                _driverLog.Show(this);
                _driverLog.DisplayLog();
                Engine.LogDriver("End CreateDriverLog");
            });
        }

        void DisplayDriverLog()
        {
            _driverLog.UIThread(() =>
            {
                Engine.LogDriver("Start DisplayDriverLog");
                _driverLog.DisplayLog();
                Engine.LogDriver("End DisplayDriverLog");
            });
        }

        /// <summary>
        /// Same create-or-refresh rule as OnShowActivityLog, applied to the driver log.
        /// </summary>
        void OnShowDriverLog(Object sender, EventArgs e)
        {
            if (_driverLog == null || _driverLog.IsDisposed)
                CreateDriverLog();
            else
                DisplayDriverLog();
        }

        /// <summary>
        /// The transition form is owned by this window only while TopMost, which is the docked
        /// state.
        /// </summary>
        void CreateTransitionScreen(String message, byte[] logo, String fontName, float fontSize, FontStyle fontStyle)
        {
            this.UIThreadInvoke(() =>
            {
                Engine.LogDriver("Start CreateTransitionScreen");
                _transitionScreen = new Transition(message, logo, fontName, fontSize, fontStyle);

                if (this.TopMost)
                    _transitionScreen.Show(this);
                else
                    _transitionScreen.Show();

                _transitionScreen.Refresh();
                Engine.LogDriver("End CreateTransitionScreen");
            });
        }
        
        /// <summary>
        /// Any current transition screen is closed first, so at most one exists. In exam-debugging
        /// mode none is created.
        /// </summary>
        void OnShowTransitionScreen(object sender, ShowTransitionScreenArgs e)
        {
            if( _transitionScreen != null )
                HideTransitionScreen();

            if(!(OBVOTIX.ITS.Engine.qaMode && ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.ExamDebugging)) == ((long)ModeOptions.ExamDebugging))))
                CreateTransitionScreen(e.Message, e.Logo, e.FontName, e.FontSize, e.FontStyle);
        }

        /// <summary>
        /// Centers the icon on the form; with the form 1920x1080 at 0,0 and a 100x100 icon, it
        /// lands at (910, 490). Nothing is created before the first load finishes or while an icon
        /// is already showing.
        /// </summary>
        void OnShowWaitingIcon(object sender, EventArgs e)
        {
            if (_waitingIcon == null)
            {
                this.UIThreadInvoke(() =>
                {
                    if (_waitingIconAllowed)
                    {
                        Engine.LogDriver("Start OnShowWaitingIcon");
                        _waitingIcon = new Waiting();
                        int offsetX = (this.Size.Width - _waitingIcon.Size.Width) / 2 + this.Location.X;
                        int offsetY = (this.Size.Height - _waitingIcon.Size.Height) / 2 + this.Location.Y;
                        _waitingIcon.Location = new Point(offsetX, offsetY);
                        _waitingIcon.Show(this);
                        _waitingIcon.Refresh();
                        this.Refresh();
                        Engine.LogDriver("End OnShowWaitingIcon");
                    }
                });
            }
        }

        /// <summary>
        /// The null check runs before marshaling, and the field is nulled on the UI thread after
        /// disposal.
        /// </summary>
        void OnHideWaitingIcon(object sender, EventArgs e)
        {
            if (_waitingIcon != null)
            {
                this.UIThreadInvoke(() =>
                {
                    Engine.LogDriver("Start OnHideWaitingIcon");
                    _waitingIcon.Hide();
                    _waitingIcon.Close();
                    _waitingIcon.Dispose();
                    _waitingIcon = null;
                    Engine.LogDriver("End OnHideWaitingIcon");
                });
            }
        }

        /// <summary>
        /// Once this is set, zoom hotkeys go to the page's ZoomHandler instead of the built-in zoom
        /// levels; nothing in this form sets it back.
        /// </summary>
        void OnRegisterZoomHandler(object sender, EventArgs e)
        {
            this.UIThreadInvoke(() => _zoomFunctionRegistered = true);
        }

        void OnHideTransitionScreen(object sender, EventArgs e)
        {
            HideTransitionScreen();
        }

        /// <summary>
        /// Starts PingConsole on a long-running task, once per form, when Engine ping is enabled
        /// and the window is visible. A non-null _pingTask blocks a second start.
        /// </summary>
        void OnNavigationComplete(object sender, EventArgs e)
        {
            this.UIThreadInvoke(() =>
            {
                if (_pingTask == null && Engine.isPingEnabled && this.Visible)
                {
                    Engine.LogDriver("Start Starting Ping Thread");
                    _cancelPingTask = new CancellationTokenSource();
                    _pingTask = Task.Factory.StartNew(PingConsole, _cancelPingTask.Token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
                    Engine.LogDriver("End Starting Ping Thread");
                }
            });
        }

        /// <summary>
        /// Closes and disposes the modeless graphic message, if any, and nulls the field.
        /// </summary>
        void HideGraphicMessageScreen()
        {
            this.UIThreadInvoke(() =>
            {
                if (_graphicMessageScreen != null)
                {
                    Engine.LogDriver("Start HideGraphicMessage");
                    _graphicMessageScreen.Hide();
                    _graphicMessageScreen.Close();
                    _graphicMessageScreen.Dispose();
                    _graphicMessageScreen = null;
                    Engine.LogDriver("End HideGraphicMessage");
                }
            });
        }

        /// <summary>
        /// Closes any graphic message first, then the transition screen, then raises and repaints
        /// this window.
        /// </summary>
        void HideTransitionScreen()
        {
            HideGraphicMessageScreen();

            this.UIThreadInvoke(() =>
            {
                if (_transitionScreen != null)
                {
                    Engine.LogDriver("Start HideTransitionScreen");
                    _transitionScreen.Hide();
                    _transitionScreen.Close();
                    _transitionScreen.Dispose();
                    _transitionScreen = null;
                    this.BringToFront();
                    this.Refresh();
                    Engine.LogDriver("End HideTransitionScreen");
                }
            });
        }

        void AboutToolStripMenuItemClick(object sender, EventArgs e)
        {
            var box = new AboutBox();
            box.ShowDialog();
        }

        void ZoomInToolStripMenuItemClick(object sender, EventArgs e)
        {
        }

        void ZoomOutToolStripMenuItemClick(object sender, EventArgs e)
        {
        }

        void CurrentZoomLevelToolStripMenuItemClick(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Load errors are only logged, with the CEF error code and text.
        /// </summary>
        void OnLoadError(object sender, LoadErrorEventArgs args)
        {
            DisplayOutput("Load Error - " + args.ErrorCode.ToString() + ": " + args.ErrorText);
        }

        void OnBrowserConsoleMessage(object sender, ConsoleMessageEventArgs args)
        {
            DisplayOutput(string.Format("Console - Line: {0}, Source: {1}, Message: {2}", args.Line, args.Source, args.Message));
        }

        void OnBrowserStatusMessage(object sender, StatusMessageEventArgs args)
        {
        }

        /// <summary>
        /// Saved for the widget search in OnIsBrowserInitializedChanged.
        /// </summary>
        void OnBrowserHandleCreated(object sender, EventArgs e)
        {
            browserHandle = ((Control)Browser).Handle;
        }

        /// <summary>
        /// Runs each time a load finishes. It allows the waiting icon, forces this window to the
        /// foreground, repaints it with all children, then focuses the form and the browser.
        /// SetForegroundWindow is wrapped in an AttachThreadInput attach and detach, using ids from
        /// ManagedThreadId and GetWindowThreadProcessId; any exception is swallowed.
        /// </summary>
        void OnBrowserLoadingStateChanged(object sender, LoadingStateChangedEventArgs args)
        {
            //Wait for the Page to finish loading
            if(!args.IsLoading)
                this.UIThread(() =>
            {
                try
                {
                    _waitingIconAllowed = true;

                    int processId = 0;
                    int threadId = Thread.CurrentThread.ManagedThreadId;
                    int targetThreadId = WinAPI.GetWindowThreadProcessId(this.Handle, ref processId);
                    WinAPI.AttachThreadInput((uint)threadId, (uint)targetThreadId, true);
                    WinAPI.SetForegroundWindow(this.Handle);
                    WinAPI.AttachThreadInput((uint)threadId, (uint)targetThreadId, false);
                    this.BringToFront();
                    this.Refresh();
                    WinAPI.RedrawWindow(this.Handle, System.IntPtr.Zero, System.IntPtr.Zero, WinAPI.RedrawWindowFlags.Invalidate | WinAPI.RedrawWindowFlags.UpdateNow | WinAPI.RedrawWindowFlags.AllChildren);
                    WinAPI.UpdateWindow(this.Handle);

                    this.Focus();
                    Browser.Focus();
                }
                catch { }
            });
        }

        void OnBrowserTitleChanged(object sender, TitleChangedEventArgs args)
        {
        }

        void OnBrowserAddressChanged(object sender, AddressChangedEventArgs args)
        {
        }

        /// <summary>
        /// After initialization with the multi-threaded loop, a pool task polls every 10 ms for the
        /// Chromium child widget under browserHandle and attaches the interceptor to it. The loop
        /// ends only once a handle is found, and an exception ends it silently.
        /// </summary>
        void OnIsBrowserInitializedChanged(object sender, EventArgs args)
        {
            if (Browser.IsBrowserInitialized)
            {
                var browserHost = Browser.GetBrowser().GetHost();
                var requestContext = browserHost.RequestContext;

                if (multiThreadedMessageLoopEnabled)
                {
                    Task.Run(() =>
                    {
                        try
                        {
                            while (true)
                            {
                                IntPtr hdl;
                                if (ChromeWidgetHandleFinder.TryFindHandle(browserHandle, out hdl))
                                {
                                    messageInterceptor = new ChromeWidgetMessageInterceptor((ChromiumWebBrowser)Browser, hdl, message =>
                                    {
                                        // For each WM_MOUSEACTIVATE inside the page,
                                        // WM_NCLBUTTONDOWN with zero parameters is posted to the
                                        // window that the message's wParam names, which for this
                                        // message is the top-level parent.
                                        if (message.Msg == ((Int32)WinAPI.WindowsMessages.WM_MOUSEACTIVATE))
                                        {
                                            IntPtr wp = message.WParam;
                                            WinAPI.PostMessage(wp, ((UInt32)WinAPI.WindowsMessages.WM_NCLBUTTONDOWN), IntPtr.Zero, IntPtr.Zero);
                                        }
                                    });
                                    break;
                                }

                                Thread.Sleep(10);
                            }
                        }
                        catch { }
                    });
                }
            }
        }


        void SetCanGoBack(bool canGoBack)
        {
        }

        void SetCanGoForward(bool canGoForward)
        {
        }

        void SetIsLoading(bool isLoading)
        {
        }

        /// <summary>
        /// Runs the script asynchronously through the UI thread helper; no result is returned.
        /// </summary>
        public void ExecuteScript(string script)
        {
            this.UIThread(() =>
            {
                Browser.ExecuteScriptAsync(script);
            });
        }

        /// <summary>
        /// Blocks the caller until evaluation completes and returns the whole JavascriptResponse,
        /// not just its value. A faulted task surfaces from Wait as an AggregateException.
        /// </summary>
        public object EvaluateScript(string script)
        {
            var task = Browser.EvaluateScriptAsync(script);

            task.Wait();
            return task.Result;

        }

        /// <summary>
        /// DisplayOutput can be called from other threads, marshal the call to main thread.
        /// </summary>
        /// <param name="output">Output Text</param>
        public void DisplayOutput(string output)
        {
            // Callable from any thread; the log call is marshaled through UIThreadInvoke.
            this.UIThreadInvoke(() => Engine.LogDriver(output));
        }

        void HandleToolStripLayout(object sender, LayoutEventArgs e)
        {
        }

        void GoButtonClick(object sender, EventArgs e)
        {
        }

        void BackButtonClick(object sender, EventArgs e)
        {
            Browser.Back();
        }

        void ForwardButtonClick(object sender, EventArgs e)
        {
            Browser.Forward();
        }

        void UrlTextBoxKeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
            }
        }

        /// <summary>
        /// Only strings that Uri.IsWellFormedUriString accepts, relative or absolute, are loaded;
        /// anything else is ignored without notice.
        /// </summary>
        void LoadUrl(string url)
        {
            if (Uri.IsWellFormedUriString(url, UriKind.RelativeOrAbsolute))
            {
                Browser.Load(url);
            }
        }

        public async void CopySourceToClipBoardAsync()
        {
            // The page source is awaited first, then placed on the clipboard and logged.
            var htmlSource = await Browser.GetSourceAsync();
            Clipboard.SetText(htmlSource); // Requires that the main method be marked with [STAThread]
            DisplayOutput("HTML Source copied to clipboard");
        }

        void ToggleBottomToolStrip()
        {
        }

        void FindNextButtonClick(object sender, EventArgs e)
        {
            Find(true);
        }

        void FindPreviousButtonClick(object sender, EventArgs e)
        {
            Find(false);
        }

        void Find(bool next)
        {
        }

        void FindTextBoxKeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                Find(true);
            }
        }

        public void ShowFind()
        {
            ToggleBottomToolStrip();
        }

        void FindCloseButtonClick(object sender, EventArgs e)
        {
            ToggleBottomToolStrip();
        }

        /// <summary>
        /// Skips forms that have no handle yet or are already disposed; the others are hidden,
        /// closed and disposed in that order.
        /// </summary>
        void CloseLogForm(LogDisplay logForm)
        {
            if (logForm != null
                && logForm.IsHandleCreated
                && !logForm.IsDisposed)
            {
                logForm.Hide();
                logForm.Close();
                logForm.Dispose();
            }
        }

        void BrowserForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Need to first close the form that owns the browser to stop mouse and keyboard input from working since the form is put in 
            // a modal state because of the CEF Message Loop
            if (e.CloseReason != CloseReason.UserClosing)
            {
                // Only non-user close reasons reach this teardown; a UserClosing close is
                // cancelled in the else branch. The order is: drop the app bar and hide, close the
                // logs, stop ping, restore the registry, shut down external, detach from Engine,
                // stop security, release hotkeys, tear down the browser, and close the overlays.
                UnregisterBar();
                this.Visible = false;

                if (_activityLog != null)
                {
                    Engine.LogDriver("Start Closing Activity Log Display");
                    CloseLogForm(_activityLog);
                    _activityLog = null;
                    Engine.LogDriver("End Closing Activity Log Display");
                }

                if (_driverLog != null)
                {
                    Engine.LogDriver("Start Closing Driver Log Display");
                    CloseLogForm(_driverLog);
                    _driverLog = null;
                    Engine.LogDriver("End Closing Driver Log Display");
                }

                // Stops the ping loop before the browser goes away, because the loop posts to this
                // window and WndProc uses Browser.
                if (Engine.isPingEnabled && _pingTask != null)
                {
                    Engine.LogDriver("Start Stopping Console Ping");

                    // Cancel wakes PingConsole's WaitOne, and Wait blocks until that method
                    // returns before the task is disposed.
                    this.UIThreadInvoke(() =>
                    {
                        _cancelPingTask.Cancel();
                        _pingTask.Wait();
                        _pingTask.Dispose();
                        _pingTask = null;
                    });
                    
                    Engine.LogDriver("End Stopping Console Ping");
                }

                if (!(OBVOTIX.ITS.Engine.qaMode && ((OBVOTIX.ITS.Engine.testOptions & ((long)ModeOptions.ExamDebugging)) == ((long)ModeOptions.ExamDebugging))))
                {
                    Engine.LogDriver("Start Restoring Task Manager");

                    try
                    {
                        // CreateSubKey opens the key or creates it if it is missing, so the 0 is
                        // written even where loading could not open the key. Errors are swallowed
                        // as they were at load.
                        using (RegistryKey currentUserKey = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Policies\System\", RegistryKeyPermissionCheck.ReadWriteSubTree))
                        {
                            if (currentUserKey != null)
                                currentUserKey.SetValue("DisableTaskMgr", "0", RegistryValueKind.DWord);
                        }
                    }
                    catch { }

                    try
                    {
                        using (RegistryKey localMachineKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System\", RegistryKeyPermissionCheck.ReadWriteSubTree))
                        {
                            if (localMachineKey != null)
                                localMachineKey.SetValue("HideFastUserSwitching", "0", RegistryValueKind.DWord);
                        }
                    }
                    catch { }

                    Engine.LogDriver("End Restoring Task Manager");
                }

                try
                {
                    external.Shutdown();
                }
                catch { }

                Engine.browserForm = null;

                this.Visible = false;
                System.Windows.Forms.Application.DoEvents();
                this.Visible = false;

                if (_security != null) // Stop security if the browser is exited
                {
                    Engine.LogDriver("Start StopSecurity");
                    _security.StopSecurity();
                    Engine.LogDriver("End StopSecurity");
                }

                WinAPI.UnregisterHotKey(this);

                Engine.LogDriver("Start RemoveBrowserControl");
                // The control is removed from the form and pointed at about:blank, and pending
                // Chromium and WinForms messages are processed before Dispose.
                if (Browser != null)
                {
                    this.Controls.Remove((Control)Browser);
                    Browser.Load("about:blank");
                    Cef.DoMessageLoopWork();
                    System.Windows.Forms.Application.DoEvents();
                    Browser.Dispose();
                }
                Browser = null;
                Engine.LogDriver("End RemoveBrowserControl");

                HideTransitionScreen();
            }
            else
                e.Cancel = true;
        }

        /// <summary>
        /// Walks the tree depth-first: each child found by the Win32_Process ParentProcessID query
        /// is killed with its own descendants before the parent. For 100 → 200 → 300 the kills run
        /// 300, 200, 100. pid 0 returns at once, and a process already gone throws
        /// ArgumentException from GetProcessById, which is ignored.
        /// </summary>
        private static void KillProcessAndChildren(int pid)
        {
            if (pid == 0)
            {
                return;
            }
            ManagementObjectSearcher searcher = new ManagementObjectSearcher
                    ("Select * From Win32_Process Where ParentProcessID=" + pid);
            ManagementObjectCollection moc = searcher.Get();
            foreach (ManagementObject mo in moc)
            {
                KillProcessAndChildren(Convert.ToInt32(mo["ProcessID"]));
            }
            try
            {
                Process proc = Process.GetProcessById(pid);
                proc.Kill();
            }
            catch (ArgumentException)
            {
                // Process already dead
            }
        }

        /// <summary>
        /// Kills every descendant through KillProcessAndChildren but leaves pid itself running; pid
        /// 0 returns at once.
        /// </summary>
        private static void KillProcessChildren(int pid)
        {
            if (pid == 0)
            {
                return;
            }
            ManagementObjectSearcher searcher = new ManagementObjectSearcher
                    ("Select * From Win32_Process Where ParentProcessID=" + pid);
            ManagementObjectCollection moc = searcher.Get();
            foreach (ManagementObject mo in moc)
            {
                KillProcessAndChildren(Convert.ToInt32(mo["ProcessID"]));
            }
        }

        /// <summary>
        /// Records the target window and resolves its owning process id through
        /// GetWindowThreadProcessId into _mainOfficeProcess.
        /// </summary>
        void HookWindow(IntPtr officeWindow, List<IntPtr> netuiWindows)
        {
            _mainOfficeWindow = officeWindow;
            int processId = 0;
            WinAPI.GetWindowThreadProcessId(officeWindow, ref processId);
            _mainOfficeProcess = processId;
        }

        void UnhookWindow()
        {
            _mainOfficeWindow = IntPtr.Zero;
        }

        void ClearWindowHook()
        {
            UnhookWindow();
        }

        void HookKeyboard(int officeApplicationType)
        {
        }

        void UnhookKeyboard()
        {
        }

        void OnHookOfficeApplication(object sender, OfficeHookArgs args)
        {
            HookApplication(args.OfficeWindow, args.NetUIWindow, args.OfficeApplicationType, args.ReadOnly);
        }

        void OnUnhookOfficeApplication(object sender, EventArgs args)
        {
            UnhookApplication();
        }

        void OnClearOfficeApplication(object sender, EventArgs args)
        {
            ClearApplicationHooks();
        }

        /// <summary>
        /// All hook state changes run through UIThreadInvoke. The readOnly flag is stored and
        /// logged, then the keyboard and window hooks are set; UnhookApplication resets the flag to
        /// false.
        /// </summary>
        void HookApplication(IntPtr officeWindow, List<IntPtr> netUIWindow, int officeApplicationType, Boolean readOnly)
        {
            this.UIThreadInvoke(() =>
            {
                _isAppReadOnly = readOnly;

                if (_isAppReadOnly)
                    Engine.LogDriver("ReadOnly Application");

                HookKeyboard(officeApplicationType);
                HookWindow(officeWindow, netUIWindow);
            });
        }

        void UnhookApplication()
        {
            this.UIThreadInvoke(() =>
            {
                UnhookKeyboard();
                UnhookWindow();
                _isAppReadOnly = false;
            });
        }

        void ClearApplicationHooks()
        {
            this.UIThreadInvoke(() =>
            {
                ClearKeyboardHook();
                ClearWindowHook();
            });
        }

        void ClearKeyboardHook()
        {
            UnhookKeyboard();
        }

        /// <summary>
        /// Asks the page to stop timing with ToggleTiming(0), but only when it reports load
        /// complete and is not navigating; the script returns true when it made the call. A null
        /// frame yields false. A failed evaluation throws with the response message, which the
        /// WndProc continuation sees as a faulted task and reports as "False".
        /// </summary>
        public static async Task<Boolean> PauseExamTimer(IFrame frame)
        {
            Engine.LogDriver("Start Pausing Exam Timer from Ping");

            if (frame == null)
                return await Task.FromResult(false);

            var script = @"(function ()
                    {
                        try {
                            if (veltador.veltadorLoadComplete && !veltador.isNavigating) {
                                veltador.ToggleTiming(0);
                                return true;
                            }
                        }
                        catch(e) {}
                        return false;
                    })();";

            var response = await frame.EvaluateScriptAsync(script);

            if (!response.Success)
            {
                throw new Exception(response.Message);
            }

            Boolean resultValue = (Boolean)response.Result;

            Engine.LogDriver(String.Format("End Pausing Exam Timer from Ping, Success = {0}", resultValue));

            return resultValue;
        }

        public static async Task<Boolean> ResumeExamTimer(IFrame frame, Int64 secondsToAdd)
        {
            Engine.LogDriver(String.Format("Start Resuming Exam Timer from Ping, Add {0} Seconds", secondsToAdd));

            if (frame == null)
                return await Task.FromResult(false);
            
            // secondsToAdd becomes milliseconds in the script; for example, 90 becomes 90000. Zero
            // skips AddTime and only restarts timing with ToggleTiming(1). Doubled braces are
            // String.Format escapes for single ones.
            String script = String.Format(@"(function ()
                    {{
                        try {{
                            if (veltador.veltadorLoadComplete && !veltador.isNavigating) {{
                                var timeToAdd = {0};
                                if( timeToAdd != 0 ) {{
                                    veltador.AddTime(timeToAdd);
                                }}
                                veltador.ToggleTiming(1);
                                return true;
                            }}
                        }}
                        catch(e) {{}}
                        return false;
                    }})();", secondsToAdd * 1000);

            var response = await frame.EvaluateScriptAsync(script);

            if (!response.Success)
            {
                throw new Exception(response.Message);
            }

            Boolean resultValue = (Boolean)response.Result;

            Engine.LogDriver(String.Format("End Resuming Exam Timer from Ping, Success = {0}", resultValue));

            return resultValue;
        }

        /// <summary>
        /// The PAUSE navigation is scheduled 10 ms later through setTimeout, so the script returns
        /// true before navigation begins. Null-frame and failure handling match PauseExamTimer.
        /// </summary>
        public static async Task<Boolean> ShutdownExam(IFrame frame)
        {
            Engine.LogDriver("Start Shutdown Exam from Ping");

            if (frame == null)
                return await Task.FromResult(false);

            var script = @"(function ()
                    {{
                        try {{
                            if (veltador.veltadorLoadComplete && !veltador.isNavigating) {{
                                window.setTimeout(function() { veltador.navigateTD(""PAUSE""); }, 10);
                                return true;
                            }}
                        }}
                        catch(e) {{}}
                        return false;
                    }})();";

            var response = await frame.EvaluateScriptAsync(script);

            if (!response.Success)
            {
                throw new Exception(response.Message);
            }

            Boolean resultValue = (Boolean)response.Result;

            Engine.LogDriver(String.Format("End Shutdown Exam from Ping, Success = {0}", resultValue));
            return resultValue;
        }

        /// <summary>
        /// Fire-and-forget. The direction becomes a number literal (1, -1 or 0 from int.ToString),
        /// and ZoomHandler is called only when the page reports it loaded, is not navigating and
        /// defines ZoomHandler as a function. A null frame logs only the start line.
        /// </summary>
        void CallZoomHandler(IFrame frame, int zoomDirection)
        {
            Engine.LogDriver("Start Calling Javascript Zoom Handler");

            if( frame == null)
                return;

            frame.ExecuteJavaScriptAsync(String.Format(@"(function ()
                    {{
                        try {{
                            if (veltador.veltadorLoadComplete && !veltador.isNavigating && typeof(veltador.ZoomHandler) == ""function"") {{
                                veltador.ZoomHandler({0});
                            }}
                        }}
                        catch(e) {{}}
                    }})();", zoomDirection.ToString().ToLowerInvariant()));
            
            Engine.LogDriver("End Calling Javascript Zoom Handler");
        }

        /// <summary>
        /// Zoom goes to the page once it has registered a handler; otherwise it steps the Chromium
        /// zoom level through zoomLevels. The current level is read asynchronously, and the
        /// continuation runs synchronously on whichever thread completes that task.
        /// </summary>
        void ZoomBrowser(int zoomDirection)
        {
            this.UIThreadInvoke(() =>
            {
                if (_zoomFunctionRegistered == false)
                {
                    var task = Browser.GetZoomLevelAsync();
                    Double zoomLevel = 0.0;
                    task.ContinueWith(previous =>
                    {
                        if (previous.Status == System.Threading.Tasks.TaskStatus.RanToCompletion)
                        {
                            Double zoomValue = previous.Result;
                            zoomLevel = zoomValue;

                            if (zoomDirection == 1) // zoom in
                            {
                                // Zoom in picks the entry after the first one at or above the
                                // current level. For example, 0.0 matches index 9 and becomes
                                // 0.10, and 0.3 matches 0.50 and becomes 0.75. At 4.0 or above no
                                // step is taken.
                                for (int zoomLevelIndex = 0; zoomLevelIndex < zoomLevels.Length; zoomLevelIndex++)
                                {
                                    if (zoomValue <= zoomLevels[zoomLevelIndex])
                                    {
                                        if (zoomLevelIndex < (zoomLevels.Length - 1))
                                        {
                                            zoomLevel = zoomLevels[zoomLevelIndex + 1];
                                            break;
                                        }
                                    }
                                }
                            }
                            else if (zoomDirection == -1) // zoom out
                            {
                                // Zoom out scans downward for the first entry at or below the
                                // current level and picks the one before it. For example, 0.0
                                // becomes -0.10, and -0.3 matches -0.5 and becomes -0.75. At -4.0
                                // or below nothing changes.
                                for (int zoomLevelIndex = zoomLevels.Length - 1; zoomLevelIndex >= 0; zoomLevelIndex--)
                                {
                                    if (zoomValue >= zoomLevels[zoomLevelIndex])
                                    {
                                        if (zoomLevelIndex > 0)
                                        {
                                            zoomLevel = zoomLevels[zoomLevelIndex - 1];
                                            break;
                                        }
                                    }
                                }
                            }
                            else // set the zoom to the default of 0.0
                            {
                                zoomLevel = 0.0;
                            }

                            // The zoom is set only when the step changed it, so a press at a limit
                            // does nothing.
                            if (zoomValue != zoomLevel)
                                Browser.SetZoomLevel(zoomLevel);
                        }

                    }, TaskContinuationOptions.ExecuteSynchronously);
                }
                else
                {
                    CallZoomHandler(Browser.GetFocusedFrame(), zoomDirection);
                }
            });
        }

        protected override CreateParams CreateParams
        {
            get
            {
                // Because the caption bits are removed from the window style, the form shows no
                // title bar even when FormBorderStyle is Sizable.
                CreateParams cp = base.CreateParams;

                // Here are the bit masks values from WinUser.h   
                //#define WS_BORDER           0x00800000L  
                //#define WS_DLGFRAME         0x00400000L

                // remove WS_CAPTION (WS_BORDER | WS_DLGFRAME) flags
                cp.Style &= ~(0x400000 | 0x800000);

                return cp;
            }
        }

        /// <summary>
        /// Registers with the shell as an app bar once, with ABM_NEW and the uCallBack message,
        /// except on Windows 7; ABSetPos runs on every call. formHwnd records the handle for
        /// UnregisterBar.
        /// </summary>
        private void RegisterBar()
        {
            WinAPI.APPBARDATA abd = new WinAPI.APPBARDATA();
            abd.cbSize = Marshal.SizeOf(abd);
            abd.hWnd = this.Handle;
            formHwnd = this.Handle;

            if (!fBarRegistered && !_isWindows7)
            {
                uCallBack = WinAPI.RegisterWindowMessage("AppBarMessage");
                abd.uCallbackMessage = uCallBack;
                WinAPI.SHAppBarMessage((int)WinAPI.ABMsg.ABM_NEW, ref abd);
                fBarRegistered = true;
            }
            // align the window with the appbar
            ABSetPos();
        }
        
        /// <summary>
        /// Clears formHwnd on every call. Only when a registration is recorded does it send
        /// ABM_REMOVE and raise the window in z-order without moving, sizing or activating it, so a
        /// second call sends nothing.
        /// </summary>
        private void UnregisterBar()
        {
            WinAPI.APPBARDATA abd = new WinAPI.APPBARDATA();
            abd.cbSize = Marshal.SizeOf(abd);
            abd.hWnd = formHwnd;
            formHwnd = IntPtr.Zero;

            if (fBarRegistered)
            {
                fBarRegistered = false;
                WinAPI.SHAppBarMessage((int)WinAPI.ABMsg.ABM_REMOVE, ref abd);
                WinAPI.SetWindowPos(this.Handle, WinAPI.HWND_TOP, 0, 0, 0, 0, WinAPI.SetWindowPosFlags.SWP_NOACTIVATE | WinAPI.SetWindowPosFlags.SWP_NOSIZE | WinAPI.SetWindowPosFlags.SWP_NOMOVE);
            }
        }
        
        /// <summary>
        /// Anchors the window to the bottom of the work area. For example, with Height 600, taskbar
        /// 40, border 8 and work-area bottom 1040: abHeight is 552 and the app-bar top is 488. The
        /// lambda then sets Top 488 and Height (1040 - 488 + 8) + 40 = 600, restoring the original
        /// height.
        /// </summary>
        private void ABSetPos()
        {
            WinAPI.APPBARDATA abd = new WinAPI.APPBARDATA();
            int borderWidth = (this.Width - this.ClientSize.Width) / 2;
            abd.cbSize = Marshal.SizeOf(abd);
            abd.hWnd = this.Handle;
            abd.uEdge = (int)WinAPI.ABEdge.ABE_BOTTOM;
            int abHeight = this.Height - _taskbarHeight - borderWidth;
            this.Height = this.Height - _taskbarHeight - borderWidth;
                        
            abd.rc.Left = screenWorkArea.Left;
            abd.rc.Right = screenWorkArea.Right;
            abd.rc.Bottom = screenWorkArea.Bottom;
            abd.rc.Top = abd.rc.Bottom - abHeight;
            // Work around for a problem with AppBar and Windows 7.
            if (!_isWindows7)
            {
                // After the shell's query may adjust the rectangle, the top is recomputed from the
                // returned bottom before ABM_SETPOS, so the requested height is kept.
                WinAPI.SHAppBarMessage((int)WinAPI.ABMsg.ABM_QUERYPOS, ref abd);
                abd.rc.Top = abd.rc.Bottom - abHeight;
                WinAPI.SHAppBarMessage((int)WinAPI.ABMsg.ABM_SETPOS, ref abd);
            }
            this.UIThread(() =>
                {
                    _lastSetTop = abd.rc.Top;
                    this.Top = _lastSetTop;
                    this.Height = (screenWorkArea.Bottom - abd.rc.Top + borderWidth) + _taskbarHeight;
                });
            
        }

        /// <summary>
        /// Handles the hotkeys, restricts non-client resizing to the top edge, reacts to display
        /// and size changes, and serves the private messages from the security and ping paths.
        /// Except for the empty private-message cases, every branch that ends in break calls
        /// base.WndProc or has already called it.
        /// </summary>
        protected override void WndProc(ref Message msg)
        {
            switch(msg.Msg)
            {
                case (Int32)WinAPI.WindowsMessages.WM_HOTKEY:
                    // WM_HOTKEY carries the modifiers in LParam's low word and the virtual key in
                    // its high word. Only the key is switched on, so Ctrl+Add and Ctrl+Oemplus
                    // both zoom in, and F1 arrives only through the registered Ctrl+Shift+F1.
                    Int16 virtualKey = (Int16)(((long)msg.LParam) >> 16);
                    switch(virtualKey)
                    {
                         case (Int32)Keys.F1:
                            this.UIThread(() =>
                            {
                                Engine.LogDriver("Admin Key Sequence CTRL+SHIFT+F1");
                                HideTransitionScreen();
                                Browser.ExecuteScriptAsync("try { if(typeof(OBVOTIXShowAdminInterface) == \"function\") OBVOTIXShowAdminInterface(); } catch(e) { }");
                            });
                            
                            break;
                        // Registered only in exam-debugging mode. Security is stopped, the
                        // transition screen is hidden, and message 16 is posted to this window.
                        case (Int32)Keys.F10:
                            this.UIThreadInvoke(() =>
                            {
                                Engine.LogDriver("Close Browser Key Sequence ALT+CTRL+SHIFT+F10");

                                if (_security != null) // Stop security if the browser is exited
                                {
                                    Engine.LogDriver("Start StopSecurity");
                                    _security.StopSecurity();
                                    Engine.LogDriver("End StopSecurity");
                                }
                            });
                            HideTransitionScreen();
                            WinAPI.PostMessage(this.Handle, 16, IntPtr.Zero, IntPtr.Zero);
                            break;
                        // Same sequence as the F10 combination, logged under its own name.
                        case (Int32)Keys.Q:
                            this.UIThreadInvoke(() =>
                            {
                                Engine.LogDriver("Close Browser Key Sequence CTRL+SHIFT+Q");
                                if (_security != null) // Stop security if the browser is exited
                                {
                                    Engine.LogDriver("Start StopSecurity");
                                    _security.StopSecurity();
                                    Engine.LogDriver("End StopSecurity");
                                }
                            });
                            HideTransitionScreen();
                            WinAPI.PostMessage(this.Handle, 16, IntPtr.Zero, IntPtr.Zero);
                            break;
                        case (Int32)Keys.Add:
                        case (Int32)Keys.Oemplus:
                            // Zoom In
                            this.ZoomBrowser(1);
                            break;
                        case (Int32)Keys.Subtract:
                        case (Int32)Keys.OemMinus:
                            // Zoom Out
                            this.ZoomBrowser(-1);
                            break;
                        case (Int32)Keys.D0:
                        case (Int32)Keys.NumPad0:
                            //default zoom
                            this.ZoomBrowser(0);
                            break;
                        // Grows the docked window by 1 percent of the screen height per press,
                        // capped at _calculatedMaxHeight. On a 1080 screen the step is 10, and at
                        // height 535 with a maximum of 540 it is cut to 5. The press acts only
                        // when the window is sizable and active, and ABSetPos then re-anchors it
                        // to the bottom.
                        case (Int32)Keys.PageUp:
                            if (this.FormBorderStyle == FormBorderStyle.Sizable && WinAPI.GetActiveWindow() == this.Handle)
                            {
                                int borderWidth = (this.Width - this.ClientSize.Width) / 2;
                                Rectangle screenBounds = Screen.FromControl(this).Bounds;
                                int resizeIncrement = (int)(screenBounds.Height * 0.01);

                                if (this.Height < _calculatedMaxHeight)
                                {
                                    appWindowPercentage = -1.0M;

                                    if (this.Height + resizeIncrement > _calculatedMaxHeight)
                                        resizeIncrement = _calculatedMaxHeight - this.Height;

                                    this.Height = this.Height + resizeIncrement;
                                    ABSetPos();
                                }
                            }
                            break;
                        // Shrinks the window by the same 1 percent step, limited at
                        // _calculatedMinHeight; for example, at 60 with a minimum of 54 the step
                        // becomes 6. appWindowPercentage is invalidated so a later page request
                        // applies again.
                        case (Int32)Keys.PageDown:
                            if (this.FormBorderStyle == FormBorderStyle.Sizable && WinAPI.GetActiveWindow() == this.Handle)
                            {
                                int borderWidth = (this.Width - this.ClientSize.Width) / 2;
                                Rectangle screenBounds = Screen.FromControl(this).Bounds;
                                int resizeIncrement = (int)(screenBounds.Height * 0.01);

                                if (this.Height > _calculatedMinHeight)
                                {
                                    appWindowPercentage = -1.0M;

                                    if ((this.Height - resizeIncrement) < _calculatedMinHeight)
                                        resizeIncrement = (this.Height - _calculatedMinHeight);

                                    this.Height = this.Height - resizeIncrement;
                                    ABSetPos();
                                }
                            }
                            break;
                     }
                    base.WndProc(ref msg);
                    break;
                // Lets the base class compute the hit first, then narrows resizing to the top
                // edge. The left and right edges and the whole bottom edge report Nowhere, and the
                // top corners report Top.
                case (Int32)WinAPI.WindowsMessages.WM_NCHITTEST:
                    base.WndProc(ref msg);
                    IntPtr hit = msg.Result;

                    HitTest ht = (HitTest)hit.ToInt32();
                    if (ht == OBVOTIX.Driver.BrowserForm.HitTest.Left || ht == OBVOTIX.Driver.BrowserForm.HitTest.Right) //disable left/right borders
                        msg.Result = new IntPtr((int)OBVOTIX.Driver.BrowserForm.HitTest.Nowhere);
                    else if (ht == OBVOTIX.Driver.BrowserForm.HitTest.TopLeft || ht == OBVOTIX.Driver.BrowserForm.HitTest.TopRight) //top corners resize vertically only
                        msg.Result = new IntPtr((int)OBVOTIX.Driver.BrowserForm.HitTest.Top);
                    else if (ht == OBVOTIX.Driver.BrowserForm.HitTest.BottomLeft || ht == OBVOTIX.Driver.BrowserForm.HitTest.BottomRight || ht == OBVOTIX.Driver.BrowserForm.HitTest.Bottom) //disable bottom border
                        msg.Result = new IntPtr((int)OBVOTIX.Driver.BrowserForm.HitTest.Nowhere);
                    break;
                // A border hit in WParam is rewritten to Nowhere before base processing, so
                // double-clicking an edge or corner triggers no default action.
                case (Int32)WinAPI.WindowsMessages.WM_NCLBUTTONDBLCLK:
                    IntPtr hit2 = msg.WParam;
                    OBVOTIX.Driver.BrowserForm.HitTest ht2 = (HitTest)hit2.ToInt32();
                    switch (ht2) //disable double click(maximize, etc)
                    {
                        case HitTest.Top:
                        case HitTest.TopLeft:
                        case HitTest.TopRight:
                        case HitTest.Bottom:
                        case HitTest.BottomLeft:
                        case HitTest.BottomRight:
                        case HitTest.Left:
                        case HitTest.Right:
                            {
                                msg.WParam = new IntPtr((int)HitTest.Nowhere);
                                msg.Result = new IntPtr(0);
                                break;
                            }
                    }
                    
                    base.WndProc(ref msg);
                    break;
                // The last percentage is sent back through external.SetupApplicationWindow after
                // appWindowPercentage is invalidated, so the equality check in OnAppWindowChanged
                // cannot skip the re-layout.
                case (Int32)WinAPI.WindowsMessages.WM_DISPLAYCHANGE:
                    Double appPercentage = (Double)appWindowPercentage;
                    appWindowPercentage = -1.0M;

                    if(external != null)
                        external.SetupApplicationWindow(appPercentage);
                    base.WndProc(ref msg);
                    break;
                // On Windows 7, a resize that OnAppWindowChanged did not start reports to the page
                // the height left above the window: screen height minus window height plus two
                // borders. For example, 1080 - 548 + 16 gives 548, passed to
                // external.ChangeApplicationHeight.
                case (Int32)WinAPI.WindowsMessages.WM_SIZE:
                case (Int32)WinAPI.WindowsMessages.WM_SIZING:
                    if (!_inAppChangedEvent && _isWindows7)
                    {
                        appWindowPercentage = -1.0M;
                        int borderWidth = (this.Width - this.ClientSize.Width) / 2;
                        int titleBarHeight = this.Height - this.ClientSize.Height - (borderWidth * 2);
                        int calculatedHeight = screenBounds.Height - this.Height + (borderWidth * 2);
                        Rectangle minSize = new Rectangle(screenBounds.Left, screenBounds.Top, screenBounds.Width, screenBounds.Height);

                        if (this.FormBorderStyle == FormBorderStyle.None)
                            minSize.Size = new Size(screenBounds.Width, calculatedHeight);

                        if (external != null)
                            external.ChangeApplicationHeight(calculatedHeight);
                    }
                    base.WndProc(ref msg);
                    break;
                // LParam carries the id of the offending process. Its name goes into the message
                // when it can still be looked up; otherwise a generic text is used. The first
                // violation logs an error, shows a system-modal box and posts message 16 to this
                // window.
                case WM_SECURITY_VIOLATION:
                    int processId = msg.LParam.ToInt32();
                    
                    this.UIThread(() =>
                        {
                            if(!_securityViolationOccurred)
                            {
                                _securityViolationOccurred = true;
                                String violationMessage = String.Empty;
                                try
                                {
                                    Process violatingProcess = Process.GetProcessById(processId);
                                    violationMessage = String.Format("{0} is not allowed to run during the administration of the exam.  The browser has been shut down and will need to be restarted.  This security violation has been logged.", violatingProcess.ProcessName);
                                }
                                catch
                                {
                                    violationMessage = "There is a process running that is not allowed to run during the administration of the exam.  The browser has been shut down and will need to be restarted.  This security violation has been logged.";
                                }

                                Engine.LogError(violationMessage);
                                //IWin32Window is used to set win32 owner
                                OBVOTIX.ITS.MessageBoxIndirect m = new OBVOTIX.ITS.MessageBoxIndirect(this, violationMessage, "Security Violation", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                m.Modality = OBVOTIX.ITS.MessageBoxIndirect.MessageBoxExModality.MB_SYSTEMMODAL;
                                m.Show();
                                WinAPI.PostMessage(this.Handle, 16, IntPtr.Zero, IntPtr.Zero);
                            }
                        }
                    );

                    break;
                // Runs the page script in the focused frame. The continuation enqueues "True" only
                // when the task completed and returned true, so a null frame, a false result or a
                // thrown evaluation all reach PingConsole as "False".
                case WM_PAUSE_TIMER:
                    this.UIThreadInvoke(() =>
                    {
                        IFrame frame = Browser.GetFocusedFrame();
                        PauseExamTimer(frame).ContinueWith((task) => resultQueue.Enqueue((task.Status == System.Threading.Tasks.TaskStatus.RanToCompletion && task.Result).ToString()) );
                    });
                    break;
                case WM_RESUME_TIMER:
                    Int64 timeValue = msg.LParam.ToInt64();
                    this.UIThreadInvoke(() =>
                    {
                        IFrame frame = Browser.GetFocusedFrame();
                        ResumeExamTimer(frame, timeValue).ContinueWith((task) => resultQueue.Enqueue((task.Status == System.Threading.Tasks.TaskStatus.RanToCompletion && task.Result).ToString()) );
                    });
                    break;
                case WM_SHUTDOWN_DRIVER:
                    this.UIThreadInvoke(() =>
                    {
                        IFrame frame = Browser.GetFocusedFrame();
                        ShutdownExam(frame).ContinueWith((task) => resultQueue.Enqueue((task.Status == System.Threading.Tasks.TaskStatus.RanToCompletion && task.Result).ToString()) );
                    });
                    break;
                case WM_INVALID_DOMAIN:
                    break;
                case WM_CLOSE_BROWSER:
                    this.UIThread(() =>
                    {
                        Engine.LogDriver("Close Browser Key Sequence CTRL+SHIFT+Q or ALT+CTRL+SHIFT+F10");
                        WinAPI.PostMessage(this.Handle, 16, IntPtr.Zero, IntPtr.Zero);
                    });
                    break;
                case WM_ZOOM_BROWSER:
                    // A WParam of 1 zooms in; any other value, including 0, zooms out, so this
                    // path never resets the zoom.
                    int zoomDirection = msg.WParam.ToInt32();
                    if (zoomDirection == 1)
                        ZoomBrowser(1); // Zoom In
                    else
                        ZoomBrowser(-1); // Zoom Out
                    break;
                // Consumed here without base.WndProc.
                case WM_UNLOCK_WINDOW:
                    break;
                case WM_REFRESH_WINDOW:
                    break;
                default:
                    // uCallBack is the app-bar message registered in RegisterBar; the wParam value
                    // 1 handled here is a position change. The window is then moved back to
                    // _lastSetTop if the shell shifted it.
                    if(msg.Msg == this.uCallBack)
                    {
                        int uState = msg.WParam.ToInt32();

                        switch(uState)
                        {
                            case 1: // ABN_POSCHANGED
                                this.UIThread(() =>
                                    {
                                        if (_lastSetTop != this.Top)
                                            this.Top = _lastSetTop;
                                    }
                                );
                                break;
                        }
                    }

                    // Just call the base class WndProc() method for any other events
                    base.WndProc(ref msg);
                    break;
            }
        }

        /// <summary>
        /// After a user drag in docked mode, a Top above _minTop snaps to the maximum height and
        /// one below _maxTop snaps to the minimum. ABSetPos then re-anchors the window, and
        /// appWindowPercentage is invalidated.
        /// </summary>
        private void BrowserForm_ResizeEnd(object sender, EventArgs e)
        {
            if (this.FormBorderStyle == FormBorderStyle.Sizable)
            {
                appWindowPercentage = -1.0M;

                if (this.Top < _minTop)
                    this.Height = this.MaximumSize.Height;
                else if (this.Top > _maxTop)
                {
                    this.Height = this.MinimumSize.Height;
                }

                this.ABSetPos();
            }
        }

        /// <summary>
        /// In read-only mode the open form named "AppBarForm" is made topmost and, on the first
        /// Shown only, given task switch buttons for this window's handle, title and icon.
        /// </summary>
        private void BrowserForm_Shown(object sender, EventArgs e)
        {
            if (((OBVOTIX.ITS.Engine.compassOptions & ((long)CompassDeviceOptions.ReadOnlyMode)) != 0))
            {
                AppBarForm appBarForm = Application.OpenForms["AppBarForm"] as AppBarForm;
                appBarForm.TopMost = true;

                if (!taskBarCreated)
                {
                    appBarForm.CreateTaskSwitchButtons(this.Handle, this.Text, this.Icon);
                    taskBarCreated = true;
                }
            }
        }

        /// <summary>
        /// Values follow the Win32 hit-test codes, for example 1 for client, 10 for the left edge
        /// and 17 for the bottom-right corner, so WM_NCHITTEST results and WM_NCLBUTTONDBLCLK
        /// wParam values cast directly.
        /// </summary>
        private enum HitTest : int
        {
            Caption = 2,
            Transparent = -1,
            Nowhere = 0,
            Client = 1,
            Left = 10,
            Right = 11,
            Top = 12,
            TopLeft = 13,
            TopRight = 14,
            Bottom = 15,
            BottomLeft = 16,
            BottomRight = 17,
            Border = 18,
        }
    }
}
