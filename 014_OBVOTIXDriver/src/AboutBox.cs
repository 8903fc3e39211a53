using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace OBVOTIX.Driver
{
    /// <summary>
    /// The program's name and version.
    /// </summary>
    public class AboutBox : Form
    {
        public AboutBox()
        {
            AssemblyName name = Assembly.GetExecutingAssembly().GetName();
            Text = "About " + name.Name;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MaximizeBox = false;
            MinimizeBox = false;
            Size = new Size(320, 140);
            Button okButton = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            Controls.Add(new Label { Dock = DockStyle.Fill, Text = name.Name + " " + name.Version, TextAlign = ContentAlignment.MiddleCenter });
            Controls.Add(okButton);
            AcceptButton = okButton;
        }
    }
}
