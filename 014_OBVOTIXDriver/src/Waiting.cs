using System.Drawing;
using System.Windows.Forms;

namespace OBVOTIX.Driver
{
    /// <summary>
    /// A small busy sign the exam window centres over itself.
    /// </summary>
    public class Waiting : Form
    {
        public Waiting()
        {
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            ShowInTaskbar = false;
            Size = new Size(160, 60);
            BackColor = Color.White;
            Controls.Add(new Label { Dock = DockStyle.Fill, Text = "Please wait...", TextAlign = ContentAlignment.MiddleCenter });
        }
    }
}
