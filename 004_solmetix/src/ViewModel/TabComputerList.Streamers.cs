/*
 * Builds and maintains the streamer list shown in the computer-list tab, along with the toolbar
 * menus that drive it. AddStreamer and its dummy wrappers create group rows and computer rows;
 * they put them in CurrentStreamerCollection, attach each computer to its group's Items, and keep
 * a shared expand-state table. AttachSourceAsync connects the default collection view on the UI
 * thread, applying RootFilter and the stored sort order, and uses the current selection to enable
 * the Actions menu. The SRS upgrade helpers poll the background DashboardTask for streamer details
 * until a result arrives or a time limit passes. The Init*Menu methods build menu trees that
 * appear both on the toolbar and in a "more" overflow menu. InitStatusMenu and
 * DetermineStatusFilter turn the saved StatusFilter preference bits into favourites and status
 * filters.
 */
using ChromeTabs;
using CommunityToolkit.Mvvm.Input;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.DependencyInjection;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Dynamic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Threading;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Utilities;
using solmetix.Flows;
using solmetix.Log;
using Microsoft.Web.WebView2.Core;

namespace solmetix.ViewModel
{
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
    {
        /// <summary>
        /// Polls for an SRS upgrade result for up to about ten minutes. The counter moves up by one
        /// per loop pass. A pass whose counter, before the increment, is a multiple of 60 runs a
        /// query with no delay; every other pass waits one second. Queries therefore run at counts
        /// 0, 60, …, 600, which is at most 11 queries. The loop also ends early when
        /// IsSrsUpgradePolling turns false, and in that case the result is whatever the last query
        /// returned.
        /// </summary>
        private async Task<bool> Wait4SrsUpgradeResult(GearSettingsViewModel gsvm)
        {
            int secondsElapsed = 0;
            int interval = 1000;
            int maxPeriodInSeconds = 600;
            int periodToTriggerQuery = 60;
            bool result = false;

            if (gsvm == null)
            {
                return false;
            }

            // The check is "<=", so the pass at count 600 still runs a query. The counter is then
            // 601, and that is what makes the timeout branch below fire.
            while (gsvm.IsSrsUpgradePolling && secondsElapsed <= maxPeriodInSeconds)
            {
                // The post-increment tests the old value. For example, with secondsElapsed at 0, 0
                // % 60 is 0, so the first query runs at once and the counter becomes 1.
                if (secondsElapsed++ % periodToTriggerQuery != 0)
                {
                    await Task.Delay(interval);
                    continue;
                }
                result = await QuerySrsUpdateResult(gsvm);
                if (result)
                {
                    break;
                }
            }

            // This triggers whenever the counter ended above 600. It forces the result to true, so
            // the caller stops waiting, and it records -2 as the failure code.
            if (secondsElapsed > maxPeriodInSeconds)
            {
                result = true;
                gsvm.LastUpgradeFailureCode = -2;
            }

            return result;
        }

        /// <summary>
        /// Fetches the streamer details for the view model's UUID and passes the response to the
        /// view model, which parses the upgrade result. It returns false for a null view model or
        /// when BackgroundTask is not a DashboardTask. Only the response part of the returned tuple
        /// is used.
        /// </summary>
        private async Task<bool> QuerySrsUpdateResult(GearSettingsViewModel gsvm)
        {
            if (gsvm == null)
            {
                solmetix.Log.CLogger.LOG_ERR(ModuleName, " invalide vm while querying srs details");
                return false;
            }
            bool bRet = false;

            if (BackgroundTask is DashboardTask task)
            {
                // The response is cast with "as", so a response of another type reaches
                // ParseSrsUpgradeResult as null.
                var (_, _, response) = await task.StreamerDetails(gsvm.UUID);
                bRet = gsvm.ParseSrsUpgradeResult(response as solmetix.Cloud.ApiResultServer, true);
            }

            return bRet;
        }

        /// <summary>
        /// Refreshes a single row's online and connected flags from the server's streamer details.
        /// A null row, a background task that is not a DashboardTask, or any return code other than
        /// 20200 leaves the row unchanged.
        /// </summary>
        public async Task QueryAndUpdateSrsInfo(StreamerDetails sd)
        {
            if (sd == null)
            {
                return;
            }

            if (BackgroundTask is DashboardTask task)
            {
                var (API_retcode, solmetixCode, response) = await task.StreamerDetails(sd.UUID);
                if (solmetixCode == 20200)
                {
                    if (response is ApiResultServer serverDetial)
                    {
                        // A missing Data, ServerInfo or Online value counts as offline. The row
                        // counts as connected only when ConnectedBy is a non-empty string.
                        sd.IsOnline = serverDetial?.Data?.ServerInfo?.Online ?? false;
                        sd.IsConnected = !string.IsNullOrEmpty(serverDetial?.Data?.ServerInfo?.ConnectedBy);
                    }
                }
            }
        }

        /// <summary>
        /// The worker that the SRS and streamer-detail queries go through. It starts as null, and
        /// those queries only do anything once it holds a DashboardTask.
        /// </summary>
        public BgTask BackgroundTask
        {
            get;
            set;
        } = null;

        /// <summary>
        /// Copies per-group online counts onto the group rows. The map is keyed by GroupKeyName,
        /// and a group with no entry in the map gets 0.
        /// </summary>
        public void SetSreamerOnlineCount(Dictionary<string, int> onlineCntMap, bool IsScheduleMode)
        {
            foreach (var sd in from sd in CurrentStreamerCollection where sd.IsGroupItem select sd)
            {
                int onlinecnt = onlineCntMap.ContainsKey(sd.GroupKeyName) ? onlineCntMap[sd.GroupKeyName] : 0;
                sd.OnlineCount = onlinecnt;
            }
        }

        /// <summary>
        /// Creates one list row, either a StreamerGroup header (isGroup) or a StreamerDetails
        /// computer row. A non-placeholder row is added to CurrentStreamerCollection, and a
        /// non-placeholder computer row is also added to its group's Items. The method records the
        /// row's group in the shared expand-state table if it is not already there. It also sets
        /// CompactView from the argument on every call, so the last call decides the list's compact
        /// mode.
        /// </summary>
        public StreamerDetails AddStreamer(string name, string hostName, int osType, int srsType, string publicIpAddress, string privateIpAddress, string srsVersion
            , string uuid, bool isOnline, bool isConnected, string domain, string user, bool? logon, uint accessPermission, string note, bool commonConnectionPool
            , bool isFavorite, string category, ulong groupId, bool isGroupExpanded, string groupKeyName, bool isRdsPool, List<int> scheduleIds, bool scheduleAccessMode
            , string capabilityHex, bool showDiagnosticTool, bool compactView, bool isDummy, bool isGroup, int NumId)
        {
            StreamerDetails streamer = null;
            if (isGroup)
            {
                // A group header always gets row height 32, Favorite false and InternalPriority 0.
                // Computer rows get InternalPriority 1. In both cases the group named
                // GROUP_NAME_DEFAULT gets custom priority 0 and every other group gets 1.
                // RdsAvailableCount is 1 only when the row is online and not connected.
                streamer = new StreamerGroup()
                {
                    CommandAction = CommandAction,
                    IsSelected = false,
                    Name = name,
                    DeviceName = hostName,                // computer name
                    UUID = uuid,
                    Category = category,                  // group
                    GroupId = groupId,
                    OS = osType,
                    DeviceType = (int)CloudDefs.OsType2DevType((OsType)osType),
                    SrsType = srsType,
                    IsOnline = isOnline,
                    IsConnected = isConnected,
                    WANIPAddress = publicIpAddress,
                    LANIPAddress = privateIpAddress,
                    SrsVersion = srsVersion,              // srs version
                    Note = note ?? string.Empty,
                    Domain = domain,                      // user's account/domain
                    User = user,                          // user's account/user
                    LoggedOn = logon,                     // indicate if user has been logged on or not
                    AccessPermission = accessPermission,  // access permission
                    CommonConnectionPool = commonConnectionPool,
                    IsScheduleAccessMode = scheduleAccessMode,
                    GroupKeyName = groupKeyName,
                    IsRdsPool = isRdsPool,
                    RdsCount = 1,
                    RdsAvailableCount = (isOnline && !isConnected)  ? 1:0,
                    Favorite = false,
                    CapabilityHexString = capabilityHex,
                    RowHeight = 32,
                    IsPlaceholder = false,
                    IsGroupItem = isGroup,
                    InternalPriority = 0,
                    GroupCustomPriority = groupKeyName == GROUP_NAME_DEFAULT ? 0 : 1,
                    IsExpanded = StreamerDetails.StreamerGroupExpandState.ContainsKey(groupKeyName) ? StreamerDetails.StreamerGroupExpandState[groupKeyName].isExpanded : true,
                };
                
                (streamer as StreamerGroup).IsExpanded = isGroupExpanded;
                (streamer as StreamerGroup).Parent = this;
            }
            else
            {
                // A computer row's height depends on compactView: 32 when compact,
                // ROW_HEIGHT_NORMAL otherwise. A placeholder row is marked with IsPlaceholder.
                streamer = new StreamerDetails()
                {
                    CommandAction = CommandAction,
                    IsSelected = false,
                    Name = name,
                    DeviceName = hostName,                // computer name
                    ID = NumId,
                    UUID = uuid,
                    Category = category,                  // group
                    GroupId = groupId,
                    OS = osType,
                    DeviceType = (int)CloudDefs.OsType2DevType((OsType)osType),
                    SrsType = srsType,
                    IsOnline = isOnline,
                    IsConnected = isConnected,
                    WANIPAddress = publicIpAddress,
                    LANIPAddress = privateIpAddress,
                    SrsVersion = srsVersion,              // srs version
                    Note = note ?? string.Empty,
                    Domain = domain,                      // user's account/domain
                    User = user,                          // user's account/user
                    LoggedOn = logon,                     // indicate if user has been logged on or not
                    AccessPermission = accessPermission,  // access permission
                    CommonConnectionPool = commonConnectionPool,
                    IsScheduleAccessMode = scheduleAccessMode,
                    GroupKeyName = groupKeyName,
                    IsRdsPool = isRdsPool,
                    RdsCount = 1,
                    RdsAvailableCount = (isOnline && !isConnected) ? 1 : 0,
                    Favorite = isFavorite,
                    CapabilityHexString = capabilityHex,
                    RowHeight = compactView ? 32 : ROW_HEIGHT_NORMAL,
                    IsPlaceholder = isDummy,
                    IsGroupItem = isGroup,
                    InternalPriority = 1,
                    GroupCustomPriority = groupKeyName == GROUP_NAME_DEFAULT ? 0 : 1,
                };
                // A null list means no schedules. The ids are appended to the row's existing
                // ScheduleIds list rather than replacing it.
                if (scheduleIds != null)
                {
                    streamer.ScheduleIds.AddRange(scheduleIds);
                }

                // Each computer row, placeholders included, builds its own menus from the tab's
                // shared system-tool, compatibility and server-connect menu definitions.
                streamer.ConstructSystemToolMenu(MenuSystemTool);
                streamer.ConstructCmpt2Menu(MenuCmptV2);
                streamer.ConstructServerConnectMenu(ServerPopupMenu);

                // Placeholder rows are never linked into a group. A real row is added to the first
                // group row in the virtual collection that has the same GroupId. If no such group
                // exists, the row is simply not linked.
                if (isDummy == false)
                {
                    var groupFound = VirtualStreamerCollection.FindStreamers(o => o.IsGroupItem && (o.GroupId == groupId), true);
                    if (groupFound.Count() > 0)
                    {
                        if (groupFound.First() is StreamerGroup group)
                        {
                            // The group takes this row's connection-pool flag, so the most
                            // recently added member decides the group's value.
                            group.CommonConnectionPool = commonConnectionPool;
                            group.Items.Add(streamer);
                        }
                    }
                }
            }

            // Group headers come in with isDummy false, so they are added as well. Only
            // placeholder computer rows stay out of the collection.
            if (isDummy == false)
            {
                CurrentStreamerCollection.Add(streamer);
            }
            // The expand-state entry is added only when the group is first seen, using the default
            // expanded state. A group row that was built earlier read this table before the entry
            // existed.
            if (!StreamerDetails.StreamerGroupExpandState.ContainsKey(streamer.GroupKeyName))
            {
                StreamerDetails.StreamerGroupExpandState.AddOrUpdate(streamer.GroupKeyName, (streamer.GroupId, StreamerDetails.DefaultGroupExpandedState));
            }

            // This runs when the row just added is the only one in the collection. The shared
            // TeamFeaturesInfo is set from the session, and that row alone takes ShowFavorite from
            // the view settings. A placeholder is not added, so it only passes this check when the
            // collection already held exactly one row.
            if (CurrentStreamerCollection.Count == 1)
            {
                StreamerDetails.TeamFeaturesInfo = SessionData.TeamFeaturesInfo;
                if (ViewSettings != null)
                {
                    streamer.ShowFavorite = ViewSettings.ShowFavorite;
                }
            }

            CompactView = compactView;

            return streamer;
        }

        /// <summary>
        /// Creates a placeholder computer row for a group. It is not added to the list or to the
        /// group, but it still registers the group's expand state. It passes the current
        /// CompactView back in, so the compact mode stays as it is.
        /// </summary>
        public StreamerDetails AddDummyStreamer(ulong groupId, string groupKeyName)
        {
            return AddStreamer("dummy", "dummy", 0, 0, "dummy", "dummy", "dummy", "dummy", false, false,
                string.Empty, string.Empty, (bool?)null, 0, null, false, false, null, groupId, false, groupKeyName, false, null, false, null, false, CompactView, true, false, 0);
        }

        /// <summary>
        /// Creates a real group header named after its key. The key also serves as the category.
        /// The header is added to the list, and the caller's expand flag decides whether it starts
        /// expanded.
        /// </summary>
        public StreamerDetails AddDummyGroup(ulong groupId, string groupKeyName, bool isConnectionPool, bool isExpand)
        {
            return AddStreamer(groupKeyName, "I'm a group", 0, 0, "dummy", "dummy", "dummy", "dummy", false, false,
                string.Empty, string.Empty, (bool?)null, 0, null, isConnectionPool, false, groupKeyName, groupId, isExpand, groupKeyName, false, null, false, null, false, CompactView, false, true, 0);
        }

        /// <summary>
        /// Connects the default view of ItemsView on the UI thread. It sets the root filter,
        /// rebuilds the sort descriptions, and enables the Actions menu only when a selected row is
        /// visible in the view.
        /// </summary>
        public async Task AttachSourceAsync()
        {
            CLogger.LOG_DEBUG(ModuleName, "attach source ++");

            await AsyncHelper.RunInUIThread(() =>
            {
                ICollectionView view = CollectionViewSource.GetDefaultView(ItemsView);
                view.Filter = RootFilter;

                view.SortDescriptions.Clear();
                // Keys are taken in ascending order, so the description with the lowest key
                // becomes the primary sort. Only keys that still resolve to a value are added.
                foreach (var i in _sortDescriptions.Dictionary.Keys.OrderBy(o => o))
                {
                    if (_sortDescriptions.TryGetValue(i, out SortDescription value))
                    {
                        view.SortDescriptions.Add(value);
                    }
                }

                if (ActionsMenuOnToolbar != null)
                {
                    ActionsMenuOnToolbar.IsEnabled = IsAnyItemSelected(view) ? true : false;
                }

                CLogger.LOG_DEBUG(ModuleName, "attach source --");
            }, priority: DispatcherPriority.Normal);
        }

        /// <summary>
        /// Starts the asynchronous attach and returns without waiting for it, so the view may not
        /// be set up yet when this returns.
        /// </summary>
        public void AttachSource()
        {
            AttachSourceAsync();
        }

        /// <summary>
        /// Empties the row collection but, unlike ClearList, does not raise a StreamerCount change.
        /// </summary>
        public void DetachSource()
        {
            CurrentStreamerCollection.Clear();
        }

        /// <summary>
        /// Empties the rows and then notifies bindings that StreamerCount has changed.
        /// </summary>
        public void ClearList()
        {
            CurrentStreamerCollection.Clear();
            OnPropertyChanged(nameof(StreamerCount));
        }

        /// <summary>
        /// Clears the cached data first, then raises OnRefreshList if anything is subscribed, so
        /// listeners rebuild from a cleared cache.
        /// </summary>
        public void RefreshCollectionView()
        {
            CLogger.LOG_DEBUG(ModuleName, "refresh ++");
            ClearCache();
            OnRefreshList?.Invoke();
            CLogger.LOG_DEBUG(ModuleName, "refresh --");
        }

        /// <summary>
        /// Flips _isBackup between 0 and 1 (for example 1 → 2 % 2 = 0), then clears the current
        /// list so it can be refilled for the other view.
        /// </summary>
        public void SwitchItemsView()
        {
            _isBackup = (++_isBackup) % 2;
            ClearList();
        }

        /// <summary>
        /// Walks the unfiltered source collection and stops at the first selected StreamerDetails
        /// that the view also contains. A selected row that is hidden by the filter does not count.
        /// A null or empty view gives false.
        /// </summary>
        private bool IsAnyItemSelected(ICollectionView view)
        {
            if (view == null)
            {
                return false;
            }

            if (view.IsEmpty)
            {
                return false;
            }

            IEnumerator iterator = view.SourceCollection.GetEnumerator();

            int count = 0;
            while (iterator.MoveNext())
            {
                if (iterator.Current is StreamerDetails sd)
                {
                    if (sd.IsSelected && view.Contains(sd))
                    {
                        count += 1;
                        break;
                    }
                }
            }

            return count > 0;
        }

        /// <summary>
        /// Picks the device icon from the first rule in _osImageTable whose set fields all match. A
        /// null rule field matches any value. For example, a rule with only OS set matches that OS
        /// in every online or connected state. The compact suffix "_24" is added only to a matched
        /// rule's name. When no rule matches, the default "icon_dev_pc_all" is used without the
        /// suffix.
        /// </summary>
        public static DrawingImage GetOSImage(OsType osType, BackendSrsType srsType, bool online, bool connected, bool compact)
        {
            string resourceName = "icon_dev_pc_all";

            foreach (var rule in _osImageTable)
            {
                if (rule.OS != null && osType != rule.OS)
                {
                    continue;
                }

                if (rule.SrsType != null && srsType != rule.SrsType)
                {
                    continue;
                }

                if (rule.IsOnline != null && online != (bool)rule.IsOnline)
                {
                    continue;
                }

                if (rule.IsConnected != null && connected != (bool)rule.IsConnected)
                {
                    continue;
                }

                resourceName = rule.ResourceName;
                if (compact)
                {
                    resourceName += "_24";
                }
                break;
            }

            // FindResource throws when the key is missing, and the "as" cast gives null when the
            // resource is not a DrawingImage.
            return Application.Current.FindResource(resourceName) as DrawingImage;
        }

        /// <summary>
        /// Returns the active account icon for a logged-on user and the default icon otherwise. It
        /// throws if the resource key is missing.
        /// </summary>
        public static DrawingImage GetAccountIcon(bool loggedOn)
        {
            string resourceName = loggedOn ? "icon_logged_in_active" : "icon_logged_in_default";

            return Application.Current.FindResource(resourceName) as DrawingImage;
        }

        #region Main
        /// <summary>
        /// Builds the list-selector menu: a top item with two children, the common computer list
        /// and scheduled access, in that order. SetMainMenuSubItemText and SetMainMenuDisplay
        /// depend on this order by indexing Children[0] and Children[1]. Each call appends another
        /// top item, but those methods read only MainMenuItems[0].
        /// </summary>
        public void InitMainMenu()
        {
            if (MainMenuItems == null)
            {
                MainMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            TextBetweenTwoIconsMenuItem topMenuItem = new TextBetweenTwoIconsMenuItem("", "icon_main_nav_remote", "icon_main_nav_menu_arrows")
            {
                ModelName = "Main",
                AutomationId = "MainMenu",
                Height = 32,
                ImageWidth = 24,
                ImageHeight = 24,
                ImageMargin = new Thickness(4, 0, 0, 0),
                ImageWidth2 = 16,
                ImageHeight2 = 16,
                ImageMargin2 = new Thickness(0, 0, 4, 0),
                ToolTip = Properties.Resources.IDS_LIST_SELECTOR_TOOLTIP,
            };

            ToolMenuItem item = new DrawIconAndText(Properties.Resources.IDS_LIST_SELECTOR_COMPUTER, "icon_main_nav_remote")
            {
                Parent = this,
                ModelName = MODELNAME_MENU_COMPUTER_LIST,
                Action = "ShowCommonComputerList",
                IsCheckable = false,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24,
                Height = 24,
                ReserveSpace4NonCheckable = false
            };
            topMenuItem.Children.Add(item);

            item = new DrawIconAndText(Properties.Resources.IDS_LIST_SELECTOR_SCHEDULED, "icon_main_nav_schedule")
            {
                Parent = this,
                ModelName = MODELNAME_MENU_SCHEDULED_ACCESS,
                Action = "ShowScheduleAccessComputerList",
                IsCheckable = false,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24,
                Height = 24,
                ReserveSpace4NonCheckable = false
            };
            topMenuItem.Children.Add(item);

            MenuMain = topMenuItem;
            MainMenuItems.Add(topMenuItem);
        }

        /// <summary>
        /// Renames the selector entries. A null argument leaves that entry as it is, and an entry
        /// that does not exist is skipped.
        /// </summary>
        public void SetMainMenuSubItemText(string strComputerList = null, string strScheduledAccess = null)
        {
            if (MainMenuItems == null || MainMenuItems.Count == 0)
                return;

            var topMenuItem = MainMenuItems[0] as TextBetweenTwoIconsMenuItem;
            if (topMenuItem != null)
            {
                if (strComputerList != null && topMenuItem.Children.Count > 0)
                {
                    topMenuItem.Children[0].Title = strComputerList;
                }

                if (strScheduledAccess != null && topMenuItem.Children.Count > 1)
                {
                    topMenuItem.Children[1].Title = strScheduledAccess;
                }
            }
        }

        /// <summary>
        /// Sets the selector's top icon to match the chosen list. The index must be less than the
        /// number of children, or nothing changes. Index 1 shows the schedule icon, and any other
        /// valid index shows the remote-computer icon.
        /// </summary>
        public void SetMainMenuDisplay(int index, bool? topMenuTextVisible = null)
        {
            if (MainMenuItems == null || MainMenuItems.Count == 0)
                return;

            var topMenuItem = MainMenuItems[0] as TextBetweenTwoIconsMenuItem;
            if (topMenuItem != null && topMenuItem.Children.Count > index)
            {
                switch (index)
                {
                    case 0://Common Computer List
                    default:
                        topMenuItem.ContentIconUri = "icon_main_nav_remote";
                        break;
                    case 1://Scheduled Access
                        topMenuItem.ContentIconUri = "icon_main_nav_schedule";
                        break;
                }
            }
        }
        #endregion

        #region Actions
        /// <summary>
        /// Builds the Actions menu. Each entry object is added to both the toolbar item and the
        /// overflow menu, so a property change on an entry, such as IsEnabled, is seen in both
        /// places. The two menus are then paired in MoreActionsMenuLinker.
        /// </summary>
        public void InitActionMenu()
        {
            if (ActionsMenuItems == null)
            {
                ActionsMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            ToolMenuItem item = null;

            IconMenuItem topMenuItem = new IconMenuItem(Properties.Resources.IDS_TOOLBAR_ACTIONS, "icon_action_row_action")
            {
                ModelName = "Actions",
                AutomationId = "Actions",
                IsCheckable = false,
                Width = 50,
                Height = 32,
                ImageMargin = new Thickness(0)
            };
            ActionsMenuOnToolbar = topMenuItem;

            DrawIconAndText moreActionMenu = new DrawIconAndText(Properties.Resources.IDS_TOOLBAR_ACTIONS, "icon_action_row_more_action_action")
            {
                ModelName = "MoreActions",
                AutomationId = "MoreActions",
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };

            // The add and remove favourite entries share the same action prefix and differ only in
            // the trailing 1 or 0.
            item = new DrawIconAndText(Properties.Resources.IDS_POPUPMENU_ADD_FAVORITES, "icon_action_menu_add_favorite")
            {
                Parent = this,
                IsCheckable = false,
                Action = "UserPreference````1",
                AutomationId = "AddFavorite",
                IsToolTipEnabled = false,
                Width = 24,
                Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            AddFavoriteMenuOnToolbar = item;
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            item = new DrawIconAndText(Properties.Resources.IDS_POPUPMENU_DEL_FAVORITES, "icon_action_menu_remove_favorite")
            {
                Parent = this,
                IsCheckable = false,
                Action = "UserPreference````0",
                AutomationId = "RemoveFavorite",
                IsToolTipEnabled = false,
                Width = 24,
                Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            RemoveFavoriteMenuOnToolbar = item;
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            // The shortcut entry is a submenu with three children: remote session, file transfer
            // and remote command.
            DrawIconAndText addShortcutItem = new DrawIconAndText(Properties.Resources.IDS_CREATE_SHORT_ADD_TO_DT, "icon_action_menu_add_shortcut")
            {
                Parent = this,
                IsCheckable = false,
                Action = "UnderConstruction",
                AutomationId = MODELNAME_MENU_ADD_SHORTCUT,
                IsToolTipEnabled = false,
                Width = 24,
                Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };

            DrawIconAndText connectItem = new DrawIconAndText(Properties.Resources.IDS_COMMON_REMOTE_SESSION, "icon_action_tools_connect")
            {
                Parent = this,
                IsCheckable = false,
                Action = "UnderConstruction",
                AutomationId = MODELNAME_MENU_REMOTE_SESSION,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            addShortcutItem.Children.Add(connectItem);

            DrawIconAndText fileTransferItem = new DrawIconAndText(Properties.Resources.IDS_FILEMGR_TITLE, "icon_action_tools_file_transfer")
            {
                Parent = this,
                IsCheckable = false,
                Action = "UnderConstruction",
                AutomationId = "FileTransfer",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            addShortcutItem.Children.Add(fileTransferItem);

            DrawIconAndText remoteCommandItem = new DrawIconAndText(Properties.Resources.IDS_MENU_WINDOW_CAPTION_CMD, "icon_action_tools_command")
            {
                Parent = this,
                IsCheckable = false,
                Action = "UnderConstruction",
                AutomationId = "RemoteCommand",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            addShortcutItem.Children.Add(remoteCommandItem);

            AddShortcutToDesktopMenuOnToolbar = addShortcutItem;                      // here we just want a single instance, so we do not want to aggregate all items
            topMenuItem.Children.Add(addShortcutItem);
            moreActionMenu.Children.Add(addShortcutItem);

            // The assign-group entry starts disabled and is always kept in
            // AssignGroupMenuOnToolbar. It is placed in the menus only when IsSupportGroupAssign
            // reports support.
            item = new DrawIconAndText(Properties.Resources.IDS_GROUP_ASSIGN_TTL, "icon_action_menu_assign_group")
            {
                Parent = this,
                IsCheckable = false,
                IsEnabled = false,
                Action = "ShowAssignGroup",
                AutomationId = MODELNAME_MENU_ASSIGN_GROUP,
                IsToolTipEnabled = false,
                Width = 24,
                Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            AssignGroupMenuOnToolbar = item;

            if (IsSupportGroupAssign())
            {
                topMenuItem.Children.Add(item);
                moreActionMenu.Children.Add(item);
            } 

            ActionsMenuItems.Add(topMenuItem);
            MoreActionsMenuLinker.AddComponentPair(moreActionMenu, topMenuItem);
        }
        #endregion

        #region Status

        /// <summary>
        /// Builds the Filter menu: a favourites toggle, a separator, and four radio items for all,
        /// online, connecting and offline. The same objects go into the toolbar item and the
        /// overflow menu. It then reads the saved StatusFilter bits, checks the matching items and
        /// registers the filters. When any sub-item ends up checked, the toolbar icon switches to
        /// its selected version.
        /// </summary>
        public void InitStatusMenu()
        {
            if (StatusMenuItems == null)
            {
                StatusMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            bool bSubItemSelected = false;
            //Init icon size, image-with-border
            IconMenuItem topMenuItem = new IconMenuItem(Properties.Resources.IDS_COMMON_FILTER, "icon_action_row_filter")
            {
                Parent = this,
                ModelName = "Status",
                AutomationId = "Status",
                Width = 48,
                Height = 32,
                ImageMargin = new Thickness(0),
            };

            DrawIconAndText moreActionMenu = new DrawIconAndText(Properties.Resources.IDS_COMMON_FILTER, "icon_action_row_more_action_filter")
            {
                Parent = this,
                ModelName = "MoreFieldFilter",
                AutomationId = "MoreFieldFilter",
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };

            ToolMenuItem item = null;

            /*
             *  Favorites
             */

            uint classicStatusFilter = (uint)(SessionData?.Preference.StatusFilter ?? 0);
            // StatusFilter falls back to 0 when there is no session, which the code below treats
            // as "show all".
            solmetix.Log.CLogger.LOG_DEBUG(ModuleName, "initial StatusFilter 0x{0:X8}", classicStatusFilter);
            // Bit 0x80 of the saved filter is the favourites flag. For example, a filter of 0x80
            // starts this item checked.
            item = new DrawIconAndText(Properties.Resources.IDS_MENU_FILTER_FAVORITES)
            {
                Parent = this,
                Action = "StatusFavorites",
                IsCheckable = true,
                IsChecked = (classicStatusFilter & 128u) != 0,
                IsTextVisible = Visibility.Visible,
            };
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            /*
            *  Second item(Status) in Filter
            */

            // Add split item
            item = new SplitMenuItem();
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            // This is read after the favourites item and the separator are added, so it is 2: the
            // index of the "show all" item added next.
            int defaultFilterIndex = topMenuItem.Children.Count;
            item = new DrawIconAndText(Properties.Resources.IDS_MENU_VIEW_SHOW_ALL)
            {
                Parent = topMenuItem,
                Action = MODELNAME_MENU_STATUS_ALL,
                RadioGroup = RADIOGROUP_STATUS_FILTER,
                ModelName = MODELNAME_MENU_STATUS_ALL,
                IsCheckable = true,
                IsTextVisible = Visibility.Visible,
            };
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            item = new DrawIconAndText(Properties.Resources.IDS_MENU_VIEW_SHOW_ONLINE)
            {
                Parent = topMenuItem,
                Action = MODELNAME_MENU_STATUS_ONLINE,
                RadioGroup = RADIOGROUP_STATUS_FILTER,
                ModelName = MODELNAME_MENU_STATUS_ONLINE,
                IsCheckable = true,
                IsTextVisible = Visibility.Visible,
            };
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            item = new DrawIconAndText(Properties.Resources.IDS_MENU_FILTER_CONNECTED)
            {
                Parent = topMenuItem,
                Action = MODELNAME_MENU_STATUS_CONNECTING,
                RadioGroup = RADIOGROUP_STATUS_FILTER,
                ModelName = MODELNAME_MENU_STATUS_CONNECTING,
                IsCheckable = true,
                IsTextVisible = Visibility.Visible,
            };
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            item = new DrawIconAndText(Properties.Resources.IDS_MENU_VIEW_SHOW_OFFLINE)
            {
                Parent = topMenuItem,
                Action = MODELNAME_MENU_STATUS_OFFLINE,
                RadioGroup = RADIOGROUP_STATUS_FILTER,
                ModelName = MODELNAME_MENU_STATUS_OFFLINE,
                IsCheckable = true,
                IsTextVisible = Visibility.Visible,
            };
            topMenuItem.Children.Add(item);
            moreActionMenu.Children.Add(item);

            StatusMenuItems.Add(topMenuItem);
            MoreActionsMenuLinker.AddComponentPair(moreActionMenu, topMenuItem);
            // With no saved bits, "show all" is checked and an empty status filter is registered.
            // The toolbar icon keeps its normal look.
            if (classicStatusFilter == 0)
            {
                topMenuItem.Children[defaultFilterIndex].IsChecked = true;
                AddFilter(FilterType.Status, "");
            }
            else
            {
                if ((classicStatusFilter & 128u) != 0)
                {
                    bSubItemSelected = true;
                    AddFilter(FilterType.Favorites, "");
                }

                ToolMenuItem checkedStatus = null;
                // Enum.GetValues returns the values in ascending order. Each flag is tested as bit
                // 1 << flag, and the loop stops at the first flag whose bit is set, even when the
                // switch has no case for it. At most one status is applied, and the lowest
                // matching flag wins. When no case matches, no status radio item is checked here.
                foreach (UIStatusFilter flag in Enum.GetValues(typeof(UIStatusFilter)))
                {
                    if (((UInt32)classicStatusFilter & (1 << (int)flag)) != 0)
                    {
                        switch (flag)
                        {
                            case UIStatusFilter.Online:
                                checkedStatus = ToolMenuItem.FindWithModelName(topMenuItem.Children, MODELNAME_MENU_STATUS_ONLINE);
                                AddFilter(FilterType.Status, MODELNAME_MENU_STATUS_ONLINE);
                                break;
                            case UIStatusFilter.Offline:
                                checkedStatus = ToolMenuItem.FindWithModelName(topMenuItem.Children, MODELNAME_MENU_STATUS_OFFLINE);
                                AddFilter(FilterType.Status, MODELNAME_MENU_STATUS_OFFLINE);
                                break;
                            case UIStatusFilter.Connecting:
                                checkedStatus = ToolMenuItem.FindWithModelName(topMenuItem.Children, MODELNAME_MENU_STATUS_CONNECTING);
                                AddFilter(FilterType.Status, MODELNAME_MENU_STATUS_CONNECTING);
                                break;
                            default:
                                break;
                        }
                        break;
                    }//end of if
                }//end of foreach

                if (checkedStatus != null)
                {
                    checkedStatus.IsChecked = true;
                    bSubItemSelected = true;
                }
            }

            if (bSubItemSelected)
            {
                topMenuItem.IconUri = "icon_action_row_filter_selected";
            }
        }

        /// <summary>
        /// Re-registers the filters from the saved preference without touching the menu items.
        /// Favourites gets "1" or "0" from bit 0x80. For status, the masks are checked in a fixed
        /// order: online (1), then offline (2), then connecting (4), with an empty value when none
        /// is set. For example, 0x86 gives favourites "1" and offline, because offline is tested
        /// before connecting. It returns at once when the Filter menu has not been built yet.
        /// </summary>
        public void DetermineStatusFilter()
        {
            if (StatusMenuItems.Count <= 0)
                return;

            bool bSubItemSelected = false;
            uint classicStatusFilter = (uint)(SessionData?.Preference.StatusFilter ?? 0);
            solmetix.Log.CLogger.LOG_DEBUG(ModuleName, "re-init StatusFilter 0x{0:X8}", classicStatusFilter);
            if ((classicStatusFilter & 128u) != 0)
            {
                // bSubItemSelected is still false here and in every AddFilter call below.
                AddFilter(FilterType.Favorites, "1", bSubItemSelected);
            }
            else
            {
                AddFilter(FilterType.Favorites, "0", bSubItemSelected);
            }

            if ((classicStatusFilter & 1u) != 0)
            {
                AddFilter(FilterType.Status, MODELNAME_MENU_STATUS_ONLINE, bSubItemSelected);
            }
            else if ((classicStatusFilter & 2u) != 0)
            {
                AddFilter(FilterType.Status, MODELNAME_MENU_STATUS_OFFLINE, bSubItemSelected);
            }
            else if ((classicStatusFilter & 4u) != 0)
            {
                AddFilter(FilterType.Status, MODELNAME_MENU_STATUS_CONNECTING, bSubItemSelected);
            }
            else
            {
                AddFilter(FilterType.Status, "", bSubItemSelected);
            }
        }
        #endregion
    }
}
