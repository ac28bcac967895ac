/*
 * Handles in-session callbacks and commands for a remote-control session. All of them read and
 * write the shared _sessionDataModel, and most work through _sessionCtrl, which StartSession
 * creates. Clipboard-v2 messages arrive as JSON plus payload: acks update upload progress, while
 * data packets pass view-only, support, permission and preference gates, show their progress in
 * the remote tabs, and are re-sent in four pieces on the V3 socket. Security code, personal code
 * and OS credential prompts first wait up to about five seconds for a remote tab, switch its
 * keyboard hook off, and run the dialog on the WPF dispatcher. Remote camera status, print reports
 * and file copy requests update flags, dialogs and tab tips, while control messages are queued,
 * then filtered and remapped by view-only, annotation and AR state before being sent.
 */
using common.IPC;
using Microsoft.Web.WebView2.Wpf;
using AlbeNix;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Web;
using solmetix.Common;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Sessions.FTC;
using solmetix.ViewModel;
using WPF = System.Windows.Input.Keyboard;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// Handles one clipboard-v2 message, where jsonData is the JSON control part and data the
        /// payload. A "type" of "ack" updates upload progress; "data" is gated and then forwarded
        /// with its lengths. Any other type string is ignored.
        /// </summary>
        public void OnClipboard2OPDataReceive(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
        {
            // The payload is decoded as UTF-8 after the null check below, so a null jsonData
            // is skipped; the JSON itself is parsed again as ASCII.
            if (jsonData != null)
            {
                string message = Encoding.UTF8.GetString(jsonData);
                try
                {
                    JsonElement root = JsonDocument.Parse(Encoding.ASCII.GetString(jsonData)).RootElement;
                    // A missing "type" makes GetProperty throw, and a non-string one throws here.
                    // Both land in the catch below, so the message is dropped with only a log
                    // line.
                    if (root.GetProperty("type").ValueKind != JsonValueKind.String)
                    {
                        throw new Exception("type not string");
                    }
                    string? dataType = root.GetProperty("type").GetString();
                    if (dataType == "ack")
                    {
                        // The ack goes to the session controller first, so GetCB2UploadStatus
                        // below reports the state after this ack. IsDownload is cleared, which
                        // makes the progress log label the transfer l2r.
                        _sessionCtrl.HandleCB2Ack(jsonData);
                        _sessionDataModel.BaseSetting.Clipboard2Progress.IsDownload = false;
                        int curPacketIndex = 0, totalPackets = 0;
                        // Progress changes only when the controller reports an upload status. Tab
                        // tips are refreshed only if the ack also carries an "index", whose value
                        // is never read.
                        if (_sessionCtrl.GetCB2UploadStatus(ref curPacketIndex, ref totalPackets))
                        {
                            _sessionDataModel.BaseSetting.Clipboard2Progress.PacketIndex = curPacketIndex;
                            _sessionDataModel.BaseSetting.Clipboard2Progress.TotalPackets = totalPackets;
                            if (root.TryGetProperty("index", out JsonElement _) == true)
                            {
                                CLogger.LOG_DEBUG(ModuleName, "[CB2] {0} - {1}/{2}", (_sessionDataModel.BaseSetting.Clipboard2Progress.IsDownload == true ? "r2l" : "l2r"),
                                    _sessionDataModel.BaseSetting.Clipboard2Progress.PacketIndex, _sessionDataModel.BaseSetting.Clipboard2Progress.TotalPackets);
                                Tabs.IterateTabAndDo<TabRemote>((TabRemote tabVM) =>
                                {
                                    UpdateTabTips(tabVM);
                                });
                            }
                        }
                    }
                    else if (dataType == "data")
                    {
                        // These four checks run in order and each returns with a log line. A data
                        // message is forwarded only when view-only is off, clipboard2 is
                        // supported, both the remote-control and r2l clipboard permission bits are
                        // on, and both clipboard sync preferences are enabled.
                        if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly)
                        {
                            CLogger.LOG_ERR(ModuleName, "{0} Not support CP2 request(view only)", _sessionDataModel.DumpLogPrefix);
                            return;
                        }
                        if (!_sessionDataModel.IsSupportClipboard2())
                        {
                            CLogger.LOG_INFO(ModuleName, "[{0}] Not support clipboard2 request", _sessionDataModel.DumpLogPrefix);
                            return;
                        }
                        if (!_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AGGREGATE_PERMISSION_TYPE.PERMSSION_BIT_REMOTECONTROL_POSSIBLE) ||
                              !_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AGGREGATE_PERMISSION_TYPE.PHASE1_PERMSSION_BIT_CB_R2L))
                        {
                            CLogger.LOG_INFO(ModuleName, "[{0}] Not support copy/paste r2l request", _sessionDataModel.DumpLogPrefix);
                            return;
                        }
                        if (!_sessionDataModel.Preference.EnableClibpardSync || !_sessionDataModel.Preference.ClipboardSyncDownstream)
                        {
                            CLogger.LOG_INFO(ModuleName, "[{0}] clipboard r2l disabled", _sessionDataModel.DumpLogPrefix);
                            return;
                        }
                        // Progress is tracked only when "index" parses as an Int32. Without it the
                        // packet is still forwarded below, but PacketIndex and the tab tips stay
                        // as they were.
                        if (root.TryGetProperty("index", out JsonElement index) && index.TryGetInt32(out int curPacketIndex))
                        {
                            // Index 0 marks the first packet of a transfer: it counts one r2l sync
                            // request and, if "slice" is an integer, switches progress to download
                            // with that total. E.g. index 0 with slice 4 sets IsDownload true and
                            // TotalPackets 4; packets 1 to 3 then only move PacketIndex.
                            if (curPacketIndex == 0)
                            {
                                if (_sessionCtrl != null)
                                {
                                    _sessionCtrl.AddSyncReqRtoLCount();
                                }
                                //link 1 data get first time
                                if (root.TryGetProperty("slice", out JsonElement totalPackets) && totalPackets.TryGetInt32(out int outTotalPackets) == true)
                                {
                                    _sessionDataModel.BaseSetting.Clipboard2Progress.IsDownload = true;
                                    _sessionDataModel.BaseSetting.Clipboard2Progress.TotalPackets = outTotalPackets;
                                }
                            }

                            _sessionDataModel.BaseSetting.Clipboard2Progress.PacketIndex = curPacketIndex;
                            Tabs.IterateTabAndDo<TabRemote>((TabRemote tabVM) =>
                            {
                                UpdateTabTips(tabVM);
                            });
                            CLogger.LOG_DEBUG(ModuleName, "[CB2] {0} - {1}/{2}", (_sessionDataModel.BaseSetting.Clipboard2Progress.IsDownload == true ? "r2l" : "l2r"),
                                _sessionDataModel.BaseSetting.Clipboard2Progress.PacketIndex, _sessionDataModel.BaseSetting.Clipboard2Progress.TotalPackets);
                        }

                        // Step 1: send packet header
                        TcpPacketHeader packetHeader = new TcpPacketHeader();
                        // Only packetType is set on the TCP header. The buffer is sized by
                        // Marshal.SizeOf of the struct, so its length matches the struct layout
                        // being serialized.
                        packetHeader.packetType = (int)solmetix.Sessions.TCP_PACKET_TYPE.TPK_CP2_REQUEST;
                        byte[] headerBytes = new byte[Marshal.SizeOf(typeof(TcpPacketHeader))];
                        packetHeader.Read(headerBytes, 0, headerBytes.Length);
                        // The four sends go out in a fixed order: packet header, FTC header with
                        // both lengths, JSON, then payload. The lengths in the second piece
                        // describe the two pieces that follow it.
                        _srcV3Socket.SendV3CB2Data(headerBytes, headerBytes.Length);

                        // Step 2: send FTCHeader
                        FTCHeader ftcHeader = new FTCHeader();
                        // Both lengths come from the caller's arguments, not the array sizes. E.g.
                        // jsonDataLen 120 and dataLen 4096 announce 120 JSON bytes followed by
                        // 4096 data bytes.
                        ftcHeader.JsonLength = (uint)jsonDataLen;
                        ftcHeader.DataLength = (uint)dataLen;
                        // Eight bytes hold the two 32-bit length fields of the FTC header.
                        byte[] btHeader = new byte[8];
                        ftcHeader.Read(btHeader, 0, btHeader.Length);

                        _srcV3Socket.SendV3CB2Data(btHeader, btHeader.Length);

                        // Step 3: send json data
                        string tmp = Encoding.UTF8.GetString(jsonData);
                        // Only the first jsonDataLen bytes of jsonData are sent, matching the
                        // length announced in the FTC header.
                        _srcV3Socket.SendV3CB2Data(jsonData, jsonDataLen);

                        // Step 4: send data
                        _srcV3Socket.SendV3CB2Data(data, dataLen);

                    }
                }
                catch (Exception e)
                {
                    // Parse errors, a missing or non-string type, and exceptions from the sends
                    // all end here. Nothing is rethrown, and pieces already sent are not taken
                    // back.
                    CLogger.LOG_ERR(ModuleName, "failed to load json data, " + e.Message);
                }
            }
        }

        /// <summary>
        /// Forwards a questionnaire request to the main process over IPC. The request is a UTF-8
        /// JSON object holding the three ids, the SrsUUID as queryId, and the header string.
        /// Nothing is sent while _sessionStatusInfo is null, and a failed send is only logged.
        /// </summary>
        public void OnShowQuestionNaire(ulong questionNaireId, ulong sessionId, ulong firstSessionId, string kibanaHeader)
        {
            if (_sessionStatusInfo != null)
            {
                JsonNode json = JsonNode.Parse("{}");
                json["questionNaireId"] = questionNaireId;
                json["queryId"] = _sessionDataModel.BaseSetting.SrsUUID;
                json["firstSessionId"] = firstSessionId;
                json["sessionId"] = sessionId;
                json["kibanaHeader"] = kibanaHeader;
                var transfrom = json.ToJsonString();
                byte[] message = Encoding.UTF8.GetBytes(transfrom);
                // Both numeric IPC arguments are 0; the whole request travels in the message
                // bytes.
                if (!_ipcHandler.SendWithPack(IPC_ROLE.SRC_MAIN, IPC_OBJ_EVENT.SHOW_QUESTIONNAIRE,
                        0,
                        0,
                        message))
                {
                    CLogger.LOG_ERR(ModuleName, string.Format("Failed to send packet {0} to main", IPC_OBJ_EVENT.SHOW_QUESTIONNAIRE));
                }
            }
        }

        /// <summary>
        /// SupportHwH265Yuv420 acts as a cached answer: -1 triggers a probe, which then stores 1
        /// for supported or 0 for not. Later calls skip the probe and compare the stored value with
        /// 1.
        /// </summary>
        public bool OnCheckH265Supported()
        {
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportHwH265Yuv420 == -1)
            {

                // The player is built only to call IsH265Supported for a Windows device type. Its
                // frame and error callbacks are empty because it never plays, and it is disposed
                // right after the probe.
                AlbeNix.Player player = new AlbeNix.Player(true,
                     (string msg) =>
                     {
                         CLogger.LOG_INFO(ModuleName, "detect h265-420, " + msg);
                     },
                     (IntPtr obj,
                         VIDEO_DATA_FORMAT_TYPE format,
                         uint monitorIdx,
                         IntPtr data,
                         uint pitch,
                         uint width,
                         uint height) =>
                     {
                     },
                     (IntPtr obj, AlbeNix.RESULT err) =>
                     {
                     });

                _sessionDataModel.BaseSetting.ClientFlagsObj.SupportHwH265Yuv420 = player.IsH265Supported((uint)DEV_TYPE.DEV_TYPE_WINDOWS) ? 1 : 0;
                player.Dispose();
                CLogger.LOG_INFO(ModuleName, "HW H265-420 support({0})", (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportHwH265Yuv420 == 1) ? "*" : "");
            }
            return _sessionDataModel.BaseSetting.ClientFlagsObj.SupportHwH265Yuv420 == 1;
        }

        /// <summary>
        /// Fills both ref flags from the team features. isSos comes from the SOS team permission.
        /// isStbPlusAdmin is true only when the STB team is permitted and the business team role is
        /// PlusAdmin.
        /// </summary>
        public void OnCheckTeam(ref bool isSos, ref bool isStbPlusAdmin) {
            isSos = _sessionDataModel.TeamFeaturesInfo.IsTeamPermitted(TeamTypeCode.SOS);
            isStbPlusAdmin =
                    _sessionDataModel.TeamFeaturesInfo.IsTeamPermitted(TeamTypeCode.STB) &&
                    _sessionDataModel.TeamFeaturesInfo.BusinessTeam.SosRole == TeamUserRole.PlusAdmin;
        }

        /// <summary>
        /// Applies a remote-camera status pair, where wParam selects the kind of report and lParam
        /// its result. Nothing happens without a remote-camera subscription or when the in-session
        /// flag disables the feature. Otherwise the status goes to a lazily created
        /// RemoteCameraMgr, failures show a modal box, and the camera UI is refreshed.
        /// </summary>
        public void OnRemoteCameraStatus(uint wParam, uint lParam)
        {
            CLogger.LOG_INFO(ModuleName, "{0} RCam Command CMD_DESKTOP_TYPE_RCAMERA_CONTROL: w:{1}, l:{2}", _sessionDataModel.DumpLogPrefix, wParam, lParam);            
            bool supported = _sessionDataModel.TeamFeaturesInfo
                .IsSupportRemoteCamera(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos);
            if (!supported)
            {
                CLogger.LOG_INFO(ModuleName, "{0} Skip to handle remote camera status due to no subscription.", _sessionDataModel.DumpLogPrefix);
                return;
            }
            var isDisableFeature = _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj
                .IsFlagOn((uint)InSessionStatusType.DISABLE_REMOTE_CAMERA);
            if (isDisableFeature)
            {
                CLogger.LOG_INFO(ModuleName, "{0}[RCam] Disabled until end of session", _sessionDataModel.DumpLogPrefix);
                return;
            }
            // The manager is created on the first status that passes both gates and is reused for
            // every later status.
            if (_remoteCameraMgr == null)
            {
                _remoteCameraMgr = new RemoteCameraMgr(this);
                CLogger.LOG_INFO(ModuleName, "{0} RCam mgr created");
            }

            // The manager receives every accepted status, including pairs the switch below
            // ignores.
            _remoteCameraMgr.SetStatus(wParam, lParam);
            switch (wParam)
            {
                case 0:
                    switch (lParam)
                    {
                        case 1:// begin to check the plugin
                            break;
                        case 2:// download the plugin is ongoing
                            break;
                        case 3:// finish successfully
                            // Success turns ENABLE_REMOTE_WEBCAM on. The check means SetFlag runs
                            // only when the flag is still off.
                            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj
                                    .IsFlagOn((uint)InSessionStatusType.ENABLE_REMOTE_WEBCAM))
                            {
                                _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj
                                    .SetFlag((uint)InSessionStatusType.ENABLE_REMOTE_WEBCAM, true);
                            }
                            break;
                        case 5: // fail because another sessions is ongoing.
                            ShowModalMessageBox(Properties.Resources.IDS_TOOLBAR_REMOTE_CAMERA,
                                Properties.Resources.IDS_MSG_REMOTE_CAMERA_ACTION_FAILED_IN_OTHER_SESSION,
                                ModalMsgBoxType.Common, null, null);
                            break;
                        // Result 4 and any status with wParam 1 show the same generic failure
                        // text, with the feature name filled into the message.
                        case 4: // fail for any other reason
                            string featureName = Properties.Resources.IDS_TOOLBAR_REMOTE_CAMERA;
                            string desc = string.Format(Properties.Resources.IDS_MSG_COMMON_ACTION_FAILED_DEFAULT, featureName);
                            ShowModalMessageBox(featureName, desc, ModalMsgBoxType.Common, null, null);
                            break;
                        default:
                            CLogger.LOG_ERR(ModuleName, "{0} unexpected result:{1}", _sessionDataModel.DumpLogPrefix, lParam);
                            break;
                    }
                    break;
                // With wParam 1 the failure box is shown whatever lParam holds.
                case 1:
                    string featureName2 = Properties.Resources.IDS_TOOLBAR_REMOTE_CAMERA;
                    string desc2 = string.Format(Properties.Resources.IDS_MSG_COMMON_ACTION_FAILED_DEFAULT, featureName2);
                    ShowModalMessageBox(featureName2, desc2, ModalMsgBoxType.Common, null, null);
                    break;
                default:
                    break;
            }

            // Runs for every status that passed the two gates, including ignored wParam values, so
            // the UI always follows the manager's latest status.
            UpdateRemoteCameraUI();
        }

        /// <summary>
        /// Gets a security code. With a saved code and error 0, it returns that code at once with
        /// SecurityCodeResult false and no prompt. Otherwise it shows the dialog on the UI thread,
        /// and a code the user chose to save replaces the stored one.
        /// </summary>
        async Task<(bool SecurityCodeResult, string SCode, bool SaveCredential)> RequestSecurityCodeAsync(
            DEV_TYPE os, string srsName, int error)
        {
            bool result = false;
            bool SaveCredential = false;
            string SCode = string.Empty;
            SCode = _sessionDataModel.Preference.GetSecurityCode();
            // A nonzero error skips the saved code, so the dialog is shown again even when a code
            // is stored.
            if (!string.IsNullOrEmpty(SCode) && error == 0)
            {
                return (false, SCode, false);
            }

            // If no remote tab appears within the wait, tabVM is null and the dialog still runs,
            // only without toggling the keyboard hook.
            TabRemote? tabVM = await WaitForTheFirstRemoteTabReady();
            tabVM?.KeyboardHook(false);
            // Prompt UI must run in main thread
            await System.Windows.Application.Current.Dispatcher.Invoke(async () =>
            {
                (bool Result, string Code, bool SaveCredential) tuple = await ShowSCAsync(os, srsName,
                    _sessionDataModel.PolicySrc.SecurityControl.AllowSaveSecurityCode, error);
                result = tuple.Result;
                SCode = tuple.Code;
                SaveCredential = tuple.SaveCredential;
                tabVM?.KeyboardHook(true);
            });

            // Dispatcher.Invoke returns the async lambda's Task, and awaiting it waits for the
            // dialog to finish, so these captured values already hold the user's answers here.
            if (SaveCredential)
            {
                _sessionDataModel.Preference.UpdateSecurityCode(SCode);
            }

            return (result, SCode, SaveCredential);
        }

        /// <summary>
        /// Follows the same pattern as RequestSecurityCodeAsync but has no stored code. It always
        /// shows the personal-code dialog, turns the tab's keyboard hook off around it, and never
        /// saves the answer.
        /// </summary>
        async Task<(bool SecurityCodeResult, string PersonalCode)> RequestPersonalCodeAsync(
            DEV_TYPE os, string srsName, int error)
        {
            bool result = false;
            string personalCode = string.Empty;
           
            TabRemote? tabVM = await WaitForTheFirstRemoteTabReady();
            tabVM?.KeyboardHook(false);
            await System.Windows.Application.Current.Dispatcher.Invoke(async () =>
            {
                (bool Result, string Code) tuple = await ShowPSCAsync(os, srsName, error);
                result = tuple.Result;
                personalCode = tuple.Code;
                tabVM?.KeyboardHook(true);
            });

            return (result, personalCode);
        }

        /// <summary>
        /// Gets OS login credentials. With no remote tab it returns the input unchanged and
        /// isCancel false. It reuses the saved credential when possible, else prompts on the UI
        /// thread and normalizes the entered account. In every case where a tab exists, it shows
        /// the resulting account name on the tab.
        /// </summary>
        async Task<(bool isCancel, OSCredential credential)> RequestOSCredentialAsync(OSCredential credential)
        {
            bool isCancel = false;
            OSCredential newCredential = credential;
            // Check vm status
            TabRemote? tabVM = await WaitForTheFirstRemoteTabReady();
            if (tabVM == null)
            {
                return (isCancel, credential);
            }

            // Prepare params
            _sessionDataModel.BaseSetting.SrsDevType = credential.OS;
            OSCredential cred = _sessionDataModel.Preference.GetOSCredential();
            bool usingHistory = false;
            bool isSOS = _sessionDataModel.BaseSetting.IsSos;
            // User case check
            if (credential.OS == DEV_TYPE.DEV_TYPE_VNC)
            {
                /**
                 * vnc without account
                 * the first time, notification will be triggered
                 * then if input wrong password 2 times, $error=1 to retrigger notification
                 * so it should check param$error
                */
                if (!credential.ShowErr && cred.Password != "")
                {
                    newCredential = cred;
                    usingHistory = true;
                }
            }
            else
            {
                /**
                 * windows with account
                 * the first time, notification will be triggered
                 * then change a session(use different version at the same time),
                 * notification should be trigger though it is the second time yet
                 * so it can't identify the param$error
                */
                if (!credential.ShowErr && cred.Account != "")
                {
                    newCredential = cred;
                    usingHistory = true;
                }
            }

            // Prompt UI must run in main thread
            if (!usingHistory)
            {
                await System.Windows.Application.Current.Dispatcher.Invoke(async () =>
                {
                    // In SOS sessions saving is never offered, and a Windows login is limited to
                    // admins. Outside SOS, policy decides saving unless PassiveMode is set, in
                    // which case the request's own AllowSaveCredential stays.
                    if (isSOS)
                    {
                        credential.AllowSaveCredential = false;
                        if (credential.OS == DEV_TYPE.DEV_TYPE_WINDOWS)
                        {
                            credential.OnlyAdminPermitted = true;
                        }
                    }
                    else if (!credential.PassiveMode)
                    {
                        credential.AllowSaveCredential = _sessionDataModel.PolicySrc.SecurityControl.AllowSaveOSC;
                    }
                    tabVM.ShowOSC = true;
                    tabVM.KeyboardHook(false);

                    // Guard input account
                    bool isReadOnlyAccount = false;

                    // If this server has been entered its credential last time, so keep the account readonly
                    if (!string.IsNullOrEmpty(_sessionDataModel.BaseSetting.LoginInformation.Account) &&
                        newCredential.Account == _sessionDataModel.BaseSetting.LoginInformation.Account)
                    {
                        isReadOnlyAccount = true;
                    }

                    (isCancel, newCredential) = await ShowOSCAsync(credential, false, isReadOnlyAccount);
                    // A leading ".\" moves into the domain: ".\admin" becomes account "admin" with
                    // domain ".".
                    if (newCredential.Account.StartsWith(".\\"))
                    {
                        newCredential.Account = newCredential.Account.Substring(2);
                        newCredential.Domain = ".";
                    }
                    // Escape backslashes for client connect
                    newCredential.Account = newCredential.Account.Replace("\\", "\\\\");
                    newCredential.Domain = newCredential.Domain.Replace("\\", "\\\\");
                    newCredential.IP = newCredential.IP.Replace("\\", "\\\\");
                    credential = newCredential;
                    tabVM.ShowOSC = false;
                    tabVM.KeyboardHook(true);
                });
                // Only credentials from the dialog are saved; a reused saved credential is not
                // written back.
                if (newCredential.SaveCredential)
                {
                    _sessionDataModel.Preference.UpdateOSCredential(newCredential);
                }
            }

            // Shows the bare account when the domain is empty, else domain and account joined by
            // one backslash, e.g. ".\admin" after the local-prefix split above.
            tabVM.OSCAccountName = string.IsNullOrEmpty(newCredential.Domain) ? newCredential.Account :
                                    newCredential.Domain + "\\" + newCredential.Account;

            // return isCancel and credentials to caller
            return (isCancel, newCredential);
        }

        /// <summary>
        /// Looks up the first TabRemote up to five times with a one-second wait after each miss,
        /// returning null if none appears. A tab found on the first check returns with no delay.
        /// </summary>
        private async Task<TabRemote> WaitForTheFirstRemoteTabReady()
        {
            TabRemote tabVM = null;
            int delayCheckPeriod = 1000;
            int checkTimes = 0;
            int maxCheckTimes = 5;
            do
            {
                if (Tabs.FindFirst<TabRemote>(out TabRemote foundTab))
                {
                    tabVM = foundTab;
                }
                if (tabVM == null)
                {
                    CLogger.LOG_ERR(ModuleName, "Not found any remote tab. Wait {0} milli-seconds then retry...", delayCheckPeriod);
                    await Task.Delay(delayCheckPeriod);
                    checkTimes++;
                    // Traced: lookup, wait, count. After the fifth wait checkTimes reaches 5 and
                    // the loop breaks without a sixth lookup, so a tab that appears during the
                    // last second is missed.
                    if (checkTimes >= maxCheckTimes)
                    {
                        CLogger.LOG_ERR(ModuleName, "Not found any remote tab.");
                        break;
                    }
                }
            } while (tabVM == null);
            return tabVM;
        }

        /// <summary>
        /// Asks the session controller to download a remote file. Drag-drop requests and clipboard
        /// copy requests go out as separate FTC task types. The call is ignored while no session
        /// controller exists.
        /// </summary>
        public void OnFileCPRequest(string FileId, string FileName, string FileFullPath, DataObjectOpType opType)
        {
            if (_sessionCtrl != null)
            {
                if (opType == DataObjectOpType.DragDrop)
                {
                    _sessionCtrl.onFTCFileRequest(FTC_TASK_TYPE.DOWNLOAD_FILEDRAG, FileId, FileName, FileFullPath);
                }
                else
                {
                    _sessionCtrl.onFTCFileRequest(FTC_TASK_TYPE.DOWNLOAD_FILECP, FileId, FileName, FileFullPath);
                }
            }
        }
        /// <summary>
        /// Passes the cancel for that file id to the session controller, if one exists.
        /// </summary>
        public void OnFileCPCancel(string FileId)
        {
            if (_sessionCtrl != null)
            {
                _sessionCtrl.OnFTCFileCPCancel(FileId);
            }
        }

        /// <summary>
        /// Handles print progress. Started refreshes tips on every tab. Ended shows a dialog for
        /// two Adobe job errors and logs other errors. It then removes the job from
        /// _remotePrintTasks, clears the tab icon when none remain, and refreshes tips. Other
        /// statuses are ignored.
        /// </summary>
        public void OnPrintReport(string fileName, byte[] data, PrintStatus status, ERROR_RESULT error)
        {
            switch (status)
            {
                case PrintStatus.Started:
                    Tabs.IterateTabAndDo<ITabBase>((ITabBase tabVM) =>
                    {
                        UpdateTabTips(tabVM);
                    });
                    break;
                case PrintStatus.Ended:
                    switch (error)
                    {
                        case ERROR_RESULT.ERROR_RMPRINT_ADOBE_JOB_SPACE_FULL:
                        case ERROR_RESULT.ERROR_RMPRINT_ADOBE_JOB_FULL:
                            // The dialog has two buttons. "RemotePrintSaveFile" lets the user
                            // store the received print data as a file. "OK" only logs that the box
                            // closed.
                            ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_RMPRT_ERR_UNSUPPORT_TTL,
                                Properties.Resources.IDS_RMPRT_ERR_UNSUPPORT_DESC,
                                Properties.Resources.IDS_RMPRT_ERR_UNSUPPORT_LINK,
                                Consts.URL_SETUP_REMOTE_PRINT, "", "", "", "",
                                ModalMsgBoxType.RemotePrintUnsupportFormat, new KeyValuePair<string, Action<object>>[]{ new KeyValuePair<string, Action<object>>("RemotePrintSaveFile", (object o) => {
                                    // The suggested name keeps the printed file's base name and
                                    // swaps in the extension picked by the error code.
                                    System.Windows.Forms.SaveFileDialog dlg = new System.Windows.Forms.SaveFileDialog();
                                    dlg.Title = Properties.Resources.IDS_RMPRT_SAVE;
                                    if (error == ERROR_RESULT.ERROR_RMPRINT_ADOBE_EXE_NOT_FOUND)
                                    {
                                        dlg.FileName = Path.GetFileNameWithoutExtension(fileName) + ".pdf";
                                        dlg.DefaultExt = ".pdf";
                                        dlg.Filter = "PDF|*.pdf";
                                    }
                                    else
                                    {
                                        dlg.FileName = Path.GetFileNameWithoutExtension(fileName) + ".xps";
                                        dlg.DefaultExt = ".xps";
                                        dlg.Filter = "XPS|*.xps";
                                    }
                                    // FileMode.Create overwrites any existing file and the whole
                                    // data array is written. Cancelling the dialog leaves the data
                                    // unsaved.
                                    if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                                    {
                                        using (FileStream fs = new FileStream(dlg.FileName, FileMode.Create))
                                        {
                                            fs.Write(data, 0, data.Length);
                                        }
                                        CLogger.LOG_INFO(ModuleName, "[RemotePrint] unsupport format - save file to " + dlg.FileName);
                                    }
                                    else
                                    {
                                        CLogger.LOG_INFO(ModuleName, "[RemotePrint] unsupport format - drop cache file");
                                    }
                                }), new KeyValuePair<string, Action<object>>("OK", (object o) =>
                                {
                                    CLogger.LOG_INFO(ModuleName, "[RemotePrint] unsupport format - close msg box");
                                }) }, null);
                            break;
                        case ERROR_RESULT.ERROR_SUCCESS:
                            break;
                        default:
                            CLogger.LOG_ERR(ModuleName, "[RemotePrint] error {0}", (int)error);
                            break;
                    }
                    RemotePrint rp;
                    // TryRemove does nothing for an unknown file name, so the icon check and tip
                    // refresh still run.
                    _remotePrintTasks.TryRemove(fileName, out rp);
                    // The icon clears only when the last pending job ends. E.g. with two jobs, the
                    // first Ended keeps the icon and the second clears it.
                    if (_remotePrintTasks.Count == 0)
                    {
                        UIDataSync2AllTabs(new Dictionary<string, object>
                        {
                            {"TabIcon", "" }
                        });
                    }
                    Tabs.IterateTabAndDo<ITabBase>((ITabBase tabVM) =>
                    {
                        UpdateTabTips(tabVM);
                    });
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Starts only from STATE_CLOSE, so calls while a session is open do nothing. It resets mic
        /// state, copies the session environment with the app's window setting, creates a new
        /// SessionCtrl, and binds the MediaManager to it before ConnectServer, so the manager is
        /// attached before connecting begins.
        /// </summary>
        private void StartSession()
        {
            if (_sessionDataModel.SessionState != SESSION_STATE.STATE_CLOSE)
            {
                return;
            }
            ResetRemoteMicState();
            SessionEnvData env;
            _sessionDataModel.OutputSessionEnvData(out env);
            env.NewWindowForSession = CurrentApp.NewWindowForSession;

            _sessionCtrl = new SessionCtrl(_sessionDataModel.BaseSetting.SrsUUID, env, this);
            // The players of the session's video, its decoders and its recording.
            _mediaManager = new MediaManager(this);
            _mediaManager.AssignSessionCtrl(_sessionCtrl);
            _sessionCtrl.ConnectServer();
        }

        /// <summary>
        /// Sends the drag-drop JSON over the FTC data channel. It returns false without sending
        /// when file manager support is off or no session controller exists, and true only when the
        /// send reports ERROR_SUCCESS.
        /// </summary>
        private bool SendFileDragInfo(string json)
        {
            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileManager)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Skip to send drag info due to file status ({1}) disabled.",
                    _sessionDataModel.DumpLogPrefix, _sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileManager ? 1 : 0);
                return false;
            }
            if (_sessionCtrl == null)
            {
                CLogger.LOG_ERR(ModuleName, " session ctrl error!!");
                return false;
            }
            CLogger.LOG_DEBUG(ModuleName, "Send dragdrop info to SRS [{0}]", json);
            return _sessionCtrl.SendDataChRequestInfo((uint)DATA_CH_TYPE.DATA_CH_FTC, json) == ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Sends pen input directly, unlike SendControlMsg, and drops it in view-only or when
        /// remote control is off.
        /// </summary>
        public void SendControlPenMsg(ControlPenMsg msg)
        {
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly || !_sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled)
                return;
            _sessionCtrl?.SendControlPenMessagee(msg);
        }

        /// <summary>
        /// Wraps the send in a closure pushed onto SequentialEventQueue. All filtering and
        /// remapping happen in SendControlMsgInternal when that closure runs.
        /// </summary>
        public void SendControlMsg(ControlMsg msg, uint displayId = 0xFFFFFFF0u)
        {
            SequentialEventQueue.Push(() =>
            {
                this.SendControlMsgInternal(msg, displayId);
            });
        }

        /// <summary>
        /// Filters and remaps one control message before sending. View-only drops everything. With
        /// annotation on, only left-button down, up and move pass, as pen variants. Without
        /// annotation, remote control must be on, and an explicit display id that differs from the
        /// last one switches the input desktop first.
        /// </summary>
        private void SendControlMsgInternal(ControlMsg msg, uint displayId = 0xFFFFFFF0u)
        {
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly)
            {
                return;
            }

            if (_sessionDataModel.GetAnnotationStatus(true) > ViewOnlyAnnoStatus.Off)
            {
                bool isSOSiOS = _sessionDataModel.BaseSetting.IsSos &&
                                _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_IPHONE;
                bool isSRSProtocol = _sessionDataModel.BaseSetting.BeSrsType == BackendSrsType.RDP ||
                                     _sessionDataModel.BaseSetting.BeSrsType == BackendSrsType.VNC ||
                                     _sessionDataModel.BaseSetting.BeSrsType == BackendSrsType.RDS;
                // Even pen input is dropped for SOS on iPhone or for RDP, VNC and RDS back ends
                // unless remote control is enabled.
                if (!_sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled && (isSOSiOS || isSRSProtocol))
                {
                    return;
                }
                // E.g. eJTLBUTTONDOWN becomes eJTAPENLBUTTONDOWN; any other type returns here
                // unsent.
                switch (msg.type)
                {
                    case (uint)JACK_WPARAM.eJTLBUTTONDOWN:
                        msg.type = (uint)JACK_WPARAM.eJTAPENLBUTTONDOWN;
                        break;
                    case (uint)JACK_WPARAM.eJTLBUTTONUP:
                        msg.type = (uint)JACK_WPARAM.eJTAPENLBUTTONUP;
                        break;
                    case (uint)JACK_WPARAM.eJTMOUSEMOVE:
                        msg.type = (uint)JACK_WPARAM.eJTAPENMOUSEMOVE;
                        break;
                    default:
                        return;
                }
            }
            else if (!_sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled)
            {
                return;
            }
            else if (displayId != 0xFFFFFFF0u && displayId != _previousDisplayId)
            {
                _previousDisplayId = displayId;
                SetInputDesktop(displayId);
            }

            // In AR SOS, _isSButtonDown tracks the left button, so a move while it is held becomes
            // a drag move. Only down, up and drag-move survive, remapped to the AR codes, and
            // wparam is replaced by the current draw type. A move with the button released is
            // dropped.
            if (_sessionDataModel.IsARSOS)
            {
                if (msg.type == (uint)JACK_WPARAM.eJTLBUTTONDOWN)
                    _isSButtonDown = true;
                if (msg.type == (uint)JACK_WPARAM.eJTLBUTTONUP)
                    _isSButtonDown = false;
                if (msg.type == (uint)JACK_WPARAM.eJTMOUSEMOVE && _isSButtonDown)
                    msg.type = (uint)JACK_WPARAM.eJTAPENMOUSEDRAGMOVE;

                switch (msg.type)
                {
                    case (uint)JACK_WPARAM.eJTLBUTTONDOWN:
                        msg.type = 128;
                        break;
                    case (uint)JACK_WPARAM.eJTLBUTTONUP:
                        msg.type = 130; // eJTARLBUTTONUP not working, should be fixed on client
                        break;
                    case (uint)JACK_WPARAM.eJTAPENMOUSEDRAGMOVE:
                        msg.type = (uint)JACK_WPARAM.eJTARMOUSEMOVE;
                        break;
                    default:
                        return;
                }
                // Set ar draw type while holding left buttonDown
                msg.wparam = _sosArDrawType;
            }

            // Only this fixed set of type values goes to the keyboard debug log, with type, wparam
            // and lparam in hex.
            if (msg.type == 1 || msg.type == 2 || (msg.type >= 64 && msg.type <= 67))
            {
                CLogger.DEBUG_KBD(ModuleName, "[KBD] send control {0:X8},{1:X8},{2:X8}", msg.type, msg.wparam, msg.lparam);
            }
            // With no session controller the message is dropped silently.
            _sessionCtrl?.SendControlMessage(msg);

            // While the performance logger is recording, each sent control message writes a
            // timestamped action line and requests a high-fps frame replay. The round-trip frame
            // info is reset only if that command returns ERROR_SUCCESS.
            if (_videoPerformanceLogger != null && _videoPerformanceLogger.IsWrittingLog)
            {
                // The inner Format turns the doubled braces into a {0} placeholder, which the
                // outer Format fills with the time, giving e.g. "14:03:07.125,
                // ACT:CONTROL_MSG_LBUTTONUP".
                string timeStamp = string.Format(string.Format("{{0}}, ACT:CONTROL_MSG_LBUTTONUP", (int)0), DateTime.Now.ToString("HH:mm:ss.fff"));
                _videoPerformanceLogger.WriteVideoLog(VIDEOLOG_TYPE.INFO, timeStamp);
                CommandMsg cmdMsg = new CommandMsg();
                cmdMsg.pluginID = 0;
                cmdMsg.msgType = (byte)COMMAND_WPARAM.FRAMEREPLAY;
                cmdMsg.wparam = (uint)VIDEO_FPS_TYPE.VIDEO_FPS_HIGH;
                if (_sessionCtrl?.SendCommandMessage(cmdMsg) == ERROR_RESULT.ERROR_SUCCESS)
                {
                    _videoPerformanceLogger.ResetRTTVideoPerformanceFrameInfo();
                }
            }
        }
    }
}
