using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Log;
using solmetix.SrDataCh;
using solmetix.Sessions;
using solmetix.Sessions.Info;
using solmetix.Sessions.Kibana;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    /// <summary>
    /// The session processes other than the remote desktop (chat, command prompt, file transfer,
    /// web view): one SessionCtrl to the streamer, started when the connect info arrives, and the
    /// page callbacks. The listener methods that only a remote desktop uses (video, audio,
    /// microphone, camera, print) do nothing here.
    /// </summary>
    public partial class CommonSessionTask : BgTask, ISessionCtrlListener, IDataBindingNotification
    {
        public CommonSessionTask(App app = null) : base(app)
        {
        }

        public SessionCtrl SessionControl { get; protected set; } = null;

        protected string GetMultiSessionType(SessionTypeDefs type)
        {
            return MultiSessionType.FromSessionTypeDefs(type);
        }

        /// <summary>
        /// Builds the session control for this session type; established says the streamer side of
        /// the session is up already (a reconnect).
        /// </summary>
        protected void InitSessionControl(bool established)
        {
            _sessionDataModel.OutputSessionEnvData(out SessionEnvData env);
            env.MultiSessionType = GetMultiSessionType(SessionType);
            env.NewWindowForSession = CurrentApp.NewWindowForSession;
            SessionControl?.Dispose();
            SessionControl = new SessionCtrl(_sessionDataModel.BaseSetting.SrsUUID, env, this);
        }

        /// <summary>
        /// Connects once the first tab is up, so the connection's events find a page.
        /// </summary>
        protected virtual void StartSession(bool setPos)
        {
            if (_sessionDataModel.SessionState != SESSION_STATE.STATE_CLOSE)
            {
                CLogger.LOG_ERR(ModuleName, " Cannot start connecting because session hasn't been closed({0})", _sessionDataModel.SessionState);
                return;
            }
            InitSessionControl(false);
            if (this is IOffSessionCtrlListener offListener)
                SessionControl.RegisterOffSessionListener(offListener);

            Tabs.ExecuteAfterFirstTabReady((tabVM) =>
            {
                if (setPos)
                    RestoreWindowPos(tabVM.UIKey, RestoreWindowOptions.Dimension | RestoreWindowOptions.WindowState);
                SessionControl.ConnectServer();
            }, 100);
        }

        protected override void OnSessionConnectInfoReceived()
        {
            base.OnSessionConnectInfoReceived();
            StartSession(true);
        }

        /// <summary>
        /// The hub's window events of a tab, applied as DashboardTask applies them: a selected tab
        /// shows the layers its window held back, and TabHwndChanged brings the tab window's handle.
        /// </summary>
        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            base.OnReceiveRaw(tag, data, bytesReceived, socketId);
            if (tag == UIReqTag.TabWinEvent)
                ApplyTabWinEvent(data);
        }

        protected void TabVM_CommandRelay(ITabBase tabBase, string param)
        {
            if (tabBase == null) return;

            if (Tabs.TryGetValue(tabBase.UIKey, out TabInfo tabInfo))
            {
                ExecuteCommandAction(param, tabInfo, new JsonObject());
            }
        }

        /// <summary>
        /// The commands every session page has: close the tab, end the session, start it again from
        /// the closed page's Reconnect, or show its alert.
        /// </summary>
        protected virtual void ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
        {
            switch (cmd)
            {
                case "ToolbarDisConn":
                    SessionControl?.DisconnectServer();
                    break;
                case "Reconnect":
                    // The toolbar's disconnect item once the page closed (SwitchUIMode4OffSession).
                    StartSession(false);
                    break;
                case "CloseTab":
                    RequestUIClose(info.ViewModel.UIKey);
                    break;
                case "ShowMessage":
                    // A page's alert (TabFileTransfer.ShowMessage), shown as RemoteTask shows it.
                    if (info.ViewModel is IUIAlert alert)
                    {
                        ShowModalMessageBox(alert.AlertCaption, alert.AlertMessage, alert.AlertMsgBoxType, null, info.ViewModel);
                        alert.AlertMessage = "";
                    }
                    break;
            }
        }

        protected virtual async Task<(bool, OSCredential)> RequestOSCredentialAsync(OSCredential credential)
        {
            // The logon dialog of the session's window, on the UI thread (the auth retry asks from
            // the connection's).
            return await Application.Current.Dispatcher.Invoke(() => ShowOSCAsync(credential));
        }

        #region IDataBindingNotification
        public virtual void OnPageDataBinding(ITabBase tabBase)
        {
            CLogger.LOG_INFO(ModuleName, $@" page data binding:{tabBase.TabName}({tabBase.UIKey})");
        }

        public virtual void OnPageLoaded(ITabBase tabBase)
        {
            CLogger.LOG_INFO(ModuleName, $@" page loaded: {tabBase.TabName}({tabBase.UIKey})");
            if (tabBase is TabBase tabVM)
            {
                tabVM.UICommandCanExecute = (p) => { return true; };
                tabVM.UICommandExecute = TabVM_CommandRelay;
            }
            tabBase.PageLoaded = true;
        }

        public virtual void OnOverlayBound(ITabBase tabBase)
        {
            CLogger.LOG_INFO(ModuleName, $@" page overlay bound: {tabBase.TabName}({tabBase.UIKey})");
        }
        #endregion

        #region ISessionCtrlListener
        public virtual void OnUpdateSessionState(SESSION_STATE state, int extCode = (int)SESSION_EXT_CODE.EXT_NONE, bool refreshSrsList = false)
        {
            CLogger.LOG_INFO(ModuleName, "session state {0} ({1})", state, extCode);
            _sessionDataModel.SessionState = state;
            // In session: the loading view goes, and once the first tab is up each page starts its
            // session (as the SSH login does in FileTransferTask.HandleSSHNotify).
            if (state == SESSION_STATE.STATE_IN_SESSION)
            {
                HideLoadingView();
                Tabs.ExecuteAfterFirstTabReady((tabVM) =>
                {
                    Tabs.IterateTabAndDo<TabCommonSession>((tab) =>
                    {
                        tab.SessionStarted?.Invoke(this);
                        UpdateTabTitle(tab);
                    });
                }, 500);
            }
        }

        public virtual void OnSessionEvent(SESSION_EVENT evt, int extInfo = 0, string extJson = null)
        {
            CLogger.LOG_INFO(ModuleName, "session event {0} ({1})", evt, extInfo);
        }

        public virtual void OnSessionRequest(SESSION_REQUEST req, int param) { }
        public virtual void OnUpdateProcessingMessage(SESSION_PROC_MSG_TYPE msgType) { }
        public virtual bool OnRequestSPIDPassword(ref string password) => false;
        public virtual bool OnRequestSecurityCode(ref string passCode, ref bool save, bool showError) => false;
        public virtual bool OnRequestPersonalCode(ref string passCode, bool showError) => false;
        public virtual void OnUpdateVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT evt, uint lparam) { }

        public virtual Task<(bool result, string passCode, bool save)> OnRequestSecurityCodeAsync(DEV_TYPE os, string srsName, int error)
        {
            return Task.FromResult((false, string.Empty, false));
        }

        public virtual Task<(bool result, string passcode)> OnRequestPersonalCodeAsync(DEV_TYPE os, string srsName, int error)
        {
            return Task.FromResult((false, string.Empty));
        }

        public virtual async Task<(bool result, OSCredential newOsc)> OnRequestOSCredentialAsync(OSCredential credential)
        {
            return await RequestOSCredentialAsync(credential);
        }

        public virtual void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideoType) { }
        public virtual void OnReceiveAudio(byte[] data, int len, int timestamp) { }
        public virtual void OnReceiveAudioSample(AudioFormat format) { }
        public virtual void OnReceiveAudioQualityFmt(AudioQualityFmt audioQualityFmt) { }
        public virtual void OnReceiveAudioQualityMenuChange(bool isEnable) { }
        public virtual void OnReceiveRemoteMicFormat(AudioFormat format) { }
        public virtual void OnReceiveClipboardInfo(byte[] data) { }
        public virtual void OnReceiveClipboardFileInfo(string strInfo) { }
        public virtual void OnReceiveCursorInfo(byte[] data) { }
        public virtual void OnReceivePrintInfo(byte[] data, string fileName) { }
        public virtual void OnRemoteMicStatus(IRISCommand.MICROPHONE_STATUS status) { }
        public virtual void OnReceiveChatData(string msg) { }
        public virtual void OnReceiveVoiceChatData(byte[] data) { }
        public virtual void OnReceiveSRSVideoFrameInfo(VideoPerformanceFrameInfo videoPerformanceFrameInfo) { }
        public virtual void OnBenchmarkLog(string msg) { CLogger.LOG_DEBUG(ModuleName, msg); }
        public virtual void OnHandleDataChCommand(DataChCommand cmd) { }
        public virtual bool OnRequestSessionRecordingReports(ref List<SessionRecordingReport.Param> reports) => false;
        public virtual bool OnRequestKibanaPerformanceInfo(ref PerformanceReport.Settings settings, ref PerformanceReport.Video video) => false;
        public virtual void OnReceiveFTC(string jsonString, byte[] dataBuffer, int dataLen) { }
        public virtual void OnReceiveDeviceChange(bool isArrival) { }
        public virtual void OnHandleFileDrag(string data) { }
        public virtual void OnClipboard2OPDataReceive(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data) { }
        public virtual void OnShowQuestionNaire(ulong questionNaireId, ulong sessionId, ulong firstSessionId, string kibanaHeader) { }
        public virtual void OnRemoteUsbOpDataReceive(FTCInfo info) { }
        public virtual void OnRemoteUsbStatusResponse(IRISCommand.DEVICE_REDIRECTION status) { }
        public virtual bool OnCheckH265Supported() => false;

        public virtual void OnCheckTeam(ref bool isSos, ref bool isStbPlusAdmin)
        {
            isSos = _sessionDataModel.BaseSetting.IsSos;
        }

        public virtual void OnRemoteCameraStatus(uint wParam, uint lParam) { }
        #endregion
    }
}
