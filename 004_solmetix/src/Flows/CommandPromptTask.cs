/*
 * Runs a terminal-style remote session tab, either SSH or a PowerShell console variant, choosing
 * the kind in the constructor from the app's session bits. Toolbar commands and property changes
 * arrive as JSON through OnUIUpdated, go through ParsePropertyChange to ExecuteCommandAction, and
 * any command not handled here falls through to the base class. For SSH and the console variant,
 * StartSession creates an SSHSessionCtrl and connects once the first tab is ready. The control
 * then reports back through OnReceiveFTC, whose requests drive the credential prompt, host
 * fingerprint approval, login notices and terminal output. State is shared with the base class
 * through _sessionDataModel and SessionControl, and terminal output and keyboard input are both
 * serialised through SequentialEventQueue.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

using solmetix.Log;
using solmetix.Iris;
using solmetix.ViewModel;
using solmetix.Sessions;
using solmetix.JalbeLio;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace solmetix.Flows
{
    /// <summary>
    /// Implements IOffSessionCtrlListener so StartSession can register this task on the
    /// SSHSessionCtrl it creates.
    /// </summary>
    public class CommandPromptTask : CommonSessionTask, IOffSessionCtrlListener
    {
        /// <summary>
        /// Set to true in two places: when the console variant reaches STATE_IN_SESSION, and when
        /// an sshNotify of type 0 reports a successful login.
        /// </summary>
        public bool HasLoggedIn { get; private set; }

        /// <summary>
        /// Used as the tag on every log line from this class, so SSH and console sessions can be
        /// told apart in the log.
        /// </summary>
        public override string ModuleName => SessionType == Iris.SessionTypeDefs.Ssh ? "SSH task" : "Cmpt task";

        SessionConnectInfo _sessionConnectInfo = null;
        SessionStatusInfo _sessionStatusInfo = null;

        /// <summary>
        /// RunEnded is subscribed before SessionType is chosen. The optional app is passed on to
        /// the base class.
        /// </summary>
        public CommandPromptTask(App app = null) : base(app) {
            OnRunEnded += RunEnded;
            // check pref
            if((CurrentApp.Session & (uint)Iris.SessionDefs.Ssh) > 0)
                SessionType = Iris.SessionTypeDefs.Ssh;
            else
                SessionType = Iris.SessionTypeDefs.CmptV2PowerShellX64;
        }

        public override async Task Run()
        {
            await base.Run();
        }

        protected void RunEnded()
        {
        }

        /// <summary>
        /// A null info throws before anything else runs. The base class sees every event before the
        /// Response code is switched on here.
        /// </summary>
        protected override void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            if (info == null) {
                throw new ArgumentNullException("Tab info is null");
            }

            base.OnUIUpdated(info, jNode);

            // When the payload has no Response key, the value stays -1 and falls to the default
            // case, which does nothing.
            int response = -1;

            if(jNode["Response"] != null) {
                response = jNode["Response"].GetValue<int>();
            }

            switch (response)
            {
                case (int)UIEventResponseType.RESPONSE_WINDOW_CREATED:

                    int minWinWidth = MIN_WINDOW_WIDTH;
                    int minWinHeight = MIN_WINDOW_HEIGHT;


                    // The keys are TabWithToolbar property names produced by nameof, so the
                    // receiving side can match them to the bound properties.
                    UIDataSync(info.ViewModel.UIKey, new System.Collections.Generic.Dictionary<string, object> {
                            { nameof(TabWithToolbar.MinWinWidth), minWinWidth},
                            { nameof(TabWithToolbar.MinWinHeight), minWinHeight},
                        });

                    break;

                case (int)UIEventResponseType.RESPONSE_SENDING_PROPERTY_CHANGE:

                   ParsePropertyChange(info, jNode);

                    break;

                default:

                    break;
            }
        }

        /// <summary>
        /// Walks every key of the payload object. Response, Result, UIKey and VideoWnd are envelope
        /// keys and are skipped. CommandAction is dispatched as a command. Any other key is copied
        /// onto the tab's view model as a string property value.
        /// </summary>
        private void ParsePropertyChange(TabInfo info, JsonNode jNode)
        {
            foreach (var prop in jNode.AsObject())
            {
                switch(prop.Key)
                {
                    case "Response":
                        break;
                    case "Result":
                        break;
                    case "UIKey":
                        break;
                    case "VideoWnd":
                        break;
                    case "CommandAction":

                        // GetValue<string> requires the JSON value to be a string; a number or
                        // object here throws from System.Text.Json.
                        string cmd = prop.Value.GetValue<string>();

                        CLogger.LOG_INFO(ModuleName, "Received a command action:" + cmd);

                        // The whole payload is passed along so that command handlers can read
                        // other keys if they need them.
                        ExecuteCommandAction(cmd, info, jNode);

                        break;

                    default:

                        // A JSON null gives a null JsonNode, so such keys are skipped rather than
                        // clearing the view model property.
                        if (prop.Value != null) {
                            CLogger.LOG_INFO(ModuleName, "key:{0}, value:{1}",prop.Key, prop.Value);
                            string value = prop.Value.GetValue<string>();
                            info.ViewModel.SetPropValue(prop.Key, value);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Declared async void, so callers cannot await it. An empty or null command is ignored.
        /// The view model may not be a TabCommandPrompt; in that case this is only logged, and the
        /// handlers below that use tabVM tolerate null. Each locally handled case sets
        /// isCmdNotHandled to true, which stops the base class from also handling that command.
        /// </summary>
        protected override async void ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
        {
            if (string.IsNullOrEmpty(cmd))
            {
                return;
            }

            var tabVM = info.ViewModel as TabCommandPrompt;

            if (tabVM == null)
            {
                CLogger.LOG_INFO(ModuleName, "!!!ViewModel is not TabCommandPrompt!!!");
            }

            bool isCmdNotHandled = false;

            switch (cmd)
            {
                // Goes through GetPermission with "closetab", which asks the UI to close this
                // tab's window.
                case "ToolbarDisConn":

                    // here to close RS dialog.
                    GetPermission(info.ViewModel, "closetab");

                    isCmdNotHandled = true;

                    break;

                case "RSFullScreen":

                    // The current full-screen state is read from the menu icon. If the icon
                    // contains "icon_toolbar_end_full_screen", the tab is currently full screen,
                    // so a cancel is sent. When tabVM is null, the null-conditional gives a null
                    // int?, null > -1 is false, and the code requests full screen.
                    bool isFullScreen = tabVM?.FullScreenMenuItem.IconUri.IndexOf("icon_toolbar_end_full_screen") > -1;

                    // Do request
                    if (isFullScreen)
                    {
                        UICommandAction(info.Key, "RSCancelFullScreen");
                    }
                    else
                    {
                        UICommandAction(info.Key, "RSRequestFullScreen");
                    }

                    // The state from before the toggle is passed in, and the controls are flipped
                    // to match the new state. For example, true (it was full screen) switches the
                    // icon back to the enter-full-screen icon.
                    UpdateFullScreenControls(tabVM, isFullScreen);
                    isCmdNotHandled = true;
                    break;

                // ShrinkRootGrid and RestoreRootGrid are forwarded to the UI unchanged, under the
                // same names.
                case "ShrinkRootGrid":
                    UICommandAction(info.Key, "ShrinkRootGrid");
                    isCmdNotHandled = true;
                    break;

                case "RestoreRootGrid":
                   UICommandAction(info.Key, "RestoreRootGrid");
                    isCmdNotHandled = true;
                    break;

                // Only the tab whose UIKey matches info.Key is acted on. It must also be a
                // standalone window, have a parent that can show floating layers, and carry a
                // toolbar. Its show-toolbar button view model is set up, then shown as a floating
                // layer over that window.
                case "HideToolbar":
                {
                    // When user presses right control key, hide toolbar and show the button.
                        foreach (var tabBase in Tabs.GetTabCollection<ITabBase>())
                    {
                        if (info != null && info.Key != tabBase.UIKey)
                        {
                            continue;
                        }

                        if (!(tabBase is IStandAloneWndModel wnd))
                        {
                            continue;
                        }

                        if (!(wnd.ParentWindow is INonBlockingViewNotification floatNotify))
                        {
                            continue;
                        }

                        if (!(tabBase is TabWithToolbar tabWithToolbar))
                        {
                            continue;
                        }

                        tabWithToolbar.ShowToolbarButtonViewModel.TabUIKey = tabBase.UIKey;
                        // Clicks on the floating button are routed to MessageBoxClick, and
                        // TabUIKey tells that handler which tab the click belongs to.
                        tabWithToolbar.ShowToolbarButtonViewModel.MessageBoxClick = MessageBoxClick;
                        tabWithToolbar.ShowToolbarButtonViewModel.LayerName = FloatingLayer.ShowToolbarButton.ToString();

                        tabWithToolbar.ShowToolbarButtonViewModel.ButtonToolTip = Properties.Resources.IDS_TOOLBAR_SHOW;
                        // Clicking the button does not close the layer by itself.
                        tabWithToolbar.ShowToolbarButtonViewModel.CloseUponClick = false;
                        floatNotify.ShowFloatingLayer(tabWithToolbar.ShowToolbarButtonViewModel);
                    }
                    }
                    isCmdNotHandled=true;
                    break;

                case "RSPasteClipAsKeyboard":

                    // Only an SSH control can paste the clipboard as keystrokes. For any other
                    // control the command is dropped, but it is still marked handled, so the base
                    // class never sees it.
                    if (SessionControl is SSHSessionCtrl ssh) {
                        ssh.SendClipboardAsKeystroke();
                    }
                    isCmdNotHandled = true;
                    break;

                default:
                break;
            }

            // let base to handle commands
            if (!isCmdNotHandled)
            {
                base.ExecuteCommandAction(cmd, info, jNode);
            }
        }

        /// <summary>
        /// Logs the connect info, fills in ExtraCmd, then starts a fresh session. ExtraCmd is later
        /// sent as CmdType in the console variant's auth JSON.
        /// </summary>
        protected override void OnSessionConnectInfoReceived()
        {
            CLogger.LOG_INFO(ModuleName, " Connect info arrived. Srs:{0},{1},{2}",
                _sessionDataModel.BaseSetting.SrsUUID,
                _sessionDataModel.BaseSetting.ExtraCmd,
                CurrentApp.ExtraInfo
                );

            // A value of -1 is replaced with the app's ExtraInfo. Any other value is kept as it
            // is.
            if (_sessionDataModel.BaseSetting.ExtraCmd == -1)
            {
                _sessionDataModel.BaseSetting.ExtraCmd = CurrentApp.ExtraInfo;
            }

            StartSession(true);/*to start new session*/
        }

        /// <summary>
        /// Handles only two states here. In STATE_IN_SESSION the console variant sets up its
        /// renderer and is marked logged in, and the state is still passed on to the base class.
        /// STATE_CLOSE is handled here alone, and the base class is skipped.
        /// </summary>
        public override void OnUpdateSessionState(Sessions.SESSION_STATE state, int extCode = 0, bool refreshSrsList = false)
        {
            bool isCmdNotHandled = false;

            switch (state)
            {
                case SESSION_STATE.STATE_IN_SESSION:
                    {
                        if (SessionType == Iris.SessionTypeDefs.CmptV2PowerShellX64)
                        {
                            // InitConsoleRender overwrites both values before reading them, and
                            // they are not used after the call.
                            short width = 80;
                            short height = 60;

                            InitConsoleRender(ref width, ref height);

                            HasLoggedIn = true;
                        }
                    }
                    break;

                case SESSION_STATE.STATE_CLOSE:

                    // Each TabCommandPrompt gets its own delayed dispatcher job. About one second
                    // later the loading view is hidden and the tab's SessionClosed delegate is
                    // invoked with this task.
                    Tabs.IterateTabAndDo<TabCommandPrompt>((tabVM) =>
                    {
                        // Hide loading view and invoke sessionClosed delegate after delay time. 
                        Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                        {
                            await Task.Delay(1000);
                            HideLoadingView();
                            tabVM.SessionClosed?.Invoke(this);
                        })
                  );
                    });

                    isCmdNotHandled = true;

                    break;
            }

            if (!isCmdNotHandled)
            {
                base.OnUpdateSessionState(state, extCode, refreshSrsList);
            }
        }

        /// <summary>
        /// File-transfer-control events are only logged and are not passed on. Every other event
        /// goes to the base class.
        /// </summary>
        public override void OnSessionEvent(SESSION_EVENT evt, int extInfo = 0, string extJson = null)
        {
            switch (evt)
            {
                case SESSION_EVENT.EVENT_FILE_TRANSFER_CONTROL:
                    CLogger.LOG_INFO(ModuleName, string.Format("Session event - flag:{0} extInfo:{1} extJson:{2}", evt, extInfo, extJson));
                    break;

                default:
                    base.OnSessionEvent(evt, extInfo, extJson);
                    break;
            }
        }

        /// <summary>
        /// The JSON is parsed once, and its Request name picks the handler. Unknown requests are
        /// dropped. The Task from HandleOSCRequest is not awaited, so this method returns before
        /// the credential prompt completes.
        /// </summary>
        public override void OnReceiveFTC(string jsonString, byte[] dataBuffer, int dataLen)
        {
            CLogger.LOG_INFO(ModuleName, "ftc:{0}", jsonString);

            FTCJsonInfo infoJson = new FTCJsonInfo(jsonString);

            switch (infoJson.Request)
            {
                case "sshOSC":
                    HandleOSCRequest(infoJson);
                    break;

                case "sshNotify":
                    HandleSSHNotify(infoJson);
                    break;

                case "sshHostVerify":
                    HandleSSHHostVerify(infoJson);
                    break;

                case "sshOutput":
                    HandleSSHOutput(infoJson, dataBuffer, dataLen);
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Returns true for every command. For "closetab" and "CloseWindow" it also asks the UI to
        /// close the tab's window, passing a null key when tabVM is null.
        /// </summary>
        protected override bool GetPermission(ITabBase tabVM, string cmd)
        {
            var isPermitted = true;
            if (cmd == "closetab" || cmd == "CloseWindow")
            {
                RequestUIClose(tabVM?.UIKey);
            }
            return isPermitted;
        }

        #region State of Session is STATE_IN_SESSION

        /// <summary>
        /// Plain Cmpt is handled by the base class. SSH and the console variant build their own
        /// SSHSessionCtrl here. Any other type is only logged.
        /// </summary>
        protected override void StartSession(bool setPos)
        {
            if (SessionType == Iris.SessionTypeDefs.Cmpt)
            {
                base.StartSession(setPos);
                return;
            }

            if (SessionType == Iris.SessionTypeDefs.Ssh || SessionType == Iris.SessionTypeDefs.CmptV2PowerShellX64)
            {
                // A new control is created only after the previous session has reached
                // STATE_CLOSE, so a second control is never started over a live one.
                if (_sessionDataModel.SessionState != SESSION_STATE.STATE_CLOSE)
                {
                    CLogger.LOG_ERR(ModuleName, " Cannot start connecting because session hasn't been closed({0})", _sessionDataModel.SessionState);
                    return;
                }

                _sessionDataModel.OutputSessionEnvData(out SessionEnvData sessionEnvData);
                // When the multi-session type maps to "cmpt", relay is forced, as explained below.
                sessionEnvData.MultiSessionType = GetMultiSessionType(SessionType);

                // Cmpt v2 does not have a virtual channel, therefore must use relay.
                if (sessionEnvData.MultiSessionType == "cmpt")
                {
                    sessionEnvData._Settings.ForceRelayConnect = true;
                }

                // The new control replaces SessionControl, and this task is passed in as its
                // callback target.
                SessionControl = new SSHSessionCtrl(_sessionDataModel.BaseSetting.SrsUUID, sessionEnvData, this);
                IOffSessionCtrlListener offSessionListener = this;
                if (offSessionListener != null)
                {
                    SessionControl.RegisterOffSessionListener(offSessionListener);
                }

                // Wait to session tab status status to be ready and start connect
                Tabs.ExecuteAfterFirstTabReady(tabVM =>
                {
                    CLogger.LOG_INFO(ModuleName, "Starting session type:{0}", (int)SessionType);

                    // The "connecting" notification appears only when the launch-indicator flag is
                    // on.
                    if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.IS_LAUNCH_INDICATOR))
                    {
                        ShowNotificationView(Properties.Resources.IDS_CONNECTING, 0,
                               AnimationViewIconType.Loading);
                    }

                    SessionControl.ConnectServer();

                }, 100);

            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Not a terminal session type");
            }
        }

        /// <summary>
        /// For SSH and the console variant, the title is the server name, or the app display name
        /// when the server name is empty. The console variant adds a suffix, then account@ip[:port]
        /// is appended once OSC data exists. Example: server "srv", Account "root", IP "box", Port
        /// 22 gives "srv(root@box:22)". With Port 0 it gives "srv(root@box)". Other session types
        /// use the base title.
        /// </summary>
        protected override string GetTabName(ITabBase tabBase)
        {
            var isFinished = false;
            var tabTitle = string.Empty;
            var tipTitle = string.Empty;
            var isLaunchIndicatorOff = false;

            if (SessionType == Iris.SessionTypeDefs.Ssh || SessionType == Iris.SessionTypeDefs.CmptV2PowerShellX64)
            {
                var closedAuxText = (_sessionDataModel.SessionState == SESSION_STATE.STATE_CLOSE);

                if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatus.IS_LAUNCH_INDICATOR))
                {
                    isLaunchIndicatorOff = true;
                }

                var connectType = SessionType == Iris.SessionTypeDefs.Ssh ? Properties.Resources.IDS_SSH_TOOLTIP : Properties.Resources.IDS_CMPT_TOOLTIP;
                tabTitle = $"{connectType}{(closedAuxText && !isLaunchIndicatorOff ? " (" + Properties.Resources.IDS_MENU_WINDOW_CAPTION_CLOSE + ")" : "")}";

                tabTitle = string.IsNullOrEmpty(_sessionDataModel.BaseSetting.ServerName) ? CurrentApp.DisplayName
                                                                                          : _sessionDataModel.BaseSetting.ServerName;
                if (SessionType == Iris.SessionTypeDefs.CmptV2PowerShellX64)
                {
                    tabTitle = tabTitle + " - " + Properties.Resources.IDS_CMPT_TOOLTIP;
                }

                // The tooltip keeps the title as it stood before the connection info is appended;
                // the connection info goes into the second tooltip line instead.
                tipTitle = tabTitle;

                var connectInfo = string.Empty;

                if (SessionControl is SSHSessionCtrl sshSessionCtrl)
                {
                    if (sshSessionCtrl.ProtocolWrapper?.OSC != null)
                    {
                        // The port is appended only when it is greater than zero.
                        connectInfo = $"({sshSessionCtrl.ProtocolWrapper.OSC.Account}@{ sshSessionCtrl.ProtocolWrapper.OSC.IP}{(sshSessionCtrl.ProtocolWrapper.OSC.Port > 0 ? $":{ sshSessionCtrl.ProtocolWrapper.OSC.Port}" : "")})";
                        tabTitle += connectInfo;
                    }
                }

                tabBase.TabTipsExtraInfo1_1 = tipTitle;
                tabBase.TabTipsExtraInfo1_2 = connectInfo;
                tabBase.TabTipsExtraInfo1_3 = "";
                tabBase.TabTipsExtraInfo2 = "";

                isFinished = true;
            }

            if (!isFinished)
            {
                tabTitle = base.GetTabName(tabBase);
            }

            return tabTitle;
        }

        /// <summary>
        /// Builds the feature/auth JSON. It starts from the block-back-ref mask, sets the
        /// notify-shutdown bit, and sends the current culture name. The console variant also sets
        /// its compatibility bit, an 80 by 60 command buffer, CmdType taken from ExtraCmd, and an
        /// empty OS account. The flags are sent as a hex string.
        /// </summary>
        public string OnGetFeatureJsonAuthInfo()
        {
            var jsonAuthInfo = new RemoteAuthInfoJson(null, true);

            jsonAuthInfo.LanguageCode = System.Globalization.CultureInfo.CurrentCulture.Name;

            var uint64Val = new Utilities.BitFlags((uint)FeatureOp.FeatureMask.MASK_FEATURE_OP_BLOCK_BACK_REF);

            uint64Val.SetFlag((uint)FeatureOp.FeatureMask.BIT_FEATURE_OP_NOTIFY_SHUT_DOWN, true);

            if (SessionType == Iris.SessionTypeDefs.CmptV2PowerShellX64)
            {
                uint64Val.SetFlag((uint)FeatureOp.FeatureMask.BIT_FEATURE_OP_CMPT2_COMPATIBLE, true);

                jsonAuthInfo.CmdBufX = 80;
                jsonAuthInfo.CmdBufY = 60;
                jsonAuthInfo.CmdType = _sessionDataModel.BaseSetting.ExtraCmd;
                jsonAuthInfo.OsAcct = string.Empty;
            }

            jsonAuthInfo.FeatureOp = uint64Val.ToHexString();

            return jsonAuthInfo.ToJsonString();
        }

        /// <summary>
        /// Starts SSH login. It needs a non-null Mode and an SSH control. Each call replaces
        /// ProtocolWrapper, which discards any earlier OSC data on it. The wrapper then gets the
        /// OSC mode and the offered users before the prompt.
        /// </summary>
        async Task HandleOSCRequest(FTCJsonInfo info)
        {
            if (info.Request != "sshOSC")
            {
                return;
            }

            if (info.Mode == null)
            {
                return;
            }

            var mode = (int)info.Mode;

            var sshControl = SessionControl as SSHSessionCtrl;

            if (sshControl == null)
            {
                CLogger.LOG_ERR(ModuleName, " not ssh session");
                return;
            }

            sshControl.ProtocolWrapper = new SSHProtocolWrapper();
            sshControl.ProtocolWrapper.SetOscMode((SSHDef.OscMode)mode);
            sshControl.ProtocolWrapper.SetUsers(info.DestinationCollection);

            // An error code of 0 means the prompt is shown without an error message.
            await HandleLoginAsync(0);
        }

        /// <summary>
        /// Type 0 means login succeeded. Type 1 means an error, shown in a modal whose OK button
        /// closes the first tab. Any other type is only logged at debug level.
        /// </summary>
        private void HandleSSHNotify(FTCJsonInfo info)
        {
            if (info.Request != "sshNotify")
            {
                return;
            }

            if (info.Type == 0)
            {
                // login successfully

                // recover terminal title
                HasLoggedIn = true;

                // After HasLoggedIn is set, the first tab's title is refreshed. Once OSC data
                // exists, GetTabName can append account@ip.
                if (Tabs.FindFirst(out ITabBase tabBase))
                {
                    UpdateTabTitle(tabBase);
                }

                // store osc login info
                var sshControl = SessionControl as SSHSessionCtrl;

                // The packed OSC info is stored in preferences and saved, so a later
                // HandleLoginAsync can merge these credentials into the wrapper's list.
                if (sshControl != null && sshControl.ProtocolWrapper?.PackRegOSCInfo() is { } jsonNode)
                {
                    if (jsonNode != null)
                    {
                        _sessionDataModel.Preference.SSHOSCJsonInfo = jsonNode.ToJsonString();
                        _sessionDataModel.Preference.SaveSSHOSCredential();
                    }
                }

                CLogger.LOG_INFO(ModuleName, " Login successfully");
                return;
            }
            else if (info.Type == 1)
            {
                // notify error
                var messageText = $"{info.Message}({info.Code})";

                CLogger.LOG_ERR(ModuleName, "notify error:{0}", messageText);

                ShowModalMessageBox("Error", messageText, ModalMsgBoxType.Common, new KeyValuePair<string, Action<object>>[] {
                        new KeyValuePair<string, Action<object>>("OK",
                        obj => {
                            if (Tabs.FindFirst(out ITabBase tabBase))
                            {
                                RequestUIClose(tabBase.UIKey);
                            }
                        })
                    });

                return;
            }

            CLogger.LOG_DEBUG(ModuleName, " unknown notify type:{0}", info.Type);
        }

        /// <summary>
        /// Asks the user to approve the server fingerprint. OK sends approval true and Cancel sends
        /// false. An empty fingerprint sends nothing. Without an SSH control, the fingerprint is
        /// only logged.
        /// </summary>
        void HandleSSHHostVerify(FTCJsonInfo info)
        {
            if (info.Request != "sshHostVerify")
            {
                return;
            }

            if (!string.IsNullOrEmpty(info.FingerPrint))
            {
                var content = string.Format(Properties.Resources.IDS_MSGBOX_SSH_VERIFY_CONTENT, info.FingerPrint);
                var sshControl = SessionControl as SSHSessionCtrl;

                if (sshControl != null)
                {
                    ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_SSH_VERIFY_CAPTION, content, ModalMsgBoxType.YesNo,
                        new KeyValuePair<string, Action<object>>[] {
                        new KeyValuePair<string, Action<object>>("OK",
                        obj =>
                        {
                            sshControl.SendApproval(true);
                        }
                        ),
                        new KeyValuePair<string, Action<object>>("Cancel",
                        obj =>
                        {
                            sshControl.SendApproval(false);
                        }
                        )
                        }
                    );

                    return;
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, " Not ssh session. Fingerprint:{0}", info.FingerPrint);
                }

            }
        }

        /// <summary>
        /// Output is pushed onto SequentialEventQueue, the same queue SendInput uses, so chunks
        /// reach the renderer in arrival order. Only the first TabCommandPrompt receives them, and
        /// nothing is written if it has no ConsoleRenderWrite delegate.
        /// </summary>
        void HandleSSHOutput(FTCJsonInfo info,byte[] data,int len)
        {
            if (info.Request != "sshOutput")
            {
                return;
            }

            SequentialEventQueue.Push(() =>
            {
                // Found the first TabCmptPrompt object (it should be just only one.)
                if (Tabs.FindFirst(out TabCommandPrompt tabCmpt))
                {
                    tabCmpt.ConsoleRenderWrite?.Invoke(data, len);
                }
            }
             );
        }

        /// <summary>
        /// Builds the credential request from the server name, the session type, and the user list
        /// after merging the saved SSH OSC JSON. A non-zero error adds its type and detail.
        /// Cancelling closes every command-prompt tab. Otherwise the renderer is set up, and the
        /// chosen credential is packed with the terminal size and sent as the login request.
        /// </summary>
        async Task HandleLoginAsync(int error, string errorDetail = "")
        {
            var sshControl = SessionControl as SSHSessionCtrl;

            if (sshControl == null)
            {
                CLogger.LOG_ERR(ModuleName, " not ssh session");
                return;
            }

            var credential = new OSCredential();
            credential.ComputerName = _sessionDataModel.BaseSetting.ServerName;
            credential.SessionType = SessionType;

            sshControl.ProtocolWrapper.UpdateCredentialList(_sessionDataModel.Preference.SSHOSCJsonInfo);
            var users = sshControl.ProtocolWrapper.ExportUsers();

            credential.CredentialList = users;

            if (error != 0)
            {
                credential.ErrorType = error;
                credential.ErrorMsg = errorDetail;
            }

            var isCancel = false;
            OSCredential newCredential = null;

            (isCancel, newCredential) = await RequestOSCredentialAsync(credential);

            if (isCancel)
            {
                Tabs.IterateTabAndDo<TabCommandPrompt>((tabVM) =>
                {
                    CLogger.LOG_INFO(ModuleName, "");
                    RequestUIClose(tabVM.UIKey);
                });
            }
            else
            {
                short row = 60;
                short col = 80;

                // InitConsoleRender writes its width into row and its height into col. With the
                // fallback values, row becomes 60 and col becomes 80, so PackAuthJson is called
                // with (80, 60).
                InitConsoleRender(ref row, ref col);

                sshControl.ProtocolWrapper.OSC = newCredential;
                var json = sshControl.ProtocolWrapper.PackAuthJson(col, row);

                sshControl.DoLoginRequest(json);
            }
        }

        /// <summary>
        /// Input shares the queue with terminal output, so it runs in order with it. Input is
        /// dropped when the session control is not SSH.
        /// </summary>
        public void SendInput(byte[] input)
        {
            SequentialEventQueue.Push(() =>
            {
                if (SessionControl is SSHSessionCtrl sshSessionCtrl)
                {
                    sshSessionCtrl.SendInput(input);
                }
            }
            );
        }

        /// <summary>
        /// Records the credential's OS as the device type. For sessions other than SSH, a saved
        /// account and password are filled in when no error is being shown. Then the dialog runs on
        /// the UI thread, and the result may be saved. Returns the cancel flag and the credential
        /// to use.
        /// </summary>
        protected override async Task<(bool, OSCredential)> RequestOSCredentialAsync(OSCredential credential)
        {
            var isCancel = false;
            var newCredential = credential;

            _sessionDataModel.BaseSetting.SrsDevType = credential.OS;

            var isSOS = false;

            if (SessionType != Iris.SessionTypeDefs.Ssh)
            {
                var cred = _sessionDataModel.Preference.GetOSCredential();
                // Saved values are used only when both account and password are non-empty and no
                // error is pending. SaveCredential is then set, which makes the UI step below
                // return without showing a dialog.
                if (cred.Account != "" && cred.Password != "" && !credential.ShowErr)
                {
                    credential.Account = cred.Account;
                    credential.Password = cred.Password;
                    credential.Domain = cred.Domain;
                    credential.SaveCredential = true;
                }
            }

            // Invoke runs the async lambda on the UI thread and returns its Task. Awaiting that
            // Task makes the dialog loop finish before the save step below reads newCredential.
            await Application.Current.Dispatcher.Invoke(async () =>
            {
                // With pre-filled saved credentials and no error, no dialog is shown.
                // newCredential stays the incoming credential, and isCancel stays false.
                if (!credential.ShowErr && credential.SaveCredential)
                {
                    return;
                }

                if (isSOS)
                {
                    credential.AllowSaveCredential = false;

                    if (credential.OS == Iris.DEV_TYPE.DEV_TYPE_WINDOWS)
                    {
                        credential.OnlyAdminPermitted = true;
                    }
                }
                else
                {
                    // Whether the dialog offers to save the credential comes from the security
                    // policy.
                    credential.AllowSaveCredential = _sessionDataModel.PolicySrc.SecurityControl.AllowSaveOSC;
                }

                var isPred = false;

                // This loop re-prompts while the entered account contains the account the client
                // itself is logged in with. Each retry sets error type 12 and the pre-filled flag.
                // Cancelling the dialog, or an empty login account, ends the loop.
                while (true)
                {
                    (isCancel, newCredential) = await ShowOSCAsync(credential, false, isPred, false);

                    if (isCancel || string.IsNullOrEmpty(_sessionDataModel.BaseSetting.LoginInformation.Account) || !newCredential.Account.Contains(_sessionDataModel.BaseSetting.LoginInformation.Account))
                    {
                        break;
                    }

                    credential.ErrorType = 12;
                    isPred = true;
                }

                if (!isCancel)
                {
                    // A ".\" prefix marks a local account. For example, ".\admin" becomes account
                    // "admin" with domain ".".
                    if (newCredential.Account.StartsWith(@".\"))
                    {
                        newCredential.Account = newCredential.Account.Substring(2);
                        newCredential.Domain = ".";
                    }

                    // Backslashes are doubled in the account, domain and IP. For example, a\b
                    // becomes a\\b.
                    newCredential.Account = newCredential.Account.Replace("\\", @"\\");
                    newCredential.Domain = newCredential.Domain.Replace("\\", @"\\");
                    newCredential.IP = newCredential.IP.Replace("\\", @"\\");

                    credential = newCredential;
                }
            });


            // For SSH, a credential the user chose to save is kept only on the protocol wrapper,
            // where a later login notice can persist it. Other types update the stored OS
            // credential in preferences.
            if (!isCancel && newCredential.SaveCredential)
            {
                if (SessionType == Iris.SessionTypeDefs.Ssh)
                {
                    var sshCtrl = SessionControl as SSHSessionCtrl;
                    if (sshCtrl != null && sshCtrl.ProtocolWrapper != null)
                    {
                        sshCtrl.ProtocolWrapper.OSC = newCredential;
                    }
                }
                else
                {
                    _sessionDataModel.Preference.UpdateOSCredential(newCredential);
                }
            }

            return (isCancel, newCredential);
        }

        /// <summary>
        /// isFullScreen is the state from before the toggle. For example, true sets the automation
        /// id and icon back to "enter full screen" and shows the minimised full-screen icon.
        /// </summary>
        private void UpdateFullScreenControls(TabCommandPrompt tabVM, bool isFullScreen)
        {
            if (tabVM == null)
            {
                return;
            }

            tabVM.FullScreenMenuItem.AutomationId = isFullScreen ? "RSFullScreen" : "RSCancelFullScreen";
            tabVM.FullScreenMenuItem.IconUri = isFullScreen ? "icon_toolbar_full_screen" : "icon_toolbar_end_full_screen";
            // Tooltips on the toolbar buttons. Not set when construct.
            tabVM.FullScreenMenuItem.Title = isFullScreen ? Properties.Resources.IDS_TOOLBAR_FUULSCREEN_ON : Properties.Resources.IDS_TOOLBAR_FUULSCREEN_OFF;
            tabVM.ShowFullScreenMinIcon = isFullScreen ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// The values passed in are ignored and reset to 60 and 80. The renderer's display size
        /// replaces them only when its init delegate returns 1. A negative result hides the loading
        /// view and closes the session. A result of 0, or null when the delegate is missing, keeps
        /// the defaults, because a null int? is neither &lt; 0 nor == 1.
        /// </summary>
        void InitConsoleRender(ref short width, ref short height)
        {
            width = 60;
            height = 80;

            if (Tabs.FindFirst(out TabCommandPrompt tabCmpt))
            {
                int? ret = tabCmpt.ConsoleRenderInit?.Invoke();

                if (ret < 0)
                {
                    HideLoadingView();

                    CLogger.LOG_INFO(ModuleName, "Cannot connect. Init console renderer failed.");

                    // Call SceenClosed to close the session control.
                    tabCmpt.SessionClosed?.Invoke(this);
                }
                else if (ret == 1)
                {
                    // When init returns 1, both display-size delegates must be set, because they
                    // are invoked without a null check.
                    width = tabCmpt.ConsoleRenderGetDisplayWidth.Invoke();
                    height = tabCmpt.ConsoleRenderGetDisplayHeight.Invoke();
                }
            }

            // The log label is "cmpt" only for plain Cmpt, so SSH and the PowerShell variant both
            // log as "ssh".
            var loginMode = (SessionType == Iris.SessionTypeDefs.Cmpt ? "cmpt" : "ssh");

            CLogger.LOG_INFO(ModuleName, "{0} display width:{1} height:{2}", loginMode, width, height);
        }

        /// <summary>
        /// The base class runs first, then the title is built. The SessionSsh icon is set for every
        /// session type this task runs.
        /// </summary>
        public override void OnPageLoaded(ITabBase tabBase)
        {
            // name and icon of this tab
            base.OnPageLoaded(tabBase);
            UpdateTabTitle(tabBase);
            SetTabIcon(tabBase.UIKey, TabIconId.SessionSsh, true);
        }

        #endregion
    }
}
