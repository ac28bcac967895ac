/*
 * Runs the authentication handshake for a session over its socket and turns the reply into
 * capability state on _envData. SendAuthCheck handles REMOTE sessions: it builds a LITE_AUTH_JSON
 * message with a hash, resolution option, feature bits and JSON, sends it through
 * SendHandshakeMessage, and decodes the LITE_AUTH_JSON_ACK into _SrsSupportFeature flags. Every
 * other session type is handed to SendMultiSessionAuthCheck, which sends a COMMAND_AUTH whose
 * message type, expected ack type and JSON come from GetMultiSessionAuthInfo. Both paths need
 * _envData and _socket to be set first and report outcomes as ERROR_RESULT values. Both can create
 * and start _ftcTaskMgr once the peer supplies a file session id and a session key.
 */
using System;
using solmetix.Utilities;
using Common = solmetix.Common;
using Iris = solmetix.Iris;
using Log = solmetix.Log;
using JalbeLio = solmetix.JalbeLio;
using Clipboard2 = solmetix.Clipboard2;
using static solmetix.definitions.Consts;
using FTC = solmetix.Sessions.FTC;

namespace solmetix.Sessions
{
    public partial class SessionCtrl : IDisposable, ISessionCtrl, JalbeLio.ISocketManagerListener, IBenchmarkListener, Log.ILogSource, FTC.IFTCSessionInfoProvider, IRemoteOPListener, Clipboard2.IClipboard2Listener
    {
        // RET: Send LITE_AUTH_JSON, Wait LITE_AUTH_ACK
        private Common.ERROR_RESULT SendAuthCheck()
        {
            // Both fields are dereferenced below to build and send the message, so the method
            // stops here with ERROR_SOCKET_INVALID_PARAMETERS before any state is touched.
            if (_envData == null || _socket == null)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Invalid connection parameter.");
                return Common.ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }

            // Only REMOTE sessions use the LITE_AUTH_JSON exchange. Every other MultiSessionType
            // goes to SendMultiSessionAuthCheck in the else branch.
            if (_envData.MultiSessionType == MultiSessionType.REMOTE)
            {
                // Starts as success and is later replaced first by the socket result and then by
                // the ParseAuthAck result. Whatever it holds at the end of this branch is
                // returned.
                var err = Common.ERROR_RESULT.ERROR_SUCCESS;
                var auth = new Iris.LITE_AUTH_JSON() {
                    size = Iris.LITE_AUTH_JSON.SIZE,
                    type = (UInt16)Iris.MSG_TYPE.MSG_TYPE_LITE_AUTH_JSON,
                };
                // Fills the fixed-size sha1_auth array in place, bounded by the array's own
                // length.
                GetSha1Hash(ref auth.sha1_auth, auth.sha1_auth.Length, false);
                auth.signature = 0x243E7A5B;
                // GetResolutionSetting fills using_srv_res and req_video_res by reference. Bit
                // 0x01 of option is set only when it returns true; otherwise option is 0.
                auth.option = (byte)(GetResolutionSetting(ref auth.using_srv_res, ref auth.req_video_res) ? 0x01 : 0x00);
                (auth.cli_feat_must, auth.cli_feat_opt) = GetDefaultFeatureOption();
                auth.dev_id = (UInt16)Iris.DeviceType.Desktop;

                auth.Name = _envData.ClientDeviceName;
                // The JSON is built once, stored in the message and logged at debug level before
                // sending.
                var jsonAuth = PackAuthJsonInfo();
                auth.JSON = jsonAuth;

                Log.CLogger.LOG_DEBUG(ModuleName, "Send remote auth [" + jsonAuth + "]");

                // The buffer is sized from auth.Length. Read then serializes the header, hash,
                // name and JSON into it.
                byte[] bBufferLITE = new byte[auth.Length];
                Array.Clear(bBufferLITE, 0, (int)auth.Length);
                // Read returns the number of bytes written. A short count is only logged; the
                // whole buffer, including any zero tail, is still sent.
                int iRealCpyBytes = auth.Read(bBufferLITE, 0, bBufferLITE.Length);
                if (iRealCpyBytes < bBufferLITE.Length)
                {
                    Log.CLogger.LOG_ERR(ModuleName, "Error while reading LITE_AUTH_JSON, {0}/{1}", iRealCpyBytes, bBufferLITE.Length);
                }
                // SendHandshakeMessage returns the send error and the reply bytes together. The
                // error is checked first, then a null or empty reply is treated as
                // ERROR_AUTH_INVALID_INFO.
                var (err1, ack) = _socket.SendHandshakeMessage(bBufferLITE);
                err = err1;
                var bAck = ack;

                if(err != Common.ERROR_RESULT.ERROR_SUCCESS)
                {
                    Log.CLogger.LOG_ERR(ModuleName, $"Failed to handle handshake message - err:{err}");
                    return err;
                }
                else if (bAck == null || bAck.Length == 0)
                {
                    Log.CLogger.LOG_ERR(ModuleName, "Invalid response data for handsake message.");
                    return Common.ERROR_RESULT.ERROR_AUTH_INVALID_INFO;
                }

                // Handle LITE_AUTH_ACK
                var authAck = new Iris.LITE_AUTH_JSON_ACK();
                // Write deserializes the received bytes into the ack struct, from which type,
                // accept, serv_res, feature bits and JSON are then read.
                authAck.Write(bAck, 0, bAck.Length);
                // Three ack types pass this check: wait permission, reject and accept. A reject
                // still passes, because whether the auth succeeded is decided later by
                // ParseAuthAck and not by this check.
                if (
                        authAck.type != (ushort)Iris.MSG_TYPE.TYPE_AUTH_WAIT_PERMISSION &&
                        authAck.type != (ushort)Iris.MSG_TYPE.TYPE_AUTH_REJECT &&
                        authAck.type != (ushort)Iris.MSG_TYPE.TYPE_AUTH_ACCEPT
                    )
                {
                    Log.CLogger.LOG_ERR(ModuleName, $"[JsonAuth] Invalid message type - type:{authAck.type}");
                    return Common.ERROR_RESULT.ERROR_AUTH_INVALID_ACK_TYPE;
                }

                // serv_res packs width in the high word and height in the low word. For example,
                // 0x07800438 gives width 0x0780 = 1920 and height 0x0438 = 1080.
                _envData._Settings._Resolution.Width = Win32.HiWord(authAck.serv_res);
                _envData._Settings._Resolution.Height = Win32.LoWord(authAck.serv_res);

                // Each capability is one bit of the ack's feature option field. These flags are
                // written for all three accepted ack types, before the accept or reject outcome is
                // known.
                _envData._SrsSupportFeature.EnableAVSync = authAck.IsFeatureOptionOn((UInt32)Iris.RemoteAuthAckFeatureOption.SUPPORT_AV_SYNC);
                Log.CLogger.LOG_INFO(ModuleName, $"  support AV sync : {_envData._SrsSupportFeature.EnableAVSync}");

                _envData._SrsSupportFeature.DynamicResolution = authAck.IsFeatureOptionOn((UInt32)Iris.RemoteAuthAckFeatureOption.SUPPORT_DYNAMIC_RESOLUTION);
                Log.CLogger.LOG_INFO(ModuleName, $"  support dynamic resolution: {_envData._SrsSupportFeature.DynamicResolution}");

                _envData._SrsSupportFeature.SupportClipboard = authAck.IsFeatureOptionOn((UInt32)Iris.RemoteAuthAckFeatureOption.SUPPORT_CLIPBOARD_SYNC);
                Log.CLogger.LOG_INFO(ModuleName, $"  support clipboard: {_envData._SrsSupportFeature.SupportClipboard}");

                _envData._SrsSupportFeature.SupportChat = authAck.IsFeatureOptionOn((uint)Iris.RemoteAuthAckFeatureOption.SUPPORT_CHAT);
                Log.CLogger.LOG_INFO(ModuleName, $"  support chat: {_envData._SrsSupportFeature.SupportChat}");

                _envData._SrsSupportFeature.ReqPermissionExt = authAck.IsFeatureOptionOn((uint)Iris.RemoteAuthAckFeatureOption.NEED_PERMISTION_EXT);
                Log.CLogger.LOG_INFO(ModuleName, $"  Request permission extending: {_envData._SrsSupportFeature.ReqPermissionExt}");

                _envData._SrsSupportFeature.FileTransfer2 = authAck.IsFeatureOptionOn((uint)Iris.RemoteAuthAckFeatureOption.SUPPORT_FILE_TRANSFER_V2);
                Log.CLogger.LOG_INFO(ModuleName, $"  file transfer 2: {_envData._SrsSupportFeature.FileTransfer2}");

                _envData._SrsSupportFeature.RemotePrint = authAck.IsFeatureOptionOn((uint)Iris.RemoteAuthAckFeatureOption.SUPPORT_REMOTE_PRINT);
                Log.CLogger.LOG_INFO(ModuleName, $"  Remote print: {_envData._SrsSupportFeature.RemotePrint}");

                // Unlike the boolean flags, FileManagerSupport is a numeric value: 0x4 when the
                // SUPPORT_FILE bit is on, otherwise 0.
                _envData._SrsSupportFeature.FileManagerSupport = (uint)(authAck.IsFeatureOptionOn((uint)Iris.RemoteAuthAckFeatureOption.SUPPORT_FILE) ? 0x4 : 0x0);
                Log.CLogger.LOG_INFO(ModuleName, $"  file transfer: {_envData._SrsSupportFeature.FileManagerSupport}");

                _envData._SrsSupportFeature.SupprotVoiceCall = authAck.IsFeatureOptionOn((uint)Iris.RemoteAuthAckFeatureOption.SUPPORT_VOICE_CALL);
                Log.CLogger.LOG_INFO(ModuleName, $"  support voice call : {_envData._SrsSupportFeature.SupprotVoiceCall}");

                // Stays -1 unless the wait-permission branch parses an encoder profile, so the
                // closing log prints -1 for the other ack types.
                int iEncoderProfile = -1;
                // Only this ack type has its JSON decoded into display, file, USB, feature-op and
                // AR details. The other two types go straight to ParseAuthAck in the else branch.
                if (authAck.type == (UInt16)Iris.MSG_TYPE.TYPE_AUTH_WAIT_PERMISSION)
                {
                    Log.CLogger.LOG_DEBUG(ModuleName, "Remote auth ack info [" + authAck.JSON + "]");
                    var jsonAuthAck = new JalbeLio.RemoteAuthAckInfoJson(authAck.JSON);
                    // A null Message is passed as an empty string. The checks below run in order:
                    // a wait-permission result returns before JSON validity is checked, so it is
                    // reported even when the JSON is invalid.
                    err = ParseAuthAck(authAck.accept, authAck.JSON, jsonAuthAck.Error, jsonAuthAck.Message ?? "");
                    if (err == Common.ERROR_RESULT.ERROR_AUTH_WAIT_PERMISSION)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, "Waiting for request permission");
                        return err;
                    }
                    else if (!jsonAuthAck.IsDataValid)
                    {
                        Log.CLogger.LOG_ERR(ModuleName, "Invalid command auth ack json info");
                        return Common.ERROR_RESULT.ERROR_AUTH_INVALID_INFO;
                    }
                    else if (err != Common.ERROR_RESULT.ERROR_SUCCESS)
                    {
                        Log.CLogger.LOG_ERR(ModuleName, $"Remote auth rejected - reason:{err}");
                        return err;
                    }

                    // Missing values fall back to default, which is 0 for numeric types.
                    _envData._ActiveDispID = jsonAuthAck.ActiveDisplayID ?? default;
                    _envData._MMDisplayCount = jsonAuthAck.DisplayCount ?? default;

                    // Each JSON capability is on only when its value equals 1. Any other value
                    // turns it off.
                    _envData._SrsSupportFeature.SupportFile64 = jsonAuthAck.File64 == 1;
                    Log.CLogger.LOG_INFO(ModuleName, $"  support file64 : {_envData._SrsSupportFeature.SupportFile64}");

                    _envData._SrsSupportFeature.MultiVideoStream = jsonAuthAck.MultiVideoStream == 1;
                    Log.CLogger.LOG_INFO(ModuleName, $"  support multi video stream : {_envData._SrsSupportFeature.MultiVideoStream}");

                    _envData._SrsSupportFeature.MultiVideoType = jsonAuthAck.MultiVideoType == 1;
                    Log.CLogger.LOG_INFO(ModuleName, $"  support multi video type : {_envData._SrsSupportFeature.MultiVideoType}");

                    _envData._SrsSupportFeature.SupportFileCP = jsonAuthAck.FileCP == 1;
                    Log.CLogger.LOG_INFO(ModuleName, $"  support file cp : {_envData._SrsSupportFeature.SupportFileCP}");

                    _envData._SrsSupportFeature.SupportFileDrag = jsonAuthAck.FileDrag == 1;
                    Log.CLogger.LOG_INFO(ModuleName, $"  support file drag : {_envData._SrsSupportFeature.SupportFileDrag}");

                    // KbdInput2 is consulted only when the local KeyboardInput2 setting is on.
                    // Otherwise SupportKeyboardMapping2 keeps whatever value it already had.
                    if (_envData._Settings.KeyboardInput2)
                    {
                        _envData._SrsSupportFeature.SupportKeyboardMapping2 = jsonAuthAck.KbdInput2 == 1;
                    }
                    Log.CLogger.LOG_INFO(ModuleName, " support kb mapping2:{0}", _envData._SrsSupportFeature.SupportKeyboardMapping2);

                    _envData._SrsSupportFeature.PerformanceCfg = jsonAuthAck.PpConfig ?? default;
                    // Convert.ToInt32 turns a null value into 0. The result is used only in the
                    // closing log line.
                    iEncoderProfile = Convert.ToInt32(jsonAuthAck.EncoderProfile);

                    _envData._Credential.PermissionToken = jsonAuthAck.PermissionToken ?? "";
                    // FeatureOp must be stored before the IsFeatureOpOn calls below, because they
                    // test bits of this stored string.
                    _envData._SrsSupportFeature.FeatureOp = jsonAuthAck.FeatureOp ?? "";
                    Log.CLogger.LOG_INFO(ModuleName, " featureOp={0}", _envData._SrsSupportFeature.FeatureOp);

                    _envData._SrsSupportFeature.IsSupportPenMode = jsonAuthAck.PenMode;
                    Log.CLogger.LOG_INFO(ModuleName, " remote stylus:{0}", _envData._SrsSupportFeature.IsSupportPenMode);
                    // The privilege state is stored for every ack of this type but is logged only
                    // when SrsType is SosByApiProgram.
                    _envData.SOSPrivilegeStateSystem = jsonAuthAck.SosPrivilegeState;
                    if (_envData.SrsType == (int)SRS_TYPE.SosByApiProgram)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, " sos privilege by SRS:{0} state P:{1} A:??", _envData.IsSOSType(Common.SosConnectType.AsAdminOscBySrs), _envData.SOSPrivilegeStateSystem);
                    }

                    _envData._SrsSupportFeature.SupportRemoteUSB = jsonAuthAck.RemoteUSB;
                    Log.CLogger.LOG_INFO(ModuleName, " support remote USB: {0}, usbOp:{1}", _envData._SrsSupportFeature.SupportRemoteUSB, jsonAuthAck.USBOp);

                    // V2 is on only when USBOp equals 2. Any other value leaves it off even when
                    // RemoteUSB is on.
                    _envData._SrsSupportFeature.SupportRemoteUSBV2 = jsonAuthAck.USBOp == 2;
                    Log.CLogger.LOG_INFO(ModuleName, " support remote USB V2: {0}", _envData._SrsSupportFeature.SupportRemoteUSBV2);

                    _envData._SrsSupportFeature.SupportAudioQuality = _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.AUDIO2);
                    Log.CLogger.LOG_INFO(ModuleName, " support audio quality: {0}", _envData._SrsSupportFeature.SupportAudioQuality);

                    Log.CLogger.LOG_INFO(ModuleName, " support view only annotation: {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.ANNOTATION));

                    Log.CLogger.LOG_INFO(ModuleName, " support FTC send block with Pkg : {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.FILE_TRANSFER_SEND_BLOCK_DATA_FILE_REQUEST));

                    _envData._SrsSupportFeature.SupportVideoPerformanceLog = _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.VIDEO_PERFORMANCE_LOG);
                    Log.CLogger.LOG_INFO(ModuleName, " support video performance log: {0}", _envData._SrsSupportFeature.SupportVideoPerformanceLog);

                    // These RDP checks only write log lines and change no state. A null apiSrsInfo
                    // counts as not RDP pass-through.
                    if (_envData.apiSrsInfo?.IsRDPPassThroughType ?? false)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, " support RDP file transfer : {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_FILE_TRANSFER));
                        Log.CLogger.LOG_INFO(ModuleName, " support RDP TMM: {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_MULTI_MONITOR));
                        Log.CLogger.LOG_INFO(ModuleName, " support RDP adaptive resolution: {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_DYNAMIC_RESOLUTION));
                    }

                    _envData._SrsSupportFeature.SupportClipboard2 = _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.CLIPBOARD2);
                    Log.CLogger.LOG_INFO(ModuleName, " support clipboard2: {0}", _envData._SrsSupportFeature.SupportClipboard2);

                    // FeatureAr is stored for all peers, but its AR bits are logged only for AR
                    // SOS sessions.
                    _envData._SrsSupportFeature.FeatureAr = jsonAuthAck.FeatureAR ?? "";
                    if (_envData.IsARSOS)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, " support ar select :{0}", _envData._SrsSupportFeature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.SELECT));
                        Log.CLogger.LOG_INFO(ModuleName, " support ar flashlight :{0}", _envData._SrsSupportFeature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.FLASHLIGHT));
                        Log.CLogger.LOG_INFO(ModuleName, " support ar pause :{0}", _envData._SrsSupportFeature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.PAUSE));
                        Log.CLogger.LOG_INFO(ModuleName, " support ar ellipse :{0}", _envData._SrsSupportFeature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.OBJECT_ELLIPSE));
                        Log.CLogger.LOG_INFO(ModuleName, " support ar text :{0}", _envData._SrsSupportFeature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.OBJECT_TEXT));
                    }
                    Log.CLogger.LOG_INFO(ModuleName, $"Support multi video stream : {_envData._SrsSupportFeature.MultiVideoStream}, count :{_envData._MMDisplayCount}, act id : {_envData._ActiveDispID}");
                    Log.CLogger.LOG_INFO(ModuleName, " support SRS-A light up : {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.ANDROID_LIGHT_UP));
                    Log.CLogger.LOG_INFO(ModuleName, " support displaying hidden files: {0}", _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.HIDDEN_FILES));

                    // File transfer needs both a file session id and a session key from the JSON,
                    // plus the FileTransfer2 bit from the binary feature option. If any of these
                    // is missing, no _ftcTaskMgr is created on this path.
                    var fileSessionId = jsonAuthAck.FileSessionID ?? "";
                    var sessionKey = jsonAuthAck.SessionKey ?? "";
                    if (string.IsNullOrEmpty(sessionKey) || string.IsNullOrEmpty(fileSessionId))
                    {
                        Log.CLogger.LOG_INFO(ModuleName, "SRS not support FTC");
                    }
                    else if (!_envData._SrsSupportFeature.FileTransfer2)
                    {
                        Log.CLogger.LOG_INFO(ModuleName, "SRS not support file transfer, disbale remote session FTC");
                    }
                    else
                    {
                        // The manager receives this object as its session info provider.
                        // EnableFirstDataPacket is set before StartManager is called.
                        _ftcTaskMgr = new FTC.FTCTaskMgr(fileSessionId, sessionKey, _envData._ConnectInfo, this, _envData.apiSrsInfo?.Name, _envData.apiSrsInfo?.Key);
                        _ftcTaskMgr.EnableFirstDataPacket = _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.FILE_TRANSFER_SEND_BLOCK_DATA_FILE_REQUEST);
                        _ftcTaskMgr.StartManager();
                        Log.CLogger.LOG_INFO(ModuleName, "FTC start++");

                        if (_envData._SrsSupportFeature.SupportClipboard2)
                        {
                            // The clipboard2 remote operation is created only when the CLIPBOARD2
                            // feature op bit is on. The USB operation below is created whenever
                            // FTC starts, whatever SupportRemoteUSB says.
                            CreateRemoteOP(REMOTEOP_TYPE.CLIPBOARD2_OP, fileSessionId, sessionKey);
                        }

                        CreateRemoteOP(REMOTEOP_TYPE.USB_OP, fileSessionId, sessionKey);
                    }
                }
                else
                {
                    Log.CLogger.LOG_DEBUG(ModuleName, "Remote auth ack type:0x{0:X2}", authAck.type);

                    // For reject and accept acks there is no JSON error code or message, so null
                    // and an empty string are passed. Any non-success result is returned at once.
                    err = ParseAuthAck(authAck.accept, authAck.JSON, default(int?), "");
                    if (err != Common.ERROR_RESULT.ERROR_SUCCESS)
                    {
                        Log.CLogger.LOG_ERR(ModuleName, "Remote auth rejected - reason:{0}", err);
                        return err;
                    }
                }


                // These logs run on every successful remote path. For non-wait acks,
                // PerformanceCfg was not assigned here, so they show whatever value it held
                // before.
                Log.CLogger.LOG_INFO(ModuleName, $"  support PP hw dll : {_envData._SrsSupportFeature.IsPerformanceCfgOn(Iris.PerformanceConfig.HW_DLL)}");
                Log.CLogger.LOG_INFO(ModuleName, $"  support PP h265 : {_envData._SrsSupportFeature.IsPerformanceCfgOn(Iris.PerformanceConfig.H265)}");
                Log.CLogger.LOG_INFO(ModuleName, $"  support pp file : {iEncoderProfile}");

                // The server version spans two 32-bit fields. Each is split into high and low
                // words and printed as four dotted parts, followed by the resolution decoded
                // above.
                Log.CLogger.LOG_INFO(ModuleName, $"SRS : {Win32.HiWord(authAck.serv_ver_ms)}.{Win32.LoWord(authAck.serv_ver_ms)}.{Win32.HiWord(authAck.serv_ver_ls)}.{Win32.LoWord(authAck.serv_ver_ls)} ({_envData._Settings._Resolution.Width}x{_envData._Settings._Resolution.Height})]");

                // Reaching this line means ParseAuthAck returned ERROR_SUCCESS.
                return err;
            } else
            {
                return SendMultiSessionAuthCheck();
            }
        }

        /// <summary>
        /// Handshake for all non-REMOTE session types: it sends a COMMAND_AUTH carrying only the
        /// hash and a JSON body, then validates the reply against the expected ack type.
        /// </summary>
        private Common.ERROR_RESULT SendMultiSessionAuthCheck()
        {
            if (_envData == null || _socket == null)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Invalid connection parameter.");
                return Common.ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }

            // REMOTE sessions belong to the LITE_AUTH_JSON path, so they are refused here with
            // ERROR_AUTH_INVALID_INFO.
            if (_envData.MultiSessionType == MultiSessionType.REMOTE)
            {
                return Common.ERROR_RESULT.ERROR_AUTH_INVALID_INFO;
            }

            var err = Common.ERROR_RESULT.ERROR_SUCCESS;
            // Supplies the message type to send, the ack type to expect and the JSON body, all
            // chosen by MultiSessionType.
            var (auth_type, ack_type, authInfo) = GetMultiSessionAuthInfo();

            var auth = new Iris.COMMAND_AUTH()
            {
                size = Iris.COMMAND_AUTH.SIZE,
                type = (UInt16)auth_type,
            };
            GetSha1Hash(ref auth.sha1_auth, auth.sha1_auth.Length, false);
            auth.JSON = authInfo;

            Log.CLogger.LOG_DEBUG(ModuleName, "Send {0} auth [{1}]", _envData.MultiSessionType, auth.JSON);

            byte[] bBufferCMD = new byte[auth.Length];
            Array.Clear(bBufferCMD, 0, (int)auth.Length);
            // As on the remote path, a short serialization is only logged, and the full buffer is
            // still sent.
            int iRealCpyBytes = auth.Read(bBufferCMD, 0, bBufferCMD.Length);

            if (iRealCpyBytes < bBufferCMD.Length)
            {
                Log.CLogger.LOG_ERR(ModuleName, " invalid cmd auth length {0}/{1}", iRealCpyBytes, bBufferCMD.Length);
            }

            // Same reply handling as the remote path: a send error is returned as is, and a null
            // or empty reply becomes ERROR_AUTH_INVALID_INFO.
            var (err1, ack) = _socket.SendHandshakeMessage(bBufferCMD);
            err = err1;
            byte[] bAck = ack;

            if (err != Common.ERROR_RESULT.ERROR_SUCCESS)
            {
                Log.CLogger.LOG_ERR(ModuleName, $"Failed to handle handshake message - err:{err}");
                return err;
            }
            else if (bAck == null || bAck.Length == 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Invalid response data for handsake message.");
                return Common.ERROR_RESULT.ERROR_AUTH_INVALID_INFO;
            }

            // Handle COMMAND_AUTH_ACK
            var authAck = new Iris.COMMAND_AUTH_ACK();
            authAck.Write(bAck, 0, bAck.Length);
            Log.CLogger.LOG_DEBUG(ModuleName, "MultiSession auth ack json:{0}", authAck.JSON);
            // Unlike the remote path, the accept result is evaluated before the ack type is
            // checked. A rejection is therefore returned even when the reply type is also wrong.
            err = ParseAuthAck(authAck.accept, authAck.JSON, null, "");
            if (err != Common.ERROR_RESULT.ERROR_SUCCESS)
            {
                return err;
            }

            // The reply type must equal the one from GetMultiSessionAuthInfo. For example, a CHAT
            // session sending MSG_TYPE_CHAT_AUTH must receive MSG_TYPE_CHAT_AUTH_ACK.
            if (authAck.type != (ushort)ack_type)
            {
                Log.CLogger.LOG_ERR(ModuleName, $"[JsonAuth][{_envData.MultiSessionType}] Invalid message type - type:{authAck.type}");
                return Common.ERROR_RESULT.ERROR_AUTH_INVALID_ACK_TYPE;
            }
            else
            {
                Log.CLogger.LOG_DEBUG(ModuleName, "off-session auth ack:{0}", authAck.JSON);
                // Only FILE and SFTP sessions start file transfer. CHAT, CMPT and DIAG return
                // success here without changing any state.
                if (_envData.MultiSessionType == MultiSessionType.FILE || _envData.MultiSessionType == MultiSessionType.SFTP)
                {
                    var ackInfo = new JalbeLio.RemoteAuthAckInfoJson(authAck.JSON);
                    // The feature-op string is parsed once into BitFlags for local checks and also
                    // stored on _envData for later readers.
                    var op = new BitFlags(ackInfo.FeatureOp ?? "");
                    _envData._SrsSupportFeature.FeatureOp = ackInfo.FeatureOp ?? "";
                    var fileSessionid = ackInfo.FileSessionID ?? "";
                    var sessionKey = ackInfo.SessionKey ?? "";
                    // Unlike the remote path, the manager is created and started even when the id
                    // or key is empty.
                    _ftcTaskMgr = new FTC.FTCTaskMgr(fileSessionid, sessionKey, _envData._ConnectInfo, this, _envData.apiSrsInfo?.Name, _envData.apiSrsInfo?.Key);
                    _ftcTaskMgr.EnableFirstDataPacket = op.IsFlagOn((uint)SRC_JSON_AUTH_FEATURE_OP.FILE_TRANSFER_SEND_BLOCK_DATA_FILE_REQUEST);
                    _ftcTaskMgr.StartManager();

                    // The hidden-files flag is applied only when a file manager already exists.
                    if (_fileManager != null)
                    {
                        _fileManager.SupportRemoteHiddenFiles = op.IsFlagOn((uint)SRC_JSON_AUTH_FEATURE_OP.HIDDEN_FILES);
                    }
                }
            }
            return err;
        }

        /// <summary>
        /// Maps the session type to its message pair and builds the JSON body. Types not handled by
        /// the switch keep the COMMAND_AUTH and COMMAND_AUTH_ACK defaults. Derived classes can
        /// override this method.
        /// </summary>
        protected virtual (Iris.MSG_TYPE auth_type, Iris.MSG_TYPE ack_type, string authInfo) GetMultiSessionAuthInfo()
        {
            Iris.MSG_TYPE auth_type = Iris.MSG_TYPE.MSG_TYPE_COMMAND_AUTH;
            Iris.MSG_TYPE ack_type = Iris.MSG_TYPE.MSG_TYPE_COMMAND_AUTH_ACK;
            bool needOSCredentials = false;
            bool needFeatureOp = false;
            switch (_envData.MultiSessionType)
            {
                case MultiSessionType.CHAT:
                    auth_type = Iris.MSG_TYPE.MSG_TYPE_CHAT_AUTH;
                    ack_type = Iris.MSG_TYPE.MSG_TYPE_CHAT_AUTH_ACK;
                    needFeatureOp = true;
                    break;

                case MultiSessionType.FILE:
                    auth_type = Iris.MSG_TYPE.MSG_TYPE_FILE_AUTH;
                    ack_type = Iris.MSG_TYPE.MSG_TYPE_FILE_AUTH_ACK;
                    needOSCredentials = true;
                    needFeatureOp = true;
                    break;

                // CMPT uses its own message pair but asks for the same OS credentials and feature
                // JSON as FILE.
                case MultiSessionType.CMPT:
                    auth_type = Iris.MSG_TYPE.MSG_TYPE_CMPT_AUTH;
                    ack_type = Iris.MSG_TYPE.MSG_TYPE_CMPT_AUTH_ACK;
                    needOSCredentials = true;
                    needFeatureOp = true;
                    break;

                // DIAG sends neither OS credentials nor feature JSON.
                case MultiSessionType.DIAG:
                    auth_type = Iris.MSG_TYPE.MSG_TYPE_DIAG_AUTH;
                    ack_type = Iris.MSG_TYPE.MSG_TYPE_DIAG_AUTH_ACK;

                    break;
                // SFTP reuses the FILE message pair but sends neither OS credentials nor feature
                // JSON.
                case MultiSessionType.SFTP:
                    auth_type = Iris.MSG_TYPE.MSG_TYPE_FILE_AUTH ;
                    ack_type = Iris.MSG_TYPE.MSG_TYPE_FILE_AUTH_ACK;
                    break;
            }

            // Feature JSON is requested from _offSessionListener only for CHAT, FILE and CMPT.
            // With no listener, null is passed; other types pass an empty string. SkipOSC is "0"
            // without apiSrsInfo; otherwise IsSkipOSC decides it from TwoFAVerified.
            var ad = new JalbeLio.RemoteAuthInfoJson(needFeatureOp ? _offSessionListener?.OnGetFeatureJsonAuthInfo() : "",true)
            {
                Version = _envData.AppVersion,
                UUID = _envData.DeviceUUID,
                DeviceName = _envData.DeviceName,
                DisplayName = _envData.TeamDisplayName,
                SPID = _envData.Account,
                DeviceType = 5,
                SkipOSC = _envData.apiSrsInfo == null ? "0" : _envData.apiSrsInfo.IsSkipOSC(_envData._Credential.TwoFAVerified) ? "1" : "0"
            };

            // OS credentials are added only for FILE and CMPT. Account, Password and Domain must
            // be non-null, since their Length is read directly.
            if (needOSCredentials)
            {
                // An empty account leaves OsAcct unset, while an empty password or domain is sent
                // explicitly as an empty string.
                if (_envData._Credential.OSCredential.Account.Length > 0)
                {
                    ad.OsAcct = _envData._Credential.OSCredential.Account;
                }

                if (_envData._Credential.OSCredential.Password.Length > 0)
                {
                    ad.OsPwd = _envData._Credential.OSCredential.Password;
                }
                else
                {
                    ad.OsPwd = "";
                }

                if (_envData._Credential.OSCredential.Domain.Length > 0)
                {
                    ad.OsDomain = _envData._Credential.OSCredential.Domain;
                }
                else
                {
                    ad.OsDomain = "";
                }
               
            }
            // The JSON is serialized here and returned together with the chosen message pair.
            return (auth_type, ack_type, ad.ToJsonString());

        }
    }
}
