using solmetix.Common;

namespace solmetix.Sessions.Kibana
{
    /// <summary>
    /// Report codes. The values are explicit, so never change an existing number.
    /// </summary>
    public enum KIBANA_ENDPOINT_TYPE
    {
        STP = 1,
        STB = 2,
        STE = 3,
        STA = 4,
        RMM = 5,
        SRS = 6
    }

    public enum KIBANA_CONNECTION_TYPE
    {
        UNDEFINED = 0,
        /// <summary>
        /// The hundreds digit gives the transport family: 1xx LAN, 2xx relay, 3xx QUIC, with
        /// QUIC_FAIL at 300.
        /// </summary>
        LAN = 101,
        LAN_SSL = 102,
        LAN_WEBSOCKET = 103,
        RELAY = 201,
        MULTI_RELAY = 202,
        RELAY_WEBSOCKET = 203,
        QUIC_FAIL = 300,
        QUIC_DIRECT = 301,
        QUIC_STUN = 303,
        QUIC_TURN = 304
    }

    public enum KIBANA_MESSAGE_TYPE
    {
        UNDEFINED = 0,
        ANNOUNCEMENT,
        NEWS,
        PROMOTION,
        SECURITY_ALERTS,
    }

    public enum KIBANA_FEATURE_ID 
    {
        /// <summary>
        /// Implicit values: FILE_TRANSFER is 18 and V34_TRANSITION is 19. Inserting a feature
        /// shifts every later code.
        /// </summary>
        UNDEFINED = 0,
        BLANK_SCREEN,
        LOCK_KB_MOUSE,
        ANNOTATION_PEN,
        ANNOTATION_LASER_POINTER,
        VOICE_CALL,
        AUDIO_QUALITY,
        SHARE_MY_DESKTOP,
        REMOTE_STYLUS,
        REMAP_CMD_CTRL,
        CLIPBOARD_SYNC,
        IN_SESSION_KEYBOARD,
        FULL_CONTROL,
        APP_FRAMEWORK,
        SESSION_INTERFACE,
        SESSION_START_PLACE,
        THEME,
        WEB_CONSOLE_BUTTON,
        FILE_TRANSFER,
        V34_TRANSITION,
        /// <summary>
        /// The other version's name for AUDIO_QUALITY.
        /// </summary>
        AUDIO_QUALITY_FULL = AUDIO_QUALITY
    }

    public enum KIBANA_QUALITY_INDICATOR_WARNINGBAR_CLOSE_REASON
    {
        UNDEFINED = 0,

        DISCONNECTED,                               // 1.//shutdown.

        CLOSE_BY_USER,                              // 2. //user use X to hide manually.
        SHOW_DIALOG_INSTEAD,                        // 3. //show bad ping/poor wifi dialog.
        BACK_TO_NORMAL,                             // 4. //hide after back to normal storage.

        /// <summary>
        /// These three mirror DISCONNECTED, SHOW_DIALOG_INSTEAD and BACK_TO_NORMAL for closes
        /// before the first frame. CLOSE_BY_USER has no such twin.
        /// </summary>
        B4_1ST_FRAME_DISCONNECTED,                  // 5. //shutdown BEFORE 1st frame.
        B4_1ST_FRAME_SHOW_DIALOG_INSTEAD,           // 6. //show bad/paor wifi dialog BEFORE 1st frame.
        B4_1ST_FRAME_BACK_TO_NORMAL,                // 7. //back to normal storage BEFORE 1st frame.
    }

    public enum KIBANA_TRACKING_TYPE
    {
        /// <summary>
        /// Values are explicit and not contiguous. A new type needs its own number, not the next
        /// position.
        /// </summary>
        CONNECTION = 1,
        SESSION = 2,
        MEDIA = 3,
        DIAGNOSTIC = 5,
        STUN = 6,
        REMOTE_USB = 9,
        QUALITY_INDICATOR = 10,
        QUESTIONNAIRE = 11,
        MESSAGE = 12,
        PERFORMANCE = 13,

        // continuously increase.
        SDR_ACTIVE_INSTALL = 14,
        SDR_PROFILE = 15,

        FEATURES = 16,
        SRS_UPDATE = 19,

        // v14, v15 is internal used.
        CLIPBOARD2 = 22,

        HEARTBEAT = 23,
    }

    public enum KIBANA_RESULT
    {
        /// <summary>
        /// The hundreds digit groups results: 2xx success and normal closes, 3xx API and probe
        /// failures, 4xx socket and busy cases, 5xx already connected.
        /// </summary>
        SUCCESS = 200,
        USER_CLOSE = 201,
        BG_CLOSE = 202,
        IDLE_CLOSE = 203, // => “Missing Network Connection (Unattended receiver-side)

        API_ERR_W_RC = 300,
        API_ERR_WO_RC = 301,
        PROBE_FAIL_SRS_ONLINE = 302, // => “Missing Network Connection
        PROBE_FAIL_SRS_OFFLINE = 303, // => “Server Offline

        SOCKET_ERR = 400, // no internet
        SRS_BUSY = 401, // => “Server is currently being controlled by another user”
        FEAT_NOT_SUPPORT = 402, // => “Server supports other session types only…”

        SRS_CONNECTED_ERR = 500, // => “Server is currently busy (already remotely connected”
    }

    public enum KIBANA_KIND_OF_SERVICE
    {
        /// <summary>
        /// VIDEO_CAPTOR is 0, so zero is a real service here, not an unset marker.
        /// </summary>
        VIDEO_CAPTOR = 0,
        VIDEO_ENCODER = 1,
        VIDEO_DECODER = 2,
        FILE_TRANSFER = 3,
        ESTABLISH_CONNECTION_TIME = 4,
        SESSION_RECORDING = 5,
        ZONAL = 6
    }

    public enum KIBANA_VIDEO_TYPE
    {
        UNDEFINED = 0,
        H264,
        H265,
    }

    public enum KIBANA_AUDIO_QUALITY_TYPE
    {
        UNDEFINED = 0,
        LOW,
        MEDIUM,
        HIGH,
        ULTRA_HIGH_256K,
        ULTRA_ULTRA_384K
    }

    public enum KIBANA_CLIPBOARD_SYNC_TYPE
    {
        None = 0,
        RemoteToLocal = 1,
        LocalToRemote = 2
    }

    public enum KIBANA_CROSS_FIREWALL
    {
        UNDEFINED = 0,
        TEAM = 1,
        AAP = 2,
        FREEMIUM = 3
    }

    public enum KIBANA_TEAM_TYPE
    {
        /// <summary>
        /// UNDEFINED is -1 because SBA holds 0. default(KIBANA_TEAM_TYPE) is therefore SBA, so set
        /// UNDEFINED explicitly.
        /// </summary>
        UNDEFINED = -1,
        SBA = 0,
        SBA_OLD = 1,
        MSP = 2,
        RS = 3,
        RS_PLUS = 4,
        SOS_PLUS = 5,
        SBA_SOLO = 6,
        SBA_PRO = 7,
        PREMIUM = 8,
        SOS_ENTERPRISE = 9,
        STP_ENTERPRISE = 10,
    }

    public enum KIBANA_OS
    {
        UNDEFINED = 0,
        IOS = 1,
        ANDROID = 2,
        WINDOWS = 3,
        MAC = 4,
        BLACKBERRY = 5,
        LINUX = 6,
        CHROME = 7,
        WIN_METRO = 8,
        WIN_PHONE = 9,
    }

    public enum KIBANA_SRS_TYPE
    {
        UNDEFINED = 0,
        /// <summary>
        /// Server types start at 101, leaving 0 to UNDEFINED alone.
        /// </summary>
        GENERIC = 101,
        CSRS = 102,
        SOS = 103,
        SOS_AR = 104,
        RDP = 105,
        SOS_SERVICE_DESK = 106,
        VNC = 107,
        SSH = 108,
        // A regular server reached with a shared credential; its number isn't in the tree.
        CUSTOMIZED = 109,
    }

    public enum KIBANA_STUN_NAT_TYPE
    {
        NONE = 0,
        FULL_CONE = 1,
        RESTRICTED = 2,
        PORT_RESTRICTED = 3,
        SYMMETRIC = 4,
        OTHERS = 5,
        UNKNOWN = 9,
        UDP_BLOCKED = 11,
        SYMMETRIC_FIREWALL = 12,
    }
}
