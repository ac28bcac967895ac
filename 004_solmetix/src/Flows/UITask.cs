/*
 * Runs the UI side of a socket server on port 3520 and turns JSON requests from connected client
 * processes into tabs, windows, menus and theme changes. OnReceiveJson reads each request number
 * and routes it to a handler. Handlers that touch WPF objects run on the UI thread through
 * AsyncHelper.RunInUIThread, and most of them send a JSON reply to the requesting socket.
 * OnReceiveRaw routes raw packets to logging or to HandleRelay, which forwards them between
 * sockets. Tabs maps each 8-character UIKey to a TabInfo holding the view model and owning socket
 * id. Run polls once a second to drop tabs whose attached windows are gone and to stop when every
 * client socket has closed.
 */
using System;
using System.Buffers.Binary;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using solmetix.Communication;
using static solmetix.Communication.BidirectionalSocket;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;
using Microsoft.Win32;

namespace solmetix.Flows
{
    /// <summary>
    /// Holds the tab registry, the shared Home and Account menus, and the map of menu actions to
    /// the tab that registered each one. Requests arrive through the OnReceiveJson and OnReceiveRaw
    /// overrides of BaseTask. View models call back into this class through delegates wired in
    /// CreateUI and in the menu builders.
    /// </summary>
    public class UITask : BaseTask
    {
        #region "Members"
        /// <summary>
        /// Built with a null argument; the constructor then points its Tabs at this task's
        /// collection. Its Preference supplies the background-mode flag, the screen-saver
        /// preference and the theme. Its BaseSetting holds the current theme and account, and
        /// CheckAccount reinitializes both when the registry account changes.
        /// </summary>
        private SessionDataModel _sessionDataModel = new(null);
        /// <summary>
        /// Set by CheckTabsAlive once every client socket in a group of two or more has
        /// disconnected, and by CheckV3Running; the Run loop checks it after each one-second pass.
        /// </summary>
        private bool _stopRunning = false;
        /// <summary>
        /// Reference count of session tabs that hold off the screen saver. ProcScreenSaverSetting
        /// only changes it inside a UI-thread lambda, so increments and decrements do not
        /// interleave, and the code keeps it from going below zero.
        /// </summary>
        private int _wakeLocks = 0;

        #pragma warning disable CS0169
        #endregion

        /// <summary>
        /// Ten background colours for the account circle; PickColorByString chooses one by the sum
        /// of the name's characters modulo the array length.
        /// </summary>
        private Color[] _accountBackgroundCandidates = new Color[]
        {
            Colors.Purple,
            Colors.HotPink,
            Colors.Brown,
            Colors.BlueViolet,
            Colors.BurlyWood,
            Colors.CadetBlue,
            Colors.CornflowerBlue,
            Colors.DarkCyan,
            Colors.DarkKhaki,
            Colors.DimGray,
        };

        // Dictionary of tabs
        protected TabInfoCollection Tabs { get; private set; }
        /// <summary>
        /// Rebuilt in place by SetHomeMenuItems; each window gets its own clone through SetMenu, so
        /// changes reach open windows only after CloneMenuToAllWindows runs.
        /// </summary>
        protected ObservableCollection<ToolMenuItem> MenuHome { get; private set; } //Home menu items and UIKey of the tab that requests to update menu items
        /// <summary>
        /// Rebuilt by SetAccountMenuItems with an Inbox item and an account circle, then cloned
        /// into every window like MenuHome.
        /// </summary>
        protected ObservableCollection<ToolMenuItem> MenuAccount { get; private set; } //Acount menu items and UIKey of the tab that requests to update menu items
        /// <summary>
        /// Maps a menu action string to the UIKey of the tab whose menu registered it. A later
        /// registration of the same action replaces the earlier key, so the most recently built
        /// menu receives the command.
        /// </summary>
        protected ThreadSafeDictionary<string, string> BgActions { get; private set; }

        /// <summary>
        /// Read and cleared only in HandleSetWindowState for state 0, where it is made topmost
        /// through a queued dispatcher call.
        /// </summary>
        public WindowBase DraggingWindow { get; set; }

        /// <summary>
        /// Base class is set up as the server role on port 3520; clients connect to this port and
        /// get a socket id that TabInfo records.
        /// </summary>
        public UITask() : base(BidirectionalSocket.RoleType.Server, 3520)
        {
            Tabs = new TabInfoCollection();
            // The session data model gets the same collection instance, so tabs added or removed
            // here are visible through it too.
            _sessionDataModel.Tabs = Tabs;

            MenuHome = new();
            MenuAccount = new();
            BgActions = new();
        }

        public override string ModuleName
        {
            get
            {
                return "UITask";
            }
        }

        #region "IManageable implementation"
        /// <summary>
        /// base.Run() is awaited before the timers are set and the loop starts.
        /// </summary>
        public override async Task Run()
        {
            await base.Run();

            // Timer ids 13 and 14 each fire every 3000 ms. CheckV3Running kills id 13 itself once
            // it decides to stop, while id 14 keeps running until the loop ends.
            SetTimer(13, 3000, CheckV3Running);
            SetTimer(14, 3000, CheckAccount);
            int msec = 1000;

            CLogger.LOG_INFO(ModuleName, " Task ++");

            do
            {
                // One-second pacing: tab liveness checks and timer dispatch happen at most once
                // per pass, so a 3000 ms timer fires on roughly every third pass.
                await Task.Delay(msec);

                //Check UI status
                await CheckTabsAlive();

                HandleTimer();

            } while (Application.Current != null && !_stopRunning);

            // force=true makes the execution-state call go through regardless of the wake-lock
            // count, so the screen-saver suppression is lifted even if session tabs were never
            // closed.
            ProcScreenSaverSetting(false, true);

            // Closes socket id 0, the same id HandleViewModelItemRemoved closes when the last tab
            // is gone.
            InternalSocket?.Close(0);

            CLogger.LOG_INFO(ModuleName, " Task --");

            Application.Current.Shutdown();
        }
        #endregion

        #region "Event handling"
        protected override void OnSyncCleanClipboard() {}
        protected override void OnUpdateVoiceCallStatus(bool status) {}

        /// <summary>
        /// Returns true for every recognized request type and false for a null node, a node without
        /// Request, or an unknown type. The return value says only that the request was routed.
        /// Handlers started directly are not awaited: each runs synchronously up to its first await
        /// and then continues on its own.
        /// </summary>
        protected override bool OnReceiveJson(JsonNode jNode, int socketId = 0)
        {
            bool bRc = false;
            if (jNode == null)
            {
                CLogger.LOG_INFO(ModuleName, "Unknown json");
                return bRc;
            }
            if (jNode["Request"] == null)
            {
                CLogger.LOG_INFO(ModuleName, "Request");
                return bRc;
            }

            // Request must be an integer and is cast straight to RequestType. ChangeTheme requests
            // skip this log line.
            RequestType ereq = (RequestType)jNode["Request"].GetValue<int>();
            if (ereq != RequestType.ChangeTheme)
                CLogger.LOG_INFO(ModuleName, "Recv req:{0}", ereq);

            switch (ereq)
            {
                case RequestType.UITemplate:
                    HandleUIRequest(jNode, socketId);
                    bRc = true;
                    break;
                case RequestType.PlayVideo:
                    HandlePlayVideo(jNode, socketId);
                    bRc = true;
                    break;
                case RequestType.UIDataSync:
                    // UIDataSync, SetWindowState and both menu requests are queued to the UI
                    // thread at Normal priority because their handlers touch window and menu
                    // objects directly. The other handlers marshal their own UI work where they
                    // need it.
                    AsyncHelper.RunInUIThread(async () => await HandleUISyncData(jNode), 0, DispatcherPriority.Normal);
                    bRc = true;
                    break;
                case RequestType.UIClose:
                    HandleUIClose(jNode);
                    bRc = true;
                    break;
                case RequestType.SetWindowState:
                    AsyncHelper.RunInUIThread(async () => await HandleSetWindowState(jNode, socketId), 0, DispatcherPriority.Normal);
                    bRc = true;
                    break;
                case RequestType.NotificationFromBase:
                    HandleNotification(jNode, socketId);
                    bRc = true;
                    break;
                case RequestType.CommnadAction:
                    HandleCommandAction(jNode);
                    bRc = true;
                    break;
                case RequestType.MenuItemsForTab:
                    HandleMenuItemsForTab(jNode);
                    bRc = true;
                    break;
                case RequestType.ChangeTheme:
                    HandleThemeChange(jNode);
                    bRc = true;
                    break;
                case RequestType.TabIconState:
                    HandleTabIconState(jNode);
                    bRc = true;
                    break;
                case RequestType.WindowDimension:
                    HandleWindowDimension(jNode, socketId);
                    bRc = true;
                    break;
                case RequestType.CleanClipboard:
                    HandleCleanClipboard(socketId);
                    bRc = true;
                    break;
                case RequestType.UpdateVoiceCallMenu:
                    HandleUpdateVoiceCallMenu(jNode, socketId);
                    bRc = true;
                    break;
                case RequestType.MenuItemsForHome:
                    AsyncHelper.RunInUIThread(async () => await HandleHomeMenuItems(jNode), 0, DispatcherPriority.Normal);
                    bRc = true;
                    break;
                case RequestType.ClientCount:
                    HandleClientCount(jNode, socketId);
                    bRc = true;
                    break;
                case RequestType.MenuItemsForAccount:
                    AsyncHelper.RunInUIThread(async () => await HandleAccountMenuItems(jNode), 0, DispatcherPriority.Normal);
                    bRc = true;
                    break;
                // Unknown request numbers fall through here and leave the result false.
                default:
                    break;
            }

            return bRc;
        }

        /// <summary>
        /// Handle BG request: sent from BGTask. 
        /// Execute UI command based on the given action, such as maximize mini win, playmsg, change icon etc.
        /// </summary>
        /// <param name="jNode"></param>
        /// <returns></returns>
        private async Task HandleCommandAction(JsonNode jNode)
        {
            // Expects UIKey and Action in the node. A key not in Tabs, or a tab without a view
            // model, ends the method without any reply.
            string strUIKey = jNode["UIKey"].GetValue<string>();
            ITabBase tabBase = null;
            if (Tabs.ContainsKey(strUIKey))
            {
                if (Tabs[strUIKey].ViewModel != null)
                    tabBase = Tabs[strUIKey].ViewModel;
            }

            if (tabBase != null)
            {
                string action = jNode["Action"].GetValue<string>();
                
                // On the UI thread, the tab first handles the action itself. The two recording
                // actions also switch the Recording icon on or off. InvalidateTabIcons then
                // redraws the icons of TabBase instances so the icon change becomes visible.
                await AsyncHelper.RunInUIThread(() => {
                    tabBase.BgCommandAction(action);
                    if (action == "RSStartRecording")
                    {
                        tabBase.SetIcon(TabIconId.Recording, true);
                    }
                    else if(action == "RSStopRecording")
                    {
                        tabBase.SetIcon(TabIconId.Recording, false);    
                    }

                    TabBase tb = tabBase as TabBase;
                    if (tb != null) tb.InvalidateTabIcons();

                }, 0, DispatcherPriority.Normal);
            }
        }

        /// <summary>
        /// Sync status from BG to UI cached
        /// </summary>
        /// <param name="jNode"></param>
        /// <returns></returns>
        private async Task<bool> HandleUISyncData(JsonNode jNode)
        {
            // Result is true whenever the UIKey maps to a view model, even if that model is
            // neither TabRemote nor TabContainer and nothing was applied.
            bool bRc = false;
            if (jNode["UIKey"] != null)
            {
                string strUIKey = jNode["UIKey"].GetValue<string>();
                if (Tabs.ContainsKey(strUIKey))
                {
                    ITabBase tabBase = null;
                    if (Tabs[strUIKey].ViewModel != null)
                        tabBase = Tabs[strUIKey].ViewModel;
                    if(tabBase != null)
                    {
                        TabRemote tabRemote = tabBase as TabRemote;
                        if (tabRemote != null)
                        {
                            // Every Params pair goes to the remote tab's SetPropValue unfiltered,
                            // so the property names are defined by the sender and that method.
                            var obj = jNode["Params"].AsObject();
                            foreach (var kvp in obj)
                            {
                                CLogger.LOG_INFO(ModuleName, "bg to ui sync {0}={1}", kvp.Key, kvp.Value);
                                tabRemote.SetPropValue(kvp.Key, kvp.Value);
                            }
                        }
                        else
                        {
                            TabContainer tabContainer = tabBase as TabContainer;
                            if(tabContainer != null)
                            {
                                //When client syncs tab status with UI, it may have its unique UIKey or an empty UIKey.
                                //When it has empty UIKey, the data shall be set to the tab of first attached window.
                                //When it has its own UIKey, it may be not attached to any window or attached to any one.
                                //In either case, the window that binds to data shall be found first.

                                var win = FindWindow(tabBase);
                                // Only the keys below are applied to a container; any other key in
                                // Params is skipped silently.
                                var obj = jNode["Params"].AsObject();
                                foreach (var param in obj)
                                {
                                    string key = param.Key;
                                    switch (key)
                                    {
                                        case "TabName":
                                            // A JSON null keeps the current name instead of
                                            // clearing it.
                                            string tabName = param.Value?.GetValue<string>() ?? tabBase.TabName;
                                            tabBase.TabName = tabName;
                                            //Title has to be updated when this tab is activated
                                            TabWin tw = win as TabWin;
                                            if (tw != null)
                                            {
                                                // The window title follows the tab name only when
                                                // this tab is the one currently selected in its
                                                // TabWin; otherwise the title changes later when the
                                                // tab is activated.
                                                ITabBase selTab = tw.StTabControl.SelectedItem as ITabBase;
                                                if(selTab != null && selTab.UIKey == tabBase.UIKey)
                                                {
                                                    win.Title = tabBase.TabName;
                                                }
                                            }
                                            break;
                                        case "TabTipsExtraInfo1_1":
                                            // The four tooltip fields and the automation id turn a
                                            // JSON null into an empty string.
                                            string extra1_1 = param.Value?.GetValue<string>() ?? "";
                                            tabBase.TabTipsExtraInfo1_1 = extra1_1;
                                            break;
                                        case "TabTipsExtraInfo1_2":
                                            string extra1_2 = param.Value?.GetValue<string>() ?? "";
                                            tabBase.TabTipsExtraInfo1_2 = extra1_2;
                                            break;
                                        case "TabTipsExtraInfo1_3":
                                            string extra1_3 = param.Value?.GetValue<string>() ?? "";
                                            tabBase.TabTipsExtraInfo1_3 = extra1_3;
                                            break;
                                        case "TabTipsExtraInfo2":
                                            string extra2 = param.Value?.GetValue<string>() ?? "";
                                            tabBase.TabTipsExtraInfo2 = extra2;
                                            break;
                                        case "TabAutomationId":
                                            string tabAutomationId = param.Value?.GetValue<string>() ?? "";
                                            tabBase.AutomationId = tabAutomationId;
                                            break;
                                        case nameof(solmetix.ViewModel.TabContainer.MinWinWidth):
                                            // A null value falls back to 800. The window's
                                            // MinWidth is reassigned from the tab even when the
                                            // value did not change, provided a window was found.
                                            int objWidth = param.Value?.GetValue<int>() ?? 800;
                                            if (tabContainer.MinWinWidth != objWidth)
                                            {
                                                tabContainer.MinWinWidth = objWidth;
                                            }
                                            if (win != null) win.MinWidth = tabContainer.MinWinWidth;
                                            break;
                                        case nameof(solmetix.ViewModel.TabContainer.MinWinHeight):
                                            // A null value falls back to 676. For example, with
                                            // MinWinHeight 676, a window whose ActualHeight is 700
                                            // keeps its MinHeight, while one at 600 gets MinHeight
                                            // 676.
                                            int objHeight = param.Value?.GetValue<int>() ?? 676;
                                            if (tabContainer.MinWinHeight != objHeight)
                                            {
                                                tabContainer.MinWinHeight = objHeight;
                                            }
                                            // The minimum height is raised only when the window is
                                            // currently shorter than the tab's minimum. The
                                            // minimum width is applied whenever a window is found.
                                            if (win != null && win.ActualHeight < tabContainer.MinWinHeight)
                                            {
                                                win.MinHeight = tabContainer.MinWinHeight;
                                            }
                                            break;
                                        case nameof(solmetix.ViewModel.TabContainer.IsPinned):
                                            bool pinned = param.Value?.GetValue<bool>() ?? false;
                                            // PinTab does nothing when the tab already has the
                                            // requested state or is in no window.
                                            PinTab(tabBase,pinned);
                                            break;
                                        case "IsHomeTab": //This is a Json bool value
                                            bool ish = param.Value?.GetValue<bool>() ?? false;
                                            // IsHome is what ContainsAllHomeTabs checks when it
                                            // collects home tabs of template 8.
                                            tabContainer.IsHome = ish;
                                            break;
                                        default:
                                            break;
                                    }
                                }
                            }
                        }

                        bRc = true;
                    }
                }
            }
            return bRc;
          

        }
        private async Task HandleUIClose(JsonNode jNode)
        {
            // Request without UIKey, or with a key that has no view model, is ignored and no reply
            // is sent.
            if (jNode["UIKey"] != null)
            {
                string strUIKey = jNode["UIKey"].GetValue<string>();
                if (Tabs.ContainsKey(strUIKey) && Tabs[strUIKey].ViewModel != null)
                {
                    // Session tabs take a wake lock when created, so closing one releases its
                    // wake lock.
                    if(IsSessionTab(Tabs[strUIKey].UITemplateId))
                    {
                        // enable=false and force=false decrement the wake-lock count. The
                        // execution state is released only when the count reaches zero, so other
                        // open session tabs keep the screen awake.
                        ProcScreenSaverSetting(false, false);
                    }
                    // CloseTabByModel starts RemoveModel without awaiting it, so the tab
                    // disappears from its window after this method returns.
                    CloseTabByModel(Tabs[strUIKey].ViewModel);
                }
            }
        }
        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            // Log packets are decoded as UTF-8 and written to the log as they are. Relay packets
            // are forwarded by HandleRelay. Any other tag is only logged with its size and socket.
            switch (tag)
            {
                case UIReqTag.Log:
                    CLogger.LOG_ASIS(Encoding.UTF8.GetString(data), false);
                    break;
                case UIReqTag.Relay:
                    HandleRelay(data, bytesReceived, socketId);
                    break;
                default:
                    CLogger.LOG_INFO(ModuleName, "UITask.OnReceiveRaw()=>receive:{0}, socket:{1}, Tag={2}", bytesReceived, socketId, tag.ToString());
                    break;
            }
        }
        protected override bool InitLogger()
        {
            // Only when the App reports V3 background mode does this create the socket logger
            // named "v4_" plus the process id. In every other case it returns true without
            // initializing anything here.
            if ((Application.Current as App)?.IsV3InBackgroundMode != true) return true;

            LOG_TYPE type = LOG_TYPE.SOCKET_LOGGER;
            bool ret = CLogger.Init(type, string.Format("v4_{0}", Process.GetCurrentProcess().Id), InternalSocket);
            if (!ret)
            {
                // A false result is returned to the caller, and the log text treats that as a
                // reason to exit.
                CLogger.LOG_ERR(ModuleName, "Exit due to fail to initialize logger. Type:{0}", (int)type);
            }
            return ret;
        }
        #endregion

        /// <summary>
        /// Returns a created tab based on the given information.
        /// Attach its property changed events and OnCommandExecute events to local handlers.
        /// </summary>
        /// <param name="info"></param>
        /// <param name="socketId"></param>
        /// <returns></returns>
        private TabInfo CreateUI(UICreationInfo info, int socketId = 0)
        {
            // Returns null only when the current Application is not an App; a factory that returns
            // no model raises an exception instead.
            App app = Application.Current as App;
            if (app == null)
            {
                CLogger.LOG_INFO(ModuleName, "Cannot get App properly");
                return null;
            }
            int nTemplateId = info.TemplateId;
            // A template id with the top bit set reaches the factory as Int32.MinValue, while
            // TabInfo keeps the id as given. For example, 0x80000005 asks the factory for
            // Int32.MinValue, yet IsSessionTab masks the bit, sees 5 and treats it as a session.
            if ((info.TemplateId & 0x80000000) != 0)
            {
                nTemplateId = Int32.MinValue;
            }

            ITabBase tabBase = app.ViewModelService.TabServicesFactory.CreateTabModel((UITemplate)nTemplateId);
            if (tabBase == null)
                throw new Exception("Fail to create template id:" + info.TemplateId.ToString());

            tabBase.TabName = info.Name;
            // Provisional number; when the tab joins an existing window it is renumbered below.
            tabBase.TabNumber = Tabs.Count + 1;
            tabBase.HWNDAttached = info.hWndAttached;

            TabBase tab = tabBase as TabBase;
            if (tab != null)
            {
                // Wires three callbacks: property changes go to
                // TabVM_PropertyChangedCommandExecute, commands to TabVM_CommandRelay and raw
                // payloads to TabVM_SocketRelay. Command availability is answered true for every
                // parameter.
                tab.PropChangedCommandExecute += new solmetix.ViewModel.TabBase.ExecuteCommandAction<string>(TabVM_PropertyChangedCommandExecute);
                tab.UICommandCanExecute = (p) => { return true; };
                tab.UICommandExecute = new solmetix.ViewModel.TabBase.ExecuteCommandAction<string>(TabVM_CommandRelay);
                tab.UICommandSocketExecute = new solmetix.ViewModel.TabBase.ExecuteSocketAction<byte[]>(TabVM_SocketRelay);
            }

            TabInfo ti = new TabInfo();
            ti.SocketId = socketId;
            ti.UITemplateId = info.TemplateId;
            // Key is the first 8 hex digits of a new GUID; it becomes the UIKey that every later
            // request and reply uses to find this tab.
            ti.Key = Guid.NewGuid().ToString("N").Substring(0, 8);
            tabBase.UIKey = ti.Key;

            ISubordinateTab subTab = tabBase as ISubordinateTab;
            if (subTab != null)
            {
                // Recording the parent key lets RemoveChildTabs close this tab when its parent is
                // finally removed.
                subTab.ParentTabKey = info.ParentUIKey;
            }
            ti.ViewModel = tabBase;
            Tabs.TryAdd(ti);

            // Session templates take a wake lock here; HandleUIClose releases it when the same tab
            // is closed.
            if (IsSessionTab(info.TemplateId))
            {
                ProcScreenSaverSetting(true);
            }

            // Keeps the "MergeAllTabsIntoThisWindow" menu state in step with the number of open
            // windows; the handler is added again on each call.
            WindowBase.OpenWindows.CountChanged += new EventHandler(OpenWindowsCountChanged);

            // A new window is made when the request asks for one or when no window is open yet;
            // otherwise the tab joins the topmost open window.
            if (info.ToNewWindow || WindowBase.OpenWindows.Count == 0)
            {
                
                Point pos = new Point(100, 100);
                TabWin win = CreateWindowWithOneTab(tabBase, pos, app.DraggingStyle != TabDraggingStyle.WithoutContent);
                // Rect.Empty means no placement was sent, so the window keeps its default position
                // of (100, 100).
                if (!info.RectNewWindow.IsEmpty)
                {
                    //Dimension in the list to create TabWin are device independent units (96 ppi scale factor).
                    // When the window is positioned beyond the primary monitor, however, with screen scaling (125% or 150%),
                    // the window size will be stretched as is. Specifying window position needs to multiple dpi scale.
                    double scale = win.DpiScale;
                    // Position inside the primary monitor is used as given. Outside it, Left and
                    // Top are divided by the window's DPI scale: Left 2400 at scale 1.5 becomes
                    // 1600. Width and Height are applied unscaled in both cases.
                    if (Utilities.Screens.IsInPrimaryMonitor(new System.Drawing.Rectangle((int)info.RectNewWindow.Left, (int)info.RectNewWindow.Top, (int)info.RectNewWindow.Width, (int)info.RectNewWindow.Height)))
                    {
                        win.Left = info.RectNewWindow.Left;
                        win.Top = info.RectNewWindow.Top;
                    }
                    else
                    {
                        win.Left = info.RectNewWindow.Left/scale;
                        win.Top = info.RectNewWindow.Top/scale;
                    }
                    win.Width = info.RectNewWindow.Width;
                    win.Height = info.RectNewWindow.Height;
                }
                win.Show();
            }
            else
            {
                //Add to an active window
                WindowBase targetWnd = null;
                // With one window it is used directly. With several, the first entry of the
                // top-to-bottom z-order list, the frontmost window, is chosen.
                if (WindowBase.OpenWindows.Count == 1)
                {
                    targetWnd = WindowBase.OpenWindows[0] as WindowBase;
                }
                else
                {
                    var wins = Win32.SortWindowsTopToBottom(WindowBase.OpenWindows);
                    targetWnd = wins.First() as WindowBase;
                }

                if (targetWnd != null)
                {
                    var selData = targetWnd.DataContext as ViewModelMain;
                    if (selData != null)
                    {
                        ITabBase selTab = selData.SelectedTab;
                        // When asked to go next to the selection, the tab takes the number after
                        // the selected tab among unpinned tabs; otherwise it goes at the end,
                        // count plus one.
                        if (info.NextToSelectedTab && selTab != null)
                        {
                            tabBase.TabNumber = selData.NextUnpinnedTabNumber(selTab);
                        }
                        else
                        {
                            tabBase.TabNumber = selData.ItemCollection.Count + 1;
                        }
                        selData.AddItem(tabBase);

                        //Set menu enabled status, which is not changed when dragging
                        foreach (ITabBase tb in selData.ItemCollection)
                        {
                            TabContainer tc = tb as TabContainer;

                            //Set one-tab state. No one-tab, singe-tab, multi-tab is the result of whether tab being dragged out.
                            if (tc != null)
                            {
                                // A count of 2 means the window just went from one tab to two, so
                                // splitting becomes possible for its tabs. Merging is enabled only
                                // when more than one window is open.
                                if (selData.ItemCollection.Count == 2)
                                {
                                    tc.SetMenuEnabled("SplitTabFromThisWindow", true);
                                }
                                tc.SetMenuEnabled("MergeAllTabsIntoThisWindow", WindowBase.OpenWindows.Count > 1);
                            }
                        }
                    }
                }
            }

            return ti;
        }
        /// <summary>
        /// Create a window and put the given tab on the window
        /// </summary>
        /// <param name="tabBase"></param>
        /// <param name="screenPosition"></param>
        /// <param name="isDraggingWithoutContent">default to ignore dragging an empty image</param>
        /// <returns></returns>
        private TabWin CreateWindowWithOneTab(ITabBase tabBase, Point screenPosition, bool isDraggingWithoutContent = false)
        {
            // Home and Account menus are enabled only in V3 background mode, and both are filled
            // from the shared menu collections so a new window shows the current items.
            TabWin win = TabWin.CreateWindowWithOneTab(tabBase, this, screenPosition, isDraggingWithoutContent);
            ViewModelMain vmm = win.DataContext as ViewModelMain;
            if(vmm != null)
            {
                vmm.HomeMenuEnabled = _sessionDataModel.Preference.IsV3InBackgroundMode;
                SetMenu(vmm, TabWinMenuType.Home);

                vmm.AccountMenuEnabled = _sessionDataModel.Preference.IsV3InBackgroundMode;
                SetMenu(vmm, TabWinMenuType.Account);
            }

            return win;
        }

        /// <summary>
        /// Clone a menu to the given viewmodel.
        /// </summary>
        /// <param name="vmm"></param>
        /// <param name="type"></param>
        public void SetMenu(ViewModelMain vmm, TabWinMenuType type)
        {
            // A null view model is ignored. Any type other than Account gets the Home menu.
            if (vmm == null) return;

            if(type == TabWinMenuType.Account)
            {
                vmm.CloneAccountMenu(MenuAccount);
                return;
            }
            vmm.CloneHomeMenu(MenuHome);

        }
        /// <summary>
        /// When home/account menu items are changed, all windows needs them.
        /// </summary>
        /// <param name="type"></param>
        private void CloneMenuToAllWindows(TabWinMenuType type)
        {
            // Used after MenuHome or MenuAccount is rebuilt; windows whose DataContext is not a
            // ViewModelMain are skipped.
            foreach (WindowBase win in WindowBase.OpenWindows)
            {
                ViewModelMain vmm = win.DataContext as ViewModelMain;
                if (vmm != null)
                {
                    SetMenu(vmm, type);
                }
            }
        }
        private void SetAccountMenuStatus(string account, bool isChecked)
        {
            // Same pattern as the two methods below: each open window's ViewModelMain gets the
            // update, and other windows are skipped.
            foreach (WindowBase win in WindowBase.OpenWindows)
            {
                ViewModelMain vmm = win.DataContext as ViewModelMain;
                if (vmm != null)
                {
                    vmm.UpdateAccountMenu(account, isChecked);
                }
            }
        }
        private void SetInboxMenuStatus(bool unread)
        {
            foreach(WindowBase win in WindowBase.OpenWindows)
            {
                ViewModelMain vmm = win.DataContext as ViewModelMain;
                if (vmm != null)
                {
                    vmm.UpdateInboxMenu(unread);
                }
            } 
        }
        private void SetInboxMenuVisibility(bool visible)
        {
            foreach (WindowBase win in WindowBase.OpenWindows)
            {
                ViewModelMain vmm = win.DataContext as ViewModelMain;
                if (vmm != null)
                {
                    vmm.UpdateInboxVisibility(visible);
                }
            }
        }
        void OpenWindowsCountChanged(object sender, EventArgs e)
        {
            // Update MergeAllTabsIntoThisWindow state for each TabContainer
            Tabs.IterateTabAndDo<TabContainer>((tc) => {tc.SetMenuEnabled("MergeAllTabsIntoThisWindow", WindowBase.OpenWindows.Count > 1); });
        }

        #region "UI thread Task"

        private async Task CheckTabsAlive()
        {
            // Tabs are collected during the scan and taken out of the registry afterwards, so Tabs
            // is not changed by this method while the scan is under way.
            List<TabInfo> tabsToRemove = new List<TabInfo>();
            foreach (ITabBase tabVm in Tabs.GetTabCollection<ITabBase>(null))
            {
                // A tab is treated as closed as soon as its attached window handle is no longer a
                // window; RemoveModel then detaches it from whatever TabWin holds it.
                if (!Win32.IsWindow(tabVm.HWNDAttached))
                {
                    CLogger.LOG_INFO(ModuleName, "Window({1:X8}) of '{0}' has closed", tabVm.TabName, tabVm.HWNDAttached);

                    if (await RemoveModel(tabVm))
                    {
                        CLogger.LOG_INFO(ModuleName, "'{0}' is found and removed", tabVm.UIKey);
                    }

                    //Remove
                    TabInfo ti;
                    if (Tabs.TryGetValue(tabVm.UIKey, out ti))
                    {
                        tabsToRemove.Add(ti);
                    }
                }
            }
            foreach(var ti in tabsToRemove) 
            { 
                Tabs.TryRemove(ti.ViewModel.UIKey, out TabInfo _);
            }

            // Shutdown needs a group of more than one socket with every socket null or
            // disconnected. For example, 3 entries with 3 disconnected stop the task, while a
            // group of 1 never does.
            if (InternalSocket.SocketGroup.Count > 0)
            {
                int nClosedSocketCount = 0;
                foreach (var v in InternalSocket.SocketGroup)
                {
                    if (v.Value.socket == null || !v.Value.socket.Connected)
                        nClosedSocketCount++;
                }

                if (InternalSocket.SocketGroup.Count > 1 && nClosedSocketCount >= InternalSocket.SocketGroup.Count)
                {
                    // The logger is stopped before the flag is set; Run sees the flag after this
                    // pass and shuts the application down.
                    CLogger.Stop();
                    _stopRunning = true;
                }
            }
        }

        /// <summary>
        /// Remove tab view model found in the list
        /// </summary>
        /// <param name="tabVM"></param>
        private async Task<bool> RemoveModel(ITabBase tabVM)
        {
            // Result is true only when a window actually held the tab and removed it. The search
            // stops at the first such window.
            bool bResult = false;
            await AsyncHelper.RunInUIThread(() =>
            {
                foreach (WindowBase win in WindowBase.OpenWindows)
                {
                    ViewModelMain vmm = win.DataContext as ViewModelMain;
                    if (vmm != null && vmm.ItemCollection.Contains(tabVM))
                    {
                        bResult = vmm.ItemCollection.Remove(tabVM);
                        // One tab left means the window can no longer be split, so that menu entry
                        // is turned off on the remaining container.
                        if (vmm.ItemCollection.Count == 1)
                        {
                            TabContainer tm = vmm.ItemCollection[0] as TabContainer;
                            if(tm != null)
                            {
                                tm.SetMenuEnabled("SplitTabFromThisWindow", false);
                            }
                        }

                        //If window is in full screen, cancel it
                        if(win.IsFullScreen && vmm.ItemCollection.Count > 0)
                        {
                            TabContainer ti = vmm.SelectedTab as TabContainer;
                            if(ti != null)
                            {
                                ti.BgCommandAction("RSCancelFullScreen");
                            }
                            else
                            {
                                foreach(ITabBase tb in vmm.ItemCollection)
                                {
                                    ti = tb as TabContainer;
                                    if(ti != null)
                                    {
                                        ti.BgCommandAction("RSCancelFullScreen");
                                        break;
                                    }
                                }
                            }
                        }

                        // Minimum size is recomputed from the remaining tabs so a large minimum
                        // left by the removed tab no longer restricts the window.
                        SetWindowMinimumSizeAccordingToTabSetting(win);
                        
                        // Remove this tab from all tabs
                        HandleViewModelItemRemoved(tabVM);
                        break;
                    }
                }
            }, 0, DispatcherPriority.Normal);

            return bResult;
        }

        private void SetWindowMinimumSizeAccordingToTabSetting(WindowBase win)
        {
            // Adjust window's minimum size according to the min width setting of each tab
            var w = 0; var h = 0;
            // Result is the largest MinWinWidth and the largest MinWinHeight among the window's
            // tabs. For example, tabs of 800x676 and 1024x600 give 1024x676, and a window with no
            // tabs or no ViewModelMain gets 0x0.
            ViewModelMain vmm = win.DataContext as ViewModelMain;
            if (vmm != null)
            {
                // Find the maximum minimum w/h among the remaining tabs
                foreach (ITabBase tb in vmm.ItemCollection)
                {
                    if (tb.MinWinWidth > w) w = tb.MinWinWidth;
                    if (tb.MinWinHeight > h) h = tb.MinWinHeight;
                }
            }
            // The minimum is changed only when it differs by 0.1 or more from the computed maximum.
            // Other values are left as they are.
            if (Math.Abs(win.MinWidth - w) >= 0.1)
            {
                win.MinWidth = w;
            }
            if (Math.Abs(win.MinHeight - h) >= 0.1)
            {
                win.MinHeight = h;
            }
        }
        #endregion

        #region "Handle BG response/notification"
        /// <summary>
        /// Send a message to minimize the port USF_VIDEO window if UI-P window state is minimized
        /// </summary>
        /// <param name="tabBase">VM of a control/message tab</param>
        /// <returns></returns>
        public async Task InformBgToMinimize(ITabBase tabBase)
        {
            // Response 13 goes to the socket that created the tab. A tab not in Tabs gets nothing,
            // and the method completes synchronously since it never awaits.
            CLogger.LOG_INFO(ModuleName, "InformBgToMinimize()=>" + tabBase.TabName + ",UI key=" + tabBase.UIKey);
            if (Tabs.ContainsKey(tabBase.UIKey))
            {
                TabInfo ti = Tabs[tabBase.UIKey];
                if (ti != null)
                {
                    var jobj = new JsonObject
                    {
                        ["Response"] = 13,
                        ["UIKey"] = tabBase.UIKey,
                        ["Result"] = 0
                    };
                    var json = jobj.ToJsonString();

                    CLogger.LOG_INFO(ModuleName, $"InformBgToMinimize()=>SocketId={ti.SocketId}");
                    InternalSocket?.Send(json, ti.SocketId);
                }
            }
        }

        /// <summary>
        /// Send a message to normalize the port USF_VIDEO window
        /// </summary>
        /// <param name="tabBase">VM of a control/message tab</param>
        /// <returns></returns>
        public async Task InformBgToNormal(ITabBase tabBase)
        {
            // Response 14 is the counterpart of InformBgToMinimize and uses the same lookup and
            // socket routing.
            CLogger.LOG_INFO(ModuleName, "InformBgToUINormal()=>" + tabBase.TabName + ",UI key=" + tabBase.UIKey);
            if (Tabs.ContainsKey(tabBase.UIKey))
            {
                TabInfo ti = Tabs[tabBase.UIKey];
                if (ti != null)
                {
                    var jobj = new JsonObject
                    {
                        ["Response"] = 14,
                        ["UIKey"] = tabBase.UIKey,
                        ["Result"] = 0
                    };
                    var json = jobj.ToJsonString();

                    CLogger.LOG_INFO(ModuleName, $"InformBgToUINormal()=>SocketId={ti.SocketId}");
                    InternalSocket?.Send(json, ti.SocketId);
                }
            }
        }
        /// <summary>
        /// Send a close message to given tab to inform BG to release resources.
        /// </summary>
        /// <param name="tabBase"></param>
        /// <param name="type">Window or tab to close</param>
        /// <param name="forceToClose">If needs to be closed immediately without popping up confirm dialog</param>
        /// <returns></returns>
        public async Task InformBgToClose(ITabBase tabBase, UIClosingType type = UIClosingType.ByTab, bool forceToClose = false)
        {
            // Response 3 asks the owning process to close. ClosePermission is 1 only when forced,
            // which per the parameter comment skips the confirm dialog. ClosingType says whether a
            // tab or a window is closing.
            CLogger.LOG_INFO(ModuleName, "InformBgToClose()=>{0},UI key={1}", tabBase.TabName, tabBase.UIKey);
            if (Tabs.ContainsKey(tabBase.UIKey))
            {
                TabInfo ti = Tabs[tabBase.UIKey];
                if (ti != null)
                {
                    var jobj = new JsonObject
                    {
                        ["Response"] = 3,
                        ["UIKey"] = tabBase.UIKey,
                        ["ClosePermission"] = forceToClose ? 1 : 0,
                        ["ClosingType"] = (int)type,
                        ["Result"] = 0
                    };
                    var json = jobj.ToJsonString();

                    CLogger.LOG_INFO(ModuleName, "InformBgToClose()=>SocketId={0}", ti.SocketId);
                    InternalSocket?.Send(json, ti.SocketId);
                }
            }
        }

        /// <summary>
        /// Handler for inform the background module when the view model is removed
        /// </summary>
        /// <param name="tabBase">View model that is removed</param>
        public void HandleViewModelItemRemoved(ITabBase tabBase)
        {
            // Works in two phases. If TerminateMeAfterClose is false it is only set to true and
            // nothing else happens; MoveTabToWin uses this so a moved tab survives its removal
            // from the old window. If it is true, the tab is removed from Tabs, its owner is told
            // to release it, children are closed, and sockets are closed when they no longer serve
            // tabs.
            CLogger.LOG_INFO(ModuleName, "handle tab removed=>{0},TerminateMeAfterClose={1}", tabBase.TabName, tabBase.TerminateMeAfterClose);
            if (tabBase.TerminateMeAfterClose)
            {
                // Removal happens first, so the lookup by socket id below only finds other tabs
                // that still use the same client.
                Tabs.TryRemove(tabBase.UIKey, out TabInfo ti);
                if(ti != null)
                {
                    //The response to 'close' request to inform backend tasks to dispose tab resources
                    var jobj = new JsonObject
                    {
                        ["Response"] = 3,
                        ["UIKey"] = tabBase.UIKey,
                        ["ClosePermission"] = 1,
                        ["Result"] = 0
                    };
                    var json = jobj.ToJsonString();

                    CLogger.LOG_INFO(ModuleName, "HandleViewModelItemRemoved()=>SocketId={0}", ti.SocketId);
                    InternalSocket?.Send(json, ti.SocketId);

                    List<TabInfo> nRSTabs = new List<TabInfo>();
                    // Finding any remaining tab on the socket is enough to keep that socket open.
                    if (Tabs.FindBySocketId(ti.SocketId, out TabInfo tiv)) 
                        nRSTabs.Add(tiv);

                    // This task is async because it sleeps for a while
                    AsyncHelper.RunInUIThread(async () =>
                    {
                        RemoveChildTabs(ti.Key);

                        TabContainer tabContainer = tabBase as TabContainer;
                        if (tabContainer != null && tabContainer.HWNDAttached != IntPtr.Zero)
                        {
                            //Fake the win SR window to set parent back to root
                            tabContainer.IsWndAttached = false;
                            await Task.Delay(1000);
                            //Finalize the win SR window
                            if (Win32.IsWindow(tabContainer.HWNDTabWin))
                            {

                                Win32.PostMessage(tabContainer.HWNDAttached, (uint)Win32.WM.USER, 0, 0);
                            }
                        }
                    }, 0, DispatcherPriority.Normal);

                    //if client socket has no tab, release it, which terminates running task
                    if (nRSTabs.Count() <= 0)
                    {
                        InternalSocket?.Close(ti.SocketId);
                        if(_sessionDataModel.Preference.IsV3InBackgroundMode)
                        {
                            NotifyClientSocketRemoved(ti.SocketId);
                        }
                    }

                    //When all tabs are closed, close socket connection for task restarting
                    if (Tabs.Count == 0)
                    {
                        //in-process server connection could be safely closed as v3/v4 have to restart
                        InternalSocket?.Close(0);
                    }
                }
            }
            else
            {
                tabBase.TerminateMeAfterClose = true;
            }
        }

        #endregion

        #region "Handle events from UI processing. i.e. event handling"

        /// <summary>
        /// Send a response to BG processing when certain way of UI changed value.
        /// One of ViewModel's properties are changed by UI event handling, for example, CanPlayVideo is changed for PlayVideo button by streams.
        /// When this occurs in UI, send a Json to BGTask to update the value in BG. 
        ///     On the other hand, vice versa: if BGTask selects dropdown menu item, the ViewModel in UI applies to use a different-colored icon.
        /// </summary>
        /// <param name="tabBase"></param>
        /// <param name="propName"></param>
        public void TabVM_PropertyChangedCommandExecute(ITabBase tabBase, string propName)
        {
            // propName must look like "name=value". For example, "CanPlayVideo=1" is sent as
            // {"Response":2,"Result":0,"UIKey":key,"CanPlayVideo":"1"} to the tab's socket, with
            // the value always as a JSON string.
            if (tabBase == null)
            {
                CLogger.LOG_INFO(ModuleName, "VM changed, but sender is empty");
                return;
            }

            if (String.IsNullOrEmpty(propName))
            {
                CLogger.LOG_INFO(ModuleName, string.Format("VM={0}, prop is null", tabBase));
                return;
            }

            // Only the text between the first and second '=' is used as the value, so "a=b=c"
            // sends a:"b". Text with no '=' is dropped after an empty log line.
            string[] tokens = propName.Split('=');
            if (tokens.Length < 2)
            {
                CLogger.LOG_INFO(ModuleName, "");
                return;
            }

            //Format a command that transfers a name and a value to BG task
            JsonNode jsonNode = new JsonObject
            {
                ["Response"] = 2,
                ["Result"] = 0,
                ["UIKey"] = tabBase.UIKey,
                [tokens[0]] = tokens[1]
            };

            var json = jsonNode.ToJsonString();

            SocketSend(tabBase.UIKey,json);
        }

        /// <summary>
        /// Event handler for UI events.
        /// </summary>
        /// <param name="tabBase"></param>
        /// <param name="param"></param>
        public void TabVM_CommandRelay(ITabBase tabBase, string param)
        {
            // Only the default branch can consume the command. The four named actions run their
            // local effect and are still forwarded below as Response 2 with CommandAction.
            if (tabBase == null || param == null)
                return;
            CLogger.LOG_INFO(ModuleName, "action={0},tab type:{1},uikey:{2}", param, tabBase?.GetType().Name, tabBase?.UIKey);
            // Implement some actions first
            bool bConsumed = false;
            switch (param)
            {
                case "closetab":
                    // InformBgToClose is not awaited; it sends Response 3 without the force flag,
                    // so the owning process decides whether to close.
                    InformBgToClose(tabBase);
                    break;
                case "SplitTabFromThisWindow":
                    // Split runs on the UI thread and moves the tab into a new window of the same
                    // size through MoveTabToWin.
                    AsyncHelper.RunInUIThread(async () => { await MoveTabToWin(tabBase); }, 0, DispatcherPriority.Normal);
                    break;
                case "MergeAllTabsIntoThisWindow":
                    WindowBase tabWin = FindWindow(tabBase) as WindowBase;
                    if (tabWin == null)
                        break;
                    // The window that holds this tab receives the tabs of every other window.
                    MergeAllTabsToWin(tabWin);
                    break;
                case "ResumeVideo":
                    SendVideoPause(tabBase, false);
                    break;
                default:
                    // Actions registered in BgActions are sent as Response 5 to the tab that
                    // registered them and stop here. Unregistered actions are logged as unknown
                    // and then still forwarded as Response 2.
                    bConsumed = HandleBgActions(param);
                    break;
            }

            if(bConsumed) return;

            //Format a command that transfers a name and a value to BG task
            var jsonNode = new JsonObject
            {
                ["Response"] = 2,
                ["Result"] = 0,
                ["UIKey"] = tabBase.UIKey,
                ["CommandAction"] = param
            };

            IntPtr hwndVideo = IntPtr.Zero;
            // Only "videostart" carries a window handle: the video handle of a TabRemote or
            // TabRecording. Every other command sends VideoWnd 0.
            if (param == "videostart")
            {
                TabRemote tb = tabBase as TabRemote;
                if (tb != null)
                {
                    hwndVideo = tb.VideoHWnd;
                }
                else
                {
                    TabRecording tr = tabBase as TabRecording;
                    if (tr != null)
                    {
                        hwndVideo = tr.HWndVideo;
                    }
                }
            }
            jsonNode["VideoWnd"] = (int)hwndVideo;
            var json = jsonNode.ToJsonString();

            SocketSend(tabBase.UIKey, json);
        }
        private void PinTab(ITabBase tabBase, bool pin)
        {
            // Ignores a null tab and a tab already in the requested state. IsPinned is set before
            // PinTabCommand runs, and only when a window holding the tab is found.
            if (tabBase == null) return;
            if (tabBase.IsPinned == pin) return;
            var tabWin = FindWindow(tabBase);
            if (tabWin != null)
            {
                ViewModelMain vmm = tabWin.DataContext as ViewModelMain;
                if (vmm != null)
                {
                    tabBase.IsPinned = pin;
                    vmm.PinTabCommand.Execute(tabBase);
                }
            }
        }

        public void TabVM_SocketRelay(ITabBase tabBase, UIReqTag tag, byte[] param)
        {
            // A null payload is sent as an empty one. A tab that is not registered sends nothing.
            if (param == null)
                param = new byte[0];

            if (Tabs.TryGetValue(tabBase.UIKey, out TabInfo ti) && ti != null)
            {
                InternalSocket?.Send(param, param.Length, tag, ti.SocketId);
            }
        }
        public void SendVideoPause(ITabBase tabBase, bool pause)
        {
            // Response 7 with PauseVideo 1 pauses and 0 resumes; the ResumeVideo command uses 0.
            if (tabBase == null) return;

            var jsonNode = new JsonObject
            {
                ["Response"] = 7,
                ["UIKey"] = tabBase.UIKey,
                ["PauseVideo"] = pause ? 1 : 0,
                ["Result"] = 0
            };
            var json = jsonNode.ToJsonString();

            SocketSend(tabBase.UIKey, json);
        }
        private void SocketSend(string UIKey, string jsonStr)
        {
            // A registered tab's own socket is used. An unknown key falls back to the hub socket
            // id.
            if (Tabs.TryGetValue(UIKey, out TabInfo v) && v != null)
            {
                InternalSocket?.Send(jsonStr, v.SocketId);
            }
            else
            {
                InternalSocket?.Send(jsonStr, InternalSocket?.HubSocketId ?? 1);
            }
        }

        /// <summary>
        /// Handle request from BG to:
        ///     1. Create a new tab with external HWND support
        ///     2. Load an existing tab with external HWND support if its ViewModel is not found in UI tab cache list.
        ///     Tab name and UI template ID may be provided with ensuring the uniqueness of tab name (Tabs.Count())
        /// </summary>
        /// <param name="jNode"></param>
        /// <param name="socketId"></param>
        /// <returns></returns>
        private async Task HandleUIRequest(JsonNode jNode, int socketId = 0)
        {
            // Result codes in the reply: 0 created, 1 UniqueId or UITemplateId missing, 2 CreateUI
            // returned null. The reply echoes the request number as Response.
            int nReq = -1;
            int nResult = 0;
            int nUITemplateId = -1;
            string sUIKey = "";
            IntPtr hWnd = IntPtr.Zero;
            int attachedHWnd = 0;
            string sParentUIKey = "";
            string DisplayName = "Connecting";
            bool createNewWindow = false;
            bool nextToSelectedTab = false;

            if (jNode["Request"] != null)
            {
                nReq = jNode["Request"].GetValue<int>();
            }

            if (jNode["UniqueId"] == null)
            {
                CLogger.LOG_INFO(ModuleName, "Unique ID not found");
                nResult = 1;
            }
            else
            {
                if (jNode["UITemplateId"] == null)
                {
                    CLogger.LOG_INFO(ModuleName, "UI template not found");
                    nResult = 1;
                }
                else
                {
                    nUITemplateId = jNode["UITemplateId"].GetValue<int>();
                    if (jNode["AttachedHWND"] != null)
                    {
                        attachedHWnd = jNode["AttachedHWND"].GetValue<int>();
                    }
                    if (jNode["ParentTabUIKey"] != null)
                    {
                        sParentUIKey = jNode["ParentTabUIKey"].GetValue<string>();
                    }
                    if (jNode["UITemplateTabName"] != null)
                    {
                        DisplayName = jNode["UITemplateTabName"].GetValue<string>();
                    }
                    if (jNode["CreateNewWindow"] != null)
                    {
                        createNewWindow = jNode["CreateNewWindow"].GetValue<int>() > 0;
                    }
                    if (jNode["NextToSelectedTab"] != null)
                    {
                        nextToSelectedTab = jNode["NextToSelectedTab"].GetValue<int>() > 0;
                    }
                    // Dimension entries 0 to 3 are X, Y, Width and Height; entry 4 is read and
                    // discarded, and any later ones are ignored. Without Dimension the rect
                    // becomes Rect.Empty, which CreateUI treats as no placement; a zero Rect from
                    // a short array is not empty.
                    Rect rect = new();
                    if (jNode["Dimension"] != null)
                    {
                        JsonArray jArray = jNode["Dimension"].AsArray();
                        int n = 0;
                        foreach (var item in jArray)
                        {
                            switch (n)
                            {
                                case 0: rect.X = item.GetValue<int>(); break;
                                case 1: rect.Y = item.GetValue<int>(); break;
                                case 2: rect.Width = item.GetValue<int>(); break;
                                case 3: rect.Height = item.GetValue<int>(); break;
                                case 4: item.GetValue<int>(); break; // UI_POS_FLAGS;
                            }
                            ++n;
                        }
                    }
                    else
                    {
                        rect = Rect.Empty;
                    }

                    TabInfo tabInfo = null;
                    // Creation runs on the UI thread at Send priority, above the Normal priority
                    // of most other UI work queued here, and the reply waits for it.
                    await AsyncHelper.RunInUIThread(() =>
                    {
                        UICreationInfo info = new UICreationInfo
                        {
                            Name = DisplayName,
                            TemplateId = nUITemplateId,
                            hWndAttached = (IntPtr)attachedHWnd,
                            ParentUIKey = sParentUIKey,
                            ToNewWindow = createNewWindow,
                            NextToSelectedTab = nextToSelectedTab,
                            RectNewWindow = rect
                        };

                        tabInfo = CreateUI(info, socketId);
                    }, 0, DispatcherPriority.Send);

                    if (tabInfo == null)
                    {
                        nResult = 2;
                    }
                    else
                    {
                        // The generated key is returned to the requester and becomes the UIKey of
                        // its later requests.
                        sUIKey = tabInfo.Key;
                    }
                }
            }

            JsonNode jsonNode = new JsonObject
            {
                ["Response"] = nReq,
                ["UIKey"] = sUIKey,
                ["UITemplateId"] = nUITemplateId,
                ["AttachedHWND"] = attachedHWnd,
                ["Result"] = nResult
            };

            var resp = jsonNode.ToJsonString();
            InternalSocket?.Send(resp, socketId);

            // The window selected the new tab and sent its handle before the tab's process knew
            // the key, which drops such events: send them again now that it knows it.
            if (nResult != 0)
                return;
            // Runs only on success. Every window holding the new key resends TabHwndChanged, and
            // Selected is sent as well when it is the window's selected tab.
            await AsyncHelper.RunInUIThread(() =>
            {
                foreach (WindowBase win in WindowBase.OpenWindows)
                {
                    ViewModelMain vmm = win.DataContext as ViewModelMain;
                    ITabBase tab = vmm?.ItemCollection.FirstOrDefault(t => t.UIKey == sUIKey);
                    if (tab != null)
                    {
                        vmm.SendTabWinEvent(tab, WinState.TabHwndChanged);
                        if (vmm.SelectedTab == tab)
                            vmm.SendTabWinEvent(tab, WinState.Selected);
                    }
                }
            });
        }

        private async Task HandlePlayVideo(JsonNode jNode, int socketId = 0)
        {
            int nReq = -1;
            int nResult = 0;
            string sUIKey = "";
            IntPtr hWnd = IntPtr.Zero;

            if (jNode["Request"] != null)
            {
                nReq = jNode["Request"].GetValue<int>();
            }

            // A request without UIKey replies with Result 1 and VideoWnd 0.
            if (jNode["UIKey"] == null)
            {
                CLogger.LOG_INFO(ModuleName, "UIKey not found");
                nResult = 1;
            }
            else
            {
                sUIKey = jNode["UIKey"].GetValue<string>();
                var str = string.Format("client {0} asks for playing video {1}", socketId, sUIKey);
                CLogger.LOG_INFO(ModuleName, str);

                //Check hWnd of video tab, in the first window
                WindowBase firstWin = WindowBase.OpenWindows.FirstOrDefault() as WindowBase;
                if (firstWin != null)
                {
                    await AsyncHelper.RunInUIThread(() =>
                    {
                        var vmm = firstWin.DataContext as ViewModelMain;
                        if (vmm != null)
                        {
                            var ti = vmm.ItemCollection.FirstOrDefault() as TabRecording;
                            if (ti != null)
                            {
                                hWnd = ti.HWndVideo;
                            }
                        }
                    }, 0, DispatcherPriority.Normal);
                }
            }

            JsonNode jsonNode = new JsonObject
            {
                ["Response"] = nReq,
                ["Result"] = nResult,
                ["UIKey"] = sUIKey,
                ["VideoWnd"] = (int)hWnd
            };

            var resp = jsonNode.ToJsonString();
            InternalSocket?.Send(resp, socketId);
        }
        private async Task HandleSetWindowState(JsonNode jNode, int socketId = 0)
        {
            int nRequestor = -1;
            // Result stays 4 when the key is known but no TabWin holds the tab or the state number
            // is not handled. It is 3 when no key could be resolved and 0 on success.
            int nResult = 4;
            string sUIKey = string.Empty;
            IntPtr hwnd = IntPtr.Zero;
            int sid = -1;

            if (jNode["Request"] != null)
            {
                nRequestor = jNode["Request"].GetValue<int>();
            }

            if (jNode["UIKey"] != null)
            {
                sUIKey = jNode["UIKey"].GetValue<string>();
            }
            else if(jNode["SocketId"] != null)
            {
                sid = jNode["SocketId"].GetValue<int>();
                if(Tabs.FindBySocketId(sid, out TabInfo ti))
                {
                    sUIKey = ti.ViewModel.UIKey;
                }
            }

            if (string.IsNullOrEmpty(sUIKey))
            {
                CLogger.LOG_INFO(ModuleName, "UIKey or session {0} not found", sid);
                nResult = 3;
            }
            else
            {
                int nState = 0;
                if (jNode["WindowState"] != null)
                {
                    nState = jNode["WindowState"].GetValue<int>();
                }

                CLogger.LOG_INFO(ModuleName, "client {0} asked for {1} (UI:{2})", socketId, nState, sUIKey);

                foreach (WindowBase win in WindowBase.OpenWindows)
                {
                    var context = win.DataContext as ViewModelMain;
                    if (context != null)
                    {
                        for (int i = 0; i < context.ItemCollection.Count; i++)
                        {
                            if (context.ItemCollection[i].UIKey == sUIKey && win is TabWin)
                            {
                                // The tab is selected before the state change, so the window shows
                                // this tab when it comes up.
                                context.SelectedTab = context.ItemCollection[i];

                                //nState values: 0 normal, 1 min, 2 max, 10 hide. refer to CPort
                                switch (nState)
                                {
                                    case 0:
                                        // State 0 leaves a maximized window maximized. Topmost is
                                        // switched on and straight off to bring the window
                                        // forward. A queued call later makes DraggingWindow
                                        // topmost and clears it.
                                        if (win.WindowState != WindowState.Maximized)
                                            win.WindowState = WindowState.Normal;
                                        win.Topmost = true;
                                        win.Dispatcher.BeginInvoke(new Action(() => {
                                            if(DraggingWindow != null)
                                            {
                                                DraggingWindow.Topmost = true;
                                                DraggingWindow = null;
                                            }
                                        }));
                                        nResult = 0;
                                        win.Topmost = false;
                                        break;
                                    case 1:
                                        win.WindowState = WindowState.Minimized;
                                        nResult = 0;
                                        break;
                                    case 2:
                                        //normalize original maximum window, the V3 default/max window size
                                        win.WindowState = WindowState.Normal;
                                        win.ShowInTaskbar = true;
                                        nResult = 0;
                                        break;
                                    case 10:
                                        win.WindowState = WindowState.Minimized;
                                        win.ShowInTaskbar = false;
                                        nResult = 0;
                                        break;
                                    default:
                                        break;
                                }

                                // Leaves only the loop over this window's tabs; the remaining
                                // windows are still scanned.
                                break;
                            }
                        }
                    }
                }
            }

            JsonNode jsonNode = new JsonObject
            {
                ["Response"] = nRequestor,
                ["Result"] = nResult,
                ["UIKey"] = sUIKey
            };

            var resp = jsonNode.ToJsonString();
            InternalSocket?.Send(resp, socketId);
   
        }

        private async Task HandleNotification(JsonNode jNode, int socketId)
        {
            // Only SocketClose is handled. Every tab of that client socket is removed from Tabs
            // and from its windows. This path does not go through RemoveModel or
            // HandleViewModelItemRemoved, so no close reply is sent and no wake lock is released.
            if (jNode["SocketClose"] != null)
            {
                int clientSocketId = jNode["SocketClose"].GetValue<int>();
                List<TabInfo> RSTabs = new List<TabInfo>();
                RSTabs.AddRange(Tabs.GetTabInfoCollection(tiv => tiv.SocketId == clientSocketId));
                List<WindowBase> windowInTabs = new List<WindowBase>();

                //Remove cached tabs accessed from the given client socket.
                foreach (var v2 in RSTabs)
                {
                    Tabs.TryRemove(v2.Key, out TabInfo _);
                    await AsyncHelper.RunInUIThread(() => {
                        foreach (WindowBase win in WindowBase.OpenWindows)
                        {
                            ViewModelMain context = win.DataContext as ViewModelMain;
                            IEnumerable<ITabBase> items = context.ItemCollection.Where(t => t.UIKey == v2.Key);
                            for (int i = 0; i < items.Count(); i++)
                            {
                                context.ItemCollection.Remove(items.ElementAt(i)); 
                                if (context.ItemCollection.Count() == 0)
                                {
                                    // A window left with no tabs is collected and later removed
                                    // from OpenWindows before being closed.
                                    windowInTabs.Add(win);
                                    break;
                                }
                            }
                        }
                        for (int n = 0; n < windowInTabs.Count; n++)
                        {
                            WindowBase.OpenWindows.Remove(windowInTabs[n]);
                            windowInTabs[n].Close();
                        }
                        windowInTabs.Clear();
                    }, 0, DispatcherPriority.Normal);

                }
            }
        }
        /// <summary>
        /// Handles the request from BG to apply tab menu items
        /// </summary>
        /// <param name="jNode"></param>
        /// <returns></returns>
        private async Task<bool> HandleMenuItemsForTab(JsonNode jNode)
        {
            // Result is false in every case because bRc is never set; OnReceiveJson ignores it
            // anyway.
            var bRc = false;
            if (jNode["UIKey"] != null)
            {
                string strUIKey = jNode["UIKey"].GetValue<string>();
                if (Tabs.ContainsKey(strUIKey) && Tabs[strUIKey].ViewModel != null)
                {
                    TabContainer itab = Tabs[strUIKey].ViewModel as TabContainer;
                    if (itab != null)
                    {
                        var items = jNode["MenuItems"];
                        // Items are appended to the tab's existing popup menu without clearing it
                        // first. A separator precedes them only when the array has at least one
                        // entry.
                        JsonArray jArray = jNode["MenuItems"] as JsonArray;
                        //Add a Split separator only if there are items being received. Otherwise restore popup menu to default state (only Split menu)
                        if (jArray != null && jArray.Count > 0)
                            itab.TabPopupMenu.Add(new SplitMenuItem());
                        BuildHierarchicalMenu(jNode["MenuItems"], itab.TabPopupMenu, itab);
                    }
                }
            }
            return bRc;
        }

        private async Task<bool> HandleThemeChange(JsonNode jNode)
        {
            var bRc = false;
            if (jNode?["Theme"] != null)
            {
                // Theme is an integer cast to ThemeMode; SwitchTheme decides whether anything
                // actually changes. The method returns false in every case.
                int ix = jNode["Theme"].GetValue<int>();
                SwitchTheme((solmetix.Iris.ThemeMode)ix);
            }
            return bRc;
        }

        private async Task<bool> HandleTabIconState(JsonNode jNode)
        {
            // Result is true once the key maps to a view model, even when that model is not a
            // TabBase and no icon changes.
            var bRc = false;
            string strUIKey = "";
            if (jNode["UIKey"] != null)
            {
                strUIKey = jNode["UIKey"].GetValue<string>();
                if (Tabs.ContainsKey(strUIKey) && Tabs[strUIKey].ViewModel != null)
                {
                    ITabBase tabBase = Tabs[strUIKey].ViewModel;
                    TabBase vm = tabBase as TabBase;
                    if (vm != null)
                    {
                        // TabIcons keys are numeric icon ids. For example, {"3":1} turns icon 3 on
                        // if 3 is a defined TabIconId, and value 0 turns it off. Non-numeric keys
                        // and undefined ids are skipped.
                        var items = jNode["TabIcons"].AsObject();
                        await AsyncHelper.RunInUIThread(() => {
                            foreach (var kvp in items)
                            {
                                if (Int32.TryParse(kvp.Key, out int Id))
                                {
                                    if (Enum.IsDefined(typeof(TabIconId), Id))
                                    {
                                        int val = kvp.Value.GetValue<int>();
                                        vm.SetIcon((TabIconId)Id, val == 0 ? false : true);
                                    }
                                }
                            }
                            vm.InvalidateTabIcons();
                        }, 0, DispatcherPriority.Normal);
                    }
                    bRc = true;
                }

            }

            return bRc;
        }
        private async Task<bool> HandleWindowDimension(JsonNode jNode, int socketId = 0)
        {
            var returnDimension = false;
            var bRc = false;
            string responseUIKey = "";
            int nResult = 0;

            // An unknown UIKey sends no reply at all. Otherwise Response 10 is sent with Result 0,
            // 4 when no TabWin holds the tab, or 5 when a resize was asked for a window with more
            // than one tab.
            if (jNode["UIKey"] != null)
            {
                responseUIKey = jNode["UIKey"].GetValue<string>();
                if (Tabs.ContainsKey(responseUIKey) && Tabs[responseUIKey].ViewModel != null)
                {
                    JsonArray jArray = new JsonArray();
                    await AsyncHelper.RunInUIThread(() => {
                        WindowBase winBase = FindWindow(Tabs[responseUIKey].ViewModel) as WindowBase;
                        if (winBase != null)
                        {
                            // Without Dimension this is a query: the reply carries Left, Top,
                            // ActualWidth, ActualHeight and the maximized and full-screen flags.
                            if (jNode["Dimension"] == null)
                            {
                                //Retrieve window position
                                jArray.Add((int)winBase.Left);
                                jArray.Add((int)winBase.Top);
                                jArray.Add((int)winBase.ActualWidth);
                                jArray.Add((int)winBase.ActualHeight);
                                UI_POS_FLAGS flags = UI_POS_FLAGS.NONE;
                                if (winBase.WindowState == WindowState.Maximized)
                                    flags |= UI_POS_FLAGS.MAXIMIZED;
                                if (winBase.IsFullScreen)
                                {
                                    flags |= UI_POS_FLAGS.FULLSCREEN;
                                    if (winBase.LastWindowState == WindowState.Maximized)
                                        flags |= UI_POS_FLAGS.MAXIMIZED;
                                }
                                jArray.Add((int)flags);
                                returnDimension = true;
                            }
                            else
                            {
                                //Use prevailing window state to determine if:
                                // 1. external v3 is to restore window to minimumed state, while solmetix is in maximized state
                                var vmm = winBase.DataContext as ViewModelBase;
                                // A resize is applied only to a window holding exactly one tab, so
                                // one client cannot resize a window shared with other tabs.
                                if (vmm != null && vmm.ItemCollection.Count == 1)
                                {
                                    JsonArray jArr = jNode["Dimension"].AsArray();
                                    int n = 0;
                                    System.Drawing.Rectangle newRect = new();
                                    int flags = 0;
                                    foreach (var item in jArr)
                                    {
                                        switch (n)
                                        {
                                            case 0: newRect.X = item.GetValue<int>(); break;
                                            case 1: newRect.Y = item.GetValue<int>(); break;
                                            case 2: newRect.Width = item.GetValue<int>(); break;
                                            case 3: newRect.Height = item.GetValue<int>(); break;
                                            case 4: flags = item.GetValue<int>(); break; // UI_POS_FLAGS;;
                                        }
                                        n++;
                                    }
                                    // The requested rectangle is first fitted onto the desktop by
                                    // Screens.ArrangeOnDesktop.
                                    System.Drawing.Rectangle adjRect = Screens.ArrangeOnDesktop(newRect);
                                    // If ignore size, it's 0x10000000.
                                    if ((flags & 0x10000000) == 0 && newRect.Width != 0 && newRect.Height != 0)
                                    {
                                        winBase.Left = adjRect.X;
                                        winBase.Top = adjRect.Y;
                                        winBase.Width = adjRect.Width;
                                        winBase.Height = adjRect.Height;
                                    }
                                    if ((flags & 1) != 0) // maximized
                                    {
                                        if (winBase.WindowState != WindowState.Maximized)
                                            winBase.MaximizeOrNormalizeWindow();
                                    }
                                    if ((flags & 2) != 0) // full screen
                                    {
                                        if (!winBase.IsFullScreen)
                                            winBase.FullScreen();
                                    }

                                    // The adjusted rectangle is reported back only when it differs
                                    // from the request; otherwise the block below reports the
                                    // window's current bounds.
                                    if (!adjRect.Equals(newRect))
                                    {
                                        //When new dimension is changed from the original one
                                        jArray.Add(adjRect.X);
                                        jArray.Add(adjRect.Y);
                                        jArray.Add(adjRect.Width);
                                        jArray.Add(adjRect.Height);
                                        UI_POS_FLAGS state = UI_POS_FLAGS.NONE;
                                        if (winBase.WindowState == WindowState.Maximized)
                                            state |= UI_POS_FLAGS.MAXIMIZED;
                                        if (winBase.IsFullScreen)
                                        {
                                            state |= UI_POS_FLAGS.FULLSCREEN;
                                            if (winBase.LastWindowState == WindowState.Maximized)
                                                state |= UI_POS_FLAGS.MAXIMIZED;
                                        }
                                        jArray.Add((int)state);
                                        returnDimension = true;
                                    }

                                }
                                else nResult = 5;
                            }
                            // Also runs for Result 5, so that reply still carries dimensions. This
                            // block reports Width and Height, not ActualWidth and ActualHeight.
                            if (!returnDimension)
                            {
                                //Respond with dimension values
                                jArray.Add((int)winBase.Left);
                                jArray.Add((int)winBase.Top);
                                jArray.Add((int)winBase.Width);
                                jArray.Add((int)winBase.Height);
                                UI_POS_FLAGS state = UI_POS_FLAGS.NONE;
                                if (winBase.WindowState == WindowState.Maximized)
                                    state |= UI_POS_FLAGS.MAXIMIZED;
                                if (winBase.IsFullScreen)
                                {
                                    state |= UI_POS_FLAGS.FULLSCREEN;
                                    if (winBase.LastWindowState == WindowState.Maximized)
                                        state |= UI_POS_FLAGS.MAXIMIZED;
                                }
                                jArray.Add((int)state);
                                returnDimension = true;
                            }
                        }
                        else nResult = 4;
                    }, 0, DispatcherPriority.Normal);

                    JsonObject jNode2 = new JsonObject
                    {
                        ["Response"] = 10,
                        ["UIKey"] = responseUIKey,
                        ["Result"] = nResult,
                    };
                    if(returnDimension)
                    {
                        jNode2["Dimension"] = jArray;
                    }
                    var json = jNode2.ToJsonString();
                    InternalSocket?.Send(json, socketId);

                    bRc = true;
                }

            }
            
            return bRc;
        }

        private void HandleUpdateVoiceCallMenu(JsonNode jNode, int socketId)
        {
            // Response 12 with the boolean Params goes to every socket except id 0 and the one
            // that asked.
            if (InternalSocket == null) return;
            var jsonNode = new JsonObject
            {
                ["Response"] = 12,
                ["Params"] = jNode["Params"].GetValue<bool>(),
                ["Result"] = 0
            };
            var jsonStr = jsonNode.ToJsonString();

            foreach (var v in InternalSocket.SocketGroup)
            {
                if (v.Value.Id != 0 && 
                    v.Value.Id != socketId)
                    InternalSocket.Send(jsonStr, v.Value.Id);
            }
        }

        /// <summary>
        /// allow BGTask to request the window size of the associated UI tab.
        /// if only V3 wants to get UI size, use HandleWindowDimension(), instead of this func
        /// </summary>
        /// <param name="uiKey"></param>
        /// <returns></returns>
        public async Task ReportWindowSizeToBg(string uiKey)
        {
            // An unknown key or a tab in no window sends nothing. Otherwise Response 10 with the
            // current bounds and flags goes to the tab's own socket, with Result 0.
            if (!Tabs.TryGetValue(uiKey, out TabInfo ti))
                return;

            int nResult = 0;

            await AsyncHelper.RunInUIThread(() => {
                WindowBase? winBase = FindWindow(ti.ViewModel) as WindowBase;
                if (winBase == null) return;

                JsonArray jArray = new JsonArray();

                //Respond with dimension values
                jArray.Add((int)winBase.Left);
                jArray.Add((int)winBase.Top);
                jArray.Add((int)winBase.ActualWidth);
                jArray.Add((int)winBase.ActualHeight);
                UI_POS_FLAGS state = UI_POS_FLAGS.NONE;
                if (winBase.WindowState == WindowState.Maximized)
                    state |= UI_POS_FLAGS.MAXIMIZED;
                if (winBase.IsFullScreen)
                {
                    state |= UI_POS_FLAGS.FULLSCREEN;
                    if (winBase.LastWindowState == WindowState.Maximized)
                        state |= UI_POS_FLAGS.MAXIMIZED;
                }
                jArray.Add((int)state);

                JsonObject jNode = new JsonObject
                {
                    ["Response"] = 10,
                    ["UIKey"] = uiKey,
                    ["Dimension"] = jArray,
                    ["Result"] = nResult,
                };

                var json = jNode.ToJsonString();
                InternalSocket?.Send(json, ti.SocketId);

            }, 0, DispatcherPriority.Normal);
        }

        private async Task<bool> HandleHomeMenuItems(JsonNode jNode)
        {
            bool bRc = false;
            // Both MenuItems and UIKey are required. A successful rebuild is cloned into every
            // open window.
            if (jNode["MenuItems"] != null && jNode["UIKey"] != null)
            {
                string strUIKey = jNode["UIKey"].GetValue<string>();
                bRc = SetHomeMenuItems(jNode["MenuItems"], MenuHome, strUIKey);
                if(bRc)
                    CloneMenuToAllWindows(TabWinMenuType.Home);

            }
            return bRc;
        }
        private bool SetHomeMenuItems(JsonNode jNode, ObservableCollection<ToolMenuItem> menu, string uiKey)
        {
            // Returns true whenever the node is non-null. The items hang under a single Home icon
            // whose click goes to TabVM_CommandRelay. If uiKey is not in Tabs the Home item has no
            // children.
            bool bRc = false;
            // Create an icon menu of the Home type along with items built into the given node.
            if (jNode != null)
            {
                if(menu == null) menu = new ObservableCollection<ToolMenuItem>();
                menu.Clear();
                IconMenuItem itemHome = new IconMenuItem("Home", "home") //First-level menu item is always enabled
                {
                    Parent = null, //menu item doesn't belong to any tab, instead callback to execute TabVM_CommandRelay
                    ModelName = "Home",
                    AutomationId = "HomeMenu",
                    IsVisible = Visibility.Visible,
                    IsCheckable = false,
                    StayOpenOnClick = false,
                    Width = 32,
                    Height = 32,
                    ImageMargin = new Thickness(4, 4, 4, 4),
                };
                itemHome.UICommandCanExecute = (p)=> { return true; };
                itemHome.UICommandExecute = new solmetix.ViewModel.TabBase.ExecuteCommandAction<string>(TabVM_CommandRelay);
                menu.Add(itemHome);
                BuildHierarchicalMenu(jNode, itemHome, uiKey);
                bRc = true;
            }
            return bRc;
        }
        private async Task<bool> HandleAccountMenuItems(JsonNode jNode)
        {
            bool bRc = false;
            if (jNode["UIKey"] != null)
            {
                string strUIKey = jNode["UIKey"].GetValue<string>();
                // Data carries the account abbreviation, "UU" when absent.
                string Abbr = jNode["Data"] != null ? jNode["Data"].GetValue<string>() : "UU";
                if (jNode["MenuItems"] != null)
                {
                    // MenuItems rebuilds the whole account menu. Without it, Params only updates
                    // state in each window: "account" checks that account, and inbox_unread or
                    // inbox_visible are true when greater than 0.
                    bRc = SetAccountMenuItems(jNode["MenuItems"], MenuAccount, Abbr, strUIKey);
                    if (bRc)
                        CloneMenuToAllWindows(TabWinMenuType.Account);
                }
                else if(jNode["Params"] != null)
                {
                    var obj = jNode["Params"].AsObject();
                    foreach (var kvp in obj)
                    {
                        string key = kvp.Key;
                        switch (key)
                        {
                            case "account":
                                string account = kvp.Value.GetValue<string>();
                                SetAccountMenuStatus(account, true);
                                break;
                            case "inbox_unread":
                                bool unread = kvp.Value.GetValue<int>() > 0;
                                SetInboxMenuStatus(unread);
                                break;
                            case "inbox_visible":
                                bool visible = kvp.Value.GetValue<int>() > 0;
                                SetInboxMenuVisibility(visible);
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
            return bRc;
        }
        private System.Windows.Media.Color PickColorByString(string str)
        {
            // Sum of the name's UTF-16 code units modulo 10 picks the colour, so the same name
            // keeps the same colour. For example, "UU" sums to 85+85=170, 170 % 10 = 0, which
            // gives Purple; an empty string also gives index 0.
            int n = _accountBackgroundCandidates.Length;
            int rem = 0;
            foreach(char c in str)
            {
                rem += c;
            }
            return _accountBackgroundCandidates[rem%n];
        }
        private bool SetAccountMenuItems(JsonNode jNode, ObservableCollection<ToolMenuItem> menu, string name, string uiKey)
        {
            // Create a circular-icon menu of the Account type along with items built into the given node.
            bool bRc = false;
            // Returns true whenever the node is non-null. An empty name is shown as "UU".
            if (jNode != null)
            {
                if(menu == null)
                    menu = new ObservableCollection<ToolMenuItem>();
                menu.Clear();
                if(string.IsNullOrEmpty(name)) 
                    name = "UU"; //not logged in
                // V3 compatible Inbox and Account menu
                IconMenuItem itemInbox = new IconMenuItem(Resources.IDS_LIST_INBOX, "icon_main_nav_inbox")
                {
                    Parent = null, //menu item doesn't belong to any tab, instead callback to execute TabVM_CommandRelay
                    ModelName = "Inbox",
                    AutomationId = "GotoInbox",
                    IsCheckable = false,
                    Width = 28,
                    Height = 28,
                    ImageMargin = new Thickness(6)
                };
                itemInbox.UICommandCanExecute = (p) => { return true; };
                itemInbox.UICommandExecute = new solmetix.ViewModel.TabBase.ExecuteCommandAction<string>(TabVM_CommandRelay);
                itemInbox.Action = "GotoInbox";
                // With a known tab, the Inbox item is parented to it and "GotoInbox" is
                // registered, so a click goes to HandleBgActions and is sent as Response 5 to that
                // tab's socket.
                if (Tabs.ContainsKey(uiKey))
                {
                    itemInbox.Parent = Tabs[uiKey].ViewModel as ITabBase;
                    RegisterBgActions("GotoInbox", uiKey);
                }
                menu.Add(itemInbox);

                // Account and class
                CircularIconMenuItem accountMenu = new CircularIconMenuItem(Properties.Resources.IDS_TEAMINFO_ACCOUNT)
                {
                    Parent = null, //menu item doesn't belong to any tab, instead callback to execute TabVM_CommandRelay
                    Width = 28,
                    Height = 28,
                    Diameter = 24,
                    ContentIconUri = "icon_tab_account",
                    ContentIconVisible = false,
                    Abbreviation = name,
                    CircleBackground = PickColorByString(name),
	            };
                accountMenu.UICommandCanExecute = (p) => { return true; };
                accountMenu.UICommandExecute = new solmetix.ViewModel.TabBase.ExecuteCommandAction<string>(TabVM_CommandRelay);

                menu.Add(accountMenu);
                // Child items are built under the account circle and are parented to the tab found
                // by uiKey.
                BuildHierarchicalMenu(jNode, accountMenu, uiKey);
                bRc = true;
            }
            return bRc;
        }
        #endregion

        #region "Relay messages across modules"
        /// <summary>
        /// Handle request/notification/response from BGTask/UITask to BGTask/UITask
        /// </summary>
        /// <param name="jNode"></param>
        /// <param name="socketId"></param>
        private void HandleAsRelay(JsonNode jNode, int socketId)
        {
            // Serializes the node and sends it to the given socket; a null node sends nothing.
            if (jNode == null) return;

            var json = jNode.ToJsonString();
            InternalSocket?.Send(json, socketId);
        }
        private void HandleRelay(byte[] data, int len, int socketId = 0)
        {
            // The first 8 bytes are a RelayHeader and any JSON body follows. Packets shorter than
            // 8 bytes are logged and dropped.
            if (data == null || len < 8)
            {
                CLogger.LOG_ERR(ModuleName, "[RelaySend] Error handling relay. Len:{0}", len);
                return;
            }
            RelayHeader header = new RelayHeader();
            header.Write(data, 0, 8);
            // The home process relays with the default target, -1, to reach the sessions, as -2.
            if (header.Target == -1 && socketId == InternalSocket.HubSocketId)
            {
                // Target -1 from the hub socket becomes -2, so the hub's default target reaches
                // every session instead of coming back to the hub.
                header.Target = -2;
            }
            short nTarget = header.Target;
            if (header.Target == -2) // all except source
            {
                // Broadcast copies go to every socket except the hub, the sender and this task's
                // own socket. Source is the sender's id, and each copy gets its own Target written
                // through header.Read before it is sent.
                header.Source = (short)socketId;

                foreach (var v in InternalSocket.SocketGroup)
                {
                    if (v.Value.Id != InternalSocket.HubSocketId &&
                        v.Value.Id != header.Source &&
                        v.Value.Id != InternalSocket.SelfSocketData.Id)
                    {
                        header.Target = (short)v.Value.Id;
                        header.Read(data, 0, 8);
                        InternalSocket.Send(data, data.Length, UIReqTag.Relay, v.Value.Id);
                    }
                }
            }
            else
            {
                if (header.Target == -1) // this task
                {
                    // Target -1 from any non-hub socket goes to the hub.
                    header.Target = (short)InternalSocket.HubSocketId;
                }
                header.Source = (short)socketId;
                header.Read(data, 0, 8);

                var len2 = InternalSocket.Send(data, data.Length, 
                        UIReqTag.Relay, 
                        header.Target);
                // A send that returns 0 bytes turns the JSON body into an error reply with Result
                // 5. Target and Source are swapped, so a failed 4→7 relay answers socket 4 with
                // Source 7. nTarget was saved before the -1 rewrite, so an original -1 comes back
                // as Source -1.
                if(len2 == 0)
                {
                    CLogger.LOG_ERR(ModuleName, "[RelaySend] Error relaying packet. {0}->{1}", header.Source, header.Target);
                    //Return error to source
                    ReturnTheRequest(data, 8, data.Length-8, out JsonNode jNode);

                    header.Target = header.Source;
                    header.Source = nTarget;
                    var bytes = Encoding.UTF8.GetBytes(jNode.ToJsonString());

                    InternalSocket.RelaySend(bytes, bytes.Length, header.Source, header.Target, socketId);
                }
            }

        }
        /// <summary>
        /// Returns an error message against the request
        /// </summary>
        /// <param name="data"></param>
        /// <param name="offset"></param>
        /// <param name="len"></param>
        /// <param name="jNode"></param>
        private void ReturnTheRequest(byte[] data, int offset, int len, out JsonNode jNode)
        {
            // jNode stays null when there is no body, meaning offset at or past the end or len 0.
            // A length running past the buffer is clipped to what is left.
            jNode = null;
            if(data != null && offset < data.Length && len > 0)
            {
                if(offset+len >= data.Length)
                {
                    len = data.Length-offset;
                }
                byte[] json = new byte[len];
                Array.Copy(data, offset, json, 0, len);

                Utf8JsonReader reader = new Utf8JsonReader(json);
                jNode = JsonNode.Parse(ref reader);
                // Request is renamed to Response and Result is set to 5. For example,
                // {"Request":9,"UIKey":"ab"} becomes {"UIKey":"ab","Response":9,"Result":5}. A
                // body without Request gets Response 65535.
                var req = 65535;
                if (jNode["Request"] != null)
                {
                    req = jNode["Request"].GetValue<int>();
                    var removed = jNode.AsObject().Remove("Request");
                }

                jNode["Response"] = req;
                jNode["Result"] = 5;
            }
        }

        private void HandleClientCount(JsonNode jNode, int socketId)
        {
            // Counts connected sockets other than id 0 and the hub; the total is returned as Data
            // in Response 19.
            int nClient = 0;
            foreach (var v in InternalSocket.SocketGroup)
            {
                if (v.Value.Id == 0 || v.Value.Id == InternalSocket.HubSocketId) 
                    continue;
                if(v.Value.socket?.Connected == true)
                    nClient++;
            }
            var sUIKey = string.Empty;
            if (jNode?["UIKey"] != null)
            {
                sUIKey = jNode["UIKey"].GetValue<string>();
            }
            var jsonNode = new JsonObject
                {
                    ["Response"] = 19,
                    ["UIKey"] = sUIKey,
                    ["Data"] = nClient,
                    ["Result"] = 0
                };

            var jsonStr = jsonNode.ToJsonString();
            InternalSocket.Send(jsonStr, socketId);

        }
        #endregion
        #region "Private methods"

        public WindowBase FindWindow(ITabBase tabVM, bool toActivate = false)
        {
            // Only TabWin windows count. The scan goes on after a match, so if several windows
            // held the same key the last one would be returned. With toActivate, the tab is
            // selected by index and the window activated.
            WindowBase retValue = null;
            foreach (WindowBase win in WindowBase.OpenWindows)
            {
                var context = win.DataContext as ViewModelMain;
                if (context != null)
                {
                    for (int i = 0; i < context.ItemCollection.Count; i++)
                    {
                        if (context.ItemCollection[i].UIKey == tabVM.UIKey)
                        {
                            if (win is TabWin tw)
                            {
                                if (toActivate)
                                {
                                    tw.StTabControl.SelectedIndex = i;
                                    win.Activate();
                                }
                                retValue = win;
                                break;
                            }
                        }
                    }
                }
            }
            return retValue;
        }
        /// <summary>
        /// close tab directly. application's window close is handled by app.xaml.cs
        /// </summary>
        /// <param name="tabBase"></param>
        private void CloseTabByModel(ITabBase tabBase)
        {
            // RemoveModel is started without awaiting, so callers continue before the tab has left
            // its window.
            RemoveModel(tabBase);
        }
        /// <summary>
        /// Close the tabs attached to the given parent tab
        /// </summary>
        /// <param name="parentTabUIKey"></param>
        private void RemoveChildTabs(string parentTabUIKey)
        {
            //Close the tabs associated to the given tab
            foreach (ITabBase t in Tabs.GetTabCollection<ISubordinateTab>(o => o.ParentTabKey == parentTabUIKey))
            {
                // Closes every subordinate tab whose ParentTabKey matches the removed parent's
                // key.
                CloseTabByModel(t);
            }
        }

        /// <summary>
        /// Builds a menu structure according to the command nodes passed on by BG
        /// </summary>
        /// <param name="jNode"></param>
        /// <param name="menu"></param>
        /// <param name="tabBase"></param>
        private void BuildHierarchicalMenu(JsonNode jNode, ObservableCollection<ToolMenuItem> menu, ITabBase tabBase)
        {
            // A non-array node builds nothing. Each entry becomes one menu item: entries with
            // submenus become parents and recurse into their "submenu" array.
            JsonArray items = jNode as JsonArray;
            if(items != null)
            {
                ToolMenuItem submenu = null;
                foreach (var menuNode in items)
                {
                    JsonMenuItem jsonMenu = new JsonMenuItem(menuNode);

                    if (jsonMenu.Submenus.Count == 0)
                    {
                        // A leaf described "Split" with no Action becomes a separator. One with an
                        // icon becomes a 32-pixel icon if PureIcon, otherwise a 24-pixel
                        // icon-and-text item. One with no icon and no description is skipped. Any
                        // other leaf is text, checkable only when Checked.
                        if(jsonMenu.Description == "Split" && jsonMenu.Action == null)
                        {
                            submenu = new SplitMenuItem();
                        }
                        else if (!string.IsNullOrEmpty(jsonMenu.Icon))
                        {
                            if (jsonMenu.PureIcon)
                            {
                                submenu = new IconMenuItem(jsonMenu.Description, jsonMenu.Icon)
                                {
                                    IsCheckable = false,
                                    Width = 32,
                                    Height = 32,
                                    ImageMargin = new Thickness(4)
                                };
                            }
                            else
                                submenu = new DrawIconAndText(jsonMenu.Description, jsonMenu.Icon) //First-level menu item is always enabled
                                {
                                    IsCheckable = false,
                                    Width = 24,
                                    Height = 24,
                                    ReserveSpace4NonCheckable = false,
                                    IsDerivedIconVisible = Visibility.Visible,
                                    IsTextVisible = Visibility.Visible
                                };
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(jsonMenu.Description))
                                continue;
                            submenu = new DrawIconAndText(jsonMenu.Description, null) //First-level menu item is always enabled
                            {
                                IsCheckable = jsonMenu.Checked,
                                IsChecked = jsonMenu.Checked,
                                IsTextVisible = Visibility.Visible
                            };
                        }

                        // ForegroundAction wins over Action and is not registered, so it goes to
                        // the owning process as Response 2. A plain Action is registered in
                        // BgActions under the tab's key and later goes out as Response 5.
                        if (!String.IsNullOrEmpty(jsonMenu.ForegroundAction))
                        {
                            submenu.Action = jsonMenu.ForegroundAction;
                        }
                        else if (!String.IsNullOrEmpty(jsonMenu.Action))
                        {
                            submenu.Action = jsonMenu.Action;
                            RegisterBgActions(submenu.Action, tabBase?.UIKey); // Actions with UIKey will be sent to BgTask
                        }
                        submenu.Parent = tabBase;
                        menu.Add(submenu);
                    }
                    else
                    {
                        submenu = new DrawIconAndText(jsonMenu.Description, jsonMenu.Icon)
                        {
                            IsCheckable = false,
                            ReserveSpace4NonCheckable = false,
                            IsDerivedIconVisible = Visibility.Visible,
                            IsTextVisible = Visibility.Visible
                        };
                        submenu.Parent = tabBase;
                        menu.Add(submenu);
                        BuildHierarchicalMenu(menuNode["submenu"], submenu.Children, tabBase);
                    }
                }
            }
        }
        private void BuildHierarchicalMenu(JsonNode jNode, ToolMenuItem menu, string uiKey = "")
        {
            TabInfo ti;
            // Finds the tab by uiKey and builds into the item's children. An unknown key or a null
            // item builds nothing.
            if (Tabs.FindByKey(uiKey, out ti) && menu != null)
            {
                BuildHierarchicalMenu(jNode, menu.Children, ti.ViewModel);
            }
        }
        /// <summary>
        /// Create a window or use the existing window in which to put the given tab.
        /// Tab can be separated from the existing window, and moved to a new window.
        /// Also tab can be moved onto an existing window.
        /// 
        /// 1. remove the tab from its old window if it is attached to one.
        /// 2. remove the old window if it has no tab left.
        /// 3. add the given tab to the existing window, or create a new window and put it in.
        /// </summary>
        /// <param name="tabBase"></param>
        /// <param name="tabWin"></param>
        /// <returns></returns>
        private async Task<bool> MoveTabToWin(ITabBase tabBase, WindowBase tabWin = null)
        {
            // A target window that is given but no longer open fails the move at once.
            if(WindowBase.OpenWindows.Find(o => o == tabWin) == null && tabWin != null)
            {
                return false;
            }

            // Clearing this flag makes the removal below only mark the tab, so the tab stays
            // registered and its owner gets no close reply. The removal sets the flag back to
            // true, so a later removal closes the tab.
            tabBase.TerminateMeAfterClose = false;
            double winOriWidth = 0;
            double winOriHeight = 0;

            WindowBase oldWin = FindWindow(tabBase);
            if (oldWin != null)
            {
                winOriWidth = oldWin.Width;
                winOriHeight = oldWin.Height;
            }
            // Old window size is captured before removal. A new window takes that size when both
            // sides are over 0.1, so a split-off tab keeps the dimensions it had.
            bool removed = await RemoveModel(tabBase);
            if (removed)
            {
                Point screenPosition = new Point(100, 100);
                TabContainer tc = tabBase as TabContainer;
                if(tc != null)
                    tc.IsWndAttached = false;
                TabWin targetWin = tabWin as TabWin;
                if (targetWin == null)
                {
                    App app = Application.Current as App;
                    bool dragWithItem = true;
                    if (app != null) dragWithItem = app.DraggingStyle != TabDraggingStyle.WithoutContent;
                    targetWin = CreateWindowWithOneTab(tabBase, screenPosition, dragWithItem);
                    if(winOriWidth > 0.1 && winOriHeight > 0.1)
                    {
                        targetWin.Width = winOriWidth;
                        targetWin.Height = winOriHeight;
                    }
                }
                else
                {
                    var vmm = targetWin.DataContext as IViewModelBase;
                    if (vmm != null)
                    {
                        // With an existing target, the tab is appended to that window's items
                        // without renumbering.
                        vmm.ItemCollection.Add(tabBase);
                    }
                }

                if (targetWin != null)
                {
                    targetWin.Show();
                }
                else
                {
                    removed = false;
                }
            }

            return removed;
        }

        /// <summary>
        /// Move all tab models of all windows onto the given window
        /// </summary>
        /// <param name="targetWin"></param>
        private void MergeAllTabsToWin(WindowBase targetWin)
        {
            IViewModelBase vmm = targetWin.DataContext as IViewModelBase;
            if(vmm == null)
                return;
            bool migrated;
            // Each pass takes the topmost other window, moves its items into the target and closes
            // it, then starts over because OpenWindows has changed. It stops when one window is
            // left or a pass finds no other window with a view model.
            do
            {
                if (WindowBase.OpenWindows.Count == 1)
                    break;
                migrated = false;
                foreach (WindowBase win in Win32.SortWindowsTopToBottom(WindowBase.OpenWindows))
                {
                    if (win != targetWin)
                    {
                        IViewModelBase vmo = win.DataContext as IViewModelBase;
                        if (vmo != null)
                        {
                            vmm.MigrateItemsFrom(vmo);
                            win.Close();
                            migrated = true;
                            break;
                        }
                    }
                }
            } while (migrated);
        }

        /// <summary>
        /// Notify clients to clean clipboard
        /// </summary>
        /// <param name="socketId"></param>
        /// <returns></returns>
        private async Task<bool> HandleCleanClipboard(int socketId = 0)
        {
            // Response 11 goes to every socket except id 0 and the sender. The result is true
            // whenever the socket object exists.
            bool bRc = false;
            if (InternalSocket != null)
            {
                var jsonNode = new JsonObject
                {
                    ["Response"] = 11,
                    ["Result"] = 0
                };
                var jsonStr = jsonNode.ToJsonString();

                foreach (var v in InternalSocket.SocketGroup)
                {
                    if (v.Value.Id != 0 && v.Value.Id != socketId)
                        InternalSocket?.Send(jsonStr, v.Value.Id);
                }
                bRc = true;
            }
            return bRc;
        }
        /// <summary>
        /// Notify all clients via socket that the theme has changed
        /// </summary>
        /// <param name="mode"></param>
        private void InformBgAppsToChangeTheme(ThemeMode mode)
        {
            // Response 8 with the theme number goes to every socket id except 0.
            var jsonNode = new JsonObject
            {
                ["Response"] = 8,
                ["Theme"] = (int)mode,
                ["Result"] = 0
            };
            var jsonStr = jsonNode.ToJsonString();

            foreach (int id in InternalSocket.SocketGroup.Keys)
            {
                if (id != 0)
                    InternalSocket?.Send(jsonStr, id);
            }
        }
        private bool SwitchTheme(ThemeMode mode)
        {
            // Default or Dark equal to the stored theme returns false at once. Other modes are
            // stored and checked against the loaded dictionary.
            if (mode == ThemeMode.Default || mode == ThemeMode.Dark)
            {
                if (_sessionDataModel.BaseSetting.Theme == mode)
                    return false;
            }
            _sessionDataModel.BaseSetting.Theme = mode;
            bool bChanged = false;
            if (mode == ThemeMode.Dark)
            {
                // Relies on MergedDictionaries[0] being the theme dictionary with a Source. Dark
                // loads DarkTheme.xaml, and every other mode loads DefaultTheme.xaml; the swap is
                // skipped when the current source already names that theme.
                if (!Application.Current.Resources.MergedDictionaries[0].Source.OriginalString.Contains("DarkTheme"))
                {
                    Application.Current.Resources.MergedDictionaries[0] = new ResourceDictionary()
                    {
                        Source = new Uri("Resources/DarkTheme.xaml", UriKind.Relative)
                    };
                    bChanged = true;
                }
            }
            else
            {
                if (!Application.Current.Resources.MergedDictionaries[0].Source.OriginalString.Contains("DefaultTheme"))
                {
                    Application.Current.Resources.MergedDictionaries[0] = new ResourceDictionary()
                    {
                        Source = new Uri("Resources/DefaultTheme.xaml", UriKind.Relative)
                    };
                    bChanged = true;
                }
            }

            //Notify all tabs to refresh their icon state
            if(bChanged)
                InvalidateIcons();

            // True only when the resource dictionary was replaced, which is also when icons are
            // redrawn.
            return bChanged;
        }
        private void CheckTheme()
        {
            // Auto follows the system light or dark setting. A value of 0 takes the App's theme.
            // Any other mode is applied as it stands.
            ThemeMode mode = _sessionDataModel.Preference.GetTheme();
            if(mode == ThemeMode.Auto)
            {
                bool isLightTheme = SystemHelper.IsAppsUseLightTheme();
                SwitchTheme(isLightTheme ? ThemeMode.Default : ThemeMode.Dark);
            }
            else if(mode == 0)
            {
                App app = Application.Current as App;
                if (app != null)
                {
                    SwitchTheme(app.Theme);
                }
            }
            else SwitchTheme(mode);
        }
        private void InvalidateIcons()
        {
            // Tab icons are redrawn at once. Menu icons and each TabWin's root grid are redrawn on
            // the UI thread afterwards.
            foreach (ITabBase tb in Tabs.GetTabCollection<ITabBase>(null))
            {
                ((TabBase)tb).InvalidateTabIcons();
            }

            AsyncHelper.RunInUIThread(()=> {
                foreach (WindowBase win in WindowBase.OpenWindows)
                {
                    var vmm = win.DataContext as ViewModelMain;
                    vmm?.InvalidateMenuIcons();

                    var tw = win as TabWin;
                    tw?.RootGrid.InvalidateVisual();
                }
            }, 0, DispatcherPriority.Normal);
        }


        public void ProcScreenSaverSetting(bool enable, bool force = false)
        {
            AsyncHelper.RunInUIThread(() => {
                // Enabling counts only when the preference forbids the screen saver, and the
                // execution state is set on the first lock or when forced. Disabling decrements
                // with a floor of zero and clears the state when the count reaches 0 or when
                // forced. Two session tabs give 2; closing one gives 1 with no call, and closing
                // the second gives 0 and clears the state.
                bool bAllowScreenSaver = _sessionDataModel.Preference.AllowScreenSaver;
                bool rc = false;
                bool shouldSetForMe = false;
                
                if (enable)
                {
                    if (!bAllowScreenSaver)
                    {
                        _wakeLocks++;
                        if (_wakeLocks == 1 | force)
                        {
                            shouldSetForMe = true;
                            rc = Kernel32.SetThreadExecutionActive(enable);
                        }
                    }
                }
                else
                {
                    if(--_wakeLocks < 0) 
                        _wakeLocks = 0;
                    if (_wakeLocks == 0 | force)
                    {
                        shouldSetForMe = true;
                        rc = Kernel32.SetThreadExecutionActive(enable);
                    }
                }

                CLogger.LOG_INFO(ModuleName, "Set thread execution active state, param:{0}, rc:{1}, f:{2}, wake locks:{3}",
                    enable ? 1 : 0, 
                    shouldSetForMe ? (object)(rc ? 1 : 0) : "--",
                    force ? 1 : 0,
                    _wakeLocks);
            }, 0, DispatcherPriority.Normal);
        }
        private void CheckV3Running()
        {
            // A missing V3 process stops the logger, sets the stop flag and kills this timer; Run
            // then leaves its loop and shuts the application down.
            if (!SRProcess.Exists(SRProcess.SRCV3ProcessName))
            {
                CLogger.LOG_INFO(ModuleName, "UI task is going to be terminated because V3 doesn't exist. ");
                CLogger.Stop();
                _stopRunning = true;
                KillTimer(13);
            }
        }
        /// <summary>
        /// Checks if the account in the registry is different from the one from v4.
        /// If yes, refresh me with the one in the registry
        /// This is needed as v4 does not have a capability of account change
        /// </summary>
        private void CheckAccount()
        {
            // Runs every 3 seconds. A non-empty SPTName under the current user's key that differs
            // from the stored account reinitializes BaseSetting and Preference with the new name
            // and reloads the configuration.
            var r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
            object name = null;
            r.GetValue("SPTName", out name);
            string n = name as string;
            if (n != null && !string.IsNullOrEmpty(n) && n != _sessionDataModel.BaseSetting.LoginInformation.Account)
            {
                CLogger.LOG_INFO(ModuleName, "account changed:{0}", n);
                _sessionDataModel.BaseSetting.Init();
                _sessionDataModel.Preference.Init(n, _sessionDataModel.BaseSetting.SrsUUID);
                _sessionDataModel.Preference.LoadConfig();
            }
        }

        /// <summary>
        /// Sends a response to a port to sync UITask's status with the given port.
        /// </summary>
        /// <param name="ti"></param>
        /// <param name="pairs"></param>
        private void UIDataSync(TabInfo ti, Dictionary<string, object> pairs)
        {
            // Builds Response 2 with one field per pair. Only string, bool, int and double values
            // are sent; nulls are skipped and other types are logged and left out.
            JsonObject jsonNode = new JsonObject{
                    ["Response"] = 2,
                    ["Result"] = 0,
                    ["UIKey"] = ti.ViewModel.UIKey,
                };

            foreach (var kvp in pairs)
            {
                if (kvp.Value == null) continue;
                string type = kvp.Value.GetType().ToString().ToLower();
                switch (type)
                {
                    case "system.string":
                        jsonNode[kvp.Key] = (string)kvp.Value;
                        break;
                    case "system.boolean":
                        jsonNode[kvp.Key] = (bool)kvp.Value;
                        break;
                    case "system.int32":
                        jsonNode[kvp.Key] = (int)kvp.Value;
                        break;
                    case "system.double":
                        jsonNode[kvp.Key] = (double)kvp.Value;
                        break;
                    default:
                        CLogger.LOG_INFO(ModuleName, "Sync: {0} unknown type: {1}", kvp.Key, type);
                        break;
                   
                }
            }

            var json = jsonNode.ToJsonString();
            InternalSocket?.Send(json, ti.SocketId);
        }
        private void NotifyClientSocketRemoved(int socketId)
        {
            CLogger.LOG_INFO(ModuleName, "Notify socket:{0} removed", socketId);
            // Request 21 with the removed socket id is relayed with the hub id as both endpoints,
            // so the hub learns that this client is gone.
            JsonNode jsonNode = new JsonObject
            {
                ["Request"] = 21,
                ["Data"] = socketId
            };
            var jsonStr = jsonNode.ToJsonString();
            InternalSocket?.RelaySend(jsonStr, 0, InternalSocket.HubSocketId, InternalSocket.HubSocketId);
        }  
        private void RegisterBgActions(string action, string uiKey) 
        {
            // Later registration of the same action replaces the key.
            BgActions.AddOrUpdate(action, uiKey);
        }
        private bool HandleBgActions(string action)
        {
            // A registered action is sent as Response 5 with CommandAction to the tab that
            // registered it, and true tells TabVM_CommandRelay not to forward it again.
            bool bRc = false;
            if (BgActions.TryGetValue(action, out string uiKey))
            {
                CLogger.LOG_DEBUG(ModuleName, "Cmd from tab:{0}", uiKey);
                bRc = true;
                var jsonNode = new JsonObject
                {
                    ["Response"] = 5,
                    ["Result"] = 0,
                    ["UIKey"] = uiKey,
                    ["CommandAction"] = action
                };
                SocketSend(uiKey,jsonNode.ToJsonString());
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Unknown cmd:{0}", action);
            }

            return bRc;
        }

        /// <summary>
        /// Check if the given template id is one of open/limited/remote sessions
        /// </summary>
        /// <param name="templateId"></param>
        /// <returns></returns>
        private bool IsSessionTab(int templateId)
        {
            bool rc = false;
            // The top bit is masked off before the check, so 0x80000002 counts as 2 and is a
            // session, while 4 is not.
            int ix = templateId & 0x7fffffff;
            switch(ix)
            {
                case 1:
                case 2:
                case 3:
                case 5: // Remote
                    rc = true; break;
            }
            return rc;
        }

        public bool ContainsAllHomeTabs(List<string> uiKeys, out List<ITabBase>tabHomes)
        {
            // Collects the settings tab (template 6, placed first) and home session tabs (template
            // 8 with IsHome), stopping after two. It returns true only when every collected key is
            // in uiKeys. For example, with settings k1 and home k2, ["k1"] gives false and
            // ["k1","k2"] gives true. An empty list or no collected tabs gives false.
            tabHomes = new List<ITabBase>();
            if (uiKeys == null || uiKeys.Count < 1)
                return false;
            foreach (TabInfo ti in Tabs.GetTabInfoCollection(null))
            {
                switch (ti.UITemplateId & 0x7fffffff)
                {
                    case 6: // settings
                        tabHomes.Insert(0, ti.ViewModel);
                        break;
                    case 8: // session
                        var tc = ti.ViewModel as TabContainer;
                        if (tc != null && tc.IsHome)
                        {
                            tabHomes.Add(ti.ViewModel);
                        }
                        break;
                } 
                if (tabHomes.Count >= 2)
                    break;
            }
            if (tabHomes.Count <= 0)
                return false;
            int cnt = 0;
            foreach (var tm in tabHomes)
            {
                if (uiKeys.Contains(tm.UIKey))
                    cnt++;
            }

            return cnt >= tabHomes.Count;
        }
        #endregion

#pragma warning restore
    }
}
