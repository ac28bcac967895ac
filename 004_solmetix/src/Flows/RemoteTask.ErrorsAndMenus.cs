/*
 * Holds the part of the remote-session task that turns session events and failures into dialogs,
 * masks and tab menus, and that drives remote USB, render-area resolution sync and clipboard
 * typing. Session callbacks either start the session or show a warning. ShowRelatedError maps an
 * error code and message to a modal box whose buttons close the tab. EnableDeviceRedirection
 * checks a fixed ladder of conditions before it queries USB devices. ReportRenderAreaSize re-arms
 * its own timer each time it runs, so once called it keeps polling the tab's render size and
 * pushes resolution changes through SendDynamicResolutionChange.
 */
using solmetix.Common;
using common;
using common.IPC;
using AlbeNix;
using System;
using System.Collections.Generic;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Text;
using System.Windows.Documents;
using System.Windows.Forms;
using System.Windows.Media;
using solmetix.Cloud;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.RemoteUsb;
using solmetix.Sessions;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.SessionPreference;
using static solmetix.ViewModel.SessionPreference.AudioQuality;
using Size = System.Drawing.Size;
using ClipboardHelper = common.ClipboardHelper;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord,
        IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// The checks run in a fixed order and only the first failing one shows its message: team
        /// subscription (trial prompt or wrong-subscription box), client support flag, admin
        /// disable, local USB service, RDP session. Only when all pass is the device list queried.
        /// A null tab returns before any check.
        /// </summary>
        private void EnableDeviceRedirection(TabRemote? tabVM, bool showUI)
        {
            if (tabVM == null)
                return;

            if (!_sessionDataModel.TeamFeaturesInfo.IsSupportRemoteUsb())
            {
                // A team without remote USB gets a trial prompt when the feature can still be
                // tried; otherwise it gets a plain subscription message.
                if (_sessionDataModel.IsFeatureTriable(SessionDataModel.TrialFeatureType.RemoteUsb))
                {
                    ShowTrialMsg(Properties.Resources.IDS_USB_REDIRECTOR_TTL);
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, "show un support due to team unsupport");
                    string subcriptionMessage = string.Format(Properties.Resources.IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT, Properties.Resources.IDS_USB_REDIRECTOR_TTL);
                    ShowModalMessageBox(Properties.Resources.IDS_USB_REDIRECTOR_TTL, subcriptionMessage, ModalMsgBoxType.Common, null, null);
                }
            }
            else if (!_sessionDataModel.BaseSetting.ClientFlagsObj.SupportRemoteUSB)
            {
                CLogger.LOG_INFO(ModuleName, "show unsupport due to srs feat unsupport");
                ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_USB_REDIRECTOR_TTL,
                            Properties.Resources.IDS_COMMON_FEATURE_UNAVAILABLE, Properties.Resources.IDS_COMMON_LEARN_MORE,
                            Consts.URL_SETUP_REMOTE_USB, link2Target: "", "", "", "", ModalMsgBoxType.UpdateNow,
                    new KeyValuePair<string, Action<object?>>[]
                    {
                            new KeyValuePair<string, Action<object?>>("OK", new Action<object?>((o) =>
                            {
                                // The OK handler runs the upgrade request on a pool thread and
                                // then closes the tab after a short pause, so the dialog callback
                                // does not block on the await.
                                _= Task.Run(async () =>
                                {
                                    await SendForceUpgradeSrs();
                                    await Task.Delay(100);
                                    if (tabVM != null)
                                    {
                                        RequestUIClose(tabVM.UIKey);
                                    }
                                }
                                );
                            }))
                    }
                    , null);
            }
            else if (_sessionDataModel.BaseSetting.ClientFlagsObj.DeviceRedirectionStatus == Iris.IRISCommand.DEVICE_REDIRECTION.DISABLED_BY_ADMIN)
            {
                CLogger.LOG_INFO(ModuleName, "show un support due to DEVICE_REDIRECTION.DISABLED_BY_ADMIN");
                string disabledMessage = string.Format(Properties.Resources.IDS_MSG_FEATURE_DISABLED_BY_ADMIN_FMT, Properties.Resources.IDS_USB_REDIRECTOR_TTL);
                ShowModalMessageBox(Properties.Resources.IDS_USB_REDIRECTOR_TTL, disabledMessage, ModalMsgBoxType.Common, null, null);
            }
            else if (!RemoteUsbAutoRedirectHelper.IsUsbServiceRunning())
            {
                CLogger.LOG_INFO(ModuleName, "show un support due to usb service not running");
                ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_USB_REDIRECTOR_TTL, Properties.Resources.IDS_MSG_USB_STUB_REQUIRE_DESC_SERVICE, Properties.Resources.IDS_COMMON_LEARN_MORE,
                    Consts.URL_SETUP_REMOTE_USB, link2Target: "", "", "", "", ModalMsgBoxType.Common, null, null);
            }
            else if (_sessionDataModel.BaseSetting.InRdpSession)
            {
                ShowModalMessageBox(Properties.Resources.IDS_USB_REDIRECTOR_TTL, Properties.Resources.IDS_MSG_USB_NOT_SUPPORT_IN_RDP, ModalMsgBoxType.Common, null, null);
            }
            else
            {
                // The device list is queried even when showUI is false; the flag only controls the
                // timer and the panel state below.
                QueryRemoteUsbList();

                if (showUI)
                {
                    // Arms a timer that calls RemoteUsbInitTimeout after
                    // TIMESPAN_INIT_REMOTEUSB_TIMEOUT under the TopBarRemoteUsbInitTimeout slot.
                    SetTimer(SessionTimerType.TopBarRemoteUsbInitTimeout, TIMESPAN_INIT_REMOTEUSB_TIMEOUT, RemoteUsbInitTimeout);

                    // Initial panel state: USB panel and empty-remote placeholder shown, not-ready
                    // notice hidden, loading indicator on.
                    tabVM.ShowRemoteUsbUI = Visibility.Visible;
                    tabVM.ShowRemoteUsbRemoteEmpty = Visibility.Visible;
                    tabVM.ShowRemoteUsbNotReady = Visibility.Collapsed;
                    SetRemoteUsbLoading(Visibility.Visible, null);
                }
            }
        }

        private void RemoveVideoOtherThan(string uiKeyException)
        {
            var videoTabs = Tabs.GetTabCollection<IVideoPlay>();

            foreach (var tab in videoTabs)
            {
            }
        }
        /// <summary>
        /// The base handler runs first. A missing or empty SRS UUID means the session has no
        /// target, so no session is started and the user is warned instead.
        /// </summary>
        protected override void OnSessionConnectInfoReceived()
        {
            base.OnSessionConnectInfoReceived();

            if (string.IsNullOrEmpty(_sessionDataModel.BaseSetting.SrsUUID))
            {
                // The warning waits for the first tab to be ready, because the dialog and mask
                // need a tab to attach to.
                Tabs.ExecuteAfterFirstTabReady((tabBase) =>
                {
                    HideLoadingViewAndSelfMask();
                    CLogger.LOG_ERR(ModuleName, " unknown srs");
                    ShowModalMessageBox(Properties.Resources.IDS_COMMON_WARNING, " Unknown target", ModalMsgBoxType.Common, new KeyValuePair<string, Action<object?>>[]
                    {
                        new KeyValuePair<string, Action<object?>>("OK", new Action<object?>((o) =>
                        {
                            // Acknowledging the warning closes every remote tab, not just one.
                            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                            {
                                RequestUIClose(tabVM.UIKey);
                            });
                        }))
                    }, null);
                }, 500);
            }
            else
            {
                StartSession();
            }
        }

        protected override void OnSessionClipboardDataReceived(SessionClipboardData scd)
        {
            ClipboardSync(scd);
        }

        /// <summary>
        /// The base handler runs before the token is copied into the connect info and handed to the
        /// session controller.
        /// </summary>
        protected override void OnSessionAccessTokenReceived(string token)
        {
            base.OnSessionAccessTokenReceived(token);

            UpdateAccessToken(token);
        }

        /// <summary>
        /// Maps an audio option to a caption. HIGH gives the no-subscription title. ULTRAHIGH_256K
        /// gives the policy title, " - " and the ULTRAHIGH2 label, while ULTRAHIGH_384K pairs the
        /// same title with ULTRAHIGH1. Any other option gives the policy title alone.
        /// </summary>
        private string GetAudioQualityMessageCaptionString(AudioQualityOption option)
        {
            string optionstring = string.Empty;

            switch (option)
            {
                case AudioQualityOption.HIGH:
                    optionstring = Properties.Resources.IDS_MSG_AUDIO_QUALITY_NO_SUBSCRIBE_TTL;
                    break;

                case AudioQualityOption.ULTRAHIGH_256K:
                    optionstring = $"{Properties.Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL} - {Properties.Resources.IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH2}";
                    break;

                case AudioQualityOption.ULTRAHIGH_384K:
                    optionstring = $"{Properties.Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL} - {Properties.Resources.IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH1}";
                    break;

                default:
                    optionstring = Properties.Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL;
                    break;
            }

            return optionstring;
        }

        /// <summary>
        /// A non-empty message picks a dialog by casting extCode to ERROR_RESULT. An empty or null
        /// message shows a generic box that carries the numeric code. Most OK buttons close through
        /// GetPermission with "closetab". The SOS AR case and the no-message branch call
        /// RequestUIClose directly. A null tab leaves uiKey empty.
        /// </summary>
        private void ShowRelatedError(ITabBase? tabVM, int extCode, string? errMessage)
        {
            string uiKey = string.Empty;
            if (tabVM != null)
            {
                uiKey = tabVM.UIKey;
            }            

            if (!string.IsNullOrEmpty(errMessage))
            {
                switch ((ERROR_RESULT)extCode)
                {
                    // The three connection failures share one dialog that offers the diagnostic
                    // tool.
                    case ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT:
                    case ERROR_RESULT.ERROR_SOCKET_CONNECT_FAIL:
                    case ERROR_RESULT.ERROR_PROBE_NON_ACITVE_SRS:

                        // Appends a {0} slot on a new line, then passes the text to the hyperlink
                        // dialog with the diagnostic-tool link text and a diag-session address
                        // built from Consts.URI_V3 and the SRS UUID.
                        errMessage += "\n{0}";
                        ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_CANNOT_CONNECT_HEADER, errMessage,
                            Properties.Resources.IDS_DIAGNOSTIC_RUN_TOOL, string.Format("{0}?sessiontype=diag&uuid={1}", Consts.URI_V3, _sessionDataModel.BaseSetting.SrsUUID)
                            , link2Target: "", "", "", "", ModalMsgBoxType.Common,
                            new KeyValuePair<string, Action<object?>>[]
                            {
                                new("OK",new Action<object?>(o=>
                                {
                                    GetPermission(tabVM, "closetab");
                                }))
                            }, null);
                        break;

                    case ERROR_RESULT.ERROR_BEAPI_INSUFFICIENT_CONCURRENT_LICENSE:
                        // When the service result or its client list is missing, or no client is
                        // found, only an error is logged and no dialog appears, so the tab stays
                        // open.
                        if (_sessionCtrl?.ResultServiceGet?.Data?.ClientsWithSessions != null)
                        {
                            // The client with the longest session is the one the
                            // "DisconnectOtherSessions" button forces off.
                            if (_sessionCtrl.ResultServiceGet.Data.ClientsWithSessions.GetClientWithLongestSessionPeriod(out var firstClient))
                            {
                                ShowModalMessageBox(Properties.Resources.IDS_CANNOT_CONNECT_HEADER, errMessage, ModalMsgBoxType.DisconnectOK,
                                                new KeyValuePair<string, Action<object?>>[]{
                                        new("DisconnectOtherSessions",new Action<object?>(async o =>
                                        {
                                            // The force-disconnect is awaited before the tab is
                                            // closed; with no SessionControl the tab still closes.
                                            if (SessionControl != null)
                                            {
                                                await SessionControl.SendForceDisconnectSrc(firstClient?.SrcDevUUID);
                                            }
                                            GetPermission(tabVM, "closetab");
                                        })),
                                        new("OK",new Action<object?>(o=>
                                        {
                                            GetPermission(tabVM, "closetab");
                                        }))}, null);
                            }
                            else
                            {
                                CLogger.LOG_ERR(ModuleName, " API error({0}) while no clients found. Please check result format", extCode);
                            }
                        }
                        else
                        {
                            CLogger.LOG_ERR(ModuleName, " API error({0}) but no result found", extCode);
                        }
                        break;
                    // This case uses the same resource as both the title and the link text, and
                    // gives an empty link target.
                    case ERROR_RESULT.ERROR_BEAPI_SOS_AR_NOT_GRANTED:
                        ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_SOS_AR_BETA_INVITATION_TITLE, errMessage,
                            Properties.Resources.IDS_SOS_AR_BETA_INVITATION_TITLE, "", link2Target: "", "", "", "", ModalMsgBoxType.Common,
                            new KeyValuePair<string, Action<object?>>[]
                            {
                            new("OK",new Action<object?>(o =>
                            {
                                RequestUIClose(tabVM?.UIKey);
                            })),
                            }, null);

                        break;

                    default:
                        ShowModalMessageBox(Properties.Resources.IDS_CANNOT_CONNECT_HEADER, errMessage, ModalMsgBoxType.Common,
                                        new KeyValuePair<string, Action<object?>>[]{
                                        new("OK",new Action<object?>(o=>
                                        {
                                            GetPermission(tabVM, "closetab");
                                        }))}, null);
                        break;
                }
            }
            else
            {
                // No dialog is shown for this code; the tab just closes and the method returns.
                if (extCode == -401)//Duplicate connection
                {
                    RequestUIClose(uiKey);
                    return;
                }

                // For extCode 503 the text reads the header, then "(503)", then a new line holding
                // the {0} slot for the diagnostic link.
                ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_CANNOT_CONNECT_HEADER, Properties.Resources.IDS_CANNOT_CONNECT_HEADER + $"({extCode})" + "\n{0}",
                    Properties.Resources.IDS_DIAGNOSTIC_RUN_TOOL, string.Format("{0}?sessiontype=diag&uuid={1}", Consts.URI_V3, _sessionDataModel.BaseSetting.SrsUUID)
                    , link2Target: "", "", "", "", ModalMsgBoxType.Common,
                    new KeyValuePair<string, Action<object?>>[]
                    {
                        new("OK",new Action<object?>(o=>
                        {
                            RequestUIClose(uiKey);
                        }))
                    }, null);
            }
        }

        /// <summary>
        /// Plain holder for four unsigned timing values; it carries no logic.
        /// </summary>
        private class VideoTimeInfo
        {
            public uint Video_MS { get; set; }
            public uint Video_Rcv_MS { get; set; }
            public uint Video_Proc_MS { get; set; }
            public uint Video_Timestamp { get; set; }
        }

        /// <summary>
        /// Each remote tab leaves off-session mode and raises its mask before the notification is
        /// shown.
        /// </summary>
        private void ShowNotificationViewWithSelfMask(string msg, int displayDuration, AnimationViewIconType iconType)
        {
            Tabs.IterateTabAndDo<TabRemote>(tabVM =>
            {
                tabVM?.SwitchUIMode4OffSession(false);
                tabVM?.OnShowMask?.Invoke(true);
            });

            ShowNotificationView(msg, displayDuration, iconType);
        }

        /// <summary>
        /// Reverses ShowNotificationViewWithSelfMask in the opposite order: mask off, off-session
        /// mode on, then the loading view is hidden.
        /// </summary>
        private void HideLoadingViewAndSelfMask()
        {
            Tabs.IterateTabAndDo<TabRemote>(tabVM =>
            {
                tabVM?.OnShowMask?.Invoke(false);
                tabVM?.SwitchUIMode4OffSession(true);
            });

            HideLoadingView();
        }
        /// <summary>
        /// Returns false with no session controller. Otherwise it sends the force-upgrade admin
        /// action, ignores that send's result, and returns what UpgradeSRS reports.
        /// </summary>
        private async Task<bool> SendForceUpgradeSrs()
        {
            if (_sessionCtrl == null)
                return false;

            var cmd = new CommandMsg()
            {
                pluginID = 0,
                msgType = (ushort)Iris.IRISCommand.MSG_TYPE.MSG_TYPE_ADMIN_ACTION,
                wparam = (uint)IRISCommand.CTRL_ID.ADMIN_ACTION_FORCE_UPGRADE_SRS,
                lparam = 0,
            };
            _sessionCtrl.SendCommandMessage(cmd);

            return await _sessionCtrl.UpgradeSRS();
        }

        /// <summary>
        /// Builds a one-entry menu whose only item is the disconnect action "ToolbarDisConn" and
        /// sets it on the given tab.
        /// </summary>
        private void AddCommonTabMenu(string uiKey)
        {
            var items = new JsonArray()
            {
                new JsonObject {
                    ["description"] =Properties.Resources.IDS_TOOLBAR_DISCONNECT,
                    ["action"] ="ToolbarDisConn"
                }
            };

            RequestToSetTabMenuItem(uiKey, items);
        }
        /// <summary>
        /// Kills the sync timer first, then re-arms it for 1000 ms at the end of the pool task.
        /// This makes the method a self-repeating poll with a single pending timer. The re-arm
        /// happens even when the size is empty or unchanged.
        /// </summary>
        private void ReportRenderAreaSize()
        {
            KillTimer(SessionTimerType.RdpAdaptiveRenderAreaSyncInterval);

            Task.Run(async () =>
            {
                // The short delay lets the tab's layout settle before its render size is read.
                await Task.Delay(10);
                var size = GetRenderAreaSize();

                // An empty size means no remote tab or no size callback, so nothing is sent this
                // round.
                if (!size.IsEmpty)
                {
                    // A width above RDP_MAX_DIMENSION clamps to RDP_MAX_DIMENSION. If the stored
                    // width is already that value and the height matches, no change is sent.
                    if (Math.Max(Math.Min(size.Width, RDP_MAX_DIMENSION), RDP_MIN_DIMENSION_WIDTH) != _sizeRDPAdaptiveRenderArea.Width ||
                        Math.Max(Math.Min(size.Height, RDP_MAX_DIMENSION), RDP_MIN_DIMENSION_HEIGHT) != _sizeRDPAdaptiveRenderArea.Height)
                    {
                        // The change test compares clamped values, and the clamped value is what
                        // gets stored for the next comparison.
                        if (size.Width > RDP_MAX_DIMENSION)
                            size.Width = RDP_MAX_DIMENSION;

                        if (size.Height > RDP_MAX_DIMENSION)
                            size.Height = RDP_MAX_DIMENSION;

                        if (size.Width < RDP_MIN_DIMENSION_WIDTH)
                            size.Width = RDP_MIN_DIMENSION_WIDTH;

                        if (size.Height < RDP_MIN_DIMENSION_HEIGHT)
                            size.Height = RDP_MIN_DIMENSION_HEIGHT;

                        _sizeRDPAdaptiveRenderArea = size;

                        TabRemote? tabRemote = null;

                        if (Tabs.FindFirst(out TabRemote activeTabRemote))
                        {
                            tabRemote = activeTabRemote;
                        }

                        // Video is paused across the resolution change. The tab's resolution and
                        // video size are updated, and after a 500 ms pause playback resumes for
                        // the same tab key.
                        _mediaManager.PauseVideo(tabRemote?.UIKey);
                        SendDynamicResolutionChange(_sizeRDPAdaptiveRenderArea.Width, _sizeRDPAdaptiveRenderArea.Height);

                        if (tabRemote != null && _mediaManager != null)
                        {
                            tabRemote.Resolution = new Size(_sizeRDPAdaptiveRenderArea.Width, _sizeRDPAdaptiveRenderArea.Height);
                            UpdateVideoSize(tabRemote.UIKey);
                        }
                        await Task.Delay(500);
                        _mediaManager.ResumeVideo(tabRemote?.UIKey);
                    }
                }

                SetTimer(SessionTimerType.RdpAdaptiveRenderAreaSyncInterval, 1000, ReportRenderAreaSize);
            });
        }

        /// <summary>
        /// Returns an all-zero Size when no remote tab exists or it has no size callback.
        /// </summary>
        public Size GetRenderAreaSize(bool pitchQualified = true)
        {
            var sizeResult = new Size();

            var found = Tabs.FindFirst(out TabRemote tabRemote);

            if (found && tabRemote.OnRenderSizeRetrieval != null)
            {
                sizeResult = tabRemote.OnRenderSizeRetrieval();

                if (pitchQualified)
                {
                    // Rounds each dimension down to an even number: 1367 by 769 becomes 1366 by
                    // 768, and already-even sizes stay the same.
                    sizeResult.Width = sizeResult.Width - sizeResult.Width % 2;
                    sizeResult.Height = sizeResult.Height - sizeResult.Height % 2;
                }
            }

            return sizeResult;
        }

        public bool SendDynamicResolutionChange(int w, int h)
        {
            CommandMsg cmd = new()
            {
                pluginID = 0,
                msgType = (ushort)IRISCommand.MSG_TYPE.MSG_TYPE_ADMIN_ACTION,
                wparam = (uint)IRISCommand.CTRL_ID.ADMIN_ACTION_DYNAMIC_RESOLUTION,
                lparam = (uint)((w << 16) & 0xFFFF0000) + (uint)(h & 0x0000FFFF),
            };
            // True only when a controller exists and the send returns ERROR_SUCCESS; a null
            // controller gives false.
            return _sessionCtrl?.SendCommandMessage(cmd) == ERROR_RESULT.ERROR_SUCCESS;
        }

        private void UpdateAccessToken(string token)
        {
            // The token goes into the stored connect info, if any, and to the session controller,
            // if any, so later reconnects and cloud calls use the new value.
            if (_sessionConnectInfo != null)
            {
                _sessionConnectInfo.AuthToken = token;
            }

            _sessionCtrl?.UpdateCloudAccessToken(token);
        }
        /// <summary>
        /// The argument is ignored; this only adapts SwitchViewOnly to an object-taking handler.
        /// </summary>
        private void OnSwitchViewOnly(object o)
        {
            SwitchViewOnly();
        }
        /// <summary>
        /// Types clipboard text into the remote side one character per control message. It is async
        /// void, so callers cannot await it or see its failures.
        /// </summary>
        private async void TypeClipboardText()
        {
            var clipboardText = await ClipboardHelper.ClipboardUtil.TryGetClipboardTextAsync(10, 50);

            if (!string.IsNullOrEmpty(clipboardText))
            {
                // CRLF pairs become a single LF, so each line break is typed as one character.
                clipboardText = clipboardText.Replace("\r\n", "\n");
                // Only the first 80 characters are typed: a 100-character text sends 80 messages,
                // about four seconds at 50 ms each after the 200 ms lead-in.
                clipboardText = clipboardText.Length > 80 ? clipboardText.Substring(0, 80) : clipboardText;
                await Task.Delay(200);
                var msg = new ControlMsg
                {
                    type = (uint)IRISCommand.CONTROL_TYPE.TAPPING_CLIPBOARD
                };

                // One message object is reused: each pass sets STATUS_NONE in wparam and the
                // character code in lparam, then sends it before the 50 ms gap.
                foreach (char c in clipboardText.ToCharArray())
                {
                    msg.wparam = (uint)Iris.IRISCommand.STATUS.STATUS_NONE;
                    msg.lparam = c;
                    SendControlMsg(msg, 0xFFFFFFF0);

                    await Task.Delay(50);
                }
            }
        }
        /// <summary>
        /// Sets the tab's keyboard-input-2 menu from two inputs: whether the client flags support
        /// it and whether the account enables it.
        /// </summary>
        private void UpdateKeyboardInput2Menu(TabRemote tabVM)
        {
            tabVM.SetKeyboardInput2Menu(_sessionDataModel.BaseSetting.ClientFlagsObj.IsSupportKeyboardInput2(), _sessionDataModel.IsKeyboardInput2EnabledByAccount());
        }
        /// <summary>
        /// Performs the same call as UpdateKeyboardInput2Menu, with the same two inputs.
        /// </summary>
        private void RefreshKeyboardInput2Menu(TabRemote tabVM)
        {
            tabVM.SetKeyboardInput2Menu(_sessionDataModel.BaseSetting.ClientFlagsObj.IsSupportKeyboardInput2(), _sessionDataModel.IsKeyboardInput2EnabledByAccount());
        }
        /// <summary>
        /// Always enables the audio quality menu and fills it from the stored preference settings.
        /// </summary>
        private void UpdateAudioQualityMenu(TabRemote tabVM)
        {
            tabVM.SetAudioQualityMenu(true, _sessionDataModel.Preference.AudioQualitySettings);
        }
    }
    
}
