using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Media3D;
using ChromeTabs;
using AlbeNix;
using common;
using solmetix.Common;
using common.IPC;
using common.Utilities;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Properties;
using solmetix.SrDataCh;
using solmetix.Sessions;
using solmetix.Utilities;
using solmetix.ViewModel;
using solmetix.DragDrop;
using solmetix.Communication;
using System.Windows.Controls;
using Microsoft.Web.WebView2.Wpf;
using System.Collections.Concurrent;
using System.Web;
using System.Net.Http;
using Microsoft.Web.WebView2.Core;
using System.Security.Policy;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource
    {
        /// <summary>
        /// For each stand-alone tab in the collection, first hides that window's warning bar and
        /// notification message, then shows one warning box for the given state, so two open tabs
        /// give two boxes. WeakWifi gets three buttons (hide for the session, run the diagnostic
        /// tool, OK) and BadPing gets two; any other state only hides the bars.
        /// </summary>
        private void ShowQIMessage(WarningBarState state)
        {
            var srTabArray = Tabs.GetTabCollection<IStandAloneWndModel>();
            foreach (var t in srTabArray)
            {
                if (t is IStandAloneWndModel ksib)
                {
                    if (ksib.ParentWindow is INonBlockingViewNotification inbvn)
                    {
                        inbvn.HideWarningBar();
                        inbvn.HideNotificationMessage();
                    }

                    // Each message is the unstable-connection header, then the specific cause on a
                    // "\n• " bullet line, then the check-network advice on its own line.
                    if (state == WarningBarState.WeakWifi)
                    {
                        ShowModalMessageBox(Resources.IDS_COMMON_WARNING,
                            Resources.IDS_QUALITY_INDICATOR_UNSTABLE_CONNECTION + "\n• " +
                            Resources.IDS_QUALITY_INDICATOR_WEAK_WIFI_SIGNAL + "\n" +
                            Resources.IDS_QUALITY_INDICATOR_CHECK_NETWORK,
                            ModalMsgBoxType.PoorNetwork, new[]
                            {
                                new KeyValuePair<string, Action<object>>(Consts.MB_PARAM_QI_DO_NOT_SHOW_AGAIN, (o) =>
                                {
                                    CLogger.LOG_INFO(ModuleName, "[QI] User chose to hide QI during the session");
                                    // Records the choice on the session's QI preferences rather
                                    // than on this box, so it outlasts the box being closed.
                                    SessionDataModel.Preference.QualityIndicatorSettings.HideUIUntilEndOfSession =
                                        true;
                                }),
                                new KeyValuePair<string, Action<object>>(Consts.MB_PARAM_QI_RUN_DIAGNOSTIC_TOOL,
                                    (o) =>
                                    {
                                        CLogger.LOG_INFO(ModuleName, "[QI] User launched diagnostic tool");
                                        
                                        // Launches the diagnostic process by its process id
                                        // directly from this box, whereas the
                                        // MB_PARAM_QI_RUN_DIAGNOSTIC_TOOL case in MessageBoxClick
                                        // goes through RunDiagnosticTool instead.
                                        SRProcess.Launch(SRProcess.APP_WINNETDIAG.PROC_ID);
                                    }),
                                new KeyValuePair<string, Action<object>>(Consts.MB_PARAM_QI_OK, (o) =>
                                {
                                    CLogger.LOG_INFO(ModuleName, "[QI] Weak wifi - close msg box");
                                })
                            });
                    }
                    else if (state == WarningBarState.BadPing)
                    {
                        // Bad-ping variant: same header and advice, but there is no
                        // diagnostic-tool button, only hide-for-session and OK.
                        ShowModalMessageBox(Resources.IDS_COMMON_WARNING,
                            Resources.IDS_QUALITY_INDICATOR_UNSTABLE_CONNECTION + "\n• " +
                            Resources.IDS_QUALITY_INDICATOR_POOR_INTERNET + "\n" +
                            Resources.IDS_QUALITY_INDICATOR_CHECK_NETWORK,
                            ModalMsgBoxType.PoorNetwork, new[]
                            {
                                new KeyValuePair<string, Action<object>>(Consts.MB_PARAM_QI_DO_NOT_SHOW_AGAIN, (o) =>
                                {
                                    CLogger.LOG_INFO(ModuleName, "[QI] User chose to hide QI during the session");
                                    SessionDataModel.Preference.QualityIndicatorSettings.HideUIUntilEndOfSession =
                                        true;
                                }),
                                new KeyValuePair<string, Action<object>>(Consts.MB_PARAM_QI_OK, (o) =>
                                {
                                    CLogger.LOG_INFO(ModuleName, "[QI] Bad ping - close msg box");
                                })
                            });
                    }
                }
            }
        }
        #region SosReboot
        /// <summary>
        /// The base handler runs first for every click, then the switch acts on the parameter.
        /// objReturn is the dialog's view model, and each case type-checks it, quietly doing
        /// nothing when the type does not match. Unknown parameters reach the default branch and do
        /// nothing further.
        /// </summary>
        protected override void MessageBoxClick(string param, object objReturn)
        {
            base.MessageBoxClick(param, objReturn);
            switch (param)
            {
                // Nothing beyond the base handler is needed for this parameter.
                case Consts.MB_PARAM_HIDE_CHAT_POPUP:
                    break;

                case Consts.MB_PARAM_CLOSE_WARNING_BAR:
                    // Closing the bar is reported as the Off state rather than just hiding the bar
                    // view.
                    NotifyWarningbarChanged(WarningBarState.Off);
                    break;

                case Consts.MB_PARAM_CLICK_WARNING_BAR:
                    // Reopens the QI box for whatever state is currently stored; with Off or any
                    // unhandled state the bars are hidden and no box appears.
                    ShowQIMessage(SessionDataModel.Preference.QualityIndicatorSettings.State);
                    break;

                case Consts.MB_PARAM_QI_RUN_DIAGNOSTIC_TOOL:
                    RunDiagnosticTool(SessionDataModel.BaseSetting.SrsUUID);
                    break;

                case Consts.MB_PARAM_ENTER_OSC_BY_CLIENT:
                    // Defaults to false when objReturn is not an OSCInputByViewModel, so a missing
                    // view model never saves credentials.
                    var isEnterOSCByClientSaveCredential = false;
                    if (objReturn is OSCInputByViewModel vmEnterOSCByClient)
                    {
                        isEnterOSCByClientSaveCredential = vmEnterOSCByClient.IsSaveCredential;
                    }

                    // Local entry (inputByRemote false) with remoteTabOnly true; on Windows this
                    // shows the credential dialog from ProcessOSCredential.
                    ProcessOSCredential(false, 0, isEnterOSCByClientSaveCredential, true);
                    break;

                case Consts.MB_PARAM_ENTER_OSC_BY_REMOTE:
                    var isEnterOSCByRemoteSaveCredential = false;
                    if (objReturn is OSCInputByViewModel vmEnterOSCByRemote)
                    {
                        isEnterOSCByRemoteSaveCredential = vmEnterOSCByRemote.IsSaveCredential;
                    }

                    // Remote entry (inputByRemote true): ProcessOSCredential skips the local
                    // dialog and packs whatever _sosOSCredential already holds, with
                    // askUserForCredentials sent as "1" for reboot.
                    ProcessOSCredential(true, 0, isEnterOSCByRemoteSaveCredential);
                    break;

                case Consts.MB_PARAM_PRINT_SCREEN_REMOTE:
                    if (objReturn is PrintScreenViewModel vmRemote)
                    {
                        // The first argument picks local (true) or remote (false) capture; the
                        // window message parameters come from the dialog's view model.
                        ProceedPrintScreen(false, vmRemote.WParam, vmRemote.LParam, vmRemote.IsSysMenu);
                    }

                    break;

                case Consts.MB_PARAM_PRINT_SCREEN_LOCAL:
                    if (objReturn is PrintScreenViewModel vmLocal)
                    {
                        ProceedPrintScreen(true, vmLocal.WParam, vmLocal.LParam, vmLocal.IsSysMenu);
                    }

                    break;

                case Consts.MB_PARAM_SHOW_TOOLBAR:
                    // Acts only on a TabRemote whose parent window supports notifications; other
                    // tab kinds ignore this click.
                    if (objReturn is OneButtonPanelViewModel vm)
                    {
                        if (Tabs.TryGetValue(vm.TabUIKey, out var tabInfo))
                        {
                            if (tabInfo.ViewModel is IStandAloneWndModel ksib)
                            {
                                if (ksib.ParentWindow is INonBlockingViewNotification inbvn)
                                {
                                    if (ksib is TabRemote ksibI)
                                    {
                                        inbvn.HideFloatingLayer(FloatingLayer.ShowToolbarButton.ToString());
                                        ksibI.OnShowToolbar();
                                        // The floating show-toolbar button is hidden before the
                                        // toolbar is shown; the new margin leaves the top edge at
                                        // 0 with 4 on the other sides.
                                        ksibI.VideoBorderMargin = new Thickness(4, 0, 4, 4);
                                    }
                                }
                            }
                        }
                    }

                    break;

                case Consts.MB_PARAM_RS_CHAT_MSG_ENTER:
                    if (objReturn is MessageInputDialogViewModel vmCM)
                    {
                        // Only the text length is logged, never the chat text itself.
                        CLogger.LOG_DEBUG(ModuleName, "[chat] send msg len:{0}", vmCM.InputText.Length);
                        _sessionCtrl?.SendChatMsg(vmCM.InputText);
                        // The input is cleared even when _sessionCtrl is null, in which case the
                        // message is not sent.
                        vmCM.InputText = "";
                    }
                    break;
                // Overwrite and skip are handled alike; each file transfer tab is told the
                // overwrite prompt has been answered.
                case Consts.MB_PARAM_FILE_OVERWRITTEN:
                case Consts.MB_PARAM_SKIP_FILE_OVERWRITTEN:
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVm) => tabVm.IndicateFileOverWritten());
                    break;
                case Consts.MB_PARAM_OK:
                    // Any click reported as MB_PARAM_OK reaches here, so every open file transfer
                    // tab is told to start its transfer.
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) => tabVM.StartTransfer());
                    break;
                case Consts.MB_PARAM_CANCEL:
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) => tabVM.StopTransferWhenFileOverwriteModalClose());
                    break;
                case Consts.MB_PARAM_CANCEL_FT:
                    {
                        // The confirmation is offered only when the click came from the progress
                        // dialog.
                        if (objReturn is not FTProgressDialogViewModel)
                        {
                            break;
                        }

                        var title = Resources.IDS_FILEMGR_MSG_ABORT_TITLE;
                        var content = Resources.IDS_FILEMGR_MSG_ABORT;

                        // Cancelling only asks for confirmation here; nothing is stopped unless OK
                        // is chosen in this second box.
                        ShowModalMessageBox(title, content, ModalMsgBoxType.OKCancel, new[]
                        {
                            new KeyValuePair<string, Action<object>>(Consts.MB_PARAM_OK,
                                (o) =>
                                {
                                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVm) =>
                                    {
                                        // The file overwritten modal msg box may be shown and closed before this popup modal msg box is closed.
                                        // If it happens, the file overwrite flag will not be cleared then so we have to call closing action to clear it,
                                        // otherwise the following file transfer after cancel/close/retry will not show file overwritten modal msg box.
                                        tabVm.ClearFileOverwriteFlagWhenFileOverwriteModalClose();

                                        // SendCancel runs on a separately started task so the
                                        // caller does not wait for it. The reason becomes Closed
                                        // when the progress dialog was closed by a closing
                                        // request, otherwise it is Canceled.
                                        new Task(() =>
                                        {
                                            var reason = FtCtrlMessage.AbortReason.Canceled;

                                            if (objReturn is FTProgressDialogViewModel vm && vm.CloseReason == WindowCloseReason.ClosingRequest)
                                            {
                                                reason = FtCtrlMessage.AbortReason.Closed;
                                            }
                                            
                                            tabVm.SendCancel(reason);
                                        }).Start();
                                        // Dragging is re-enabled right away, without waiting for
                                        // the cancel task to finish.
                                        tabVm.CannotDrag = false;
                                    });
                                })
                        });
                        break;
                    }
                case Consts.MB_PARAM_TRIAL_NOW:
                    {
                        var mmbVM = objReturn as ModalMsgBoxViewModel;

                        if (mmbVM == null)
                            break;

                        // Prepares the box for the request: the old error is cleared, the spinner
                        // is shown and both buttons are disabled so the request cannot be started
                        // twice.
                        mmbVM.InnerErrorMsgVisibility = System.Windows.Visibility.Collapsed;
                        mmbVM.InnerErrorMsg = "";

                        mmbVM.ImageInnerLoadingVisibility = System.Windows.Visibility.Visible;

                        mmbVM.ButtonInnerEnable = false;
                        mmbVM.Button2Enable = false;

                        // The trial request runs on the thread pool, and each UI change afterwards
                        // is marshalled back through the dispatcher.
                        Task.Run(() =>
                        {
                            var ret = IrisAPI.startTrial(SessionDataModel.BaseSetting.LoginInformation);

                            // Shared by both outcomes: it restores the spinner and buttons, then
                            // closes the modal message-box tab.
                            Action ModalMessageBoxClear = () =>
                            {
                                mmbVM.ImageInnerLoadingVisibility = System.Windows.Visibility.Collapsed;
                                mmbVM.ButtonInnerEnable = true;
                                mmbVM.Button2Enable = true;
                                Tabs.TryExecClose(Consts.MODAL_TAB_MODAL_MSG_BOX);
                            };
                            if (ret)
                            {
                                CurrentApp.Dispatcher.Invoke(() =>
                                {
                                    ModalMessageBoxClear();
                                    // Only a successful request changes the team privilege, and it
                                    // is set to TRIAL.
                                    SessionDataModel.TeamFeaturesInfo.Privilage = TeamPrivilege.TRIAL;
                                });
                            }
                            else
                            {
                                CurrentApp.Dispatcher.Invoke(() =>
                                {
                                    ModalMessageBoxClear();
                                    mmbVM.InnerErrorMsgVisibility = System.Windows.Visibility.Visible;
                                    // The error text is the last logged line in the NET category.
                                    // When that is empty, the generic trial error message is used
                                    // instead.
                                    mmbVM.InnerErrorMsg = CLogger.GetLastLoggedLineInCategory(nameof(CLogger.CATEGORY.NET));

                                    if (mmbVM.InnerErrorMsg == "")
                                    {
                                        mmbVM.InnerErrorMsg = Resources.IDS_TRIAL_COMMON_ERR_MSG;
                                    }
                                });
                            }
                        });
                        break;
                    }
                case Consts.MB_PARAM_TRIAL_CLOSE:
                    // Only tabs restricted to view-only mode react. A full-screen tab just leaves
                    // full screen and is not closed by this click; any other such tab asks its
                    // stand-alone window to close.
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                    {
                        if (tabVM.IsViewOnlyModeRestricted)
                        {
                            if (tabVM.IsFullScreen)
                            {
                                tabVM.SetFullScreenState(false);
                            }
                            else
                            {
                                tabVM.ParentWindow.StandAloneCloseRequest();
                            }
                        }
                    });
                    break;
                case Consts.MB_PARAM_SOS_AR_TEXT_SEND:
                    // Every remote tab gets the AR text button click, not only the focused one.
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.ClickArTextButton());
                    break;
                case Consts.MB_PARAM_RDP_FT_WARNING_MSG:
                    // Each file transfer tab skips the current directory and moves on to the next
                    // entry.
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) => tabVM.SkipDirAndGoNext());
                    break;
                case Consts.MB_PARAM_HIDE_CLIPBOARD_SYNC_ALERT:
                    // Hides the clipboard-sync text notification on every remote tab.
                    Tabs.IterateTabAndDo<TabRemote>((tabVM) => tabVM.IsTxtNotifyVisible = false);
                    break;
                default:
                    break;
            }
        }
        #endregion
        /*!
         * \fn DetermineShowRebootSwitchUI()
         * 
         * \brief This will determine whether we need to show the Reboot and Switch 
         * User menu options.
         */
        private void DetermineShowRebootSwitchUI()
        {
            // The menu is configured only for SOS sessions; other sessions leave it untouched.
            if (!SessionDataModel.BaseSetting.IsSos)
            {
                return;
            }

            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                // A null privilege value is passed as false. The last argument is true when remote
                // control is disabled or view-only mode is on.
                tabVM.SetSosRelatedMenu(SessionDataModel.BaseSetting.SrsDevType,
                    SessionDataModel.BaseSetting.IsSOSPrivileged.GetValueOrDefault(),
                    !SessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled || SessionDataModel.IsViewOnlyModeOn());
            });
        }

        #region SosReboot/SwitchUser/ReconnectAsAdmin
        /// <summary>
        /// Starts a reboot. The subscription is checked first, then Android agent support. The
        /// pending operation is recorded before any credential step, because ProcessOSCredential
        /// later decides from _lastRemoteOperation which command to send.
        /// </summary>
        private void ProcessSOSReboot(uint mode)
        {
            // Written as != true, so a null TeamFeaturesInfo counts as unsupported; either reboot
            // support at Max or SOS Plus support lets the reboot continue.
            if (SessionDataModel.TeamFeaturesInfo?.IsSupportSosReboot(TeamTypeCode.Max) != true
                && SessionDataModel.TeamFeaturesInfo?.IsSupportSosPlus() != true)
            {
                ShowModalMessageBox(Resources.IDS_MSG_REBOOT_TTL, Resources.IDS_MSG_REBOOT_WRONG_SUBSCRIPTION,
                    ModalMsgBoxType.Common);
                return;
            }
            
            // Android devices also need the ANDROID_SOS cloud capability on the login information.
            if (SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID &&
                !SessionDataModel.BaseSetting.LoginInformation.CloudCapabilityObj.IsFlagOn(CloudCapability.ANDROID_SOS))
            {
                ShowModalMessageBox(Resources.IDS_MSG_REBOOT_TTL, Resources.IDS_MSG_REBOOT_AGENT_NOT_SUPPORT,
                    ModalMsgBoxType.Common);
                return;
            }

            // Any mode other than REBOOT_MODE_SAFE_MODE is treated as a normal reboot.
            if (mode == REBOOT_MODE_SAFE_MODE)
                _lastRemoteOperation = RemoteOperation.SafeModeReboot;
            else
                _lastRemoteOperation = RemoteOperation.NormalReboot;

            if (SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS)
            {
                // Windows devices first choose how credentials are entered. Other device types go
                // straight to remote input, where ProcessOSCredential shows no local dialog
                // because that dialog is Windows-only.
                ShowOSCInputBy(SessionDataModel.BaseSetting.IsSOSPrivileged, SessionDataModel.BaseSetting.IsSosAutoLoginSet());
            }
            else
            {
                ProcessOSCredential(true);
            }
        }

        // return true if packing data is complete and send DATACH_CMMD_REBOOT is success, false we will stop continuous action.
        private bool PackAndSendRebootOSCInfo(int mode, string account, string password, string domain, bool inputByRemote, bool autoLogin)
        {
            if (_sessionCtrl == null)
                return false;

            if (SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS)
            {
                // Account and domain, but not the password, are kept in _sosOSCredential, which is
                // where the next ProcessOSCredential call starts from if credentials are asked for
                // again.
                _sosOSCredential.Account = account;
                _sosOSCredential.Domain = domain;
            }

            // The mode is sent as a decimal string and both flags as "1"/"0" strings. autoLogin
            // receives the save-credential choice passed on by ProcessOSCredential.
            var command = new JsonObject
            {
                ["command"] = DataChCommand.DATACH_CMMD_REBOOT,
                ["type"] = mode.ToString(),
                ["osAcct"] = account,
                ["osPwd"] = password,
                ["osDomain"] = domain,
                ["askUserForCredentials"] = inputByRemote ? "1" : "0",
                ["autoLogin"] = autoLogin? "1" : "0"
            }.ToJsonString();
            CLogger.LOG_DEBUG(ModuleName, "Send data command [{0}]", DataChCommand.DATACH_CMMD_REBOOT);

            // Only ERROR_SUCCESS counts as sent; any other result is logged and returns false.
            if (_sessionCtrl.SendDataChCommand(command) == ERROR_RESULT.ERROR_SUCCESS)
                return true;

            CLogger.LOG_ERR(ModuleName, "{0}[SOS] Send command failed!", _sessionDataModel.DumpLogPrefix);

            return false;
        }

        /// <summary>
        /// Starts switch-user, using the same subscription check as reboot but a switch-user
        /// message. It sends at once with empty credentials unless the device is Windows and the
        /// session is not privileged.
        /// </summary>
        private void ProcessSOSSwitchUser()
        {
            if (SessionDataModel.TeamFeaturesInfo?.IsSupportSosReboot(TeamTypeCode.Max) != true
                && SessionDataModel.TeamFeaturesInfo?.IsSupportSosPlus() != true)
            {
                ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_SWITCH_USER, string.Format(Resources.IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT, Resources.IDS_MSG_FEATURE_SWITCH_USER),
                    ModalMsgBoxType.Common);
                return;
            }

            if (SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS)
            {
                // GetValueOrDefault treats a null privilege as not privileged, so such sessions
                // record SwitchUser and are asked for credentials.
                if (!SessionDataModel.BaseSetting.IsSOSPrivileged.GetValueOrDefault())
                {
                    _lastRemoteOperation = RemoteOperation.SwitchUser;
                    ShowOSCInputBy(SessionDataModel.BaseSetting.IsSOSPrivileged, SessionDataModel.BaseSetting.IsSosAutoLoginSet(), true);
                }
                else
                {
                    // Privileged Windows sessions, and all other device types, send empty
                    // credentials with inputByRemote true, leaving sign-in to the remote side.
                    PackAndSendSosSwitchUser("", "", "", true);
                }
            }
            else
            {
                PackAndSendSosSwitchUser("", "", "", true);
            }
        }

        // return true if packing data is complete and send DATACH_CMMD_SOS_SWITCH_USER is success, false we will stop continuous action.
        private bool PackAndSendSosSwitchUser(string account, string password, string domain, bool inputByRemote)
        {
            if (_sessionCtrl == null)
                return false;

            if (SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS)
            {
                _sosOSCredential.Account = account;
                _sosOSCredential.Domain = domain;
            }

            var intInputByRemote = inputByRemote ? 1 : 0; // ask SOS to prompt sign-in msg on Windows

            // Unlike the reboot command, "type" here carries the remote-prompt flag rather than a
            // mode, and there is no auto-login field.
            var command = new JsonObject
            {
                ["command"] = DataChCommand.DATACH_CMMD_SOS_SWITCH_USER,
                ["type"] = intInputByRemote.ToString(),
                ["osAcct"] = account,
                ["osPwd"] = password,
                ["osDomain"] = domain,
            }.ToJsonString();
            CLogger.LOG_DEBUG(ModuleName, "[Switch user] Send data command [{0}]", DataChCommand.DATACH_CMMD_SOS_SWITCH_USER);

            if (_sessionCtrl.SendDataChCommand(command) == ERROR_RESULT.ERROR_SUCCESS)
                return true;

            CLogger.LOG_ERR(ModuleName, "{0}[SOS][Switch User] Send command failed!", _sessionDataModel.DumpLogPrefix);

            return false;
        }

        /// <summary>
        /// Runs asynchronously on the UI dispatcher, so it returns before any credential is
        /// collected or sent. err becomes the error shown in the dialog. saveCredentialBySrs is
        /// both the dialog's save state and the reboot autoLogin flag, and remoteTabOnly is
        /// forwarded to ShowOSCAsync.
        /// </summary>
        private void ProcessOSCredential(bool inputByRemote, int err = OSCERR_NONE, bool saveCredentialBySrs = false, bool remoteTabOnly = false)
        {
            CurrentApp.Dispatcher.BeginInvoke(
                new Func<Task>(async () =>
                {
                    // Note: Do not remove. It is too early to override sosOSCredential.ErrorType with OSCERR_NONE during login.
                    await Task.Delay(1000);

                    var loginSuccess = false;

                    var osc1_tb = _sosOSCredential;
                    osc1_tb.ErrorType = err;
                    // Saving is switched off in the dialog, but SaveCredential is still preset
                    // from the caller's choice.
                    osc1_tb.AllowSaveCredential = false; // do not need AllowSaveCredential enabled
                    osc1_tb.SaveCredential = saveCredentialBySrs;
                    osc1_tb.ComputerName = SessionDataModel.BaseSetting.ServerName;

                    // True only for normal or safe-mode reboot; ShowOSCAsync receives it together
                    // with isSPIDEntered.
                    bool reqReboot = (_lastRemoteOperation == RemoteOperation.NormalReboot || _lastRemoteOperation == RemoteOperation.SafeModeReboot);
                    bool isSPIDEntered = false;
                    // Remote side authentication failed and remote side request to enter OSC again
                    while (true)
                    {
                        // The dialog is shown only for local entry on Windows; in every other case
                        // loginSuccess stays false and the loop goes straight to the account
                        // check.
                        if (!inputByRemote && SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS)
                        {

                            // The password is cleared on every round, so a retry never starts with
                            // the previous password filled in.
                            osc1_tb.Password = "";

                            // Only admin is allowed to sign in.
                            osc1_tb.OnlyAdminPermitted = true;

                            // The dialog waits until a remote tab is ready, because that tab's
                            // keyboard hook has to be detached while the dialog is open.
                            var tabVM = await WaitForTheFirstRemoteTabReady();

                            TryKeyboardHookDelegate? fp = null;

                            // During SOS, keyboard hook on the remote tab might breaks windows key on the dialog box, so Left Win key is not accepted to focus password and nothing will happen after it is clicked.
                            fp = tabVM.KeyboardHook;
                            tabVM.KeyboardHook -= fp;

                            (loginSuccess, osc1_tb) = await ShowOSCAsync(osc1_tb, reqReboot, isSPIDEntered, remoteTabOnly);

                            // The same delegate removed above is attached again once the dialog
                            // has returned.
                            tabVM.KeyboardHook += fp;
                        }

                        if (loginSuccess)
                        {
                            // A true result from ShowOSCAsync ends the flow here, and no command
                            // is packed or sent.
                            return;
                        }
                        
                        // Check if the account is the same with host's logon account
                        if (osc1_tb.Account == SessionDataModel.BaseSetting.LoginInformation.Account)
                        {
                            osc1_tb.ErrorType = OSCERR_WRONG_PSWD;
                            isSPIDEntered = true;
                        }
                        else
                        {
                            break;
                        }
                    }

                    // A local-machine account is split up, so ".\name" becomes Account "name" with
                    // Domain ".".
                    if (osc1_tb.Account.StartsWith(@".\"))
                    {
                        osc1_tb.Account = osc1_tb.Account.Substring(2);
                        osc1_tb.Domain = ".";
                    }

                    //We need to parse and add a double backslash for the input strings.
                    osc1_tb.Account = osc1_tb.Account.Replace(@"\", @"\\");
                    // Each backslash is doubled before packing; for example an account of
                    // CORP\admin becomes CORP\\admin. The same is done to the password, the domain
                    // and the IP field.
                    osc1_tb.Password = osc1_tb.Password.Replace(@"\", @"\\");
                    osc1_tb.Domain = osc1_tb.Domain.Replace(@"\", @"\\");
                    osc1_tb.IP = osc1_tb.IP.Replace(@"\", @"\\");

                    // The pending operation chooses the command, and values outside these four
                    // cases send nothing.
                    switch (_lastRemoteOperation)
                    {
                        case RemoteOperation.NormalReboot:
                            PackAndSendRebootOSCInfo(REBOOT_MODE_NORMAL, osc1_tb.Account, osc1_tb.Password, osc1_tb.Domain, inputByRemote, saveCredentialBySrs);
                            break;
                        case RemoteOperation.SafeModeReboot:
                            PackAndSendRebootOSCInfo(REBOOT_MODE_SAFE_MODE, osc1_tb.Account, osc1_tb.Password, osc1_tb.Domain, inputByRemote, saveCredentialBySrs);
                            break;
                        case RemoteOperation.SwitchUser:
                            PackAndSendSosSwitchUser(osc1_tb.Account, osc1_tb.Password, osc1_tb.Domain, inputByRemote);
                            break;
                        case RemoteOperation.ReconnectAsAdmin:
                            PackAndSendSosReconnectAsAdmin(osc1_tb.Account, osc1_tb.Password, osc1_tb.Domain, inputByRemote);
                            break;
                    }
                }));
        }

        /// <summary>
        /// Asks for credentials again locally, with the given error code shown in the dialog.
        /// </summary>
        private void HandleSosAuthErrors(int err)
        {
            ProcessOSCredential(false, err);
        }

        /// <summary>
        /// Result of DATACH_CMMD_REBOOT
        /// </summary>
        /// <param name="retCode"></param>
        /// <param name="msg"></param>
        /// <param name="autoLoginAccount"></param>
        public void HandleDataChCommandResponseReboot(int retCode, string msg, string autoLoginAccount)
        {
            // The pending operation is logged as its integer value, alongside the remote return
            // code, message and auto-login account.
            CLogger.LOG_INFO(ModuleName, "{0} Reboot({1}) return code ({2})[{3}][{4}]", _sessionDataModel.DumpLogPrefix, (int)_lastRemoteOperation, retCode, msg, autoLoginAccount);

            // The four authentication-type codes map to credential errors, and each of them
            // reopens the credential prompt.
            if (retCode == REBOOT_CODE_OSERR_AUTH_FAILED)
            {
                HandleSosAuthErrors(OSCERR_WRONG_PSWD);
            }
            else if (retCode == REBOOT_CODE_OSERR_ADMIN_ONLY)
            {
                HandleSosAuthErrors(OSCERR_NEED_ADMIN_ACCT);
            }
            else if (retCode == REBOOT_CODE_OSERR_INPUT_INVALID)
            {
                HandleSosAuthErrors(OSCERR_EMPTY_INPUT);
            }
            else if (retCode == REBOOT_CODE_OSERR_SAME_SPID)
            {
                HandleSosAuthErrors(OSCERR_SAME_SPIDS);
            }
            else if (retCode == REBOOT_CODE_WINOSERR_CANT_REBOOT || retCode == REBOOT_CODE_WINOSERR_IN_WTS_SESSION || retCode == REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION)
            {
                string strErrMsg = Resources.IDS_MSG_REBOOT_GENERAL_ERROR;
                if (retCode == REBOOT_CODE_WINOSERR_IN_WTS_SESSION)
                {
                    strErrMsg = Resources.IDS_MSG_REBOOT_IN_TERMINAL_SESSION;
                }
                else if(retCode == REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION)
                {
                    strErrMsg = Resources.IDS_MSG_REBOOT_IN_PRELOGIN_SESSION;
                }
                ShowModalMessageBox(Resources.IDS_MSG_REBOOT_TTL, strErrMsg, ModalMsgBoxType.Common);
            }
            else if (retCode == REBOOT_CODE_NO_ERROR)
            {
            }
            else // UNDEF
            {
                // Codes not listed above are only logged, and nothing is shown to the user.
                CLogger.LOG_INFO(ModuleName, "{0} Undefined return code ({1})[{2}]", _sessionDataModel.DumpLogPrefix, retCode, msg);
            }
        }

        /// <summary>
        /// Result of DATACH_CMMD_SOS_SWITCH_USER
        /// </summary>
        /// <param name="retCode"></param>
        /// <param name="msg"></param>
        public void HandleDataChCommandResponseSwitchUser(int retCode, string msg)
        {
            CLogger.LOG_INFO(ModuleName, "{0} Switch user return code ({1})[{2}]", _sessionDataModel.DumpLogPrefix, retCode, msg);
            // Mirrors the reboot handler, with two differences. A terminal-session failure shows a
            // formatted "not allowed in RDP" message, and a can't-switch failure shows the remote
            // message when there is one.
            switch (retCode)
            {
                case SwitchResult.REBOOT_CODE_OSERR_AUTH_FAILED:
                    {
                        HandleSosAuthErrors(OSCERR_WRONG_PSWD);
                        break;
                    }
                case SwitchResult.REBOOT_CODE_OSERR_ADMIN_ONLY:
                    {
                        HandleSosAuthErrors(OSCERR_NEED_ADMIN_ACCT);
                        break;
                    }
                case SwitchResult.REBOOT_CODE_WINOSERR_IN_WTS_SESSION:
                    {
                        string strErrMsg = string.Format(Resources.IDS_MSG_FEATURE_NOT_ALLOW_IN_RDP_FMT, Resources.IDS_MSG_FEATURE_SWITCH_USER);
                        ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_SWITCH_USER, strErrMsg, ModalMsgBoxType.Common);
                        break;
                    }
                case SwitchResult.REBOOT_CODE_OSERR_INPUT_INVALID:
                    {
                        HandleSosAuthErrors(OSCERR_EMPTY_INPUT);
                        break;
                    }
                case SwitchResult.REBOOT_CODE_OSERR_SAME_SPID:
                    {
                        HandleSosAuthErrors(OSCERR_SAME_SPIDS);
                        break;
                    }
                case SwitchResult.REBOOT_CODE_WINOSERR_CANT_SWITCH:
                    {
                        if (string.IsNullOrEmpty(msg))
                        {
                            // With no message from the remote side, a general error is shown with
                            // an inline link to a support article.
                            ShowModalMessageBoxWithHyperlinkInline(Resources.IDS_TOOLBAR_ACT_SWITCH_USER, Resources.IDS_MSG_SWITCH_USER_GENERAL_ERROR, Resources.IDS_COMMON_SUPPORT_ARTICLE, Consts.URL_SELRONO_SOS_SWITCH_USER);
                        }
                        else
                        {
                            ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_SWITCH_USER, msg, ModalMsgBoxType.Common);
                        }

                        break;
                    }
                case SwitchResult.REBOOT_CODE_NO_ERROR:
                    {
                        break;
                    }
                default:
                    {
                        // Undefined codes are only logged, and no box is shown.
                        CLogger.LOG_INFO(ModuleName, "{0}[ReconnectAdAdmin] Undefined return code ({1})[{2}]", _sessionDataModel.DumpLogPrefix, retCode, msg);
                        break;
                    }
            }
        }

        private void ProcessSOSReconnectAsAdmin()
        {
            // Three outcomes: null privilege shows an upgrade message, false asks for credentials,
            // and true does nothing.
            if (SessionDataModel.BaseSetting.IsSOSPrivileged is null)
            {
                ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_RECONNECT_AS_ADMIN, Resources.IDS_AUTH_SOS_ELEVATE_UPGRADE_SRS, ModalMsgBoxType.Common);
            }
            else if (SessionDataModel.BaseSetting.IsSOSPrivileged == false)
            {
                
                _lastRemoteOperation = RemoteOperation.ReconnectAsAdmin;
                // The pending operation is recorded first so that ProcessOSCredential packs an
                // elevate-privilege command; false is passed explicitly as the privilege argument.
                ShowOSCInputBy(false, SessionDataModel.BaseSetting.IsSosAutoLoginSet(), true);
            }
        }

        // return true if packing data is complete and send DATACH_CMMD_SOS_ELEVATE_PRIVILEGE is success, false we will stop continuous action.
        private bool PackAndSendSosReconnectAsAdmin(string account, string password, string domain, bool inputByRemote)
        {
            if (_sessionCtrl == null)
                return false;

            if (SessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS)
            {
                // As in the other pack methods, account and domain are kept for a later prompt on
                // Windows.
                _sosOSCredential.Account = account;
                _sosOSCredential.Domain = domain;
            }

            var intInputByRemote = inputByRemote ? 1 : 0; 
            
            // Same layout as the switch-user command, with "type" carrying the remote-prompt flag.
            var command = new JsonObject
            {
                ["command"] = DataChCommand.DATACH_CMMD_SOS_ELEVATE_PRIVILEGE,
                ["type"] = intInputByRemote.ToString(),
                ["osAcct"] = account,
                ["osPwd"] = password,
                ["osDomain"] = domain,
            }.ToJsonString();
            CLogger.LOG_DEBUG(ModuleName, "[ReconnectAsAdmin] Send data command [{0}]", DataChCommand.DATACH_CMMD_SOS_ELEVATE_PRIVILEGE);

            // Returns true only on ERROR_SUCCESS; any failure is logged with the session's dump
            // prefix.
            if (_sessionCtrl.SendDataChCommand(command) == ERROR_RESULT.ERROR_SUCCESS)
                return true;

            CLogger.LOG_ERR(ModuleName, "{0}[SOS][ReconnectAsAdmin] Send command failed!", _sessionDataModel.DumpLogPrefix);

            return false;
        }

        #endregion SosReboot/SwitchUser/ReconnectAsAdmin

        /// <summary>
        /// Runs the diagnostic tool for the computer of the key, this session's (SrsUUID, which
        /// RequestRunDiagnostic sends): the hub starts it.
        /// </summary>
        private void RunDiagnosticTool(string serverKey)
        {
            // Delegates entirely to RequestRunDiagnostic. The QI box's own diagnostic button
            // instead launches the local diagnostic process directly.
            RequestRunDiagnostic();
        }
    }
}
