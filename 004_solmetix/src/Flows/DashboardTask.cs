/*
 * Runs the dashboard session as a background task. Raw and JSON messages from the session UI
 * arrive over the internal socket, and JSON responses are matched to open tabs. When the UI
 * reports that a page is shown, the task pins or unpins the tab and brings its window to the
 * front. Commands relayed from tab view models all pass through ExecuteCommandAction: commands
 * identified by prefix go to async handlers that return a response code, and fixed command names
 * are handled in a switch covering navigation, logout, options, external links and two-step
 * verification. Shared state includes the Tabs registry, the session data model, ClientDataObj and
 * the SR API handler, which InitLogger waits on before it switches to the socket logger.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Claims;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;

using CommunityToolkit.Mvvm.Input;
using Microsoft.Web.WebView2.Wpf;

using solmetix.Cloud.APIs;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Log;
using solmetix.RemoteUsb;
using solmetix.Sessions.Kibana;
using solmetix.SRRemoteOP;
using solmetix.Utilities;
using solmetix.ViewModel;

using static solmetix.Communication.BidirectionalSocket;
using static solmetix.definitions.Consts;
using solmetix.definitions;
using solmetix.Notifications;
using static solmetix.Utilities.Win32;
using static solmetix.Utilities.AsyncHelper;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, IToolSessionListener
    {
        private const int PROPORTION_TIME_TO_UPDATE_TOKENS = 950;  // the 5% is for a pipe's latency
        private const int TIMESPAN_DELAY_PLAY_SOUND = 2 * 1000;     // ms
        private const int TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN = 10 * 1000;      // ms
        private Window _loginWindow = null;
        /// <summary>
        /// Read by the GotoOption command: while null, the option page is opened through
        /// ShowOptionAsDialog; once set, the same window is shown again as a modal dialog.
        /// </summary>
        private Window _configWindow = null;

        /// <summary>
        /// Shared API handler: InitLogger polls it before using it as the socket logger's channel,
        /// and commands use it for debug logs, update checks, password reset and the two-step
        /// verification auth method and token.
        /// </summary>
        private SRAPIHandler _srAPIHandler = null;
        /// <summary>
        /// Backing field for the lazily created KibanaHelper; stays null until that property is
        /// first read.
        /// </summary>
        private KibanaReportHelper _kibanaHelper;
        private TaskCompletionSource<int> _tcsSessionCount;
        /// <summary>
        /// Sampled from the USB service state on GotoOption; InstallDeviceRedirectionDriver passes
        /// its negation to DoInstallUsbService, so that command flips the state as it was last
        /// sampled.
        /// </summary>
        private bool _isDeviceRedirectionDrvInstalled;
        /// <summary>
        /// Reused as a 5000 ms window in several places: the session count request on logout,
        /// polling for the computer list page, and the USB stub timeout timer.
        /// </summary>
        private const int TIMESPAN_IDLE_CHECK = 5 * 1000;          // ms
        private int _idleTime;
        public SRAPIHandler APIHandler => _srAPIHandler;

        /// <summary>
        /// Returns null while CloudMgr has not been assigned, instead of throwing.
        /// </summary>
        public CloudCtrl CloudControl => CloudMgr == null ? null : CloudMgr.CloudControl;
        public CloudManager CloudMgr { get; private set; }

        /// <summary>
        /// Built on first read from the session model's version, UUID and team id, with the team
        /// type cast to int; later reads return the same cached instance, so the values captured at
        /// that first read are kept.
        /// </summary>
        public KibanaReportHelper KibanaHelper
        {
            get
            {
                if (_kibanaHelper == null)
                {
                    _kibanaHelper = new KibanaReportHelper(_sessionDataModel.BaseSetting.AppInformation.Version,
                                                           KibanaEndpointType,
                                                           _sessionDataModel.BaseSetting.AppInformation.UUID,
                                                           OEM,
                                                           _sessionDataModel.TeamId,
                                                           (int)_sessionDataModel.TeamType,
                                                           ComputerListVersion.V4);
                }

                return _kibanaHelper;
            }
        }

        /// <summary>
        /// Carries state shared across commands and responses, such as SessionCount,
        /// ReasonForLogout and the notification manager used by GotoInbox.
        /// </summary>
        public ClientData ClientDataObj { get; private set; } = new ClientData();
        public DashboardTask(App app = null) : base(app)
        {
            // The ShowPage delegate ignores its key and page arguments and always marshals
            // ShowComputerListHome onto the UI thread.
            SessionType = SessionTypeDefs.Dashboard;
            // Back to the classic home page: the computer list.
            _sessionDataModel.ShowPage = (uiKey, page) => AsyncHelper.RunInUIThread(async () => await ShowComputerListHome());
        }

        public override string ModuleName => "Dashboard task";

        /// <summary>
        /// Guards the check-and-clear of IsRunning in OnTaskEnding so that concurrent callers
        /// cannot both save the window dimensions.
        /// </summary>
        readonly object _objEndingLock = new object();
        readonly object _lockIdleTick = new object();
        common.ClipboardHelper.ClientCBMgr _clipboardMgr = new common.ClipboardHelper.ClientCBMgr();

        public override async Task Run()
        {
            // The base Run is awaited first, so oper starts only after the base task's Run has
            // completed.
            await base.Run();
            await oper();
        }

        protected override void OnReceiveRaw(UIReqTag tag, byte [] data, int bytesReceived, int socketId = 0)
        {
            // TabWinEvent and Relay are consumed here and not passed to the base class; every
            // other tag is logged and forwarded to base.OnReceiveRaw.
            switch (tag)
            {
                case UIReqTag.TabWinEvent:
                    ApplyTabWinEvent(data);
                    break;

                case UIReqTag.Relay:
                    HandleRelay(data, bytesReceived);
                    break;

                default:
                    if (tag != UIReqTag.TabWinEvent)
                        CLogger.LOG_INFO(ModuleName, "OnReceiveRaw()=>tag:{0}, socket:{1}, received:{2}", (int)tag, socketId, bytesReceived);

                    base.OnReceiveRaw(tag, data, bytesReceived, socketId);
                    break;
            }
        }

        protected override bool OnReceiveJson(JsonNode jNode, int socketId = 0)
        {
            // The base class gets the first chance at the message; the fallback below runs only
            // when the base did not handle it.
            bool handled = base.OnReceiveJson(jNode, socketId);

            // The socket id is recorded for every JSON message, whether or not it ends up handled.
            SocketId = socketId;

            if (!handled)
            {
                // The fallback applies only when this process holds the client role on the
                // internal socket; messages missing a Result field are logged and left unhandled.
                if (InternalSocket?.Role != BidirectionalSocket.RoleType.Client)
                {
                    CLogger.LOG_INFO(ModuleName, "Not a bg app.2");
                }
                else if (jNode == null)
                {
                    CLogger.LOG_INFO(ModuleName, "Unknown json.2");
                }
                else if (jNode["Result"] == null)
                {
                    CLogger.LOG_INFO(ModuleName, "Result not found.2");
                }
                else
                {
                    // Stays -1 when Response is absent, so such messages never match the single
                    // response code recognised below.
                    int response = -1;
                    if (jNode["Response"] != null)
                        response = jNode["Response"]!.GetValue<int>();

                    if (response == 5)
                    {
                        string uiKey = jNode["UIKey"]!.GetValue<string>();
                        TabInfo tabInfo = null;
                        Tabs.TryGetValue(uiKey, out tabInfo);
                        // When the UIKey is not registered, a home page of type
                        // SosPlusComputerList gets a temporary TabInfo that points at the home
                        // tab; it is not added to Tabs and lives only for this call.
                        if (tabInfo == null)
                        {
                            // Use default key from the response of session ui instead use Home instance (it would break session's listener)
                            // Create home instance for UIKey only(Only for choosing home page directly not in conn->info->home case).
                            if (HomePage == HomePageType.SosPlusComputerList)
                            {
                                TabBase tabHome = TryGetHomePage();
                                if (tabHome != null)
                                {
                                    tabInfo = new TabInfo
                                    {
                                        UITemplateId = -1,
                                        Key = tabHome.UIKey,
                                        ViewModel = tabHome,
                                        SocketId = socketId
                                    };
                                    // The JSON's UIKey is rewritten to the home tab's key so that
                                    // OnUIUpdated and the base class see the same key as the
                                    // synthesized TabInfo.
                                    jNode["UIKey"] = tabHome.UIKey;
                                }
                            }
                        }

                        if (tabInfo != null)
                        {
                            OnUIUpdated(tabInfo, jNode);
                            // The method returns true for this path only when a TabInfo was found
                            // or synthesized and OnUIUpdated ran.
                            handled = true;
                        }
                        else
                        {
                            CLogger.LOG_INFO(ModuleName, " response {0} slipped through the net", response);
                            CLogger.LOG_DEBUG(ModuleName, "{0}", jNode.ToJsonString());
                        }
                    }
                }
            }   // if (!handled)

            return handled;
        }

        protected override void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            // Base handling runs before the response-specific reactions below, and it sees the
            // same JSON node.
            base.OnUIUpdated(info, jNode);
            int response = -1;
            if (jNode!["Response"] != null)
            {
                response = jNode["Response"]!.GetValue<int>();
                switch (response)
                {
                    case (int)UIRespDefs.UI_RESP_SHOW:
                        // A missing UITemplateId becomes 0. Only the low byte is compared against
                        // Home and HomeOrg, so an id whose higher bits are set still counts as a
                        // home page when its low byte matches.
                        int uiTemplateId = jNode["UITemplateId"] == null ? 0 : jNode["UITemplateId"]!.GetValue<int>();
                        // First time for UI ready
                        if ((uiTemplateId & 0xFF) == (int)UITemplate.Home || (uiTemplateId & 0xFF) == (int)UITemplate.HomeOrg)
                        {
                            var tabHome = TryGetHomePage();
                            // The ready handling runs only for the registered home tab's key;
                            // another tab using a home template does not trigger it.
                            if (info.Key == tabHome?.UIKey)
                                OnHomeTabReady();
                        }

                        // Show inbox only.
                        if ((uiTemplateId & int.MaxValue) == (int)UITemplate.Inbox)
                        {
                            info.ViewModel.IsPinned = false;
                        }
                        else
                        {
                            info.ViewModel.IsPinned = true;
                        }

                        // Every show response brings the window to the front, whether the tab was
                        // pinned or unpinned.
                        RequestSetWindowState(info.ViewModel.UIKey, WinState.BringToFront);
                        break;

                    case (int)UIRespDefs.UI_RESP_CLIENT_COUNT_IN_ALL_SESSIONS:
                        // The count parsed from the response replaces the stored session count
                        // that the Logout command reads.
                        ClientDataObj.SessionCount = HandleClientCount(jNode);
                        break;

                    default:
                        break;
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, " response is empty:{0}", jNode?.ToJsonString());
            }
        }

        protected override bool InitLogger()
        {
            bool result = true;
            // Only a process in the client role switches loggers here; otherwise the method
            // returns without changing the logger.
            if (InternalSocket.Role == RoleType.Client)
            {
                // Use polling to use the socket logger unless timeout.
                DoItOrCancelIfAsync(15 * 1000, 1 * 1000,
                        () =>
                        {
                            // Check it until socket buffer is ready
                            if (_srAPIHandler != null && _srAPIHandler.IsAlive() && _srAPIHandler.IsRunning())
                                return true;

                            return false;
                        },
                        // true
                        async () =>
                        {
                            var logType = LOG_TYPE.BK_SOCKET_LOGGER;
                            // The log name is keyed by the current process id, and the API handler
                            // is passed so that log lines travel over its socket.
                            if (!CLogger.Init(logType, $"v4_{Process.GetCurrentProcess().Id}", _srAPIHandler))
                            {
                                // The socket logger failed, so log the reason to the file logger and exit.
                                if (CLogger.Init(LOG_TYPE.FILE_LOGGER, $"v4_{Process.GetCurrentProcess().Id}"))
                                {
                                    CLogger.LOG_ERR(ModuleName, "Exit due to failure to initialize the logger. Type:{0}", (int)logType);
                                    App.Current.Shutdown();
                                }
                            }
                        },
                        // false
                        async () =>
                        {
                            // Use file logger
                            if (CLogger.Init(LOG_TYPE.FILE_LOGGER, $"v4_{Process.GetCurrentProcess().Id}"))
                            {
                                CLogger.LOG_ERR(ModuleName, "Exit 'cause V3 socket isn't alive");
                                App.Current.Shutdown();
                            }
                        }
                );
            }

            // Always true: the outcome of the polling is handled inside the callbacks above, not
            // through this return value.
            return result;
        }

        protected async Task ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
        {
            // A null or empty command is ignored without logging.
            if (string.IsNullOrEmpty(cmd))
                return;

            if (info?.ViewModel is TabComputerList == false)
                CLogger.LOG_INFO(ModuleName, "!!!Not TabComputerList!!!({0})", info.ViewModel?.GetType()?.Name);

            // Null when info is null or its view model is not a TabBase; the handlers that take vm
            // receive that null as it is.
            var vm = info?.ViewModel as TabBase;

            CLogger.LOG_INFO(ModuleName, "ExecuteCommandAction({0})", cmd);
            bool handled = false;
            // Handled commands only!!
            int response = (int)UIRespDefs.UI_RESP_EXECUTE_CMD_FAILED;
            string relatedTopic = string.Empty;
            // Prefix matching lets arguments follow the command name. The branches are tested in
            // order, so a command that begins with an earlier prefix is always routed to that
            // earlier branch.
            if (cmd.StartsWith("LaunchSession"))
            {
                handled = true;
                response = await HandleLaunchSession(cmd);
                relatedTopic = "LaunchSession";
            }
            else if (cmd.StartsWith("ConnectionPool"))
            {
                handled = true;
                response = await HandleConnectionPool(cmd, vm);
                relatedTopic = "ConnectionPool";
            }
            else if (cmd.StartsWith("RdsPool"))
            {
                handled = true;
                response = await HandleRdsPool(cmd, vm);
                relatedTopic = "RdsPool";
            }
            else if (cmd.StartsWith("UserPreference"))
            {
                handled = true;
                response = await HandleUserPreference(cmd, vm);
                relatedTopic = "UserPreference";
            }
            else if (cmd.StartsWith("SwitchAccount"))
            {
                handled = true;
                response = await HandleLoginWithAccount(cmd);
                relatedTopic = "SwitchAccount";
            }
            else if (cmd.StartsWith("RunDiagnosticTool"))
            {
                handled = true;
                response = await HandleRunDiagnosticTool(cmd);
                relatedTopic = "RunDiagnosticTool";
            }
            else if (cmd.StartsWith("ClearOsc"))
            {
                handled = true;
                response = await HandleClearOsc(cmd, info.ViewModel as TabBase);
                relatedTopic = "ClearOsc";
            }
            else if (cmd.StartsWith("OpenUrl"))
            {
                handled = true;
                response = await HandleOpenUrl(cmd);
                relatedTopic = "OpenUrl";
            }
            else if (cmd.StartsWith("SwitchTeam"))
            {
                handled = true;
                response = await HandleSwitchAccountTeam(cmd);
                relatedTopic = "SwitchTeam";
            }
            else if (cmd.StartsWith("InboxMenuProperties"))
            {
                handled = true;
                // The inbox menu handlers run synchronously and return their response code
                // directly.
                response = HandleInboxUnread(cmd);
                relatedTopic = "InboxMenuProperties";
            }
            else if (cmd.StartsWith("InboxMenuVisible"))
            {
                handled = true;
                response = HandleInboxVisible(cmd);
                relatedTopic = "InboxMenuVisible";
            }
            else if (cmd.StartsWith("ShowAssignGroup"))
            {
                handled = true;
                response = await ShowAssignGroup(cmd, info);
                relatedTopic = "ShowAssignGroup";
            }
            else if (cmd.StartsWith("GroupOp"))
            {
                handled = true;
                response = await HandleGroupOperation(cmd, info);
                relatedTopic = "GroupOp";
            }
            else if (cmd.StartsWith("AddShortcut"))
            {
                handled = true;
                response = await HandleAddShortcut(cmd, info);
                relatedTopic = "AddShortcut";
            }

            if (handled)
            {
                // Success and the no-one-home code end quietly; any other code is passed with its
                // topic to HandleRelatedError.
                if (response == (int)UIRespDefs.UI_RESP_EXECUTE_CMD_SUCCEEDED
                    || response == (int)UIRespDefs.UI_RESP_EXECUTE_CMD_NOBODYHOME)
                    return;

                HandleRelatedError(response, relatedTopic);
                return;
            }

            // Not covered commands
            switch (cmd)
            {
                case "ToolbarDisConn":
                    handled = true;
                    break;

                case "CloseAllSessions":
                    handled = true;
                    // Closing is forced only when the logout reason is ForceLogout or
                    // UpdateRefreshTokenFailed; a user-initiated logout closes sessions without
                    // forcing.
                    bool force = ClientDataObj.ReasonForLogout == LogoutReason.ForceLogout ||
                                 ClientDataObj.ReasonForLogout == LogoutReason.UpdateRefreshTokenFailed;
                    RequestClosingAllSessions(force);
                    break;

                case "Refresh":
                    // Refresh computer list page
                    if (Tabs.FindFirst(out TabComputerList tabCList))
                    {
                        tabCList.OnLoadingAnimation?.Invoke(true);
                    }

                    ClearServerList();

                    await Preference(null, false);
                    DoGetFeatures();
                    DoGetPolicySrc();
                    DoGetComputerList();

                    handled = true;
                    break;

                case "Logout":
                    handled = true;
                    // Waits up to 5000 ms for the session count. A confirmation dialog appears
                    // only when at least one session is open and a home page exists; otherwise
                    // logout proceeds at once.
                    ClientDataObj.SessionCount = await RequestSessionCountAsync(TIMESPAN_IDLE_CHECK);
                    TabBase tabSub = TryGetHomePage();
                    if (ClientDataObj.SessionCount > 0 && tabSub != null)
                    {
                        string title = Properties.Resources.IDS_MSG_SWITCH_USER_DESC;
                        string content = string.Empty;
                        ModalMsgBoxType msgBoxType = ModalMsgBoxType.OKCancel;
                        // A user-initiated logout shows the logout wording with a checkbox asking
                        // whether to clear the account; any other reason shows the switch-user
                        // wording without content or checkbox.
                        if (ClientDataObj.ReasonForLogout == LogoutReason.LogoutByUser)
                        {
                            title = Properties.Resources.IDS_MSG_LOGOUT_DESC;
                            content = Properties.Resources.IDS_MSG_BOX_ASK_CLEAR_ACCOUNT;
                            msgBoxType = ModalMsgBoxType.OKCancelWithCheckbox;
                        }

                        // The LoggingOut flag is raised before the dialog appears; Cancel clears
                        // it again, and OK goes on to Logout.
                        SetInSessionFlag(InSessionStatusFlag.LoggingOut, true);
                        ShowModalMessageBox(Properties.Resources.IDS_COMMON_WARNING,
                                            title,
                                            content,
                                            msgBoxType,
                                            [
                                                new("OK", async (object o) =>
                                                {
                                                    await Logout(string.Empty, TabLogin.MessageType.Error);
                                                }),
                                                new("Cancel", async (object o) =>
                                                {
                                                    SetInSessionFlag(InSessionStatusFlag.LoggingOut, false);
                                                })
                                            ],
                                            tabSub);

                        RequestSetWindowState(tabSub.UIKey, WinState.BringToFront);
                    }
                    else
                    {
                        await Logout(string.Empty, TabLogin.MessageType.Error);
                    }
                    break;

                case "GotoOption":
                    // The service state is refreshed here so that a later
                    // InstallDeviceRedirectionDriver command toggles relative to the current
                    // state.
                    _isDeviceRedirectionDrvInstalled = RemoteUsbAutoRedirectHelper.IsUsbServiceRunning();

                    // Show as dialog if in login stage?
                    if (!IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully))
                    {
                        if (_configWindow == null)
                        {
                            ShowOptionAsDialog(TabOptionConfig.OptionPage.OptionGeneral);
                        }
                        else
                        {
                            _configWindow.ShowDialog();
                        }
                    }
                    else
                    {
                        // Try to figure out the home page ui first.
                        TryGetHomePage();
                        if (Tabs.FindFirst(out TabOptionConfig tabOption))
                        {
                            RequestSetWindowState(tabOption.UIKey, WinState.BringToFront);
                        }
                        else
                        {
                            ShowPageSubordinateToHome(UITemplate.OptionConfig, true);
                        }
                    }
                    break;

                case "GotoComputerList":
                    if (Tabs.FindFirst(out TabComputerList tabCList2))
                    {
                        RequestSetWindowState(tabCList2.UIKey, WinState.BringToFront);
                    }
                    else
                    {
                        // With the combined SOS and computer list home, the list opens as a
                        // subordinate page; otherwise a separate computer list page is created.
                        if (HomePage == HomePageType.SosPlusComputerList)
                        {
                            ShowPageSubordinateToHome(UITemplate.ComputerList, false);
                            // Polls every 1000 ms for up to 5000 ms until the computer list tab
                            // reports PageLoaded, then applies its UI functions and requests the
                            // list.
                            DoItIf(TIMESPAN_IDLE_CHECK, 1000,
                                () =>
                                {
                                    if (Tabs.FindFirst(out TabComputerList tabCList3) && tabCList3.PageLoaded)
                                        return true;

                                    return false;
                                },
                                () =>
                                {
                                    if (Tabs.FindFirst(out TabComputerList tabCList3))
                                    {
                                        tabCList3.ApplyUIFunctions();
                                        DoGetComputerList();
                                    }
                                });
                        }
                        else
                        {
                            CreateComputerListPage();
                        }
                    }
                    break;

                case "GotoSos":
                    // An existing SOS tab is brought forward and focused; otherwise it opens
                    // either as the home page or as a page under the home page, depending on the
                    // home page type.
                    if (Tabs.FindFirst(out TabSos tabSos))
                    {
                        RequestSetWindowState(tabSos.UIKey, WinState.BringToFront);
                        tabSos.OnSetFocus?.Invoke();
                    }
                    else
                    {
                        if (HomePage == HomePageType.SosPlusComputerList)
                        {
                            ShowSosAsHome(false);
                        }
                        else
                        {
                            ShowPageSubordinateToHome(UITemplate.Sos, true);
                        }
                    }
                    break;

                case "GotoServiceDesk":
                    DoRunServiceDesk();
                    break;

                case "GotoInbox":
                    ShowInboxDialog(vm);
                    // Runs in the background: the read state is updated through the notification
                    // manager with message id 0 and the all-messages filter, then after a 3 second
                    // wait for the page, every message in every notification session is marked
                    // read.
                    _ = Task.Run(async () =>
                    {
                        // Clear new message flag
                        ClientDataObj.NtfManager.OnUpdateMessageReadState(0, (int)inbox.v1.models.InboxFilterType.INBOX_FILTER_TYPE_ALL, NotificationPlacement.Inbox);

                        // Waiting for page is ready.
                        await Task.Delay(3000);

                        if (Tabs.Finds(out List<TabNotificationSession> listTabNotification))
                        {
                            foreach (TabNotificationSession tabNS in listTabNotification)
                            {
                                foreach (var obj in tabNS.InboxDataModel.Messages)
                                {
                                    obj.IsRead = true;
                                }
                            }
                        }
                    });

                    // Update unread count in inbox menu

                    if (Tabs.Finds(out List<TabNotificationSession> listNotificationSession))
                    {
                        foreach (TabNotificationSession tabNS in listNotificationSession)
                        {
                            tabNS.UpdateInboxStatus(false);
                        }
                    }
                    break;
                #region State page

                case "InstallDeviceRedirectionDriver":
                    // Only when the install call returns true are two timers started: a check
                    // every 1 second and a 5000 ms timeout.
                    if (DoInstallUsbService(!_isDeviceRedirectionDrvInstalled))
                    {
                        // Wait to update Toggle Button status
                        SetTimer((int)TimerHandles.STUBTIMER_CHECK_USB, 1 * 1000, OnTimerCheckUsbStub);

                        SetTimer((int)TimerHandles.STUBTIMER_CHECK_USB_TIMEOUT, TIMESPAN_IDLE_CHECK, OnTimerCheckUsbStubTimeout);
                    }
                    break;

                case "ShowBusinessSupport":
                    // Shell execution hands the address to the system's default handler instead of
                    // starting it as an executable.
                    Process.Start(new ProcessStartInfo(URL_SELRONO_BUSINESS_SUPPORT) { UseShellExecute = true });
                    break;

                case "CheckServerConnectivity":
                    Process.Start(new ProcessStartInfo(URI_SELRONO_SERVER_CONNECTIVITY) { UseShellExecute = true });
                    break;

                case "CheckServerStatus":
                    Process.Start(new ProcessStartInfo(URL_SELRONO_SERVER_STATUS) { UseShellExecute = true });
                    break;

                case "ShowSetupRemotePrint":
                    Process.Start(new ProcessStartInfo(URL_SETUP_REMOTE_PRINT) { UseShellExecute = true });
                    break;

                case "ShowSendDebugLog":
                    // Centers a 300 by 250 window on the monitor under the cursor. For a 1920 by
                    // 1080 monitor at the origin, posX = (1920 - 300) / 2 = 810 and posY = (1080 -
                    // 250) / 2 = 415.
                    W32Point pos = new W32Point();
                    solmetix.Utilities.Win32.GetCursorPos(ref pos);
                    System.Windows.Rect rcScr = solmetix.Utilities.Win32.GetMonitorRectFromPointer(pos.X, pos.Y);
                    int width = 300;
                    int height = 250;
                    int posX = (int)(rcScr.Left + (rcScr.Width - width) / 2);
                    int posY = (int)(rcScr.Top + (rcScr.Height - height) / 2);
                    _srAPIHandler.DoShowSendDebugLog(posX, posY, width, height);
                    break;

                case "CheckForUpdate":
                    _srAPIHandler.DoCheck4Update();
                    break;

                case "GotoWebConsole":
                    OpenWebConsole();
                    break;

                //[Kibana Feature Report] Web Console Button
                case "GotoWebConsoleByToolbar":
                    // The toolbar variant reports the web console feature to Kibana with a count
                    // of 1 before opening the console, unlike GotoWebConsole.
                    SendKibanaFeatures(KIBANA_FEATURE_ID.WEB_CONSOLE_BUTTON, 1);
                    OpenWebConsole();
                    break;
                
                case "ThemeChanged":
                    CheckTheme();
                    break;

                case "AddNewSrs":
                    AddRemoteComputer(info);
                    break;

                case "AddMyCalendar":
                    AddMyCalendar(info);
                    break;

                case "UnderConstruction":
                    ShowModalMessageBox("!", "Under development...");
                    break;

                case "CloseAndBack2V3NextTime":
                    TabBase tabHome = TryGetHomePage();
                    // Without a home page this command does nothing, so no prompt is shown.
                    if (tabHome == null)
                        break;
                    RequestSetWindowState(tabHome.UIKey, WinState.BringToFront);
                    string backTitle = Properties.Resources.IDS_V4_RETURN_TO_CLASSIC_APP_INTERFACE;
                    string backContent = Properties.Resources.IDS_V4_RETURN_TO_CLASSIC_APP_INTERFACE_DESC;
                    ShowModalMessageBox(backTitle, backContent, ModalMsgBoxType.YesNoWithTextInput,
                                        [
                                            new("OK", o =>
                                            {
                                                // Only a true result acts. The home tab's Tag string
                                                // is paired with the Home template id and handed to
                                                // ShowSos on a worker thread.
                                                if (o is true)      // Click yes button => true
                                                {
                                                    string str = (string)tabHome.Tag;
                                                    KeyValuePair<int, string> pair = new KeyValuePair<int, string>((int)UITemplate.Home, str);
                                                    Task.Run(()=>_sessionDataModel.ShowSos(tabHome.UIKey, pair));
                                                }
                                            })
                                        ],
                                        tabHome
                                       );
                    break;

                case "GoToAccountPage":
                    GoToOptionPage(TabOptionConfig.OptionPage.OptionAccount);
                    break;

                case "GiveUsFeedback":
                    ShowFeedbackWindow();
                    break;
                case "GoToAboutPage":
                    GoToOptionPage(TabOptionConfig.OptionPage.OptionAbout);
                    break;

                case TabSos.CMD_UPDATE_SOS_INVITATION:
                    // the template list comes again from the backend (a saved one included)
                    if (Tabs.FindFirst(out TabSos tabSosInvite))
                    {
                        // The templates are fetched again from the backend and imported only on
                        // BE_SUCCESS; a failed or null result leaves the SOS tab's current list
                        // unchanged.
                        var list = await SosInvitationTemplatesOperation(Cloud.ApiSosInvitation.Function.Get, null);
                        if (list?.Result == (int)ServerResponseCode.BE_SUCCESS)
                            tabSosInvite.InvitationViewModel.Import(list);
                    }
                    break;

                case "GetTeamList":
                    var teamList = await TeamList();
                    // The home tab's callback receives the team list even when it is null or
                    // failed; the options team list is updated only on BE_SUCCESS.
                    AsyncHelper.RunInUIThread(() =>
                    {
                        TabHome tab;
                        Tabs.FindFirst(out tab);
                        tab?.OnTeamList?.Invoke(teamList);
                        // this version's reader: the options' team combo (OptionAccount)
                        if (teamList?.Result == (int)ServerResponseCode.BE_SUCCESS)
                            UpdateOptionConfigTeamList(teamList);
                    });

                    break;
                case "Show2SV":
                    ShowTwoStepVerificationWindow();
                    break;
                case "Verify2SV":
                    // Does nothing unless a two-step verification tab exists. Its attached window
                    // is hidden before verification starts, and the login tab is switched to its
                    // logging state.
                    if (!Tabs.FindFirst(out TabTwoStepVerification tab2SV))
                        break;
                    BaseAttachableWnd dlg = await FindAppWindow(tab2SV.HWNDAttached);
                    dlg?.Hide();
                    if (Tabs.FindFirst(out TabLogin tabLogin))
                    {
                        tabLogin.OnLogging?.Invoke(true, false);
                        // With SSO plus two-factor auth, verification uses the SSO account and the
                        // API handler's auth token; otherwise it uses the typed account and
                        // password.
                        if(_srAPIHandler.AuthMethod == (int)AuthMethodType.SSO_2FA)
                        {
                            CLogger.LOG_INFO(ModuleName, "sso+2fa auth");
                            DoVerify(tabLogin.SsoAccount, _srAPIHandler.XAuthToken, tab2SV.SecurityCode, tab2SV.TrustDevice);
                        }
                        else
                        {
                            DoVerify(tabLogin.UserAccount, tabLogin.Password, tab2SV.SecurityCode, tab2SV.TrustDevice);
                        }
                    }
                    break;
                case "ResetUserIdleTick":
                    // Resets the idle tick to 0; the true argument is passed through to
                    // SetIdleTick.
                    SetIdleTick(0, true);
                    break;
                case "UpdateShowInboxUI":
                    List<TabNotificationSession> Sessions;
                    if (Tabs.Finds(out Sessions))
                    {
                        foreach (TabNotificationSession i in Sessions)
                        {
                            // Pushes the current ShowInboxUI preference to every open notification
                            // session.
                            i.UpdateShowInboxUI(_sessionDataModel.Preference.ShowInboxUI);
                        }
                    }
                    break;
                case "ForgotPwd":
                    // Acts only when the command came from a login tab; the reset request uses the
                    // email entered on that tab.
                    if (info.ViewModel is TabLogin tabLogin2)
                    {
                        CLogger.LOG_INFO(ModuleName, "Hello world, ForgotPwd: "+ tabLogin2.ResetEmail);
                        _srAPIHandler.DoResetPwd(tabLogin2.ResetEmail);
                    }
                    break;

                default:
                    // Other commands.
                    break;
                    #endregion
            }
            return;
        }

        private void TabVM_CommandRelay(ITabBase tabBase, string param)
        {
            if (tabBase == null)
                return;

            TabInfo tabInfo;
            // Commands from a tab that is not registered in Tabs are dropped without logging, and
            // the JSON node passed along is always a new empty object.
            if (Tabs.TryGetValue(tabBase.UIKey, out tabInfo))
            {
                // The task is not awaited; exceptions thrown by the command handlers are logged
                // when it faults.
                _ = ExecuteCommandAction(param, tabInfo, new JsonObject()).ContinueWith(
                    t => CLogger.LOG_ERR(ModuleName, "ExecuteCommandAction({0}) failed:{1}", param, t.Exception),
                    TaskContinuationOptions.OnlyOnFaulted);
            }
        }

        protected void OnTaskEnding()
        {
            lock (_objEndingLock)
            {
                // The IsRunning check and clear happen under the lock, so dimensions are saved
                // once even if ending is requested more than once.
                if (IsRunning)
                {
                    IsRunning = false;

                    CLogger.LOG_INFO(ModuleName, "ending...");
                    _sessionDataModel.Preference.SaveDimensions(SessionType);
                }
            }
        }

        //
        // Task private methods
        //
        private void OnHomeTabReady()
        {
            // Called from OnUIUpdated when a show response with a home template arrives for the
            // home tab's key. The menus are set on the home window before the home page data is
            // initialized.
            TabBase tabHome = TryGetHomePage();

            if (tabHome == null)
            {
                CLogger.LOG_ERR(ModuleName, "Home tab isn't ready!");
                return;
            }

            RequestToSetMenusOnTabWin(tabHome.UIKey);
            // The home page's first data: the preference, the computer list, the notifications.
            InitializeHomePage();
        }

        public void OnPageDataBinding(ITabBase tabBase)
        {
            CLogger.LOG_DEBUG(ModuleName, "page binding:{0}", tabBase.UIKey);
            // With the combined SOS and computer list home, the SOS tab is allowed unattended
            // streamers; a computer list tab initializes its UI data whatever the home page type.
            if (HomePage == HomePageType.SosPlusComputerList)
            {
                if (tabBase is TabSos tSos)
                {
                    tSos.AllowUnattendedStreamers = true;
                }
            }

            if (tabBase is TabComputerList tCL)
            {
                tCL.InitUIData();
            }
        }
    }//
}//
