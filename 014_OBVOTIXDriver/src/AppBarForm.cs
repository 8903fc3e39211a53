using System;
using System.Drawing;
using System.Windows.Forms;

namespace OBVOTIX.Driver
{
    using WinAPI = OBVOTIX.WinAPI.WinAPI;

    /// <summary>
    /// In read-only mode, a bar at the top of the screen with one button for each exam window;
    /// a button brings its window to the front.
    /// </summary>
    public class AppBarForm : Form
    {
        private readonly FlowLayoutPanel buttons;

        public AppBarForm()
        {
            Name = "AppBarForm";
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            ShowInTaskbar = false;
            Rectangle screen = Screen.PrimaryScreen.Bounds;
            Bounds = new Rectangle(screen.Left, screen.Top, screen.Width, 32);
            buttons = new FlowLayoutPanel { Dock = DockStyle.Fill };
            Controls.Add(buttons);
        }

        public void CreateTaskSwitchButtons(IntPtr windowHandle, string windowText, Icon windowIcon)
        {
            Button button = new Button
            {
                Text = windowText,
                AutoSize = true,
                Image = windowIcon == null ? null : new Icon(windowIcon, 16, 16).ToBitmap(),
                TextImageRelation = TextImageRelation.ImageBeforeText
            };
            button.Click += (s, e) => WinAPI.SetForegroundWindow(windowHandle);
            buttons.Controls.Add(button);
        }
    }
}
