using System;
using System.Threading;
using System.Threading.Tasks;
using iExplorer.Tasks;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// Task progress and cancel through the task stack, with the program's own user action (the
    /// base of every copy and export; the copy itself and every device file job need the file
    /// system items, which do not load under Mono).
    /// </summary>
    public class DeviceTasksTests
    {
        static void WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 500 && !condition(); i++)
                Thread.Sleep(10);
            Assert.True(condition());
        }

        [Fact]
        public void RunningUserActionShowsItsProgressAndStopsWhenCancelled()
        {
            var stack = IETaskStack.SharedInstance;
            var running = new ManualResetEventSlim();
            UserActionTask action = null;
            action = new UserActionTask(() =>
            {
                action.HasFiniteProgress = true;
                action.ProgressValue = 25;
                running.Set();
                while (true)
                {
                    action.CancelToken.ThrowIfCancellationRequested();
                    Thread.Sleep(5);
                }
            }, "copying test files");
            var next = new UserActionTask(() => { }, "next");

            action.Start();
            next.Start();
            Assert.True(running.Wait(5000));

            // Only the head of the user-action queue runs, and it is what the window shows.
            Assert.Same(action, stack.ActiveUserAction);
            Assert.True(stack.ShowsUserActionProgressBar);
            Assert.Equal(0.25, action.PercentComplete);
            Assert.True(action.CanCancel);
            Assert.True(next.NotSarted);

            // The window's Cancel button cancels the active user action.
            stack.ActiveUserAction.Cancel();

            Assert.Throws<AggregateException>(() => action.Wait());
            Assert.True(action.HasEnded);
            // The one behind it starts once it ends.
            WaitFor(() => next.HasEnded);
            WaitFor(() => stack.ActiveUserAction != action && stack.ActiveUserAction != next);
        }

        [Fact]
        public void FaultedTaskReadsFaultedAndItsSuccessOnlyFollowUpNeverStarts()
        {
            var task = new IETask(() => throw new InvalidOperationException("copy failed"), "copying");
            var followUp = task.ContinueWith(() => { }, "after copying", null, TaskContinuationOptions.OnlyOnRanToCompletion);
            var cleanUp = task.ContinueWith(() => { }, "cleaning up");

            task.Start();
            WaitFor(() => cleanUp.HasEnded);

            Assert.Equal("faulted", task.CompletionState);
            Assert.True(followUp.NotSarted);
        }

        [Fact]
        public void UnqueuedTaskIsBusyWhileItRuns()
        {
            var stack = IETaskStack.SharedInstance;
            var release = new ManualResetEventSlim();
            var task = IETask.StartNew("scanning device files", () => release.Wait());

            Assert.True(task.IsActive);
            Assert.Contains(task, IETaskStack.ActiveTasksSafeCopy);
            Assert.True(stack.IsBusy);
            Assert.Contains("scanning device files", stack.BusyMessage, StringComparison.OrdinalIgnoreCase);

            release.Set();
            task.Wait();
            WaitFor(() => !IETaskStack.ActiveTasksSafeCopy.Contains(task));
        }
    }
}
