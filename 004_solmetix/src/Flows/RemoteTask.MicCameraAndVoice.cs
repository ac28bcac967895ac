/*
 * Runs the in-session side of a remote tab: focus changes, the remote microphone and camera, voice
 * calls and the network quality indicator. Focus events resume or throttle video, switch the
 * remote input desktop through a command message and act on a pending clipboard size or clean
 * request. The microphone and camera managers are created or initialized on demand, and their
 * captured data is forwarded to _sessionCtrl. A voice call lives in _voiceChatMgr: a background
 * thread counts its duration until _isVoiceCallStop is set or the manager changes, and other
 * sessions hear of the call through JSON sent on InternalSocket. UI changes fan out to every
 * TabRemote through Tabs.IterateTabAndDo, often queued on the WPF dispatcher with BeginInvoke.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using common;
using common.IPC;
using common.Utilities;
using AlbeNix;
using solmetix.Common;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.ViewModel;
using AsyncHelper = solmetix.Utilities.AsyncHelper;
using ErrorCode = solmetix.Common.ERROR_RESULT;
using RemoteCameraStateType = AlbeNix.RemoteCameraStateType;

namespace solmetix.Flows
{

    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// Sends a command only when the requested display differs from the active one. The message
        /// uses plugin 0 and the remote-module command type, and carries the display id in wparam.
        /// </summary>
        private void SetInputDesktop(uint displayId)
        {
            if (displayId != _sessionDataModel.ActiveDisplayId)
            {
                CommandMsg msg = new CommandMsg();
                msg.pluginID = 0;
                msg.msgType = (ushort)IRISCommand.IRIS_COMMAND_TYPE.IRIS_MODULE_REMOTE;
                msg.wparam = displayId;
                _sessionCtrl?.SendCommandMessage(msg);
            }
        }
 
        /// <summary>
        /// Restarts the keyboard-status and video-perf timers on each focus, undoes the fps limit
        /// set by OnTabLostFocus and acts on clipboard and clean-up requests stored while the tab
        /// was unfocused.
        /// </summary>
        private void OnTabFocused(ITabBase tabBase)
        {
            if (tabBase == null)
            {
                return;
            }

            // Update kb status.
            SetTimer(TaskTimerID.SyncKeyboardStatus, TimerDefinitions.SyncKeyboardStatus, SyncKeyboardLockStatus);

            // Invoke perf logging.
            SetTimer(TaskTimerID.KVPLogger, TimerDefinitions.VideoPerfCollect, StartVideoPerformanceLog);

            // LimitFPS with false and 0 lifts the 1 fps cap that OnTabLostFocus applies to this
            // tab's UIKey.
            if (tabBase is TabRemote tab)
            {
                _mediaManager?.ResumeVideo(tab.UIKey);
                _mediaManager?.LimitFPS(tab.UIKey, false, 0);

                // In RDP passthrough mode the tab's monitor index is used as the display id;
                // otherwise its DisplayId is used. SetInputDesktop then skips the send when that
                // id is already active.
                SetInputDesktop(_sessionDataModel.IsRDPPassthroughMode ? tab.MonitorIdx : tab.DisplayId);
            }

            tabBase?.InvalidateVisualHandler?.Invoke();

            // A pending clipboard size is acted on only when a tab gains focus. Each check that
            // fails leaves the size set.
            if (_pendingCB2DataSize > 0)
            {
                if (!_sessionDataModel.IsSupportClipboard2())
                {
                    CLogger.LOG_INFO(ModuleName, $"[{_sessionDataModel.DumpLogPrefix}] Not support clipboard2 request");
                }
                else if (!_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)SRC_AGGREGATE_SESSION_PERMISSION.CLIPBOARD_REMOTE_TO_LOCAL) ||
                    !_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)SRC_AGGREGATE_SESSION_PERMISSION.CLIPBOARD_REMOTE_TO_LOCAL_FILE))
                {
                    CLogger.LOG_INFO(ModuleName, $"[{_sessionDataModel.DumpLogPrefix}] Clipboard l2r not support");
                }
                else if ((!_sessionDataModel.Preference.EnableClibpardSync || !_sessionDataModel.Preference.ClipboardSyncUpstream))
                {
                    CLogger.LOG_INFO(ModuleName, $"[{_sessionDataModel.DumpLogPrefix}] Clipboard l2r disabled");
                }
                else
                {
                    // With a pending size of 200 and a maximum of 100, the alert is shown unless
                    // the user hid it, and no sync is scheduled. With 50, SyncClipboard2Data is
                    // scheduled to fire at once. The size is cleared in both cases, so a refused
                    // large transfer is not offered again on the next focus.
                    if (_pendingCB2DataSize > _sessionCtrl.Clipboard2MaxDataSize && (!_hideClipboardSyncAlert))
                    {
                        ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CAPTION, Properties.Resources.IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CONTENT, ModalMsgBoxType.ClipboardSyncCancel);
                    }
                    else
                    {
                        SetTimer(TaskTimerID.Clipboard2SyncData, 0/*fire directly*/, SyncClipboard2Data);
                    }
                    _pendingCB2DataSize = 0;
                }
            }

            // One-shot request: the flag is cleared as soon as the clean-up timer is scheduled.
            if (_cleanClipboard)
            {
                SetTimer(TaskTimerID.CleanClipboard, 0, CleanClipboard);
                _cleanClipboard = false;
            }
        }


        /// <summary>
        /// Caps the unfocused remote tab at 1 fps to save decoding work. The cap is skipped only
        /// when the device type is Mac and the active display id is 0xfffffffe.
        /// </summary>
        private void OnTabLostFocus(ITabBase tabBase)
        {
            if (tabBase == null)
            {
                return;
            }

            if (tabBase is TabRemote tab)
            {
                if (_sessionDataModel.BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_MAC ||
                _sessionDataModel.ActiveDisplayId != 0xfffffffe)
                {
                    _mediaManager?.LimitFPS(tab.UIKey, true, 1); // Limit fps to 1.
                }
            }
        }


        private void OnTabLocationChanged(ITabBase tabBase)
        {
            if (tabBase == null)
            {
                return;
            }
        }

        /// <summary>
        /// Puts the remote microphone back to its idle state. The status comes from team feature
        /// info, and a null info gives NO_SUBSCRIPT. Any microphone manager is disposed and
        /// cleared, the MIC_IN_USE runtime flag is turned off, and both the mic and camera UI are
        /// refreshed.
        /// </summary>
        private void ResetRemoteMicState()
        {
            bool isMacSos = _sessionDataModel.BaseSetting.SrsType == CommonDefinitions.SrsType.MacSOS;
            if (_sessionDataModel.TeamFeaturesInfo == null)
            {
                _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.NO_SUBSCRIPT;
            }
            else if (_sessionDataModel.TeamFeaturesInfo.IsSupportRemoteMic(TeamTypeCode.Max, isMacSos))
            {
                _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.NOT_SUPPORT;
            }
            else//default
            {
                _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.NO_SUBSCRIPT;
            }

            if (_remoteMicMgr != null)
            {
                _remoteMicMgr.Dispose();
                _remoteMicMgr = null;
            }
            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)IRISCommand.CLIENT_RUNTIME_STATUS_FLAGS.MIC_IN_USE, false);
            UpdateRemoteMicUI();
            UpdateRemoteCameraUI();
        }
        /// <summary>
        /// Pushes the current mic status and the manager's mute state to every remote tab. Mute is
        /// passed as null when no manager exists.
        /// </summary>
        private void UpdateRemoteMicUI()
        {
            // ADM_DISABLE only ever sets the admin flag to true; nothing in this method clears it.
            if (_remoteMicStatus == IRISCommand.MICROPHONE_STATUS.ADM_DISABLE)
            {
                _isRemoteMicDisableByAdmin = true;
            }

            Tabs.IterateTabAndDo<TabRemote>((tabVM)=>{
                tabVM.UpdateRemoteMicUI(_remoteMicStatus, _remoteMicMgr?.Mute);
                return;
            });
        }
        /// <summary>
        /// With no manager, asks the session to enable the remote mic. Success gives INIT and turns
        /// on MIC_IN_USE if it is off; any other result gives INIT_FAIL. With a manager already
        /// present, it only unmutes. A failed start shows a modal message after the UI update.
        /// </summary>
        private void StartRemoteMic(TabInfo info)
        {
            if (_remoteMicMgr == null)
            {
                ErrorCode ret = _sessionCtrl.EnableRemoteMic();
                if (ret != ErrorCode.SESSION_CONNECTED_SUCCESS)
                {
                    _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.INIT_FAIL;
                }
                else
                {
                    _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.INIT;
                    if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)IRISCommand.CLIENT_RUNTIME_STATUS_FLAGS.MIC_IN_USE))
                    {
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)IRISCommand.CLIENT_RUNTIME_STATUS_FLAGS.MIC_IN_USE, true);
                    }
                }
            }
            else
            {
                _remoteMicMgr.Mute = false;
            }
            UpdateRemoteMicUI();
            //Exception
            if (_remoteMicStatus == IRISCommand.MICROPHONE_STATUS.INIT_FAIL)
            {
                string message = String.Format(Properties.Resources.IDS_MSG_COMMON_ACTION_FAILED_DEFAULT, Properties.Resources.IDS_TOOLBAR_REMOTE_MIC);
                ShowModalMessageBox(Properties.Resources.IDS_TOOLBAR_REMOTE_MIC, message, ModalMsgBoxType.Common);

            }
        }
        /// <summary>
        /// Stopping only mutes an existing manager and keeps it alive; ResetRemoteMicState is what
        /// disposes it and clears MIC_IN_USE.
        /// </summary>
        private void StopRemoteMic(TabInfo info)
        {
            if (_remoteMicMgr != null)
            {
                _remoteMicMgr.Mute = true;
            }
            UpdateRemoteMicUI();
        }
 
        #region IRemoteMicMgr
        /// <summary>
        /// Called by the mic manager on failure: marks the status INIT_FAIL, refreshes every tab
        /// and shows the same failure dialog as a failed start.
        /// </summary>
        public void OnRemoteMicMgrError()
        {
            _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.INIT_FAIL;
            UpdateRemoteMicUI();
            //Set failure bubble
            string message = String.Format(Properties.Resources.IDS_MSG_COMMON_ACTION_FAILED_DEFAULT, Properties.Resources.IDS_TOOLBAR_REMOTE_MIC);
            ShowModalMessageBox(Properties.Resources.IDS_TOOLBAR_REMOTE_MIC, message, ModalMsgBoxType.Common);
        }
        /// <summary>
        /// Forwards captured microphone audio to the session; the data is dropped when no session
        /// controller exists.
        /// </summary>
        public void OnRemoteMicMgrSendData(IntPtr data, uint len)
        {
            if (_sessionCtrl != null)
            {
                _sessionCtrl.SendRemoteMic(data, len);
            }
        }
        #endregion

        #region IVideoSourceListener

        /// <summary>
        /// Forwards each encoded camera frame, with its capture and encode start times and its qp
        /// value, to the session as remote camera data.
        /// </summary>
        public void OnSourceEncodedData(object caller, byte[] data, long captorStartTime, long encodeStartTime, int qp)
        {
            _sessionCtrl?.SendRemoteCameraData(data, captorStartTime, encodeStartTime, qp);
        }

        public void OnSourceError(object caller, int result)
        {
        }

        #endregion

        /// <summary>
        /// Creates the camera manager on first use and reads the preferred camera option, applied
        /// only when GetOption returns 0. It then runs Init on a new manager, or on an existing one
        /// that is not initialized. An already initialized manager returns true without calling
        /// Init again. On failure the state becomes InitLocalWebCamFailed, which
        /// UpdateRemoteCameraUI reports.
        /// </summary>
        private bool StartRemoteCamera()
        {
            bool ret = true;
            if (_remoteCameraMgr == null)
            {
                _remoteCameraMgr = new RemoteCameraMgr(this);

                if (_sessionDataModel.Preference.GetOption(SessionPreference.PreferenceOptionId.PreferredCameraForRemote, out var value) == 0)
                {
                    _remoteCameraMgr.PreferredCamera = value as string;
                    CLogger.LOG_INFO(ModuleName, $"{_remoteCameraMgr.PreferredCamera}[RCam] prefer '{_remoteCameraMgr.PreferredCamera}' as source");
                }

                ret = _remoteCameraMgr.Init();
            }
            else if (!_remoteCameraMgr.IsInitialized)
            {
                ret = _remoteCameraMgr.Init();
            }
            if (!ret)
            {
                _remoteCameraMgr.RemoteCameraState = RemoteCameraStateType.InitLocalWebCamFailed;
            }

            CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix}[RCam] init result:{(ret ? 1 : 0)}");
            return ret;
        }

        private void StopRemoteCameraCapturing()
        {
            if (_remoteCameraMgr != null)
            {
                _remoteCameraMgr.StopCapture();
            }
        }

        /// <summary>
        /// Capturing needs three things in turn: an initialized camera manager (started here if
        /// needed), a USB remote operation that is ready or starts with SESSION_CONNECTED_SUCCESS,
        /// and a true result from the async helper. The helper is given 5000 and 1000 plus a
        /// USB-readiness check. Its action sends the camera init with the manager's output size
        /// and, if that send succeeds, moves the state to WaitingResponse. The method returns true
        /// only when the helper returns true.
        /// </summary>
        private async Task<bool> StartRemoteCameraCapturing()
        {
            bool ret = false;
            if ((_remoteCameraMgr != null && _remoteCameraMgr.IsInitialized) ||
                StartRemoteCamera())
            {
                if (IsRemoteOpReady(REMOTEOP_TYPE.USB_OP) || _sessionCtrl.StartRemoteOP(REMOTEOP_TYPE.USB_OP) == ErrorCode.SESSION_CONNECTED_SUCCESS)
                {
                    if (_sessionCtrl != null)
                    {
                        if (await AsyncHelper.DoItOrCancelIfAsync(5000, 1000, () => { return IsRemoteOpReady(REMOTEOP_TYPE.USB_OP); },
                                    async () =>
                                    {
                                        if (_sessionCtrl.SendRemoteCameraInit(_remoteCameraMgr.OutputSize))
                                        {
                                            if (_remoteCameraMgr != null)
                                            {
                                                _remoteCameraMgr.RemoteCameraState = RemoteCameraStateType.WaitingResponse;
                                            }
                                        }
                                    },
                                    async () => { }))
                        {
                            ret = true;
                        }
                    }
                }
            }
            return ret;
        }

 
        /// <summary>
        /// A missing manager is shown as NotSupport with no capture in progress.
        /// </summary>
        private void UpdateRemoteCameraUI()
        {
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                tabVM.UpdateRemoteCameraUI(_remoteCameraMgr?.RemoteCameraState ?? AlbeNix.RemoteCameraStateType.NotSupport, _remoteCameraMgr?.CapturingInProgress ?? false);
                return;
            });
        }

        #region IVoiceChatMgr
        /// <summary>
        /// Handles voice call events from the remote side. ANSWER accepts the pending call, and
        /// MIC_STATE mirrors the remote mic's mute state.
        /// </summary>
        public void OnUpdateVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT evt, uint lparam)
        {
            CLogger.LOG_INFO(ModuleName, "recv srs voicecall event: {0}", evt);
            switch (evt)
            {
                case IRISCommand.VOICE_CHAT_EVENT.ANSWER:
                    AcceptVoiceCall();
                    break;
                case IRISCommand.VOICE_CHAT_EVENT.REJECT:
                case IRISCommand.VOICE_CHAT_EVENT.HANG_UP:
                    // lparam carries the reject or hang-up reason; the same value is also
                    // formatted into the error text.
                    var reason = (IRISCommand.VOICE_CHAT_REASON)(int)lparam;
                    switch (reason)
                    {
                        case IRISCommand.VOICE_CHAT_REASON.OP_CANCEL:
                        case IRISCommand.VOICE_CHAT_REASON.DEVICE_OFFLINE:
                        case IRISCommand.VOICE_CHAT_REASON.DEVICE_BUSY:
                        case IRISCommand.VOICE_CHAT_REASON.OP_FAILED:
                        case IRISCommand.VOICE_CHAT_REASON.SRC_PERMISSION_DENIED:
                        case IRISCommand.VOICE_CHAT_REASON.OP_PERMISSION_DENIED:
                                // Only these six reasons show a message. Any other reason stops
                                // the call silently.
                                ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_VOICECALL_MESSAGE_CAPTION, String.Format(Properties.Resources.IDS_VOICECALL_GERNERAL_ERROR, lparam) + " ", Properties.Resources.IDS_COMMON_LEARN_MORE, Consts.URL_SELRONO_VOICECALL_LEARN_MORE, "", "", "", "", ModalMsgBoxType.Common, null, null);
                            break;
                    }

                    // isActive false means no HANG_UP or CANCEL is sent back for an event that
                    // came from the remote side.
                    StopVoiceCall(false, (IRISCommand.VOICE_CHAT_REASON)(int)lparam);
                    break;
                case IRISCommand.VOICE_CHAT_EVENT.MIC_STATE:
                    UpdateVoiceCallSrsMicState((IRISCommand.VOICE_CHAT_MIC_STATE)(int)lparam);
                    break;
            }
        }

        /// <summary>
        /// Incoming call audio is passed to the manager's player cache; it is dropped when no call
        /// is active.
        /// </summary>
        public void OnReceiveVoiceChatData(byte[] data)
        {
            if (_voiceChatMgr != null)
            {
                _voiceChatMgr.CachePlayerData(data);
            }
        }

        /// <summary>
        /// Starts a call, or only reveals the call panel when a manager already exists. Outside
        /// ARSOS it needs a subscription that supports voice calls (a null feature info counts as
        /// unsupported), a remote side that supports voice calls and the VOICECALL aggregate
        /// permission; each failed check shows a message and returns. ARSOS skips all three checks.
        /// </summary>
        private void StartVoiceChat(TabRemote tab, bool active)
        {
            if (_voiceChatMgr!=null)
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    Tabs.IterateTabAndDo<TabRemote>((tr)=> {
                        tr.ShowVoiceCallView = System.Windows.Visibility.Visible;
                        tr.VoiceCallTips = "Hide Voice Call Panel";
                        return;
                    });
                }));
                return;
            }
            if(!_sessionDataModel.IsARSOS) {
                if (_sessionDataModel.TeamFeaturesInfo?.IsSupportVoiceCall(_sessionDataModel.BaseSetting.IsSos) != true)
                {
                    ShowModalMessageBox(Properties.Resources.IDS_VOICECALL_MESSAGE_CAPTION, Properties.Resources.IDS_COMMON_NO_SUBSCRIPTION);
                    CLogger.LOG_ERR(ModuleName, "Voice call is not available by subscription.");
                    return;
                }
                if (!_sessionDataModel.BaseSetting.ClientFlagsObj.SupportVoiceCall)
                {
                    CLogger.LOG_ERR(ModuleName, "SRS didn't support voice call.");
                    // The OK action runs the force-upgrade request synchronously, waits 100 ms,
                    // then asks to close this tab's UI; its result is what the async block
                    // returns.
                    ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_VOICECALL_MESSAGE_CAPTION, Properties.Resources.IDS_COMMON_FEATURE_UNAVAILABLE, Properties.Resources.IDS_COMMON_LEARN_MORE, Consts.URL_SELRONO_VOICECALL_LEARN_MORE, "", "", "", "", ModalMsgBoxType.UpdateNow, new KeyValuePair<string, Action<object>>[] { new KeyValuePair<string, Action<object>>("OK", (object o) => { 
						AsyncHelper.RunSync(async () => {
							var isSuccess = await SendForceUpgradeSrs();
							await Task.Delay(100);//Dismiss the loading session window
							if (tab != null)
							{
								RequestUIClose(tab.UIKey);
                    		}
							return isSuccess;
						});
                    }) });
                    return;
                }
                if (!_sessionCtrl.IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.VOICECALL))
                {
                    ShowModalMessageBox(Properties.Resources.IDS_VOICECALL_MESSAGE_CAPTION, Properties.Resources.IDS_COMMON_DISABLED_BY_ADMIN);
                    CLogger.LOG_ERR(ModuleName, "Voice call is turned off by admin.");
                    return;
                }
            }
            // Other sessions are told a call is starting (false) once the checks pass.
            // StopVoiceCall later sends true.
            NotifyVoiceCallStatusToAllSessions(false);

            if (_voiceChatMgr != null)
            {
                _voiceChatMgr.Dispose();
                _voiceChatMgr = null;
            }
           
            // Only the side that starts the call sends CALL. Passing false leaves the call request
            // to the other side.
            if (active)
            {
                _sessionCtrl.SendVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT.CALL, 0);
            }
            
            _voiceChatMgr = new VoiceChatMgr(this);
            _voiceChatMgr.SetState(IRISCommand.VOICE_CHAT_EVENT.CALL);
            // ARSOS sessions move straight to ANSWER, so the duration thread starts counting at
            // once and the tabs show the busy state below.
            if (_sessionDataModel.IsARSOS)
            {
                _voiceChatMgr.SetState(IRISCommand.VOICE_CHAT_EVENT.ANSWER);
            }
            _voiceChatMgr.Init();
            _voiceChatMgr.Start();

            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tr) =>
                {
                    tr.VoiceCallDuration = "00:00:00";
                    tr.ShowVoiceCallView = System.Windows.Visibility.Visible;
                    tr.VoiceCallTips = "Hide Voice Call Panel";
                    tr.ShowVoiceCallIcon = System.Windows.Visibility.Visible;
                    tr.IsVoiceCallAudioEnabled = false;
                    tr.IsVoiceCallMicEnabled = false;
                    tr.IsVoiceCallAudioMute = _voiceChatMgr.IsPlayerMute();
                    tr.IsVoiceCallMicMute = _voiceChatMgr.IsSourceMute();
                    // Doubling underscores is the WPF escape for a literal underscore in text that
                    // supports access keys.
                    tr.VoiceCallName = _sessionDataModel.BaseSetting.ServerName.Replace("_", "__");
                    tr.VoiceCallStatus = Properties.Resources.IDS_VOICECALL_CALLING;

                    if (_sessionDataModel.IsARSOS)
                    {
                        tr.VoiceCallStatus = Properties.Resources.IDS_VOICECALL_BUSY;
                        tr.IsVoiceCallAudioEnabled = _voiceChatMgr.IsEnablePlayer();
                        tr.IsVoiceCallMicEnabled = _voiceChatMgr.IsEnableSource();
                    }

                    tr.UpdateVoiceCallUI(_remoteMicStatus, true, true);
                    return;
                });
            }));
            // A new thread is started for every call that gets this far. Each thread runs until
            // the stop flag is set or the manager is cleared or replaced.
            _isVoiceCallStop = false;
            _voiceCallTimer = new Thread(VoiceCallDurationTimer);
            _voiceCallTimer.Start();
            Tabs.IterateTabAndDo<TabRemote>((tabVM)=>{
                UpdateTabTips(tabVM);
                return;
            });
        }

        /// <summary>
        /// Ends the current call and does nothing if none exists. When this side ends it
        /// (isActive), an answered call sends HANG_UP and an unanswered one sends CANCEL. The stop
        /// flag is set before the manager is disposed so the duration thread exits, and the call
        /// panel and icon are collapsed on every tab.
        /// </summary>
        private void StopVoiceCall(bool isActive, IRISCommand.VOICE_CHAT_REASON reason)
        {
            if (_voiceChatMgr == null)
            {
                return;
            }
            NotifyVoiceCallStatusToAllSessions(true);
            CLogger.LOG_ERR(ModuleName, string.Format("Stop voice call, {0}, {1}", isActive, reason));
            if (isActive)
            {                
                if (_voiceChatMgr.GetState()==IRISCommand.VOICE_CHAT_EVENT.ANSWER)
                {
                    _sessionCtrl.SendVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT.HANG_UP, 0);
                }
                else
                {
                    _sessionCtrl.SendVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT.CANCEL, 0);
                }
            }
            _isVoiceCallStop = true;
            _voiceChatMgr.Dispose();
            _voiceChatMgr = null;

            //will render the button's background
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                tabVM.ShowVoiceCallView = System.Windows.Visibility.Collapsed;
                tabVM.ShowVoiceCallIcon = System.Windows.Visibility.Collapsed;
                tabVM.UpdateVoiceCallUI(_remoteMicStatus, false, true);
                UpdateTabTips(tabVM);
                return;
            });
        }

        /// <summary>
        /// Setting ANSWER releases the duration thread from its 10 ms wait and lets every tab show
        /// the busy status with the manager's player and source enable states.
        /// </summary>
        private void AcceptVoiceCall()
        {
            if (_voiceChatMgr == null)
            {
                return;
            }

            _voiceChatMgr.SetState(IRISCommand.VOICE_CHAT_EVENT.ANSWER);
            Tabs.IterateTabAndDo<TabRemote>((tabVM)=>{
                tabVM.VoiceCallStatus = Properties.Resources.IDS_VOICECALL_BUSY;
                tabVM.IsVoiceCallAudioEnabled = _voiceChatMgr.IsEnablePlayer();
                tabVM.IsVoiceCallMicEnabled = _voiceChatMgr.IsEnableSource();
                return;
            });
        }

        /// <summary>
        /// The remote side's mic state is mirrored on every tab: true only when the state is MUTE.
        /// </summary>
        private void UpdateVoiceCallSrsMicState(IRISCommand.VOICE_CHAT_MIC_STATE state)
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                {
                    tabVM.IsVoiceCallSrsMicMute = (state == IRISCommand.VOICE_CHAT_MIC_STATE.MUTE);
                    return;
                });
            }));
        }

        /// <summary>
        /// Flips the local source mute and tells the remote side the new state: 0 when now muted, 1
        /// when now live. The tabs then read the mute state back from the manager.
        /// </summary>
        private void MuteVoiceCallMic()
        {
            if (_voiceChatMgr!=null)
            {
                _voiceChatMgr.MuteSource(!_voiceChatMgr.IsSourceMute());
                _sessionCtrl.SendVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT.MIC_STATE, (uint)(_voiceChatMgr.IsSourceMute() ? 0:1));
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                    {
                        tabVM.IsVoiceCallMicMute = _voiceChatMgr.IsSourceMute();
                        return;
                    });
                }));
            }
        }

        /// <summary>
        /// Flips playback mute locally only; unlike the mic toggle, no event is sent to the remote
        /// side.
        /// </summary>
        private void MuteVoiceCallAudio()
        {
            if (_voiceChatMgr != null)
            {
                _voiceChatMgr.MutePlayer(!_voiceChatMgr.IsPlayerMute());
                
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                    {
                        tabVM.IsVoiceCallAudioMute = _voiceChatMgr.IsPlayerMute();
                        return;
                    });
                }));
            }
        }

        /// <summary>
        /// Builds a JSON object of the form {"Request": &lt;NotifyVoiceCall code&gt;, "Params":
        /// &lt;enable&gt;} and sends it on the internal socket if one exists.
        /// </summary>
        private void NotifyVoiceCallStatusToAllSessions(bool enable)
        {
            var json = new JsonObject
            {
                ["Request"] = (uint)SRC_IPC_REQUEST.NotifyVoiceCall,
                ["Params"] = enable,
            };
            var payload = json.ToJsonString();
            InternalSocket?.Send(payload);
        }

        /// <summary>
        /// Applies a voice call status from the internal channel to every tab. The second argument
        /// is false, unlike StartVoiceCall and StopVoiceCall, which pass their own values.
        /// </summary>
        protected override void OnUpdateVoiceCallStatus(bool status)
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                {
                    tabVM.UpdateVoiceCallUI(_remoteMicStatus, false, status);
                    return;
                });
            }));
        }

        /// <summary>
        /// Refreshes the player and source enable states, but only on tabs that show the busy
        /// status with the call panel visible.
        /// </summary>
        public void OnVoiceChatStatusChanged()
        {
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tr) =>
                {
                    if (tr.VoiceCallStatus == Properties.Resources.IDS_VOICECALL_BUSY && tr.ShowVoiceCallView==System.Windows.Visibility.Visible)
                    {
                        tr.IsVoiceCallAudioEnabled = _voiceChatMgr.IsEnablePlayer();
                        tr.IsVoiceCallMicEnabled = _voiceChatMgr.IsEnableSource();
                    }
                    return;
                });
            }));
        }

        /// <summary>
        /// Forwards outgoing call audio to the session, or logs an error when there is no session
        /// controller.
        /// </summary>
        public void OnVoiceChatMgrSendData(IntPtr data, uint len)
        {
            if (_sessionCtrl != null)
            {
                _sessionCtrl.SendVoiceChatData(data, len);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "sessionctrl is null");
            }
        }

        /// <summary>
        /// Runs on its own thread. While the call is unanswered it polls every 10 ms. Once answered
        /// it adds one second per pass, queues the new text to every tab and sleeps 1000 ms. After
        /// three answered passes the tabs show "00:00:03".
        /// </summary>
        private void VoiceCallDurationTimer()
        {
            // The stop flag is cleared by the caller before this thread starts.
            // StopVoiceCall sets it to true before disposing the manager, so the loop below ends
            // after its current sleep. The loop also ends once the manager it began with is replaced.
            var voiceChatMgr = _voiceChatMgr;
            TimeSpan _voiceCallTimeSpan = TimeSpan.FromSeconds(0);

            do
            {
                //wait for the call state becomes busy
                if (_voiceChatMgr == null || _voiceChatMgr != voiceChatMgr)
                {
                    break;
                }
                if (_voiceChatMgr.GetState() != IRISCommand.VOICE_CHAT_EVENT.ANSWER)
                {                    
                    System.Threading.Thread.Sleep(10);
                    continue;
                }

                // The dispatcher lambda captures this local, so it shows whatever value the span
                // holds when the queued work runs.
                _voiceCallTimeSpan = _voiceCallTimeSpan.Add(TimeSpan.FromSeconds(1));
                
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                    {
                        //format time span
                        var text = $"{_voiceCallTimeSpan.Hours:00}:{_voiceCallTimeSpan.Minutes:00}:{_voiceCallTimeSpan.Seconds:00}";
                        tabVM.VoiceCallDuration = text;
                        return;
                    });
                }));
                System.Threading.Thread.Sleep(1000);
            }
            while (!_isVoiceCallStop);
        }
        #endregion

        /// <summary>
        /// Copies the quality indicator preferences into the benchmark object. The time and count
        /// settings are cast to uint; the weak and strong thresholds are passed unchanged. Nothing
        /// happens when there is no session controller or benchmark object.
        /// </summary>
        private void LoadQualityIndicatorSettings()
        {
            if (_sessionCtrl?.BenchmarkObj != null)
            {
                var qi = _sessionDataModel.Preference.QualityIndicatorSettings;
                _sessionCtrl.BenchmarkObj.SetQualityIndicatorSettings((uint)qi.WarningMsgCoolDownTime, (uint)qi.ToleranceOfPingTime, (uint)qi.AccetablePingTime, (uint)qi.PingAmountForTriggering, qi.ThresholdWeak, qi.ThresholdStrong);
            }
        }

        /// <summary>
        /// Always stores the new state in preferences, even when the UI is hidden until the session
        /// ends. Otherwise Unknown hides the network quality indicator on every tab and any other
        /// state shows it.
        /// </summary>
        private void NotifyWarningbarChanged(WarningBarState state)
        {
            CLogger.LOG_INFO(ModuleName, "[qi] {0}", state);
            _sessionDataModel.Preference.QualityIndicatorSettings.State = state;
            if (_sessionDataModel.Preference.QualityIndicatorSettings.HideUIUntilEndOfSession) //If do not want the qi change in the end of session
            {
                return;
            }
            Tabs.IterateTabAndDo<TabRemote>((tabVM)=>{
                if (state == WarningBarState.Unknown)
                {
                    tabVM.SetNetworkQualityVisible(false);
                }
                else
                {
                    tabVM.SetNetworkQualityVisible(true);
                }
                return;
            });
        }
    }

}
