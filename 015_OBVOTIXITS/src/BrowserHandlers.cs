using System;
using System.Windows.Forms;
using CefSharp;

namespace OBVOTIX.ITS
{
    // The browser handlers the exam window installs. The browser calls back into them for
    // requests, downloads, render-process messages, drags and script dialogs.
    public class RequestHandler : IRequestHandler
    {
    }

    public class DownloadHandler : IDownloadHandler
    {
    }

    public class RenderProcessMessageHandler : IRenderProcessMessageHandler
    {
    }

    public class DragHandler : IDragHandler
    {
    }

    /// <summary>
    /// Script dialogs (alert, confirm, prompt) cover the transition screen: the form hides it
    /// before a dialog and shows it again after.
    /// </summary>
    public class JsDialogHandler : IJsDialogHandler
    {
        public event EventHandler BeforeJSDialog;
        public event EventHandler<ShowTransitionScreenArgs> AfterJSDialog;
    }

    /// <summary>
    /// A message box with a chosen modality (user32's MessageBoxIndirect); shown here with the
    /// Windows Forms message box over its owner.
    /// </summary>
    public class MessageBoxIndirect
    {
        public enum MessageBoxExModality : uint
        {
            MB_APPLMODAL = 0x00000000,
            MB_SYSTEMMODAL = 0x00001000,
            MB_TASKMODAL = 0x00002000
        }

        private readonly IWin32Window owner;
        private readonly string text;
        private readonly string caption;
        private readonly MessageBoxButtons buttons;
        private readonly MessageBoxIcon icon;

        public MessageBoxExModality Modality { get; set; }

        public MessageBoxIndirect(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            this.owner = owner;
            this.text = text;
            this.caption = caption;
            this.buttons = buttons;
            this.icon = icon;
        }

        public DialogResult Show()
        {
            MessageBoxOptions options = Modality == MessageBoxExModality.MB_SYSTEMMODAL ? MessageBoxOptions.DefaultDesktopOnly : 0;
            if (options != 0)
                return MessageBox.Show(text, caption, buttons, icon, MessageBoxDefaultButton.Button1, options);
            return MessageBox.Show(owner, text, caption, buttons, icon);
        }
    }
}
