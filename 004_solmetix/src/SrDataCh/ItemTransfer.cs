using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using solmetix.Common;

namespace solmetix.SrDataCh
{
    /// <summary>
    /// One file (or one block of memory data) moving over the data channel, keyed by the header
    /// timestamp.
    /// Packet 1 is the info packet: the name in ASCII and a 0, the size (4 bytes, or 8 with
    /// RSV_LARGEFILE) and, for a file, its MD5 (16 bytes). Packets 2..TotalPkt carry the data in
    /// order, one full Data block each but the last. A name that is the decimal timestamp marks
    /// memory data, as DataChannel.SendData sends it.
    /// The sending side runs as a thread: a request item sends the request packet (the name) and
    /// then receives the file through RecvResPkt; any other item sends its file. With RSV_ACK the
    /// receiver acknowledges each round of PKTCOUNT_PER_ROUND data packets and the sender waits for
    /// it. The receiver asks again for packets that are missing (TS_REQ_PKT, through a
    /// LostPktTransfer), writes to a temporary file, checks the MD5, renames the file and answers
    /// TS_DONE, or TS_FILE_ERRMD5.
    /// </summary>
    public class ItemTransfer : BaseThread, IDisposable
    {
        #region constant
        public const int LEN_FILEMD5 = 16;
        public const string FN_TRSINFOFILE_EXT = ".trs";
        public const string FN_TMPFILE_EXT = ".tmp";
        public static readonly byte[] HEADER_UTF8 = new byte[] { 0xEF, 0xBB, 0xBF };

        // keys of the transfer log (ItemTransLog)
        public const string TRSLOG_KEY_SUM = "sum";
        public const string TRSLOG_KEY_FNAME = "fname";
        public const string TRSLOG_KEY_PATH = "path";
        public const string TRSLOG_KEY_SIZE = "size";
        public const string TRSLOG_KEY_MD5 = "md5";
        public const string TRSLOG_KEY_TPKT = "tpkt";
        public const string TRSLOG_KEY_IDX = "idx";
        public const string TRSLOG_KEY_LPKT = "lpkt";

        // results of the transfer log
        public const int SIHS_ERROR_ITEMADD = -5;
        public const int SIHS_ERROR_FILEACCESS = -4;
        public const int SIHS_ERROR_OBJECT = -3;
        public const int SIHS_ERROR_PARAMETER = -2;
        public const int SIHS_ERROR_EMPTYDATA = -1;
        public const int SIHS_SUCCESS = 0;

        private const int ACK_WAIT_MSEC = DataChannel.SLEEP_PER_ROUND;
        #endregion

        #region member variable
        private readonly Func<DataPacketOtm, int> _cbSend;
        private readonly Action<long> _cbTransferredIdx;
        private readonly Action<string> _cbLog;
        private readonly object _lock = new object();
        private readonly AutoResetEvent _ackEvent = new AutoResetEvent(false);
        private bool _supportAck;
        private bool _supportFile64;
        private bool _autoDel;
        private bool _procError;
        private bool _procEnd;
        private bool _finishSend;
        private bool _clientRequested;
        private long _currFpPos;
        // receiving side
        private bool _infoReceived;
        private bool _memData;
        private bool _hasMD5;
        private bool _ackRequested;
        private FileStream _tmpFile;
        private byte[] _memBuffer;
        private bool[] _received;
        private uint _receivedCount;
        private uint _highestIdx;
        private SortedSet<uint> _lostPkt = new SortedSet<uint>();
        private LostPktTransfer _lostPktTransfer;
        #endregion

        public DataPacketOtm DataPkt { get; set; } = new DataPacketOtm();
        public string FileName { get; set; } = "";
        public string FilePath { get; set; } = "";
        public string SrcPath { get; set; } = "";
        public long FileSize { get; set; }
        public byte[] MD5 { get; } = new byte[LEN_FILEMD5];
        public Action<byte> ReportProgress { get; set; }

        public ItemTransfer(Func<DataPacketOtm, int> cbSend, Action<byte> cbProgress, Action<long> cbTransferredIdx, Action<string> cbLog)
        {
            _cbSend = cbSend;
            ReportProgress = cbProgress;
            _cbTransferredIdx = cbTransferredIdx;
            _cbLog = cbLog;
        }

        public void Dispose()
        {
            Stop();
            _ackEvent.Set();
            lock (_lock)
            {
                _lostPktTransfer?.Dispose();
                _lostPktTransfer = null;
                _tmpFile?.Close();
                _tmpFile = null;
            }
        }

        public void SetSupportAck(bool support) { _supportAck = support; }
        public void SetSupportFile64(bool support) { _supportFile64 = support; }
        public void SetAutoDel(bool autoDel) { _autoDel = autoDel; }
        public bool IsProcError() { return _procError; }
        public bool IsProcEnd() { return _procEnd; }
        public bool IsFinishSend() { return _finishSend; }
        public bool IsClientRequested() { return _clientRequested; }
        public long GetCurrFpPos() { return _currFpPos; }

        private string FullPath { get { return FilePath + FileName; } }
        private string TmpPath { get { return FullPath + FN_TMPFILE_EXT; } }
        private int HeaderLen { get { return Marshal.SizeOf(typeof(DataPacketHeader)); } }

        private static bool IsRequest(byte fmt)
        {
            return fmt == DataChannel.FMT_SERVER_REQUEST || fmt == DataChannel.FMT_CLIENT_REQUEST;
        }

        #region sending side
        protected override void Run()
        {
            if (IsRequest(DataPkt.Pkt.Header.FMT))
                SendRequest();
            else
                SendFile();
        }

        private void SendRequest()
        {
            DataPacketOtm pkt = DataPkt.Copy();
            byte[] name = Encoding.ASCII.GetBytes(FileName);
            Array.Clear(pkt.Pkt.Data, 0, pkt.Pkt.Data.Length);
            Array.Copy(name, pkt.Pkt.Data, Math.Min(name.Length, pkt.Pkt.Data.Length - 1));
            pkt.Pkt.Header.Trans = DataChannel.TS_FILE_TRANS;
            pkt.Pkt.Header.Length = (ushort)(HeaderLen + Math.Min(name.Length + 1, pkt.Pkt.Data.Length));
            pkt.UpdateCheckSum();
            if (_cbSend(pkt) < 0)
            {
                DumpLog("SendRequest - failed to send the request");
                _procError = true;
                _procEnd = true;
                return;
            }
            _clientRequested = true;
        }

        private void SendFile()
        {
            FileStream fs = FileOpen(FullPath, _cbLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            if (fs == null)
            {
                _procError = true;
                _procEnd = true;
                return;
            }
            try
            {
                int blockLen = DataPkt.Pkt.Data.Length;
                FileSize = fs.Length;
                using (MD5 md5 = System.Security.Cryptography.MD5.Create())
                {
                    Array.Copy(md5.ComputeHash(fs), MD5, LEN_FILEMD5);
                }
                fs.Position = 0;

                DataPacketOtm pkt = DataPkt.Copy();
                pkt.Pkt.Header.Trans = DataChannel.TS_FILE_TRANS;
                pkt.Pkt.Header.TotalPkt = (uint)((FileSize + blockLen - 1) / blockLen) + 1;
                pkt.Pkt.Header.Reserve = DataChannel.RSV_NONE;
                if (_supportAck)
                    pkt.Pkt.Header.Reserve |= DataChannel.RSV_ACK;
                if (_supportFile64)
                    pkt.Pkt.Header.Reserve |= DataChannel.RSV_LARGEFILE;
                DataPkt.Pkt.Header.TotalPkt = pkt.Pkt.Header.TotalPkt;
                DataPkt.Pkt.Header.Reserve = pkt.Pkt.Header.Reserve;

                // 1. info packet: name, size, MD5
                int pos = 0;
                Array.Clear(pkt.Pkt.Data, 0, blockLen);
                byte[] name = Encoding.ASCII.GetBytes(FileName);
                Array.Copy(name, 0, pkt.Pkt.Data, pos, name.Length);
                pos += name.Length + 1;
                byte[] size = _supportFile64 ? BitConverter.GetBytes(FileSize) : BitConverter.GetBytes((uint)FileSize);
                Array.Copy(size, 0, pkt.Pkt.Data, pos, size.Length);
                pos += size.Length;
                Array.Copy(MD5, 0, pkt.Pkt.Data, pos, LEN_FILEMD5);
                pos += LEN_FILEMD5;
                pkt.Pkt.Header.IndexPkt = 1;
                pkt.Pkt.Header.Length = (ushort)(HeaderLen + pos);
                pkt.UpdateCheckSum();
                if (_cbSend(pkt) < 0)
                {
                    _procError = true;
                    _procEnd = true;
                    return;
                }

                // 2. data packets, a round at a time
                for (uint idx = 2; idx <= pkt.Pkt.Header.TotalPkt; idx++)
                {
                    if (IsStopRunning())
                        return;
                    int len = ReadBlock(fs, idx, pkt.Pkt.Data);
                    pkt.Pkt.Header.IndexPkt = idx;
                    pkt.Pkt.Header.Length = (ushort)(HeaderLen + len);
                    pkt.UpdateCheckSum();
                    if (_cbSend(pkt) < 0)
                    {
                        DumpLog(string.Format("SendFile - failed to send packet {0}", idx));
                        _procError = true;
                        _procEnd = true;
                        return;
                    }
                    _currFpPos = fs.Position;
                    DataPkt.Pkt.Header.IndexPkt = idx;
                    Report(idx, pkt.Pkt.Header.TotalPkt);

                    if (_supportAck && (idx - 1) % DataChannel.PKTCOUNT_PER_ROUND == 0 && idx < pkt.Pkt.Header.TotalPkt)
                    {
                        while (!_ackEvent.WaitOne(ACK_WAIT_MSEC))
                        {
                            if (IsStopRunning())
                                return;
                        }
                    }
                }
                _finishSend = true;
            }
            catch (IOException e)
            {
                DumpLog(string.Format("SendFile - failed to read {0}: {1}", FullPath, e.Message));
                _procError = true;
                _procEnd = true;
            }
            finally
            {
                fs.Close();
            }
        }

        /// <summary>
        /// Reads the block of data packet idx (2 is the first block) into data; the rest of data
        /// is cleared. Returns the bytes read.
        /// </summary>
        private int ReadBlock(FileStream fs, uint idx, byte[] data)
        {
            Array.Clear(data, 0, data.Length);
            fs.Position = (long)(idx - 2) * data.Length;
            int len = 0;
            while (len < data.Length)
            {
                int n = fs.Read(data, len, data.Length - len);
                if (n <= 0)
                    break;
                len += n;
            }
            return len;
        }

        /// <summary>
        /// The receiver acknowledged a round of data packets.
        /// </summary>
        public void PacketAck()
        {
            _ackEvent.Set();
        }

        /// <summary>
        /// Sends data packet reqPkt.IndexPkt again, which the receiver reported missing.
        /// </summary>
        public void SendReqPkt(DataPacketOtm reqPkt)
        {
            uint idx = reqPkt.Pkt.Header.IndexPkt;
            if (idx < 2 || idx > DataPkt.Pkt.Header.TotalPkt)
                return;
            FileStream fs = FileOpen(FullPath, _cbLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            if (fs == null)
                return;
            try
            {
                DataPacketOtm pkt = DataPkt.Copy();
                pkt.Pkt.Header.Trans = DataChannel.TS_FILE_TRANS;
                int len = ReadBlock(fs, idx, pkt.Pkt.Data);
                pkt.Pkt.Header.IndexPkt = idx;
                pkt.Pkt.Header.Length = (ushort)(HeaderLen + len);
                pkt.UpdateCheckSum();
                _cbSend(pkt);
            }
            finally
            {
                fs.Close();
            }
        }

        /// <summary>
        /// The receiver has the whole file: a file pushed with autoDel is deleted now.
        /// </summary>
        public void ProcTsDone()
        {
            _procEnd = true;
            if (_autoDel)
                FileDelete(FullPath, _cbLog);
        }
        #endregion

        #region receiving side
        public int RecvResPkt(DataPacketOtm dataPkt, ref string rtFileName)
        {
            return RecvResPkt(dataPkt, out _, out _, ref rtFileName);
        }

        /// <summary>
        /// Takes one packet of the file or memory data this item receives. Returns
        /// RHS_NEWFILENOTIFY with rtFileName set when a file is complete and renamed,
        /// RHS_NEW_MEM_DATA with finishedData when memory data is complete, RHS_SUCCESS while more
        /// is to come, and RHS_ERROR_* on a bad packet, a file error or an MD5 mismatch.
        /// </summary>
        public int RecvResPkt(DataPacketOtm dataPkt, out byte[] finishedData, out long finishedDataLen, ref string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            DataPacketHeader header = dataPkt.Pkt.Header;
            int dataLen = header.Length - HeaderLen;
            if (dataLen < 0 || dataLen > dataPkt.Pkt.Data.Length)
                return DataChannel.RHS_ERROR_PKTSIZE;
            if (header.Trans == DataChannel.TS_FILE_TRANS_ACK)
            {
                PacketAck();
                return DataChannel.RHS_SUCCESS;
            }

            lock (_lock)
            {
                if (_procEnd)
                    return DataChannel.RHS_SUCCESS;
                if (header.IndexPkt == 1)
                    return RecvInfo(dataPkt, dataLen);
                if (!_infoReceived)
                    return DataChannel.RHS_ERROR_EMPTY_DATA;
                if (header.IndexPkt < 2 || header.IndexPkt > DataPkt.Pkt.Header.TotalPkt)
                    return DataChannel.RHS_ERROR_PARAMETERS;
                if (_received[header.IndexPkt])
                    return DataChannel.RHS_SUCCESS;

                long offset = (long)(header.IndexPkt - 2) * dataPkt.Pkt.Data.Length;
                try
                {
                    if (_memData)
                    {
                        Array.Copy(dataPkt.Pkt.Data, 0, _memBuffer, offset, Math.Min(dataLen, _memBuffer.Length - offset));
                    }
                    else
                    {
                        _tmpFile.Position = offset;
                        _tmpFile.Write(dataPkt.Pkt.Data, 0, dataLen);
                        _currFpPos = _tmpFile.Position;
                    }
                }
                catch (Exception e)
                {
                    DumpLog(string.Format("RecvResPkt - failed to write packet {0}: {1}", header.IndexPkt, e.Message));
                    _procError = true;
                    return DataChannel.RHS_ERROR_FILEIO;
                }
                _received[header.IndexPkt] = true;
                _receivedCount++;
                if (header.IndexPkt > _highestIdx)
                {
                    for (uint idx = _highestIdx + 1; idx < header.IndexPkt; idx++)
                        _lostPkt.Add(idx);
                    _highestIdx = header.IndexPkt;
                }
                else
                {
                    _lostPkt.Remove(header.IndexPkt);
                }
                DataPkt.Pkt.Header.IndexPkt = header.IndexPkt;
                Report(_receivedCount + 1, DataPkt.Pkt.Header.TotalPkt);

                if (_receivedCount + 1 < DataPkt.Pkt.Header.TotalPkt)
                {
                    if (_ackRequested && _receivedCount % DataChannel.PKTCOUNT_PER_ROUND == 0)
                        SendReply(dataPkt, header.FMT, DataChannel.TS_FILE_TRANS_ACK);
                    if (_lostPkt.Count > 0 || _lostPktTransfer != null)
                        UpdateLostPkt();
                    return DataChannel.RHS_SUCCESS;
                }
                return Finish(dataPkt, out finishedData, out finishedDataLen, ref rtFileName);
            }
        }

        private int RecvInfo(DataPacketOtm dataPkt, int dataLen)
        {
            if (_infoReceived)
                return DataChannel.RHS_SUCCESS;

            DataPacketHeader header = dataPkt.Pkt.Header;
            byte[] data = dataPkt.Pkt.Data;
            int nameLen = Array.IndexOf(data, (byte)0, 0, dataLen);
            // Only the name is taken, so a received file stays in this item's folder.
            string name = nameLen > 0 ? Encoding.ASCII.GetString(data, 0, nameLen) : "";
            name = name.Substring(name.LastIndexOfAny(new char[] { '\\', '/' }) + 1);
            if (name.Length == 0)
                return DataChannel.RHS_ERROR_FILENAME;
            int pos = nameLen + 1;
            int sizeLen = (header.Reserve & DataChannel.RSV_LARGEFILE) != 0 ? 8 : 4;
            if (pos + sizeLen > dataLen)
                return DataChannel.RHS_ERROR_PKTSIZE;
            FileSize = sizeLen == 8 ? BitConverter.ToInt64(data, pos) : BitConverter.ToUInt32(data, pos);
            pos += sizeLen;
            _hasMD5 = pos + LEN_FILEMD5 <= dataLen;
            if (_hasMD5)
                Array.Copy(data, pos, MD5, 0, LEN_FILEMD5);

            _memData = name == header.Timestamp.ToString();
            if (!_memData)
            {
                FileName = name;
                _tmpFile = FileOpen(TmpPath, _cbLog, FileMode.Create, FileAccess.ReadWrite, FileShare.Read);
                if (_tmpFile == null)
                {
                    _procError = true;
                    SendReply(dataPkt, DataChannel.FMT_RESPONSE, DataChannel.TS_FILE_NOTEXIST);
                    return DataChannel.RHS_ERROR_FILEIO;
                }
            }
            else
            {
                _memBuffer = new byte[FileSize];
            }
            DataPkt.Pkt.Header.TotalPkt = header.TotalPkt;
            DataPkt.Pkt.Header.IndexPkt = 1;
            _received = new bool[header.TotalPkt + 1];
            _receivedCount = 0;
            _highestIdx = 1;
            _lostPkt.Clear();
            _ackRequested = (header.Reserve & DataChannel.RSV_ACK) != 0;
            _infoReceived = true;
            if (header.TotalPkt <= 1)
            {
                string rtFileName = "";
                return Finish(dataPkt, out _, out _, ref rtFileName);
            }
            return DataChannel.RHS_SUCCESS;
        }

        private int Finish(DataPacketOtm dataPkt, out byte[] finishedData, out long finishedDataLen, ref string rtFileName)
        {
            finishedData = null;
            finishedDataLen = 0;
            _procEnd = true;
            _lostPktTransfer?.Stop();
            if (_memData)
            {
                finishedData = _memBuffer;
                finishedDataLen = _memBuffer.Length;
                return DataChannel.RHS_NEW_MEM_DATA;
            }

            bool md5Ok = true;
            try
            {
                _tmpFile.SetLength(FileSize);
                if (_hasMD5)
                {
                    _tmpFile.Position = 0;
                    using (MD5 md5 = System.Security.Cryptography.MD5.Create())
                    {
                        md5Ok = md5.ComputeHash(_tmpFile).SequenceEqual(MD5);
                    }
                }
                _tmpFile.Close();
                _tmpFile = null;
            }
            catch (Exception e)
            {
                DumpLog(string.Format("Finish - failed to close {0}: {1}", TmpPath, e.Message));
                _procError = true;
                return DataChannel.RHS_ERROR_FILEIO;
            }

            if (!md5Ok)
            {
                DumpLog(string.Format("Finish - MD5 of {0} does not match", FileName));
                FileDelete(TmpPath, _cbLog);
                _procError = true;
                SendReply(dataPkt, DataChannel.FMT_RESPONSE, DataChannel.TS_FILE_ERRMD5);
                return DataChannel.RHS_ERROR_CHECKSUM;
            }
            FileDelete(FullPath, _cbLog);
            if (!RenameFile(TmpPath, FullPath))
            {
                _procError = true;
                return DataChannel.RHS_ERROR_FILEIO;
            }
            rtFileName = FileName;
            SendReply(dataPkt, DataChannel.FMT_RESPONSE, DataChannel.TS_DONE);
            return DataChannel.RHS_NEWFILENOTIFY;
        }

        /// <summary>
        /// A header-only packet of this item back to the sender.
        /// </summary>
        private void SendReply(DataPacketOtm dataPkt, byte fmt, ushort trans)
        {
            DataPacketOtm pkt = dataPkt.Copy();
            pkt.Pkt.Header.FMT = fmt;
            pkt.Pkt.Header.Trans = trans;
            pkt.Pkt.Header.Length = (ushort)HeaderLen;
            Array.Clear(pkt.Pkt.Data, 0, pkt.Pkt.Data.Length);
            pkt.UpdateCheckSum();
            _cbSend?.Invoke(pkt);
        }

        /// <summary>
        /// Packets below the highest one received that have not come are asked for again, every
        /// few seconds, until they arrive.
        /// </summary>
        private void UpdateLostPkt()
        {
            if (_lostPkt.Count == 0)
            {
                _lostPktTransfer?.Dispose();
                _lostPktTransfer = null;
                return;
            }
            SortedSet<uint> lostSet = _lostPkt;
            if (_lostPktTransfer == null)
            {
                _lostPktTransfer = new LostPktTransfer(_cbSend, _cbLog);
                _lostPktTransfer.DataPkt = DataPkt.Copy();
                _lostPktTransfer.DataPkt.Pkt.Header.FMT = DataChannel.FMT_CLIENT_REQUEST;
                _lostPktTransfer.DataPkt.Pkt.Header.Trans = DataChannel.TS_REQ_PKT;
                _lostPktTransfer.DataPkt.Pkt.Header.Length = (ushort)HeaderLen;
                _lostPktTransfer.RecoveryTime(true);
                _lostPktTransfer.Container(ref lostSet, true);
                _lostPktTransfer.Start();
            }
            else
            {
                _lostPktTransfer.Container(ref lostSet, true);
            }
        }

        public bool GetLostPktList(out List<uint> lostPkt)
        {
            lostPkt = new List<uint>(_lostPkt);
            return lostPkt.Count > 0;
        }

        /// <summary>
        /// Restores the packets still missing from a transfer log.
        /// </summary>
        public void SetLostPktList(List<uint> lostPkt)
        {
            if (_received == null || lostPkt == null)
                return;
            foreach (uint idx in lostPkt)
            {
                if (idx < _received.Length && _received[idx])
                {
                    _received[idx] = false;
                    _receivedCount--;
                    _lostPkt.Add(idx);
                }
            }
        }

        /// <summary>
        /// Deletes the partial file of an unfinished receive, unless it is kept to resume.
        /// </summary>
        public void DeleteTmpFile(bool keepTmpFile)
        {
            lock (_lock)
            {
                if (_tmpFile == null)
                    return;
                _tmpFile.Close();
                _tmpFile = null;
                if (!keepTmpFile)
                    FileDelete(TmpPath, _cbLog);
            }
        }
        #endregion

        private void Report(uint idx, uint totalPkt)
        {
            if (totalPkt > 0)
                ReportProgress?.Invoke((byte)(idx * 100 / totalPkt));
            _cbTransferredIdx?.Invoke(idx);
        }

        private void DumpLog(string message)
        {
            _cbLog?.Invoke(string.Format("[{0:D08}] {1}", DataPkt.Pkt.Header.Timestamp, message));
        }

        #region file helpers
        /// <summary>
        /// Encodes a command as UTF-8 bytes.
        /// </summary>
        public static int StringToDataBuffer(string str, out byte[] data, out long dataLen)
        {
            data = null;
            dataLen = 0;
            if (string.IsNullOrEmpty(str))
                return DataChannel.RSMHS_ERR_EMPTYDATA;
            data = Encoding.UTF8.GetBytes(str);
            dataLen = data.Length;
            return DataChannel.RSMHS_SUCCESS;
        }

        /// <summary>
        /// Opens the file, or gives null and logs why.
        /// </summary>
        public static FileStream FileOpen(string path, Action<string> cbLog, FileMode mode, FileAccess access, FileShare share)
        {
            try
            {
                return new FileStream(path, mode, access, share);
            }
            catch (Exception e)
            {
                cbLog?.Invoke(string.Format("FileOpen {0} failed: {1}", path, e.Message));
                return null;
            }
        }

        public static StreamReader FileReaderOpen(string path, Action<string> cbLog)
        {
            try
            {
                return new StreamReader(path, Encoding.UTF8, false);
            }
            catch (Exception e)
            {
                cbLog?.Invoke(string.Format("FileReaderOpen {0} failed: {1}", path, e.Message));
                return null;
            }
        }

        public static bool FileDelete(string path, Action<string> cbLog = null)
        {
            try
            {
                if (File.Exists(path))
                {
                    File.SetAttributes(path, FileAttributes.Normal);
                    File.Delete(path);
                }
                return true;
            }
            catch (Exception e)
            {
                cbLog?.Invoke(string.Format("FileDelete {0} failed: {1}", path, e.Message));
                return false;
            }
        }

        public static bool RenameFile(string from, string to)
        {
            try
            {
                File.Move(from, to);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Adds the attribute bits addAttr and removes removeAttr, e.g. (path, 2, 0) hides the file.
        /// </summary>
        public static bool UpdateFileAttribute(string path, uint addAttr, uint removeAttr)
        {
            try
            {
                FileAttributes attr = File.GetAttributes(path);
                attr = (FileAttributes)(((uint)attr | addAttr) & ~removeAttr);
                File.SetAttributes(path, attr);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        #endregion
    }
}
