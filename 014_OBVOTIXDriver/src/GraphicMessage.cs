using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace OBVOTIX.Driver
{
    /// <summary>
    /// A recovery message: a graphic and its text at the top; when there is a bottom graphic it is
    /// the button (with its text) that closes the message.
    /// </summary>
    public class GraphicMessage : Form
    {
        public GraphicMessage(byte[] topGraphic, string topMessage, byte[] bottomGraphic, string bottomMessage)
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ControlBox = false;
            ShowInTaskbar = false;
            TopMost = true;
            Size = new Size(480, 240);

            TableLayoutPanel layout = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, RowCount = 2 };
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 80));
            layout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            layout.Controls.Add(Picture(topGraphic), 0, 0);
            layout.Controls.Add(new Label { Dock = DockStyle.Fill, Text = topMessage, TextAlign = ContentAlignment.MiddleLeft }, 1, 0);
            if (bottomGraphic != null)
            {
                PictureBox okPicture = Picture(bottomGraphic);
                Button okButton = new Button { Text = bottomMessage, DialogResult = DialogResult.OK, Anchor = AnchorStyles.Left };
                okPicture.Click += (s, e) => DialogResult = DialogResult.OK;
                layout.Controls.Add(okPicture, 0, 1);
                layout.Controls.Add(okButton, 1, 1);
                AcceptButton = okButton;
            }
            Controls.Add(layout);
        }

        private static PictureBox Picture(byte[] graphic)
        {
            PictureBox picture = new PictureBox { Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom };
            if (graphic != null && graphic.Length > 0)
                picture.Image = Image.FromStream(new MemoryStream(graphic));
            return picture;
        }
    }
}
