/*
 * Sets up a session's connection and handles its early protocol messages. It opens the transport
 * sockets, reads the authentication acknowledgement, builds the SHA-1 authentication hash and
 * answers several streamer command messages. CreateSocketManager may start a UDP (QUIC) socket,
 * always opens a TCP-like LAN or relay socket, picks one of them as _socket and registers the TLV
 * types each socket carries. StartConnect then sends the first desktop commands and starts
 * receiving on _socket, so it must run after a successful CreateSocketManager. ParseAuthAck turns
 * an ack into an ERROR_RESULT and records retry details in _envData, and IsAuthRetry later reads
 * those recorded codes. Shared state is _envData, the socket fields guarded by _socketLock, and
 * _quicStatus.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Collections.Generic;
using System.ServiceProcess;
using System.Text.Json;
using solmetix.Iris;
using solmetix.JalbeLio;
using solmetix.Common;
using solmetix.Log;
using System.Text.Json.Nodes;
using System.Security.Cryptography.X509Certificates;
using solmetix.Utilities;
using solmetix.Cloud;
using solmetix.Sessions.FTC;
using solmetix.Clipboard2;
using System.Diagnostics.CodeAnalysis;
using solmetix.Sessions.Kibana;
using Microsoft.Web.WebView2.Core;
using System.Windows.Documents;
using static solmetix.Iris.IRISCommand;
using static solmetix.Iris.IRIS;
using System.ComponentModel.Design;
using CommunityToolkit.Mvvm.Messaging;
using System.Management;
using solmetix.definitions;
using static solmetix.JalbeLio.JalbeLioMgr;
using static solmetix.Sessions.FTC.IFTCSessionInfoProvider;

namespace solmetix.Sessions
{
    public partial class SessionCtrl : IDisposable, ISessionCtrl, solmetix.JalbeLio.ISocketManagerListener, IBenchmarkListener, solmetix.Log.ILogSource, IFTCSessionInfoProvider, IRemoteOPListener, IClipboard2Listener
    {
        /// <summary>
        /// Works in two stages. First the optional JSON error code is checked; it can fail the ack
        /// at once, or rewrite accept to 12 and leave the result as success. Only while the result
        /// is still success does the accept byte decide the outcome. For example, ackErrCode
        /// PASSWORD_EXPIRED with accept 0 sets accept to 12, case 12 then stores AuthAckRetryType
        /// 12, and the method returns ERROR_AUTH_NOT_ACCEPT.
        /// </summary>
        private ERROR_RESULT ParseAuthAck(byte accept, string ackJson, int? ackErrCode, string ackErrMsg)
        {
            // Runs before any field is written, so a missing _envData leaves no partial retry
            // state.
            if (_envData == null)
            {
                CLogger.LOG_ERR(ModuleName, "Invalid connection parameter.");
                return ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }

            ERROR_RESULT result = ERROR_RESULT.ERROR_SUCCESS;
            // The message is stored even when ackErrCode is null, so a stale message from an
            // earlier ack is always overwritten.
            _envData.AuthAckErrorMessage = ackErrMsg;
            // With no error code the method goes straight to the accept switch, and AuthAckError
            // keeps its previous value.
            if (ackErrCode != null)
            {
                switch ((REMOTE_AUTH_ACK_JSON_ERROR)ackErrCode)
                {
                    case REMOTE_AUTH_ACK_JSON_ERROR.NONE:
                        _envData.AuthAckError = REMOTE_AUTH_ACK_JSON_ERROR.NONE;
                        break;
                    // A non-success result here skips the accept switch, so AuthAckRetryType is
                    // neither reset nor updated for this ack.
                    case REMOTE_AUTH_ACK_JSON_ERROR.PERFORMANCE_PACK_INCOMPATIBLE:
                        CLogger.LOG_ERR(ModuleName, $"  Auth ack err - Performance pack incompatible. Err({ackErrCode})[{ackErrMsg}]");
                        result = ERROR_RESULT.ERROR_AUTH_JSON_ERR_PP_INCOMPATIBLE_ACCEPT;
                        break;
                    case REMOTE_AUTH_ACK_JSON_ERROR.PASSWORD_EXPIRED:
                        // Forcing accept to 12 sends this ack through the WRONG_OSC case below,
                        // which sets the retry type again and leaves the result
                        // ERROR_AUTH_NOT_ACCEPT.
                        accept = 12; // reason from OSC
                        _envData.AuthAckError = REMOTE_AUTH_ACK_JSON_ERROR.PASSWORD_EXPIRED;
                        _envData.AuthAckRetryType = 12;
                        // save the expired password here and show "Password did not match"
                        _envData._Credential.ExpiredPassword = _envData._Credential.OSCredential.Password;
                        CLogger.LOG_ERR(ModuleName, $"  Auth ack err - pwd expired. Err({ackErrCode})[{ackErrMsg}]");
                        break;
                    case REMOTE_AUTH_ACK_JSON_ERROR.PASSWORD_INVALID:
                        accept = 12; // reason from OSC
                        _envData.AuthAckError = REMOTE_AUTH_ACK_JSON_ERROR.PASSWORD_INVALID;
                        _envData.AuthAckRetryType = 12;
                        CLogger.LOG_ERR(ModuleName, $"  Auth ack err - change pwd invalid. Err({ackErrCode})[{ackErrMsg}]");
                        break;
                    case REMOTE_AUTH_ACK_JSON_ERROR.LOCKED_ACCOUNT:
                        accept = 12; // reason from OSC
                        _envData.AuthAckError = REMOTE_AUTH_ACK_JSON_ERROR.LOCKED_ACCOUNT;
                        _envData.AuthAckRetryType = 12;
                        CLogger.LOG_ERR(ModuleName, $"  Auth ack err - locked account. Err({ackErrCode})[{ackErrMsg}]");
                        break;
                    default:
                        // An unknown code with a non-empty message fails as undefined. With an
                        // empty message it fails only when accept is 0; otherwise the accept
                        // switch decides. For example, code 99 with an empty message and accept 1
                        // is handled as a plain REJECT.
                        if (ackErrMsg.Length > 0)
                        {
                            CLogger.LOG_ERR(ModuleName, $"  Auth ack err - Undefined error. Err({ackErrCode})[{ackErrMsg}]");
                            result = ERROR_RESULT.ERROR_AUTH_JSON_ERR_UNDEFINED;
                        }
                        else
                        {
                            CLogger.LOG_ERR(ModuleName, $"  Auth ack err - Undefined error({ackErrCode}), check accept. [{ackErrMsg}]");
                            if (accept == 0)
                            {
                                CLogger.LOG_ERR(ModuleName, $"  Auth ack err - Undefined auth ack error({ackErrCode}) w/o msg + Auth accepted. [{ackErrMsg}]");
                                result = ERROR_RESULT.ERROR_AUTH_JSON_ERR_UNDEFINED;
                            }
                        }
                        break;
                }
            }

            if (result == ERROR_RESULT.ERROR_SUCCESS)
            {
                // The retry type is reset to 0, and the result defaults to ERROR_AUTH_NOT_ACCEPT.
                // Cases that set neither field (4, 14 and unknown codes) therefore end as
                // not-accepted with retry type 0.
                _envData.AuthAckRetryType = 0;
                result = ERROR_RESULT.ERROR_AUTH_NOT_ACCEPT;
                switch (accept)
                {
                    case 0: // ACCEPT
                        CLogger.LOG_INFO(ModuleName, "  auth accepted.");
                        result = ERROR_RESULT.ERROR_SUCCESS;
                        break;
                    case 1: // REJECT
                        CLogger.LOG_ERR(ModuleName, "  auth rejected.");
                        _envData.AuthAckRetryType = accept;
                        result = ERROR_RESULT.ERROR_REQPWD_WRONG_PWD;
                        // The raw ack JSON can carry a more specific reason. If it does not parse
                        // to a root, the result stays ERROR_REQPWD_WRONG_PWD.
                        JsonNode root = new JsonInfoExt(ackJson).GetRoot();
                        if (root != null)
                        {
                            OscAuthError error = new OscAuthError(root);
                            // OscAuthError codes 4 and 6 take priority over the message. Any other
                            // code with a non-empty message keeps that message in _apiMessage and
                            // returns the reject-with-message result.
                            if (error.Error == 4)
                            {
                                result = ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_OSC_EXPIRED;
                            }
                            else if (error.Error == 6)
                            {
                                result = ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_OSC_ACCOUNT_LOCKED_OUT;
                            }
                            else if (!string.IsNullOrEmpty(error.ErrorMsg))
                            {
                                _apiMessage = error.ErrorMsg;
                                result = ERROR_RESULT.ERROR_SESSION_AUTH_JSON_ERR_REJECT_WITH_MSG;
                            }
                        }
                        break;
                    case 12: // WRONG_OSC 
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, wrong OSC.");
                        _envData.AuthAckRetryType = accept;
                        break;
                    case 13: // WRONG_PSC
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, wrong PSC.");
                        _envData.AuthAckRetryType = accept;
                        break;
                    case 17: // WRONG_ELEVATION_OSC 
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, wrong elevation OSC.");
                        _envData.AuthAckRetryType = accept;
                        break;
                    case 15: // WAIT_FOR_SCAP_ELEVATION 
                        _envData.AuthAckRetryType = accept;
                        // Unlike the other retry codes, 15 returns a restart result rather than
                        // ERROR_AUTH_NOT_ACCEPT, so callers can handle it separately.
                        result = ERROR_RESULT.ERROR_SESSION_AUTH_SESSION_RESTART;
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, waiting for restarting SOS as admin.");
                        break;
                    case 16:
                        _envData.AuthAckRetryType = accept;
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, waiting for request permission.");
                        result = ERROR_RESULT.ERROR_AUTH_WAIT_PERMISSION;
                        break;
                    case 18: // WRONG_ELEVATION_OSC_DISPLAY_NAME 
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, wrong elevation OSC display name.");
                        _envData.AuthAckRetryType = accept;
                        break;
                    case 20: // NULL_PWD
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, null password.");
                        _envData.AuthAckRetryType = accept;
                        break;
                    case 2: // SRS busy
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, streamer is busy.");
                        result = ERROR_RESULT.ERROR_AUTH_SRS_BUSY;
                        break;
                    case 3: // SRS not support
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, feature does not support.");
                        result = ERROR_RESULT.ERROR_AUTH_SRS_FEAT_NOT_SUPPORT;
                        break;
                    case 4: // Plugin not support
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, plugin does not requirment.");
                        break;
                    case 9: // User cancel
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, user cancel.");
                        result = ERROR_RESULT.ERROR_SESSION_AUTH_USER_CANCEL;
                        break;
                    case 10: // User time out
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, user timeout.");
                        result = ERROR_RESULT.ERROR_SESSION_AUTH_USER_TIMEOUT;
                        break;
                    case 14: // SRF busy
                        CLogger.LOG_ERR(ModuleName, "  auth rejected, SRF is busy.");
                        break;
                    case 19: // CHAT_PRELOGIN
                        result = ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT_CHAT_PRELOGIN;
                        break;
                    default: // undefined reason
                        CLogger.LOG_ERR(ModuleName, $"  Undefined auth reject ({accept}).");
                        break;
                }
            }

            return result;
        }

        /// <summary>
        /// Returns true for exactly the accept codes that ParseAuthAck copies into AuthAckRetryType
        /// (1, 12, 13, 15, 16, 17, 18, 20). It returns false for 0, which ParseAuthAck stores after
        /// an accepted ack, and for every other value.
        /// </summary>
        private bool IsAuthRetry(byte authAckRetryType)
        {
            bool result = false;
            switch (authAckRetryType)
            {
                case 1: // REJECT
                case 12: // WRONG_OSC 
                case 13: // WRONG_PSC
                case 15: // WAIT_FOR_SCAP_ELEVATION 
                case 16:
                case 17: // WRONG_ELEVATION_OSC 
                case 18: // WRONG_ELEVATION_OSC_DISPLAY_NAME 
                case 20: // NULL_PWD
                    result = true;
                    break;
                case 2: // SRS busy
                case 3: // SRS not support
                case 4: // Plugin not support
                case 9: // User cancel
                case 10: // User time out
                case 14: // SRF busy
                case 19: // CHAT_PRELOGIN
                    break;
                default: // undefined reason
                    break;
            }

            return result;
        }

        /// <summary>
        /// Needs _socket set by CreateSocketManager. It pauses the desktop stream first and then
        /// requests updates at the chosen frame rate. The auto-reconnect state and features are
        /// reset before receiving starts, so no incoming data sees state from an earlier
        /// connection.
        /// </summary>
        private ERROR_RESULT StartConnect()
        {
            if (_socket == null)
            {
                CLogger.LOG_ERR(ModuleName, "Invalid socket object.");
                return ERROR_RESULT.ERROR_AUTH_INVALID_OBJECT;
            }

            SendCommandMessage(CMD_ID.CMD_DESKTOP_REQ_PAUSE, 0, 0);
            // Relay connections use the Fps setting and direct connections use LanFps. The same
            // value is sent as both command parameters.
            int fps = IsRelayConnection() ? _envData._Settings.Fps : _envData._Settings.LanFps;
            SendCommandMessage(CMD_ID.CMD_DESKTOP_REQ_UPDATE, (uint)fps, (uint)fps);
            _autoReconnect.Reset();
            InitFeature();

            // for begin receiving data
            solmetix.JalbeLio.JalbeLioMgr.SocketFeature stFeature = new solmetix.JalbeLio.JalbeLioMgr.SocketFeature();
            // Only the data channel flag is set, and it has to be applied before StartReceiving so
            // the channel is open when data arrives.
            stFeature.enableDataCH = true;
            _socket.IntiFeature(stFeature);
            // The audio/video options come from the streamer's reported features, so receiving
            // matches what the streamer will send.
            MediaAVSetting stMediaAVSetting = new MediaAVSetting
            {
                enableAVSync = _envData._SrsSupportFeature.EnableAVSync,
                multiVideoType = _envData._SrsSupportFeature.MultiVideoType,
                multiVideoStream = _envData._SrsSupportFeature.MultiVideoStream,
            };
            _socket.StartReceiving(stMediaAVSetting);

            return ERROR_RESULT.ERROR_SUCCESS;
        }
        
        /// <summary>
        /// Opens the sockets for one session. Old sockets are released, a QUIC connection is
        /// started over UDP when QuicVersion is CURRENT_VERSION, and then the TCP-like connection
        /// is made as a blocking call. After TCP succeeds, the method waits briefly to see whether
        /// UDP can take over. The return value depends only on the TCP connect result; UDP is
        /// considered only after TCP succeeds.
        /// </summary>
        private ERROR_RESULT CreateSocketManager(string name)
        {
            string socketName = name;
            // The name "remote" is replaced by MultiSessionType when naming the sockets. Each
            // socket name gets a "_u" or "_t" suffix.
            if (name == "remote")
            {
                socketName = _envData.MultiSessionType;
            }

            if (_envData == null)
            {
                CLogger.LOG_ERR(ModuleName, "Invalid connection parameter.");
                return ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }

            // An empty host is rejected before any existing socket is released.
            if (_envData._ConnectInfo.Host.Length <= 0)
            {
                CLogger.LOG_ERR(ModuleName, "Invalid host parameter for create socket manager.");
                return ERROR_RESULT.ERROR_SOCKET_INVALID_HOST;
            }

            // Any existing sockets are released before new ones are created in the socket fields.
            ReleaseSocket();
            RESULT res;

            // pc is created before either connection attempt. Its TimeMs is compared with
            // QuicTimeoutMSec in the UDP wait loop after TCP connects.
            solmetix.Utilities.PerformanceCounter pc = new solmetix.Utilities.PerformanceCounter();

            if (_envData._ConnectInfo.QuicVersion == QUIC.CURRENT_VERSION)
            {
                if (name == "remote")
                {
                    // Status -1 marks that no QUIC status has been captured for this attempt. The
                    // block that runs when TCP is chosen then takes the whole status instead of
                    // merging it.
                    _quicStatus.Status = -1;
                    _envData._ConnectInfo.QuicSendKibanaStun = true;
                }
                // parameter for starting connection to the Quic server
                UdpConnServerParam connQuicServerParam = new UdpConnServerParam();
                connQuicServerParam.AddrInfo.Host = _envData._ConnectInfo.QuicServerHost;
                connQuicServerParam.AddrInfo.Port = (ushort)_envData._ConnectInfo.QuicServerPort;
                connQuicServerParam.DeviceKey = _envData._ConnectInfo.QuicKey;
                connQuicServerParam.ConnTimeoutMs = (uint)_envData._ConnectInfo.QuicTimeoutMSec;
                connQuicServerParam.EnableCertificateValidation = true;
                connQuicServerParam.IdleTimeoutMs = 60000;
                CRegistry iris_registry = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                // A QUICTimeout DWORD under the current-user key replaces only the UDP connect
                // timeout. The later wait loop still uses QuicTimeoutMSec.
                connQuicServerParam.ConnTimeoutMs = (uint)iris_registry.GetDWordValue("QUICTimeout", (int)connQuicServerParam.ConnTimeoutMs);

                // create the udp socket
                _socketUDP = new JalbeLioMgr(socketName + "_u", UniqueId, _envData.apiSrsInfo?.Info?.HostName, this, OnJalbeLioConnected, OnJalbeLioDisconnected, _envData._ConnectInfo.EnableFIPS, _envData._ConnectInfo.EnableTls13, _envData._ConnectInfo.EnableIPV6);
                // If the UDP connect cannot start, the UDP socket is disposed under the lock and
                // the connection goes ahead over TCP only.
                res = _socketUDP.UdpConnectServer(connQuicServerParam);
                if (res != RESULT.OK)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"failed to connect udp, result {res}");
                    lock (_socketLock)
                    {
                        _socketUDP?.Dispose(); // release resource
                        _socketUDP = null;
                    }
                }
            }
            else
            {
                // Without QUIC, no QUIC stun data is reported for a remote session.
                if (name == "remote")
                {
                    _envData._ConnectInfo.QuicSendKibanaStun = false;
                }
            }

            // Start tick for measuring how long a relay connection takes to establish; it is only
            // used when name is "remote".
            int remote_begin_tick = Environment.TickCount;
            if (name == "remote")
            {
                CLogger.LOG_DEBUG(ModuleName, "[{0}_t] relay connecting ++", new object[] { name });
            }

            // parameter for starting connection to the tcp-like(lan or relay) server
            TcpConnParam connParam = new TcpConnParam();
            connParam.AddrInfo.Host = _envData._ConnectInfo.Host;
            connParam.AddrInfo.Port = _envData._ConnectInfo.Port;
            connParam.SendBufferSize = 0;     //  RxClientGUI documentation specify zero for optimal performance
            connParam.ConnTimeoutMs = 5000;
            connParam.SendTimeoutMs = 60000;
            connParam.RecvTimeoutMs = 60000;
            connParam.SSL = true;
            // The certificate is checked only for relay types. A LAN connection uses SSL without
            // certificate checking unless the WebSocket branch below changes that.
            connParam.SSLCheckCert = (_envData._ConnectInfo.IsRelayType()) ? true : false;
            connParam.ConnSetting.Mode = (_envData._ConnectInfo.IsRelayType() ? CONN_MODE.RELAY : CONN_MODE.LAN);
            connParam.ConnSetting.StreamerSide = false;
            if (_envData._ConnectInfo.IsRelayType()) // setup the relay parameter
            {
                connParam.ConnSetting.RelayKey = _envData._ConnectInfo.RelayKey;
                // Tunnelling is turned on unless the cloud relay bridge is in use.
                connParam.ConnSetting.EnableTunnel = !_envData._ConnectInfo.CloudRelayBridge;

                // WebSocket relay replaces the plain relay mode. It turns tunnelling off, always
                // checks the certificate and sets the host as the SSL host name.
                if (_envData._ConnectInfo.EnableWebSocket)
                {
                    connParam.ConnSetting.Mode = CONN_MODE.RELAY_WEBSOCKET;
                    connParam.ConnSetting.EnableTunnel = false;
                    connParam.SSLCheckCert = true;
                    connParam.SSLExtHostName = _envData._ConnectInfo.Host;

                    // A custom path is set only when one is configured and the API-reported path
                    // is not "/". Otherwise the connection library's default path is used.
                    if (_envData._ConnectInfo.WebSocketPath.Length > 0 && _envData.apiSrsInfo.WebSocketPath != "/")
                    {
                        connParam.ConnSetting.WsPath = _envData._ConnectInfo.WebSocketPath;
                    }
                }
            }

            // proxy
            ProxySetting proxySetting = new ProxySetting();
            proxySetting.LoadProxyConfig();
            if (proxySetting.Type != ProxyType.None)
            {
                // The proxy host and port are filled in for every mode, but the proxy is enabled
                // only for relay and WebSocket modes.
                connParam.ProxySetting.Enable = (connParam.ConnSetting.Mode == CONN_MODE.LAN) ? false : true;    // Proxy setting will not affect the LAN mode.
                connParam.ProxySetting.ConnInfo.Host = proxySetting.GetServer();
                connParam.ProxySetting.ConnInfo.Port = (ushort)proxySetting.GetPort();

                // Proxy credentials are sent only when a proxy user name is configured.
                if (proxySetting.GetProxyUser().Length > 0)     // Proxy with account
                {
                    connParam.ProxySetting.Account = proxySetting.GetProxyUser();
                    connParam.ProxySetting.Password = proxySetting.GetProxyPwd();
                }
            }

            // create the tcp-like socket
            _socketTCP = new JalbeLioMgr(socketName + "_t", UniqueId, _envData.apiSrsInfo?.Info?.HostName, this, OnJalbeLioConnected, OnJalbeLioDisconnected, _envData._ConnectInfo.EnableFIPS, _envData._ConnectInfo.EnableTls13, _envData._ConnectInfo.EnableIPV6);
            // Blocks until connected, failed or timed out. _threadStop is passed by reference so
            // another thread can stop the attempt.
            res = _socketTCP.TcpConnect(connParam, ref _threadStop);
            CLogger.LOG_DEBUG(ModuleName, $"tcp connect result : {res}.");

            if (res == RESULT.OK)
            {
                if (name == "remote")
                {
                    // Elapsed milliseconds from Environment.TickCount, stored for the stun report.
                    _stunReport.RelayEstablishTime = Environment.TickCount - remote_begin_tick;
                    CLogger.LOG_DEBUG(ModuleName, "[{0}_t] relay connecting --, elapsed {1}", new object[] { name, _stunReport.RelayEstablishTime });
                }
                // TCP is the default transport, and UDP replaces it below only if it finishes
                // connecting in time.
                _socket = _socketTCP;
                if (_socketUDP != null)
                {
                    // UDP_SERVER and NONE mean UDP is still connecting, so the loop sleeps 1 ms
                    // and checks again. UDP_DISCONNECTED gives up at once, and any other type
                    // counts as connected. If the time budget runs out, TCP stays selected.
                    while (pc.TimeMs < (ulong)_envData._ConnectInfo.QuicTimeoutMSec)
                    {
                        _socketUDP.GetConnType(out CONN_TYPE type);
                        if (type == CONN_TYPE.UDP_SERVER || type == CONN_TYPE.NONE)
                        {
                            Thread.Sleep(1);
                        }
                        else if (type == CONN_TYPE.UDP_DISCONNECTED)
                        {
                            break;
                        }
                        else
                        {
                            _socketUDP.Connected = true;
                            _socket = _socketUDP;
                            break;
                        }
                    }
                }

                _socket.GetConnType(out CONN_TYPE connType);
                CLogger.LOG_INFO(ModuleName, $"[{socketName}] Successfully connected! type : {connType}");

                // TCP was chosen. The QUIC status is captured for reporting, and then the UDP
                // socket is closed under the lock.
                if (_socket == _socketTCP) // suspend this connection
                {
                    if (_envData._ConnectInfo.QuicSendKibanaStun)
                    {
                        lock (_socketLock)
                        {
                            if (_socketUDP != null)
                            {
                                // The first capture copies the whole status. Later captures copy
                                // the timestamps but change Status only from -101 to -102 or to
                                // any value below -300. For example, stored -101 and new -305
                                // gives -305, while new -103 keeps -101.
                                if (_quicStatus.Status == -1)
                                {
                                    if (_socketUDP.UdpGetQuicStatus(out QuicStatus quicStatus) == RESULT.OK && quicStatus != null)
                                    {
                                        _quicStatus = quicStatus;
                                    }
                                }
                                else
                                {                   
                                    if (_socketUDP.UdpGetQuicStatus(out QuicStatus quicStatus) == RESULT.OK && quicStatus != null)
                                    {
                                        // Always update the timestamp
                                        _quicStatus.ServerConnTimeMs = quicStatus.ServerConnTimeMs;
                                        _quicStatus.PeerRecvConnInfoTimeMs = quicStatus.PeerRecvConnInfoTimeMs;
                                        _quicStatus.PeerConnTimeMs = quicStatus.PeerConnTimeMs;
                                        if (_quicStatus.Status == -101) // QUIC_STATUS_SERVER_CONNECTING
                                        {
                                            if (quicStatus.Status == -102 || quicStatus.Status < -300) // QUIC_STATUS_SERVER_REGISTER_FAILURE or >= QUIC_STATUS_CONNECT_FAILURE_FIRST
                                            {
                                                _quicStatus.Status = quicStatus.Status;
                                            }
                                        }
                                    }
                                }

                                _socketUDP.Dispose(); // when using the tcp socket, close udp.
                                _socketUDP = null;
                            }
                        }
                    }

                    // Setting QuicVersion to DISABLE means later calls with this connect info skip
                    // the UDP branch, because that branch needs CURRENT_VERSION.
                    if (name == "remote")
                    {
                        _envData._ConnectInfo.QuicVersion = QUIC.VERSION.DISABLE;
                    }
                }

                // TEXT2 is always allowed. The "remote" and "lan" names add firmware transfer,
                // chat and title. Only a MultiSessionType of "remote" adds the image, desktop,
                // clipboard, file transfer and remote-operation types.
                List<TLV_TYPE> remoteTLV = new List<TLV_TYPE>();
                remoteTLV.Add(TLV_TYPE.TEXT2);
                if (name == "remote" || name == "lan")
                {
                    remoteTLV.Add(TLV_TYPE.FIRMWARE_XFER);
                    remoteTLV.Add(TLV_TYPE.CHAT);
                    remoteTLV.Add(TLV_TYPE.TITLE);
                    if (_envData.MultiSessionType == "remote")
                    {
                        remoteTLV.Add(TLV_TYPE.IMAGE);
                        remoteTLV.Add(TLV_TYPE.DESK);
                        remoteTLV.Add(TLV_TYPE.CLIPBOARD);
                        remoteTLV.Add(TLV_TYPE.FTP_FILE_EVENT);
                        remoteTLV.Add(TLV_TYPE.FTP_FILE_DATA);
                        remoteTLV.Add(TLV_TYPE.FTP_FILE_BUFFER);
                        remoteTLV.Add(TLV_TYPE.REMOTE_OP);
                    }
                }
                _socket.InitSupportedTlvs(remoteTLV);

                // UDP was chosen. For a "remote" MultiSessionType the TCP socket stays open and
                // carries only FIRMWARE_XFER; for other types TCP is closed under the lock.
                if (_socket != _socketTCP)
                {
                    if (_envData.MultiSessionType == "remote")
                    {
                        remoteTLV.Clear();
                        remoteTLV.Add(TLV_TYPE.FIRMWARE_XFER);
                        _socketTCP.InitSupportedTlvs(remoteTLV);
                    }
                    else
                    {
                        lock (_socketLock)
                        {
                            if (_socketTCP != null)
                            {
                                _socketTCP.Dispose(); // when using the udp socket, close tcp.
                                _socketTCP = null;
                            }
                        }
                    }
                    
                }
            }

            // Reached with a failed result only when the TCP connect failed, since every later
            // step runs inside the success branch.
            if (res != RESULT.OK)
            {
                return ERROR_RESULT.ERROR_SOCKET_CONNECT_FAIL;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Returns a tolerance of 0 and a fixed option bitmask. Neither value depends on connection
        /// state.
        /// </summary>
        private (uint, uint) GetDefaultFeatureOption()
        {
            int tolerance = 0;
            uint dwOption = 0;
            dwOption = 0xE3E336;

            return (
                (uint)tolerance,
                dwOption
            );
        }

        /// <summary>
        /// Builds a key byte sequence and returns its SHA-1. With a shared token, the key is the
        /// UTF-8 token followed by the hex-decoded SharedCredential. Otherwise it is the lowercased
        /// account followed by either the hex SharedCredential or the UTF-8 ConnectPassword. For
        /// example, account "User" with password "pw" and no extra flags hashes the bytes of
        /// "userpw".
        /// </summary>
        private ERROR_RESULT GetSha1Hash(ref byte[] sha1Hash, int len, bool commandAuth)
        {
            if (_envData == null || _envData.apiSrsInfo == null)
            {
                CLogger.LOG_ERR(ModuleName, "Invalid connection parameter.");
                return ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }

            // Only the first len bytes of the caller's buffer are zeroed. The reference is then
            // replaced by a new 20-byte array at the end, so the caller's original array ends up
            // cleared rather than filled.
            Array.Clear(sha1Hash, 0, len);
            List<byte> key = new List<byte>();
            string token = string.Empty;

            using (SHA1 mySHA1 = SHA1.Create())
            {
                if (_envData.apiSrsInfo.SharedToken != null && _envData.apiSrsInfo.SharedToken.Length > 0)
                {
                    token = _envData.apiSrsInfo.SharedToken;
                    byte[] passwordInBytes = Encoding.UTF8.GetBytes(token);
                    key.AddRange(passwordInBytes);
                    // for desktop video
                    byte[] sharedCredential = StringOperation.ToHexBytes(_envData.apiSrsInfo.SharedCredential);
                    key.AddRange(sharedCredential);
                }
                else
                {
                    // for normal case
                    byte[] accountInBytes = Encoding.UTF8.GetBytes(_envData.Account.ToLower());
                    // Lowercasing the account means the same account typed with different letter
                    // case produces the same hash.
                    key.AddRange(accountInBytes);
                    // The shared credential is used instead of the password only when the CONNECT
                    // bit is set in ReqPwd and a shared credential exists.
                    if ((_envData._Credential.ReqPwd & (long)Consts.PORTAL_ACC_OPER.PORTAL_ACC_OPER_CONNECT) == (long)Consts.PORTAL_ACC_OPER.PORTAL_ACC_OPER_CONNECT && _envData.apiSrsInfo.SharedCredential != null)
                    {
                        // for desktop video
                        byte[] sharedCredential = StringOperation.ToHexBytes(_envData.apiSrsInfo.SharedCredential);
                        key.AddRange(sharedCredential);
                    }
                    else
                    {
                        byte[] passwordInBytes = Encoding.UTF8.GetBytes(_envData._Credential.ConnectPassword);
                        key.AddRange(passwordInBytes);
                    }
                }

                // The extra S-code part applies only to data (non-command) authentication, and
                // only when CHAT is requested without VIEW and an S-code is present.
                if (!commandAuth && (_envData._Credential.ReqPwd & (long)Consts.PORTAL_ACC_OPER.PORTAL_ACC_OPER_CHAT) == (long)Consts.PORTAL_ACC_OPER.PORTAL_ACC_OPER_CHAT &&
                    (_envData._Credential.ReqPwd & (long)Consts.PORTAL_ACC_OPER.PORTAL_ACC_OPER_VIEW) == 0 &&
                    !string.IsNullOrEmpty(_envData._Credential.SCode))
                {
                    // The 20-byte SHA-1 of the S-code is appended, not the S-code itself, so the
                    // final hash covers a hash inside it.
                    key.AddRange(mySHA1.ComputeHash(Encoding.UTF8.GetBytes(_envData._Credential.SCode)));
                }

                sha1Hash = mySHA1.ComputeHash(key.ToArray());

                return ERROR_RESULT.ERROR_SUCCESS;
            }
        }

        /// <summary>
        /// With multi-video-stream support, an 8-byte VIDEO_ACK carrying the request token and
        /// display id is sent. Otherwise only the 4-byte reqType is sent in machine byte order, and
        /// dispID is ignored. Only the RESULT part of the SendData tuple is checked.
        /// </summary>
        private ERROR_RESULT SendVideoRequestToken(uint reqType, uint dispID = 0)
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            RESULT stResult = RESULT.OK;
            if (_envData != null && _envData._SrsSupportFeature.MultiVideoStream)
            {
                VIDEO_ACK stVideoAck = new VIDEO_ACK();
                stVideoAck.reqToken = reqType;
                stVideoAck.dispID = dispID;
                byte[] aVideoAckBuffer = new byte[8];
                // The 8-byte buffer is handed to stVideoAck.Read together with its offset and
                // length before it is sent as the VIDEO1 payload.
                stVideoAck.Read(aVideoAckBuffer, 0, aVideoAckBuffer.Length);
                stResult = _socket.SendData(TLV_TYPE.VIDEO1, aVideoAckBuffer).Item1;
            }
            else
            {
                byte[] reqTypeInBytes = BitConverter.GetBytes((UInt32)reqType);
                stResult = _socket.SendData(TLV_TYPE.VIDEO1, reqTypeInBytes).Item1;
            }
            if (stResult != RESULT.OK)
            {
                return ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Any non-zero wparam turns on pasting the clipboard as keystrokes, and 0 turns it off.
        /// </summary>
        private void HandlePasteAsKeystrokeMsg(CommandMsg msg)
        {
            CLogger.LOG_INFO(ModuleName, "Got Paste clipboard as keystroke comm: {0}", new object[] { msg.wparam });
            if (msg.wparam == 0)
            {
                _EnablePastClipboardAsKeyStroke = false;
            }
            else
            {
                _EnablePastClipboardAsKeyStroke = true;
            }
        }

        /// <summary>
        /// Passes the received voice bytes to the listener unchanged.
        /// </summary>
        private void DispatchVoiceData(byte[] data)
        {
            _listener.OnReceiveVoiceChatData(data);
        }

        /// <summary>
        /// wparam is read as the VOICE_CHAT_EVENT, and lparam is passed through as its argument.
        /// Nothing is sent when no listener is set.
        /// </summary>
        private void HandleVoiceChatMsg(CommandMsg msg)
        {
            CLogger.LOG_INFO(ModuleName, "Command CMD_DESKTOP_TYPE_AUDIO_CHAT : {0}_{1}", new object[] { msg.wparam, msg.lparam });
            _listener?.OnUpdateVoiceChatEvent((VOICE_CHAT_EVENT)msg.wparam, msg.lparam);
        }

        /// <summary>
        /// Ping replies that arrive over TCP update the relay ping status. All others update the
        /// benchmark, if one exists.
        /// </summary>
        private void HandlePingMsg(uint tick, bool fromTcp)
        {
            if (fromTcp)
            {
                _quicRelayPingStatus.HandlePing(tick);
            }
            else
            {
                _benchmark?.UpdatePingAck(tick);
            }
        }

        /// <summary>
        /// Turns cursor blending on or off to match the streamer's support and stores the support
        /// flag in settings. The listener is always told the new cursor state as JSON.
        /// </summary>
        private void HandleCursorBlendmsg(bool supportBlendCursor)
        {
            bool local_cursor_mode = true;
            bool remote_cursor_mode = supportBlendCursor;
            CLogger.LOG_INFO(ModuleName, "Support remote cursor : Blend({0}), Local({1}, Remote({2})",
                            new object[] { supportBlendCursor, local_cursor_mode, remote_cursor_mode });

            if (remote_cursor_mode)
            {
                SendCommandMessage(CMD_ID.CMD_DESKTOP_CURSOR_BLEND_ON);

                // local_cursor_mode is always true here, so isShow is just the ShowRemoteCursor
                // setting.
                bool isShow = (!local_cursor_mode) ? true : _envData._Settings.ShowRemoteCursor;
                SendCommandMessage(CMD_ID.CMD_DESKTOP_CURSOR_IMAGE_STATUS, (isShow) ? (UInt32)CURSOR_SHOW_STATE.CURSOR_SHOW_STATE_SHOW : (UInt32)CURSOR_SHOW_STATE.CURSOR_SHOW_STATE_HIDDEN);
            }
            else
            {
                SendCommandMessage(CMD_ID.CMD_DESKTOP_CURSOR_BLEND_OFF);
            }
            _envData._Settings.SupportShowRmoteCursor = supportBlendCursor;

            // Runs in both branches, so the listener learns the support flag even when blending is
            // off.
            CursorStatesInSession cursorStates = new CursorStatesInSession(null);
            cursorStates.SupportBlendCursor = supportBlendCursor;
            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_UPDATE_INFO, (int)SOS_SESSION_INFO_TYPE.SOS_SESSION_INFO_TYPE_CURSER_SETTINGS, cursorStates.ToJsonString());
        }

        /// <summary>
        /// The streamer asks for one client value, chosen by wparam. The reply echoes wparam and
        /// lparam with the UTF-8 value, and is_str is true only for the account (SPID). An unknown
        /// type or an empty value gets an ack with wparam only and no payload. For example,
        /// TRIAL_TEAM always replies "1" or "0".
        /// </summary>
        private void HandleClientInfo(CommandMsg msg)
        {
            bool is_str = false;
            string result = string.Empty;
            CLIENT_INFO type = (CLIENT_INFO)msg.wparam;
            switch (type)
            {
                case CLIENT_INFO.CLIENT_INFO_UDID:
                    result = _envData.DeviceUUID;
                    break;
                case CLIENT_INFO.CLIENT_INFO_APPVERSION:
                    result = _envData.AppVersion;
                    break;
                case CLIENT_INFO.CLIENT_INFO_DEVICEID:
                    // The value sent is the enum member's name as text, not its number.
                    result = $"{DEV_TYPE.DEV_TYPE_WINDOWS}";
                    break;
                case CLIENT_INFO.CLIENT_INFO_SPID:
                    result = _envData.Account;
                    is_str = true;
                    break;
                case CLIENT_INFO.CLIENT_INFO_DISPLAYNAME:
                    result = GetDisplayName();
                    break;
                case CLIENT_INFO.CLIENT_INFO_PUBLIC_IP:
                    // Missing nested session info yields an empty string, which produces the ack
                    // with no payload.
                    result = _envData.apiSrsInfo?.Info?._SessionNotification?.SrcPublicIP ?? "";
                    break;
                case CLIENT_INFO.CLIENT_INFO_TRIAL_TEAM:
                    result = (_envData.apiSrsInfo?.Info?._SessionNotification?.TrialTeam ?? false) ? "1" : "0";
                    break;
            }

            if (result.Length > 0)
            {
                byte[] valueBuff = System.Text.Encoding.UTF8.GetBytes(result);
                SendCommandMessage(CMD_ID.CMD_DESKTOP_SEND_CLIENT_INFO_ACK_TO_STREAMER, msg.wparam, msg.lparam, valueBuff, is_str);
            }
            else
            {
                SendCommandMessage(CMD_ID.CMD_DESKTOP_SEND_CLIENT_INFO_ACK_TO_STREAMER, msg.wparam);
            }
        }
    }
}
