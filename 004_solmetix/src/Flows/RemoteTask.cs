/*
 * Handles the UI side of a remote-control session: it takes raw messages and JSON responses from
 * tab windows and passes them on to tab view models, the media manager and session control, and it
 * decides how tabs close. Raw tab-window events first record each tab's window handle and its
 * selected and activated flags, and only then run the focus callbacks. JSON UI responses are
 * dispatched on their Response code to property updates, frame-rate limits, initialization data or
 * video pausing. Closing runs through GetPermission, which may ask for confirmation during a file
 * transfer or route the close through the session-note panel, and through HandleTabClosed, which
 * releases video and closes every remaining tab and window once no video tab is left. The Tabs
 * collection, _sessionDataModel, _mediaManager and _sessionCtrl are the shared state these paths
 * read and change.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Media;
using System.Windows.Interop;
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;
using common.IPC;
using solmetix.Sessions;
using AlbeNix;
using System.Drawing;
using ChromeTabs;
using solmetix.Controls;
using solmetix.Sessions.Info;
using System.Management;
using solmetix.Sessions.FTC;
using solmetix.DragDrop;
using solmetix.RemoteUsb;
using Rectangle = System.Drawing.Rectangle;
using MessageBox = System.Windows.MessageBox;
using WinForms = System.Windows.Forms;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, solmetix.Communication.IRemoteUsbSocketListener, ICameraSourceListener
    {
        private const int TIMESPAN_SYNC_KEYBOARD_LOCK_STATUS = 1000;
        private const int TIMESPAN_REPORT_PERFORMANCE_STATUS = 1000;
        private const int TIMESPAN_WAIT_FOR_POPUP_READY = 8000;
        private const int TIMESPAN_INIT_REMOTEUSB_TIMEOUT = 30000;
        private const int TIMESPAN_REMOTEUSB_DEV_CHANGE = 1000;
        private const int TIMESPAN_REMOTEUSB_ATTACH = 500;
        private const int TIMESPAN_REMOTEUSB_SEND_KIBANA = 500;
        private const int TIMESPAN_REMOTEUSB_ATTACH_TIMEOUT = 60000;
        private const int TIMESPAN_REMOTEUSB_HANDLE_HOTKEY = 500;
        private const string LayerNameProgressDialog = "InSessionFTProgress";
        private IPCHandler _ipcHandler;         // for source
        private SessionConnectInfo _sessionConnectInfo;
        private SessionStatusInfo _sessionStatusInfo;
        private ClipboardSocket _srcV3Socket;   // for clipboard and rdp hyperlink
        private RemoteUsbSocket _v3RemoteUsbSocket;
        public const int NET_SRCV3_PORT = 3640; // default port for Source V3 to connect to V4 for Clipboard Sync
        private long _pendingCB2DataSize;
        private bool _hideClipboardSyncAlert;
        private readonly object _audioLock = new object();
        private bool _cleanClipboard;
        private AudioPlayer _audioPlayer;
        private SessionCtrl _sessionCtrl;
        private bool _reconnecting;
        private VideoTimeInfo _videoTimeInfo = new VideoTimeInfo();
        private MediaManager _mediaManager;
        private VIDEO_DECODER_TYPE _videoDecoderType;
        private VIDEO_RENDERER_TYPE _videoRendererType;
        private RecordingManager _recordingManager;
        private RemoteOperation _lastRemoteOperation;
        private bool _nextMonitorClicked;
        /// <summary>
        /// Created signaled, so the first wait on this event passes at once; after that, each wait
        /// consumes the signal until something sets it again.
        /// </summary>
        private AutoResetEvent _arrangeTMMEvent = new AutoResetEvent(true);
        private FileTransferHelper _fileTransferHelper = new FileTransferHelper();
        private FileManager _fileManager;
        private MessageInputDialogViewModel _chatVM;
        private bool _isRemoteMicDisableByAdmin;
        private VideoPerformanceLogger _videoPerformanceLogger;
        /// <summary>
        /// Starts at 0xFFFFFFF0u, the same initial value as _displayIdOfPreviousFrame and
        /// _previousDisplayId.
        /// </summary>
        public uint ForceSingleVideoAck { get; set; } = 0xFFFFFFF0u;
        private uint _sosArDrawType;
        private bool _isSButtonDown;
        /// <summary>
        /// Starts true, so the first frame handled after construction can be told apart from later
        /// ones.
        /// </summary>
        private bool _firstFrame = true;
        private uint _displayIdOfPreviousFrame = 0xFFFFFFF0u;
        private TaskCompletionSource<(string uiKey, ModalMsgBoxViewModel modalVM)> _genericMsgBoxCompletionSource;
        private bool _toSwitchToPreferredMonitor;
        /// <summary>
        /// Concurrent map from a string key to its RemotePrint, so entries can be added and removed
        /// from different threads without an outside lock.
        /// </summary>
        private ConcurrentDictionary<string, RemotePrint> _remotePrintTasks = new ConcurrentDictionary<string, RemotePrint>();
        private bool _stopVideoDispatching;
        private uint _previousDisplayId = 0xFFFFFFF0u;
        /// <summary>
        /// The map is concurrent, but each value is a plain List&lt;T&gt;, which is not thread-safe
        /// on its own.
        /// </summary>
        private ConcurrentDictionary<uint, List<IVideoDataListener>> _videoDataListeners = new ConcurrentDictionary<uint, List<IVideoDataListener>>();
        private readonly object _lockVideoDataListeners = new object();
        private IPerformanceStatusListener _performanceStatusListener;
        private RemoteMicMgr _remoteMicMgr;
        private IRISCommand.MICROPHONE_STATUS _remoteMicStatus;
        private RemoteCameraMgr _remoteCameraMgr;
        private VoiceChatMgr _voiceChatMgr;
        private Thread _voiceCallTimer;
        public bool _isVoiceCallStop;
        private OSCredential _sosOSCredential = new OSCredential();
        private DataObjectEx _dataObject;
        private TaskCompletionSource<bool> _taskSendDragInfoCompletionSource;
        private int _v3MainPageHwnd;
        public string _detachHardwareId = "";
        public bool _isRemoteUsbReady = true;
        /// <summary>
        /// Public and mutable, keyed by a string with a bool flag per entry; plain Dictionary, so
        /// callers on different threads need their own coordination.
        /// </summary>
        public Dictionary<string, bool> _attachHistory = new Dictionary<string, bool>();
        /// <summary>
        /// Thread-safe FIFO of DeviceItem entries, so one thread can enqueue while another drains.
        /// </summary>
        private ConcurrentQueue<DeviceItem> _deviceForKibana = new ConcurrentQueue<DeviceItem>();
        private RemoteUsbAutoRedirectHelper _usbAutoRedirectHelper;
        private const int RDP_MAX_DIMENSION = 8192;
        private const int RDP_MIN_DIMENSION_WIDTH = 800;
        private const int RDP_MIN_DIMENSION_HEIGHT = 600;
        private System.Drawing.Size _sizeRDPAdaptiveRenderArea;

        /// <summary>
        /// Marks the task as a Remote session and builds its three channels: an IPC handler in the
        /// SRC_SESSION role that reports back to this object as its IPCListener, plus clipboard and
        /// remote-USB sockets, both in the client role.
        /// </summary>
        public RemoteTask(App app = null) : base(app)
        {
            SessionType = SessionTypeDefs.Remote;
            _ipcHandler = new IPCHandler(IPC_ROLE.SRC_SESSION, this);
            _srcV3Socket = new ClipboardSocket(BidirectionalSocket.RoleType.Client);
            _v3RemoteUsbSocket = new RemoteUsbSocket(TCP_CONN_TYPE.SRCV4_REMOTEUSB, BidirectionalSocket.RoleType.Client);
        }

        /// <summary>
        /// Used as the log tag in every CLogger call in this class.
        /// </summary>
        public override string ModuleName { get { return "RemoteTask"; } }
        public uint CurrentVideoTimeStamp { get; set; }

        public SessionCtrl SessionControl => _sessionCtrl;
        public DEV_TYPE SrsDevType => _sessionDataModel.BaseSetting.SrsDevType;
        /// <summary>
        /// Null while no session control exists, because of the null-conditional access.
        /// </summary>
        public Benchmark BenchmarkObj { get => _sessionCtrl?.BenchmarkObj; }
        /// <summary>
        /// Created lazily on the first get; later gets return the same instance, so MessageBoxClick
        /// is subscribed only once.
        /// </summary>
        public MessageInputDialogViewModel ChatVM
        {
            get
            {
                if (_chatVM == null)
                {
                    _chatVM = new MessageInputDialogViewModel();
                    _chatVM.LayerHorizontalAlignment = HorizontalAlignment.Center;
                    _chatVM.LayerVerticalAlignment = VerticalAlignment.Top;
                    // Thickness is (left, top, right, bottom): with a PopupWidth of 400 the popup
                    // gets a left margin of 200 and a top margin of 40.
                    _chatVM.ContentMargin = new Thickness(_chatVM.PopupWidth / 2, 40, 0, 0);
                    _chatVM.MessageBoxClick += MessageBoxClick;
                }
                return _chatVM;
            }
        }

        /// <summary>
        /// Set when a session note is shown with stopOperating, or when a close request finds the
        /// session already disconnected; GetPermission then masks the tab instead of showing the
        /// note panel.
        /// </summary>
        public bool TerminateAfterSessionNote { get; private set; }
        public TaskCompletionSource<(string uiKey, ModalMsgBoxViewModel modalVM)> GenericMessageBoxCompletionSource { get => _genericMsgBoxCompletionSource; }

        /// <summary>
        /// Routes an incoming raw message by its tag: control messages, tab-window state events and
        /// relays are handled here, and every other tag is logged and passed to the base class.
        /// </summary>
        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            switch (tag)
            {
                case UIReqTag.Control:
                    ControlMsg msg = ControlMsg.FromBytes((byte[])data);
                    switch (msg.type)
                    {
                        // For message type 10, only the size packed in lparam is logged: the low
                        // word is the width and the high word the height, so lparam 0x02D00500
                        // logs 1280,720.
                        case 10:        //WM_SIZE
                            uint height = Win32.HiWord(msg.lparam);
                            uint width = Win32.LoWord(msg.lparam);
                            CLogger.LOG_INFO(ModuleName, "{0},{1}", width, height);
                            break;
                    }
                    break;
                // The payload is UTF-8 JSON carrying WindowState, TabWinHwnd and UIKey; a missing
                // or non-numeric field makes the casts throw.
                case UIReqTag.TabWinEvent:
                    JsonReaderOptions options = new JsonReaderOptions();
                    Utf8JsonReader reader = new Utf8JsonReader(data, options);
                    var jNode = JsonNode.Parse(ref reader);
                    WinState winState = (WinState)(int)jNode["WindowState"];
                    // The handle is read as a 32-bit int before it is wrapped in an IntPtr.
                    IntPtr hWnd = new IntPtr((int)jNode["TabWinHwnd"]);
                    string uiKey = (string)jNode["UIKey"];
                    // Events for a UIKey not present in Tabs are dropped silently.
                    if (Tabs.ContainsKey(uiKey))
                    {
                        ITabBase itb = Tabs[uiKey].ViewModel;
                        if (itb != null)
                        {
                            bool stateChanged = false;

                            // Compared before the assignment, so stateChanged is true only when
                            // the tab window handle really changes.
                            stateChanged = itb.HWNDTabWin != hWnd;
                            itb.HWNDTabWin = hWnd;

                            // Re-arms the keyboard hook only when a new, non-zero window handle
                            // arrives, and only when overriding keyboard keys is off and a hook is
                            // registered.
                            if (itb.HWNDTabWin != IntPtr.Zero && stateChanged)
                            {
                                if (itb is TabRemote tr && !_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(SIF.OVERRIDE_KEYBOARD_KEYS) && tr.KeyboardHook != null)
                                {
                                    tr.KeyboardHook?.Invoke(true);

                                    // Runs in the background and is not awaited, so event handling
                                    // continues while WM_ACTIVATE is posted to the attached window
                                    // 100 ms later.
                                    Task.Run(async () =>
                                    {
                                        await Task.Delay(100); // wait for foreground activated
                                        Win32.PostMessage(tr.HWNDAttached, Win32.WM_ACTIVATE, (int)tr.HWNDAttached, 0);
                                    });
                                }
                            }

                            // A selected tab keeps focus when its window is deactivated, and an
                            // unselected tab does not gain focus when its window is activated;
                            // selecting or unselecting always moves focus.
                            switch (winState)
                            {
                                case WinState.Activated:
                                    itb.IsActivated = true;
                                    if (itb.IsSelected)
                                    {
                                        OnTabFocused(itb);
                                    }
                                    break;
                                case WinState.Deactivated:
                                    itb.IsActivated = false;
                                    if (!itb.IsSelected)
                                    {
                                        OnTabLostFocus(itb);
                                    }
                                    break;
                                case WinState.Selected:
                                    itb.IsSelected = true;
                                    // Stand-alone tabs whose parent window implements
                                    // IBlockingViewNotification show any layers that were deferred
                                    // while they were not selected.
                                    if (itb is IStandAloneWndModel setVM && setVM.ParentWindow is IBlockingViewNotification bvc)
                                    {
                                        bvc.ShowDeferralLayers();
                                    }
                                    OnTabFocused(itb);
                                    break;
                                case WinState.UnSelected:
                                    itb.IsSelected = false;
                                    OnTabLostFocus(itb);
                                    break;
                                case WinState.LocationChanged:
                                    OnTabLocationChanged(itb);
                                    break;
                            }
                        }
                    }
                    break;
                case UIReqTag.Relay:
                    HandleRelay((byte[])data, bytesReceived);
                    break;
                // Logs the first payload byte in hex before deferring to the base handler.
                default:
                    CLogger.LOG_INFO(ModuleName, "OnReceiveRaw=>{0:X2}, socket={1}, received={2}", data[0], socketId, bytesReceived);
                    base.OnReceiveRaw(tag, (byte[])data, bytesReceived, socketId);
                    break;
            }
        }

        /// <summary>
        /// The base handler runs first; the null check on info comes after it, so the base also
        /// sees a null info.
        /// </summary>
        protected override void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            base.OnUIUpdated(info, jNode);
            int response = -1;

            if (info == null)
            {
                throw new ArgumentNullException("Tab info is null");
            }
            // When the message has no Response field, response stays -1 and none of the cases
            // below run.
            if (jNode["Response"] != null)
            {
                response = jNode["Response"].GetValue<int>();
            }

            switch (response)
            {
                case (int)TabBase.UIResponse.ParsePropertyChange:
                    ParsePropertyChange(info, jNode);
                    break;
                // Calls LimitFPS with (true, 1) on activation, except for a Mac device whose
                // active display id is 0xFFFFFFFEu.
                case (int)TabBase.UIResponse.ActivateWindow:
                    if (info?.ViewModel is TabRemote vmTabRemote && !(SrsDevType == DEV_TYPE.DEV_TYPE_MAC && _sessionDataModel.ActiveDisplayId == 0xFFFFFFFEu))
                    {
                        _mediaManager?.LimitFPS(vmTabRemote.UIKey, true, 1);
                    }
                    break;
                case (int)TabBase.UIResponse.DeActivateWindow:
                    // On deactivation, LimitFPS is called with (false, 0) only if the tab is still
                    // selected.
                    if (info?.ViewModel is TabRemote vmTabRemote2 && vmTabRemote2.IsSelected)
                    {
                        _mediaManager?.LimitFPS(vmTabRemote2.UIKey, false, 0);
                    }
                    break;
                case (int)TabBase.UIResponse.RequestInitialize:
                    // init a few constants for activation
                    int minWndWidth = MIN_WINDOW_WIDTH;
                    int minWndHeight = MIN_WINDOW_HEIGHT;
                    // Sends the minimum window size to the tab's UI under the keys MinWinWidth and
                    // MinWinHeight.
                    UIDataSync(info.ViewModel.UIKey, new Dictionary<string, object> { { "MinWinWidth", minWndWidth }, { "MinWinHeight", minWndHeight } });
                    break;
                case (int)TabBase.UIResponse.PauseVideo:
                    HandleVideoPause(info, jNode);
                    break;
            }
        }

        //response: JsonObject = > Every key should be a prop name of current ViewModel
        private void ParsePropertyChange(TabInfo info, JsonNode jNode)
        {
            string response_key;

            // Each key other than the four metadata keys is either a command action or a property
            // to set; property values must be JSON strings, because GetValue<string> throws for
            // numbers or booleans.
            foreach (var pair in jNode.AsObject())
            {
                response_key = pair.Key;
                if (response_key == "Response" || response_key == "Result" || response_key == "UIKey" || response_key == "VideoWnd")
                {
                    continue;
                }
                if (response_key == "CommandAction")
                {
                    string cmd_action = pair.Value.GetValue<string>();
                    CLogger.LOG_INFO(ModuleName, "Received a command action:" + cmd_action);
                    // Started without awaiting, so a slow or failing command action does not hold
                    // up the remaining keys.
                    _ = ExecuteCommandAction(cmd_action, info, jNode);
                    continue;
                }
                if (pair.Value != null)
                {
                    CLogger.LOG_INFO(ModuleName, "key:{0}, value:{1}", pair.Key, pair.Value);
                    string valString = pair.Value.GetValue<string>();
                    // Sets the view-model property named by the key, passing the value as a
                    // string; JSON null values are skipped.
                    info.ViewModel.SetPropValue(pair.Key, valString);
                }
            }
        }

        /// <summary>
        /// Does nothing unless PauseVideo is present; any value above 0 pauses and 0 or below
        /// resumes, for the UIKey taken from the JSON rather than from info.
        /// </summary>
        private void HandleVideoPause(TabInfo info, JsonNode jNode)
        {
            if (jNode["PauseVideo"] != null)
            {
                bool pauseVideo = jNode["PauseVideo"].GetValue<int>() > 0;
                string primitiveUIKey = jNode["UIKey"].GetValue<string>();
                PauseVideo(pauseVideo, primitiveUIKey);
            }
        }

        /// <summary>
        /// Adds a step after the base handling: when the base returns 0 and Dimension has at least
        /// five entries, the fifth entry's flags update the full-screen menu.
        /// </summary>
        protected override int HandleDimension(TabInfo info, JsonNode jNode)
        {
            var result = base.HandleDimension(info, jNode);
            if (result == 0 && jNode["Dimension"] != null)
            {
                var jArray = jNode["Dimension"].AsArray();
                if (jArray.Count >= 5)
                {
                    // Tests bit value 2 of the fifth entry: 3 gives 3 & 2 = 2, a full window, so
                    // the menu gets false; 1 gives 0, so it gets true.
                    bool isFullWindow = (jArray[4].GetValue<int>() & 2) > 0;
                    (info?.ViewModel as TabRemote)?.UpdateFullScreenMenu(!isFullWindow);
                }
            }

            return result;
        }

        /// <summary>
        /// Dereferences _mediaManager directly, so it must already exist when a pause or resume
        /// request arrives.
        /// </summary>
        private void PauseVideo(bool pause, string uiKey)
        {
            if (pause)
            {
                _mediaManager.PauseVideo(uiKey);
            }
            else
            {
                _mediaManager.ResumeVideo(uiKey);
            }
        }

        /// <summary>
        /// The AR-list path waits 100 ms and invokes OnShowSessionNote with its last argument true;
        /// it skips the subscription check and the note hand-over that ShowSessionNote performs.
        /// </summary>
        private async Task ShowSidePanel(TabRemote tabVM, bool forceShow = false, bool stopOperating = false, bool sendNotes = true, bool showArList = false)
        {
            if (tabVM == null)
                return;

            if (showArList)
            {
                await Task.Delay(100); // wait for foreground activated
                tabVM.OnShowSessionNote?.Invoke(forceShow, stopOperating, sendNotes, true);
            }
            else
            {
                await ShowSessionNote(tabVM, forceShow, stopOperating, sendNotes);
            }
        }

        /// <summary>
        /// Shows the session note panel on one tab after checking the subscription and taking over
        /// any note already open on another tab.
        /// </summary>
        private async Task ShowSessionNote(TabRemote tabVM, bool forceShow = false, bool stopOperating = false, bool sendNotes = true)
        {
            if (tabVM == null)
            {
                return;
            }

            // When the promotion applies, no note is shown: a stopping tab is closed directly, and
            // otherwise the user gets a wrong-subscription message box.
            if (_sessionDataModel.IsShowSessionNotePromotion())
            {
                CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Not support session note. No subscription...");
                if (stopOperating)
                {
                    // Direct close tab RA-17006
                    RequestUIClose(tabVM.UIKey);
                }
                else
                {
                    string title = Properties.Resources.IDS_TOOLBAR_ACT_SHOW_SESSION_NOTES;
                    string message = string.Format(Properties.Resources.IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT, Properties.Resources.IDS_TOOLBAR_ACT_SHOW_SESSION_NOTES);
                    ShowModalMessageBox(title, message, ModalMsgBoxType.Common);
                }

                return;
            }

            // RA-10587
            if (!tabVM.HasSessionNoteShown)
            {
                Tabs.IterateTabAndDo<TabRemote>(tabRemote =>
                {
                    if (tabRemote.UIKey == tabVM.UIKey)
                    {
                        return;
                    }

                    if (tabRemote.HasSessionNoteShown)
                    {
                        tabVM.SessionNoteSubject = tabRemote.SessionNoteSubject;
                        tabVM.SessionNotes = tabRemote.SessionNotes;
                        tabRemote.OnShowSessionNote?.Invoke(false, false, false, false);
                    }
                });
            }

            // Gives the tab window 100 ms to come to the foreground before the panel opens.
            await Task.Delay(100); // wait for foreground activated

            if (stopOperating)
            {
                TerminateAfterSessionNote = true;
            }

            tabVM.OnShowSessionNote?.Invoke(forceShow, stopOperating, sendNotes, false);
        }

        /// <summary>
        /// Runs a command relayed by a tab against that tab's TabInfo, with an empty JSON object as
        /// the message; tabs not in Tabs are ignored.
        /// </summary>
        void TabVM_CommandRelay(ITabBase tabBase, string param)
        {
            if (tabBase == null) return;

            if (Tabs.TryGetValue(tabBase.UIKey, out TabInfo tabInfo))
            {
                _ = ExecuteCommandAction(param, tabInfo, new JsonObject());
            }
        }

        /// <summary>
        /// Reaches only tabs in the ITabContentTask collection, one UIDataSync call per tab with
        /// the same data.
        /// </summary>
        public void UIDataSync2AllTabs(Dictionary<string, object> data)
        {
            foreach (ITabBase itb in Tabs.GetTabCollection<ITabContentTask>())
            {
                UIDataSync(itb.UIKey, data);
            }
        }

        /// <summary>
        /// Cleans up after a tab closes; order matters: the base handler first, then the session
        /// control is marked as closed by the user, then the tab's own close handler runs, and only
        /// then is its video released.
        /// </summary>
        protected override void HandleTabClosed(TabInfo info, JsonNode jNode)
        {
            base.HandleTabClosed(info, jNode);

            _sessionCtrl?.SetUserManualClosed();
            info.ViewModel?.TabClosedHandler?.Invoke();

            // In RDP passthrough only the render target is detached and the video stays; otherwise
            // the tab's video is removed outright.
            if (_sessionDataModel.IsRDPPassthroughMode)
            {
                if (info.ViewModel is solmetix.ViewModel.IVideoPlay tabVideo)
                {
                    _mediaManager?.DetachRenderTarget(info.ViewModel.UIKey, tabVideo.MonitorIdx);
                }
            }
            else
            {
                _mediaManager?.RemoveVideo(info.ViewModel?.UIKey);
            }

            bool closeIndependently = false;
            if (info.ViewModel is TabRemote)
            {
                // True both for tabs that are not stand-alone models and for stand-alone models
                // whose StandAloneWindow flag is false.
                if (info.ViewModel is not IStandAloneWndModel tabVM || tabVM.StandAloneWindow == false)
                {
                    // RA-20989, close with only one window
                    var currentTRM = _sessionDataModel.MultiMonitorInformation;
                    // With active ID 0xFFFFFFFEu and a mode list from GetTMMModeList, closing one
                    // remote tab closes every other video tab, unless that tab was flagged to
                    // close on its own.
                    if (currentTRM != null && currentTRM.ActiveID == 0xFFFFFFFEu)
                    {
                        if (_sessionDataModel.GetTMMModeList(out List<uint> _))
                        {
                            if (info.ViewModel is IVideoPlay tabVM1)
                            {
                                _ = tabVM1.DisplayId;
                                // The flag is one-shot: it is cleared here so that a later close
                                // of the same tab closes its siblings again.
                                if (tabVM1.CloseIndependently)
                                {
                                    tabVM1.CloseIndependently = false;
                                    closeIndependently = true;
                                }
                            }
                            if (!closeIndependently)
                            {
                                var allRemoteTabs = Tabs.GetTabCollection<IVideoPlay>();
                                foreach (var itb in allRemoteTabs)
                                {
                                    if (itb.UIKey != info.ViewModel.UIKey)
                                    {
                                        RequestUIClose(itb.UIKey);
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Once no video tab remains, RDP passthrough also stops session recording and removes
            // the video, and then every tab and window is closed.
            if (Tabs.GetTabCollection<solmetix.ViewModel.IVideoPlay>().Count() == 0)
            {
                if (_sessionDataModel.IsRDPPassthroughMode)
                {
                    ProcSessionRecording(info.ViewModel, false);

                    _mediaManager?.RemoveVideo(info.ViewModel?.UIKey);
                }

                CloseAllTabsAndWindows();
            }
        }

        /// <summary>
        /// Stand-alone windows get WM_CLOSE posted without waiting; a stand-alone tab whose
        /// attached handle is zero is skipped, and every other tab gets a UI close request.
        /// </summary>
        private void CloseAllTabsAndWindows()
        {
            foreach (var itb in Tabs.GetTabCollection<ITabBase>())
            {
                if (itb is IStandAloneWndModel tabVM && tabVM.StandAloneWindow)
                {
                    if (itb.HWNDAttached != IntPtr.Zero)
                    {
                        Win32.PostMessage(itb.HWNDAttached, Win32.WM_CLOSE, 0, 0);
                    }
                }
                else
                {
                    // close tab
                    RequestUIClose(itb.UIKey);
                }
            }
        }

        /// <summary>
        /// Returns false only for a null tab and true otherwise; closing, confirmation and
        /// session-note handling happen as side effects of the command.
        /// </summary>
        protected override bool GetPermission(ITabBase tabVM, string cmd)
        {
            if (tabVM == null)
            {
                return false;
            }

            bool ret = true;

            // A tab that is already closing sends its session note if the subject or text is
            // non-empty and otherwise closes; either way, an active voice chat is notified first.
            if (tabVM.IsClosing)
            {
                if (_voiceChatMgr != null)
                {
                    NotifyVoiceCallStatusToAllSessions(true);
                }

                if (tabVM is TabRemote tabRemote && tabRemote.HasSessionNoteShown && cmd == "closetab")
                {
                    if (!string.IsNullOrEmpty(tabRemote.SessionNoteSubject) || !string.IsNullOrEmpty(tabRemote.SessionNotes))
                    {
                        tabRemote.IsClosing = true;
                        tabRemote.CommandAction.Execute("SendSessionNote");
                    }
                    else
                    {
                        RequestUIClose(tabVM.UIKey);
                    }
                }
            }
            else if (cmd == "closetab" || cmd == "CloseWindow" || cmd == "ForceDisconnect")
            {
                if (_voiceChatMgr != null)
                {
                    NotifyVoiceCallStatusToAllSessions(true);
                }

                // tabCanBeClosed goes false only while a transfer awaits confirmation; isClosing
                // marks the paths that need no confirmation.
                bool tabCanBeClosed = true;
                bool isClosing = false;
                ////adding a check to determine if a file transfer window is open
                ////and asking for confirmation 
                var fileTransferWindows = Tabs.GetTabCollection<TabFileTransfer>().ToList();
                // ForceDisconnect never asks for confirmation, and only the first file-transfer
                // tab is checked for a running transfer.
                if (fileTransferWindows.Count() > 0 && cmd != "ForceDisconnect")
                {
                    // RA-16869 Removed "FileTransferSupported" check, because host side may still keep it true even if
                    // trust dock terminates before finishing requesting file side, which will cause the client doesn't pop up confirm msgbox.
                    if (fileTransferWindows.First() is TabFileTransfer tabFileTransfer && tabFileTransfer.IsFileTransferringInProgress)
                    {
                        tabCanBeClosed = false;

                        // Runs when OK is chosen: with auto-pop enabled the tab shows the note
                        // panel with a mask before it is marked closing; otherwise it is marked
                        // closing and closed.
                        var actionOK = new Action<object>(o =>
                        {
                            if (_sessionDataModel.Preference.AutoPopSessionNote)
                            {
                                if (tabVM is TabBase tabBase)
                                {
                                    tabBase.CommandAction.Execute("ShowSessionNotePanelWithMask");
                                    tabBase.IsClosing = true;
                                }
                            }
                            else
                            {
                                tabVM.IsClosing = true;
                                RequestUIClose(tabVM.UIKey);
                            }
                        });

                        // Only OK has an action, so any other answer leaves the tab open and
                        // untouched.
                        ShowModalMessageBox("File", string.Format("Are you sure you want to close this session?"), ModalMsgBoxType.YesNo, new[] { new KeyValuePair<string, Action<object>>("OK", actionOK) }, tabVM);
                    }
                    else
                    {
                        isClosing = true;
                        tabVM.IsClosing = true;
                    }
                }
                else
                {
                    isClosing = true;
                    tabVM.IsClosing = true;
                }

                // The session note on close needs every condition here together; ipresult then
                // decides whether this tab hosts the note panel or only gets a translucent mask.
                if (tabCanBeClosed && _sessionDataModel.Preference.AutoPopSessionNote &&
                    _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(SIF.ALLOW_USER_TO_ENABLE_PROMO) &&
                    _sessionDataModel.BaseSetting.LoginInformation.CloudCapabilityObj.IsFlagOn(FCAP.SESSION_NOTES) &&
                    _sessionDataModel.ShowSessionNote &&
                    tabVM is TabRemote tabRemote)
                {
                    tabRemote.IsClosing = true;
                    var ipresult = true;
                    // Once termination after the note has been requested, further tabs are only
                    // masked.
                    if (TerminateAfterSessionNote)
                    {
                        ipresult = false;
                    }
                    else if (_sessionDataModel.MultiMonitorInformation?.ActiveID == 0xFFFFFFFEu)
                    {
                        // find which tab should be blocked by session note
                        var tabsInOtherWindows = new List<TabRemote>();
                        // When several tabs are both selected and activated, the last one visited
                        // becomes the host of the note.
                        TabRemote tabWhereSessionNoteWillBeShown = null;
                        TabRemote tabPrimaryMonitor = null;
                        Tabs.IterateTabAndDo<TabRemote>(tr2 =>
                        {
                            var monitorIdInTab = tr2.DisplayId;
                            if (monitorIdInTab == _sessionDataModel.MultiMonitorInformation?.PrimaryID)
                            {
                                tabPrimaryMonitor = tr2;
                            }
                            if (tr2.IsSelected && tr2.IsActivated)
                            {// found last map selected
                                tabWhereSessionNoteWillBeShown = tr2;
                            }

                            // Tabs whose parent window differs from the closing tab's are
                            // collected so each gets its own close decision below.
                            if (tr2 is IStandAloneWndModel vm1
                                && tabRemote is IStandAloneWndModel vm2
                                && vm1.ParentWindow != vm2.ParentWindow)
                            {
                                // the tabs not in active window could be addressed to close at session note stage
                                tabsInOtherWindows.Add(tr2);
                            }
                        });

                        // With no selected and activated tab, the primary-monitor tab is the
                        // fallback host: if it is not this tab, it runs through GetPermission
                        // itself and this tab is masked.
                        if (tabWhereSessionNoteWillBeShown == null)
                        {
                            // shouldn't be happened
                            if (tabPrimaryMonitor.UIKey != tabRemote.UIKey)
                            {
                                tabsInOtherWindows.Remove(tabPrimaryMonitor);
                                ipresult = false;
                                GetPermission(tabPrimaryMonitor, cmd);
                            }
                        }
                        else
                        {
                            // Another tab will show the note, so this one is only masked.
                            if (tabWhereSessionNoteWillBeShown.UIKey != tabRemote.UIKey)
                            {
                                ipresult = false;
                            }
                        }

                        // deal with remaining tabs in other windows
                        foreach (var tabWouldBeBlocked in tabsInOtherWindows)
                        {
                            // Each tab in another window goes through the same close decision with
                            // the same command.
                            GetPermission(tabWouldBeBlocked, cmd);
                        }
                    }

                    if (ipresult)
                    {
                        tabRemote.CommandAction.Execute("ShowSessionNotePanelWithMask");
                    }
                    else
                    {
                        CoverWithTranslucentMask(false, tabVM);
                    }
                }
                else if (isClosing)
                {
                    // A remote tab whose session state is at or past STATE_DISCONNECTED sends its
                    // note silently and flags termination; a still-connected tab, or any
                    // non-remote tab, is closed directly.
                    if (tabVM is TabRemote tr)
                    {
                        SESSION_STATE ss = SESSION_STATE.STATE_UNKNOW;
                        if (_sessionCtrl != null)
                        {
                            // IsConnected returns a tuple; its second item is the session state.
                            ss = _sessionCtrl.IsConnected().Item2;
                        }
                        if (ss >= SESSION_STATE.STATE_DISCONNECTED)
                        {
                            TerminateAfterSessionNote = true;
                            tr.IsClosing = true;
                            tr.CommandAction.Execute("SendSessionNoteSilently");
                        }
                        else
                        {
                            RequestUIClose(tabVM.UIKey);
                        }

                    }
                    else
                    {
                        RequestUIClose(tabVM.UIKey);
                    }

                }
            }

            // Never changed after initialization, so every non-null tab gets true.
            return ret;
        }

        /// <summary>
        /// Just for debug
        /// </summary>
        public byte[] RecvBlockIPC(IPCHeader header, byte[] recvData)
        {
            uint event_obj = header.dwObjectEvent;
            string responseStr = @"Hello world";
            byte[] data = Encoding.UTF8.GetBytes(responseStr);
            return data;
        }
    }
}
