using System;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Message types of the legacy file manager channel (DataPacket.Header.FMT; the 0x80 bit marks a
    /// response). The values are DataChannel's FMT_* constants for the same requests.
    /// </summary>
    public enum FileTransferMsgType : byte
    {
        FMT_WRITE_FILE = 0x00,                  // DataChannel.FMT_SERVER_REQUEST: the server writes a file to us
        FMT_CLIENT_REQUEST = 0x01,              // DataChannel.FMT_CLIENT_REQUEST: we read a file from the server
        FMT_CLIENT_REQUEST_SHARES = 0x11,       // DataChannel.FMT_REQUEST_ROOT
        FMT_CLIENT_REQUEST_LIST = 0x12,         // DataChannel.FMT_REQUEST_INFO
        FMT_CLIENT_REQUEST_SEARCH = 0x13,       // DataChannel.FMT_REQUEST_SEARCH
        FMT_CLIENT_REQUEST_COMMAND = 0x14,      // DataChannel.FMT_REQUEST_FILEOP
        FMT_CLIENT_REQUEST_CHANGPATH = 0x15,    // DataChannel.FMT_REQUEST_PATHCHG
        FMT_CLIENT_REQ_FILE_PUSH_INFO = 0x16,   // DataChannel.FMT_REQUEST_PUSHINFO
        FMT_CLIENT_REQUEST_RESPONSE = 0x80,     // DataChannel.FMT_CLIENT_RESPONSE
    }

    // The enums below cross to the streamer and their values can't be read from the tree: each holds
    // its callers' names in the order declared here.

    /// <summary>
    /// Kind of the data file a list response arrives in.
    /// </summary>
    public enum FILE_INFO_TYPE : byte
    {
        DATA,
        FILE,
        FOLDER,
        SEARCH,
        ICON,
    }

    /// <summary>
    /// FMRequestInfo.RequestType of a list request.
    /// </summary>
    public enum REQUEST_TYPE : byte
    {
        LIST_FILE,
        LIST_CLOUD_FILE,
    }

    /// <summary>
    /// FMRequestFileCmd.CmdType of a file command.
    /// </summary>
    public enum Types : ushort
    {
        FLAG_DELETE_FILE = 1,
        FLAG_DCMD_DELETE_FILE_MULTI,
        FLAG_DCMD_CREATE_FOLDER,
        FLAG_DCMD_REQUEST_READ_FILE,
        FLAG_DCMD_REQUEST_WRITE_FILE,
    }

    /// <summary>
    /// FMRequestFileCmd.ForcedCmd bits.
    /// </summary>
    [Flags]
    public enum FMCreateFolderTypes : byte
    {
        FLAG_DCMD_FORCED_CMD_HIDDEN = 0x0001,
        FLAG_DCMD_ALLOW_OVERWRITE = 0x0002,
    }

    /// <summary>
    /// Transaction result (Header.Trans) of a file command.
    /// </summary>
    public enum FMCommonError : ushort
    {
        OPERATION_SUCCESS,
        OPERATION_FAILED,
        OPERATION_ERRO_PARAM,
        OPERATION_HAD_FOLDER,
        OPERATION_IO_ERROR,
        OPERATION_IN_USED,
    }

    /// <summary>
    /// Header.Trans of a list response that carries only the listed path (0xFFFB is "no path").
    /// </summary>
    public enum FMErrorType : ushort
    {
        FM_ERR_INFO_MINUS = 0xFFFC,
    }

    public enum FMChangePathType : ushort
    {
        FLAG_DCMD_RESLUT_OK,
    }

    public enum ControlTypes : ushort
    {
        FLAG_CTRL_TYPE_FILE_CANCEL = 1,
    }

    public enum FileManagerSubType : byte
    {
        FILEMANAGER_SUBTYPE_JUNCTION = 0xFF,
    }

    /// <summary>
    /// Device kind of the server the file manager talks to; the listed ones use '/' paths, any other
    /// value (0 included) is a Windows server.
    /// </summary>
    public enum CONNECTION_DEVICE_TYPE : ushort
    {
        CONNECTION_DEVICE_TYPE_FREEBSD = 1,
        CONNECTION_DEVICE_TYPE_LIMUX,
        CONNECTION_DEVICE_TYPE_MAC,
        CONNECTION_DEVICE_TYPE_OPENBSD,
        CONNECTION_DEVICE_TYPE_SOLARIS,
        CONNECTION_DEVICE_TYPE_IOS,
        CONNECTION_DEVICE_TYPE_ANDROID,
    }
}
