/*
 * Runs a chat-only remote session and drives its chat tabs. The constructor marks the task as a
 * chat session. Typed text goes out through SessionControl, and only a send that returns OK is
 * added to the tab's list. Incoming text and status notes are queued on the WPF dispatcher for
 * each TabChat. Session-state updates record the state in _sessionDataModel, then either handle it
 * here (error, close) or pass it to the base class (connect and every other state). Closing a chat
 * tab goes through a confirmation box whose buttons hold the follow-up actions.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Communication;
using solmetix.Common;
using solmetix.Controls;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.JalbeLio;
using solmetix.Utilities;
using solmetix.ViewModel;
using System.ComponentModel;
using solmetix.Iris;

namespace solmetix.Flows
{
    public class ChatTask : CommonSessionTask, ILogSource, IOffSessionCtrlListener
    {
        public ChatTask(App app = null) : base(app)
        {
            // Runs after the base constructor, so anything the base sets up for the session type
            // is overwritten with the chat value here.
            SessionType = SessionTypeDefs.Chat;
        }

        public override string ModuleName
        {
            get
            {
                return "Chat task";
            }
        }

        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            base.OnReceiveRaw(tag, data, bytesReceived, socketId);
        }

        protected override void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            base.OnUIUpdated(info, jNode);
            // Starts at -1 so a node without "Response" never matches the loaded code 0. Only a
            // loaded page gets the minimum window size pushed to its UI key.
            var status = -1;
            if (null != jNode["Response"])
            {
                status = jNode["Response"].GetValue<int>();
            }
            if (status == 0) // loaded
            {
                UIDataSync(info.ViewModel.UIKey, new Dictionary<string, object> {
                    { "MinWinWidth", MIN_WINDOW_WIDTH }, { "MinWinHeight", MIN_WINDOW_HEIGHT }
                });
            }
        }

        /// <summary>
        /// The base handler runs before the switch. A null or empty command returns first, so the
        /// base never sees it.
        /// </summary>
        protected override async void ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
        {
            if (cmd == null || cmd == "")
            {
                return;
            }
            base.ExecuteCommandAction(cmd, info, jNode);
            // A view model that is not a TabChat is logged but not rejected. The null-conditional
            // reads below then make "RSChatMsgEnter" a no-op for it.
            var tabChat = (info.ViewModel as TabChat);
            if (tabChat == null)
            {
                CLogger.LOG_INFO(ModuleName, "!!!ViewModel is not TabChat!!!");
            }
            CLogger.LOG_INFO(ModuleName, "ExecuteCommandAction({0})",cmd);

            switch (cmd)
            {
                case "ToolbarDisConn":
                    break;
                case "RSChatMsgEnter":
                    if (!string.IsNullOrEmpty(tabChat?.ChatInputMsg))
                    {
                        // Trim(' ') strips spaces only, not tabs or line breaks, and writes the
                        // result back to the view model. For example, "  hi " is sent as "hi",
                        // while "   " becomes empty and fails the second check, so nothing is
                        // sent.
                        tabChat.ChatInputMsg = tabChat.ChatInputMsg.Trim(' ');
                        if (!string.IsNullOrEmpty(tabChat.ChatInputMsg))
                        {
                            // When SessionControl is null the comparison sees null, not OK, so the
                            // message is neither sent nor listed.
                            if (SessionControl?.SendChatMsg(tabChat.ChatInputMsg) == JalbeLio.RESULT.OK)
                            {
                                tabChat.MoveChatMsgToList(_sessionDataModel.BaseSetting.MyDispName, "", true, false, false);
                            }
                        }
                    }
                    break;
                default:
                    break;
            }
        }
        #region Cloud session
        /// <summary>
        /// The state and the refresh flag are stored in the model before any branch runs. The
        /// handled flag then keeps the base handler from also processing error and close.
        /// </summary>
        public override void OnUpdateSessionState(SESSION_STATE state, int extCode = 0, bool refreshSrsList = false)
        {
            bool handled = false;
            _sessionDataModel.SessionState = state;
            _sessionDataModel.RefreshSrsList = refreshSrsList;
            CLogger.LOG_INFO(ModuleName, "OnUpdateSessionState: {0}-{1}", state, extCode);
            switch (state)
            {
                case SESSION_STATE.STATE_ERROR:
                    {
                        CLogger.LOG_ERR(ModuleName, "Session disconnected. Exit code:{0}", extCode);
                        string uiKey = "";
                        HideLoadingView(); // important to make sure the popup is closed before the server dialog popup.
                        // Stays empty for ERROR_REQPWD_ABORT, so the tab still gets an entry, with
                        // empty text.
                        string errMessage = string.Empty;
                        switch ((ERROR_RESULT)extCode)
                        {
                            case ERROR_RESULT.ERROR_REQPWD_WRONG_SPID_PWD:
                            case ERROR_RESULT.ERROR_REQPWD_WRONG_PWD:
                                errMessage = StringSources.IDS_AUTH_WRONG_PASSWORD;
                                break;
                            case ERROR_RESULT.ERROR_REQPWD_ABORT:
                                break;
                            case ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_CONNECTION_REPEATED:
                            case ERROR_RESULT.ERROR_PROBE_CONNECTED_SRC:
                                errMessage = StringSources.IDS_AUTH_CONNECTION_REPEATED;
                                break;
                            case ERROR_RESULT.ERROR_AUTH_NOT_ACCEPT:
                            case ERROR_RESULT.ERROR_SESSION_AUTH_USER_CANCEL:
                                errMessage = Resources.IDS_AUTH_USER_CANCEL;
                                break;
                            case ERROR_RESULT.ERROR_SESSION_AUTH_USER_TIMEOUT:
                                errMessage = Resources.IDS_AUTH_USER_TIMEOUT;
                                break;
                            case ERROR_RESULT.ERROR_BEAPI_SOS_NOT_EXIST:
                                errMessage = Resources.IDS_SOS_SESSION_NOT_EXIST;
                                break;
                            case ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT_CHAT_PRELOGIN:
                                errMessage = Resources.IDS_STATUS_ERR_PRELOGIN;
                                break;
                            case ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_OSC_EXPIRED:
                                errMessage = Resources.IDS_ERR_AUTH_OSC_EXPIRED;
                                break;
                            case ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_OSC_ACCOUNT_LOCKED_OUT:
                                errMessage = Resources.IDS_ERR_AUTH_OSC_ACCOUNT_LOCKED_OUT;
                                break;
                            case ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR:
                                // A null ApiErrorMessage compares as false here, so the generic
                                // message is used with the code in parentheses. For code 5 that
                                // reads "<common error> (5)".
                                if (SessionControl?.ApiErrorMessage?.Length > 0)
                                {
                                    errMessage = Resources.IDS_STATUS_ERR_COMMON_TTL + " " + SessionControl.ApiErrorMessage;
                                }
                                else
                                {
                                    errMessage = string.Format("{0} ({1})", Resources.IDS_STATUS_ERR_COMMON, extCode);
                                }
                                break;
                            case ERROR_RESULT.ERROR_AUTH_JSON_ERR_PP_INCOMPATIBLE_ACCEPT:
                                errMessage = Resources.IDS_COMMON_ERR_FEATURE_NOT_SUPPORT;
                                break;
                            case ERROR_RESULT.ERROR_AUTH_JSON_ERR_UNDEFINED:
                                errMessage = StringSources.IDS_MAKE_SURE_STREAMER_RUNNING;
                                break;
                            default:
                                // Codes without their own case fall here. An SrsType of 3 selects
                                // the streamer hint, and any other type gets the generic text.
                                // Both formats append the raw code.
                                if (_sessionDataModel.BaseSetting.SrsType == 3)
                                {
                                    errMessage = string.Format("{0} ({1})", Resources.IDS_MAKE_SURE_STREAMER_RUNNING_SOS, extCode);
                                }
                                else
                                {
                                    errMessage = string.Format("{0} ({1})", Resources.IDS_STATUS_ERR_COMMON, extCode);
                                }
                                break;
                        }

                        // Waits for the first tab to be ready, passing 500, then queues the UI
                        // work on the dispatcher with BeginInvoke, so the error text is shown
                        // after this method has returned.
                        Tabs.ExecuteAfterFirstTabReady((tabVM) =>
                        {
                            if (tabVM != null)
                            {
                                uiKey = tabVM.UIKey;
                            }
                            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                var cTab = tabVM as TabChat;
                                if (cTab != null)
                                {
                                    cTab.MoveChatMsgToList(" ", errMessage, false, true, true);
                                    // Runs only for a TabChat. The off-session switch, the forced
                                    // STATE_CLOSE and the SessionClosed call are all skipped for
                                    // any other view model.
                                    cTab.SwitchUIMode4OffSession(false);
                                    // Replaces the STATE_ERROR stored at the top of the method
                                    // once the error has been shown on the tab.
                                    _sessionDataModel.SessionState = SESSION_STATE.STATE_CLOSE;
                                    cTab.SessionClosed(this);
                                }
                            }));
                        }, 500);
                        handled = true;
                    }
                    break;
                case SESSION_STATE.STATE_CONNECT:
                    // The connect case leaves handled false, so the base handler still processes
                    // it after this callback is scheduled.
                    Tabs.ExecuteAfterFirstTabReady((tabVM) =>
                    {
                        var cTab = tabVM as TabChat;
                        if (cTab != null) {
                            RestoreWindowPos(tabVM.UIKey, true);
                            string myDisplayName = "";
                            // DispName wins when set. Otherwise the login account is used as the
                            // name.
                            if(!string.IsNullOrEmpty(_sessionDataModel.BaseSetting.DispName))
                            {
                                myDisplayName = _sessionDataModel.BaseSetting.DispName;
                            } else
                            {
                                myDisplayName = _sessionDataModel.BaseSetting.LoginInformation.Account;
                            }
                            if(!string.IsNullOrEmpty(myDisplayName))
                            {
                                // Keeps only the part before the first '@', so "abc@xyz" shows as
                                // "abc". A name with no '@', or one starting with '@', is shown
                                // whole.
                                var i = myDisplayName.IndexOf('@');
                                if (i > 0)
                                {
                                    cTab.DisplayName = myDisplayName.Substring(0, i);
                                }
                                else
                                {
                                    cTab.DisplayName = myDisplayName;
                                }
                            }
                        }
                    }, 500);
                    break;
                case SESSION_STATE.STATE_CLOSE:
                    // Each chat tab gets its own queued async delegate. HideLoadingView therefore
                    // runs once per tab, after that tab's one-second wait.
                    Tabs.IterateTabAndDo<TabChat>((tabVM) =>
                    {
                        Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                        {
                            tabVM.MoveChatMsgToList(" ", Resources.IDS_ERR_CONNECTION_LOST, false, true, true);

                            // The await resumes on the dispatcher. The connection-lost line stays
                            // visible for a second before SessionClosed fires.
                            await Task.Delay(1000);

                            HideLoadingView();
                            tabVM.SessionClosed?.Invoke(this);
                        }));
                    });

                    handled = true;
                    break;
            }
            if (!handled)
            {
                base.OnUpdateSessionState(state, extCode, refreshSrsList);
            }
        }

        /// <summary>
        /// Declines the credential request and hands back the credential it was given. With no
        /// await, the task completes at once.
        /// </summary>
        public async override Task<(bool, OSCredential)> OnRequestOSCredentialAsync(OSCredential credential)
        {
            return (false, credential);
        }
        #endregion Cloud session
        /// <summary>
        /// The base handling runs first. The tab then gets its title and the chat session icon.
        /// </summary>
        public override void OnPageLoaded(ITabBase tabBase)
        {
            base.OnPageLoaded(tabBase);
            UpdateTabTitle(tabBase);
            SetTabIcon(tabBase.UIKey, TabIconId.SessionChat, true);
        }

        protected override void StartSession(bool setPos)
        {
            // The start notice is only queued on the dispatcher. base.StartSession runs without
            // waiting for the notice to appear.
            Tabs.IterateTabAndDo<TabChat>((tabVM) =>
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    tabVM.MoveChatMsgToList(" ", Resources.IDS_STATUS_SYS_START_CHAT, false, true, false);
                }));
            });
            base.StartSession(setPos);
        }

        public override void OnReceiveChatData(string msg)
        {
            // What the other side writes is queued on the dispatcher for every chat tab, under the
            // computer's name.
            Tabs.IterateTabAndDo<TabChat>((tabVM) =>
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    tabVM.MoveChatMsgToList(_sessionDataModel.BaseSetting.ServerName, msg, false, false, false);
                }));
            });
        }

        /// <summary>
        /// Always returns true. Closing a chat tab is carried out by the message-box callbacks, not
        /// by the return value.
        /// </summary>
        protected override bool GetPermission(ITabBase tabVM, string cmd)
        {
            bool retVal = true;
            switch (cmd)
            {
                case "closetab":
                case "CloseWindow":
                    {
                        var tc = tabVM as TabChat;
                        if (tc != null)
                        {
                            // IsClosing is set before the box opens, so a second close request
                            // adds no second box. Only Cancel clears it. OK and Close leave it set
                            // while the tab goes away.
                            if (!tc.IsClosing)
                            {
                                // Only a close of a tab that is not selected brings its window to
                                // the front first, so the prompt appears over the right chat. The
                                // window close command skips this.
                                if(cmd == "closetab" && !tc.IsSelected)
                                {
                                    RequestSetWindowState(tabVM?.UIKey, WinState.BringToFront);
                                }
                                tc.IsClosing = true;
                                ShowModalMessageBox(Resources.IDS_OFFLINECHAT_MSG_EX_TITLE, Resources.IDS_CONFIRM_CLOSE_CHAT_SESSION,
                                    ModalMsgBoxType.SaveAndCloseChat, new KeyValuePair<string, Action<object>>[]{
                                new KeyValuePair<string, Action<object>>("OK", async(o)=>{
                                    // OK hands saving and closing to the tab's own command handler
                                    // under "SaveAndCloseChat".
                                    tc.CommandAction.Execute("SaveAndCloseChat");
                                }),
                                new KeyValuePair<string, Action<object>>("Close", (o)=>{
                                    // Close asks for the UI to be closed without saving.
                                    RequestUIClose(tabVM?.UIKey);
                                }),
                                new KeyValuePair<string, Action<object>>("Cancel", (o)=>{
                                    tc.IsClosing = false;
                                })
                                    }, tabVM);
                            }
                        }
                        else
                        {
                            // A tab that is not a TabChat is closed at once, with no prompt.
                            RequestUIClose(tabVM?.UIKey);
                        }
                    }

                    break;
            }

            return retVal;
        }

        public string OnGetFeatureJsonAuthInfo()
        {
            var json = new RemoteAuthInfoJson(null, true);
            // Uses the current culture's name, e.g. "en-US", as the language code.
            json.LanguageCode = System.Globalization.CultureInfo.CurrentCulture.Name;

            // A 64-bit flag set with only bit 23 raised, sent as a hex string in FeatureOp.
            BitFlags featureOp = new BitFlags(64);
            featureOp.SetFlag(23u, true);
            json.FeatureOp = featureOp.ToHexString();

            return json.ToJsonString();
        }
    }
}
