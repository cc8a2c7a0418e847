/*
 * Wraps a .NET Task with a description, progress figures and change notifications so a UI can
 * display background work. At construction each instance either goes on the shared IETaskStack
 * stack, when no queue is given, or is bound to a queue whose head IETaskStack starts, starting
 * the next head when it ends. Start either hands a queued task to its queue or starts the Task
 * itself and keeps it in the shared ActiveTasks list until a continuation removes it. Setters also
 * raise PropertyChanged for the derived properties that read them, such as CompletionState and
 * PercentComplete.
 */
using Nito.AsyncEx;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace iExplorer.Tasks
{
    public class IETask : System.ComponentModel.INotifyPropertyChanged
    {

        /// <summary>
        /// With this overload Task stays null, so it must be assigned before Start or Wait, both of
        /// which dereference it.
        /// </summary>
        public IETask(string description = null, ConcurrentQueue<IETask> q = null)
        {
            Description = description;

            // If queue is not specified, add self to Stack
            if (q is null)
                IETaskStack.AddTask(this);
            else
                Queue = q;
        }

        public IETask(Task task, string description = null, ConcurrentQueue<IETask> q = null)
        {
            Task = task;
            Description = description;

            // If queue is not specified, add self to Stack
            if (q is null)
                IETaskStack.AddTask(this);
            else
                Queue = q;
        }

        public IETask(Action action, string description = null, ConcurrentQueue<IETask> q = null)
        {
            Task = new Task(action);
            Description = description;

            // If queue is not specified, add self to Stack
            if (q is null)
                IETaskStack.AddTask(this);
            else
                Queue = q;
        }

        public void Start()
        {
            // Serializes concurrent Start calls on the same instance so only one passes the
            // Created check and starts the Task.
            lock (this)
            {
                // Any later state means the Task was started already, here, by its queue or before
                // it was passed in, so a repeated call does nothing.
                if (Task.Status != System.Threading.Tasks.TaskStatus.Created)
                    return;

                // The first call for a queued task only enqueues it, and IETaskStack starts the
                // Task directly at the head, skipping the ActiveTasks bookkeeping below; a queued
                // task passes this check only when already in its queue and still Created.
                if (Queue != null && !Queue.Contains(this))
                {
                    IETaskStack.EnqueueTask(this, Queue);

                    return;
                }

                try
                {
                    // the task should be removed from state after it is done
                    Task.ContinueWith(t2 =>
                    {
                        lock (IETaskStack.ActiveTasks)
                        {
                            IETaskStack.ActiveTasks.Remove(this);
                        }
                        IETaskStack.SharedInstance.OnTaskStatusChanged();
                    });


                    this.Task.Start();

                    // Add this task to the ActiveTasks List
                    lock (IETaskStack.ActiveTasks)
                    {
                        // Add follows Start, so a task that finishes at once can be removed by the
                        // continuation before this Add runs; the one-second sweep of ended tasks
                        // in IETaskStack clears such entries.
                        IETaskStack.ActiveTasks.Add(this);
                    }
                    IETaskStack.SharedInstance.OnTaskStatusChanged();
                }
                catch
                {
                    // Remove the task if task can't be started
                    lock (IETaskStack.ActiveTasks)
                    {
                        // Reached when Task.Start throws; the exception is swallowed, so the
                        // caller sees Start return without an error.
                        if (IETaskStack.ActiveTasks.Contains(this))
                            IETaskStack.ActiveTasks.Remove(this);
                    }
                }
            }
        }

        public void Wait() => Task.Wait();

        /// <summary>
        /// A null Task yields false here and in HasEnded and NotSarted, so such a task counts as
        /// none of the three.
        /// </summary>
        public bool IsActive => Status?.In(TaskStatus.Running, TaskStatus.WaitingForActivation, TaskStatus.WaitingForChildrenToComplete, TaskStatus.WaitingToRun) ?? false;

        public bool HasEnded => Status?.In(TaskStatus.Canceled, TaskStatus.Faulted, TaskStatus.RanToCompletion) ?? false;

        public bool NotSarted => Status?.In(TaskStatus.Created) ?? false;

        /// <summary>
        /// Reads the Task's state live, but no PropertyChanged is raised when that state changes;
        /// the derived properties are announced only when Task is replaced.
        /// </summary>
        public TaskStatus? Status => Task?.Status;

        public virtual CancellationToken CancelToken
        {
            get => cancelToken;
            set
            {
                if (EqualityComparer<CancellationToken>.Default.Equals(cancelToken, value)) return;
                cancelToken = value;
                OnPropertyChanged(nameof(CancelToken));
            }
        }
        private CancellationToken cancelToken = CancellationToken.None;

        public virtual bool CanCancel => false;

        public ConcurrentQueue<IETask> Queue { get; }

        public virtual Task Task
        {
            get => task;
            set
            {
                // Replacing Task also notifies every property computed from it, since none of
                // those has a setter of its own to raise the event.
                if (Equals(task, value)) return;
                task = value;
                OnPropertyChanged(nameof(CompletionState));
                OnPropertyChanged(nameof(Status));
                OnPropertyChanged(nameof(IsActive));
                OnPropertyChanged(nameof(HasEnded));
                OnPropertyChanged(nameof(NotSarted));
                OnPropertyChanged(nameof(Task));
            }
        }
        private Task task;

        /// <summary>
        /// The new task is built now, so without a queue it is on the stack before this one ends.
        /// It is started as taskContinuationOptions allow (by default whatever the outcome of
        /// this task, including fault or cancellation).
        /// </summary>
        public IETask ContinueWith(Action action, string description, ConcurrentQueue<IETask> q = null, TaskContinuationOptions taskContinuationOptions = TaskContinuationOptions.None)
        {
            var t = new IETask(action, description, q);

            // When t has a queue, t.Start here only enqueues it, so it runs after whatever that
            // queue already holds rather than straight after this task.
            Task.ContinueWith(t2 =>
            {
                t.Start();
            }, taskContinuationOptions);

            return t;
        }

        public static IETask StartNew(string description, Action action, ConcurrentQueue<IETask> q = null)
        {
            var t = new IETask(action, description, q);
            t.Start();

            return t;
        }

        /// <summary>
        /// A Task that is already running fails the Created check in Start and is returned as is:
        /// tracked on the stack when q is null, but neither queued nor added to ActiveTasks.
        /// </summary>
        public static IETask StartNew(string description, Task task, ConcurrentQueue<IETask> q = null)
        {
            var t = new IETask(task, description, q);
            t.Start();

            return t;
        }

        public static IETask StartNewAndWait(string description, Action action, ConcurrentQueue<IETask> q = null)
        {
            var t = new IETask(action, description, q);
            t.Start();
            // Blocks until the Task ends, including any time a queued task spends behind earlier
            // queue members; a fault or cancellation is rethrown as AggregateException.
            t.Task.Wait();

            return t;
        }

        public static IETask StartNewAndWait(string description, Task task, ConcurrentQueue<IETask> q = null)
        {
            var t = new IETask(task, description, q);
            t.Start();
            t.Task.Wait();

            return t;
        }

        public void StartAndWait(bool ignoreException = false)
        {
            Start();

            // if task has completed already we are done
            if (Task.IsCompleted) return;

            // task hasn't finished so we need to wait
            // if @ignoreException flag is true we wrap in a try/catch and return silently
            if (ignoreException)
            {
                // Swallows any exception from the wait, including cancellation, so callers must
                // check Status or CompletionState for the outcome; a Task already completed, even
                // faulted or cancelled, returned earlier without any rethrow whatever
                // ignoreException is.
                try
                {
                    Wait();
                }
                catch
                {
                    // hide this exception
                }
            }
            // wait normally
            else
                Wait();
        }

        public virtual string Description
        {
            get => description;
            set
            {
                if (string.Equals(description, value, StringComparison.Ordinal)) return;
                description = value;
                OnPropertyChanged(nameof(Description));
            }
        }
        private string description;

        public string CompletionState
        {
            get
            {
                // A cancelled Task is completed and not faulted, so it also reports completed, or
                // AlternateCompletionState when set: with that set to "skipped", a cancelled or
                // finished task shows "skipped".
                if ((Task?.IsCompleted ?? false) && !Task.IsFaulted)
                    return AlternateCompletionState ?? "completed";

                if (Task?.IsFaulted ?? false)
                    return "faulted";

                if (!IsActive)
                    return "unknown";
                return "in progress";
            }
        }

        public string AlternateCompletionState
        {

            get => alternateCompletionState;
            set
            {
                if (string.Equals(alternateCompletionState, value, StringComparison.Ordinal)) return;
                alternateCompletionState = value;
                OnPropertyChanged(nameof(CompletionState));
                OnPropertyChanged(nameof(AlternateCompletionState));
            }
        }
        private string alternateCompletionState;

        public virtual string CompletionSummaryCategory
        {

            get => completionSummaryCategory;
            set
            {
                if (string.Equals(completionSummaryCategory, value, StringComparison.Ordinal)) return;
                completionSummaryCategory = value;
                OnPropertyChanged(nameof(CompletionSummaryCategory));
            }
        }
        private string completionSummaryCategory;

        public virtual bool HasFiniteProgress
        {
            get => hasFiniteProgress;
            set
            {
                if (hasFiniteProgress == value) return;
                hasFiniteProgress = value;
                OnPropertyChanged(nameof(HasFiniteProgress));
            }
        }
        private bool hasFiniteProgress;

        public double ProgressMax
        {
            get => progressMax;
            set
            {
                if (progressMax == value) return;
                progressMax = value;
                OnPropertyChanged(nameof(PercentComplete));
                OnPropertyChanged(nameof(ProgressMax));
            }
        }
        private double progressMax = 100.0;

        public double ProgressValue
        {
            get => progressValue;
            set
            {
                if (progressValue == value) return;
                progressValue = value;
                OnPropertyChanged(nameof(PercentComplete));
                OnPropertyChanged(nameof(ProgressValue));
            }
        }
        private double progressValue;

        /// <summary>
        /// A fraction rather than a percentage, and never null despite its type: 40 of a
        /// ProgressMax of 200 gives 0.2, and with the default maximum of 100 a value of 25 gives
        /// 0.25.
        /// </summary>
        public double? PercentComplete => ProgressValue / ProgressMax;

        public FileSystemItem SrcFSI
        {
            get => srcFSI;
            set
            {
                if (Equals(srcFSI, value)) return;
                srcFSI = value;
                OnPropertyChanged(nameof(SrcFSI));
            }
        }
        private FileSystemItem srcFSI;

        public string TargetPath
        {
            get => targetPath;
            set
            {
                if (string.Equals(targetPath, value, StringComparison.Ordinal)) return;
                targetPath = value;
                OnPropertyChanged(nameof(TargetPath));
            }
        }
        private string targetPath;

        [field: NonSerialized]
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            // Copying the delegate first means a handler removed on another thread between the
            // check and the call cannot cause a NullReferenceException.
            System.ComponentModel.PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}
