using ChromeTabs;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics;
using System.Linq;
using System.Management;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Threading;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using static solmetix.Utilities.PerformanceCounter;
using System.Text.Json;
using System.Net.Http;

namespace solmetix.ViewModel
{
    /// <summary>
    /// The computer list tab. This class is the data & code behind module of the computer list tab.
    /// </summary>
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
	{
		#region Const Value

		public const string GROUP_NAME_DEFAULT = "Default"; // default group name.
		public const string MODELNAME_MENU_COMPUTER_LIST = "MenuComputerList"; // menu item module name - computer list.
		public const string MODELNAME_MENU_SCHEDULED_ACCESS = "MenuScheduledAccess"; // menu item module name - scheduled access.
		public const string RADIOGROUP_STATUS_FILTER = "StatusFilter"; // menu radio group name - status filter.
		public const string MODELNAME_MENU_STATUS_ALL = "StatusAll"; // menu item module name - all status.
		public const string MODELNAME_MENU_STATUS_ONLINE = "StatusOnline"; // menu item module name - status online.
		public const string MODELNAME_MENU_STATUS_OFFLINE = "StatusOffline"; // menu item module name - status offline.
        public const string MODELNAME_MENU_STATUS_CONNECTING = "StatusConnecting"; // menu item module name - status connecting.
		public const string RADIOGROUP_SORT_BY_GROUP = "SortByGroup"; // menu radio group name - sort by group field.
		public const string MODELNAME_MENU_SORT_BY_GROUP_ASCENDING = "SortByGroupAscending"; // menu item module name - ascending sorting by group.
		public const string MODELNAME_MENU_SORT_BY_GROUP_DESCENDING = "SortByGroupDescending"; // menu item module name - descending sorting by group.
		public const string RADIOGROUP_SORT_BY_COLUMN = "SortByColumn"; // menu radio group name - sort by column field.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_COMPUTER_NAME = "SortByColumnComputerName"; // menu item module name - sort by name of column.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_DEVICE_NAME = "SortByColumnDeviceName"; // menu item module name - sort by device name of column.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_GROUP = "SortByColumnGroup"; // menu item module name - sort by name of group.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_LOGGEDIN_USER = "SortByColumnLoggedInUser"; // menu item module name - sort by name of logged in user.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_NOTES = "SortByColumnNotes"; // menu item module name - sort by name of notes.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_WANIP = "SortByColumnWANIP"; // menu item module name - sort by name of WAN IP.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_LANIP = "SortByColumnLANIP"; // menu item module name - sort by name of LAN IP.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_STREAMER_VERSION = "SortByColumnStreamerVersion"; // menu item module name - sort by name of streamer version.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_FAVORITES = "SortByColumnFavorites"; // menu item module name - sort by name of favorites.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_OS = "SortByColumnOS"; // menu item module name - sort by OS name.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_ONLINE = "SortByColumnOnline"; // menu item module name - sort by name of online.
		public const string RADIOGROUP_SORT_BY_COLUMN_DIRECTION = "SortByColumnDirection"; // menu radio group name - sort by column direction.
		public const string MODELNAME_MENU_SORT_BY_COLUMN_ASCEDNDING = "SortByColumnDirectionAscending"; // menu item module name - column Ascending.
        public const string MODELNAME_MENU_SORT_BY_COLUMN_DESCEDNDING = "SortByColumnDirectionDescending"; // menu item module name - column Descending.
		public const string MODELNAME_MENU_INBOX = "Inbox"; // menu item module name - service desk inbox module.
		public const string MODELNAME_MENU_REMOTE_SESSION = "RemoteSession"; // menu item module name - remote session.
		public const string MODELNAME_MENU_FILE_TRANSFER_SESSION = "FileTransferSession"; // menu item module name - file transfer session.
		public const string MODELNAME_MENU_CHAT_SESSION = "ChatSession"; // menu item module name - chat session.
		public const string MODELNAME_MENU_CMPT2_BUTTON = "Cmpt2Button"; // menu item module name - CMPTv2 session.
		public const string MODELNAME_MENU_CMPT2 = "Cmpt2Menu"; // menu item module name - CMPTv2 session.
		public const string MODELNAME_MENU_SSH_SESSION = "SSHSession"; // menu item module name - SSH session.
		public const string MODELNAME_MENU_SYSTEM_TOOLS = "SystemTools"; // menu item module name - system tools.
		public const string MODELNAME_MENU_DIAGNOSTIC_SESSION = "DiagnosticSession"; // menu item module name - diagnostic session.
		public const string MODELNAME_MENU_GEAR_INFO = "GearInfo"; // menu item module name - gear info.
		public const string MODELNAME_MENU_SPLIT_SESSIONS = "SplitSessions"; // menu item module name - Sessions menu.
		public const string MODELNAME_MENU_ADD_FAVORITES = "AddFavorites"; // menu item module name - add favorites.
		public const string MODELNAME_MENU_REMOVE_FAVORITES = "RemoveFavorites"; // menu item module name - remove favorites.
		public const string MODELNAME_MENU_SPLIT_SHORTCUT = "SplitShortcut"; // menu item module name - shortcut menu.
		public const string MODELNAME_MENU_ADD_SHORTCUT = "AddShortcut"; // menu item module name - add all shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_REMOTE = "AddShortcutRemote"; // menu item module name - add remote shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_FILE_TRANSFER = "AddShortcutFileTransfer"; // menu item module name - add file transfer shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_SSH = "AddShortcutSSH"; // menu item module name - add SSH shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_CMPT2_MAC = "AddShortcutCmpt2Mac"; // menu item module name - add cmpt2-mac shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_CMPT2_TOP = "AddShortcutCmpt2Top"; // menu item module name - add cmpt2-top shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_CMPT2 = "AddShortcutCmpt2"; // menu item module name - add CMPTv2 shortcut.
		public const string MODELNAME_MENU_ADD_SHORTCUT_CMPT2_POWERSHELL = "AddShortcutCmpt2PowerShell"; // menu item module name - add Windows PowerShell shortcut.
		public const string MODELNAME_MENU_SPLIT_ASSIGN_GROUP = "SplitAssignGroup"; // menu item module name - assign group menu.
		public const string MODELNAME_MENU_ASSIGN_GROUP = "AssignGroup"; // menu item module name - assign group.
		public const string MODELNAME_MENU_GROUP_RENAME = "GroupRename"; // menu item module name - group rename.
		public const string MODELNAME_MENU_GROUP_DELETE = "GroupDelete"; // menu item module name - group delete.
		public const string MODELNAME_MENU_GROUP_CREATE = "GroupCreate"; // menu item module name - group create.
        public const double MIN_WIDTH_COLUMN_NAME = 306.0; // the minim width of name column.
        public const double MIN_WIDTH_COLUMN_COMMON = 160.0; // the minim width of online, favorite, os, streamer version language column.
        public const double OFFSET_FIRST_COLUMN_VS_GRID_WIDTH = 5.0; // the offset of the first column width & the grid width.
        public const double ROW_HEIGHT_NORMAL = 48.0; // the row height normal.
        public const double ROW_HEIGHT_COMPACT = 32.0; // the row height compact.
		public const double ROW_HEIGHT_GROUP = 32.0; // the group height.
		public const string CACHE_KEY_COLUMN_WIDTH_NAME = "ColumnWidthName"; // the cache key of name column width.

		#endregion

		#region Variable	
		
		/// <summary>
		/// Zero selects StreamerCollection as the current list and StreamerCollection2 as the
		/// backup; any other value swaps the two roles.
		/// </summary>
		private int _isBackup = 0; // the backup status of computer collections.
		private bool _isScheduleAccessMode = false; // Is schedule access mode.
		/// <summary>
		/// Seven field filter slots, all starting empty.
		/// </summary>
		private string[] _fieldFilterCondition = new string[] { string.Empty, string.Empty, string.Empty, string.Empty,
			string.Empty, string.Empty, string.Empty, }; //the field filter condition.
		/// <summary>
		/// Property names used for sorting; the order of entries is expected to line up with the
		/// sorting keys or column indexes used elsewhere, so reorder with care.
		/// </summary>
		private string[] _sortingPropertyNames = new string[] // The sorting property names.
		{
			"Name", "DeviceName", "Category", "DisplayName", "Note", "WANIPAddress", "LANIPAddress", "SrsVersion",
			"SortKeyFavorite", "SortKeyOS", "SortKeyOnline", "GroupKeyName", "InternalPriority", "GroupCustomPriority",
		};
		private ToolMenuItem _menuExpandOrCollapseAllGroups; // the menu item of expand/collapse all groups.
		private ToolMenuItem _menuExpandAllGroupInMore; // the menu item of expand all group in more page.
		private ToolMenuItem _menuCollapseAllGroupInMore; // the menu item of collapse all group in more page.
		private string _searchText = string.Empty; // the search text.
		private double _columnHeaderHeight = 28.0; // the header height of column.
        /// <summary>
        /// Starts at MIN_WIDTH_COLUMN_NAME (306); the setter never lets it drop below that.
        /// </summary>
        private double _columnWidthName = 306.0; // the width of name column.
        /// <summary>
        /// The other column widths start at MIN_WIDTH_COLUMN_COMMON (160), which is also the floor
        /// their setters enforce.
        /// </summary>
        private double _columnWidthDeviceName = 160.0; // the width of device field column.
        private double _columnWidthCategory = 160.0; // the width of category column.
        private double _columnWidthLogonUser = 160.0; // the width of logon user column.
        private double _columnWidthSrsVersion = 160.0; // the width of streamer version column.
        private double _columnWidthWANIP = 160.0; // the width of wan ip column.
        private double _columnWidthLANIP = 160.0; // the width of lan ip column.
        private double _columnWidthDescription = 160.0; // the width of description column.
        /// <summary>
        /// Matches MIN_WIDTH_COLUMN_NAME, the lowest value the setter will store.
        /// </summary>
        private double _originalFirstColumnWidth = 306.0; // the width of first column.
        private ThreadSafeDictionary<SortingKey, SortDescription> _sortDescriptions = new ThreadSafeDictionary<SortingKey, SortDescription>(); // the sorting description.
        private List<ToolMenuItem> _sortingMenuGroup = new List<ToolMenuItem>(); // the sorting menu group items.
        private Dictionary<int, Predicate<Object>> _filters = new Dictionary<int, Predicate<Object>>(); // the filter dictionary.

		#endregion

		#region Constructor the class.

		/// <summary>
		/// Constructor the class.
		/// </summary>
		public TabComputerList()
		{
			// The initial capacity of 1000 saves resizing while a typical list loads; it does not
			// limit the count.
			ModelName = "TabComputerList";
			StreamerCollection = new List<StreamerDetails>(1000);
			// StreamerCollection2, the virtual collection and ItemsView are built later on the UI
			// dispatcher, so they are null right after the constructor returns. Anything that
			// reads them before the dispatcher runs must handle null.
			System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
			{
				// This is created inside the dispatched action, so until it runs,
				// BackupStreamerCollection (or CurrentStreamerCollection once _isBackup is
				// nonzero) returns null.
				StreamerCollection2 = new List<StreamerDetails>();
				VirtualStreamerCollection = new VirtualComputerCollection();
				// The virtual collection wraps whichever list is current when this action runs.
				// Swapping _isBackup later does not repoint it by itself.
				VirtualStreamerCollection.SetSource(CurrentStreamerCollection);
				// The default view is tied to the virtual collection, so filters and sorts applied
				// to ItemsView act on the virtual wrapper and not on the raw lists.
				ItemsView = CollectionViewSource.GetDefaultView(VirtualStreamerCollection);
			}));
			ViewSettings = new ViewSettingsViewModel(); // new view settings.
			// Both settings models send message box clicks back to this tab's ClickHandler.
			ViewSettings.ClickHandler = new MessageBoxClickDelegate(ClickHandler); // the message box click event handler.
			GearSettings = new GearSettingsViewModel(); // new gear settings.
			GearSettings.ClickHandler = new MessageBoxClickDelegate(ClickHandler); // the message box click event handler.
			// This gives the gear settings a back reference to this tab.
			GearSettings.ComputerListReference = this; // the gear setting reference.
			LayoutModel = LayoutType.Normal;
		}

		/// <summary>
		/// init ui data of the view model
		/// </summary>
		public void InitUIData()
		{
			// refresh more menu
			InitMoreMenu();
			// The menus are built before LoadSortingRule runs below, so the saved sorting rule can
			// set check states on menu items that already exist.
			InitMainMenu();
			InitActionMenu();
			InitStatusMenu();
			InitSortingMenu();
			InitFieldFilterMenu();
			InitMenuOtherPages();
			InitMenuRight();
			InitInboxDialog();
			InitAssignGroupDialog();
			InitRunTask();
			InitBanner();
			InitActionMenuOnStreamerList();
			InitShareOptions();
			InitServerPopupMenu();
			InitGroupPopupMenu();
			// load sorting rule from cache
			LoadSortingRule();
		}

        #endregion

        #region Module Level Variable

        public override string ModuleName { get { return "TabComputerList"; } } // the module name.

        /// <summary>
        /// Gets the streamer collection 1.
        /// </summary>
        /// <value>The streamer collection 1.</value>
        public List<StreamerDetails> StreamerCollection { get; private set; }

        /// <summary>
        /// Gets the streamer collection 2.
        /// </summary>
        /// <value>The streamer collection 2.</value>
        public List<StreamerDetails> StreamerCollection2 { get; private set; }

        /// <summary>
        /// Gets the current streamer collection.
        /// </summary>
        /// <value>The current streamer collection.</value>
        public List<StreamerDetails> CurrentStreamerCollection
        {
            get
            {
                // Any nonzero value counts as the backup state, not just 1.
                if (_isBackup == 0)
                {
                    return StreamerCollection;
                }
                else
                {
                    return StreamerCollection2;
                }
            }
        }

        /// <summary>
        /// Gets the backup streamer collection.
        /// </summary>
        /// <value>The backup streamer collection.</value>
        public List<StreamerDetails> BackupStreamerCollection
        {
            get
            {
                if (_isBackup == 0)
                {
                    return StreamerCollection2;
                }
                else
                {
                    return StreamerCollection;
                }
            }
        }

        /// <summary>
        /// Gets the virtual streamer collection.
        /// </summary>
        /// <value>The virtual streamer collection.</value>
        public VirtualComputerCollection VirtualStreamerCollection { get; private set; }

		/// <summary>
		/// Gets the count of computers.
		/// </summary>
		/// <value>The streamer count.</value>
		public int StreamerCount
        {
            get
            {
                // This can be null before the dispatched constructor action creates
                // StreamerCollection2 while the backup slot is active.
                if (CurrentStreamerCollection == null)
                {
                    return 0;
                }
                return CurrentStreamerCollection.Count;
            }
        }

        /// <summary>
        /// Gets or sets the items view.
        /// </summary>
        /// <value>The items view.</value>
        public ICollectionView ItemsView { get; set; }

        /// <summary>
        /// Gets or sets if the sorting rule is loaded.
        /// </summary>
        /// <value>If the sorting rule is loaded.</value>
        public bool SortingRuleLoaded { get; set; }

        /// <summary>
        /// Gets or sets the view settings.
        /// </summary>
        /// <value>The view settings.</value>
        public ViewSettingsViewModel ViewSettings { get; set; }

        /// <summary>
        /// Gets or sets the gear settings.
        /// </summary>
        /// <value>The gear settings.</value>
        public GearSettingsViewModel GearSettings { get; set; }
        
        /// <summary>
        /// Gets or sets the assign group model.
        /// </summary>
        /// <value>The assign group model.</value>
        public AssignGroupDialogViewModel AssignGroupModel { get; set; }

		/// <summary>
		/// Gets or sets the run task model.
		/// </summary>
		/// <value>The run task model.</value>
		public RunTaskCollectionViewModel RunTaskModel { get; set; }

        /// <summary>
        /// Gets or sets the search text.
        /// </summary>
        /// <value>The search text.</value>
        public string SearchText
        {
            get
            {
                return _searchText;
            }
            set
            {
                // The dependent IsSearchTextEmpty notification is raised after the value is
                // stored, so bindings read the new text.
                SetProperty(ref _searchText, value);
                OnPropertyChanged("IsSearchTextEmpty");
            }
        }
        
        /// <summary>
        /// Gets a value indicating whether the search text is empty.
        /// </summary>
        /// <value><c>true</c> if the search text is empty; otherwise, <c>false</c>.</value>
        public bool IsSearchTextEmpty
        {
            get
            {
                return string.IsNullOrEmpty(SearchText);
            }
        }

        /// <summary>
        /// Gets the sort descriptions.
        /// </summary>
        /// <value>The sort descriptions.</value>
        public ThreadSafeDictionary<SortingKey, SortDescription> SortDescriptions
        {
            get
            {
                return _sortDescriptions;
            }
        }
        /// <summary>
        /// Gets or sets the column sort direction.
        /// </summary>
        /// <value>The column sort direction.</value>
        public ListSortDirection ColumnSortDirection { get; private set; }

        /// <summary>
        /// Gets or sets the group sort direction.
        /// </summary>
        /// <value>The group sort direction.</value>
        public ListSortDirection GroupSortDirection { get; private set; }

        /// <summary>
        /// Gets the height of the column header.
        /// </summary>
		/// <value>The height of the column header.</value>
		public double ColumnHeaderHeight
        {
            get
            {
				// Single column view hides the header by reporting a height of 0; the stored
				// height stays and comes back when that view is turned off.
				if (ViewSettings.SingleColumnView)
				{
					return 0.0;
				}
				return _columnHeaderHeight;
            }
            set
            {
                SetProperty(ref _columnHeaderHeight, value);
            }
        }

        /// <summary>
        /// Gets the width of the column name.
        /// </summary>
        /// <value>The width of the column name.</value>
        public double ColumnWidthName
        {
            get
            {
                return _columnWidthName;
            }
            set
            {
                // Values below 306 are clamped to 306, for example a drag to 200 stores 306. The
                // cache key is passed so the width can be persisted under
                // CACHE_KEY_COLUMN_WIDTH_NAME.
                double val = value < MIN_WIDTH_COLUMN_NAME ? MIN_WIDTH_COLUMN_NAME : value;
                SetProperty(ref _columnWidthName, val, TabComputerList.CACHE_KEY_COLUMN_WIDTH_NAME);
            }
        }

        /// <summary>
        /// Gets the width of the column device name.
        /// </summary>
        /// <value>The width of the column device name.</value>
        public double ColumnWidthDeviceName
        {
            get
            {
				// The getter reports 0 to hide the column without losing the stored width, so
				// turning the column back on restores it.
				if (ViewSettings.SingleColumnView || !ViewSettings.ShowDeviceName)
				{
					return 0.0;
				}
				return _columnWidthDeviceName;
            }
            set
            {
                // Values below 160 are raised to 160, for example 120 becomes 160. The same clamp
                // applies to every common column.
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthDeviceName, val, "ColumnWidthDeviceName");
            }
        }

        /// <summary>
        /// Gets the width of the column category.
        /// </summary>
        /// <value>The width of the column category.</value>
        public double ColumnWidthCategory
        {
            get
            {
				if (ViewSettings.SingleColumnView || !ViewSettings.ShowCategory)
				{
					return 0.0;
				}
				return _columnWidthCategory;
            }
            set
            {
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthCategory, val, "ColumnWidthCategory");
            }
        }
        
        /// <summary>
        /// Gets the width of the column logon user.
        /// </summary>
        /// <value>The width of the column logon user.</value>
        public double ColumnWidthLogonUser
        {
            get
            {
				if (ViewSettings.SingleColumnView || !ViewSettings.ShowLogonUser)
				{
					return 0.0;
				}
				return _columnWidthLogonUser;
            }
            set
            {
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthLogonUser, val, "ColumnWidthLogonUser");
            }
        }

        /// <summary>
        /// Gets the width of the column SRS version.
        /// </summary>
        /// <value>The width of the column SRS version.</value>
        public double ColumnWidthSrsVersion
        {
            get
            {
				if (ViewSettings.SingleColumnView || !ViewSettings.ShowSrsVersion)
				{
					return 0.0;
				}
				return _columnWidthSrsVersion;
            }
            set
            {
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthSrsVersion, val, "ColumnWidthSrsVersion");
            }
        }

        /// <summary>
        /// Gets the width of the column WAN IP.
        /// </summary>
        /// <value>The width of the column WAN IP.</value>
        public double ColumnWidthWANIP
        {
            get
            {
				// Unlike the other columns, the WAN IP column ignores single column view; it is
				// hidden only when it is turned off or the feature is disabled.
				if (!ViewSettings.ShowWANIP || !ViewSettings.EnableWANIPAddress)
				{
					return 0.0;
				}
				return _columnWidthWANIP;
            }
            set
            {
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthWANIP, val, "ColumnWidthWANIP");
            }
        }

        /// <summary>
        /// Gets the width of the column LAN IP.
        /// </summary>
        /// <value>The width of the column LAN IP.</value>
        public double ColumnWidthLANIP
        {
            get
            {
				// The LAN IP column also ignores single column view.
				if (!ViewSettings.ShowLANIP || !ViewSettings.EnableLANIPAddress)
				{
					return 0.0;
				}
				return _columnWidthLANIP;
            }
            set
            {
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthLANIP, val, "ColumnWidthLANIP");
            }
        }

        /// <summary>
        /// Gets the width of the column description.
        /// </summary>
        /// <value>The width of the column description.</value>
        public double ColumnWidthDescription
        {
            get
            {
				// The notes column needs feature support (IsSupportShowNotes) and the
				// ShowDescription setting, and it is also hidden in single column view.
				if (ViewSettings.SingleColumnView || !IsSupportShowNotes())
				{
					return 0.0;
				}
                if (!ViewSettings.ShowDescription)
                {
                    return 0;
                }
				return _columnWidthDescription;
            }
            set
            {
                double val = value < MIN_WIDTH_COLUMN_COMMON ? MIN_WIDTH_COLUMN_COMMON : value;
                SetProperty(ref _columnWidthDescription, val, "ColumnWidthDescription");
            }
        }

		/// <summary>
		/// Is schedule access mode.
		/// </summary>
		public bool IsScheduleAccessMode
		{
			get => _isScheduleAccessMode;
			set
			{
				// SessionData is optional here; when it is null, only the local field and view
				// settings are updated and the preference is not persisted.
				if (SessionData != null)
				{
					SessionData.Preference.IsScheduleAccessMode = value;
				}
				SetProperty(ref _isScheduleAccessMode, value);
				if (ViewSettings != null)
				{
					ViewSettings.IsScheduleAccessMode = value;
				}
			}
		}

		/// <summary>
		/// Gets the original width of the first column.
		/// </summary>
		/// <value>The original width of the first column.</value>
		public double OriginalFirstColumnWidth
        {
            get
            {
                return _originalFirstColumnWidth;
            }
            set
            {
                // Widths below 306 are stored as 306, so the value never falls under the name
                // column minimum.
                if (value >= MIN_WIDTH_COLUMN_NAME)
                {
                    SetProperty(ref _originalFirstColumnWidth, value);
                }
                else
                {
                    SetProperty(ref _originalFirstColumnWidth, MIN_WIDTH_COLUMN_NAME);
                }
            }
        }

        /// <summary>
        /// Gets the collection of RemoteToolsModule menu items.
        /// </summary>
        /// <value>The collection of RemoteToolsModule menu items.</value>
        public ObservableCollection<ToolMenuItem> MainMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of RemoteToolsModule menu items.
        /// </summary>
        /// <value>The collection of RemoteToolsModule menu items.</value>
        public ObservableCollection<ToolMenuItem> OtherPagesMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of RightMenu menu items.
        /// </summary>
        /// <value>The collection of RightMenu menu items.</value>
        public ObservableCollection<ToolMenuItem> RightMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of actions menu items.
        /// </summary>
        /// <value>The collection of actions menu items.</value>
        public ObservableCollection<ToolMenuItem> ActionsMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of status menu items.
        /// </summary>
        /// <value>The collection of status menu items.</value>
        public ObservableCollection<ToolMenuItem> StatusMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of sorting menu items.
        /// </summary>
        /// <value>The collection of sorting menu items.</value>
        public ObservableCollection<ToolMenuItem> SortingMenuItems { get; private set; }

        /// <summary>
        /// Gets the sorting menu group items.
        /// </summary>
        /// <value>The sorting menu group items.</value>
        public List<ToolMenuItem> SortingMenuGroup
        {
            get
            {
                return _sortingMenuGroup;
            }
        }

        /// <summary>
        /// Gets the collection of field filter menu items.
        /// </summary>
        /// <value>The collection of field filter menu items.</value>
        public ObservableCollection<ToolMenuItem> FieldFilterMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of more pages menu items.
        /// </summary>
        /// <value>The collection of pages menu items.</value>
        public ObservableCollection<ToolMenuItem> MorePagesMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of more actions menu items.
        /// </summary>
        /// <value>The collection of actions menu items.</value>
        public ObservableCollection<ToolMenuItem> MoreActionsMenuItems { get; private set; }

        /// <summary>
        /// Gets the collection of more menu items.
        /// </summary>
        /// <value>The collection of more menu items.</value>
        public MoreMenuLinker MoreActionsMenuLinker { get; private set; }

        /// <summary>
        /// Gets the collection of more page menu items.
        /// </summary>
        /// <value>The collection of more page menu items.</value>
        public MoreMenuLinker MorePageMenuLinker { get; private set; }

        /// <summary>
        /// Gets a value indicating the layout mode.
        /// </summary>
        /// <value>The layout mode.</value>
        public LayoutType LayoutModel { get; set; }

        /// <summary>
        /// Gets the main menu.
        /// </summary>
        /// <value>The main menu.</value>
        public ToolMenuItem MenuMain { get; private set; }

        /// <summary>
        /// Gets the sos menu item.
        /// </summary>
        /// <value>The sos menu item.</value>
        public ToolMenuItem MenuSos { get; private set; }

        /// <summary>
        /// Gets the sos submenu item.
        /// </summary>
        /// <value>The sos submenu item.</value>
        public ToolMenuItem SubMenuSos { get; private set; }

        /// <summary>
        /// Gets the service desk menu item.
        /// </summary>
        /// <value>The service desk menu item.</value>
        public ToolMenuItem MenuServiceDesk { get; private set; }

        /// <summary>
        /// Gets the service desk submenu item.
        /// </summary>
        /// <value>The service desk submenu item.</value>
        public ToolMenuItem SubMenuServiceDesk { get; private set; }

        /// <summary>
        /// Gets the web console menu item.
        /// </summary>
        /// <value>The web console menu item.</value>
        public ToolMenuItem MenuWebConsole { get; private set; }

        /// <summary>
        /// Gets the web console submenu item.
        /// </summary>
        /// <value>The web console submenu item.</value>
        public ToolMenuItem SubMenuWebConsole { get; private set; }

        /// <summary>
        /// Gets the service desk inbox menu item.
        /// </summary>
        /// <value>The service desk inbox menu item.</value>
        public ToolMenuItem MenuInbox { get; private set; }

        /// <summary>
        /// Gets the service desk menu item for inbox submenu item.
        /// </summary>
        /// <value>The service desk submenu item for inbox submenu item.</value>
        public ToolMenuItem SubMenuInbox { get; private set; }

        /// <summary>
        /// Gets the add favorite menu item on toolbar.
        /// </summary>
        /// <value>The add favorite menu item on toolbar.</value>
        public ToolMenuItem AddFavoriteMenuOnToolbar { get; private set; }

        /// <summary>
        /// Gets the remove favorite menu item on toolbar.
        /// </summary>
        /// <value>The remove favorite menu item.</value>
        public ToolMenuItem RemoveFavoriteMenuOnToolbar { get; private set; }

        /// <summary>
        /// Gets the add shortcut menu item on toolbar.
        /// </summary>
        /// <value>The add shortcut menu item on toolbar.</value>
        public ToolMenuItem AddShortcutToDesktopMenuOnToolbar { get; private set; }

        /// <summary>
        /// Gets the assign group menu item on toolbar.
        /// </summary>
        /// <value>The assign group menu item on toolbar.</value>
        public ToolMenuItem AssignGroupMenuOnToolbar { get; private set; }

        /// <summary>
        /// Gets the actions menu item on toolbar.
        /// </summary>
        /// <value>The actions menu item on toolbar.</value>
        public ToolMenuItem ActionsMenuOnToolbar { get; private set; }

        /// <summary>
        /// Gets the sort group menu item.
        /// </summary>
        /// <value>The sort group menu item.</value>
        public ToolMenuItem MenuSortGroups { get; private set; }

        /// <summary>
        /// Gets the sort computers menu item.
        /// </summary>
        /// <value>The sort computers menu item.</value>
        public ToolMenuItem MenuSortComputers { get; private set; }

        /// <summary>
        /// Gets the start index of sort direction.
        /// </summary>
        /// <value>The start index of sort direction.</value>
        public int StartIndexOfSortDirection { get; private set; }

        /// <summary>
        /// Gets the system tool menu item.
        /// </summary>
        /// <value>The system tool menu item.</value>
        public ToolMenuItem MenuSystemTool { get; private set; }

        /// <summary>
        /// Gets the cmptv2 menu item.
        /// </summary>
        /// <value>The cmptv2 menu item.</value>
        public ToolMenuItem MenuCmptV2 { get; private set; }

        /// <summary>
        /// Gets the AddShortcut menu item.
        /// </summary>
        /// <value>The AddShortcut menu item.</value>
        public ToolMenuItem MenuAddShortcut { get; private set; }

        /// <summary>
        /// Gets the server popup menu.
        /// </summary>
        /// <value>The server popup menu.</value>
        public ObservableCollection<ToolMenuItem> ServerPopupMenu { get; private set; }

		/// <summary>
		/// Gets the group popup menu.
		/// </summary>
		/// <value>The group popup menu.</value>
		public ObservableCollection<ToolMenuItem> GroupMenuItems { get; private set; }

		/// <summary>
		/// Gets or sets the refresh list view method.
		/// </summary>
		/// <value>The refresh list view.</value>
		public Action OnRefreshList { get; set; }

        /// <summary>
        /// Gets or sets the show loading animation method.
        /// </summary>
        /// <value>The show loading animation method.</value>
        public Action<bool> OnLoadingAnimation { get; set; }
        /// <summary>
        /// Gets or sets the show settings method.
        /// </summary>
        /// <value>The show settings method.</value>
        public Action<bool, int> OnShowSettings { get; set; }

        /// <summary>
        /// Gets or sets the show settings method.
        /// </summary>
        /// <value>The show settings method.</value>
        public Action OnClickViewSettings { get; set; }

        /// <summary>
        /// Gets or sets the show single column view method.
        /// </summary>
        /// <value>The show single column view method.</value>
        public Action<bool> OnShowSingleColumnView { get; set; }

        /// <summary>
        /// Gets or sets the update streamer connected status method.
        /// </summary>
        /// <value>The update streamer connected status method.</value>
        public Action<String, bool> OnUpdateSrsConnected { get; set; }

        /// <summary>
        /// Gets or sets the show empty list view method.
        /// </summary>
        /// <value>The show empty list view method.</value>
        public Action<bool, bool> OnShowEmptyList { get; set; }

        /// <summary>
        /// Gets or sets the binding gear settings method.
        /// </summary>
        /// <value>The binding gear settings method.</value>
        public Action OnBindingGearSettings { get; set; }

        /// <summary>
        /// Gets or sets the export columns in order method.
        /// </summary>
        /// <value>The export Columns in order method.</value>
        public Func<List<ColumnConfig>> OnExportColumnsInOrder { get; set; }

		/// <summary>
		/// Gets or sets column order action.
		/// </summary>
		/// <example>OnApplyColumnsOrder?.Invoke(list);</example>
		public Action<List<ColumnConfig>> OnApplyColumnsOrder { get; set; }

		/// <summary>
		/// Gets or sets group opreation method.
		/// </summary>
		/// <value>The group operation method.</value>
		public Action<bool> OnGroupOp { get; set; }

        /// <summary>
        /// Gets or sets sort icon refresh method
        /// </summary>
        /// <value>The sort icon refresh method.</value>
        public Action<SortingColumnIndex, ListSortDirection> OnUpdateHeaderSortIcon { get; set; }

        /// <summary>
        /// Gets or sets the simple view method
        /// </summary>
        /// <value>The simple view method.</value>
        public Action OnChangeGroupView { get; set; }

        /// <summary>
        /// Gets or sets a value indicating the deployment is compact view.
        /// </summary>
        /// <value>The compact view mode.</value>
        public bool CompactView { get; set; }

        public Action OnThemeRefresh { get; set; }

        #endregion

        #region Group Data Cache

        /// <summary>
        /// Try to get group item count from group level expand/collapse cache
        /// </summary>
        /// <param name="key">Keys of cache fields</param>
        /// <param name="field">Cache fields,ItemCount, NameColumnWidth</param>
        /// <param name="value">Integer expecting value from cache</param>
        /// <returns>Return true if hit the cache item</returns>
        public static bool TryGetCache(string key, GroupCacheData.CacheField field, out Object value)
        {
            // A cached entry that is present but not valid is treated as a miss. The out value is
            // then 0 and the method returns false.
            bool ret = GroupCache.TryGetValue(key, out GroupCacheData groupItem);
            if (ret && groupItem.IsValid)
            {
                switch (field)
                {
                    case GroupCacheData.CacheField.NameColumnWidth:
                        value = groupItem.NameColumnWidth;
                        break;
                    case GroupCacheData.CacheField.ItemCount:
                    // Any field other than NameColumnWidth reads ItemCount.
                    default:
                        value = groupItem.ItemCount;
                        break;
                }
            }
            else
            {
                // On a miss the out value is a boxed int 0, not null, so callers can cast it
                // safely.
                value = 0;
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Try to remove one cache item from group level expand/collapse cacha
        /// </summary>
        /// <param name="key">The key of item to be remove, it is groupname in this case</param>
        /// <returns></returns>
        public static bool TryRemoveCache(string key)
        {
            // The removed entry is thrown away; only success is reported.
            return GroupCache.TryRemove(key, out GroupCacheData value);
        }

        /// <summary>
        /// Try to clear group level expand/collapse cache attached to computer list in count mode and group mode
        /// </summary>
        public static void ClearCache()
        {
            GroupCache.Clear();
        }

        /// <summary>
        /// Try to save group item count and autocalculated column width to group level expand/collapse cache
        /// </summary>
        /// <param name="key">Key of group item to be set value, it is groupname in this case</param>
        /// <param name="field">The group fields to be set,ItemCount, NameColumnWidth</param>
        /// <param name="value">The group field value to be saved</param>
        /// <returns>Return true if the filed value setting is same with cached item</returns>
        public static bool TrySetCache(string key, GroupCacheData.CacheField field, Object value)
        {
            // get or initialize cache item
            bool ret = GroupCache.TryGetValue(key, out GroupCacheData groupItem);
            // The existing entry is changed in place. A new entry only reaches the cache through
            // AddOrUpdate below.
            if (!ret)
            {
                groupItem = new GroupCacheData();
            }

            // set cache field value
            switch (field)
            {
                case GroupCacheData.CacheField.NameColumnWidth:
                    // The value must be a boxed int; any other boxed type, such as a double width,
                    // throws InvalidCastException on unboxing.
                    if (groupItem.NameColumnWidth != (int)value)
                    {
                        groupItem.NameColumnWidth = (int)value;
                        // ret is reset to false whenever a field changes, so the method returns
                        // true only when the key existed and the value was unchanged. A new key
                        // always returns false.
                        ret = false;
                    }
                    break;
                case GroupCacheData.CacheField.ItemCount:
                // Any field other than NameColumnWidth writes ItemCount.
                default:
                    if (groupItem.ItemCount != (int)value)
                    {
                        groupItem.ItemCount = (int)value;
                        ret = false;
                    }
                    break;
            }

            // save update to cache
            if (!ret)
            {
                // This is written only when the entry is new or changed. For an existing entry
                // AddOrUpdate re-stores the same object already changed in place.
                GroupCache.AddOrUpdate(key, groupItem);
            }
            return ret;
        }

        #endregion

        #region ICommandHandler Implementation - Public Overloaded Methods

        /// <summary>
        /// Invoked to handle a UI command of the computer list tab.
        /// </summary>
        /// <param name="Action">The action.</param>
        /// <returns><c>true</c> if handled, <c>false</c> otherwise.</returns>
        public override bool PreUICommandHandle(String Action)
        {
            bool handled = false;
            CLogger.LOG_DEBUG(ModuleName, "PreUICommandHandle:{0}", Action);

            // Commands with the "filter-" prefix carry the search text after a double backtick
            // separator. Without the separator the command is left unhandled and falls through to
            // the switch below, where no case matches.
            if (Action.StartsWith("filter-"))
            {
                //Handling for Search text filter in command string
                var arrItems = Action.Split(new string[] { "``" }, StringSplitOptions.None);
                if (arrItems.Length > 1)
                {
                    // Only the first segment after the separator is used; text after any further
                    // separators is dropped.
                    AddFilter(FilterType.AllFields, arrItems[1], true);
                    handled = true;
                }
            }
            else
            {
                // These are prefix matches, so the order matters: GearInfo is checked before
                // "SortBy", and any command starting with these prefixes is claimed here before
                // the exact-match switch.
                if (Action.StartsWith(MODELNAME_MENU_GEAR_INFO))
                {
                    HandleGearSettingsCommand(Action);
                    handled = true;
                }
                else if (Action.StartsWith("SortBy"))
                {
                    HandleSorting(Action);
                    handled = true;
                }
                else if (Action.StartsWith("SaveGroupExpandState"))
                {
                    HandleSaveGroupState(Action);
                    handled = true;
                }
                else if (Action.StartsWith("ShowRunTask"))
                {
                    HandleShowRunTask(Action);
                    handled = true;
                }
            }

            // Exact command names are only tried when no prefix handler claimed the command.
            if (!handled)
            {
                switch (Action)
                {
                    case "StatusFavorites":
                        // The favorites filter is applied but handled is not set, so this command
                        // still returns false to the caller.
                        AddFilter(FilterType.Favorites, Action, true);
                        break;
                    case MODELNAME_MENU_STATUS_ALL:
                    case MODELNAME_MENU_STATUS_ONLINE:
                    case MODELNAME_MENU_STATUS_CONNECTING:
                    case MODELNAME_MENU_STATUS_OFFLINE:
                        AddFilter(FilterType.Status, Action, true);
                        handled = true;
                        break;
                    case "FieldFilter":
                        AddFilter(FilterType.AllFields, String.Empty, true);
                        handled = true;
                        break;
                    case "ClearAllFieldFilter":
                        // Field filters are cleared first so the empty AllFields filter applied
                        // next re-filters with no field conditions left.
                        ClearFieldFilter();
                        AddFilter(FilterType.AllFields, String.Empty, true);
                        handled = true;
                        break;
                    case "ShowCommonComputerList":
                        // The mode is set before the refresh so the view is rebuilt for the new
                        // mode.
                        IsScheduleAccessMode = false;
                        RefreshCollectionView();
                        handled = true;
                        break;
                    case "ShowScheduleAccessComputerList":
                        IsScheduleAccessMode = true;
                        RefreshCollectionView();
                        handled = true;
                        break;
                    case "CollapseAllGroup":
                        // The expand/collapse menu is updated to offer the opposite action before
                        // the view is told to collapse all groups.
                        SetExpandGroupMenu(true);
                        OnGroupOp?.Invoke(false);
                        handled = true;
                        break;
                    case "ExpandAllGroup":
                        // This mirrors CollapseAllGroup: the menu now offers collapse and the
                        // groups expand.
                        SetExpandGroupMenu(false);
                        OnGroupOp?.Invoke(true);
                        handled = true;
                        break;
                    case "ExpandOrCollapseViewSettings":
                        OnClickViewSettings?.Invoke();
                        handled = true;
                        break;
                    case "ColumnAscending":
                    case "ColumnDescending":
                        // "ColumnAscending" and "ColumnDescending" are exact names, separate from
                        // the "SortBy" prefix commands handled above.
                        HandleColumnSortingDirection(Action);
                        handled = true;
                        break;
                }
            }

            if (handled)
            {
                CLogger.LOG_DEBUG(ModuleName, "handled:{0}", Action);
            }

            return handled;
        }

        #endregion
    }
}
