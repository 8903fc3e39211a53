using System.Linq;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The page's restart of the application through the console.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowRestartTests
    {
        [Fact]
        public void TheSameExamResumesAfterARestart()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                exam.Request("VELTADOR.aspx?CMD=ITEM&data={data}", "");
                Assert.Contains("Select the two prime numbers.", exam.Request("VELTADOR.aspx?CMD=NEXT&data={data}", "CurrentItems=Q1&TimeSpentOnObject=1000&R1=2&MaxSelectionAllowed=1"));

                exam.External.RestartApplication();
                Assert.True((bool)exam.Console.Received.Single(r => r.Key == "Restart").Value["CompletedSuccessfully"]);

                // The console ends this driver's exam (here: its window closes) and starts it again.
                BrowserForm first = exam.Form;
                exam.External.CloseBrowser();
                exam.WaitForWindow(first);
                Assert.True(OBVOTIX.ITS.Engine.isRestart);
                // The exam goes on where it was left: the second item, the first one's answer kept.
                Assert.Contains("Select the two prime numbers.", exam.Request("VELTADOR.aspx?CMD=ITEM&data={data}", ""));

                exam.External.CloseBrowser();
                Assert.True(exam.WaitForEnd(60));
                var items = exam.Console.Received.Last(r => r.Key == "CurrentExam/Results").Value["ResultObj"]["Items"];
                Assert.Equal(1m, (decimal)items.Single(i => (string)i["ItemID"] == "Q1")["ScoringPoints"][0]["RawScore"]);
            }
        }
    }
}
