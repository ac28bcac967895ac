/*
 * Contracts between file-transfer sessions and their surroundings. IFTCSessionInfoProvider answers
 * requests for session or connection info. IFTCSessionDataListener receives JSON-plus-data pairs
 * and send failures. IFTCTaskSessionListener lets a task send data, cancel requests tied to an
 * owner object, and reach the main session. IFTCTaskProgressListener and IFTCProgressUIRenderer
 * report progress and status.
 */
using System;
using solmetix.Common;

namespace solmetix.Sessions.FTC
{
    public interface IFTCSessionInfoProvider
    {
        public enum REQUEST_TYPE
        {
            NEW_RELAY_SESSION = 0,
            CMD = 1,
            /// <summary>
            /// Shares value 0 with NEW_RELAY_SESSION, so the two are indistinguishable once passed
            /// in.
            /// </summary>
            CONNECT_INFO_FOR_FILE = NEW_RELAY_SESSION,
        }
        ERROR_RESULT OnFTCSessionInfoRequest(REQUEST_TYPE req, byte[] reqInfo, int regInfoSize);
        /// <summary>
        /// This overload fills a ConnectInfo through ref instead of taking request bytes.
        /// </summary>
        ERROR_RESULT OnFTCSessionInfoRequest(REQUEST_TYPE req, ref ConnectInfo info);
    }

    public interface IFTCSessionDataListener
    {
        /// <summary>
        /// Each message comes as two buffers, a JSON part and a data part, with each buffer's
        /// length passed separately.
        /// </summary>
        bool OnFTCDataReceived(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data);
        void OnFTCDataSentFailed(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data);
    }

    // FTC task session callback
    internal interface IFTCSessionBenchmarkListener
    {
        bool OnSendPing(uint tick, uint latency);
    }

    /// <summary>
    /// Kind of a transfer record (IFTCTaskProgressListener.OnFTCAddRecord).
    /// </summary>
    public enum FileStatusType
    {
        start,
        complete,
        fail,
        cancel
    }

    public interface IFTCTaskProgressListener
    {
        void OnFTCUpdateBlockInfo(long fileSize, int blockSize, int blocks);
        void OnFTCUpdateTaskStatus(FTC_TASK_STATUS status, int extInfo);
        void OnFTCAddRecord(bool isUpload, FileStatusType type, string fileName);
    }

    // FTC session callback
    public interface IFTCTaskSessionListener
    {
        bool IsAvailable();
        void CancelRequst(Object dataOwner);
        int GetMaxSessionCount();
        /// <summary>
        /// dataOwner is the same kind of object CancelRequst takes, so sends can be cancelled per
        /// owner.
        /// </summary>
        bool SendData(int jsonLen, byte[] json, int dataLen, byte[] data, Object dataOwner);
        void SendCmdToMainSession(int jsonLen, byte[] json);
    }

    // File transfer Left/Right view rendering
    public interface IFTCProgressUIRenderer
    {
        void UpdateProgress(int block);

        void UpdateTotalItems(int fileCount, int dirCount, int totalBlocks);

        void UpdateTransferSpeed(FileTransferStatus ftStatus, int filesTransferred, string path, bool isDownload);

        void UpdateSpeedMessage(string msg);
        void UpdateStatusMessage(string msg);
    }

}
