using System;
using System.Collections.Generic;
using System.Threading;
using solmetix.Common;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Pings the file session once a second through its listeners and keeps the latency of the last
    /// ping answered (HandlePing gets the tick the ping carried).
    /// </summary>
    internal class FTCSessionBenchmark : BaseThread, IDisposable
    {
        const int PING_INTERVAL = 1000;

        private readonly int _sessionID;
        private readonly List<IFTCSessionBenchmarkListener> _listeners = new List<IFTCSessionBenchmarkListener>();
        private readonly AutoResetEvent _wake = new AutoResetEvent(false);
        private uint _latency;

        public FTCSessionBenchmark(int sessionID)
        {
            _sessionID = sessionID;
        }

        public void AddListener(IFTCSessionBenchmarkListener listener)
        {
            lock (_listeners)
            {
                if (!_listeners.Contains(listener))
                    _listeners.Add(listener);
            }
        }

        public void RemoveListener(IFTCSessionBenchmarkListener listener)
        {
            lock (_listeners)
            {
                _listeners.Remove(listener);
            }
        }

        public void HandlePing(uint tick)
        {
            _latency = (uint)Environment.TickCount - tick;
        }

        public new void Stop()
        {
            base.Stop();
            _wake.Set();
        }

        protected override void Run()
        {
            while (!IsStopRunning())
            {
                uint tick = (uint)Environment.TickCount;
                IFTCSessionBenchmarkListener[] listeners;
                lock (_listeners)
                {
                    listeners = _listeners.ToArray();
                }
                foreach (var listener in listeners)
                {
                    listener.OnSendPing(tick, _latency);
                }
                _wake.WaitOne(PING_INTERVAL);
            }
        }

        public void Dispose()
        {
            _wake.Dispose();
        }
    }
}
