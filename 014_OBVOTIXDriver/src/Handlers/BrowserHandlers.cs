using CefSharp;

namespace OBVOTIX.Driver.Handlers
{
    // The exam window's own browser handlers: context menu, keyboard, popups and display.

    public class MenuHandler : IContextMenuHandler
    {
    }

    public class KeyboardHandler : IKeyboardHandler
    {
        private readonly BrowserForm browserForm;

        public KeyboardHandler(BrowserForm browserForm)
        {
            this.browserForm = browserForm;
        }
    }

    public class LifeSpanHandler : ILifeSpanHandler
    {
    }

    public class DisplayHandler : IDisplayHandler
    {
    }

    /// <summary>
    /// The browser process's callbacks, handed to Cef.Initialize.
    /// </summary>
    public class BrowserProcessHandler : IBrowserProcessHandler
    {
        public void Dispose()
        {
        }
    }
}
