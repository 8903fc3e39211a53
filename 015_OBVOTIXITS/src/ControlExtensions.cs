using System;
using System.Windows.Forms;

namespace OBVOTIX.ITS
{
    /// <summary>
    /// Extension methods for the UI controls
    /// </summary>
    internal static class ControlExtensions
    {
        /// <summary>
        /// Simple extension to facilitate thread-safe control usage.
        /// </summary>
        /// <param name="control">Control</param>
        /// <param name="code">Code to execute</param>
        public static void UIThread(this Control control, Action code)
        {
            // Check if the caller is not the thread that created the control (if so then this comparison will return true)
            if (control.InvokeRequired)
            {
                // Setup the delegate to perform what we want and execute it using the control it was called on.
                control.BeginInvoke(code);
            }
            else
            {
                // Already on the creating thread, so the action runs at once and synchronously,
                // before this method returns.
                code.Invoke();
            }
        }

        /// <summary>
        /// Simple extension to facilitate thread-safe control usage.
        /// </summary>
        /// <param name="control">Control</param>
        /// <param name="code">Code to execute</param>
        public static void UIThreadInvoke(this Control control, Action code)
        {
            // Check if the caller is not the thread that created the control (if so then this comparison will return true)
            if (control.InvokeRequired)
            {
                // Setup the delegate to perform what we want and execute it using the control it was called on.
                control.Invoke(code);
            }
            else
            {
                // No marshalling is needed here; running directly also avoids the deadlock a
                // self-Invoke could cause on the interface thread.
                code.Invoke();
            }
        }
    }
}
