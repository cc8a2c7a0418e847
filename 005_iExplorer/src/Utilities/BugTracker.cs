using System;
using System.Diagnostics;
using SharpRaven.Data;

namespace iExplorer.Utilities
{
    /// <summary>
    /// Records errors and warnings that the program reports, with their level and extra data.
    /// No report server can be reached from here, so each report goes to the program's log.
    /// </summary>
    public static class BugTracker
    {
        public static void CaptureException(Exception e, ErrorLevel level = ErrorLevel.Error, object extra = null)
            => CaptureException(e, null, level, extra);

        public static void CaptureException(Exception e, string message, ErrorLevel level = ErrorLevel.Error, object extra = null)
        {
            if (e == null) return;
            Write(level, (message != null ? message + ": " : "") + e, extra);
        }

        public static void CaptureMessage(string message, ErrorLevel level = ErrorLevel.Info, object extra = null)
            => Write(level, message, extra);

        /// <summary>
        /// Also called on the exception itself: ex.CaptureException(ErrorLevel.Warning).
        /// </summary>
        public static void CaptureException(this Exception e, ErrorLevel level) => CaptureException(e, null, level);

        private static void Write(ErrorLevel level, string text, object extra)
        {
            IEDebugLog.Log("[" + level + "] " + text + (extra != null ? " " + extra : ""));
        }
    }
}
