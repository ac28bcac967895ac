/*
 * Builds and maintains the computer list tab's toolbar menus: the sorting ribbon, the field-filter
 * checklist, the buttons for other pages and the right-hand toolbar. Each toolbar button also gets
 * a 24-pixel twin for a "more" overflow menu. MoreActionsMenuLinker or MorePageMenuLinker pairs
 * each twin with the toolbar items it stands for. Menu state is driven from settings:
 * SetSortingMenu checks the sort menu items from a column and direction, and DetermineFieldFilter
 * checks filter items from the SearchFilter bitmask in the session preferences.
 * SaveSortingRule2Preference and SaveGearSettings write state back to the preferences.
 * InitSortingMenu has to run before InitMenuRight, because the right-hand toolbar copies
 * _sortingMenuGroup, which only InitSortingMenu fills.
 */
using ChromeTabs;
using CommunityToolkit.Mvvm.Input;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Timers;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Threading;
using solmetix.Iris;
using solmetix.Log;
using static solmetix.ViewModel.TabComputerList;

using System.Windows.Controls;

namespace solmetix.ViewModel
{
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
    {

        #region Sorting
        /// <summary>
        /// Builds two parents with the same children: a 48x32 toolbar icon (sorting) and a 24x24
        /// entry for the more-actions menu (gridSorting). Both hold the same group-sort submenu,
        /// separator and computer-sort submenu instances, so a check made through either menu shows
        /// in both. The toolbar icon's children end up as [0] sort groups, [1] separator, [2] sort
        /// computers.
        /// </summary>
        public void InitSortingMenu()
        {
            // The collection is created only when missing, so items from an earlier call are kept
            // and new ones are appended after them.
            if (SortingMenuItems == null)
            {
                SortingMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            // One variable is reused for every item created below; whatever it last referred to is
            // the item the next Add call inserts.
            ToolMenuItem spaceMenuItem = null;

            // =========== Begin for Ribbon style Sorting Menu ==========
            IconMenuItem sorting = new IconMenuItem(solmetix.Properties.Resources.IDS_MENU_SORT_TOOLTIP, "icon_action_row_sort")
            {
                ModelName = "Sort",
                AutomationId = "Sort",
                IsCheckable = false,
                Width = 48,
                Height = 32,
                ImageMargin = new Thickness(0),
            };

            DrawIconAndText gridSorting = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_SORT_TOOLTIP, "icon_action_row_more_action_sort")
            {
                ModelName = "MoreSorting",
                AutomationId = "MoreSorting",
                IsCheckable = false,
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };

            // The group-sort submenu header is not checkable; it only holds the ascending and
            // descending radio items.
            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_GROUPS, null)
            {
                Parent = this,
                IsCheckable = false,
                AutomationId = "SortGroups",
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            // The same instance goes into both parents so that the two menus share one object and
            // its check state.
            sorting.Children.Add(spaceMenuItem);
            gridSorting.Children.Add(spaceMenuItem);
            // SetSortingMenu keeps this reference and picks child 0 for ascending or child 1 for
            // descending, so those two items must stay first and in that order.
            MenuSortGroups = spaceMenuItem;

            // Ascending starts checked, which makes it the default group order until
            // SetSortingMenu is called.
            DrawIconAndText item = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_ASCENDING, null)
            {
                Parent = MenuSortGroups,
                RadioGroup = RADIOGROUP_SORT_BY_GROUP,
                ModelName = MODELNAME_MENU_SORT_BY_GROUP_ASCENDING,
                IsCheckable = true,
                IsChecked = true,
                AutomationId = "GroupAscending",
                Action = string.Format("{0}{1}{2}{1}{3}", "SortBy", "``", (int)SortingColumnIndex.GroupTree, (int)ListSortDirection.Ascending),
                IsTextVisible = Visibility.Visible,
            };
            MenuSortGroups.Children.Add(item);

            item = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_DESCENDING, null)
            {
                Parent = MenuSortGroups,
                RadioGroup = RADIOGROUP_SORT_BY_GROUP,
                ModelName = MODELNAME_MENU_SORT_BY_GROUP_DESCENDING,
                IsCheckable = true,
                AutomationId = "GroupDescending",
                Action = string.Format("{0}{1}{2}{1}{3}", "SortBy", "``", (int)SortingColumnIndex.GroupTree, (int)ListSortDirection.Descending),
                IsTextVisible = Visibility.Visible,
            };
            MenuSortGroups.Children.Add(item);

            // A single separator instance is shared by both parents, like the submenus around it.
            spaceMenuItem = new SplitMenuItem();
            sorting.Children.Add(spaceMenuItem);
            gridSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_COMP, null)
            {
                Parent = this,
                IsCheckable = false,
                AutomationId = "SortComputers",
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            sorting.Children.Add(spaceMenuItem);
            gridSorting.Children.Add(spaceMenuItem);
            // SetSortingMenu uses this reference both to change the header title and to check the
            // column and direction items.
            MenuSortComputers = spaceMenuItem;

            // This is the item added just above, the same object as MenuSortComputers. The column
            // and direction radio items below are its children.
            ToolMenuItem gridMenuSorting = sorting.Children.Last();
            // The position of each column item in this submenu must equal the integer value of its
            // SortingColumnIndex. SetSortingMenu checks Children[(int)index] directly, so a new
            // column has to be inserted where its enum value points.
            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_DLG_SP_VAULT_LIST_COL_COMPUTER_NAME, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_COMPUTER_NAME,
                IsCheckable = true,
                IsChecked = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.ComputerName),
                AutomationId = "SortByComputerName",
                IsTextVisible = Visibility.Visible,
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_DEV_NAME, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_DEVICE_NAME,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.DeviceName),
                AutomationId = "SortByDeviceName",
                IsTextVisible = Visibility.Visible,
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_COMPUTER_LIST_GROUP, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_GROUP,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.Group),
                AutomationId = RADIOGROUP_SORT_BY_GROUP,
                IsTextVisible = Visibility.Visible,
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_OS_LOGON, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_LOGGEDIN_USER,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.LoggedInUser),
                AutomationId = "SortByLoggedInUser",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SESSION_NOTE_TXT_NOTES_HEADER, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_NOTES,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.Notes),
                AutomationId = "SortByNotes",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_IP, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_WANIP,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.WANIP),
                AutomationId = "SortByWANIP",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_PRIVATE_IP, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_LANIP,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.LANIP),
                AutomationId = "SortByLANIP",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            
            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_VERSION, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_STREAMER_VERSION,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.StreamerVersion),
                AutomationId = "SortByStreamerVersion",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_FILTER_FAVORITES, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_FAVORITES,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.Favorites),
                AutomationId = "SortByFavorites",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SOS_INVITATION_OS, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_OS,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.OSType),
                AutomationId = "SortByOS",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            // The title joins the online and offline labels with a slash, because this one column
            // sorts by the online/offline state.
            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SHOW_ONLINE + "/"+ solmetix.Properties.Resources.IDS_MENU_VIEW_SHOW_OFFLINE, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_ONLINE,
                IsCheckable = true,
                Action = string.Format("{0}{1}{2}", "SortBy", "``", (int)SortingColumnIndex.ShowOfflineOnline),
                AutomationId = "SortByOnline",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            // This separator divides the column radio group from the direction radio group inside
            // the same submenu.
            spaceMenuItem = new SplitMenuItem();
            gridMenuSorting.Children.Add(spaceMenuItem);

            // The child count is read just before the ascending item is added, so ascending sits
            // at this index and descending at the next. With the 11 column items plus one
            // separator above, the value is 12.
            StartIndexOfSortDirection = gridMenuSorting.Children.Count;
            // Direction items use their own radio group, so a direction stays checked beside a
            // column. Like the group-sort default, ascending starts checked.
            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_ASCENDING, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN_DIRECTION,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_ASCEDNDING,
                IsCheckable = true,
                IsChecked = true,
                AutomationId = "ColumnAscending",
                Action = "ColumnAscending",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            spaceMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_DESCENDING, null)
            {
                Parent = gridMenuSorting,
                RadioGroup = RADIOGROUP_SORT_BY_COLUMN_DIRECTION,
                ModelName = MODELNAME_MENU_SORT_BY_COLUMN_DESCEDNDING,
                IsCheckable = true,
                AutomationId = "ColumnDescending",
                Action = "ColumnDescending",
                IsTextVisible = Visibility.Visible
            };
            gridMenuSorting.Children.Add(spaceMenuItem);

            // Only the toolbar icon goes into SortingMenuItems. The more-actions twin is reachable
            // only through the linker pairing below.
            SortingMenuItems.Add(sorting);

            // _sortingMenuGroup holds the spacers, separator and sort icon that InitMenuRight
            // later copies, in this order, into RightMenuItems.
            _sortingMenuGroup.Add(new SpaceMenuItem { SpaceWidth = 2 });
            _sortingMenuGroup.Add(sorting);
            _sortingMenuGroup.Add(new SpaceMenuItem { SpaceWidth = 3 });
            _sortingMenuGroup.Add(new SplitMenuItem());
            _sortingMenuGroup.Add(new SpaceMenuItem { SpaceWidth = 4 });
            // The more-actions entry is paired with the whole group, so spacing and separator are
            // handed to the linker together with the sort icon.
            MoreActionsMenuLinker.AddComponentPair(gridSorting, _sortingMenuGroup.ToArray());
            // =========== End of Ribbon style Sorting Menu ==========. 

        }

        /// <summary>
        /// Reflects the current sort in the menu. For the group tree it checks the ascending or
        /// descending item under MenuSortGroups. For any other column it checks that column and the
        /// direction item, and appends the column's title to the computer-sort header.
        /// </summary>
        private void SetSortingMenu(SortingColumnIndex index, ListSortDirection direction)
        {
            // An empty collection means InitSortingMenu has not built the menu yet, so there is
            // nothing to check.
            if (SortingMenuItems.Count <= 0)
            {
                return;
            }

            if (index == SortingColumnIndex.GroupTree)
            {
                if (MenuSortGroups != null)
                {
                    // Child 0 is the ascending item and child 1 the descending item, following the
                    // order in which InitSortingMenu added them.
                    int i = direction == ListSortDirection.Ascending ? 0 : 1;
                    MenuSortGroups.Children[i].IsChecked = true;
                }
            }
            else
            {
                if (MenuSortComputers != null)
                {
                    // The enum value is used directly as a child index, which depends on the
                    // column items being added in enum order.
                    int i = (int)index;
                    // The header becomes the sort-computers label, a space, and the chosen
                    // column's title, so the menu shows which column is active.
                    MenuSortComputers.Title = solmetix.Properties.Resources.IDS_MENU_VIEW_SORT_COMP + " " + MenuSortComputers.Children[i].Title;
                    MenuSortComputers.Children[i].IsChecked = true;
                    // For example, with StartIndexOfSortDirection at 12, Descending gives 13, the
                    // descending radio item.
                    i = StartIndexOfSortDirection + (direction == ListSortDirection.Ascending ? 0 : 1);
                    MenuSortComputers.Children[i].IsChecked = true;
                }
            }
        }
        #endregion

        /// <summary>
        /// Stores the active sort rules as one bitmask with a bit per SortingColumnIndex, plus two
        /// direction flags. Example: a group sort plus a Column1 sort on ComputerName gives (1
        /// &lt;&lt; GroupTree) | (1 &lt;&lt; ComputerName).
        /// </summary>
        private void SaveSortingRule2Preference()
        {
            TabCommonSession session = this;
            // Because session is this, the check only guards against a missing SessionData.
            if (session?.SessionData != null)
            {
                // The bitmask starts at zero, so with no sort descriptions the stored sort type is
                // 0.
                uint v = 0;
                // A group sort is recorded as the GroupTree bit, and its direction goes to its own
                // flag, apart from the column direction.
                if (SortDescriptions.ContainsKey(SortingKey.Group))
                {
                    v |= 1U << (int)SortingColumnIndex.GroupTree;
                    session.SessionData.Preference.SortGroupAscending = (SortDescriptions[SortingKey.Group].Direction == ListSortDirection.Ascending);
                }
                if (SortDescriptions.ContainsKey(SortingKey.Column2))
                {
                    TabComputerList.SortingColumnIndex index = TabComputerList.SortingColumnIndex.GroupTree;
                    // The property name of the sort description is mapped back to a column index
                    // so that the right bit can be set.
                    index = FromPropertyName(SortDescriptions[SortingKey.Column2].PropertyName);
                    v |= 1U << (int)index;
                    // Column2 and Column1 share the single SortServerAscending flag.
                    session.SessionData.Preference.SortServerAscending = (SortDescriptions[SortingKey.Column2].Direction == ListSortDirection.Ascending);
                }
                if (SortDescriptions.ContainsKey(SortingKey.Column1))
                {
                    TabComputerList.SortingColumnIndex index = TabComputerList.SortingColumnIndex.GroupTree;
                    index = FromPropertyName(SortDescriptions[SortingKey.Column1].PropertyName);
                    v |= 1U << (int)index;
                    // Column1 is handled after Column2, so when both exist the flag ends up
                    // holding Column1's direction.
                    session.SessionData.Preference.SortServerAscending = (SortDescriptions[SortingKey.Column1].Direction == ListSortDirection.Ascending);
                }
                // The combined mask is assigned first and then persisted by SaveSortType, so this
                // assignment has to come before that call.
                session.SessionData.Preference.SortServerType = v;
                session.SessionData.Preference.SaveSortType();
            }
        }


        #region FieldFilter Menu

        /// <summary>
        /// Builds one filter icon whose checkable children choose the fields a search matches
        /// against. The Id of each child, 0 through 6, is its bit position in the SearchFilter
        /// preference. The last item clears all filters.
        /// </summary>
        public void InitFieldFilterMenu()
        {
            if (FieldFilterMenuItems == null)
            {
                FieldFilterMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            IconMenuItem item0 = new IconMenuItem(solmetix.Properties.Resources.IDS_SEARCH_FILTER, "icon_action_row_more_action_filter")
            {
                ModelName = "FieldFilter",
                AutomationId = "FieldFilter",
                Width = 24,
                Height = 24,
                ImageMargin = new Thickness(4)
            };

            // StayOpenOnClick keeps the dropdown open, so several fields can be toggled in one
            // visit.
            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_SEARCH_FILTER_GROUP_NAME, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 0,
                IsToolTipEnabled = true,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_DLG_SP_VAULT_LIST_COL_COMPUTER_NAME, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 1,
                IsToolTipEnabled = true,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_DEV_NAME, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 2,
                IsToolTipEnabled = true,
                IsEnabled = ViewSettings.ShowDeviceName,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_OS_LOGON, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 3,
                IsToolTipEnabled = true,
                IsEnabled = ViewSettings.ShowLogonUser,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_SESSION_NOTE_TXT_NOTES_HEADER, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 4,
                IsToolTipEnabled = true,
                IsEnabled = ViewSettings.ShowDescription,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_SEARCH_FILTER_IP, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 5,
                IsToolTipEnabled = true,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_SRVSET_VERSION, null)
            {
                Parent = this,
                Action = "FieldFilter",
                IsCheckable = true,
                StayOpenOnClick = true,
                Id = 6,
                IsToolTipEnabled = true,
                IsEnabled = ViewSettings.ShowSrsVersion,
                ToolTip = solmetix.Properties.Resources.IDS_SEARCH_FILTER_NOT_SHOWN,
                IsTextVisible = Visibility.Visible
            });

            // The separator marks the end of the field items: WholeFiledsAsFilter and
            // ClearFieldFilter stop iterating when they reach it.
            item0.Children.Add(new SplitMenuItem());
            // The clear-all item is not checkable and has no Id assigned here, so it is not one of
            // the bit-mapped fields.
            item0.Children.Add(new DrawIconAndText(solmetix.Properties.Resources.IDS_COMMON_CLEAR_ALL, null)
            {
                Parent = this,
                Action = "ClearAllFieldFilter",
                IsCheckable = false,
                StayOpenOnClick = false,
                IsTextVisible = Visibility.Visible
            });

            // This icon must stay at index 0, since DetermineFieldFilter, WholeFiledsAsFilter and
            // ClearFieldFilter all read FieldFilterMenuItems[0].
            FieldFilterMenuItems.Add(item0 as ToolMenuItem);
            // This call comes after the Add so that DetermineFieldFilter finds the new menu at
            // index 0 and sets the initial checks from the saved preference.
            DetermineFieldFilter();
        }

        /// <summary>
        /// Checks each filter item whose bit is set in SearchFilter and unchecks the rest. Without
        /// a built menu it returns at once.
        /// </summary>
        public void DetermineFieldFilter()
        {
            if (FieldFilterMenuItems.Count <= 0)
            {
                return;
            }

            CLogger.LOG_DEBUG(ModuleName, "initial SearchFilter 0x{0:X8}", SessionData.Preference.SearchFilter);
            foreach (var subMenu in FieldFilterMenuItems[0].Children)
            {
                // Only items with a non-negative Id take part, since the Id is used as a shift
                // count.
                if (subMenu.Id >= 0)
                {
                    // Example: a SearchFilter of 0x05 has bits 0 and 2 set, so the group-name and
                    // device-name items are checked and the others are unchecked.
                    subMenu.IsChecked = ((1L << subMenu.Id) & SessionData.Preference.SearchFilter) > 0;
                }
            }
        }
        #endregion

        #region Other Pages

        /// <summary>
        /// Builds the navigation buttons, each a 32-pixel toolbar icon with a 24-pixel twin for the
        /// more-pages menu. Each twin is paired through MorePageMenuLinker with its toolbar icon,
        /// or with the icon and its spacer. The toolbar items and twins are also kept in fields for
        /// use elsewhere in the class.
        /// </summary>
        public void InitMenuOtherPages()
        {
            if (OtherPagesMenuItems == null)
            {
                OtherPagesMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            ToolMenuItem gotoMenuItem = null;
            ToolMenuItem gridMenuItem = null;

            // The leading spacer, vertical separator and spacer go only into the toolbar
            // collection and are not paired with any twin.
            OtherPagesMenuItems.Add(new SpaceMenuItem { SpaceWidth = 4 });
            OtherPagesMenuItems.Add(new VerticalSplitMenuItem());
            OtherPagesMenuItems.Add(new SpaceMenuItem { SpaceWidth = 4 });

            gotoMenuItem = new IconMenuItem(solmetix.Properties.Resources.IDS_MENU_SOS_DEF, "icon_main_nav_sos")
            {
                Parent = this,
                AutomationId = "GotoSos",
                Width = 32,
                Height = 32,
                ImageMargin = new Thickness(4),
                Action = "GotoSos"
            };
            MenuSos = gotoMenuItem;
            OtherPagesMenuItems.Add(gotoMenuItem as IconMenuItem);

            gridMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_SOS_DEF, "icon_main_nav_sos")
            {
                Parent = this,
                AutomationId = "GotoSos",
                Width = 24,
                Height = 24,
                Action = "GotoSos",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            SubMenuSos = gridMenuItem as DrawIconAndText;
            // The first twin is paired with its icon alone, while the later twins below are paired
            // with a spacer plus icon group.
            MorePageMenuLinker.AddComponentPair(gridMenuItem as DrawIconAndText, gotoMenuItem);

            // The spacer in front of the service desk icon is grouped with it, so both are handed
            // to the linker as one unit for that twin.
            List<ToolMenuItem> gridMenuPagingGroup = new List<ToolMenuItem>();

            gotoMenuItem = new SpaceMenuItem { SpaceWidth = 4 };
            OtherPagesMenuItems.Add((gotoMenuItem));
            gridMenuPagingGroup.Add(gotoMenuItem);

            gotoMenuItem = new IconMenuItem(solmetix.Properties.Resources.IDS_SOS_SERVICE_DESK, "icon_main_nav_service_desk")
            {
                Parent = this,
                AutomationId = "GotoServiceDesk",
                Width = 32,
                Height = 32,
                ImageMargin = new Thickness(4),
                Action = "GotoServiceDesk"
            };
            MenuServiceDesk = gotoMenuItem;

            OtherPagesMenuItems.Add(gotoMenuItem as IconMenuItem);
            gridMenuPagingGroup.Add(gotoMenuItem);

            gridMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_SOS_SERVICE_DESK, "icon_main_nav_service_desk")
            {
                Parent = this,
                AutomationId = "GotoServiceDesk",
                Width = 24,
                Height = 24,
                Action = "GotoServiceDesk",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };

            SubMenuServiceDesk = gridMenuItem as DrawIconAndText;
            // ToArray takes a snapshot of the group list for the linker; the list is not used
            // again afterwards.
            MorePageMenuLinker.AddComponentPair(gridMenuItem as DrawIconAndText, gridMenuPagingGroup.ToArray());

            // Same spacer-plus-icon grouping as for service desk, here for the web console
            // buttons.
            List<ToolMenuItem> gridMenuControlGroup0 = new List<ToolMenuItem>();
            gotoMenuItem = new SpaceMenuItem { SpaceWidth = 4 };
            OtherPagesMenuItems.Add((gotoMenuItem));
            gridMenuControlGroup0.Add(gotoMenuItem);

            // The Action here is GotoWebConsoleByToolbar, not a plain goto name; the twin below
            // uses the same Action.
            gotoMenuItem = new IconMenuItem(solmetix.Properties.Resources.IDS_GOTO_PCP_TOOLTIP, "icon_main_nav_web_console")
            {
                Parent = this,
                AutomationId = "GotoWebConsole",
                Width = 32,
                Height = 32,
                ImageMargin = new Thickness(4),
                Action = "GotoWebConsoleByToolbar"
            };
            MenuWebConsole = gotoMenuItem;
            OtherPagesMenuItems.Add(gotoMenuItem as IconMenuItem);
            gridMenuControlGroup0.Add(gotoMenuItem);

            gridMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_GOTO_PCP_TOOLTIP, "icon_main_nav_web_console")
            {
                Parent = this,
                AutomationId = "GotoWebConsole",
                Width = 24,
                Height = 24,
                Action = "GotoWebConsoleByToolbar",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };

            SubMenuWebConsole = gridMenuItem as DrawIconAndText;
            MorePageMenuLinker.AddComponentPair(gridMenuItem as DrawIconAndText, gridMenuControlGroup0.ToArray());


            gotoMenuItem = new IconMenuItem(solmetix.Properties.Resources.IDS_LIST_INBOX, "icon_main_nav_inbox")
            {
                Parent = this,
                AutomationId = "GotoInbox",
                Width = 32,
                Height = 32,
                ImageMargin = new Thickness(4),
                Action = "GotoInbox"
            };
            MenuInbox = gotoMenuItem;

            gridMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_LIST_INBOX, "icon_main_nav_inbox")
            {
                Parent = this,
                AutomationId = "GotoInbox",
                Width = 24,
                Height = 24,
                Action = "GotoInbox",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
            };
            SubMenuInbox = gridMenuItem as DrawIconAndText;

        }
        #endregion

        /// <summary>
        /// Assembles the right-hand toolbar in display order: the first actions item, the first
        /// status item, the sorting group, the collapse/expand toggle, and then view settings. It
        /// also registers the matching more-actions entries.
        /// </summary>
        public void InitMenuRight()
        {
            if (RightMenuItems == null)
            {
                RightMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            // Only the first item of the actions and status collections is taken, and each is
            // skipped when its collection is null or empty.
            if (ActionsMenuItems != null && ActionsMenuItems.Count > 0)
            {
                RightMenuItems.Add(ActionsMenuItems[0]);
            }

            if (StatusMenuItems != null && StatusMenuItems.Count > 0)
            {
                RightMenuItems.Add(StatusMenuItems[0]);
            }

            // The sorting group is copied only when InitSortingMenu has already filled
            // SortingMenuItems. _sortingMenuGroup is filled by that same method.
            if (SortingMenuItems != null && SortingMenuItems.Count > 0)
            {
                foreach (var m in _sortingMenuGroup)
                {
                    RightMenuItems.Add(m);
                }
            }

            ToolMenuItem gotoMenuItem = null;
            ToolMenuItem gridMenuItem = null;
            // A separator paired with null adds a divider to the more-actions menu that has no
            // toolbar counterpart.
            MoreActionsMenuLinker.AddComponentPair(new SplitMenuItem(), null);

            // A single toolbar button starts as collapse-all. It is kept in
            // _menuExpandOrCollapseAllGroups so that the same object can be used as the collapse
            // twin's pair below.
            gotoMenuItem = new IconMenuItem(solmetix.Properties.Resources.IDS_MENU_VIEW_COLLAPSE_ALL, "icon_action_row_collapse")
            {
                Parent = this,
                AutomationId = "CollapseOrExpand",
                Width = 32,
                Height = 32,
                Action = "CollapseAllGroup"
            };
            _menuExpandOrCollapseAllGroups = gotoMenuItem;

            RightMenuItems.Add(gotoMenuItem);

            _menuExpandAllGroupInMore = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_EXPAND_ALL, "icon_action_row_more_action_expand")
            {
                Parent = this,
                AutomationId = "Expand",
                Width = 24,
                Height = 24,
                Action = "ExpandAllGroup",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            gridMenuItem = _menuExpandAllGroupInMore as DrawIconAndText;
            // The expand-all entry in the more menu is paired with null, meaning no toolbar item
            // stands for it.
            MoreActionsMenuLinker.AddComponentPair(gridMenuItem, null);

            _menuCollapseAllGroupInMore = new DrawIconAndText(solmetix.Properties.Resources.IDS_MENU_VIEW_COLLAPSE_ALL, "icon_action_row_more_action_collapse")
            {
                Parent = this,
                AutomationId = "Collapse",
                Width = 24,
                Height = 24,
                Action = "CollapseAllGroup",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };

            gridMenuItem = _menuCollapseAllGroupInMore as DrawIconAndText;

            // The collapse-all entry in the more menu is paired with the one toolbar toggle.
            MoreActionsMenuLinker.AddComponentPair(gridMenuItem, _menuExpandOrCollapseAllGroups);

            // The view-settings spacer and icon are grouped so that the more-menu twin is paired
            // with both.
            List<ToolMenuItem> gridMenuViewSettingGroup = new List<ToolMenuItem>();

            gotoMenuItem = new SpaceMenuItem { SpaceWidth = 4 };
            RightMenuItems.Add((gotoMenuItem));
            gridMenuViewSettingGroup.Add(gotoMenuItem);

            gotoMenuItem = new IconMenuItem(solmetix.Properties.Resources.IDS_VIEW_SETTINGS, "icon_action_row_view_settings")
            {
                Parent = this,
                AutomationId = "ViewSettings",
                Width = 32,
                Height = 32,
                Action = "ExpandOrCollapseViewSettings"
            };
            RightMenuItems.Add(gotoMenuItem);
            gridMenuViewSettingGroup.Add(gotoMenuItem);

            gridMenuItem = new DrawIconAndText(solmetix.Properties.Resources.IDS_VIEW_SETTINGS, "icon_action_row_more_action_view_settings")
            {
                Parent = this,
                AutomationId = "ViewSettings",
                Width = 24,
                Height = 24,
                Action = "ExpandOrCollapseViewSettings",

                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            MoreActionsMenuLinker.AddComponentPair(gridMenuItem as DrawIconAndText, gridMenuViewSettingGroup.ToArray());

        }

        /// <summary>
        /// Returns true when every counted field item has the same check state, all checked or all
        /// unchecked. Checked items add 1 and unchecked items subtract 1, so the sum's magnitude
        /// reaches n only when no states are mixed.
        /// </summary>
        private bool WholeFiledsAsFilter()
        {
            int count = 0;
            bool result = false;
            if (FieldFilterMenuItems.Count > 0)
            {
                // The loop covers no more items than _fieldFilterCondition has entries. For
                // example, seven filter items and a seven-entry array give n = 7.
                int n = Math.Min(FieldFilterMenuItems[0].Children.Count, _fieldFilterCondition.Length);
                for (int i = 0; i < n; i++)
                {
                    ToolMenuItem item = FieldFilterMenuItems[0].Children[i];
                    if (item is SplitMenuItem)
                    {
                        // If the separator is reached before n items, fewer than n are counted,
                        // |count| cannot equal n, and the result is false.
                        break;
                    }

                    if (item.IsChecked)
                    {
                        count++;
                    }
                    else
                    {
                        count--;
                    }
                }

                // With n = 7: all checked gives 7 and all unchecked gives -7, both true. Four
                // checked and three unchecked give 1, which is false.
                if (Math.Abs(count) == n)
                {
                    result = true;
                }
            }

            return result;
        }

        /// <summary>
        /// Unchecks every field item up to the separator and puts the filter icon back to the
        /// default image. It does nothing when the filter menu has not been built.
        /// </summary>
        private void ClearFieldFilter()
        {
            if (FieldFilterMenuItems.Count > 0)
            {
                foreach (var item in FieldFilterMenuItems[0].Children)
                {
                    if (item is SplitMenuItem)
                    {
                        break;
                    }

                    item.IsChecked = false;
                }

                FieldFilterMenuItems[0].IconUri = "icon_action_row_more_action_filter";
            }
        }

        /// <summary>
        /// Writes the gear-panel settings for the streamer identified by GearSettings.UUID.
        /// Resolution is always saved. DPI scale is saved only when the scale option is shown. The
        /// QUIC and legacy-mode options are saved per account only under the conditions below.
        /// Afterwards any in-progress name or note edits are cancelled.
        /// </summary>
        private void SaveGearSettings()
        {
            TabCommonSession session = this;
            if (session != null)
            {
                // The resolution combo-box index is converted to the resolution enum before it is
                // saved.
                solmetix.Common.EnumResolutions po = GearSettings.SelectedIndexToResolution(GearSettings.ResolutionSelectedIndex);
                session.SessionData.Preference.SaveResolution(po, GearSettings.UUID);
                object o;
                if (GearSettings.IsShowScale)
                {
                    int cvtScale = GearSettings.SelectedIndexToDpi(GearSettings.ScaleSelectedIndex);
                    session.SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.DpiScale, session.SessionData.BaseSetting.LoginInformation.Account, GearSettings.UUID,
                         cvtScale);
                }

                // The per-account QUIC value is written when an entry for this account and
                // streamer already exists (GetOption >= 0) or when the chosen value differs from
                // the global EnableQuic. Example: QUIC on, a global value of 0 and no stored entry
                // gives a saved 1. QUIC on with a global value of 1 and no entry writes nothing.
                if (session.SessionData.Preference.GetOption(SessionPreference.PreferenceOptionId.EnableQuicAccount, session.SessionData.BaseSetting.LoginInformation.Account,
                    GearSettings.UUID, out o) >= 0
                    || (GearSettings.EnableQuic && session.SessionData.Preference.EnableQuic <= 0)
                    || (!GearSettings.EnableQuic && session.SessionData.Preference.EnableQuic > 0))
                {
                    session.SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableQuicAccount, session.SessionData.BaseSetting.LoginInformation.Account, GearSettings.UUID,
                        GearSettings.EnableQuic ? 0x1 : 0x0);
                }
                // The same rule applies to legacy mode: it is saved when an account entry already
                // exists or when the chosen value differs from the PerformanceOptionAASwMode
                // client flag.
                if (session.SessionData.Preference.GetOption(SessionPreference.PreferenceOptionId.PerformanceOptAASwModeAccount, session.SessionData.BaseSetting.LoginInformation.Account,
                    GearSettings.UUID, out o) >= 0
                   || GearSettings.EnableLagacyMode != session.SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwMode)
                {
                    session.SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceOptAASwModeAccount, session.SessionData.BaseSetting.LoginInformation.Account, GearSettings.UUID,
                        GearSettings.EnableLagacyMode);
                }
            }
            // The two edit-cancel callbacks run after the settings are saved. The null-conditional
            // calls skip any callback that nobody has set.
            GearSettings.OnCancelEditingSrsName?.Invoke(false);
            GearSettings.OnCancelEditingNote?.Invoke();
        }

        /// <summary>
        /// Looks up the streamer by UUID, treated as a device-type unique ID, and asks the first
        /// match whether it supports the session type. It returns false when the lookup finds no
        /// streamer.
        /// </summary>
        public bool IsSupportSessionType(string srsUuid, SessionTypeDefs sessionType, bool checkSrsCapability)
        {
            bool isSupported = false;
            var list = VirtualStreamerCollection.GetStreamerInfo(srsUuid, solmetix.ViewModel.ClientData.TypeOfUniqueID.Device);
            if (list.Count() > 0)
            {
                isSupported = list.First().IsSupportSessionType(sessionType, checkSrsCapability);
            }

            return isSupported;
        }

        /// <summary>
        /// Returns a deferred LINQ query: it runs each time the result is enumerated, so it
        /// reflects the IsSelected values at that moment, not at the time of this call.
        /// </summary>
        public IEnumerable<string> GetSelectedServers()
        {
            return from s in CurrentStreamerCollection
                   where s.IsSelected
                   select s.UUID;
        }



    }
}
