/*
 * Collects network and video statistics for a streaming session and turns them into periodic
 * listener callbacks. Start launches a background thread that, about once per second, rolls the
 * per-second counters, logs a summary, counts down the quality-notification cool-down, feeds the
 * session heartbeat and asks the listener to send a ping and an RTT probe. Other threads report
 * ping acks, RTT acks, frames, data sizes and frame times. A sliding window of ping latencies
 * decides when the listener hears that the network turned poor or recovered. One Mutex guards the
 * shared counters and the video list, and position 0 of that list always holds the main video.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using solmetix.Utilities;

namespace solmetix.Sessions
{
    public class Benchmark
    {
        #region Use only for debugging

        /// <summary>
        /// Internal class
        /// </summary>
        public class BenchmarkBaseData
        {
            public BenchmarkBaseData()
            {
                
            }
            /// <summary>
            /// Amount gathered during the current one-second window; MoveCurrToLast copies it into
            /// Last and clears it.
            /// </summary>
            public uint Current { get; set; }
            /// <summary>
            /// Starts at uint.MaxValue so the first UpdateMinMax call always replaces it; if no
            /// sample was ever recorded it still reads uint.MaxValue.
            /// </summary>
            public uint Min { get; set; } = uint.MaxValue;
            public uint Max { get; set; }
            public uint Last { get; set; }
            public uint Total { get; set; }
            public double Average { get; set; }
            public uint Counter { get; set; }

            public void Reset()
            {
                Current = 0;
                Min = uint.MaxValue;
                Max = 0;
                Last = 0;
                Total = 0;
                Average = 0.0;
                Counter = 0;
            }

            /// <summary>
            /// Total / denominator is unsigned integer division, so the fraction is dropped before
            /// the value becomes a double: a Total of 7 over 2 gives 3.0. A zero denominator yields
            /// 0.0 instead of throwing, and the result is both stored in Average and returned.
            /// </summary>
            public double MakeAvg(uint denominator)
            {
                Average = (denominator != 0) ? Total / denominator : 0.0;

                return Average;
            }
            /// <summary>
            /// The two checks are independent, so the first sample after a reset sets both Min and
            /// Max.
            /// </summary>
            public void UpdateMinMax(uint value)
            {
                if (value < Min)
                {
                    Min = value;
                }

                if (value > Max)
                {
                    Max = value;
                }
            }

            /// <summary>
            /// Closes a one-second window. Last keeps the finished value for readers such as
            /// GetFpsLast, and Current starts again from zero unless resetCurr is false.
            /// </summary>
            public void MoveCurrToLast(bool resetCurr = true)
            {
                Last = Current;
                if (resetCurr)
                {
                    Current = 0;
                }
            }
        }

        /// <summary>
        /// Internal class
        /// </summary>
        public class BenchmarkPing : BenchmarkBaseData
        {
            /// <summary>
            /// Most recent measured round trip in ms, as set by UpdatePingAck.
            /// </summary>
            public uint Latency { get; set; }
            /// <summary>
            /// Pings sent since the last ack. ReqSendPing raises it on every send attempt and
            /// UpdatePingAck sets it back to 0.
            /// </summary>
            public uint Timeout { get; set; } = 0;
            /// <summary>
            /// Running sum of the entries in LatencyList, kept in step with it so the window
            /// average needs no re-summing.
            /// </summary>
            public uint LastNLatencyTotal { get; set; } = 0;
            public uint BadLatencyCounter { get; set; } = 0;
            /// <summary>
            /// Sliding window of recent latencies; UpdatePingAck trims it back to
            /// _savedPingArraySize entries.
            /// </summary>
            public List<uint> LatencyList = new List<uint>();
            public uint Send { get; set; } = 0;
            public uint Ack { get; set; } = 0;

            /// <summary>
            /// While true, UpdatePingAck leaves each ack out of Total and Counter. After
            /// DropDataCount such acks (3 by default) it turns false, so the fourth ack is the
            /// first to count toward the ping average.
            /// </summary>
            public bool DropEarliestData { get; set; } = true;
            public uint DropDataCount { get; set; } = 3;
            public uint DroppedCount { get; set; } = 0;

            /// <summary>
            /// Hides the base Reset with new, so it runs only when called through a BenchmarkPing
            /// reference. It clears the base fields first and then restores the ping fields,
            /// including the early-drop setting.
            /// </summary>
            public new void Reset()
            {
                base.Reset();
                Latency = 0;
                Timeout = 0;
                LastNLatencyTotal = 0;
                BadLatencyCounter = 0;
                LatencyList.Clear();
                Send = 0;
                Ack = 0;

                DropEarliestData = true;
                DropDataCount = 3;
                DroppedCount = 0;
            }
        }

        /// <summary>
        /// Internal class
        /// </summary>
        public class BenchmarkRTT : BenchmarkBaseData
        {
            /// <summary>
            /// TickCount at which the outstanding RTT probe was sent. 0 means no probe is pending,
            /// which ReqSendRtt checks before sending another.
            /// </summary>
            public uint Start { get; set; }

            /// <summary>
            /// Also hides the base Reset; a call through a BenchmarkBaseData reference leaves Start
            /// untouched.
            /// </summary>
            public new void Reset()
            {
                base.Reset();
                Start = 0;
            }
        }

        /// <summary>
        /// Internal class
        /// </summary>
        public class BenchmarkRSSI
        {
            public bool WifiConnected { get; set; } = false;
            public int WifiValue { get; set; } = 0;
            public WIFI_SIGNAL_STRNGTH WifiSignalStrength { get; set; } = WIFI_SIGNAL_STRNGTH.SIGNAL_MEDIUM;
            /// <summary>
            /// Thresholds in the same units as the reading from WifiHelper.
            /// SetQualityIndicatorSettings fills them; until then both are 0.
            /// </summary>
            public int WifiThresholdWeak { get; set; } = 0;
            public int WifiThresholdStrong { get; set; } = 0;

            public void Reset()
            {
                WifiConnected = false;
                WifiValue = 0;
                WifiSignalStrength = WIFI_SIGNAL_STRNGTH.SIGNAL_MEDIUM;
                WifiThresholdWeak = 0;
                WifiThresholdStrong = 0;
            }

            /// <summary>
            /// Reads the current signal through WifiHelper and classifies it. At or above
            /// WifiThresholdStrong is strong, below WifiThresholdWeak is weak, and anything between
            /// is medium. With thresholds of -79 and -67, a reading of -70 is medium and -80 is
            /// weak. When not connected, WifiValue is still updated but WifiSignalStrength keeps
            /// its previous class.
            /// </summary>
            public void GetWifiStength()
            {
                int rssi = 0;
                var wifiHelper = new WifiHelper(null);
                WifiConnected = wifiHelper.GetWifiSignalQuality(ref rssi);
                WifiValue = rssi;

                if (WifiConnected)
                {
                    if (WifiValue >= WifiThresholdStrong)
                    {
                        WifiSignalStrength = WIFI_SIGNAL_STRNGTH.SIGNAL_STRONG;
                    }
                    else if (WifiValue < WifiThresholdWeak)
                    {
                        WifiSignalStrength = WIFI_SIGNAL_STRNGTH.SIGNAL_WEAK;
                    }
                    else
                    {
                        WifiSignalStrength = WIFI_SIGNAL_STRNGTH.SIGNAL_MEDIUM;
                    }
                }
            }

            public bool IsWifiConnected()
            {
                return WifiConnected;
            }
        }

        /// <summary>
        /// Session Infomation
        /// </summary>
        public class SessionHeartbeat
        {
            #region Properties
            /// <summary>
            /// Guards the accumulators below so that counting from other threads and Reset do not
            /// interleave.
            /// </summary>
            private readonly object _lockUpdate = new object();

            private int _totalLatency;
            private int _totalPing;
            private int _totalFrames;
            private double _totalBandwidh;
            /// <summary>
            /// Seconds left in the current reporting period. TimeElapsed lowers it by one per call
            /// and Reset sets it back to Duration.
            /// </summary>
            private int _countdown;

            /// <summary>
            ///  Duration in seconds
            /// </summary>
            public int Duration { get; set; }

            public bool Timeup => _countdown <= 0;

            /// <summary>
            /// Seconds counted so far in this period, or 0 if _countdown exceeds Duration. After
            /// 120 of 300 seconds, _countdown is 180 and this returns 120.
            /// </summary>
            public int ElapsedTime => (Duration < _countdown) ? 0 : Duration - _countdown;

            public int Latency { get; set; }

            public double FPS { get; set; }

            public double Bandwidth { get; set; }
            
            public int AveragePing
            {
                get
                {
                    // Integer mean of the latencies passed to CountPing; with no pings it returns
                    // the raw total, which is 0 after Reset. Latencies of 40, 50 and 61 sum to
                    // 151, and 151 / 3 gives 50.
                    return (_totalPing > 0) ? _totalLatency / _totalPing : _totalLatency;
                }
            }

            public double AverageFPS
            {
                get
                {
                    // Divides the frame total by the whole configured Duration, also when a report
                    // is forced before the period ends: 6000 frames over 300 seconds give 20.0.
                    return (double)_totalFrames / Duration;
                }
            }

            public double AverageBandwidth
            {
                get
                {
                    // Same division by Duration, applied to the KB values summed by
                    // CountBandwidth.
                    return _totalBandwidh / Duration;
                }
            }
            #endregion

            #region Public Methods

            /// <summary>
            /// Reset all variables to zero.
            /// </summary>
            public void Reset(int duration = 300)
            {
                lock (_lockUpdate)
                {
                    _totalLatency = 0;
                    _totalPing = 0;
                    _totalFrames = 0;
                    _totalBandwidh = 0;

                    // A zero or negative duration falls back to 300 seconds, which keeps Duration
                    // positive for the divisions in AverageFPS and AverageBandwidth.
                    Duration = duration <= 0 ? 300 : duration;
                    _countdown = Duration;
                    Latency = 0;
                    FPS = 0;
                    Bandwidth = 0;
                }
            }

            /// <summary>
            /// Called once per ping ack with the measured latency; both totals are cleared again at
            /// each heartbeat report.
            /// </summary>
            public void CountPing(int latency)
            {
                lock (_lockUpdate)
                {
                    _totalLatency += latency;
                    _totalPing++;
                }
            }

            /// <summary>
            /// Benchmark passes 1 per main-video frame, so this sums frames, not rates.
            /// </summary>
            public void CountFps(int fps)
            {
                lock (_lockUpdate)
                {
                    _totalFrames += fps;
                }
            }

            public void CountBandwidth(double bandwidth)
            {
                lock (_lockUpdate)
                {
                    _totalBandwidh += bandwidth;
                }
            }

            /// <summary>
            /// Called once per second by UpdateSessionHeartbeat; Timeup becomes true when the
            /// countdown reaches zero.
            /// </summary>
            public void TimeElapsed()
            {
                lock (_lockUpdate)
                {
                    _countdown--;
                }
            }

            #endregion
        }

        #endregion
        public enum PING_STATUS : uint
        {
            PING_GOOD,
            PING_BAD
        }

        public enum NETWORK_QUALITY_TYPE : int
        {
            NETWORK_QUALITY_WIFI_SIGNAL_STRENGTH,
            NETWORK_QUALITY_PING,
            NETWORK_QUALITY_LOG,
        }

        public enum  WIFI_SIGNAL_STRNGTH : int
        {
            SIGNAL_STRONG,
            SIGNAL_MEDIUM,
            SIGNAL_WEAK
        }

        #region VARIABLES
        /// <summary>
        /// TickCount of the latest one-second update made by the background thread.
        /// </summary>
        public uint LastSendTick { get { return _lastTick; } }
        public bool IsRunning { get { return _threadRunning; } }
        public uint InSessionSec { get { return _inSessionSec; } }

        /// <summary>
        /// _droppedCount stays -1 until the first Start sets it to 0, so this tells whether Start
        /// has ever run; AddAttemptCount raises it afterwards.
        /// </summary>
        public bool IsSessionConnected => _droppedCount >= 0;
        /// <summary>
        /// The first attempt is not a reconnect. After Start (0) and two AddAttemptCount calls,
        /// _droppedCount is 2 and this returns 1.
        /// </summary>
        public int SessionReconnectCount => (_droppedCount <= 0) ? 0 : _droppedCount - 1;

        /// <summary>
        /// Window average stored at the moment UpdatePingAck last declared the network poor.
        /// </summary>
        public uint AvgLastBadPingDuration
        {
            get { return _avgLastBadPingDuration; }
        }
        /// <summary>
        /// Returns 0 while Wi-Fi is reported as disconnected. Otherwise it returns the reading
        /// taken when a bad-ping notice was last processed.
        /// </summary>
        public int WifiSignal
        {
            get { return _RSSI.WifiConnected ? _RSSI.WifiValue : 0; }
        }

        public bool HasFirstFrameArrived => _hasFirstFrameArrived;

        private BenchmarkPing _ping = new BenchmarkPing();
        private BenchmarkRTT _rtt = new BenchmarkRTT();

        /// <summary>
        /// Main video, with index 0. The constructor puts it at position 0 of _videoList.
        /// DestroyVideoBenchmark and UpdateVideoUIIndex remove only positions from 1 upward, so it
        /// stays the fallback for out-of-range positions.
        /// </summary>
        private BenchmarkVideo _video = new BenchmarkVideo(0);
        private List<BenchmarkVideo> _videoList = new List<BenchmarkVideo>();
        
        /// <summary>
        /// One lock covers ping, RTT and video data. Most waits give up after TIMEOUT_WAIT_MUTEX ms
        /// and then skip their work; the simple getters and updaters wait without a limit.
        /// </summary>
        private readonly Mutex _mutex = new Mutex();
        private readonly BenchmarkRSSI _RSSI = new BenchmarkRSSI();
        private readonly SessionHeartbeat _sessionHeartbeat = new SessionHeartbeat();

        private int _attemptCount = -1;
        private int _droppedCount = -1;
        /// <summary>
        /// Whole seconds since the thread started. It lags one update behind because UpdateTick
        /// computes it from the previous _lastTick.
        /// </summary>
        private uint _inSessionSec;
        private uint _lastTick;
        private uint _startTick;
        private string _debugInfo = String.Empty;
        private bool _threadRunning;
        /// <summary>
        /// Checked by the Run loop, including inside its one-second wait, so Stop takes effect
        /// within about a millisecond.
        /// </summary>
        private bool _stopRunning;
        private IBenchmarkListener _listener;

        // Image Distortion
        private bool _poorNetwork;
        /// <summary>
        /// Seconds left before a new bad-network notice may go out. Run lowers it every second with
        /// no floor, so it keeps going negative once expired. NotifyNetworkQualityChanged restarts
        /// it only when a back-to-normal notice arrives while it is negative.
        /// </summary>
        private int _notificationCoolDown;
        /// <summary>
        /// Set when the cool-down held back a bad-network notice, or when the cool-down reaches
        /// exactly zero while the network is poor. It lets the next bad result notify again even
        /// though _poorNetwork is already true.
        /// </summary>
        private bool _showNotificationLater;
        /// <summary>
        /// Cool-down length in seconds; after SetQualityIndicatorSettings it is never below
        /// TIMESPAN_MININUM_SQI_COOL_DOWN.
        /// </summary>
        private uint _warningMsgCoolDownTime = 360;
        private static uint TIMESPAN_MININUM_SQI_COOL_DOWN = 10;

        /// <summary>
        /// A window average above this marks the network poor; an average above 80% of it sends
        /// only a log event.
        /// </summary>
        private uint _limitOfPingDuration = 2000; // ms 
        /// <summary>
        /// The window average must drop below this before the network counts as normal again.
        /// Averages between the two limits keep the current state.
        /// </summary>
        private uint _goodLimitOfPingDuration = 500; // ms 
        private uint _avgLastNPingDuration;
        /// <summary>
        /// Number of acks in the latency window; it is also part of the no-ack limit in
        /// ReqSendPing.
        /// </summary>
        private uint _savedPingArraySize = 10;
        private uint _avgLastBadPingDuration;

        private const int TIMEOUT_WAIT_MUTEX = 10000;
        /// <summary>
        /// Set by the first UpdateReceivedFirstFrameTick; until then Run does not feed the
        /// heartbeat.
        /// </summary>
        private bool _hasFirstFrameArrived;

        #endregion
        /// <summary>
        /// Registers the main video so _videoList is never empty. The listener may be null, and
        /// most callbacks check for that.
        /// </summary>
        public Benchmark(IBenchmarkListener listener)
        {
            _listener = listener;
            _videoList.Add(_video);
        }

        /// <summary>
        /// Signals the thread to stop and clears all ping, RTT, tick and video statistics. It
        /// leaves _droppedCount, the quality thresholds and the cool-down state as they are.
        /// Clearing _startTick and _lastTick makes the next Run anchor its clock afresh.
        /// </summary>
        public void Reset()
        {
            Stop();
            _threadRunning = false;

            _ping.Reset();
            _rtt.Reset();
            _inSessionSec = 0;
            _lastTick = 0;
            _startTick = 0;
            _debugInfo = String.Empty;
            _avgLastNPingDuration = 0;
            _avgLastBadPingDuration = 0;
            _hasFirstFrameArrived = false;
            ResetVideoBenchmark();
            _sessionHeartbeat.Reset();
        }

        /// <summary>
        /// Each call counts one more connection attempt for SessionReconnectCount.
        /// </summary>
        public void AddAttemptCount()
        {
            _droppedCount++;
        }

        /// <summary>
        /// Resets every tracked video in place; the entries stay, so their UI indexes remain
        /// registered. BenchmarkVideo.Reset swaps in new data objects, so BenchmarkBaseData
        /// references obtained earlier through GetInfo stop changing.
        /// </summary>
        private void ResetVideoBenchmark()
        {
            bool acquired = false;
            try
            {
                // ReleaseMutex in the finally runs only if WaitOne succeeded, because otherwise
                // this thread does not own the mutex.
                if (acquired = _mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
                {
                    foreach (var element in _videoList)
                    {
                        element.Reset();
                    }
                }
            }
            finally
            {
                if (acquired)
                {
                    _mutex.ReleaseMutex();
                }
            }
        }
        
        /// <summary>
        /// Drops every video except the main one at position 0.
        /// </summary>
        private void DestroyVideoBenchmark()
        {
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (_videoList.Count > 1)
                {
                    _videoList.RemoveRange(1, _videoList.Count - 1);
                }
                _mutex.ReleaseMutex();
            }
        }

        private void DumpLog(string message)
        {
            _listener?.OnMessageLog(message);
        }

        /// <summary>
        /// Ignored while the thread runs. The very first Start only moves _droppedCount from -1 to
        /// 0. Later starts call Reset first, and Reset's Stop sets _stopRunning, which is why
        /// _stopRunning is cleared afterwards.
        /// </summary>
        public void Start()
        {
            if (_threadRunning)
            {
                return;
            }

            if (_droppedCount == -1)
            {
                _droppedCount = 0;
            }
            else
            {
                Reset();
            }

            _stopRunning = false;
            // Set before the thread starts, so a second Start made right away returns early.
            _threadRunning = true;
            Thread runThread = new Thread(Run);
            runThread.Start();
        }


        public void Stop()
        {
            _stopRunning = true;
        }

        private void Run()
        {
            _threadRunning = true;
            uint nowTime = (uint)Environment.TickCount;

            bool isFirstTime = true;
            
            // After Reset both ticks are 0, so the clock is anchored at the time the thread
            // starts.
            if (_startTick == 0 || _lastTick == 0)
            {
                _startTick = _lastTick = nowTime;
            }
            
            _poorNetwork = false;
            _notificationCoolDown = 0;
            _sessionHeartbeat.Reset();
            while (!_stopRunning)
            {
                nowTime = (uint)Environment.TickCount;

                // Waits in 1 ms steps until 1000 ms have passed since _lastTick. The uint
                // subtraction stays correct when TickCount wraps: a last tick of 4294967000 and a
                // current tick of 300 give a difference of 596.
                while ((nowTime - _lastTick) < 1000 && !_stopRunning)
                {
                    Thread.Sleep(1);
                    nowTime = (uint)Environment.TickCount;
                }

                if (_stopRunning)
                {
                    break;
                }
                
                // 1초 마다 업데이트 시킨다 
                UpdateTick(nowTime);

                if (_listener != null)
                {
                    // Logs the main video's frame count and its data in KB for the last second,
                    // together with the latest RTT and ping latency.
                    string dump = $"FPS:{GetFpsLast(0)}, BPS:{(float)GetBpsLast(0) / 1024d:F2}, RTT:{_rtt.Current}, PING:{_ping.Latency}";
                    _listener.OnPrintBenchmarkLog(dump);
                }

                if (isFirstTime)
                {
                    DumpLog("Send first ping.");
                    isFirstTime = false;
                }

                // The equality test fires only on the step from 1 to 0. At that moment it re-arms
                // a bad-network notice if the network is still poor.
                _notificationCoolDown--;
                if (_notificationCoolDown == 0 && _poorNetwork)
                {
                    _showNotificationLater = true;
                }

                // Heartbeat periods start counting only after the first frame.
                if (HasFirstFrameArrived)
                {
                    UpdateSessionHeartbeat();
                }
                
                // Send Ping & RTT
                ReqSendPing();
                // ReqSendRtt sends only when no RTT probe is outstanding, while a ping goes out
                // every second.
                ReqSendRtt();
            }
            // Reports the unfinished heartbeat period on exit, even if no first frame ever
            // arrived.
            UpdateSessionHeartbeat(true);
            _threadRunning = false;
        }
        
        /// <summary>
        /// Rolls the one-second windows under the mutex. _inSessionSec comes from the previous
        /// _lastTick: starting at 10000 with updates at 11000 and 12000, the first update gives 0
        /// and the second gives 1. Averages and video windows therefore first update on the second
        /// call, and until then the video counters keep accumulating.
        /// </summary>
        private void UpdateTick(uint tick)
        {
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                try
                {
                    if (_lastTick > 0)
                    {
                        _inSessionSec = (_lastTick - _startTick) / 1000;
                    }

                    _lastTick = tick;
                    if (_inSessionSec != 0)
                    {
                        // Ping and RTT averages are Total / Counter, which leaves out the ping
                        // acks dropped at the start.
                        _ping.MakeAvg(_ping.Counter);
                        _rtt.MakeAvg(_rtt.Counter);

                        foreach (var element in _videoList)
                        {
                            element.UpdateTick(tick);
                        }
                    }
                }
                finally
                {
                    _mutex?.ReleaseMutex();
                }
            }

            // Rebuilds the cached debug string outside the mutex, also when the wait timed out.
            PackDebugInfo();
        }

        #region Supp commands
        /// <summary>
        /// Handles a ping reply. The latency is the current TickCount minus tick as uint, so it
        /// stays correct across a TickCount wrap, and a 0 is raised to 1.
        /// </summary>
        public void UpdatePingAck(uint tick)
        {
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                var latency = (uint)Environment.TickCount - tick;
                if (latency == 0)
                {
                    latency = 1;
                }

                // Min, Max, the window and the heartbeat take every ack, including the early ones
                // kept out of Total.
                _ping.UpdateMinMax(latency);
                _ping.Latency = latency;
                _ping.LatencyList.Add(_ping.Latency);
                _ping.LastNLatencyTotal += _ping.Latency;
                // 너무 많아지면 제거 & LastXLatencyTotal 감소시킴
                if (_ping.LatencyList.Count > _savedPingArraySize)
                {
                    // Trimming starts once the window holds N+1 entries, so no average or notice
                    // exists before N+1 acks. With N of 10, the eleventh ack drops the oldest
                    // value and averages the remaining 10.
                    _ping.LastNLatencyTotal -= _ping.LatencyList[0];
                    _ping.LatencyList.RemoveAt(0);

                    uint avg = (uint)(_ping.LastNLatencyTotal / _ping.LatencyList.Count);
                    _avgLastNPingDuration = avg;

                    // With the default 2000 ms limit, an average of 1700 exceeds 1600 and raises
                    // only a log event; an average of 2100 also marks the network poor.
                    if (_limitOfPingDuration > 0 && avg > _limitOfPingDuration * 0.8)
                    {
                        _listener.OnNetworkQualityChanged(NETWORK_QUALITY_TYPE.NETWORK_QUALITY_LOG, 0);
                    }

                    if (avg > _limitOfPingDuration)
                    {
                        // A new bad notice goes out only on the change to poor, or when a
                        // held-back notice is pending.
                        if (!_poorNetwork || _showNotificationLater)
                        {
                            _poorNetwork = true;
                            _avgLastBadPingDuration = _avgLastNPingDuration;
                            NotifyNetworkQualityChanged(NETWORK_QUALITY_TYPE.NETWORK_QUALITY_PING, 1);
                        }
                    }
                    else if (avg < _goodLimitOfPingDuration)
                    {
                        // Recovery needs a drop below the good limit. With limits of 500 and 2000,
                        // an average of 900 leaves the state unchanged.
                        if (_poorNetwork)
                        {
                            _poorNetwork = false;
                            NotifyNetworkQualityChanged(NETWORK_QUALITY_TYPE.NETWORK_QUALITY_PING, 0);
                        }
                    }
                }

                // The first DropDataCount acks after a reset skip Total and Counter, so
                // GetPingAverage ignores them.
                if (_ping.DropEarliestData)
                {
                    _ping.DroppedCount++;
                    if (_ping.DroppedCount >= _ping.DropDataCount)
                    {
                        _ping.DropEarliestData = false;
                    }
                }
                else
                {
                    _ping.Total += latency;
                    _ping.Counter++;
                }

                // An ack clears the no-reply count that ReqSendPing builds up.
                _ping.Timeout = 0;
                _ping.Ack++;
                _sessionHeartbeat.CountPing((int)_ping.Latency);

                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Asks the listener to send a ping stamped with the current TickCount. It also passes the
        /// last latency, the counted acks, the no-reply count, and the main video's last RFT, FPS
        /// and BPS values.
        /// </summary>
        private bool ReqSendPing()
        {
            bool result = false;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (_listener != null)
                {
                    // _ping.Timeout++ passes the old value and then increments, whether or not the
                    // send succeeds.
                    result = _listener.OnSendPing((uint)Environment.TickCount, _ping.Latency, _ping.Counter, _ping.Timeout++,
                        _video.GetInfo(BenchmarkVideo.VIDEO_INFO.INFO_RFT).Last,
                        _video.GetInfo(BenchmarkVideo.VIDEO_INFO.INFO_FPS).Last,
                        _video.GetInfo(BenchmarkVideo.VIDEO_INFO.INFO_BPS).Last
                    );

                    if (result)
                    {
                        _ping.Send++;

                        // Counts consecutive sends without an ack. With a window of 10 and a limit
                        // of 2000 the threshold is 10 + 2 = 12, so the 13th unanswered send marks
                        // the network poor. This path does not update _avgLastBadPingDuration.
                        if (_ping.Timeout > _savedPingArraySize + (_limitOfPingDuration / 1000))
                        {
                            if (!_poorNetwork || _showNotificationLater)
                            {
                                _poorNetwork = true;
                                NotifyNetworkQualityChanged(NETWORK_QUALITY_TYPE.NETWORK_QUALITY_PING, 1);
                            }
                        }
                    }
                }

                _mutex.ReleaseMutex();
            }
            return result;
        }

        /// <summary>
        /// Sends an RTT probe only when none is outstanding. Start is set before the listener call
        /// and stays set whatever the call returns, so the next probe waits until UpdateRttAck
        /// clears it.
        /// </summary>
        private bool ReqSendRtt()
        {
            bool result = false;
            if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
            {
                if (_rtt.Start == 0 && _listener != null)
                {
                    _rtt.Start = (uint)Environment.TickCount;
                    result = _listener.OnSendRTT(_rtt.Start);
                }

                _mutex.ReleaseMutex();
            }
            return result;
        }

        /// <summary>
        /// Quanlity Indicator
        /// </summary>
        private bool NotifyNetworkQualityChanged(NETWORK_QUALITY_TYPE type, uint extValue)
        {
            // extValue 1 means bad and 0 means normal. Both callers hold the mutex while calling
            // this.
            bool result = false;
            if (_listener != null)
            {
                // Loss of control issue
                // 네트워크 상태에 video stop/start 에 관련된 문제
                if (extValue != 0 && _notificationCoolDown > 0)
                {
                    // A bad notice during the cool-down is not sent; the flag lets it be retried
                    // once the cool-down runs out.
                    _showNotificationLater = true;
                    return result;
                }

                // A recovery after the cool-down has expired starts a new cool-down, which then
                // holds back bad notices for _warningMsgCoolDownTime seconds; a bad notice never
                // starts one.
                if (extValue == 0 && _notificationCoolDown < 0)
                {
                    ResetQualityIndicatorCD();
                }

                _showNotificationLater = false;

                bool isWeakWifi = false;
                // Only bad-ping notices trigger a Wi-Fi reading. Only a change into the weak class
                // turns the notice into a Wi-Fi notice; a signal that stays weak still reports bad
                // ping.
                if (type == NETWORK_QUALITY_TYPE.NETWORK_QUALITY_PING && extValue == 1)
                {
                    WIFI_SIGNAL_STRNGTH prev = _RSSI.WifiSignalStrength;
                    _RSSI.GetWifiStength();
                    // WiFi strength Changed
                    if (_RSSI.WifiSignalStrength != prev && _RSSI.WifiSignalStrength == WIFI_SIGNAL_STRNGTH.SIGNAL_WEAK)
                    {
                        isWeakWifi = true;
                    }
                }

                DumpLog($"[QI] {((extValue == 0) ? "back to normal": (isWeakWifi) ? "weak wifi" : "bad ping")}, ping:{_goodLimitOfPingDuration}<{_avgLastNPingDuration}>{_limitOfPingDuration}, count:{_savedPingArraySize}");

                // Wifi signal check
                if (isWeakWifi)
                {
                    _listener.OnNetworkQualityChanged(NETWORK_QUALITY_TYPE.NETWORK_QUALITY_LOG, 0);
                    // Sends a log event and then the Wi-Fi strength event with value 2; the ping
                    // notice itself is not sent in this case.
                    result = _listener.OnNetworkQualityChanged(NETWORK_QUALITY_TYPE.NETWORK_QUALITY_WIFI_SIGNAL_STRENGTH, 2);
                }
                else
                {
                    result = _listener.OnNetworkQualityChanged(type, extValue);
                }
            }

            return result;
        }

        private void ResetQualityIndicatorCD()
        {
            // Seconds, counted down by Run.
            _notificationCoolDown = (int)_warningMsgCoolDownTime;
            DumpLog($"[QI] Reset quaility indicator CD -> {_notificationCoolDown}");
        }

        #endregion
        private void PackDebugInfo()
        {
            _debugInfo = PackDebugInfo(_video);
        }

        /// <summary>
        /// The main format reads FPS from _video rather than from the video argument, which matches
        /// position 0 of the list. Other videos return the string their own UpdateTick built.
        /// </summary>
        private string PackDebugInfo(BenchmarkVideo video, bool main = true)
        {
            string info = string.Empty;
            if (video == null)
            {
                return info;
            }

            if (main)
            {
                var fpsData = _video.GetInfo(BenchmarkVideo.VIDEO_INFO.INFO_FPS);
                var ret = $"FPS:{fpsData.Last}({fpsData.Min}<{fpsData.Average:0.0}<{fpsData.Max})";
                info += ret;
            }
            else
            {
                info = video.GetBenchmarkInfoString();
            }

            return info;
        }

        #region APIs
        /// <summary>
        /// A negative indexUI or a timed-out wait returns the cached main string, and positions
        /// past the end fall back to the main format.
        /// </summary>
        public string GetDebugString(int indexUI = 0)
        {
            string info = _debugInfo;

            if (indexUI >= 0)
            {
                if (_mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
                {
                    if (indexUI < _videoList.Count)
                    {
                        info = PackDebugInfo(_videoList[indexUI], indexUI == 0);
                    }
                    else
                    {
                        info = PackDebugInfo(_videoList[0]);
                    }
                    _mutex.ReleaseMutex();
                }
            }

            return info;
        }
        
        /// <summary>
        /// Clamps the inputs into a usable state. The cool-down is at least 10 seconds, and the bad
        /// ping limit must exceed the good one by more than 100 ms. A good limit of 500 with a bad
        /// limit of 550 becomes 500 and 600, and a good limit below 10 resets the pair to 10 and
        /// 100. The window holds at least 2 acks.
        /// </summary>
        public void SetQualityIndicatorSettings(uint coolDownTime, uint badPingDuration, uint goodPingDuration, uint pingAmount4TriggeringQI, int wifiThresholdWeak = -79, int wifiThresholdStrong = -67)
        {
            _warningMsgCoolDownTime = coolDownTime;
            if (_warningMsgCoolDownTime < TIMESPAN_MININUM_SQI_COOL_DOWN)
            {
                _warningMsgCoolDownTime = TIMESPAN_MININUM_SQI_COOL_DOWN;
            }

            _limitOfPingDuration = badPingDuration;
            _goodLimitOfPingDuration = goodPingDuration;
            //2 set min max valid value
            if(_goodLimitOfPingDuration + 100 >= _limitOfPingDuration)
            {
                if(_goodLimitOfPingDuration < 10)
                {
                    _limitOfPingDuration = 100;
                    _goodLimitOfPingDuration = 10;
                }
                else
                {
                    _limitOfPingDuration = _goodLimitOfPingDuration + 100;
                }
            }

            _savedPingArraySize = pingAmount4TriggeringQI;
            if (_savedPingArraySize < 2)
            {
                _savedPingArraySize = 2;
            }

            // RSSI
            if (wifiThresholdStrong > -30)
            {
                wifiThresholdStrong = -30;
            }

            // The strong threshold is capped at -30, and the weak one must sit at least 10 below
            // it. Weak -70 with strong -67 becomes -77, while the defaults of -79 and -67 pass
            // unchanged.
            if (wifiThresholdWeak >= (wifiThresholdStrong - 10))
            {
                wifiThresholdWeak = wifiThresholdStrong - 10;
            }
            _RSSI.WifiThresholdWeak = wifiThresholdWeak;
            _RSSI.WifiThresholdStrong = wifiThresholdStrong;
        }
        
        /// <summary>
        /// Syncs the tracked videos with a list of UI indexes. Index 0 is skipped when adding and
        /// position 0 when removing, so the main video stays. An index not yet tracked is added
        /// once for each time it appears in uiIndex.
        /// </summary>
        public void UpdateVideoUIIndex(List<int> uiIndex, bool tmmMode)
        {
            bool acquired = false;
            try
            {
                if (acquired = _mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
                {
                    List<int> addIndex = new List<int>();                   // Add index list
                    List<int> removeIndex = new List<int>();                // Remove index list

                    // Add index list
                    foreach (var iterator in uiIndex)
                    {
                        int idx = iterator;
                        if (idx != 0)
                        {
                            if (_videoList.Find(x => x.GetIndex() == idx) == null)
                            {
                                addIndex.Add(idx);
                            }
                        }
                    }

                    // Remove index list
                    for (int index = 1; index < _videoList.Count; index++)
                    {
                        int idx = _videoList[index].GetIndex();
                        if (!uiIndex.Contains(idx))
                        {
                            removeIndex.Add(index);
                        }
                    }

                    // Remove video list
                    for (int i = removeIndex.Count - 1; i >= 0; i--)
                    {
                        // Removes from the highest stored position down, so the positions still to
                        // be removed stay valid.
                        _videoList.RemoveAt(removeIndex[i]);
                    }

                    // Add video list
                    foreach (var element in addIndex)
                    {
                        _videoList.Add(new BenchmarkVideo(element));
                    }
                }
            }
            finally
            {
                if (acquired)
                {
                    _mutex.ReleaseMutex();
                }
            }
        }
        
        /// <summary>
        /// indexUI here and in the other per-video methods is a position in _videoList, not the
        /// index given to UpdateVideoUIIndex, and a position past the end falls back to the main
        /// video. The heartbeat counts a frame only when indexUI itself is 0, so frames redirected
        /// to the main video are not counted there.
        /// </summary>
        public void UpdateFps(int indexUI)
        {
            _mutex.WaitOne();
            if (_videoList.Count > indexUI)
            {
                _videoList[indexUI].UpdateFPS();
            }
            else
            {
                _videoList[0]?.UpdateFPS();
            }
            
            // FPS를 세션당 초당 평균 FPS 계산을 위해서 메인만 받아온다.
            if (indexUI == 0)
            {
                _sessionHeartbeat.CountFps(1);
            }

            _mutex.ReleaseMutex();
        }

        /// <summary>
        /// Returns the frames counted in the last completed one-second window.
        /// </summary>
        public uint GetFpsLast(int indexUI)
        {
            _mutex.WaitOne();
            int trueIndexUI = indexUI;
            if (_videoList.Count <= indexUI)
            {
                trueIndexUI = 0;
            }
            var fpsData = _videoList[trueIndexUI].GetInfo(BenchmarkVideo.VIDEO_INFO.INFO_FPS).Last;
            
            _mutex.ReleaseMutex();
            return fpsData;
        }
        
        /// <summary>
        /// Completes the outstanding RTT probe; an ack with no probe pending is ignored.
        /// </summary>
        public void UpdateRttAck()
        {
            _mutex.WaitOne();

            if (_rtt.Start != 0)
            {
                // Wrap-safe elapsed ms. A zero result is bumped to 1 so it always registers
                // and clears Start.
                _rtt.Current = (uint)Environment.TickCount - _rtt.Start;
                if (_rtt.Current == 0)
                {
                    _rtt.Current = 1;
                }

                if (_rtt.Current > 0)
                {
                    _rtt.UpdateMinMax(_rtt.Current);
                    _rtt.Counter++;
                    _rtt.Total += _rtt.Current;
                    _rtt.Start = 0;
                }
            }
            _mutex.ReleaseMutex();
        }

        /// <summary>
        /// Unlike UpdateFps, this ignores an out-of-range position instead of charging the data to
        /// the main video.
        /// </summary>
        public void UpdateBpsVideoDataSize(uint dataSize, int indexUI)
        {
            _mutex.WaitOne();

            if (_videoList.Count > indexUI)
            {
                _videoList[indexUI].UpdateBpsVideoDataSize(dataSize);
            }
            
            _mutex.ReleaseMutex();
        }

        /// <summary>
        /// Same rule as UpdateBpsVideoDataSize: out-of-range positions are dropped.
        /// </summary>
        public void UpdateRft(uint frameTime, int indexUI)
        {
            _mutex.WaitOne();

            if (_videoList.Count > indexUI)
            {
                _videoList[indexUI].UpdateRft(frameTime);
            }

            _mutex.ReleaseMutex();
        }

        /// <summary>
        /// Bytes, in the units of dataSize, received during the last completed second.
        /// </summary>
        public uint GetBpsLast(int indexUI)
        {
            _mutex.WaitOne();
            int trueIndexUI = indexUI;
            if (_videoList.Count <= indexUI)
            {
                trueIndexUI = 0;
            }
            var bpsData = _videoList[trueIndexUI].GetInfo(BenchmarkVideo.VIDEO_INFO.INFO_BPS);
            _mutex.ReleaseMutex();
            return  bpsData.Last;
        }

        /// <summary>
        /// Read without the mutex.
        /// </summary>
        public uint GetPingLatency()
        {
            return _ping.Latency;
        }

        public double GetRttAverage()
        {
            _mutex.WaitOne();
            var rtt = _rtt.Average;
            _mutex.ReleaseMutex();
            return rtt;
        }

        public double GetPingAverage()
        {
            _mutex.WaitOne();
            var rtt = _ping.Average;
            _mutex.ReleaseMutex();
            return rtt;
        }

        /// <summary>
        /// Returns uint.MaxValue as a double until the first ack arrives, because Min starts at
        /// that value.
        /// </summary>
        public double GetPingMin()
        {
            _mutex.WaitOne();
            var ret = _ping.Min;
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// BenchmarkVideo.UpdateTick computes averages only for FPS and BPS.
        /// </summary>
        public double GetVideoAverageInfo(BenchmarkVideo.VIDEO_INFO info, int indexUI = 0)
        {
            _mutex.WaitOne();
            int trueIndexUI = indexUI;
            if (_videoList.Count <= indexUI)
            {
                trueIndexUI = 0;
            }
            var ret = _videoList[trueIndexUI].GetInfo(info).Average;
            _mutex.ReleaseMutex();
            return ret;
        }
        #endregion
        
        /// <summary>
        /// Marks that streaming has started, which lets Run feed the heartbeat. It also records the
        /// first-frame time on that video, falling back to the main video, and a repeated call on
        /// the same video resets its statistics.
        /// </summary>
        public void UpdateReceivedFirstFrameTick(int indexUI)
        {
            bool acquired = false;
            try
            {
                if (acquired = _mutex.WaitOne(TIMEOUT_WAIT_MUTEX))
                {
                    if (!_hasFirstFrameArrived)
                    {
                        _hasFirstFrameArrived = true;
                    }

                    if (indexUI < _videoList.Count)
                    {
                        _videoList[indexUI].UpdateReceivedFirstFrameTick();
                    }
                    else
                    {
                        var item = _videoList[0];
                        item?.UpdateReceivedFirstFrameTick();
                    }
                }
            }
            finally
            {
                if (acquired)
                {
                    _mutex.ReleaseMutex();
                }
            }
        }

        /// <summary>
        /// Run calls this once per second after the first frame and once when it exits. It adds the
        /// main video's last-second data in KB and counts one second. At the end of the period, or
        /// when forced, it reports and restarts with the default 300-second period, because Reset
        /// is called without an argument.
        /// </summary>
        public void UpdateSessionHeartbeat(bool forceSend = false)
        {
            double fps = GetBpsLast(0) / 1024d;
            _sessionHeartbeat.CountBandwidth(fps);
            _sessionHeartbeat.TimeElapsed();

            if (_sessionHeartbeat.Timeup || forceSend)
            {
                _listener?.OnSessionHeartbeat(_sessionHeartbeat.ElapsedTime, _sessionHeartbeat.AveragePing, 
                    _sessionHeartbeat.AverageFPS, _sessionHeartbeat.AverageBandwidth);
                _sessionHeartbeat.Reset();
            }
        }
    }
}
