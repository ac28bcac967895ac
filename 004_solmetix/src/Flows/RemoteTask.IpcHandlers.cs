/*
 * Handles the inter-process and session-control events of a remote-control session inside the
 * RemoteTask partial class. Each event is turned into changes of the shared session data model,
 * the media manager, the file-transfer state and the open tabs. Most handlers read their input
 * from an IPCMessage (Param, ExtInfo, ExtraBuf) or from integers and strings already split out.
 * They then update fields such as _sessionDataModel, _mediaManager and _needHandleMediaClosed and
 * walk Tabs to refresh each view. DisconnectSession, and OnRequestRemoteUIClosed in capture-only
 * mode, clear _needHandleMediaClosed before the media manager goes away, so a later general
 * MEDIA_CLOSED is skipped instead of raising a disconnect notice. Handle_PORTAL_INFO_NOTIFY fans
 * one notify code out to the file-transfer, voice-chat, session-share, mouse-sync, USB tunneling
 * and relay-recording handlers.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Text.Json;
using Microsoft.Win32;
using Microsoft.Web.WebView2.Wpf;
using System.Runtime.CompilerServices;
using solmetix.Log;
using solmetix.ViewModel;
using solmetix.Utilities;
using solmetix.Communication;
using common.IPC;
using AlbeNix;
using solmetix.Sessions;
using solmetix.DragDrop;
using System.Linq;
using System.IO;
using System.Collections.Generic;
using System.Text;
using solmetix.Iris;
using System.Windows;
using solmetix.Common;
using System.Windows.Controls;

namespace solmetix.Flows
{
    /// <summary>
    /// Starting a 'Remote Control' connection: to connect Talker and Partner Endpoints.
    /// </summary>
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        public override void Handle_SRV_SESSION_CONNECTED(IPCMessage ipcMsg)
        {
            // Base handling runs first, so the session is marked connected before the pending
            // record-session task is cancelled and any notice is shown.
            base.Handle_SRV_SESSION_CONNECTED(ipcMsg);

            // The null-conditional call makes this a no-op when no record-session task was
            // started.
            _taskRecordSessionInfo?.Cancel();

            object rUIData;
            // The automated connect-success box is shown only in capture-only mode, and only on
            // the capture-monitor tab. It carries whether the route is relayed so the template can
            // show it.
            if (_remoteUIMode == (uint)REMOTEUI_MODE.RM_CAPTURE_ONLY)
            {
                rUIData = new { MsgBoxMode = MessageBoxMode.Automated, Level = (int)MessageBoxLevel.Info, MsgBoxTemplate = new TemplateRemoteConnectSuccess(), IsRelayConnection = _sessionDataModel.IsRelayConnection };
                ShowCustomMessageBoxMessageWithHideAsync(Tabs[UIKey_CaptureMonitor], "", "", System.Windows.MessageBoxButton.OK, NotificationObjInfo.ConnectSuccess.ToString(), rUIData);
            }

            // The limited-connection notice needs both conditions: a 2K database type and an
            // Android device. Either one alone shows nothing.
            if ((int)_sessionDataModel.BaseSetting.SRSDbType == (int)SRS_DB_TYPE.SRS_DB_2K && _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID)
            {
                ShowCustomMessageBoxMessageWithHideAsync(Tabs.Active, "", "", System.Windows.MessageBoxButton.OK, NotificationObjInfo.ConnectionLimitedNotification.ToString(), null);
            }

            // Restoring the preferred monitor must wait until the monitor menu is usable. This
            // block polls on the UI thread every 30 ms and then waits a further 100 ms before
            // switching once. It only does so when the in-session monitor-mode flag is set.
            AsyncHelper.RunInUIThread(async () =>
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_MONITOR_MODE)) {
                    while (true) {
                        await Task.Delay(30);
                        if (IsMonitorMenuEnabled()) {
                            await Task.Delay(100);

                            CLogger.LOG_INFO(ModuleName, " restore monitor mode({0})", _sessionDataModel.Preference.MonitorMode);
                            // The command name is built from the stored preference, e.g.
                            // MonitorMode 2 gives "RSSwitchMonitors_2". The false argument is
                            // passed through to SwitchMonitor unchanged.
                            SwitchMonitor($"RSSwitchMonitors_{_sessionDataModel.Preference.MonitorMode}", false);
                            break;
                        }
                    }
                    
                }
                
            }, 0, System.Windows.Threading.DispatcherPriority.Normal);
        }

        public override void Handle_SRV_SESSION_ADD_MISC_INFO(IPCMessage ipcMsg)
        {
            base.Handle_SRV_SESSION_ADD_MISC_INFO(ipcMsg);
            // With no active tab, nothing changes. Otherwise the machine-inventory menu is turned
            // on for the capture-monitor tab and off for every other tab.
            if (Tabs.Active != null)
            {
                if (Tabs.Active.UIKey == UIKey_CaptureMonitor)
                    Tabs.Active.SetMachineInventoryMenu(true);
                else
                    Tabs.Active.SetMachineInventoryMenu(false);
            }
        }

        public override void OnRequestRemoteUIPreClosing()
        {
            // The transfer is aborted before the helper is disposed, so work still in flight is
            // stopped first. This runs before the window closes, ahead of OnRequestRemoteUIClosed.
            if (_fileTransferHelper != null)
            {
                _fileTransferHelper.Abort();
                _fileTransferHelper.Dispose();
            }
        }

        public override void OnRequestRemoteUIClosed()
        {
            // The dropped-packet counter is flushed once here, before the logs are copied, so the
            // final count ends up in them.
            RecDroppedPacketsCounterFun(true); // Output at the end of the session
            // The existence of the retry media log folder decides the prefix of the copied log
            // folder. "N" means no retry happened and "R" means one did. For example, process
            // 4120, monitor 1 and no retry folder give "N4120_<account>_1_<decoding log>".
            bool isNormal = !Directory.Exists(_retryMediaLogPath);
            _mediaDebugAllFilesCopyHelper?.DoCopy(_retryMediaLogPath, _commonDebugRootPath + $"{(isNormal ? "N" : "R")}{Process.GetCurrentProcess().Id}_{_sourceAccount}_{MonitorId}_{_tempDecodingMediaLog}", GetMediaLogPath());

            _isContinuousDisplayLossOccurence = false;
            // In capture-only mode the media manager's test result decides between two paths. With
            // data loss it retries the display session. Without loss the manager is released and
            // the session exits normally.
            if(_remoteUIMode == (uint)REMOTEUI_MODE.RM_CAPTURE_ONLY && _mediaManager != null) // Applies only if monitor log is not continuously saved
            {
                CLogger.LOG_INFO(ModuleName, "[Log] [Check] retryNotify packets");
                if (_mediaManager.HasDataLossInTestResult())
                {
                    // The flag is cleared before Dispose so the MEDIA_CLOSED event that may follow
                    // is skipped instead of being treated as a host rejection.
                    _needHandleMediaClosed = false;
                    _mediaManager.Dispose();
                    _mediaManager = null;
                    // The mode switch to RM_RETRY_SESSION comes before the retry request. The
                    // early return skips SendExitSessionMsg, so the session stays alive for the
                    // retry.
                    _remoteUIMode = (uint)REMOTEUI_MODE.RM_RETRY_SESSION;
                    RequestRetryDisplaySession();
                    return;
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, "_needHandleMediaClosed profile_id:{0}, profileName:{1}", _sessionDataModel.ActiveProfileID, _sessionDataModel.ActiveProfileName);
                    _needHandleMediaClosed = false;
                    _mediaManager.Dispose();
                    _mediaManager = null;
                }
            }
            // This is reached when the mode is not capture-only, when there is no media manager,
            // or when the test showed no loss.
            SendExitSessionMsg();
        }

        public override void Handle_SRV_SESSION_DISCONNECTED(IPCMessage ipcMsg)
        {
            // Param carries the disconnect reason as a number. The listed codes skip the base
            // disconnect handling and instead ask every tab for the "ForceDisconnect" permission
            // flow.
            int errCode = (int)ipcMsg.Param;
            CLogger.LOG_INFO(ModuleName, "Session Disconnected({0})", errCode);

            switch (errCode)
            {
                case 18003: // Connection closed by Connection-To _destroy_talker()...
                case 18008: // If GW tunnel channel is disconnected, it is treated as a normal close on the host side.
                case 81100: // Session interrupted due to account login on another device.
                    Tabs.IterateTabAndDo((tabVM) =>
                    {
                        GetPermission(tabVM, "ForceDisconnect");
                    });
                    break;

                default:
                    base.Handle_SRV_SESSION_DISCONNECTED(ipcMsg);
                    break;
            }
        }

        public override bool DisconnectSession(uint extCode)
        {
            // Cleared first so that media-closed events raised while disconnecting are ignored
            // rather than reported as a host rejection.
            _needHandleMediaClosed = false;
            // Unlike OnRequestRemoteUIPreClosing, the helper is only aborted here, not disposed.
            if (_fileTransferHelper != null)
                _fileTransferHelper.Abort();

            // Both custom menu lists are emptied when they exist and hold items, so a later
            // session starts with no leftover entries.
            if (_initCustomMenu != null && _initCustomMenu.Count > 0)
            {
                _initCustomMenu.Clear();
            }
            if (_initCustomSubMenu != null && _initCustomSubMenu.Count > 0)
            {
                _initCustomSubMenu.Clear();
            }
            // Same log copy and "N"/"R" naming as in OnRequestRemoteUIClosed, done before the base
            // class tears the session down.
            bool isNormal = !Directory.Exists(_retryMediaLogPath);
            _mediaDebugAllFilesCopyHelper?.DoCopy(_retryMediaLogPath, _commonDebugRootPath + $"{(isNormal ? "N" : "R")}{Process.GetCurrentProcess().Id}_{_sourceAccount}_{MonitorId}_{_tempDecodingMediaLog}", GetMediaLogPath());
            
            return base.DisconnectSession(extCode);
        }

        public void Handle_PORTAL_SET_TOOLBAR_MODE(int extInfo1, int extInfo2, string msg1, string msg2)
        {
            // The tab title is refreshed on every toolbar-mode message. Remote-control capability
            // is applied only when extInfo1 is exactly 1; any other value leaves it as it is.
            UpdateTabTitle(Tabs.Active);

            bool isActive = (extInfo1 == 1) ? true : false;
            if (isActive)
            {
                ApplyRemoteControlCapability();
            }
        }
        
        public override void Handle_MEDIA_RESOLUTION(uint param, string msg)
        {
            // The profile-change packet is sent before CurrMediaResolution is overwritten with the
            // new value.
            SendRtpEndProfleChanged(param);
            _myStateInfo.CurrMediaResolution = param;
        }
        public override void Handle_MEDIA_CLOSED(uint param)
        {
            // Not perform _needHandleMediaClosed Check in case of Fault occurrence unlike general MediaClosed
            if (param != 0)
            {
                CLogger.LOG_INFO(ModuleName, "Media Session closed due to Fault - Session will reconnect");
            }
            else if (_needHandleMediaClosed == false)
            {
                CLogger.LOG_INFO(ModuleName, "Skip Media Session closed due to Retry- Session will reconnect");
                return;
            }
            // Delete old MediaManager before retrying connection and create new MediaManager
            if (param != 0)
            {
                _needHandleMediaClosed = false;
                _mediaManager?.Dispose();
                _mediaManager = null;
                RequestRetryDisplaySession();
            }
            // General Media closing processing
            else
            {
                // extCode only feeds the log line. It merges the host-idle status flag into the
                // flag event number.
                uint extCode = CalculateMergeNumber(SRV_EVENT_ABOUT_FLAG, SRSFLAG1HostStatus.SRSFLAG1HostStatus_Enum.SRS_FLAG1_HOST_STATUS_IDLE, this);
                CLogger.LOG_INFO(ModuleName, " sessionDataModel.HostFlags : {0}", extCode);
                // If the task is already closing, the disconnect notice is suppressed and only an
                // error is logged.
                if (_isBeingClosed == false)
                {
                    // To clear connection taskbar blue light when Media Session is shut down
                    DispatcherExec(() => { _timerDataTransfer.Stop(); });
                    RecDroppedPacketsCounterFun(true);
                    // A general media close during a live session is shown to the user as the host
                    // rejecting the session.
                    NotifySessionDisconnected(NotificationObjInfo.HostRejected);
                }
                else
                {
                    CLogger.LOG_ERROR(ModuleName, " _isBeingClosed is true MEDIA_CLOSED");
                }
            }
        }
        public override void Handle_MEDIA_CLOSED()
        {
            // Not perform _needHandleMediaClosed Check in case of Fault occurrence unlike general MediaClosed
            if (IsRetryException() == true)
            {
                CLogger.LOG_INFO(ModuleName, "Media Session closed due to Fault - Session will reconnect");
            }
            else if (_needHandleMediaClosed == false)
            {
                CLogger.LOG_INFO(ModuleName, "Skip Media Session closed due to Retry- Session will reconnect");
                return;
            }
            // Delete old MediaManager before retrying connection and create new MediaManager
            if (IsRetryException() == true)
            {
                _needHandleMediaClosed = false;
                _mediaManager?.Dispose();
                _mediaManager = null;
                RequestRetryDisplaySession();
            }
            // General Media closing processing
            else
            {
                uint extCode = CalculateMergeNumber(SRV_EVENT_ABOUT_FLAG, SRSFLAG1HostStatus.SRSFLAG1HostStatus_Enum.SRS_FLAG1_HOST_STATUS_IDLE, this);
                CLogger.LOG_INFO(ModuleName, " sessionDataModel.HostFlags : {0}", extCode);
                if (_isBeingClosed == false)
                {
                    // To clear connection taskbar blue light when Media Session is shut down
                    DispatcherExec(() => { _timerDataTransfer.Stop(); });
                    RecDroppedPacketsCounterFun(true);
                    NotifySessionDisconnected(NotificationObjInfo.HostRejected);
                }
                else
                {
                    CLogger.LOG_ERROR(ModuleName, " _isBeingClosed is true MEDIA_CLOSED");
                }
            }
        }

        private void Handle_COMMON_ERROR(IPCMessage ipcMsg)
        {
            int errCode = (int)ipcMsg.Param;
            // Only codes above RetryCommonError are logged. The code is mapped back to a
            // NotificationObjInfo name when one exists and is otherwise cast directly for the log.
            if (errCode > (int)NotificationObjInfo.RetryCommonError)
            {
                Enum ret = KeyCode.GetValue(typeof(NotificationObjInfo), errCode);
                CLogger.LOG_INFO(ModuleName, "Session Disconnected({0})(Retry: {1})", ret ?? (NotificationObjInfo)errCode, _isBeingClosed);
            }

            // The error is shown on every tab from a worker task, so this IPC handler returns
            // without waiting for the UI.
            Task.Run(() =>
            {
                Tabs.IterateTabAndDo((tabVM) =>
                {
                    ShowRelatedError(tabVM, errCode);
                });
            });
        }

        public string GetUserDownLoadFolder()
        {
            // Returns null when no FileTransferHelper exists yet.
            return FileTransferHelper?.UserDownLoadFolder;
        }

        public string GetSessionInfoPath()
        {
            // Returns null when no FileTransferHelper exists yet.
            return FileTransferHelper?.TmpPath;
        }

        public void Handle_FILETRANSPORT_CANCEL()
        {
            // The cancel is marshalled to the dispatcher. _fileTransferHelper must already exist
            // when this message arrives.
            DispatcherExec(_fileTransferHelper.HandleFileTransferCancel);
        }

        public void Handle_FILETRANSFER_OVER_MAXSIZE()
        {
            // The box goes to the active tab, or is shown window-less when no tab is active (see
            // Function_ShowMessageBox).
            Function_ShowMessageBox("File Transfer", Properties.Resources.IDS_COMMON_ERR_ML_FILE_CHOOSER_BIG, MessageBoxButton.OK, "ErrorMsg.Generic", null);
        }

        // Called for each StreamID during File Transfer, but dataTransfer TaskCancellationSource is being tried - don't skip only once
        // A single operation can result in multiple packets being sent to EUC
        public void Handle_FILETRANSFER_MULTISIZE_LIMIT(IPCMessage ipcMsg)
        {
            // Param is placed into the resource text as its {0} argument.
            string msg = string.Format(Properties.Resources.IDS_COMMON_ERR_MULTIPLE_FILE_CHOOSER_BIG, ipcMsg.Param);
            Function_ShowMessageBox("File Transfer", msg, MessageBoxButton.OK, "ErrorMsg.Generic", null);
        }
        
        public void Handle_SRV_NEED_USER_VERIFY(IPCMessage ipcMsg)
        {
            // The message id is logged as eight hex digits, e.g. 0x0001a2f0.
            CLogger.LOG_INFO(ModuleName, "Ipcs msg = 0x{0:x8}, param = {1}", ipcMsg.Msg, ipcMsg.Param);

            // Prevent Dialog from automatically displaying when restored from minimized state
            // Creates a separate tab and waits.
            string logMsg = "Start user auth from user event";
            CLogger.LOG_INFO(ModuleName, "Log Msg = {0}", logMsg);

            // Authentication goes through the permission flow of the active tab only.
            GetPermission(Tabs.Active, "Auth");
        }

        public void Handle_NOTIFY_PRE_AUTH_REQUEST(IPCMessage ipcMsg)
        {
            // ExtraBuf must hold a SrvNotifyPreAuthReq; any other type makes the cast throw.
            // RunSync blocks this handler until the pre-auth dialog has finished.
            var message = (SrvNotifyPreAuthReq)ipcMsg.ExtraBuf;
            AsyncHelper.RunSync(() => OnPreAuthRequestDialog(message.EventIdentifier));
        }

        public void Handle_NOTIFY_CARGO_COMPLETION(int extCode, int extInfo, string msg)
        {
            // Blocks until OnNotifyCargoComplete finishes.
            AsyncHelper.RunSync(() => OnNotifyCargoComplete(extCode, extInfo, msg));
        }

        public void Handle_NOTIFY_CARGO_COMPLETION_FILE_DOWNLOAD(IPCMessage ipcMsg)
        {
            string msg = "CC";
            // The download handler runs synchronously on the UI dispatcher so its return value can
            // be read here. Param is passed as the status and ExtInfo as the request id.
            var ret = Application.Current.Dispatcher.Invoke(() => OnNotifyCargoCompleteFileDownload((uint)ipcMsg.Param, ipcMsg.ExtInfo, msg));

            // A response is sent only when the status is 0 and the handler returned a string local
            // path. Any other outcome sends nothing back for this request id.
            if (ipcMsg.Param == 0)
            {
                uint requestID = (uint)ipcMsg.ExtInfo;
                if (ret is String)
                {
                    string localDownloadPath = (string)ret;
                    SendRespEvtCargoFileDownload(requestID, localDownloadPath);
                }
            }
        }

        public void Handle_PORTAL_INFO_NOTIFY(int requestUIType, int notifyCode, string msg1, string msg2)
        {
            // The comparisons run in order, so a code equal to one of the exact values above the
            // USB test is never checked against the USB tunneling mask. The file-transfer cases
            // expect msg1 to be a ulong session id and msg2 a uint permission; the Parse calls
            // throw otherwise.
            if (notifyCode == (int)NotifyCode.SRS_NOTIFY_FILE_TRANSFER_NEW)
            {
                Handle_SRS_NOTIFY_FILE_TRANSFER_NEW(ulong.Parse(msg1), uint.Parse(msg2));
            }
            else if (notifyCode == (int)NotifyCode.SRS_NOTIFY_FILE_TRANSFER_CLOSE)
            {
                Handle_SRS_NOTIFY_FILE_TRANSFER_CLOSE(ulong.Parse(msg1), uint.Parse(msg2));
            }
            else if (notifyCode == (int)NotifyCode.SRS_NOTIFY_MATCH_VOICECHAT_PERMISSION)
            {
                Handle_SRS_NOTIFY_MATCH_VOICECHAT_PERMISSION(msg1, msg2);
            }
            else if (notifyCode == (int)NotifyCode.SRS_NOTIFY_SESSION_SHARE_PERMISSION)
            {
                Handle_SRS_NOTIFY_SESSION_SHARE_PERMISSION(msg1, msg2);
            }
            else if (notifyCode == (int)NotifyCode.SRS_NOTIFY_MOUSE_POINTER_SYNC)
            {
                Handle_SRS_NOTIFY_MOUSE_POINTER_SYNC(msg1);
            }
            else if ((notifyCode & (int)NotifyCode.SRS_NOTIFY_USB_TUNNELING) == (int)NotifyCode.SRS_NOTIFY_USB_TUNNELING)
            {
                var tunnelingNotify = (SRS_NOTIFY_USB_OPERATE)(notifyCode & 0xFF);

                Handle_SRS_USB_TUNNELING_PERMISSION(tunnelingNotify, msg1, msg2);
            }
            else if (notifyCode == (int)NotifyCode.SRS_RELAY_RECORDING_START)
            {
                Handle_SRS_RELAY_RECORDING_START();
            }
            else if (notifyCode == (int)NotifyCode.SRS_RELAY_RECORDING_STOP)
            {
                Handle_SRS_RELAY_RECORDING_STOP();
            }
            else
            {
                // Codes not handled here go to the three-argument overload, which drops msg2.
                Handle_PORTAL_INFO_NOTIFY(requestUIType, notifyCode, msg1);
                return;
            }
        }
        private void Handle_SRS_NOTIFY_FILE_TRANSFER_NEW(ulong sessionId, uint permission)
        {
            // Set to get SessionID from IPC and create tab from UV
            _FTSessionId = sessionId;
            // Session id and initiated flag are stored before GetFTPermission runs, so the
            // permission check sees the new session.
            _FTSessionInitiated = true;
            GetFTPermission();
            // Android and iPhone sessions stop after the permission refresh, with no tab and no
            // clipboard UI.
            if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID || _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_IPHONE)
            {
                return;
            }
            createTab_FileTransferChannel(sessionId, permission);
            if (Properties.Settings.Default.FileManagerApp)
            {
                // The file channel UI is shown only under three conditions: the host did not start
                // the transfer, no continuous display loss is flagged, and the channel controller
                // reports its UI status as on.
                if (!_hostFileTransfer)
                {
                    if (_isContinuousDisplayLossOccurence == false)
                    {
                        // Display condition is enforced due to inconsistency with actual display status despite of current channel.UIStatus = true.
                        string guid = (string)FindResource("TabInfo_Channel_File_Guid");
                        UIChannelID openType = _UiManagerImpl.GetChannelIDByGUID(UIChannelInfo.CreateRequestUIInfoFromGUID(guid));
                        if (_UiManagerImpl.GetChannelCtrl(openType).GetUIStatus())
                        {
                            RequestUIAction((int)RequestUIActionType.SHOW_REQUEST_UI, (int)openType, "", "");
                        }
                    }
                }
                // _FTSessionInitiated was set to true above, so the transfer count is raised each
                // time this point is reached.
                if (_FTSessionInitiated)
                    FileTransferCountUp();
            }
            // With clipboard sync enabled, the alert and hide button are shown whether or not the
            // clipboard channel UI was raised. With sync off, both are hidden.
            if (Properties.Settings.Default.FileClipboardSync)
            {
                string guid = (string)FindResource("TabInfo_Channel_Clipboard_Guid");
                UIChannelID deskOpenType = _UiManagerImpl.GetChannelIDByGUID(UIChannelInfo.CreateRequestUIInfoFromGUID(guid));
                if (_UiManagerImpl.GetChannelCtrl(deskOpenType).GetUIStatus())
                {
                    RequestUIAction((int)RequestUIActionType.SHOW_REQUEST_UI, (int)deskOpenType, "", "");
                    _hideClipboardSyncAlert = false;
                    _fileTransferHelper.SetHideButton(false);
                }
                else
                {
                    _hideClipboardSyncAlert = false;
                    _fileTransferHelper.SetHideButton(false);
                }
            }
            else
            {
                _hideClipboardSyncAlert = true;
                _fileTransferHelper.SetHideButton(true);
            }
        }

        private void Handle_SRS_NOTIFY_FILE_TRANSFER_CLOSE(ulong sessionId, uint permission)
        {
            // Unable to proceed with the procedures below if App is terminated while maintaining the existing tab
            var tabInfoFileVM = Tabs.IterateTab((o) => o is TabFileTransfer);
            if (tabInfoFileVM == null)
                createTabFileTransferChannel(sessionId, permission, "", false);

            // The session id is reset to 0 and the initiated flag cleared before the permission
            // refresh, so the refresh sees no active transfer.
            _FTSessionId = 0;
            _FTSessionInitiated = false;
            GetFTPermission();
            if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID || _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_IPHONE)
            {
                return;
            }
            // Every open file-transfer tab has its standalone window closed with result 0.
            Tabs.IterateTabAndDo<TabFileTransfer>(tabVM =>
            {
                if (tabVM != null)
                {
                    (tabVM as IStandAloneWndModel)?.ParentWindow.RequestClose(tabVM.UIKey, 0);
                }

            });
            _fileTransferHelper?.Abort();
            if (Properties.Settings.Default.FileClipboardSync)
            {
                string guid = (string)FindResource("TabInfo_Channel_Clipboard_Guid");
                UIChannelID deskOpenType = _UiManagerImpl.GetChannelIDByGUID(UIChannelInfo.CreateRequestUIInfoFromGUID(guid));
                // The clipboard channel UI is hidden only if it is currently shown and clipboard
                // sync is enabled.
                if (_UiManagerImpl.GetChannelCtrl(deskOpenType).GetUIStatus())
                    RequestUIAction((int)RequestUIActionType.HIDE_REQUEST_UI, (int)deskOpenType, "", "");
            }
        }

        private void Handle_MAKE_ACTION_NOTIFY(IPCMessage ipcMsg)
        {
            // Param is cast to the session id and ExtInfo to the int extra value. The handler
            // refreshes session-share info on each remote tab.
            Handle_SRS_RELAY_ACTION((ulong)ipcMsg.Param, (int)ipcMsg.ExtInfo);
        }

        private void Handle_SRS_RELAY_ACTION(ulong sessionId, int extInfo)
        {
            Tabs.IterateTabAndDo((tabVM) =>
            {
                ((tabVM as TabRemote))?.UpdateSessionShareInfo();
            });
        }

        private void Handle_SRS_NOTIFY_MATCH_VOICECHAT_PERMISSION(string msg1, string msg2)
        {
            // msg1 is the session connect id and must be non-empty. msg2 must be a decimal uint
            // permission mask; UInt32.Parse throws otherwise.
            if (msg1 == null || msg1.Length <= 0)
            {
                CLogger.LOG_INFO(ModuleName, "No Session Connect ID on received packet");
                return;
            }

            UInt32 afterPermissionAccessFlag;
            afterPermissionAccessFlag = UInt32.Parse(msg2);
            // The new mask is stored in the fingerprints before the tabs are updated, so later
            // reads see the new permission.
            _sessionDataModel.FingerPrints.MVCPermissionFlags = afterPermissionAccessFlag;

            // Constrained by view handling
            Tabs.IterateTabAndDo(async (tabVM, objEx) =>
            {
                RemoteTask remoteCtrl = this;
                UInt32 mediaResolutionFlags = remoteCtrl._sessionDataModel.Preference.MediaResolution;
                string status;
                // Audio is allowed only when both the user preference and the new permission mask
                // have the MATCH_AUDIO bit. For example, with the bit in the preference but not in
                // the mask, the microphone menu is disabled and the revoking text is chosen.
                if (((mediaResolutionFlags & (uint)RequestConnect.RequestConnect_Enum.RC_MEDIA_RESOLUTION_MATCH_AUDIO) != (uint)RequestConnect.RequestConnect_Enum.RC_MEDIA_RESOLUTION_MATCH_AUDIO)
                    || (afterPermissionAccessFlag & (uint)RequestConnect.RequestConnect_Enum.RC_MEDIA_RESOLUTION_MATCH_AUDIO) != (uint)RequestConnect.RequestConnect_Enum.RC_MEDIA_RESOLUTION_MATCH_AUDIO)
                {
                    // off audio permission on TM; TM setting option is disabled
                    (tabVM as TabRemote).SetMenuStatus(TabRemote.MenuType.Microphone, false);
                    status = Properties.Resources.IDS_COMMON_INF_AUDIO_IS_NOT_SUPPORTED_REVOKING;
                }
                else
                {
                    // on audio permission on TM; TM setting option is enabled
                    (tabVM as TabRemote).SetMenuStatus(TabRemote.MenuType.Microphone, true);
                    status = Properties.Resources.IDS_COMMON_INF_AUDIO_IS_NOT_SUPPORTED_GRANTING;
                    // The voice chat window is created only on the granting path.
                    await CreateVoiceChatWindow();
                }

                (tabVM as TabRemote).AudioStreamingState = CloseAudioStreaming();
            });

            // The voice chat manager and the media manager receive the new mask after the tab
            // iteration has been started, and each is skipped when null.
            _voiceChatMgr?.OnPermissionUpdated(afterPermissionAccessFlag);
            _mediaManager?.OnPermissionUpdated(afterPermissionAccessFlag);
        }

        private void Handle_SRS_NOTIFY_SESSION_SHARE_PERMISSION(string sessionConnectID, string value)
        {
            if (sessionConnectID == null || sessionConnectID.Length <= 0)
            {
                CLogger.LOG_INFO(ModuleName, "No Session Connect ID on received packet");
                return;
            }

            // Verify the packet relates to my employee account
            if (sessionConnectID == _sessionDataModel.BaseSetting.LoginInformation.Account)
            {
                if (IsClosingOrClosed())
                {
                    return;
                }
                // value must be a JSON SrsSessionTransferInfo object. A JSON null literal gives
                // null and is logged; malformed JSON makes the deserializer throw.
                var newTransferInfo = JsonSerializer.Deserialize<SrsSessionTransferInfo>(value);
                if (newTransferInfo == null)
                {
                    CLogger.LOG_INFO(ModuleName, "newTransferInfo value is null");
                    return;
                }

                var connectId = newTransferInfo.connectId;
                var transferId = newTransferInfo.transferId;
                var transferInfo = newTransferInfo.transferInfo;
                var transferCode = newTransferInfo.transferCode;

                // DataIsOpen is set only when the transfer flag changes from 0 to nonzero. For
                // example, a flag going 0 then 3 sets it; a later 0 leaves it as it was.
                if (_sessionDataModel.SessionRelayInfo.TransferFlag == 0 && transferInfo != 0)
                {
                    _sessionDataModel.SessionRelayInfo.DataIsOpen = true;
                }

                // The flag and code are stored after that test, because the test needs the
                // previous flag.
                _sessionDataModel.SessionRelayInfo.TransferFlag = transferInfo;
                _sessionDataModel.SessionRelayInfo.TransferCode = transferCode;

                Tabs.IterateTabAndDo((tabVM) =>
                {
                    (tabVM as TabRemote)?.UpdateSessionShareInfo();
                });
            }
        }
        private void Handle_SRS_NOTIFY_MOUSE_POINTER_SYNC(string value)
        {
            if (value != null)
            {
                // "0" means the synced pointer is hidden; any other integer means it is visible. A
                // non-numeric value makes Convert.ToInt32 throw, and a null value skips the whole
                // update.
                bool isSyncObjVisible = (Convert.ToInt32(value) == 0) ? false : true;
                if (!isSyncObjVisible)
                {
                    // The user's cursor is restored only when sync is turned off.
                    UserRestoreSyncCursor();
                }
                
                // Visible sync maps to the high remote-control z-order and hidden sync to the
                // normal one. _mediaManager must exist here.
                _mediaManager.OnUpdateMousePointerSyncMode((uint)(isSyncObjVisible ? REMOTECHANNEL_CTRL_ZOD.REMOTE_CONTROL_ZORDER_HIGH : REMOTECHANNEL_CTRL_ZOD.REMOTE_CONTROL_ZORDER_NORMAL));
            }
        }
        private void Handle_SRS_RELAY_RECORDING_STOP()
        {
            // The end notice is shown only if the aggregate permission flag was on; the client
            // flag is then cleared either way.
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)SRSFLAG6Client.SRS_FLAG6_CLIENT_PERMISSION_RELAY_RECORDING))
            {
                NotifySessionRelayRecording(NotificationObjInfo.SessionRelayRecordingEnd);
            }
            _sessionDataModel.BaseSetting.ClientFlagsObj.SetFlagOff((uint)SRSFLAG6Client.SRS_FLAG6_CLIENT_PERMISSION_RELAY_RECORDING);
        }
        private void Handle_SRS_RELAY_RECORDING_START()
        {
            // The begin notice is shown only if the flag was off, so a repeated start shows it
            // once. The flag is set afterwards either way.
            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)SRSFLAG6Client.SRS_FLAG6_CLIENT_PERMISSION_RELAY_RECORDING))
            {
                NotifySessionRelayRecording(NotificationObjInfo.SessionRelayRecordingBegin);
            }
            _sessionDataModel.BaseSetting.ClientFlagsObj.SetFlagOn((uint)SRSFLAG6Client.SRS_FLAG6_CLIENT_PERMISSION_RELAY_RECORDING);
        }

        private void CreateUsbSocketChannel(SRS_NOTIFY_USB_OPERATE operateType, string value)
        {
            // Both storage request kinds open the storage channel UI and both device request kinds
            // open the device channel UI. value is passed as the second message. Other operation
            // types do nothing here.
            switch (operateType)
            {
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_STORAGE_ALWAYS_REQUEST:
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_STORAGE_UNTIL_DISCONNECT_REQUEST:
                    RequestUIAction((int)RequestUIActionType.SHOW_REQUEST_UI, (int)UIChannelID.USB_TUNNELING_STORAGE_CHANNEL, "", value);
                    break;

                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_DEVICE_ALWAYS_REQUEST:
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_DEVICE_UNTIL_DISCONNECT_REQUEST:
                    RequestUIAction((int)RequestUIActionType.SHOW_REQUEST_UI, (int)UIChannelID.USB_TUNNELING_DEVICE_CHANNEL, "", value);
                    break;
            }
        }

        private void CloseUsbSocketChannel(SRS_NOTIFY_USB_OPERATE operateType, string value, string value2)
        {
            switch (operateType)
            {
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_REMOVE:
                    {
                        // The removal closes the storage tab keyed by value, using value2 parsed
                        // as an int close code. It is skipped when value2 is empty or no storage
                        // tab has that key.
                        if (String.IsNullOrEmpty(value2) == false &&
                            _storages.TryGetValue(value, out var tabVM))
                        {
                            tabVM.ParentWindow.RequestClose(tabVM.UIKey, Int32.Parse(value2));
                        }
                    }
                    break;
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_STORAGE_ALWAYS_PERMISSION:
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_STORAGE_UNTIL_DISCONNECT_PERMISSION:
                    CloseUsbTunnelingUIChannel(UIChannelID.USB_TUNNELING_STORAGE_CHANNEL, value);
                    break;
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_DEVICE_ALWAYS_PERMISSION:
                case SRS_NOTIFY_USB_OPERATE.SRS_NOTIFY_USB_TUNNELING_DEVICE_UNTIL_DISCONNECT_PERMISSION:
                    {
                        // For device permissions, value is parsed as a talker id and mapped to a
                        // UI key. The drawer tab "Drawer-<key>" is then hidden and its selected
                        // content disposed. An unknown id does nothing.
                        if (_mapTalkerIdTabKey.TryGetValue(ulong.Parse(value), out var uiKey))
                        {
                            var drawerTab = Tabs[$"Drawer-{uiKey}"]?.ParentWrapper as TabDrawerViewModel;
                            drawerTab?.SetDrawerVisible(false);
                            drawerTab?.Selected.Content.Dispose();
                        }
                    }
                    break;
            }
        }

        private void CloseUsbTunnelingUIChannel(UIChannelID uiId, string value)
        {
            var chInfo = _UiManagerImpl.GetChannelInfo(uiId);
            // If the channel UI is shown, a manual-close result is recorded as an int and as an
            // XML string with exitCode, and then the UI is hidden. If it is not shown, the close
            // result is set directly.
            if ((chInfo != null) && ((chInfo.UIStatus)))
            {
                _usbTunnelingSubBootResult = (int)CallSubProcResult.MANUAL_CLOSE;
                _usbTunnelingSubBootResultString = TH.GetXmlWriter().SetINTProp("exitCode", (int)CallSubProcResult.MANUAL_CLOSE).GetXmlString();
                RequestUIAction((int)RequestUIActionType.HIDE_REQUEST_UI, (int)uiId, value, "");
            }
            else
            {
                SetUsbTunnelingCloseResult(uiId, value);
            }
        }

        public override bool UpdatePreferenceInfo(string account = null, int type = -1, uint val4check = 0)
        {
            // The base result is ignored; this override always returns true after logging the
            // in-session flag value.
            base.UpdatePreferenceInfo(account, type, val4check);
            CLogger.LOG_DEBUG(ModuleName, "InSessionPrefers = {0}", _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.FlagValue);

            return true;
        }

        private void Handle_COMMON_ERROR(int errCode)
        {
            // Unlike the IPCMessage overload, this form logs every code, together with the
            // _isClosing state.
            Enum ret = solmetix.Definitions.KeyCode.GetValue(typeof(NotificationObjInfo), errCode);
            CLogger.LOG_INFO(ModuleName, "Session Disconnected({0}):{1}", ret ?? (NotificationObjInfo)errCode, _isClosing);

            Task.Run(() =>
            {
                Tabs.IterateTabAndDo((tabVM) =>
                {
                    ShowRelatedError(tabVM, errCode);
                });
            });
        }

        private void Handle_SHOW_TEXT_INPUT_BOX(int extInfo)
        {
            DispatcherExec(() =>
            {
                // Only extInfo 1 opens the box. It is shown on the tab found under the active
                // tab's UI key, so an active tab must exist.
                if (extInfo == 1) // SOS MS-1606. Add message input screen for sending text messages to AR devices
                    ShowTextInputBoxAsync(Tabs[Tabs.Active.UIKey], Properties.Resources.IDS_MSGBOX_SOS_AR_INPUT_TEXT_DESC, Properties.Resources.IDS_MSGBOX_SOS_AR_INPUT_TEXT_CAPTION, ModalMsgBoxType.SosArText);
            });
        }

        public void Handle_RENEW_MONITOR(IPCMessage param, uint activeDisplayId)
        {
            (SrsJoined joined, int[] monitorIdArray, int[] monitorWdthArray, int[] monitorHghtArray, string[] monitorNameArray) = JoinedMessageExtension.ParseDisplayChanged(param.ExtraBuf);
            CLogger.LOG_INFO(ModuleName, "Monitor changed with eventId : {0}, numberOfMonitor : {1}, activeId : {2}", joined.EventIdentifier, joined.NumberOfMonitor, joined.ActiveMonitorIndex);

            // A monitor change is applied only while the monitor menu is enabled; otherwise the
            // message is only logged.
            if (IsMonitorMenuEnabled())
            {
                bool hasMsgBox = Tabs.Active.MessageBoxContainerViewVisibility == Visibility.Visible;
                solmetix.Log.CLogger.LOG_INFO(ModuleName, "Handle_RENEW_MONITOR priority down {0}", hasMsgBox);

                MonitorId = activeDisplayId;

                // Each monitor is marked active when its id matches activeDisplayId. For example,
                // ids [3, 7] with activeDisplayId 7 mark the second as active.
                for (int i = 0; i < joined.NumberOfMonitor; i++)
                {
                    _monitors.AddMonitor((int)i, monitorIdArray[i], monitorWdthArray[i], monitorHghtArray[i],monitorNameArray[i], (activeDisplayId == monitorIdArray[i]));
                }

                _sessionDataModel.Monitor = _monitors;

                RequestUIInfo uiInfo = new RequestUIInfo();
                // The channel GUID is the first remote-channel GUID plus "_" and the monitor id,
                // e.g. MonitorId 7 gives "<guid>_7". That channel then gets the new monitor index.
                string mIndex = $"_{MonitorId}";
                uiInfo.GuidStr = RemoteChannelUIGUIDs[0] + mIndex;
                UIChannelID openType = _UiManagerImpl.GetChannelIDByGUID(uiInfo);
                _UiManagerImpl.GetChannelCtrl(openType).SetMonitorIndex(MonitorId);

                // Only in the case of a session that notified the changed monitor after loading RemoteTask.dll
                // Monitor setting of the InSession status flag is applied in a state of declining the monitor selection right
                // If the monitor selection authority is restored, convert to the flag value of User Preference
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_MONITOR_MODE) &&
                    (!_isClosing && !_isClosed))
                {
                    // In monitor mode and while not closing, the video is reattached on a worker
                    // task. The task polls every 500 ms until a tab is active and then either
                    // re-initialises the player (RDP pass-through) or reassigns the video. After a
                    // further 1 s it resumes video dispatching.
                    _toSwitchToPreferredMonitor = false;
                    _ = Task.Run(async () =>
                    {
                        while (true)
                        {
                            await Task.Delay(500);
                            if (Tabs.Active != null)
                            {
                                UpdateTabTitle(Tabs.Active);
                                if (_sessionDataModel.IsRDPPassthroughMode)
                                {
                                    _mediaManager?.DetachRenderTarget(Tabs.Active.UIKey, Tabs.Active.MonitorIdx);
                                    InitVideoPlayer(Tabs.Active as ViewModel.ITabBase, 0);
                                }
                                else
                                    _mediaManager?.ReassignVideo(Tabs.Active.UIKey, displayId);
                                break;
                            }
                        }

                        await Task.Delay(1000);
                        ResumeVideoDispatching();
                    });
                }
                else
                {
                    // Outside monitor mode, or once closing has begun, the UI is rearranged for
                    // the new active display instead.
                    ArrangeTMMUI(activeDisplayId, true);
                }
            }
        }

        public void Handle_SRS_HOST_CHANGE_MONITOR(uint activeDisplayId, string strNewMonitorIndex)
        {
            // For each tab, the new monitor index is looked up through the first combo item's
            // DataObj. The mapped item is selected only when its index lies within the combo list.
            Tabs.IterateTabAndDo((tabVM) =>
            {
                if (T2Lib.ContainsKey((string)tabVM.MonitorComboBoxItems[0].DataObj, strNewMonitorIndex))
                {
                    int idx = (int)((ComboBoxItemInfo)tabVM.MonitorComboBoxItems[0]).T2Call.ToItem((string)tabVM.MonitorComboBoxItems[0].DataObj, strNewMonitorIndex);
                    if (idx >= 0 && idx < tabVM.MonitorComboBoxItems.Count)
                    {
                        ComboBoxItemInfo cbi = (ComboBoxItemInfo)tabVM.MonitorComboBoxItems[idx];
                        tabVM.OnComboBoxSelectionChanged(tabVM.MonitorComboBoxItems, cbi, 0);
                    }
                }

            });
        }

        public override void Handle_SRS_CML_MESSAGE_LIST(string extraBuf)
        {
            // The raw message list is kept as received; it is not parsed here.
            _messageListPacket = extraBuf;
        }

        public void Handle_SRS_CLOSE_RELATED_WINDOWS()
        {
            // ToList copies the tab list first, so tabs removed while their windows close do not
            // disturb the loop. Each standalone window is asked to close with result 0.
            Tabs.ToList().ForEach(tab =>
            {
                (tab as IStandAloneWndModel)?.ParentWindow.RequestClose(tab.UIKey, 0);
            });
        }
        
        // Received when the sound codec is changed
        // Send the server a packet notifying that the decoding registration codec is completed
        public void Handle_SRS_SERVER_AUDIO_CODEC(IPCMessage ipcMsg)
        {
            // The order matters: dropped-packet counts are flushed, the new codec bytes are handed
            // to the media manager, and the server codec id is recorded. Only then is the
            // completion packet sent.
            RecDroppedPacketsCounterFun(true);
            byte[] activeCodec = ipcMsg.ExtraBuf;
            _mediaManager.RecvChange(activeCodec);
            _myStateInfo.AfterServerCodec = (int)ipcMsg.ExtInfo;
            SendRtpEndCodecChanged();
        }

        /// <summary>
        /// Notify when the change of the microphone's audio output device is completed
        /// </summary>
        public void Handle_SRS_NOTIFY_AUDIO_GET_MIC()
        {
            uint micCount = CMediaPlayerSource.GetMicCount();
            // Voice chat is activated only when at least one microphone is present.
            if (micCount == 0) return;
            ActiveVoiceChat();
        }

        /// <summary>
        /// Notifies that the media stream is no longer valid, for example when flock has expired.
        /// </summary>
        public override void Handle_SRS_HOST_STATUS_CHANGE()
        {
            // The stream state is fetched again.
            GetMediaStreaming();
        }

        public void Handle_SRS_REQUEST_FILE_TRANSFER_TO_DEVICE(string filePath)
        {
            // IterateTabAndDo returns how many tabs were handled. When a file-transfer tab exists,
            // it navigates to the file's folder, then to the file itself if it exists, and
            // restores its position. A count of 0 creates a new tab instead.
            if (Tabs.IterateTabAndDo<TabFileTransfer>(tabVM =>
            {
                string path = File.Exists(filePath) ? Path.GetDirectoryName(filePath) : filePath;
                tabVM.NavigateTo(path, true, true);
                if (File.Exists(filePath))
                {
                    tabVM.NavigateTo(filePath, true, true);
                }
                tabVM.RestorePosition();
                return true;
            }) == 0)
            {
                var monitorList = _sessionDataModel.Monitor.MonitorInfoList;
                int selectedMonitorIdx = 0;
                // The active monitor index is used only when it lies inside the monitor list;
                // otherwise the new tab starts on monitor 0.
                if (monitorList.Count > 0 && _activeMonitorIdx < monitorList.Count)
                {
                    selectedMonitorIdx = _activeMonitorIdx;
                }

                var ftTabVM = Tabs.Create<ViewModel.TabFileTransfer>((vm) =>
                {
                    vm.SessionDataModel = _sessionDataModel;
                    vm.RemoteTaskImpl = this;
                    vm.SetToolbarMode(_sessionDataModel.BaseSetting.SrsDevType, _sessionDataModel.BaseSetting.IsSos);
                    vm.HideUnsupportedMenu(null);
                    vm.HideUnsupportedMenu(vm.ActionsMenu.Children);
                    int mIdx = selectedMonitorIdx;
                    vm.InitializeMonitor(0, mIdx);
                    int monitorId = (int)_sessionDataModel.Monitor.MonitorInfoList[mIdx].MonId;
                    int monitorWidth = _sessionDataModel.Monitor.MonitorInfoList[mIdx].Width;
                    int monitorHeight = _sessionDataModel.Monitor.MonitorInfoList[mIdx].Height;
                    // The channel of the new tab gets that monitor's id and size, and its allowed
                    // menu is set from the same channel id.
                    _UiManagerImpl.SetMonitorInfo((UIChannelID)_UiManagerImpl.FindChannelID(vm), monitorId, monitorWidth, monitorHeight);
                    vm.SetFTChannelAllowMenu((com.tormetia.sessionmgr.ServiceChannel.SERVICE_CHANNEL)_UiManagerImpl.FindChannelID(vm));
                    vm.DataContext = vm;
                });

                // The position is restored once the view has loaded. Navigation is requested
                // before the window is opened.
                ftTabVM.OnLoaded(() => RestorePosition(ftTabVM.UIKey, true));
                ftTabVM.NavigateTo(filePath, true, true);

                (ftTabVM as IStandAloneWndModel).ParentWindow.RequestOpen(ftTabVM.UIKey);
            }
        }

        public void Handle_SRS_HOST_FILE_READ(uint cliprdrStatus)
        {
            // Only the wrong-format clipboard status produces a message, shown synchronously on
            // the UI dispatcher. Every other status is ignored.
            if (cliprdrStatus == (uint)RequestConnect.RequestConnect_Enum.RC_CLIPBOARD_TRANSFER_WRONG_FORMAT)
            {
                Application.Current.Dispatcher.Invoke(() =>
                { ShowCustomMessageBoxMessageWithHide(Tabs.Active, Properties.Resources.IDS_CLIPDRR_FILESIZE_OVERFLOW, Properties.Resources.IDS_CLIPDRR_TELECONSULTATION_ERROR_CAPTION, MessageBoxButton.OK, NotificationObjInfo.InfoMessage.ToString(), null); });
            }
        }

        public void Handle_SRS_HOST_FILE_TRANSFER_STEP(uint step, string msg)
        {
            CLogger.LOG_INFO(ModuleName, "Handle_SRS_HOST_FILE_TRANSFER_STEP:{0}:{1}", step, msg);
            // The start step launches a new check thread running CheckClrThread.
            if (step == (int)CliprdrStatus.STEP_FILE_TRANSFER_COPY_TO_REMOTE_START)
            {
                clrCheckThread = new Thread(new ThreadStart(CheckClrThread));

                CLogger.LOG_INFO(ModuleName, "Handle_SRS_HOST_FILE_TRANSFER_STEP start checkThread");
                if (clrCheckThread != null)
                {
                    clrCheckThread.Start();
                }
                else
                {
                    CLogger.LOG_ERROR(ModuleName, "clrCheckThread Creation Errors");
                }
            }

            else if (step == (int)CliprdrStatus.STEP_FILE_TRANSFER_TOREMOTE_CLEANUP || step == (int)CliprdrStatus.STEP_FILE_TRANSFER_COPY_TO_REMOTE_FAILED
             || step == (int)CliprdrStatus.STEP_FILE_TRANSFER_COPY_TO_REMOTE_SUCCESS || step == (int)CliprdrStatus.STEP_FILE_TRANSFER_COPY_TO_REMOTE_CANCELED)
            {
                if (clrCheckThread != null)
                {
                    clrCheckThread.Abort();
                    CLogger.LOG_INFO(ModuleName, "Handle_SRS_HOST_FILE_TRANSFER_STEP kill clrCheckThread({0})", step);
                }

                if (step == (int)CliprdrStatus.STEP_FILE_TRANSFER_TOREMOTE_CLEANUP)
                {
                    // A cleanup with no temporary download folder builds the clip data object and
                    // returns right away, so the call at the end of the method does not run a
                    // second time.
                    if (downloadedTempFilePath == null) { CreateClipDataObject(step, msg); return; }
                    CLogger.LOG_INFO(ModuleName, "Handle_SRS_HOST_FILE_TRANSFER_STEP downloadedTempFilePath delete({0})", notificationClrTransferTempFile);
                    try
                    {
                        // The temporary folder is deleted recursively. A failure is only logged,
                        // and both paths are cleared afterwards either way.
                        Directory.Delete(downloadedTempFilePath, true);
                    }
                    catch(Exception ex)
                    {
                        CLogger.LOG_ERROR(ModuleName, "Failed to delete directory, except={0}", ex);
                    }
                    downloadedTempFilePath = null;
                    notificationClrTransferTempFile = null;
                }
            }
            // Every step that does not return early ends by building the clip data object for that
            // step.
            CreateClipDataObject(step, msg);
        }

        public void Handle_SIP_NOTIFY_QUERY_MONITOR(IPCMessage param, uint activeDisplayId)
        {
            (SrsJoined joined, int[] monitorIdArray, int[] monitorWdthArray, int[] monitorHghtArray, string[] monitorNameArray) = JoinedMessageExtension.ParseJoined(param.ExtraBuf);
            CLogger.LOG_INFO(ModuleName, "Monitor changed with eventId : {0}, numberOfMonitor : {1}, activeId : {2}", joined.EventIdentifier, joined.NumberOfMonitor, joined.ActiveMonitorIndex);
            _sessionDataModel.Monitor.ClearMonitor();
            _sessionDataModel.Monitor.ActiveMonitorIndex = (uint)joined.ActiveMonitorIndex;

            solmetix.Log.CLogger.LOG_INFO(ModuleName, "priority down {0}");

            for (int i = 0; i < joined.NumberOfMonitor; i++)
            {
                _sessionDataModel.Monitor.AddMonitor((int)i, monitorIdArray[i], monitorWdthArray[i], monitorHghtArray[i], monitorNameArray[i], (activeDisplayId == monitorIdArray[i]));
            }

            RequestUIInfo uiInfo = new RequestUIInfo();
            // The callback stores the UI key of a capture-monitor tab owned by this task and
            // returns false there. If the call returns a count above zero, the channel for that
            // key gets MonitorId.
            if (Tabs.IterateTabAndDo<TabRemote>(tabVM =>
            {
                if (tabVM.RemoteTaskImpl == this && tabVM.UIKey.StartsWith("TabRemote_CaptureMonitor"))
                {
                    uiInfo.GuidStr = tabVM.UIKey;
                    return false;
                }
                return true;
            }) > 0)
            {
                UIChannelID openType = _UiManagerImpl.GetChannelIDByGUID(uiInfo);
                _UiManagerImpl.GetChannelCtrl(openType).SetMonitorIndex(MonitorId);
            }

            // The UI is rearranged for the active display only in capture-only and retry-session
            // modes.
            if (_remoteUIMode == (uint)REMOTEUI_MODE.RM_CAPTURE_ONLY || _remoteUIMode == (uint)REMOTEUI_MODE.RM_RETRY_SESSION)
            {
                ArrangeTMMUI(activeDisplayId, true);
            }
        }
        private void Function_ShowMessageBox(string title, string msg, MessageBoxButton msgButton, string msgImage, object resultData)
        {
            // A box goes to the active tab when there is one; otherwise it is raised window-less
            // with hidden visibility.
            if (Tabs.Active != null)
            {
                ShowHideMessageBoxMessageDialogModeToTab(Tabs.Active, title, msg, msgButton, msgImage, resultData);
            }
            else
            {
                ShowHideMessageBoxMessageDialogMode(title, msg, msgButton, msgImage, resultData, Visibility.Hidden);
            }
        }
        
        public MediaCaptureState RestartCaptureStream()
        {
            // In monitor mode with the monitor menu enabled, the preferred monitor is restored
            // before the stream restarts.
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_MONITOR_MODE))
            {
                if (IsMonitorMenuEnabled())
                {
                    CLogger.LOG_INFO(ModuleName, " restore monitor mode({0})", _sessionDataModel.Preference.MonitorMode);

                    SwitchMonitor($"RSSwitchMonitors_{_sessionDataModel.Preference.MonitorMode}", false);
                }
            }

            // When the session is not connected to a BE-type endpoint, each tab shows the retry
            // error on the UI thread, started from a worker task. The restart still goes ahead.
            if (!_sessionDataModel.IsConnectedBEType)
            {
                Task.Run(async () =>
                {
                    AsyncHelper.RunInUIThread(() => Tabs.IterateTabAndDo((tabVM) =>
                    {
                        ShowRelatedError(tabVM, (int)NotificationObjInfo.RetryCommonError);
                    }));
                });
            }

            // Returns null when there is no media manager. Otherwise it builds the
            // initiator-source stream state for assignMonitorId.
            return _mediaManager?.MakeStreamState((uint)StreamCategory.StreamCategory.SRS_MEDIA_INITIATOR_SOURCE_SRC, assignMonitorId);
        }


        public MediaCaptureState SendChangeDisplayId()
        {
            // Returns null when there is no media manager.
            return _mediaManager?.MakeDisplayChanged(displayId);
        }

        public int UpgradeTrial(string upgradeType)
        {
            // Environment.TickCount counts milliseconds. The int subtraction gives the right
            // duration across its wrap as long as the call takes less than about 24.8 days.
            int start = Environment.TickCount;

            // The HTTP call is synchronous, so this method blocks until the server answers. The
            // response code is returned as an int.
            SRS_HTTP_RESPONSE_CODE ret = _ipcMaker.SendHttpUpgradeTrial(_sessionDataModel.BaseSetting.SrsUUID, upgradeType);

            long elapsedTime = Environment.TickCount - start;
            CLogger.LOG_INFO(ModuleName, "[C][T][UPGRADE] Duration Time={0}", elapsedTime);

            return (int)ret;
        }
        #region DataBindingNotification

        public override bool ShowCustomMessageBoxMessageWithHide(object tabVM, string msg1, String msg2, System.Windows.MessageBoxButton msgButton, string msgImage, object resultData)
        {
            // Processed when dispatcherObject is null, but there is no special retry; return false and terminate the idle!
            var tab = (tabVM as IStandAloneWndModel).ParentWindow as ChromeWindow;
            if (tab == null)
            {
                return false;
            }

            // In the case of Winform, processResult is true because it returns "WaitNDispatchMessage" through Dispatcher Invokecan be true.
            return MessageBoxExt(tabVM, msg1, msg2, msgButton, msgImage, resultData);
        }

        public override bool ShowHideMessageBoxMessageDialogMode(string title, string msg, MessageBoxButton msgButton, string msgImage, object resultData, Visibility visibility)
        {
            // An active tab gets the dialog directly. Otherwise a ShowMessageBoxMessageDialog
            // notification with isWindow false and an empty key is raised, and true is returned.
            if (Tabs.Active != null)
            {
                return ShowHideMessageBoxMessageDialogModeToTab(Tabs.Active, title, msg, msgButton, msgImage, resultData);
            }
            else
            {
                bool isWindow = false;
                base.TitleMessage(DataBindingNotificationType.ShowMessageBoxMessageDialog, new MessageBoxDialogModeArgs(isWindow, "", visibility, title, msg, msgButton, msgImage, resultData));
            }
            return true;
        }
        #endregion

        public async void Handle_SRS_NETWORK_QUALITY_RATING(SrsNetworkQualityEvent informationEvent)
        {
            // The rating is awaited first and then pushed to every remote tab. Other tab types are
            // skipped.
            var ratingAndTooltip = await NetworkQualityRatingAndTooltipAsync(informationEvent);
            Tabs.IterateTabAndDo((tabVM) =>
            {
                if (tabVM is TabRemote tab)
                {
                    tab.UpdateNetworkQualityMeter(ratingAndTooltip);
                }
            });
        }

        public async void Handle_SRS_HOST_MESSAGE_WARNING(common.IPC.IPCMessage ipcMsg)
        {
            var srsMsg = SrsMessageExtension.ParseMessage(ipcMsg.ExtraBuf);
            var builder = new StringBuilder();
            // The warning text depends on the message id. A media or TM warning, a drawing warning
            // and a resolution warning each have their own resource; any other id gives an empty
            // format.
            var format = ipcMsg.Msg switch
            {
                (uint)common.IPC.IPC_OBJ_EVENT.SRS_HOST_MESSAGE_WARNING or (uint)common.IPC.IPC_OBJ_EVENT.SRS_HOST_MESSAGE_TM_WARNING =>
                    Properties.Resources.IDS_COMMON_WARN_STREAM_QUALITY_MEDIA_WRONG,
                (uint)common.IPC.IPC_OBJ_EVENT.SRS_HOST_MESSAGE_TM_WARNING_DRAWING =>
                    Properties.Resources.IDS_COMMON_WARN_STREAM_QUALITY_DRAWING_WRONG,
                (uint)common.IPC.IPC_OBJ_EVENT.SRS_HOST_MESSAGE_TM_WARNING_RESOLUTION =>
                    Properties.Resources.IDS_COMMON_WARN_STREAM_QUALITY_RESOLUTION_WRONG,
                _ => string.Empty
            };
            
            // Message type 7 maps to Warning and 8 to Info; any other type is Unknown.
            var type = srsMsg.Type switch
            {
                7 => MessageBoxLevel.Warning,
                8 => MessageBoxLevel.Info,
                _ => MessageBoxLevel.Unknown
            };

            parseHostMessage(srsMsg.Param, type, out var analyzedMsg);
            builder.Append(analyzedMsg);

            // A non-empty AdditionalInfo is logged and appended on a new line as the notification
            // code.
            if (!String.IsNullOrEmpty(srsMsg.AdditionalInfo))
            {
                CLogger.LOG_INFO(ModuleName, "host message = {0}", srsMsg.AdditionalInfo);
                builder.Append("\r\nNotification code : ");
                builder.Append(srsMsg.AdditionalInfo);
            }

            string result = await AwaitableHelper.InLocalWorkerThread(this, response => response)(new Func<string>(() =>
            {
                var reason = builder.ToString();
                // An empty format leaves just "{0}". Otherwise the format text is followed by a
                // line break and a literal {0}, because the doubled braces escape in the
                // interpolated string. For example, "Bad media" becomes "Bad media\r\n{0}", with
                // the reason filling the slot.
                var trueFormat = format switch
                {
                    "" => "{0}",
                    _ => $"{format}\r\n{{0}}"
                };
                var toast = new ToastWrapper(trueFormat, reason);
                // The toast is folded into the quality rating, computed synchronously on the
                // worker, and sent to every remote tab.
                var ratingAndTooltip = NetworkQualityRatingAndTooltipAsync(null, toast).TryExecute();

                Tabs.IterateTabAndDo((tabVM) =>
                {
                    if (tabVM is TabRemote tab)
                    {
                        tab.UpdateNetworkQualityMeter(ratingAndTooltip);
                    }
                });
                return reason;
            }));
        }

        #region ISessionCtrlListener
        /// <summary>
        /// Takes no action here.
        /// </summary>
        public void OnGlobalPermission(SRC_GLOBAL_SESSION_PERMISSION flag, int value)
        {
        }

        /// <summary>
        /// Takes no action here.
        /// </summary>
        public void OnAggregatePermission(SRC_AGGREGATE_SESSION_PERMISSION flag, int value)
        {
        }

        public void OnRouteConnect(SRC_ROUTE_TYPE typeOfRoute)
        {
            CLogger.LOG_INFO(ModuleName, "Connected Route {0}!", typeOfRoute);
            // The route type is recorded before the route menu is rebuilt and each tab's
            // network-mode view is refreshed, so both read the new route.
            _sessionDataModel.RelayedSessionInformation.SetRouteConnInfo(typeOfRoute);
            GetRouteConnectMenu();
            Tabs.IterateTab((tabVM, objEx) =>
            {
                RemoteTask remoteCtrl = (RemoteTask)objEx;
                (tabVM as TabRemote).SetNetworkModeInfoView(remoteCtrl._sessionDataModel);
                return true;
            }, this);
        }

        public void OnStatusOfCollaboration(SRC_COLLABORATION_SESSION_PERMISSION flag, int value)
        {
            // A value of 1 turns the collaboration permission on; any other value turns it off.
            _sessionDataModel.BaseSetting.ClientFlagsObj.ClientFlag5CollaborationStatusFlagObj.ApplyPermission((uint)flag, value == 1);
        }

        public void OnLinkQualityEvaluation(SrsNetworkQualityEvent informationEvent)
        {
            // Synchronous counterpart of Handle_SRS_NETWORK_QUALITY_RATING: the rating is computed
            // with TryExecute rather than awaited.
            var ratingAndTooltip = NetworkQualityRatingAndTooltipAsync(informationEvent).TryExecute();
            Tabs.IterateTabAndDo((tabVM) =>
            {
                if (tabVM is TabRemote tab)
                {
                    tab.UpdateNetworkQualityMeter(ratingAndTooltip);
                }
            });
        }

        public void OnError(SRC_ERROR_TYPE typeOfError, int errCode, string msg)
        {
            CLogger.LOG_INFO(ModuleName, "SessionCtrl.OnError:{0}:{1}:{2}", typeOfError, errCode, msg);
            // Errors arriving while the task is closing or closed are only logged.
            if (IsClosingOrClosed())
                return;

            // extNumber merges the error category with the error type and is sent as the extra
            // value of the COMMON_ERROR message.
            uint extNumber = CalculateMergeNumber(SRV_EVENT_ABOUT_ERROR, (uint)typeOfError, this);

            switch (errCode)
            {
                // Codes 80000 and 80001 are handled locally: every tab shows the retry error with
                // msg, on the UI thread, started from a worker task.
                case 80000 or 80001:
                    _ = Task.Run(async () =>
                    {
                        AsyncHelper.RunInUIThread(() => Tabs.IterateTabAndDo((tabVM) =>
                        {
                            ShowRelatedError(tabVM, (int)NotificationObjInfo.RetryCommonError, msg);
                        }));
                    });
                    break;

                default:
                    // msg is encoded as a JSON string value before it is inserted into the
                    // JSON text.
                    _ipcHandler.Send(IPC_ROLE.SRC_MAIN, IPC_OBJ_EVENT.COMMON_ERROR, 0, (int)extNumber, $"{{\"param\":0, \"errCode\": {errCode}, \"msg\":{JsonSerializer.Serialize(msg)}}}", this);
                    break;
            }
        }

        public void OnUpdateResult(int nErrCode)
        {
            // Zero means success and sends nothing. nErrCode is a bit set, so one result can carry
            // both failures below, and each one reverts its mode and shows its own message.
            if (nErrCode != 0)
            {
                // This sends one result message in total.
                _ipcHandler.Send(IPC_ROLE.SRC_MAIN, IPC_OBJ_EVENT.SRS_HOST_FEATURES_UPDATE_RESULT, nErrCode, 0, null, this);
                CLogger.LOG_INFO(ModuleName, "SessionCtrl OnUpdateResult:{0}", nErrCode);
            }

            // A failed team-media switch turns the in-session flag off and toggles the preference
            // back.
            if ((nErrCode & (uint)UpdateErrCode.TEAM_MEDIA_MODE_UPDATE_FAIL) != 0)
            {
                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlagOff((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_TEAM_MEDIA_MODE);
                _sessionDataModel.Preference.ToogleTeamMediaMode();
                Function_ShowMessageBox(Properties.Resources.IDS_COMMON_WINDOW_CAPTION, Properties.Resources.IDS_COMMON_INF_TEAM_MEDIA_MODE_GUEST_NO_CONTENT_SHARING, MessageBoxButton.OK, "MessageContent.InfoMsg", null);
            }

            if ((nErrCode & (uint)UpdateErrCode.RDP_PASS_THROUGH_MODE_UPDATE_FAIL) != 0)
            {
                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlagOff((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_RDP_PASS_THROUGH);
                _sessionDataModel.Preference.ToogleRdpPassThroughMode();
                // The host and guest wording is picked by OS class. Only the exact string
                // "Windows" selects the Windows text; any other value selects the Mac text.
                string host = _sessionDataModel.BaseSetting.TalkerOSClass == "Windows" ? Properties.Resources.IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_HOST_WINDOWS : Properties.Resources.IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_HOST_MAC;
                string guest = _sessionDataModel.BaseSetting.PartnerOSClass == "Windows" ? Properties.Resources.IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_GUEST_WINDOWS : Properties.Resources.IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_GUEST_MAC;
                Function_ShowMessageBox(Properties.Resources.IDS_COMMON_WINDOW_CAPTION, String.Format(Properties.Resources.IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL, "PC Windows", host, guest), MessageBoxButton.OK, "MessageContent.InfoMsg", null);
            }

            // Only logs whether the remote-control video source exists and, if so, how many media
            // players it has in sync.
            AlbeNix.CMediaPlayerSource videoSource = _mediaManager?.FindVideoSource("R_MPS_REMOCTL_VIDEO");
            if (videoSource == null)
            {
                CLogger.LOG_INFO(ModuleName, "Video Source not feasible");
            }
            else
            {
                CLogger.LOG_INFO(ModuleName, "Number of active MP is {0}", videoSource.NumberOfSyncMP());
            }
        }
        #endregion

        #region ISessionCtrlListener - RDP ClipboardControl UI
        /// <Summary>
        /// Setting RDP ClipboardControl Menu UI
        /// </Summary>
        public void OnClipboardChange(IPCMessage msg)
        {
            CLogger.LOG_INFO(ModuleName, "ClipboardChange Data[IsNotNull:{0}]", msg != null);

            // The message, possibly null, is stored on every tab, which must be TabRemote.
            Tabs.IterateTabAndDo((tabVM) => { (tabVM as ViewModel.TabRemote).RDPClipboardInfo = msg; });
        }
        #endregion

        #region ISessionCtrlListener - VoiceChat

        public void OnVoiceChatShow()
        {
            CLogger.LOG_INFO(ModuleName, "OnVoiceChatShow");

            // Nothing happens when no voice chat manager exists.
            _voiceChatMgr?.VoiceChatChannelOpen();
        }

        public void OnVoiceChatHide()
        {
            CLogger.LOG_INFO(ModuleName, "OnVoiceChatHide");

            // Nothing happens when no voice chat manager exists.
            _voiceChatMgr?.VoiceChatChannelClose();
        }

        public void OnVoiceChatError()
        {
            // A voice chat error disables the microphone menu on every tab.
            Tabs.IterateTabAndDo((tabVM) => { (tabVM as ViewModel.TabRemote).SetMenuStatus(ViewModel.TabRemote.MenuType.Microphone, false); });
        }
        #endregion // OnVoiceChat

        #region ICameraSourceListener

        /// <summary>
        /// Camera Driver Status Handling
        /// </summary>
        /// <param name="driverInfo"></param>
        /// <param name="ids"></param>
        public void CameraInfo_OnDriverInfo(Base_Stream_CameraDriverInfo driverInfo, List<NotificationObjInfo> ids)
        {
            // The device name is stored before the notification so the dialog can show it. ids
            // must hold at least one entry, and only the first is shown.
            _strCameraInfoDeviceName = driverInfo.androidProductModel;
            Function_ShowNotification(ids[0], GetYesNoMessageBoxDialogMode);
        }

        /// <summary>
        /// Handle Camera Auth Packets
        /// </summary>
        /// <param name="permission"></param>
        public void CameraInfo_OnCamreaPermission(Base_Stream_CameraAuthInfo_Enum.PERMISSION permission)
        {
            // The display capture window is created on a worker task in both branches. A denied
            // permission also turns camera capturing off first and shows the rejection notice.
            if (permission == Base_Stream_CameraAuthInfo_Enum.PERMISSION.PERMISSION_GUEST_ALLOW)
            {
                var task = Task.Run(async () =>
                {
                    await CreateDisplayCaptureWindow();
                });
            }
            else
            {
                _useCameraCapturing = false;
                var task = Task.Run(async () =>
                {
                    await CreateDisplayCaptureWindow();
                });
                Function_ShowNotification(NotificationObjInfo.MainNotification, GetRejectCameraAccessMessageBoxMode);
            }
        }

        #endregion


        /// <summary>
        /// Update global user preferences
        /// </summary>
        /// <param Name = "preferences">New global user preferences.</param>
        /// <param Name = "prefChngCode">a value indicating how/who updated the preferences, defined by preferenceUpdatedSource enum</param>
        /// <returns> If the result is true, succeed; otherwise, fail </returns>
        public override bool OnPropertiesUpdated(uint preferences, int prefChngCode)
        {
            // If the base update fails, false is returned before any tab is touched.
            if (!base.OnPropertiesUpdated(preferences, prefChngCode))
                return false;
            Tabs.IterateTab((tabVM, exObj) =>
            {
                RemoteTask remoteCtrl = (RemoteTask)exObj;

                (tabVM as TabRemote).SetEnableView((remoteCtrl._sessionDataModel.Preference.MediaResolution & (uint)RequestConnect.RequestConnect_Enum.RC_MEDIA_RESOLUTION_MATCH_AUDIO) == (uint)RequestConnect.RequestConnect_Enum.RC_MEDIA_RESOLUTION_MATCH_AUDIO);
                return true;
            }, this);

            // TM default monitor mode check and toolbar sync
            Tabs.IterateTabAndDo((tabVM) =>
            {
                RequestUIInfo uiInfo = new RequestUIInfo();
                uiInfo.GuidStr = tabVM.UIKey;
                UIChannelID channelID = _UiManagerImpl.GetChannelIDByGUID(uiInfo);
                // The monitor combo is synced to the preferred mode only for tabs whose channel UI
                // is currently shown.
                if (UIChannelImpl.GetChannelCtrl(channelID).GetUIStatus())
                {
                    (tabVM as TabRemote)?.MonitorComboBoxItems[0].ToSelected((int)_sessionDataModel.Preference.MonitorMode);
                }
            });

            return true;
        }

        /// <summary>
        /// Permission Changes enable/disable UI according to MenuOption
        /// </summary>
        public void OnPermissionChanged()
        {
            Tabs.IterateTabAndDo((tabVM) =>
            {
                RemoteTask remoteCtrl = this;
                (tabVM as TabRemote)?.SetPermissions(remoteCtrl._permissionDeniedCaptureData);
            });
        }

        /// <summary>
        /// Assign Auto-select in TM if not equal to default Monitor setting
        /// - RDP PassThrough mode
        /// - Team Media mode
        /// </summary>
        /// <param Name = "flags">Monitor mode.</param>
        /// <param Name = "prefChngCode">a value indicating how/who updated the preferences, defined by preferenceUpdatedSource enum</param>
        public override void UpdateMonitorMode(uint flags, int prefChngCode)
        {
            // A new mode is adopted only while monitor mode is on. Each tab's combo then selects
            // the monitor id derived from the mode, and the switch command is issued once per tab.
            if (flags != _sessionDataModel.Preference.MonitorMode)
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_MONITOR_MODE))
                {
                    _sessionDataModel.Preference.MonitorMode = flags;
                    Tabs.IterateTabAndDo((tabVM) =>
                    {
                        (tabVM as TabRemote).MonitorComboBoxItems[0].ToSelected((int)FuncUtil.GetMonitorIdBasedOnScreenType(_sessionDataModel.Preference.MonitorMode));
                        SwitchMonitor($"RSSwitchMonitors_{_sessionDataModel.Preference.MonitorMode}", false);
                    });
                }
            }
            else
            {
                //TM mode updated based on host window
                if ((flags == 4294967294))
                {
                    _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlagOff((uint)SRSFLAG5InSessionStatus.SRSFLAG5InSessionStatus_Enum.SRS_FLAG5_IN_SESSION_STATUS_IS_MONITOR_MODE);
                    Tabs.IterateTabAndDo((tabVM) =>
                    {
                        (tabVM as TabRemote).MonitorComboBoxItems[0].ToSelected((int)_sessionDataModel.Preference.MonitorMode);
                        SwitchMonitor($"RSSwitchMonitors_{_sessionDataModel.Preference.MonitorMode}", false);
                    });
                }
            }
        }

    }
}
