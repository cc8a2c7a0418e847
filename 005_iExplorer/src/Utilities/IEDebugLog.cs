using System;
using System.Diagnostics;

namespace iExplorer
{
    /// <summary>
    /// The program's debug log; files import it as LOG. Lines go to the trace listeners, so a
    /// FileLogger started by the application also receives them.
    /// </summary>
    public static class IEDebugLog
    {
        public static void Log(string message) => Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + message);

        public static void Log(string format, params object[] args) => Log(string.Format(format, args));
    }
}
