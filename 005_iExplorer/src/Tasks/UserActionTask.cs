/*
 * Defines a cancellable task that every constructor binds to the shared user-action queue, so user
 * actions run in order and the one at the head is what IETaskStack exposes as ActiveUserAction.
 */
using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;

namespace iExplorer.Tasks
{
    public class UserActionTask : IETask
    {
        public CancellationTokenSource CancelTokenSrc { get; } = new CancellationTokenSource();

        /// <summary>
        /// The token comes from CancelTokenSrc, so Cancel only signals it; the work stops only if
        /// the Task's code checks this token.
        /// </summary>
        public override CancellationToken CancelToken => CancelTokenSrc.Token;

        public override bool CanCancel => true;

        /// <summary>
        /// IETaskStack keeps only those also in ActiveTasks, to tell this action's busy children
        /// from other busy work.
        /// </summary>
        public ConcurrentStack<IETask> ChildTasks { get; } = new ConcurrentStack<IETask>();

        public UserActionTask(string description = null) : base(description, IETaskStack.QueueUserActions) { }

        public UserActionTask(Task task, string description = null) : base(task, description, IETaskStack.QueueUserActions) { }

        public UserActionTask(Action action, string description = null) : base(action, description, IETaskStack.QueueUserActions) { }

        public void Cancel() => CancelTokenSrc.Cancel();

        public virtual string CompletionSnack
        {
            get => completionSnack;
            set
            {
                if (string.Equals(completionSnack, value, StringComparison.Ordinal)) return;
                completionSnack = value;
                OnPropertyChanged(nameof(CompletionSnack));
            }
        }
        private string completionSnack;

        public void ShowCompletionSnack()
        {
            if (!string.IsNullOrEmpty(CompletionSnack))
                Snack.QueueMessage(CompletionSnack, false);
        }
    }
}
