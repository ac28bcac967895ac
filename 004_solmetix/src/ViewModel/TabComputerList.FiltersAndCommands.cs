/*
 * Keeps the computer list's filter predicates and turns commands from the settings, gear, inbox,
 * assign-group and run-task view models into actions on the list. AddFilter stores one predicate
 * per filter type in _filters, updates the status or field-filter menu items to match, saves the
 * choice through SessionData.Preference and then, unless told not to, calls AttachSource.
 * ClickHandler picks a branch by the runtime type of the returned view model and switches on the
 * action string. Streamer actions are built as strings joined by CmdSeparator and handed to
 * DashboardTask through Task.Run, or passed to CommandAction. Rename and note updates change the
 * local StreamerDetails only after the background call returns 20200.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using solmetix.Utilities;
using solmetix.Flows;
using solmetix.Cloud;
using solmetix.Log;
using solmetix.Properties;
using common;
using common.Utilities;
using Uri = System.Uri;

namespace solmetix.ViewModel
{
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
    {
        /// <summary>
        /// Adds or replaces the predicate stored in _filters under the filter type's int value. It
        /// also syncs the related menu state and saves the result to preferences. With refreshView
        /// false, AttachSource is skipped, so a caller can set several filters and refresh once. A
        /// type that has no case here changes nothing but still triggers the refresh.
        /// </summary>
        private void AddFilter(FilterType type, object param, bool refreshView = true)
        {
            switch (type)
            {
                case FilterType.Name:
                    {
                        // The existing entry is removed first because Dictionary.Add throws
                        // ArgumentException on a duplicate key, so this case always replaces
                        // rather than adds.
                        if (_filters.ContainsKey((int)type))
                        {
                            _filters.Remove((int)type);
                        }

                        // The lambda reads SearchText each time it runs, not when it is added, so
                        // a later SearchText change takes effect on the next evaluation. Both
                        // sides are lowered for a case-insensitive match; for example, SearchText
                        // "Lab" matches the name "MyLAB-01".
                        _filters.Add((int)type, (o) => (o is StreamerDetails w && w.Name.ToLower().Contains(SearchText.ToLower())));
                    }
                    break;

                case FilterType.Status:
                    {
                        if (_filters.ContainsKey((int)type))
                        {
                            _filters.Remove((int)type);
                        }

                        // param must be a string here, or the cast throws InvalidCastException.
                        // Any value other than the three model names adds no status predicate,
                        // leaves flag at 0 and checks the MODELNAME_MENU_STATUS_ALL menu item.
                        string tp = (string)param;
                        string modelName = MODELNAME_MENU_STATUS_ALL;
                        uint flag = 0;
                        if (tp == MODELNAME_MENU_STATUS_ONLINE)
                        {
                            // StreamerGroup items always pass the status predicates, so only
                            // StreamerDetails rows are narrowed.
                            _filters.Add((int)type, (o) => ((o is StreamerGroup) || (o is StreamerDetails w && w.IsOnline)));
                            modelName = MODELNAME_MENU_STATUS_ONLINE;
                            // flag gets one bit per status choice: online 0x01, offline 0x02,
                            // connecting 0x04. Bit 0x80 is added for Favorites, and the combined
                            // word is saved as the status filter preference.
                            flag = 0x01;
                        }
                        else if (tp == MODELNAME_MENU_STATUS_CONNECTING)
                        {
                            // Connecting requires both IsOnline and IsConnected, so it is a subset
                            // of the online rows.
                            _filters.Add((int)type, (o) => ((o is StreamerGroup) || (o is StreamerDetails w && w.IsOnline && w.IsConnected)));
                            modelName = MODELNAME_MENU_STATUS_CONNECTING;
                            flag = 0x04;
                        }
                        else if (tp == MODELNAME_MENU_STATUS_OFFLINE) //offline
                        {
                            _filters.Add((int)type, (o) => ((o is StreamerGroup) || (o is StreamerDetails w && !w.IsOnline)));
                            modelName = MODELNAME_MENU_STATUS_OFFLINE;
                            flag = 0x02;
                        }

                        // The menu sync and the preference save sit inside this check, so with no
                        // status menu items the new predicate is still set but nothing is saved.
                        if (StatusMenuItems.Count > 0)
                        {
                            ToolMenuItem modelWithRadio = ToolMenuItem.FindWithModelName(StatusMenuItems[0].Children, modelName);
                            if (modelWithRadio != null)
                            {
                                modelWithRadio.IsChecked = true;
                            }

                            // Favorites shares the saved flag word. Bit 0x80 is put back here so
                            // that saving a status choice keeps it; for example, Online with
                            // Favorites active saves 0x81.
                            if (_filters.ContainsKey((int)FilterType.Favorites))
                            {
                                flag |= 0x80;
                            }

                            // Any non-zero flag shows the selected filter icon. All without
                            // Favorites gives 0 and the plain icon.
                            if (flag != 0)
                            {
                                StatusMenuItems[0].IconUri = "icon_action_row_filter_selected";
                            }
                            else
                            {
                                StatusMenuItems[0].IconUri = "icon_action_row_filter";
                            }

                            SessionData?.Preference.SaveStatusFilter(flag);
                        }
                    }
                    break;

                // The tuple rows line up by index with FieldFilterMenuItems[0].Children and with
                // _fieldFilterCondition. IsMatched says whether that field's column is visible
                // under ViewSettings, so a hidden field never gets a search term. GroupName counts
                // as visible only with GroupView in single-column view, and with GroupView or
                // ShowCategory otherwise.
                case FilterType.AllFields:
                    {
                        // Current support fileds
                        (bool Checked, FilterType FilterType, bool IsMatched)[] searchFilterFields = new[] {
                            (false, FilterType.GroupName, ViewSettings.SingleColumnView ? ViewSettings.GroupView : (ViewSettings.GroupView || ViewSettings.ShowCategory)),
                            (false, FilterType.ComputerName, true),
                            (false, FilterType.DeviceName, ViewSettings.ShowDeviceName),
                            (false, FilterType.LogginUser, ViewSettings.ShowLogonUser),
                            (false, FilterType.Notes, ViewSettings.ShowDescription),
                            (false, FilterType.IP, true),
                            (false, FilterType.StreamerVersion, ViewSettings.ShowSrsVersion),
                        };

                        // Only the first N children are counted, where N is the smaller of the two
                        // lengths. Any one checked item switches the more-action icon to its
                        // selected form.
                        if (FieldFilterMenuItems.Count > 0)
                        {
                            int checkedCount = 0;
                            for (int i = 0; i < searchFilterFields.Length && i < FieldFilterMenuItems[0].Children.Count; i++)
                            {
                                if (FieldFilterMenuItems[0].Children[i].IsChecked)
                                {
                                    checkedCount++;
                                }
                            }

                            if (checkedCount > 0)
                            {
                                FieldFilterMenuItems[0].IconUri = "icon_action_row_more_action_filter_selected";
                            }
                            else
                            {
                                FieldFilterMenuItems[0].IconUri = "icon_action_row_more_action_filter";
                            }
                        }

                        // With an empty SearchText every Checked stays false, so the loop below
                        // clears all the conditions.
                        if (!string.IsNullOrEmpty(SearchText))
                        {
                            // When WholeFiledsAsFilter returns true, all seven fields are searched
                            // whatever their menu checks. Otherwise each field follows its own
                            // menu item's IsChecked.
                            if (WholeFiledsAsFilter())
                            {
                                // whole fields as filter
                                for (int i = 0; i < searchFilterFields.Length; i++)
                                {
                                    searchFilterFields[i].Checked = true;
                                }
                            }
                            else if (FieldFilterMenuItems.Count > 0)
                            {
                                for (int i = 0; i < searchFilterFields.Length && i < FieldFilterMenuItems[0].Children.Count; i++)
                                {
                                    searchFilterFields[i].Checked = FieldFilterMenuItems[0].Children[i].IsChecked;
                                }
                            }
                        }

                        // Each condition slot gets the lowered SearchText only when its field is
                        // both checked and visible, and is emptied otherwise. Example: SearchText
                        // "Dev" with ComputerName and Notes checked but ShowDescription off gives
                        // slot 1 "dev" and slot 4 empty.
                        for (int i = 0; i < searchFilterFields.Length && i < _fieldFilterCondition.Length; i++)
                        {
                            if (!searchFilterFields[i].Checked && !string.IsNullOrEmpty(_fieldFilterCondition[i]))
                            {
                                _fieldFilterCondition[i] = string.Empty;
                            }
                            else if (searchFilterFields[i].Checked)
                            {
                                if (searchFilterFields[i].IsMatched)
                                {
                                    //to lower for case insensitive matching
                                    _fieldFilterCondition[i] = SearchText.ToLower();
                                }
                                else
                                {
                                    _fieldFilterCondition[i] = string.Empty;
                                }
                            }
                        }

                        // The FieldFilter entry is added only once. Later AllFields calls only
                        // rewrite _fieldFilterCondition in place and leave the dictionary entry
                        // unchanged.
                        if (!_filters.ContainsKey((int)type))
                        {
                            _filters.Add((int)type, FieldFilter);
                        }

                        // Checked menu items are packed as bits at their Id, and items with a
                        // negative Id are skipped. For example, checked Ids 1 and 4 give
                        // (1<<1)|(1<<4) = 18.
                        int saveState = 0;
                        foreach (ToolMenuItem menuItem_fieldFilter in FieldFilterMenuItems[0].Children)
                        {
                            if (menuItem_fieldFilter.Id > -1 && menuItem_fieldFilter.IsChecked)
                            {
                                saveState |= (1 << menuItem_fieldFilter.Id);
                            }
                        }

                        SessionData.Preference.SaveSearchFilter(saveState);
                    }
                    break;

                case FilterType.Favorites:
                    {
                        // Starts from the saved status word, so this case changes only bit 0x80
                        // and keeps the status bits.
                        uint state = SessionData?.Preference.StatusFilter ?? 0;
                        // favoriteStatus has three states: true forces the filter on, false forces
                        // it off, and null toggles it. A param of "1" gives true, an empty string
                        // or "StatusFavorites" gives null, and any other string or a non-string
                        // param leaves false.
                        bool? favoriteStatus = false;
                        if (param is string TP)
                        {
                            if (string.IsNullOrEmpty(TP))
                            {
                                favoriteStatus = null;
                            }
                            else
                            {
                                switch (TP)
                                {
                                    case "StatusFavorites":
                                        favoriteStatus = null;
                                        break;
                                    case "1":
                                        favoriteStatus = true;
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }

                        ToolMenuItem statusFavMenuItem = null;
                        if (StatusMenuItems.Count > 0)
                        {
                            statusFavMenuItem = ToolMenuItem.FindWithAction(StatusMenuItems[0].Children, "StatusFavorites");
                        }
                        // When the filter is already present, true keeps it and only sets bit
                        // 0x80. False or null remove it, and the status icon then stays selected
                        // only if a Status predicate is still in _filters.
                        if (_filters.ContainsKey((int)type))
                        {
                            if (favoriteStatus == true)
                            {
                                state |= 0x80;
                            }
                            else
                            {
                                _filters.Remove((int)type);
                                if (StatusMenuItems.Count > 0)
                                {
                                    if (_filters.ContainsKey((int)FilterType.Status))
                                    {
                                        StatusMenuItems[0].IconUri = "icon_action_row_filter_selected";
                                    }
                                    else
                                    {
                                        StatusMenuItems[0].IconUri = "icon_action_row_filter";
                                    }

                                    if (statusFavMenuItem != null)
                                    {
                                        statusFavMenuItem.IsChecked = false;
                                    }
                                }

                                state &= ~0x80U;
                            }
                        }
                        else
                        {
                            // When the filter is absent, false only clears the bit. True or null
                            // add a predicate that passes only StreamerDetails with Favorite set;
                            // StreamerGroup items do not satisfy it.
                            if (favoriteStatus == false)
                            {
                                state &= ~0x80U;
                            }
                            else
                            {
                                _filters.Add((int)type, (o) => ((o is StreamerDetails w && w.Favorite)));
                                if (StatusMenuItems.Count > 0)
                                {
                                    StatusMenuItems[0].IconUri = "icon_action_row_filter_selected";
                                }

                                state |= 0x80;
                                if (statusFavMenuItem != null)
                                {
                                    statusFavMenuItem.IsChecked = true;
                                }
                            }
                        }

                        // When SessionData is null the save is skipped, and the in-memory filter
                        // change still stands.
                        SessionData?.Preference.SaveStatusFilter(state);
                    }
                    break;
            }

            if (refreshView)
            {
                AttachSource();
            }
        }

        /// <summary>
        /// SearchText is set before the "filter-" command is sent, so the new text is already in
        /// place when the command runs. The command carries the condition after CmdSeparator. With
        /// clearFilter, a second "ClearAllFieldFilter" command follows the first.
        /// </summary>
        public void ApplySearch(string condition, bool clearFilter)
        {
            SearchText = condition;
            CommandAction.Execute($"filter-{CmdSeparator}{condition}");
            if(clearFilter)
            {
                CommandAction.Execute("ClearAllFieldFilter");
            }
        }
        /// <summary>
        /// Adds nothing of its own: it returns the base class result unchanged.
        /// </summary>
        public override bool BgCommandAction(string Action)
        {
            bool result = false;
            result = base.BgCommandAction(Action);
            return result;
        }

        /// <summary>
        /// Chooses a branch by the runtime type of objReturn. Each branch returns, so only the
        /// first matching type is handled, and an unmatched type is ignored. cmdParam is the action
        /// name raised by that view model.
        /// </summary>
        private void ClickHandler(string cmdParam, object objReturn)
        {
            if (objReturn is ViewSettingsViewModel viewSettings)
            {
                switch (cmdParam)
                {
                    case "Close":
                        // The second argument tells the view which panel is closing: 0 for view
                        // settings here, 1 for gear settings in the gear branch.
                        OnShowSettings?.Invoke(false, 0);
                        break;

                    case "GroupView":
                        SwitchGroupView();
                        break;

                    case "CompactView":
                        // The row height is written only to the first streamer, 32 in compact view
                        // and ROW_HEIGHT_NORMAL otherwise. The default collection view is then
                        // refreshed so the rows are redrawn. With an empty collection nothing
                        // changes.
                        if (CurrentStreamerCollection.Count > 0)
                        {
                            CurrentStreamerCollection.First().RowHeight = ViewSettings.CompactView ? 32 : ROW_HEIGHT_NORMAL;
                            ICollectionView collectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(ItemsView);
                            if (collectionView != null)
                            {
                                collectionView.Refresh();
                            }
                        }
                        break;

                    case "SingleColumnView":
                        {
                            // PropertyChanged is raised for each column width and for the header
                            // height, so bindings read them again after the single-column mode
                            // change.
                            OnPropertyChanged(nameof(ColumnWidthLogonUser));
                            OnPropertyChanged(nameof(ColumnWidthDeviceName));
                            OnPropertyChanged(nameof(ColumnWidthCategory));
                            OnPropertyChanged(nameof(ColumnWidthDescription));
                            OnPropertyChanged(nameof(ColumnWidthWANIP));
                            OnPropertyChanged(nameof(ColumnWidthLANIP));
                            OnPropertyChanged(nameof(ColumnWidthSrsVersion));
                            OnPropertyChanged(nameof(ColumnHeaderHeight));
                            OnShowSingleColumnView?.Invoke(viewSettings.SingleColumnView);
                            // Applies the same group-name visibility rule that AddFilter uses for
                            // IsMatched, so the search menu item is enabled only when that field
                            // can match.
                            ToolMenuItem tmi = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Properties.Resources.IDS_SEARCH_FILTER_GROUP_NAME);
                            if (tmi != null)
                            {
                                tmi.IsEnabled = (viewSettings.SingleColumnView ? viewSettings.GroupView : (viewSettings.GroupView || viewSettings.ShowCategory));
                            }
                        }
                        break;

                    case "AutoSingleColumnView":
                        // Turning off automatic single-column mode also leaves single-column view.
                        if (!viewSettings.AutoSingleColumnView)
                        {
                            viewSettings.SingleColumnView = false;
                        }
                        break;

                    case "SaveOriginalWidthForFirstColumn":
                        // The current first-column width is kept in OriginalFirstColumnWidth
                        // before the column is widened to the window. If GetWindowRect fails, the
                        // width is saved but the column is not resized.
                        OriginalFirstColumnWidth = ColumnWidthName;
                        if (Utilities.Win32.GetWindowRect(HWNDAttached, out Utilities.Win32.CRECT rc))
                        {
                            //Scrollbar is shown or not counted.
                            SetFirstColumnAsWideAsWindow(rc.Width);
                        }
                        break;

                    case "RestoreOriginalWidthForFirstColumn":
                        ColumnWidthName = OriginalFirstColumnWidth;
                        // rc is the out variable declared in the previous case, since the switch
                        // sections share one scope. Single-column view is switched off when the
                        // window minus 80 exceeds the restored width plus 100. Example: a 600 px
                        // window and a saved width of 300 give 520 > 400, so it turns off; with a
                        // saved width of 450, 520 > 550 is false and it stays on.
                        if (Utilities.Win32.GetWindowRect(HWNDAttached, out rc))
                        {
                            //Scrollbar is shown or not counted.
                            if ((rc.Width - 80) > ColumnWidthName + 100)
                            {
                                ViewSettings.SingleColumnView = false;
                                //When total width(indicate by windows width) is more than sum(indicate by first column width) plus 
                                //(single column view button 20 plus close button 40 plus 20)
                            }
                        }
                        break;

                    case "ShowLogonUser":
                        // Display flags are written only to the first streamer, and the list is
                        // refreshed afterwards. ShowUserNameOnly is the inverse of
                        // ShowUserNameWithDomain. With no streamers, only the column width
                        // notification is raised.
                        if (StreamerCount > 0)
                        {
                            StreamerDetails first = CurrentStreamerCollection.First();
                            first.ShowUserNameOnly = !viewSettings.ShowUserNameWithDomain;
                            first.ShowLogonUserIcon = viewSettings.ShowLogonUser;
                            //Search filter menu
                            ToolMenuItem tmi = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Properties.Resources.IDS_SRVSET_OS_LOGON);
                            if (tmi != null)
                            {
                                tmi.IsEnabled = viewSettings.ShowLogonUser;
                            }
                            OnPropertyChanged(nameof(ColumnWidthLogonUser));
                            //Sort menu
                            if (MenuSortComputers != null)
                            {
                                // The sort-by entry for a column is collapsed while that column is
                                // hidden, so the list cannot be sorted by a hidden field.
                                tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_LOGGEDIN_USER);
                                if (tmi != null)
                                {
                                    tmi.IsVisible = viewSettings.ShowLogonUser ? Visibility.Visible : Visibility.Collapsed;
                                }
                            }
                            System.Windows.Data.CollectionViewSource.GetDefaultView(ItemsView)?.Refresh();
                        }
                        else
                        {
                            OnPropertyChanged(nameof(ColumnWidthLogonUser));
                        }
                        break;

                    case "ShowFavorite":
                        if (StreamerCount > 0)
                        {
                            // Unlike the other column toggles, this one raises no column width
                            // notification, and it does nothing when the list is empty.
                            CurrentStreamerCollection.First().ShowFavorite = viewSettings.ShowFavorite;
                            //Sort menu
                            if (MenuSortComputers != null)
                            {
                                ToolMenuItem tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_FAVORITES);
                                if (tmi != null)
                                {
                                    tmi.IsVisible = viewSettings.ShowFavorite ? Visibility.Visible : Visibility.Collapsed;
                                }
                            }
                            System.Windows.Data.CollectionViewSource.GetDefaultView(ItemsView)?.Refresh();
                        }
                        break;

                    case "ShowDeviceName":
                        if (StreamerCount > 0)
                        {
                            CurrentStreamerCollection.First().ShowDeviceName = viewSettings.ShowDeviceName;
                            OnPropertyChanged(nameof(ColumnWidthDeviceName));
                            //Search filter menu
                            ToolMenuItem tmi = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Properties.Resources.IDS_SRVSET_DEV_NAME);
                            if (tmi != null)
                            {
                                tmi.IsEnabled = viewSettings.ShowDeviceName;
                            }
                            //Sort menu
                            if (MenuSortComputers != null)
                            {
                                tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_DEVICE_NAME);
                                if (tmi != null)
                                {
                                    tmi.IsVisible = viewSettings.ShowDeviceName ? Visibility.Visible : Visibility.Collapsed;
                                }
                            }

                            // A refresh is needed only in single-column view. Elsewhere the column
                            // width notification above is enough to show or hide the field.
                            if (ViewSettings.SingleColumnView)
                            {
                                System.Windows.Data.CollectionViewSource.GetDefaultView(ItemsView)?.Refresh();
                            }
                        }
                        else
                        {
                            OnPropertyChanged(nameof(ColumnWidthDeviceName));
                        }
                        break;

                    case "ShowCategory":
                        if (StreamerCount > 0)
                        {
                            // The group-name search item follows the same rule as in the
                            // SingleColumnView case, because ShowCategory is part of that rule.
                            CurrentStreamerCollection.First().ShowCategory = viewSettings.ShowCategory;
                            OnPropertyChanged(nameof(ColumnWidthCategory));
                            ToolMenuItem tmi = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Properties.Resources.IDS_SEARCH_FILTER_GROUP_NAME);
                            if (tmi != null)
                            {
                                tmi.IsEnabled = (viewSettings.SingleColumnView ? viewSettings.GroupView : (viewSettings.GroupView || viewSettings.ShowCategory));
                            }
                            if (MenuSortComputers != null)
                            {
                                tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_GROUP);
                                if (tmi != null)
                                {
                                    tmi.IsVisible = viewSettings.ShowCategory ? Visibility.Visible : Visibility.Collapsed;
                                }
                            }
                        }
                        else
                        {
                            OnPropertyChanged(nameof(ColumnWidthCategory));
                        }
                        break;

                    case "ShowWANIP":
                        // The WAN and LAN IP toggles do not depend on StreamerCount: they only
                        // notify the width and update the sort menu.
                        OnPropertyChanged(nameof(ColumnWidthWANIP));
                        if (MenuSortComputers != null)
                        {
                            ToolMenuItem tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_WANIP);
                            if (tmi != null)
                            {
                                tmi.IsVisible = viewSettings.ShowWANIP ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }
                        break;

                    case "ShowLANIP":
                        OnPropertyChanged(nameof(ColumnWidthLANIP));

                        if (MenuSortComputers != null)
                        {
                            ToolMenuItem tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_LANIP);
                            if (tmi != null)
                            {
                                tmi.IsVisible = viewSettings.ShowLANIP ? Visibility.Visible : Visibility.Collapsed;
                            }
                        }
                        break;

                    case "ShowDescription":
                        if (StreamerCount > 0)
                        {
                            CurrentStreamerCollection.First().ShowNote = viewSettings.ShowDescription;
                            OnPropertyChanged(nameof(ColumnWidthDescription));
                            if (MenuSortComputers != null)
                            {
                                ToolMenuItem tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_NOTES);
                                if (tmi != null)
                                {
                                    tmi.IsVisible = viewSettings.ShowDescription ? Visibility.Visible : Visibility.Collapsed;
                                }
                            }
                            if (ViewSettings.SingleColumnView)
                            {
                                System.Windows.Data.CollectionViewSource.GetDefaultView(ItemsView)?.Refresh();
                            }
                        }
                        else
                        {
                            OnPropertyChanged(nameof(ColumnWidthDescription));
                        }
                        break;

                    case "ShowSrsVersion":
                        if (StreamerCount > 0)
                        {
                            CurrentStreamerCollection.First().ShowSrsVersion = viewSettings.ShowSrsVersion;
                            OnPropertyChanged(nameof(ColumnWidthSrsVersion));
                            ToolMenuItem tmi = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children, Properties.Resources.IDS_SRVSET_VERSION);
                            if (tmi != null)
                            {
                                tmi.IsEnabled = viewSettings.ShowSrsVersion;
                            }
                            if (MenuSortComputers != null)
                            {
                                tmi = ToolMenuItem.FindWithModelName(MenuSortComputers.Children, MODELNAME_MENU_SORT_BY_COLUMN_STREAMER_VERSION);
                                if (tmi != null)
                                {
                                    tmi.IsVisible = viewSettings.ShowSrsVersion ? Visibility.Visible : Visibility.Collapsed;
                                }
                            }
                            if (ViewSettings.SingleColumnView)
                            {
                                System.Windows.Data.CollectionViewSource.GetDefaultView(ItemsView)?.Refresh();
                            }
                        }
                        else
                        {
                            OnPropertyChanged(nameof(ColumnWidthSrsVersion));
                        }
                        break;
                }
                return;
            }
            if (objReturn is GearSettingsViewModel gearSettings)
            {
                switch (cmdParam)
                {
                    case "Close":
                        OnShowSettings?.Invoke(false, 1);
                        // Polling is cleared before SaveGearSettings, so the saved state has
                        // IsSrsUpgradePolling false.
                        gearSettings.IsSrsUpgradePolling = false;
                        SaveGearSettings();
                        break;

                    case "RenameSrs":
                        //Notify SRS to update
                        RenameSrs(gearSettings);
                        break;

                    case "UpdateSrsNote":
                        //Notify srs to update host/streamer name or nodes.
                        UpdateNote4Srs(gearSettings);
                        break;

                    case "UpdateSrs":
                        UpdateSrs(gearSettings);
                        break;

                    case "DisconnectSrs":
                        // The command string is action, CmdSeparator, UUID. The DashboardTask
                        // handler runs on the thread pool through Task.Run, and ClickHandler
                        // returns without waiting for it. When BackgroundTask is not a
                        // DashboardTask, the action is dropped.
                        if (BackgroundTask is DashboardTask dt)
                        {
                            string cmd = $"{cmdParam}{CmdSeparator}{gearSettings.UUID}";
                            Task.Run(async () =>
                            {
                                await dt.HandleDisconnectStreamer(cmd, this);
                            });
                        }
                        break;

                    case "WakeUpSrs":
                        if (BackgroundTask is DashboardTask dt1)
                        {
                            string cmd = $"{cmdParam}{CmdSeparator}{gearSettings.UUID}";
                            Task.Run(async () =>
                            {
                                await dt1.HandleWakeUpStreamer(cmd, this);
                            });
                        }
                        break;

                    case "ClearOsc":
                        if (BackgroundTask is DashboardTask dt11)
                        {
                            string cmd = $"{cmdParam}{CmdSeparator}{gearSettings.UUID}";
                            Task.Run(async () =>
                            {
                                await dt11.HandleClearOsc(cmd, this);
                            });
                        }
                        break;

                    case "DeleteStreamer":
                        if (BackgroundTask is DashboardTask dt111)
                        {
                            string cmd = $"{cmdParam}{CmdSeparator}{gearSettings.UUID}";
                            // The loading indicator is turned on before the delete starts; this
                            // handler does not turn it off.
                            gearSettings.OnShowLoading?.Invoke(true);
                            Task.Run(async () =>
                            {
                                await dt111.HandleDeleteStreamer(cmd, this);
                            });
                        }
                        break;

                    case "RestartStreamer":
                        if (BackgroundTask is DashboardTask dt2)
                        {
                            // LastRestartMode sits between the action and the UUID. NormalReboot
                            // and Reboot2SafeMode build the same RestartStreamer format with the
                            // fixed values 2 and 3.
                            string cmd = $"{cmdParam}{CmdSeparator}{gearSettings.LastRestartMode}{CmdSeparator}{gearSettings.UUID}";
                            Task.Run(async () =>
                            {
                                await dt2.HandleRestartStreamer(cmd, this);
                            });
                        }
                        break;

                    case "NormalReboot":
                        {
                            string cmd = $"RestartStreamer{CmdSeparator}2{CmdSeparator}{gearSettings.UUID}";
                            CLogger.LOG_INFO(ModuleName, "[{0}] Normal reboot", gearSettings.UUID);
                            if (BackgroundTask is DashboardTask dt3)
                            {
                                Task.Run(async () =>
                                {
                                    await dt3.HandleRestartStreamer(cmd, this);
                                });
                            }
                        }
                        break;

                    case "Reboot2SafeMode":
                        {
                            string cmd = $"RestartStreamer{CmdSeparator}3{CmdSeparator}{gearSettings.UUID}";
                            CLogger.LOG_INFO(ModuleName, "[{0}] Reboot to safe mode", gearSettings.UUID);
                            if (BackgroundTask is DashboardTask dt4)
                            {
                                Task.Run(async () =>
                                {
                                    await dt4.HandleRestartStreamer(cmd, this);
                                });
                            }
                        }
                        break;

                    case "UserPreference":
                        {
                            //Sent UUID for later flag usage.
                            string cmd = $"{cmdParam}{CmdSeparator}{gearSettings.UUID}{CmdSeparator}{(gearSettings.Favorite != false ? 1 : 0)}";
                            // Only a Favorite equal to false sends 0, and every other value sends
                            // 1. This command goes to CommandAction rather than to DashboardTask.
                            CLogger.LOG_DEBUG(ModuleName, "Relay user preference to task.({0})", cmd);
                            CommandAction.Execute(cmd);
                        }
                        break;
                    case MODELNAME_MENU_ASSIGN_GROUP:
                        // Records which streamer the dialog was opened for before the dialog is
                        // shown.
                        AssignGroupModel.CurrentSrsUuid = gearSettings.UUID;
                        ShowAssignGroup(gearSettings.Group, AssignGroupDialogViewModel.TriggerType.GearInfo);
                        break;

                    default:
                        // Gear actions not listed above are forwarded unchanged to CommandAction.
                        CLogger.LOG_DEBUG(ModuleName, "'{0}' passed to next level", cmdParam);
                        CommandAction.Execute(cmdParam);
                        break;
                }
                return;
            }

            if (objReturn is InboxViewModel)
            {
                // Only commands starting with "OpenUrl" are forwarded from the inbox; others are
                // ignored.
                if (cmdParam.StartsWith("OpenUrl"))
                {
                    CommandAction.Execute(cmdParam);
                }
                return;
            }
            if (objReturn is AssignGroupDialogViewModel)
            {
                switch (cmdParam)
                {
                    case "OK":
                        // Every path that closes the dialog hides it before any tag is assigned. A
                        // negative SelectedTag means nothing was chosen, and SetDefaultGroup
                        // assigns tag 0.
                        HideAssignGroup();
                        if (AssignGroupModel.SelectedTag >= 0)
                        {
                            DoAssignTag(AssignGroupModel.SelectedTag);
                        }
                        else
                        {
                            CLogger.LOG_DEBUG(ModuleName, "[AssignTag] No selected tag");
                        }
                        break;

                    case "Cancel":
                        HideAssignGroup();
                        break;
                    case "SetDefaultGroup":
                        HideAssignGroup();
                        DoAssignTag(0);
                        break;
                    default:
                        break;
                }
                return;
            }

            if (objReturn is RunTaskCollectionViewModel)
            {
                //Close
                if (cmdParam == "Cancel" || cmdParam == "Close")
                {
                    // Only Cancel and Close are handled; other run-task actions are ignored.
                    HideRunTask();
                }
            }
        }

        /// <summary>
        /// Looks up the streamer by UUID in CurrentStreamerCollection, and sends nothing if the
        /// UUID is not there. The local Name is updated only when HandleRenameStreamer returns
        /// 20200, inside the Task.Run continuation. Any other result leaves the list showing the
        /// old name.
        /// </summary>
        private void RenameSrs(GearSettingsViewModel gsvm)
        {
            if (gsvm == null)
            {
                return;
            }
            StreamerDetails streamer = CurrentStreamerCollection.TryFinding((StreamerDetails o) =>
            {
                return (o.UUID == gsvm.UUID);
            });
            if (streamer != null)
            {
                string cmd = $"RenameSrs{CmdSeparator}{gsvm.UUID}{CmdSeparator}{gsvm.Name}";
                if (BackgroundTask is DashboardTask dt)
                {
                    Task.Run(async () =>
                    {
                        if ((await dt.HandleRenameStreamer(cmd, this) == 20200))
                        {
                            streamer.Name = gsvm.Name;
                        }
                    });
                }
            }
        }
        /// <summary>
        /// A request is sent only when the note differs from the listed streamer's note. The new
        /// note is passed as its own argument, not inside the command string. As with rename, the
        /// local Note changes only on a 20200 result.
        /// </summary>
        private void UpdateNote4Srs(GearSettingsViewModel gsvm)
        {
            if (gsvm == null)
            {
                return;
            }
            StreamerDetails streamer = CurrentStreamerCollection.TryFinding((StreamerDetails o) =>
            {
                return o.UUID == gsvm.UUID;
            });
            if (streamer != null)
            {
                if (streamer.Note != gsvm.Note)
                {
                    string cmd = $"UpdateSrsNote{CmdSeparator}{gsvm.UUID}";
                    if (BackgroundTask is DashboardTask dt)
                    {
                        Task.Run(async () =>
                       {
                           if ((await dt.HandleUpdateNote4Streamer(cmd, gsvm.Note, this)) == 20200)
                           {
                               streamer.Note = gsvm.Note;
                           }
                       });
                    }
                }
            }
        }

        /// <summary>
        /// Subtracts 5 on the left and a right padding of 20 with a scrollbar or 5 without. For
        /// example, an 800 px window gives 790, or 775 with the scrollbar.
        /// </summary>
        public void SetFirstColumnAsWideAsWindow(double windowWidth = 0, bool isScrollbarShown = false)
        {
            ColumnWidthName =
                        windowWidth
                      - 5
                      - (isScrollbarShown ? 20 : 5) // right padding
                      ;
        }

        /// <summary>
        /// Runs only while IsSrsUpgradePolling is false for this view model, so a second request
        /// during polling does nothing. The steps are: push show-loading, send the upgrade, and
        /// start the upgrade report with a 4000 ms delay without awaiting it. On 20200 it sets
        /// polling, waits 3 s and then waits for the result. Hide-loading and the polling reset are
        /// pushed in finally, so they run whether the try ends normally or by exception.
        /// </summary>
        private async Task UpdateSrs(GearSettingsViewModel gsvm)
        {
            if (gsvm == null)
            {
                CLogger.LOG_ERR(ModuleName, " invalide vm while updating srs");
                return;
            }
            if (!gsvm.IsSrsUpgradePolling)
            {
                if (BackgroundTask is DashboardTask dt)
                {
                    CLogger.LOG_INFO(ModuleName, "[{0}({1})] start updating SRS", gsvm.Name, gsvm.UUID);
                    SequentialUIEvents uiEvents = new SequentialUIEvents();
                    uiEvents.Push(() => { gsvm.OnShowUpgradeLoading?.Invoke(true); });
                    try
                    {

                    string cmd = $"UpdateSrs{CmdSeparator}{gsvm.UUID}";
                    // A non-20200 result skips polling and any message, and falls straight through
                    // to finally.
                    int iret = await dt.HandleUpgradeStreamer(cmd, this);
                    SendSrsUpgradeKibana(gsvm, 4000);
                    if (iret == 20200)
                    {
                        gsvm.IsSrsUpgradePolling = true;
                        await Task.Delay(3000);
                        if (await Wait4SrsUpgradeResult(gsvm))
                        {
                            // Failure codes 0 and -1 show no message; any other code builds a
                            // dialog from the view model's status strings.
                            if (gsvm.LastUpgradeFailureCode != 0 && gsvm.LastUpgradeFailureCode != -1)
                            {
                                string title = string.Empty;
                                string description = string.Empty;
                                string arg1 = string.Empty;
                                string strLogLink = string.Empty;

                                // GetSrsUpgradeStatusString fills title, description, arg1 and
                                // strLogLink by ref. A true return makes the view model repack its
                                // status string.
                                bool hasFailure = gsvm.GetSrsUpgradeStatusString(ref title, ref description, ref arg1, ref strLogLink, false);
                                if (hasFailure)
                                {
                                    gsvm.RePackSrsUpgradeStatusString();
                                }

                                // A log link takes priority and shows the box with an inline
                                // hyperlink. Otherwise arg1 is formatted into description, for
                                // example "Failed: {0}" with "disk" gives "Failed: disk". With
                                // neither, the plain description is shown.
                                if (!string.IsNullOrEmpty(strLogLink))
                                {
                                    dt.ShowModalMessageBoxWithHyperlinkInline(title, description, arg1, strLogLink, "", "", "", "", ModalMsgBoxType.Common);
                                }
                                else if (!string.IsNullOrEmpty(arg1))
                                {
                                    string strMsg = string.Format(description, arg1);
                                    dt.ShowModalMessageBox(title, strMsg, ModalMsgBoxType.Common, null);
                                }
                                else
                                {
                                    dt.ShowModalMessageBox(title, description, ModalMsgBoxType.Common, null);
                                }
                            }
                        }
                    }
                    }
                    catch (Exception ex)
                    {
                        // Any exception from the upgrade steps is logged with the UUID and not
                        // rethrown, and finally still runs.
                        CLogger.LOG_ERR(ModuleName, $"[{gsvm.UUID}] updating SRS failed: {ex.Message}");
                    }
                    finally
                    {
                    // The hide-loading action and the polling reset are pushed onto the same
                    // uiEvents instance as the show-loading action. This lets a later UpdateSrs
                    // call proceed.
                    uiEvents.Push(() =>
                    {
                        gsvm.OnShowUpgradeLoading?.Invoke(false);
                        gsvm.IsSrsUpgradePolling = false;
                    });
                    }
                }
            }
        }
        /// <summary>
        /// Waits delayTime milliseconds, with anything below 1 raised to 1. It then reads
        /// LastUpgradeFailureCode as it stands after the wait and sends it, cast to
        /// SrsUpgradeReasonCode, through the DashboardTask reached via
        /// ITabContentTask.BackgroundTask. A null view model or a non-dashboard task sends nothing.
        /// </summary>
        private async Task SendSrsUpgradeKibana(GearSettingsViewModel gsvm, int delayTime)
        {
            if (gsvm == null)
            {
                return;
            }
            await Task.Delay(delayTime < 1 ? 1 : delayTime); //Have to delay at least 1ms for wait killing ProcessMonitor
            if (this is ITabContentTask bgt)
            {
                if (bgt.BackgroundTask is DashboardTask dt)
                {
                    await dt.SendKibanaSrsUpgrade((SrsUpgradeReasonCode)gsvm.LastUpgradeFailureCode);
                }
            }
        }
    }
}
