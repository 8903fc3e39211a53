/*
 * Drives a live office application and the candidate's working folder for an exam session, and
 * reports progress to the host through events. Public methods take string, number and JSON
 * arguments; they set up, save, score, reset and close the application, copy pristine files into a
 * user folder, and raise events for window layout, window hooks, transition screens and messages.
 * GetOfficeApplication creates at most one cached instance per application type, and lastOfficeApp
 * records the one that later calls act on. A typical item runs SetupVariables, then
 * SetupLiveApplication, then SaveLiveApplicationDocuments or ScoreLiveApplication, then
 * CloseLiveApplicationDocuments. _variables feeds every script phase, and the values the scripts
 * change are merged into _changedVariables.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OBVOTIX.MOS2016;
using VELTADOR;
using VELTADOR.Storage;
using BRIDATOR.Sbrowser.IO;
using CallBacklog=BRIDATOR.Sbrowser.IO.FolderSync.CallBacklog;

namespace OBVOTIX.ITS
{
    using WinAPI = OBVOTIX.WinAPI.WinAPI;

    public class ExternalObject
    {
        /// <summary>
        /// Window message posted by CloseBrowser to ask the browser window to close.
        /// </summary>
        private const uint WM_CLOSE = 0x0010;

        /// <summary>
        /// Handle of the host browser window. CloseBrowser posts WM_CLOSE to it only while
        /// WinAPI.IsWindow still accepts it; it stays IntPtr.Zero until the host assigns it.
        /// </summary>
        public IntPtr BrowserWindowHandle = IntPtr.Zero;

        #region Office Variables
        public Word word2016;
        public Excel excel2016;
        public PowerPoint powerPoint2016;
        public Access access2016;
        public Outlook outlook2016;
        /// <summary>
        /// Instance that the parameterless GetOfficeApplication returns. It is set on every typed
        /// lookup, even when that lookup yields null, and cleared by CloseApps.
        /// ShowTransitionScreen defers the screen while it is non-null.
        /// </summary>
        public IOfficeApplication lastOfficeApp;
        /// <summary>
        /// Set when GetOfficeApplication creates a new instance, before CreateApplication runs, so
        /// it stays set even if creation fails. FirstLoadWindowReset reads it and clears it.
        /// </summary>
        private bool officeAppCreated;
        /// <summary>
        /// Type string from the last typed GetOfficeApplication call. CloseApps uses it to null the
        /// matching field after closing that instance through the interface.
        /// </summary>
        private string currentApplicationType = string.Empty;
        #endregion

        #region Transition Variables
        /// <summary>
        /// Percentage last applied by SetupApplicationWindow. ResetApplicationWindow undoes it by
        /// applying the negated value, and InternalResetLiveApplication passes it to
        /// ResetApplication.
        /// </summary>
        private decimal _appWindowPercentage = 0.0m;
        private string _applicationType = string.Empty;
        private string _forcedResetMessage = string.Empty;
        /// <summary>
        /// Document XML for the current item, as given to SetupLiveApplication and replayed on each
        /// reset. The initial value is a well-formed empty root.
        /// </summary>
        private string _documentXmlString = "<documents />";
        private string _scoringScript = string.Empty;
        private string _defaultContainer = string.Empty;

        /// <summary>
        /// Set by ShowTransitionScreen and consumed by InternalShowTransitionScreen. When an office
        /// app is live, the screen waits until a later SaveLiveApplicationDocuments or a
        /// "ShowTransitionScreen" engine callback shows it.
        /// </summary>
        public bool _transitionScreenRequested;
        public bool _transitionScreenDisplayed;
        #endregion

        #region Language Text Variables
        /// <summary>
        /// Text overrides keyed without regard to case, so "CopyFail" and "copyfail" name the same
        /// entry. GetLanguageText falls back to the caller's default only when the key is absent.
        /// </summary>
        private readonly Hashtable _languageText = new Hashtable(new CaseInsensitiveEqualityComparer());
        #endregion

        #region Application Variables
        /// <summary>
        /// When true, most application calls return without touching the office app, and the
        /// window-percentage methods force 0. SetupLiveApplication clears it, and sets it again
        /// only for a read-only Outlook2016 item.
        /// </summary>
        private bool _ignoreApplicationCalls;
        private bool _useMOSPrinter;
        private string _ignoreOnErrorExtensions = string.Empty;
        private string _appUserPath = string.Empty;
        private string _projectName = string.Empty;
        private bool _readOnly;
        private bool applicationWasRefreshed;
        /// <summary>
        /// Input variables for scripts, replaced as a whole by SetupVariables. _changedVariables
        /// collects what the scripts report back, and GetChangedVariables serializes it.
        /// </summary>
        private Dictionary<string, string> _variables = new Dictionary<string, string>();
        private Dictionary<string, string> _changedVariables = new Dictionary<string, string>();
        #endregion

        #region Recovery Dialog Variables
        /// <summary>
        /// PNG bytes and prompt text for the recovery dialogs. The constructor fills them from
        /// built-in resources, SetRecoveryURID can replace them from storage, and EngineCallback
        /// passes them on in ShowGraphicMessage.
        /// </summary>
        private byte[] dialog1Graphic;
        private byte[] dialog2Graphic;
        private byte[] dialogOKGraphic;
        private byte[] dialogRecoveredGraphic;
        private byte[] dialogRecoveringGraphic;
        private string dialog1Prompt = string.Empty;
        private string dialog2Prompt = string.Empty;
        private string dialogOKPrompt = string.Empty;
        private string dialogRecoveredPrompt = string.Empty;
        private string dialogRecoveringPrompt = string.Empty;
        #endregion

        #region Events

        public event EventHandler<AppWindowChangedEventArgs> AppWindowChanged;
        public event EventHandler<SetWindowTitleEventArgs> SetWindowTitleChanged;
        /// <summary>
        /// The handler is expected to fill WindowHeight on the args. GetApplicationHeight returns
        /// whatever the args hold after the handlers run.
        /// </summary>
        public event EventHandler<GetApplicationHeightArgs> GetApplicationHeightCalled;

        public event EventHandler<ShowTransitionScreenArgs> ShowTransitionScreenCalled;
        public event EventHandler NavigationCompleteCalled;
        public event EventHandler HideTransitionScreenCalled;
        public event EventHandler ShowActivityLogCalled;
        public event EventHandler ShowDriverLogCalled;
        public event EventHandler RegisterZoomHandlerCalled;

        public event EventHandler<OfficeHookArgs> HookOfficeApplication;
        public event EventHandler UnhookOfficeApplication;
        public event EventHandler ClearOfficeApplicationHooks;

        public event EventHandler<ShowCopyStatusArgs> ShowCopyStatus;
        public event EventHandler<ShowErrorMessageArgs> ShowErrorMessage;
        public event EventHandler<ShowGraphicMessageArgs> ShowGraphicMessage;
        public event EventHandler CopyComplete;
        public event EventHandler<CopyLogArgs> CopyLog;
        public event EventHandler<WhitelistApplicationsArgs> WhitelistApplications;
        public event EventHandler ClipboardClear;

        #endregion

        #region Constructor

        /// <summary>
        /// Loads the built-in dialog images and prompts so that ShowGraphicMessage has content even
        /// if SetRecoveryURID is never called.
        /// </summary>
        public ExternalObject()
        {
            // Setup default resources
            dialog1Graphic = ImageToByte2(Properties.Resources.DefaultDialog1_png);
            dialog2Graphic = ImageToByte2(Properties.Resources.DefaultDialog2_png);
            dialogOKGraphic = ImageToByte2(Properties.Resources.DefaultDialogOK_png);
            dialogRecoveredGraphic = ImageToByte2(Properties.Resources.DefaultRecovered_png);
            dialogRecoveringGraphic = ImageToByte2(Properties.Resources.DefaultRecovering_png);
            dialog1Prompt = Properties.Resources.DefaultDialog1_txt;
            dialog2Prompt = Properties.Resources.DefaultDialog2_txt;
            dialogOKPrompt = Properties.Resources.DefaultDialogOK_txt;
            dialogRecoveredPrompt = Properties.Resources.DefaultRecovered_txt;
            dialogRecoveringPrompt = Properties.Resources.DefaultRecovering_txt;
        }

        #endregion

        #region Destructor
        /// <summary>
        /// Finalizer that falls back to Shutdown. Shutdown calls GC.SuppressFinalize, so an
        /// explicit Shutdown stops this from running a second time.
        /// </summary>
        ~ExternalObject()
        {
            Shutdown();
        }
        #endregion

        #region Shutdown Code

        /// <summary>
        /// Closes every office instance, removes the user working folder, and detaches three of the
        /// host events: AppWindowChanged, SetWindowTitleChanged and GetApplicationHeightCalled. The
        /// other events keep their handlers.
        /// </summary>
        internal void Shutdown()
        {
            Engine.LogDriver("Start Shutdown");
            CloseApps();
            CleanupAppUserPath();
            AppWindowChanged = null;
            SetWindowTitleChanged = null;
            GetApplicationHeightCalled = null;
            Engine.LogDriver("End Shutdown");
            GC.SuppressFinalize(this);
        }
        #endregion

        #region Image Handling Methods

        /// <summary>
        /// Encodes the image as PNG into memory and returns the bytes. The input image is neither
        /// disposed nor changed.
        /// </summary>
        public static byte[] ImageToByte2(System.Drawing.Image img)
        {
            using (var stream = new MemoryStream())
            {
                img.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Looks up the media for urid in the exam language. If storage returns null, the given
        /// built-in bitmap is PNG-encoded instead, so the result is never null as long as that
        /// bitmap is valid.
        /// </summary>
        private static byte[] GetRecoveryImage(IStorage veltadorStorage, string urid, string language, System.Drawing.Bitmap defaultResource)
        {
            var resourceData = MOS.GetResourceMedia(veltadorStorage, urid, language, null);
            if (resourceData == null)
            {
                resourceData = ExternalObject.ImageToByte2(defaultResource);
            }

            return resourceData;
        }

        #endregion

        #region Copy Methods
        /// <summary>
        /// Turns a FolderSync progress callback into localized status text, for example Copy with 3
        /// and 10 gives "Copying 3 of 10" unless "CopyingFiles" is overridden. Any other sync
        /// method leaves the text empty, and the event is still raised with it.
        /// </summary>
        private void SyncShowStatus(FolderSync.SyncMethods syncMethod, long currentIndex, long totalIndex)
        {
            var statusString = string.Empty;
            if (syncMethod==FolderSync.SyncMethods.Copy)
                statusString = string.Format(GetLanguageText("CopyingFiles", "Copying {0} of {1}"), currentIndex, totalIndex);
            else if (syncMethod==FolderSync.SyncMethods.Delete)
                statusString = string.Format(GetLanguageText("DeletingFiles", "Deleting {0} of {1}"), currentIndex, totalIndex);
            else if (syncMethod==FolderSync.SyncMethods.GenerateManifest)
                statusString = GetLanguageText("GeneratingManifest", "Generating manifest...");
            else if (syncMethod==FolderSync.SyncMethods.VerifingManifest)
                statusString = GetLanguageText("VerifyingManifest", "Verifying manifest...");

            if (ShowCopyStatus != null)
                ShowCopyStatus(this, new ShowCopyStatusArgs(statusString));
        }

        private void SyncCompleted()
        {
            if (CopyComplete!=null)
                CopyComplete(this, new EventArgs());
        }

        private void SyncLog(string msg)
        {
            if (CopyLog != null)
            {
                CopyLog(this, new CopyLogArgs(msg));
            }
        }

        public virtual void OnWhitelistApplications(string whitelist)
        {
            if (WhitelistApplications != null)
            {
                WhitelistApplications(this, new WhitelistApplicationsArgs(whitelist));
            }
        }

        public void LogActivity(string msg)
        {
            Engine.LogActivity(msg);
        }

        /// <summary>
        /// Runs only when a path was set explicitly: it tests the field, not AppUserPath, so the
        /// Personal-folder fallback is never cleaned. Cleanup errors are ignored, and the stored
        /// restart ID is cleared so that a later AppCopyFilesToUserPath copies again, whatever ID
        /// it gets.
        /// </summary>
        private void CleanupAppUserPath()
        {
            Engine.LogDriver("Start CleanupAppUserPath");
            if (!string.IsNullOrWhiteSpace(_appUserPath))
            {
                try
                {
                    FolderSync.CleanUp(_appUserPath, new CallBacklog(SyncLog));
                }
                catch
                {
                    //Do not take exception
                }
                Interaction.SaveSetting("OBVOTIX.Driver", "Restarts", "RestartID", "");
            }
            Engine.LogDriver("End CleanupAppUserPath");
        }

        /// <summary>
        /// Copies the pristine files into the user path, unless this restart ID was already
        /// handled. The ID is kept in the registry settings under OBVOTIX.Driver/Restarts. A
        /// matching ID skips the copy, so an exam restart keeps the candidate's edited files.
        /// </summary>
        public void AppCopyFilesToUserPath(string name, string language, string ignoreOnErrorExtensions="", string restartId="")
        {
            Engine.LogDriver(string.Format("Start AppCopyFilesToUserPath - Name: {0}, Language: {1}, IgnoreOnErrorExtensions: {2}, RestartID: {3}", name, language, ignoreOnErrorExtensions, restartId));
            
            var shouldRestart = true;
            _ignoreOnErrorExtensions = ignoreOnErrorExtensions;
            // An empty ID or the literal "NaN" counts as no ID. The stored ID is then cleared, and
            // the copy always runs.
            if (!string.IsNullOrEmpty(restartId) && !restartId.Equals("NaN", StringComparison.Ordinal))
            {
                if (Interaction.GetSetting("OBVOTIX.Driver", "Restarts", "RestartID","").Equals(restartId, StringComparison.Ordinal))
                {
                    // Already restarted, so don't restart again.
                    shouldRestart = false;
                }
                else
                {
                    // The ID is stored before the copy starts, so it is recorded even if the copy
                    // later fails.
                    Interaction.SaveSetting("OBVOTIX.Driver", "Restarts", "RestartID", restartId);
                }
            }
            else
            {
                Interaction.SaveSetting("OBVOTIX.Driver", "Restarts", "RestartID", "");
            }

            if (shouldRestart)
            {
                var folderSyncParams = new FolderSync.SyncStatus(SyncShowStatus);
                var callbackParams = new FolderSync.SyncCompleted(SyncCompleted);
                var backlogParams = new CallBacklog(SyncLog);
                // Copies from Engine.pristineLocation into AppUserPath. Progress, completion and
                // log lines come back through SyncShowStatus, SyncCompleted and SyncLog, which
                // raise ShowCopyStatus, CopyComplete and CopyLog.
                var folderSync=new FolderSync(Engine.pristineLocation, AppUserPath, folderSyncParams, callbackParams, backlogParams);
                var copyFailMessage = GetLanguageText("CopyFail", "");
                if (!string.IsNullOrWhiteSpace(copyFailMessage))
                {
                    // This will override default internationalized text in control.
                    var textParameter = new Dictionary<FolderSync.TextCode, string>
                    {
                        {FolderSync.TextCode.AlertForFileInUse, copyFailMessage}
                    };
                    folderSync.SetText(textParameter);
                }
                // Files with these extensions are ignored when copying them fails.
                // RemoveFileAttributes clears file attributes on the copies, for example so that
                // files marked read-only can be edited.
                folderSync.IgnoreFileExtensions = ignoreOnErrorExtensions;
                folderSync.RemoveFileAttributes = true;
                folderSync.Start();
            }
            Engine.LogDriver("End AppCopyFilesToUserPath");
        }
        /// <summary>
        /// Opens the modal file-refresh dialog on the browser form's UI thread, comparing the user
        /// folder with the pristine files. It reuses the ignore-extensions list stored by the last
        /// AppCopyFilesToUserPath call, which is empty if that method was never called.
        /// </summary>
        public void AppRefreshFiles(string name, string language)
        {
            Engine.LogDriver(string.Format("Start AppRefreshFiles - Name: {0}, Language: {1}", name, language));
            Engine.browserForm.UIThreadInvoke(() =>
            {
                var folderSyncParams = new FolderSync.SyncStatus(SyncShowStatus);
                var callbackParams = new FolderSync.SyncCompleted(SyncCompleted);
                var backlogParams = new CallBacklog(SyncLog);
                var refreshFilesUI = new RefreshFilesUI(Engine.pristineLocation, AppUserPath, folderSyncParams,
                    callbackParams, backlogParams);
                refreshFilesUI.IgnoreFileExtensions = _ignoreOnErrorExtensions;
                refreshFilesUI.RemoveFileAttributes = true;
                // Every dialog caption goes through GetLanguageText, so a SetLanguageText call
                // made earlier overrides the English default shown here.
                var textParameter = new Dictionary<RefreshFilesUI.TextCode, string>
                {
                    {RefreshFilesUI.TextCode.FormText, GetLanguageText("RefreshCaption", "Select Files to Update")},
                    {RefreshFilesUI.TextCode.LoadingText, GetLanguageText("RefreshLoading", "Loading...")},
                    {RefreshFilesUI.TextCode.ModifiedHelptext, GetLanguageText("ModifiedHelp", "The files below have been modified or are missing:")},
                    {RefreshFilesUI.TextCode.NoFilesModifiedText, GetLanguageText("NoFilesModified", "You have not modified any files. All files are in their original state. There are no data files to refresh.")},
                    {RefreshFilesUI.TextCode.Refreshbuttontext, GetLanguageText("RefreshButton", "Refresh")},
                    {RefreshFilesUI.TextCode.SelectAllText, GetLanguageText("RefreshSelectAll", "Select All")}
                };
                // The in-use alert is added only when a non-blank "CopyFail" override exists;
                // otherwise RefreshFilesUI keeps its own text.
                var copyFailMessage = GetLanguageText("CopyFail", "");
                if (!string.IsNullOrWhiteSpace(copyFailMessage))
                {
                    textParameter.Add(RefreshFilesUI.TextCode.AlertForFileInUse, copyFailMessage);
                }
                refreshFilesUI.SetText(textParameter);
                refreshFilesUI.ShowDialog(Engine.browserForm);
                return;
            });
            Engine.LogDriver("End AppRefreshFiles");
        }

        /// <summary>
        /// Falls back to the user's Personal (Documents) folder when no path was set, and caches
        /// that value in _appUserPath.
        /// </summary>
        private string AppUserPath
        {
            get
            {
                if (string.IsNullOrEmpty(_appUserPath))
                    _appUserPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

                return _appUserPath;
            }
        }

        /// <summary>
        /// Resolves the user path in three ways. With a colon, as in "D:\Work", it is used as is.
        /// With a leading slash or backslash, it takes the drive of the application's base
        /// directory: "\Exams" with base "C:\App\" gives "C:\Exams". Otherwise it is placed under
        /// the Personal folder. appUserPath must not be null.
        /// </summary>
        public void AppSetUserPath(string appUserPath)
        {
            Engine.LogDriver(string.Format("Start AppSetUserPath - UserPath: {0}", appUserPath));
            if (appUserPath.IndexOf(":", StringComparison.Ordinal) >= 0)
                _appUserPath = appUserPath;
            else if (appUserPath.StartsWith("\\", StringComparison.Ordinal) || appUserPath.StartsWith("/", StringComparison.Ordinal))
            {
                // If the base directory has no colon after index 0, for example a UNC path,
                // _appUserPath keeps its previous value before CreateDirectory runs.
                int iColon = AppDomain.CurrentDomain.BaseDirectory.IndexOf(":", StringComparison.Ordinal);
                if (iColon > 0)
                    _appUserPath = AppDomain.CurrentDomain.BaseDirectory.Substring(0, iColon + 1) +
                        appUserPath;
            }
            else
                _appUserPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), appUserPath);

            // Creates the whole folder chain. If the folder already exists, nothing changes.
            Directory.CreateDirectory(_appUserPath);
            Engine.LogDriver("End AppSetUserPath");
        }

        /// <summary>
        /// Returns 1 only if path is non-empty, exists, and holds at least one file directly inside
        /// it; files in subfolders alone give 0. A missing folder gives 0 and an error log entry,
        /// not an exception.
        /// </summary>
        public int AppCheckIfFilesInPath(string path)
        {
            Engine.LogDriver(string.Format("Start AppCheckIfFilesInPath - Path: {0}", path));
            var result = 0;
            if (!string.IsNullOrEmpty(path) && Directory.Exists(path) && Directory.GetFiles(path).Length > 0)
            {
                result = 1;
                Engine.LogDriver("End AppCheckIfFilesInPath - Files Exist");
            }
            else
            {
                Engine.LogError("AppCheckIfFilesInPath - No Files Exist");
            }
            return result;
        }

        /// <summary>
        /// Checks only the pristine source folder. The result follows the same 1/0 rule as
        /// AppCheckIfFilesInPath.
        /// </summary>
        public int AppCheckIfFilesInstalled(string name, string language)
        {
            string appPath = Engine.pristineLocation;
            return AppCheckIfFilesInPath(appPath);
        }
        #endregion

        #region Tick Count Methods
        /// <summary>
        /// Reinterprets the signed millisecond tick count as unsigned, so a negative count after
        /// about 24.9 days of uptime becomes a large value instead of failing; for example -1
        /// becomes 4294967295. The value wraps to 0 again after about 49.7 days.
        /// </summary>
        public uint GetTickCount()
        {
            return unchecked((uint)Environment.TickCount);
        }

        /// <summary>
        /// Records the current tick in Engine. The "SetLastTickCount" engine callback and
        /// ResetLiveApplication store the same value.
        /// </summary>
        public void SetLastSaveTickCount()
        {
            Engine.lastSaveTickCount = GetTickCount();
        }

        public uint LastSaveTickCount
        {
            get { return Engine.lastSaveTickCount; }
        }
        #endregion

        #region OBVOTIX Object Botstrapping
        public bool IsSecureBrowser
        {
            get { return true; }
        }

        public void GoToDefaultURL()
        {
            Engine.LogDriver("Start GoToDefaultURL - Not Implemented");
            Engine.LogDriver("End GoToDefaultURL");
        }

        public void GoToAlternateURL()
        {
            Engine.LogDriver("Start GoToAlternateURL - Not Implemented");
            Engine.LogDriver("End GoToAlternateURL");
        }
        #endregion

        #region Navigation Methods
        /// <summary>
        /// Refreshes the transition variables held in Engine first, so that handlers of
        /// NavigationCompleteCalled see current values.
        /// </summary>
        public void NavigationComplete()
        {
            Engine.LogDriver("Start NavigationComplete");
            Engine.SetupTransitionVariables();
            if (NavigationCompleteCalled != null)
            {
                NavigationCompleteCalled(this, new EventArgs());
            }
            Engine.LogDriver("End NavigationComplete");
        }
        #endregion

        #region ShowWaitingIcon
        private void ShowWaitingIcon()
        {
        }

        private void HideWaitingIcon()
        {
        }

        #endregion

        #region Transition Methods
        /// <summary>
        /// Stores the transition screen content in Engine statics that InternalShowTransitionScreen
        /// later passes to the host. The logo bytes are read from storage in the exam language.
        /// fontStyle is cast to FontStyle flags, so 3 means Bold and Italic.
        /// </summary>
        public void SetupTransitionScreen(string logoURID, string message, string fontName, float fontSize, int fontStyle)
        {
            Engine.SetupTransitionVariables();
            Engine._transitionLogo = MOS.GetResourceMedia(Engine.GetStorageObject(), logoURID, Engine.examLanguage, null);
            Engine._transitionMessage = message;
            Engine._transitionMessageFont = fontName;
            Engine._transitionMessageFontSize = fontSize;
            Engine._transitionMessageFontStyle = (System.Drawing.FontStyle)fontStyle;
            Engine._transitionLoaded = true;
        }

        /// <summary>
        /// Does nothing unless a show was requested. It clears the request once the event is
        /// raised, so repeated calls show the screen only once per request.
        /// </summary>
        private void InternalShowTransitionScreen()
        {
            Engine.LogDriver("Start InternalShowTransitionScreen");
            if (_transitionScreenRequested)
            {
                Engine.SetupTransitionVariables();
                if (ShowTransitionScreenCalled != null)
                {
                    ShowTransitionScreenCalled(this, new ShowTransitionScreenArgs(Engine._transitionMessage, Engine._transitionLogo, Engine._transitionMessageFont, Engine._transitionMessageFontSize, Engine._transitionMessageFontStyle));
                }

                _transitionScreenDisplayed = true;
                _transitionScreenRequested = false;
            }
            Engine.LogDriver("End InternalShowTransitionScreen");
        }

        public void ShowTransitionScreen()
        {
            Engine.LogDriver("Start ShowTransitionScreen");
            // This ensures we show the Transition Screen when the work is done by an asynchronous call
            _transitionScreenRequested = true;

            // Only show the transition screen immediatly when we aren't working with Office
            // When we are working with Office, we need to wait until it is done with it's work
            // To switch to the Transition screen.
            if (lastOfficeApp == null)
            {
                InternalShowTransitionScreen();
            }

            Engine.LogDriver("End ShowTransitionScreen");
        }

        /// <summary>
        /// Replaces one recovery dialog image or prompt from storage. reference is matched
        /// case-insensitively, and unknown names are ignored. Images fall back to the built-in
        /// PNGs, and prompts fall back to the built-in text passed as the default.
        /// </summary>
        public void SetRecoveryURID(string reference, string urid)
        {
            IStorage veltadorStorage = Engine.GetStorageObject();
            switch (reference.ToLowerInvariant())
            {
                case "dialog1graphic":
                    dialog1Graphic = GetRecoveryImage(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultDialog1_png);
                    break;
                case "dialog2graphic":
                    dialog2Graphic = GetRecoveryImage(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultDialog2_png);
                    break;
                case "dialogokgraphic":
                    dialogOKGraphic = GetRecoveryImage(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultDialogOK_png);
                    break;
                case "recoveredgraphic":
                    dialogRecoveredGraphic = GetRecoveryImage(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultRecovered_png);
                    break;
                case "recoveringgraphic":
                    dialogRecoveringGraphic = GetRecoveryImage(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultRecovering_png);
                    break;

                case "dialog1prompt":
                    dialog1Prompt = MOS.GetResourceString(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultDialog1_txt);
                    break;
                case "dialog2prompt":
                    dialog2Prompt = MOS.GetResourceString(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultDialog2_txt);
                    break;
                case "dialogokprompt":
                    dialogOKPrompt = MOS.GetResourceString(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultDialogOK_txt);
                    break;
                case "recoveredprompt":
                    dialogRecoveredPrompt = MOS.GetResourceString(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultRecovered_txt);
                    break;
                case "recoveringprompt":
                    dialogRecoveringPrompt = MOS.GetResourceString(veltadorStorage, urid, Engine.examLanguage, Properties.Resources.DefaultRecovering_txt);
                    break;
            }
        }

        public void RegisterZoomHandler()
        {
            Engine.LogDriver("Start RegisterZoomHandler");
            if (RegisterZoomHandlerCalled != null)
            {
                RegisterZoomHandlerCalled(this, new EventArgs());
            }
            Engine.LogDriver("End RegisterZoomHandler");
        }

        /// <summary>
        /// Raises the event first and then clears both the request and displayed flags, so a
        /// deferred show request does not survive a hide.
        /// </summary>
        public void HideTransitionScreen()
        {
            Engine.LogDriver("Start HideTransitionScreen");
            if (HideTransitionScreenCalled != null)
            {
                HideTransitionScreenCalled(this, new EventArgs());
            }

            _transitionScreenRequested = false;
            _transitionScreenDisplayed = false;
            Engine.LogDriver("End HideTransitionScreen");
        }

        public void ShowActivityLog()
        {
            Engine.LogDriver("Start ShowActivityLog");
            if (ShowActivityLogCalled != null)
            {
                ShowActivityLogCalled(this, new EventArgs());
            }
            Engine.LogDriver("End ShowActivityLog");
        }

        public void ShowDriverLog()
        {
            Engine.LogDriver("Start ShowDriverLog");
            if (ShowDriverLogCalled != null)
            {
                ShowDriverLogCalled(this, new EventArgs());
            }
            Engine.LogDriver("End ShowDriverLog");
        }
        #endregion

        #region Office Methods
        /// <summary>
        /// Forwards the height to the current office app, if any. It never creates an instance.
        /// </summary>
        internal void ChangeApplicationHeight(int newHeight)
        {
            try
            {
                var officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    officeApp.ChangeApplicationHeight(newHeight);
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Returns lastOfficeApp without creating anything. The methods called from outside use
        /// this overload, so they act on whatever SetupLiveApplication last set up.
        /// </summary>
        private IOfficeApplication GetOfficeApplication()
        {
            return GetOfficeApplication(null, false);
        }

        /// <summary>
        /// With a type string, returns the cached instance for that exact, case-sensitive name,
        /// such as "Word2016", or creates and starts it. An unrecognized name yields null and also
        /// sets lastOfficeApp to null. Each instance is built with EngineCallback and
        /// GetApplicationHeight as its callbacks, and with isReadOnly and _useMOSPrinter; both take
        /// effect only when the instance is first created.
        /// </summary>
        private IOfficeApplication GetOfficeApplication(string applicationType, bool isReadOnly)
        {
            IOfficeApplication officeApp = null;

            if (applicationType != null)
            {
                var veltadorStorage = Engine.GetStorageObject();
                var newOfficeInstance = false;
                currentApplicationType = applicationType;

                if (applicationType.Equals("Word2016", StringComparison.Ordinal))
                {
                    if (word2016 == null)
                    {
                        Engine.LogDriver(string.Format("Start Office-Create{0}", applicationType));
                        word2016 = new Word(veltadorStorage, Engine.container, Engine.formName, Engine.examLanguage, Engine.sessionId, Engine.qaMode, Engine.isRestart, Engine.examResultData.NumTestStarts, EngineCallback, GetApplicationHeight, isReadOnly, Engine.examResultData.ExamDateTime.ToLocalTime(), _useMOSPrinter);
                        officeApp = word2016;
                        // Forwards the instance's whitelist requests to the host through
                        // OnWhitelistApplications.
                        officeApp.WhitelistApplications += OnWhitelistApplications;
                        newOfficeInstance = true;
                        Engine.LogDriver(string.Format("End Office-Create{0}", applicationType));
                    }
                    else
                    {
                        officeApp = word2016;
                    }

                }
                else if (applicationType.Equals("Excel2016", StringComparison.Ordinal))
                {
                    if (excel2016 == null)
                    {
                        Engine.LogDriver(string.Format("Start Office-Create{0}", applicationType));
                        excel2016 = new Excel(veltadorStorage, Engine.container, Engine.formName, Engine.examLanguage, Engine.sessionId, Engine.qaMode, Engine.isRestart, Engine.examResultData.NumTestStarts, EngineCallback, GetApplicationHeight, isReadOnly, Engine.examResultData.ExamDateTime.ToLocalTime(), _useMOSPrinter);
                        officeApp = excel2016;
                        officeApp.WhitelistApplications += OnWhitelistApplications;
                        newOfficeInstance = true;
                        Engine.LogDriver(string.Format("End Office-Create{0}", applicationType));
                    }
                    else
                    {
                        officeApp = excel2016;
                    }
                }
                else if (applicationType.Equals("PowerPoint2016", StringComparison.Ordinal))
                {
                    if (powerPoint2016 == null)
                    {
                        Engine.LogDriver(string.Format("Start Office-Create{0}", applicationType));
                        powerPoint2016 = new PowerPoint(veltadorStorage, Engine.container, Engine.formName, Engine.examLanguage, Engine.sessionId, Engine.qaMode, Engine.isRestart, Engine.examResultData.NumTestStarts, EngineCallback, GetApplicationHeight, isReadOnly, Engine.examResultData.ExamDateTime.ToLocalTime(), _useMOSPrinter);
                        officeApp = powerPoint2016;
                        officeApp.WhitelistApplications += OnWhitelistApplications;
                        newOfficeInstance = true;
                        Engine.LogDriver(string.Format("End Office-Create{0}", applicationType));
                    }
                    else
                    {
                        officeApp = powerPoint2016;
                    }
                }
                else if (applicationType.Equals("Access2016", StringComparison.Ordinal))
                {
                    if (access2016 == null)
                    {
                        Engine.LogDriver(string.Format("Start Office-Create{0}", applicationType));
                        access2016 = new Access(veltadorStorage, Engine.container, Engine.formName, Engine.examLanguage, Engine.sessionId, Engine.qaMode, Engine.isRestart, Engine.examResultData.NumTestStarts, EngineCallback, GetApplicationHeight, isReadOnly, Engine.examResultData.ExamDateTime.ToLocalTime(), _useMOSPrinter);
                        officeApp = access2016;
                        officeApp.WhitelistApplications += OnWhitelistApplications;
                        newOfficeInstance = true;
                        Engine.LogDriver(string.Format("End Office-Create{0}", applicationType));
                    }
                    else
                    {
                        officeApp = access2016;
                    }

                }
                else if (applicationType.Equals("Outlook2016", StringComparison.Ordinal))
                {
                    if (outlook2016 == null)
                    {
                        Engine.LogDriver(string.Format("Start Office-Create{0}", applicationType));
                        outlook2016 = new Outlook(veltadorStorage, Engine.container, Engine.formName, Engine.examLanguage, Engine.sessionId, Engine.qaMode, Engine.isRestart, Engine.examResultData.NumTestStarts, EngineCallback, GetApplicationHeight, isReadOnly, Engine.examResultData.ExamDateTime.ToLocalTime(), _useMOSPrinter);
                        officeApp = outlook2016;
                        officeApp.WhitelistApplications += OnWhitelistApplications;
                        newOfficeInstance = true;
                        Engine.LogDriver(string.Format("End Office-Create{0}", applicationType));
                    }
                    else
                    {
                        officeApp = outlook2016;
                    }
                }

                // Only a new instance starts its application. If CreateApplication fails, the
                // instance is cleaned up and a new exception wrapping the original is thrown,
                // before lastOfficeApp is assigned.
                if (newOfficeInstance)
                {
                    Exception createException = null;
                    try
                    {
                        officeAppCreated = true;
                        Engine.LogDriver("Start Office-CreateApplication");
                        officeApp.CreateApplication();
                        Engine.LogDriver("End Office-CreateApplication");
                    }
                    catch (Exception e)
                    {
                        createException = e;
                    }
                    if (createException != null)
                    {
                        Engine.LogDriver("Error in Office-CreateApplication");
                        // By calling cleanup that we will be able to clean up the open office app before the mos driver is
                        // restarted.
                        try
                        {                        
                            Engine.LogDriver("Start Office-CleanupApplication");
                            officeApp.CleanupApplication();
                            Engine.LogDriver("End Office-CleanupApplication");
                        }
                        catch 
                        { 
                            //Swallow Exceptions
                        }
                        throw new Exception(createException.Message, createException);
                    }
                }

                // Assign the last office app used
                lastOfficeApp = officeApp;
            }
            else
            {
                officeApp = lastOfficeApp;
            }
            return officeApp;
        }

        /// <summary>
        /// Undoes the last SetupApplicationWindow by applying the negated percentage, for example
        /// 30 becomes -30. It leaves _appWindowPercentage unchanged and does nothing while it is 0.
        /// </summary>
        public void ResetApplicationWindow()
        {
            Engine.LogDriver("Start ResetApplicationWindow");
            if (_appWindowPercentage != 0)
            {
                // Remove window positioning
                var officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    officeApp.PositionApplication(-_appWindowPercentage);
                }
                if (AppWindowChanged != null)
                {
                    AppWindowChanged(this, new AppWindowChangedEventArgs(-_appWindowPercentage));
                }
            }
            Engine.LogDriver("End ResetApplicationWindow");
        }

        /// <summary>
        /// Runs the window reset only once after a new instance was created, since it clears
        /// officeAppCreated first.
        /// </summary>
        public void FirstLoadWindowReset()
        {
            // CloseLiveApplicationDocuments creates the lastOfficeApp
            // ResetLiveApplication does not create an application if the window doesn't exist
            // The following will ensure that the application window is setup properly for Access MOS
            //  based drivers. This is only necessary if the office app window was created.
            if (officeAppCreated)
            {
                officeAppCreated = false;
                ResetApplicationWindow();
            }
            Engine.LogDriver("End FirstLoadWindowReset");
        }

        public void SetWindowTitle(string windowTitle)
        {
            Engine.LogDriver(string.Format("Start SetWindowTitle - {0}", windowTitle));

            if (SetWindowTitleChanged != null)
            {
                SetWindowTitleChanged(this, new SetWindowTitleEventArgs(windowTitle));
            }
            Engine.LogDriver(string.Format("End SetWindowTitle - {0}", windowTitle));
        }

        /// <summary>
        /// Asks the host for the pixel height that matches percentage and returns WindowHeight from
        /// the args. With no handler attached, it returns whatever default the args hold.
        /// </summary>
        public int GetApplicationHeight(decimal percentage)
        {
            Engine.LogDriver(string.Format("Start GetApplicationHeight - {0}", percentage));
            var e = new GetApplicationHeightArgs(percentage);
            if (GetApplicationHeightCalled != null)
            {
                GetApplicationHeightCalled(this, e);
            }
            Engine.LogDriver(string.Format("End GetApplicationHeight - {0}", percentage));
            return e.WindowHeight;
        }

        /// <summary>
        /// Positions the office window and remembers the percentage, so that ResetApplicationWindow
        /// and resets can reuse it. The double is converted to decimal, for example 0.35 becomes
        /// 0.35m; NaN or infinity makes the conversion throw, and that is logged and rethrown.
        /// </summary>
        public void SetupApplicationWindow(double percentage)
        {
            if (_ignoreApplicationCalls)
            {
                percentage = 0;
            }
            Engine.LogDriver(string.Format("Start SetupApplicationWindow - Percentage: {0}", percentage));
            try
            {

                decimal percentToUse = Convert.ToDecimal(percentage);
                var officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    officeApp.PositionApplication(percentToUse);
                }
                _appWindowPercentage = percentToUse;

                if (AppWindowChanged != null)
                {
                    AppWindowChanged(this, new AppWindowChangedEventArgs(percentToUse));
                }
            }
            catch (Exception e)
            {
                Engine.LogDriver(string.Format("End SetupApplicationWindow - Error: {0}", e.Message));
                throw;
            }
            Engine.LogDriver("End SetupApplicationWindow");
        }

        /// <summary>
        /// Same positioning as SetupApplicationWindow, but _appWindowPercentage keeps the value
        /// from the last setup, so later resets ignore this change.
        /// </summary>
        public void ChangeApplicationWindow(double percentage)
        {
            if (_ignoreApplicationCalls)
            {
                percentage = 0;
            }
            Engine.LogDriver(string.Format("Start ChangeApplicationWindow - Percentage: {0}", percentage));
            try
            {
                decimal percentToUse = Convert.ToDecimal(percentage);
                var officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    officeApp.PositionApplication(percentToUse);
                }
                if (AppWindowChanged != null)
                {
                    AppWindowChanged(this, new AppWindowChangedEventArgs(percentToUse));
                }
            }
            catch (Exception e)
            {
                Engine.LogDriver(string.Format("End ChangeApplicationWindow - Error: {0}", e.Message));
                throw;
            }
            Engine.LogDriver("End ChangeApplicationWindow");
        }

        /// <summary>
        /// Ends an item. When calls are not ignored, it parses the JSON, which must be valid, and
        /// then, with a live app, runs in order: close dialogs, start scripting with _variables,
        /// terminate script, close documents, post-unload script, stop scripting. After that it
        /// merges changed variables and unhooks. The logging scope from SetupLiveApplication is
        /// removed even when calls are ignored.
        /// </summary>
        public void CloseLiveApplicationDocuments(string jsonLiveApp)
        {
            if (!_ignoreApplicationCalls)
            {
                ShowWaitingIcon();
                Engine.LogDriver("Start CloseLiveApplicationDocuments");

                dynamic importJsonData = JObject.Parse(jsonLiveApp);
                var application = (string)importJsonData.application;

                IOfficeApplication officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    Engine.LogDriver("Start Office-DestroyOfficeDialogs");
                    officeApp.DestroyOfficeDialogs();
                    Engine.LogDriver("End Office-DestroyOfficeDialogs");

                    Engine.LogDriver("Start Office-InitializeScripting");
                    officeApp.InitializeScripting(_variables);
                    Engine.LogDriver("End Office-InitializeScripting");

                    Engine.LogDriver("Start Office-RunTerminateScript");
                    officeApp.RunTerminateScript(_defaultContainer);
                    Engine.LogDriver("End Office-RunTerminateScript");
                    Engine.LogDriver("Start Office-CloseOpenDocuments");
                    officeApp.CloseOpenDocuments();
                    Engine.LogDriver("End Office-CloseOpenDocuments");

                    Engine.LogDriver("Start Office-RunPostUnloadScript");
                    officeApp.RunPostUnloadScript(_defaultContainer);
                    Engine.LogDriver("End Office-RunPostUnloadScript");

                    Engine.LogDriver("Start Office-TerminateScripting");
                    officeApp.TerminateScripting();
                    Engine.LogDriver("End Office-TerminateScripting");

                    MergeChangedVariables(officeApp.ChangedVariables);

                    UnhookApplication();
                }
                Engine.LogDriver("End CloseLiveApplicationDocuments");
                HideWaitingIcon();
            }
            if (!string.IsNullOrEmpty(_projectName))
            {
                Logging.RemoveScope(_projectName);
                _projectName = string.Empty;
            }
        }

        public bool IsOBVOTIX()
        {
            return true;
        }

        /// <summary>
        /// Exam start time converted to UTC and passed to Engine.ToUnixTimeMilliseconds.
        /// </summary>
        public long ExamStartDate
        {
            get
            {
                return Engine.ToUnixTimeMilliseconds(Engine.examResultData.ExamDateTime.ToUniversalTime());
            }
        }

        // Exposed for access mos driver
        public bool ApplicationWasRefreshed
        {
            get { return applicationWasRefreshed; }
        }

        /// <summary>
        /// Reports whether the office app shows dialogs. A timeout raises the recovery level to
        /// Restart, and then any dialogs found trigger RefreshLiveApplication, which reloads
        /// without resetting documents and sets ApplicationWasRefreshed.
        /// </summary>
        public bool DetectLiveApplicationDialogs(bool isTimeout)
        {
            bool dialogsFound = false;
            applicationWasRefreshed = false;

            Engine.LogDriver("Start DetectLiveApplicationDialogs");

            if (isTimeout)
            {
                MOS.RecoveryLevel = MOS.RecoveryLevels.Restart;
            }

            if (!_ignoreApplicationCalls)
            {
                Engine.LogDriver("Start DetectOfficeDialogs");
                IOfficeApplication officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    dialogsFound = officeApp.DetectOfficeDialogs();
                }
                Engine.LogDriver(string.Format("End DetectOfficeDialogs ({0})", dialogsFound));

                if (dialogsFound && MOS.RecoveryLevel == MOS.RecoveryLevels.Restart)
                {
                    RefreshLiveApplication();
                }
            }

            Engine.LogDriver(string.Format("End DetectLiveApplicationDialogs ({0})", dialogsFound));
            return dialogsFound;
        }

        /// <summary>
        /// Returns true when navigation can continue. It starts as true and becomes false if
        /// SaveDocuments fails or dialogs remain after saving. The save is skipped when calls are
        /// ignored or the recovery level is NoRestart. On true, any deferred transition screen is
        /// shown. On false at level Restart, the app is refreshed.
        /// </summary>
        public bool SaveLiveApplicationDocuments()
        {
            ShowWaitingIcon();
            bool resumeNav = true;

            applicationWasRefreshed = false;

            Engine.LogDriver("Start SaveLiveApplicationDocuments");

            if (!_ignoreApplicationCalls && MOS.RecoveryLevel != MOS.RecoveryLevels.NoRestart)
            {
                Engine.LogDriver("Start SaveDocuments");
                IOfficeApplication officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    resumeNav = officeApp.SaveDocuments();
                }
                Engine.LogDriver(string.Format("End SaveDocuments ({0})", resumeNav));

                if (resumeNav)
                {
                    Engine.LogDriver("Start DetectOfficeDialogs");
                    if (officeApp != null)
                    {
                        resumeNav = !officeApp.DetectOfficeDialogs();
                    }
                    Engine.LogDriver(string.Format("End DetectOfficeDialogs ({0})", resumeNav));
                }
            }
            Engine.LogDriver(string.Format("End SaveLiveApplicationDocuments ({0})", resumeNav));

            if (resumeNav)
            {
                InternalShowTransitionScreen();
            }
            else if (MOS.RecoveryLevel == MOS.RecoveryLevels.Restart)
            {
                RefreshLiveApplication();
            }
            HideWaitingIcon();
            return resumeNav;
        }

        /// <summary>
        /// Takes JSON with total, scripts[i].script and scripts[i].container, and an optional skip,
        /// and returns it with scripts[i].score filled in. Scoring is skipped when skip is true,
        /// the item is read-only, or the level is NoRestart. When calls are ignored, the input
        /// comes back re-serialized with no scores. total must not exceed the number of scripts.
        /// </summary>
        public string ScoreLiveApplication(string jsonLiveApp)
        {
            ShowWaitingIcon();
            dynamic importJsonData = JObject.Parse(jsonLiveApp);

            var skipScoring=false;
            try
            {
                // A missing or non-boolean skip value throws here and counts as false.
                skipScoring = (bool)importJsonData.skip;
            }
            catch
            {
                skipScoring = false;
            }

            skipScoring = skipScoring || MOS.RecoveryLevel == MOS.RecoveryLevels.NoRestart;

            if (!_ignoreApplicationCalls)
            {
                Engine.LogDriver("Start ScoreLiveApplication");
                var application = (string)importJsonData.application;

                IOfficeApplication officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    Engine.LogDriver("Start Office-DestroyOfficeDialogs");
                    officeApp.DestroyOfficeDialogs();
                    Engine.LogDriver("End Office-DestroyOfficeDialogs");

                    Engine.LogDriver("Start Office-CheckIfApplicationIsRunning");
                    officeApp.CheckIfApplicationIsRunning(false, false);
                    Engine.LogDriver("End Office-CheckIfApplicationIsRunning");

                    if (!_readOnly && !skipScoring)
                    {
                        Engine.LogDriver("Start Office-InitializeScripting");
                        officeApp.InitializeScripting(_variables);
                        Engine.LogDriver("End Office-InitializeScripting");

                        Engine.LogDriver("Start Office-RunScoreScript(s)");
                        for (int i = 0; i < (int)importJsonData.total; i++)
                        {
                            // Checked on each pass, so once the level becomes NoRestart the
                            // remaining scripts keep whatever score they came with.
                            if (MOS.RecoveryLevel != MOS.RecoveryLevels.NoRestart)
                            {
                                try
                                {
                                    importJsonData.scripts[i].score = officeApp.RunScoreScript((string)importJsonData.scripts[i].script,
                                        (string)importJsonData.scripts[i].container);
                                }
                                catch (Exception e)
                                {
                                    // A failing script gets an empty score and skip set to true,
                                    // so one error does not stop the other scripts. In QA dev
                                    // mode, the error goes through EngineCallback, which hides the
                                    // transition screen and raises ShowErrorMessage.
                                    importJsonData.scripts[i].score = "";
                                    importJsonData.scripts[i].skip = true;
                                    if (Engine.qaDevMode)
                                    {
                                        string errorTitle = MOS.GetResourceString(
                                            Engine.GetStorageObject(),
                                            string.Format("{0}/ErrorDialogTitle", "OfficeConfig"), Engine.examLanguage, "Error");
                                        EngineCallback(new object[] { "ShowErrorMessage", errorTitle, e.Message });
                                    }
                                    else
                                    {
                                        Logging.LogError(string.Format("Scoring: {0}", e.Message));
                                    }
                                }
                                // Attempt to recover from any dialogs that the scoring script throws here
                                Engine.LogDriver("Start Office-DestroyOfficeDialogs");
                                if (!officeApp.DestroyOfficeDialogs())
                                {
                                    Logging.LogError("After Scoring: Dialogs not destroyed");
                                }
                                Engine.LogDriver("End Office-DestroyOfficeDialogs");
                            }
                        }
                        Engine.LogDriver("End Office-RunScoreScript(s)");

                        Engine.LogDriver("Start Office-TerminateScripting");
                        officeApp.TerminateScripting();
                        Engine.LogDriver("End Office-TerminateScripting");

                        MergeChangedVariables(officeApp.ChangedVariables);
                    }
                }
                Engine.LogDriver("End ScoreLiveApplication");
            }
            HideWaitingIcon();
            return JsonConvert.SerializeObject((object)importJsonData);
        }

        /// <summary>
        /// Rebuilds the current app from the stored setup: scoring script, container, document XML,
        /// window percentage and variables. Hooks are removed before the reset and added again
        /// afterwards, so the hook arguments are read from the app after the reset. It also clears
        /// any forced-reset message.
        /// </summary>
        private void InternalResetLiveApplication(bool resetDocuments)
        {
            if (!_ignoreApplicationCalls)
            {
                ShowWaitingIcon();
                _forcedResetMessage = string.Empty;

                Engine.LogDriver(string.Format("Start ResetLiveApplication(ResetDocuments = {0})", resetDocuments));
                IOfficeApplication officeApp = GetOfficeApplication();
                if (officeApp != null)
                {
                    UnhookApplication();

                    Engine.LogDriver("Start Office-ResetApplication");
                    officeApp.ResetApplication(_scoringScript, _defaultContainer, _documentXmlString, _appWindowPercentage, _variables, resetDocuments);
                    Engine.LogDriver("End Office-ResetApplication");

                    HookApplication(officeApp);

                    MergeChangedVariables(officeApp.ChangedVariables);

                    Engine.LogDriver(string.Format("Reset {0}", _applicationType));
                }
                Engine.LogDriver(string.Format("End ResetLiveApplication(ResetDocuments = {0})", resetDocuments));
                HideWaitingIcon();
            }
        }

        /// <summary>
        /// A full reset that also restores the documents. It clears ApplicationWasRefreshed and
        /// records a new last-save tick.
        /// </summary>
        public void ResetLiveApplication()
        {
            InternalResetLiveApplication(true);
            applicationWasRefreshed = false;
            SetLastSaveTickCount();
        }

        /// <summary>
        /// Reloads the app with documents left as they are, and sets ApplicationWasRefreshed for
        /// the host to read.
        /// </summary>
        public void RefreshLiveApplication()
        {
            InternalResetLiveApplication(false);
            applicationWasRefreshed = true;
        }

        /// <summary>
        /// Later values overwrite earlier ones per key; for example {a:1} merged with {a:2,b:3}
        /// gives {a:2,b:3}. newVariables must not be null.
        /// </summary>
        private void MergeChangedVariables(Dictionary<string, string> newVariables)
        {
            Engine.LogDriver("Start MergeChangedVariables");
            foreach (KeyValuePair<string, string> newVariable in newVariables)
            {
                if (_changedVariables.ContainsKey(newVariable.Key))
                {
                    _changedVariables[newVariable.Key] = newVariable.Value;
                }
                else
                {
                    _changedVariables.Add(newVariable.Key, newVariable.Value);
                }
            }
            Engine.LogDriver("End MergeChangedVariables");
        }

        /// <summary>
        /// Replaces the input variables with the JSON object of string pairs, and starts a new
        /// empty set of changed variables. The JSON "null" leaves _variables null, which makes
        /// later lookups throw.
        /// </summary>
        public void SetupVariables(string variables)
        {
            Engine.LogDriver("Start SetupVariables");
            _variables = JsonConvert.DeserializeObject<Dictionary<string, string>>(variables);
            _changedVariables = new Dictionary<string, string>();
            Engine.LogDriver("End SetupVariables");
        }

        public string GetChangedVariables()
        {
            return JsonConvert.SerializeObject(_changedVariables);
        }

        /// <summary>
        /// True when the last setup returned a non-blank forced-reset message. SetupLiveApplication
        /// and InternalResetLiveApplication clear it at their start.
        /// </summary>
        public bool ForceResetAndRestoreTime
        {
            get
            {
                return !string.IsNullOrWhiteSpace(_forcedResetMessage);
            }
        }

        public string ForcedResetMessage
        {
            get
            {
                return _forcedResetMessage;
            }
        }

        /// <summary>
        /// Dispatches callbacks from the office app and the scripts by message name in args[0],
        /// which must be a string. ShowErrorMessage needs at least three args and
        /// ShowGraphicMessage at least two. Unknown names, or too few args, are ignored. Both
        /// message kinds hide the transition screen before raising their event.
        /// </summary>
        public void EngineCallback(params object[] args)
        {
            string messageType = (string)args[0];
            if (messageType.Equals("ShowTransitionScreen", StringComparison.Ordinal))
            {
                InternalShowTransitionScreen();
            }
            else if (messageType.Equals("HideTransitionScreen", StringComparison.Ordinal))
            {
                HideTransitionScreen();
            }
            else if (messageType.Equals("SetLastTickCount", StringComparison.Ordinal))
            {
                Engine.lastSaveTickCount = GetTickCount();
            }
            else if (messageType.Equals("ShowErrorMessage", StringComparison.Ordinal) && args.Length >= 3)
            {
                HideTransitionScreen();

                if (ShowErrorMessage != null)
                {
                    ShowErrorMessage(this, new ShowErrorMessageArgs((string)args[1], (string)args[2]));
                }
            }
            else if (messageType.Equals("ShowGraphicMessage", StringComparison.Ordinal) && args.Length >= 2)
            {
                HideTransitionScreen();

                switch ((string)args[1])
                {
                    case "Dialog1":
                        if (ShowGraphicMessage != null)
                        {
                            ShowGraphicMessage(this, new ShowGraphicMessageArgs(dialog1Graphic, dialog1Prompt, dialogOKGraphic, dialogOKPrompt));
                        }
                        break;
                    case "Dialog2":
                        if (ShowGraphicMessage != null)
                        {
                            ShowGraphicMessage(this, new ShowGraphicMessageArgs(dialog2Graphic, dialog2Prompt, dialogOKGraphic, dialogOKPrompt));
                        }
                        break;
                    case "Recovered":
                        if (ShowGraphicMessage != null)
                        {
                            ShowGraphicMessage(this, new ShowGraphicMessageArgs(dialogRecoveredGraphic, dialogRecoveredPrompt, dialogOKGraphic, dialogOKPrompt));
                        }
                        break;
                    case "Recovering":
                        if (ShowGraphicMessage != null)
                        {
                            // The Recovering case passes null for the OK graphic and prompt,
                            // unlike the other three, which all include the OK assets.
                            ShowGraphicMessage(this, new ShowGraphicMessageArgs(dialogRecoveringGraphic, dialogRecoveringPrompt, null, null));
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Starts an item unless the engine is shutting down. It stores the setup for later resets,
        /// reads the Project and ReadOnly attributes from the document XML, which must be
        /// well-formed, and gets or creates the app for applicationType. It then installs
        /// EngineCallback on MOS and, unless calls are ignored, runs: start scripting, preload
        /// script, document setup, hook and initialize script, stop scripting.
        /// </summary>
        public void SetupLiveApplication(string applicationType, string documentXmlString, string scoringScript, string defaultContainer)
        {
            ShowWaitingIcon();

            Engine.LogDriver("Start SetupLiveApplication");
            _forcedResetMessage = string.Empty;
            if (!Engine.shuttingDown)
            {
                _applicationType = applicationType;
                _documentXmlString = documentXmlString;
                _scoringScript = scoringScript;
                _defaultContainer = defaultContainer;
                _ignoreApplicationCalls = false;
                _useMOSPrinter = false;

                // Only the exact value "1" turns the printer on. The flag reaches the app only if
                // this call creates it.
                if (_variables.ContainsKey("vPrinterEnabled") && _variables["vPrinterEnabled"].Equals("1"))
                {
                    _useMOSPrinter = true;
                }

                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(documentXmlString);
                _projectName = VELTADORUtility.GetAttributeValue(xmlDoc.DocumentElement, "Project", "");
                // Opens a logging scope named after the project. CloseLiveApplicationDocuments
                // removes it.
                Logging.AddScope(_projectName);

                if (VELTADORUtility.GetAttributeValue(xmlDoc.DocumentElement, "ReadOnly", "0").Equals("1", StringComparison.Ordinal))
                {
                    _readOnly = true;
                }
                else
                {
                    _readOnly = false;
                }

                IOfficeApplication officeApp = GetOfficeApplication(_applicationType, _readOnly);
                if (officeApp != null)
                {
                    // Set on the instance every time, because the read-only constructor argument
                    // is used only when the instance is first created.
                    officeApp.IsReadOnly = _readOnly;
                    if (_readOnly)
                    {
                        Engine.LogDriver(string.Format("ReadOnly {0}", applicationType));
                    }

                    // A read-only Outlook2016 item turns off application calls, so later save,
                    // score, reset and window calls skip the app for this item.
                    if (_readOnly && applicationType.Equals("Outlook2016", StringComparison.OrdinalIgnoreCase))
                    {
                        _ignoreApplicationCalls = true;
                    }

                    MOS.EngineCallback = new EngineCallbackSub(EngineCallback);

                    if (!_ignoreApplicationCalls)
                    {
                        officeApp.InitializeTerminateScript = scoringScript;
                        _forcedResetMessage = officeApp.ForcedResetMessage;

                        Engine.LogDriver("Start Office-InitializeScripting");
                        officeApp.InitializeScripting(_variables);
                        Engine.LogDriver("End Office-InitializeScripting");

                        Engine.LogDriver("Start Office-RunPreLoadScript");
                        officeApp.RunPreLoadScript(defaultContainer);
                        Engine.LogDriver("End Office-RunPreLoadScript");

                        Engine.LogDriver("Start Office-SetupDocuments");
                        officeApp.SetupDocuments(xmlDoc, false);
                        Engine.LogDriver("End Office-SetupDocuments");

                        // A forced-reset message skips hooking and the initialize script, but
                        // scripting is still stopped and variables merged below.
                        if (string.IsNullOrWhiteSpace(_forcedResetMessage))
                        {
                            HookApplication(officeApp);

                            Engine.LogDriver("Start Office-RunInitializeScript");
                            officeApp.RunInitializeScript(defaultContainer);
                            Engine.LogDriver("End Office-RunInitializeScript");
                        }

                        Engine.LogDriver("Start Office-TerminateScripting");
                        officeApp.TerminateScripting();
                        Engine.LogDriver("End Office-TerminateScripting");

                        MergeChangedVariables(officeApp.ChangedVariables);
                    }
                }
            }
            Engine.LogDriver("End SetupLiveApplication");
            HideWaitingIcon();
        }

        public void RestartApplication()
        {
            if (!_ignoreApplicationCalls)
            {
                ShowWaitingIcon();
                Engine.RestartApplication();
                HideWaitingIcon();
            }
        }
        #endregion

        #region Close Methods
        /// <summary>
        /// Closes the current app through the interface and nulls its field. Then it closes any
        /// other cached instances with their own close methods. For example, current "Excel2016"
        /// with a live word2016 closes Excel via CloseApplication and Word via CloseWord. The
        /// finally block clears all instances even if a close throws, and the exception then
        /// propagates.
        /// </summary>
        private void CloseApps()
        {
            Engine.LogDriver("Start CloseApps");
            IOfficeApplication officeApp = GetOfficeApplication();
            try
            {
                if (officeApp != null)
                {
                    ClearApplicationHooks();
                    
                    Engine.LogDriver("Start Office-DestroyOfficeDialogs");
                    officeApp.DestroyOfficeDialogs();
                    Engine.LogDriver("End Office-DestroyOfficeDialogs");

                    Engine.LogDriver(string.Format("Start Office-CloseApplication-{0}", currentApplicationType));
                    officeApp.CloseApplication();
                    Engine.LogDriver(string.Format("End Office-CloseApplication-{0}", currentApplicationType));
                    
                    Engine.LogDriver(string.Format("Start Office-CleanupApplication-{0}", currentApplicationType));
                    officeApp.CleanupApplication();
                    Engine.LogDriver(string.Format("End Office-CleanupApplication-{0}", currentApplicationType));
                    
                    if (currentApplicationType.Equals("Word2016", StringComparison.Ordinal))
                    {
                        word2016 = null;
                    }
                    else if (currentApplicationType.Equals("Excel2016", StringComparison.Ordinal))
                    {
                        excel2016 = null;
                    }
                    else if (currentApplicationType.Equals("PowerPoint2016", StringComparison.Ordinal))
                    {
                        powerPoint2016 = null;
                    }
                    else if (currentApplicationType.Equals("Access2016", StringComparison.Ordinal))
                    {
                        access2016 = null;
                    }
                    else if (currentApplicationType.Equals("Outlook2016", StringComparison.Ordinal))
                    {
                        outlook2016 = null;
                    }
                    currentApplicationType = string.Empty;
                }

                if (word2016 != null)
                {
                    Engine.LogDriver("Start Office-CloseApplication-Word2016");
                    word2016.CloseWord();
                    Engine.LogDriver("End Office-CloseApplication-Word2016");

                    Engine.LogDriver("Start Office-CleanupApplication-Word2016");
                    word2016.CleanupApplication();
                    Engine.LogDriver("End Office-CleanupApplication-Word2016");
                }
                if (excel2016 != null)
                {
                    Engine.LogDriver("Start Office-CloseApplication-Excel2016");
                    excel2016.CloseExcel();
                    Engine.LogDriver("End Office-CloseApplication-Excel2016");

                    Engine.LogDriver("Start Office-CleanupApplication-Excel2016");
                    excel2016.CleanupApplication();
                    Engine.LogDriver("End Office-CleanupApplication-Excel2016");
                }
                if (powerPoint2016 != null)
                {
                    Engine.LogDriver("Start Office-CloseApplication-PowerPoint2016");
                    powerPoint2016.ClosePowerPoint();
                    Engine.LogDriver("End Office-CloseApplication-PowerPoint2016");

                    Engine.LogDriver("Start Office-CleanupApplication-PowerPoint2016");
                    powerPoint2016.CleanupApplication();
                    Engine.LogDriver("End Office-CleanupApplication-PowerPoint2016");
                }
                if (access2016 != null)
                {
                    Engine.LogDriver("Start Office-CloseApplication-Access2016");
                    access2016.CloseAccess();
                    Engine.LogDriver("End Office-CloseApplication-Access2016");

                    Engine.LogDriver("Start Office-CleanupApplication-Access2016");
                    access2016.CleanupApplication();
                    Engine.LogDriver("End Office-CleanupApplication-Access2016");
                }
                if (outlook2016 != null)
                {
                    Engine.LogDriver("Start Office-CloseApplication-Outlook2016");
                    outlook2016.CloseOutlook();
                    Engine.LogDriver("End Office-CloseApplication-Outlook2016");

                    Engine.LogDriver("Start Office-CleanupApplication-Outlook2016");
                    outlook2016.CleanupApplication();
                    Engine.LogDriver("End Office-CleanupApplication-Outlook2016");
                }

            }
            finally
            {
                // clear everything for a clean reset
                word2016 = null;
                excel2016 = null;
                powerPoint2016 = null;
                access2016 = null;
                outlook2016 = null;

                officeApp = null;
                lastOfficeApp = null;

                currentApplicationType = string.Empty;
            }
            Engine.LogDriver("End CloseApps");
        }

        public void CloseBrowser()
        {
            Engine.LogDriver("Start CloseBrowser");
            // Set before closing, so a SetupLiveApplication arriving during shutdown does nothing.
            Engine.shuttingDown = true;
            CloseApps();
            // Only close the browser if the form exists.
            // In cases where close button (X) is clicked, the form doesn't exist anymore
            // And the below call throws an exception that isn't unhandled.
            if (WinAPI.IsWindow(BrowserWindowHandle))
            {
                // PostMessage only queues the close and returns, so the window closes after this
                // method ends.
                WinAPI.PostMessage(BrowserWindowHandle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero);
            }
            Engine.LogDriver("End CloseBrowser");
        }

        public void ClearClipboard()
        {
            if (ClipboardClear != null)
            {
                ClipboardClear(this, new EventArgs());
            }
        }

        /// <summary>
        /// Stores the message in Engine.shutdownError before closing, so it is available to
        /// whatever handles the shutdown.
        /// </summary>
        public void HandleError(string errorMessage)
        {
            Engine.LogError(errorMessage);
            Engine.shutdownError = errorMessage;
            CloseBrowser();
        }
        #endregion

        #region Change Text Methods
        /// <summary>
        /// Adds or overwrites the text. A null text is stored as is, and GetLanguageText then
        /// returns null instead of its default.
        /// </summary>
        public void SetLanguageText(string key, string text)
        {
            Engine.LogDriver(string.Format("Start SetLanguageText - Key: {0}, Text: {1}", key, text));
            if (_languageText.ContainsKey(key))
            {
                _languageText[key] = text;
            }
            else
            {
                _languageText.Add(key, text);
            }
            Engine.LogDriver("End SetLanguageText");
        }

        public string GetLanguageText(string key, string defaultText)
        {
            // No logging in this area, throws too much log traffic
            // Any future explorations need be done in debug only

            if (_languageText.ContainsKey(key))
            {
                return (string)_languageText[key];
            }
            return defaultText;
        }
        #endregion

        #region Office Hooking
        /// <summary>
        /// Passes the app's main window, NetUI window, type as an int and read-only flag to the
        /// host, read at the time of the call.
        /// </summary>
        private void HookApplication(IOfficeApplication officeApp)
        {
            Engine.LogDriver("Start HookApplication");
            if (HookOfficeApplication != null)
            {
                HookOfficeApplication(this, new OfficeHookArgs(officeApp.OfficeWindow, 
                                                               officeApp.NetUIWindow,
                                                               (int)officeApp.OfficeApplicationType, 
                                                               officeApp.IsReadOnly));
            }
            Engine.LogDriver("End HookApplication");
        }

        private void UnhookApplication()
        {
            Engine.LogDriver("Start UnhookApplication");
            if (UnhookOfficeApplication != null)
            {
                UnhookOfficeApplication(this, new EventArgs());
            }
            Engine.LogDriver("End UnhookApplication");
        }

        /// <summary>
        /// Unlike UnhookApplication, which only detaches the current app, this asks the host to
        /// drop all hooks; CloseApps raises it before closing.
        /// </summary>
        private void ClearApplicationHooks()
        {
            Engine.LogDriver("Start ClearApplicationHooks");
            if (ClearOfficeApplicationHooks != null)
            {
                ClearOfficeApplicationHooks(this, new EventArgs());
            }
            Engine.LogDriver("End ClearApplicationHooks");
        }

        #endregion
    }
}
