/*
 * Checks the ping between the exam window and the console, with PingRequired set. Answers queued
 * on the console come back on successive pings as proctor commands. The driver runs each one in
 * the page and reports to the console whether it worked. The ping is expected to begin once the
 * page calls NavigationComplete.
 */
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The exam window's ping of the console and the proctor's commands it brings.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowPingTests
    {
        [Fact]
        public void PauseResumeAndShutdownReachThePageAndAreReported()
        {
            using (ExamWindow exam = new ExamWindow(e => e["PingRequired"] = true))
            {
                // The page is loaded and idle: its timer functions run and say so.
                exam.Browser.PageScript = script => true;
                // The answers are handed out in queue order, one per ping: pause, then resume with
                // 90, then shutdown.
                exam.Console.PingAnswers.Enqueue(new KeyValuePair<string, object>("PauseExam", null));
                exam.Console.PingAnswers.Enqueue(new KeyValuePair<string, object>("ResumeExam", 90));
                exam.Console.PingAnswers.Enqueue(new KeyValuePair<string, object>("ShutdownExam", null));
                exam.External.NavigationComplete();

                // Shutdown is the last command, so once it is reported the other reports are
                // already in.
                ExamWindow.WaitFor(() => exam.Console.Received.ToArray().Any(r => r.Key == "CurrentExam/shutdown"), 60);
                var received = exam.Console.Received.ToArray();
                Assert.True((bool)received.Single(r => r.Key == "CurrentExam/pause").Value["PauseSuccessful"]);
                Assert.True((bool)received.Single(r => r.Key == "CurrentExam/resume").Value["ResumeSuccessful"]);
                Assert.True((bool)received.Single(r => r.Key == "CurrentExam/shutdown").Value["CompletedSuccessfully"]);

                string[] scripts = exam.Browser.ExecutedScripts.ToArray();
                // Pausing stops the page's timing.
                Assert.Contains(scripts, s => s.Contains("veltador.ToggleTiming(0)"));
                // Resuming with 90 adds timeToAdd = 90000 and restarts the timing.
                Assert.Contains(scripts, s => s.Contains("var timeToAdd = 90000;") && s.Contains("veltador.ToggleTiming(1)"));
                // Shutdown sends the page to its PAUSE navigation.
                Assert.Contains(scripts, s => s.Contains("veltador.navigateTD(\"PAUSE\")"));
            }
        }

        [Fact]
        public void ACommandThePageCannotRunIsReportedAsFailedAndThePingGoesOn()
        {
            // PageScript is left unset, so every command's script evaluation in the page fails.
            using (ExamWindow exam = new ExamWindow(e => e["PingRequired"] = true))
            {
                // No PageScript: the page's script evaluation fails.
                exam.Console.PingAnswers.Enqueue(new KeyValuePair<string, object>("PauseExam", null));
                exam.Console.PingAnswers.Enqueue(new KeyValuePair<string, object>("ResumeExam", 90));
                // The ping is expected to begin with this call, as in the passing case.
                exam.External.NavigationComplete();

                // A resume report after a failed pause shows that the ping kept running.
                ExamWindow.WaitFor(() => exam.Console.Received.ToArray().Any(r => r.Key == "CurrentExam/resume"), 60);
                var received = exam.Console.Received.ToArray();
                Assert.False((bool)received.Single(r => r.Key == "CurrentExam/pause").Value["PauseSuccessful"]);
                // Both commands are reported as unsuccessful rather than being dropped.
                Assert.False((bool)received.Single(r => r.Key == "CurrentExam/resume").Value["ResumeSuccessful"]);
            }
        }
    }
}
