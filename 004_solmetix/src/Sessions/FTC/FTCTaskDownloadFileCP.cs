/*
 * Downloads one file block by block over an FTC session and hands each checked block to a
 * DragSourceStreamDataSender tied to the file ID. A worker loop in Run calls ProcTask, which moves
 * through INIT, SEND_REQUEST, a wait for the downloadFile reply, REQUEST_BLOCKS, WAIT_BLOCKS_RESP
 * and FINAL, ending at READYTOREMOVE or staying at ERROR. Replies and send failures arrive through
 * OnDataReceived and OnDataSentFailed. These read and advance the same task step, per-block status
 * and in-flight counter _sendRequestCount that the loop uses to cap outstanding block requests at
 * the session count. Blocks may arrive zlib-compressed; they are inflated, compared with the MD5
 * from the reply and then written with retries. StopTask ends the loop and sends closeFile or
 * cancelFile depending on how far the task got.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Text.Json;
using System.Text.Json.Nodes;

using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Sessions.FTC
{
/// <summary>
/// Task state such as ProcessStep, FileID and the block table comes from the base class; this class
/// supplies the download steps and the handlers that the session listener calls with replies and
/// send failures.
/// </summary>
public class FTCTaskDownloadFileCP : FTCTaskBase {
    /// <summary>
    /// Only read when building the downloadFile request, where it becomes the "type" field.
    /// </summary>
    private string _requestType;
    /// <summary>
    /// Number of downloadBlock requests sent and not yet settled: incremented after a successful
    /// send, decremented on a failed send, a written block, or an MD5 or write failure. Changed
    /// with Interlocked because the callbacks update it alongside the loop.
    /// </summary>
    private int _sendRequestCount;
    /// <summary>
    /// Created once in ProcInit for FileID; it receives each checked block with a DragDataHeader
    /// and is told of errors in the ERROR step.
    /// </summary>
    private DragSourceStreamDataSender _streamDataSender;
    /// <summary>
    /// Created on the first compressed block by SetDataDecompressedType and reused while the
    /// compression type stays the same.
    /// </summary>
    private FTCDataCompressBase _decompressor;
    /// <summary>
    /// Scratch buffer sized to the negotiated block size; a decompressed block larger than it is
    /// rejected.
    /// </summary>
    private byte[] _decompressData;

    // request type
    public FTCTaskDownloadFileCP(IFTCTaskSessionListener sessionListener, IFTCTaskProgressListener progressListener, string requestType)
        : base(sessionListener, progressListener) {
        _requestType = requestType;

        // Starting at INIT makes the first ProcTask pass create the stream sender before any
        // request goes out.
        SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_INIT);
    }

    public override string ModuleName {
        get {
            // Runtime type name, used as the log tag in every log call here.
            return GetType().Name;
        }
    }
    /// <summary>
    /// Releases the stream sender and decompressor only if they were created, then lets the base
    /// class release its own resources.
    /// </summary>
    public override void Dispose() {
        if (_streamDataSender != null) {
            _streamDataSender.Dispose();
        }
        if (_decompressor != null) {
            _decompressor.Dispose();
        }
        base.Dispose();
    }

    /// <summary>
    /// Entry point for every reply routed to this task: it reads the JSON header, drops replies for
    /// another file ID and dispatches on "request". Any exception, such as bad JSON from Parse or a
    /// missing "fileID" or "request" property from GetProperty, is caught below and becomes
    /// INTERNAL_ERROR.
    /// </summary>
    public override void OnDataReceived(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data) {
        // Replies that arrive after stopping or after the loop has ended are dropped so they
        // cannot move the step.
        if(!IsRunning() || IsStopRunning()) {
            return;
        }

        try {

            if (jsonData == null) {
                throw (new Exception("data is null"));
            }

            
            string resp = Encoding.UTF8.GetString(jsonData);

            CLogger.LOG_DEBUG(ModuleName, "received json:\n{0}", resp);
            using JsonDocument doc = JsonDocument.Parse(resp);
            JsonElement root = doc.RootElement;
            
            //check FileID, if not match then ignore it
            if (root.GetProperty ("fileID").ValueKind != JsonValueKind.String) {
                throw (new Exception ("\"fileID\" not string"));
            }
            string fileID = root.GetProperty ("fileID").GetString();
            // A mismatched file ID is only logged; it changes neither the step nor the error code.
            if (fileID != FileID) {
                CLogger.LOG_ERR (ModuleName, "[" + FileName + "] Got different FileID[" + fileID + "], ignore");
                return;
            }

            if (root.GetProperty ("request").ValueKind != JsonValueKind.String) {
                throw (new Exception ("\"request\" not string"));
            }
            string request = root.GetProperty ("request").GetString();
            if (request == "downloadFile") {
                ProcResponseRequest(root);
            }
            else if (request == "downloadBlock") {
                ProcResponseDownloadBlock(root, dataLen, data);
            }
            else if (request == "closeFile" ||
                     request == "cancelFile") {
            }
            else {
                // Acknowledgements of closeFile and cancelFile fall into the empty branch above;
                // any other request name puts the task in ERROR without setting LastErrorCode.
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] wrong response type [" + request + "]");
                SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
            }
        }
        catch (Exception e) {
            CLogger.LOG_ERR(ModuleName, "failed to parse response data, " + e.Message);

            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
        }
    }

    /// <summary>
    /// Called for a request this task passed to SendData that could not be sent. Only two steps
    /// react: while waiting for the downloadFile reply the task fails, and while waiting for blocks
    /// the failed block is released. Other steps ignore the failure.
    /// </summary>
    public override void OnDataSentFailed(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data) {
        if(!IsRunning() || IsStopRunning()) {
            return;
        }

        if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_WAIT_REQUEST_RESP) {
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
        }
        else if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_WAIT_BLOCKS_RESP) {
            CLogger.LOG_ERR (ModuleName, "[" + FileName + "] failed to Send FTC data");

            // send failed, mark the block invalid so it will be requested again
            try {

                if (jsonData == null) {
                    throw (new Exception("data is null"));
                }

                using JsonDocument doc = JsonDocument.Parse(Encoding.UTF8.GetString(jsonData));
                JsonElement root = doc.RootElement;
                if (root.GetProperty ("request").ValueKind != JsonValueKind.String) {
                    throw (new Exception ("\"request\" not string"));
                }
                string request = root.GetProperty ("request").GetString();
                // The failed packet is parsed again to learn which block it carried; a packet that
                // is not a downloadBlock request is only logged.
                if (request != "downloadBlock") {
                    CLogger.LOG_ERR(ModuleName, "[" + FileName + "] request not match [" + request + "]");
                    
                }
                else {
                    if (root.GetProperty ("blockID").ValueKind != JsonValueKind.String) {
                        throw (new Exception ("\"blockID\" not string"));
                    }
                    int blockID = int.Parse (root.GetProperty ("blockID").GetString());
                    UpdateBlockStatus (blockID, FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);
                    UpdateStatusToListener (FTC_TASK_STATUS.FAILED_BLOCK, blockID);
                }
            }
            catch (Exception e) {
                CLogger.LOG_ERR(ModuleName, "failed to load json data, " + e.Message);
            }

            // Decremented whether or not the packet could be parsed, so the request slot is freed
            // even when the block ID could not be read.
            Interlocked.Decrement(ref _sendRequestCount);
        }
    }

    /// <summary>
    /// Stops the loop, cancels pending requests when the session is gone and waits with Join(1000).
    /// Then, unless the task already reached READYTOREMOVE, it closes the local file and tells the
    /// other side: closeFile if every block had arrived (FINAL), cancelFile otherwise.
    /// </summary>
    public override void StopTask() {
        Stop();
        if (_sessionListener != null && !_sessionListener.IsAvailable()) {
            _sessionListener.CancelRequst (this);
        }
        Join(1000);
        // READYTOREMOVE means ProcCloseFile already ran from the loop, so the close is not
        // repeated.
        if (ProcessStep != TASK_STEP.DOWNLOAD_FILECP_READYTOREMOVE) {
            CloseFile();
            if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_FINAL) {
                ProcCloseFile();
            }
            else {
                ProcCancelFile();
            }
        }
    }

    /// <summary>
    /// Runs one step of the state machine per loop pass. WAIT_REQUEST_RESP and READYTOREMOVE have
    /// no case here: the first is advanced by OnDataReceived and the second ends the loop in Run.
    /// </summary>
    protected override void ProcTask() {
        switch (ProcessStep) {
        case TASK_STEP.DOWNLOAD_FILECP_INIT:        ProcInit();             break;
        case TASK_STEP.DOWNLOAD_FILECP_SEND_REQUEST: ProcSendRequest();     break;
        case TASK_STEP.DOWNLOAD_FILECP_REQUEST_BLOCKS:   ProcRequestBlocks();   break;
        case TASK_STEP.DOWNLOAD_FILECP_WAIT_BLOCKS_RESP: ProcWaitBlockResp();   break;
        // FINAL is entered from ProcWaitBlockResp once every block is VALID.
        case TASK_STEP.DOWNLOAD_FILECP_FINAL:
            CloseFile();
            ProcCloseFile();
            break;
        // ProcTask does not leave ERROR, so ProcessError is called again on every pass until the
        // loop is stopped.
        case TASK_STEP.DOWNLOAD_FILECP_ERROR:
            if (null != _streamDataSender) {
                _streamDataSender.ProcessError(FileID);
            }
            break;
        }
    }

    /// <summary>
    /// Worker loop: runs ProcTask until the task is stopped or reaches READYTOREMOVE, recording
    /// start and end ticks for PrintBenchmark.
    /// </summary>
    protected override void Run() {
        CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Download Run ++");

        _tickStart = Win32.GetTickCount();
        while (IsRunning() && !IsStopRunning()) {

            ProcTask();

            // Only a completed close reaches READYTOREMOVE; ERROR keeps the loop running until
            // StopTask stops it.
            if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_READYTOREMOVE) {
                // Task finish, go to clean up
                _tickEnd = Win32.GetTickCount();

                PrintBenchmark();

                break;
            }

            // 如果在傳送 blocks data 中, 則減少等待時間加速回應
            if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_WAIT_BLOCKS_RESP) {
                // The short pause lets ProcWaitBlockResp refill freed request slots quickly; other
                // steps poll every 100 ms.
                Thread.Sleep (10);
            }
            else {
                Thread.Sleep(100);
            }
        }

        CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Download Run --");
    }

    /// <summary>
    /// Creates the stream sender and advances; if a sender already exists the step is left
    /// unchanged.
    /// </summary>
    private void ProcInit() {
        if (_streamDataSender == null) {
            _streamDataSender = new DragSourceStreamDataSender(FileID);
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_SEND_REQUEST);
        }
    }

    /// <summary>
    /// Builds the downloadFile request (type, fileID, bare file name, optional compression offer,
    /// source folder) and sends it. The step moves to WAIT_REQUEST_RESP only if SendData accepts
    /// it; otherwise the next pass tries again.
    /// </summary>
    private void ProcSendRequest() {
        if (_sessionListener == null || _sessionListener.IsAvailable() != true) {
            CLogger.LOG_ERR (ModuleName, "[" + FileName + "] ProcSendRequest w/o sessionctrl");
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
            return;
        }

        CLogger.LOG_DEBUG (ModuleName, "[" + FileName + "] ProcSendRequest file");
        JsonNode jsonRequest = JsonNode.Parse("{}");
        jsonRequest["request"] = "downloadFile";
        jsonRequest["type"] = _requestType;
        jsonRequest["fileID"] = FileID;

        // Takes the last path segment and skips a trailing backslash so a folder keeps its name.
        // For "C:\a\b.txt" index is 4 and the name is "b.txt"; for "C:\a\sub\" the first hit is
        // the last character (8), the second search finds 4, giving "sub\". With no backslash
        // index is -1 and the whole name is used.
        int index = FileName.LastIndexOf ("\\");
        if (index == (FileName.Length - 1)) {
            index = FileName.LastIndexOf ("\\", index - 1);
        }
        jsonRequest["fileName"] = FileName.Substring (index + 1);
        if (_enableDataCompress) {
            /// tell SRS supported compress type by SRC
            jsonRequest["compressedOption"] = string.Format ("{0}", (uint)ProtocolDefinesFTC.REQUEST_OPTION_COMPRESSED.ZLIB);
        }
        jsonRequest["fullPath"] = SourceFolder;
        string strJsonData = jsonRequest.ToJsonString() ?? "";
        byte[] json = Encoding.UTF8.GetBytes(strJsonData);
        if(_sessionListener.SendData(json.Length, json, 0, null, this)) {
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_WAIT_REQUEST_RESP);
        }
    }

    /// <summary>
    /// Sends the first batch of block requests after the file-info reply.
    /// </summary>
    private void ProcRequestBlocks() {
        if (!_sessionListener.IsAvailable()) {
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
            return;
        }
        
        // Set before anything is sent because a block reply can arrive before this loop finishes,
        // and ProcResponseDownloadBlock rejects replies in any other step; OnDataSentFailed also
        // releases blocks only in this step.
        SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_WAIT_BLOCKS_RESP);

        // Sends at most GetMaxSessionCount requests, stopping early when no block is waiting or a
        // send fails; each accepted send adds one to _sendRequestCount.
        int nMaxSession = _sessionListener.GetMaxSessionCount();
        for (int i = 0; i < nMaxSession; i++) {
            string blockId = "";
            if (GetInvalidBlock(out blockId)) {
                if(PackAndSendDownloadRequest(blockId)) {
                    Interlocked.Increment(ref _sendRequestCount);
                }
                else {
                    break;
                }
            }
            else {
                break;
            }
        }
    }

    /// <summary>
    /// Keeps the requests in flight topped up: each pass sends only as many new block requests as
    /// free slots allow, then moves to FINAL once every block is VALID.
    /// </summary>
    private void ProcWaitBlockResp() {
        if (!_sessionListener.IsAvailable()) {
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
            return;
        }
        
        // Free slots are the session count minus in-flight requests: with 4 sessions and 3
        // outstanding, one request is sent. If the in-flight count reaches or passes the session
        // count the result is zero or negative and nothing is sent.
        int nMaxSession = _sessionListener.GetMaxSessionCount() - _sendRequestCount;
        for (int i = 0; i < nMaxSession; i++) {
            string blockId = "";
            if (GetInvalidBlock(out blockId)) {
                if(PackAndSendDownloadRequest(blockId)) {
                    Interlocked.Increment(ref _sendRequestCount);
                }
                else {
                    break;
                }
            }
            else {
                break;
            }
        }

        // Checked after the refill, and blocks become VALID only once written, so FINAL means
        // every block has been written, not merely requested.
        if (IsAllBlockValid()) {
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_FINAL);
        }
    }

    /// <summary>
    /// Sends closeFile on the main session, then marks the task READYTOREMOVE and reports FINISHED.
    /// Without a session it switches to ERROR instead, so the task is not reported finished.
    /// </summary>
    private void ProcCloseFile() {
        CLogger.LOG_INFO (ModuleName, "[" + FileName + "] Ready to close");

        if (!_sessionListener.IsAvailable()) {
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
        }
        else {
            JsonNode jsonRequest = JsonNode.Parse("{}");
            jsonRequest["request"] = "closeFile";
            jsonRequest["fileID"] = FileID;
            string strJsonData = jsonRequest.ToJsonString();
            byte[] json = Encoding.UTF8.GetBytes(strJsonData);
            _sessionListener.SendCmdToMainSession(json.Length, json);
            
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_READYTOREMOVE);

            UpdateStatusToListener(FTC_TASK_STATUS.FINISHED, 0);
        }
    }

    /// <summary>
    /// Sends cancelFile on the main session; with no session it just returns, leaving the step and
    /// error code as they were.
    /// </summary>
    private void ProcCancelFile() {
        CLogger.LOG_INFO (ModuleName, "[" + FileName + "] Ready to cancel");

        if (!_sessionListener.IsAvailable()) {
            return;
        }

        JsonNode jsonRequest = JsonNode.Parse("{}");
        jsonRequest["request"] = "cancelFile";
        jsonRequest["fileID"] = FileID;
        string strJsonData = jsonRequest.ToJsonString();
        byte[] json = Encoding.UTF8.GetBytes(strJsonData);
        _sessionListener.SendCmdToMainSession(json.Length, json);
    }

    /// <summary>
    /// Handles the downloadFile reply. It checks the step and file ID, stops on an "error" string
    /// from the other side, reads timestamps, size, block size, attributes, the block list and the
    /// accepted compression, then advances to REQUEST_BLOCKS. The do/while(false) lets each check
    /// break out; a break with bResponseError still true ends in INTERNAL_ERROR.
    /// </summary>
    private void ProcResponseRequest(JsonElement root) {
        bool bResponseError = true;

        do {
            if (ProcessStep != TASK_STEP.DOWNLOAD_FILECP_WAIT_REQUEST_RESP) {
                // A repeated reply after block requests have started is ignored without error; in
                // any other step it fails the task.
                if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_REQUEST_BLOCKS ||
                    ProcessStep == TASK_STEP.DOWNLOAD_FILECP_WAIT_BLOCKS_RESP) {
                    CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] already start download [{ProcessStep}]");
                    bResponseError = false;
                }
                else {
                    CLogger.LOG_ERR(ModuleName, "[" + FileName + "] can not handle response request");
                }
                break;
            }

            /// check fileID
            JsonElement fileIDelement;
            if (!root.TryGetProperty ("fileID", out fileIDelement)) {
                CLogger.LOG_ERR (ModuleName, "[" + FileName + "] NULL fileID");
                break;
            }
            if (fileIDelement.ValueKind != JsonValueKind.String || fileIDelement.GetString() != FileID) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileID");
                break;
            }

            /// check error
            JsonElement errorElement;
            if (root.TryGetProperty ("error", out errorElement) && errorElement.ValueKind == JsonValueKind.String) {
                string error = errorElement.GetString();
                if (error != null && error.Length > 0) {
                    CLogger.LOG_ERR (ModuleName, "[" + FileName + "] Got error from SRS, [" + error + "]");
                    SetFTCLastErrorString (error);
                    SetTaskStep (TASK_STEP.DOWNLOAD_FILECP_ERROR);
                    // Clearing the flag keeps INTERNAL_ERROR from being set afterwards; the text
                    // from the other side is kept through SetFTCLastErrorString.
                    bResponseError = false;
                    break;
                }
            }

            /// check create time
            JsonElement createDateElement;
            if (!root.TryGetProperty ("createDate", out createDateElement)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL creationTime");
                break;
            }
            // Timestamps arrive as decimal strings of Windows file times (100 ns ticks since 1601
            // UTC), and DateTime.FromFileTime converts them to local time. A missing or
            // non-numeric value fails the whole reply.
            if (createDateElement.ValueKind != JsonValueKind.String || !long.TryParse(createDateElement.GetString(), out long createDate)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong creationTime");
                break;
            }
            _creationTime = DateTime.FromFileTime(createDate);

            /// check last write time
            JsonElement modifyDateElement;
            if (!root.TryGetProperty ("modifyDate", out modifyDateElement)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL lastWriteTime");
                break;
            }
            if (modifyDateElement.ValueKind != JsonValueKind.String || !long.TryParse(modifyDateElement.GetString(), out long modifyDate)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong lastWriteTime");
                break;
            }
            _lastWriteTime = DateTime.FromFileTime(modifyDate);

            /// check last access time
            JsonElement accessDateElement;
            if (!root.TryGetProperty ("accessDate", out accessDateElement)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL lastAccessTime");
                break;
            }
            if (accessDateElement.ValueKind != JsonValueKind.String || !long.TryParse(accessDateElement.GetString(), out long accessDate)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong lastAccessTime");
                break;
            }
            _lastAccessTime = DateTime.FromFileTime(accessDate);

            /// check file size
            JsonElement fileSizeElement;
            if (!root.TryGetProperty ("fileSize", out fileSizeElement)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL fileSize");
                break;
            }
            // File size and block size are numeric strings too; a missing or unparsable value
            // fails the reply.
            if (fileSizeElement.ValueKind != JsonValueKind.String || !long.TryParse(fileSizeElement.GetString(), out long fileSize)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileSize");
                break;
            }
            _fileSize = fileSize;

            /// check block size
            JsonElement blockSizeElement;
            if (!root.TryGetProperty ("blockSize", out blockSizeElement)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL blockSize");
                break;
            }
            if (blockSizeElement.ValueKind != JsonValueKind.String || !int.TryParse(blockSizeElement.GetString(), out int nBlockSize)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong blockSize");
                break;
            }
            _fileBlockSize = nBlockSize;

            /// calculate total blocks
            if (_fileBlockSize > 0) {
                // Rounds up: fileSize 10000 with blockSize 4096 gives 2 whole blocks plus a
                // remainder of 1808, so 3 blocks. A block size of 0 or less leaves _fileBlocks
                // untouched.
                _fileBlocks = (int)(_fileSize / _fileBlockSize);
                if ((_fileSize % _fileBlockSize) > 0) {
                    _fileBlocks++;
                }
            }

            /// get file attributes
            // must get file attributes, or file will be hidden
            if (root.TryGetProperty("attribute", out JsonElement attrElement)) {
                // The attribute may arrive as a number or as a numeric string. The string form is
                // logged and parsed, and a failed parse keeps the current _fileAttributes; an
                // absent attribute is skipped entirely.
                if (attrElement.ValueKind != JsonValueKind.Number) {
                    CLogger.LOG_ERR(ModuleName, "[{0}] d/l attribute format:{1}", FileName, attrElement.ValueKind);
                    if (UInt32.TryParse(attrElement.GetString(), out uint result)) {
                        _fileAttributes = (FileAttributes)result;
                    }
                } else {
                    _fileAttributes = (FileAttributes)attrElement.GetUInt32();
                }
            }

            /// get blocks
            JsonElement blocksElement;
            // Each entry needs an "id" that parses as an int and a string "md5"; malformed entries
            // are logged and skipped, so the table can hold fewer entries than _fileBlocks. The
            // parsed int is the key and the original string is kept as BlockID.
            if(root.TryGetProperty("blocks", out blocksElement) && blocksElement.ValueKind == JsonValueKind.Array) {
                for (int i = 0; i < blocksElement.GetArrayLength(); i++) {
                    JsonElement block = blocksElement[i];
                    JsonElement idElement;
                    if (!block.TryGetProperty ("id", out idElement) || idElement.ValueKind != JsonValueKind.String || !int.TryParse(idElement.GetString(), out int id)) {
                        CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks info");
                        continue;
                    }

                    JsonElement md5Element;
                    if (!block.TryGetProperty ("md5", out md5Element) || md5Element.ValueKind != JsonValueKind.String) {
                        CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks info");
                        continue;
                    }

                    FTCBlockInfo info = new FTCBlockInfo();
                    info.BlockID = idElement.GetString();
                    info.BlockMD5 = md5Element.GetString();
                    _fileBlocksInfo.Add(id, info);
                }
            }

            JsonElement compOption;
            // Compression is switched on only when the reply names ZLIB, and then the scratch
            // buffer is sized to one block. Any other value, a non-numeric one or a missing option
            // is only logged; each block still states its own compressedType.
            if(root.TryGetProperty("compressedOption", out compOption) && compOption.ValueKind == JsonValueKind.String) {
                if(int.TryParse(compOption.GetString(), out int compResp)) {
                    if(compResp == (int)ProtocolDefinesFTC.REQUEST_OPTION_COMPRESSED.ZLIB) {
                        _compressType = FTC_COMPRESS_TYPE.ZLIB;
                        // alloc compress out buffer & decompressed result buffer on same memory block, because of performance issue
                        // the developer need check the decompressed data length before copy it.
                        if(!PrepareDecompressDataBuffer(_fileBlockSize)) {
                            CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Failed to allocate uncompress data buffer");
                            break;
                        }
                    } 
                    else {
                        CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
                    }

                    CLogger.LOG_INFO(ModuleName, $"SRS supported compressed type[{compResp}], SRC used [{_compressType}]");
                }
                else {
                    CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
                }
            }
            else {
                CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
            }

            // The step is checked again because it may have changed since the first check while
            // the reply was parsed; in that case the reply is only logged.
            if (ProcessStep == TASK_STEP.DOWNLOAD_FILECP_WAIT_REQUEST_RESP) {
                // The listener learns the size, block size and number of usable block entries
                // before any block is requested.
                UpdateFileBlockInfoToListener(_fileSize, _fileBlockSize, _fileBlocksInfo.Count);
                SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_REQUEST_BLOCKS);
            }
            else {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] Wrong step [{ProcessStep}]");
            }

            bResponseError = false;
        } while (false);

        if (bResponseError) {
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
        }
    }

    /// <summary>
    /// Handles one downloadBlock reply. It validates the reply, inflates the payload if the block
    /// says it is compressed, compares its MD5 with the one in the reply, then writes it through
    /// the stream sender and marks the block VALID. A checksum or write failure marks the block
    /// INVALID and sets ERROR; a malformed reply breaks out to INTERNAL_ERROR.
    /// </summary>
    private void ProcResponseDownloadBlock(JsonElement root, int dataLen, byte[] data) {
        /// whether response error
        bool bResponseError = true;

        do {
            // A reply with no payload counts as malformed, not as an empty block.
            if (dataLen <= 0 || data == null || data.Length == 0) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong parameter");
                break;
            }
            if (ProcessStep != TASK_STEP.DOWNLOAD_FILECP_WAIT_BLOCKS_RESP) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] can not handle response download block");
                break;
            }

            if (_streamDataSender == null) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] can not get data sender");
                break;
            }

            /// check fileID
            JsonElement fileIDelement;
            if (!root.TryGetProperty ("fileID", out fileIDelement)) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL fileID");
                break;
            }
            if (fileIDelement.ValueKind != JsonValueKind.String || fileIDelement.GetString() != FileID) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileID");
                break;
            }

            /// get error
            JsonElement errorElement;
            if (root.TryGetProperty ("error", out errorElement) && errorElement.ValueKind == JsonValueKind.String) {
                string error = errorElement.GetString();
                if (error != null && error.Length > 0) {
                    CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Got error from SRS download block, [" + error + "]");
                    SetFTCLastErrorString(error);
                    SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
                    bResponseError = false;
                    break;
                }
            }

            /// get block ID
            JsonElement blockIDelement;
            if (!root.TryGetProperty ("blockID", out blockIDelement) || blockIDelement.ValueKind != JsonValueKind.String || !int.TryParse(blockIDelement.GetString(), out int blockID)) {
                CLogger.LOG_ERR (ModuleName, "[" + FileName + "] Wrong block ID");
                break;
            }

            /// md5
            JsonElement md5Element;
            if (!root.TryGetProperty ("md5", out md5Element) || md5Element.ValueKind != JsonValueKind.String) {
                CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks MD5");
                break;
            }
            string blockMd5 = md5Element.GetString();

            /// compress
            int nCompressType = 0;
            JsonElement compressTypeElement;
            if (root.TryGetProperty ("compressedType", out compressTypeElement) && 
                compressTypeElement.ValueKind == JsonValueKind.String) {
                // A missing or unparsable compressedType leaves nCompressType at 0.
                int.TryParse(compressTypeElement.GetString(), out nCompressType);
            }

            CLogger.LOG_DEBUG(ModuleName, $"[{FileName}][{FileID}] Got block[{blockID}], MD5[{blockMd5}], CompressedType[{nCompressType}]");
            // Payloads above 10 MiB (10,485,760 bytes) are refused before hashing or inflating.
            if (dataLen > (10 * 1024 * 1024)) {
                CLogger.LOG_ERR(ModuleName, "[{0}] Block data size [{1}] over limit", FileName, dataLen);
                break;
            }

            string selfMd5 = "";

            byte[] decompressedData = null;
            bool isDecompressed = false;

            if (nCompressType != (int) ProtocolDefinesFTC.REQUEST_OPTION_COMPRESSED.NONE) {
                // Only ZLIB is accepted; another type, or a decompressor that could not be
                // created, fails the block with INTERNAL_ERROR.
                if (!SetDataDecompressedType(nCompressType)) {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] download block [{blockID}], can not handle uncompress data A");
                    break;
                }
                if (_decompressor == null) {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] download block [{blockID}], can not handle uncompress data B");
                    break;
                }
                CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] block[{blockID}] start to decompress data, compress data size: {data.Length}");
                if (!_decompressor.DecompressData(data, 0, data.Length, out decompressedData) || decompressedData == null) {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] download block [{blockID}], uncompress data failed");
                    break;
                }
                CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] block[{blockID}] finish decompress data, decompress data size: {decompressedData.Length}");
                // The inflated size must fit the buffer sized to the negotiated block size. If
                // compression was never negotiated the buffer is null, so any compressed block is
                // refused.
                if (_decompressData == null || decompressedData.Length > _decompressData.Length) {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] download block [{blockID}], uncompress data size [{decompressedData.Length}] over block size");
                    break;
                }
                Array.Copy(decompressedData, _decompressData, decompressedData.Length);
                // The hash is taken over the inflated bytes, so it matches only when the reply's
                // md5 describes the uncompressed block content.
                selfMd5 = GetMD5(decompressedData, decompressedData.Length);
                isDecompressed = true;
                CLogger.LOG_DEBUG(ModuleName, $"[{FileName}] block[{blockID}] nDataLen:{dataLen} nUnCompressResultSize:{decompressedData.Length} MD5:[{selfMd5}]");
            }
            else {
                // check valid data & md5
                selfMd5 = GetMD5(data, dataLen);
            }

            CLogger.LOG_DEBUG (ModuleName, $"[{FileName}][{FileID}] block[{blockID}], self MD5[{selfMd5}]");
            // A block ID not in the table ends handling with no status change, no step change and
            // no error code.
            if (!IsBlockExist(blockID)) {
                return;
            }
            // A checksum mismatch stops the whole task with MD5_NOT_MATCH instead of requesting
            // the block again.
            if (selfMd5 != blockMd5) {
                CLogger.LOG_ERR(ModuleName, $"[{FileName}] Wrong block md5, block:[{blockID}]");
                UpdateBlockStatus(blockID, FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);

                LastErrorCode = FTC_ERROR_CODE.MD5_NOT_MATCH;
                SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
                bResponseError = false;
                Interlocked.Decrement(ref _sendRequestCount);

                break;
            } 
            else {
                // The header tells the sender where the block goes: its index, total blocks, block
                // size and file length, plus the real payload length, which is the inflated length
                // when the block was compressed.
                DragDataHeader header = new DragDataHeader();
                header.CurrentBlock = blockID;
                header.TotalBlocks = this._fileBlocks;
                header.BlockSize = this._fileBlockSize;
                header.TotalFileLen = this._fileSize;
                if (isDecompressed) {
                    header.DataLen = decompressedData.Length;
                }
                else {
                    header.DataLen = dataLen;
                }

                bool success = false;
                int retryCount = 0;
                // Writes repeat every 100 ms while the task runs: the first try plus up to 100
                // retries, about 10 s of waiting, before giving up. Stopping the task ends the
                // loop with success still false.
                while (IsRunning() && !IsStopRunning()) {
                    bool written = false;
                    if (isDecompressed) {
                        written = this._streamDataSender.SendData (this.FileID, header, decompressedData);
                    }
                    else {
                        written = this._streamDataSender.SendData (this.FileID, header, data);
                    }
                    
                    if (written) {
                        success = true;
                        break;
                    }

                    if (retryCount++ >= 100) {
                        CLogger.LOG_ERR(ModuleName, $"[{FileName}] Write block [{blockID}] into mapping file failed, open mapping");
                        break;
                    }
                    Thread.Sleep(100);
                }

                if (success) {
                    // The block turns VALID only after the sender accepted it, so IsAllBlockValid
                    // in ProcWaitBlockResp counts written blocks; the decrement frees a request
                    // slot.
                    UpdateBlockStatus (blockID, FTCBlockInfo.BLOCK_STATUS.VALID, true, dataLen);
                    Interlocked.Decrement(ref _sendRequestCount);
                } 
                else {
                    CLogger.LOG_ERR(ModuleName, $"[{FileName}] Write mapping file error, block:[{blockID}]");
                    UpdateBlockStatus(blockID, FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);
                    LastErrorCode = FTC_ERROR_CODE.MD5_NOT_MATCH;
                    SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
                    bResponseError = false;
                    Interlocked.Decrement(ref _sendRequestCount);
                }
            }

            // Reached after either branch above; both already set the step themselves, so no
            // INTERNAL_ERROR is added.
            bResponseError = false;
        } while (false);

        if (bResponseError) {
            LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
            SetTaskStep(TASK_STEP.DOWNLOAD_FILECP_ERROR);
        }
    }

    /// <summary>
    /// Sends one downloadBlock request and returns whether SendData took it; false tells the
    /// callers to stop sending for this pass. blockID is the string form from the block table and
    /// is parsed back to an int for the status updates.
    /// </summary>
    private bool PackAndSendDownloadRequest(string blockID) {
        if (!_sessionListener.IsAvailable()) {
            return false;
        }

        JsonNode jsonRequest = JsonNode.Parse("{}");
        jsonRequest["request"] = "downloadBlock";
        jsonRequest["fileID"] = FileID;
        jsonRequest["blockID"] = blockID;
        string strJsonData = jsonRequest.ToJsonString();
        CLogger.LOG_DEBUG (ModuleName, "pack & send dl req:{0}", strJsonData);
        byte[] json = Encoding.UTF8.GetBytes(strJsonData);
        // Checked after the packet is built, so a stop requested in the meantime still prevents
        // the send.
        if (IsStopRunning()) {
            CLogger.LOG_ERR (ModuleName, "[" + FileName + "] Skip to send FTC data BlockID[" + blockID + "] due to thread aborted..");
            return false;
        }
        // Marked SENDING before the send, so an answer that comes before SendData returns is not
        // overwritten.
        UpdateBlockStatus (int.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.SENDING, false, 0);
        if(_sessionListener.SendData (json.Length, json, 0, null, this)) {
            CLogger.LOG_DEBUG (ModuleName, "[" + FileName + "][" + FileID + "] Send block[" + blockID + "]");
            return true;
        }

        // A refused send puts the block back to INVALID so a later pass can pick it again; the
        // counter is untouched because callers only increment on success.
        UpdateBlockStatus (int.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.INVALID, false, 0);
        return false;
    }

    /// <summary>
    /// Makes sure _decompressor matches the requested type. Only ZLIB maps to a decompressor, and
    /// any other type returns false without touching the current one; a decompressor of the same
    /// type is kept, and one of a different type is disposed and replaced.
    /// </summary>
    private bool SetDataDecompressedType(int type) {
        bool bRet = false;
        FTC_COMPRESS_TYPE newType = FTC_COMPRESS_TYPE.UNSUPPORT;
        bool needNewData = false;
        if ((int)ProtocolDefinesFTC.REQUEST_OPTION_COMPRESSED.ZLIB == type) {
            newType = FTC_COMPRESS_TYPE.ZLIB;
        } else {
            CLogger.LOG_ERR(ModuleName, $"Unsupported decompress type:[{type}]");
            return bRet;
        }

        if (_decompressor == null || _decompressor.CompressionType != newType) {
            needNewData = true;
        }
        if (needNewData) {
            if (_decompressor != null) {
                _decompressor.Dispose();
                _decompressor = null;
            }
            if (FTC_COMPRESS_TYPE.ZLIB == newType) {
                _decompressor = new FTCDataCompressZlib();
            }
            if (_decompressor == null) {
                return bRet;
            }
        }
        bRet = true;
        return bRet;
    }

    /// <summary>
    /// Grows the buffer only when the new block size is larger, so a 65536-byte buffer is kept for
    /// a later block size of 32768. Growing allocates a new array, so earlier contents are not
    /// carried over.
    /// </summary>
    private bool PrepareDecompressDataBuffer(int bufferSize) {
        if (_decompressData == null || bufferSize > _decompressData.Length) {
            _decompressData = new byte[bufferSize];
        }
        return _decompressData != null;
    }
}
}
