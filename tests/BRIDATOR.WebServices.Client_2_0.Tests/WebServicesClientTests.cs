/*
 * Tests WebServicesClient against a WebService that xUnit's class fixture starts once for the
 * class and disposes after the last test. The fixture holds one user with access to program 12,
 * results 101 and 103 for program 12, result 102 for program 13, and one test name for program 12.
 * Each test logs in a fresh client, then checks the returned XML, the per-result events, or the
 * error code, source and description left by a failed call.
 */
using System;
using System.Collections.Generic;
using BRIDATOR.WebServices.Client_2_0;
using WebServices.StandIn;
using Xunit;

namespace BRIDATOR.WebServices.Client_2_0.Tests
{
    /// <summary>The stand-in web service on 127.0.0.1:443, shared by the tests (the port is fixed).</summary>
    public class WebServiceFixture : IDisposable
    {
        public WebService Service = new WebService();

        public WebServiceFixture()
        {
            // The password holds a space and an ampersand, so a successful Login shows the client
            // sends it intact.
            Service.AddUser("proctor", "pa ss&word", 12);
            Service.AddResult(12, 101, "<Result ID=\"101\"/>");
            Service.AddResult(13, 102, "<Result ID=\"102\"/>");
            Service.AddResult(12, 103, "<Result ID=\"103\"/>");
            Service.AddTest(12, "Word 2016");
        }

        public void Dispose() { Service.Dispose(); }
    }

    public class WebServicesClientTests : IClassFixture<WebServiceFixture>
    {
        private readonly WebService service;

        public WebServicesClientTests(WebServiceFixture fixture)
        {
            service = fixture.Service;
        }

        private WebServicesClient LoggedIn()
        {
            WebServicesClient client = new WebServicesClient();
            // Login returns 0 on success; the wrong-password test gets 2.
            Assert.Equal(0, client.Login(service.Server, "proctor", "pa ss&word"));
            Assert.False(client.ErrorOccurred, client.ErrorDescription);
            return client;
        }

        [Fact]
        public void QueryResults_ReturnsProgramResults_AndRaisesEventForEach()
        {
            WebServicesClient client = LoggedIn();
            List<string> events = new List<string>();
            client.ProcessResult += (sender, e) => events.Add(e.ResultId + ":" + e.CurrentResults + "/" + e.TotalResults);

            string results = client.QueryResults(12, includeFlag: ResultInclusionFlags.INCLUDE_CANDIDATE | ResultInclusionFlags.INCLUDE_EVENT);

            Assert.False(client.ErrorOccurred, client.ErrorDescription);
            // Only program 12's results come back, wrapped in one Results element, in the order
            // they were added.
            Assert.Equal("<Results><Result ID=\"101\"/><Result ID=\"103\"/></Results>", results);
            // Each event carries the result ID and a 1-based position out of the total, so two
            // results give 1/2 and 2/2.
            Assert.Equal(new[] { "101:1/2", "103:2/2" }, events);
        }

        [Fact]
        public void TestExists_TellsKnownFromUnknownNames()
        {
            WebServicesClient client = LoggedIn();

            Assert.True(client.TestExists(12, "Word 2016"));
            Assert.False(client.TestExists(12, "Excel 2016"));
            Assert.False(client.ErrorOccurred, client.ErrorDescription);
        }

        [Fact]
        public void ServiceErrorReply_SetsErrorCodeSourceAndDescription()
        {
            WebServicesClient client = LoggedIn();

            // The user has no access to program 13, so the service replies with an error and
            // TestExists returns false instead of throwing.
            Assert.False(client.TestExists(13, "Word 2016"));

            Assert.True(client.ErrorOccurred);
            Assert.Equal((long)ResponseCode.UserNotValid, client.ErrorCode);
            Assert.Equal("User", client.ErrorSource);
            Assert.Equal("No access to program 13.", client.ErrorDescription);
        }

        [Fact]
        public void Login_WrongPassword_ReturnsUserStatus_AndStaysLoggedOut()
        {
            WebServicesClient client = new WebServicesClient();

            Assert.Equal(2, client.Login(service.Server, "proctor", "wrong"));

            // After a failed login, calls return empty text and the client itself sets error 407
            // with source Client.
            Assert.Equal("", client.QueryPrograms());
            Assert.Equal(407, client.ErrorCode);
            Assert.Equal("Client", client.ErrorSource);
        }
    }
}
