using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Sessions;
using solmetix.Log;
using solmetix.ViewModel;
using solmetix.Properties;

namespace solmetix.Flows
{
    /// <summary>
    /// What the last reboot / switch-user request asked the remote computer for.
    /// </summary>
    public enum RemoteOperation
    {
        None,
        NormalReboot,
        SafeModeReboot,
        SwitchUser,
        ReconnectAsAdmin,
    }

    /// <summary>
    /// Return codes of the streamer's reboot and switch-user commands. The numbers are not in the
    /// tree: this build's own.
    /// </summary>
    public static class SwitchResult
    {
        public const int REBOOT_CODE_NO_ERROR = 0;
        public const int REBOOT_CODE_OSERR_AUTH_FAILED = 1;
        public const int REBOOT_CODE_OSERR_ADMIN_ONLY = 2;
        public const int REBOOT_CODE_OSERR_INPUT_INVALID = 3;
        public const int REBOOT_CODE_OSERR_SAME_SPID = 4;
        public const int REBOOT_CODE_WINOSERR_CANT_REBOOT = 5;
        public const int REBOOT_CODE_WINOSERR_CANT_SWITCH = 6;
        public const int REBOOT_CODE_WINOSERR_IN_WTS_SESSION = 7;
        public const int REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION = 8;
    }

    public partial class RemoteTask
    {
        // Credential errors as OSCViewModel.GetErrorString reads them.
        const int OSCERR_NONE = 0;
        const int OSCERR_WRONG_PSWD = 12;
        const int OSCERR_NEED_ADMIN_ACCT = 17;
        const int OSCERR_SAME_SPIDS = 18;
        const int OSCERR_EMPTY_INPUT = 20;

        const int REBOOT_CODE_NO_ERROR = SwitchResult.REBOOT_CODE_NO_ERROR;
        const int REBOOT_CODE_OSERR_AUTH_FAILED = SwitchResult.REBOOT_CODE_OSERR_AUTH_FAILED;
        const int REBOOT_CODE_OSERR_ADMIN_ONLY = SwitchResult.REBOOT_CODE_OSERR_ADMIN_ONLY;
        const int REBOOT_CODE_OSERR_INPUT_INVALID = SwitchResult.REBOOT_CODE_OSERR_INPUT_INVALID;
        const int REBOOT_CODE_OSERR_SAME_SPID = SwitchResult.REBOOT_CODE_OSERR_SAME_SPID;
        const int REBOOT_CODE_WINOSERR_CANT_REBOOT = SwitchResult.REBOOT_CODE_WINOSERR_CANT_REBOOT;
        const int REBOOT_CODE_WINOSERR_CANT_SWITCH = SwitchResult.REBOOT_CODE_WINOSERR_CANT_SWITCH;
        const int REBOOT_CODE_WINOSERR_IN_WTS_SESSION = SwitchResult.REBOOT_CODE_WINOSERR_IN_WTS_SESSION;
        const int REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION = SwitchResult.REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION;

        /// <summary>
        /// The session's data model under the name the in-session handlers use.
        /// </summary>
        SessionDataModel SessionDataModel => _sessionDataModel;


        const TimerId IDT_KEYBOARD_TIMER = TimerId.SyncKeyboardLockStatus;
        const int TIMEOUT_TO_WAIT_MONITOR_INFO = 3000;

        #region In-session commands (the dispatcher of RemoteTask.Commands.cs)
        /// <summary>
        /// "RSSwitchFrameRate``fps": the frame rate for this connection kind (relay or LAN).
        /// </summary>
        private void HandleSwitchFps(string cmd, TabRemote tabRemote = null)
        {
            var parts = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);
            if (parts.Length < 2 || !int.TryParse(parts[1], out int fps))
            {
                CLogger.LOG_ERR(ModuleName, "Invalid fps command:{0}", cmd);
                return;
            }
            SwitchFps(fps);
        }

        private void SwitchFps(int fps)
        {
            if (_sessionCtrl == null)
                return;
            if (_sessionCtrl.IsRelayConnection())
            {
                _sessionDataModel.Preference.RelayFPS = fps;
                _sessionDataModel.Preference.SaveRelayFPS();
            }
            else
            {
                _sessionDataModel.Preference.LanFPS = fps;
                _sessionDataModel.Preference.SaveLanFPS();
            }
            _sessionCtrl.SwitchFps(fps);
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetFpsOverviewTitle(fps));
        }

        /// <summary>
        /// "RSShowRemoteCursor``local``remote" (each 0 or 1).
        /// </summary>
        private void HandleShowCursors(string cmd, TabRemote tabRemote = null)
        {
            var parts = cmd.Split(new[] { Consts.SPLITTER }, StringSplitOptions.None);
            if (parts.Length < 3)
            {
                CLogger.LOG_ERR(ModuleName, "Invalid cursor command:{0}", cmd);
                return;
            }
            bool local = parts[1] == "1";
            bool remote = parts[2] == "1";
            _sessionDataModel.Preference.ShowLocalCursor = local;
            _sessionDataModel.Preference.ShowRemoteCursor = remote;
            _sessionCtrl?.ShowRemoteCursor(remote);
            DetermineCursorMenu();
        }

        private void DetermineCursorMenu()
        {
            bool local = _sessionDataModel.Preference.ShowLocalCursor;
            bool remote = _sessionDataModel.Preference.ShowRemoteCursor;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.UpdateCursorMenu(local, remote));
        }

        private void UpdateCursor() => DetermineCursorMenu();

        public void RotateVideo(string uiKey, int angle)
        {
            _mediaManager?.RotateVideo(uiKey, angle);
        }

        /// <summary>
        /// The view-only annotation tools: pen, laser pointer, or clear (off).
        /// </summary>
        private void ProcessAnnotation(string cmd)
        {
            ViewOnlyAnnoStatus status = cmd == "RSViewOnlyPen" ? ViewOnlyAnnoStatus.Pen :
                                        cmd == "RSViewOnlyLaserPointer" ? ViewOnlyAnnoStatus.LaserPointer : ViewOnlyAnnoStatus.Off;
            // Choosing the tool that is on turns it off.
            if (status != ViewOnlyAnnoStatus.Off && _sessionDataModel.BaseSetting.ClientFlagsObj.ViewOnlyAnnotationStatus == status)
                status = ViewOnlyAnnoStatus.Off;
            _sessionDataModel.BaseSetting.ClientFlagsObj.ViewOnlyAnnotationStatus = status;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetViewOnlyAnnotationMenu(status));
        }

        /// <summary>
        /// Turns view-only on or off; in view-only mode no input goes to the remote computer.
        /// </summary>
        private void SwitchViewOnly()
        {
            var flags = _sessionDataModel.BaseSetting.ClientFlagsObj;
            flags.EnableViewOnly = !flags.EnableViewOnly;
            CLogger.LOG_INFO(ModuleName, "{0} view only:{1}", _sessionDataModel.DumpLogPrefix, flags.EnableViewOnly);
            DetermineViewOnlyMenu();
            DetermineActionMenu();
        }

        private void SwitchRemoteControl(bool enable)
        {
            _sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled = enable;
            DetermineViewOnlyMenu();
            DetermineActionMenu();
        }

        /// <summary>
        /// "RSFileTransfer": a file-transfer session to the same computer, launched by the home
        /// process as any other.
        /// </summary>
        private void SwitchToFileMgr()
        {
            RequestProxyLaunch(_sessionDataModel.BaseSetting.SrsUUID, SessionTypeDefs.File, new Dictionary<string, object>
            {
                { "exec_cmd_type", (int)ExecCommandType.Direct }
            });
        }

        /// <summary>
        /// Paste as keystrokes: the streamer types the clipboard text (the tree's
        /// CMD_DESKTOP_TYPE_PASTE_KEYSTROKE_CONTROL; wparam 1 starts, 0 stops; lparam 1 = silently).
        /// </summary>
        private void SendPasteClipAsKeyStrokeCmdMsg(bool start, bool silently)
        {
            var msg = new CommandMsg
            {
                pluginID = 0,
                msgType = IRISCommand.CMD_DESKTOP_TYPE_PASTE_KEYSTROKE_CONTROL,
                wparam = start ? 1u : 0u,
                lparam = silently ? 1u : 0u,
            };
            _sessionCtrl?.SendCommandMessage(msg);
        }

        /// <summary>
        /// Sends the session note of the tab to the cloud and, unless keepOpen, closes the note
        /// panel (and the session, if it was to end after the note).
        /// </summary>
        private async Task SendSessionNotesAndRecoverUI(TabRemote tabRemote, bool silently, bool keepOpen)
        {
            if (tabRemote == null || _sessionCtrl == null)
                return;
            _sessionDataModel.OutputSessionEnvData(out SessionEnvData env);
            var cloud = new solmetix.Cloud.CloudCtrl(env);
            (_, int resultCode, string message) = await cloud.SendSessionNote(_sessionCtrl.GetSessionLogId().ToString(), tabRemote.SessionNoteSubject, tabRemote.SessionNotes);
            bool ok = resultCode == (int)ServerResponseCode.BE_SUCCESS;
            CLogger.LOG_INFO(ModuleName, "{0} session note sent:{1} ({2})", _sessionDataModel.DumpLogPrefix, ok, resultCode);
            if (!ok && !silently)
            {
                ShowModalMessageBox(Properties.Resources.IDS_COMMON_WARNING, string.IsNullOrEmpty(message) ? Properties.Resources.IDS_STATUS_ERR_COMMON_TTL : message, ModalMsgBoxType.Common, null, tabRemote);
            }
            if (!keepOpen)
            {
                tabRemote.SetSessionNoteVisible(false);
                if (TerminateAfterSessionNote)
                    RequestUIClose(tabRemote.UIKey);
            }
        }
        #endregion

        /// <summary>
        /// The banner over every remote page while the remote side shows a prompt the client can't
        /// control (UAC, permission dialogs, a terminal session's state).
        /// </summary>
        private void ShowAlertBanner(AlertBannerViewModel.AlertMsgType type)
        {
            var (line1, line2) = AlertBannerViewModel.GetAlertMessage(type);
            CurrentApp.Dispatcher.BeginInvoke(new Action(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tabVM) => (tabVM.ParentWindow as IBlockingViewNotification)?.ShowAlertBanner(line1, line2));
            }));
        }

        private void HideAlertBanner(int delay = 0)
        {
            Task.Run(async () =>
            {
                if (delay > 0)
                    await Task.Delay(delay);
                await CurrentApp.Dispatcher.BeginInvoke(new Action(() =>
                {
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) => (tabVM.ParentWindow as IBlockingViewNotification)?.HideAlertBanner());
                }));
            });
        }

        /// <summary>
        /// Starts writing the video performance log of this session (one file per period).
        /// </summary>
        private void StartVideoPerformanceLog()
        {
            KillTimer(TimerId.StartVideoPerformanceLog);
            if (_videoPerformanceLogger == null)
                _videoPerformanceLogger = new VideoPerformanceLogger(_sessionDataModel.BaseSetting.SrsUUID);
            _videoPerformanceLogger.OpenVideoPerformanceFile();
        }

        #region Menus from the session's flags
        private void DetermineActionMenu()
        {
            var flags = _sessionDataModel.BaseSetting.ClientFlagsObj;
            bool control = flags.IsRemoteControlEnabled && !flags.EnableViewOnly;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                tabVM.SetBlankScreenMenu(control, tabVM.BlankScreenMenuItem.IsChecked);
                tabVM.SetLockInputMenu(control, tabVM.LockInputMenuItem.IsChecked);
            });
        }

        private void DetermineCADIcon()
        {
            var flags = _sessionDataModel.BaseSetting.ClientFlagsObj;
            bool control = flags.IsRemoteControlEnabled && !flags.EnableViewOnly;
            bool isMac = _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_MAC;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetCADMenu(control, isMac));
        }

        private void DetermineChatMenu()
        {
            bool chat = _sessionDataModel.BaseSetting.ClientFlagsObj.SupportChat;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetChatMenu(chat));
        }

        private void DetermineViewOnlyMenu()
        {
            var flags = _sessionDataModel.BaseSetting.ClientFlagsObj;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetViewOnlyMenu(flags.EnableViewOnly, flags.SupportViewOnly && flags.IsRemoteControlEnabled));
        }

        private void DetermineViewOnlyUI() => DetermineViewOnlyMenu();

        private void DetermineAudioMenu()
        {
            bool support = _sessionDataModel.BaseSetting.ClientFlagsObj.SupportAudioQuality;
            var setting = _sessionDataModel.Preference.AudioQualitySettings;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetAudioQualityMenu(support, setting));
        }

        private void DetermineDeviceRedirect()
        {
            var flags = _sessionDataModel.BaseSetting.ClientFlagsObj;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetDeviceRedirectMenu(flags.SupportRemoteUSB, flags.EnableRemoteUSB));
        }

        private void DetermineShortcutMenu()
        {
            var pref = _sessionDataModel.Preference;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                tabVM.SetEnableSelronoShortcutMenu(pref.EnableKbValronixShortcut);
                tabVM.SetEnableSystemShortcutMenu(pref.EnablekbSystShortcut);
                tabVM.SetEnableReleasingShortcutMenu(pref.EnablekbReleasingShortcut);
                tabVM.SetRemapCtrlShortcutMenu(pref.RemapCtrlKey);
            });
        }

        private void DetermineSosArItem()
        {
            var flags = _sessionDataModel.BaseSetting.ClientFlagsObj;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetSosArRelatedMenu(flags));
        }

        private void DetermineTerminalSessionMenu()
        {
            bool show = _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS && !_sessionDataModel.BaseSetting.IsSos;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetTerminalSessionMenu(show));
        }

        private void DetermineClipboardTextSyncMenu()
        {
            var pref = _sessionDataModel.Preference;
            bool enabled = _sessionDataModel.BaseSetting.ClientFlagsObj.SupportClipboard && pref.EnableClibpardSync;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.SetClipboardTextSyncMenu(enabled, pref.ClipboardSyncUpstream, enabled, pref.ClipboardSyncDownstream));
            pref.SaveClipboardSync();
        }

        private void SyncSrsSettingsToMenu()
        {
            DetermineActionMenu();
            DetermineCursorMenu();
        }

        private void EnableMonitorMenu(bool enable)
        {
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                if (tabVM.MonitorMenu != null)
                    tabVM.MonitorMenu.IsEnabled = enable;
            });
        }

        private void SetNextMonitorMenu(bool visible)
        {
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                var item = ToolMenuItem.FindWithModelName(tabVM.ToolMenu, TabRemote.KeyMenuNextMonitor);
                if (item != null)
                    item.IsVisible = visible ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
            });
        }
        #endregion

        #region IStreamWrapperListener
        public void OnStreamFinish(string FileId)
        {
            CLogger.LOG_DEBUG(ModuleName, "[FileCP][{0}] stream finished", FileId);
        }

        public void OnStreamError(string FileId)
        {
            CLogger.LOG_ERR(ModuleName, "[FileCP][{0}] stream failed", FileId);
        }
        #endregion

        /// <summary>
        /// Result of DATACH_CMMD_SOS_ELEVATE_PRIVILEGE: the streamer's answer codes are those of
        /// switch user (SwitchResult); a wrong or non-admin account asks again, a code the
        /// streamer explains shows its message.
        /// </summary>
        public void HandleDataChCommandResponseElevatePrivilege(int retCode, string msg)
        {
            CLogger.LOG_INFO(ModuleName, "{0} Elevate privilege return code ({1})[{2}]", _sessionDataModel.DumpLogPrefix, retCode, msg);
            switch (retCode)
            {
                case SwitchResult.REBOOT_CODE_NO_ERROR:
                    break;
                case SwitchResult.REBOOT_CODE_OSERR_AUTH_FAILED:
                    HandleSosAuthErrors(OSCERR_WRONG_PSWD);
                    break;
                case SwitchResult.REBOOT_CODE_OSERR_ADMIN_ONLY:
                    HandleSosAuthErrors(OSCERR_NEED_ADMIN_ACCT);
                    break;
                case SwitchResult.REBOOT_CODE_OSERR_INPUT_INVALID:
                    HandleSosAuthErrors(OSCERR_EMPTY_INPUT);
                    break;
                case SwitchResult.REBOOT_CODE_OSERR_SAME_SPID:
                    HandleSosAuthErrors(OSCERR_SAME_SPIDS);
                    break;
                default:
                    if (!string.IsNullOrEmpty(msg))
                        ShowModalMessageBox(Resources.IDS_MSG_SOS_ELEVATING_OPTION_TITLE, msg, ModalMsgBoxType.Common);
                    break;
            }
        }

        /// <summary>
        /// Result of DATACH_CMMD_RDP_DISCONNECT: the RDP session behind the streamer ended; the
        /// user sees why (the streamer's message, or the general one).
        /// </summary>
        public void HandleDataChCommandRDPDisconnect(int retCode, string msg)
        {
            CLogger.LOG_INFO(ModuleName, "{0} RDP disconnect code ({1})[{2}]", _sessionDataModel.DumpLogPrefix, retCode, msg);
            if (retCode == (int)StatusCode.CODE_SUCCESS)
                return;
            ShowModalMessageBox(_sessionDataModel.BaseSetting.ServerName,
                string.IsNullOrEmpty(msg) ? Resources.IDS_RDP_DISCONNECT_MSG_OTHERS : msg, ModalMsgBoxType.Common);
        }
    }
}
