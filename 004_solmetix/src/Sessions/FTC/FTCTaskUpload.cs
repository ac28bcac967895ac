/*
 * Uploads one local file to a remote side in fixed-size blocks, driven by a step machine that Run
 * advances by calling ProcTask in a polling loop. ProcInit opens the file and builds the block
 * table, ProcSendRequest sends an "uploadFile" header, and OnDataReceived routes the reply to
 * ProcResponseRequest, which moves the task on to block upload. Blocks are then sent in parallel
 * up to the session count, with _sendRequestCount tracking how many are outstanding, and each
 * reply is MD5-checked before its block is marked valid. Once every block is valid, "closeFile" is
 * sent and the step becomes UPLOAD_READYTOREMOVE, which ends the loop; every failure path goes to
 * UPLOAD_ERROR instead.
 */
using System;
using System.IO;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using solmetix.Log;
using solmetix.SrDataCh;
using solmetix.Utilities;

namespace solmetix.Sessions.FTC
{
    public class FTCTaskUpload : FTCTaskBase
    {
        /// <summary>
        /// Built in ProcInit from SourceFolder and FileName; used for the attribute lookup and in
        /// log messages.
        /// </summary>
        string _fullLocalFilePath = "";
        /// <summary>
        /// One send buffer, sized to one raw block and reused for every block read; it is created
        /// in ProcInit or PrepareSendBuffer and is never allocated for an empty file.
        /// </summary>
        byte[]? _sendDataBuf = null;
        /// <summary>
        /// Counts resends of the "uploadFile" header after send failures; once it reaches 5, the
        /// next failure ends the task, so the header goes out at most six times.
        /// </summary>
        int _stepRetryCount = 0;
        /// <summary>
        /// Number of "uploadBlock" requests sent and not yet answered. It rises after each
        /// successful send and falls on a block reply or a send failure, and ProcWaitBlockResp
        /// subtracts it from the session count to find free slots.
        /// </summary>
        int _sendRequestCount = 0;

        /// <summary>
        /// Created only when the remote reply advertises a nonzero compressedOption, and released
        /// either in Dispose or when compression is abandoned in GetBlockData.
        /// </summary>
        FTCDataCompressBase? _compressor = null;
        /// <summary>
        /// Net count of compression failures: each success lowers it by one but not below zero, and
        /// each failure raises it. For example, fail, fail, success, fail gives 1, 2, 1, 2.
        /// </summary>
        int _compressFailTimes = 0;

        /// <summary>
        /// Starts at UPLOAD_INIT so that the first ProcTask call opens the file and builds the
        /// block layout.
        /// </summary>
        public FTCTaskUpload(IFTCTaskSessionListener sessionListener, IFTCTaskProgressListener progressListener) :
            base(sessionListener, progressListener)
        {
            SetTaskStep(TASK_STEP.UPLOAD_INIT);
        }
        public override string ModuleName => GetType().Name;

        /// <summary>
        /// Releases the compressor, if one was ever created, before the base class cleans up its
        /// own resources.
        /// </summary>
        public override void Dispose()
        {
            if (_compressor != null)
                _compressor.Dispose();
            base.Dispose();
        }


        /// <summary>
        /// Handles a reply header: it checks the fileID, then dispatches on the "request" field. A
        /// missing property makes GetProperty throw, which lands in the catch and fails the task
        /// with INTERNAL_ERROR.
        /// </summary>
        public override void OnDataReceived(int jsonDataLen, byte[]? jsonData, int dataLen, byte[]? data)
        {
            // Replies that arrive after the task has stopped or finished its loop are dropped, so
            // they cannot move the step.
            if (!IsRunning() || IsStopRunning())
                return;

            try
            {
                if (jsonData == null)
                    throw new Exception("data is null");

                string jsonStr = System.Text.Encoding.UTF8.GetString(jsonData);
                using var doc = JsonDocument.Parse(jsonStr);
                var root = doc.RootElement;
                if (root.GetProperty("fileID").ValueKind != JsonValueKind.String)
                    throw new Exception("\"fileID\" not string");
                var id = root.GetProperty("fileID").GetString();
                // A reply meant for another file is logged and ignored rather than treated as an
                // error, so this task keeps waiting for its own reply.
                if (id != FileID)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] Got different FileID[{id}], ignore");
                    return;
                }

                if (root.GetProperty("request").ValueKind != JsonValueKind.String)
                    throw new Exception("\"request\" not string");

                var request = root.GetProperty("request").GetString();

                if (request == "uploadFile")
                {
                    ProcResponseRequest(root);
                }
                else if (request == "uploadBlock")
                {
                    ProcResponseUploadBlock(root);
                }
                else if (request == "closeFile" ||
                        request == "cancelFile")
                {
                    // skip
                }
                else
                {
                    // An unknown request type fails the task, but LastErrorCode keeps whatever
                    // value it had before.
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] wrong response type [{request}]");
                    SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                }
            }
            catch (Exception ex)
            {
                CLogger.LOG_ERR(ModuleName, "failed to parse response data, " + ex.Message);
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
            }

        }

        /// <summary>
        /// Runs when an outgoing send could not be delivered. How it reacts depends on the step; in
        /// any step other than the two waiting steps, the failure is ignored.
        /// </summary>
        public override void OnDataSentFailed(int jsonDataLen, byte[]? jsonData, int dataLen, byte[]? data)
        {
            if (!IsRunning() || IsStopRunning())
                return;

            // A failed "uploadFile" header is retried by going back to UPLOAD_SEND_REQUEST, which
            // the Run loop picks up on its next pass.
            if (ProcessStep == TASK_STEP.UPLOAD_WAIT_REQUEST_RESP)
            {
                if (_stepRetryCount >= 5)
                {
                    LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                    SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                }
                else
                {
                    _stepRetryCount++;
                    SetTaskStep(TASK_STEP.UPLOAD_SEND_REQUEST);
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] failed to Send FTC request, retry count [{_stepRetryCount}]");
                }
            }
            else if (ProcessStep == TASK_STEP.UPLOAD_WAIT_UPLOAD_BLOCKS_RESP)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] failed to Send FTC data");

                // The failed block is found by parsing the header that was sent, because only its
                // "blockID" tells which block to requeue.
                try
                {
                    if (jsonData == null)
                        throw new Exception("data is null");
                    string jsonStr = System.Text.Encoding.UTF8.GetString(jsonData);
                    using var doc = JsonDocument.Parse(jsonStr);
                    var root = doc.RootElement;
                    if (root.GetProperty("request").ValueKind != JsonValueKind.String)
                        throw new Exception("\"request\" not string");
                    var request = root.GetProperty("request").GetString();

                    // This early return also skips the counter decrement at the end of the branch,
                    // so _sendRequestCount stays unchanged for such a header.
                    if (request == null || request != "uploadBlock")
                    {
                        CLogger.LOG_ERR(ModuleName, $"[{FileName}] request not match [{request}]");
                        return;
                    }

                    if (root.GetProperty("blockID").ValueKind != JsonValueKind.String)
                        throw new Exception("\"blockID\" not string");
                    // GetString cannot return null here, because the kind was checked as String. A
                    // non-numeric id makes int.Parse throw, which is caught below.
                    int blockID = int.Parse(root.GetProperty("blockID").GetString() ?? "-1");

                    // Update Block Status
                    UpdateBlockStatus(blockID, FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);
                    // Marking the block INVALID makes GetInvalidBlock offer it again, so the next
                    // ProcWaitBlockResp pass resends it.
                    UpdateStatusToListener(FTC_TASK_STATUS.FAILED_BLOCK, blockID);
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(ModuleName, "failed to load json data, " + ex.Message);
                }
                // Runs after the catch as well, so the failed send frees its slot even when its
                // header could not be parsed.
                Interlocked.Decrement(ref _sendRequestCount);
            }
        }

        /// <summary>
        /// Signals the loop to stop, cancels pending requests, and then waits a bounded time for
        /// the worker to exit. Unless the task already finished, it closes the local stream and
        /// tells the remote side either "closeFile", if the loop stopped just as it reached
        /// UPLOAD_CLOSE_FILE, or "cancelFile" in any other case.
        /// </summary>
        public override void StopTask()
        {
            Stop();

            if (_sessionListener.IsAvailable())
            {
                _sessionListener.CancelRequst(this);
            }

            Join(1000);

            if (ProcessStep != TASK_STEP.UPLOAD_READYTOREMOVE)
            {

                CloseFile();

                if (ProcessStep == TASK_STEP.UPLOAD_CLOSE_FILE)
                    ProcCloseFile();
                else
                    ProcCancelFile();
            }

        }

        /// <summary>
        /// Does one unit of work for the current step per call; the waiting steps do nothing here
        /// because their progress comes from OnDataReceived.
        /// </summary>
        protected override void ProcTask()
        {
            switch (ProcessStep)
            {
                case TASK_STEP.UPLOAD_INIT:
                    ProcInit();
                    break;
                case TASK_STEP.UPLOAD_SEND_REQUEST:
                    ProcSendRequest();
                    break;
                case TASK_STEP.UPLOAD_UPLOAD_BLOCKS:
                    ProcUploadBlocks();
                    break;
                case TASK_STEP.UPLOAD_WAIT_UPLOAD_BLOCKS_RESP:
                    ProcWaitBlockResp();
                    break;
                // The local stream is closed before "closeFile" is sent, and the complete record
                // is reported after it.
                case TASK_STEP.UPLOAD_CLOSE_FILE:
                    CloseFile();
                    ProcCloseFile();
                    ReportRecord(FileStatusType.complete, FileName);

                    break;
                // The step never leaves UPLOAD_ERROR in this class, so the loop keeps reaching
                // this case until the task is stopped.
                case TASK_STEP.UPLOAD_ERROR:
                    {
                        ReportRecord(FileStatusType.fail, FileName);
                        UpdateStatusToListener(FTC_TASK_STATUS.ERROR, (int)LastErrorCode);
                    }
                    break;
                case TASK_STEP.UPLOAD_WAIT_REQUEST_RESP:
                case TASK_STEP.UPLOAD_READYTOREMOVE:
                default:
                    break;
            }
        }


        /// <summary>
        /// Worker loop: it records a start record and start tick, then calls ProcTask until the
        /// task is stopped or reaches UPLOAD_READYTOREMOVE.
        /// </summary>
        protected override void Run()
        {
            CLogger.LOG_INFO(ModuleName, $"[{FileName}] Upload Run ++");

            ReportRecord(FileStatusType.start, FileName);

            _tickStart = Win32.GetTickCount();

            while (IsRunning() && !IsStopRunning())
            {
                ProcTask();

                if (ProcessStep == TASK_STEP.UPLOAD_READYTOREMOVE)
                {
                    _tickEnd = Win32.GetTickCount();
                    PrintBenchmark();
                    break;
                }
                else if (ProcessStep == TASK_STEP.UPLOAD_WAIT_UPLOAD_BLOCKS_RESP)
                {
                    Thread.Sleep(10);
                }
                else
                {
                    Thread.Sleep(100);
                }

            }

            // A stop request is reported as a cancel, but ReportRecord suppresses that when the
            // task has already reported a failure.
            if (IsStopRunning())
                ReportRecord(FileStatusType.cancel, FileName);
            CLogger.LOG_INFO(ModuleName, $"[{FileName}] Upload Run --");
        }

        /// <summary>
        /// Opens the file and prepares the block layout. Any failure (missing file, metadata read
        /// failure, open failure, or a zero block count or block size) gives INTERNAL_ERROR.
        /// </summary>
        void ProcInit()
        {
            bool okToGo = false;

            // A backslash is always inserted between the folder and the name, so SourceFolder is
            // expected without a trailing separator.
            _fullLocalFilePath = SourceFolder + @"\" + FileName;

            if (IsFilePathExist(_fullLocalFilePath) &&
                 GetFileTimeSizeInfo(_fullLocalFilePath, out _creationTime, out _lastWriteTime, out _lastAccessTime, out _fileSize, false))
            {
                // The file is opened for reading while allowing others to read and write it, so
                // the upload can proceed while another process holds the file open.
                _fileStream = ItemTransfer.FileOpen(_fullLocalFilePath,
                     (msg) => { CLogger.LOG_DEBUG(ModuleName, msg); },
                     FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                if (_fileStream != null)
                {
                    // Only the Hidden flag is carried over to the remote side; every other
                    // attribute is reported as whatever _fileAttributes already held.
                    if ((File.GetAttributes(_fullLocalFilePath) & FileAttributes.Hidden) != 0)
                    {
                        _fileAttributes = FileAttributes.Hidden;
                    }

                    if (_fileSize > 0)
                    {
                        CalcFileBlockSize(_fileSize, out _fileBlocks, out _fileBlockSize);
                        if (_fileBlocks == 0 || _fileBlockSize == 0)
                        {
                            CLogger.LOG_ERR(ModuleName, $"Failed to calc upload file block info");
                        }
                        else
                        {
                            ConvertMD5Info();
                            okToGo = true;
                        }
                    }
                    else
                    {
                        ConvertMD5Info();
                        okToGo = true;
                    }

                    // prepare send buffer
                    if (okToGo && _sendDataBuf == null && _fileBlockSize > 0)
                    {
                        _sendDataBuf = new byte[_fileBlockSize];
                        Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
                    }
                }

            }

            if (okToGo)
            {
                SetTaskStep(TASK_STEP.UPLOAD_SEND_REQUEST);
                // Tells the progress listener the size, block size and block count before any
                // block is sent, so that it can size its progress tracking.
                UpdateFileBlockInfoToListener(_fileSize, _fileBlockSize, _fileBlocks);
            }
            else
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
            }
        }

        /// <summary>
        /// Builds and sends the "uploadFile" header describing the file. Most numbers are sent as
        /// decimal strings; only "attribute" is a JSON number.
        /// </summary>
        void ProcSendRequest()
        {
            if (_sessionListener?.IsAvailable() != true)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] ProcSendRequest w/o sessionctrl");
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                return;
            }

            var root = JsonNode.Parse("{}")!;
            root["request"] = "uploadFile";
            root["fileID"] = FileID;
            root["fileName"] = FileName;
            // Offers zlib only when compression is enabled; whether it is used depends on the
            // compressedOption in the reply.
            if (_enableDataCompress)
                root["compressedOption"] = string.Format("{0}", (int)FTC_COMPRESS_TYPE.ZLIB);

            // The destination path is formed by plain concatenation, so DestFolder must already
            // end with a separator.
            root["fullPath"] = DestFolder + FileName;
            // ToFileTime gives Windows file time, in 100-nanosecond ticks since 1601 UTC, sent as
            // a decimal string.
            root["createDate"] = _creationTime.ToFileTime().ToString();
            root["modifyDate"] = _lastWriteTime.ToFileTime().ToString();
            root["accessDate"] = _lastAccessTime.ToFileTime().ToString();
            root["fileSize"] = string.Format("{0}", _fileSize);
            root["attribute"] = (UInt32)_fileAttributes;
            root["blockSize"] = string.Format("{0}", _fileBlockSize);

            // Each block is listed with its index as a string id and an empty MD5; the MD5 values
            // are filled in locally as blocks are read.
            if (_fileBlocks > 0)
            {
                var blocks = new JsonArray();
                for (int i = 0; i < _fileBlocks; i++)
                {
                    var block = JsonNode.Parse("{}")!;
                    block["id"] = string.Format("{0}", i);
                    block["md5"] = "";
                    blocks.Add(block);
                }

                root["blocks"] = blocks;
            }

            int sendDataLen = 0;
            // When enabled, block 0 is read here and its MD5 is recorded, so that a later reply
            // for block 0 can be checked. The buffer is non-null at this point because a nonzero
            // size made ProcInit allocate it.
            if (EnableFirstDataPacket && _fileSize > 0)
            {
                Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
                bool compressed = false;
                string md5 = "";
                string blockIDStr = "0";
                if (GetBlockData(blockIDStr, ref _sendDataBuf, out sendDataLen, out compressed, out md5) != true)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{_fullLocalFilePath}] ProcSendRequest BlockID[{blockIDStr}], failed to get block data");
                    SetFTCLastErrorCode(FTC_ERROR_CODE.UPLOAD_READ_FILE_FAIL);
                    SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                    return;
                }

                UpdateBlockMD5(blockIDStr, md5);
                root["blockID"] = blockIDStr;
                if (compressed)
                    root["compressedType"] = (int)_compressType;
            }

            string sendJsonStr = root.ToJsonString(null);

            byte[] utf8Bytes = System.Text.Encoding.UTF8.GetBytes(sendJsonStr);

            CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] ProcSendRequest json [{sendJsonStr}]");

            // If SendData returns false, the step stays UPLOAD_SEND_REQUEST and the header is
            // simply rebuilt on the next pass, without counting as a retry.
            if (_sessionListener.SendData(utf8Bytes.Length, utf8Bytes, 0, null, this))
            {
                SetTaskStep(TASK_STEP.UPLOAD_WAIT_REQUEST_RESP);
            }
        }

        /// <summary>
        /// Handles the reply to "uploadFile"; only UPLOAD_WAIT_REQUEST_RESP acts on it.
        /// </summary>
        void ProcResponseRequest(in JsonElement root)
        {
            bool go = true;

            if (ProcessStep != TASK_STEP.UPLOAD_WAIT_REQUEST_RESP)
            {
                // A duplicate reply that arrives once blocks are already moving is only logged; it
                // leaves the task running.
                if (ProcessStep == TASK_STEP.UPLOAD_UPLOAD_BLOCKS ||
                    ProcessStep == TASK_STEP.UPLOAD_WAIT_UPLOAD_BLOCKS_RESP)
                {
                    CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] already start upload [{ProcessStep}]");
                    go = false;
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] can not handle response request");
                }
            }
            else
            {
                bool proceed = true;

                // A non-empty "error" string ends the task and stores the text. An empty string,
                // or a value of another kind, is ignored.
                if (root.TryGetProperty("error", out JsonElement errof))
                {
                    if (errof.ValueKind == JsonValueKind.String)       // have error
                    {
                        var errStr = errof.GetString();
                        if (errStr != null && errStr.Length > 0)
                        {
                            CLogger.LOG_ERR(ModuleName, $"[{FileName}] Got error from SRS, [{errStr}]");
                            SetFTCLastErrorString(errStr);
                            SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                            go = false;
                            proceed = false;
                        }
                    }
                }

                if (proceed && root.TryGetProperty("compressedOption", out JsonElement comprType))
                {
                    if (comprType.ValueKind == JsonValueKind.String)
                    {
                        var errStr = comprType.GetString();
                        if (errStr != null && errStr.Length > 0)
                        {
                            // A non-numeric value makes Int32.Parse throw, and OnDataReceived
                            // turns that into INTERNAL_ERROR. "0" keeps uncompressed mode.
                            int compressType = Int32.Parse(errStr);
                            if (compressType != 0)
                            {
                                if (InitDataCompress((FTC_COMPRESS_TYPE)compressType) != true)
                                {
                                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] Failed to initialize data compress class");
                                    // With proceed false and go still true, the code below fails
                                    // the task with INTERNAL_ERROR.
                                    proceed = false;
                                }
                            }
                            else
                            {
                                CLogger.LOG_INFO(ModuleName, $"SRS not support data compress");
                            }
                        }
                    }
                }

                if (proceed)
                {
                    // Notify upper listener that upload start
                    UpdateStatusToListener(FTC_TASK_STATUS.START, 0);
                    SetTaskStep(TASK_STEP.UPLOAD_UPLOAD_BLOCKS);
                    go = false;
                }
            }

            if (go)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] Wrong step [{ProcessStep}]");
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
            }
        }

        /// <summary>
        /// Starts the block phase by sending as many blocks as there are sessions, stopping early
        /// when no block is left or a send fails.
        /// </summary>
        void ProcUploadBlocks()
        {
            if (_sessionListener?.IsAvailable() != true)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                return;
            }

            PrepareSendBuffer();
            // The step is switched before the first send, because ProcResponseUploadBlock fails
            // the task for any reply that arrives outside UPLOAD_WAIT_UPLOAD_BLOCKS_RESP.
            SetTaskStep(TASK_STEP.UPLOAD_WAIT_UPLOAD_BLOCKS_RESP);

            int maxSession = _sessionListener.GetMaxSessionCount();
            for (int i = 0; i < maxSession; i++)
            {
                if (GetInvalidBlock(out string blockID) != true ||
                    PackAndSendUploadBlockRequest(blockID) != true)
                    break;
                Interlocked.Increment(ref _sendRequestCount);
            }
        }

        /// <summary>
        /// Checks a block reply: the fileID must match and the blockID must be a numeric string,
        /// and any malformed field, or a reply in the wrong step, fails the whole task with
        /// INTERNAL_ERROR.
        /// </summary>
        void ProcResponseUploadBlock(in JsonElement root)
        {
            bool go = true;
            if (ProcessStep != TASK_STEP.UPLOAD_WAIT_UPLOAD_BLOCKS_RESP)
            {
                // can not handle response
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] can not handle response upload block");
            }
            else
            {
                if (!root.TryGetProperty("fileID", out JsonElement jFileID))
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] NULL fileID");
                }
                else if (jFileID.ValueKind != JsonValueKind.String ||
                    jFileID.GetString() != FileID)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] Wrong fileID");
                }
                else if (!root.TryGetProperty("blockID", out JsonElement jBlockID))
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] NULL blockID");
                }
                else if (jBlockID.ValueKind != JsonValueKind.String ||
                    !int.TryParse(jBlockID.GetString(), out int blockID))
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] Wrong blockID");
                }
                else if (!root.TryGetProperty("md5", out JsonElement jMD5))
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] NULL MD5");
                }
                else if (jMD5.ValueKind != JsonValueKind.String)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] Wrong MD5");
                }
                else
                {
                    string md5Str = jMD5.GetString() ?? "";
                    CLogger.LOG_DEBUG(ModuleName, $"[{FileName}][{FileID}] Got block[{blockID}], MD5[{md5Str}]");

                    // The block table is shared with the send path, so the lookup, the MD5
                    // comparison and the status change all happen under the block lock.
                    _fileBlockLock.WaitOne();
                    try
                    {
                        if (_fileBlocksInfo.ContainsKey(blockID))
                        {
                            // The remote MD5 is compared with the MD5 of the raw block, which
                            // UpdateBlockMD5 recorded before sending, so compression does not
                            // affect the comparison.
                            if (_fileBlocksInfo[blockID].BlockMD5 != md5Str)
                            {
                                CLogger.LOG_ERR(ModuleName, $"[{FileName}] block ID [{blockID}] md5({_fileBlocksInfo[blockID].BlockMD5}) not match");
                                LastErrorCode = FTC_ERROR_CODE.MD5_NOT_MATCH;
                                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                            }
                            else
                            {
                                _fileBlocksInfo[blockID].Status = FTCBlockInfo.BLOCK_STATUS.VALID;
                                // The transferred count is increased before it is reported, so the
                                // listener receives the running total of confirmed blocks.
                                UpdateStatusToListener(FTC_TASK_STATUS.SUCCESS, ++_fileBlockTransferred);
                            }
                        }
                        // The slot is released for every well-formed reply, including one whose
                        // blockID is not in the table and therefore changes no block.
                        Interlocked.Decrement(ref _sendRequestCount);
                    }
                    finally
                    {
                        _fileBlockLock.ReleaseMutex();
                    }
                    go = false;
                }
            }

            if (go)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
            }
        }

        /// <summary>
        /// Refills free slots and detects completion. The free slot count is the session count
        /// minus the requests in flight; for example, 4 sessions with 3 in flight allows one more
        /// send, and a negative result sends nothing.
        /// </summary>
        void ProcWaitBlockResp()
        {
            if (_sessionListener?.IsAvailable() != true)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                return;
            }

            int maxSession = _sessionListener.GetMaxSessionCount() - Volatile.Read(ref _sendRequestCount);
            for (int i = 0; i < maxSession; i++)
            {
                if (GetInvalidBlock(out string blockID) != true ||
                    PackAndSendUploadBlockRequest(blockID) != true)
                    break;
                Interlocked.Increment(ref _sendRequestCount);
            }

            // Completion is judged from block status alone, so blocks that are still SENDING keep
            // the task in this step.
            if (IsAllBlockValid())
            {
                SetTaskStep(TASK_STEP.UPLOAD_CLOSE_FILE);
            }
        }


        /// <summary>
        /// Sends "closeFile" on the main session without checking a result, then sets
        /// UPLOAD_READYTOREMOVE, which makes Run leave its loop, and reports FINISHED.
        /// </summary>
        void ProcCloseFile()
        {
            CLogger.LOG_INFO(ModuleName, $"[{FileName}] Ready to close");
            if (_sessionListener?.IsAvailable() != true)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                return;
            }

            var root = JsonNode.Parse("{}")!;
            root["request"] = "closeFile";
            root["fileID"] = FileID;

            string sendJsonStr = root.ToJsonString(null);

            byte[] utf8Bytes = System.Text.Encoding.UTF8.GetBytes(sendJsonStr);

            _sessionListener.SendCmdToMainSession(utf8Bytes.Length, utf8Bytes);
            SetTaskStep(TASK_STEP.UPLOAD_READYTOREMOVE);

            UpdateStatusToListener(FTC_TASK_STATUS.FINISHED, 0);
        }


        /// <summary>
        /// Sends "cancelFile" when the session is available and otherwise does nothing. It never
        /// changes the step, because it only runs from StopTask after the loop has ended.
        /// </summary>
        void ProcCancelFile()
        {
            CLogger.LOG_INFO(ModuleName, $"[{FileName}] Ready to cancel");

            if (_sessionListener.IsAvailable() != true)
                return;

            var root = JsonNode.Parse("{}")!;
            root["request"] = "cancelFile";
            root["fileID"] = FileID;
            string sendJsonStr = root.ToJsonString(null);
            byte[] utf8Bytes = System.Text.Encoding.UTF8.GetBytes(sendJsonStr);

            _sessionListener.SendCmdToMainSession(utf8Bytes.Length, utf8Bytes);
        }

        /// <summary>
        /// Fills the block table with ids 0 to _fileBlocks−1 and empty MD5s, under the block lock;
        /// a file with no blocks gets an empty table.
        /// </summary>
        void ConvertMD5Info()
        {
            if (_fileBlocks <= 0)
                return;

            _fileBlockLock.WaitOne();
            try
            {
                for (int i = 0; i < _fileBlocks; i++)
                {
                    FTCBlockInfo item = new FTCBlockInfo();
                    item.BlockID = string.Format("{0}", i);
                    item.BlockMD5 = "";
                    _fileBlocksInfo.Add(i, item);
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }
        }


        /// <summary>
        /// Reads one block into outData and returns, in readLen, the number of bytes to send, which
        /// is the compressed length when compression is kept. The md5 output is always computed
        /// over the raw bytes.
        /// </summary>
        bool GetBlockData(string blockIDStr, ref byte[] outData, out int readLen, out bool dataCompressed, out string md5)
        {
            bool dataOK = false;
            readLen = 0;
            dataCompressed = false;
            md5 = "";
            // Because a failed parse leaves blockID at 0, the log line shows 0 for a non-numeric
            // id.
            if (!Int32.TryParse(blockIDStr, out Int32 blockID))
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] request block [{blockID}] error");
            }
            else if (blockID < 0 || blockID >= _fileBlocks)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] request block [{blockID}] error");
            }
            else if (_fileStream == null)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] request block [{blockID}] ptr error");
            }
            else if (outData.Length < _fileBlockSize)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] request block [{blockID}] out buff error");
            }
            else
            {
                int nBlockSize = _fileBlockSize;

                // The last block holds the remainder. For example, with a 10,000-byte file, a
                // 4,096-byte block size and 3 blocks, block 2 reads 10000 % 4096 = 1808 bytes
                // starting at offset 8192.
                if (blockID == _fileBlocks - 1)
                {
                    Int64 mod = _fileSize % _fileBlockSize;
                    if (mod != 0)
                        nBlockSize = (int)mod;
                    else
                        nBlockSize = _fileBlockSize;
                }

                if (nBlockSize == 0)
                {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] request block [{blockID}] calc block size error");
                }
                else
                {
                    // The offset is computed in 64-bit arithmetic so that files larger than 2 GB
                    // do not overflow.
                    Int64 pos = (Int64)_fileBlockSize * (Int64)blockID;
                    try
                    {
                        _fileStream.Seek(pos, System.IO.SeekOrigin.Begin);
                    }
                    catch (Exception ex)
                    {
                        // A seek failure is only logged; the read below still runs, and its length
                        // check decides the result.
                        CLogger.LOG_ERR(ModuleName, $"File [{blockID}] failed to seek data, pos:[{pos}], nBlockSize:[{nBlockSize}], error code:[{ex.HResult:X8}]");
                    }
                    byte[] buff = new byte[nBlockSize];


                    // A short read counts as failure, so a file that shrank after ProcInit fails
                    // here with UPLOAD_READ_FILE_FAIL at the caller.
                    if (_fileStream.Read(buff, 0, nBlockSize) != nBlockSize)
                    {
                        CLogger.LOG_ERR(ModuleName, $"[{FileName}] request block [{blockID}] read block data error");
                    }
                    else
                    {

                        md5 = GetMD5(buff, nBlockSize);

                        CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] block[{blockID}] size[{nBlockSize}] MD5:[{md5}]");

                        if (_compressType == 0)
                        {
                            Array.Copy(buff, outData, nBlockSize);
                        }
                        else
                        {
                            if (_compressor != null)
                            {
                                byte[]? compressedData;
                                if ((_compressor.CompressData(buff, 0, nBlockSize, out compressedData)) == true &&
                                    compressedData != null && compressedData.Length <= outData.Length)
                                {
                                    // A success lowers the failure count, so occasional failures
                                    // spread among successes do not trigger the switch to
                                    // uncompressed mode.
                                    if (_compressFailTimes > 0)
                                        _compressFailTimes--;
                                    CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] block[{blockID}] blockSize:{nBlockSize}, compressedDataSize:{compressedData.Length}");
                                    // The compressed result is copied into a buffer sized for one
                                    // raw block; a result larger than that buffer is sent raw.
                                    Array.Copy(compressedData, outData, compressedData.Length);
                                    nBlockSize = compressedData.Length;
                                    dataCompressed = true;
                                }
                                else
                                {
                                    _compressFailTimes++;
                                    Array.Copy(buff, outData, nBlockSize);
                                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] compress block [{blockID}] failed times:{_compressFailTimes}");
                                    // Once the net failure count exceeds _compressMaxRetryCnt,
                                    // compression is dropped for the rest of the upload; from then
                                    // on, blocks take the raw-copy branch below because
                                    // _compressor is null.
                                    if (_compressFailTimes > _compressMaxRetryCnt)
                                    {
                                        _compressType = FTC_COMPRESS_TYPE.UNSUPPORT;
                                        if (_compressor != null)
                                        {
                                            _compressor.Dispose();
                                            _compressor = null;
                                        }
                                        CLogger.LOG_INFO(ModuleName, $"[{FileName}] switch back to non-compress mode");
                                    }
                                }
                            }
                            else
                            {
                                Array.Copy(buff, outData, nBlockSize);
                            }
                        }

                        readLen = nBlockSize;
                        dataOK = true;
                    }
                }
            }

            return dataOK;
        }

        /// <summary>
        /// Ensures that the shared send buffer exists and is zeroed before the block phase starts.
        /// </summary>
        private void PrepareSendBuffer()
        {
            if (_sendDataBuf == null && _fileBlockSize > 0)
            {
                _sendDataBuf = new byte[_fileBlockSize];
            }

            if (_sendDataBuf != null)
                Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
        }

        /// <summary>
        /// Reads, records and sends one block. On success, the caller counts the block as in
        /// flight; a false result stops the caller's send loop.
        /// </summary>
        private bool PackAndSendUploadBlockRequest(in string blockID)
        {
            if (_sessionListener?.IsAvailable() != true || _sendDataBuf == null)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                return false;
            }

            Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
            int sendDataLen;
            bool compressed;
            string md5;
            if (GetBlockData(blockID, ref _sendDataBuf, out sendDataLen, out compressed, out md5) != true)
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] ProcUploadBlocks BlockID[{blockID}], failed to get block data");
                LastErrorCode = FTC_ERROR_CODE.UPLOAD_READ_FILE_FAIL;
                SetTaskStep(TASK_STEP.UPLOAD_ERROR);
                return false;
            }

            // A stop that lands after the read returns false without setting an error, so stopping
            // is not reported as a failure.
            if (IsStopRunning())
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] Skip to calulate MD5 BlockID[{blockID}] due to thread aborted..");
                return false;
            }

            // The MD5 is stored before the send, so a fast reply can already be checked against
            // it.
            UpdateBlockMD5(blockID, md5);

            if (IsStopRunning())
            {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] Skip to send FTC data BlockID[{blockID}] due to thread aborted..");
                return false;
            }

            var blockRoot = JsonNode.Parse("{}")!;
            blockRoot["request"] = "uploadBlock";
            blockRoot["fileID"] = FileID;
            blockRoot["blockID"] = blockID;
            if (compressed)
                blockRoot["compressedType"] = string.Format("{0}", (UInt32)_compressType);

            string jsonStr = blockRoot.ToJsonString(null);

            byte[] utf8Bytes = System.Text.Encoding.UTF8.GetBytes(jsonStr);

            // The block is marked SENDING before the send so that GetInvalidBlock does not hand it
            // out twice. If the send fails, it is set back to INVALID below for a later retry.
            UpdateBlockStatus(Int32.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.SENDING, true, sendDataLen);
            if (_sessionListener.SendData(utf8Bytes.Length, utf8Bytes, sendDataLen, _sendDataBuf, this))
            {
                CLogger.LOG_DEBUG(ModuleName, $"[{FileName}][{FileID}] Send block[{blockID}], MD5[{md5}]");
                return true;
            }

            UpdateBlockStatus(Int32.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);
            return false;
        }

        /// <summary>
        /// Chooses the compressor from the remote side's compressedOption. An existing compressor,
        /// or type 0, counts as success; zlib creates one, and any other type returns false, which
        /// makes ProcResponseRequest fail the task.
        /// </summary>
        bool InitDataCompress(FTC_COMPRESS_TYPE compressType)
        {
            bool result = false;

            if (_compressor != null)
            {
                result = true;
            }
            else
            {
                if (compressType == 0)
                {
                    result = true;
                }
                else if (compressType == FTC_COMPRESS_TYPE.ZLIB)
                {
                    _compressor = new FTCDataCompressZlib();
                    _compressType = FTC_COMPRESS_TYPE.ZLIB;
                    result = true;
                }
            }

            CLogger.LOG_INFO(ModuleName, $"SRS supported compressed type[{compressType}], SRC used [{_compressType}]");

            return result;
        }

        /// <summary>
        /// Reports a start, complete, fail or cancel record to the progress listener and remembers
        /// the last one, so that a cancel after a failure is suppressed and the failure stays the
        /// final record.
        /// </summary>
        void ReportRecord(FileStatusType type, in string fileName)
        {
            if (_progressListener == null || (_status == FileStatusType.fail && type == FileStatusType.cancel))
                return;

            _status = type;
            _progressListener.OnFTCAddRecord(true, type, fileName);
        }
    }
}
