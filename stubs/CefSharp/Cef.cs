// Stand-in for CefSharp (CefSharp.Common), the .NET wrapper of the Chromium Embedded Framework,
// which is not served here. It holds the settings, the custom-scheme registry, the request and
// resource-handler types and the handler interfaces that parts 014 and 015 use; no Chromium runs.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace CefSharp
{
    public enum LogSeverity { Default, Verbose, Info, Warning, Error, Disable }

    public enum CefState { Default, Enabled, Disabled }

    public enum PostDataElementType { Empty, Bytes, File }

    public enum CefErrorCode { None = 0, Failed = -2, Aborted = -3, InvalidUrl = -300 }

    public static class CefSharpSettings
    {
        public static bool WcfEnabled;
        public static bool SubprocessExitIfParentProcessClosed;
        public static bool ShutdownOnExit = true;
        public static bool LegacyJavascriptBindingEnabled;
    }

    public class CefCustomScheme
    {
        public string SchemeName { get; set; }
        public string DomainName { get; set; }
        public bool IsStandard { get; set; }
        public ISchemeHandlerFactory SchemeHandlerFactory { get; set; }
    }

    public abstract class AbstractCefSettings
    {
        private readonly List<CefCustomScheme> schemes = new List<CefCustomScheme>();

        public int RemoteDebuggingPort { get; set; }
        public int UncaughtExceptionStackSize { get; set; }
        public bool WindowlessRenderingEnabled { get; protected set; }
        public Dictionary<string, string> CefCommandLineArgs { get; } = new Dictionary<string, string>();
        public string Locale { get; set; }
        public string LogFile { get; set; }
        public LogSeverity LogSeverity { get; set; }
        public string ResourcesDirPath { get; set; }
        public string LocalesDirPath { get; set; }
        public string CachePath { get; set; }
        public string BrowserSubprocessPath { get; set; }
        public IEnumerable<CefCustomScheme> CefCustomSchemes { get { return schemes; } }

        public void RegisterScheme(CefCustomScheme scheme)
        {
            schemes.Add(scheme);
        }
    }

    public interface IBrowserProcessHandler : IDisposable { }

    /// <summary>
    /// The global entry point: keeps the registered schemes so that browsers can ask their
    /// factories for pages.
    /// </summary>
    public static class Cef
    {
        private static AbstractCefSettings settings;

        /// <summary>
        /// Fixed text in this stub, where CefSharp reports the real Chromium version.
        /// </summary>
        public static string ChromiumVersion { get { return "stand-in"; } }
        public static string CefVersion { get { return "stand-in"; } }
        public static string CefSharpVersion { get { return typeof(Cef).Assembly.GetName().Version.ToString(); } }
        public static bool IsInitialized { get { return settings != null; } }

        /// <summary>
        /// Only keeps the settings. No Chromium process starts, and performDependencyCheck and
        /// browserProcessHandler are ignored. A second call gives false.
        /// </summary>
        public static bool Initialize(AbstractCefSettings cefSettings, bool performDependencyCheck, IBrowserProcessHandler browserProcessHandler)
        {
            if (settings != null)
                return false;
            settings = cefSettings;
            return true;
        }

        /// <summary>
        /// Only forgets the settings, so this stub can be initialized again afterwards. CefSharp
        /// allows Initialize only once per process.
        /// </summary>
        public static void Shutdown()
        {
            settings = null;
        }

        /// <summary>
        /// Does nothing here, where CefSharp runs one pass of the CEF message loop.
        /// </summary>
        public static void DoMessageLoopWork()
        {
        }

        /// <summary>
        /// Finds the factory registered for the url's scheme and domain (a scheme registered
        /// without a domain serves every domain).
        /// </summary>
        internal static CefCustomScheme FindScheme(Uri url)
        {
            if (settings == null)
                return null;
            // Returns the first registered match, so when two schemes cover the same url, the one
            // registered earlier serves it.
            return settings.CefCustomSchemes.FirstOrDefault(s =>
                string.Equals(s.SchemeName, url.Scheme, StringComparison.OrdinalIgnoreCase) &&
                (string.IsNullOrEmpty(s.DomainName) || string.Equals(s.DomainName, url.Host, StringComparison.OrdinalIgnoreCase)));
        }
    }

    public interface IRequestContext { }

    public interface IBrowserHost
    {
        IRequestContext RequestContext { get; }
    }

    public interface IBrowser
    {
        IBrowserHost GetHost();
        IFrame MainFrame { get; }
    }

    public class JavascriptResponse
    {
        public bool Success { get; set; }
        public string Message { get; set; }
        public object Result { get; set; }
    }

    public interface IFrame
    {
        string Url { get; }
        void ExecuteJavaScriptAsync(string code);
        Task<JavascriptResponse> EvaluateScriptAsync(string script);
    }

    public interface IPostDataElement
    {
        PostDataElementType Type { get; }
        byte[] Bytes { get; }
    }

    public interface IPostData : IDisposable
    {
        IList<IPostDataElement> Elements { get; }
    }

    public interface IRequest
    {
        string Url { get; }
        string Method { get; }
        NameValueCollection Headers { get; }
        IPostData PostData { get; }
    }

    public interface IResourceHandler : IDisposable { }

    public interface ISchemeHandlerFactory
    {
        IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request);
    }

    /// <summary>
    /// A handler that answers with a stream and its mime type.
    /// </summary>
    public class ResourceHandler : IResourceHandler
    {
        private static readonly Dictionary<string, string> mimeTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { ".htm", "text/html" }, { ".html", "text/html" }, { ".js", "text/javascript" }, { ".css", "text/css" },
            { ".json", "application/json" }, { ".xml", "text/xml" }, { ".txt", "text/plain" }, { ".png", "image/png" },
            { ".gif", "image/gif" }, { ".jpg", "image/jpeg" }, { ".jpeg", "image/jpeg" }, { ".svg", "image/svg+xml" },
            { ".ico", "image/x-icon" }, { ".woff", "font/woff" }, { ".mp3", "audio/mpeg" }, { ".mp4", "video/mp4" }
        };

        public Stream Stream { get; set; }
        public string MimeType { get; set; }
        public int StatusCode { get; set; } = 200;

        public ResourceHandler(string mimeType, Stream stream)
        {
            MimeType = mimeType;
            Stream = stream;
        }

        public static ResourceHandler FromString(string text, Encoding encoding = null, bool includePreamble = true, string mimeType = "text/html")
        {
            encoding = encoding ?? Encoding.UTF8;
            byte[] body = encoding.GetBytes(text ?? string.Empty);
            if (includePreamble)
                body = encoding.GetPreamble().Concat(body).ToArray();
            return new ResourceHandler(mimeType, new MemoryStream(body));
        }

        public static ResourceHandler FromByteArray(byte[] data, string mimeType = "text/html")
        {
            return new ResourceHandler(mimeType, new MemoryStream(data ?? new byte[0]));
        }

        /// <summary>
        /// Knows only the sixteen extensions listed, while CefSharp maps many more. Any other
        /// extension gives application/octet-stream here.
        /// </summary>
        public static string GetMimeType(string extension)
        {
            string mime;
            if (extension == null)
                return "application/octet-stream";
            if (!extension.StartsWith("."))
                extension = "." + extension;
            return mimeTypes.TryGetValue(extension, out mime) ? mime : "application/octet-stream";
        }

        public void Dispose()
        {
            if (Stream != null)
                Stream.Dispose();
        }
    }

    public static class PostDataExtensions
    {
        /// <summary>The charset named in the request's Content-Type header, or null.</summary>
        public static string GetCharSet(this IRequest request)
        {
            string contentType = request.Headers["Content-Type"];
            if (string.IsNullOrEmpty(contentType))
                return null;
            foreach (string part in contentType.Split(';'))
            {
                string p = part.Trim();
                if (p.StartsWith("charset=", StringComparison.OrdinalIgnoreCase))
                    return p.Substring(8).Trim('"');
            }
            return null;
        }

        public static string GetBody(this IPostDataElement element, string charSet = null)
        {
            Encoding encoding = string.IsNullOrEmpty(charSet) ? Encoding.UTF8 : Encoding.GetEncoding(charSet);
            return element.Bytes == null ? string.Empty : encoding.GetString(element.Bytes);
        }
    }

    public class BrowserSettings
    {
        public string DefaultEncoding { get; set; }
        public CefState TextAreaResize { get; set; }
        public CefState JavascriptCloseWindows { get; set; }
        public CefState Javascript { get; set; }
        public CefState JavascriptDomPaste { get; set; }
        public CefState JavascriptAccessClipboard { get; set; }
    }

    public class BindingOptions
    {
        public bool CamelCaseJavascriptNames { get; set; } = true;
    }

    // Handler interfaces: the stand-in calls none of their members, so they carry none.
    public interface IContextMenuHandler { }
    public interface IRequestHandler { }
    public interface IJsDialogHandler { }
    public interface IDownloadHandler { }
    public interface IKeyboardHandler { }
    public interface IFocusHandler { }
    public interface ILifeSpanHandler { }
    public interface IRenderProcessMessageHandler { }
    public interface IDisplayHandler { }
    public interface IDragHandler { }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        public bool IsLoading { get; private set; }
        public bool CanGoBack { get; private set; }
        public bool CanGoForward { get; private set; }

        public LoadingStateChangedEventArgs(bool canGoForward, bool canGoBack, bool isLoading)
        {
            CanGoForward = canGoForward;
            CanGoBack = canGoBack;
            IsLoading = isLoading;
        }
    }

    public class ConsoleMessageEventArgs : EventArgs
    {
        public string Message { get; private set; }
        public string Source { get; private set; }
        public int Line { get; private set; }

        public ConsoleMessageEventArgs(string message, string source, int line)
        {
            Message = message;
            Source = source;
            Line = line;
        }
    }

    public class StatusMessageEventArgs : EventArgs
    {
        public string Value { get; private set; }

        public StatusMessageEventArgs(string value)
        {
            Value = value;
        }
    }

    public class TitleChangedEventArgs : EventArgs
    {
        public string Title { get; private set; }

        public TitleChangedEventArgs(string title)
        {
            Title = title;
        }
    }

    public class AddressChangedEventArgs : EventArgs
    {
        public string Address { get; private set; }

        public AddressChangedEventArgs(string address)
        {
            Address = address;
        }
    }

    public class LoadErrorEventArgs : EventArgs
    {
        public CefErrorCode ErrorCode { get; private set; }
        public string ErrorText { get; private set; }
        public string FailedUrl { get; private set; }

        public LoadErrorEventArgs(CefErrorCode errorCode, string errorText, string failedUrl)
        {
            ErrorCode = errorCode;
            ErrorText = errorText;
            FailedUrl = failedUrl;
        }
    }

    public interface IWebBrowser : IDisposable
    {
        bool IsBrowserInitialized { get; }
        IContextMenuHandler MenuHandler { get; set; }
        IRequestHandler RequestHandler { get; set; }
        IJsDialogHandler JsDialogHandler { get; set; }
        IDownloadHandler DownloadHandler { get; set; }
        IKeyboardHandler KeyboardHandler { get; set; }
        IFocusHandler FocusHandler { get; set; }
        ILifeSpanHandler LifeSpanHandler { get; set; }
        IRenderProcessMessageHandler RenderProcessMessageHandler { get; set; }
        IDisplayHandler DisplayHandler { get; set; }
        IDragHandler DragHandler { get; set; }

        event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
        event EventHandler<ConsoleMessageEventArgs> ConsoleMessage;
        event EventHandler<StatusMessageEventArgs> StatusMessage;
        event EventHandler<LoadErrorEventArgs> LoadError;

        void Load(string url);
        void RegisterJsObject(string name, object objectToBind, BindingOptions options = null);
        IBrowser GetBrowser();
        bool Focus();
    }

    /// <summary>
    /// The browser calls that CefSharp offers as extension methods, passed on to the stand-in
    /// browser's own members.
    /// </summary>
    public static class WebBrowserExtensions
    {
        /// <summary>
        /// Any browser other than the stub's own control throws NotSupportedException.
        /// </summary>
        private static IStandInBrowser StandIn(IWebBrowser browser)
        {
            IStandInBrowser standIn = browser as IStandInBrowser;
            if (standIn == null)
                throw new NotSupportedException("Only the stand-in browser is supported.");
            return standIn;
        }

        public static void ExecuteScriptAsync(this IWebBrowser browser, string script)
        {
            StandIn(browser).FocusedFrame.ExecuteJavaScriptAsync(script);
        }

        public static Task<JavascriptResponse> EvaluateScriptAsync(this IWebBrowser browser, string script)
        {
            return StandIn(browser).FocusedFrame.EvaluateScriptAsync(script);
        }

        public static IFrame GetFocusedFrame(this IWebBrowser browser)
        {
            return StandIn(browser).FocusedFrame;
        }

        public static void Back(this IWebBrowser browser)
        {
            StandIn(browser).Back();
        }

        /// <summary>
        /// Does nothing in this stub, where CefSharp navigates forward in history.
        /// </summary>
        public static void Forward(this IWebBrowser browser)
        {
        }

        /// <summary>
        /// Gives the text that the last load read from its handler, not a document built by running
        /// the page.
        /// </summary>
        public static Task<string> GetSourceAsync(this IWebBrowser browser)
        {
            return Task.FromResult(StandIn(browser).Source);
        }

        public static Task<double> GetZoomLevelAsync(this IWebBrowser browser)
        {
            return Task.FromResult(StandIn(browser).ZoomLevel);
        }

        public static void SetZoomLevel(this IWebBrowser browser, double zoomLevel)
        {
            StandIn(browser).ZoomLevel = zoomLevel;
        }

        /// <summary>Loads the url with a POST of the given body, as a form submit would.</summary>
        public static void LoadUrlWithPostData(this IWebBrowser browser, string url, byte[] postData, string contentType = null)
        {
            StandIn(browser).Load(url, "POST", postData, contentType ?? "application/x-www-form-urlencoded");
        }
    }

    /// <summary>What the extension methods need of the stand-in browser.</summary>
    internal interface IStandInBrowser
    {
        IFrame FocusedFrame { get; }
        string Source { get; }
        double ZoomLevel { get; set; }
        void Back();
        void Load(string url, string method, byte[] postData, string contentType);
    }
}
