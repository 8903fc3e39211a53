using System;
using System.Drawing;
using System.Net;
using System.Windows.Forms;
using CefSharp;
using CefSharp.WinForms;
using Newtonsoft.Json.Linq;
using OBVOTIX.Driver.Handlers;
using OBVOTIX.ITS;

namespace OBVOTIX.Driver
{
    /// <summary>
    /// The driver's start: it asks the console (the first argument not starting with "/") what to
    /// do next and does it, until the console says Close.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        internal static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            System.IO.Directory.CreateDirectory(Engine.workingPath);
            Engine.SetupConsole(args);
            CefSettings settings = new CefSettings();

            object input = Engine.GetConsoleRequest(Engine.Init());
            while (Engine._nextDriverFunction != DriverFunction.Close)
            {
                WebRequest request;
                switch (Engine._nextDriverFunction)
                {
                    case DriverFunction.HealthCheck:
                        request = Engine.HealthCheck();
                        break;
                    case DriverFunction.ExamsAvailable:
                        request = Engine.AreExamsAvailable(input);
                        break;
                    case DriverFunction.StartExam:
                        request = RunExam(args, settings, ((JObject)input).ToObject<ExamStartData>());
                        break;
                    case DriverFunction.GetResults:
                        request = Engine.GetResults(input);
                        break;
                    case DriverFunction.GetResultBinFile:
                        request = Engine.GetResultBinFile(input);
                        break;
                    case DriverFunction.GetActivityLog:
                        request = Engine.GetActivityLog(input);
                        break;
                    case DriverFunction.GetDriverLog:
                        request = Engine.GetDriverLog(input);
                        break;
                    case DriverFunction.CleanupExam:
                        request = Engine.CleanupExam(input);
                        break;
                    case DriverFunction.CleanupLog:
                        request = Engine.CleanupLog(input);
                        break;
                    case DriverFunction.Ping:
                        request = Engine.Ping();
                        break;
                    default:
                        request = Engine.Init();
                        break;
                }
                input = Engine.GetConsoleRequest(request);
            }

            if (Cef.IsInitialized)
                Engine.TerminateCefSharp();
            Engine.Term();
        }

        /// <summary>
        /// Sets the exam up, shows it in the exam window until the window closes, then scores it
        /// and reports the results (StartExam).
        /// </summary>
        private static WebRequest RunExam(string[] args, CefSettings settings, ExamStartData examStartData)
        {
            Engine.isRestart = Engine.GetExamData(examStartData.CandidateExamID) != null;
            Engine.SetupExam(examStartData);
            Engine.SaveExamData(examStartData);
            if (!Cef.IsInitialized)
                Engine.InitializeCefSharp(args, settings, new BrowserProcessHandler());

            using (Form ownerForm = new Form())
            using (BrowserForm browserForm = new BrowserForm(settings.MultiThreadedMessageLoop))
            {
                // A black cover under the exam window, on the whole screen.
                ownerForm.FormBorderStyle = FormBorderStyle.None;
                ownerForm.StartPosition = FormStartPosition.Manual;
                ownerForm.Bounds = Screen.PrimaryScreen.Bounds;
                ownerForm.BackColor = Color.Black;
                ownerForm.ShowInTaskbar = false;
                ownerForm.Show();
                AppBarForm appBarForm = null;
                if ((Engine.compassOptions & (long)CompassDeviceOptions.ReadOnlyMode) != 0)
                {
                    appBarForm = new AppBarForm();
                    appBarForm.Show();
                }
                browserForm.OwnerForm = ownerForm;
                Application.Run(browserForm);
                if (appBarForm != null)
                    appBarForm.Dispose();
            }
            return Engine.StartExam(examStartData);
        }
    }
}
