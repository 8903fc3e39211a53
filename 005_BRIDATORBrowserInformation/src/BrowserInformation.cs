namespace BRIDATOR.BrowserInformation
{
    using System;
    using System.Web;

    /// <summary>
    /// The browser details of the current request as the test engine reads them at the start of
    /// a test: the UserAgent values plus the screen resolution and colour depth.
    /// </summary>
    public class BrowserInformation : UserAgent
    {
        public BrowserInformation() : base() { }

        public BrowserInformation(string masterConnection) : base(masterConnection) { }

        /// <summary>
        /// Screen width by height in pixels, as "1024x768"; empty outside a request.
        /// </summary>
        public string Resolution
        {
            get
            {
                HttpBrowserCapabilities caps = GetBrowserCapabilities();
                return caps == null ? String.Empty : caps.ScreenPixelsWidth + "x" + caps.ScreenPixelsHeight;
            }
        }

        /// <summary>
        /// Colour depth of the screen in bits; empty outside a request.
        /// </summary>
        public string NumberOfColors
        {
            get
            {
                HttpBrowserCapabilities caps = GetBrowserCapabilities();
                return caps == null ? String.Empty : caps.ScreenBitDepth.ToString();
            }
        }

        private static HttpBrowserCapabilities GetBrowserCapabilities()
        {
            if (HttpContext.Current == null || HttpContext.Current.Request == null)
            {
                return null;
            }
            return HttpContext.Current.Request.Browser;
        }
    }
}
