/*
 * Handles dashboard commands and the dashboard's main loop. JSON commands run synchronously
 * through HandleExecCommand. Session launch requests arrive as "``"-delimited strings; the code
 * either raises an existing session's window or starts a new one. The main task initializes the
 * app, shows the login, polls once per second until the main window closes or the internal socket
 * drops, then tears everything down. SOS invitation templates are created or updated through
 * SosInvitationTemplatesOperation, and the resulting ID is imported back into the view model.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using solmetix.Cloud;
using solmetix.Common.ToolSession;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Flows {
    public partial class DashboardTask
    {
        public enum HomePageType
        {
            Unknown = 0,
            ComputerList = 1,
            Sos = 2,
            SosPlusComputerList = 3,
        }

        /// <summary>
        /// Parses cmd as JSON and runs the async HandleExecCommand to completion on the calling
        /// thread through AsyncHelper.RunSync. Any exception, including a JSON parse failure, is
        /// logged and swallowed, so the caller gets no result or error back.
        /// </summary>
        protected void ExecCommand(string cmd)
        {
            CLogger.LOG_INFO(ModuleName, "[ExecCommand] {0}", cmd);
            try
            {
                var jNode = System.Text.Json.Nodes.JsonNode.Parse(cmd);
                int req = -1;
                Func<bool> isHandled = () =>
                {
                    int rc = AsyncHelper.RunSync<int>(async () => await HandleExecCommand(jNode));
                    CLogger.LOG_DEBUG(ModuleName, "Req:{0}, wait for login...", req);
                    return rc != -1;
                };
                Action logEnd = () => CLogger.LOG_DEBUG(ModuleName, "end of ExecCommand, {0}", jNode.ToJsonString());

                isHandled();
                logEnd();
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "[CMD] Error:{0}", e);
            }
        }

        /// <summary>
        /// Returns at once and does the work on a pool thread. The auth method and XAuthToken are
        /// set on _srAPIHandler before DoVerify is called, so the verification runs against the
        /// token from apiData.
        /// </summary>
        protected void VerifyWithToken(TabLogin tabLogin, ApiDataXAuthResult apiData)
        {
            Task.Run(async () =>
            {
                await Task.Delay(TIMESPAN_DELAY_PLAY_SOUND);    // sleep to wait login page show up
                _srAPIHandler.AuthMethod = 2;
                _srAPIHandler.XAuthToken = apiData.Data.XAuthToken;
                DoVerify(tabLogin.SsoAccount, apiData.Data.XAuthToken, "", false, "", "", false, "", false);
            });
        }

        /// <summary>
        /// Splits cmd on "``": arr[1] is the streamer id, arr[2] is a session type name matched
        /// case-insensitively, and arr[3] is an optional extra value. For example,
        /// "x``S1``Remote``5" gives srs "S1", sessionType Remote and ext 5. Returns -1 when fewer
        /// than three parts exist, -3 when LaunchSession fails, and 0 otherwise, including when an
        /// existing window is raised.
        /// </summary>
        protected async Task<int> ExecDashboardAppLaunch(string cmd)
        {
            int req = 0;

            var arr = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
            if (arr.Length < 3)
            {
                CLogger.LOG_ERR(ModuleName, " Cannot launch session due to lack of parameters({0})", cmd);
                return -1;
            }
            var srs = arr[1];
            var org_srs = srs;
            var isWin8x = false;
            // 判断非win10/11系统
            if (ClientDataObj != null)
            {
                var ssInfo = ClientDataObj.GetStreamerInfo(srs);
                // The isWin8x flag only matters for the CmptV2PowerShellX64 case below.
                if ((ssInfo != null) && (ssInfo.OS == 3))
                {
                    isWin8x = true;
                }
            }

            // A missing match in arr[2] leaves the Remote default.
            SessionTypeDefs sessionType = SessionTypeDefs.Remote;    // default REMOTE
            if (Enum.TryParse(arr[2], true, out SessionTypeDefs sessionTypeParse))
            {
                sessionType = sessionTypeParse;
            }
            // The target is swapped to StreamerDetails.LastStreamerIdThatMouseLeft only when that
            // value is non-empty. org_srs keeps the requested id so that RunScriptTask can switch
            // back to it.
            if (sessionType == SessionTypeDefs.WebView || ((sessionType == SessionTypeDefs.CmptV2PowerShellX64) && isWin8x))
            {
                if (!string.IsNullOrEmpty(solmetix.ViewModel.StreamerDetails.LastStreamerIdThatMouseLeft))
                {
                    CLogger.LOG_INFO(ModuleName, "replace srs:{0} with {1}", srs, solmetix.ViewModel.StreamerDetails.LastStreamerIdThatMouseLeft);
                    org_srs = srs;
                    srs = solmetix.ViewModel.StreamerDetails.LastStreamerIdThatMouseLeft;
                }
            }
            else if (sessionType == SessionTypeDefs.Max)
            {
                sessionType = DetermineDefaultSessionType(srs);
            }

            // ext stays 0 unless arr[3] parses. For WebView it is read as an
            // ApiPremiumSession.Function name and stored as its int value. For Remote or
            // PowerShell it is read as a plain integer. Any other type ignores arr[3].
            var ext = 0;
            if (arr.Length >= 4)
            {
                if (sessionType == SessionTypeDefs.WebView)
                {
                    if (Enum.TryParse(arr[3], true, out ApiPremiumSession.Function executeType))
                    {
                        ext = (int)executeType;
                        if (executeType == ApiPremiumSession.Function.RunScriptTask)
                            {
                                CLogger.LOG_INFO(ModuleName, " revoke srs:{0}, use original", srs);
                                srs = org_srs;
                            }
                    }
                }
                else if ((sessionType == SessionTypeDefs.Remote) || (sessionType == SessionTypeDefs.CmptV2PowerShellX64))
                {
                    if (int.TryParse(arr[3], out int extVal))
                    {
                        ext = extVal;
                    }
                }
            }

            int engineIndex = 0;
            // The "== true" comparison makes a null ClientDataObj count as no existing session. On
            // a match, engineIndex identifies the running client to act on.
            if (ClientDataObj?.CheckIfSessionExists(srs, sessionType, 0, "", ext, out engineIndex) == true)
            {
                // 判断是否已有任意类型的session
                if (sessionTypeParse == SessionTypeDefs.WebView)
                {
                    if (ext == 4)
                    {
                        // With ext 4 no window is raised. The user gets a modal message, and the
                        // Run Task state on the computer list tab is reset.
                        ShowModalMessageBox(Resources.IDS_RUN_TASK_CANNOT_RUN, Resources.IDS_RUN_TASK_OUT_OF_RANGE);
                        // 如果支持RunTask，解除电脑未选中的禁止UI操作
                        if (Tabs.FindFirst<TabComputerList>(out var tabCmptList))
                        {
                            tabCmptList.HideRunTask();
                        }
                    }
                    else
                    {
                    // The existing web client is switched to the requested function first and then
                    // brought to the front.
                    RequestSystemToolSwitch((Cloud.ApiPremiumSession.Function)ext, engineIndex);
                    CLogger.LOG_DEBUG(ModuleName, "Bring web client:{0} to foreground", engineIndex);
                    RequestSetWindowState(engineIndex, Communication.WinState.BringToFront);
                }
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, "Bring client:{0} to foreground", engineIndex);
                    RequestSetWindowState(engineIndex, Communication.WinState.BringToFront);
                }
                return req;
            }

            (bool bNoLocal, bool bCancelled) = await CheckConnecting2Local(srs);

            // In this case the method returns 0 without launching anything.
            if (bNoLocal && !bCancelled)
            {
                CLogger.LOG_INFO(ModuleName, @"[{0}] User cancelled connecting, session:{1}, ext:{2}", srs, (int)sessionType, ext);
                return req;
            }

            // Any negative LaunchSession result is reported to the caller as -3.
            if (LaunchSession(srs, sessionType, ext) < 0)
            {
                req = -3;
            }

            return req;
        }

        /// <summary>
        /// Startup order matters. DeferShowingMainWindow is set before InitiateAsync. Accounts are
        /// loaded before the API broker connection and the login page. The loop then runs until
        /// shutdown.
        /// </summary>
        protected async Task oper()
        {
            DeferShowingMainWindow = true;
            await InitiateAsync();

            if (CurrentApp != null)
            {
                var win = CurrentApp.MainWindow;
            }

            int logDelay = 1000;
            CLogger.LOG_INFO(ModuleName, "Started");

            IsRunning = true;
            ReinitCloudManager();
            CreateShortcutHelper();
            CheckTheme();
            ClientDataObj.LoadAccounts();
            // Try to connect DataAPIBroker
            ConnectToAPIBroker();
            _sessionDataModel.BaseSetting.DeleteRegionAndTeam();
            ShowLogin();

            CLogger.LOG_INFO(ModuleName, "Ver:{0}", Process.GetCurrentProcess().MainModule.FileVersionInfo.ProductVersion);

            // Each 1000 ms pass calls HandleTimer once. The loop ends when the main window has
            // closed (the internal socket is closed first) or when the internal socket is missing
            // or disconnected.
            while (true)
            {
                await Task.Delay(logDelay);

                if (CurrentApp != null && CurrentApp.IsMainWindowClosed)
                {
                    InternalSocket.SelfSocketData.socket?.Close();
                    break;
                }

                HandleTimer();
                if ((InternalSocket.SelfSocketData.socket == null) ||
                    (!InternalSocket.SelfSocketData.socket.Connected))
                {
                    break;
                }
            }

            // Teardown runs in a fixed order: task-ending hook, API handler stop, internal socket
            // close, main window close, then application shutdown. The null-conditional calls let
            // this run even when parts were never created.
            CLogger.LOG_INFO(ModuleName, "Finished");

            OnTaskEnding();
            _srAPIHandler?.StopConnect();
            InternalSocket?.Close();
            CurrentApp?.MainWindow?.Close();
            CurrentApp?.Shutdown();
        }

        /// <summary>
        /// With no CurrentTemplate a new template is created, named after TemplateName or a default
        /// resource string when that is empty. Otherwise PopulateCurrentToIntrenal must succeed
        /// before the update is sent. A result of 20200 counts as success and the response is
        /// imported into sosiVM. The method returns the new or updated template ID, or 0 on any
        /// failure or missing ID.
        /// </summary>
        protected async Task<int> HandleUpdateSosTemplate(SosInviteViewModel sosiVM)
        {
            var rc = 0;

            if (sosiVM.CurrentTemplate == null)
            {
                var current = new SosInviteTemplate()
                {
                    Name = string.IsNullOrEmpty(sosiVM.TemplateName) ?
                                                Resources.IDS_INVITE_USER_CUSTOMIZED_TEMPLATE : sosiVM.TemplateName,
                    Subject = sosiVM.Subject,
                    Body = sosiVM.Body,
                };
                var sosInviteResult = await SosInvitationTemplatesOperation(Cloud.ApiSosInvitation.Function.Create, current);
                CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Created rc:{0}", sosInviteResult.Result);
                if (sosInviteResult.Result == 20200)
                {
                    CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Created ID:{0}", sosInviteResult.UpdatedOrNewTemplate?.ID);
                    rc = sosInviteResult.UpdatedOrNewTemplate?.ID ?? 0;
                    sosiVM.Import(sosInviteResult);
                }
            }
            else
            {
                if (sosiVM.PopulateCurrentToIntrenal())
                {
                    var sosInviteResult = await SosInvitationTemplatesOperation(Cloud.ApiSosInvitation.Function.Update, sosiVM.CurrentTemplate);
                    CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Updated rc:{0}", sosInviteResult.Result);
                    if (sosInviteResult.Result == 20200)
                    {
                        CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Updated ID:{0}", sosInviteResult.UpdatedOrNewTemplate?.ID);
                        rc = sosInviteResult.UpdatedOrNewTemplate?.ID ?? 0;
                        sosiVM.Import(sosInviteResult);
                    }
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "[SOSInvite] Update failed due to incorrect index:{0}", sosiVM.SelectedTemplateIndex);
                }
            }
            return rc;
        }
    }
}
