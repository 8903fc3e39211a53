/*
 * Writes log lines to a named file under Logging.loggingPath from the background worker of
 * ThreadedLogger, and can read the whole file back. Log calls only queue messages; AsyncLogMessage
 * later appends each one as UTF-16 text with a timestamp, and GetLog waits on Flush before opening
 * the file for reading.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Globalization;

namespace OBVOTIX
{
    public class Logger : ThreadedLogger
    {
        string _logFile = string.Empty;
        public Logger(string filename)
        {
            // The name is joined to the working folder once, so a later change to
            // Logging.loggingPath does not move this log.
            _logFile = Path.Combine(Logging.loggingPath, filename);
        }
        private void LogMessage(string message)
        {
        }
        public string GetLog()
        {
            string contents = ".. Empty Log ..";
            try
            {
                LogMessage("Before Flush");
                Flush();
                LogMessage("After Flush");
                if (File.Exists(_logFile))
                {
                    LogMessage(string.Format("Open {0}", _logFile));
                    // ReadWrite sharing lets the read open succeed while the writer holds the file
                    // for append with FileShare.Read, and the reader uses the same UTF-16 encoding
                    // as the writer.
                    using (var fs = new FileStream(_logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        using (var sr = new StreamReader(fs, Encoding.Unicode))
                        {
                            LogMessage("Before Read");
                            contents = sr.ReadToEnd();
                            LogMessage("After Read");
                        }
                    }
                    LogMessage(string.Format("Close {0}", _logFile));
                    if (String.IsNullOrWhiteSpace(contents)) contents = ".. Empty Log ..";
                }
            }
            catch (Exception ex)
            {
                // Failures are returned as text rather than thrown, using the inner exception's
                // message when there is one.
                contents = "Error retrieving log: " + (ex.InnerException ?? ex).Message;
            }
            return contents;
        }
        protected override void AsyncLogMessage(string message)
        {
            // Each attempt that throws sleeps 10 ms and tries again until about 100 ms have passed
            // since the first try; after that the message is dropped and the caller is not told.
            var start = DateTime.UtcNow;
            var saved = false;
            do
            {
                try
                {
                    using (var fs = new FileStream(_logFile, FileMode.Append, FileAccess.Write, FileShare.Read))
                    {
                        using (var sw = new StreamWriter(fs, Encoding.Unicode))
                        {
                            // The timestamp is local time as month/day/year with a 24-hour clock,
                            // formatted with the invariant culture so it does not follow the
                            // machine's regional settings.
                            sw.WriteLine("{0} - {1}", DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture), message);
                        }
                        saved = true;
                    }
                }
                catch
                {
                    Thread.Sleep(10);
                }
            }
            while (!saved && (DateTime.UtcNow - start).TotalMilliseconds < 100);
        }
    }
}
