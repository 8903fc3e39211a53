using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using CefSharp.WinForms;
using Newtonsoft.Json.Linq;
using OBVOTIX.ConsoleStandIn;
using OBVOTIX.ITS;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>
    /// One run of OBVOTIX.Driver's Main, on its own STA thread, against the console stand-in with
    /// the sample exam (its exam.json changed as a test asks), held while its exam window is open.
    /// </summary>
    internal sealed class ExamWindow : IDisposable
    {
        private readonly Thread consoleThread;
        private readonly ManualResetEvent ended = new ManualResetEvent(false);

        /// <summary>
        /// The driver's runs, one after another on one STA thread that lives as long as the tests:
        /// Windows Forms here posts every synchronization-context callback (BackgroundWorker's
        /// completion, awaits) to the first thread that used it, so that thread must stay. It is
        /// started when this assembly loads, before any test touches Windows Forms.
        /// </summary>
        private static BlockingCollection<Action> DriverRuns;

        [ModuleInitializer]
        internal static void StartDriverThread()
        {
            DriverRuns = new BlockingCollection<Action>();
            ManualResetEvent started = new ManualResetEvent(false);
            Thread thread = new Thread(() =>
            {
                SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
                started.Set();
                foreach (Action run in DriverRuns.GetConsumingEnumerable())
                    run();
            }) { IsBackground = true };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            started.WaitOne();
        }

        public ConsoleServer Console { get; }
        public StringWriter ConsoleOutput { get; } = new StringWriter();
        public string ExamFolder { get; }
        public long CandidateExamID { get; }
        public BrowserForm Form { get; private set; }

        public ExamWindow(Action<JObject> changeExam = null, long candidateExamId = 0)
        {
            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            CandidateExamID = candidateExamId != 0 ? candidateExamId : DateTime.UtcNow.Ticks % 1000000000000;
            ExamFolder = Path.Combine(baseDirectory, "runs", CandidateExamID.ToString());
            foreach (string file in Directory.GetFiles(Path.Combine(baseDirectory, "Exam"), "*", SearchOption.AllDirectories))
            {
                string copy = Path.Combine(ExamFolder, file.Substring(Path.Combine(baseDirectory, "Exam").Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(file, copy, true);
            }
            JObject exam = JObject.Parse(File.ReadAllText(Path.Combine(ExamFolder, "exam.json")));
            changeExam?.Invoke(exam);
            File.WriteAllText(Path.Combine(ExamFolder, "exam.json"), exam.ToString());

            // Each exam starts in a fresh process in use; SetupExam only ever adds to these flags,
            // and CloseBrowser's shutdown flag stays set.
            Engine.testOptions = 0;
            Engine.testOverrides = 0;
            Engine.shuttingDown = false;
            Console = new ConsoleServer(FreePort(), ExamFolder, Path.Combine(ExamFolder, "received"), CandidateExamID, TextWriter.Synchronized(ConsoleOutput));
            consoleThread = new Thread(Console.Run) { IsBackground = true };
            consoleThread.Start();
            string[] args = { Console.Url };
            DriverRuns.Add(() =>
            {
                try
                {
                    Program.Main(args);
                }
                finally
                {
                    ended.Set();
                }
            });

            WaitForWindow(null);
        }

        /// <summary>Waits for the driver's exam window (another than the one given) to show its first page.</summary>
        public void WaitForWindow(BrowserForm previous)
        {
            Form = WaitFor(() => Engine.browserForm is BrowserForm form && form != previous ? form : null, 60);
            sessionData = null;
            WaitFor(() => Form.IsHandleCreated && Browser.IsBrowserInitialized && !string.IsNullOrEmpty(Browser.Address) && Browser.Address != "about:blank", 60);
            Thread.Sleep(500);
        }

        public ChromiumWebBrowser Browser => (ChromiumWebBrowser)Form.Browser;

        /// <summary>The object the page's script reaches as window.external.</summary>
        public ExternalObject External => (ExternalObject)Browser.GetBoundObject("external");

        public T OnWindow<T>(Func<T> read) => (T)Form.Invoke(read);

        public void OnWindow(Action action) => Form.Invoke(action);

        /// <summary>
        /// What the page's script sends to the program's pages: a request for http://itslocal/ +
        /// pathAndQuery (with the page's session data for {data}), form fields posted when given.
        /// Returns the page that comes back.
        /// </summary>
        public string Request(string pathAndQuery, string fields = null)
        {
            string data = WaitFor(() => SessionData(Browser.Source), 30);
            string url = "http://itslocal/" + pathAndQuery.Replace("{data}", Uri.EscapeDataString(data));
            Browser.Load(url, fields == null ? "GET" : "POST", fields == null ? null : Encoding.UTF8.GetBytes(fields), "application/x-www-form-urlencoded").Wait();
            return Browser.Source;
        }

        private string sessionData;

        /// <summary>The session data the pages carry for the next request (the start page's first).</summary>
        private string SessionData(string page)
        {
            Match match = Regex.Match(page, "vQueryStringData = (?:decodeURIComponent\\(')?\"?([^'\"]+)");
            if (match.Success)
                sessionData = Uri.UnescapeDataString(match.Groups[1].Value);
            return sessionData;
        }

        /// <summary>Presses keys (X keysym names, e.g. "Control_L", "F1") in the exam window, as the user would.</summary>
        public void Press(params string[] keysyms)
        {
            XInput.Activate(OnWindow(() => Form.Handle));
            IntPtr target = OnWindow(() =>
            {
                Browser.Focus();
                return Browser.Handle;
            });
            XInput.Press(target, keysyms);
            Settle();
        }

        /// <summary>
        /// Lets the window finish what the page's call queued (the window pumps its messages while
        /// it lays itself out, so a read right after the call could come between).
        /// </summary>
        public void Settle()
        {
            Thread.Sleep(500);
            if (Form.IsHandleCreated && !Form.IsDisposed)
                OnWindow(() => Application.DoEvents());
        }

        /// <summary>Waits for the program's dialog with that caption to come up.</summary>
        public Form Dialog(string caption) =>
            WaitFor(() => Application.OpenForms.Cast<Form>().ToArray().FirstOrDefault(f => f.Text == caption && f.Visible), 30);

        /// <summary>
        /// Presses the keys in a dialog of the program, as the user would; again while the dialog stays
        /// up, as keys that come before the dialog has taken the focus go to the window under it.
        /// </summary>
        public void Answer(Form dialog, params string[] keysyms)
        {
            IntPtr handle = (IntPtr)dialog.Invoke((Func<IntPtr>)(() => dialog.Handle));
            for (int press = 0; press < 3 && !dialog.IsDisposed && dialog.Visible; press++)
            {
                XInput.Activate(handle);
                XInput.Press(handle, keysyms);
                for (int wait = 0; wait < 30 && !dialog.IsDisposed && dialog.Visible; wait++)
                    Thread.Sleep(100);
            }
            Thread.Sleep(500);
        }

        /// <summary>Whether the driver has left the exam window (and gone on with the console's jobs).</summary>
        public bool WindowClosed => Form.IsDisposed || !Form.Visible;

        /// <summary>Waits until the driver's run ends (the console said Close).</summary>
        public bool WaitForEnd(int seconds) => ended.WaitOne(seconds * 1000);

        public static T WaitFor<T>(Func<T> probe, int seconds)
        {
            DateTime end = DateTime.UtcNow.AddSeconds(seconds);
            while (true)
            {
                T value = default(T);
                try
                {
                    value = probe();
                }
                catch (Exception)
                {
                }
                if (!Equals(value, default(T)))
                    return value;
                if (DateTime.UtcNow > end)
                    throw new TimeoutException("Gave up waiting after " + seconds + " s.");
                Thread.Sleep(100);
            }
        }

        private static int FreePort()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>Closes the exam window as the page's CloseBrowser does and lets the run end.</summary>
        public void Dispose()
        {
            if (!ended.WaitOne(0))
            {
                try
                {
                    if (!Form.IsDisposed)
                        External.CloseBrowser();
                }
                catch (Exception)
                {
                }
                WaitForEnd(60);
            }
            Console.Dispose();
        }
    }
}

namespace System.Runtime.CompilerServices
{
    /// <summary>Marks a method the runtime calls when the assembly loads (C# 9 module initializers).</summary>
    [AttributeUsage(AttributeTargets.Method, Inherited = false)]
    internal sealed class ModuleInitializerAttribute : Attribute
    {
    }
}
