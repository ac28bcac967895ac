/*
 * Defines the action names used across the view models as string constants. The class has no state
 * and no methods. Each member is a `const`, so its value is compiled into every place that reads
 * it. A changed value only takes effect once those callers are rebuilt, and any code or markup
 * that spells the literal directly stops matching. These plain strings are the same type that the
 * full-page dialog's key map passes to CommandAction.Execute.
 */
using System.Linq;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Every member is a `const`, which C# treats as static, so members are read through the type
    /// name, such as CommandActions.CloseTab. An instance of this class gives no access to them.
    /// </summary>
    public class CommandActions
    {
        /// <summary>
        /// In most members the value is the name spelled exactly. A search for the name usually
        /// finds the literal, but RSShare, SyncToolBar and the RSVideoProfile constants are
        /// exceptions whose values differ from their names.
        /// </summary>
        public const string UnderConstruction = "UnderConstruction";

        public const string CloseAndBack2V3NextTime = "CloseAndBack2V3NextTime";

        /// <summary>
        /// Unlike the action names, this value is a two-character token made of two backticks. Any
        /// code that joins or splits text on it must use the whole string, because a single
        /// backtick is not this value.
        /// </summary>
        public const string Splitter = "``";

        /// <summary>
        /// These two values are all lowercase, while ResumeVideo just below is PascalCase. String
        /// `==` and `switch` compare ordinally and case-sensitively, so a literal "VideoStart"
        /// would not equal this constant.
        /// </summary>
        public const string VideoStart = "videostart";
        public const string VideoStop = "videostop";
        public const string ResumeVideo = "ResumeVideo";

        /// <summary>
        /// The file-window values are the words of the name run together in lowercase. Code that
        /// compares them must use the constant or this exact lowercase text.
        /// </summary>
        public const string UpdateMenuFileWndOnline = "updatemenufilewndonline";
        public const string UpdateMenuFileWndShutdown = "updatemenufilewndshutdown";
        public const string UpdateMenuFileWndOffline = "updatemenufilewndoffline";
        public const string ForceCloseFileWnd = "forceclosefilewnd";

        /// <summary>
        /// The session-window values follow the same lowercase pattern as the file-window group
        /// above, so they must not be recased to match the PascalCase members further down.
        /// </summary>
        public const string UpdateMenuSessionWndOnline = "updatemenusessionwndonline";
        public const string UpdateMenuSessionWndOffline = "updatemenusessionwndoffline";
        public const string UpdateMenuSessionWndOpened = "updatemenusessionwndopened";
        public const string UpdateMenuSessionWndClosed = "updatemenusessionwndclosed";


        /// <summary>
        /// The value is lowercase, unlike most of the constants declared after it.
        /// </summary>
        public const string WindowMinimized = "windowminimized";

        /// <summary>
        /// The value "closetab" is lowercase, while its neighbours CloseWindow,
        /// SplitTabFromThisWindow and MergeAllTabsIntoThisWindow keep PascalCase values. Changing
        /// either casing alters which literal strings match.
        /// </summary>
        public const string CloseTab = "closetab";
        public const string CloseWindow = "CloseWindow";
        public const string SplitTabFromThisWindow = "SplitTabFromThisWindow";
        public const string MergeAllTabsIntoThisWindow = "MergeAllTabsIntoThisWindow";

        /// <summary>
        /// The value is lowercase, like the window-menu group above.
        /// </summary>
        public const string ClosePerformanceStatusWindow = "closeperformancestatuswindow";

        public const string ShrinkRootGrid = "ShrinkRootGrid";
        public const string RestoreRootGrid = "RestoreRootGrid";
        public const string Bring2Foreground = "Bring2Foreground";

        //internal action
        public const string ToolbarDisConn = "ToolbarDisConn";
        public const string Reconnect = "Reconnect";
        /// <summary>
        /// The value is "ToolbarShare", not "RSShare". Code that compares against a literal must
        /// use "ToolbarShare", and a text search for "RSShare" will not find places that spell the
        /// value out.
        /// </summary>
        public const string RSShare = "ToolbarShare";
        public const string RSStartRecording = "RSStartRecording";
        public const string RSStopRecording = "RSStopRecording";
        public const string RSFullScreen = "RSFullScreen";
        public const string RSRequestFullScreen = "RSRequestFullScreen";
        public const string RSCancelFullScreen = "RSCancelFullScreen";
        public const string FullScreenIfSingleTab = "FullScreenIfSingleTab";
        /// <summary>
        /// The value keeps the underscores and uppercase letters exactly as shown, so a matching
        /// literal must use the same characters.
        /// </summary>
        public const string RSALT_CTRL_DEL = "RSALT_CTRL_DEL";

        public const string ShowToolbar = "ShowToolbar";
        public const string HideToolbar = "HideToolbar";

        public const string URILaunchRemoteSession = "URILaunchRemoteSession";
        public const string StopFileManager = "StopFileManager";
        public const string UpdateDimension = "UpdateDimension";
        public const string SendSessionNote = "SendSessionNote";
        /// <summary>
        /// "SendSessionNote" is the leading part of this value and of the next one. Only a
        /// whole-string comparison keeps the three apart; a StartsWith test for SendSessionNote
        /// would accept all three.
        /// </summary>
        public const string SendSessionNoteAndKeepOpen = "SendSessionNoteAndKeepOpen";
        public const string SendSessionNoteSilently = "SendSessionNoteSilently";
        public const string SwitchSessionNotePanel = "SwitchSessionNotePanel";
        /// <summary>
        /// ShowSessionNotePanel is likewise the leading part of ShowSessionNotePanelWithMask, so
        /// the two are separate keys only under whole-string matching.
        /// </summary>
        public const string ShowSessionNotePanel = "ShowSessionNotePanel";
        public const string ShowSessionNotePanelWithMask = "ShowSessionNotePanelWithMask";

        public const string ForceDisconnect = "ForceDisconnect";
        public const string ShowSQIWarningMsgBox = "ShowSQIWarningMsgBox";

        public const string VoiceCallClick = "VoiceCallClick";
        public const string VoiceCallMuteMic = "VoiceCallMuteMic";
        public const string VoiceCallMutePlayer = "VoiceCallMutePlayer";
        /// <summary>
        /// This is a different value from RSVoiceCallStop further down. The two are unrelated keys
        /// to any equality check.
        /// </summary>
        public const string VoiceCallStop = "VoiceCallStop";

        public const string DisconnectOtherSessions = "DisconnectOtherSessions";

        public const string RSFileTransfer = "RSFileTransfer";
        public const string FileOverwritten = "FileOverwritten";
        public const string SkipFileOverwritten = "SkipFileOverwritten";
        public const string ShowFTProgress = "ShowFTProgress";
        public const string HideFTProgress = "HideFTProgress";
        public const string CancelFT = "CancelFT";
        public const string RdpFTWarningMsg = "RdpFTWarningMsg";

        public const string RSBlankScreen = "RSBlankScreen";
        public const string RSLockMouseKeyboard = "RSLockMouseKeyboard";
        public const string RSPasteClipAsKeyboard = "RSPasteClipAsKeyboard";
        public const string RSClipboardSyncUpstream = "RSClipboardSyncUpstream";
        public const string RSClipboardSyncDownstream = "RSClipboardSyncDownstream";
        public const string RSShareMyDesktop = "RSShareMyDesktop";
        public const string RSSwitchKeyboardMap = "RSSwitchKeyboardMap";
        /// <summary>
        /// RSSwitchKeyboardMap is the leading part of this value. They differ only by the trailing
        /// "2", so both are needed as separate keys.
        /// </summary>
        public const string RSSwitchKeyboardMap2 = "RSSwitchKeyboardMap2";

        public const string RSVoiceCallStart = "RSVoiceCallStart";
        public const string RSVoiceCallStop = "RSVoiceCallStop";
        public const string RSRemoteUSBEnable = "RSRemoteUSBEnable";
        /// <summary>
        /// RSRemoteUSBEnable is the leading part of this value, so a prefix test for the first
        /// would also match this one.
        /// </summary>
        public const string RSRemoteUSBEnableSilently = "RSRemoteUSBEnableSilently";
        public const string RSWacomBridgeEnable = "RSWacomBridgeEnable";
        public const string RSRemoteStylus = "RSRemoteStylus";

        public const string RSRemoteMicEnable = "RSRemoteMicEnable";
        public const string RSRemoteMicDisable = "RSRemoteMicDisable";

        public const string RSRemoteCameraEnable = "RSRemoteCameraEnable";
        public const string RSRemoteCameraDisable = "RSRemoteCameraDisable";

        public const string RSAudioQuality = "RSAudioQuality";
        /// <summary>
        /// RSAudioQuality is the leading part of this value. Whole-string comparison is what tells
        /// the two apart.
        /// </summary>
        public const string RSAudioQualityMute = "RSAudioQualityMute";

        public const string RSKBSelronoShortcut = "RSKBSelronoShortcut";
        public const string RSKBSystemShortcut = "RSKBSystemShortcut";
        public const string RSKBReleasingShortcut = "RSKBReleasingShortcut";
        public const string RSKBRemapCtrlShortcut = "RSKBRemapCtrlShortcut";

        public const string RSAndroidLightUp = "RSAndroidLightUp";
        public const string SaveGroupExpandState = "SaveGroupExpandState";

        public const string RSShowRemoteCursor = "RSShowRemoteCursor";
        public const string RSShowPerformance = "RSShowPerformance";
        /// <summary>
        /// This value is the leading part of RSViewOnlyPen, RSViewOnlyLaserPointer and
        /// RSViewOnlyAnnotationLeave. A prefix test for it would accept all four.
        /// </summary>
        public const string RSViewOnly = "RSViewOnly";
        public const string RSViewOnlyPen = "RSViewOnlyPen";
        public const string RSViewOnlyLaserPointer = "RSViewOnlyLaserPointer";
        public const string RSScreenOptionClear = "RSScreenOptionClear";
        public const string RSViewOnlyAnnotationLeave = "RSViewOnlyAnnotationLeave";

        public const string RSSwitchFrameRate = "RSSwitchFrameRate";
        public const string RSSwitchScreenPercentage = "RSSwitchScreenPercentage";
        public const string RSSwitchZoomOption = "RSSwitchZoomOption";
        public const string RSSwitchZoomToFit = "RSSwitchZoomToFit";
        public const string RSSwitchZoomToOriginal = "RSSwitchZoomToOriginal";
        public const string RSZoomIn = "RSZoomIn";
        public const string RSZoomOut = "RSZoomOut";
        public const string RSResolutionChanged = "RSResolutionChanged";
        /// <summary>
        /// These four values drop the RS prefix that the constant names carry.
        /// "VideoProfileBestQuality" is also the leading part of
        /// "VideoProfileBestQualityWithYUV444", so only exact comparison separates those two.
        /// </summary>
        public const string RSVideoProfileBestQualityWithYUV444 = "VideoProfileBestQualityWithYUV444";
        public const string RSVideoProfileBestQuality = "VideoProfileBestQuality";
        public const string RSVideoProfileOriginal = "VideoProfileOriginal";
        public const string RSVideoProfileBestSpeed = "VideoProfileBestSpeed";

        public const string RSSwitchMonitors = "RSSwitchMonitors";
        public const string RSSwitchNextMonitor = "RSSwitchNextMonitor";
        public const string RSSwitchPreviousMonitor = "RSSwitchPreviousMonitor";

        /// <summary>
        /// These two values differ in a single letter, O here against M on the next line. A literal
        /// typed by hand can easily hit the other key.
        /// </summary>
        public const string RSSwitchRDPTMMAIOPromo = "RSSwitchRDPTMMAIOPromo";
        public const string RSSwitchRDPTMMAIMPromo = "RSSwitchRDPTMMAIMPromo";

        public const string RSBack = "RSBack";
        public const string RSHome = "RSHome";
        public const string RSOverview = "RSOverview";
        public const string RSMenu = "RSMenu";
        public const string RSRotateLeft = "RSRotateLeft";
        public const string RSRotateRight = "RSRotateRight";

        public const string ARPause = "ARPause";
        public const string ARFlashlight = "ARFlashlight";
        /// <summary>
        /// The four erase actions are separate values, and none is the leading part of another, so
        /// a prefix test would not confuse them.
        /// </summary>
        public const string AREraseAll = "AREraseAll";
        public const string AREraseMine = "AREraseMine";
        public const string AREraseUsers = "AREraseUsers";
        public const string AREraseSelected = "AREraseSelected";
        public const string ShowSosArListPanel = "ShowSosArListPanel";
        public const string CloseArListSidePanel = "CloseArListSidePanel";
        public const string ARDrawLine = "ARDrawLine";
        public const string ARDrawArrow = "ARDrawArrow";
        public const string ARDrawEllipse = "ARDrawEllipse";
        public const string ARDrawText = "ARDrawText";
        public const string ARSelectObject = "ARSelectObject";
        public const string ARUndo = "ARUndo";

        public const string ShowChatPopup = "ShowChatPopup";
        public const string HideChatPopup = "HideChatPopup";
        public const string RSChatMsgEnter = "RSChatMsgEnter";

        public const string SaveChat = "SaveChat";
        public const string SaveAndCloseChat = "SaveAndCloseChat";

        public const string SaveConsole = "SaveConsole";
        public const string SaveAndCloseCmpt = "SaveAndCloseCmpt";

        public const string RSAutoLoginConfirm = "RSAutoLoginConfirm";
        public const string RSAutoLoginCancel = "RSAutoLoginCancel";

        /// <summary>
        /// The value is "SyncRemoteSessionToolBar", not "SyncToolBar", so a literal comparison must
        /// use the longer text.
        /// </summary>
        public const string SyncToolBar = "SyncRemoteSessionToolBar";

        public const string RSShowModalMessage = "RSShowModalMessage";
        public const string RSShowModalessMessage = "RSShowModalessMessage";
        public const string OK = "OK";
        public const string OKWithCheckbox = "OKWithCheckbox";
        public const string Cancel = "Cancel";
        /// <summary>
        /// The value "Close" is the leading part of CloseWindow, CloseAllSessions, CloseWarningBar
        /// and other values, and "OK" is the leading part of OKWithCheckbox. Only whole-string
        /// equality keeps these short values apart.
        /// </summary>
        public const string Close = "Close";

        //sos
        public const string PrintScreenRemote = "PrintScreenRemote";
        public const string PrintScreenLocal = "PrintScreenLocal";
        public const string CloseWarningBar = "CloseWarningBar";
        public const string ClickWarningBar = "ClickWarningBar";

        public const string QIDoNotShowAgain = "QIDoNotShowAgain";
        public const string RunDiagnosticTool = "RunDiagnosticTool";
        /// <summary>
        /// These two values are separate from NormalReboot and Reboot2SafeMode declared later. The
        /// pairs are different keys even though their names are alike.
        /// </summary>
        public const string SosNormalReboot = "SosNormalReboot";
        public const string SosSafeModeReboot = "SosSafeModeReboot";
        public const string SosSwitchUser = "SosSwitchUser";
        public const string SosReconnectAsAdmin = "SosReconnectAsAdmin";

        public const string EnterOSCByClient = "EnterOSCByClient";
        public const string EnterOSCByRemote = "EnterOSCByRemote";
        public const string RemotePrintSaveFile = "RemotePrintSaveFile";

        public const string ShowMessage = "ShowMessage";
        public const string TrialNow = "TrialNow";
        public const string TrialClose = "TrialClose";
        public const string SosArTextSend = "SosArTextSend";
        public const string HideClipboardSyncAlert = "HideClipboardSyncAlert";
        public const string DeviceRedirectionOK = "DeviceRedirectionOK";
        #region === MenuBar command ===

        /************************
        Account menu bar
         *************************/
        public const string Login = "Login";
        /// <summary>
        /// "Cancel" is the leading part of this value and of CancelFT, so the three are distinct
        /// only under exact comparison.
        /// </summary>
        public const string CancelLogin = "CancelLogin";
        public const string Logout = "Logout";
        public const string ForceLogout = "ForceLogout";
        public const string ForgotPwd = "ForgotPwd";

        /*********************
        Computers
         **********************/

        public const string LaunchSession = "LaunchSession";
        public const string CloseAllSessions = "CloseAllSessions";
        /// <summary>
        /// This value is named as a prefix and ends with a hyphen that is part of the value. For
        /// example, "filter-" + "abc" gives "filter-abc", and Substring(SearchPrefix.Length) skips
        /// 7 characters to return "abc". No other value here begins with "filter-", so a prefix
        /// check on it cannot catch an action name.
        /// </summary>
        public const string SearchPrefix = "filter-";
        public const string Refresh = "Refresh";
        public const string StatusFavorites = "StatusFavorites";
        public const string StatusAll = "StatusAll";
        /// <summary>
        /// StatusOnline and StatusOffline differ only in their middle part, so each must be spelled
        /// exactly where it is compared.
        /// </summary>
        public const string StatusOnline = "StatusOnline";
        public const string StatusConnecting = "StatusConnecting";
        public const string StatusOffline = "StatusOffline";
        public const string FieldFilter = "FieldFilter";
        public const string ClearAllFieldFilter = "ClearAllFieldFilter";
        public const string SortBy = "SortBy";
        /// <summary>
        /// ColumnAscending and ColumnDescending are separate values that share only the "Column"
        /// start.
        /// </summary>
        public const string ColumnAscending = "ColumnAscending";
        public const string ColumnDescending = "ColumnDescending";
        /*********************
        Tools
         **********************/
        public const string ConnectionPool = "ConnectionPool";
        public const string RdsPool = "RdsPool";
        public const string UserPreference = "UserPreference";
        public const string SwitchAccount = "SwitchAccount";

        public const string GotoOption = "GotoOption";
        public const string ShowCommonComputerList = "ShowCommonComputerList";
        public const string ShowScheduleAccessComputerList = "ShowScheduleAccessComputerList";
        /*********************
        Help
         **********************/
        public const string GearInfo = "GearInfo";

        /*********************
        For view model communication
         **********************/
        public const string GotoComputerList = "GotoComputerList";
        public const string GotoSos = "GotoSos";
        public const string GotoServiceDesk = "GotoServiceDesk";
        public const string GotoInbox = "GotoInbox";
        public const string InboxMenuProperties = "InboxMenuProperties";
        public const string InboxMenuVisible = "InboxMenuVisible";
        public const string GotoWebConsole = "GotoWebConsole";
        /// <summary>
        /// GotoWebConsole is the leading part of this value, so the two are told apart only by
        /// whole-string matching.
        /// </summary>
        public const string GotoWebConsoleByToolbar = "GotoWebConsoleByToolbar";
        public const string ThemeChanged = "ThemeChanged";

        #endregion

        #region === action in context menu ===

        public const string AddNewSrs = "AddNewSrs";
        public const string AddMyCalendar = "AddMyCalendar";
        public const string OpenUrl = "OpenUrl";
        public const string ExpandOrCollapseViewSettings = "ExpandOrCollapseViewSettings";
        public const string ExpandAllGroup = "ExpandAllGroup";
        public const string CollapseAllGroup = "CollapseAllGroup";
        public const string GiveUsFeedback = "GiveUsFeedback";
        public const string ShowAssignGroup = "ShowAssignGroup";
        public const string SetDefaultGroup = "SetDefaultGroup";
        public const string AddShortcut = "AddShortcut";
        public const string InstallDeviceRedirectionDriver = "InstallDeviceRedirectionDriver";

        #endregion

        #region === web content page ===
        /***************
         * url webview changed commands below 
         ***************/
        public const string GoToAccountPage = "GoToAccountPage";
        public const string GoToAboutPage = "GoToAboutPage";
        public const string GetTeamList = "GetTeamList";
        public const string SwitchTeam = "SwitchTeam";
        public const string UpdateShowInboxUI = "UpdateShowInboxUI";

        public const string WebviewClose = "WebviewClose";
        #endregion

        #region === Command from service ===

        public const string RenameSrs = "RenameSrs";
        public const string ClickEditSrsName = "ClickEditSrsName";
        public const string UpdateSrsNote = "UpdateSrsNote";

        /// <summary>
        /// This value is the leading part of UpdateSrsNote above, so a prefix test for UpdateSrs
        /// would also accept the note action.
        /// </summary>
        public const string UpdateSrs = "UpdateSrs";

        public const string DisconnectSrs = "DisconnectSrs";
        public const string WakeUpSrs = "WakeUpSrs";
        public const string ClearOsc = "ClearOsc";
        public const string DeleteStreamer = "DeleteStreamer";
        public const string RestartStreamer = "RestartStreamer";
        /// <summary>
        /// These differ from SosNormalReboot and SosSafeModeReboot declared earlier. The two pairs
        /// are separate keys.
        /// </summary>
        public const string NormalReboot = "NormalReboot";
        public const string Reboot2SafeMode = "Reboot2SafeMode";
        public const string AssignGroup = "AssignGroup";
        public const string ResetUserIdleTick = "ResetUserIdleTick";
        public const string CheckServerConnectivity = "CheckServerConnectivity";
        public const string CheckServerStatus = "CheckServerStatus";
        public const string ShowBusinessSupport = "ShowBusinessSupport";
        public const string ShowSetupRemotePrint = "ShowSetupRemotePrint";
        public const string ShowSendDebugLog = "ShowSendDebugLog";
        public const string CheckForUpdate = "CheckForUpdate";
        public const string Show2SV = "Show2SV";
        public const string Verify2SV = "Verify2SV";
        public const string LaunchTaskManager = "LaunchTaskManager";
        public const string LaunchServiceManager = "LaunchServiceManager";
        public const string LaunchRegistryEditor = "LaunchRegistryEditor";
        public const string LaunchDeviceManager = "LaunchDeviceManager";
        /// <summary>
        /// LaunchRunTask, ShowRunTask and RunTask are three distinct values. RunTask is the
        /// trailing part of the other two, so an EndsWith test would match all three.
        /// </summary>
        public const string LaunchRunTask = "LaunchRunTask";

        public const string SosInviteTemplateCustomize = "SosInviteTemplateCustomize";
        public const string SosInviteTemplateNew = "SosInviteTemplateNew";
        public const string SosInviteTemplateDuplicate = "SosInviteTemplateDuplicate";
        public const string SosInviteTemplateDelete = "SosInviteTemplateDelete";
        public const string SosInviteTemplateSave = "SosInviteTemplateSave";
        /// <summary>
        /// Like the five template actions above it, this value starts with "SosInvite", so only an
        /// exact comparison singles it out.
        /// </summary>
        public const string SosInviteSendByEmail = "SosInviteSendByEmail";

        public const string GroupOp = "GroupOp";

        public const string ShowRunTask = "ShowRunTask";
        public const string RunTask = "RunTask";
        #endregion
    }
}
