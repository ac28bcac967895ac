/*
 * Carries out dashboard commands aimed at a remote streamer and keeps the notification inbox,
 * banner and pop-up messages filled, alongside timer callbacks, update launching, theme switching,
 * token timers and backend error handling. Streamer commands arrive as one string cut on
 * Consts.SPLITTER, with the streamer uuid at a fixed field. Restart, disconnect and wake ask for
 * confirmation first, and only the OK callback calls the cloud. Rename, note and upgrade call the
 * cloud at once. The USB service check is driven by two timers that share _isUsbStubTimeoutArmed
 * and _isDeviceRedirectionDrvInstalled, so arming, success and timeout must keep both in step.
 */
using solmetix.Components;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Media;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using solmetix.Cloud;
using solmetix.Common.ToolSession;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Notifications;
using solmetix.Properties;
using solmetix.RemoteUsb;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.TabOptionConfig;

namespace solmetix.Flows
{
    public partial class DashboardTask
    {
        /// <summary>
        /// Expects the fields command, mode and uuid. With fewer than three fields, or an empty
        /// uuid, no prompt is shown and BE_SERVER_RSP_FAILED is returned.
        /// </summary>
        public async Task<int> HandleRestartStreamer(string cmd, TabBase tabVM)
        {
            int resultCode = (int)ServerResponseCode.BE_SUCCESS;
            // StringSplitOptions.None keeps empty fields, so each value stays at a fixed index
            // even when a field is blank; a doubled splitter gives an empty field and does not
            // shift the uuid.
            var cmdSplit = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            int mode = 1;
            string srsUuid = string.Empty;
            if (cmdSplit.Length >= 3)
            {
                // A mode field that is not an integer leaves the default of 1 in place, while the
                // uuid is still read from field 2.
                if (int.TryParse(cmdSplit[1], out int argValue))
                {
                    mode = argValue;
                }

                srsUuid = cmdSplit[2];
            }

            if (!string.IsNullOrEmpty(srsUuid))
            {
                // The streamer info is looked up only so its Name can be put into the prompt text.
                var srsInfo = ClientDataObj.GetStreamerInfo(srsUuid);
                string message = string.Empty;
                string title = string.Empty;
                // The mode picks the title and text. A mode that matches none of the three action
                // ids leaves both empty, yet the box is still shown and OK still sends that mode
                // to the cloud.
                switch (mode)
                {
                    case (int)TabComputerList.SRC_ACTION_ID.ACTION_ID_SRS_RESTART:
                        title = Properties.Resources.IDS_MSGBOX_RESTART_SRS_TTL;
                        message = string.Format(Properties.Resources.IDS_MSGBOX_RESTART_SRS_DESC, srsInfo.Name);
                        message += $"\n\n{Properties.Resources.IDS_MSGBOX_RESTART_SRS_DESC2}";
                        break;
                    case (int)TabComputerList.SRC_ACTION_ID.ACTION_ID_WAKE_NORMAL_REBOOT:
                        title = Properties.Resources.IDS_MSGBOX_NORMAL_REBOOT_TTL;
                        message = string.Format(Properties.Resources.IDS_MSGBOX_NORMAL_REBOOT_DESC, srsInfo.Name);
                        message += $"\n\n{Properties.Resources.IDS_MSGBOX_NORMAL_REBOOT_DESC2}";
                        break;
                    case (int)TabComputerList.SRC_ACTION_ID.ACTION_ID_WAKE_SAFEMODE_REBOOT:
                        title = Properties.Resources.IDS_MSGBOX_SAFEMODE_REBOOT_TTL;
                        message = string.Format(Properties.Resources.IDS_MSGBOX_SAFEMODE_REBOOT_DESC, srsInfo.Name);
                        message += $"\n\n{Properties.Resources.IDS_MSGBOX_SAFEMODE_REBOOT_DESC2}";
                        break;
                }

                // Only an "OK" entry is given, so the cloud request goes out only from that
                // button. The callback is an async lambda used as Action<object>, so it runs as
                // async void and writes its outcome into the captured resultCode.
                ShowModalMessageBox(title,
                    message,
                    ModalMsgBoxType.OKCancel,
                    new KeyValuePair<string, System.Action<object>>[] { new KeyValuePair<string, System.Action<object>>("OK", async (o) =>
                    {
                        // The same cloud call serves restart, normal reboot and safe-mode reboot;
                        // the mode passed through selects which one.
                        var (rc, retResult, data) = await CloudControl.DoSrcActionRestartSrs(srsUuid, mode);
                        resultCode = retResult;

                        CLogger.LOG_INFO(ModuleName, "Restart srs:{0}, mode:{1}, rc:{2},{3}", srsUuid, mode, rc, resultCode);
                        // On failure the raw reply is parsed for a backend message, which is shown
                        // in a second box under the same title. An empty message shows nothing,
                        // and the failure is then only logged.
                        if (resultCode != (int)ServerResponseCode.BE_SUCCESS)
                        {
                            ApiResultSrcAction api = new ApiResultSrcAction(data);
                            if (!string.IsNullOrEmpty(api.Messages))
                            {
                                ShowModalMessageBox(title,
                                    api.Messages,
                                    ModalMsgBoxType.Common,
                                    null,
                                    null);
                            }
                        }
                    })
                }
                , null);
            }
            else
            {
                // A missing uuid never reaches the cloud and reports a server-side failure code.
                resultCode = (int)ServerResponseCode.BE_SERVER_RSP_FAILED;
            }

            return resultCode;
        }

        /// <summary>
        /// Expects the fields command and uuid. The confirmation text comes entirely from
        /// resources. The outcome of the forced disconnect is only logged, with no message box on
        /// failure.
        /// </summary>
        public async Task<int> HandleDisconnectStreamer(string cmd, TabBase tabVM)
        {
            int resultCode = (int)ServerResponseCode.BE_SUCCESS;
            var cmdSplit = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            string srsUuid = string.Empty;
            if (cmdSplit.Length >= 2)
            {
                srsUuid = cmdSplit[1];
            }

            if (!string.IsNullOrEmpty(srsUuid))
            {
                var srsInfo = ClientDataObj.GetStreamerInfo(srsUuid);

                ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_DISCONNECT_TTL,
                    Properties.Resources.IDS_MSGBOX_DISCONNECT_DESC,
                    ModalMsgBoxType.OKCancel,
                    new KeyValuePair<string, System.Action<object>>[] { new KeyValuePair<string, System.Action<object>>("OK", async (o) =>
                    {
                        var (rc, retResult, data) = await CloudControl.DoSrcActionForceDisconnectSrs(srsUuid);
                        resultCode = retResult;

                        CLogger.LOG_INFO(ModuleName, "Disconnect srs:{0}, rc:{1},{2}", srsUuid, rc, resultCode);
                    })
                    }
                    , null);
            }
            else
            {
                resultCode = (int)ServerResponseCode.BE_SERVER_RSP_FAILED;
            }

            return resultCode;
        }

        /// <summary>
        /// Follows the restart flow without a mode. The prompt names the streamer, and a failed
        /// wake shows the backend message under the wake title.
        /// </summary>
        public async Task<int> HandleWakeUpStreamer(string cmd, TabBase tabVM)
        {
            int resultCode = (int)ServerResponseCode.BE_SUCCESS;
            var cmdSplit = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            string srsUuid = string.Empty;
            if (cmdSplit.Length >= 2)
            {
                srsUuid = cmdSplit[1];
            }

            if (!string.IsNullOrEmpty(srsUuid))
            {
                var srsInfo = ClientDataObj.GetStreamerInfo(srsUuid);

                string message = string.Format(Properties.Resources.IDS_MSGBOX_WAKEUP_DESC, srsInfo.Name);
                message += $"\n\n{Properties.Resources.IDS_MSGBOX_WAKEUP_DESC2}";
                ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_WAKEUP_TTL,
                    message,
                    ModalMsgBoxType.OKCancel,
                    new KeyValuePair<string, System.Action<object>>[] { new KeyValuePair<string, System.Action<object>>("OK", async (o) =>
                    {
                        var (rc, retResult, data) = await CloudControl.DoSrcActionWakeup(srsUuid);
                        resultCode = retResult;
                        CLogger.LOG_INFO(ModuleName, "Wake srs:{0}, rc:{1},{2}", srsUuid, rc, resultCode);
                        if (resultCode != (int)ServerResponseCode.BE_SUCCESS)
                        {
                            ApiResultSrcAction api = new ApiResultSrcAction(data);
                            if (!string.IsNullOrEmpty(api.Messages))
                            {
                                ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_WAKEUP_TTL,
                                    api.Messages,
                                    ModalMsgBoxType.Common,
                                    null,
                                    null);
                            }
                        }
                    })
                    }
                    , null);
            }
            else
            {
                resultCode = (int)ServerResponseCode.BE_SERVER_RSP_FAILED;
            }

            return resultCode;
        }

        /// <summary>
        /// Runs without confirmation and awaits the cloud directly, so the returned code is the
        /// server result. Only field 2 becomes the name: for command, id, "a", "b" the new name is
        /// "a" and "b" is dropped, so a name cannot contain the splitter.
        /// </summary>
        public async Task<int> HandleRenameStreamer(string cmd, TabBase tabVM)
        {
            int resultCode = (int)ServerResponseCode.BE_SUCCESS;
            var cmdSplit = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            string srsUuid = string.Empty;
            string newName = string.Empty;
            if (cmdSplit.Length >= 3)
            {
                srsUuid = cmdSplit[1];
                newName = cmdSplit[2];
            }

            // Both the uuid and the new name must be non-empty, or the request is refused locally.
            if (!string.IsNullOrEmpty(srsUuid) && !string.IsNullOrEmpty(newName))
            {
                var (rc, retResult, msg) = await CloudControl.DoSrcActionRenameSrs(srsUuid, newName);
                resultCode = retResult;
                CLogger.LOG_INFO(ModuleName, "Rename srs({0}) with '{1}', rc:{2},{3}", srsUuid, newName, rc, resultCode);
            }
            else
            {
                resultCode = (int)ServerResponseCode.BE_SERVER_RSP_FAILED;
            }

            return resultCode;
        }

        /// <summary>
        /// The note arrives as its own argument rather than inside cmd, so it may contain the
        /// splitter, and an empty note is still sent.
        /// </summary>
        public async Task<int> HandleUpdateNote4Streamer(string cmd, string note, TabBase tabVM)
        {
            int resultCode = (int)ServerResponseCode.BE_SUCCESS;
            var cmdSplit = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            string srsUuid = string.Empty;
            if (cmdSplit.Length >= 2)
            {
                srsUuid = cmdSplit[1];
            }

            if (!string.IsNullOrEmpty(srsUuid))
            {
                var (rc, retResult, msg) = await CloudControl.DoSrcActionNoteSrs(srsUuid, note);
                resultCode = retResult;
                CLogger.LOG_INFO(ModuleName, "Update srs note:{0}, rc:{1},{2}", srsUuid, rc, resultCode);
            }
            else
            {
                resultCode = (int)ServerResponseCode.BE_SERVER_RSP_FAILED;
            }

            return resultCode;
        }

        /// <summary>
        /// Runs without confirmation. A box appears only when the call failed and the backend
        /// supplied a message, and that box uses the upgrade-scheduled title.
        /// </summary>
        public async Task<int> HandleUpgradeStreamer(string cmd, TabBase tabVM)
        {
            int resultCode = (int)ServerResponseCode.BE_SUCCESS;
            var cmdSplit = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            string srsUuid = string.Empty;
            if (cmdSplit.Length >= 2)
            {
                srsUuid = cmdSplit[1];
            }

            if (!string.IsNullOrEmpty(srsUuid))
            {
                var info = ClientDataObj.GetStreamerInfo(srsUuid);

                var (rc, retResult, data) = await CloudControl.DoSrcActionUpgradeSrs(srsUuid);
                resultCode = retResult;

                CLogger.LOG_INFO(ModuleName, "Upgrade srs:{0}, rc:{1},{2}", srsUuid, rc, resultCode);
                ApiResultSrcAction api = new ApiResultSrcAction(data);
                if (resultCode != (int)ServerResponseCode.BE_SUCCESS && !string.IsNullOrEmpty(api.Messages))
                {
                    ShowModalMessageBox(Properties.Resources.IDS_SETTING_SRS_UPGRADE_SCHEDULED_TTL,
                        api.Messages,
                        ModalMsgBoxType.Common,
                        null,
                        null);
                }
            }
            else
            {
                resultCode = (int)ServerResponseCode.BE_SERVER_RSP_FAILED;
            }

            return resultCode;
        }

        /// <summary>
        /// Returns -1 when the uuid field is missing. It returns 0 when the streamer lacks the
        /// diagnostic capability or DoRunDiagnosticTool reports false, and BE_SUCCESS only after a
        /// successful launch.
        /// </summary>
        public async Task<int> HandleRunDiagnosticTool(string cmd)
        {
            int resultCode = 0;
            string[] res = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);

            if (res.Length < 2)
            {
                CLogger.LOG_ERR(ModuleName, " Cannot launch diagnostic tool due to lack of parameters({0})", cmd);
                resultCode = -1;
                return resultCode;
            }

            string srs_uuid = res[1];
            bool _isUnsupportedDiagnosticTool = false;

            // The capability check runs only when a computer-list tab exists; without one the tool
            // is launched unchecked. First() throws InvalidOperationException if the collection
            // yields no entry for the uuid.
            if (Tabs.FindFirst<TabComputerList>(out var tabVM) && !tabVM.VirtualStreamerCollection.GetStreamerInfo(srs_uuid, ViewModel.ClientData.TypeOfUniqueID.Device).First().CapabilityFlags.IsFlagOn((uint)APIDataComputerList.ComputerListData.SRServer.SrsCapabilityFlags.SRS_SUPPORT_DT))
            {
                ShowModalMessageBox(Resources.IDS_MSG_FEATURE_UNSUPPORTED_TTL, StringSources.IDS_MSG_FEATURE_UNSUPPORTED_DESC, ModalMsgBoxType.Common, null, null);
                _isUnsupportedDiagnosticTool = true;
            }

            // An unsupported streamer has already been shown the feature-unsupported box, so the
            // launch is skipped and the result stays 0.
            if (!_isUnsupportedDiagnosticTool)
            {
                if (DoRunDiagnosticTool(srs_uuid))
                {
                    resultCode = (int)ServerResponseCode.BE_SUCCESS;
                }
            }

            return resultCode;
        }

        /// <summary>
        /// Shows a generic "Error &lt;code&gt;" box titled with moduleName. For
        /// BE_SRS_REQUIRE_UPGRADE, param must be a boxed int or null, because unboxing any other
        /// type throws.
        /// </summary>
        private void HandleRelatedError(int error, string moduleName, object param = null)
        {
            string msg = $"Error {error}";
            if (error == (int)ServerResponseCode.BE_SRS_REQUIRE_UPGRADE)
            {
                int srsIdx = (int)(param ?? -1);
                // Only an index above 1 brings that window forward; null becomes -1, and 0 or 1
                // are also skipped. The error box is shown in every case.
                if (srsIdx > 1)
                {
                    RequestSetWindowState(srsIdx, Communication.WinState.BringToFront);
                }
            }

            ShowModalMessageBox(moduleName, msg, ModalMsgBoxType.Common, null, null);
        }

        /// <summary>
        /// The out list is always a fresh, non-null list. It stays empty with a false return when
        /// the lookup fails, and otherwise gets a copy of the found entries.
        /// </summary>
        public bool GetScheduleNamesById(int id, out List<(string, bool)> scheduleNames)
        {
            bool ret = false;

            scheduleNames = new List<(string, bool)>();
            if (ClientDataObj.GetScheduleNamesById(id, out var result))
            {
                scheduleNames.AddRange(result);
                ret = true;
            }

            return ret;
        }

        /// <summary>
        /// Refills every open notification-capable tab. When there are none, it only logs an error.
        /// </summary>
        private void FillInboxData()
        {
            if (Tabs.Finds(out List<TabNotificationSession> cnttLst))
            {
                foreach (var cntt in cnttLst)
                {
                    FillTabInbox(cntt);
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "[Notification] No main page(computerlist/sos)");
            }
        }

        /// <summary>
        /// Clears the inbox before adding items again, so repeated calls do not duplicate entries.
        /// Banner and pop-up handling follows, and only for the computer-list tab.
        /// </summary>
        public void FillTabInbox(TabNotificationSession tabVM)
        {
            // fill in inbox message
            var messages = ClientDataObj.NtfManager.GetNotification(NotificationKind.Undefined, NotificationPlacement.Inbox);
            tabVM.ResetInboxItems();
            bool haveUnread = false;
            foreach (var message in messages)
            {
                // One unread message is enough to set the unread status passed to
                // UpdateInboxStatus once the loop ends.
                if (message.Read == NotificationReadFlag.Unread)
                {
                    haveUnread = true;
                }

                // A system-maintenance message shows the warning bar with its title, and with
                // several such messages the last one wins. Nothing here hides the bar, so one
                // shown earlier stays visible when no such message remains.
                if (message.Category == NotificationCategory.SystemMaintenance)
                {
                    tabVM.WarningbarVisibility = Visibility.Visible;
                    tabVM.WarningMessage = message.Title;
                }

                // A null LinkStyle falls back to the enum default, and the read state is passed as
                // a bool that is true only for Read.
                tabVM.AddInboxItem(message.Title, message.Text, message.SinceLocal, message.LinkText, message.LinkStyle.GetValueOrDefault(), message.LinkUrl, message.ImageUrl, message.Read == NotificationReadFlag.Read);
            }

            tabVM.UpdateInboxStatus(haveUnread);


            // fill in banner and pop-up message
            if (tabVM is TabComputerList tabCl)
            {
                // The cool-down is started right after a banner is shown, so later fills within
                // the cool time skip banners. If nothing is shown, the cool-down is not started
                // and the next fill tries again.
                if (!ClientDataObj.NtfManager.IsCoolTimeKind(NotificationKind.Banner))
                {
                    // try to notify banner
                    var bannerNotif = ClientDataObj.NtfManager.GetNotification(NotificationKind.Banner, NotificationPlacement.ComputerList, true);
                    // Only the first returned banner is used. A tab without a BannerDataModel
                    // shows none and leaves the cool-down unstarted.
                    if (tabVM.BannerDataModel != null && bannerNotif.Count > 0)
                    {
                        var bannerMsg = bannerNotif[0];

                        tabVM.BannerDataModel.ResetMessages();
                        ClientDataObj.NtfManager.SetCoolDownTime(NotificationKind.Banner);
                        // Updates the read state of the shown banner by its KeyId, with page 0 and
                        // no placement.
                        ClientDataObj.NtfManager.OnUpdateMessageReadState(bannerMsg.KeyId, 0, NotificationPlacement.Undefined);

                        tabVM.BannerDataModel.AddMessage(bannerMsg);
                        tabVM.OnRefreshBanner?.Invoke();
                    }
                }

                if (!ClientDataObj.NtfManager.IsCoolTimeKind(NotificationKind.PopupMessage))
                {
                    // try to notify popup message
                    var popNotif = ClientDataObj.NtfManager.GetNotification(NotificationKind.PopupMessage, NotificationPlacement.ComputerList, true);
                    // Only the first pop-up is taken, and it follows the same cool-down and
                    // read-state steps as the banner.
                    if (popNotif.Count > 0)
                    {
                        var popMsg = popNotif[0];

                        tabVM.PopMessageDataModel = popMsg;

                        ClientDataObj.NtfManager.SetCoolDownTime(NotificationKind.PopupMessage);
                        ClientDataObj.NtfManager.OnUpdateMessageReadState(popMsg.KeyId, 0, NotificationPlacement.Undefined);

                        // for when there are 2+ clients, it's better the popup message appears later for some client
                        AsyncHelper.RunInUIThread(() => tabVM.OnRefreshPopMessage?.Invoke(), 3000, DispatcherPriority.Normal);
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing when the notification manager is not yet created. Defaults of key 0 and
        /// page 0 are passed through unchanged.
        /// </summary>
        public void UpdateNotificationReadState(ulong Key = 0, int Page = 0, bool clicked = false)
        {
            if (ClientDataObj.NtfManager == null)
            {
                return;
            }

            ClientDataObj.NtfManager.OnUpdateMessageReadState(Key, Page, NotificationPlacement.Undefined, clicked);
        }

        /// <summary>
        /// The window is brought forward first. A null tab passes a null UI key, and the inbox
        /// opens only for a notification-capable tab, 100 ms later on the UI thread.
        /// </summary>
        protected void ShowInboxDialog(ITabBase tabBase)
        {
            RequestSetWindowState(tabBase?.UIKey, WinState.BringToFront);

            if (tabBase is TabNotificationSession tns)
            {
                AsyncHelper.RunInUIThread(async () =>
                {
                    await Task.Delay(100);
                    await tns.ShowInbox();
                });
            }
        }

        /// <summary>
        /// Killing the timer before setting it makes each call restart the wait, so calls within ms
        /// of each other give a single beep. The callback kills its own timer, so it fires once.
        /// </summary>
        private void SetTimerPlayInboxSound(int ms)
        {
            KillTimer((int)OnTimer.PlayInboxSound);

            SetTimer((int)OnTimer.PlayInboxSound, ms, () =>
            {
                KillTimer((int)OnTimer.PlayInboxSound);
                SystemSounds.Beep.Play();
            });
        }

        /// <summary>
        /// One-shot: the timer is killed before the fetch, so any further fetch needs the timer set
        /// again.
        /// </summary>
        private void OnTimerGetNotification()
        {
            KillTimer((int)OnTimer.GetCloudNotification);

            DoGetNotificationInfo();
        }

        /// <summary>
        /// True installs and false uninstalls the USB service, and both calls pass true to the
        /// helper.
        /// </summary>
        private bool DoInstallUsbService(bool installed)
        {
            if (installed)
            {
                return RemoteUsbAutoRedirectHelper.InstallUsbService(true);
            }

            return RemoteUsbAutoRedirectHelper.UninstallUsbService(true);
        }

        /// <summary>
        /// Set while a timeout timer is pending for the current install or uninstall, so repeated
        /// one-second checks arm that timeout only once. Success and timeout both clear it.
        /// </summary>
        private bool _isUsbStubTimeoutArmed;

        /// <summary>
        /// The target state is the opposite of _isDeviceRedirectionDrvInstalled. For example, when
        /// false the check asks for a running service and succeeds once IsUsbServiceRunning returns
        /// true.
        /// </summary>
        private void OnTimerCheckUsbStub()
        {
            KillTimer((int)OnTimer.CheckUsbStub);

            if (CheckInstallUsbStubDone(!this._isDeviceRedirectionDrvInstalled))
            {
                KillTimer((int)OnTimer.CheckUsbStubTimeout);
                _isUsbStubTimeoutArmed = false;
                // The stored state flips only when the option tab is found. If that tab is closed
                // at success, the timers stop but the flag keeps its old value.
                if (Tabs.FindFirst<TabOptionConfig>(out var tabVM))
                {
                    this._isDeviceRedirectionDrvInstalled = !this._isDeviceRedirectionDrvInstalled;
                    tabVM.UpdateDeviceRedirectionButtonUI(this._isDeviceRedirectionDrvInstalled);
                }
            }
            else
            {
                // If the service has not reached the target yet, the check is re-armed for the next
                // second, as the request armed it, and a timeout is armed once for the pending
                // operation.
                SetTimer((int)OnTimer.CheckUsbStub, 1 * 1000, OnTimerCheckUsbStub);
                if (!_isUsbStubTimeoutArmed)
                {
                    _isUsbStubTimeoutArmed = true;
                    SetTimer((int)OnTimer.CheckUsbStubTimeout, TIMESPAN_IDLE_CHECK, OnTimerCheckUsbStubTimeout);
                }
            }
        }

        /// <summary>
        /// Stops both timers and clears the armed flag, so nothing keeps polling. The button is
        /// reset to the unchanged stored state, and the log names the operation that was attempted.
        /// </summary>
        private void OnTimerCheckUsbStubTimeout()
        {
            KillTimer((int)OnTimer.CheckUsbStubTimeout);
            KillTimer((int)OnTimer.CheckUsbStub);
            _isUsbStubTimeoutArmed = false;

            CLogger.LOG_ERR(ModuleName, "[Opt] {0} Usb Stub timeout.", (!this._isDeviceRedirectionDrvInstalled ? "Install" : "Uninstall"));
            if (Tabs.FindFirst<TabOptionConfig>(out var tabVM))
            {
                tabVM.UpdateDeviceRedirectionButtonUI(this._isDeviceRedirectionDrvInstalled);
            }
        }

        /// <summary>
        /// Done when the running state equals the requested one: an install waits for running, an
        /// uninstall waits for not running.
        /// </summary>
        private bool CheckInstallUsbStubDone(bool reqInst)
        {
            bool result = RemoteUsbAutoRedirectHelper.IsUsbServiceRunning();

            if (reqInst == result)
            {
                return true;
            }
            else
            {
                return false;
            }
        }


        /// <summary>
        /// The timer is killed first, so this runs once per arming. The read-state save for the
        /// inbox then runs on a thread-pool thread, whose id is logged.
        /// </summary>
        private void OnTimerSaveNotificatoin()
        {
            KillTimer((int)OnTimer.SaveNtfReadState);

            Task.Run(() =>
            {
                CLogger.LOG_INFO(ModuleName, $"thread Id: {Thread.CurrentThread.ManagedThreadId}");
                ClientDataObj.NtfManager.OnUpdateMessageReadState(0, 0, NotificationPlacement.Inbox);
            });
        }

        /// <summary>
        /// On a successful reply, the update is allowed only if the backend capability object has
        /// flag 36u on. Without it, the app UUID is logged and a box is shown; without a successful
        /// reply, only the backend message is logged.
        /// </summary>
        private void HandleCheck4Update(string jstr)
        {
            var apiCheck4Update = new ApiResultCheckForUpdate(jstr);
            if (apiCheck4Update.Result == (int)ServerResponseCode.BE_SUCCESS)
            {
                if (!apiCheck4Update.Data.BackendInfo.SrcCapabilityObj.IsFlagOn(36u))
                {
                    string msg = "BE does not support Selrono cloud update.";
                    string log = $"[{_sessionDataModel.BaseSetting.AppInformation.UUID}] {msg}";
                    CLogger.LOG_ERR(ModuleName, log);
                    ShowModalMessageBox(Resources.IDS_MENU_FILE_CHECK_FOR_UPDATE, msg, ModalMsgBoxType.Common, null, null);

                    return;
                }

                // Fire-and-forget: after one second the new updater starts with "-r", and this
                // method returns without waiting.
                _ = Task.Run(async () =>
                {
                    await Task.Delay(1000);
                    LaunchSRUpdateWithParameter("-r", true); // show new SRUpdate
                });
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "api(8) msg:{0}", apiCheck4Update.Messages ?? "empty");
            }
        }

        /// <summary>
        /// The executable path is the current directory after Util.TrimPath, plus the chosen file
        /// name; newApiFile selects between the two names.
        /// </summary>
        private void LaunchSRUpdateWithParameter(string args, bool newApiFile)
        {
            string exeFile = Directory.GetCurrentDirectory();
            Util.TrimPath(ref exeFile); // at the toolbin
            string fileName = string.Empty;
            if (newApiFile)
            {
                fileName = "SRUpdateAPI.exe";
            }
            else
            {
                fileName = "SRUpdate.exe";
            }
            exeFile += $"\\{fileName}";

            // A failed start is logged with its HResult as eight hex digits, and the bring-to-top
            // attempt below still runs.
            try
            {
                Process.Start(new ProcessStartInfo(exeFile, args) { UseShellExecute = false });
            }
            catch (Exception ex)
            {
                CLogger.LOG_ERR(ModuleName, "Failed to run check for update(0x{0:X8})", ex.HResult);
            }

            // Waits 800 ms on the UI thread to give the updater window time to appear before
            // raising it by title.
            AsyncHelper.RunInUIThread(async () =>
            {
                await Task.Delay(800);
                Win32.BringWindowToTop(Consts.WINDOW_TITLE_SRUPDATE);
            });
        }

        /// <summary>
        /// Uses the web host of the current region when region data has an entry for it, otherwise
        /// Consts.URL_MY_SELRONO_COM. The dashboard path is appended in both cases before the URL
        /// is handed to Process.Start.
        /// </summary>
        private async Task OpenWebConsole()
        {
            string url = string.Empty;
            if (_sessionDataModel.RegionInformation != null && _sessionDataModel.RegionInformation.Regions.TryGetValue(this._srAPIHandler.Region, out var region))
            {
                url = "https://" + region.FQDNInfo.Web;
            }

            if (string.IsNullOrEmpty(url))
            {
                url = Consts.URL_MY_SELRONO_COM;
            }

            url += "/w/dashboard?from=client";

            CLogger.LOG_DEBUG(ModuleName, "Open web console:{0}", url);
            Process.Start(new ProcessStartInfo(url));
        }

        /// <summary>
        /// Returns false without calling the base when the theme is already set. After a successful
        /// switch, each theme-aware tab, and the task model of the computer-list tab, is told to
        /// refresh.
        /// </summary>
        protected override bool SwitchTheme(ThemeMode mode)
        {
            if (_sessionDataModel.BaseSetting.Theme == mode)
            {
                return false;
            }

            var ret = base.SwitchTheme(mode);

            if (ret)
            {
                Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
                {
                    if (tabVM is IThemeAware tht)
                    {
                        tht.OnThemeRefresh?.Invoke();
                    }

                    if (tabVM is TabComputerList tabCl && tabCl.RunTaskModel != null)
                    {
                        tabCl.RunTaskModel.OnThemeRefresh?.Invoke();
                    }
                });
            }

            return ret;
        }

        /// <summary>
        /// SwitchUITheme runs even when SwitchTheme returns early because the theme is unchanged.
        /// </summary>
        protected override void CheckTheme()
        {
            var theme = _sessionDataModel.Preference.GetTheme();
            SwitchTheme(theme);
            SwitchUITheme(theme);
        }

        /// <summary>
        /// Only the address part of the OOBE link is used, with an empty first argument, and the
        /// dialog is aimed at the tab that asked.
        /// </summary>
        private async Task AddRemoteComputer(TabInfo tabInfo)
        {
            var (addr, _) = ClientDataObj.GetOobeLink();
            string url = _sessionDataModel.GetAddNewComputerUrl("", addr);
            ShowAddRemoteComputerDialog(url, null, tabInfo.ViewModel);
        }

        /// <summary>
        /// A policy calendar URL wins when present, otherwise the add-computer URL is used. The URL
        /// is wrapped as an open-URL command so it goes through HandleOpenUrl, and its code is
        /// logged.
        /// </summary>
        private async Task AddMyCalendar(TabInfo tabInfo)
        {
            string url = _sessionDataModel.PolicySrc?.UIControl?.MyCalendarUrl;
            if (string.IsNullOrEmpty(url))
            {
                url = _sessionDataModel.GetAddNewComputerUrl();
            }

            int rc = await HandleOpenUrl($"{Consts.CMD_STR_OPEN_URL}{Consts.SPLITTER}{url}");
            CLogger.LOG_INFO(ModuleName, "[Calendar] Open {0},rc:{1}", url, rc);
        }

        /// <summary>
        /// With no tabBase, every stand-alone tab whose parent window implements
        /// IBlockingViewNotification gets the dialog; otherwise only the given tab can get it.
        /// </summary>
        public void ShowAddRemoteComputerDialog(string url, KeyValuePair<string, System.Action<object>>[] handlers = null, ITabBase tabBase = null)
        {
            string uiKey = tabBase?.UIKey;
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabBase != null && tabVM != tabBase)
                {
                    return;
                }

                if (tabVM is IStandAloneWndModel sm)
                {
                    if (sm.ParentWindow is IBlockingViewNotification)
                    {
                        ShowModalMessageBoxWithHyperlinkInline("", "", "", url, "", "", "", "",
                            ModalMsgBoxType.AddNewComputer, handlers, tabVM);
                    }
                }
            });
        }

        /// <summary>
        /// False while the login window is missing or visible. A hidden or collapsed login window
        /// counts as logged on.
        /// </summary>
        public bool IsLoggedOn
        {
            get
            {
                if (this._loginWindow == null || this._loginWindow.Visibility == Visibility.Visible)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }

        /// <summary>
        /// A ForceLogoff command in the reply wins over the result code. It logs out with the first
        /// backend message, or empty text when there is none.
        /// </summary>
        private void HandleBackendError(int resultCode, APIDataBase apiData = null)
        {
            string backendMsg = string.Empty;
            if (apiData != null)
            {
                if (apiData.Messages.Count > 0)
                {
                    backendMsg = apiData.Messages[0];
                }

                if (apiData.Commands?.ForceLogoff == true)// bail out
                {
                    CLogger.LOG_INFO(ModuleName, "BE error({0}). Force log out..", resultCode);
                    ClientDataObj.ReasonForLogout = LogoutReason.ForceLogout;
                    Logout(backendMsg, TabLogin.MessageType.Error);
                    return;
                }
            }

            // Token and update errors log out with empty text. Verify and OAuth failures end the
            // session and show the backend message. A session conflict is only logged, and an
            // access-token error starts verification at once.
            switch (resultCode)
            {
                case (int)ServerResponseCode.BE_UPD_VERIFY_ERROR:
                case (int)ServerResponseCode.BE_UPD_TOKEN_ERROR:
                case (int)ServerResponseCode.BE_ERR_UNKNOWN:
                case (int)ServerResponseCode.BE_UPD_NO_ROW_UPDATE:
                    CLogger.LOG_INFO(ModuleName, "BE error({0}). Force log out.", resultCode);
                    ClientDataObj.ReasonForLogout = LogoutReason.ForceLogout;
                    Logout(string.Empty, TabLogin.MessageType.Error);
                    break;
                case (int)ServerResponseCode.BE_VerifyForDT_FAILED:
                case (int)ServerResponseCode.BE_OAUTH_ERROR:
                case (int)ServerResponseCode.BE_VERIFY_FAILED:
                    CLogger.LOG_INFO(ModuleName, "BE error({0}). Force log out and clear pwd.", resultCode);
                    ClientDataObj.ReasonForLogout = LogoutReason.EndSession;
                    Logout(backendMsg, TabLogin.MessageType.Error);
                    break;
                case (int)ServerResponseCode.BE_SESSION_CONFLICTED:
                    CLogger.LOG_ERR(ModuleName, "Account conflict:{0}", resultCode);
                    break;
                case (int)ServerResponseCode.BE_UPD_ACCESS_TOKEN_ERROR:
                    OnTimerDoVerify();
                    break;
                default:
                    CLogger.LOG_ERR(ModuleName, "Not handled:{0}", resultCode);
                    break;
            }
        }

        /// <summary>
        /// Start two timer to update tokens.
        /// </summary>
        private void ResetTokenTimer(APIDataVerify.VerifyData.User.AuthTokens authTokens)
        {
            // A null argument leaves any running token timers untouched.
            if (authTokens == null)
            {
                return;
            }

            // A missing or non-positive lifetime falls back to 600 seconds, and the refresh
            // lifetime below is handled the same way.
            int accessTokenTtlSec = authTokens.AccessTokenTtl ?? 600;
            if (accessTokenTtlSec <= 0)
            {
                accessTokenTtlSec = 600;
            }

            int refreshTokenTtlSec = authTokens.RefreshTokenTtl ?? 600;
            if (refreshTokenTtlSec <= 0)
            {
                refreshTokenTtlSec = 600;
            }

            // Timer lengths are the lifetime in seconds times PROPORTION_TIME_TO_UPDATE_TOKENS,
            // and the log shows them divided back by 1000.
            int accessTokenTimerMs = accessTokenTtlSec * PROPORTION_TIME_TO_UPDATE_TOKENS;
            int refreshTokenTimerMs = refreshTokenTtlSec * PROPORTION_TIME_TO_UPDATE_TOKENS;

            CLogger.LOG_INFO(ModuleName, "Reset token timer:{0},{1} -> {2},{3}", accessTokenTtlSec, refreshTokenTtlSec, accessTokenTimerMs / 1000, refreshTokenTimerMs / 1000);
            // Each timer is killed before it is set, so a reset restarts both countdowns. The
            // access-token timer calls OnTimerUpdateAccessToken, and the refresh timer calls
            // OnTimerDoVerify.
            KillTimer((int)OnTimer.UpdateAccessToken);
            SetTimer((int)OnTimer.UpdateAccessToken, accessTokenTimerMs, OnTimerUpdateAccessToken);

            KillTimer((int)OnTimer.DoVerify);
            SetTimer((int)OnTimer.DoVerify, refreshTokenTimerMs, OnTimerDoVerify);

            // Clears the retry count so a new token set starts from zero retries.
            _sessionDataModel.TimesToRetryRefreshToken = 0;
        }

        /// <summary>
        /// Without an established session the options open as a dialog. Otherwise the existing
        /// option tab is raised or a new one is opened.
        /// </summary>
        private async Task GoToOptionPage(OptionPage optionPage)
        {
            if (IsInSessionFlagOn(Iris.InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully))
            {
                if (Tabs.FindFirst<TabOptionConfig>(out var tabVM))
                {
                    RequestSetWindowState(tabVM.UIKey, WinState.BringToFront);
                }
                else
                {
                    await ShowPageSubordinateToHome(UITemplate.OptionConfig, true);
                }

                // The page is chosen 300 ms later by a second lookup on the UI thread, so it
                // applies to whichever option tab exists then, including one just opened.
                Utilities.AsyncHelper.RunInUIThread(() =>
                {
                    if (Tabs.FindFirst<TabOptionConfig>(out var optionTab))
                    {
                        optionTab.SelectedPage = optionPage;
                    }
                }, 300);
            }
            else
            {
                ShowOptionAsDialog(optionPage);
            }
        }

        /// <summary>
        /// Acts only on a stand-alone tab. The web URL is set first, and the click handler is wired
        /// before the full-page notification is shown, which happens only if the parent window
        /// implements INotification.
        /// </summary>
        public void ShowInviteDialog(TabSos tabVM)
        {
            if (tabVM is IStandAloneWndModel sm)
            {
                tabVM.InvitationViewModel.WebUrl = _sessionDataModel.RegionInformation.GetWebUrl(_sessionDataModel.BaseSetting.LoginInformation.Region, true, true);

                var ntfCapable = sm.ParentWindow as INotification;
                if (ntfCapable != null)
                {
                    tabVM.InvitationViewModel.MessageBoxClick = SosInvitationDialogEventHandler;
                    ntfCapable.ShowNotification(NotificationType.FullPageWithTranslucentBackground, tabVM.InvitationViewModel);
                }
            }
        }
    }
}
