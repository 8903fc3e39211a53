/*
 * Drives BrowserInformation, UserAgent and SupportedBrowser through a built ASP.NET request.
 * Request installs an HttpContext whose worker request answers the User-Agent header with a given
 * string. Each test then reads the parsed browser fields or checks the agent against a table of
 * supported browsers. HttpContext.Current is static, so Dispose, which xUnit calls after every
 * test, clears it; otherwise one test's request would be seen by the next.
 */
using System;
using System.Data;
using System.IO;
using System.Web;
using System.Web.Hosting;
using BRIDATOR.BrowserInformation;
using SqlServer.StandIn;
using Xunit;

namespace BRIDATOR.BrowserInformation.Tests
{
    public class UserAgentTests : IDisposable
    {
        /// <summary>An ASP.NET request that carries a User-Agent header, as the web server would hand it in.</summary>
        private class AgentRequest : SimpleWorkerRequest
        {
            private readonly string agent;

            /// <summary>
            /// The application path is "/", the physical path is the current directory and the page
            /// is default.aspx; the response goes to a StringWriter that no test reads.
            /// </summary>
            public AgentRequest(string agent) : base("/", Directory.GetCurrentDirectory(), "default.aspx", "", new StringWriter())
            {
                this.agent = agent;
            }

            public override string GetKnownRequestHeader(int index)
            {
                // Only the User-Agent index is answered from the given string; every other known
                // header falls back to SimpleWorkerRequest.
                return index == HeaderUserAgent ? agent : base.GetKnownRequestHeader(index);
            }
        }

        private static void Request(string agent)
        {
            // Each call replaces the current context, so a test can switch agents between checks,
            // as the CheckBrowser test does.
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

            // The secure browser fields come from the trailing tokens: the version 6.5 follows
            // SecureBrowser/, and the next token gives the identifier before its slash and the
            // config ID 1.2 after it.
            Assert.True(agent.IsSecureBrowser);
            Assert.Equal("MacOSXSB", agent.SecureBrowserIdentifier);
            Assert.Equal("6.5", agent.SecureBrowserVersion);
            Assert.Equal("1.2", agent.SecureBrowserConfigID);
        }

        [Fact]
        public void CheckBrowser_GivesOkForSupportedAndErrorForUnsupportedBrowser()
        {
            // The columns follow what the supported-browsers procedure returns; application 7 has
            // one row allowing login from version 1 and one row with LoginAllowed false, while the
            // application 8 row asks for version 3.
            DataTable supported = new DataTable();
            supported.Columns.Add("ApplicationID", typeof(long));
            supported.Columns.Add("Sequence", typeof(short));
            supported.Columns.Add("Browser", typeof(string));
            supported.Columns.Add("Version", typeof(string));
            supported.Columns.Add("LoginAllowed", typeof(bool));
            supported.Columns.Add("ProgramID", typeof(long));
            supported.Rows.Add(7L, (short)1, "Chrome", "1", true, DBNull.Value);
            supported.Rows.Add(7L, (short)1, "IE", "8", false, DBNull.Value);
            supported.Rows.Add(8L, (short)1, "Chrome", "3", false, DBNull.Value);

            using (SqlServer.StandIn.SqlServer database = new SqlServer.StandIn.SqlServer())
            {
                // The procedure is registered by name before any check, so CheckBrowser's call to
                // it gets this table back.
                database.AddProcedure("dbo.ITS_BrowserInfo_QuerySupportedBrowsers", supported);

                Request("Mozilla/5.0 (Windows; U; Windows NT 6.0; en-US) AppleWebKit/530.5 (KHTML, like Gecko) Chrome/2.0.172.31 Safari/530.5");
                // The parsed version 2.0 meets the minimum "1" on the allowed row for application
                // 7, so the result is OK.
                Assert.Equal(SupportedBrowserResult.OK, SupportedBrowser.CheckBrowser(7, database.ConnectionString));

                Request("Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 6.1; Trident/4.0)");
                // This agent's version 7 is below the row's minimum 8, and that row also has
                // LoginAllowed false, so CheckBrowser answers Error.
                Assert.Equal(SupportedBrowserResult.Error, SupportedBrowser.CheckBrowser(7, database.ConnectionString));
            }
        }
    }
}
