/*
 * Receives JSON requests over the internal relay socket and passes authenticated work to the local
 * API broker handler. HandleRelay strips an 8-byte relay header, decodes the remaining bytes as
 * UTF-8 JSON and dispatches on the integer "Request" field. The handlers update
 * ClientDataObj.CurrentSessions, push state into UI tabs, or reply to the sender through
 * InternalSocket.RelaySend. ConstructConnectInfo assembles a SessionConnectInfo from cached
 * streamer data, login settings and API handler credentials, and both Connect_Info replies and
 * diagnostic runs use it. ConnectToAPIBroker creates or reuses _srAPIHandler, points it at the
 * loopback API port and starts a heartbeat timer; every Do* wrapper returns false when that
 * handler is null, and most also refuse until it has passed authentication.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Communication;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.SRRemoteOP;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource
    {
        #region ############## Stage of Handle Cmd ################
        /// <summary>
        /// Entry point for relay traffic. The first 8 bytes are the header carrying the source and
        /// target socket IDs, and everything after them is one JSON object. Only messages with a
        /// "Request" field are acted on; anything else is dropped without logging.
        /// </summary>
        protected override void HandleRelay(byte[] data, int len)
        {
            // The header is filled from bytes 0..7, so its Source and Target are available even
            // when no payload follows.
            RelayHeader rh = new RelayHeader();
            rh.Write(data, 0, 8);
            // A message of 8 bytes or fewer is header only and carries no request to handle.
            if (len <= 8) { 
                return; 
            }

            // The payload buffer is sized from data.Length, so every byte of data after the header
            // is decoded as JSON.
            var jsonData = new byte[data.Length - 8];
            System.Array.Copy(data, 8, jsonData, 0, jsonData.Length);

            var info = new JsonInfoExt(Encoding.UTF8.GetString(jsonData));
            var jNode = info.GetRoot();

            if (jNode["Request"] != null)
            {
                var req = jNode["Request"].GetValue<int>();
                // Log requests are left out of the debug trace, so each forwarded log line is not
                // written into the debug log a second time.
                if (req != (int)UIRequestType.Log)
                {
                    CLogger.LOG_DEBUG(ModuleName, "[RelayRcv] got json:{0}", jNode.ToJsonString());
                }
                switch (req)
                {
                    case (int)UIRequestType.Connect_Info:
                        {
                            // The reply is built in HandleConnectInfo and sent with the header's
                            // Target and Source in swapped positions, so the response goes back to
                            // the socket that asked.
                            HandleConnectInfo(jNode, rh.Source, out JsonNode jNodeResult);
                            var sData = jNodeResult.ToJsonString();
                            var data_join = Encoding.UTF8.GetBytes(sData);
                            InternalSocket.RelaySend(data_join, data_join.Length, rh.Target, rh.Source);
                        }
                        break;
                    case (int)UIRequestType.Log:
                        HandleLog(jNode);
                        break;
                    case (int)UIRequestType.Update_Session_Status:
                        // HandleUpdateSessionStatus is async and its Task is not awaited here, so
                        // the switch returns before the session table and tabs are updated.
                        HandleUpdateSessionStatus(jNode, rh.Source);
                        break;
                    case (int)UIRequestType.Client_Socket_Removed:
                        // Also returns an un-awaited Task; the removal runs on its own after this
                        // call returns.
                        HandleClientSocketRemoved(jNode);
                        break;
                    case (int)UIRequestType.RunDiagTool:
                        {
                            // Without a UniqueId no diagnostic tool is started, and only an error
                            // is logged.
                            if (jNode["UniqueId"] != null)
                            {
                                var srsUuid = jNode["UniqueId"].GetValue<string>();
                                DoRunDiagnosticTool(srsUuid);
                            }
                            else
                            {
                                CLogger.LOG_ERR(ModuleName, "diag, invalid param:{0}", jNode.ToJsonString());
                            }
                        }
                        break;
                    case (int)UIRequestType.ProxyLaunch:
                        // A URI or shortcut launch handed on by a background-actions process.
                        ExecCommand(jNode.ToJsonString());
                        break;
                    case (int)UIRequestType.NotifyActivityChanged:
                        // Any activity notice from another process resets the idle tick to zero.
                        this.SetIdleTick(0, true);
                        break;
                    case (int)UIRequestType.Notify_Refresh_Token:
                        {
                            // WaitOne(0) polls the LoginTaskInfoGotten event without blocking, so
                            // the check reports whether login information has arrived yet.
                            // AsyncHelper.DoItIf receives this check, the token update action and
                            // the two time spans.
                            bool delayComplete() => LoginTaskInfoGotten.WaitOne(0);
                            void action() => DoUpdateAccessToken();
                            AsyncHelper.DoItIf(TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN, TIMESPAN_DELAY_PLAY_SOUND, delayComplete, action);
                        }
                        break;
                    default:
                        // Unrecognised request IDs are logged with the source and target socket so
                        // the sender can be traced.
                        CLogger.LOG_ERR(ModuleName, "[RelaySend] Got request {0},{1}->{2},", req, rh.Source, rh.Target);
                        break;
                }
            }
        }

        /// <summary>
        /// Builds the Connect_Info response object. Result is set to Success in every case. Data
        /// stays null only when the request has no UniqueId, because ConstructConnectInfo returns
        /// an object even on its early exits; those exits produce a mostly empty
        /// SessionConnectInfo.
        /// </summary>
        protected void HandleConnectInfo(JsonNode jNode, int sourceSocketId, out JsonNode jNodeResult)
        {
            JsonObject objData = null;

            var uuid = string.Empty;
            if (jNode["UniqueId"] != null)
            {
                uuid = jNode["UniqueId"].GetValue<string>();
                // A missing SessionType becomes 0 and a missing ServiceCategory becomes -1 before
                // both are cast to their enums.
                var sessionType = jNode["SessionType"]?.GetValue<int>() ?? 0;
                var category = jNode["ServiceCategory"]?.GetValue<int>() ?? -1;

                var connInfo = ConstructConnectInfo(uuid, (SessionTypeDefs)sessionType, (ServiceCategoryDefines)category, sourceSocketId);
                if (connInfo != null)
                {
                    objData = connInfo.GetRoot().AsObject();
                }
            }

            var jObj = new JsonObject()
            {
                ["Response"] = (int)UIRequestType.Connect_Info,
                ["Data"] = objData,
                ["Result"] = (int)APIResult.Success,
            };
            // jObj has no parent, so Root is jObj itself.
            jNodeResult = jObj.Root;
        }

        /// <summary>
        /// Chooses between two sources of server details. If the uuid matches a streamer in the
        /// client's computer list, that streamer's name, type, OS and RDS id are used. Otherwise
        /// the uuid is treated as an SOS device ID, which must be at least 9 characters long. Each
        /// failure logs and returns the empty SessionConnectInfo("") rather than null.
        /// </summary>
        protected SessionConnectInfo ConstructConnectInfo(string srsUuid, SessionTypeDefs sessionType,
            ServiceCategoryDefines category = ServiceCategoryDefines.SERVICE_ID_NONE, int socketId = 0)
        {
            var connInfo = new SessionConnectInfo("");
            if (string.IsNullOrEmpty(srsUuid))
            {
                CLogger.LOG_ERR(ModuleName, " Failed to construct connect info. Empty uuid");
                return connInfo;
            }

            // These defaults survive only on the SOS path: serverName stays the uuid, srsType
            // stays 3, deviceType stays Windows and rdsUuid stays empty, while serverType is
            // replaced there.
            var serverName = srsUuid;
            var srsType = 3;
            var dispName = srsUuid;
            var rdsUuid = string.Empty;
            var deviceType = (int)DEV_TYPE.DEV_TYPE_WINDOWS;
            var serverType = 2;
            // The lookup is by device unique ID, and only the first match is used.
            IEnumerable<solmetix.Common.ToolSession.APIDataComputerList.ComputerListData.SRServer> streamerInfo = ClientDataObj.GetStreamerInfo(srsUuid, ClientData.TypeOfUniqueID.Device);
            if (streamerInfo.Count() > 0)
            {
                var server = streamerInfo.First();
                // A match with an empty DevUUID is treated as not found.
                if (string.IsNullOrEmpty(server.DevUUID))
                {
                    CLogger.LOG_ERR(ModuleName, " Failed to construct connect info. Streamer not found({0})", srsUuid);
                    return connInfo;
                }

                serverName = server.Name;
                // A null SrsType becomes 2.
                srsType = server.SrsType ?? 2; //for older server
                // A missing OS maps to DEV_TYPE_UNKNOWN rather than keeping the Windows default.
                deviceType = (server.OS != null) ? (int)CloudDefs.OsType2DevType((OsType)server.OS.Value) : (int)DEV_TYPE.DEV_TYPE_UNKNOWN;

                // The team display name is preferred, with the login account as the fallback when
                // it is empty.
                dispName = !string.IsNullOrEmpty(_sessionDataModel.BaseSetting.TeamDispName) ?
                    _sessionDataModel.BaseSetting.TeamDispName : _sessionDataModel.BaseSetting.LoginInformation.Account;
                rdsUuid = server.RdsUuid;
                // This compares the raw nullable SrsType, so a null SrsType gives serverType 2
                // even though srsType was also set to 2 above. Only cloud streamers get 0.
                serverType = server.SrsType == (int)StreamerType.CLOUD_SV ? 0 : 2;
            }
            else
            {
                //SOS device
                if (srsUuid.Length < 9)
                {
                    // Any uuid shorter than 9 characters that is not in the streamer list is
                    // rejected here.
                    CLogger.LOG_ERR(ModuleName, " Failed to construct connect info. Seems not sos({0})", srsUuid);
                    return connInfo;
                }

                dispName = _sessionDataModel.BaseSetting.LoginInformation.Account;
                if (category == ServiceCategoryDefines.SERVICE_ID_NONE)
                {
                    // Requests without a category are treated as SOS on this path, so SOS connect
                    // info never ends up with SERVICE_ID_NONE.
                    category = ServiceCategoryDefines.SERVICE_ID_SOS; //old server
                }
                serverType = 3;
            }

            connInfo.AccessToken = ClientDataObj.VerifyData?.UserData?.AuthenticationTokens?.AccessToken;
            connInfo.CloudCapabilityHex = ClientDataObj.VerifyData?.BackendInformation?.SrcCapabilityHex;
            connInfo.CloudUrl = _sessionDataModel.BaseSetting.LoginInformation.Host;
            connInfo.HostTrackingCas = _sessionDataModel.BaseSetting.LoginInformation.HostTrackingCas;
            connInfo.Pwd = APIHandler.Password;
            connInfo.CloudRegion = APIHandler.Region;
            connInfo.SPID = APIHandler.SPID;
            // The value is 1 for SSO logins or when the server reported TwoFAVerified > 0. A null
            // VerifyData makes the comparison false, giving 0.
            connInfo.TwoFAVerified = (_srAPIHandler.IsLoginWithSSO || (ClientDataObj.VerifyData?.UserData?.TwoFAVerified > 0)) ? 1 : 0;
            connInfo.DeviceType = deviceType;
            connInfo.ServerKey = srsUuid;
            connInfo.ServerName = serverName;
            connInfo.ServerType = serverType;
            connInfo.SrsType = srsType;
            // The category defaults to REMOTE and is replaced by any explicit category. RdsUUID is
            // copied only when no category was given and the streamer is an RDS server, which in
            // practice happens only on the streamer-list path.
            connInfo.SessionCategory = (int)ServiceCategoryDefines.SERVICE_ID_REMOTE;
            if (category != ServiceCategoryDefines.SERVICE_ID_NONE)
            {
                connInfo.SessionCategory = (int)category;
            }
            else
            {
                if (srsType == (int)StreamerType.RDS_SV)
                {
                    connInfo.RdsUUID = rdsUuid;
                }
            }
            connInfo.SessionType = (int)sessionType;
            // Admin WebView sessions carry the script task of the existing session registered
            // under socketId. DoRunDiagnosticTool passes socket 0 with the Diagnostic type, so it
            // never meets this condition.
            if (sessionType == SessionTypeDefs.WebView
                && ClientDataObj.GetExistingSession(socketId, out var status)
                && status.ExtraInfo == (int)ExtraInfoDefs.AdminSession)
            {
                connInfo.ExtraCmd = (int)ExtraInfoDefs.AdminSession;
                connInfo.ScriptTaskId = status.ScriptTask.TaskId;
                connInfo.ScriptTaskName = status.ScriptTask.TaskName;
            }
            // QUIC, premium relay and reconnect are fixed values here and are not read from
            // settings.
            connInfo.Quic = false;
            connInfo.DisplayName = dispName;
            connInfo.DoReconnect = true;
            // Team features and policy are serialized JSON strings, or null when not yet fetched.
            connInfo.Features = _sessionDataModel.TeamFeaturesInfo?.ToJsonString();
            connInfo.PolicySrc = _sessionDataModel.PolicySrc?.ToJsonString();
            connInfo.PremiumRelay = false;
            return connInfo;
        }

        /// <summary>
        /// Forwards a log line from another process to the API broker. Data must be a JSON string
        /// value. The call is skipped when no handler exists.
        /// </summary>
        protected void HandleLog(JsonNode jNode)
        {
            if (jNode?["Data"] is null)
            {
                return;
            }
            var logInfo = jNode["Data"].GetValue<string>();
            _srAPIHandler?.SendLog(logInfo);
        }

        protected async Task HandleUpdateSessionStatus(JsonNode jNode, short source = -1)
        {
            if (jNode?["Data"] is null)
            {
                return;
            }
            // The raw Data node is wrapped in a SessionStatusInfo and handed to the typed
            // overload.
            var statusInfo = new SessionStatusInfo(jNode["Data"]);
            await HandleUpdateSessionStatus(statusInfo, source);
        }

        /// <summary>
        /// Records a session's status under the relay socket it came from and mirrors it into the
        /// UI. Only source IDs of 1 or more are accepted. The -1 default and 0 are logged as errors
        /// and ignored.
        /// </summary>
        protected async Task HandleUpdateSessionStatus(SessionStatusInfo info, short source = -1)
        {
            if (info == null)
            {
                return;
            }
            CLogger.LOG_DEBUG(ModuleName, "Got session status info:{0} from {1}", info.ToJsonString(), source);
            if (source >= 1)
            {
                // Keying by the source socket lets HandleClientSocketRemoved find and drop this
                // entry when that socket closes.
                ClientDataObj.CurrentSessions.AddOrUpdate(source, info);

                if (Tabs.FindFirst(out TabComputerList tabComp))
                {
                    // For admin WebView sessions, the pending script task whose URL matches is
                    // removed from the run-task model, and its EMM id, task id and name are copied
                    // onto this status.
                    if (info.SessionType == SessionTypeDefs.WebView
                        && info.ExtraInfo == (int)ExtraInfoDefs.AdminSession
                        && tabComp.RunTaskModel?.RemoveScriptTaskInSession(info.ScriptTask.Url, out ScriptTaskInSession script) == true)
                    {
                        info.ScriptTask.EmmId = script.EmmId;
                        info.ScriptTask.TaskId = script.TaskId;
                        info.ScriptTask.TaskName = script.TaskName;
                    }
                    if (tabComp?.OnUpdateSrsConnected != null)
                    {
                        // The computer list treats a server as connected only when its status is
                        // Opened or Online.
                        tabComp?.OnUpdateSrsConnected.Invoke(info.ServerKey, info.Status == SessionStatus.Opened || info.Status == SessionStatus.Online);
                    }
                }

                // The SOS server key is compared case-insensitively. Hiding the loading indicator
                // waits one second on the UI thread after a matching status arrives.
                if (Tabs.FindFirst(out TabSos tabSos) && tabSos.SOSID.Equals(info.ServerKey, StringComparison.InvariantCultureIgnoreCase))
                {
                    AsyncHelper.RunInUIThread(async () =>
                    {
                        await Task.Delay(1000);
                        tabSos.OnShowConnectingLoading?.Invoke(false);
                    });
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Error src:{0}", source);
            }
        }

        /// <summary>
        /// Data is the ID of the closed relay socket. If a session was stored for it, that entry is
        /// removed and its server is reported as disconnected in the computer list.
        /// </summary>
        protected async Task HandleClientSocketRemoved(JsonNode jNode)
        {
            if (jNode?["Data"] is null)
            {
                return;
            }
            var socketId = jNode["Data"].GetValue<int>();
            if (ClientDataObj.CurrentSessions.ContainsKey(socketId))
            {
                // If another thread removes the entry between ContainsKey and TryRemove, TryRemove
                // fails and no disconnect is reported.
                if (ClientDataObj.CurrentSessions.TryRemove(socketId, out var info))
                {
                    if (Tabs.FindFirst(out TabComputerList tabComp) && tabComp?.OnUpdateSrsConnected != null)
                    {
                        tabComp?.OnUpdateSrsConnected.Invoke(info.ServerKey, false);
                    }
                }
            }
        }

        /// <summary>
        /// cmd is split on "``", and args[1], when present, is the target account. There are three
        /// cases. If it is the current account, that account is just marked as checked. If it is a
        /// saved account, the login tab is pre-filled for it. Otherwise the tab is cleared for a
        /// new or ended login. When no session is established the login form is filled; otherwise
        /// the cases that need a new login trigger Logout. The method always returns 0.
        /// </summary>
        public async Task<int> HandleLoginWithAccount(string cmd)
        {
            var result = 0;
            string[] args = cmd.Split(new[] { "``" }, StringSplitOptions.None);
            var accountInput = string.Empty;
            if (args.Length > 1)
            {
                accountInput = args[1];
            }

            var needAutoLogin = false;
            CLogger.LOG_INFO(ModuleName, "try to switch to:{0}", accountInput);
            // This is the only case that leaves needAutoLogin false, so an established session is
            // not logged out.
            if (accountInput == _sessionDataModel.BaseSetting.LoginInformation.Account)
            {
                CLogger.LOG_INFO(ModuleName, "same account");
                if (Tabs.FindFirst(out TabLogin tabVM))
                {
                    RequestToSetCurrentAccountChecked(tabVM.UIKey);
                }
            }
            else if (ClientDataObj.MyAccounts.ContainsKey(accountInput))
            {
                // Saved account: its team IDs, auth mode and credentials are copied into the login
                // tab, and the logout reason becomes SwitchAccount.
                if (Tabs.FindFirst(out TabLogin tabVM))
                {
                    var loginInfo = ClientDataObj.MyAccounts[accountInput];
                    int stbTeamId = -1, sosTeamId = -1, staTeamId = -1;
                    // All three team IDs start at -1 and stay -1 unless GetAccountTeam assigns
                    // them.
                    _sessionDataModel.GetAccountTeam(ref stbTeamId, ref sosTeamId, ref staTeamId, true, accountInput);
                    tabVM.StbTeamId = stbTeamId;
                    tabVM.SosTeamId = sosTeamId;
                    tabVM.StaTeamId = staTeamId;

                    AsyncHelper.RunInUIThread(() =>
                    {
                        // OnSwitchUI receives mode 1 for SSO accounts and 0 for password accounts.
                        tabVM.OnSwitchUI?.Invoke((UILoginMode)(loginInfo.IsSSO ? 1 : 0));
                    });

                    //Apply selected ID
                    if (loginInfo.IsSSO)
                    {
                        tabVM.AuthMethod = (int)CloudAuthMethod.SSO;
                        tabVM.SsoAccount = accountInput;
                        tabVM.UserAccount = string.Empty;
                        tabVM.Password = string.Empty;
                    }
                    else
                    {
                        tabVM.AuthMethod = (int)UILoginMode.Normal;
                        tabVM.UserAccount = accountInput;
                        tabVM.Password = loginInfo.Password;
                        tabVM.SsoAccount = string.Empty;
                    }
                    tabVM.AutoFillLogin = true; //filling account manually will cause the next login be treated as manual login, so we set it to true
                    tabVM.StayLoggedIn = true;  //if user auto login, keep this stat on
                    ClientDataObj.ReasonForLogout = LogoutReason.SwitchAccount;
                }
                else
                {
                    // With no login tab there is nothing to pre-fill, so only the logout reason is
                    // set.
                    ClientDataObj.ReasonForLogout = LogoutReason.AddAccount;
                }

                needAutoLogin = true;
            }
            else
            {
                // Unknown account: the stored password is always cleared. A non-empty unknown
                // account then gets no further changes here.
                if (Tabs.FindFirst(out TabLogin tabVM))
                {
                    tabVM.Password = string.Empty;
                    tabVM.AutoFillLogin = true; //filling account manually will cause the next login be treated as manual login, so we set it to true
                }

                // No account argument at all ends the session for the current account. Its login
                // form fields are restored and it is removed from the saved accounts.
                if (args.Length <= 1)
                {
                    // tabVM is still in scope because an out variable declared in an if condition
                    // belongs to the enclosing block; it is null here when no login tab was found.
                    if (tabVM != null)
                    {
                        tabVM.UserAccount = _sessionDataModel.BaseSetting.LoginInformation.Account;
                        tabVM.SsoAccount = _sessionDataModel.BaseSetting.LoginInformation.Account;
                    }

                    ClientDataObj.MyAccounts.TryRemove(_sessionDataModel.BaseSetting.LoginInformation.Account, out var loginInfo);
                    AsyncHelper.RunInUIThread(() =>
                    {
                        if (loginInfo != null)
                        {
                            // If the current account was not saved, loginInfo is null and no UI
                            // mode switch happens.
                            tabVM?.OnSwitchUI?.Invoke((UILoginMode)(loginInfo.IsSSO ? 1 : 0));
                        }
                    });
                    ClientDataObj.ReasonForLogout = LogoutReason.EndSession;
                }
                else if (string.IsNullOrEmpty(accountInput))
                {
                    // An explicit empty account means adding a new account, so both account fields
                    // are blanked.
                    if (tabVM != null)
                    {
                        tabVM.UserAccount = string.Empty;
                        tabVM.SsoAccount = string.Empty;
                    }
                    ClientDataObj.ReasonForLogout = LogoutReason.AddAccount;
                }

                needAutoLogin = true;
            }

            if (Tabs.FindFirst(out TabLogin tl))
            {
                if (!IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully))
                {
                    // The form is filled with whichever account field matches the tab's
                    // AuthMethod.
                    string account = tl.AuthMethod == (int)CloudAuthMethod.SSO ? tl.SsoAccount : tl.UserAccount;
                    AsyncHelper.RunInUIThread(() =>
                    {
                        tl.OnFillInfo?.Invoke(account, tl.Password, (CloudAuthMethod)tl.AuthMethod);
                    });
                }
                else
                {
                    if (needAutoLogin)
                    {
                        // Inside an established session the switch happens by logging out, and the
                        // pre-filled tab drives the next login.
                        tl.CommandAction.Execute("Logout");
                    }
                    else
                    {
                        CLogger.LOG_ERR(ModuleName, "still in session and not logout...XXX");
                    }
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Login tab not found...XXX");
            }

            return result;
        }

        /// <summary>
        /// Opens args[1] of the "``"-split command through the shell. A missing argument leaves url
        /// empty, which makes Process.Start throw; that exception is caught and reported as Fail.
        /// </summary>
        protected async Task<int> HandleOpenUrl(string cmd)
        {
            var result = 0;

            var args = cmd.Split(new[] { "``" }, StringSplitOptions.None);
            var url = string.Empty;
            if (args.Length > 1)
            {
                url = args[1];
            }
            try
            {
                Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                // The HResult is logged as 8 hex digits next to the message.
                CLogger.LOG_ERR(ModuleName, "[{0}] {1:X8},{2}", "OpenUrl", ex.HResult, ex.Message);
                result = (int)APIResult.Fail;
            }
            return result;
        }

        /// <summary>
        /// Launches a session or shortcut on request, but only once a session has been established
        /// successfully; otherwise it returns -1. Params may set exec_cmd_type, category and
        /// sos_admin, and values that fail to parse as int keep their previous value.
        /// </summary>
        public async Task<int> HandleExecCommand(JsonNode jNode)
        {
            var result = 0;
            var int_execCmdType = (int)ExecCommandType.Direct;
            var execCmdType = ExecCommandType.Direct;
            var uuid = string.Empty;
            var sessionType = SessionTypeDefs.Remote;
            var extraCmd = 0;

            if (IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully))
            {
                if (jNode?["Params"] is JsonNode args)
                {
                    foreach (var kv in args.AsObject())
                    {
                        switch (kv.Key)
                        {
                            case "exec_cmd_type":
                                {
                                    int_execCmdType = kv.Value.AsValue().TryGetValue<int>(out int int_val) ? int_val : int_execCmdType;
                                    execCmdType = (ExecCommandType)int_execCmdType;
                                }
                                break;
                            case "category":
                                {
                                    extraCmd = kv.Value.AsValue().TryGetValue<int>(out int int_val) ? int_val : extraCmd;
                                }
                                break;
                            case "sos_admin":
                                {
                                    // sos_admin values 1 and 2 each set one admin-connect
                                    // preference bit. Any other integer saves 0, and a non-integer
                                    // saves nothing.
                                    if (kv.Value.AsValue().TryGetValue<int>(out int sosAsAdmin))
                                    {
                                        int p = 0;
                                        switch (sosAsAdmin)
                                        {
                                            case 1:
                                                {
                                                    p |= (int)Preferences.SOSConnectAdminState.AsOtherUserFromCurrentAccountIfPossible;
                                                }
                                                break;
                                            case 2:
                                                {
                                                    p |= (int)Preferences.SOSConnectAdminState.AsCurrentUserFromCurrentAccountIfPossible;
                                                }
                                                break;
                                        }
                                        _sessionDataModel.Preference.SaveSOSConnectAsAdminState(p);
                                    }
                                    // extraCmd becomes 8 whenever sos_admin is present, even if
                                    // its value did not parse, and it overrides any earlier
                                    // category.
                                    extraCmd = 8;
                                }
                                break;
                        }
                    }
                }

                CLogger.LOG_DEBUG(ModuleName, "ExecCommand, type:{0}", (int)execCmdType);
                if (jNode?["UniqueId"] != null)
                {
                    uuid = jNode["UniqueId"].GetValue<string>();
                }
                // A SessionType that is absent or not an int leaves the Remote default.
                if (jNode?["SessionType"] != null && jNode["SessionType"].AsValue().TryGetValue<int>(out int int_sessType))
                {
                    sessionType = (SessionTypeDefs)int_sessType;
                }

                var tabBase = TryGetHomePage();
                // Cmpt sessions are refused with ERR_CMPT_V1_OS_NOT_SUPPORTED and a modal message,
                // and nothing is launched.
                if (sessionType == SessionTypeDefs.Cmpt)
                {
                    result = (int)ErrorCodes.ERR_CMPT_V1_OS_NOT_SUPPORTED;
                    CLogger.LOG_ERR(ModuleName, " cmpt V1 is not supported");
                    ShowModalMessageBox(Resources.IDS_MSG_OS_UNSUPPORTED_TTL, "Remote Command V1 is not supported.", ModalMsgBoxType.Common);
                }
                else
                {
                    if (execCmdType == ExecCommandType.Shortcut)
                    {
                        result = await HandleShortcut(uuid, sessionType);
                    }
                    else
                    {
                        // For example, uuid "abc" with session type 0 and extraCmd 8 yields
                        // "LaunchSession``abc``0``8". The extra field is appended only when the
                        // session type is 0.
                        var requestCmd = $"LaunchSession``{uuid}``{(int)sessionType}";
                        if ((int)sessionType == 0 && extraCmd > 0)
                        {
                            requestCmd += $"``{extraCmd}";
                        }
                        // If no home page tab is found, the command is dropped and result stays 0.
                        tabBase?.CommandAction.Execute(requestCmd);
                    }
                }
            }
            else
            {
                result = -1;
            }
            return result;
        }
        #endregion ############## Stage of Handle Cmd ################

        #region ############## Connect to API Broker ################

        /// <summary>
        /// Connects once to the local API broker on the loopback address. A handler that already
        /// exists and is alive makes this a no-op, so neither the connection nor the heartbeat
        /// timer is set up again.
        /// </summary>
        private void ConnectToAPIBroker()
        {
            if (_srAPIHandler == null)
            {
                _srAPIHandler = new SRAPIHandler(this);
            }
            else
            {
                if (_srAPIHandler.IsAlive())
                {
                    return;
                }
            }
            var connInfo = new solmetix.Sessions.ConnectInfo()
            {
                Host = "127.0.0.1",
                Port = (ushort)CurrentApp.LocalAPIPort
            };
            _srAPIHandler.SetConnectionInfo(connInfo);
            _srAPIHandler.StartConnect(true);

            // The heartbeat fires every TIMESPAN_IDLE_CHECK but sends nothing until the handler
            // has passed authentication. A failed heartbeat is logged only.
            SetTimer((int)TaskTimerID.APIHandlerHB, TIMESPAN_IDLE_CHECK, () =>
            {
                if (!_srAPIHandler.HasPassedAuth())
                {
                    return;
                }

                if (!_srAPIHandler.DoHB())
                {
                    CLogger.LOG_ERR(ModuleName, "[SRAPIHandler] HB failed");
                }
            });
        }
        #endregion ############## Connect to API Broker ################

        #region ############## API request ################
        /// <summary>
        /// Configures two-step verification before verifying. TwoSVMode is 1 when a code is
        /// supplied and 0 otherwise, and the trust-device flag is stored unconditionally. Unlike
        /// the later requests, this needs no prior authentication.
        /// </summary>
        public bool DoVerify(string account, string pwd, string TwoSVCode = "", bool trustDevice = false,
            string region = "", string apiServerUrl = "", bool forceReset = false, 
            string refreshToken = "", bool updateRefreshToken = false)
        {
            if (_srAPIHandler == null) { return false; }

            _srAPIHandler.TwoSVTrust = trustDevice;
            if (!string.IsNullOrEmpty(TwoSVCode)) {
                _srAPIHandler.TwoSVMode = 1;
            } else {
                _srAPIHandler.TwoSVMode = 0;
            }
            return _srAPIHandler.DoVerify(account, pwd, TwoSVCode, region, apiServerUrl, forceReset, refreshToken, updateRefreshToken);
        }

        /// <summary>
        /// Starts SSO authentication, and like the other SSO calls needs only an existing handler.
        /// </summary>
        public bool DoSSOAuth(string account, string region="", bool forceReset=false)
        {
            if (_srAPIHandler == null) { return false; }

            return _srAPIHandler.DoSSOAuth(account, region, forceReset);
        }

        public bool DoSSOAuthResult(string account, string sessionId)
        {
            if (_srAPIHandler == null) { return false; }

            return _srAPIHandler.DoSSOAuthResult(account, sessionId);
        }

        public bool DoSSOAuthRevoke(string account, string sessionId)
        {
            if (_srAPIHandler == null) { return false; }

            return _srAPIHandler.DoSSOAuthRevoke(account, sessionId);
        }

        /// <summary>
        /// Shared gate for requests that need authentication: it requires an existing handler that
        /// has passed auth, and otherwise logs what was attempted.
        /// </summary>
        private bool APIHandlerBasicCheck(string descriptionForReminding)
        {
            if (_srAPIHandler == null) { return false; }
            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before {0}", descriptionForReminding);
                return false;
            }

            return true;
        }

        public bool DoGetComputerList()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before getting computer list");
                return false;
            }

            return _srAPIHandler.DoGetComputerList();
        }

        public bool DoInitSrc()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before initiallzing src");
                return false;
            }

            return _srAPIHandler.DoInitSrc();
        }

        public bool DoGetFeatures()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before getting features");
                return false;
            }

            return _srAPIHandler.DoGetFeatures();
        }

        public bool DoGetPolicySrc()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before getting policy_src");
                return false;
            }

            // Policy is requested for this app instance's UUID from BaseSetting.
            return _srAPIHandler.DoGetPolicySrc(_sessionDataModel.BaseSetting.AppInformation.UUID);
        }

        public bool DoGetServerInfo()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before getting server info");
                return false;
            }

            return _srAPIHandler.DoGetServerInfo();
        }

        /// <summary>
        /// Besides passing the auth gate, a stored refresh token is required. A null VerifyData
        /// makes the whole chain null, so the method logs and returns false.
        /// </summary>
        public bool DoUpdateAccessToken()
        {
            if (APIHandlerBasicCheck("updating access token"))
            {
                if (string.IsNullOrEmpty(ClientDataObj.VerifyData?.UserData.AuthenticationTokens.RefreshToken))
                {
                    CLogger.LOG_ERR(ModuleName, " cannot update access token because it's empty!!");
                    return false;
                }
                CLogger.LOG_INFO(ModuleName, "start updating acc token");
                return _srAPIHandler.DoUpdateAccessToken(ClientDataObj.VerifyData?.UserData.AuthenticationTokens.RefreshToken);
            }

            return false;
        }

        /// <summary>
        /// The same refresh-token precondition as DoUpdateAccessToken applies, although the token
        /// itself is not passed on.
        /// </summary>
        public bool DoCheck4Update()
        {
            if (APIHandlerBasicCheck("check for update"))
            {
                if (string.IsNullOrEmpty(ClientDataObj.VerifyData?.UserData.AuthenticationTokens.RefreshToken))
                {
                    CLogger.LOG_ERR(ModuleName, " cannot update access token because it's empty!!");
                    return false;
                }
                CLogger.LOG_INFO(ModuleName, "start checking for update");
                return _srAPIHandler.DoCheck4Update();
            }

            return false;
        }

        public bool DoStartV3LocalServer()
        {
            // Short-circuit evaluation means DoStartLocalServer runs only after the gate succeeds.
            return APIHandlerBasicCheck("start local server") && _srAPIHandler.DoStartLocalServer();
        }

        public bool DoRunDiagnosticTool(string srsUuid)
        {
            if (APIHandlerBasicCheck("run diagnostic tool"))
            {
                // Connect info is built for a Diagnostic session with the default category and
                // socket 0, and passed along with the uuid.
                var connInfo = ConstructConnectInfo(srsUuid, SessionTypeDefs.Diagnostic);
                return _srAPIHandler.DoRunDiagnosticTool(srsUuid, connInfo);
            }
            return false;

        }

        public bool DoGetNotificationInfo()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before getting notification info");
                return false;
            }
            // The notification manager's current MessageVersion is sent with the request.
            return _srAPIHandler.DoGetNotification(ClientDataObj.NtfManager.MessageVersion);
        }

        public bool DoRunServiceDesk()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before running service desk");
                return false;
            }
            return _srAPIHandler.DoRunServiceDesk();
        }

        public bool DoLogout()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before logging out");
                return false;
            }
            return _srAPIHandler.DoLogout();
        }

        public bool DoNotifyV3OfNewConfig()
        {
            if (_srAPIHandler == null) { return false; }

            if (!_srAPIHandler.HasPassedAuth())
            {
                CLogger.LOG_ERR(ModuleName, " need to verify before notifying config");
                return false;
            }
            return _srAPIHandler.DoNofityConfig();
        }
        #endregion ############## API request ################
        /// <summary>
        /// Skipped while logging out. Otherwise the UpdateAccessToken timer is killed before
        /// refreshing, so each scheduling triggers at most one refresh.
        /// </summary>
        private void OnTimerUpdateAccessToken()
        {
            if (IsInSessionFlagOn(InSessionStatusFlag.LoggingOut))
            {
                return;
            }
            KillTimer((int)TaskTimerID.UpdateAccessToken);
            DoUpdateAccessToken();
        }

        /// <summary>
        /// Kills both the verify and token timers, then re-verifies with the handler's stored SPID
        /// and password and the stored refresh token, asking for the refresh token to be updated.
        /// _srAPIHandler is dereferenced directly, so it must already exist.
        /// </summary>
        private void OnTimerDoVerify()
        {
            if (IsInSessionFlagOn(InSessionStatusFlag.LoggingOut))
            {
                return;
            }
            KillTimer((int)TaskTimerID.DoVerify);
            KillTimer((int)TaskTimerID.UpdateAccessToken);
            DoVerify(_srAPIHandler.SPID, _srAPIHandler.Password, "", false, "", "", false,
                ClientDataObj.VerifyData?.UserData.AuthenticationTokens.RefreshToken, true);
        }
    }
}
