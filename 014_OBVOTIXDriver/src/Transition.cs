using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace OBVOTIX.Driver
{
    /// <summary>
    /// The screen that covers the exam while the live application is set up or torn down: the
    /// program's logo over its message, on the whole screen.
    /// </summary>
    public class Transition : Form
    {
        public Transition(string message, byte[] logo, string fontName, float fontSize, FontStyle fontStyle)
        {
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            Bounds = Screen.PrimaryScreen.Bounds;
            BackColor = Color.White;
            ShowInTaskbar = false;
            TopMost = true;

            Label messageLabel = new Label
            {
                Dock = DockStyle.Fill,
                Text = message,
                TextAlign = ContentAlignment.MiddleCenter,
                Font = new Font(fontName, fontSize, fontStyle)
            };
            Controls.Add(messageLabel);
            if (logo != null && logo.Length > 0)
            {
                PictureBox logoBox = new PictureBox
                {
                    Dock = DockStyle.Top,
                    Height = Height / 3,
                    SizeMode = PictureBoxSizeMode.CenterImage,
                    Image = Image.FromStream(new MemoryStream(logo))
                };
                Controls.Add(logoBox);
            }
        }
    }
}
