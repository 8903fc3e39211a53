/*
 * Sends synthetic X events straight to a window through Xlib over one display connection that is
 * opened lazily. Press sends key events by keysym name. Activate sets the root window's active
 * window property. CloseWindow sends the window manager's delete request as a client message.
 * Every public method flushes the connection before it returns, so the server has the events when
 * the call ends.
 */
using System;
using System.Runtime.InteropServices;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>
    /// The user's keyboard and the window manager under Xvfb (which runs none): X key events and the
    /// window manager's close request sent to a window of this process, as the X server would.
    /// </summary>
    internal static class XInput
    {
        /// <summary>
        /// X protocol event type numbers for the events this class builds.
        /// </summary>
        private const int KeyPress = 2, KeyRelease = 3, ClientMessage = 33;

        /// <summary>
        /// Fields follow Xlib's XKeyEvent, with IntPtr for long-sized values such as Window and
        /// Time. Size 192 pads the struct to the full XEvent union (24 longs on 64-bit), which
        /// XSendEvent reads in full.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Size = 192)]
        private struct XKeyEvent
        {
            public int type;
            public IntPtr serial;
            public int send_event;
            public IntPtr display, window, root, subwindow, time;
            public int x, y, x_root, y_root;
            public uint state, keycode;
            public int same_screen;
        }

        /// <summary>
        /// Follows Xlib's XClientMessageEvent with format 32, where data0 to data4 are the five
        /// longs of the data union. It is padded to 192 bytes like the key event.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Size = 192)]
        private struct XClientMessageEvent
        {
            public int type;
            public IntPtr serial;
            public int send_event;
            public IntPtr display, window, message_type;
            public int format;
            public IntPtr data0, data1, data2, data3, data4;
        }

        [DllImport("libX11")] private static extern IntPtr XOpenDisplay(IntPtr name);
        [DllImport("libX11")] private static extern IntPtr XDefaultRootWindow(IntPtr display);
        [DllImport("libX11")] private static extern IntPtr XStringToKeysym(string name);
        [DllImport("libX11")] private static extern byte XKeysymToKeycode(IntPtr display, IntPtr keysym);
        [DllImport("libX11")] private static extern IntPtr XInternAtom(IntPtr display, string name, bool onlyIfExists);
        [DllImport("libX11")] private static extern int XSendEvent(IntPtr display, IntPtr window, bool propagate, IntPtr mask, ref XKeyEvent e);
        [DllImport("libX11")] private static extern int XSendEvent(IntPtr display, IntPtr window, bool propagate, IntPtr mask, ref XClientMessageEvent e);
        [DllImport("libX11")] private static extern int XFlush(IntPtr display);
        [DllImport("libX11")] private static extern int XChangeProperty(IntPtr display, IntPtr window, IntPtr property, IntPtr type, int format, int mode, ref IntPtr data, int elements);

        /// <summary>
        /// A null name opens the display named by the DISPLAY environment variable. The connection
        /// is made once, on first use, and is kept for the process.
        /// </summary>
        private static readonly Lazy<IntPtr> display = new Lazy<IntPtr>(() => XOpenDisplay(IntPtr.Zero));

        /// <summary>Presses the keys (X keysym names) in order and lets them go in reverse.</summary>
        public static void Press(IntPtr window, params string[] keysyms)
        {
            foreach (string keysym in keysyms)
                Send(window, KeyPress, keysym);
            // Keys are released in reverse, so earlier keys act as held modifiers. For example,
            // Press(w, "Control_L", "c") sends press Control_L, press c, release c, release
            // Control_L.
            for (int i = keysyms.Length - 1; i >= 0; i--)
                Send(window, KeyRelease, keysyms[i]);
            // Without a flush the events could stay in Xlib's output buffer.
            XFlush(display.Value);
        }

        private static void Send(IntPtr window, int type, string keysym)
        {
            XKeyEvent e = new XKeyEvent
            {
                type = type,
                display = display.Value,
                window = window,
                root = XDefaultRootWindow(display.Value),
                keycode = XKeysymToKeycode(display.Value, XStringToKeysym(keysym)),
                same_screen = 1
            };
            // Masks 1 and 2 are Xlib's KeyPressMask and KeyReleaseMask, chosen to match the event
            // type.
            XSendEvent(display.Value, window, true, new IntPtr(type == KeyPress ? 1 : 2), ref e);
        }

        /// <summary>Makes the window the active one, as the window manager does when the user picks it.</summary>
        public static void Activate(IntPtr window)
        {
            IntPtr root = XDefaultRootWindow(display.Value);
            // Format 32 with mode 0 (PropModeReplace) writes one WINDOW value, replacing
            // _NET_ACTIVE_WINDOW on the root window.
            XChangeProperty(display.Value, root, XInternAtom(display.Value, "_NET_ACTIVE_WINDOW", false), XInternAtom(display.Value, "WINDOW", false), 32, 0, ref window, 1);
            XFlush(display.Value);
        }

        /// <summary>The window manager's close (what it sends for Alt+F4 or the close box).</summary>
        public static void CloseWindow(IntPtr window)
        {
            XClientMessageEvent e = new XClientMessageEvent
            {
                type = ClientMessage,
                display = display.Value,
                window = window,
                message_type = XInternAtom(display.Value, "WM_PROTOCOLS", false),
                format = 32,
                data0 = XInternAtom(display.Value, "WM_DELETE_WINDOW", false)
            };
            // With an empty mask and no propagation, Xlib delivers the event to the client that
            // created the window, which is how a window manager's WM_DELETE_WINDOW request
            // arrives.
            XSendEvent(display.Value, window, false, IntPtr.Zero, ref e);
            XFlush(display.Value);
        }
    }
}
