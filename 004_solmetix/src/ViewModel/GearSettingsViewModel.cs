/*
 * Holds the state shown on a per-computer settings page and turns server responses into bindable
 * properties, option lists and menu trees for a WPF view. SetActions, ImportStatus,
 * ImportLastSessions and the ParseSrsUpgrade methods read an ApiResultServer response and fill
 * permission flags, session dictionaries, status text and upgrade state; change notifications from
 * ObservableObject then refresh the bindings. The Init*Menu methods build menu item trees whose
 * Action strings go through CommandAction to Execute, which handles the name-edit action itself
 * and passes every other action to ClickHandler. SetActions should run before InitRebootMenu and
 * InitMoreMenu, and InitShareOptions before InitMoreMenu, because those builders read the flags
 * and the share list. ReinitOptions rebuilds the resolution, scale, QUIC and legacy-mode choices
 * from BESrsType, SrsResolution, DpiScale, EnableQuic and EnableLagacyMode, so it must run again
 * after any of these change.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using common.Utilities;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;

namespace solmetix.ViewModel;

public class GearSettingsViewModel : ObservableObject, IThemeAware, ILogSource
{
    /// <summary>
    /// Receives every command parameter except "ClickEditSrsName", together with this view model as
    /// the sender; if it is null those commands are dropped silently.
    /// </summary>
    public MessageBoxClickDelegate ClickHandler;

    public enum PageLayout
    {
        Default = 0,
        Rds = 1
    }

    /// <summary>
    /// Bit values that can be OR-ed together, so one value can carry several reasons at once, e.g.
    /// Offline | InSession == 0x5.
    /// </summary>
    public enum SrsUpgradeUnavailableFlags
    {
        Offline = 0x1,
        PreLogin = 0x2,
        InSession = 0x4
    }

    private bool _favorite;

    private DrawingImage _deviceIcon;

    private int _currentSessions;

    private bool _isOnline;

    private int _resolutionSelectedIndex;

    private int _scaleSelectedIndex;

    private int _quicSelectedIndex;

    private int _legacyModeSelectedIndex;

    private uint _accessPermission;

    private int _backendSrsType;

    private bool _canRenameComputer;

    private bool _canNoteStreamer;

    private bool _canDisconnectStreamer;

    private bool _canWakeUpComputer;

    private bool _canDeleteComputer;

    private bool _canRestartStreamer;

    private bool _canNormallyRebootComputer;

    private bool _canRebootComputer2SafeMode;

    private bool _canViewNote = true;

    private bool _isSupportGroupAssign;

    private PageLayout _layout;

    private bool _canUpgrade;

    private string _capabilityHexString = string.Empty;

    /// <summary>
    /// Last finished session per session type, keyed by type, holding the display text and the
    /// tooltip text. ImportLastSessions clears and refills it, and the LastXxx properties only read
    /// it.
    /// </summary>
    private ThreadSafeDictionary<ApiResultServer.SessionType, (string description, string tooltip)> _dicLastSessions = new ThreadSafeDictionary<ApiResultServer.SessionType, (string, string)>();

    /// <summary>
    /// Sessions in progress per session type; each list holds one formatted line per session.
    /// ImportStatus clears and refills it, and the HasXxx properties read it.
    /// </summary>
    private ThreadSafeDictionary<ApiResultServer.SessionType, List<string>> _dicCurrentSessions = new ThreadSafeDictionary<ApiResultServer.SessionType, List<string>>();

    /// <summary>
    /// Scale percentages in ascending order; position i matches entry i of ScaleOptionList, and
    /// DpiToSelectedIndex relies on the ascending order.
    /// </summary>
    private int[] _scaleList = new int[5] { 100, 125, 150, 200, 300 };

    private string _name = string.Empty;

    private string _uuid = string.Empty;

    private string _group = string.Empty;

    private string _note = string.Empty;

    private string _tipsNotePlaceHolder = Resources.IDS_EDIT_NOTE_HINT;

    private string _hostName = string.Empty;

    private string _srsVer = string.Empty;

    private string _wanIP = string.Empty;

    private string _lanIP = string.Empty;

    private string _loggedInUser = Resources.IDS_SRVSET_LOGGED_IN_USER_NA;

    private string _osVersion = string.Empty;

    private string _deployedType = string.Empty;

    private string _userActivity = string.Empty;

    private string _lastSessionDescription = string.Empty;

    private string _statusDescription = string.Empty;

    /// <summary>
    /// The stored resolution; ReinitOptions converts it to a list position with
    /// ResolutionToSelectIndex.
    /// </summary>
    public EnumResolutions SrsResolution { get; set; } = EnumResolutions.RES_BESTFIT;


    public int LastRestartMode { get; set; } = 1;


    /// <summary>
    /// Scale percentage that ReinitOptions converts to a ScaleSelectedIndex through
    /// DpiToSelectedIndex.
    /// </summary>
    public int DpiScale { get; set; } = 100;


    public bool IsShowQuic { get; set; } = true;


    public bool IsSupportQuic { get; set; } = true;


    /// <summary>
    /// -1 means no failure code has been recorded; Reset restores it, and IsUpgradeFailed and
    /// GetSrsUpgradeStatusString treat it apart from real codes.
    /// </summary>
    public int LastUpgradeFailureCode { get; set; } = -1;


    public bool _showUpgradeButton = true;

    /// <summary>
    /// Tag passed to CLogger so that log lines from this view model can be picked out.
    /// </summary>
    public string ModuleName => "GearSettingsVM";

    /// <summary>
    /// Provides the session format strings; while it is null, session texts are built from empty or
    /// null format strings.
    /// </summary>
    public TabComputerList ComputerListReference { get; set; }

    public ICommand CommandAction { get; }

    public Action OnEditSrsName { get; set; }

    public Action<bool> OnCancelEditingSrsName { get; set; }

    public Action OnCancelEditingNote { get; set; }

    public Action<bool> OnShowLoading { get; set; }

    public Action<PageLayout> OnSetMode { get; set; }

    public Action<bool> OnShowUpgradeLoading { get; set; }

    public Action OnThemeRefresh { get; set; }

    public string Name
    {
        get
        {
            return _name;
        }
        set
        {
            SetProperty(ref _name, value, "Name");
        }
    }

    public string UUID
    {
        get
        {
            return _uuid;
        }
        set
        {
            SetProperty(ref _uuid, value, "UUID");
        }
    }

    /// <summary>
    /// SetProperty returns true only when the value really changed, so the tooltip is re-read only
    /// on an actual toggle.
    /// </summary>
    public bool Favorite
    {
        get
        {
            return _favorite;
        }
        set
        {
            if (SetProperty(ref _favorite, value, "Favorite"))
            {
                OnPropertyChanged("FavoriteTooltip");
            }
        }
    }

    /// <summary>
    /// Computed from _favorite; it has no backing field and relies on the Favorite setter to raise
    /// its change event.
    /// </summary>
    public string FavoriteTooltip
    {
        get
        {
            if (_favorite)
            {
                return Resources.IDS_POPUPMENU_DEL_FAVORITES;
            }
            return Resources.IDS_POPUPMENU_ADD_FAVORITES;
        }
    }

    public DrawingImage DeviceIcon
    {
        get
        {
            return _deviceIcon;
        }
        set
        {
            SetProperty(ref _deviceIcon, value, "DeviceIcon");
        }
    }

    public string Group
    {
        get
        {
            return _group;
        }
        set
        {
            SetProperty(ref _group, value, "Group");
        }
    }

    /// <summary>
    /// The placeholder is updated before the note itself, so a binding that reacts to Note already
    /// sees the matching hint; e.g. clearing the note to "" brings back the edit hint, and any text
    /// hides it.
    /// </summary>
    public string Note
    {
        get
        {
            return _note;
        }
        set
        {
            // Skips all work, including the placeholder update, when the value is unchanged.
            if (value != _note)
            {
                if (string.IsNullOrEmpty(value))
                {
                    TipsNotePlaceHolder = Resources.IDS_EDIT_NOTE_HINT;
                }
                else
                {
                    TipsNotePlaceHolder = string.Empty;
                }
                SetProperty(ref _note, value, "Note");
            }
        }
    }

    public string TipsNotePlaceHolder
    {
        get
        {
            return _tipsNotePlaceHolder;
        }
        set
        {
            SetProperty(ref _tipsNotePlaceHolder, value, "TipsNotePlaceHolder");
        }
    }

    public string HostName
    {
        get
        {
            return _hostName;
        }
        set
        {
            SetProperty(ref _hostName, value, "HostName");
        }
    }

    public string SrsVersion
    {
        get
        {
            return _srsVer;
        }
        set
        {
            SetProperty(ref _srsVer, value, "SrsVersion");
        }
    }

    public string WanIP
    {
        get
        {
            return _wanIP;
        }
        set
        {
            SetProperty(ref _wanIP, value, "WanIP");
        }
    }

    public string LanIP
    {
        get
        {
            return _lanIP;
        }
        set
        {
            SetProperty(ref _lanIP, value, "LanIP");
        }
    }

    public string LoggedInUser
    {
        get
        {
            return _loggedInUser;
        }
        set
        {
            SetProperty(ref _loggedInUser, value, "LoggedInUser");
        }
    }

    public string OSVersion
    {
        get
        {
            return _osVersion;
        }
        set
        {
            SetProperty(ref _osVersion, value, "OSVersion");
        }
    }

    public string DeployedType
    {
        get
        {
            return _deployedType;
        }
        set
        {
            SetProperty(ref _deployedType, value, "DeployedType");
        }
    }

    public string UserActivity
    {
        get
        {
            return _userActivity;
        }
        set
        {
            SetProperty(ref _userActivity, value, "UserActivity");
        }
    }

    public string LastSessionDescription
    {
        get
        {
            return _lastSessionDescription;
        }
        set
        {
            SetProperty(ref _lastSessionDescription, value, "LastSessionDescription");
        }
    }

    /// <summary>
    /// Computed property; it changes only through CurrentSessions, whose setter raises its
    /// notification.
    /// </summary>
    public bool CanDisconnectSession => CurrentSessions > 0;

    public int CurrentSessions
    {
        get
        {
            return _currentSessions;
        }
        set
        {
            // The check avoids raising CanDisconnectSession for a value that did not change;
            // SetProperty alone would only suppress the first event.
            if (_currentSessions != value)
            {
                SetProperty(ref _currentSessions, value, "CurrentSessions");
                OnPropertyChanged("CanDisconnectSession");
            }
        }
    }

    public bool IsOnline
    {
        get
        {
            return _isOnline;
        }
        set
        {
            SetProperty(ref _isOnline, value, "IsOnline");
        }
    }

    public string StatusDescription
    {
        get
        {
            return _statusDescription;
        }
        set
        {
            SetProperty(ref _statusDescription, value, "StatusDescription");
        }
    }

    public ObservableCollection<string> ResolutionList { get; set; }

    public int ResolutionSelectedIndex
    {
        get
        {
            return _resolutionSelectedIndex;
        }
        set
        {
            SetProperty(ref _resolutionSelectedIndex, value, "ResolutionSelectedIndex");
        }
    }

    public ObservableCollection<string> ScaleOptionList { get; set; }

    public int ScaleSelectedIndex
    {
        get
        {
            return _scaleSelectedIndex;
        }
        set
        {
            SetProperty(ref _scaleSelectedIndex, value, "ScaleSelectedIndex");
        }
    }

    public ObservableCollection<string> QuicOptionList { get; set; }

    public int QuicSelectedIndex
    {
        get
        {
            return _quicSelectedIndex;
        }
        set
        {
            SetProperty(ref _quicSelectedIndex, value, "QuicSelectedIndex");
            // Index 0 is the "off" entry of QuicOptionList (ReinitOptions adds OFF first, then
            // ON), so any other index turns QUIC on. EnableQuic is a plain property and raises no
            // change event.
            EnableQuic = value != 0;
        }
    }

    public ObservableCollection<string> LegacyModeOptionList { get; set; }

    public int LegacyModeSelectedIndex
    {
        get
        {
            return _legacyModeSelectedIndex;
        }
        set
        {
            SetProperty(ref _legacyModeSelectedIndex, value, "LegacyModeSelectedIndex");
            // Same rule as QUIC: index 0 is off and every other index turns the mode on.
            EnableLagacyMode = value != 0;
        }
    }

    public ObservableCollection<ToolMenuItem> ShareOptionList { get; set; }

    /// <summary>
    /// No change event is raised here; only AccessPermissionFlags is rebuilt, and only when the
    /// value differs.
    /// </summary>
    public uint AccessPermission
    {
        get
        {
            return _accessPermission;
        }
        set
        {
            if (_accessPermission != value)
            {
                _accessPermission = value;
                // BitFlags is built from the upper-case hex form of the value, e.g. 31 becomes
                // "1F".
                AccessPermissionFlags = new BitFlags($"{value:X}");
            }
        }
    }

    public BitFlags AccessPermissionFlags { get; set; }

    public int SrsOsType { get; set; }

    public ObservableCollection<ToolMenuItem> ConnectList { get; set; }

    public ObservableCollection<ToolMenuItem> RebootList { get; set; }

    public ObservableCollection<ToolMenuItem> MoreList { get; set; }

    public int BESrsType
    {
        get
        {
            return _backendSrsType;
        }
        set
        {
            SetProperty(ref _backendSrsType, value, "BESrsType");
            // IsSimpleComputerInfo depends only on this value, so its notification is raised
            // together with it. IsSos, IsShowResolution and IsShowLegacy get no notification here.
            OnPropertyChanged("IsSimpleComputerInfo");
        }
    }

    public bool EnableQuic { get; set; }

    public bool EnableLagacyMode { get; set; }

    public bool IsSos => BESrsType == 3;

    /// <summary>
    /// True only for BESrsType values 4, 5, 6 and 7; every other value, including 0, gives false.
    /// </summary>
    public bool IsSimpleComputerInfo
    {
        get
        {
            bool result = false;
            switch (BESrsType)
            {
                case 4:
                case 5:
                case 6:
                case 7:
                    result = true;
                    break;
            }
            return result;
        }
    }

    /// <summary>
    /// Shown only for types outside 4 to 7 and only while no session is in progress, e.g. a type 0
    /// computer with CurrentSessions 0 gives true.
    /// </summary>
    public bool ShowWakeupButton
    {
        get
        {
            if (!IsSimpleComputerInfo)
            {
                return !CanDisconnectSession;
            }
            return false;
        }
    }

    public bool IsRemoteSessionEnabled { get; set; }

    public bool CanRenameComputer
    {
        get
        {
            return _canRenameComputer;
        }
        set
        {
            SetProperty(ref _canRenameComputer, value, "CanRenameComputer");
        }
    }

    public bool CanNoteStreamer
    {
        get
        {
            return _canNoteStreamer;
        }
        set
        {
            SetProperty(ref _canNoteStreamer, value, "CanNoteStreamer");
        }
    }

    public bool CanViewNote
    {
        get
        {
            return _canViewNote;
        }
        set
        {
            SetProperty(ref _canViewNote, value, "CanViewNote");
        }
    }

    public bool CanDisconnectStreamer
    {
        get
        {
            return _canDisconnectStreamer;
        }
        set
        {
            SetProperty(ref _canDisconnectStreamer, value, "CanDisconnectStreamer");
        }
    }

    public bool CanWakeUpComputer
    {
        get
        {
            return _canWakeUpComputer;
        }
        set
        {
            SetProperty(ref _canWakeUpComputer, value, "CanWakeUpComputer");
        }
    }

    public bool CanDeleteComputer
    {
        get
        {
            return _canDeleteComputer;
        }
        set
        {
            SetProperty(ref _canDeleteComputer, value, "CanDeleteComputer");
        }
    }

    public bool CanRestartStreamer
    {
        get
        {
            return _canRestartStreamer;
        }
        set
        {
            SetProperty(ref _canRestartStreamer, value, "CanRestartStreamer");
        }
    }

    public bool CanNormallyRebootComputer
    {
        get
        {
            return _canNormallyRebootComputer;
        }
        set
        {
            SetProperty(ref _canNormallyRebootComputer, value, "CanNormallyRebootComputer");
        }
    }

    public bool CanRebootComputer2SafeMode
    {
        get
        {
            return _canRebootComputer2SafeMode;
        }
        set
        {
            SetProperty(ref _canRebootComputer2SafeMode, value, "CanRebootComputer2SafeMode");
        }
    }

    public bool IsShowResolution => BESrsType != 7;

    /// <summary>
    /// Reads bit 179 of CapabilityFlags. CapabilityFlags stays null until CapabilityHexString is
    /// set to a value other than its current one, and until then this returns false.
    /// </summary>
    public bool IsShowScale => CapabilityFlags?.IsFlagOn(179u) ?? false;

    public bool IsShowQuicCompatibility { get; set; }

    /// <summary>
    /// Types 4 to 7 are checked first and always hide the option; otherwise it is shown only when
    /// SrsOsType is 3 or 4.
    /// </summary>
    public bool IsShowLegacy
    {
        get
        {
            if (BESrsType == 4 || BESrsType == 5 || BESrsType == 6 || BESrsType == 7)
            {
                return false;
            }
            if (SrsOsType == 3 || SrsOsType == 4)
            {
                return true;
            }
            return false;
        }
    }

    public bool IsSupportGroupAssign
    {
        get
        {
            return _isSupportGroupAssign;
        }
        set
        {
            SetProperty(ref _isSupportGroupAssign, value, "IsSupportGroupAssign");
        }
    }

    /// <summary>
    /// Recreated on every InitMoreMenu call, even when renaming is not allowed, so it is never null
    /// after that call has run once.
    /// </summary>
    public ToolMenuItem EditSrsNameMenu { get; private set; }

    public PageLayout Layout
    {
        get
        {
            return _layout;
        }
        set
        {
            SetProperty(ref _layout, value, "Layout");
        }
    }

    public BitFlags CapabilityFlags { get; set; }

    /// <summary>
    /// Setting the same string again, including the initial empty string, does not rebuild
    /// CapabilityFlags.
    /// </summary>
    public string CapabilityHexString
    {
        get
        {
            return _capabilityHexString;
        }
        set
        {
            if (_capabilityHexString != value)
            {
                _capabilityHexString = value;
                CapabilityFlags = new BitFlags(value);
            }
        }
    }

    public bool ShowLastRemoteSession
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Remote))
            {
                return true;
            }
            return false;
        }
    }

    public bool ShowLastFileTransferSession
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.File))
            {
                return true;
            }
            return false;
        }
    }

    public bool ShowLastChatSession
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Chat))
            {
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// Cmpt and Ssh sessions share one row, so either key makes the row visible.
    /// </summary>
    public bool ShowLastCmptSession
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Cmpt) || _dicLastSessions.ContainsKey(ApiResultServer.SessionType.Ssh))
            {
                return true;
            }
            return false;
        }
    }

    public bool ShowLastDiagnosticSession
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Diagnosis))
            {
                return true;
            }
            return false;
        }
    }

    public bool ShowLastSystemToolSession
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.PremiumTool))
            {
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// The "???" text is the fallback when no finished session of this type was imported; in
    /// practice the matching Show... property hides the row in that case.
    /// </summary>
    public string LastRemoteSessionDescription
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Remote;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].description;
            }
            return "???";
        }
    }

    public string LastFileTransferSessionDescription
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.File;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].description;
            }
            return "???";
        }
    }

    public string LastChatSessionDescription
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Chat;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].description;
            }
            return "???";
        }
    }

    /// <summary>
    /// Cmpt takes priority: when both Cmpt and Ssh entries exist, the Ssh description is never
    /// shown.
    /// </summary>
    public string LastCmptSessionDescription
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Cmpt))
            {
                return _dicLastSessions[ApiResultServer.SessionType.Cmpt].description;
            }
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Ssh))
            {
                return _dicLastSessions[ApiResultServer.SessionType.Ssh].description;
            }
            return "???";
        }
    }

    public string LastDiagnosticSessionDescription
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Diagnosis;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].description;
            }
            return "???";
        }
    }

    public string LastSystemToolSessionDescription
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.PremiumTool;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].description;
            }
            return "???";
        }
    }

    /// <summary>
    /// Tooltips come from the second element of each tuple in _dicLastSessions, built in
    /// ImportLastSessions.
    /// </summary>
    public string LastRemoteSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Remote;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].tooltip;
            }
            return "Unknown user";
        }
    }

    public string LastFileTransferSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.File;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].tooltip;
            }
            return "Unknown user";
        }
    }

    public string LastChatSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Chat;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].tooltip;
            }
            return "Unknown user";
        }
    }

    /// <summary>
    /// Same Cmpt-before-Ssh order as LastCmptSessionDescription, so the text and tooltip come from
    /// the same entry.
    /// </summary>
    public string LastCmptSessionTooltip
    {
        get
        {
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Cmpt))
            {
                return _dicLastSessions[ApiResultServer.SessionType.Cmpt].tooltip;
            }
            if (_dicLastSessions.ContainsKey(ApiResultServer.SessionType.Ssh))
            {
                return _dicLastSessions[ApiResultServer.SessionType.Ssh].tooltip;
            }
            return "Unknown user";
        }
    }

    public string LastDiagnosticSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Diagnosis;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].tooltip;
            }
            return "Unknown user";
        }
    }

    public string LastSystemToolSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.PremiumTool;
            if (_dicLastSessions.ContainsKey(key))
            {
                return _dicLastSessions[key].tooltip;
            }
            return "Unknown user";
        }
    }

    public bool HasRemoteSession
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Remote))
            {
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// File and SFTP sessions are shown as one file-transfer indicator.
    /// </summary>
    public bool HasFileTransferSession
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.File) || _dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.SFTP))
            {
                return true;
            }
            return false;
        }
    }

    public bool HasChatSession
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Chat))
            {
                return true;
            }
            return false;
        }
    }

    public bool HasCmptSession
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Cmpt) || _dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Ssh))
            {
                return true;
            }
            return false;
        }
    }

    public bool HasDiagnosticSession
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Diagnosis))
            {
                return true;
            }
            return false;
        }
    }

    public bool HasSystemToolSession
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.PremiumTool))
            {
                return true;
            }
            return false;
        }
    }

    /// <summary>
    /// True as soon as any key exists, even if its list is empty, because only dictionary entries
    /// are counted.
    /// </summary>
    public bool HasSessions => _dicCurrentSessions.Count() > 0;

    /// <summary>
    /// Adds up the session counts of all lists. The callback returns false for every pair, so it
    /// matches nothing and only collects the sum; e.g. one remote session plus one chat session
    /// gives 2 and a result of true.
    /// </summary>
    public bool HasConcurrentSessions
    {
        get
        {
            int count = 0;
            _dicCurrentSessions.TryFindPairs(delegate(List<string> o)
            {
                count += o.Count;
                return false;
            });
            return count > 1;
        }
    }

    /// <summary>
    /// Shows only the first session of the type; the second and later entries are not shown in the
    /// tooltip.
    /// </summary>
    public string HasRemoteSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Remote;
            if (_dicCurrentSessions.ContainsKey(key) && _dicCurrentSessions[key].Count > 0)
            {
                return _dicCurrentSessions[key][0];
            }
            return "Unknown session";
        }
    }

    /// <summary>
    /// File is tried before SFTP, and the first type that has a non-empty list supplies the text.
    /// </summary>
    public string HasFileTransferSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType[] array = new ApiResultServer.SessionType[2]
            {
                ApiResultServer.SessionType.File,
                ApiResultServer.SessionType.SFTP
            };
            string result = "Unknown session";
            ApiResultServer.SessionType[] array2 = array;
            foreach (ApiResultServer.SessionType key in array2)
            {
                if (_dicCurrentSessions.ContainsKey(key) && _dicCurrentSessions[key].Count > 0)
                {
                    result = _dicCurrentSessions[key][0];
                    break;
                }
            }
            return result;
        }
    }

    public string HasChatSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Chat;
            if (_dicCurrentSessions.ContainsKey(key) && _dicCurrentSessions[key].Count > 0)
            {
                return _dicCurrentSessions[key][0];
            }
            return "Unknown session";
        }
    }

    /// <summary>
    /// Cmpt before Ssh, as with the last-session properties; an empty Cmpt list falls through to
    /// Ssh.
    /// </summary>
    public string HasCmptSessionTooltip
    {
        get
        {
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Cmpt) && _dicCurrentSessions[ApiResultServer.SessionType.Cmpt].Count > 0)
            {
                return _dicCurrentSessions[ApiResultServer.SessionType.Cmpt][0];
            }
            if (_dicCurrentSessions.ContainsKey(ApiResultServer.SessionType.Ssh) && _dicCurrentSessions[ApiResultServer.SessionType.Ssh].Count > 0)
            {
                return _dicCurrentSessions[ApiResultServer.SessionType.Ssh][0];
            }
            return "Unknown session";
        }
    }

    public string HasDiagnosticSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.Diagnosis;
            if (_dicCurrentSessions.ContainsKey(key) && _dicCurrentSessions[key].Count > 0)
            {
                return _dicCurrentSessions[key][0];
            }
            return "Unknown session";
        }
    }

    public string HasSystemToolSessionTooltip
    {
        get
        {
            ApiResultServer.SessionType key = ApiResultServer.SessionType.PremiumTool;
            if (_dicCurrentSessions.ContainsKey(key) && _dicCurrentSessions[key].Count > 0)
            {
                return _dicCurrentSessions[key][0];
            }
            return "Unknown session";
        }
    }

    /// <summary>
    /// CommandAction is created before ReinitOptions so the option lists and the command exist as
    /// soon as the object is built; the menu builders later cast CommandAction back to
    /// RelayCommand&lt;string&gt;.
    /// </summary>
    public GearSettingsViewModel()
    {
        CommandAction = new RelayCommand<string>(Execute);
        ReinitOptions();
    }

    /// <summary>
    /// Null or empty parameters are ignored. "ClickEditSrsName" is handled here and is not also
    /// passed to ClickHandler; every other string is forwarded unchanged.
    /// </summary>
    private void Execute(string param)
    {
        if (string.IsNullOrEmpty(param))
        {
            return;
        }
        bool flag = false;
        if (param == "ClickEditSrsName")
        {
            OnEditSrsName?.Invoke();
            flag = true;
        }
        if (!flag && ClickHandler != null)
        {
            ClickHandler(param, this);
        }
    }

    /// <summary>
    /// Clears only the identity, menus and upgrade state between computers. Permission flags,
    /// session dictionaries and option selections are kept; ResetActions and the Import methods
    /// reset those.
    /// </summary>
    public void Reset()
    {
        Name = string.Empty;
        DeviceIcon = null;
        ShareOptionList = null;
        ConnectList = null;
        RebootList = null;
        MoreList = null;
        // The upgrade polling and timestamps are cleared together so that
        // PackSrsUpgradeStatusString does not show the previous computer's failure title.
        IsSrsUpgradePolling = false;
        UpgradeRequestedTime = null;
        LastUpgradeFailedTime = null;
        LastUpgradeFailureCode = -1;
        OnShowUpgradeLoading?.Invoke(obj: false);
    }

    /// <summary>
    /// Can be called again at any time: the resolution list is rebuilt on every call because it
    /// depends on BESrsType, while the fixed scale and on/off lists are filled only while empty.
    /// Each selected index is then recomputed from the stored values.
    /// </summary>
    public void ReinitOptions()
    {
        if (ResolutionList == null)
        {
            ResolutionList = new ObservableCollection<string>();
        }
        else
        {
            ResolutionList.Clear();
        }
        // Table positions map to list entries depending on BESrsType. Types 4 and 6 drop entry 6,
        // type 5 keeps only entry 6, and all other types drop entries 8 and 9. For example, a
        // 10-entry table gives 9 items for type 4, 1 item for type 5 and 8 items otherwise.
        for (int i = 0; i < FixedResolutionInfoTable.Table.Length; i++)
        {
            bool include;
            if (BESrsType == 4 || BESrsType == 6)
            {
                include = i != 6;
            }
            else if (BESrsType == 5)
            {
                include = i == 6;
            }
            else
            {
                include = i != 8 && i != 9;
            }
            if (!include)
            {
                continue;
            }
            ResolutionInfo resolutionInfo = FixedResolutionInfoTable.Table[i];
            string item = resolutionInfo.ResolutionString;
            // Entries 6 to 9 use localized labels; all others are formatted from the table's size,
            // e.g. width 1280 and height 720 become "1280 x 720".
            switch (i)
            {
                case 6:
                    item = Resources.IDS_SRVSET_RESOLUTION_NATIVE;
                    break;
                case 7:
                    item = Resources.IDS_SRVSET_RESOLUTION_BEST_FIT;
                    break;
                case 8:
                    item = Resources.IDS_SRVSET_RESOLUTION_RDP_MY_MON;
                    break;
                case 9:
                    item = Resources.IDS_SRVSET_RESOLUTION_ADAPTER_WINDOW;
                    break;
                default:
                    item = $"{resolutionInfo.Width} x {resolutionInfo.Height}";
                    break;
            }
            ResolutionList.Add(item);
        }
        // Must follow the list rebuild, because the index depends on which table entries were kept
        // for the current BESrsType.
        ResolutionSelectedIndex = ResolutionToSelectIndex(SrsResolution);
        // The labels follow _scaleList position by position; changing one array without the other
        // breaks DpiToSelectedIndex and SelectedIndexToDpi.
        string[] array = new string[5] { "100% (default)", "125%", "150%", "200%", "300%" };
        if (ScaleOptionList == null)
        {
            ScaleOptionList = new ObservableCollection<string>();
        }
        if (ScaleOptionList.Count == 0)
        {
            string[] array2 = array;
            foreach (string item2 in array2)
            {
                ScaleOptionList.Add(item2);
            }
        }
        ScaleSelectedIndex = DpiToSelectedIndex(DpiScale);
        string[] array3 = new string[2]
        {
            Resources.IDS_COMMON_OFF,
            Resources.IDS_COMMON_ON
        };
        if (QuicOptionList == null)
        {
            QuicOptionList = new ObservableCollection<string>();
        }
        if (QuicOptionList.Count == 0)
        {
            string[] array4 = array3;
            foreach (string item3 in array4)
            {
                QuicOptionList.Add(item3);
            }
        }
        QuicSelectedIndex = (EnableQuic ? 1 : 0);
        if (LegacyModeOptionList == null)
        {
            LegacyModeOptionList = new ObservableCollection<string>();
        }
        if (LegacyModeOptionList.Count == 0)
        {
            string[] array5 = array3;
            foreach (string item4 in array5)
            {
                LegacyModeOptionList.Add(item4);
            }
        }
        LegacyModeSelectedIndex = (EnableLagacyMode ? 1 : 0);
    }

    /// <summary>
    /// Treats the enum's integer value as the table position and shifts it to the list position.
    /// Types 4 and 6 skipped entry 6, so values 7 and above move down by one (7 becomes 6). Type 5
    /// has a single entry, so the result is always 0. Other types dropped 8 and 9, so those values
    /// fall back to position 6.
    /// </summary>
    private int ResolutionToSelectIndex(EnumResolutions res)
    {
        int result = (int)res;
        switch (BESrsType)
        {
            case 4:
            case 6:
                if ((int)res >= 7)
                {
                    result = (int)res - 1;
                }
                break;
            case 5:
                result = 0;
                break;
            default:
                if ((int)res >= 8)
                {
                    result = 6;
                }
                break;
        }
        return result;
    }

    /// <summary>
    /// Reverses ResolutionToSelectIndex. An index that is not a defined enum value starts as
    /// RES_NATIVE. For types 4 and 6, positions 6 to 8 map to values 7 to 9 (index 6 becomes 7),
    /// and positions 9 and above become RES_BESTFIT. Type 5 always gives RES_NATIVE. Other types
    /// send positions above 7 to RES_NATIVE.
    /// </summary>
    public EnumResolutions SelectedIndexToResolution(int index)
    {
        EnumResolutions result = EnumResolutions.RES_NATIVE;
        if (Enum.IsDefined(typeof(EnumResolutions), index))
        {
            result = (EnumResolutions)index;
        }
        switch (BESrsType)
        {
            case 4:
            case 6:
                if (index < 6)
                {
                    break;
                }
                if (index < 9)
                {
                    result = (EnumResolutions)(index + 1);
                }
                else
                {
                    result = EnumResolutions.RES_BESTFIT;
                }
                break;
            case 5:
                result = EnumResolutions.RES_NATIVE;
                break;
            default:
                if (index > 7)
                {
                    result = EnumResolutions.RES_NATIVE;
                }
                break;
        }
        return result;
    }

    /// <summary>
    /// Rounds up to the next listed scale. The loop stops at the first entry not below dpi: 140
    /// stops at 150 and gives index 2, 100 gives 0, 50 gives 0. A value above 300 runs past the
    /// end, so the last index, 4, is returned.
    /// </summary>
    private int DpiToSelectedIndex(int dpi)
    {
        int i;
        for (i = 0; i < _scaleList.Length && dpi > _scaleList[i]; i++)
        {
        }
        if (i < _scaleList.Length)
        {
            return i;
        }
        return _scaleList.Length - 1;
    }

    /// <summary>
    /// An index past the end falls back to the first entry, 100, instead of throwing; e.g. index 7
    /// gives 100.
    /// </summary>
    public int SelectedIndexToDpi(int index)
    {
        if (index < _scaleList.Length)
        {
            return _scaleList[index];
        }
        return _scaleList[0];
    }

    /// <summary>
    /// Clears every permission except CanViewNote, which SetActions always sets itself.
    /// </summary>
    public void ResetActions()
    {
        CanRenameComputer = false;
        CanNoteStreamer = false;
        CanDisconnectStreamer = false;
        CanWakeUpComputer = false;
        CanDeleteComputer = false;
        CanRestartStreamer = false;
        CanNormallyRebootComputer = false;
        CanRebootComputer2SafeMode = false;
        CanUpgrade = false;
    }

    /// <summary>
    /// A null response leaves all flags as they were. Otherwise every action flag is cleared first,
    /// so an action the server leaves out stays disabled, and each action that is listed enables
    /// its flag only when it is not read-only.
    /// </summary>
    public void SetActions(ApiResultServer apiResult)
    {
        if (apiResult == null)
        {
            return;
        }
        ResetActions();
        // The note is viewable only when the server sent an AdminNote object; an empty note still
        // counts as viewable.
        if (apiResult.Data.ServerInfo.AdminNote == null)
        {
            CanViewNote = false;
        }
        else
        {
            CanViewNote = true;
        }
        foreach (ApiResultServer.ActionType key in apiResult.Data.Actions.Keys)
        {
            ApiResultServer.ServerResultData.Action action = apiResult.Data.Actions[key];
            switch (key)
            {
                case ApiResultServer.ActionType.Delete:
                    CanDeleteComputer = !action.Readonly;
                    continue;
                case ApiResultServer.ActionType.Note:
                    CanNoteStreamer = !action.Readonly;
                    continue;
                case ApiResultServer.ActionType.Disconnect:
                    CanDisconnectStreamer = !action.Readonly;
                    continue;
                case ApiResultServer.ActionType.Rename:
                    CanRenameComputer = !action.Readonly;
                    continue;
                case ApiResultServer.ActionType.WakeUp:
                    CanWakeUpComputer = !action.Readonly;
                    continue;
                // A reboot action enables only the modes named in its options: mode 1 restarts the
                // streamer, mode 2 is a normal reboot and mode 3 reboots to safe mode. Any other
                // mode is ignored, and all three share the action's one read-only flag.
                case ApiResultServer.ActionType.Reboot:
                    {
                        if (action == null)
                        {
                            continue;
                        }
                        {
                            foreach (ApiResultServer.ServerResultData.Action.Option option in action.Options)
                            {
                                switch (option.Mode)
                                {
                                    case 1:
                                        CanRestartStreamer = !action.Readonly;
                                        break;
                                    case 2:
                                        CanNormallyRebootComputer = !action.Readonly;
                                        break;
                                    case 3:
                                        CanRebootComputer2SafeMode = !action.Readonly;
                                        break;
                                }
                            }
                            continue;
                        }
                    }
                case ApiResultServer.ActionType.Upgrade:
                    CanUpgrade = !action.Readonly;
                    continue;
            }
        }
    }

    /// <summary>
    /// The root "add shortcut" item is created once and reused on later calls, and its children are
    /// rebuilt each time. If the list exists but its first item is not an IconMenuItem, nothing is
    /// built.
    /// </summary>
    public void InitShareOptions(TabComputerList tabVM, StreamerDetails sd)
    {
        IconMenuItem iconMenuItem = null;
        if (ShareOptionList == null)
        {
            ShareOptionList = new ObservableCollection<ToolMenuItem>();
            iconMenuItem = new IconMenuItem(Resources.IDS_CREATE_SHORT_ADD_TO_DT, "icon_action_menu_add_shortcut")
            {
                ModelName = "Share",
                AutomationId = "ShareMenu",
                Width = 16.0,
                Height = 16.0,
                ImageMargin = new Thickness(0.0)
            };
            ShareOptionList.Add(iconMenuItem);
        }
        else if (ShareOptionList.Count > 0)
        {
            iconMenuItem = ShareOptionList[0] as IconMenuItem;
        }
        if (iconMenuItem == null)
        {
            return;
        }
        iconMenuItem.Children.Clear();
        // The remote-session shortcut is left out only for type 7. Each Action string is
        // "AddShortcut", the computer UUID and a number, separated by double backticks, and the
        // handler reached through ClickHandler receives it as it is.
        if (BESrsType != 7)
        {
            ObservableCollection<ToolMenuItem> children = iconMenuItem.Children;
            DrawIconAndText obj = new DrawIconAndText(Resources.IDS_COMMON_REMOTE_SESSION, "icon_action_tools_connect")
            {
                ModelName = "Share_" + Resources.IDS_COMMON_REMOTE_SESSION,
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = $"AddShortcut{"``"}{UUID}{"``"}{0}",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            children.Add(obj);
        }
        // Types 4 to 7 tell IsSupportSessionType to count SSH file transfer as support for the
        // file shortcut.
        bool sshCap = false;
        switch (BESrsType)
        {
            case 4:
            case 5:
            case 6:
            case 7:
                sshCap = true;
                break;
        }
        if (tabVM.IsSupportSessionType(UUID, SessionTypeDefs.File, sshCap))
        {
            ObservableCollection<ToolMenuItem> children2 = iconMenuItem.Children;
            DrawIconAndText obj2 = new DrawIconAndText(Resources.IDS_TOOLBAR_FILE_TRANSFER, "icon_action_tools_file_transfer")
            {
                ModelName = "Share_" + Resources.IDS_TOOLBAR_FILE_TRANSFER,
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = $"AddShortcut{"``"}{UUID}{"``"}{3}",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            children2.Add(obj2);
        }
        // The command-line options are chosen in this order: the two-entry submenu when
        // ShowCmpt2Menu is 0, otherwise a single entry when ShowCmptButton is 0, otherwise an SSH
        // entry for type 7. At most one of the three is added.
        if (sd != null && sd.ShowCmpt2Menu == 0)
        {
            DrawIconAndText drawIconAndText = new DrawIconAndText(Resources.IDS_CMPT_TOOLTIP, "icon_action_menu_add_shortcut")
            {
                Parent = iconMenuItem,
                ModelName = "ShareRemoteCommand",
                IsCheckable = false,
                Width = 24.0,
                Height = 24.0,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(drawIconAndText);
            ObservableCollection<ToolMenuItem> children3 = drawIconAndText.Children;
            DrawIconAndText item = new DrawIconAndText(Resources.IDS_REMOTE_COMMAND_V2_CMD, "icon_cmpt_cmpt")
            {
                Parent = drawIconAndText,
                ModelName = "ShareCmptCmpt",
                IsCheckable = false,
                Action = $"AddShortcut{"``"}{UUID}{"``"}{2}",
                Width = 24.0,
                Height = 24.0,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            children3.Add(item);
            ObservableCollection<ToolMenuItem> children4 = drawIconAndText.Children;
            item = new DrawIconAndText(Resources.IDS_REMOTE_COMMAND_V2_POWER_SHELL, "icon_cmpt_powershell")
            {
                Parent = drawIconAndText,
                ModelName = "ShareCmptPowershell",
                IsCheckable = false,
                Action = $"AddShortcut{"``"}{UUID}{"``"}{6}",
                Width = 24.0,
                Height = 24.0,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            children4.Add(item);
        }
        else if (sd != null && sd.ShowCmptButton == 0)
        {
            ObservableCollection<ToolMenuItem> children5 = iconMenuItem.Children;
            DrawIconAndText obj3 = new DrawIconAndText(Resources.IDS_CMPT_TOOLTIP, "icon_action_tools_command")
            {
                Parent = iconMenuItem,
                ModelName = "ShareCmptCmpt",
                IsCheckable = false,
                Action = $"AddShortcut{"``"}{UUID}{"``"}{2}",
                Width = 24.0,
                Height = 24.0,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            children5.Add(obj3);
        }
        else if (sshCap && BESrsType == 7)
        {
            ObservableCollection<ToolMenuItem> children6 = iconMenuItem.Children;
            DrawIconAndText obj4 = new DrawIconAndText(Resources.IDS_SSH_TOOLTIP, "icon_action_tools_command")
            {
                ModelName = "Share_" + Resources.IDS_SSH_TOOLTIP,
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = $"AddShortcut{"``"}{UUID}{"``"}{5}",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            children6.Add(obj4);
        }
    }

    /// <summary>
    /// Like InitShareOptions, this reuses the root item after the first call and rebuilds its
    /// children from StreamerDetails. A null sd leaves the root with no children.
    /// </summary>
    public void InitConnectMenu(TabComputerList tabVM, StreamerDetails sd)
    {
        IconMenuItem iconMenuItem = null;
        if (ConnectList == null)
        {
            ConnectList = new ObservableCollection<ToolMenuItem>();
            iconMenuItem = new IconMenuItem(Resources.IDS_CONNECT, "icon_gear_menu_connect")
            {
                ModelName = "Connect",
                AutomationId = "ConnectMenu",
                Width = 48.0,
                Height = 32.0,
                ImageMargin = new Thickness(0.0),
                CommandAction = (RelayCommand<string>)CommandAction
            };
            ConnectList.Add(iconMenuItem);
        }
        else if (ConnectList.Count > 0)
        {
            iconMenuItem = ConnectList[0] as IconMenuItem;
        }
        if (iconMenuItem == null)
        {
            return;
        }
        iconMenuItem.Children.Clear();
        bool flag = false;
        switch (BESrsType)
        {
            case 4:
            case 5:
            case 6:
            case 7:
                flag = true;
                break;
        }
        // Each Show...Button field adds its entry when it equals 0, and the entry's Action is the
        // command string supplied by StreamerDetails.
        if (sd != null && sd.ShowRemoteButton == 0)
        {
            DrawIconAndText item = new DrawIconAndText(Resources.IDS_CONNECT, "icon_action_tools_connect")
            {
                ModelName = "Connect",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = sd?.NewRemoteCommand,
                AutomationId = "Connect",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item);
        }
        if (sd != null && sd.ShowFileTransferButton == 0)
        {
            DrawIconAndText item2 = new DrawIconAndText(Resources.IDS_TOOLBAR_FILE_TRANSFER, "icon_action_tools_file_transfer")
            {
                ModelName = "File",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = sd?.NewFileTransferCommand,
                AutomationId = "File",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item2);
        }
        if (sd != null && sd.ShowChatButton == 0)
        {
            DrawIconAndText item3 = new DrawIconAndText(Resources.IDS_CHAT_TITLE, "icon_action_tools_chat")
            {
                ModelName = "Chat",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = sd?.NewChatCommand,
                AutomationId = "Chat",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item3);
        }
        // When the computer's OS value is 3, a submenu is built with both a command-prompt and a
        // PowerShell entry. Otherwise the only child is retitled, given the generic command icon
        // and parented directly on the root, and it keeps its LaunchSession action.
        if ((sd != null && sd.ShowCmptButton == 0) || (sd != null && sd.ShowCmpt2Menu == 0))
        {
            DrawIconAndText drawIconAndText = new DrawIconAndText(Resources.IDS_CMPT_TOOLTIP, "icon_action_tools_command")
            {
                ModelName = "Cmpt2",
                AutomationId = "Cmpt2",
                Width = 24.0,
                Height = 24.0,
                ImageMargin = new Thickness(1.0),
                CommandAction = CommandAction as RelayCommand<string>,
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            DrawIconAndText drawIconAndText2 = new DrawIconAndText(Resources.IDS_REMOTE_COMMAND_V2_CMD, "icon_cmpt_cmpt")
            {
                Parent = drawIconAndText,
                IsCheckable = false,
                Width = 24.0,
                Height = 24.0,
                ImageMargin = new Thickness(0.0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            // LaunchSession actions join the action name, UUID, a session number and a sub-option
            // with double backticks; the PowerShell entry differs only in its last field.
            drawIconAndText2.Action = $"{"LaunchSession"}{"``"}{UUID}{"``"}{6}{"``"}{0}";
            drawIconAndText.Children.Add(drawIconAndText2);
            if (sd?.OS == 3)
            {
                drawIconAndText2 = new DrawIconAndText(Resources.IDS_REMOTE_COMMAND_V2_POWER_SHELL, "icon_cmpt_powershell")
                {
                    Parent = drawIconAndText,
                    IsCheckable = false,
                    Width = 24.0,
                    Height = 24.0,
                    ImageMargin = new Thickness(0.0),
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                drawIconAndText2.Action = $"{"LaunchSession"}{"``"}{UUID}{"``"}{6}{"``"}{2}";
                drawIconAndText.Children.Add(drawIconAndText2);
                iconMenuItem.Children.Add(drawIconAndText);
            }
            else
            {
                drawIconAndText2.Title = Resources.IDS_CMPT_TOOLTIP;
                drawIconAndText2.IconUri = "icon_action_tools_command";
                drawIconAndText2.Parent = iconMenuItem;
                iconMenuItem.Children.Add(drawIconAndText2);
            }
        }
        else if (flag && BESrsType == 7)
        {
            DrawIconAndText item4 = new DrawIconAndText(Resources.IDS_SSH_TOOLTIP, "icon_action_tools_command")
            {
                ModelName = "ssh",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = sd?.NewSSHCommand,
                AutomationId = "SSH",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item4);
        }
        // The system tools submenu is built only when sd is set, filled from the Show... booleans,
        // and attached only when at least one tool was added, so an empty submenu never appears.
        if (sd != null)
        {
            DrawIconAndText drawIconAndText3 = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL, "icon_action_tools_system_tools")
            {
                ModelName = "SystemTools",
                AutomationId = "SystemTools",
                Parent = iconMenuItem,
                Width = 24.0,
                Height = 24.0,
                ImageMargin = new Thickness(0.0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            if (sd.ShowTaskManager)
            {
                DrawIconAndText drawIconAndText4 = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_TASK_MANAGER, "icon_system_tools_task_manager")
                {
                    Parent = drawIconAndText3,
                    IsCheckable = false,
                    Width = 24.0,
                    Height = 24.0,
                    ImageMargin = new Thickness(0.0),
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                drawIconAndText4.Action = $"{"LaunchSession"}{"``"}{UUID}{"``"}{13}{"``"}{0}";
                drawIconAndText3.Children.Add(drawIconAndText4);
            }
            if (sd.ShowServiceManager)
            {
                DrawIconAndText drawIconAndText5 = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_SERVICE_MANAGER, "icon_system_tools_service_manager")
                {
                    Parent = drawIconAndText3,
                    IsCheckable = false,
                    Width = 24.0,
                    Height = 24.0,
                    ImageMargin = new Thickness(0.0),
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                drawIconAndText5.Action = $"{"LaunchSession"}{"``"}{UUID}{"``"}{13}{"``"}{1}";
                drawIconAndText3.Children.Add(drawIconAndText5);
            }
            if (sd.ShowRegistryEditor)
            {
                DrawIconAndText drawIconAndText6 = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_REGISTRY_EDITOR, "icon_system_tools_registry_editor")
                {
                    Parent = drawIconAndText3,
                    IsCheckable = false,
                    Width = 24.0,
                    Height = 24.0,
                    ImageMargin = new Thickness(0.0),
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                drawIconAndText6.Action = $"{"LaunchSession"}{"``"}{UUID}{"``"}{13}{"``"}{2}";
                drawIconAndText3.Children.Add(drawIconAndText6);
            }
            if (sd.ShowDeviceManager)
            {
                DrawIconAndText drawIconAndText7 = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_DEVICE_MANAGER, "icon_system_tools_device_manager")
                {
                    Parent = drawIconAndText3,
                    IsCheckable = false,
                    Width = 24.0,
                    Height = 24.0,
                    ImageMargin = new Thickness(0.0),
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                drawIconAndText7.Action = $"{"LaunchSession"}{"``"}{UUID}{"``"}{13}{"``"}{3}";
                drawIconAndText3.Children.Add(drawIconAndText7);
            }
            if (sd.ShowRunTask)
            {
                DrawIconAndText drawIconAndText8 = new DrawIconAndText(Resources.IDS_PREMIUM_TOOL_RUN_TASK, "icon_system_tools_run_task")
                {
                    Parent = drawIconAndText3,
                    IsCheckable = false,
                    Width = 24.0,
                    Height = 24.0,
                    ImageMargin = new Thickness(0.0),
                    IsDerivedIconVisible = Visibility.Visible,
                    IsTextVisible = Visibility.Visible,
                    ReserveSpace4NonCheckable = false
                };
                // Unlike the other tools this one uses a ShowRunTask action with a fixed trailing
                // "1" instead of a LaunchSession string.
                drawIconAndText8.Action = $"{"ShowRunTask"}{"``"}{UUID}{"``"}1";
                drawIconAndText3.Children.Add(drawIconAndText8);
            }
            if (drawIconAndText3.Children.Count > 0)
            {
                iconMenuItem.Children.Add(drawIconAndText3);
            }
        }
        if (sd != null && sd.ShowDiagnosticTool == 0)
        {
            DrawIconAndText item5 = new DrawIconAndText(Resources.IDS_CAPTION_DIAGNOSTIC, "icon_action_tools_diagnostic")
            {
                ModelName = "diagnostic",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = sd?.DiagnosticCommand,
                AutomationId = "diagnostic",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item5);
        }
    }

    /// <summary>
    /// Unlike the other builders, this one creates a new root on every call, so the current
    /// CanRestartStreamer, CanNormallyRebootComputer and CanRebootComputer2SafeMode values from
    /// SetActions are always used. The list stays empty when none of them is set, so the reboot
    /// button can be hidden.
    /// </summary>
    public void InitRebootMenu()
    {
        if (RebootList == null)
        {
            RebootList = new ObservableCollection<ToolMenuItem>();
        }
        if (RebootList.Count > 0)
        {
            RebootList.Clear();
        }
        IconMenuItem iconMenuItem = new IconMenuItem(Resources.IDS_SRVSET_REBOOT, "icon_gear_menu_reboot")
        {
            ModelName = "Reboot",
            AutomationId = "RebootMenu",
            Width = 48.0,
            Height = 32.0,
            ImageMargin = new Thickness(0.0),
            CommandAction = (RelayCommand<string>)CommandAction
        };
        if (CanRestartStreamer)
        {
            ObservableCollection<ToolMenuItem> children = iconMenuItem.Children;
            DrawIconAndText obj = new DrawIconAndText(Resources.IDS_SRVSET_REBOOT_SRS_RESTART, "icon_gear_restart_streamer")
            {
                ModelName = "RestartStreamer",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = "RestartStreamer",
                AutomationId = "RestartStreamer",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            children.Add(obj);
        }
        if (CanNormallyRebootComputer)
        {
            ObservableCollection<ToolMenuItem> children2 = iconMenuItem.Children;
            DrawIconAndText obj2 = new DrawIconAndText(Resources.IDS_SRVSET_REBOOT_CMP_RESTART, "icon_gear_normal_reboot")
            {
                ModelName = "NormalReboot",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = "NormalReboot",
                AutomationId = "NormalReboot",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            children2.Add(obj2);
        }
        if (CanRebootComputer2SafeMode)
        {
            ObservableCollection<ToolMenuItem> children3 = iconMenuItem.Children;
            DrawIconAndText obj3 = new DrawIconAndText(Resources.IDS_SRVSET_REBOOT_SAFEMODE, "icon_gear_reboot_to_safe_mode")
            {
                ModelName = "SafeModeReboot",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = "Reboot2SafeMode",
                AutomationId = "SafeModeReboot",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            children3.Add(obj3);
        }
        if (iconMenuItem.Children.Count > 0)
        {
            RebootList.Add(iconMenuItem);
        }
    }

    /// <summary>
    /// Reads CanRenameComputer, CanDeleteComputer and IsSupportGroupAssign, and reads
    /// ShareOptionList without a null check, so it has to run after InitShareOptions and
    /// SetActions. The root is reused like the share and connect menus.
    /// </summary>
    public void InitMoreMenu()
    {
        IconMenuItem iconMenuItem = null;
        if (MoreList == null)
        {
            MoreList = new ObservableCollection<ToolMenuItem>();
            iconMenuItem = new IconMenuItem(Resources.IDS_SOS_INVITATION_MORE, "icon_gear_menu_more")
            {
                ModelName = "More",
                AutomationId = "MoreMenu",
                Width = 32.0,
                Height = 32.0,
                ImageMargin = new Thickness(0.0),
                CommandAction = (RelayCommand<string>)CommandAction
            };
            MoreList.Add(iconMenuItem);
        }
        else if (MoreList.Count > 0)
        {
            iconMenuItem = MoreList[0] as IconMenuItem;
        }
        if (iconMenuItem == null)
        {
            return;
        }
        iconMenuItem.Children.Clear();
        EditSrsNameMenu = new DrawIconAndText(Resources.IDS_EDIT_COMPUTER_NAME_TTL, "icon_action_menu_edit")
        {
            ModelName = "EditName",
            Parent = iconMenuItem,
            IsCheckable = false,
            Action = "ClickEditSrsName",
            AutomationId = "EditName",
            IsDerivedIconVisible = Visibility.Visible,
            IsTextVisible = Visibility.Visible,
            Width = 24.0,
            Height = 24.0,
            ReserveSpace4NonCheckable = false
        };
        if (CanRenameComputer)
        {
            iconMenuItem.Children.Add(EditSrsNameMenu);
        }
        // The share entries are reparented into a new submenu of this menu; the same child objects
        // stay in the share root's Children, but their Parent now points to this submenu.
        if (ShareOptionList.Count > 0)
        {
            DrawIconAndText drawIconAndText = new DrawIconAndText(Resources.IDS_CREATE_SHORT_ADD_TO_DT, "icon_action_menu_add_shortcut")
            {
                ModelName = "Share",
                Parent = iconMenuItem,
                AutomationId = "ShareMenu",
                Width = 24.0,
                Height = 24.0,
                ImageMargin = new Thickness(0.0),
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                ReserveSpace4NonCheckable = false
            };
            foreach (ToolMenuItem child in ShareOptionList[0].Children)
            {
                child.Parent = drawIconAndText;
                drawIconAndText.Children.Add(child);
            }
            iconMenuItem.Children.Add(drawIconAndText);
        }
        if (IsSupportGroupAssign)
        {
            DrawIconAndText item = new DrawIconAndText(Resources.IDS_GROUP_ASSIGN_TTL, "icon_action_menu_assign_group")
            {
                ModelName = "AssignGroup",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = "AssignGroup",
                AutomationId = "AssignGroup",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item);
        }
        // The separator puts clearing stored credentials, which is always offered, and deleting
        // the computer, which needs CanDeleteComputer, below the other entries.
        iconMenuItem.Children.Add(new SplitMenuItem());
        DrawIconAndText item2 = new DrawIconAndText(Resources.IDS_SRVSET_CLEAR_OSC, "icon_gear_clear_credentials")
        {
            ModelName = "ClearCredentials",
            Parent = iconMenuItem,
            IsCheckable = false,
            Action = "ClearOsc",
            AutomationId = "ClearCredentials",
            IsDerivedIconVisible = Visibility.Visible,
            IsTextVisible = Visibility.Visible,
            Width = 24.0,
            Height = 24.0,
            ReserveSpace4NonCheckable = false
        };
        iconMenuItem.Children.Add(item2);
        if (CanDeleteComputer)
        {
            DrawIconAndText item3 = new DrawIconAndText(Resources.IDS_SRVSET_DELETE_COMPUTER, "icon_gear_delete_computer")
            {
                ModelName = "DeleteComputer",
                Parent = iconMenuItem,
                IsCheckable = false,
                Action = "DeleteStreamer",
                AutomationId = "DeleteComputer",
                IsDerivedIconVisible = Visibility.Visible,
                IsTextVisible = Visibility.Visible,
                Width = 24.0,
                Height = 24.0,
                ReserveSpace4NonCheckable = false
            };
            iconMenuItem.Children.Add(item3);
        }
    }

    /// <summary>
    /// The share list is not included, so only the connect, reboot and more menus get their icons
    /// refreshed, for example after a theme change.
    /// </summary>
    public void InvalidateMenuIcons()
    {
        ObservableCollection<ToolMenuItem>[] array = new ObservableCollection<ToolMenuItem>[3] { ConnectList, RebootList, MoreList };
        foreach (ObservableCollection<ToolMenuItem> list in array)
        {
            UIOperation.InvalidateMenuIcons(list);
        }
    }

    /// <summary>
    /// Returns false only for a null response; a response without last sessions still clears the
    /// dictionary and returns true, so old entries never remain. Sessions without ConnectedAt are
    /// skipped.
    /// </summary>
    public bool ImportLastSessions(ApiResultServer apiResultServer)
    {
        if (apiResultServer == null)
        {
            return false;
        }
        string arg = string.Empty;
        string arg2 = string.Empty;
        string text = string.Empty;
        _dicLastSessions.Clear();
        if (apiResultServer.Data?.ServerInfo?.LastSessions != null)
        {
            foreach (KeyValuePair<ApiResultServer.SessionType, ApiResultServer.ServerResultData.Info.Session> lastSession in apiResultServer.Data.ServerInfo.LastSessions)
            {
                if (!lastSession.Value.ConnectedAt.HasValue)
                {
                    continue;
                }
                // Duration is taken as seconds and shown as hours:minutes:seconds, e.g. 3725 gives
                // "(01:02:05)".
                string text2 = $"({lastSession.Value.Duration / 3600:00}:{lastSession.Value.Duration % 3600 / 60:00}:{lastSession.Value.Duration % 60:00})";
                arg = $"{lastSession.Value.ConnectedAt:yyyy-MM-dd HH:mm:ss} ({lastSession.Value.ConnectedBy})";
                text = ComputerListReference?.GetMultiSessionFormatString(lastSession.Key, getLast: true) ?? "";
                // A line break is inserted before the first "(" of the format, so the part in
                // brackets goes on its own tooltip line; a format with no "(" is left as it is.
                int num = text.IndexOf('(');
                if (num >= 0)
                {
                    text = text.Insert(num, "\n");
                }
                // Placeholder {0} receives the duration text and {1} the user; with no
                // ComputerListReference the format is empty and so is the tooltip.
                arg2 = string.Format(text, text2, lastSession.Value.ConnectedBy);
                _dicLastSessions.AddOrUpdate(lastSession.Key, (arg, arg2));
            }
        }
        return true;
    }

    /// <summary>
    /// Rebuilds _dicCurrentSessions and StatusDescription from the response. With one session the
    /// status is the text before "(" in that session's line; with two or more it is a count; with
    /// none it reports online-since or offline with a timestamp. Returns false only for a null
    /// response.
    /// </summary>
    public bool ImportStatus(ApiResultServer apiResultServer)
    {
        if (apiResultServer == null)
        {
            return false;
        }
        string empty = string.Empty;
        int num = 0;
        _dicCurrentSessions.Clear();
        if (apiResultServer.Data?.ServerInfo?.CurrentSessions != null)
        {
            foreach (KeyValuePair<ApiResultServer.SessionType, List<ApiResultServer.ServerResultData.Info.Session>> currentSession in apiResultServer.Data.ServerInfo.CurrentSessions)
            {
                string multiSessionFormatString = ComputerListReference?.GetMultiSessionFormatString(currentSession.Key, getLast: false);
                List<string> list = new List<string>();
                foreach (ApiResultServer.ServerResultData.Info.Session item in currentSession.Value)
                {
                    empty = string.Format(multiSessionFormatString, $"{item.ConnectedAt:yyyy-MM-dd HH:mm:ss}", item.ConnectedBy);
                    list.Add(empty);
                    num++;
                    // Only the first session across all types sets the status. If "(" is missing
                    // or is the first character, the status is left unchanged.
                    if (num == 1)
                    {
                        int num2 = empty.IndexOf('(');
                        if (num2 > 0)
                        {
                            StatusDescription = empty.Substring(0, num2);
                        }
                    }
                }
                _dicCurrentSessions.AddOrUpdate(currentSession.Key, list);
            }
            // A count of two or more replaces the single-session text set above, e.g. three
            // sessions give the active-sessions format with 3.
            if (num >= 2)
            {
                StatusDescription = string.Format(Resources.IDS_SRVSET_STATUS_ACTIVE_SESSIONS, num);
            }
        }
        // Reached only when no type key was imported. A key with an empty list still counts, so
        // the online and offline text is skipped and the status keeps its earlier value.
        if (_dicCurrentSessions.Count() <= 0)
        {
            if (apiResultServer.Data?.ServerInfo?.Online ?? false)
            {
                string format = Resources.IDS_SRVSET_STATUS_ONLINE_SINCE;
                DateTime? onlineSince = apiResultServer.Data?.ServerInfo?.OnlineSince;
                // A missing timestamp is passed to string.Format as null, which leaves that slot
                // empty.
                StatusDescription = string.Format(format, onlineSince.HasValue ? ((object)onlineSince.GetValueOrDefault().ToString("yyyy-MM-dd HH:mm:ss")) : null);
            }
            else
            {
                string format = Resources.IDS_SRVSET_STATUS_OFFLINE;
                DateTime? lastActivityAt = apiResultServer.Data?.ServerInfo?.LastActivityAt;
                StatusDescription = string.Format(format, lastActivityAt.HasValue ? ((object)lastActivityAt.GetValueOrDefault().ToString("yyyy-MM-dd HH:mm:ss")) : null);
            }
        }
        return true;
    }

    public SrsUpgradeUnavailableFlags SrsUpgradeUnavailable { get; set; }

    public bool IsSrsUpgradePolling { get; set; }

    public DateTime? UpgradeRequestedTime { get; set; }

    public DateTime? LastUpgradeFailedTime { get; set; }

    /// <summary>
    /// True only when an upgrade was requested and a real failure code is stored; 0 and the -1
    /// "none" value do not count.
    /// </summary>
    public bool IsUpgradeFailed
    {
        get
        {
            if (UpgradeRequestedTime.HasValue && LastUpgradeFailureCode != 0 && LastUpgradeFailureCode != -1)
            {
                return true;
            }
            return false;
        }
    }

    public string UpgradeFailureMessage => PackSrsUpgradeStatusString();

    public bool CanUpgrade
    {
        get
        {
            return _canUpgrade;
        }
        set
        {
            SetProperty(ref _canUpgrade, value, "CanUpgrade");
        }
    }

    /// <summary>
    /// The stored flag only hides the button; it shows only when CanUpgrade is also true, e.g.
    /// stored true and CanUpgrade false gives false.
    /// </summary>
    public bool ShowUpgradeButton
    {
        get
        {
            if (_showUpgradeButton)
            {
                return CanUpgrade;
            }
            return false;
        }
        set
        {
            if (_showUpgradeButton != value)
            {
                SetProperty(ref _showUpgradeButton, value, "ShowUpgradeButton");
            }
        }
    }

    /// <summary>
    /// Rebuilds the reason flags on every call. A synthetic failure code is set only when at least
    /// one reason applies and the server sent no failure code, with the priority Offline (105),
    /// then PreLogin (103), then InSession (102); e.g. offline and in session gives 105. Returns
    /// true only when such a code was set.
    /// </summary>
    public bool ParseSrsUpgradeUnavailable(ApiResultServer apiResult)
    {
        if (apiResult == null)
        {
            return false;
        }
        SrsUpgradeUnavailable = (SrsUpgradeUnavailableFlags)0;
        if (!apiResult.Data.ServerInfo.Online)
        {
            SrsUpgradeUnavailable |= SrsUpgradeUnavailableFlags.Offline;
        }
        if (!apiResult.Data.ServerInfo.LoginInfo.LogonNow)
        {
            SrsUpgradeUnavailable |= SrsUpgradeUnavailableFlags.PreLogin;
        }
        if (apiResult.Data.ServerInfo.CurrentSessions.Count > 0)
        {
            SrsUpgradeUnavailable |= SrsUpgradeUnavailableFlags.InSession;
        }
        if (SrsUpgradeUnavailable != 0 && !apiResult.Data.ServerInfo.LastUpdateFailureCode.HasValue)
        {
            if ((SrsUpgradeUnavailable & SrsUpgradeUnavailableFlags.Offline) != 0)
            {
                LastUpgradeFailureCode = 105;
            }
            else if ((SrsUpgradeUnavailable & SrsUpgradeUnavailableFlags.PreLogin) != 0)
            {
                LastUpgradeFailureCode = 103;
            }
            else if ((SrsUpgradeUnavailable & SrsUpgradeUnavailableFlags.InSession) != 0)
            {
                LastUpgradeFailureCode = 102;
            }
            return true;
        }
        return false;
    }

    /// <summary>
    /// Checks run in a fixed order and the first match returns true: a changed non-empty version, a
    /// failure reported by the server (taking its code, or -1 if none), then, when not polling, a
    /// pending request. Only after these does it fall back to ParseSrsUpgradeUnavailable. The
    /// request and failure times are copied before any check.
    /// </summary>
    public bool ParseSrsUpgradeResult(ApiResultServer apiResult, bool polling = true)
    {
        if (apiResult == null)
        {
            CLogger.LOG_ERR(ModuleName, $"[{UUID}] SRS udpate - invalid data for parsing");
            return false;
        }
        UpgradeRequestedTime = apiResult.Data.ServerInfo.UpdateRequestedAt;
        LastUpgradeFailedTime = apiResult.Data.ServerInfo.LastUpdateFailedAt;
        if (!string.IsNullOrEmpty(apiResult.Data.ServerInfo.Version) && SrsVersion != apiResult.Data.ServerInfo.Version)
        {
            CLogger.LOG_INFO(ModuleName, $"[{UUID}] SRS update - version changed...");
            return true;
        }
        if (apiResult.Data.ServerInfo.LastUpgradeFailed)
        {
            // A missing server code is stored as -1, which IsUpgradeFailed does not treat as a
            // failure.
            LastUpgradeFailureCode = apiResult.Data.ServerInfo.LastUpdateFailureCode ?? (-1);
            CLogger.LOG_INFO(ModuleName, $"[{UUID}] SRS update - failure status changed...({apiResult.Data.ServerInfo.LastUpdateFailureCode}), requested at {UpgradeRequestedTime}");
            return true;
        }
        // Outside polling, a pending request alone is enough to report a status, so the
        // unavailable reasons are not recomputed.
        if (!polling && UpgradeRequestedTime.HasValue)
        {
            CLogger.LOG_INFO(ModuleName, $"[{UUID}] SRS update - has requested update at {UpgradeRequestedTime}");
            return true;
        }
        bool flag = ParseSrsUpgradeUnavailable(apiResult);
        if (flag)
        {
            CLogger.LOG_INFO(ModuleName, $"[{UUID}] SRS update - got unavailable status...0x{(int)SrsUpgradeUnavailable:X2}");
        }
        return flag;
    }

    /// <summary>
    /// Fills only the ref values that the current LastUpgradeFailureCode needs and leaves the rest
    /// as passed. Returns false only for code 0, and callers then show no message.
    /// </summary>
    public bool GetSrsUpgradeStatusString(ref string title, ref string msg, ref string msgHL, ref string msgHLLink, bool packFailedTime)
    {
        bool flag = UpgradeRequestedTime.HasValue;
        bool result = true;
        string arg = string.Empty;
        // When failure times are wanted and one is known, the title shows that time; otherwise it
        // is the scheduled title.
        arg = ((!packFailedTime || !LastUpgradeFailedTime.HasValue) ? Resources.IDS_SETTING_SRS_UPGRADE_SCHEDULED_TTL : string.Format(Resources.IDS_SETTING_SRS_UPGRADE_LAST_FAILED_TTL, LastUpgradeFailedTime.Value.ToString("yyyy-MM-dd HH:mm:ss")));
        switch (LastUpgradeFailureCode)
        {
            case 0:
                result = false;
                break;
            // Without a request time the -1 case sets nothing, so the packed message stays empty.
            case -1:
                if (flag)
                {
                    title = arg;
                    msg = Resources.IDS_SETTING_SRS_UPGRADE_SCHEDULED;
                }
                break;
            // The offline code always uses the scheduled title, even when a failure time is known.
            case 105:
                title = Resources.IDS_SETTING_SRS_UPGRADE_SCHEDULED_TTL;
                msg = Resources.IDS_SETTING_SRS_UPGRADE_OFFLINE;
                break;
            case -2:
                title = arg;
                msg = Resources.IDS_SETTING_SRS_UPGRADE_SCHEDULED;
                break;
            case 101:
                title = arg;
                msg = Resources.IDS_SETTING_SRS_UPGRADE_DISABLED;
                break;
            // The in-session message uses the computer name as its highlighted text, which
            // PackSrsUpgradeStatusString puts into the message's {0} slot.
            case 102:
                title = arg;
                msg = ((!packFailedTime || !LastUpgradeFailedTime.HasValue) ? Resources.IDS_SETTING_SRS_UPGRADE_INSESSION : Resources.IDS_SETTING_SRS_UPGRADE_INSESSION_PAST);
                msgHL = Name;
                break;
            case 103:
                title = arg;
                msg = ((!packFailedTime || !LastUpgradeFailedTime.HasValue) ? Resources.IDS_SETTING_SRS_UPGRADE_PRELOGIN : Resources.IDS_SETTING_SRS_UPGRADE_PRELOGIN_PAST);
                break;
            case 104:
                title = arg;
                msg = Resources.IDS_SETTING_SRS_UPGRADE_GUEST_ACCOUNT;
                break;
            // Download and install failures both link to the same support article through msgHL
            // and msgHLLink.
            case 201:
                title = arg;
                msg = Resources.IDS_SETTING_SRS_UPGRADE_DOWNLOAD_FALIED;
                msgHL = Resources.IDS_COMMON_SUPPORT_ARTICLE;
                msgHLLink = Consts.URL_SRS_UPDATE_SUPPORT_INSTALL_FAILED;
                break;
            case 202:
                title = arg;
                msg = Resources.IDS_SETTING_SRS_UPGRADE_INSTALL_FALIED;
                msgHL = Resources.IDS_COMMON_SUPPORT_ARTICLE;
                msgHLLink = Consts.URL_SRS_UPDATE_SUPPORT_INSTALL_FAILED;
                break;
            default:
                // For any other code the failure-time title is used only if a failure time exists,
                // ignoring packFailedTime.
                title = ((!LastUpgradeFailedTime.HasValue) ? Resources.IDS_SETTING_SRS_UPGRADE_SCHEDULED_TTL : arg);
                msg = Resources.IDS_SETTING_SRS_UPGRADE_UNDEFINED;
                break;
        }
        return result;
    }

    /// <summary>
    /// Failure times are included only when not polling. The message is formatted with msgHL when
    /// msgHL is set, and the title is added on a line above it only when a failure time exists. For
    /// example, code 103 with a known failure time gives the last-failed title, a line break, and
    /// then the past pre-login text.
    /// </summary>
    public string PackSrsUpgradeStatusString()
    {
        string empty = string.Empty;
        string title = string.Empty;
        string msg = string.Empty;
        string msgHL = string.Empty;
        string msgHLLink = string.Empty;
        bool packFailedTime = !IsSrsUpgradePolling;
        if (GetSrsUpgradeStatusString(ref title, ref msg, ref msgHL, ref msgHLLink, packFailedTime))
        {
            empty = (string.IsNullOrEmpty(msgHL) ? msg : string.Format(msg, msgHL));
        }
        if (packFailedTime && LastUpgradeFailedTime.HasValue)
        {
            empty = empty.Insert(0, "\n").Insert(0, title);
        }
        return empty;
    }

    /// <summary>
    /// UpgradeFailureMessage has no backing field, so raising its change event makes bindings call
    /// PackSrsUpgradeStatusString again after the upgrade state changes.
    /// </summary>
    public void RePackSrsUpgradeStatusString()
    {
        OnPropertyChanged("UpgradeFailureMessage");
    }
}
