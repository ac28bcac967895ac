/*
 * Handles the replies and pushes that arrive over the tool-session socket for the dashboard task:
 * responses to API broker commands (login/verify, SSO steps, features, policy, computer list,
 * token updates, notifications, password reset), server info, and heartbeat pushes. Each API reply
 * carries a broker envelope, whose Request value picks the switch case, and an optional payload
 * that the case parses into its own result type. The cases mostly share ClientDataObj,
 * _sessionDataModel and the open tabs, and they drive the session through timers (17 for
 * access-token updates, 18 for verify retries, 25 for notifications), Logout/ShowLogin and
 * follow-up requests. A failed token refresh during an established session goes through
 * RetryRefreshToken, which either reschedules a verify or logs the user out.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Text.Json;
using System.Collections.Generic;
using solmetix.Common;
using solmetix.Common.ToolSession;
using solmetix.Communication;
using solmetix.Cloud;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Utilities;
using solmetix.ViewModel;
using solmetix.SRRemoteOP;
using solmetix.Sessions.Kibana;
using System.Windows;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, solmetix.Log.ILogSource, IDataBindingNotification
        , IToolSessionListener
    {
        /// <summary>
        /// Retries verifying after a failed refresh token update; logs out once no more retries are allowed.
        /// </summary>
        private void RetryRefreshToken()
        {
            // While retries are still allowed, both timer 17 (the pending access-token update set
            // in the UpdateAccessToken case) and timer 18 are cancelled before 18 is armed again,
            // so a single retry verify stays scheduled and no token update fires in between.
            if (_sessionDataModel.CanKeepTryingRefreshToken()) {
                KillTimer(17);
                KillTimer(18);
                SetTimer(18, TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN, OnTimerDoVerify);
            }
            else {
                CLogger.LOG_ERR(ModuleName, $" 2.Update refresh token failed for {_sessionDataModel.TimesToRetryRefreshToken} times. Force logging out...");
                // The retry counter goes back to zero before logging out, so the next session
                // starts with a full set of retries.
                _sessionDataModel.TimesToRetryRefreshToken = 0;
                ClientDataObj.ReasonForLogout = LogoutReason.UpdateRefreshTokenFailed;
                if (Tabs.FindFirst(out TabLogin tabVM))
                {
                    // The stored password is blanked so the login tab doesn't sign straight back
                    // in with credentials the backend just refused.
                    tabVM.Password = string.Empty;
                }
                Logout(Properties.Resources.IDS_COMMON_ERR_BKSRV_UNAVAILABLE_STP, TabLogin.MessageType.Error);
            }
        }

        /// <summary>
        /// Closing the tool session is only logged here; no state is reset.
        /// </summary>
        public void OnSocketHandlerClosed()
        {
            CLogger.LOG_INFO(ModuleName, " tool session closed");
        }

        public void OnSocketHandlerSendErr(int nErrorCode)
        {
        }

        public void OnSocketHandlerRecvErr(int nErrorCode)
        {
            // Receive errors are only logged; nothing is retried from this callback.
            CLogger.LOG_INFO(ModuleName, " tool session recv err:({0})", nErrorCode);
        }

        public void OnSocketHandlerAuthSuccess(string strJsonAck)
        {
            CLogger.LOG_DEBUG(ModuleName, " tool session auth:{0}", strJsonAck);
        }

        /// <summary>
        /// btJson[0] holds the broker result, btJson[1] the api result data
        /// </summary>
        public void OnSocketHandlerRecvCmdAPI(List<byte[]> btJson)
        {
            // Only the first 2048 characters of a long envelope are logged, and the limit is
            // logged with them so truncation is visible in the log.
            int nMaxLogLen = 2048;
            if (null == btJson || btJson.Count == 0) {
                return;
            }

            string strJson = System.Text.Encoding.UTF8.GetString(btJson[0]);
            if (strJson.Length > nMaxLogLen) {
                CLogger.LOG_INFO(ModuleName, " tool session cmd:{0},max:{1}", strJson.Substring(0, nMaxLogLen), nMaxLogLen);
            } else {
                CLogger.LOG_INFO(ModuleName, " tool session cmd:{0}", strJson);
            }
            APIBrokerReturnParam retData = new APIBrokerReturnParam(strJson);
            // A missing Request value becomes -1, which matches no case and falls through to
            // default, so an unparsable envelope is ignored after logging.
            int apiEnumValue = retData.Request ?? -1;
            CLogger.LOG_INFO(ModuleName, " request:{0},rc:{1},{2}"
                , retData.Request ?? -1
                , retData.HttpCode ?? -1
                , retData.PlayerErrorCode ?? -1);

            // The payload buffer is optional; an empty array makes every later UTF-8 decode yield
            // an empty string instead of indexing past the list.
            byte[] btApiRetData = (btJson.Count > 1) ? btJson[1] : new byte[0];

            switch (apiEnumValue)
            {
                case (int)ApiEnumGetValue.Login:
                {
                    // Only HTTP 200 has its payload parsed; any other status goes to the generic
                    // unavailable-server handling further down.
                    if (retData.HttpCode == 200) {
                        string strLoginJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                        APIDataVerify verifyData = new APIDataVerify(strLoginJson);
                        CLogger.LOG_INFO(ModuleName, "login,rc:{0},{1},{2}", verifyData.Result, verifyData.Commands?.ToJsonString(), strLoginJson.Length);
                        // Result 20200 is the path that stores the new tokens and verify data and
                        // signals LoginTaskInfoGotten for anything waiting on it.
                        if (verifyData.Result == 20200) {
                            ResetTokenTimer(verifyData.Data.UserData.AuthenticationTokens);
                            ClientDataObj.VerifyData = verifyData.Data;
                            LoginTaskInfoGotten.Set();
                            // If a login tab exists and no logon is in progress, this reply is a
                            // background re-verify: only the access token is applied and the full
                            // session setup below is skipped. If no login tab is open, the full
                            // setup runs.
                            if (Tabs.FindFirst(out TabLogin tabLoginLogon) && !tabLoginLogon.LogonInProgress) {
                                ApplyAccessToken(verifyData.Data.UserData.AuthenticationTokens.AccessToken);
                                break;
                            }
                            bool bFirstEstablished = false;
                            // SessionHasBeenEstablishedSuccessfully is set just once;
                            // bFirstEstablished tells ProceedAfterLoggedOn whether this is the
                            // first login or a later one.
                            if (!IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully)) {
                                SetInSessionFlag(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully, true);
                                bFirstEstablished = true;
                            }
                            if (Tabs.FindFirst(out TabTwoStepVerification tabTwoStep)) {
                                tabTwoStep.OnCloseWindow?.Invoke();
                            }
                            ApplyLoginInfo(verifyData);
                            // Features and policy are cleared before DoGetFeatures so the
                            // GetFeatures reply fills a clean model rather than merging with the
                            // previous account's data.
                            _sessionDataModel.ClearFeaturesAndPolicy();
                            DoGetFeatures();
                            ProceedAfterLoggedOn(bFirstEstablished);
                            break;
                        }
                        CLogger.LOG_ERR(ModuleName, "login err,{0}", verifyData.Messages.Count > 0 ? verifyData.Messages[0] : "empty");
                        string strLoginMsg = string.Empty;
                        // All backend messages are joined with newlines; an empty list leaves the
                        // text empty.
                        foreach (string strMsgLine in verifyData.Messages) {
                            if (strLoginMsg.Length > 0) {
                                strLoginMsg += "\n";
                            }
                            strLoginMsg += strMsgLine;
                        }
                        // Result 41403 is shown as a warning, all other failures as errors.
                        TabLogin.MessageType loginMsgType = verifyData.Result == 41403 ? TabLogin.MessageType.Warning : TabLogin.MessageType.Error;
                        // Once a session has existed, a failed verify is a failed token refresh
                        // rather than a user login, so it ends in a forced logout or a retry
                        // instead of an error on the login screen.
                        if (IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully)) {
                            bool bLoggedOut = false;
                            int nResult = verifyData.Result ?? 0;
                            switch (nResult) {
                                // These four results log out with ForceLogout and keep the saved
                                // password.
                                case 40401:
                                case 41403:
                                case 41405:
                                case 41407:
                                    CLogger.LOG_INFO(ModuleName, "Update refresh token failed({0}). Force log out.", nResult);
                                    ClientDataObj.ReasonForLogout = LogoutReason.ForceLogout;
                                    Logout("", TabLogin.MessageType.Error);
                                    bLoggedOut = true;
                                    break;
                                // These three results log out with EndSession and also clear the
                                // password, so the next login needs it to be typed again.
                                case 40402:
                                case 41401:
                                case 41404:
                                    CLogger.LOG_INFO(ModuleName, "Update refresh token failed({0}). Force log out and clear pwd.", nResult);
                                    ClientDataObj.ReasonForLogout = LogoutReason.EndSession;
                                    if (Tabs.FindFirst(out TabLogin tabLoginEnd)) {
                                        tabLoginEnd.Password = string.Empty;
                                    }
                                    Logout("", TabLogin.MessageType.Error);
                                    bLoggedOut = true;
                                    break;
                            }
                            // Any other result, such as 0 when Result is missing, is treated as
                            // temporary and goes to RetryRefreshToken.
                            if (!bLoggedOut) {
                                RetryRefreshToken();
                            }
                            break;
                        }
                        // On a first login, 41405 shows the login screen with no message and then
                        // opens the two-step verification window, 41407 replaces the backend text
                        // with the SSO account message, and anything else shows the joined backend
                        // messages.
                        if (verifyData.Result == 41405) {
                            ShowLogin("", TabLogin.MessageType.Error);
                        } else if (verifyData.Result == 41407) {
                            strLoginMsg = Properties.Resources.IDS_MSG_VALID_SSO_ACCOUNT;
                            ShowLogin(strLoginMsg, loginMsgType);
                        } else {
                            ShowLogin(strLoginMsg, loginMsgType);
                        }
                        if (Tabs.FindFirst(out TabLogin tabLoginDefault)) {
                            // After any first-login failure the next attempt is forced to use
                            // default settings.
                            tabLoginDefault.ForceLoginWithDefaultSettingsNextTime = true;
                        }
                        if (verifyData.Result == 41405) {
                            ShowTwoStepVerificationWindow();
                        }
                        break;
                    }
                    string strLoginErr = Properties.Resources.IDS_COMMON_ERR_BKSRV_UNAVAILABLE_STP;
                    CLogger.LOG_ERR(ModuleName, strLoginErr);
                    // A non-200 reply during an established session is retried like any other
                    // failed refresh; before that, the login screen shows the unavailable-server
                    // message.
                    if (IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully)) {
                        RetryRefreshToken();
                        break;
                    }
                    ShowLogin(strLoginErr, TabLogin.MessageType.Error);
                    if (Tabs.FindFirst(out TabLogin tabLoginUnavailable)) {
                        tabLoginUnavailable.ForceLoginWithDefaultSettingsNextTime = true;
                    }
                    break;
                }
                case (int)ApiEnumGetValue.SSO_XAuth:
                {
                    string strXAuthJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "sso auth:{0}", strXAuthJson);
                    ApiDataXAuth xAuthData = new ApiDataXAuth(strXAuthJson);
                    // The XAuth payload is parsed before the HTTP check but is only used when the
                    // status is 200.
                    if (retData.HttpCode == 200) {
                        CLogger.LOG_INFO(ModuleName, "login,rc:{0},{1}", xAuthData.Result, xAuthData.Commands?.ToJsonString());
                        if (xAuthData.Result == 20200) {
                            ClientDataObj.XAuthData = xAuthData.Data;
                            // Result 20200 stores the XAuth data and continues the SSO flow with
                            // ProceedSSOLogin(false).
                            ProceedSSOLogin(false);
                            break;
                        }
                        string strXAuthMsg = string.Empty;
                        // Result 41416 shows the invalid-SSO-account resource string instead of
                        // the backend messages; 41403 is again shown as a warning.
                        if (xAuthData.Result == 41416) {
                            strXAuthMsg = Properties.Resources.IDS_MSG_INVALID_SSO_ACCOUNT;
                        } else {
                            foreach (string strMsgLine in xAuthData.Messages) {
                                if (strXAuthMsg.Length > 0) {
                                    strXAuthMsg += "\n";
                                }
                                strXAuthMsg += strMsgLine;
                            }
                        }
                        CLogger.LOG_ERR(ModuleName, "sso auth err,{0}", strXAuthMsg);
                        TabLogin.MessageType xAuthMsgType = xAuthData.Result == 41403 ? TabLogin.MessageType.Warning : TabLogin.MessageType.Error;
                        ShowLogin(strXAuthMsg, xAuthMsgType);
                        break;
                    }
                    string strXAuthErr = string.Format("sso auth:{0}", Properties.Resources.IDS_COMMON_ERR_BKSRV_UNAVAILABLE_STP);
                    CLogger.LOG_ERR(ModuleName, strXAuthErr);
                    ShowLogin(strXAuthErr, TabLogin.MessageType.Error);
                    break;
                }
                case (int)ApiEnumGetValue.SSO_XAuth_Result:
                {
                    string strXAuthResultJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "sso result:{0}", strXAuthResultJson);
                    if (retData.HttpCode == 200) {
                        ApiDataXAuthResult xAuthResult = new ApiDataXAuthResult(strXAuthResultJson);
                        // On 20200 the SSO flag is cleared and the login window is brought to the
                        // front before the rest of the login finishes on a thread pool task, so
                        // this socket callback returns without waiting. Without a login tab
                        // nothing happens.
                        if (xAuthResult.Result == 20200) {
                            if (Tabs.FindFirst(out TabLogin tabLoginSso)) {
                                tabLoginSso.SSOInProgress = false;
                                RequestSetWindowState(tabLoginSso.UIKey, WinState.BringToFront);
                                Task.Run(() => CompleteSSOLoginAsync(xAuthResult, tabLoginSso));
                            }
                            break;
                        }
                        // A non-20200 result means the SSO result isn't ready yet. If a login tab
                        // exists with SSOInProgress already false, the user has cancelled and
                        // polling stops. If no login tab exists, bCancelling stays false and
                        // HandleSSOResultNotReadyAsync still runs.
                        bool bCancelling = false;
                        if (Tabs.FindFirst(out TabLogin tabLoginCancel)) {
                            bCancelling = !tabLoginCancel.SSOInProgress;
                        }
                        CLogger.LOG_INFO(ModuleName, "sso cancelling:{0}", bCancelling);
                        if (!bCancelling) {
                            Task.Run(() => HandleSSOResultNotReadyAsync());
                        }
                        break;
                    }
                    // A non-200 status ends the SSO attempt: the flag is cleared so the UI leaves
                    // the waiting state, and the error is shown.
                    if (Tabs.FindFirst(out TabLogin tabLoginSsoFailed)) {
                        tabLoginSsoFailed.SSOInProgress = false;
                    }
                    string strXAuthResultErr = string.Format("sso result:{0}", Properties.Resources.IDS_COMMON_ERR_BKSRV_UNAVAILABLE_STP);
                    CLogger.LOG_ERR(ModuleName, strXAuthResultErr);
                    ShowLogin(strXAuthResultErr, TabLogin.MessageType.Error);
                    break;
                }
                case (int)ApiEnumGetValue.SSO_Revoke:
                {
                    string strRevokeJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "sso revoke:{0}", strRevokeJson);
                    if (retData.HttpCode == 200) {
                        // A successful revoke returns to an empty login screen; a failure shows
                        // the login screen with the unavailable-server message.
                        ShowLogin("", TabLogin.MessageType.Error);
                        break;
                    }
                    string strRevokeErr = string.Format("sso revoke:{0}", Properties.Resources.IDS_COMMON_ERR_BKSRV_UNAVAILABLE_STP);
                    CLogger.LOG_ERR(ModuleName, strRevokeErr);
                    ShowLogin(strRevokeErr, TabLogin.MessageType.Error);
                    break;
                }
                case (int)ApiEnumGetValue.GetFeatures:
                {
                    string strFeaturesJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "features:{0}", strFeaturesJson);
                    APIFeature features = new APIFeature(strFeaturesJson);
                    CLogger.LOG_INFO(ModuleName, "api(4),rc:{0},{1}", features.Result, features.Commands?.ToJsonString());
                    // On 20200 the features are saved for the next auto login and then pushed to
                    // every open common-session tab. Any other result is only logged.
                    if (features.Result == 20200) {
                        _sessionDataModel.UpdateFeaturesInfo(features.Data);
                        _sessionDataModel.SaveAccountInfo4NextAutoLogin();
                        Tabs.IterateTabAndDo<TabCommonSession>(ApplyFeaturesToTab);
                        break;
                    }
                    CLogger.LOG_ERR(ModuleName, "api(4) msg:{0}", features.Messages.Count > 0 ? features.Messages[0] : "empty");
                    break;
                }
                case (int)ApiEnumGetValue.InitSrc:
                {
                    string strInitSrcJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "InitSrc:{0}", strInitSrcJson);
                    // The InitSrc reply is parsed with the features type only to log its result
                    // and commands; nothing is stored.
                    APIFeature initSrc = new APIFeature(strInitSrcJson);
                    CLogger.LOG_INFO(ModuleName, "api(5),rc:{0},{1}", initSrc.Result, initSrc.Commands?.ToJsonString());
                    break;
                }
                case (int)ApiEnumGetValue.GetPolicaySrc:
                {
                    string strPolicyJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "policy_src:{0}", strPolicyJson);
                    APIPolicySrc policySrc = new APIPolicySrc(strPolicyJson);
                    CLogger.LOG_INFO(ModuleName, "api(6),rc:{0},{1}", policySrc.Result, policySrc.Commands?.ToJsonString());
                    if (policySrc.Result == 20200) {
                        // The policy is stored first because the websocket checks below read their
                        // settings back from _sessionDataModel.PolicySrc.
                        _sessionDataModel.UpdatePolicySrcInfo(policySrc.Data.Policy);
                        if (policySrc.Commands?.UpdateNotification != null) {
                            // If the backend sends an UpdateNotification interval, timer 25 is
                            // armed with it times 1000; for example 30 gives 30000.
                            SetTimer(25, (int)((policySrc.Commands.UpdateNotification * 1000u) ?? 1000u), OnTimerGetNotification);
                        }
                        // A non-empty gateway connects the websocket with the policy's ping-pong
                        // and channel settings plus the current access token, and marks it open.
                        if (!string.IsNullOrEmpty(_sessionDataModel.PolicySrc.WebSocket.ApiGateway)) {
                            _srAPIHandler.DoConnectWebSocket(_sessionDataModel.PolicySrc.WebSocket.ApiGateway, _sessionDataModel.PolicySrc.WebSocket.PingPong, _sessionDataModel.PolicySrc.WebSocket.SubscribableChannels, _sessionDataModel.BaseSetting.LoginInformation.AccessToken);
                            _sessionDataModel.PolicySrc.WebSocket.IsOpen = true;
                        }
                        // If the gateway is empty but the socket was marked open, the same call is
                        // made with the empty gateway and IsOpen is cleared. After the previous
                        // block this can only hold when the gateway is empty.
                        if (string.IsNullOrEmpty(_sessionDataModel.PolicySrc.WebSocket.ApiGateway) && _sessionDataModel.PolicySrc.WebSocket.IsOpen) {
                            _srAPIHandler.DoConnectWebSocket(_sessionDataModel.PolicySrc.WebSocket.ApiGateway, _sessionDataModel.PolicySrc.WebSocket.PingPong, _sessionDataModel.PolicySrc.WebSocket.SubscribableChannels, _sessionDataModel.BaseSetting.LoginInformation.AccessToken);
                            _sessionDataModel.PolicySrc.WebSocket.IsOpen = false;
                        }
                        break;
                    }
                    CLogger.LOG_ERR(ModuleName, "api(6) msg:{0}", policySrc.Messages.Count > 0 ? policySrc.Messages[0] : "empty");
                    // A failed policy result is passed to HandleBackendError, with 0 used when
                    // Result is missing.
                    HandleBackendError(policySrc.Result ?? 0, policySrc);
                    break;
                }
                case (int)ApiEnumGetValue.GetComputerList:
                {
                    CLogger.LOG_DEBUG(ModuleName, "computer list data structure ++,{0} bytes", btApiRetData != null ? btApiRetData.Length : -1);
                    // The computer list is parsed straight from the raw bytes, without decoding
                    // them to a string first.
                    APIDataComputerList computerList = new APIDataComputerList(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "computer list data structure --,{0}", computerList.IsDataValid);
                    CLogger.LOG_DEBUG(ModuleName, "api(7),rc:{0},{1}", computerList.Result, computerList.Commands);
                    if (computerList.Result == 20200) {
                        CLogger.LOG_DEBUG(ModuleName, "tag dictionary({0})++", computerList.Data.Tags.Count);
                        // Tags and schedules are rebuilt from scratch on each successful reply;
                        // entries without an Id are skipped.
                        ClientDataObj.TagList.Clear();
                        foreach (APIDataComputerList.ComputerListData.Tag tag in computerList.Data.Tags) {
                            if (tag.Id.HasValue) {
                                ClientDataObj.TagList.AddOrUpdate(tag.Id.Value, tag);
                            }
                        }
                        CLogger.LOG_DEBUG(ModuleName, "tag dictionary--");
                        CLogger.LOG_DEBUG(ModuleName, "schedule({0}) ++", computerList.Data.Schedules.Count);
                        ClientDataObj.ScheduleList.Clear();
                        foreach (APIDataComputerList.ComputerListData.Schedule schedule in computerList.Data.Schedules) {
                            if (schedule.Id.HasValue) {
                                // Schedules are keyed by MakeScheduleGroupId of the schedule Id
                                // and its TimeSlotId (0 when missing), so one schedule with
                                // several time slots keeps one entry per slot.
                                ulong scheduleGroupId = ClientDataObj.MakeScheduleGroupId(schedule.Id.Value, schedule.TimeSlotId ?? 0);
                                ClientDataObj.ScheduleList.AddOrUpdate(scheduleGroupId, schedule);
                            }
                        }
                        CLogger.LOG_DEBUG(ModuleName, "schedule --");
                        // The previous computer list data is disposed before the new data replaces
                        // it.
                        if (ClientDataObj.ComputerListData != null) {
                            ClientDataObj.ComputerListData.Dispose();
                            ClientDataObj.ComputerListData = null;
                        }
                        ClientDataObj.ComputerListData = computerList.Data;
                        ClientDataObj.Oobe = computerList.Data.Oobe;
                        // On the computer-list home page, the full or the empty home view is
                        // chosen by ServerCount and shown through AsyncHelper.RunAsync; on other
                        // home pages the existing list tabs are only refreshed.
                        if (HomePage == HomePageType.SosPlusComputerList) {
                            if (ClientDataObj.ComputerListData.ServerCount > 0) {
                                AsyncHelper.RunAsync(() => ShowComputerListHome());
                            } else {
                                AsyncHelper.RunAsync(() => ShowEmptyComputerListHome());
                            }
                        } else {
                            UpdateServerListUI();
                        }
                    } else {
                        CLogger.LOG_ERR(ModuleName, "api(7) msg:{0}", computerList.Messages.Count > 0 ? computerList.Messages[0] : "empty");
                        // HttpCode 12002 or 407 additionally opens the no-network message box
                        // before the list tabs are told the load failed.
                        if (retData.HttpCode == 12002 || retData.HttpCode == 407) {
                            ShowModalMessageBox(StringSources.IDS_REACH_SERVICE_FAIL_TITLE, StringSources.IDS_COMMON_ERR_NO_NETWORK, ModalMsgBoxType.Common, null, null);
                        }
                        Tabs.IterateTabAndDo<TabComputerList>(OnComputerListFailed);
                    }
                    // The group import runs on success and on failure. After a failure TagList
                    // still holds the previous tags, which are imported again, sorted by
                    // GetTagSortKey.
                    if (Tabs.FindFirst(out TabComputerList tabComputerList)) {
                        tabComputerList.AssignGroupModel.ImportGroups(ClientDataObj.TagList.Dictionary.Values.OrderBy(tag => GetTagSortKey(tag)).ToArray());
                    }
                    // The loading view is hidden on both paths so a failed load doesn't leave it
                    // showing.
                    HideLoadingView();
                    break;
                }
                case (int)ApiEnumGetValue.CheckForUpdate:
                {
                    string strCheckUpdateJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    HandleCheck4Update(strCheckUpdateJson);
                    break;
                }
                case (int)ApiEnumGetValue.UpdateAccessToken:
                {
                    APIDataUpdateAccessToken accessTokenData = new APIDataUpdateAccessToken(System.Text.Encoding.UTF8.GetString(btApiRetData));
                    if (accessTokenData.Result == 20200) {
                        // A missing TTL in the reply falls back to 600.
                        UpdateAccessToken(accessTokenData.Data.AccessToken, accessTokenData.Data.AccessTokenTtl ?? 600);
                        // The next update interval uses the TTL held in ClientDataObj.VerifyData
                        // (600 if missing) multiplied by PROPORTION_TIME_TO_UPDATE_TOKENS; the log
                        // divides it by 1000 to report seconds, so for a TTL of 600 it prints 600
                        // × PROPORTION_TIME_TO_UPDATE_TOKENS / 1000.
                        int nUpdateInterval = ClientDataObj.VerifyData.UserData.AuthenticationTokens.AccessTokenTtl ?? 600;
                        nUpdateInterval *= PROPORTION_TIME_TO_UPDATE_TOKENS;
                        SetTimer(17, nUpdateInterval, OnTimerUpdateAccessToken);
                        CLogger.LOG_INFO(ModuleName, "Next time to update acc token in {0} seconds", nUpdateInterval / 1000);
                        break;
                    }
                    string strTokenErr = string.Format(" failed to update access token. rc:{0}", accessTokenData.Result);
                    // Each backend message is appended after a comma so the whole failure fits on
                    // one log line.
                    foreach (string strMsgLine in accessTokenData.Messages) {
                        strTokenErr += string.Format(",{0}", strMsgLine);
                    }
                    CLogger.LOG_ERR(ModuleName, strTokenErr);
                    // Computer-list tabs are told about the failure asynchronously; result 41406
                    // also starts a full verify at once instead of waiting for a timer.
                    Tabs.IterateTabAndDoAsync<TabComputerList>(OnAccessTokenUpdateFailedAsync);
                    if (accessTokenData.Result == 41406) {
                        OnTimerDoVerify();
                    }
                    break;
                }
                case (int)ApiEnumGetValue.GetNotification:
                {
                    string strNotificationJson = System.Text.Encoding.UTF8.GetString(btApiRetData);
                    CLogger.LOG_DEBUG(ModuleName, "notification:{0}", strNotificationJson);
                    CLogger.LOG_INFO(ModuleName, "api(11),rc:{0},{1}", retData.HttpCode, retData.PlayerErrorCode);
                    // Notifications are applied and the inbox refilled only when PlayerErrorCode
                    // is 0; a missing code counts as an error.
                    if (retData.PlayerErrorCode == 0) {
                        ClientDataObj.NtfManager.UpdateBENotifications(strNotificationJson);
                        FillInboxData();
                        break;
                    }
                    CLogger.LOG_ERR(ModuleName, "api(11) error...");
                    break;
                }
                case (int)ApiEnumGetValue.ResetPwd:
                    // The reset-password feedback needs the login tab; null tells the tab the
                    // reset went through, otherwise it gets the backend message text or "unknown
                    // msg".
                    if (Tabs.FindFirst(out TabLogin tabLogin))
                    {
                        string result;
                        if (retData.PlayerErrorCode == 0)
                        {
                            result = null;
                        }
                        else
                        {
                            var apiResultBase = new ApiResultBase(System.Text.Encoding.UTF8.GetString(btApiRetData));
                            result = apiResultBase.Messages ?? "unknown msg";
                        }
                        tabLogin.OnResetPwdFeedback?.Invoke(result);
                    }
                    break;
                default:
                    break;
            }
        }

        public void OnSocketHandlerRecvServerInfo(string strJson, ERROR_RESULT result)
        {
            // On success the region and server URLs are copied from the static APIHandler values
            // into the login information; on failure only the result code and the raw JSON are
            // logged.
            if (result == ERROR_RESULT.ERROR_SUCCESS) {
                _sessionDataModel.BaseSetting.LoginInformation.Region = APIHandler.Region;
                _sessionDataModel.BaseSetting.LoginInformation.Host = APIHandler.APIServerUrl;
                _sessionDataModel.BaseSetting.LoginInformation.HostTrackingCas = APIHandler.TrackingServerUrl;
            } else {
                CLogger.LOG_ERR(ModuleName, " srv info rc:{0}", (int)result);
                CLogger.LOG_DEBUG(ModuleName, " ...{0}", strJson);
            }
        }

        public void OnSocketHandlerHeartbeatPushData(ToolSessionMsgSubType subType, string[] strAck)
        {
            // Every push subtype reads strAck[0], so an empty or null array is rejected before the
            // switch.
            if (null == strAck || strAck.Length < 1) {
                CLogger.LOG_ERR(ModuleName, "hb push sub type:{0}, invalid data", (short)subType);
                return;
            }

            switch (subType)
            {
                case ToolSessionMsgSubType.HeartbeatSendKibana:
                    // The Kibana report is sent as the local header, a comma, and the body from
                    // the push.
                    HBSendKibana data = new HBSendKibana(strAck[0]);
                    string header = KibanaHelper.GetHeader();
                    CloudControl.SendReport(header + "," + data.Body);
                    break;
                case ToolSessionMsgSubType.HeartbeatSendNotification:
                    ApiResultUpgradeTrial apiResult = new ApiResultUpgradeTrial(strAck[0]);
                    // A forced logoff ends handling at once, so a policy or notification update in
                    // the same push is skipped.
                    if (apiResult.Commands.ForceLogoff ?? false) {
                        CLogger.LOG_INFO(ModuleName, $"[Net_WS][Cmmd] Force logoff.");
                        DoLogout();
                        break;
                    }
                    // Policy and notification updates are independent and can both run for one
                    // push.
                    if (apiResult.Commands.UpdatePolicy ?? false) {
                        CLogger.LOG_INFO(ModuleName, $"[Net_WS][Cmmd] Update policy.");
                        DoGetPolicySrc();
                    }

                    // A missing UpdateNotification compares as false here, so the notification
                    // fetch runs only for a value greater than zero.
                    if (apiResult.Commands.UpdateNotification > 0) {
                        CLogger.LOG_INFO(ModuleName, "[Net_WS][Cmmd] Update notification after ({0})s.", apiResult.Commands.UpdateNotification);
                        DoGetNotificationInfo();
                    }
                    break;
                default:
                    // Unknown subtypes log the lengths of the first one or two entries; -1 stands
                    // for a missing second entry.
                    CLogger.LOG_ERR(ModuleName, "hb push sub type:{0},len:{1},{2}", (short)subType, strAck[0].Length, strAck.Length > 1 ? strAck[1].Length : -1);
                    break;
            }
        }

        private void UpdateServerListUI()
        {
            // Each open computer-list tab re-reads its collection view so it shows the
            // ComputerListData just stored.
            Tabs.IterateTabAndDo<TabComputerList>(
                      tabVM => tabVM?.RefreshCollectionView());
        }
    }
}
