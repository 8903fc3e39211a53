using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using BRIDATOR.SecurityConfiguration;
using ConfigurationService.StandIn;
using OBVOTIX.ITS;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The exam window's lock-down outside QA exam debugging.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowSecurityTests
    {
        [Fact]
        public void SecurityLoadsFromTheServiceAndAViolationClosesTheExam()
        {
            // The cache file sits beside SecureConfiguration's assembly, and deleting it first
            // means the later content check sees a file written during this run.
            string cache = Path.Combine(Path.GetDirectoryName(new Uri(typeof(SecureConfiguration).Assembly.CodeBase).LocalPath), "211_ENU_config.xml");
            File.Delete(cache);
            using (WindowScreensTests.SecurityService())
            using (Process violator = Process.Start(new ProcessStartInfo("sleep", "60") { UseShellExecute = false }))
            using (ExamWindow exam = new ExamWindow(e => e["QAMode"] = false))
            {
                Assert.Contains("<Options>8199</Options>", File.ReadAllText(cache));
                string securityLog = File.ReadAllText(Path.Combine(Engine.workingPath, exam.CandidateExamID + ".securitylog"));
                Assert.Contains("SecureSystem: window " + exam.OnWindow(() => exam.Form.Handle), securityLog);

                // The lock-down engine reports a process it does not allow.
                OBVOTIX.WinAPI.WinAPI.PostMessage(exam.OnWindow(() => exam.Form.Handle), 1125, IntPtr.Zero, new IntPtr(violator.Id));
                System.Windows.Forms.Form message = exam.Dialog("Security Violation");
                // The last error file names the process by its name, here sleep.
                Assert.Contains("sleep is not allowed to run", File.ReadAllText(Path.Combine(Engine.workingPath, exam.CandidateExamID + ".lasterror")));
                exam.Answer(message, "Return");

                Assert.True(exam.WaitForEnd(60));
                Assert.Contains(exam.Console.Received.ToArray(), r => r.Key == "CurrentExam/Results");
                // "End StopSecurity" in the first driver log sent to the console shows the
                // lock-down was stopped as the exam closed.
                Assert.Contains("End StopSecurity", (string)exam.Console.Received.First(r => r.Key == "DriverLog").Value["ResultObj"]);
                violator.Kill();
            }
        }
    }
}
