using System;
using System.Windows.Forms;
using CefSharp.WinForms;

namespace OBVOTIX.Driver
{
    using WinAPI = OBVOTIX.WinAPI.WinAPI;

    /// <summary>
    /// Finds the browser's Chrome render widget, the child window that gets the mouse.
    /// </summary>
    internal static class ChromeWidgetHandleFinder
    {
        private const string ChromeWidgetClassName = "Chrome_RenderWidgetHostHWND";

        public static bool TryFindHandle(IntPtr browserHandle, out IntPtr chromeWidgetHandle)
        {
            chromeWidgetHandle = WinAPI.FindChildWindow(browserHandle, ChromeWidgetClassName, null);
            return chromeWidgetHandle != IntPtr.Zero;
        }
    }

    /// <summary>
    /// Listens to the Chrome widget's window messages and hands each to the form's action.
    /// </summary>
    internal class ChromeWidgetMessageInterceptor : NativeWindow
    {
        private readonly Action<Message> forwardAction;

        public ChromeWidgetMessageInterceptor(ChromiumWebBrowser browser, IntPtr chromeWidgetHandle, Action<Message> forwardAction)
        {
            this.forwardAction = forwardAction;
            AssignHandle(chromeWidgetHandle);
            browser.HandleDestroyed += (sender, e) => ReleaseHandle();
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
            forwardAction?.Invoke(m);
        }
    }
}
