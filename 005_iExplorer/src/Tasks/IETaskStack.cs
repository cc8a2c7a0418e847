/*
 * Tracks IETask instances process-wide in static collections, with the SharedInstance singleton
 * raising the PropertyChanged events that feed busy indicators. Tasks without a queue are pushed
 * on Stack and popped once they and everything above them have ended; in each queue the head is
 * started, and a continuation on each member starts the next head when it ends. ActiveTasks,
 * guarded by locking the list itself, is swept of ended tasks every second, and derived properties
 * split it into children of the current user action and all other work.
 */
using Humanizer;
using Nito.AsyncEx;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace iExplorer.Tasks
{
    public class IETaskStack : System.ComponentModel.INotifyPropertyChanged
    {
        public static IETaskStack SharedInstance { get; } = new IETaskStack();

        public static ConcurrentStack<IETask> Stack { get; } = new ConcurrentStack<IETask>();

        public static ConcurrentQueue<IETask> QueueDataTransfer { get; } = new ConcurrentQueue<IETask>();
        public static ConcurrentQueue<IETask> QueueItunesImport { get; } = new ConcurrentQueue<IETask>();
        public static ConcurrentQueue<IETask> QueueUserActions { get; } = new ConcurrentQueue<IETask>();

        public static List<ConcurrentQueue<IETask>> Queues { get; } = new List<ConcurrentQueue<IETask>>
        {
            QueueDataTransfer, QueueItunesImport, QueueUserActions
        };

        public static List<IETask> ActiveTasks { get; } = new List<IETask>();
        private readonly List<Task> tasks = new List<Task>();

        public IETaskStack()
        {
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }

        private void removeTask(IETask t)
        {
            // Only the top is examined, so an ended task below a running one stays until those
            // above end: with A running on top of ended B, removing B pops nothing, and when A
            // ends, removing A pops A and then B.
            while (Stack.TryPeek(out IETask p) && (p == t || p.HasEnded))
            {
                Stack.TryPop(out p);
                if (p == t)
                    OnTaskStatusChanged();
            }
        }

        private void dequeueTask(IETask t, ConcurrentQueue<IETask> q)
        {
            // Locking the queue serializes this with enqueueTask so the two never inspect and
            // start the head at the same time.
            lock (q)
            {
                IETask p;
                // Drops the finished task and any ended ones behind it; when the queue empties,
                // TryPeek leaves p null, which the check below handles.
                while (q.TryPeek(out p) && (p == t || p.HasEnded))
                    q.TryDequeue(out p);

                if (p != null && p.Task.Status.Equals(TaskStatus.Created))
                {
                    try
                    {

                        p.Task.Start();
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine(e.Message);
                    }
                }
            }

            if (q == QueueUserActions)
            {
                OnPropertyChanged(nameof(ActiveUserAction));
                OnPropertyChanged(nameof(HasActiveUserAction));
                OnPropertyChanged(nameof(ShowsUserActionProgressBar));
            }
        }

        /// <summary>
        /// Due time 0 and a one-second period, using Humanizer's TimeSpan shorthand; the static
        /// field keeps the timer referenced so it keeps firing.
        /// </summary>
        static private Timer TimerObj = new Timer((o) => SharedInstance.RemoveCompletedTasks(), null, 0, (int)1.Seconds().TotalMilliseconds);

        /// <summary>
        /// The queue head is taken as the active user action; null when the queue is empty or the
        /// head is not a UserActionTask.
        /// </summary>
        public UserActionTask ActiveUserAction => QueueUserActions.TryPeek(out IETask t) ? t as UserActionTask : null;

        public bool HasActiveUserAction => ActiveUserAction != null;

        public static void RemoveTask(IETask t) => SharedInstance.removeTask(t);

        public static void DequeueTask(IETask t, ConcurrentQueue<IETask> q) => SharedInstance.dequeueTask(t, q);

        private void addTask(IETask t)
        {
            Stack.Push(t);

            // the task should be removed from state after it is done
            t.Task.ContinueWith(t2 =>
            {
                RemoveTask(t);
            });
            OnTaskStatusChanged();
        }

        private void enqueueTask(IETask t, ConcurrentQueue<IETask> q)
        {
            lock (q)
            {
                q.Enqueue(t);
                t.Task.ContinueWith(t2 =>
                {
                    DequeueTask(t, q);
                });

                // Only the head is started and only while still Created; a new task behind a
                // running one waits until dequeueTask starts it after the head ends.
                q.TryPeek(out IETask p);

                if (p.Task.Status != TaskStatus.Created) return;

                try
                {
                    p?.Task.Start();
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                }

                if (q == QueueUserActions)
                {
                    OnPropertyChanged(nameof(ActiveUserAction));
                    OnPropertyChanged(nameof(HasActiveUserAction));
                    OnPropertyChanged(nameof(ShowsUserActionProgressBar));
                }
            }
        }

        public static void AddTask(IETask t) => SharedInstance.addTask(t);

        public static void EnqueueTask(IETask t, ConcurrentQueue<IETask> q) => SharedInstance.enqueueTask(t, q);

        public void OnTaskStatusChanged()
        {
            OnPropertyChanged("ProgressRignVisibility");
            OnPropertyChanged(nameof(BusyMessage));
            OnPropertyChanged("ShowsProgressBar");
            OnPropertyChanged("ActiveProgressBarTask");
            OnPropertyChanged(nameof(ActiveUAChildBusyMessage));
            OnPropertyChanged(nameof(IsBusy));
        }

        private void RemoveCompletedTasks()
        {
            lock (IETaskStack.ActiveTasks)
            {
                // ToList snapshots the ended tasks before removal, since the list cannot be
                // changed while it is being enumerated.
                IETaskStack.ActiveTasks.Where(x => x.HasEnded).ToList().ForEach(x => IETaskStack.ActiveTasks.Remove(x));
            }
        }

        static public List<IETask> ActiveTasksSafeCopy
        {
            get
            {
                lock (IETaskStack.ActiveTasks)
                {
                    // Returns a copy taken under the lock so callers can enumerate it while Start
                    // and the sweep keep modifying the list.
                    return IETaskStack.ActiveTasks.ToList();
                }
            }
        }

        public List<IETask> ActiveUAChildTasks
        {
            get
            {
                var atsc = ActiveTasksSafeCopy;

                return ActiveUserAction?.ChildTasks.Where(x => atsc.Contains(x)).ToList();
            }
        }

        public List<IETask> ActiveNonUAChildTasks
        {
            get
            {
                var uaTasks = ActiveUAChildTasks;

                if (uaTasks != null)
                    return ActiveTasksSafeCopy.Where(x => uaTasks?.Contains(x) == false).ToList();

                return ActiveTasksSafeCopy;
            }
        }

        /// <summary>
        /// With A and B active and B a child of the active user action, ActiveNonUAChildTasks is
        /// {A} and IsBusy is true; with only B active it is false.
        /// </summary>
        public bool IsBusy => ActiveNonUAChildTasks.Count > 0;

        /// <summary>
        /// Joins the descriptions with ", " and sentence-cases the result through Humanizer, so
        /// "copying, scanning" becomes "Copying, scanning".
        /// </summary>
        public string BusyMessage => IsBusy ? ActiveNonUAChildTasks.Select(x => x.Description).Compact().Join(", ").Transform(To.SentenceCase) : "Ready";

        public bool ShowsUserActionProgressBar => ActiveUserAction?.HasFiniteProgress ?? false;

        public string ActiveUAChildBusyMessage => ActiveUAChildTasks?.Select(x => x.Description).Compact().Join(", ").Transform(To.SentenceCase);

    }
}
