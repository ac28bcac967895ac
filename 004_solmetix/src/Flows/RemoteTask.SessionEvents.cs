/*
 * Handles callbacks from the session controller and the media pipeline for a remote session.
 * OnSessionEvent switches on the event type; for update-info events it switches again on the flag
 * in extInfo, fetches the new data from _sessionCtrl, stores it in _sessionDataModel and then
 * refreshes menus, banners or tabs. Many branches fan out to every TabRemote through
 * Tabs.IterateTabAndDo, and changes to a tab's ArObjects run through
 * Application.Current.Dispatcher.Invoke. The credential prompts wait for a ready tab or popup slot
 * before asking, and some return their answer through a TaskCompletionSource. Video frames reach
 * DispatchVideoData only while IsRunning is true. Audio samples are cached in the audio player
 * under _audioLock, and OnReceiveAudioSample initialises that player with the format it receives.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using common.IPC;
using solmetix.Communication;
using solmetix.Controls;
using static solmetix.Controls.SOSARList;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Sessions.Info;
using solmetix.Utilities;
using solmetix.ViewModel;
using AlbeNix;
using solmetix.Log;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask,
        IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource,
        IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        ///////////////////////////////////////
        // RemoteTask -> SessionCtrl
        // ISessionCtrlListener

        public void OnSessionEvent(SESSION_EVENT evt, int extInfo = 0, string extJson = null)
        {
            // The meaning of extInfo depends on evt. It can be an update flag, a disconnect
            // reason, a UAC type, a state value, a file-transfer direction mask or a packed AR
            // toolbar value.
            CLogger.LOG_INFO(ModuleName, $"Session event - flag:{evt} extInfo:{extInfo} extJson:{extJson}");

            switch (evt)
            {
                case SESSION_EVENT.EVENT_UPDATE_INFO:
                    // Here extInfo only says which piece of session info changed. The new data is
                    // fetched from _sessionCtrl rather than carried in the event. Flag values with
                    // no case below are ignored.
                    switch ((SESSION_UPDATE_INFO_FLAG)extInfo)
                    {
                        case SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_SRS_SETTING:
                            // Comparing with true makes a null _sessionCtrl count the same as a
                            // false return, so nothing is updated in either case.
                            if (_sessionCtrl?.GetSrsSetting(out var setting) == true)
                            {
                                // A new SrsSetting is built from the setting's JSON before
                                // SyncSrsSettingsToMenu runs, so the menu is built from the new
                                // values.
                                _sessionDataModel.SRSSetting = new SrsSetting(setting.ToJsonString());
                                SyncSrsSettingsToMenu();

                                // Set default FPS for the first time or if reconnected to another agent
                                if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.SRS_SETTING_INITIALIZED))
                                {
                                    // The flag is set before the FPS is applied, so SRS updates
                                    // that arrive later skip this block while the flag stays on.
                                    _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.SRS_SETTING_INITIALIZED, true);

                                    // Relay and LAN connections keep separate FPS preferences. The
                                    // one that matches the current connection type is picked.
                                    var tableFpsLimit = _sessionCtrl.IsRelayConnection() ? _sessionDataModel.Preference.RelayFPS : _sessionDataModel.Preference.LanFPS;

                                    // 0 is the default fps
                                    if (tableFpsLimit == 0)
                                    {
                                        // Example: on a relay link with RelayFPS 0 and an agent
                                        // FPS of 30, RelayFPS becomes 30 and no switch command is
                                        // sent. The agent's rate is adopted as the stored
                                        // preference.
                                        if (_sessionCtrl.IsRelayConnection())
                                        {
                                            _sessionDataModel.Preference.RelayFPS = _sessionDataModel.SRSSetting.FPS.Value;
                                        }
                                        else
                                        {
                                            _sessionDataModel.Preference.LanFPS = _sessionDataModel.SRSSetting.FPS.Value;
                                        }
                                    }
                                    // Apply preference FPS (User may select FPS before establish session.)
                                    else if (tableFpsLimit != _sessionDataModel.SRSSetting.FPS.Value)
                                    {
                                        // Example: with LanFPS 15 and an agent FPS of 30,
                                        // HandleSwitchFps receives "RSSwitchFrameRate``15". When
                                        // the two values are equal, nothing is sent.
                                        HandleSwitchFps($"RSSwitchFrameRate``{tableFpsLimit}");
                                    }
                                }

                                // Only an Annotation value of -1 clears VIEW_ONLY_ENABLED and may
                                // warn the user. Any other value leaves the view-only UI to
                                // DetermineViewOnlyUI.
                                if (setting.Annotation == -1)
                                {
                                    _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.VIEW_ONLY_ENABLED, false);
                                    // A positive status from GetAnnotationStatus sets the
                                    // annotation state to Unavailable and shows a modal that names
                                    // the tool. It names the laser pointer when the status equals
                                    // LaserPointer and the pen otherwise. A status of zero or
                                    // below changes nothing further.
                                    var annotationStatus = _sessionDataModel.GetAnnotationStatus();
                                    if (annotationStatus > 0)
                                    {
                                        _sessionDataModel.BaseSetting.ClientFlagsObj.ViewOnlyAnnotationStatus = ViewOnlyAnnoStatus.Unavailable;

                                        string title = Resources.IDS_MSG_DISABLE_VIEW_ONLY_TTL;

                                        string msgText = string.Format(Resources.IDS_MSG_DISABLE_VIEW_ONLY_ANNOTATION_WHEN_UNAVAILABLE,
                                            Resources.IDS_TOOLBAR_VIEW_ONLY_PEN);
                                        if (annotationStatus == ViewOnlyAnnoStatus.LaserPointer)
                                        {
                                            msgText = string.Format(Resources.IDS_MSG_DISABLE_VIEW_ONLY_ANNOTATION_WHEN_UNAVAILABLE,
                                                Resources.IDS_TOOLBAR_VIEW_ONLY_LASER_POINTER);
                                        }
                                        else
                                        {
                                            msgText = string.Format(Resources.IDS_MSG_DISABLE_VIEW_ONLY_ANNOTATION_WHEN_UNAVAILABLE,
                                            Resources.IDS_TOOLBAR_VIEW_ONLY_PEN);
                                        }

                                        ShowModalMessageBox(title, msgText);
                                    }
                                }
                                else
                                {
                                    DetermineViewOnlyUI();
                                }
                            }
                            break;

                        case SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_MULTI_MONITOR:

                            // ForceSingleVideoAck is set to this value even when the monitor info
                            // cannot be read. The same value is passed to DetermineMonitorMenu
                            // below.
                            ForceSingleVideoAck = 0xFFFFFFF0;

                            if (_sessionCtrl?.GetMultiMonitorInfo(out var info) == true)
                            {
                                _sessionDataModel.MultiMonitorInformation = info;
                                // The agent's active ID can be replaced below in RDP passthrough
                                // mode. The resulting value is what gets stored in ActiveDisplayId
                                // and passed to ArrangeTMMUI.
                                uint activeDisplayId = info.ActiveID;

                                // In rdp passthrough mode, always keep intial display_id 'all' when active video changed
                                if (_sessionDataModel.IsRDPPassthroughMode)
                                {
                                    // Any MonitorMode other than 0xFFFFFFFE or uint.MaxValue is
                                    // replaced with 0xFFFFFFFE. Those two values are kept as they
                                    // are.
                                    if (_sessionDataModel.Preference.MonitorMode != 0xFFFFFFFE && _sessionDataModel.Preference.MonitorMode != uint.MaxValue)
                                    {
                                        _sessionDataModel.Preference.MonitorMode = 0xFFFFFFFE;
                                    }
                                    // An active ID outside those two values is replaced by
                                    // MonitorMode as it stands after the step above. Example:
                                    // MonitorMode 1 and agent ActiveID 1 both become 0xFFFFFFFE.
                                    if (activeDisplayId != 0xFFFFFFFE && activeDisplayId != uint.MaxValue)
                                    {
                                        activeDisplayId = _sessionDataModel.Preference.MonitorMode;
                                    }
                                }

                                _sessionDataModel.ActiveDisplayId = activeDisplayId;

                                DetermineMonitorMenu(0xFFFFFFF0);

                                // This waits for Tabs.ReadyToPopup, checking every 100 ms for up
                                // to 2000 ms, then arranges the tabs for the active display, which
                                // resumes the video that SwitchMonitor stopped.
                                AsyncHelper.DoItIf(2000, 100, () => Tabs.ReadyToPopup, () =>
                                {
                                    // The closure captures activeDisplayId, so the delayed arrange
                                    // uses the ID worked out above, not whatever is stored in the
                                    // model later.
                                    ArrangeTMMUI(activeDisplayId, true);
                                });
                            }
                            break;

                        case SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_TERMINAL_SESSION:
                            if (_sessionCtrl?.GetTerminalSessionInfo(out var tser) == true)
                            {
                                _sessionDataModel.TerminalSessionInfo = tser;

                                bool sessionControl = false;
                                // The loop does not stop at the first match. sessionControl ends
                                // true if any checked session is not the console. Example: a
                                // checked console plus an unchecked RDP session gives false.
                                foreach (var session in _sessionDataModel.TerminalSessionInfo.TerminalSessions)
                                {
                                    if ((session.Checked) && (!session.Console))
                                    {
                                        sessionControl = true;
                                    }
                                }

                                // InRdpSession is stored before DetermineTerminalSessionMenu runs,
                                // so the menu reflects the new terminal session list.
                                _sessionDataModel.BaseSetting.InRdpSession = sessionControl;

                                DetermineTerminalSessionMenu();
                            }
                            break;

                        case SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_UPDATE_CURSOR:
                            // Only the construction from extJson is wanted here. The new instance
                            // is discarded.
                            var _ = new Iris.CursorStatesInSession(extJson);
                            break;
                    }
                    break;

                case SESSION_EVENT.EVENT_FORCE_DISCONNECT:
                    CLogger.LOG_INFO(ModuleName, $"Session forced disconnected. reason:{extInfo}");
                    // Every ITabBase tab, not just remote tabs, receives the disconnect, with
                    // extInfo cast to DISCONNECT_REASON.
                    Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
                    {
                        tabVM.OnTabDisconnect((DISCONNECT_REASON)extInfo);
                    });
                    break;

                case SESSION_EVENT.EVENT_REQ_AUTOLOGIN:
                    // { "domain":"<domain-name>", "name":"<login-name>" }
                    string accountName = null;
                    // accountName stays null when extJson is null or "null", or when it has no
                    // name. With a non-empty domain it becomes domain\name; otherwise it is just
                    // the name. Example: {"domain":"CORP","name":"bob"} gives CORP\bob, and
                    // {"domain":"","name":"bob"} gives bob.
                    if (extJson != null)
                    {
                        // JsonNode.Parse throws on malformed JSON, and a missing "domain" or
                        // "name" key makes the indexer return null, which is read as a null value.
                        var node = JsonNode.Parse(extJson);
                        // JsonNode.Parse returns null for the JSON literal null, and this check
                        // handles that case.
                        if (node != null)
                        {
                            var domainName = node["domain"]?.GetValue<string>();
                            var name = node["name"]?.GetValue<string>();
                            if (name != null)
                            {
                                if ((domainName != null) && (domainName.Length > 0))
                                {
                                    accountName = domainName + @"\" + name;
                                }
                                else
                                {
                                    accountName = name ?? "";
                                }
                            }
                        }
                    }
                    // Every remote tab receives the request, including when accountName is null.
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                    {
                        tabVM.RequestAutoLogin(accountName);
                    });
                    break;
                case SESSION_EVENT.EVENT_REQ_UAC_STATUS:
                    // Here extInfo is an EVENT_UAC_TYPE value. The UAC prompt and
                    // terminal-disconnect banners are guarded by status flags, so a repeat event
                    // while the flag is on shows no second banner.
                    switch (extInfo)
                    {
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_INJECTED:
                            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.ON_UAC_PROMPT))
                            {
                                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.ON_UAC_PROMPT, true);
                                ShowAlertBanner(AlertBannerViewModel.AlertMsgType.UAC);
                            }
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_INJECTED_TERMINAL_SESSION_DISCONNECT:
                            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.TERMINAL_SESSION_DISCONNECTED))
                            {
                                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_DISCONNECTED, true);
                                ShowAlertBanner(AlertBannerViewModel.AlertMsgType.TerminalSessionDisconnect);
                            }
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_INJECTED_AIRPLAY:
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.Airplay);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_INJECTED_SOS_AR:
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.SosAR);
                            break;
                        // The banner is hidden only if a UAC prompt or a terminal-session replace
                        // request was pending. Both flags are cleared. Banners raised without a
                        // flag, such as AirPlay, are left up.
                        case (int)EVENT_UAC_TYPE.UAC_RESPONSE_SUCCESS:
                            bool hide = false;
                            if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.ON_UAC_PROMPT))
                            {
                                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.ON_UAC_PROMPT, false);
                                hide = true;
                            }
                            if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.TERMINAL_SESSION_REPLACE_REQUEST))
                            {
                                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_REPLACE_REQUEST, false);
                                hide = true;
                            }

                            if (hide)
                            {
                                HideAlertBanner();
                            }
                            break;
                        // Clearing TERMINAL_SESSION_DISCONNECTED lets a later
                        // UAC_PROMPT_INJECTED_TERMINAL_SESSION_DISCONNECT event show its banner
                        // again.
                        case (int)EVENT_UAC_TYPE.UAC_RESPONSE_ERROR:
                            HideAlertBanner(2000);
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_DISCONNECTED, false);
                            break;
                        // Each finished-prompt type hides the banner with the same 2000 argument
                        // and also removes the loading view and self mask.
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_FINISHED_AIRPLAY:
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_FINISHED_ANDROID_PERMISSION:
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_FINISHED_RDP:
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_FINISHED_SOS_AR:
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_FINISHED_VNC:
                            HideAlertBanner(2000);
                            HideLoadingViewAndSelfMask();
                            break;
                        // The four RDP terminal-session results all set
                        // TERMINAL_SESSION_REPLACE_REQUEST. A later UAC_RESPONSE_SUCCESS then
                        // hides their banner and clears the flag.
                        case (int)EVENT_UAC_TYPE.UAC_RDP_TERMINAL_SESSION_WAIT:
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_REPLACE_REQUEST, true);
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.TerminalSessionWait);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_RDP_TERMINAL_SESSION_ACCEPT:
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_REPLACE_REQUEST, true);
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.TerminalSessionAccept);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_RDP_TERMINAL_SESSION_DECLINES:
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_REPLACE_REQUEST, true);
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.TerminalSessionDeclines);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_RDP_TERMINAL_SESSION_EXPIRED:
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatus.TERMINAL_SESSION_REPLACE_REQUEST, true);
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.TerminalSessionExpired);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_ANDROID_SCREEN_CAPTURE_REVOKE:
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.DroidScreenCaptureRevoke);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_ANDROID_PERMISSION:
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.DroidPermission);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_INJECTED_RDP:
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.RDPConnection);
                            break;
                        case (int)EVENT_UAC_TYPE.UAC_PROMPT_INJECTED_VNC:
                            ShowAlertBanner(AlertBannerViewModel.AlertMsgType.VNCConnection);
                            break;
                        default:
                            // UAC types with no case are only logged as errors. No banner state
                            // changes.
                            CLogger.LOG_ERR(ModuleName, "Unsupported uac type:{0}", extInfo);
                            break;
                    }
                    break;

                case SESSION_EVENT.EVENT_ACTIVE_DISPLAY:
                    // This event only logs the change from the stored ActiveID to extInfo. The
                    // stored monitor info is replaced only by UPDATE_INFO_MULTI_MONITOR.
                    if (_sessionDataModel.MultiMonitorInformation != null)
                    {
                        uint preActiveID = _sessionDataModel.MultiMonitorInformation.ActiveID;

                        CLogger.LOG_INFO(ModuleName, " EVENT_ACTIVE_DISPLAY:{0}->{1}", preActiveID, (uint)extInfo);
                    }
                    break;

                case SESSION_EVENT.EVENT_WARNING_BAR:
                    NotifyWarningbarChanged((WarningBarState)extInfo);
                    break;

                case SESSION_EVENT.EVENT_SOS_PRIVILEGE_STATE:
                    {
                        // The previous privilege is logged as 1 or 0, where 0 also covers an unset
                        // value, followed by the raw new extInfo.
                        CLogger.LOG_INFO(ModuleName, "{0}[SOS][Privilege] {1} -> {2}", _sessionDataModel.DumpLogPrefix, _sessionDataModel.BaseSetting.IsSOSPrivileged == true ? 1 : 0, extInfo);

                        // Any positive extInfo counts as privileged. Zero or a negative value does
                        // not.
                        bool isPrivileged = extInfo > 0;

                        // Enabling/Disabling control only affected by privileged changed
                        _sessionDataModel.BaseSetting.IsSOSPrivileged = isPrivileged;

                        DetermineShowRebootSwitchUI();
                    }
                    break;

                case SESSION_EVENT.EVENT_SOS_AUTO_LOGIN_STATE:
                    // SosAutoLoginState is logged as 0 when it has no value. It is then
                    // overwritten with extInfo unchanged.
                    CLogger.LOG_INFO(ModuleName, "{0}[SOS][AutoLogin] {1} -> {2}", _sessionDataModel.DumpLogPrefix, _sessionDataModel.BaseSetting.SosAutoLoginState ?? 0, extInfo);

                    _sessionDataModel.BaseSetting.SosAutoLoginState = extInfo;
                    break;

                case SESSION_EVENT.EVENT_REMOTE_CONTROL:
                    // extInfo==0: disable; extInfo==1: enable
                    SwitchRemoteControl(extInfo == 1);
                    break;

                case SESSION_EVENT.EVENT_START_VIDEOPERFORMANCE_LOG:
                    // A logger that already exists is told to write more before the log is started
                    // again. StartVideoPerformanceLog runs as the callback of the
                    // TSN_START_PERFORMANCE_LOG timer, not directly here.
                    if (_videoPerformanceLogger != null)
                        _videoPerformanceLogger.RequireWriteMore = true;

                    SetTimer((int)TimerSn.TSN_START_PERFORMANCE_LOG, 0, () =>
                    {
                        StartVideoPerformanceLog();
                    });
                    break;

                case SESSION_EVENT.EVENT_TIME_LIMITED:
                    string msg = "";
                    // A null SessionControl makes the comparison false, so no message is shown.
                    // extInfo 1 picks the initial message and 2 picks the warning message. Any
                    // other value leaves msg empty, and nothing is shown.
                    if (_sessionDataModel.BaseSetting.SessionControl?.MaxDuration > 0)
                    {
                        switch (extInfo)
                        {
                            case 1://Initial
                                msg = _sessionDataModel.BaseSetting.SessionControl.InitialMessage ?? "";
                                break;
                            case 2://Warning
                                msg = _sessionDataModel.BaseSetting.SessionControl.WarningMessage ?? "";
                                break;
                        }
                    }
                    if (!string.IsNullOrEmpty(msg))
                    {
                        Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                        {
                            // The limit message is shown on the warning bar of each remote tab's window.
                            (tabVM.ParentWindow as INonBlockingViewNotification)?.ShowWarningBar(msg);
                        });
                    }
                    break;

                case SESSION_EVENT.EVENT_FILE_TRANSFER_CONTROL:
                    // extInfo is reinterpreted as an unsigned mask. The model is written and the
                    // change logged in hex only when the mask differs from the stored one.
                    uint directionFlag = (uint)extInfo;
                    if (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregateFileTransferDirectional != directionFlag)
                    {
                        CLogger.LOG_INFO(ModuleName, "{0} directionF change from {1:X2} to {2:X2}",
                            _sessionDataModel.DumpLogPrefix,
                            _sessionDataModel.BaseSetting.ClientFlagsObj.AggregateFileTransferDirectional, directionFlag);
                        _sessionDataModel.BaseSetting.ClientFlagsObj.AggregateFileTransferDirectional = directionFlag;
                    }
                    break;

                case SESSION_EVENT.EVENT_FILE_MANAGER_SUPPORT:
                    // Only exactly 1 marks file manager support. Any other value clears it.
                    _sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileManager = extInfo == 1;
                    break;

                case SESSION_EVENT.EVENT_SOS_AR_UPDATE_LIST:
                    {
                        // The code first tries to select an existing item whose ID is extInfo. A
                        // new item is built from the id, type and index in extJson, and added to
                        // every remote tab, only when no tab holds that ID and extJson is present.
                        if (SelectSosArObject(extInfo) == false && extJson != null)
                        {
                            JsonNode node = JsonNode.Parse(extJson);
                            if (node == null)
                                break;

                            int id = node["id"].GetValue<int>();
                            int type = node["type"].GetValue<int>();
                            int index = node["index"].GetValue<int>();

                            var item = new ArObjectItem(id, type, index);

                            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                            {
                                tabVM.AddArObjectItem(item);
                            });
                        }
                    }
                    break;

                case SESSION_EVENT.EVENT_SOS_AR_CLEAR_LIST:
                    // A non-zero extInfo removes that one ID from each tab. Zero empties every
                    // tab's list on the dispatcher. The break after this if/else ends the case for
                    // both branches.
                    if (extInfo != 0)
                        SosArObjectClearByID(extInfo);
                    else
                        Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                        {
                            Application.Current.Dispatcher.Invoke(() =>
                            {
                                tabVM.ArObjects.Clear();
                            });
                        });
                        break;
                case SESSION_EVENT.EVENT_SOS_AR_UPDATE_TOOLBAR:
                {
                        // Bit 0 becomes param and the bits from 3 upward become the ArEvent; bits
                        // 1 and 2 are ignored. Example: extInfo 0x11 (17) gives param 1 and
                        // arEvent 2.
                        uint param = (uint)(extInfo & 0x01);
                        solmetix.Iris.SOSAR.ArEvent arEvent = (solmetix.Iris.SOSAR.ArEvent)(extInfo >> 3);
                        Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                        {
                            tabVM.SosArToolbarIconUpdate(param, arEvent);
                });
                }
                break;
                case SESSION_EVENT.EVENT_SOS_AR_INPUT_TEXT:
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                    {
                        // Every remote tab receives extInfo unchanged.
                        tabVM.SosArINputTextinMSGUpdate(extInfo);
                    });
                break;

            case SESSION_EVENT.EVENT_CLEAN_CLIPBOARD:
                    // Clearing is refused in view-only mode, or without both the remote-control
                    // and clipboard-upstream permissions, or when clipboard sync or downstream
                    // sync is off in the preferences. Each refusal is logged and stops the case.
                    if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Not support CP2 request(view only)",
                            _sessionDataModel.DumpLogPrefix);
                        break;
                    }

                    if ((!_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(Iris.USR_PERM.PERM_REMOTE_CONTROL)) ||
                        (!_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(Iris.USR_PERM.PERM_CLIPBOARD_UPSTREAM)))
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] Not support copy/paste r2l request",
                            _sessionDataModel.DumpLogPrefix);
                        break;
                    }

                    if (!_sessionDataModel.Preference.EnableClibpardSync || !_sessionDataModel.Preference.ClipboardSyncDownstream)
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] clipboard r2l disabled",
                            _sessionDataModel.DumpLogPrefix);
                        break;
                    }

                    // The clipboard is opened with the main page window as owner. EmptyClipboard
                    // works only on an open clipboard, and CloseClipboard releases it for other
                    // programs.
                    if (!Utilities.Win32.OpenClipboard(new IntPtr(_v3MainPageHwnd)))
                    {
                        CLogger.LOG_ERR(ModuleName, $"Open clipboard failed! {Marshal.GetLastWin32Error()}");
                        break;
                    }

                    // A failed empty is only logged. The clipboard is still closed and
                    // SyncCleanClipboard still runs, whereas a failed open skips both.
                    if (!Utilities.Win32.EmptyClipboard())
                    {
                        CLogger.LOG_ERR(ModuleName, "Failed to empty clipboard");
                    }
                    Utilities.Win32.CloseClipboard();

                    SyncCleanClipboard();
                    break;
                // SRS session changes and joystick changes are accepted but cause no action here.
                case SESSION_EVENT.EVENT_SRS_SESSION_CHANGE:
                    break;
                case SESSION_EVENT.EVENT_JOYSTICK_CHANGE:
                    break;
            }
        }

        /// <summary>
        /// A fresh TaskCompletionSource is stored in the shared field before the box is shown, so
        /// the code that completes it resolves this call. The string and view model it carries are
        /// discarded here.
        /// </summary>
        private async Task ShowTextInputBoxAsync(TabInfo info, string message, string caption, ModalMsgBoxType msgBoxType = ModalMsgBoxType.TextInput)
        {
            _genericMsgBoxCompletionSource = new TaskCompletionSource<(string, ModalMsgBoxViewModel)>();
            ShowModalMessageBox(caption, message, msgBoxType, null, info.ViewModel);
            await _genericMsgBoxCompletionSource.Task;
        }

        /// <summary>
        /// Every item in every remote tab is checked without stopping early. If the same ID appears
        /// more than once in a tab, the last match stays selected. Selection changes run on the
        /// dispatcher, and the lambda's return value is discarded.
        /// </summary>
        private bool SelectSosArObject(int id)
        {
            bool found = false;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                foreach (var item in tabVM.ArObjects)
                {
                    if (item.ID == id)
                    {
                        found = true;
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            tabVM.ArObjectSelectedIndex = tabVM.ArObjects.IndexOf(item);
                            return true;
                        });
                    }
                }
            });
            return found;
        }

        /// <summary>
        /// In each tab, the last item with a matching ID is found and removed on the dispatcher.
        /// Only one item per tab is removed even if the ID repeats.
        /// </summary>
        private void SosArObjectClearByID(int id)
        {
            Tabs.IterateTabAndDo<TabRemote>((vm) =>
            {
                ArObjectItem itemToDelete = null;

                foreach (var item in vm.ArObjects)
                {
                    if (item.ID == id)
                        itemToDelete = item;
                }

                if (itemToDelete != null)
                {
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        vm.ArObjects.Remove(itemToDelete);
                    });
                }
            });
        }

        /// <summary>
        /// Session requests are accepted and ignored.
        /// </summary>
        public void OnSessionRequest(SESSION_REQUEST req, int param)
        {
        }

        // For notify status update - RS connection established,
        // agent login, or any other info. to display on connecting window.
        public void OnUpdateProcessingMessage(SESSION_PROC_MSG_TYPE msgType)
        {
            CLogger.LOG_INFO(ModuleName, $" update processing msg:{msgType}");

            // Each known type shows a notification with its resource text, the argument 0 and a
            // loading icon. RECONNECTING uses the self-mask variant without a mask icon. Any type
            // with no case shows nothing new.
            switch (msgType)
            {
                case SESSION_PROC_MSG_TYPE.CONNECTING:
                    ShowNotificationView(Resources.IDS_CONNECTING, 0, AnimationViewIconType.Loading);
                    break;

                case SESSION_PROC_MSG_TYPE.RECONNECTING:
                    ShowNotificationViewWithSelfMask(Resources.IDS_RECONNECTING_S, 0, AnimationViewIconType.LoadingWithoutMask);
                    break;

                case SESSION_PROC_MSG_TYPE.WAIT_PERMISSION:
                    ShowNotificationView($"{Resources.IDS_CONNECTING}\n\n{Resources.IDS_CONNECTING_REQ_PERMISSION}", 0, AnimationViewIconType.Loading);
                    break;

                case SESSION_PROC_MSG_TYPE.SESSION_LOGIN:
                    ShowNotificationView(Resources.IDS_CHANGING_SESSION, 0, AnimationViewIconType.Loading);
                    break;

                case SESSION_PROC_MSG_TYPE.SESSION_AS_ADMIN:
                    ShowNotificationView(Resources.IDS_CHANGING_SESSION_AS_ADMIN, 0, AnimationViewIconType.Loading);
                    break;

                case SESSION_PROC_MSG_TYPE.SYSTEM_REBOOTING:
                    ShowNotificationView($"{Resources.IDS_RECONNECTING_S}\n\n{Resources.IDS_MSG_REBOOTING}", 0, AnimationViewIconType.Loading);
                    break;

                case SESSION_PROC_MSG_TYPE.SESSION_SWITCH_USER:
                    ShowNotificationView(Resources.IDS_CHANGING_SESSION_WAIT_ACTION, 0, AnimationViewIconType.Loading);
                    break;
            }
        }

        public bool OnRequestSPIDPassword(ref string password)
        {
            // The password argument is left as it was passed in. The result is true only when the
            // box returns OK.
            return MessageBoxResult.OK == MessageBox.Show("SPID");
        }

        public bool OnRequestSecurityCode(ref string passCode, ref bool save, bool showError)
        {
            // showError picks "ShowError" or an empty text, and "SCode" is the caption. passCode
            // and save are left as they were passed in.
            return MessageBoxResult.OK==MessageBox.Show(showError?"ShowError":"", "SCode");
        }

        public bool OnRequestPersonalCode(ref string passCode, bool showError)
        {
            // Works like the security-code prompt but uses the caption "PCode". passCode is left
            // as it was passed in.
            return MessageBoxResult.OK==MessageBox.Show(showError?"ShowError":"", "PCode");
        }

        public async Task<(bool result, string passCode, bool save)> OnRequestSecurityCodeAsync(DEV_TYPE os, string srsName, int error)
        {
            bool result = false;
            bool SaveCredential = false;
            string SCode = "";
            var tcs = new TaskCompletionSource<bool>();
      
            // The closure writes the three captured locals before completing tcs. Reading them
            // after the await therefore returns the dialog's answer instead of the defaults.
            Tabs.ExecuteAfterFirstTabReady(async (tabVM) =>
            {
                (result, SCode, SaveCredential) = await RequestSecurityCodeAsync(os, srsName, error);
                tcs.TrySetResult(true);
            }, 500);

            await tcs.Task;
            return (result, SCode, SaveCredential);
        }

        public async Task<(bool result, string passcode)> OnRequestPersonalCodeAsync(DEV_TYPE os, string srsName, int error)
        {
            bool result = false;
            string PCode = "";

            // If the popup slot is not ready within TIMESPAN_WAIT_FOR_POPUP_READY, the prompt is
            // skipped, an error is logged and (false, "") is returned.
            if (Tabs.WaitForReadyToPopup(TIMESPAN_WAIT_FOR_POPUP_READY))
            {
                (result, PCode) = await RequestPersonalCodeAsync(os, srsName, error);
                // Popups are marked ready again only after the personal-code prompt has returned.
                Tabs.SetReadyToPopup();
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, " PSC failed due to popup not ready");
            }

            return (result, PCode);
        }

        public async Task<(bool result, OSCredential newOsc)> OnRequestOSCredentialAsync(OSCredential credential)
        {
            bool isCancel = false;
            OSCredential newCredential = credential;
            var tcs = new TaskCompletionSource<bool>();
            
            // The first element of the returned tuple is isCancel. When the user cancels, that
            // tab's UI is also closed through RequestUIClose before tcs is completed.
            Tabs.ExecuteAfterFirstTabReady(async (tabVM) =>
            {
                (isCancel, newCredential) = await RequestOSCredentialAsync(credential);
                if (isCancel)
                {
                    RequestUIClose(tabVM.UIKey);
                }
                tcs.TrySetResult(true);
            }, 500);
            
            await tcs.Task;
            return (isCancel, newCredential);
        }
        ///////////////////////////////////////
        // RemoteTask -> media (V,A)
        // IVideoSource, IAudioSource(optional)

        public void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideoType)
        {
            // The first-frame log is written for the first frame whose display ID differs from the
            // last one recorded. That frame may arrive before the running check, and _firstFrame
            // is then cleared. Frames with the same ID leave _firstFrame set.
            if (_firstFrame)
            {
                if (displayID != _displayIdOfPreviousFrame)
                {
                    _firstFrame = false;
                    CLogger.LOG_INFO(ModuleName,
                        "1st frame arrived - len:{0} timestamp:{1} displayID:{2} multiType:{3}", len, timestamp,
                        displayID, multiVideoType);
                }
            }

            if (!IsRunning)
                return;

            // The display ID is recorded only for frames that pass the running check and are
            // dispatched.
            _displayIdOfPreviousFrame = displayID;
            // Decoded video data + timestamp updated to SessionDataModel
            DispatchVideoData(data, len, timestamp, displayID, multiVideoType);

            // For video performance
            CurrentVideoTimeStamp = timestamp;
        }

        // Audio related

        public void OnReceiveAudio(byte[] data, int len, int timestamp)
        {
            // _audioPlayer is read under _audioLock. Samples that arrive while it is null are
            // dropped.
            lock (_audioLock)
            {
                if (_audioPlayer != null)
                {
                    _audioPlayer.CacheAudioData(data, len, timestamp);
                }
            }
        }

        // Called first time when received audio data from server
        public void OnReceiveAudioSample(AudioFormat format)
        {
            CLogger.LOG_INFO(ModuleName,
                $"OnReceiveAudioSample - sample:{format.sample} bitspersample:{format.bitspersample} framesize:{format.framesize}");
            // Each call passes the received format, with null as the second argument, to
            // InitAudioPlayer.
            InitAudioPlayer(format, null);
        }
    }
}
