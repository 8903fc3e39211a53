/*
 * Logs a nested exception through Handler.Log into a file-based Mono event log in a fresh
 * temporary folder. It then reads the single entry file and checks the entry's prefix, its source,
 * and that the inner exception's message comes before the outer one's.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace BRIDATOR.Exception.Tests
{
    public class HandlerTests
    {
        [Fact]
        public void ExceptionIsRecordedInTheEventLogWithItsInnerException()
        {
            // Mono keeps event-log entries in files under this folder; it reads the variable whenever an EventLog is made.
            string store = Path.Combine(Path.GetTempPath(), "eventlog-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + store);
            var ex = new InvalidOperationException("outer failure", new ArgumentException("inner cause"));

            // As VELTADOR's Utility.LogException calls it.
            Handler.Log(ex, "ProcessRequest (START)", "VELTADOR", "Application", Environment.MachineName, EventLogEntryType.Error, 1001);

            // Single fails the test unless exactly one entry file was written under the
            // Application log folder.
            string entry = File.ReadAllText(Directory.GetFiles(Path.Combine(store, "Application"), "*.log").Single());
            Assert.Contains("ProcessRequest (START): ", entry);
            // With 0 as the lower bound, this also fails when the inner message is missing,
            // because IndexOf then gives -1.
            Assert.InRange(entry.IndexOf("inner cause"), 0, entry.IndexOf("outer failure"));
            Assert.Contains("Source: VELTADOR", entry);
            Directory.Delete(store, true);
        }
    }
}
