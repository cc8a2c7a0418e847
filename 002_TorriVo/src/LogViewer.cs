using System;
using System.Text;

namespace TorriVo
{
    /// <summary>Levels for LogViewer.LogEvent: a lower value is more serious.</summary>
    public enum LogLevel { Crit = 0, ERROR = 1, IE_ERROR = 2 }

    /// <summary>Kinds of event for LogViewer.LogEvent.</summary>
    public enum EventType { Error = 1 }

    /// <summary>Kinds of entry for LogViewer.LogEvent.</summary>
    public enum LogType { Error = 1, Detailed = 3 }

    /// <summary>Kinds of entry for LogViewer.LogEvent.</summary>
    public enum LogEntryType { Abnormal = 1, Normal = 2 }

    /// <summary>Categories of entry; callers hand them to LogViewer.LogEvent as int levels.</summary>
    public enum LogCategory { Critical = 0, Warning = 2, Debug = 3 }

    /// <summary>
    /// The program's event log. Every event is kept in memory (the crash reporter copies the whole
    /// log into its Event Log tab); an event whose level is at or below consoleOutputLevel is also
    /// written to the console. Level 0 is the most serious; -1 writes nothing to the console.
    /// </summary>
    public class LogViewer
    {
        /// <summary>Kinds of entry for LogEvent.</summary>
        public enum LogEventType { DragDrop = 2 }

        /// <summary>The level of an event logged without one.</summary>
        public const int DefaultLevel = 2;

        public static int consoleOutputLevel = -1;

        private static LogViewer sharedInstanceObject = null;
        private readonly StringBuilder eventLog = new StringBuilder();

        public static LogViewer SharedInstance
        {
            get
            {
                if (sharedInstanceObject == null)
                {
                    sharedInstanceObject = new LogViewer();
                }

                return sharedInstanceObject;
            }
        }

        /// <summary>The whole log, one event a line: time, level and text.</summary>
        public String EventLogText()
        {
            lock (eventLog)
            {
                return eventLog.ToString();
            }
        }

        private void addEvent(int level, String kind, String message)
        {
            String line = String.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2}", DateTime.Now, kind, message);
            lock (eventLog)
            {
                eventLog.AppendLine(line);
            }
            if (level <= consoleOutputLevel)
                Console.WriteLine(line);
        }

        public static void LogEvent(String message)
        {
            LogEvent(DefaultLevel, message);
        }

        public static void LogEvent(int level, String message)
        {
            SharedInstance.addEvent(level, level.ToString(), message);
        }

        /// <summary>Logs at the level that the value of the kind gives, under the kind's name.</summary>
        public static void LogEvent(Enum kind, String message)
        {
            SharedInstance.addEvent(Convert.ToInt32(kind), kind.ToString(), message);
        }

        public static void LogException(Exception e)
        {
            LogEvent(0, e.ToString());
        }
    }
}
