/*
 * Handles control messages from the streamer, pushes clipboard data and files to it, decides
 * whether an error should lead to a reconnect, enforces time-limited sessions, and builds the
 * resolution request and auth JSON sent when connecting. Streamer messages become listener events,
 * and _envData records forced disconnects. HandleClientDisconnectReqest writes
 * _envData.ForcedDisconnected, and VerifyCtrlAndManagersError and VerifyTimeLimitedSession later
 * read it and turn it into an error code. _autoReconnect holds the retry mode that the reboot ack
 * and VerifyNeedsToReconnect set. _initTimeSlot and the _showTimeLimitedMessage bits carry the
 * time-limit state from one VerifyTimeLimitedSession call to the next.
 */
using Microsoft.Data.Sqlite;
using Microsoft.Win32;
using System;

using System.Globalization;
using System.IO;
using System.Text;
using System.Text.Json.Nodes;
using System.Windows.Forms;

using solmetix.Common;
using solmetix.Clipboard2;
using solmetix.Cloud;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions.Info;
using solmetix.JalbeLio;
using solmetix.Utilities;
using static solmetix.Iris.IRISCommand;

namespace solmetix.Sessions
{
    public partial class SessionCtrl : IDisposable, ISessionCtrl, ISocketManagerListener, IBenchmarkListener, ILogSource, solmetix.Sessions.FTC.IFTCSessionInfoProvider, IRemoteOPListener, IClipboard2Listener
    {
        #region iris control messages
        /// <summary>
        /// Only three reasons take effect: time is up, concurrent connection and fetch timeout. Any
        /// other reason is only logged. VerifyTimeLimitedSession also calls this with
        /// DISCONNECT_TIMEISUP when the allowed duration has run out.
        /// </summary>
        private void HandleClientDisconnectReqest(CLIENT_DISCONNECT reason)
        {
            CLogger.LOG_INFO(ModuleName, "Command CMD_DESKTOP_TYPE_CLIENT_DISCONNECT : {0}", reason);
            if (reason == CLIENT_DISCONNECT.DISCONNECT_TIMEISUP ||
                reason == CLIENT_DISCONNECT.DISCONNECT_CONCURRENT ||
                reason == CLIENT_DISCONNECT.DISCONNECT_FETCH_TIMEOUT)
            {
                // The reason is stored as its int value. VerifyCtrlAndManagersError and
                // VerifyTimeLimitedSession treat any nonzero value as a forced disconnect, and
                // VerifyTimeLimitedSession reports DISCONNECT_TIMEISUP as expiry.
                _envData.ForcedDisconnected = (int)reason; // will close session in interval
                if (_listener != null)
                {
                    // The listener gets the same reason code that was just stored, so the UI and
                    // the periodic checks see one value.
                    _listener.OnSessionEvent(SESSION_EVENT.EVENT_FORCE_DISCONNECT, _envData.ForcedDisconnected, null);
                }
            }
        }

        /// <summary>
        /// Dispatches on the request type. The meaning of subInfo depends on the type: a reboot ack
        /// flag, a client count, or a value passed through to the listener. res is read only for
        /// video frame info. Types without a case get nothing beyond the log line.
        /// </summary>
        private void HandleStreamerRequest(STREAMER_REQ_TYPE type, int subInfo, byte[] res)
        {
            // Video frame info requests are kept out of the log. Every other type is logged before
            // dispatch.
            if (type != STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_VIDEO_FRAME_INFO)
            {
                CLogger.LOG_INFO(ModuleName, "Command CMD_DESKTOP_TYPE_STREAMER_REQUEST : {0}", type);
            }

            switch (type)
            {
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_XBOX360C:
                    if (_listener != null)
                    {
                        _listener.OnSessionEvent(SESSION_EVENT.EVENT_JOYSTICK_CHANGE, 0, null);
                    }
                    break;

                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_REBOOT:
                    CLogger.LOG_INFO(ModuleName, "SOS reboot ack: {0}", subInfo);
                    // SOS reboot retry is switched on only when subInfo is exactly 1. Any other
                    // value passes false to SetRetryMode.
                    _autoReconnect.SetRetryMode(AutoReconnect.SESSION_RETRY_MODE.SOS_REBOOT, subInfo == 1);
                    break;

                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_CLIENT_COUNT:
                    CLogger.LOG_INFO(ModuleName, "Concurrent connected : {0}", subInfo);
                    break;

                // Builds a small JSON payload for the autologin request. For example, Domain
                // ["CORP","LAB"] and Name "PC1" give {"domain":"CORP","name":"PC1"}. If building
                // it throws, jsonstr stays null and the event below still fires with a null
                // payload.
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_ENABLE_AUTOLOGIN_DLG:
                    string jsonstr = null;
                    try
                    {
                        JsonObject jstring = new JsonObject();
                        // Only the first domain entry is used. A null or empty list still writes
                        // the key, with an empty string.
                        if (_envData.apiSrsInfo.Info.Extra_Info.Domain != null && _envData.apiSrsInfo.Info.Extra_Info.Domain.Count > 0)
                        {
                            jstring["domain"] = _envData.apiSrsInfo.Info.Extra_Info.Domain[0];
                        }
                        else
                        {
                            jstring["domain"] = "";
                        }
                        jstring["name"] = _envData.apiSrsInfo.Name;
                        jsonstr = jstring.ToJsonString();
                    }
                    catch (Exception)
                    {

                    }

                    // subInfo goes to the listener unchanged, together with the JSON text or null.
                    _listener?.OnSessionEvent(SESSION_EVENT.EVENT_REQ_AUTOLOGIN, subInfo, jsonstr);
                    break;

                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_SESSION_CHANGED:
                    CLogger.LOG_INFO(ModuleName, "SRS session changed.");
                    _listener?.OnSessionEvent(SESSION_EVENT.EVENT_SRS_SESSION_CHANGE, 0, null);
                    break;

                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_VIDEO_FRAME_INFO:
                    // The whole payload is written into a new VideoPerformanceFrameInfo. A null
                    // payload reports no frame at all.
                    if (res != null)
                    {
                        VideoPerformanceFrameInfo frame = new VideoPerformanceFrameInfo();
                        frame.Write(res, 0, res.Length);
                        _listener?.OnReceiveSRSVideoFrameInfo(frame);
                    }
                    break;

                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_SHOW_CHAT_TRANSCRIPT_WARNING:
                    _listener?.OnSessionRequest(SESSION_REQUEST.REQ_SHOW_CHAT_TRANSCRIPT_WARNING, subInfo);
                    break;

                //Commands don't need to respond by current WinClient
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_USER_SESSION_SWITCH:
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_MULTITOUCH:
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_REMOTE_SESSION:
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_NO_CONTROL:
                case STREAMER_REQ_TYPE.STREAMER_REQ_TYPE_RUSB_STATUS:
                    break;
            }
        }

        /// <summary>
        /// wparam 1 means remote control on; any other value means off. AR SOS sessions override
        /// this and always stay on. The listener hears about it only when the effective state
        /// actually changes.
        /// </summary>
        private void HandleRemoteControlMsg(CommandMsg msg)
        {
            // Log prefix in the form "[name(uuid)]". The null-conditionals keep a missing
            // apiSrsInfo from throwing; it just produces "[()]".
            String controlInfo = string.Format("[{0}({1})]", _envData.apiSrsInfo?.Name, _envData.apiSrsInfo?.Info.DevUUID);

            CLogger.LOG_INFO(ModuleName, "{0} Command CMD_TYPE_REMOTE_CONTROL : {1} - {2}", controlInfo, msg.wparam, msg.lparam);

            bool needUpdate = (msg.wparam == 1) ? true : false;

            // special for Ar Client, it needs to force keep remote control on
            if (_envData.IsARSOS)
            {
                needUpdate = true;
                CLogger.LOG_INFO(ModuleName, "[{0}({1})] force change remote control back to on.", _envData.apiSrsInfo?.Name, _envData.apiSrsInfo?.Info.DevUUID);
            }

            // Repeated messages carrying the current state produce no log and no event. Note that
            // the event below passes the raw wparam, not needUpdate.
            if (EnableRemoteControl != needUpdate)
            {
                CLogger.LOG_INFO(ModuleName, "{0} remote control changed from [{1}] to [{2}]", controlInfo, EnableRemoteControl, needUpdate);
                EnableRemoteControl = needUpdate;
                _listener?.OnSessionEvent(SESSION_EVENT.EVENT_REMOTE_CONTROL, (int)msg.wparam, null);
            }
        }

        /// <summary>
        /// Only wparam 0 is acted on. lparam is cast to a DEVICE_REDIRECTION status and handed to
        /// the listener; other wparam values are ignored.
        /// </summary>
        private void HandleDeviceRedirectControlMsg(CommandMsg msg)
        {
            if (msg.wparam == 0)
            {
                _listener.OnRemoteUsbStatusResponse((DEVICE_REDIRECTION)(int)msg.lparam);
            }
        }
        #endregion
        #region Clipboard
        /// <summary>
        /// Forwards clipboard bytes from the main side to this session's streamer. Data whose
        /// source key equals this session's UniqueId is not pushed, so it does not go back to the
        /// session it came from. Nothing is pushed without a connected socket.
        /// </summary>
        public void SyncClipboardDataFromMain(string srcServerKey, byte[] data)
        {
            // data.Length is read before any check, so data must not be null.
            CLogger.LOG_DEBUG(ModuleName, "From [{0}] CP Data push to srs, len : {1}", srcServerKey, data.Length);
            if (srcServerKey != UniqueId && _socket != null && _socket.Connected)
            {
                _socket.DataPush(data, data.Length, 3, 0);
            }
        }

        /// <summary>
        /// Same path as SyncClipboardDataFromMain, for clipboard file data: same source-key and
        /// connection checks, same push arguments.
        /// </summary>
        public void SyncClipboardFileDataFromMain(string srcServerKey, byte[] data)
        {
            CLogger.LOG_DEBUG(ModuleName, "From [{0}] CP File Data push to srs, len : {1}", srcServerKey, data.Length);
            if (srcServerKey != UniqueId && _socket != null && _socket.Connected)
            {
                _socket.DataPush(data, data.Length, 3, 0);
            }
        }

        /// <summary>
        /// Unlike the sync methods, there is no source-key or permission check here. The file is
        /// pushed whenever the socket is connected.
        /// </summary>
        public void FilePush(string filename)
        {
            if (_socket != null && _socket.Connected)
            {
                _socket.FilePush(filename, 3, 0, true, null);
            }
        }

        /// <summary>
        /// Adds a permission gate on top of the source-key and connection checks. The file goes out
        /// only if the FILE_TRANSFER_UPSTREAM aggregate permission is on; otherwise the request is
        /// logged and dropped.
        /// </summary>
        public void SyncClipboardFileFromMain(string srcServerKey, string filename)
        {
            if (srcServerKey != UniqueId && _socket != null && _socket.Connected)
            {
                if (IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_UPSTREAM))
                {
                    _socket.FilePush(filename, 3, 0, true, null);
                }
                else
                {
                    // apiSrsInfo.Name is read without a null-conditional, so this branch expects
                    // apiSrsInfo to be set.
                    CLogger.LOG_INFO(ModuleName, @"[" + _envData.apiSrsInfo.Name + " [FilePush] Not support due to file status disabled.");
                }
            }
        }
        #endregion
        #region check methods to verify errors
        // verify any error for reconnect
        private bool VerifyNeedsToReconnect(ERROR_RESULT err)
        {
            // With any collaborator missing, the answer is always "do not reconnect".
            if (_envData == null || _autoReconnect == null || _benchmark == null)
            {
                return false;
            }

            bool retry = false;
            // A positive user-configured reconnect timeout is what allows retry in the generic
            // case below.
            bool cuserRetry = (_envData.AutoReconnectTimeout > 0) ? true : false;

            // Abort and close-abort never retry. An auth session restart always retries, in SOS
            // elevate mode. For any other error: if IsInRetryMode reports UNDEFINED, retry
            // continues until IsMaxRetry reports the limit. Otherwise, once the session has run
            // for some seconds, retry follows cuserRetry and the mode becomes RECONNECT. If
            // neither holds, the result is false.
            switch (err)
            {
                case ERROR_RESULT.ERROR_REQPWD_ABORT:
                    CLogger.LOG_INFO(ModuleName, @"Abort to connect to server..");
                    break;

                case ERROR_RESULT.ERROR_SESSION_AUTH_SESSION_RESTART:
                    CLogger.LOG_INFO(ModuleName, @"Set retry for sos elevate...");
                    retry = true;
                    _autoReconnect.SetRetryMode(AutoReconnect.SESSION_RETRY_MODE.SOS_ELEVATE, retry);
                    // Records the current tick count as the time of the latest reconnect for this
                    // elevate retry.
                    _autoReconnect.UpdateReconnectLast(Environment.TickCount);
                    break;

                case ERROR_RESULT.ERROR_SESSION_CLOSE_ABORT:
                    break;

                default:
                    if (_autoReconnect.IsInRetryMode(AutoReconnect.SESSION_RETRY_MODE.UNDEFINED))
                    {
                        retry = !_autoReconnect.IsMaxRetry(cuserRetry);
                    }
                    else if (_benchmark?.InSessionSec > 0)
                    {
                        retry = cuserRetry;
                        // InSessionSec has already been read for this decision before the
                        // benchmark is reset.
                        _benchmark?.Reset();

                        CLogger.LOG_INFO(ModuleName, @" Set retry for support reconnect ({0})..", retry);
                        _autoReconnect.SetRetryMode(AutoReconnect.SESSION_RETRY_MODE.RECONNECT, retry);
                    }
                    break;
            }
            return retry;
        }

        // verify any streamer/client error
        private ERROR_RESULT VerifyCtrlAndManagersError()
        {
            // check structure that has listeners, socket, rend objects, ...
            if (_envData == null)
            {
                // The checks run in a fixed order and the first hit is returned: missing data,
                // then forced disconnect, then socket error, then internal reconnect reason.
                // ERROR_SUCCESS means none applied.
                CLogger.LOG_DEBUG(ModuleName, "Invaled data object");
                return ERROR_RESULT.ERROR_COMMON_INVALID_OBJECT;
            }

            // check disconnection from messages
            if (_envData.ForcedDisconnected != 0)
            {
                CLogger.LOG_DEBUG(ModuleName, @"Forced disconnect - {0}", _envData.ForcedDisconnected);
                return ERROR_RESULT.ERROR_SESSION_FORCED_DISCONNECTED;
            }

            // verify socket
            if (_envData.SocketErr != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_DEBUG(ModuleName, @"Socket errror - {0}", _envData.SocketErr);
                // Every socket error maps to this one code. The specific SocketErr value only
                // appears in the log.
                return ERROR_RESULT.ERROR_SESSION_SOCKET_RECEIVE_DATA_FAILED;
            }

            // check abort reason
            if (InternalReconnectReason != ERROR_RESULT.ERROR_SUCCESS)
            {
                // The recorded internal reason is returned as-is, so the caller sees the exact
                // code that was set.
                return InternalReconnectReason;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        // time limited: false:timeout, true:alive
        private ERROR_RESULT VerifyTimeLimitedSession()
        {
            // check disconnection
            if (_envData.ForcedDisconnected != 0)
            {
                // A forced disconnect takes precedence over the duration check.
                // DISCONNECT_TIMEISUP becomes an expiry error; any other nonzero reason becomes a
                // generic forced disconnect.
                if (_envData.ForcedDisconnected == (int)CLIENT_DISCONNECT.DISCONNECT_TIMEISUP)
                {
                    return ERROR_RESULT.ERROR_SESSION_TIME_LIMITED_EXPIRED;
                }
                return ERROR_RESULT.ERROR_SESSION_FORCED_DISCONNECTED;
            }

            // The time limit applies only when MaxDuration is present and positive. Otherwise the
            // method falls through to success.
            if (_envData.apiSrsInfo?.SessionControl?.MaxDuration != null && _envData.apiSrsInfo?.SessionControl?.MaxDuration > 0)
            {
                // Computed once, while still 0, and only if LastUpdated is positive. The result is
                // the seconds between LastUpdated and now. For example, TickCount 500000 and
                // LastUpdated 380000 give (120000)/1000 = 120. A result of 0 is recomputed on the
                // next call.
                if (_initTimeSlot == 0 && _envData.apiSrsInfo.SessionControl.LastUpdated > 0)
                {
                    _initTimeSlot = ((uint)Environment.TickCount - _envData.apiSrsInfo.SessionControl.LastUpdated) / 1000;
                }

                uint insessionSec = _benchmark.InSessionSec;
                // slot is the total seconds counted against the limit. For example, Init 120 plus
                // InSession 3480 gives 3600. With MaxDuration 3600, "Max > slot" is false, so
                // control reaches the force-disconnect branch.
                uint slot = _initTimeSlot + insessionSec;

                if (_envData.apiSrsInfo.SessionControl.MaxDuration > slot)
                {
                    // insessionSec is unsigned, so this only catches exactly 0: before any session
                    // time has passed, nothing is shown.
                    if (insessionSec <= 0)
                    {
                        return ERROR_RESULT.ERROR_SUCCESS;
                    }

                    // the first actual show dialog, init values
                    if ((_showTimeLimitedMessage & 0x01) == 0 && _autoReconnect.RetryCount == 0) // first
                    {
                        _showTimeLimitedMessage |= 0x01;
                        CLogger.LOG_INFO(ModuleName, @"[{0}({1})][TLS] Show max duration message for time-limited session Max({2}) Init({3}) InSesson({4})...",
                                                _envData.apiSrsInfo?.Name,
                                                _envData.apiSrsInfo?.Info.DevUUID,
                                                _envData.apiSrsInfo.SessionControl.MaxDuration,
                                                _initTimeSlot, insessionSec);
                        _listener?.OnSessionEvent(SESSION_EVENT.EVENT_TIME_LIMITED, 1, null);
                        return ERROR_RESULT.ERROR_SUCCESS;
                    }

                    // The warning is considered only when the warning window is shorter than the
                    // maximum duration. For example, Max 3600, Warn 300 and slot 3350 leave 250
                    // seconds. 250 is at most 300, so event 2 fires, and bit 0x02 keeps it from
                    // firing again.
                    if (_envData.apiSrsInfo.SessionControl.MaxDuration > _envData.apiSrsInfo.SessionControl.WarningTimeLeft)
                    {
                        long? remainTimeSlot = _envData.apiSrsInfo.SessionControl.MaxDuration - slot;
                        if ((remainTimeSlot <= _envData.apiSrsInfo.SessionControl.WarningTimeLeft) && ((_showTimeLimitedMessage & 0x02) == 0))
                        {
                            _showTimeLimitedMessage |= 0x02;
                            CLogger.LOG_INFO(ModuleName, @"[{0}({1})][TLS] Show warning message for time-limited session Warn({2}) Max({3}) Init({4}) InSesson({5})...",
                                            _envData.apiSrsInfo?.Name,
                                            _envData.apiSrsInfo?.Info.DevUUID,
                                            _envData.apiSrsInfo.SessionControl.WarningTimeLeft,
                                            _envData.apiSrsInfo.SessionControl.MaxDuration,
                                            _initTimeSlot, insessionSec);
                            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_TIME_LIMITED, 2, null);
                        }
                    }
                }
                else   // timeout or error
                {
                    CLogger.LOG_INFO(ModuleName, @"[{0}({1})][TLS] --- FORCE DISCONNECT Max({2}/{3}) Init({4}) InSesson({5}) --- ",
                                            _envData.apiSrsInfo?.Name,
                                            _envData.apiSrsInfo?.Info.DevUUID,
                                            slot, _envData.apiSrsInfo.SessionControl.MaxDuration, _initTimeSlot, insessionSec);
                    // This marks the session as DISCONNECT_TIMEISUP but still returns
                    // ERROR_SUCCESS. The expiry error is reported by the forced-disconnect check
                    // at the top on the next call.
                    HandleClientDisconnectReqest(CLIENT_DISCONNECT.DISCONNECT_TIMEISUP);
                }
            }
            return ERROR_RESULT.ERROR_SUCCESS;
        }
        #endregion
        #region private methods
        // configure resolution setting
        private bool GetResolutionSetting(ref byte useServerResolution, ref REQ_VIDEO_RES resolution)
        {
            // Starts from the configured size, and each option may replace it. useServerResolution
            // becomes 1 only for RES_NATIVE. The return value says whether the client should try
            // to fit. RES_RDP_DYNAMIC keeps the configured size and returns false.
            useServerResolution = 0;
            bool fitType = false;
            // The width and height are cast to ushort, so both must fit in 0..65535.
            resolution.w = (ushort)_envData._Settings._Resolution.Width;
            resolution.h = (ushort)_envData._Settings._Resolution.Height;
            switch (_envData._Settings.ResolutionOption)
            {
                case EnumResolutions.RES_NATIVE:
                    useServerResolution = 1;
                    CLogger.LOG_INFO(ModuleName, "[Resolution] -- Native --");
                    break;
                case EnumResolutions.RES_BESTFIT:
                    fitType = true;
                    // Best fit uses the primary screen bounds of this client machine, not the
                    // configured size.
                    resolution.w = (ushort)Screen.PrimaryScreen.Bounds.Width;
                    resolution.h = (ushort)Screen.PrimaryScreen.Bounds.Height;
                    CLogger.LOG_INFO(ModuleName, string.Format("[Resolution] -- Best Fit, client ({0} x {1}) --", resolution.w, resolution.h));
                    break;

                case EnumResolutions.RES_RDP_USE_ALL_MONITORS:
                    // check all monitors' resolution size
                    if (IsBECapabilityOn(SRC_CAPABILITY.RELAY_RECORDING) &&
                        IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.RELAY_RECORDING))
                    {
                        // When relay recording is active, only the first monitor marked primary is
                        // used. If none is marked, the configured size stays. PackAuthJsonInfo
                        // sends the full monitor layout only when recording is off.
                        foreach (DisplayData info in _envData.MonitorLayout)
                        {
                            if (info.IsPrimary == 1)
                            {
                                resolution.w = (ushort)info.Width;
                                resolution.h = (ushort)info.Height;
                                break;
                            }
                        }
                    }
                    fitType = true;
                    CLogger.LOG_INFO(ModuleName, string.Format("[Resolution] -- Use my all monitors, client ({0} x {1}) --", resolution.w, resolution.h));
                    break;

                case EnumResolutions.RES_RDP_DYNAMIC:
                    CLogger.LOG_INFO(ModuleName, "[Resolution] -- [RDP] Adaptive to initial window size {0}x{1}, dev type:{2}", resolution.w, resolution.h, (int)_envData.SrsDevType);
                    break;

                default:
                    // Every option not handled above indexes FixedResolutionInfoTable by its int
                    // value, so the table needs an entry for each such option.
                    fitType = FixedResolutionInfoTable.Table[(int)_envData._Settings.ResolutionOption].TryFit;
                    CLogger.LOG_INFO(ModuleName, string.Format("[Resolution] -- ({0} x {1}) TryFit({2})--", resolution.w, resolution.h, fitType));
                    break;
            }
            return fitType;
        }

        // pack json data for auth
        private string PackAuthJsonInfo()
        {
            // Fills a RemoteAuthInfoJson and returns its serialized text. Flags are sent as
            // "1"/"0" strings, and feature bits are packed into a hex string. The credential
            // strings must be non-null, because their Length is read directly.
            RemoteAuthInfoJson jsonData = new RemoteAuthInfoJson();
            // Mantis: 52610    just carry version in this couple of spot.
            jsonData.Version = _envData.AppVersion;

            jsonData.FeatureVersion = "50659840"; // 0x03050200
            jsonData.UUID = _envData.DeviceUUID;
            jsonData.DispName = _envData.TeamDisplayName;
            jsonData.DeviceName = _envData.DeviceName;
            jsonData.SPID = _envData.Account;

            // add access code
            if (_envData._Credential.OSCredential.Account.Length > 0)
            {
                jsonData.OsAcct = _envData._Credential.OSCredential.Account;
            }
            else
            {
                jsonData.OsAcct = "";
            }

            // The password is copied when non-empty; otherwise an empty string is sent, like the
            // account and domain around it.
            jsonData.OsPwd = (_envData._Credential.OSCredential.Password.Length > 0) ? _envData._Credential.OSCredential.Password : "";


            if (_envData._Credential.OSCredential.Domain.Length > 0)
            {
                jsonData.OsDomain = _envData._Credential.OSCredential.Domain;
            }
            else
            {
                jsonData.OsDomain = "";
            }


            // add new pwd for change pwd dialog task
            if (_envData._Credential.OSCredential.NewPassword.Length > 0)
            {
                // The new password is sent only when one was entered. Otherwise OsNewPwd keeps
                // whatever value RemoteAuthInfoJson gives it.
                jsonData.OsNewPwd = _envData._Credential.OSCredential.NewPassword;
            }

            // add personal code
            if (_envData._Credential.PersonalCode.Length > 0)
            {
                // The personal code never goes out as entered. Only the lowercase hex SHA-1 of its
                // UTF-8 bytes is sent.
                using (var sha1 = System.Security.Cryptography.SHA1.Create())
                {
                    var hash = sha1.ComputeHash(Encoding.UTF8.GetBytes(_envData._Credential.PersonalCode));
                    jsonData.PCode = StringOperation.ToHexString(hash).ToLower();
                }
            }

            // add permission token
            if (_envData._Credential.PermissionToken.Length > 0)
            {
                jsonData.PermissionToken = _envData._Credential.PermissionToken;
            }

            jsonData.FileCP = "1";
            jsonData.FileDrag = "1";

            if (_envData._Settings.ShowSolidColorBackground)
            {
                jsonData.ShowSolidBackground = "1";
            }

            jsonData.PenMode = "1";

            if (_envData._Settings.KeyboardInput2 == true)
            {
                jsonData.KbdInput2 = "1";
            }
            else
            {
                jsonData.KbdInput2 = "0";
            }

            jsonData.HideBubble = _envData._Policy.HideBubble ? "1" : "0";

            jsonData.MultiVideoStream = _envData._FeatureControl.MultiVideoStream ? "1" : "0";
            jsonData.MultiVideoType = _envData._FeatureControl.MultiVideoType ? "1" : "0";
            jsonData.EnableWHA = "1";
            jsonData.MultiSession = "1";
            jsonData.AckWithJson = "1";

            // new 64bits for file tranfer
            jsonData.File64 = "1";

            // for Remote USB
            if (_envData._Settings.RemoteUsb)
            {
                jsonData.RemoteUSB = "1";
                // The remote USB operation value is sent as the text "2".
                jsonData.UsbOp = string.Format("{0}", 2u);
            }
            else
            {
                jsonData.RemoteUSB = "0";
            }

            uint ppcfg = 0;
            // SOS sessions take their legacy-mode switch from the SOS setting; other session types
            // take it from the general one.
            if ((_envData.SrsType == (int)SRS_TYPE.SYSTEM_SUPPORT_SESSION_TYPE) ? 
                _envData._Settings.PerformanceOptLegacyModeSOS :
                _envData._Settings.PerformanceOptLegacyMode)  // client switch
            {
                ppcfg = 0; // legacy mode
            }
            else
            {
                ppcfg = 1; // bit 1:H264, 2:H265 "(When (SysType != Legacy and EncodeMode == CPU && Codec H265 enable), ppcfg.bit2 will be 1)"
                // _listener is dereferenced without a null check, so it must be set whenever
                // legacy mode is off. If H265 is enabled and supported, ppcfg becomes 1 | 0x02 =
                // 3.
                if (_envData._Settings.EnableVideoCodecH265 && _listener.OnCheckH265Supported())
                {
                    ppcfg |= 0x02;
                }
            }
            jsonData.PpConfig = ppcfg.ToString();

            // secure conf params
            HexStringFeatureUtil featureOp = new HexStringFeatureUtil(24);
            // EncoderProfile is sent only when the performance-mode bit is set in VideoProfile.
            // HDR10 profiles are replaced by NORMAL unless the HDR playback bit is also set. For
            // example, PerformanceProfile HDR10_BEST with HDR playback off sends NORMAL's value.
            if ((_envData._Settings.VideoProfile & SessionEnvData.VIDEO_PROFILE_CTRL_PERFORMACCE_MODE) == SessionEnvData.VIDEO_PROFILE_CTRL_PERFORMACCE_MODE)
            {
                int performanceMode = _envData._Settings.PerformanceProfile;
                // Both variables start from the same profile. levelIndex is only compared; only
                // performanceMode can be replaced.
                int levelIndex = _envData._Settings.PerformanceProfile;

                // set the defalut value to high end for backward compitiability of the old support session
                if (levelIndex == (int)SVR_VIDEO_PROFILE.SVR_VIDEO_PROFILE_HDR10_BEST ||
                    levelIndex == (int)SVR_VIDEO_PROFILE.SVR_VIDEO_PROFILE_HDR10_MOTION)
                {
                    if ((_envData._Settings.VideoProfile & SessionEnvData.VIDEO_PROFILE_CTRL_HDR_PLAYBACK_MODE) != SessionEnvData.VIDEO_PROFILE_CTRL_HDR_PLAYBACK_MODE)
                    {
                        performanceMode = (int)SVR_VIDEO_PROFILE.SVR_VIDEO_PROFILE_NORMAL;
                    }
                }

                jsonData.EncoderProfile = performanceMode.ToString();
            }
            if ((_envData._Settings.VideoProfile & SessionEnvData.VIDEO_PROFILE_CTRL_HDR_PLAYBACK_MODE) == SessionEnvData.VIDEO_PROFILE_CTRL_HDR_PLAYBACK_MODE)
            {
                // HDR playback sets feature bit 12 whether or not performance mode is on.
                featureOp.SetBitFlag(12, true);
            }

            if (_envData.IsBECapabilityOn(SRC_CAPABILITY.AGGREGATION_SESSION_PERMISSION))
            {
                // The aggregate permission and feature bit 2 go out together, only when the
                // backend capability is on.
                jsonData.SessionPermission = _envData?.apiSrsInfo?.AggregatePermission;
                featureOp.SetBitFlag(2, true);
            }

            if (Environment.OSVersion.Version.Major >= 7 && _envData._Settings.EnableAudioQuality)
            {
                // Bit 6 needs both an OS major version of at least 7 and the audio-quality
                // setting.
                featureOp.SetBitFlag(6, true);
            }

            if (_envData._SrsSupportFeature.SupportAnnotation)
            {
                featureOp.SetBitFlag(0, true);
            }

#pragma warning disable 
            // Bit 11 is set unconditionally.
            featureOp.SetBitFlag(11, true);
#pragma warning restore
            if (_envData._Settings.EnableVideoPerformanceLog)
            {
                featureOp.SetBitFlag(15, true);
            }

            // for session not notification content
            if (_envData.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID || _envData.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID_AR)
            {
                featureOp.SetBitFlag(17, true);
            }

            // concat RDP encode
            if (_envData.apiSrsInfo?.IsRDPPassThroughType == true)
            {
                // Computed with the same test as in GetResolutionSetting, so both methods agree on
                // when relay recording is active.
                bool isRecordingMode = IsBECapabilityOn(SRC_CAPABILITY.RELAY_RECORDING) &&
                                       IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.RELAY_RECORDING);

                if (_envData._Settings.EnableRDPPassthrough)
                {
                    jsonData.MultiVideoType = "1";
                    featureOp.SetBitFlag(1, true);
                    if (_envData._Settings.ResolutionOption == EnumResolutions.RES_RDP_USE_ALL_MONITORS &&
                        !isRecordingMode)
                    {
                        // The full monitor layout and bit 5 are sent only for the all-monitors
                        // option without recording. With recording on, GetResolutionSetting uses
                        // just the primary monitor size instead.
                        jsonData.Displays.Items = this._envData.MonitorLayout;
                        featureOp.SetBitFlag(5, true);
                    }
                }

                // Bit 10 is set for any RDP pass-through streamer, even when pass-through is
                // disabled in the settings.
                featureOp.SetBitFlag(10, true); // IP address changing check.
            }

            if (_envData.apiSrsInfo?.IsRDPPassThroughType == true ||
                _envData.apiSrsInfo?.Info?.SrsType == 5)
            {
                featureOp.SetBitFlag(7, true);
                // The current culture name, such as "en-US", goes out along with bit 7.
                jsonData.LanguageCode = CultureInfo.CurrentCulture.Name;
            }

            // Do mutli - streams video and draw switch mode on SOS
            featureOp.SetBitFlag(3, true);

            // Fix 52612: virtual channel support
            if (_envData._Settings.EnableClipboard2)
            {
                featureOp.SetBitFlag(16, true);
            }

            if (_envData._Settings.EnableVideo240FPS)
            {
                featureOp.SetBitFlag(18, true);
            }

            if (_envData._Settings.ResolutionOption == EnumResolutions.RES_RDP_DYNAMIC)
            {
                featureOp.SetBitFlag(20, true);
            }

            // Send session ids to get application window ids for RDP shadow, each two bits (16 bits) for one monitor, 16 * 2 = 32
            featureOp.SetBitFlag(MAX_SESSION_NOTE_SESSION_IDS, true);

            featureOp.SetBitFlag(21, true); // Notify client for desktop status when joining, creating and closing application windows.

            featureOp.SetBitFlag(23, true); // RDP unicode keyboard support

            // FeatureOp is added only when featureOp reports IsValid. Otherwise none of the bits
            // set above are sent.
            if (featureOp.IsValid)
            {
                jsonData.FeatureOp = featureOp.GetHexString();
            }

            // Special paramters for regular dual mode
            if (_envData.SrsType == (int)SRS_TYPE.SYSTEM_SUPPORT_SESSION_TYPE)
            {
                // SosAskUserToElevate is written only for SOS session types; other types leave it
                // unset.
                if (_envData.IsSOSType(SosConnectType.AsAdminOscBySrs))
                {
                    jsonData.SosAskUserToElevate = "1";
                }
                else
                {
                    jsonData.SosAskUserToElevate = "0";
                }
            }

            // Special paramters for printing
            String adobePath = RemotePrint.GetAdobeProductPath();
            bool isXPSExist = RemotePrint.IsXPSViewerExist();

            // remotePm is a bit mask: 1 when the XPS viewer exists, 2 when an Adobe product path
            // is found. Both give "3", neither gives "0".
            uint remotePm = 0;
            if (isXPSExist)
            {
                remotePm |= 1;
                CLogger.LOG_INFO(ModuleName, @"RemotePrintXPS enabled");
            }

            if (!String.IsNullOrEmpty(adobePath))
            {
                remotePm |= 2;
                CLogger.LOG_INFO(ModuleName, @"RemotePrintPDF enabled");
            }

            jsonData.RemotePrint = remotePm.ToString();

            // send monitor dpi scale value here, 0 to not change, 1 to scale to 100%
            if (_envData.IsSRSCapabilityOn(SRS_CAPABILITY.DPI_SCALE))
            {
                // DPI is sent only when the streamer reports the DPI_SCALE capability.
                jsonData.DPI = _envData._Settings.DpiScale;
            }

            // session notification
            uint sessionNote = _envData.apiSrsInfo?.Info?._SessionNotification?.OutputUInt() ?? 0;
#pragma warning disable CA1305
            // Written as uppercase hex without a prefix, so 26 becomes "1A". Any null along the
            // chain gives "0".
            jsonData.SessionNotification = sessionNote.ToString("X");
#pragma warning restore

            return jsonData.ToJsonString();
        }
        #endregion
        #region public methods
        /// <summary>
        /// Returns false with info set to null when either _envData or its apiSrsInfo is missing.
        /// Otherwise returns true with the object _envData holds.
        /// </summary>
        public bool GetStreamerInfo(out StreamerInfo info)
        {
            bool result = false;
            if (_envData != null && _envData.apiSrsInfo != null)
            {
                info = _envData.apiSrsInfo;
                result = true;
            }
            else
            {
                info = null;
            }

            return result;
        }

        /// <summary>
        /// Returns false with setting set to null when no SrsSetting has been stored yet. Otherwise
        /// returns true with the stored _srsSetting.
        /// </summary>
        public bool GetSrsSetting(out SrsSetting setting)
        {
            bool result = false;
            if (_srsSetting != null)
            {
                setting = _srsSetting;
                result = true;
            }
            else
            {
                setting = null;
            }

            return result;
        }
        #endregion
    }
}
