using System;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Forms;
using BRIDATOR.SecurityConfiguration;
using ConfigurationService.StandIn;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The screens the page and the Office drivers put over the exam window.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowScreensTests
    {
        internal static ConfigurationWebService SecurityService() =>
            new ConfigurationWebService(47125, (string)typeof(SecureConfiguration).GetField("SALT", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null));

        /// <summary>
        /// Counts only visible forms, so a screen that is hidden but not yet closed reads as gone,
        /// and the array lets Assert.Single and Assert.Empty check the count.
        /// </summary>
        private static T[] Open<T>() where T : Form => Application.OpenForms.OfType<T>().Where(f => f.Visible).ToArray();

        [Fact]
        public void TransitionGraphicErrorAndLogScreens()
        {
            // The service is opened before the window and disposed after it, so it is up for the
            // window's whole life.
            using (SecurityService())
            using (ExamWindow exam = new ExamWindow(e => e["QAMode"] = false))
            {
                exam.External.SetupTransitionScreen("SAMPLE/logo.png", "Setting up the task", "DejaVu Sans", 20F, 1);
                exam.External.ShowTransitionScreen();
                // Settle comes between each external call and the check of open forms, so the
                // screen has been created or hidden before it is counted.
                exam.Settle();
                Transition transition = Assert.Single(Open<Transition>());
                Label message = exam.OnWindow(() => transition.Controls.OfType<Label>().Single());
                Assert.Equal("Setting up the task", message.Text);
                Assert.Equal(20F, message.Font.Size);
                Assert.True(message.Font.Bold);
                Assert.NotNull(exam.OnWindow(() => transition.Controls.OfType<PictureBox>().Single().Image));
                exam.External.HideTransitionScreen();
                exam.Settle();
                Assert.Empty(Open<Transition>());

                // "Recovering" has no OK button: it stays up (modeless) until the screens are hidden.
                exam.External.EngineCallback("ShowGraphicMessage", "Recovering");
                exam.Settle();
                Assert.Single(Open<GraphicMessage>());
                exam.External.EngineCallback("HideTransitionScreen");
                exam.Settle();
                Assert.Empty(Open<GraphicMessage>());

                // "Dialog1" waits (modal) for the user's OK.
                Task dialog = Task.Run(() => exam.External.EngineCallback("ShowGraphicMessage", "Dialog1"));
                Form graphic = ExamWindow.WaitFor(() => Open<GraphicMessage>().FirstOrDefault(), 30);
                Assert.False(dialog.Wait(500));
                exam.Answer(graphic, "Return");
                // Answering Return on the graphic releases the blocked call, which gets ten
                // seconds to finish.
                Assert.True(dialog.Wait(10000));

                // An error: a black cover under a message box, both gone once the user answers.
                Task error = Task.Run(() => exam.External.EngineCallback("ShowErrorMessage", "Excel", "The task could not be set up."));
                Form box = exam.Dialog("Excel");
                // The cover is found by its look alone: a visible form with a black background
                // that is topmost.
                Assert.Contains(Application.OpenForms.Cast<Form>().ToArray(), f => f.Visible && f.BackColor == System.Drawing.Color.Black && f.TopMost);
                exam.Answer(box, "Return");
                Assert.True(error.Wait(10000));
                Assert.DoesNotContain(Application.OpenForms.Cast<Form>().ToArray(), f => f.Visible && f.BackColor == System.Drawing.Color.Black && f.TopMost);

                // The logs that 016 wrote for this exam.
                exam.External.ShowDriverLog();
                exam.External.ShowActivityLog();
                exam.Settle();
                LogDisplay driverLog = exam.Dialog("Driver Log") as LogDisplay;
                LogDisplay activityLog = exam.Dialog("Activity Log") as LogDisplay;
                // The viewer's first control holds the log text.
                string driverText = exam.OnWindow(() => driverLog.Controls[0].Text);
                Assert.Contains("Start VELTADORStart", driverText);
                Assert.Contains("Start ShowDriverLog", driverText);
                // The activity viewer must show exactly the text that Engine.GetActivityLog
                // returns.
                Assert.Equal(OBVOTIX.ITS.Engine.GetActivityLog(), exam.OnWindow(() => activityLog.Controls[0].Text));
            }
        }
    }
}
