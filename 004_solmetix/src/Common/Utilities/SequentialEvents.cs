/*
 * Runs pushed handlers one after another in push order, each as a continuation of the previous one
 * and each preceded by a delay of IntervalBetweenEvents milliseconds when that is positive.
 * _lastTask is the tail of the chain and _lock keeps each append atomic. The interval is read when
 * the event runs, not when it is pushed.
 */
using System.Threading.Tasks;

namespace common.Utilities
{
    public class SequentialEvents
    {
        public SequentialEvents()
        {
        }

        public int IntervalBetweenEvents
        {
            get; set;
        }

        private Task _lastTask = Task.CompletedTask;
        private readonly object _lock = new object();
       
        public SequentialEvents Push(System.Action handler)
        {
            lock ( _lock )
            {
                // ContinueWith runs even if the previous task faulted, so a throwing handler does
                // not stop later ones. Unwrap makes the new tail finish only once the delay and
                // the handler are done.
                _lastTask = _lastTask.ContinueWith(async _ =>
                {
                    if (IntervalBetweenEvents > 0)
                    {
                        await Task.Delay(IntervalBetweenEvents);
                    }

                    handler?.Invoke();
                }).Unwrap();
            }

            return this;
        }

        public SequentialEvents Push(System.Func<Task> handler)
        {
            lock (_lock)
            {
                _lastTask = _lastTask.ContinueWith(async _ =>
                {
                    if (IntervalBetweenEvents > 0)
                    {
                        await Task.Delay(IntervalBetweenEvents);
                    }

                    if (handler != null)
                    {
                        // The handler's Task is awaited inside the chain, so the next event waits
                        // for this handler's async work to finish.
                        await handler();
                    }
                }).Unwrap();
            }

            return this;
        }
    }
}
