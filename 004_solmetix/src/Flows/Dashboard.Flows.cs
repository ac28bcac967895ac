/*
 * Runs three dashboard flows: setting up the main page after login, closing the home tab once its
 * sessions are gone, and building a save action for SOS invitation templates. Setup chains steps
 * on the result of DoGetTeamInfo. A failure clears the team feature info. A success picks and
 * creates the home page, then waits for that page to load before loading policy, applying tab UI
 * functions, starting the idle timer and auto-connecting. An error branch logs, and on first login
 * it shows the error. The flows share the session data model, ClientDataObj and the tab
 * collection.
 */
using System;
using System.Threading.Tasks;

using solmetix.Common;
using solmetix.Common.ToolSession;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, IToolSessionListener
    {
        #region - [Flow - SetupMainPage] -

        private async Task FlowSetupMainPage(object request = null,
            Action callbackSucceed = null,
            Action callbackFailed = null,
            bool firstLogin = false)
        {
            SetupInProgress = true;

            ClientDataObj.ClearSessionArray();
            // The emergency location data is handed to the organization view model and then
            // nulled, so one setup pass consumes it once.
            OrganizationInfoVM.HandleEmergencyLocationData(ClientDataObj.AcManEmergency);
            ClientDataObj.AcManEmergency = null;

            // A message-only login screen covers the fetch; HideLogin in the later wait step
            // removes it.
            ShowLogin("Getting Teams Info", TabLogin.MessageType.MessageOnly);
            await DoGetTeamInfo()
                .OnFailed(() =>
                {
                    // Nulling the feature info on failure keeps a stale value from steering a
                    // later home page choice.
                    _sessionDataModel.TeamFeaturesInfo = null;
                })
                .OnSuccess(() =>
                {
                    // This step counts as succeeded only when feature info exists. ComputerList
                    // creates the list page and Sos shows SOS as home. Any other type, such as
                    // SosPlusComputerList, requests the computer list.
                    bool rlt = false;
                    if (_sessionDataModel.TeamFeaturesInfo != null)
                    {
                        HomePage = DeterminHome();
                        if (HomePage == HomePageType.ComputerList) CreateComputerListPage();
                        else if (HomePage == HomePageType.Sos) ShowSosAsHome(true);
                        else DoGetComputerList();
                        rlt = true;
                    }
                    return rlt;
                })
                .OnSuccess(async () =>
                {
                    // The whenDoing check returns true only once the home tab for the chosen type
                    // reports PageLoaded, and jobUntilSucceed then does the rest of setup. The
                    // unrunnable callback here does nothing.
                    await AsyncHelper.DoItOrCancelIfAsync(
                        TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN,
                        1000,
                        whenDoing: () =>
                        {
                            bool rlt = false;
                            // HideLogin is called on every check, before the page state is known.
                            HideLogin();

                            switch (HomePage)
                            {
                                case HomePageType.Sos:
                                    if (this.Tabs.FindFirst(out TabSos sos) && sos.PageLoaded)
                                        rlt = true;
                                    break;
                                case HomePageType.SosPlusComputerList:
                                    // For the combined page, whatever TryGetHomePage returns
                                    // counts once it has loaded, but filters are reset only when
                                    // it is a computer list tab.
                                    var tabSos = TryGetHomePage();
                                    if (tabSos?.PageLoaded == true)
                                    {
                                        if (tabSos is TabComputerList cl)
                                            ResetFilters(cl);
                                        rlt = true;
                                    }
                                    break;
                                case HomePageType.ComputerList:
                                default:
                                    // Load CL
                                    if (this.Tabs.FindFirst(out TabComputerList tabCL) && tabCL.PageLoaded)
                                    {
                                        ResetFilters(tabCL);

                                        // On first login, the schedule access mode preference is
                                        // copied to the list and the whole page shows loading;
                                        // otherwise only the list's own loading animation starts.
                                        AsyncHelper.RunInUIThread(() =>
                                        {
                                            if (firstLogin)
                                            {
                                                tabCL.IsScheduleAccessMode = _sessionDataModel.Preference.IsScheduleAccessMode;
                                                ShowEntirePageLoading(on: true, tabCL: tabCL);
                                            }
                                            else
                                                tabCL.OnLoadingAnimation?.Invoke(on: true);
                                        });
                                        rlt = true;
                                    }
                                    break;
                            }
                            return rlt;
                        },
                        jobUntilSucceed: async () =>
                        {
                            // Policy loading starts after DoInitSrc and ReconfigCloudControl. The
                            // wait that follows polls until PolicySrc is non-null, and its action
                            // is empty.
                            DoInitSrc();
                            ReconfigCloudControl();
                            DoGetPolicySrc();

                            await AsyncHelper.DoItIf(TIMESPAN_IDLE_CHECK, 1000,
                                @if: () => _sessionDataModel.PolicySrc != null,
                                action: async () => { }
                            );

                            // Each tab that is a TabCommonSession reapplies its UI functions once
                            // the policy wait has finished.
                            Tabs.IterateTabAndDo<ITabBase>((tabBase) =>
                            {
                                if (tabBase is TabCommonSession cs) cs.ApplyUIFunctions();
                            });

                            // The idle timer (id 21) starts only for a positive IdleLogout. A null
                            // VerifyData makes the lifted comparison false, so no timer starts.
                            if (ClientDataObj.VerifyData?.UserData.IdleLogout > 0)
                            {
                                CLogger.LOG_INFO(ModuleName, "Idle timeout {0}", ClientDataObj.VerifyData?.UserData.IdleLogout);

                                SetTimer(21, TIMESPAN_IDLE_CHECK, IdleCheck);
                            }
                            DoAutoConnect();
                        },
                        unrunnableCallback: async () =>
                        {
                        }
                    );
                })
                .OnFailedOrAny(async () =>
                {
                    // The log records 1 for a first login and 0 otherwise. Only a first login puts
                    // the error on the login screen.
                    CLogger.LOG_ERR(ModuleName, "Failed to get features({0})", firstLogin ? 1 : 0);
                    if (firstLogin) ShowLogin("Internal error, failed to get features", TabLogin.MessageType.Error);
                })
                .OnStep(request, callbackSucceed, callbackFailed);
        }
        #endregion

        #region - [Flow - Close home tab] -

        private async Task CloseHomeTabWhenSessionsClosed(TabBase tabHome, int timeout)
        {
            await AsyncHelper.DoItOrCancelIfAsync(
                timeout,
                1000,
                whenDoing: () =>
                {
                    // Closing waits until the session count drops to zero. Each failed check asks
                    // the home tab for a fresh count.
                    if (ClientDataObj.SessionCount <= 0)
                        return true;
                    RequestSessionCount(tabHome);
                    return false;
                },
                jobUntilSucceed: async () =>
                {
                    // Once no sessions remain, the flow waits a second, hides the loading overlay,
                    // closes any login window on the UI thread, and then requests the home tab's
                    // UI close by its key.
                    await Task.Delay(1000);
                    ShowEntirePageLoading(false, tabHome);
                    await AsyncHelper.RunInUIThread(() => _loginWindow?.Close());
                    RequestUIClose(tabHome.UIKey);
                },
                unrunnableCallback: async () =>
                {
                    // If sessions remain, the overlay is hidden and IsClosing is reset so the tab
                    // can be closed again later, before the user is told to close sessions
                    // manually.
                    ShowEntirePageLoading(false, tabHome);
                    if (tabHome.IsClosing)
                        tabHome.IsClosing = false;
                    await Task.Delay(100);
                    ShowModalMessageBox("Selrono", "There are still connecting sessions, please manually close them and try again.", ModalMsgBoxType.Common, null, null);
                }
            );
        }
        #endregion

        #region - [Flow - Sos invitation] -

        private Action CreateSosInvitationTemplateSaveAction(SosInviteViewModel sosiVM)
        {
            return () =>
            {
                // The returned action blocks its caller while the async save runs, via RunSync.
                int id = AsyncHelper.RunSync(async () => await SosInvitationTemplateSave(sosiVM));
                // A save counts as succeeded whenever a valid id comes back.
                if (id > 0)
                {
                    CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Saved ID:{0}", id);
                    // On success the modified flag is cleared and the more menu is enabled.
                    sosiVM.Modified = SosInviteViewModel.ModifiedFlag.None;
                    sosiVM.SetMenuMore(true, true);
                    return;
                }
                // Any id of zero or less is treated as a failed save, which is logged and shown in
                // a modal box.
                CLogger.LOG_ERR(ModuleName, "{0} - {1}", Resources.IDS_INVITE_USER_SAVE_FAILED, Resources.IDS_INVITE_USER_SAVE_FAILED_DESC);
                ShowModalMessageBox(Resources.IDS_INVITE_USER_SAVE_FAILED, Resources.IDS_INVITE_USER_SAVE_FAILED_DESC, ModalMsgBoxType.Common, null, null);
            };
        }
        #endregion

    }
}
