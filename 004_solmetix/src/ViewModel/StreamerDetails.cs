/*
 * Holds the state of one streamer (client) row in a WPF list and exposes it through the toolkit's
 * ObservableObject so bindings receive change events. Per-row data such as name, addresses, note,
 * logon user, and access and capability bit sets feed computed properties for icons, tooltips,
 * sort keys and button visibility. Many display options sit in static fields, so a setter changes
 * them for every row, but only the row it was called on raises the event. Menus are set up in
 * order: the Construct methods attach menu trees, the Refresh methods set visibility and per-row
 * action strings, and MenuCommandBinding copies those actions into the server-connect menu. Action
 * strings are fields joined by a doubled backtick, and a static selection counter switches the
 * menus between one-row and multi-row behaviour.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using common.Utilities;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Properties;
using solmetix.Utilities;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Contains attributes of client (streamer) to be shown on GUI
    /// </summary>
    public class StreamerDetails : ObservableObject
    {
        /// <summary>
        /// Shared by every row. The visibility checks and IsSupportSessionType consult it.
        /// ShowRunTask calls it without a null check, so it must be assigned before that property
        /// is read.
        /// </summary>
        public static ClientDataFeatures TeamFeaturesInfo { get; set; } = null;

        /// <summary>
        /// Static, so every row shares one row height. DeviceIcon, DeviceIconSize and IpIconSize
        /// read this field directly and use their compact values when it is below 48. Setting
        /// RowHeight on one row raises the event only on that row.
        /// </summary>
        private static double _rowHeight = 48;
        public double RowHeight
        {
            get { return _rowHeight; }
            set => SetProperty(ref _rowHeight, value);
        }

        /// <summary>
        /// Per-row copy of the list's search text, which ShowIpIcon matches against both addresses.
        /// Changing it raises no event for ShowIpIcon, so that icon updates only when something
        /// re-reads it.
        /// </summary>
        private string _searchText = string.Empty;
        public string SearchText
        {
            get { return _searchText; }
            set => SetProperty(ref _searchText, value);
        }

        /// <summary>
        /// Target streamer selected to chat with
        /// </summary>
        private bool _isSelected;

        /// <summary>
        /// One counter for all rows. Each row that goes from unselected to selected adds one, and
        /// each reverse change subtracts one.
        /// </summary>
        private static int _selectedCount = 0;
        public bool IsSelected
        {
            get => _isSelected;

            set
            {
                // Only a real change touches the counter, so setting the same value twice does not
                // count a row twice.
                if (_isSelected != value)
                {
                    if (value)
                    {
                        _selectedCount++;
                    }
                    else
                    {
                        _selectedCount--;
                    }

                    // The clamp keeps the shared count from going negative, for example when a row
                    // is cleared after the count already reached zero.
                    if (_selectedCount < 0)
                    {
                        _selectedCount = 0;
                    }

                    SetProperty(ref _isSelected, value);
                }
            }
        }

        /// <summary>
        /// Reads the shared counter. No change event is ever raised for it.
        /// RefreshServerConnectMenu, DetermineShareMenuVisibility and MenuCommandBinding read it at
        /// the moment they run.
        /// </summary>
        public int SelectedCount
        {
            get { return _selectedCount; }
        }

        /// <summary>
        /// True only when two or more rows are selected across the whole list: a count of 2 gives
        /// true and a count of 1 gives false.
        /// </summary>
        public bool IsMultiSelected
        {
            get { return _selectedCount > 1; }
        }

        /// <summary>
        /// Static layout switch shared by all rows. The WhenSingleColumn properties,
        /// SrsVersionDisplayString and FirstColumnToolTip all read it.
        /// </summary>
        private static bool _singleColumn = false;
        public bool SingleColumn
        {
            get { return _singleColumn; }
            set => SetProperty(ref _singleColumn, value);
        }

        /// <summary>
        /// Static, so all rows share one value even though ViewId is an instance property.
        /// </summary>
        private static int _viewId = 0;
        /// <summary>
        /// ID to get streamer's information
        /// </summary>
        public int ViewId
        {
            get { return _viewId; }
            set
            {
                SetProperty(ref _viewId, value);
                // Also raises ShowDisplayNameWhenSingleColumn, so bound views re-evaluate the
                // logon user label whenever the view ID is set.
                OnPropertyChanged(nameof(ShowDisplayNameWhenSingleColumn));
            }
        }

        private string _name = string.Empty;
        /// <summary>
        /// Computer name of streamer client
        /// </summary>
        public string Name
        {
            get { return _name; }

            set
            {
                SetProperty(ref _name, value);
            }
        }

        /// <summary>
        /// Host name from gear config
        /// </summary>
        public string DeviceName { get; set; }

        /// <summary>
        /// Bullet-prefixed form of DeviceName. A null or empty name still yields the bullet and a
        /// space.
        /// </summary>
        public string DeviceNameInFirstColumn
        {
            get { return "• " + DeviceName; }
        }

        /// <summary>
        /// Static option shared by all rows.
        /// </summary>
        private static bool _showDeviceName = false;
        public bool ShowDeviceName
        {
            get => _showDeviceName;
            // The third argument replaces the property name in the event, so bindings are told
            // ShowDeviceNameWhenSingleColumn changed, not ShowDeviceName.
            set => SetProperty(ref _showDeviceName, value, nameof(ShowDeviceNameWhenSingleColumn));
        }

        public bool ShowDeviceNameWhenSingleColumn
        {
            // True only when the layout is single column and device names are switched on.
            get => SingleColumn && ShowDeviceName;
        }

        /// <summary>
        /// Static option shared by all rows. It has no single-column variant here.
        /// </summary>
        private static bool _showCategory = false;
        public bool ShowCategory
        {
            get => _showCategory;
            set => SetProperty(ref _showCategory, value);
        }

        /// <summary>
        /// Static option shared by all rows. ShowSrsVersionWhenSingleColumn and FirstColumnToolTip
        /// read it.
        /// </summary>
        private static bool _showSrsVersion = false;
        public bool ShowSrsVersion
        {
            get => _showSrsVersion;
            set => SetProperty(ref _showSrsVersion, value);
        }

        /// <summary>
        /// Identifies the row in every action string built below, such as NewRemoteCommand,
        /// GearInfoCommand and the tool menu actions.
        /// </summary>
        public string UUID { get; set; }

        private bool _isOnline;
        /// <summary>
        /// The present of streamer client
        /// </summary>
        public bool IsOnline
        {
            get
            {
                return _isOnline;
            }

            set
            {
                // The event names DeviceIcon instead of IsOnline, because the icon is computed
                // from the online and connected states.
                SetProperty(ref _isOnline, value, nameof(DeviceIcon));
            }
        }

        private bool _isConnected = false;
        /// <summary>
        /// Whether the client is connected now
        /// </summary>
        public bool IsConnected
        {
            get
            {
                return _isConnected;
            }

            set
            {
                // Like IsOnline, this notifies DeviceIcon so the icon is recomputed from both
                // states.
                SetProperty(ref _isConnected, value, nameof(DeviceIcon));
            }
        }

        public int ID { get; set; }

        public string WANIPAddress { get; set; } = string.Empty;

        public string LANIPAddress { get; set; } = string.Empty;

        public string Category { get; set; }

        public int DeviceType { get; set; }

        /// <summary>
        /// OS type of streamer client
        /// </summary>
        public int OS { get; set; }

        /// <summary>
        /// Type of Soft
        /// </summary>
        public int SrsType { get; set; }

        public List<int> ScheduleIds { get; set; } = new List<int>();

        private string _note = string.Empty;
        public string Note
        {
            get => _note;
            set
            {
                // The value is compared first, so OneLineNote is notified only on a real change.
                if (value != _note)
                {
                    SetProperty(ref _note, value);
                    OnPropertyChanged(nameof(OneLineNote));
                }
            }
        }

        public string OneLineNote
        {
            get
            {
                if (!string.IsNullOrEmpty(Note))
                {
                    // Carriage returns and line feeds each become a space, so "a\r\nb" turns into
                    // "a  b" with two spaces.
                    return Note.Replace('\r', ' ').Replace('\n', ' ');
                }
                return string.Empty;
            }
        }

        public string NoteInFirstColumn
        {
            get
            {
                // Returns empty rather than a lone bullet when there is no note, unlike
                // DeviceNameInFirstColumn.
                if (string.IsNullOrEmpty(Note))
                {
                    return string.Empty;
                }
                return "• " + OneLineNote;
            }
        }

        /// <summary>
        /// Static option shared by all rows. FirstColumnToolTip also reads it.
        /// </summary>
        private static bool _showNote = false;
        public bool ShowNote
        {
            get => _showNote;
            set => SetProperty(ref _showNote, value);
        }

        public bool ShowNoteWhenSingleColumn
        {
            get => SingleColumn && ShowNote;
        }

        public DrawingImage DeviceIcon
        {
            get
            {
                // Casts the stored integers to the OS and software-type enums. It also passes the
                // online state, the connected state and whether the shared row height is below 48,
                // so the icon depends on all of these.
                return TabComputerList.GetOSImage((OsType)OS, (BackendSrsType)SrsType, IsOnline, IsConnected, _rowHeight < 48);
            }
        }

        public double DeviceIconSize
        {
            get
            {
                // Rows shorter than 48 get a 24 icon and others get 40. A row height of 32 gives
                // 24, and the default 48 gives 40.
                return _rowHeight < 48 ? 24 : 40;
            }
        }

        public string Domain { get; set; }

        public string User { get; set; }

        /// <summary>
        /// Nullable, so an unknown logon state is kept apart from logged off. LogonIcon treats null
        /// the same as false.
        /// </summary>
        private bool? _loggedOn;
        /// <summary>
        /// State of log on user
        /// </summary>
        public bool? LoggedOn
        {
            get
            {
                return _loggedOn;
            }

            set
            {
                if (value != _loggedOn)
                {
                    // The event names LogonIcon, whose icon is picked from this value.
                    SetProperty(ref _loggedOn, value, nameof(LogonIcon));
                }
            }
        }

        public DrawingImage LogonIcon
        {
            get
            {
                // LoggedOn == true turns null into false, so only a known logged-on state selects
                // the logged-on icon.
                return TabComputerList.GetAccountIcon(LoggedOn == true);
            }
        }

        public string LogonUserTips
        {
            get
            {
                // Falls back when no user is known. Rows of the four gateway-like software types
                // reuse the first-column tooltip, and all other rows show a fixed text.
                var user = User;
                if (string.IsNullOrEmpty(User))
                {
                    switch (SrsType)
                    {
                        case (int)BackendSrsType.Meeting:
                        case (int)BackendSrsType.CloudGateway:
                        case (int)BackendSrsType.CloudGatewayX64:
                        case (int)BackendSrsType.Intermediate:
                            user = FirstColumnToolTip;
                            break;
                        default:
                            user = "Unknown user";
                            break;
                    }
                }
                return user;
            }
        }

        /// <summary>
        /// Static option shared by all rows. It also gates ShowDisplayNameWhenSingleColumn.
        /// </summary>
        private static bool _showLogonUserIcon = true;
        public bool ShowLogonUserIcon
        {
            get => _showLogonUserIcon;
            set => SetProperty(ref _showLogonUserIcon, value);
        }

        public double LogonIconSize
        {
            get { return 16; }
        }

        private static bool _showUserNameOnly = true;
        public bool ShowUserNameOnly
        {
            get => _showUserNameOnly;
            set => SetProperty(ref _showUserNameOnly, value, nameof(DisplayName));
        }

        public bool ShowIpIcon
        {
            get
            {
                // With no search text there is no IP match icon. Without this check every address
                // would contain the empty string.
                if (string.IsNullOrEmpty(_searchText))
                {
                    return false;
                }
                // Substring match on either address, so typing part of an address in the search
                // marks the row.
                return (LANIPAddress.Contains(_searchText) || WANIPAddress.Contains(_searchText));
            }
        }

        public string IpIconTooltip
        {
            get
            {
                // The tooltip shows both addresses on two lines, WAN first.
                return string.Format("WAN {0}\nLAN {1}", WANIPAddress, LANIPAddress);
            }
        }

        public double IpIconSize
        {
            // Mirrors DeviceIconSize: 12 when the shared row height is under 48, otherwise 16.
            get { return _rowHeight < 48 ? 12 : 16; }
        }

        public string DisplayName
        {
            get
            {
                if (ShowUserNameOnly || string.IsNullOrEmpty(User) || string.IsNullOrEmpty(Domain))
                {
                    return User;
                }
                return Domain + "\\" + User;
            }
        }

        public bool ShowDisplayNameWhenSingleColumn
        {
            // Requires single column, the logon user option and a non-empty DisplayName, so a row
            // without a known user shows no label.
            get => SingleColumn && ShowLogonUserIcon && !string.IsNullOrEmpty(DisplayName);
        }

        private string _srsVersion = string.Empty;
        public string SrsVersion
        {
            get => _srsVersion;
            set
            {
                // The value is compared first, so SrsVersionDisplayString is not notified when
                // nothing changed.
                if (value != _srsVersion)
                {
                    SetProperty(ref _srsVersion, value);
                    OnPropertyChanged(nameof(SrsVersionDisplayString));
                }
            }
        }

        public string SrsVersionDisplayString
        {
            get
            {
                // Single-column layout adds a bullet when a version exists: text V becomes "• V".
                // An empty version stays empty, and multi-column layout returns the version
                // unchanged.
                if (SingleColumn)
                {
                    string s = SrsVersion;
                    if (!string.IsNullOrEmpty(SrsVersion))
                    {
                        s = "• " + s;
                    }
                    return s;
                }
                return SrsVersion;
            }
        }

        public bool ShowSrsVersionWhenSingleColumn
        {
            get => SingleColumn && ShowSrsVersion;
        }

        private bool _isMouseHover;
        public bool IsMouseHover
        {
            get
            {
                return _isMouseHover;
            }

            set
            {
                // While the list is scrolling, only IsMouseHover itself is notified. The checkbox,
                // the diagnostic tool and both tool menus are refreshed only when scrolling has
                // stopped.
                SetProperty(ref _isMouseHover, value);
                if (TabComputerList.IsScrolling == false)
                {
                    OnPropertyChanged(nameof(ShowCheckbox));
                    OnPropertyChanged(nameof(ShowDiagnosticTool));
                    RefreshSystemToolMenu();
                    RefreshCmpt2Menu();
                }
            }
        }

        public bool ShowCheckbox
        {
            // Always false, so this binding never shows the checkbox.
            get => false;
        }

        /// <summary>
        /// Feeds only the right edge of FloatingGridMargin.
        /// </summary>
        private double _floatingRightMargin = 18;
        public double FloatingRightMargin
        {
            get => _floatingRightMargin;
            // The event names FloatingGridMargin, so bindings to the margin refresh when the right
            // edge changes.
            set => SetProperty(ref _floatingRightMargin, value, nameof(FloatingGridMargin));
        }

        private Thickness _floatingGridMargin = new Thickness(0);
        public Thickness FloatingGridMargin
        {
            get
            {
                // Thickness is a struct, so this updates the private copy and returns another
                // copy. The left, top and bottom stay 0.
                _floatingGridMargin.Right = FloatingRightMargin;
                return _floatingGridMargin;
            }
        }

        // Because the row can have multiple menu items so I make a command for all items which forward the action to the same method with an action name
        public RelayCommand<string> CommandAction { get; set; }

        /// <summary>
        /// RDS pools send "RdsPool``{UUID}``{Category}". Other rows send
        /// "LaunchSession``{UUID}``0", so UUID "abc" gives "LaunchSession``abc``0".
        /// </summary>
        public string NewRemoteCommand
        {
            get
            {
                if (IsRdsPool)
                {
                    return string.Format("{0}{3}{1}{3}{2}", "RdsPool", UUID, Category, "``");
                }
                else
                {
                    return string.Format("{0}{3}{1}{3}{2}", "LaunchSession", UUID, 0, "``");
                }
            }
        }

        /// <summary>
        /// This and the chat and SSH commands below share the NewRemoteCommand layout and differ
        /// only in the last field: 3 here, 1 for chat and 5 for SSH.
        /// </summary>
        public string NewFileTransferCommand
        {
            get
            {
                return string.Format("{0}{3}{1}{3}{2}", "LaunchSession", UUID, 3, "``");
            }
        }

        public string NewChatCommand
        {
            get
            {
                return string.Format("{0}{3}{1}{3}{2}", "LaunchSession", UUID, 1, "``");
            }
        }

        public string NewSSHCommand
        {
            get
            {
                return string.Format("{0}{3}{1}{3}{2}", "LaunchSession", UUID, 5, "``");
            }
        }

        public string NewCmptCommand
        {
            get
            {
                // Has four fields, with 6 and then 0 after the UUID, giving
                // "LaunchSession``abc``6``0". RefreshCmpt2Menu builds the same string for its
                // command entry.
                return string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 6, 0);
            }
        }

        public string GearInfoCommand
        {
            get
            {
                // Two fields, for example "GearInfo``abc".
                return string.Format("{0}{1}{2}", "GearInfo", "``", UUID);
            }
        }

        // Check option "Remote Control" in studio
        public Visibility ShowRemoteButton
        {
            get
            {
                // Needs access bit 0, and CloudGateway rows never show the button. A null
                // AccessPermissionFlags counts as not allowed.
                if (AccessPermissionFlags?.IsFlagOn(0) == true && SrsType != (int)BackendSrsType.CloudGateway)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public Visibility ShowFileTransferButton
        {
            get
            {
                // CloudGateway rows use different permission and capability bits for file
                // transfer. This branch reads CapabilityFlags without a null check, so it must be
                // set before this is read.
                if(SrsType == (int)BackendSrsType.CloudGateway)
                {
                    if(CapabilityFlags.IsFlagOn(181) && AccessPermissionFlags?.IsFlagOn(16) == true)
                    {
                        return Visibility.Visible;
                    }
                }
                else
                {
                    if (AccessPermissionFlags?.IsFlagOn(1) == true && SrsType != (int)BackendSrsType.Intermediate
                        && SrsType != (int)BackendSrsType.CloudGatewayX64
                        && SrsType != (int)BackendSrsType.Meeting)
                    {
                        return Visibility.Visible;
                    }
                }
                return Visibility.Collapsed;
            }
        }

        public Visibility ShowChatButton
        {
            get
            {
                // Chat needs access bit 2 and is hidden for all four gateway-like software types.
                if (AccessPermissionFlags?.IsFlagOn(2) == true && SrsType != (int)BackendSrsType.CloudGateway
                    && SrsType != (int)BackendSrsType.Intermediate
                    && SrsType != (int)BackendSrsType.CloudGatewayX64
                    && SrsType != (int)BackendSrsType.Meeting)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public Visibility ShowSSHButton
        {
            get
            {
                // The reverse of chat: only CloudGateway rows with access bit 14 show SSH.
                if (AccessPermissionFlags?.IsFlagOn(14) == true && SrsType == (int)BackendSrsType.CloudGateway)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public Visibility ShowCmptButton
        {
            get
            {
                // Three gates in order: team command prompt support, then access bit 3 with
                // capability bit 150, then an OS other than 3. CapabilityFlags is read without a
                // null check once the access bit passes, so it must be set by then.
                if (TeamFeaturesInfo?.IsSupportCommandPrompt() == true)
                {
                    if (AccessPermissionFlags?.IsFlagOn(3) == true && CapabilityFlags.IsFlagOn(150))
                    {
                        if (OS != 3)
                        {
                            return Visibility.Visible;
                        }
                    }
                }
                return Visibility.Collapsed;
            }
        }

        public Visibility ShowCmpt2Menu
        {
            get
            {
                if (TeamFeaturesInfo?.IsSupportCommandPrompt() == true)
                {
                    if (AccessPermissionFlags?.IsFlagOn(3) == true && CapabilityFlags.IsFlagOn(150))
                    {
                        // Same gates as ShowCmptButton except the OS test, which requires 3, so
                        // for any row at most one of the two is visible.
                        if (OS == 3)
                        {
                            return Visibility.Visible;
                        }
                    }
                }
                return Visibility.Collapsed;
            }
        }

        public bool ShowTaskManager
        {
            get
            {
                // This check and the next three follow one pattern. An access bit (6 to 9) must be
                // on, and then a matching capability bit (99 to 102) must be on. Null flag sets
                // count as off.
                if (AccessPermissionFlags?.IsFlagOn(6) == true)
                {
                    return CapabilityFlags?.IsFlagOn(99) == true;
                }
                return false;
            }
        }

        public bool ShowServiceManager
        {
            get
            {
                if (AccessPermissionFlags?.IsFlagOn(7) == true)
                {
                    return CapabilityFlags?.IsFlagOn(100) == true;
                }
                return false;
            }
        }

        public bool ShowRegistryEditor
        {
            get
            {
                if (AccessPermissionFlags?.IsFlagOn(8) == true)
                {
                    return CapabilityFlags?.IsFlagOn(101) == true;
                }
                return false;
            }
        }

        public bool ShowDeviceManager
        {
            get
            {
                if (AccessPermissionFlags?.IsFlagOn(9) == true)
                {
                    return CapabilityFlags?.IsFlagOn(102) == true;
                }
                return false;
            }
        }

        public bool ShowRunTask
        {
            get
            {
                // TeamFeaturesInfo is called without a null check, so it must be assigned. The
                // capability bit depends on OS: bit 39 for OS 3, bit 41 for OS 4, bit 108 for OS 6
                // and bit 120 for OS 2. CapabilityFlags is dereferenced directly for those four OS
                // values.
                bool isSupport = TeamFeaturesInfo.IsSupportOne2Many();
                bool accessPermissionTask = AccessPermissionFlags?.IsFlagOn(15) == true;
                bool capbilityRunTask = false;
                switch (OS)
                {
                    case 3:
                        capbilityRunTask = CapabilityFlags.IsFlagOn(39);
                        break;
                    case 4:
                        capbilityRunTask = CapabilityFlags.IsFlagOn(41);
                        break;
                    case 6:
                        capbilityRunTask = CapabilityFlags.IsFlagOn(108);
                        break;
                    case 2:
                        capbilityRunTask = CapabilityFlags.IsFlagOn(120);
                        break;
                    default:
                        break;
                }
                // All three conditions must hold. A supported team with access bit 15 on still
                // gives false for OS 5, because no capability bit is checked for it.
                return isSupport && accessPermissionTask && capbilityRunTask;
            }
        }

        /// <summary>
        /// Filled by ConstructSystemToolMenu. The refresh and binding code use only element 0.
        /// </summary>
        public ObservableCollection<ToolMenuItem> SystemToolMenuItems { get; set; }

        public ObservableCollection<ToolMenuItem> Cmpt2MenuItems { get; set; }

        public ObservableCollection<ToolMenuItem> ServerConnectMenuItems { get; set; }

        /// <summary>
        /// Rebuilt by the AccessPermission setter. Most checks here read it with a
        /// null-conditional, so null means no permission.
        /// </summary>
        public BitFlags AccessPermissionFlags { get; set; }

        private uint _accessPermission;
        public uint AccessPermission
        {
            get
            {
                return _accessPermission;
            }
            set
            {
                // The flags are rebuilt only when the value changes, from its uppercase hex text,
                // so 19 becomes "13". No event is raised, so visibility properties that depend on
                // it are not notified.
                if (_accessPermission != value)
                {
                    _accessPermission = value;
                    AccessPermissionFlags = new BitFlags(String.Format("{0:X}", value));
                }
            }
        }

        public BitFlags CapabilityFlags { get; set; }

        private string _capabilityHexString = string.Empty;
        public string CapabilityHexString
        {
            get
            {
                return _capabilityHexString;
            }
            set
            {
                // Keeps the raw hex text and rebuilds CapabilityFlags from it on change. Until
                // this is set, CapabilityFlags stays null.
                if (_capabilityHexString != value)
                {
                    _capabilityHexString = value;
                    CapabilityFlags = new BitFlags(value);
                }
            }
        }

        /// <summary>
        /// Backs IsScheduleAccessMode and is shared by all rows.
        /// </summary>
        private static bool _isScheduleAccessMode = false;
        public bool CommonConnectionPool { get; set; }

        public bool IsScheduleAccessMode
        {
            get { return _isScheduleAccessMode; }
            set => SetProperty(ref _isScheduleAccessMode, value);
        }

        public bool IsRdsPool { get; set; }

        public int RdsCount { get; set; }

        private int _rdsAvailableCount;
        public int RdsAvailableCount
        {
            get { return _rdsAvailableCount; }
            set
            {
                if (_rdsAvailableCount != value)
                {
                    SetProperty(ref _rdsAvailableCount, value);
                    // Notifies RdsDescription because the available count is part of its text.
                    OnPropertyChanged(nameof(RdsDescription));
                }
            }
        }

        public string RdsDescription
        {
            get
            {
                // Empty for rows that are not RDS pools. Otherwise, 3 available out of 5 gives
                // "3/5 available".
                if (!IsRdsPool)
                {
                    return string.Empty;
                }
                return string.Format("{0}/{1} available", RdsAvailableCount, RdsCount);
            }
        }

        private bool _favorite = false;
        public bool Favorite
        {
            get
            {
                return _favorite;
            }
            set
            {
                SetProperty(ref _favorite, value);
            }
        }

        /// <summary>
        /// Static option shared by all rows.
        /// </summary>
        private static bool _showFavorite = true;
        public bool ShowFavorite
        {
            get => _showFavorite;
            set => SetProperty(ref _showFavorite, value);
        }

        /// <summary>
        /// Static value shared by all rows. The getter overrides it with Collapsed for the four
        /// gateway-like software types, and the setter notifies only the row it was called on.
        /// </summary>
        private static Visibility _showDiagnosticTool = Visibility.Collapsed;
        public Visibility ShowDiagnosticTool
        {
            get
            {
                if(SrsType == (int)BackendSrsType.Meeting 
                    || SrsType == (int)BackendSrsType.CloudGatewayX64 
                    || SrsType == (int)BackendSrsType.CloudGateway
                    || SrsType == (int)BackendSrsType.Intermediate)
                {
                    return Visibility.Collapsed;
                }
                return _showDiagnosticTool;
            }
            set => SetProperty(ref _showDiagnosticTool, value);
        }

        public string DiagnosticCommand
        {
            get
            {
                // Two fields, for example "RunDiagnosticTool``abc".
                return string.Format("{0}{1}{2}", "RunDiagnosticTool", "``", UUID);
            }
        }

        public string FirstColumnToolTip
        {
            get
            {
                // Starts from Name and adds bullet-separated parts only in single-column layout.
                // With Name "PC1", device "host1" and user "user1" all shown, the result is "PC1 •
                // host1 • user1". In multi-column layout it is just Name.
                string tt = Name;
                if (SingleColumn)
                {
                    if (ShowDeviceNameWhenSingleColumn)
                    {
                        tt = tt + " • " + DeviceName;
                    }

                    if (ShowDisplayNameWhenSingleColumn)
                    {
                        tt = tt + " • " + DisplayName;
                    }

                    // Uses the raw Note, so any line breaks stay in the tooltip, unlike
                    // OneLineNote.
                    if (ShowNote && !string.IsNullOrEmpty(Note))
                    {
                        tt = tt + " • " + Note;
                    }

                    if (ShowSrsVersion && !string.IsNullOrEmpty(SrsVersion))
                    {
                        tt = tt + " • " + SrsVersion;
                    }
                }
                return tt;
            }
        }

        private bool _isGroupItem;
        public bool IsGroupItem
        {
            get { return _isGroupItem; }
            set => SetProperty(ref _isGroupItem, value );
        }

        public int InternalPriority { get; set; }

        public int GroupCustomPriority { get; set; }

        public string GroupKeyName { get; set; }

        public ulong GroupId { get; set; }

        /// <summary>
        /// Static map shared by all rows. It is keyed by string and holds a group ID and whether
        /// that group is expanded.
        /// </summary>
        public static ThreadSafeDictionary<string, (UInt64 groupId, bool isExpanded)> StreamerGroupExpandState = new ThreadSafeDictionary<string, (UInt64 groupId, bool isExpanded)>();

        private int _onlineCount;
        public int OnlineCount
        {
            get
            {
                return _onlineCount;
            }
            set
            {
                if(value != _onlineCount)
                {
                    SetProperty(ref _onlineCount, value);
                    // ConnectionPoolEnabled is derived from this count, so it is notified with it.
                    OnPropertyChanged(nameof(ConnectionPoolEnabled));
                }
            }
        }

        public bool ConnectionPoolEnabled
        {
            // True when at least one member is online, for example a count of 1 gives true.
            get { return OnlineCount > 0; }
        }

        public bool HideFromGroup { get; set; }

        public int SortKeyFavorite
        {
            get
            {
                // 0 for favorites and 1 otherwise, so an ascending sort puts favorites first.
                return Favorite == false ? 1 : 0;
            }
        }

        public int SortKeyOnline
        {
            get
            {
                // 0 for online rows and 1 for offline rows, so an ascending sort puts online rows
                // first.
                return IsOnline == false ? 1 : 0;
            }
        }

        public int SortKeyOS
        {
            get
            {
                // -1 means neither switch matched, and that key sorts before every matched key in
                // ascending order.
                int key = -1;
                // Software type takes precedence over OS: a Meeting row gets 1 whatever its OS is.
                switch (SrsType)
                {
                    case (int)BackendSrsType.Meeting:
                        key = 1;
                        break;
                    case (int)BackendSrsType.CloudGateway:
                        key = 2;
                        break;
                    case (int)BackendSrsType.CloudGatewayX64:
                        key = 3;
                        break;
                    case (int)BackendSrsType.Intermediate:
                        key = 4;
                        break;
                }
                if (key < 0)
                {
                    // Other rows are ranked by OS. OS 3 gets 0, ahead of the gateway types, and OS
                    // 4, 6 and 2 get 5, 6 and 7.
                    switch (OS)
                    {
                        case 3:
                            key = 0;
                            break;
                        case 4:
                            key = 5;
                            break;
                        case 6:
                            key = 6;
                            break;
                        case 2:
                            key = 7;
                            break;
                        default:
                            break;
                    }
                }
                return key;
            }
        }

        public void ConstructSystemToolMenu(ToolMenuItem menu)
        {
            // The menu is attached only if at least one tool would be shown, so
            // SystemToolMenuItems stays null for rows without tools. Each call appends another
            // item, but refresh and binding read only index 0.
            if (ShowTaskManager || ShowServiceManager || ShowRegistryEditor || ShowDeviceManager || ShowRunTask)
            {
                if (SystemToolMenuItems == null)
                {
                    SystemToolMenuItems = new ObservableCollection<ToolMenuItem>();
                }
                SystemToolMenuItems.Add(menu);
            }
        }

        public void RefreshSystemToolMenu()
        {
            // Nothing to refresh when no tool menu was attached.
            if (SystemToolMenuItems == null || SystemToolMenuItems.Count <= 0)
            {
                return;
            }
            // Children are found by their localized resource title, so a child whose title differs
            // is simply skipped.
            ToolMenuItem topMenu = SystemToolMenuItems[0];
            ToolMenuItem menu = null;
            int numItemToEnableContextMenu = 0;
            // Task manager
            menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_PREMIUM_TOOL_TASK_MANAGER; });
            if (menu != null)
            {
                if (ShowTaskManager)
                {
                    numItemToEnableContextMenu += 1;
                    // The action is rewritten only when the tool is allowed, for example
                    // "LaunchSession``abc``13``0". The last field is 0 to 3 for the four tools. A
                    // hidden item keeps whatever action it had before.
                    menu.Action = string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 13, 0);
                }
                menu.IsVisible = ShowTaskManager ? Visibility.Visible : Visibility.Collapsed;
            }
            // Service manager
            menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_PREMIUM_TOOL_SERVICE_MANAGER; });
            if (menu != null)
            {
                if (ShowServiceManager)
                {
                    numItemToEnableContextMenu += 1;
                    menu.Action = string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 13, 1);
                }
                menu.IsVisible = ShowServiceManager ? Visibility.Visible : Visibility.Collapsed;
            }
            // Registry editor
            menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_PREMIUM_TOOL_REGISTRY_EDITOR; });
            if (menu != null)
            {
                if (ShowRegistryEditor)
                {
                    numItemToEnableContextMenu += 1;
                    menu.Action = string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 13, 2);
                }
                menu.IsVisible = ShowRegistryEditor ? Visibility.Visible : Visibility.Collapsed;
            }
            // Device manager
            menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_PREMIUM_TOOL_DEVICE_MANAGER; });
            if (menu != null)
            {
                if (ShowDeviceManager)
                {
                    numItemToEnableContextMenu += 1;
                    menu.Action = string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 13, 3);
                }
                menu.IsVisible = ShowDeviceManager ? Visibility.Visible : Visibility.Collapsed;
            }
            // Run task
            menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_PREMIUM_TOOL_RUN_TASK; });
            if (menu != null)
            {
                if (ShowRunTask)
                {
                    // Run task opens a dialog instead of launching directly; its action has the
                    // form "ShowRunTask``{UUID}``1".
                    numItemToEnableContextMenu += 1;
                    // Need to show run task dialog to get argument
                    menu.Action = string.Format("{0}{1}{2}{1}1", "ShowRunTask", "``", UUID);
                    menu.IsVisible = Visibility.Visible;
                }
                else
                {
                    menu.IsVisible = Visibility.Collapsed;
                }
            }
            // The top menu is wired to this row's command only if at least one entry is enabled.
            if(numItemToEnableContextMenu > 0)
            {
                topMenu.CommandAction = CommandAction;
            }
        }

        public void ConstructCmpt2Menu(ToolMenuItem menu)
        {
            // Only OS 3 rows get this menu, the same OS test that ShowCmpt2Menu uses.
            if(OS != 3)
            {
                return;
            }
            if (Cmpt2MenuItems == null)
            {
                Cmpt2MenuItems = new ObservableCollection<ToolMenuItem>();
            }
            Cmpt2MenuItems.Add(menu);
        }

        public void RefreshCmpt2Menu()
        {
            if (Cmpt2MenuItems == null || Cmpt2MenuItems.Count <= 0)
            {
                return;
            }
            ToolMenuItem topMenu = Cmpt2MenuItems[0];
            // Unlike the system tool menu, the command is bound here without any condition.
            topMenu.CommandAction = CommandAction;
            ToolMenuItem menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_REMOTE_COMMAND_V2_CMD; });
            if (menu != null)
            {
                // Same string as NewCmptCommand. The PowerShell entry below differs only in the
                // last field, 2 instead of 0.
                menu.Action = string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 6, 0);
            }
            menu = topMenu.Children.TryFinding(o => { return o.Title == Resources.IDS_REMOTE_COMMAND_V2_POWER_SHELL; });
            if (menu != null)
            {
                menu.Action = string.Format("{0}{1}{2}{1}{3}{1}{4}", "LaunchSession", "``", UUID, 6, 2);
            }
        }

        /// <summary>
        /// Appends every item of the given collection. A second call adds them again, and only the
        /// first item is refreshed and bound.
        /// </summary>
        public void ConstructServerConnectMenu(ObservableCollection<ToolMenuItem> menu)
        {
            if (ServerConnectMenuItems == null)
            {
                ServerConnectMenuItems = new ObservableCollection<ToolMenuItem>();
            }
            foreach (var item in menu)
            {
                ServerConnectMenuItems.Add(item);
            }
        }

        public void RefreshServerConnectMenu()
        {
            if(ServerConnectMenuItems == null || ServerConnectMenuItems.Count <= 0)
            {
                return;
            }
            // Each child is matched by ModelName, and unknown names are left unchanged.
            foreach (ToolMenuItem children in ServerConnectMenuItems[0].Children)
            {
                switch (children.ModelName)
                {
                    case "RemoteSession":
                        // Most entries share one rule: hidden when the team role check for Max and
                        // Member passes or more than one row is selected, otherwise the matching
                        // Show property decides.
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowRemoteButton;
                        }
                        break;
                    case "FileTransferSession":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowFileTransferButton;
                        }
                        break;
                    case "ChatSession":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowChatButton;
                        }
                        break;
                    case "Cmpt2Button":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowCmptButton;
                        }
                        break;
                    case "Cmpt2Menu":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowCmpt2Menu;
                        }
                        break;
                    case "SSHSession":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowSSHButton;
                        }
                        break;
                    case "SystemTools":
                        if(TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            // Run task is part of this check, matching ConstructSystemToolMenu.
                            if (ShowTaskManager || ShowServiceManager || ShowRegistryEditor || ShowDeviceManager || ShowRunTask)
                            {
                                children.IsVisible = Visibility.Visible;
                            }
                            else
                            {
                                children.IsVisible = Visibility.Collapsed;
                            }
                        }
                        break;
                    case "DiagnosticSession":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = ShowDiagnosticTool;
                        }
                        break;
                    case "SplitSessions":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            // SplitSessions and GearInfo have no permission check and are visible
                            // whenever the shared rule does not hide them.
                            children.IsVisible = Visibility.Visible;
                        }
                        break;
                    case "GearInfo":
                        if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = Visibility.Visible;
                        }
                        break;
                    case "AddFavorites":
                        // Hidden only when exactly one row is selected and it is already a
                        // favorite. With several rows selected, both add and remove are visible.
                        if (SelectedCount == 1 && Favorite == true)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = Visibility.Visible;
                        }
                        break;
                    case "RemoveFavorites":
                        if (SelectedCount == 1 && Favorite == false)
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        else
                        {
                            children.IsVisible = Visibility.Visible;
                        }
                        break;
                    case "SplitShortcut":
                    case "AddShortcut":
                        // Shortcut menus follow their own rules in DetermineShareMenuVisibility.
                        DetermineShareMenuVisibility(children);
                        break;
                    case "AssignGroup":
                    case "SplitAssignGroup":
                        // Group assignment depends only on the team feature and not on the
                        // selection count.
                        if (TeamFeaturesInfo?.IsSupportGroupAssign(TeamTypeCode.STB) == true)
                        {
                            children.IsVisible = Visibility.Visible;
                        }
                        else
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        private void DetermineShareMenuVisibility(ToolMenuItem topMenu)
        {
            if(topMenu == null)
            {
                return;
            }
            // Shortcut actions carry one UUID, so the whole menu is hidden unless exactly one row
            // is selected.
            if(SelectedCount != 1)
            {
                topMenu.IsVisible = Visibility.Collapsed;
                return;
            }
            topMenu.IsVisible = Visibility.Visible;
            // True for the four gateway-like software types. It makes IsSupportSessionType also
            // require the capability bit; for other types only access and team support count.
            bool inteCase = false;
            switch (SrsType)
            {
                case (int)BackendSrsType.Meeting:
                case (int)BackendSrsType.CloudGateway:
                case (int)BackendSrsType.CloudGatewayX64:
                case (int)BackendSrsType.Intermediate:
                    inteCase = true;
                    break;
                default:
                    break;
            }
            foreach (ToolMenuItem children in topMenu.Children)
            {
                switch (children.ModelName)
                {
                    case "AddShortcutRemote":
                        // The remote shortcut is shown for every type except CloudGateway, and the
                        // SSH shortcut below is the opposite.
                        children.IsVisible = SrsType == (int)BackendSrsType.CloudGateway ? Visibility.Collapsed : Visibility.Visible;
                        break;
                    case "AddShortcutFileTransfer":
                        if (IsSupportSessionType(SessionTypeDefs.File, inteCase))
                        {
                            children.IsVisible = Visibility.Visible;
                        }
                        else
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        break;
                    case "AddShortcutSSH":
                        children.IsVisible = SrsType == (int)BackendSrsType.CloudGateway ? Visibility.Visible : Visibility.Collapsed;
                        break;
                    case "AddShortcutCmpt2Mac":
                        // Shown only for OS 4 rows and only when ShowCmptButton allows it. The Top
                        // entry below uses OS 3 and ShowCmpt2Menu instead.
                        if (OS == 4)
                        {
                            if(TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                            {
                                children.IsVisible = Visibility.Collapsed;
                            }
                            else
                            {
                                children.IsVisible = ShowCmptButton;
                            }
                        }
                        else
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        break;
                    case "AddShortcutCmpt2Top":
                        if(OS == 3)
                        {
                            if (TeamFeaturesInfo?.IsTeamRole(TeamTypeCode.Max, TeamUserRole.Member) == true || SelectedCount > 1)
                            {
                                children.IsVisible = Visibility.Collapsed;
                            }
                            else
                            {
                                children.IsVisible = ShowCmpt2Menu;
                            }
                        }
                        else
                        {
                            children.IsVisible = Visibility.Collapsed;
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        public void MenuCommandBinding()
        {
            // Requires the server-connect menu. Each child of its first item gets this row's
            // action string, chosen by ModelName.
            if (ServerConnectMenuItems == null || ServerConnectMenuItems.Count <= 0)
            {
                return;
            }
            foreach (ToolMenuItem item in ServerConnectMenuItems[0].Children)
            {
                switch (item.ModelName)
                {
                    case "RemoteSession":
                        item.Action = NewRemoteCommand;
                        break;
                    case "FileTransferSession":
                        item.Action = NewFileTransferCommand;
                        break;
                    case "ChatSession":
                        item.Action = NewChatCommand;
                        break;
                    case "Cmpt2Button":
                        item.Action = NewCmptCommand;
                        break;
                    case "Cmpt2Menu":
                        // Copies actions from the Cmpt2 menu built earlier by RefreshCmpt2Menu, so
                        // that refresh must run first. Each child takes the action of the entry
                        // with the same title.
                        if (Cmpt2MenuItems == null || Cmpt2MenuItems.Count <= 0)
                        {
                            // continue leaves the switch and moves to the next child of the outer
                            // loop.
                            continue;
                        }
                        foreach (ToolMenuItem children in item.Children)
                        {
                            var menu = ToolMenuItem.FindWithTitle(Cmpt2MenuItems[0].Children, children.Title);
                            if(menu != null)
                            {
                                children.Action = menu.Action;
                            }
                        }
                        break;
                    case "SSHSession":
                        item.Action = NewSSHCommand;
                        break;
                    case "SystemTools":
                        if (SystemToolMenuItems == null || SystemToolMenuItems.Count <= 0)
                        {
                            continue;
                        }
                        // Same as Cmpt2Menu: the actions come from RefreshSystemToolMenu, and each
                        // child takes the action of its matching title.
                        foreach (ToolMenuItem children in item.Children)
                        {
                            var menu = ToolMenuItem.FindWithTitle(SystemToolMenuItems[0].Children, children.Title);
                            if (menu != null)
                            {
                                children.Action = menu.Action;
                            }
                        }
                        break;
                    case "DiagnosticSession":
                        item.Action = DiagnosticCommand;
                        break;
                    case "GearInfo":
                        item.Action = GearInfoCommand;
                        break;
                    case "AddFavorites":
                        // With several rows selected the UUID field is empty, giving
                        // "UserPreference````1". The last field is 1 to add and 0 to remove.
                        item.Action = string.Format("{0}{2}{1}{2}1", "UserPreference", SelectedCount > 1 ? "" : UUID, "``");
                        break;
                    case "RemoveFavorites":
                        item.Action = string.Format("{0}{2}{1}{2}0", "UserPreference", SelectedCount > 1 ? "" : UUID, "``");
                        break;
                    case "AddShortcut":
                        foreach(ToolMenuItem children in item.Children)
                        {
                            switch (children.ModelName)
                            {
                                case "AddShortcutRemote":
                                    // CloudGateway rows get no remote shortcut action, matching
                                    // the item that DetermineShareMenuVisibility hides for them.
                                    if(SrsType != (int)BackendSrsType.CloudGateway)
                                    {
                                        children.Action = string.Format("{0}{3}{1}{3}{2}", "AddShortcut", UUID, 0, "``");
                                    }
                                    break;
                                case "AddShortcutFileTransfer":
                                    // The last field depends on the shortcut: 3 for file transfer,
                                    // 5 for SSH, 2 for AddShortcutCmpt2Mac and AddShortcutCmpt2,
                                    // and 6 for AddShortcutCmpt2PowerShell.
                                    children.Action = string.Format("{0}{3}{1}{3}{2}", "AddShortcut", UUID, 3, "``");
                                    break;
                                case "AddShortcutSSH":
                                    children.Action = string.Format("{0}{3}{1}{3}{2}", "AddShortcut", UUID, 5, "``");
                                    break;
                                case "AddShortcutCmpt2Mac":
                                    children.Action = string.Format("{0}{3}{1}{3}{2}", "AddShortcut", UUID, 2, "``");
                                    break;
                                case "AddShortcutCmpt2Top":
                                    foreach (ToolMenuItem subChildren in children.Children)
                                    {
                                        switch(subChildren.ModelName)
                                        {
                                            case "AddShortcutCmpt2":
                                                subChildren.Action = string.Format("{0}{3}{1}{3}{2}", "AddShortcut", UUID, 2, "``");
                                                break;
                                            case "AddShortcutCmpt2PowerShell":
                                                subChildren.Action = string.Format("{0}{3}{1}{3}{2}", "AddShortcut", UUID, 6, "``");
                                                break;
                                        }
                                    }
                                    break;
                            }
                        }
                        break;
                    case "AssignGroup":
                        // Multi-row selections send an empty category, giving "ShowAssignGroup``".
                        item.Action = string.Format("{0}{1}{2}", "ShowAssignGroup", "``", SelectedCount > 1 ? "" : Category);
                        break;
                }
            }
        }

        public bool IsSupportSessionType(SessionTypeDefs sessionType, bool checkSrsCapability)
        {
            // Returns false when no team features are known.
            bool isSupport = false;
            if(TeamFeaturesInfo != null)
            {
                // Defaults for unlisted session types are access bit 17, capability bit 182 and no
                // team support, so those types return false.
                uint accessIndex = 17;
                bool isTeamSupport = false;
                uint capabilityIndex = 182;
                switch (sessionType)
                {
                    case SessionTypeDefs.Remote:
                        accessIndex = 0;
                        capabilityIndex = 21;
                        break;
                    case SessionTypeDefs.File:
                        accessIndex = 1;
                        isTeamSupport = TeamFeaturesInfo.IsSupportOffSessionFileTransfer();
                        capabilityIndex = 22;
                        break;
                    case SessionTypeDefs.Cmpt:
                        accessIndex = 3;
                        isTeamSupport = TeamFeaturesInfo.IsSupportCommandPrompt();
                        capabilityIndex = 27;
                        break;
                    case SessionTypeDefs.CmptV2PowerShellX64:
                        accessIndex = 3;
                        isTeamSupport = TeamFeaturesInfo.IsSupportCommandPrompt();
                        capabilityIndex = 150;
                        break;
                    case SessionTypeDefs.Ssh:
                        accessIndex = 14;
                        isTeamSupport = TeamFeaturesInfo.IsSupportSSH();
                        capabilityIndex = 118;
                        break;
                    default:
                        break;
                }
                var access = AccessPermissionFlags?.IsFlagOn(accessIndex) == true;
                // Read unconditionally even when it is unused; a null CapabilityFlags counts as
                // no capability.
                var capability = CapabilityFlags?.IsFlagOn(capabilityIndex) == true;
                // Access and team support are always required; the capability bit is required only
                // when checkSrsCapability is true. File with the flag on needs access bit 1,
                // off-session file transfer support and capability bit 22.
                isSupport = access && isTeamSupport;
                if (checkSrsCapability)
                {
                    isSupport &= capability;
                }
            }
            return isSupport;
        }

        public void InvalidateMenuIcons()
        {
            // Passes both tool menu collections, and either may still be null if its Construct
            // method never added a menu.
            UIOperation.InvalidateMenuIcons(SystemToolMenuItems);
            UIOperation.InvalidateMenuIcons(Cmpt2MenuItems);
        }

        /// <summary>
        /// Static settings shared by all rows.
        /// </summary>
        public static bool DefaultGroupExpandedState { get; set; } = true;
        public static string LastStreamerIdThatMouseLeft { get; set; } = string.Empty;

        private bool _isPlaceholder;
        public bool IsPlaceholder
        {
            get { return _isPlaceholder; }
            set => SetProperty(ref _isPlaceholder, value);
        }
    }
}
