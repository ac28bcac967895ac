/*
 * Runs one socket connection that carries TLV-framed streams: it connects over TCP or UDP,
 * registers the supported TLV types, starts one background receive thread per type, and decodes
 * each stream's wire layout before passing the results to an ISocketManagerListener. Packets on
 * the DATA_S2C stream go through a DataChannel and are routed by packet format and by the file
 * type embedded in their payload. Outgoing data goes either through that DataChannel or straight
 * out as TLVs, and FILE-stream sends are serialized by a mutex. The shared _stop flag is passed by
 * reference into every blocking call and checked between reads, so StopReceiving,
 * OnSocketDisconnected and Dispose end the loops. Callers connect first, then call IntiFeature,
 * then InitSupportedTlvs, then StartReceiving; StartReceiving refuses to run while the supported
 * list is empty or the socket is not marked connected.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.SrDataCh;

namespace solmetix.JalbeLio
{
    /// <summary>
    /// Builds on JalbeLioConn, which supplies the raw TcpConnect, UdpConnectServer, SendTlv,
    /// RecvTlv, Peek, AddTlv and StartTlvReceiver calls. This class adds connection state, per-type
    /// receive loops and routing to the listener.
    /// </summary>
    public class JalbeLioMgr : JalbeLioConn, IDisposable, ILogSource
    {
        private const uint FF_INPUT_CG_BUFFER_PADDING_SIZE = 8;
        #region properites
        /// <summary>
        /// Used as the log tag in every CLogger call of this class. Because it is virtual, a
        /// subclass that overrides it changes the tag of all these messages at once.
        /// </summary>
        public virtual string ModuleName { get { return "SocketMgr"; } }
        private string _uniqID = string.Empty;
        private string _targetName = string.Empty;
        private bool _connected;
        /// <summary>
        /// Gates IntiFeature, StartReceiving, SendHandshakeMessage and DispatchData. TcpConnect
        /// sets it only when the base connect returns RESULT.OK. OnSocketDisconnected and Dispose
        /// clear it.
        /// </summary>
        public bool Connected { set { _connected = value; } get { return _connected; } }

        /// <summary>
        /// Filled once by InitSupportedTlvs. A non-empty list is what marks the TLV setup as done,
        /// so a second InitSupportedTlvs call is rejected and StartReceiving is allowed to run.
        /// </summary>
        private List<TLV_TYPE> _supportedTlvs = new List<TLV_TYPE>();
        /// <summary>
        /// Holds the threads started by AddReceiver. StopReceiving joins every thread in it and
        /// then empties it.
        /// </summary>
        private List<Thread> _receivers = new List<Thread>();
        /// <summary>
        /// Stop flag shared by all loops: 0 means keep running and 1 means stop. It is passed by
        /// ref into every RecvTlv, SendTlv and Peek call, so those calls read the field itself
        /// rather than a copy taken at call time.
        /// </summary>
        private uint _stop;
        /// <summary>
        /// Set from Environment.TickCount in the constructor and printed only in the "++" and "--"
        /// debug lines, so a construction log line can be matched with its disposal line.
        /// </summary>
        private int _currentID;
        private ISocketManagerListener _listener;
        private bool _sessionReady;
        /// <summary>
        /// Write-only from outside. DispatchData reads it to hold back DATA_S2C packets until the
        /// session is marked ready.
        /// </summary>
        public bool SessionReady { set { _sessionReady = value; } }

        /// <summary>
        /// All three flags default to false. StartReceiving replaces this object when it is given a
        /// non-null setting, and the video and audio receive threads read it to decide which
        /// optional 4-byte fields each frame carries.
        /// </summary>
        private MediaAVSetting _mediaAVSetting = new MediaAVSetting();
        /// <summary>
        /// By default only enableFTC is true. IntiFeature replaces this object, and StartReceiving
        /// reads it to decide whether the FILE and CLIPBOARD2 receivers start.
        /// </summary>
        private SocketFeature _socketFeature = new SocketFeature();

        /// <summary>
        /// Created by IntiFeature only when enableDataCH is set. While it is null, every
        /// data-channel entry point returns early with an error code.
        /// </summary>
        private DataChannel _dataCH;
        #endregion

        #region properites of class
        /// <summary>
        /// Prefix added to every log line of this class. For a target name "Host" and id "42" it
        /// reads "[Host(42)]".
        /// </summary>
        public string LogPrefix { get { return $"[{_targetName}({ _uniqID })]"; } }
        // for FTC CH
        private Mutex _ftcchLock = new Mutex();

        /// <summary>
        /// Linear search of the list filled by InitSupportedTlvs. It returns false for every type
        /// until that method has run.
        /// </summary>
        public bool IsSupportTlv(TLV_TYPE type)
        {
            return _supportedTlvs.Contains(type);
        }

        /// <summary>
        /// Passes the base class a logging callback that adds the target name and id to its
        /// messages, stores the listener, then hands the FIPS, TLS 1.3 and IPv6 switches to the
        /// base Init through an EnvParam.
        /// </summary>
        public JalbeLioMgr(string name, string uniqID, string srsName, ISocketManagerListener listener, Action<JalbeLioConn, CONN_TYPE> cbConnected, Action<JalbeLioConn, REASON, int> cbDisconnected, bool enableFIPS, bool enableTls13, bool enableIPV6)
            : base(name, (obj, level, message) => {
                // Built from the constructor arguments, so base INFO and ERROR messages carry the
                // same "[srsName(uniqID)]" prefix that LogPrefix produces for this class's own
                // messages.
                string lmessage = $"[{srsName}({uniqID})]{message}";
                switch (level)
                {
                    case LOG_LEVEL.INFO:
                        CLogger.LOG_INFO("Socket", lmessage);
                        break;
                    case LOG_LEVEL.ERROR:
                        CLogger.LOG_ERR("Socket", lmessage);
                        break;
                    case LOG_LEVEL.DEBUG:
                        // DEBUG messages are tagged with the connection object's Name instead of
                        // the srsName/uniqID prefix, and are sent to DEBUG_KBD rather than
                        // LOG_DEBUG.
                        CLogger.DEBUG_KBD("Socket", $"[{obj.Name}]{message}");
                        break;
                    // Any level other than INFO, ERROR or DEBUG coming from the base class is
                    // dropped without being logged.
                    default:
                        break;
                }
            }, cbConnected, cbDisconnected)
        {
            _uniqID = uniqID; _targetName = srsName;

            _listener = listener;
            _currentID = Environment.TickCount;
            CLogger.LOG_DEBUG(ModuleName, "{0} JalbeLioMgr ({1}) ++ ", LogPrefix, _currentID);

            EnvParam envParam = new EnvParam();
            envParam.EnableFIPS = enableFIPS;
            envParam.EnableTls13 = enableTls13;
            envParam.EnableIPv6 = enableIPV6;
            // Init is called last, after the listener and identifiers are stored, so base log
            // callbacks fired during Init already have a prefix to print.
            Init(envParam);
        }
        #endregion

        #region functions
        /// <summary>
        /// Receive threads are joined first, then the flags are cleared and the DataChannel is
        /// disposed, so none of the threads started by AddReceiver is still running when the
        /// channel goes away.
        /// </summary>
        public override void Dispose()
        {
            StopReceiving();
            _connected = false;
            _sessionReady = false;

            if (_dataCH != null)
            {
                _dataCH.Dispose();
                _dataCH = null;
            }
            // Puts the stop flag back to 0 only after StopReceiving has joined every receive
            // thread, so no loop started by AddReceiver can see this value.
            _stop = 0;
            // The base teardown runs on a thread-pool task, so Dispose returns before base.Dispose
            // has finished. The "--" debug line is written only after the base teardown completes.
            Task.Run(() =>
            {
                base.Dispose();
                CLogger.LOG_DEBUG(ModuleName, "{0} JalbeLioMgr ({1}) -- ", LogPrefix, _currentID);
            });
        }

        #region Connection.
        /// <summary>
        /// Both flags are cleared before the attempt, so a failed connect leaves the object
        /// disconnected and not session-ready. The caller's stop variable is passed by ref to the
        /// base call, which lets the caller affect the attempt while it is in progress.
        /// </summary>
        public RESULT TcpConnect(TcpConnParam param, ref uint stop)
        {
            _connected = false;
            _sessionReady = false;
            CLogger.LOG_INFO(ModuleName, "{0} -- Try to connect to {1} --", LogPrefix, param.AddrInfo.Host);
            RESULT ret = base.TcpConnect(param, ref stop);
            if (ret == RESULT.OK)
                _connected = true;
            else
                CLogger.LOG_ERR(ModuleName, "{0} Failed to connect, internal err: {1}", LogPrefix, ret);
            return ret;
        }
        /// <summary>
        /// Clears both flags like TcpConnect does, but leaves _connected false even when the base
        /// call succeeds. After a UDP connect, IntiFeature, StartReceiving and SendHandshakeMessage
        /// only proceed once Connected has been set from outside.
        /// </summary>
        public RESULT UdpConnectServer(UdpConnServerParam param)
        {
            _connected = false;
            _sessionReady = false;
            CLogger.LOG_INFO(ModuleName, "{0} -- Try to connect to {1} --", LogPrefix, param.AddrInfo.Host);
            RESULT ret = base.UdpConnectServer(param);
            if (ret != RESULT.OK)
                CLogger.LOG_ERR(ModuleName, "{0} Failed to connect, internal err: {1}", LogPrefix, ret);
            return ret;
        }
        #endregion
        #region Communication.
        /// <summary>
        /// Only stops the receive threads, by setting the flag and joining them, and always reports
        /// success. It does not touch the connection flags or the DataChannel.
        /// </summary>
        public Common.ERROR_RESULT Stop()
        {
            StopReceiving();
            return Common.ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Requires a connected socket. When the new feature set enables the data channel, any
        /// existing DataChannel is disposed and replaced. When it does not, the current _dataCH, if
        /// any, is kept as it is.
        /// </summary>
        public RESULT IntiFeature(SocketFeature feature)
        {
            if(!_connected)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Socket does not connect.", LogPrefix);
                return RESULT.ERROR_CONNECT;
            }
            _socketFeature = feature;

            if (_socketFeature.enableDataCH)
            {
                if (_dataCH != null)
                    _dataCH.Dispose();
                // The DataChannel's outgoing packets pass through OnSendDataPacket and from there
                // go out as TLVs through SendData. Its log messages appear under this class's
                // prefix with a "dataCH -" marker.
                _dataCH = new DataChannel((type, pkt, len) => OnSendDataPacket(type, pkt, len), (message) =>
                  {
                      CLogger.LOG_INFO(ModuleName, "{0} dataCH - {1}", LogPrefix, message);
                  });
            }
            return RESULT.OK;
        }

        public RESULT StartReceiving(MediaAVSetting setting)
        {
            // An empty list means InitSupportedTlvs has not succeeded in adding any type. No
            // threads are started in that case.
            if (_supportedTlvs.Count <= 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid supported tlv list for init supported tlvs.", LogPrefix);
                return RESULT.ERROR_INIT;
            }

            if (_connected == false)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Socket does not connect.", LogPrefix);
                return RESULT.ERROR_CONNECT;
            }

            // A null setting keeps whatever MediaAVSetting was stored before, which is the
            // all-false default if none was ever given.
            if (setting != null)
                _mediaAVSetting = setting;
            // add receiver with the supported tlvs.
            foreach (TLV_TYPE type in _supportedTlvs)
            {
                // Server-to-client and media types always get a receiver. FILE and CLIPBOARD2 get
                // one only when the matching feature flag is on. VIDEO2, the client-to-server
                // types, VOICE and unlisted types get none. AddReceiver's boolean result is
                // ignored, so this method still returns OK when no thread was started.
                switch (type)
                {
                    case TLV_TYPE.VIDEO1:
                    case TLV_TYPE.AUDIO:
                    case TLV_TYPE.CMD_S2C:
                    case TLV_TYPE.DATA_S2C:
                    case TLV_TYPE.MIC:
                    case TLV_TYPE.AUDIO2:
                        AddReceiver(type);
                        break;

                    case TLV_TYPE.FILE:
                        if (_socketFeature.enableFTC == true)
                            AddReceiver(type);
                        break;
                    case TLV_TYPE.CLIPBOARD2:
                        if (_socketFeature.enableCB2 == true)
                            AddReceiver(type);
                        break;
                    case TLV_TYPE.VIDEO2:
                        break;
                    case TLV_TYPE.CMD_C2S:
                        break;
                    case TLV_TYPE.DATA_C2S:
                        break;
                    case TLV_TYPE.VOICE:
                        break;
                    default:
                        break;
                }
            }
            return RESULT.OK;
        }

        /// <summary>
        /// DefaultBufferSize selects the receive mode in RecvThread: -1 means a type-specific
        /// structured reader, a positive value means fixed-size records of that many bytes, and 0
        /// or any other negative value is rejected.
        /// </summary>
        internal class ReceiveSetting
        {
            public TLV_TYPE Type;
            public int DefaultBufferSize = 1024;
            public bool KeepTlvHeader;
        }
        /// <summary>
        /// Starts a receive thread only for a type found in TlvSocketInfoTable whose
        /// CallbackReceiver flag is false. A missing type or a callback-driven type is logged and
        /// returns false. Nothing checks _receivers for the type first, so calling StartReceiving
        /// again without StopReceiving adds a second thread for the same type.
        /// </summary>
        private bool AddReceiver(TLV_TYPE type)
        {
            bool ret = false;

            var tlvs = TlvSocketInfoTable.Table.Find(x => x.Type == type);
            if (tlvs != null)
            {
                if (tlvs.CallbackReceiver == false)
                {
                    var receiveSetting = new ReceiveSetting
                    {
                        Type = type,
                        DefaultBufferSize = tlvs.DefaultReceiveDataSize,
                        KeepTlvHeader = tlvs.KeepHeader,
                    };
                    // The ReceiveSetting is captured by the lambda, so each thread owns its own
                    // settings object.
                    Thread recvThread = new Thread(() => RecvThread(receiveSetting));
                    // Background threads do not keep the process alive if StopReceiving is never
                    // called.
                    recvThread.IsBackground = true;
                    _receivers.Add(recvThread);
                    recvThread.Start();
                    ret = true;
                }
            }
            if (!ret)
                CLogger.LOG_ERR(ModuleName, "{0} failed to add receiver: {1}, {2}", LogPrefix, type, tlvs);
            return ret;
        }

        public void StopReceiving()
        {
            // Setting the flag before joining lets each loop see it at its next check or inside
            // the RecvTlv call that receives it by ref. Join then blocks until every thread has
            // returned. The flag stays 1 afterwards.
            _stop = 1;
            foreach (Thread recvThread in _receivers)
            {
                recvThread.Join();
            }
            // Once cleared, a later StartReceiving begins with an empty thread list.
            _receivers.Clear();
        }
        #endregion
        /// <summary>
        /// Marks the connection down and raises the stop flag, but does not join the receive
        /// threads. The listener hears about the disconnect only when notify is true, and gets the
        /// reason as an int.
        /// </summary>
        public void OnSocketDisconnected(REASON reason, bool notify)
        {
            _connected = false;
            _sessionReady = false;
            _stop = 1;

            if (notify)
                _listener?.OnDisconnected((int)reason);
        }

        /// <summary>
        /// Bridges DataChannel output to the TLV socket. The whole packet is serialized and then
        /// cut to len bytes. On success it returns len; otherwise it returns the failing RESULT
        /// cast to int.
        /// </summary>
        private int OnSendDataPacket(TLV_TYPE type, DataPacketOtm data, int len)
        {
            byte[] sendPkt = DataPacketOtm.ToByteArray(data);
            // Take(len) keeps at most len bytes. If len is larger than the serialized packet, the
            // whole array is sent.
            var Result = SendData(type, sendPkt.Take(len).ToArray()).Item1;
            if (Result != RESULT.OK)
            {
                return (int)Result;
            }
            return len;
        }
        /*
         * The supported TLV Types should be initialized once to stop when it changes.
         */
        public bool InitSupportedTlvs(List<TLV_TYPE> list)
        {
            // Only the first successful call to this method takes effect; any later call is
            // refused while the list is non-empty.
            if (_supportedTlvs.Count > 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} tlv inited", LogPrefix);
                return false;
            }

            if (list == null || list.Count <= 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid supported tlv list for init supported tlvs.", LogPrefix);
                return false;
            }

            // The list is stored before any AddTlv runs and is kept even if a later AddTlv fails.
            // A failed call therefore returns false, yet still blocks any retry through this
            // method.
            _supportedTlvs.AddRange(list);
            // ret starts as ERROR, so if none of the listed types is found in TlvSocketInfoTable,
            // no AddTlv runs, ret stays ERROR, the base receiver is not started and the method
            // returns false.
            RESULT ret = RESULT.ERROR;
            for (var i = 0; i < _supportedTlvs.Count(); i++)
            {
                // A type missing from the table is skipped without a log and does not change ret.
                TlvSocketInfo tlv = TlvSocketInfoTable.Table.Find(x => x.Type == _supportedTlvs[i]);
                if(tlv != null)
                {
                    CLogger.LOG_INFO(ModuleName, $"{LogPrefix}[{Name}] Add tlv type, " +
                        $"type:{tlv.Type} buf:{tlv.SocketBufferSize} cbRecv:{tlv.CallbackReceiver}");
                    ret = AddTlv(tlv.Type, tlv.SocketBufferSize, tlv.KeepHeader, tlv.CallbackReceiver);
                    if(ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, $"{LogPrefix}[{Name}] Add tlv type failed, " +
                            $"type:{tlv.Type} internal error{ret}");
                        // The first AddTlv failure ends the loop. Types after it are not added and
                        // StartTlvReceiver is skipped.
                        break;
                    }
                }
            }

            if (ret == RESULT.OK)
            {
                // Registers DispatchData as the base class's callback, the same handler that the
                // DATA_S2C receive loop and the fixed-size loop call directly.
                ret = StartTlvReceiver(DispatchData);
            }
            return ret == RESULT.OK;
        }
        /// <summary>
        /// Packets of every TLV type go to the listener, except DATA_S2C packets, which are decoded
        /// through the DataChannel. DATA_S2C packets may first wait for SessionReady, and any
        /// packet arriving while disconnected is dropped.
        /// </summary>
        private void DispatchData(JalbeLioConn obj, TlvHeader tlvHeader, byte[] payload)
        {
            // The limit comes from the base class's TIMEOUT_WAIT_MUTEX and is polled in 500 ms
            // steps. With a limit of 3000 ms, the seventh sleep brings the total to 3500, which
            // exceeds the limit, so the wait ends after about 3.5 seconds.
            int waitMaxMutexMS = TIMEOUT_WAIT_MUTEX;
            int totalMutexMS = 0;
            int unitMutexMS = 500;
            // Only DATA_S2C packets wait; other types fall straight through. When the wait times
            // out, the packet is still handled below as long as the socket is connected.
            while (_sessionReady == false && tlvHeader.Type == TLV_TYPE.DATA_S2C)
            {
                Thread.Sleep(unitMutexMS);
                totalMutexMS += unitMutexMS;
                if (totalMutexMS > waitMaxMutexMS)
                    break;

                CLogger.LOG_DEBUG(ModuleName, $"{LogPrefix} Waiting for session ready to handle data..");
            }

            // Checked after the wait, so a disconnect that happens during the wait drops the
            // packet rather than handing it to a torn-down DataChannel or listener.
            if(_connected == false)
            {
                CLogger.LOG_DEBUG(ModuleName, $"{LogPrefix} Skip to handle data due to disconnected...");
                return;
            }
            if (tlvHeader.Type == TLV_TYPE.DATA_S2C)
            {
                // The header's Len, not the payload array's length, is the byte count that
                // HandleDataChData parses.
                HandleDataChData(payload, tlvHeader.Len);
            }
            else
            {
                _listener?.OnDispatchData(obj, tlvHeader.Type, payload);
            }
        }
        /// <summary>
        /// Body of every thread started by AddReceiver. It picks a reader from the buffer size and
        /// type, and returns when that reader returns.
        /// </summary>
        private void RecvThread(ReceiveSetting recvSetting)
        {
            // Guards against a null setting and a zero size. In both cases the thread logs and
            // ends at once, without the closing "End receiving" line.
            if (recvSetting == null || recvSetting.DefaultBufferSize == 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0}[{1}]Invalid parameter for receiving data thread.", LogPrefix, recvSetting?.Type);
                return;
            }
            CLogger.LOG_DEBUG(ModuleName, "{0}[{1}] Start receiving data ++...", LogPrefix, recvSetting?.Type);

            // -1 marks types with their own framing. Each case below calls a reader that knows
            // that stream's layout.
            if (recvSetting.DefaultBufferSize == -1)
            {
                switch (recvSetting.Type)
                {
                    // These types get no reader here, so a thread started for them would end
                    // immediately.
                    case TLV_TYPE.VIDEO2:
                    case TLV_TYPE.CMD_C2S:
                    case TLV_TYPE.DATA_C2S:
                    case TLV_TYPE.VOICE:
                        break;
                    case TLV_TYPE.VIDEO1:
                        ReceiveVideoData(recvSetting, _mediaAVSetting);
                        break;
                    case TLV_TYPE.AUDIO:
                        // The AUDIO stream first delivers one 8-byte sample-format record.
                        // ReceiveAudioData starts even if that read failed, and its loop runs only
                        // while the stop flag is still 0.
                        ReceiveAudioSample();
                        ReceiveAudioData(recvSetting, _mediaAVSetting);
                        break;
                    case TLV_TYPE.AUDIO2:
                        // AUDIO2 reads on the AUDIO2_HEADER TLV rather than the thread's own type,
                        // through a header-plus-command protocol.
                        ReceiveAudioAudioQualityHdr();
                        break;
                    case TLV_TYPE.MIC:
                        // Reads a single remote-mic format record, after which the thread ends.
                        ReceiveRemoteMicSample();
                        break;
                    case TLV_TYPE.FILE:
                        ReceiveFTCData();
                        break;
                    case TLV_TYPE.CLIPBOARD2:
                        ReceiveCB2Data();
                        break;
                    case TLV_TYPE.CMD_S2C:
                        ReceiveCmdS2C();
                        break;
                    case TLV_TYPE.DATA_S2C:
                        ReceiveDataS2C();
                        break;
                    default:
                        break;
                }
            }
            else
            {
                // Positive sizes use the fixed-record reader. Negative sizes other than -1 are
                // logged as invalid.
                if (recvSetting.DefaultBufferSize > 0)
                    ReceiveFixedSizeData(recvSetting);
                else
                    CLogger.LOG_ERR(ModuleName, "{0} Invalid parameter for receiving data thread.", LogPrefix);
            }
            CLogger.LOG_INFO(ModuleName, "{0}[{1}] End recieving data --...", LogPrefix, recvSetting?.Type);
        }

        /// <summary>
        /// Reads records of exactly DefaultBufferSize bytes into one buffer and dispatches each of
        /// them. The loop ends at the first failed read or once the stop flag is set.
        /// </summary>
        private void ReceiveFixedSizeData(ReceiveSetting recvSetting)
        {
            RESULT ret = RESULT.OK;
            TlvHeader tlvHeader = new TlvHeader();
            // The same array is passed to DispatchData on every iteration. A listener that keeps
            // the reference past the callback will see it overwritten by the next record.
            var rcvBuf = new byte[recvSetting.DefaultBufferSize];
            while (_stop == 0 && ret == RESULT.OK)
            {
                tlvHeader.Type = recvSetting.Type;
                tlvHeader.Len = 0;
                ret = RecvTlv(recvSetting.Type, rcvBuf, ref _stop);
                if (ret == RESULT.OK)
                {
                    // Len is always the full buffer length, cast to ushort. A size above 65535
                    // wraps around, for example 70000 becomes 4464.
                    tlvHeader.Len = (ushort)rcvBuf.Length;
                    DispatchData(this, tlvHeader, rcvBuf);
                }
            }
        }

        /// <summary>
        /// Each video frame on the wire is a 4-byte length, then optional 4-byte timestamp, display
        /// id and package index fields in that fixed order, each present only when its
        /// MediaAVSetting flag is on, then length bytes of payload. With all three flags on, the
        /// header is 16 bytes.
        /// </summary>
        private void ReceiveVideoData(ReceiveSetting recvSetting, MediaAVSetting mediaAVSetting)
        {
            RESULT ret = RESULT.OK;

            //gets length from packet.
            uint length = 0;
            uint timestamp = 0;
            uint pkgIndex = 0;
            // timestamp, pkgIndex and displayId start at 0 and are never reset. A field whose flag
            // is off is therefore reported as 0 for every frame.
            uint displayId = 0;

            byte[] ReceiveBuffer = new byte[4];
            byte[] capacityBuffer = null;
            uint capacityBufferSize = 0;
            while (_stop == 0 && ret == RESULT.OK)
            {
                Array.Clear(ReceiveBuffer, 0, 4);
                ret = RecvTlv(recvSetting.Type, ReceiveBuffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv video header, internal error:{1}", LogPrefix, ret);
                    return;
                }
                // BitConverter reads the four bytes in the host's byte order, so the sender must
                // use the same order. On a little-endian host, bytes 00 10 00 00 give 4096.
                length = BitConverter.ToUInt32(ReceiveBuffer, 0);
                // The stop flag is rechecked after every field read, so a stop that arrives
                // mid-header ends the thread before the next read.
                if (_stop == 1)
                {
                    CLogger.LOG_INFO(ModuleName, "{0} Receiving video thread stopped.", LogPrefix);
                    return;
                }

                if (mediaAVSetting.enableAVSync == true)
                {
                    Array.Clear(ReceiveBuffer, 0, 4);
                    ret = RecvTlv(recvSetting.Type, ReceiveBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv video timestamp, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    timestamp = BitConverter.ToUInt32(ReceiveBuffer, 0);
                }
                if (_stop == 1)
                {
                    CLogger.LOG_INFO(ModuleName, "{0} Receiving video thread stopped.", LogPrefix);
                    return;
                }
                if (mediaAVSetting.multiVideoStream == true)
                {
                    Array.Clear(ReceiveBuffer, 0, 4);
                    ret = RecvTlv(recvSetting.Type, ReceiveBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv video display id, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    displayId = BitConverter.ToUInt32(ReceiveBuffer, 0);
                }

                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving video thread stopped.", LogPrefix);
                    return;
                }
                if (mediaAVSetting.multiVideoType == true)
                {
                    Array.Clear(ReceiveBuffer, 0, 4);
                    ret = RecvTlv(recvSetting.Type, ReceiveBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv multi video type, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    pkgIndex = BitConverter.ToUInt32(ReceiveBuffer, 0);
                }

                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving video thread stopped.", LogPrefix);
                    return;
                }

                // The payload buffer only grows. A 3000-byte frame after a 5000-byte one reuses
                // the 5000-byte array. The null check covers the first frame, including one of
                // length 0.
                if (length > capacityBufferSize || capacityBuffer == null)
                {
                    capacityBufferSize = length;
                    capacityBuffer = new byte[capacityBufferSize];
                }
                // The whole array is cleared, not just the first length bytes, so stale bytes from
                // a larger earlier frame are not left behind after the payload.
                Array.Clear(capacityBuffer, 0, (int)capacityBufferSize);
                ret = RecvTlv(recvSetting.Type, capacityBuffer, 0, length, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv multi video type, internal error:{1}", LogPrefix, ret);
                    return;
                }

                if (ret == RESULT.OK && _listener != null)
                {
                    // The listener gets the reusable buffer, which may be longer than the frame.
                    // Only the first length bytes belong to this frame, and the array is
                    // overwritten by the next one.
                    _listener.OnReceiveVideo(capacityBuffer, (int)length, timestamp, displayId, (int)pkgIndex);
                }

            }
        }

        /// <summary>
        /// Each audio packet is a 4-byte signed length, then a 4-byte timestamp that is always
        /// present whatever the AV settings say, then length bytes of audio. The buffer starts at
        /// 2048 bytes and grows when a larger packet arrives.
        /// </summary>
        private void ReceiveAudioData(ReceiveSetting recvSetting, MediaAVSetting mediaAVSetting)
        {
            RESULT ret = RESULT.OK;

            //gets length from packet.
            int length = 0;
            uint timestamp = 0;

            byte[] ReceiveBuffer = new byte[4];
            byte[] capacityBuffer = new byte[2048];
            while (_stop == 0 && ret == RESULT.OK)
            {
                Array.Clear(ReceiveBuffer, 0, 4);
                ret = RecvTlv(recvSetting.Type, ReceiveBuffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio header, internal error:{1}", LogPrefix, ret);
                    return;
                }
                length = BitConverter.ToInt32(ReceiveBuffer, 0);
                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving audio thread stopped.", LogPrefix);
                    return;
                }

                Array.Clear(ReceiveBuffer, 0, 4);
                ret = RecvTlv(recvSetting.Type, ReceiveBuffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio timestamp, internal error:{1}", LogPrefix, ret);
                    return;
                }
                timestamp = BitConverter.ToUInt32(ReceiveBuffer, 0);
                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving audio thread stopped.", LogPrefix);
                    return;
                }

                // Grows only when needed. A 4000-byte packet replaces the 2048-byte buffer, and
                // later smaller packets keep using the 4000-byte array.
                if (length > capacityBuffer.Length)
                {
                    capacityBuffer = new byte[length];
                }
                Array.Clear(capacityBuffer, 0, capacityBuffer.Length);
                ret = RecvTlv(recvSetting.Type, capacityBuffer, 0, (uint)length, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio data, internal error:{1}", LogPrefix, ret);
                    return;
                }
                if (_listener != null)
                {
                    // The unsigned timestamp is cast to int for the listener, so values above
                    // int.MaxValue arrive as negative numbers.
                    _listener.OnReceiveAudio(capacityBuffer, length, (int)timestamp);
                }

            }
        }

        /// <summary>
        /// Reads one 8-byte AUDIO_SAMPLE record, decodes it into an AudioFormat and reports it
        /// once. A failed read returns ERROR_RECV, and a stop request returns ERROR without
        /// notifying the listener.
        /// </summary>
        private RESULT ReceiveAudioSample()
        {
            byte[] buf = new byte[8];
            Array.Clear(buf, 0, buf.Length);
            RESULT ret = RecvTlv(TLV_TYPE.AUDIO_SAMPLE, buf, ref _stop);
            if (ret != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio sample, internal error:{1}", LogPrefix, ret);
                return RESULT.ERROR_RECV;
            }
            if (_stop == 1)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Receiving audio thread stopped.", LogPrefix);
                return RESULT.ERROR;
            }

            var fmt = new AudioFormat();
            fmt.Write(buf, 0, buf.Length);
            if (_listener != null)
            {
                _listener.OnReceiveAudioSample(fmt);
            }
            return RESULT.OK;
        }
        /// <summary>
        /// Each AUDIO2 message is a 16-byte header whose command field decides what follows.
        /// CAPABILITY, INIT and PACKET are followed by a payloadSize-byte body. The two MENU
        /// commands carry no body.
        /// </summary>
        private void ReceiveAudioAudioQualityHdr()
        {
            RESULT ret = RESULT.OK;

            byte[] hdrBuffer = new byte[16];
            byte[] bodyBuffer = new byte[2048];
            while (_stop == 0 && ret == RESULT.OK)
            {
                Array.Clear(hdrBuffer, 0, hdrBuffer.Length);
                ret = RecvTlv(TLV_TYPE.AUDIO2_HEADER, hdrBuffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio2 pkg, internal error:{1}", LogPrefix, ret);
                    return;
                }
                AudioQualityHdr hdr = new AudioQualityHdr();
                hdr.Write(hdrBuffer, 0, hdrBuffer.Length);

                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving audio2 thread stopped.", LogPrefix);
                    return;
                }

                // For the commands that have a body, a failed body read is only logged here, but
                // ret stays non-OK, so the while loop ends after this switch.
                switch ((AudioQualityHdr.AudioQualityCmd)hdr.command)
                {
                    case AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_CAPABILITY:
                        {
                            // The body buffer starts at 2048 bytes and only grows. A larger
                            // payloadSize allocates an exact-size array that is reused by later
                            // messages.
                            if (bodyBuffer.Length < hdr.payloadSize)
                            {
                                bodyBuffer = new byte[hdr.payloadSize];
                            }
                            Array.Clear(bodyBuffer, 0, bodyBuffer.Length);
                            ret = RecvTlv(TLV_TYPE.AUDIO2_HEADER, bodyBuffer, 0, hdr.payloadSize, ref _stop);
                            if (ret != RESULT.OK)
                            {
                                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio CAPABILITY, internal error:{1}", LogPrefix, ret);
                            }
                            else
                            {
                                AudioQualityFmt capacity = new AudioQualityFmt(48000, 32, 2, 960, 2, 64000); ;
                                capacity.Write(bodyBuffer, 0, bodyBuffer.Length);
                            }
                        }
                        break;
                    case AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_INIT:
                        {
                            if (bodyBuffer.Length < hdr.payloadSize)
                            {
                                bodyBuffer = new byte[hdr.payloadSize];
                            }
                            Array.Clear(bodyBuffer, 0, bodyBuffer.Length);
                            ret = RecvTlv(TLV_TYPE.AUDIO2_HEADER, bodyBuffer, 0, hdr.payloadSize, ref _stop);
                            if (ret != RESULT.OK)
                            {
                                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio INIT, internal error:{1}", LogPrefix, ret);
                            }
                            else
                            {
                                // The INIT body is decoded into an AudioQualityFmt that starts
                                // from the listed constructor values. It is then reported to the
                                // listener and written to the log field by field.
                                AudioQualityFmt format = new AudioQualityFmt(48000, 32, 2, 960, 2, 64000); ;
                                format.Write(bodyBuffer, 0, bodyBuffer.Length);
                                if (_listener != null) { _listener.OnReceiveAudioQualityFmt(format); }
                                CLogger.LOG_INFO(ModuleName, LogPrefix + " recv AudioQuality init: " + string.Format("sample:{0},", format.sampleRate)
                                    + string.Format("bitsPerChannel:{0},", format.bitsPerChannel)
                                    + string.Format("channels:{0},", format.channels)
                                    + string.Format("frames:{0},", format.frames)
                                    + string.Format("codec:{0},", format.codec)
                                    + string.Format("bitrate:{0}", format.bitrate)
                                );
                            }
                        }
                        break;
                    case AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_PACKET:
                        {
                            if (bodyBuffer.Length < hdr.payloadSize)
                            {
                                bodyBuffer = new byte[hdr.payloadSize];
                            }
                            Array.Clear(bodyBuffer, 0, bodyBuffer.Length);
                            ret = RecvTlv(TLV_TYPE.AUDIO2_HEADER, bodyBuffer, 0, hdr.payloadSize, ref _stop);
                            if (ret != RESULT.OK)
                            {
                                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv audio PACKET, internal error:{1}", LogPrefix, ret);
                            }
                            else
                            {
                                // Audio payloads from AUDIO2 reach the listener through the same
                                // OnReceiveAudio callback as the AUDIO stream, with payloadSize as
                                // the length and the header's timestamp cast to int.
                                if (_listener != null) { _listener.OnReceiveAudio(bodyBuffer, (int)hdr.payloadSize, (int)hdr.timestamp); }
                            }
                        }
                        break;
                    case AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_MENU_DISABLE:
                    case AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_MENU_ENABLE:
                        {
                            // Both menu commands share one branch. The listener is told true for
                            // ENABLE and false for DISABLE.
                            if (_listener != null) { _listener.OnReceiveAudioQualityMenuChange(hdr.command == (uint)AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_MENU_ENABLE); }
                        }
                        break;
                    default:
                        {
                            // An unknown command is logged and the loop goes on to read the next
                            // header.
                            CLogger.LOG_ERR(ModuleName, "{0} Failed to handle audio2 header - command:{1}", LogPrefix, hdr.command);
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// A one-shot read of an 8-byte AUDIO_SAMPLE_REV record. The format is reported only if the
        /// read succeeded and no stop was requested; either way, the closing log line is written
        /// and the thread ends.
        /// </summary>
        private void ReceiveRemoteMicSample()
        {
            CLogger.LOG_INFO(ModuleName, "{0} Start to receiving remote mic format.", LogPrefix);

            byte[] buf = new byte[8];
            Array.Clear(buf, 0, buf.Length);
            RESULT result = RecvTlv(TLV_TYPE.AUDIO_SAMPLE_REV, buf, ref _stop);
            if (result != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv remote mic format, internal error:{1}", LogPrefix, result);
            }
            else
            {
                if (_stop != 1)
                {
                    AudioFormat remoteSample = new AudioFormat();
                    remoteSample.Write(buf, 0, buf.Length);
                    if (_listener != null)
                    {
                        _listener.OnReceiveRemoteMicFormat(remoteSample);
                    }
                }
            }
            CLogger.LOG_INFO(ModuleName, "{0} Receiving remote mic format thread stopped.", LogPrefix);
        }

        /// <summary>
        /// Each FTC message is an 8-byte FTCHeader, then JsonLength bytes of JSON, then DataLength
        /// bytes of data. All three parts are read on the FILE_HEADER TLV, and a zero length skips
        /// its part.
        /// </summary>
        private void ReceiveFTCData()
        {
            RESULT ret = RESULT.OK;
            // One FTCInfo instance is created before the loop, and the listener receives that same
            // object for every message.
            FTCInfo item = new FTCInfo();

            byte[] ReceiveBuffer = new byte[8];
            while (_stop == 0 && ret == RESULT.OK)
            {
                ret = RecvTlv(TLV_TYPE.FILE_HEADER, ReceiveBuffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv ftc header, internal error:{1}", LogPrefix, ret);
                    return;
                }
                FTCHeader header = new FTCHeader();
                header.Write(ReceiveBuffer, 0, ReceiveBuffer.Length);
                item.Header = header;
                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving ftc thread stopped.", LogPrefix);
                    return;
                }
                if (item.Header.JsonLength > 0)
                {
                    // A new array of exactly JsonLength bytes is allocated for each message, so
                    // the listener may keep the JSON buffer it was given.
                    item.JsonBuffer = new byte[item.Header.JsonLength];
                    item.JsonBufferSize = (int)item.Header.JsonLength;
                    ret = RecvTlv(TLV_TYPE.FILE_HEADER, item.JsonBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv ftc json, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    if (_stop == 1)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Receiving ftc thread stopped.", LogPrefix);
                        return;
                    }
                }
                if (item.Header.DataLength > 0)
                {
                    item.DataBuffer = new byte[item.Header.DataLength];
                    item.DataBufferSize = (int)item.Header.DataLength;
                    ret = RecvTlv(TLV_TYPE.FILE_HEADER, item.DataBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv ftc data, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    if (_stop == 1)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Receiving ftc thread stopped.", LogPrefix);
                        return;
                    }
                }
                // Delivered only after the header and any JSON and data parts have all been read.
                // A failure or stop in any part ends the thread without calling the listener.
                _listener?.OnReceiveFTC(item);
            }
        }

        /// <summary>
        /// Feeds one externally received DataPacket into the DataChannel and maps the receive
        /// result to this class's error codes. Returns 0 for success, ALLCLEAR, IGNORED and unknown
        /// codes. filePath and fileType are updated only for completed or pending file results.
        /// </summary>
        public int HandleDataCHRcv(DataPacket pkt, ref string filePath, ref uint? fileType, byte? extFmt, Action<byte> cbProgress, Action<long> cbTransferredIdx)
        {

            if (_dataCH == null)
                return (int)eErrorCodeForReceive.eERR_INVALID_OBJECT;
            int result = 0;
            string fname = "";
            DataPacketOtm pktOtm = new DataPacketOtm();
            // A fixed 1460-byte copy is made from the DataPacket into the DataPacketOtm, whatever
            // the real packet length is.
            byte[] pktsz = new byte[1460];
            pkt.Read(pktsz, 0, pktsz.Length);
            pktOtm.Pkt.Write(pktsz, 0, pktsz.Length);
            // A caller-supplied extFmt overrides the format byte read from the packet before the
            // DataChannel sees it.
            if (extFmt != null)
            {
                pktOtm.Pkt.Header.FMT = (byte)extFmt.Value;
            }
            result = (int)_dataCH.RecvHandler(pktOtm, ref fname, cbProgress, cbTransferredIdx);
            int retHandle = 0;
            switch (result)
            {
                case (int)eErrorCodeForReceive.eERR_FILE_PATPKT_COMPLETE:
                case (int)eErrorCodeForReceive.eERR_FILE_PATPKT_COMPLETE_MD5ERROR:
                    {
                        // A non-empty incoming filePath means the caller wants the path reported.
                        // With folder "C:\in\" and name "a.bin", filePath becomes "C:\in\a.bin".
                        // fileType is set from that file's header only if the caller passed a
                        // non-null value.
                        if (!string.IsNullOrEmpty(filePath) && fname.Length > 0)
                        {
                            _dataCH.GetFileFolder(0, out string fld);
                            filePath = fld + fname;
                            var ret = ParseFileType(filePath);
                            int ft = ret.Item1;
                            if (fileType != null)
                                fileType = (uint)ft;
                        }
                        // A completed file with a checksum mismatch still gets its path filled in,
                        // but returns the MD5 error code instead of 0.
                        if (result == (int)eErrorCodeForReceive.eERR_FILE_PATPKT_COMPLETE_MD5ERROR)
                        {
                            retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_MD5ERROR;
                        }
                    }
                    break;
                // For a locked file, filePath becomes the bare name from the DataChannel without
                // the folder, and the result tells the caller the copy is still waiting.
                case (int)eErrorCodeForReceive.eERR_LOCKFILE_PATPKT:
                    {
                        if (!string.IsNullOrEmpty(filePath) && fname.Length > 0)
                        {
                            filePath = fname;
                            retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_FILEWAITCOPY;
                        }
                    }
                    break;
                // A finished non-PAT packet also returns the bare name, with a code telling the
                // caller a write is still pending.
                case (int)eErrorCodeForReceive.eERR_FILE_NONPATPKT_COMPLETE:
                    {
                        if (!string.IsNullOrEmpty(filePath) && fname.Length > 0)
                        {
                            filePath = fname;
                            retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_FILEWAITWRITE;
                        }
                    }
                    break;
                case (int)eErrorCodeForReceive.eERR_OUTOFBOUND_INDEX_NUM:
                    {
                        retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_ERR_OUTOFBOUND_INDEX_NUM;
                    }
                    break;
                case (int)eErrorCodeForReceive.eERR_UNEXPECT_EMPTY_DATA:
                    {
                        retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_ERR_UNEXPECT_EMPTY_DATA;
                    }
                    break;
                case (int)eErrorCodeForReceive.eERR_OVERLOAD_FILEBUF:
                    {
                        retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_ERR_OVERLOAD_FILEBUF;
                    }
                    break;
                case (int)eErrorCodeForReceive.eERR_ASSEMBLE_FILEBUF:
                    {
                        retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_ERR_ASSEMBLE_FILEBUF;
                    }
                    break;
                case (int)eErrorCodeForReceive.eERR_ASSEMBLE_FILEBUF_NUM:
                    {
                        retHandle = (int)eErrorCodeForSocketMgr.RESULT_SOCKET_ERR_ASSEMBLE_FILEBUF_NUM;
                    }
                    break;
                // ALLCLEAR and IGNORED need no action and return 0, the same as a plain success.
                case (int)eErrorCodeForReceive.eERR_ALLCLEAR:
                    {

                    }
                    break;
                case (int)eErrorCodeForReceive.eERR_FILE_PATPKT_IGNORED:
                    {

                    }
                    break;
                default:

                    // Unrecognized results are logged with the code first in the message text even
                    // though it is the second format argument. The method still returns 0.
                    CLogger.LOG_ERR(ModuleName, "{1} DataChRcv: unknown {0}", result, LogPrefix);
                    break;
            }
            return retHandle;
        }

        /// <summary>
        /// Decodes one DATA_S2C payload into a DataPacketOtm, runs it through the DataChannel, and
        /// routes what comes out by result code, packet format and embedded file type to the
        /// matching listener callback.
        /// </summary>
        private void HandleDataChData(byte[] data, int len)
        {
            if (_dataCH == null)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid object for handle data.", LogPrefix);
                return;
            }
            // A null payload or a non-positive length, such as a DATA_S2C header with Len 0, is
            // logged and ignored.
            if (data == null || len <= 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid parameter for handle data.", LogPrefix);
                return;
            }

            DataPacketOtm pktOtm = new DataPacketOtm();
            pktOtm.Write(data, 0, len);
            CLogger.LOG_DEBUG(ModuleName, $"{LogPrefix} DataCH - [{pktOtm.Pkt.Header.Timestamp :X08}] FMT:{pktOtm.Pkt.Header.FMT :X04} " +
                $"TRS:{pktOtm.Pkt.Header.Trans :X04} LEN:{pktOtm.Pkt.Header.Length} " +
                $"({pktOtm.Pkt.Header.IndexPkt}/{pktOtm.Pkt.Header.TotalPkt})");
            // Packets whose format byte is 0 are logged but not passed to the DataChannel.
            if (pktOtm.Pkt.Header.FMT != 0)
            {
                byte[] outBuf = null;
                long retLen = 0;
                string file = string.Empty;
                // Result codes, as the case comments mark them: 0 and 1 are file results saved to
                // disk, 5 is a file kept in memory, 3 is a command string, and 4 is a completion
                // string. The listed error codes are only logged, and any other value is ignored.
                var result = _dataCH?.RecvHandler(pktOtm, out outBuf, out retLen, out file) ?? 0;
                switch (result)
                {
                    case 0://FILE None
                    case 1://file complete
                        {
                            // A non-empty name means the DataChannel wrote a file. Its header is
                            // read back from disk to find the file type and data length.
                            if (file.Length > 0)
                            {
                                _dataCH.GetFileFolder(0, out string filefolder);

                                var filepath = filefolder + file;

                                var ret = ParseFileType(filepath);
                                int fileType = ret.Item1;
                                FileTransferHeader fileInfo = ret.Item2;
                                // Routing by format value: the listed values go to the
                                // file-manager callback, 128 goes there only when the transfer
                                // command is PATPKT_IGNORED, 23 sends the payload to the print
                                // callback, and any other format is dropped.
                                switch (pktOtm.Pkt.Header.FMT)
                                {
                                    case 0:
                                    case 2:
                                    case 22:
                                    case 129:
                                    case 145:
                                    case 146:
                                    case 147:
                                    case 148:
                                    case 149:
                                    case 150:
                                    
                                        _listener?.OnHandleFileManagerInfo(pktOtm.Pkt, fileType, outBuf, (int)retLen);
                                        break;
                                    case 128:
                                        if (pktOtm.Pkt.Header.Trans == (ushort)eFtCommand.PATPKT_IGNORED)
                                        {
                                            _listener?.OnHandleFileManagerInfo(pktOtm.Pkt, fileType, outBuf, (int)retLen);
                                        }
                                        break;
                                    case 23:
                                        {
                                            // Skips the 64-byte file-transfer header and passes on
                                            // DataLength bytes as print data, together with the
                                            // file name.
                                            byte[] printData = ParseFileTransData(outBuf, (int)fileInfo.DataLength);
                                            _listener?.OnHandlePrintInfo(printData, file);
                                        }
                                        break;
                                    default:
                                    break;
                                }
                            }
                            else
                            {
                                // With no file name, the listener still gets the packet, with file
                                // type 0 and no data.
                                _listener?.OnHandleFileManagerInfo(pktOtm.Pkt, 0, null, 0);
                            }
                        }
                        break;
                    // Result 5 leaves the file in outBuf, so its header is parsed from memory
                    // instead of from disk.
                    case 5://file - can't convert to file
                        if (outBuf != null && retLen > 0)
                        {
                            var ret = ParseFileType(outBuf, retLen);
                            int fileType = ret.Item1;
                            FileTransferHeader fileInfo = ret.Item2;
                            // Management-format packets always go to the file manager, whatever
                            // their embedded file type.
                            if (pktOtm.Pkt.Header.FMT == (byte)DataPacketType.DT_DATAPACKET_MNG)
                            {
                                _listener?.OnHandleFileManagerInfo(pktOtm.Pkt, fileType, outBuf, (int)retLen, file);
                            }
                            else
                            {
                                // Other packets are routed by embedded file type. Types 0 to 3 and
                                // 254 go to the file manager, the named types go to their own
                                // callbacks, and type 256 is handled as a file copy. Unlisted
                                // types are dropped.
                                switch (fileType)
                                {
                                    case 0:
                                    case 1:
                                    case 2:
                                    case 3:
                                    case 254:
                                        _listener?.OnHandleFileManagerInfo(pktOtm.Pkt, fileType, outBuf, (int)retLen, file);
                                        break;
                                    case (int)eFileType.CURSOR_PATCH:
                                        {
                                            byte[] cursorData = ParseFileTransData(outBuf, (int)fileInfo.DataLength);
                                            _listener?.OnHandleCursorInfo(cursorData);
                                        }
                                        break;
                                    case (int)eFileType.CLIPBOARD_DATA:
                                        // Clipboard data is handed over whole, including its
                                        // 64-byte header, unlike the other types, which have the
                                        // header stripped.
                                        _listener?.OnHandleClipboardInfo(outBuf);
                                        break;
                                    case (int)eFileType.CHAT_DATA:
                                        {
                                            byte[] chatData = ParseFileTransData(outBuf, (int)fileInfo.DataLength);
                                            // Chat data is decoded as UTF-8 over exactly
                                            // DataLength bytes, without stopping at a zero byte.
                                            string chatInfo = Encoding.UTF8.GetString(chatData);
                                            _listener?.OnHandleChatData(chatInfo);
                                        }
                                        break;
                                    case (int)eFileType.PRINTER_PATCH:
                                        {
                                            byte[] printData = ParseFileTransData(outBuf, (int)fileInfo.DataLength);
                                            _listener?.OnHandlePrintInfo(printData, file);
                                        }
                                        break;
                                    case (int)eFileType.TERMINAL_INFO:
                                        {
                                            string termInfo = ParseFileTransDataToString(outBuf, (int)fileInfo.DataLength);
                                            _listener?.OnHandleTerminalSessionInfo(termInfo);
                                        }
                                        break;
                                    case (int)eFileType.MULTI_MONITOR_LAYOUT:
                                        {
                                            // Monitor layout and both FTC request kinds are read
                                            // as UTF-8. Terminal, settings-sync and file-copy data
                                            // fall back to ASCII.
                                            string monitorInfo = ParseFileTransDataToString(outBuf, (int)fileInfo.DataLength, true);
                                            _listener?.OnHandleMultiMonitorInfo(monitorInfo);
                                        }
                                        break;
                                    case (int)eFileType.SRS_CONF_SYNC:
                                        {
                                            string srsSetInfo = ParseFileTransDataToString(outBuf, (int)fileInfo.DataLength);
                                            _listener?.OnHandleSrsSettingInfo(srsSetInfo);
                                        }
                                        break;
                                    case (int)eFileType.FTCFILE_REQUEST:
                                        {
                                            string requestData = ParseFileTransDataToString(outBuf, (int)fileInfo.DataLength, true);
                                            _listener?.OnHandleFTCFileRequest(requestData);
                                        }
                                        break;
                                    case (int)eFileType.DRAG_FTCFILE_REQUEST:
                                        {
                                            string dragData = ParseFileTransDataToString(outBuf, (int)fileInfo.DataLength, true);
                                            _listener?.OnHandleFileDrag(dragData);
                                        }
                                        break;
                                    case 256:
                                        {
                                            string fileData = ParseFileTransDataToString(outBuf, (int)fileInfo.DataLength);
                                            _listener?.OnHandleFileCP(fileData);
                                        }
                                        break;
                                    default:
                                        break;
                                }
                            }   
                        }
                        break;
                    case 3://cmd
                        if (outBuf != null && retLen > 0)
                        {
                            // Takes at most retLen bytes and stops at the first zero byte. The
                            // bytes "OPEN\0xy" give "OPEN". Skip(0) leaves the sequence unchanged.
                            string tmp = Encoding.UTF8.GetString(outBuf.Skip(0).Take((int)retLen).TakeWhile(b => !b.Equals(0)).ToArray());
                            _listener?.OnHandleDataChCommand(tmp);
                        }
                        break;
                    case 4://completed
                        if (outBuf != null && retLen > 0)
                        {
                            string tmp = Encoding.UTF8.GetString(outBuf.Skip(0).Take((int)retLen).TakeWhile(b => !b.Equals(0)).ToArray());
                            _listener?.OnHandleDataChCmpt(tmp);
                        }
                        break;
                    // These receive errors are only logged. The packet is dropped and the listener
                    // is not called.
                    case (int)eErrorCodeForReceive.eERR_PARSE_FAILED:
                    case (int)eErrorCodeForReceive.eERR_OUTOFBOUND_INDEX_NUM:
                    case (int)eErrorCodeForReceive.eERR_UNEXPECT_EMPTY_DATA:
                    case (int)eErrorCodeForReceive.eERR_OVERLOAD_FILEBUF:
                    case (int)eErrorCodeForReceive.eERR_ASSEMBLE_FILEBUF:
                        CLogger.LOG_ERR(ModuleName, "{0}[DataCH] Handle data error : {1}", LogPrefix, result);
                        break;
                }
                // The debug line marks the last packet of a sequence, when the packet index has
                // reached the total count.
                if (pktOtm.Pkt.Header.IndexPkt >= pktOtm.Pkt.Header.TotalPkt)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"{LogPrefix} DataCH - [{pktOtm.Pkt.Header.Timestamp :X08}] " +
                        $"result : {result}----- ");
                }
            }
        }

        /// <summary>
        /// Reads a saved file whole and parses its FileTransferHeader. A missing or empty file
        /// yields file type 0 with a fresh header, so callers never get a null header from this
        /// overload.
        /// </summary>
        private (int, FileTransferHeader) ParseFileType(string filePath)
        {
            if (!File.Exists(filePath))
                return (0, new FileTransferHeader());

            using (FileStream fs = new FileStream(filePath, FileMode.Open, FileAccess.Read))
            {
                byte[] byData = new byte[fs.Length];
                // The file length is cast to int, so this path assumes files under 2 GB.
                int fileSize = (int)fs.Length;
                // byte단위로 읽어들인 바이트 수
                int readByte = fs.Read(byData, 0, fileSize);
                fs.Close();
                // If nothing was read, the default result after the using block is returned.
                if (readByte > 0)
                {
                    return ParseFileType(byData, readByte);
                }
            }
            return (0, new FileTransferHeader());
        }

        /// <summary>
        /// Null data or a zero length returns a null header, unlike the path overload.
        /// HandleDataChData only calls this overload after checking outBuf and retLen, so its
        /// callers never get that null.
        /// </summary>
        private (int, FileTransferHeader) ParseFileType(byte[] data, long len)
        {
            if (data == null || len == 0)
                return (0, null);
            FileTransferHeader fileInfo = new FileTransferHeader();
            fileInfo.Write(data);
            return (fileInfo.FileType, fileInfo);
        }

        /// <summary>
        /// Sends an empty DataPacketOtm with PluginID 0 to the DataChannel's ClearData. send picks
        /// the ClearData mode, and the method returns eOK whatever ClearData did.
        /// </summary>
        public int DataCHClearData(ushort timestamp, bool send)
        {
            if (_dataCH == null)
                return (int)eErrorCodeForReceive.eERR_INVALID_OBJECT;

            DataPacketOtm nullPkt = new DataPacketOtm();
            nullPkt.Pkt.Header.PluginID = 0;
            string fname = "";
            long retlen = 0;
            if (send == true)
                _dataCH.ClearData(nullPkt, true, false, ref fname, ref retlen);
            else
                _dataCH.ClearData(nullPkt, false, false, ref fname, ref retlen);
            return (int)eReturn.eOK;
        }

        /// <summary>
        /// Skips a 64-byte header, takes up to takeLen bytes, and stops at the first zero byte. For
        /// a 100-byte buffer and takeLen 50, it decodes bytes 64 to 99 at most. ASCII is the
        /// default and utf8 switches to UTF-8.
        /// </summary>
        private string ParseFileTransDataToString(byte[] fileData, int takeLen, bool utf8 = false)
        {
            byte[] tmp = fileData.Skip(64).Take(takeLen).ToArray();
            if (utf8)
            {
                return Encoding.UTF8.GetString(tmp.TakeWhile(b => !b.Equals(0)).ToArray());
            }
            return Encoding.ASCII.GetString(tmp.TakeWhile(b => !b.Equals(0)).ToArray());
        }

        /// <summary>
        /// Same 64-byte skip as above, but returns the raw bytes and does not stop at a zero byte.
        /// Take returns fewer than takeLen bytes when the buffer is shorter.
        /// </summary>
        private byte[] ParseFileTransData(byte[] fileData, int takeLen)
        {
            return fileData.Skip(64).Take(takeLen).ToArray();
        }

        /// <summary>
        /// Sends through DataChannel slot 0 with a format byte and transfer type. A null sendData
        /// throws NullReferenceException on the Length check, and an empty array returns
        /// ERROR_INITIALIZED. Any non-negative DataChannel result counts as OK.
        /// </summary>
        public RESULT DataPush(byte[] sendData, int sendDataLen, byte fmt = (byte)DataPacketType.DT_DATAPACKET, ushort transType = 0)
        {
            if (_dataCH == null)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid object for sending data.", LogPrefix);
                return RESULT.ERROR_NOT_INIT;
            }
            if (sendData.Length == 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid data parameter for sending data.", LogPrefix);
                return RESULT.ERROR_INITIALIZED;
            }

            if (_dataCH.SendData(0, fmt, transType, sendData, sendDataLen) >= 0)
                return RESULT.OK;
            return RESULT.ERROR_SEND;
        }
        /// <summary>
        /// Starts a file push through DataChannel slot 0. The DataChannel's return value is not
        /// checked, so the result is OK whenever a channel exists.
        /// </summary>
        public RESULT FilePush(string fileName, byte sendType, ushort transType, bool autoDel = false, Action<byte> cbProgress = null)
        {
            if (_dataCH == null)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid object for sending data.", LogPrefix);
                return RESULT.ERROR_NOT_INIT;
            }
            
            _dataCH.FilePush(0, fileName, sendType, transType, autoDel, cbProgress);
            return RESULT.OK;
        }
        /// <summary>
        /// Same checks and return codes as DataPush, but sends through the DataChannel's command
        /// path with no transfer type.
        /// </summary>
        public RESULT SendDataCHCommand(byte[] sendData, int sendDataLen, byte fmt = (byte)DataPacketType.DT_COMMAND)
        {
            if (_dataCH == null)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid object for sending data.", LogPrefix);
                return RESULT.ERROR_NOT_INIT;
            }
            if (sendData.Length == 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid data parameter for sending data.", LogPrefix);
                return RESULT.ERROR_INITIALIZED;
            }

            if (_dataCH.SendCommand(0, fmt, sendData, sendDataLen) >= 0)
                return RESULT.OK;
            return RESULT.ERROR_SEND;
        }

        // for FTC CH
        public RESULT SendFTCCHData(byte[] jsonData, byte[] data)
        {
            // Sends one FTC message as FILE TLVs: an 8-byte header with both lengths, then the
            // JSON part, then the data part, each in slices of up to 1920 bytes. A 4000-byte JSON
            // part goes out as 1920, 1920 and 160. Holding the outer mutex for the whole call
            // keeps the TLVs of messages from different threads from interleaving.
            var retValue = RESULT.OK;
            var maxTestSendlength = 1920;

            _ftcchLock.WaitOne();
            try
            {
            // Mutex is re-entrant for its owner thread, so this nested WaitOne and the ones inside
            // the loops succeed at once. Each is paired with its own ReleaseMutex, and the outer
            // finally releases the first acquire.
            _ftcchLock.WaitOne();
            FTCHeader ftcHeader = new FTCHeader();
            try
            {
                // With both parts null, nothing is sent and OK is returned. The inner and outer
                // finally blocks both still run and release the mutex.
                if(jsonData == null && data == null)
                    return retValue;
                ftcHeader.JsonLength = (uint)(jsonData == null ? 0 : jsonData.Length);
                ftcHeader.DataLength = (uint)(data == null ? 0 : data.Length);
            }
            finally { _ftcchLock.ReleaseMutex(); }

            var ftcHeaderArray = new byte[8]; // header length.
            // Serializes the header into the 8-byte array that is sent first.
            ftcHeader.Read(ftcHeaderArray, 0, ftcHeaderArray.Length);

            // If the header fails to send, neither part is sent and the failing code is returned.
            retValue = SendData(TLV_TYPE.FILE, ftcHeaderArray).Item1;
            if(retValue != RESULT.OK)
            {
                CLogger.LOG_DEBUG(ModuleName, $"{LogPrefix} Send FTC data header error, error code:{retValue}");
            }
            else
            {
                bool fileSendFailed = false;
                // send data
                if(ftcHeader.JsonLength > 0)
                {
                    int pos = 0;
                    int remainLength = (int)ftcHeader.JsonLength;
                    int slicedDataSize = 0;
                    while (remainLength != 0)
                    {
                        slicedDataSize = remainLength >= maxTestSendlength ? maxTestSendlength : remainLength;

                        _ftcchLock.WaitOne();
                        try
                        {
                            byte[] slicedData = new byte[slicedDataSize];
                            Array.Copy(jsonData, pos, slicedData, 0, slicedDataSize);

                            retValue = SendData(TLV_TYPE.FILE, slicedData).Item1;
                            if(retValue != RESULT.OK)
                            {
                                fileSendFailed = true;
                                CLogger.LOG_ERR(ModuleName, $"{LogPrefix} Send FTC json data error, error code: {retValue}");
                                break;
                            }
                            remainLength -= slicedDataSize;
                            pos += slicedDataSize;
                        }
                        finally { _ftcchLock.ReleaseMutex(); }
                    }
                    // A failed JSON slice returns at once, so the data part is never sent.
                    if (fileSendFailed == true)
                    {
                        CLogger.LOG_ERR(ModuleName, $"{LogPrefix} Send data file due to send failed({fileSendFailed}).." + "(B) rc:" + retValue);
                        return retValue;
                    }
                }
                // The data part is sent only when data is non-null and non-empty. A failure here
                // is logged, and its code is returned at the end.
                if (ftcHeader.DataLength > 0 && data != null && data.Length > 0)
                {
                    int pos = 0;
                    int remainLength = (int)ftcHeader.DataLength;
                    int slicedDataSize = 0;
                    while (remainLength != 0)
                    {
                        slicedDataSize = remainLength >= maxTestSendlength ? maxTestSendlength : remainLength;
                        _ftcchLock.WaitOne();
                        try { 
                        byte[] slicedData = new byte[slicedDataSize];
                        Array.Copy(data, pos, slicedData, 0, slicedDataSize);

                        retValue = SendData(TLV_TYPE.FILE, slicedData).Item1;
                        if(retValue != RESULT.OK)
                        {
                            fileSendFailed = true;
                            CLogger.LOG_ERR(ModuleName, $"{LogPrefix} Send FTC json data error, error code: {retValue}");
                            break;
                        }

                        remainLength -= slicedDataSize;
                        pos += slicedDataSize;
                        } finally { _ftcchLock.ReleaseMutex(); }
                    }
                    if (fileSendFailed == true)
                    {
                        CLogger.LOG_ERR(ModuleName, $"{LogPrefix} Send data file due to send failed({fileSendFailed}).." + "(B) rc:" + retValue);
                    }
                }
            }

            return retValue;
            }
            finally { _ftcchLock.ReleaseMutex(); }
        }

        /// <summary>
        /// Sends one TLV. With receive set, it then peeks a 4-byte length and reads that many bytes
        /// back as the reply. A null sendData throws on the Length check, and an empty array
        /// returns ERROR_INITIALIZED with no data.
        /// </summary>
        public (RESULT, byte[]) SendData(TLV_TYPE tlv, byte[] sendData, bool receive = false)
        {
            if (sendData.Length == 0)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Invalid data parameter for sending data.", LogPrefix);
                return (RESULT.ERROR_INITIALIZED, null);
            }
            
            RESULT ret = RESULT.OK;
            byte[] ack;
            byte[] ret_data = null;

            ret = SendTlv(tlv, sendData, ref _stop);
            if (ret != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Send tlv data failed, internal error {1}", LogPrefix, ret);
            }
            else if(receive == true)
            {
                ack = new byte[4];
                ret = Peek(ack, ref _stop, false);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Peek data failed, internal error {1}", LogPrefix, ret);
                }
                else
                {
                    // The peeked bytes are read in host byte order as the reply length. On a
                    // little-endian host, 10 00 00 00 allocates a 16-byte reply buffer, which
                    // RecvTlv then reads on the same TLV type.
                    ret_data = new byte[BitConverter.ToInt32(ack, 0)];
                    ret = RecvTlv(tlv, ret_data, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Receive data failed, internal error {1}", LogPrefix, ret);
                    }
                }
            }
            return (ret, ret_data);
        }

        /// <summary>
        /// Builds a fixed-format probe record around the caller's bytes. A null or empty payload
        /// returns null. Only the first sha1_username.Length bytes of the payload are copied, and a
        /// shorter payload makes Array.Copy throw ArgumentException.
        /// </summary>
        public static byte[] PackProbePayload(byte[] payload)
        {
            if (payload == null || payload.Length == 0)
                return null;

            LITE_PROBE probe = new LITE_PROBE
            {
                type = 11,
                size = 36,
                version = 0,
                dev_id = 5,
                feat_flag = 0,
                signature = 608074331,
                oem_id = 0
            };
            Array.Copy(payload, 0, probe.sha1_username, 0, probe.sha1_username.Length);
            byte[] probeByte = new byte[probe.Length];
            var size = probe.Read(probeByte, 0, (int)probe.Length);
            // A short serialization is logged, but the full-size array is still returned, with any
            // unwritten bytes left at zero.
            if (size < probe.Length)
                CLogger.LOG_ERR("SocketMgr", $"Probe payload, invalid data length({size}/{probe.Length})");
            return probeByte;
        }

        /// <summary>
        /// Sends an AU handshake TLV, then reads the reply as a 4-byte HDR followed by hdr.size
        /// body bytes. Returns header and body joined together. Fails early when not connected or
        /// when the input is null or empty.
        /// </summary>
        public (ERROR_RESULT, byte[]) SendHandshakeMessage(byte[] sendData)
        {
            if (!Connected)
                return (ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT, null);
            if (sendData == null || sendData.Length <= 0)
                return (ERROR_RESULT.ERROR_AUTH_INVALID_PARAMETERS, null);

            RESULT ret = RESULT.OK;
            byte[] retHdr;

            ret = SendTlv(TLV_TYPE.AU, sendData, ref _stop);
            if (ret != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Failed to send au message, internal error:{1}", LogPrefix, ret);
                return (ERROR_RESULT.ERROR_AUTH_SEND_DATA, null);
            }

            int recvLen = 4;
            retHdr = new byte[recvLen];
            ret = RecvTlv(TLV_TYPE.AU, retHdr, ref _stop);
            if (ret != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv au ack, internal error:{1}", LogPrefix, ret);
                return (ERROR_RESULT.ERROR_AUTH_SEND_DATA, null);
            }

            HDR hdr = new HDR();
            hdr.Write(retHdr, 0, recvLen);

            var retBody = new byte[hdr.size];
            ret = RecvTlv(TLV_TYPE.AU, retBody, ref _stop);
            if (ret != RESULT.OK)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Failed to recv au ack, internal error:{1}", LogPrefix, ret);
                return (ERROR_RESULT.ERROR_AUTH_SEND_DATA, null);
            }

            // The reply keeps its header. With hdr.size 20, the result is 24 bytes: 4 header bytes
            // followed by the 20 body bytes.
            var retData = new byte[4 + hdr.size];

            Array.Copy(retHdr, retData, 4);
            Array.Copy(retBody, 0, retData, 4, hdr.size);

            return (ERROR_RESULT.ERROR_SUCCESS, retData);
        }

        //for dataChannel
        public class SocketFeature
        {
            /// <summary>
            /// enableDataCH decides whether IntiFeature creates a DataChannel. enableFTC and
            /// enableCB2 decide whether StartReceiving starts the FILE and CLIPBOARD2 receivers.
            /// </summary>
            public bool enableDataCH { get; set; }
            public bool enableFTC { get; set; } = true;
            public bool enableCB2 { get; set; }
        }
        public class MediaAVSetting
        {
            /// <summary>
            /// Each flag adds one 4-byte field to every video frame header in ReceiveVideoData. The
            /// timestamp field for audio is read whatever enableAVSync says.
            /// </summary>
            public bool enableAVSync { get; set; }
            public bool multiVideoType { get; set; }
            public bool multiVideoStream { get; set; }
        }
        /// <summary>
        /// Maps a socket role to its TLV tag. FTC read and FTC write share the FILE tag, and any
        /// role not listed returns NONE.
        /// </summary>
        public static TLV_TYPE GetTlvTag(SOCKET_TYPE_R type)
        {
            switch (type)
            {
                case SOCKET_TYPE_R.CONTROL: return TLV_TYPE.CONTROL;
                case SOCKET_TYPE_R.AUDIO: return TLV_TYPE.AUDIO;
                case SOCKET_TYPE_R.VIDEO: return TLV_TYPE.VIDEO1;
                case SOCKET_TYPE_R.COMMAND_READ: return TLV_TYPE.CMD_S2C;
                case SOCKET_TYPE_R.COMMAND_WRITE: return TLV_TYPE.CMD_C2S;
                case SOCKET_TYPE_R.DATA_READ: return TLV_TYPE.DATA_S2C;
                case SOCKET_TYPE_R.DATA_WRITE: return TLV_TYPE.DATA_C2S;
                case SOCKET_TYPE_R.FTC_READ: return TLV_TYPE.FILE;
                case SOCKET_TYPE_R.FTC_WRITE: return TLV_TYPE.FILE;
                case SOCKET_TYPE_R.CONTROL_PEN: return TLV_TYPE.STYLUS;
                case SOCKET_TYPE_R.MIC: return TLV_TYPE.MIC;
                case SOCKET_TYPE_R.VOICE: return TLV_TYPE.VOICE;
                case SOCKET_TYPE_R.AUDIO2: return TLV_TYPE.AUDIO2;
                default: return TLV_TYPE.NONE;

            }
        }

        /// <summary>
        /// Uses the same header, JSON and data framing as ReceiveFTCData, but on the CB2 TLV, and
        /// also hands the result to the listener through OnReceiveFTC.
        /// </summary>
        private void ReceiveCB2Data()
        {
            RESULT ret = RESULT.OK;
            FTCInfo item = new FTCInfo();

            byte[] ReceiveBuffer = new byte[8];
            while (_stop == 0 && ret == RESULT.OK)
            {
                ret = RecvTlv(TLV_TYPE.CB2, ReceiveBuffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv ftc header, internal error:{1}", LogPrefix, ret);
                    return;
                }
                FTCHeader header = new FTCHeader();
                header.Write(ReceiveBuffer, 0, ReceiveBuffer.Length);
                item.Header = header;
                if (_stop == 1)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Receiving ftc thread stopped.", LogPrefix);
                    return;
                }
                if (item.Header.JsonLength > 0)
                {
                    item.JsonBuffer = new byte[item.Header.JsonLength];
                    item.JsonBufferSize = (int)item.Header.JsonLength;
                    ret = RecvTlv(TLV_TYPE.CB2, item.JsonBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv ftc json, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    if (_stop == 1)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Receiving ftc thread stopped.", LogPrefix);
                        return;
                    }
                }
                if (item.Header.DataLength > 0)
                {
                    item.DataBuffer = new byte[item.Header.DataLength];
                    item.DataBufferSize = (int)item.Header.DataLength;
                    ret = RecvTlv(TLV_TYPE.CB2, item.DataBuffer, ref _stop);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Failed to recv ftc data, internal error:{1}", LogPrefix, ret);
                        return;
                    }
                    if (_stop == 1)
                    {
                        CLogger.LOG_ERR(ModuleName, "{0} Receiving ftc thread stopped.", LogPrefix);
                        return;
                    }
                }
                _listener?.OnReceiveFTC(item);
            }
        }
        /**
        * TLV_TYPE.CMD_S2C 0x26 -- CMD Server to Client command buffer 
        */
        private void ReceiveCmdS2C()
        {
            // Reads 64-byte command blocks and passes each one to the listener unchanged. The same
            // array is reused for every block, and the loop ends on the first failed read or once
            // the stop flag is set.
            RESULT ret = RESULT.OK;

            byte[] buffer = new byte[64];
            while (_stop == 0)
            {
                ret = RecvTlv(TLV_TYPE.CMD_S2C, buffer, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv cmd s2c, internal error:{1}", LogPrefix, ret);
                    return;
                }
                // bypass.
                _listener?.OnDispatchData(this, TLV_TYPE.CMD_S2C, buffer);
            }
        }
        /**
        * TLV_TYPE.DATA_S2C 0x28 -- Data Server to Client
        */
        private unsafe void ReceiveDataS2C()
        {
            // Reads each DATA_S2C packet as a 4-byte TlvHeader followed by Len payload bytes, then
            // hands it to DispatchData. That call may block for up to the session-ready timeout
            // before the next packet is read.
            RESULT ret = RESULT.OK;
            byte[] hdrBuf = new byte[4]; // sizeof tlv header
            TlvHeader tlvHeader = new TlvHeader();
            while (_stop == 0)
            {
                ret = RecvTlv(TLV_TYPE.DATA_S2C, hdrBuf, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv data s2c header, internal error:{1}", LogPrefix, ret);
                    return;
                }
                fixed (byte* ptr = hdrBuf)
                {
                    // The raw header bytes are copied field by field into the existing TlvHeader
                    // object. That object is reused for every packet, and its Type and Len come
                    // from the wire.
                    Marshal.PtrToStructure((IntPtr)ptr, tlvHeader);
                }
                // A fresh buffer is allocated for each packet, so the payload passed to
                // DispatchData is not overwritten by later reads. A Len of 0 gives an empty
                // buffer, which HandleDataChData rejects.
                byte[] buffer = new byte[tlvHeader.Len];
                ret = RecvTlv(TLV_TYPE.DATA_S2C, buffer, 0, tlvHeader.Len, ref _stop);
                if (ret != RESULT.OK)
                {
                    CLogger.LOG_ERR(ModuleName, "{0} Failed to recv data s2c payload, internal error:{1}", LogPrefix, ret);
                    return;
                }
                DispatchData(this, tlvHeader, buffer);
            }
        }
        #endregion
    }
}
