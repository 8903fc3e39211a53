using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using CefSharp.WinForms;
using Newtonsoft.Json.Linq;
using OBVOTIX.ConsoleStandIn;
using OBVOTIX.ITS;
using Xunit;

// The driver's state (Engine, Cef) is one per process: its tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OBVOTIX.Driver.Tests
{
    public class DriverLoopTests
    {
        private static T WaitFor<T>(Func<T> probe, string what) where T : class
        {
            for (int i = 0; i < 600; i++)
            {
                T value = probe();
                if (value != null)
                    return value;
                Thread.Sleep(100);
            }
            throw new TimeoutException("Waited in vain for " + what);
        }

        /// <summary>
        /// What the page's script sends: a VELTADOR.aspx command with its form fields and the
        /// session data of the page (each page carries the data for the next command).
        /// </summary>
        private static string Send(ChromiumWebBrowser browser, ref string data, string command, string fields)
        {
            string url = "http://itslocal/VELTADOR.aspx?CMD=" + command + "&data=" + Uri.EscapeDataString(data);
            browser.Load(url, "POST", Encoding.UTF8.GetBytes(fields), "application/x-www-form-urlencoded").Wait();
            data = SessionData(browser.Source) ?? data;
            return browser.Source;
        }

        private static string SessionData(string page)
        {
            Match match = Regex.Match(page, "vQueryStringData = (?:decodeURIComponent\\(')?\"?([^'\"]+)");
            return match.Success ? Uri.UnescapeDataString(match.Groups[1].Value) : null;
        }

        [Fact]
        public void TheConsoleGetsTheScoresOfTheAnswersGivenInTheExamWindow()
        {
            TcpListener portFinder = new TcpListener(IPAddress.Loopback, 0);
            portFinder.Start();
            int port = ((IPEndPoint)portFinder.LocalEndpoint).Port;
            portFinder.Stop();
            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            using (ConsoleServer console = new ConsoleServer(port, Path.Combine(baseDirectory, "Exam"), Path.Combine(baseDirectory, "received"), 4711, TextWriter.Null))
            {
                new Thread(console.Run) { IsBackground = true }.Start();
                Exception driverError = null;
                Thread driver = new Thread(() =>
                {
                    try { Program.Main(new[] { console.Url }); }
                    catch (Exception e) { driverError = e; }
                });
                driver.SetApartmentState(ApartmentState.STA);
                driver.Start();

                BrowserForm form = WaitFor(() => Application.OpenForms.OfType<BrowserForm>().FirstOrDefault(f => f.Browser != null), "the exam window");
                ChromiumWebBrowser browser = (ChromiumWebBrowser)form.Browser;
                string data = WaitFor(() => SessionData(browser.Source), "the start page");
                Assert.Contains("flag colour", Send(browser, ref data, "ITEM", ""));
                Send(browser, ref data, "NEXT", "CurrentItems=Q1&TimeSpentOnObject=1000&R1=2&MaxSelectionAllowed=1");
                Send(browser, ref data, "NEXT", "CurrentItems=Q2&TimeSpentOnObject=1000&R1=1%2C3&MaxSelectionAllowed=3");
                Send(browser, ref data, "NEXT", "CurrentItems=Review&TimeSpentOnObject=1000");
                Assert.Contains("Describe your favourite place.", Send(browser, ref data, "NEXT", "CurrentItems=Q3&TimeSpentOnObject=1000&R1=blue&MaxSelectionAllowed=1"));
                Send(browser, ref data, "SCOREREPORT", "CurrentItems=Q4&TimeSpentOnObject=1000");
                ((ExternalObject)browser.GetBoundObject("external")).CloseBrowser();

                Assert.True(driver.Join(TimeSpan.FromMinutes(2)), "the driver did not end");
                Assert.Null(driverError);
                JToken results = console.Received.First(r => r.Key == "CurrentExam/Results").Value;
                Assert.True((bool)results["CompletedSuccessfully"], results.ToString());
                var scores = results["ResultObj"]["Items"].ToDictionary(i => (string)i["ItemID"], i => (decimal)i["ScoringPoints"][0]["RawScore"]);
                Assert.Equal(1m, scores["Q1"]);
                Assert.Equal(2m, scores["Q2"]);
                Assert.Equal(3m, scores["Q3"]);
                Assert.Equal(0m, scores["Q4"]);
                Assert.Equal("CurrentExam/Cleanup", console.Received.Last().Key);
            }
        }
    }
}
