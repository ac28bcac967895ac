/*
 * Shows the device list held by a TabComputerList data context, grouped either by tag or by
 * schedule, along with a toolbar, a banner and two animated side panes. On load it gives the data
 * context a set of its own methods as callbacks (list refresh, side pane, banner, theme, sort icon
 * and others), so the view model drives this page through those delegates. It also hooks the
 * window procedure to watch input and clipboard messages, and registers a Ctrl+F hotkey.
 * RefreshList reads streamer records from the DashboardTask in batches, merges records that share
 * an RdsUuid, adds one item per group, and then queues the reattach work on the UI. Width changes
 * pick menu percentages from threshold tables and resize the side pane through one shared
 * DoubleAnimation. A 60-second DispatcherTimer rotates the banner pages.
 */
using common.Utilities;
using ChromeTabs;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using System.Windows.Threading;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;
using solmetix.Properties;
using solmetix.definitions;
using System.Threading.Tasks;
using solmetix.Notifications;
using solmetix.Controls;



namespace solmetix.PageControls
{
    /// <summary>
    /// 以管理模式来组织的设备列表
    /// </summary>
    public partial class PageComputerList : UserControl, Log.ILogSource
    {
        #region ui definition

        /// <summary>
        /// Values are in the same order as the entries InitIcons puts into _icons, so a value can
        /// be used as an index into that array.
        /// </summary>
        public enum IconIndex
        {
            RemoteComputer,
            RemoteComputerHighlight,
            ScheduleAccess,
            ScheduleAccessHighlight
        }

        /// <summary>
        /// Used two ways: as the wide width of the gear settings pane, and in Grid_SizeChanged as
        /// the grid width above which that wide width applies.
        /// </summary>
        const double WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE = 407;

        /// <summary>
        /// Narrow width of the gear settings pane, used while the grid is 407 or narrower.
        /// </summary>
        const double WIDTH_GEAR_PAGE_MINIMUM = 322;

        /// <summary>
        /// Fixed width that the view settings pane opens to (_sidePaneWidth2).
        /// </summary>
        const double WIDTH_VIEW_SETTINGS_PAGE_MINIMUM = 322;

        #endregion

        #region member variables

        /// <summary>
        /// Taken from DataContext in OnLoaded and stays null until a TabComputerList context is
        /// loaded, so most handlers check it before use.
        /// </summary>
        private TabComputerList _dataContext = null;

        /// <summary>
        /// Filled by InitIcons. An entry is null when its resource exists but is not a
        /// DrawingImage, because of the `as` cast.
        /// </summary>
        private DrawingImage[] _icons;

        /// <summary>
        /// Moves the banner forward one page per tick while GridAds is visible. RefreshBanner
        /// starts and stops it, and the previous/next buttons restart it.
        /// </summary>
        private DispatcherTimer _bannerTimer;

        /// <summary>
        /// Gets every preview key down/up from this control, so it can match the Ctrl+F combination
        /// registered in OnLoaded.
        /// </summary>
        private KbdInput3Handler _kbdInput3Handler = new KbdInput3Handler();

        /// <summary>
        /// Value in milliseconds used in two places: as the minimum gap between idle-tick resets in
        /// WndProc, and as the delay before a disconnected streamer is queried again in
        /// UpdateSrsConnected.
        /// </summary>
        private const int TIMESPAN_RESET_IDLE_COOLING = 5000; // 5 seconds

        /// <summary>
        /// Raw Win32 message and key codes that WndProc compares against.
        /// </summary>
        private const int WM_KEYDOWN = 0x0100;

        private const int WM_MOUSEMOVE = 0x0200;

        private const int VK_F5 = 0x74;

        /// <summary>
        /// Environment.TickCount at the last idle reset. WndProc compares each input message
        /// against it.
        /// </summary>
        private int _tickLastInputAction = 0;

        /// <summary>
        /// The window source that WndProc is currently attached to. OnLoaded compares against it,
        /// so a reload in the same window does not add a second hook, and a move to another window
        /// removes the old hook first.
        /// </summary>
        private HwndSource _hookedSource = null;

        /// <summary>
        /// Window handle that AddClipboardFormatListener last succeeded for. It is stored only on
        /// success, so a later load retries after a failure and skips a window that is already
        /// registered.
        /// </summary>
        private IntPtr _clipboardListenerHandle = IntPtr.Zero;

        /// <summary>
        /// Loaded can fire more than once, so this flag keeps the Ctrl+F hotkey from being
        /// registered again.
        /// </summary>
        private bool _searchHotkeyAdded = false;

        private bool _isSidePaneCollapsed = true;

        /// <summary>
        /// A single animation serves both side panes. ShowSidePane and ResizeSidePane overwrite
        /// From and To before each BeginAnimation, so the last call decides the values.
        /// </summary>
        private DoubleAnimation _sidePaneAnimation = new DoubleAnimation();

        /// <summary>
        /// _sidePaneWidth2 is the view settings width. _sidePaneWidth3 is the gear width, which
        /// Grid_SizeChanged switches between 407 and 322 and which also records which side of that
        /// limit the grid is on.
        /// </summary>
        private double _sidePaneWidth1, _sidePaneWidth2, _sidePaneWidth3;

        //数组的每一行，分别对应不同窗口显示状态
        private List<double[]> _moreActionWidthThresholds = new List<double[]>(
            new double[][]
            {
                new double[] { 510,  560,  620,  650,  660 },
                new double[] { 480,  540,  590,  625,  630 }
            });

        /// <summary>
        /// Matches _moreActionWidthThresholds row for row and index for index. RelayoutMenuItems
        /// takes the first threshold the width is below and uses the percentage at the same index.
        /// A width at or above the last threshold gives 0. Example, row 0 with width 600: it is not
        /// below 510 or 560 but is below 620, so the result is 85.
        /// </summary>
        private List<int[]> _moreActionMenuProportion = new List<int[]>(
            new int[][]
            {
                new int[] { 100, 92, 85, 68, 17 },
                new int[] { 100, 92, 85, 68, 17 }
            });

        /// <summary>
        /// Only used when the more-actions percentage is 100, which means the width is already
        /// under 510 (row 0) or 480 (row 1). Example: width 420 is not below 365, 400, 407 or 415
        /// but is below 455, so index 4 gives 67.
        /// </summary>
        private double[] _morePageWidthThresholds = new double[] { 365, 400, 407, 415, 455, 460 };

        /// <summary>
        /// Percentages for the more-page menu, matched index for index with
        /// _morePageWidthThresholds. A width at or above 460 leaves the percentage at 0.
        /// </summary>
        private int[] _morePageMenuProportion = new int[] { 100, 67, 50, 100, 67, 50 };

        #endregion

        #region constructor

        /// <summary>
        /// Only builds the visuals, the icons and the timer here. Work that needs the data context
        /// or a window handle waits for OnLoaded, because neither is available before the control
        /// is in a window.
        /// </summary>
        public PageComputerList()
        {
            InitializeComponent();

            InitIcons();

            // RefreshBanner treats a null banner context as "needs reload". Clearing it here makes
            // the first banner refresh show GridAds and start the timer.
            GridAds.DataContext = null;

            // The timer is created stopped. RefreshBanner starts it only when there are banner
            // pages.
            _bannerTimer = new DispatcherTimer();
            _bannerTimer.Interval = TimeSpan.FromSeconds(60);
            _bannerTimer.Tick += OnBannerTimer;

            Loaded += OnLoaded;
            PreviewKeyDown += OnPreviewKeyDown;
            PreviewKeyUp += OnPreviewKeyUp;            
        }

        /// <summary>
        /// FindResource searches the application resources and throws if a key is missing. The
        /// array order has to match IconIndex.
        /// </summary>
        private void InitIcons()
        {
            _icons = new DrawingImage[]
            {
                Application.Current.FindResource("icon_main_nav_remote") as DrawingImage,
                Application.Current.FindResource("icon_main_nav_remote_highlight") as DrawingImage,
                Application.Current.FindResource("icon_main_nav_schedule") as DrawingImage,
                Application.Current.FindResource("icon_main_nav_schedule_highlight") as DrawingImage
            };
        }
        #endregion

        #region ILogSource

        /// <summary>
        /// Module tag passed to every CLogger call in this class.
        /// </summary>
        public string ModuleName { get { return "PageComputerList"; } }

        #endregion

        #region on page loaded

        /// <summary>
        /// Loaded can fire several times, for example when the control re-enters the visual tree,
        /// so each global step here is guarded against repeating. Order matters: the callbacks and
        /// column config are set before the sort command is sent, and the background task is told
        /// the page is loaded only after those steps.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // If DataContext is not a TabComputerList, the previous _dataContext is kept. On a
            // first load it stays null and every context-dependent step below is skipped.
            if (this.DataContext is TabComputerList dataContext)
            {
                _dataContext = dataContext;
            }

            CLogger.LOG_INFO(ModuleName, $"thread Id: {System.Threading.Thread.CurrentThread.ManagedThreadId}");

            // InitSidePaneAnimation removes the Completed handler before adding it, so repeated
            // loads do not stack handlers.
            InitSidePaneAnimation();

            if (_dataContext != null)
            {
                // global inits

                if (PresentationSource.FromVisual(this) is HwndSource windowSource && windowSource.Handle != _clipboardListenerHandle)
                {
                    // Registers the hosting window for WM_CLIPBOARDUPDATE, which WndProc then
                    // forwards to the DashboardTask.
                    if (!Win32.AddClipboardFormatListener(windowSource.Handle))
                    {
                        CLogger.LOG_ERR(ModuleName, $"AddClipboardFormatListener failed.0x{windowSource.Handle:X8}");
                    }
                    else
                    {
                        _clipboardListenerHandle = windowSource.Handle;
                    }
                }

                // data context assignments

                if (_dataContext.OnRefreshList == null)
                {
                    // Each callback is assigned only when it is null, so the first page instance
                    // that loads into a given context keeps ownership of it.
                    _dataContext.OnRefreshList = RefreshList;
                }

                if (_dataContext.OnShowSettings == null)
                {
                    _dataContext.OnShowSettings = ShowSidePane;
                }

                if (_dataContext.OnShowSingleColumnView == null)
                {
                    _dataContext.OnShowSingleColumnView = ShowSingleColumnView;
                }

                if (_dataContext.OnUpdateSrsConnected == null)
                {
                    _dataContext.OnUpdateSrsConnected = UpdateSrsConnected;
                }

                if (_dataContext.OnLoadingAnimation == null)
                {
                    _dataContext.OnLoadingAnimation = RefreshAnimation;
                }

                if (_dataContext.OnShowEmptyList == null)
                {
                    _dataContext.OnShowEmptyList = ShowEmptyList;
                }

                if (_dataContext.OnBindingGearSettings == null)
                {
                    _dataContext.OnBindingGearSettings = BindGearSettings;
                }

                if (_dataContext.OnRefreshBanner == null)
                {
                    _dataContext.OnRefreshBanner = RefreshBanner;
                }

                if (_dataContext.OnRefreshPopMessage == null)
                {
                    _dataContext.OnRefreshPopMessage = RefreshPopMessage;
                }

                if (_dataContext.OnClickViewSettings == null)
                {
                    _dataContext.OnClickViewSettings = ClickViewSettings;
                }

                if (_dataContext.OnExportColumnsInOrder == null)
                {
                    _dataContext.OnExportColumnsInOrder = ExportColumnsInOrder;
                }

                if (_dataContext.OnApplyColumnsOrder == null)
                {
                    _dataContext.OnApplyColumnsOrder = ApplyColumnsOrder;
                }

                // Unlike the other callbacks, the theme refresh is reassigned on every load, so it
                // always points at the latest loaded page.
                _dataContext.OnThemeRefresh = RefreshTheme;

                if (_dataContext.OnGroupOp == null)
                {
                    _dataContext.OnGroupOp = GroupOperation;
                }
                if (_dataContext.OnUpdateHeaderSortIcon == null)
                {
                    _dataContext.OnUpdateHeaderSortIcon = UpdateListHeaderSortIcon;
                }

                if (_dataContext.OnChangeGroupView == null)
                {
                    _dataContext.OnChangeGroupView = ChangeGroupView;
                }

                // The null-conditional means that with no SessionData, ApplyColumnConfig receives
                // null.
                _dataContext.ApplyColumnConfig(_dataContext.SessionData?.Preference.SrsViewConfig);
            }

            // 绑定列表控件的消息响应
            lvGroup.GroupClickHandler = OnGroupClick;
            // List event handlers are reassigned on every load. Assignment replaces the handler,
            // so nothing stacks.
            lvGroup.FavoriteClickHandler = OnFavoriteClick;
            lvGroup.CustomSortHandler = OnCustomSortHeaderClick;

            // Lets the schedule grouping ask this page for schedule names. The names are resolved
            // through the DashboardTask in GetScheduleNamesById.
            lvGroup.ScheduleAccessGroupDescription.GetScheduleNamesById = GetScheduleNamesById;

            // 重新根据宽度设置菜单

            RelayoutMenuItems(ActualWidth);

            // 表头排序,用 _dataContext 中的 SortDescriptions 来设置表头的排序状态
            //  但只支持单级排序（Column1），如果是两级排序的话，只取设置的第一级排序

            if (_dataContext != null)
            {
                // Defaults to Name ascending when neither sort key is present. Column1 takes
                // priority over Column2, so with both set only Column1 is applied.
                var sci = TabComputerList.SortingColumnIndex.Name;
                var sortDir = System.ComponentModel.ListSortDirection.Ascending;

                if (_dataContext.SortDescriptions.TryGetValue(TabComputerList.SortingKey.Column1, out SortDescription desc1))
                {
                    sci = _dataContext.FromPropertyName(desc1.PropertyName);
                    sortDir = desc1.Direction;
                }
                else if (_dataContext.SortDescriptions.TryGetValue(TabComputerList.SortingKey.Column2, out SortDescription desc2))
                {
                    sci = _dataContext.FromPropertyName(desc2.PropertyName);
                    sortDir = desc2.Direction;
                }

                // Sends the sort through the same SortBy command a header click uses, so the list
                // and the data context agree on the current order.
                OnCustomSortHeaderClick(sci, sortDir);
            }
            {
                //解锁此页面
                (_dataContext?.BackgroundTask as Flows.IDataBindingNotification)?.OnPageLoaded(_dataContext);
            }

            // HwndSource.FromVisual gives the window this control is hosted in. The hook moves
            // only when that window changes.
            var hwndSource = (HwndSource)HwndSource.FromVisual(this);
            if (hwndSource != _hookedSource)
            {
                _hookedSource?.RemoveHook(WndProc);
                hwndSource.AddHook(WndProc);
                _hookedSource = hwndSource;
            }

            var window = Window.GetWindow(this);

            // Puts keyboard focus on the parent window, so key messages reach the hooked window
            // procedure.
            common.Utilities.UIOperation.FocusOnParentWindow(this, null);

            // 初始化搜索建议
            TextBoxSearch.BackgroundTips = $"{solmetix.Properties.Resources.IDS_SEARCH_TOOLTIP} (Ctrl + F)";
            // The hotkey's action focuses TextBoxSearch through the same helper ShowEmptyList
            // uses.
            if (!_searchHotkeyAdded)
            {
                _searchHotkeyAdded = true;
                _kbdInput3Handler.AddHotkey(new List<Key>() { Key.LeftCtrl, Key.F }, () => { common.Utilities.UIOperation.FocusOnUIElement(TextBoxSearch, 10); });
            }

            return;
        }
        
        /// <summary>
        /// Always returns IntPtr.Zero. Only `handled` changes per message. Key and mouse messages
        /// keep the local idle timer fresh, at most once every 5 seconds. F5 key-down is taken over
        /// to run a refresh, and clipboard updates are passed to the background task. Every other
        /// message goes through untouched.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            IntPtr result = IntPtr.Zero;

            // 监听以下 windows 消息，重置本端的用户空闲时间值，以达到在不打断客户端->SRS的控制（这会影响控制端的用户空闲时间）
            //  的情况下，仍可以使本端保持活跃态。

            // WM_KEYDOWN  WM_KEYUP  WM_MOUSEMOVE

            switch (msg)
            {
                case WM_KEYDOWN:
                case Win32.WM_KEYUP:
                case WM_MOUSEMOVE:
                    {
                        // ignore this window message
                        handled = false;

                        // query IdleTimeChange
                        var tickCurrent = Environment.TickCount;

                        // Example: last reset at tick 10000. A message at 14000 gives a gap of
                        // 4000, so no reset. A message at 15001 gives 5001, which resets the tick
                        // and stores 15001.
                        if (tickCurrent - _tickLastInputAction > TIMESPAN_RESET_IDLE_COOLING)
                        {
                            _tickLastInputAction = tickCurrent;

                            // reset the user idle tick
                            _dataContext?.CommandAction.Execute(@"ResetUserIdleTick");
                        }

                        // handling f5 refresh
                        if (msg == WM_KEYDOWN && (int)wParam == VK_F5)
                        {
                            // Marking F5 handled keeps it from being processed further.
                            handled = true;

                            if (_dataContext != null)
                            {
                                // The visibility check waits for the dispatcher. RefreshAnimation
                                // hides ButtonRefresh while loading, so F5 cannot start a second
                                // refresh while one is running.
                                Dispatcher.BeginInvoke((Action)(() =>
                                {
                                    if (ButtonRefresh.Visibility == Visibility.Visible)
                                    {
                                        _dataContext.CommandAction.Execute("Refresh");
                                    }
                                }));
                            }
                        }

                        break;
                    }

                // Clipboard changes are only forwarded. AsyncHelper runs the forwarding so the
                // window procedure returns at once.
                case Win32.WM_CLIPBOARDUPDATE:
                    {
                        handled = true;

                        CLogger.LOG_DEBUG(ModuleName, $"Clipboard changed.");

                        // notify background task
                        AsyncHelper.RunAsync(() =>
                        {
                            CLogger.LOG_DEBUG(ModuleName, $"Notify clipboard changed");

                            // nothing to do with ui element
                            if (_dataContext?.BackgroundTask is DashboardTask task)
                            {
                                task.ProcCBUpdate();
                            }
                        });
                        break;
                    }

                default:
                    break;
            }

            return result;
        }

        /// <summary>
        /// `true` marks a key press. OnPreviewKeyUp sends `false`, which lets the handler track
        /// which keys are currently down.
        /// </summary>
        private void OnPreviewKeyDown(object sender, KeyEventArgs args)
        {
            _kbdInput3Handler.KeyProc(args.Key, true);
        }

        private void OnPreviewKeyUp(object sender, KeyEventArgs args)
        {
            _kbdInput3Handler.KeyProc(args.Key, false);
        }

        #endregion

        #region list refresh

        /// <summary>
        /// Rebuilds the whole list, but only when the background task is a DashboardTask. Otherwise
        /// it does nothing. The source is detached first so items are added without view updates.
        /// Group placeholders are created next, then each page of streamer records is turned into
        /// items. The work that touches controls (reattach, counts, empty panel, menu, animation
        /// stop) is pushed as one UI event at the end.
        /// </summary>
        private void RefreshList()
        {
            if (_dataContext?.BackgroundTask is DashboardTask task)
            {
                _dataContext.DetachSource();

                var groupName = string.Empty;
                var scheduleIds = new List<int>();
                var groupIds = new List<int>();
                var showDiagnosticTool = _dataContext.SessionData?.Preference.ShowDiagnosticTool ?? false;
                // Collects the final UI step, which is pushed once every item has been added.
                var uiEvents = new common.Utilities.SequentialUIEvents(this);
                // Maps GroupKeyName to the number of online items added to that group, for
                // SetSreamerOnlineCount.
                var onlineCntMap = new Dictionary<string, int>();

                CLogger.LOG_DEBUG(ModuleName, "add srs ++");

                // rds uuid -> (total count, available count)
                var rdsCounts = new Dictionary<string, (int, int)>();
                // Size of each batch. The first GetStreamerInfo call passes true and later calls
                // pass false. The loop ends when a batch comes back empty.
                var pageSize = 500;

                if (_dataContext.IsScheduleAccessMode)
                {
                    // GroupBy on Id followed by taking the keys gives each schedule id once. Ids
                    // without a value are skipped below.
                    var ids = task.ClientDataObj.ScheduleList.Dictionary.Values
                        .GroupBy(sch => sch.Id)
                        .Select(g => g.Key);

                    foreach (var id in ids)
                    {
                        if (!id.HasValue)
                        {
                            continue;
                        }

                        if (task.ClientDataObj.GetScheduleNamesByScheduleId(id.Value, out var names))
                        {
                            foreach (var name in names)
                            {
                                _dataContext.AddDummyGroup(name.Item1, name.Item2, name.Item3, true);
                            }
                        }
                        else
                        {
                            CLogger.LOG_ERR(ModuleName, $" found no schedule records(id:{id})");
                        }
                    }
                }
                else if (task.ClientDataObj.TagList.Count() > 0)
                {
                    foreach (var tag in task.ClientDataObj.TagList.Dictionary.Values)
                    {
                        _dataContext.AddDummyGroup(
                            (ulong)tag.Id.GetValueOrDefault(),
                            tag.Name ?? "Default",
                            tag.ConnectionPool.GetValueOrDefault() == 1,
                            StreamerDetails.DefaultGroupExpandedState);
                    }

                    _dataContext.AddDummyGroup(0, "Default", false, true);
                }

                var servers = task.ClientDataObj.GetStreamerInfo(pageSize, true);
                var diagnosticToolSet = false;

                while (servers.Count() > 0)
                {
                    foreach (var srs in servers)
                    {
                        var isConnectionPool = false;
                        // A record counts as a favorite only when its DevUUID is in FavoriteSrs
                        // with a value above 0.
                        var isFavorite = task.ClientDataObj.FavoriteSrs.ContainsKey(srs.DevUUID) && task.ClientDataObj.FavoriteSrs[srs.DevUUID] > 0;
                        var expanded = true;

                        // Reset for every record. A record with no tag, or with a tag id not in
                        // TagList, stays in Default and is not a connection pool.
                        groupName = "Default";

                        if (srs.TagId.HasValue && task.ClientDataObj.TagList.TryGetValue(srs.TagId.Value, out var srsTag))
                        {
                            groupName = srsTag.Name ?? "Default";
                            isConnectionPool = srsTag.ConnectionPool.GetValueOrDefault() == 1;
                        }

                        var addItem = true;
                        var isRds = !string.IsNullOrEmpty(srs.RdsUuid);
                        string uuid;

                        // All records sharing an RdsUuid become one item keyed by that RdsUuid.
                        // Only the first record is added, and later ones only update the counts.
                        // Example: three records, one online and free, one online and connected,
                        // one offline. The result is (3, 1) and one item.
                        if (isRds)
                        {
                            uuid = srs.RdsUuid;

                            // A pool member counts as available only when it is online and not
                            // connected.
                            var available = (srs.Online && !srs.Connected) ? 1 : 0;

                            if (rdsCounts.ContainsKey(uuid))
                            {
                                rdsCounts[uuid] = (rdsCounts[uuid].Item1 + 1, rdsCounts[uuid].Item2 + available);
                                addItem = false;
                            }
                            else
                            {
                                rdsCounts.Add(uuid, (1, available));
                            }
                        }
                        else
                        {
                            uuid = srs.DevUUID;
                        }

                        if (!addItem)
                        {
                            continue;
                        }

                        scheduleIds.Clear();
                        scheduleIds.AddRange(srs.ScheduleIds);

                        groupIds.Clear();
                        // In schedule mode the record is added once for each of its schedule ids,
                        // so it appears under every schedule. Otherwise there is a single pass,
                        // and the 0 is never used as an id.
                        if (_dataContext.IsScheduleAccessMode)
                        {
                            groupIds.AddRange(srs.ScheduleIds);
                        }
                        else
                        {
                            groupIds.Add(0);
                        }

                        foreach (var groupId in groupIds)
                        {
                            var groups = new List<(ulong, string, bool, bool)>();

                            if (_dataContext.IsScheduleAccessMode)
                            {
                                // A failed lookup is only logged. The names from the call are
                                // still iterated.
                                if (!task.ClientDataObj.GetScheduleNamesByScheduleId(groupId, out var names))
                                {
                                    CLogger.LOG_ERR(ModuleName, $" found no schedule records({groupId})");
                                }

                                foreach (var schedule in names)
                                {
                                    // The expanded state is looked up by the schedule's id text
                                    // and recorded under the schedule's name.
                                    expanded = GetGroupExpandedState(schedule.Item1.ToString());

                                    groups.Add((schedule.Item1, schedule.Item2, schedule.Item3, expanded));
                                    StreamerDetails.StreamerGroupExpandState.AddOrUpdate(schedule.Item2, (schedule.Item1, expanded));
                                }
                            }
                            else
                            {
                                // In tag mode the key is the tag id text, "0" for records with no
                                // tag. The state is recorded under the group name.
                                expanded = GetGroupExpandedState(srs.TagId.GetValueOrDefault().ToString());

                                var group = ((ulong)srs.TagId.GetValueOrDefault(), groupName, isConnectionPool, expanded);
                                groups.Add(group);
                                StreamerDetails.StreamerGroupExpandState.AddOrUpdate(groupName, (group.Item1, group.Item4));
                            }

                            foreach (var group in groups)
                            {
                                var logon = srs.OSLogonInformation;

                                // In schedule mode the group tuple supplies the schedule's id,
                                // name, flag and expanded state, while groupName still holds the
                                // tag name. In tag mode both come from the tag.
                                var streamer = _dataContext.AddStreamer(
                                    srs.Name,
                                    srs.HostName,
                                    srs.OS.GetValueOrDefault(),
                                    srs.SrsType.GetValueOrDefault(),
                                    srs.PublicIP,
                                    srs.PrivateIP,
                                    srs.Version,
                                    uuid,
                                    srs.Online,
                                    srs.Connected,
                                    logon?.Domain,
                                    logon?.User,
                                    logon?.LogonNow,
                                    (uint)srs.AccessPermission.GetValueOrDefault(),
                                    srs.Note,
                                    group.Item3,
                                    isFavorite,
                                    groupName,
                                    group.Item1,
                                    group.Item4,
                                    group.Item2,
                                    isRds,
                                    scheduleIds,
                                    lvGroup.ScheduleAccessMode,
                                    srs.CapabilityHex,
                                    showDiagnosticTool,
                                    _dataContext.ViewSettings?.CompactView ?? false,
                                    false,
                                    false,
                                    srs.ID.GetValueOrDefault());

                                if (!diagnosticToolSet)
                                {
                                    diagnosticToolSet = true;
                                    streamer.ShowDiagnosticTool = showDiagnosticTool ? Visibility.Visible : Visibility.Collapsed;
                                }

                                // Online items are counted per GroupKeyName. Example: two online
                                // items in group key "A" and one in "B" give A=2, B=1.
                                if (streamer != null && streamer.IsOnline)
                                {
                                    if (onlineCntMap.ContainsKey(streamer.GroupKeyName))
                                    {
                                        onlineCntMap[streamer.GroupKeyName]++;
                                    }
                                    else
                                    {
                                        onlineCntMap.Add(streamer.GroupKeyName, 1);
                                    }
                                }
                            }
                        }
                    }

                    // Next batch. Passing false continues from where the previous call stopped.
                    servers = task.ClientDataObj.GetStreamerInfo(pageSize, false);
                }

                // After every batch has been read, the totals go onto the single item whose UUID
                // equals the RdsUuid. A key with no matching item is skipped.
                if (rdsCounts.Count > 0)
                {
                    foreach (var key in rdsCounts.Keys)
                    {
                        var pool = _dataContext.CurrentStreamerCollection.TryFinding<StreamerDetails>(o => o.UUID == key, null);

                        if (pool != null)
                        {
                            pool.RdsCount = rdsCounts[key].Item1;
                            pool.RdsAvailableCount = rdsCounts[key].Item2;
                        }
                    }
                }

                // Recounts the real items, not the placeholder groups. ShowEmptyList later uses
                // RealCount to decide whether the list is empty.
                var count = _dataContext.VirtualStreamerCollection.RecountRealItems();

                CLogger.LOG_DEBUG(ModuleName, $"add srs -- {count}");

                _dataContext.ViewSettings.CommandAction.Execute("SingleColumnView");

                // The schedule flag must reach lvGroup before ChangeGroupView and AttachSource, so
                // the reattached view groups by the right mode. RefreshAnimation(false) comes last
                // and shows ButtonRefresh again, which lets F5 refresh.
                uiEvents.Push(() =>
                {
                    lvGroup.ScheduleAccessMode = _dataContext.IsScheduleAccessMode;

                    ChangeGroupView();

                    _dataContext.AttachSource();
                    _dataContext.SetSreamerOnlineCount(onlineCntMap, _dataContext.IsScheduleAccessMode);

                    _dataContext.ViewSettings?.CommandAction.Execute("ShowLogonUser");

                    ShowEmptyList(_dataContext.VirtualStreamerCollection.RealCount <= 0, false);

                    _dataContext.SetMainMenuDisplay(_dataContext.IsScheduleAccessMode ? 1 : 0, null);

                    RefreshAnimation(false);
                });
            }
        }

        /// <summary>
        /// GetOption returning 0 or more means a value was found. The value is read as an int, and
        /// anything above 0 means expanded. Example: a stored 0 means collapsed, and no stored
        /// entry gives DefaultGroupExpandedState. _dataContext must be non-null, which RefreshList
        /// guarantees.
        /// </summary>
        private bool GetGroupExpandedState(string groupKey)
        {
            if (_dataContext.SessionData != null &&
                _dataContext.SessionData.Preference.GetOption(SessionPreference.PreferenceOptionId.GroupExpandState, "", groupKey, out object value) >= 0)
            {
                return (int)value > 0;
            }

            return StreamerDetails.DefaultGroupExpandedState;
        }

        /// <summary>
        /// Updates every item with this UUID (in schedule mode there can be one per schedule). For
        /// RDS pools the available count moves by one: with 3 available, a connect gives 2 and a
        /// disconnect gives 4. Any exception is logged and not rethrown.
        /// </summary>
        public void UpdateSrsConnected(string srsUuid, bool isConnected)
        {
            try
            {
                if (_dataContext == null)
                {
                    return;
                }

                foreach (var srsInfo in _dataContext.VirtualStreamerCollection.FindStreamers(o => o.UUID == srsUuid, false))
                {
                    srsInfo.IsConnected = isConnected;

                    if (srsInfo.IsRdsPool)
                    {
                        if (isConnected)
                        {
                            srsInfo.RdsAvailableCount--;
                        }
                        else
                        {
                            srsInfo.RdsAvailableCount++;
                        }
                    }

                    if (!srsInfo.IsConnected && _dataContext?.BackgroundTask is DashboardTask)
                    {
                        // Five seconds after a disconnect, the streamer's info is queried again.
                        // The delay runs inside the async action, so this method does not wait for
                        // it.
                        AsyncHelper.RunAsync(new Action(async () =>
                        {
                            await Task.Delay(TIMESPAN_RESET_IDLE_COOLING);

                            _dataContext.QueryAndUpdateSrsInfo(srsInfo);
                        }));
                    }
                }
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to update srs:{srsUuid}, connected:{isConnected}, err:{e.HResult},{e.Message}");
            }
        }

        #endregion

        #region --- action helper ---

        /// <summary>
        /// Each missing prerequisite is logged and stops the method. Otherwise the message is
        /// sized, centred on the working area of the screen that holds the parent window, and shown
        /// by a separate process started with command-line arguments.
        /// </summary>
        public void RefreshPopMessage()
        {
            CLogger.LOG_INFO(ModuleName, $"Run RefreshPopMessage");

            if (_dataContext == null)
            {
                CLogger.LOG_INFO(ModuleName, $"_dataContext null");

                return;
            }

            if (_dataContext.PopMessageDataModel == null)
            {
                CLogger.LOG_INFO(ModuleName, $"PopMessageDataModel null");
                return;
            }

            if (_dataContext.ParentWindow == null)
            {
                CLogger.LOG_INFO(ModuleName, $"ParentWindow null");

                return;
            }

            var popMessageData = _dataContext.PopMessageDataModel;
            // Screen.FromHandle picks the monitor that contains the parent window's handle, so the
            // message appears on the same screen.
            var screen = System.Windows.Forms.Screen.FromHandle(new System.Windows.Interop.WindowInteropHelper(_dataContext.ParentWindow).Handle);

            var screenbounds = screen.Bounds;

            var size = popMessageData.GetDisplaySize();

            // center message dialog to parent tab window

            var top = screen.WorkingArea.Top + ((screen.WorkingArea.Height - size.Height) / 2);
            // Example: working area at Top 0 with Height 1040 and a message Height of 580 gives
            // top = 0 + (1040 - 580) / 2 = 230.
            var left = screen.WorkingArea.Left + ((screen.WorkingArea.Width - size.Width) / 2);

            // keep the link inside its quoted argument
            var linkUrl = popMessageData.LinkUrl?.Replace("\"", "%22");

            // The placement is appended to the link with `&pl=`, so it becomes one more query
            // parameter inside the quoted -uri value.
            var arguments = $"-target=ad -windowname=\"{StringSources.IDS_MAIN_TITLE}\" " +
                            $"-uri=\"{linkUrl}&pl={ NotificationPlacement.ComputerList }\" " +
                            $"-width={size.Width} -height={size.Height} " +
                            $"-top={top} -left={left} -hide " +
                            "-timeout=5 " +
                            $"-product=\"{Consts.DEFAULT_DVM_PROJECT_CODE}\" " +
                            $"-min-width=580 -min-height=580";

            SRProcess.Launch((uint)SRProcess.ProcessId.AdProcess, arguments);
        }

        /// <summary>
        /// Runs on the dispatcher. needReload is true only when the banner context was null
        /// beforehand: the first call, or after an empty banner cleared it. Only then is GridAds
        /// made visible and the timer started. Otherwise the context is just rebound, so a banner
        /// the user closed stays hidden.
        /// </summary>
        public void RefreshBanner()
        {
            Dispatcher.BeginInvoke((Action)(() =>
            {
                var needReload = GridAds.DataContext == null;

                // Clearing the context before setting it again makes bindings re-evaluate even
                // when BannerDataModel is the same instance.
                GridAds.DataContext = null;

                // set up banner datacontext and visibility
                if (_dataContext.BannerDataModel.SubPages.Count <= 0)
                {
                    GridAds.Visibility = Visibility.Collapsed;

                    _bannerTimer.Stop();
                }
                else
                {
                    GridAds.DataContext = _dataContext.BannerDataModel;

                    if (needReload)
                    {
                        GridAds.Visibility = Visibility.Visible;

                        _bannerTimer.Start();
                    }
                }
            }));
        }


        #endregion

        #region on button clicked

        /// <summary>
        /// The timer keeps ticking after the close button hides the banner, but pages only advance
        /// while GridAds is visible.
        /// </summary>
        private void OnBannerTimer(object sender, EventArgs e)
        {
            if (GridAds.GetValue(System.Windows.Controls.Grid.VisibilityProperty) is Visibility.Visible)
            {
                NextPage(true);
            }
        }

        private void OnButtonClick_ViewSettings(Object sender, RoutedEventArgs args)
        {
            ClickViewSettings();
        }

        private void OnButtonClick_Inbox(Object sender, RoutedEventArgs args)
        {
            _dataContext?.CommandAction.Execute(@"GotoInbox");
        }

        private void OnButtonClick_Sos(Object sender, RoutedEventArgs args)
        {
            _dataContext?.CommandAction.Execute(@"GotoSos");
        }

        private void OnButtonClick_ServiceDesk(Object sender, RoutedEventArgs args)
        {
            _dataContext?.CommandAction.Execute(@"UnderConstruction");
        }

        /// <summary>
        /// Clears the text, then runs the search with the empty string.
        /// </summary>
        private void OnButtonClick_ClearSearch(Object sender, RoutedEventArgs args)
        {
            TextBoxSearch.Text = string.Empty;
            ApplySearch();
        }

        #endregion

        #region side pane animations

        /// <summary>
        /// Sets the pane widths from the constants and gives the shared animation a 120 ms duration
        /// at 30 frames per second.
        /// </summary>
        private void InitSidePaneAnimation()
        {
            _sidePaneWidth1 = 0;
            _sidePaneWidth2 = WIDTH_VIEW_SETTINGS_PAGE_MINIMUM;
            _sidePaneWidth3 = WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE;

            // _sidePaneAnimation is a DoubleAnimation
            _sidePaneAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(120));
            _sidePaneAnimation.Completed -= SidePaneAnimation_Completed;
            _sidePaneAnimation.Completed += SidePaneAnimation_Completed;

            Timeline.SetDesiredFrameRate(_sidePaneAnimation, 30);
        }

        /// <summary>
        /// Opens the pane when its width is still NaN (never animated) or 10 or less (closed).
        /// Otherwise it closes it, so repeated clicks toggle it.
        /// </summary>
        private void ClickViewSettings()
        {
            var show = double.IsNaN(ViewSettingsCtrl.Width) || (ViewSettingsCtrl.Width <= 10);

            // 0: to view settings; 1: to gear settings
            ShowSidePane(show, 0);
        }

        private void SidePaneAnimation_Completed(object sender, EventArgs args)
        {
        }

        /// <summary>
        /// Target 1 animates the gear pane to _sidePaneWidth3, which is 407 or 322 depending on the
        /// grid width. Any other target uses the view settings width. Closing runs from that width
        /// down to 0.
        /// </summary>
        public void ShowSidePane(bool show, int target) // 0: to view settings; 1: to gear settings
        {
            var width = (target == 1) ? _sidePaneWidth3 : _sidePaneWidth2;

            if (show)
            {
                _sidePaneAnimation.From = 0;
                _sidePaneAnimation.To = width;
            }
            else
            {
                _sidePaneAnimation.From = width;
                _sidePaneAnimation.To = 0;
            }

            // GridSidePane is made visible only when opening. This method never collapses it.
            if (!0d.BeEqualTo(_sidePaneAnimation.To))
            {
                GridSidePane.Visibility = Visibility.Visible;
            }

            if (target == 1)
            {
                GearSettingsCtrl.BeginAnimation(System.Windows.FrameworkElement.WidthProperty, _sidePaneAnimation);
            }
            else
            {
                ViewSettingsCtrl.BeginAnimation(System.Windows.FrameworkElement.WidthProperty, _sidePaneAnimation);
            }
        }

        /// <summary>
        /// 0 shrinks the gear pane from 407 to 322 and 1 grows it back. Any other value replays
        /// whatever From and To the shared animation last had.
        /// </summary>
        private void ResizeSidePane(int itinerary)
        {
            switch (itinerary)
            {
                case 0:  //当窗口由大变小，越过宽度临界线变小时，将设置面板的宽度重新设置为小的值
                    _sidePaneAnimation.From = WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE;
                    _sidePaneAnimation.To = WIDTH_GEAR_PAGE_MINIMUM;
                    break;

                case 1: //当窗口由小变大，越过宽度临界线变大时，将设置面板的宽度重新设置为大的值
                    _sidePaneAnimation.From = WIDTH_GEAR_PAGE_MINIMUM;
                    _sidePaneAnimation.To = WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE;
                    break;

                default:
                    break;
            }
            GearSettingsCtrl.BeginAnimation(System.Windows.FrameworkElement.WidthProperty, _sidePaneAnimation);
        }

        #endregion

        #region col view
        public void ShowSingleColumnView(bool singleColumn)
        {
            lvGroup.ShowSingleColumnView(singleColumn);
        }

        #endregion

        #region real-time ui responses

        /// <summary>
        /// On every width change of the grid: relays out the toolbar menus, passes a wide flag
        /// (width 610 or more) to the main menu, stretches the first column in view 0, and switches
        /// the gear pane width when the grid crosses 407.
        /// </summary>
        private void Grid_SizeChanged(Object sender, SizeChangedEventArgs args)
        {
            if (sender is Grid grid)
            {
                // relayout main menu, filter menu and more menu
                RelayoutMenuItems(grid.ActualWidth);

                if (_dataContext != null)
                {
                    _dataContext.SetMainMenuDisplay((_dataContext.IsScheduleAccessMode == true) ? 1 : 0, grid.ActualWidth >= 610);


                    if (_dataContext.ViewSettings.SelectedView == 0)
                    {
                        _dataContext.SetFirstColumnAsWideAsWindow(grid.ActualWidth, lvGroup.IsVerticalScrollbarVisible);
                    }
                }

                // test if gear settings page/view settings page need to update
                if (grid.ActualWidth > WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE)
                {
                    if (_sidePaneWidth3 < WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE)
                    {
                        _sidePaneWidth3 = WIDTH_GEAR_PAGE_ABOUT_TO_MINIMIZE;
                        if (((Visibility)GridSidePane.GetValue(VisibilityProperty)).Equals(Visibility.Visible))
                        {
                            if (GearSettingsCtrl.ActualWidth > 1)
                            {
                                ResizeSidePane(1);
                            }
                        }
                    }
                }
                else
                {
                    if (_sidePaneWidth3 > WIDTH_GEAR_PAGE_MINIMUM)
                    {
                        _sidePaneWidth3 = WIDTH_GEAR_PAGE_MINIMUM;
                        if (((Visibility)GridSidePane.GetValue(VisibilityProperty)).Equals(Visibility.Visible))
                        {
                            if (GearSettingsCtrl.ActualWidth > 1)
                            {
                                ResizeSidePane(0);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs only when both menu linkers exist. Otherwise nothing changes, including the search
        /// box width. A LayoutModel with no matching threshold row falls back to row 0. The loop
        /// length comes from row 0, and both rows have five entries.
        /// </summary>
        private void RelayoutMenuItems(double width)
        {
            var layoutModel = 0;

            if (_dataContext != null)
            {
                layoutModel = (int)_dataContext.LayoutModel;
            }

            // more actions menu
            if (_dataContext?.MoreActionsMenuLinker != null)
            {
                // more page menu
                if (_dataContext?.MorePageMenuLinker != null)
                {
                    //下面为了修正一个 Bug：
                    //当窗口不显示 24h 之内刷新过的机器列表时，_moreActionWidthThresholds 和其它阈值数组相同，不会有问题，但当窗口显示 24h 之内刷新过的机器列表时，_moreActionWidthThresholds 对应的阈值数组会和其它的阈值数组不同，但原来的计算非空时的外接菜单占据百分比的代码通用于被赋值时的阈值数组为 _morePageWidthThresholds 的时候，当被赋值的阈值数组是当窗口显示 24h 之内刷新过的机器列表时的阈值数组时，计算就有误，因此引入下面的代码来修正
                    var targetWidthThresholds = _moreActionWidthThresholds;
                    var targetMenuProportion = _moreActionMenuProportion;
                    if (layoutModel >= _moreActionWidthThresholds.Count)
                    {
                        layoutModel = 0;
                    }
                    var percent = 0;

                    for (int i = 0; i < targetWidthThresholds[0].Length; i++)
                    {
                        if (width < targetWidthThresholds[layoutModel][i])
                        {
                            percent = targetMenuProportion[layoutModel][i];
                            break;
                        }
                    }

                    // Example, row 1 with width 500: not below 480, but below 540, so the
                    // percentage is 92. That is not above 99, so the more-page percentage stays 0.
                    _dataContext.MoreActionsMenuLinker.Percentage = percent;
                    var pMorePage = 0;

                    // Example, row 0 with width 390: below 510, so the percentage is 100. The
                    // more-page check finds 390 not below 365 but below 400, which gives 67.
                    if (percent > 99)
                    {
                        for (int i = 0; i < _morePageWidthThresholds.Length; i++)
                        {
                            if (width < _morePageWidthThresholds[i])
                            {
                                pMorePage = _morePageMenuProportion[i];
                                break;
                            }
                        }
                    }

                    _dataContext.MorePageMenuLinker.Percentage = pMorePage;

                    // Width bands for the search box: above 407 gives 200, 336 to 407 gives 150,
                    // anything smaller gives 132.
                    if (width > 407)
                    {
                        BorderSearch.Width = 200;
                    }
                    else if (width > 335)
                    {
                        BorderSearch.Width = 150;
                    }
                    else
                    {
                        BorderSearch.Width = 132;
                    }
                }
            }
        }

        /// <summary>
        /// Enter starts a search only when the key comes from the control named TextBoxSearch.
        /// </summary>
        private void TextBoxSearch_KeyDown(object sender, KeyEventArgs args)
        {
            if (args.Key == Key.Return && args.IsDown)
            {
                if (sender is TextBoxWithBgTips box && box.Name == "TextBoxSearch")
                {
                    // start filtering
                    ApplySearch();
                }
            }
        }

        private void ButtonMaintance_Click(Object sender, RoutedEventArgs args)
        {
            _dataContext?.ShowInbox();
        }

        private void ButtonRefresh_Click(Object sender, RoutedEventArgs args)
        {
            _dataContext?.CommandAction.Execute(@"Refresh");
        }

        /// <summary>
        /// CommandAction takes one string, so the command name and its argument are joined with a
        /// double backtick. Example: group "Lab" gives "ConnectionPool``Lab".
        /// </summary>
        private void OnGroupClick(string groupName)
        {
            if (_dataContext == null)
            {
                CLogger.LOG_ERR(ModuleName, $" null context, cannot handle group '{groupName}'");

                return;
            }

            // group name is placed in queue
            var cmd = $"{ @"ConnectionPool"}``{groupName}";

            // command Line action doesn't accept param
            _dataContext.CommandAction.Execute(cmd);
        }

        /// <summary>
        /// Example: UUID "abc" marked as favorite gives "UserPreference``abc``1". Unmarking sends
        /// 0.
        /// </summary>
        private void OnFavoriteClick(string srsUuid, bool isFavorite)
        {
            if (_dataContext != null)
            {
                // group name is placed in queue
                var cmd = $"{@"UserPreference"}" +
                        "``" +
                        $"{srsUuid}" +
                        "``" +
                        $"{(isFavorite ? 1 : 0)}";

                // command Line action doesn't accept param
                _dataContext.CommandAction.Execute(cmd);
            }
        }

        /// <summary>
        /// Both values are sent as integers. For ListSortDirection, Ascending is 0 and Descending
        /// is 1, so a descending sort ends in "``1".
        /// </summary>
        private void OnCustomSortHeaderClick(TabComputerList.SortingColumnIndex sci, ListSortDirection sortDir)
        {
            if (_dataContext != null)
            {
                // column 0..max, direction 0-asc, other-desc
                _dataContext.CommandAction.Execute($@"SortBy``{(int)sci}``{(int)sortDir}");
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, $" tab is null");
            }
        }

        private void UpdateListHeaderSortIcon(TabComputerList.SortingColumnIndex sci, ListSortDirection sortDir)
        {
            lvGroup.UpdateHeaderSortIcon(sci, sortDir);
        }

        /// <summary>
        /// Returns an empty list when there is no DashboardTask or the lookup fails.
        /// </summary>
        private List<(string, bool)> GetScheduleNamesById(int id)
        {
            var names = new List<(string, bool)>();

            if (_dataContext?.BackgroundTask is DashboardTask task && task.GetScheduleNamesById(id, out var val))
            {
                names = val;
            }

            return names;
        }

        #endregion

        #region recommendation

        /// <summary>
        /// Stopping and starting the timer restarts its 60-second interval, so an automatic advance
        /// does not follow right after a manual one.
        /// </summary>
        private void ButtonNextItem_Click(Object sender, RoutedEventArgs args)
        {
            _bannerTimer.Stop();
            {
                NextPage(true);
            }
            _bannerTimer.Start();
        }

        private void ButtonPreviousItem_Click(Object sender, RoutedEventArgs args)
        {
            _bannerTimer.Stop();
            {
                NextPage(false);
            }
            _bannerTimer.Start();
        }

        /// <summary>
        /// Only hides the grid. The timer keeps running, and RefreshBanner does not show the grid
        /// again while its context is set.
        /// </summary>
        private void ButtonAdsClose_Click(Object sender, RoutedEventArgs args)
        {
            GridAds.Visibility = Visibility.Collapsed;
        }

        #endregion

        #region thme

        /// <summary>
        /// Runs on the dispatcher. It reads the new border colour from application resources and
        /// refreshes the default view of ItemsView, so item bindings re-evaluate. It then asks the
        /// data context to redraw menu and device icons and calls the gear page's own theme
        /// callback if one is set.
        /// </summary>
        private void RefreshTheme()
        {
            if (_dataContext == null)
            {
                return;
            }

            // update frequent refresh element
            Dispatcher.BeginInvoke((Action)(() =>
            {
                var borderColor = (Color)Application.Current.Resources["ComputerList.Edit.Border"];

                TextBoxSearch.BorderBrushColor = new SolidColorBrush(borderColor);

                // bind old data for going
                System.Windows.Data.CollectionViewSource.GetDefaultView(_dataContext.ItemsView)?.Refresh();

                // menu icons
                _dataContext.InvalidateMenuIcons();

                // device icon
                _dataContext.InvalidateDeviceIcon();

                // gear page header
                _dataContext.GearSettings?.OnThemeRefresh?.Invoke();

            }));
        }
        #endregion

        #region on refresh animation

        /// <summary>
        /// The refresh button and the spinner are never visible together. Because WndProc checks
        /// ButtonRefresh's visibility, F5 does nothing while the spinner plays.
        /// </summary>
        public void RefreshAnimation(bool play)
        {
            if (play)
            {
                ButtonRefresh.Visibility = Visibility.Collapsed;

                LoadingControl.Visibility = Visibility.Visible;
                LoadingControl.Start();
            }
            else
            {
                ButtonRefresh.Visibility = Visibility.Visible;

                LoadingControl.Visibility = Visibility.Collapsed;
                LoadingControl.Stop();
            }
        }
        #endregion
        
        #region other action handler
        private void ButtonAddSrs_Click(Object sender, RoutedEventArgs args)
        {
            // command Line action doesn't accept param
            _dataContext?.CommandAction.Execute("AddNewSrs");
        }

        /// <summary>
        /// The `loading` flag controls the full-page spinner separately from `show`. needAdvice is
        /// true when there is no DashboardTask, or when the relevant URL is empty: the calendar URL
        /// in schedule mode, the first item of GetOobeLink otherwise. Hiding the empty panel puts
        /// focus back on the search box.
        /// </summary>
        private void ShowEmptyList(bool show, bool loading)
        {
            var needAdvice = false;
            if (_dataContext?.BackgroundTask is DashboardTask task)
            {
                var boardUrl = string.Empty;
                if (lvGroup.ScheduleAccessMode)
                {
                    boardUrl = _dataContext.SessionData.PolicySrc?.UIControl?.MyCalendarUrl;
                }
                else
                {
                    boardUrl = task.ClientDataObj.GetOobeLink().Item1;
                }

                if (string.IsNullOrEmpty(boardUrl))
                {
                    needAdvice = true;
                }
            }
            else
            {
                needAdvice = true;
            }

            if (loading)
            {
                LoadingControlEntirePage.Start();
                GridEntirePageLoading.Visibility = Visibility.Visible;
            }
            else
            {
                GridEntirePageLoading.Visibility = Visibility.Collapsed;
                LoadingControlEntirePage.Stop();
            }

            if (show)
            {
                if (lvGroup.ScheduleAccessMode)
                {
                    emptySchedule.ShowAddNewButton(HasMyCalendarUrl());
                    emptySchedule.Visibility = Visibility.Visible;
                    emptyList.Visibility = Visibility.Collapsed;
                }
                else
                {
                    // Outside schedule mode, the add button appears only when a link was found.
                    // The schedule panel instead checks HasMyCalendarUrl directly.
                    emptyList.ShowAddNewButton(needAdvice == false);
                    emptyList.Visibility = Visibility.Visible;
                    emptySchedule.Visibility = Visibility.Collapsed;
                }
                
                BorderEmptyList.Visibility = Visibility.Visible;
            }
            else
            {
                BorderEmptyList.Visibility = Visibility.Collapsed;

                // focus on TextBoxSearch
                common.Utilities.UIOperation.FocusOnUIElement(TextBoxSearch, 10);
            }
        }

        private void ButtonAddMyCalendar_Click(Object sender, RoutedEventArgs args)
        {
            // command Line action doesn't accept param
            _dataContext?.CommandAction.Execute("AddMyCalendar");
        }

        /// <summary>
        /// The button's current icon is compared by reference with the resources to find the
        /// current state. When it shows icon_action_row_collapse (held in vexpand), a click
        /// collapses all groups and switches to the expand icon. Any other icon expands all groups.
        /// </summary>
        private void CollapsedButton_Click(Object sender, RoutedEventArgs args)
        {
            var vexpand = this.FindResource("icon_action_row_collapse") as DrawingImage;
            var vcollapse = this.FindResource("icon_action_row_expand") as DrawingImage;

            if (sender is IconButton btn)
            {
                if (btn.Source == vexpand)
                {
                    btn.Source = vcollapse;
                    btn.ToolTip = solmetix.Properties.Resources.IDS_MENU_VIEW_EXPAND_ALL;

                    lvGroup.ExpandGroups(string.Empty, false);
                }
                else
                {
                    btn.Source = vexpand;
                    btn.ToolTip = solmetix.Properties.Resources.IDS_MENU_VIEW_COLLAPSE_ALL;

                    lvGroup.ExpandGroups(string.Empty, true);
                }
            }
        }

        private void GroupOperation(bool expand)
        {
            lvGroup.ExpandGroups(string.Empty, expand);
        }

        /// <summary>
        /// AdvancePage moves one page forward or back and returns the page number. Only a positive
        /// number is reported, with false as the last argument, while a banner click reports with
        /// true.
        /// </summary>
        private void NextPage(bool forward)
        {
            if (_dataContext?.BannerDataModel != null)
            {
                var pageNum = _dataContext.BannerDataModel.AdvancePage(forward);
                if (pageNum > 0)
                {
                    (_dataContext.BackgroundTask as DashboardTask)?.UpdateNotificationReadState(
                        _dataContext.BannerDataModel.BannerID,
                        pageNum,
                        false);
                }
            }

        }

        /// <summary>
        /// _dataContext must be set, because GearSettings is read from it without a null check.
        /// </summary>
        private void BindGearSettings()
        {
            // trick: simulate an unbind/bind action to reset data binding 
            GearSettingsCtrl.DataContext = null;
            GearSettingsCtrl.DataContext = _dataContext.GearSettings;
        }

        private void ButtonAds_Click(Object sender, RoutedEventArgs args)
        {
            if (_dataContext != null)
            {
                // Runs the banner's own link command, then reports the current page number with
                // true.
                _dataContext.CommandAction.Execute(_dataContext.BannerDataModel.BannerLinkCommand);

                (_dataContext.BackgroundTask as DashboardTask)?.UpdateNotificationReadState(
                    _dataContext.BannerDataModel.BannerID,
                    _dataContext.BannerDataModel.PageNo,
                    true);
            }
        }

        private void BannerLink_RequestNavigate(object sender, RequestNavigateEventArgs args)
        {
            // UseShellExecute hands the URI to the shell, so the default handler for that kind of
            // URI opens it.
            Process.Start(new ProcessStartInfo(args.Uri.ToString()) { UseShellExecute = true });
        }

        private void BarLink_RequestNavigate(object sender, RequestNavigateEventArgs args)
        {
            if (_dataContext != null)
            {
                // Marking the event handled stops the hyperlink from navigating by itself. Without
                // a context, the event is left unhandled.
                _dataContext.ShowInbox();

                args.Handled = true;
            }
        }

        #endregion

        #region column

        private List<ColumnConfig> ExportColumnsInOrder()
        {
            return lvGroup.ExportColumnsInOrder();
        }

        /// <summary>
        /// Runs on the dispatcher. Each configured column is moved to the next slot, but only when
        /// it currently sits to the right of that slot. Example: columns [A, B, C] with the list
        /// [C, A]: C moves from 2 to 0, giving [C, A, B], and A is already at 1. A column that is
        /// not found (-1) is not moved, but still uses up a slot.
        /// </summary>
        private void ApplyColumnsOrder(List<ColumnConfig> lstColumns)
        {
            Dispatcher.BeginInvoke((Action)(() =>
           {
               if (lvGroup.lvStreamers.View is GridView view)
               {
                   var index = 0;

                   var count = view.Columns.Count;

                   foreach (var column in lstColumns)
                   {
                       var position = ColumnIndexOfHeader(column.Id);

                       if (position > index)
                       {
                           view.Columns.Move(position, index);
                       }

                       ++index;
                   }
               }
           }));
        }

        /// <summary>
        /// Finds the column whose header text equals the name ViewSettings gives for the column id.
        /// A start index outside the column range restarts the search from 0.
        /// </summary>
        private int ColumnIndexOfHeader(int cid, int startIndex = 0)
        {
            // result -1 means not found
            var ret = -1;

            var header = _dataContext?.ViewSettings?.HeaderNameFromColumnId(cid); // ->Property,Property<-

            if (lvGroup.lvStreamers.View is GridView view)
            {
                var index = (startIndex >= 0) && (startIndex < view.Columns.Count) ? startIndex : 0;
                {
                    for (; index < view.Columns.Count; ++index)
                    {
                        if ((string)view.Columns[index].Header == header)
                        {
                            ret = index;

                            break;
                        }
                    }
                }
            }

            return ret;
        }

        #endregion

        /// <summary>
        /// _dataContext must be set before this runs.
        /// </summary>
        private void ApplySearch()
        {
            _dataContext.ApplySearch(TextBoxSearch.Text, false);
        }

        /// <summary>
        /// Whenever a context exists, group mode is switched off, whatever the current mode.
        /// </summary>
        private void ChangeGroupView()
        {
            if (_dataContext == null)
            {
                return;
            }

            lvGroup.GroupMode = false;
        }

        /// <summary>
        /// True only when every link in the chain exists and the calendar URL is not empty.
        /// </summary>
        private bool HasMyCalendarUrl()
        {
            return (!string.IsNullOrEmpty(_dataContext?.SessionData?.PolicySrc?.UIControl?.MyCalendarUrl));
        }

    }
}
