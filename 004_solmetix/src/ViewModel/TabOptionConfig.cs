/*
 * Backs the options window. Most properties read a value from SessionData.Preference or
 * SessionData.BaseSetting.ClientFlagsObj and write it back when the bound control changes it,
 * usually saving it through SaveOption only when it really differs. The team combo box fills in
 * two steps: InitAccountComboBoxOption stores a callback and requests the list through a command,
 * then UpdateAccountTeamComboBox rebuilds the items and runs that callback once. Proxy edits wait
 * in the ProxyTmp values, ProxyChanged compares them with the live ProxySetting, and only
 * SaveProxySetting applies them. Settings search needs GetPageString to collect each page's
 * control strings first; the SearchQuery setter then matches them against localized resources.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Threading.Tasks;
using System.Windows.Input;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Flows;
using solmetix.Utilities;
using solmetix.Cloud.APIs;
using solmetix.Iris;
using Microsoft.Win32;
using solmetix.definitions;

namespace solmetix.ViewModel
{
    /// <summary>
    /// SessionData, CommandAction, ModelName, SetProperty and OnPropertyChanged all come from the
    /// TabCommonSession base. Nearly every option property dereferences SessionData, so it must be
    /// non-null before any binding reads them.
    /// </summary>
    public class TabOptionConfig : TabCommonSession, ITabContentTask, IStandAloneWndModel
    {
        /// <summary>
        /// Pairs the value a combo box entry stands for (id) with the text it shows (name). The id
        /// is set apart from the entry's position in its list, so a list such as FPSOption can hold
        /// ids 10, 3, 2, 1, 0 at positions 0 to 4.
        /// </summary>
        public class ComboBoxItem
        {
            public int id { get; set; }
            public string name { get; set; }
            public ComboBoxItem(int id, string name)
            {
                this.id = id;
                this.name = name;
            }
        }

        /// <summary>
        /// Local copy of the chosen theme that the three IsTheme properties compare against. It
        /// starts as Auto and takes the stored preference only when InitTheme runs, so until then
        /// IsThemeAuto reads true whatever was saved.
        /// </summary>
        private ThemeMode _theme = ThemeMode.Auto;

        /// <summary>
        /// Live proxy configuration. ProxyMode, ProxyServer, ProxyServerPort, ProxyAccount and
        /// ProxyPwd read and write it directly, while the ProxyTmp properties hold edits that are
        /// not yet applied. Its contents come from LoadProxyConfig.
        /// </summary>
        private ProxySetting _proxySetting;

        /// <summary>
        /// Loading-animation state shown while the device redirection state is unknown;
        /// UpdateDeviceRedirectionButtonUI hides it once the install state arrives.
        /// </summary>
        private LoadingAnimationViewModel _vm;
        public LoadingAnimationViewModel LoadingAnimationVM => _vm;

        private OptionPage _selectedPage;
        /// <summary>
        /// Run by the SelectedPage setter after SetProperty, with the new page. The call does not
        /// depend on whether the page actually changed, so assigning the current page again still
        /// invokes it.
        /// </summary>
        public Action<OptionPage> OnPageChanged { get; set; }
        // Check if USB redirection driver is installed
        private bool _isUsbStubInstalled = false;
        /// <summary>
        /// Caption for the device redirection button. It stays null until
        /// UpdateDeviceRedirectionButtonUI first picks the install or uninstall text.
        /// </summary>
        private string _devRedirectionBtnText;
        private bool _isDevRedirectionBtnEnable = true;
        private bool _isShowLoadingIcon = false;
        /// <summary>
        /// Placeholder shown until UpdateAccountTeamComboBox writes team names into SingleTeam.
        /// </summary>
        private string _singleTeam = "--";
        /// <summary>
        /// Filled by InitCloudServerMenu, which clears it first; CloudServerOptionId holds the id
        /// that is selected in it.
        /// </summary>
        public ObservableCollection<ComboBoxItem> CloudServerOption { get; set; } = new ObservableCollection<ComboBoxItem>();
        /// <summary>
        /// Callback stored by InitAccountComboBoxOption and used once by UpdateAccountTeamComboBox.
        /// Calling InitAccountComboBoxOption again before the list arrives replaces the pending
        /// callback, so only the latest one runs.
        /// </summary>
        private Action _onAccountComboBoxOptionReady;
        /// <summary>
        /// Team list from the last UpdateAccountTeamComboBox call. Its indexes match the
        /// ComboBoxItem ids in _teams because both are built in the same loop. It is null until
        /// that first call, and TeamOptionId, GetSwitchTeam and IsTeamExpired all read its Count.
        /// </summary>
        private List<ApiResultTeamInfo> _teamlist;
        private ObservableCollection<ComboBoxItem> _teams = new ObservableCollection<ComboBoxItem>();
        /// <summary>
        /// Selected index into _teamlist; -1 until UpdateAccountTeamComboBox assigns the matched or
        /// default team.
        /// </summary>
        private int _teamOptionId = -1;
        /// <summary>
        /// These three ids are filled by SessionData.GetAccountTeam and passed to each entry's
        /// CheckSameTeamID to find which list entry is the account's saved team. All hold -1 until
        /// the first update.
        /// </summary>
        private int _stbTeam = -1;
        private int _sosTeam = -1;
        private int _staTeam = -1;

        /// <summary>
        /// Proxy mode being edited, compared with ProxyMode by ProxyChanged.
        /// </summary>
        private int _proxyTmpMode = 0;
        /// <summary>
        /// Not saved anywhere itself. It decides whether PerformanceOptLegacyModeSessionType value
        /// 3 turns both legacy flags on or both off.
        /// </summary>
        private bool _enablePerformanceOptionLegacyMode = false;
        /// <summary>
        /// Picks which text H265Support and H265SupportForSearch return. It starts false, which
        /// selects the not-supported strings.
        /// </summary>
        private bool _bSupportH265 = false;
        /// <summary>
        /// Creates the ProxySetting and the loading view model up front, so the proxy properties
        /// and LoadingAnimationVM can be read before LoadProxyConfig or the device redirection
        /// update runs.
        /// </summary>
        public TabOptionConfig()
        {
            ModelName = "TabOptionConfig";
            _proxySetting = new ProxySetting();
            _vm = new LoadingAnimationViewModel();
        }

        public override string ModuleName => "TabOptionConfig";

        /// <summary>
        /// Returns false for every action string, so this model handles none of them at this stage.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            return false;
        }

        public BgTask BackgroundTask { get; set; }

        public bool StandAloneWindow { get; set; }

        public Window ParentWindow { get; set; }

        /// <summary>
        /// The setter stores the page, raises its change notification, then passes the page to
        /// OnPageChanged if a handler is set.
        /// </summary>
        public OptionPage SelectedPage
        {
            get => _selectedPage;
            set
            {
                SetProperty(ref _selectedPage, value);
                OnPageChanged?.Invoke(value);
            }
        }

        /// <summary>
        /// False when BackgroundTask is null or is not a DashboardTask. The QUIC visibility
        /// properties depend on it, so they all read false in that case.
        /// </summary>
        public bool IsLoggedOn => (BackgroundTask as DashboardTask)?.IsLoggedOn ?? false;

        /// <summary>
        /// Loads the saved theme into _theme and notifies all three radio properties, since each
        /// one is computed from _theme rather than stored on its own.
        /// </summary>
        public void InitTheme()
        {            
            _theme = SessionData.Preference.Theme;
            OnPropertyChanged("IsThemeLight");
            OnPropertyChanged("IsThemeDark");
            OnPropertyChanged("IsThemeAuto");
        }

        /// <summary>
        /// The light choice maps to ThemeMode.Default. Only a true value acts; a false assignment
        /// leaves the theme unchanged. A true value always saves the theme as a uint and executes
        /// ThemeChanged, even if the theme was already Default, then notifies all three properties
        /// so the other two redraw as unchecked.
        /// </summary>
        public bool IsThemeLight
        {
            get => _theme == ThemeMode.Default;
            set
            {
                if (value)
                {
                    _theme = ThemeMode.Default;
                    SessionData.Preference.Theme = _theme;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.Theme, (uint)_theme);
                    CommandAction.Execute("ThemeChanged");
                    OnPropertyChanged("IsThemeLight");
                    OnPropertyChanged("IsThemeDark");
                    OnPropertyChanged("IsThemeAuto");
                }
            }
        }

        /// <summary>
        /// Same steps as IsThemeLight, for ThemeMode.Dark.
        /// </summary>
        public bool IsThemeDark
        {
            get => _theme == ThemeMode.Dark;
            set
            {
                if (value)
                {
                    _theme = ThemeMode.Dark;
                    SessionData.Preference.Theme = _theme;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.Theme, (uint)_theme);
                    CommandAction.Execute("ThemeChanged");
                    OnPropertyChanged("IsThemeLight");
                    OnPropertyChanged("IsThemeDark");
                    OnPropertyChanged("IsThemeAuto");
                }
            }
        }

        /// <summary>
        /// Same steps as IsThemeLight, for ThemeMode.Auto, which is also the value _theme holds
        /// before InitTheme.
        /// </summary>
        public bool IsThemeAuto
        {
            get => _theme == ThemeMode.Auto;
            set
            {
                if (value)
                {
                    _theme = ThemeMode.Auto;
                    SessionData.Preference.Theme = _theme;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.Theme, (uint)_theme);
                    CommandAction.Execute("ThemeChanged");
                    OnPropertyChanged("IsThemeLight");
                    OnPropertyChanged("IsThemeDark");
                    OnPropertyChanged("IsThemeAuto");
                }
            }
        }

        /// <summary>
        /// Follows the pattern most setters here share: write and save only when the value differs,
        /// so rebinding the same value does not save again. This one is saved as the integer 1 or
        /// 0.
        /// </summary>
        public bool NewSessionToTab
        {
            get => SessionData.Preference.NewSessionToTab;
            set
            {
                if (SessionData.Preference.NewSessionToTab != value)
                {
                    SessionData.Preference.NewSessionToTab = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.NewSessionToTab, value ? 1 : 0);
                }
            }
        }

        /// <summary>
        /// The stored value is a PPClipboardSyncDirection. The box reads as checked whenever its
        /// integer cast is non-zero. Checking or unchecking replaces it with BothOn or BothOff, so
        /// any other stored direction is overwritten on the first write. Unlike most setters here,
        /// this one saves on every assignment, even an unchanged one.
        /// </summary>
        public bool DefaultClipboardSyncUnattended
        {
            get => (int)SessionData.Preference.DefaultClipboardSyncUnattended != 0;
            set
            {
                if (value)
                    SessionData.Preference.DefaultClipboardSyncUnattended = PPClipboardSyncDirection.BothOn;
                else
                    SessionData.Preference.DefaultClipboardSyncUnattended = PPClipboardSyncDirection.BothOff;
                SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.DefaultClipboardSyncUnattended,
                    (int)SessionData.Preference.DefaultClipboardSyncUnattended);
            }
        }

        /// <summary>
        /// Same mapping and unconditional save as DefaultClipboardSyncUnattended, for the attended
        /// default.
        /// </summary>
        public bool DefaultClipboardSyncAttended
        {
            get => (int)SessionData.Preference.DefaultClipboardSyncAttended != 0;
            set
            {
                if (value)
                    SessionData.Preference.DefaultClipboardSyncAttended = PPClipboardSyncDirection.BothOn;
                else
                    SessionData.Preference.DefaultClipboardSyncAttended = PPClipboardSyncDirection.BothOff;

                SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.DefaultClipboardSyncAttended,
                    (int)SessionData.Preference.DefaultClipboardSyncAttended);
            }
        }

        /// <summary>
        /// The bool is passed to SaveOption as is, while NewSessionToTab and AllowUsageTracking
        /// pass 1 or 0 for the same kind of flag.
        /// </summary>
        public bool DefaultFullControlUnattended
        {
            get => SessionData.Preference.DefaultFullControlUnattended;
            set
            {
                if (SessionData.Preference.DefaultFullControlUnattended != value)
                {
                    SessionData.Preference.DefaultFullControlUnattended = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.DefaultFullControlUnattended,
                        value);
                }
            }
        }

        public bool DefaultFullControlAttended
        {
            get => SessionData.Preference.DefaultFullControlAttended;
            set
            {
                if (SessionData.Preference.DefaultFullControlAttended != value)
                {
                    SessionData.Preference.DefaultFullControlAttended = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.DefaultFullControlAttended,
                        value);
                }
            }
        }

        public bool AllowUsageTracking
        {
            get => SessionData.Preference.AllowUsageTracking;
            set
            {
                if (SessionData.Preference.AllowUsageTracking != value)
                {
                    SessionData.Preference.AllowUsageTracking = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.AllowUsageTracking,
                        value ? 1 : 0);
                }
            }
        }
        public bool AutoPopSessionNote
        {
            get => SessionData.Preference.AutoPopSessionNote;
            set
            {
                if (SessionData.Preference.AutoPopSessionNote != value)
                {
                    SessionData.Preference.AutoPopSessionNote = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.AutoPopSessionNote, value);
                }
            }
        }

        /// <summary>
        /// Packs two preferences into bit flags: bit 0 is the local cursor and bit 1 the remote
        /// cursor. With both shown the getter returns 0x1 | 0x2 = 3. The setter reads only those
        /// two bits, so 2 turns local off and remote on, and 6 acts the same as 2. It changes the
        /// in-memory preferences without a SaveOption call.
        /// </summary>
        public int CursorControl
        {
            get
            {
                int ret = 0;
                if (SessionData.Preference.ShowLocalCursor)
                    ret |= 0x1;
                if (SessionData.Preference.ShowRemoteCursor)
                    ret |= 0x2;
                return ret;
            }
            set
            {
                SessionData.Preference.ShowLocalCursor = (value & (1 << 0)) != 0;
                SessionData.Preference.ShowRemoteCursor = (value & (1 << 1)) != 0;
            }
        }

        public bool AllowScreenSaver
        {
            get => SessionData.Preference.AllowScreenSaver;
            set
            {
                if (SessionData.Preference.AllowScreenSaver != value)
                {
                    SessionData.Preference.AllowScreenSaver = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.AllowScreenSaver, value);
                }
            }
        }

        public bool EnableAutoEdgePanning
        {
            get => SessionData.Preference.EnableAutoEdgePanning;
            set
            {
                if (SessionData.Preference.EnableAutoEdgePanning != value)
                {
                    SessionData.Preference.EnableAutoEdgePanning = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableAutoEdgePanning, value);
                }
            }
        }

        /// <summary>
        /// The flag lives on ClientFlagsObj rather than on Preference, but it is still saved
        /// through Preference.SaveOption. The same split applies to ShowSolidColorBackground,
        /// AllowOptimize3G, EnableVideoCodecH265 and the performance settings.
        /// </summary>
        public bool EnableFIPS
        {
            get => SessionData.BaseSetting.ClientFlagsObj.EnableFIPS;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.EnableFIPS != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.EnableFIPS = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableFIPS, value);
                }
            }
        }

        public bool ShowSolidColorBackground
        {
            get => SessionData.BaseSetting.ClientFlagsObj.ShowSolidColorBackground;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.ShowSolidColorBackground != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.ShowSolidColorBackground = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.ShowSolidColorBackground, value);
                }
            }
        }

        public bool EnablePremiumRelay
        {
            get => SessionData.Preference.EnablePremiumRelay;
            set
            {
                if (SessionData.Preference.EnablePremiumRelay != value)
                {
                    SessionData.Preference.EnablePremiumRelay = value;
                }
            }
        }

        public bool AllowOptimize3G
        {
            get => SessionData.BaseSetting.ClientFlagsObj.AllowOptimize3G;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.AllowOptimize3G != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.AllowOptimize3G = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.AllowOptimize3G, value);
                }
            }
        }

        /// <summary>
        /// Inverts the stored bool: false reads as 1 and true reads as 0, which lines up with
        /// KeyboardMappingOption, where id 1 is the default mapping entry and id 0 the alternative.
        /// For example, choosing id 0 stores true. The saved value is the stored bool, not the
        /// combo id.
        /// </summary>
        public int KeyboardMapping2
        {
            get => !SessionData.Preference.KeyboardMapping2 ? 1 : 0;
            set
            {
                if ((!SessionData.Preference.KeyboardMapping2 ? 1 : 0) != value)
                {
                    SessionData.Preference.KeyboardMapping2 = (value == 0);
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.KeyboardMapping2_SRC, SessionData.Preference.KeyboardMapping2);
                }
            }
        }

        public ObservableCollection<ComboBoxItem> KeyboardMappingOption => _keyboardmappingoption;

        public ObservableCollection<ComboBoxItem> PrintScreenOption => _printscreenoption;

        /// <summary>
        /// Holds one of the ids listed in PrintScreenOption (0, 1 or 2); any other integer is still
        /// stored and saved as given.
        /// </summary>
        public int PrintScreenBehavior
        {
            get => SessionData.Preference.PrintScreenBehavior;
            set
            {
                if (SessionData.Preference.PrintScreenBehavior != value)
                {
                    SessionData.Preference.PrintScreenBehavior = value;
                    SessionData.Preference.SaveOption(
                        SessionPreference.PreferenceOptionId.PrintScreenBehavior, value);
                }
            }
        }

        public bool Minimize2Tray
        {
            get => SessionData.Preference.Minimize2TrayWhenClose;
            set
            {
                if (SessionData.Preference.Minimize2TrayWhenClose != value)
                {
                    SessionData.Preference.Minimize2TrayWhenClose = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.Minimize2Tray, value);
                }
            }
        }

        /// <summary>
        /// The UpdateShowInboxUI command runs only when the value actually changes, after the new
        /// value is saved.
        /// </summary>
        public bool ShowInboxUI
        {
            get => SessionData.Preference.ShowInboxUI;
            set
            {
                if (SessionData.Preference.ShowInboxUI != value)
                {
                    SessionData.Preference.ShowInboxUI = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.ShowInboxUI, value);
                    CommandAction.Execute("UpdateShowInboxUI");
                }
            }
        }

        public bool EnableNotificationSound
        {
            get => SessionData.Preference.EnableNotificationSound;
            set
            {
                if (SessionData.Preference.EnableNotificationSound != value)
                {
                    SessionData.Preference.EnableNotificationSound = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableNotificationSound, value);
                }
            }
        }

        public bool EnableVideoCodecH265
        {
            get => SessionData.BaseSetting.ClientFlagsObj.EnableVideoCodecH265;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.EnableVideoCodecH265 != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.EnableVideoCodecH265 = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableVideoCodecH265, value);
                }
            }
        }

        /// <summary>
        /// Holds one of the ids from FPSOption (0, 1, 2, and 3 or 10 when the team features allow
        /// them).
        /// </summary>
        public int PerformanceOptFPS
        {
            get => SessionData.BaseSetting.ClientFlagsObj.PerformanceOptFPS;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.PerformanceOptFPS != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.PerformanceOptFPS = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceOptFps, value);
                }
            }
        }

        /// <summary>
        /// Holds one of the ids from PerformanceQualityOption; that list shows them in the order 1,
        /// 0, 2.
        /// </summary>
        public int PerformanceProfile
        {
            get => SessionData.BaseSetting.ClientFlagsObj.PerformanceProfile;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.PerformanceProfile != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.PerformanceProfile = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceProfile, value);
                }
            }
        }

        public bool SessionRecordingAutoStart
        {
            get => SessionData.Preference.SessionRecordingInformation.AutoStart;
            set
            {
                if (SessionData.Preference.SessionRecordingInformation.AutoStart != value)
                {
                    SessionData.Preference.SessionRecordingInformation.AutoStart = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.SessionRecordingAutoStart, value);
                }
            }
        }

        /// <summary>
        /// Unlike its neighbours, this setter has no equality check. It saves on every assignment
        /// and passes only the option id to SaveOption.
        /// </summary>
        public string SessionRecordingPath
        {
            get => SessionData.Preference.SessionRecordingInformation.Path;
            set
            {
                SessionData.Preference.SessionRecordingInformation.Path = value;
                SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.SessionRecordingFilePath);
            }
        }

        /// <summary>
        /// A negative size is kept in memory as given but saved as 0. For example, assigning -5
        /// leaves MaxSize at -5 while 0 is written out.
        /// </summary>
        public int SessionRecordingMaxFileSize
        {
            get => SessionData.Preference.SessionRecordingInformation.MaxSize;
            set
            {
                if (SessionData.Preference.SessionRecordingInformation.MaxSize != value)
                {
                    SessionData.Preference.SessionRecordingInformation.MaxSize = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.SessionRecordingMaxSize, value < 0 ? 0 : value);
                }
            }
        }

        /// <summary>
        /// True means the recording information's VP9 flag is set; false clears it.
        /// </summary>
        public bool SessionRecordingCodec
        {
            get => SessionData.Preference.SessionRecordingInformation.VP9;
            set
            {
                if (SessionData.Preference.SessionRecordingInformation.VP9 != value)
                {
                    SessionData.Preference.SessionRecordingInformation.VP9 = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.SessionRecordingCodec, value);
                }
            }
        }

        public string DevRedirectionBtnText
        {
            get => _devRedirectionBtnText;
            set => SetProperty(ref _devRedirectionBtnText, value);
        }
        public bool DevRedirectionBtnEnable
        {
            get => _isDevRedirectionBtnEnable;
            set => SetProperty(ref _isDevRedirectionBtnEnable, value);
        }
        /// <summary>
        /// Runs once the driver state is known. It stores the state, re-enables the button and
        /// hides the loading animation. An installed driver selects the uninstall caption; a
        /// missing one selects the install caption.
        /// </summary>
        public void UpdateDeviceRedirectionButtonUI(bool installed)
        {
            _isUsbStubInstalled = installed;
            DevRedirectionBtnEnable = true;
            _vm.IsShowControl = false;
            if (installed)
                DevRedirectionBtnText = Properties.Resources.IDS_USB_REDIRECTOR_SETUP_UNINST;
            else
                DevRedirectionBtnText = Properties.Resources.IDS_USB_REDIRECTOR_SETUP_INST;
        }

        /// <summary>
        /// Unlike most preference setters here, it raises its own change notification after saving,
        /// so every binding to it refreshes.
        /// </summary>
        public bool ShowDiagnosticTool
        {
            get => SessionData.Preference.ShowDiagnosticTool;
            set
            {
                if (SessionData.Preference.ShowDiagnosticTool != value)
                {
                    SessionData.Preference.ShowDiagnosticTool = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.ShowDiagnosticTool, value);
                    OnPropertyChanged("ShowDiagnosticTool");
                }
            }
        }

        public string LoginAccount => SessionData.BaseSetting.LoginInformation.Account;
        public string SingleTeam
        {
            get => _singleTeam;
            set => SetProperty(ref _singleTeam, value);
        }

        public ObservableCollection<ComboBoxItem> TeamsOption
        {
            get => _teams;
            set => SetProperty(ref _teams, value);
        }

        /// <summary>
        /// Index into _teamlist, which is also the id of the chosen ComboBoxItem. A valid index
        /// shows that team's StbTeamPlan; an empty list or an index at or past the end shows "--".
        /// With three teams, 1 shows the second team's plan and 3 shows "--".
        /// </summary>
        public int TeamOptionId
        {
            get => _teamOptionId;
            set
            {
                SetProperty(ref _teamOptionId, value);
                if (_teamlist.Count > 0 && _teamOptionId < _teamlist.Count)
                {
                    TeamPlan = _teamlist[_teamOptionId].StbTeamPlan;
                }
                else
                {
                    TeamPlan = "--";
                }
            }
        }

        /// <summary>
        /// Init Team ComboBox
        /// </summary>
        public void InitAccountComboBoxOption(Action onReady = null)
        {
            // The callback is stored before the request, so it is in place when
            // UpdateAccountTeamComboBox receives the list. With no region known, no request is
            // made and the callback waits for a later call.
            _onAccountComboBoxOptionReady = onReady;
            if (!string.IsNullOrEmpty(Region))
                CommandAction.Execute("GetTeamList");
        }

        /// <summary>
        /// Clears _teams and refills it from the new list, so calling this again does not repeat
        /// entries. SingleTeam ends up holding the last team's name.
        /// </summary>
        public void UpdateAccountTeamComboBox(List<ApiResultTeamInfo> teamlist)
        {
            // Keeps the raw list so that later index lookups in TeamOptionId, GetSwitchTeam and
            // IsTeamExpired follow the same order as the combo items.
            _teamlist = teamlist;
            _teams.Clear();
            // Reset so the match search in the loop starts from not found.
            CurrentTeamIdx = -1;
            // Refreshes the saved account team ids that CheckSameTeamID compares each entry
            // against.
            SessionData.GetAccountTeam(ref _stbTeam, ref _sosTeam, ref _staTeam, true, string.Empty);
            // index becomes each item's id and position. def keeps the last team flagged Default,
            // or 0 when no team is flagged.
            int index = 0, def = 0;
            foreach (var i in _teamlist)
            {
                string name = i.PackTeamNameString(true);
                SingleTeam = name;
                _teams.Add(new ComboBoxItem(index, name));
                // A team marked Default only becomes the selection when none of the teams
                // matches the saved account team. The fallback runs after the loop.
                if (i.Default) def = index;
                // When more than one team matches, the later one wins because CurrentTeamIdx is
                // overwritten.
                if (i.CheckSameTeamID(ref _stbTeam, ref _sosTeam, ref _staTeam))
                    CurrentTeamIdx = index;
                ++index;
            }
            // For example, with teams A, B (Default) and C and the saved team matching C,
            // CurrentTeamIdx is 2. With no match it falls back to 1. With an empty list it becomes
            // 0, and TeamPlan then shows "--".
            if (CurrentTeamIdx < 0)
                CurrentTeamIdx = def;
            // Assigning TeamOptionId also refreshes TeamPlan for the chosen team.
            TeamOptionId = CurrentTeamIdx;
            // The callback is cleared before it runs, so it fires once per request. A callback
            // that calls InitAccountComboBoxOption again can then store a new callback without it
            // being wiped afterwards.
            var cb = _onAccountComboBoxOptionReady;
            _onAccountComboBoxOptionReady = null;
            cb?.Invoke();
        }

        /// <summary>
        /// Copies the selected team's three ids and auth method into the caller's variables. When
        /// the list is empty or the selection is past its end, the variables keep whatever the
        /// caller passed in.
        /// </summary>
        public void GetSwitchTeam(ref int stbTeam, ref int sosTeam, ref int staTeam, ref int authMethod)
        {
            if (_teamlist.Count > 0 && TeamOptionId < _teamlist.Count)
            {
                var team = _teamlist[TeamOptionId];
                stbTeam = team.StbTeamId;
                sosTeam = team.SosTeamId;
                staTeam = team.StaTeamId;
                authMethod = team.AuthMethod;
            }
        }

        /// <summary>
        /// Returns true when the list is empty or the current selection is past its end. Otherwise
        /// it asks the team at idx, which need not be the selected team.
        /// </summary>
        public bool IsTeamExpired(int idx)
        {
            if (_teamlist.Count <= 0 || TeamOptionId >= _teamlist.Count)
                return true;
            return _teamlist[idx].IsExpired();
        }

        /// <summary>
        /// Index of the team matching the saved account, or of the default team when none matches.
        /// Set by UpdateAccountTeamComboBox before TeamOptionId.
        /// </summary>
        public int CurrentTeamIdx = -1;

        private string _teamPlan = "--";
        public string TeamPlan
        {
            get => _teamPlan;
            set => SetProperty(ref _teamPlan, value);
        }

        private string _proxyTmpServer = string.Empty;
        private string _proxyTmpPort = string.Empty;
        private string _proxyTmpAccount = string.Empty;
        private string _proxyTmpPwd = string.Empty;

        /// <summary>
        /// Reloads the live settings, then copies each one into its ProxyTmp value so the edit
        /// fields start from what is stored and ProxyChanged reads false straight after loading.
        /// </summary>
        public void LoadProxyConfig()
        {
            if (_proxySetting != null)
            {
                _proxySetting.LoadProxyConfig();
                ProxyTmpMode = ProxyMode;
                ProxyTmpServer = ProxyServer;
                ProxyTmpPort = ProxyServerPort;
                ProxyTmpAccount = ProxyAccount;
                ProxyTmpPwd = ProxyPwd;
            }
        }
        /// <summary>
        /// Compares each staged value with the live one. Every ProxyTmp setter raises this
        /// property's notification, so bindings to it update as soon as any staged field is edited.
        /// </summary>
        public bool ProxyChanged
        {
            get
            {
                return ProxyTmpMode != ProxyMode
                    || ProxyServer != ProxyTmpServer
                    || ProxyServerPort != ProxyTmpPort
                    || ProxyAccount != ProxyTmpAccount
                    || ProxyPwd != ProxyTmpPwd;
            }
        }
        public int ProxyTmpMode
        {
            get => _proxyTmpMode;
            set { SetProperty(ref _proxyTmpMode, value); OnPropertyChanged("ProxyChanged"); }
        }
        public string ProxyTmpServer
        {
            get => _proxyTmpServer;
            set { SetProperty(ref _proxyTmpServer, value); OnPropertyChanged("ProxyChanged"); }
        }
        public string ProxyTmpPort
        {
            get => _proxyTmpPort;
            set { SetProperty(ref _proxyTmpPort, value); OnPropertyChanged("ProxyChanged"); }
        }
        public string ProxyTmpAccount
        {
            get => _proxyTmpAccount;
            set { SetProperty(ref _proxyTmpAccount, value); OnPropertyChanged("ProxyChanged"); }
        }
        public string ProxyTmpPwd
        {
            get => _proxyTmpPwd;
            set { SetProperty(ref _proxyTmpPwd, value); OnPropertyChanged("ProxyChanged"); }
        }

        public int ProxyMode
        {
            get => (int)_proxySetting.Type;
            set => _proxySetting.SetProxyMode(value);
        }

        public string ProxyServer
        {
            get => _proxySetting.GetServer();
            set => _proxySetting.SetProxyServer(value);
        }

        private string _serverPort = string.Empty;

        /// <summary>
        /// When the setting holds port 0, the getter returns the last text kept in _serverPort
        /// instead of "0". The setter keeps the raw text and applies the parsed number, and
        /// TryParse leaves 0 for text that is not a valid ushort. For example, "8080" applies port
        /// 8080, while "abc" or "70000" applies 0 and the getter still returns the typed text.
        /// </summary>
        public string ProxyServerPort
        {
            get
            {
                int port = _proxySetting.GetPort();
                if (port != 0)
                {
                    _serverPort = Convert.ToString(port);
                };
                return _serverPort;
            }
            set
            {
                SetProperty(ref _serverPort, value);
                ushort.TryParse(value, out ushort set_port);
                _proxySetting.SetProxyServerPort(set_port);
            }
        }

        public string ProxyAccount
        {
            get => _proxySetting.GetProxyUser();
            set => _proxySetting.SetUserName(value);
        }

        public string ProxyPwd
        {
            get => _proxySetting.GetProxyPwd();
            set => _proxySetting.SetUserPwd(value);
        }

        public async Task SaveProxySetting()
        {
            // The staged values go into the live setting first, because the Save calls below read
            // them back through the live properties.
            ProxyMode = ProxyTmpMode;
            ProxyServer = ProxyTmpServer;
            ProxyServerPort = ProxyTmpPort;
            ProxyAccount = ProxyTmpAccount;
            ProxyPwd = ProxyTmpPwd;
            _proxySetting.SaveProxyMode(ProxyMode);
            // The port is parsed again from the text, so the same fallback to 0 for unparsable
            // text applies to what is saved.
            ushort.TryParse(ProxyServerPort, out ushort port);
            _proxySetting.SaveProxyServer(ProxyServer, port);
            _proxySetting.SaveUserName(ProxyAccount);
            _proxySetting.SaveUserPwd(ProxyPwd);
            // The first pause comes before ProxyChanged is raised again, after the staged and live
            // values have been brought in line.
            await Task.Delay(500);
            OnPropertyChanged("ProxyChanged");
            // The second pause comes before the cloud manager is reinitialized. No
            // reinitialization happens when BackgroundTask is not a DashboardTask.
            await Task.Delay(500);
            (BackgroundTask as DashboardTask)?.ReinitCloudManagerAndInformV3();
        }

        /// <summary>
        /// The region suffix appears only when Region is non-empty, and a stored "us" is shown as
        /// Global. With no region, the format still adds the space before the empty suffix, so the
        /// text ends in a trailing space.
        /// </summary>
        public string AppVersion => string.Format("Version {0} {1}", SessionData.BaseSetting.AppInformation.Version,
            string.IsNullOrEmpty(Region) ? string.Empty
            : string.Format("({0}: {1})", Properties.Resources.IDS_TEAMINFO_REGION, Region));

        /// <summary>
        /// Returns an empty string when there is no login information. The code "us", in any letter
        /// case, is shown as Global; other codes are returned as stored. InitAccountComboBoxOption
        /// relies on an empty result to skip the team request.
        /// </summary>
        public string Region
        {
            get
            {
                string region = string.Empty;
                TabCommonSession data = this;
                if (data != null && data.SessionData.BaseSetting.LoginInformation != null)
                    region = data.SessionData.BaseSetting.LoginInformation.Region;
                if (region.ToLower() == "us")
                    region = "Global";
                return region;
            }
        }

        /// <summary>
        /// Set from the registry by InitCloudServerMenu and compared with ComboBoxItem.id. The
        /// property raises no change notification.
        /// </summary>
        public int CloudServerOptionId { get; set; } = 0;

        /// <summary>
        /// The preference has three states. A negative value means never set, and then the policy's
        /// FeatureControl.Quic decides, or false when there is no policy. Zero or above is the
        /// user's choice, and above 0 means on. The setter writes when the choice differs or the
        /// preference is still unset, so the first explicit choice is saved even if it equals the
        /// policy default. For example, preference -1 with policy true reads true, and setting true
        /// stores 1.
        /// </summary>
        public bool EnableQuic
        {
            get
            {
                if (SessionData.Preference.EnableQuic >= 0)
                    return SessionData.Preference.EnableQuic > 0;
                var v = SessionData.PolicySrc?.FeatureControl.Quic ?? false;
                return v;
            }
            set
            {
                if ((SessionData.Preference.EnableQuic > 0) != value || SessionData.Preference.EnableQuic < 0)
                {
                    SessionData.Preference.EnableQuic = value ? 1 : 0;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableQuic, SessionData.Preference.EnableQuic);
                }
            }
        }

        /// <summary>
        /// Same three-state rule as EnableQuic, using EnableSosQuic and the policy's QuicSos flag.
        /// </summary>
        public bool EnableSosQuic
        {
            get
            {
                if (SessionData.Preference.EnableSosQuic >= 0)
                    return SessionData.Preference.EnableSosQuic > 0;
                var v = SessionData.PolicySrc?.FeatureControl.QuicSos ?? false;
                return v;
            }
            set
            {
                if ((SessionData.Preference.EnableSosQuic > 0) != value || SessionData.Preference.EnableSosQuic < 0)
                {
                    SessionData.Preference.EnableSosQuic = value ? 1 : 0;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableSosQuic, SessionData.Preference.EnableSosQuic);
                }
            }
        }

        /// <summary>
        /// All four are false when logged off. Otherwise the team features for TeamTypeCode.Max
        /// decide, with the second argument false for IsQuicVisible and true for IsQuicSosVisible.
        /// The grid shows if either row is visible, and the splitter only when both are.
        /// </summary>
        public bool IsQuicGridVisible => (IsLoggedOn) ? (IsQuicVisible || IsQuicSosVisible) : false;
        public bool IsQuicVisible => IsLoggedOn ? SessionData.TeamFeaturesInfo.IsSupportQUIC(TeamTypeCode.Max, false) : false;
        public bool IsQuicSosVisible => IsLoggedOn ? SessionData.TeamFeaturesInfo.IsSupportQUIC(TeamTypeCode.Max, true) : false;
        public bool IsQuicSplitterVisible => IsQuicVisible && IsQuicSosVisible;
        /// <summary>
        /// Reads CloudServerID from the current user's registry key, using 0 when it is absent. It
        /// then rebuilds the fixed list and selects the saved id. Clear keeps repeated calls from
        /// duplicating entries. A saved id that is not in the list is still assigned as is.
        /// </summary>
        public void InitCloudServerMenu()
        {
            int selecteCloudServerId = 0;
            using (var registry = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                selecteCloudServerId = registry.GetDWordValue("CloudServerID", 0);
            }

            CloudServerOption.Clear();
            CloudServerOption.Add(new ComboBoxItem(0, "FQDN"));
            CloudServerOption.Add(new ComboBoxItem(0xf1, "0xF1 - BE-QA"));
            CloudServerOption.Add(new ComboBoxItem(0xf4, "0xF4 - Internal"));
            CloudServerOptionId = selecteCloudServerId;
        }
        /// <summary>
        /// Turning it on reapplies the current session type through its own setter. The getter
        /// derives the type from the two flags, and with the field now true, a type of 3 turns both
        /// flags on. Turning it off assigns 0, which falls into the default case: both flags are
        /// cleared and 3 is stored. So after off then on, both flags end up true.
        /// </summary>
        public bool EnablePerformanceOptionLegacyMode
        {
            get => _enablePerformanceOptionLegacyMode;
            set
            {
                if (value != _enablePerformanceOptionLegacyMode)
                {
                    SetProperty(ref _enablePerformanceOptionLegacyMode, value);
                    if (value)
                    {
                        PerformanceOptLegacyModeSessionType = PerformanceOptLegacyModeSessionType;
                    }
                    else
                    {
                        PerformanceOptLegacyModeSessionType = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Maps to the PerformanceOptionAASwMode client flag; PerformanceOptLegacyModeSessionType
        /// sets it through this setter.
        /// </summary>
        public bool PerformanceOptionLegacyMode
        {
            get => SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwMode;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwMode != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwMode = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceOptAASwMode, value);
                }
            }
        }

        /// <summary>
        /// Maps to the PerformanceOptionAASwModeSos client flag, the second half of the session
        /// type pair.
        /// </summary>
        public bool PerformanceOptionLegacyModeSOS
        {
            get => SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwModeSos;
            set
            {
                if (SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwModeSos != value)
                {
                    SessionData.BaseSetting.ClientFlagsObj.PerformanceOptionAASwModeSos = value;
                    SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceOptAASwModeSos, value);
                }
            }
        }

        /// <summary>
        /// Last session type chosen or derived; it starts at 3 and is returned as is when both
        /// flags are off.
        /// </summary>
        private int _performanceOptLegacyModeSessionType = 3;

        public int PerformanceOptLegacyModeSessionType
        {
            // Derives the type from the two flags: both on gives 3, only
            // PerformanceOptionLegacyMode gives 1, and only PerformanceOptionLegacyModeSOS gives
            // 2. With both off no branch runs and the stored value is returned, which is 3 after
            // the setter's default case.
            get
            {
                if (this.PerformanceOptionLegacyMode && this.PerformanceOptionLegacyModeSOS)
                {
                    _performanceOptLegacyModeSessionType = 3;
                }
                else
                if (this.PerformanceOptionLegacyMode && !this.PerformanceOptionLegacyModeSOS)
                {
                    _performanceOptLegacyModeSessionType = 1;
                }
                else
                if (!this.PerformanceOptionLegacyMode && this.PerformanceOptionLegacyModeSOS)
                {
                    _performanceOptLegacyModeSessionType = 2;
                }
                return _performanceOptLegacyModeSessionType;
            }
            set
            {
                // Values 1 and 2 set exactly one flag. Value 3 sets both flags to match
                // _enablePerformanceOptionLegacyMode. Any other value clears both and stores 3.
                // These values match the ids in EnableLegacyModeOption; its id 0 lands in the
                // default case. For example, 2 makes PerformanceOptionLegacyMode false and
                // PerformanceOptionLegacyModeSOS true.
                switch (value)
                {
                    case 1:
                        this.PerformanceOptionLegacyMode = true;
                        this.PerformanceOptionLegacyModeSOS = false;
                        SetProperty(ref _performanceOptLegacyModeSessionType, value);
                        break;
                    case 2:
                        this.PerformanceOptionLegacyMode = false;
                        this.PerformanceOptionLegacyModeSOS = true;
                        SetProperty(ref _performanceOptLegacyModeSessionType, value);
                        break;
                    case 3:
                        if (_enablePerformanceOptionLegacyMode)
                        {
                            this.PerformanceOptionLegacyMode = true;
                            this.PerformanceOptionLegacyModeSOS = true;
                        }
                        else
                        {
                            this.PerformanceOptionLegacyMode = false;
                            this.PerformanceOptionLegacyModeSOS = false;
                        }
                        SetProperty(ref _performanceOptLegacyModeSessionType, value);
                        break;
                    default:
                        this.PerformanceOptionLegacyMode = false;
                        this.PerformanceOptionLegacyModeSOS = false;
                        SetProperty(ref _performanceOptLegacyModeSessionType, 3);
                        break;
                }
            }
        }

        public int DisplayMethod
        {
            get
            {
                // Folds the stored DisplayMethod and VideoDataFormat into one index from 0 to 3,
                // the same ids PlayerOption lists. Stored 0 with format 1 gives 1, stored 0 with
                // any other format gives 0, stored 2 gives 2, and stored 1 gives 3. Any other
                // stored value reads as 0.
                int val = 0;
                switch (SessionData.Preference.DisplayMethod)
                {
                    case 0:
                        if (SessionData.Preference.VideoDataFormat == 1)
                            val = 1;
                        else
                            val = 0;
                        break;
                    case 2:
                        val = 2;
                        break;
                    case 1:
                        val = 3;
                        break;
                }
                return val;
            }
            set
            {
                // The inverse mapping: for example, index 2 stores DisplayMethod 2 and
                // VideoDataFormat 1. Because index 2 always writes format 1, a stored
                // DisplayMethod 2 with format 0 reads as 2 but has format 1 once written back.
                switch (value)
                {
                    case 0:
                        SessionData.Preference.DisplayMethod = 0;
                        SessionData.Preference.VideoDataFormat = 0;
                        break;
                    case 1:
                        SessionData.Preference.DisplayMethod = 0;
                        SessionData.Preference.VideoDataFormat = 1;
                        break;
                    case 2:
                        SessionData.Preference.DisplayMethod = 2;
                        SessionData.Preference.VideoDataFormat = 1;
                        break;
                    case 3:
                        SessionData.Preference.DisplayMethod = 1;
                        SessionData.Preference.VideoDataFormat = 0;
                        break;
                }
                // Both options are saved with the stored DisplayMethod and VideoDataFormat values.
                // Indexes outside 0 to 3 change nothing in memory, and the current values are
                // saved again.
                SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.DisplayMethod, SessionData.Preference.DisplayMethod);
                SessionData.Preference.SaveOption(SessionPreference.PreferenceOptionId.VideoDataFormat, SessionData.Preference.VideoDataFormat);
            }
        }

        /// <summary>
        /// Read-only view of the stored format, which DisplayMethod changes as a side effect; no
        /// notification is raised for it here.
        /// </summary>
        public int VideoDataFormat=>SessionData.Preference.VideoDataFormat;

        private ObservableCollection<ComboBoxItem> _keyboardmappingoption = new ObservableCollection<ComboBoxItem>();

        private ObservableCollection<ComboBoxItem> _printscreenoption = new ObservableCollection<ComboBoxItem>();

        private ObservableCollection<ComboBoxItem> _fpsOption = new ObservableCollection<ComboBoxItem>();

        public ObservableCollection<ComboBoxItem> FPSOption => _fpsOption;

        private ObservableCollection<ComboBoxItem> _performanceQualityOption = new ObservableCollection<ComboBoxItem>();

        public ObservableCollection<ComboBoxItem> PerformanceQualityOption => _performanceQualityOption;

        /// <summary>
        /// Appends without clearing, so each call adds another copy of every entry. The keyboard
        /// ids are inverted here, with 1 for the default mapping and 0 for the alternative, to
        /// match KeyboardMapping2.
        /// </summary>
        public void InitConnectComboBoxOption()
        {
            _keyboardmappingoption.Add(new ComboBoxItem(1, solmetix.Properties.Resources.IDS_TOOLBAR_KEYBOARD_MAPPING_DEFAULT));
            _keyboardmappingoption.Add(new ComboBoxItem(0, solmetix.Properties.Resources.IDS_TOOLBAR_KEYBOARD_MAPPING_ALTERNATIVE));
            _printscreenoption.Add(new ComboBoxItem(0, solmetix.Properties.Resources.IDS_DLG_OPT_GEN_COMBO_PRINT_SCREEN_ASK_EVERY_TIME));
            _printscreenoption.Add(new ComboBoxItem(1, solmetix.Properties.Resources.IDS_DLG_OPT_GEN_COMBO_PRINT_SCREEN_ON_LOCAL));
            _printscreenoption.Add(new ComboBoxItem(2, solmetix.Properties.Resources.IDS_DLG_OPT_GEN_COMBO_PRINT_SCREEN_ON_REMOTE));
        }

        /// <summary>
        /// Builds the FPS list from fastest to slowest. Id 10 is added only if the turbo check
        /// passes for either the standard or the SOS team features, and id 3 only if the ultra-high
        /// check passes for either. Ids 2, 1 and 0 are always added. Without SessionData or its
        /// team features, only 2, 1 and 0 appear. Both lists are appended to without clearing.
        /// </summary>
        public void InitAdvancedComboBoxOption()
        {
            var standardIsEnableShowUltraHighFps = false;
            var sosIsEnableShowUltraHighFps = false;
            var standardIsEnableShowTurboFps = false;
            var sosIsEnableShowTurboFps = false;

            if (SessionData != null && SessionData.TeamFeaturesInfo != null)
            {
                standardIsEnableShowUltraHighFps = SessionData.TeamFeaturesInfo.IsShowUltraHighFps(TeamTypeCode.Max, false);
                sosIsEnableShowUltraHighFps = SessionData.TeamFeaturesInfo.IsShowUltraHighFps(TeamTypeCode.Max, true);

                standardIsEnableShowTurboFps = SessionData.TeamFeaturesInfo.IsShowTurboFps(TeamTypeCode.Max, false);
                sosIsEnableShowTurboFps = SessionData.TeamFeaturesInfo.IsShowTurboFps(TeamTypeCode.Max, true);
            }

            if (standardIsEnableShowTurboFps || sosIsEnableShowTurboFps)
            {
                _fpsOption.Add(new ComboBoxItem(10, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_WARP));
            }

            if (standardIsEnableShowUltraHighFps || sosIsEnableShowUltraHighFps)
            {
                _fpsOption.Add(new ComboBoxItem(3, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_ULTRAHIGH));
            }

            _fpsOption.Add(new ComboBoxItem(2, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_HIGH));
            _fpsOption.Add(new ComboBoxItem(1, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_MID));
            _fpsOption.Add(new ComboBoxItem(0, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_LOW));

            _performanceQualityOption.Add(new ComboBoxItem(1, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_QUALITY));
            _performanceQualityOption.Add(new ComboBoxItem(0, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_ORIGINAL));
            _performanceQualityOption.Add(new ComboBoxItem(2, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_SPEED));
        }

        /// <summary>
        /// True when bit 0 is set in either the standard or the SOS video profile for
        /// TeamTypeCode.Max; missing team features count as profile 0. For example, profiles 2 and
        /// 5 give 5 &amp; 1 = 1, so true; profiles 2 and 4 give false.
        /// </summary>
        public bool IsSupportVideoProfile()
        {
            var standardVideoProfile = SessionData.TeamFeaturesInfo?.GetVideoProfile(TeamTypeCode.Max, false) ?? 0;
            var sosVideoProfile = SessionData.TeamFeaturesInfo?.GetVideoProfile(TeamTypeCode.Max, true) ?? 0;
            if (((standardVideoProfile & 0x1) == 0x1) || ((sosVideoProfile & 0x1) == 0x1))
            {
                return true;
            }
            return false;
        }

        public string H265Support => _bSupportH265 ? (Properties.Resources.IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_H265) : (Properties.Resources.IDS_OPTIMIZATION_ADVANCED_ARCHITECHTURE_H265_NOT_SUPPORT);
        /// <summary>
        /// Returns resource names rather than display text, so a page's search map can hold it and
        /// UpdateSearchResult can look it up in every language.
        /// </summary>
        public string H265SupportForSearch => _bSupportH265 ? "IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_H265" : "IDS_OPTIMIZATION_ADVANCED_ARCHITECHTURE_H265_NOT_SUPPORT";

        //search
        private string _searchQuery;
        private object _selectedItem;
        private bool _isOpenSearchResults;

        /// <summary>
        /// One search hit: the page to show, the control that matched, and that control's text in
        /// the current UI language.
        /// </summary>
        public class SearchResultObj
        {
            public OptionPage optionPage { get; set; }
            public DependencyObject obj { get; set; }
            public string str { get; set; }
            public SearchResultObj(OptionPage optionPage, DependencyObject obj, string str)
            {
                this.optionPage = optionPage;
                this.obj = obj;
                this.str = str;
            }
        }
        /// <summary>
        /// Each map pairs a control on one page with a string. UpdateSearchResult passes that
        /// string to ResourceManager.GetString as a resource name, so entries whose string is not a
        /// resource name are skipped when searching.
        /// </summary>
        private Dictionary<DependencyObject, string> _optionGeneralString = new Dictionary<DependencyObject, string>();
        private Dictionary<DependencyObject, string> _optionConnectString = new Dictionary<DependencyObject, string>();
        private Dictionary<DependencyObject, string> _optionAdvancedString = new Dictionary<DependencyObject, string>();
        private Dictionary<DependencyObject, string> _optionProxyString = new Dictionary<DependencyObject, string>();
        private Dictionary<DependencyObject, string> _optionAccountString = new Dictionary<DependencyObject, string>();
        private Dictionary<DependencyObject, string> _optionOptimizationString = new Dictionary<DependencyObject, string>();
        /// <summary>
        /// Each assignment rebuilds the results straight away. The popup opens only when there is
        /// at least one match, which is why the search runs before IsOpenSearchResults reads Count.
        /// </summary>
        public string SearchQuery
        {
            get { return _searchQuery; }
            set
            {
                _searchQuery = value;
                OnPropertyChanged("SearchQuery");
                UpdateSearchResult();
                IsOpenSearchResults = (SearchResults.Count > 0) ? true : false;
            }
        }

        public object SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                _selectedItem = value;
                OnPropertyChanged("SelectedItem");
            }
        }

        private ObservableCollection<SearchResultObj> _searchResults = new ObservableCollection<SearchResultObj>();
        public ObservableCollection<SearchResultObj> SearchResults
        {
            get => _searchResults;
            set
            {
                _searchResults = value;
                OnPropertyChanged("SearchResults");
            }
        }
        public bool IsOpenSearchResults
        {
            get => _isOpenSearchResults;
            set
            {
                _isOpenSearchResults = value;
                OnPropertyChanged("IsOpenSearchResults");
            }
        }
        /// <summary>
        /// An empty or whitespace query swaps in a new empty collection, which raises the
        /// SearchResults notification. Any other query clears the existing collection and refills
        /// it in place. Matching is a case-insensitive substring test, with ToLower applied to both
        /// sides, so "sound" matches "Notification Sound".
        /// </summary>
        private void UpdateSearchResult()
        {
            if (string.IsNullOrWhiteSpace(_searchQuery))
            {
                SearchResults = new ObservableCollection<SearchResultObj>();
                return;
            }
            if (SearchResults == null)
                SearchResults = new ObservableCollection<SearchResultObj>();
            SearchResults.Clear();
            // Each label is matched against its English text and its text in the current UI
            // language, so a query typed in either language finds it. When the UI culture is
            // en-US, only one pass runs.
            string[] language = new string[] { "en-US", CultureInfo.CurrentUICulture.Name }.Distinct().ToArray();
            // GetString returns null for a name that is not among the resources, and the null
            // checks below skip such entries. When a culture lacks a string, the lookup falls back
            // to the neutral resources.
            var resourceManager = new System.Resources.ResourceManager(typeof(Properties.Resources));
            foreach (var local in language)
            {
                var culture = new CultureInfo(local);
                var stringtmp = string.Empty;

                foreach (var dictionary in _optionGeneralString)
                {
                    stringtmp = resourceManager.GetString(dictionary.Value, culture);
                    if (stringtmp != null && stringtmp.ToLower().Contains(_searchQuery.ToLower()))
                    {
                        // The shown text always comes from the current UI culture, even when the
                        // match was found in the English text.
                        SearchResults.Add(new SearchResultObj(OptionPage.OptionGeneral, dictionary.Key, resourceManager.GetString(dictionary.Value, CultureInfo.CurrentUICulture)));
                    }
                }
                foreach (var dictionary in _optionConnectString)
                {
                    stringtmp = resourceManager.GetString(dictionary.Value, culture);
                    if (stringtmp != null && stringtmp.ToLower().Contains(_searchQuery.ToLower()))
                    {
                        SearchResults.Add(new SearchResultObj(OptionPage.OptionConnect, dictionary.Key, resourceManager.GetString(dictionary.Value, CultureInfo.CurrentUICulture)));
                    }
                }
                foreach (var dictionary in _optionAdvancedString)
                {
                    stringtmp = resourceManager.GetString(dictionary.Value, culture);
                    if (stringtmp != null && stringtmp.ToLower().Contains(_searchQuery.ToLower()))
                    {
                        SearchResults.Add(new SearchResultObj(OptionPage.OptionAdvanced, dictionary.Key, resourceManager.GetString(dictionary.Value, CultureInfo.CurrentUICulture)));
                    }
                }
                foreach (var dictionary in _optionOptimizationString)
                {
                    stringtmp = resourceManager.GetString(dictionary.Value, culture);
                    if (stringtmp != null && stringtmp.ToLower().Contains(_searchQuery.ToLower()))
                    {
                        SearchResults.Add(new SearchResultObj(OptionPage.OptionOptimization, dictionary.Key, resourceManager.GetString(dictionary.Value, CultureInfo.CurrentUICulture)));
                    }
                }
            }
        }
        /// <summary>
        /// These setters let the view supply a page's map directly instead of using GetPageString's
        /// visual-tree walk. Each one replaces the page's map rather than merging into it.
        /// </summary>
        public Dictionary<DependencyObject, string> OptionGeneralString { set { _optionGeneralString = value; } }
        public Dictionary<DependencyObject, string> OptionConnectString { set { _optionConnectString = value; } }
        public Dictionary<DependencyObject, string> OptionAdvancedString { set { _optionAdvancedString = value; } }
        public Dictionary<DependencyObject, string> OptionOptimizationString { set { _optionOptimizationString = value; } }
        /// <summary>
        /// Replaces one page's map with the strings found under parent. Only elements already in
        /// the visual tree are found, so calling it before the page is rendered gives an empty or
        /// partial map. OptionAbout and any other value are ignored.
        /// </summary>
        public void GetPageString( OptionPage page,DependencyObject parent)
        {
            switch (page)
            {
                case OptionPage.OptionGeneral:
                    _optionGeneralString = GetAllControlsWithStrings(parent);
                    break;
                case OptionPage.OptionConnect:
                    _optionConnectString = GetAllControlsWithStrings(parent);
                    break;
                case OptionPage.OptionAdvanced:
                    _optionAdvancedString = GetAllControlsWithStrings(parent);
                    break;
                case OptionPage.OptionAccount:
                    _optionAccountString = GetAllControlsWithStrings(parent);
                    break;
                case OptionPage.OptionProxy:
                    _optionProxyString = GetAllControlsWithStrings(parent);
                    break;
                case OptionPage.OptionOptimization:
                    _optionOptimizationString = GetAllControlsWithStrings(parent);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Walks the visual tree depth first. TextBlock and TextBox give their Text, and
        /// RadioButton gives Content.ToString(); empty strings are skipped. It recurses into every
        /// child, including matched ones, so a TextBlock inside a radio button's content is
        /// collected as well.
        /// </summary>
        public Dictionary<DependencyObject, string> GetAllControlsWithStrings(DependencyObject parent)
        {
            var controlsWithStrings = new Dictionary<DependencyObject, string>();

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                // 检查是否是 TextBlock
                if (child is TextBlock textBlock)
                {
                    if (textBlock.Text != "")
                    {
                        controlsWithStrings[child] = textBlock.Text;
                    }
                }
                // 检查是否是 TextBox
                else if (child is TextBox textBox)
                {
                    if (textBox.Text != "")
                    {
                        controlsWithStrings[child] = textBox.Text;
                    }
                }
                else if (child is RadioButton radio)
                {
                    if (radio.Content.ToString() != "")
                    {
                        controlsWithStrings[child] = radio.Content.ToString();
                    }
                }
                // The child's subtree entries are merged with indexer assignment, which replaces
                // the value on a repeated key instead of throwing.
                foreach (var item in GetAllControlsWithStrings(child))
                {
                    controlsWithStrings[item.Key] = item.Value;
                }
            }

            return controlsWithStrings;
        }
        private ObservableCollection<ComboBoxItem> _playerOption = new ObservableCollection<ComboBoxItem>();
        public ObservableCollection<ComboBoxItem> PlayerOption => _playerOption;

        private ObservableCollection<ComboBoxItem> _enableLegacyModeOption = new ObservableCollection<ComboBoxItem>();
        public ObservableCollection<ComboBoxItem> EnableLegacyModeOption => _enableLegacyModeOption;
        /// <summary>
        /// Appends without clearing, like the other Init methods. The legacy mode ids 0 to 3 match
        /// PerformanceOptLegacyModeSessionType, and the renderer ids 0 to 3 match the index
        /// DisplayMethod returns.
        /// </summary>
        public void InitLegacyModeRenderOption()
        {
            _enableLegacyModeOption.Add(new ComboBoxItem(0, "None"));
            _enableLegacyModeOption.Add(new ComboBoxItem(1, "UnAttended"));
            _enableLegacyModeOption.Add(new ComboBoxItem(2, "Attended"));
            _enableLegacyModeOption.Add(new ComboBoxItem(3, "Both"));
            _playerOption.Add(new ComboBoxItem(0, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_ARGB));
            _playerOption.Add(new ComboBoxItem(1, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_YUYV));
            _playerOption.Add(new ComboBoxItem(2, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_RENDERING_SDL));
            _playerOption.Add(new ComboBoxItem(3, solmetix.Properties.Resources.IDS_OPTIONS_ADVANCED_COMBO_RENDERING_GDI));
        }
    /// <summary>
    /// Pages of the options window, used by SelectedPage, GetPageString and SearchResultObj.
    /// OptionAbout has no string map in GetPageString.
    /// </summary>
    public enum OptionPage
        {
            OptionGeneral,
            OptionConnect,
            OptionAdvanced,
            OptionProxy,
            OptionAccount,
            OptionOptimization,
            OptionAbout
        }
    }
}
