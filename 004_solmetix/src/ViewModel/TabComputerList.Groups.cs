/*
 * Builds the computer-list tab's popup menus and drives its group features: how group rows are
 * sorted, filtered and expanded, assigning computers to a group, and renaming a group. The server
 * menu and the group menu each hang their entries under a first root item with an empty title.
 * Group menu entries are bound to "GroupOp" command strings per group, so InitGroupPopupMenu must
 * run before GroupMenuCommandBinding. The assign-group, run-task and inbox dialogs are created
 * lazily, wired to ClickHandler, and shown or hidden through ParentWindow when it implements
 * INotification. IsScrolling and GroupCache are static, so every tab instance shares them.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Common.ToolSession;
using solmetix.Components;
using solmetix.Log;
using solmetix.Utilities;
using static System.Windows.Data.CollectionViewSource;
using dTask = solmetix.Flows.DashboardTask;

namespace solmetix.ViewModel
{
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
    {
        #region popup menu
        /// <summary>
        /// Rebuilds the server popup menu from scratch on every call, so its entries are never
        /// duplicated. Entries with Parent set to this are leaf actions; the command, system-tools
        /// and shortcut entries have a null Parent and carry submenus filled from other menus.
        /// </summary>
        private void InitServerPopupMenu()
        {
            // init top menu
            if (ServerPopupMenu == null)
                ServerPopupMenu = new ObservableCollection<ToolMenuItem>();
            ServerPopupMenu.Clear();

            // add a text menu item in the menu list for expanding
            var emptyTextMenuItem = new TextMenuItem("", false) { Parent = this, IsEnabled = true };
            // The empty-titled root item is the only top-level entry, and every action below is
            // added to its Children, so the popup opens as a single expanding item.
            ServerPopupMenu.Add(emptyTextMenuItem);

            // add connect
            var childMenuItem = (ToolMenuItem)new DrawIconAndText(
                Properties.Resources.IDS_CONNECT,
                "icon_action_tools_connect") {
                Parent = this, ModelName = MODELNAME_MENU_REMOTE_SESSION,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);
            // add file transfer
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_FILE_TOOLTIP,
                "icon_action_tools_file_transfer") {
                Parent = this, ModelName = MODELNAME_MENU_FILE_TRANSFER_SESSION,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);
            // add chat
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_CHAT_TITLE, "icon_action_tools_chat") {
                Parent = this, ModelName = MODELNAME_MENU_CHAT_SESSION,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);

            // add command
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_CMPT_TOOLTIP,
                "icon_action_tools_command") {
                Parent = this, ModelName = MODELNAME_MENU_CMPT2_BUTTON,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);

            // Submenu entry for commands: it takes the children of MenuCmptV2 when that menu
            // exists. If MenuCmptV2 is null, the entry is still added, with no children.
            var cmptMenu = new DrawIconAndText(Properties.Resources.IDS_CMPT_TOOLTIP,
                "icon_action_tools_command") {
                Parent = null, ModelName = MODELNAME_MENU_CMPT2,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            if (MenuCmptV2 != null) {
                foreach (var cm in MenuCmptV2.Children) {
                    cmptMenu.Children.Add(cm);
                }
            }
            emptyTextMenuItem.Children.Add(cmptMenu);

            // add SSH Session
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_SSH_TOOLTIP,
                "icon_action_tools_command") {
                Parent = this, ModelName = MODELNAME_MENU_SSH_SESSION,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);

            // Same pattern for system tools, filled from MenuSystemTool.
            var sysToolsMenu = new DrawIconAndText(Properties.Resources.IDS_PREMIUM_TOOL,
                "icon_action_tools_system_tools") {
                Parent = null, ModelName = MODELNAME_MENU_SYSTEM_TOOLS,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            if (MenuSystemTool != null) {
                foreach (var st in MenuSystemTool.Children) {
                    sysToolsMenu.Children.Add(st);
                }
            }
            emptyTextMenuItem.Children.Add(sysToolsMenu);

            // add Diagnostic
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_DIAG_TOOLTIP,
                "icon_action_tools_diagnostic") {
                Parent = this, ModelName = MODELNAME_MENU_DIAGNOSTIC_SESSION,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);

            // add Remote Details
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_DETAIL_TOOLTIP,
                "icon_action_tools_info") {
                Parent = this, ModelName = MODELNAME_MENU_GEAR_INFO,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);

            // Separator items are given model names so each one can be told apart from the others
            // by ModelName.
            emptyTextMenuItem.Children.Add(new SplitMenuItem {
                ModelName = MODELNAME_MENU_SPLIT_SESSIONS,
            });

            // add add-remove to favorities
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_POPUPMENU_ADD_FAVORITES,
                "icon_action_menu_add_favorite") {
                Parent = this, ModelName = MODELNAME_MENU_ADD_FAVORITES,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_POPUPMENU_DEL_FAVORITES,
                "icon_action_menu_remove_favorite") {
                Parent = this, ModelName = MODELNAME_MENU_REMOVE_FAVORITES,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);

            emptyTextMenuItem.Children.Add((ToolMenuItem)new SplitMenuItem() {
                ModelName = MODELNAME_MENU_SPLIT_SHORTCUT,
            });

            // add shortcut
            var m = new DrawIconAndText(Properties.Resources.IDS_CREATE_SHORT_ADD_TO_DT,
                "icon_action_menu_add_shortcut") {
                Parent = null, ModelName = MODELNAME_MENU_ADD_SHORTCUT,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            // The shortcut submenu is filled from MenuAddShortcut when that menu exists and is
            // otherwise left empty.
            if (MenuAddShortcut != null) {
                foreach (var child in MenuAddShortcut.Children) {
                    m.Children.Add(child);
                }
            }
            emptyTextMenuItem.Children.Add(m);

            emptyTextMenuItem.Children.Add((ToolMenuItem)new SplitMenuItem() {
                ModelName = MODELNAME_MENU_SPLIT_ASSIGN_GROUP,
            });

            // Assign Group
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_GROUP_ASSIGN_TTL,
                "icon_action_menu_assign_group") {
                Parent = this, ModelName = MODELNAME_MENU_ASSIGN_GROUP,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            emptyTextMenuItem.Children.Add(childMenuItem);
        }

        /// <summary>
        /// Creates the group menu's root item once, then either hides it for one team role or adds
        /// the rename, delete, separator and create entries. The Children count check keeps
        /// repeated calls from adding these entries twice.
        /// </summary>
        public void InitGroupPopupMenu()
        {
            if (GroupMenuItems == null)
                GroupMenuItems = new ObservableCollection<ToolMenuItem>();

            //Init or update group menu
            if (GroupMenuItems.Count <= 0)
                GroupMenuItems.Add(new TextMenuItem("", false) { Parent = this, IsEnabled = true });
            // For a Max-team Member the whole group menu is collapsed and no entries are added;
            // when SessionData is null this check is skipped and the menu is built.
            if (SessionData != null && SessionData.TeamFeaturesInfo.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member)) {
                GroupMenuItems[0].IsVisible = Visibility.Collapsed;
                return;
            }

            var tempMenu = GroupMenuItems[0];

            // A fully built menu has four children (rename, delete, separator, create), so four or
            // more means the menu only needs to be made visible again, for example after an
            // earlier call collapsed it.
            if (tempMenu.Children.Count >= 4) {
                tempMenu.IsVisible = Visibility.Visible;
                return;
            }

            var childMenuItem = (ToolMenuItem)new DrawIconAndText(
                Properties.Resources.IDS_GROUP_EDIT_MENU_MODIFY,
                "icon_group_rename") {
                Parent = this, ModelName = MODELNAME_MENU_GROUP_RENAME,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            tempMenu.Children.Add(childMenuItem);
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_GROUP_EDIT_MENU_DELETE,
                "icon_group_delete") {
                Parent = this, ModelName = MODELNAME_MENU_GROUP_DELETE,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            tempMenu.Children.Add(childMenuItem);
            tempMenu.Children.Add((ToolMenuItem)new SplitMenuItem());
            childMenuItem = new DrawIconAndText(Properties.Resources.IDS_GROUP_EDIT_MENU_CREATE,
                "icon_group_create") {
                Parent = this, ModelName = MODELNAME_MENU_GROUP_CREATE,
                IsCheckable = false, Width = 24, Height = 24,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false,
            };
            tempMenu.Children.Add(childMenuItem);
        }
        #endregion

        #region group

        /// <summary>
        /// Points the group menu entries at one group by writing command strings into their Action
        /// fields. It does nothing for an empty name or before InitGroupPopupMenu has created the
        /// root item.
        /// </summary>
        public void GroupMenuCommandBinding(string groupName)
        {
            if (string.IsNullOrEmpty(groupName))
                return;
            if (GroupMenuItems == null || GroupMenuItems.Count <= 0)
                return;
            // The default group, matched case-insensitively, cannot be renamed or deleted, so
            // those two entries are disabled for it.
            var isDefaultGroup = groupName.Equals(GROUP_NAME_DEFAULT, StringComparison.InvariantCultureIgnoreCase);

            foreach (var child in GroupMenuItems[0].Children) {
                switch (child.ModelName) {
                    // Operation codes: 0 is rename, 1 is delete, 2 is create, with fields
                    // separated by double backticks; for a group named "Sales", rename gets
                    // "GroupOp``0``Sales". A disabled entry keeps whatever Action it had before.
                    case MODELNAME_MENU_GROUP_RENAME:
                        child.IsEnabled = !isDefaultGroup;
                        if (!child.IsEnabled) break;
                        child.Action =
                            $"GroupOp``0``{groupName}";
                        break;
                    case MODELNAME_MENU_GROUP_DELETE:
                        child.IsEnabled = !isDefaultGroup;
                        if (!child.IsEnabled) break;
                        child.Action =
                            $"GroupOp``1``{groupName}";
                        break;
                    // Create takes no group name, so its action is the same for every group.
                    case MODELNAME_MENU_GROUP_CREATE:
                        child.Action =
                            "GroupOp``2";
                        break;
                }
            }
        }

        /// <summary>
        /// Applies the current view settings to the group-related menu items and sort order, then
        /// reattaches the source so the view picks up the change.
        /// </summary>
        private void SwitchGroupView()
        {
            var vs = ViewSettings;
            if (vs == null) {
                CLogger.LOG_ERR(ModuleName, " Empty view settings!!");
                return;
            }

            // In single-column view the group-name filter is enabled only in group view; otherwise
            // showing categories is enough to enable it.
            var gncItem = ToolMenuItem.FindWithTitle(FieldFilterMenuItems[0].Children,
                Properties.Resources.IDS_SEARCH_FILTER_GROUP_NAME);
            if (gncItem != null)
                gncItem.IsEnabled = (vs.SingleColumnView) ? vs.GroupView : (vs.GroupView || vs.ShowCategory);

            MenuSortGroups.IsEnabled = vs.GroupView;

            // The direction starts as ascending, then takes the user preference when SessionData
            // exists, and finally a checked entry in MenuSortGroups may override it.
            ListSortDirection dir = ListSortDirection.Ascending;
            if (this is { SessionData: { } } session) {
                dir = session.SessionData.Preference.SortGroupAscending
                    ? ListSortDirection.Ascending
                    : ListSortDirection.Descending;
            }

            // apply sorting direction
            foreach (var item in MenuSortGroups.Children) {
                // Only the first checked entry counts: if its title is the descending label the
                // direction becomes descending, otherwise the loop stops and the earlier direction
                // stays.
                if (!item.IsChecked)
                    continue;
                if (item.Title != Properties.Resources.IDS_MENU_VIEW_SORT_DESCENDING)
                    break;
                dir = ListSortDirection.Descending;
                break;
            }
            _menuExpandOrCollapseAllGroups.IsEnabled = vs.GroupView;
            _menuExpandAllGroupInMore.IsEnabled = vs.GroupView;
            _menuCollapseAllGroupInMore.IsEnabled = vs.GroupView;
            // A group sort description is added or updated only in group view or schedule-access
            // mode; in any other view the existing one is not removed here.
            if (vs.GroupView || IsScheduleAccessMode)
                SortDescriptions.AddOrUpdate(SortingKey.Group,
                    new SortDescription(_sortingPropertyNames[11], dir));
            // Called after the sort description is updated, so the reattached source uses the new
            // order.
            AttachSource();
        }


        /// <summary>
        /// Expands or collapses the group row for a tag, taking the tag id from the lower 32 bits
        /// of groupId.
        /// </summary>
        public void ExpandGroup(ulong groupId, bool expand)
        {
            // For example 0x100000005 gives tag 5; in the default unchecked context, 0xFFFFFFFF
            // casts to -1.
            var tagId = (int)(groupId & 0xffffffff);
            foreach (var ss in VirtualStreamerCollection.GetStreamerInfo(tagId, ClientData.TypeOfUniqueID.Tag)) {
                if (ss.IsGroupItem) {
                    ExpandGroup(ss as StreamerGroup, expand);
                    break;
                }
            }
        }

        /// <summary>
        /// With an empty name this sets every group row in ItemsView; otherwise it sets only the
        /// row FindGroupItem returns. Unlike the StreamerGroup overload, it does not record the
        /// state in StreamerGroupExpandState and does not refresh the view.
        /// </summary>
        public void ExpandGroup(string groupName, bool expand)
        {
            if (ItemsView == null) {
                return;
            }

            var _ = StreamerDetails.StreamerGroupExpandState;
            // Groups are collected first, so the view has been fully enumerated before any
            // IsExpanded setter runs.
            if (string.IsNullOrEmpty(groupName)) {
                var groups = new List<StreamerGroup>();
                foreach (var it in ItemsView) {
                    if (it is StreamerGroup sg) {
                        groups.Add(sg);
                    }
                }
                foreach (var g in groups) {
                    g.IsExpanded = expand;
                }
            }
            else {
                var group = FindGroupItem(groupName);
                if (group != null) {
                    group.IsExpanded = expand;
                }
            }
        }



        /// <summary>
        /// Sets a single group's expand state and records it by group name as (GroupId, expanded),
        /// overwriting any earlier entry for that name.
        /// </summary>
        public void ExpandGroup(StreamerGroup sg, bool expand)
        {
            if (sg == null)
                return;

            sg.IsExpanded = expand;
            StreamerDetails.StreamerGroupExpandState.AddOrUpdate(sg.Name, (sg.GroupId, expand));
            // The view is refreshed only when the group has items, because collapsing or expanding
            // an empty group changes no visible rows.
            if (sg.ItemCount > 0 && ItemsView != null)
                ItemsView.Refresh();
        }

        /// <summary>
        /// Returns the first group row whose name matches exactly (case-sensitive), or null when
        /// there is none or ItemsView is null.
        /// </summary>
        public StreamerGroup FindGroupItem(string groupName)
        {
            StreamerGroup found = null;
            if (ItemsView != null) {
                foreach (var it in ItemsView) {
                    if (it is StreamerGroup sg && sg.Name == groupName) {
                        found = sg;
                        break;
                    }
                }
            }
            return found;
        }

        #endregion

        #region inbox and team history

        public override void InitInboxDialog()
        {
            base.InitInboxDialog();
            // Subscribes ClickHandler only while no handler is attached, so repeated
            // initialisation does not make one click fire it twice.
            if (InboxDataModel.MessageBoxClick == null)
                InboxDataModel.MessageBoxClick += ClickHandler;
        }

        /// <summary>
        /// Both inbox menu items are always force-hidden here; show only chooses the flag in the
        /// command, "InboxMenuVisible``1" or "InboxMenuVisible``0".
        /// </summary>
        public override void UpdateShowInboxUI(bool show)
        {
            MenuInbox.ForceHiding = true;
            SubMenuInbox.ForceHiding = true;
            CommandAction.Execute($"InboxMenuVisible``{(show ? 1 : 0)}");
        }

        public override void UpdateInboxStatus(bool unread)
        {
            CLogger.LOG_INFO(ModuleName, "run UpdateInboxStatus");
            // Builds a two-flag command; for an unread inbox with no SessionData it gives
            // "InboxMenuProperties``1``0".
            CommandAction.Execute($"InboxMenuProperties" +
                                  $"``{(unread ? 1 : 0)}" +
                                  $"``{((SessionData?.Preference.ShowInboxUI ?? false) ? 1 : 0)}");
        }
        #endregion

        #region Assign Group
        /// <summary>
        /// Creates the assign-group view model on first use and wires its clicks to ClickHandler
        /// once.
        /// </summary>
        private void InitAssignGroupDialog()
        {
            if (AssignGroupModel == null) {
                AssignGroupModel = new AssignGroupDialogViewModel();
                AssignGroupModel.MessageBoxClick += ClickHandler;
            }
        }

        /// <summary>
        /// Preselects groupName and records which UI opened the dialog, then shows it as a
        /// full-page overlay. DoAssignTag reads TriggerFrom later to decide whether to refresh the
        /// details view.
        /// </summary>
        public async Task ShowAssignGroup(string groupName = "", AssignGroupDialogViewModel.TriggerType triggerType = AssignGroupDialogViewModel.TriggerType.ComputerListToolbar)
        {
            if (AssignGroupModel != null && ParentWindow is INotification c) {
                AssignGroupModel.SetGroupAsSelected(groupName);
                AssignGroupModel.TriggerFrom = triggerType;
                await c.ShowNotification(solmetix.Components.NotificationType.FullPageWithTranslucentBackground, AssignGroupModel);
                return;
            }

            // This log is reached only when the model has not been created yet or ParentWindow is
            // not an INotification.
            CLogger.LOG_ERR(ModuleName, "[AssignTag] Cannot show assign group, null model or parent window.");
        }

        public void HideAssignGroup()
        {
            if (AssignGroupModel != null && ParentWindow is INotification c) {
                c.HideNotification(AssignGroupModel.LayerName);
                // Unchecks the tag that was selected and clears the search, so the next
                // ShowAssignGroup starts fresh.
                AssignGroupModel.SetChecked(AssignGroupModel.SelectedTag, false);
                AssignGroupModel.ResetSearch();
            }
        }

        /// <summary>
        /// Assigns computers to a tag through the background task and, on success, updates the
        /// local list to match. AssignGroupModel must already exist, because it is read without a
        /// null check.
        /// </summary>
        public async Task DoAssignTag(int tagId)
        {
            List<string> srsUuids = new List<string>();
            // Without a single target recorded in CurrentSrsUuid, every selected computer in the
            // current collection is assigned.
            if (string.IsNullOrEmpty(AssignGroupModel.CurrentSrsUuid)) {
                foreach (var item in CurrentStreamerCollection) {
                    if (item.IsSelected)
                        srsUuids.Add(item.UUID);
                }
            }
            else {
                // A single target is used once and then cleared, so a later call falls back to the
                // current selection.
                srsUuids.Add(AssignGroupModel.CurrentSrsUuid);
                AssignGroupModel.CurrentSrsUuid = string.Empty;
            }
            if (this is ITabContentTask t) {
                if (t.BackgroundTask is dTask task) {
                    ApiResultAssignTag result = await task.AssignTag(tagId, srsUuids);
                    if (result != null) {
                        // Local changes are applied only when the result code is 20200; for any
                        // other result, or a null result, the list is left untouched.
                        if (result.Result == 20200) {
                            await Task.Delay(100);
                            AssignGroupModel.SetChecked(tagId, false);
                            EditServerGroup(tagId, srsUuids);
                            // When the dialog was opened from the gear-info view, the gear-info
                            // command is re-run for the first target with a trailing flag of 1.
                            if (AssignGroupModel.TriggerFrom == AssignGroupDialogViewModel.TriggerType.GearInfo && srsUuids.Count > 0) {
                                CommandAction.Execute($"{MODELNAME_MENU_GEAR_INFO}``{srsUuids[0]}``1");
                            }

                            GetDefaultView(ItemsView)?.Refresh();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reports whether the session's team features allow assigning groups for the STB team
        /// type; it returns false when there is no SessionData.
        /// </summary>
        public bool IsSupportGroupAssign()
        {
            bool enableFunc = false;
            if (this is { SessionData: { } } obj) {
                if (obj.SessionData?.TeamFeaturesInfo.IsSupportGroupAssign(TeamTypeCode.STB) ?? false) {
                    enableFunc = true;
                }
            }

            return enableFunc;
        }


        /// <summary>
        /// Moves the given computers to a tag in the local collection by rewriting their group
        /// fields.
        /// </summary>
        public void EditServerGroup(int tagId, List<string> srsUuids)
        {
            // Matches are collected before any change, because removing from and adding to
            // CurrentStreamerCollection while enumerating it would break the foreach.
            var ss = new List<StreamerDetails>();
            foreach (var item in CurrentStreamerCollection) {
                if (srsUuids.Contains(item.UUID)) {
                    ss.Add(item);
                }
            }

            foreach (var item in ss) {
                CurrentStreamerCollection.Remove(item);
                if (this is ITabContentTask {
                        BackgroundTask: dTask { 
                            ClientDataObj: var clientData 
                        } task } t
                    && clientData.TagList.TryGetValue(tagId, out var tag)) {
                    // A tag with a null name falls back to the default group name, and Category
                    // and GroupKeyName stay equal.
                    item.Category = tag.Name ?? GROUP_NAME_DEFAULT;
                    item.GroupKeyName = item.Category;
                    item.GroupId = (ulong)tagId;
                }
                // Each item is added back even when the tag lookup fails; in that case it returns
                // with its old group fields.
                CurrentStreamerCollection.Add(item);
            }
        }

        /// <summary>
        /// Renames a group in place: the group row takes the new name, and every item of the tag
        /// gets the new Category.
        /// </summary>
        public void MoveGroup(int tagId, string newGroupName)
        {
            foreach (var item in VirtualStreamerCollection.GetStreamerInfo(tagId, ClientData.TypeOfUniqueID.Tag)) {
                if (item is StreamerGroup group) {
                    group.Name = newGroupName;
                }

                item.Category = newGroupName;
                // Items in schedule-access mode keep their GroupKeyName, so their grouping key is
                // not changed by the rename.
                if (!item.IsScheduleAccessMode) {
                    item.GroupKeyName = newGroupName;
                }
            }

            ItemsView?.Refresh();
        }
        #endregion

        #region Run Task
        /// <summary>
        /// Creates the run-task view model on first use, with this tab as its parent, and wires its
        /// clicks once.
        /// </summary>
        private void InitRunTask()
        {
            if (RunTaskModel == null) {
                RunTaskModel = new RunTaskCollectionViewModel() { ParentTab = this };
                RunTaskModel.MessageBoxClick += ClickHandler;
            }
        }

        /// <summary>
        /// Opens the run-task dialog for one computer unless the background task reports it as
        /// targeted but not connectable locally. In that case the method returns with no dialog and
        /// no log, although TargetStreamer has already been set.
        /// </summary>
        public async Task ShowRunTask(StreamerDetails sd)
        {
            if (RunTaskModel != null && ParentWindow is INotification nt && sd != null) {
                RunTaskModel.TargetStreamer = sd;
                // skip the dialog when the target cannot be connected locally
                bool skipConnecting = false;
                if (this is ITabContentTask t && t.BackgroundTask is dTask { } task) {
                    var (targeted, canConnect) = await task.CheckConnecting2Local(sd.UUID);
                    if (targeted && !canConnect) {
                        skipConnecting = true;
                    }
                }

                if (skipConnecting) return;
                await nt.ShowNotification(solmetix.Components.NotificationType.FullPageWithTranslucentBackground, RunTaskModel);
                return;
            }

            CLogger.LOG_ERR(ModuleName, "[RunTask] Cannot show run task dialog, null model or parent window.");
        }

        /// <summary>
        /// Hides the dialog, then clears its search and detaches its source, so the next
        /// ShowRunTask starts fresh.
        /// </summary>
        public void HideRunTask()
        {
            if (RunTaskModel != null && ParentWindow is INotification c) {
                c.HideNotification(RunTaskModel.LayerName);
                RunTaskModel.ResetSearch();
                RunTaskModel.DetachSource();
            }
        }
        #endregion

        #region public members
        /// <summary>
        /// Static, so one scrolling flag is shared by every tab instance.
        /// </summary>
        public static bool IsScrolling { get; set; } = false;
        #endregion

        /// <summary>
        /// Static cache keyed by string and shared by all instances; each entry reports its own
        /// freshness through IsValid.
        /// </summary>
        public static ThreadSafeDictionary<string, GroupCacheData> GroupCache =
            new ThreadSafeDictionary<string, GroupCacheData>();

        #region Image rules
        /// <summary>
        /// Icon rules, each pairing optional OS, backend type, online and connected values with an
        /// icon resource name. Every backend type and OS has a connected row, an online row and an
        /// offline row, except SSH, which has only online and offline rows, and UNDEFINED, which
        /// has one row with no state values.
        /// </summary>
        private static OSImageRules[] _osImageTable = new OSImageRules[] {
            new(null, BackendSrsType.RDP, null, true, "icon_dev_pc_rdp_on"),
            new(null, BackendSrsType.RDP, true, false, "icon_dev_pc_rdp"),
            new(null, BackendSrsType.RDP, false, false, "icon_dev_pc_rdp_off"),
            new(null, BackendSrsType.VNC, null, true, "icon_dev_pc_vnc_on"),
            new(null, BackendSrsType.VNC, true, false, "icon_dev_pc_vnc"),
            new(null, BackendSrsType.VNC, false, false, "icon_dev_pc_vnc_off"),
            new(null, BackendSrsType.RDS, null, true, "icon_dev_pc_rds_on"),
            new(null, BackendSrsType.RDS, true, false, "icon_dev_pc_rds"),
            new(null, BackendSrsType.RDS, false, false, "icon_dev_pc_rds_off"),
            new(null, BackendSrsType.SSH, true, null, "icon_dev_pc_ssh"),
            new(null, BackendSrsType.SSH, false, false, "icon_dev_pc_ssh_off"),
            new(OsType.UNDEFINED, null, null, null, "icon_dev_pc_all"),

            new(OsType.IOS, null, null, true, "icon_dev_phonepad_icon_on"),
            new(OsType.IOS, null, true, false, "icon_dev_phonepad_icon"),
            new(OsType.IOS, null, false, false, "icon_dev_phonepad_icon_off"),
            new(OsType.ANDROID, null, null, true, "icon_dev_android_icon_on"),
            new(OsType.ANDROID, null, true, false, "icon_dev_android_icon"),
            new(OsType.ANDROID, null, false, false, "icon_dev_android_icon_off"),

            new(OsType.WINDOWS, null, null, true, "icon_dev_pc_win_on"),
            new(OsType.WINDOWS, null, true, false, "icon_dev_pc_win"),
            new(OsType.WINDOWS, null, false, false, "icon_dev_pc_win_off"),
            new(OsType.MAC, null, null, true, "icon_dev_pc_mac_on"),
            new(OsType.MAC, null, true, false, "icon_dev_pc_mac"),
            new(OsType.MAC, null, false, false, "icon_dev_pc_mac_off"),
            new(OsType.LINUX, null, null, true, "icon_dev_pc_linux_on"),
            new(OsType.LINUX, null, true, false, "icon_dev_pc_linux"),
            new(OsType.LINUX, null, false, false, "icon_dev_pc_linux_off"),
        };

        /// <summary>
        /// Holds one icon rule; a null property means that rule sets no value for that field.
        /// </summary>
        public class OSImageRules
        {
            public OSImageRules(OsType? os, BackendSrsType? srsType, bool? isOnline, bool? isConnected,
                string resourceName)
            {
                OS = os;
                SrsType = srsType;
                IsOnline = isOnline;
                IsConnected = isConnected;
                ResourceName = resourceName;
            }
            public OsType? OS { get; set; }
            public BackendSrsType? SrsType { get; set; }
            public bool? IsOnline { get; set; }
            public bool? IsConnected { get; set; }
            public String ResourceName { get; set; }
        }
        #endregion

        public partial class GroupCacheData
        {
            /// <summary>
            /// Fresh for less than 5000 ms after TickVolatile: with TickVolatile at 10000, a tick
            /// of 14999 is valid and 15000 is not. The int subtraction wraps, so the age stays
            /// correct when Environment.TickCount wraps around.
            /// </summary>
            public bool IsValid => Environment.TickCount - TickVolatile < 5000;
        }
    }
}
