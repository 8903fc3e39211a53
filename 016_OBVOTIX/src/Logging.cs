/*
 * Static entry point that routes session messages to file loggers, a JSON web logger and an XML
 * last-error file. Nothing goes to the session files until resultId is non-zero: the first call
 * after that creates the matching Logger, named after the id at that moment, and keeps it until
 * DisposeLogs clears the field. Driver and activity messages are also posted through LogWeb,
 * tagged with the innermost scope pushed by AddScope and with webLogType. LogError parses a
 * structured error string into attributes of an error element saved as {resultId}.lasterror.
 * Failures while queueing a message or saving the error file are caught and ignored.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Diagnostics;
using System.Xml;
using System.Xml.Serialization;
using Newtonsoft.Json;

namespace OBVOTIX
{
    public static class Logging
    {
        /// <summary>
        /// Sits under the application base folder; Logger and LogError both build their file paths
        /// from it.
        /// </summary>
        internal static string loggingPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "working");
        /// <summary>
        /// Zero means no session: the session logs, the web logger and the .lasterror file are
        /// created only once this holds a non-zero value.
        /// </summary>
        internal static Int64 resultId = 0;
        static string webLogPath = string.Empty;
        internal static string WebLogPath
        {
            get { return webLogPath; }
            // Forwarding to an existing web logger lets the endpoint change after it is created,
            // and a non-empty value also re-enables a web logger that stopped after a 404.
            set
            {
                webLogPath = value;
                if (webLog != null)
                    webLog.WebPath = webLogPath;
            }
        }

        static Logger driverLog = null;
        static Logger candidateDriverLog = null;
        static Logger activityLog = null;
        static WebLogger webLog = null;

        /// <summary>
        /// Covers the three file loggers only; the web logger is not flushed here.
        /// </summary>
        public static void FlushLogs()
        {
            if (candidateDriverLog != null) candidateDriverLog.Flush();
            if (driverLog != null) driverLog.Flush();
            if (activityLog != null) activityLog.Flush();
        }
        public static void DisposeLogs()
        {
            // Flushing first waits for each file logger's worker to go idle; nulling each field
            // afterwards lets the next message create fresh files under the resultId current at
            // that time.
            FlushLogs();
            if (candidateDriverLog != null)
            {
                candidateDriverLog.Dispose();
                candidateDriverLog = null;
            }
            if (driverLog != null)
            {
                driverLog.Dispose();
                driverLog = null;
            }
            if (activityLog != null)
            {
                activityLog.Dispose();
                activityLog = null;
            }
            if (webLog != null)
            {
                webLog.Dispose();
                webLog = null;
            }
        }
        /// <summary>
        /// Returns an empty string, not the Logger placeholder text, when no activity log exists
        /// yet.
        /// </summary>
        internal static string GetActivityLog()
        {
            if (activityLog != null)
                return activityLog.GetLog();
            else
                return string.Empty;
        }
        internal static string GetCandidateDriverLog()
        {
            if (candidateDriverLog != null)
                return candidateDriverLog.GetLog();
            else
                return string.Empty;
        }
        /// <summary>
        /// Only the top entry is read, as the scope of each web message.
        /// </summary>
        static Stack<string> webLogScope = new Stack<string>();
        internal static string webLogType = string.Empty;
        internal static void AddScope(string scope)
        {
            webLogScope.Push(scope);
        }
        /// <summary>
        /// Pops down to the first entry equal to scope and drops it together with everything pushed
        /// after it, so for A, B, C with C on top, removing B leaves A. If nothing matches, every
        /// popped entry is pushed back, and building from tmp restores the old order because
        /// enumerating tmp yields them bottom first.
        /// </summary>
        internal static void RemoveScope(string scope)
        {
            if (webLogScope.Count > 0)
            {
                var tmp = new Stack<string>();
                var found = false;
                do
                {
                    var s = webLogScope.Pop();
                    if (s == scope)
                        found = true;
                    else tmp.Push(s);
                }
                while (!found && webLogScope.Count > 0);
                if (!found)
                    webLogScope = new Stack<string>(tmp);
            }
        }
        private static void LogWeb(string message)
        {
            var scope = string.Empty;
            if (webLogScope.Count > 0)
                scope = webLogScope.Peek();
            var wd = new WebData
            {
                examSessionId = resultId,
                scope = scope,
                type = webLogType,
                data = message
            };
            // Unlike LogWebStart, this creates the web logger even when WebLogPath is empty; such
            // a logger marks its path invalid and discards messages without sending them.
            if (webLog == null)
            {
                if (resultId != 0)
                    webLog = new WebLogger(WebLogPath);
            }
            if (webLog != null)
            {
                // Indented JSON whose keys are the WebData property names as written:
                // examSessionId, scope, type and data.
                var serializedMessage = JsonConvert.SerializeObject(wd, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings
                {
                    ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                });
                try
                {
                    webLog.Log(serializedMessage);
                }
                catch
                {
                }
            }
        }
        public static void LogWebStart(string candidateId, string container, string form, string language)
        {
            // The start record adds candidate, container, form and language, uses the fixed scope
            // Start and text Starting exam, and ignores the scope stack and webLogType.
            var wsd = new WebStartData 
            {
                examSessionId = resultId,
                candidateId = candidateId,
                container = container,
                form = form,
                language = language,
                scope = "Start",
                type = "",
                data = "Starting exam"
            };
            if (webLog == null)
            {
                if (resultId != 0 && !string.IsNullOrEmpty(WebLogPath))
                    webLog = new WebLogger(WebLogPath);
            }
            if (webLog != null)
            {
                var serializedMessage = JsonConvert.SerializeObject(wsd, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings
                {
                    ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                });
                try
                {
                    webLog.Log(serializedMessage);
                }
                catch
                {
                }
            }
        }
        public static void LogActivity(string message)
        {
            if (activityLog == null)
            {
                // The file is named after the id at first creation; if resultId changes later,
                // messages keep going to this file until DisposeLogs.
                if (resultId != 0)
                    activityLog = new Logger(string.Format("{0}.activitylog", resultId));
            }
            if (activityLog != null)
            {
                try
                {
                    activityLog.Log(message);
                }
                catch
                {
                }
            }
            else
                LogDriver(string.Format("Activity Log Not Yet Active - {0}", message));

            LogWeb(message);
        }
        /// <summary>
        /// Prefers the per-session driver log. The shared OBVOTIX.Driver.log is used only while
        /// the session log is null, yet it is also created only when resultId is non-zero, so with
        /// resultId 0 the message only reaches LogWeb.
        /// </summary>
        public static void LogDriver(string message)
        {
            // Same lazy rule as the activity log, giving {resultId}.driverlog.
            if (candidateDriverLog == null)
            {
                if (resultId != 0)
                {
                    candidateDriverLog = new Logger(string.Format("{0}.driverlog", resultId));
                }
            }
            if (candidateDriverLog != null)
                try
                {
                    candidateDriverLog.Log(message);
                }
                catch
                {
                }
            else
            {
                if (driverLog == null)
                {
                    if (resultId != 0)
                    {
                        driverLog = new Logger(string.Format("OBVOTIX.Driver.log"));
                    }
                }
                if (driverLog != null)
                    try
                    {
                        driverLog.Log(message);
                    }
                    catch
                    {
                    }
            }

            // Sent to the web log whether or not a file logger took the message.
            LogWeb(message);
        }
        private static string RemoveInvalidXmlChars(string text)
        {
            // XmlConvert.IsXmlChar tests single chars, so control characters and each half of a
            // surrogate pair are removed and characters outside the Basic Multilingual Plane
            // disappear from the attribute values.
            var validXmlChars = text.Where(ch => XmlConvert.IsXmlChar(ch)).ToArray();
            return new string(validXmlChars);
        }
        public static void LogError(string message)
        {
            // The raw message goes to LogDriver with an Error prefix whatever resultId is; only
            // the error file depends on a non-zero id.
            LogDriver(string.Format("Error - {0}", message));
            if (resultId != 0)
            {
                var errorFilename = Path.Combine(loggingPath, string.Format("{0}.lasterror", resultId));
                try
                {
                    // An earlier error file is removed before parsing begins.
                    File.Delete(errorFilename);
                }
                catch
                {
                }

                var xdoc = new XmlDocument();
                xdoc.LoadXml("<error />");
                var url = "";
                // Expected shape is code: "E1", items: "q3", location, line, url and msg labels in
                // that order, each value closed by a quote, comma and space, with msg running to
                // the end; endoffset is where the next label search starts, so labels are found
                // only in this order. For code: "E1", items: "q3", msg: "bad" the code spans 7 to
                // 9, the search resumes at 12, items is read from 20 to 22 and msg from 31 up to
                // the final quote.
                if (message.StartsWith("code: \"", StringComparison.Ordinal))
                {
                    int offset = 7;
                    int endoffset = message.IndexOf("\", ", offset, StringComparison.Ordinal);
                    // An empty code value leaves endoffset at 7 with no code attribute, and a
                    // missing terminator also restarts the later searches at 7.
                    if (endoffset > offset)
                    {
                        xdoc.DocumentElement.SetAttribute("code", RemoveInvalidXmlChars(message.Substring(offset, endoffset - offset)));
                        endoffset += 3;
                    }
                    else if (endoffset < 0)
                        endoffset = offset;
                    offset = message.IndexOf("items: \"", endoffset, StringComparison.Ordinal);
                    if (offset == -1)
                    {
                        offset = message.IndexOf("items*: \"", endoffset, StringComparison.Ordinal);
                        // The starred label is one character longer, hence 9 rather than 8; a
                        // failed search stays at -1 and fails the check below because endoffset is
                        // at least 7 here.
                        if (offset >= endoffset)
                            offset += 9;
                    }
                    else offset += 8;
                    if (offset >= endoffset)
                    {
                        endoffset = message.IndexOf("\", ", offset, StringComparison.Ordinal);
                        // Without a closing quote, comma and space the value runs to the last
                        // character but one; Math.Max keeps the length from going negative when
                        // the label ends the message.
                        if (endoffset < 0) endoffset = Math.Max(offset, message.Length - 1);
                        xdoc.DocumentElement.SetAttribute("items", RemoveInvalidXmlChars(message.Substring(offset, endoffset - offset)));
                        // Math.Min keeps the next search start inside the string when the value
                        // ran to the end.
                        endoffset = Math.Min(endoffset + 3, message.Length);
                    }
                    offset = message.IndexOf("location: \"", endoffset, StringComparison.Ordinal);
                    if (offset == -1)
                    {
                        offset = message.IndexOf("location*: \"", endoffset, StringComparison.Ordinal);
                        if (offset >= endoffset)
                            offset += 12;
                    }
                    else offset += 11;
                    if (offset >= endoffset)
                    {
                        endoffset = message.IndexOf("\", ", offset, StringComparison.Ordinal);
                        if (endoffset < 0) endoffset = Math.Max(offset, message.Length - 1);
                        xdoc.DocumentElement.SetAttribute("location", RemoveInvalidXmlChars(message.Substring(offset, endoffset - offset)));
                        endoffset = Math.Min(endoffset + 3, message.Length);
                    }
                    offset = message.IndexOf("line: \"", endoffset, StringComparison.Ordinal);
                    if (offset >= endoffset)
                    {
                        offset += 7;
                        endoffset = message.IndexOf("\", ", offset, StringComparison.Ordinal);
                        if (endoffset < 0) endoffset = Math.Max(offset, message.Length - 1);
                        xdoc.DocumentElement.SetAttribute("line", RemoveInvalidXmlChars(message.Substring(offset, endoffset - offset)));
                        endoffset = Math.Min(endoffset + 3, message.Length);
                    }
                    offset = message.IndexOf("url: \"", endoffset, StringComparison.Ordinal);
                    if (offset >= endoffset)
                    {
                        offset += 6;
                        endoffset = message.IndexOf("\", ", offset, StringComparison.Ordinal);
                        if (endoffset < 0) endoffset = Math.Max(offset, message.Length - 1);
                        // Kept raw at this point; invalid characters are filtered only when the
                        // url attribute is set, and the literal undefined becomes empty.
                        url = message.Substring(offset, endoffset - offset);
                        if (url.Equals("undefined", StringComparison.Ordinal))
                            url = string.Empty;
                        endoffset = Math.Min(endoffset + 3, message.Length);
                    }
                    offset = message.IndexOf("msg: \"", endoffset, StringComparison.Ordinal);
                    if (offset >= endoffset)
                    {
                        offset += 6;
                        // msg is taken as everything after its label except the message's last
                        // character.
                        var msg = message.Substring(offset, message.Length - offset - 1);
                        // The first line break, CRLF tried before LF, splits the text: the first
                        // line becomes msg and the remainder replaces any url value, each cut to
                        // 1000 characters, so msg text bad, CRLF, at f gives msg bad and url at f.
                        var stack = msg.IndexOf("\r\n", 0, StringComparison.Ordinal);
                        if (stack == -1)
                        {
                            stack = msg.IndexOf("\n", 0, StringComparison.Ordinal);
                            if (stack >= 0)
                            {
                                endoffset = stack;
                                stack++;
                            }
                        }
                        else
                        {
                            endoffset = stack;
                            stack = stack + 2;
                        }

                        if (stack >= 0)
                        {
                            url = msg.Substring(stack);
                            if (url.Length > 1000)
                                url = url.Substring(0, 1000);
                            msg = msg.Substring(0, endoffset);
                            if (msg.Length > 1000)
                                msg = msg.Substring(0, 1000);
                            xdoc.DocumentElement.SetAttribute("msg", RemoveInvalidXmlChars(msg));
                        }
                        else
                        {
                            // With no line break msg is stored whole, without the 1000-character
                            // limit.
                            xdoc.DocumentElement.SetAttribute("msg", RemoveInvalidXmlChars(msg));
                        }
                    }

                    // url is always written in this branch, empty when neither a url label nor
                    // trailing text was found; code, items, location, line and msg appear only
                    // when their label was found.
                    xdoc.DocumentElement.SetAttribute("url", RemoveInvalidXmlChars(url));
                }
                else
                {
                    // Messages not in the structured form get code 9000, msg holding the whole
                    // text, and every other attribute present but empty.
                    xdoc.DocumentElement.SetAttribute("code", "9000");
                    xdoc.DocumentElement.SetAttribute("msg", RemoveInvalidXmlChars(message));
                    xdoc.DocumentElement.SetAttribute("url", "");
                    xdoc.DocumentElement.SetAttribute("items", "");
                    xdoc.DocumentElement.SetAttribute("location", "");
                    xdoc.DocumentElement.SetAttribute("line", "");
                }

                try
                {
                    // Deleted again just before saving; failures of either step are ignored, so
                    // the call can end with no error file at all.
                    File.Delete(errorFilename);
                }
                catch
                {
                }
                try
                {
                    xdoc.Save(errorFilename);
                }
                catch
                {
                }
            }
        }
    }
}
