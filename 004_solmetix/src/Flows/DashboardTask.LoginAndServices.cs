/*
 * Runs the dashboard task's login window, the launch arguments and socket requests for sessions,
 * and its cloud-service calls. ShowLogin creates or reuses one login window and places it from a
 * saved dimension or centered on the monitor; it then fills the login tab once that tab is loaded.
 * HideLogin and the location handler write the window bounds back as dimension 0. Other processes
 * are reached over InternalSocket with small JSON messages; the session-count request is paired
 * with a TaskCompletionSource that HandleClientCount completes. ApplyLoginInfo copies a login's
 * API data into the shared settings model, and the Service, Preference and StreamerDetails
 * wrappers each return an error code, an API code and a parsed result.
 */
using SRWebview.Prefrence;
using common.Utilities;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Effects;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.SRRemoteOP;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, IToolSessionListener
    {
        public void ShowLogin(string msg = "", TabLogin.MessageType type = TabLogin.MessageType.Error)
        {
            // Everything runs on the UI thread because it creates and moves a WPF window and reads
            // its DPI.
            AsyncHelper.RunInUIThread(() =>
            {
                // The window is created only once and reused afterwards, so the Closed and
                // LocationChanged handlers are attached once per window.
                if (_loginWindow == null)
                {
                    // Width and height are pinned at 1024 by 640 by making default, minimum and
                    // maximum equal; the centering code below relies on those same two numbers.
                    var sessionWnd = new SessionWnd(UITemplate.Login, this, true, "", false, false, true)
                    {
                        DefaultWidth = 1024,
                        DefaultHeight = 640,
                        MinWidth = 1024,
                        MinHeight = 640,
                        MaxWidth = 1024,
                        MaxHeight = 640
                    };
                    _loginWindow = sessionWnd;
                    _loginWindow.Closed += OnLoginClosed;
                    _loginWindow.LocationChanged += OnLoginLocationChanged;
                }

                // The DPI is read from the window itself and stored in the shared system
                // information before any placement math uses it.
                DpiScale curDpi = VisualTreeHelper.GetDpi(_loginWindow);
                _sessionDataModel.BaseSetting.SystemInformation.DPIScale = curDpi.DpiScaleX;

                // Dimension 0 is the slot that HideLogin and OnLoginLocationChanged write to, so a
                // saved position from an earlier run takes priority over centering.
                var dimension = _sessionDataModel.Preference.GetDimension(0, SessionType);

                if (!dimension.HasValue)
                {
                    // The 1024 by 640 size is scaled to physical pixels, centered in the monitor
                    // rectangle, and the result is divided back into device-independent units.
                    // Example: X 0, width 3840 and DpiScaleX 1.5 give (0 + (3840 - 1536) / 2) /
                    // 1.5 = 768.
                    var rcMonitor = Screens.GetMonitorRectFromWindow(IntPtr.Zero);
                    if (rcMonitor.Width > _loginWindow.ActualWidth)
                        _loginWindow.Left = (rcMonitor.X + (rcMonitor.Width - 1024 * curDpi.DpiScaleX) / 2) / curDpi.DpiScaleX;
                    else
                        _loginWindow.Left = 0;
                    if (rcMonitor.Height > _loginWindow.ActualHeight)
                        _loginWindow.Top = (rcMonitor.Y + (rcMonitor.Height - 640 * curDpi.DpiScaleY) / 2) / curDpi.DpiScaleY;
                    else
                        _loginWindow.Top = 0;
                }
                else
                {
                    // The saved position is used as stored, with no check against the current
                    // monitor.
                    _loginWindow.Left = dimension.Value.UIPos.X;
                    _loginWindow.Top = dimension.Value.UIPos.Y;
                }

                _loginWindow.ShowInTaskbar = true;
                _loginWindow.Show();
                // The fill work is handed to DoItIf with a condition that needs a TabLogin to
                // exist and the window to be loaded. The tab's view model is therefore touched
                // only after the window has produced it.
                _ = AsyncHelper.DoItIf(TIMESPAN_IDLE_CHECK, 1000, () =>
                    {
                        return (Tabs.FindFirst(out TabLogin _)) && _loginWindow.IsLoaded;
                    }, () =>
                    {
                        Tabs.IterateTabAndDo<TabLogin>((tabVM) =>
                        {
                            // An unset method on the tab falls back to the method last stored in
                            // the login information, so the branches below see SSO or another
                            // method.
                            if (tabVM.AuthMethod == (int)CloudAuthMethod.Unknown)
                                tabVM.AuthMethod = (int)_sessionDataModel.BaseSetting.LoginInformation.AuthMethod;
                            // AutoFillLogin submits whatever the tab already holds. Otherwise a
                            // stored account is copied only into an empty field of the selected
                            // method, and it is submitted only when StayLoggedIn is set.
                            if (tabVM.AutoFillLogin)
                            {
                                if (tabVM.AuthMethod == (int)CloudAuthMethod.SSO)
                                    tabVM.OnFillInfo?.Invoke(tabVM.SsoAccount, string.Empty, CloudAuthMethod.SSO);
                                else
                                    tabVM.OnFillInfo?.Invoke(tabVM.UserAccount, tabVM.Password, CloudAuthMethod.SPID);
                            }
                            else
                            if (!string.IsNullOrEmpty(_sessionDataModel.BaseSetting.LoginInformation.Account))
                            {
                                if (tabVM.AuthMethod == (int)CloudAuthMethod.SSO && string.IsNullOrEmpty(tabVM.SsoAccount))
                                {
                                    tabVM.SsoAccount = _sessionDataModel.BaseSetting.LoginInformation.Account;
                                    if (tabVM.StayLoggedIn)
                                    {
                                        tabVM.OnFillInfo?.Invoke(tabVM.SsoAccount, string.Empty, CloudAuthMethod.SSO);
                                    }
                                }
                                else if (tabVM.AuthMethod != (int)CloudAuthMethod.SSO && string.IsNullOrEmpty(tabVM.UserAccount))
                                {
                                    tabVM.UserAccount = _sessionDataModel.BaseSetting.LoginInformation.Account;
                                    if (tabVM.StayLoggedIn)
                                    {
                                        // Only the non-SSO path copies the stored password; the
                                        // SSO fill always passes an empty password.
                                        tabVM.Password = _sessionDataModel.BaseSetting.LoginInformation.Password;
                                        tabVM.OnFillInfo?.Invoke(tabVM.UserAccount, tabVM.Password, CloudAuthMethod.SPID);
                                    }
                                }
                            }

                            // The array is sized from Count() and then filled from the dictionary
                            // keys, so the tab's account list is a snapshot of the known accounts
                            // taken at this moment.
                            var tmpMyAccounts = new string[ClientDataObj.MyAccounts.Count()];
                            ClientDataObj.MyAccounts.Dictionary.Keys.CopyTo(tmpMyAccounts, 0);
                            tabVM.ReloadAccounts(tmpMyAccounts.ToList());

                            // The logging state is reset, and the caller's message and type are
                            // shown on every call, including an empty message by default.
                            tabVM.OnLogging?.Invoke(false, false);
                            tabVM.MsgType = type;
                            tabVM.ErrorMessage = msg;
                        });
                    });
            });
        }

        /// <summary>
        /// BeginInvoke queues the hide without waiting, so callers return before the window is
        /// actually hidden.
        /// </summary>
        private void HideLogin()
        {
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                if (_loginWindow != null)
                {
                    // The bounds are captured while the window is still visible and saved as
                    // dimension 0. This is the same slot ShowLogin reads, so the next show reopens
                    // at this position.
                    Rect rcWin = new()
                    {
                        X = _loginWindow.Left,
                        Y = _loginWindow.Top,
                        Width = _loginWindow.Width,
                        Height = _loginWindow.Height,
                    };
                    if (Tabs.FindFirst(out TabLogin tabVM))
                        UpdateDimension(tabVM, rcWin, 0);

                    // The window is hidden, not closed, so the same instance and its handlers can
                    // be shown again by ShowLogin.
                    _loginWindow.ShowInTaskbar = false;
                    _loginWindow.Hide();

                    Tabs.IterateTabAndDo<TabLogin>((tabVM) =>
                    {
                        tabVM.OnHideWindow?.Invoke();
                        tabVM.OnLogging?.Invoke(false, false);
                    });
                }
            });
        }

        private void CloseLogin()
        {
            // Closing is only requested through each login tab's OnCloseWindow callback; the
            // window closes through whatever that callback does.
            Tabs.IterateTabAndDo<TabLogin>((tabVM) =>
            {
                tabVM.OnCloseWindow?.Invoke();
            });
        }

        public void SaveStayLoggedIn(bool value)
        {
            // The in-memory preference and the persisted value are both set, so later reads agree
            // before and after a restart.
            _sessionDataModel.Preference.StayLoggedIn = value;
            _sessionDataModel.Preference.SaveStayLoggedIn(value);
        }

        void OnLoginClosed(object sender, EventArgs args)
        {
            CLogger.LOG_DEBUG(ModuleName, "Login dlg closed");
            // The closed login window is set as MainWindow before any other tab closes.
            CurrentApp.MainWindow = _loginWindow;
            // The login tab is treated as already closed, while every other tab is asked to close.
            // The task then ends through OnTaskEnding.
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabVM is TabLogin)
                    HandleTabClosed(Tabs[tabVM.UIKey], null);
                else
                    RequestUIClose(tabVM.UIKey);
            });
            OnTaskEnding();
        }

        void OnLoginLocationChanged(object sender, EventArgs args)
        {
            if (_loginWindow != null)
            {
                // Saving is debounced. Each move records the position, waits one second, and saves
                // only if the window has not moved since, so a drag ends in a save at the final
                // position instead of one save per step.
                _loginWindow.Dispatcher.BeginInvoke(async () =>
                {
                    double oldX = _loginWindow.Left;
                    double oldY = _loginWindow.Top;
                    await Task.Delay(1000);
                    if (_loginWindow.Left.BeEqualTo(oldX) && _loginWindow.Top.BeEqualTo(oldY))
                    {
                        if (Tabs.FindFirst(out TabLogin tabVM))
                        {
                            // ActualWidth and ActualHeight are used here, whereas HideLogin saves
                            // Width and Height.
                            Rect rcWin = new(oldX, oldY, _loginWindow.ActualWidth, _loginWindow.ActualHeight);
                            UpdateDimension(tabVM, rcWin, 0);
                        }
                    }
                });
            }
        }

        public int OutputSessionCmdArgs(string uuid, SessionTypeDefs sessionType, int extParam, out string cmd)
        {
            // A non-zero code from OutputCmdArgs is returned unchanged, and no arguments are
            // appended in that case.
            int rt = ClientDataObj.OutputCmdArgs(uuid, sessionType, out cmd);
            if (rt == 0)
            {
                ThemeMode curMode = _sessionDataModel.Preference.Theme;
                // Dark mode appends its own enum value; every other theme appends the literal 1.
                if (curMode == ThemeMode.Dark)
                {
                    cmd += string.Format(" -theme={0}", (int)curMode);
                }
                else
                {
                    cmd += string.Format(" -theme=1");
                }
                if (_sessionDataModel.Preference.NewSessionToTab)
                {
                    cmd += string.Format(" -newtab");
                }

                // For computer sessions, -sc is added only when extParam is positive, so 0 or a
                // negative value leaves it out.
                if (sessionType == SessionTypeDefs.Computer)
                {
                    if (extParam > 0)
                    {
                        cmd += string.Format(" -sc={0}", extParam);
                    }
                }
                else if (sessionType == SessionTypeDefs.WebView)
                {
                    // For web-view sessions, -ext is always added, and the URL depends on the
                    // function. For RunScriptTask it is the computer list's next-step URL. For any
                    // other function the premium-tool URL is fetched synchronously, named after
                    // the first streamer for the device or the default resource string.
                    cmd += string.Format(" -ext={0}", extParam);
                    string url = string.Empty;
                    if (extParam == (int)ApiPremiumSession.Function.RunScriptTask)
                    {
                        if (Tabs.FindFirst(out TabComputerList tab))
                        {
                            url = tab.RunTaskModel?.NextStepUrl;
                        }
                    }
                    else
                    {
                        url = AsyncHelper.RunSync(async () =>
                        {
                            string name = Properties.Resources.IDS_PREMIUM_TOOL;
                            var streamers = ClientDataObj.GetStreamerInfo(uuid, ClientData.TypeOfUniqueID.Device);
                            if (streamers.Count() > 0)
                            {
                                name = streamers.First().Name;
                            }
                            return await GetPremiumToolSessionUrl(uuid, (ApiPremiumSession.Function)extParam, name);
                        });
                    }
                    // With no URL the code becomes -346, while cmd keeps the arguments already
                    // appended.
                    if (string.IsNullOrEmpty(url))
                    {
                        rt = -346;
                    }
                    else
                    {
                        cmd += string.Format(" -url=\"{0}\"", url);
                    }
                }
                else if (sessionType == SessionTypeDefs.CmptV2PowerShellX64)
                {
                    // PowerShell sessions collapse extParam to two values: 2 or 3 produce -ext=2,
                    // and any other value produces -ext=0.
                    if (extParam == 2 || extParam == 3)
                    {
                        cmd += string.Format(" -ext={0}", 2);
                    }
                    else
                    {
                        cmd += string.Format(" -ext={0}", 0);
                    }
                }
            }
            return rt;
        }

        void RequestSessionCount(ITabBase tabBase)
        {
            // The message serializes as, for example, {"Request":19,"UIKey":"abc"}. The UIKey is
            // written as null when tabBase is null.
            JsonNode reqNode = new JsonObject
            {
                ["Request"] = 19,
                ["UIKey"] = tabBase?.UIKey
            };
            string cmd = reqNode.ToJsonString();
            // Nothing is sent when InternalSocket is null; the reply arrives later through
            // HandleClientCount.
            InternalSocket?.Send(cmd);
        }

        int HandleClientCount(JsonNode jNode)
        {
            int count = 0;
            // The count stays 0 unless Result is present and equal to 0 and Data is present, so a
            // failed reply is reported as zero sessions.
            if (jNode["Result"] != null)
            {
                int result = jNode["Result"].GetValue<int>();
                if (result == 0)
                {
                    if (jNode["Data"] != null)
                        count = jNode["Data"].GetValue<int>();
                }
            }
            // Any pending RequestSessionCountAsync call is completed with the parsed count.
            if (_tcsSessionCount != null)
                _tcsSessionCount.SetResult(count);
            return count;
        }

        private async Task<int> RequestSessionCountAsync(int timeout)
        {
            // The result is -1 when there is no home page or when no reply arrives within timeout
            // milliseconds.
            int count = -1;
            TabBase tabBase = TryGetHomePage();
            if (tabBase != null)
            {
                // A fresh completion source is stored before the request is sent, so that a reply
                // handled by HandleClientCount has something to complete.
                _tcsSessionCount = new TaskCompletionSource<int>();
                RequestSessionCount(tabBase);
                // Task.Wait blocks the calling thread for up to timeout milliseconds, since the
                // method contains no await. On timeout the field is left set, so a later reply
                // still completes this source.
                if (_tcsSessionCount.Task.Wait(timeout))
                {
                    count = _tcsSessionCount.Task.Result;
                    _tcsSessionCount = null;
                }
            }
            return count;
        }

        public void RequestSetWindowState(int socketIdOfTargetSession, WinState state)
        {
            // The request is sent only when this process holds the client role of the socket.
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode reqNode = new JsonObject
                {
                    ["Request"] = 4,
                    ["SocketId"] = socketIdOfTargetSession,
                    ["WindowState"] = (int)state
                };
                string cmd = reqNode.ToJsonString();
                InternalSocket?.Send(cmd);
            }
        }

        protected int Broadcast(string cmdString)
        {
            // Returns what RelaySend returns, or 0 when there is no socket.
            return InternalSocket?.RelaySend(cmdString) ?? 0;
        }

        protected void RequestClosingAllSessions(bool force2Close = false)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                // The message is keyed "Response", not "Request", and is relayed to every
                // connection through Broadcast; ClosePermission carries force2Close as 1 or 0.
                JsonNode reqNode = new JsonObject
                {
                    ["Response"] = 18,
                    ["ClosePermission"] = force2Close ? 1 : 0
                };
                string cmd = reqNode.ToJsonString();
                Broadcast(cmd);
            }
        }

        protected void RequestSystemToolSwitch(ApiPremiumSession.Function function, int socketId)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                // UIKey is a fixed string, and the target is picked by the socketId given to
                // RelaySend, so this message goes to one connection instead of all.
                JsonNode reqNode = new JsonObject
                {
                    ["Response"] = 25,
                    ["Data"] = (int)function,
                    ["UIKey"] = "NonSpecifiedUIKey",
                };
                string cmd = reqNode.ToJsonString();
                InternalSocket?.RelaySend(cmd, -1, socketId);
            }
        }

        protected override void MessageBoxClick(string param, object objReturn)
        {
            // The base handling always runs first; the extra logic applies only to the checkbox
            // message box shown while the logging-out flag is on.
            base.MessageBoxClick(param, objReturn);
            if (param == "OKWithCheckbox")
            {
                if (objReturn is ModalMsgBoxViewModel obj)
                {
                    if (IsInSessionFlagOn(InSessionStatusFlag.LoggingOut))
                    {
                        // A ticked checkbox clears the login tab's account field and deletes the
                        // stored account credential from the global registry path. Logout runs
                        // whether or not the box is ticked.
                        if (obj.IsChecked)
                        {
                            if (Tabs.FindFirst(out TabLogin tabVM))
                            {
                                tabVM.UserAccount = string.Empty;
                                _sessionDataModel.BaseSetting.LoginInformation.DeleteCredentialFromRegistry(ClientRegKeys.RegKeyPathType.Global, ClientBaseSetting.LoginInfo.CredentialData.Account);
                            }
                        }
                        Logout();
                    }
                }
            }
        }

        /// <summary>
        /// The home process's main window (the computer list's) as a new home window follows it:
        /// its state, read on the UI thread; Normal when there is none.
        /// </summary>
        private sealed class MainWindowControl
        {
            /// <summary>
            /// Dispatcher.Invoke blocks the caller until the UI thread has read the state, so this
            /// property can be read from any thread.
            /// </summary>
            public WindowState WindowState =>
                Application.Current.Dispatcher.Invoke(() => Application.Current.MainWindow?.WindowState ?? WindowState.Normal);
        }

        /// <summary>
        /// Created once per task and read through its WindowState property.
        /// </summary>
        private readonly MainWindowControl _windowControl = new MainWindowControl();

        /// <summary>
        /// A window of its own for the SOS page, made the home tab, as ShowSosAsHome makes it when
        /// there is no computer list; returns the UI key of its tab, empty when the hub gave it
        /// none in time.
        /// </summary>
        private string CreateSosWindow(bool standAlone, bool sosConnected, bool restorePreference)
        {
            // The window is created and shown synchronously on the UI thread.
            CLogger.LOG_INFO(ModuleName, "create sos window, standalone:{0}, connected:{1}, restore:{2}", standAlone, sosConnected, restorePreference);
            IntPtr hwnd = IntPtr.Zero;
            Application.Current.Dispatcher.Invoke(() =>
            {
                var window = new SessionWnd(UITemplate.Sos, this, standAlone, "", true, false, false);
                SetExpectedPlacement(window, 2);
                window.Show();
                // The handle is read after Show, once the window has an HwndSource.
                hwnd = ((HwndSource)PresentationSource.FromVisual(window)).Handle;
            });
            // RunSync blocks this method until WaitAndSetAsHomeTab finishes. The tab is then
            // looked up by the window handle, and its UI key is returned.
            AsyncHelper.RunSync(() => WaitAndSetAsHomeTab(hwnd, TIMESPAN_IDLE_CHECK));
            return Tabs.FindByAttatchedWin(hwnd, out var tabFound) ? tabFound.ViewModel.UIKey : string.Empty;
        }

        /// <summary>
        /// Connects the home process to the SOS server again. The SOS server is not in the tree:
        /// the connection stays down (IsSosConnected false).
        /// </summary>
        private Task<bool> ConnectSosServer()
        {
            CLogger.LOG_INFO(ModuleName, "connect sos server: no sos server in this build");
            _sessionDataModel.IsSosConnected = false;
            return Task.FromResult(false);
        }

        private async Task ShowSosAsHome(bool closeComputerListIfItExists = false)
        {
            SessionWnd window = null;
            IntPtr hwnd = IntPtr.Zero;

            // When a computer list exists, the SOS page is opened as a page under the home window,
            // not beside the selected tab. Otherwise it gets a standalone window of its own.
            if (Tabs.FindFirst(out TabComputerList tabCL))
            {
                await ShowPageSubordinateToHome(UITemplate.Sos, false);
                // The handle comes from the first TabSos once DoItIf finds one. Until then hwnd
                // stays IntPtr.Zero, and that value is what WaitAndSetAsHomeTab receives.
                await AsyncHelper.DoItIf(TIMESPAN_IDLE_CHECK, 1000, () =>
                {
                    return Tabs.FindFirst(out TabSos _);
                }, () =>
                {
                    if (Tabs.FindFirst(out TabSos tabSos))
                        hwnd = tabSos.HWNDAttached;
                    // The computer list window is restored to normal before its close is
                    // requested.
                    if (closeComputerListIfItExists)
                    {
                        RequestSetWindowState(tabCL.UIKey, WinState.RestoreToNormal);
                        RequestUIClose(tabCL.UIKey);
                    }
                });
            }
            else
            {
                await AsyncHelper.RunInUIThread(() =>
                {
                    window = new SessionWnd(UITemplate.Sos, this, CurrentApp.IsStandAloneWindow, "", true, false, false);
                    SetExpectedPlacement(window, 2);
                    window.Show();
                    hwnd = ((HwndSource)PresentationSource.FromVisual(window)).Handle;
                });
            }

            // Both branches end here, so the SOS window becomes the home tab in either case.
            await WaitAndSetAsHomeTab(hwnd, TIMESPAN_IDLE_CHECK);
        }

        private async Task ShowPageSubordinateToHome(UITemplate template, bool nextToSelectedTab = true)
        {
            await AsyncHelper.RunInUIThread(() =>
            {
                // The home tab's UI key becomes the parent, except when there is no home tab or
                // the home page type is SosPlusComputerList. In those cases the parent stays
                // empty.
                string parent = string.Empty;
                var homeTab = TryGetHomePage();
                if (homeTab != null && HomePage != HomePageType.SosPlusComputerList)
                    parent = homeTab.UIKey;
                var window = new SessionWnd(template, this, CurrentApp.IsStandAloneWindow,
                    parent, nextToSelectedTab, _sessionDataModel.Preference.NewSessionToTab, false);
                // The template is masked with TemplateIdMask before comparing, so extra bits in it
                // do not stop the match for option or SOS pages.
                if ((template & UITemplate.TemplateIdMask) == UITemplate.OptionConfig)
                {
                    SetExpectedPlacement(window, 4);
                }
                else if ((template & UITemplate.TemplateIdMask) == UITemplate.Sos)
                {
                    SetExpectedPlacement(window, 2);
                }
                window.Show();
            });
        }

        protected override string GetTabName(ITabBase tabBase)
        {
            // Tab types not listed below fall back to the logged-in account name.
            string tabName = _sessionDataModel.BaseSetting.LoginInformation.Account;
            if (tabBase is TabComputerList)
                tabName = solmetix.Properties.Resources.IDS_MENU_WINDOW_CMP_LIST;
            else if (tabBase is TabSos)
                tabName = solmetix.Properties.Resources.IDS_TEAMINFO_SOS;
            else if (tabBase is TabServiceDesk)
                tabName = solmetix.Properties.Resources.IDS_SOS_INVITATION_SERVICE_DESK;
            else if (tabBase is TabOptionConfig)
                tabName = solmetix.Properties.Resources.IDS_OPTIONS_MAIN;
            // The tooltip's first line is set to the tab name, and the other tooltip fields are
            // cleared on every call.
            tabBase.TabTipsExtraInfo1_1 = tabName;
            tabBase.TabTipsExtraInfo1_2 = "";
            tabBase.TabTipsExtraInfo1_3 = "";
            tabBase.TabTipsExtraInfo2 = "";
            return tabName;
        }

        protected override string GetTabAutomationId(ITabBase tabBase)
        {
            string autoId = "Unknown";
            // Only SOS tabs get "sos"; every other tab, whatever its type, gets "Computer list",
            // so the initial "Unknown" never survives.
            if (tabBase is TabSos)
                autoId = "sos";
            else
                autoId = "Computer list";
            tabBase.AutomationId = autoId;
            return autoId;
        }

        public void ReconfigCloudControl()
        {
            // Pushes the current base settings into CloudMgr; nothing happens while CloudMgr is
            // null.
            CloudMgr?.SetBaseSettings(_sessionDataModel.BaseSetting);
        }

        bool ApplyLoginInfo(solmetix.Common.ToolSession.APIDataVerify apiData)
        {
            // Returns false for a null apiData or a failed API-handler check. Past these checks,
            // the nested apiData.Data members are read without null checks.
            if (apiData == null)
                return false;

            if (!APIHandlerBasicCheck("apply login info"))
                return false;

            _sessionDataModel.BaseSetting.LoginInformation.Account = APIHandler.SPID;
            _sessionDataModel.BaseSetting.LoginInformation.Password = APIHandler.Password;
            _sessionDataModel.BaseSetting.LoginInformation.AccessToken = apiData.Data.UserData.AuthenticationTokens.AccessToken;
            // A missing AuthMethod becomes 0 through GetValueOrDefault before the cast.
            _sessionDataModel.BaseSetting.LoginInformation.AuthMethod = (CloudAuthMethod)apiData.Data.UserData.AuthMethod.GetValueOrDefault();
            // LoginMode is written as 1 for SSO and 0 for any other method, under the current-user
            // key path.
            using (CRegistry regTemp = new(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                regTemp.SetDWordValue("LoginMode",
                    _sessionDataModel.BaseSetting.LoginInformation.AuthMethod == CloudAuthMethod.SSO ? 1 : 0);
            }

            _sessionDataModel.BaseSetting.LoginInformation.CloudCapabilityHex = apiData.Data.BackendInformation.SrsCapabilityHex;
            _sessionDataModel.BaseSetting.DispName = apiData.Data.UserData.Name;
            _sessionDataModel.BaseSetting.MyDispName = apiData.Data.UserData.StbAlias;
            _sessionDataModel.BaseSetting.TeamDispName = apiData.Data.UserData.StbAlias;

            // Preferences are set up for this account before LoadConfig, and CheckTheme runs after
            // loading, so the theme reflects the settings just loaded.
            _sessionDataModel.Preference.Init(_sessionDataModel.BaseSetting.LoginInformation.Account);
            _sessionDataModel.Preference.LoadConfig();
            CheckTheme();
            _sessionDataModel.LoadRegion();
            // The account is added only when it is not already known, so an existing entry keeps
            // its earlier data here.
            if (!ClientDataObj.MyAccounts.ContainsKey(_sessionDataModel.BaseSetting.LoginInformation.Account))
            {
                ClientDataObj.AddOrUpdateAccount(_sessionDataModel.BaseSetting.LoginInformation.Account, _sessionDataModel.BaseSetting.LoginInformation);
            }

            // The home tab's title and the computer list's sorting rule are refreshed so they
            // reflect the newly applied account.
            TabBase tabBase = TryGetHomePage();
            if (tabBase != null)
            {
                UpdateTabTitle(tabBase);
            }

            if (Tabs.FindFirst(out TabComputerList tabCL))
            {
                tabCL.LoadSortingRule();
            }

            return true;
        }

        void ApplyAccessToken(string token)
        {
            // The token is stored and then pushed to the cloud control through
            // ReconfigCloudControl, so later calls use it.
            _sessionDataModel.BaseSetting.LoginInformation.AccessToken = token;
            ReconfigCloudControl();
        }

        bool OutputSessionEnvData(out CloudCtrl.EnvData envData)
        {
            // envData is null whenever the method returns false.
            envData = null;

            if (!APIHandlerBasicCheck("exporting env data"))
                return false;

            // A snapshot of the current login, app and system settings; later changes to the
            // settings do not update this object.
            envData = new CloudCtrl.EnvData()
            {
                Host = _sessionDataModel.BaseSetting.LoginInformation.Host,
                Region = _sessionDataModel.BaseSetting.LoginInformation.Region,
                AppVersion = _sessionDataModel.BaseSetting.AppInformation.Version,
                DeviceUUID = _sessionDataModel.BaseSetting.AppInformation.UUID,
                DeviceName = _sessionDataModel.BaseSetting.SystemInformation.ComputerName,
                CapabilityHex = _sessionDataModel.BaseSetting.LoginInformation.CloudCapabilityHex,
                HostTrackingCas = _sessionDataModel.BaseSetting.LoginInformation.HostTrackingCas,
                UserAgent = _sessionDataModel.BaseSetting.AppInformation.UserAgent,
                Account = _sessionDataModel.BaseSetting.LoginInformation.Account,
                Password = _sessionDataModel.BaseSetting.LoginInformation.Password,
                TeamDisplayName = _sessionDataModel.BaseSetting.TeamDispName,
                AccessToken = _sessionDataModel.BaseSetting.LoginInformation.AccessToken,
                Name = _sessionDataModel.BaseSetting.DispName,
                NameSTB = _sessionDataModel.BaseSetting.MyDispName,
                EnableGlobalLookup = _sessionDataModel.BaseSetting.ClientFlagsObj.IsGlobalLookupEnabled,
                ForceInfraGen = _sessionDataModel.BaseSetting.ClientFlagsObj.ForceInfraGen
            };

            return true;
        }

        public async Task<(int erroCode, int apiRetCode, ApiResultServiceGet result)> ServiceGetShortcut(string token, SessionTypeDefs sessionType)
        {
            int rt = 0;
            int apiRetCode = 0;
            string data = string.Empty;
            ApiResultServiceGet result = null;
            // The checks run in order: a missing CloudControl gives -5 before the token is
            // checked, and an empty token gives -2. In both cases result stays null and apiRetCode
            // stays 0.
            if (CloudControl == null)
            {
                rt = -5;    // not logged in yet
            }
            else if (string.IsNullOrEmpty(token))
            {
                rt = -2;    // param error
            }
            else
            {
                (rt, apiRetCode, data) = await CloudControl.ServiceGetShortcut(token, sessionType);
                result = new ApiResultServiceGet(data);
                // Any API code other than 20200 counts as failure. If the server returned
                // messages, they are shown in a modal box and the home window is brought to the
                // front; otherwise the code goes to HandleBackendError.
                if (apiRetCode != 20200)
                {
                    string msg = result.Messages;
                    if (!string.IsNullOrEmpty(msg))
                    {
                        var home = TryGetHomePage();
                        ShowModalMessageBox(Properties.Resources.IDS_CANNOT_CONNECT_HEADER,
                            msg, ModalMsgBoxType.Common, tabBase: home);
                        RequestSetWindowState(home?.UIKey, WinState.BringToFront);
                    }
                    else
                        HandleBackendError(apiRetCode);
                }
            }
            return (rt, apiRetCode, result);
        }

        public async Task<(int erroCode, int apiRetCode, ApiResultServiceGet result)> ServiceGetConnectionPool(ulong groupId, string srsUuid = "")
        {
            int rt = 0;
            int apiRetCode = 0;
            string data = string.Empty;
            ApiResultServiceGet result = null;
            if (CloudControl == null)
            {
                rt = -5;    // not logged in yet
            }
            else
            {
                // The upper 32 bits choose the call. When they are zero, the full id goes to the
                // connection-pool call; otherwise only the low 32 bits go to the schedule-access
                // call. Example: 0x0000000100000007 sends "7" to the schedule-access call.
                if ((groupId & 0xFFFFFFFF00000000) == 0)
                    (rt, apiRetCode, data) = await CloudControl.ServiceGetConnectionPool(groupId.ToString(), srsUuid);
                else
                    (rt, apiRetCode, data) = await CloudControl.ServiceGetScheduleAccessConnectionPool(((uint)groupId).ToString(), srsUuid);
                // The response is parsed even when the API code signals failure, so callers always
                // get a result object once the call has been made.
                result = new ApiResultServiceGet(data);
                if (apiRetCode != 20200)
                    HandleBackendError(apiRetCode);
            }

            return (rt, apiRetCode, result);
        }

        public async Task<(int erroCode, int apiRetCode, ApiResultServiceGet result)> ServiceGetRdsPool(string rdsUuid, string groupId, string srsUuid = "")
        {
            int rt = 0;
            int apiRetCode = 0;
            string data = string.Empty;
            ApiResultServiceGet result = null;
            if (CloudControl == null)
            {
                rt = -5;    // not logged in yet
            }
            else
            {
                (rt, apiRetCode, data) = await CloudControl.ServiceGetRdsPool(rdsUuid, groupId, srsUuid);
                // As in the other wrappers, any code other than 20200 is passed to
                // HandleBackendError, and the parsed result is still returned.
                result = new ApiResultServiceGet(data);
                if (apiRetCode != 20200)
                    HandleBackendError(apiRetCode);
            }

            return (rt, apiRetCode, result);
        }

        public async Task<(int erroCode, int apiRetCode, ApiResultServiceCreate result)> ServiceCreate(
            string srsUuid)
        {
            int rt = 0;
            int apiRetCode = 0;
            string data = string.Empty;
            ApiResultServiceCreate result = null;
            if (CloudControl == null)
            {
                rt = -5;    // not logged in yet
            }
            else
            {
                (rt, apiRetCode, data) = await CloudControl.ServiceCreate(srsUuid);
                // The parsed create result is returned to the caller whether or not the API code
                // was 20200.
                result = new ApiResultServiceCreate(data);
                if (apiRetCode != 20200)
                    HandleBackendError(apiRetCode);
            }

            return (rt, apiRetCode, result);
        }

        public async Task<(int erroCode, int apiRetCode, ApiResultPreference result)> Preference(List<string> srsList, bool remove)
        {
            int rt = 0;
            int apiRetCode = 0;
            string data = string.Empty;
            ApiResultPreference result = null;
            if (CloudControl == null)
            {
                rt = -5;    // not logged in yet
            }
            else
            {
                (rt, apiRetCode, data) = await CloudControl.Preference(srsList, remove);
                result = new ApiResultPreference(data);
                if (apiRetCode != 20200)
                    HandleBackendError(apiRetCode);
                else
                {
                    // A null or empty list is a fetch: the favorites are updated from
                    // FavoriteComputers, with true as the last argument. A non-empty list sends
                    // UpdatedComputers as removals when remove is set and as additions otherwise.
                    if (srsList == null || srsList.Count == 0)
                    {
                        if (result.Data != null)
                            ClientDataObj.UpdateFavoriteSrs(result.Data.FavoriteComputers, null, true);
                    }
                    else
                    {
                        if (result.Data != null)
                        {
                            if (remove)
                                ClientDataObj.UpdateFavoriteSrs(null, result.Data.UpdatedComputers, false);
                            else
                                ClientDataObj.UpdateFavoriteSrs(result.Data.UpdatedComputers, null, false);
                        }
                    }
                }
            }
            return (rt, apiRetCode, result);
        }

        public async Task<(int erroCode, int apiRetCode, ApiResultBase result)> StreamerDetails(string srsUuid)
        {
            int rt = 0;
            int apiRetCode = 0;
            string data = string.Empty;
            ApiResultBase result = null;
            if (CloudControl == null)
            {
                rt = -5;    // not logged in yet
            }
            else
            {
                (rt, apiRetCode, data) = await CloudControl.StreamerDetails(srsUuid);
                // The data is parsed as ApiResultServer and returned through the ApiResultBase
                // slot of the tuple.
                result = new ApiResultServer(data);
                if (apiRetCode != 20200)
                    HandleBackendError(apiRetCode);
            }
            return (rt, apiRetCode, result);
        }
    }
}
