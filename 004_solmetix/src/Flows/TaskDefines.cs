using System;

namespace solmetix.Flows
{
    // The JSON messages between the hub (UITask) and its clients (BgTask), and those relayed to the
    // home process (DashboardTask). Both ends are this program, so the numbers only have to agree
    // with each other and with the plain numbers the code sends: a reply carries the number of its
    // request ("Response" = "Request"), the home menu is 15, the account menu 23, the client count
    // 19, a removed client 21, log lines UIReqTag.Log (3).

    /// <summary>
    /// Requests the hub handles.
    /// </summary>
    public enum RequestType
    {
        UITemplate = 1,
        UIDataSync = 2,
        UIClose = 3,
        SetWindowState = 4,
        CommnadAction = 5,
        NotificationFromBase = 6,
        PlayVideo = 7,
        ChangeTheme = 8,
        MenuItemsForTab = 9,
        WindowDimension = 10,
        CleanClipboard = 11,
        UpdateVoiceCallMenu = 12,
        MenuItemsForHome = 15,
        TabIconState = 16,
        ClientCount = 19,
        MenuItemsForAccount = 23,
    }

    /// <summary>
    /// Requests a client sends: to the hub (the RequestType of the same number) or relayed to the
    /// home process (the UIRequestType of the same number).
    /// </summary>
    public enum RequestTag
    {
        Request_UITemplate = RequestType.UITemplate,
        Request_UISync = RequestType.UIDataSync,
        Request_TabClose = RequestType.UIClose,
        Request_SetWindowState = RequestType.SetWindowState,
        Request_TabControlMenuAction = RequestType.CommnadAction,
        Request_RenewAndInsertMenuForTab = RequestType.MenuItemsForTab,
        Request_SetDimension = RequestType.WindowDimension,
        Request_SyncCleanClipboard = RequestType.CleanClipboard,
        Request_ToggleTabIcon = RequestType.TabIconState,

        Request_SessionConnectInfo = UIRequestType.Connect_Info,
        SessionStatusUpdate = UIRequestType.Update_Session_Status,
        Request_RunDiagnostic = UIRequestType.RunDiagTool,
        Request_ResetLastInputTick = UIRequestType.NotifyActivityChanged,
        Request_ProxyLaunch = UIRequestType.ProxyLaunch,
    }

    /// <summary>
    /// The hub's replies about one tab.
    /// </summary>
    public enum ResponseTag
    {
        Response_RequestCloseTab = RequestType.UIClose,
        Response_SetWindowState = RequestType.SetWindowState,
        Response_TabControlMenuClicked = RequestType.CommnadAction,
        Response_SetDimension = RequestType.WindowDimension,
    }

    /// <summary>
    /// Messages to a whole session process.
    /// </summary>
    public enum EventTag
    {
        SessionTheme = RequestType.ChangeTheme,
        SessionClipboardNotification = RequestType.CleanClipboard,
        SessionVoice = RequestType.UpdateVoiceCallMenu,
        UIAlertMessageBox = 18,
        SessionClipboard = 27,
        SessionAccessToken = 28,
        SessionConnectInfo = UIRequestType.Connect_Info,
    }

    /// <summary>
    /// Requests relayed to the home process.
    /// </summary>
    public enum UIRequestType
    {
        Log = 3,
        Client_Socket_Removed = 21,
        Connect_Info = 30,
        Update_Session_Status = 31,
        RunDiagTool = 32,
        NotifyActivityChanged = 33,
        ProxyLaunch = 34,
        Notify_Refresh_Token = 35,
    }

    /// <summary>
    /// Replies the home process reads: a template shown (the reply to Request_UITemplate), the
    /// number of session clients; and the results of its own commands: the cloud's OK, or 0 where a
    /// command had no answer of the cloud to give.
    /// </summary>
    public enum UIRespDefs
    {
        UI_RESP_SHOW = RequestType.UITemplate,
        UI_RESP_CLIENT_COUNT_IN_ALL_SESSIONS = RequestType.ClientCount,

        UI_RESP_EXECUTE_CMD_FAILED = -1,
        UI_RESP_EXECUTE_CMD_SUCCEEDED = ServerResponseCode.BE_SUCCESS,
        UI_RESP_EXECUTE_CMD_NOBODYHOME = 0,
    }

    [Flags]
    public enum UI_POS_FLAGS : uint
    {
        NONE = 0,
        MAXIMIZED = 1,
        FULLSCREEN = 2,
    }

    /// <summary>
    /// Which saved window placement a window uses.
    /// </summary>
    public enum WindowSubType : uint
    {
        DefaultWindow = 0,
        TabProtalWindow,
        TabSosWindow,
        TabOptionConfigWindow,
        TabChatWindow,
        FileTransferWindow,
    }
}
