/*
 * Builds and drives the toolbar and bound state of a remote-session tab. SetupToolbar creates the
 * whole menu tree once and keeps the items that later change in fields; the many Set* and Update*
 * methods then show, hide, enable, check or retitle those items as capabilities and states are
 * reported. Menu clicks carry Action strings, and PreUICommandHandle intercepts the zoom,
 * resolution and rotate ones to keep CurrentZoomPercentage and the checked zoom item in step.
 * Limited-feature alerts build up in a flag set that is turned into one tooltip and icon.
 * SetupToolbar must run before any method or setter that touches a menu field,
 * CurrentZoomPercentage included.
 */
using common;
using common.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using static solmetix.Controls.SOSARList;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Properties;
using solmetix.Sessions.Info;
using solmetix.Utilities;
using System.Threading.Tasks;
using System.Windows.Media;
using System.Collections.ObjectModel;
using System.Text.Json.Nodes;


namespace solmetix.ViewModel
{
    public partial class TabRemote : TabWithToolbar, ITabContentTask, ViewModel.IStandAloneWndModel, IVideoPlay
    {
        /// <summary>
        /// Created in the constructor, so it exists before SetupToolbar runs; the public setter
        /// lets a caller swap in another handler.
        /// </summary>
        public Utilities.KbdInputHandler InputHandler { get; set; }
        public FileTransferTaskBarViewModel FileTransferTaskBar { get; } = new FileTransferTaskBarViewModel();
        /// <summary>
        /// These strings are compared against ModelName, RadioGroup or Action values, for example
        /// by FindWithModelName in UpdateCursorMenu, SetAudioQualityMenu and UncheckMonitorMenu.
        /// Changing a value without changing the menu item that carries it makes those lookups find
        /// nothing.
        /// </summary>
        public const string KeyScreenOption = "ScreenSetting";
        public const string KeyMenuNextMonitor = "NextMonitor";
        public const string KeyMenuMonitors = "Monitors";
        public const string KeyMultiOneWindow = "MultiOneWindow";
        public const string KeyMultiMultiWindows = "MultiMultiWindows";
        public const string KeyScreenPercentage = "MenuPercentage";
        public const string KeyFullScreen = "MenuFullScreen";
        public const string KeyOriginalOption = "OriginalSize";
        public const string KeyZoomToFitOption = "KeyZoomToFitOption";
        public const string KeyGroupFrameRate = "FrameRate";
        public const string KeyFpsOverview = "FpsOverview";
        public const string KeyOptimizedFrameRate = "OptimizedFrameRate";
        public const string KeyTurboFrameRate = "TurboFrameRate";
        public const string KeyUltraHighFrameRate = "UltraHighFrameRate";
        public const string KeyHighFrameRate = "HighFrameRate";
        public const string KeyMediumFrameRate = "MediumFrameRate";
        public const string KeyLowFrameRate = "LowFrameRate";
        public const string KeyGroupVideoProfile = "VideoProfile";
        public const string KeyVideoProfileBestQualityWithYUV444 = "VideoProfileBestQualityWithYUV444";
        public const string KeyVideoProfileBestQuality = "VideoProfileBestQuality";
        public const string KeyVideoProfileOriginal = "VideoProfileOriginal";
        public const string KeyVideoProfileBestSpeed = "VideoProfileBestSpeed";
        public const string KeyGroupPercenttage = "Percentage";
        public const string KeyGroupMonitors = "Monitors";
        public const string KeyGroupZoomOption = "ZoomOption";
        public const string KeyGroupViewOnly = "ViewOnly";
        public const string KeyGroupViewOnlyAnnotation = "ViewOnlyAnnotation";
        public const string KeyChat = "Chat";
        public const string KeyAudioQualityOverview = "AudioQualityMenu";
        public const string KeyAudioQualityUltraHigh1 = "AudioQualityUltraHigh1";
        public const string KeyAudioQualityUltraHigh2 = "AudioQualityUltraHigh2";
        public const string KeyAudioQualityHigh = "AudioQualityHigh";
        public const string KeyAudioQualityMedium = "AudioQualityMedium";
        public const string KeyAudioQualityLow = "AudioQualityLow";
        public const string KeyAudioQualityMute = "AudioQualityMute";
        public const string KeyGroupTerminalSession = "TerminalSession";
        public const string KeyShowRemoteCursor = "ShowRemoteCursor";
        public const string KeyShowLocalCursor = "ShowLocalCursor";
        public const string KeyShowLocalRemoteCursor = "ShowLocalRemoteCursor";
        public const string KeyGroupCursor = "Cursors";

        /// <summary>
        /// Bit values, so several limits can be held at once in _limitedFunctions; SetLimitedAlert
        /// sets or clears them and SetLimitedAlertVisibility turns the combined set into tooltip
        /// text.
        /// </summary>
        [Flags]
        public enum LimitedFunctions { File = 0x1, CopyPaste = 0x2, AudioQuality = 0x4, RemoteControl = 0x8 };
        /// <summary>
        /// Zero means no limit is active and the extra-info icon is collapsed; this field changes
        /// only through SetLimitedAlert.
        /// </summary>
        private LimitedFunctions _limitedFunctions;

        /// <summary>
        /// Signature for OnVideoWndChanged: it takes the current video window handle and yields a
        /// handle asynchronously.
        /// </summary>
        public delegate Task<IntPtr> VideoWndChangeEventHandler(IntPtr hWndCurrent);

        /// <summary>
        /// Called by HandleHookEvent with true when the tab is selected, activated, has a window
        /// handle and the OSC is hidden, and with false otherwise; while it is null, hook handling
        /// is skipped.
        /// </summary>
        public TryKeyboardHookDelegate KeyboardHook;
        /// <summary>
        /// Raised from the CurrentZoomPercentage setter and after a resolution change; null is
        /// allowed and is checked before each call.
        /// </summary>
        public ZoomOptionChangedDelegate ZoomOptionChanged = null;
        public OnRecvClipboardInfoDelegate OnRecvClipboardInfo;
        public Action OnRefreshExtraInfo;
        public VideoWndChangeEventHandler OnVideoWndChanged;
        public Action SetFocusOnRemoteDesktop;
        public Action<bool, bool, bool, bool> OnShowSessionNote;
        public Action OnRefreshSQI;
        public System.Action OnThemeRefresh;
        public Action OnRefreshRemoteUsb;
        public Action<bool> OnShowMask;
        public Func<System.Drawing.Size> OnRenderSizeRetrieval;
        public Action<bool> OnShowCursor;
        public Action OnSetFocus;

        
        // Side note menu items
        public ToolMenuItem DisconnMenu;
        public ToolMenuItem TerminalSessionMenuItem;
        public ToolMenuItem TerminalSessionSpaceMenuItem;
        public ToolMenuItem NextMtrMenu;
        public ToolMenuItem NextMtrSpaceMenu;
        public ToolMenuItem MonitorMenu;
        public ToolMenuItem MonitorSpaceMenu;
        public ToolMenuItem FullScreenMenuItem;
        public ToolMenuItem ScreenSetMenu;
        public ToolMenuItem ZoomOptionMenu;
        public ToolMenuItem RecordMenu;
        public ToolMenuItem RecordSpaceMenu;
        public ToolMenuItem OriginalOptionMenu;
        public ToolMenuItem ZoomToFitOptionMenu;
        public ToolMenuItem FpsOverviewMenuItem;
        public ToolMenuItem FpsOptimizedMenuItem;
        public ToolMenuItem FpsTurboMenuItem;
        public ToolMenuItem FpsUltraHighMenuItem;

        public ToolMenuItem VideoProfileOverviewMenuItem;

        public ToolMenuItem ViewOnlyMenu;
        public ToolMenuItem ViewOnlyPenMenu;
        public ToolMenuItem ViewOnlyLaserPointerMenu;
        public ToolMenuItem ViewOnlyClearAllMenu;

        public ToolMenuItem SosArPauseDisplayMenuItem;
        public ToolMenuItem SosArPauseDisplaySpaceMenuItem;
        public ToolMenuItem SosArFlashlightMenuItem;
        public ToolMenuItem SosArFlashlightSpaceMenuItem;
        public ToolMenuItem SosArEraseAllMenu;
        public ToolMenuItem SosArDrawMenu;

        public ToolMenuItem CADMenu;
        public ToolMenuItem FileTransferMenu;
        public ToolMenuItem ChatMenu;
        public ToolMenuItem ChatSpaceMenu;
        public ToolMenuItem ActionsMenu;
        public ToolMenuItem BlankScreenMenuItem;
        public ToolMenuItem LockInputMenuItem;
        public ToolMenuItem PasteClipboardAsKeystrokesMenu;
        public ToolMenuItem ClipboardSyncMenu;
        public ToolMenuItem KeyboardShortCutMenu;
        public ToolMenuItem EnableSysShortcutMenu;
        public ToolMenuItem EnableSelronoShortcutMenu;
        public ToolMenuItem EnableReleasingShortcutMenu;
        public ToolMenuItem RemapCtrlShortcutMenu;
        public ToolMenuItem ClipboardSyncUpstremMenu;
        public ToolMenuItem ClipboardSyncDownstremMenu;
        public ToolMenuItem SelronoMappingMenuItem;
        public ToolMenuItem AlternativeMappingMenuItem;
        public ToolMenuItem RemoteStylusMenu;
        public ToolMenuItem RemoteMicMenuItem;
        public ToolMenuItem RemoteCameraMenuItem;
        public ToolMenuItem RemoteUSBMenuItem;
        public ToolMenuItem WacomBridgeMenuItem;
        public ToolMenuItem AudioQualityMenuItem;
        public ToolMenuItem AudioQualityMenuMute;
        public ToolMenuItem SessionNotesMenuItem;
        public ToolMenuItem VoiceCallMenuItem;
        public ToolMenuItem AndroidLightupMenuItem;

        /// <summary>
        /// Indexed by (int)VideoProfileMenu. SetupToolbar fills all four slots and then adds them
        /// in index order, so the enum order is the display order under the video profile item.
        /// </summary>
        private ToolMenuItem[] _menuVideoProfile = new ToolMenuItem[4];
        /// <summary>
        /// Indexed by (int)SosMenu. The six entries, two of them separators, are added to
        /// ActionsMenu in index order and all start collapsed until SetSosRelatedMenu shows them.
        /// </summary>
        private ToolMenuItem[] _menuSosRelated = new ToolMenuItem[6];
        private ToolMenuItem _menuPerformanceStatus;
        private ToolMenuItem _remoteUSBSplit;
        private ToolMenuItem _sessionNoteSplit;
        private ToolMenuItem _androidLightupSplit;
        /// <summary>
        /// Recomputed by UpdateRemoteMicUI, which sets it to true for the INIT and READY states,
        /// and read by UpdateVoiceCallUI to decide whether the mic item may be enabled.
        /// </summary>
        private bool _remoteMicEnabled;  // mic can work per device limitation
        /// <summary>
        /// Written by UpdateVoiceCallUI and read by UpdateRemoteMicUI, so while a call is on, the
        /// mic item stays disabled in the WAIT_INIT and ADM_DISABLE states.
        /// </summary>
        private bool _voiceCallEnabled;  // voice call enable

        /// <summary>
        /// Values double as indexes into _menuVideoProfile. SetVideoProfileMenuStates and
        /// SetVideoProfileOverviewTitle send Original, and any value outside the enum, through
        /// their default case.
        /// </summary>
        public enum VideoProfileMenu { BestQualityWithYUV444, BestQuality, Original, BestSpeed };
        /// <summary>
        /// Values double as indexes into _menuSosRelated, and they fix the order of these items in
        /// ActionsMenu.
        /// </summary>
        public enum SosMenu { NormalReboot, SafeModeReboot, Split1, SwitchUser, ReconnectAsAdmin, Split2 };
        /// <summary>
        /// The single value is the one group that SetMenuVisible(MenuGroup, bool) acts on.
        /// </summary>
        public enum MenuGroup { VideoProfile };

        private TaskCompletionSource<(string messageBoxResult, ModalMsgBoxViewModel vm)> _genericMsgBoxCompletionSource;
        public TaskCompletionSource<(string messageBoxResult, ModalMsgBoxViewModel vm)> GenericMessageBoxCompletionSource => _genericMsgBoxCompletionSource;

        /// <summary>
        /// Only names the model and creates the keyboard handler. No menu item exists until
        /// SetupToolbar runs, so the methods that use menu fields must wait for it.
        /// </summary>
        public TabRemote()
            : base()
        {
            ModelName = "TabRemote";
            InputHandler = new Utilities.KbdInputHandler();
        }

        /// <summary>
        /// Reports ModelName, which the constructor sets to TabRemote.
        /// </summary>
        public override string ModuleName
        {
            get
            {
                return ModelName;
            }
        }

        /// <summary>
        /// Builds the full toolbar. ToolMenuLeft gets the disconnect button and a divider; ToolMenu
        /// gets the view, monitor, Android, AR, recording, file and chat tools; ToolMenuRight gets
        /// the chat spacer, a divider and the Actions dropdown. Items that later methods change are
        /// kept in fields, and the rest are reached through FindWithTitle or FindWithModelName.
        /// Leaf items other than separators and spacers carry an Action string. BgCommandAction
        /// calls this again for SyncRemoteSessionToolBar.
        /// </summary>
        public override void SetupToolbar()
        {
            // ScreenOptionsIsChecked later mirrors its checked state onto this button through
            // SetPropValue.
            DisconnMenu = new IconMenuItem(Resources.IDS_TOOLBAR_DISCONNECT, "icon_toolbar_disconnect_default")
            {
                Parent = this,
                ModelName = "DisconnMenu",
                Key = "ScreenOptions",
                Action = "ToolbarDisConn"
            };
            ToolMenuLeft.Add(DisconnMenu);
            ToolMenuLeft.Add(new SpaceMenuItem() { IsVisible = Visibility.Visible });
            // Disabled and without a tooltip, so it serves only as a visual divider between the
            // disconnect button and the rest.
            ToolMenuLeft.Add(new IconMenuItem("line", "toolbar/divider") { IsEnabled = false, IsToolTipEnabled = false, Width = 18, IsSvg = false });
            // Starts disabled and collapsed. ConstructTerminalMenu fills it with one child per
            // terminal session, and SetTerminalSessionMenu shows and enables it together with its
            // spacer.
            TerminalSessionMenuItem = new IconMenuItem(Resources.IDS_TOOLBAR_TERMINALSESSION, "icon_toolbar_terminal_session")
            {
                Parent = this,
                ModelName = "ShareMenu",
                Action = "ToolbarShare",
                IsEnabled = false,
                IsVisible = Visibility.Collapsed,
                Width = 44,
                Flags = new BitFlags("21020")
            };
            ToolMenu.Add(TerminalSessionMenuItem);
            // Carries the same flags string as the terminal item, and SetTerminalSessionMenu
            // toggles the spacer and the item together.
            TerminalSessionSpaceMenuItem = new SpaceMenuItem() { IsVisible = Visibility.Collapsed, Flags = new BitFlags("21020") }; // this is a hack
            ToolMenu.Add(TerminalSessionSpaceMenuItem);
            NextMtrMenu = new IconMenuItem(Resources.IDS_TOOLBAR_NEXT_MONITOR, "icon_toolbar_next_monitordefault")
            {
                Parent = this,
                ModelName = KeyMenuNextMonitor,
                Action = "RSSwitchNextMonitor",
                IsVisible = Visibility.Visible,
                Flags = new BitFlags("707f9")
            };
            ToolMenu.Add(NextMtrMenu);
            // Takes NextMtrMenu.Flags so the spacer follows the same flag set as the button it
            // separates.
            NextMtrSpaceMenu = new SpaceMenuItem() { IsVisible = Visibility.Visible, Flags = NextMtrMenu.Flags }; // this is a hack
            ToolMenu.Add(NextMtrSpaceMenu);
            // No children are added here. SetMonitorMenu and SetTrial match children by an Action
            // of the form RSSwitchMonitors_<id>, and UncheckMonitorMenu matches by the
            // KeyMultiOneWindow and KeyMultiMultiWindows model names, so all of them find nothing
            // until MonitorMenu gets children.
            MonitorMenu = new IconMenuItem(Resources.IDS_TOOLBAR_MULTI_MONITOR, "icon_toolbar_switch_monitor1")
            {
                Parent = this,
                ModelName = KeyMenuMonitors,
                AutomationId = "MonitorMenu",
                IsEnabled = false,
                IsVisible = Visibility.Visible,
                Width = 44,
                Flags = new BitFlags("70ff9")
            };
            ToolMenu.Add(MonitorMenu);
            MonitorSpaceMenu = new SpaceMenuItem() { IsVisible = Visibility.Visible, Flags = MonitorMenu.Flags }; // this is a hack
            ToolMenu.Add(MonitorSpaceMenu);
            // View dropdown. Its children are added in display order: zoom to fit, zoom in, zoom
            // out, original size, the percentage submenu, rotate, frame rate, video profile,
            // view-only tools, cursor modes and performance status, with separators between the
            // groups.
            ScreenSetMenu = new IconMenuItem(Resources.IDS_TOOLBAR_VIEW_OPTIONS, "icon_toolbar_view")
            {
                Parent = this,
                ModelName = KeyScreenOption,
                AutomationId = "ScreenSetMenu",
                Width = 44
            };
            // Created before ZoomToFitOptionMenu but added after the zoom in and out items. It
            // shares KeyGroupZoomOption with ZoomToFitOptionMenu, and PreUICommandHandle sets or
            // clears both explicitly when zoom commands arrive.
            OriginalOptionMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ORIGINAL)
            {
                ModelName = KeyOriginalOption,
                Parent = ScreenSetMenu,
                IsCheckable = true,
                RadioGroup = KeyGroupZoomOption,
                Action = "RSSwitchZoomToOriginal",
                IsTextVisible = Visibility.Visible
            };
            // Checked by default. IsZoomToFitChecked and the RSResolutionChanged handling read
            // this check to decide whether the fit percentage must be recomputed.
            ZoomToFitOptionMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ZOMM_TO_FIT)
            {
                ModelName = KeyZoomToFitOption,
                Shortcut = "Alt 0",
                Parent = ScreenSetMenu,
                IsCheckable = true,
                IsChecked = true,
                RadioGroup = KeyGroupZoomOption,
                Action = "RSSwitchZoomToFit",
                IsTextVisible = Visibility.Visible
            };
            ScreenSetMenu.Children.Add(ZoomToFitOptionMenu);
            // StayOpenOnClick lets the user step several times in a row. Each RSZoomIn or
            // RSZoomOut changes CurrentZoomPercentage by 10 in PreUICommandHandle, and unlike its
            // neighbours this item is not checkable.
            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ZOOM_IN)
            {
                ModelName = "Zoom In",
                Shortcut = "Alt =",
                StayOpenOnClick = true,
                Parent = ScreenSetMenu,
                RadioGroup = KeyGroupZoomOption,
                Action = "RSZoomIn",
                IsTextVisible = Visibility.Visible
            });
            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ZOOM_OUT)
            {
                ModelName = "Zoom Out",
                Shortcut = "Alt -",
                StayOpenOnClick = true,
                Parent = ScreenSetMenu,
                RadioGroup = KeyGroupZoomOption,
                Action = "RSZoomOut",
                IsTextVisible = Visibility.Visible
            });
            ScreenSetMenu.Children.Add(OriginalOptionMenu);
            // The title shows the live percentage and is rewritten by the CurrentZoomPercentage
            // setter. The getter is read here, so the backing field's default yields 0% until a
            // value is assigned.
            ZoomOptionMenu = new DrawIconAndText(string.Format("{0}%", this.CurrentZoomPercentage))
            {
                ModelName = KeyScreenPercentage,
                Parent = this,
                AutomationId = "ZoomOptionMenu",
                IsTextVisible = Visibility.Visible
            };
            // Every percentage item shares the RSSwitchScreenPercentage action. PreUICommandHandle
            // finds the checked one and parses its title, so titles must remain a whole number
            // followed by a single percent sign; for example 150% is parsed as 150.
            ZoomOptionMenu.Children.Add(new DrawIconAndText("300%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "300%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("200%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "200%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("150%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "150%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("100%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "100%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("90%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "90%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("60%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "60%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("40%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "40%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("20%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "20%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            ZoomOptionMenu.Children.Add(new DrawIconAndText("10%")
            {
                Parent = ZoomOptionMenu,
                ModelName = "10%",
                StayOpenOnClick = true,
                IsCheckable = true,
                RadioGroup = KeyGroupPercenttage,
                Action = "RSSwitchScreenPercentage",
                IsTextVisible = Visibility.Visible
            });
            // LoadScreenZoomOption matches a stored scale against these child titles by exact
            // text, so a scale such as 75 has no item here.
            ScreenSetMenu.Children.Add(ZoomOptionMenu);

            ScreenSetMenu.Children.Add(new SplitMenuItem());
            //Rotate
            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ROTATE_LEFT)
            {
                Parent = ScreenSetMenu,
                StayOpenOnClick = true,
                IsCheckable = false,
                Action = "RSRotateLeft",
                Flags = new BitFlags("2"), // DT only
                IsTextVisible = Visibility.Visible
            });
            // Both rotate actions are handled in PreUICommandHandle, which keeps the running angle
            // in _currentRotateAngle and passes it to the background task.
            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ROTATE_RIGHT)
            {
                Parent = ScreenSetMenu,
                StayOpenOnClick = true,
                IsCheckable = false,
                Action = "RSRotateRight",
                Flags = new BitFlags("2"), // DT only
                IsTextVisible = Visibility.Visible
            });

            // FPS option
            FpsOverviewMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS)
            {
                ModelName = KeyFpsOverview,
                Parent = ScreenSetMenu,
                AutomationId = "FpsOverviewMenuItem",
                Flags = new BitFlags("7cffd"),
                IsTextVisible = Visibility.Visible
            };

            // Turbo starts collapsed. SetTrial tests this visibility to decide whether the
            // ultra-high item gets a trial mark.
            FpsTurboMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS_WARP)
            {
                ModelName = KeyTurboFrameRate,
                Parent = FpsOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupFrameRate,
                Action = "RSSwitchFrameRate``" + ((int)Protocol.FrameRateSupport.FPS240).ToString(),
                AutomationId = "RSSwitchFrameRateTurbo",
                IsVisible = Visibility.Collapsed,
                IsTextVisible = Visibility.Visible
            };
            FpsOverviewMenuItem.Children.Add(FpsTurboMenuItem);
            // Also collapsed at first. SetFpsOverviewTitle still checks it by model name whatever
            // its visibility.
            FpsUltraHighMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS_UH)
            {
                ModelName = KeyUltraHighFrameRate,
                Parent = FpsOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupFrameRate,
                Action = "RSSwitchFrameRate``" + ((int)Protocol.FrameRateSupport.FPS60).ToString(),
                AutomationId = "RSSwitchFrameRateUltraHigh",
                IsVisible = Visibility.Collapsed,
                IsTextVisible = Visibility.Visible
            };
            FpsOverviewMenuItem.Children.Add(FpsUltraHighMenuItem);
            FpsOverviewMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS_H)
            {
                ModelName = KeyHighFrameRate,
                Parent = FpsOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupFrameRate,
                Action = "RSSwitchFrameRate``" + ((int)Protocol.FrameRateSupport.FPS30).ToString(),
                AutomationId = "RSSwitchFrameRateHigh",
                IsTextVisible = Visibility.Visible
            });
            FpsOverviewMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS_M)
            {
                ModelName = KeyMediumFrameRate,
                Parent = FpsOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupFrameRate,
                Action = "RSSwitchFrameRate``" + ((int)Protocol.FrameRateSupport.FPS15).ToString(),
                AutomationId = "RSSwitchFrameRateMedium",
                IsTextVisible = Visibility.Visible
            });
            FpsOverviewMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS_L)
            {
                ModelName = KeyLowFrameRate,
                Parent = FpsOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupFrameRate,
                Action = "RSSwitchFrameRate``" + ((int)Protocol.FrameRateSupport.FPS8).ToString(),
                AutomationId = "RSSwitchFrameRateLow",
                IsTextVisible = Visibility.Visible
            });
            // Uses 61 rather than an enum value. SetFpsOverviewTitle maps any rate of 61 or more,
            // other than the exact FPS240 value, to this item.
            FpsOptimizedMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_FPS_OPTIMIZED)
            {
                ModelName = KeyOptimizedFrameRate,
                Parent = FpsOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupFrameRate,
                Action = "RSSwitchFrameRate``61",
                AutomationId = "RSSwitchFrameRateOptimized",
                IsVisible = Visibility.Collapsed,
                IsTextVisible = Visibility.Visible
            };
            FpsOverviewMenuItem.Children.Add(FpsOptimizedMenuItem);

            ScreenSetMenu.Children.Add(FpsOverviewMenuItem);

            // The separator takes FpsOverviewMenuItem's flags, so it is governed together with the
            // frame-rate group.
            ScreenSetMenu.Children.Add(new SplitMenuItem() { Flags = FpsOverviewMenuItem.Flags });

            // Placeholder title. SetVideoProfileOverviewTitle replaces it with Video : followed by
            // the chosen profile's localized name.
            VideoProfileOverviewMenuItem = new DrawIconAndText("Video Profile: ")
            {
                Parent = ScreenSetMenu,
                AutomationId = "VideoProfileOverview",
                Flags = new BitFlags("787fd"),
                IsTextVisible = Visibility.Visible
            };
            // Collapsed at first. SetTrial shows it for ShowTrial and Supported and hides it for
            // Unsupported, but SetMenuVisible(MenuGroup.VideoProfile, true) shows all four
            // profiles. A SetVideoProfileMenuStates call after SetTrial therefore makes this item
            // visible even where SetTrial hid it.
            _menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444] = new DrawIconAndText(Resources.IDS_OPTIMIZATION_QUALITY_BEST_QUALITY_YUV444)
            {
                ModelName = KeyVideoProfileBestQualityWithYUV444,
                Parent = VideoProfileOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupVideoProfile,
                Action = KeyVideoProfileBestQualityWithYUV444,
                IsVisible = Visibility.Collapsed, // NG12314
                Flags = new BitFlags("707f9"),
                IsTextVisible = Visibility.Visible
            };
            _menuVideoProfile[(int)VideoProfileMenu.BestQuality] = new DrawIconAndText(Resources.IDS_OPTIMIZATION_QUALITY_BEST_QUALITY)
            {
                ModelName = KeyVideoProfileBestQuality,
                Parent = VideoProfileOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupVideoProfile,
                Action = KeyVideoProfileBestQuality,
                IsVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible
            };
            _menuVideoProfile[(int)VideoProfileMenu.Original] = new DrawIconAndText(Resources.IDS_OPTIMIZATION_QUALITY_ORIGINAL)
            {
                ModelName = KeyVideoProfileOriginal,
                Parent = VideoProfileOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupVideoProfile,
                Action = KeyVideoProfileOriginal,
                IsVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible
            };
            _menuVideoProfile[(int)VideoProfileMenu.BestSpeed] = new DrawIconAndText(Resources.IDS_OPTIMIZATION_QUALITY_BEST_SPEED)
            {
                ModelName = KeyVideoProfileBestSpeed,
                Parent = VideoProfileOverviewMenuItem,
                IsCheckable = true,
                IsChecked = false,
                RadioGroup = KeyGroupVideoProfile,
                Action = KeyVideoProfileBestSpeed,
                IsVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible
            };

            // Add Video Profile menu to VideoProfileOverviewMenuItem 
            foreach (var item in _menuVideoProfile)
            {
                // The loop follows array order, which is the VideoProfileMenu order.
                VideoProfileOverviewMenuItem.Children.Add(item);
            }

            ScreenSetMenu.Children.Add(VideoProfileOverviewMenuItem);

            ScreenSetMenu.Children.Add(new SplitMenuItem() { Flags = VideoProfileOverviewMenuItem.Flags });

            // View-only and the pen, laser pointer and clear-all annotations use two different
            // radio groups. SetViewOnlyMenu and SetViewOnlyAnnotationMenu keep them consistent by
            // clearing one side when the other is checked.
            ViewOnlyMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_VIEW_ONLY)
            {
                Parent = ScreenSetMenu,
                RadioGroup = KeyGroupViewOnly,
                Action = "RSViewOnly",
                IsCheckable = true,
                IsEnabled = true,
                Flags = new BitFlags("7cffd"),
                IsTextVisible = Visibility.Visible
            };
            ScreenSetMenu.Children.Add(ViewOnlyMenu);

            ViewOnlyPenMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ONLY_PEN)
            {
                Parent = ScreenSetMenu,
                RadioGroup = KeyGroupViewOnlyAnnotation,
                Action = "RSViewOnlyPen",
                IsCheckable = true,
                Flags = new BitFlags("387ed"),
                IsTextVisible = Visibility.Visible
            };
            ScreenSetMenu.Children.Add(ViewOnlyPenMenu);

            ViewOnlyLaserPointerMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ONLY_LASER_POINTER)
            {
                Parent = ScreenSetMenu,
                RadioGroup = KeyGroupViewOnlyAnnotation,
                Action = "RSViewOnlyLaserPointer",
                IsCheckable = true,
                Flags = new BitFlags("387ed"),
                IsTextVisible = Visibility.Visible
            };
            ScreenSetMenu.Children.Add(ViewOnlyLaserPointerMenu);

            // Not checkable. SetViewOnlyAnnotationMenu enables it only while the pen or laser
            // pointer is checked.
            ViewOnlyClearAllMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_ONLY_CLEARALL)
            {
                Parent = ScreenSetMenu,
                RadioGroup = KeyGroupViewOnlyAnnotation,
                Action = "RSScreenOptionClear",
                Flags = new BitFlags("387ed"),
                IsTextVisible = Visibility.Visible
            };
            ScreenSetMenu.Children.Add(ViewOnlyClearAllMenu);

            ScreenSetMenu.Children.Add(new SplitMenuItem() { Flags = new BitFlags("787fd") });

            //display cursor
            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_REMOTE_CURSOR)
            {
                ModelName = KeyShowRemoteCursor,
                RadioGroup = KeyGroupCursor,
                Parent = ScreenSetMenu,
                IsCheckable = true,
                Action = string.Format("{0}{1}0{1}1", "RSShowRemoteCursor", "``"),
                IsChecked = false,
                Flags = new BitFlags("707f9"),
                IsTextVisible = Visibility.Visible
            });
            // The three cursor items share the RSShowRemoteCursor action with two trailing fields
            // after double-backtick separators: 0 and 1 for remote only, 1 and 0 for local only,
            // and 1 and 1 for both. These match the local and remote pairs that UpdateCursorMenu
            // maps to the same model names.
            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_SHOW_LOCAL_CURSOR)
            {
                ModelName = KeyShowLocalCursor,
                RadioGroup = KeyGroupCursor,
                Parent = ScreenSetMenu,
                IsCheckable = true,
                Action = string.Format("{0}{1}1{1}0", "RSShowRemoteCursor", "``"),
                IsChecked = false,
                Flags = new BitFlags("707f9"),
                IsTextVisible = Visibility.Visible
            });

            ScreenSetMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_VIEW_SHOW_LOCAL_REMOTE_CURSOR)
            {
                ModelName = KeyShowLocalRemoteCursor,
                RadioGroup = KeyGroupCursor,
                Parent = ScreenSetMenu,
                IsCheckable = true,
                Action = string.Format("{0}{1}1{1}1", "RSShowRemoteCursor", "``"),
                IsChecked = false,
                Flags = new BitFlags("707f9"),
                IsTextVisible = Visibility.Visible
            });

            ScreenSetMenu.Children.Add(new SplitMenuItem() { Flags = new BitFlags("707f9") });

            //performance status
            _menuPerformanceStatus = new DrawIconAndText(Resources.IDS_PERFORMANCE_STATUS)
            {
                Parent = ScreenSetMenu,
                Action = "RSShowPerformance",
                IsTextVisible = Visibility.Visible
            };
            // Performance status has no ModelName, so it is reachable only through this field.
            ScreenSetMenu.Children.Add(_menuPerformanceStatus);

            // The view dropdown goes into ToolMenu, which is the collection SetPropValue searches
            // for dotted names such as ScreenSetting.<sub>.
            ToolMenu.Add(ScreenSetMenu);
            ToolMenu.Add(new SpaceMenuItem());

            // UpdateFullScreenMenu swaps the title, icon and AutomationId. IsFullScreenMode infers
            // the mode from IconUri alone, so the icon names used here and there must stay
            // consistent.
            FullScreenMenuItem = new IconMenuItem(Resources.IDS_TOOLBAR_FUULSCREEN_ON, "icon_toolbar_full_screen")
            {
                ModelName = KeyFullScreen,
                Parent = this,
                Action = "RSFullScreen",
            };
            ToolMenu.Add(FullScreenMenuItem);
            ToolMenu.Add(new SpaceMenuItem());

            // Back, home, overview and menu buttons each share their flags string with the spacer
            // that follows, so each button and its gap are governed together.
            ToolMenu.Add(new IconMenuItem(Resources.IDS_TOOLBAR_BACK, "icon_toolbar_android_back")
            {
                Parent = this,
                Action = "RSBack",
                Flags = new BitFlags("8004"),
            });
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("8004") });
            ToolMenu.Add(new IconMenuItem(Resources.IDS_TOOLBAR_HOME, "icon_toolbar_android_home")
            {
                Parent = this,
                Action = "RSHome",
                Flags = new BitFlags("8004"),
            });
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("8004") });
            ToolMenu.Add(new IconMenuItem(Resources.IDS_TOOLBAR_OVERVIEW, "icon_toolbar_android_overview")
            {
                Parent = this,
                Action = "RSOverview",
                Flags = new BitFlags("8004"),
            });
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("8004") });
            ToolMenu.Add(new IconMenuItem(Resources.IDS_TOOLBAR_MENU, "icon_toolbar_android_menu")
            {
                Parent = this,
                Action = "RSMenu",
                Flags = new BitFlags("8004"),
            });
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("8004") });

            // SetSosArRelatedMenu shows or hides pause and flashlight, with their spacers,
            // according to the client's feature flags.
            SosArPauseDisplayMenuItem = new IconMenuItem(Resources.IDS_TOOLBAR_BTN_PAUSE_DISPLAY, "icon_toolbar_ar_pause")
            {
                Parent = this,
                Action = "ARPause",
                Flags = new BitFlags("3000"),
            };
            ToolMenu.Add(SosArPauseDisplayMenuItem);
            SosArPauseDisplaySpaceMenuItem = new SpaceMenuItem() { Flags = new BitFlags("3000") };
            ToolMenu.Add(SosArPauseDisplaySpaceMenuItem);

            SosArFlashlightMenuItem = new IconMenuItem(Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_ON, "icon_toolbar_ar_flashlight_off")
            {
                Parent = this,
                Action = "ARFlashlight",
                Flags = new BitFlags("3000"),
            };
            ToolMenu.Add(SosArFlashlightMenuItem);
            SosArFlashlightSpaceMenuItem = new SpaceMenuItem() { Flags = new BitFlags("3000") };
            ToolMenu.Add(SosArFlashlightSpaceMenuItem);

            // No field holds this item; SetSosArRelatedMenu finds it by its resource title.
            ToolMenu.Add(new IconMenuItem(Resources.IDS_TOOLBAR_BTN_AR_OBJ_LIST, "icon_toolbar_ar_list")
            {
                Parent = this,
                Action = "ShowSosArListPanel",
                Flags = new BitFlags("1000"),
            });
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("1000") });

            ToolMenu.Add(new IconMenuItem(Resources.IDS_TOOLBAR_BTN_UNDO, "icon_toolbar_ar_undo")
            {
                Parent = this,
                Action = "ARUndo",
                Flags = new BitFlags("3000"),
            });
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("3000") });

            // Erase dropdown. Every child reuses its flags, and SetSosArRelatedMenu looks up the
            // erase-selection, my-drawings and user-drawings children by title.
            SosArEraseAllMenu = new IconMenuItem(Resources.IDS_TOOLBAR_BTN_ERASE_OPTIONS, "icon_toolbar_ar_erase")
            {
                Parent = this,
                Width = 44,
                Flags = new BitFlags("3000")
            };
            SosArEraseAllMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_MENU_ERASE_SELECTION)
            {
                Parent = SosArEraseAllMenu,
                Action = "AREraseSelected",
                IsCheckable = false,
                Flags = SosArEraseAllMenu.Flags,
                IsTextVisible = Visibility.Visible
            });
            SosArEraseAllMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_ERASE_ALL)
            {
                Parent = SosArEraseAllMenu,
                Action = "AREraseAll",
                IsCheckable = false,
                Flags = SosArEraseAllMenu.Flags,
                IsTextVisible = Visibility.Visible
            });
            SosArEraseAllMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_ERASE_MY_DRAWINGS)
            {
                Parent = SosArEraseAllMenu,
                Action = "AREraseMine",
                IsCheckable = false,
                Flags = SosArEraseAllMenu.Flags,
                IsTextVisible = Visibility.Visible
            });
            SosArEraseAllMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_ERASE_USER_DRAWINGS)
            {
                Parent = SosArEraseAllMenu,
                Action = "AREraseUsers",
                IsCheckable = false,
                Flags = SosArEraseAllMenu.Flags,
                IsTextVisible = Visibility.Visible
            });
            ToolMenu.Add(SosArEraseAllMenu);
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("3000") });

            // Draw-tool dropdown whose title equals its first child's title. SetArDrawMenu checks
            // exactly one child by Action, and the arrow child starts checked.
            SosArDrawMenu = new IconMenuItem(Resources.IDS_TOOLBAR_AR_OPT_DRAW_ARROW, "icon_toolbar_ar_arrow")
            {
                Parent = this,
                Width = 44,
                Flags = new BitFlags("3000")
            };
            SosArDrawMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AR_OPT_DRAW_ARROW)
            {
                Parent = SosArDrawMenu,
                Action = "ARDrawArrow",
                IsCheckable = true,
                Flags = SosArDrawMenu.Flags,
                IsChecked = true,
                IsTextVisible = Visibility.Visible
            });
            SosArDrawMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AR_OPT_DRAW)
            {
                Parent = SosArDrawMenu,
                Action = "ARDrawLine",
                IsCheckable = true,
                Flags = SosArDrawMenu.Flags,
                IsChecked = false,
                IsTextVisible = Visibility.Visible
            });
            SosArDrawMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AR_OPT_DRAW_ELLIPSE)
            {
                Parent = SosArDrawMenu,
                Action = "ARDrawEllipse",
                IsCheckable = true,
                Flags = SosArDrawMenu.Flags,
                IsChecked = false,
                IsTextVisible = Visibility.Visible
            });
            SosArDrawMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AR_OPT_DRAW_TEXT)
            {
                Parent = SosArDrawMenu,
                Action = "ARDrawText",
                IsCheckable = true,
                Flags = SosArDrawMenu.Flags,
                IsChecked = false,
                IsTextVisible = Visibility.Visible
            });
            ToolMenu.Add(SosArDrawMenu);
            ToolMenu.Add(new SpaceMenuItem() { Flags = new BitFlags("3000") });

            // SetCADMenu swaps icon and title between the Windows and Mac key combinations and
            // sets IsEnabled; the Action stays RSALT_CTRL_DEL in both cases.
            CADMenu = new IconMenuItem(Resources.IDS_TOOLBAR_SPKEY_WIN, "icon_toolbar_ctrl_alt_del")
            {
                Parent = this,
                Action = "RSALT_CTRL_DEL",
                Flags = new BitFlags("34fe9"),// must include rsca
            };
            ToolMenu.Add(CADMenu);
            ToolMenu.Add(new SpaceMenuItem() { Flags = CADMenu.Flags });

            // UpdateRecordingMenu switches the action between RSStartRecording and RSStopRecording
            // along with the icon and title.
            RecordMenu = new IconMenuItem(Resources.IDS_TOOLBAR_SESSION_RECORDING_START, "icon_toolbar_session_recording_default")
            {
                Parent = this,
                Action = "RSStartRecording"
            };
            ToolMenu.Add(RecordMenu);

            RecordSpaceMenu = new SpaceMenuItem();
            ToolMenu.Add(RecordSpaceMenu);

            // SetLimitedAlert ignores File limits while this item is not visible.
            FileTransferMenu = new IconMenuItem(Resources.IDS_TOOLBAR_FILE_TRANSFER, "icon_toolbar_file_transfer")
            {
                Parent = this,
                Action = "RSFileTransfer",
                IsEnabled = true,
                Flags = new BitFlags("7afff")
            };
            ToolMenu.Add(FileTransferMenu);
            ToolMenu.Add(new SpaceMenuItem() { Flags = FileTransferMenu.Flags });

            // SetChatMenu enables, retitles and shows or hides this item together with
            // ChatSpaceMenu. That spacer is placed in ToolMenuRight, while the chat item itself
            // goes into ToolMenu.
            ChatMenu = new IconMenuItem(Resources.IDS_TOOLBAR_CHAT, "icon_toolbar_chat")
            {
                Parent = this,
                ModelName = KeyChat,
                IsEnabled = true,
                Action = "ShowChatPopup",
                Flags = new BitFlags("787ff")
            };
            ToolMenu.Add(ChatMenu);
            ChatSpaceMenu = new SpaceMenuItem() { IsVisible = Visibility.Visible };
            ToolMenuRight.Add(ChatSpaceMenu);

            // UpdateActionsMenuIcon replaces this icon to reflect whether the remote mic or camera
            // is switched on.
            ActionsMenu = new IconMenuItem(Resources.IDS_TOOLBAR_ACTIONS, "icon_toolbar_more_default")
            {
                Parent = this,
                AutomationId = "ActionMenu",
            };

            BlankScreenMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_BLANK_SCREEN)
            {
                Parent = ActionsMenu,
                Action = "RSBlankScreen",
                IsCheckable = true,
                Flags = new BitFlags("707f9"),
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(BlankScreenMenuItem);
            LockInputMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_LOCK_KM)
            {
                Parent = ActionsMenu,
                Action = "RSLockMouseKeyboard",
                IsCheckable = true,
                Flags = new BitFlags("707f9"),
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(LockInputMenuItem);

            // The initial check comes from the stored preference, so SessionData must already be
            // set when SetupToolbar runs.
            RemoteStylusMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_PEN_MODE)
            {
                Parent = ActionsMenu,
                Action = "RSRemoteStylus",
                IsCheckable = true,
                IsChecked = SessionData.Preference.EnableRemoteStylus,
                IsVisible = Visibility.Visible,
                Flags = new BitFlags("007e9"),
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(RemoteStylusMenu);

            // UpdateRemoteMicUI rewrites Action between RSRemoteMicEnable and RSRemoteMicDisable,
            // so a click requests the opposite of the current state.
            RemoteMicMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_REMOTE_MIC)
            {
                Parent = ActionsMenu,
                Action = "RSRemoteMicEnable",
                IsVisible = Visibility.Visible,
                Flags = new BitFlags("007f9"),
                IsTextVisible = Visibility.Visible,
                IsCheckable = true
            };
            ActionsMenu.Children.Add(RemoteMicMenuItem);

            // Collapsed at first. UpdateRemoteCameraUI shows it for any state other than
            // AdmDisabled, Ready and InitLocalWebCamFailed.
            RemoteCameraMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_REMOTE_CAMERA)
            {
                Parent = ActionsMenu,
                Action = "RSRemoteCameraEnable",
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("007f9"),
                IsTextVisible = Visibility.Visible,
                IsCheckable = true
            };
            ActionsMenu.Children.Add(RemoteCameraMenuItem);

            ActionsMenu.Children.Add(new SplitMenuItem() { Flags = RemoteCameraMenuItem.Flags });

            // start ftr device redirect
            RemoteUSBMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_DEVICE_REDIRECTION)
            {
                Parent = ActionsMenu,
                Action = "RSRemoteUSBEnable",
                IsVisible = Visibility.Visible,
                Flags = new BitFlags("00ff9"),
                IsTextVisible = Visibility.Visible
            };
            // SetDeviceRedirectMenu later sets this item's visibility and enabled state and
            // recomputes the separator below it.
            ActionsMenu.Children.Add(RemoteUSBMenuItem);
            RemoteUSBMenuItem.IsEnabled = true;

            // Nothing in this class shows this item directly. SetDeviceRedirectMenu reads its
            // visibility only to decide whether the separator is shown.
            WacomBridgeMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_WACOM_REDIRECTION)
            {
                Parent = ActionsMenu,
                Action = "RSWacomBridgeEnable",
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("007e9"),
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(WacomBridgeMenuItem);
            
            // Shown only while RemoteUSBMenuItem or WacomBridgeMenuItem is visible, as
            // SetDeviceRedirectMenu decides on each call.
            _remoteUSBSplit = new SplitMenuItem() { IsVisible = Visibility.Visible, Flags = RemoteUSBMenuItem.Flags };
            ActionsMenu.Children.Add(_remoteUSBSplit);
            // end ftr device redirect

            // SOS action menu start
            _menuSosRelated[(int)SosMenu.NormalReboot] = new DrawIconAndText(Resources.IDS_SRVSET_REBOOT_CMP_RESTART)
            {
                Parent = ActionsMenu,
                Action = "SosNormalReboot",
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("387e9"),
                IsTextVisible = Visibility.Visible
            };
            _menuSosRelated[(int)SosMenu.SafeModeReboot] = new DrawIconAndText(Resources.IDS_SRVSET_REBOOT_SAFEMODE)
            {
                Parent = ActionsMenu,
                Action = "SosSafeModeReboot",
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("307e9"),
                IsTextVisible = Visibility.Visible
            };
            // The array separators have no Parent. SetSosRelatedMenu shows Split1 for Android,
            // Windows and Mac, and Split2 only for Windows and Mac.
            _menuSosRelated[(int)SosMenu.Split1] = new SplitMenuItem()
            {
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("307e9")
            };
            _menuSosRelated[(int)SosMenu.SwitchUser] = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_SWITCH_USER)
            {
                Parent = ActionsMenu,
                Action = "SosSwitchUser",
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("307e9"),
                IsTextVisible = Visibility.Visible
            };
            _menuSosRelated[(int)SosMenu.ReconnectAsAdmin] = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_RECONNECT_AS_ADMIN)
            {
                Parent = ActionsMenu,
                Action = "SosReconnectAsAdmin",
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("307ed"),
                IsTextVisible = Visibility.Visible
            };
            _menuSosRelated[(int)SosMenu.Split2] = new SplitMenuItem()
            {
                IsVisible = Visibility.Collapsed,
                Flags = new BitFlags("307ed")
            };

            // Finished constructing menu, add to ActionsMenu
            foreach (var item in _menuSosRelated)
            {
                // Adds all six items, each still collapsed, in SosMenu order.
                ActionsMenu.Children.Add(item);
            }
            // SOS action menu end

            PasteClipboardAsKeystrokesMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_PASTE_CB_KEYS)
            {
                Parent = ActionsMenu,
                Action = "RSPasteClipAsKeyboard",
                Shortcut = "Ctrl Alt V",
                Flags = new BitFlags("7cffd"),
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(PasteClipboardAsKeystrokesMenu);

            // create clipboard sync menu
            ClipboardSyncMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_CLIPBOARD_SYNC)
            {
                ModelName = "clipboardSync",
                Parent = ActionsMenu,
                AutomationId = "ClipboardSyncMenu",
                Flags = new BitFlags("78ffd"),
                IsTextVisible = Visibility.Visible,
                IsShortCutVisible = Visibility.Visible,
            };
            // Upstream and downstream share the ClipboardSync group. SetClipboardTextSyncMenu sets
            // both their enabled and checked states and raises the CopyPaste limit when either
            // direction is disabled.
            ClipboardSyncUpstremMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_CLIPBOARD_LTOR)
            {
                Parent = ClipboardSyncMenu,
                RadioGroup = "ClipboardSync",
                Action = "RSClipboardSyncUpstream",
                IsCheckable = true,
                IsChecked = false,
                IsTextVisible = Visibility.Visible
            };
            ClipboardSyncMenu.Children.Add(ClipboardSyncUpstremMenu);
            ClipboardSyncDownstremMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_CLIPBOARD_RTOL)
            {
                Parent = ClipboardSyncMenu,
                RadioGroup = "ClipboardSync",
                Action = "RSClipboardSyncDownstream",
                IsCheckable = true,
                IsChecked = false,
                IsTextVisible = Visibility.Visible
            };
            ClipboardSyncMenu.Children.Add(ClipboardSyncDownstremMenu);
            ActionsMenu.Children.Add(ClipboardSyncMenu);

            // keyboard mapping
            var kbdMappingMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_MAPPING)
            {
                ModelName = "KbdMappingRoot",
                Parent = ActionsMenu,
                AutomationId = "KeyboardMappingMenu",
                Flags = new BitFlags("34fe9"),
                IsTextVisible = Visibility.Visible,
                IsShortCutVisible = Visibility.Visible,
            };

            // The default mapping starts checked. SetKeyboardInput2Menu checks either this item or
            // the alternative one.
            SelronoMappingMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_MAPPING_DEFAULT)
            {
                ModelName = "kbdmapping",
                Parent = kbdMappingMenu,
                RadioGroup = "KeyboarMap",
                Action = "RSSwitchKeyboardMap",
                IsCheckable = true,
                IsChecked = true,
                Flags = new BitFlags("34fed"),
                IsTextVisible = Visibility.Visible
            };
            kbdMappingMenu.Children.Add(SelronoMappingMenuItem);
            // Disabled until SetKeyboardInput2Menu enables it; the default mapping's enabled state
            // is never changed there.
            AlternativeMappingMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_MAPPING_ALTERNATIVE)
            {
                ModelName = "kbdmapping2",
                Parent = kbdMappingMenu,
                RadioGroup = "KeyboarMap",
                Action = "RSSwitchKeyboardMap2",
                IsEnabled = false,
                IsCheckable = true,
                IsChecked = false,
                Flags = new BitFlags("30fed"),
                IsTextVisible = Visibility.Visible
            };
            kbdMappingMenu.Children.Add(AlternativeMappingMenuItem);

            ActionsMenu.Children.Add(kbdMappingMenu);

            // keyboard shortcuts
            KeyboardShortCutMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_SHORTCUTS)
            {
                Parent = ActionsMenu,
                AutomationId = "KeyboardShortcutMenu",
                Flags = new BitFlags("30fe9"),
                IsTextVisible = Visibility.Visible,
                IsShortCutVisible = Visibility.Visible,
            };
            EnableSelronoShortcutMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_SHORTCUTS_SEND_TO_REMOTE)
            {
                Parent = KeyboardShortCutMenu,
                Action = "RSKBSelronoShortcut",
                IsEnabled = true,
                IsCheckable = true,
                IsChecked = true,
                Flags = new BitFlags("30fe9"),
                IsTextVisible = Visibility.Visible
            };
            KeyboardShortCutMenu.Children.Add(EnableSelronoShortcutMenu);
            EnableSysShortcutMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_SHORTCUTS_ENABLE_SYSTEM)
            {
                Parent = KeyboardShortCutMenu,
                Action = "RSKBSystemShortcut",
                IsEnabled = true,
                IsCheckable = true,
                Flags = new BitFlags("30fe9"),
                IsTextVisible = Visibility.Visible
            };
            KeyboardShortCutMenu.Children.Add(EnableSysShortcutMenu);
            EnableReleasingShortcutMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_SHORTCUTS_ENABLE_FOCUS_RETURN)
            {
                Parent = KeyboardShortCutMenu,
                Action = "RSKBReleasingShortcut",
                IsEnabled = true,
                IsCheckable = true,
                Flags = new BitFlags("30fe9"),
                IsTextVisible = Visibility.Visible
            };
            KeyboardShortCutMenu.Children.Add(EnableReleasingShortcutMenu);
            RemapCtrlShortcutMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_KEYBOARD_SHORTCUTS_REMAP_CTRL_KEY)
            {
                Parent = KeyboardShortCutMenu,
                Action = "RSKBRemapCtrlShortcut",
                IsEnabled = true,
                IsCheckable = true,
                Flags = new BitFlags("10008"),
                IsTextVisible = Visibility.Visible
            };

            // This separator is added before the remap item and takes its flags, so the divider
            // and the remap option are governed together.
            KeyboardShortCutMenu.Children.Add(new SplitMenuItem() { Flags = RemapCtrlShortcutMenu.Flags });

            KeyboardShortCutMenu.Children.Add(RemapCtrlShortcutMenu);
            ActionsMenu.Children.Add(KeyboardShortCutMenu);

            // Audio quality
            AudioQualityMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY)
            {
                ModelName = KeyAudioQualityOverview,
                Parent = ActionsMenu,
                IsEnabled = true,
                AutomationId = KeyAudioQualityOverview,
                Flags = new BitFlags("20028"),
                IsTextVisible = Visibility.Visible,
                IsShortCutVisible = Visibility.Visible,
            };
            // All quality options share RSAudioQuality and differ only by ModelName.
            // SetAudioQualityMenu, SetAudioQualityVisible, SetAudioQualityEnabled and SetTrial use
            // that name to find them.
            AudioQualityMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH1) { Parent = AudioQualityMenuItem, Action = "RSAudioQuality", ModelName = KeyAudioQualityUltraHigh1, RadioGroup = "AudioQualityOption", AutomationId = "RSAudioQualityUltraHigh1", IsCheckable = true, IsChecked = false, IsTextVisible = Visibility.Visible });
            AudioQualityMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH2) { Parent = AudioQualityMenuItem, Action = "RSAudioQuality", ModelName = KeyAudioQualityUltraHigh2, RadioGroup = "AudioQualityOption", AutomationId = "RSAudioQualityUltraHigh2", IsCheckable = true, IsChecked = false, IsTextVisible = Visibility.Visible });
            AudioQualityMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY_HIGH) { Parent = AudioQualityMenuItem, Action = "RSAudioQuality", ModelName = KeyAudioQualityHigh, RadioGroup = "AudioQualityOption", AutomationId = "RSAudioQualityHigh", IsCheckable = true, IsChecked = false, IsTextVisible = Visibility.Visible });
            AudioQualityMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY_MEDIUM) { Parent = AudioQualityMenuItem, Action = "RSAudioQuality", ModelName = KeyAudioQualityMedium, RadioGroup = "AudioQualityOption", AutomationId = "RSAudioQualityMedium", IsCheckable = true, IsChecked = false, IsTextVisible = Visibility.Visible });
            AudioQualityMenuItem.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY_LOW) { Parent = AudioQualityMenuItem, Action = "RSAudioQuality", ModelName = KeyAudioQualityLow, RadioGroup = "AudioQualityOption", AutomationId = "RSAudioQualityLow", IsCheckable = true, IsChecked = false, IsTextVisible = Visibility.Visible });

            AudioQualityMenuItem.Children.Add(new SplitMenuItem());

            // Mute has its own radio group and action, so it can be checked alongside a quality
            // option. EnableAudioQualityItem skips it by model name.
            AudioQualityMenuMute = new DrawIconAndText(Resources.IDS_TOOLBAR_AUDIO_QUALITY_MUTE)
            {
                Parent = AudioQualityMenuItem,
                Action = "RSAudioQualityMute",
                ModelName = KeyAudioQualityMute,
                RadioGroup = KeyAudioQualityMute,
                IsCheckable = true,
                IsChecked = false,
                IsTextVisible = Visibility.Visible
            };
            AudioQualityMenuItem.Children.Add(AudioQualityMenuMute);

            // The separator before the audio submenu shares its flags.
            ActionsMenu.Children.Add(new SplitMenuItem() { Flags = AudioQualityMenuItem.Flags });

            ActionsMenu.Children.Add(AudioQualityMenuItem);

            // session note 
            _sessionNoteSplit = new SplitMenuItem();
            // SetSessionNoteVisible shows or hides this item and decides separately whether
            // _sessionNoteSplit above it is shown. SetAudioQualityVisible with an empty key also
            // toggles that separator.
            SessionNotesMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_SHOW_SESSION_NOTES)
            {
                Parent = ActionsMenu,
                IsEnabled = true,
                IsCheckable = false,
                Action = "ShowSessionNotePanel",
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(_sessionNoteSplit);
            ActionsMenu.Children.Add(SessionNotesMenuItem);

            // ToString("x") gives lowercase hexadecimal without a prefix, so 0x30828 becomes
            // 30828, the same form as the literal strings passed to BitFlags elsewhere.
            uint flags = 0x30828;
            ActionsMenu.Children.Add(new SplitMenuItem() { Flags = new BitFlags(flags.ToString("x")) });

            ActionsMenu.Children.Add(new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_SHARE_SCREEN)
            {
                Parent = ActionsMenu,
                Action = "RSShareMyDesktop",
                IsCheckable = false,
                Flags = new BitFlags(flags.ToString("x")),
                IsTextVisible = Visibility.Visible
            });

            // voice call
            flags = 0x387ef;
            // The same variable is reused with new values for the voice-call group and again for
            // the Android light-up group.
            ActionsMenu.Children.Add(new SplitMenuItem() { Flags = new BitFlags(flags.ToString("x")) });
            VoiceCallMenuItem = new DrawIconAndText(Resources.IDS_TOOLBAR_START_VOICECALL)
            {
                ModelName = "voicecall",
                Parent = ActionsMenu,
                Action = "RSVoiceCallStart",
                IsEnabled = true,
                Flags = new BitFlags(flags.ToString("x")),
                IsTextVisible = Visibility.Visible
            };
            // UpdateRemoteMicUI disables this item while the remote mic is in INIT or READY, and
            // UpdateVoiceCallUI sets it directly from its enableVoiceCallMenu argument.
            ActionsMenu.Children.Add(VoiceCallMenuItem);
            flags = 0xc004;
            _androidLightupSplit = new SplitMenuItem() { Flags = new BitFlags(flags.ToString("x")) };
            ActionsMenu.Children.Add(_androidLightupSplit);
            // The title is a literal rather than a resource string. SetAndroidLightupVisible
            // toggles this item together with its separator.
            AndroidLightupMenuItem = new DrawIconAndText("Light up the screen")
            {
                ModelName = "lightup",
                Parent = ActionsMenu,
                Action = "RSAndroidLightUp",
                Flags = new BitFlags(flags.ToString("x")),
                IsTextVisible = Visibility.Visible
            };
            ActionsMenu.Children.Add(AndroidLightupMenuItem);

            // add split line before action menu
            ToolMenuRight.Add(new IconMenuItem("line", "toolbar/divider") { IsEnabled = false, IsToolTipEnabled = false, Width = 18, Flags = ChatMenu.Flags, IsSvg = false });
            ToolMenuRight.Add(ActionsMenu);
        }

        /// <summary>
        /// Only the VideoProfile group is handled. It applies the visibility to all four profile
        /// items, including the YUV444 item that SetTrial may have hidden.
        /// </summary>
        public void SetMenuVisible(MenuGroup group, bool visible)
        {
            if (group == MenuGroup.VideoProfile)
            {
                foreach (var item in _menuVideoProfile)
                {
                    SetMenuVisible(item, visible);
                }
            }
        }

        /// <summary>
        /// Shows every profile item, then checks the item for menu. No sibling is unchecked here,
        /// and the overview title is updated last.
        /// </summary>
        public void SetVideoProfileMenuStates(VideoProfileMenu menu)
        {
            // Show the Video Profile Overview 
            SetMenuVisible(MenuGroup.VideoProfile, true);

            // Toggle checked status for selected menu
            switch (menu)
            {
                case VideoProfileMenu.BestQualityWithYUV444:
                    _menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444].IsChecked = true;
                    break;
                case VideoProfileMenu.BestQuality:
                    _menuVideoProfile[(int)VideoProfileMenu.BestQuality].IsChecked = true;
                    break;
                case VideoProfileMenu.BestSpeed:
                    _menuVideoProfile[(int)VideoProfileMenu.BestSpeed].IsChecked = true;
                    break;
                default:
                    // Original, and any value outside the enum, ends up here.
                    _menuVideoProfile[(int)VideoProfileMenu.Original].IsChecked = true;
                    break;
            }

            // Change title of VideoProfileOverviewMenuItem 
            SetVideoProfileOverviewTitle(menu);
        }

        /// <summary>
        /// The title becomes Video : plus the localized profile name. As in the method above, the
        /// default case covers Original.
        /// </summary>
        public void SetVideoProfileOverviewTitle(VideoProfileMenu menu)
        {
            switch (menu)
            {
                case VideoProfileMenu.BestQualityWithYUV444:
                    VideoProfileOverviewMenuItem.Title = "Video : " + Resources.IDS_OPTIMIZATION_QUALITY_BEST_QUALITY_YUV444;
                    break;
                case VideoProfileMenu.BestQuality:
                    VideoProfileOverviewMenuItem.Title = "Video : " + Resources.IDS_OPTIMIZATION_QUALITY_BEST_QUALITY;
                    break;
                case VideoProfileMenu.BestSpeed:
                    VideoProfileOverviewMenuItem.Title = "Video : " + Resources.IDS_OPTIMIZATION_QUALITY_BEST_SPEED;
                    break;
                default:
                    VideoProfileOverviewMenuItem.Title = "Video : " + Resources.IDS_OPTIMIZATION_QUALITY_ORIGINAL;
                    break;
            }
        }

        /// <summary>
        /// Reboot items are only shown here, never hidden, so a later call with another device type
        /// leaves earlier items visible. Every path ends with NormalReboot visible. When isViewOnly
        /// is true, each item that would otherwise be enabled is disabled; Mac's safe-mode item and
        /// the reboot item for unknown types are disabled in all cases.
        /// </summary>
        public void SetSosRelatedMenu(DEV_TYPE devType, bool isSosPrivilegedState, bool isViewOnly)
        {
            // Edit Reboot menu items bases on device type
            switch (devType)
            {
                case DEV_TYPE.DEV_TYPE_ANDROID:
                    _menuSosRelated[(int)SosMenu.NormalReboot].IsEnabled = !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.Split1], true);
                    // Android replaces the restart title with the generic reboot string and shows
                    // Split1 only.
                    _menuSosRelated[(int)SosMenu.NormalReboot].Title = Resources.IDS_SRVSET_REBOOT;
                    break;
                case DEV_TYPE.DEV_TYPE_WINDOWS:
                    _menuSosRelated[(int)SosMenu.NormalReboot].IsEnabled = !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.Split1], true);
                    _menuSosRelated[(int)SosMenu.SafeModeReboot].IsEnabled = !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.SafeModeReboot], true);
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.Split2], true);
                    _menuSosRelated[(int)SosMenu.SwitchUser].IsEnabled = !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.SwitchUser], true);
                    // Reconnect-as-admin is enabled only when the session is neither privileged
                    // already nor view-only.
                    _menuSosRelated[(int)SosMenu.ReconnectAsAdmin].IsEnabled = !isSosPrivilegedState && !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.ReconnectAsAdmin], true);
                    break;
                case DEV_TYPE.DEV_TYPE_MAC:
                    _menuSosRelated[(int)SosMenu.NormalReboot].IsEnabled = !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.Split1], true);
                    // On Mac, safe-mode reboot is shown but disabled in every case.
                    _menuSosRelated[(int)SosMenu.SafeModeReboot].IsEnabled = false;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.SafeModeReboot], true);
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.Split2], true);
                    _menuSosRelated[(int)SosMenu.SwitchUser].IsEnabled = !isViewOnly;
                    SetMenuVisible(_menuSosRelated[(int)SosMenu.SwitchUser], true);
                    break;
                default:
                    // Unknown device types still see the reboot item, shown after the switch, but
                    // it is disabled.
                    _menuSosRelated[(int)SosMenu.NormalReboot].IsEnabled = false;
                    break;
            }
            // Display "Restart" group
            SetMenuVisible(_menuSosRelated[(int)SosMenu.NormalReboot], true);
        }

        /// <summary>
        /// Pause and flashlight, with their spacers, follow their own feature flags. The
        /// selection-related tools follow SupportFeatArSelect: object list, erase selection, erase
        /// mine, erase users, and the arrow, ellipse and text draw items. Each is found by resource
        /// title and skipped when not found.
        /// </summary>
        public void SetSosArRelatedMenu(ClientFlags clientFlags)
        {
            SetMenuVisible(SosArPauseDisplayMenuItem, clientFlags.SupportFeatArPause);
            SetMenuVisible(SosArPauseDisplaySpaceMenuItem, clientFlags.SupportFeatArPause);
            SetMenuVisible(SosArFlashlightMenuItem, clientFlags.SupportFeatArFlashlight);
            SetMenuVisible(SosArFlashlightSpaceMenuItem, clientFlags.SupportFeatArFlashlight);

            bool showArSelections = clientFlags.SupportFeatArSelect;
            ToolMenuItem searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_BTN_AR_OBJ_LIST);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
            searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_MENU_ERASE_SELECTION);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
            searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_ERASE_MY_DRAWINGS);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
            searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_ERASE_USER_DRAWINGS);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
            // SosArDrawMenu and its arrow child share this title, so whichever FindWithTitle
            // returns first is the one toggled. The plain draw item is not looked up and keeps its
            // visibility.
            searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_AR_OPT_DRAW_ARROW);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
            searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_AR_OPT_DRAW_ELLIPSE);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
            searchResult = ToolMenuItem.FindWithTitle(ToolMenu, Resources.IDS_TOOLBAR_AR_OPT_DRAW_TEXT);
            if (searchResult != null) SetMenuVisible(searchResult, showArSelections);
        }

        /// <summary>
        /// Guarded so it can run before the menu has been built.
        /// </summary>
        public void SetRemoteMicMenu(bool show)
        {
            if (RemoteMicMenuItem != null)
            {
                SetMenuVisible(RemoteMicMenuItem, show);
            }
        }

        public void SetRemoteCameraMenuEnable(bool enable)
        {
            if (RemoteCameraMenuItem != null)
            {
                RemoteCameraMenuItem.IsEnabled = enable;
            }
        }

        /// <summary>
        /// Action flips with the check, so the next click asks for the opposite state. The item is
        /// used directly, so SetupToolbar must have run.
        /// </summary>
        public void SetRemoteCameraMenuChecked(bool isChecked)
        {
            if (isChecked)
            {
                RemoteCameraMenuItem.IsChecked = true;
                RemoteCameraMenuItem.Action = "RSRemoteCameraDisable";
            }
            else
            {
                RemoteCameraMenuItem.IsChecked = false;
                RemoteCameraMenuItem.Action = "RSRemoteCameraEnable";
            }
        }

        /// <summary>
        /// After the USB item is updated, the separator below the redirection items is shown if
        /// either the USB or the Wacom item is visible, and hidden if neither is.
        /// </summary>
        public void SetDeviceRedirectMenu(bool visible, bool enabled)
        {
            SetMenuVisible(RemoteUSBMenuItem, visible);
            RemoteUSBMenuItem.IsEnabled = enabled;

            if (IsMenuVisible(RemoteUSBMenuItem) || IsMenuVisible(WacomBridgeMenuItem))
            {
                SetMenuVisible(_remoteUSBSplit, true);
            }
            else
            {
                SetMenuVisible(_remoteUSBSplit, false);
            }
        }

        public void SetWacomBridgeMenu(bool show)
        {
            // intentionally left blank, will visible later on SetDeviceRedirectMenu()
        }

        /// <summary>
        /// Tests the exact FPS240 value first, then 61 or more, then the lower thresholds in
        /// descending order; for example 61 selects the optimized item, and anything below FPS15
        /// selects low. The title is the frame-rate label plus the chosen level. Before the menu
        /// exists it returns at once.
        /// </summary>
        public void SetFpsOverviewTitle(int fps)
        {
            if (FpsOverviewMenuItem == null)
            {
                return;
            }

            string id;
            // Equality comes before the 61-or-more test so that the exact turbo value picks the
            // turbo item rather than optimized.
            if (fps == (int)Protocol.FrameRateSupport.FPS240)
            {
                FpsOverviewMenuItem.Title = Resources.IDS_TOOLBAR_VIEW_FPS + Resources.IDS_TOOLBAR_VIEW_FPS_WARP;
                id = KeyTurboFrameRate;
            }
            else if (fps >= 61)
            {
                FpsOverviewMenuItem.Title = Resources.IDS_TOOLBAR_VIEW_FPS + Resources.IDS_TOOLBAR_VIEW_FPS_OPTIMIZED;
                id = KeyOptimizedFrameRate;
            }
            else if (fps >= (int)Protocol.FrameRateSupport.FPS60)
            {
                FpsOverviewMenuItem.Title = Resources.IDS_TOOLBAR_VIEW_FPS + Resources.IDS_TOOLBAR_VIEW_FPS_UH;
                id = KeyUltraHighFrameRate;
            }
            else if (fps >= (int)Protocol.FrameRateSupport.FPS30)
            {
                FpsOverviewMenuItem.Title = Resources.IDS_TOOLBAR_VIEW_FPS + Resources.IDS_TOOLBAR_VIEW_FPS_H;
                id = KeyHighFrameRate;
            }
            else if (fps >= (int)Protocol.FrameRateSupport.FPS15)
            {
                FpsOverviewMenuItem.Title = Resources.IDS_TOOLBAR_VIEW_FPS + Resources.IDS_TOOLBAR_VIEW_FPS_M;
                id = KeyMediumFrameRate;
            }
            else
            {
                FpsOverviewMenuItem.Title = Resources.IDS_TOOLBAR_VIEW_FPS + Resources.IDS_TOOLBAR_VIEW_FPS_L;
                id = KeyLowFrameRate;
            }

            // Checks the first child with the chosen model name, visible or not; siblings are not
            // unchecked here.
            foreach (ToolMenuItem item in FpsOverviewMenuItem.Children)
            {
                if (item.ModelName == id)
                {
                    item.IsChecked = true;
                    break;
                }
            }
        }

        /// <summary>
        /// selected decides which mapping gets checked, while enable applies only to the
        /// alternative item, so the default mapping stays enabled.
        /// </summary>
        public void SetKeyboardInput2Menu(bool enable, bool selected)
        {
            if (selected)
            {
                AlternativeMappingMenuItem.IsChecked = true;
            }
            else
            {
                SelronoMappingMenuItem.IsChecked = true;
            }
            AlternativeMappingMenuItem.IsEnabled = enable;
        }

        public void SetRemoteStylusMenu(bool show)
        {
            SetMenuVisible(RemoteStylusMenu, show);
        }

        /// <summary>
        /// A disabled direction is forced unchecked whatever its checked argument says. The
        /// CopyPaste limit is raised unless both directions are enabled; for example (true, true,
        /// false, false) raises it. SetLimitedAlert ignores the change while ClipboardSyncMenu is
        /// hidden.
        /// </summary>
        public void SetClipboardTextSyncMenu(bool upstreamEnabled, bool upstreamChecked, bool downstreamEnabled, bool downstreamChecked)
        {
            ClipboardSyncUpstremMenu.IsEnabled = upstreamEnabled;
            ClipboardSyncUpstremMenu.IsChecked = upstreamEnabled ? upstreamChecked : false;
            ClipboardSyncDownstremMenu.IsEnabled = downstreamEnabled;
            ClipboardSyncDownstremMenu.IsChecked = downstreamEnabled ? downstreamChecked : false;

            if (!(upstreamEnabled && downstreamEnabled))
            {
                SetLimitedAlert(LimitedFunctions.CopyPaste, true);
            }
            else
            {
                SetLimitedAlert(LimitedFunctions.CopyPaste, false);
            }
        }

        /// <summary>
        /// Checks every child whose Action equals action and unchecks the rest; an unknown action
        /// leaves all of them unchecked.
        /// </summary>
        public void SetArDrawMenu(string action)
        {
            foreach (var item in SosArDrawMenu.Children)
            {
                item.IsChecked = item.Action == action ? true : false;
            }
        }

        /// <summary>
        /// When muted, only the overview title changes and mute is checked, so quality checks stay
        /// as they were. Otherwise the option picks the title and the item to check, with
        /// ULTRAHIGH_384K mapped to UltraHigh1 and ULTRAHIGH_256K to UltraHigh2. An option outside
        /// the switch leaves the title and checks unchanged. Quality items end up enabled only when
        /// the feature is supported, the menu is not disabled and audio is not muted.
        /// </summary>
        public void SetAudioQualityMenu(bool bSupportAudioQuality, SessionPreference.AudioQuality setting)
        {
            if (setting.isMute)
            {
                // title
                AudioQualityMenuItem.Title = Resources.IDS_TOOLBAR_AUDIO_QUALITY + Resources.IDS_TOOLBAR_AUDIO_QUALITY_MUTE;
            }
            else
            {
                ToolMenuItem chIt = null;
                switch (setting.qualityOption)
                {
                    case SessionPreference.AudioQuality.AudioQualityOption.LOW:
                        AudioQualityMenuItem.Title = Resources.IDS_TOOLBAR_AUDIO_QUALITY + Resources.IDS_TOOLBAR_AUDIO_QUALITY_LOW;
                        chIt = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityLow);
                        break;
                    case SessionPreference.AudioQuality.AudioQualityOption.MEDIUM:
                        AudioQualityMenuItem.Title = Resources.IDS_TOOLBAR_AUDIO_QUALITY + Resources.IDS_TOOLBAR_AUDIO_QUALITY_MEDIUM;
                        chIt = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityMedium);
                        break;
                    case SessionPreference.AudioQuality.AudioQualityOption.HIGH:
                        AudioQualityMenuItem.Title = Resources.IDS_TOOLBAR_AUDIO_QUALITY + Resources.IDS_TOOLBAR_AUDIO_QUALITY_HIGH;
                        chIt = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityHigh);
                        break;
                    case SessionPreference.AudioQuality.AudioQualityOption.ULTRAHIGH_256K:
                        AudioQualityMenuItem.Title = Resources.IDS_TOOLBAR_AUDIO_QUALITY + Resources.IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH2;
                        chIt = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityUltraHigh2);
                        break;
                    case SessionPreference.AudioQuality.AudioQualityOption.ULTRAHIGH_384K:
                        AudioQualityMenuItem.Title = Resources.IDS_TOOLBAR_AUDIO_QUALITY + Resources.IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH1;
                        chIt = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityUltraHigh1);
                        break;
                }

                if (chIt != null)
                {
                    chIt.IsChecked = true;
                }
            }
            // Check mute option
            AudioQualityMenuMute.IsChecked = setting.isMute;

            // Enable quality items only if supported and not muted
            EnableAudioQualityItem(bSupportAudioQuality && !setting.isMenuDisabled && !setting.isMute);
        }

        /// <summary>
        /// Every child except mute, the separator included, receives the same enabled value. The
        /// mute item's enabled state is never touched here.
        /// </summary>
        private void EnableAudioQualityItem(bool enable)
        {
            foreach (var item in AudioQualityMenuItem.Children)
            {
                // Enable or disable, mute option would be controlled separately
                if (item.ModelName != KeyAudioQualityMute)
                {
                    item.IsEnabled = enable;
                }
            }
        }

        /// <summary>
        /// An empty key shows or hides the whole audio submenu together with _sessionNoteSplit; any
        /// other key affects only the child with that model name. key must not be null, since
        /// Length is read first.
        /// </summary>
        public void SetAudioQualityVisible(string key, bool show)
        {
            if (key.Length == 0)
            {
                // show whole audio quality menu container
                SetMenuVisible(AudioQualityMenuItem, show);
                SetMenuVisible(_sessionNoteSplit, show);
            }
            else
            {
                ToolMenuItem m = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, key);
                SetMenuVisible(m, show);
            }
        }

        public bool IsShowAudioQuality()
        {
            return IsMenuVisible(AudioQualityMenuItem);
        }

        /// <summary>
        /// Only a non-empty key has an effect. It must match a child's model name, because the
        /// found item is used directly.
        /// </summary>
        public void SetAudioQualityEnabled(string key, bool enabled)
        {
            if (key.Length == 0)
            {
                // intentionally left blank
            }
            else
            {
                ToolMenuItem m = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, key);
                m.IsEnabled = enabled;
            }
        }

        /// <summary>
        /// A flag in func whose menu is hidden cancels the whole call, so a combined value such as
        /// File | CopyPaste changes nothing while either menu is hidden. RemoteControl has no such
        /// check. After the set changes, the tooltip and icon are rebuilt.
        /// </summary>
        public void SetLimitedAlert(LimitedFunctions func, bool on)
        {
            // cancel SetLimitedAlert for File, AudioQuality or CopyPaste if such menu is not visible
            if ((func & LimitedFunctions.File) != 0)
            {
                if (FileTransferMenu.IsVisible != Visibility.Visible)
                {
                    return;
                }
            }
            if ((func & LimitedFunctions.AudioQuality) != 0)
            {
                if (AudioQualityMenuItem.IsVisible != Visibility.Visible)
                {
                    return;
                }
            }
            if ((func & LimitedFunctions.CopyPaste) != 0)
            {
                if (ClipboardSyncMenu.IsVisible != Visibility.Visible)
                {
                    return;
                }
            }
            if (on)
            {
                // Setting and clearing use bitwise OR and AND NOT, so repeating a call has no
                // further effect.
                _limitedFunctions = _limitedFunctions | func;
            }
            else
            {
                _limitedFunctions = _limitedFunctions & (~func);
            }
            SetLimitedAlertVisibility();
        }

        /// <summary>
        /// Builds the text in a fixed order: the remote-control notice, then one file or clipboard
        /// tip (a combined tip when both are set), then the audio tip, joined by blank lines. For
        /// example, RemoteControl | CopyPaste gives the remote-control text, two newlines, then the
        /// clipboard text.
        /// </summary>
        private void SetLimitedAlertVisibility()
        {
            string description = "";

            string tip = "";
            if ((_limitedFunctions & LimitedFunctions.RemoteControl) != 0)
            {
                description = Resources.IDS_REMOTE_CONTROL_DISABLED;
            }
            // File and CopyPaste together take the combined message, so neither single tip appears
            // in that case.
            if ((_limitedFunctions & LimitedFunctions.File) != 0 &&
                (_limitedFunctions & LimitedFunctions.CopyPaste) != 0)
            {
                tip = Resources.IDS_TOOLBAR_SESSION_FILE_CB_LIMITED;
            }
            else if ((_limitedFunctions & LimitedFunctions.File) != 0)
            {
                tip = Resources.IDS_TOOLBAR_SESSION_FILE_TRANSFER_LIMITED;
            }
            else if ((_limitedFunctions & LimitedFunctions.CopyPaste) != 0)
            {
                tip = Resources.IDS_TOOLBAR_SESSION_CLIPBOARD_LIMITED;
            }
            if (!string.IsNullOrEmpty(tip))
            {
                if (string.IsNullOrEmpty(description))
                {
                    description = tip;
                }
                else
                {
                    description += string.Format("\n\n{0}", tip);
                }
            }

            if ((_limitedFunctions & LimitedFunctions.AudioQuality) != 0)
            {
                tip = Resources.IDS_TOOLBAR_AUDIO_QUALITY_LIMITED;
                if (string.IsNullOrEmpty(description))
                {
                    description = tip;
                }
                else
                {
                    description += string.Format("\n\n{0}", tip);
                }
            }

            IconExtraInfoTooltip = description;
            // The icon shows whenever any flag is set, including RemoteControl, which has no guard
            // in SetLimitedAlert.
            if (_limitedFunctions != 0)
            {
                IconExtraInfoVisibility = Visibility.Visible;
            }
            else
            {
                IconExtraInfoVisibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// trialTypes is indexed by TrialFeatureType, so it must be long enough for every index
        /// read here. Each feature updates its own items: the multi-window monitor entry, the
        /// frame-rate items, the YUV444 profile, the mic, device redirection, the 384K audio option
        /// and the stylus.
        /// </summary>
        public void SetTrial(SessionDataModel.TrialType[] trialTypes)
        {
            SessionDataModel.TrialType trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.Monitor];
            
            foreach (ToolMenuItem item in MonitorMenu.Children)
            {
                // string.Format writes the uint in decimal, so the matched action is
                // RSSwitchMonitors_4294967294; UncheckMonitorMenu ties the same id to the
                // KeyMultiMultiWindows item.
                if (item.Action == string.Format("{0}_{1}", "RSSwitchMonitors", 0xFFFFFFFEu))
                {
                    item.IsTrial = trialType == SessionDataModel.TrialType.ShowTrial;
                    break;
                }
            }

            // FPS turbo/ultra high support
            trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.FpsTurbo];
            FpsTurboMenuItem.IsTrial = trialType == SessionDataModel.TrialType.ShowTrial;
            // The ultra-high trial mark is updated only while turbo is collapsed; otherwise
            // ultra-high keeps its previous mark.
            if (FpsTurboMenuItem.IsVisible == Visibility.Collapsed)
            {
                trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.FpsUltraHigh];
                FpsUltraHighMenuItem.IsTrial = trialType == SessionDataModel.TrialType.ShowTrial;
            }

            // BestQualityYUV444 support
            trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.VideoProfileBestQualityWithYUV444];
            // Trial types other than the three handled here leave the item's visibility and mark
            // unchanged.
            if (trialType == SessionDataModel.TrialType.ShowTrial)
            {
                SetMenuVisible(_menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444], true);
                _menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444].IsTrial = true;
            }
            else if (trialType == SessionDataModel.TrialType.Supported)
            {
                SetMenuVisible(_menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444], true);
                _menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444].IsTrial = false;
            }
            else if (trialType == SessionDataModel.TrialType.Unsupported)
            {
                SetMenuVisible(_menuVideoProfile[(int)VideoProfileMenu.BestQualityWithYUV444], false);
            }

            // Remote Mic support
            trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.RemoteMic];
            // Anything other than ShowTrial, Unsupported included, clears the mark without
            // changing visibility.
            if (trialType == SessionDataModel.TrialType.ShowTrial)
            {
                RemoteMicMenuItem.IsTrial = true;
            }
            else
            {
                RemoteMicMenuItem.IsTrial = false;
            }

            // device redirect       
            trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.DeviceRedirect];
            if (trialType == SessionDataModel.TrialType.ShowTrial)
            {
                RemoteUSBMenuItem.IsTrial = true;
            }
            else
            {
                RemoteUSBMenuItem.IsTrial = false;
            }

            // SuperAudioQuality input support
            ToolMenuItem menuItem = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityUltraHigh1);
            trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.SuperAudio384Quality];
            // ShowTrial shows and enables both ultra-high options but marks only UltraHigh1 as
            // trial. Supported shows and enables UltraHigh1 alone, and Unsupported hides
            // UltraHigh1 and leaves UltraHigh2 as it was. A later SetAudioQualityMenu call may
            // disable them again.
            if (trialType == SessionDataModel.TrialType.ShowTrial)
            {
                menuItem.IsEnabled = true;
                SetMenuVisible(menuItem, true);
                menuItem.IsTrial = true;
                menuItem = ToolMenuItem.FindWithModelName(AudioQualityMenuItem.Children, KeyAudioQualityUltraHigh2);
                menuItem.IsEnabled = true;
                SetMenuVisible(menuItem, true);
                menuItem.IsTrial = false;
            }
            else if (trialType == SessionDataModel.TrialType.Supported)
            {
                menuItem.IsEnabled = true;
                SetMenuVisible(menuItem, true);
                menuItem.IsTrial = false;
            }
            else if (trialType == SessionDataModel.TrialType.Unsupported)
            {
                SetMenuVisible(menuItem, false);
            }

            // RemoteStylus
            trialType = trialTypes[(int)SessionDataModel.TrialFeatureType.RemoteStylus];
            if (trialType == SessionDataModel.TrialType.ShowTrial)
            {
                RemoteStylusMenu.IsTrial = true;
            }
            else
            {
                RemoteStylusMenu.IsTrial = false;
            }
        }

        /// <summary>
        /// A disabled chat also gets a not-supported title, and both the item and its spacer are
        /// hidden; enabling restores the normal title and shows both.
        /// </summary>
        public void SetChatMenu(bool enable)
        {
            ChatMenu.IsEnabled = enable;
            ChatMenu.Title = enable ? Resources.IDS_TOOLBAR_CHAT : Resources.IDS_CHAT_MSG_FEAT_NOT_SUPPORT_DEF;
            SetMenuVisible(ChatMenu, enable);
            SetMenuVisible(ChatSpaceMenu, enable);
        }

        /// <summary>
        /// When given, enable controls visibility, not IsEnabled. Checking view-only clears the pen
        /// and laser pointer checks.
        /// </summary>
        public void SetViewOnlyMenu(bool check, bool? enable = null)
        {
            if (enable.HasValue)
            {
                SetMenuVisible(ViewOnlyMenu, enable.Value);
            }
            ViewOnlyMenu.IsChecked = check;
            if (ViewOnlyMenu.IsChecked)
            {
                ViewOnlyPenMenu.IsChecked = false;
                ViewOnlyLaserPointerMenu.IsChecked = false;
            }
        }

        /// <summary>
        /// An unknown status leaves pen and laser as they were. When given, enable sets IsCheckable
        /// of pen and laser rather than IsEnabled.
        /// </summary>
        public void SetViewOnlyAnnotationMenu(ViewOnlyAnnoStatus annoStatus, bool? enable = null)
        {
            switch (annoStatus)
            {
                case ViewOnlyAnnoStatus.Off:
                    ViewOnlyPenMenu.IsChecked = false;
                    ViewOnlyLaserPointerMenu.IsChecked = false;
                    break;
                case ViewOnlyAnnoStatus.Pen:
                    ViewOnlyPenMenu.IsChecked = true;
                    ViewOnlyLaserPointerMenu.IsChecked = false;
                    break;
                case ViewOnlyAnnoStatus.LaserPointer:
                    ViewOnlyPenMenu.IsChecked = false;
                    ViewOnlyLaserPointerMenu.IsChecked = true;
                    break;
                default:
                    break;
            }
            // Clear-all is an action, not a state, so its check is always dropped.
            ViewOnlyClearAllMenu.IsChecked = false;

            if (enable != null)
            {
                ViewOnlyPenMenu.IsCheckable = (bool)enable;
                ViewOnlyLaserPointerMenu.IsCheckable = (bool)enable;
            }

            // Clear-all is enabled exactly while pen or laser is checked, and in that case
            // view-only is unchecked; for example, status Pen leaves view-only off.
            ViewOnlyClearAllMenu.IsEnabled = (ViewOnlyPenMenu.IsChecked || ViewOnlyLaserPointerMenu.IsChecked);
            if (ViewOnlyClearAllMenu.IsEnabled)
            {
                ViewOnlyMenu.IsChecked = false;
            }
        }

        public void SetCADMenu(bool enable, bool isMac)
        {
            string menuIconUri = "icon_toolbar_ctrl_alt_del";
            string menuTitle = Resources.IDS_TOOLBAR_SPKEY_WIN;
            // Only the icon and title change for Mac; the Action string stays the same.
            if (isMac)
            {
                menuIconUri = "icon_toolbar_cmd_opt_esc";
                menuTitle = Resources.IDS_TOOLBAR_SPKEY_MAC;
            }
            CADMenu.IconUri = menuIconUri;
            CADMenu.Title = menuTitle;
            CADMenu.IsEnabled = enable;
        }

        public void SetBlankScreenMenu(bool enable, bool isChecked)
        {
            BlankScreenMenuItem.IsEnabled = enable;
            BlankScreenMenuItem.IsChecked = isChecked;
        }

        public void SetLockInputMenu(bool enable, bool isChecked)
        {
            LockInputMenuItem.IsEnabled = enable;
            LockInputMenuItem.IsChecked = isChecked;
        }

        public void SetPasteClipboardAsKeystrokesMenu(bool enable)
        {
            PasteClipboardAsKeystrokesMenu.IsEnabled = enable;
        }

        public void SetEnableSelronoShortcutMenu(bool isChecked)
        {
            EnableSelronoShortcutMenu.IsChecked = isChecked;
        }

        public void SetEnableSystemShortcutMenu(bool isChecked)
        {
            EnableSysShortcutMenu.IsChecked = isChecked;
        }

        public void SetEnableReleasingShortcutMenu(bool isChecked)
        {
            EnableReleasingShortcutMenu.IsChecked = isChecked;
        }
        
        public void SetRemapCtrlShortcutMenu(bool isChecked)
        {
            RemapCtrlShortcutMenu.IsChecked = isChecked;
        }

        /// <summary>
        /// Counts visible ActionsMenu items until it reaches _sessionNoteSplit. If none were
        /// visible before it, the separator is hidden so the menu does not open with a line;
        /// otherwise the separator follows visible. Items after the split do not affect the
        /// outcome.
        /// </summary>
        public void SetSessionNoteVisible(bool visible)
        {
            int visibleMenu = 0;
            bool hasMenuBefore = true;
            foreach (var item in ActionsMenu.Children)
            {
                if (item == _sessionNoteSplit && visibleMenu == 0)
                {
                    hasMenuBefore = false;
                    break;
                }
                if (IsMenuVisible(item)) visibleMenu++;
            }
            if (!hasMenuBefore)
            {
                // hide split line if there is no visible menu before it
                SetMenuVisible(_sessionNoteSplit, false);
            }
            else
            {
                // show split line together with the session note menu
                SetMenuVisible(_sessionNoteSplit, visible);
            }
            SetMenuVisible(SessionNotesMenuItem, visible);
        }

        public void SetAndroidLightupVisible(bool visible)
        {
            SetMenuVisible(_androidLightupSplit, visible);
            SetMenuVisible(AndroidLightupMenuItem, visible);
        }

        /// <summary>
        /// Builds the same RSSwitchMonitors_&lt;id&gt; string as SetTrial, with the id in decimal,
        /// and checks the first matching child; siblings are not unchecked here.
        /// </summary>
        public void SetMonitorMenu(uint activeId)
        {
            foreach (ToolMenuItem item in MonitorMenu.Children)
            {
                if (item.Action == string.Format("{0}_{1}", "RSSwitchMonitors", activeId))
                {
                    item.IsChecked = true;
                    break;
                }
            }
        }

        /// <summary>
        /// Recomputes _remoteMicEnabled from scratch, so it is true only after INIT or READY.
        /// NO_SUBSCRIPT changes the item only when the mic feature is triable, and READY without a
        /// mute status leaves the check and action as they were. Afterwards the Actions icon is
        /// refreshed, and the voice-call item is disabled while the remote mic is enabled.
        /// </summary>
        public void UpdateRemoteMicUI(IRISCommand.MICROPHONE_STATUS micStatus, bool? muteStatus)
        {
            if (RemoteMicMenuItem == null)
            {
                return;
            }

            _remoteMicEnabled = false;
            
            switch (micStatus)
            {
                case IRISCommand.MICROPHONE_STATUS.NO_SUBSCRIPT:
                    // A null SessionData counts as not triable, so the item is left unchanged.
                    if (SessionData?.IsFeatureTriable(SessionDataModel.TrialFeatureType.RemoteMic) ?? false)
                    {
                        RemoteMicMenuItem.IsEnabled = true;
                        RemoteMicMenuItem.IsChecked = false;
                        RemoteMicMenuItem.Action = "RSRemoteMicEnable";
                    }
                    break;
                case IRISCommand.MICROPHONE_STATUS.NOT_SUPPORT:
                    RemoteMicMenuItem.IsEnabled = false;
                    break;
                case IRISCommand.MICROPHONE_STATUS.WAIT_INIT:
                    RemoteMicMenuItem.IsEnabled = !_voiceCallEnabled;
                    RemoteMicMenuItem.IsChecked = false;
                    RemoteMicMenuItem.Action = "RSRemoteMicEnable";
                    break;
                case IRISCommand.MICROPHONE_STATUS.INIT:
                    _remoteMicEnabled = true;
                    RemoteMicMenuItem.IsEnabled = false; // Disable remote mic menu until status is READY
                    RemoteMicMenuItem.IsChecked = true; // Although disabled, we are working on enabling it.
                    RemoteMicMenuItem.Action = "RSRemoteMicDisable";
                    break;
                case IRISCommand.MICROPHONE_STATUS.READY:
                    _remoteMicEnabled = true;
                    RemoteMicMenuItem.IsEnabled = true;
                    if (muteStatus.HasValue)
                    {
                        // The item is checked when the mic is not muted, and its action is set so
                        // a click toggles to the other state.
                        RemoteMicMenuItem.IsChecked = !muteStatus.Value;
                        if (muteStatus.Value)
                        {
                            RemoteMicMenuItem.Action = "RSRemoteMicEnable";
                        }
                        else
                        {
                            RemoteMicMenuItem.Action = "RSRemoteMicDisable";
                        }
                    }
                    break;
                case IRISCommand.MICROPHONE_STATUS.ADM_DISABLE:
                    RemoteMicMenuItem.IsEnabled = !_voiceCallEnabled;
                    RemoteMicMenuItem.IsChecked = false;
                    break;
                default:
                    RemoteMicMenuItem.IsEnabled = false;
                    RemoteMicMenuItem.IsChecked = false;
                    break;
            }

            UpdateActionsMenuIcon();
            VoiceCallMenuItem.IsEnabled = !_remoteMicEnabled;
        }


        /// <summary>
        /// AdmDisabled unchecks the item only if it is visible. Ready follows capturingInProgress.
        /// A failed webcam start disables and unchecks it, and any other state makes it visible and
        /// unchecked. Every path past the null check ends by refreshing the Actions icon.
        /// </summary>
        public void UpdateRemoteCameraUI(AlbeNix.RemoteCameraStateType state, bool capturingInProgress)
        {
            if (RemoteCameraMenuItem == null)
            {
                return;
            }

            switch (state)
            {
                case AlbeNix.RemoteCameraStateType.AdmDisabled:
                    if (IsMenuVisible(RemoteCameraMenuItem))
                    {
                        SetRemoteCameraMenuChecked(false);
                    }
                    break;
                case AlbeNix.RemoteCameraStateType.Ready:
                    SetRemoteCameraMenuChecked(capturingInProgress);
                    break;
                case AlbeNix.RemoteCameraStateType.InitLocalWebCamFailed:
                    SetRemoteCameraMenuEnable(false);
                    SetRemoteCameraMenuChecked(false);
                    break;
                default:
                    if (!IsMenuVisible(RemoteCameraMenuItem))
                    {
                        SetMenuVisible(RemoteCameraMenuItem, true);
                    }
                    SetRemoteCameraMenuChecked(false);
                    break;
            }

            UpdateActionsMenuIcon();
        }

        /// <summary>
        /// Counts mic and camera items that are both enabled and checked; one or more selects the
        /// mic-on icon. A mic in INIT is checked but disabled, so it does not count. With none
        /// counted, IsFlagOn(8u) on the in-session status flags chooses the mic-off icon, and
        /// otherwise the default icon is used.
        /// </summary>
        private void UpdateActionsMenuIcon()
        {
            int micCamerEnableSwitchOnCount = 0;
            if (RemoteMicMenuItem != null && RemoteMicMenuItem.IsEnabled && RemoteMicMenuItem.IsChecked) micCamerEnableSwitchOnCount++;
            if (RemoteCameraMenuItem != null && RemoteCameraMenuItem.IsEnabled && RemoteCameraMenuItem.IsChecked) micCamerEnableSwitchOnCount++;

            if (micCamerEnableSwitchOnCount > 0)
            {
                // near red dot icon
                ActionsMenu.IconUri = "icon_toolbar_more_mic_on_default";
                return;
            }

            if (micCamerEnableSwitchOnCount <= 0)
            {
                // mute
                if (SessionData.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(8u))
                {
                    ActionsMenu.IconUri = "icon_toolbar_more_mic_off_default";
                }
                else
                {
                    ActionsMenu.IconUri = "icon_toolbar_more_default";
                }
                return;
            }
        }

        /// <summary>
        /// Stores the call state and sets the call item from enableVoiceCallMenu. The mic item is
        /// first set from _remoteMicEnabled, then the switch overrides that: WAIT_INIT, READY and
        /// ADM_DISABLE enable it only while no call is on, and every other status disables it.
        /// </summary>
        public void UpdateVoiceCallUI(IRISCommand.MICROPHONE_STATUS micStatus, bool enableVoiceCall, bool enableVoiceCallMenu = true)
        {
            _voiceCallEnabled = enableVoiceCall;
            VoiceCallMenuItem.IsEnabled = enableVoiceCallMenu;
            RemoteMicMenuItem.IsEnabled = _remoteMicEnabled && !_voiceCallEnabled;

            if (RemoteMicMenuItem == null)
            {
                return;
            }

            switch (micStatus)
            {
                case IRISCommand.MICROPHONE_STATUS.WAIT_INIT:
                case IRISCommand.MICROPHONE_STATUS.READY:
                case IRISCommand.MICROPHONE_STATUS.ADM_DISABLE:
                    RemoteMicMenuItem.IsEnabled = !_voiceCallEnabled;
                    break;
                case IRISCommand.MICROPHONE_STATUS.NOT_SUPPORT:
                    RemoteMicMenuItem.IsEnabled = false;
                    break;                
                default:
                    RemoteMicMenuItem.IsEnabled = false;
                    break;
            }
        }

        /// <summary>
        /// A null or empty list leaves the existing children in place but hides and disables the
        /// menu. Otherwise the children are rebuilt, one checkable item per session with action
        /// ToolbarShare_&lt;ID&gt;, checked when the session is marked. Returns whether the menu is
        /// shown.
        /// </summary>
        public bool ConstructTerminalMenu(TerminalSessionList tsl)
        {
            bool showUserToSwitch = false;

            // Check if at least one terminal is available
            if (tsl != null && tsl.TerminalSessions.Count > 0)
            {
                TerminalSessionMenuItem.Children.Clear();
                foreach (TerminalSessionList.TerminalSession item in tsl.TerminalSessions)
                {
                    DrawIconAndText newMenu = new DrawIconAndText(item.DisplayName)
                    {
                        ModelName = item.Name,
                        Parent = TerminalSessionMenuItem,
                        IsCheckable = true,
                        RadioGroup = KeyGroupTerminalSession,
                        Action = "ToolbarShare_" + item.ID.ToString(),
                        IsTextVisible = Visibility.Visible
                    };
                    // Checks are only set, never cleared, which is enough because every child here
                    // is newly created.
                    if (item.Checked)
                    {
                        newMenu.IsChecked = true;
                    }
                    TerminalSessionMenuItem.Children.Add(newMenu);
                }                
                showUserToSwitch = true;
            }

            SetTerminalSessionMenu(showUserToSwitch);
            return showUserToSwitch;
        }
        /// <summary>
        /// Splits each action on underscores and compares the second part to id, ignoring case; for
        /// example ToolbarShare_3 matches id 3, and the first match is checked. The result is false
        /// in every case.
        /// </summary>
        public bool UpdateTerminalSessionMenu(int id)
        {
            bool showUserToSwitch = false;
            foreach (ToolMenuItem item in TerminalSessionMenuItem.Children)
            {
                string[] items = item.Action.Split('_');
                if (items.Length > 1 && string.Compare(items[1], id.ToString(), true) == 0)
                {
                    item.IsChecked = true;
                    break;
                }
            }
            return showUserToSwitch;
        }
        /// <summary>
        /// Shows the terminal item and its spacer and sets the enabled state, all from the same
        /// flag.
        /// </summary>
        public void SetTerminalSessionMenu(bool show)
        {
            SetMenuVisible(TerminalSessionMenuItem, show);
            SetMenuVisible(TerminalSessionSpaceMenuItem, show);
            EnableTerminalSessionMenu(show);
        }
        public void EnableTerminalSessionMenu(bool enable)
        {
            TerminalSessionMenuItem.IsEnabled = enable;
        }

        /// <summary>
        /// uint.MaxValue maps to the KeyMultiOneWindow item and 0xFFFFFFFE to KeyMultiMultiWindows;
        /// other ids change nothing. The found item is used directly, so it must exist.
        /// </summary>
        public void UncheckMonitorMenu(uint dispId)
        {
            switch (dispId)
            {
                case uint.MaxValue:
                    ToolMenuItem.FindWithModelName(MonitorMenu.Children, KeyMultiOneWindow).IsChecked = false;
                    break;
                case 0xFFFFFFFEu:
                    ToolMenuItem.FindWithModelName(MonitorMenu.Children, KeyMultiMultiWindows).IsChecked = false;
                    break;
            }
        }

        /// <summary>
        /// true puts the RSFullScreen id, the ON title and the plain full-screen icon on the item
        /// and hides the small icon. false switches to the end-full-screen variants and shows the
        /// small icon.
        /// </summary>
        public void UpdateFullScreenMenu(bool isFullScreen)
        {
            FullScreenMenuItem.AutomationId = isFullScreen ? "RSFullScreen" : "RSCancelFullScreen";
            FullScreenMenuItem.IconUri = isFullScreen ? "icon_toolbar_full_screen" : "icon_toolbar_end_full_screen";
            FullScreenMenuItem.Title = isFullScreen ? Resources.IDS_TOOLBAR_FUULSCREEN_ON : Resources.IDS_TOOLBAR_FUULSCREEN_OFF;
            ShowFullScreenMinIcon = isFullScreen ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// Decides from the icon alone: a null item, or an icon containing
        /// icon_toolbar_full_screen, gives false. icon_toolbar_end_full_screen does not contain
        /// that text, so this returns true exactly after UpdateFullScreenMenu(false).
        /// </summary>
        public bool IsFullScreenMode()
        {
            if (FullScreenMenuItem == null || FullScreenMenuItem.IconUri.IndexOf("icon_toolbar_full_screen") >= 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// An empty title falls back to the start or stop resource; enable is applied only when a
        /// value is given.
        /// </summary>
        public void UpdateRecordingMenu(bool isRecording, bool? enable = null, string title = "")
        {
            if (isRecording)
            {
                RecordMenu.IconUri = "icon_toolbar_session_recording_running_default";
                RecordMenu.Action = "RSStopRecording";
                RecordMenu.Title = String.IsNullOrEmpty(title) ? Resources.IDS_TOOLBAR_SESSION_RECORDING_STOP : title;
            }
            else
            {
                RecordMenu.IconUri = "icon_toolbar_session_recording_default";
                RecordMenu.Action = "RSStartRecording";
                RecordMenu.Title = String.IsNullOrEmpty(title) ? Resources.IDS_TOOLBAR_SESSION_RECORDING_START : title;
            }

            if (enable != null)
            {
                RecordMenu.IsEnabled = (bool)enable;
            }
        }

        /// <summary>
        /// With the local-cursor feature, exactly one cursor item is checked: both, local only, or
        /// remote only, which is also the result when local is false. Without the feature, the
        /// local and both items are collapsed and nothing is checked.
        /// </summary>
        public void UpdateCursorMenu(bool local, bool remote, bool supportLocalCursorFeature = true)
        {
            if (supportLocalCursorFeature)
            {
                if (local && remote)
                {
                    // local + remote
                    ToolMenuItem menu = ToolMenuItem.FindWithModelName(ScreenSetMenu.Children, KeyShowLocalRemoteCursor);
                    if (menu != null) menu.IsChecked = true;
                }
                else if (local)
                {
                    // local only
                    ToolMenuItem menu = ToolMenuItem.FindWithModelName(ScreenSetMenu.Children, KeyShowLocalCursor);
                    if (menu != null) menu.IsChecked = true;
                }
                else
                {
                    // remote only
                    ToolMenuItem menu = ToolMenuItem.FindWithModelName(ScreenSetMenu.Children, KeyShowRemoteCursor);
                    if (menu != null) menu.IsChecked = true;
                }
            }
            else
            {
                ToolMenuItem menu = ToolMenuItem.FindWithModelName(ScreenSetMenu.Children, KeyShowLocalRemoteCursor);
                if (menu != null) menu.IsVisible = Visibility.Collapsed;
                menu = ToolMenuItem.FindWithModelName(ScreenSetMenu.Children, KeyShowLocalCursor);
                if (menu != null) menu.IsVisible = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// set RemoteTab properties, for the properties in submenu, use name split by '.'.
        /// </summary>
        public override bool SetPropValue(string name, object value)
        {
            bool ret = false;
            // Only the first dot splits. For example, ScreenSetting.MenuPercentage.IsChecked looks
            // for a ToolMenu child named ScreenSetting and passes MenuPercentage.IsChecked on to
            // it. Only ToolMenu is searched, not ToolMenuLeft or ToolMenuRight, and no match
            // returns false.
            int i = name.IndexOf('.');
            if (i == -1)
            {
                ret = base.SetPropValue(name, value);
            }
            else
            {
                string n = name.Substring(0, i);
                string subname = name.Substring(i + 1);
                foreach (ToolMenuItem child in ToolMenu)
                {
                    if (child.ModelName == n)
                    {
                        ret = child.SetPropValue(subname, value);
                        break;
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// set RemoteTab properties, for the properties in submenu, use name split by '.'.
        /// </summary>
        public override bool SetPropValue(string name, string value)
        {
            bool ret = false;
            // Same routing as the object overload, for string values.
            int i = name.IndexOf('.');
            if (i == -1)
            {
                ret = base.SetPropValue(name, value);
            }
            else
            {
                string n = name.Substring(0, i);
                string subname = name.Substring(i + 1);
                foreach (ToolMenuItem child in ToolMenu)
                {
                    if (child.ModelName == n)
                    {
                        ret = child.SetPropValue(subname, value);
                        break;
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Reads the stored dimension for the current monitor. If bit 0x4 of its flags is set,
        /// original size wins at 100%. Otherwise the scale's text, such as 150%, is matched against
        /// the percentage titles; with no match, for example 83, zoom to fit is checked but the
        /// stored scale is still applied. Without a stored dimension, only Resolution gets a
        /// default and no item changes.
        /// </summary>
        public void LoadScreenZoomOption()
        {
            SessionDimension? dimension = SessionData.Preference.GetDimension((uint)SessionData.MonitorDisplay, SessionTypeDefs.Remote);
            if (dimension.HasValue)
            {
                SessionDimension dims = dimension.Value;
                string name = string.Format("{0}%", dims.ZoomScale);
                ToolMenuItem s = null;
                if ((dims.Flags & 0x4) > 0)
                {
                    OriginalOptionMenu.IsChecked = true;
                    CurrentZoomPercentage = 100;
                    return;
                }
                foreach (ToolMenuItem child in ZoomOptionMenu.Children)
                {
                    if (child.Title == name)
                    {
                        s = child;
                        break;
                    }
                }

                // Zoom to fit is the fallback for any scale that has no percentage item.
                if (s == null)
                    s = ZoomToFitOptionMenu;

                s.IsChecked = true;
                CurrentZoomPercentage = dims.ZoomScale;
            }
            else
            {
                // Gives the fit calculation a non-zero resolution until a real one is known.
                Resolution = new System.Drawing.Size(1080, 768);
            }
        }

        public bool IsZoomToFitChecked()
        {
            if (ZoomToFitOptionMenu == null || ZoomToFitOptionMenu.IsChecked == false)
                return false;
            return true;
        }

        /// <summary>
        /// Called before an action is handled further. Returning false leaves the action to later
        /// handling, and true marks it as finished here. The zoom cases keep CurrentZoomPercentage
        /// and the checked items in step, while RSResolutionChanged and the rotate cases return
        /// true.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            switch (Action)
            {
                case "RSZoomIn":
                case "RSZoomOut":
                    OriginalOptionMenu.IsChecked = false;
                    ZoomToFitOptionMenu.IsChecked = false;
                    foreach (ToolMenuItem item in ZoomOptionMenu.Children)
                    {
                        item.IsChecked = false;
                    }
                    // Steps are 10 points, and the test is on the value before the step. For
                    // example, 100 becomes 90 on zoom out and 110 on zoom in, while 10 stays 10 on
                    // zoom out.
                    if (Action == "RSZoomOut" && CurrentZoomPercentage > 10)
                    {
                        CurrentZoomPercentage -= 10;
                    }
                    if (Action == "RSZoomIn" && CurrentZoomPercentage < 300)
                    {
                        CurrentZoomPercentage += 10;
                    }
                    // return false to let SR to handle actual zoom behavior
                    return false;
                case "RSSwitchZoomToOriginal":
                    OriginalOptionMenu.IsChecked = true;
                    CurrentZoomPercentage = 100;
                    foreach (ToolMenuItem item in ZoomOptionMenu.Children)
                    {
                        item.IsChecked = false;
                    }
                    // return false to let SR to handle actual zoom behavior
                    return false;
                case "RSSwitchZoomToFit":
                    foreach (ToolMenuItem item in ZoomOptionMenu.Children)
                    {
                        item.IsChecked = false;
                    }
                    // With no resolution known yet, the ratio cannot be formed, so the fit item
                    // stays unchecked and the percentage is left alone.
                    if (Resolution.Width == 0 || Resolution.Height == 0)
                    {
                        return false;
                    }
                    ZoomToFitOptionMenu.IsChecked = true;
                    // The fit is the smaller of the width and height ratios, truncated. A 1600 by
                    // 900 window showing a 1920 by 1080 remote gives 0.833 for both, so the result
                    // is 83%.
                    double p1 = VideoWndWidth / Resolution.Width;
                    {
                        double p2 = VideoWndHeight / Resolution.Height;
                        {
                            double p = Math.Min(p1, p2);
                            CurrentZoomPercentage = (int)(p * 100);
                            // return false to let SR to handle actual zoom behavior
                            return false;
                        }
                    }
                case "RSSwitchScreenPercentage":
                    bool found = false;
                    foreach (ToolMenuItem item in ZoomOptionMenu.Children)
                    {
                        if (item.IsChecked == true)
                        {
                            // Drops the trailing percent sign and parses the rest, so 40% gives
                            // 40; a title in any other form would throw here.
                            int percentage = int.Parse(item.Title.Substring(0, item.Title.Length - 1));
                            OriginalOptionMenu.IsChecked = false;
                            ZoomToFitOptionMenu.IsChecked = false;
                            CurrentZoomPercentage = percentage;

                            found = true;
                            break;
                        }
                    }

                    // With no item checked, the one within 0.1 of the current percentage is
                    // checked; for example 150 checks 150%, while 83 matches nothing and leaves
                    // all items unchecked.
                    if (!found)
                    {
                        // NOTE: because zoom option may be changed by OSC, requires to mark the corresponding one

                        // Mark the matching one
                        double current = CurrentZoomPercentage;
                        foreach (ToolMenuItem item in ZoomOptionMenu.Children)
                        {
                            int percentage = int.Parse(item.Title.Substring(0, item.Title.Length - 1));
                            if (UtilExtensions.BeEqualTo(current, percentage, 0.1) && !item.IsChecked)
                            {
                                item.IsChecked = true;
                                break;
                            }
                        }
                    }
                    // return false to let SR to handle actual zoom behavior
                    return false;
                case "RSResolutionChanged":
                    // Runs synchronously on the UI thread. A checked zoom to fit is recomputed
                    // against the new resolution, which raises ZoomOptionChanged through the
                    // setter, and then the event is raised once more.
                    Action method = delegate
                    {
                        // ZoomToFit resolution could be changed
                        if (ZoomToFitOptionMenu.IsChecked == true)
                        {
                            PreUICommandHandle("RSSwitchZoomToFit");
                        }

                        // notify ScreenSetting page 
                        if (ZoomOptionChanged != null)
                        {
                            ZoomOptionChanged();
                        }
                    };
                    Application.Current.Dispatcher.Invoke(method);
                    return true;
                // Keeps the angle at 0, 90, 180 or 270: adding 360 before the modulo keeps it
                // non-negative, so 0 becomes 270 on left and 270 becomes 0 on right. Without a
                // RemoteTask nothing changes, yet the action is still reported as handled.
                case "RSRotateLeft":
                    {
                        RemoteTask rt = BackgroundTask as RemoteTask;
                        if (rt != null)
                        {
                            _currentRotateAngle -= 90;
                            _currentRotateAngle += 360;
                            _currentRotateAngle %= 360;
                            rt.RotateVideo(UIKey, _currentRotateAngle);
                        }
                    }
                    return true;
                case "RSRotateRight":
                    {
                        RemoteTask rt = BackgroundTask as RemoteTask;
                        if (rt != null)
                        {
                            _currentRotateAngle += 90;
                            _currentRotateAngle %= 360;
                            rt.RotateVideo(UIKey, _currentRotateAngle);
                        }
                    }
                    return true;
                default:
                    break;
            }
            return false;

        }

        /// <summary>
        /// SyncRemoteSessionToolBar rebuilds the toolbar and reports false; every other action goes
        /// to the base class.
        /// </summary>
        public override bool BgCommandAction(string Action)
        {
            bool bRet = false;
            switch (Action)
            {
                case "SyncRemoteSessionToolBar":
                    SetupToolbar();
                    break;
                default:
                    bRet = base.BgCommandAction(Action);
                    break;
            }
            return bRet;
        }
        /// <summary>
        /// Visible while any limited-function flag is set. SetLimitedAlertVisibility sets both this
        /// and the tooltip.
        /// </summary>
        private Visibility _iconExtraInfoVisibility = Visibility.Collapsed;
        public Visibility IconExtraInfoVisibility
        {
            get { return _iconExtraInfoVisibility; }
            set { SetProperty(ref _iconExtraInfoVisibility, value); }
        }

        private string _iconExtraInfoTooltip = string.Empty;
        public string IconExtraInfoTooltip
        {
            get { return _iconExtraInfoTooltip; }
            set { SetProperty(ref _iconExtraInfoTooltip, value); }
        }

        private string _LocalLanguage = "/StringResources.xaml";
        public string LocalLanguage
        {
            get { return _LocalLanguage; }
            set { SetProperty(ref _LocalLanguage, value); }
        }

        /// <summary>
        /// The keyboard hook is re-evaluated only on an actual change and only while the session is
        /// in progress.
        /// </summary>
        public override bool IsActivated
        {
            get
            {
                return base.IsActivated;
            }
            set
            {
                if (this.IsActivated != value)
                {
                    base.IsActivated = value;

                    if (SessionData?.SessionState == Sessions.SESSION_STATE.STATE_IN_SESSION)
                    {
                        HandleHookEvent();
                    }
                }
            }
        }

        /// <summary>
        /// Same rule as IsActivated: a real change during a session re-evaluates the keyboard hook.
        /// </summary>
        public override bool IsSelected
        {
            get
            {
                return base.IsSelected;
            }
            set
            {
                if (this.IsSelected != value)
                {
                    base.IsSelected = value;

                    if (SessionData?.SessionState == Sessions.SESSION_STATE.STATE_IN_SESSION)
                    {
                        HandleHookEvent();
                    }
                }
            }
        }

        /// <summary>
        /// The hook is turned on only when the tab is selected and activated, has a window handle
        /// and the OSC is hidden; every other combination turns it off. A null delegate skips both.
        /// </summary>
        private void HandleHookEvent()
        {
            if (KeyboardHook == null)
            {
                return;
            }
            if (IsSelected && IsActivated && HWNDTabWin != IntPtr.Zero && ShowOSC == false)
            {
                // do not response when OSC is showing
                KeyboardHook(true);
            }
            else
            {
                KeyboardHook(false);
            }
        }

        /// <summary>
        /// A plain property without notification. A change reaches the hook only at the next real
        /// IsSelected or IsActivated change.
        /// </summary>
        public bool ShowOSC
        {
            get; set;
        }

        /// <summary>
        /// Cast to RemoteTask by the rotate commands and the USB list update. The rotate cases
        /// accept another type, but the USB update casts directly.
        /// </summary>
        public BgTask BackgroundTask { get; set; }

        public Visibility _showAutoLogin = Visibility.Collapsed;
        public Visibility ShowAutoLogin
        {
            get { return _showAutoLogin; }
            set { SetProperty(ref _showAutoLogin, value); }
        }

        private string _oscAccountName = string.Empty;
        public string OSCAccountName 
        {
            get { return _oscAccountName; }
            set { SetProperty(ref _oscAccountName, value); } 
        }

        /// <summary>
        /// Read by the zoom-to-fit calculation; a width or height of zero gives a 0% fit.
        /// </summary>
        public double VideoWndWidth { get; set; }
        public double VideoWndHeight { get; set; }

        public uint DisplayId { get; set; } = 0xFFFFFFF0u;
        public IntPtr VideoContainerHWnd { get; set; } = IntPtr.Zero;
        public IntPtr VideoHWnd { get; set; } = IntPtr.Zero;
        public IntPtr VideoHWndSpare { get; set; } = IntPtr.Zero;
        public System.Drawing.Point Origin { get; set; } = new System.Drawing.Point(0, 0);
        /// <summary>
        /// Zero until set. Zoom to fit skips its calculation while either dimension is zero.
        /// </summary>
        public System.Drawing.Size Resolution { get; set; } = new System.Drawing.Size(0, 0);

        /// <summary>
        /// set when PreUICommandHandle() is invoked
        /// </summary>
        private double _CurrentZoomPercentage;
        /// <summary>
        /// The setter writes the ZoomOptionMenu title, so that item must exist before any
        /// assignment; each assignment also raises ZoomOptionChanged. A fractional value is shown
        /// as written, for example 83.5%.
        /// </summary>
        public double CurrentZoomPercentage {
            get
            {
                return _CurrentZoomPercentage;
            }
            set
            {
                SetProperty(ref _CurrentZoomPercentage, value);
                ZoomOptionMenu.Title = string.Format("{0}%", value);

                // notify ScreenSetting page 
                if (ZoomOptionChanged != null)
                {
                    ZoomOptionChanged();
                }
            }
        }

        /// <summary>
        /// Degrees, kept to 0, 90, 180 or 270 by the rotate commands.
        /// </summary>
        private int _currentRotateAngle;

        private bool _ScreenOptionsIsChecked;
        /// <summary>
        /// Only a real change is stored and then mirrored onto the disconnect button's IsChecked
        /// through SetPropValue.
        /// </summary>
        public bool ScreenOptionsIsChecked
        {
            get { return _ScreenOptionsIsChecked; }
            set
            {
                if (_ScreenOptionsIsChecked != value)
                {
                    SetProperty(ref _ScreenOptionsIsChecked, value);
                    if (DisconnMenu != null)
                    {
                        DisconnMenu.SetPropValue("IsChecked", value);
                    }
                }
            }
        }

        private string _ChatInputMsg = string.Empty;
        public string ChatInputMsg { get { return _ChatInputMsg; } set { SetProperty(ref _ChatInputMsg, value); } }

        public bool HasSessionNoteShown { get; set; }

        private string _sessionNoteSubject = string.Empty;
        public string SessionNoteSubject
        {
            get { return _sessionNoteSubject; }
            set { SetProperty(ref _sessionNoteSubject, value); }
        }

        private string _sessionNotes = string.Empty;
        public string SessionNotes
        {
            get { return _sessionNotes; }
            set { SetProperty(ref _sessionNotes, value); }
        }

        private bool _enableSessionNotesUpdateButton;
        public bool EnableSessionNotesUpdateButton
        {
            get { return _enableSessionNotesUpdateButton; }
            set { SetProperty(ref _enableSessionNotesUpdateButton, value); }
        }

        public bool StandAloneWindow { get; set; }
        public Window ParentWindow { get; set; }
        
        /// <summary>
        /// A plain property without notification. SetNetworkQualityVisible sets it and then calls
        /// OnRefreshSQI so the view can read the new value.
        /// </summary>
        public Visibility SQIVisibility { get; set; } = Visibility.Collapsed;

        

        /// <summary>
        /// Dispatcher.Invoke blocks the caller until the refresh has run on the UI thread.
        /// </summary>
        public void SetNetworkQualityVisible(bool visible)
        {
            if (visible)
            {
                SQIVisibility = Visibility.Visible;
            }
            else
            {
                SQIVisibility = Visibility.Collapsed;
            }
            Action method = delegate
            {
                if (OnRefreshSQI != null)
                {
                    OnRefreshSQI?.Invoke();
                }
            };
            Application.Current.Dispatcher.Invoke(method);
        }

        private int _arObjectSelectedIndex;
        public int ArObjectSelectedIndex
        {
            get { return _arObjectSelectedIndex; }
            set
            {
                SetProperty(ref _arObjectSelectedIndex, value);
            }
        }

        private ArObjectItem _arListSelectedItem;
        public ArObjectItem ArListSelectedItem
        {
            get { return _arListSelectedItem; }
            set
            {
                SetProperty(ref _arListSelectedItem, value);
            }
        }

        private ObservableCollection<ArObjectItem> arObjects = new ObservableCollection<ArObjectItem>();
        public ObservableCollection<ArObjectItem> ArObjects
        {
            get { return arObjects; }
            set { SetProperty(ref arObjects, value); }
        }

        public uint MonitorIdx { get; set; }
        public bool CloseIndependently { get; set; }

        public Thickness _videoBorderMargin = new Thickness(4, 0, 4, 4);
        public Thickness VideoBorderMargin
        {
            get { return _videoBorderMargin; }
            set { SetProperty(ref _videoBorderMargin, value); }
        }

        private Visibility _showFullScreenMinIcon = Visibility.Collapsed;
        public Visibility ShowFullScreenMinIcon
        {
            get { return _showFullScreenMinIcon; }
            set { SetProperty(ref _showFullScreenMinIcon, value); }
        }

        private Visibility _showVoiceCallIcon = Visibility.Collapsed;
        public Visibility ShowVoiceCallIcon
        {
            get { return _showVoiceCallIcon; }
            set { SetProperty(ref _showVoiceCallIcon, value); }
        }

        private Visibility _showVoiceCallView = Visibility.Collapsed;
        public Visibility ShowVoiceCallView    
        {
            get { return _showVoiceCallView; }
            set { SetProperty(ref _showVoiceCallView, value); }
        }

        private bool _isVoiceCallMicEnabled;
        public bool IsVoiceCallMicEnabled
        {
            get { return _isVoiceCallMicEnabled; }
            set { SetProperty(ref _isVoiceCallMicEnabled, value); }
        }

        private string _voiceCallMicMuteTooltip = string.Empty;
        public string VoiceCallMicMuteTooltip
        {
            get { return _voiceCallMicMuteTooltip; }
            set { SetProperty(ref _voiceCallMicMuteTooltip, value); }
        }

        private bool _isVoiceCallMicMute;
        public bool IsVoiceCallMicMute
        {
            get { return _isVoiceCallMicMute; }
            set
            {
                // The tooltip is updated before the value is stored, so a muted mic shows the
                // unmute text.
                VoiceCallMicMuteTooltip = value ? Resources.IDS_VOICECALL_UNMUTE_MIC_TOOLTIP : Resources.IDS_VOICECALL_MUTE_MIC_TOOLTIP;
                SetProperty(ref _isVoiceCallMicMute, value);
            }
        }

        private bool _isVoiceCallAudioEnabled;
        public bool IsVoiceCallAudioEnabled
        {
            get { return _isVoiceCallAudioEnabled; }
            set { SetProperty(ref _isVoiceCallAudioEnabled, value); }
        }

        private string _voiceCallAudioMuteTooltip = string.Empty;
        public string VoiceCallAudioMuteTooltip
        {
            get { return _voiceCallAudioMuteTooltip; }
            set { SetProperty(ref _voiceCallAudioMuteTooltip, value); }
        }

        private bool _isVoiceCallAudioMute;
        public bool IsVoiceCallAudioMute
        {
            get { return _isVoiceCallAudioMute; }
            set
            {
                VoiceCallAudioMuteTooltip = value ? Resources.IDS_VOICECALL_UNMUTE_SOUND_TOOLTIP : Resources.IDS_VOICECALL_MUTE_SOUND_TOOLTIP;
                SetProperty(ref _isVoiceCallAudioMute, value);
            }
        }

        private bool _isVoiceCallSrsMicMute;
        public bool IsVoiceCallSrsMicMute
        {
            get { return _isVoiceCallSrsMicMute; }
            set { SetProperty(ref _isVoiceCallSrsMicMute, value); }
        }

        private string _voiceCallDuration = "00:00:00";
        public string VoiceCallDuration
        {
            get { return _voiceCallDuration; }
            set { SetProperty(ref _voiceCallDuration, value); }
        }

        private string _voiceCallStatus = "Calling";
        public string VoiceCallStatus
        {
            get { return _voiceCallStatus; }
            set { SetProperty(ref _voiceCallStatus, value); }
        }

        private string _voiceCallName = "Computer-Name";
        public string VoiceCallName
        {
            get { return _voiceCallName; }
            set { SetProperty(ref _voiceCallName, value); }
        }

        private bool _voiceCallStopButtonVisible = true;
        public bool IsVoiceCallStopButtonVisible
        {
            get { return _voiceCallStopButtonVisible; }
            set { SetProperty(ref _voiceCallStopButtonVisible, value); }
        }

        private string _voiceCallTips = "Hide Voice Call Panel";
        public string VoiceCallTips
        {
            get { return _voiceCallTips; }
            set { SetProperty(ref _voiceCallTips, value); }
        }

        private Visibility _showRemoteUsbRemoteEmpty = Visibility.Collapsed;
        public Visibility ShowRemoteUsbRemoteEmpty
        {
            get { return _showRemoteUsbRemoteEmpty; }
            set { SetProperty(ref _showRemoteUsbRemoteEmpty, value); }
        }

        private Visibility _showRemoteUsbNoDeviceLocal = Visibility.Collapsed;
        public Visibility ShowRemoteUsbNoDeviceLocal
        {
            get { return _showRemoteUsbNoDeviceLocal; }
            set { SetProperty(ref _showRemoteUsbNoDeviceLocal, value); }
        }

        private Visibility _showRemoteUsbNotReady = Visibility.Collapsed;
        public Visibility ShowRemoteUsbNotReady
        {
            get { return _showRemoteUsbNotReady; }
            set { SetProperty(ref _showRemoteUsbNotReady, value); }
        }

        private Visibility _showRemoteUsbUI = Visibility.Collapsed;
        public Visibility ShowRemoteUsbUI
        {
            get { return _showRemoteUsbUI; }
            set { SetProperty(ref _showRemoteUsbUI, value); }
        }

        private Visibility _showDRLoadingImg = Visibility.Collapsed;
        public Visibility ShowDRLoadingImg
        {
            get { return _showDRLoadingImg; }
            set { SetProperty(ref _showDRLoadingImg, value); }
        }

        private Visibility _showDRRemoteLoadingImg = Visibility.Collapsed;
        public Visibility ShowDRRemoteLoadingImg
        {
            get { return _showDRRemoteLoadingImg; }
            set { SetProperty(ref _showDRRemoteLoadingImg, value); }
        }

        /// <summary>
        /// Filled and changed on the UI thread by UpdateRemoteUsbLocalList and
        /// RemoteUsbRedirectChange, which move a device between the two collections rather than
        /// duplicating it.
        /// </summary>
        public ObservableCollection<DeviceItem> LocalDevices { get; set; } = new ObservableCollection<DeviceItem>();
        public ObservableCollection<DeviceItem> RemoteDevices { get; set; } = new ObservableCollection<DeviceItem>();

        /// <summary>
        /// -1 means no selection. GetRemoteUsbSelectItem uses the remote index as its fallback.
        /// </summary>
        private int _remoteUsbLocalSelectedIndex = -1;
        public int RemoteUsbLocalSelectedIndex
        {
            get { return _remoteUsbLocalSelectedIndex; }
            set { SetProperty(ref _remoteUsbLocalSelectedIndex, value); }
        }

        private int _remoteUsbRemoteSelectedIndex = -1;
        public int RemoteUsbRemoteSelectedIndex
        {
            get { return _remoteUsbRemoteSelectedIndex; }
            set { SetProperty(ref _remoteUsbRemoteSelectedIndex, value); }
        }

        public ICollectionView RemoteUsbLocalList { get; set; }

        public ICollectionView RemoteUsbAttachList { get; set; }

        /// <summary>
        /// Runs asynchronously on the UI thread and wraps the given collections only on the first
        /// call; later calls keep the first views. The attach view groups devices and sorts them by
        /// SrsName in descending order.
        /// </summary>
        public void InitRemtoeUsbList(ObservableCollection<DeviceItem> localList, ObservableCollection<DeviceItem> remoteList)
        {
            Application.Current.Dispatcher.BeginInvoke((Action)(() =>
            {
                if (RemoteUsbLocalList == null)
                {

                    RemoteUsbLocalList = CollectionViewSource.GetDefaultView(localList);

                    RemoteUsbAttachList = CollectionViewSource.GetDefaultView(remoteList);
                    RemoteUsbAttachList.GroupDescriptions.Clear();
                    RemoteUsbAttachList.GroupDescriptions.Add(new PropertyGroupDescription("SrsName"));
                    RemoteUsbAttachList.SortDescriptions.Clear();
                    RemoteUsbAttachList.SortDescriptions.Add(new SortDescription("SrsName", ListSortDirection.Descending));
                    // the USB panel's lists have read them before they were set
                    OnPropertyChanged(nameof(RemoteUsbLocalList));
                    // Both views are plain properties, so change notifications are raised by hand.
                    OnPropertyChanged(nameof(RemoteUsbAttachList));
                }
            }));
        }

        /// <summary>
        /// Replaces both lists from a JSON snapshot on the UI thread. Each supported device_array
        /// entry becomes a local item. Each attached_list entry whose hardware_id matches a local
        /// item then moves that item to RemoteDevices, marked self-attached when attachedUUID
        /// equals the current server's id. Attached entries with no local match are skipped.
        /// </summary>
        public void UpdateRemoteUsbLocalList(JsonNode jNode, List<String> autoDevices)
        {
            Application.Current.Dispatcher.BeginInvoke((Action)(() =>
            {
                string uuid = ((RemoteTask)BackgroundTask).GetServerUuid();
                string srvname = ((RemoteTask)BackgroundTask).GetServerName();
                LocalDevices.Clear();
                RemoteDevices.Clear();

                if (jNode["device_array"] != null)
                {
                    foreach (JsonNode nValue in jNode["device_array"].AsArray())
                    {
                        // A missing support field counts as supported, so only an explicit false
                        // excludes a device.
                        if (nValue["support"] == null || nValue["support"].GetValue<bool>())
                        {
                            DeviceItem item = new DeviceItem();
                            // product_name, manufacturer and hardware_id must be present; the
                            // numeric fields fall back to 0 when missing.
                            item.Name = nValue["product_name"].GetValue<string>();
                            item.ProductId = nValue["product_id"] != null ? nValue["product_id"].GetValue<int>() : 0;
                            item.Vendor = nValue["manufacturer"].GetValue<string>();
                            item.VendorId = nValue["vendor_id"] != null ? nValue["vendor_id"].GetValue<int>() : 0;
                            item.HardwareId = nValue["hardware_id"].GetValue<string>();
                            item.Class = nValue["class"] != null ? nValue["class"].GetValue<int>() : 0;
                            item.SubClass = nValue["subclass"] != null ? nValue["subclass"].GetValue<int>() : 0;
                            item.Version = nValue["device_version"] != null ? nValue["device_version"].GetValue<int>() : 0;
                            item.UsbVersion = nValue["usb_version"] != null ? nValue["usb_version"].GetValue<int>() : 0;
                            item.NumberOfConfiguration = nValue["num_configurations"] != null ? nValue["num_configurations"].GetValue<int>() : 0;
                            item.NumberOfInterface = nValue["num_interfaces"] != null ? nValue["num_interfaces"].GetValue<int>() : 0;
                            item.Protocol = nValue["protocol"] != null ? nValue["protocol"].GetValue<int>() : 0;

                            // IsAutoRedirect is still false here, so the plain icon is chosen;
                            // attached items get their icon again once their flag is known.
                            SetDeviceIcon(ref item);

                            LocalDevices.Add(item);
                        }
                    }
                }

                if (jNode["attached_list"] != null)
                {
                    foreach (JsonNode nValue in jNode["attached_list"].AsArray())
                    {
                        DeviceItem item = GetRemoteUsbItem(LocalDevices, nValue["hardware_id"].GetValue<string>());
                        if (item != null)
                        {
                            string serverId = nValue["attachedUUID"].GetValue<string>();
                            item.IsAttach = true;
                            item.IsSelfAttach = uuid == serverId;
                            // Self-attached devices show the server name, others the attaching
                            // server's UUID, which also drives the grouping of the attach view.
                            item.SrsName = item.IsSelfAttach ? srvname : serverId;
                            item.IsAutoRedirect = autoDevices.IndexOf(item.HardwareId) > -1;

                            SetDeviceIcon(ref item);

                            RemoteDevices.Add(item);
                            // Moving rather than copying keeps each device in exactly one list.
                            LocalDevices.Remove(item);
                        }
                    }
                }
                ShowDRLoadingImg = Visibility.Collapsed;
                ShowRemoteUsbNotReady = Visibility.Collapsed;
                // The empty-list indicators are recomputed after both passes, so they reflect the
                // final split between local and remote.
                ShowRemoteUsbNoDeviceLocal = LocalDevices.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
                ShowRemoteUsbRemoteEmpty = RemoteDevices.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            }));
        }

        /// <summary>
        /// Maps USB classes 3, 7 and 11 to specific icons and every other class to a generic one,
        /// each with an _auto variant for auto-redirected devices; for example class 7 with auto
        /// redirect gives icon_24px_usb_classes_printer_auto. Both tables are rebuilt on every
        /// call.
        /// </summary>
        public void SetDeviceIcon(ref DeviceItem item)
        {
            Dictionary<int, string> icon = new Dictionary<int, string>()
            {
                 {3, "icon_24px_usb_classes_hid"},
                 {7, "icon_24px_usb_classes_printer"},
                 {11, "icon_24px_usb_classes_card_reader"}
            };
            Dictionary<int, string> iconAuto = new Dictionary<int, string>()
            {
                 {3, "icon_24px_usb_classes_hid_auto"},
                 {7, "icon_24px_usb_classes_printer_auto"},
                 {11, "icon_24px_usb_classes_card_reader_auto"}
            };
            string key = "icon_24px_usb_classes_others";
            if (item.IsAutoRedirect)
            {
                key = iconAuto.ContainsKey(item.Class) ? iconAuto[item.Class] : "icon_24px_usb_classes_others_auto";
            }
            else
            {
                key = icon.ContainsKey(item.Class) ? icon[item.Class] : "icon_24px_usb_classes_others";
            }
            // FindResource throws when the key is not among the application's resources, so every
            // name above must exist there.
            item.DeviceIcon = Application.Current.FindResource(key) as DrawingImage;
        }

        /// <summary>
        /// Only devices in RemoteDevices are updated, on the UI thread; an unknown hardware id is
        /// ignored.
        /// </summary>
        public void SetDeviceAutoRedirect(string hardwareId, bool auto)
        {
            Application.Current.Dispatcher.BeginInvoke((Action)(() =>
            {
                DeviceItem item = GetRemoteUsbItem(RemoteDevices, hardwareId);
                if (item != null)
                {
                    item.IsAutoRedirect = auto;
                    SetDeviceIcon(ref item);
                }
            }));
        }

        /// <summary>
        /// Prefers the first item flagged IsSelected. Otherwise it uses
        /// RemoteUsbRemoteSelectedIndex when that index is inside list, whichever list is passed,
        /// and returns null when neither applies.
        /// </summary>
        public DeviceItem GetRemoteUsbSelectItem(ObservableCollection<DeviceItem> list)
        {
            DeviceItem item = null;
            foreach (DeviceItem i in list)
            {
                if (i.IsSelected)
                {
                    item = i;
                    break;
                }
            }

            if (item == null && RemoteUsbRemoteSelectedIndex >= 0 && RemoteUsbRemoteSelectedIndex < list.Count)
            {
                item = list[RemoteUsbRemoteSelectedIndex];
            }

            return item;
        }

        /// <summary>
        /// Linear search by exact, case-sensitive hardware id; returns the first match or null.
        /// </summary>
        public DeviceItem GetRemoteUsbItem(ObservableCollection<DeviceItem> list, string hardwareId)
        {
            DeviceItem item = null;
            foreach (DeviceItem i in list)
            {
                if (i.HardwareId == hardwareId)
                {
                    item = i;
                    break;
                }
            }
            return item;
        }

        /// <summary>
        /// detach moves the device from RemoteDevices to LocalDevices, and attach moves it the
        /// other way. If the device is already in the target list, only its enabled state changes;
        /// if it is in neither list, nothing moves. The empty-list indicators are refreshed in
        /// every case.
        /// </summary>
        public void RemoteUsbRedirectChange(string hardwareId, bool detach, bool enabled)
        {
            Application.Current.Dispatcher.BeginInvoke((Action)(() =>
            {
                ObservableCollection<DeviceItem> listFrom = detach ? RemoteDevices : LocalDevices;
                ObservableCollection<DeviceItem> listTo = detach ? LocalDevices : RemoteDevices;

                DeviceItem item = GetRemoteUsbItem(listFrom, hardwareId);    
                if (item == null)
                {
                    item = GetRemoteUsbItem(listTo, hardwareId);
                    if (item != null)
                    {
                        item.IsEnabled = enabled;
                    }
                }
                else
                {
                    item.IsEnabled = enabled;

                    listFrom.Remove(item);
                    listTo.Add(item);
                }

                ShowRemoteUsbNoDeviceLocal = LocalDevices.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
                ShowRemoteUsbRemoteEmpty = RemoteDevices.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            }));
        }

        public InitWatermarkDelegate InitWatermark { get; set; }

        /// <summary>
        /// Enables or disables the main tools for online and offline use, then refreshes the menu
        /// icons. Recording stays disabled whenever policy forces recording.
        /// </summary>
        public override void SwitchUIMode4OffSession(bool toOnline)
        {
            NextMtrMenu.IsEnabled = toOnline;
            MonitorMenu.IsEnabled = toOnline;
            ScreenSetMenu.IsEnabled = toOnline;
            CADMenu.IsEnabled = toOnline;
            TabCommonSession tcs = this as TabCommonSession;
            // The cast yields null when this tab is not a TabCommonSession, and then recording
            // simply follows toOnline.
            if (tcs != null && tcs.SessionData.IsForceSessionRecordingByPolicy())
            {
                RecordMenu.IsEnabled = false;
            }
            else
            {
                RecordMenu.IsEnabled = toOnline;
            }

            FileTransferMenu.IsEnabled = toOnline;
            ChatMenu.IsEnabled = toOnline;
            ActionsMenu.IsEnabled = toOnline;
            InvalidateMenuIcons();
        }
    }
}
