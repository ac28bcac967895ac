namespace solmetix.Sessions
{
    /// <summary>
    /// Implicit values: Started is 0 and Ended is 1.
    /// </summary>
    public enum PrintStatus
    {
        Started,
        Ended
    }

    public enum PrintType
    {
        Tiff,
        Pdf,
        Xps,
        /// <summary>
        /// Other is set to 0x8000, far from the small format values, so formats added later will
        /// not collide with it.
        /// </summary>
        Other = 0x8000,
    }

    public enum REMOTEOP_TYPE
    {
        USB_OP,
        CLIPBOARD2_OP,
    }

    public enum SERVER_TYPE
    {
        SERVER_REGULAR,
        SERVER_GROUP,
        SERVER_SHARED,
        SERVER_SOS,
        SERVER_RMM,
        SERVER_SHORTCUT_TOKEN,
        SERVER_USERSET,
    };

    /// <summary>
    /// Why a session was disconnected by force (the extInfo of EVENT_FORCE_DISCONNECT); the
    /// numbers are not in the tree, and no name of them is used.
    /// </summary>
    public enum DISCONNECT_REASON
    {
    }

    /// <summary>
    /// The values are sparse and fixed, so there are gaps, such as 2 to 4. Do not renumber them or
    /// fill the gaps with implicit members.
    /// </summary>
    public enum SESSION_OPTION
    {
        UNKNOWN = 0,
        LAN = 1,
        WAN = 5,
        WAN_SSL = 6,
        RDP = 7,
        LAN_SSL = 8,
        LOCAL_RELAY = 9
    }

    /// <summary>
    /// STATE_ERROR is -1 and STATE_UNKNOW is 0; the members after it count up from 1 in connection
    /// order, so order comparisons between states rely on this sequence.
    /// </summary>
    public enum SESSION_STATE
    {
        STATE_ERROR = -1,
        STATE_UNKNOW = 0,
        STATE_GATHER_INFO,
        STATE_PROBE,
        STATE_PRECONNECT,
        STATE_REQUEST_CREDENTIAL,
        STATE_REQUEST_MULTI_RELAY,
        STATE_HANDSHAKE,
        STATE_CONNECT,
        STATE_IN_SESSION,
        STATE_RECONNECTING,
        STATE_CLOSE,
        // The other version's names: a new session's state, and the link down at the close.
        STATE_INIT = STATE_UNKNOW,
        STATE_DISCONNECTED = STATE_CLOSE,
    };
    
    public enum SESSION_EXT_CODE
    {
        /// <summary>
        /// EXT_NONE is 0 and is the default extCode passed with state updates.
        /// </summary>
        EXT_NONE,
        EXT_HANDSHAKE_WAIT_PERMISSION,
    };

    public enum SESSION_EVENT
    {
        EVENT_UNDEFINED,
        EVENT_UPDATE_INFO,
        EVENT_FORCE_DISCONNECT,
        EVENT_SRS_SESSION_CHANGE,
        EVENT_JOYSTICK_CHANGE,
        EVENT_REQ_AUTOLOGIN,
        EVENT_REQ_UAC_STATUS,
        EVENT_ACTIVE_DISPLAY,
        EVENT_WARNING_BAR,
        EVENT_SOS_PRIVILEGE_STATE,
        EVENT_SOS_AUTO_LOGIN_STATE,
        EVENT_REMOTE_CONTROL,
        EVENT_START_VIDEOPERFORMANCE_LOG,
        EVENT_TIME_LIMITED,
        EVENT_FILE_TRANSFER_CONTROL,
        EVENT_FILE_MANAGER_SUPPORT,
        EVENT_SOS_AR_UPDATE_LIST,
        EVENT_SOS_AR_CLEAR_LIST,
        EVENT_SOS_AR_UPDATE_TOOLBAR,
        EVENT_SOS_AR_INPUT_TEXT,
        EVENT_CLEAN_CLIPBOARD,
    };

    public enum SESSION_UPDATE_INFO_FLAG
    {
        UPDATE_INFO_UNDEFINED,
        UPDATE_INFO_SRS_SETTING,
        UPDATE_INFO_MULTI_MONITOR,
        UPDATE_INFO_TERMINAL_SESSION,
        UPDATE_INFO_UPDATE_CURSOR,
    };

    public enum SESSION_PROC_MSG_TYPE
    {
        NONE,
        CONNECTING,
        RECONNECTING,
        WAIT_PERMISSION,
        SESSION_LOGIN,
        SESSION_AS_ADMIN,
        SYSTEM_REBOOTING,
        SESSION_SWITCH_USER,
    };

    /// <summary>
    /// Starts at 1 so that 0 is never a valid progress value.
    /// </summary>
    public enum SESSION_PROGRESS
    {
        START = 1,
        STOP = 2,
        UPDATE = 3,
    }

    public enum SESSION_REQUEST
    {
        REQ_UNDEFINED,
        REQ_FORCE_LOGFF,
        REQ_TIME_LIMITED_MSG,
        REQ_SHOW_CHAT_TRANSCRIPT_WARNING,
    }
    public enum SESSION_RESULT
    {
        INPROGRESS,
        SUCCESS,
        FAILURE,
    };


    /// <summary>
    /// MAX is the count of states and can size a per-state array.
    /// </summary>
    public enum EXT_SRS_STATE
    {
        ASRS_ADMIN_MODE = 0,
        CONNECTOR_LOGIN_ACCOUNT_FOR_OSC = 1,
        MAX,
    }

    /// <summary>
    /// Negative values are terminal or retry outcomes; positive values are connection steps in
    /// order. A "&gt; NONE" test therefore means a normal step.
    /// </summary>
    public enum SESSION_CTRL_STEPS
    {
        WAIT_RETRY = -5,            // try again the same stage(s) when been a 'good' pause
        FORCE_DISCONNECT = -4,      // try again the whole process when got force disconnect with retry
        ABORT = -3,                 // a connection error that is not a network error and cannot retry.
        FAILED = -2,                // connection went wrong
        CLOSE = -1,                 // received stop() request
        NONE = 0,
        GATHER_SRSINFOS = 1,        // Normal
        PROBE_SRS = 2,              // Normal
        REQUEST_PASSWORD = 3,       // engaged in only for SOS and STB+ Admin
        HANDSHAKE = 4,              // SOS and STB+ Admin skip this part
        CONNECTION = 5,
        IN_SESSION_ACT = 6,
    };
}
