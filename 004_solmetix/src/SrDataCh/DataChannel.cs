/*
 * Moves files, commands and raw data between two peers as fixed-size packets, each keyed by plugin
 * ID and a timestamp taken from the clock. Outgoing sends and served requests become ItemTransfer
 * objects in a send or receive dictionary keyed by timestamp. At most five run per dictionary; the
 * rest start as others finish. The RecvHandler overloads dispatch each packet by its FMT byte to
 * request, response, push, command, cancel or ping handling. _mutex guards both dictionaries,
 * their counters and the cancel map, and separate mutexes guard the plugin-folder and command
 * maps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.IO;
using System.Security.Principal;
using System.Threading;
using System.Runtime.InteropServices;

namespace solmetix.SrDataCh
{
    public class DataChannel : IDisposable, solmetix.Log.ILogSource
    {
        /// <summary>
        /// FMT values go in the header's FMT byte. Requests arriving as 0x00 or 0x01 are answered
        /// as 0x80 or 0x81, so FMT_RESPONSE and FMT_CLIENT_RESPONSE share one value and RecvHandler
        /// names only FMT_RESPONSE in its cases.
        /// </summary>
        public const byte FMT_RESPONSE = 0x80;
        public const byte FMT_SERVER_REQUEST = 0x00;
        public const byte FMT_CLIENT_REQUEST = 0x01;
        public const byte FMT_SERVER_AUTOPUSH = 0x02;
        public const byte FMT_CLIENT_AUTOPUSH = 0x03;
        public const byte FMT_SERVER_COMMAND = 0x04;
        public const byte FMT_CLIENT_COMMAND = 0x05;
        public const byte FMT_SERVER_CMPT = 0x06;
        public const byte FMT_CLIENT_CMPT = 0x07;
        public const byte FMT_REQUEST_ROOT = 0x11;
        public const byte FMT_REQUEST_INFO = 0x12;
        public const byte FMT_REQUEST_SEARCH = 0x13;
        public const byte FMT_REQUEST_FILEOP = 0x14;
        public const byte FMT_REQUEST_PATHCHG = 0x15;
        public const byte FMT_REQUEST_PUSHINFO = 0x16;
        public const byte FMT_REQUEST_PRINTFILE = 0x17;
        /// <summary>
        /// FMT_FILE_START and FMT_FILE_END bound the same 0x11 to 0x17 range that the FMT_REQUEST
        /// codes occupy.
        /// </summary>
        public const byte FMT_FILE_START = 0x11;
        public const byte FMT_FILE_END = 0x17;
        public const byte FMT_CANCEL = 0x7E;
        public const byte FMT_PING = 0x7F;
        public const byte FMT_CLIENT_RESPONSE = 0x80;
        public const byte FMT_SERVER_RESPONSE = 0x81;
        public const byte FMT_PING_ACK = 0xFF;
        public const byte FMT_RESPNOSE_ROOT = 0x91;
        public const byte FMT_RESPNOSE_INFO = 0x92;
        public const byte FMT_RESPNOSE_SEARCH = 0x93;
        public const byte FMT_RESPNOSE_FILEOP = 0x94;
        public const byte FMT_RESPNOSE_PATHCHG = 0x95;
        public const byte FMT_RESPNOSE_PUSHINFO = 0x96;

        /// <summary>
        /// Trans values go in the header's Trans field. The low ones drive a transfer or a cancel,
        /// the values counting down from 0xFFFF end one, and TS_REQ_PKT asks an item to send
        /// packets again through RequestPkt.
        /// </summary>
        public const ushort TS_FILE_TRANS = 0x0000;
        public const ushort TS_FILE_CANCEL_RCV = 0x0001;
        public const ushort TS_FILE_CANCEL_SND = 0x0002;
        public const ushort TS_FILE_TRANS_ACK = 0x0004;
        public const ushort TS_FILE_ERRMD5 = 0xFFFC;
        public const ushort TS_FILE_NOTEXIST = 0xFFFD;
        public const ushort TS_REQ_PKT = 0xFFFE;
        public const ushort TS_DONE = 0xFFFF;

        /// <summary>
        /// Reserve bits can be combined; ResponsePushFile ORs RSV_ACK into a new receiving item
        /// when SupportAck is on.
        /// </summary>
        public const byte RSV_NONE = 0x00;
        public const byte RSV_ZIP = 0x01;
        public const byte RSV_LARGEFILE = 0x02;
        public const byte RSV_ACK = 0x04;

        public const int PKTCOUNT_PER_ROUND = 256;
        public const int SLEEP_PER_ROUND = 300;

        /// <summary>
        /// Passed to ItemTransfer.Join in TerminateItem as the wait for an item to end.
        /// </summary>
        public const int DEF_TERMINATE_TIMEOUT = 100;

        /// <summary>
        /// RHS codes come back from RecvHandler. Negatives are errors, zero means the packet was
        /// taken with nothing finished, and positives tell the caller what has just completed.
        /// </summary>
        public const int RHS_ERROR_EMPTY_DATA = -8;
        public const int RHS_ERROR_PARAMETERS = -7;
        public const int RHS_ERROR_FILEIO = -6;
        public const int RHS_ERROR_PLUGINID = -5;
        public const int RHS_ERROR_FILENAME = -4;
        public const int RHS_ERROR_CREATEOBJ = -3;
        public const int RHS_ERROR_CHECKSUM = -2;
        public const int RHS_ERROR_PKTSIZE = -1;
        public const int RHS_SUCCESS = 0;
        public const int RHS_NEWFILENOTIFY = 1;
        public const int RHS_NEXTPAGEFILE = 2;
        public const int RHS_NEWCOMMAND = 3;
        public const int RHS_NEWCMPT = 4;
        public const int RHS_NEW_MEM_DATA = 5;

        /// <summary>
        /// RSMHS codes come from ItemTransfer.StringToDataBuffer; the in-memory RecvHandler returns
        /// them in place of RHS_NEWCOMMAND or RHS_NEWCMPT when the conversion fails.
        /// </summary>
        public const int RSMHS_ERR_CREATEOBJ = -3;
        public const int RSMHS_ERR_DESTNULLFILE = -2;
        public const int RSMHS_ERR_EMPTYDATA = -1;
        public const int RSMHS_SUCCESS = 0;
        
        /// <summary>
        /// Cap on running items per dictionary; InQueueProcess compares it with _byItemSending or
        /// _byItemRecving.
        /// </summary>
        private const int MAX_ITEMPROC = 5;
        /// <summary>
        /// Plugin ID that SetFileFolder and SetPlugInId use when mapping a folder.
        /// </summary>
        private ushort _plugID = 0;
        /// <summary>
        /// TerminateItem writes or removes an item's entry here before disposing the item.
        /// </summary>
        private ItemTransLog _trnsLog;
        /// <summary>
        /// Counts items started from _containerSend. It is raised in InQueueProcess and lowered on
        /// removal, never below zero; items beyond the cap stay in the dictionary unstarted.
        /// </summary>
        private byte _byItemSending = 0;
        private byte _byItemRecving = 0;
        /// <summary>
        /// Keyed by header timestamp. Holds items started with FileRequest, plus items made when a
        /// response arrives for an unknown timestamp.
        /// </summary>
        private Dictionary<uint, ItemTransfer> _containerSend = new Dictionary<uint, ItemTransfer>();
        /// <summary>
        /// Items serving a peer's file request, and items receiving a peer's push.
        /// </summary>
        private Dictionary<uint, ItemTransfer> _containerRecv = new Dictionary<uint, ItemTransfer>();
        /// <summary>
        /// Plugin ID to folder; lookups fall back to _defaultPath when asked to.
        /// </summary>
        private Dictionary<ushort, string> _containerPlugIdPath = new Dictionary<ushort, string>();
        /// <summary>
        /// Partial command or CMPT strings being joined, keyed by the sender's timestamp.
        /// </summary>
        private Dictionary<uint, string> _containerCommand = new Dictionary<uint, string>();
        /// <summary>
        /// Maps a peer's requested timestamp to the local one FileRequest chose, so a cancel naming
        /// the peer's value still finds the item. ClearData stores 0 for a stamp it could not
        /// match.
        /// </summary>
        private Dictionary<uint, uint> _cancelTimeStamp = new Dictionary<uint, uint>();
        private string _rootPath = "";
        private string _defaultPath = "";
        /// <summary>
        /// Every packet leaves through this callback; SendData returns -1 without sending when it
        /// is null.
        /// </summary>
        private Func<JalbeLio.TLV_TYPE, DataPacketOtm, int, int> _cbSend;
        private Action<string> _cbLog;
        /// <summary>
        /// Guards both item dictionaries, the running counters and _cancelTimeStamp. A Mutex lets
        /// its owning thread enter again, so helpers such as RemoveItem and TerminateItem can run
        /// while it is held.
        /// </summary>
        private Mutex _mutex = new Mutex();
        private Mutex _mutexPlugIdPath = new Mutex();
        private Mutex _mutexCommand = new Mutex();
        /// <summary>
        /// Copied into each ItemTransfer when it is created, so a change affects only items made
        /// afterwards.
        /// </summary>
        public bool SupportAck { get; set; } = true;

        /// <summary>
        /// Creates the default folder under the user's roaming AppData with a fixed subpath ending
        /// in a backslash, and opens the transfer log there. Throws when AppData resolves to an
        /// empty path. _rootPath and _defaultPath start equal; later SetFileFolder calls change
        /// only _rootPath and the plugin map.
        /// </summary>
        public DataChannel(Func<JalbeLio.TLV_TYPE, DataPacketOtm, int, int> cbSend, Action<string> cbLog)
        {
            _cbSend = cbSend;
            _cbLog = cbLog;
            // set root path
            WindowsIdentity.RunImpersonated(WindowsIdentity.GetCurrent().AccessToken,
                () =>
                {
                    // Lookup and folder creation run inside RunImpersonated with the token of the
                    // current Windows identity.
                    string path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                    if (path.Length == 0)
                        throw new Exception("failed to get AppData folder path");
                    _rootPath = path + @"\Selrono\Selrono Remote\";
                    _defaultPath = _rootPath;
                    if (!Directory.Exists(_rootPath))
                        Directory.CreateDirectory(_rootPath);
                    _trnsLog = new ItemTransLog(_defaultPath, null);
                });
        }

        /// <summary>
        /// Tag passed to every CLogger line from this class; a subclass may override it.
        /// </summary>
        public virtual string ModuleName { get { return GetType().Name; } }

        /// <summary>
        /// The plugin map is cleared first, then send and receive items are stopped with
        /// DEF_TERMINATE_TIMEOUT and the log is closed. The mutexes go last because ClearContainer
        /// waits on _mutex. _containerCommand and _cancelTimeStamp are not cleared here.
        /// </summary>
        public void Dispose()
        {
            ClearContainer(_containerPlugIdPath);
            ClearContainer(_containerSend);
            ClearContainer(_containerRecv);
            if (_trnsLog != null)
            {
                _trnsLog.Dispose();
                _trnsLog = null;
            }
            _mutex.Dispose();
            _mutexPlugIdPath.Dispose();
            _mutexCommand.Dispose();
        }

        /// <summary>
        /// Null or empty paths are ignored. A trailing backslash is added when missing, the folder
        /// is created if absent, and it is mapped to the current _plugID unless already mapped.
        /// Example: "D:\out" becomes "D:\out\", which FindPlugIdFolder then returns for that
        /// plugin. Set the plugin ID first, or use SetPlugIdAndFileFolder, since the mapping uses
        /// whatever _plugID holds.
        /// </summary>
        public void SetFileFolder(string path)
        {
            if (path == null) return;
            if (path.Length <= 0) return;
            _rootPath = path;
            if (_rootPath[_rootPath.Length - 1] != '\\')
                _rootPath += @"\";
            WindowsIdentity.RunImpersonated(WindowsIdentity.GetCurrent().AccessToken,
                () =>
                {
                    if (!Directory.Exists(_rootPath))
                        Directory.CreateDirectory(_rootPath);
                });
            if (!FindPlugIdFolder(_plugID).Equals(_rootPath))
                AddPlugIdAndFolder(_plugID, _rootPath);
        }

        /// <summary>
        /// An existing folder mapping is kept; only a plugin with none gets _defaultPath.
        /// </summary>
        public void SetPlugInId(ushort plugID)
        {
            _plugID = plugID;
            if (FindPlugIdFolder(_plugID).Length == 0)
                AddPlugIdAndFolder(_plugID, _defaultPath);
        }

        /// <summary>
        /// The ID is stored before SetFileFolder so the folder is mapped to this plugin and not the
        /// previous one.
        /// </summary>
        public void SetPlugIdAndFileFolder(ushort plugID, string path)
        {
            _plugID = plugID;
            SetFileFolder(path);
        }

        /// <summary>
        /// Falls back to _defaultPath, so the result is false only when neither a mapping nor a
        /// default path exists.
        /// </summary>
        public bool GetFileFolder(ushort plugID, out string path)
        {
            path = FindPlugIdFolder(plugID, true);
            return (path.Length > 0);
        }

        // don't care get folder when it's pushing
        public void FilePush(ushort plugID, string fileName, byte sendType, ushort transType, bool autoDel = false, Action<byte> cbProgress = null)
        {
            // The name is joined to the plugin folder only when it has no backslash after its
            // first character; see ParseFilePath.
            string file = ParseFilePath(plugID, fileName);
            long fileSize;
            try
            {
                fileSize = new FileInfo(file).Length;
            }
            catch (Exception)
            {
                fileSize = -1;
            }
            // A missing or unreadable file gives -1 and an empty one 0. Both are dropped silently
            // unless sendType is a response format (0x80 or 0x81), where the request goes out
            // anyway so the peer gets an answer.
            if (fileSize > 0 || FMT_SERVER_RESPONSE == sendType || FMT_CLIENT_RESPONSE == sendType)
            {
                FileRequest(plugID, fileName, sendType, transType, autoDel, cbProgress);
            }
        }

        /// <summary>
        /// Builds a sending item, registers it under a fresh local timestamp and starts it, or
        /// leaves it queued when five are already running. A non-zero timestamp is the peer's
        /// request stamp; it is mapped to the local stamp in _cancelTimeStamp so a later cancel
        /// carrying the peer's value reaches this item. The whole body runs under _mutex.
        /// </summary>
        public void FileRequest(ushort plugID, string fileName, byte sendType, ushort transType, bool autoDel = false, Action<byte> cbProgress = null, uint timestamp = 0)
        {
            _mutex.WaitOne();
            try
            {
                // An earlier entry for this stamp, such as the 0 that ClearData records, is
                // dropped before the new mapping is written.
                if (timestamp != 0)
                {
                    solmetix.Log.CLogger.LOG_INFO(ModuleName, "Cancel FileRequest req time:{0}", timestamp);
                    if (_cancelTimeStamp.ContainsKey(timestamp))
                        _cancelTimeStamp.Remove(timestamp);
                }
                string nameOnly, pathOnly;
                ParseFilePath(plugID, fileName, out nameOnly, out pathOnly);
                // Only the name and folder are set here; header fields follow once the timestamp
                // is settled.
                ItemTransfer item = new ItemTransfer(Send, null, null, _cbLog);
                item.SetSupportAck(SupportAck);
                item.SetSupportFile64(SupportFile64);
                item.FileName = nameOnly;
                item.FilePath = pathOnly;
                // GetTimeStamp counts hundredths of a second, so two requests in one tick collide.
                // One 10 ms sleep moves to the next tick before a single retry.
                uint time = GetTimeStamp();
                if (_containerSend.ContainsKey(time))
                {
                    Thread.Sleep(10);
                    time = GetTimeStamp();
                }
                if (timestamp != 0)
                {
                    _cancelTimeStamp[timestamp] = time;
                    solmetix.Log.CLogger.LOG_INFO(ModuleName, "2 Cancel FileRequest req time:{0}  real time:{1}", timestamp, time);
                }
                item.DataPkt.Pkt.Header.PluginID = plugID;
                item.DataPkt.Pkt.Header.FMT = sendType;
                item.DataPkt.Pkt.Header.Trans = TS_FILE_TRANS;
                item.DataPkt.Pkt.Header.Timestamp = time;
                item.SetAutoDel(autoDel);
                item.ReportProgress = cbProgress;
                // The item is stored before InQueueProcess so that, if the queue is full, a later
                // RemoveItem finds it and starts it.
                _containerSend[item.DataPkt.Pkt.Header.Timestamp] = item;
                InQueueProcess(ref _byItemSending, _containerSend, item);
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Commands go out as a plain data transfer with Trans TS_FILE_TRANS; the receiver joins
        /// them in ProcessCommand.
        /// </summary>
        public int SendCommand(ushort plugID, byte sendType, byte[] data, int dataLen)
        {
            return SendData(plugID, sendType, TS_FILE_TRANS, data, dataLen);
        }

        /// <summary>
        /// Splits a buffer into an info packet at index 1 and data packets from index 2 upward, all
        /// sharing one timestamp and TotalPkt. Returns -1 on bad input, a missing callback or any
        /// failed Send; packets already sent stay sent. Example with a 1000-byte Data area and
        /// dataLen 2500: two full packets and a 500-byte tail give TotalPkt 2 + 2 = 4, sent as
        /// indexes 1 to 4.
        /// </summary>
        public int SendData(ushort plugID, byte sendType, ushort transType, byte[] data, int dataLen)
        {
            if (data == null || dataLen <= 0) return -1;
            if (_cbSend == null) return -1;
            DataPacketOtm dataPkt = new DataPacketOtm();
            dataPkt.Pkt.Header.PluginID = plugID;
            dataPkt.Pkt.Header.FMT = sendType;
            dataPkt.Pkt.Header.Trans = transType;
            dataPkt.Pkt.Header.Timestamp = GetTimeStamp();
            // Data.Length is the payload capacity of one packet, so these give the count of full
            // packets and the size of the short last one.
            int totalPkt = dataLen / dataPkt.Pkt.Data.Length;
            int tailPktSize = dataLen % dataPkt.Pkt.Data.Length;
            // add also info packet
            totalPkt += (tailPktSize == 0) ? 1 : 2;
            dataPkt.Pkt.Header.TotalPkt = (uint)totalPkt;
            dataPkt.Pkt.Header.Reserve = 0;
            dataPkt.Pkt.Header.IndexPkt = 1; // info packet

            // dataLen,stamp
            int pos = 0;
            // Info payload: the timestamp as ASCII decimal digits, one byte skipped after it, then
            // dataLen as the four bytes BitConverter gives in machine byte order.
            byte[] stampString = Encoding.ASCII.GetBytes(string.Format("{0}", dataPkt.Pkt.Header.Timestamp));
            Array.Copy(stampString, 0, dataPkt.Pkt.Data, pos, stampString.Length);
            pos = stampString.Length + 1;
            byte[] dataLenBytes = BitConverter.GetBytes(dataLen);
            Array.Copy(dataLenBytes, 0, dataPkt.Pkt.Data, pos, dataLenBytes.Length);
            pos += dataLenBytes.Length;

            // Length counts the header plus the bytes used in Data, so the receiver can size the
            // payload without reading trailing zeros.
            dataPkt.Pkt.Header.Length = (ushort)(Marshal.SizeOf(typeof(DataPacketHeader)) + pos);
            dataPkt.UpdateCheckSum();
            if (Send(dataPkt) < 0) return -1;

            // n data out
            pos = 0;
            // The same packet object is reused for each data packet. The loop ends when pos
            // reaches dataLen; totalPkt includes the info packet that was already sent.
            for (int i = 0; i < totalPkt && pos < dataLen; i++)
            {
                Array.Clear(dataPkt.Pkt.Data, 0, dataPkt.Pkt.Data.Length); // reset zero first per round
                dataPkt.Pkt.Header.IndexPkt++;  // 2,3,4,5 ...
                int remainder = dataLen - pos;
                // Full packets copy Data.Length bytes; the last short one copies only the
                // remainder and records that in Length.
                if (remainder >= dataPkt.Pkt.Data.Length)
                {
                    Array.Copy(data, pos, dataPkt.Pkt.Data, 0, dataPkt.Pkt.Data.Length);
                    dataPkt.Pkt.Header.Length = (ushort)(Marshal.SizeOf(typeof(DataPacketHeader)) + dataPkt.Pkt.Data.Length);
                    pos += dataPkt.Pkt.Data.Length;
                }
                else
                {
                    Array.Copy(data, pos, dataPkt.Pkt.Data, 0, remainder);
                    dataPkt.Pkt.Header.Length = (ushort)(Marshal.SizeOf(typeof(DataPacketHeader)) + remainder);
                    pos += remainder;
                }
                // The checksum is recomputed after each change to payload, index and Length,
                // before sending.
                dataPkt.UpdateCheckSum();
                if (Send(dataPkt) < 0) return -1;
            }
            return RHS_SUCCESS;
        }

        /// <summary>
        /// Packets shorter than the header yield RHS_ERROR_PKTSIZE; an FMT outside the cases is
        /// ignored and yields RHS_SUCCESS. Requests are rewritten in place to their response FMT
        /// before handling, and the caller's packet object sees that change, so items and replies
        /// built from it carry the answering format. This overload leaves finished files on disk
        /// and reports names through rtFileName.
        /// </summary>
        public int RecvHandler(in DataPacketOtm data, ref string rtFileName, Action<byte> cbProgress, Action<long> cbTransferredIdx)
        {
            int res = RHS_SUCCESS;
            if (data.Pkt.Header.Length >= Marshal.SizeOf(typeof(DataPacketHeader)))
            {
                switch (data.Pkt.Header.FMT)
                {
                    case FMT_SERVER_REQUEST:
                        {
                            data.Pkt.Header.FMT = FMT_RESPONSE;
                            ProcessRequest(in data, cbProgress, cbTransferredIdx);
                            break;
                        }
                    case FMT_RESPONSE:
                    case FMT_SERVER_RESPONSE:
                        {
                            res = ProcessResponse(in data, ref rtFileName);
                            break;
                        }
                    case FMT_SERVER_AUTOPUSH:
                    case FMT_CLIENT_AUTOPUSH:
                        {
                            res = ProcessPush(in data, ref rtFileName);
                            break;
                        }
                    case FMT_CLIENT_REQUEST:
                        {
                            data.Pkt.Header.FMT = FMT_SERVER_RESPONSE;
                            ProcessRequest(in data, cbProgress, cbTransferredIdx);
                            break;
                        }
                    case FMT_SERVER_COMMAND:
                    case FMT_CLIENT_COMMAND:
                        {
                            res = ProcessCommand(in data, ref rtFileName);
                            break;
                        }
                    case FMT_SERVER_CMPT:
                    case FMT_CLIENT_CMPT:
                        {
                            res = ProcessCmpt(in data, ref rtFileName);
                            break;
                        }
                    case FMT_CANCEL:
                        {
                            ProcessCancel(in data);
                            break;
                        }
                    // A ping is answered by sending the same packet back with only FMT changed to
                    // FMT_PING_ACK.
                    case FMT_PING:
                        {
                            data.Pkt.Header.FMT = FMT_PING_ACK;
                            Send(data);
                            break;
                        }
                }
            }
            else
                res = RHS_ERROR_PKTSIZE;
            return res;
        }

        /// <summary>
        /// Same dispatch as the other overload, but finished transfers come back as a buffer and
        /// its length. Command and CMPT text becomes a buffer only once the last piece arrives; a
        /// failed conversion returns its RSMHS code instead of the RHS one.
        /// </summary>
        public int RecvHandler(in DataPacketOtm data, out byte[] finishedData, out long finishedDataLen, out string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            rtFileName = "";
            int res = RHS_SUCCESS;
            if (data.Pkt.Header.Length >= Marshal.SizeOf(typeof(DataPacketHeader)))
            {
                switch (data.Pkt.Header.FMT)
                {
                    case FMT_SERVER_REQUEST:
                        {
                            data.Pkt.Header.FMT = FMT_RESPONSE;
                            // This overload has no progress callbacks, so the serving item gets
                            // nulls.
                            ProcessRequest(in data, null, null);
                            break;
                        }
                    case FMT_RESPONSE:
                    case FMT_SERVER_RESPONSE:
                        {
                            res = ProcessResponse(in data, out finishedData, out finishedDataLen, ref rtFileName);
                            break;
                        }
                    case FMT_SERVER_AUTOPUSH:
                    case FMT_CLIENT_AUTOPUSH:
                        {
                            res = ProcessPush(in data, out finishedData, out finishedDataLen, ref rtFileName);
                            break;
                        }
                    case FMT_CLIENT_REQUEST:
                        {
                            data.Pkt.Header.FMT = FMT_SERVER_RESPONSE;
                            ProcessRequest(in data, null, null);
                            break;
                        }
                    case FMT_SERVER_COMMAND:
                    case FMT_CLIENT_COMMAND:
                        {
                            string resCommand = "";
                            res = ProcessCommand(in data, ref resCommand);
                            // Until the last piece arrives res is RHS_SUCCESS and finishedData
                            // stays null.
                            if (res != RHS_NEWCOMMAND) break;
                            int dataRes = ItemTransfer.StringToDataBuffer(resCommand, out finishedData, out finishedDataLen);
                            if (dataRes == RSMHS_SUCCESS) break;
                            res = dataRes;
                            break;
                        }
                    case FMT_SERVER_CMPT:
                    case FMT_CLIENT_CMPT:
                        {
                            string resCommand = "";
                            res = ProcessCmpt(in data, ref resCommand);
                            if (res != RHS_NEWCMPT) break;
                            int dataRes = ItemTransfer.StringToDataBuffer(resCommand, out finishedData, out finishedDataLen);
                            if (dataRes == RSMHS_SUCCESS) break;
                            res = dataRes;
                            break;
                        }
                    case FMT_CANCEL:
                        {
                            ProcessCancel(in data);
                            break;
                        }
                    case FMT_PING:
                        {
                            data.Pkt.Header.FMT = FMT_PING_ACK;
                            Send(data);
                            break;
                        }
                }
            }
            else
                res = RHS_ERROR_PKTSIZE;
            return res;
        }

        /// <summary>
        /// Cancels items in the send or receive dictionary for the packet's plugin and reports the
        /// name and file position of the last one cancelled through the ref arguments. A payload
        /// lists particular timestamps; otherwise every item of that plugin is cancelled. When send
        /// is true, a FMT_CANCEL copy of the packet goes to the peer afterwards.
        /// </summary>
        public void ClearData(in DataPacketOtm data, bool send, bool keepTmpFile, ref string fileName, ref long currFpPos)
        {
            _mutex.WaitOne();
            try
            {
                Dictionary<uint, ItemTransfer> curContainer = _containerSend;
                // A ref local lets the same code lower whichever counter belongs to the chosen
                // dictionary.
                ref byte byInProcFlag = ref _byItemSending;
                if (!send)
                {
                    curContainer = _containerRecv;
                    byInProcFlag = ref _byItemRecving;
                }
                solmetix.Log.CLogger.LOG_INFO(ModuleName, "1 ClearData type:{0} mapsize:{1} count:{2}", send ? "send" : "recv", curContainer.Count, byInProcFlag);
                if (data.Pkt.Header.Length > Marshal.SizeOf(typeof(DataPacketHeader)))
                {
                    // Payload layout: a 16-bit count, low byte first, then that many 32-bit stamps
                    // from offset 2. A zero count returns at once and skips the cancel echo;
                    // finally still releases the mutex.
                    ushort stampCnt = (ushort)((data.Pkt.Data[1] << 8) + data.Pkt.Data[0]);
                    if (stampCnt <= 0) return;
                    solmetix.Log.CLogger.LOG_INFO(ModuleName, "2 ClearData type:{0} mapsize:{1} count:{2} stampCnt:{3}", send ? "send" : "recv", curContainer.Count, byInProcFlag, stampCnt);

                    uint[] arrStamp = new uint[stampCnt];
                    for (int i = 0; i < stampCnt; i++)
                        arrStamp[i] = BitConverter.ToUInt32(data.Pkt.Data, 2 + i * 4);
                    for (ushort nStampindex = 0; nStampindex < stampCnt; nStampindex++)
                    {
                        uint stamp = arrStamp[nStampindex];
                        // A stamp missing here may be the peer's value for a request FileRequest
                        // registered under a local stamp, so _cancelTimeStamp is consulted. With
                        // no entry, 0 is stored for the stamp and it is skipped; FileRequest
                        // replaces that entry if a request with this stamp arrives later.
                        if (!curContainer.ContainsKey(arrStamp[nStampindex]))
                        {
                            if (!_cancelTimeStamp.ContainsKey(arrStamp[nStampindex]))
                            {
                                solmetix.Log.CLogger.LOG_INFO(ModuleName, "2-2 ClearData time:{0}", arrStamp[nStampindex]);
                                _cancelTimeStamp[arrStamp[nStampindex]] = 0;
                                continue;
                            }

                            // The mapped local stamp may already be gone, and then this stamp is
                            // skipped too.
                            bool notfind = curContainer.ContainsKey(_cancelTimeStamp[arrStamp[nStampindex]]) ? false : true;
                            solmetix.Log.CLogger.LOG_INFO(ModuleName, "2-3 ClearData req time:{0}  real time:{1}   {2}", arrStamp[nStampindex], _cancelTimeStamp[arrStamp[nStampindex]], notfind ? "not find" : "find");
                            if (notfind) continue;
                            stamp = _cancelTimeStamp[arrStamp[nStampindex]];
                        }
                        ItemTransfer item = curContainer[stamp];
                        // Timestamps can repeat across plugins, so an item owned by another plugin
                        // ID is left alone.
                        if (item == null || item.DataPkt.Pkt.Header.PluginID != data.Pkt.Header.PluginID)
                            continue;
                        // The counter is lowered for each cancelled item, whether it was running
                        // or still queued.
                        if (byInProcFlag > 0)
                            byInProcFlag--;
                        fileName = item.FileName;
                        currFpPos = item.GetCurrFpPos();
                        // Temp files are never kept in this branch, whatever keepTmpFile says.
                        TerminateItem(item, keepTmpFile: false);
                        curContainer.Remove(stamp);
                        solmetix.Log.CLogger.LOG_INFO(ModuleName, "2-1 ClearData type:{0} mapsize:{1}  count:{2}  nStampindex:{3}  name:{4} fppos:{5}",
                            send ? "send" : "recv", curContainer.Count, byInProcFlag, nStampindex, fileName != null ? fileName : "", currFpPos);
                    }
                }
                else
                {
                    solmetix.Log.CLogger.LOG_INFO(ModuleName, "3 ClearData type:{0} mapsize:{1}  count:{2}", send ? "send" : "recv", curContainer.Count, byInProcFlag);
                    // Keys are collected and removed after the loop because a Dictionary cannot
                    // change while it is being enumerated.
                    List<uint> keys = new List<uint>();
                    foreach (var pair in curContainer)
                    {
                        ItemTransfer item = pair.Value;
                        if (item == null || item.DataPkt.Pkt.Header.PluginID != data.Pkt.Header.PluginID)
                            continue;
                        if (byInProcFlag > 0)
                            byInProcFlag--;
                        fileName = item.FileName;
                        currFpPos = item.GetCurrFpPos();
                        solmetix.Log.CLogger.LOG_INFO(ModuleName, "3-1 ClearData type:{0} mapsize:{1}  count:{2}  name:{3} fppos:{4}",
                            send ? "send" : "recv", curContainer.Count, byInProcFlag, fileName != null ? fileName : "", currFpPos);
                        // Only this branch honours keepTmpFile.
                        TerminateItem(item, keepTmpFile: keepTmpFile);
                        keys.Add(pair.Key);
                    }
                    foreach (var key in keys)
                        curContainer.Remove(key);
                    solmetix.Log.CLogger.LOG_INFO(ModuleName, "3-2 ClearData type:{0} mapsize:{1}  count:{2}  name:{3} fppos:{4}",
                            send ? "send" : "recv", curContainer.Count, byInProcFlag, fileName != null ? fileName : "", currFpPos);
                }
                // The echo flips direction: a TS_FILE_CANCEL_RCV packet goes out as
                // TS_FILE_CANCEL_SND, and anything else as TS_FILE_CANCEL_RCV. ProcessCancel
                // accepts either value and clears the receive dictionary.
                if (send)
                {
                    DataPacketOtm pkt = data.Copy();
                    pkt.Pkt.Header.FMT = FMT_CANCEL;
                    if (pkt.Pkt.Header.Trans == TS_FILE_CANCEL_RCV)
                        pkt.Pkt.Header.Trans = TS_FILE_CANCEL_SND;
                    else
                        pkt.Pkt.Header.Trans = TS_FILE_CANCEL_RCV;
                    pkt.UpdateCheckSum();
                    Send(pkt);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Cancels every item of one plugin: the receive side first with no notice, then the send
        /// side with a cancel sent out. It also drops the plugin's folder mapping. Only the plugin
        /// ID is set on the new packet passed to ClearData. Setting Trans to TS_FILE_CANCEL_SND
        /// before the second call makes the echoed cancel carry TS_FILE_CANCEL_RCV.
        /// </summary>
        public void CleanupPlugIn(ushort plugID, bool bKeepTmpFile = false)
        {
            string fileName = null;
            long fpPos = 0;
            solmetix.Log.CLogger.LOG_INFO(ModuleName, "CleanupPlugIn({0})..start", plugID);
            DataPacketOtm data = new DataPacketOtm();
            data.Pkt.Header.PluginID = plugID;
            ClearData(in data, false, bKeepTmpFile, ref fileName, ref fpPos);
            data.Pkt.Header.Trans = TS_FILE_CANCEL_SND;
            ClearData(in data, true, bKeepTmpFile, ref fileName, ref fpPos);
            RemovePlugIdAndFolder(plugID);
            solmetix.Log.CLogger.LOG_INFO(ModuleName, "CleanupPlugIn({0})..end", plugID);
        }

        /// <summary>
        /// Copied into each new ItemTransfer through SetSupportFile64, like SupportAck.
        /// </summary>
        public bool SupportFile64
        {
            get;
            set;
        }

        /// <summary>
        /// Prefixes "[DataCH]", adding a space unless the message already starts with a bracketed
        /// tag. Nothing is logged when no callback was given.
        /// </summary>
        void DumpLog(string message)
        {
            if (_cbLog != null)
            {
                    if (message[0] == '[')
                        _cbLog("[DataCH]" + message);
                    else
                        _cbLog("[DataCH] " + message);
            }
        }

        /// <summary>
        /// Items are given this method too, so every outgoing packet passes here. The callback's
        /// result is returned, and SendData treats a negative value as failure.
        /// </summary>
        private int Send(DataPacketOtm dataPkt)
        {
            return _cbSend(JalbeLio.TLV_TYPE.SR_Packet, dataPkt, 1460);
        }

        /// <summary>
        /// Stops each item with the default timeout, then empties the dictionary, all under _mutex.
        /// </summary>
        private void ClearContainer(Dictionary<uint, ItemTransfer> container)
        {
            _mutex.WaitOne();
            try
            {
                foreach (var pair in container)
                    TerminateItem(pair.Value, DEF_TERMINATE_TIMEOUT);
                container.Clear();
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        private void ClearContainer(Dictionary<ushort, string> container)
        {
            _mutex.WaitOne();
            try
            {
                container.Clear();
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Packs the eight HHmmssff digits of local time into one nibble each, most significant
        /// first. Example: 13:45:07.89 gives "13450789" and so 0x13450789. The largest value,
        /// 0x23595999, fits a uint. Values repeat every day, and two calls in the same hundredth of
        /// a second return the same stamp.
        /// </summary>
        private uint GetTimeStamp()
        {
            string strTimestamp = DateTime.Now.ToString("HHmmssff");
            uint timestamp = 0;    //2^32 ~ 42.94967296  hhmmssff

            for (int i = 0, j = 7; i < 8; i++, j--)
            {
                timestamp = timestamp + (Convert.ToUInt32(strTimestamp.Substring(i, 1)) << (4 * j));
            }
            return timestamp;
        }

        /// <summary>
        /// TS_FILE_TRANS starts serving a file and TS_REQ_PKT asks existing items to resend; other
        /// Trans values are ignored.
        /// </summary>
        private void ProcessRequest(in DataPacketOtm dataPkt, Action<byte> cbProgress, Action<long> cbTransferredIdx)
        {
            switch (dataPkt.Pkt.Header.Trans)
            {
                case TS_FILE_TRANS:
                    RequestFile(in dataPkt, cbProgress, cbTransferredIdx);
                    break;
                case TS_REQ_PKT:
                    RequestPkt(in dataPkt);
                    break;
            }
        }

        /// <summary>
        /// While a transfer runs, each packet goes to ResponseFile. Once it reports a finished file
        /// or buffer, the item is removed from both dictionaries, which may start a waiting item.
        /// Error and done codes end the item without ResponseFile; the name is read first because
        /// RemoveItem disposes the item. Only TS_DONE calls ProcTsDone on the sending item.
        /// </summary>
        private int ProcessResponse(in DataPacketOtm dataPkt, ref string rtFileName)
        {
            int res = RHS_SUCCESS;
            switch (dataPkt.Pkt.Header.Trans)
            {
                case TS_FILE_TRANS:
                case TS_FILE_TRANS_ACK:
                    res = ResponseFile(in dataPkt, ref rtFileName);
                    if (RHS_NEWFILENOTIFY == res || RHS_NEW_MEM_DATA == res)
                    {
                        RemoveItem(dataPkt.Pkt.Header, ref _byItemRecving, _containerRecv);
                        RemoveItem(dataPkt.Pkt.Header, ref _byItemSending, _containerSend);
                    }
                    break;
                case TS_FILE_ERRMD5:
                case TS_FILE_NOTEXIST:
                case TS_DONE:
                    GetPushFileName(in dataPkt, ref rtFileName);
                    RemoveItem(dataPkt.Pkt.Header, ref _byItemRecving, _containerRecv);
                    RemoveItem(dataPkt.Pkt.Header, ref _byItemSending, _containerSend, (dataPkt.Pkt.Header.Trans == TS_DONE));
                    break;
            }
            return res;
        }

        /// <summary>
        /// Mirrors the file overload but hands finished data back in memory; finishedData stays
        /// null for error and done codes.
        /// </summary>
        private int ProcessResponse(in DataPacketOtm dataPkt, out byte[] finishedData, out long finishedDataLen, ref string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            int res = RHS_SUCCESS;
            switch (dataPkt.Pkt.Header.Trans)
            {
                case TS_FILE_TRANS:
                case TS_FILE_TRANS_ACK:
                    res = ResponseFile(in dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
                    if (RHS_NEWFILENOTIFY == res || RHS_NEW_MEM_DATA == res)
                    {
                        RemoveItem(dataPkt.Pkt.Header, ref _byItemRecving, _containerRecv);
                        RemoveItem(dataPkt.Pkt.Header, ref _byItemSending, _containerSend);
                    }
                    break;
                case TS_FILE_ERRMD5:
                case TS_FILE_NOTEXIST:
                case TS_DONE:
                    finishedData = null;
                    GetPushFileName(in dataPkt, ref rtFileName);
                    RemoveItem(dataPkt.Pkt.Header, ref _byItemRecving, _containerRecv);
                    RemoveItem(dataPkt.Pkt.Header, ref _byItemSending, _containerSend, (dataPkt.Pkt.Header.Trans == TS_DONE));
                    break;
            }
            return res;
        }

        /// <summary>
        /// A push is keyed by the sender's timestamp, and only a finished file removes it here. The
        /// timestamp-only RemoveItem ignores plugin IDs and starts no queued item.
        /// </summary>
        private int ProcessPush(in DataPacketOtm dataPkt, ref string rtFileName)
        {
            int res = RHS_SUCCESS;
            switch (dataPkt.Pkt.Header.Trans)
            {
                case TS_FILE_TRANS:
                case TS_FILE_TRANS_ACK:
                    res = ResponsePushFile(in dataPkt, ref rtFileName);
                    if (RHS_NEWFILENOTIFY == res)
                        RemoveItem(dataPkt.Pkt.Header.Timestamp);
                    break;
            }
            return res;
        }

        /// <summary>
        /// Unlike the file-only overload, a finished in-memory buffer also removes the item.
        /// </summary>
        private int ProcessPush(in DataPacketOtm dataPkt, out byte[] finishedData, out long finishedDataLen, ref string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            int res = RHS_SUCCESS;
            switch (dataPkt.Pkt.Header.Trans)
            {
                case TS_FILE_TRANS:
                case TS_FILE_TRANS_ACK:
                    res = ResponsePushFile(in dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
                    if (RHS_NEWFILENOTIFY == res || RHS_NEW_MEM_DATA == res)
                        RemoveItem(dataPkt.Pkt.Header.Timestamp);
                    break;
            }
            return res;
        }

        /// <summary>
        /// Index 1 is SendData's info packet and gives an empty result. With TotalPkt of 2 or less
        /// the single data packet is the whole command. Longer commands are appended per timestamp
        /// in arrival order and returned when IndexPkt equals TotalPkt. Example: with TotalPkt 4,
        /// packet 4 returns the text of packets 2, 3 and 4 joined.
        /// </summary>
        private int ProcessCommand(in DataPacketOtm dataPkt, ref string rtCommand)
        {
            if (dataPkt == null || rtCommand == null) return RHS_ERROR_PARAMETERS;
            if (1 == dataPkt.Pkt.Header.IndexPkt)
            {
                rtCommand = "";
                return RHS_SUCCESS;
            }
            // The text length is Length minus the header size, so zeros after the payload in Data
            // are left out.
            string command = Encoding.UTF8.GetString(dataPkt.Pkt.Data, 0, dataPkt.Pkt.Header.Length - Marshal.SizeOf(typeof(DataPacketHeader)));
            if (dataPkt.Pkt.Header.TotalPkt <= 2)
            {   // only one packet
                rtCommand = command;
                return RHS_NEWCOMMAND;
            }
            _mutexCommand.WaitOne();
            try
            {
                if (!_containerCommand.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    _containerCommand[dataPkt.Pkt.Header.Timestamp] = command;
                else
                {
                    _containerCommand[dataPkt.Pkt.Header.Timestamp] += command;
                    if (dataPkt.Pkt.Header.IndexPkt == dataPkt.Pkt.Header.TotalPkt)
                    {
                        rtCommand = _containerCommand[dataPkt.Pkt.Header.Timestamp];
                        _containerCommand.Remove(dataPkt.Pkt.Header.Timestamp);
                        return RHS_NEWCOMMAND;
                    }
                }
            }
            finally
            {
                _mutexCommand.ReleaseMutex();
            }
            return RHS_SUCCESS;
        }

        /// <summary>
        /// Same joining as ProcessCommand, decoding ASCII instead of UTF-8 and returning
        /// RHS_NEWCMPT. Both share _containerCommand, keyed only by timestamp.
        /// </summary>
        private int ProcessCmpt(in DataPacketOtm dataPkt, ref string rtCommand)
        {
            if (dataPkt == null || rtCommand == null) return RHS_ERROR_PARAMETERS;
            if (1 == dataPkt.Pkt.Header.IndexPkt)
            {
                rtCommand = "";
                return RHS_SUCCESS;
            }
            string command = Encoding.ASCII.GetString(dataPkt.Pkt.Data, 0, dataPkt.Pkt.Header.Length - Marshal.SizeOf(typeof(DataPacketHeader)));
            if (dataPkt.Pkt.Header.TotalPkt <= 2)
            {   // only one packet
                rtCommand = command;
                return RHS_NEWCMPT;
            }
            _mutexCommand.WaitOne();
            try
            {
                if (!_containerCommand.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    _containerCommand[dataPkt.Pkt.Header.Timestamp] = command;
                else
                {
                    _containerCommand[dataPkt.Pkt.Header.Timestamp] += command;
                    if (dataPkt.Pkt.Header.IndexPkt == dataPkt.Pkt.Header.TotalPkt)
                    {
                        rtCommand = _containerCommand[dataPkt.Pkt.Header.Timestamp];
                        _containerCommand.Remove(dataPkt.Pkt.Header.Timestamp);
                        return RHS_NEWCMPT;
                    }
                }
            }
            finally
            {
                _mutexCommand.ReleaseMutex();
            }
            return RHS_SUCCESS;
        }

        /// <summary>
        /// Looks only in the send dictionary and leaves rtFileName unchanged for an unknown stamp;
        /// always returns RHS_SUCCESS.
        /// </summary>
        private int GetPushFileName(in DataPacketOtm dataPkt, ref string rtFileName)
        {
            _mutex.WaitOne();
            try
            {
                if (_containerSend.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    rtFileName = _containerSend[dataPkt.Pkt.Header.Timestamp].FileName;
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
            return RHS_SUCCESS;
        }

        /// <summary>
        /// Handles packets answering this side's request. A known stamp feeds its sending item. For
        /// an unknown stamp, an ACK goes to a receiving item with that stamp, if any. Any other
        /// packet creates a new sending item, named by the payload's ASCII bytes before the first
        /// zero and placed in the plugin's folder. The early return still releases the mutex
        /// through finally.
        /// </summary>
        private int ResponseFile(in DataPacketOtm dataPkt, ref string rtFileName)
        {
            int res = RHS_SUCCESS;
            _mutex.WaitOne();
            try
            {
                if (_containerSend.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    res = _containerSend[dataPkt.Pkt.Header.Timestamp].RecvResPkt(dataPkt, ref rtFileName);
                else
                {
                    if (dataPkt.Pkt.Header.Trans == TS_FILE_TRANS_ACK)
                    {
                        if (_containerRecv.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                        {
                            _containerRecv[dataPkt.Pkt.Header.Timestamp].PacketAck();
                        }
                        return res;
                    }

                    ItemTransfer item = new ItemTransfer(Send, null, null, _cbLog);
                    item.SetSupportAck(SupportAck);
                    item.SetSupportFile64(SupportFile64);
                    item.DataPkt.Pkt.Header.Timestamp = dataPkt.Pkt.Header.Timestamp;
                    item.DataPkt.Pkt.Header.PluginID = dataPkt.Pkt.Header.PluginID;
                    item.DataPkt.Pkt.Header.FMT = dataPkt.Pkt.Header.FMT;
                    item.FileName = Encoding.ASCII.GetString(dataPkt.Pkt.Data.TakeWhile(b => !b.Equals(0)).ToArray());
                    item.FilePath = FindPlugIdFolder(dataPkt.Pkt.Header.PluginID, true);
                    _containerSend[dataPkt.Pkt.Header.Timestamp] = item;
                    res = item.RecvResPkt(dataPkt, ref rtFileName);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
            return res;
        }

        /// <summary>
        /// In-memory twin of the other ResponseFile; the finished buffer comes out through
        /// finishedData.
        /// </summary>
        private int ResponseFile(in DataPacketOtm dataPkt, out byte[] finishedData, out long finishedDataLen, ref string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            int res = RHS_SUCCESS;
            _mutex.WaitOne();
            try
            {
                if (_containerSend.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    res = _containerSend[dataPkt.Pkt.Header.Timestamp].RecvResPkt(dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
                else
                {
                    if (dataPkt.Pkt.Header.Trans == TS_FILE_TRANS_ACK)
                    {
                        if (_containerRecv.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                        {
                            _containerRecv[dataPkt.Pkt.Header.Timestamp].PacketAck();
                        }
                        return res;
                    }

                    ItemTransfer item = new ItemTransfer(Send, null, null, _cbLog);
                    item.SetSupportAck(SupportAck);
                    item.SetSupportFile64(SupportFile64);
                    item.DataPkt.Pkt.Header.Timestamp = dataPkt.Pkt.Header.Timestamp;
                    item.DataPkt.Pkt.Header.PluginID = dataPkt.Pkt.Header.PluginID;
                    item.DataPkt.Pkt.Header.FMT = dataPkt.Pkt.Header.FMT;
                    item.FileName = Encoding.ASCII.GetString(dataPkt.Pkt.Data.TakeWhile(b => !b.Equals(0)).ToArray());
                    item.FilePath = FindPlugIdFolder(dataPkt.Pkt.Header.PluginID, true);
                    _containerSend[dataPkt.Pkt.Header.Timestamp] = item;
                    res = item.RecvResPkt(dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
            return res;
        }

        /// <summary>
        /// Counterpart of ResponseFile for pushes. Receiving items live in _containerRecv, and an
        /// ACK with no receiving item goes to a sending item with the same stamp.
        /// </summary>
        private int ResponsePushFile(in DataPacketOtm dataPkt, ref string rtFileName)
        {
            int res = RHS_SUCCESS;
            _mutex.WaitOne();
            try
            {
                if (_containerRecv.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    res = _containerRecv[dataPkt.Pkt.Header.Timestamp].RecvResPkt(dataPkt, ref rtFileName);
                else
                {
                    if (dataPkt.Pkt.Header.Trans == TS_FILE_TRANS_ACK)
                    {
                        if (_containerSend.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                        {
                            _containerSend[dataPkt.Pkt.Header.Timestamp].PacketAck();
                        }
                        return res;
                    }

                    ItemTransfer item = new ItemTransfer(Send, null, null, _cbLog);
                    item.SetSupportAck(SupportAck);
                    item.SetSupportFile64(SupportFile64);
                    item.DataPkt.Pkt.Header.Timestamp = dataPkt.Pkt.Header.Timestamp;
                    item.DataPkt.Pkt.Header.PluginID = dataPkt.Pkt.Header.PluginID;
                    item.DataPkt.Pkt.Header.FMT = dataPkt.Pkt.Header.FMT;
                    item.FileName = Encoding.ASCII.GetString(dataPkt.Pkt.Data.TakeWhile(b => !b.Equals(0)).ToArray());
                    item.FilePath = FindPlugIdFolder(dataPkt.Pkt.Header.PluginID, true);
                    _containerRecv[dataPkt.Pkt.Header.Timestamp] = item;
                    res = item.RecvResPkt(dataPkt, ref rtFileName);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
            return res;
        }

        /// <summary>
        /// As the file-only version, but when SupportAck is on a new receiving item gets RSV_ACK
        /// set in its header.
        /// </summary>
        private int ResponsePushFile(in DataPacketOtm dataPkt, out byte[] finishedData, out long finishedDataLen, ref string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            int res = RHS_SUCCESS;
            _mutex.WaitOne();
            try
            {
                if (_containerRecv.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    res = _containerRecv[dataPkt.Pkt.Header.Timestamp].RecvResPkt(dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
                else
                {
                    if (dataPkt.Pkt.Header.Trans == TS_FILE_TRANS_ACK)
                    {
                        if (_containerSend.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                        {
                            _containerSend[dataPkt.Pkt.Header.Timestamp].PacketAck();
                        }
                        return res;
                    }

                    ItemTransfer item = new ItemTransfer(Send, null, null, _cbLog);
                    item.SetSupportAck(SupportAck);
                    item.SetSupportFile64(SupportFile64);
                    item.DataPkt.Pkt.Header.Timestamp = dataPkt.Pkt.Header.Timestamp;
                    item.DataPkt.Pkt.Header.PluginID = dataPkt.Pkt.Header.PluginID;
                    item.DataPkt.Pkt.Header.FMT = dataPkt.Pkt.Header.FMT;
                    item.FileName = Encoding.ASCII.GetString(dataPkt.Pkt.Data.TakeWhile(b => !b.Equals(0)).ToArray());
                    item.FilePath = FindPlugIdFolder(dataPkt.Pkt.Header.PluginID, true);
                    if (SupportAck)
                    {
                        item.DataPkt.Pkt.Header.Reserve |= RSV_ACK;
                    }
                    _containerRecv[dataPkt.Pkt.Header.Timestamp] = item;
                    res = item.RecvResPkt(dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
            return res;
        }

        /// <summary>
        /// Serves a peer's request for a file. The name is the payload up to the first zero byte,
        /// resolved with ParseFilePath. It is served only when its full path lies inside the
        /// plugin's folder or the default folder. Accepted requests, empty files included, become
        /// receiving items under the requester's timestamp, so later ACKs, resend requests and
        /// cancels find them. Others get a header-only TS_FILE_NOTEXIST reply.
        /// </summary>
        private void RequestFile(in DataPacketOtm dataPkt, Action<byte> cbProgress, Action<long> cbTransferredIdx)
        {
            string name = Encoding.ASCII.GetString(dataPkt.Pkt.Data.TakeWhile(b => !b.Equals(0)).ToArray());
            string fp, fpName;
            string file = ParseFilePath(dataPkt.Pkt.Header.PluginID, name, out fpName, out fp);
            long fileSize;
            try
            {
                // A path outside the folder, a failed normalization or a failed size lookup all
                // count as not found, the same as a missing file.
                if (IsInsideFolder(file, FindPlugIdFolder(dataPkt.Pkt.Header.PluginID, true)))
                    fileSize = new FileInfo(file).Length;
                else
                    fileSize = -1;
            }
            catch (Exception)
            {
                fileSize = -1;
            }
            if (fileSize != -1)
            {
                _mutex.WaitOne();
                try
                {
                    ItemTransfer item = new ItemTransfer(Send, cbProgress, cbTransferredIdx, _cbLog);
                    item.SetSupportAck(SupportAck);
                    item.SetSupportFile64(SupportFile64);
                    item.DataPkt.Pkt.Header.Timestamp = dataPkt.Pkt.Header.Timestamp;
                    item.DataPkt.Pkt.Header.PluginID = dataPkt.Pkt.Header.PluginID;
                    item.DataPkt.Pkt.Header.FMT = dataPkt.Pkt.Header.FMT;
                    item.DataPkt.Pkt.Header.Trans = dataPkt.Pkt.Header.Trans;
                    item.FileName = fpName;
                    item.FilePath = fp;
                    _containerRecv[item.DataPkt.Pkt.Header.Timestamp] = item;
                    InQueueProcess(ref _byItemRecving, _containerRecv, item);
                }
                finally
                {
                    _mutex.ReleaseMutex();
                }
            }
            else
            {
                // The reply is a copy, so the incoming packet is left unchanged.
                DataPacketOtm pkt = dataPkt.Copy();
                pkt.Pkt.Header.Trans = TS_FILE_NOTEXIST;
                pkt.Pkt.Header.Length = (ushort)Marshal.SizeOf(typeof(DataPacketHeader));
                pkt.UpdateCheckSum();
                Send(pkt);
            }
        }

        /// <summary>
        /// Forwards a resend request to any item under the stamp in either dictionary; plugin IDs
        /// are not compared.
        /// </summary>
        private void RequestPkt(in DataPacketOtm dataPkt)
        {
            _mutex.WaitOne();
            try
            {
                if (_containerRecv.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    _containerRecv[dataPkt.Pkt.Header.Timestamp].SendReqPkt(dataPkt);
                if (_containerSend.ContainsKey(dataPkt.Pkt.Header.Timestamp))
                    _containerSend[dataPkt.Pkt.Header.Timestamp].SendReqPkt(dataPkt);
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Both cancel directions clear only the receive dictionary, with send false so no cancel
        /// is echoed back; other Trans values are ignored.
        /// </summary>
        private void ProcessCancel(in DataPacketOtm dataPkt)
        {
            switch (dataPkt.Pkt.Header.Trans)
            {
                case TS_FILE_CANCEL_RCV:
                case TS_FILE_CANCEL_SND:
                    {
                        string fileName = "";
                        long fpPos = 0;
                        ClearData(in dataPkt, false, false, ref fileName, ref fpPos);
                        break;
                    }
            }
        }

        /// <summary>
        /// Stop is called first, then the temp file is deleted unless kept, then Join is called
        /// with timeout. After that the log entry is written when setLog is set or removed
        /// otherwise, and the item is disposed. Removing it from its dictionary is left to the
        /// caller.
        /// </summary>
        private void TerminateItem(ItemTransfer item, ushort timeout = DEF_TERMINATE_TIMEOUT, bool keepTmpFile = false, bool setLog = false)
        {
            if (item == null) return;
            item.Stop();
            item.DeleteTmpFile(keepTmpFile);
            item.Join(timeout);
            if (_trnsLog != null)
            {
                if (setLog)
                    _trnsLog.WriteInfo(item);
                else
                    _trnsLog.RemoveInfo(item);
            }
            item.Dispose();
        }

        /// <summary>
        /// Both paths are normalized, so ".." segments are resolved before comparing. The trailing
        /// backslash stops a sibling with a longer name from matching: with folder "C:\data",
        /// "C:\database\x" fails while "C:\data\x" passes. Case is ignored, and any exception
        /// returns false.
        /// </summary>
        private static bool IsInsideFolder(string file, string folder)
        {
            try
            {
                string baseFull = Path.GetFullPath(folder);
                if (!baseFull.EndsWith("\\"))
                    baseFull += "\\";
                string fullPath = Path.GetFullPath(file);
                return fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns only the resolved full name and discards the parts.
        /// </summary>
        private string ParseFilePath(ushort plugID, string file)
        {
            string nameOnly, pathOnly;
            return ParseFilePath(plugID, file, out nameOnly, out pathOnly);
        }
        /// <summary>
        /// A backslash after the first character makes the string a path of its own: "C:\x\a.txt"
        /// gives name "a.txt", path "C:\x\" and is returned as is. Otherwise the whole string is
        /// the name and the plugin folder, or the default one, is put in front: "a.txt" with folder
        /// "D:\p\" returns "D:\p\a.txt". Null counts as empty.
        /// </summary>
        private string ParseFilePath(ushort plugID, string file, out string rtName, out string rtPath)
        {
            int separate = 0;
            string fileResult = (file == null) ? "" : file;
            if (fileResult.Length > 0)
                separate = fileResult.LastIndexOf('\\');
            if (separate > 0)
            {
                rtName = fileResult.Substring(separate + 1);
                rtPath = fileResult.Substring(0, separate + 1);
                return fileResult;
            }
            else
            {
                rtName = fileResult;
                rtPath = FindPlugIdFolder(plugID, true);
                return FindPlugIdFolder(plugID, true) + fileResult;
            }
        }

        /// <summary>
        /// Keeps at most MAX_ITEMPROC items running in a dictionary, counted by inProcFlag. At the
        /// cap, items that report a processing error are terminated and removed first, each freeing
        /// one slot. Below the cap, the given item is started; with no item given, the first idle
        /// entry in dictionary order is started, skipping any that is finished, ended or
        /// client-requested. At most one item starts per call. Callers hold _mutex; this method
        /// takes no lock.
        /// </summary>
        private void InQueueProcess(ref byte inProcFlag, Dictionary<uint, ItemTransfer> container = null, ItemTransfer item = null)
        {
            if (container == null) return;
            if (inProcFlag >= MAX_ITEMPROC)
            {
                List<uint> keys = new List<uint>();
                foreach (var pair in container)
                {
                    if (pair.Value.IsProcError())
                    {
                        DumpLog(string.Format("[{0:D08}]  InQueueProcess Z - remove proc error item ({1})",
                            pair.Value.DataPkt.Pkt.Header.Timestamp, inProcFlag));
                        TerminateItem(pair.Value);
                        keys.Add(pair.Key);
                    }
                }
                foreach (var key in keys)
                {
                    inProcFlag--;
                    container.Remove(key);
                }
            }
            if (inProcFlag < MAX_ITEMPROC)
            {
                if (item != null)
                {
                    item.Start();
                    inProcFlag++;
                    return;
                }
                foreach (var pair in container)
                {
                    if (!pair.Value.IsRunning() && !pair.Value.IsFinishSend() && !pair.Value.IsProcEnd() && !pair.Value.IsClientRequested())
                    {
                        pair.Value.Start();
                        inProcFlag++;
                        return;
                    }
                }
            }
            else if (item != null)
                DumpLog(string.Format("[{0:D08}]  InQueueProcess - waiting for queue processing A Que({1})- [{2:X02}] {3}",
                    item.DataPkt.Pkt.Header.Timestamp, inProcFlag, item.DataPkt.Pkt.Header.FMT, item.FileName));
            else
                DumpLog(string.Format("[KNOWN]  InQueueProcess - waiting for queue processing B Que({0})- [--] -", inProcFlag));
        }

        /// <summary>
        /// Returns "" for an unmapped plugin unless retDefault asks for _defaultPath instead.
        /// </summary>
        private string FindPlugIdFolder(ushort plugID, bool retDefault = false)
        {
            string path = "";
            _mutexPlugIdPath.WaitOne();
            try
            {
                if (_containerPlugIdPath.ContainsKey(plugID))
                    path = _containerPlugIdPath[plugID];
                if (retDefault && path.Length == 0)
                    path = _defaultPath;
            }
            finally
            {
                _mutexPlugIdPath.ReleaseMutex();
            }
            return path;
        }
        /// <summary>
        /// Replaces any folder already mapped for the plugin.
        /// </summary>
        private void AddPlugIdAndFolder(ushort plugID, string path)
        {
            _mutexPlugIdPath.WaitOne();
            try
            {
                _containerPlugIdPath[plugID] = path;
            }
            finally
            {
                _mutexPlugIdPath.ReleaseMutex();
            }
        }

        private void RemovePlugIdAndFolder(ushort plugID)
        {
            _mutexPlugIdPath.WaitOne();
            try
            {
                if (_containerPlugIdPath.ContainsKey(plugID))
                    _containerPlugIdPath.Remove(plugID);
            }
            finally
            {
                _mutexPlugIdPath.ReleaseMutex();
            }
        }

        /// <summary>
        /// Takes no lock, so _mutex must be held around the call.
        /// </summary>
        private ItemTransfer FindItem(uint timestamp, bool send = true)
        {
            Dictionary<uint, ItemTransfer> curContainer = send ? _containerSend : _containerRecv;
            if (!curContainer.ContainsKey(timestamp))
                return null;
            return curContainer[timestamp];
        }

        /// <summary>
        /// Ends the item under the header's timestamp when its plugin ID matches, clears its cancel
        /// entry and frees its slot, then tries to start a waiting item. Once the dictionary is
        /// empty, the counter is reset to 0 because nothing is left to count.
        /// </summary>
        private void RemoveItem(in DataPacketHeader header, ref byte byInProcFlag, Dictionary<uint, ItemTransfer> container, bool procTsDone = false)
        {
            _mutex.WaitOne();
            try
            {
                if (container.ContainsKey(header.Timestamp))
                {
                    ItemTransfer item = container[header.Timestamp];
                    // cross plugin has the same timestamp
                    if (header.PluginID == item.DataPkt.Pkt.Header.PluginID)
                    {
                        if (procTsDone)
                            item.ProcTsDone();
                        _cancelTimeStamp.Remove(header.Timestamp);
                        if (byInProcFlag > 0)
                            byInProcFlag--;
                        TerminateItem(item);
                        container.Remove(header.Timestamp);
                    }
                }
                else
                {
                    solmetix.Log.CLogger.LOG_INFO(ModuleName, "[{0}]  RemoveItem - Que({1}) not found", header.Timestamp, byInProcFlag);
                }
                if (container.Count > 0)
                    InQueueProcess(ref byInProcFlag, container);
                else
                    byInProcFlag = 0;
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Removes the stamp from both dictionaries whatever the plugin, lowering a counter only
        /// for an item that is still running. No waiting item is started here.
        /// </summary>
        private void RemoveItem(uint timestamp, bool keepTmp = false, bool setLog = false)
        {
            _mutex.WaitOne();
            try
            {
                if (_containerRecv.ContainsKey(timestamp))
                {
                    ItemTransfer item = _containerRecv[timestamp];
                    if (item.IsRunning())
                    {
                        if (_byItemRecving > 0)
                            _byItemRecving--;
                    }
                    TerminateItem(item, keepTmpFile: keepTmp, setLog: setLog);
                    _containerRecv.Remove(timestamp);
                }
                if (_containerSend.ContainsKey(timestamp))
                {
                    ItemTransfer item = _containerSend[timestamp];
                    if (item.IsRunning())
                    {
                        if (_byItemSending > 0)
                            _byItemSending--;
                    }
                    TerminateItem(item, keepTmpFile: keepTmp, setLog: setLog);
                    _containerSend.Remove(timestamp);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

    }
}
