// Stand-in for CefSharp.WinForms (ChromiumWebBrowser, CefSettings), which is not served here. The
// browser is a plain Windows Forms control: it loads an address by asking the scheme handler
// factory registered through Cef.Initialize, reads the handler's stream, shows the page's text and
// raises the load events. It keeps the objects bound for page script (such as "external") but runs
// no page script: scripts executed on it are only recorded.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Web;
using System.Windows.Forms;

namespace CefSharp.WinForms
{
    public class CefSettings : AbstractCefSettings
    {
        public bool MultiThreadedMessageLoop { get; set; } = true;
    }

    public interface IWinFormsWebBrowser : IWebBrowser
    {
        event EventHandler<TitleChangedEventArgs> TitleChanged;
        event EventHandler<AddressChangedEventArgs> AddressChanged;
    }

    public class ChromiumWebBrowser : Control, IWinFormsWebBrowser, IStandInBrowser, IBrowser, IBrowserHost, IFrame
    {
        private readonly object loadLock = new object();
        private readonly Dictionary<string, object> boundObjects = new Dictionary<string, object>();
        private readonly List<string> executedScripts = new List<string>();
        private readonly Stack<string> history = new Stack<string>();
        private Task lastLoad = Task.FromResult(0);
        private string initialAddress;
        private string pageText = string.Empty;

        public ChromiumWebBrowser(string address)
        {
            initialAddress = address;
            BackColor = Color.White;
            SetStyle(ControlStyles.ResizeRedraw, true);
        }

        public BrowserSettings BrowserSettings { get; set; }
        public bool IsBrowserInitialized { get; private set; }
        public string Address { get; private set; }
        /// <summary>The text of the last page loaded (what a page source would give).</summary>
        public string Source { get; private set; } = string.Empty;
        public double ZoomLevel { get; set; }

        public IContextMenuHandler MenuHandler { get; set; }
        public IRequestHandler RequestHandler { get; set; }
        public IJsDialogHandler JsDialogHandler { get; set; }
        public IDownloadHandler DownloadHandler { get; set; }
        public IKeyboardHandler KeyboardHandler { get; set; }
        public IFocusHandler FocusHandler { get; set; }
        public ILifeSpanHandler LifeSpanHandler { get; set; }
        public IRenderProcessMessageHandler RenderProcessMessageHandler { get; set; }
        public IDisplayHandler DisplayHandler { get; set; }
        public IDragHandler DragHandler { get; set; }

        public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
        public event EventHandler<ConsoleMessageEventArgs> ConsoleMessage;
        public event EventHandler<StatusMessageEventArgs> StatusMessage;
        public event EventHandler<LoadErrorEventArgs> LoadError;
        public event EventHandler<TitleChangedEventArgs> TitleChanged;
        public event EventHandler<AddressChangedEventArgs> AddressChanged;
        public event EventHandler IsBrowserInitializedChanged;

        /// <summary>The scripts that were executed or evaluated on the page, in order.</summary>
        public IList<string> ExecutedScripts
        {
            get { lock (executedScripts) return executedScripts.ToArray(); }
        }

        /// <summary>
        /// The page's own script, where a test plays the page: it answers each script evaluated on
        /// the page (null: none runs and the evaluation fails).
        /// </summary>
        public Func<string, object> PageScript { get; set; }

        /// <summary>The object bound under the given name for page script, or null.</summary>
        public object GetBoundObject(string name)
        {
            object bound;
            return boundObjects.TryGetValue(name, out bound) ? bound : null;
        }

        public void RegisterJsObject(string name, object objectToBind, BindingOptions options = null)
        {
            // Only stored for GetBoundObject, and options are ignored. Unlike CefSharp, no page
            // script can reach the object.
            boundObjects[name] = objectToBind;
        }

        public IBrowser GetBrowser()
        {
            return this;
        }

        public void Load(string url)
        {
            Load(url, "GET", null, null);
        }

        /// <summary>
        /// Loads run one after another on a worker thread, as Chromium's own threads would; the
        /// returned task ends when the load's events have been raised.
        /// </summary>
        public Task Load(string url, string method, byte[] postData, string contentType)
        {
            lock (loadLock)
            {
                // Each load waits for the previous one, and its events are raised on a pool
                // thread, not the UI thread.
                lastLoad = lastLoad.ContinueWith(previous => Navigate(url, method, postData, contentType), TaskScheduler.Default);
                return lastLoad;
            }
        }

        void IStandInBrowser.Load(string url, string method, byte[] postData, string contentType)
        {
            Load(url, method, postData, contentType);
        }

        public void Back()
        {
            if (history.Count > 1)
            {
                history.Pop();
                // The current page is dropped and the previous one is loaded again. Navigate then
                // pushes it back.
                Load(history.Pop());
            }
        }

        IFrame IStandInBrowser.FocusedFrame { get { return this; } }
        IFrame IBrowser.MainFrame { get { return this; } }
        IBrowserHost IBrowser.GetHost() { return this; }
        /// <summary>
        /// Null in this stub, where CefSharp gives the browser's request context.
        /// </summary>
        IRequestContext IBrowserHost.RequestContext { get { return null; } }
        string IFrame.Url { get { return Address; } }

        void IFrame.ExecuteJavaScriptAsync(string code)
        {
            // The code is only recorded, never run.
            lock (executedScripts)
                executedScripts.Add(code);
        }

        Task<JavascriptResponse> IFrame.EvaluateScriptAsync(string script)
        {
            lock (executedScripts)
                executedScripts.Add(script);
            Func<string, object> pageScript = PageScript;
            if (pageScript != null)
                return Task.FromResult(new JavascriptResponse { Success = true, Result = pageScript(script) });
            return Task.FromResult(new JavascriptResponse { Success = false, Message = "The stand-in browser runs no script." });
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            // Chromium creates its browser after the control's window; the first load follows.
            BeginInvoke((Action)(() =>
            {
                if (IsBrowserInitialized)
                    return;
                IsBrowserInitialized = true;
                IsBrowserInitializedChanged?.Invoke(this, EventArgs.Empty);
                if (!string.IsNullOrEmpty(initialAddress))
                    Load(initialAddress);
            }));
        }

        /// <summary>
        /// Draws the page's plain text instead of rendering HTML.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, pageText, Font, ClientRectangle, ForeColor,
                TextFormatFlags.WordBreak | TextFormatFlags.Left | TextFormatFlags.Top);
        }

        private void Navigate(string url, string method, byte[] postData, string contentType)
        {
            LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(false, history.Count > 0, true));
            Address = url;
            AddressChanged?.Invoke(this, new AddressChangedEventArgs(url));
            string text = string.Empty;
            try
            {
                // "about:blank" loads an empty page without error and is not added to history.
                if (!url.Equals("about:blank", StringComparison.OrdinalIgnoreCase))
                {
                    Uri uri = new Uri(url);
                    // Only registered custom schemes are served. An http or https address raises
                    // LoadError here instead of being fetched as Chromium would.
                    CefCustomScheme scheme = Cef.FindScheme(uri);
                    ResourceHandler handler = null;
                    if (scheme != null && scheme.SchemeHandlerFactory != null)
                        handler = scheme.SchemeHandlerFactory.Create(this, this, scheme.SchemeName,
                            new Request(url, method, postData, contentType)) as ResourceHandler;
                    // A handler that is not a ResourceHandler, or that has no stream, counts as a
                    // failed load. The url is still pushed onto history.
                    if (handler == null || handler.Stream == null)
                    {
                        LoadError?.Invoke(this, new LoadErrorEventArgs(CefErrorCode.Failed, "No resource for " + url, url));
                    }
                    else
                    {
                        using (handler)
                        using (StreamReader reader = new StreamReader(handler.Stream, Encoding.UTF8, true))
                            text = reader.ReadToEnd();
                    }
                    history.Push(url);
                }
            }
            catch (Exception ex)
            {
                LoadError?.Invoke(this, new LoadErrorEventArgs(CefErrorCode.Failed, ex.Message, url));
            }
            Source = text;
            Match title = Regex.Match(text, "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            TitleChanged?.Invoke(this, new TitleChangedEventArgs(title.Success ? HttpUtility.HtmlDecode(title.Groups[1].Value.Trim()) : url));
            pageText = PlainText(text);
            if (IsHandleCreated && !IsDisposed)
                BeginInvoke((Action)Invalidate);
            LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(false, history.Count > 1, false));
        }

        private static string PlainText(string html)
        {
            string text = Regex.Replace(html, "<(script|style)[^>]*>.*?</\\1>", " ", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            text = Regex.Replace(text, "<[^>]*>", " ");
            text = Regex.Replace(text, "[ \\t]+", " ");
            text = Regex.Replace(text, "(\\s*\\n\\s*)+", "\n");
            return HttpUtility.HtmlDecode(text).Trim();
        }

        private class Request : IRequest
        {
            public Request(string url, string method, byte[] postData, string contentType)
            {
                Url = url;
                Method = method;
                // The headers are fixed in this stub, apart from Content-Type.
                Headers = new NameValueCollection
                {
                    { "User-Agent", "Mozilla/5.0 (Windows NT 10.0) Chrome/stand-in" },
                    { "Accept-Language", "en-US,en;q=0.9" }
                };
                if (contentType != null)
                    Headers.Add("Content-Type", contentType);
                if (postData != null)
                    PostData = new PostData(postData);
            }

            public string Url { get; private set; }
            public string Method { get; private set; }
            public NameValueCollection Headers { get; private set; }
            public IPostData PostData { get; private set; }
        }

        private class PostData : IPostData, IPostDataElement
        {
            public PostData(byte[] bytes)
            {
                Bytes = bytes;
                Elements = new List<IPostDataElement> { this };
            }

            public IList<IPostDataElement> Elements { get; private set; }
            public PostDataElementType Type { get { return PostDataElementType.Bytes; } }
            public byte[] Bytes { get; private set; }

            public void Dispose()
            {
            }
        }
    }
}
