/*
 * Runs a background thread that sets up a clipboard channel to a remote server and keeps it open
 * with periodic hello messages. Run connects in a fixed order, where each step runs only if the
 * one before succeeded: RequestNewSessionInfo, then CreateSocketMgr, then AuthHandshake, then
 * StartTlvFeature. CreateSocketMgr can start a UDP connection built from the Quic settings
 * alongside a TLS TCP connection, keeps whichever one ends up usable as _socket, and disposes the
 * other under _socketLock. Outgoing bytes go through SendData tagged CLIPBOARD2, and incoming FTC
 * packets are passed to the listener in OnReceiveFTC.
 */
using System;
using System.Threading;
using System.Collections.Generic;
using System.Text;

using solmetix.Iris;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.JalbeLio;
using solmetix.Common;
using solmetix.Sessions;
using solmetix.definitions;

using System.Text.Json.Nodes;

namespace solmetix.SRRemoteOP
{
    public class SRClipboardOPCtrl: SRRemoteOPBase, ISocketManagerListener
    {
        /// <summary>
        /// Minimum gap, in GetTickCount milliseconds, between two hello messages. With PingTime
        /// 5000, a call at 12000 is skipped because 7000 &lt; 10000, and a call at 15000 sends.
        /// </summary>
        private const int SENDHELLO_TIMESPAN = 10000;
        /// <summary>
        /// Used as the tag on every log line this class writes.
        /// </summary>
        public override string ModuleName
        {
            get { return "CBoardOP"; }
        }

        /// <summary>
        /// Sent as the "compressor" capability in each hello message.
        /// </summary>
        public int CompressType { get; set; }

        public SRClipboardOPCtrl(
            IRemoteOPListener listener,
            string sessionID,
            string sessionKey,
            string serverName,
            string serverUUID)
        {
            // The listener is kept in arw, and OnReceiveFTC forwards received clipboard data to
            // it.
            arw = listener;

            _sessionID = sessionID;
            _sessionKey = sessionKey;
            _serverName = serverName;
            _serverUUID = serverUUID;
        }


        protected override void Run()
        {
            CLogger.LOG_INFO(ModuleName,
                "[" + _sessionID + "]" + "Clipboard2OP thread ++ ");

            int i = 0, retry = 0;
            while (IsRunning())
            {
                // Once a connection has succeeded, _firstConnection is false, so losing it ends
                // the thread here instead of reconnecting.
                if (!IsAlive())
                {
                    _socketStreamReady = false;
                    if (!_firstConnection)
                        break;

                    // The && chain short-circuits, so a failed step skips the rest. A handshake is
                    // never tried without a socket, and features never start before the handshake.
                    if (Common.ERROR_RESULT.ERROR_SUCCESS == RequestNewSessionInfo() &&
                        Common.ERROR_RESULT.ERROR_SUCCESS == CreateSocketMgr() &&
                        Common.ERROR_RESULT.ERROR_SUCCESS == AuthHandshake() &&
                        Common.ERROR_RESULT.ERROR_SUCCESS == StartTlvFeature())
                    {
                        _socketStreamReady = true;
                        _firstConnection = false;
                        // The first hello goes out right after connecting; later ones come from
                        // the loop below, limited by SENDHELLO_TIMESPAN.
                        SendHello(CompressType);
                    }
                    if (_firstConnection)
                    {
                        // After a failed attempt the loop waits up to 10 s (100 sleeps of 100 ms)
                        // but checks IsStopRunning on each sleep, so a stop request is seen within
                        // about 100 ms.
                        while (i < 100 && !IsStopRunning())
                        {
                            i++;
                            Thread.Sleep(100);
                        }
                        i = 0;
                        retry++;
                    }
                    if (IsStopRunning())
                    {
                        break;
                    }
                    // The check also passes after a success, because retry never exceeds 3 there.
                    // If every attempt fails, retry goes 1, 2, 3 and the loop goes on; the fourth
                    // failure makes it 4, which is logged and ends the thread. That gives four
                    // attempts in all.
                    if (retry <= 3)
                    {
                        Thread.Sleep(100);
                        continue;
                    }
                    CLogger.LOG_INFO(ModuleName, string.Format("[{0}]over retry cnt: {1}", _sessionID, retry));
                    break;
                }
                // Called about every 100 ms while connected; SendHello itself returns early until
                // 10 s have passed since the last hello.
                SendHello(CompressType);

                Thread.Sleep(100);
            }

            // Reached on stop, on loss of an established connection, or when retries run out; the
            // socket managers are released in each case.
            DestroySocketMgr();

            CLogger.LOG_INFO(ModuleName,
                "[" + _sessionID + "]" + "Clipboard2OP thread -- ");
        }

        public void OnLogMessage(string message)
        {
            CLogger.LOG_INFO(ModuleName, message);
        }

        /// <summary>
        /// Empty bodies here and in the callbacks below mean this control ignores those events.
        /// </summary>
        public void OnDispatchData(JalbeLioConn obj, TLV_TYPE type, byte[] payload)
        {

        }

        public void OnDispatchCmdMsg(byte[] payload)
        {

        }
        public void OnDispatchFTCData(byte[] payload)
        {

        }


        public void OnDisconnected(int err)
        {
            CLogger.LOG_ERR(ModuleName, "[{0}({1})][{2}][FTC] Remote sr mgr disconnected, error.", _serverName, _serverUUID, err);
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

        public void OnReceiveFTC(FTCInfo info)
        {
            // Passes the JSON part and the binary part of a received packet, each with its size,
            // to the listener unchanged.
            arw.OnClipboard2OPDataReceive(info.JsonBufferSize, info.JsonBuffer, info.DataBufferSize, info.DataBuffer);
        }

        public void OnHandleChatData(string data)
        {
        }

        public void OnJalbeLioConnected(JalbeLioConn obj, CONN_TYPE type)
        {
            // Runs only for the UDP manager once it reports a connection to the server. It then
            // asks that manager to connect to the peer; until that finishes, CreateSocketMgr keeps
            // polling the connection type.
            if (obj == _socketUDP && type == CONN_TYPE.UDP_SERVER)
            {
                JalbeLio.UdpConnPeerParam connParam = new JalbeLio.UdpConnPeerParam();
                connParam.DeviceKey = _connectInfo.QuicKey;
                connParam.EnableTurn = _connectInfo.QuicEnableTurn;
                connParam.EnableStun = _connectInfo.QuicEnableStun;
                connParam.EnableDirect = _connectInfo.QuicEnableDirect;
                // Registry values under HKCU at Consts.REG_KEY_PATH can override each of the Turn,
                // Stun and Direct flags taken from the connect info; the connect-info value is
                // passed as the second argument of GetBoolValue.
                CRegistry registry = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                connParam.EnableTurn = registry.GetBoolValue("EnableQUICTurn", connParam.EnableTurn);
                connParam.EnableStun = registry.GetBoolValue("EnableQUICStun", connParam.EnableStun);
                connParam.EnableDirect = registry.GetBoolValue("EnableQUICDirect", connParam.EnableDirect);
                connParam.ServerSide = false;
                connParam.EnableCertificateValidation = false;
                connParam.IdleTimeoutMs = 60000u;
                // If the peer connect call fails, the UDP manager is marked disconnected and
                // closed. The polling loop in CreateSocketMgr then sees UDP_DISCONNECTED and stays
                // on TCP.
                if (_socketUDP.UdpConnectPeer(connParam) != RESULT.RESULT_OK)
                {
                    _socketUDP.OnSocketDisconnected(REASON.UDP_DISCONNECT, false);
                    _socketUDP.Close();
                }
            }
        }

        public void OnJalbeLioDisconnected(JalbeLioConn obj, REASON reason, int statusCode)
        {
            // When the active socket drops, both managers that still exist are told with true as
            // the second argument; any other manager gets only its own notice with false.
            if (obj == _socket)
            {
                CLogger.LOG_INFO(ModuleName, $"[{obj.Name}] main socket disconnected - {reason}, 0x{statusCode:X}");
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
                ((JalbeLioMgr)obj).OnSocketDisconnected(reason, false);
        }

        protected override Common.ERROR_RESULT CreateSocketMgr()
        {
            // Any managers left from an earlier attempt are torn down first, so each call starts
            // with no sockets.
            DestroySocketMgr();
            if (_connectInfo == null)
                return ERROR_RESULT.ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED;
            JalbeLio.RESULT tr;

            // The timer starts here, before the UDP and TCP connect calls. The UDP wait below
            // therefore counts from this point, and time spent connecting TCP uses up part of it.
            PerformanceCounter tp = new PerformanceCounter();
            bool udp = false;
            // UDP is tried only when the server's QuicVersion matches QUIC.CURRENT_VERSION;
            // otherwise only TCP is used.
            if (_connectInfo.QuicVersion == QUIC.CURRENT_VERSION)
            {
                JalbeLio.UdpConnServerParam connParam = new UdpConnServerParam();
                connParam.AddrInfo.Host = _connectInfo.QuicServerHost;
                connParam.AddrInfo.Port = (ushort)_connectInfo.QuicServerPort;
                connParam.DeviceKey = _connectInfo.QuicKey;
                connParam.ConnTimeoutMs = (uint)(_connectInfo.QuicTimeoutMSec);
                connParam.EnableCertificateValidation = true;
                connParam.IdleTimeoutMs = 60000u;
                CRegistry registry = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                // The registry value QUICTimeout, if present, replaces the timeout from the
                // connect info.
                connParam.ConnTimeoutMs = (uint)registry.GetDWordValue("QUICTimeout", (int)connParam.ConnTimeoutMs);
                _socketUDP = new JalbeLioMgr("cbop_u", _serverUUID, _serverName,
                    this, this.OnJalbeLioConnected, this.OnJalbeLioDisconnected,
                    _connectInfo.EnableFIPS, _connectInfo.EnableTls13, _connectInfo.EnableIPV6);
                tr = _socketUDP.UdpConnectServer(connParam);
                // A failed UDP start is not an error for the method: the manager is disposed under
                // _socketLock and setup goes on with TCP alone.
                if (tr != RESULT.RESULT_OK)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"failed to connect udp, result {tr}");
                    lock (_socketLock)
                    {
                        _socketUDP.Dispose();
                        _socketUDP = null;
                    }
                }
                else
                {
                    udp = true;
                }
            }
            TcpConnParam tcpConn = new TcpConnParam();
            tcpConn.AddrInfo.Host = _connectInfo.Host;
            tcpConn.AddrInfo.Port = _connectInfo.Port;
            tcpConn.SendBufferSize = 0;
            tcpConn.ConnTimeoutMs = 5000;
            tcpConn.SendTimeoutMs = 60000;
            tcpConn.RecvTimeoutMs = 60000;
            tcpConn.SSL = true;
            // The certificate is checked only on relay connections, and on WebSocket relay, which
            // sets the check again below; direct peer SSL does not check it.
            tcpConn.SSLCheckCert = _connectInfo.IsRelayType() ? true : false;
            tcpConn.ConnSetting.Mode =
                _connectInfo.IsRelayType() ? JalbeLio.CONN_MODE.RELAY : JalbeLio.CONN_MODE.PEER_SSL;
            tcpConn.ConnSetting.StreamerSide = false;
            if (_connectInfo.IsRelayType())
            {
                tcpConn.ConnSetting.RelayKey = _connectInfo.RelayKey;
                tcpConn.ConnSetting.EnableTunnel = !_connectInfo.CloudRelayBridge;
                // WebSocket relay turns off tunnelling, sends the host name in the TLS handshake
                // and sets WsPath only for a path other than empty or "/". For example, "/ws" is
                // set and "/" is left unset.
                if (_connectInfo.EnableWebSocket)
                {
                    tcpConn.ConnSetting.Mode = JalbeLio.CONN_MODE.RELAY_WEBSOCKET;
                    tcpConn.ConnSetting.EnableTunnel = false;
                    tcpConn.SSLCheckCert = true;
                    tcpConn.SSLExtHostName = _connectInfo.Host;
                    if (_connectInfo.WebSocketPath.Length > 0 && _connectInfo.WebSocketPath != "/")
                    {
                        tcpConn.ConnSetting.WsPath = _connectInfo.WebSocketPath;
                    }
                }
            }

            _socketTCP = new JalbeLioMgr("cbop_t", _serverUUID, _serverName,
                this, this.OnJalbeLioConnected, this.OnJalbeLioDisconnected,
                _connectInfo.EnableFIPS, _connectInfo.EnableTls13, _connectInfo.EnableIPV6);

            // TcpConnect takes _stop by reference. TCP must succeed even when UDP started, because
            // the method returns a connect error here before looking at UDP.
            tr = _socketTCP.TcpConnect(tcpConn, ref _stop);
            CLogger.LOG_DEBUG(ModuleName, string.Format(" Try to connect result : {0}.", tr));
            if (tr != RESULT.RESULT_OK)
            {
                return ERROR_RESULT.ERROR_SOCKET_CONNECT_FAIL;
            }
            // TCP is the default channel; the loop below swaps in UDP only if the UDP peer
            // connection completes in time.
            _socket = _socketTCP;
            if (udp)
            {
                // Waits until QuicTimeoutMSec has passed on the timer; with 3000 ms the limit is
                // 3,000,000 µs. UDP_SERVER or 0 means the peer link is still pending, so the loop
                // sleeps 1 ms and checks again. UDP_DISCONNECTED gives up, and any other type
                // adopts UDP.
                while (tp.TimeUs < (ulong)(_connectInfo.QuicTimeoutMSec * 1000L))
                {
                    CONN_TYPE type;
                    _socketUDP.GetConnType(out type);
                    if (type == CONN_TYPE.UDP_SERVER || (int)type == 0)
                    {
                        Thread.Sleep(1);
                    }
                    else if (type == JalbeLio.CONN_TYPE.UDP_DISCONNECTED)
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
            CONN_TYPE conn;
            _socket.GetConnType(out conn);
            CLogger.LOG_INFO(ModuleName, string.Format("[{0}] Successfully connected! type : {1}", "clipboard_op", conn));

            // The manager that was not chosen is disposed under _socketLock, so only _socket stays
            // alive for the handshake and feature steps.
            if (_socket == _socketTCP)
            {
                lock (_socketLock)
                {
                    if (_socketUDP != null)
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
                    if (_socketTCP != null)
                    {
                        _socketTCP.Dispose();
                        _socketTCP = null;
                    }
                }
            }
            // Limits the kept socket to the CLIPBOARD2, FTC and FIDO TLV types.
            _socket.InitSupportedTlvs(new List<TLV_TYPE> { TLV_TYPE.CLIPBOARD2, TLV_TYPE.FTC, TLV_TYPE.FIDO });

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        protected override Common.ERROR_RESULT RequestNewSessionInfo()
        {

            // LAN connections skip the new-session request and count as success, so Run goes
            // straight on to creating sockets.
            if (IsByPassByLanConnection())
            {
                CLogger.LOG_INFO(ModuleName,
                    "[" + _sessionID + "] " +
                    "FTC " +
                    "[Multi-sessions] " +
                    "Bypass request new session info for LAN connection...");
                return ERROR_RESULT.ERROR_SUCCESS;
            }

            return SendRequestNewSession(
                "clipboard2op");
        }

        protected override string GetFeatureJsonAuthInfo()
        {
            // Produces the null-terminated auth JSON, for example
            // {"remoteSessionID":"s1","sessionKey":"k"} followed by a \0 character.
            JsonNode sJson = JsonNode.Parse("{}")!;
            sJson["remoteSessionID"] = _sessionID;
            sJson["sessionKey"] = _sessionKey;
            return sJson.ToJsonString() + "\0";
        }

        protected override int GetHandshakeAuthType(bool ack)
        {
            return ack ? 44 : 43;
        }

        protected override Common.ERROR_RESULT StartTlvFeature()
        {
            // Depends on CreateSocketMgr having set _socket; Run calls this last, after the
            // handshake.
            if (_socket == null)
                return ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
            JalbeLioMgr.SocketFeature feature = new JalbeLioMgr.SocketFeature();
            feature.enableFTC = false;
            feature.enableCB2 = true;
            // Enables only the clipboard feature, with FTC turned off. A failure either here or in
            // StartReceiving returns the same ERROR_SESSION_INIT_ALLSOCKET.
            if (_socket.IntiFeature(feature) != RESULT.RESULT_OK)
                return ERROR_RESULT.ERROR_SESSION_INIT_ALLSOCKET;

            if (_socket.StartReceiving(null) != RESULT.RESULT_OK)
                return ERROR_RESULT.ERROR_SESSION_INIT_ALLSOCKET;

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        public override Common.ERROR_RESULT SendData(byte[] data)
        {
            if (_socket == null)
            {
                CLogger.LOG_ERR(ModuleName, "[" + _sessionID + "] " + "Empty socket object, clipboard2op send data failed!");
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            // Every payload is sent as one CLIPBOARD2 TLV, and only the first item of the returned
            // tuple is checked. A send error is only logged; a missing socket is the only case
            // that returns an error code.
            RESULT tr = _socket.SendData(TLV_TYPE.CLIPBOARD2, data).Item1;
            if (tr != JalbeLio.RESULT.RESULT_OK)
            {
                CLogger.LOG_ERR(ModuleName,
                    string.Format("[{0}] Clipboard2op Send CB2 data error, error code:{1}", _sessionID, tr));
            }
            return ERROR_RESULT.ERROR_SUCCESS;
        }
        protected override void OnJalbeLioConnTlvRecv()
        {
        }

        private void SendHello(int compressType)
        {
            // The tick count taken here is used both for the throttle check and as the message id.
            uint currentTime = Win32.GetTickCount();
            if (Math.Abs((long)(currentTime - _ping.PingTime)) < SENDHELLO_TIMESPAN)
                return;
            _ping.PingTime = Win32.GetTickCount();

            // The "format" capability is a fixed list of values, sent unchanged in every hello.
            JsonArray parms = new JsonArray();
            parms.Add(1u);
            parms.Add(2u);
            parms.Add(16u);
            parms.Add(64u);
            parms.Add(512u);

            JsonNode jasonParse = JsonNode.Parse("{}")!;
            jasonParse["compressor"] = compressType;
            jasonParse["format"] = parms;

            // The message is a JSON object with id, type "hello" and capabilities holding the
            // compressor and format fields.
            JsonNode value = new JsonObject();
            value["id"] = currentTime.ToString();
            value["type"] = "hello";
            value["capabilities"] = jasonParse;

            string tmpStr = value.ToJsonString();
            byte[] tmp = Encoding.UTF8.GetBytes(tmpStr);

            solmetix.Iris.FTCHeader clipboard2Header = new solmetix.Iris.FTCHeader();
            // JsonLength is the character count of the JSON string, and DataLength 0 matches that
            // nothing is sent after the JSON.
            clipboard2Header.JsonLength = (uint)tmpStr.Length;
            clipboard2Header.DataLength = 0;

            // The 8-byte header buffer is filled by Read and sent as its own SendData call before
            // the JSON bytes; both calls go out as CLIPBOARD2 TLVs.
            byte[] byHeader = new byte[8];
            clipboard2Header.Read(byHeader, 0, byHeader.Length);
            SendData(byHeader);

            SendData(tmp);
        }
    }
}
