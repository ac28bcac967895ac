using System.Threading.Tasks;

namespace solmetix.Sessions.FTC 
{
    // Task result via JSON
    public enum FTC_ERROR_CODE
    {
        /// <summary>
        /// Values are explicit. Keep each existing number fixed.
        /// </summary>
        SUCCESS = 0,
        INTERNAL_ERROR = 1,
        MD5_NOT_MATCH = 2,
        TEXT = 3,
        DOWNLOAD_RENAME_FILE_FAIL = 4,
        DOWNLOAD_CREATE_FILE_FAIL = 5,
        DOWNLOAD_WRITE_FILE_FAIL = 6,
        UPLOAD_READ_FILE_FAIL = 7,
    }

    public enum FTC_COMPRESS_TYPE
    {
        /// <summary>
        /// Zero is UNSUPPORT, so an unset compression type reads as UNSUPPORT.
        /// </summary>
        UNSUPPORT = 0,
        ZLIB = 1
    }

    // Task status via Call back
    public enum FTC_TASK_STATUS
    {
        START = 0,
        TRASNFERING, 
        FINISHED,
        FAILED_BLOCK,
        ERROR,
        ABORTED,
        // The other version's names for a block done: each comes with the running block count,
        // as TRASNFERING does.
        TRANSFERRING = TRASNFERING,
        SUCCESS = TRASNFERING,
        PROGRESSING = TRASNFERING,
    }

}
