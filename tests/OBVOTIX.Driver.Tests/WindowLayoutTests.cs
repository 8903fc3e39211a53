/*
 * Drives the window's layout through the page's external calls and checks the resulting form. A
 * nonzero percentage docks the window as a sizable, topmost bar at the bottom of the work area.
 * Zero returns it to a borderless full work area owned by its owner form. The title is set the
 * same way.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The exam window's layout, as the page sets it through external.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowLayoutTests
    {
        [Fact]
        public void PageDocksTheWindowAsABarAndBackToFullScreen()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                // QA exam debugging: the window keeps to the work area.
                Rectangle area = Screen.PrimaryScreen.WorkingArea;
                // The bar's top for 80%, rounded away from zero: a 1040-pixel work area gives 832.
                int top = (int)Math.Round(area.Height * 0.8, MidpointRounding.AwayFromZero);

                exam.External.SetupApplicationWindow(80);
                exam.Settle();
                // The width of one side's frame, which is half the gap between the outer width and
                // the client width.
                int border = exam.OnWindow(() => (exam.Form.Width - exam.Form.ClientSize.Width) / 2);
                Assert.Equal(FormBorderStyle.Sizable, exam.OnWindow(() => exam.Form.FormBorderStyle));
                Assert.True(exam.OnWindow(() => exam.Form.TopMost));
                // The bounds are widened by one frame width left, right and at the bottom, so the
                // frame lies outside the work area.
                Assert.Equal(new Rectangle(area.Left - border, top, area.Width + 2 * border, area.Bottom - top + border), exam.OnWindow(() => exam.Form.Bounds));

                // The page asks what top a percentage gives: kept between half the screen and 5% from its bottom.
                Assert.Equal(top, exam.External.GetApplicationHeight(80));
                // 20% would go above the halfway point, so the top is clamped there: 1040 gives
                // 520.
                Assert.Equal(area.Bottom - area.Height / 2, exam.External.GetApplicationHeight(20));
                // 99% is held at 5% from the bottom: 1040 gives 1040 minus 52, which is 988.
                Assert.Equal(area.Bottom - (int)Math.Round(area.Height * 0.05, MidpointRounding.AwayFromZero), exam.External.GetApplicationHeight(99));

                // Zero leaves the bar mode.
                exam.External.SetupApplicationWindow(0);
                exam.Settle();
                Assert.Equal(FormBorderStyle.None, exam.OnWindow(() => exam.Form.FormBorderStyle));
                Assert.False(exam.OnWindow(() => exam.Form.TopMost));
                Assert.Equal(area, exam.OnWindow(() => exam.Form.Bounds));
                // Full screen is owned by the form's OwnerForm again.
                Assert.Same(exam.Form.OwnerForm, exam.OnWindow(() => exam.Form.Owner));

                // Like the other external calls, the title lands through the window's queue, so
                // the test settles before reading it.
                exam.External.SetWindowTitle("Item 3 of 10");
                exam.Settle();
                Assert.Equal("Item 3 of 10", exam.OnWindow(() => exam.Form.Text));
            }
        }
    }
}
