using System;

namespace solmetix.Sessions
{
    /// <summary>
    /// The values are permission indexes, not bit masks. Gaps at 3 and 11, and between 22 and 36,
    /// are deliberate, so explicit values must be kept; MAX follows REQUIRE_OSC_BG_ACTION and is
    /// 37.
    /// </summary>
    public enum SRC_AGGREGATE_SESSION_PERMISSION
    {
        FILE_TRANSFER, // source direction received(key: filetransfer)
        COPY_PASTE, // destination direction requested(key: clipboard)

        // 2 : not applicable
        KEYSTROKES = 2, // destination direction requested(key: keystrokeswhitelist), this must be valid

        // 3 : not applicable
        REMOTE_PRINT = 4,
        REMOTE_MIC = 5,
        VOICECALL  = 6, // destination direction requested(key: voicecallrequired)

        REMOTE_CONTROL = 7, // destination direction requested(key: remotecontrol)
        TERMINAL = 8, // destination direction requested(key: can_use_terminal)
        ALL_MONITOR = 9, // destination direciton requested(key: fullscreenrequired != 0)
        MULTI_MONITOR = 10, // destination direction requested(key: multimonitor != 0)
        REDIRECT_HID = 12, // destination direction USB over IP(key: unusualhids)
        REDIRECT_PRINTER = 13, // destination direction USB over IP(key:printers)
        REDIRECT_CARD_READER = 14, // destination direction USB over IP(key:usbcards)
        REDIRECT_USER_ADDED_DEVICE = 15, // destination direction USB over IP(key:otherdevices), extended ISN devices

        // session aggregation upgrade
        FILE_TRANSFER_UPSTREAM = 16, // for SRF_FILETRANSFER
        FILE_TRANSFER_DOWNSTREAM = 17, // for SRF_FILECP
        COPY_PASTE_UPSTREAM = 18, // for SRF_CLIPBOARD, SRF_CLIPBOARD2
        COPY_PASTE_DOWNSTREAM = 19, // for SRF_CLIPBOARD
        SELRONO_VAULT = 20, // when a computer is accessed via this tool, data get transmittted via relay has any file/copy/paste? if so, use relay for recording
        RELAY_RECORDING = 21, // when a computer is accessed via this tool, data get transmittted via relay need to be recorded and kept?

        WACOM_BRIDGE = 22,
        // this must be enabled to connect any on-session-use in the background

        REQUIRE_OSC_BG_ACTION = 36,

        MAX,

        // The other version's names for the clipboard permissions: the same bits as above.
        COPY_CLIPBOARD = COPY_PASTE,
        COPY_CLIPBOARD_L2R = COPY_PASTE_UPSTREAM,
        CLIPBOARD_REMOTE_TO_LOCAL = COPY_PASTE_DOWNSTREAM,
        CLIPBOARD_REMOTE_TO_LOCAL_FILE = FILE_TRANSFER_DOWNSTREAM,
    }


    /// <summary>
    /// These are capability indexes with gaps, for example 49–50, 81–84, 86 and 96. Keep the
    /// explicit values, since the number is what identifies a capability.
    /// </summary>
    public enum SRC_CAPABILITY
    {
        /// <summary>
        /// A C# identifier cannot start with a digit, hence the leading underscore.
        /// </summary>
        _2SV_APP = 0,
        _2SV_RESV = 1,
        SHARE_SCREEN = 2,
        MOBILE_DEVICE = 3,
        MULTI_RELAY_SESSIONS = 4,
        OFF_SESSION_FILE = 5,
        OFF_SESSION_CHAT = 6,
        COMMAND_PROMPT = 7,
        SESSION_RECORDING = 8,
        COMPUTER_LIST_REFRESH = 9,
        UPLOAD_LOGS = 10,
        JWT_ACCESS_TOKEN = 11,
        WEBSOCKET = 12,
        COMPACT_LIST = 13,
        POLICY_SRC = 14,
        SMC = 15,
        SSO = 16,
        TIME_LIMITED_SESSION = 17,
        USER_PREFERENCE = 18,
        INFRA_GEN_CTRL = 19,
        CUSTOMIZED_TOKEN = 20,
        HEX_STRING_bitMapFlag = 21,
        REMOTE_MIC = 22,
        DEVICE_REDIRECTION_HID = 23,
        DEVICE_REDIRECTION_PRINTER = 24,
        DEVICE_REDIRECTION_CARD_READER = 25,
        CONNECTION_SHORTCUT = 26,
        SESSION_NOTE = 27,
        CONNECTION_POOL = 28,
        CONNECTION_POOL_ACCESS_SCHEDULE = 29,
        QUESTIONNAIRE = 30,
        UNLINK_SRC = 31,
        RDP_SESSION = 32,
        NOTIFICATION_MESSAGE = 33,
        WATERFALL = 34,
        WATERMARK = 35,
        SELRONO_UPDATE = 36,
        SOS_AR = 37,
        SERVICE_DESK = 38,
        VULNERABILITY_SCORE = 39,
        SESSION_NOTIFICATION = 40,
        AGGREGATION_SESSION_PERMISSION = 41,
        KEYSTROKE_CONTROL = 42,
        SERVICE_DESK_INCREMENTAL_UPDATE = 43,
        CALLING_CARD = 44,
        VOICE_CALL = 45,
        DIRECTIONAL_FILE = 46,
        DIRECTIONAL_COPY_PASTE = 47,
        AGGREGATION_SESSION_PERMISSION_FILE = 48, // 1: file, 2: paste
        // src_cap::41 should be inherited
        PWM_INTEGRATION = 51,//!< \ref PWM

        RELAY_RECORDING = 52,

        SECURE_DATA_TRANSFER = 53,//!<  \ref SecureAttachment

        SUPPORT_SESSION_HISTORY_CHAT = 54,
        VNC_SESSION = 55,
        /// <summary>
        /// Each tool covered by this capability also needs its own capability, from 57 onward,
        /// requested alongside it.
        /// </summary>
        PREMIUM_TOOL_SESSION = 56, //!< Client must request all the tools with corresponding capabilities prefixed with CAP_PREMIUM_TOOL_SESSION_ below
        PREMIUM_TOOL_SESSION_TASK_MANAGER = 57, //!< Task Manager tool for Selrono Premium 20190917
        PREMIUM_TOOL_SESSION_SERVICE_MANAGER = 58, //!< Service Manager tool for Selrono Premium 20190917
        PREMIUM_TOOL_SESSION_REGISTRY_EDITOR = 59, //!< Registry Editor tool for Selrono Premium 20190917
        PREMIUM_TOOL_SESSION_DEVICE_MANAGER = 60, //!< Device Manager tool for Selrono Premium 20190917
        /// <summary>
        /// The names end in 63 to 66 while the values are 61 to 64; the value is what counts.
        /// </summary>
        PREMIUM_TOOL_SESSION_RESERVED_63 = 61, //!< Reserved 20190917
        PREMIUM_TOOL_SESSION_RESERVED_64 = 62, //!< Reserved 20190917
        PREMIUM_TOOL_SESSION_RESERVED_65 = 63, //!< Reserved 20190917
        PREMIUM_TOOL_SESSION_RESERVED_66 = 64, //!< Reserved 20190917

        RDS_SESSION = 65,
        REMOTE_CONTROL = 66,
        REDIRECT_USER_ADDED_DEVICE = 67,
        QUIC = 68,

        WACOM_BRIDGE = 69,

        SERVICE_DESK_SUPPORT_FORM = 70,

        SSH_SESSION = 71,//for client only

        COMPUTER_LIST_WO_SHARE_TOKEN = 72, //!< 20191112. If a invitation contains both team_code and share_token, then the server should use team token to retrieve the computer list.

        MSG_FRAMEWORK_POPUP = 73,
        MSG_FRAMEWORK_BANNER = 74,

        ONE_TIME_DATA_ENCRYPT = 75, //!< Enablement of 1-time data encryption in a session.

        SERVICE_DESK_PREMIUM_TOOL = 76,//!< Service Desk Premium Tool on Computer list

        SERVICE_DESK_PREMIUM_TOOL_TASK_MGR = 77,//!< Service Desk Premium Tool Task Manager

        SERVICE_DESK_PREMIUM_TOOL_SERVICE_MGR = 78,//!< Service Desk Premium Tool Service Manager

        SERVICE_DESK_PREMIUM_TOOL_REG_EDITOR = 79,//!< Service Desk Premium Tool Registry Editor

        SERVICE_DESK_PREMIUM_TOOL_DEV_MGR = 80,//!< Service Desk Premium Tool Device Manager

        WEBSOCKET_RELAY_CONNECT = 85,//!< Whether client is allowed to connect via websocket
        USER_ON_MULTIPLE_TEAM = 87,//!< Whether user is in multiple team or not
        SESSION_DISCONNECTION = 88,//!< User would like end customer to be able to disconnect manually the session
        DISCONNECT_CONCUR_LICENSE = 89,//!< Whether user is allowed to disconnect checked-out concurrent license. Client must check config regardless of CAP

        SUPPORT_PASSWORD_ROTATION = 90,

        POPUP_MESSAGE = 91,//!< Indicate SrDashboard for popup message

        SOS_INVITATION_TEMPLATE = 92,//!< Indicate SrDashboard that SoS Smart Invitation Template feature is ready.

        MESH_RELAY = 93, //!< Indicate client is allowed to use MESH relay. Client must also need to make sure the mesh relay server exists in the team setting.
       
        REPORT_QUIC_SESSION_TYPE = 94,//!< Indicate client supports logging of QUIC session types for analytics purposes.

        /// <summary>
        /// It replaces the V1 remote-command path, so the two should not be advertised together.
        /// </summary>
        REMOTE_COMMAND_V2 = 95, //!< Indicate client supports CommandMsg::BULK_IO (and not REMOTE_COMMAND_V1)

        OFF_SESSION_OSC_CONTROL = 97,

        CONDITIONAL_ACCESS = 98, //!< Indicate the client supports the Entra conditional access

        PREMIUM_TOOL_SESSION_RUN_TASK = 99,//!< Client must request all the tools with corresponding capabilities prefixed with CAP_PREMIUM_TOOL_SESSION_ below

        OFF_SESSION_SFTP = 100, //!< Whether to allow client to browse remote file system via SFTP

        TWOSV_EMAIL = 101, //!< Indicate client has email-verification 2-Step Verification enabled for login or not

        /// <summary>
        /// MAX is 102, one past the highest index.
        /// </summary>
        MAX,
    }

    /// <summary>
    /// Values are dense from 0, so MAX equals the number of operations.
    /// </summary>
    public enum SRC_JSON_AUTH_FEATURE_OP
    {
        ANNOTATION = 0,
        RDPPASSTHROUGH = 1,
        SESSION_PERMISSION = 2,
        VOICE_CHAT = 3,
        FILE_SESSION_PERMISSION = 4,
        RDP_MULTI_MONITOR = 5,
        AUDIO2 = 6,
        RDP_LOCALIZED_MESSAGE = 7,
        VIDEO_ROTATION = 8,
        ALT_SECURITY_OPTION = 9,
        RDP_FILE_TRANSFER = 10,
        FILE_TRANSFER_SEND_BLOCK_DATA_FILE_REQUEST = 11,
        YUV444 = 12,
        WACOM_DEVICE_REDIRECTION = 13,
        USB_REDIRECTION_V2 = 14,
        VIDEO_PERFORMANCE_LOG = 15,
        CLIPBOARD2 = 16,
        ANDROID_LIGHT_UP = 17,
        VIDEO_240FPS = 18,
        HIDDEN_FILES = 19,
        RDP_DYNAMIC_RESOLUTION = 20,

        TERM_REQ_PERM = 21,
        REMOTE_CMD_V2 = 22,

        OFF_SESSION_LOG_ADD_INFO = 23,

        MAX
    }

    public enum SRC_JSON_AUTH_FEATURE_AR
    {
        SELECT = 0,
        FLASHLIGHT = 1,
        PAUSE = 2,
        OBJECT_ELLIPSE = 3,
        OBJECT_TEXT = 4,
        MAX
    }

    /// <summary>
    /// The base is Int16. COMPRESSOR is 0x500 and the members after it count up implicitly:
    /// SHOW_CB2SYNC_CANCEL is 0x501 and RECVDATA_SIZE is 0x504.
    /// </summary>
    public enum JSON_CMD_TYPE : Int16
    {
        UNKNOWN = 0,
        COMPRESSOR = 0x500,
        SHOW_CB2SYNC_CANCEL,
        SYNC_CB2_DATA,
        HWND_OWNER,
        RECVDATA_SIZE,
    }
}
