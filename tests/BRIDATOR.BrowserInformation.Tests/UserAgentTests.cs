using System;
using System.IO;
using System.Web;
using System.Web.Hosting;
using BRIDATOR.BrowserInformation;
using Xunit;

namespace BRIDATOR.BrowserInformation.Tests
{
    public class UserAgentTests : IDisposable
    {
        /// <summary>An ASP.NET request that carries a User-Agent header, as the web server would hand it in.</summary>
        private class AgentRequest : SimpleWorkerRequest
        {
            private readonly string agent;

            public AgentRequest(string agent) : base("/", Directory.GetCurrentDirectory(), "default.aspx", "", new StringWriter())
            {
                this.agent = agent;
            }

            public override string GetKnownRequestHeader(int index)
            {
                return index == HeaderUserAgent ? agent : base.GetKnownRequestHeader(index);
            }
        }

        private static void Request(string agent)
        {
            HttpContext.Current = new HttpContext(new AgentRequest(agent));
        }

        public void Dispose()
        {
            HttpContext.Current = null;
        }

        // Mono's browser capabilities come from its browscap.ini (2009), so the agents are of that time.
        [Fact]
        public void ParsesBrowserVersionAndPlatform()
        {
            Request("Mozilla/5.0 (Windows; U; Windows NT 6.0; en-US) AppleWebKit/530.5 (KHTML, like Gecko) Chrome/2.0.172.31 Safari/530.5");

            BrowserInformation browser = new BrowserInformation();

            Assert.Equal("Chrome", browser.Browser);
            Assert.Equal("2.0", browser.BrowserVersion);
            Assert.Equal(2, browser.BrowserMajorVersion);
            Assert.Equal(128, browser.BrowserBitValue);
            Assert.Equal("WinVista", browser.Platform);
            Assert.Equal("530.5", browser.WebKitVersion);
            Assert.False(browser.IsSecureBrowser);
        }

        [Fact]
        public void SecureBrowser_IdentifierAndVersionComeFromTheAgentString()
        {
            Request("Mozilla/5.0 (Macintosh; U; Intel Mac OS X 10_5_7; en-us) AppleWebKit/530.17 (KHTML, like Gecko) Version/4.0 Safari/530.17 SecureBrowser/6.5 MacOSXSB/1.2");

            UserAgent agent = new UserAgent();

            Assert.True(agent.IsSecureBrowser);
            Assert.Equal("MacOSXSB", agent.SecureBrowserIdentifier);
            Assert.Equal("6.5", agent.SecureBrowserVersion);
            Assert.Equal("1.2", agent.SecureBrowserConfigID);
        }
    }
}
