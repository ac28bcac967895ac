/*
 * Uploads one local file to the remote side as a series of numbered blocks, driven by a step
 * machine. Run repeatedly calls ProcTask, which dispatches on ProcessStep. INIT opens the file and
 * splits it into blocks, SEND_REQUEST announces the file with an uploadFile JSON message, and
 * UPLOAD_BLOCKS and WAIT_UPLOAD_BLOCKS_RESP keep up to the session's maximum count of block
 * requests in flight. CLOSE_FILE or ERROR finishes with a closeFile or cancelFile command. Session
 * callbacks (OnDataReceived, OnDataSentFailed) run alongside the Run loop and move the step
 * forward, so ProcessStep, _sendRequestCount and the per-block table guarded by _fileBlockLock are
 * shared between them.
 */
using System;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.IO;
using System.Threading;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.SrDataCh;

namespace solmetix.Sessions.FTC
{
    public class FTCTaskUploadFileCP : FTCTaskBase
    {
        /// <summary>
        /// Sent unchanged as the "type" field of the uploadFile request.
        /// </summary>
        private string _requestType;

        /// <summary>
        /// One reusable payload buffer of block size, refilled for every block with raw or
        /// compressed bytes before SendData. It is only allocated when the block size is positive.
        /// </summary>
        private byte[] _sendDataBuf;

        /// <summary>
        /// Counts resends of the uploadFile request after send failures; reset to 0 once the
        /// request is answered.
        /// </summary>
        private int _stepRetryCount;
        /// <summary>
        /// Number of block requests in flight. It is incremented after each accepted send and
        /// decremented on a block response or a block send failure, and it caps new sends at
        /// GetMaxSessionCount minus this value.
        /// </summary>
        private int _sendRequestCount;

        /// <summary>
        /// Created only by InitDataCompress for ZLIB. It is disposed and set to null when
        /// compression keeps failing, so it may be null at any point.
        /// </summary>
        private FTCDataCompressBase _compressor;
        /// <summary>
        /// Running balance of compression failures: plus one per failure, minus one per success
        /// while above zero. When it exceeds _compressMaxRetryCnt, compression is switched off for
        /// the rest of the upload.
        /// </summary>
        private int _compressFailTimes;

        /// <summary>
        /// Filled from SourceFolder in ProcInit; that value is used directly as the file's full
        /// path.
        /// </summary>
        private string _fullLocalFilePath = "";

        /// <summary>
        /// Only records the request type and sets the first step; the file is not opened until Run
        /// reaches ProcInit.
        /// </summary>
        public FTCTaskUploadFileCP(IFTCTaskSessionListener sessionListener
                    , IFTCTaskProgressListener progressListener
                    , string requestType)
            : base(sessionListener, progressListener)
        {
            _requestType = requestType;

            SetTaskStep(TASK_STEP.UPLOAD_FILECP_INIT);
        }

        public override string ModuleName
        {
            // Uses the runtime type name, so log lines are tagged with the concrete class.
            get { return (this.GetType().Name); }
        }

        public override void Dispose()
        {
            // Null when compression was never negotiated or was switched off after repeated
            // failures.
            if (_compressor != null)
            {
                _compressor.Dispose();
            }
            base.Dispose();
        }

        /// <summary>
        /// Session callback for a reply, ignored unless the task is running and not stopping. Only
        /// the JSON header is read; the binary payload is not used. Replies for another fileID are
        /// dropped without error, uploadFile and uploadBlock replies go to their handlers, and any
        /// parse failure ends the task with INTERNAL_ERROR.
        /// </summary>
        public override void OnDataReceived(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
        {
            if (IsRunning() && !IsStopRunning())
            {
                try
                {
                    if (jsonData == null)
                    {
                        throw (new Exception("data is null"));
                    }

                    using JsonDocument jsDocument = JsonDocument.Parse(Encoding.UTF8.GetString(jsonData));
                    JsonElement jsRootElement = jsDocument.RootElement;

                    // GetProperty throws when the property is missing; the catch below turns that
                    // into the error step.
                    if (jsRootElement.GetProperty("fileID").ValueKind != JsonValueKind.String)
                    {
                        throw (new Exception("\"fileID\" not string"));
                    }
                    string respFileID = jsRootElement.GetProperty("fileID").GetString();

                    // A reply for another file is not an error for this task, so it is only
                    // logged.
                    if (respFileID != FileID)
                    {
                        CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Got different FileID["
                            + respFileID + "], ignore");
                        return;
                    }

                    if (jsRootElement.GetProperty("request").ValueKind != JsonValueKind.String)
                    {
                        throw (new Exception("\"request\" not string"));
                    }
                    string respType = jsRootElement.GetProperty("request").GetString();

                    if (respType == "uploadFile")
                    {
                        ProcResponseRequest(jsRootElement);
                    }
                    else if (respType == "uploadBlock")
                    {
                        ProcResponseUploadBlock(jsRootElement);
                    }
                    else if (respType == "closeFile" || respType == "cancelFile")
                    {
                        // do nothing
                    }
                    else
                    {
                        // Any other request name ends the task through the error step.
                        CLogger.LOG_ERR(ModuleName, "[" + FileName + "] wrong response type ["
                            + respType + "]");
                        SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                        return;
                    }
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(ModuleName, "failed to parse response data, " + ex.Message);
                    LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                    SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                }
            }
            return;
        }

        /// <summary>
        /// Session callback for a send that failed. While waiting for the uploadFile answer it
        /// re-sends the request: retries 1 to 5 step back to SEND_REQUEST, and a failure with the
        /// count already at 5 ends the task, so the request goes out at most six times. During
        /// block upload it marks the failed block INVALID so it is handed out again.
        /// </summary>
        public override void OnDataSentFailed(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
        {
            if (!IsRunning() || IsStopRunning())
            {
                return;
            }

            if (ProcessStep == TASK_STEP.UPLOAD_FILECP_WAIT_REQUEST_RESP)
            {
                if (_stepRetryCount >= 5)
                {
                    // failed to send many time, we need to return error
                    LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                    SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                    return;
                }
                _stepRetryCount++;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_SEND_REQUEST);
                CLogger.LOG_ERR(ModuleName, string.Format("[{0}] failed to Send FTC request, retry count [{1}]"
                                        , FileName, _stepRetryCount));
            }
            else if (ProcessStep == TASK_STEP.UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP)
            {
                // Both the non-uploadBlock case and any parse exception fall through to the label,
                // so the in-flight count is decremented for every failed send in this step.
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] failed to Send FTC data");
                // reset to invalid status
                try
                {
                    if (jsonData == null)
                    {
                        throw (new Exception("data is null"));
                    }

                    using JsonDocument jsDocument = JsonDocument.Parse(Encoding.UTF8.GetString(jsonData));
                    JsonElement jsRootElement = jsDocument.RootElement;

                    if (jsRootElement.GetProperty("request").ValueKind != JsonValueKind.String)
                    {
                        throw (new Exception("\"request\" not string"));
                    }
                    string reqType = jsRootElement.GetProperty("request").GetString();
                    if (reqType != "uploadBlock")
                    {
                        CLogger.LOG_ERR(ModuleName, "[" + FileName + "] request not match ["
                            + reqType + "]");
                        goto dataSentFailedEnd;
                    }

                    if (jsRootElement.GetProperty("blockID").ValueKind != JsonValueKind.String)
                    {
                        throw (new Exception("\"blockID\" not string"));
                    }
                    // Block IDs are carried as strings (see PackAndSendUploadBlockRequest); a
                    // non-numeric value throws here and is caught below.
                    int blockID = int.Parse(jsRootElement.GetProperty("blockID").GetString());

                    UpdateBlockStatus(blockID, FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);

                    UpdateStatusToListener(FTC_TASK_STATUS.FAILED_BLOCK, blockID);
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(ModuleName, "failed to load json data, " + ex.Message);
                }
            dataSentFailedEnd:
                Interlocked.Decrement(ref _sendRequestCount);
            }
            return;
        }

        /// <summary>
        /// Stops the Run loop, cancels pending session requests, and waits up to 1000 ms for the
        /// thread. Unless the task had already reached READYTOREMOVE, it calls CloseFile and then
        /// sends closeFile if all blocks were done (CLOSE_FILE step), otherwise cancelFile.
        /// </summary>
        public override void StopTask()
        {
            Stop();

            if (_sessionListener.IsAvailable())
            {
                _sessionListener.CancelRequst(this);
            }

            // wait for closing..
            Join(1000);

            if (ProcessStep == TASK_STEP.UPLOAD_FILECP_READYTOREMOVE)
            {
                return;
            }
            CloseFile();
            if (ProcessStep == TASK_STEP.UPLOAD_FILECP_CLOSE_FILE)
            {
                ProcCloseFile();
            }
            else
            {
                ProcCancelFile();
            }
            return;
        }

        /// <summary>
        /// Runs one step per call; each handler sets the next step itself. WAIT_REQUEST_RESP and
        /// READYTOREMOVE fall into the default case, because their step changes come from the
        /// session callbacks or end the loop.
        /// </summary>
        protected override void ProcTask()
        {
            switch (ProcessStep)
            {
                case TASK_STEP.UPLOAD_FILECP_INIT:
                    {
                        ProcInit();
                        break;
                    }
                case TASK_STEP.UPLOAD_FILECP_SEND_REQUEST:
                    {
                        ProcSendRequest();
                        break;
                    }
                case TASK_STEP.UPLOAD_FILECP_UPLOAD_BLOCKS:
                    {
                        ProcUploadBlocks();
                        break;
                    }
                case TASK_STEP.UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP:
                    {
                        ProcWaitBlockResp();
                        break;
                    }
                case TASK_STEP.UPLOAD_FILECP_CLOSE_FILE:
                    {
                        // ProcCloseFile sets READYTOREMOVE, or ERROR when the session is gone; the
                        // ERROR case then runs on the next pass.
                        CloseFile();
                        ProcCloseFile();
                        break;
                    }
                case TASK_STEP.UPLOAD_FILECP_ERROR:
                    {
                        // After CloseFile and the best-effort cancel, READYTOREMOVE makes Run
                        // leave its loop on this same pass.
                        CloseFile();

                        ProcCancelFile();

                        SetTaskStep(TASK_STEP.UPLOAD_FILECP_READYTOREMOVE);
                        break;
                    }
                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// Worker loop. It polls every 10 ms while blocks are in flight so freed slots are refilled
        /// quickly, and every 100 ms in other steps. Timing is only printed when the task reaches
        /// READYTOREMOVE; an external stop leaves the loop without it, and StopTask handles the
        /// cleanup.
        /// </summary>
        protected override void Run()
        {
            CLogger.LOG_INFO(ModuleName, "[" + FileName + "] UploadFileCP Run ++");

            _tickStart = Win32.GetTickCount();
            while (IsRunning() && !IsStopRunning())
            {
                ProcTask();
                if (ProcessStep == TASK_STEP.UPLOAD_FILECP_READYTOREMOVE)
                {
                    _tickEnd = Win32.GetTickCount();
                    PrintBenchmark();
                    break;
                }
                else if (ProcessStep == TASK_STEP.UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP)
                {
                    Thread.Sleep(10);
                    continue;
                }
                Thread.Sleep(100);
            }
            CLogger.LOG_INFO(ModuleName, "[" + FileName + "] UploadFileCP Run --");
        }

        /// <summary>
        /// Gathers the file's timestamps and size, opens it for reading (FileShare.ReadWrite lets
        /// other writers keep it open), and computes the block layout. A missing path, unreadable
        /// info, a null stream or a zero block count or size sets INTERNAL_ERROR. For an empty file
        /// the block calculation is skipped, leaving block count and size as they were.
        /// </summary>
        private void ProcInit()
        {
            bool operRes = false;

            _fullLocalFilePath = (SourceFolder == null) ? "" : SourceFolder;

            if (IsFilePathExist(_fullLocalFilePath)
                && GetFileTimeSizeInfo(_fullLocalFilePath
                        , out _creationTime, out _lastWriteTime, out _lastAccessTime
                            , out _fileSize, false))
            {
                _fileStream = ItemTransfer.FileOpen(_fullLocalFilePath, null
                        , FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                if (_fileStream != null)
                {
                    // Only the Hidden flag is carried into _fileAttributes; other attributes are
                    // not copied.
                    if ((File.GetAttributes(_fullLocalFilePath) & FileAttributes.Hidden) != 0)
                    {
                        _fileAttributes = FileAttributes.Hidden;
                    }

                    if (_fileSize > 0)
                    {
                        CalcFileBlockSize(_fileSize, out _fileBlocks, out _fileBlockSize);
                        if (_fileBlocks == 0 || _fileBlockSize == 0)
                        {
                            CLogger.LOG_ERR(ModuleName, "Failed to calc upload file block info");
                            goto logicEnd;
                        }
                    }

                    // Creates a table entry with an empty MD5 for each block before anything is
                    // sent.
                    ConvertMD5Info();

                    // Allocated only once per task, so a later ProcInit or PrepareSendBuffer call
                    // reuses the buffer.
                    if (_sendDataBuf == null && _fileBlockSize > 0)
                    {
                        _sendDataBuf = new byte[_fileBlockSize];
                        Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
                    }

                    operRes = true;
                }
            }

        logicEnd:
            if (operRes)
            {
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_SEND_REQUEST);

                // The listener learns the size and block layout only after the file opened
                // successfully.
                UpdateFileBlockInfoToListener(_fileSize
                        , _fileBlockSize, _fileBlocks);
            }
            else
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
            }

            return;
        }

        /// <summary>
        /// Announces the file with an uploadFile header that has no binary payload (length 0, null
        /// buffer). Numbers and dates are sent as strings, with dates as Windows FILETIME values
        /// from DateTime.ToFileTime. If SendData returns false the step stays SEND_REQUEST, so Run
        /// calls this again about 100 ms later.
        /// </summary>
        private void ProcSendRequest()
        {
            const int NON_COMPRESSED = 0;

            if (!_sessionListener.IsAvailable())
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] ProcSendRequest w/o sessionctrl");
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                return;
            }
            CLogger.LOG_DEBUG(ModuleName, "[" + FileName + "] ProcSendRequest file");

            JsonNode jsRoot = JsonNode.Parse("{}");
            jsRoot["request"] = "uploadFile";
            jsRoot["type"] = _requestType;
            jsRoot["fileID"] = FileID;
            jsRoot["fileName"] = FileName;
            if (_enableDataCompress)
            {
                // Format "D" writes the enum's integer value, so compression is offered as a
                // numeric string and only when enabled.
                jsRoot["compressedOption"] = FTC_COMPRESS_TYPE.ZLIB.ToString("D");
            }
            jsRoot["fullPath"] = (DestFolder == null) ? "" : DestFolder;
            jsRoot["createDate"] = _creationTime.ToFileTime().ToString();
            jsRoot["modifyDate"] = _lastWriteTime.ToFileTime().ToString();
            jsRoot["accessDate"] = _lastAccessTime.ToFileTime().ToString();
            jsRoot["fileSize"] = _fileSize.ToString();
            // Unlike the other numeric fields, the attribute is written as a JSON number.
            jsRoot["attribute"] = (UInt32)_fileAttributes;
            jsRoot["blockSize"] = _fileBlockSize.ToString();
            // Lists block IDs "0" to count-1 with empty MD5 values; a file with no blocks sends no
            // "blocks" array.
            if (_fileBlocks > 0)
            {
                JsonArray jsBlocks = new JsonArray();
                for (int i = 0; i < _fileBlocks; i++)
                {
                    JsonNode jsBlockItem = JsonNode.Parse("{}");
                    jsBlockItem["id"] = i.ToString();
                    jsBlockItem["md5"] = "";
                    jsBlocks.Add(jsBlockItem);
                }
                jsRoot["blocks"] = jsBlocks;
            }

            string jsonData = jsRoot.ToJsonString();
            byte[] dataBuf = Encoding.UTF8.GetBytes(jsonData);

            if (_sessionListener.SendData(dataBuf.Length, dataBuf, NON_COMPRESSED, null, this))
            {
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_WAIT_REQUEST_RESP);
            }

            return;
        }

        /// <summary>
        /// Handles the answer to uploadFile, which only counts in WAIT_REQUEST_RESP. A numeric
        /// compressedOption picks the compressor: UNSUPPORT or no option leaves no compressor, a
        /// non-numeric value throws into OnDataReceived's error path, and a value InitDataCompress
        /// rejects returns here with the step unchanged. On success it resets the retry count,
        /// reports START, and moves to block upload.
        /// </summary>
        private void ProcResponseRequest(JsonElement root)
        {
            switch (ProcessStep)
            {
                case (TASK_STEP.UPLOAD_FILECP_WAIT_REQUEST_RESP):
                    {
                        JsonElement jsElem;
                        if (root.TryGetProperty("compressedOption", out jsElem) && jsElem.ValueKind == JsonValueKind.String)
                        {
                            string compressOptionStr = jsElem.GetString();
                            if (compressOptionStr != null && compressOptionStr.Length > 0)
                            {
                                int compressOption = int.Parse(compressOptionStr);
                                if (compressOption != (int)FTC_COMPRESS_TYPE.UNSUPPORT)
                                {
                                    bool succ = InitDataCompress((FTC_COMPRESS_TYPE)compressOption);
                                    if (!succ)
                                    {
                                        CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Failed to initialize data compress class");
                                        return;
                                    }
                                }
                                else
                                {
                                    CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
                                }
                            }
                        }
                        _stepRetryCount = 0;
                        UpdateStatusToListener(FTC_TASK_STATUS.START);
                        SetTaskStep(TASK_STEP.UPLOAD_FILECP_UPLOAD_BLOCKS);
                        break;
                    }
                case (TASK_STEP.UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP):
                // A late or repeated uploadFile answer after blocks have started is harmless and
                // only logged.
                case (TASK_STEP.UPLOAD_FILECP_CLOSE_FILE):
                    {
                        // already upload blocks, do nothing
                        CLogger.LOG_DEBUG(ModuleName, string.Format("[{0}] Already upload block [{1}]", FileName, ProcessStep));
                        break;
                    }
                // Any other step, such as ERROR or INIT, turns the unexpected answer into an
                // error.
                default:
                    {
                        CLogger.LOG_ERR(ModuleName, string.Format("[{0}] Wrong step [{1}]", FileName, ProcessStep));
                        LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                        SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                        break;
                    }
            }

            return;
        }

        /// <summary>
        /// Fills _fileBlocksInfo with one entry per block, keyed by block index. _fileBlockLock is
        /// a mutex, so it is released in finally on the same thread that took it. Nothing happens
        /// when the block count is zero or less.
        /// </summary>
        private void ConvertMD5Info()
        {
            if (_fileBlocks <= 0)
            {
                return;
            }

            _fileBlockLock.WaitOne();
            try
            {
                for (int i = 0; i < _fileBlocks; i++)
                {
                    FTCBlockInfo blockInfo = new FTCBlockInfo();
                    blockInfo.BlockID = i.ToString();
                    blockInfo.BlockMD5 = "";
                    _fileBlocksInfo.Add(i, blockInfo);
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }

            return;
        }

        /// <summary>
        /// Reads one block into outData and reports the length to send, whether it was compressed,
        /// and the MD5. It fails for a non-numeric ID, an ID at or past the block count, a null
        /// stream, a buffer smaller than the block size, or a short read.
        /// </summary>
        private bool GetBlockData(string blockIDStr, ref byte[] outData, out int readLen, out bool dataCompressed,
                        out string md5)
        {
            bool operOk = false;
            readLen = 0;
            dataCompressed = false;
            md5 = "";

            int blockID = 0;
            if (!int.TryParse(blockIDStr, out blockID) || blockID >= _fileBlocks)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("[{0}] request block [{1}] error", FileName, blockID));
                goto logicEnd;
            }

            if (_fileStream == null)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("[{0}] request block [{1}] ptr error", FileName, blockID));
                goto logicEnd;
            }

            if (outData.Length < _fileBlockSize)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("[{0}] request block [{1}] out buff error", FileName, blockID));
                goto logicEnd;
            }

            int blockSize = _fileBlockSize;
            // Only the last block can be shorter. Example: fileSize 10,000 with block size 4,096
            // gives 3 blocks, and block 2 is 10,000 % 4,096 = 1,808 bytes. With 8,192 bytes the
            // remainder is 0, so the last block is a full 4,096.
            if (blockID == (_fileBlocks - 1))
            {
                long lastSize = _fileSize % _fileBlockSize;
                if (lastSize != 0)
                {
                    blockSize = (int)lastSize;
                }
                else
                {
                    blockSize = _fileBlockSize;
                }
            }
            if (blockSize == 0)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("[{0}] request block [{1}] calc block size error", FileName, blockID));
                goto logicEnd;
            }

            // The offset is computed in long so large files work. Example: block 600 of 4,194,304
            // bytes is at 2,516,582,400, beyond int.MaxValue.
            long readPos = (long)_fileBlockSize * (long)blockID;
            _fileStream.Seek(readPos, SeekOrigin.Begin);
            byte[] tmpData = new byte[blockSize];
            if (_fileStream.Read(tmpData, 0, blockSize) != blockSize)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("[{0}] request block [{1}] read block data error", FileName, blockID));
                goto logicEnd;
            }

            // The MD5 covers the uncompressed bytes and is taken before compression.
            md5 = GetMD5(tmpData, blockSize);
            CLogger.LOG_DEBUG(ModuleName, string.Format("[{0}] block[{1}] size[{2}] MD5:[{3}]", FileName, blockID, blockSize, md5));

            if (_compressType == FTC_COMPRESS_TYPE.UNSUPPORT)
            {
                Array.Copy(tmpData, outData, blockSize);
            }
            else if (_compressor != null)
            {
                CLogger.LOG_DEBUG(ModuleName, string.Format("[{0}] block[{1}] start to compress, original size: {2} ", FileName, blockID, blockSize));
                bool compressSucceed = _compressor.CompressData(tmpData, 0, blockSize, out byte[] compressedData);
                // Compressed output is used only when it fits the send buffer. Otherwise the raw
                // bytes are sent and the attempt counts as a failure.
                if (compressSucceed && compressedData != null && compressedData.Length <= outData.Length)
                {
                    if (_compressFailTimes > 0)
                    {
                        _compressFailTimes--;
                    }

                    CLogger.LOG_DEBUG(ModuleName, string.Format("[{0}] block[{1}] blockSize:{2}, compressedDataSize:{3}"
                        , FileName, blockID, blockSize, compressedData.Length));
                    Array.Copy(compressedData, outData, compressedData.Length);
                    blockSize = compressedData.Length;
                    dataCompressed = true;

                    CLogger.LOG_DEBUG(ModuleName, string.Format("[{0}] block[{1}] finish compress, final size: {2}", FileName, blockID, blockSize));
                }
                else
                {
                    _compressFailTimes++;
                    Array.Copy(tmpData, outData, blockSize);
                    CLogger.LOG_ERR(ModuleName, string.Format("[{0}] compress block [{1}] failed times:{2}",
                        FileName, blockID, _compressFailTimes));

                    // Once failures exceed the limit, _compressType becomes UNSUPPORT, so later
                    // blocks take the plain-copy branch above.
                    if (_compressFailTimes > _compressMaxRetryCnt)
                    {
                        _compressType = FTC_COMPRESS_TYPE.UNSUPPORT;
                        if (_compressor != null)
                        {
                            _compressor.Dispose();
                            _compressor = null;
                        }

                        CLogger.LOG_INFO(ModuleName, "[" + FileName + "] switch back to non-compress mode");
                    }
                }
            }
            else
            {
                Array.Copy(tmpData, outData, blockSize);
            }
            // For a compressed block this is the compressed length, not the original block size.
            readLen = blockSize;

            operOk = true;

        logicEnd:
            return (operOk);
        }

        /// <summary>
        /// Allocates the send buffer if ProcInit did not and zeroes it before the first round of
        /// sends.
        /// </summary>
        private void PrepareSendBuffer()
        {
            if (_sendDataBuf == null && _fileBlockSize > 0)
            {
                _sendDataBuf = new byte[_fileBlockSize];
            }
            if (_sendDataBuf != null)
            {
                Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
            }
            return;
        }

        /// <summary>
        /// Reads one block, records its MD5 in the block table so the reply can be checked against
        /// it, and sends an uploadBlock header with the block bytes as payload. Returning false
        /// stops the caller's fill loop. This happens on errors, which also set the error step, and
        /// when the task is stopping between stages.
        /// </summary>
        private bool PackAndSendUploadBlockRequest(string blockID)
        {
            bool succeed = false;

            // Without a session or a buffer, no block can be sent, so the task ends.
            if (!_sessionListener.IsAvailable() || _sendDataBuf == null)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
            }
            else
            {
                Array.Clear(_sendDataBuf, 0, _sendDataBuf.Length);
                bool opRes = GetBlockData(blockID, ref _sendDataBuf, out int readLen, out bool dataCompressed, out string md5);
                if (!opRes)
                {
                    CLogger.LOG_ERR(ModuleName, "[" + FileName + "] ProcUploadBlocks BlockID["
                        + blockID + "], failed to get block data");
                    LastErrorCode = FTC_ERROR_CODE.UPLOAD_READ_FILE_FAIL;
                    SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                    goto logicEnd;
                }

                if (IsStopRunning())
                {
                    CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Skip to calulate MD5 BlockID["
                            + blockID + "] due to thread aborted..");
                    goto logicEnd;
                }

                // upadte md5 info to list
                UpdateBlockMD5(blockID, md5);

                if (IsStopRunning())
                {
                    CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Skip to send FTC data BlockID["
                            + blockID + "] due to thread aborted..");
                    goto logicEnd;
                }

                JsonNode jsRoot = JsonNode.Parse("{}");
                jsRoot["request"] = "uploadBlock";
                jsRoot["fileID"] = FileID;
                jsRoot["blockID"] = blockID;
                // compressedType is added per block, because compression can be switched off
                // partway through the upload.
                if (dataCompressed)
                {
                    jsRoot["compressedType"] = ((uint)_compressType).ToString();
                }
                string jsonData = jsRoot.ToJsonString();
                byte[] dataBuf = Encoding.UTF8.GetBytes(jsonData);

                // Marked SENDING before the send, so GetInvalidBlock does not hand out the same
                // block twice and an answer that comes before SendData returns is not overwritten.
                UpdateBlockStatus(int.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.SENDING, true, readLen);
                if (_sessionListener.SendData(dataBuf.Length, dataBuf, readLen, _sendDataBuf, this))
                {
                    CLogger.LOG_DEBUG(ModuleName, "[" + FileName + "]["
                        + FileID + "] Send block[" + blockID + "], MD5[" + md5 + "]");

                    succeed = true;
                }
                else
                {
                    // A refused send is returned to INVALID so a later fill loop picks the block
                    // again; the caller does not count it as in flight.
                    UpdateBlockStatus(int.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);
                }
            }

        logicEnd:
            return (succeed);
        }

        /// <summary>
        /// Keeps any existing compressor and reports success. Otherwise UNSUPPORT succeeds without
        /// a compressor, ZLIB creates one and sets _compressType, and any other value fails. The
        /// log records both the offered type and the type in use.
        /// </summary>
        private bool InitDataCompress(FTC_COMPRESS_TYPE compressType)
        {
            bool succeed = false;
            if (_compressor != null)
            {
                succeed = true;
            }
            else
            {
                switch (compressType)
                {
                    case FTC_COMPRESS_TYPE.UNSUPPORT:
                        {
                            succeed = true;
                            break;
                        }
                    case FTC_COMPRESS_TYPE.ZLIB:
                        {
                            _compressor = new FTCDataCompressZlib();
                            _compressType = FTC_COMPRESS_TYPE.ZLIB;
                            succeed = true;
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
            }
            CLogger.LOG_INFO(ModuleName, string.Format("SRS supported compressed type[{0}], SRC used [{1}]", compressType, _compressType));

            return (succeed);
        }

        /// <summary>
        /// Handles a block answer, which only counts while blocks are in flight. A missing or
        /// mistyped fileID, blockID or md5 ends the task with INTERNAL_ERROR. A block whose stored
        /// MD5 equals the reply's, compared as exact text, becomes VALID and advances the progress
        /// count. A mismatch ends the task with MD5_NOT_MATCH instead.
        /// </summary>
        private void ProcResponseUploadBlock(JsonElement root)
        {
            bool logicFail = true;
            if (ProcessStep != TASK_STEP.UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP)
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] can not handle response upload block");
                goto procRespUploadBlockEnd;
            }

            JsonElement jsElem;
            if (!root.TryGetProperty("fileID", out jsElem))
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL fileID");
                goto procRespUploadBlockEnd;
            }
            if (jsElem.ValueKind != JsonValueKind.String || jsElem.GetString() != FileID)
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileID");
                goto procRespUploadBlockEnd;
            }

            if (!root.TryGetProperty("blockID", out jsElem))
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL blockID");
                goto procRespUploadBlockEnd;
            }
            if (jsElem.ValueKind != JsonValueKind.String || !int.TryParse(jsElem.GetString(), out int blockID))
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong blockID");
                goto procRespUploadBlockEnd;
            }

            if (!root.TryGetProperty("md5", out jsElem))
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL MD5");
                goto procRespUploadBlockEnd;
            }
            if (jsElem.ValueKind != JsonValueKind.String)
            {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong MD5");
                goto procRespUploadBlockEnd;
            }
            string md5 = jsElem.GetString() ?? "";

            CLogger.LOG_DEBUG(ModuleName, string.Format("[{0}][{1}] Got block[{2}], MD5[{3}]", FileName, FileID, blockID, md5));
            _fileBlockLock.WaitOne();
            try
            {
                if (_fileBlocksInfo.ContainsKey(blockID))
                {
                    if (_fileBlocksInfo[blockID].BlockMD5 != md5)
                    {
                        CLogger.LOG_ERR(ModuleName, string.Format("[{0}] block ID [{1}] md5 not match", FileName, blockID));
                        LastErrorCode = FTC_ERROR_CODE.MD5_NOT_MATCH;
                        SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                        // Cleared so the shared exit below does not overwrite MD5_NOT_MATCH with
                        // INTERNAL_ERROR; the goto leaves the try, so finally still releases the
                        // mutex.
                        logicFail = false;
                        goto procRespUploadBlockEnd;
                    }
                    else
                    {
                        _fileBlocksInfo[blockID].Status = FTCBlockInfo.BLOCK_STATUS.VALID;
                        UpdateStatusToListener(FTC_TASK_STATUS.PROGRESSING, ++_fileBlockTransferred);
                    }
                }

                // Also reached for a block ID missing from the table, so that reply still frees an
                // in-flight slot.
                Interlocked.Decrement(ref _sendRequestCount);
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }

            logicFail = false;

        procRespUploadBlockEnd:
            if (logicFail)
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
            }
        }

        /// <summary>
        /// First round of block sends, up to GetMaxSessionCount requests. The step is switched to
        /// WAIT_UPLOAD_BLOCKS_RESP before sending, because ProcResponseUploadBlock rejects replies
        /// in any other step and a reply can arrive while this loop is still running. Example: with
        /// a maximum of 4 and 10 blocks, blocks are sent until 4 are in flight.
        /// </summary>
        private void ProcUploadBlocks()
        {
            if (!_sessionListener.IsAvailable())
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                return;
            }

            PrepareSendBuffer();

            SetTaskStep(TASK_STEP.UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP);

            // fill the asyncSession task queue first
            int maxSessionCnt = _sessionListener.GetMaxSessionCount();
            // Stops at the first pass with no block left to send or a failed send.
            for (int i = 0; i < maxSessionCnt; i++)
            {
                // get invalid block
                bool getInvalidBlock = GetInvalidBlock(out string blockID);
                if (!getInvalidBlock)
                {
                    break;
                }

                bool succ = PackAndSendUploadBlockRequest(blockID);
                if (!succ)
                {
                    break;
                }

                Interlocked.Increment(ref _sendRequestCount);
            }
        }

        /// <summary>
        /// Called about every 10 ms while blocks are in flight. It refills free slots and moves to
        /// CLOSE_FILE once every block is VALID.
        /// </summary>
        private void ProcWaitBlockResp()
        {
            if (!_sessionListener.IsAvailable())
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                return;
            }

            // fill the asyncSession task queue first
            int maxSessionCnt = _sessionListener.GetMaxSessionCount() - _sendRequestCount;  // pending request count
            for (int i = 0; i < maxSessionCnt; i++)
            {
                // get invalid block
                bool getInvalidBlock = GetInvalidBlock(out string blockID);
                if (!getInvalidBlock)
                {
                    break;
                }

                bool succ = PackAndSendUploadBlockRequest(blockID);
                if (!succ)
                {
                    break;
                }

                Interlocked.Increment(ref _sendRequestCount);
            }

            if (IsAllBlockValid())
            {
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_CLOSE_FILE);
            }
        }

        /// <summary>
        /// Sends closeFile as a command on the main session, then marks the task finished and
        /// removable without waiting for a reply, since OnDataReceived ignores that reply. A
        /// missing session turns this into the error path instead.
        /// </summary>
        private void ProcCloseFile()
        {
            CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Ready to close");

            if (!_sessionListener.IsAvailable())
            {
                LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
                SetTaskStep(TASK_STEP.UPLOAD_FILECP_ERROR);
                return;
            }

            JsonNode jsRoot = JsonNode.Parse("{}");
            jsRoot["request"] = "closeFile";
            jsRoot["fileID"] = FileID;

            string jsonData = jsRoot.ToJsonString();
            byte[] jsonBuf = Encoding.UTF8.GetBytes(jsonData);

            _sessionListener.SendCmdToMainSession(jsonBuf.Length, jsonBuf);

            SetTaskStep(TASK_STEP.UPLOAD_FILECP_READYTOREMOVE);
            UpdateStatusToListener(FTC_TASK_STATUS.FINISHED);
        }

        /// <summary>
        /// Best-effort cancel. When the session is unavailable it returns silently, and it never
        /// changes the step, which is left to its callers.
        /// </summary>
        private void ProcCancelFile()
        {
            CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Ready to cancel");

            if (!_sessionListener.IsAvailable())
            {
                return;
            }

            JsonNode jsRoot = JsonNode.Parse("{}");
            jsRoot["request"] = "cancelFile";
            jsRoot["fileID"] = FileID;

            string jsonData = jsRoot.ToJsonString();
            byte[] jsonBuf = Encoding.UTF8.GetBytes(jsonData);

            _sessionListener.SendCmdToMainSession(jsonBuf.Length, jsonBuf);
        }
    }
}
