using System.Drawing;
using System.Windows.Forms;

namespace OBVOTIX.Driver
{
    /// <summary>
    /// Shows the progress of the live application's file copy; the exam window sets the text.
    /// </summary>
    public class MessageDisplay : Form
    {
        internal Label messageLabel;

        public MessageDisplay()
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ControlBox = false;
            ShowInTaskbar = false;
            Size = new Size(420, 120);
            messageLabel = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
            Controls.Add(messageLabel);
        }
    }
}
