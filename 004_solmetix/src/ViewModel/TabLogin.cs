/*
 * Holds the state behind the login view: account, password and SSO fields, hint texts chosen by
 * device OS, error and warning display, and the gear and account menus. Derived values such as
 * IsConfirmEnabled and the Show* visibilities are computed on each read, so every setter that
 * feeds them raises their change notice. UI commands arrive through PreUICommandHandle, which
 * routes account switching, login and cancellation to a DashboardTask found as the background
 * task. ProcLogin runs the login on the thread pool: it reinitialises the cloud manager, waits on
 * infra probing, determines the region, then starts either SSO authentication or password
 * verification.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Iris;
using solmetix.Common;
using solmetix.Utilities;
using solmetix.Properties;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using common;
using System.Threading;
using System.Linq;
using System.Windows.Media.Imaging;
using System.Windows.Media;
using System.Collections.Generic;

namespace solmetix.ViewModel
{
    public class TabLogin : LoginViewBase, IThemeAware
    {
        /// <summary>
        /// This is the starting brush only; SetOSIcon replaces it with one built from
        /// ViewBackground each time OS is set.
        /// </summary>
        Brush _backgroundColor = new SolidColorBrush(Color.FromRgb(0x6, 0x32, 0x7f));

        string _errorMessage = string.Empty;

        string _resetEmailErrorMessage = string.Empty;

        /// <summary>
        /// There is one source per login attempt. ProcLogin disposes the previous source and
        /// creates a new one, and CancelLogin cancels whichever source is current.
        /// </summary>
        CancellationTokenSource _cancellationTokenSourceLogin;

        MessageType _messageType;

        bool _isChangePwdMode;

        BitmapImage _LoadingImg;

        bool _logonInProgress;

        bool _ssoInProgress;

        string _tips = string.Empty;

        string _resetEmail = string.Empty;

        string _emailTips = Resources.IDS_COMMON_EMAIL_HINT_P;

        bool _showUserAccount = true;

        string _userAccount = string.Empty;

        /// <summary>
        /// These are the initial hint texts. AccountTips and PasswordTips are overwritten by
        /// SetTips whenever OS is set, while EmailTips and SsoTips keep their values unless
        /// assigned directly.
        /// </summary>
        string _accountTips = StringSources.IDS_COMMON_EMAIL_HINT;

        string _password = string.Empty;

        string _passwordTips = Resources.IDS_OSCSETTING_PWD;

        string _ssoAccount = string.Empty;

        string _ssoTips = Resources.IDS_COMMON_EMAIL_HINT_SSO;

        ImageSource _osIcon;

        DEV_TYPE _os = DEV_TYPE.DEV_TYPE_WINDOWS;

        bool _isSaveCredential;

        bool _isAllowSaveCredential = true;

        bool _stayLoggedIn = true;

        /// <summary>
        /// All three default to -1. ProcLogin copies them onto the API handler only for password
        /// login, not for SSO.
        /// </summary>
        public int StbTeamId { get; set; } = -1;
        public int SosTeamId { get; set; } = -1;
        public int StaTeamId { get; set; } = -1;

        public TabLogin()
        {
            InitMenu();
        }

        public Action OnHideWindow { get; set; }
        public Action OnCloseWindow { get; set; }

        /// <summary>
        /// ProcLogin raises this with (true, true) before its background work. Password login
        /// raises it again with (true, false) on the UI thread; SSO login raises only the first
        /// call.
        /// </summary>
        public Action<bool, bool> OnLogging { get; set; }

        public Action<string> OnResetPwdFeedback { get; set; }

        public Action<string, string, CloudAuthMethod> OnFillInfo { get; set; }

        public Action<bool> OnStayLoggedInChanged { get; set; }

        public Action<bool> OnShowLoading { get; set; }

        public Action<UILoginMode> OnSwitchUI { get; set; }

        public Brush BackgroundColor
        {
            get
            {
                return _backgroundColor;
            }

            set
            {
                SetProperty(ref this._backgroundColor, value);
            }
        }

        public MessageType MsgType
        {
            get
            {
                return _messageType;
            }

            set
            {
                SetProperty(ref _messageType, value);
            }
        }

        public string ErrorMessage
        {
            get
            {
                return _errorMessage;
            }

            set
            {
                SetProperty(ref this._errorMessage, value);
                // ShowError and ShowWarning are computed from ErrorMessage, so their bindings are
                // refreshed here. MsgType's setter raises no such notice, so set MsgType before
                // ErrorMessage for the right one of the two to appear.
                OnPropertyChanged(nameof(ShowError));
                OnPropertyChanged("ShowWarning");
            }
        }
        /// <summary>
        /// Visible only when there is text and MsgType is Error. ShowWarning makes the same test
        /// for Warning, so at most one of the two is visible at a time.
        /// </summary>
        public Visibility ShowError
        {
            get
            {
                if (string.IsNullOrEmpty(ErrorMessage))
                {
                    return Visibility.Collapsed;
                }
                if (MsgType != MessageType.Error)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public Visibility ShowWarning
        {
            get
            {
                if (string.IsNullOrEmpty(ErrorMessage))
                {
                    return Visibility.Collapsed;
                }
                if (MsgType != MessageType.Warning)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }
        public string ResetEmailErrorMessage
        {
            get
            {
                return _resetEmailErrorMessage;
            }

            set
            {
                SetProperty(ref _resetEmailErrorMessage, value);
                // ShowResetEmailError depends only on whether this text is empty, so its binding
                // is refreshed here.
                OnPropertyChanged(nameof(ShowResetEmailError));
            }
        }
        public Visibility ShowResetEmailError
        {
            get
            {
                if (string.IsNullOrEmpty(ResetEmailErrorMessage))
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        public bool IsChangePwdMode
        {
            get
            {
                return _isChangePwdMode;
            }

            set
            {
                SetProperty(ref _isChangePwdMode, value);
            }
        }

        public BitmapImage LoadingImg
        {
            get
            {
                return _LoadingImg;
            }

            set
            {
                SetProperty(ref _LoadingImg, value);
            }
        }
        /// <summary>
        /// Sets the input rule for the confirm button, which is always off while a logon runs. A
        /// VNC device needs only a password; any other OS needs both account and password, or an
        /// SSO account alone. For example, UserAccount "a" with empty Password and SsoAccount gives
        /// false, and setting SsoAccount to "b" makes it true.
        /// </summary>
        public bool IsConfirmEnabled
        {
            get
            {
                if (LogonInProgress)
                {
                    return false;
                }
                if (OS == DEV_TYPE.DEV_TYPE_VNC)
                {
                    return !string.IsNullOrEmpty(Password);
                }
                else
                {
                    return (!string.IsNullOrEmpty(UserAccount) && !string.IsNullOrEmpty(Password)) || !string.IsNullOrEmpty(SsoAccount);
                }
            }
        }

        public bool LogonInProgress
        {
            get
            {
                return _logonInProgress;
            }

            set
            {
                // The change guard clears the error only on the transition to true, and it
                // re-raises IsConfirmEnabled only when the flag actually flips.
                if (value != _logonInProgress)
                {
                    SetProperty(ref _logonInProgress, value);

                    if (value)
                    {
                        ErrorMessage = string.Empty;
                    }
                    OnPropertyChanged(nameof(IsConfirmEnabled));
                }
            }
        }
        public bool SSOInProgress
        {
            get
            {
                return _ssoInProgress;
            }

            set
            {
                SetProperty(ref _ssoInProgress, value);
            }
        }

        public bool IsResetEmailConfirmEnabled
        {
            get
            {
                return ResetEmail != "";
            }
        }
        public string Tips
        {
            get
            {
                return _tips;
            }

            set
            {

                SetProperty(ref this._tips, value);
            }
        }
        public string ResetEmail
        {
            get
            {
                return _resetEmail;
            }

            set
            {
                SetProperty(ref _resetEmail, value);
                // The reset confirm button depends on this value, so its binding is refreshed on
                // every change.
                OnPropertyChanged(nameof(IsResetEmailConfirmEnabled));
            }
        }
        public string EmailTips
        {
            get
            {
                return _emailTips;
            }

            set
            {
                SetProperty(ref _emailTips, value);
            }
        }
        public bool ShowUserAccount
        {
            get
            {
                return _showUserAccount;
            }

            set
            {
                SetProperty(ref _showUserAccount, value);
            }
        }
        public string UserAccount
        {
            get
            {
                return _userAccount;
            }

            set
            {
                SetProperty(ref _userAccount, value);
                // UserAccount, Password and SsoAccount each re-raise IsConfirmEnabled, because it
                // is computed from all three.
                OnPropertyChanged(nameof(IsConfirmEnabled));
            }
        }
        public string AccountTips
        {
            get
            {
                return _accountTips;
            }

            set
            {
                SetProperty(ref _accountTips, value);
            }
        }
        public string Password
        {
            get
            {
                return _password;
            }

            set
            {
                SetProperty(ref _password, value);
                OnPropertyChanged(nameof(IsConfirmEnabled));
            }
        }
        public string PasswordTips
        {
            get
            {
                return _passwordTips;
            }

            set
            {
                SetProperty(ref _passwordTips, value);
            }
        }
        public string SsoAccount
        {
            get
            {
                return _ssoAccount;
            }

            set
            {
                SetProperty(ref _ssoAccount, value);
                OnPropertyChanged(nameof(IsConfirmEnabled));
            }
        }
        public string SsoTips
        {
            get
            {
                return _ssoTips;
            }
            set
            {
                SetProperty(ref _ssoTips, value);
            }
        }
        public DEV_TYPE OS
        {
            get
            {
                return _os;
            }
            set
            {
                // Changing OS also refreshes the icon, the background brush and all three hint
                // texts, in that order.
                SetProperty(ref _os, value);
                SetOSIcon();
                SetTips();
            }
        }
        public ImageSource OSIcon
        {
            get
            {
                return _osIcon;
            }

            set
            {

                SetProperty(ref this._osIcon, value);
            }
        }
        public bool IsSaveCredential
        {
            get
            {
                return _isSaveCredential;
            }

            set
            {
                SetProperty(ref _isSaveCredential, value);
            }
        }
        public bool IsAllowSaveCredential
        {
            get
            {
                return _isAllowSaveCredential;
            }

            set
            {
                // Turning the permission off first turns the saved-credential choice off, then
                // records the permission.
                if (!value)
                {
                    IsSaveCredential = false;
                }
                SetProperty(ref _isAllowSaveCredential, value);
            }
        }
        public bool StayLoggedIn
        {
            get
            {
                return _stayLoggedIn;
            }

            set
            {
                // The callback fires only on an actual change, so assigning the current value does
                // not notify the view.
                if (value != _stayLoggedIn)
                {
                    SetProperty(ref _stayLoggedIn, value);
                    OnStayLoggedInChanged?.Invoke(value);
                }
            }
        }
        public bool OnlyAdminPermitted { get; set; }
        public bool AutoFillLogin { get; set; }
        /// <summary>
        /// ProcLogin passes this to the API handler only on password login.
        /// </summary>
        public int AuthMethod { get; set; }
        public int LoginMode { get; set; }
        public bool ForceLoginWithDefaultSettingsNextTime { get; set; }
        public ObservableCollection<ToolMenuItem> ConfigMenuItems { get; private set; }
        public ObservableCollection<ToolMenuItem> AccountMenuItems { get; private set; }
        public Action OnThemeRefresh { get; set; }

        /// <summary>
        /// Warning takes the value 1 from its position after Error.
        /// </summary>
        public enum MessageType
        {
            Error = 0,
            Warning
        }

        /// <summary>
        /// Get error strings for login error code
        /// </summary>
        public void GetErrorString(int err, out string errMsg, out string errDetailMsg, bool isReboot = false, bool isSPID = false)
        {
            // Both outputs start empty, and any code other than 12, 17, 18 and 20 leaves them
            // empty. Only code 12 with isSPID fills the detail text. For example, err 18 with
            // isReboot true yields the reboot message and an empty detail.
            errMsg = "";
            errDetailMsg = "";
            switch (err)
            {
                case 12:
                    if (isSPID)
                    {
                        errMsg = Resources.IDS_OSCSETTING_ERR_SPID;
                        errDetailMsg = Resources.IDS_OSCSETTING_ERR_SPID_MORE;
                    }
                    else
                    {
                        errMsg = Resources.IDS_OSCSETTING_ERR;
                    }
                    break;
                case 17:
                    errMsg = Resources.IDS_OSCSETTING_ERR_ADMIN;
                    break;
                case 18:
                    if (isReboot)
                    {
                        errMsg = Resources.IDS_OSCSETTING_ERR_SOS_REBOOT;
                    }
                    else
                    {
                        errMsg = Resources.IDS_OSCSETTING_ERR_DISPNAME;
                    }
                    break;
                case 20:
                    errMsg = Resources.IDS_OSCSETTING_ERR_NULL_PWD;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Mac and Windows each get their own hint texts, and every other OS gets the generic set.
        /// OnlyAdminPermitted is read at this moment, so it must be set before OS for the admin
        /// line to be appended to the Windows description.
        /// </summary>
        void SetTips()
        {
            switch (OS)
            {
                case DEV_TYPE.DEV_TYPE_MAC:

                    AccountTips = Resources.IDS_OSCSETTING_ACCOUNT_MAC;
                    PasswordTips = Resources.IDS_OSCSETTING_PWD_MAC;
                    Tips = Resources.IDS_OSCSETTING_DESC_MAC;
                    break;
                case DEV_TYPE.DEV_TYPE_WINDOWS:
                    AccountTips = Resources.IDS_OSCSETTING_ACCOUNT_WIN;
                    PasswordTips = Resources.IDS_OSCSETTING_PWD_WIN;
                    Tips = Resources.IDS_OSCSETTING_DESC_WIN;
                    if (OnlyAdminPermitted)
                    {
                        Tips = Tips + "\n" + Resources.IDS_OSCSETTING_DESC_ADMIN;
                    }
                    break;
                default:
                    AccountTips = Resources.IDS_OSCSETTING_ACCOUNT;
                    PasswordTips = Resources.IDS_OSCSETTING_PWD;
                    Tips = Resources.IDS_OSCSETTING_DESC;
                    break;
            }
        }

        /// <summary>
        /// UpdateOSIcon(OS) runs first because ViewIcon and ViewBackground are read right after it.
        /// A resource that is not a DrawingImage leaves OSIcon null.
        /// </summary>
        void SetOSIcon()
        {
            UpdateOSIcon(OS);
            OSIcon = Application.Current.FindResource(ViewIcon) as DrawingImage;
            BackgroundColor = new SolidColorBrush(ViewBackground);
        }

        /// <summary>
        /// Returns true for SwitchAccount actions and for a Login that actually started; every
        /// other action returns false.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            bool isHandled = false;

            // Account menu items carry actions of the form SwitchAccount``account, so a prefix
            // test is used. The whole action string is handed to the dashboard on the thread pool,
            // and the action counts as handled even when no DashboardTask is present.
            if (Action.StartsWith("SwitchAccount"))
            {
                if (BackgroundTask is DashboardTask dt)
                {
                    Task.Run(() =>
                    {
                        dt.HandleLoginWithAccount(Action);
                    });
                }
                isHandled = true;
            }

            if (!isHandled)
            {

                switch (Action)
                {
                    case "Login":
                        isHandled = ProcLogin();
                        break;
                    // Cancels the current token and tells the dashboard, but leaves isHandled
                    // false, so the caller sees this command as not handled.
                    case "CancelLogin":
                        if (_cancellationTokenSourceLogin != null)
                        {
                            _cancellationTokenSourceLogin.Cancel();
                        }
                        if (this is ITabContentTask tab)
                        {
                            if (tab.BackgroundTask is DashboardTask dt)
                            {
                                dt.HandleCancellingLogin();
                            }
                        }
                        break;
                    default:
                        break;
                }
            }

            return isHandled;
        }

        /// <summary>
        /// The constructor calls this. Both collections are created only when null, and each call
        /// adds one more gear menu with the same children to ConfigMenuItems.
        /// </summary>
        public void InitMenu()
        {
            if (AccountMenuItems == null)
            {
                AccountMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            if (ConfigMenuItems == null)
            {
                ConfigMenuItems = new ObservableCollection<ToolMenuItem>();
            }

            // Children are added in display order: help and support, server connectivity, server
            // status, update check, a separator, debug log, feedback, a separator, options, a
            // separator, and about.
            IconMenuItem configMenu = new IconMenuItem(Resources.IDS_OPTIONS_MAIN, "icon_login_config");
            configMenu.ModelName = "Config";
            configMenu.AutomationId = "Config";
            configMenu.Width = 32;
            configMenu.Height = 32;
            configMenu.ImageMargin = new Thickness(0);
            configMenu.IconBackColor = "#FFFFFF";

            DrawIconAndText helpsupport = new DrawIconAndText(StringSources.IDS_MAIN_TITLE + " " + Resources.IDS_MENU_HELP_SUPPORT, "icon_home_help_support");
            helpsupport.Parent = this;
            helpsupport.IsCheckable = false;
            helpsupport.Width = 24;
            helpsupport.Height = 24;
            helpsupport.Action = "ShowBusinessSupport";
            helpsupport.IsDerivedIconVisible = Visibility.Visible;
            helpsupport.IsTextVisible = Visibility.Visible;
            helpsupport.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)helpsupport);

            DrawIconAndText checkServerStatus = new DrawIconAndText(Resources.IDS_MENU_HELP_CHK_SERVER_CONNECTIVITY, "icon_home_help_check_server_connectivity");
            checkServerStatus.Parent = this;
            checkServerStatus.IsCheckable = false;
            checkServerStatus.Width = 24;
            checkServerStatus.Height = 24;
            checkServerStatus.Action = "CheckServerConnectivity";
            checkServerStatus.IsDerivedIconVisible = Visibility.Visible;
            checkServerStatus.IsTextVisible = Visibility.Visible;
            checkServerStatus.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)checkServerStatus);

            DrawIconAndText checkServerConnectivity = new DrawIconAndText(Resources.IDS_MENU_HELP_CHK_SERVER_STATUS, "icon_home_help_check_server_status");
            checkServerConnectivity.Parent = this;
            checkServerConnectivity.IsCheckable = false;
            checkServerConnectivity.Width = 24;
            checkServerConnectivity.Height = 24;
            checkServerConnectivity.Action = "CheckServerStatus";
            checkServerConnectivity.IsDerivedIconVisible = Visibility.Visible;
            checkServerConnectivity.IsTextVisible = Visibility.Visible;
            checkServerConnectivity.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)checkServerConnectivity);

            DrawIconAndText checkForUpdate = new DrawIconAndText(Resources.IDS_MENU_FILE_CHECK_FOR_UPDATE, "icon_home_help_check_for_update");
            checkForUpdate.Parent = this;
            checkForUpdate.IsCheckable = false;
            checkForUpdate.Width = 24;
            checkForUpdate.Height = 24;
            checkForUpdate.Action = "CheckForUpdate";
            checkForUpdate.IsDerivedIconVisible = Visibility.Visible;
            checkForUpdate.IsTextVisible = Visibility.Visible;
            checkForUpdate.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)checkForUpdate);

            configMenu.Children.Add((ToolMenuItem)(new SplitMenuItem()));

            DrawIconAndText sendDebugLog = new DrawIconAndText(Resources.IDS_MENU_HELP_SENDLOG, "icon_home_help_send_debug_log");
            sendDebugLog.Parent = this;
            sendDebugLog.IsCheckable = false;
            sendDebugLog.Width = 24;
            sendDebugLog.Height = 24;
            sendDebugLog.Action = "ShowSendDebugLog";
            sendDebugLog.IsDerivedIconVisible = Visibility.Visible;
            sendDebugLog.IsTextVisible = Visibility.Visible;
            sendDebugLog.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)sendDebugLog);

            DrawIconAndText gearFeedback = new DrawIconAndText(Resources.IDS_MENU_HELP_FEEDBACK, "icon_home_help_feedback");
            gearFeedback.Parent = this;
            gearFeedback.IsCheckable = false;
            gearFeedback.Width = 24;
            gearFeedback.Height = 24;
            gearFeedback.AutomationId = "HomeGearFeedback";
            gearFeedback.Action = "GiveUsFeedback";
            gearFeedback.IsDerivedIconVisible = Visibility.Visible;
            gearFeedback.IsTextVisible = Visibility.Visible;
            gearFeedback.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)gearFeedback);

            configMenu.Children.Add((ToolMenuItem)(new SplitMenuItem()));

            DrawIconAndText gearOption = new DrawIconAndText(Resources.IDS_OPTIONS_MAIN, "icon_home_settings");
            gearOption.Parent = this;
            gearOption.IsCheckable = false;
            gearOption.Width = 24;
            gearOption.Height = 24;
            gearOption.AutomationId = "HomeGearSettings";
            gearOption.Action = "GotoOption";
            gearOption.IsDerivedIconVisible = Visibility.Visible;
            gearOption.IsTextVisible = Visibility.Visible;
            gearOption.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)gearOption);

            configMenu.Children.Add((ToolMenuItem)(new SplitMenuItem()));

            DrawIconAndText gearAbout = new DrawIconAndText(Resources.IDS_MENU_HELP_ABOUT, "icon_about");
            gearAbout.Parent = this;
            gearAbout.IsCheckable = false;
            gearAbout.Width = 24;
            gearAbout.Height = 24;
            gearAbout.AutomationId = "HomeGearAbout";
            gearAbout.Action = "GoToAboutPage";
            gearAbout.IsDerivedIconVisible = Visibility.Visible;
            gearAbout.IsTextVisible = Visibility.Visible;
            gearAbout.ReserveSpace4NonCheckable = false;
            configMenu.Children.Add((ToolMenuItem)gearAbout);

            ConfigMenuItems.Add((ToolMenuItem)configMenu);
        }
        /// <summary>
        /// Rebuilds the account menu from scratch. accounts must not be null, because its Count is
        /// read before any check. An empty list leaves AccountMenuItems empty, so no account menu
        /// is shown.
        /// </summary>
        public void ReloadAccounts(List<string> accounts)
        {
            AccountMenuItems.Clear();

            if (accounts.Count == 0)
            {
                return;
            }

            IconMenuItem secondLevelMenu = new IconMenuItem(Resources.IDS_TEAMINFO_ACCOUNT, "account_icon_b");
            secondLevelMenu.ModelName = "Account";
            secondLevelMenu.AutomationId = "Account";
            secondLevelMenu.Parent = this;
            secondLevelMenu.Width = 24;
            secondLevelMenu.Height = 24;
            secondLevelMenu.ImageMargin = new Thickness(0);
            secondLevelMenu.IconBackColor = Application.Current.Resources["String.Toolbar.Button.BackColor"] as string;
            AccountMenuItems.Add(secondLevelMenu);

            // After the add above, the collection holds exactly one item and accounts is
            // non-empty, so this branch always runs and item 0 is the new account menu.
            if (AccountMenuItems != null && AccountMenuItems.Count > 0 && accounts != null && accounts.Count > 0)
            {
                ToolMenuItem secondLevelMenu1 = AccountMenuItems[0];

                if (secondLevelMenu1.Children.Count > 0)
                {
                    secondLevelMenu1.Children.Clear();
                }

                DrawIconAndText accountGearMenuItem = null;
                // Walking the list backwards while inserting at index 0 keeps the original order.
                // For ["a","b"], "b" is inserted first and "a" is then placed before it, giving a,
                // b.
                foreach (string account in accounts.AsEnumerable().Reverse())
                {
                    // This action string is what the prefix test in PreUICommandHandle matches,
                    // and it is passed unchanged to HandleLoginWithAccount.
                    string action = $"SwitchAccount``{account}";
                    accountGearMenuItem = new DrawIconAndText(account, null);
                    accountGearMenuItem.Parent = secondLevelMenu1;
                    accountGearMenuItem.Action = action;
                    accountGearMenuItem.IsTextVisible = Visibility.Visible;
                    accountGearMenuItem.ReserveSpace4NonCheckable = false;
                    secondLevelMenu1.Children.Insert(0, (ToolMenuItem)accountGearMenuItem);
                }
            }
        }

        /// <summary>
        /// Login with input account and password
        /// </summary>
        private bool ProcLogin()
        {
            bool isHandled = false;

            bool isInputValid = false;
            // Input is valid in SSO mode with a non-empty SsoAccount, or in mode 0 with a
            // non-empty UserAccount. Any other LoginMode value is logged as an empty account and
            // nothing starts.
            if ((LoginMode == (int)UILoginMode.SSO && SsoAccount.Length > 0) ||
                (LoginMode == 0 && UserAccount.Length > 0))
            {
                isInputValid = true;
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "warning: empty account!");
            }

            if (isInputValid)
            {
                // Login starts only when this instance is an ITabContentTask whose background task
                // is a DashboardTask; otherwise false is returned and no callback is raised.
                if (this is ITabContentTask tab)
                {
                    if (tab.BackgroundTask is DashboardTask dt)
                    {
                        OnLogging?.Invoke(true, true);

                        if (_cancellationTokenSourceLogin != null)
                        {
                            _cancellationTokenSourceLogin.Dispose();
                        }
                        _cancellationTokenSourceLogin = new CancellationTokenSource();
                        CancellationToken loginToken = _cancellationTokenSourceLogin.Token;
                        // The work runs on the thread pool, so this method returns true as soon as
                        // the task is queued, not when login finishes.
                        Task.Run(async () =>
                        {
                            string region = "us";
                            CLogger.LOG_DEBUG(ModuleName, "determine region++");
                            dt.ReinitCloudManager();
                            // Waits through AsyncHelper.DoItIf with 10000, 2000 and a condition
                            // that holds once the dashboard no longer reports infra-gen probing. A
                            // server status of zero or less afterwards ends the attempt with an
                            // error shown on the login view.
                            await AsyncHelper.DoItIf(10000,
                                2000,
                                () => { return !dt.IsCloudInfraGenProbing(); },
                                () => { }
                                );
                            if (dt.GetCloudServerStatus() <= 0)
                            {
                                CLogger.LOG_ERR(ModuleName, "Login cancelled due to the failure of probing infra gen");
                                dt.ShowLogin(Resources.IDS_MSG_COMMON_FORCE_INFRA_GEN_ERROR, MessageType.Error);
                            }
                            else
                            {
                                string account = (LoginMode == (int)UILoginMode.SSO) ? SsoAccount : UserAccount;
                                region = dt.DetermineRegion(account);

                                CLogger.LOG_DEBUG(ModuleName, "determine region--");
                                // Cancellation is checked only here, after the region lookup. A
                                // CancelLogin that arrives later does not stop the SSO or verify
                                // call started below.
                                if (loginToken.IsCancellationRequested)
                                {
                                    CLogger.LOG_INFO(ModuleName, "login cancelled");
                                    return;
                                }

                                if (LoginMode == (int)UILoginMode.SSO)
                                {
                                    dt.APIHandler.Region = region;
                                    dt.DoSSOAuth(SsoAccount, region);
                                }
                                else
                                {
                                    AsyncHelper.RunInUIThread(() =>
                                    {
                                        OnLogging?.Invoke(true, false);
                                    });

                                    dt.APIHandler.StbNumber = StbTeamId;
                                    dt.APIHandler.SosNumber = SosTeamId;
                                    dt.APIHandler.SbaNumber = StaTeamId;
                                    dt.APIHandler.AuthMethod = AuthMethod;
                                    dt.APIHandler.Region = region;

                                    // The flag is read and then cleared, so forced default
                                    // settings apply to this one attempt only.
                                    bool forceLogin = ForceLoginWithDefaultSettingsNextTime;
                                    ForceLoginWithDefaultSettingsNextTime = false;

                                    dt.DoVerify(UserAccount, Password, "", false, region, $"https://{dt.CloudMgr.CloudSettings.CloudServerUrl}", forceLogin);
                                }
                            }
                        });
                        isHandled = true;
                    }
                }
            }
            return isHandled;
        }

        public void InvalidateMenuIcons()
        {
            // Only ConfigMenuItems is refreshed; AccountMenuItems is not in the array.
            ObservableCollection<ToolMenuItem>[] allMenuItems = new ObservableCollection<ToolMenuItem>[]
            {
                ConfigMenuItems
            };
            foreach (ObservableCollection<ToolMenuItem> menuItems in allMenuItems)
            {
                // Each collection is passed to the shared helper in common.Utilities.UIOperation.
                common.Utilities.UIOperation.InvalidateMenuIcons(menuItems);
            }
        }
    }
}
