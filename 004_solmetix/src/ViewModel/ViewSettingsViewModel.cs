/*
 * Holds the display options for a list of computers: which columns are shown, which column
 * checkboxes are enabled, and whether the list is in single, multi or auto view. Column flags live
 * in two bool arrays indexed by ColumnId. Most option setters raise PropertyChanged under a
 * COMMAND_ACTION_* name and then run CommandAction with that same string. CommandAction calls
 * Execute, which passes the string and this instance to ClickHandler, so the handler can read the
 * new state back from this view model. Construction fills the column header map, sets the default
 * flags and selects Auto through InitViewList.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using solmetix.Utilities;
using solmetix.ViewModel;
using solmetix.Properties;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.ComponentModel;


namespace solmetix.ViewModel
{
    public class ViewSettingsViewModel : ObservableObject
    {
        /// <summary>
        /// Values index _showColumn and _enableCheckbox, so they must stay contiguous from 0; Max
        /// (10) is the array length, not a column.
        /// </summary>
        public enum ColumnId
        {
            Name = 0,
            Favorite,
            DeviceName,
            Category,
            Description,
            SrsVersion,
            WANIPAddress,
            LANIPAddress,
            LogonUser,

            /// <summary>
            /// Not a column of its own but a flag slot read by ShowUserNameWithDomain; true means
            /// the logon user is shown without its domain.
            /// </summary>
            UserNameOnly,
            Max,

        };

        public enum LogonUserDisplayFormat
        {
            None = 0,
            NameWithDomain,
            OnlyName
        };

        public enum ViewId
        {
            Single = 0,
            Multi,
            Auto
        }

        public class ViewTypeItem  
        {
            public ViewId Id { get; set; }

            public string DisplayName { get; set; }
        };

        /// <summary>
        /// Each string is both the PropertyChanged name raised by the matching property and the
        /// parameter that ClickHandler receives, so it must keep matching that property's name.
        /// </summary>
        public const string COMMAND_ACTION_GROUP_VIEW = "GroupView";
        public const string COMMAND_ACTION_COMPACT_VIEW = "CompactView";
        public const string COMMAND_ACTION_SINGLE_COLUMN_VIEW = "SingleColumnView";
        public const string COMMAND_ACTION_AUTO_SINGLE_COLUMN_VIEW = "AutoSingleColumnView";
        public const string COMMAND_ACTION_SAVE_ORIGINAL_WIDTH_FOR_FIRST_COLUMN = "SaveOriginalWidthForFirstColumn";
        public const string COMMAND_ACTION_RESTORE_ORIGINAL_WIDTH_FOR_FIRST_COLUMN = "RestoreOriginalWidthForFirstColumn";
        public const string COMMAND_ACTION_SHOW_LOGON_USER = "ShowLogonUser";
        public const string COMMAND_ACTION_SHOW_DEVICE_NAME = "ShowDeviceName";
        public const string COMMAND_ACTION_SHOW_CATEGORY = "ShowCategory";
        public const string COMMAND_ACTION_SHOW_WAN_IP = "ShowWANIP";
        public const string COMMAND_ACTION_SHOW_LAN_IP = "ShowLANIP";
        public const string COMMAND_ACTION_SHOW_DESCRIPTION = "ShowDescription";
        public const string COMMAND_ACTION_SHOW_SRS_VERSION = "ShowSrsVersion";
        public const string COMMAND_ACTION_SHOW_FAVORITE = "ShowFavorite";

        ////////////////////////////////////////////////////////////////////////
        // VARIABLES
        ////////////////////////////////////////////////////////////////////////
        public MessageBoxClickDelegate ClickHandler;
        /// <summary>
        /// Static, so every instance shares it and each constructor writes the same entries again;
        /// Favorite and UserNameOnly are never given a header.
        /// </summary>
        public static ThreadSafeDictionary<ColumnId, string> ColumnIdNameMap = new ThreadSafeDictionary<ColumnId, string>();

        private bool _isSupportShowNotes = false;
        private bool _isGroupView = true;
        private bool _isCompactView = false;
        private bool _isSingleColumnView = false;
        private bool _autoSingleColumnView = false;
        private bool _isScheduleAccessMode = false;


        /// <summary>
        /// Casts the raw int to ColumnId without a range check; an id with no entry, such as
        /// Favorite, UserNameOnly, Max or any out-of-range number, yields string.Empty.
        /// </summary>
        public string HeaderNameFromColumnId(int cid)
        {
            var result = string.Empty;
            if (ColumnIdNameMap.TryGetValue((ColumnId)cid, out string value))
            {
                result = value;
            }

            return result;
        }

        ////////////////////////////////////////////////////////////////////////
        // OBJECT CLASSES
        ////////////////////////////////////////////////////////////////////////

        bool[] _showColumn = new bool[(int)ColumnId.Max];
        /// <summary>
        /// One entry per ColumnId below Max; read through the Enable* properties, and written by
        /// SetView whenever the view changes.
        /// </summary>
        bool[] _enableCheckbox = new bool[(int)ColumnId.Max];

        ////////////////////////////////////////////////////////////////////////
        // CONSTRUCTOR
        ////////////////////////////////////////////////////////////////////////
        public ViewSettingsViewModel()
        {
            // Headers come from localized resources.
            ColumnIdNameMap.AddOrUpdate(ColumnId.Name, Resources.IDS_COMPUTER_LIST_NAME);
            ColumnIdNameMap.AddOrUpdate(ColumnId.DeviceName, Resources.IDS_SRVSET_DEV_NAME);
            ColumnIdNameMap.AddOrUpdate(ColumnId.Category, Resources.IDS_COMPUTER_LIST_GROUP);
            ColumnIdNameMap.AddOrUpdate(ColumnId.LogonUser, Resources.IDS_SRVSET_OS_LOGON);
            ColumnIdNameMap.AddOrUpdate(ColumnId.Description, Resources.IDS_SESSION_NOTE_TXT_NOTES_HEADER);
            ColumnIdNameMap.AddOrUpdate(ColumnId.WANIPAddress, Resources.IDS_SRVSET_IP);
            ColumnIdNameMap.AddOrUpdate(ColumnId.LANIPAddress, Resources.IDS_SRVSET_PRIVATE_IP);
            ColumnIdNameMap.AddOrUpdate(ColumnId.SrsVersion, Resources.IDS_SRVSET_VERSION);

            // Execute ignores null or empty strings; while ClickHandler is unset, actions run but
            // reach nobody.
            CommandAction = new RelayCommand<string>(Execute);

            for (int i = 0; i < (int)ColumnId.Max; i++)
            {
                switch (i)
                {
                    // These five start hidden; all others start shown. UserNameOnly starting false
                    // makes ShowUserNameWithDomain start true.
                    case (int)ColumnId.DeviceName:
                    case (int)ColumnId.Description:
                    case (int)ColumnId.SrsVersion:
                    case (int)ColumnId.LogonUser:
                    case (int)ColumnId.UserNameOnly:
                        _showColumn[i] = false;
                        break;
                    default:
                        _showColumn[i] = true;
                        break;
                }

                // Every checkbox starts enabled; SetView below then adjusts them for the chosen
                // view.
                _enableCheckbox[i] = true;
            }

            // Runs last so the arrays are already filled when SetView writes the Enable* flags for
            // the initial Auto view.
            InitViewList();
        }

        ////////////////////////////////////////////////////////////////////////
        // PROPERTIES
        ////////////////////////////////////////////////////////////////////////

        public ICommand CommandAction { get; }


        public bool IsSupportShowNotes
        {
            get { return _isSupportShowNotes; }
            set
            {
                // Raises EnableDescription and ShowDescription rather than this property's own
                // name, because both of those getters AND their flag with this value and bindings
                // to them must re-read.
                SetProperty(ref _isSupportShowNotes, value, nameof(EnableDescription));
                OnPropertyChanged(COMMAND_ACTION_SHOW_DESCRIPTION);
            }
        }

        public bool GroupView
        {
            get { return _isGroupView; }
            set
            {
                // Unlike SingleColumnView, this setter, CompactView and AutoSingleColumnView run
                // their action on every set, even when the value did not change.
                SetProperty(ref _isGroupView, value, COMMAND_ACTION_GROUP_VIEW);
                CommandAction.Execute(COMMAND_ACTION_GROUP_VIEW);
            }
        }

        public bool CompactView
        {
            get { return _isCompactView; }
            set
            {
                SetProperty(ref _isCompactView, value, COMMAND_ACTION_COMPACT_VIEW);
                CommandAction.Execute(COMMAND_ACTION_COMPACT_VIEW);
            }
        }

        public bool SingleColumnView
        {
            get { return _isSingleColumnView; }
            set
            {
                // The guard keeps SetView from firing the action again when the view is reselected
                // with the same column mode.
                if (_isSingleColumnView != value)
                {
                    SetProperty(ref _isSingleColumnView, value, COMMAND_ACTION_SINGLE_COLUMN_VIEW);
                    CommandAction.Execute(COMMAND_ACTION_SINGLE_COLUMN_VIEW);
                }
            }
        }

        public bool AutoSingleColumnView
        {
            get { return _autoSingleColumnView; }
            set
            {
                SetProperty(ref _autoSingleColumnView, value, COMMAND_ACTION_AUTO_SINGLE_COLUMN_VIEW);
                CommandAction.Execute(COMMAND_ACTION_AUTO_SINGLE_COLUMN_VIEW);
            }
        }

        public ObservableCollection<ViewTypeItem> ViewList { get; set; }

        private int _selectedView = -1;

        public int SelectedView
        {
            get { return _selectedView; }
            set
            {
                if(_selectedView != value)
                {
                    // Computed from the old value before it is overwritten. Single to Multi: 0 to
                    // 1 sets the flag, then SetView(Multi) clears SingleColumnView, and only after
                    // that is the first column's width restored.
                    bool bShouldRestore = ((_selectedView == (int)ViewId.Single) && (value != (int)ViewId.Single))? true : false;

                    // Entering Single from any other view saves the first column's width before
                    // SetView(Single) turns single-column mode on. Starting from the initial -1
                    // and choosing Single also saves.
                    if ((_selectedView != (int)ViewId.Single) && (value == (int)ViewId.Single))
                    {
                        CommandAction.Execute(COMMAND_ACTION_SAVE_ORIGINAL_WIDTH_FOR_FIRST_COLUMN);
                    }

                    SetProperty(ref _selectedView, value, nameof(SelectedView));
                    // SetView(Auto) leaves SingleColumnView as it was, so going from Single to
                    // Auto keeps single-column mode while still running the restore action.
                    SetView((ViewId)value);
                    // ViewDescription is derived from SelectedView and has no setter, so its
                    // change is raised by hand.
                    OnPropertyChanged(nameof(ViewDescription));

                    if (bShouldRestore) 
                    {
                        CommandAction.Execute(COMMAND_ACTION_RESTORE_ORIGINAL_WIDTH_FOR_FIRST_COLUMN);
                    }
                }
            }
        }

        public bool IsScheduleAccessMode
        {
            get { return _isScheduleAccessMode; }
            set { SetProperty(ref _isScheduleAccessMode, value, nameof(IsScheduleAccessMode)); }
        }

        public string ViewDescription
        {
            get
            {
                // Returned for any value outside 0 to 2, such as -1 before InitViewList selects a
                // view.
                string result = "??";
                switch (SelectedView)
                {
                    case (int)ViewId.Single:
                        result = Resources.IDS_VIEW_SINGLE_COLUMN_DESC;
                        break;
                    case (int)ViewId.Multi:
                        result = Resources.IDS_VIEW_MULTI_COLUMN_DESC;
                        break;
                    case (int)ViewId.Auto:
                        result = Resources.IDS_VIEW_AUTO_MODE_DESC;
                        break;
                }
                return result;
            }
        }        

        public bool ShowFavorite
        {
            get { return _showColumn[(int)ColumnId.Favorite]; }
            set
            {
                if (_showColumn[(int)ColumnId.Favorite] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.Favorite], value, COMMAND_ACTION_SHOW_FAVORITE);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_FAVORITE);
                }
            }
        }

        public bool ShowDeviceName
        {
            get { return _showColumn[(int)ColumnId.DeviceName]; }
            set
            {
                if (_showColumn[(int)ColumnId.DeviceName] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.DeviceName], value, COMMAND_ACTION_SHOW_DEVICE_NAME);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_DEVICE_NAME);
                }
            }
        }

        public bool ShowCategory
        {
            get { return _showColumn[(int)ColumnId.Category]; }
            set
            {
                if (_showColumn[(int)ColumnId.Category] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.Category], value, COMMAND_ACTION_SHOW_CATEGORY);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_CATEGORY);
                }
            }
        }

        public bool ShowWANIP
        {
            get { return _showColumn[(int)ColumnId.WANIPAddress]; }
            set
            {
                if (_showColumn[(int)ColumnId.WANIPAddress] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.WANIPAddress], value, COMMAND_ACTION_SHOW_WAN_IP);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_WAN_IP);
                }
            }
        }

        public bool ShowLANIP
        {
            get { return _showColumn[(int)ColumnId.LANIPAddress]; }
            set
            {
                if (_showColumn[(int)ColumnId.LANIPAddress] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.LANIPAddress], value, COMMAND_ACTION_SHOW_LAN_IP);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_LAN_IP);
                }
            }
        }

        public bool ShowDescription
        {
            // The getter also needs IsSupportShowNotes, but the setter compares and stores only
            // the raw flag. Setting true while notes are unsupported stores true yet still reads
            // false until support is turned on.
            get { return _showColumn[(int)ColumnId.Description] && IsSupportShowNotes; }
            set
            {
                if (_showColumn[(int)ColumnId.Description] != value)
                {
                    // Raised as ShowDescription; IsSupportShowNotes raises the same name when it
                    // changes.
                    SetProperty(ref _showColumn[(int)ColumnId.Description], value, COMMAND_ACTION_SHOW_DESCRIPTION);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_DESCRIPTION);
                }
            }
        }

        public bool ShowLogonUser
        {
            get { return _showColumn[(int)ColumnId.LogonUser]; }
            set
            {
                if (_showColumn[(int)ColumnId.LogonUser] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.LogonUser], value, COMMAND_ACTION_SHOW_LOGON_USER);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_LOGON_USER);
                }
            }
        }

        public bool ShowUserNameWithDomain
        {
            // Stored inverted in the UserNameOnly slot.
            get { return !_showColumn[(int)ColumnId.UserNameOnly]; }
            set
            {
                // Equal values here mean the inverted state differs. With the slot false (domain
                // shown), setting false matches, stores true, and the getter then returns false.
                if (_showColumn[(int)ColumnId.UserNameOnly] == value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.UserNameOnly], !value, nameof(ShowUserNameWithDomain));
                    // Reuses the logon-user action, so the handler must re-read both ShowLogonUser
                    // and ShowUserNameWithDomain when it gets that string.
                    CommandAction.Execute(COMMAND_ACTION_SHOW_LOGON_USER);
                }

            }
        }

        public bool ShowSrsVersion
        {
            get { return _showColumn[(int)ColumnId.SrsVersion]; }
            set
            {
                if (_showColumn[(int)ColumnId.SrsVersion] != value)
                {
                    SetProperty(ref _showColumn[(int)ColumnId.SrsVersion], value, COMMAND_ACTION_SHOW_SRS_VERSION);
                    CommandAction.Execute(COMMAND_ACTION_SHOW_SRS_VERSION);
                }
            }
        }

        // CheckBox Enable
        public bool EnableCategory
        {
            get { return _enableCheckbox[(int)ColumnId.Category]; }
            set { SetProperty(ref _enableCheckbox[(int)ColumnId.Category], value, nameof(EnableCategory)); }
        }

        public bool EnableDescription
        {
            // ANDed with IsSupportShowNotes like ShowDescription; a stored true still reads false
            // while notes are unsupported.
            get { return _enableCheckbox[(int)ColumnId.Description] && IsSupportShowNotes; }
            set { SetProperty(ref _enableCheckbox[(int)ColumnId.Description], value, nameof(EnableDescription)); }
        }

        public bool EnableWANIPAddress
        {
            get { return _enableCheckbox[(int)ColumnId.WANIPAddress]; }
            set { SetProperty(ref _enableCheckbox[(int)ColumnId.WANIPAddress], value, nameof(EnableWANIPAddress)); }
        }

        public bool EnableLANIPAddress
        {
            get { return _enableCheckbox[(int)ColumnId.LANIPAddress]; }
            set { SetProperty(ref _enableCheckbox[(int)ColumnId.LANIPAddress], value, nameof(EnableLANIPAddress)); }
        }

        public bool EnableSrsVersion
        {
            get { return _enableCheckbox[(int)ColumnId.SrsVersion]; }
            set { SetProperty(ref _enableCheckbox[(int)ColumnId.SrsVersion], value, nameof(EnableSrsVersion)); }
        }

        private void Execute(string param)
        {
            if (string.IsNullOrEmpty(param))
            {
                return;
            }
            // The handler gets the action name plus this instance; a null handler makes every
            // action a no-op.
            ClickHandler?.Invoke(param, this);
        }


        public void InitViewList()
        {
            // The collection is created once and then refilled, so bindings keep the same instance
            // across later calls.
            if (ViewList == null)
            {
                ViewList = new ObservableCollection<ViewTypeItem>();
            }

            ViewList.Clear();

            // Added in ViewId order, so each item's position equals its Id's numeric value (0, 1,
            // 2).
            ViewList.Add(new ViewTypeItem()
            {
                Id = ViewId.Single,
                DisplayName = Resources.IDS_VIEW_SINGLE_COLUMN
            });
            ViewList.Add(new ViewTypeItem()
            {
                Id = ViewId.Multi,
                DisplayName = Resources.IDS_VIEW_MULTI_COLUMN
            });
            ViewList.Add(new ViewTypeItem()
            {
                Id = ViewId.Auto,
                DisplayName = Resources.IDS_VIEW_AUTO_MODE
            });

            // If Auto is already selected, the SelectedView guard skips SetView and no width save
            // or restore runs.
            SelectedView = (int)ViewId.Auto;
        }

        public void SetView(ViewId id)
        {
            //0: Single, 1: Multi, 2: Auto
            switch (id)
            {
                // Single disables the category and both IP checkboxes but enables notes and
                // version, then turns single-column mode on.
                case ViewId.Single:
                    EnableCategory = false;
                    EnableDescription = true;
                    EnableWANIPAddress = false;
                    EnableLANIPAddress = false;
                    EnableSrsVersion = true;
                    SingleColumnView = true;
                    break;
                case ViewId.Auto:
                    // The negation makes all four flags true; Auto leaves EnableDescription and
                    // SingleColumnView as the previous view left them.
                    bool controlsShouldEnabled = false;
                    EnableCategory = !controlsShouldEnabled;
                    EnableWANIPAddress = !controlsShouldEnabled;
                    EnableLANIPAddress = !controlsShouldEnabled;
                    EnableSrsVersion = !controlsShouldEnabled;
                    break;
                // Any id other than Single or Auto, including an out-of-range cast, is treated as
                // Multi.
                case ViewId.Multi:
                default:
                    EnableCategory = true;
                    EnableDescription = true;
                    EnableWANIPAddress = true;
                    EnableLANIPAddress = true;
                    EnableSrsVersion = true;
                    SingleColumnView = false;
                    break;
            }
        }
    }
}
