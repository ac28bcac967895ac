using System;
using System.Runtime.InteropServices;

namespace solmetix.JalbeLio
{
    /// <summary>
    /// Results of JalbeLioCtrl.dll. The values cross into the native module and can't be read
    /// from the tree: success is 0 under every name the callers compare with, and the errors are
    /// the callers' names in the order first met, counting down from -1.
    /// </summary>
    public enum RESULT
    {
        OK = 0,
        SUCCESS = OK,
        SUCCESSED = OK,
        RESULT_OK = OK,
        RESULT_SUCCESS = OK,
        E_OK = OK,
        ERROR_SUCCESS = OK,

        ERROR = -1,
        ERROR_DLL = -2,
        ERROR_INITIALIZED = -3,
        ERROR_NOT_INIT = -4,
        ERROR_INIT = -5,
        ERROR_CONNECT = -6,
        ERROR_SEND = -7,
        ERROR_RECV = -8,
        ERROR_SOCKET_SHUTDOWN = -9,
    }

    /// <summary>
    /// TLV channel types of the transport (2 bytes in the TLV header). The values cross into the
    /// native module: only CMD_S2C 0x26 and DATA_S2C 0x28 are read from the tree (JalbeLioMgr);
    /// the rest are the callers' names in the order first met.
    /// </summary>
    public enum TLV_TYPE : ushort
    {
        NONE,
        IRISMSG,
        CONTROL,
        VIDEO1,
        AUDIO,
        CMD_C2S,
        CMD_S2C = 0x26,
        DATA_C2S,
        DATA_S2C = 0x28,
        FILE,
        MIC,
        VOICE,
        STYLUS,
        AUDIO2,
        CLIPBOARD2,
        FTC,
        FIDO,
        CMD_CH,
        FTC_CH,
        VIDEO2,
        AUDIO_SAMPLE,
        AUDIO2_HEADER,
        AUDIO_SAMPLE_REV,
        FILE_HEADER,
        AU,
        CB2,
        TEXT2,
        FIRMWARE_XFER,
        CHAT,
        TITLE,
        IMAGE,
        DESK,
        CLIPBOARD,
        FTP_FILE_EVENT,
        FTP_FILE_DATA,
        FTP_FILE_BUFFER,
        REMOTE_OP,
        TLV_TYPE_MICROPHONE,
        TLV_TYPE_VOICE_CHAT,
        VIDEO,
        SR_Packet,
    }

    /// <summary>
    /// Connection kinds the module reports once connected. Values can't be read from the tree:
    /// the callers' names in the order first met.
    /// </summary>
    public enum CONN_TYPE
    {
        UNKNOWN,
        NONE,
        TCP_LAN,
        TCP_SSL_LAN,
        TCP_SSL_LAN_WEBSOCKET,
        TCP_RELAY_BRIDGE,
        TCP_RELAY_TUNNEL,
        TCP_RELAY_WEBSOCKET,
        UDP_TURN,
        UDP_STUN,
        UDP_DIRECT,
        UDP_DISCONNECTED,
        UDP_SERVER,
        UDP_UNKNOWN,
        RAWTCP_CLIENT,
    }

    /// <summary>
    /// How a TCP connection is set up. Values can't be read from the tree (callers' order).
    /// </summary>
    public enum CONN_MODE
    {
        NONE,
        LAN,
        P2P,
        RELAY,
        RELAY_WEBSOCKET,
        RELAY_RAWTCP,
        PEER_SSL,
        PEER_RAWTCP,
    }

    /// <summary>
    /// Why the module dropped a connection. Values can't be read from the tree (callers' names).
    /// </summary>
    public enum REASON
    {
        UDP_DISCONNECT,
    }

    /// <summary>
    /// Log levels of the native log callback; values can't be read from the tree (callers' order).
    /// </summary>
    public enum LOG_LEVEL
    {
        DEBUG,
        INFO,
        ERROR,
    }

    /// <summary>
    /// Process-wide settings handed to the module once per connection object.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class EnvParam
    {
        public bool EnableFIPS;
        public bool EnableTls13;
        public bool EnableIPv6;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    /// <summary>
    /// Describes one symmetric cipher, e.g. "AES-256-ECB"; Key holds KeyLen characters.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class EvpCipherParam
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public string Algorithm = string.Empty;
        public bool Encrypt;
        public bool ZeroPadding;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string Key = string.Empty;
        public uint KeyLen;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    /// <summary>
    /// Data channel packet formats JalbeLioMgr sends with (DataPacketHeader.FMT): DT_DATAPACKET is
    /// DataChannel.FMT_CLIENT_AUTOPUSH and DT_COMMAND DataChannel.FMT_CLIENT_COMMAND, as the
    /// callers' literal 3 and 5 show; DT_DATAPACKET_MNG's value is not in the tree.
    /// </summary>
    public enum DataPacketType : byte
    {
        DT_DATAPACKET = 0x03,
        DT_COMMAND = 0x05,
        DT_DATAPACKET_MNG,
    }

    /// <summary>
    /// Data channel payload kinds sent by SessionCtrl; the value is not in the tree.
    /// </summary>
    public enum DATA_TYPE
    {
        DATA_R_CMD,
    }

    /// <summary>
    /// Results of the data channel's receive handling as JalbeLioMgr reads them. ALLCLEAR and
    /// FILE_PATPKT_COMPLETE are DataChannel.RHS_SUCCESS and RHS_NEWFILENOTIFY; the other values are
    /// not in the tree and are kept clear of the RHS_* codes (callers' order).
    /// </summary>
    public enum eErrorCodeForReceive
    {
        eERR_ALLCLEAR = 0,
        eERR_FILE_PATPKT_COMPLETE = 1,
        eERR_INVALID_OBJECT = -100,
        eERR_FILE_PATPKT_COMPLETE_MD5ERROR = -101,
        eERR_LOCKFILE_PATPKT = -102,
        eERR_FILE_NONPATPKT_COMPLETE = -103,
        eERR_OUTOFBOUND_INDEX_NUM = -104,
        eERR_UNEXPECT_EMPTY_DATA = -105,
        eERR_OVERLOAD_FILEBUF = -106,
        eERR_ASSEMBLE_FILEBUF = -107,
        eERR_ASSEMBLE_FILEBUF_NUM = -108,
        eERR_FILE_PATPKT_IGNORED = -109,
        eERR_PARSE_FAILED = -110,
    }

    /// <summary>
    /// What JalbeLioMgr.HandleDataCHRcv reports back; 0 means nothing to do (callers' order).
    /// </summary>
    public enum eErrorCodeForSocketMgr
    {
        RESULT_SOCKET_MD5ERROR = 1,
        RESULT_SOCKET_FILEWAITCOPY,
        RESULT_SOCKET_FILEWAITWRITE,
        RESULT_SOCKET_ERR_OUTOFBOUND_INDEX_NUM,
        RESULT_SOCKET_ERR_UNEXPECT_EMPTY_DATA,
        RESULT_SOCKET_ERR_OVERLOAD_FILEBUF,
        RESULT_SOCKET_ERR_ASSEMBLE_FILEBUF,
        RESULT_SOCKET_ERR_ASSEMBLE_FILEBUF_NUM,
    }

    /// <summary>
    /// FileTransferHeader.FileType of data pushed by the host. The values come over the wire and
    /// are not in the tree: they follow the plain file types 0-3 that JalbeLioMgr lists by number
    /// (callers' order).
    /// </summary>
    public enum eFileType
    {
        CURSOR_PATCH = 4,
        CLIPBOARD_DATA,
        CHAT_DATA,
        PRINTER_PATCH,
        TERMINAL_INFO,
        MULTI_MONITOR_LAYOUT,
        SRS_CONF_SYNC,
        FTCFILE_REQUEST,
        DRAG_FTCFILE_REQUEST,
    }

    /// <summary>
    /// Transfer commands in DataPacketHeader.Trans; the value is not in the tree.
    /// </summary>
    public enum eFtCommand : ushort
    {
        PATPKT_IGNORED,
    }

    public enum eReturn
    {
        eOK = 0,
    }
}
