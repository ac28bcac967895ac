/*
 * Helpers for running async work from synchronous code and the reverse, for polling a condition
 * under a time limit, and for queuing work to the WPF UI thread. The click dispatchers share one
 * static cancellation source: a single click is delayed 200 ms and dropped if a double click
 * cancels it first, so the double-click handler has to run within that window.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

namespace solmetix.Utilities
{
    public static class AsyncHelper
    {
        private static readonly TaskFactory MyTaskFactory = new TaskFactory(CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default);
        /// <summary>
        /// Starts func on the thread-pool scheduler so its awaits do not resume on the caller's
        /// context, then blocks for the result. GetResult rethrows the task's own exception rather
        /// than an AggregateException.
        /// </summary>
        public static TResult RunSync<TResult>(Func<Task<TResult>> func)
        {
            return MyTaskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult();
        }

        public static void RunSync(Func<Task> func)
        {
            MyTaskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult();
        }

        public delegate Task AsyncAction();

        public static async Task RunAsync(Action func)
        {
            await Task.Run(() =>
           {
               func();
           });
        }

        /// <summary>
        /// Calls checker at once and then every interval ms until it returns true or the summed
        /// delays reach maxPeriod; with 1000 and 300 it checks at 0, 300, 600 and 900 ms. The
        /// checker runs at least once even when maxPeriod is 0. An interval of 0 loops until the
        /// checker passes. actionToDo runs whether or not the check passed.
        /// </summary>
        public static async Task<bool> DoItIf(int maxPeriod, int interval, Func<bool> checker, Action actionToDo = null)
        {
            if (null == checker)
            {
                return false;
            }
            int elapsedTime = 0;
            bool result = false;
            do
            {
                if (checker())
                {
                    result = true;
                    break;
                }
                await Task.Delay(interval);
                elapsedTime += interval;
            } while (elapsedTime < maxPeriod);

            actionToDo?.Invoke();

            return result;
        }

        /// <summary>
        /// At most one handler runs: actionCancelled on a timeout, actionToDo on success.
        /// </summary>
        public static async Task<bool> DoItOrCancelIfAsync(int maxPeriod, int interval, Func<bool> checker, AsyncAction actionToDo = null, AsyncAction actionCancelled = null)
        {
            bool doIt = await DoItIf(maxPeriod, interval, checker);
            if (null != actionCancelled && !doIt)
            {
                await actionCancelled();
            }
            else
            {
                if (doIt && null != actionToDo)
                {
                    await actionToDo();
                }
            }

            return doIt;
        }

        public static DispatcherOperation RunInUIThread(Action action, int delayMS = 0, DispatcherPriority priority = DispatcherPriority.Normal)
        {
            // Task.Delay(0) completes at once, so with no delay the action runs in the same
            // dispatcher callback. Otherwise the await resumes on the UI thread after the delay,
            // without blocking it meanwhile.
            return Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await Task.Delay(delayMS);
                action?.Invoke();
            }), priority, null);
        }

        /// <summary>
        /// The awaiter of a task, or of a call queued to the UI thread, that does not come back to
        /// the caller's context.
        /// </summary>
        public static ConfiguredTaskAwaitable ConfigureAwaitFalse(this Task task) => task.ConfigureAwait(false);

        public static ConfiguredTaskAwaitable ConfigureAwaitFalse(this DispatcherOperation operation) => operation.Task.ConfigureAwait(false);

        private static CancellationTokenSource _ctsSingleClickHandler = null;

        /// <summary>
        /// Each call replaces the stored source and disposes the previous one. The action goes
        /// through RunInUIThread only if the check after the 200 ms delay finds no cancellation;
        /// the token given to Task.Run can only stop a task that has not yet started.
        /// </summary>
        public static void SingleClickDispatcher(Action action)
        {
            if (null != _ctsSingleClickHandler)
            {
                _ctsSingleClickHandler.Dispose();
            }

            CancellationTokenSource cts = new CancellationTokenSource();
            _ctsSingleClickHandler = cts;
            Task.Run(async () =>
            {
                await Task.Delay(200);
                if (!cts.IsCancellationRequested)
                {
                    RunInUIThread(() => { action?.Invoke(); });
                }
            }, cts.Token);
        }

        /// <summary>
        /// Cancels the latest pending single-click action, if any, then runs action on the calling
        /// thread.
        /// </summary>
        public static void DoubleClickDispatcher(Action action)
        {
            _ctsSingleClickHandler?.Cancel();
            if (null != action)
            {
                action();
            }
        }
    }
}
