/*
 * Backs dialogs that ask for a computer's account and password, a security code or a personal
 * code, with one view model per dialog kind, all built on the shared full-page dialog base.
 * OSCViewBase turns a DEV_TYPE plus the session type into an icon resource key and a background
 * colour. Each derived view model's OS setter runs that mapping, looks the key up in the
 * application resources and publishes OSIcon and BackgroundColor for binding. Computed properties
 * such as ShowError and IsConfirmEnabled keep no state of their own, so the setters they depend on
 * raise their change notifications by hand. HandleKey routes mapped keys to the base command but
 * holds back Return while confirmation is not allowed.
 */
namespace solmetix.ViewModel
{
    using System;
    using System.Collections.ObjectModel;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Media;
    using System.Windows.Media.Imaging;
    using solmetix.Iris;
    using solmetix.Log;
    using solmetix.Properties;
    using solmetix.Sessions;

    /// <summary>
    /// Holds dialog state only: a loading image, a passive-mode flag and the save-credential
    /// switches, with a fixed 590 by 480 popup size set in the constructor.
    /// </summary>
    public class OSCInputByViewModel : FullPageDialogViewModel
    {
        #region Property

        BitmapImage _LoadingImg;
        /// <summary>
        /// Overrides only to pass straight through to the base property, so getting and setting
        /// behave as in FullPageDialogViewModel.
        /// </summary>
        public override bool IsShowControl
        {
            get => base.IsShowControl;
            set => base.IsShowControl = value;
        }

        public BitmapImage LoadingImg
        {
            get => _LoadingImg;
            set => SetProperty(ref _LoadingImg, value);
        }
        #endregion Property

        bool _passiveMode;
        public bool PassiveMode
        {
            get => _passiveMode;
            set => SetProperty(ref _passiveMode, value);
        }

        /// <summary>
        /// Starts true, so the save-credential option is shown unless a caller turns it off.
        /// </summary>
        bool _showSaveCredentialUI = true;
        public bool ShowSaveCredentialUI
        {
            get => _showSaveCredentialUI;
            set => SetProperty(ref _showSaveCredentialUI, value);
        }

        bool _isSaveCredential;
        public bool IsSaveCredential
        {
            get => _isSaveCredential;
            set => SetProperty(ref _isSaveCredential, value);
        }

        /// <summary>
        /// Starts true, so saving is permitted until a caller disallows it.
        /// </summary>
        bool _isAllowSaveCredential = true;
        public bool IsAllowSaveCredential
        {
            get => _isAllowSaveCredential;
            set
            {
                // Withdrawing permission clears IsSaveCredential first, so the choice can never
                // stay on while saving is disallowed; setting true leaves the current choice as it
                // is.
                if (!value)
                {
                    IsSaveCredential = false;
                }
                SetProperty(ref _isAllowSaveCredential, value);
            }
        }

        public OSCInputByViewModel()
        {
            PopupWidth = 590;
            PopupHeight = 480;
        }
    }

    /// <summary>
    /// Shared base for the dialog view models below; holds the session type plus the icon key and
    /// colour that UpdateOSIcon computes for derived classes to read.
    /// </summary>
    public class OSCViewBase : FullPageDialogViewModel
    {
        /// <summary>
        /// Plain auto-property with no change notification; it must be set before OS is assigned,
        /// because UpdateOSIcon and OSCViewModel.SetTips read it only at that moment.
        /// </summary>
        public SessionTypeDefs SessionType { get; set; }

        /// <summary>
        /// Resource key of the device icon; it stays empty until UpdateOSIcon has run.
        /// </summary>
        protected string ViewIcon { get; set; } = string.Empty;
        protected Color ViewBackground { get; set; } = Color.FromRgb(6, 50, 127);

        /// <summary>
        /// Writes ViewIcon and ViewBackground and returns nothing, so callers read both properties
        /// straight after the call, as each SetOSIcon does.
        /// </summary>
        protected void UpdateOSIcon(DEV_TYPE os)
        {
            // Both Windows kinds share one icon and colour, as do iPad and iPhone.
            switch (os)
            {
                case DEV_TYPE.DEV_TYPE_WINDOWS:
                case DEV_TYPE.DEV_TYPE_WINDOWS_METRO:
                    ViewIcon = "device_windows";
                    ViewBackground = Color.FromRgb(6, 50, 127);
                    break;

                case DEV_TYPE.DEV_TYPE_IPAD:
                case DEV_TYPE.DEV_TYPE_IPHONE:
                    ViewIcon = "device_IOS";
                    ViewBackground = Color.FromRgb(64, 64, 64);
                    break;

                case DEV_TYPE.DEV_TYPE_ANDROID:
                    ViewIcon = "device_android";
                    ViewBackground = Color.FromRgb(38, 93, 5);
                    break;

                case DEV_TYPE.DEV_TYPE_MAC:
                    ViewIcon = "device_apple";
                    ViewBackground = Color.FromRgb(74, 83, 108);
                    break;

                case DEV_TYPE.DEV_TYPE_LINUX:
                    ViewIcon = "device_linux";
                    ViewBackground = Color.FromRgb(103, 16, 94);
                    break;

                case DEV_TYPE.DEV_TYPE_WINDOWS_RDP:
                    ViewIcon = "device_rdp";
                    ViewBackground = Color.FromRgb(182, 81, 38);
                    break;

                case DEV_TYPE.DEV_TYPE_VNC:
                    ViewIcon = "device_vnc";
                    ViewBackground = Color.FromRgb(15, 0, 185);
                    break;

                // An unlisted device type still gets the Windows icon, but with a distinct
                // background, and its raw enum value is logged as an error, so the view never
                // lacks an icon key.
                default:
                    ViewIcon = "device_windows";
                    ViewBackground = Color.FromRgb(193, 199, 205);
                    CLogger.LOG_ERR("OSC", " unknown os({0})", (int)os);
                    break;
            }

            // Checked after the switch so an SSH session overrides whatever the device type chose;
            // for example OS = DEV_TYPE_LINUX with SessionType Ssh ends with device_ssh, not
            // device_linux.
            if (SessionType == SessionTypeDefs.Ssh)
            {
                ViewIcon = "device_ssh";
                ViewBackground = Color.FromRgb(4, 11, 54);
            }
        }
    }

    /// <summary>
    /// View model for entering a security code for a computer; confirmation is enabled only once a
    /// code has been typed.
    /// </summary>
    public class SCViewModel : OSCViewBase
    {
        public SCViewModel()
        {
        }

        /// <summary>
        /// Public wrapper that lets outside code run a named action through the base Execute
        /// method.
        /// </summary>
        public void TriggerExecute(string Action)
        {
            Execute(Action);
        }

        #region Properties

        ImageSource _osIcon;
        /// <summary>
        /// Starts with the same colour as the Windows entry in UpdateOSIcon, matching the default
        /// OS below, because the OS setter has not run yet.
        /// </summary>
        Brush _backgroundColor = new SolidColorBrush(Color.FromRgb(6, 50, 127));

        public Brush BackgroundColor
        {
            get => _backgroundColor;
            set => SetProperty(ref _backgroundColor, value);
        }

        /// <summary>
        /// The default is assigned to the field directly, so OSIcon stays null until OS is first
        /// set.
        /// </summary>
        DEV_TYPE _os = DEV_TYPE.DEV_TYPE_WINDOWS;

        public DEV_TYPE OS
        {
            get => _os;
            // SetOSIcon runs on every assignment, even with an unchanged value, so reassigning OS
            // also picks up a SessionType changed since the last assignment.
            set
            {
                SetProperty(ref _os, value);
                SetOSIcon();
            }
        }
        public ImageSource OSIcon
        {
            get => _osIcon;
            set => SetProperty(ref _osIcon, value);
        }

        /// <summary>
        /// Turns ViewIcon into an image: FindResource throws if the key is missing from the
        /// application resources, and the as cast leaves OSIcon null if the resource is not a
        /// DrawingImage.
        /// </summary>
        private void SetOSIcon()
        {
            UpdateOSIcon(OS);
            OSIcon = Application.Current.FindResource(ViewIcon) as DrawingImage;
            BackgroundColor = new SolidColorBrush(ViewBackground);
        }

        string _computerName = string.Empty;
        public string ComputerName
        {
            get => _computerName;
            set => SetProperty(ref _computerName, value);
        }

        string _securityCode = string.Empty;
        public string SecurityCode
        {
            get => _securityCode;
            // IsConfirmEnabled is computed from this value, so its change is raised here to
            // refresh the confirm button and the Return check in HandleKey.
            set { SetProperty(ref _securityCode, value); OnPropertyChanged(nameof(IsConfirmEnabled)); }
        }

        bool _isSaveSecurityCode;
        public bool IsSaveSecurityCode
        {
            get => _isSaveSecurityCode;
            set => SetProperty(ref _isSaveSecurityCode, value);
        }

        bool _isAllowSaveSecurityCode = true;
        public bool IsAllowSaveSecurityCode
        {
            get => _isAllowSaveSecurityCode;
            // Same rule as IsAllowSaveCredential: disallowing saving first clears
            // IsSaveSecurityCode.
            set
            {
                if (!value)
                {
                    IsSaveSecurityCode = false;
                }
                SetProperty(ref _isAllowSaveSecurityCode, value);
            }
        }



        /// <summary>
        /// Computed from ErrorMessage; null and empty both collapse the error area. The
        /// ErrorMessage setter raises this property's change, since it has no field of its own.
        /// </summary>
        public Visibility ShowError
        {
            get
            {
                if (string.IsNullOrEmpty(ErrorMessage))
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        string _errorMessage = string.Empty;
        public string ErrorMessage
        {
            get => _errorMessage;
            set
            {
                SetProperty(ref _errorMessage, value);
                OnPropertyChanged(nameof(ShowError));
            }
        }
        #endregion Properties

        /// <summary>
        /// Maps a result code to text: only code 1 yields a message, and every other code gives an
        /// empty string, which collapses ShowError once assigned to ErrorMessage.
        /// </summary>
        public void GetErrorString(int err, out string errMsg)
        {
            if (err == 1)
            {
                errMsg = Resources.IDS_ISC_ERROR;
            }
            else
            {
                errMsg = "";
            }
        }

        /// <summary>
        /// An empty code disables confirmation; HandleKey applies the same test to Return.
        /// </summary>
        public bool IsConfirmEnabled => SecurityCode != "";

        /// <summary>
        /// Returns true only when the key is in the base key map and its command ran. Return while
        /// IsConfirmEnabled is false returns false without running anything, so Enter cannot submit
        /// an empty code; unmapped keys also return false, leaving them to the caller.
        /// </summary>
        public override bool HandleKey(Key key)
        {
            var hr = false;
            if (_keyAction.ContainsKey(key))
            {
                if (key == Key.Return && !IsConfirmEnabled)
                {
                    return hr;
                }
                CommandAction.Execute(_keyAction[key]);
                hr = true;
            }
            return hr;
        }
    }

    /// <summary>
    /// Same structure as SCViewModel for a personal code: identical icon and colour handling, with
    /// the confirm rule keyed to PersonalCode and the error mapping to code 13.
    /// </summary>
    public class PSCViewModel : OSCViewBase
    {
        public PSCViewModel()
        {
        }

        public void TriggerExecute(string Action)
        {
            Execute(Action);
        }

        #region Properties

        ImageSource _osIcon;
        Brush _backgroundColor = new SolidColorBrush(Color.FromRgb(6, 50, 127));

        public Brush BackgroundColor
        {
            get => _backgroundColor;
            set => SetProperty(ref _backgroundColor, value);
        }

        DEV_TYPE _os = DEV_TYPE.DEV_TYPE_WINDOWS;

        public DEV_TYPE OS
        {
            get => _os;
            set
            {
                SetProperty(ref _os, value);
                SetOSIcon();
            }
        }
        public ImageSource OSIcon
        {
            get => _osIcon;
            set => SetProperty(ref _osIcon, value);
        }

        private void SetOSIcon()
        {
            UpdateOSIcon(OS);
            OSIcon = Application.Current.FindResource(ViewIcon) as DrawingImage;
            BackgroundColor = new SolidColorBrush(ViewBackground);
        }

        string _computerName = string.Empty;
        public string ComputerName
        {
            get => _computerName;
            set => SetProperty(ref _computerName, value);
        }

        string _personalCode = string.Empty;
        public string PersonalCode
        {
            get => _personalCode;
            // Raises IsConfirmEnabled too, as it is computed from PersonalCode.
            set { SetProperty(ref _personalCode, value); OnPropertyChanged(nameof(IsConfirmEnabled)); }
        }



        public Visibility ShowError
        {
            get
            {
                if (string.IsNullOrEmpty(ErrorMessage))
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        string _errorMessage = string.Empty;
        public string ErrorMessage
        {
            get => _errorMessage;
            set
            {
                SetProperty(ref _errorMessage, value);
                OnPropertyChanged(nameof(ShowError));
            }
        }
        #endregion Properties

        /// <summary>
        /// Only code 13 yields a message; any other code returns an empty string.
        /// </summary>
        public void GetErrorString(int err, out string errMsg)
        {
            if (err == 13)
            {
                errMsg = Resources.IDS_PSC_ERR;
            }
            else
            {
                errMsg = "";
            }
        }

        public bool IsConfirmEnabled => PersonalCode != "";

        /// <summary>
        /// Same as SCViewModel.HandleKey: Return is held back while PersonalCode is empty.
        /// </summary>
        public override bool HandleKey(Key key)
        {
            var hr = false;
            if (_keyAction.ContainsKey(key))
            {
                if (key == Key.Return && !IsConfirmEnabled)
                {
                    return hr;
                }
                CommandAction.Execute(_keyAction[key]);
                hr = true;
            }

            return hr;
        }
    }

    /// <summary>
    /// View model for the account and password dialog; which field counts toward confirmation and
    /// which hint texts show depend on OS and SessionType, both applied when OS is assigned.
    /// </summary>
    public class OSCViewModel : OSCViewBase
    {
        public OSCViewModel()
        {
            // The domain list exists from construction, so bindings see an empty collection rather
            // than null.
            DomainList = new ObservableCollection<string>();
        }

        #region Property

        public override bool IsShowControl
        {
            get => base.IsShowControl;
            set => base.IsShowControl = value;
        }

        Brush _backgroundColor = new SolidColorBrush(Color.FromRgb(6, 50, 127));

        public Brush BackgroundColor
        {
            get => _backgroundColor;
            set => SetProperty(ref _backgroundColor, value);
        }

        #region Error

        /// <summary>
        /// Raises ShowError as well, since that visibility is derived from this text.
        /// </summary>
        public string ErrorMessage
        {
            get => _errorMessage;
            set
            {
                SetProperty(ref _errorMessage, value);
                OnPropertyChanged(nameof(ShowError));
            }
        }
        /// <summary>
        /// Second error line with its own visibility; GetErrorString fills it only for code 12 with
        /// isSPID.
        /// </summary>
        public string ErrorMessageDetail
        {
            get => _errorMessageDetail;
            set
            {
                SetProperty(ref _errorMessageDetail, value);
                OnPropertyChanged(nameof(ShowErrorDetail));
            }
        }
        public Visibility ShowError
        {
            get
            {
                if (string.IsNullOrEmpty(ErrorMessage))
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }
        public Visibility ShowErrorDetail
        {
            get
            {
                if (string.IsNullOrEmpty(ErrorMessageDetail))
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        string _errorMessage = string.Empty;
        string _errorMessageDetail = string.Empty;

        #endregion Error

        #region ChangePassword

        bool _isChangePwdMode;
        public bool IsChangePwdMode
        {
            get => _isChangePwdMode;
            set => SetProperty(ref _isChangePwdMode, value);
        }

        #endregion ChangePassword

        BitmapImage _LoadingImg;
        public BitmapImage LoadingImg
        {
            get => _LoadingImg;
            set => SetProperty(ref _LoadingImg, value);
        }

        public ObservableCollection<string> DomainList { get; set; }


        /// <summary>
        /// The rule depends on OS: a VNC target needs only a password, and any other target needs
        /// an account name. For example, with OS = DEV_TYPE_VNC, UserAccount empty and Password
        /// "x", confirmation is enabled. The OS, UserAccount and Password setters each raise this
        /// property because it stores nothing.
        /// </summary>
        public bool IsConfirmEnabled
        {
            get
            {
                if (OS == DEV_TYPE.DEV_TYPE_VNC)
                {
                    return Password != "";
                }
                else
                {
                    return UserAccount != "";
                }
            }
        }

        string _tips = string.Empty;
        public string Tips
        {
            get => _tips;
            set => SetProperty(ref _tips, value);
        }

        bool _showIpText;
        public bool ShowIpText
        {
            get => _showIpText;
            set => SetProperty(ref _showIpText, value);
        }

        bool _showPortText;
        public bool ShowPortText
        {
            get => _showPortText;
            set => SetProperty(ref _showPortText, value);
        }

        string _computerName = string.Empty;
        public string ComputerName
        {
            get => _computerName;
            set => SetProperty(ref _computerName, value);
        }

        bool _showUserAccount = true;
        public bool ShowUserAccount
        {
            get => _showUserAccount;
            set => SetProperty(ref _showUserAccount, value);
        }

        string _userAccount = string.Empty;

        public string UserAccount
        {
            get => _userAccount;
            set
            {
                SetProperty(ref _userAccount, value);
                OnPropertyChanged(nameof(IsConfirmEnabled));
            }
        }

        string _accountTips = string.Empty;

        public string AccountTips
        {
            get => _accountTips;
            set => SetProperty(ref _accountTips, value);
        }

        string _password = string.Empty;

        public string Password
        {
            get => _password;
            set
            {
                SetProperty(ref _password, value);
                OnPropertyChanged(nameof(IsConfirmEnabled));
            }
        }

        string _passwordTips = string.Empty;

        public string PasswordTips
        {
            get => _passwordTips;
            set => SetProperty(ref _passwordTips, value);
        }

        string _newPassword = string.Empty;

        public string NewPassword
        {
            get => _newPassword;
            set => SetProperty(ref _newPassword, value);
        }

        string _confirmPassword = string.Empty;
        public string ConfirmPassword
        {
            get => _confirmPassword;
            set => SetProperty(ref _confirmPassword, value);
        }

        int _selectedIndex;
        public int SelectedIndex
        {
            get => _selectedIndex;
            set => SetProperty(ref _selectedIndex, value);
        }
        private string _selectedDomain = "";
        public string SelectedDomain
        {
            get => _selectedDomain;
            set => SetProperty(ref _selectedDomain, value);
        }

        string _domain = string.Empty;
        public string Domain
        {
            get => _domain;
            set => SetProperty(ref _domain, value);
        }

        bool _showAdvanced = true;
        public bool ShowAdvanced
        {
            get => _showAdvanced;
            set => SetProperty(ref _showAdvanced, value);
        }

        bool _showDomain = true;
        public bool ShowDomain
        {
            get => _showDomain;
            set => SetProperty(ref _showDomain, value);
        }

        string _ip = string.Empty;
        public string IP
        {
            get => _ip;
            set => SetProperty(ref _ip, value);
        }

        /// <summary>
        /// Defaults to 0 here; SSHCredentialViewModel sets 22 in its constructor.
        /// </summary>
        int _port;
        public int Port
        {
            get => _port;
            set => SetProperty(ref _port, value);
        }

        DEV_TYPE _os = DEV_TYPE.DEV_TYPE_WINDOWS;

        public DEV_TYPE OS
        {
            get => _os;

            // Order matters: SetOSIcon reads SessionType and SetTips reads SessionType and
            // OnlyAdminPermitted only now, so those must already be set. IsConfirmEnabled is
            // raised last because its rule switches on OS.
            set
            {
                SetProperty(ref _os, value);
                SetOSIcon();
                SetTips();
                OnPropertyChanged(nameof(IsConfirmEnabled));
            }
        }

        ImageSource _osIcon;

        public ImageSource OSIcon
        {
            get => _osIcon;
            set => SetProperty(ref _osIcon, value);
        }

        bool _isSaveCredential;

        public bool IsSaveCredential
        {
            get => _isSaveCredential;
            set => SetProperty(ref _isSaveCredential, value);
        }

        bool _isAllowSaveCredential = true;

        public bool IsAllowSaveCredential
        {
            get => _isAllowSaveCredential;
            set
            {
                if (!value)
                {
                    IsSaveCredential = false;
                }

                SetProperty(ref _isAllowSaveCredential, value);
            }
        }

        /// <summary>
        /// Auto-property without notification; changing it after OS is set does not add or remove
        /// the admin line in Tips until OS is assigned again.
        /// </summary>
        public bool OnlyAdminPermitted { get; set; }

        bool _showUserList;
        public bool ShowUserList
        {
            get => _showUserList;
            set => SetProperty(ref _showUserList, value);
        }


        #endregion Property

        /// <summary>
        /// Every branch assigns both outputs, so callers can pass them straight to ErrorMessage and
        /// ErrorMessageDetail, where an empty string collapses the matching area. Code 12 gives a
        /// detail line only when isSPID is true, code 18 picks one of two messages by isReboot, and
        /// unlisted codes produce two empty strings. Example: err 18 with isReboot true yields the
        /// reboot message and an empty detail.
        /// </summary>
        public void GetErrorString(int err, out string errMsg, out string errDetailMsg, bool isReboot = false, bool isSPID = false)
        {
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
                        errDetailMsg = "";
                    }
                    break;

                case 17:
                    errMsg = Resources.IDS_OSCSETTING_ERR_ADMIN;
                    errDetailMsg = "";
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
                    errDetailMsg = "";
                    break;
                case 20:
                    errMsg = Resources.IDS_OSCSETTING_ERR_NULL_PWD;
                    errDetailMsg = "";
                    break;
                default:
                    errMsg = "";
                    errDetailMsg = "";
                    break;
            }
        }

        private void SetTips()
        {
            // SSH sessions use the generic texts whatever the OS, mirroring the SSH override in
            // UpdateOSIcon.
            if (SessionType == SessionTypeDefs.Ssh)
            {
                AccountTips = Resources.IDS_OSCSETTING_ACCOUNT;
                PasswordTips = Resources.IDS_OSCSETTING_PWD;
                Tips = Resources.IDS_OSCSETTING_DESC;
                return;
            }
            switch (OS)
            {
                case DEV_TYPE.DEV_TYPE_MAC:
                    AccountTips = Resources.IDS_OSCSETTING_ACCOUNT_MAC;
                    PasswordTips = Resources.IDS_OSCSETTING_PWD_MAC;
                    Tips = Resources.IDS_OSCSETTING_DESC_MAC;
                    break;

                // Only plain DEV_TYPE_WINDOWS gets the Windows texts; DEV_TYPE_WINDOWS_METRO
                // reaches the default case, although it shares the Windows icon.
                case DEV_TYPE.DEV_TYPE_WINDOWS:
                    AccountTips = Resources.IDS_OSCSETTING_ACCOUNT_WIN;
                    PasswordTips = Resources.IDS_OSCSETTING_PWD_WIN;
                    Tips = Resources.IDS_OSCSETTING_DESC_WIN;
                    if (OnlyAdminPermitted)
                    {
                        // Appends the admin notice on a new line: Windows with OnlyAdminPermitted
                        // true gives the Windows description, a newline, then the admin
                        // description.
                        Tips = $"{Tips}\n{Resources.IDS_OSCSETTING_DESC_ADMIN}";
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
        /// Same lookup as in SCViewModel: a missing key throws, and a resource that is not a
        /// DrawingImage leaves OSIcon null.
        /// </summary>
        private void SetOSIcon()
        {
            UpdateOSIcon(OS);
            OSIcon = Application.Current.FindResource(ViewIcon) as DrawingImage;
            BackgroundColor = new SolidColorBrush(ViewBackground);
        }

        /// <summary>
        /// Return is held back while IsConfirmEnabled is false, so its OS-dependent rule also
        /// governs the Enter key.
        /// </summary>
        public override bool HandleKey(Key key)
        {
            var hr = false;
            if (_keyAction.ContainsKey(key))
            {
                if (key == Key.Return && !IsConfirmEnabled)
                {
                    return hr;
                }
                CommandAction.Execute(_keyAction[key]);
                hr = true;
            }
            return hr;
        }
    }
}
