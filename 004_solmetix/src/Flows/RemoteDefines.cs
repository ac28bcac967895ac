namespace solmetix.Flows
{
    // Values of the streamer's protocol that the session code names. Where the tree shows no
    // number the values are this build's own (the streamer may use others); the USB class codes
    // are the USB standard's.

    /// <summary>
    /// UAC (secure desktop) and other prompt events the streamer reports on the remote side.
    /// </summary>
    public enum EVENT_UAC_TYPE
    {
        UAC_RESPONSE_SUCCESS = 0,
        UAC_RESPONSE_ERROR,
        UAC_PROMPT_INJECTED,
        UAC_PROMPT_INJECTED_TERMINAL_SESSION_DISCONNECT,
        UAC_PROMPT_INJECTED_AIRPLAY,
        UAC_PROMPT_INJECTED_SOS_AR,
        UAC_PROMPT_INJECTED_RDP,
        UAC_PROMPT_INJECTED_VNC,
        UAC_PROMPT_FINISHED_AIRPLAY,
        UAC_PROMPT_FINISHED_SOS_AR,
        UAC_PROMPT_FINISHED_RDP,
        UAC_PROMPT_FINISHED_VNC,
        UAC_PROMPT_FINISHED_ANDROID_PERMISSION,
        UAC_ANDROID_PERMISSION,
        UAC_ANDROID_SCREEN_CAPTURE_REVOKE,
        UAC_RDP_TERMINAL_SESSION_WAIT,
        UAC_RDP_TERMINAL_SESSION_ACCEPT,
        UAC_RDP_TERMINAL_SESSION_DECLINES,
        UAC_RDP_TERMINAL_SESSION_EXPIRED,
    }

    /// <summary>
    /// Mouse and pen events of a control message.
    /// </summary>
    public enum JACK_WPARAM : uint
    {
        eJTMOUSEMOVE = 0x0200,
        eJTLBUTTONDOWN = 0x0201,
        eJTLBUTTONUP = 0x0202,
        eJTARMOUSEMOVE = 0x0300,
        eJTAPENMOUSEMOVE = 0x0400,
        eJTAPENLBUTTONDOWN = 0x0401,
        eJTAPENLBUTTONUP = 0x0402,
        eJTAPENMOUSEDRAGMOVE = 0x0403,
    }

    public static class iSrsConst
    {
        // The display ids of the two RDP modes over all monitors: one picture of them all, or one
        // window each (the session menus pass these two to ShowSwitchingRDPTMM).
        public const uint TMM_RDPAIO_ALL_MONITORS = 0xFFFFFFFF;
        public const uint TMM_RDPAIO_MULTI_MONITORS = 0xFFFFFFFE;

        public const uint DT_WM_REQ_USER_SELECT = 0x0410;

        // Clipboard commands of the V3 clipboard socket ("cmd").
        public const int SC_CP_CMD_COMPRESSOR = 1;
        public const int SC_CP_CMD_FILECP_HWND = 2;
        public const int SC_CP_CMD_FILECP_INTERVAL = 3;
        public const int SC_CP_CMD_HIT_LIMIT = 4;
        public const int SC_CP_CMD_UPDATE_COPY_LENGTH = 5;
    }

    public static class Devctrl
    {
        public enum USBD_CLASS_CODE
        {
            USB_DEVICE_CLASS_HUMAN_INTERFACE = 0x03,
            USB_DEVICE_CLASS_PRINTER = 0x07,
            USB_DEVICE_CLASS_SMART_CARD = 0x0B,
        }
    }

    /// <summary>
    /// Command names of the session menus.
    /// </summary>
    public static class UIEvents
    {
        public const string RSSwitchMonitors = "RSSwitchMonitors";
        public const string RSSwitchRDPTMMAIOPromo = "RSSwitchRDPTMMAIOPromo";
        public const string RSSwitchRDPTMMAIMPromo = "RSSwitchRDPTMMAIMPromo";
    }

    /// <summary>
    /// Result codes of the backend (20200 is success).
    /// </summary>
    public enum ServerResponseCode
    {
        BE_SUCCESS = 20200,
        BE_ERR_UNKNOWN = 40000,
        BE_SERVER_RSP_FAILED,
        BE_VERIFY_FAILED,
        BE_VerifyForDT_FAILED,
        BE_OAUTH_ERROR,
        BE_SESSION_CONFLICTED,
        BE_SRS_REQUIRE_UPGRADE,
        BE_UPD_VERIFY_ERROR,
        BE_UPD_TOKEN_ERROR,
        BE_UPD_ACCESS_TOKEN_ERROR,
        BE_UPD_NO_ROW_UPDATE,
    }

    /// <summary>
    /// The requests to the V3 client's API broker (SRAPIHandler), numbered as it reads them.
    /// </summary>
    public enum ApiEnumGetValue
    {
        Login = 1,
        SSO_XAuth = 2,
        InitSrc = 3,
        GetFeatures = 4,
        GetPolicaySrc = 6,
        GetComputerList = 7,
        CheckForUpdate = 8,
        UpdateAccessToken = 9,
        GetNotification = 11,
        SSO_XAuth_Result = 12,
        SSO_Revoke = 13,
        ResetPwd = 14,
    }

    public partial class DashboardTask
    {
        /// <summary>
        /// Separates the fields of a page command ("LaunchSession``uuid``type").
        /// </summary>
        public const string CmdParamSeparator = "``";

        /// <summary>
        /// The dashboard's timers, on the ids of BaseTask.TimerId.
        /// </summary>
        protected enum OnTimer
        {
            UpdateAccessToken = TimerId.UpdateAccessToken,
            DoVerify = TimerId.DoVerify,
            CheckUsbStub = TimerId.CheckUsbStub,
            CheckUsbStubTimeout = TimerId.CheckUsbStubTimeout,
            SaveNtfReadState = TimerId.SaveNotification,
            PlayInboxSound = TimerId.PlaySound,
            GetCloudNotification = TimerId.GetNotification,
        }
    }
}
