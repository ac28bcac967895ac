using System;

namespace solmetix.Sessions
{
    // Numbers SessionCtrl sends to the streamer or reports to Kibana. They can't be read from the
    // tree: each holds its callers' names in the order declared here.

    /// <summary>
    /// Command message types of the desktop stream (SessionCtrl.SendCommandMessage takes a UInt16).
    /// </summary>
    public static class CMD_ID
    {
        public const UInt16 CMD_DESKTOP_REQ_PAUSE = 0x0101;
        public const UInt16 CMD_DESKTOP_REQ_UPDATE = 0x0102;
        public const UInt16 CMD_DESKTOP_CURSOR_BLEND_ON = 0x0103;
        public const UInt16 CMD_DESKTOP_CURSOR_IMAGE_STATUS = 0x0104;
        public const UInt16 CMD_DESKTOP_CURSOR_BLEND_OFF = 0x0105;
        public const UInt16 CMD_DESKTOP_SEND_CLIENT_INFO_ACK_TO_STREAMER = 0x0106;
    }

    /// <summary>
    /// wparam of CMD_DESKTOP_CURSOR_IMAGE_STATUS: a show flag.
    /// </summary>
    public enum CURSOR_SHOW_STATE : uint
    {
        CURSOR_SHOW_STATE_HIDDEN,
        CURSOR_SHOW_STATE_SHOW,
    }

    /// <summary>
    /// extInfo of SESSION_EVENT.EVENT_UPDATE_INFO: what the JSON it carries describes.
    /// </summary>
    public enum SOS_SESSION_INFO_TYPE : uint
    {
        SOS_SESSION_INFO_TYPE_CURSER_SETTINGS,
    }

    /// <summary>
    /// SessionEnvData.SrsType: the kind of streamer session.
    /// </summary>
    public enum SRS_TYPE
    {
        SosByApiProgram,
        SYSTEM_SUPPORT_SESSION_TYPE,
    }

    /// <summary>
    /// Encoder profile (SessionEnvData._Settings.PerformanceProfile).
    /// </summary>
    public enum SVR_VIDEO_PROFILE
    {
        SVR_VIDEO_PROFILE_NORMAL,
        SVR_VIDEO_PROFILE_HDR10_BEST,
        SVR_VIDEO_PROFILE_HDR10_MOTION,
    }

    /// <summary>
    /// wparam of the session-log command: the streamer starts a session log.
    /// </summary>
    public enum SESSION_LOG_STATUS : uint
    {
        START,
    }

    // Kibana feature flags (KIBANA_FEATURE_ID.BLANK_SCREEN, LOCK_KB_MOUSE, APP_FRAMEWORK,
    // SESSION_START_PLACE, THEME).
    public enum ScreenBlackType
    {
        DISABLE,
    }

    public enum LockInputType
    {
        DISABLE,
    }

    public enum V4AppFramework
    {
        WebView2,
    }

    public enum SessionToPlace
    {
        Window,
        Tab,
    }

    public enum KibanaTheme
    {
        Dark,
        Light,
    }

    /// <summary>
    /// lparam of IRISCommand.ControlCmdType.CTRL_INJECT_KEYEVT: a key combination the streamer
    /// injects.
    /// </summary>
    public enum VirtualKeyCode : uint
    {
        CtrlAltDel,
    }
}
