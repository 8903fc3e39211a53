/*
 * Runs SecureConfiguration.StartSecurity against a ConfigurationWebService that signs with the
 * class's own SALT and serves a fixed XML configuration. It then checks what reached the
 * TestSecurity engine held in _testSecurity. The first fetch writes a per-program cache file
 * beside the assembly. A later start with the service gone falls back to that cache, and
 * unreadable XML makes StartSecurity throw. Each test uses its own program ID and deletes its
 * cache file and log in finally.
 */
using System;
using System.IO;
using System.Reflection;
using System.Threading;
using ConfigurationService.StandIn;
using Xunit;

namespace BRIDATOR.SecurityConfiguration.Tests
{
    public class SecureConfigurationTests
    {
        private const string Configuration =
            "<SecureBrowser><Configuration>" +
            "<ApplicationWhitelist>explorer.exe|EXCEL.EXE</ApplicationWhitelist>" +
            "<ProcessBlacklist>TeamViewer.exe</ProcessBlacklist>" +
            "<ExitList>VirtualBox.exe</ExitList>" +
            "<Options>22</Options>" + // 2 virtual machines, 4 non-admin, 16 exit if an application is not paused
            "<SecurityLevel>3</SecurityLevel><Interval>500</Interval>" +
            "</Configuration></SecureBrowser>";

        /// <summary>The secret the client signs with; the service stand-in is given the same.</summary>
        private static string Salt
        {
            // Reflection is needed because SALT is a private static field; if the field were
            // renamed, GetField would return null and this getter would throw a
            // NullReferenceException.
            get { return (string)typeof(SecureConfiguration).GetField("SALT", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null); }
        }

        /// <summary>The cache file SecureConfiguration keeps beside its assembly (not its shadow copy).</summary>
        private static string CachePath(long programId)
        {
            // CodeBase gives the location the assembly was loaded from, rather than its shadow
            // copy, as a file URI; LocalPath turns that into a file path.
            string assembly = new Uri(typeof(SecureConfiguration).Assembly.CodeBase).LocalPath;
            // For program 9101 this is 9101_ENU_config.xml, where ENU is the language passed in
            // Start.
            return Path.Combine(Path.GetDirectoryName(assembly), programId + "_ENU_config.xml");
        }

        /// <summary>
        /// Builds SecureConfiguration as the browser window does and starts security as the main
        /// form, on a thread of its own: a failure path shows a message box and would block.
        /// </summary>
        private static SecureConfiguration Start(string url, long programId, string securityLog)
        {
            // The first message callback discards its text and the second writes to standard
            // error, so those messages show in the test output.
            var security = new SecureConfiguration(url, "AGENT", programId, "QA", "", 0, 0,
                message => { }, message => Console.Error.Write(message), "ENU");
            security.SetLoggingPath(securityLog);
            // The extra entry is appended to the service's whitelist, as the later
            // "|TestHarness.exe" ending shows.
            security.SetAdditionalWhiteLists("TestHarness.exe");
            Exception failure = null;
            var thread = new Thread(() =>
            {
                // The handle passed here is what the security log later echoes as "SecureSystem:
                // window 4242".
                try { security.StartSecurity(true, new IntPtr(4242)); }
                catch (Exception ex) { failure = ex; }
            }) { IsBackground = true };
            thread.Start();
            // Joining with a timeout turns a hang, such as a waiting message box, into a failed
            // assertion.
            Assert.True(thread.Join(TimeSpan.FromSeconds(60)), "StartSecurity did not return (a message box?)");
            if (failure != null)
                throw new Exception("StartSecurity failed", failure);
            return security;
        }

        [Fact]
        public void StartSecurity_ConfiguresTheEngineFromTheServiceAndStopSecurityRestores()
        {
            long programId = 9101;
            string securityLog = Path.GetTempFileName();
            try
            {
                SecureConfiguration security;
                // The service is disposed as soon as StartSecurity returns, so the checks below
                // see only what the engine and the cache already hold.
                using (var service = new ConfigurationWebService(0, Salt, Configuration))
                    security = Start(service.Url, programId, securityLog);

                TestSecurity engine = security._testSecurity;
                Assert.True(engine.IsSecurityEnabled);
                Assert.Equal("explorer.exe|EXCEL.EXE|TestHarness.exe", engine.WhitelistOverride);
                Assert.Equal("TeamViewer.exe", engine.BlacklistOverride);
                Assert.Equal("VirtualBox.exe", engine.ExitlistOverride);
                // Options 22 is 2 + 4 + 16, which turns on exactly these three flags; the
                // remaining exit flags and ScriptActivated stay false.
                Assert.True(engine.AllowVirtualMachine);
                Assert.True(engine.AllowNonAdmin);
                Assert.True(engine.ExitIfApplicationNotPaused);
                Assert.False(engine.ExitIfBlacklistNotPaused);
                Assert.False(engine.ExitIfCtrlAltDel);
                Assert.False(engine.ScriptActivated);
                // The cache file ends with the configuration XML exactly as served, and may begin
                // with other text.
                Assert.EndsWith(Configuration, File.ReadAllText(CachePath(programId)));

                // StopSecurity turns the engine off and writes RestoreSystem to the security log,
                // as checked below.
                security.StopSecurity();

                Assert.False(engine.IsSecurityEnabled);
                string log = File.ReadAllText(securityLog);
                Assert.Contains("SecureSystem: window 4242", log);
                Assert.Contains("RestoreSystem", log);
            }
            finally
            {
                File.Delete(securityLog);
                File.Delete(CachePath(programId));
            }
        }

        [Fact]
        public void StartSecurity_WithoutTheService_LoadsTheCachedConfiguration()
        {
            long programId = 9102;
            string securityLog = Path.GetTempFileName();
            try
            {
                string url;
                using (var service = new ConfigurationWebService(0, Salt, Configuration))
                {
                    url = service.Url;
                    // This first start, made while the service is up, is only there to write the
                    // cache file.
                    Start(url, programId, securityLog);
                }
                Assert.True(File.Exists(CachePath(programId)));

                // The service is gone: https, then http, fail to connect, and the cache is read.
                SecureConfiguration security = Start(url, programId, securityLog);

                // These values match the served XML even though the service is gone, so they were
                // read from the cache the first start wrote.
                TestSecurity engine = security._testSecurity;
                Assert.True(engine.IsSecurityEnabled);
                Assert.Equal("explorer.exe|EXCEL.EXE|TestHarness.exe", engine.WhitelistOverride);
                Assert.True(engine.AllowNonAdmin);
                Assert.True(engine.ExitIfApplicationNotPaused);
            }
            finally
            {
                File.Delete(securityLog);
                File.Delete(CachePath(programId));
            }
        }

        [Fact]
        public void StartSecurity_WithAConfigurationItCannotRead_Fails()
        {
            long programId = 9103;
            string securityLog = Path.GetTempFileName();
            try
            {
                // This XML has no Configuration element, and program 9103 has no earlier cache to
                // fall back on, so StartSecurity throws and Start rethrows it wrapped.
                using (var service = new ConfigurationWebService(0, Salt, "<SecureBrowser />"))
                    Assert.Throws<Exception>(() => Start(service.Url, programId, securityLog));
            }
            finally
            {
                File.Delete(securityLog);
                File.Delete(CachePath(programId));
            }
        }
    }
}
