using System;
using System.Collections.Generic;
using System.Drawing;

namespace OBVOTIX.ITS
{
    /// <summary>
    /// Event arguments for the app window changed event.
    /// </summary>
    public class AppWindowChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Decimal share of the window size, carried unchanged to the handler.
        /// </summary>
        public decimal Percentage { get; private set; }

        public AppWindowChangedEventArgs(decimal percentage)
        {
            this.Percentage = percentage;
        }
    }

    /// <summary>
    /// Event arguments for the set window title event.
    /// </summary>
    public class SetWindowTitleEventArgs : EventArgs
    {
        public string WindowTitle { get; private set; }

        public SetWindowTitleEventArgs(string windowTitle)
        {
            this.WindowTitle = windowTitle;
        }
    }

    /// <summary>
    /// Event arguments for the show copy status event.
    /// </summary>
    public class ShowCopyStatusArgs : EventArgs
    {
        public string Message { get; private set; }

        public ShowCopyStatusArgs(string message)
        {
            this.Message = message;
        }
    }

    /// <summary>
    /// Event arguments for the show error message event.
    /// </summary>
    public class ShowErrorMessageArgs : EventArgs
    {
        public string Title { get; private set; }
        public string Message { get; private set; }

        public ShowErrorMessageArgs(string title, string message)
        {
            this.Title = title;
            this.Message = message;
        }
    }

    /// <summary>
    /// Event arguments for the show graphic message event.
    /// </summary>
    public class ShowGraphicMessageArgs : EventArgs
    {
        /// <summary>
        /// Raw image bytes; either graphic may be null, so handlers should check before decoding.
        /// </summary>
        public byte[] TopGraphic { get; private set; }
        public string TopMessage { get; private set; }
        public byte[] BottomGraphic { get; private set; }
        public string BottomMessage { get; private set; }

        public ShowGraphicMessageArgs(byte[] topGraphic, string topMessage, byte[] bottomGraphic, string bottomMessage)
        {
            TopGraphic = topGraphic;
            TopMessage = topMessage;
            BottomGraphic = bottomGraphic;
            BottomMessage = bottomMessage;
        }
    }

    /// <summary>
    /// Event arguments for the copy log event.
    /// </summary>
    public class CopyLogArgs : EventArgs
    {
        public string Log { get; private set; }

        public CopyLogArgs(string log)
        {
            this.Log = log;
        }
    }

    /// <summary>
    /// Event arguments for the whitelist applications event.
    /// </summary>
    public class WhitelistApplicationsArgs : EventArgs
    {
        /// <summary>
        /// Whitelist is a single string; any parsing is left to the handler.
        /// </summary>
        public string Whitelist { get; private set; }

        public WhitelistApplicationsArgs(string whitelist)
        {
            this.Whitelist = whitelist;
        }
    }


    /// <summary>
    /// Event arguments for the get application height event.
    /// </summary>
    public class GetApplicationHeightArgs : EventArgs
    {
        /// <summary>
        /// Handlers write the result here; it stays 0 when no handler sets it, so callers should
        /// treat 0 as no answer.
        /// </summary>
        public int WindowHeight { get; set; }
        /// <summary>
        /// Read-only input that the handler uses to work out WindowHeight.
        /// </summary>
        public decimal Percentage { get; private set; }

        public GetApplicationHeightArgs(decimal percent)
        {
            this.WindowHeight = 0;
            this.Percentage = percent;
        }
    }

    /// <summary>
    /// Office hook event args.
    /// </summary>
    public class OfficeHookArgs : EventArgs
    {
        /// <summary>
        /// Native window handle, valid only while that window exists.
        /// </summary>
        public IntPtr OfficeWindow { get; private set; }
        /// <summary>
        /// Several handles may be passed; the list is shared with the caller, not copied.
        /// </summary>
        public List<IntPtr> NetUIWindow { get; private set; }
        /// <summary>
        /// Plain integer code for the application kind; only the handlers give it meaning.
        /// </summary>
        public int OfficeApplicationType { get; private set; }
        public bool ReadOnly { get; private set; }

        public OfficeHookArgs(IntPtr officeWindow, List<IntPtr> netUIWindow, int officeApplicationType, bool readOnly)
        {
            this.OfficeWindow = officeWindow;
            this.NetUIWindow = netUIWindow;
            this.OfficeApplicationType = officeApplicationType;
            this.ReadOnly = readOnly;
        }
    }
    
    /// <summary>
    /// Event arguments for the show transition screen event.
    /// </summary>
    public class ShowTransitionScreenArgs : EventArgs
    {
        public string Message { get; private set; }
        /// <summary>
        /// Logo image bytes, stored by reference, not copied.
        /// </summary>
        public byte[] Logo { get; private set; }

        public string FontName { get; private set; }
        public float FontSize { get; private set; }
        public System.Drawing.FontStyle FontStyle { get; private set; }

        /// <summary>
        /// Font parts are kept separately so the handler builds the Font on the interface thread
        /// and disposes of it there.
        /// </summary>
        public ShowTransitionScreenArgs(string message, byte[] logo, string fontName, float fontSize, FontStyle fontStyle)
        {
            Message = message;
            Logo = logo;
            FontName = fontName;
            FontSize = fontSize;
            FontStyle = fontStyle;
        }
    }
}
