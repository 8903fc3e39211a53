/*
 * Runs a whole exam through the driver as the page's script would: item requests, answers posted
 * with NEXT, a score report, then closing the window. It then reads the messages the console
 * received and checks each item's raw score and that cleanup comes last.
 */
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

// The driver's state (Engine, Cef) is one per process: its tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OBVOTIX.Driver.Tests
{
    /// <summary>
    /// Every driver test class shares this collection name, so none of them runs alongside another.
    /// </summary>
    [Collection("OBVOTIX.Driver")]
    public class DriverLoopTests
    {
        [Fact]
        public void TheConsoleGetsTheScoresOfTheAnswersGivenInTheExamWindow()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                // What the page's script sends: VELTADOR.aspx commands with their form fields.
                Assert.Contains("flag colour", exam.Request("VELTADOR.aspx?CMD=ITEM&data={data}", ""));
                // Q1 takes a single selection, so R1 holds one choice.
                exam.Request("VELTADOR.aspx?CMD=NEXT&data={data}", "CurrentItems=Q1&TimeSpentOnObject=1000&R1=2&MaxSelectionAllowed=1");
                // R1 is "1,3" URL-encoded: Q2 allows up to three selections, and two of them are
                // given.
                exam.Request("VELTADOR.aspx?CMD=NEXT&data={data}", "CurrentItems=Q2&TimeSpentOnObject=1000&R1=1%2C3&MaxSelectionAllowed=3");
                // The review page has no answer field, so nothing is scored for it.
                exam.Request("VELTADOR.aspx?CMD=NEXT&data={data}", "CurrentItems=Review&TimeSpentOnObject=1000");
                // The page returned after Q3's answer is expected to carry this prompt.
                Assert.Contains("Describe your favourite place.", exam.Request("VELTADOR.aspx?CMD=NEXT&data={data}", "CurrentItems=Q3&TimeSpentOnObject=1000&R1=blue&MaxSelectionAllowed=1"));
                // Q4 is sent without an R1 field, which is why its expected score below is 0.
                exam.Request("VELTADOR.aspx?CMD=SCOREREPORT&data={data}", "CurrentItems=Q4&TimeSpentOnObject=1000");
                // Closing the window is what lets Main return, so that WaitForEnd can succeed.
                exam.External.CloseBrowser();

                Assert.True(exam.WaitForEnd(120), "the driver did not end");
                JToken results = exam.Console.Received.First(r => r.Key == "CurrentExam/Results").Value;
                Assert.True((bool)results["CompletedSuccessfully"], results.ToString());
                // Maps each ItemID to the RawScore of its first scoring point.
                var scores = results["ResultObj"]["Items"].ToDictionary(i => (string)i["ItemID"], i => (decimal)i["ScoringPoints"][0]["RawScore"]);
                Assert.Equal(1m, scores["Q1"]);
                Assert.Equal(2m, scores["Q2"]);
                Assert.Equal(3m, scores["Q3"]);
                Assert.Equal(0m, scores["Q4"]);
                // Cleanup must be the last thing the console hears, after the results.
                Assert.Equal("CurrentExam/Cleanup", exam.Console.Received.Last().Key);
            }
        }
    }
}
