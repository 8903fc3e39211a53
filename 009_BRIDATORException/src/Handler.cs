/*
 * Writes entries to a Windows event log, either from a given message or from an exception and its
 * chain of inner exceptions. The exception overloads turn the chain into text, may add a title in
 * front, and then pass it to the matching plain-message overload. That overload opens an EventLog
 * for the given log, machine and source and writes one entry.
 */
using System;
using System.Diagnostics;
using System.Text;

namespace BRIDATOR.Exception
{
    public class Handler
    {
        private static void buildExceptionMessage(StringBuilder exceptionMessage, System.Exception ex)
        {
            // A null exception ends the recursion, so a null ex gives an empty message.
            if (ex == null) return;
            // Recursing before appending puts the innermost exception first, so an A wrapping B
            // gives B's message and stack, then A's.
            buildExceptionMessage(exceptionMessage, ex.InnerException);
            exceptionMessage.Append("\r\n\r\n");
            exceptionMessage.Append(ex.Message);
            exceptionMessage.Append("\r\n\r\n");
            exceptionMessage.Append("Call Stack:");
            exceptionMessage.Append("\r\n\r\n");
            exceptionMessage.Append(ex.StackTrace);
        }

        public static void Log(string message, string sourceName, string logName, string machineName, EventLogEntryType entryType, Int32 eventID,
            Int16 category, byte[] rawData)
        {
            // Each call opens its own EventLog, and the using block disposes it right after the
            // single write.
            using (var eveLog = new EventLog(logName, machineName, sourceName))
            {
                eveLog.WriteEntry(message, entryType, eventID, category, rawData);
            }
        }

        public static void Log(string message, string sourceName, string logName, string machineName, EventLogEntryType entryType, Int32 eventID)
        {
            using (var eveLog = new EventLog(logName, machineName, sourceName))
            {
                eveLog.WriteEntry(message, entryType, eventID);
            }
        }

        public static void Log(System.Exception ex, string referenceOrTitle, string sourceName, string logName, string machineName, EventLogEntryType entryType, Int32 eventID)
        {
            var message = new StringBuilder();
            buildExceptionMessage(message, ex);

            // With a null or empty title there is no prefix; otherwise the text reads "title: "
            // followed by the built text, which starts with a blank-line pair.
            if (!String.IsNullOrEmpty(referenceOrTitle))
            {
                Log(referenceOrTitle + ": " + message.ToString(), sourceName, logName, machineName, entryType, eventID);
            }
            else
            {
                Log(message.ToString(), sourceName, logName, machineName, entryType, eventID);
            }
        }

        /// <summary>
        /// Works like the overload above, but also passes the category and raw data through.
        /// </summary>
        public static void Log(System.Exception ex, string referenceOrTitle, string sourceName, string logName, string machineName, EventLogEntryType entryType, Int32 eventID,
            Int16 category, byte[] rawData)
        {
            var message = new StringBuilder();
            buildExceptionMessage(message, ex);

            if (!String.IsNullOrEmpty(referenceOrTitle))
            {
                Log(referenceOrTitle + ": " + message.ToString(), sourceName, logName, machineName, entryType, eventID, category, rawData);
            }
            else
            {
                Log(message.ToString(), sourceName, logName, machineName, entryType, eventID, category, rawData);
            }
        }


    }
}
