using System;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions.FTC;
using solmetix.Sessions.Info;
using solmetix.SRRemoteOP;
using solmetix.SrDataCh;
using solmetix.JalbeLio;
using static solmetix.Iris.IRISCommand;

namespace solmetix.Sessions
{
    public partial class SessionCtrl
    {
        #region Session thread
        /// <summary>
        /// Body of the connect thread: server info, socket, auth handshake and stream start, then it
        /// watches the session until CloseServer or an error ends it; errors that VerifyNeedsToReconnect
        /// accepts start the whole connection again.
        /// </summary>
        private async Task ConnectServerWrapper()
        {
            _benchmark ??= new Benchmark(this);
            _autoReconnect ??= new AutoReconnect(_envData?.AutoReconnectTimeout ?? 0);

            ERROR_RESULT err;
            while (true)
            {
                err = await ConnectServerOnce();
                if (err == ERROR_RESULT.ERROR_SUCCESS)
                {
                    _state = SESSION_STATE.STATE_IN_SESSION;
                    _listener?.OnUpdateSessionState(_state);
                    _benchmark.Start();
                    while (_threadStop == 0)
                    {
                        if ((err = VerifyCtrlAndManagersError()) != ERROR_RESULT.ERROR_SUCCESS ||
                            (err = VerifyTimeLimitedSession()) != ERROR_RESULT.ERROR_SUCCESS)
                            break;
                        Thread.Sleep(100);
                    }
                    _benchmark.Stop();
                }

                ReleaseSocket();
                if (_threadStop != 0)
                {
                    err = ERROR_RESULT.ERROR_SESSION_CLOSE_ABORT;
                    break;
                }
                if (!VerifyNeedsToReconnect(err))
                    break;

                CLogger.LOG_INFO(ModuleName, "reconnect after {0}", err);
                _autoReconnect.AttempRetryCount();
                _envData.SocketErr = ERROR_RESULT.ERROR_SUCCESS;
                InternalReconnectReason = ERROR_RESULT.ERROR_SUCCESS;
                _state = SESSION_STATE.STATE_RECONNECTING;
                _listener?.OnUpdateSessionState(_state);
                _listener?.OnUpdateProcessingMessage(_autoReconnect.GetReconnectMessageType());
                Thread.Sleep(_autoReconnect.GetReconnectTImespan(IsRelayConnection()));
            }

            DestroyRemoteOP(REMOTEOP_TYPE.CLIPBOARD2_OP);
            DestroyRemoteOP(REMOTEOP_TYPE.USB_OP);
            _state = (err == ERROR_RESULT.ERROR_SESSION_CLOSE_ABORT) ? SESSION_STATE.STATE_CLOSE : SESSION_STATE.STATE_ERROR;
            _listener?.OnUpdateSessionState(_state, (int)err);
        }

        private async Task<ERROR_RESULT> ConnectServerOnce()
        {
            _state = SESSION_STATE.STATE_GATHER_INFO;
            _listener?.OnUpdateSessionState(_state);
            _listener?.OnUpdateProcessingMessage(SESSION_PROC_MSG_TYPE.CONNECTING);
            ERROR_RESULT err = await UpdateServerInfo();
            if (err != ERROR_RESULT.ERROR_SUCCESS || _threadStop != 0)
                return err;

            // The streamer's relay from the cloud's answer, and its QUIC server where the answer
            // gives one (with the relay key, as RequestNewSessionInfo does).
            ConnectInfo info = _envData._ConnectInfo;
            info.ConnectionType = SRS_CONNECT_TYPE.WAN_RELAY;
            info.Host = _envData.apiSrsInfo.RelayHost;
            info.Port = _envData.apiSrsInfo.RelayPort;
            info.RelayKey = _envData.apiSrsInfo.Info._RelayInterface.RelayKeySrc ?? "";
            info.EnableWebSocket |= _envData.apiSrsInfo.EnableWebSocket;
            info.WebSocketPath = _envData.apiSrsInfo.WebSocketPath;
            info.QuicVersion = QUIC.VERSION.DISABLE;
            if (!string.IsNullOrEmpty(_envData.apiSrsInfo.Info.QuicInfo.FQDN) && _envData.apiSrsInfo.Info.QuicInfo.Port != 0)
            {
                info.QuicVersion = QUIC.CURRENT_VERSION;
                info.QuicServerHost = _envData.apiSrsInfo.Info.QuicInfo.FQDN;
                info.QuicServerPort = _envData.apiSrsInfo.Info.QuicInfo.Port;
                info.QuicKey = info.RelayKey;
            }

            _state = SESSION_STATE.STATE_PRECONNECT;
            _listener?.OnUpdateSessionState(_state);
            if ((err = CreateSocketManager("remote")) != ERROR_RESULT.ERROR_SUCCESS || _threadStop != 0)
                return err;

            _state = SESSION_STATE.STATE_HANDSHAKE;
            _listener?.OnUpdateSessionState(_state);
            if ((err = await SendAuthCheckWithRetry()) != ERROR_RESULT.ERROR_SUCCESS || _threadStop != 0)
                return err;

            _state = SESSION_STATE.STATE_CONNECT;
            _listener?.OnUpdateSessionState(_state);
            return StartConnect();
        }

        /// <summary>
        /// Sends the auth. While the streamer rejects it for a code or a logon that can be given
        /// (IsAuthRetry), asks the session for what ParseAuthAck's reason names, puts the answer into
        /// the credential the auth carries and sends the auth again; the first ask, before any was
        /// sent, shows no error, so a saved code or logon can answer it. The user's cancel, or an
        /// answer that gives nothing new (the streamer would reject it again), ends the connect;
        /// the other reasons (waiting, 15 and 16) end it as before.
        /// </summary>
        private async Task<ERROR_RESULT> SendAuthCheckWithRetry()
        {
            ERROR_RESULT err;
            while ((err = SendAuthCheck()) != ERROR_RESULT.ERROR_SUCCESS && _threadStop == 0 && IsAuthRetry(_envData.AuthAckRetryType))
            {
                byte reason = _envData.AuthAckRetryType;
                _envData.AuthAckRetryType = 0;
                SessionEnvData.Credential credential = _envData._Credential;
                string sent;
                bool cancelled;
                switch (reason)
                {
                    case 1 when err == ERROR_RESULT.ERROR_REQPWD_WRONG_PWD: // REJECT: the security code
                        sent = credential.SCode;
                        (cancelled, credential.SCode, _) = await _listener.OnRequestSecurityCodeAsync(_envData.SrsDevType, _envData.apiSrsInfo?.Name, sent.Length > 0 ? reason : 0);
                        cancelled |= credential.SCode == sent;
                        break;
                    case 13: // WRONG_PSC
                        sent = credential.PersonalCode;
                        (cancelled, credential.PersonalCode) = await _listener.OnRequestPersonalCodeAsync(_envData.SrsDevType, _envData.apiSrsInfo?.Name, sent.Length > 0 ? reason : 0);
                        cancelled |= credential.PersonalCode == sent;
                        break;
                    case 12: // WRONG_OSC
                    case 17: // WRONG_ELEVATION_OSC
                    case 18: // WRONG_ELEVATION_OSC_DISPLAY_NAME
                    case 20: // NULL_PWD
                        OSCredential osc = credential.OSCredential;
                        sent = osc.Account;
                        string sentPassword = osc.Password;
                        osc.OS = _envData.SrsDevType;
                        osc.ComputerName = _envData.apiSrsInfo?.Name ?? "";
                        osc.ErrorType = (sent.Length > 0 || sentPassword.Length > 0) ? reason : 0;
                        (cancelled, credential.OSCredential) = await _listener.OnRequestOSCredentialAsync(osc);
                        cancelled |= credential.OSCredential.Account == sent && credential.OSCredential.Password == sentPassword;
                        break;
                    default:
                        return err;
                }
                if (cancelled)
                    return ERROR_RESULT.ERROR_REQPWD_ABORT;
            }
            return err;
        }

        private void ReleaseSocket()
        {
            lock (_socketLock)
            {
                _socketTCP?.Stop();
                _socketTCP?.Close();
                _socketUDP?.Stop();
                _socketUDP?.Close();
                _socket = null;
                _socketTCP?.Dispose();
                _socketTCP = null;
                _socketUDP?.Dispose();
                _socketUDP = null;
            }
        }

        private void OnJalbeLioConnected(JalbeLioConn obj, CONN_TYPE type)
        {
            // udp before tcp: the QUIC server answered, the peer connection follows
            if (obj == _socketUDP && type == CONN_TYPE.UDP_SERVER)
            {
                UdpConnPeerParam param = new UdpConnPeerParam();
                param.DeviceKey = _envData._ConnectInfo.QuicKey;
                param.EnableTurn = _envData._ConnectInfo.QuicEnableTurn;
                param.EnableStun = _envData._ConnectInfo.QuicEnableStun;
                param.EnableDirect = _envData._ConnectInfo.QuicEnableDirect;
                param.ServerSide = false;
                param.EnableCertificateValidation = false;
                param.IdleTimeoutMs = 60000;

                if (_socketUDP.UdpConnectPeer(param) != RESULT.OK)
                {
                    _socketUDP.OnSocketDisconnected(REASON.UDP_DISCONNECT, false);
                    _socketUDP.Close();
                }
            }
        }

        private void OnJalbeLioDisconnected(JalbeLioConn obj, REASON reason, int statusCode)
        {
            if (obj == _socket)
            {
                CLogger.LOG_INFO(ModuleName, $"[{obj.Name}] main socket disconnected - {reason}, 0x{statusCode:X}");
                _socketTCP?.OnSocketDisconnected(reason, true);
                _socketUDP?.OnSocketDisconnected(reason, true);
            }
            else
            {
                ((JalbeLioMgr)obj).OnSocketDisconnected(reason, false);
            }
        }

        public void RegisterOffSessionListener(IOffSessionCtrlListener listener)
        {
            _offSessionListener = listener;
        }

        private string GetDisplayName()
        {
            return string.IsNullOrEmpty(_envData.ClientDeviceName) ? Environment.MachineName : _envData.ClientDeviceName;
        }
        #endregion

        #region Remote operation sockets (clipboard2, USB)
        private void CreateRemoteOP(REMOTEOP_TYPE type, string sessionId, string sessionKey)
        {
            DestroyRemoteOP(type);
            _remoteOpSessionId = sessionId;
            _remoteOpSessionKey = sessionKey;
            SRRemoteOPBase op;
            if (type == REMOTEOP_TYPE.CLIPBOARD2_OP)
                op = _socketClipboard2OP = new SRClipboardOPCtrl(this, sessionId, sessionKey, _envData.apiSrsInfo?.Name, _envData.apiSrsInfo?.Key);
            else
                op = _socketRemoteUsbOP = new SRRemoteOPCtrl(this, sessionId, sessionKey, _envData.apiSrsInfo?.Name, _envData.apiSrsInfo?.Key);
            op.SetConnectionInfo(_envData._ConnectInfo.Copy());
            op.StartConnect(true);
        }

        private void DestroyRemoteOP(REMOTEOP_TYPE type)
        {
            if (type == REMOTEOP_TYPE.CLIPBOARD2_OP)
            {
                _socketClipboard2OP?.StopConnect();
                _socketClipboard2OP = null;
            }
            else
            {
                _socketRemoteUsbOP?.StopConnect();
                _socketRemoteUsbOP = null;
            }
        }

        public bool IsRemoteOpAlive(REMOTEOP_TYPE type)
        {
            SRRemoteOPBase op = (type == REMOTEOP_TYPE.CLIPBOARD2_OP) ? _socketClipboard2OP : _socketRemoteUsbOP;
            return op != null && op.IsAlive() && op.IsSocketStreamReady();
        }
        #endregion

        #region ISocketManagerListener
        public void OnDispatchData(JalbeLioConn obj, TLV_TYPE type, byte[] payload)
        {
            switch (type)
            {
                case TLV_TYPE.CMD_S2C:
                    OnDispatchCmdMsg(payload, obj == _socketTCP && _socket != _socketTCP);
                    break;
                case TLV_TYPE.VOICE:
                case TLV_TYPE.TLV_TYPE_VOICE_CHAT:
                    DispatchVoiceData(payload);
                    break;
                default:
                    CLogger.LOG_DEBUG(ModuleName, $"unknown tlv tag: {type}");
                    break;
            }
        }

        /// <summary>
        /// A command message of the stream, handed to its handler by msgType (IRISCommand's
        /// CMD_DESKTOP_TYPE_*). A ping on the relay TCP socket while the stream runs on QUIC only
        /// measures the relay.
        /// </summary>
        private void OnDispatchCmdMsg(byte[] payload, bool fromTcp)
        {
            if (payload == null || payload.Length == 0)
                return;

            CommandMsg msg = new CommandMsg();
            msg.Write(payload, 0, payload.Length);
            if (msg.pluginID != 0)
                return;

            switch (msg.msgType)
            {
                case CMD_DESKTOP_TYPE_PING:
                    HandlePingMsg(msg.wparam, fromTcp);
                    break;
                case CMD_DESKTOP_TYPE_RTT:
                    _benchmark?.UpdateRttAck();
                    break;
                case CMD_DESKTOP_TYPE_CURSOR_BLENDING:
                    HandleCursorBlendmsg(msg.wparam != 0);
                    break;
                case CMD_DESKTOP_TYPE_CLIENT_INFO:
                    HandleClientInfo(msg);
                    break;
                case CMD_DESKTOP_TYPE_CLIENT_DISCONNECT:
                    HandleClientDisconnectReqest((CLIENT_DISCONNECT)msg.wparam);
                    break;
                case CMD_DESKTOP_TYPE_STREAMER_REQUEST:
                    HandleStreamerRequest((STREAMER_REQ_TYPE)msg.wparam, (int)msg.lparam, msg.res);
                    break;
                case CMD_DESKTOP_TYPE_MICROPHONE_STATUS:
                    HandleRemoteMicStatus((MICROPHONE_STATUS)(int)msg.wparam);
                    break;
                case CMD_DESKTOP_TYPE_DEVICE_REDIRECTION:
                    HandleDeviceRedirectControlMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_PASTE_KEYSTROKE_CONTROL:
                    HandlePasteAsKeystrokeMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_VOICE_CHAT:
                    HandleVoiceChatMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_FILE_TRNASFER_CONTROL:
                    HandleFileTransferControlMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_REMOTE_CONTROL:
                    HandleRemoteControlMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_RCAMERA_CONTROL:
                    HandleRemoteCameraMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_FILE_STATUS:
                    HandleFileStatusMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_FILE_CANCEL:
                    HandleFileCancelMsg(msg);
                    break;
                case CMD_DESKTOP_TYPE_SESSION_LOG_ID:
                    HandleSendSessionLog(msg);
                    break;
                default:
                    CLogger.LOG_DEBUG(ModuleName, "command msg {0} not handled", msg.msgType);
                    break;
            }
        }

        public void OnDisconnected(int tcpErr)
        {
            CLogger.LOG_INFO(ModuleName, "socket disconnected, {0}", tcpErr);
            if (_threadStop == 0)
                _envData.SocketErr = ERROR_RESULT.ERROR_SESSION_SOCKET_RECEIVE_DATA_FAILED;
        }

        public void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideType)
        {
            _listener?.OnReceiveVideo(data, len, timestamp, displayID, multiVideType);
        }

        public void OnReceiveAudio(byte[] data, int len, int timestamp)
        {
            _listener?.OnReceiveAudio(data, len, timestamp);
        }

        public void OnReceiveAudioSample(AudioFormat format)
        {
            _listener?.OnReceiveAudioSample(format);
        }

        public void OnReceiveAudioQualityFmt(AudioQualityFmt audioQualityFmt)
        {
            _listener?.OnReceiveAudioQualityFmt(audioQualityFmt);
        }

        public void OnReceiveAudioQualityMenuChange(bool isEnable)
        {
            _listener?.OnReceiveAudioQualityMenuChange(isEnable);
        }

        public void OnReceiveRemoteMicFormat(AudioFormat format)
        {
            _listener?.OnReceiveRemoteMicFormat(format);
        }

        public void OnHandleFileManagerInfo(DataPacket pkg, int fileType, byte[] data, int len, string filePath = "")
        {
            _fileManager?.ResponseProcess(pkg, (uint)fileType, data, filePath);
        }

        public void OnHandleCursorInfo(byte[] data)
        {
            _listener?.OnReceiveCursorInfo(data);
        }

        public void OnHandleClipboardInfo(byte[] data)
        {
            _listener?.OnReceiveClipboardInfo(data);
        }

        public void OnHandlePrintInfo(byte[] data, string fileName)
        {
            _listener?.OnReceivePrintInfo(data, fileName);
        }

        public void OnHandleTerminalSessionInfo(string data)
        {
            _terminalSessionList = new TerminalSessionList(data);
            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_UPDATE_INFO, (int)SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_TERMINAL_SESSION);
        }

        public void OnHandleMultiMonitorInfo(string data)
        {
            _multiMonitorInfo = new MultiMonitorInfo(data);
            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_UPDATE_INFO, (int)SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_MULTI_MONITOR);
        }

        public void OnHandleSrsSettingInfo(string data)
        {
            _srsSetting = new SrsSetting(data);
            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_UPDATE_INFO, (int)SESSION_UPDATE_INFO_FLAG.UPDATE_INFO_SRS_SETTING);
        }

        public void OnHandleFTCFileRequest(string data)
        {
            OnFTCSessionInfoRequest(IFTCSessionInfoProvider.REQUEST_TYPE.CMD, Encoding.UTF8.GetBytes(data ?? ""), data?.Length ?? 0);
        }

        public void OnHandleFileDrag(string data)
        {
            _listener?.OnHandleFileDrag(data);
        }

        public void OnHandleFileCP(string data)
        {
            _listener?.OnReceiveClipboardFileInfo(data);
        }

        public void OnHandleDataChCommand(string data)
        {
            _listener?.OnHandleDataChCommand(new DataChCommand(data));
        }

        public void OnHandleDataChCmpt(string data)
        {
            CLogger.LOG_DEBUG(ModuleName, "data channel cmpt: {0}", data);
        }

        public void OnReceiveFTC(FTCInfo info)
        {
            if (info == null)
                return;
            _listener?.OnReceiveFTC(Encoding.UTF8.GetString(info.JsonBuffer ?? new byte[0], 0, info.JsonBufferSize), info.DataBuffer, info.DataBufferSize);
        }

        public void OnHandleChatData(string data)
        {
            _listener?.OnReceiveChatData(data);
        }
        #endregion

        #region IBenchmarkListener
        public void OnMessageLog(string message)
        {
            CLogger.LOG_INFO(ModuleName, message);
        }

        public bool OnSendPing(uint tick, uint latency, uint counter, uint timeout, uint lastRft, uint lastFps, uint lastBps)
        {
            if (_socket == null)
                return false;
            CommandMsgPing ping = new CommandMsgPing();
            ping.msgType = CMD_DESKTOP_TYPE_PING;
            ping.wparam = tick;
            ping.lparam = counter;
            ping.latency = latency;
            ping.time = lastRft;
            ping.size = timeout;
            ping.fps = lastFps;
            ping.bandwidth = (ushort)Math.Min(lastBps, ushort.MaxValue);
            byte[] data = new byte[CommandMsgPing.SIZE];
            ping.Read(data, 0, data.Length);
            return _socket.SendData(TLV_TYPE.CMD_C2S, data).Item1 == RESULT.OK;
        }

        public bool OnSendRTT(uint tick)
        {
            return SendCommandMessage(CMD_DESKTOP_TYPE_RTT, tick) == ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// A quality change shows or clears the session's warning bar; LOG only asks for a log line.
        /// </summary>
        public bool OnNetworkQualityChanged(Benchmark.NETWORK_QUALITY_TYPE type, uint extValue)
        {
            WarningBarState state;
            switch (type)
            {
                case Benchmark.NETWORK_QUALITY_TYPE.NETWORK_QUALITY_WIFI_SIGNAL_STRENGTH:
                    state = extValue == 0 ? WarningBarState.Off : WarningBarState.WeakWifi;
                    break;
                case Benchmark.NETWORK_QUALITY_TYPE.NETWORK_QUALITY_PING:
                    state = extValue == 0 ? WarningBarState.Off : WarningBarState.BadPing;
                    break;
                default:
                    CLogger.LOG_INFO(ModuleName, _benchmark?.GetDebugString() ?? "");
                    return true;
            }
            _listener?.OnSessionEvent(SESSION_EVENT.EVENT_WARNING_BAR, (int)state);
            return true;
        }

        public void OnPrintBenchmarkLog(string message)
        {
            _listener?.OnBenchmarkLog(message);
        }

        public void OnSessionHeartbeat(int duration, int avgPing, double avgFPS, double avgBandwidth)
        {
            var heartbeat = _kibanaHelper?.AttachHeartbeatReport();
            if (heartbeat == null)
                return;
            heartbeat.Duration = duration;
            heartbeat.AveragePing = avgPing;
            heartbeat.AverageFPS = avgFPS;
            heartbeat.Bandwidth = avgBandwidth;
        }
        #endregion

        #region IRemoteOPListener
        public ERROR_RESULT OnRequestNewSessionInfo(ref ConnectInfo info, string type)
        {
            return RequestNewSessionInfo(ref info, type);
        }

        public void OnClipboard2OPDataReceive(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
        {
            _listener?.OnClipboard2OPDataReceive(jsonDataLen, jsonData, dataLen, data);
        }

        public void OnRemoteUsbOpDataReceive(FTCInfo info)
        {
            _listener?.OnRemoteUsbOpDataReceive(info);
        }
        #endregion

        #region IClipboard2Listener
        /// <summary>
        /// Sends one clipboard2 package on its own socket: the 8-byte header with the JSON and data
        /// lengths, the JSON, then the data.
        /// </summary>
        public bool OnSendClipboard2DataPackage(ref string strJSON, byte[] pData, ref uint dataSize)
        {
            if (!IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
                return false;

            byte[] json = Encoding.UTF8.GetBytes(strJSON ?? "");
            FTCHeader header = new FTCHeader();
            header.JsonLength = (uint)json.Length;
            header.DataLength = (pData == null) ? 0 : dataSize;
            byte[] byHeader = new byte[8];
            header.Read(byHeader, 0, byHeader.Length);

            if (_socketClipboard2OP.SendData(byHeader) != ERROR_RESULT.ERROR_SUCCESS ||
                _socketClipboard2OP.SendData(json) != ERROR_RESULT.ERROR_SUCCESS)
                return false;
            if (header.DataLength > 0)
            {
                byte[] data = pData;
                if (data.Length != dataSize)
                {
                    data = new byte[dataSize];
                    Array.Copy(pData, data, Math.Min(pData.Length, (int)dataSize));
                }
                return _socketClipboard2OP.SendData(data) == ERROR_RESULT.ERROR_SUCCESS;
            }
            return true;
        }
        #endregion
    }
}
