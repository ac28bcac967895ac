/*
 * Shared vocabulary for file-transfer messages. FTCDef holds the JSON key names and the request
 * and type values carried in those messages. FTC_TASK_TYPE names each kind of transfer, and
 * TASK_STEP numbers the steps of each transfer flow. Upload, FileCP upload, download and FileCP
 * download steps start at their own hundred (100, 200, 300, 400), so the flows' step values never
 * overlap.
 */
namespace solmetix.Sessions.FTC
{
    public static class FTCDef
    {
        // request type
        public const string JSON_TAG_FTC_REQUEST = "request";
        public const string JSON_TAG_FTC_FILEID = "fileID";
        public const string JSON_TAG_FTC_FILENAME = "fileName";
        public const string JSON_TAG_FTC_FULLPATH = "fullPath";
        /// <summary>
        /// "srcPath" and "srsPath" differ by one letter; each constant maps to its own key.
        /// </summary>
        public const string JSON_TAG_FTC_SRC_PATH = "srcPath";
        public const string JSON_TAG_FTC_SRS_PATH = "srsPath";
        public const string JSON_TAG_FTC_TYPE = "type";
        public const string JSON_TAG_FTC_ERROR = "error";

        public const string JSON_TAG_FTC_CREATE_DATE = "createDate";
        public const string JSON_TAG_FTC_MODIFY_DATE = "modifyDate";
        public const string JSON_TAG_FTC_ACCESS_DATE = "accessDate";
        public const string JSON_TAG_FTC_FILE_SIZE = "fileSize";
        public const string JSON_TAG_FTC_FILE_ATTR = "attribute";

        public const string JSON_TAG_FTC_BLOCK_SIZE = "blockSize";
        public const string JSON_TAG_FTC_BLOCKS = "blocks";
        public const string JSON_TAG_FTC_BLOCKS_ID = "id";
        public const string JSON_TAG_FTC_BLOCKS_MD5 = "md5";

        public const string JSON_TAG_FTC_BLOCKID = "blockID";
        public const string JSON_TAG_FTC_COMPRESSED_OPTION = "compressedOption";
        public const string JSON_TAG_FTC_COMPRESSED_TYPE = "compressedType";

        // value string
        public const string JSON_VAL_FTC_REQUEST_DOWNLOAD = "downloadFile";
        public const string JSON_VAL_FTC_REQUEST_DOWNLOAD_BLOCK = "downloadBlock";
        public const string JSON_VAL_FTC_REQUEST_CLOSE_FILE = "closeFile";
        public const string JSON_VAL_FTC_REQUEST_CANCEL_FILE = "cancelFile";

        public const string JSON_VAL_FTC_REQUEST_UPLOAD = "uploadFile";
        public const string JSON_VAL_FTC_REQUEST_UPLOAD_BLOCK = "uploadBlock";
        public const string JSON_VAL_FTC_REQUEST_UPLOAD_BLOCK_ACK = "uploadBlockAck";

        public const string JSON_VAL_FTC_REQUEST_TYPE_FILECP    = "fileCP";
        public const string JSON_VAL_FTC_REQUEST_TYPE_FILEDRAG  = "fileDrag";
        public const string JSON_VAL_FTC_REQUEST_TYPE_CANCEL    = "cancel";

        public const string JSON_TLV_FILE_REQUEST_CAMERA_INIT   = "cameraInit";
        public const string JSON_TLV_FILE_REQUEST_CAMERA_DATA   = "cameraData";
        public const string JSON_TLV_FILE_REQUEST_CAMERA_ACK    = "cameraAck";

        public const string JSON_TLV_FILE_VALUE_CAMERA_WIDTH      = "width";
        public const string JSON_TLV_FILE_VALUE_CAMERA_HEIGHT     = "height";
        public const string JSON_TLV_FILE_VALUE_CAMERA_FPS        = "FPS";
        public const string JSON_TLV_FILE_VALUE_CAMERA_TIMESTAMP  = "timeStamp";
    }

    public enum FTC_TASK_TYPE
    {
        DOWNLOAD = 0,
        UPLOAD = 1,
        UPLOAD_FILECP   = 2,
        DOWNLOAD_FILECP = 3,
        UPLOAD_FILEDRAG = 4,
        DOWNLOAD_FILEDRAG = 5,
        // The other version's names for the plain download and upload.
        FTC_TASK_DOWNLOAD = DOWNLOAD,
        FTC_TASK_UPLOAD = UPLOAD,
        DOWNLOAD_FILEBASIC = DOWNLOAD,
    }

    public enum TASK_STEP
    {
        /// <summary>
        /// 0 lies outside every flow's hundred, so a step of 0 belongs to no flow.
        /// </summary>
        UNKNOWN = 0,

        // Upload
        UPLOAD_INIT = 100,
        UPLOAD_SEND_REQUEST,
        UPLOAD_WAIT_REQUEST_RESP,
        UPLOAD_UPLOAD_BLOCKS,
        UPLOAD_WAIT_UPLOAD_BLOCKS_RESP,
        UPLOAD_CLOSE_FILE,

        UPLOAD_ERROR,
        UPLOAD_READYTOREMOVE,


        // Upload - FileCP
        UPLOAD_FILECP_INIT = 200,
        UPLOAD_FILECP_SEND_REQUEST,
        UPLOAD_FILECP_WAIT_REQUEST_RESP,
        UPLOAD_FILECP_UPLOAD_BLOCKS,
        UPLOAD_FILECP_WAIT_UPLOAD_BLOCKS_RESP,
        UPLOAD_FILECP_CLOSE_FILE,

        UPLOAD_FILECP_ERROR,
        UPLOAD_FILECP_READYTOREMOVE,

        // DownLoad
        DOWNLOAD_INIT   = 300,
        DOWNLOAD_SEND_REQUEST,
        DOWNLOAD_WAIT_REQUEST_RESP, // wait Read Resp
        /// <summary>
        /// Only plain download has this step, so later download steps sit one higher than their
        /// FileCP counterparts' offsets. For example, DOWNLOAD_ERROR is 307 while
        /// DOWNLOAD_FILECP_ERROR is 406, so adding 100 does not map between these flows.
        /// </summary>
        DOWNLOAD_CREATEEMPTYFILE,
        DOWNLOAD_REQUEST_BLOCKS,
        DOWNLOAD_WAIT_BLOCKS_RESP,
        DOWNLOAD_FINAL,

        DOWNLOAD_ERROR,
        DOWNLOAD_READYTOREMOVE,

        // DownLoad - FileCP
        DOWNLOAD_FILECP_INIT = 400,  //init
        DOWNLOAD_FILECP_SEND_REQUEST,
        DOWNLOAD_FILECP_WAIT_REQUEST_RESP, // + wait Read Resp
        DOWNLOAD_FILECP_REQUEST_BLOCKS,
        DOWNLOAD_FILECP_WAIT_BLOCKS_RESP,
        DOWNLOAD_FILECP_FINAL,
        DOWNLOAD_FILECP_ERROR,
        DOWNLOAD_FILECP_READYTOREMOVE,

        // The other version's name for a task not started.
        PREPARE = UNKNOWN,
    }
}
