using System.Threading;
using System.Threading.Tasks;
using solmetix.Common.ToolSession;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public partial class DashboardTask
    {
        /// <summary>
        /// The group a rename or delete dialog is about (HandleGroupOperation sets it).
        /// </summary>
        private string _groupOpOldName = string.Empty;

        /// <summary>
        /// "LaunchSession``uuid``type[``ext]" from the computer list, details and SOS pages.
        /// </summary>
        private async Task<int> HandleLaunchSession(string cmd)
        {
            return await ExecDashboardAppLaunch(cmd);
        }

        private void OnCallback_ModifyGroupName(object o)
        {
            LogRenameGroupRequest(o);
            RenameComputerGroup(_groupOpOldName, o);
        }

        private void OnCallback_DeleteGroupOp(object o)
        {
            LogDeleteGroupRequest(o);
            DeleteComputerGroup(_groupOpOldName, o);
        }

        private void OnCallback_CreateGroupOp(object o)
        {
            LogCreateGroupRequest(o);
            CreateComputerGroup(o);
        }

        private void OnCallback_GenerallyModalMessageCancel(object o)
        {
        }

        /// <summary>
        /// Set once the login has answered (the verify reply); a token refresh a session asks for
        /// waits for it.
        /// </summary>
        private readonly ManualResetEvent LoginTaskInfoGotten = new ManualResetEvent(false);

        /// <summary>
        /// Before the main loop: the user's preferences.
        /// </summary>
        private Task InitiateAsync()
        {
            _sessionDataModel.Preference.LoadConfig();
            return Task.CompletedTask;
        }

        /// <summary>
        /// The home page was closed: the main loop ends and the process shuts down.
        /// </summary>
        private void CloseTask()
        {
            CurrentApp.IsMainWindowClosed = true;
            if (LockScreenHandler.AppWindows.TryRemove(LockScreenHandler.KEY_TASK_TRAY, out var taskTray))
                AsyncHelper.RunInUIThread(() => taskTray.Close());
        }

        /// <summary>
        /// The SSO page has signed the user in: verify with its token.
        /// </summary>
        private Task CompleteSSOLoginAsync(ApiDataXAuthResult apiData, TabLogin tabLogin)
        {
            VerifyWithToken(tabLogin, apiData);
            return Task.CompletedTask;
        }

        /// <summary>
        /// The SSO result isn't there yet: ask again after the polling interval.
        /// </summary>
        private Task HandleSSOResultNotReadyAsync() => ProceedXAuthPaging();

        private void ApplyFeaturesToTab(TabCommonSession tab) => tab.ApplyUIFunctions();

        private Task ShowComputerListHome() => CreateComputerListPage();

        /// <summary>
        /// No computer in the list: the SOS page is the home page.
        /// </summary>
        private Task ShowEmptyComputerListHome() => ShowSosAsHome();

        private void OnComputerListFailed(TabComputerList tab) => ShowEntirePageLoading(false, tab);

        private Task OnAccessTokenUpdateFailedAsync(TabComputerList tab)
        {
            ShowEntirePageLoading(false, tab);
            return Task.CompletedTask;
        }

        /// <summary>
        /// Groups are listed by name.
        /// </summary>
        private static string GetTagSortKey(APIDataComputerList.ComputerListData.Tag tag) => tag.Name ?? string.Empty;
    }
}
