/*
 * Supports resumable packet transfer. LostPktTransfer is a BaseThread that wakes each second and,
 * once more than five seconds have passed since the last reset, resends DataPkt once per lost
 * packet index in its set. ItemTransLog holds transfer records keyed by plugin id and item id,
 * loads them at construction from files in one folder and writes them back on each change. Each
 * plugin has a table file with its items' name, paths, size, MD5 and packet count. Each item has
 * an info file with MD5, current packet index and lost packets, and loading merges the two.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using solmetix.Common;

namespace solmetix.SrDataCh
{
    /// <summary>
    /// Resend loop for lost packets. The owner fills the set through Container and pushes the
    /// deadline back with RecoveryTime(true), while Run only reads them.
    /// </summary>
    class LostPktTransfer : BaseThread, IDisposable
    {
        #region member variable
        /// <summary>
        /// FILETIME value (100-nanosecond ticks) of the last reset or resend round. It starts at 0,
        /// so the first check after Start fires at once unless RecoveryTime(true) was called first.
        /// </summary>
        private long _timestamp;
        /// <summary>
        /// Transmit callback invoked once per resend; its int result is ignored.
        /// </summary>
        private Func<DataPacketOtm, int> _cbSend;
        private Action<string> _cbLog;
        /// <summary>
        /// Template packet for resends. Run overwrites its header IndexPkt and checksum in place,
        /// so after a round it carries the last lost index.
        /// </summary>
        public DataPacketOtm DataPkt { get; set; } = new DataPacketOtm();
        #endregion
        #region thread Lock
        /// <summary>
        /// Guards _lostPkt and _timestamp between the caller's thread and Run.
        /// </summary>
        private Mutex _mutex = new Mutex();
        #endregion
        #region lost package manage
        private SortedSet<uint> _lostPkt = new SortedSet<uint>();
        /// <summary>
        /// With set true, the internal set is replaced by a copy of lostPkt; with set false,
        /// lostPkt's contents are replaced by a copy of the internal set. Copying in both
        /// directions lets Run iterate a private snapshot while callers keep changing their own
        /// set.
        /// </summary>
        public void Container(ref SortedSet<uint> lostPkt, bool set)
        {
            _mutex.WaitOne();
            try {
                if (set == true) {
                    _lostPkt.Clear();
                    foreach (uint idxPkt in lostPkt) {
                        _lostPkt.Add(idxPkt);
                    }
                } else {
                    lostPkt.Clear();
                    foreach (uint idxPkt in _lostPkt) {
                        lostPkt.Add(idxPkt);
                    }
                }
            } finally {
                _mutex.ReleaseMutex();
            }
        }
        #endregion
        public LostPktTransfer(Func<DataPacketOtm, int> cbSend, Action<string> cbLog)
        {
            _cbSend = cbSend;
            _cbLog = cbLog;
        }
        public void Dispose()
        {
            Stop();
        }
        private void DumpLog(string message)
        {
            if (_cbLog != null)
                _cbLog(message);
        }
        /// <summary>
        /// With reset true, it records now and returns false. With reset false, it returns true
        /// only when more than 50,000,000 ticks (5 seconds) have passed, then restarts the
        /// interval. Example: after a reset at t, a check at t+4s returns false and one at t+6s
        /// returns true; the next true comes no sooner than t+11s.
        /// </summary>
        public bool RecoveryTime(bool reset)
        {
            bool result = false;
            _mutex.WaitOne();
            try {
                if (reset == true) {
                    _timestamp = DateTime.Now.ToFileTime();
                } else {
                    long tsCur = DateTime.Now.ToFileTime();
                    if ((tsCur - _timestamp) > 50000000) {
                        result = true;
                        _timestamp = tsCur;
                    }
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        protected override void Run()
        {
            // Polls once a second, so resends start up to one second after the five-second mark
            // and Stop takes effect within about a second.
            while (IsStopRunning() == false) {
                if (RecoveryTime(false)) {
                    SortedSet<uint> idxMissList = new SortedSet<uint>();
                    Container(ref idxMissList, false);
                    foreach (uint idxMiss in idxMissList) {
                        // The same packet is reused with only the index changed. The checksum is
                        // recomputed after the index is set, so it is computed with the new index
                        // in place.
                        DataPkt.Pkt.Header.IndexPkt = idxMiss;
                        DataPkt.UpdateCheckSum();
                        _cbSend(DataPkt);
                    }
                }
                Thread.Sleep(1000);
            }
        }
    }
    /// <summary>
    /// Persists resume records. _infoTBL maps a plugin id to a dictionary from item id to
    /// TransItemInfo, where the item id is the transfer packet header's Timestamp.
    /// </summary>
    class ItemTransLog : IDisposable
    {
        private Action<string> _cbLog;
        private Dictionary<uint, Dictionary<uint, TransItemInfo>> _infoTBL = new Dictionary<uint, Dictionary<uint, TransItemInfo>>();
        #region thread Lock
        private Mutex _mutex = new Mutex();
        #endregion

        /// <summary>
        /// Per-plugin table file name, with the plugin id as two uppercase hex digits: plugin 10
        /// gives TransLog0A.dat.
        /// </summary>
        private const string _transLogFmt = "TransLog{0:X2}.dat";
        /// <summary>
        /// Per-item info file name: the item id as eight uppercase hex digits followed by
        /// FN_TRSINFOFILE_EXT, so item 0x1A2B gives 00001A2B plus the extension.
        /// </summary>
        private const string _transInfoFmt = "{0:X08}{1}";

        string _infoPath = "";

        /// <summary>
        /// Scans plugin ids 0 through 254 and loads each TransLog file present, so the table starts
        /// with whatever earlier runs left in infoPath. A null infoPath becomes empty, which makes
        /// the paths relative to the current directory.
        /// </summary>
        public ItemTransLog(string infoPath, Action<string> cbLog = null)
        {
            _infoPath = infoPath ?? "";
            _cbLog = cbLog;

            // check exist "TransLog*.dat" log of files
            for (byte plugID = 0; plugID < 255; plugID ++) {
                string transLog = System.IO.Path.Combine(_infoPath, string.Format(_transLogFmt, plugID));
                if (System.IO.File.Exists(transLog)) {
                    LoadTblInfo(plugID, transLog);
                }
            }
        }
        /// <summary>
        /// Only clears memory; the files on disk remain for the next construction.
        /// </summary>
        public void Dispose()
        {
            _infoTBL.Clear();
        }
        /// <summary>
        /// Clears the caller's list, then adds (ItemId, DestPath + File) for each record of the
        /// plugin; the two strings are joined with no separator added. Returns SIHS_ERROR_EMPTYDATA
        /// when the plugin is unknown or has no records.
        /// </summary>
        public int GetItemList(ushort plugID, ref List<KeyValuePair<uint, string>> itenList)
        {
            itenList.Clear();

            _mutex.WaitOne();
            try {
                if (_infoTBL.ContainsKey(plugID)) {
                    foreach (var item in _infoTBL[plugID]) {
                        if (item.Value != null) {
                            KeyValuePair<uint, string> kvp = new KeyValuePair<uint, string>(item.Value.ItemId, item.Value.DestPath + item.Value.File);
                            itenList.Add(kvp);
                        }
                    }
                }
            } finally {
                _mutex.ReleaseMutex();
            }

            if (itenList.Count > 0) {
                return ItemTransfer.SIHS_SUCCESS;
            }
            return ItemTransfer.SIHS_ERROR_EMPTYDATA;
        }
        /// <summary>
        /// Fills item from the stored record matching its plugin id and header Timestamp. A null
        /// item gives SIHS_ERROR_PARAMETER, unlike the SIHS_ERROR_OBJECT returned by WriteInfo and
        /// RemoveInfo.
        /// </summary>
        public int GetResumeItemInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_PARAMETER;
            }
            int result;
            TransItemInfo transItem = null;
            if (FindItem(item, out transItem) == false) {
                result = ItemTransfer.SIHS_ERROR_EMPTYDATA;
            } else {
                result = ReadInfo(item);
            }
            return result;
        }
        /// <summary>
        /// Acts as an upsert. An existing record has only its progress (index and lost packets)
        /// rewritten, while a new one is added to the table and both of its files are written.
        /// </summary>
        public int WriteInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }
            int result;
            TransItemInfo transItem = null;
            if (FindItem(item, out transItem) == true) {
                result = UpdateInfo(item);
            } else {
                result = AddInfo(item);
            }
            return result;
        }
        /// <summary>
        /// Drops the record from memory and rewrites the table files. Returns SIHS_ERROR_EMPTYDATA
        /// when there is no matching record.
        /// </summary>
        public int RemoveInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }
            int result;
            TransItemInfo transItem = null;
            if (FindItem(item, out transItem) == true) {
                result = DelInfo(item);
            } else {
                result = ItemTransfer.SIHS_ERROR_EMPTYDATA;
            }
            return result;
        }
        #region internal method
        /// <summary>
        /// Parses a table file. A [hex] line starts a new record, key=value lines fill the current
        /// one, and each record is completed when the next header or the end of file is reached.
        /// Lines before the first header, such as the SUM count, are skipped.
        /// </summary>
        private bool LoadTblInfo(uint plugID, string filePathName)
        {
            System.IO.StreamReader sr = ItemTransfer.FileReaderOpen(filePathName, _cbLog);
            if (sr == null) {
                return false;
            }
            char[] head = new char[3];
            // The file must begin with the three HEADER_UTF8 characters. Otherwise nothing is
            // loaded, but true is still returned.
            if (sr.ReadBlock(head, 0, head.Length) == head.Length) {
                if (head[0] == ItemTransfer.HEADER_UTF8[0] && 
                    head[1] == ItemTransfer.HEADER_UTF8[1] && 
                    head[2] == ItemTransfer.HEADER_UTF8[2]) {
                    string itemIdStr = "";
                    TransItemInfo item = null;
                    while (true) {
                        string line = sr.ReadLine();
                        if (line == null) {
                            break;
                        }

                        string key, value;
                        bool keyValid = ParseLineString(line, out key, out value);
                        // A header with a different id finishes the previous record:
                        // InitTransItemInfo merges its info file, then the record is added to the
                        // table. Example: [00001A2B] yields ItemId 0x1A2B (6699).
                        if (keyValid && !itemIdStr.Equals(key)) {
                            if (item != null) {
                                // add to _infoTBL
                                InitTransItemInfo(ref item);
                                AddItemInfo(plugID, ref item);
                                item = null;
                            }
                            itemIdStr = key;
                            item = new TransItemInfo();
                            item.ItemId = Convert.ToUInt32(itemIdStr, 16);
                        } else if (keyValid == false && itemIdStr.Length == 0) {
                            continue;
                        } else {
                            // Key=value lines, and a repeated header with the current id, go to
                            // SetItemInfo, which ignores keys it does not know.
                            SetItemInfo(ref item, key, value);
                        }
                    }
                    // Finishes the last record, which has no following header to trigger it.
                    if (item != null && itemIdStr.Length > 0) {
                        // add to _infoTBL
                        InitTransItemInfo(ref item);
                        AddItemInfo(plugID, ref item);
                    }
                }
            }
            sr.Close();
            return true;
        }
        /// <summary>
        /// Merges the item's own info file over the table values, adding IndexPkt and LostPkt and
        /// overriding MD5, then applies UpdateFileAttribute(filePath, 2, 0). If the file cannot be
        /// opened it returns false and the record keeps only the table values; LoadTblInfo adds the
        /// record either way.
        /// </summary>
        private bool InitTransItemInfo(ref TransItemInfo transItem)
        {
            if (transItem == null) {
                return false;
            }
            string filePath;
            GenTransInfoFilePath(transItem, out filePath);

            System.IO.StreamReader sr = ItemTransfer.FileReaderOpen(filePath, _cbLog);
            if (sr == null) {
                return false;
            }
            char[] head = new char[3];
            if (sr.ReadBlock(head, 0, head.Length) == head.Length) {
                if (head[0] == 0xEF && head[1] == 0xBB && head[2] == 0xBF) {
                    while (true) {
                        string line = sr.ReadLine();
                        if (line == null) {
                            break;
                        }

                        string key, value;
                        ParseLineString(line, out key, out value);
                        SetItemInfo(ref transItem, key, value);
                    }
                }
            }
            sr.Close();

            return ItemTransfer.UpdateFileAttribute(filePath, 2, 0);
        }
        private bool SetItemInfo(ref TransItemInfo transItem, string key, string value)
        {
            if (transItem == null) {
                return false;
            }

            if (key == ItemTransfer.TRSLOG_KEY_FNAME) {
                transItem.File = value;
            } else if (key == ItemTransfer.TRSLOG_KEY_PATH) {
                // Splits at the first comma: "dst,src" gives DestPath dst and SrcPath src, and any
                // commas after the first stay in SrcPath.
                int idx = value.IndexOf(",");
                transItem.DestPath = value.Substring(0, idx);
                transItem.SrcPath = value.Substring(idx + 1);
            } else if (key == ItemTransfer.TRSLOG_KEY_SIZE) {
                transItem.FileSize = Convert.ToUInt64(value);
            } else if (key == ItemTransfer.TRSLOG_KEY_MD5) {
                transItem.MD5 = value;
            } else if (key == ItemTransfer.TRSLOG_KEY_TPKT) {
                transItem.TotalPkt = Convert.ToUInt32(value);
            } else if (key == ItemTransfer.TRSLOG_KEY_IDX) {
                transItem.IndexPkt = Convert.ToUInt32(value);
            } else if (key == ItemTransfer.TRSLOG_KEY_LPKT) {
                transItem.LostPkt = value;
            }
            return true;
        }
        /// <summary>
        /// Rewrites every plugin's TransLog file from the table by deleting it, creating it, then
        /// writing the BOM, SUM=&lt;record count&gt;, and for each record a [XXXXXXXX] header with
        /// name, size, path, MD5 and total packets. Progress fields are not written here; they live
        /// in each item's info file. Name and path are encoded as UTF-8 and the rest as ASCII.
        /// </summary>
        private int FlushTblInfo()
        {
            int result = ItemTransfer.SIHS_SUCCESS;
            _mutex.WaitOne();
            try {
                // create "TransLog*.dat"
                foreach (var dictItem in _infoTBL) {
                    string transLog;
                    GenTransInfoLogPath(dictItem.Key, out transLog);
                    ItemTransfer.FileDelete(transLog, _cbLog);
                    System.IO.FileStream fs = ItemTransfer.FileOpen(transLog, _cbLog, System.IO.FileMode.CreateNew, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite);
                    // Content is written only when the file opened and the plugin still has
                    // records.
                    if (fs != null && dictItem.Value.Count > 0) {
                        // write UTF-8 BOM : + EF BB BF
                        byte[] buff = null;
                        fs.Write(ItemTransfer.HEADER_UTF8, 0, ItemTransfer.HEADER_UTF8.Length);
                        buff = System.Text.Encoding.ASCII.GetBytes(string.Format("{0}={1}\n", ItemTransfer.TRSLOG_KEY_SUM, dictItem.Value.Count));
                        fs.Write(buff, 0, buff.Length);

                        foreach (var item in dictItem.Value) {
                            // write item info : + "[00000000]" LF
                            buff = System.Text.Encoding.ASCII.GetBytes(string.Format("[{0:X08}]\n", item.Value.ItemId));
                            fs.Write(buff, 0, buff.Length);

                            // write file name
                            buff = System.Text.Encoding.UTF8.GetBytes(ItemTransfer.TRSLOG_KEY_FNAME + "=" + item.Value.File + "\n");
                            fs.Write(buff, 0, buff.Length);

                            // write size
                            buff = System.Text.Encoding.ASCII.GetBytes(string.Format("{0}={1}\n", ItemTransfer.TRSLOG_KEY_SIZE, item.Value.FileSize));
                            fs.Write(buff, 0, buff.Length);

                            // write path : destination path, source path
                            buff = System.Text.Encoding.UTF8.GetBytes(ItemTransfer.TRSLOG_KEY_PATH + "=" + item.Value.DestPath + "," + item.Value.SrcPath + "\n");
                            fs.Write(buff, 0, buff.Length);

                            // write md5
                            buff = System.Text.Encoding.ASCII.GetBytes(ItemTransfer.TRSLOG_KEY_MD5 + "=" + item.Value.MD5 + "\n");
                            fs.Write(buff, 0, buff.Length);

                            // write total number of packets
                            buff = System.Text.Encoding.ASCII.GetBytes(string.Format("{0}={1}\n", ItemTransfer.TRSLOG_KEY_TPKT, item.Value.TotalPkt));
                            fs.Write(buff, 0, buff.Length);
                        }
                        fs.Close();
                    }
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        // create log file for resume transfer
        private int FlushItemTransInfo(TransItemInfo info)
        {
            if (info == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }
            int result = ItemTransfer.SIHS_SUCCESS;
            _mutex.WaitOne();
            try {
                string filePath;
                GenTransInfoFilePath(info, out filePath);
                ItemTransfer.FileDelete(filePath, _cbLog);
                System.IO.FileStream fs = ItemTransfer.FileOpen(filePath, _cbLog, System.IO.FileMode.CreateNew, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite);
                if (fs != null) {
                    // write UTF-8 BOM : + EF BB BF
                    byte[] buff = null;
                    fs.Write(ItemTransfer.HEADER_UTF8, 0, ItemTransfer.HEADER_UTF8.Length);

                    // MD5
                    buff = System.Text.Encoding.ASCII.GetBytes(ItemTransfer.TRSLOG_KEY_MD5 + "=" + info.MD5 + "\n");
                    fs.Write(buff, 0, buff.Length);

                    // current number of packets
                    buff = System.Text.Encoding.ASCII.GetBytes(string.Format("{0}={1}\n", ItemTransfer.TRSLOG_KEY_IDX, info.IndexPkt));
                    fs.Write(buff, 0, buff.Length);

                    // list of lost packets
                    if (info.LostPkt.Length > 0) {
                        buff = System.Text.Encoding.ASCII.GetBytes(ItemTransfer.TRSLOG_KEY_LPKT + "=" + info.LostPkt + "\n");
                        fs.Write(buff, 0, buff.Length);
                    }
                    fs.Close();
                    ItemTransfer.UpdateFileAttribute(filePath, 2, 0);
                } else {
                    result = ItemTransfer.SIHS_ERROR_FILEACCESS;
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        /// <summary>
        /// Creates the plugin's inner dictionary on first use. An ItemId that is already present is
        /// left untouched and false is returned, which AddInfo turns into SIHS_ERROR_ITEMADD.
        /// </summary>
        private bool AddItemInfo(uint plugID, ref TransItemInfo transItem)
        {
            if (transItem == null) {
                return false;
            }
            bool result = true;
            _mutex.WaitOne();
            try {
                if (_infoTBL.ContainsKey(plugID) == false) {
                    Dictionary<uint, TransItemInfo> dict = new Dictionary<uint, TransItemInfo>();
                    dict[transItem.ItemId] = transItem;
                    _infoTBL[plugID] = dict;
                } else if (_infoTBL[plugID].ContainsKey(transItem.ItemId) == false) {
                    _infoTBL[plugID][transItem.ItemId] = transItem;
                } else {
                    result = false;
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        /// <summary>
        /// Removes the record keyed by the item's PluginID and header Timestamp. When that empties
        /// the plugin, it drops the plugin entry and deletes its TransLog file, so the following
        /// FlushTblInfo does not recreate the file. Returns true in every case.
        /// </summary>
        private bool RemoveItemInfo(ItemTransfer item)
        {
            if (item == null) {
                return false;
            }
            bool result = true;
            _mutex.WaitOne();
            try {
                if (_infoTBL.ContainsKey(item.DataPkt.Pkt.Header.PluginID)) {
                    if (_infoTBL[item.DataPkt.Pkt.Header.PluginID].ContainsKey(item.DataPkt.Pkt.Header.Timestamp)) {
                        _infoTBL[item.DataPkt.Pkt.Header.PluginID].Remove(item.DataPkt.Pkt.Header.Timestamp);
                    }
                    if (_infoTBL[item.DataPkt.Pkt.Header.PluginID].Count == 0) {
                        string transLog;
                        GenTransInfoLogPath((uint)item.DataPkt.Pkt.Header.PluginID, out transLog);
                        _infoTBL.Remove(item.DataPkt.Pkt.Header.PluginID);
                        ItemTransfer.FileDelete(transLog, null);
                    }
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        /// <summary>
        /// The lookup key is the packet header's PluginID and Timestamp, the same pair that AddInfo
        /// stores as plugin id and ItemId.
        /// </summary>
        private bool FindItem(ItemTransfer item, out TransItemInfo info)
        {
            info = null;
            if (item == null) {
                return false;
            }
            bool result = false;
            _mutex.WaitOne();
            try {
                if (_infoTBL.ContainsKey(item.DataPkt.Pkt.Header.PluginID) &&
                    _infoTBL[item.DataPkt.Pkt.Header.PluginID].ContainsKey(item.DataPkt.Pkt.Header.Timestamp)) {
                    result = true;
                    info = _infoTBL[item.DataPkt.Pkt.Header.PluginID][item.DataPkt.Pkt.Header.Timestamp];
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        private bool GenTransInfoFilePath(ItemTransfer item, out string filePath)
        {
            filePath = "";
            if (item == null) {
                return false;
            }
            filePath = System.IO.Path.Combine(_infoPath, string.Format(_transInfoFmt, item.DataPkt.Pkt.Header.Timestamp, ItemTransfer.FN_TRSINFOFILE_EXT));
            return true;
        }
        private bool GenTransInfoFilePath(TransItemInfo info, out string filePath)
        {
            filePath = "";
            if (info == null) {
                return false;
            }
            filePath = System.IO.Path.Combine(_infoPath, string.Format(_transInfoFmt, info.ItemId, ItemTransfer.FN_TRSINFOFILE_EXT));
            return true;
        }
        private void GenTransInfoLogPath(uint plugID, out string logPath)
        {
            logPath = System.IO.Path.Combine(_infoPath, string.Format(_transLogFmt, plugID));
        }
        /// <summary>
        /// Produces uppercase hex with two digits per byte, so a LEN_FILEMD5-byte digest gives a
        /// string twice that length; bytes AB 01 start it with "AB01". A digest of any other length
        /// leaves the string empty.
        /// </summary>
        private bool GenMD5Str(byte[] md5, out string md5Str)
        {
            md5Str = "";
            if (md5.Length != ItemTransfer.LEN_FILEMD5) {
                return false;
            }
            for (int i = 0; i < ItemTransfer.LEN_FILEMD5; i++) {
                md5Str += string.Format(string.Format("{0:X02}", md5[i]));
            }
            return true;
        }
        /// <summary>
        /// Each index is followed by a comma: lost packets 0, 3 and 5 give "0,3,5,". Returns false
        /// with an empty string when the list cannot be read or is empty.
        /// </summary>
        private bool GenTransLostPkt(ItemTransfer item, out string lostPktStr)
        {
            lostPktStr = "";
            if (item == null) {
                return false;
            }
            List<uint> lostPkt;
            if (item.GetLostPktList(out lostPkt) == false) {
                return false;
            }
            foreach (uint idxPkt in lostPkt) {
                lostPktStr += string.Format(string.Format("{0},", idxPkt));
            }

            return (lostPktStr.Length > 0);
        }
        /// <summary>
        /// Only IndexPkt and LostPkt change during a transfer, so just the item's info file is
        /// rewritten; the TransLog table holds neither field.
        /// </summary>
        private int UpdateInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }
            TransItemInfo transItem = null;
            if (FindItem(item, out transItem) == false || transItem == null) {
                return ItemTransfer.SIHS_ERROR_EMPTYDATA;
            }

            int result = ItemTransfer.SIHS_SUCCESS;
            _mutex.WaitOne();
            try {
                transItem.IndexPkt = item.DataPkt.Pkt.Header.IndexPkt;

                string lostPktStr;
                GenTransLostPkt(item, out lostPktStr);
                transItem.LostPkt = lostPktStr;

                result = FlushItemTransInfo(transItem);
            } finally {
                _mutex.ReleaseMutex();
            }

            return result;
        }
        /// <summary>
        /// The record's ItemId is the header Timestamp. The table files are written before the item
        /// file, and the item file is skipped if the table write does not report success.
        /// </summary>
        private int AddInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }
            TransItemInfo transItem = new TransItemInfo();
            transItem.ItemId = item.DataPkt.Pkt.Header.Timestamp;
            transItem.File = item.FileName;
            transItem.DestPath = item.FilePath;
            transItem.SrcPath = item.SrcPath;
            transItem.FileSize = (ulong)item.FileSize;
            string md5Str;
            GenMD5Str(item.MD5, out md5Str);
            transItem.MD5 = md5Str;
            transItem.IndexPkt = item.DataPkt.Pkt.Header.IndexPkt;
            transItem.TotalPkt = item.DataPkt.Pkt.Header.TotalPkt;
            string lostPktStr;
            GenTransLostPkt(item, out lostPktStr);
            transItem.LostPkt = lostPktStr;

            if (AddItemInfo(item.DataPkt.Pkt.Header.PluginID, ref transItem) == false) {
                return ItemTransfer.SIHS_ERROR_ITEMADD;
            }

            int result = FlushTblInfo();
            if (result == ItemTransfer.SIHS_SUCCESS) {
                result = FlushItemTransInfo(transItem);
            }
            return result;
        }
        private int DelInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }
            int result = ItemTransfer.SIHS_SUCCESS;
            if (RemoveItemInfo(item) == true) {
                result = FlushTblInfo();
            }
            return result;
        }
        /// <summary>
        /// Reverse of AddInfo: copies the stored file, paths, size and packet counters back into
        /// item and decodes MD5 into item's existing byte array. The lost list is restored only
        /// when it parses to at least one index.
        /// </summary>
        private int ReadInfo(ItemTransfer item)
        {
            if (item == null) {
                return ItemTransfer.SIHS_ERROR_OBJECT;
            }

            TransItemInfo transItem = null;
            if (FindItem(item, out transItem) == false || transItem == null) {
                return ItemTransfer.SIHS_ERROR_EMPTYDATA;
            }

            int result = ItemTransfer.SIHS_SUCCESS;
            _mutex.WaitOne();
            try {
                item.FileName = transItem.File;
                item.FilePath = transItem.DestPath;
                item.SrcPath = transItem.SrcPath;
                item.FileSize = (long)transItem.FileSize;
                item.DataPkt.Pkt.Header.TotalPkt = transItem.TotalPkt;
                item.DataPkt.Pkt.Header.IndexPkt = transItem.IndexPkt;
                ParseMD5String(transItem.MD5, item.MD5);
                List<uint> lostPkt;
                if (transItem.LostPkt.Length > 0 && ParseString(transItem.LostPkt, out lostPkt)) {
                    item.SetLostPktList(lostPkt);
                }
            } finally {
                _mutex.ReleaseMutex();
            }
            return result;
        }
        #endregion
        #region Pack and Unpack
        /// <summary>
        /// Returns true only for a [..] section header, with the text between the brackets as key.
        /// Other lines return false, with key and value split at the first '=' when it is not at
        /// position 0. CR and LF are trimmed first, so CRLF files parse the same way.
        /// </summary>
        private bool ParseLineString(string line, out string key, out string value)
        {
            key = "";
            value = "";

            char[] trimChars = new char[] { '\r', '\n' };
            line = line.Trim(trimChars);
            bool valid = false;
            if (line[0] == '[' && line[line.Length - 1] == ']') {
                valid = true;
                key = line.Substring(1, line.Length - 2);
            } else {
                int idx = line.IndexOf('=');
                if (idx > 0) {
                    key = line.Substring(0, idx);
                    value = line.Substring(idx + 1);
                }
            }
            return valid;
        }
        /// <summary>
        /// Splits on commas and skips empty pieces, such as the trailing one from GenTransLostPkt,
        /// as well as pieces that do not parse: "0,3,5," gives 0, 3 and 5. Returns false when
        /// nothing parsed.
        /// </summary>
        private bool ParseString(string str, out List<uint> list)
        {
            list = new List<uint>();
            string[] digits = str.Split(',');
            foreach (string digit in digits) {
                if (digit.Length > 0) {
                    try {
                        uint idx = Convert.ToUInt32(digit);
                        list.Add(idx);
                    } catch (Exception) {
                    }
                }
            }
            return (list.Count > 0);
        }
        /// <summary>
        /// Inverse of GenMD5Str. Writes into md5Data in place, and leaves it unchanged when either
        /// length does not match.
        /// </summary>
        private bool ParseMD5String(string md5Str, byte[] md5Data)
        {
            if (md5Data.Length != ItemTransfer.LEN_FILEMD5) {
                return false;
            }
            if (md5Str.Length != (ItemTransfer.LEN_FILEMD5 * 2)) {
                return false;
            }
            for (int i = 0; i < md5Data.Length; i++) {
                md5Data[i] = Convert.ToByte(md5Str.Substring(i * 2, 2), 16);
            }
            return true;
        }
        #endregion
    }
}
