/*
 * Implements the dashboard task's calls to the cloud back end, session launching, command handling
 * and logout. The back-end wrappers first check that the cloud controller or manager exists. They
 * await its call, wrap the raw result message in a typed ApiResult object, and pass any result
 * code other than 20200 to HandleBackendError. They return status code, result code and parsed
 * result as a tuple. The command handlers split a separator-delimited command string, query the
 * back end, and on success forward a LaunchSession command to a tab's CommandAction. Logout closes
 * sessions, waits for the session count to reach zero, then tears down UI and login state in timed
 * sequential steps. Shared state lives in _sessionDataModel, ClientDataObj and the open tabs.
 */
using SRWebview.Prefrence;
using common;
using common.Utilities;
using Microsoft.Web.WebView2.Wpf;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions.Kibana;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, Common.IToolSessionListener
    {
        #region implementation of back-end api
        /// <summary>
        /// Fetches the script task list for the given servers under the team read from
        /// TeamListInformation.STBTeam. Callers get the parsed result together with both codes, so
        /// they can inspect the message even when the result code reports failure.
        /// </summary>
        public async Task<(int statusCode, int resultCode, ApiResultBase apiResultBase)> ScriptTaskList(List<int> serverIds)
        {
            var statusCode = 0;
            var resultCode = 0;
            string resultMessage = string.Empty;
            ApiResultBase result = null;

            // Without a controller no request is made: the tuple carries statusCode -5, resultCode
            // 0 and a null result.
            if (CloudControl == null)
            {
                statusCode = -5;
                return (statusCode, resultCode, result);
            }


            int teamId = _sessionDataModel.BaseSetting.TeamListInformation.STBTeam;
            (statusCode, resultCode, resultMessage) = await CloudControl.ScriptTaskList(teamId, serverIds);

            // The message is parsed whatever the result code, so a non-null
            // ApiResultScriptTaskList reaches the caller on both success and failure.
            result = new ApiResultScriptTaskList(resultMessage);
            // 20200 is the only result code treated as success. Any other code is reported through
            // HandleBackendError, but the tuple is still returned so the caller decides how to
            // proceed.
            if (resultCode != 20200)
            {
                HandleBackendError(resultCode, null);
            }

            return (statusCode, resultCode, result);
        }

        /// <summary>
        /// Runs a script task on the given servers for the STBTeam team. It follows the same guard,
        /// parse and error pattern as ScriptTaskList.
        /// </summary>
        public async Task<(int, int, ApiResultBase)> RunScriptTask(List<int> serverIds, List<int> taskIds)
        {
            var statusCode = 0;
            var resultCode = 0;
            string resultMessage = string.Empty;
            ApiResultBase result = null;

            if (CloudControl == null)
            {
                statusCode = -5;
                return (statusCode, resultCode, result);
            }


            int teamId = _sessionDataModel.BaseSetting.TeamListInformation.STBTeam;
            int taskId = 0;
            // Only the first task id is sent; a null or empty list sends 0. For example, taskIds
            // [12, 15] runs only task 12 on every server in serverIds.
            if (taskIds != null && taskIds.Count > 0)
            {
                taskId = taskIds[0];
            }
            (statusCode, resultCode, resultMessage) = await CloudControl.RunScriptTask(teamId, serverIds, taskId);

            result = new ApiResultRunScriptTask(resultMessage);
            if (resultCode != 20200)
            {
                HandleBackendError(resultCode, null);
            }

            return (statusCode, resultCode, result);
        }

        /// <summary>
        /// Queries region information, always for the "US" region, and parses the answer as an
        /// ApiResultServer.
        /// </summary>
        public async Task<(int, int, ApiResultBase)> InquireRegionInfo()
        {
            var statusCode = 0;
            var resultCode = 0;
            string resultMessage = string.Empty;
            ApiResultBase result = null;

            if (CloudControl == null)
            {
                statusCode = -5;
                return (statusCode, resultCode, result);
            }


            (statusCode, resultCode, resultMessage) = await CloudControl.InquireRegionInfo("US");

            result = new ApiResultServer(resultMessage);
            if (resultCode != 20200)
            {
                HandleBackendError(resultCode, null);
            }

            return (statusCode, resultCode, result);
        }

        /// <summary>
        /// Looks up the region for an id and purpose. It is guarded on CloudMgr rather than
        /// CloudControl, so -5 here means the manager has not yet been created by
        /// ReinitCloudManager.
        /// </summary>
        public async Task<(int, int, ApiResultBase)> LookupRegion(string id, LookupPurpose purpose)
        {
            var statusCode = 0;
            var resultCode = 0;
            string resultMessage = string.Empty;
            ApiResultBase result = null;

            if (CloudMgr == null)
            {
                statusCode = -5;
                return (statusCode, resultCode, result);
            }


            (statusCode, resultCode, resultMessage) = await CloudMgr.LookupRegion(id, purpose);

            result = new ApiResultLookup(resultMessage);
            if (resultCode != 20200)
            {
                HandleBackendError(resultCode, null);
            }

            return (statusCode, resultCode, result);
        }

        /// <summary>
        /// On the first call this creates the cloud manager from the base setting. Later calls
        /// re-run Init on the existing instance, so the same object is kept across reconfiguration.
        /// </summary>
        public void ReinitCloudManager()
        {
            if (CloudMgr == null)
            {
                CloudMgr = new CloudManager(_sessionDataModel.BaseSetting);
            }
            else
            {
                CloudMgr.Init();
            }
        }

        /// <summary>
        /// The manager is reinitialised before V3 is notified, so the notification follows the
        /// manager's refreshed configuration.
        /// </summary>
        public void ReinitCloudManagerAndInformV3()
        {
            ReinitCloudManager();
            DoNotifyV3OfNewConfig();
        }

        /// <summary>
        /// Reports false when no cloud manager exists.
        /// </summary>
        public bool IsCloudInfraGenProbing()
        {
            return (CloudMgr != null) ? CloudMgr.IsProbing() : false;
        }

        /// <summary>
        /// Returns -1 when no cloud manager exists; otherwise it returns the manager's
        /// CloudServerStatus.
        /// </summary>
        public int GetCloudServerStatus()
        {
            return (CloudMgr != null) ? CloudMgr.CloudServerStatus : -1;
        }

        /// <summary>
        /// Blocks the calling thread with RunSync while LookupRegion runs for sign-in. It falls
        /// back to "US" when the result is not an ApiResultLookup, is not a success, or has no
        /// recommended region. On success it stores the region in LoginInformation and may repoint
        /// the Fulong API server URL.
        /// </summary>
        public string DetermineRegion(string account)
        {
            int statusCode = 0, resultCode = 0;
            ApiResultBase apiResult = null;
            AsyncHelper.RunSync(async () =>
                (statusCode, resultCode, apiResult) = await LookupRegion(account, LookupPurpose.Signin));

            var regionCode = "US";
            if (apiResult is ApiResultLookup apiResultLookup)
            {
                if (apiResultLookup.IsSuccess() && apiResultLookup.Data.RecommendedRegion != null)
                {
                    regionCode = apiResultLookup.Data.RecommendedRegion;
                    _sessionDataModel.BaseSetting.LoginInformation.Region = regionCode;

                    if (apiResultLookup.Data.RegionFqdns?.Count > 0)
                    {
                        // The first FQDN's API URL is the fallback, replaced by the entry whose
                        // region code matches case-insensitively. For example, with recommended
                        // "EU" and entries [US, EU] the EU API is used; with recommended "JP" and
                        // no JP entry, the US URL stays.
                        var url = apiResultLookup.Data.RegionFqdns[0].API;
                        foreach (var regionFqdn in apiResultLookup.Data.RegionFqdns)
                        {
                            if (regionFqdn.RegionCode.Equals(regionCode, StringComparison.InvariantCultureIgnoreCase))
                            {
                                url = regionFqdn.API;
                                break;
                            }
                        }

                        // Update url into cloud manager
                        CloudMgr.UpdateBEServerUrl(CloudManager.ApiServerType.Fulong, url);
                    }
                }
            }

            return regionCode;
        }

        /// <summary>
        /// Marks the session as logging out and asks the home tab to close all sessions. It
        /// snapshots the computer list view on the UI thread, clears stored credentials according
        /// to ReasonForLogout, then polls until the session count reaches zero. When it does, UI
        /// and login state are torn down in timed steps. If sessions remain, the flags are restored
        /// and the user is warned.
        /// </summary>
        public async Task Logout(string msg = "", TabLogin.MessageType msgType = TabLogin.MessageType.Error)
        {
            SetInSessionFlag(InSessionStatusFlag.LoggingOut, true);
            // Filled inside the UI-thread lambda and saved by a later sequential step; it stays
            // null when no computer list tab exists.
            ComputerListViewConfig viewConfig = null;

            #region can be done without dispatching
            // May be null; the close-all command is then skipped.
            TabBase tabHome = TryGetHomePage();
            if (tabHome != null)
            {
                tabHome.CommandAction.Execute("CloseAllSessions");
            }

            #endregion

            #region change UI, so must be dispatched
            if (Tabs.FindFirst<TabComputerList>(out var tabCL))
            {
                // hack to show loading UI so that the position of CL images won't have crashed
                tabCL.SortingRuleLoaded = false;

                AsyncHelper.RunInUIThread(() =>
                {
                     #region UI-BeforeLogout: before calling off the Presenter, still be able to dispatch
                    ShowEntirePageLoading(true, tabCL);
                    // The view settings are exported before the tab's panels are closed, so the
                    // saved columns reflect the layout the user had.
                    tabCL.ExportViewSettings(out viewConfig);

                    tabCL.ViewSettings.CommandAction.Execute("Close");
                    tabCL.GearSettings.CommandAction.Execute("Close");
                    // Sends ShowRunTask followed by two separators and 0, which leaves the middle
                    // parameter empty.
                    tabCL.CommandAction.Execute($"{nameof(tabCL.ShowRunTask)}{CmdParamSeparator}{CmdParamSeparator}0");
                    #endregion
                });

            }
            #endregion

            // Cleared before waiting, and set back to true in the branch where sessions remain
            // open.
            SetInSessionFlag(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully, false);

            // remove account in registry
            if (ClientDataObj.ReasonForLogout == LogoutReason.Request)
            {
                // Request removes only password data, from both registry paths. AddAccount removes
                // both kinds of credential data, but only from the global path. Other reasons keep
                // the stored credentials.
                _sessionDataModel.BaseSetting.LoginInformation.DeleteCredentialFromRegistry(ClientRegKeys.RegKeyPathType.Both, ClientBaseSetting.LoginInfo.CredentialData.Password);
            }
            else if (ClientDataObj.ReasonForLogout == LogoutReason.AddAccount)
            {
                _sessionDataModel.BaseSetting.LoginInformation.DeleteCredentialFromRegistry(ClientRegKeys.RegKeyPathType.Global, ClientBaseSetting.LoginInfo.CredentialData.Both);
            }
            // Region and team are deleted for every logout reason.
            _sessionDataModel.BaseSetting.DeleteRegionAndTeam();

            #region Reset kibana helper pointer
            _kibanaHelper = null;
            #endregion

            // The first delegate is the condition polled with
            // TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN and 1000. The second delegate holds the
            // teardown run once the condition holds. The third holds the recovery and warning
            // shown when sessions are still open.
            await AsyncHelper.DoItOrCancelIfAsync(TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN, 1000,
                        () =>
                        {
                            // A count of zero or below ends the wait.
                            if (ClientDataObj.SessionCount <= 0)
                            {
                                return true;
                            }

                            // Asks for a fresh count and returns false, so polling continues until
                            // the count drops.
                            RequestSessionCount(tabHome);
                            return false;
                        },
                        async () =>
                        {
                            // see OnLogoutSessionsClosed
                            new SequentialEvents { IntervalBetweenEvents = 200}
                                .Push(HideLoadingView)
                                .Push(() =>
                                {
                                    #region UI-Logout
                                    // Login tabs are left alone. The home tab is hidden as
                                    // minimized and invisible rather than closed, and every other
                                    // tab is closed.
                                    Tabs.IterateTabAndDo<TabBase>((tabVM) =>
                                    {
                                        if (tabVM is TabLogin)
                                        {
                                            return;
                                        }
                                        if (tabVM.UIKey == tabHome.UIKey)
                                        {
                                            RequestSetWindowState(tabVM.UIKey, WinState.MinimizeAndInvisible);
                                        }
                                        else
                                        {
                                            RequestUIClose(tabVM.UIKey);
                                        }
                                    });

                                    HomePage = HomePageType.Unknown;
                                    #endregion
                                })
                                .Push(() =>
                                {
                                    // like what we did for api v3, outdated persistent config should be saved.
                                    _sessionDataModel.Preference.SaveDimensions(SessionType);
                                    // The view snapshot taken before the tabs closed is saved
                                    // here, after the UI teardown step.
                                    _sessionDataModel.Preference.SaveComputerListColumns(viewConfig);

                                    // Login information is reset only after the dimension and
                                    // column preferences have been saved.
                                    _sessionDataModel.BaseSetting.LoginInformation.Reset();

                                    // kids in streamer group info are unknown
                                    // so the streamer group expanded state won't be restored
                                    solmetix.ViewModel.StreamerDetails.StreamerGroupExpandState.Clear();

                                    // LoggingOut is cleared and timers 17, 18 and 21 are killed
                                    // before DoLogout runs.
                                    SetInSessionFlag(InSessionStatusFlag.LoggingOut, false);
                                    KillTimer(17);
                                    KillTimer(18);
                                    KillTimer(21);

                                    DoLogout();

                                    #region resume UI-launch setting
                                    // The update-service policy is set back to its feature-control
                                    // default for the next login.
                                    var defaultValue = PolicyFeatureControl.GetDefaultValue(PolicyFeatureControl.FeatureControlFlag.UpdateService);
                                    _sessionDataModel.SavePolicySRCUpdateService(defaultValue);
                                    #endregion

                                    ShowLogin(msg, msgType);
                                    ShowEntirePageLoading(false, tabHome);
                                })
                                .Push(() =>
                                {
                                    // On ForceLogout with a login tab present, the server list is
                                    // cleared only when the user presses OK on the idle-logout
                                    // message. In every other case it is cleared at once.
                                    var tabLoginIsAlive = true;
                                    if (ClientDataObj.ReasonForLogout == LogoutReason.ForceLogout)
                                    {
                                        #region wait till user get off the idle logout msg box
                                        if (Tabs.FindFirst<TabLogin>(out var tabLogin))
                                        {
                                            tabLoginIsAlive = false;
                                            ShowModalMessageBox(Properties.Resources.IDS_IDLE_LOGOUT_CAPTION, Properties.Resources.IDS_IDLE_LOGOUT_TEXT, ModalMsgBoxType.LowestTranslucentMask, new KeyValuePair<string, Action<object>>[] {
                                                new KeyValuePair<string, Action<object>>("OK",
                                                (o) =>
                                                {
                                                    ClearServerList();
                                                }),
                                            }, tabLogin);
                                        }
                                        #endregion
                                    }

                                    if (tabLoginIsAlive)
                                    {
                                        ClearServerList();
                                    }
                                });
                        },
                        async () =>
                        {
                            // Undoes the flags set at the start, so the session still counts as
                            // established, then tells the user to close the connecting sessions.
                            ShowEntirePageLoading(false, tabHome);
                            SetInSessionFlag(InSessionStatusFlag.LoggingOut, false);
                            SetInSessionFlag(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully, true);
                            ShowModalMessageBox(Properties.Resources.IDS_COMMON_WARNING, "There are still connecting sessions, please manually close them and try again.", ModalMsgBoxType.Common);
                        }
                        );
        }

        /// <summary>
        /// For a computer list tab, Dispatcher.Invoke blocks until the view settings are exported,
        /// so viewConfig is filled before it is saved. The schedule access mode is saved for any
        /// tab.
        /// </summary>
        void SaveEnvironment(ITabBase tabVM)
        {
            if ( tabVM is TabComputerList tc)
            {
                ComputerListViewConfig viewConfig = null;
                Application.Current.Dispatcher.Invoke(() => tc.ExportViewSettings(out viewConfig));
                _sessionDataModel.Preference.SaveComputerListColumns(viewConfig);
            }
            _sessionDataModel.Preference.SaveScheduleAccessMode();
        }

        /// <summary>
        /// Detaches the computer list tab from its source before resetting the cached computer list
        /// in ClientDataObj.
        /// </summary>
        void ClearServerList()
        {
            if (Tabs.FindFirst<TabComputerList>(out var tabCL))
            {
                tabCL.DetachSource();
            }
            ClientDataObj.ResetComputerList();
        }

        /// <summary>
        /// Shows or removes the computer list's loading message on the UI thread. It does nothing
        /// when no computer list tab exists.
        /// </summary>
        void EntirePageLoading(bool show)
        {
            if (Tabs.FindFirst<TabComputerList>(out var tabCL))
            {
                AsyncHelper.RunInUIThread(() =>
                {
                    if (show)
                    {
                        tabCL.OnShowEmptyList(true, true); // show loading msg
                    }
                    else
                    {
                        tabCL.OnShowEmptyList(false, false); // remove loading msg
                    }
                });
            }
        }

        /// <summary>
        /// Returns Remote by default. It returns Ssh when the first streamer found for the device
        /// UUID has SrsType 7; with no computer list tab or no match, the result stays Remote.
        /// </summary>
        SessionTypeDefs DetermineDefaultSessionType(string srsUuid)
        {
            var sessionType = SessionTypeDefs.Remote;

            if (Tabs.FindFirst<TabComputerList>(out var tabCL))
            {
                var streamers = tabCL.VirtualStreamerCollection.GetStreamerInfo(srsUuid, ClientData.TypeOfUniqueID.Device);
                if (streamers.Count() > 0 && streamers.First().SrsType == 7)
                {
                    sessionType = SessionTypeDefs.Ssh;
                }
            }

            return sessionType;
        }

        /// <summary>
        /// Makes sure the V3 local server is running, retrying the start when the flag is false. It
        /// then builds the session command line and launches the process. It returns 0 after Launch
        /// is called, and -1 when argument generation returns a non-zero code, which is logged.
        /// </summary>
        private int LaunchSession(string srsUuid, SessionTypeDefs sessionType, int ext)
        {
            int resultCode = 0;

            if (!(ClientDataObj.V3LocalServerStarted))
            {
                // in case call start failure in OnInit
                ClientDataObj.V3LocalServerStarted = DoStartV3LocalServer();
            }

            var result = OutputSessionCmdArgs(srsUuid,
                                              sessionType,
                                              ext,
                                              out var strCmdArgs);
            if (result == 0)
            {
                SRProcess.Launch(0, strCmdArgs);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Error generating command:{0}", result);
                resultCode = -1;
            }

            return resultCode;
        }

        /// <summary>
        /// Returns an empty string when CloudControl is missing or the result code is not 20200.
        /// Otherwise it returns the session URL from the parsed ApiResultPremiumSession.
        /// </summary>
        async Task<string> GetPremiumToolSessionUrl(string srsUuid, Cloud.ApiPremiumSession.Function func, string srsName)
        {
            string result = string.Empty;
            if (CloudControl != null)
            {
                (int statusCode, int resultCode, string resultMessage) = await CloudControl.PremiumSession(srsUuid, func, srsName);
                if (resultCode != 20200)
                {
                    var _ = new ApiResultBase(resultMessage);
                    HandleBackendError(resultCode, null);
                }
                else
                {
                    var apiResult = new ApiResultPremiumSession(resultMessage);
                    result = apiResult.Data.SessionUrl;
                }
            }

            return result;
        }

        /// <summary>
        /// Returns -300 after a warning when the home page is still the login tab. Otherwise it
        /// resolves the shortcut token through ServiceGetShortcut and launches the returned server
        /// through the home tab's LaunchSession command. It returns the back-end result code.
        /// </summary>
        async Task<int> HandleShortcut(string token, SessionTypeDefs sessionType)
        {
            TabBase tabHome = TryGetHomePage();
            if (tabHome is TabLogin)
            {
                ShowModalMessageBox(Properties.Resources.IDS_COMMON_WARNING, Properties.Resources.IDS_SYSTRAY_TIPS_NOT_LOGIN, ModalMsgBoxType.Common, null, tabHome);
                return -300;
            }
            var resultCode = 20200;

            ApiResultServiceGet result;
            (_, resultCode, result) = await ServiceGetShortcut(token, sessionType);

            if (resultCode == 20200)
            {
                var streaming = result.Data.ServiceToken.Server;

                var ext = 0;
                // A server with SrsType 7 always becomes Ssh. Cmpt is mapped to
                // CmptV2PowerShellX64 with ext 0, an explicit CmptV2PowerShellX64 keeps its type
                // with ext 2, and other types pass through with ext 0. For example, Cmpt on a
                // non-7 server sends ext 0.
                if (streaming.SrsType == 7)
                {
                    sessionType = SessionTypeDefs.Ssh;
                }
                else if (sessionType == SessionTypeDefs.Cmpt)
                {
                    sessionType = SessionTypeDefs.CmptV2PowerShellX64;
                }
                else if (sessionType == SessionTypeDefs.CmptV2PowerShellX64)
                {
                    sessionType = SessionTypeDefs.CmptV2PowerShellX64;
                    ext = 2;
                }

                // Index {3} is CmdParamSeparator, placed between LaunchSession, the device UUID,
                // the numeric session type and ext.
                string content = string.Format("{0}{3}{1}{3}{2}{3}{4}", nameof(TabComputerList.LaunchSession), streaming.DevUUID, (int)sessionType, CmdParamSeparator, ext);

                CLogger.LOG_INFO(ModuleName, "[Shortcut] srs uuid:{0}, session:{1}, ext:{2}", streaming.DevUUID, (int)sessionType, ext);
                solmetix.ViewModel.StreamerDetails.LastStreamerIdThatMouseLeft = string.Empty;
                tabHome?.CommandAction.Execute(content);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "[Shortcut] err: {0}", resultCode);
                HandleBackendError(resultCode);
            }
            return resultCode;
        }

        /// <summary>
        /// Command parts are [1] the pool name and [2] an optional preferred server UUID. When
        /// GetGroupId returns ulong.MaxValue for an unknown pool, the handler logs it and returns
        /// 20200 without acquiring anything.
        /// </summary>
        async Task<int> HandleConnectionPool(string cmd, TabBase tabVM)
        {
            int resultCode = 20200;

            var command = cmd.Split(new[] { CmdParamSeparator }, StringSplitOptions.None);
            string poolName = string.Empty;
            string srsUuid = string.Empty;

            if (command.Length >= 2)
            {
                poolName = command[1];
            }
            if (command.Length >= 3)
            {
                srsUuid = command[2];
            }

            // validation
            var groupId = ClientDataObj.GetGroupId(poolName);
            if (ulong.MaxValue.Equals(groupId))
            {
                CLogger.LOG_ERR(ModuleName, "[ConnectionPool] Unknown group:{0}", poolName);
                return resultCode;
            }
            // validation

            #region already connected?
            if (ClientDataObj.CheckIfSessionExists("", SessionTypeDefs.Remote, groupId, "", 0, out var uiKey))
            {
                CLogger.LOG_DEBUG(ModuleName, "[ConnectionPool] Bring client:{0} to foreground", uiKey);
                RequestSetWindowState(uiKey, WinState.BringToFront);
                return resultCode;
            }
            #endregion

            #region acquire
            // if preferred uuid is empty
            if (string.IsNullOrEmpty(srsUuid) && ClientDataObj.ConnectionPoolLastAccess.ContainsKey((long)groupId))
            {
                // remove group which switches from pin-always to pin-none or save-password
                ClientDataObj.ConnectionPoolLastAccess.TryRemove((long)groupId, out srsUuid);
            }
            ApiResultServiceGet apiResult;
            (_, resultCode, apiResult) = await ServiceGetConnectionPool(groupId, srsUuid);

            if (resultCode == 20200 /* ok */)
            {
                // Launches the acquired server with ext 0 through the given tab, then remembers
                // that server for the group.
                cmd = $"{nameof(TabComputerList.LaunchSession)}{CmdParamSeparator}{apiResult.Data.ServiceToken.Server.DevUUID}{CmdParamSeparator}{(int)0}";
                tabVM?.CommandAction.Execute(cmd);

                ClientDataObj.ConnectionPoolLastAccess.AddOrUpdate((long)groupId, apiResult.Data.ServiceToken.Server.DevUUID);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "[ConnectionPool] err: {0}", resultCode);
                HandleBackendError(resultCode);
            }
            #endregion

            return resultCode;
        }

        /// <summary>
        /// Command parts are [1] the srs type, [2] the pool name, [3] a preferred UUID and [4] the
        /// launch type. An unknown pool does not abort the request: groupId stays ulong.MaxValue
        /// and its decimal text is sent to ServiceGetRdsPool.
        /// </summary>
        async Task<int> HandleRdsPool(string cmd, TabBase tabVM)
        {
            int resultCode = 20200;

            var command = cmd.Split(new[] { CmdParamSeparator }, StringSplitOptions.None);
            string srsType = string.Empty;
            string poolName = string.Empty;
            string prefUuid = string.Empty;
            string launchType = string.Empty; // RdsPool, RdsPoolF2F or RdsPoolCC

            if (command.Length >= 2)
            {
               srsType = command[1];
            }
            if (command.Length >= 3)
            {
                poolName = command[2];
            }
            if (command.Length >= 4)
            {
                prefUuid = command[3];
            }
            if (command.Length >= 5)
            {
                launchType = command[4];
            }

            // validation
            var groupId = ClientDataObj.GetGroupId(poolName);
            if (ulong.MaxValue.Equals(groupId))
            {
                CLogger.LOG_ERR(ModuleName, "[RdsPool] Unknown group:{0}", poolName);
                poolName = string.Empty;
                // ignore group part
            }
            // validation

            #region already connected?
            if (ClientDataObj.CheckIfSessionExists("", SessionTypeDefs.Remote, 0, srsType, 0, out var uiKey))
            {
                CLogger.LOG_DEBUG(ModuleName, "[RdsPool] Bring client:{0} to foreground", uiKey);
                RequestSetWindowState(uiKey, WinState.BringToFront);
                return resultCode;
            }
            #endregion

            #region acquire
            ApiResultServiceGet apiResult;
            (_, resultCode, apiResult) = await ServiceGetRdsPool(srsType, groupId.ToString(), prefUuid);

            if (resultCode == 20200 /* ok */)
            {
                cmd = $"{nameof(TabComputerList.LaunchSession)}{CmdParamSeparator}{apiResult.Data.ServiceToken.Server.DevUUID}{CmdParamSeparator}{(int)0}";
                tabVM?.CommandAction.Execute(cmd);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "[RdsPool] err: {0}", resultCode);
                HandleBackendError(resultCode);
            }
            #endregion
            return resultCode;
        }

        /// <summary>
        /// Command parts are [1] a server UUID and [2] a flag, where a positive integer means
        /// favourite and anything else, including non-numeric text, means not favourite. Preference
        /// is called with the inverse of isFavorite.
        /// </summary>
        async Task<int> HandleUserPreference(string cmd, TabBase tabVM)
        {
            int resultCode = 20200;

            var command = cmd.Split(new[] { CmdParamSeparator }, StringSplitOptions.None);

            string srsUuid = string.Empty;
            bool isFavorite = false;

            // get opperation-object
            if (command.Length >= 2)
            {
                srsUuid = command[1];
            }
            if (command.Length >= 3 &&
                int.TryParse(command[2], out var parsed)
                && parsed > 0)
            {
                isFavorite = true;
            }

            List<string> srsList = new List<string>();
            if (!string.IsNullOrEmpty(srsUuid))
            {
                srsList.Add(srsUuid);
            }
            // Falls back to the servers selected in the computer list only when no UUID was given
            // but a flag part is present.
            if ( srsList.Count <= 0 && 
                 command.Length >= 3 /* fav cmd from CL */ && 
                 Tabs.FindFirst<TabComputerList>(out var tabCL))
            {
                var selectedSrsList = tabCL.GetSelectedServers();
                foreach (var selectedSrs in selectedSrsList)
                {
                    srsList.Add(selectedSrs);
                }
            }
            (_, resultCode, _) = await Preference(srsList, !isFavorite);

            // On success the FavoriteSrs cache records 1 or 0 for each UUID, and the matching
            // streamers already in the list get their Favorite flag, so the view updates without a
            // reload.
            if (resultCode == 20200 /* ok */)
            {
                // sync with cache, __remote_server_view__
                foreach (var uuid in srsList)
                    ClientDataObj.FavoriteSrs.AddOrUpdate(uuid, (isFavorite ? 1 : 0));

                // set streamer.fav
                if (Tabs.FindFirst<TabComputerList>(out var tabCl))
                {
                    foreach (var uuid in srsList)
                    {
                        var foundStreamer = tabCl.CurrentStreamerCollection.TryFinding(o => o.UUID == uuid, null);
                        if (foundStreamer != null)
                        {
                            foundStreamer.Favorite = isFavorite;
                        }
                    }
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "[UserPref] err: {0}", resultCode);
                HandleBackendError(resultCode);
            }

            return resultCode;
        }

        /// <summary>
        /// An empty UUID selects the "all" description text and passes the empty UUID to both clear
        /// calls. The handler returns 20200 as soon as the box is shown; credentials and security
        /// codes are cleared only in the OK callback.
        /// </summary>
        public async Task<int> HandleClearOsc(string cmd, TabBase tabVM)
        {
            int resultCode = 20200;

            var param = cmd.Split(new[] { CmdParamSeparator }, StringSplitOptions.None);
            string srsUuid = string.Empty;

            if (param.Length >= 2)
            {
                srsUuid = param[1];
            }

            var msg = string.IsNullOrEmpty(srsUuid) ? Properties.Resources.IDS_MSGBOX_CLEAR_OSC_DESC_ALL : Properties.Resources.IDS_MSGBOX_CLEAR_OSC_DESC;
            ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_CLEAR_OSC_TTL, msg, ModalMsgBoxType.OKCancel, new KeyValuePair<string, Action<object>>[] {
                        new KeyValuePair<string, Action<object>>("OK",
                            (o) =>{
                                _sessionDataModel.Preference.ClearOSCredential(srsUuid);
                                _sessionDataModel.Preference.ClearSecurityCode(srsUuid);
                                CLogger.LOG_INFO(ModuleName, "[{0}] Clear srs: {1}", nameof(TabComputerList.ClearOsc), srsUuid);
                            }),
                    },
            tabVM);

            return resultCode;
        }

        /// <summary>
        /// Returns 42404 when no UUID is given. Otherwise it asks for confirmation using the
        /// streamer's name, which is null when the streamer is not found, and returns 20200 before
        /// the user answers. Deletion happens in the OK callback.
        /// </summary>
        public async Task<int> HandleDeleteStreamer(string cmd, TabBase tabVM)
        {
            int resultCode = 20200;

            var param = cmd.Split(new[] { CmdParamSeparator }, StringSplitOptions.None);
            string srsUuid = string.Empty;

            if (param.Length >= 2)
            {
                srsUuid = param[1];
            }

            if (!string.IsNullOrEmpty(srsUuid))
            {
                TabComputerList tabCL = null;
                if (Tabs.FindFirst<TabComputerList>(out var tc))
                {
                    tabCL = tc;
                }
                var streamDetails = tc.VirtualStreamerCollection.GetStreamerInfo(srsUuid, ClientData.TypeOfUniqueID.Device);
                StreamerDetails sd = null;
                if (streamDetails.Count() > 0)
                {
                    sd = streamDetails.First();
                }

                var msg = string.Format(Properties.Resources.IDS_MSGBOX_DEL_SRS_DESC, sd?.Name);
                ShowModalMessageBox(Properties.Resources.IDS_SRVSET_DELETE_COMPUTER, msg, ModalMsgBoxType.OKCancel, new KeyValuePair<string, Action<object>>[] {
                            new KeyValuePair<string, Action<object>>("OK",
                                async (o) => {
                                    int statusCode;
                                    (statusCode, resultCode, _) = await CloudControl.DoSrcActionDeleteSrs(srsUuid);
                                    CLogger.LOG_INFO(ModuleName, "Delete srs:{0}, rc:{1},{2}", srsUuid, statusCode, resultCode);
                                    // The list is updated only on a 20200 result and when a
                                    // computer list tab was found. The result code assigned in
                                    // this callback does not change the value the handler has
                                    // already returned.
                                    if (resultCode == 20200/* ok */ && tabCL != null)
                                    {
                                        tabCL.VirtualStreamerCollection.RemoveStreamer(sd);
                                        // The empty-list state is shown once RealCount drops to
                                        // zero or below after the removal.
                                        tabCL.OnShowEmptyList?.Invoke(tabCL.VirtualStreamerCollection.RealCount <= 0, false);
                                        tabCL.GearSettings?.CommandAction.Execute("Close");
                                        tabCL.GearSettings?.OnShowLoading?.Invoke(false);
                                    }
                                }),
                            new KeyValuePair<string, Action<object>>("Cancel",
                                (o) => {
                                    if (tabCL != null)
                                    {
                                        // Cancel only hides the gear settings loading indicator.
                                        tabCL.GearSettings?.OnShowLoading?.Invoke(false);
                                    }
                                }),
                        },
                tabVM);
            }
            else
            {
                resultCode = 42404;
            }

            return resultCode;
        }
        #endregion

        /// <summary>
        /// Compares the UUID with the local server's UUID case-insensitively. On a match it shows
        /// an OK/Cancel box and awaits the choice. It returns (isLocal, confirmed): (false, false)
        /// for another server, and (true, true) or (true, false) after OK or Cancel.
        /// </summary>
        public async Task<(bool, bool)> CheckConnecting2Local(string srsUuid)
        {
            bool isConnectingTo2Local = false;
            bool doConnect2Local = false;
            isConnectingTo2Local = _sessionDataModel.BaseSetting.LocalSrsUUID.Equals(srsUuid, StringComparison.OrdinalIgnoreCase);
            if (isConnectingTo2Local)
            {
                TabBase tabHome = TryGetHomePage();

                // The false passed here is the task's state object, not an initial result. The
                // result comes only from SetResult in the button callbacks.
                var cmpSource = new TaskCompletionSource<bool>(false);
                ShowModalMessageBox(Properties.Resources.IDS_COMMON_WARNING, Properties.Resources.IDS_CONNECT_LOCAL_DESC, ModalMsgBoxType.OKCancel, new KeyValuePair<string, Action<object>>[] {
                new KeyValuePair<string, Action<object>>("OK",  (o) => {
                    CLogger.LOG_INFO(ModuleName,"Try to connect to local server...");
                    cmpSource.SetResult(true);
                }),
                new KeyValuePair<string, Action<object>>("Cancel", (o) => {
                    cmpSource.SetResult(false);
                    CLogger.LOG_INFO(ModuleName, "Try to connect to local server...abort");
                }),
                }, tabHome);

                // The await ends only when one of the two buttons sets the result, so Result after
                // it does not block.
                await cmpSource.Task;
                doConnect2Local = cmpSource.Task.Result;
            }
            return (isConnectingTo2Local, doConnect2Local);
        }
    }
}
