using System.Linq;
using System.Text.Json.Serialization;

namespace solmetix.Iris
{
    /// <summary>
    /// Numbers are fixed explicitly, so a persisted or transmitted theme value keeps its meaning if
    /// members are reordered; 0 is the default an uninitialised field gets.
    /// </summary>
    public enum ThemeMode
    {
        Unknown = 0,
        Default = 1,
        Dark = 2,
        Auto = 3,
    };

    /// <summary>
    /// Members after FEATURE_NONE are numbered implicitly from 0, so each flag's value is its
    /// position. Inserting or reordering shifts every later value, so new flags belong just before
    /// MAX.
    /// </summary>
    public enum SessionFlag
    {
        /// <summary>
        /// Set to -1 so that "no feature" can never collide with FEATURE_AVSYNC, which takes 0.
        /// </summary>
        FEATURE_NONE = -1,
        FEATURE_AVSYNC,//!< [R/W]   Server support audio + video sync
        FEATURE_COMMAND_CH,//!< [R/W]   Server support command channel
        FEATURE_DATA_CH,//!< [R/W]   Server support data channel
        FEATURE_DATA_CH_ACK,//!< [R/W]   Client ack for data message
        FEATURE_CLIPBOARD,//!< [R/W]   Clipboard sync
        FEATURE_FILETRANSFER,//!< [R/W]   File transfer
        FEATURE_REMOTE_PRINT,//!< [R/W]   Print server PC's files on client machine
        FEATURE_CHAT,//!< [R/W]   Chat
        FEATURE_DYNAMIC_RES,//!< [R/-]   Session support dynamic resolution
        FEATURE_REQ_PERM_EXT,//!< [RW/RW]    Extend request permission, server will ask permission after user send OSC
        SRV_SPPRT_BLEND_CURSOR,//!< [RW/RW]    Whether server PC supports cursor blending
        SRV_CURSOR_BLENDING,//!< [R/-]   Whether cursor blending is running
        RELATIVE_CURSOR,//!< [R/-]   Interpret mouse input as relative input
        GOT_RTT_RESP,//!< [R/-]   Whether client get RTT response
        RECONNECT,//!< [W/-]   Reconnect to remote when disconnected
        SESSION_CHANGE,//!< [R/-]   SESSION CHANGE detected
        SAVE_OSC,//!< [W/-]   remember last used account, automatically login at next session
        UI_USERCLOSE,//!< [R/-]   client closed the session
        TIMELIMITED_CLOSE,//!< [R/-]   session closed because time is up
        SRS_SESSION_TIMEOUT,//!< [R/-]   connection timed out, server has no more client
        THD_CLOSING,//!< [R/-]   the playback thread is going to exit
        VIDEO_ROTATING,//!< [R/-]   rotating the remote device
        RESOLUTION_CHANGING,//!< [W/-]   changing server monitor resolution
        ACTIVE_ID_FROM_REG,//!< [R/-]   connector ID from registry is the real active connector ID so call it
        SRS_SETTING_SUPPORT,//!< [R/-]   whether remote supports src setting
        SRS_SETTING_CAN_ENABLE_BS,//!< [R/-]   whether remote server can enable black screen
        SRS_SUPPORT_FILE_64,//!< [R/-]   whether remote server support large file(64-bit integer)
        SRS_SUPPORT_MULTI_VIDEO_STREAM,//!< [R/-]   whether remote server support multiple video stream
        SRS_DELAY_VIDEO_MM,//!< [R/-]   delay memory mapped file creation for server chat
        SRS_SUPPORT_FILECP,//!< [R/-]   whether remote server supports file copy
        SRS_SUPPORT_FILEDRAG,//!< [R/-]   whether remote server supports file drag
        SRS_SUPPORT_INSESSION_FTC,//!< [R/-]   whether remote server supports file transfer in session
        SESSION_RECORDING,//!< [W/-]   whether session recording is turned on
        SESSION_RECORDING_ERR,//!< [R/-]   whether session recording is turned on and an error occurred on android
        SESSION_RECORDING_BY_POLICY,//!< [R/-]   whether session recording is turned on by admin's policy
        SRS_SUPPORT_QUIC,//!< [R/-]   whether remote server support QUIC connection
        SAVE_SC,//!< [W/-]   remember last used security code, automatically login next time
        SRS_NO_ABILITY_TO_SUPPORT_PEN,//!< [R/-]   whether solo remote server has no ability to support pen mode
        SRS_SUPPORT_PEN_MODE,//!< [R/-]   whether remote server support pen mode
        RECEIVE_POINTER_INFO,//!< [W/-]   whether to receive pointer information(position, shape, ...)
        VIEW_ONLY,//!< [R/-]   whether the mode is view-only
        SRS_SUPPORT_REMOTE_USB,//!< [R/-]   whether remote server supports remote usb
        SRS_SUPPORT_KBDINPUT2,//!< [R/-]   whether remote server supports new keyboard input format
        KEYBOARD_MAPPING_KBD2,//!< [R/-]   whether to use key mapping through SRC_KEYBOARD2
        IN_RDP_SESSION,//!< [R/-]   whether Selrono Enterprise is on RDP session
        ENABLE_SELRONO_KBD_SHORTCUTS,//!< [R/-]   whether Selrono keyboard shortcuts are ignored
        SRS_SUPPORT_MULTI_VIDEO_TYPE,//!< [R/-]   whether remote server supports multi-video type(TXV)
        SHOW_SESSION_NOTE_IN_THE_END,//!< [R/-]   whether remote server supports sending NOTE as the end of a session
        ENABLE_SYSTEM_KBD_SHORTCUTS,//!< [R/-]   whether system keyboard shortcuts are enabled(ex: CTRL+WIN+ESC)
        ANNOTATION,//!< [R/-]   in-session annotation
        QUIC_CONNECTED,//!< [R/-]   whether current session is QUIC
        ENABLE_FOCUS_RETURN,//!< [R/-]   whether client returns focus on Selrono window when the session starts
        RDP_PASSTHROUGH,//!< [R/-]   whether remote server supports RDP passthrough function
        SRS_SUPPORT_VOICE_CALL,//!< [R/-]   whether remote server supports voice call function
        SOS_AR_SUPPORT_SELECT,//!< [R/-]   whether remote server supports AR select function
        SOS_AR_SUPPORT_FLASHLIGHT,//!< [R/-]   whether remote server supports AR flashlight function
        SOS_AR_SUPPORT_PAUSE,//!< [R/-]   whether remote server supports AR pause function
        SRS_SUPPORT_AUDIO_QUALITY,//!< [R/-]   whether remote server supports audio quality function
        SRS_SUPPORT_FTC_SEND_BLOCK_WITH_REQUEST,//!< [R/-]   whether remote server supports FILE_SEND_BLOCK_DATA_WITH_FILE_REQUEST
        SRS_SUPPORT_YUV444,//!< [R/-]   whether remote server supports YUV444 codec
        SRS_VIDEO_PERFORMANCE_LOG,//!< [R/-]   whether thit time remote server supports sending video performance log
        REMAP_CTRL_KEY,//!< [W/-]   whether remap Client control key to Mac command key
        CLIPBOARD_SYNC_LTOR,//!< [R/-]   clipboard sync from local to remote
        CLIPBOARD_SYNC_RTOL,//!< [R/-]   clipboard sync from remote to local
        SRS_SUPPORT_WACOM_BRIDGE,//!< [R/-]   whether remote server supports Wacom bridge

        /// <summary>
        /// These two still number on from SRS_SUPPORT_WACOM_BRIDGE despite the blank line; moving
        /// them changes their values.
        /// </summary>
        FEATURE_CLIPBOARD2,//!< [R/W]   Bi-direction clipboard sync
        VIDEO_ROTATION,//!< [R/W]   Video rotation

        /// <summary>
        /// MAX equals the count of real flags, so it can size an array or bound a loop over them;
        /// it is not a flag itself.
        /// </summary>
        MAX,
    }

    /// <summary>
    /// Unavailable sits at -1, below Off, so 0 still means a real "off" state and the default value
    /// is never "unavailable".
    /// </summary>
    public enum ViewOnlyAnnoStatus
    {
        Unavailable = -1,
        Off = 0,
        Pen = 1,
        LaserPointer = 2,
    }

    /// <summary>
    /// A team's privilege (ClientDataFeatures.Privilage); the number is not in the tree (the
    /// caller's name).
    /// </summary>
    public enum TeamPrivilege
    {
        TRIAL,
    }

    /// <summary>
    /// A user's permission among the aggregate session permission bits (AggregatePermissionObj),
    /// under the other version's names.
    /// </summary>
    public enum USR_PERM
    {
        PERM_REMOTE_CONTROL = Sessions.SRC_AGGREGATE_SESSION_PERMISSION.REMOTE_CONTROL,
        PERM_CLIPBOARD_UPSTREAM = Sessions.SRC_AGGREGATE_SESSION_PERMISSION.COPY_PASTE_UPSTREAM,
    }
}
