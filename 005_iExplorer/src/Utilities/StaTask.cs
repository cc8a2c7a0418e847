using System;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;

namespace iExplorer.SUtilities
{
    /// <summary>
    /// Tasks whose work runs on a single-threaded-apartment thread (what WPF's document and XPS
    /// writers need), for exports that run in the background.
    /// </summary>
    public static class StaTask
    {
        /// <summary>
        /// A task, not yet started, that runs action on a new STA thread and waits for it; an
        /// exception of the action faults the task.
        /// </summary>
        public static Task CreateNew(Action action)
        {
            return new Task(() =>
            {
                ExceptionDispatchInfo error = null;
                var thread = new Thread(() =>
                {
                    try { action(); }
                    catch (Exception e) { error = ExceptionDispatchInfo.Capture(e); }
                });
                thread.SetApartmentState(ApartmentState.STA);
                thread.IsBackground = true;
                thread.Start();
                thread.Join();
                error?.Throw();
            });
        }
    }
}
