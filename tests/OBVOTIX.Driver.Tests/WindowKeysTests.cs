/*
 * Presses real keys in the running exam window and checks what the driver does with them: the
 * admin shortcut, zoom with and without a page zoom handler, resizing the docked bar, and which
 * close requests are refused or honoured. Each press goes through ExamWindow.Press, which
 * activates the window, focuses the browser and waits for the window to settle.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The exam window's keys, pressed in the running program's window.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowKeysTests
    {
        [Fact]
        public void AdminZoomAndBarKeys()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                // Ctrl+Shift+F1 is expected to run the page's admin-interface function.
                exam.Press("Control_L", "Shift_L", "F1");
                Assert.Contains(exam.Browser.ExecutedScripts, s => s.Contains("OBVOTIXShowAdminInterface()"));

                // Two zoom-in presses, keypad plus and then equal, are expected to reach 0.25; one
                // minus brings it to 0.10, and Ctrl+0 returns to 0.
                exam.Press("Control_L", "KP_Add");
                exam.Press("Control_L", "equal");
                Assert.Equal(0.25, exam.Browser.ZoomLevel);
                exam.Press("Control_L", "minus");
                Assert.Equal(0.10, exam.Browser.ZoomLevel);
                exam.Press("Control_L", "0");
                Assert.Equal(0.0, exam.Browser.ZoomLevel);

                // Once the page registers its zoom handler, the keys go to it instead.
                exam.External.RegisterZoomHandler();
                exam.Press("Control_L", "KP_Subtract");
                Assert.Contains(exam.Browser.ExecutedScripts, s => s.Contains("veltador.ZoomHandler(-1)"));
                // The handler takes the key instead, so the browser's own zoom stays at 0.
                Assert.Equal(0.0, exam.Browser.ZoomLevel);

                // Docked as a bar, Alt+PgUp and Alt+PgDn grow and shrink it by 1% of the screen.
                exam.External.SetupApplicationWindow(80);
                exam.Settle();
                int height = exam.OnWindow(() => exam.Form.Height);
                exam.Press("Alt_L", "Prior");
                // The step is 1% of the primary screen's height, truncated: for 1080 pixels that
                // is 10.
                int step = (int)(Screen.PrimaryScreen.Bounds.Height * 0.01);
                Assert.Equal(height + step, exam.OnWindow(() => exam.Form.Height));
                exam.Press("Alt_L", "Next");
                // Alt+PgDn undoes exactly one step, back to the starting height.
                Assert.Equal(height, exam.OnWindow(() => exam.Form.Height));
            }
        }

        [Fact]
        public void AltF4IsRefusedAndQAControlShiftQCloses()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                // Both Alt+F4 and a close request sent to the window from outside must leave it
                // open.
                exam.Press("Alt_L", "F4");
                XInput.CloseWindow(exam.OnWindow(() => exam.Form.Handle));
                exam.Settle();
                Assert.False(exam.WindowClosed);

                // Ctrl+Shift+Q does end the run, and results are still sent to the console.
                exam.Press("Control_L", "Shift_L", "q");
                Assert.True(exam.WaitForEnd(60));
                Assert.True(exam.Form.IsDisposed);
                Assert.Contains(exam.Console.Received.ToArray(), r => r.Key == "CurrentExam/Results");
            }
        }
    }
}
