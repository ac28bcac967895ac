/*
 * Handles messages that arrive from the main role over IPC, session state changes reported by the
 * session controller, and audio player setup for RemoteTask. RecvNonBlockIPC builds packed
 * payloads through _ipcHandler, decodes them as UTF-8 and sends each event on to its action:
 * session start, tab closing, token, policy or feature updates, clipboard sync, focus or file
 * push. NotifySessionStatusChange either defers to the base class or sends a JSON status to the
 * main role, and then refreshes tab titles. OnUpdateSessionState stores the new state in
 * _sessionDataModel first and then runs the work for that state. InitAudioPlayer creates or reuses
 * the audio player under _audioLock.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Interop;

using common.IPC;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Sessions.Kibana;
using AlbeNix;
using solmetix.ViewModel;
using solmetix.Communication;

namespace solmetix.Flows
{
    /// <summary>
    /// Timer ids passed to SetTimer; explicit values fix the numbers, and entries without one take
    /// the previous value plus one.
    /// </summary>
    enum INSESSION_TIMER_ID
    {
        FPSDISPLAY = 100,
        // wheel timer
        MOUSE_WHEEL_STOP = 3,
        /// <summary>
        /// Follows MOUSE_WHEEL_STOP = 3, so this is 4, and the next entry, MOUSE_MOVE_TICK, is 5.
        /// </summary>
        MOUSE_WHEEL_TICK,
        // mouse move timer
        MOUSE_MOVE_TICK,
        /// <summary>
        /// The explicit value skips 6, so no entry here has that number.
        /// </summary>
        MOVE_MOUSE_STOP = 7,
        /// <summary>
        /// Used when the session enters STATE_IN_SESSION, where SetTimer is called with this id and
        /// 3000 to run ReportRenderAreaSize.
        /// </summary>
        APPVEYOR_RENDER_AREA_SIZE = 22,
    }

    /// <summary>
    /// Plain pair of public integer fields that default to zero when the struct is created without
    /// values.
    /// </summary>
    public struct WindowsDimension
    {
        public int Width;
        public int Height;
    }

    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification,
        IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// Routes one raw IPC message by its event id. Each packed event first passes the bytes to
        /// RecvPackData and acts only when it reports both that the data was received and that the
        /// build is complete. Until then the call does nothing more for that event. GetPackFullData
        /// then returns the complete payload for the header, which is decoded as UTF-8.
        /// </summary>
        public void RecvNonBlockIPC(IPCHeader header, byte[] recvData)
        {
            bool buildComplete = false;
            CLogger.LOG_DEBUG(ModuleName, "[IPC] evt:{0} from {1}", header.dwObjectEvent, header.dwSender);
            // The raw number from the header is cast without a check, so unknown ids reach the
            // default branch and are ignored after the debug log.
            IPC_OBJ_EVENT ipcEvent = (IPC_OBJ_EVENT)header.dwObjectEvent;
            switch (ipcEvent)
            {
                case IPC_OBJ_EVENT.SESSION_CONNECT:
                    {
                        // The connect info is parsed and copied into the data model before
                        // StartSession, so the model already holds the server details when the
                        // session starts.
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);

                        if (received && buildComplete)
                        {
                            var packData = _ipcHandler.GetPackFullData(header);
                            String s = Encoding.UTF8.GetString(packData);
                            _sessionConnectInfo = new SessionConnectInfo(s);
                            CLogger.LOG_INFO(ModuleName, "Receive session connect({0})", _sessionConnectInfo.ServerName);
                            _sessionDataModel.FillSessionConnectInfo(_sessionConnectInfo);
                            StartSession();
                        }
                    }
                    break;
                case IPC_OBJ_EVENT.FORCE_CLOSE_SESSIONWND:
                    {
                        // Set before the closing check, so the forced termination is recorded even
                        // when the Remote tab is already closing and nothing else happens.
                        SessionControl.ForceTerminationByV3 = true;
                        // v3 main terminated this session.
                        var closeTabRemote = true;
                        // When no TabRemote exists, closeTabRemote stays true and the close
                        // sequence still runs for the remaining tabs.
                        if (Tabs.FindFirst<TabRemote>(out var tabRemote))
                        {
                            if (tabRemote.IsClosing)
                            {
                                closeTabRemote = false; // If the Remote tab is already in closing, do not close twice.
                            }
                        }
                        CLogger.LOG_INFO(ModuleName, "V3 main asks to terminate this session. closing:{0}", closeTabRemote ? 1 : 0);
                        if (closeTabRemote == false)
                            break;
                        // Closed is reported first; after that, a UI close is requested for every
                        // tab of any type, not only the Remote tab.
                        NotifySessionStatusChange(SessionStatus.Closed);
                        Tabs.IterateTabAndDo<ITabBase>(tabVM =>
                        {
                            RequestUIClose(tabVM.UIKey);
                        });
                    }
                    break;
                case IPC_OBJ_EVENT.UPDATE_ACCESS_TOKEN:
                    {
                        // For Customer
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);

                        if (received && buildComplete)
                        {
                            var packData = _ipcHandler.GetPackFullData(header);
                            String s = Encoding.UTF8.GetString(packData);
                            // The token string is passed as decoded, without the cut at the first
                            // '{' that the policy and feature events use.
                            UpdateAccessToken(s);
                        }
                    }
                    break;
                case IPC_OBJ_EVENT.UPDATE_POLICY_SRC:
                    {
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);

                        if (received && buildComplete)
                        {
                            // As with the other packed events, this decodes the assembled pack.
                            // Anything before the first '{' is cut off so that only the JSON
                            // object reaches the parser.
                            var jsonStr = Encoding.UTF8.GetString(_ipcHandler.GetPackFullData(header));
                            // Example: the decoded text "ab{\"x\":1}" gives startIndex 2 and
                            // becomes "{\"x\":1}". With no '{' at all, IndexOf returns -1, only an
                            // error is logged and the policy in the model stays as it was.
                            int startIndex = jsonStr.IndexOf('{');
                            if (startIndex >= 0)
                            {
                                jsonStr = jsonStr.Substring(startIndex);
                                CLogger.LOG_DEBUG(ModuleName, "Got policy update:{0}", jsonStr);
                                _sessionDataModel.UpdatePolicySrcInfo(jsonStr);
                            }
                            else
                            {
                                CLogger.LOG_ERR(ModuleName, "Got policy wrong format:{0}", jsonStr);
                            }
                        }
                    }
                    break;
                case IPC_OBJ_EVENT.UPDATE_FEATURES:
                    {
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);

                        if (received && buildComplete)
                        {
                            // As with the policy update, the assembled pack is decoded, and
                            // any prefix before the first '{' is dropped.
                            var jsonStr = Encoding.UTF8.GetString(_ipcHandler.GetPackFullData(header));
                            // With no '{' in the payload, IndexOf returns -1 and the features in
                            // the model are left unchanged.
                            int startIndex = jsonStr.IndexOf('{');
                            if (startIndex >= 0)
                            {
                                jsonStr = jsonStr.Substring(startIndex);
                                CLogger.LOG_DEBUG(ModuleName, "Got features:{0}", jsonStr);
                                _sessionDataModel.UpdateFeaturesInfo(jsonStr);
                            }
                            else
                            {
                                CLogger.LOG_ERR(ModuleName, "Got features wrong format:{0}", jsonStr);
                            }
                        }
                    }
                    break;
                case IPC_OBJ_EVENT.SESSION_SYC_CLIPBOARD:
                    {
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);
                        if (received && buildComplete)
                        {
                            byte[] data = _ipcHandler.GetPackFullData(header);

                            // The payload is parsed into SessionClipboardData and passed straight
                            // to ClipboardSync, which applies it locally.
                            SessionClipboardData remoteData = new SessionClipboardData(Encoding.UTF8.GetString(data)); // if data is uncompleted, will cause json failes
                            ClipboardSync(remoteData);
                        }
                    }
                    break;
                case IPC_OBJ_EVENT.SESSION_FOCUS:
                    {
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);
                        if (received && buildComplete)
                        {
                            byte[] data = _ipcHandler.GetPackFullData(header);

                            // Only a Remote session type leads to any action. Other types, or a
                            // missing Remote tab, end after the log line.
                            SessionConnectInfo remoteSessInfo = new SessionConnectInfo(Encoding.UTF8.GetString(data)); // if data is uncompleted, will cause json failes
                            CLogger.LOG_INFO(ModuleName, "Receive session focus (" + remoteSessInfo.ServerName + ")");
                            if (remoteSessInfo.SessionType == (int)SessionTypeDefs.Remote)
                            {
                                if (Tabs.FindFirst<TabRemote>(out var tabRemote))
                                {
                                    // Asks the Remote tab's window, found by its UIKey, to come to
                                    // the front.
                                    RequestSetWindowState(tabRemote.UIKey, WinState.BringToFront);
                                }
                            }
                        }
                        break;
                    }
                case IPC_OBJ_EVENT.SHARE_SCREEN_LINK:
                    {
                        bool received = _ipcHandler.RecvPackData(header, recvData, out buildComplete);
                        if (received && buildComplete)
                        {
                            byte[] data = _ipcHandler.GetPackFullData(header);
                            // The whole payload is taken as a file path and handed to the session
                            // controller's FilePush.
                            var filePath = Encoding.UTF8.GetString(data);
                            CLogger.LOG_INFO(ModuleName, "recv share screen link: " + filePath);
                            _sessionCtrl.FilePush(filePath);
                        }
                    }
                    break;
                // These three events are accepted and ignored; their data is never passed to the
                // IPC handler.
                case IPC_OBJ_EVENT.FORCE_LOGOFF:
                case IPC_OBJ_EVENT.SESSION_UPDATE_MENU:
                case IPC_OBJ_EVENT.SESSION_ENDED:
                    {
                        break;
                    }
                default:
                    {
                        // do nothing...
                    }
                    break;
            }
        }

        /// <summary>
        /// Reports a session status change. In background mode the base class handles it. Otherwise
        /// a SessionStatusInfo is filled and sent as JSON to the SRC_MAIN role as
        /// SESSION_UPDATE_MENU. Both of those paths end by refreshing every tab title. An empty
        /// SrsUUID returns early, so neither a message is sent nor the titles refreshed.
        /// </summary>
        protected override void NotifySessionStatusChange(SessionStatus status)
        {
            if (_sessionDataModel.Preference.IsV3InBackgroundMode)
            {
                base.NotifySessionStatusChange(status);
            }
            else
            {
                // Both values are sent as 0 in the SendWithPack call below.
                int destID = 0;
                int evtParam = 0;
                if (string.IsNullOrEmpty(_sessionDataModel.BaseSetting.SrsUUID))
                {
                    CLogger.LOG_INFO(ModuleName, "SRS UUID is empty");
                    return;
                }
                else
                {
                    // Created once, with the UUID current at that moment; later calls reuse the
                    // same object and change only its name, status and refresh flag.
                    if (_sessionStatusInfo == null)
                        _sessionStatusInfo = new SessionStatusInfo(SessionTypeDefs.Remote, _sessionDataModel.BaseSetting.SrsUUID);
                    // For SrsType 3 the name gets a suffix. Example: ServerName "PC1", SrsUUID
                    // "abc" and IsSOSPrivileged null give "PC1 (SOS abc)". True appends the system
                    // privilege text after the UUID, and false appends the limited privilege text.
                    if (_sessionDataModel.BaseSetting.SrsType == 3)
                    {
                        _sessionStatusInfo.ServerName = $"{_sessionDataModel.BaseSetting.ServerName} (SOS {_sessionDataModel.BaseSetting.SrsUUID}{(_sessionDataModel.BaseSetting.IsSOSPrivileged == null ? string.Empty : ((bool)_sessionDataModel.BaseSetting.IsSOSPrivileged ? Resources.IDS_SOS_TTL_SYSTEM_PRIVILIEGE : Resources.IDS_SOS_TTL_LIMITED_PRIVILIEGE))})";
                    }
                    else
                    {
                        _sessionStatusInfo.ServerName = _sessionDataModel.BaseSetting.ServerName;
                    }
                    _sessionStatusInfo.Status = status;
                    // RefreshSrsList is the value OnUpdateSessionState stored for the latest state
                    // change.
                    _sessionStatusInfo.RefreshServerList = _sessionDataModel.RefreshSrsList;
                    string jsonStatus = _sessionStatusInfo.ToJsonString();
                    CLogger.LOG_INFO(ModuleName, "IPC send session update menu->{0}", jsonStatus);

                    byte[] bytesData = Encoding.UTF8.GetBytes(jsonStatus);

                    // A failed send is only logged; the method goes on and refreshes the tab
                    // titles.
                    if (!_ipcHandler.SendWithPack(IPC_ROLE.SRC_MAIN, IPC_OBJ_EVENT.SESSION_UPDATE_MENU, destID, evtParam, bytesData))
                    {
                        CLogger.LOG_ERR(ModuleName, "Failed to send packet {0} to main", IPC_OBJ_EVENT.SESSION_UPDATE_MENU);
                    }
                }
            }
            // Runs after the background path and after a send attempt, but not after the empty
            // UUID return.
            Tabs.IterateTabAndDo<ITabBase>(tabVM => { UpdateTabTitle(tabVM); });
        }

        /// <summary>
        /// Prepares _audioPlayer for a stream under _audioLock and returns whether audio can play.
        /// An existing Audio2 player is kept when qualityFmt is null or matches its format. Any
        /// other existing player is stopped and disposed, and a fresh one is built. Example: an
        /// Audio2 player with a different sample rate is replaced, but ok is already true, so the
        /// method returns true and keeps the new player even if its Init fails.
        /// </summary>
        private bool InitAudioPlayer(AudioFormat format, AudioQualityFmt qualityFmt)
        {
            bool ok = false;
            lock (_audioLock)
            {
                bool reusePlayer = false;
                if (_audioPlayer != null)
                {
                    if (_audioPlayer.IsAudio2)
                    {
                        ok = true; // We ignore any subsequent error.
                        if (qualityFmt != null && _audioPlayer.IsAudioQualityFormatDifferent(qualityFmt))
                        {
                            CLogger.LOG_INFO(ModuleName, "audio2 reinit({0}:{1}:{2}:{3}:{4}:{5})",
                                            qualityFmt.sampleRate, qualityFmt.bitsPerChannel, qualityFmt.channels,
                                            qualityFmt.frames, qualityFmt.codec, qualityFmt.bitrate);
                        }
                        else
                        {
                            reusePlayer = true;
                        }
                    }
                    if (!reusePlayer)
                    {
                        _audioPlayer.Stop();
                        _audioPlayer.Dispose();
                        _audioPlayer = null;
                    }
                }

                if (!reusePlayer)
                {
                    _audioPlayer = new AudioPlayer(this);
                    // The AV sync gap comes from the relay preference when the connection goes
                    // through a relay, and from the LAN preference otherwise.
                    var avSyncDiffTime = _sessionCtrl.IsRelayConnection() ? _sessionDataModel.Preference.AVSyncDiffTimeForRelay : _sessionDataModel.Preference.AVSyncDiffTimeForLAN;
                    _audioPlayer.EnableAVSync(_sessionDataModel.BaseSetting.ClientFlagsObj.EnableAVSync, avSyncDiffTime);
                    if (!_audioPlayer.Init(format, qualityFmt))
                    {
                        CLogger.LOG_ERR(ModuleName, "AudioPlayer Init fail");
                    }
                    else
                    {
                        ok = true;
                    }
                }

                // Reached with ok false only when a newly built player failed Init and no Audio2
                // player came before it; the player is released so _audioPlayer is null
                // afterwards.
                if (!ok && _audioPlayer != null)
                {
                    _audioPlayer.Stop();
                    _audioPlayer.Dispose();
                    _audioPlayer = null;
                }
            }
            return ok;
        }

        /// <summary>
        /// Callback for decoded audio; it only logs the length and does not read the buffer.
        /// </summary>
        public void AudioPlayer_OnDecodedData(IntPtr data, UInt32 dataLen)
        {
            CLogger.LOG_INFO(ModuleName, "Recv Decoded Data {0}", dataLen);
        }

        /// <summary>
        /// Passes player log text into the session log under this module's name.
        /// </summary>
        public void AudioPlayer_OnLog(String msg)
        {
            CLogger.LOG_INFO(ModuleName, msg);
        }

        /// <summary>
        /// Applies a state reported by the session controller. The state and refresh flag are
        /// written to the model before the switch, so any work below reads the new values. orgstate
        /// is used only for the log. refreshSrsList defaults to false, so a call without it clears
        /// an earlier true. States with no case below do nothing more.
        /// </summary>
        public void OnUpdateSessionState(SESSION_STATE state, int extCode = 0, bool refreshSrsList = false)
        {
            SESSION_STATE orgstate = _sessionDataModel.SessionState;
            _sessionDataModel.SessionState = state;
            _sessionDataModel.RefreshSrsList = refreshSrsList;
            CLogger.LOG_INFO(ModuleName, "OnUpdateSessionState: {0},ext:{1}, refresh:{2},pre:{3}", state, extCode, refreshSrsList, orgstate);
            switch (state)
            {
                case SESSION_STATE.STATE_ERROR:
                    {
                        CLogger.LOG_ERR(ModuleName, $"Session disconnected. Exit code:{extCode}");
                        // An error while reconnecting ends the reconnect: the loading view is
                        // hidden and the flag is cleared, since STATE_IN_SESSION will not come to
                        // clear it.
                        if (_reconnecting)
                        {
                            HideLoadingViewAndSelfMask();
                            _reconnecting = false;
                        }
                        string errMessage = string.Empty;

                        // Maps extCode to the text shown on the first tab. C# matches case labels
                        // regardless of their order, so the default branch in the middle still
                        // catches only unlisted codes. Example: an unlisted extCode of 12 gives
                        // the streamer-running text followed by " (12)". For SrsType 3 the SOS
                        // wording is used instead. ERROR_REQPWD_ABORT leaves the message empty.
                        switch ((ERROR_RESULT)extCode)
                        {
                            case ERROR_RESULT.ERROR_AUTH_NOT_ACCEPT:
                                {
                                    errMessage = Properties.Resources.IDS_AUTH_USER_CANCEL;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_AUTH_SRS_BUSY:
                            case ERROR_RESULT.ERROR_PROBE_CONNECTED_SRC:
                                {
                                    errMessage = StringSources.IDS_AUTH_CONNECTION_REPEATED;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_AUTH_JSON_ERR_PP_INCOMPATIBLE_ACCEPT:
                                {
                                    errMessage = Properties.Resources.IDS_COMMON_ERR_FEATURE_NOT_SUPPORT;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_AUTH_JSON_ERR_UNDEFINED: // device does not connect to the server
                                {
                                    errMessage = StringSources.IDS_MAKE_SURE_STREAMER_RUNNING;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_AUTH_WAIT_PERMISSION:
                            default:
                                {
                                    if (_sessionDataModel.BaseSetting.SrsType == 3)
                                    {
                                        errMessage = $"{Resources.IDS_MAKE_SURE_STREAMER_RUNNING_SOS} ({extCode})";
                                    }
                                    else
                                    {
                                        errMessage = $"{StringSources.IDS_MAKE_SURE_STREAMER_RUNNING} ({extCode})";
                                    }
                                    break;
                                }
                            case ERROR_RESULT.ERROR_REQPWD_WRONG_PWD:
                            case ERROR_RESULT.ERROR_REQPWD_WRONG_SECURITY_CODE:
                                {
                                    errMessage = StringSources.IDS_AUTH_WRONG_PASSWORD;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_SESSION_AUTH_USER_CANCEL:
                                {
                                    errMessage = Properties.Resources.IDS_AUTH_USER_CANCEL;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_SESSION_AUTH_USER_TIMEOUT:
                                {
                                    errMessage = Properties.Resources.IDS_AUTH_USER_TIMEOUT;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_CONNECTION_REPEATED:
                                {
                                    errMessage = StringSources.IDS_AUTH_CONNECTION_REPEATED;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_REQPWD_ABORT:
                                {
                                    break;
                                }
                            case ERROR_RESULT.ERROR_BEAPI_SOS_NOT_EXIST:
                                {
                                    errMessage = Properties.Resources.IDS_SOS_SESSION_NOT_EXIST;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_BEAPI_SOS_AR_NOT_GRANTED:
                                {
                                    errMessage = Properties.Resources.IDS_COMMON_NO_SUBSCRIPTION;
                                    break;
                                }
                            case ERROR_RESULT.ERROR_BEAPI_INSUFFICIENT_CONCURRENT_LICENSE:
                            case ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR:
                            {
                                // A null controller or message makes the lifted comparison false,
                                // so the message stays empty. Only a non-empty API message is
                                // shown.
                                if (_sessionCtrl?.ApiErrorMessage?.Length > 0)
                                {
                                    errMessage = _sessionCtrl.ApiErrorMessage;
                                }
                                break;
                            }

                        }
                        // The message is handed over even when it is empty. It is set on the first
                        // tab once that tab is ready, with 500 passed along to
                        // ExecuteAfterFirstTabReady.
                        Tabs.ExecuteAfterFirstTabReady((tabVM) => { tabVM.Message = errMessage; }, 500);
                    }
                    break;
                case SESSION_STATE.STATE_PROBE:
                    {
                        // Streamer details are imported into the model only when the controller
                        // reports that it could provide them.
                        if (_sessionCtrl.GetStreamerInfo(out StreamerInfo srsInfo))
                        {
                            _sessionDataModel.ImportSrsInfo(srsInfo);
                        }
                        break;
                    }
                case SESSION_STATE.STATE_HANDSHAKE:
                    {
                        // The flag is set at most once per handshake: only for this response code,
                        // and only when it is not already on. STATE_IN_SESSION clears it again.
                        if (extCode == (int)BE_Pre_Connect_Response.BE_APREQUEST_RECV_PARAMETER && !_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)InSessionStatus.PermissionRequested)) //Does not prompt when the last state is authenticated 
                        {
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatus.PermissionRequested, true);
                        }
                        break;
                    }
                case SESSION_STATE.STATE_CONNECT:
                    {
                        // The clipboard socket is reused. An open socket is closed first, then the
                        // protocol version is chosen from IsSupportClipboard2 before Start,
                        // because Start runs with whichever version is set.
                        if (_srcV3Socket != null)
                        {
                            if (_srcV3Socket.SelfSocketData.socket != null)
                                _srcV3Socket.Close();
                            if (_sessionDataModel.IsSupportClipboard2())
                                _srcV3Socket.Version = ClipboardSocket.ClipboardVer.V2;
                            else
                                _srcV3Socket.Version = ClipboardSocket.ClipboardVer.V1;
                            _srcV3Socket.Start(OnReceiveSrcV3, NET_SRCV3_PORT); // so no need to check IsSessionConnectionClosed...
                        }
                        // A new remote USB socket is created on every connect. The old one is
                        // closed only when it holds an open socket, and this task is added as its
                        // listener after Start.
                        if (_v3RemoteUsbSocket?.SelfSocketData.socket != null)
                        {
                            _v3RemoteUsbSocket.Close();
                            _v3RemoteUsbSocket = null;
                        }
                        _v3RemoteUsbSocket = new RemoteUsbSocket(TCP_CONN_TYPE.SRCV4_REMOTEUSB);
                        _v3RemoteUsbSocket.Start(null, NET_SRCV3_PORT);
                        _v3RemoteUsbSocket.AddListener(this);

                        LoadQualityIndicatorSettings();

                        // Set before NotifySessionStatusChange, so the SOS title suffix built
                        // there uses the privilege state of this connection.
                        _sessionDataModel.BaseSetting.IsSOSPrivileged = _sessionCtrl.IsSOSPrivilegeStateSystem();
                        NotifySessionStatusChange(SessionStatus.Opened);
                        // Multi-monitor mode is set only when the streamer features are available
                        // and a media manager exists. It is true only when the preference is on
                        // and the streamer supports RDP passthrough.
                        if (_sessionCtrl.GetSrsSupportFeature(out var srsFeature))
                        {
                            _sessionDataModel.BaseSetting.ClientFlagsObj.ImportSrsSupportFeatures(srsFeature);
                            if (_mediaManager != null)
                            {
                                if (_sessionDataModel.Preference.EnableRDPPassthrough && _sessionDataModel.BaseSetting.ClientFlagsObj.SupportRDPPassthrough)
                                {
                                    _mediaManager.SingleStreamMultiMonitorMode = true;
                                }
                                else
                                {
                                    _mediaManager.SingleStreamMultiMonitorMode = false;
                                }
                            }
                        }

                        // The connection type is stored before video setup, so
                        // InitVideoAfterVWinReady can read it from the model.
                        _sessionDataModel.PPConnectionType = _sessionCtrl.GetConnectionType();
                        InitVideoAfterVWinReady();

                        // An AR SOS session starts a voice call at once and forces view-only off.
                        if (_sessionDataModel.IsARSOS)
                        {
                            CLogger.LOG_INFO(ModuleName, "Start voice call for AR");
                            StartVoiceChat(null, true);
                            CLogger.LOG_INFO(ModuleName, "Disable view only for AR");
                            _sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly = false;
                        }
                        // Only after we connect the session, creds are succesfully verify
                        _sessionDataModel.Preference.SaveOSCredential();
                        _sessionDataModel.Preference.SaveSecurityCode();

                        // Any file transfer operation still shown on a Remote tab is made inactive
                        // with the close message.
                        Tabs.IterateTabAndDo<TabRemote>(tabVM => { tabVM.FileTransferTaskBar.InactivateCurrentOperation(StringSources.IDS_CLOSE_FILETRANSFER); });
                        // Determine Child menu once after session getting ready
                        DetermineFpsMenu();
                        DetermineQualitySettingMenu();
                        DetermineActionMenu();
                        DetermineChatMenu();
                        DetermineViewOnlyMenu();
                        DetermineShortcutMenu();
                        DetermineAudioMenu();
                        DetermineSosArItem();
                        DetermineDeviceRedirect();
                        // Shown when the controller reports that a password change took place
                        // during this connect.
                        if (_sessionCtrl.IsChangePassword)
                        {
                            ShowModalMessageBox(_sessionDataModel.BaseSetting.ServerName,
                                Resources.IDS_MSG_BOX_SRS_CHANGE_PWD_SUCC);
                        }
                        break;
                    }
                case SESSION_STATE.STATE_IN_SESSION:
                    {
                        // For best-fit or native resolution, the real remote display size is
                        // stored, so later sizing uses the actual remote width and height.
                        if (_sessionDataModel.Preference.SrsResolutionIndex == EnumResolutions.RES_BESTFIT
                            || _sessionDataModel.Preference.SrsResolutionIndex == EnumResolutions.RES_NATIVE)
                        {
                            var (remoteWidth, remoteHeight) = _sessionCtrl.GetDispResolution(); // Convert the webRTC size to SRC resolution
                             _sessionDataModel.Preference.SrsResolutionInfo = new ResolutionInfo() { Width = remoteWidth, Height = remoteHeight };
                        }
                        _sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled = _sessionCtrl.EnableRemoteControl;
                        DetermineCADIcon();
                        // Clears the permission request flag that STATE_HANDSHAKE may have set.
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatus.PermissionRequested, false);

                        //M0098446 no focus for remote control, but in keyboard status icon need be set in remote control.
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatus.LockProfile, true);

                        // need to adjustFrameSize first then set session to true; in order to avoid remotebox mask nags during lossing app focus
                        if (!_sessionDataModel.Preference.AllowUpdatingDimension)
                        {
                            // The check only ever turns the setting on, so the result is the same
                            // as setting it to true each time.
                            _sessionDataModel.Preference.AllowUpdatingDimension = true;
                        }

                        // Reaching the session ends any reconnect started by STATE_RECONNECTING.
                        _reconnecting = false;

                        Tabs.IterateTabAndDo<TabRemote>(tabVM =>
                        {
                            tabVM.FileTransferTaskBar.InactivateCurrentOperation(StringSources.IDS_CLOSE_FILETRANSFER);
                        });
                        SetTabIconToAllTabs(TabIconId.SessionRemote, true);

                        UpdateCursor();
                        DetermineCursorMenu();
                        // The render area timer starts only for RDP passthrough sessions whose
                        // streamer supports adaptive resolution.
                        if (_sessionDataModel.BaseSetting.IsRDPPassThroughType && _sessionDataModel.BaseSetting.ClientFlagsObj.SupportRDPAdaptiveResolution)
                        {
                            SetTimer((int)INSESSION_TIMER_ID.APPVEYOR_RENDER_AREA_SIZE, 3000, ReportRenderAreaSize);
                        }
                    }
                    break;
                case SESSION_STATE.STATE_RECONNECTING:
                    {
                        // Read by STATE_ERROR to hide the loading view, and cleared by
                        // STATE_IN_SESSION.
                        _reconnecting = true;
                        // The warning bar is closed, and a quality indicator report is sent with
                        // the disconnected reason, only when the bar was not already off.
                        if (_sessionDataModel.Preference.QualityIndicatorSettings.State != WarningBarState.Off)
                        {
                            NotifyWarningbarChanged(WarningBarState.Off);
                            _sessionCtrl.SendKibanaReportQualityIndicator(BenchmarkObj.AvgLastBadPingDuration, BenchmarkObj.WifiSignal, KIBANA_QUALITY_INDICATOR_WARNINGBAR_CLOSE_REASON.DISCONNECTED);
                        }
                        // Both status flags are cleared so that no stale warning is left while the
                        // connection is rebuilt.
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatus.DisplayTooLarge, false);
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatus.NoPermission, false);
                        Tabs.IterateTabAndDo<TabFileTransfer>(tabVM => { tabVM.CancelTransferByConnectionBroken(); });
                        // The player is disposed and set to null, so the next InitAudioPlayer call
                        // builds a new one.
                        if (_audioPlayer != null)
                        {
                            _audioPlayer.Dispose();
                            _audioPlayer = null;
                        }
                        // The voice call is stopped with the not-available reason, and the remote
                        // microphone state is reset.
                        StopVoiceCall(false, IRISCommand.VOICE_CHAT_REASON.NOT_AVAILABLE);
                        ResetRemoteMicState();
                        break;
                    }
                case SESSION_STATE.STATE_CLOSE:
                    {
                        // A closing session cancels every running file transfer as broken by the
                        // connection, the same as on reconnect.
                        Tabs.IterateTabAndDo<TabFileTransfer>(tabVM => { tabVM.CancelTransferByConnectionBroken(); });
                    }
                    break;
            }
        }
    }
}
