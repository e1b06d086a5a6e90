/*
 * Writes diagnostic entries to the Windows Application event log under the source name held in
 * appName. Each method opens its own EventLog, formats "title: msg" and writes it with an entry
 * type: logDebug and logInfo both use Information, logError and logException use Error, and
 * logWarning uses Warning. Any exception while logging is swallowed, so a log call never throws
 * into encoding or parsing.
 */
using System.Diagnostics;

namespace P400DORMENEX
{
  class ECRLogger
  {
    static string appName = "ECRT1000";

    public static void logDebug(string title, string msg)
    {
      try
      {
        using (EventLog eventLog = new EventLog("Application"))
        {
          eventLog.Source = appName;
          eventLog.WriteEntry(string.Format("{0}: {1}", title, msg), EventLogEntryType.Information);
        }
      }
      catch(System.Exception) 
      { }
    }

    public static void logInfo(string title, string msg)
    {
      try
      {
        using (EventLog eventLog = new EventLog("Application"))
        {
          eventLog.Source = appName;
          eventLog.WriteEntry(string.Format("{0}: {1}", title, msg), EventLogEntryType.Information);
        }
      }
      catch (System.Exception)
      { }
    }

    public static void logError(string title, string msg)
    {
      try
      {
        using (EventLog eventLog = new EventLog("Application"))
        {
          eventLog.Source = appName;
          eventLog.WriteEntry(string.Format("{0}: {1}", title, msg), EventLogEntryType.Error);
        }
      }
      catch (System.Exception)
      { }
    }

    public static void logWarning(string title, string msg)
    {
      try
      {
        using (EventLog eventLog = new EventLog("Application"))
        {
          eventLog.Source = appName;
          eventLog.WriteEntry(string.Format("{0}: {1}", title, msg), EventLogEntryType.Warning);
        }
      }
      catch (System.Exception)
      { }
    }

    public static void logException(string title, System.Exception ex)
    {
      try
      {
        using (EventLog eventLog = new EventLog("Application"))
        {
          eventLog.Source = appName;
          // The stack trace is written after the message, separated from it by a blank line.
          eventLog.WriteEntry(string.Format("{0}: {1}\n\n{2}", title, ex.Message, ex.StackTrace), EventLogEntryType.Error);
        }
      }
      catch (System.Exception)
      { }
    }

  }
}
