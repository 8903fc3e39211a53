/*
 * Tests how Logging's static members write result files and post lines to a diagnostics endpoint.
 * Each test starts with an emptied logging folder and an HttpListener on a free loopback port,
 * which is set as WebLogPath. A background loop parses every posted body as JSON into a queue.
 * Tests set resultId, log, and call DisposeLogs before reading the files named after the id.
 * Dispose resets resultId and closes the listener.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using Newtonsoft.Json.Linq;
using Xunit;

namespace OBVOTIX.Tests
{
    public class LoggingTests : IDisposable
    {
        readonly HttpListener listener = new HttpListener();
        readonly ConcurrentQueue<JObject> posted = new ConcurrentQueue<JObject>();

        // A fresh working folder and a DiagnosticsEndpoint on this machine that keeps what is posted to it.
        public LoggingTests()
        {
            if (Directory.Exists(Logging.loggingPath)) Directory.Delete(Logging.loggingPath, true);
            Directory.CreateDirectory(Logging.loggingPath);
            // Port 0 lets the system choose a free port, and the probe is stopped so the
            // HttpListener can bind that number.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/diagnostics/");
            listener.Start();
            Logging.WebLogPath = "http://127.0.0.1:" + port + "/diagnostics/";
            Task.Run(() =>
            {
                while (listener.IsListening)
                {
                    var context = listener.GetContext();
                    using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                        posted.Enqueue(JObject.Parse(reader.ReadToEnd()));
                    // Each post gets a small JSON body back, so the sender receives a complete
                    // response.
                    context.Response.Close(Encoding.UTF8.GetBytes("{}"), false);
                }
            });
        }

        public void Dispose()
        {
            // resultId is static, so resetting it keeps the next test from inheriting an id.
            Logging.resultId = 0;
            listener.Close();
        }

        static string Read(string name)
        {
            return File.ReadAllText(Path.Combine(Logging.loggingPath, name));
        }

        [Fact]
        public void LinesGoToTheResultsLogsAndToTheDiagnosticsEndpoint()
        {
            Logging.resultId = 42;
            Logging.LogDriver("driver line");
            Logging.LogActivity("activity line");
            Logging.LogError("error line");
            Logging.DisposeLogs();

            Assert.Contains(" - driver line", Read("42.driverlog"));
            Assert.Contains(" - Error - error line", Read("42.driverlog"));
            Assert.Contains(" - activity line", Read("42.activitylog"));
            var error = new XmlDocument();
            error.LoadXml(Read("42.lasterror"));
            Assert.Equal("9000", error.DocumentElement.GetAttribute("code"));
            Assert.Equal("error line", error.DocumentElement.GetAttribute("msg"));
            // The test expects all three posts, in call order, once DisposeLogs returns; the error
            // line carries the same "Error - " prefix as in the driver log.
            Assert.Equal(new[] { "driver line", "activity line", "Error - error line" }, posted.Select(p => (string)p["data"]));
            Assert.All(posted, p => Assert.Equal(42L, (long)p["examSessionId"]));
        }

        [Fact]
        public void CodedErrorIsSplitIntoTheLastErrorFilesAttributes()
        {
            Logging.resultId = 43;
            // The fields are parsed into attributes. "location*" becomes the location attribute,
            // and the msg value is split at its newline: "bad value" becomes msg and "at f()"
            // becomes url, replacing "undefined".
            Logging.LogError("code: \"12\", items: \"I1\", location*: \"page\", line: \"3\", url: \"undefined\", msg: \"bad value\nat f()\"");
            Logging.DisposeLogs();

            var error = new XmlDocument();
            error.LoadXml(Read("43.lasterror"));
            var e = error.DocumentElement;
            Assert.Equal(new[] { "12", "I1", "page", "3", "bad value", "at f()" },
                new[] { "code", "items", "location", "line", "msg", "url" }.Select(a => e.GetAttribute(a)));

            // The last field has no '", ' after it.
            Logging.LogError("code: \"13\", items: \"I2\", line: \"4\"");
            // The second error overwrites the same 43.lasterror file, which then holds only the
            // three attributes given.
            Logging.DisposeLogs();
            error.LoadXml(Read("43.lasterror"));
            Assert.Equal(new[] { "13", "I2", "4" }, new[] { "code", "items", "line" }.Select(a => error.DocumentElement.GetAttribute(a)));
        }

        [Fact]
        public void NothingIsWrittenWhileTheResultIdIsZero()
        {
            Logging.resultId = 0;
            Logging.LogDriver("driver line");
            Logging.LogActivity("activity line");
            Logging.LogError("error line");
            Logging.DisposeLogs();

            // With id zero, neither a file nor a post is produced.
            Assert.Empty(Directory.GetFileSystemEntries(Logging.loggingPath));
            Assert.Empty(posted);
        }
    }
}
