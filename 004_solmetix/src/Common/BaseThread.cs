using System.Threading;

namespace solmetix.Common
{
    /// <summary>
    /// Worker thread base: Start runs Run on a new thread; Stop asks it to end, so IsRunning turns
    /// false and IsStopRunning true, and Run is expected to return soon after. IsRunning also turns
    /// false when Run returns, so the worker can be started again.
    /// </summary>
    public abstract class BaseThread
    {
        private Thread _thread;
        private volatile bool _running;
        private volatile bool _stopRunning;

        protected abstract void Run();

        public bool Start()
        {
            if (_thread != null && _thread.IsAlive)
                return false;

            _stopRunning = false;
            _running = true;
            _thread = new Thread(() =>
            {
                try
                {
                    Run();
                }
                finally
                {
                    _running = false;
                }
            });
            _thread.IsBackground = true;
            _thread.Start();
            return true;
        }

        public void Stop()
        {
            _stopRunning = true;
            _running = false;
        }

        /// <summary>
        /// Waits up to timeout milliseconds for Run to return; true when no thread is left running.
        /// </summary>
        public bool Join(int timeout = Timeout.Infinite)
        {
            Thread thread = _thread;
            if (thread == null || thread == Thread.CurrentThread)
                return true;
            return thread.Join(timeout);
        }

        public bool IsRunning()
        {
            return _running;
        }

        public bool IsStopRunning()
        {
            return _stopRunning;
        }
    }
}
