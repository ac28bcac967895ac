/*
 * Numbers for the capabilities a remote server can report. The first 31 members are numbered from
 * 0 in order, FILE_TRANSER 0 through TRUE_MULIT_MONITOR 30. After that each value is set
 * explicitly, with gaps, up to SFTP_SESSION at 181.
 */
namespace solmetix.Sessions
{
    public enum SRS_CAPABILITY
    {
        FILE_TRANSER,
        ONE_TO_MANY,
        LOCAL_RELAY,
        MDS_GW,
        COPY_PASTE,
        REMOTE_WAKE,
        AUTO_UPDATE,
        FORCE_DISCONNECT,
        ON_DEMAIN_SUPPORT,
        REMOTE_PRINT,
        FORCE_LOGOFF,
        CHAT,
        REBOOT_RESTART,
        REBOOT_REBOOT,
        REBOOT_REBOOT_SAFE_MODE,
        IDX_REBOOT_SHUTDOWN,
        REBOOT_OS_LOGOFF,
        REBOOT_RESERVED,
        UPLOAD_LOGS,
        TERMINAL_SESSION,
        MULTI_MONITOR,
        MULTI_SESSIONS_REMOTE,
        MULTI_SESSIONS_OFFLINE_FILE,
        MULTI_SESSIONS_OFFLINE_CHAT,
        FIXED_INVENTORY_UPDATE,
        SYS_UPDATE_MANAGEMENT,
        SYS_ALERT,
        COMMAND_PROMPT,
        IDLE_TIME,
        EVENT_LOG,
        TRUE_MULIT_MONITOR,

        /// <summary>
        /// No member takes 31 to 38, and none takes 40.
        /// </summary>
        REMOTE_COMMAND_ACTION_WIN = 39,

        REMOTE_COMMAND_ACTION_MAC = 41,

        MULTI_SESSIONS_OFFLINE_DIAG = 50,
        CUSTOMIZED_TOKEN = 62,
        RESERVED = 63,
        HEX_STRING_bitMapFlag = 64,
        REMOTE_MIC = 66,
        DEVICE_REDIRECTION_HID = 67,
        DEVICE_REDIRECTION_PRINTER = 68,
        DEVICE_REDIRECTION_CARD_READER = 69,
        CHAT_TRANSCRIPT = 70,
        RDP_SESSION = 71,
        SELRONO_NOTIFICATION = 72,
        SELRONO_CLOUD_UPDATE = 73,
        SERVICE_DESK = 74,
        V_SCORE_BLANK_PASSWORD = 75,
        V_SCORE_INACTIVE_ACCOUNT = 76,
        V_SCORE_AV_INSTALL = 77,
        SESSION_NOTIFICATION = 78,
        AGGREGATE_SESSION_PERMISSION = 79,
        KEYSTROKE_CONTROL = 80,
        SERVICE_DESK_CALLING_CARD = 81,
        VOICE_CALL = 82,
        RELAY_ZONE = 83,
        DIRECTIONAL_FILE_TRANSFER = 84,
        DIRECTIONAL_COPY_PASTE = 85,
        RESET_RELAY = 86,
        AGGREGATE_SESSION_PERMISSION_FILE = 87,
        SERVICE_DESK_PSA = 88,
        PREFERENCE_POLICY = 89,
        RELAY_RECORDING = 90,
        RELAY_RECORDING_ASP = 91,
        SECURE_DATA_TRANSFER_VALIDATION = 92,
        CONFIRM_SCHEDULED_REBOOT_OS_UPDATE = 93,
        QUIC = 94,
        SESSION_HISTORY_CHAT = 95,
        BITDEFENDER_V2 = 96,

        /// <summary>
        /// The four tool members here are 98 to 102, and the RESERVED members that follow are 103
        /// to 106, so their suffixes 63 to 66 do not equal their values.
        /// </summary>
        PREMIUM_TOOL_SESSION = 98,
        PREMIUM_TOOL_SESSION_TASK_MANAGER = 99,
        PREMIUM_TOOL_SESSION_SERVICE_MANAGER = 100,
        PREMIUM_TOOL_SESSION_REGISTRY_EDITOR = 101,
        PREMIUM_TOOL_SESSION_DEVICE_MANAGER = 102,
        PREMIUM_TOOL_SESSION_RESERVED_63 = 103,
        PREMIUM_TOOL_SESSION_RESERVED_64 = 104,
        PREMIUM_TOOL_SESSION_RESERVED_65 = 105,
        PREMIUM_TOOL_SESSION_RESERVED_66 = 106,

        REMOTE_COMMAND_ACTION_LINUX = 108,
        RDS_SESSION = 109,
        SSH_SESSION = 118,
        REMOTE_COMMAND_ACTION_ANDROID = 120,

        /// <summary>
        /// Each member is its PREMIUM_TOOL_SESSION counterpart plus 24: 98 becomes 122, and 102
        /// becomes 126.
        /// </summary>
        SERVICE_DESK_PREMIUM_TOOL_SESSION = 122,
        SERVICE_DESK_PREMIUM_TOOL_SESSION_TASK_MANAGER = 123,
        SERVICE_DESK_PREMIUM_TOOL_SESSION_SERVICE_MANAGER = 124,
        SERVICE_DESK_PREMIUM_TOOL_SESSION_REGISTRY_EDITOR = 125,
        SERVICE_DESK_PREMIUM_TOOL_SESSION_DEVICE_MANAGER = 126,

        SESSION_DISCONNECTION = 137,

        REMOTE_CMD_V2 = 150,

        OFF_SESSION_OSC_CONTROL = 176,
        DPI_SCALE = 179,
        SFTP_SESSION = 181,

        /// <summary>
        /// MAX follows SFTP_SESSION, so it is 182. Because of the gaps it is one past the highest
        /// value, not a count of members.
        /// </summary>
        MAX
    }
}
