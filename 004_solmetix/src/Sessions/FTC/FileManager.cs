/*
 * Drives the client side of a remote file-manager protocol: it builds listing, search, rename,
 * delete, new-folder, path-change, download and upload request packets, queues them on an
 * FMReqQueue, and parses replies in ResponseProcess into FileManagerParam results passed to
 * OnFMCallback. A reply whose header byte has its high bit set is handed back to the queue, which
 * is then told to send its next request. One TransferingInfo, guarded by its own lock, holds the
 * file, folders, server timestamp and progress of the current transfer, so Download or Upload must
 * run before that transfer's replies arrive. Paths and hidden-file settings persist in the current
 * user's registry.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.SrDataCh;
using solmetix.JalbeLio;
using solmetix.Utilities;
using static solmetix.Iris.CommandMsg;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Holds one connection's state: socket manager, request queue, slash characters, transfer
    /// state and icon table. SetSocketObject swaps the socket manager and Reset switches the device
    /// type, so one instance can be reused across connections.
    /// </summary>
    public class FileManager: ILogSource
    {
        /// <summary>
        /// Suffixes joined to an account uuid with '_' to form registry value names, e.g. uuid
        /// "abc" gives "abc_ROOT"; HiddenFiles is used the same way by the attribute settings.
        /// </summary>
        public const String PARENT_ROOT = "ROOT";
        public const String PARENT_FOLDER = "FOLDER";
        public const String PARENT_HIDDEN_FILES = "HiddenFiles";

        /// <summary>
        /// Starts true and is overwritten by LoadAttributeSettings, whose local default is also
        /// true.
        /// </summary>
        public bool LocalShowHiddenFiles { set; get; } = true;


        private JalbeLioMgr _socketManager;
        /// <summary>
        /// Every outgoing request goes through this queue; ResponseProcess hands it each high-bit
        /// reply and then calls DoNextRequest.
        /// </summary>
        protected FMReqQueue _requestQueue;
        /// <summary>
        /// The server slash is chosen by SetConnSrvDevID from the device type; the client slash
        /// stays a backslash and is used when PackFilePath is called with client true.
        /// </summary>
        protected char _serverSlashChar;
        protected char _clientSlashChar;
        protected UInt16 _srvDevId;
        /// <summary>
        /// Names of files asked for by Download, compared case-insensitively.
        /// </summary>
        protected RequestFiles _requestFiles;
        /// <summary>
        /// State of the transfer in flight; the methods below take its _lockObj before reading or
        /// changing it.
        /// </summary>
        protected TransferingInfo _transferingInfo;

        protected Boolean _cloudDirSort = true;
        /// <summary>
        /// Set by AbortTransfer and cleared by ProcFileCancel or Reset.
        /// </summary>
        protected Boolean _inCancelProcessing;
        protected Boolean _isRemoteSessionFileTransfer = false;

        /// <summary>
        /// -1 until SetConnSrvDevID meets a device type outside its Unix-like and mobile list,
        /// which sets it to 0; Reset puts it back to -1 before calling SetConnSrvDevID again.
        /// </summary>
        protected Int32 _parentIcoIdx = -1;
        protected IconTable _iconTable = new IconTable();

        /// <summary>
        /// devType is cut to 16 bits for SetConnSrvDevID. Both slashes start as backslashes; only
        /// the server slash can then change to '/'.
        /// </summary>
        public FileManager(JalbeLioMgr jalbeLioMgr, UInt32 devType, Boolean isRemoteSession)
        {
            this._socketManager = jalbeLioMgr;
            _requestQueue = new FMReqQueue(jalbeLioMgr);

            _serverSlashChar = '\\';
            _clientSlashChar = '\\';

            SetConnSrvDevID((ushort)devType);

            _requestFiles = new RequestFiles();
            _transferingInfo = new TransferingInfo();

            _inCancelProcessing = false;
            _isRemoteSessionFileTransfer = isRemoteSession;
        }

        /// <summary>
        /// The log module name is the runtime type name, so a derived class logs under its own
        /// name.
        /// </summary>
        public String ModuleName => GetType().Name;

        public UInt64 SessionLogId { get; set; }

        /// <summary>
        /// The separator of the server side, not the local one.
        /// </summary>
        public char SlashChar => _serverSlashChar;
        /// <summary>
        /// True until the device type is one of the Unix-like or mobile types listed in
        /// SetConnSrvDevID.
        /// </summary>
        public Boolean CloudDirSort => _cloudDirSort;

        public Boolean IsIOS { get; set; }
 
        public int ParentIconIdx => _parentIcoIdx;

        public Boolean SupportRemoteHiddenFiles { get; set; }

        public Boolean RemoteShowHiddenFiles { get; set; }

        private Action<FileManagerParamBase> _cbFileManagerResult;
        /// <summary>
        /// Receives every result ResponseProcess produces, including null when a reply yields
        /// nothing to report, so handlers must accept null.
        /// </summary>
        public Action<FileManagerParamBase> OnFMCallback
        {
            get => _cbFileManagerResult;
            set => _cbFileManagerResult = value;
        }

        /// <summary>
        /// Returns the instance's own table, the same one AddIconsToTable fills, so callers see
        /// icons added later.
        /// </summary>
        public IconTable AssignIconTable()
        {
            return _iconTable;
        }

        protected void InitDefaultPath()
        {
        }


        #region Command messages
        /// <summary>
        /// A one-packet request with no payload; only the message type, index 1 and total 1 are
        /// set.
        /// </summary>
        public Boolean RequestShares()
        {
            DataPacket reqPkt = new DataPacket();

            reqPkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SHARES;
            reqPkt.Header.IndexPkt = 1;
            reqPkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(reqPkt);

            return true;
        }


        /// <summary>
        /// Asks for a cloud listing by id; 0 is rejected without queuing anything. The 12-byte
        /// FMRequestInfo is the whole payload, so Header.Length is 12.
        /// </summary>
        public Boolean RequestList(UInt32 csidl)
        {
            if (csidl == 0)
                return false;

            FMRequestInfo info = new FMRequestInfo();
            info.RequestType = (Byte)REQUEST_TYPE.LIST_CLOUD_FILE;      // cloud
            info.PersonalizeId = csidl;
            
            DataPacket reqPkt = new DataPacket();

            info.Read(reqPkt.Data, 0, 12);
            int pos = 12;
            reqPkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_LIST;
            reqPkt.Header.Length = (UInt16)pos;
            reqPkt.Header.IndexPkt = 1;
            reqPkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(reqPkt);

            return true;

        }

        /// <summary>
        /// Lists root joined with folder using the server slash, e.g. root "C:" and folder "Docs"
        /// on a Windows server give "C:\Docs"; an empty folder sends root alone. An empty root is
        /// rejected.
        /// </summary>
        public Boolean RequestList(String root, String folder)
        {
            if (String.IsNullOrEmpty(root))
                return false;

            FMRequestInfo reqInfo = new FMRequestInfo();
            
            reqInfo.RequestType = (Byte)REQUEST_TYPE.LIST_FILE;
            DataPacket reqPkt = new DataPacket();

            // The request info fills the first 12 bytes; the UTF-8 path follows directly after it.
            reqInfo.Read(reqPkt.Data, 0, 12);

            int pos = 12;

            String path = PackFilePath(root, folder, false);
            CLogger.LOG_DEBUG(ModuleName, "RequestList [{0}]", path);

            // dataLen keeps one byte of Data free after the largest possible path copy; longer
            // paths are cut to that size, and Header.Length covers the 12 bytes plus the copied
            // bytes, e.g. a 20-byte path gives 32.
            int dataLen = reqPkt.Data.Length - (pos + 1);

            Byte[] arr = System.Text.Encoding.UTF8.GetBytes(path);

            int copyCount = arr.Length > dataLen ? dataLen : arr.Length;
            Array.Copy(arr, 0, reqPkt.Data, pos, copyCount);

            pos += copyCount;

            reqPkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_LIST;
            reqPkt.Header.Length = (UInt16)pos;
            reqPkt.Header.IndexPkt = 1;
            reqPkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(reqPkt);

            return true;
        }

        /// <summary>
        /// Writes the 64-byte serialized header, then at most DataSize payload bytes and never more
        /// than the Data array holds. Any I/O error is logged and gives false.
        /// </summary>
        protected Boolean SavePackageToFile(FileTransferPackage pkt, String fileName)
        {
            if (pkt == null || String.IsNullOrEmpty(fileName))
                return false;

            try
            {
                using (FileStream wfs = File.OpenWrite(fileName))
                {
                    Byte[] buf = new Byte[64];
                    pkt.Header.Read(buf, 0, buf.Length);
                    wfs.Write(buf, 0, buf.Length);

                    if(pkt.Header.DataSize > 0 && pkt.Data != null)
                    {
                        int writeLen = pkt.Header.DataSize > (uint)pkt.Data.Length ? pkt.Data.Length : (int)pkt.Header.DataSize;
                        wfs.Write(pkt.Data, 0, writeLen);
                    }

                    wfs.Close();
                }
                return true;
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "[SavePackageToFile] {0},{1}", e.HResult, e.Message);
            }
            return false;
        }
        #endregion

        #region Response messages
        /// <summary>
        /// Dispatches on the low seven bits of the header byte. file names a temp file holding a
        /// listing, icon or downloaded payload, and fileType picks its parser. After the switch,
        /// any reply with the high bit set goes back to the request queue and the next request is
        /// sent, and OnFMCallback gets the result even when it is null.
        /// </summary>
        public Boolean ResponseProcess(DataPacket pkt, UInt32 fileType, String file)
        {
            if (pkt == null)
                return false;

            FileManagerParamBase result = null;

            switch (pkt.Header.FMT & 0x7F)
            {
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_RESPONSE:
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SHARES:
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_LIST:
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SEARCH:
                    {
                        // A payload delivered as a file takes priority; the branches below only
                        // run when no file came with the reply.
                        if (!String.IsNullOrEmpty(file))
                        {
                            CLogger.LOG_DEBUG(ModuleName, "[FM] File list response result: Fmt:0x{0:X2} Tid:0x{1:X2} ", (Byte)(pkt.Header.FMT & 0x7F), pkt.Header.Trans);
                            // process package in file.
                            switch (fileType)
                            {
                                case (Byte)FILE_INFO_TYPE.DATA:
                                    result = ProcShares(file);
                                    break;
                                case (Byte)FILE_INFO_TYPE.FILE:
                                case (Byte)FILE_INFO_TYPE.FOLDER:
                                    result = ProcList(fileType, file);
                                    break;
                                case (Byte)FILE_INFO_TYPE.SEARCH:
                                    result = ProcSearch(file);
                                    break;
                                case (Byte)FILE_INFO_TYPE.ICON:
                                    result = ProcIcons(file);
                                    AddIconsToTable(result);
                                    break;
                            }
                        }
                        else if ((pkt.Header.FMT & 0x80) != 0 && ((pkt.Header.FMT & 0x7F) == (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_LIST))
                        {
                            // A LIST reply with no file and Trans equal to FM_ERR_INFO_MINUS still
                            // counts as success: no entries are parsed and only the path echoed
                            // after the 12-byte request info is reported.
                            if (pkt.Header.Trans == (UInt16)FMErrorType.FM_ERR_INFO_MINUS)
                            {
                                result = new FileManagerParamFiles(null);
                                result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
                                
                                String strPath = null;
                                TransByteArrayToString(pkt.Data, 12, out strPath);
                                // Splits at the first colon and drops one character after it, e.g.
                                // "C:\Docs" gives ShareFolder "C:" and FolderPath "Docs"; "C:"
                                // alone gives an empty FolderPath because colonIdx + 2 exceeds the
                                // length.
                                int colonIdx = strPath.IndexOf(':');
                                
                                FileManagerParamFiles resultFile = result as FileManagerParamFiles;
                                if (resultFile != null)
                                {
                                    if (colonIdx >= 0)
                                    {
                                        resultFile.ShareFolder = strPath.Substring(0, colonIdx + 1);
                                        resultFile.FolderPath = colonIdx + 2 <= strPath.Length ? strPath.Substring(colonIdx + 2) : "";
                                    }
                                    else
                                    {
                                        resultFile.ShareFolder = "";
                                        resultFile.FolderPath = strPath;

                                    }
                                }
                                

                            }
                            else if (pkt.Header.Trans == 0xFFFB)
                            {
                                // Trans 0xFFFB is reported as ERROR_FM_INFO_NULLPATH with no path.
                                result = new FileManagerParamFiles(null);
                                result.FuncResult = ERROR_RESULT.ERROR_FM_INFO_NULLPATH;
                            }
                        }
                        break;
                    }


                // Command replies to rename, delete, new-folder, read and write requests are
                // parsed only when the high bit is set.
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_COMMAND:
                    {
                        if((pkt.Header.FMT & 0x80) != 0)
                            result = ProcFileOpResp(pkt);
                        break;
                    }
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_CHANGPATH:
                    {
                        if((pkt.Header.FMT & 0x80) != 0)
                        {
                            result = ProcPathChange(pkt);
                        }
                        break;
                    }
				
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQ_FILE_PUSH_INFO:
                    {
						// Push-info packets are handled only when the high bit is clear;
						// ProcFilePushInfo stores the file times and always returns null.
						if ((pkt.Header.FMT & 0x80) != 0x80)
						{
							result = ProcFilePushInfo(pkt);
						}
						break;
                    }
				
                // An exact header byte of 0x80 with Trans 0xFFFF reports success for the current
                // file, using its local source path; any other header byte with Trans 0 is the
                // server's go-ahead and starts sending through ProcFileUpload.
                case (Byte)FileTransferMsgType.FMT_WRITE_FILE:
                    if (pkt.Header.FMT == 0x80)
                    {
                        if (pkt.Header.Trans == 0xFFFF)
                        {
                            result = new FileManagerParamUpload(null);
                            result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
                            (result as FileManagerParamUpload).SourcePath = PackFilePath(_transferingInfo.SrcFolder, _transferingInfo.File, true);
                        }
                    }
                    else if (pkt.Header.Trans == 0)
                    {
                        result = ProcFileUpload(pkt);
                    }
                    break;

                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST:
                    // Acts only on the exact header byte 0x81. Trans 0xFFFF is reported only if
                    // its timestamp matches the one latched in TransferingInfo; a named file is a
                    // finished download; otherwise Trans 0 with IndexPkt below TotalPkt updates
                    // progress.
                    if (pkt.Header.FMT == 0x81)
                    {
                        if (pkt.Header.Trans == 0xFFFF)
                        {
                            lock (_transferingInfo._lockObj)
                            {
                                if (_transferingInfo.Timestamp == pkt.Header.Timestamp)
                                {
                                    result = new FileManagerParamUpload(null);
                                    result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
                                    (result as FileManagerParamUpload).SourcePath = PackFilePath(_transferingInfo.SrcFolder, _transferingInfo.File, true);
                                }
                            }
                        }
                        else
                        {
                            if (!String.IsNullOrEmpty(file))
                            {
                                CLogger.LOG_DEBUG(ModuleName, "FMT_CLIENT_REQUEST File downloaded Time[{0}] [{1}/{2}]", pkt.Header.Timestamp, pkt.Header.IndexPkt, pkt.Header.TotalPkt);
                                result = ProcFileDownload(file);
                            }
                            else if (pkt.Header.Trans == 0 && pkt.Header.IndexPkt < pkt.Header.TotalPkt)
                            {
                                UpdateTransferingInfos(pkt);
                                CLogger.LOG_DEBUG(ModuleName, "FMT_CLIENT_REQUEST Time[{0}] [{1}/{2}]", pkt.Header.Timestamp, pkt.Header.IndexPkt, pkt.Header.TotalPkt);
                            }
                        }
                    }
                    break;
            }

            // Only packets with the high bit set release a queued request, so the queue does not
            // advance on packets without it.
            if ((pkt.Header.FMT & 0x80) != 0)
            {
                _requestQueue.Response(pkt);
                _requestQueue.DoNextRequest();
            }
           
            // Invoked for every non-null packet, even when result stays null.
            this.OnFMCallback?.Invoke(result);

            return true;
        }

        /// <summary>
        /// Same dispatch for payloads already in memory. A null data array, an unlisted fileType or
        /// an unhandled header type falls back to the file-based overload, which then does the
        /// queue and callback work itself. These byte arrays still begin with the transfer header,
        /// so the parsers are called with includeFileHeader true.
        /// </summary>
        public Boolean ResponseProcess(DataPacket pkt, UInt32 fileType, Byte[] data, String fileName)
        {
            if (data == null)
                return ResponseProcess(pkt, fileType, fileName);

            CLogger.LOG_DEBUG(ModuleName, "[FM] Fmt:0x{0:X2} Tid:0x{1:X2},filetype:{2}", pkt.Header.FMT, pkt.Header.Trans, fileType);

            FileManagerParamBase result = null;


            Byte fmt = (Byte)(pkt.Header.FMT & 0x7F);
            switch (fmt)
            {
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_RESPONSE:
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SHARES:
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_LIST:
                case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SEARCH:
                    {
                        CLogger.LOG_DEBUG(ModuleName, "[FM] File list response result: Fmt:0x{0:X2} Tid:0x{1:X2} ", fmt, pkt.Header.Trans);
                        // process package in file.
                        switch (fileType)
                        {
                            case (Byte)FILE_INFO_TYPE.DATA:
                                result = ProcShares(data, (UInt32)data.Length, true);
                                break;
                            case (Byte)FILE_INFO_TYPE.FILE:
                            case (Byte)FILE_INFO_TYPE.FOLDER:
                                result = ProcList(fileType, data, (UInt32)data.Length, true);
                                break;
                            case (Byte)FILE_INFO_TYPE.SEARCH:
                                result = ProcSearch(data, (UInt32)data.Length, true);
                                break;
                            case (Byte)FILE_INFO_TYPE.ICON:
                                result = ProcIcons(data, (UInt32)data.Length, true);
                                AddIconsToTable(result);
                                break;
                            default:
                                return ResponseProcess(pkt, fileType, fileName);

                        }
                        break;
                    }
				
					case (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST:

                        // Unlike the file overload, Trans 0xFFFF is reported here without
                        // comparing timestamps, and a named file has its bytes written straight to
                        // the destination.
                        if (pkt.Header.FMT == 0x81)
                        {
                            if (pkt.Header.Trans == 0xFFFF)
                            {
                                lock (_transferingInfo._lockObj)
                                {
                                    result = new FileManagerParamUpload(null);
                                    result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
                                    (result as FileManagerParamUpload).SourcePath = PackFilePath(_transferingInfo.SrcFolder, _transferingInfo.File, true);
                                }
                                
                            }
                            else if (!String.IsNullOrEmpty(fileName))
                            {
                                result = ProcFileDownload(data, (UInt32)data.Length, fileName);
                            }
                            else if (pkt.Header.Trans == 0 && pkt.Header.IndexPkt < pkt.Header.TotalPkt)
                            {
                                UpdateTransferingInfos(pkt);
                            }
                        }
                        break;

                default:
					return ResponseProcess(pkt, fileType, fileName);
            }

            // Same queue release and callback as the file overload; the early returns above skip
            // this because the other overload already did it.
            if ((pkt.Header.FMT & 0x80) != 0)
            {
                _requestQueue.Response(pkt);
                _requestQueue.DoNextRequest();
            }

            this.OnFMCallback?.Invoke(result);
			
            return true;
        }

        /// <summary>
        /// File variants read and delete the temp file through ReadResource, which strips the
        /// transfer header, so parsing starts at offset 0.
        /// </summary>
        protected FileManagerParamBase ProcShares(String file)
        {
            Byte[] dataArr = ReadResource(file, out uint dataSize);
            if (dataArr == null)
                return null;
            return ProcShares(dataArr, dataSize, false);
        }

        /// <summary>
        /// Layout: a 2-byte RootHeader with link and drive counts, one null-terminated string that
        /// is read and discarded, then RootLinkCount link records (8-byte info, label, link path)
        /// and DriveCount drive records (4-byte info, label). Drives go into ShareList first and
        /// links after them, so 2 links and 3 drives give the 3 drives, then the 2 links.
        /// </summary>
        protected FileManagerParamBase ProcShares(Byte[] data, UInt32 dataLen, bool includeFileHeader = true)
        {
            if (data == null || dataLen == 0)
                return null;

            UInt32 pos = 0;
            // In-memory payloads still start with the transfer header, which is skipped.
            if (includeFileHeader)
                pos += (UInt32)FileTransferHeader2.LEN;

            String str;

            FileManagerParamShares result = new FileManagerParamShares(null);
            result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;

            RootHeader entLinkHead = new RootHeader();
            entLinkHead.Write(data, (int)pos, 2);
            pos += 2;

            // Each TransByteArrayToString call advances pos past the string and its zero byte.
            pos += (UInt32)TransByteArrayToString(data, (int)pos, out str);

            List<FileManagerShare> list = new List<FileManagerShare>();
            // One RootLinkInfo is reused for every record; only its values are copied into each
            // new FileManagerShare.
            RootLinkInfo entLink = new RootLinkInfo();
            for (int i = 0; i < entLinkHead.RootLinkCount; i++)
            {
                entLink.Write(data, (int)pos, 8);
                pos += 8;

                FileManagerShare entShare = new FileManagerShare();

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out str);
                entShare.Label = str;

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out str);
                entShare.LinkPath = str;
                
                // Every link is typed as a junction, whatever its info record holds.
                entShare.Type = (Byte)FileManagerSubType.FILEMANAGER_SUBTYPE_JUNCTION;
                entShare.ID = entLink.RootLinkId;
                entShare.IconIdx = entLink.IconIdx;
                list.Add(entShare);
            }

            FMDriveInfo rooInfo = new FMDriveInfo();
            for (int i = 0; i < entLinkHead.DriveCount; i++)
            {
                rooInfo.Write(data, (int)pos, 4);
                pos += 4;

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out str);
                FileManagerShare entShare = new FileManagerShare();

                entShare.Type = rooInfo.DriveType;
                entShare.ID = rooInfo.Drive;
                entShare.IconIdx = rooInfo.IconIdx;
                entShare.Label = str;
                result.ShareList.Add(entShare);
            }

            result.ShareList.AddRange(list);

            return result;
        }

        protected FileManagerParamBase ProcList(UInt32 info, String file)
        {
            Byte[] dataArr = ReadResource(file, out uint dataSize);
            if (dataArr == null)
                return null;
            return ProcList(info, dataArr, dataSize, false);
        }

        /// <summary>
        /// info 1 selects the cloud layout (8-byte header, share name, empty FolderPath); any other
        /// value selects the folder layout (2-byte header, full path split at the colon). Both are
        /// followed by entNum entries, each a 28-byte FileManagerFileInfo and a null-terminated
        /// name.
        /// </summary>
        protected FileManagerParamBase ProcList(UInt32 info, Byte[] data, UInt32 dataLen, bool includeFileHeader = true)
        {
            if (data == null || dataLen == 0)
                return null;

            UInt32 pos = 0;
            if (includeFileHeader)
                pos += (UInt32)FileTransferHeader2.LEN;

            UInt32 maxLen = dataLen;

            FileManagerParamFiles result = new FileManagerParamFiles(null);

            String pathStr = "";
            int entNum = 0;

            FileManagerFileInfo entFile;


            if (info == 1)  // Cloud
            {
                RootLinkInfoHeader entHead = new RootLinkInfoHeader();
                entHead.Write(data, (int)pos, 8);
                pos += 8;

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out pathStr);
                result.ShareFolder = pathStr;
                result.FolderPath = "";
                entNum = entHead.FileNum;
            }
            else
            {
                FileInfoHeader entHead = new FileInfoHeader();
                entHead.Write(data, (int)pos, 2);
                pos += 2;

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out pathStr);

                // All backslashes right after the colon are skipped, e.g. "D:\\Work\x" gives
                // ShareFolder "D:" and FolderPath "Work\x"; a path with no colon goes whole into
                // FolderPath.
                int p = pathStr.IndexOf(':');
                if (p >= 0)
                {
                    result.ShareFolder = pathStr.Substring(0, p + 1);
                    int p1 = p + 1;
                    while (p1 < pathStr.Length)
                    {
                        if (pathStr[p1] != '\\')
                            break;
                        p1++;
                    }
                    result.FolderPath = pathStr.Substring(p1);
                }
                else
                {
                    result.ShareFolder = "";
                    result.FolderPath = pathStr;
                }

                entNum = entHead.FileNum;
            }

            entFile = new FileManagerFileInfo();
            for (int i = 0; i < entNum; i++)
            {
                // Stops early when fewer than 29 bytes remain at pos, so a short payload yields
                // fewer entries but still ERROR_SUCCESS.
                if (!((pos + 28) < maxLen))
                    break;

                entFile.Write(data, (int)pos, 28);
                pos += 28;

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out pathStr);
                FileManagerFile entFM = new FileManagerFile();

                entFM.Label = pathStr;
                entFM.Seq = entFile.Seq;
                entFM.Attribute = entFile.Attribute;
                entFM.IconIdx = entFile.IconIdx;
                entFM.Size = 0;
                // Folders keep size 0; files combine the two 32-bit halves, e.g. HighValue 1 and
                // LowValue 10 give 4,294,967,306.
                if (!((entFM.Attribute & (UInt32)FileAttributes.Directory) != 0))
                {
                    if (entFile.HLSize.HighValue != 0)
                    {
                        entFM.Size = entFile.HLSize.HighValue;
                        entFM.Size <<= 32;
                    }

                    entFM.Size += entFile.HLSize.LowValue;
                }

                // DateModified takes the entry's HLLAccessTime words.
                entFM.DateModified.dwHighDateTime = (int)entFile.HLLAccessTime.HighValue;
                entFM.DateModified.dwLowDateTime = (int)entFile.HLLAccessTime.LowValue;

                result.FileList.Add(entFM);
            }

            result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;

            return result;
        }

        protected FileManagerParamBase ProcSearch(String file)
        {
            Byte[] dataArr = ReadResource(file, out uint dataSize);
            if (dataArr == null)
                return null;
            return ProcSearch(dataArr, dataSize, false);
        }

        /// <summary>
        /// Layout: a 2-byte header with FileNum, the search key as a null-terminated string, then
        /// per hit a 28-byte SearchInfo, the label and the absolute path, each null-terminated. The
        /// loop also stops once pos reaches dataLen.
        /// </summary>
        protected FileManagerParamBase ProcSearch(Byte[] data, UInt32 dataLen, bool includeFileHeader = true)
        {
            if (data == null || dataLen == 0)
                return null;

            UInt32 pos = 0;
            if (includeFileHeader)
                pos += (UInt32)FileTransferHeader2.LEN;

            FileManagerParamSearch result = new FileManagerParamSearch(null);

            String pathStr;
            String targetPathStr = "";

            FileInfoHeader entHead = new FileInfoHeader();
            entHead.Write(data, (int)pos, 2);
            pos += 2;

            pos += (UInt32)TransByteArrayToString(data, (int)pos, out pathStr);

            result.Key = pathStr;

            SearchInfo entLink = new SearchInfo();
            for (int i = 0; i < entHead.FileNum && pos < dataLen; i++)
            {
                entLink.Write(data, (int)pos, 28);
                pos += 28;

                pos += (UInt32)TransByteArrayToString(data, (int)pos, out pathStr);
                pos += (UInt32)TransByteArrayToString(data, (int)pos, out targetPathStr);

                FileManagerFileSearch entFile = new FileManagerFileSearch();

                entFile.Seq = entLink.Seq;
                entFile.IconIdx = entLink.IconIdx;
                entFile.Label = pathStr;
                entFile.Attribute = entLink.Attribute;
                entFile.DateModified.dwHighDateTime = (int)entLink.HLLAccessTime.HighValue;
                entFile.DateModified.dwLowDateTime = (int)entLink.HLLAccessTime.LowValue;
                // Same 64-bit size build as ProcList, but folders are not set to 0 here.
                entFile.Size = ((long)entLink.HLSize.HighValue << 32) + entLink.HLSize.LowValue;
                entFile.AbsPath = targetPathStr;

                result.FileList.Add(entFile);
            }

            return result;
        }

        protected FileManagerParamBase ProcIcons(String file)
        {
            Byte[] dataArr = ReadResource(file, out uint dataSize);
            if (dataArr == null)
                return null;
            return ProcIcons(dataArr, dataSize, false);
        }

        /// <summary>
        /// Layout: a 2-byte header with IconNum, then 12-byte IdxIconInfo entries giving each
        /// icon's index, offset and size. Offset counts from the start of the payload including the
        /// transfer header, so basePos is 0 for in-memory data and FileTransferHeader2.LEN for data
        /// read from a file, whose header is already stripped.
        /// </summary>
        protected FileManagerParamBase ProcIcons(Byte[] data, UInt32 dataLen, bool includeFileHeader = true)
        {
            if (data == null || dataLen == 0)
                return null;

            UInt32 pos = 0;
            if (includeFileHeader)
                pos += (UInt32)FileTransferHeader2.LEN;

            IconInfoHeader entHead = new IconInfoHeader();
            entHead.Write(data, (int)pos, 2);
            pos += 2;

            // No icons gives null rather than an empty result, and AddIconsToTable ignores null.
            if (entHead.IconNum <= 0)
                return null;

            FileManagerParamIcon result = new FileManagerParamIcon(null);
            result.FuncResult = ERROR_RESULT.ERROR_SUCCESS;

            UInt32 pos2 = 0;
            UInt32 basePos = (UInt32)(includeFileHeader ? 0 : FileTransferHeader2.LEN);
            IdxIconInfo entIcon = new IdxIconInfo();
            for (int i = 0; i < entHead.IconNum; i++)
            {
                // Stops when the next 12-byte entry would pass either dataLen or the end of the
                // array; icons already loaded are kept.
                if ((UInt64)pos + 12 > dataLen || (UInt64)pos + 12 > (UInt64)data.Length)
                    break;

                entIcon.Write(data, (int)pos, 12);
                pos += 12;

                // A zero size is only logged. An out-of-range or unloadable icon sets
                // ERROR_FM_UNPACK_ICON but the loop goes on, so the result can carry both loaded
                // icons and an error code.
                if (entIcon.Size <= 0)
                {
                    CLogger.LOG_DEBUG(ModuleName, "[ProcIcons] - {0} icon size = 0 ", entIcon.Idx);
                }
                else if (entIcon.Offset < basePos
                    || (UInt64)(entIcon.Offset - basePos) + (UInt64)entIcon.Size > dataLen
                    || (UInt64)(entIcon.Offset - basePos) + (UInt64)entIcon.Size > (UInt64)data.Length)
                {
                    CLogger.LOG_ERR(ModuleName, "[ProcIcons] - {0} icon out of range (offset:{1} size:{2})", entIcon.Idx, entIcon.Offset, entIcon.Size);
                    result.FuncResult = ERROR_RESULT.ERROR_FM_UNPACK_ICON;
                }
                else
                {
                    pos2 = entIcon.Offset - basePos;
                    Bitmap bitmap;
                    if (ImagingUtil.LoadIconFromMemory(data, (int)pos2, (int)entIcon.Size, out bitmap))
                    {
                        result.Icon.Add(new KeyValuePair<int, Bitmap>((int)entIcon.Idx, bitmap));
                    }
                    else
                    {
                        CLogger.LOG_ERR(ModuleName, "[ProcIcons] - {0} icon(0x{1:X8}) err({2})", entIcon.Idx, bitmap != null ? (uint)(int)bitmap.GetHicon() : 0u, System.Runtime.InteropServices.Marshal.GetLastWin32Error());
                        result.FuncResult = ERROR_RESULT.ERROR_FM_UNPACK_ICON;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Reads a temp file laid out as a FileTransferHeader2 followed by DataSize payload bytes
        /// and returns only the payload. A short header, zero size, size larger than the rest of
        /// the file or short read each logs and returns null with dataSize 0, leaving the file on
        /// disk; only after a full read is the file deleted.
        /// </summary>
        protected Byte[] ReadResource(String file, out UInt32 dataSize)
        {
            dataSize = 0;
            FileStream rfs = null;
            FileTransferHeader2 header = new FileTransferHeader2();

            try
            {
                rfs = File.OpenRead(file);

                Byte[] buf = new Byte[FileTransferHeader2.LEN];

                int rd = 0;
                rd = rfs.Read(buf, 0, buf.Length);
                if (rd < FileTransferHeader2.LEN)
                {
                    CLogger.LOG_ERR(ModuleName, "[DChIn ][FM] read transfer header bytes={0}", rd);
                    return null;
                }

                header.Write(buf);
                if(header.DataSize <= 0)
                {
                    CLogger.LOG_ERR(ModuleName, "[DChIn ][FM] empty data info {0}", header.DataSize);
                    return null;
                }

                if ((Int64)header.DataSize > rfs.Length - FileTransferHeader2.LEN)
                {
                    CLogger.LOG_ERR(ModuleName, "[DChIn ][FM] data size {0} exceeds file length {1}", header.DataSize, rfs.Length);
                    return null;
                }

                // buf is reused: resizing to DataSize drops the header bytes, which have already
                // been parsed.
                Array.Resize(ref buf, (int)header.DataSize);

                rd = rfs.Read(buf, 0, buf.Length);
                if (rd < buf.Length)
                {
                    CLogger.LOG_ERR(ModuleName, "[DChIn ][FM] read data error. bytes={0}", rd);
                    return null;
                }

                // The stream is closed first so File.Delete is not blocked by it.
                rfs.Close();

                File.Delete(file);

                dataSize = header.DataSize;

                return buf;

            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "[DChIn ][FM] read resource err:{0},{1}", e.HResult, e.Message);
            }
            finally
            {
                rfs?.Close();
            }

            return null;
        }

        /// <summary>
        /// Reads a UTF-8 string ending at the first zero byte at or after startIndex and returns
        /// its byte count including that zero, e.g. bytes 'a','b',0 give "ab" and 3. With no zero
        /// byte, a null array or startIndex out of range it returns 0 and an empty string, so
        /// callers adding the result to pos do not move.
        /// </summary>
        protected int TransByteArrayToString(Byte[] data, int startIndex, out String str)
        {
            str = "";
            if(data == null || startIndex < 0 || startIndex >= data.Length)
            {
                return 0;
            }

            int length = 0;
            for (int i = startIndex; i < data.Length; i++)
            {
                if (data[i] != 0) continue;

                length = (i - startIndex) + 1;
                str = System.Text.Encoding.UTF8.GetString(data, startIndex, length);
                // GetString keeps the zero byte as a '\0' character, so it is cut off here.
                if (str[str.Length - 1] == 0)
                    str = str.Substring(0, str.Length - 1);
                break;
            }

            return length;
        }

        /// <summary>
        /// Null or empty input gives 0 and a null array; callers copy the array only when the count
        /// is positive.
        /// </summary>
        protected int TransStringToByteArray(String str, out Byte[] data)
        {
            data = null;
            if (String.IsNullOrEmpty(str))
                return 0;

            data = System.Text.Encoding.UTF8.GetBytes(str);

            return data.Length;
        }
        
        /// <summary>
        /// Queues a rename of entry idx using command type FLAG_DELETE_FILE; ProcFileOpResp reports
        /// replies with that command type as FileManagerParamRenameFile. Payload: the 16-byte
        /// FMRequestFileCmd, then the new name in UTF-8 and a zero byte. path is only checked for
        /// being non-empty and is not sent.
        /// </summary>
        public Boolean Cmd_RenameFile(String path, UInt32 idx, String newName)
        {
            if (String.IsNullOrEmpty(path) || idx < 0 || String.IsNullOrEmpty(newName))
                return false;

            int dataLen = 0;
            DataPacket pkt = new DataPacket();
            FMRequestFileCmd info = new FMRequestFileCmd();

            info.CmdType = (UInt16)Types.FLAG_DELETE_FILE;
            info.Index = (UInt16)idx;

            info.Read(pkt.Data, 0, 16); dataLen += 16;
            int maxLen = (pkt.Data.Length - dataLen) - 1;

            Byte[] arr;
            if (TransStringToByteArray(newName, out arr) > 0)
            {
                Array.Copy(arr, 0, pkt.Data, dataLen, Math.Min(arr.Length, maxLen)); dataLen += arr.Length;
                pkt.Data[dataLen++] = 0;
            }

            CLogger.LOG_DEBUG(ModuleName, "[FM] Send rename request packet (DATAPKG) - seq:{0} name:{1}", idx, newName);
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_COMMAND;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(pkt);

            return true;
        }

        /// <summary>
        /// Payload: the 16-byte command with FileCount, then each index as two bytes from
        /// BitConverter, cut to 16 bits, e.g. three files give Length 16 + 6 = 22. Indexes stop
        /// being added near the end of Data, while FileCount still holds the full count.
        /// </summary>
        public Boolean Cmd_DeleteFiles(String path, List<uint> fileList)
        {
            if (String.IsNullOrEmpty(path) || fileList == null || fileList.Count <= 0)
                return false;

            int dataLen = 0;
            int fileCnt = fileList.Count;
            DataPacket pkt = new DataPacket();
            FMRequestFileCmd info = new FMRequestFileCmd();

            info.CmdType = (UInt16)Types.FLAG_DCMD_DELETE_FILE_MULTI;
            info.FileCount = (UInt16)fileCnt;

            info.Read(pkt.Data, dataLen, 16); dataLen += 16;

            for (int i = 0; i < fileCnt && dataLen < (pkt.Data.Length - sizeof(UInt16)); i++)
            {
                Byte[] arr = BitConverter.GetBytes((UInt16)fileList[i]);
                Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length); dataLen += arr.Length;
            }

            CLogger.LOG_DEBUG(ModuleName, "[FM] Send delete request packet (DATAPKG) - count:{0} ", fileCnt);
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_COMMAND;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(pkt);

            return true;
        }

        /// <summary>
        /// A Hidden attribute sets the forced-command byte to the hidden-folder flag. The payload
        /// is the 16-byte command, the folder name with a zero byte and, when pushInfo is given, a
        /// copy of it. If the room check fails nothing is queued and false is returned; otherwise
        /// the result is AddRequest's own.
        /// </summary>
        public Boolean Cmd_NewFolder(String path, String folder, PushInfo pushInfo, FileAttributes attributes)
        {
            if (String.IsNullOrEmpty(path) || String.IsNullOrEmpty(folder))
                return false;

            int dataLen = 0;
            DataPacket pkt = new DataPacket();
            FMRequestFileCmd cmdMsg = new FMRequestFileCmd();

            cmdMsg.CmdType = (UInt16)Types.FLAG_DCMD_CREATE_FOLDER;

            if ((attributes & FileAttributes.Hidden) != 0)
                cmdMsg.ForcedCmd = (Byte)FMCreateFolderTypes.FLAG_DCMD_FORCED_CMD_HIDDEN;

            cmdMsg.Read(pkt.Data, dataLen, 16); dataLen += 16;
            int maxLen = (pkt.Data.Length - dataLen) - 1;

            int strLen;
            Byte[] arr;
            strLen = TransStringToByteArray(folder, out arr);
            if (strLen > 0)
            {
                Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length); dataLen += strLen;
                pkt.Data[dataLen++] = 0;
            }

            if (pushInfo != null)
            {
                maxLen -= dataLen;
                if (maxLen < PushInfo.LEN)
                {
                    CLogger.LOG_INFO(ModuleName, "[FM] Skip packing push info of new folder request packet (DATAPKG) name:[{0}]", folder);
                    return false;
                }

                // The version 1 is set on the new copy, so the caller's pushInfo keeps its own
                // version.
                new PushInfo(pushInfo) { version = 1 }.Read(pkt.Data, dataLen, PushInfo.LEN); dataLen += PushInfo.LEN;
            }

            CLogger.LOG_DEBUG(ModuleName, "[FM] Send new folder request packet (DATAPKG) - path:{0} name:{1}", path, folder);
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_COMMAND;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;

            return _requestQueue.AddRequest(pkt);
        }

        /// <summary>
        /// The payload is the UTF-8 path and a zero byte, written only if it fits inside Data; a
        /// path that does not fit is sent with Length 0. The reply is parsed by ProcPathChange.
        /// </summary>
        public Boolean RequestChangePath(String path)
        {
            if (String.IsNullOrEmpty(path))
                return false;

            int dataLen = 0;
            DataPacket pkt = new DataPacket();

            int strLen;
            Byte[] arr;
            strLen = TransStringToByteArray(path, out arr);
            if (strLen > 0 && (dataLen + strLen + 1) < pkt.Data.Length)
            {
                Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length); dataLen += strLen;
                pkt.Data[dataLen++] = 0;
            }

            CLogger.LOG_DEBUG(ModuleName, "[FM] Send change path request packet (DATAPKG) - path:{0}", path);
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_CHANGPATH;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(pkt);

            return true;
        }


        /// <summary>
        /// Maps the Trans word of a command reply: success, I/O error and in-use each have their
        /// own code; failed, bad parameter and any unknown value give ERROR_FM_FILEOPERATION.
        /// </summary>
        protected ERROR_RESULT ConvertFileOPTransAckToFMErr(UInt16 transactionAck)
        {
            ERROR_RESULT result = ERROR_RESULT.ERROR_SUCCESS;
            switch (transactionAck)
            {
                case (UInt16)FMCommonError.OPERATION_SUCCESS:
                    result = ERROR_RESULT.ERROR_SUCCESS;
                    break;
                case (UInt16)FMCommonError.OPERATION_IO_ERROR:
                    result = ERROR_RESULT.ERROR_FM_TRANSFER_IOERR;
                    break;
                case (UInt16)FMCommonError.OPERATION_IN_USED:
                    result = ERROR_RESULT.ERROR_FM_FILEOPERATION_INUSED;
                    break;
                case (UInt16)FMCommonError.OPERATION_FAILED:
                case (UInt16)FMCommonError.OPERATION_ERRO_PARAM:
                default:
                    result = ERROR_RESULT.ERROR_FM_FILEOPERATION;
                    break;
            }
            return result;
        }

        /// <summary>
        /// Reads the command echoed in the first 16 bytes of the reply to learn which request it
        /// answers, while Trans carries the outcome. A successful read or write request, and an
        /// unknown write error, returns null.
        /// </summary>
        protected FileManagerParamBase ProcFileOpResp(DataPacket pkt)
        {
            FileManagerParamBase result = null;

            FMRequestFileCmd info = new FMRequestFileCmd();

            info.Write(pkt.Data, 0, 16);

            CLogger.LOG_DEBUG(ModuleName, "CFileManager ProcFileOpResp Fmt:{0:X2} Result:{1:X4} Cmd:({2:X4}) Idx:({3}) FileCnt:({4}), Forced:({5})",

            pkt.Header.FMT,
            pkt.Header.Trans,
            info.CmdType,
            info.Index,
            info.FileCount,
            info.ForcedCmd);

            switch (info.CmdType)
            {
                // Delete results carry only the mapped Trans code.
                case (UInt16)Types.FLAG_DCMD_DELETE_FILE_MULTI:
                {
                    result = new FileManagerParamDeleteFile(null);
                    result.FuncResult = ConvertFileOPTransAckToFMErr(pkt.Header.Trans);
                }
                break;

                case (UInt16)Types.FLAG_DELETE_FILE:
                {
                    result = new FileManagerParamRenameFile(null);
                    result.FuncResult = ConvertFileOPTransAckToFMErr(pkt.Header.Trans);

                    break;
                }

                case (UInt16)Types.FLAG_DCMD_CREATE_FOLDER:
                {
                    result = new FileManagerParamNewFolder(null);
                    // OPERATION_HAD_FOLDER counts as success, so creating a folder that already
                    // exists is not reported as an error.
                    result.FuncResult = pkt.Header.Trans == (UInt16)FMCommonError.OPERATION_SUCCESS ? ERROR_RESULT.ERROR_SUCCESS :
                        (pkt.Header.Trans == (UInt16)FMCommonError.OPERATION_HAD_FOLDER ? ERROR_RESULT.ERROR_SUCCESS : ConvertFileOPTransAckToFMErr(pkt.Header.Trans));
                    break;
                }

                // A successful read request gives no result here; only failures become a
                // FileManagerParamDownload, with failed and bad-parameter both mapped to
                // ERROR_FM_ERROR_PARAMETER and anything else to ERROR_FM_UNKNOWN.
                case (UInt16)Types.FLAG_DCMD_REQUEST_READ_FILE:
                {
                    if(pkt.Header.Trans != (UInt16)FMCommonError.OPERATION_SUCCESS)
                    {
                        result = new FileManagerParamDownload(null);
                        switch (pkt.Header.Trans)
                        {
                            case (UInt16)FMCommonError.OPERATION_ERRO_PARAM:
                            case (UInt16)FMCommonError.OPERATION_FAILED:
                                result.FuncResult = ERROR_RESULT.ERROR_FM_ERROR_PARAMETER;
                                break;
                            default:
                            {
                                CLogger.LOG_DEBUG(ModuleName, "[FM ProcFileOpResp] Download - unknown error:0x{0,4:F}", pkt.Header.Trans);
                                result.FuncResult = ERROR_RESULT.ERROR_FM_UNKNOWN;
                            }
                            break;
                        }
                    }
                }
                break;

                // Success and unknown codes return null; failed or bad parameter give
                // ERROR_FM_ERROR_PARAMETER, and OPERATION_HAD_FOLDER is reported as
                // ERROR_FM_UPLOAD_FILE_EXIST.
                case (UInt16)Types.FLAG_DCMD_REQUEST_WRITE_FILE:
                {
                    switch (pkt.Header.Trans)
                    {
                        case (UInt16)FMCommonError.OPERATION_SUCCESS:
                            break;
                        case (UInt16)FMCommonError.OPERATION_FAILED:
                        case (UInt16)FMCommonError.OPERATION_ERRO_PARAM:
                        {
                            result = new FileManagerParamUpload(null);
                            result.FuncResult = ERROR_RESULT.ERROR_FM_ERROR_PARAMETER;
                            break;
                        }
                        case (UInt16)FMCommonError.OPERATION_HAD_FOLDER:
                        {
                            result = new FileManagerParamUpload(null);
                            result.FuncResult = ERROR_RESULT.ERROR_FM_UPLOAD_FILE_EXIST;
                            break;
                        }
                        default:
                        {
                            CLogger.LOG_DEBUG(ModuleName, "[FM ProcFileOpResp] Upload - unknown error:0x{0,4:f}", pkt.Header.Trans);
                            break;
                        }
                    }
                }break;
            }
            return result;
        }

        /// <summary>
        /// Queues a read request for entry idxFrom with the label and a zero byte after the 16-byte
        /// command. The label joins the request list and TransferingInfo is reset in download mode
        /// before queuing, so the reply naming that file can be matched by ProcFileDownload. An
        /// empty label sends no name.
        /// </summary>
        public Boolean Download(UInt32 idxFrom, String label, String srcFolder, String destFolder)
        {
            if (String.IsNullOrEmpty(srcFolder))
                return false;

            int dataLen = 0;
            DataPacket pkt = new DataPacket();
            FMRequestFileCmd info = new FMRequestFileCmd();

            info.CmdType = (UInt16)Types.FLAG_DCMD_REQUEST_READ_FILE;
            info.Index = (UInt16)idxFrom;

            info.Read(pkt.Data, dataLen, 16); dataLen += 16;

            int strLen;
            Byte[] arr;
            strLen = TransStringToByteArray(label, out arr);
            if (strLen > 0)
            {
                Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length); dataLen += strLen;
                pkt.Data[dataLen++] = 0;
            }
            CLogger.LOG_DEBUG(ModuleName, "[FM] Send file download request packet (DATAPKG)(idx:{0}) - name:{1}", idxFrom, label);
            AddRequestFile(label);

            // to compare file name after received respone.
            ResetTransferingInfo(label, srcFolder, destFolder, true);

            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_COMMAND;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(pkt);

            return true;
        }

        /// <summary>
        /// Queues a write request that always allows overwrite. The 64-bit size is split into two
        /// 32-bit words, e.g. 5,000,000,000 bytes gives SizeHigh 1 and SizeLow 705,032,704. The
        /// payload names the destination as destFolder joined with label using the server slash.
        /// </summary>
        public Boolean Upload(UInt32 idxFrom, String label, String srcFolder, String destFolder, UInt64 fileSize)
        {
            if (String.IsNullOrEmpty(label))
                return false;

            int dataLen = 0;
            DataPacket pkt = new DataPacket();

            FMRequestFileCmd info = new FMRequestFileCmd();

            info.CmdType = (UInt16)Types.FLAG_DCMD_REQUEST_WRITE_FILE;
            info.Index = (UInt16)idxFrom;
            info.ForcedCmd = (Byte)FMCreateFolderTypes.FLAG_DCMD_ALLOW_OVERWRITE; // always overwrite

            UInt64 g = (UInt64)UInt32.MaxValue + 1;
            info.FMFileInfo.SizeHigh = (UInt32)(fileSize / g);
            info.FMFileInfo.SizeLow = (UInt32)(fileSize % g);

            info.Read(pkt.Data, dataLen, 16); dataLen += 16;

            String fileName = PackFilePath(destFolder, label);
            int strLen;
            Byte[] arr;
            strLen = TransStringToByteArray(fileName, out arr);
            if (strLen > 0)
            {
                Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length); dataLen += strLen;
                pkt.Data[dataLen++] = 0;
            }

            // Must come before the timestamp is set, because the reset zeroes ReqTimpstamp.
            ResetTransferingInfo(label, srcFolder, destFolder, false);

            CLogger.LOG_DEBUG(ModuleName, "[FM] Send file upload request packet (DATAPKG)(Idx:{0}) - name:{1}", idxFrom, label);
            // Stamped in the header and kept so AbortTransfer can name this transfer before the
            // server has sent its own timestamp.
            _transferingInfo.ReqTimpstamp = Time.GetTimeStamp();
            pkt.Header.Timestamp = _transferingInfo.ReqTimpstamp;
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_COMMAND;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;
            _requestQueue.AddRequest(pkt);

            return true;
        }

        /// <summary>
        /// Clears all transfer state under the lock; Timestamp 0 lets the next
        /// UpdateTransferingInfos or ProcFilePushInfo latch a new server timestamp.
        /// </summary>
        protected void ResetTransferingInfo(String label, String srcFolder, String destFolder, bool isDownload = true)
        {
            lock (_transferingInfo._lockObj)
            {
                _transferingInfo.File = label;
                _transferingInfo.SrcFolder = srcFolder;
                _transferingInfo.DestFolder = destFolder;

                _transferingInfo.Timestamp = 0;
                _transferingInfo.ReqTimpstamp = 0;
                _transferingInfo.FileSize = _transferingInfo.TransSize = 0;
                _transferingInfo.Download = isDownload;

                _transferingInfo.PktIdx = 0;
                _transferingInfo.PktTotal = 0;

                _transferingInfo.Progress = 0;
                _transferingInfo.ftCreate.dwLowDateTime = _transferingInfo.ftCreate.dwHighDateTime = 0;
                _transferingInfo.ftModify.dwLowDateTime = _transferingInfo.ftModify.dwHighDateTime = 0;
				_transferingInfo.ftAccess.dwLowDateTime = _transferingInfo.ftAccess.dwHighDateTime = 0;
            }
        }

        /// <summary>
        /// Adds the name unless an equal one, ignoring case, is already listed; a duplicate still
        /// returns true and only an empty name returns false.
        /// </summary>
        protected Boolean AddRequestFile(String file)
        {
            if (String.IsNullOrEmpty(file))
                return false;

            lock (_requestFiles._lockObj)
            {
                foreach (String name in _requestFiles.lstFiles)
                {
                    if (name.Equals(file, StringComparison.OrdinalIgnoreCase))
                        return true;
                }

                _requestFiles.lstFiles.Add(file);
            }

            return true;
        }

        /// <summary>
        /// Removes only the first match, ignoring case; an empty name does nothing.
        /// </summary>
        protected void RemoveRequestFile(String file)
        {
            if (String.IsNullOrEmpty(file))
                return;

            lock (_requestFiles._lockObj)
            {

                for (int i = 0; i < _requestFiles.lstFiles.Count; i++)
                {
                    if(_requestFiles.lstFiles[i].Equals(file, StringComparison.OrdinalIgnoreCase))
                    {
                        _requestFiles.lstFiles.RemoveAt(i);
                        return;
                    }
                }
            }
        }
        
        /// <summary>
        /// The first packet after a reset latches its timestamp; later packets update the packet
        /// counters only when their timestamp matches, and any other timestamp is logged and
        /// ignored.
        /// </summary>
        protected void UpdateTransferingInfos(DataPacket pkt)
        {
            if (pkt == null)
                return;

            lock (_transferingInfo._lockObj)
            {
                if (_transferingInfo.Timestamp == 0)
                {
                    _transferingInfo.Timestamp = pkt.Header.Timestamp;
                    _transferingInfo.PktIdx = pkt.Header.IndexPkt;
                    _transferingInfo.PktTotal = pkt.Header.TotalPkt;
                }
                else if (_transferingInfo.Timestamp == pkt.Header.Timestamp)
                {
                    _transferingInfo.PktIdx = pkt.Header.IndexPkt;
                    _transferingInfo.PktTotal = pkt.Header.TotalPkt;
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "[FM] - Skip [{0}]({1}/{2})", pkt.Header.Timestamp, pkt.Header.IndexPkt, pkt.Header.TotalPkt);
                }
            }
       }

        /// <summary>
        /// Progress set by the upload callback wins; when it is 0, a percentage is worked out from
        /// packets, e.g. packet 3 of 12 gives 25, rounded down by integer division.
        /// </summary>
        public void GetTransInfo(ref UInt32 pktIdx, ref UInt32 pktTotal, ref UInt32 progressPos, ref bool retDownload)
        {
            lock (_transferingInfo._lockObj)
            {
                retDownload = _transferingInfo.Download;

                pktIdx = _transferingInfo.PktIdx;
                pktTotal = _transferingInfo.PktTotal;
                
                progressPos = _transferingInfo.Progress;
                if (progressPos == 0 && pktIdx > 0 && pktTotal > 0)
                {
                    progressPos = (_transferingInfo.PktIdx * 100) / _transferingInfo.PktTotal;
                }
            }
        }

        /// <summary>
        /// Matches the received temp path against the expected name by comparing its trailing
        /// characters, e.g. "C:\tmp\report.pdf" ends in "report.pdf". A mismatch returns null and
        /// leaves the transfer state untouched.
        /// </summary>
        protected FileManagerParamBase ProcFileDownload(String file)
        {
            lock (_transferingInfo._lockObj)
            {
                int pos = file.Length >= _transferingInfo.File.Length ? file.Length - _transferingInfo.File.Length : 0;
                String str = file.Substring(pos);
                if (_transferingInfo.File != str)
                {
                    return null;
                }

                FileManagerParamDownload resultParam = new FileManagerParamDownload(null);
                resultParam.FuncResult = ERROR_RESULT.ERROR_SUCCESS;

                resultParam.FilePath = file;
                resultParam.SrcPath = PackFilePath(_transferingInfo.SrcFolder, _transferingInfo.File);
                resultParam.DestPath = PackFilePath(_transferingInfo.DestFolder, _transferingInfo.File);

                // update file attribute only when file path are different.
                if (file != resultParam.DestPath)
                {
                    // The delete and move are tried under SystemHelper.ImpersonateAction first
                    // and, if that reports failure, once more in the current context; only a
                    // failure of that retry marks the result ERROR_FM_FILEOPERATION and skips the
                    // time update.
                    Boolean moved = true;
                    if (!SystemHelper.ImpersonateAction(() =>
                    {
                        File.Delete(resultParam.DestPath);
                        File.Move(resultParam.FilePath, resultParam.DestPath);
                    }))
                    {
                        try
                        {
                            File.Delete(resultParam.DestPath);
                            System.IO.File.Move(resultParam.FilePath, resultParam.DestPath);
                        }
                        catch (Exception e)
                        {
                            resultParam.FuncResult = ERROR_RESULT.ERROR_FM_FILEOPERATION;
                            CLogger.LOG_DEBUG(ModuleName, "[FM] ProcFileDownload file - failed to move file..({0})", e.HResult);
                            moved = false;
                        }
                    }

                    if (moved)
                    {
                        try
                        {
                            // Opening and closing makes sure the file exists before its times are
                            // set. Each FILETIME stored from push info is applied only when its
                            // low word is nonzero, and a failure here is logged without changing
                            // FuncResult.
                            System.IO.File.Open(resultParam.DestPath, FileMode.OpenOrCreate, FileAccess.ReadWrite).Close();

                            if (_transferingInfo.ftCreate.dwLowDateTime != 0)
                            {
                                DateTime date = Time.FromFILETIME(_transferingInfo.ftCreate);
                                File.SetCreationTime(resultParam.DestPath, date);
                            }

                            if (_transferingInfo.ftModify.dwLowDateTime != 0)
                            {
                                DateTime date = Time.FromFILETIME(_transferingInfo.ftModify);
                                File.SetLastWriteTime(resultParam.DestPath, date);
                            }

                            if (_transferingInfo.ftAccess.dwLowDateTime != 0)
                            {
                                DateTime date = Time.FromFILETIME(_transferingInfo.ftAccess);
                                File.SetLastAccessTime(resultParam.DestPath, date);
                            }
                        }
                        catch (Exception e)
                        {
                            CLogger.LOG_DEBUG(ModuleName, "[FM] ProcFileDownload file - failed to update modified time..({0})", e.HResult);
                        }
                    }
                }
                

                // The request entry and transfer state are cleared even when the move failed, so
                // the next transfer starts from a reset state.
                RemoveRequestFile(_transferingInfo.File);
                ResetTransferingInfo("", "", "", true);

                return resultParam;
            }
        }

        /// <summary>
        /// Same matching, result and clean-up as the file variant, but the received bytes are
        /// written to the destination instead of a temp file being moved there.
        /// </summary>
        protected FileManagerParamBase ProcFileDownload(Byte[] data, UInt32 dataLen, String fileName)
        {
            lock (_transferingInfo._lockObj)
            {
                int len = 0;
                if(_transferingInfo.File != null)
                {
                    // A null expected name leaves len 0, so the whole fileName is compared with
                    // null and the match fails.
                    len = fileName.Length >= _transferingInfo.File.Length ? fileName.Length - _transferingInfo.File.Length : 0;
                }
                String str = fileName.Substring(len);
                if (_transferingInfo.File != str)
                {
                    return null;
                }

                FileManagerParamDownload resultParam = new FileManagerParamDownload(null);
                resultParam.FuncResult = ERROR_RESULT.ERROR_SUCCESS;

                resultParam.FilePath = fileName;
                resultParam.SrcPath = PackFilePath(_transferingInfo.SrcFolder, _transferingInfo.File);
                resultParam.DestPath = PackFilePath(_transferingInfo.DestFolder, _transferingInfo.File);

                Boolean written = true;
                if(!SystemHelper.ImpersonateAction(() =>
                {
                    File.Delete(resultParam.DestPath);
                    using (FileStream fs = File.OpenWrite(resultParam.DestPath))
                    {
                        fs.Write(data, 0, data.Length);
                        fs.Close();
                    }
                }))
                {
                    try
                    {
                        File.Delete(resultParam.DestPath);
                        using (FileStream fs = File.OpenWrite(resultParam.DestPath))
                        {
                            fs.Write(data, 0, data.Length);
                            fs.Close();
                        }
                    }
                    catch (Exception e)
                    {
                        resultParam.FuncResult = ERROR_RESULT.ERROR_FM_FILEOPERATION;
                        CLogger.LOG_DEBUG(ModuleName, "[FM] ProcFileDownload file - failed to move file..({0})", e.HResult);
                        written = false;
                    }
                }
                
                if (written)
                {
                    try
                    {
                        System.IO.File.Open(resultParam.DestPath, FileMode.OpenOrCreate, FileAccess.ReadWrite).Close();

                        if (_transferingInfo.ftCreate.dwLowDateTime != 0)
                        {
                            DateTime date = Time.FromFILETIME(_transferingInfo.ftCreate);
                            File.SetCreationTime(resultParam.DestPath, date);
                        }

                        if (_transferingInfo.ftModify.dwLowDateTime != 0)
                        {
                            DateTime date = Time.FromFILETIME(_transferingInfo.ftModify);
                            File.SetLastWriteTime(resultParam.DestPath, date);
                        }

                        if (_transferingInfo.ftAccess.dwLowDateTime != 0)
                        {
                            DateTime date = Time.FromFILETIME(_transferingInfo.ftAccess);
                            File.SetLastAccessTime(resultParam.DestPath, date);
                        }
                    }
                    catch (Exception e)
                    {
                        CLogger.LOG_DEBUG(ModuleName, "[FM] ProcFileDownload file - failed to update modified time..({0})", e.HResult);
                    }
                }
                
                RemoveRequestFile(_transferingInfo.File);
                ResetTransferingInfo("", "", "", true);

                return resultParam;
            }
        }

        /// <summary>
        /// Runs on the server's Trans 0 reply to Upload. The name in the payload must equal
        /// TransferingInfo.File exactly, case included; the reply's timestamp is then latched and
        /// the local source path is built with the client slash.
        /// </summary>
        protected FileManagerParamBase ProcFileUpload(DataPacket pkt)
        {
            if (pkt == null)
                return null;

            String filePath;
            if (0 == TransByteArrayToString(pkt.Data, 0, out filePath) || String.IsNullOrEmpty(filePath))
                return null;

            lock (_transferingInfo._lockObj)
            {
                if (_transferingInfo.File != filePath)
                {
                    CLogger.LOG_DEBUG(ModuleName, "[FM][ProcFileUpload] Skip to upload, becuase the file name doesn't match, [{0}] req file[{1}] [{2}]..", _transferingInfo.File, filePath, pkt.Header.Timestamp);
                    return null;
                }

                CLogger.LOG_DEBUG(ModuleName, "[FM][ProcFileUpload] Ready to start uploading file, [{0}][{1}]", filePath, pkt.Header.Timestamp);
                _transferingInfo.Timestamp = pkt.Header.Timestamp;

                filePath = PackFilePath(_transferingInfo.SrcFolder, _transferingInfo.File, true);

                FileInfo info = new FileInfo(filePath);
                if (!info.Exists)
                {
                    return new FileManagerParamUpload(null)
                    {
                        SourcePath = filePath,
                        FuncResult = ERROR_RESULT.ERROR_FT_FILE_NOT_EXIST
                    };
                }
                UInt64 fileSize = (UInt64)info.Length;
                // Packet count from 1460-byte chunks as computed here, e.g. 3,000 bytes gives 3000
                // / 1460 = 2, plus 1, plus 1 for the 80-byte remainder, so 4.
                _transferingInfo.PktTotal = (uint)(fileSize / 1460) + 1;
                _transferingInfo.PktTotal += (uint)((fileSize % 1460) != 0 ? 1 : 0);

                DataPacket nextPkt = new DataPacket();

                //
                // send file push information.
                byte[] data = new byte[1460];
                // The incoming packet is serialized to 1460 bytes and read back into nextPkt to
                // copy its header; the payload is cleared before SendFilePushInfo fills it.
                pkt.Read(data, 0, data.Length);
                nextPkt.Write(data, 0, data.Length);
                Array.Clear(nextPkt.Data, 0, nextPkt.Data.Length);

                // Push info goes out before the file data. A return of 2 is reported as
                // file-not-found and any other nonzero value as cancelled.
                UInt32 ret = SendFilePushInfo(filePath, nextPkt);
                if (ret != 0)
                {
                    // cancel or had error.
                    return new FileManagerParamUpload(null)
                    {
                        SourcePath = filePath,
                        FuncResult = ret == 2 ? ERROR_RESULT.ERROR_FT_FILE_NOT_EXIST : ERROR_RESULT.ERROR_FT_CANCELED
                    };
                }

                //
                //  send file.
                pkt.Read(data, 0, data.Length);
                // The header is copied again because SendFilePushInfo rewrote nextPkt's header
                // fields; the payload now carries the local path for the socket manager.
                nextPkt.Write(data, 0, data.Length);
                Array.Clear(nextPkt.Data, 0, nextPkt.Data.Length);

                nextPkt.Header.Length = 1460;

                int length;
                byte[] dataArr;
                length = TransStringToByteArray(filePath, out dataArr);
                if (length > 0)
                {
                    Array.Copy(dataArr, 0, nextPkt.Data, 0, length);
                }
                
                // Send
                string callback = null;
                uint? position = null;

                // HandleDataCHRcv takes over the sending; its callbacks write the progress
                // percentage and packet index into TransferingInfo, where GetTransInfo reads them.
                // This method returns null, so success for the upload comes only from the 0xFFFF
                // branches of ResponseProcess.
                _socketManager?.HandleDataCHRcv(nextPkt, ref callback, ref position, null
                    , (byte p) =>
                    {
                        _transferingInfo.Progress = p;
                    }
                    , (long l) =>
                    {
                        _transferingInfo.PktIdx = (uint)l;
                    });

                CLogger.LOG_DEBUG(ModuleName, "Upload file : {0}", filePath);

                return null;
            }
        }
		
        /// <summary>
        /// Reads the path echoed at the start of the payload; a payload with no zero byte returns
        /// null. Any Trans other than FLAG_DCMD_RESLUT_OK is reported as
        /// ERROR_FM_ERROR_CHANGE_PATH.
        /// </summary>
        protected FileManagerParamBase ProcPathChange(DataPacket pkt)
        {
            if (pkt == null)
                return null;

            String path;
            if (0 == TransByteArrayToString(pkt.Data, 0, out path))
                return null;

            return new FileManagerParamPathChg(null)
            {
                Path = path,

                FuncResult = pkt.Header.Trans == (UInt16)FMChangePathType.FLAG_DCMD_RESLUT_OK ? ERROR_RESULT.ERROR_SUCCESS : ERROR_RESULT.ERROR_FM_ERROR_CHANGE_PATH
            };
        }
		
        /// <summary>
        /// Only version 1 is read. Its three file times are stored when no transfer timestamp is
        /// latched yet, latching this packet's, or when the timestamp matches; ProcFileDownload
        /// later applies them to the saved file. Always returns null.
        /// </summary>
        protected FileManagerParamBase ProcFilePushInfo(DataPacket pkt)
        {
            if (pkt == null)
                return null;

            PushInfo pushInfo = new PushInfo();
            pushInfo.Write(pkt.Data, 0, PushInfo.LEN);

            if (pushInfo.version == 1)
            {
                lock (_transferingInfo._lockObj)
                {
                    if (_transferingInfo.Timestamp == 0 || pkt.Header.Timestamp == _transferingInfo.Timestamp)
                    {
                        _transferingInfo.Timestamp = pkt.Header.Timestamp;

                        _transferingInfo.ftCreate.dwLowDateTime = (Int32)pushInfo.createDate.SizeLow;
                        _transferingInfo.ftCreate.dwHighDateTime = (Int32)pushInfo.createDate.SizeHigh;

                        _transferingInfo.ftModify.dwLowDateTime = (Int32)pushInfo.modifyDate.SizeLow;
                        _transferingInfo.ftModify.dwHighDateTime = (Int32)pushInfo.modifyDate.SizeHigh;

                        _transferingInfo.ftAccess.dwLowDateTime = (Int32)pushInfo.accessDate.SizeLow;
                        _transferingInfo.ftAccess.dwHighDateTime = (Int32)pushInfo.accessDate.SizeHigh;
                    }
                }
            }

            return null;
        }
        
        /// <summary>
        /// Cancels the current transfer. For an upload the data channel is first cleared for the
        /// latched timestamp. A CMD_C2S control message then gives the direction in wparam (0
        /// download, 1 upload) and the transfer in lparam, falling back to the request timestamp
        /// when the server has not sent one yet.
        /// </summary>
        public void AbortTransfer(Boolean isDownload)
        {
            _inCancelProcessing = true;
            int fileSavingMode = isDownload ? 0 : 1; // Client

            if (!isDownload)
            {
                CLogger.LOG_DEBUG(ModuleName, "[FM] Send cancel file trans packet (LM)");
                lock (_transferingInfo._lockObj)
                {
                    _socketManager?.DataCHClearData((ushort)_transferingInfo.Timestamp, true);
                }
            }

            CommandMsg cancelCmd = new CommandMsg();
            cancelCmd.msgType = (ushort)ControlTypes.FLAG_CTRL_TYPE_FILE_CANCEL;
            cancelCmd.wparam = (uint)fileSavingMode;
            cancelCmd.lparam = _transferingInfo.Timestamp == 0 ? _transferingInfo.ReqTimpstamp : _transferingInfo.Timestamp;
            CLogger.LOG_DEBUG(ModuleName, "[FM] Send cancel file trans packet (CMDMSG)");

            // The command is serialized into 64 bytes; a shorter write is only logged and the full
            // buffer is still sent.
            byte[] data = new byte[64];
            int len = cancelCmd.Read(data, 0, data.Length);
            if(len < data.Length)
            {
                CLogger.LOG_ERR(ModuleName, "[FM] invalid cmd msg length when aborting transfer, {0}/{1}", len, data.Length);
            }
            _socketManager?.SendData(JalbeLio.TLV_TYPE.CMD_C2S, data, false);

            // reset every thing not to start new download or  to update transfering progressbar.
            RemoveRequestFile("");
            // The reset must follow building the message, because it zeroes both timestamps used
            // for lparam.
            ResetTransferingInfo("", "", "", true);
        }

        /// <summary>
        /// Payload: the key with a zero byte, then the folder without one; Length covers both.
        /// </summary>
        public Boolean Search(String inFolder, String key)
        {
            if (String.IsNullOrEmpty(inFolder) || String.IsNullOrEmpty(key))
                return false;

            int dataLen = 0;
            DataPacket pkt = new DataPacket();

            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SEARCH;

            Byte[] arr;
            TransStringToByteArray(key, out arr);
            Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length); dataLen += arr.Length;
            pkt.Data[dataLen++] = 0;

            TransStringToByteArray(inFolder, out arr);
            Array.Copy(arr, 0, pkt.Data, dataLen, arr.Length);
            dataLen += arr.Length;

            CLogger.LOG_DEBUG(ModuleName, "[FM] Send search request packet (DATAPKG) - Key[{0}]", key);
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQUEST_SEARCH;
            pkt.Header.Length = (UInt16)dataLen;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;

            _requestQueue.AddRequest(pkt);

            return true;
        }
        #endregion

        #region Etc
        /// <summary>
        /// Prepares the instance for another device: the parent icon index goes back to -1 before
        /// SetConnSrvDevID may set it to 0, the queue is reset and the log id is zeroed. The socket
        /// manager is left as it is; SetSocketObject replaces it.
        /// </summary>
        public void Reset(UInt32 devId)
        {
            _parentIcoIdx = -1;
            _requestQueue.Reset();
            RemoveRequestFile("");
            _inCancelProcessing = false;
            SetConnSrvDevID((UInt16)devId);
            this.SessionLogId = 0;
        }

        /// <summary>
        /// Joins root and folder with one separator: the client slash when client is true,
        /// otherwise the server slash. None is added if root already ends with it or folder starts
        /// with it, e.g. "/home/" and "a.txt" give "/home/a.txt". An empty folder returns root
        /// unchanged.
        /// </summary>
        public String PackFilePath(String root, String folder, bool client = false)
        {
            if (String.IsNullOrEmpty(folder))
            {
                return root;
            }

            char slash = client == true ? _clientSlashChar : _serverSlashChar;
            bool addSlash = true;

            if (root.EndsWith(String.Format("{0}", slash)) || folder.StartsWith(String.Format("{0}", slash)))
            {
                addSlash = false;
            }
            return String.Format("{0}{1}{2}", root, addSlash ? (object)(client ? _clientSlashChar : _serverSlashChar) : "", folder);
        }

        /// <summary>
        /// The server slash starts as a backslash on each call. The listed Unix-like and mobile
        /// device types switch it to '/' and turn off cloud directory sorting; every other type
        /// sets the parent icon index to 0.
        /// </summary>
        protected void SetConnSrvDevID(UInt16 type)
        {
            _srvDevId = type;
            _serverSlashChar = '\\';

            switch ((CONNECTION_DEVICE_TYPE)type)
            {
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_FREEBSD:
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_LIMUX:
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_MAC:
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_OPENBSD:
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_SOLARIS:
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_IOS:
                case CONNECTION_DEVICE_TYPE.CONNECTION_DEVICE_TYPE_ANDROID:
                    {
                        _serverSlashChar = '/';
                        _cloudDirSort = false;

                        if (((uint)type) > 1)
                            break;

                    }
                    break;
                default:
                    {
                        _parentIcoIdx = 0;
                    }
                    break;
            }
        }

        /// <summary>
        /// Clears the data channel for the given timestamp with the flag false, unlike
        /// AbortTransfer's true, and ends the cancel state set by AbortTransfer.
        /// </summary>
        public void ProcFileCancel(UInt16 timestamp)
        {
            _socketManager?.DataCHClearData(timestamp, false);
            _inCancelProcessing = false;
        }

        

        /// <summary>
        /// Names requested by Download; the methods here lock _lockObj before touching lstFiles.
        /// </summary>
        public class RequestFiles
        {
            public readonly Object _lockObj;
            public List<String> lstFiles;

            public RequestFiles()
            {
                _lockObj = new Object();
                lstFiles = new List<String>();
            }
        }

        /// <summary>
        /// State of one transfer: the file and folders from Download or Upload, the server
        /// timestamp latched from the first matching packet, ReqTimpstamp from Upload, packet
        /// counters, progress and the file times received in push info.
        /// </summary>
        public class TransferingInfo
        {
            public readonly Object _lockObj;

            public String File;
            public String SrcFolder, DestFolder;

            public UInt32 Timestamp;
            public UInt32 ReqTimpstamp;
            public UInt64 FileSize, TransSize;
            public UInt32 PktIdx, PktTotal;
            public UInt32 Progress;
            public Boolean Download;
            public System.Runtime.InteropServices.ComTypes.FILETIME ftCreate, ftModify, ftAccess;

            public TransferingInfo()
            {
                _lockObj = new Object();
            }

        }
		
		/// <summary>
		/// Icons are converted to ImageSource and added to the table on the WPF dispatcher thread
		/// through BeginInvoke, so the additions happen later and may not be done when
		/// ResponseProcess invokes OnFMCallback. Results that are not icon results are ignored
		/// inside the queued action.
		/// </summary>
		protected void AddIconsToTable(FileManagerParamBase param)
        {
			if(param == null)
				return;

            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                FileManagerParamIcon icons = param as FileManagerParamIcon;
                if (icons != null)
                {
                    foreach (KeyValuePair<int, Bitmap> pair in icons.Icon)
                    {
                        ImageSource imgSrc = IconReader.ToImageSource(pair.Value);
                        _iconTable.AddCloudIcon((UInt32)pair.Key, in imgSrc);
                    }
                }

            }));

		}

        

        /// <summary>
        /// Save the given path, root and folder for the uuid in the file manager registry key.
        /// </summary>
        public void SaveCurrentPath(String uuid, String root, String folder, String path, bool isLocal, bool isOffSession)
        {
            // The subkey depends on the side: local paths, remote paths, or remote paths of an
            // off-session connection; isOffSession matters only when isLocal is false.
            String parent;
            if (isLocal)
            {
                parent = String.Format("{0}\\{1}", Consts.REG_KEY_PATH, "FMLocalPath");
            }
            else
            {
                parent = Consts.REG_KEY_PATH + "\\FMRemotePath";
                if (isOffSession)
                {
                    parent = Consts.REG_KEY_PATH + "\\FMOffsessionRemotePath";
                }
            }

            String key;

            CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, parent);

            // Three values per uuid: the path under uuid itself, root under uuid_ROOT and folder
            // under uuid_FOLDER; an empty argument deletes its value instead of storing an empty
            // string.
            key = uuid;
            if (String.IsNullOrEmpty(path))
            {
                reg.DeleteValue(key);
            }
            else
            {
                reg.SetStringValue(key, path);
            }

            key = uuid + "_" + PARENT_ROOT;
            if (String.IsNullOrEmpty(root))
            {
                reg.DeleteValue(key);
            }
            else
            {
                reg.SetStringValue(key, root);
            }

            key = uuid + "_" + PARENT_FOLDER;
            if (String.IsNullOrEmpty(folder))
            {
                reg.DeleteValue(key);
            }
            else
            {
                reg.SetStringValue(key, folder);
            }

            reg.Dispose();
        }

        /// <summary>
        /// Get last saved file path by uuid account
        /// it can retrun null if none were saved before.
        /// </summary>
        /// <returns></returns>
        public String LoadCurrentPath(String uuid, ref String root, ref String folder, bool isLocal, bool isOffSession)
        {
            // Uses the same subkey choice and value names as SaveCurrentPath, so isLocal and
            // isOffSession must match the flags used when saving.
            String parent;
            if (isLocal)
            {
                parent = String.Format("{0}\\{1}", Consts.REG_KEY_PATH, "FMLocalPath");
            }
            else
            {
                parent = Consts.REG_KEY_PATH + "\\FMRemotePath";
                if (isOffSession)
                {
                    parent = Consts.REG_KEY_PATH + "\\FMOffsessionRemotePath";
                }
            }

            String key;

            CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, parent);

            String curPath = reg.GetStringValue(uuid);

            key = uuid + "_" + PARENT_ROOT;
            root = reg.GetStringValue(key);

            key = uuid + "_" + PARENT_FOLDER;
            folder = reg.GetStringValue(key);

            reg.Dispose();

            return curPath;
        }

        /// <summary>
        /// Is the SRC RDP File Transfer Warning enbled.
        /// The warning only be applied when transfering file through SRC RDP
        /// </summary>
        /// <param name="account"></param>
        /// <returns></returns>
        public Boolean IsRdpWarningEnabled(String account, string uuid)
        {
            // The value is a DWORD named by uuid under an account-specific subkey; a missing value
            // defaults to 1, so the warning counts as enabled until 0 is stored.
            String parent = String.Format(Consts.REG_KEY_PATH + "\\" + account + "\\RDPFileTransWarning");
            CRegistry crReg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, parent);
            Boolean check_warning = crReg.GetDWordValue(uuid, 1) > 0;
            crReg.Dispose();

            return check_warning;
        }

        /// <summary>
        /// Sends the file's creation, access and write times as a version 1 PushInfo straight over
        /// the socket as DATA_C2S, outside the request queue. Returns 0 on success, the exception's
        /// HResult if the times cannot be read, or an ERROR_RESULT code when there is no socket
        /// manager, the arguments are missing or the send fails.
        /// </summary>
        protected UInt32 SendFilePushInfo(String file, DataPacket pkt)
        {
            if (_socketManager == null)
                return unchecked((UInt32)ERROR_RESULT.ERROR_FT_NOT_READY);

            if (String.IsNullOrEmpty(file) || pkt == null)
                return unchecked((UInt32)ERROR_RESULT.ERROR_NULL_OBJECT);

            UInt32 ret = 0;

            PushInfo fileInfo = new PushInfo();
            fileInfo.version = 1;
            try
            {
                System.Runtime.InteropServices.ComTypes.FILETIME ft = Time.FromDateTime(File.GetCreationTime(file));
                fileInfo.createDate.SizeHigh = (uint)ft.dwHighDateTime;
                fileInfo.createDate.SizeLow = (uint)ft.dwLowDateTime;

                ft = Time.FromDateTime(File.GetLastAccessTime(file));
                fileInfo.accessDate.SizeHigh = (uint)ft.dwHighDateTime;
                fileInfo.accessDate.SizeLow = (uint)ft.dwLowDateTime;

                ft = Time.FromDateTime(File.GetLastWriteTime(file));
                fileInfo.modifyDate.SizeHigh = (uint)ft.dwHighDateTime;
                fileInfo.modifyDate.SizeLow = (uint)ft.dwLowDateTime;

                fileInfo.Read(pkt.Data, 0, PushInfo.LEN);
            }
            catch (Exception e)
            {
                ret = (uint)e.HResult;
                CLogger.LOG_ERR(ModuleName, "[FM] SendFilePushInfo file - failed to get file time ..({0})", ret);
                return ret;
            }

            // Header fields are filled before Checksum is computed, so the checksum covers them;
            // the packet is then serialized to 1460 bytes for sending.
            pkt.Header.PluginID = (byte)0; // just in case, force 0
            pkt.Header.FMT = (Byte)FileTransferMsgType.FMT_CLIENT_REQ_FILE_PUSH_INFO;

            pkt.Header.Trans = (UInt16)0;
            pkt.Header.IndexPkt = 1;
            pkt.Header.TotalPkt = 1;
            pkt.Header.Length = (UInt16)PushInfo.LEN;
            pkt.Header.CheckSum = FMReqQueue.Checksum(pkt);

            byte[] data = new byte[1460];
            pkt.Read(data, 0, data.Length);

            JalbeLio.RESULT retSocket = _socketManager.SendData(JalbeLio.TLV_TYPE.DATA_C2S, data, false).Item1;
            if (retSocket != JalbeLio.RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, "[FM] SendFilePushInfo file - failed to send socket data..({0})\n", retSocket);
                ret = unchecked((uint)ERROR_RESULT.ERROR_SOCKET_SEND);
            }

            return ret;
        }

        /// <summary>
        /// Throws on null. An existing request queue is re-pointed at the new socket manager rather
        /// than replaced, so the queue object itself is kept.
        /// </summary>
        public bool SetSocketObject(JalbeLioMgr socketMgr)
        {
            if (socketMgr == null)
                throw new NullReferenceException("socketMgr");

            this._socketManager = socketMgr;
            if (_requestQueue == null)
            {
                _requestQueue = new FMReqQueue(_socketManager);
            }
            else
            {
                _requestQueue.SetSocketMgr(_socketManager);
            }

            return true;
        }

        /// <summary>
        /// Looks up an icon added by AddIconsToTable under the server's icon index.
        /// </summary>
        public ImageSource GetIconByCloudIdx(UInt32 cloudIdx)
        {
            return _iconTable.GetIconByCloudIdx(cloudIdx);
        }

        /// <summary>
        /// Stores the current hidden-files flag for the chosen side under srsUuid_HiddenFiles in
        /// the local or remote attribute subkey.
        /// </summary>
        public void SaveAttributeSettings(bool isLocal, String srsUuid)
        {
            String parent;
            if (isLocal)
            {
                parent = String.Format("{0}\\{1}", Consts.REG_KEY_PATH, "FMLocalAttribute");
            }
            else
            {
                parent = Consts.REG_KEY_PATH + "\\FMRemoteAttribute";
            }

            CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, parent);

            String key = srsUuid + "_" + PARENT_HIDDEN_FILES;

            Boolean val = isLocal ? LocalShowHiddenFiles : RemoteShowHiddenFiles;

            reg.SetBoolValue(key, val);

            reg.Dispose();
        }

        /// <summary>
        /// Reads the flag written by SaveAttributeSettings; a missing value gives true for local
        /// and false for remote.
        /// </summary>
        public void LoadAttributeSettings(bool isLocal, String srsUuid)
        {
            String parent;
            if (isLocal)
            {
                parent = String.Format("{0}\\{1}", Consts.REG_KEY_PATH, "FMLocalAttribute");
            }
            else
            {
                parent = Consts.REG_KEY_PATH + "\\FMRemoteAttribute";
            }

            CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, parent);

            String key = srsUuid + "_" + PARENT_HIDDEN_FILES;

            Boolean val = reg.GetBoolValue(key, isLocal ? true : false);

            if (isLocal)
            {
                LocalShowHiddenFiles = val;
            }
            else
            {
                RemoteShowHiddenFiles = val;
            }

            reg.Dispose();
        }
        #endregion
    }
}
