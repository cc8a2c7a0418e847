using System;

namespace iExplorer
{
    /// <summary>
    /// Runs code on the UI thread: Start posts it, Run waits for it. Without a running
    /// application (no dispatcher) the code runs on the calling thread.
    /// </summary>
    public static class Invoker
    {
        public static void Start(Action action)
        {
            if (!OnDispatcher(action, false)) action();
        }

        public static void Run(Action action)
        {
            if (!OnDispatcher(action, true)) action();
        }

        /// <summary>
        /// False when there is no application dispatcher (or no WPF at all), or when the caller
        /// already is on the UI thread and waits.
        /// </summary>
        private static bool OnDispatcher(Action action, bool wait)
        {
            try { return Dispatch(action, wait); }
            catch (Exception e) when (e is TypeLoadException || e is System.IO.FileNotFoundException) { return false; }
        }

        private static bool Dispatch(Action action, bool wait)
        {
            var dispatcher = System.Windows.Application.Current?.Dispatcher;
            if (dispatcher == null || (wait && dispatcher.CheckAccess())) return false;
            if (wait) dispatcher.Invoke(action);
            else dispatcher.BeginInvoke(action);
            return true;
        }
    }
}
