/*
 * Drives the dashboard's home page: it initializes the home tab, runs the computer-group actions
 * picked from modal message boxes, and handles the paths that close the window. On startup, when
 * the home page is the computer list, preferences are loaded before the list is requested; then
 * menus are set and the notification manager is started. Each group action finds the tag id by a
 * case-insensitive name match in ClientDataObj.TagList and calls TagsOp. Open computer-list tabs
 * and cached data are updated only after the server reports success. Closing re-reads the session
 * count and asks for confirmation while any sessions remain.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using solmetix.Cloud;
using solmetix.Cloud.APIs;
using solmetix.Communication;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    // MAIN WINDOW TASK

    public partial class DashboardTask
    {
        // WORK FLOW

        private async Task ReportHomePageInitFailure()
        {
            CLogger.LOG_ERR(ModuleName, "Failed to init home page({0})", (int)HomePage);
        }

        /// <summary>
        /// Runs fire-and-forget, so callers do not wait for it and everything after the first await
        /// finishes later.
        /// </summary>
        private async void InitializeHomePage()
        {
            // do initialize status
            switch (HomePage)
            {
                case HomePageType.ComputerList:
                    // Pre-requisiting
                    var wap = await Preference(null, false);

                    DoGetComputerList();

                    break;
                default:
                    break;
            }

            TabBase tabHome = TryGetHomePage();

            // When no home tab is found, tabHome is null and a null UIKey is passed on.
            RequestToSetMenusOnTabWin(tabHome?.UIKey);

            // The notification manager needs the window handle of a TabCommonSession; without one,
            // only a log line is written, yet notification info is still requested below.
            if (Tabs.FindFirst(out TabCommonSession tabNtf))
            {
                await ClientDataObj.NtfManager.InitManager(_sessionDataModel.BaseSetting.LoginInformation.Account, tabNtf.HWNDAttached);
            }
            else
            {
                CLogger.LOG_INFO(ModuleName, "can't not found TabNotificationSession");
            }

            DoGetNotificationInfo();
        }

        private void ShowComputerListLoading(TabComputerList tabCL, bool firstLogin)
        {
            // On first login the schedule-access flag is copied into the tab before the full-page
            // loader is shown; later loads only fire the tab's own animation, if anything
            // subscribes to it.
            if (firstLogin)
            {
                tabCL.IsScheduleAccessMode = _sessionDataModel.Preference.IsScheduleAccessMode;

                ShowEntirePageLoading(true, tabCL);
            }
            else
            {
                tabCL.OnLoadingAnimation?.Invoke(true);
            }
        }

        // GROUP MENUS

        private void LogRenameGroupRequest(object o)
        {
            CLogger.LOG_INFO(ModuleName, "About to rename group.");
        }

        private async void RenameComputerGroup(string oldGroupName, object o)
        {
            if (o is ModalMsgBoxViewModel mm)
            {
                var newGroupName = mm.InputText;

                // The check ignores case, so renaming "Lab" to "lab" counts as the same name and
                // is aborted.
                if (string.IsNullOrEmpty(newGroupName) || newGroupName.Equals(oldGroupName, StringComparison.InvariantCultureIgnoreCase))
                {
                    CLogger.LOG_INFO(ModuleName, "Abort to rename group due to the same string or invalid string.");
                    return;
                }

                // -1 means no tag has that name; if several tags match when case is ignored, only
                // the first pair's key is used.
                int foundTagId = -1;
                if (ClientDataObj?.TagList != null)
                {
                    var foundPairs = ClientDataObj.TagList
                        .TryFindPairs(tag => oldGroupName.Equals(tag.Name, StringComparison.InvariantCultureIgnoreCase));
                    if (foundPairs.Count > 0)
                    {
                        foundTagId = foundPairs.First().Key;
                    }
                }

                if (foundTagId >= 0)
                {
                    var res = await this.TagsOp(ApiTags.TagOp.Rename, foundTagId, newGroupName, StbGroupKind.Computer);
                    // Open tabs and the cached group name change only when the server confirms the
                    // rename.
                    if (res.IsSuccess())
                    {
                        Tabs.IterateTabAndDo<TabComputerList>(tabVM => { tabVM.MoveGroup(foundTagId, newGroupName); });
                        ClientDataObj.UpdateGroupName(foundTagId, newGroupName);
                    }
                }
            }
        }

        private void LogDeleteGroupRequest(object o)
        {
            CLogger.LOG_INFO(ModuleName, "About to delete group.");
        }

        private async void DeleteComputerGroup(string oldGroupName, object o)
        {
            // The dialog object is only type-checked here; the group name comes from the caller.
            if (o is ModalMsgBoxViewModel)
            {
                int foundTagId = -1;
                if (ClientDataObj?.TagList != null)
                {
                    var foundPairs = ClientDataObj.TagList
                        .TryFindPairs(tag => oldGroupName.Equals(tag.Name, StringComparison.InvariantCultureIgnoreCase));
                    if (foundPairs.Count > 0)
                    {
                        foundTagId = foundPairs.First().Key;
                    }
                }

                if (foundTagId >= 0)
                {
                    var res = await this.TagsOp(ApiTags.TagOp.Delete, foundTagId, "", StbGroupKind.Computer);
                    if (res.IsSuccess())
                    {
                        // In every open computer-list tab, the deleted group's members move to the
                        // group named "Default".
                        Tabs.IterateTabAndDo<TabComputerList>(tabVM => { tabVM.MoveGroup(foundTagId, "Default"); });
                    }
                }
            }
        }

        private void LogCreateGroupRequest(object o)
        {
            CLogger.LOG_INFO(ModuleName, "About to create group.");
        }

        private async void CreateComputerGroup(object o)
        {
            if (o is ModalMsgBoxViewModel mm)
            {
                var newGroupName = mm.InputText;

                if (string.IsNullOrEmpty(newGroupName))
                {
                    CLogger.LOG_INFO(ModuleName, "Abort to create group due to empty string.");
                    return;
                }

                // Create passes -1 as the tag id because no tag exists yet.
                var res = await this.TagsOp(ApiTags.TagOp.Create, -1, newGroupName, StbGroupKind.Computer);
                if (res.IsSuccess() &&
                    Tabs.FindFirst(out TabComputerList t))
                {
                    // Each tag returned by the server is added to the first computer-list tab
                    // only; a null id becomes 0.
                    foreach (var tag in res.Data.Tags)
                    {
                        t.AddDummyStreamer((ulong)tag.Id.GetValueOrDefault(), tag.Name);
                    }
                }
            }
        }

        // CLOSING

        private async void CloseHomeTabAndRelaunch(TabBase tabHome, object o)
        {
            if (o is ModalMsgBoxViewModel mm)
            {
                // Any text typed in the dialog is sent in the report before shutdown starts.
                await SendTransitionKibanaReport(mm.InputText);
            }

            _sessionDataModel.Preference.SaveV3BackgroundMode(false);
            RequestClosingAllSessions(true);

            // The one-second delay runs between requesting all sessions to close and scheduling
            // the relaunch.
            await Task.Delay(1000);

            RelaunchLater();

            GetPermission(tabHome, "CloseWindow");
        }

        private void UpdateOptionConfigTeamList(ApiResultTeamList teamList)
        {
            if (this.Tabs.FindFirst(out TabOptionConfig tabOptionConfig))
            {
                // Only the first option-config tab is updated; teamList.Data is read without a
                // null check.
                tabOptionConfig.UpdateAccountTeamComboBox(teamList.Data.TeamLists);
            }
        }

        private async void CloseFeedbackWindow()
        {
            // Close Feedback window, if it is opened
            BaseAttachableWnd wndFeedback = await GetFeedbackWindow();
            // Does nothing when no feedback window is open.
            wndFeedback?.Close();
        }

        private async void ConfirmWindowClosing(ITabBase tabVM, TabBase tabHome)
        {
            // The count is refreshed and stored before the decision, using TIMESPAN_IDLE_CHECK as
            // its time limit.
            ClientDataObj.SessionCount = await RequestSessionCountAsync(TIMESPAN_IDLE_CHECK);

            if (ClientDataObj.SessionCount > 0)
            {
                RequestSetWindowState(tabVM.UIKey, WinState.BringToFront);

                // OK continues closing; Cancel clears IsClosing so that a later close attempt can
                // start again.
                ShowModalMessageBox(
                    Properties.Resources.IDS_COMMON_WARNING,
                    Properties.Resources.IDS_MSG_CLOSEAPP_DESC,
                    ModalMsgBoxType.OneButton,
                    new KeyValuePair<string, Action<object>>[] {
                        new KeyValuePair<string, Action<object>>("OK", (o)=>{ TryClosingHomePage(); }),
                        new KeyValuePair<string, Action<object>>("Cancel", (o)=>{ tabHome.IsClosing = false; }),
                    },
                    tabHome
                );
            }
            else
            {
                TryClosingHomePage();
            }
        }
    }
}
