/*
 * Code-behind for a ListView with a GridView that shows StreamerDetails rows, optionally grouped
 * under StreamerGroup header rows by their GroupKeyName, and takes its TabComputerList from
 * DataContext when the control loads. Mouse, keyboard and header events become TabComputerList
 * command strings, popup menus, favorite or group callbacks, and sort requests passed out through
 * CustomSortHandler. A window-procedure hook and a 16 ms DispatcherTimer add horizontal scrolling
 * for the tilt wheel and for header drags near either edge, and each such scroll recomputes the
 * hovered row's FloatingRightMargin. OnLoaded sets StreamerList, the hook and the timer that the
 * later handlers read, and the pointer handlers share _currentStreamer and _lastClickedHeader.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Policy;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Threading;
using common.Utilities;
using solmetix.Controls;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.PageControls {
    public partial class GroupListView : System.Windows.Controls.UserControl {
        /// <summary>
        /// Header texts in the order that HeaderContentToSortingColumnIndex maps onto
        /// TabComputerList.SortingColumnIndex: a text's position here is cast straight to that
        /// enum, so the entries must stay in the enum's order, and UpdateHeaderSortIcon uses the
        /// same table the other way round to find a header.
        /// </summary>
        public static readonly String[] HeaderTable = new String[] { solmetix.Properties.Resources.IDS_COMPUTER_LIST_NAME,
                                                                        solmetix.Properties.Resources.IDS_SRVSET_DEV_NAME,
                                                                        solmetix.Properties.Resources.IDS_COMPUTER_LIST_GROUP,
                                                                        solmetix.Properties.Resources.IDS_SRVSET_OS_LOGON,
                                                                        solmetix.Properties.Resources.IDS_SESSION_NOTE_TXT_NOTES_HEADER,
                                                                        solmetix.Properties.Resources.IDS_SRVSET_IP,
                                                                        solmetix.Properties.Resources.IDS_SRVSET_PRIVATE_IP,
                                                                        solmetix.Properties.Resources.IDS_SRVSET_VERSION };

        /// <summary>
        /// Indexes into _columnWidth and _columnVisible; Max is the count of real columns, six, and
        /// sizes both arrays, so any new column has to go before it.
        /// </summary>
        public enum ColumnDef {
            LogonUser = 0,
            DeviceName,
            WANIPAddress,
            LANIPAddress,
            Description,
            SrsVersion,
            Max
        }

        /// <summary>
        /// Starts true to match OnLoaded, which installs the group selector without checking this
        /// flag.
        /// </summary>
        private bool _groupMode = true;
        private bool _leftActionToCollapseGroup = true;

        public GroupListView() {
            this.InitializeComponent();

            InitColumnWidth();
            this.Loaded += OnLoaded;
        }

        /// <summary>
        /// Called with a group button's Tag string when its connection-pool button is clicked;
        /// while null, the click does nothing.
        /// </summary>
        public Action<string> GroupClickHandler { get; set; }

        /// <summary>
        /// Receives a streamer UUID and its new Favorite value, after the toggle has already been
        /// applied to the streamer.
        /// </summary>
        public Action<string, bool> FavoriteClickHandler { get; set; }

        /// <summary>
        /// When set, header clicks are passed here as a sort column and the direction to apply; the
        /// owner does the sorting and can show it with UpdateHeaderSortIcon.
        /// </summary>
        public Action<TabComputerList.SortingColumnIndex, ListSortDirection> CustomSortHandler {
            get;
            set;
        }

        /// <summary>
        /// Turning grouping on installs OnGroupDescriptionSelector on the items view and turning it
        /// off removes it; an unchanged value, a DataContext that is not a TabComputerList, or an
        /// ItemsView that is not a ListCollectionView leave the view as it is.
        /// </summary>
        public bool GroupMode {
            get => _groupMode;
            set {
                if (_groupMode != value) {
                    _groupMode = value;
                    if (this.DataContext is TabComputerList tcl) {
                        if (tcl.ItemsView is ListCollectionView lcv) {
                            if (_groupMode) {
                                lcv.GroupBySelector = OnGroupDescriptionSelector;
                            }
                            else {
                                lcv.GroupBySelector = null;
                            }
                        }
                    }
                }
            }
        }

        public ScheduleAccessGroupDescription ScheduleAccessGroupDescription { get; set; } =
            new ScheduleAccessGroupDescription();

        public bool ScheduleAccessMode { get; set; }

        /// <summary>
        /// Refreshed by lvStreamers_SizeChanged on each resize of the list.
        /// </summary>
        public bool IsVerticalScrollbarVisible { get; set; }

        /// <summary>
        /// Looked up lazily because the ScrollViewer lives inside the ListView template; a failed
        /// search stores null, so ??= searches again on the next read, and callers must cope with
        /// null before the template exists.
        /// </summary>
        private ScrollViewer ListScrollViewer {
            get {
                _scrollViewer ??= UIOperation.FindChild<ScrollViewer>(lvStreamers, "");
                return _scrollViewer;
            }
        }

        /// <summary>
        /// Each -= before += keeps a handler from being attached twice when Loaded fires again
        /// after an unload. DataContext must already be a TabComputerList here, because
        /// StreamerList.ItemsView is read right away.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs args) {
            StreamerList = this.DataContext as TabComputerList;

            if (lvStreamers.View is GridView view) {
                view.Columns.CollectionChanged -= Columns_CollectionChanged;
                view.Columns.CollectionChanged += Columns_CollectionChanged;
            }

            if (StreamerList.ItemsView is ListCollectionView lcv) {
                lcv.GroupBySelector = OnGroupDescriptionSelector;
            }

            // The hook needs the PresentationSource of this visual, which only exists once the
            // control is in a window; without one no hook is added.
            CreateHook();
            lvStreamers.PreviewMouseMove -= OnListViewPreviewMouseMove;
            lvStreamers.PreviewMouseMove += OnListViewPreviewMouseMove;
            lvStreamers.PreviewMouseLeftButtonUp -= OnListViewPreviewMouseLeftButtonUp;
            lvStreamers.PreviewMouseLeftButtonUp += OnListViewPreviewMouseLeftButtonUp;
            this.Unloaded -= OnUnloaded;
            this.Unloaded += OnUnloaded;
        }

        /// <summary>
        /// Keeps the first column pinned at index 0 when the user drags column headers. If the
        /// first column is dragged from 0 to 3, the column now at 3 is that same column and is
        /// moved back to 0; if another column is dropped at 0, the old first column has slid to
        /// index 1 and is moved back to 0. Moves between other positions leave src and dst at -1
        /// and stand.
        /// </summary>
        private void Columns_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs args) {
            if (_ignoreCollectionChange) return;
            if (args.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Move) {
                int src = -1, dst = -1;
                if (args.OldStartingIndex == 0) {
                    src = args.NewStartingIndex;
                    dst = 0;
                }
                else if (args.NewStartingIndex == 0) {
                    src = 1;
                    dst = 0;
                }

                if (lvStreamers.View is GridView view && src >= 0 && dst >= 0) {
                    // The corrective Move raises this event again; the flag lets that notification
                    // pass untouched and is cleared 100 ms after the move.
                    _ignoreCollectionChange = true;
                    // The Move is queued on the dispatcher so the column collection is not changed
                    // from inside its own change notification.
                    this.Dispatcher.BeginInvoke(async () => {
                        view.Columns.Move(src, dst);
                        await Task.Delay(100);
                        _ignoreCollectionChange = false;
                    });
                }
            }
        }


        /// <summary>
        /// Groups only at the top level, by each item's GroupKeyName property, and only while
        /// GroupMode is on; returning null for deeper levels stops any further nesting.
        /// </summary>
        private GroupDescription OnGroupDescriptionSelector(CollectionViewGroup group, int level) {
            if (level == 0 && GroupMode) {
                return new PropertyGroupDescription("GroupKeyName");
            }

            return null;
        }

        /// <summary>
        /// Set from DataContext in OnLoaded and null before the first load, which is why several
        /// handlers check it first.
        /// </summary>
        private TabComputerList StreamerList { get; set; }

        private CollectionViewSource _groupedViewSource { get; set; }

        /// <summary>
        /// Used as a pair around ExpandGroups: while ItemsSource is null the ListView does not
        /// track the group changes made in between, and AttachItemsSource rebinds to
        /// StreamerList.ItemsView as it is afterwards.
        /// </summary>
        public void DetachItemsSource() {
            lvStreamers.ItemsSource = null;
        }

        public void AttachItemsSource() {
            lvStreamers.ItemsSource = StreamerList.ItemsView;
        }

        private void HeaderCheckBox_Checked(object sender, RoutedEventArgs args) {
        }

        // called when checkbox  is unchecked.
        private void CheckBox_Unchecked(object sender, RoutedEventArgs args) {
        }

        /// <summary>
        /// Sends the search text as a command prefixed with filter-, so a search for abc executes
        /// filter-abc; nothing is sent before StreamerList is set.
        /// </summary>
        private void ButtonSearch_Click(object sender, RoutedEventArgs args) {
            if (StreamerList != null) {
                StreamerList.CommandAction.Execute(@"filter-" + tbSearch.Text);
            }
        }

        /// <summary>
        /// Counts sort-button clicks; its parity picks the direction in ButtonSort_Click.
        /// </summary>
        private int i = 0;
        /// <summary>
        /// Header whose sort arrow is currently shown; UpdateHeaderSortIcon clears its arrow when
        /// another header takes over.
        /// </summary>
        private GridViewColumnHeader _lastClickedHeader;
        /// <summary>
        /// Row under the mouse, set on MouseEnter and cleared on MouseLeave; wheel scrolling moves
        /// this row's floating panel and the end of vertical scrolling clears its hover flag.
        /// </summary>
        private StreamerDetails _currentStreamer;
        /// <summary>
        /// Default widths and visibility per ColumnDef, filled once by InitColumnWidth.
        /// </summary>
        private double[] _columnWidth;
        private bool[] _columnVisible;

        /// <summary>
        /// Alternates the Name sort: even click counts sort ascending and odd ones descending, so
        /// the first click gives ascending. Earlier sort descriptions are cleared first so that
        /// only the Name order applies, and the header text shows the arrow for the chosen
        /// direction.
        /// </summary>
        private void ButtonSort_Click(object sender, RoutedEventArgs args) {
            lvStreamers.Items.SortDescriptions.Clear();
            if (i % 2 == 0) {
                ColumnHeaderName.Header = "Name ▲";
                lvStreamers.Items.SortDescriptions.Add(
                    new SortDescription("Name", ListSortDirection.Ascending));
            }
            else {
                ColumnHeaderName.Header = "Name ▼";
                lvStreamers.Items.SortDescriptions.Add(
                    new SortDescription("Name", ListSortDirection.Descending));
            }

            i++;
        }

        private void ButtonHideCol_Click(object sender, RoutedEventArgs args) {
        }

        private void Button_Click(object sender, RoutedEventArgs args) {
            CLogger.LOG_DEBUG("*****", @"clicked!!");
        }

        /// <summary>
        /// Kept so that OnUnloaded removes the same hook that CreateHook added.
        /// </summary>
        private HwndSource _hwndSource;

        /// <summary>
        /// Drives edge auto-scroll while a header is dragged; created in CreateHook and stopped in
        /// StopAutoScroll and OnUnloaded.
        /// </summary>
        private DispatcherTimer _autoScrollTimer;
        /// <summary>
        /// -1 scrolls left, 1 scrolls right, 0 means stopped.
        /// </summary>
        private double _autoScrollDirection;
        /// <summary>
        /// Width, in device-independent units, of the band at each side of the list where a header
        /// drag starts auto-scroll.
        /// </summary>
        private const double AUTO_SCROLL_EDGE_THRESHOLD = 50;
        /// <summary>
        /// Units moved per timer tick and per wheel step in UpdateFloatingPanel.
        /// </summary>
        private const double AUTO_SCROLL_SPEED = 10;
        private const int _customScrollBarDelta = 10;
        /// <summary>
        /// Set while Columns_CollectionChanged makes its own corrective move.
        /// </summary>
        private bool _ignoreCollectionChange;

        /// <summary>
        /// Marks the row under the mouse and places its floating panel. When the row is wider than
        /// the window, FloatingRightMargin becomes the part of the row beyond the visible area:
        /// with a 1500-wide row, a 1000-wide window and a horizontal offset of 200 it is 1500 -
        /// (1000 + 200) = 300; otherwise it is 0. Without a window the margin is left unchanged.
        /// </summary>
        private void ListViewItem_MouseEnter(object sender, MouseEventArgs args) {
            ListViewItem lvi = sender as ListViewItem;
            if (lvi != null) {
                if (lvi.DataContext is StreamerDetails sd) {
                    _currentStreamer = sd;
                    sd.IsMouseHover = true;

                    var window = Window.GetWindow(this);
                    double panelWidth = 0;
                    if (window != null) {
                        sd.FloatingRightMargin = lvi.ActualWidth > window.ActualWidth
                            ? lvi.ActualWidth - (window.ActualWidth + (ListScrollViewer?.HorizontalOffset ?? 0)) + panelWidth
                            : panelWidth;
                    }
                }
            }
        }

        /// <summary>
        /// Records the UUID of the row the mouse left in the static LastStreamerIdThatMouseLeft,
        /// clears its hover flag and drops it as the current row, so later wheel scrolling no
        /// longer moves its panel.
        /// </summary>
        private void ListViewItem_MouseLeave(object sender, MouseEventArgs args) {
            ListViewItem lvi = sender as ListViewItem;
            if (lvi != null) {
                if (lvi.DataContext is StreamerDetails sd) {
                    StreamerDetails.LastStreamerIdThatMouseLeft = sd.UUID;
                    sd.IsMouseHover = false;

                    _currentStreamer = null;
                }
            }
        }

        /// <summary>
        /// The button's x:Name picks the session type, and any name not listed falls back to
        /// Remote. The command joins its fields with two backticks, so a chat button on the row
        /// with UUID u produces LaunchSession``u``n, n being the integer value of
        /// Iris.SessionTypeDefs.Chat.
        /// </summary>
        private void ButtonNewSession_Click(object sender, RoutedEventArgs args) {
            if (sender is IconButton ib) {
                Iris.SessionTypeDefs sessionType;
                switch (ib.Name) {
                    case @"ButtonNewFileTransfer":
                        sessionType = Iris.SessionTypeDefs.File;
                        break;
                    case @"ButtonNewChat":
                        sessionType = Iris.SessionTypeDefs.Chat;
                        break;
                    case @"ButtonNewSsh":
                        sessionType = Iris.SessionTypeDefs.Ssh;
                        break;
                    default:
                        sessionType = Iris.SessionTypeDefs.Remote;
                        break;
                }

                if (ib.DataContext is StreamerDetails sd) {
                    CLogger.LOG_DEBUG("*****", @"click item:{0},uuid:{1}", sd.Name, sd.UUID);
                    String strNewSession = String.Format("{0}{3}{1}{3}{2}",
                                                         "LaunchSession",
                                                         sd.UUID,
                                                         (int)sessionType,
                                                         "``");
                    this.StreamerList.CommandAction.Execute(strNewSession);
                }
            }
        }

        /// <summary>
        /// A single click on a group Expander selects that group row and gives it focus; the
        /// selection is made after a 50 ms delay on the UI thread, so it comes after the rest of
        /// this click's handling.
        /// </summary>
        private void ListViewItem_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs args) {
            if (args.ClickCount == 1) {
                if (sender is Expander expander) {
                    Object v = expander.DataContext;
                    if (v is StreamerGroup sg) {
                        AsyncHelper.RunInUIThread(async () => {
                            await Task.Delay(50);
                            lvStreamers.SelectedItem = sg;
                            _ = FocusOnListViewItem(sg);
                        });
                    }
                }
            }
        }

        // support to launch remote desktop session by double click
        private void ListViewItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs args) {
            // A double click on a row's BorderOneColumn opens a session: remote if the row shows
            // its remote button, otherwise SSH if that button shows, otherwise only an error is
            // logged. Single clicks do nothing here.
            if (args.ClickCount == 1) { }
            else if (args.ClickCount == 2) {
                AsyncHelper.DoubleClickDispatcher(() => {
                    if (sender is not Border border) {
                        return;
                    }

                    if (border.Name == @"BorderOneColumn"
                        && border.DataContext is StreamerDetails sd) {
                        if (sd.ShowRemoteButton == Visibility.Visible) {
                            StreamerList.CommandAction.Execute(sd.NewRemoteCommand);
                        }
                        else if (sd.ShowSSHButton == Visibility.Visible) {
                            StreamerList.CommandAction.Execute(sd.NewSSHCommand);
                        }
                        else {
                            CLogger.LOG_ERR("ListView", "[{0}] Not remote neither ssh", sd.UUID);
                        }
                    }
                });
            }
        }

        // popup vgroup menu
        private void ListViewItem_MouseRightButtonUp(object sender, MouseButtonEventArgs args) {
            // A group row's other cells open the group's menu, as its name cell does: a group has no
            // connect menu.
            if (sender is Border groupCell && groupCell.DataContext is StreamerGroup) {
                GroupItem_MouseRightButtonUp(sender, args);
                return;
            }
            // For a streamer row, the static LastStreamerIdThatMouseLeft is cleared and the row's
            // connect menu is rebuilt and its commands bound before the popup is looked up, so the
            // menu opened below is built from the row's current state.
            if (sender is Border border) {
                if (border.DataContext is StreamerDetails sd) {
                    StreamerDetails.LastStreamerIdThatMouseLeft = String.Empty;
                    sd.RefreshServerConnectMenu();
                    sd.MenuCommandBinding();
                }

                // The popup sits under the row's FloatingPanel ancestor; it opens only when its
                // first menu item has children, and it is placed at the mouse position relative to
                // this control rather than to the row.
                Border floatingPanel = UIOperation.FindParent<Border>(border, "FloatingPanel");
                if (floatingPanel != null) {
                    Popup popupMenu = UIOperation.FindChild<Popup>(floatingPanel, "PopupServerConnect");
                    if (popupMenu?.Child is Menu menu &&
                        menu?.Items[0] is ToolMenuItem firstLevelMenuItem &&
                        firstLevelMenuItem.Children.Count > 0) {
                        popupMenu.PlacementTarget = this;
                        popupMenu.Placement = PlacementMode.Relative;
                        Point mousePosition = args.GetPosition(this);
                        popupMenu.HorizontalOffset = mousePosition.X;
                        popupMenu.VerticalOffset = mousePosition.Y;
                        firstLevelMenuItem.IsOpened = true;
                        popupMenu.IsOpen = true;
                    }
                }
            }
        }

        /// <summary>
        /// Copies the device-name, description and version flags from ViewSettings onto the first
        /// item only and sets its SingleColumn flag. The view is refreshed only when that flag
        /// changes, at Background priority so the refresh waits for higher-priority dispatcher
        /// work. An empty collection or a missing StreamerList does nothing.
        /// </summary>
        public void ShowSingleColumnView(bool singleColumn) {
            if (this.StreamerList == null) {
                return;
            }

            if (StreamerList.CurrentStreamerCollection.Count > 0) {
                StreamerDetails sd = StreamerList.CurrentStreamerCollection.First();
                sd.ShowDeviceName = StreamerList.ViewSettings.ShowDeviceName;
                sd.ShowNote = StreamerList.ViewSettings.ShowDescription;
                sd.ShowSrsVersion = StreamerList.ViewSettings.ShowSrsVersion;
                if (sd.SingleColumn != singleColumn) {
                    sd.SingleColumn = singleColumn;

                    AsyncHelper.RunInUIThread(() => { StreamerList.ItemsView?.Refresh(); },
                                              0,
                                              DispatcherPriority.Background);
                }
            }
        }

        /// <summary>
        /// Switches between single-column and multi-column layouts with a gap between the two
        /// thresholds, so a width near one of them cannot flip the layout back and forth. With
        /// ColumnWidthName at 300, widths below 380 (300 + 80) collapse to one column and widths
        /// above 480 (300 + 100 + 80) expand again; between 380 and 480 nothing changes. Collapsing
        /// applies when SelectedView is not 1, expanding only when SelectedView is 2.
        /// </summary>
        private void lvStreamers_SizeChanged(object sender, SizeChangedEventArgs args) {
            if (sender is ListView lvWatcher && this.StreamerList != null) {
                const double dblRightZoneWidth = 80;
                const double dblTab2NameColumnMinZoneWidth = 100;

                ScrollViewer svWatcher = ListScrollViewer;
                // Read on every resize, before the width checks; false while the ScrollViewer has
                // not been found.
                IsVerticalScrollbarVisible = svWatcher?.ComputedVerticalScrollBarVisibility == Visibility.Visible;

                if (lvWatcher.ActualWidth - dblRightZoneWidth < StreamerList.ColumnWidthName) {

                    if (StreamerList?.ViewSettings.SelectedView != 1
                            && !StreamerList.ViewSettings.SingleColumnView) {
                        // The single-column layout turns category and both IP columns off but
                        // keeps description and version enabled.
                        StreamerList.ViewSettings.EnableCategory = false;
                        StreamerList.ViewSettings.EnableDescription = true;
                        StreamerList.ViewSettings.EnableWANIPAddress = false;
                        StreamerList.ViewSettings.EnableLANIPAddress = false;
                        StreamerList.ViewSettings.EnableSrsVersion = true;

                        StreamerList.ViewSettings.SingleColumnView = true;
                    }
                }
                else if (lvWatcher.ActualWidth - dblRightZoneWidth > StreamerList.ColumnWidthName + dblTab2NameColumnMinZoneWidth) {
                    if (StreamerList?.ViewSettings.SelectedView == 2
                            && StreamerList.ViewSettings.SingleColumnView) {
                        StreamerList.ViewSettings.EnableCategory = true;
                        StreamerList.ViewSettings.EnableDescription = true;
                        StreamerList.ViewSettings.EnableWANIPAddress = true;
                        StreamerList.ViewSettings.EnableLANIPAddress = true;
                        StreamerList.ViewSettings.EnableSrsVersion = true;

                        StreamerList.ViewSettings.SingleColumnView = false;
                    }
                }
            }
        }

        /// <summary>
        /// The null check fills the defaults only on the first call, so later calls leave the
        /// arrays as they are.
        /// </summary>
        private void InitColumnWidth() {
            if (_columnWidth == null) {
                _columnWidth = new double[(int)ColumnDef.Max];
                _columnVisible = new bool[(int)ColumnDef.Max];
                _columnWidth[(int)ColumnDef.LogonUser] = 120;
                _columnWidth[(int)ColumnDef.DeviceName] = 120;
                _columnWidth[(int)ColumnDef.WANIPAddress] = 110;
                _columnWidth[(int)ColumnDef.LANIPAddress] = 110;
                _columnWidth[(int)ColumnDef.Description] = 180;
                _columnWidth[(int)ColumnDef.SrsVersion] = 100;
                _columnVisible[(int)ColumnDef.LogonUser] = true;
                _columnVisible[(int)ColumnDef.DeviceName] = true;
                _columnVisible[(int)ColumnDef.WANIPAddress] = true;
                _columnVisible[(int)ColumnDef.LANIPAddress] = true;
                _columnVisible[(int)ColumnDef.Description] = true;
                _columnVisible[(int)ColumnDef.SrsVersion] = true;
            }
        }

        /// <summary>
        /// Passes the button's Tag to GroupClickHandler; a Tag that is not a string arrives as
        /// null.
        /// </summary>
        private void ButtonConnectionPool_Click(object sender, RoutedEventArgs args) {
            if (sender is IconButton button && GroupClickHandler != null) {
                GroupClickHandler(button.Tag as string);
            }
        }

        /// <summary>
        /// Toggles Favorite on the streamer whose UUID is in the button's Tag, then reports the new
        /// value. If no streamer matches, First throws and the catch returns with nothing changed
        /// and FavoriteClickHandler not called.
        /// </summary>
        private void ButtonFavorite_Click(object sender, RoutedEventArgs args) {
            if (sender is TwoStateIconButton button) {
                string srsUuid = button.Tag as string;
                try {
                    var streamer = StreamerList.CurrentStreamerCollection.First(o => o.UUID == srsUuid);
                    streamer.Favorite = !streamer.Favorite;

                    if (FavoriteClickHandler != null) {
                        FavoriteClickHandler(srsUuid, streamer.Favorite);
                    }
                }
                catch (Exception) {

                }
            }
        }

        /// <summary>
        /// A null expand does nothing; otherwise expand != false equals expand.Value. The list is
        /// unbound around TabComputerList.ExpandGroup and bound again afterwards.
        /// </summary>
        public void ExpandGroups(string groupName, bool? expand) {
            if (expand.HasValue) {
                if (this.DataContext is TabComputerList tclViewModel) {
                    DetachItemsSource();
                    tclViewModel?.ExpandGroup(groupName, expand != false);
                    AttachItemsSource();
                }
            }
        }

        /// <summary>
        /// Walks gridView.Columns, which follows the on-screen order after header drags, and
        /// records each column whose header text is found in ColumnIdNameMap; other headers are
        /// skipped. A column counts as visible when its actual width is not zero, so hidden columns
        /// are the ones at width 0. Returns null when the view is not a GridView and an empty list
        /// when no header is known.
        /// </summary>
        public List<ColumnConfig> ExportColumnsInOrder() {
            List<ColumnConfig> columnConfigs = null;
            GridView gridView = lvStreamers.View as GridView;
            if (gridView != null) {
                columnConfigs = new List<ColumnConfig>();
                foreach (GridViewColumn column in gridView.Columns) {
                    int colId = -1;
                    if (ViewSettingsViewModel.ColumnIdNameMap.TryGetKey(column.Header.ToString(), out var id)) {
                        colId = (int)id;
                    }
                    if (colId >= 0) {
                        columnConfigs.Add(new ColumnConfig(colId, (int)column.ActualWidth, !column.ActualWidth.BeEqualTo(0)));
                    }
                }
            }

            return columnConfigs;
        }

        private void Expander_Click(object sender, RoutedEventArgs args) {
        }

        /// <summary>
        /// Toggles the group's Expander on a left click within the top 32 units of the group
        /// border; clicks below that band are ignored.
        /// </summary>
        private void GroupItem_MouseLeftButtonUp(object sender, MouseButtonEventArgs args) {
            if (sender is Border border) {
                if (args.GetPosition(border).Y > 32) {
                    return;
                }
                Expander expander = UIOperation.FindChild<Expander>(border, "ExpanderGroup");
                if (expander != null) {
                    expander.IsExpanded = !expander.IsExpanded;
                }
            }
        }

        // popup vgroup menu
        private void GroupItem_MouseRightButtonUp(object sender, MouseButtonEventArgs args) {
            // Uses the same 32-unit top band as the left-click handler. The group name comes from
            // a StreamerGroup DataContext and is empty otherwise; TabComputerList binds the group
            // menu commands for that name before PopupGroup opens at the mouse position, and only
            // when its first menu item is marked visible.
            if (sender is Border border) {
                if (args.GetPosition(border).Y > 32) {
                    return;
                }
                String group = border.DataContext is StreamerGroup sg ? sg.Name : @"";
                // Binding Menu
                Menu menu = PopupGroup.Child as Menu;
                if (menu != null && menu.Items.Count > 0) {
                    ToolMenuItem firstLevelMenuItem = menu.Items[0] as ToolMenuItem;

                    if (firstLevelMenuItem != null && firstLevelMenuItem.IsVisible == Visibility.Visible) {
                        if (this.DataContext is TabComputerList tcl) {
                            tcl.GroupMenuCommandBinding(group);
                        }
                        PopupGroup.PlacementTarget = this;
                        PopupGroup.Placement = PlacementMode.Relative;

                        Point mousePosition = args.GetPosition(this);
                        PopupGroup.HorizontalOffset = mousePosition.X;
                        PopupGroup.VerticalOffset = mousePosition.Y;
                        firstLevelMenuItem.IsOpened = true;
                        PopupGroup.IsOpen = true;
                    }
                }
            }
        }

        /// <summary>
        /// With CustomSortHandler set, the clicked header's text is mapped to a sort column and the
        /// direction is flipped from what the header shows: Ascending becomes Descending, while
        /// Descending or no arrow becomes Ascending. The arrow itself is not changed here;
        /// UpdateHeaderSortIcon sets it when called. Without a handler only the header's Tag is
        /// cleared.
        /// </summary>
        private void lvStreamersHeader_Click(object sender, RoutedEventArgs args) {
            if ((args.OriginalSource as GridViewColumnHeader)?.Column is not GridViewColumn column) {
                return;
            }
            var gvch = args.OriginalSource as GridViewColumnHeader;
            var headerContent = column.Header as string;
            var sortIdx = TabComputerList.SortingColumnIndex.Name;
            if (CustomSortHandler != null) {
                sortIdx = this.HeaderContentToSortingColumnIndex(headerContent);
                var tag = gvch.Tag;
                var GVSort = common.Controls.AttachedProperties.GridViewSortState.GetSortDirection(gvch.Column);
                var sortDir = GVSort == common.Controls.AttachedProperties.GridViewSortDirection.Ascending
                              ? ListSortDirection.Descending
                              : ListSortDirection.Ascending;
                CustomSortHandler(sortIdx, sortDir);
            }
            else {
                gvch.Tag = string.Empty;
            }
        }

        /// <summary>
        /// Returns the position of content in HeaderTable cast to SortingColumnIndex, for instance
        /// 2 for the group header text. Text not in the table leaves idx at HeaderTable.Length
        /// after the loop and falls back to Name.
        /// </summary>
        private TabComputerList.SortingColumnIndex HeaderContentToSortingColumnIndex(string content) {
            var sortIdx = TabComputerList.SortingColumnIndex.Name;
            var idx = 0;
            foreach (var s in GroupListView.HeaderTable) {
                if (content == s) {
                    break;
                }
                idx++;
            }

            if (idx < GroupListView.HeaderTable.Length) {
                sortIdx = (TabComputerList.SortingColumnIndex)idx;
            }
            return sortIdx;
        }

        /// <summary>
        /// Reverse of HeaderContentToSortingColumnIndex; values past the end of the table fall back
        /// to the first header text.
        /// </summary>
        private string SortingColumnIndexToHeaderContent(TabComputerList.SortingColumnIndex sci) {
            if (sci < (TabComputerList.SortingColumnIndex)HeaderTable.Length) {
                return HeaderTable[(int)sci];
            }
            return HeaderTable[0];
        }

        /// <summary>
        /// Shows the sort arrow on the header for sci and clears it from the header shown before.
        /// ListSortDirection.Ascending has the value 0, so every other value maps to Descending.
        /// Both updates are queued on the dispatcher, and _lastClickedHeader is replaced inside the
        /// queued work, so a second call before it runs still compares against the old header. If
        /// no header has that text, any previous arrow is still cleared and _lastClickedHeader
        /// becomes null.
        /// </summary>
        public void UpdateHeaderSortIcon(TabComputerList.SortingColumnIndex sci, ListSortDirection sortDir) {
            string content = this.SortingColumnIndexToHeaderContent(sci);
            GridViewColumnHeader header = UIOperation.GetColumnHeaderByContent(this.lvStreamers, content);
            if (header != null) {
                _ = this.Dispatcher.BeginInvoke(() => {
                            common.Controls.AttachedProperties.GridViewSortDirection direction =
                                (int)sortDir == 0
                                ? common.Controls.AttachedProperties.GridViewSortDirection.Ascending
                                : common.Controls.AttachedProperties.GridViewSortDirection.Descending;
                            common.Controls.AttachedProperties.GridViewSortState.SetSortDirection(header.Column,
                                                                                                         direction);
                        });
            }
            if (this._lastClickedHeader != header) {
                _ = this.Dispatcher.BeginInvoke(() => {
                            if (this._lastClickedHeader != null) {
                                common.Controls.AttachedProperties.GridViewSortState.SetSortDirection(
                                    _lastClickedHeader.Column, common.Controls.AttachedProperties.GridViewSortDirection.None);
                            }
                            this._lastClickedHeader = header;
                        });
            }
        }

        /// <summary>
        /// The horizontal tilt wheel reaches this control only as a window message, so WndProc is
        /// added to the hosting HwndSource. The 16 ms timer interval gives about 60 auto-scroll
        /// steps per second.
        /// </summary>
        private void CreateHook() {
            _hwndSource = PresentationSource.FromVisual(this) as HwndSource;
            _hwndSource?.AddHook(WndProc);

            // Init ScrollTimer
            _autoScrollTimer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(16) };
            _autoScrollTimer.Tick += AutoScrollTimer_Tick;
        }

        /// <summary>
        /// Undoes the hook added by CreateHook and stops any auto-scroll in progress.
        /// </summary>
        private void OnUnloaded(object sender, RoutedEventArgs args) {
            _hwndSource?.RemoveHook(WndProc);
            _autoScrollTimer?.Stop();
        }

        /// <summary>
        /// Sees every message of the hosting window, so each branch first checks the message id;
        /// only horizontal wheel messages over the list are marked handled, and IntPtr.Zero is
        /// returned in every case.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled) {
            if (msg == 0x020E) {                            // HORIZONTAL SCROLL WHEEL
                Point mousePos = Mouse.GetPosition(lvStreamers);
                // Only counts while the pointer is inside the list's own bounds, so tilting
                // elsewhere in the window is left to other controls.
                if (mousePos.X >= 0 && mousePos.X <= lvStreamers.ActualWidth
                    && mousePos.Y >= 0 && mousePos.Y <= lvStreamers.ActualHeight) {
                    // The wheel delta is the signed high word of wParam; positive values scroll
                    // right and negative ones left, by a fixed step whatever the size of the
                    // delta.
                    int horizontalDelta = (short)(wParam.ToInt64() >> 16 & 0xFFFF);
                    if (horizontalDelta > 0) {
                        UpdateFloatingPanel(horizontalDelta, false);
                    }
                    else {
                        UpdateFloatingPanel(horizontalDelta, true);
                    }

                    handled = true;
                }
            }
            else if (msg == 0x020A) {                       // VERTICAL SCROLL WHEEL
                // Each vertical wheel message moves the timestamp forward, and only the first one
                // starts the waiting loop, guarded by the static IsScrolling. The loop checks
                // every 500 ms until more than 500 ms passed since the last message: wheel
                // messages at 0 and 300 ms give a check at 500 (200 ms since the last, keep
                // waiting) and one at 1000 (700 ms, stop). Then IsScrolling is cleared and the
                // hovered row loses its hover flag. The message is not marked handled, so normal
                // vertical scrolling still happens.
                _tickStarScrolling = Environment.TickCount;
                if (StreamerList != null && !TabComputerList.IsScrolling) {
                    TabComputerList.IsScrolling = true;
                    AsyncHelper.RunAsync(async () => {
                        do {
                            await Task.Delay(500);
                        } while (Environment.TickCount - _tickStarScrolling <= 500);

                        TabComputerList.IsScrolling = false;
                        if (_currentStreamer != null) {
                            _currentStreamer.IsMouseHover = false;
                        }
                    });
                }
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Auto-scroll runs only while the left button is held with the pointer in the
        /// column-header band, as during a header drag; it starts within 50 units of either edge
        /// and stops once the pointer leaves the band, moves back from the edge, or the button is
        /// released.
        /// </summary>
        private void OnListViewPreviewMouseMove(object sender, MouseEventArgs e) {
            if (e.LeftButton != MouseButtonState.Pressed) {
                StopAutoScroll();
                return;
            }

            Point mousePosition = e.GetPosition(lvStreamers);

            double headerHeight = GetColumnHeaderHeight();
            if (mousePosition.Y > headerHeight) {
                StopAutoScroll();
                return;
            }

            if (mousePosition.X < AUTO_SCROLL_EDGE_THRESHOLD) {
                _autoScrollDirection = -1;
                if (!_autoScrollTimer.IsEnabled) {
                    _autoScrollTimer.Start();
                }
            }
            else if (mousePosition.X > lvStreamers.ActualWidth - AUTO_SCROLL_EDGE_THRESHOLD) {
                _autoScrollDirection = 1;
                if (!_autoScrollTimer.IsEnabled) {
                    _autoScrollTimer.Start();
                }
            }
            else {
                StopAutoScroll();
            }
        }

        private void OnListViewPreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e) {
            StopAutoScroll();
        }

        private void StopAutoScroll() {
            _autoScrollDirection = 0;
            _autoScrollTimer?.Stop();
        }

        /// <summary>
        /// Moves the offset by 10 units in _autoScrollDirection each tick, clamped between 0 and
        /// ScrollableWidth: an offset of 5 moving left would become -5 and is clamped to 0. A
        /// direction of zero stops the timer instead.
        /// </summary>
        private void AutoScrollTimer_Tick(object sender, EventArgs e) {
            if (_autoScrollDirection.BeEqualTo(0)) {
                _autoScrollTimer?.Stop();
                return;
            }

            ScrollViewer scrollViewer = ListScrollViewer;
            if (scrollViewer != null) {
                double targetOffset = scrollViewer.HorizontalOffset + _autoScrollDirection * AUTO_SCROLL_SPEED;

                targetOffset = Math.Max(0, Math.Min(targetOffset, scrollViewer.ScrollableWidth));

                scrollViewer.ScrollToHorizontalOffset(targetOffset);
            }
        }

        /// <summary>
        /// Turns the vertical wheel into horizontal scrolling when Shift is held, or without Shift
        /// when the list can only scroll sideways. A positive delta, the wheel turned away from the
        /// user, moves right. Handled keeps the ListView from also scrolling vertically; in every
        /// other case the event is left alone.
        /// </summary>
        private void lvStreamers_PreviewMouseWheel(object sender, MouseWheelEventArgs e) {
            ScrollViewer scrollViewer = ListScrollViewer;
            if (scrollViewer != null) {
                bool shiftPressed = Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift);
                if (!shiftPressed) {
                    bool shouldScrollVertical = scrollViewer.ComputedVerticalScrollBarVisibility == Visibility.Visible || scrollViewer.ScrollableHeight > 0;
                    bool shouldScrollHorizontal = scrollViewer.ComputedHorizontalScrollBarVisibility == Visibility.Visible || scrollViewer.ScrollableWidth > 0;
                    if (!shouldScrollVertical && shouldScrollHorizontal) {
                        shiftPressed = true;
                    }
                }
                if (shiftPressed) {
                    if (e.Delta > 0) {
                        UpdateFloatingPanel(e.Delta, false);
                    }
                    else {
                        UpdateFloatingPanel(e.Delta, true);
                    }

                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// Tries three sources in order: a double ColumnHeaderHeight property on StreamerList read
        /// through reflection, then the first GridViewColumnHeader found in the list with a
        /// positive height, then 32.
        /// </summary>
        private double GetColumnHeaderHeight() {
            if (StreamerList != null) {
                // search property `ColumnHeaderHeight` from StreamerList
                var property = StreamerList.GetType().GetProperty("ColumnHeaderHeight");
                if (property != null) {
                    var value = property.GetValue(StreamerList);
                    if (value is double height) {
                        return height;
                    }
                }
            }

            GridViewColumnHeader header = UIOperation.FindChild<GridViewColumnHeader>(lvStreamers, "");
            if (header != null && header.ActualHeight > 0) {
                return header.ActualHeight;
            }

            return 32; // if not found, return default value
        }

        /// <summary>
        /// Scrolls by a fixed AUTO_SCROLL_SPEED step, ignoring the size of delta; direction true
        /// moves left. It then recomputes the hovered row's FloatingRightMargin as the row's
        /// overhang past the window, never below 0, minus the horizontal offset: a 1500-wide row in
        /// a 1000-wide window at offset 200 gives 500 - 200 = 300. The panel is left alone when the
        /// hovered row has no generated container.
        /// </summary>
        private void UpdateFloatingPanel(int delta, bool direction) {
            const double scrollAmount = AUTO_SCROLL_SPEED;

            ScrollViewer scrollViewer = ListScrollViewer;
            if (scrollViewer != null) {
                if (direction) {
                    scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset - scrollAmount);
                }
                else {
                    scrollViewer.ScrollToHorizontalOffset(scrollViewer.HorizontalOffset + scrollAmount);
                }

                // float panel always displays
                var window = Window.GetWindow(this);

                var lvi = lvStreamers.ItemContainerGenerator.ContainerFromItem(_currentStreamer) as ListViewItem;
                if (lvi != null) {
                    double panelWidth = 0;
                    double liviewWidth = lvi.ActualWidth - window.ActualWidth;
                    if (liviewWidth < 0) {
                        liviewWidth = 0;
                    }
                    _currentStreamer.FloatingRightMargin = liviewWidth + panelWidth - scrollViewer.HorizontalOffset;
                }
            }
        }

        /// <summary>
        /// Selection anchor: SelectItem sets it on clicks without Shift and starts Shift ranges
        /// from it, while SelectionChanged puts it back into the selection and then clears it
        /// through LastClickedItem.
        /// </summary>
        private StreamerDetails _lastClickedItem;
        /// <summary>
        /// Item that FocusOnListViewItem scrolled to without focusing, or found no container for.
        /// </summary>
        private StreamerDetails _sdInvisibleWithGroupFocus;
        /// <summary>
        /// Environment.TickCount of the latest vertical wheel message seen by WndProc.
        /// </summary>
        private int _tickStarScrolling;
        private ScrollViewer _scrollViewer;
        private readonly Object _lockClickedItem = new();
        /// <summary>
        /// Writes through this property go under _lockClickedItem, while reads and SelectItem's
        /// writes use the field directly.
        /// </summary>
        private StreamerDetails LastClickedItem {
            get {
                return _lastClickedItem;
            }
            set {
                lock (_lockClickedItem) {
                    _lastClickedItem = value;
                }
            }
        }

        /// <summary>
        /// Keeps the default view's current item on the selected item and mirrors the selection
        /// into each item's IsSelected. When more than one item is selected, group rows among the
        /// added items are removed again, so a group can only be selected on its own. Among removed
        /// items, the row whose UUID matches LastClickedItem stays marked selected unless it is the
        /// first streamer handled.
        /// </summary>
        private void lvStreamers_SelectionChanged(object sender, SelectionChangedEventArgs args) {
            if (sender is ListView lv) {
                var viewSource = CollectionViewSource.GetDefaultView(lvStreamers.ItemsSource);
                viewSource?.MoveCurrentTo(lvStreamers.SelectedItem);

                bool firstStreamer = true;
                bool multiStreamerGroupSelected = lvStreamers.SelectedItems.Count > 1;
                foreach (var item in args.AddedItems) {
                    if (multiStreamerGroupSelected && item is StreamerGroup) {       // multi-group selected even one option includes (+)
                        lvStreamers.SelectedItems.Remove(item);
                    }
                    else {
                        if (item is StreamerDetails sd) {
                            if (firstStreamer) {
                                firstStreamer = false;
                                _ = sd.SelectedCount;
                            }

                            sd.IsSelected = true;
                        }
                    }
                }

                foreach (var item in args.RemovedItems) {
                    if (item is StreamerDetails sd) {
                        if (firstStreamer) {
                            firstStreamer = false;
                            _ = sd.SelectedCount;
                        }
                        else if (sd.UUID == LastClickedItem?.UUID) {
                            sd.IsSelected = true;
                            continue;
                        }

                        sd.IsSelected = false;
                    }
                }

                // LastClickedItem is put back into the selection and focused, then cleared so the
                // next change does not restore it again.
                if (LastClickedItem != null) {
                    LastClickedItem.IsSelected = true;
                    lv.SelectedItems.Add(LastClickedItem);
                    _ = FocusOnListViewItem(LastClickedItem);
                    LastClickedItem = null;
                }

                // Group rows are StreamerDetails too, so this type test is what keeps the actions
                // menu disabled for a lone selected group.
                if (lv.SelectedItems.Count == 1) {
                    StreamerList?.EnableActionsMenu(!(lv.SelectedItems[0] is StreamerGroup));
                }
            }
        }

        /// <summary>
        /// Scrolls sd into view, then after 100 ms on the dispatcher focuses its container, or with
        /// justTrySeeking only records sd in _sdInvisibleWithGroupFocus. The double await first
        /// unwraps the DispatcherOperation to the lambda's task and then waits for that task, so
        /// result is read only after the lambda has run. Returns false for null or when no
        /// container has been generated for the item.
        /// </summary>
        async private Task<bool> FocusOnListViewItem(StreamerDetails sd, bool justTrySeeking = false) {
            if (sd == null) {
                return false;
            }
            lvStreamers.ScrollIntoView(sd);
            bool result = true;
            await await this.Dispatcher.InvokeAsync(async () => {
                        await Task.Delay(100);
                        ListViewItem lvi = null;
                        if (TryGetListViewItemContainer(sd, out lvi)) {
                            if (!justTrySeeking) {
                                _sdInvisibleWithGroupFocus = null;
                                _ = lvi.Focus();
                                _ = Keyboard.Focus(lvi);
                            }
                            else {
                                _sdInvisibleWithGroupFocus = sd;
                            }
                        }
                        else {
                            _sdInvisibleWithGroupFocus = sd;
                            result = false;
                        }
                    });
            return result;
        }

        /// <summary>
        /// ContainerFromItem gives null for an item without a generated container, which turns into
        /// false here.
        /// </summary>
        private bool TryGetListViewItemContainer(StreamerDetails sd, out ListViewItem lvi) {
            lvi = null;
            if (sd == null) {
                return false;
            }

            lvi = lvStreamers.ItemContainerGenerator.ContainerFromItem(sd) as ListViewItem;
            return lvi != null;
        }

        /// <summary>
        /// After 60 ms, finds the view group named after the item's GroupKeyName in schedule access
        /// mode or its Category otherwise, then the GroupItem in the visual tree bound to that
        /// group, and focuses the HeaderSite toggle inside it. No matching group or no GroupItem
        /// for it changes nothing.
        /// </summary>
        async private Task TryFocusOnGroup(StreamerDetails sd) {
            if (sd == null) {
                return;
            }

            await Task.Delay(60);

            var viewSource = CollectionViewSource.GetDefaultView(lvStreamers.ItemsSource);
            if (viewSource != null) {
                string group = sd.IsScheduleAccessMode ? sd.GroupKeyName : sd.Category;

                GroupItem findGroupItem = null;
                foreach (CollectionViewGroup cvg in viewSource.Groups) {
                    if ((string)(cvg.Name) == group) {
                        findGroupItem = UIOperation.GetVisualChildren<GroupItem>(lvStreamers).FirstOrDefault(o => o.DataContext == cvg);
                        break;
                    }
                }

                if (findGroupItem != null) {
                    ToggleButton tb = UIOperation.FindChild<ToggleButton>(findGroupItem, "HeaderSite");
                    tb?.Focus();
                }
            }
        }

        /// <summary>
        /// Same header focus as the overload above, starting from a group border already at hand.
        /// </summary>
        async private Task TryFocusOnGroup(Border bdr) {
            if (bdr == null) {
                return;
            }

            await Task.Delay(60);

            ToggleButton tb = UIOperation.FindChild<ToggleButton>(bdr, "HeaderSite");
            tb?.Focus();
        }

        /// <summary>
        /// Keys are handled only when the selected item is a StreamerDetails, which includes group
        /// rows. Left collapses a selected group, or from a plain row selects and focuses the
        /// parent group found by GroupKeyName; Right expands a selected group. Both keys are always
        /// marked handled, so the ListView's own Left and Right handling does not run.
        /// </summary>
        private void lvStreamers_PreviewKeyDown(object sender, KeyEventArgs args) {
            if (sender is not ListView lv
                || lv.SelectedItem is not StreamerDetails sd) {
                return;
            }

            switch (args.Key) {
                case Key.Left:
                    args.Handled = true;
                    if (sd is StreamerGroup group) {     // if focus is group header, collapse it
                        group.IsExpanded = false;
                        _ = FocusOnListViewItem(group);
                    }
                    else {
                        if (StreamerList != null) {
                            StreamerGroup parentGroup = StreamerList.FindGroupItem(sd.GroupKeyName);
                            parentGroup.IsSelected = true;
                            _ = FocusOnListViewItem(parentGroup);
                        }
                    }
                    break;
                case Key.Right:
                    args.Handled = true;
                    if (sd is StreamerGroup selectedGroup) {
                        selectedGroup.IsExpanded = true;
                        _ = FocusOnListViewItem(selectedGroup);
                    }
                    break;
                case Key.Return:
                    args.Handled = true;
                    if (lv.SelectedItems.Count == 1 && sd is not StreamerGroup) {
                        // {0} is the separator, so the row with UUID u sends LaunchSession``u``14
                        // through the row's own CommandAction.
                        String newSessionParam = String.Format("{1}{0}{2}{0}{3}",
                                                         "``",
                                                         "LaunchSession",
                                                         sd.UUID,
                                                         14);
                        sd.CommandAction.Execute(newSessionParam);
                    }
                    break;
            }
        }

        /// <summary>
        /// Applies click selection by modifier keys. Ctrl toggles only sd. Shift selects every row
        /// between the anchor _lastClickedItem and sd in Items order, both ends included and
        /// whichever comes first, without clearing others: an anchor at 7 and a click at 3 select
        /// rows 3 to 7. No modifier clears every other row, keeps sd selected if more than one row
        /// was selected before, and otherwise applies select or, when it is null, toggles sd.
        /// </summary>
        private void SelectItem(StreamerDetails sd, bool? select = null) {
            if (sd == null) {
                return;
            }

            int selectedCountOld = sd.SelectedCount;

            bool newSelected = select != null ? (bool)select : !sd.IsSelected;

            // The anchor moves on every click except Shift clicks, so repeated Shift clicks all
            // extend from the same row.
            if ((Keyboard.Modifiers & ModifierKeys.Shift) == 0) {
                _lastClickedItem = sd;
            }

            if ((Keyboard.Modifiers & ModifierKeys.Control) != 0) {
                sd.IsSelected = !sd.IsSelected;
            }
            else if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0) {
                if (_lastClickedItem != null) {
                    int lastIndex = lvStreamers.Items.IndexOf(_lastClickedItem);
                    int currentIndex = lvStreamers.Items.IndexOf(sd);
                    if (lastIndex > currentIndex) {
                        int temp = currentIndex;
                        currentIndex = lastIndex;
                        lastIndex = temp;
                    }
                    // After the swap lastIndex holds the smaller index, which is -1 when either
                    // row is missing from Items; then nothing is selected.
                    if (lastIndex >= 0) {
                        while (lastIndex <= currentIndex) {
                            if (lvStreamers.Items[lastIndex] is StreamerDetails selectItem) {
                                selectItem.IsSelected = true;
                            }
                            lastIndex++;
                        }
                    }
                }
            }
            else {
                foreach (var item in lvStreamers.Items) {
                    if (!item.Equals(sd)) {
                        if (item is StreamerDetails selectItem) {
                            selectItem.IsSelected = false;
                        }
                    }
                }

                if (selectedCountOld > 1) {
                    sd.IsSelected = true;
                }
                else {
                    sd.IsSelected = newSelected;
                }
            }

            // The owner is told only when the count crosses zero: 0 to 1 or 2 to 0 notify, 2 to 1
            // does not.
            if ((selectedCountOld == 0 && sd.SelectedCount > 0) || (selectedCountOld > 0 && sd.SelectedCount == 0)) {
                StreamerList?.OnSelectedItemCountChanged(selectedCountOld, sd.SelectedCount);
            }
        }

        private void GroupItem_PreviewKeyDown(object sender, KeyEventArgs args) {
            if (sender is Border border && border.Name == @"BorderExpander") {
                Expander expander = UIOperation.FindChild<Expander>(border, "ExpanderGroup");
                if (expander != null) {
                    var sg = expander.Tag;
                }
            }
        }

        /// <summary>
        /// When a group header gains focus and, read from the group's first row, exactly one row is
        /// selected in another group, that first row is sought after 100 ms with justTrySeeking,
        /// which scrolls it into view and records it without moving focus away from the header.
        /// </summary>
        async private void GroupItem_GotFocus(object sender, RoutedEventArgs args) {
            if (sender is Border border && border.Name == @"BorderExpander") {
                var gridParent = UIOperation.FindParent<Grid>(border, "");
                if (gridParent != null) {
                    var bdrHoverEffect = UIOperation.FindChild<Border>(gridParent, "BorderHoverEffect");
                }
                Expander expander = UIOperation.FindChild<Expander>(border, "ExpanderGroup");
                if (expander != null) {
                    var v = expander.DataContext;
                    if (v is CollectionViewGroup cvg) {
                        AsyncHelper.RunInUIThread(async () => {
                            await Task.Delay(100);
                            if (cvg.Items.Count > 0) {
                                if (cvg.Items[0] is StreamerDetails sd) {
                                    if (sd.SelectedCount == 1) {
                                        if (lvStreamers.SelectedItems[0] is StreamerDetails sdSelected &&
                                            sdSelected.GroupKeyName != sd.GroupKeyName) {
                                            _ = FocusOnListViewItem(sd, true);
                                        }
                                    }
                                }
                            }
                        }, 0, DispatcherPriority.Normal);
                    }
                }
            }
        }

        private void GroupItem_LostFocus(object sender, RoutedEventArgs args) {
            if (sender is Border border && border.Name == @"BorderExpander") {
                var gridParent = UIOperation.FindParent<Grid>(border, "");
                if (gridParent != null) {
                    var bdrHoverEffect = UIOperation.FindChild<Border>(gridParent, "BorderHoverEffect");
                }
                Expander expander = UIOperation.FindChild<Expander>(border, "ExpanderGroup");
            }
        }
    }
}
