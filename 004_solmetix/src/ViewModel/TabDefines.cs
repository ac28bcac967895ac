using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using solmetix.Flows;

namespace solmetix.ViewModel
{
    /// <summary>
    /// A tab (or a stand-alone window) as the hub and the tasks see it; TabBase implements it.
    /// </summary>
    public interface ITabBase
    {
        ITabBase Parent { get; set; }
        string UIKey { get; set; }
        string TabName { get; set; }
        int TabNumber { get; set; }
        string TabTipsExtraInfo1_1 { get; set; }
        string TabTipsExtraInfo1_2 { get; set; }
        string TabTipsExtraInfo1_3 { get; set; }
        string TabTipsExtraInfo2 { get; set; }
        string Message { get; set; }
        IntPtr HWNDAttached { get; set; }
        IntPtr HWNDTabWin { get; set; }
        bool IsSelected { get; set; }
        bool IsPinned { get; set; }
        bool IsActivated { get; set; }
        bool IsClosing { get; set; }
        bool IsHome { get; set; }
        bool TerminateMeAfterClose { get; set; }
        bool PageLoaded { get; set; }
        string AutomationId { get; set; }
        int MinWinWidth { get; set; }
        int MinWinHeight { get; set; }
        Action TabClosedHandler { get; set; }
        Action InvalidateVisualHandler { get; set; }
        void SetIcon(TabIconId id, bool visible);
        bool SetPropValue(string name, string value);
        bool SetPropValue(string name, object value);
        bool BgCommandAction(string Action);
        void OnTabDisconnect(solmetix.Sessions.DISCONNECT_REASON reason);
    }

    /// <summary>
    /// A tab whose page is driven by a background task (its process's BgTask).
    /// </summary>
    public interface ITabContentTask
    {
        BgTask BackgroundTask { get; set; }
    }

    /// <summary>
    /// A view model that may live in a window of its own instead of a docking tab.
    /// </summary>
    public interface IStandAloneWndModel
    {
        bool StandAloneWindow { get; set; }
        Window ParentWindow { get; set; }
    }

    public interface IThemeAware
    {
        Action OnThemeRefresh { get; set; }
    }

    /// <summary>
    /// A view model shown as a layer over a SessionWnd page.
    /// </summary>
    public interface IFloatingLayerViewModel
    {
        string LayerName { get; set; }
        bool ReuseExistingLayer { get; set; }
        TaskCompletionSource<string> ShowingTaskCompletionSource { get; set; }
        int DisplayDuration { get; set; }
        void ApplySettingTo(Border border);
    }

    /// <summary>
    /// Template ids of the tabs (TabViewModelFactory). The id is in the low byte (TemplateIdMask);
    /// Container is the top bit, added to the id of a window whose container has no main view model
    /// yet, and the hub makes a TabContainer for any id that carries it. OptionConfig 6 and Home 8
    /// are the numbers UITask reads; the others are this build's own. The computer list is the
    /// home page: its id is Home's, and the SOS page's, the home page in SOS mode, is HomeOrg's: the
    /// ids the hub echoes in its show reply and DashboardTask takes as the home tab's first show.
    /// </summary>
    public enum UITemplate : int
    {
        Unknown = 0,
        Login = 1,
        Remote = 2,
        FileTransfer = 3,
        CommandPrompt = 4,
        Chat = 5,
        OptionConfig = 6,
        PerformanceStatus = 7,
        Home = 8,
        HomeOrg = Sos,
        Sos = 10,
        ServiceDesk = 11,
        WebView = 12,
        Feedback = 13,
        TwoStepVerification = 14,
        Inbox = 15,
        Sample = 16,
        ComputerList = Home,
        TemplateIdMask = 0xFF,
        Container = unchecked((int)0x80000000),
    }

    public enum TabIconId
    {
        ComputerList,
        SessionRemote,
        SessionFile,
        SessionChat,
        SessionSsh,
        SessionSos,
        ServiceDesk,
        Setting,
        SystemTool,
        RunTask,
        Recording,
    }

    public enum ModalMsgBoxType
    {
        Common,
        OneButton,
        OKCancel,
        OKCancelWithAlert,
        OKCancelWithCheckbox,
        YesNo,
        YesNoWithTextInput,
        YesNoYesAllCancel,
        AgreeCancel,
        DeleteOrCancel,
        DisconnectOK,
        SaveOrDiscard,
        SaveAndCloseChat,
        SaveAndCloseCmpt,
        TextInput,
        TextInputWithHint,
        UpdateNow,
        LearnMore,
        PoorNetwork,
        ClipboardSyncCancel,
        AddNewComputer,
        LowestTranslucentMask,
        SosArText,
        RemotePrintUnsupportFormat,
        RdpFTWarningMsg,
        OverwriteRequest,
        OverwriteRequestWithoutApplyAll,
        TrialOwner,
        TrialMember,
        SbaTrialWithLink,
    }

    public enum AnimationViewIconType
    {
        Loading,
        LoadingWithoutMask,
        Hourglass,
        HourglassWithoutMask,
        Error,
        SessionConnecting,
        SosAndroid,
        SosiOS,
    }

    /// <summary>
    /// The toolbar layout of a remote session, by the kind of device on the other end.
    /// </summary>
    public enum ToolbarMode
    {
        Unknown,
        Windows,
        WindowsRDP,
        WinSos,
        Mac,
        MacSos,
        Linux,
        iOS,
        iOS_AR,
        Android,
        AndroidAR,
        AndroidSos,
        WebOS,
        HTML5,
        VNC,
        MDS_Gateway,
    }
}

namespace solmetix.Components
{
    /// <summary>
    /// How SessionWnd shows a floating layer.
    /// </summary>
    public enum NotificationType
    {
        FullPageWithSolidBackground,
        FullPageWithTranslucentBackground,
        FullPageWithLowestTranslucentBackground,
        FloatingPanel,
        PopupDialog,
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// A tab that shows one monitor of the remote computer.
    /// </summary>
    public interface IVideoPlay
    {
        uint DisplayId { get; set; }
        uint MonitorIdx { get; set; }
        bool CloseIndependently { get; set; }
        System.Drawing.Size Resolution { get; set; }
        IntPtr VideoHWnd { get; set; }
        IntPtr VideoHWndSpare { get; set; }
        string UIKey { get; set; }
    }

    /// <summary>
    /// A tab that belongs to another (its parent's UI key).
    /// </summary>
    public interface ISubordinateTab
    {
        string ParentTabKey { get; set; }
    }

    /// <summary>
    /// A page that leaves an alert for its task to show.
    /// </summary>
    public interface IUIAlert
    {
        string AlertCaption { get; set; }
        string AlertMessage { get; set; }
        ModalMsgBoxType AlertMsgBoxType { get; set; }
    }

    public interface IConsoleRender
    {
        ConsoleRenderInitDelegate ConsoleRenderInit { get; set; }
        ConsoleRenderGetDisplayWidthDelegate ConsoleRenderGetDisplayWidth { get; set; }
        ConsoleRenderGetDisplayHeightDelegate ConsoleRenderGetDisplayHeight { get; set; }
        ConsoleRenderWriteDelegate ConsoleRenderWrite { get; set; }
    }

    public delegate int ConsoleRenderInitDelegate();
    public delegate Int16 ConsoleRenderGetDisplayWidthDelegate();
    public delegate void ConsoleRenderWriteDelegate(byte[] data, int len);

    // The remote tab's hooks into its page.
    public delegate void TryKeyboardHookDelegate(bool enable);
    public delegate void ZoomOptionChangedDelegate();
    public delegate void OnRecvClipboardInfoDelegate(string info);
    public delegate void InitWatermarkDelegate(solmetix.Cloud.ApiResultServiceGet.ServiceGetResultData.ApiResultServiceToken.WatermarkInfo info);

    [Flags]
    public enum RestoreWindowOptions
    {
        None = 0,
        Dimension = 1,
        WindowState = 2,
        FullScreen = 4,
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// The view model of a tab window: its tabs.
    /// </summary>
    public interface IViewModelBase
    {
        System.Collections.ObjectModel.ObservableCollection<ITabBase> ItemCollection { get; set; }
        ITabBase SelectedTab { get; set; }
        void MigrateItemsFrom(IViewModelBase vm);
    }

    public interface IViewModelMain : IViewModelBase
    {
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// The kind of tab a task asks to be made (RequestUICreate).
    /// </summary>
    public enum TabType
    {
        tabRemote,
    }

    /// <summary>
    /// What a remote tab is made with: its window's title, the session's connection and the
    /// index of its monitor.
    /// </summary>
    public class TabRemoteInitParam
    {
        public string WindowTitle { get; set; } = string.Empty;
        public solmetix.Sessions.SESSION_OPTION ConnectionType { get; set; } = solmetix.Sessions.SESSION_OPTION.UNKNOWN;
        public uint TabIndex { get; set; } = 0;
    }
}
