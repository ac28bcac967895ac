/*
 * Decides which session features are on, exposes snapshots of session state, and sends and
 * receives the media and file-transfer traffic that rides on the session socket. InitFeature
 * combines backend capabilities with aggregate permissions to decide file manager,
 * clipboard-as-keystroke, directional transfer and remote control settings. Incoming command
 * messages are routed to the Handle methods, which update the shared _envData and notify
 * _listener. File manager creation and file-status changes both run under _fileManagerLock, so
 * they never interleave. Camera data goes over the USB remote-op channel, microphone and voice
 * data go as TLV packets, and connect timings and feature flags are reported through the Kibana
 * helper.
 */
using Microsoft.Win32;
using Microsoft.Web.WebView2.Wpf;
using System;
using System.IO;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions.FTC;
using solmetix.Sessions.Kibana;
using solmetix.JalbeLio;
using solmetix.SRRemoteOP;
using solmetix.Utilities;
using CommunityToolkit.Mvvm.Input;
using System.Windows.Forms;
using System.Linq;
using System.Management;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Sessions.Info;
using static solmetix.Iris.ClientRequest.WParam;
using static System.Windows.Forms.AxHost;
using FeatureReport = solmetix.Sessions.Kibana.FeatureReport;
using System.Collections.Concurrent;
using Microsoft.Extensions.DependencyInjection;

#pragma warning disable IDE0060
#pragma warning disable IDE1006

namespace solmetix.Sessions
{
    using ServerKey = System.ValueTuple<string, string, ushort>;

    public partial class SessionCtrl : IDisposable, ISessionCtrl, ISocketManagerListener, IBenchmarkListener, ILogSource, FTC.IFTCSessionInfoProvider, IRemoteOPListener, Clipboard2.IClipboard2Listener
    {
        private void InitFeature()
        {
            // Sessions of type "file" skip the permission checks and build the file manager from
            // whatever FileManagerSupport already holds.
            if (_envData.MultiSessionType == "file")
            {
                // This is the same lock HandleFMStatus takes, so creating the manager cannot
                // overlap a status message that changes FileManagerSupport.
                lock (_fileManagerLock)
                {
                    InitFileMgr(_envData._SrsSupportFeature.FileManagerSupport);
                }
            }
            else
            {
                // handle permisison first then file transfer permission control
                if (IsBECapabilityOn(SRC_CAPABILITY.AGGREGATION_SESSION_PERMISSION))
                {
                    // Clearing FileManagerSupport before InitFileMgr makes InitFileMgr skip
                    // creation, because it only builds a manager when the value is 1. The cleared
                    // value also stays in _envData for later status comparisons.
                    if (!IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER))
                    {
                        _envData._SrsSupportFeature.FileManagerSupport = 0;
                    }

                    lock (_fileManagerLock)
                    {
                        InitFileMgr(_envData._SrsSupportFeature.FileManagerSupport);
                    }

                    // Pasting the clipboard as keystrokes follows the KEYSTROKES permission when
                    // aggregate permissions apply; otherwise it is always enabled (see the else
                    // branch).
                    if (IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.KEYSTROKES))
                    {
                        this._EnablePastClipboardAsKeyStroke = true;
                    }
                    else
                    {
                        this._EnablePastClipboardAsKeyStroke = false;
                    }

                    // The upstream and downstream bits are OR-ed into
                    // AggregateFileTransferControl, so bits set earlier are kept. The listener
                    // then receives the combined value, for example 3 when both directions are
                    // granted and Upstream and Downstream are the 1 and 2 bits.
                    // HandleFileTransferControlMsg later overwrites the whole value instead of
                    // OR-ing.
                    if (IsBECapabilityOn(SRC_CAPABILITY.DIRECTIONAL_FILE))
                    {
                        if (IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_UPSTREAM))
                        {
                            _envData.AggregateFileTransferControl |= AggregatePermissionDirectional.Upstream;
                        }
                        if (IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_DOWNSTREAM))
                        {
                            _envData.AggregateFileTransferControl |= AggregatePermissionDirectional.Downstream;
                        }
                        _listener?.OnSessionEvent(SESSION_EVENT.EVENT_FILE_TRANSFER_CONTROL, (int)_envData.AggregateFileTransferControl);
                    }
                }
                else
                {
                    this._EnablePastClipboardAsKeyStroke = true;
                }

                // RC
                if (IsBECapabilityOn(SRC_CAPABILITY.REMOTE_CONTROL))
                {
                    // If the backend lacks the REMOTE_CONTROL capability, EnableRemoteControl is
                    // not touched here. Without the permission, AR devices on iOS or Android are
                    // still given remote control, and every other device type is refused.
                    if (IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.REMOTE_CONTROL))
                    {
                        this.EnableRemoteControl = true;
                    }
                    else
                    {
                        if (_envData.apiSrsInfo?.Info?.Extra_Info?.OS == Iris.DEV_TYPE.DEV_TYPE_IOS_AR ||
                            _envData.apiSrsInfo?.Info?.Extra_Info?.OS == Iris.DEV_TYPE.DEV_TYPE_ANDROID_AR)
                        {
                            this.EnableRemoteControl = true;
                        }
                        else
                        {
                            this.EnableRemoteControl = false;
                        }
                    }
                }
            }
        }

        public bool? IsSOSPrivilegeStateSystem()
        {
            // Maps the stored tri-state: -1 means unknown (null), 1 means true, and 0 or any other
            // value means false.
            return _envData.SOSPrivilegeStateSystem switch
            {
                -1 => null,
                1 => true,
                0 => false,
                _ => false
            };
        }

        public bool GetSrsSupportFeature(out SessionEnvData.SrsSupportFeature feature)
        {
            bool retval = false;
            // The caller gets the live feature object, not a copy, so changes it makes are seen by
            // the session.
            if (_envData?._SrsSupportFeature != null)
            {
                feature = _envData._SrsSupportFeature;
                retval = true;
            }
            else
            {
                feature = null;
            }
            return retval;
        }

        public bool GetMultiMonitorInfo(out MultiMonitorInfo mmi)
        {
            bool retval = false;
            if (_multiMonitorInfo != null)
            {
                // Builds a new MultiMonitorInfo from the JSON of the stored one, so the caller
                // never holds the session's own instance.
                mmi = new MultiMonitorInfo(_multiMonitorInfo.ToJsonString());
                retval = true;
            }
            else
            {
                mmi = null;
            }
            return retval;
        }

        public bool GetTerminalSessionInfo(out TerminalSessionList tsl)
        {
            bool retval = false;
            if (_terminalSessionList != null)
            {
                // Like GetMultiMonitorInfo, this returns an instance rebuilt from JSON instead of
                // the stored list.
                tsl = new TerminalSessionList(_terminalSessionList.ToJsonString());
                retval = true;
            }
            else
            {
                tsl = null;
            }
            return retval;
        }

        public Common.SessionPPConnectionType GetConnectionType()
        {
            // Stays UNKNOWN when the socket is missing, disconnected, or GetConnType does not
            // return OK, which maps to SessionPPConnectionType.Unknown below.
            JalbeLio.CONN_TYPE connType = JalbeLio.CONN_TYPE.UNKNOWN;
            if (_socket?.Connected == true)
            {
                JalbeLio.CONN_TYPE type = JalbeLio.CONN_TYPE.UNKNOWN;
                if (_socket?.GetConnType(out type) == JalbeLio.RESULT.OK)
                    connType = type;
            }
            SessionPPConnectionType sessionConnType = SessionPPConnectionType.Unknown;
            // Groups the transport types. Direct TCP (plain, SSL, SSL websocket) maps to Lan;
            // relay bridge and tunnel map to Relay; relay websocket maps to WssRelay; every UDP
            // type (TURN, STUN, direct) maps to Quic.
            switch (connType)
            {
                case JalbeLio.CONN_TYPE.TCP_LAN:
                case JalbeLio.CONN_TYPE.TCP_SSL_LAN:
                case JalbeLio.CONN_TYPE.TCP_SSL_LAN_WEBSOCKET:
                    {
                        sessionConnType = SessionPPConnectionType.Lan;
                    }
                    break;
                case JalbeLio.CONN_TYPE.TCP_RELAY_BRIDGE:
                case JalbeLio.CONN_TYPE.TCP_RELAY_TUNNEL:
                    {
                        sessionConnType = SessionPPConnectionType.Relay;
                    }
                    break;
                case JalbeLio.CONN_TYPE.TCP_RELAY_WEBSOCKET:
                    {
                        sessionConnType = SessionPPConnectionType.WssRelay;
                    }
                    break;
                case JalbeLio.CONN_TYPE.UDP_TURN:
                case JalbeLio.CONN_TYPE.UDP_STUN:
                case JalbeLio.CONN_TYPE.UDP_DIRECT:
                    {
                        sessionConnType = SessionPPConnectionType.Quic;
                    }
                    break;
                default:
                    {
                        sessionConnType = SessionPPConnectionType.Unknown;
                    }
                    break;
            }
            return sessionConnType;
        }

        private void HandleRemoteMicStatus(IRISCommand.MICROPHONE_STATUS status)
        {
            CLogger.LOG_INFO(ModuleName, string.Format("Command CMD_DESKTOP_TYPE_MICROPHONE_STATUS : {0}", status));
            // Unlike most listener calls in this class, this one is not null-conditional, so
            // _listener must be set before a microphone status command arrives.
            _listener.OnRemoteMicStatus(status);
        }

        public ERROR_RESULT EnableRemoteMic()
        {
            // Sends the INIT status with lparam 0 as a command message; the remote answers with
            // its own status, which HandleRemoteMicStatus receives.
            var result = SendCommandMessage(IRISCommand.CMD_DESKTOP_TYPE_MICROPHONE_STATUS, (uint)IRISCommand.MICROPHONE_STATUS.INIT, 0);
            CLogger.LOG_INFO(ModuleName, $"Send init remote mic {result}");
            return result;
        }

        public void SendRemoteMic(nint data, uint len)
        {
            if (_socket == null) return;
            // Copies len bytes from the native buffer into a managed array before sending. The
            // (int) cast means len must stay within int range.
            byte[] rawData = new byte[len];
            Marshal.Copy(data, rawData, 0, (int)len);

            uint checksum = 0;
            // checksum starts at 0 and is passed by reference, so SendTlv can write a value back;
            // that value is not used here.
            _socket.SendTlv(JalbeLio.TLV_TYPE.TLV_TYPE_MICROPHONE, rawData, ref checksum, (ushort)0xFFFF);
        }

        private void HandleRemoteCameraMsg(CommandMsg msg)
        {
            if (msg == null)
            {
                CLogger.LOG_ERR(ModuleName, $"[RCam] null cmd msg, why?");
                return;
            }

            // Forwards wparam and lparam unchanged; the listener interprets the camera status.
            _listener?.OnRemoteCameraStatus(msg.wparam, msg.lparam);
        }

        public bool SendRemoteCameraInit(System.Drawing.Size sizeOutput)
        {
            // The init request announces the output size and a fixed 30 frames per second. For
            // example, a 1280x720 size produces
            // {"request":"cameraInit","width":1280,"height":720,"FPS":30}.
            var initCmdDict = new JsonObject()
            {
                ["request"] = "cameraInit",
                ["width"] = sizeOutput.Width,
                ["height"] = sizeOutput.Height,
                ["FPS"] = 30,
            };

            string initCmd = initCmdDict.ToJsonString();

            // Starts as ERROR_INITIALIZED, so when the USB remote-op channel is not alive, nothing
            // is sent and the method returns false with that code logged.
            var retVal = JalbeLio.RESULT.ERROR_INITIALIZED;
            if (IsRemoteOpAlive(REMOTEOP_TYPE.USB_OP))
            {
                retVal = _socketRemoteUsbOP.SendUsbData(Encoding.UTF8.GetBytes(initCmd), null);
            }

            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})][RCam] Send init command. Error:{(int)retVal}");
            return retVal == JalbeLio.RESULT.OK;
        }

        public bool SendRemoteCameraData(byte[] data, long captorStartTime, long encodeStartTime, int qp)
        {
            // Environment.TickCount is the millisecond count since system start as an int. It
            // wraps to negative after about 24.9 days, so the receiver should compare values only
            // as differences.
            int ts = Environment.TickCount; // in ms
            var dataCmdDict = new JsonObject()
            {
                ["request"] = "cameraData",
                ["timeStamp"] = ts,
            };

            string dataCmd = dataCmdDict.ToJsonString();

            var retVal = JalbeLio.RESULT.ERROR_INITIALIZED;
            if (IsRemoteOpAlive(REMOTEOP_TYPE.USB_OP))
            {
                // The JSON header and the encoded frame bytes are handed over together in one
                // SendUsbData call.
                retVal = _socketRemoteUsbOP.SendUsbData(Encoding.UTF8.GetBytes(dataCmd), data);
            }

            // Only failures are logged, which keeps the per-frame path quiet.
            if (retVal != JalbeLio.RESULT.OK)
            {
                CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})][RCam] Send camera data. Error:{(int)retVal}");
                return false;
            }

            return true;
        }

        public ERROR_RESULT SendVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT evt, uint lparam = 0)
        {
            // The voice chat event goes in wparam and the optional lparam defaults to 0.
            return SendCommandMessage(IRISCommand.CMD_DESKTOP_TYPE_VOICE_CHAT, (uint)evt, lparam);
        }

        public void SendVoiceChatData(nint data, uint len)
        {
            // Unlike SendRemoteMic, a missing socket is logged here before returning.
            if (_socket == null)
            {
                CLogger.LOG_ERR(ModuleName, $"socket is null");
                return;
            }

            byte[] rawData = new byte[len];
            Marshal.Copy(data, rawData, 0, (int)len);

            uint checksum = 0;
            _socket.SendTlv(JalbeLio.TLV_TYPE.TLV_TYPE_VOICE_CHAT, rawData, ref checksum, (ushort)0xFFFF);
        }

        #region FTC InfoProvider Interface
        public ERROR_RESULT OnFTCSessionInfoRequest(IFTCSessionInfoProvider.REQUEST_TYPE req, byte[] reqInfo, int regInfoSize)
        {
            ERROR_RESULT iRet = ERROR_RESULT.ERROR_SUCCESS;
            // Only CMD requests are acted on; every other request type returns ERROR_SUCCESS
            // without doing anything.
            if (req == IFTCSessionInfoProvider.REQUEST_TYPE.CMD)
            {
                if (reqInfo == null || reqInfo.Length == 0)
                {
                    iRet = ERROR_RESULT.ERROR_SESSION_WRONG_PARAMETER;
                    return iRet;
                }
                // The bytes are treated as a UTF-8 JSON command and sent over the FTC channel as
                // header plus JSON with no data payload.
                string sFTCCmd = Encoding.UTF8.GetString(reqInfo);
                iRet = SendFTCChannelCmd(sFTCCmd);
            }

            return iRet;
        }

        public ERROR_RESULT OnFTCSessionInfoRequest(IFTCSessionInfoProvider.REQUEST_TYPE req, ref ConnectInfo info)
        {
            ERROR_RESULT iRet = ERROR_RESULT.ERROR_SUCCESS;
            switch (req)
            {
                // Only CONNECT_INFO_FOR_FILE is handled; other request types fall through and
                // return ERROR_SUCCESS with info left as it was.
                case IFTCSessionInfoProvider.REQUEST_TYPE.CONNECT_INFO_FOR_FILE:
                    {
                        iRet = RequestNewSessionInfo(ref info);
                    }
                    break;
            }
            return iRet;
        }

        public ERROR_RESULT RequestNewSessionInfo(ref ConnectInfo info, string type = "fileop")
        {
            if (info == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }
            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] Request new session info...[{type}], quic {info.QuicVersion}");
            ERROR_RESULT iRet = ERROR_RESULT.ERROR_SUCCESS;
            FTCHeader ftcHeader = new FTCHeader();
         
            // Builds the newSession request for the given type, which defaults to "fileop".
            CommandAutchInfoJson commandAuth = new CommandAutchInfoJson("");
            commandAuth.Type = type;
            
            commandAuth.Request = "newSession";
            // The QUIC version is sent only when the caller asked for the current version;
            // otherwise the field stays unset.
            if (info.QuicVersion == solmetix.JalbeLio.QUIC.CURRENT_VERSION)
            {
                commandAuth.QuicVersion = (int?)info.QuicVersion;
            }
            string? strCommandAuth = commandAuth.ToJsonString();

            byte[] byCommandAuthInfo = Encoding.UTF8.GetBytes(strCommandAuth ?? "");
            ftcHeader.JsonLength = (uint)byCommandAuthInfo.Length;
            // The 8-byte FTC header carries the JSON length. The header goes out first and the
            // JSON second, both on FTC_WRITE, so the receiver knows how many bytes of JSON follow.
            byte[] byHeaderInfo = new byte[8];
            ftcHeader.Read(byHeaderInfo, 0, 8);

            if (ERROR_RESULT.ERROR_SUCCESS == SendData(SOCKET_TYPE_R.FTC_WRITE, byHeaderInfo) &&
                ERROR_RESULT.ERROR_SUCCESS == SendData(SOCKET_TYPE_R.FTC_WRITE, byCommandAuthInfo))
            {
                // Polls for the relay reply. The overflow check fails on the pass where count was
                // already 1001, so there are at most 1001 waits before
                // ERROR_SESSION_TIME_LIMITED_EXPIRED. A null socket ends the loop with iRet still
                // at its current value.
                int count = 0;
                while (true)
                {
                    if (_socket == null) break;

                    if (count++ > 1000)
                    {
                        CLogger.LOG_ERR(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] Request new session info...[{type}]...over retry cnt ");
                        iRet = ERROR_RESULT.ERROR_SESSION_TIME_LIMITED_EXPIRED;
                        break;
                    }

                    // _relayInfo is shared state guarded by _relayInfoMutex. Every path through
                    // the loop body releases the mutex before it breaks or sleeps.
                    _relayInfoMutex.WaitOne();
                    if (_relayInfo != null)
                    {
                        CLogger.LOG_INFO(ModuleName, 
                            $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] {type}... Got relay info\n\tenforced relay:{_relayInfo.EnforceSrcRelayUrl}");

                        // An enforced relay URL takes priority. Its scheme decides websocket use
                        // (true only for "wss"), and its host and port replace the relay address.
                        // Otherwise the plain relay address and port are used, with a missing port
                        // becoming 0.
                        if (!string.IsNullOrEmpty(_relayInfo.EnforceSrcRelayUrl))
                        {
                            var wssSrcUrl = new Uri(_relayInfo.EnforceSrcRelayUrl);
                            info.EnableWebSocket = wssSrcUrl.Scheme == "wss";
                            info.Host = wssSrcUrl.Host;
                            info.Port = (ushort)wssSrcUrl.Port;
                        }
                        else
                        {
                            info.Host = _relayInfo.GetAddress();
                            info.Port = (ushort)(_relayInfo.Port ?? 0);
                        }

                        info.RelayKey = _relayInfo.RelayKeySrc;
                        // QUIC is reset to DISABLE and re-enabled only when _quicInfo has the
                        // current version, a non-empty host and a non-zero port. In that case the
                        // relay source key also becomes the QUIC key.
                        info.QuicVersion = JalbeLio.QUIC.VERSION.DISABLE;
                        if (_quicInfo != null &&
                           _quicInfo.Version == (int)QUIC.CURRENT_VERSION &&
                           _quicInfo.ServerHost != null &&
                           _quicInfo.ServerHost.Length > 0 &&
                           _quicInfo.ServerPort != null &&
                           _quicInfo.ServerPort != 0)
                        {
                            info.QuicServerHost = _quicInfo.ServerHost;
                            info.QuicServerPort = _quicInfo.ServerPort.Value;
                            info.QuicVersion = QUIC.CURRENT_VERSION;
                            info.QuicKey = _relayInfo.RelayKeySrc;
                            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] enable quic");
                        }
                        // Clearing _relayInfo consumes the reply, so the next request waits for a
                        // fresh one instead of reusing this one.
                        _relayInfo = null;

                        // 給個機會 polling 比較快的結束
                        Thread.Sleep(100);

                        _relayInfoMutex.ReleaseMutex();
                        break;
                    }
                    _relayInfoMutex.ReleaseMutex();
                    // Between polls the thread sleeps for
                    // SESSION_PRE_CONNECT_WAKE_PROCESS_TOTAL_ROUNDS_COUNT milliseconds, outside
                    // the mutex.
                    Thread.Sleep(SESSION_PRE_CONNECT_WAKE_PROCESS_TOTAL_ROUNDS_COUNT);
                }
            }
            return iRet;
        }

        public ERROR_RESULT SendFTCChannelCmd(string jsonCommand, byte[] byData = null)
        {
            FTCHeader ftcHeader = new FTCHeader();
            byte[] byHeaderInfo = new byte[8];
            // The header records both the JSON length and the data length. For example, a 20-byte
            // JSON command with a 100-byte payload gives JsonLength 20 and DataLength 100.
            byte[] byCommandAuthInfo = System.Text.Encoding.UTF8.GetBytes(jsonCommand);
            ftcHeader.JsonLength = (uint)byCommandAuthInfo.Length;
            ftcHeader.DataLength = (uint)(byData == null ? 0 : byData.Length);
            ftcHeader.Read(byHeaderInfo, 0, 8);

            // The payload is sent only after both the header and the JSON succeed and only when it
            // is non-empty. The method returns ERROR_SUCCESS in every case.
            if (ERROR_RESULT.ERROR_SUCCESS == SendData(SOCKET_TYPE_R.FTC_WRITE, byHeaderInfo) &&
                ERROR_RESULT.ERROR_SUCCESS == SendData(SOCKET_TYPE_R.FTC_WRITE, byCommandAuthInfo) &&
                ftcHeader.DataLength > 0)
            {
                SendData(SOCKET_TYPE_R.FTC_WRITE, byData);
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        #endregion // FTC InfoProvider Interface

        /// <summary>
        /// For FileManager try to get the file manager pointer
        /// If the file manager not support, the return value will be null.
        /// </summary>
        /// <returns></returns>
        public FTC.FileManager AssignFileMgr()
        {
            // Returns the shared instance, which may be null when InitFileMgr never created one.
            return _fileManager;
        }

        protected bool InitFileMgr(uint supportType)
        {
            bool retVal = true;
            // Only supportType 1 leads to a file manager; any other value is logged and skipped,
            // and the method returns true on every path.
            if (supportType == 1)
            {
                if (_fileManager != null)
                {
                    // An existing manager is kept and only rebound to the current socket, so a
                    // reconnect does not replace it.
                    _fileManager?.SetSocketObject(this._socket);
                    CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] The File manager is already existed.");
                }
                else
                {
                    // A new manager takes the current socket and device type, the hidden-files
                    // feature flag, and the session log id known at this moment.
                    // HandleSendSessionLog updates that id later.
                    _fileManager = new FTC.FileManager(_socket, (uint)_envData.SrsDevType, true);
                    _fileManager.SupportRemoteHiddenFiles = _envData._SrsSupportFeature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.HIDDEN_FILES);
                    _fileManager.SessionLogId = _envData.SessionLogId;
                    CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] Inited file manager");
                }
            }
            else
            {
                CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] Skip to init file manager ({supportType})");
            }
            return retVal;
        }

        protected void HandleFileStatusMsg(CommandMsg msg)
        {
            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] Command CMD_DESKTOP_TYPE_FILE_STATUS : {msg.wparam} - {msg.lparam}");

            switch (msg.wparam)
            {
                case (uint)DESKTOP_FILE_STATUS_WPARAM.FORMAT_SUPPORT:
                    {
                        HandleFMStatus(msg.lparam);
                    }
                    break;
                case (uint)DESKTOP_FILE_STATUS_WPARAM.FORMAT_DEVICE_CHANGE:
                    {
                        // The device-change notice is passed on only while a file manager exists,
                        // and lparam 0 is reported as true.
                        if (_fileManager != null)
                            _listener.OnReceiveDeviceChange(msg.lparam == 0);
                    }
                    break;
            }
        }

        protected void HandleFMStatus(uint supportFileTrans)
        {
            // The previous value is captured before the lock so it can be logged and compared.
            // Support value 1 means the manager was enabled.
            uint prevStatus = this._envData._SrsSupportFeature.FileManagerSupport;
            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})][FM] - Set File Trans : ({prevStatus})->({supportFileTrans})");
            lock (_fileManagerLock)
            {
                switch (supportFileTrans)
                {
                    // These disabling statuses only log when the manager was enabled; the manager
                    // object itself is not released here.
                    case (uint)FileStatusLParam.NotSupport:
                    case (uint)FileStatusLParam.Disable:
                    case (uint)FileStatusLParam.DisableMeeting:
                    case (uint)FileStatusLParam.Prelogin:
                        if (prevStatus == 1)
                        {
                            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})][FM] Auto closing file manager : FILE STATUS ({supportFileTrans})");
                        }
                        break;
                    // Moving from any other state to Enable calls InitFileMgr, which creates the
                    // manager only if the passed value is 1; otherwise it reuses the existing one.
                    case (uint)FileStatusLParam.Enable:
                        if (prevStatus != 1)
                        {
                            InitFileMgr(supportFileTrans);
                        }
                        break;
                }

                // The new status is stored whatever its value, and the listener is told only when
                // it differs from the previous one, so repeated identical statuses raise no event.
                this._envData._SrsSupportFeature.FileManagerSupport = supportFileTrans;
                if (prevStatus != _envData._SrsSupportFeature.FileManagerSupport)
                {
                    _listener?.OnSessionEvent(SESSION_EVENT.EVENT_FILE_MANAGER_SUPPORT, (int)_envData._SrsSupportFeature.FileManagerSupport);
                }

                // Fix the file operation won't restart after resume from disable
                if (_envData.MultiSessionType == "remote")
                {
                    if (supportFileTrans == (uint)FileStatusLParam.Enable)
                    {
                        // In "remote" sessions the FTC task manager follows the status: Enable
                        // restarts it only if it has stopped, and Disable destroys it. Other
                        // statuses leave it alone.
                        if (_ftcTaskMgr?.IsRunning() == false)
                        {
                            _ftcTaskMgr.Restart();
                        }
                    }
                    else if (supportFileTrans == (uint)FileStatusLParam.Disable)
                    {
                        _ftcTaskMgr?.Destroy();
                    }
                }
            }
        }

        protected void HandleFileCancelMsg(CommandMsg msg)
        {
            // lparam is cut to 16 bits as the id of the transfer to cancel; nothing happens when
            // no file manager exists.
            _fileManager?.ProcFileCancel((ushort)msg.lparam);
            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})][FM] Cancel command message");
        }

        protected void HandleSendSessionLog(CommandMsg msg)
        {
            // Only START messages are handled; other session log statuses are ignored.
            if (msg.wparam == (uint)SESSION_LOG_STATUS.START)
            {
                SESSIONLOGID sid = SESSIONLOGID.From(msg.res);
                // Joins the two 32-bit halves into a 64-bit id. For example, SizeHigh 1 and
                // SizeLow 5 give (1 << 32) + 5 = 4294967301.
                ulong sessionLogId = sid.SizeHigh;
                sessionLogId = (sessionLogId << 32) + sid.SizeLow;
                CLogger.LOG_INFO(ModuleName, $"Command CMD_DESKTOP_TYPE_SESSION_LOG_ID : {sessionLogId}, current : {_envData.SessionLogId}");
                // The first non-zero id received is kept as SessionLogId; later START messages do
                // not replace it.
                if (_envData.SessionLogId == 0)
                {
                    _envData.SessionLogId = sessionLogId;
                }
                if (_fileManager != null)
                {
                    _fileManager.SessionLogId = _envData.SessionLogId;
                }
                // FirstSessionLogId is set once. Each later START adds its id to a list bounded by
                // MAX_SESSION_NOTE_SESSION_IDS, with the oldest dropped first.
                if (_envData.FirstSessionLogId == 0)
                {
                    _envData.FirstSessionLogId = _envData.SessionLogId;
                }
                else
                {

                    lock (_lockSessionIDs)
                    {
                        if (_lstSessionIDs.Count >= MAX_SESSION_NOTE_SESSION_IDS)
                        {
                            _lstSessionIDs.RemoveAt(0);
                        }
                        _lstSessionIDs.Add(sessionLogId);
                    }
                }
            }
        }

        protected void HandleFileTransferControlMsg(CommandMsg msg)
        {
            CLogger.LOG_INFO(ModuleName, $"[{_envData.apiSrsInfo?.Name}({_envData.apiSrsInfo?.Info.DevUUID})] Command CMD_DESKTOP_TYPE_FILE_TRNASFER_CONTROL : {msg.wparam} - {msg.lparam}");
            // wparam replaces the entire directional flag set, so any direction bit it lacks is
            // revoked.
            _envData.AggregateFileTransferControl = (AggregatePermissionDirectional)msg.wparam;
            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_FILE_TRANSFER_CONTROL, (int)msg.wparam);
        }

        public ApiResultServiceGet.ServiceGetResultData.ApiResultServiceToken.WatermarkInfo GetWatermark()
        {
            return _envData?.Watermark;
        }

        public bool InitKibanaHelper()
        {
            if (_envData == null)
                return false;

            CLogger.LOG_DEBUG(ModuleName, "Init kbn:{0}", _envData.HostTrackingCas);

            // The computer list version follows the background-mode setting: V_3_Z when
            // IsV3BackgroundMode is on and V_3_X otherwise. _TeamInfo and _Settings must be
            // non-null at this point.
            _kibanaHelper = new KibanaReportHelper(_envData.AppVersion, KIBANA_ENDPOINT_TYPE.STB, _envData.DeviceUUID,
                _envData.OEM, _envData._TeamInfo.Id, _envData._TeamInfo.Type,
                (_envData._Settings.IsV3BackgroundMode) ? ComputerListVersion.V_3_Z : ComputerListVersion.V_3_X);
            // Blank screen and keyboard/mouse lock start as DISABLE and are updated through
            // UpdateKibanaFeatureFlag when those features are used.
            _kibanaHelper.UpdateFeatureFlag(KIBANA_FEATURE_ID.BLANK_SCREEN, (int)ScreenBlackType.DISABLE);
            _kibanaHelper.UpdateFeatureFlag(KIBANA_FEATURE_ID.LOCK_KB_MOUSE, (int)LockInputType.DISABLE);
            return true;
        }

        public void SetUserManualClosed()
        {
            if (_envData != null)
                _envData.UserClosed = true;
        }

        public void UpdateReceivedFirstFrame(int uiIdx)
        {
            // Records the end of the D3 connect section. Because checkValueExist is true, it is
            // still written after the session counts as connected, but only while D3 has no valid
            // end time.
            UpdateKibanaConnectTime(CONNECTION_SECT.D3, true, true);
        }
		
        private void UpdateKibanaConnectTime(CONNECTION_SECT sect, bool isEnd = false, bool checkValueExist = false)
        {
            if (_benchmark == null || _kibanaHelper == null)
            {
                CLogger.LOG_ERR(ModuleName, "benchmark or helper object does not exist.");
                return;
            }
            //if connected, then we do not need to update h1 to h6
            bool canUpdate = !_benchmark.IsSessionConnected;

            if (!canUpdate && checkValueExist)
                canUpdate = !_kibanaHelper.IsConnectTimeValid(sect, isEnd);

            if (canUpdate)
                _kibanaHelper.UpdateConnectTime(sect, isEnd);
        }

        public void UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID id, int flag)
        {
            _kibanaHelper?.UpdateFeatureFlag(id, flag);
        }

        public void UpdateKibanaV4Setting(Iris.ThemeMode theme)
        {
            // Assumes InitKibanaHelper has already run, since _kibanaHelper is used here without a
            // null check.
            FeatureReport featureReport = _kibanaHelper.AttachFeatureReport();
            featureReport.UpdateFeatureFlag(KIBANA_FEATURE_ID.APP_FRAMEWORK, (int)V4AppFramework.WebView2, isDefault: false);
            string productVersion = string.Format("{0}\\{1}\\{2}", Consts.REG_KEY_PATH, _envData.Account, "V4");
            var settings = new solmetix.Utilities.CRegistry(RegistryHive.CurrentUser, productVersion);

            // The registry value NewSessionToTab under REG_KEY_PATH\<account>\V4 decides where
            // sessions open. A result of -1 means it was not read and the NewWindowForSession
            // setting is used instead. A stored 0 means Window and any other stored value means
            // Tab.
            int flag = settings.GetDWordValue("NewSessionToTab", -1);
            if (flag == -1)
            {
                flag = _envData.NewWindowForSession ? (int)SessionToPlace.Window : (int)SessionToPlace.Tab;
            }
            else
            {
                flag = (flag == 0) ? (int)SessionToPlace.Window : (int)SessionToPlace.Tab;
            }
            featureReport.UpdateFeatureFlag(KIBANA_FEATURE_ID.SESSION_START_PLACE, flag, isDefault: false);

            // Every theme other than Dark is reported as Light.
            flag = (theme == ThemeMode.Dark) ? (int)KibanaTheme.Dark : (int)KibanaTheme.Light;
            featureReport.UpdateFeatureFlag(KIBANA_FEATURE_ID.THEME, flag, isDefault: false);
        }
    }
}
