/*
 * Keeps the computer-list tab's columns, toolbar menus and context menus in step with team
 * features, policy and a saved view layout. ApplyUIFunctions shows or hides menus from the
 * session's team features and roles. ApplyColumnConfig and ExportViewSettings move column widths,
 * visibility and order between a ComputerListViewConfig and the tab's ViewSettings, column-width
 * members and menus. The two column-order event handlers do the view-side work and may be unset.
 * The remaining methods build or refresh the more, system-tool, command, shortcut and
 * expand/collapse menus and their icons.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using common;
using common.Utilities;
using solmetix.Common;
using solmetix.Flows;
using static solmetix.Iris.PolicyUIControl;
using solmetix.Properties;

namespace solmetix.ViewModel
{
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
    {
        #region TabSessionContainer
        /// <summary>
        /// Works only when the instance is a TabCommonSession. When the session's TeamFeaturesInfo
        /// is null, every menu toggle, the notes flag and the group popup menu setup are skipped.
        /// UpdateShowInboxUI still runs in that case.
        /// </summary>
        public override void ApplyUIFunctions()
        {
            if(this is TabCommonSession session)
            {
                // Each feature check below sets ForceHiding on both the toolbar menu and its
                // sub-menu, so the two always agree.
                if (session.SessionData.TeamFeaturesInfo != null)
                {
                    if (session.SessionData.TeamFeaturesInfo.IsSupportSos())
                    {
                        MenuSos.ForceHiding = false;
                        SubMenuSos.ForceHiding = false;
                        // LayoutModel follows the Sos check: Normal when Sos is supported,
                        // WithoutSos when it is not.
                        LayoutModel = LayoutType.Normal;
                    }
                    else
                    {
                        MenuSos.ForceHiding = true;
                        SubMenuSos.ForceHiding = true;
                        LayoutModel = LayoutType.WithoutSos;
                    }
                    if (session.SessionData.TeamFeaturesInfo.IsSupportServiceDesk())
                    {
                        MenuServiceDesk.ForceHiding = false;
                        SubMenuServiceDesk.ForceHiding = false;
                    }
                    else
                    {
                        MenuServiceDesk.ForceHiding = true;
                        SubMenuServiceDesk.ForceHiding = true;
                    }
                    // Only the STB team type is checked here, and this toggles Visibility instead
                    // of ForceHiding.
                    if (session.SessionData.TeamFeaturesInfo.IsSupportAccessSchedule(Common.TeamTypeCode.STB))
                    {
                        MenuMain.IsVisible = Visibility.Visible;
                    }
                    else
                    {
                        MenuMain.IsVisible = Visibility.Collapsed;
                    }
                    // The web console menus change only when the background task is a
                    // DashboardTask. With any other task they keep their previous ForceHiding
                    // values.
                    if (this is ITabContentTask content)
                    {
                        if (content.BackgroundTask is DashboardTask dashBoard)
                        {
                            // The role check uses TeamTypeCode.Max unless the dashboard's home
                            // page is Sos or SosPlusComputerList. In those two cases it checks the
                            // SOS team instead.
                            Common.TeamTypeCode teamTypeCheck = Common.TeamTypeCode.Max;
                            if (dashBoard.HomePage == DashboardTask.HomePageType.Sos ||
                                dashBoard.HomePage == DashboardTask.HomePageType.SosPlusComputerList)
                            {
                                teamTypeCheck = Common.TeamTypeCode.SOS;
                            }
                            // Owner or Admin on the chosen team type shows the web console menus.
                            // Any other role, or no role, hides them.
                            if (session.SessionData.TeamFeaturesInfo.IsTeamRole(teamTypeCheck, TeamUserRole.Owner) || 
                                session.SessionData.TeamFeaturesInfo.IsTeamRole(teamTypeCheck, TeamUserRole.Admin))
                            {
                                MenuWebConsole.ForceHiding = false;
                                SubMenuWebConsole.ForceHiding = false;
                            }
                            else
                            {
                                MenuWebConsole.ForceHiding = true;
                                SubMenuWebConsole.ForceHiding = true;
                            }
                        }
                    }
                    // Set only here, inside the non-null TeamFeaturesInfo branch, so
                    // IsSupportShowNotes is never reached from this method with that object null.
                    ViewSettings.IsSupportShowNotes = IsSupportShowNotes();

                    InitGroupPopupMenu();
                }
                // Runs whether or not TeamFeaturesInfo was present.
                UpdateShowInboxUI(session.SessionData.Preference.ShowInboxUI);
            }
        }

        /// <summary>
        /// A null config leaves every setting and menu unchanged and does not raise
        /// OnApplyColumnsOrder. Columns with an id not listed in the switch are ignored for widths
        /// and flags, but they are still passed on in the order event.
        /// </summary>
        public void ApplyColumnConfig(ComputerListViewConfig viewConfig)
        {
            if (viewConfig == null)
            {
                return;
            }

            ViewSettings.GroupView = viewConfig.GroupView;
            ViewSettings.CompactView = viewConfig.CompactView;
            ViewSettings.SelectedView = viewConfig.ViewType;
            // The config stores the inverse flag. LogonUserNameOnly true means
            // ShowUserNameWithDomain false.
            ViewSettings.ShowUserNameWithDomain = !viewConfig.LogonUserNameOnly;
            // Field-filter entries are looked up only among the children of the first
            // FieldFilterMenuItems element, and by localized title. A missing entry just skips the
            // update.
            var groupSearchField = FieldFilterMenuItems.Count > 0 ? ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Resources.IDS_SEARCH_FILTER_GROUP_NAME) : null;
            if (groupSearchField != null)
            {
                // In single-column view only GroupView enables the group search filter. Otherwise
                // GroupView or ShowCategory does. ShowCategory here still holds its value from
                // before this config; the category case below sets the same item's IsEnabled
                // again, so a category column in the config decides the final state.
                groupSearchField.IsEnabled = ViewSettings.SingleColumnView ? ViewSettings.GroupView : ViewSettings.GroupView || ViewSettings.ShowCategory;
            }

            // Each case copies the saved width only when it is positive and sets the matching Show
            // flag. Where menus exist, it enables the field-filter entry and shows or collapses
            // the sort-by entry to match the column's visibility.
            foreach (var column in viewConfig.Columns)
            {
                switch (column.Id)
                {
                    // The favorite column has no stored width here; only its visibility and its
                    // sort menu entry are applied.
                    case ComputerListViewConfig.FAVORITE_COLUMN_ID:
                        ViewSettings.ShowFavorite = column.Visible;
                        if(MenuSortComputers != null)
                        {
                            var menuFavorites = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_FAVORITES);
                            if (menuFavorites != null)
                            {
                                menuFavorites.IsVisible = column.Visible ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }

                        break;
                    case ComputerListViewConfig.NAME_COLUMN_ID:
                        // The name column needs a width above 50 rather than above 0. A saved
                        // width of 40 keeps the current ColumnWidthName, while 120 replaces it.
                        // Its visibility is not read.
                        if (column.Width > 50)
                        {
                            ColumnWidthName = column.Width;
                        }
                        break;
                    case ComputerListViewConfig.DEVICE_NAME_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthDeviceName = column.Width;
                        }
                        ViewSettings.ShowDeviceName = column.Visible;
                        // The device-name column enables the field-filter entry titled with the
                        // device-name resource and shows or hides the device-name sort entry.
                        if (FieldFilterMenuItems.Count > 0)
                        {
                            var menuDeviceName = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Resources.IDS_SRVSET_DEV_NAME);
                            if (menuDeviceName != null)
                            {
                                menuDeviceName.IsEnabled = column.Visible;
                            }

                        }
                        // Sort entries are found by model name inside MenuSortComputers. A null
                        // menu or a missing entry leaves the sort menu untouched.
                        if (MenuSortComputers != null)
                        {
                            var menuDeviceName = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_DEVICE_NAME);
                            if (menuDeviceName != null)
                            {
                                menuDeviceName.IsVisible = column.Visible ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }
                        break;
                    // Category visibility drives both ShowCategory and the group-name field
                    // filter. It therefore overrides the group filter state computed before the
                    // loop.
                    case ComputerListViewConfig.CATEGORY_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthCategory = column.Width;
                        }
                        ViewSettings.ShowCategory = column.Visible;
                        if (FieldFilterMenuItems.Count > 0)
                        {
                            var menuGroupName = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Resources.IDS_SEARCH_FILTER_GROUP_NAME);
                            if (menuGroupName != null)
                            {
                                menuGroupName.IsEnabled = column.Visible;
                            }

                        }
                        if(MenuSortComputers != null)
                        {
                            var menuGroup = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_GROUP);
                            if (menuGroup != null)
                            {
                                menuGroup.IsVisible = column.Visible ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }
                        break;
                    case ComputerListViewConfig.LOGON_USER_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthLogonUser = column.Width;
                        }

                        ViewSettings.ShowLogonUser = column.Visible;
                        if (FieldFilterMenuItems.Count > 0)
                        {
                            var menuLogonUser = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Resources.IDS_SRVSET_OS_LOGON);
                            if (menuLogonUser != null)
                            {
                                menuLogonUser.IsEnabled = column.Visible;
                            }

                        }

                        if(MenuSortComputers != null)
                        {
                            var menuLogonUser = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_LOGGEDIN_USER);
                            if (menuLogonUser != null)
                            {
                                menuLogonUser.IsVisible = column.Visible ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }

                        break;
                    case ComputerListViewConfig.DESCRIPTION_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthDescription = column.Width;
                        }
                        ViewSettings.ShowDescription = column.Visible;
                        if (FieldFilterMenuItems.Count > 0)
                        {
                            var menuNotes = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Resources.IDS_SESSION_NOTE_TXT_NOTES_HEADER);
                            if (menuNotes != null)
                            {
                                menuNotes.IsEnabled = column.Visible;
                            }
                        }
                        if(MenuSortComputers != null)
                        {
                            var menuNotes = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_NOTES);
                            if (menuNotes != null)
                            {
                                menuNotes.IsVisible = column.Visible ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }
                        break;
                    // The WAN and LAN IP columns have no field-filter or sort menu entries; only
                    // width and visibility are applied.
                    case ComputerListViewConfig.WANIP_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthWANIP = column.Width;
                        }
                        ViewSettings.ShowWANIP = column.Visible;
                        break;
                    case ComputerListViewConfig.LANIP_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthLANIP = column.Width;
                        }
                        ViewSettings.ShowLANIP = column.Visible;
                        break;
                    case ComputerListViewConfig.STREAMER_VERSION_COLUMN_ID:
                        if (column.Width > 0)
                        {
                            ColumnWidthSrsVersion = column.Width;
                        }
                        ViewSettings.ShowSrsVersion = column.Visible;
                        if (FieldFilterMenuItems.Count > 0)
                        {
                            var menuSrsVersion = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Resources.IDS_SRVSET_VERSION);
                            if (menuSrsVersion != null)
                            {
                                menuSrsVersion.IsEnabled = column.Visible;
                            }
                        }
                        if (MenuSortComputers != null)
                        {
                            var menuSrsVersion = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_STREAMER_VERSION);
                            if (menuSrsVersion != null)
                            {
                                menuSrsVersion.IsVisible = column.Visible ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }
                        break;
                }
            }

            // Column order is applied only through this event. With no handler attached, widths
            // and flags change but the displayed order does not.
            OnApplyColumnsOrder?.Invoke(viewConfig.Columns);
        }

        /// <summary>
        /// Always returns true and always produces a new config. Widths fall back to stored field
        /// values, visibility comes from ViewSettings, and the favorite column is appended last.
        /// </summary>
        public bool ExportViewSettings(out ComputerListViewConfig viewConfig)
        {
            viewConfig = new ComputerListViewConfig();

            viewConfig.GroupView = ViewSettings.GroupView;
            viewConfig.CompactView = ViewSettings.CompactView;
            viewConfig.ViewType = ViewSettings.SelectedView;
            // Inverted back from ShowUserNameWithDomain, mirroring ApplyColumnConfig.
            viewConfig.LogonUserNameOnly = !ViewSettings.ShowUserNameWithDomain;

            List<ColumnConfig> lstColumns = null;
            // Serves both as the width given to fallback columns and as the threshold below which
            // a width property is treated as unusable.
            var defaultWidth = 20.0;
            if (OnExportColumnsInOrder != null)
            {
                // Dispatcher.Invoke runs the handler synchronously on the application's UI thread,
                // so the handler can read the view's columns even when export is started from
                // another thread. lstColumns is filled before the next line runs.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    lstColumns = OnExportColumnsInOrder.Invoke();
                });
            }
            // Used when no handler is attached or the handler returns null. The default set gives
            // the eight known columns in a fixed order, each 20 wide. The visibility flags given
            // here are overwritten in the loop, except for the name column, which stays visible.
            if (lstColumns == null)
            {
                lstColumns = new List<ColumnConfig>
                {
                    new ColumnConfig(ComputerListViewConfig.NAME_COLUMN_ID, defaultWidth, true),   //Name
                    new ColumnConfig(ComputerListViewConfig.DEVICE_NAME_COLUMN_ID, defaultWidth, false),   //DeviceName
                    new ColumnConfig(ComputerListViewConfig.CATEGORY_COLUMN_ID, defaultWidth, true),   //Category
                    new ColumnConfig(ComputerListViewConfig.LOGON_USER_COLUMN_ID, defaultWidth, false),   //LogonUser
                    new ColumnConfig(ComputerListViewConfig.DESCRIPTION_COLUMN_ID, defaultWidth, false),   //Description
                    new ColumnConfig(ComputerListViewConfig.WANIP_COLUMN_ID, defaultWidth, true),   //WANIP
                    new ColumnConfig(ComputerListViewConfig.LANIP_COLUMN_ID, defaultWidth, true),   //LANIP
                    new ColumnConfig(ComputerListViewConfig.STREAMER_VERSION_COLUMN_ID, defaultWidth, false),   //StreamerVersion
                };
            }

            // Each known column gets its width and, except for name, its visibility from the
            // current state. Ids not handled, including a favorite column returned by the handler,
            // are skipped so favorite is not added twice.
            foreach (var column in lstColumns)
            {
                bool skip = false;
                switch (column.Id)
                {
                    case ComputerListViewConfig.NAME_COLUMN_ID:
                        // A width property at or below 20 falls back to the matching private
                        // field. For example, ColumnWidthName 15 exports _columnWidthName, while
                        // 180 exports 180. The name column keeps whatever Visible value it came
                        // with.
                        if (ColumnWidthName > defaultWidth)
                        {
                            column.Width = ColumnWidthName;
                        }
                        else
                        {
                            column.Width = _columnWidthName;
                        }
                        break;
                    case ComputerListViewConfig.DEVICE_NAME_COLUMN_ID:
                        if (ColumnWidthDeviceName > defaultWidth)
                        {
                            column.Width = ColumnWidthDeviceName;
                        }
                        else
                        {
                            column.Width = _columnWidthDeviceName;
                        }
                        column.Visible = ViewSettings.ShowDeviceName;
                        break;
                    case ComputerListViewConfig.CATEGORY_COLUMN_ID:
                        if (ColumnWidthCategory > defaultWidth)
                        {
                            column.Width = ColumnWidthCategory;
                        }
                        else
                        {
                            column.Width = _columnWidthCategory;
                        }
                        column.Visible = ViewSettings.ShowCategory;
                        break;
                    case ComputerListViewConfig.LOGON_USER_COLUMN_ID:
                        if (ColumnWidthLogonUser > defaultWidth)
                        {
                            column.Width = ColumnWidthLogonUser;
                        }
                        else
                        {
                            column.Width = _columnWidthLogonUser;
                        }
                        column.Visible = ViewSettings.ShowLogonUser;
                        break;
                    case ComputerListViewConfig.DESCRIPTION_COLUMN_ID:
                        if (ColumnWidthDescription > defaultWidth)
                        {
                            column.Width = ColumnWidthDescription;
                        }
                        else
                        {
                            column.Width = _columnWidthDescription;
                        }
                        column.Visible = ViewSettings.ShowDescription;
                        break;
                    case ComputerListViewConfig.STREAMER_VERSION_COLUMN_ID:
                        if (ColumnWidthSrsVersion > defaultWidth)
                        {
                            column.Width = ColumnWidthSrsVersion;
                        }
                        else
                        {
                            column.Width = _columnWidthSrsVersion;
                        }
                        column.Visible = ViewSettings.ShowSrsVersion;
                        break;
                    case ComputerListViewConfig.WANIP_COLUMN_ID:
                        if (ColumnWidthWANIP > defaultWidth)
                        {
                            column.Width = ColumnWidthWANIP;
                        }
                        else
                        {
                            column.Width = _columnWidthWANIP;
                        }
                        column.Visible = ViewSettings.ShowWANIP;
                        break;
                    case ComputerListViewConfig.LANIP_COLUMN_ID:
                        if (ColumnWidthLANIP > defaultWidth)
                        {
                            column.Width = ColumnWidthLANIP;
                        }
                        else
                        {
                            column.Width = _columnWidthLANIP;
                        }
                        column.Visible = ViewSettings.ShowLANIP;
                        break;
                    // Unrecognized ids are dropped from the exported config rather than passed
                    // through.
                    default:
                        skip = true;
                        break;
                }
                if (!skip)
                {
                    viewConfig.AddColumn(column, true);
                }
            }

            {
                // Favorite is always exported last with a fixed width of 20, whatever position it
                // had in the view.
                viewConfig.AddColumn(new ColumnConfig(ComputerListViewConfig.FAVORITE_COLUMN_ID, 20.0, ViewSettings.ShowFavorite), true);
            }
            return true;
        }

        /// <summary>
        /// Each linker is created at most once, so repeated calls keep the existing menus. Both top
        /// items share the model name and automation id "MoreAction".
        /// </summary>
        private void InitMoreMenu()
        {
            if (MoreActionsMenuLinker == null)
            {
                MoreActionsMenuLinker = new MoreMenuLinker();
                // CollapseInReverseOrder is set before the top item is added, and the linker's
                // MenuItems are then exposed through the tab's collection properties for binding.
                MoreActionsMenuLinker.CollapseInReverseOrder = true;
                MoreActionsMenuLinker.AddTopMenuItem(
                    new IconMenuItem(
                        Resources.IDS_SOS_INVITATION_MORE,
                        "icon_action_row_more_action")
                    {
                        ModelName = "MoreAction",
                        AutomationId = "MoreAction",
                        Width = 32,
                        Height = 32,
                        ImageMargin = new Thickness(4)
                    });

                // The property holds the linker's own MenuItems instance. Later changes made
                // through the linker show up through this property.
                MoreActionsMenuItems = MoreActionsMenuLinker.MenuItems;
            }

            if (MorePageMenuLinker == null)
            {
                MorePageMenuLinker = new MoreMenuLinker();
                MorePageMenuLinker.CollapseInReverseOrder = true;
                // The more-pages top item uses a literal "Tools" title instead of a resource
                // string.
                MorePageMenuLinker.AddTopMenuItem(
                    new IconMenuItem(
                        "Tools",
                        "icon_action_row_more_page")
                    {
                        ModelName = "MoreAction",
                        AutomationId = "MoreAction",
                        Width = 32,
                        Height = 32,
                        ImageMargin = new Thickness(4)
                    });
                MorePagesMenuItems = MorePageMenuLinker.MenuItems;
            }
        }

        /// <summary>
        /// Refreshes icons on nine menu collections and the gear settings on the calling thread.
        /// The per-streamer refresh runs on a thread-pool task that is not awaited, so it may still
        /// be running when this method returns.
        /// </summary>
        public void InvalidateMenuIcons()
        {
            // A collection added to the tab later must be added to this array to take part in icon
            // refreshes.
            var menus = new[] { MainMenuItems ,OtherPagesMenuItems, MorePagesMenuItems,RightMenuItems,ActionsMenuItems, MoreActionsMenuItems, FieldFilterMenuItems, ServerPopupMenu, GroupMenuItems };
            foreach (var item in menus)
            {
                UIOperation.InvalidateMenuIcons(item);
            }
            GearSettings.InvalidateMenuIcons();
            // ToList takes a snapshot on the calling thread, so the background loop does not
            // enumerate CurrentStreamerCollection while it is being changed.
            var streamers = CurrentStreamerCollection.ToList();
            Task.Run(() =>
            {
                foreach (var streamerInStreamerCollection in streamers)
                {
                    streamerInStreamerCollection.InvalidateMenuIcons();
                }
            });

        }

        /// <summary>
        /// Copies the device icon of the streamer whose UUID matches GearSettings.UUID, then
        /// refreshes the collection's default view so bound items pick up changed icons. With no
        /// match, GearSettings keeps its icon but the view is still refreshed.
        /// </summary>
        public void InvalidateDeviceIcon()
        {
            // TryFinding is given null as its fallback, so a missing match yields null instead of
            // an exception.
            var streamer = CurrentStreamerCollection.TryFinding(o => o.UUID == GearSettings.UUID, null);
            if (streamer != null)
            {
                GearSettings.DeviceIcon = streamer.DeviceIcon;
            }
            // Refresh on an ICollectionView rebuilds the view, which re-applies sorting, filtering
            // and grouping. GetDefaultView can return null, hence the null-conditional call.
            var view = CollectionViewSource.GetDefaultView(CurrentStreamerCollection);
            view?.Refresh();
        }

        /// <summary>
        /// Sets the same enabled state on five toolbar items. Any item that is still null is
        /// skipped rather than created.
        /// </summary>
        public void EnableActionsMenu(bool enable)
        {
            if (AddFavoriteMenuOnToolbar != null)
            {
                AddFavoriteMenuOnToolbar.IsEnabled = enable;
            }

            if (RemoveFavoriteMenuOnToolbar != null)
            {
                RemoveFavoriteMenuOnToolbar.IsEnabled = enable;
            }

            if (AddShortcutToDesktopMenuOnToolbar != null)
            {
                AddShortcutToDesktopMenuOnToolbar.IsEnabled = enable;
            }

            if (AssignGroupMenuOnToolbar != null)
            {
                AssignGroupMenuOnToolbar.IsEnabled = enable;
            }

            if (ActionsMenuOnToolbar != null)
            {
                ActionsMenuOnToolbar.IsEnabled = enable;
            }
        }

        /// <summary>
        /// Has an empty body, so selection count changes have no effect here.
        /// </summary>
        public void OnSelectedItemCountChanged(int oldValue, int newValue)
        {
        }

        /// <summary>
        /// Returns true when the business team role is Admin or Owner, or when policy sets
        /// AccessComputerNotes above Disabled. Returns false when the instance is not a
        /// TabCommonSession.
        /// </summary>
        public bool IsSupportShowNotes()
        {
            bool ret = false;
            if (this is TabCommonSession session)
            {
                // A null SessionData or null BusinessTeam makes the role comparisons false. A null
                // PolicySrc makes the lifted > comparison false too, so missing data counts as no
                // support.
                ret = (session.SessionData?.TeamFeaturesInfo.BusinessTeam?.Role == TeamUserRole.Admin
                               || session.SessionData?.TeamFeaturesInfo.BusinessTeam?.Role == TeamUserRole.Owner)
                               || session.SessionData?.PolicySrc?.UIControl.AccessComputerNotes > AccessSrsNotesDef.Disabled;
            }
            return ret;
        }
        #endregion

        #region Menu Init
        /// <summary>
        /// Each call builds a new system-tools menu and replaces MenuSystemTool, so earlier
        /// instances are no longer referenced here. Clicking the top item goes through
        /// CommandAction. Each child carries an Action string that the command handling reads.
        /// </summary>
        public void ConstructSystemToolMenu()
        {
            // The top item's model name and automation id both use MODELNAME_MENU_SYSTEM_TOOLS, so
            // lookups by model name find this menu.
            var topMenu = new IconMenuItem(
                Resources.IDS_PREMIUM_TOOL,
                "icon_action_tools_system_tools")
            {
                ModelName = MODELNAME_MENU_SYSTEM_TOOLS,
                AutomationId = MODELNAME_MENU_SYSTEM_TOOLS,
                Width = 32,
                Height = 32,
                ImageMargin = new Thickness(3),
                CommandAction = CommandAction,
            };

            var subMenu = new DrawIconAndText(
                Resources.IDS_PREMIUM_TOOL_TASK_MANAGER,
                "icon_system_tools_task_manager")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            // The four LaunchSession actions in this menu differ only in their last field. The
            // field values are given as they stand and must match whatever parses these strings.
            subMenu.Action = "LaunchSession````13``0";
            topMenu.Children.Add(subMenu);

            subMenu = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_SERVICE_MANAGER, "icon_system_tools_service_manager")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            subMenu.Action = "LaunchSession````13``1";
            topMenu.Children.Add(subMenu);

            subMenu = new DrawIconAndText(
                Resources.IDS_PREMIUM_TOOL_REGISTRY_EDITOR,
                "icon_system_tools_registry_editor")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            subMenu.Action = "LaunchSession````13``2";
            topMenu.Children.Add(subMenu);

            subMenu = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_DEVICE_MANAGER, "icon_system_tools_device_manager")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            subMenu.Action = "LaunchSession````13``3";
            topMenu.Children.Add(subMenu);

            subMenu = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_RUN_TASK, "icon_system_tools_run_task")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            // This entry uses a different action name, ShowRunTask, instead of the LaunchSession
            // form used by the other four.
            subMenu.Action = "ShowRunTask````1";
            topMenu.Children.Add(subMenu);

            // Assigned after all five children are added, so anything bound to MenuSystemTool sees
            // a complete menu.
            MenuSystemTool = topMenu;
        }

        /// <summary>
        /// Builds a new command menu with two children and replaces MenuCmptV2 on each call. The
        /// top item uses the model name and automation id "Cmpt2".
        /// </summary>
        public void ConstructCmpt2Menu()
        {
            var topMenu = new IconMenuItem(Resources.IDS_CMPT_TOOLTIP, "icon_action_tools_command")
            {
                ModelName = "Cmpt2",
                AutomationId = "Cmpt2",
                Width = 32,
                Height = 32,
                ImageMargin = new Thickness(3),
                CommandAction = CommandAction,
            };

            var subMenu = new DrawIconAndText(Resources.IDS_REMOTE_COMMAND_V2_CMD, "icon_cmpt_cmpt")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            // The two LaunchSession actions here share a middle field and differ only in the last
            // one.
            subMenu.Action = "LaunchSession````6``0";
            topMenu.Children.Add(subMenu);

            subMenu = new DrawIconAndText(Resources.IDS_REMOTE_COMMAND_V2_POWER_SHELL, "icon_cmpt_powershell")
            {
                Parent = topMenu,
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            subMenu.Action = "LaunchSession````6``2";
            topMenu.Children.Add(subMenu);

            MenuCmptV2 = topMenu;
        }

        /// <summary>
        /// Rebuilds both action menus. Calling it again replaces MenuSystemTool and MenuCmptV2 with
        /// new objects.
        /// </summary>
        public void InitActionMenuOnStreamerList()
        {
            ConstructSystemToolMenu();
            ConstructCmpt2Menu();
        }

        /// <summary>
        /// Maps a property name to a SortingColumnIndex by its position in _sortingPropertyNames,
        /// so the array order must match the enum order. An unknown or null name falls back to
        /// Name.
        /// </summary>
        public SortingColumnIndex FromPropertyName(string name)
        {
            int index = 0;
            // Comparison is ordinal and case-sensitive. With duplicate entries the first match
            // wins, and the loop stops there.
            foreach (string propName in _sortingPropertyNames)
            {
                if (propName == name)
                {
                    break;
                }

                index++;
            }

            // When nothing matched, index equals the array length. For example, three names and no
            // match gives 3, which fails this check and returns Name.
            if (index < _sortingPropertyNames.Length)
                return (SortingColumnIndex)index;

            return SortingColumnIndex.Name;
        }

        /// <summary>
        /// Only an IconMenuItem in _menuExpandOrCollapseAllGroups is changed. Otherwise nothing
        /// happens, including to the default expanded state.
        /// </summary>
        public void SetExpandGroupMenu(bool expand)
        {
            if (_menuExpandOrCollapseAllGroups is IconMenuItem item)
            {
                // expand true makes the item offer expand-all with the ExpandAllGroup action and
                // sets the default for groups to collapsed. expand false offers collapse-all and
                // defaults groups to expanded.
                if (expand)
                {
                    item.Title = Resources.IDS_MENU_VIEW_EXPAND_ALL;
                    item.IconUri = "icon_action_row_expand";
                    item.Action = "ExpandAllGroup";
                    // StreamerDetails.DefaultGroupExpandedState is written here, so every caller
                    // of this method also changes the default group state.
                    StreamerDetails.DefaultGroupExpandedState = false;
                }
                else
                {
                    item.Title = Resources.IDS_MENU_VIEW_COLLAPSE_ALL;
                    item.IconUri = "icon_action_row_collapse";
                    item.Action = "CollapseAllGroup";
                    StreamerDetails.DefaultGroupExpandedState = true;
                }
            }
        }

        /// <summary>
        /// Creates the add-shortcut menu once, parented to the tab, and fills its children when
        /// needed. Several entries share the same title and icon and are told apart by ModelName.
        /// </summary>
        private void InitShareOptions()
        {
            if (MenuAddShortcut == null)
            {
                MenuAddShortcut = new DrawIconAndText(
                                Resources.IDS_CREATE_SHORT_ADD_TO_DT, "icon_action_menu_add_shortcut")
                {
                    Parent = this,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
            }

            // Fewer than four children means the list is rebuilt from scratch. A full build adds
            // five top-level children, so later calls see five and leave the menu alone.
            if (MenuAddShortcut.Children.Count < 4)
            {
                // Clearing first keeps a partly filled list from ending up with duplicate entries
                // after the rebuild.
                MenuAddShortcut.Children.Clear();
                MenuAddShortcut.Children.Add(new DrawIconAndText(
                    Resources.IDS_COMMON_REMOTE_SESSION, "icon_action_tools_connect")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_REMOTE,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                });

                MenuAddShortcut.Children.Add(new DrawIconAndText(
                    Resources.IDS_TOOLBAR_FILE_TRANSFER, "icon_action_tools_file_transfer")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_FILE_TRANSFER,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                });

                MenuAddShortcut.Children.Add(new DrawIconAndText(
                    Resources.IDS_SSH_TOOLTIP, "icon_action_tools_command")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_SSH,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                });

                MenuAddShortcut.Children.Add(new DrawIconAndText(
                    Resources.IDS_CMPT_TOOLTIP, "icon_action_tools_command")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_CMPT2_MAC,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                });

                // Created as a local so its two child entries can be added to it after it is
                // placed in the menu.
                var topCompt2 = new DrawIconAndText(
                    Resources.IDS_CMPT_TOOLTIP, "icon_action_tools_command")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_CMPT2_TOP,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                MenuAddShortcut.Children.Add(topCompt2);

                // The child entries set Parent to MenuAddShortcut, not to topCompt2, while being
                // added to topCompt2's Children.
                topCompt2.Children.Add(new DrawIconAndText(
                    Resources.IDS_REMOTE_COMMAND_V2_CMD, "icon_cmpt_cmpt")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_CMPT2,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                });

                topCompt2.Children.Add(new DrawIconAndText(
                    Resources.IDS_REMOTE_COMMAND_V2_POWER_SHELL, "icon_cmpt_powershell")
                {
                    Parent = MenuAddShortcut,
                    ModelName = MODELNAME_MENU_ADD_SHORTCUT_CMPT2_POWERSHELL,
                    IsCheckable = false,
                    Width = 24,
                    Height = 24,
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                });
            }
        }

        #endregion
    }
}
