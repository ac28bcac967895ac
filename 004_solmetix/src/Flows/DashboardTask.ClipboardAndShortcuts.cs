/*
 * Handles a set of dashboard commands and background chores: access-token refresh, inbox and group
 * commands, desktop shortcuts, idle logout, SSO polling, auto-connect from launch parameters, and
 * SOS invite template actions. The command handlers take strings whose fields are separated by
 * "``". Field 0 is not read here, and the fields after it are read by position. A missing or
 * unparsable field falls back to a default rather than failing. Clipboard contents and the access
 * token reach sessions the same way: a JsonObject with a numeric "Response" code and a "Data"
 * payload, serialized and passed to Broadcast. Idle time accumulates in _idleTime under
 * _lockIdleTick, and IdleCheck compares it with the user's IdleLogout limit.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using solmetix.Cloud;
using static solmetix.Cloud.ApiTags;
using static solmetix.Common.ToolSession.APIDataComputerList;
using static solmetix.Common.ToolSession.APIDataVerify;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Notifications;
using solmetix.Properties;
using solmetix.Sessions.Kibana;
using solmetix.URIOperation;
using solmetix.Utilities;
using solmetix.ViewModel;
using ClientBaseSetting = solmetix.ViewModel.ClientBaseSetting;
using Consts = solmetix.definitions.Consts;

namespace solmetix.Flows;
public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, solmetix.Common.IToolSessionListener
{
    /// <summary>
    /// Writes the new token and TTL into the verify data and mirrors the token into the login
    /// information. It calls ReconfigCloudControl only after both stores hold the new value, then
    /// pushes the token to the open sessions through SendAccessTokenToSessions.
    /// </summary>
    private void UpdateAccessToken(string token, int ttl)
    {
        CLogger.LOG_DEBUG(ModuleName, "acc token updated:{0}...,ttl:{1}", token?.Substring(0, 8), ttl);
        ClientDataObj.VerifyData.UserData.AuthenticationTokens.AccessToken = token;
        ClientDataObj.VerifyData.UserData.AuthenticationTokens.AccessTokenTtl = ttl;

        _sessionDataModel.BaseSetting.LoginInformation.AccessToken =
            ClientDataObj.VerifyData.UserData.AuthenticationTokens.AccessToken;

        ReconfigCloudControl();
        SendAccessTokenToSessions(token);
    }
    
    /// <summary>
    /// Command shape is "name``unread``cascade", where "1" means true. Without the extra fields it
    /// marks the inbox read with cascade on. For example, "x``1``0" gives unread = true and cascade
    /// = false, and it also schedules the inbox sound. Always returns 0.
    /// </summary>
    private int HandleInboxUnread(string cmd)
    {
        int nResult = 0;
        string[] units = cmd.Split(new[] { "``" }, StringSplitOptions.None);
        bool bSetUnread = false;
        bool bCascade = true;
        if (units.Length > 1)
        {
            bSetUnread = units[1] == "1";
        }
        if (units.Length > 2)
        {
            bCascade = units[2] == "1";
        }
        // If no home page is found, a null UI key is passed on to RequestToSetInboxStatus.
        var homeVm = TryGetHomePage();
        RequestToSetInboxStatus(homeVm?.UIKey, bSetUnread, bCascade);
        if (bSetUnread)
        {
            SetTimerPlayInboxSound(TIMESPAN_DELAY_PLAY_SOUND);
        }
        return nResult;
    }
    
    /// <summary>
    /// Command shape is "name``visible". Visibility defaults to true, so only an explicit field
    /// other than "1" hides the inbox. Always returns 0.
    /// </summary>
    private int HandleInboxVisible(string cmd)
    {
        int nResult = 0;
        string[] units = cmd.Split(new[] { "``" }, StringSplitOptions.None);
        bool bVisible = true;
        if (units.Length > 1)
        {
            bVisible = units[1] == "1";
        }
        var homeVm = TryGetHomePage();
        RequestToSetInboxVisible(homeVm?.UIKey, bVisible);

        return nResult;
    }

    /// <summary>
    /// Command shape is "name``op``oldName". The op field is parsed by Enum.TryParse, so either a
    /// TagOp member name or its numeric value is accepted. An absent or unparsable op falls back to
    /// Rename. The chosen operation only opens a modal dialog; the actual change happens in the OK
    /// callback.
    /// </summary>
    private async Task<int> HandleGroupOperation(string cmd, TabInfo ti)
    {
        int nResult = 0;
        string[] units = cmd.Split(new[] { "``" }, StringSplitOptions.None);
        TagOp op = TagOp.Rename;
        string oldGroupName = string.Empty;
        if (units.Length > 1)
        {
            if (Enum.TryParse<TagOp>(units[1], out var enumOp))
            {
                op = enumOp;
            }
        }
        if (units.Length > 2)
        {
            oldGroupName = units[2];
        }
        // Stored before any dialog opens. For Create it is empty unless a third field was sent.
        _groupOpOldName = oldGroupName;
        switch (op)
        {
            case TagOp.Rename:
                // Rename prefills the input box with the current name. Create opens the same kind
                // of input box without a prefill, and Delete inserts the name into its
                // confirmation text.
                ShowModalInputMessageBox(Resources.IDS_GROUP_EDIT_MODIFY_TTL, Resources.IDS_GROUP_EDIT_DESC, oldGroupName,
                    ModalMsgBoxType.TextInputWithHint, new KeyValuePair<string, Action<object>>[]
                    {
                            new("OK", OnCallback_ModifyGroupName),
                            new("Cancel", OnCallback_GenerallyModalMessageCancel)
                    }, tabBase: ti?.ViewModel);
                break;
            case TagOp.Delete:
                ShowModalMessageBox(Resources.IDS_GROUP_EDIT_DELETE_TTL, string.Format(Resources.IDS_GROUP_EDIT_DELETE_DESC, oldGroupName),
                    ModalMsgBoxType.OKCancelWithAlert, new KeyValuePair<string, Action<object>>[]
                    {
                                new("OK", OnCallback_DeleteGroupOp),
                                new("Cancel", OnCallback_GenerallyModalMessageCancel)
                    }, tabBase: ti?.ViewModel);
                break;
            case TagOp.Create:
                ShowModalMessageBox(Resources.IDS_GROUP_EDIT_CREATE_TTL, Resources.IDS_GROUP_EDIT_DESC, 
                    ModalMsgBoxType.TextInputWithHint,
                    new KeyValuePair<string, Action<object>>[]
                    {
                            new("OK", OnCallback_CreateGroupOp),
                            new("Cancel", OnCallback_GenerallyModalMessageCancel)
                    }, tabBase: ti?.ViewModel);
                break;
            default:
                CLogger.LOG_ERR(ModuleName, " error, group op:{0}", op);
                break;
        }

        return nResult;
    }

    /// <summary>
    /// Command shape is "name``uuid``sessionType", with the session type defaulting to Remote. An
    /// empty uuid returns 0 without attempting anything. -1 is returned only when CreateShortcut
    /// reports false.
    /// </summary>
    private async Task<int> HandleAddShortcut(string cmd, TabInfo ti)
    {
        int nResult = 0;
        string[] units = cmd.Split(new[] { "``" }, StringSplitOptions.None);

        SessionTypeDefs sessionType = SessionTypeDefs.Remote;
        string uuid = string.Empty;
        if (units.Length > 1)
        {
            uuid = units[1];
        }
        if (units.Length > 2)
        {
            if (Enum.TryParse<SessionTypeDefs>(units[2], out var type))
            {
                sessionType = type;
            }
        }

        if (!string.IsNullOrEmpty(uuid))
        {
            if (!CreateShortcut(uuid, sessionType, 0))
            {
                nResult = -1;
            }
        }

        return nResult;
    }

    /// <summary>
    /// Runs on a thread-pool task, so the change to _idleTime lands some time after this method
    /// returns. A reset sets the counter to 0 and ignores increaseTime; otherwise increaseTime is
    /// added. The lock keeps concurrent resets and increments from interleaving.
    /// </summary>
    private void SetIdleTick(int increaseTime, bool reset = false)
    {
        Task.Run(() =>
        {
            lock (_lockIdleTick)
            {
                if (reset)
                {
                    _idleTime = 0;
                    return;
                }
                _idleTime += increaseTime;
                return;
            }
        });
    }

    /// <summary>
    /// Adds one check interval to the idle counter on each call. The logout test runs only when the
    /// user has a positive IdleLogout.
    /// </summary>
    private void IdleCheck()
    {
        SetIdleTick(TIMESPAN_IDLE_CHECK);

        if (ClientDataObj.VerifyData?.UserData.IdleLogout > 0)
        {
            // _idleTime is divided by 1000, which treats it as milliseconds and compares it with
            // IdleLogout in seconds. For example, with IdleLogout = 300, a counter of 301000 gives
            // 301 > 300 and the user is logged out. A counter of exactly 300000 gives 300, which
            // does not exceed the limit.
            int logoutSecTtl = _idleTime / 1000;
            if (logoutSecTtl > ClientDataObj.VerifyData?.UserData.IdleLogout)
            {
                CLogger.LOG_INFO(ModuleName, "idle timeout({0}), log user off...", ClientDataObj.VerifyData.UserData.IdleLogout);
                KillTimer(21);
                // The reason is set before Logout is called, so the forced cause is already
                // recorded while the logout runs.
                ClientDataObj.ReasonForLogout = LogoutReason.ForceLogout;
                Logout(Resources.IDS_IDLE_LOGOUT_TEXT, TabLogin.MessageType.Error);
            }
        }
    }

    /// <summary>
    /// Sends two independent reports. The transition feature flag is always sent, and a
    /// satisfaction questionnaire holding the comment follows only when the comment is non-empty.
    /// Each report is packed and awaited on its own. With no cloud control, nothing is sent and an
    /// error is logged.
    /// </summary>
    private async Task SendTransitionKibanaReport(string comment)
    {
        if (CloudControl != null)
        {
            var report = KibanaHelper.AttachFeatureReport();
            report.UpdateFeatureFlag(KIBANA_FEATURE_ID.V34_TRANSITION, (int)FeatureDataFlag.ClicksOffPrimaryScreen, false);

            string reportMsg = KibanaHelper.PackReport(new List<IKibanaReport>() { report });
            await CloudControl.SendReport(reportMsg);

            if (!string.IsNullOrEmpty(comment))
            {
                var reportSatisfaction = KibanaHelper.AttachSatisfactionTrackingReport();
                reportSatisfaction.AddQuestionnaire(QuestionNo.BackToV3, QuestionType.String, comment);
                reportMsg = KibanaHelper.PackReport(new List<IKibanaReport>() { reportSatisfaction });
                await CloudControl.SendReport(reportMsg);
            }
        }
        else
        {
            CLogger.LOG_ERR(ModuleName, "[Kibana] Null cloud ctrl");
        }
    }

    /// <summary>
    /// Acts only when XAuth data exists and a login tab is found. The first call marks SSO as in
    /// progress, opens the XAuth URL through the login tab's command, and starts a result query.
    /// While SSO is in progress, only a call with cancel = true does anything: it clears the flag
    /// and revokes the XAuth session. Any other call in that state is ignored.
    /// </summary>
    private void ProceedSSOLogin(bool cancel)
    {
        if (ClientDataObj.XAuthData != null)
        {
            TabLogin tabLogin = null;
            if (!Tabs.FindFirst(out tabLogin))
            {
                CLogger.LOG_ERR(ModuleName, "[sso] no login found");
                return;
            }
            if(!tabLogin.SSOInProgress)
            {
                tabLogin.SSOInProgress = true;
                tabLogin.CommandAction.Execute($"{nameof(BaseCommandName.OpenUrl)}``{ClientDataObj.XAuthData.XAuthUrl}");
                DoSSOAuthResult(tabLogin.SsoAccount, ClientDataObj.XAuthData.XAuthSessionId);
                return;
            }
            if (cancel)
            {
                tabLogin.SSOInProgress = false;
                DoSSOAuthRevoke(tabLogin.SsoAccount, ClientDataObj.XAuthData.XAuthSessionId);
            }
        }
    }

    /// <summary>
    /// Runs the format check on the UI thread. CSTR data or an empty clipboard goes to
    /// SendClipboardInfo, which sends nothing when the clipboard is empty. CPDH data goes to
    /// SendClipboardFilesInfo only when no UTF8 format is also present. Any other format is just
    /// logged.
    /// </summary>
    public void ProcCBUpdate()
    {
        if(_clipboardMgr != null)
        {
            solmetix.Utilities.AsyncHelper.RunInUIThread(() =>
            {
                _clipboardMgr.GetUpdatedCBFormats();
                // GetUpdatedCBFormats runs first, so the IsFormatSupport checks that follow see
                // the current clipboard formats.
                if (_clipboardMgr.IsFormatSupport((uint)common.ClipboardHelper.eClipboardFormat.CSTR) || _clipboardMgr.IsClipboardEmpty())
                {
                    SendClipboardInfo();
                }
                else if (_clipboardMgr.IsFormatSupport((uint)common.ClipboardHelper.eClipboardFormat.CPDH) && !_clipboardMgr.IsFormatSupport((uint)common.ClipboardHelper.eClipboardFormat.UTF8))
                {
                    SendClipboardFilesInfo();
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, "[CB-1] ----- GetUpdatedCBFormats -- not supported fmt");
                }
            }, 100, System.Windows.Threading.DispatcherPriority.Normal);
        }
    }

    /// <summary>
    /// Does nothing when there are no current sessions or the clipboard is empty. It sends the CSTR
    /// data with format code CSTR and no excluded server key.
    /// </summary>
    private void SendClipboardInfo()
    {
        if (ClientDataObj.CurrentSessions.Count() <= 0) return;

        if (_clipboardMgr != null && !_clipboardMgr.IsClipboardEmpty())
        {
            CLogger.LOG_DEBUG(ModuleName, "Pack CB info ...fmt({0})", (int)common.ClipboardHelper.eClipboardFormat.CSTR);
            if (_clipboardMgr.GetCBData((uint)common.ClipboardHelper.eClipboardFormat.CSTR, out var data))
            {
                SendCBFileToSessions(data, "", (int)common.ClipboardHelper.eClipboardFormat.CSTR);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Failed to send clipboard info due to get CB info failed.");
            }
        }
    }

    /// <summary>
    /// Also requires at least one current session. The clipboard content is first grabbed as JSON
    /// and then converted into CPDH bytes. The extension flag filled in by the grab is not used
    /// further.
    /// </summary>
    private void SendClipboardFilesInfo()
    {
        if (ClientDataObj.CurrentSessions.Count() <= 0) return;

        if (_clipboardMgr != null)
        {
            bool isExtension = false;
            var strJson = _clipboardMgr.GrabClipboardContentInJson(ref isExtension);
            CLogger.LOG_DEBUG(ModuleName, "Pack CPDH Info ...");
            if (_clipboardMgr.GetFileCPDHFile(strJson, out var data))
            {
                SendCBFileToSessions(data, "", (int)common.ClipboardHelper.eClipboardFormat.CPDH);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Failed to send File op info due to get File CPDH info failed.");
            }
        }
    }

    /// <summary>
    /// Rejects null or empty data with false. Otherwise it hex-encodes the bytes and wraps them,
    /// with the excluded server key and the format code, into a Response 27 message sent through
    /// Broadcast. Both callers shown here pass an empty exclude key.
    /// </summary>
    private bool SendCBFileToSessions(byte[] data, string exclude, int fmt)
    {
        if (data == null || data.Length == 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Skip to send CB info due to empty data info");
            return false;
        }

        //Build CB Info
        var cdata = new SessionClipboardData("");
        cdata.ServerKey = exclude; 
        cdata.Data = StringOperation.ToHexString(data);
        cdata.Type = fmt;

        JsonNode jnode = new JsonObject();
        jnode["Response"] = 27;
        jnode["Data"] = cdata.GetRoot();

        string strMsg = jnode.ToJsonString();

        Broadcast(strMsg);
        return true;
    }

    /// <summary>
    /// Passes the 5000 ms limit and the 500 ms interval to AsyncHelper.DoItIf, along with a check
    /// that returns true once a tab attached to hwnd is found. On that match the tab is marked as
    /// home and "IsHomeTab" is synced to its UI. If no match happens, nothing changes.
    /// </summary>
    private async Task WaitAndSetAsHomeTab(nint hwnd, int maxPeriod = 5000, int interval = 500)
    {
        await AsyncHelper.DoItIf(maxPeriod, interval, () =>
        {
            if (Tabs.FindByAttatchedWin(hwnd, out var tabFound))
            {
                ((TabBase)tabFound.ViewModel).IsHome = true;
                UIDataSync(tabFound.ViewModel.UIKey, new Dictionary<string, object>()
                {
                    { "IsHomeTab", true }
                });
                return true;
            }
            return false;
        });
    }

	/// <summary>
	/// Same envelope as the clipboard broadcast, except that Response is 28 and the token string
	/// itself is the Data value. An empty or null token returns false without broadcasting.
	/// </summary>
	private bool SendAccessTokenToSessions(string token)
	{
		if (string.IsNullOrEmpty(token))
		{
			CLogger.LOG_DEBUG(ModuleName, "Cancel sending access token due to empty data");
			return false;
		}

		JsonNode jnode = new JsonObject();
		jnode["Response"] = 28;
		jnode["Data"] = token;

		string strMsg = jnode.ToJsonString();

		Broadcast(strMsg);
		return true;
	}

	public ShortcutHelper ShortcutAssistant { get; private set; }

    /// <summary>
    /// The helper is created and bound to this task only once. UrlProtocol is reassigned to URI_V3
    /// on every call.
    /// </summary>
    private void CreateShortcutHelper()
    {
        if (ShortcutAssistant == null)
        {
            ShortcutAssistant = new ShortcutHelper();
            ShortcutAssistant.BackgroundTask = this;
        }
        ShortcutAssistant.UrlProtocol = Consts.URI_V3;
    }

    /// <summary>
    /// Checks run in this order: uuid, helper, client data, then server info for the uuid. Each
    /// failure logs and returns false. When the link file already exists, the shortcut is created
    /// only inside the "FileOverwritten" callback of the overwrite prompt. Because of that, a true
    /// result means the creation was either issued or handed to the prompt.
    /// </summary>
    private bool CreateShortcut(string uuid, SessionTypeDefs sessionType, uint extraCommand)
    {
        if (string.IsNullOrEmpty(uuid))
        {
            CLogger.LOG_ERR(ModuleName, "[Shortcut] Failed to create shortcut due to empty UUID.");
            return false;
        }

        if (ShortcutAssistant == null)
        {
            CLogger.LOG_ERR(ModuleName, "[Shortcut] Failed to create shortcut due to empty shortcut helper object.");
            return false;
        }

        if (ClientDataObj == null)
        {
            CLogger.LOG_ERR(ModuleName, "[Shortcut] Failed to create shortcut due to empty client data.");
            return false;
        }

        var srvOfId = ClientDataObj.GetStreamerInfo(uuid);
        if(srvOfId == null)
        {
            CLogger.LOG_ERR(ModuleName, "[Shortcut] Failed to create shortcut due to un-exist server info.");
            return false;
        }

        // The link path is derived from the server name and session type, so two servers with the
        // same name and session type map to the same file.
        string linkFileName = ShortcutHelper.ComposeLinkFile(srvOfId.Name, sessionType);
        if (File.Exists(linkFileName))
        {
            string contents = string.Format(Resources.IDS_MSG_SHORTCUT_FILE_EXISTS, linkFileName);
            ShowModalMessageBox(Resources.IDS_MSG_SHORTCUT_FILE_EXISTS_TTL, contents, "", ModalMsgBoxType.OverwriteRequestWithoutApplyAll,
                new KeyValuePair<string, Action<object>>[]  {
                        new KeyValuePair<string, Action<object>>("FileOverwritten",
                            (o) =>
                            {
                                ShortcutAssistant.CreateShortcutTokenLink(uuid, srvOfId.Name, (uint)CloudDefs.OsType2DevType((OsType)srvOfId.OS.Value), sessionType, (uint)srvOfId.SrsType.GetValueOrDefault(), true, false, extraCommand);
                            }
                        )
                });
        }
        else
        {
            ShortcutAssistant.CreateShortcutTokenLink(uuid, srvOfId.Name, (uint)CloudDefs.OsType2DevType((OsType)srvOfId.OS.Value), sessionType, (uint)srvOfId.SrsType.GetValueOrDefault(), true, false, extraCommand);
        }

        return true;
    }

    /// <summary>
    /// Reads and consumes the quick-launch parameters "sos", "account" and "category", removing
    /// each one so a later call cannot reuse it. Returns 0 when the launch can proceed. It returns
    /// -3 when no id is present, after clearing every remaining parameter. It returns -726 on an
    /// account mismatch.
    /// </summary>
    private int CheckAutoConnect(out string uuid, out int category, out SessionTypeDefs sessionType)
    {
        int nRes = 0;
        uuid = string.Empty;
        category = 37;
        sessionType = SessionTypeDefs.Remote;
        if (CurrentApp.ActionCommandParameters.TryGetValue("sos", out var val))
        {
            uuid = val as string;
        }
        CurrentApp.ActionCommandParameters.Remove("sos");

        if (string.IsNullOrEmpty(uuid))
        {
            nRes = -3;
            CurrentApp.ActionCommandParameters.Clear();
            CLogger.LOG_DEBUG(ModuleName, "[QuickLaunch] No ID for auto connect");
            return nRes;
        }

        //Check ID and Account
        string strAccount = string.Empty;
        if (CurrentApp.ActionCommandParameters.TryGetValue("account", out val))
            strAccount = val as string;
        CurrentApp.ActionCommandParameters.Remove("account");

        //cat is optional
        if (CurrentApp.ActionCommandParameters.TryGetValue("category", out val) && val is ServiceCategoryDefines)
        {
            var catVal = (ServiceCategoryDefines)val;
            category = (int)catVal;
        }
        CurrentApp.ActionCommandParameters.Remove("category");

        // With the default category of 37 this condition holds even when no account was given. In
        // that case an empty account is compared with the logged-in account.
        if (!string.IsNullOrEmpty(strAccount)
            || category >= 0)
        {
            if (strAccount != _sessionDataModel.BaseSetting.LoginInformation.Account)
            {
                nRes = -726;
                // Logs at most the first 3 characters.
                CLogger.LOG_DEBUG(ModuleName, "[QuickLaunch] Wrong account...{0}***", strAccount?.Substring(0, Math.Min(3, strAccount.Length)));
            }
        }
        return nRes;
    }

    /// <summary>
    /// Only a 0 result builds the launch command. The command shape is
    /// "LaunchSession``uuid``sessionType``category", with the session type written as its integer
    /// value. It is executed through the home page's command action, and it is skipped when no home
    /// page is found.
    /// </summary>
    private void DoAutoConnect()
    {
        int checkRes = this.CheckAutoConnect(out string uuid, out int category, out SessionTypeDefs sessionType);
        CLogger.LOG_INFO(ModuleName, " check auto connect...id:{0},cat:{1},session:{2}", uuid, category, (int)sessionType);
        // An account mismatch is shown to the user, while "no id" and other codes are only logged.
        if (checkRes == -726)
        {
            string msg = $"[QuickLaunch] Unable to connect session, error:{checkRes}";
            ShowModalMessageBox(Resources.IDS_COMMON_WARNING, msg, ModalMsgBoxType.Common, null, null);
            return;
        }
        else if (checkRes == -3)
        {
            CLogger.LOG_DEBUG(ModuleName, "[QuickLaunch] None");
            return;
        }
        else if (checkRes != 0)
        {
            CLogger.LOG_ERR(ModuleName, "[QuickLaunch] unknown error {0}", checkRes);
            return;
        }
        string cmd = $"{nameof(DevCommand.LaunchSession)}" +
            $"``{uuid}" +
            $"``{(int)sessionType}" +
            $"``{category}";

        TryGetHomePage()?.CommandAction.Execute(cmd);
    }

    /// <summary>
    /// Waits PollingInterval seconds, converted to milliseconds, and then asks for the SSO result
    /// once. Nothing happens without XAuth data or a login tab.
    /// </summary>
    private async Task ProceedXAuthPaging()
    {
        // start getting the result
        if (ClientDataObj.XAuthData != null)
        {
            if (Tabs.FindFirst(out TabLogin login))
            {
                await Task.Delay(ClientDataObj.XAuthData.PollingInterval * 1000);
                DoSSOAuthResult(login.SsoAccount, ClientDataObj.XAuthData.XAuthSessionId);
            }
        }
    }
    
    /// <summary>
    /// If a computer-list tab already exists, it is restored to normal; otherwise one is created.
    /// In both cases the server list UI is refreshed afterwards.
    /// </summary>
    private async void ProceedString2Sessions()
    {
        //set as Sessions
        if (Tabs.FindFirst<TabComputerList>(out var tab))
        {
            RequestSetWindowState(tab.UIKey, WinState.RestoreToNormal);
        }
        else
        {
            await CreateComputerListPage();
        }
        UpdateServerListUI();
    }

    /// <summary>
    /// An existing SOS tab is restored and the method returns. Only when no such tab exists is SOS
    /// shown as home.
    /// </summary>
    private async void ProceedString2Sos()
    {
        //set as sos
        if (Tabs.FindFirst<TabSos>(out var tab))
        {
            RequestSetWindowState(tab.UIKey, WinState.RestoreToNormal);
            return;
        }
        await ShowSosAsHome(true);
    }

    private void Proceed_SosInviteMiniEditor(SosInviteViewModel sosiVM, string param)
    {
        HandleSosInviteCustomizeTemplate(param, sosiVM);
    }

    private void Proceed_SosInviteMiniCancel(SosInviteViewModel sosiVM, string param)
    {
        HideSosInviteDialog();
    }

    /// <summary>
    /// Resets the editor's view model in place and makes no backend call.
    /// </summary>
    private void Proceed_SosInviteResetTemplate_Old(SosInviteViewModel sosiVM, string param)
    {
        sosiVM.Reset();
    }

    /// <summary>
    /// Duplicates the editor's current template within the view model and logs the template name.
    /// </summary>
    private void Proceed_SosInviteCloneTemplate2(SosInviteViewModel sosiVM, string param)
    {
        sosiVM.DuplicateCurrentTemplate();
        CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, duplicated-2", sosiVM.TemplateName);
    }

    // (Proceed_SosInviteFullScreen / MiniSend / ResetTemplate / CloneTemplate1 stood here, uncalled:
    // they repeat MiniEditor, the dialog's SosInviteSendByEmail, ResetTemplate_Old and
    // CloneTemplate2 above, each with a server task of another version that is not in the tree.)

    /// <summary>Deletes the editor's current template at the backend.</summary>
    private Task<Cloud.ApiResultSosInvitation> DeleteSosTemplateId(SosInviteViewModel sosiVM) =>
        SosInvitationTemplatesOperation(Cloud.ApiSosInvitation.Function.Delete, new SosInviteTemplate { Id = sosiVM.TemplateId });

    /// <summary>
    /// Runs the backend delete synchronously inside SosInvitationProceedInProgress. A result of
    /// 20200 is handled as success, and the returned data is imported into the editor. Any other
    /// result, including a null response, shows the delete-failed message.
    /// </summary>
    private void Proceed_SosInviteDeleteTemplate(SosInviteViewModel sosiVM, string param)
    {
        SosInvitationProceedInProgress(sosiVM, () =>
        {
            var res = AsyncHelper.RunSync(() => DeleteSosTemplateId(sosiVM));
            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Deleted rc:{0}", res?.Result);

            if (res?.Result == 20200)
            {
                CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Deleted ID:{0}", res.UpdatedOrNewTemplate?.ID);
                sosiVM.Import(res);
                return;
            }
            ShowModalMessageBox(Resources.IDS_INVITE_USER_DELETE_FAILED, Resources.IDS_INVITE_USER_DELETE_FAILED_DESC,
                ModalMsgBoxType.Common);
        });        
    }
}
