/*
 * Runs the local side of a driver protocol. A callback base URL is taken from the command line,
 * and each driver function builds a POST request to an endpoint under it, with a JSON body that
 * reports either a result or the caught exception. Exam state lives in static fields that
 * SetupExam fills from an ExamStartData. ScoreExam, GetStorageObject and StartExam read those
 * fields as they stand, so SetupExam (directly or through GetResults) must run first for the right
 * candidate exam. Exam data is stored on disk compressed and encrypted, behind a machine-wide
 * named mutex per path, and GetResultBinFile gathers the result files into one encrypted archive.
 * The embedded browser is set up through CefSharp, with a custom http scheme for the itslocal
 * domain.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using VELTADOR;
using ITSSBrowser.Utils;
using System.Windows.Forms;
using System.IO;
using VELTADOR.Media;
using System.Web;
using System.Text.RegularExpressions;
using Ionic.Zip;
using System.Net;
using System.Net.Sockets;
using System.Xml.Serialization;
using Newtonsoft.Json;
using VELTADOR.ExtensionMethods;
using BRIDATOR.Data;
using System.Web.UI;
using ITSSBrowser.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using OBVOTIX.MOS2016;
using VELTADOR.Storage;
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.Globalization;
using System.CodeDom.Compiler;
using BRIDATOR.Configuration;
using OBVOTIX.WinAPI;
using CefSharp;
using CertiportMos;
using VELTADOR.SessionRecorder;
using local = System.IO;
using OBVOTIX.ITS.Proxy;

namespace OBVOTIX.ITS {
	/// <summary>
	/// All members are static, so the fields hold the values of the last exam set up, and a call
	/// made for another candidate exam overwrites them.
	/// </summary>
	public static class Engine {
        #region constants
        /// <summary>
        /// The first two URLs use the itslocal host, which InitializeCefSharp registers with
        /// ITSSchemeHandlerFactory, so that factory answers requests to them.
        /// </summary>
        public const string DefaultUrl = "http://itslocal/VELTADORStart.aspx";
		public const string PluginsTestUrl = "http://itslocal/plugins.html";
		public const string TestResourceUrl = "http://test/resource/load";
		public const string TestUnicodeResourceUrl = "http://test/resource/loadUnicode";
        public const string RenderProcessCrashedUrl = "http://processcrashed";
        #endregion
        #region fields

        //FIELDS for formenging
        internal static string workingPath = local::Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "working");
		internal static string resultLocation = workingPath;
		/// <summary>
		/// SetupExam replaces this with ExamContentPath, and GetStorageObject uses it as the
		/// resource location.
		/// </summary>
		internal static string resourceLocation = @"C:\ITS\Results";
		internal static string supportLocation = workingPath;
		internal static string pristineLocation = @"C:\ITS\Results\Pristine";
		internal static string sessionId = string.Empty;
		internal static string externalCenterId = string.Empty;
		internal static string startUrid = string.Empty;
		internal static string formName = string.Empty;
		internal static string container = string.Empty;
		/// <summary>
		/// Holds the candidate exam id once SetupExam or GetResultBinFile assigns it. It names the
		/// result files ("&lt;id&gt;.*", "&lt;id&gt;-*.zip") and is passed to the navigator and the
		/// optimizer.
		/// </summary>
		internal static long resultId = 0;
		/// <summary>
		/// FixDateTimeToSeed adds this to the exam time as a number of milliseconds.
		/// </summary>
		internal static int QARandomizationSeed = 0;
		internal static long formId = 0;
		internal static long programId = 0;
		internal static String examLanguage = "ENU";
		internal static bool isRestart = false;
		/// <summary>
		/// Only assigned for ADA exams in SetupExam, so a non-ADA exam keeps whatever value was set
		/// before.
		/// </summary>
		internal static double timeFactor = 1.0;
		internal static long testOverrides = 0; // 0x0002: Zero Session ID; 
											   // 0x0020: Disable post-answer feedback
		internal static long testOptions = 0;
		/// <summary>
		/// SetupExam only ORs bits into this and into testOptions and testOverrides and never
		/// clears them, so bits add up across exams set up in the same process.
		/// </summary>
		internal static long configuredTools = 0;
		internal static bool isEquated = false;
		internal static bool qaMode = false;
		internal static bool qaDevMode = false;
		internal static bool qaSequential = false;
		internal static string shutdownError = string.Empty;
		internal static bool shuttingDown = false;
		internal static string uiStyle = string.Empty;
		internal static string containerPassword = string.Empty;
		/// <summary>
		/// SetupExam replaces this with a fresh instance and ScoreExam fills it. StartExam and
		/// GetResults send it as ResultObj.
		/// </summary>
		internal static ExamResultData examResultData = new ExamResultData();
		internal static Form browserForm = null;
		internal static bool isPingEnabled = true;
		internal static long compassOptions = 0;
		internal static uint lastSaveTickCount = 0;

		// Transition Message
		internal static String _transitionMessage = String.Empty;
		internal static string _transitionMessageFont = "Microsoft Sans Serif";
		internal static float _transitionMessageFontSize = 16.2F;
		internal static System.Drawing.FontStyle _transitionMessageFontStyle = System.Drawing.FontStyle.Regular;
		internal static Byte[] _transitionLogo = null;
		/// <summary>
		/// Set once the transition resources are loaded, so storage is read only once per process.
		/// </summary>
		internal static bool _transitionLoaded = false;

		/// <summary>
		/// Evaluated once when the class is initialised, so attaching a debugger later changes
		/// nothing. When true, it opens a remote debugging port and skips Cef's dependency check.
		/// </summary>
		private static readonly bool DebuggingSubProcess = Debugger.IsAttached;
		/// <summary>
		/// Decrypted with EncryptionHelper.DecryptWithALP each time a result archive is built. The
		/// plain value is the WinZip AES-256 password both for the output archive and for reading
		/// the per-package archives.
		/// </summary>
		internal static string zipLock = "<ENCRYPTED_ZIP_PASSWORD_PLACEHOLDER>";
		/// <summary>
		/// Key for the AES256 decryption in AddZipFile and for the Blowfish encryption and
		/// decryption of secure string files, so writer and reader must use the same bytes.
		/// </summary>
		private static byte[] rs_priv = new byte[56]; // key placeholder
		private static byte[] tx_priv = new byte[56]; // key placeholder
        #endregion

        #region methods
        /// <summary>
        /// Takes the first argument that does not start with "/" as the callback base; "A" and "A/"
        /// both become "A/v1/Driver/OBVOTIX.Driver.exe". Arguments starting with "/" are skipped,
        /// and if none qualifies _consoleCallback stays unset.
        /// </summary>
        public static void SetupConsole(string[] args) {
            foreach (string argument in args) {
                if (!argument.StartsWith("/")) {
					_consoleCallback = string.Format("{0}{1}v1/Driver/{2}", argument, (argument.EndsWith("/") ? "" : "/"), "OBVOTIX.Driver.exe");
					break;
				}
			}
		}
		public static void FlushLogs() {
			Logging.FlushLogs();
		}

		public static void CloseLogs() {
			Logging.DisposeLogs();
		}

		/// <summary>
		/// Only closes the logs; the browser is shut down separately by TerminateCefSharp.
		/// </summary>
		public static void Term() {
			CloseLogs();
		}

		/// <summary>
		/// Builds a new storage object on every call from the current static fields, so program id,
		/// resource location and container password set by SetupExam reach only objects built after
		/// it. Resources and results are both file-based, with high caching security and
		/// MaxMediaSize 0.
		/// </summary>
		internal static IStorage GetStorageObject() {
			IStorage storageObject = new Storage();
			storageObject.ProgramID = programId;
			storageObject.ResourcesLocation = resourceLocation;
			storageObject.ResourcesType = IStorage.EnumStorageLocation.slFiles;
			storageObject.ResultsLocation = resultLocation;
			storageObject.ResultsType = IStorage.EnumStorageLocation.slFiles;
			storageObject.SupportPath = supportLocation;
			storageObject.CachingSecurity = IStorage.EnumCachingSecurity.High;
			storageObject.MaxMediaSize = 0;
			storageObject.MaintainCompressionMethod = true;
			storageObject.AdminPassword = containerPassword;
			return storageObject;
		}

		/// <summary>
		/// Loads the transition message and logo only when programId is 208. For other programs
		/// nothing is loaded and the flag stays false, so every call checks again. Once loaded,
		/// later calls return at once even if programId changes.
		/// </summary>
		internal static void SetupTransitionVariables() {
			if (!_transitionLoaded) {
				if (programId == 208) {
					IStorage storage = GetStorageObject();
					_transitionMessage = MOS.GetResourceString(storage, "OfficeUI/TransitionMessage", examLanguage, String.Empty);
					_transitionLogo = MOS.GetResourceMedia(storage, "OfficeUI/TransitionLogo", examLanguage, null);
					_transitionMessageFont = "Microsoft Sans Serif";
					_transitionMessageFontSize = 16.2F;
					_transitionMessageFontStyle = System.Drawing.FontStyle.Regular;
					_transitionLoaded = true;
				}
			}
		}

		internal static string GetActivityLog() {
			return Logging.GetActivityLog();
		}

		internal static string GetCandidateDriverLog() {
			return Logging.GetCandidateDriverLog();
		}

		public static void LogActivity(string message) {
			Logging.LogActivity(message);
		}

        public static void LogDriver(string message) {
			Logging.LogDriver(message);
		}

		public static void LogError(string message) {
			Logging.LogError(message);
		}

		#region Functions for CefSharp implementation

		/// <summary>
		/// ShutdownOnExit is set to false in InitializeCefSharp, so CefSharp ends only through this
		/// call.
		/// </summary>
		public static void TerminateCefSharp() {
			Cef.Shutdown();
		}

        /// <summary>
        /// Applies command-line switches, proxy, the custom scheme, locale and paths to settings,
        /// then calls Cef.Initialize and throws if it returns false. CefSharp can be initialised
        /// only once per process, so this must run before any browser is created and cannot be
        /// repeated after TerminateCefSharp.
        /// </summary>
        public static void InitializeCefSharp(string[] args, AbstractCefSettings settings, IBrowserProcessHandler browserProcessHandler) {
            if (DebuggingSubProcess)
                settings.RemoteDebuggingPort = 8088;
            settings.CefCommandLineArgs.Add("high-dpi-support", "1");
			settings.CefCommandLineArgs.Add("force-renderer-accessibility", "1");
			settings.CefCommandLineArgs.Add("enable-npapi", "1");
			settings.CefCommandLineArgs.Add("allow-file-access", "1");
            settings.CefCommandLineArgs.Add("allow-file-access-from-file", "1");
            settings.CefCommandLineArgs.Add("allow-universal-access-from-files", "1");
            settings.UncaughtExceptionStackSize = 10;
            // Follows the system proxy setting: Direct disables proxies, Proxy passes the
            // configured address, and PreConfig turns on auto-detect. Any other access type adds
            // no proxy switch and leaves the browser default.
            InternetProxyInfo internetProxyInformation = ProxyConfig.GetProxyInformation();
            InternetOpenType internetOpenType = internetProxyInformation.AccessType;
            if (internetOpenType == InternetOpenType.Direct)
                settings.CefCommandLineArgs.Add("no-proxy-server", "1");
            else if (internetOpenType == InternetOpenType.Proxy)
                settings.CefCommandLineArgs.Add("proxy-server", internetProxyInformation.ProxyAddress);
            else if (internetOpenType == InternetOpenType.PreConfig)
                settings.CefCommandLineArgs.Add("proxy-auto-detect", "1");

            // A standard http scheme limited to the itslocal domain sends those URLs to
            // ITSSchemeHandlerFactory, which is given the process arguments.
            var scheme = new CefCustomScheme
            {
                SchemeName = "http",
                SchemeHandlerFactory = new ITSSchemeHandlerFactory(args),
                DomainName = "itslocal",
                IsStandard = true
            };
            settings.RegisterScheme(scheme);

            // Match the Microsoft Browser langauge
            string locale = PublicUtility.ConvertThreeLetterLanguageToBrowserLanguage(examLanguage);
			// Falls back to the language part when no pak file exists for the full tag; for
			// example "fr-CA" with no fr-CA.pak becomes "fr". The fallback needs the tag to
			// contain a dash.
			if (!local::File.Exists(local::Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "locales", locale + ".pak"))) {
				var pos = locale.IndexOf("-");
				locale = locale.Substring(0, pos);
			}
			settings.Locale = locale;

            // For Debugging
            settings.LogFile = local::Path.Combine(workingPath, "CefSharp.log");
            // Only errors reach CefSharp.log, and GetResultBinFile adds that file to the result
            // archive when it exists.
            settings.LogSeverity = LogSeverity.Error;
			settings.ResourcesDirPath = AppDomain.CurrentDomain.BaseDirectory;
			settings.LocalesDirPath = local::Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "locales");
            settings.CachePath = local::Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache");
            settings.BrowserSubprocessPath = local::Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CefSharp.BrowserSubprocess.exe");
            
            // The follow was migrated from Cef initialize
            CefSharpSettings.WcfEnabled = true;
            // Browser subprocesses exit when this process closes, so they are not left running if
            // it ends.
            CefSharpSettings.SubprocessExitIfParentProcessClosed = true;
            CefSharpSettings.ShutdownOnExit = false;
            CefSharpSettings.LegacyJavascriptBindingEnabled = true;
			// The dependency check is skipped only while a debugger is attached.
			if (!Cef.Initialize(settings, performDependencyCheck: !DebuggingSubProcess, browserProcessHandler: browserProcessHandler)) {
			    throw new Exception("Unable to Initialize Cef");
            }
        }

		#endregion

		#region Driver Function Interface

		/// <summary>
		/// Built by SetupConsole; CreateRequest builds every driver request under it.
		/// </summary>
		internal static string _consoleCallback;
        /// <summary>
        /// GetConsoleRequest sets this from the NextDriverFunction response header and falls back
        /// to Close on any failure.
        /// </summary>
        internal static DriverFunction _nextDriverFunction;
        
        /// <summary>
        /// Checks that every file listed in Manifest.txt exists; paths are one per line, relative
        /// to the executable folder. Missing files are joined with commas into one exception, and a
        /// missing manifest is itself an error. Either outcome is posted to "HealthCheck", and the
        /// response is not read here.
        /// </summary>
        internal static System.Net.WebRequest HealthCheck() {
			LogDriver("Start HealthCheck");
			System.Net.WebRequest consoleRequest = CreateRequest("HealthCheck");
			DriverRequest postData = new DriverRequest();
			try {
				// Read manifest file and make sure all files exist
				string manifestFile = local::Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Manifest.txt");
				if (local::File.Exists(manifestFile)) {
					string[] fileList = local::File.ReadAllLines(manifestFile);
					StringBuilder missingFiles = new StringBuilder();
					foreach (string fileName in fileList) {
						string fullPath = local::Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName);
						if (!local::File.Exists(fullPath)) {
							// Collect all the missing files
							if (missingFiles.Length > 0) {
								missingFiles.Append(",");
							}
							missingFiles.Append(fullPath);
						}
					}
					// Return an error if there are missing files
					if (missingFiles.Length > 0) {
						throw new Exception("The following files are missing: " + missingFiles.ToString());
					}
				} else {
					throw new Exception("The manifest file " + manifestFile + " is missing.");
				}
				postData.ResultObj = new { Return = "Ok", Success = true };
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				// The Error header is added before SetPostData runs, because HttpWebRequest
				// rejects header changes once the request stream has been opened.
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End HealthCheck");
			return consoleRequest;
		}

		/// <summary>
		/// Builds a GET to "Ping" with a 5-second timeout and no body. Unlike the other functions
		/// it does not call SetPostData, so nothing is sent until the caller uses it.
		/// </summary>
		internal static System.Net.WebRequest Ping() {
			System.Net.WebRequest request = Engine.CreateRequest("Ping");
			request.Method = "GET";
			request.Timeout = 5000;
			return request;
		}

		/// <summary>
		/// Posts to "CurrentExam/resume" whether the caller's resume succeeded; input is not read.
		/// </summary>
		internal static System.Net.WebRequest ResumeTime(object input, bool success) {
			LogDriver("Start ResumeTime");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/resume");
			ResumeRequest postData = new ResumeRequest();
			try {
				postData.ResultObj = null;
				postData.ResumeSuccessful = success;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.ResumeSuccessful = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End ResumeTime");
			return consoleRequest;
		}

		/// <summary>
		/// Posts to "CurrentExam/pause" whether the caller's pause succeeded; input is not read.
		/// </summary>
		internal static System.Net.WebRequest PauseTime(object input, bool success) {
			LogDriver("Start PauseTime");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/pause");
			PauseRequest postData = new PauseRequest();
			try {
				postData.ResultObj = null;
				postData.PauseSuccessful = success;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.PauseSuccessful = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End PauseTime");
			return consoleRequest;
		}

		/// <summary>
		/// Posts to "CurrentExam/shutdown" whether shutdown succeeded, using the general
		/// DriverRequest body.
		/// </summary>
		internal static System.Net.WebRequest ShutdownResponse(object input, bool success) {
			LogDriver("Start ShutdownResponse");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/shutdown");
			DriverRequest postData = new DriverRequest();
			try {
				postData.ResultObj = null;
				postData.CompletedSuccessfully = success;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End ShutdownResponse");
			return consoleRequest;
		}

		/// <summary>
		/// Unlike the other functions, this one sends its own request. It posts to "Restart" with a
		/// 150-second timeout and waits through GetConsoleRequest, which sets _nextDriverFunction
		/// from the reply; the reply body is dropped.
		/// </summary>
		internal static void RestartApplication() {
			LogDriver("Start RestartApplication");
			System.Net.WebRequest consoleRequest = CreateRequest("Restart");
			consoleRequest.Timeout = 150000;
			DriverRequest postData = new DriverRequest();
			try {
				postData.ResultObj = null;
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End RestartApplication");
			GetConsoleRequest(consoleRequest);
		}
		
		/// <summary>
		/// Converts input to AreExamsAvailableData and maps each exam path to whether that file
		/// exists. The call succeeds only when every file exists. A path listed twice makes
		/// Dictionary.Add throw, and the whole call is then reported as failed.
		/// </summary>
		internal static System.Net.WebRequest AreExamsAvailable(object input) {
			LogDriver("Start AreExamsAvailable");
			System.Net.WebRequest consoleRequest = CreateRequest("ExamsAvailable");
			DriverRequest postData = new DriverRequest();
			try {
				AreExamsAvailableData areExamsAvailableData = ((dynamic)input).ToObject<AreExamsAvailableData>();
				Dictionary<string, bool> fileList = new Dictionary<string, bool>();
				try {
					// Force the registry to restore
					MOS.ForceRegistryRestore();
				} catch (Exception x) {
					// A failed registry restore is only logged, so the file check still runs.
					LogError(x.GetBaseException().Message);
				}
				bool success = true;
				foreach (string examPath in areExamsAvailableData.Exams) {
					bool fileExists = local::File.Exists(examPath);
					fileList.Add(examPath, fileExists);
					if (!fileExists) {
						success = false;
					}
				}
				postData.ResultObj = fileList;
				if (!success) {
					// Missing exams add an Error header, but the full map is still sent so the
					// receiver can see which paths failed.
					consoleRequest.Headers.Add("Error", "All exams are not available!");
				}
				// Add in the necessary data to get a result file from the sync. version
				postData.WorkingDirectory = workingPath;
				postData.CompletedSuccessfully = success;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				// Only this function URL-encodes the exception text before putting it in the
				// header.
				consoleRequest.Headers.Add("Error", PublicUtility.JavascriptEncodeURIComponent(x.ToString()));
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End AreExamsAvailable");
			return consoleRequest;
		}

		/// <summary>
		/// Scores with errorOnIncomplete set to true, using the static exam fields as they stand,
		/// so SetupExam must already have run for this exam. Success writes Completed to the state
		/// file. A "Pause" exception writes Paused and sends the word "Pause" instead of the
		/// exception. Any other error leaves the state file as it was.
		/// </summary>
		internal static System.Net.WebRequest StartExam(ExamStartData examStartData) {
			LogDriver("Start StartExam");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/Results");
			DriverRequest postData = new DriverRequest();
			try {
				ScoreExam(true);
				postData.ResultObj = examResultData;
				postData.CompletedSuccessfully = true;
				WriteDriverState(examStartData.CandidateExamID, DriverState.Completed);
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				// This matches the exact message ScoreExam throws for an incomplete test, so the
				// two strings must stay identical or the Paused path is lost.
				if (x.Message.Equals("Pause")) {
					postData.ErrorObj = "Pause";
					WriteDriverState(examStartData.CandidateExamID, DriverState.Paused);
				} else {
					postData.ErrorObj = x;
				}
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End StartExam");
			return consoleRequest;
		}

		/// <summary>
		/// Parses the candidate exam id, so an input that can't be converted to a number fails the
		/// call. The log returned is the current driver log, and an empty log is sent as ".. Empty
		/// Log ..".
		/// </summary>
		internal static System.Net.WebRequest GetDriverLog(object input) {
			System.Net.WebRequest consoleRequest = CreateRequest("DriverLog");
			DriverRequest postData = new DriverRequest();
			try {
				dynamic request = input;
				// Input is either an object with a CandidateExamID member or the id itself;
				// {"CandidateExamID": 42} and 42 both give 42. The choice rests on a substring
				// test of the input's text form.
				long candidateExamId = ((string)request.ToString()).Contains("CandidateExamID") ? Convert.ToInt64(request.CandidateExamID) : Convert.ToInt64(request);
				String strLog = ".. Empty Log ..";
				String strDLog = Logging.GetCandidateDriverLog();
				if (!String.IsNullOrEmpty(strDLog)) {
					strLog = strDLog;
				}
				postData.ResultObj = strLog;
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("Completed GetDriverLog");
			return consoleRequest;
		}

		/// <summary>
		/// Writes the state name, such as "Paused", to "&lt;id&gt;.state" in workingPath. Write
		/// failures are swallowed, so state tracking never fails an exam call.
		/// </summary>
		internal static void WriteDriverState(long candidateExamId, DriverState driverState) {
			try {
				File.WriteAllText(local::Path.Combine(workingPath, candidateExamId.ToString() + ".state"), driverState.ToString());
			} catch {
				; // show must go on!
			}
		}

		/// <summary>
		/// Parses the name written by WriteDriverState. A missing file, an unreadable file or an
		/// unknown name all give Errored.
		/// </summary>
		internal static DriverState ReadDriverState(long candidateExamId) {
			try {
				return (DriverState)Enum.Parse(typeof(DriverState), File.ReadAllText(local::Path.Combine(workingPath, candidateExamId.ToString() + ".state")));
			} catch {
				; // show must go on!
			}
			return DriverState.Errored;
		}

		/// <summary>
		/// Lists "*.*log" files in resultLocation and takes each file name up to its first dash as
		/// a candidate exam id. Each distinct id is mapped to its driver state; "4567-activity.log"
		/// and "4567.log" both give 4567 once. Names whose prefix is not a number are skipped. When
		/// no ids are found, ResultObj is null rather than an empty map.
		/// </summary>
		internal static System.Net.WebRequest Init() {
			LogDriver("Start Init");
			System.Net.WebRequest consoleRequest = CreateRequest("Init");
			DriverRequest postData = new DriverRequest();
			try {
				InitReturnData initReturnData = new InitReturnData();
				foreach (string log in local::Directory.GetFiles(resultLocation, "*.*log", SearchOption.TopDirectoryOnly)) {
					long logResultId;
					if (Int64.TryParse(local::Path.GetFileNameWithoutExtension(log).Split("-".ToCharArray())[0], out logResultId)) {
						if (!initReturnData.LogIDs.ContainsKey(logResultId)) {
							initReturnData.LogIDs.Add(logResultId, (int)ReadDriverState(logResultId));
						}
					}
				}
				if (initReturnData.LogIDs.Count > 0) {
					postData.ResultObj = initReturnData;
				} else {
					postData.ResultObj = null;
				}
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End Init");
			return consoleRequest;
		}

		/// <summary>
		/// Same id parsing and empty-log text as GetDriverLog, but returns the activity log
		/// instead.
		/// </summary>
		internal static System.Net.WebRequest GetActivityLog(object input) {
			LogDriver("Start GetActivityLog");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/ActivityLog");
			DriverRequest postData = new DriverRequest();
			try {
				dynamic request = input;
				long candidateExamId = ((string)request.ToString()).Contains("CandidateExamID") ? Convert.ToInt64(request.CandidateExamID) : Convert.ToInt64(request);
				string log = ".. Empty Log ..";
				string aLog = Logging.GetActivityLog();
				if (!String.IsNullOrEmpty(aLog)) {
					log = aLog;
				}
				postData.ResultObj = log;
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End GetActivityLog");
			return consoleRequest;
		}

		/// <summary>
		/// Reloads the saved exam data for the id and runs SetupExam with it before scoring, so it
		/// works even when the static fields hold another exam, and scoring does not require
		/// completeness. If there is no .examdata file, GetExamData returns null and SetupExam
		/// throws, which is reported as a failure.
		/// </summary>
		internal static System.Net.WebRequest GetResults(object input) {
			LogDriver("Start GetResults");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/Results");
			DriverRequest postData = new DriverRequest();
			try {
				dynamic request = input;
				long candidateExamId = ((string)request.ToString()).Contains("CandidateExamID") ? Convert.ToInt64(request.CandidateExamID) : Convert.ToInt64(request);
				SetupExam(GetExamData(candidateExamId));
				ScoreExam(false);
				postData.ResultObj = examResultData;
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End GetResults");
			return consoleRequest;
		}

		/// <summary>
		/// Copies in 4096-byte blocks until Read returns 0. Neither stream is rewound or closed
		/// here.
		/// </summary>
		private static void CopyStream(Stream source, Stream target) {
			byte[] bytes = new byte[4096];
			int cnt;
			while ((cnt = source.Read(bytes, 0, 4096)) > 0) {
				target.Write(bytes, 0, cnt);
			}
		}

		/// <summary>
		/// ReadWrite sharing lets a file that another writer holds open still be read. A file
		/// longer than Int32.MaxValue bytes makes Convert.ToInt32 throw.
		/// </summary>
		internal static byte[] ReadFileToByteArray(String path) {
			byte[] bytes = null;
			using (FileStream stream = System.IO.File.Open(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)) {
				int len = Convert.ToInt32(stream.Length);
				bytes = new byte[len];
				stream.Read(bytes, 0, len);
			}
			return bytes;
		}
		/// <summary>
		/// Copies every entry of one encrypted package archive into zipPackage under a folder named
		/// from the package file name; "C:\r\123-abc.zip" gives scope "abc", so entry "doc.txt"
		/// becomes "abc/doc.txt". Supported file types first pass through MosOptimizer, which may
		/// rename them. An entry already at the same path is replaced.
		/// </summary>
		private static void AddPackageToZipFile(string packageName, ZipFile zipPackage, string[] optimizerStrings) {
			string strZipLock = EncryptionHelper.DecryptWithALP(zipLock);
			string scopeName = packageName;
			int posSl = scopeName.LastIndexOf("\\");

			// The dash is searched for after the last backslash, so dashes in folder names are
			// ignored. The dot is searched for after the dash, and the scope is the text between
			// them.
			int posDash = scopeName.IndexOf("-", posSl);
			int posDot = scopeName.IndexOf(".", posDash);

			scopeName = scopeName.Substring(posDash + 1, posDot - posDash - 1);

			using (ZipFile zipExt = new ZipFile(packageName)) {
				zipExt.AlternateEncoding = Encoding.UTF8;
				zipExt.AlternateEncodingUsage = ZipOption.Always;
				zipExt.Encryption = EncryptionAlgorithm.WinZipAes256;
				// The same password as the output archive is needed to extract these entries.
				zipExt.Password = strZipLock;
				foreach (var zipEntry in zipExt.Entries) {
					// Each entry is extracted into memory, and the stream is rewound before
					// reading because Extract leaves the position at the end.
					var stream = new MemoryStream();
					zipEntry.Extract(stream);

					bool fileSupported = MosOptimizer.IsSupportedFileType(Path.GetExtension(zipEntry.FileName));
					var resultPath = String.Format("{0}/{1}", scopeName, zipEntry.FileName);
					byte[] result = null;
					if (!fileSupported) {
						result = new byte[stream.Length];
						stream.Seek(0, SeekOrigin.Begin);
						stream.Read(result, 0, (Int32)stream.Length);
					} else {
						Logging.AddScope("MOSOptimizer");
						// Only the bare file name goes to the optimizer, and the name it returns
						// replaces that name inside resultPath. For example, "abc/doc.xml" becomes
						// "abc/doc2.xml" if the optimizer returns "doc2.xml".
						int iPosSl = resultPath.LastIndexOf("/");
						String resultFileName = resultPath;
						if (iPosSl > 0) {
							resultFileName = resultFileName.Substring(iPosSl + 1);
						}
						stream.Seek(0, SeekOrigin.Begin);
						Tuple<string, MemoryStream> tplOptimized = MosOptimizer.OptimizeFile(resultFileName, stream, optimizerStrings, resultId.ToString());
						string strNewName = tplOptimized.Item1;
						result = new byte[tplOptimized.Item2.Length];
						tplOptimized.Item2.Seek(0, SeekOrigin.Begin);
						tplOptimized.Item2.Read(result, 0, (Int32)tplOptimized.Item2.Length);
						string shortName = Path.GetFileName(strNewName);
						resultPath = resultPath.Replace(resultFileName, strNewName);
						Logging.RemoveScope("MOSOptimizer");
					}
					// DotNetZip throws when AddEntry meets an existing name, so the old entry is
					// removed first and the last package added wins.
					if (zipPackage.EntryFileNames.Contains(resultPath)) {
						zipPackage.RemoveEntry(resultPath);
					}
					zipPackage.AddEntry(resultPath, result);
				}
			}
		}

        /// <summary>
        /// Adds one result file at the archive root. Types MosOptimizer does not support are added
        /// as they are, by path. Supported ones are decrypted with AES256 and rs_priv, optimised,
        /// and stored under the file name the optimizer returns. In both cases an entry with the
        /// same name is replaced.
        /// </summary>
        private static void AddZipFile(string fileName, ZipFile zipPackage, string[] optimizerStrings) {
			string entryName;
			bool fileSupported = MosOptimizer.IsSupportedFileType(Path.GetExtension(fileName));

			if (!fileSupported) {
				entryName = Path.GetFileName(fileName);
				if (zipPackage.EntryFileNames.Contains(entryName)) {
					zipPackage.RemoveEntry(entryName);
				}
				// An empty directory path in the archive puts the file at the root under its own
				// name.
				zipPackage.AddFile(fileName, "");
				return;
			}

			string resultPath = fileName;
            byte[] newContent = null;

			using (MemoryStream mStreamData = new MemoryStream(Encryption.Decrypt(ReadFileToByteArray(fileName), "AES256", rs_priv))) {
				Tuple<string, MemoryStream> tplOptimized = MosOptimizer.OptimizeFile(fileName, mStreamData, optimizerStrings, resultId.ToString());
				resultPath = tplOptimized.Item1;
				newContent = new byte[tplOptimized.Item2.Length];
				tplOptimized.Item2.Position = 0;
				tplOptimized.Item2.Read(newContent, 0, (Int32)tplOptimized.Item2.Length);
			}

			string shortName = Path.GetFileName(resultPath);

			if(zipPackage.EntryFileNames.Contains(shortName)) {
				zipPackage.RemoveEntry(shortName);
			}
			zipPackage.AddEntry(shortName, newContent);
		}

		/// <summary>
		/// For a temp archive "~123-abc.zip" the original is "123-abc.zip". A temp file that is not
		/// a valid zip is deleted. The original is deleted when a valid temp exists or when the
		/// original itself is not a valid zip, and a valid temp is then moved into its place. A
		/// valid temp therefore always replaces the original, and an invalid temp leaves a valid
		/// original alone.
		/// </summary>
		internal static void RenameToOriginalFile(String tempZipFile, String unzipLock) {
			String originalFile = Path.Combine(Path.GetDirectoryName(tempZipFile), Path.GetFileName(tempZipFile).Substring(1));
			bool isTempExists = File.Exists(tempZipFile);
			bool isOriginalExists = File.Exists(originalFile);
			if (isTempExists && !ZipFile.IsZipFile(tempZipFile)) {
				isTempExists = false; //treat garbage as a failed attempt
				File.Delete(tempZipFile);
			}
			if (isOriginalExists) {
				if (isTempExists || (!ZipFile.IsZipFile(originalFile))) {
					File.Delete(originalFile); //again garbage deleted and replaced by new file
					isOriginalExists = false;
				}
			}
			if (isTempExists) {
				File.Move(tempZipFile, originalFile);
			}
		}

        // Its own method: Mono has no System.Diagnostics.Eventing.Reader, and the missing types fail
        // the method that names them when it is compiled, so only this call fails (inside the try).
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static void WriteEventLog(ExamStartData examStartData) {
            //this is a filter criterion. E.g. ExamDateTime set to 10:00:00AM EST. DiaTime would get exported at SytemTime >= this filter
            string dtFrom = examStartData.ExamDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fffffff00K", CultureInfo.InvariantCulture);
            // The date carries seven fractional digits plus a literal "00", which gives nine. K
            // adds "Z" for UTC, an offset for local time and nothing for unspecified kind.
            string sQuery = String.Format("*[System/TimeCreated/@SystemTime >='{0}']", dtFrom);
            //query Application Log only.
            EventLogQuery elQuery = new EventLogQuery(@"Application", PathType.LogName, sQuery);

            // Reads events until ReadEvent returns null, appending each as XML inside one Events
            // root.
            EventLogReader elReader = new EventLogReader(elQuery);
            StringBuilder sbRawDiagTime = new StringBuilder();
            sbRawDiagTime.Append("<Events>");
            //fetch all records and process
            for (EventRecord element = elReader.ReadEvent(); element != null; element = elReader.ReadEvent()) {
                sbRawDiagTime.Append(element.ToXml());
            }
            sbRawDiagTime.Append("</Events>");
            // Written as UTF-16 to "<resultId>.eventlog" in workingPath. With default paths, where
            // resultLocation equals workingPath, the "<id>.*" scan in GetResultBinFile then adds
            // it to the archive.
            File.WriteAllText(Path.Combine(workingPath, resultId + ".eventlog"), sbRawDiagTime.ToString(), Encoding.Unicode);
        }

        /// <summary>
        /// Builds "&lt;id&gt;.zip" in workingPath from the loose result files, the package archives
        /// and CefSharp.log, then posts the archive's local path. Optimizer settings and the event
        /// log export are best effort. Any other failure is posted as the error.
        /// </summary>
        internal static System.Net.WebRequest GetResultBinFile(object input) {
            Logging.AddScope("GetResultBinFile");
			LogDriver("Start GetResultBinFile");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/ResultBinFile");
			DriverRequest postData = new DriverRequest();
			dynamic request = input;
			// This parsing sits outside the try, so a bad input throws out of the method instead
			// of being reported.
			long candidateExamId = ((string)request.ToString()).Contains("CandidateExamID") ? Convert.ToInt64(request.CandidateExamID) : Convert.ToInt64(request);
            string[] optimizerStrings = new string[] { };
            // Stored in the static field because AddZipFile and AddPackageToZipFile pass resultId
            // to the optimizer.
            resultId = candidateExamId;
            try {
                // In the try: while zipLock is a placeholder, its decryption fails and the job reports it.
                string strZipLock = EncryptionHelper.DecryptWithALP(zipLock);
                ExamStartData examStartData = GetExamData(candidateExamId);
                // For ExamID "A.B.C" the settings key is "A.B/MOSOptimizer.txt". Any failure in
                // the lookup below, including an ExamID without a dot, leaves optimizerStrings
                // empty.
                int iLastDot = examStartData.ExamID.LastIndexOf(".", StringComparison.Ordinal);

                String strOptimizerSettings;
                try {
                    strOptimizerSettings = MOS.GetResourceString(Engine.GetStorageObject(),
                        examStartData.ExamID.Substring(0, iLastDot) + "/MOSOptimizer.txt",
                        examStartData.Language, "");

                    if (!String.IsNullOrWhiteSpace(strOptimizerSettings)) {
                        // CRLF is turned into LF before splitting, and blank lines are dropped, so
                        // each remaining line is one optimizer setting.
                        optimizerStrings =
                            strOptimizerSettings.Replace("\r\n", "\n")
                                .Split("\n".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    }
                } catch {
                }

                try {
                    WriteEventLog(examStartData);
                } catch {
                    //silence is golden since it's suposed to be a best effort
                }

                // To prevent log changes in the middle of all this archiving, flush all logs
                FlushLogs();

                // The archive sits in workingPath, and the scan below skips .zip files, so with
                // default paths it never adds itself.
                string localResultFile = Path.Combine(workingPath, resultId.ToString() + ".zip");
                // Opening a ZipFile by name reads an existing archive of that name, so an
                // "<id>.zip" left from an earlier call is updated, which is why entries are
                // removed before they are added.
                using (ZipFile zip = new ZipFile(localResultFile)) {
                    zip.AlternateEncoding = Encoding.UTF8;
                    zip.AlternateEncodingUsage = ZipOption.Always;
                    // Encryption and Password set here apply to the entries added after them.
                    zip.Encryption = EncryptionAlgorithm.WinZipAes256;
                    zip.Password = strZipLock;

                    // Picks up loose files such as, with default paths, the .examdata, .state and
                    // .eventlog files for this id.
                    foreach (var file in Directory.GetFiles(resultLocation, resultId + ".*", SearchOption.TopDirectoryOnly)) {
                        string sExt = Path.GetExtension(file);
                        if (sExt != null && (sExt.Equals(".zip", StringComparison.OrdinalIgnoreCase))) { continue; }
                        AddZipFile(file, zip, optimizerStrings);
                    }

                    // Temp package files are settled first, so the next scan sees only the final
                    // "<id>-*.zip" names.
                    foreach (var file in Directory.GetFiles(resultLocation, "~" + resultId + "-*.zip", SearchOption.TopDirectoryOnly)) {
                        RenameToOriginalFile(file, strZipLock);
                    }

                    foreach (var file in Directory.GetFiles(resultLocation, resultId + "-*.zip", SearchOption.TopDirectoryOnly)) {
                        AddPackageToZipFile(file, zip, optimizerStrings);
                    }


                    string cefSharpLog = local::Path.Combine(workingPath, "CefSharp.log");
                    if (File.Exists(cefSharpLog))
                        AddZipFile(cefSharpLog, zip, optimizerStrings);
                    // Nothing is written until Save; an exception before it leaves the archive
                    // file unchanged and is reported through the catch.
                    zip.Save();
                }

                postData.ResultObj = localResultFile;
                postData.CompletedSuccessfully = true;
            } catch (Exception x) {
                LogError(x.GetBaseException().Message);
                consoleRequest.Headers.Add("Error", x.ToString());
                postData.ErrorObj = x;
                postData.CompletedSuccessfully = false;
            }
            SetPostData(consoleRequest, postData);
            LogDriver("End GetResultBinFile");
            Logging.RemoveScope("GetResultBinFile");
            return consoleRequest;
        }

        /// <summary>
        /// Closes the logs first, then deletes "&lt;id&gt;.*" and "&lt;id&gt;-*.*" from
        /// resultLocation. The first delete that fails stops the loops and reports failure, and
        /// files already deleted stay deleted.
        /// </summary>
        internal static System.Net.WebRequest CleanupExam(object input) {
			LogDriver("CleanupExam");
			CloseLogs();
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/Cleanup");
			DriverRequest postData = new DriverRequest();
			try {
				dynamic request = input;
				long candidateExamId = ((string)request.ToString()).Contains("CandidateExamID") ? Convert.ToInt64(request.CandidateExamID) : Convert.ToInt64(request);
				foreach (var file in Directory.GetFiles(resultLocation, candidateExamId + ".*", SearchOption.TopDirectoryOnly)) {
					File.Delete(file);
				}
				foreach (var file in Directory.GetFiles(resultLocation, candidateExamId + "-*.*", SearchOption.TopDirectoryOnly)) {
					File.Delete(file);
				}
				postData.ResultObj = new {};
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			return consoleRequest;
		}

		/// <summary>
		/// Posts success to the same cleanup endpoint as CleanupExam without deleting anything;
		/// input is not read.
		/// </summary>
		internal static System.Net.WebRequest CleanupLog(object input) {
			LogDriver("Start CleanupLog");
			System.Net.WebRequest consoleRequest = CreateRequest("CurrentExam/Cleanup");
			DriverRequest postData = new DriverRequest();
			try {
				postData.ResultObj = new { };
				postData.CompletedSuccessfully = true;
			} catch (Exception x) {
				LogError(x.GetBaseException().Message);
				consoleRequest.Headers.Add("Error", x.ToString());
				postData.ErrorObj = x;
				postData.CompletedSuccessfully = false;
			}
			SetPostData(consoleRequest, postData);
			LogDriver("End CleanupLog");
			return consoleRequest;
		}

		/// <summary>
		/// Joins base and endpoint with exactly one slash unless the endpoint already starts with
		/// "/"; base "A/x.exe" with "Init" gives "A/x.exe/Init".
		/// </summary>
		internal static System.Net.WebRequest CreateRequest(string pathEndpoint) {
			return System.Net.WebRequest.Create(string.Format("{0}{1}{2}", _consoleCallback, (pathEndpoint.StartsWith("/") ? "" : "/"), pathEndpoint));
		}

		/// <summary>
		/// Sets POST, serialises postData as indented JSON that skips reference loops instead of
		/// throwing, and writes it as UTF-8. Opening the request stream starts the request, so
		/// headers must already be set. The PauseRequest and ResumeRequest overloads below do the
		/// same.
		/// </summary>
		internal static void SetPostData(System.Net.WebRequest request, DriverRequest postData) {
			request.Method = "POST";
			string json = JsonConvert.SerializeObject(postData, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings() {
				ReferenceLoopHandling = ReferenceLoopHandling.Ignore
			});
			System.IO.Stream writeStream = request.GetRequestStream();
			byte[] jsonEncoded = System.Text.Encoding.UTF8.GetBytes(json);
			writeStream.Write(jsonEncoded, 0, jsonEncoded.Length);
			writeStream.Close();
		}

		internal static void SetPostData(System.Net.WebRequest request, PauseRequest postData) {
			request.Method = "POST";
			string json = JsonConvert.SerializeObject(postData, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings() {
				ReferenceLoopHandling = ReferenceLoopHandling.Ignore
			});
			System.IO.Stream writeStream = request.GetRequestStream();
			byte[] jsonEncoded = System.Text.Encoding.UTF8.GetBytes(json);
			writeStream.Write(jsonEncoded, 0, jsonEncoded.Length);
			writeStream.Close();
		}

		internal static void SetPostData(System.Net.WebRequest request, ResumeRequest postData) {
			request.Method = "POST";
			string json = JsonConvert.SerializeObject(postData, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings() {
				ReferenceLoopHandling = ReferenceLoopHandling.Ignore
			});
			System.IO.Stream writeStream = request.GetRequestStream();
			byte[] jsonEncoded = System.Text.Encoding.UTF8.GetBytes(json);
			writeStream.Write(jsonEncoded, 0, jsonEncoded.Length);
			writeStream.Close();
		}

		/// <summary>
		/// Sends the request and reads the reply. If the NextDriverFunction header is missing or
		/// matches no DriverFunction (case-insensitive), this sets Close and returns null without
		/// reading the body. Otherwise the body is parsed as untyped JSON and returned. Any failure
		/// sets Close and logs the URL and message, including HTTP error statuses, for which
		/// GetResponse throws WebException.
		/// </summary>
		internal static object GetConsoleRequest(System.Net.WebRequest request) {
			try {
				var httpResponse = (HttpWebResponse)request.GetResponse();
				if(!Enum.TryParse<DriverFunction>(httpResponse.GetResponseHeader("NextDriverFunction"), true, out Engine._nextDriverFunction)) {
					Engine._nextDriverFunction = DriverFunction.Close;
					return null;
				}
				using(var streamReader = new System.IO.StreamReader(httpResponse.GetResponseStream())) {
					return JsonConvert.DeserializeObject(streamReader.ReadToEnd());
				}
			} catch(WebException webException) {
				Engine.LogError($"{request.RequestUri} - {webException.Message}");
				if (webException.Response != null) {
					// The error body is read and discarded.
					new System.IO.StreamReader(webException.Response.GetResponseStream()).ReadToEnd();
				}
				Engine._nextDriverFunction = DriverFunction.Close;
				return null;
			} catch(Exception e) {
				Engine.LogError($"{request.RequestUri} - {e.Message}");
				Engine._nextDriverFunction = DriverFunction.Close;
				return null;
			}
		}

		/// <summary>
		/// Encodes as UTF-16 and compresses with GZip when no method is given. An empty string
		/// gives null.
		/// </summary>
		private static byte[] CompressString(string strString, string Method) {
			byte[] bytData = null;
			if (strString.Length != 0) {
				bytData = Encoding.Unicode.GetBytes(strString);
				if (String.IsNullOrEmpty(Method)) {
					return Compression.Compress(bytData, "GZip");
				} else {
					return Compression.Compress(bytData, Method);
				}
			}
			return null;
		}

		/// <summary>
		/// Two leading bytes 0 and 6 select "PKWare"; anything else is treated as GZip. The result
		/// is decoded as UTF-16 to match CompressString, and an empty array gives null.
		/// </summary>
		private static string UncompressString(byte[] bytString) {
			if (bytString.Length != 0) {
				if (bytString.Length > 1 && bytString[0] == 0 && bytString[1] == 6) {
					return Encoding.Unicode.GetString(Compression.Decompress(bytString, "PKWare"));
				} else {
					return Encoding.Unicode.GetString(Compression.Decompress(bytString, "GZip"));
				}
			}
			return null;
		}

		private static byte[] GetCompressedString(string data, string Method) {
			if (!String.IsNullOrEmpty(data)) {
				return CompressString(data, Method);
			}
			return null;
		}

		/// <summary>
		/// Lowercases and strips backslashes, slashes and colons; "C:\R\1.examdata" gives
		/// "Global\cr1.examdata". The Global prefix shares the mutex across sessions, and paths
		/// differing only in case or separators share one mutex.
		/// </summary>
		private static string GetMutexName(string path) {
			return "Global\\" + path.ToLowerInvariant().Replace(@"\", "").Replace("/", "").Replace(":", "");
		}

		/// <summary>
		/// Compresses with GZip, then encrypts with Blowfish and rs_priv; null or empty data gives
		/// null.
		/// </summary>
		private static byte[] GetSecureByteArray(string data) {
			if (!String.IsNullOrEmpty(data)) {
				return Encryption.Encrypt(GetCompressedString(data, null), "Blowfish", rs_priv);
			}
			return null;
		}

		/// <summary>
		/// Null or empty data writes nothing and leaves any existing file as it is. Otherwise the
		/// file is created or truncated under the path's named mutex, with an ACL that grants full
		/// control to the World SID. WaitOne has no timeout, so it waits for any other holder. The
		/// mutex is released in finally even if the write fails.
		/// </summary>
		internal static void SaveSecureStringFile(string data, string path) {
			byte[] bytes = GetSecureByteArray(data);
			if (bytes == null) {
				return;
			}
			using (Mutex mutex = new Mutex(false, GetMutexName(path))) {
				if (!mutex.WaitOne()) {
					throw new Exception("Mutex wasn't acquired!");
				}
				SecurityIdentifier securityIdentifier = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
				FileSecurity fileSecurity = new FileSecurity();
				fileSecurity.AddAccessRule(new FileSystemAccessRule(securityIdentifier, FileSystemRights.FullControl, AccessControlType.Allow));
				try {
					using (FileStream objFileStream = new FileStream(path, System.IO.FileMode.Create, FileSystemRights.Write, System.IO.FileShare.Read, 8, System.IO.FileOptions.RandomAccess, fileSecurity)) {
						objFileStream.Write(bytes, 0, bytes.Length);
					}
				} finally {
					mutex.ReleaseMutex();
				}
			}
		}

		internal static void SaveSecureResultXmlFile(XmlDocument objXml, string path) {
			SaveSecureStringFile(objXml.OuterXml, path);
		}

		/// <summary>
		/// Reverses GetSecureByteArray: decrypts with Blowfish, then decompresses. Null or empty
		/// input gives an empty string.
		/// </summary>
		private static string GetSecureResultFileByteArrayString(byte[] bytResult) {
			string strResult = String.Empty;
			if (bytResult != null && bytResult.Length != 0) {
				strResult = UncompressString(Encryption.Decrypt(bytResult, "Blowfish", rs_priv));
			}
			return strResult;
		}

		/// <summary>
		/// Reads under the same named mutex as SaveSecureStringFile, with ReadWrite sharing. A
		/// missing file gives an empty string rather than an error.
		/// </summary>
		internal static string GetSecureStringFile(string path) {
			byte[] bytResult = null;
			using (Mutex mutex = new Mutex(false, GetMutexName(path))) {
				if (!mutex.WaitOne()) {
					throw new Exception("Mutex wasn't acquired!");
				}
				try {
					if (local::File.Exists(path)) {
						using (FileStream objFileStream = new FileStream(path, System.IO.FileMode.Open, FileSystemRights.Read, System.IO.FileShare.ReadWrite, 8, System.IO.FileOptions.RandomAccess)) {
							int intLength = Convert.ToInt32(objFileStream.Length);
							objFileStream.Seek(0, SeekOrigin.Begin);
							bytResult = new byte[intLength];
							objFileStream.Read(bytResult, 0, intLength);
						}
					}
				} finally {
					mutex.ReleaseMutex();
				}
			}
			return GetSecureResultFileByteArrayString(bytResult);
		}

		/// <summary>
		/// Reads "&lt;id&gt;.examdata" from workingPath, decrypts it and converts the JSON into
		/// ExamStartData. A missing file gives null, and a file whose stored CandidateExamID
		/// differs from the requested id throws.
		/// </summary>
		internal static ExamStartData GetExamData(long candidateExamId) {
			string examDataPath = local::Path.Combine(workingPath, candidateExamId.ToString() + ".examdata");
			if (File.Exists(examDataPath)) {
				string startExamString = GetSecureStringFile(examDataPath);
				Object obj = JsonConvert.DeserializeObject(startExamString, new JsonSerializerSettings() {
					ReferenceLoopHandling = ReferenceLoopHandling.Ignore
				});
				ExamStartData startExamData = ((dynamic)obj).ToObject<ExamStartData>();
				if (startExamData.CandidateExamID != candidateExamId) {
					throw new Exception("Invalid data in exam restart data file.");
				}
				return startExamData;
			}
			return null;
		}

		/// <summary>
		/// The text is serialised by GetJsonExamStartData, then compressed and encrypted by
		/// SaveSecureStringFile into "&lt;id&gt;.examdata" under resultLocation.
		/// </summary>
		internal static void SaveExamData(ExamStartData startExamData) {
			SaveSecureStringFile(GetJsonExamStartData(startExamData), local::Path.Combine(resultLocation, startExamData.CandidateExamID.ToString() + ".examdata"));
		}

		/// <summary>
		/// Indented JSON with reference loops skipped; this is the text SaveExamData encrypts and
		/// GetExamData parses back.
		/// </summary>
		internal static string GetJsonExamStartData(ExamStartData examStartData) {
			return JsonConvert.SerializeObject(examStartData, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings() {
				ReferenceLoopHandling = ReferenceLoopHandling.Ignore
			});
		}

		/// <summary>
		/// Points a navigator at the current program, form and result ids. When errorOnIncomplete
		/// is true, an incomplete test throws "Pause" before anything is scored. Otherwise it
		/// scores, sums the time and rebuilds examResultData.Items.
		/// </summary>
		private static void ScoreExam(bool errorOnIncomplete) {
			IStorage storageObject = GetStorageObject();
			Navigator navigator = new Navigator();
			navigator.StorageObject = storageObject;
			navigator.ProgramID = programId;
			navigator.FormID = formId;
			navigator.ResultID = resultId;
			if (errorOnIncomplete && !navigator.IsComplete) {
				throw new Exception("Pause");
			}
			navigator.ScoreTestAndSetCompleteFlag(false);
			int examTime = 0;
			// Counts only Props children that have Time and whose Tut and Svy are absent or 0.
			// Each time is divided by 1000 on its own, so 1500 ms and 2700 ms give 1 + 2 = 3
			// seconds.
			foreach (XmlElement itemElement in navigator.ResultXml.DocumentElement.SelectNodes("Props/*[@Time and (not(@Tut) or @Tut=0) and (not(@Svy) or @Svy=0)]")) {
				examTime += Convert.ToInt32(VELTADORUtility.GetAttributeValue(itemElement, "Time", "0")) / 1000;
			}
			examResultData.TimeInvolved = examTime;
			examResultData.Items.Clear();
			// Stricter than the time filter: an item with any Tut or Svy attribute is left out,
			// even one equal to 0.
			XmlNodeList itemNodes = navigator.ResultXml.DocumentElement.SelectNodes("Props/Item[@OT=4 and not(@Tut) and not(@Svy)]");
			// One wrapper is reused for every node, holding the navigator only weakly. Each pass
			// sets ItemElement and ResultItemElement before reading them and clears ItemElement at
			// the end.
			VELTADOR.Item item = new VELTADOR.Item();
			item.XMLResult = navigator.ResultXml;
			item.WeakNavigator = new WeakReference(navigator);
			foreach (XmlElement itemNode in itemNodes) {
				bool isCompositeItem = true;
				item.ItemElement = VELTADORUtility.GetTestElement(itemNode, navigator.TestXml, true);
				item.ResultItemElement = itemNode;
				Item resultItem = new Item();
				resultItem.ItemID = item.ItemID;
				resultItem.ItemState = item.Answer;
				resultItem.MarkedForReview = item.IsMarked;
				// VisitTime is in milliseconds and is truncated to whole seconds.
				resultItem.TimeInvolved = item.VisitTime / 1000;
				resultItem.TotalTime = item.VisitTime / 1000;
				// Comments are joined with CRLF in row order; no data set or no rows gives an
				// empty string.
				System.Data.DataSet commentSet = storageObject.GetItemComments(resultId, item.ItemID);
				if (commentSet != null && commentSet.Tables[0].Rows.Count > 0)
                {
                    List<string> comments = commentSet.Tables[0].Rows.Cast<System.Data.DataRow>().Select(row => (string)row["Comment"]).ToList();
                    StringBuilder sbComments = new StringBuilder();
                    comments.ForEach(comment => {
                            if (sbComments.Length > 0)
                            {
                                sbComments.Append("\r\n");
                            }
                            sbComments.Append(comment);
                        }
                    );
                    resultItem.Comments = sbComments.ToString();
                }
                else
                {
                    resultItem.Comments = string.Empty;
                }

                resultItem.ScoringPoints = new List<ScoringPoint>();
                // RP holds comma-separated skill groups with blanks dropped; a missing attribute
                // gives no groups.
                string[] itemSkillGroups = VELTADORUtility.GetAttributeValue(item.ItemElement, "RP", "").Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                // A LiveApplication item with a non-empty answer parses it as a score and adds one
                // point per category, using the category value as the raw score. Having categories
                // clears isCompositeItem, so the RP-based points below are skipped. With no
                // categories it falls through to them.
                if (item.ItemType.Equals("LiveApplication", StringComparison.Ordinal) && !String.IsNullOrWhiteSpace(item.Answer)) {
                    LiveApplicationScore score = JsonConvert.DeserializeObject<LiveApplicationScore>(item.Answer);
                    if (score.Categories.Count > 0) {
                        isCompositeItem = false;
                        foreach (KeyValuePair<string, double> category in score.Categories) {
                            Regex regex = new Regex(@"[^\d]");
                            int skillGroupNum;
                            // Non-digits are stripped before parsing, so "Cat3" gives 3 and "a1b2"
                            // gives 12. No digits, or too many to fit an int, gives 1.
                            if (!Int32.TryParse(regex.Replace(category.Key, ""), out skillGroupNum)) {
                                skillGroupNum = 1;
                            }
                            resultItem.ScoringPoints.Add(new ScoringPoint {
                                CandidateResponse = item.Answer,
                                IsScored = item.IsComplete,
                                RawScore = (decimal)category.Value,
                                Weight = item.Weight,
                                SkillGroupNum = skillGroupNum
                            });
                        }
                    }
                }
				// Adds one point per RP group, each carrying the item's full score; with no groups
				// there is a single point in group 1.
				if(isCompositeItem) {
					if(itemSkillGroups.Length > 0) {
						foreach(string itemSkillGroup in itemSkillGroups) {
							Regex regex = new Regex(@"[^\d]");
							int skillGroupNum;
							if(!Int32.TryParse(regex.Replace(itemSkillGroup, ""), out skillGroupNum)) {
								skillGroupNum = 1;
							}
							resultItem.ScoringPoints.Add(new ScoringPoint {
								CandidateResponse = item.Answer,
								IsScored = item.IsComplete,
								RawScore = item.Score,
								Weight = item.Weight,
								SkillGroupNum = skillGroupNum
							});

						}
					} else {
						resultItem.ScoringPoints.Add(new ScoringPoint {
							CandidateResponse = item.Answer,
							IsScored = item.IsComplete,
							RawScore = item.Score,
							Weight = item.Weight,
							SkillGroupNum = 1
						});
					}
				}
				examResultData.Items.Add(resultItem);
				item.ItemElement = null;
			}
		}

		/// <summary>
		/// Truncates ExamDateTime to the whole second and adds the seed as milliseconds; an epoch
		/// ending in 123456 ms with seed 7 ends in 123007. A seed of 1000 or more carries into the
		/// seconds. The new value comes from an offset-zero DateTimeOffset, so its Kind is
		/// Unspecified.
		/// </summary>
		public static void FixDateTimeToSeed() {
            long epoch = ToUnixTimeMilliseconds(examResultData.ExamDateTime);
            epoch = (epoch / 1000) * 1000 + QARandomizationSeed;
            examResultData.ExamDateTime = FromUnixTimeMilliseconds(epoch).DateTime;
        }

        /// <summary>
        /// 62135596800000 ms is the span from 0001-01-01 to the Unix epoch, and 621355968000000000
        /// is the same span in ticks (1 ms = 10000 ticks). The range check keeps the result within
        /// DateTimeOffset's limits.
        /// </summary>
        public static DateTimeOffset FromUnixTimeMilliseconds(long milliseconds) {
            if (milliseconds < -62135596800000L || milliseconds > 253402300799999L) {
                throw new ArgumentOutOfRangeException("milliseconds", string.Format("Argument is out of the range of {0} to {1}.", -62135596800000L, 253402300799999L));
            }
            return new DateTimeOffset((milliseconds * 10000L) + 621355968000000000L, TimeSpan.Zero);
        }

        /// <summary>
        /// Ignores the DateTime Kind, so the ticks are read as if they were UTC, and integer
        /// division drops sub-millisecond ticks.
        /// </summary>
        public static long ToUnixTimeMilliseconds(DateTime date) {
            return (date.Ticks / 10000L) - 62135596800000L;
        }

		/// <summary>
		/// Copies ExamStartData into the static fields and a fresh examResultData, which
		/// GetStorageObject, ScoreExam and the result functions then read.
		/// </summary>
		internal static void SetupExam(ExamStartData startExamData) {
			// Setup the local variables and storage object based on the StartExamData
			resourceLocation = startExamData.ExamContentPath;
			if (!String.IsNullOrEmpty(startExamData.DataPath)) {
				pristineLocation = local::Path.Combine(startExamData.ExamContentPath, startExamData.DataPath);
			}
			// A non-numeric ExternalProgramID leaves programId at 211.
			if (!long.TryParse(startExamData.ExternalProgramID, out programId)) {
				programId = 211;
			}
			resultId = startExamData.CandidateExamID;
            QARandomizationSeed = startExamData.QARandomizationSeed;
			Logging.resultId = resultId;
			Logging.WebLogPath = startExamData.DiagnosticsEndpoint;
			sessionId = resultId.ToString();
			examLanguage = startExamData.Language;
			isEquated = !startExamData.IsBetaExam;
			containerPassword = startExamData.ContainerPassword;
            // ExamID "A.B.C" with form "F" gives startUrid "A.B/F". An ExamID without a dot makes
            // Substring throw, and setup stops with the earlier fields already changed.
            int iLastDot = startExamData.ExamID.LastIndexOf(".", StringComparison.Ordinal);
			startUrid = startExamData.ExamID.Substring(0, iLastDot) + "/" + startExamData.ExamFormName;
			externalCenterId = startExamData.CenterID.ToString();
			formName = startExamData.ExamFormName;
			if (startExamData.IsADAExam) {
				timeFactor = startExamData.ADAMultiplier;
			}
			formId = startExamData.ExamVersionID;
			// Replacing the instance clears any items and time left from a previous exam before
			// ScoreExam fills it.
			examResultData = new ExamResultData();
			Logging.LogWebStart(startExamData.CandidateID, startExamData.ExamID, formName, examLanguage);
			examResultData.CandidateExamID = resultId;
			examResultData.ExamDateTime = startExamData.ExamDateTime;
			examResultData.ExamVersionID = startExamData.ExamVersionID;
			examResultData.IsADA = startExamData.IsADAExam;
			examResultData.Items = new List<Item>();
			examResultData.NumTestStarts = startExamData.TimesStarted;
			isPingEnabled = startExamData.PingRequired;
			compassOptions = startExamData.CompassOptions;
			qaMode = startExamData.QAMode;
            // Reset on every call and set from QADevMode only in QA mode.
            qaDevMode = false;
            qaSequential = startExamData.QAIsSequential;
			// Bits are ORed into the existing flags and never cleared here, so a flag set for one
			// exam stays set for later ones in the process.
			testOverrides |= 0x20000L;
			if (startExamData.QAIsSequential) {
				testOverrides |= 0x8L;
			}
			if (startExamData.QAMode) {
				qaDevMode = startExamData.QADevMode;
				testOptions |= 0x42L;
				if (!startExamData.QALockdownEnabled) {
					testOptions |= (long)ModeOptions.ExamDebugging;
				}
				if (qaDevMode) {
					testOverrides |= 0x2000L;
					configuredTools |= 0x800000000L;
				}
			}
		}

		#endregion
		#endregion
	}
}
