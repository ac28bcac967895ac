/*
 * Base for flow tasks that talk over a local bidirectional socket and run periodic handlers from a
 * polled timer table. Run creates a fresh unique id, then starts the socket as server or client.
 * It retries the configured port five times before scanning upward through up to 10000 ports, then
 * starts the logger and raises OnRunEnded. Received frames are copied to exact size and then
 * either parsed as JSON or handed on raw to the subclass. Timers are kept in a dictionary keyed by
 * int and fire only when a subclass calls HandleTimer; set, kill and fire all share one lock.
 */
using System;
using System.Collections.Concurrent;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using common.IPC;
using solmetix.Communication;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Flows
{
    public abstract class BaseTask : IBaseTask, ILogSource
    {
        #region Definitions
        /// <summary>
        /// One timer entry. TimeToEmit holds 0 until the first HandleTimer pass arms it, then the
        /// tick of its last scheduled emission; TimeSpan is the period in the same units as
        /// Time.GetTickCount.
        /// </summary>
        protected class TimerHandler
        {
            public long TimeToEmit { get; set; }
            public long TimeSpan { get; set; }
            public Action Handler { get; set; }
        }
        

        /// <summary>
        /// Members take values from 0 upward in order, and those values are the int keys in the
        /// timer table, so reordering members changes which timer an id refers to.
        /// </summary>
        protected enum TimerId
        {
            SyncKeyboardLockStatus,
            ReportPerformanceStatus,
            SendSwitchMonitorCmd,
            ShowWarningBar,
            DetectLightTheme,
            ReportWindowSizeToBg,
            StartVideoPerformanceLog,
            StopVideoPerformanceLog,
            SyncClipboard2Data,
            CleanClipboard,
            RemoteUsbInitTimeout,
            RemoteUsbAttachTimeout,
            RemoteUsbHandleHotkey,
            CheckV3,
            CheckAccountChanged,
            RemoteusbDeviceChange,
            SendKibana,
            UpdateAccessToken,
            DoVerify,
            CheckUsbStub,
            CheckUsbStubTimeout,
            IdleCheck,
            SetupDynamicResolution,
            SaveNotification,
            PlaySound,
            GetNotification,
            // The other version's names for the remote USB timers above: each sets and kills, or
            // its handler kills, the same timer.
            RemoteUsb = RemoteUsbInitTimeout,
            HotkeyUsbChange = RemoteUsbHandleHotkey,
            RemoteUsbTimeout = RemoteUsbAttachTimeout,
            RemoteUsbDeviceChange = RemoteusbDeviceChange
        }
        
        #endregion
        
        #region Internal parameters
        private BidirectionalSocket _internalSocket;
        /// <summary>
        /// Keyed by timer id, so there is at most one entry per id and setting an id again replaces
        /// its entry.
        /// </summary>
        private ConcurrentDictionary<int, TimerHandler> _timerHub = new ConcurrentDictionary<int, TimerHandler>();
        private readonly object _lockTimer = new object();
        #endregion

        /// <summary>
        /// By default the task is a client on port 3520; Run uses Port as the first port to try.
        /// </summary>
        public BaseTask(BidirectionalSocket.RoleType role=BidirectionalSocket.RoleType.Client, int port = 3520)
        {
            UniqueId = "";
            SocketId = 0;
            Port = port;
            _internalSocket = new BidirectionalSocket(role);
        }

        public virtual string ModuleName => "BaseTask";

        #region Internal handler
        protected BidirectionalSocket InternalSocket => _internalSocket;
        #endregion
        public string UniqueId { get; set; }

        protected int SocketId { get; set; }
        protected int Port { get; set; }

        protected abstract bool OnReceiveJson(JsonNode jNode, int socketId = 0);
        protected abstract void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0);
        protected abstract bool InitLogger();
        protected abstract void OnSyncCleanClipboard();
        protected abstract void OnUpdateVoiceCallStatus(bool status);

        void OnReceiveInternal(UIReqHeader header, byte[] data, int bytesReceived, int socketId = 0)
        {
            // The receive buffer may be longer than the frame, so exactly bytesReceived bytes are
            // copied and handlers never see leftover data.
            var recvBuffer = new byte[bytesReceived];
            Array.Copy(data, recvBuffer, bytesReceived);
            switch ((UIReqTag)header.tag)
            {
                case UIReqTag.JSON:
                    var reader = new Utf8JsonReader(recvBuffer);
                    // A malformed JSON frame makes JsonNode.Parse throw, and OnReceiveJson is not
                    // called for it; the bool it returns is discarded here.
                    var jNode = JsonNode.Parse(ref reader);
                    OnReceiveJson(jNode, socketId);
                    break;
                default:
                    {
                        OnReceiveRaw((UIReqTag)header.tag, recvBuffer, bytesReceived, socketId);
                        break;
                    }
            }
            
        }
        
        public virtual async Task Run()
        {
            CLogger.LOG_INFO(ModuleName, "BaseTask.Run()");
            // A new 32-hex-digit id without dashes is made on every call to Run, replacing the
            // empty one set in the constructor.
            UniqueId = Guid.NewGuid().ToString("N");
            var nPort = Port;
            var keepTrying = true;
            int nTry = 0, retVal;
            // Up to five attempts are made on the configured port, one second apart; a negative
            // result from Start counts as failure.
            while (nTry < 5)
            {
                retVal = InternalSocket.Start(OnReceiveInternal, nPort);
                if (retVal < 0)
                {
                    CLogger.LOG_DEBUG(ModuleName, "Failed to start socket({0})", retVal);
                    await Task.Delay(1000);
                    nTry++;
                    continue;
                }

                if (InternalSocket.Role == BidirectionalSocket.RoleType.Server)
                {
                    CLogger.LOG_INFO(ModuleName, "Bind port {0} successfully({1})", nPort, nTry);
                    // As a server, Run then waits through AsyncHelper.DoItIf (1000, 20) for the
                    // socket group to hold more than one entry. It logs "client connected"
                    // afterwards whatever the result.
                    await AsyncHelper.DoItIf(1000, 20, () => InternalSocket.SocketGroup.Count > 1);
                    CLogger.LOG_DEBUG(ModuleName, " client connected...");
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, "Connect to port {0} successfully({1})", nPort, nTry);
                }

                keepTrying = false;
                break;
            }

            if (keepTrying)
            {
                // After the retries fail, ports are tried upward from the base with no delay; for
                // example, with base 3520 the scan covers 3520 through 13519, and a port counts
                // only when Start returns more than 0.
                for (nTry = 0; nTry < 10000; ++nTry)
                {
                    if (InternalSocket.Start(OnReceiveInternal, nPort + nTry) > 0)
                    {
                        keepTrying = false;
                        break;
                    }
                }
                if (keepTrying)
                {
                    CLogger.LOG_ERR(ModuleName, "Unable to bind port {0}-{1}", nPort, nPort + 10000);
                }
                else
                {
                    if (InternalSocket.Role == BidirectionalSocket.RoleType.Server)
                    {
                        CLogger.LOG_INFO(ModuleName, "Bind port {0} successfully", nPort + nTry);
                    }
                    else
                    {
                        CLogger.LOG_INFO(ModuleName, "Connect to port {0} successfully", nPort + nTry);
                    }
                }
            }

            // If the logger cannot start, the WPF application is shut down, yet OnRunEnded below
            // is still raised.
            if (!InitLogger())
            {
                ShutdownApp();
            }
            OnRunEnded?.Invoke();
        }

        /// <summary>
        /// Raised when Run has brought the task's socket and logger up.
        /// </summary>
        public event Action OnRunEnded;

        // Apart from Run, so that a task's socket runs where WPF is not loaded (the tests, under Mono).
        static void ShutdownApp() => Application.Current.Shutdown();

        protected void StartConnecting(BidirectionalSocket.RoleType role, int port)
        {
            Port = port;
            // Replaces the socket with a new one in the given role; the new port takes effect on
            // the next Run.
            _internalSocket = new BidirectionalSocket(role);
        }

        public bool IsConnected
        {
            get
            {
                // Before the socket has an underlying connection object, the task reports not
                // connected instead of throwing.
                if (InternalSocket.SelfSocketData.socket == null)
                {
                    return false;
                }

                return InternalSocket.SelfSocketData.socket.Connected;
            }
        }

        protected void HandleTimer()
        {
            var dwTick = Time.GetTickCount();
            lock (_lockTimer)
            {
                foreach (var pair in _timerHub)
                {
                    // A fresh timer does not fire on the pass that arms it; this makes its first
                    // emission come one period after the first HandleTimer call, not after
                    // SetTimer.
                    if (pair.Value.TimeToEmit == 0)
                    {
                        pair.Value.TimeToEmit = dwTick;
                    }
                    else if (dwTick - pair.Value.TimeToEmit >= pair.Value.TimeSpan)
                    {
                        // The schedule advances by one period, not to now, so a late timer catches
                        // up over later passes: armed at 1000 with span 500, a pass at 1700 fires
                        // and sets 1500, a pass at 1800 skips, and one at 2000 fires again.
                        pair.Value.TimeToEmit += pair.Value.TimeSpan;
                        // Handlers run inside the lock, so SetTimer or KillTimer from another
                        // thread waits until the pass ends; the same thread may call them, since
                        // the lock is re-entrant.
                        pair.Value.Handler?.Invoke();
                    }
                }
            }
        }

        protected void SetTimer(int timerId, int timeSpan, Action handler)
        {
            var timerHandler = new TimerHandler
            {
                TimeToEmit = 0,
                TimeSpan = timeSpan,
                Handler = handler
            };
            lock (_lockTimer)
            {
                // Setting an existing id replaces its entry with a fresh one at TimeToEmit 0,
                // which restarts its schedule.
                _timerHub.AddOrUpdate(timerId, timerHandler, (k, v) => timerHandler);
            }
        }

        protected void KillTimer(int timerId)
        {
            lock (_lockTimer)
            {
                // Killing an id with no entry does nothing.
                _timerHub.TryRemove(timerId, out _);
            }
        }

        // The timer id enums (TimerId and its other names) share these numbers.
        protected void SetTimer(Enum timerId, int timeSpan, Action handler) => SetTimer(Convert.ToInt32(timerId), timeSpan, handler);
        /// <summary>
        /// Enum members that share a number address the same table entry, so an alias kills the
        /// timer set under its other name.
        /// </summary>
        protected void KillTimer(Enum timerId) => KillTimer(Convert.ToInt32(timerId));
    }
}
