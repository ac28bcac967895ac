/*
 * Runs a file-transfer session for the tabs that show it. It reacts to session-state changes, UI
 * commands, message-box results and FTC messages from the session control. When the session
 * reaches the in-session state, a file manager from the session control is wired into every
 * file-transfer tab, along with one shared transfer helper that also draws progress into a dialog
 * opened by the ShowFTProgress command. For SSH backends the session runs as SFTP through an SSH
 * session control, and FTC messages go to an SSH flow controller that asks for OS credentials and
 * reports login results through HandleSSHNotify. Credential prompts run on the UI dispatcher and
 * are awaited, and the answer comes back as a cancel flag plus the credential entered.
 */
using solmetix.Components;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Communication;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    /// <summary>
    /// Also serves as the off-session listener registered on the session control in StartSession,
    /// and as the listener handed to the SSH flow controller in OnReceiveFTC.
    /// </summary>
    public class FileTransferTask: CommonSessionTask, ILogSource, Sessions.IOffSessionCtrlListener, Sessions.ISSHFlowControllListener
    {
        /// <summary>
        /// Layer name given to the progress dialog when it is shown; HideFTProgress uses the same
        /// name to remove it, so the two must match.
        /// </summary>
        private const string LayerNameProgressDialog = "FTProgress";

        /// <summary>
        /// Obtained from the session control each time the in-session state is reached, and then
        /// shared with every file-transfer tab and with the transfer helper.
        /// </summary>
        private Sessions.FTC.FileManager _fileManager;
        /// <summary>
        /// Created on the first FTC message of an SSH session, and reset to null by StartSession
        /// when the SSH session was already established, so the next message builds a fresh one.
        /// </summary>
        private Sessions.SSHFlowController _sshFlowController;
        /// <summary>
        /// One helper for the whole task. Every file-transfer tab receives this same instance, and
        /// it reports progress to the dialog set through SetProgressUIRenderer.
        /// </summary>
        private Sessions.FTC.FileTransferHelper _fileTransferHelper = new Sessions.FTC.FileTransferHelper();

        public FileTransferTask(App app = null): base(app)
        {
            // Starts as a file session; StartSession switches it to SFTP when the backend is SSH.
            this.SessionType = Iris.SessionTypeDefs.File;
            _sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileManager = true;
        }

        public override string ModuleName
        {
            get
            {
                return "FT task";
            }
        }

        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            base.OnReceiveRaw(tag, data, bytesReceived, socketId);
        }

        /// <summary>
        /// The base runs first. The minimum window size is sent only when the node carries
        /// "Response" equal to 0. A missing field leaves response at -1, so nothing is sent.
        /// </summary>
        protected override void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            base.OnUIUpdated(info, jNode);
            int response = -1; // unknown
            if (jNode["Response"] != null)
                response = jNode["Response"].GetValue<int>();

            if (response == 0)
            {
                // Update min window width for FT app
                UIDataSync(info.ViewModel.UIKey, new Dictionary<string, object>
                {
                    { "MinWinWidth", MIN_WINDOW_WIDTH },
                    { "MinWinHeight", MIN_WINDOW_HEIGHT },
                });
            }
        }

        protected override void ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
        {
            base.ExecuteCommandAction(cmd, info, jNode);
            // This check only logs; the command switch below still runs for any view model.
            if (!(info.ViewModel is TabFileTransfer))
                CLogger.LOG_ERR(ModuleName, "Not TabFileTransfer!!!");

            switch (cmd)
            {
                case "ToolbarDisConn":
                    break;

                case "ShowFTProgress":
                    FTProgressDialogViewModel ftpdVM = new FTProgressDialogViewModel();
                    ftpdVM.LayerName = LayerNameProgressDialog;
                    // Falls back to true (download) when there is no helper.
                    ftpdVM.IsDownload = _fileTransferHelper?.IsDownload ?? true;
                    ftpdVM.MessageBoxClick += MessageBoxClick;
                    // The dialog is not closed by a click on it. It goes away through
                    // HideFTProgress, which uses the layer name, or when the CancelFT confirmation
                    // dismisses it.
                    ftpdVM.CloseUponClick = false;
                    // The helper draws transfer progress into this view model from now on.
                    _fileTransferHelper?.SetProgressUIRenderer(ftpdVM);

                    // The same view model is shown in the parent window of every file-transfer tab
                    // whose window supports notifications.
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                    {
                        if (tabVM?.ParentWindow is INotification iNoti)
                        {
                            iNoti.ShowNotification(
                                NotificationType.FullPageWithTranslucentBackground,
                                ftpdVM);
                        }
                    });
                    break;

                case "HideFTProgress":
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                    {
                        if (tabVM?.ParentWindow is INotification iNoti)
                        {
                            iNoti.HideNotification(LayerNameProgressDialog);
                        }
                    });

                    break;
            }
        }

        public override void OnUpdateSessionState(Sessions.SESSION_STATE state, int extCode = 0, bool refreshSrsList = false)
        {
            // When true, the base class's handling of this state is skipped. The second switch
            // below runs whatever its value.
            bool handled = false;

            switch (state)
            {
                case Sessions.SESSION_STATE.STATE_ERROR:
                    CLogger.LOG_ERR(ModuleName, $"Session disconnected. Exit code:{extCode}");
                    // An error ends any reconnect attempt, so its loading view is removed and the
                    // flag is cleared.
                    if (IsReconnecting)
                    {
                        HideLoadingView();
                        IsReconnecting = false;
                    }
                    string uiKey = "";
                    string errMessage = string.Empty;
                    switch((Common.ERROR_RESULT)extCode)
                    {
                        case Common.ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT:
                        // Only these two exit codes build a user message here. Other error codes
                        // just get the log line above and the reconnect reset.
                        case Common.ERROR_RESULT.ERROR_PROBE_NON_ACITVE_SRS:
                            // (Transparent FT) The SSH connection is gone or the streamer is not active
                            if (_sessionDataModel.BaseSetting.SrsType == 3)
                            {
                                // SOS
                                errMessage = string.Format("{0} ({1})", Properties.Resources.IDS_MAKE_SURE_STREAMER_RUNNING_SOS, extCode);
                            } else
                            {
                                // The text becomes "message (code)". For example, exit code 7
                                // gives "<streamer text> (7)".
                                errMessage = string.Format("{0} ({1})", StringSources.IDS_MAKE_SURE_STREAMER_RUNNING, extCode);
                            }
                            // The error is written into the first tab's file log once that tab is
                            // ready, waiting up to the 500 value passed here, and the tab is then
                            // told the session closed.
                            Tabs.ExecuteAfterFirstTabReady((tabVM) =>
                            {
                                if (tabVM != null)
                                    uiKey = tabVM.UIKey;

                                errMessage += "\n{0}";
                                if (tabVM is TabFileTransfer tabFT)
                                {
                                    HideLoadingView();
                                    tabFT.AddFileRecord(TabFileTransfer.FileLogType.error, errMessage);
                                    tabFT.SessionClosed(this);
                                    handled = true;
                                }
                            }, 500);
                            
                            break;
                    }
                    break;

                case Sessions.SESSION_STATE.STATE_IN_SESSION:
                    // For SSH backends the in-session state is handled entirely here, and the base
                    // class is not called for it.
                    if (_sessionDataModel.BaseSetting.BeSrsType == BackendSrsType.SSH)
                    {
                        // The first check point of auth OS for user when SSH session succeeds
                        handled = true;

                        // Swaps the status flags: IN_SESSION is cleared and SSH_ESTABLISHED is
                        // set. StartSession and OnRequestOSCredentialAsync later read
                        // SSH_ESTABLISHED to decide whether to show the connecting overlay and
                        // whether to bring the window to front.
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)IRIS_SESSION_STATUS.SESSION_STATUS_IN_SESSION, false);
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)IRIS_SESSION_STATUS.SESSION_STATUS_SSH_ESTABLISHED, true);
                        if (!_sessionDataModel.Preference.AllowUpdatingDimension)
                            _sessionDataModel.Preference.AllowUpdatingDimension = true;

                        IsReconnecting = false;
                        // Every file-transfer tab gets the same file manager and helper. Callbacks
                        // from the file manager go to the handler of the last tab iterated,
                        // because each pass overwrites OnFMCallback.
                        _fileManager = SessionControl.AssignFileMgr();

                        Tabs.IterateTabAndDo<TabFileTransfer>((t) =>
                        {
                            _fileManager.OnFMCallback = t.OnHandleFileManager;
                            t.FileMgr = _fileManager;
                            _fileTransferHelper.SetFileManager(_fileManager);
                            _fileTransferHelper.SetTaskManager(SessionControl.FTCTaskManager);
                            t.SetFileTransferHelper(_fileTransferHelper);
                        });
                    }
                    break;
            }

            if (!handled)
                base.OnUpdateSessionState(state, extCode, refreshSrsList);

            switch (state)
            {
                case Sessions.SESSION_STATE.STATE_PRECONNECT:
                    // When a connection is starting, the first file-transfer tab logs a start-up
                    // status line.
                    if (Tabs.FindFirst<TabFileTransfer>(out var ftTabVM))
                    {
                        ftTabVM.AddFileRecord(TabFileTransfer.FileLogType.info, Properties.Resources.IDS_STATUS_SYS_START);
                    }
                    break;

                // This runs for every backend once the state is in session, SSH included, so the
                // file manager is assigned and wired into the tabs here too.
                case Sessions.SESSION_STATE.STATE_IN_SESSION:
                    _fileManager = SessionControl.AssignFileMgr();

                    Tabs.IterateTabAndDo<TabFileTransfer>((t) =>
                    {
                        _fileManager.OnFMCallback = t.OnHandleFileManager;
                        t.FileMgr = _fileManager;
                        _fileTransferHelper.SetFileManager(_fileManager);
                        _fileTransferHelper.SetTaskManager(SessionControl.FTCTaskManager);
                        t.SetFileTransferHelper(_fileTransferHelper);
                    });

                    break;

                case Sessions.SESSION_STATE.STATE_CLOSE:
                    // Queued onto the WPF dispatcher, so the tabs are updated on the UI thread
                    // whichever thread reported the close.
                    System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => {
                        Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                        {
                            tabVM.AddFileRecord(TabFileTransfer.FileLogType.error, Properties.Resources.IDS_ERR_CONNECTION_LOST);
                            tabVM.SessionClosed(this);
                        });
                    }));
                    break;
            }
        }

        /// <summary>
        /// Turns the first-tab-ready callback into an awaitable. The callback prompts for the
        /// credential and updates the tab, then completes tcs. The values it captured are returned
        /// only after that.
        /// </summary>
        public override async Task<(bool, Sessions.OSCredential)> OnRequestOSCredentialAsync(Sessions.OSCredential credential)
        {
            var isCancel = false;
            var newCredential = credential;

            var tcs = new TaskCompletionSource<bool>();

            Tabs.ExecuteAfterFirstTabReady(async (tabVM) =>
            {
                credential.SessionType = SessionType;
                // The window is brought to front only before the SSH session is first established,
                // that is, at the first login prompt rather than on later prompts.
                if (tabVM != null && !_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)IRIS_SESSION_STATUS.SESSION_STATUS_SSH_ESTABLISHED))
                    RequestSetWindowState(tabVM.UIKey, WinState.BringToFront);

                (isCancel, newCredential) = await RequestOSCredentialAsync(credential);

                // A cancel logs an authentication failure and closes the tab's session. The flow
                // does not stop here: the account name is still set and the cancel flag is
                // returned.
                if (isCancel)
                {
                    if (tabVM is TabFileTransfer tabFT)
                    {
                        HideLoadingView();
                        tabFT.AddFileRecord(TabFileTransfer.FileLogType.error, Properties.Resources.IDS_ERR_AUTH_FAIL);
                        tabFT.SessionClosed(this);
                    }
                }

                if (tabVM is TabFileTransfer tp)
                {
                    tp.OSCAccountName = string.IsNullOrEmpty(newCredential.Domain)
                        ? newCredential.Account
                        : newCredential.Domain + "\\" + newCredential.Account;
                }

                // Releases the await below. If the callback never runs, OnRequestOSCredentialAsync
                // does not return.
                tcs.TrySetResult(true);

            }, 500);

            await tcs.Task;

            return (isCancel, newCredential);
        }

        public override void OnReceiveFTC(string jsonString, byte[] dataBuffer, int dataLen)
        {
            CLogger.LOG_DEBUG(ModuleName, "ftc:{0}", jsonString);
            // For SSH backends, every FTC message is consumed here and never reaches the base
            // class. For other backends, messages go straight to the base.
            if (_sessionDataModel.BaseSetting.BeSrsType == BackendSrsType.SSH)
            {
                // SSH
                if (_sshFlowController == null)
                {
                    // The flow controller is created lazily on the first SSH FTC message.
                    // HandleSSHNotify depends on it being set before it is called from here.
                    _sshFlowController = new Sessions.SSHFlowController(SessionControl as Sessions.SSHSessionCtrl, _sessionDataModel, this);
                }

                JalbeLio.FTCJsonInfo info = new JalbeLio.FTCJsonInfo(jsonString);
                switch (info.Request)
                {
                    case "sshOSC":
                        _sshFlowController.HandleOSCRequest(info);
                        break;

                    case "sshNotify":
                        HandleSSHNotify(info);
                        break;

                    case "sshHostVerify":
                        // Host-verify and output requests are received but deliberately get no
                        // action.
                        break;

                    case "sshOutput":
                        break;
                }
                return;
            }
            base.OnReceiveFTC(jsonString, dataBuffer, dataLen);
        }

        public override void OnPageLoaded(ITabBase tabBase)
        {
            base.OnPageLoaded(tabBase);
            UpdateTabTitle(tabBase);
            SetTabIcon(tabBase.UIKey, TabIconId.SessionFile, true);
        }

        /// <summary>
        /// Each branch routes the clicked box's result to the matching task completion source on
        /// every file-transfer tab. A tab's source is completed only while still pending, so a
        /// second click does not overwrite an answer. The base handler then runs for every param.
        /// </summary>
        protected override void MessageBoxClick(string param, object objReturn)
        {
            switch (param)
            {
                case "FileOverwritten":
                case "SkipFileOverwritten":
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                    {
                        if (objReturn is ModalMsgBoxViewModel vm)
                        {
                            if (tabVM.MessageBoxCompletionSource?.Task.IsCompleted == false)
                            {
                                // The result pairs the clicked param with the box's check state,
                                // for example ("SkipFileOverwritten", true).
                                tabVM.MessageBoxCompletionSource?.TrySetResult((param, vm.IsChecked));
                            }
                        }
                    });

                    break;

                case "OK":
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                    {
                        if (objReturn is ModalMsgBoxViewModel vm)
                        {
                            if (tabVM.GenericMessageBoxCompletionSource?.Task.IsCompleted == false)
                            {
                                tabVM.GenericMessageBoxCompletionSource?.TrySetResult((param, vm));
                            }
                        }
                    });

                    break;

                case "Cancel":
                    Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                    {
                        if (objReturn is ModalMsgBoxViewModel vm)
                        {
                            if (tabVM.GenericMessageBoxCompletionSource?.Task.IsCompleted == false)
                            {
                                tabVM.GenericMessageBoxCompletionSource?.TrySetResult((param, vm));
                            }
                        }
                    });

                    break;

                // Cancelling a transfer asks for confirmation first. The transfer is aborted only
                // from the OK action, which also dismisses the progress dialog in each tab's
                // window.
                case "CancelFT":

                    if (objReturn is FTProgressDialogViewModel)
                    {
                        string title = Properties.Resources.IDS_FILEMGR_MSG_ABORT_TITLE;
                        string message = Properties.Resources.IDS_FILEMGR_MSG_ABORT;

                        ShowModalMessageBox(title, message, ModalMsgBoxType.OKCancel,
                            new KeyValuePair<string, Action<object>>[] { new KeyValuePair<string, Action<object>>("OK", new Action<object>((o) =>
                        {
                            Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                            {
                                if (tabVM?.ParentWindow is IBlockingViewNotification iNoti)
                                {
                                    iNoti.DismissModalMessageBox(objReturn);
                                }
                            });

                            _fileTransferHelper?.Abort();

                        })) }, null);
                    }
                    break;
            }

            base.MessageBoxClick(param, objReturn);
        }

        /// <summary>
        /// Builds the auth-info JSON for the remote side. Streamer info is imported first when the
        /// session control has it.
        /// </summary>
        public string OnGetFeatureJsonAuthInfo()
        {
            if (SessionControl.GetStreamerInfo(out StreamerInfo info))
            {
                CLogger.LOG_INFO(ModuleName, "Import srs info");
                _sessionDataModel.ImportSrsInfo(info);
            }

            var authInfo = new JalbeLio.RemoteAuthInfoJson();
            authInfo.LanguageCode = CultureInfo.CurrentCulture.Name;
            // The flag is inverted: "0" when the policy shows file bubbles, and "1" when it hides
            // them.
            authInfo.HideBubble = _sessionDataModel.PolicySrc.UIControl.ShowFileBubble ? "0" : "1";

            // Lower-case hex with no prefix. A missing notification object gives "0", and 255
            // would give "ff".
            uint notificationInfo = _sessionDataModel.BaseSetting.SessionNotificationInfo?.OutputUInt() ?? 0;
            authInfo.SessionNotification = notificationInfo.ToString("x");
            bool suppSessionDiag = _sessionDataModel.BaseSetting.LoginInformation.CloudCapabilityObj.IsFlagOn(
                (uint)CloudServiceApi.GetCapDef.CloudServiceCap_SupportSessionDiagnostic);

            // The file-manager bit is always set. Session-diagnostic and session-permission bits
            // are added only when the cloud capability allows diagnostics, and the permission bit
            // additionally needs a non-empty permission hex, which is copied into the JSON as
            // well.
            uint feature = (uint)CloudServiceApi.GetZTACapDef.ZTACapSessionShownFlags_FileMgr; // note: This flag MUST present

            if (suppSessionDiag)
            {
                feature |= (uint)CloudServiceApi.GetZTACapDef.ZTACapSessionShownFlags_SessionDiagTool;
                if (!string.IsNullOrEmpty(_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionHex))
                {
                    authInfo.SessionPermission = _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionHex;
                    feature |= (uint)CloudServiceApi.GetZTACapDef.ShareCommand_FeatureSessionPermEnabled;
                }
            }

            // These two bits are set in every case, whatever the capabilities are.
            feature |= (uint)CloudServiceApi.GetZTACapDef.ShareCommand_SupportRestrictOSAdmin;
            feature |= (uint)CloudServiceApi.GetZTACapDef.ShareCommand_ClientSupportKVMSwitch;

            authInfo.FeatureOp = feature.ToString("x");
            return authInfo.ToJsonString();
        }

        /// <summary>
        /// Returns true for every command. For close commands, the closing itself is routed through
        /// ConfirmCloseTab.
        /// </summary>
        protected override bool GetPermission(ITabBase tabVM, string cmd)
        {
            bool canDispatch = true;

            if ( cmd == "closetab" || cmd == "CloseWindow" )
            {
                // The tab asks for confirmation if a transfer is in progress, and closes directly
                // otherwise; closing the window does so for each file-transfer tab.
                if (cmd == "closetab" && tabVM is TabFileTransfer ftTab)
                {
                    ConfirmCloseTab(ftTab);
                }
                else
                {
                    // Reached for CloseWindow, and also for closetab when the tab is not a
                    // file-transfer tab. In both cases every file-transfer tab is checked.
                    Tabs.IterateTabAndDo<TabFileTransfer>(ConfirmCloseTab);
                }
            }

            return canDispatch;
        }

        protected override void StartSession(bool setPos)
        {
            // Precondition: the session must be in STATE_CLOSE. Any other state logs an error and
            // nothing connects.
            if (_sessionDataModel.SessionState != Sessions.SESSION_STATE.STATE_CLOSE)
            {
                CLogger.LOG_ERR(ModuleName, " Cannot start connecting because session hasn't been closed({0})",
                    _sessionDataModel.SessionState);
                return;
            }

            // An SSH computer's files go over SFTP.
            if (_sessionDataModel.BaseSetting.BeSrsType == BackendSrsType.SSH)
            {
                SessionType = Iris.SessionTypeDefs.SFTP;
            }

            // Only the SFTP type takes the SSH path below. Every other type uses the normal
            // session-control setup.
            string multiSessionType = GetMultiSessionType(SessionType);

            if (multiSessionType == "sftp")
            {
                // The SFTP path copies the session environment, tags it with the multi-session
                // type and forces a relay connection before building the SSH session control from
                // it.
                _sessionDataModel.OutputSessionEnvData(out Sessions.SessionEnvData data);

                data.MultiSessionType = multiSessionType;

                data._Settings.ForceRelayConnect = true;

                SessionControl = new Sessions.SSHSessionCtrl(_sessionDataModel.BaseSetting.SrsUUID, data, this);
                Sessions.IOffSessionCtrlListener iosc_listener = this as Sessions.IOffSessionCtrlListener;
                if (iosc_listener != null)
                    SessionControl.RegisterOffSessionListener(iosc_listener);

                Tabs.ExecuteAfterFirstTabReady((tabVM) =>
                {
                    if (tabVM is TabFileTransfer t)
                    {
                        // The action that launches a remote session is hidden from the SFTP tab's
                        // tool menu when that item exists.
                        ToolMenuItem item = ToolMenuItem.FindWithAction(t.ToolMenu, "URILaunchRemoteSession");
                        if (item != null)
                        {
                            item.IsVisible = Visibility.Collapsed;
                        }
                    }

                    CLogger.LOG_INFO(ModuleName, string.Format("Starting session type:{0}, BE srs type:{1}, established:{2}",
                        (int)SessionType,
                        (int)_sessionDataModel.BaseSetting.BeSrsType,
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)IRIS_SESSION_STATUS.SESSION_STATUS_SSH_ESTABLISHED)));

                    // A session that was already established before is reconnecting. The old flow
                    // controller is dropped so OnReceiveFTC builds a fresh one, and a connecting
                    // overlay is shown.
                    if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)IRIS_SESSION_STATUS.SESSION_STATUS_SSH_ESTABLISHED))
                    {
                        _sshFlowController = null;
                        ShowNotificationView(Properties.Resources.IDS_CONNECTING, 0, AnimationViewIconType.Loading);
                    }

                    // The connection starts only after the first tab is ready, so the UI updates
                    // above have a tab to act on.
                    SessionControl.ConnectServer();
                }, 100);
                return;
            }

            // On the normal path, a session already marked established is passed to
            // InitSessionControl as such and also shows the connecting overlay before connecting.
            bool establish = false;
            // Normal flow
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)IRIS_SESSION_STATUS.SESSION_STATUS_SSH_ESTABLISHED))
            {
                establish = true;
            }

            InitSessionControl(establish);
            Sessions.IOffSessionCtrlListener iosc_listener2 = this as Sessions.IOffSessionCtrlListener;
            if (iosc_listener2 != null)
                SessionControl.RegisterOffSessionListener(iosc_listener2);

            Tabs.ExecuteAfterFirstTabReady((tabVM) =>
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)IRIS_SESSION_STATUS.SESSION_STATUS_SSH_ESTABLISHED))
                {
                    ShowNotificationView(Properties.Resources.IDS_CONNECTING, 0, AnimationViewIconType.Loading);
                }

                SessionControl.ConnectServer();
            }, 100);
        }

        protected override bool SwitchTheme(Iris.ThemeMode mode)
        {
            // Returns false without any work when the theme is unchanged. File records are
            // reloaded only when the base switch reports success.
            if (_sessionDataModel.BaseSetting.Theme == mode)
            {
                return false;
            }

            var result = base.SwitchTheme(mode);
            if (result)
            {
                Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                {
                    tabVM.ReloadFileRecord();
                });
            }

            return result;
        }

        #region OSD
        /// <summary>
        /// Handles login results reported by SSH. Type 0 is success, type 1 is failure with a code,
        /// and any other type is only logged.
        /// </summary>
        public void HandleSSHNotify(JalbeLio.FTCJsonInfo info)
        {
            if (info.Request != "sshNotify")
                return;

            if (info.Type == 0)
            {
                // LoginSuccess
                _sessionDataModel.SessionState = Sessions.SESSION_STATE.STATE_IN_SESSION;
                HideLoadingView();
                // SessionStarted is raised on the first tab once it is ready.
                Tabs.ExecuteAfterFirstTabReady((tabVM) =>
                {
                    if (tabVM is TabCommonSession tp)
                    {
                        tp.SessionStarted?.Invoke(this);
                    }
                }, 500);

                _sshFlowController.HasLoggedIn = true;

                if (Tabs.FindFirst<ITabBase>(out var tabBase))
                {
                    UpdateTabTitle(tabBase);
                }

                if (SessionControl is Sessions.SSHSessionCtrl sshsc && sshsc.ProtocolWrapper != null)
                {
                    // After a successful login, the credential list packed by the protocol wrapper
                    // is stored in preferences and saved. RequestOSCredential reloads it from
                    // there into the credential list of the next prompt.
                    JsonNode OSCNode = sshsc.ProtocolWrapper.PackRegOSCInfo();
                    if (OSCNode != null)
                    {
                        _sessionDataModel.Preference.SSHOSCJsonInfo = OSCNode.ToJsonString();
                        _sessionDataModel.Preference.SaveSSHOSCredential();
                    }
                }

                CLogger.LOG_INFO(ModuleName, " Login successfully");
            }
            else if (info.Type == 1)
            {
                // A missing code becomes 0 and falls to the default case. The message reads
                // "text(code)"; for example, "Denied" with code 5 gives "Denied(5)".
                var code = info.Code ?? 0;
                var msg = String.Format("{0}({1})", info.Message, info.Code);
                CLogger.LOG_ERR(ModuleName, "notify error:{0}", msg);

                // The error is stored on the flow controller before the branch below picks how it
                // is handled.
                _sshFlowController.HasLoggedIn = false;
                _sshFlowController.ErrorCode = code;
                _sshFlowController.ErrorMsg = info.Message;

                switch (code)
                {
                    case 196610:
                    case 196611:
                    case 196612:
                    case 200708:
                        // Check Kerberos if it is expired.  Hacking caused by SSH sshNotify
                        // check doesn't have any response from because it is not sshOSC type
                        _sshFlowController.HandleOSCRequest(null);
                        break;

                    case 2: //AUTH_SERVERKEY_TIMEOUT
                    case 262145: //AUTH_SERVER Unable to connect to authentication proxy server                    
                        // These codes are only logged, with no dialog and no tab close.
                        CLogger.LOG_INFO(ModuleName, "[SFTP] Error:{0},{1}", code, msg);
                        break;

                    default:
                        // Any other code shows an error box, and its OK action closes the first
                        // tab's UI.
                        ShowModalMessageBox(Properties.Resources.IDS_DLG_TXT_ERROR, msg, ModalMsgBoxType.Common,
                            new KeyValuePair<string, Action<object>>[] { new KeyValuePair<string, Action<object>>("OK", new Action<object>((o) =>
                            {
                                if (Tabs.FindFirst<ITabBase>(out var tabBase))
                                {
                                    RequestUIClose(tabBase.UIKey);
                                }
                            })) }, null);
                        break;
                }
            }
            else
            {
                // unknown type
                _sshFlowController.HasLoggedIn = false;
                CLogger.LOG_DEBUG(ModuleName, " unknown notify type:{0}", info.Type);
            }
        }
        #endregion

        #region OSC for SSH
        /// <summary>
        /// For non-SSH session controls, the base class does the prompting. For SSH, the prompt
        /// runs inside a dispatcher call that is awaited until the async dialog loop finishes.
        /// </summary>
        protected override async Task<(bool, Sessions.OSCredential)> RequestOSCredentialAsync(Sessions.OSCredential credential)
        {
            var isCancel = false;
            var newCredential = credential;

            if (SessionControl is not Sessions.SSHSessionCtrl sshsc)
            {
                return await base.RequestOSCredentialAsync(credential);
            }

            _sessionDataModel.BaseSetting.SrsDevType = credential.OS;
            await Application.Current.Dispatcher.Invoke( async () =>
            {
                // A saved credential that is not being retried after an error skips the dialog.
                // The incoming credential is then returned unchanged with no cancel.
                if (!credential.ShowErr && credential.SaveCredential)
                {
                    // Reconnect automatically with saved credential.
                    return;
                }

                credential.AllowSaveCredential = _sessionDataModel.PolicySrc.SecurityControl.AllowSaveOSC;
                bool isFirstErrorResponse = false;

                // Unless cancelled, the dialog is shown again for as long as the entered account
                // contains the cloud login account. Each repeat sets ErrorType 12 and marks the
                // prompt as a follow-up error response.
                while (true)
                {
                    (isCancel, newCredential) = await ShowOSCAsync(credential, false, isFirstErrorResponse, false);
                    //Make sure newCredential is not failed credential
                    if (isCancel || !newCredential.Account.Contains(_sessionDataModel.BaseSetting.LoginInformation.Account))
                    {
                        break;
                    }

                    credential.ErrorType = 12;
                    isFirstErrorResponse = true;
                }

                if (!isCancel)
                {
                    // A ".\" prefix is removed and moved into the domain. For example, ".\admin"
                    // becomes Account "admin" with Domain ".".
                    if (newCredential.Account.StartsWith(".\\"))
                    {
                        // SSH PAM doesn't support .\
                        newCredential.Account = newCredential.Account.Substring(2);
                        newCredential.Domain = ".";
                    }

                    // Each backslash is doubled in the account, domain and IP. For example,
                    // "corp\sub" becomes "corp\\sub".
                    newCredential.Account = newCredential.Account.Replace("\\", "\\\\");
                    newCredential.Domain = newCredential.Domain.Replace("\\", "\\\\");
                    newCredential.IP = newCredential.IP.Replace("\\", "\\\\");

                    credential = newCredential;
                }

            });

            // The credential is stored on the protocol wrapper only when it was not cancelled and
            // the user chose to save it.
            if (!isCancel && newCredential.SaveCredential && sshsc.ProtocolWrapper != null)
            {
                sshsc.ProtocolWrapper.OSC = newCredential;
            }

            return (isCancel, newCredential);
        }

        /// <summary>
        /// Synchronous entry point for credential prompts. The return value is the cancel flag, not
        /// success. For a non-SSH control it returns false while newOsc stays null, and on cancel
        /// it returns true with newOsc null and closes every file-transfer tab.
        /// </summary>
        public bool RequestOSCredential(int error, string errorMsg, out Sessions.OSCredential newOsc)
        {
            newOsc = null;
            if (SessionControl is not Sessions.SSHSessionCtrl sshsc)
            {
                CLogger.LOG_ERR(ModuleName, " request osc, not ssh session ctrl");
                return false;
            }

            Sessions.OSCredential crt = new Sessions.OSCredential();
            crt.ComputerName = _sessionDataModel.BaseSetting.ServerName;
            crt.SessionType = Iris.SessionTypeDefs.Ssh;
            // The prompt's credential list is refreshed from the saved SSH credential JSON, so
            // users saved at earlier logins can be chosen.
            sshsc.ProtocolWrapper.UpdateCredentialList(_sessionDataModel.Preference.SSHOSCJsonInfo);
            crt.CredentialList = sshsc.ProtocolWrapper.ExportUsers();

            // A non-zero error is passed on to the prompt as its error type and message. Zero
            // means a plain first prompt.
            if (error != 0)
            {
                crt.ErrorType = error;
                crt.ErrorMsg = errorMsg;
            }

            bool isCancel = false;
            Sessions.OSCredential userInputOsc = null;
            // Blocks the calling thread until the async prompt, including the dispatcher work in
            // RequestOSCredentialAsync, has finished.
            Utilities.AsyncHelper.RunSync(async () =>
            {
                (isCancel, userInputOsc) = await RequestOSCredentialAsync(crt);
            });

            if (isCancel)
            {
                Tabs.IterateTabAndDo<TabFileTransfer>((tabVM) =>
                {
                    CLogger.LOG_INFO(ModuleName, " user cancelled");

                    RequestUIClose(tabVM.UIKey);
                });
                return isCancel;
            }

            // A loading view is shown once a credential is accepted, ahead of the reconnect that
            // uses it.
            ShowLoadingView(Properties.Resources.IDS_COMMON_CONNECTING);
            newOsc = userInputOsc;
            return isCancel;
        }
        #endregion

        private void ConfirmCloseTab(TabFileTransfer tabVM)
        {
            // A tab with a transfer in progress closes only from the confirmation's OK action. Any
            // other tab closes at once.
            if (tabVM.IsFileTransferringInProgress)
            {
                ShowModalMessageBox("File", string.Format("Are you sure you want to close this file session?"), ModalMsgBoxType.YesNo,
                    new KeyValuePair<string, Action<object>>[] { new KeyValuePair<string, Action<object>>("OK", new Action<object>((o) =>
                    {
                        RequestUIClose(tabVM.UIKey);
                    })) }, tabVM);
            }
            else
                RequestUIClose(tabVM.UIKey);
        }
    }
}
