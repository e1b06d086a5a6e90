/*
 * Writes diagnostic text to the Windows "Application" event log under one fixed source name. The
 * error and exception methods log as errors; the debug and info methods both log as information.
 * Every write is wrapped in a catch-all, so a logging failure never reaches the caller.
 */
using System;
using System.Diagnostics;

namespace ELVERIA
{
    internal class ECRLogger
    {
        /// <summary>
        /// Every entry is written under this source name.
        /// </summary>
        private static string appName = "ECRT1000";

        public static void logDebug(string title, string msg) {
            try
            {
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = appName;
                    // Any failure here, such as the source not being usable, is swallowed by the
                    // catch below.
                    eventLog.WriteEntry(String.Format("{0}: {1}", title, msg), EventLogEntryType.Information);
                }
            }
            catch
            {
                // Logger is not working.
            }
        }

        public static void logInfo(string title, string msg)
        {
            try
            {
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = appName;
                    eventLog.WriteEntry(String.Format("{0}: {1}", title, msg), EventLogEntryType.Information);
                }
            }
            catch
            {
                // Logger is not working.
            }
        }

        public static void logError(string title, string msg)
        {
            try
            {
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = appName;
                    eventLog.WriteEntry(String.Format("{0}: {1}", title, msg), EventLogEntryType.Error);
                }
            }
            catch
            {
                // Logger is not working.
            }
        }
        public static void logException(string title, Exception ex)
        {
            try
            {
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = appName;
                    // The message and the stack trace are separated by a blank line.
                    eventLog.WriteEntry(String.Format("{0}: {1}\n\n{2}", title, ex.Message, ex.StackTrace), EventLogEntryType.Error);
                }
            }
            catch
            {
                // Logger is not working.
            }
        }

    }

}
