/*
 * Runs one file-transfer session on a worker thread. InitAndStart copies the connection settings
 * and starts the thread. Run then drives a step machine: handshake (optional new-session info,
 * socket setup, auth exchange), then start receiving, then an in-session loop that sends any
 * queued request every few milliseconds, until a step fails or a stop is requested. Callers hand
 * over one request at a time through UpdateSessionRequest; SendRequest writes it as an 8-byte
 * header followed by JSON and data chunks. A file payload arriving through OnDispatchFTCData or
 * OnReceiveFTC goes to the data listener and frees the slot. _requestLock guards the request slot,
 * _sendDataLock serializes writes on the chosen socket, and _socketLock guards creating and
 * disposing the socket managers.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.JalbeLio;
using solmetix.Utilities;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// A single instance is reused across retries. Run may be started again through InitAndStart,
    /// and the fields that must survive a run (_firstConnection, _lastErrorCode, the request slot)
    /// are deliberately not reset there.
    /// </summary>
    class FTCSessionCtrl : BaseThread, IDisposable, ILogSource, IFTCSessionBenchmarkListener, ISocketManagerListener
    {
        #region ===== Private MemberVariables =====
        /// <summary>
        /// Reads the runtime type name, so a derived class logs under its own name without
        /// overriding.
        /// </summary>
        public virtual String ModuleName { get { return this.GetType().Name; } }
        /// <summary>
        /// Milliseconds slept after every in-session pass, so the worker thread checks the request
        /// slot and socket state at most about 100 times a second.
        /// </summary>
        const int TIMESPAN_IN_SESSION_SLEEP = 10;

        const int TIMESPAN_PING = 1000;
        const int TIMESPAN_PING_DEBUG_INFO_SECONDS = 60;

        /// <summary>
        /// Upper bound in bytes for each SendData call when SendRequest streams JSON or data; a
        /// 4500-byte body goes out as 2000, 2000 and 500.
        /// </summary>
        const int FTC_MAX_PACKET_SIZE = 2000;

        /// <summary>
        /// Limits how many WAIT_RETRY passes ProcessStep makes before going back to HANDSHAKE, and
        /// also how many 100 ms naps one pass takes.
        /// </summary>
        const int FTC_MAX_WAIT_RETRY_CNT = 10;
        /// <summary>
        /// When _maxSendBlocks holds this value, SendRequest puts no cap on the number of requests
        /// sent in one run.
        /// </summary>
        const int FTC_UNLIMITED_BLOCK_CNT = 0;

        /// <summary>
        /// Milliseconds Run waits for the benchmark thread to finish before disposing it.
        /// </summary>
        const int BENCHMARK_JOIN_TIMEOUT = 1000; // CS_SESSION_BENCHMARK_JOIN_TIMEOUT

        /// <summary>
        /// Both server fields are given to the socket managers built in CreateSocketMgr and appear
        /// in log lines; SetServerInfo fills them.
        /// </summary>
        string _serverName;
        string _serverUUID;       // For log identifier

        /// <summary>
        /// Replaced by a copy in InitAndStart. It is passed by ref to the info provider during the
        /// handshake, so it can change before CreateSocketMgr reads it.
        /// </summary>
        ConnectInfo _connectInfo = new ConnectInfo();

        int _sessionID;
        /// <summary>
        /// _fileSessionID and _sessionKey are sent in the handshake JSON built by
        /// PackHandshakeAuthInfo.
        /// </summary>
        string _fileSessionID;
        string _sessionKey;
        /// <summary>
        /// Plain 0/1 flag passed by ref into TcpConnect, so a StopHandle call that sets it to 1 is
        /// visible while the connect is still in progress. InitAndStart puts it back to 0.
        /// </summary>
        UInt32 _stop;

        /// <summary>
        /// Current step of the Run loop. Run ends on any negative step value except WAIT_RETRY.
        /// </summary>
        SESSION_CTRL_STEPS _ctrlStep;
        /// <summary>
        /// Only overwritten with non-success codes, so it keeps the most recent failure across
        /// runs; InitAndStart consults it before starting again.
        /// </summary>
        ERROR_RESULT _lastErrorCode;

        private readonly object _socketLock = new object();
        /// <summary>
        /// _socket points at whichever of the TCP or UDP managers won in CreateSocketMgr; the other
        /// is disposed, so after a successful handshake only one of _socketTCP and _socketUDP is
        /// non-null.
        /// </summary>
        JalbeLioMgr _socketTCP;
        JalbeLioMgr _socketUDP;
        JalbeLioMgr _socket;
        /// <summary>
        /// Held for each individual write in SendData and OnSendPing. A ping can still fall between
        /// two chunks of one request, but never inside a chunk.
        /// </summary>
        Mutex _sendDataLock = new Mutex();
        /// <summary>
        /// Guards every read and write of _requestInfo. That field is a struct and is always
        /// modified in place, never through a local copy, so all threads see one slot.
        /// </summary>
        Mutex _requestLock = new Mutex();

        IFTCSessionInfoProvider _sessionInfoProvider = null;
        IFTCSessionDataListener _sessionDataListener = null;
        /// <summary>
        /// Reset to 0 at the start of each non-first run and raised once per WAIT_RETRY pass.
        /// </summary>
        int _waitRetryCnt;
        /// <summary>
        /// Only the first Run starts with HANDSHAKE directly; every later run begins with the
        /// WAIT_RETRY delay.
        /// </summary>
        private bool _firstConnection = true;

        /// <summary>
        /// _maxSendBlocks caps requests per run (FTC_UNLIMITED_BLOCK_CNT disables the cap).
        /// _currentSendBlocks is cleared at the start of Run and counted up in SendRequest only
        /// while a cap is set.
        /// </summary>
        int _maxSendBlocks;
        int _currentSendBlocks;

        /// <summary>
        /// Single request slot; the state machine in FTC_REQUEST_TYPE decides whether a new request
        /// may be queued.
        /// </summary>
        private FTCRequestInfo _requestInfo = new FTCRequestInfo();
        
        /// <summary>
        /// Created by the first in-session pass of a run and torn down at the end of Run.
        /// </summary>
        FTCSessionBenchmark _benchmark = null;

        #endregion ~ Private MemberVariables

        #region ===== Public Methods =====
        /// <summary>
        /// Only stores identifiers; no thread or socket exists until InitAndStart.
        /// </summary>
        public FTCSessionCtrl(string fileSessionID, string sessionKey, int sessionID)
        {
            _sessionID = sessionID;
            _fileSessionID = fileSessionID;
            _sessionKey = sessionKey;

            _stop = 0;
        }

        /// <summary>
        /// Shuts the sockets down first, so a receive or send blocked on them can return, then asks
        /// the worker thread to stop.
        /// </summary>
        public void Dispose()
        {
            DestroySocketMgr();
            Stop();
            Join(0);
         }

        /// <summary>
        /// Returns false without starting the thread when the previous run ended with a
        /// not-accepted refusal, or when Start fails.
        /// </summary>
        public bool InitAndStart(ConnectInfo info)
        {
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Session Init start ...");

            // In case of retrying control channel, delete resource at first.
            Destroy(ThreadDestroy.DEF_DESTROY_JOIN_TIMEOUT_AUTO);

            // UpdateSessionStatus never clears _lastErrorCode, so after one not-accepted refusal
            // every later InitAndStart on this instance returns false. Each of those calls first
            // reports any queued request to the listener as failed.
            if (_lastErrorCode == ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT)
            {
                NotifySendRequestFailed();
                CLogger.LOG_DEBUG(ModuleName, $"Can not start a new FTC session cause auth reject");
                return false;
            }

            // A copy is kept because the handshake hands _connectInfo by ref to the info provider,
            // which may change it.
            _connectInfo = info.Copy();

            // Cleared before Start so the new thread does not see a stop flag or a CLOSE step left
            // from the previous run.
            _stop = 0;
            _ctrlStep = SESSION_CTRL_STEPS.NONE;

            if (Start())
            {
                CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}]  Init start ok...");
                return true;
            }
            else
            {
                CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Init thread failed!");
                return false;
            }
        }


        /// <summary>
        /// To stop all pending session operations.
        /// This function should be called before Session Manager's stop function to prevent unclosed thread.
        /// </summary>
        public void StopHandle()
        {
            // Setting _stop first means a TcpConnect still running in the worker thread can notice
            // it. StopReceiving then releases the receive side before the thread itself is told to
            // stop.
            _stop = 1;

            if (_socket != null)
            {
                _socket.StopReceiving();
            }

            Stop();
        }

        /// <summary>
        /// Closes session connection and release thread resource.
        /// It must be performed after SessionCtrl::Stop() called and before SessionCtrl deleted.
        /// </summary>
        public void Close(bool userClose)
        {
            // The only difference between user and automatic close is how long Destroy waits for
            // the worker thread to end.
            Destroy(userClose ? ThreadDestroy.DEF_DESTROY_JOIN_TIMEOUT_USERCLOSE : ThreadDestroy.DEF_DESTROY_JOIN_TIMEOUT_AUTO);
        }

        public bool IsSessionClosed()
        {
            // True only after Run has finished its teardown, not merely after a stop was
            // requested.
            return (_ctrlStep == SESSION_CTRL_STEPS.CLOSE);
        }
        public bool IsInSession()
        {
            // False during handshake, connect and retry, and after any failure.
            return (_ctrlStep == SESSION_CTRL_STEPS.IN_SESSION_ACT);
        }

        public ERROR_RESULT GetSessionErrorCode()
        {
            return _lastErrorCode;
        }
        /// <summary>
        /// Sends one FILE-typed frame. dataLen is only checked for zero; the whole array is handed
        /// to the socket, so callers pass arrays sized exactly to the payload, as SendRequest does.
        /// </summary>
        public ERROR_RESULT SendData(byte[] data, int dataLen)
        {
            ERROR_RESULT ret = ERROR_RESULT.ERROR_UNKNOWN;

            _sendDataLock.WaitOne();
            try
            {
                // The do/while(false) block works as an early exit: the first failing check sets
                // ret and breaks to the single ReleaseMutex.
                do
                {
                    if (_socket == null)
                    {
                        ret = ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
                        break;
                    }

                    if ((dataLen == 0) || (data == null) || (data.Length == 0))
                    {
                        ret = ERROR_RESULT.ERROR_SESSION_WRONG_PARAMETER;
                        break;
                    }

                    // Only the result code (Item1) of the returned tuple is used here.
                    var sendResult = _socket.SendData(TLV_TYPE.FILE, data, false).Item1;
                    if (sendResult != RESULT.E_OK)
                    {
                        ret = ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;

                        CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Send FTC data error, error code:{sendResult}");
                        break;
                    }

                    ret = ERROR_RESULT.ERROR_SUCCESS;
                } while (false);
            }
            finally
            {
                _sendDataLock.ReleaseMutex();
            }
            return ret;
        }

        public void SetSessionInfoProvider(IFTCSessionInfoProvider infoProvider)
        {
            // The provider is needed only for non-LAN connections. Without one,
            // SendRequestNewSession fails the handshake with ERROR_SESSION_EMPTY_OBJECT.
            _sessionInfoProvider = infoProvider;
        }

        public void SetSessionDataListener(IFTCSessionDataListener dataListener)
        {
            // May stay null. Every use checks for null first, and then received data and send
            // failures are simply not reported.
            _sessionDataListener = dataListener;
        }

        /// <summary>
        /// Queues one request for the worker thread. It returns false when the slot is not empty
        /// (any state but NONE) or when JSON is missing; data is optional. data must hold at least
        /// dataLen bytes, or Array.Copy throws. Example: jsonDataLen 120 and dataLen 0 leave
        /// ActualJsonLen 120, ActualDataLen 0 and state NEW.
        /// </summary>
        public bool UpdateSessionRequest(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data, object dataOwner)
        {
            bool ret = false;

            _requestLock.WaitOne();
            try
            {
                do
                {
                    // The slot returns to NONE only through Reset, after a response, a cancel, a
                    // final send failure or the end of a run. Until then, callers get false.
                    if (_requestInfo.RequestStatus != FTC_REQUEST_TYPE.FTC_REQUEST_NONE)
                        break;

                    if (jsonDataLen == 0 || jsonData == null || jsonData.Length == 0)
                        break;

                    // Reset zeroes AllocateJsonLen, so when the slot has just been freed this
                    // branch allocates a fresh buffer of exactly jsonDataLen bytes.
                    if (jsonDataLen > _requestInfo.AllocateJsonLen)
                    {
                        _requestInfo.JsonBuffer = new byte[jsonDataLen];
                        _requestInfo.AllocateJsonLen = jsonDataLen;
                    }

                    if (_requestInfo.JsonBuffer == null)
                        break;

                    // Clearing before the copy means bytes beyond the new length stay zero when an
                    // existing larger buffer is reused.
                    if (_requestInfo.AllocateJsonLen > 0)
                        Array.Clear(_requestInfo.JsonBuffer, 0, _requestInfo.AllocateJsonLen);

                    if (jsonDataLen > 0)
                    {
                        Array.Copy(jsonData, 0, _requestInfo.JsonBuffer, 0, jsonDataLen);
                        _requestInfo.ActualJsonLen = jsonDataLen;
                    }
                    else
                    {
                        _requestInfo.ActualJsonLen = 0;
                    }

                    // The data buffer follows the same grow-only rule as the JSON buffer. With
                    // dataLen 0 it may stay null, which SendRequest tolerates because DataLength
                    // is then 0.
                    if (dataLen > _requestInfo.AllocateDataLen)
                    {
                        _requestInfo.DataBuffer = new byte[dataLen];
                        _requestInfo.AllocateDataLen = dataLen;
                    }

                    if (_requestInfo.AllocateDataLen > 0)
                        Array.Clear(_requestInfo.DataBuffer, 0, _requestInfo.AllocateDataLen);

                    if (dataLen > 0)
                    {
                        Array.Copy(data, 0, _requestInfo.DataBuffer, 0, dataLen);
                        _requestInfo.ActualDataLen = dataLen;
                    }
                    else
                    {
                        _requestInfo.ActualDataLen = 0;
                    }

                    // The state is set to NEW last, after both buffers are filled and while the
                    // lock is still held, so SendRequest never sees a half-copied request.
                    _requestInfo.RequestStatus = FTC_REQUEST_TYPE.FTC_REQUEST_NEW;
                    // Stored so that CancelSessionRequest can check that the canceling caller is
                    // the one that queued the request.
                    _requestInfo.DataOwner = dataOwner;
                    ret =  true;
                } while (false);
            }
            finally
            {
                _requestLock.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Also true for SENDING, SENDED and CANCELED, so the slot counts as busy until a response
        /// arrives or the request is cleared.
        /// </summary>
        public bool HasSessionRequest()
        {
            bool ret = false;

            _requestLock.WaitOne();
            try
            {
                ret = _requestInfo.RequestStatus != FTC_REQUEST_TYPE.FTC_REQUEST_NONE;
            }
            finally
            {
                _requestLock.ReleaseMutex();
            }

            return ret;
        }

        /// <summary>
        /// The result is only a snapshot: the request state can change as soon as the lock is
        /// released.
        /// </summary>
        private bool IsSessionRequestType(FTC_REQUEST_TYPE type)
        {
            bool bFound = false;
            _requestLock.WaitOne();
            try
            {
                bFound = _requestInfo.RequestStatus == type;
            }
            finally
            {
                _requestLock.ReleaseMutex();
            }

            return bFound;
        }        

        /// <summary>
        /// The owner check uses reference equality on object, so the caller must pass the same
        /// instance it gave to UpdateSessionRequest. When the slot is empty its owner is null, so
        /// passing null returns true.
        /// </summary>
        public bool CancelSessionRequest(object dataOwner)
        {
            bool ret = false;
            _requestLock.WaitOne();
            try
            {
                do
                {
                    if (_requestInfo.DataOwner!=dataOwner)
                    {
                        ret = false;
                        break;
                    }

                    // While the worker thread is streaming chunks it still reads the buffers, so
                    // the state is only marked CANCELED. SendRequest clears the slot when it
                    // finishes, and already sent chunks cannot be recalled.
                    if (_requestInfo.RequestStatus == FTC_REQUEST_TYPE.FTC_REQUEST_SENDING)
                    {
                        _requestInfo.RequestStatus = FTC_REQUEST_TYPE.FTC_REQUEST_CANCELED;                    
                    }
                    else
                    {
                        _requestInfo.Reset();                    
                    }
                    ret = true;
                } while (false);
            }
            finally
            {
                _requestLock.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// Returns false without sending when there is no socket or the worker thread is stopping.
        /// tick goes out in wparam and comes back in an incoming ping that OnDispatchCmdMsg passes
        /// to the benchmark.
        /// </summary>
        public bool OnSendPing(uint tick, uint latency)
        {
            var sendRet = false;
            _sendDataLock.WaitOne(); 
            try
            {
                do
                {
                    if (_socket == null)
                    {
                        break;
                    }

                    if (IsStopRunning() || !IsRunning())
                    {
                        break;
                    }

                    CommandMsgPing pingMsg = new CommandMsgPing();
                    // pluginID 0 and msgType 1 are the same values that OnDispatchCmdMsg uses to
                    // recognize incoming pings.
                    pingMsg.pluginID = 0;
                    pingMsg.msgType = 1;
                    pingMsg.wparam = tick;
                    pingMsg.latency = latency;

                    // The frame is always 64 bytes. If Read fills fewer, the shortfall is logged
                    // and the zeroed tail is still sent.
                    byte[] ping = new byte[64];
                    var bytesRead = pingMsg.Read(ping, 0, ping.Length);
                    if (bytesRead < ping.Length)
                    {
                        CLogger.LOG_ERR(ModuleName, "[{0}] invalid ping packet, length {1}/{2}",
                            _sessionID, bytesRead, ping.Length);
                    }

                    var sendResult = _socket.SendData(TLV_TYPE.CMD_C2S, ping, false).Item1;
                    if (sendResult != RESULT.E_OK)
                    {
                        CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] Send ping failed, code[{sendResult}]");
                        break;
                    }

                    sendRet = true;
                } while (false);
            }
            finally
            {
                _sendDataLock.ReleaseMutex();
            }

            return sendRet;
        }

        #endregion ~ Public Methods

        #region ===== Protected Methods =====
        /// <summary>
        /// Worker thread body. It runs steps until a stop is requested or a step ends negative
        /// other than WAIT_RETRY, then tears down the benchmark and sockets and marks the session
        /// CLOSE. IsSessionClosed reports true only after this.
        /// </summary>
        protected override void Run()
        {
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}]FTCSession thread start ++ ");

            SESSION_CTRL_STEPS ret = SESSION_CTRL_STEPS.NONE;

            // _firstConnection is cleared after the first run, so every retry started by a later
            // InitAndStart waits in WAIT_RETRY before reconnecting.
            if (_firstConnection)
            {
                UpdateSessionStatus(SESSION_CTRL_STEPS.HANDSHAKE, ERROR_RESULT.ERROR_SUCCESS);
                _firstConnection = false;
            }
            else
            {
                UpdateSessionStatus(SESSION_CTRL_STEPS.WAIT_RETRY, ERROR_RESULT.ERROR_SUCCESS);
                _waitRetryCnt = 0;
            }

            // The block counter is per run, so a cap set in _maxSendBlocks applies again after
            // each reconnect.
            _currentSendBlocks = 0;
            while (IsRunning())
            {
                if (IsStopRunning())
                {
                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Session thread stopping A, current step({_ctrlStep})...");
                    break;
                }

                if (_ctrlStep != SESSION_CTRL_STEPS.IN_SESSION_ACT)
                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Session process step..{_ctrlStep}");

                ret = ProcessStep(_ctrlStep);
                // Checking the stop again right after the step skips the status update, so a step
                // that failed only because of the stop does not record it as the session error.
                if (IsStopRunning())
                {
                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Session thread stopping B, current step({_ctrlStep})...");
                    break;
                }

                // Update session status
                UpdateSessionStatus(ret);

                // ProcessStep has already recorded the error code for FAILED, so leaving the loop
                // here keeps _lastErrorCode for InitAndStart and GetSessionErrorCode.
                if (_ctrlStep < 0 && _ctrlStep != SESSION_CTRL_STEPS.WAIT_RETRY)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Session thread break due to step error({_ctrlStep})");
                    break;
                }
            }

            // The listener is removed before the benchmark is stopped, so it stops calling back
            // into this session while the session closes.
            if (_benchmark != null)
            {
                _benchmark.RemoveListener(this);
                _benchmark.Stop();                
                _benchmark.Join(BENCHMARK_JOIN_TIMEOUT); //CS_SESSION_BENCHMARK_JOIN_TIMEOUT            
                _benchmark.Dispose();
                _benchmark = null;
            }

            // A request still in the slot is reported to the listener as failed before the sockets
            // go away, so no caller is left waiting for a reply.
            NotifySendRequestFailed();
            CloseSession();
            UpdateSessionStatus(SESSION_CTRL_STEPS.CLOSE, ERROR_RESULT.ERROR_SUCCESS);

            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}]FTCSession thread End -- ");
        }
        #endregion ~ Protected methods

        #region IFTCSessionBenchmarkListener
        /// <summary>
        /// Benchmark text is logged at info level under this class's module name.
        /// </summary>
        public void OnLogMessage(string message)
        {
            CLogger.LOG_INFO(ModuleName, message);
        }
        #endregion ~ IFTCSessionBenchmarkListener

        #region ISocketManagerListener
        /// <summary>
        /// Entry point for everything received on the active socket. Commands go to
        /// OnDispatchCmdMsg, file frames to OnDispatchFTCData, and other TLV types are only logged.
        /// </summary>
        public void OnDispatchData(JalbeLioConn obj, TLV_TYPE type, byte[] payload)
        {
            switch (type)
            {
                case TLV_TYPE.CMD_S2C:
                    OnDispatchCmdMsg(payload);
                    break;
                case TLV_TYPE.FILE:
                    OnDispatchFTCData(payload);
                    break;
                default:
                    CLogger.LOG_DEBUG(ModuleName, $"unknown tlv tag: {type}");
                    break;
            }
        }

        /// <summary>
        /// Parses the common command header and acts only on pings (pluginID 0, msgType 1), whose
        /// wparam goes to the benchmark. In these message classes Write fills the object from bytes
        /// and Read serializes it into bytes.
        /// </summary>
        public void OnDispatchCmdMsg(byte[] payload)
        {
            if (payload.Length == 0)
            {
                return;
            }

            CommandMsg cBaseMsg = new CommandMsg();

            cBaseMsg.Write(payload, 0, payload.Length);

            // Pings are excluded from this log because one arrives for every ping sent.
            if (cBaseMsg.msgType != 1)
            {
                CLogger.LOG_DEBUG(ModuleName, "[{0}({1})][{2}] FTC received command msg Msg:{3}",
                       _serverName, _serverUUID, _fileSessionID, cBaseMsg.msgType);
            }

            /* Process the message related to this class */
            if (cBaseMsg.pluginID != 0)
            {
                // Commands with a non-zero pluginID are left alone here.
                return;
            }

            if (cBaseMsg.msgType == 1)
            {
                if (_benchmark != null)
                {
                    // The payload is parsed a second time as the longer ping layout to get wparam.
                    CommandMsgPing pingMsg = new CommandMsgPing();
                    pingMsg.Write(payload, 0, payload.Length);
                    _benchmark.HandlePing(pingMsg.wparam);
                }
            }
        }

        /// <summary>
        /// Expects an 8-byte FTCHeader followed by JsonLength bytes of JSON, then DataLength bytes
        /// of data. With JsonLength 100 and DataLength 50, JSON is read from offsets 8 to 107 and
        /// data from 108 to 157. A payload shorter than the header promises makes Array.Copy throw.
        /// </summary>
        public void OnDispatchFTCData(byte[] payload)
        {
            if (payload.Length == 0)
            {
                return;
            }

            FTCInfo info = new FTCInfo();
            FTCHeader header = new FTCHeader();

            header.Write(payload, 0, 8);
            info.Header = header;

            if (info.Header.JsonLength > 0)
            {
                if (info.JsonBufferSize < info.Header.JsonLength)
                {
                    info.JsonBuffer = new byte[info.Header.JsonLength];
                    info.JsonBufferSize = (int)info.Header.JsonLength;
                    Array.Copy(payload, 8, info.JsonBuffer, 0, info.JsonBufferSize);
                }
            }

            if (info.Header.DataLength > 0)
            {
                if (info.DataBufferSize < info.Header.DataLength)
                {
                    info.DataBuffer = new byte[info.Header.DataLength];
                    info.DataBufferSize = (int)info.Header.DataLength;
                    // The data offset is the 8-byte header plus the JSON length.
                    Array.Copy(payload, (uint)(8 + info.Header.JsonLength), info.DataBuffer, 0, info.DataBufferSize);
                }
            }

            // Buffer sizes are passed as the lengths, and a buffer stays null when its header
            // length is 0.
            if (_sessionDataListener != null)
                _sessionDataListener.OnFTCDataReceived(info.JsonBufferSize, info.JsonBuffer, info.DataBufferSize, info.DataBuffer);


            // Any received file frame completes the current request whatever its state, so the
            // slot is freed for the next UpdateSessionRequest.
            _requestLock.WaitOne();
            _requestInfo.Reset();
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Reset requestInfo");
            _requestLock.ReleaseMutex();
        }

        public void OnDisconnected(int err)
        {
            // Only logs. The in-session step notices the loss when _socket.Connected turns false,
            // and the run then ends with ERROR_SOCKET_LOST_CONNECT.
            CLogger.LOG_ERR(ModuleName, $"[{_serverName}({_serverUUID})][{err}][FTC] Remote sr mgr disconnected, error.");
        }
        // A file session carries only commands and file data (OnDispatchData); the other channels
        // of the socket listener don't reach it.
        public void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideType)
        {
        }

        public void OnReceiveAudio(byte[] data, int len, int timestamp)
        {
        }

        public void OnReceiveAudioSample(AudioFormat format)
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

        public void OnHandleChatData(string data)
        {
        }
        #endregion ~ ISocketManagerListener
        #region I*Channel
        /// <summary>
        /// Alternative delivery path for an already parsed FTCInfo. It reports the header lengths
        /// rather than the buffer sizes, then frees the request slot just as OnDispatchFTCData
        /// does.
        /// </summary>
        public void OnReceiveFTC(FTCInfo info)
        {
            if (_sessionDataListener != null)
                _sessionDataListener.OnFTCDataReceived((int)info.Header.JsonLength, info.JsonBuffer, (int)info.Header.DataLength, info.DataBuffer);


            _requestLock.WaitOne();
            _requestInfo.Reset();
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Reset requestInfo");
            _requestLock.ReleaseMutex();
        }

        #endregion
        #region ===== Private Methods =====

        /// <summary>
        /// Request lifecycle: UpdateSessionRequest sets NEW, SendRequest moves NEW to SENDING and
        /// then to SENDED, and CancelSessionRequest turns SENDING into CANCELED. Reset returns any
        /// state to NONE.
        /// </summary>
        enum FTC_REQUEST_TYPE : byte
        {
            FTC_REQUEST_NONE = 0,
            FTC_REQUEST_NEW,
            FTC_REQUEST_SENDING,   
            FTC_REQUEST_SENDED,
            FTC_REQUEST_CANCELED
        }

        /// <summary>
        /// A value type held in a field and always changed in place through _requestInfo. The
        /// Allocate lengths give the buffer capacity and the Actual lengths the bytes that belong
        /// to the current request.
        /// </summary>
        struct FTCRequestInfo
        {
            FTC_REQUEST_TYPE _requestStatus;
            int _allocateJsonLen;
            int _actualJsonLen;
            byte[] _jsonData;
            int _allocateDataLen;
            int _actualDataLen;
            byte[] _data;
            object _dataOwner;
            public FTCRequestInfo()
            {
                _requestStatus = FTC_REQUEST_TYPE.FTC_REQUEST_NONE;
                _allocateJsonLen = 0;
                _actualJsonLen = 0;
                _jsonData = null;
                _allocateDataLen = 0;
                _actualDataLen = 0;
                _data = null;
                _dataOwner = null;
            }
            public FTC_REQUEST_TYPE RequestStatus { get => _requestStatus; set => _requestStatus = value; }
            public int AllocateJsonLen { get => _allocateJsonLen; set => _allocateJsonLen = value; }
            public int ActualJsonLen { get => _actualJsonLen; set => _actualJsonLen = value; }
            public byte[] JsonBuffer { get => _jsonData; set => _jsonData = value; }
            public int AllocateDataLen { get => _allocateDataLen; set => _allocateDataLen = value; }
            public int ActualDataLen { get => _actualDataLen; set => _actualDataLen = value; }
            public byte[] DataBuffer { get => _data; set => _data = value; }
            public object DataOwner { get => _dataOwner; set => _dataOwner = value; }
            /// <summary>
            /// Drops both buffers and their capacities as well as the state, so after a Reset the
            /// next request always allocates new buffers.
            /// </summary>
            public void Reset()
            {
                RequestStatus = FTC_REQUEST_TYPE.FTC_REQUEST_NONE;
                AllocateJsonLen = 0;
                ActualJsonLen = 0;
                JsonBuffer = null;
                AllocateDataLen = 0;
                ActualDataLen = 0;
                DataBuffer = null;
                DataOwner = null;
            }
        }
        /// <summary>
        /// Runs one step and returns the next one. HANDSHAKE leads to CONNECTION, CONNECTION to
        /// IN_SESSION_ACT (which repeats), and any failure to FAILED. WAIT_RETRY either repeats or
        /// hands back to HANDSHAKE.
        /// </summary>
        SESSION_CTRL_STEPS ProcessStep(SESSION_CTRL_STEPS ctrlStep)
        {
            SESSION_CTRL_STEPS ret = ctrlStep;

            ERROR_RESULT epRC = ERROR_RESULT.ERROR_SUCCESS;

            uint ct = Win32.GetTickCount();

            switch (ctrlStep)
            {
                case SESSION_CTRL_STEPS.HANDSHAKE:
                    ret = ProcHandshake(out epRC);
                    break;

                case SESSION_CTRL_STEPS.CONNECTION:
                    ret = ProcConnect(out epRC);
                    break;

                case SESSION_CTRL_STEPS.IN_SESSION_ACT:
                    ret = ProcInSessionAct(out epRC);
                    // The sleep follows every in-session pass, whatever its outcome, and bounds
                    // the polling rate.
                    Thread.Sleep(TIMESPAN_IN_SESSION_SLEEP);
                    break;

                case SESSION_CTRL_STEPS.WAIT_RETRY:
                    // Run resets the count to 0, so with a limit of 10 the first 9 passes each
                    // sleep up to 10 × 100 ms and stay in WAIT_RETRY; the 10th goes straight to
                    // HANDSHAKE, about 9 seconds in all. A stop request cuts each nap short.
                    _waitRetryCnt++;
                    if (_waitRetryCnt < FTC_MAX_WAIT_RETRY_CNT)
                    {
                        for (int i = 0; i < FTC_MAX_WAIT_RETRY_CNT; i++)
                        {
                            if (IsRunning() == false || IsStopRunning() == true)
                            {
                                break;
                            }

                            Thread.Sleep(100);
                        }

                        ret = SESSION_CTRL_STEPS.WAIT_RETRY;
                    }
                    else
                    {
                        ret = SESSION_CTRL_STEPS.HANDSHAKE;
                    }
                    break;

                // NONE, CLOSE and any other step not handled above end the run as FAILED with
                // ERROR_UNKNOWN.
                default:
                    CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] unknown step {ctrlStep}");
                    epRC = ERROR_RESULT.ERROR_UNKNOWN;
                    ret = SESSION_CTRL_STEPS.FAILED;
                    break;
            }

            // The error code is recorded here because Run later calls UpdateSessionStatus with
            // only the step, which would not set _lastErrorCode.
            if (ret == SESSION_CTRL_STEPS.FAILED)
            {
                CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Session proc failed. RC:{epRC}");
                UpdateSessionStatus(ret, epRC);
            }

            return ret;
        }

        void UpdateSessionStatus(SESSION_CTRL_STEPS newStep, ERROR_RESULT errCode = ERROR_RESULT.ERROR_SUCCESS)
        {
            // A success code leaves the earlier error in place, so GetSessionErrorCode still
            // reports the last failure after the status moves on.
            _ctrlStep = newStep;

            if (errCode != ERROR_RESULT.ERROR_SUCCESS)
                _lastErrorCode = errCode;
        }

        /// <summary>
        /// Stops the worker thread if it is running and waits up to timeout for it. On timeout it
        /// makes one more Join(0) call and logs the time spent; GetTickCount is unsigned, so the
        /// subtraction stays right across a tick wrap.
        /// </summary>
        void Destroy(int timeout)
        {
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] CFTCSessionCtrl::Destroy++");

            var start = Win32.GetTickCount();

            if (IsRunning() == true)
            {
                Stop();
            }

            if (Join(timeout) == false)
            {
                CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] CFTCSessionCtrl::Destroy-- timeout ({timeout}).");
                Join(0);
            }

            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] CFTCSessionCtrl::Destroy-- spent({Win32.GetTickCount() - start})");
        }

        void Reset()
        {
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Reset.");

            CloseSession();

            _stop = 0;
        }

        /// <summary>
        /// Closing the session here only means releasing both socket managers.
        /// </summary>
        void CloseSession()
        {
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] DestroySocketMgr");
            DestroySocketMgr();

            CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] FTC Session closed");
        }

        /// <summary>
        /// Builds the transport. It starts a UDP attempt when the QUIC version matches, always
        /// connects TCP, and keeps UDP only if it reaches a peer connection within QuicTimeoutMSec;
        /// the unused manager is disposed. It returns an error only when setup is impossible or TCP
        /// fails, even if UDP was still in progress.
        /// </summary>
        ERROR_RESULT CreateSocketMgr()
        {
            // Clears managers left from an earlier attempt so a retry starts from nothing.
            DestroySocketMgr();

            if (_connectInfo == null)
            {
                return ERROR_RESULT.ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED;
            }

            RESULT sRet;
            // try udp first
            PerformanceCounter counter = new PerformanceCounter();
            // The stopwatch starts before the UDP and TCP attempts, so time spent in TcpConnect
            // counts against the UDP wait. With a 3000 ms QUIC timeout and a TCP connect taking
            // 1200 ms, about 1800 ms remain for UDP.
            bool socketUdpDone = false;
            if (_connectInfo.QuicVersion == QUIC.CURRENT_VERSION)
            {
                UdpConnServerParam udpConnServerParam = new UdpConnServerParam();
                udpConnServerParam.AddrInfo.Host = _connectInfo.QuicServerHost;
                udpConnServerParam.AddrInfo.Port = (ushort)_connectInfo.QuicServerPort;
                udpConnServerParam.DeviceKey = _connectInfo.QuicKey;
                udpConnServerParam.ConnTimeoutMs = (uint)_connectInfo.QuicTimeoutMSec;
                udpConnServerParam.EnableCertificateValidation = true;
                udpConnServerParam.IdleTimeoutMs = 60000;

                CRegistry cRegistry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                // A QUICTimeout value in the current-user registry overrides the connect timeout
                // and falls back to the ConnectInfo value when absent. The later wait loop still
                // uses _connectInfo.QuicTimeoutMSec.
                udpConnServerParam.ConnTimeoutMs = (uint)cRegistry.GetDWordValue("QUICTimeout", (int)udpConnServerParam.ConnTimeoutMs);

                _socketUDP = new JalbeLioMgr("ftc_u", _serverUUID, _serverName, this,
                                             this.OnJalbeLioConnected, this.OnJalbeLioDisconnected,
                                             _connectInfo.EnableFIPS, _connectInfo.EnableTls13, _connectInfo.EnableIPV6);

                // This starts only the server stage. OnJalbeLioConnected continues with the peer
                // connection when the UDP manager reports UDP_SERVER.
                sRet = _socketUDP.UdpConnectServer(udpConnServerParam);

                if (sRet != RESULT.E_OK)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"failed to connect udp, result {sRet}");

                    // If the UDP start fails, TCP is still tried below.
                    lock (_socketLock)
                    {
                        _socketUDP.Dispose();
                        _socketUDP = null;
                    }
                }
                else
                {
                    socketUdpDone = true;
                }
            }

            TcpConnParam tcpConnParam = new TcpConnParam();
            tcpConnParam.AddrInfo.Host = _connectInfo.Host;
            tcpConnParam.AddrInfo.Port = _connectInfo.Port;
            tcpConnParam.SendBufferSize = 0;
            // Fixed TCP timeouts: 5 s to connect, 60 s for each send and receive.
            tcpConnParam.ConnTimeoutMs = (uint)5 * 1000;      //Default connect timeout 5 sec
            tcpConnParam.SendTimeoutMs = (uint)60 * 1000;
            tcpConnParam.RecvTimeoutMs = (uint)60 * 1000;
            tcpConnParam.SSL = true;
            // Certificates are checked on relay connections and not on P2P ones. WebSocket relay
            // below forces the check on.
            tcpConnParam.SSLCheckCert = _connectInfo.IsRelayType() ? true : false;
            tcpConnParam.ConnSetting.Mode = _connectInfo.IsRelayType() ? CONN_MODE.RELAY : CONN_MODE.P2P;
            tcpConnParam.ConnSetting.StreamerSide = false;

            if (_connectInfo.IsRelayType())
            {
                tcpConnParam.ConnSetting.RelayKey = _connectInfo.RelayKey;
                // The tunnel is on for relay connections unless CloudRelayBridge is set.
                tcpConnParam.ConnSetting.EnableTunnel = !_connectInfo.CloudRelayBridge;

                // WebSocket relay overrides the plain relay settings: the mode changes, the tunnel
                // is off, and the host is given as the SSL extension host name.
                if (_connectInfo.EnableWebSocket)
                {
                    tcpConnParam.ConnSetting.Mode = CONN_MODE.RELAY_WEBSOCKET;
                    tcpConnParam.ConnSetting.EnableTunnel = false;

                    tcpConnParam.SSLCheckCert = true;
                    tcpConnParam.SSLExtHostName = _connectInfo.Host;

                    // A custom path is set only when it is non-empty and not just "/", so "/ws" is
                    // passed while "/" keeps the default.
                    if ((_connectInfo.WebSocketPath.Length > 0) && (_connectInfo.WebSocketPath != "/"))
                    {
                        tcpConnParam.ConnSetting.WsPath = _connectInfo.WebSocketPath;
                    }
                }
            }

            // The proxy configuration applies to the TCP connection only, and credentials are set
            // only when a proxy user name exists.
            ProxySetting cProxy = new ProxySetting();
            cProxy.LoadProxyConfig();

            if (cProxy.Type != ProxyType.None)
            {
                tcpConnParam.ProxySetting.Enable = true;
                tcpConnParam.ProxySetting.ConnInfo.Host = cProxy.GetServer();
                tcpConnParam.ProxySetting.ConnInfo.Port = (ushort)cProxy.GetPort();

                if (cProxy.GetProxyUser().Length > 0)
                {
                    tcpConnParam.ProxySetting.Account = cProxy.GetProxyUser();
                    tcpConnParam.ProxySetting.Password = cProxy.GetProxyPwd();
                }
            }

            _socketTCP = new JalbeLioMgr("ftc_t", _serverUUID, _serverName, this,
                                         this.OnJalbeLioConnected, this.OnJalbeLioDisconnected,
                                         _connectInfo.EnableFIPS, _connectInfo.EnableTls13, _connectInfo.EnableIPV6);

            // _stop is passed by ref so StopHandle can abort a connect that is still in progress.
            sRet = _socketTCP.TcpConnect(tcpConnParam, ref _stop);

            CLogger.LOG_DEBUG(ModuleName, $" Try to connect result : {sRet}.");
            if (sRet != RESULT.E_OK)
            {
                return ERROR_RESULT.ERROR_SOCKET_CONNECT_FAIL;
            }

            // TCP is the main socket unless the UDP loop below finds a connected peer in time.
            _socket = _socketTCP;
            if (socketUdpDone)
            {
                // UDP_SERVER and UNKNOWN mean UDP is still negotiating, so the loop polls every
                // millisecond; DISCONNECTED gives up on UDP. Any other type is taken as a peer
                // connection: UDP is marked connected and becomes the main socket.
                while (counter.TimeUs < (ulong)(_connectInfo.QuicTimeoutMSec * 1000L))
                {
                    _socketUDP.GetConnType(out CONN_TYPE connType);

                    if (connType == CONN_TYPE.UDP_SERVER || connType == CONN_TYPE.UDP_UNKNOWN)
                    {
                        Thread.Sleep(1);
                        continue;
                    }

                    if (connType == CONN_TYPE.UDP_DISCONNECTED)
                    {
                        break;
                    }

                    _socketUDP.Connected = true;
                    _socket = _socketUDP;
                    break;
                }
            }

            _socket.GetConnType(out CONN_TYPE type);
            CLogger.LOG_INFO(ModuleName, $"[ftc] Successfully connected! type : {type}");

            // Disposes the manager that was not chosen, under the same lock DestroySocketMgr uses.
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

            // Registers the TLV types the chosen socket will handle.
            _socket.InitSupportedTlvs(new List<TLV_TYPE>()
            {
                TLV_TYPE.CMD_C2S,
                TLV_TYPE.AUDIO,
                TLV_TYPE.VIDEO,
                TLV_TYPE.FILE
            });

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Works in two passes under _socketLock: first stops and closes both connections, then
        /// clears _socket and disposes the managers. Fields are nulled, so calling it again does
        /// nothing.
        /// </summary>
        void DestroySocketMgr()
        {
            lock (_socketLock)
            {
                if (_socketTCP != null)
                {
                    _socketTCP.Stop();
                    _socketTCP.Close();
                }

                if (_socketUDP != null)
                {
                    _socketUDP.Stop();
                    _socketUDP.Close();
                }
            }

            lock(_socketLock)
            {
                _socket = null;
                if (_socketTCP != null)
                {
                    _socketTCP.Dispose();
                    _socketTCP = null;
                }

                if (_socketUDP != null)
                {
                    _socketUDP.Dispose();
                    _socketUDP = null;
                }
            }
        }

        void OnJalbeLioConnected(JalbeLioConn obj, CONN_TYPE type)
        {
            // udp before tcp
            if (obj == _socketUDP && type == CONN_TYPE.UDP_SERVER)
            {
                // Second UDP stage, entered when the server stage completes. TURN, STUN and direct
                // paths come from ConnectInfo, and current-user registry flags can override each
                // one.
                UdpConnPeerParam param = new UdpConnPeerParam();
                param.DeviceKey = _connectInfo.QuicKey;
                param.EnableTurn = _connectInfo.QuicEnableTurn;
                param.EnableStun = _connectInfo.QuicEnableStun;
                param.EnableDirect = _connectInfo.QuicEnableDirect;

                CRegistry cRegistry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                param.EnableTurn = cRegistry.GetBoolValue("EnableQUICTurn", param.EnableTurn);
                param.EnableStun = cRegistry.GetBoolValue("EnableQUICStun", param.EnableStun);
                param.EnableDirect = cRegistry.GetBoolValue("EnableQUICDirect", param.EnableDirect);

                param.ServerSide = false;   //Decision to server or client side after stun operation
                param.EnableCertificateValidation = false;
                param.IdleTimeoutMs = 60000;

                // If the peer stage cannot start, UDP is marked disconnected and closed.
                if (_socketUDP.UdpConnectPeer(param) != RESULT.E_OK)
                {
                    _socketUDP.OnSocketDisconnected(REASON.UDP_DISCONNECT, false);
                    _socketUDP.Close();
                }
            }
        }

        void OnJalbeLioDisconnected(JalbeLioConn obj, REASON reason, int statusCode)
        {
            // tcp before udp
            if (obj == _socket)
            {
                // When the main socket drops, both managers are told with the flag set to true. A
                // drop on the other manager is passed only to that manager, with the flag false.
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
            {
                ((JalbeLioMgr)obj).OnSocketDisconnected(reason, false);
            }
        }

        SESSION_CTRL_STEPS ProcHandshake(out ERROR_RESULT errCode)
        {
            // Authentication for handshake
            if ((errCode = DoAuthHandshake()) != ERROR_RESULT.ERROR_SUCCESS)
            {
                // Auth failure makes the step FAILED; the error code goes back to ProcessStep
                // through the out parameter.
                CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Auth handshake failed! Err({errCode})");

                return SESSION_CTRL_STEPS.FAILED;
            }

            // The sockets already exist at this point, because DoFeatureHandshake created them;
            // CONNECTION only starts receiving.
            return SESSION_CTRL_STEPS.CONNECTION;
        }

        SESSION_CTRL_STEPS ProcConnect(out ERROR_RESULT errCode)
        {
            // After StartReceiving succeeds, incoming frames arrive through OnDispatchData.
            if ((errCode = SocketConnect()) != ERROR_RESULT.ERROR_SUCCESS)
            {
                return SESSION_CTRL_STEPS.FAILED;
            }

            CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] FTC session created! Session ID ({_fileSessionID})");

            return SESSION_CTRL_STEPS.IN_SESSION_ACT;
        }

        /// <summary>
        /// One in-session pass. It fails when the main socket is no longer connected or the
        /// benchmark thread has stopped. Otherwise it marks the socket ready, starts the benchmark
        /// on the first pass, and sends a queued request if there is one.
        /// </summary>
        SESSION_CTRL_STEPS ProcInSessionAct(out ERROR_RESULT errCode)
        {
            errCode = ERROR_RESULT.ERROR_SUCCESS;

            if (IsSocketStreamAlive() == false)
            {
                errCode = ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT;
                return SESSION_CTRL_STEPS.FAILED;
            }

            if (_socket != null)
            {
                // Set again on every pass; setting it repeatedly has no further effect.
                _socket.SessionReady = true;
            }

            if (_benchmark == null)
            {
                _benchmark = new FTCSessionBenchmark(_sessionID);
                _benchmark.AddListener(this);
                _benchmark.Start();
            }
            else
            {
                // A benchmark that has stopped by itself ends the session with the error code
                // still success, so _lastErrorCode keeps whatever it held before.
                if (_benchmark.IsRunning() == false)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC benchmark stop running");
                    return SESSION_CTRL_STEPS.FAILED;
                }
            }

            if ((errCode = SendRequest()) != ERROR_RESULT.ERROR_SUCCESS)
            {
                return SESSION_CTRL_STEPS.FAILED;
            }

            return SESSION_CTRL_STEPS.IN_SESSION_ACT;
        }

        ////////////////////////////////////
        #region Handshake & Authentication
        ERROR_RESULT DoAuthHandshake()
        {
            // Two stages: obtain session info for the new channel, then open sockets and exchange
            // auth. A stop request between them ends the handshake with ERROR_SESSION_CLOSE_ABORT.
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC DoAuthHandshake");

            ERROR_RESULT ret = ERROR_RESULT.ERROR_SUCCESS;

            // ##==== 1. Request new session info from relay or bypass to base session
            if ((ret = DoRequestFileOpSessionInfo()) != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Multi session handshake failed! Err({ret})");
                return ret;
            }

            if (IsStopRunning())
            {
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Handshake aborted!");
                return ERROR_RESULT.ERROR_SESSION_CLOSE_ABORT;
            }

            // ##==== 2. Base-handshake
            if ((ret = DoFeatureHandshake()) != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Base handshake failed! Err({ret})");
            }

            return ret;
        }

        ERROR_RESULT DoRequestFileOpSessionInfo()
        {
            // LAN connections skip the info provider and connect with the settings given to
            // InitAndStart.
            if (IsByPassByLanConnection())
            {
                CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] FTC [Multi-sessions] Bypass request new session info for LAN connection...");
                return ERROR_RESULT.ERROR_SUCCESS;
            }

            // File op channel resue auth channel stream to request new ftc channel
            return SendRequestNewSession();
        }

        ERROR_RESULT DoFeatureHandshake()
        {
            // Sockets are created inside the handshake, so each retry builds new ones.
            ERROR_RESULT ret = CreateSocketMgr();
            if (ret != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] FTC Create sokcet mgr failed! Err({ret})");
                return ret;
            }

            // Builds the auth JSON, sends it on the new socket and reads one reply, then maps the
            // reply's accept code to an error code. A failure at any stage skips the ones after
            // it.
            if (PackHandshakeAuthInfo(out var sendMsg) == false || sendMsg == null)
            {
                ret = ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC pack handshake failed!");
            }
            else
            {
                COMMAND_AUTH_ACK respMsg;
                if (((ret = SendAndReceiveHandshakeAuth(sendMsg, out respMsg)) != ERROR_RESULT.ERROR_SUCCESS) ||
                    respMsg == null)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Send or receive info failed! Err({ret})");
                }
                else
                {
                    ret = ParseHandshakeAuthAck(respMsg);
                }
            }

            return ret;
        }

        bool IsByPassByLanConnection()
        {
            // Only LAN_IP and LAN_SSL connection types count as LAN here.
            return (SRS_CONNECT_TYPE.LAN_IP == _connectInfo.ConnectionType ||
                    SRS_CONNECT_TYPE.LAN_SSL == _connectInfo.ConnectionType);
        }

        ERROR_RESULT SendRequestNewSession()
        {
            // The provider may change _connectInfo through the ref, for example to a different
            // host, port or relay key, before CreateSocketMgr uses it.
            return _sessionInfoProvider != null
                    ? _sessionInfoProvider.OnFTCSessionInfoRequest(IFTCSessionInfoProvider.REQUEST_TYPE.NEW_RELAY_SESSION, ref _connectInfo)
                    : ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
        }

        bool PackCmmdAuthInfo(out COMMAND_AUTH msg)
        {
            msg = null;
            if (_sessionKey == null || _sessionKey.Length <= 0)
            {
                return false;
            }

            msg = new COMMAND_AUTH();
            //init member
            msg.type = 25;
            msg.size = 1556;

            var keyBuffer = Encoding.ASCII.GetBytes(_sessionKey);
            Array.Copy(keyBuffer, msg.sha1_auth, keyBuffer.Length);

            CommandAuthInfoJson obJson = new CommandAuthInfoJson("");
            obJson.Command = "newSession";
            obJson.Type = "fileOp";
            msg.JSON = obJson.ToJsonString();
            return true;
        }

        ERROR_RESULT ParseCmmdAuthAck(COMMAND_AUTH_ACK msg)
        {
            if (_connectInfo == null)
            {
                return ERROR_RESULT.ERROR_AUTH_INVALID_INFO;
            }

            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC" +
                $" [Multi-sessions] Ack accept({msg.accept}) msg[{msg.JSON}] -- ");

            // fail
            if (msg.accept != 0)
            {
                CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] FTC [Multi-sessions]" +
                                $" auth reject ({msg.accept})");

                if (msg.accept == ((byte)AUTH_RESULT.E_AUTH_MULTI_SESSIONS_COMMAND_NOT_ACCEPT))
                {
                    // Can not create ftc or other session
                    return ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT;
                }

                // Duplicate-connection
                return ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_CONNECTION_REPEATED;
            }

            // Parse json response from server and set new connection information.
            JsonNode obJson = new JsonInfoExt(msg.JSON).GetRoot();

            if (obJson == null)
            {
                return ERROR_RESULT.ERROR_AUTH_INVALID_PARAMETERS;
            }

            RelayInfo cRelays1 = new RelayInfo(obJson);

            if (cRelays1.GetAddress().Length == 0)
            {
                return ERROR_RESULT.ERROR_AUTH_INVALID_PARAMETERS;
            }

            // Check the port and relay-key values
            if (cRelays1.Port == null)
            {
                return ERROR_RESULT.ERROR_AUTH_INVALID_PARAMETERS;
            }

            if (cRelays1.RelayKeySrc == null)
            {
                return ERROR_RESULT.ERROR_AUTH_INVALID_PARAMETERS;
            }

            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC Current connection info -- ");
            CLogger.LOG_DEBUG(ModuleName, "\t Host: " + _connectInfo.Host);
            CLogger.LOG_DEBUG(ModuleName, "\t Port: " + _connectInfo.Port);
            CLogger.LOG_DEBUG(ModuleName, "\t Relay: " + (string.IsNullOrEmpty(_connectInfo.RelayKey) ? "<empty>" : "<set>"));

            CLogger.LOG_DEBUG(ModuleName, $"  Server responsed - [{msg.JSON}]");

            CLogger.LOG_DEBUG(ModuleName, "\t Type: " + cRelays1.GetType());

            // To set new connection info from server json information
            _connectInfo.Host = cRelays1.GetAddress();
            _connectInfo.Port = (ushort)(cRelays1.Port);
            _connectInfo.RelayKey = cRelays1.RelayKeySrc;

            CLogger.LOG_DEBUG(ModuleName, "\t Host:  " + _connectInfo.Host);
            CLogger.LOG_DEBUG(ModuleName, "\t Port: " + _connectInfo.Port);
            CLogger.LOG_DEBUG(ModuleName, "\t Relay: " + (string.IsNullOrEmpty(_connectInfo.RelayKey) ? "<empty>" : "<set>"));

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        bool PackHandshakeAuthInfo(out COMMAND_AUTH msg)
        {
            // Builds the auth message. Its JSON holds fileSessionID and sessionKey, and a NUL
            // character is appended to the serialized text.
            msg = null;
            
            JsonNode root = JsonNode.Parse("{}");
            if (root == null)
            {
                return false;
            }

            root["fileSessionID"] = _fileSessionID;
            root["sessionKey"] = _sessionKey;

            msg = new COMMAND_AUTH();
            msg.type = 33;
            msg.size = 1556;
            msg.JSON = root.ToJsonString() + "\0";
            return true;
        }

        ERROR_RESULT SendAndReceiveHandshakeAuth(COMMAND_AUTH sendMsg, out COMMAND_AUTH_ACK respMsg)
        {
            // Sends the auth message as one handshake exchange and expects a single reply of
            // message type 34. respMsg stays null on every error path before parsing.
            respMsg = null;

            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;
            }

            byte[] pBuff = new byte[sendMsg.Length];
            Array.Clear(pBuff, 0, (int)sendMsg.Length);
            // The message is serialized into a buffer sized by its Length. A short fill is only
            // logged; the zero-filled buffer is still sent.
            var bytesRead = sendMsg.Read(pBuff, 0, pBuff.Length);
            if (bytesRead < pBuff.Length)
            {
                CLogger.LOG_ERR(ModuleName, "[{0}] Handshake auth, invalid send data length {1}/{2}",
                   _sessionID, bytesRead, pBuff.Length);
            }            

            // SendHandshakeMessage returns a result code together with the reply bytes.
            var retBuff = _socket.SendHandshakeMessage(pBuff);
            var ret = retBuff.Item1;
            var pRetBuff = retBuff.Item2;

            if (ret != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC Send data failed! Err({ret})");
                return ERROR_RESULT.ERROR_SESSION_SOCKET_SEND_DATA_FAILED;
            }

            // A send that succeeds but returns no reply counts as a receive failure.
            if (pRetBuff == null || pRetBuff.Length == 0)
            {
                return ERROR_RESULT.ERROR_SESSION_SOCKET_RECEIVE_DATA_FAILED;
            }

            respMsg = new COMMAND_AUTH_ACK();
            respMsg.Write(pRetBuff, 0, pRetBuff.Length);

            if (respMsg.type != 34)
            {
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC [Multi-relay] Server response failed," +
                    $"  MsgType={respMsg.type} MsgSize={respMsg.size}");

                return ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_CHECK_FAILED;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        ERROR_RESULT ParseHandshakeAuthAck(COMMAND_AUTH_ACK msg)
        {
            // An accept value of 0 means success. E_ACCEPT_FAIL_CHATPRELOGIN and
            // E_AUTH_MULTI_SESSIONS_COMMAND_NOT_ACCEPT each map to their own error. Any other
            // non-zero value becomes ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT, which makes
            // every later InitAndStart refuse to start.
            CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] FTC" +
                $" [Multi-sessions] Ack accept({msg.accept}) msg[{msg.JSON}] -- ");

            // fail
            if (msg.accept != 0)
            {
                CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] FTC [Multi-sessions]" +
                                $" auth reject ({msg.accept})");

                if (msg.accept == (byte)AUTH_RESULT.E_ACCEPT_FAIL_CHATPRELOGIN)
                {
                    return ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT_CHAT_PRELOGIN;
                }
                else if (msg.accept == (byte)AUTH_RESULT.E_AUTH_MULTI_SESSIONS_COMMAND_NOT_ACCEPT) // Can not create normal chat session
                {
                    return ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_CONNECTION_REPEATED;
                }

                // Default
                return ERROR_RESULT.ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }
        #endregion
        ////////////////////////////////////

        ERROR_RESULT SocketConnect()
        {
            // Starts the receive side on the socket chosen during the handshake; without one the
            // step fails with ERROR_SESSION_EMPTY_OBJECT.
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SESSION_EMPTY_OBJECT;
            }

            if (_socket.StartReceiving(null) != RESULT.E_OK)
            {
                return ERROR_RESULT.ERROR_SESSION_INIT_ALLSOCKET;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        bool IsSocketStreamAlive()
        {
            bool ret = false;
            if (_socket == null)
            {
                return ret;
            }

            // For a UDP socket the Connected flag was set by CreateSocketMgr once the peer
            // connection was seen.
            ret = _socket.Connected;

            return ret;
        }

        ERROR_RESULT SendRequest()
        {
            // Sends the queued request when the slot is NEW, and returns success otherwise.
            // Reaching the block cap returns ERROR_SOCKET_LOST_CONNECT, which ends the run. A
            // header failure or a stop leaves the slot SENDING, and Run's closing
            // NotifySendRequestFailed then reports it.
            ERROR_RESULT ret = ERROR_RESULT.ERROR_SUCCESS;
            if (IsSessionRequestType(FTC_REQUEST_TYPE.FTC_REQUEST_NEW))
            {
                if (_maxSendBlocks != FTC_UNLIMITED_BLOCK_CNT && _currentSendBlocks >= _maxSendBlocks)
                {           
                    CLogger.LOG_INFO(ModuleName, $"[{_sessionID}] Reach FTC SessionID, max block count[{_currentSendBlocks}/{_maxSendBlocks}]");
                    return ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT;
                }

                FTCHeader header = new FTCHeader();
                _requestLock.WaitOne();
                try
                {
                    // Lengths are read under the lock and the state set to SENDING in the same
                    // step, so a cancel from now on only marks CANCELED and does not clear the
                    // buffers.
                    if (_requestInfo.ActualJsonLen <= 0 || _requestInfo.JsonBuffer == null || _requestInfo.JsonBuffer.Length == 0)
                    {
                        return ret;
                    }

                    header.JsonLength = (uint)_requestInfo.ActualJsonLen;
                    header.DataLength = (uint)_requestInfo.ActualDataLen;
                    _requestInfo.RequestStatus = FTC_REQUEST_TYPE.FTC_REQUEST_SENDING;
                }
                finally
                {
                    _requestLock.ReleaseMutex();
                }

                CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Send FTC HEADER.....J({header.JsonLength}) D({header.DataLength})");

                // The header is always 8 bytes and carries the JSON and data lengths, the same
                // layout OnDispatchFTCData reads on receive.
                byte[] fHeader = new byte[8];
                header.Read(fHeader, 0, fHeader.Length);

                // If the header send fails, only a log is written and the error returns to
                // ProcInSessionAct, which ends the run.
                if ((ret = SendData(fHeader, fHeader.Length)) != ERROR_RESULT.ERROR_SUCCESS)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Send FTC data header error, error code:{ret}");                    
                } 
                else if (IsStopRunning())
                {
                    CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] Send request aborted due to thread stopped..(A)");
                    return ret;
                }
                else
                {
                    bool bFailed = false;                    
                    if (header.JsonLength > 0 && _requestInfo.JsonBuffer != null)
                    {
                        // The whole JSON buffer is decoded as ASCII for the debug log.
                        var dbgJson=Encoding.ASCII.GetString(_requestInfo.JsonBuffer);
                        CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Send FTC JSON.....{dbgJson}");

                        int rIndex = 0;
                        int iRemain = (int)header.JsonLength;
                        int packetSize = 0;
                        // Chunk walk for JsonLength 4500: packets of 2000, 2000 and 500 bytes,
                        // taken from offsets 0, 2000 and 4000. Each chunk is copied and sent while
                        // holding _requestLock.
                        while (iRemain > 0)
                        {
                            if (IsStopRunning())
                                break;

                            if (iRemain >= FTC_MAX_PACKET_SIZE)
                                packetSize = FTC_MAX_PACKET_SIZE;
                            else
                                packetSize = iRemain;

                            _requestLock.WaitOne();
                            try
                            {
                                byte[] data = new byte[packetSize];
                                Array.Copy(_requestInfo.JsonBuffer, rIndex, data, 0, packetSize);
                                if ((ret = SendData(data, packetSize)) != ERROR_RESULT.ERROR_SUCCESS)
                                {
                                    bFailed = true;
                                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Send FTC json data error, error code:{ret}");
                                    break;
                                }
                                else
                                {
                                    iRemain -= packetSize;
                                    rIndex += packetSize;
                                }
                            }
                            finally
                            {
                                _requestLock.ReleaseMutex();
                            }
                        }

                        // A stop ends streaming with ret still success, and the slot stays SENDING
                        // until Run's closing notification.
                        if (IsStopRunning() || bFailed)
                        {
                            CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] Send request aborted due to thread stopped or send failed({bFailed})..(B) rc({ret})");
                            return ret;
                        }
                    }

                    // Data follows the JSON with the same chunking, and is skipped when DataLength
                    // is 0 or no buffer is held.
                    if (header.DataLength > 0 && _requestInfo.DataBuffer != null)
                    {                        
                        CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Send FTC DATA.....");

                        int rIndex = 0;
                        int iRemain = (int)header.DataLength;
                        int packetSize = 0;
                        while (iRemain > 0)
                        {
                            if (IsStopRunning())
                                break;

                            if (iRemain >= FTC_MAX_PACKET_SIZE)
                                packetSize = FTC_MAX_PACKET_SIZE;
                            else
                                packetSize = iRemain;

                            _requestLock.WaitOne();
                            try
                            {
                                byte[] data = new byte[packetSize];
                                Array.Copy(_requestInfo.DataBuffer, rIndex, data, 0, packetSize);
                                if ((ret = SendData(data, packetSize)) != ERROR_RESULT.ERROR_SUCCESS)
                                {
                                    bFailed = true;
                                    CLogger.LOG_DEBUG(ModuleName, $"[{_sessionID}] Send FTC actual data error, error code:{ret}");
                                    break;
                                }
                                else
                                {
                                    iRemain -= packetSize;
                                    rIndex += packetSize;
                                }
                            }
                            finally
                            {
                                _requestLock.ReleaseMutex();
                            }
                        }

                        if (IsStopRunning() || bFailed)
                        {
                            CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] Send request aborted due to thread stopped or send failed({bFailed})..(B) rc({ret})");
                            return ret;
                        }
                    }

                    if (ret != ERROR_RESULT.ERROR_SUCCESS)
                    {
                        CLogger.LOG_ERR(ModuleName, $"[{_sessionID}] Send request failed. rc({ret})");
                        if (_sessionDataListener != null)
                            _sessionDataListener.OnFTCDataSentFailed(_requestInfo.ActualJsonLen, _requestInfo.JsonBuffer, _requestInfo.ActualDataLen, _requestInfo.DataBuffer);

                        _requestLock.WaitOne();
                        _requestInfo.Reset();                        
                        _requestLock.ReleaseMutex();
                        return ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT;
                    }

                    // A request still SENDING becomes SENDED and waits for the response. Any other
                    // state means a cancel or a reply happened during the send, so the slot is
                    // cleared.
                    _requestLock.WaitOne();
                    if (_requestInfo.RequestStatus == FTC_REQUEST_TYPE.FTC_REQUEST_SENDING)
                    {
                        _requestInfo.RequestStatus = FTC_REQUEST_TYPE.FTC_REQUEST_SENDED;
                    }
                    else
                    {
                        _requestInfo.Reset();
                    }
                    _requestLock.ReleaseMutex();

                    // Sent requests are counted only while a cap is set, so the counter stays 0
                    // when unlimited.
                    if (_maxSendBlocks != FTC_UNLIMITED_BLOCK_CNT)
                    {
                        _currentSendBlocks++;
                    }
                }
            }

            return ret;
        }


        /// <summary>
        /// Any state other than NONE counts as an unfinished request, including SENDED requests
        /// still waiting for a reply; it is reported through OnFTCDataSentFailed and cleared.
        /// </summary>
        void NotifySendRequestFailed()
        {
            _requestLock.WaitOne();
            try
            {
                if (_requestInfo.RequestStatus != FTC_REQUEST_TYPE.FTC_REQUEST_NONE)
                {
                    // The listener runs while _requestLock is held. A Mutex lets its owning thread
                    // enter again, but a request queued from inside this callback is removed by
                    // the Reset that follows.
                    if (_sessionDataListener != null)
                        _sessionDataListener.OnFTCDataSentFailed(_requestInfo.ActualJsonLen, _requestInfo.JsonBuffer, _requestInfo.ActualDataLen, _requestInfo.DataBuffer);

                    _requestInfo.Reset();                
                }
            }
            finally
            {
                _requestLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// Call before InitAndStart: CreateSocketMgr reads these values at handshake time when it
        /// builds the socket managers.
        /// </summary>
        public void SetServerInfo(string uuid, string name)
        {
            _serverUUID = uuid;
            _serverName = name;
        }

        #endregion ~ Private methods
    }
}
