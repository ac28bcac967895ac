/*
 * Keeps one TLS socket to an API broker and exchanges framed messages over it. Each message is a
 * BkDataHeader struct followed by an optional JSON part and an optional raw data part, and the
 * header carries the lengths of both parts. Run is the handler's worker loop: it connects through
 * CreateSocketMgr, sends the basic-auth message with DoBasicAuth, and then calls RecvData again
 * and again, which reads one header at a time and hands results to the IToolSessionListener given
 * to the constructor. The public Do* methods build JSON requests and send them through
 * SendInternalData, which writes the header and its parts under a lock. Login state such as SPID,
 * region and server URLs lives in properties; Reset clears it when the account changes, and the
 * server-info reply fills part of it in.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.JalbeLio;
using solmetix.Utilities;

namespace solmetix.SRRemoteOP
{
    /// <summary>
    /// Specialises SRRemoteOPBase for the API channel. Base members such as _connectInfo, _stop,
    /// _firstConnection, _autoReconnect and _socketStreamReady are read and written here, and the
    /// overrides below supply socket creation, sending and auth info.
    /// </summary>
    public class SRAPIHandler : SRRemoteOPBase
    {
        public const int INTERVAL_MSEC_HEARTBEAT = 1000;
        public const string SOCKET_NAME = "api_op";
        /// <summary>
        /// Largest piece, in bytes, that SendInternalData passes to one SendData call. RecvPayload
        /// also uses it as the free-space threshold of its 317,200-byte buffer.
        /// </summary>
        public const int SIZE_INCREMENTAL = 60000;

        /// <summary>
        /// Set by CreateSocketMgr. The connect and disconnect callbacks compare against this
        /// reference to tell the main socket from other connections.
        /// </summary>
        protected JalbeLioConn _socketConn;
        private IToolSessionListener _listener;
        /// <summary>
        /// Together with a non-null _socketConn this decides IsAlive. CreateSocketMgr and the
        /// connect callback set it to true; the main socket's disconnect callback sets it to false.
        /// </summary>
        private bool _connected = false;

        public override string ModuleName { 
            get { return "SRAPIHandler"; } 
        }

        public string Region { get; set; } = "us";
        public int AuthNumber { get; set; } = -1;
        public int StbNumber { get; set; } = -1;
        public int SosNumber { get; set; } = -1;
        public int SbaNumber { get; set; } = -1;
        public int AuthMethod { get; set; }
        public int ListMode { get; set; } = 2;
        public int ShareMode { get; set; } = 2;
        public string APIServerUrl { get; set; } = string.Empty;
        public string TrackingServerUrl { get; set; } = string.Empty;
        public string XAuthToken { get; set; } = string.Empty;
        public string SPID { get; set; } = string.Empty;
        public string Password { get; set; } = string.Empty;
        public int TwoSVMode { get; set; }
        public bool TwoSVTrust { get; set; }
        /// <summary>
        /// True only when AuthMethod is 2 and an XAuthToken is held. The same value 2 makes
        /// DoVerify send is_sso as 1.
        /// </summary>
        public bool IsLoginWithSSO {
            get {
                if (AuthMethod == 2 && !string.IsNullOrEmpty(XAuthToken)) {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Held for the whole of one SendInternalData call, so that one caller's header and payload
        /// pieces are not interleaved on the socket with another caller's.
        /// </summary>
        readonly object _lockSend = new object();

        public SRAPIHandler (IToolSessionListener listener) {
            _listener = listener;
        }

        /// <summary>
        /// Routes the socket library's log lines into CLogger under this module's name. DEBUG, and
        /// any level not listed, become debug entries.
        /// </summary>
        public void OnLog(JalbeLioConn obj, JalbeLio.LOG_LEVEL level, string msg)
        {
            switch (level)
            {
                case JalbeLio.LOG_LEVEL.INFO:
                    CLogger.LOG_INFO(ModuleName, msg);
                    break;
                case JalbeLio.LOG_LEVEL.ERROR:
                    CLogger.LOG_ERR(ModuleName, msg);
                    break;
                case JalbeLio.LOG_LEVEL.DEBUG:
                default:
                    CLogger.LOG_DEBUG(ModuleName, msg);
                    break;
            }
        }

        /// <summary>
        /// Only the main socket marks the handler connected; other connections reporting here are
        /// only logged.
        /// </summary>
        public void OnJalbeLioConnected (JalbeLioConn obj, CONN_TYPE type)
        {
            CLogger.LOG_INFO(ModuleName, " socket {0} connected", obj.Name);
            if (obj == _socketConn) {
                _connected = true;
            }
        }

        /// <summary>
        /// Clearing _connected for the main socket makes IsAlive false, so Run's next pass either
        /// reconnects (when _autoReconnect is set) or idles. Any other connection is handed to
        /// JalbeLioMgr.OnSocketDisconnected instead.
        /// </summary>
        public void OnJalbeLioDisconnected (JalbeLioConn obj, REASON reason, int statusCode)
        {
            if (obj == _socketConn)
            {
                _connected = false;
                CLogger.LOG_INFO(ModuleName, "[{0}] main socket disconnected - {1}, 0x{2:X8}", 
                                obj.Name, reason, statusCode);
                return;
            }

            JalbeLioMgr asm = (JalbeLioMgr)(object)obj;
            if (asm != null)
            {
                asm.OnSocketDisconnected(reason, false);
            }
        }

        /// <summary>
        /// Worker loop with two states. While not alive, it connects and sends basic auth, but only
        /// on the first pass or when _autoReconnect is set; any failure there ends the loop for
        /// good. While alive and past auth, it blocks in RecvData for one message per pass. The
        /// loop stops when IsRunning turns false or IsStopRunning turns true, and the socket
        /// manager is destroyed on the way out.
        /// </summary>
        protected override void Run()
        {
            CLogger.LOG_INFO(ModuleName, " thread ++ ");

            PerformanceCounter pc = new PerformanceCounter();

            while (IsRunning() && !IsStopRunning())
            {
                // FIRST CONNECTION
                if (IsAlive() == false)
                {
                    // Cleared before reconnecting, so HasPassedAuth stays false until basic auth
                    // has been sent on the new socket.
                    _socketStreamReady = false;

                    if (_firstConnection == true || _autoReconnect == true)
                    {
                        if (_firstConnection == true)
                        {
                            // Only the very first attempt skips the wait below; later reconnects
                            // go through it.
                            _firstConnection = false;
                        }
                        else
                        {
                            // Busy-waits on the Win32 performance counter. Elapsed ticks times
                            // 1,000,000, divided by ticks per second, gives microseconds. With a
                            // 10,000,000 Hz counter, for example, the loop ends at 110 ticks, just
                            // over 10 µs. A stop request ends the wait early.
                            Int64 frequency = 0, st_time = 0, ed_time = 0;
                            Win32.QueryPerformanceFrequency(ref frequency);
                            Win32.QueryPerformanceCounter(ref st_time);
                            do
                            {
                                if (IsStopRunning() == true || IsRunning() == false)
                                {
                                    break;
                                }
                                Win32.QueryPerformanceCounter(ref ed_time);
                            }
                            while (((ed_time - st_time) * 1000000) / frequency <= 10);
                        }

                        // Checked again so that a stop raised during the wait does not start a new
                        // connection.
                        if (IsStopRunning() == true || IsRunning() == false)
                        {
                            break;
                        }

                        // A connection failure ends the loop instead of retrying, even when
                        // auto-reconnect is on.
                        ERROR_RESULT rc = CreateSocketMgr();
                        if (rc != ERROR_RESULT.ERROR_SUCCESS)
                        {
                            CLogger.LOG_ERR(ModuleName, "Failed to connect to api broker");
                            break;
                        }

                        // DoBasicAuth only reports whether the Auth message was written. The
                        // broker's AuthAck arrives later through RecvData.
                        if (DoBasicAuth() == false) 
                        {
                            CLogger.LOG_ERR(ModuleName, "Basic auth failed!");
                            break;
                        }

                        // basic authentication(handshake and auth) succeeds here.
                        pc.Reset();
                        // From here HasPassedAuth is true, which lets the following passes call
                        // RecvData.
                        _socketStreamReady = true;
                    }
                }
                // AUTH CHECK
                else if (HasPassedAuth() && RecvData() == false) 
                {
                    // Skips the sleep whenever RecvData returns false, which includes errors,
                    // unknown types and a heartbeat with no payload. The next receive then starts
                    // at once.
                    continue;
                }

                // Reached while idle, while not yet past auth, and after a receive that returned
                // true. It paces the loop so the unconnected states do not spin.
                Thread.Sleep(10);
            }

            // Runs however the loop ended, including the break paths after a failed connect or
            // auth.
            DestroySocketMgr();

            CLogger.LOG_INFO(ModuleName, " thread -- ");
        }

        /// <summary>
        /// Builds a new TLS TCP connection to _connectInfo's host and port and registers this
        /// class's callbacks on it. Returns ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED when no connect
        /// info is set, and ERROR_SOCKET_CONNECT_FAIL when TcpConnect does not return OK.
        /// </summary>
        protected override ERROR_RESULT CreateSocketMgr()
        {
            // DestroySocketMgr runs before _socketConn is overwritten by the new connection
            // object.
            DestroySocketMgr();

            if (_connectInfo == null)
            {
                return ERROR_RESULT.ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED;
            }

            TcpConnParam tcpInfo = new TcpConnParam();
            RESULT rc = RESULT.OK;

            tcpInfo.AddrInfo.Host = _connectInfo.Host;
            tcpInfo.AddrInfo.Port = _connectInfo.Port;
            tcpInfo.SendBufferSize = 65535u;
            tcpInfo.ConnTimeoutMs = 10000;
            tcpInfo.SendTimeoutMs = 10000;
            // RecvData blocks on the next header, so this 60-second receive limit bounds how long
            // one pass of Run can wait for the broker. Connect and send use 10 seconds.
            tcpInfo.RecvTimeoutMs = 60000;
            tcpInfo.SSL = true;
            tcpInfo.SSLCheckCert = false;
            tcpInfo.ConnSetting.Mode = CONN_MODE.NONE;
            tcpInfo.ConnSetting.StreamerSide = false;

            _socketConn = new JalbeLioConn(SOCKET_NAME,
                            new Action<JalbeLioConn, JalbeLio.LOG_LEVEL, string>(OnLog),
                            new Action<JalbeLioConn, CONN_TYPE>(OnJalbeLioConnected),
                            new Action<JalbeLioConn, REASON, int>(OnJalbeLioDisconnected));

            _socketConn.Init(JalbeLioBase.EnvParam);

            // _stop is passed by reference here, as in every Send and Recv below, so the library
            // sees its current value rather than a copy.
            rc = _socketConn.TcpConnect(tcpInfo, ref _stop);

            CLogger.LOG_DEBUG(ModuleName, string.Format(" Try to connect result : {0}.", rc));

            if (rc != JalbeLio.RESULT.OK)
            {
                return ERROR_RESULT.ERROR_SOCKET_CONNECT_FAIL;
            }

            // Set here as well as in the connect callback, so IsAlive is already true when Run
            // calls DoBasicAuth right after this returns.
            _connected = true;

            CONN_TYPE conn_type;
            _socketConn.GetConnType(out conn_type);
            CLogger.LOG_INFO(ModuleName, "[{0}] Successfully connected! type : {1}", _socketConn.Name, conn_type);

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// No extra session info is needed on this channel; it always reports success.
        /// </summary>
        protected override ERROR_RESULT RequestNewSessionInfo()
        {
            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Builds the base class's auth JSON from _sessionID and _sessionKey. The returned string
        /// has a NUL character appended after the JSON text.
        /// </summary>
        protected override string GetFeatureJsonAuthInfo()
        {
            JsonNode n_jsonInfo = JsonNode.Parse("{}")!;

            n_jsonInfo["remoteSessionID"] = _sessionID;
            n_jsonInfo["sessionKey"] = _sessionKey;

            return n_jsonInfo.ToJsonString() + '\0';
        }

        protected override int GetHandshakeAuthType(bool ack)
        {
            // 이것도 어차피 1회만 호출되므로 ack 여부 무시해도 됨.
            return 0; // unused later. so zero is ok.
        }

        protected override ERROR_RESULT StartTlvFeature()
        {
            return ERROR_RESULT.ERROR_SUCCESS;
        }
        
        /// <summary>
        /// Writes one buffer to the socket as-is. A null socket gives ERROR_SESSION_EMPTY_OBJECT,
        /// and a null or empty buffer gives ERROR_SESSION_WRONG_PARAMETER, so callers must skip
        /// zero-length parts, as SendInternalData does.
        /// </summary>
        public override ERROR_RESULT SendData(byte [] data)
        {
            ERROR_RESULT rc = ERROR_RESULT.ERROR_UNKNOWN; ;
           
            if (_socketConn == null)
            {
                rc = ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
            }
            else if (data == null || data.Length == 0)
            {
                rc = ERROR_RESULT.ERROR_SESSION_WRONG_PARAMETER;
            }
            else
            {
                if (_socketConn.Send(data, ref _stop) == RESULT.OK)
                {
                    rc = ERROR_RESULT.ERROR_SUCCESS;
                }
                else
                {
                    rc = ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;
                }
            }

            return rc;
        }

        protected override void OnJalbeLioConnTlvRecv()
        {

        }

        /// <summary>
        /// Returns the login-related properties to their starting values; AuthMethod and TwoSVMode
        /// go back to 0, which is also their default. DoVerify and DoSSOAuth call it when the
        /// account changes or a reset is forced.
        /// </summary>
        void Reset()
        {
            Region = "us";
            AuthMethod = 0;
            TwoSVMode = 0;
            TwoSVTrust = false;
            AuthNumber = -1;
            StbNumber = -1;
            SosNumber = -1;
            SbaNumber = -1;
            ListMode = 2;
            ShareMode = 2;
            APIServerUrl = string.Empty;
            TrackingServerUrl = string.Empty;
            SPID = string.Empty;
            Password = string.Empty;
            XAuthToken = string.Empty;
        }

        /// <summary>
        /// Sends one framed message: a BkDataHeader with type, subtype and the lengths of the JSON
        /// payload and the extra data, then the payload, then the extra data. Each part goes out in
        /// pieces of at most SIZE_INCREMENTAL bytes. Returns false at once when not alive; send
        /// failures are also passed to the listener with their error code.
        /// </summary>
        bool SendInternalData(ToolSessionMsgType type, ToolSessionMsgSubType subType, byte[] payload, byte[] additionalData = null, bool suppressLog = false)
        {
            bool b_ret = false;

            if (IsAlive() == false)
            {
                return false;
            }

            BkDataHeader header = new BkDataHeader();
            header.Type = type;
            header.SubType = subType;

            // A null or empty part leaves its length field at the struct default and is not sent,
            // so a header-only message such as a heartbeat is valid.
            if (payload != null && payload.Length > 0) {
                header.PayloadJsonLen = payload.Length;
            }
            if (additionalData != null && additionalData.Length > 0)
            {
                header.PayloadDataLen = (UInt64)additionalData.Length;
            }

            lock (_lockSend)
            {
                // Heartbeats, and callers passing suppressLog, skip this debug line. SendLog
                // passes suppressLog.
                if (suppressLog == false && type != ToolSessionMsgType.Heartbeat)
                {
                    CLogger.LOG_DEBUG(ModuleName, "start sending header:{0},{1},payload len:{2},{3}", (Int16)type, (Int16)subType, header.PayloadJsonLen, header.PayloadDataLen);
                }

                // The header goes out as the raw bytes of the struct, so the peer must read
                // exactly Marshal.SizeOf(BkDataHeader) bytes, as RecvData does on this side.
                byte[] dt = MemoryOperation.StructToBytes<BkDataHeader>(header);
                ERROR_RESULT rc = SendData(dt);
                if (rc != ERROR_RESULT.ERROR_SUCCESS)
                {
                    _listener?.OnSocketHandlerSendErr((int)rc);
                    return b_ret;
                }

                // Index 0 is the JSON payload and index 1 the extra data; the loop sends them in
                // that order and skips empty ones.
                int[] sendSize = new int[] { payload != null ? payload.Length : 0,
                                             additionalData != null ? additionalData.Length : 0 };
                byte[][] sendData = new byte[][] { payload, additionalData };

                for (int i = 0; i < sendSize.Length; i++) {
                    if (sendSize[i] <= 0) {
                        continue;
                    }

                    int curSendLen = 0;
                    int remainLen = sendSize[i];
                    int buflen = 0;

                    do
                    {
                        // For example, a 130,000-byte payload goes out as 60,000, 60,000 and
                        // 10,000 bytes, with buflen as the read offset into the source array.
                        if (remainLen > SIZE_INCREMENTAL) { curSendLen = SIZE_INCREMENTAL; }
                        else { curSendLen = remainLen; }

                        byte[] data = new byte[curSendLen];
                        Array.Copy(sendData[i], buflen, data, 0, curSendLen);

                        rc = SendData(data);
                        if (rc == ERROR_RESULT.ERROR_SUCCESS)
                        {
                            buflen += curSendLen;
                            remainLen -= curSendLen;
                        }
                        else
                        {
                            _listener?.OnSocketHandlerSendErr((int)rc);
                            break;
                        }
                    } while (remainLen > 0);
                }

                if (rc == ERROR_RESULT.ERROR_SUCCESS)
                {
                    b_ret = true;
                }
            }
            return b_ret;
        }

        /// <summary>
        /// Receive buffer for command messages. At 60,000 bytes it always fits the 59,999-byte
        /// reads RecvData makes into it.
        /// </summary>
        byte[] _recvBuffer = new byte[60000];

        /// <summary>
        /// Reads one header and dispatches on its type: Auth acks go to HandleAuthAck, ConnectInfo
        /// to HandleServerInfo, and CommandAPI payloads and heartbeat pushes to the listener.
        /// Returns true only when a message with content was handled. A plain heartbeat, an unknown
        /// type or an error returns false. Errors reach the listener as code 2 or 3, or as the
        /// library result for a failed header read.
        /// </summary>
        private bool RecvData()
        {
            bool b_ret = false;
            RESULT rc = RESULT.OK;
            // Scratch buffer for Auth payloads; the 317,199-byte limit checked below keeps a whole
            // part inside it.
            byte[] recvBuffer = new byte[317200];
            byte[] headerBuf = new byte[Marshal.SizeOf(typeof(BkDataHeader))];
            BkDataHeader header;

            if (_socketConn == null)
            {
                return b_ret;
            }

            // The header is read as one fixed-size block. If that read fails, the listener gets
            // the library's result code.
            rc = _socketConn.Recv(headerBuf, ref _stop);
            if (rc != RESULT.OK)
            {
                if (_listener != null)
                {
                    _listener.OnSocketHandlerRecvErr((int)rc);
                }
                return b_ret;
            }

            // The raw header bytes are turned back into the struct, mirroring StructToBytes on the
            // sending side.
            header = MemoryOperation.BytesToStruct<BkDataHeader>(headerBuf);
            if (header.Type != ToolSessionMsgType.Heartbeat)
            {
                CLogger.LOG_INFO(ModuleName, "api ack:{0},{1},len:{2}/{3}", (Int16)header.Type, (Int16)header.SubType, header.PayloadJsonLen, header.PayloadDataLen);
            }

            switch (header.Type)
            {
                case ToolSessionMsgType.Auth:
                    // Parts larger than the scratch buffer are rejected with code 2 before
                    // anything is read.
                    if (header.PayloadJsonLen > 317199 || header.PayloadDataLen > 317199)
                    {
                        // Error
                        if (_listener != null)
                        {
                            _listener.OnSocketHandlerRecvErr(2);
                        }
                        break;
                    }
                    if (header.SubType == ToolSessionMsgSubType.AuthAck)
                    {
                        byte[] sdkResult = null;
                        byte[] sdkResultExtraData = null;
                        // Each part is read with a single Recv into the start of the buffer and
                        // then copied out. Index 0 holds the JSON ack and index 1 the extra data.
                        UInt32[] recvSize = new UInt32[] { (UInt32)header.PayloadJsonLen, (UInt32)header.PayloadDataLen };
                        byte[][] recvData = new byte[][] { sdkResult, sdkResultExtraData };
                        for (int i = 0; i < recvSize.Length; i++)
                        {
                            if (recvSize[i] <= 0)
                            {
                                break;
                            }
                            rc = _socketConn.Recv(recvBuffer, (UInt32)0, (UInt32)recvSize[i], ref _stop);
                            if (rc != RESULT.OK)
                            {
                                break;
                            }

                            recvData[i] = new byte[recvSize[i]];
                            Array.Copy(recvBuffer, recvData[i], (UInt32)recvSize[i]);
                        }
                        if (rc != RESULT.OK)
                        {
                            if (_listener != null)
                            {
                                _listener.OnSocketHandlerRecvErr(2);
                            }
                            break;
                        }

                        // When HandleAuthAck returns true, the listener gets the JSON ack as a
                        // UTF-8 string; otherwise it gets code 3.
                        if (HandleAuthAck(recvData[0]) == true)    // 성공
                        {
                            _listener?.OnSocketHandlerAuthSuccess(Encoding.UTF8.GetString(recvData[0]));
                            b_ret = true;
                        }
                        else
                        {
                            if (_listener != null)
                            {
                                _listener.OnSocketHandlerRecvErr(3);
                            }
                        }
                    }
                    else
                    {
                        if (_listener != null)
                        {
                            _listener.OnSocketHandlerRecvErr(2);
                        }
                    }
                    break;
                case ToolSessionMsgType.ConnectInfo:
                    // RecvPayload fills index 0 with the JSON text and index 1 with the extra
                    // data. Only the JSON part is used, and only for the ConnectInfoUrl subtype.
                    string[] serverInfo = new string[2];
                    b_ret = RecvPayload(header, ref serverInfo);
                    if (header.PayloadJsonLen > 317199 || header.PayloadDataLen > 317199 || b_ret == false)
                    {
                        // Error
                        if (_listener != null)
                        {
                            _listener.OnSocketHandlerRecvErr(2);
                        }
                        break;
                    }
                    if (header.SubType == ToolSessionMsgSubType.ConnectInfoUrl)
                    {
                        CLogger.LOG_INFO(ModuleName, "server info:{0}", serverInfo[0]);
                        HandleServerInfo(serverInfo[0]);
                    }
                    break;
                case ToolSessionMsgType.Command:
                    // Only CommandAPI is handled; any other command subtype returns false.
                    if (header.SubType != ToolSessionMsgSubType.CommandAPI)
                    {
                        break; // Handle unkown api
                    }

                    // Each part is read in 59,999-byte pieces into _recvBuffer and gathered in a
                    // MemoryStream. For example, a 70,000-byte JSON part takes reads of 59,999 and
                    // 10,001 bytes.
                    UInt32[] sizes = new UInt32[] { (UInt32)header.PayloadJsonLen, (UInt32)header.PayloadDataLen };
                    List<byte[]> commandLst = new List<byte[]>();
                    for (int i = 0; i < sizes.Length; i++)
                    {
                        UInt32 curRecvLen = 0;
                        UInt32 remainLen = sizes[i];

                        using (MemoryStream ms = new MemoryStream())
                        {
                            do
                            {
                                if (remainLen > 59999) { curRecvLen = 59999; }
                                else { curRecvLen = remainLen; }

                                if (curRecvLen > 0)
                                {
                                    rc = _socketConn.Recv(_recvBuffer, (UInt32)0, (UInt32)curRecvLen, ref _stop);
                                    if (rc != RESULT.OK)
                                    {
                                        b_ret = false;
                                        break;
                                    }

                                    b_ret = true;

                                    ms.Write(_recvBuffer, 0, (Int32)curRecvLen);
                                    
                                    remainLen = remainLen - curRecvLen;
                                }
                                else
                                {
                                    rc = RESULT.OK;
                                }
                            } while (remainLen > 0);

                            // Empty parts are not added, so commandLst can hold zero, one or two
                            // arrays, and a position in it does not by itself say which part it
                            // came from.
                            if (ms.Length > 0)
                            {
                                commandLst.Add(ms.ToArray());
                            }
                        }

                        if (rc != RESULT.OK)
                        {
                            if (_listener != null)
                            {
                                _listener.OnSocketHandlerRecvErr(2);
                            }
                            b_ret = false;
                            break;
                        }
                    }

                    // Execute api call function // Call function
                    if (b_ret == false)
                    {
                        // Also reached when both parts are empty, because only a successful read
                        // sets b_ret; such a command produces no listener call.
                        break;
                    }

                    // The listener receives the raw bytes, not decoded text.
                    _listener?.OnSocketHandlerRecvCmdAPI(commandLst);
                    break;
                case ToolSessionMsgType.Heartbeat:
                    // The same 317,199-byte cap as the other types, matching RecvPayload's
                    // 317,200-byte buffer.
                    if (header.PayloadJsonLen > 317199 || header.PayloadDataLen > 317199)
                    {
                        // Error
                        if (_listener != null)
                        {
                            _listener.OnSocketHandlerRecvErr(2);
                        }
                        b_ret = false; ;
                        break;
                    }
                    // A header-only heartbeat returns false, so in Run the next receive starts
                    // without the 10 ms sleep.
                    if (header.PayloadJsonLen <= 0 && header.PayloadDataLen <= 0)
                    {
                        // only heartbeat
                        break;
                    }
                    string[] payloads = new string[2];
                    b_ret = RecvPayload(header, ref payloads);
                    if (b_ret == false)
                    {
                        if (_listener != null)
                        {
                            _listener.OnSocketHandlerRecvErr(2);
                        }
                        break;
                    }
                    // Only the Kibana and notification subtypes are forwarded, with both decoded
                    // strings. Other subtypes are logged as errors but still return true, because
                    // RecvPayload succeeded.
                    switch (header.SubType) {
                        case ToolSessionMsgSubType.HeartbeatSendKibana:
                        case ToolSessionMsgSubType.HeartbeatSendNotification:
                            _listener?.OnSocketHandlerHeartbeatPushData(header.SubType, payloads);
                            b_ret = true;
                            break;
                        default:
                            CLogger.LOG_ERR(ModuleName, "Recv HB err. sub type:{0}, data len:{1},{2}", 
                                            header.SubType, header.PayloadJsonLen, header.PayloadDataLen);
                            break;
                    }
                    break;
                default:
                    CLogger.LOG_ERR(ModuleName, "Recr err. Unknown type({0})", (Int16)header.Type);
                    break;
            }

            return b_ret;
        }

        /// <summary>
        /// True while a socket object exists and the main connection has not reported a disconnect.
        /// </summary>
        public bool IsAlive() {
            if (_socketConn == null || !_connected)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Adds the base flag that Run sets after basic auth has been sent on the current
        /// connection.
        /// </summary>
        public bool HasPassedAuth()
        {
            if (IsAlive() == true && _socketStreamReady == true)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Parses the AuthAck bytes as JSON and decides from the integer "result" field compared
        /// with ERROR_SUCCESS. Without that field the result is false.
        /// </summary>
        private bool HandleAuthAck(byte[] jsonData)
        {
            bool b_ret = false;

            var options = new JsonReaderOptions();
            Utf8JsonReader reader = new Utf8JsonReader(jsonData, options);
            JsonNode n_jsonInfo = JsonNode.Parse(ref reader)!;
            if (n_jsonInfo["result"] != null && n_jsonInfo["result"].GetValue<int>() != (int)ERROR_RESULT.ERROR_SUCCESS)
            {
                b_ret = true;
            }
            return b_ret;
        }

        /// <summary>
        /// Parses the server-info JSON from its "result" field compared with ERROR_SUCCESS. In the
        /// branch that takes values, the region and both server URLs are read, and a missing key
        /// sets that property to null. The other outcomes record ERROR_TS_INCORRECT_RESULT, or
        /// ERROR_TS_NO_RESULT when the field is absent.
        /// </summary>
        private bool HandleServerInfo(string jsonString)
        {
            bool b_ret = false;
            ERROR_RESULT rc = ERROR_RESULT.ERROR_SUCCESS;

            var options = new JsonReaderOptions();
            var reader = new Utf8JsonReader(Encoding.UTF8.GetBytes(jsonString), options);
            JsonNode n_jsonInfo = JsonNode.Parse(ref reader)!;
            if (n_jsonInfo["result"] != null)
            {
                if (n_jsonInfo["result"].GetValue<int>() != (int)ERROR_RESULT.ERROR_SUCCESS)
                {
                    b_ret = true;
                    rc = ERROR_RESULT.ERROR_SUCCESS;
                    Region = n_jsonInfo["api_Serv_Region"]?.GetValue<string>();
                    APIServerUrl = n_jsonInfo["api_Serv_URL"]?.GetValue<string>();
                    TrackingServerUrl = n_jsonInfo["track_Serv_URL"]?.GetValue<string>();
                }
                else
                {
                    rc = ERROR_RESULT.ERROR_TS_INCORRECT_RESULT;
                    CLogger.LOG_DEBUG(ModuleName, " srv info rc:0");
                }
            }
            else
            {
                rc = ERROR_RESULT.ERROR_TS_NO_RESULT;
            }

            // The listener is told in every case, with the raw JSON and the outcome code.
            _listener?.OnSocketHandlerRecvServerInfo(jsonString, rc);
            return b_ret;
        }

        /// <summary>
        /// Reads the JSON part and then the extra data part as UTF-8 text, using a 317,200-byte
        /// buffer and reads of at most 59,999 bytes. Between reads it decodes and drops everything
        /// up to the last comma received. A comma byte never occurs inside a multi-byte UTF-8
        /// character, so decoding there never splits one. outData is filled only if at least one
        /// read happened and none failed.
        /// </summary>
        private bool RecvPayload(BkDataHeader header, ref string[] outData)
        {
            if (outData == null)
            {
                return false;
            }

            bool b_ret = false;
            RESULT rc = RESULT.OK;
            byte[] recvBuffer = new byte[317200];

            UInt32[] recvSize = new UInt32[] { (UInt32)header.PayloadJsonLen, (UInt32)header.PayloadDataLen };
            string[] recvData = new string[] { "", "" };
            for (int i = 0; i < recvSize.Length; i++)
            {
                int buflen = 0;
                int remainDataCheckPos = 0;
                UInt32 curRecvLen = 0;
                UInt32 remainLen = recvSize[i]; // Total size

                if (remainLen == 0)
                {
                    continue;
                }

                do
                {
                    // For example, take a 100,000-byte part. The first read gets 59,999 bytes; if
                    // the last comma is at index 50,000, bytes 0 to 50,000 are decoded and the
                    // 9,998 after it move to the front. The next read of 40,001 bytes lands at
                    // offset 9,998, and then all 49,999 bytes are decoded.
                    if (remainLen > 59999) { curRecvLen = 59999; }
                    else { curRecvLen = remainLen; }

                    // buflen is the offset where undecoded text ends, so each read appends after
                    // the bytes kept from the previous pass.
                    rc = _socketConn.Recv(recvBuffer, (UInt32)buflen, (UInt32)curRecvLen, ref _stop);
                    if (rc != RESULT.OK)
                    {
                        break;
                    }

                    b_ret = true;
                    buflen += (Int32)curRecvLen;
                    remainLen = remainLen - curRecvLen;
                    if (remainLen <= 0)
                    {
                        // Recv all contianed data
                        recvData[i] += Encoding.UTF8.GetString(recvBuffer, 0, (Int32)buflen);
                        break;
                    }
                    else
                    {
                        // wait for receiving remain
                        remainDataCheckPos = buflen - 1;
                        // Searches backward from the last byte received for a comma;
                        // remainDataCheckPos ends at -1 when there is none.
                        do
                        {
                            if (recvBuffer[remainDataCheckPos] == (Byte)(',')) // Data send complete by html5 client
                            {
                                break;
                            }
                            remainDataCheckPos--;
                        } while (remainDataCheckPos >= 0);

                        if (remainDataCheckPos >= 0) // parsing complete
                        {
                            recvData[i] += Encoding.UTF8.GetString(recvBuffer, 0, remainDataCheckPos + 1); // remainDataCheckPos is a ',' position
                            buflen = buflen - (remainDataCheckPos + 1);
                            // Moves the undecoded tail to the start of the buffer so the next read
                            // can append after it.
                            Array.Copy(recvBuffer, (remainDataCheckPos + 1), recvBuffer, 0, buflen);
                        }
                        else // parsing not complete
                        {
                            // 남아있는 Buffer사이즈가 6만보다 작으면 그대로 JSON화하여 보낸것으로 간주하고 처리한다.
                            if ((UInt32)(317200 - buflen) < SIZE_INCREMENTAL)
                            {
                                // With no comma, bytes build up until fewer than 60,000 bytes of
                                // room remain, meaning buflen is above 257,200; then everything is
                                // decoded at once. Below that threshold the next 59,999-byte read
                                // still fits, since 257,200 + 59,999 = 317,199.
                                recvData[i] += Encoding.UTF8.GetString(recvBuffer, 0, (Int32)buflen);
                                buflen = 0;
                            }
                        }
                    }
                } while (remainLen > 0);

                if (rc != RESULT.OK)
                {
                    CLogger.LOG_DEBUG(ModuleName, "Recv err:{0}", (int)rc);
                    b_ret = false;
                    break;
                }
            }

            // When both parts are empty b_ret stays false, so outData is left untouched and the
            // caller sees a failure.
            if (b_ret == true)
            {
                for (int i = 0; i < Math.Min(outData.Length, recvData.Length); i++)
                {
                    outData[i] = recvData[i];
                }
            }
            return b_ret;
        }

        /// <summary>
        /// Sends a header-only Heartbeat message, which SendInternalData does not log.
        /// </summary>
        public bool DoHB()
        {
            return SendInternalData(ToolSessionMsgType.Heartbeat, ToolSessionMsgSubType.Common, null);
        }

        /// <summary>
        /// Announces a "computerList" session with the connect port. Returns true once the Auth
        /// message is written, not when it is acknowledged. It needs _connectInfo set and IsAlive
        /// true, which Run ensures by calling it right after CreateSocketMgr succeeds.
        /// </summary>
        public bool DoBasicAuth()
        {
            JsonNode n_jsonInfo = new JsonObject();

            n_jsonInfo["sessionType"] = "computerList";
            n_jsonInfo["port"] = _connectInfo.Port;

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);

            CLogger.LOG_DEBUG(ModuleName, "b auth:{0}", jsonString);

            return SendInternalData(ToolSessionMsgType.Auth, ToolSessionMsgSubType.Common, jsonData);
        }

        /// <summary>
        /// Each numbered "request" JSON below goes out through here as a Command/CommandAPI
        /// message, so the "request" value is what tells them apart in the payload.
        /// </summary>
        public bool DoAPIRequest(string jsonString)
        {
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);

            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandAPI, jsonData);
        }

        /// <summary>
        /// Sends window position and size as its own Command subtype instead of a numbered request.
        /// </summary>
        public bool DoShowSendDebugLog(int x, int y, int w, int h)
        {
            JsonNode n_jsonInfo = new JsonObject();

            n_jsonInfo["wndX"] = x;
            n_jsonInfo["wndY"] = y;
            n_jsonInfo["wndWidth"] = w;
            n_jsonInfo["wndHeight"] = h;

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);

            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandShowSendDebugLog, jsonData);
        }

        /// <summary>
        /// Login request 1. A different account, or forceReset, clears the stored login state; then
        /// the new account and password are kept, and non-empty region and apiServerUrl arguments
        /// replace the stored values. The message carries the stored 2SV settings and number
        /// properties.
        /// </summary>
        public bool DoVerify(string account, string pwd, string TwoSVCode = "", string region = "", string apiServerUrl = "", bool forceReset = false, string refreshToken = "", bool updateRefreshToken = false)
        {
            // SPID가 변경되면 다른 계정으로 로그인한 것이기 때문에
            // 이전 계정에 대한 정보를 초기화해야한다.
            if (account != SPID || forceReset == true) {
                Reset();
            }
            SPID = account;
            Password = pwd;

            if (!string.IsNullOrEmpty(region)) {
                Region = region;
            }
            if (!string.IsNullOrEmpty(apiServerUrl)) {
                APIServerUrl = apiServerUrl;
            }

            JsonObject n_jsonInfo = new JsonObject {
                ["request"] = 1,
                ["account"] = account,
                ["password"] = pwd,
                ["2sv_code"] = TwoSVCode,
                ["region"] = "",
                ["authMethod"] = "",
                ["2sv_mode"] = TwoSVMode,
                ["2sv_trust"] = TwoSVTrust ? 1 : 0,
                ["authNumber"] = AuthNumber,
                ["stbNumber"] = StbNumber,
                ["sosNumber"] = SosNumber,
                ["sbaNumber"] = SbaNumber,
                ["is_sso"] = AuthMethod == 2 ? 1 : 0,
                ["updateRefreshToken"] = updateRefreshToken ? 1 : 0
            };
            // refreshToken is added only when non-empty, while updateRefreshToken is always sent,
            // as 0 or 1.
            if (!String.IsNullOrEmpty(refreshToken)) {
                n_jsonInfo["refreshToken"] = refreshToken;
            }

            string jsonString = n_jsonInfo.ToJsonString();
            
            return DoAPIRequest(jsonString);
        }

        /// <summary>
        /// SSO login request 2. It clears stored state on an account change or forceReset in the
        /// same way as DoVerify, but stores no password.
        /// </summary>
        public bool DoSSOAuth(string account, string region = "", bool forceReset = false)
        {
            // SPID가 변경되면 다른 계정으로 로그인한 것이기 때문에
            // 이전 계정에 대한 정보를 초기화해야한다.
            if (account != SPID || forceReset == true) {
                Reset();
            }
            SPID = account;
            if (!String.IsNullOrEmpty(region)) {
                Region = region;
            }

            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 2;
            n_jsonInfo["account"] = account;
            n_jsonInfo["region"] = "";

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        /// <summary>
        /// Requests 12 and 13 carry the same account and xauth session id fields and differ only in
        /// the request number.
        /// </summary>
        public bool DoSSOAuthResult(string account, string sessionId) 
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 12;
            n_jsonInfo["account"] = account;
            n_jsonInfo["xauth_session_id"] = sessionId;

            string jsonString = n_jsonInfo.ToJsonString();
            
            return DoAPIRequest(jsonString);
        }

        public bool DoSSOAuthRevoke(string account, string sessionId) 
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 13;
            n_jsonInfo["account"] = account;
            n_jsonInfo["xauth_session_id"] = sessionId;

            string jsonString = n_jsonInfo.ToJsonString();
            
            return DoAPIRequest(jsonString);
        }

        /// <summary>
        /// Request 7 sends ListMode and ShareMode, both 2 unless changed or reset, as the list and
        /// share modes.
        /// </summary>
        public bool DoGetComputerList()
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 7;
            n_jsonInfo["computer_List_Mode"] = ListMode;
            n_jsonInfo["computer_Share_Mode"] = ShareMode;

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        public bool DoInitSrc()
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 3;

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        public bool DoGetFeatures()
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 4;

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        public bool DoGetPolicySrc(string srcUuid)
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 6;

            // The default policy for srcUuid is serialized and sent as a JSON string inside the
            // request, not as a nested object, so the receiver has to parse it a second time.
            string str_policyJson = PolicySrcInfo.PackDefaultPolicyInfo(srcUuid, false).ToJsonString();
            n_jsonInfo["src_localPolicy"] = str_policyJson;

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        /// <summary>
        /// Header-only ConnectInfoUrl request; the reply comes back through RecvData and
        /// HandleServerInfo.
        /// </summary>
        public bool DoGetServerInfo()
        {
            return SendInternalData(ToolSessionMsgType.ConnectInfo, ToolSessionMsgSubType.ConnectInfoUrl, null);
        }

        /// <summary>
        /// The message goes as the extra data part with no JSON part, and suppressLog stops
        /// SendInternalData from writing its own debug line for it.
        /// </summary>
        public bool SendLog(string msg)
        {
            return SendInternalData(ToolSessionMsgType.WriteLog, ToolSessionMsgSubType.WriteLogInfo, null, Encoding.UTF8.GetBytes(msg), true);
        }

        /// <summary>
        /// Request 9 carries the token; request 8 below has no parameters.
        /// </summary>
        public bool DoUpdateAccessToken(string token)
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 9;
            n_jsonInfo["token"] = token;

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        public bool DoCheck4Update()
        {
            JsonNode n_jsonInfo = new JsonObject();
            n_jsonInfo["request"] = 8;

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        public bool DoStartLocalServer()
        {
            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandLaunchRemoteUsbServer, null);
        }

        public bool DoRunDiagnosticTool(string srsUuid, SessionConnectInfo connInfo)
        {
            // Changes the caller's connInfo object: SessionCategory becomes 31 and PolicySrc
            // becomes null before its root JSON is placed under info.data next to the server UUID.
            connInfo.SessionCategory = 31;
            connInfo.PolicySrc = null;
            JsonObject rootJson = new JsonObject {
                ["server_UUID"] = srsUuid,
                ["data"] = connInfo.GetRoot(),
            };
            JsonNode n_jsonInfo = new JsonObject
            {
                ["info"] = rootJson
            };

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);
            
            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandLaunchDiagnosticTool, jsonData);
        }

        public bool DoGetNotification(string messageVersion)
        {
            //{ "request":11, "messageVersion":"MV-2021.8" }
            JsonNode n_jsonInfo = new JsonObject
            {
                ["request"] = 11,
                ["messageVersion"] = messageVersion
            };

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        /// <summary>
        /// Request 14, with only the account.
        /// </summary>
        public bool DoResetPwd(string account)
        {
            JsonNode n_jsonInfo = new JsonObject
            {
                ["request"] = 14,
                ["account"] = account
            };

            string jsonString = n_jsonInfo.ToJsonString();

            return DoAPIRequest(jsonString);
        }

        /// <summary>
        /// DoRunServiceDesk and DoLogout send the same {"info":""} body; only the Command subtype
        /// tells them apart.
        /// </summary>
        public bool DoRunServiceDesk()
        {
            JsonNode n_jsonInfo = new JsonObject
            {
                ["info"] = ""
            };

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);

            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandLaunchServiceDesk, jsonData);
        }

        public bool DoLogout()
        {
            JsonNode n_jsonInfo = new JsonObject
            {
                ["info"] = ""
            };

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);

            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandSpidLogout, jsonData);
        }

        /// <summary>
        /// Sends the gateway, the pingPong value, the channel list and the token. The
        /// "Authorization:Bearer " prefix is added here, so callers pass the bare token.
        /// </summary>
        public bool DoConnectWebSocket(string websocketGateway, int pingPong, List<String> subscribableChannels, string accessToken)
        {
            JsonArray subScribableArr = new JsonArray();
            foreach (var channelName in subscribableChannels) {
                subScribableArr.Add(channelName);
            }
            JsonNode n_jsonInfo = new JsonObject {
                ["WebsocketGateway"] = websocketGateway,
                ["pingPong"] = pingPong,
                ["subscribableChannels"] = subScribableArr,
                ["accessToken"] = "Authorization:Bearer " + accessToken,
            };

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);
            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandConnectWebSocket, jsonData);
        }

        /// <summary>
        /// Sends reloadProxy set to 1 as a NotifyConfig command, with no other fields.
        /// </summary>
        public bool DoNofityConfig()
        {
            JsonNode n_jsonInfo = new JsonObject {
                ["reloadProxy"] = 1
            };

            string jsonString = n_jsonInfo.ToJsonString();
            byte[] jsonData = Encoding.UTF8.GetBytes(jsonString);

            return SendInternalData(ToolSessionMsgType.Command, ToolSessionMsgSubType.CommandNotifyConfig, jsonData);
        }
    }
}
