/*
 * Runs a session process's client side of a JSON socket link to a hub. Incoming messages go
 * through OnReceiveJson or HandleRelay to SimplyParse, which handles named events (theme,
 * clipboard, voice, connect info, access token, alert) and sends everything else by its UIKey to
 * OnUIUpdated. Tabs, a collection shared with the SessionDataModel, maps each UI key to a TabInfo
 * and view model. Entries are added by CreateAndBindModel or when a hub message carries a
 * UITemplateId, and are removed by HandleTabClosed, which closes the socket once none remain.
 * Outgoing Request* methods build JSON objects with a "Request" tag and send them on the last
 * socket id seen or through the relay path. Dialogs, notifications and window placement are
 * reached through each tab view model's ParentWindow or through saved dimensions in the session
 * preference.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Security.Policy;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Windows.Media.Animation;
using ChromeTabs;
using solmetix.Cloud;
using solmetix.Communication;
using solmetix.Controls;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.Utilities.WinTheme;
using System.Windows.Controls;
using solmetix.Common;
using common.Utilities;
using BgTaskExecutionInfo = solmetix.Flows.TabInfo;

namespace solmetix.Flows
{
    /// <summary>
    /// Session tasks derive from this class. They can override ModuleName for log tags, the theme,
    /// dimension, permission and tab-close steps, and the hooks for connect info, clipboard data
    /// and access tokens that SimplyParse calls.
    /// </summary>
    public class BgTask : BaseTask
    {
        protected const int MIN_WINDOW_WIDTH = 322;
        protected const int MIN_WINDOW_HEIGHT = 274;

        /// <summary>
        /// Set and cleared only by OnStartWindowsThemeListening and OnStopWindowsThemeListening. It
        /// makes repeated start calls add the OnWindowsThemeChange handler once, and makes a stop
        /// call without a matching start do nothing.
        /// </summary>
        protected bool isWindowsThemeEventSubscribed = false;
        /// <summary>
        /// Always a client socket. Although app defaults to null, the body reads CurrentApp.SrvUUID
        /// to build the session data model, so callers must pass a non-null App.
        /// </summary>
        public BgTask(App app = null) : base(BidirectionalSocket.RoleType.Client, 3520)
        {
            SocketId = 0;

            CurrentApp = app;

            Tabs = new();
            _sessionDataModel = new SessionDataModel(CurrentApp.SrvUUID);
            // The session data model holds the same collection instance as Tabs, so tabs added or
            // removed here are seen by anything that reads the tabs through the session data.
            _sessionDataModel.Tabs = Tabs;
            SequentialEventQueue = new();
            // Keyed by a tab window handle. HandleDimension writes true when the last dimension
            // reply had flag bit 0x02 set and false otherwise, and CheckUpperEdgeTrigger reads
            // this value.
            TabWindows = new();
        }

        protected TabInfoCollection Tabs { get; private set; }

        private App _appCurrent;
        protected App CurrentApp
        {
            get
            {
                return _appCurrent;
            }
            set
            {
                _appCurrent = value;
            }
        }

        protected SequentialEvents SequentialEventQueue { get; private set; }

        public ThreadSafeDictionary<IntPtr, bool> TabWindows { get; private set; }

        public virtual string ModuleName
        {
            get
            {
                return "BgTask";
            }
        }

        /// <summary>
        /// After the base run, either closes the main window (when DeferShowingMainWindow is set)
        /// or places it from the saved dimension for window id 0 and shows it. Window id 0 is the
        /// value GetSessionWindowId falls back to. With no saved dimension the width is forced to
        /// zero before Show.
        /// </summary>
        public override async Task Run()
        {
            await base.Run();

            if (DeferShowingMainWindow)
            {
                CurrentApp.MainWindow?.Close();
            }
            else if (CurrentApp.MainWindow != null)
            {
                Window mainWindow = CurrentApp.MainWindow;
                // GetDimension returns a nullable value. A null result means nothing was saved for
                // this session type under window id 0.
                var d = _sessionDataModel.Preference.GetDimension(0u, SessionType);
                if (d != null)
                {
                    mainWindow.Left = d.Value.UIPos.Left;
                    mainWindow.Top = d.Value.UIPos.Top;
                    mainWindow.Width = d.Value.UIPos.Width;
                    mainWindow.Height = d.Value.UIPos.Height;
                }
                else
                {
                    mainWindow.Width = 0;    // to avoid main window from showing up
                }
                mainWindow.Show();
            }

            // Dashboard sessions get no theme timer here. Every other session type registers
            // CheckTheme with the base timer under id 4 with the value 5000, so its theme is
            // re-evaluated repeatedly rather than only on events.
            if (SessionType != SessionTypeDefs.Dashboard)
            {
                SetTimer(4, 5000, () =>
                {
                    CheckTheme();
                });
            }
        }

        /// <summary>
        /// A session process's loop, as the home process's (DashboardTask.oper): the task runs and
        /// its timers tick once a second until its window is closed or its link to the hub is gone.
        /// </summary>
        public async Task RunSessionLoop()
        {
            // IsRunning is true only while the loop runs. The loop ends when the app is gone, its
            // main window is closed or IsConnected turns false. The delay comes before
            // HandleTimer, so the first tick happens one second after the loop starts.
            IsRunning = true;
            while (CurrentApp != null && !CurrentApp.IsMainWindowClosed && IsConnected)
            {
                await Task.Delay(1000);
                HandleTimer();
            }
            IsRunning = false;
        }

        protected override bool OnReceiveJson(JsonNode jNode, int socketId = 0)
        {
            // The socket id is stored before any checks, so later Send(text, SocketId) calls in
            // the Request* methods answer on the socket that delivered the most recent JSON
            // message, even if that message is then rejected.
            SocketId = socketId;
            bool processed = false;

            // A message is accepted only in client role, when it parsed to a node and when it has
            // a "Result" key. Every other case is logged and returns false. SimplyParse itself
            // branches on "Response", so a message without "Result" never reaches it by this path.
            if (InternalSocket?.Role != BidirectionalSocket.RoleType.Client)
            {
                CLogger.LOG_INFO(ModuleName, "Not a bg app");
            }
            else if (jNode == null)
            {
                CLogger.LOG_INFO(ModuleName, "Unknown json");
            }
            else if (jNode["Result"] == null)
            {
                CLogger.LOG_INFO(ModuleName, "Result not found");
            }
            else
            {
                processed = SimplyParse(jNode, socketId);
            }

            return processed;
        }

        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            // TabWinEvent messages are left out of this log line. Every other tag is logged with
            // data[0], so those tags need at least one byte of data.
            if (tag != UIReqTag.TabWinEvent)
            {
                CLogger.LOG_INFO(ModuleName, $"BgTask.OnReceiveRaw=>{data[0]:X2}, socket={socketId}, received={bytesReceived}, tag={tag}");
            }

            // Only the Relay tag is acted on here. Its payload is unwrapped and parsed by
            // HandleRelay.
            if (tag == UIReqTag.Relay)
            {
                HandleRelay(data, bytesReceived);
            }
        }

        /// <summary>
        /// A tab window event from the hub (UIReqTag.TabWinEvent) applied to the tab it names.
        /// </summary>
        protected void ApplyTabWinEvent(byte[] data)
        {
            // The payload must be UTF-8 JSON with numeric WindowState and TabWinHwnd fields. The
            // handle is read as a 32-bit int and widened to IntPtr. An event for an unknown key,
            // or for a tab whose view model is null, is dropped.
            Utf8JsonReader reader = new Utf8JsonReader(data);
            JsonNode winEvent = JsonNode.Parse(ref reader);

            WinState winState = (WinState)(int)winEvent["WindowState"];
            IntPtr hwndTabWin = new IntPtr((int)winEvent["TabWinHwnd"]);
            string uiKey = (string)winEvent["UIKey"];
            if (Tabs.ContainsKey(uiKey) && Tabs[uiKey].ViewModel != null)
            {
                ITabBase tabBase = Tabs[uiKey].ViewModel;
                switch (winState)
                {
                    // LocationChanged is accepted but changes nothing on the view model.
                    case WinState.LocationChanged:
                        break;

                    case WinState.Activated:
                        tabBase.IsActivated = true;
                        break;

                    case WinState.Deactivated:
                        tabBase.IsActivated = false;
                        break;

                    case WinState.Selected:
                        tabBase.IsSelected = true;
                        // Callback when there is the deferral block case.
                        if (tabBase is IStandAloneWndModel stabBase && stabBase.ParentWindow is IBlockingViewNotification bViewNotification)
                        {
                            bViewNotification.ShowDeferralLayers();
                        }
                        break;

                    case WinState.UnSelected:
                        tabBase.IsSelected = false;
                        break;

                    // TabHwndChanged is the only state that uses the parsed handle. It updates the
                    // tab window handle that TabWindows and CheckUpperEdgeTrigger key on.
                    case WinState.TabHwndChanged:
                        tabBase.HWNDTabWin = hwndTabWin;
                        break;
                }
            }
        }

        protected override bool InitLogger()
        {
            // In client role the logger is a socket logger named "v4_" plus the process id,
            // sending through InternalSocket. A failed Init logs an error and returns false. Other
            // roles return true without setting up a logger.
            bool fRet = true;

            if (InternalSocket.Role == BidirectionalSocket.RoleType.Client)
            {
                LOG_TYPE logType = LOG_TYPE.SOCKET_LOGGER;
                if (CLogger.Init(logType, $"v4_{Process.GetCurrentProcess().Id}", InternalSocket) == false)
                {
                    CLogger.LOG_ERR(ModuleName, $"Exit due to fail to initialize logger. Type:{(int)logType}");
                    fRet = false;
                }
            }

            return fRet;
        }

        protected bool IsRunning { get; set; } = false;
        protected SessionDataModel _sessionDataModel { get; }

        /// <summary>
        /// Defaults to Invalid until a derived task sets it. Run, CheckTheme, GetSessionWindowId,
        /// GetTabName, GetTabAutomationId and the saved-dimension lookups all branch on or pass
        /// this value.
        /// </summary>
        public SessionTypeDefs SessionType { get; set; } = SessionTypeDefs.Invalid;
        /// <summary>
        /// Must be set before Run to take effect. When true, Run closes the existing main window
        /// instead of positioning and showing it.
        /// </summary>
        protected bool DeferShowingMainWindow { get; set; } = false;

        /// <summary>
        /// A toolbar or menu command of a tab; a session task that has commands of its own
        /// overrides it.
        /// </summary>
        public virtual void ExecuteCommandAction(BgTaskExecutionInfo info, string cmd)
        {
        }

        /// <summary>
        /// Dispatches on the integer "Response" field. A missing field becomes -1, which matches no
        /// case, so the message is ignored.
        /// </summary>
        protected virtual void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            if (info == null)
            {
                throw new ArgumentNullException("Tab info is null");
            }

            int nResponseTag = -1;
            if (jNode["Response"] != null)
            {
                nResponseTag = jNode["Response"].GetValue<int>();
            }

            switch (nResponseTag)
            {
                // ClosePermission above zero means the close is allowed and the tab is removed at
                // once. Otherwise GetPermission is asked, with "CloseWindow" or "closetab"
                // depending on ClosingType (default ByTab). The base GetPermission answers by
                // sending RequestUIClose, while derived tasks may override it.
                case (int)ResponseTag.Response_RequestCloseTab:
                    {
                        bool closePermission = false;
                        if (jNode["ClosePermission"] != null)
                        {
                            closePermission = jNode["ClosePermission"].GetValue<int>() > 0;
                        }

                        if (closePermission == true)
                        {
                            HandleTabClosed(info, jNode);
                        }
                        else
                        {
                            UIClosingType closingType = UIClosingType.ByTab;
                            if (jNode["ClosingType"] != null)
                            {
                                closingType = (UIClosingType)jNode["ClosingType"].GetValue<int>();
                            }

                            if (closingType == UIClosingType.ByWindow)
                            {
                                GetPermission(info.ViewModel, "CloseWindow");
                            }
                            else
                            {
                                GetPermission(info.ViewModel, "closetab");
                            }
                        }
                    }
                    break;
                // The reply to RequestSetWindowState is only logged, with its Result code if
                // present.
                case (int)ResponseTag.Response_SetWindowState:
                    CLogger.LOG_INFO(ModuleName, $"Set window state({info.Key}), rc:{jNode["Result"]?.GetValue<int>()}");
                    break;

                case (int)ResponseTag.Response_SetDimension:
                    HandleDimension(info, jNode);
                    break;
                // The command runs on the thread pool and is not awaited, so OnUIUpdated returns
                // before the command executes. A false result from HandleCommandsFromUI only
                // produces an error log.
                case (int)ResponseTag.Response_TabControlMenuClicked:
                    {
                        _ = Task.Run(async () =>
                        {
                            if (await HandleCommandsFromUI(jNode) == false)
                            {
                                CLogger.LOG_ERR(ModuleName, $"UI action not handled:{jNode?.ToJsonString()}");
                            }
                        });
                    }
                    break;
            }
        }

        protected bool UIDataSync(string UIKey, Dictionary<string, object> keyValuePairs)
        {
            // Values are converted by their runtime type name, so only string, bool, int and
            // double pass. For example, {"TabName":"A","Count":3,"Big":3L,"X":null} yields Params
            // {"TabName":"A","Count":3}: the long is logged as an unknown type and the null is
            // logged as an error. Empty strings are still sent.
            bool fRet = false;

            JsonObject jsonValues = new JsonObject();
            foreach (var item in keyValuePairs)
            {
                if (item.Value == null)
                {
                    CLogger.LOG_ERR(ModuleName, $"{item.Key} null value");
                    continue;
                }

                var type = item.Value.GetType().ToString();
                switch (type)
                {
                    case "System.String":
                        jsonValues[item.Key] = (string)item.Value;
                        break;
                    case "System.Boolean":
                        jsonValues[item.Key] = (bool)item.Value;
                        break;
                    case "System.Int32":
                        jsonValues[item.Key] = (int)item.Value;
                        break;
                    case "System.Double":
                        jsonValues[item.Key] = (double)item.Value;
                        break;
                    default:
                        CLogger.LOG_INFO(ModuleName, $"{item.Key} unknown type: {type}");
                        break;
                }
            }

            JsonNode jNode = new JsonObject
            {
                ["Request"] = (int)RequestTag.Request_UISync,
                ["UIKey"] = UIKey,
                ["Params"] = jsonValues,
            };
            // Sent with the socket's default target rather than SocketId. The method returns true
            // even when InternalSocket is null and nothing is sent.
            string jsonInText = jNode.ToJsonString();

            InternalSocket?.Send(jsonInText);
            fRet = true;

            return fRet;
        }

        /// <summary>
        /// Sends a tab-control menu action for a UI key. It returns true whether or not a socket
        /// exists. MessageBoxClick uses it to pass RSCancelFullScreen back to the hub.
        /// </summary>
        public bool UICommandAction(string UIKey, string action)
        {
            bool fRet = false;

            JsonNode jNode = new JsonObject
            {
                ["Request"] = (int)RequestTag.Request_TabControlMenuAction,
                ["UIKey"] = UIKey,
                ["Action"] = action,
            };
            string jsonInText = jNode.ToJsonString();

            InternalSocket?.Send(jsonInText);
            fRet = true;

            return fRet;
        }

        protected async Task<BaseAttachableWnd> FindAppWindow(IntPtr hwnd)
        {
            BaseAttachableWnd win = null;

            // WPF windows belong to the UI thread, so the lookup is marshalled through the
            // dispatcher and the returned operation is awaited. When several BaseAttachableWnd
            // share the handle, the first in Application.Windows order wins. When none match, the
            // result is null.
            await Application.Current.Dispatcher.BeginInvoke((Action)(() =>
            {
                var wins = Application.Current.Windows
                                .OfType<BaseAttachableWnd>()
                                .Where(b => b.HWND == hwnd);

                if (wins.Count() > 0)
                {
                    win = wins.First();
                }
            }));

            return win;
        }

        protected async Task BindWindowContent(IntPtr hwnd, ITabBase tabBase)
        {
            // to inject a reference to bg task to view modal so that we have chance to trigger extra UI action in the future
            if (tabBase is ITabContentTask tabUI)
            {
                // These three injections happen before the window lookup, so a view model gets
                // this task, the shared session data and its toolbar even when no window with the
                // handle is found.
                tabUI.BackgroundTask = this;
            }
            if (tabBase is TabCommonSession csVM)
            {
                csVM.SessionData = _sessionDataModel;
            }
            if (tabBase is TabWithToolbar toolbarTabVM)
            {
                toolbarTabVM.SetupToolbar();
            }

            var w = await FindAppWindow(hwnd);
            var win = w;

            // ParentWindow is set only when a window matched. Every notification, dialog and mask
            // helper below reaches the window through ParentWindow, so a tab left without one is
            // skipped by all of them.
            await Application.Current.Dispatcher.BeginInvoke((Action)(() =>
            {
                if (win != null)
                {
                    win.AssignViewModel(tabBase);

                    if (tabBase is IStandAloneWndModel swVM)
                    {
                        swVM.ParentWindow = win;
                    }
                }
            }));
        }

        public TabInfo CreateAndBindModel(int nUITemplateId, IntPtr hwnd, string strKey, bool standAlone = false)
        {
            // Builds a tab locally instead of from a hub message. The high bit of the template id
            // is cleared before the cast, so 0x80000005 selects template 5 while UITemplateId
            // keeps 0x80000005.
            TabInfo info = new TabInfo();
            info.UITemplateId = nUITemplateId;
            info.Key = strKey;

            App app = Application.Current as App;
            info.ViewModel = app.ViewModelService.TabServicesFactory.CreateTabModel((UITemplate)(nUITemplateId & 0x7fffffff));

            info.ViewModel.UIKey = strKey;
            info.ViewModel.HWNDAttached = hwnd;
            if (info.ViewModel is IStandAloneWndModel swVM)
            {
                swVM.StandAloneWindow = standAlone;
            }
            // The binding task is started but not awaited. Its injections run before its first
            // await, while the window assignment finishes later on the dispatcher, possibly after
            // this method has returned the TabInfo.
            BindWindowContent(hwnd, info.ViewModel);

            Tabs.TryAdd(info);
            return info;
        }

        /// <summary>
        /// None marks the band between the inner and outer thresholds. A pointer there changes
        /// neither the escape button's shown nor hidden state.
        /// </summary>
        public enum RegionTriggerState
        {
            None,
            Inside,
            Outside,
        }
        /// <summary>
        /// Remembers the last result so CheckUpperEdgeTrigger shows or hides the button only when
        /// the state changes.
        /// </summary>
        public RegionTriggerState UpperEdgeTriggerState { get; set; } = RegionTriggerState.None;
        public RegionTriggerState CheckIfEnteringUpperEdge(IntPtr hwnd, int x, int y,
                                                           FrameworkElement ele,
                                                           int thresholdIn = 8, int thresholdOut = 130)
        {
            if (ele == null)
            {
                return RegionTriggerState.None;
            }

            // Both bands start at the monitor's top edge and differ only in height, scaled by DPI.
            // With DPIScale 1.5 and the default thresholds, a point within 12 pixels of the top is
            // Inside, one more than 195 pixels down or off the monitor is Outside, and anything
            // between is None.
            var rect = Screens.GetMonitorRectFromWindow(hwnd);
            Point point = ele.PointToScreen(new Point(x, y));

            // The monitor rect is narrowed in place to the inner band height. It is then widened
            // again for the outer test, so the order of the two checks matters.
            rect.Height = (int)(thresholdIn * _sessionDataModel.BaseSetting.SystemInformation.DPIScale);
            if (rect.Contains((int)point.X, (int)point.Y))
            {
                // in dealing with windows scaling, the result includes the effect from scaling, no need to calculation
                return RegionTriggerState.Inside;
            }
            rect.Height = (int)(thresholdOut * _sessionDataModel.BaseSetting.SystemInformation.DPIScale);
            if (rect.Contains((int)point.X, (int)point.Y) == false)
            {
                return RegionTriggerState.Outside;
            }
            return RegionTriggerState.None;
        }

        public void CheckUpperEdgeTrigger(TabCommonSession tabVM, FrameworkElement element, int x, int y)
        {
            // Does nothing unless the tab's window handle has a true entry in TabWindows, which
            // HandleDimension sets from flag bit 0x02. The check and the state update run on the
            // UI thread.
            if (tabVM == null ||
                element == null)
            {
                return;
            }
            AsyncHelper.RunInUIThread(() =>
            {
                if (TabWindows.ContainsKey(tabVM.HWNDTabWin))
                {
                    if (TabWindows[tabVM.HWNDTabWin])
                    {
                        var hwndSource = PresentationSource.FromVisual(element) as HwndSource;
                        RegionTriggerState state = CheckIfEnteringUpperEdge(hwndSource.Handle, x, y, element);
                        // The state sequence Inside, None, Inside shows the button twice, and
                        // Inside, None, Outside hides it once on reaching Outside, because None is
                        // stored and compared like any other state.
                        if (UpperEdgeTriggerState != state)
                        {
                            if (state == RegionTriggerState.Inside)
                            {
                                ShowButtonForEscapingFromFullScreen(tabVM);
                            }
                            else if (state == RegionTriggerState.Outside)
                            {
                                CLogger.LOG_DEBUG(ModuleName, $"Left upper area");
                                HideButtonForEscapingFromFullScreen(tabVM);
                            }
                        }
                        // Stored on every call in full-screen windows, including None, so a later
                        // move into either band is treated as a change.
                        UpperEdgeTriggerState = state;
                    }
                }
            });
        }

        public void ShowButtonForEscapingFromFullScreen(TabCommonSession tabVM)
        {
            if (tabVM == null)
            {
                return;
            }
            // The button is shown only when the tab's parent window supports non-blocking
            // notifications. Its click callback is MessageBoxClick, whose RSCancelFullScreen
            // branch hides this same floating layer.
            if (tabVM is IStandAloneWndModel swVM)
            {
                if (swVM.ParentWindow is INonBlockingViewNotification nbVM)
                {
                    nbVM.ShowButtonForEscapingFromFullScreen(tabVM.UIKey, new MessageBoxClickDelegate(MessageBoxClick));
                }
            }
        }

        public void HideButtonForEscapingFromFullScreen(TabCommonSession tabVM)
        {
            if (tabVM == null)
            {
                return;
            }
            if (tabVM is IStandAloneWndModel swVM)
            {
                if (swVM.ParentWindow is INonBlockingViewNotification nbVM)
                {
                    nbVM.HideButtonForEscapingFromFullScreen();
                }
            }
        }

        // Switch the app resources to the given theme.
        protected virtual bool SwitchTheme(ThemeMode mode)
        {
            // An explicit Default or Dark that already matches the stored theme returns false at
            // once, without touching listening or resources. Auto is resolved from the system apps
            // setting and starts OS theme listening, and every other mode stops it. The stored
            // theme therefore never holds Auto.
            if ((mode == ThemeMode.Default || mode == ThemeMode.Dark) &&
                _sessionDataModel.BaseSetting.Theme == mode)
            {
                return false;
            }
            if (mode == ThemeMode.Auto)
            {
                mode = SystemHelper.IsAppsUseLightTheme() ? ThemeMode.Default : ThemeMode.Dark;
                OnStartWindowsThemeListening();
            }
            else
            {
                OnStopWindowsThemeListening();
            }
            _sessionDataModel.BaseSetting.Theme = mode;

            CLogger.LOG_INFO(ModuleName, $" theme changed:{(int)mode}");

            // Dark loads DarkTheme.xaml into the first merged dictionary, and every other resolved
            // mode loads DefaultTheme.xaml. The swap is skipped when that dictionary's source
            // already names the target, so the return value reports whether resources actually
            // changed. The first merged dictionary must exist and have a Source.
            bool changed = false;

            // changes resource only when mode changed
            if (mode != ThemeMode.Default && mode == ThemeMode.Dark)
            {
                // App css switching
                if (Application.Current.Resources.MergedDictionaries[0].Source.OriginalString.Contains("DarkTheme") == false)
                {
                    Application.Current.Resources.MergedDictionaries[0] = new ResourceDictionary
                    {
                        Source = new Uri("Resources/DarkTheme.xaml", UriKind.Relative)
                    };
                    changed = true;
                }
            }
            else
            {
                if (Application.Current.Resources.MergedDictionaries[0].Source.OriginalString.Contains("DefaultTheme") == false)
                {
                    Application.Current.Resources.MergedDictionaries[0] = new ResourceDictionary
                    {
                        Source = new Uri("Resources/DefaultTheme.xaml", UriKind.Relative)
                    };
                    changed = true;
                }
            }

            if (changed)
            {
                // Only after a real swap are toolbar menu icons invalidated and notification
                // windows told. The notification update runs as an unawaited task.
                Tabs.IterateTabAndDo<TabWithToolbar>((tabVM) =>
                {
                    tabVM.InvalidateMenuIcons();
                });
                SwitchThemeForNotifications(mode);
            }

            return changed;
        }

        private async Task SwitchThemeForNotifications(ThemeMode mode)
        {
            // Visits every tab, finds the window attached to its handle through the dispatcher,
            // and switches only windows that implement INotification.
            await Tabs.IterateTabAndDoAsync<ITabBase>(async (tabVM) =>
            {
                var win = await FindAppWindow(tabVM.HWNDAttached);
                if (win != null)
                {
                    if (win is INotification notText)
                    {
                        notText.SwitchThemeForNotifications(mode);
                    }
                }
            });
        }

        protected void SwitchUITheme(ThemeMode mode)
        {
            // Auto is resolved the same way SwitchTheme resolves it, so the hub receives only a
            // concrete theme value.
            if (mode == ThemeMode.Auto)
            {
                mode = SystemHelper.IsAppsUseLightTheme() ? ThemeMode.Default : ThemeMode.Dark;
            }

            JsonNode jNode = new JsonObject
            {
                ["Request"] = (int)EventTag.SessionTheme,
                ["Theme"] = (int)mode,
            };
            string msg = jNode.ToJsonString();

            InternalSocket?.Send(msg);
        }

        protected virtual void CheckTheme()
        {
            // An Auto preference is narrowed first. A V4 experiment theme value equal to Dark
            // gives Dark, and any other number it holds gives Default. With no such value the
            // App's Theme is used. The result is applied locally and then sent to the hub unless
            // in V3 background mode outside the Dashboard.
            var theme = _sessionDataModel.Preference.GetTheme();

            if (theme == ThemeMode.Auto)
            {
                var setting = _sessionDataModel.BaseSetting.ClientFlagsObj.ExperimentV4Setting.GetV4Setting();
                if (setting.Theme.HasValue)
                {
                    theme = (setting.Theme == (int)ThemeMode.Dark) ? ThemeMode.Dark : ThemeMode.Default;
                }
                else if (Application.Current is App app)
                {
                    theme = app.Theme;
                }
            }

            SwitchTheme(theme);

            if (!_sessionDataModel.Preference.IsV3InBackgroundMode ||
                SessionType == SessionTypeDefs.Dashboard)
            {
                // Sent on every call, even when SwitchTheme reported no change, so each timer tick
                // of CheckTheme re-sends the theme to the hub.
                SwitchUITheme(theme);
            }
        }

        private bool SimplyParse(JsonNode jNode, int socketId = 0)
        {
            bool processed = false;

            // The tag is read from "Response". The named event tags are tested first, and anything
            // else falls to UI-key routing at the end.
            int nRequestTag = -1;
            if (jNode["Response"] != null)
            {
                nRequestTag = jNode["Response"].GetValue<int>();
            }

            if (nRequestTag == (int)EventTag.SessionTheme)
            {
                int rcvTheme = -1;
                if (jNode["Theme"] != null)
                {
                    rcvTheme = jNode["Theme"].GetValue<int>();
                }
                CLogger.LOG_INFO(ModuleName, $" received theme:{rcvTheme}");
                // A missing Theme becomes -1, and any integer not defined in ThemeMode is ignored.
                // The message still counts as processed in both cases.
                if (Enum.IsDefined(typeof(ThemeMode), (ThemeMode)rcvTheme))
                {
                    SwitchTheme((ThemeMode)rcvTheme);
                }
                processed = true;
            }
            else if (nRequestTag == (int)EventTag.SessionClipboardNotification)
            {
                OnSyncCleanClipboard();
                processed = true;
            }
            else if (nRequestTag == (int)EventTag.SessionVoice)
            {
                // Params must be present and boolean, because GetValue is called on it without a
                // null check.
                OnUpdateVoiceCallStatus(jNode["Params"].GetValue<bool>());
                processed = true;
            }
            else if (nRequestTag == (int)EventTag.SessionConnectInfo)
            {
                if (jNode["Data"] != null)
                {
                    CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Got connect info");

                    var sci = new SessionConnectInfo(jNode["Data"]);
                    // The data is stored in the session model before the hook runs, so overrides
                    // of OnSessionConnectInfoReceived read the new values.
                    _sessionDataModel.FillSessionConnectInfo(sci);

                    OnSessionConnectInfoReceived();
                }
            }
            else if (nRequestTag == (int)EventTag.UIAlertMessageBox)
            {
                bool force2Close = false;
                if (jNode["ClosePermission"] != null)
                {
                    force2Close = jNode["ClosePermission"].GetValue<int>() > 0;
                }

                // With ClosePermission above zero every tab is closed by request. Otherwise every
                // tab goes through GetPermission with "closetab".
                Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
                {
                    if (force2Close)
                    {
                        RequestUIClose(tabVM.UIKey);
                    }
                    else
                    {
                        GetPermission(tabVM, "closetab");
                    }
                });
                processed = true;
            }
            else if (nRequestTag == (int)EventTag.SessionClipboard)
            {
                if (jNode["Data"] != null)
                {
                    CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix}[CB-1] Got clipboard notification");

                    var scd = new SessionClipboardData(jNode["Data"]);
                    OnSessionClipboardDataReceived(scd);
                }
            }
            else if (nRequestTag == (int)EventTag.SessionAccessToken)
            {
                if (jNode["Data"] != null)
                {
                    var data = jNode["Data"].GetValue<string>();

                    OnSessionAccessTokenReceived(data);
                }
            }
            else
            {
                // process the parameter 'UIKey'
                var uiKey = jNode["UIKey"]?.GetValue<string>();

                if (uiKey == null)
                {
                    CLogger.LOG_ERR(ModuleName, $"Key for UI not found:{jNode.ToJsonString()}");
                }
                else if (uiKey == "NonSpecifiedUIKey")
                {
                    // The key "NonSpecifiedUIKey" routes the message to Tabs[0]. It is dropped
                    // with an error when no tab exists.
                    if (Tabs.IsEmpty == false)
                    {
                        processed = true;
                        OnUIUpdated(Tabs[0], jNode);
                    }
                    else
                    {
                        CLogger.LOG_ERR(ModuleName, $"No UI key and tab info found:{jNode.ToJsonString()}");
                    }
                }
                else
                {
                    // Counted as processed before the tab is known. Only the path with no template
                    // id and no matching tab resets it to false.
                    processed = true;
                    TabInfo info;
                    Tabs.TryGetValue(uiKey, out info);

                    // A UITemplateId always creates and adds a new TabInfo with a fresh view
                    // model, whether or not the key was already present. The looked-up info is
                    // used only when no template id is sent.
                    if (jNode["UITemplateId"] != null)
                    {
                        // create new info if UI identifier found. 
                        int templateId = jNode["UITemplateId"].GetValue<int>();
                        TabInfo newInfo = new TabInfo();
                        newInfo.UITemplateId = templateId;
                        newInfo.Key = uiKey;
                        CLogger.LOG_INFO(ModuleName, $" template:{newInfo.UITemplateId:X8},key:{newInfo.Key}");

                        App app = Application.Current as App;
                        newInfo.ViewModel = app.ViewModelService.TabServicesFactory.CreateTabModel((UITemplate)(templateId & 0x7fffffff));

                        newInfo.ViewModel.UIKey = uiKey;

                        // parse hwnd 
                        if (jNode["AttachedHWND"] != null)
                        {
                            // The handle arrives as a 32-bit int. It is logged as unsigned hex and
                            // bound without awaiting, so OnUIUpdated below may run before the
                            // window is assigned.
                            IntPtr hwnd = (IntPtr)jNode["AttachedHWND"].GetValue<int>();
                            newInfo.ViewModel.HWNDAttached = hwnd;

                            CLogger.LOG_INFO(ModuleName, $" attached hwnd:{((uint)(int)hwnd):X8}");
                            _ = BindWindowContent(hwnd, newInfo.ViewModel);
                        }
                        else
                        {
                            CLogger.LOG_INFO(ModuleName, $"{"AttachedHWND"} not found");
                        }

                        // save it
                        Tabs.TryAdd(newInfo);

                        // go on
                        OnUIUpdated(newInfo, jNode);
                    }
                    else
                    {
                        if (info == null)
                        {
                            CLogger.LOG_INFO(ModuleName, $"No tabs found({uiKey})");
                            processed = false;
                        }
                        else
                        {
                            OnUIUpdated(info, jNode);
                        }
                    }
                }
            }

            return processed;
        }

        public void Request4UITemplate(int id, string TabName, IntPtr hwnd, string parentTabKey = "", bool nextToSelectedTab = false, bool forceNewTab = false,
            int x = 0, int y = 0, int width = 0, int height = 0)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                // CreateNewWindow follows the app's NewWindowForSession setting, but forceNewTab
                // always sends 0. Only client role sends.
                var newWindow = CurrentApp.NewWindowForSession;
                if (forceNewTab)
                    newWindow = false;

                JsonObject jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_UITemplate,
                    ["UniqueId"] = "test-unique-id",
                    ["UITemplateId"] = id,
                    ["AttachedHWND"] = (int)hwnd,
                    ["UITemplateTabName"] = TabName,
                    ["CreateNewWindow"] = newWindow ? 1 : 0,
                    ["NextToSelectedTab"] = nextToSelectedTab ? 1 : 0,
                };
                if (parentTabKey != "")
                {
                    jNode["ParentTabUIKey"] = parentTabKey;
                }

                // Dimension is added only when both width and height are positive. For example,
                // (10, 20, 800, 600) gives [10,20,800,600,0], while a width of 0 leaves the field
                // out. ParentTabUIKey is left out when it is the empty string.
                if (width > 0 && height > 0)
                {
                    JsonArray jAry = new JsonArray();
                    jAry.Add(x);
                    jAry.Add(y);
                    jAry.Add(width);
                    jAry.Add(height);
                    jAry.Add(0);   // do not care state

                    jNode["Dimension"] = jAry;
                }
                string jsonInText = jNode.ToJsonString();

                InternalSocket.Send(jsonInText, SocketId);
            }
        }

        /// <summary>
        /// The hub's reply comes back as Response_SetWindowState, which OnUIUpdated only logs.
        /// </summary>
        public void RequestSetWindowState(string uiKey, WinState state = WinState.BringToFront)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                CLogger.LOG_INFO(ModuleName, $"Set state {(int)state}, tab {uiKey}");

                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_SetWindowState,
                    ["UIKey"] = uiKey,
                    ["WindowState"] = (int)state
                };
                string jsonInText = jNode.ToJsonString();

                InternalSocket.Send(jsonInText, SocketId);
            }
        }

        /// <summary>
        /// jMenuItems becomes a child of the new object. System.Text.Json allows a node only one
        /// parent, so the array must not already be attached elsewhere.
        /// </summary>
        public void RequestToSetTabMenuItem(string uiKey, JsonArray jMenuItems)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_RenewAndInsertMenuForTab,
                    ["UIKey"] = uiKey,
                    ["MenuItems"] = jMenuItems
                };
                string jsonInText = jNode.ToJsonString();

                InternalSocket.Send(jsonInText, SocketId);
            }
        }

        /// <summary>
        /// Used by GetPermission and the alert handler. The key can be null when GetPermission
        /// receives a null view model, and is then serialised as JSON null.
        /// </summary>
        public void RequestUIClose(string uiKey)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_TabClose,
                    ["UIKey"] = uiKey,
                };
                string jsonInText = jNode.ToJsonString();

                InternalSocket.Send(jsonInText, SocketId);
            }
        }

        public void RequestToSetTabIcons(string uiKey, Dictionary<int, bool> items)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                // Icon ids become decimal string keys and the booleans become 1 or 0. For example,
                // {3: true, 5: false} is sent as {"3":1,"5":0}, and each entry is logged at debug
                // level.
                JsonObject jToggleItems = new();
                foreach (var item in items)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"Tab({uiKey}) icon {item.Key}:{(item.Value ? "on" : "off")}");
                    jToggleItems[item.Key.ToString()] = item.Value ? 1 : 0;
                }

                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_ToggleTabIcon,
                    ["UIKey"] = uiKey,
                    ["TabIcons"] = jToggleItems
                };
                string jsonInText = jNode.ToJsonString();

                InternalSocket.Send(jsonInText, SocketId);
            }
        }

        public void Request4ConnectInfo()
        {
            // Goes through RelaySend rather than Send. The matching SessionConnectInfo event is
            // handled in SimplyParse, which fills the session model and calls
            // OnSessionConnectInfoReceived. ServiceCategory is sent only when it differs from
            // SERVICE_ID_NONE.
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_SessionConnectInfo,
                    ["UniqueId"] = _sessionDataModel.BaseSetting.SrsUUID,
                    ["SessionType"] = (int)SessionType,
                };

                if (CurrentApp.ServiceCategory != ServiceCategoryDefines.SERVICE_ID_NONE)
                {
                    jNode["ServiceCategory"] = (int)CurrentApp.ServiceCategory;
                }

                string jsonInText = jNode.ToJsonString();

                InternalSocket?.RelaySend(jsonInText);
            }
        }

        protected void SetTabIcon(string uiKey, TabIconId icon, bool visible)
        {
            // One-entry form of RequestToSetTabIcons, keyed by the icon's enum value.
            RequestToSetTabIcons(uiKey, new()
            {
                {(int)icon, visible},
            });
        }

        // Send message to main to update session menu.
        protected virtual void NotifySessionStatusChange(SessionStatus status)
        {
            // Nothing is sent without an SRS UUID. The gateway id is the RDS UUID for an RDS
            // backend and the SRS UUID otherwise.
            if (string.IsNullOrEmpty(_sessionDataModel.BaseSetting.SrsUUID))
            {
                CLogger.LOG_INFO(ModuleName, $"SRS UUID is empty");
                return;
            }

            var gwUUID = _sessionDataModel.BaseSetting.BeSrsType == Common.BackendSrsType.RDS ?
                        _sessionDataModel.BaseSetting.RdsUUID :
                        _sessionDataModel.BaseSetting.SrsUUID;

            SessionStatusInfo ssinfo = new SessionStatusInfo(SessionType, gwUUID);
            if (_sessionDataModel.BaseSetting.SrsType == 3) // SOS
            {
                // For server name "Box", UUID "U1" and privileged true, this gives "Box (SOS U1"
                // followed by the system-privilege text and ")". The privilege text is joined
                // directly after the UUID, and a null privilege leaves it out.
                ssinfo.ServerName = $"{_sessionDataModel.BaseSetting.ServerName} (SOS {_sessionDataModel.BaseSetting.SrsUUID}" +
                    $"{(_sessionDataModel.BaseSetting.IsSOSPrivileged == null ? "" : (_sessionDataModel.BaseSetting.IsSOSPrivileged.Value ? Properties.Resources.IDS_SOS_TTL_SYSTEM_PRIVILIEGE : Properties.Resources.IDS_SOS_TTL_LIMITED_PRIVILIEGE))})";
            }
            else
            {
                ssinfo.ServerName = _sessionDataModel.BaseSetting.ServerName;
            }

            ssinfo.Status = status;
            ssinfo.RefreshServerList = _sessionDataModel.RefreshSrsList;
            ssinfo.ProcessId = (uint)Process.GetCurrentProcess()?.Id;

            // if it's the script mode...
            if (!string.IsNullOrEmpty(CurrentApp.Url))
            {
                ssinfo.ScriptTask.Url = CurrentApp.Url;
            }
            ssinfo.ExtraInfo = CurrentApp.ExtraInfo;

            JsonNode jNode = new JsonObject
            {
                ["Request"] = (int)RequestTag.SessionStatusUpdate,
                ["Data"] = ssinfo.GetRoot(),
            };
            var msg = jNode.ToJsonString();

            CLogger.LOG_INFO(ModuleName, $"Send session update menu->{msg}");
            // A null socket counts as -1, so both a missing socket and a RelaySend result of zero
            // or less are logged as failures.
            if ((InternalSocket?.RelaySend(msg) ?? -1) <= 0)
            {
                CLogger.LOG_ERR(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Failed to send session update to main");
            }
        }

        protected virtual void HandleTabClosed(TabInfo info, JsonNode jNode)
        {
            string uiKey = info.Key;
            TabInfo ti;
            // Removes by the info's key. The socket is closed when the count reaches zero, after
            // every awaiting popup source has been terminated.
            Tabs.TryRemove(uiKey, out ti);

            CLogger.LOG_DEBUG(ModuleName, $"Tab {ti.ViewModel?.TabName ?? "none"}({uiKey}) closed, left={Tabs.Count}");

            if (Tabs.Count <= 0)
            {
                InnerPopupViewModel.TerminateAllAwaitingSources();

                InternalSocket.Close();
            }
        }

        protected virtual bool GetPermission(ITabBase tabVM, string cmd)
        {
            // The base grants every request by asking the hub to close the tab at once. cmd is
            // unused here, and the result is always true.
            RequestUIClose(tabVM?.UIKey);
            return true;
        }

        protected virtual int HandleDimension(TabInfo info, JsonNode jNode)
        {
            // The returned code is only informative: ERR_NONE also covers a query reply that was
            // recorded but not saved.
            const int ERR_NONE = 0;
            const int ERR_PARAM = -1;
            const int ERR_NOT_LOADED = -2;
            const int ERR_NO_KEY = -3;
            const int ERR_RC = -4;
            const int ERR_NO_DIMENTION = -5;

            int rc = ERR_NONE;
            bool apply = true;

            if (info == null || jNode == null)
            {
                rc = ERR_PARAM;
            }
            else if (info.ViewModel.PageLoaded == false)
            {
                rc = ERR_NOT_LOADED;
            }
            else if (jNode["Result"] == null)
            {
                rc = ERR_NO_KEY;
            }
            else
            {
                int nResult = jNode["Result"].GetValue<int>();
                // Result 5 still updates TabWindows from the flags but skips saving the dimension.
                // Any other non-zero result stops processing with ERR_RC.
                if (nResult == 5)
                {
                    apply = false;  // Query result
                }
                else if (nResult != 0)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"Handle dimension result:{nResult}");
                    rc = ERR_RC; // non 0 result code
                }

                if (rc == ERR_NONE)
                {
                    if (jNode["Dimension"] == null)
                    {
                        rc = ERR_NO_DIMENTION;
                    }
                    else
                    {
                        // dimension in logical unit
                        JsonArray jAry = jNode["Dimension"].AsArray();
                        int i = 0;
                        Rect l_rect = new Rect();
                        uint UIFlags = 0;
                        // Elements are read positionally as x, y, width, height, flags. Extra
                        // elements are ignored, and with exactly four the flags stay 0. Fewer than
                        // four leave both TabWindows and the saved dimension untouched.
                        // Non-integer elements throw in GetValue.
                        foreach (var item in jAry)
                        {
                            switch (i++)
                            {
                                case 0: l_rect.X = item.GetValue<int>(); break;
                                case 1: l_rect.Y = item.GetValue<int>(); break;
                                case 2: l_rect.Width = item.GetValue<int>(); break;
                                case 3: l_rect.Height = item.GetValue<int>(); break;
                                case 4: UIFlags = (uint)item.GetValue<int>(); break;
                            }
                        }

                        // For example, [100,50,1280,720,2] with Result 0 stores true for the tab
                        // window and saves that rect with flags 2, while [100,50,1280,720] stores
                        // false.
                        if (i >= 4)
                        {
                            // sessionManager.maximizeOnEnterFullScreen
                            if ((UIFlags & 0x02) != 0)
                            {
                                TabWindows.AddOrUpdate(info.ViewModel.HWNDTabWin, true);
                            }
                            else
                            {
                                TabWindows.AddOrUpdate(info.ViewModel.HWNDTabWin, false);
                            }

                            if (apply)
                            {
                                UpdateDimension(info.ViewModel, l_rect, UIFlags);
                            }
                        }
                    }
                }
            }

            return rc;
        }

        public virtual void UpdateDimension(ITabBase tabBase, Rect rect, uint flags)
        {
            // dimenonsion from view model is for backend usage(not chromium logic unit)
            Rect r_rect = new Rect();
            // The received logical rect goes into the preference's second rect argument, beside an
            // empty first rect, with a fixed priority of 100. The window id comes from
            // GetSessionWindowId.
            uint pri = 100u;
            uint sessionWindowId = GetSessionWindowId(tabBase);

            _sessionDataModel.Preference.UpdateDimension(sessionWindowId, r_rect, rect, flags, pri, SessionType);
        }

        protected uint GetSessionWindowId(ITabBase tabBase)
        {
            // In a Windows session, a lone video tab maps to id 0. With several video tabs and
            // monitor information, the id is a monitor index. Several video tabs without monitor
            // information fall through to 0.
            if (SessionType == SessionTypeDefs.WindowsSession)
            {
                if (tabBase is IVideoPlay vp)
                {
                    if (Tabs.GetTabCollection<IVideoPlay>().Count() == 1)
                    {
                        return 0u;
                    }
                    else
                    {
                        if (_sessionDataModel.MultiMonitorInformation != null)
                        {
                            // RDP passthrough uses the view model's monitor index as the display
                            // id. Otherwise its DisplayId is mapped to a UI index through the
                            // multi-monitor information.
                            uint displayId = _sessionDataModel.IsRDPPassthroughMode ? vp.MonitorIdx : vp.DisplayId;
                            // Special handling if UI and backend both are RDP, backend selected not any monitor but UI side selected specific monitor,
                            // in this situation we cannot make cache of each monitor's rect, we need to make cache for UI monitor with index 0 and 1.
                            if (displayId == 0xFFFFFFFEu ||
                                displayId == uint.MaxValue)
                            {
                                return vp.MonitorIdx;
                            }
                            else
                            {
                                return (uint)_sessionDataModel.MultiMonitorInformation.GetUIIdxByDisplayId(displayId);
                            }
                        }
                    }
                }
                else
                {
                    // A file transfer tab gets its own id only when it shares the session with
                    // other tabs, so a file transfer tab alone shares id 0 with the default
                    // window.
                    if (Tabs.Count > 1)
                    {
                        if (tabBase is TabFileTransfer)
                        {
                            return (uint)WindowSubType.FileTransferWindow;
                        }
                    }
                }
            }
            else if (SessionType == SessionTypeDefs.Dashboard)
            {
                // Dashboard tabs get a window id by view model type, and unmatched types use 0.
                // Other session types also use 0.
                uint id = 0;
                if (tabBase is TabComputerList)
                { id = (uint)WindowSubType.TabProtalWindow; }
                else if (tabBase is TabSos)
                { id = (uint)WindowSubType.TabSosWindow; }
                else if (tabBase is TabServiceDesk)
                { id = (uint)WindowSubType.TabChatWindow; }
                else if (tabBase is TabOptionConfig)
                {
                    id = (uint)WindowSubType.TabOptionConfigWindow;
                }
                return id;
            }
            return 0;
        }

        protected virtual void HandleRelay(byte[] data, int len)
        {
            if (data == null || len <= 0)
            {
                return;
            }

            new RelayHeader().Write(data, 0, 8);

            // parsing json
            JsonInfoExt jsonObj = new JsonInfoExt(Encoding.UTF8.GetString(data.Skip(8).Take(len - 8).ToArray()));
            var jNode = jsonObj.GetRoot();

            SimplyParse(jNode);
        }

        // bind to tab
        public void ShowLoadingView(string msg = "", DEV_TYPE devType = DEV_TYPE.DEV_TYPE_UNKNOWN, bool reuse = false)
        {
            // Each tab whose parent window supports blocking notifications gets its own connecting
            // view model. An unknown device type falls back to the app's SRS device type, and the
            // computer name always comes from the app's DisplayName.
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        var vm = new SessionConnectingViewModel();
                        vm.Message = msg;
                        vm.MessageVisibility = Visibility.Visible;
                        vm.DisplayDuration = 0; // it will disappear when event is coming. no timeout if no event. (won't happen)
                        vm.SessionType = SessionType;
                        if (devType == DEV_TYPE.DEV_TYPE_UNKNOWN)
                        {
                            vm.OS = CurrentApp.SRSDevType;
                        }
                        else
                        {
                            vm.OS = devType;
                        }

                        vm.ComputerName = CurrentApp.DisplayName;
                        vm.ReuseExistingLayer = reuse;
                        mainTabVM.ShowNotificationView(AnimationViewIconType.SessionConnecting, vm);
                    }
                }
            });
        }

        // bind to tab
        public void ShowNotificationView(string Message = "", int nMilliSecond = 0, AnimationViewIconType type = AnimationViewIconType.Hourglass)
        {
            // Forwards to every tab's blocking-capable parent window, with the same message,
            // duration and icon for all.
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        mainTabVM.ShowNotificationView(type, Message, nMilliSecond);
                    }
                }
            });
        }

        // bind to tab
        public void HideLoadingView()
        {
            // Hides the blocking notification on every tab's parent window that supports it, not
            // just one.
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        mainTabVM.HideNotificationView();
                    }
                }
            });
        }

        public void ShowModalMessageBox(string title, string msg, ModalMsgBoxType type = ModalMsgBoxType.Common, KeyValuePair<string, Action<Object>>[] handlers = null,
                                        ITabBase tabBase = null)
        {
            // Plain message box: every link field and the input text are empty.
            ShowModalMessageBoxWithHyperlinkInline(title, msg, "", "", "", "", "", "", type, handlers, tabBase);
        }

        public void ShowModalInputMessageBox(string title, string msg, string textInInput, ModalMsgBoxType type = ModalMsgBoxType.TextInputWithHint, 
            KeyValuePair<string, Action<Object>>[] handlers = null, ITabBase tabBase = null)
        {
            // The prefilled text is passed as the input text, with the link fields empty.
            ShowModalMessageBoxWithHyperlinkInline(title, msg, "", "", "", "", "", textInInput, type, handlers, tabBase);
        }

        public void ShowModalMessageBoxWithHyperlinkInline(string title, string msg, 
            string urlDisplayName, string url, 
            string link2Target = "", string innerLinkDisplayName = "", string innerLinkUrl = "", 
            string inputText = "",
            ModalMsgBoxType type = ModalMsgBoxType.Common, 
            KeyValuePair<string, Action<Object>>[] handlers = null, ITabBase tabBase = null)
        {
            // A null tabBase sends the box to every tab with a blocking-capable parent window and
            // uses an empty UI key. Otherwise only the matching view model instance (compared by
            // reference) is used.
            var uiKey = tabBase?.UIKey ?? "";

            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabBase != null && tabVM != tabBase)
                {
                    return;
                }
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        // it would notify MessageBoxClick upon click callback (if sepcified).
                        mainTabVM.ShowModalMessageBox(title, msg,
                                urlDisplayName, url, link2Target, innerLinkDisplayName, innerLinkUrl,
                                inputDisplayName: "",
                                intputText: inputText,
                                type, uiKey,
                                new MessageBoxClickDelegate(MessageBoxClick), handlers);
                    }
                }
            });
        }

        public void ShowModalMessageBox(string title, string msg, string checkboxMsg, ModalMsgBoxType type = ModalMsgBoxType.Common, 
                                        KeyValuePair<string, Action<Object>>[] handlers = null, ITabBase tabBase = null)
        {
            // Uses the same routing as the hyperlink variant. The checkbox message is carried in
            // the input-text argument.
            var uiKey = tabBase?.UIKey ?? "";

            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            { 
                if (tabBase != null && tabVM != tabBase)
                {
                    return;
                }
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        // it would notify MessageBoxClick upon click callback (if sepcified).
                        mainTabVM.ShowModalMessageBox(title, msg,
                                "", "", "", "", "",
                                inputDisplayName: "",
                                intputText: checkboxMsg,
                                type, uiKey,
                                new MessageBoxClickDelegate(MessageBoxClick), handlers);
                    }
                }
            });
        }

        public async Task<(bool, OSCredential)> ShowOSCAsync(
            OSCredential credential, bool reqReboot = false, bool isSPIDEntered = false, bool remoteTabOnly = false)
        {
            ITabBase vm = null;
            // With remoteTabOnly, the first TabRemote is used if one exists. Otherwise, including
            // when no remote tab exists, the first tab of any kind is used.
            if (remoteTabOnly && Tabs.FindFirst<TabRemote>(out TabRemote remoteTab))
            {
                vm = remoteTab;
            }
            else
            {
                if (Tabs.FindFirst<ITabBase>(out ITabBase tab))
                {
                    vm = tab;
                }
            }
            if (vm != null)
            {
                if (vm is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification nbVM)
                    {
                        // InAnOsDialog is on only while the dialog is awaited. Without a suitable
                        // parent window, the original credential is returned with false.
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatusFlag.InAnOsDialog, true);
                        var rt = await nbVM.ShowOSCAsync(credential, reqReboot, isSPIDEntered);
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatusFlag.InAnOsDialog, false);
                        return rt;
                    }
                }
            }
            return (false, credential);
        }

        public async Task<(bool, string)> ShowPSCAsync(DEV_TYPE os, string srsName, int error)
        {
            // Only the first tab with a blocking-capable parent window shows the dialog. Unlike
            // the OS credential and security code dialogs, no in-dialog flag is set here.
            foreach (var item in Tabs.GetTabCollection<ITabBase>())
            {
                if (item is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification nbVM)
                    {
                        return await nbVM.ShowPSCAsync(os, srsName, error);
                    }
                }
            }
            return (false, "");
        }

        public async Task<(bool, string, bool)> ShowSCAsync(DEV_TYPE os, string srsName, bool allowSaveSecurityCode, int error)
        {
            // The first tab with a blocking-capable parent window shows the dialog, with
            // InAnOsDialog set while it is awaited. (false, "", false) is returned when no tab
            // qualifies.
            foreach (var item in Tabs.GetTabCollection<ITabBase>())
            {
                if (item is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification nbVM)
                    {
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatusFlag.InAnOsDialog, true);
                        var r = await nbVM.ShowSCAsync(os, srsName, allowSaveSecurityCode, error);
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)InSessionStatusFlag.InAnOsDialog, false);
                        return r;
                    }
                }
            }
            return (false, "", false);
        }

        public void ShowOSCInputBy(bool? isSosPrivileged, bool isSosAutoLoginSet, bool forceHideCredentialUI = false)
        {
            bool showAutoLoginUI = false;
            bool isAllowSavingCredential = false;
            bool isCredentialSaved = false;

            // A null privilege turns all three options off. Otherwise, for example, privilege
            // false with auto-login set and no force-hide gives show true, allow-saving false and
            // saved true.
            if (isSosPrivileged != null)
            {
                if (forceHideCredentialUI == false)
                {
                    showAutoLoginUI = true;
                }
                if (isSosPrivileged == true)
                {
                    isAllowSavingCredential = true;
                }
                if (isSosAutoLoginSet == true)
                {
                    isCredentialSaved = true;
                }
            }

            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        mainTabVM.ShowOSCInputByDialog(showAutoLoginUI, isAllowSavingCredential, isCredentialSaved,
                                                        new MessageBoxClickDelegate(MessageBoxClick));
                    }
                }
            });
        }


        public void ShowPrintScreen(uint wParam, uint lParam, bool isSysMenu)
        {
            // wParam and lParam are passed on unchanged to every blocking-capable tab window.
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabVM is IStandAloneWndModel swVM)
                {
                    if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                    {
                        mainTabVM.ShowPrintScreenDialog(wParam, lParam, isSysMenu,
                                                        new MessageBoxClickDelegate(MessageBoxClick));
                    }
                }
            });
        }

        public void CoverWithTranslucentMask(bool dismiss, ITabBase tabBase = null)
        {
            // Only TabRemote tabs are masked. A null tabBase covers every remote tab, and
            // otherwise the tabs are matched by UIKey rather than by reference.
            Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
            {
                if (tabBase == null || tabVM.UIKey == tabBase.UIKey)
                {
                    if (tabVM is TabRemote tabRemote)
                    {
                        if (tabVM is IStandAloneWndModel swVM)
                        {
                            if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                            {
                                mainTabVM.CoverWithTranslucentMask(dismiss);
                            }
                        }
                    }
                }
            });
        }

        protected virtual void MessageBoxClick(string param, Object objReturn)
        {
            CLogger.LOG_INFO(ModuleName, $"BgTask: click callback({param})");

            // may equal to empty string
            string uiKey = "";

            // The UI key comes only from a ModalMsgBoxViewModel. For any other object it stays
            // empty, so dismissal below applies to every tab.
            var mbVM = objReturn as ModalMsgBoxViewModel;
            if (mbVM != null)
            {
                uiKey = mbVM.UIKey;
            }

            var vm = objReturn as InnerPopupViewModel;
            if (vm != null)
            {
                // Nothing happens for objects that are not InnerPopupViewModel. For those,
                // CloseUponClick dismisses the box on the matching tab, or on all tabs when the
                // key is empty, before the handler registered for param runs.
                if (vm.CloseUponClick)
                {
                    Tabs.IterateTabAndDo<ITabBase>((tabVM) =>
                    {
                        if (string.IsNullOrEmpty(uiKey) == true || tabVM.UIKey == uiKey)
                        {
                            if (tabVM is IStandAloneWndModel swVM)
                            {
                                if (swVM.ParentWindow is IBlockingViewNotification mainTabVM)
                                {
                                    mainTabVM.DismissModalMessageBox(objReturn);
                                }
                            }
                        }
                    });
                }

                if (vm.GetHandler(param, out Action<Object> handle) == true)
                {
                    if (handle != null)
                    {
                        handle(objReturn);
                    }
                }
                // RSCancelFullScreen needs a OneButtonPanelViewModel. The escape button layer is
                // hidden when the tab is found, and the command is forwarded to the hub through
                // UICommandAction even when it is not.
                if (param == "RSCancelFullScreen")
                {
                    var result = objReturn as OneButtonPanelViewModel;
                    if (result != null)
                    {
                        if (Tabs.FindByKey(result.TabUIKey, out TabInfo ti))
                        {
                            if (ti.ViewModel is IStandAloneWndModel swVM)
                            {
                                if (swVM.ParentWindow is INonBlockingViewNotification nbVM)
                                {
                                    nbVM.HideFloatingLayer(FloatingLayer.ButtonForEscapingFromFullScreen.ToString());
                                }
                            }
                        }

                        UICommandAction(result.TabUIKey, param);
                    }
                }
            }
        }

        protected void RequestWindowDimension(string uiKey, Rect rect, uint flags)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonObject jValues = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_SetDimension,
                    ["UIKey"] = uiKey
                };

                // Dimension is attached only when both sides exceed 50. A 40 by 600 rect sends a
                // request with no Dimension field, and fractional values are truncated by the int
                // casts.
                if (rect.Width > 50 && rect.Height > 50)
                {
                    JsonArray jAry = new JsonArray();
                    jAry.Add((int)rect.X);
                    jAry.Add((int)rect.Y);
                    jAry.Add((int)rect.Width);
                    jAry.Add((int)rect.Height);
                    jAry.Add((int)flags);

                    jValues["Dimension"] = jAry;
                }

                string jsonInText = jValues.ToJsonString();
                InternalSocket.Send(jsonInText, SocketId);
            }
        }

        protected bool RestoreWindowPos(string uiKey, bool includeFullScreen = true)
        {
            // Dimension and window state are always restored. Full screen is included unless the
            // caller opts out.
            var ops = RestoreWindowOptions.Dimension | RestoreWindowOptions.WindowState;
            if (includeFullScreen)
            {
                ops |= RestoreWindowOptions.FullScreen;
            }

            return RestoreWindowPos(uiKey, ops);
        }

        protected bool RestoreWindowPos(string uiKey, RestoreWindowOptions opt)
        {
            var rt = false;
            if (Tabs.ContainsKey(uiKey) == false)
            {
                return rt;
            }

            // Returns false for an unknown key. The saved record is looked up under the window id
            // GetSessionWindowId gives for the tab's view model.
            uint sessionWindowId = GetSessionWindowId(Tabs[uiKey].ViewModel);
            var d = _sessionDataModel.Preference.GetDimension(sessionWindowId, SessionType);
            if (d != null) // if size is invalid, skip this
            {
                CLogger.LOG_DEBUG(ModuleName, $"Restore location:{d.Value.UIPos.Left},{d.Value.UIPos.Top},w:{d.Value.UIPos.Width},h:{d.Value.UIPos.Height},session:{SessionType},id:{sessionWindowId},flag:0x{d.Value.Flags:X8}");

                // Leaving out Dimension sets bit 0x10000000, leaving out WindowState clears bit 0,
                // and leaving out FullScreen clears bit 1. For example, stored flags 0x3 without
                // FullScreen become 0x1.
                uint flag = d.Value.Flags;
                if ((opt & RestoreWindowOptions.Dimension) == 0)
                {
                    flag |= 0x10000000;
                }
                if ((opt & RestoreWindowOptions.WindowState) == 0)
                {
                    flag &= ~0x00000001u;
                }
                if ((opt & RestoreWindowOptions.FullScreen) == 0)
                {
                    flag &= ~0x00000002u;
                }

                // A stand-alone window is moved directly on the dispatcher with the saved position
                // and size, and the flags play no part.
                if (Tabs[uiKey].ViewModel is IStandAloneWndModel swVM && swVM.StandAloneWindow == true)
                {
                    CurrentApp.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                    {
                        var w = await FindAppWindow(Tabs[uiKey].ViewModel.HWNDAttached);
                        if (w != null)
                        {
                            var win = w;

                            win.Left = d.Value.UIPos.Left;
                            win.Top = d.Value.UIPos.Top;
                            win.Width = d.Value.UIPos.Width;
                            win.Height = d.Value.UIPos.Height;
                        }
                    }));
                }
                else
                {
                    // Bit 0x02 is always cleared from the sent flags. Full screen is entered
                    // afterwards by running the FullScreenIfSingleTab command when the bit
                    // survived the options. Stored 0x3 with all options sends 0x1 and then runs
                    // the command.
                    RequestWindowDimension(uiKey, d.Value.UIPos, flag & 0xfffffffd);
                    if ((flag & 0x02) != 0x00)
                    {
                        if (Tabs[uiKey].ViewModel is TabBase tabVM)
                        {
                            // trigger to enter full screen.
                            tabVM.CommandAction.Execute("FullScreenIfSingleTab");
                        }
                    }
                }
                // True whenever a saved record exists, even if the stand-alone window lookup later
                // finds nothing.
                rt = true;
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "No dimension");
            }

            return rt;
        }

        protected void RestoreWindowPos(uint monitorId, Window window)
        {
            if (window == null)
            {
                return;
            }
            // The monitor id is used directly as the saved-dimension window id, and the window is
            // moved without any flag handling.
            var d = _sessionDataModel.Preference.GetDimension(monitorId, SessionType);
            if (d != null) // if size is invalid, skip this
            {
                window.Left = d.Value.UIPos.Left;
                window.Top = d.Value.UIPos.Top;
                window.Width = d.Value.UIPos.Width;
                window.Height = d.Value.UIPos.Height;
            }
        }

        public void UpdateTabTitle(ITabBase tabBase)
        {
            // Both helpers write into tabBase (the tip fields and AutomationId), so they must run
            // before the sync below reads those properties.
            var dispName = GetTabName(tabBase);
            var automationId = GetTabAutomationId(tabBase);

            // process the title
            if (CurrentApp.IsStandAloneWindow)
            {
                // A stand-alone window with an attached handle only gets its Title set on the
                // dispatcher. One with a zero handle gets nothing, because the sync branch is not
                // taken.
                if (tabBase.HWNDAttached != System.IntPtr.Zero)
                {
                    Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                    {
                        var w = await FindAppWindow(tabBase.HWNDAttached);
                        if (w != null)
                        {
                            var win = w;
                            win.Title = dispName;
                        }
                    }));
                    return;
                }
            }
            else
            {
                // The empty tip strings set by GetTabName are still sent, since only null values
                // are dropped by UIDataSync.
                UIDataSync(tabBase.UIKey, new Dictionary<string, object>
                {
                    { "TabName", dispName},
                    { "TabTipsExtraInfo1_1", tabBase.TabTipsExtraInfo1_1 },
                    { "TabTipsExtraInfo1_2", tabBase.TabTipsExtraInfo1_2 },
                    { "TabTipsExtraInfo1_3", tabBase.TabTipsExtraInfo1_3 },
                    { "TabTipsExtraInfo2", tabBase.TabTipsExtraInfo2 },
                    { "TabAutomationId", tabBase.AutomationId },
                });
            }
        }

        protected virtual string GetTabName(ITabBase tabBase)
        {
            var tabName = "";
            bool inLoading = false;
            // Each session type maps to a resource title. WebView maps to an empty title, and
            // types not listed map to "(Unknown - <type>)". Ssh gets a title here, but
            // GetTabAutomationId labels it "Remote".
            switch (SessionType)
            {
                case SessionTypeDefs.Chat:
                    tabName = Properties.Resources.IDS_CHAT_TITLE;
                    break;
                case SessionTypeDefs.Cmpt:
                    tabName = Properties.Resources.IDS_CMPT_TOOLTIP;
                    break;

                case SessionTypeDefs.File:
                    tabName = Properties.Resources.IDS_FILEMGR_TITLE;
                    break;

                case SessionTypeDefs.Ssh:
                    tabName = Properties.Resources.IDS_SSH_TOOLTIP;
                    break;

                case SessionTypeDefs.WebView:
                    tabName = "";
                    break;
                default:
                    tabName = $"(Unknown - {SessionType})";
                    break;
            }
            var stateClosed = (_sessionDataModel.SessionState == SESSION_STATE.STATE_CLOSE);

            // inLoading stays false only while the Pausing flag is on, so the closed suffix
            // appears only for a closed session that is also pausing.
            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)InSessionStatusFlag.Pausing))
            {
                inLoading = true;   // display default message
            }

            var tab_title = $"{tabName}{((stateClosed && !inLoading) ? " (" + Properties.Resources.IDS_MENU_WINDOW_CAPTION_CLOSE + ")" : "")}";
            var srv_title = string.IsNullOrEmpty(_sessionDataModel.BaseSetting.ServerName) ? CurrentApp.DisplayName : _sessionDataModel.BaseSetting.ServerName;

            // set window title
            var win_title = string.IsNullOrEmpty(tab_title) ? srv_title : $"{srv_title} - {tab_title}";

            // The title becomes the first tip line and the other three tip lines are cleared, so
            // every call overwrites earlier tips.
            tabBase.TabTipsExtraInfo1_1 = win_title;
            tabBase.TabTipsExtraInfo1_2 = "";
            tabBase.TabTipsExtraInfo1_3 = "";
            tabBase.TabTipsExtraInfo2 = "";

            return win_title;
        }

        protected virtual string GetTabAutomationId(ITabBase tabBase)
        {
            var tabName = "Unknown";
            var tabType = "";

            var srv_title = string.IsNullOrEmpty(_sessionDataModel.BaseSetting.ServerName) ?
                CurrentApp.DisplayName : _sessionDataModel.BaseSetting.ServerName;

            switch (SessionType)
            {
                case SessionTypeDefs.Chat:
                    tabType = "Chat";
                    break;
                case SessionTypeDefs.Cmpt:
                    tabType = "Cmpt";
                    break;
                case SessionTypeDefs.File:
                    tabType = "File";
                    break;
                case SessionTypeDefs.WebView:
                    tabType = "WebView";
                    break;
                default:
                    tabType = "Remote";
                    break;
            }

            // For example, server "Srv1" in a Chat session gives "Srv1 - Chat", and an Ssh or
            // unknown session gives "Srv1 - Remote". The value is stored on the view model as well
            // as returned.
            var format = "{0} - {1}";
            tabName = string.Format(format,
                        srv_title,
                        tabType);

            tabBase.AutomationId = tabName;

            return tabName;
        }

        protected virtual void UpdateTabTips(ITabBase tabBase)
        {
            // Sends only the four tip fields as they stand, without recomputing them as
            // UpdateTabTitle does.
            UIDataSync(tabBase.UIKey, new Dictionary<string, object>
            {
                { "TabTipsExtraInfo1_1", tabBase.TabTipsExtraInfo1_1 },
                { "TabTipsExtraInfo1_2", tabBase.TabTipsExtraInfo1_2 },
                { "TabTipsExtraInfo1_3", tabBase.TabTipsExtraInfo1_3 },
                { "TabTipsExtraInfo2", tabBase.TabTipsExtraInfo2 },
            });
        }

        protected void SyncCleanClipboard()
        {
            JsonNode jNode = new JsonObject
            {
                ["Request"] = (int)RequestTag.Request_SyncCleanClipboard,
            };
            string msg = jNode.ToJsonString();

            // Sent on the socket's default target without SocketId, like UIDataSync.
            InternalSocket?.Send(msg);
        }

        /// <summary>
        /// Empty here, so a clipboard notification event is marked processed by SimplyParse without
        /// any effect unless a derived task overrides it.
        /// </summary>
        protected override void OnSyncCleanClipboard()
        {
        }

        /// <summary>
        /// Empty here, so a voice event's boolean is read and then discarded unless a derived task
        /// overrides this.
        /// </summary>
        protected override void OnUpdateVoiceCallStatus(bool status)
        {
        }

        // subclass overrode
        protected virtual void OnSessionConnectInfoReceived()
        {
            // Runs after FillSessionConnectInfo, so the SRS UUID logged here already reflects the
            // new connect info.
            CLogger.LOG_INFO(ModuleName, $" Connect info arrived. Srs:{_sessionDataModel.BaseSetting.SrsUUID}");
        }

        // subclass overrode, file transfer, notify to fill current directory of cloned tab
        protected virtual void OnSessionClipboardDataReceived(SessionClipboardData scd)
        {
            // The base only logs. The parsed clipboard data is handed to overrides.
            CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Clipboard data arrived.");
        }

        protected virtual void OnSessionAccessTokenReceived(string token)
        {
            CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Got acc token, updating...");

            // An override that does not call the base leaves the stored access token unchanged.
            _sessionDataModel.BaseSetting.LoginInformation.AccessToken = token;
        }

        
        // firstly create SessionWnd, then assign dashboard view model
        protected void CreateAndShowMainWindow(
                        UITemplate uiTemplate,
                        bool isStandAlone,
                        string parentTabUIKey,
                        bool nextToSelectedTab)
        {
            // A non-stand-alone window gets the Container flag. A ComputerList template selects
            // the portal window id for the saved placement, and every other template uses the
            // default window id.
            if (isStandAlone == false)
            {
                uiTemplate |= UITemplate.Container;  // container but no main view model yet
            }
            var w = new SessionWnd(uiTemplate, this, isStandAlone, parentTabUIKey, nextToSelectedTab);
            uint sessionWindowId = (UInt32)WindowSubType.DefaultWindow;
            if(uiTemplate.HasFlag(UITemplate.ComputerList))
            {
                sessionWindowId = (UInt32)WindowSubType.TabProtalWindow;
            }

            // Without a saved placement the width is forced to zero before Show, the same way Run
            // handles its main window.
            if (SetExpectedPlacement(w, sessionWindowId) == false)
            {
                w.Width = 0;    // to avoid main window from showing up
            }

            CurrentApp.MainWindow = w;
            w.Show();
        }

        // return true only if there is any saved record
        protected bool SetExpectedPlacement(SessionWnd win, uint sessionWindowId)
        {
            // The saved rect is passed through Screens.ArrangeOnDesktop and stored as the window's
            // ExpectedShowRect rather than applied to Left/Top directly, leaving the window to use
            // it when shown.
            bool rt = false;
            var d = _sessionDataModel.Preference.GetDimension(sessionWindowId, SessionType);
            if (d != null) // if size is invalid, skip this
            {
                var rc = Screens.ArrangeOnDesktop(new System.Drawing.Rectangle((int)d.Value.UIPos.Left,
                            (int)d.Value.UIPos.Top,
                            (int)d.Value.UIPos.Width,
                            (int)d.Value.UIPos.Height));

                win.ExpectedShowRect = new Rect(rc.X, rc.Top, rc.Width, rc.Height);
                rt = true;
            }

            return rt;
        }

        protected void SetInSessionFlag(InSessionStatusFlag flag, bool value)
        {
            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag((uint)flag, value);
        }

        protected bool IsInSessionFlagOn(InSessionStatusFlag flag)
        {
            return _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn((uint)flag);
        }

        public void RequestRunDiagnostic()
        {
            // Relayed with the SRS UUID as UniqueId. Only client role sends.
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_RunDiagnostic,
                    ["UniqueId"] = _sessionDataModel.BaseSetting.SrsUUID,
                };
                string msg = jNode.ToJsonString();

                InternalSocket?.RelaySend(msg);
            }
        }

        protected async Task<bool> HandleCommandsFromUI(JsonNode jNode)
        {
            bool processed = false;

            // to process menu action by uikey & action command
            string cmd;
            TabInfo ti;
            // Both CommandAction and UIKey are required. An unknown key returns false, while a
            // known tab returns true even when its view model is not a TabBase and nothing
            // executes.
            if (jNode?["CommandAction"] != null &&
                jNode?["UIKey"] != null)
            {
                cmd = jNode["CommandAction"].GetValue<string>();
                string UIKey = jNode["UIKey"].GetValue<string>();
                if (Tabs.TryGetValue(UIKey, out ti))
                {
                    // The command is executed on the thread pool and awaited. When reached from
                    // OnUIUpdated, this already runs inside that method's background task.
                    await Task.Run(() =>
                    {
                        if (ti.ViewModel is TabBase tabVM)
                        {
                            tabVM.CommandAction.Execute(cmd);
                        }
                    });
                    processed = true;
                }
            }
            return processed;
        }

        protected void RequestResetIdleTick()
        {
            // Sent only in V3 background mode. Outside it the call is a no-op.
            if (!_sessionDataModel.Preference.IsV3InBackgroundMode)
            {
                return;
            }
            // report it to main then relay it to backend
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_ResetLastInputTick,
                };
                string msg = jNode.ToJsonString();

                InternalSocket?.RelaySend(msg);
            }
        }

        protected void RequestProxyLaunch(string token, SessionTypeDefs sessionType, Dictionary<string, object> dicParams)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                // The parameters become a JSON object, and the token travels as UniqueId alongside
                // the target session type.
                JsonObject jsonParams = JsonInfoExt.FromKeyValues(dicParams);
                JsonNode jNode = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_ProxyLaunch,
                    ["UniqueId"] = token,
                    ["SessionType"] = (int)sessionType,
                    ["Params"] = jsonParams,
                };
                string msg = jNode.ToJsonString();

                InternalSocket?.RelaySend(msg);
            }
        }

        protected void OnStartWindowsThemeListening()
        {
            if (isWindowsThemeEventSubscribed)
            {
                return;
            }

            // Subscribing and starting the watcher happen together and are undone together by the
            // stop method, with the flag keeping each pair from running twice.
            WindowsThemeDetector.AppsThemeChanged += OnWindowsThemeChange;
            WindowsThemeDetector.StartWatching();

            isWindowsThemeEventSubscribed = true;
        }

        protected void OnStopWindowsThemeListening()
        {
            if (!isWindowsThemeEventSubscribed)
            {
                return;
            }
            WindowsThemeDetector.AppsThemeChanged -= OnWindowsThemeChange;
            WindowsThemeDetector.StopWatching();

            isWindowsThemeEventSubscribed = false;
        }

        protected void OnWindowsThemeChange(object sender, WindowsTheme theme)
        {
            // An OS theme change re-runs the full CheckTheme path, so the stored preference
            // decides the result. A non-Auto preference wins over the OS change, and the hub is
            // notified as on a timer tick.
            CheckTheme();
        }
    }
}
