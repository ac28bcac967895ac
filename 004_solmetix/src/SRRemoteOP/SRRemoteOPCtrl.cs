/*
 * Implements the remote-operation client that carries USB and file-transfer traffic. A background
 * thread looks up session info, opens sockets, authenticates and starts receiving, then pings the
 * server once a second while the link stays up. CreateSocketMgr tries a QUIC (UDP) channel
 * alongside TLS over TCP, keeps whichever connects and disposes the other. Socket events come back
 * through the ISocketManagerListener callbacks: server command replies update ping latency and FTC
 * data is forwarded to the listener, while the media and other data-channel callbacks are empty.
 * SendData and SendUsbData write to the chosen socket from outside the thread.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.JalbeLio;
using solmetix.Utilities;
using static solmetix.JalbeLio.JalbeLioMgr;

namespace solmetix.SRRemoteOP
{
    public class SRRemoteOPCtrl : SRRemoteOPBase, ISocketManagerListener
    {
        public override string ModuleName => "RemoteOP";

        /// <summary>
        /// Only stores the identifiers; no connection is made until StartConnect starts the thread.
        /// </summary>
        public SRRemoteOPCtrl(IRemoteOPListener listener, string sessionID, string sessionKey, string serverName, string serverUUID)
        {
            arw = listener;
            _sessionID = sessionID;
            _sessionKey = sessionKey;
            _serverName = serverName;
            _serverUUID = serverUUID;
        }

        /// <summary>
        /// Each pass either (re)connects when IsAlive is false or sends a ping when it is true,
        /// then sleeps 10 ms. However the loop ends, the sockets are destroyed afterwards.
        /// </summary>
        protected override void Run()
        {
            Log.CLogger.LOG_INFO(ModuleName, "[" + _sessionID + "]RemoteOP thread ++ ");

            while (IsRunning())
            {
                if (!IsAlive())
                {
                    _socketStreamReady = false;
                    // Without auto-reconnect, a link lost after the first connection leaves the
                    // loop idling until the thread is stopped.
                    if (_firstConnection || _autoReconnect)
                    {
                        if (_firstConnection)
                        {
                            // connect immediately
                            _firstConnection = false;
                        }
                        else
                        {
                            // reconnect interval
                            long nFreq = 0;
                            long nTimeStart = 0;
                            long nTimeEnd = 0;
                            Win32.QueryPerformanceFrequency(ref nFreq);
                            Win32.QueryPerformanceCounter(ref nTimeStart);

                            // Spins until the interval passes or the thread is stopped. Elapsed
                            // microseconds are ticks*1000000/frequency; with a frequency of
                            // 10,000,000, a delta of 100,000,010 ticks gives 10,000,001 us, just
                            // over the 10,000,000 us limit.
                            while (true)
                            {
                                if (IsStopRunning() || !IsRunning())
                                {
                                    break;
                                }
                                Win32.QueryPerformanceCounter(ref nTimeEnd);
                                if ((nTimeEnd - nTimeStart) * 1000000 / nFreq > OP_RECONNECT_INTERVAL_SEC * 1000000L)
                                {
                                    break;
                                }
                            }
                        }

                        // 1. Request new session information - IP, Port, (UDP, KEY)
                        if (IsStopRunning() || !IsRunning())
                        {
                            break;
                        }
                        // A failed lookup retries from the top only under auto-reconnect, this
                        // time with the reconnect delay since _firstConnection is now false;
                        // continue also skips the 10 ms sleep.
                        if (RequestNewSessionInfo() != ERROR_RESULT.ERROR_SUCCESS)
                        {
                            if (!_autoReconnect)
                            {
                                break;
                            }
                            continue;
                        }

                        // 2. Create socket manager and connect to it
                        if (IsStopRunning() || !IsRunning() || CreateSocketMgr() != ERROR_RESULT.ERROR_SUCCESS)
                        {
                            if (!_autoReconnect)
                            {
                                break;
                            }
                            continue;
                        }

                        // 3. Handshake & Auth
                        if (IsStopRunning() || !IsRunning() || AuthHandshake() != ERROR_RESULT.ERROR_SUCCESS)
                        {
                            // Handshake or feature failures end the thread even with
                            // auto-reconnect on.
                            break;
                        }

                        // 4. Socket Feature create
                        if (IsStopRunning() || !IsRunning() || StartTlvFeature() != ERROR_RESULT.ERROR_SUCCESS)
                        {
                            break;
                        }
                        // Marked ready only after all four steps; IsSocketStreamReady reports
                        // this.
                        _socketStreamReady = true;
                    }
                }
                else
                {
                    // Check ping
                    SendPing();
                }
                // Sleep some time
                Thread.Sleep(10);
            }
            // Destroy socket
            DestroySocketMgr();

            Log.CLogger.LOG_INFO(ModuleName, "[" + _sessionID + "]RemoteOP thread -- ");
        }

        /// <summary>
        /// Throttles to one ping per 1000 ms of GetTickCount. The send time goes in wparam so the
        /// echoed reply can yield latency, and the latest latency is sent along. Timeout counts
        /// pings sent since the last reply, which OnDispatchCmdMsg resets to 0; every 15th count is
        /// logged.
        /// </summary>
        private bool SendPing()
        {
            if (_socket == null)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Empty socket object.");
                return false;
            }

            if (Math.Abs(Win32.GetTickCount() - _ping.PingTime) < 1000)
            {
                return false;
            }
            _ping.PingTime = Win32.GetTickCount();

            CommandMsgPing msg = new CommandMsgPing();
            msg.pluginID = 0;
            msg.msgType = 1;
            msg.wparam = _ping.PingTime;
            msg.latency = _ping.Latency;

            // The ping is serialized into a fixed 64-byte buffer; anything shorter is treated as a
            // failed ping.
            byte[] data = new byte[64];
            Int32 dataLength = msg.Read(data, 0, 64);
            if (dataLength < 64)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Send ping error, invalid data length({0}/{1})", dataLength, 64);
                return false;
            }
            var (err, _) = _socket.SendData(TLV_TYPE.CMD_C2S, data);
            if (RESULT.SUCCESS != err)
            {
                Log.CLogger.LOG_ERR(ModuleName, $"Send ping failed, code ({err})");
                return false;
            }
            _ping.Timeout++;
            if (_ping.Timeout % 15 == 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, $"ping timeout ({_ping.Timeout})");
            }
            return true;
        }

        #region [JalbeLioMgr]
        public void OnLogMessage(string message)
        {
            Log.CLogger.LOG_INFO(ModuleName, message);
        }

        /// <summary>
        /// Only server-to-client command TLVs are handled; other types are dropped.
        /// </summary>
        public void OnDispatchData(JalbeLioConn obj, TLV_TYPE type, byte[] payload)
        {
            if (type == TLV_TYPE.CMD_S2C)
            {
                OnDispatchCmdMsg(payload);
            }
        }

        /// <summary>
        /// msgType 1 is the ping reply: latency is now minus the echoed send time, so a ping sent
        /// at tick 5000 and answered at 5040 gives 40, and Timeout goes back to 0.
        /// </summary>
        public void OnDispatchCmdMsg(byte[] payload)
        {
            CommandMsg msg = new CommandMsg();
            msg.Write(payload, 0, payload.Length);

            if (msg.msgType == 1)
            {
                _ping.Latency = Win32.GetTickCount() - msg.wparam;
                _ping.Counter++;
                _ping.Timeout = 0;

            }
        }
        public void OnDisconnected(int err)
        {
            Log.CLogger.LOG_ERR(ModuleName, "[{0}({1})][{2}][FTC] Remote sr mgr disconnected, error.", _serverName, _serverUUID, err);
        }

        public void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideType)
        {
        }

        public void OnReceiveAudio(byte[] data, int len, int timestamp)
        {
        }

        public void OnReceiveAudioSample(AudioFormat format)
        {
        }

        public void OnInitAudioQuality()
        {
        }

        public void OnReceiveAudioQualityFmt(AudioQualityFmt audioQualityFmt)
        {
        }

        public void OnReceiveAudioQualityMenuChange(bool isEnable)
        {
        }

        public void OnReceiveRemoteMicFormat(AudioFormat format)
        {
        }

        public void OnHandleFileManagerInfo(SrDataCh.DataPacket pkg, int fileType, byte[] data, int len, string filePath)
        {
        }

        public void OnHandleCursorInfo(byte[] data)
        {
        }

        public void OnHandleClipboardInfo(byte[] data)
        {
        }

        public void OnHandlePrintInfo(byte[] data, string fileName)
        {
        }

        public void OnHandleTerminalSessionInfo(string data)
        {
        }

        public void OnHandleMultiMonitorInfo(string data)
        {
        }

        public void OnHandleSrsSettingInfo(string data)
        {
        }

        public void OnHandleFTCFileRequest(string data)
        {
        }

        public void OnHandleFileDrag(string data)
        {
        }


        public void OnHandleFileCP(string data)
        {
        }

        public void OnHandleDataChCommand(string data)
        {
        }

        public void OnHandleDataChCmpt(string data)
        {
        }

        /// <summary>
        /// FTC data goes to the listener only if one is set.
        /// </summary>
        public void OnReceiveFTC(FTCInfo info)
        {
            arw?.OnRemoteUsbOpDataReceive(info);
        }

        public void OnHandleChatData(string data)
        {
        }

        /// <summary>
        /// Fires when the UDP manager reaches the server, and the client then starts the peer
        /// connection. Registry values under the current user override the TURN, STUN and direct
        /// flags taken from _connectInfo, and certificate validation is off on this leg. If
        /// UdpConnectPeer fails, the manager is marked disconnected and closed.
        /// </summary>
        public void OnJalbeLioConnected(JalbeLioConn obj, CONN_TYPE type)
        {
            if (obj == _socketUDP && type == CONN_TYPE.UDP_SERVER)
            {
                // prepare QUIC new connection
                UdpConnPeerParam peerParams = new UdpConnPeerParam();
                peerParams.DeviceKey = _connectInfo.QuicKey;
                peerParams.EnableTurn = _connectInfo.QuicEnableTurn;
                peerParams.EnableStun = _connectInfo.QuicEnableStun;
                peerParams.EnableDirect = _connectInfo.QuicEnableDirect;
                CRegistry registry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                peerParams.EnableTurn = registry.GetBoolValue("EnableQUICTurn", peerParams.EnableTurn);
                peerParams.EnableStun = registry.GetBoolValue("EnableQUICStun", peerParams.EnableStun);
                peerParams.EnableDirect = registry.GetBoolValue("EnableQUICDirect", peerParams.EnableDirect);
                peerParams.ServerSide = false;
                peerParams.EnableCertificateValidation = false;
                peerParams.IdleTimeoutMs = 60000;

                if (RESULT.SUCCESS != _socketUDP.UdpConnectPeer(peerParams))
                {
                    _socketUDP.OnSocketDisconnected(REASON.UDP_DISCONNECT, false);
                    _socketUDP.Close();
                }
            }
        }

        /// <summary>
        /// Losing the main socket passes the disconnect to both managers with the flag true; any
        /// other manager only handles its own disconnect, with the flag false.
        /// </summary>
        public void OnJalbeLioDisconnected(JalbeLioConn obj, REASON reason, int statusCode)
        {
            if (obj == _socket)
            {
                CLogger.LOG_INFO(ModuleName, $"[{obj.Name}] main socket disconnected - {reason}, 0x{statusCode:X}");
                // Main Socket disconnected, close other sockets
                if (_socketTCP != null)
                {
                    _socketTCP.OnSocketDisconnected(reason, true);
                }
                if (_socketUDP != null)
                {
                    _socketUDP.OnSocketDisconnected(reason, true);
                }
            }
            else
            {
                ((JalbeLioMgr)obj).OnSocketDisconnected(reason, false);
            }
        }
        #endregion
        /// <summary>
        /// Starts from a clean state by destroying any previous managers. A QUIC attempt is made
        /// only when QuicVersion matches the current version, TCP is always attempted, and a TCP
        /// failure returns ERROR_SOCKET_CONNECT_FAIL whatever happened with QUIC.
        /// </summary>
        protected override ERROR_RESULT CreateSocketMgr()
        {
            DestroySocketMgr();
            if (_connectInfo == null)
            {
                return ERROR_RESULT.ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED;
            }

            RESULT ret = RESULT.ERROR_SOCKET_SHUTDOWN;
            // Its TimeUs bounds the QUIC wait further down.
            PerformanceCounter pc = new PerformanceCounter();
            bool isQUICSocketCreated = false;

            if (_connectInfo.QuicVersion == QUIC.CURRENT_VERSION)
            {
                // QUIC
                UdpConnServerParam param = new UdpConnServerParam();
                param.AddrInfo.Host = _connectInfo.QuicServerHost;
                param.AddrInfo.Port = (UInt16)_connectInfo.QuicServerPort;
                param.DeviceKey = _connectInfo.QuicKey;
                param.ConnTimeoutMs = (UInt32)_connectInfo.QuicTimeoutMSec;
                param.EnableCertificateValidation = true;
                param.IdleTimeoutMs = 60000;

                CRegistry registry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                // A QUICTimeout registry value replaces the server-supplied timeout, which serves
                // as the default when it is absent.
                param.ConnTimeoutMs = (UInt32)registry.GetDWordValue("QUICTimeout", (Int32)param.ConnTimeoutMs);

                _socketUDP = new JalbeLioMgr("remoteop_u", _serverUUID, _serverName, this, OnJalbeLioConnected, OnJalbeLioDisconnected,
                    _connectInfo.EnableFIPS, _connectInfo.EnableTls13, _connectInfo.EnableIPV6);
                // A UDP failure is not fatal: the manager is dropped and the TCP path continues
                // alone.
                if (RESULT.SUCCESS != (ret = _socketUDP.UdpConnectServer(param)))
                {
                    CLogger.LOG_DEBUG(ModuleName, $"failed to connect udp, result {ret}");
                    lock (_socketLock)
                    {
                        _socketUDP.Dispose();
                        _socketUDP = null;
                    }
                }
                else
                {
                    isQUICSocketCreated = true;
                }
            }

            TcpConnParam tcpParam = new TcpConnParam();
            tcpParam.AddrInfo.Host = _connectInfo.Host;
            tcpParam.AddrInfo.Port = _connectInfo.Port;
            tcpParam.SendBufferSize = 0;            //Use System
            tcpParam.ConnTimeoutMs = 5000;          //5sec
            tcpParam.SendTimeoutMs = 60000;         //60sec
            tcpParam.RecvTimeoutMs = 60000;         //60sec
            tcpParam.SSL = true;
            // Certificates are checked only for relay connections; direct peer connections use SSL
            // without the check.
            tcpParam.SSLCheckCert = _connectInfo.IsRelayType() ? true : false;
            tcpParam.ConnSetting.Mode = _connectInfo.IsRelayType() ? CONN_MODE.RELAY_RAWTCP : CONN_MODE.PEER_RAWTCP;
            tcpParam.ConnSetting.StreamerSide = false;
            if (_connectInfo.IsRelayType())
            {
                tcpParam.ConnSetting.RelayKey = _connectInfo.RelayKey;
                tcpParam.ConnSetting.EnableTunnel = !_connectInfo.CloudRelayBridge;
                // WebSocket relay overrides the mode, turns tunnelling off and sends the host as
                // the SSL extension host name; an empty path or "/" leaves WsPath unset.
                if (_connectInfo.EnableWebSocket)
                {
                    tcpParam.ConnSetting.Mode = CONN_MODE.RELAY_WEBSOCKET;
                    tcpParam.ConnSetting.EnableTunnel = false;
                    tcpParam.SSLExtHostName = _connectInfo.Host;
                    if (_connectInfo.WebSocketPath.Length > 0 &&
                        _connectInfo.WebSocketPath != "/")
                    {
                        tcpParam.ConnSetting.WsPath = _connectInfo.WebSocketPath;
                    }
                }
            }

            _socketTCP = new JalbeLioMgr("remoteop_t", _serverUUID, _serverName, this, OnJalbeLioConnected, OnJalbeLioDisconnected,
                _connectInfo.EnableFIPS, _connectInfo.EnableTls13, _connectInfo.EnableIPV6);
            // _stop is passed by reference so the connect call can see Dispose setting it.
            ret = _socketTCP.TcpConnect(tcpParam, ref this._stop);
            CLogger.LOG_DEBUG(ModuleName, $" Try to connect result : {ret}.");
            if (ret != RESULT.SUCCESS)
            {
                return ERROR_RESULT.ERROR_SOCKET_CONNECT_FAIL;
            }

            // Check Socket Type
            _socket = _socketTCP;
            // TCP is the default; QUIC replaces it only if it reaches a connected state within
            // QuicTimeoutMSec. UDP_SERVER and RAWTCP_CLIENT mean still pending and are polled
            // every 1 ms, UDP_DISCONNECTED gives up, and any other type wins. A 3000 ms timeout
            // allows up to 3,000,000 us.
            if (isQUICSocketCreated)
            {
                while (pc.TimeUs < ((UInt64)_connectInfo.QuicTimeoutMSec * 1000))
                {
                    CONN_TYPE connType;
                    _socketUDP.GetConnType(out connType);
                    if ((connType == CONN_TYPE.UDP_SERVER) || (connType == CONN_TYPE.RAWTCP_CLIENT))
                    {
                        Thread.Sleep(1);
                        continue;
                    }
                    else if (connType == CONN_TYPE.UDP_DISCONNECTED)
                    {
                        break;
                    }

                    _socketUDP.Connected = true;
                    _socket = _socketUDP;
                    break;
                }
            }

            CONN_TYPE type;
            _socket.GetConnType(out type);
            CLogger.LOG_INFO(ModuleName, $"[remote_op] Successfully connected! type : {type}");

            // Only the chosen manager survives; the other is disposed under the lock.
            if (_socket == _socketTCP)
            {
                lock (_socketLock)
                {
                    if (null != _socketUDP)
                    {
                        _socketUDP.Dispose();
                        _socketUDP = null;
                    }
                }
            }
            else
            {
                lock (_socketLock)
                {
                    if (null != _socketTCP)
                    {
                        _socketTCP.Dispose();
                        _socketTCP = null;
                    }
                }
            }
            // Declares the TLV types this session uses: command traffic both ways, the command
            // channel and the FTC channel.
            _socket.InitSupportedTlvs(new List<TLV_TYPE>() { TLV_TYPE.CMD_S2C, TLV_TYPE.CMD_C2S, TLV_TYPE.CMD_CH, TLV_TYPE.FTC_CH });
            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// LAN connections keep the current _connectInfo; others ask the listener with the "usbOp"
        /// type.
        /// </summary>
        protected override ERROR_RESULT RequestNewSessionInfo()
        {
            if (IsByPassByLanConnection())
            {
                CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] FTC [Multi-sessions] Bypass request new session info for LAN connection...");
                return ERROR_RESULT.ERROR_SUCCESS;
            }
            return SendRequestNewSession("usbOp");
        }

        /// <summary>
        /// Builds the auth JSON from the session ID and key, ending with a NUL character.
        /// </summary>
        protected override string GetFeatureJsonAuthInfo()
        {
            JsonNode info = JsonNode.Parse("{}");
            info["remoteSessionID"] = _sessionID;
            info["sessionKey"] = _sessionKey;
            return info.ToJsonString() + '\0';
        }

        protected override int GetHandshakeAuthType(bool ack)
        {
            if (!ack)
            {
                return (int)TLVS_MSGTYPE.TLVS_MSGTYPE_AUTH;
            }
            return (int)TLVS_MSGTYPE.TLVS_MSGTYPE_AUTH_ACK;
        }

        /// <summary>
        /// StartReceiving runs only if feature setup with FTC enabled succeeds; either failure
        /// gives ERROR_SESSION_INIT_ALLSOCKET.
        /// </summary>
        protected override ERROR_RESULT StartTlvFeature()
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
            }
            SocketFeature feature = new SocketFeature();
            feature.enableFTC = true;
            if (_socket.IntiFeature(feature) != RESULT.SUCCESS || _socket.StartReceiving(null) != RESULT.SUCCESS)
            {
                return ERROR_RESULT.ERROR_SESSION_INIT_ALLSOCKET;
            }
            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Sends the whole buffer as a FILE TLV; null or empty data is rejected before the socket
        /// is touched.
        /// </summary>
        public override ERROR_RESULT SendData(byte[] data)
        {
            ERROR_RESULT ret = ERROR_RESULT.ERROR_UNKNOWN;
            if (_socket == null)
            {
                ret = ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
            }
            else if (data == null || data.Length == 0)
            {
                ret = ERROR_RESULT.ERROR_SESSION_WRONG_PARAMETER;
            }
            else
            {
                var (result, _) = _socket.SendData(TLV_TYPE.FILE, data);
                if (result != RESULT.SUCCESS)
                {
                    ret = ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;
                    CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Send FTC data error, error code:{result}");
                }
                else
                {
                    ret = ERROR_RESULT.ERROR_SUCCESS;
                }
            }
            return ret;
        }

        /// <summary>
        /// Hands a JSON header and payload to the FTC channel send and returns the socket layer's
        /// RESULT directly.
        /// </summary>
        public RESULT SendUsbData(byte[] btJson, byte[] data)
        {
            if (_socket == null)
            {
                return RESULT.ERROR_NOT_INIT;
            }
            return _socket.SendFTCCHData(btJson, data);
        }
        protected override void OnJalbeLioConnTlvRecv()
        {
            // do nothing
        }
    }
}
