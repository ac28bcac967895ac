/*
 * Code-behind for a WPF ListView of run tasks that connects the view to a
 * RunTaskCollectionViewModel held in DataContext and passes user actions on to it. Most actions go
 * to the view model's CommandAction as text commands. Header clicks become sort requests for
 * CustomSortHandler, and the view model calls back into UpdateHeaderSortIcon to draw the sort
 * arrows. A window message hook marks the shared TabComputerList.IsScrolling flag while wheel
 * input keeps arriving. A timer scrolls the list sideways while a column header is dragged near an
 * edge. OnLoaded must run with a RunTaskCollectionViewModel DataContext before SourceCollection,
 * the hook and the timer exist, and the drag handlers that use the timer are attached only there.
 */
using common.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using solmetix.ViewModel;
using lib = solmetix.Utilities;
using sc = System.ComponentModel;
using System.Windows.Data;
using solmetix.Log;
using solmetix.Controls;
using solmetix.Iris;
using wspi  = solmetix.Properties;
using System.Windows.Input;
using System.Runtime.InteropServices;
using uv = common.Utilities.UtilExtensions;
using AttachedProperties = common.Controls.AttachedProperties;
using System.Windows.Interop;
using solmetix.Utilities;
using System.Windows.Threading;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for RunTaskListView.xaml
    /// </summary>

    public partial class RunTaskListView : UserControl
    {
        /// <summary>
        /// Indexes into _columnWidth, _columnVisible and HeaderTable. Max is not a column: it is
        /// the count (4) used to size the per-column arrays.
        /// </summary>
        public enum ColumnDef
        {
            Name,
            Description,
            UpdatedBy,
            CreatedBy,
            Max
        }

        /// <summary>
        /// Header texts in ColumnDef order. A header's position in this array is also cast directly
        /// to RunTaskCollectionViewModel.SortingColumnIndex, so that enum's values are taken to
        /// follow the same order.
        /// </summary>
        public static readonly string[] HeaderTable = { wspi.Resources.IDS_RUN_TASK_TASK_NAME,
                                                        wspi.Resources.IDS_RUN_TASK_TASK_DESC,
                                                        wspi.Resources.IDS_RUN_TASK_TASK_UPDATED_BY,
                                                        wspi.Resources.IDS_RUN_TASK_TASK_CREATED_BY};

        /// <summary>
        /// Per-column default width and visibility, indexed by ColumnDef and filled once by
        /// InitColumnWidth.
        /// </summary>
        private double[]? _columnWidth = null;
        private bool[]? _columnVisible = null;

        /// <summary>
        /// Header whose column currently shows a sort arrow, so UpdateHeaderSortIcon can reset it
        /// to None when another header takes over.
        /// </summary>
        private GridViewColumnHeader? _lastClickedHeader = null;  // for single selection usage only

        private RunTaskCollectionViewModel? SourceCollection { get; set; } = null;
        private CollectionViewSource? _groupedViewSource { get; set; } = null;
        /// <summary>
        /// Row under the mouse, set on MouseEnter and cleared on MouseLeave; WndProc clears its
        /// hover flag once scrolling stops.
        /// </summary>
        private RunTaskViewModel? _currentTask = null;

        public RunTaskListView()
        {
            InitializeComponent();
            InitColumnWidth();
            // The hook, the timer and the view-model wiring need a presentation source and
            // DataContext, so they are set up on Loaded rather than here.
            Loaded += OnLoaded;
        }

        public System.Action<string>? GroupClickHandler { get; set; } = null;
        public System.Action<string, bool>? FavoriteClickHandler { get; set; } = null;

        public System.Action<RunTaskCollectionViewModel.SortingColumnIndex, System.ComponentModel.ListSortDirection>? CustomSortHandler { get; set; } = null;

        public bool IsVerticalScrollbarVisible { get; set; } = false;

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Each subscription below is removed before it is added, so repeated Loaded events
            // leave exactly one handler attached.
            if (lvControl.View is GridView gridView)
            {
                gridView.Columns.CollectionChanged -= Columns_CollectionChanged;
                gridView.Columns.CollectionChanged += Columns_CollectionChanged;
            }

            if (DataContext is RunTaskCollectionViewModel rtcvm)
            {
                SourceCollection = rtcvm;
                // Lets the view model drive the header sort arrows after it sorts.
                rtcvm.OnUpdateHeaderSortIcon = this.UpdateHeaderSortIcon;
                CreateHook();
                lvControl.PreviewMouseMove -= OnListViewPreviewMouseMove;
                lvControl.PreviewMouseMove += OnListViewPreviewMouseMove;
                lvControl.PreviewMouseLeftButtonUp -= OnListViewPreviewMouseLeftButtonUp;
                lvControl.PreviewMouseLeftButtonUp += OnListViewPreviewMouseLeftButtonUp;
            }
            Unloaded -= OnUnloaded;
            Unloaded += OnUnloaded;
        }

        private bool _ignoreCollectionChange = false;
        /// <summary>
        /// Keeps the first column pinned at index 0 by undoing any move that involves it. Dragging
        /// column 0 to index 2 gives Old=0, New=2, so Move(2,0) brings it back. Dragging column 3
        /// to index 0 gives New=0, so the former first column, now at 1, is moved back by
        /// Move(1,0), leaving the dragged column at 1. Moves that do not touch index 0 are left
        /// alone.
        /// </summary>
        private void Columns_CollectionChanged(object? sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs args)
        {
            if (_ignoreCollectionChange)
            {
                return;
            }
            if (args.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Move)
            {
                int src = -1;
                int dst = -1;
                if (args.OldStartingIndex == 0)
                {
                    src = args.NewStartingIndex;
                    dst = 0;
                }
                else if (args.NewStartingIndex == 0)
                {
                    src = 1;
                    dst = 0;
                }
                if (lvControl.View is GridView gridView && src >= 0 && dst >= 0)
                {
                    // The corrective Move raises this event again, so re-entry is ignored until
                    // 100 ms after that Move.
                    _ignoreCollectionChange = true;
                    // The Move is posted to the dispatcher rather than done here, because the
                    // columns collection is still raising its change notification.
                    _ = this.Dispatcher.BeginInvoke(async () =>
                    {
                        gridView.Columns.Move(src, dst);
                        await Task.Delay(100);
                        _ignoreCollectionChange = false;
                    });
                }
            }
        }

        /// <summary>
        /// Detaching and reattaching lets callers change grouping without the list reacting to each
        /// intermediate change; see ExpandGroups.
        /// </summary>
        public void DetachItemsSource()
        {
            lvControl.ItemsSource = null;
        }

        public void AttachItemsSource()
        {
            // Reattaches the view model's ItemsView, which is only available after OnLoaded has
            // set SourceCollection.
            lvControl.ItemsSource = SourceCollection.ItemsView;
        }
        private void HeaderCheckBox_Checked(object sender, RoutedEventArgs args)
        {
        }

        private void CheckBox_Unchecked(object sender, RoutedEventArgs args)
        {
        }

        private void ButtonSearch_Click(object sender, RoutedEventArgs args)
        {
            if (SourceCollection != null)
            {
                // Search text goes to the view model as a "filter-" command; an empty box still
                // sends the bare prefix.
                var command = "filter-" + tbSearch.Text;
                SourceCollection.CommandAction.Execute(command);
            }

        }

        private void ButtonSort_Click(object sender, RoutedEventArgs args)
        {
        }

        private void ButtonHideCol_Click(object sender, RoutedEventArgs args)
        {
        }

        private void Button_Click(object sender, RoutedEventArgs args)
        {
            CLogger.LOG_DEBUG("*****", "clicked!!");
        }

        /// <summary>
        /// Tracks hover on the view model and remembers the row, so WndProc can clear its hover
        /// flag when a wheel scroll ends.
        /// </summary>
        private void ListViewItem_MouseEnter(object sender, MouseEventArgs args)
        {
            if (sender is ListViewItem lvi && lvi.DataContext is RunTaskViewModel rtvm)
            {  
                _currentTask = rtvm;
                rtvm.IsMouseHover = true;
            }
        }

        private void ListViewItem_MouseLeave(object sender, MouseEventArgs args)
        {
            if (sender is ListViewItem lvi && lvi.DataContext is RunTaskViewModel rtvm)
            {
                rtvm.IsMouseHover = false;
                _currentTask = null;
            }
        }

        /// <summary>
        /// Picks the session type from the button's Name, with any unlisted button meaning Remote.
        /// It then sends "LaunchSession``&lt;UUID&gt;``&lt;type as int&gt;" for the row's
        /// StreamerDetails; the parts are separated by two backticks.
        /// </summary>
        private void ButtonNewSession_Click(object sender, RoutedEventArgs args)
        {
            if (sender is IconButton ib)
            {
                SessionTypeDefs sessionType;
                switch (ib.Name)
                {
                    case "ButtonNewFileTransfer":
                        sessionType = SessionTypeDefs.File;
                        break;
                    case "ButtonNewChat":
                        sessionType = SessionTypeDefs.Chat;
                        break;
                    case "ButtonNewSsh":
                        sessionType = SessionTypeDefs.Ssh;
                        break;
                    default:
                        sessionType = SessionTypeDefs.Remote;
                        break;
                }

                if (ib.DataContext is StreamerDetails details)
                {
                    CLogger.LOG_DEBUG("*****", "click item:{0},uuid:{1}", details.Name, details.UUID);
                    string command = "LaunchSession" 
                        + "``" + details.UUID 
                        + "``" + ((int)sessionType).ToString();
                    SourceCollection.CommandAction.Execute(command);
                }
            }
        }

        /// <summary>
        /// Handles double clicks only. On a single-column row it starts a remote session when the
        /// remote button is visible, otherwise an SSH session when that button is visible, and logs
        /// an error when neither is visible.
        /// </summary>
        private void ListViewItem_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
        {
            if (args.ClickCount == 2)
            {
                AsyncHelper.DoubleClickDispatcher(() =>
                {
                    if (sender is not Border border)
                    {
                        return;
                    }
                    else if (border.Name == "BorderOneColumn")
                    {
                        if (border.DataContext is StreamerDetails sd)
                        {
                            if (sd.ShowRemoteButton == Visibility.Visible)
                            {
                                SourceCollection.CommandAction.Execute(sd.NewRemoteCommand);
                            }
                            else if (sd.ShowSSHButton == Visibility.Visible)
                            {
                                SourceCollection.CommandAction.Execute(sd.NewSSHCommand);
                            }
                            else
                            {
                                CLogger.LOG_ERR("ListView", "[{0}] Not remote neither ssh", sd.UUID);
                            }
                        }
                    }
                });
            }
        }

        private void ListViewItem_MouseRightButtonUp(object sender, MouseButtonEventArgs args)
        {
        }

        /// <summary>
        /// Records whether the first ScrollViewer found under the list is showing its vertical bar.
        /// Nothing is updated until SourceCollection is set, so before OnLoaded the property keeps
        /// its previous value.
        /// </summary>
        private void lvControl_SizeChanged(object sender, SizeChangedEventArgs args)
        {
            if (sender is ListView)
            {
                if (SourceCollection != null)
                {
                    var visibleCount = lvControl
                        .GetVisualChildren<ScrollViewer>()
                        .Count();

                    bool bVisible = false;
                    if (visibleCount > 0)
                    {
                        if (lvControl
                            .GetVisualChildren<ScrollViewer>()
                            .ElementAt(0).ComputedVerticalScrollBarVisibility == Visibility.Visible)
                        {
                            bVisible = true;
                        }
                    }
                    IsVerticalScrollbarVisible = bVisible;
                }
            }
        }

        /// <summary>
        /// Runs once from the constructor. The null check keeps later calls from resetting widths
        /// and visibility already in use.
        /// </summary>
        private void InitColumnWidth()
        {
            if (_columnWidth == null)
            {
                _columnWidth = new double[(int)ColumnDef.Max];
                _columnWidth[(int)ColumnDef.Name] = 120;
                _columnWidth[(int)ColumnDef.Description] = 120;
                _columnWidth[(int)ColumnDef.UpdatedBy] = 110;
                _columnWidth[(int)ColumnDef.CreatedBy] = 110;

                _columnVisible = new bool[(int)ColumnDef.Max];
                _columnVisible[(int)ColumnDef.Name] = true;
                _columnVisible[(int)ColumnDef.Description] = true;
                _columnVisible[(int)ColumnDef.UpdatedBy] = true;
                _columnVisible[(int)ColumnDef.CreatedBy] = true;
            }
        }

        /// <summary>
        /// A null expand does nothing, and true or false is passed on as expand != false.
        /// ItemsSource is detached while the group state changes and then reattached.
        /// </summary>
        public void ExpandGroups(string? groupName, bool? expand)
        {
            if ((expand != null) && (DataContext is TabComputerList tcl))
            {
                DetachItemsSource();
                tcl?.ExpandGroup(groupName, expand != false);
                AttachItemsSource();
            }
        }

        /// <summary>
        /// Lists columns in their current display order, mapping each header text to its id through
        /// ViewSettingsViewModel.ColumnIdNameMap. Headers not in the map are skipped. Width is
        /// truncated to int, and a column is exported as hidden when its ActualWidth is 0 per
        /// BeEqualTo. The result is null when the view is not a GridView.
        /// </summary>
        public List<ColumnConfig>? ExportColumnsInOrder()
        {
            List<ColumnConfig>? result = null;
            if (lvControl.View is GridView gridView)
            {
                result = new List<ColumnConfig>();
                foreach (GridViewColumn col in gridView.Columns)
                {
                    int id = -1;
                    if (ViewSettingsViewModel.ColumnIdNameMap.TryGetKey(col.Header.ToString(), out var colId))
                    {                        
                        id = (int)colId;
                    }
                    if (id >= 0)
                    {
                        result.Add(new ColumnConfig(id, (int)col.ActualWidth, !col.ActualWidth.BeEqualTo(0)));
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Opens the group popup menu on right click, but only for clicks in the top 32 px of the
        /// group border (its header) and only when the menu's first item is a visible ToolMenuItem.
        /// A group without a StreamerGroup context gets an empty name.
        /// </summary>
        private void GroupItem_MouseRightButtonUp(object sender, MouseButtonEventArgs args)
        {
            if (sender is Border bd)
            {
                // click on header
                if (args.GetPosition(bd).Y > 32)
                {
                    return;
                }

                string? gn = (bd.DataContext is StreamerGroup sg) ? sg.Name : "";
                if (PopupGroup.Child is Menu menu && menu.Items.Count > 0)
                {
                    if (menu.Items[0] is ToolMenuItem mi && mi.IsVisible == Visibility.Visible)
                    {
                        if (DataContext is TabComputerList tcl)
                        {
                            // The menu commands are bound to the clicked group before the popup
                            // opens, so its items act on that group.
                            tcl.GroupMenuCommandBinding(gn);
                        }

                        // The popup is placed relative to this control at the cursor, so the
                        // offsets are taken against this control and not the border.
                        PopupGroup.PlacementTarget = this;
                        PopupGroup.Placement = System.Windows.Controls.Primitives.PlacementMode.Relative;
                        var p = args.GetPosition(this);
                        PopupGroup.HorizontalOffset = p.X;
                        PopupGroup.VerticalOffset = p.Y;

                        mi.IsOpened = true;
                        PopupGroup.IsOpen = true;
                    }
                }
            }
        }

        /// <summary>
        /// With CustomSortHandler set, a click maps the header text to a sort column and asks for
        /// the opposite of the column's current direction: Ascending becomes Descending, and
        /// Descending or None becomes Ascending. The arrow is updated later, when the view model
        /// calls UpdateHeaderSortIcon. Without a handler, only the header's Tag is cleared.
        /// </summary>
        private void lvControlHeader_Click(object sender, RoutedEventArgs args)
        {
            if (args.OriginalSource is not GridViewColumnHeader gvch || gvch.Column == null)
            {
                return;
            }
            string? content = gvch.Column.Header as string;
            var sci = RunTaskCollectionViewModel.SortingColumnIndex.Name;
            if (CustomSortHandler != null)
            {
                sci = HeaderContentToSortingColumnIndex(content);
                var sortDir = (AttachedProperties.GridViewSortState.GetSortDirection(gvch.Column) == AttachedProperties.GridViewSortDirection.Ascending) ? sc.ListSortDirection.Descending : sc.ListSortDirection.Ascending;
                CustomSortHandler.Invoke(sci, sortDir);
            }
            else
            {
                gvch.Tag = string.Empty;
            }
        }

        /// <summary>
        /// Finds the header's position in HeaderTable by linear search. When no header matches, the
        /// loop ends with i equal to the table length, so Name is returned. For example, the
        /// updated-by header text gives i = 2.
        /// </summary>
        private RunTaskCollectionViewModel.SortingColumnIndex HeaderContentToSortingColumnIndex(string? content)
        {
            var sci = RunTaskCollectionViewModel.SortingColumnIndex.Name;
            int i = 0;
            foreach (var header in HeaderTable)
            {
                if (content == header)
                {
                    break;
                }
                ++i;
            }
            if (i < HeaderTable.Length)
            {
                sci = (RunTaskCollectionViewModel.SortingColumnIndex)i;
            }
            return sci;
        }

        /// <summary>
        /// Reverse of HeaderContentToSortingColumnIndex; any index past the table's end falls back
        /// to the Name header text.
        /// </summary>
        private string? SortingColumnIndexToHeaderContent(RunTaskCollectionViewModel.SortingColumnIndex sci)
        {
            if ((int)sci < HeaderTable.Length)
            {
                return HeaderTable[(int) sci];
            }
            else
            {
                return HeaderTable[(int)RunTaskCollectionViewModel.SortingColumnIndex.Name];
            }
        }

        /// <summary>
        /// Sets the arrow on the header matching sci, then resets the previously marked header.
        /// Both steps are posted to the dispatcher in that order, so the new arrow is set before
        /// the old one is cleared. A missing header still replaces _lastClickedHeader, with null.
        /// </summary>
        public void UpdateHeaderSortIcon(RunTaskCollectionViewModel.SortingColumnIndex sci, sc.ListSortDirection sortDir)
        {
            string? content = SortingColumnIndexToHeaderContent(sci);
            if (lvControl.View == null)
            {
                CLogger.LOG_ERR("RunTaskListView", " no view");
                return;
            }
            var header = UIOperation.GetColumnHeaderByContent(lvControl, content);
            if (header != null)
            {
                _ = this.Dispatcher.BeginInvoke(() =>
                {
                    AttachedProperties.GridViewSortDirection gvsd = (sortDir == sc.ListSortDirection.Ascending) 
                        ? AttachedProperties.GridViewSortDirection.Ascending : AttachedProperties.GridViewSortDirection.Descending;
                    AttachedProperties.GridViewSortState.SetSortDirection(header.Column, gvsd);
                });
            }

            // This comparison runs now, but the reset and reassignment run later on the
            // dispatcher. When the same header is sorted again, its arrow is only flipped and
            // never reset.
            if (_lastClickedHeader != header)
            {
                _ = this.Dispatcher.BeginInvoke(() =>
                {
                    if (_lastClickedHeader != null)
                    {
                        AttachedProperties.GridViewSortState.SetSortDirection(_lastClickedHeader.Column, AttachedProperties.GridViewSortDirection.None);
                    }
                    _lastClickedHeader = header;
                });
            }
        }
        /// <summary>
        /// Window source that WndProc is hooked into; it is kept so the hook can be removed on
        /// unload or before re-hooking.
        /// </summary>
        private HwndSource? _hwndSource;
        /// <summary>
        /// hook
        /// </summary>
        private void CreateHook()
        {
            // Removes the hook and stops the timer left by an earlier Loaded before creating new
            // ones, so repeated loads never stack hooks or timers.
            _hwndSource?.RemoveHook(WndProc);
            _autoScrollTimer?.Stop();
            _hwndSource = PresentationSource.FromVisual(this) as HwndSource;
            _hwndSource?.AddHook(WndProc);
            _autoScrollTimer = new DispatcherTimer
            {
                Interval = TimeSpan.FromMilliseconds(16) // 약 60FPS
            };
            _autoScrollTimer.Tick += AutoScrollTimer_Tick;
        }

        /// <summary>
        /// Detaches the hook and halts auto-scroll; OnLoaded hooks them up again if the control is
        /// shown once more.
        /// </summary>
        private void OnUnloaded(object sender, RoutedEventArgs args)
        {
            _hwndSource?.RemoveHook(WndProc);
            _autoScrollTimer?.Stop();
        }

        /// <summary>
        /// Sees every message sent to the hosting window. It handles only two message ids and
        /// always returns IntPtr.Zero.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == 0x20e) //0x20E
            {
                Point location = Mouse.GetPosition(lvControl);
                // Check if the mouse is within the control boundaries
                if (location.X >= 0 && location.X <= lvControl.ActualWidth &&
                     location.Y >= 0 && location.Y <= lvControl.ActualHeight)
                {
                    // Marks the message handled while the cursor is over the list, so the window
                    // does not process it further.
                    handled = true;
                }
            }
            else if (msg == 0x20A)//0x20A
            {
                // Each message of this id moves the last-scroll timestamp forward. Only the first
                // message while IsScrolling is false starts the background wait below.
                _tickStarScrolling = Environment.TickCount;
                if (SourceCollection != null && TabComputerList.IsScrolling == false)
                {
                    TabComputerList.IsScrolling = true;
                    lib.AsyncHelper.RunAsync(async () =>
                    {
                        // Polls every 500 ms until 500 ms pass with no new message. For example,
                        // with messages at t=0 and t=300, the check at 500 sees 200 and keeps
                        // waiting, and the check at 1000 sees 700 and stops.
                        do
                        {
                            await Task.Delay(500);
                        } while (Environment.TickCount - _tickStarScrolling <= 500); // wait until no scroll action is detected within 500ms

                        // Ends the scrolling state and clears the hover flag on the row that was
                        // under the mouse.
                        TabComputerList.IsScrolling = false;
                        if (_currentTask != null)
                        {
                            _currentTask.IsMouseHover = false;
                        }
                    });
                }
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Auto-scroll runs only while the left button is held and the cursor is within the
        /// column-header band. A cursor within 50 px of the left edge scrolls left, within 50 px of
        /// the right edge scrolls right, and anywhere else stops the scroll.
        /// </summary>
        private void OnListViewPreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (e.LeftButton != MouseButtonState.Pressed)
            {
                StopAutoScroll();
                return;
            }

            var position = e.GetPosition(lvControl);

            // 컬럼 헤더 높이 불러오기
            double headerHeight = GetColumnHeaderHeight();

            if (position.Y > headerHeight)
            {
                StopAutoScroll();
                return;
            }

            if (position.X < AUTO_SCROLL_EDGE_THRESHOLD)
            {
                _autoScrollDirection = -1;
                // The timer always exists here, because this handler is attached in OnLoaded only
                // after CreateHook has created it.
                if (_autoScrollTimer!.IsEnabled == false)
                {
                    _autoScrollTimer.Start();
                }
            }
            else if (position.X > (lvControl.ActualWidth - AUTO_SCROLL_EDGE_THRESHOLD))
            {
                _autoScrollDirection = 1;
                if (_autoScrollTimer!.IsEnabled == false)
                {
                    _autoScrollTimer.Start();
                }
            }
            else
            {
                StopAutoScroll();
            }
        }

        private void OnListViewPreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            StopAutoScroll();
        }

        /// <summary>
        /// Resets the direction as well as stopping the timer, so a tick already queued does
        /// nothing.
        /// </summary>
        private void StopAutoScroll()
        {
            _autoScrollDirection = 0;
            _autoScrollTimer?.Stop();
        }

        /// <summary>
        /// Moves the horizontal offset by 10 px per tick in the current direction, clamped to [0,
        /// ScrollableWidth]. At offset 5 going left, 5 - 10 = -5 is clamped to 0. At one tick per
        /// 16 ms this comes to roughly 625 px per second.
        /// </summary>
        private void AutoScrollTimer_Tick(object? sender, EventArgs e)
        {
            if (_autoScrollDirection.BeEqualTo(0))
            {
                _autoScrollTimer?.Stop();
                return;
            }

            ScrollViewer? scrollViewer = this.ListScrollViewer;
            if (scrollViewer != null)
            {
                double newOffset = scrollViewer.HorizontalOffset + (_autoScrollDirection * AUTO_SCROLL_SPEED);
                newOffset = Math.Max(0, Math.Min(newOffset, scrollViewer.ScrollableWidth));
                scrollViewer.ScrollToHorizontalOffset(newOffset);
            }
        }

        /// <summary>
        /// Looks for a double ColumnHeaderHeight property on the view model by reflection. If there
        /// is none, it uses the ActualHeight of the first column header found when that is above 0.
        /// Otherwise it returns 32.
        /// </summary>
        private double GetColumnHeaderHeight()
        {
            if (SourceCollection != null)
            {
                var prop = SourceCollection.GetType().GetProperty("ColumnHeaderHeight");
                if (prop != null)
                {
                    var value = prop.GetValue(SourceCollection);
                    if (value is double height)
                    {
                        return height;
                    }
                }
            }
            // find dynamically
            var header = lvControl.FindChild<GridViewColumnHeader>();
            if (header != null && header.ActualHeight > 0)
            {
                return header.ActualHeight;
            }
            // default value
            return 32;
        }

        /// <summary>
        /// Item to be put back into the selection and focused on the next SelectionChanged. Writes
        /// are serialized through _lockClickedItem.
        /// </summary>
        private StreamerDetails? LastClickedItem
        {
            get
            {
                return _lastClickedItem;
            }
            set
            {
                lock (_lockClickedItem)
                {
                    _lastClickedItem = value;
                }
            }
        }

        /// <summary>
        /// Keeps the view model in step with the ListView selection. The count before the change is
        /// read from SelectedCount on the first RunTaskViewModel in AddedItems, or in RemovedItems
        /// if none was added. The count after is lv.SelectedItems.Count. The view model is notified
        /// only when the two differ.
        /// </summary>
        private void lvControl_SelectionChanged(object sender, SelectionChangedEventArgs args)
        {
            int selCountStart = 0;
            int selCountEnd = 0;
            if (sender is ListView lv)
            {
                // Makes the default collection view's current item follow the selected item.
                var cv = System.Windows.Data.CollectionViewSource.GetDefaultView(lvControl.ItemsSource);
                cv?.MoveCurrentTo(lvControl.SelectedItem);

                bool countStarted = true;
                foreach (object item in args.AddedItems)
                {
                    if (item is RunTaskViewModel rtvm)
                    {
                        if (countStarted)
                        {
                            countStarted = false;
                            selCountStart = rtvm.SelectedCount;
                        }
                        rtvm.IsSelected = true;
                    }
                }

                foreach (object item in args.RemovedItems)
                {
                    if (item is RunTaskViewModel rtvm)
                    {
                        if (countStarted)
                        {
                            countStarted = false;
                            selCountStart = rtvm.SelectedCount;
                        }
                        rtvm.IsSelected = false;
                    }
                }

                // A pending LastClickedItem is added back into the selection and focused, then
                // cleared so this happens once.
                if (LastClickedItem != null)
                {
                    LastClickedItem.IsSelected = true;
                    lv.SelectedItems.Add(LastClickedItem);                        
                    _ = FocusOnListViewItem(LastClickedItem);
                    LastClickedItem = null;
                }

                selCountEnd = lv.SelectedItems.Count;
                if (selCountEnd != selCountStart)
                {
                    SourceCollection?.OnSelectedItemCountChanged(selCountStart, selCountEnd);
                }
            }
        }

        /// <summary>
        /// Returns the value of result after the delayed lookup has run. The awaited operation
        /// finishes only once the async lambda has completed, so the false set there is returned.
        /// </summary>
        private async Task<bool> FocusOnListViewItem(StreamerDetails sd, bool justTrySeeking = false)
        {
            if (sd == null)
            {
                return false;
            }
            lvControl.ScrollIntoView(sd);
            bool result = true;
            // InvokeAsync with an async lambda yields an operation whose result is the lambda's
            // Task. The first await gets that Task, and the second waits for the lambda to finish.
            await await this.Dispatcher.InvokeAsync(async () =>
            {
                await Task.Delay(100);
                if (TryGetListViewItemContainer(sd, out var lvi))
                {
                    // A found container is focused unless the caller only wants to seek. When
                    // seeking, the item is remembered in _sdInvisibleWithGroupFocus instead of
                    // being focused.
                    if( justTrySeeking == false )
                    {
                        _sdInvisibleWithGroupFocus = null;
                        lvi?.Focus();
                        System.Windows.Input.Keyboard.Focus(lvi);
                    }
                    else
                    {
                        _sdInvisibleWithGroupFocus = sd;
                    }
                }
                else
                {
                    // No container exists yet for the item (for example, it is not realized), so
                    // it is remembered and false is returned.
                    _sdInvisibleWithGroupFocus = sd;
                    result = false;
                }
            });
            return result;
        }

        /// <summary>
        /// Returns true only when sd is non-null and the generator already has a ListViewItem
        /// container for it.
        /// </summary>
        private bool TryGetListViewItemContainer(StreamerDetails? sd, out ListViewItem? lvi)
        {
            lvi = null;
            return (sd != null && (lvi = lvControl.ItemContainerGenerator.ContainerFromItem(sd) as ListViewItem) != null);
        }

        /// <summary>
        /// Waits 60 ms, finds the group named by sd's GroupKeyName (in schedule-access mode) or its
        /// Category, and focuses that group's HeaderSite toggle button. Nothing happens when no
        /// group or GroupItem matches.
        /// </summary>
        private async Task TryFocusOnGroup(StreamerDetails? sd)
        {
            // to align the cursor on group.
            if (sd == null) return;
            await Task.Delay(60);
            var cv = System.Windows.Data.CollectionViewSource.GetDefaultView(lvControl.ItemsSource);
            if( cv != null )
            {
                var groupKey = sd.IsScheduleAccessMode ? sd.GroupKeyName : sd.Category;
                GroupItem? gi = null;
                foreach (CollectionViewGroup cvg in cv.Groups)
                {
                    if ((string?)cvg.Name == groupKey)
                    {
                        gi = lvControl.GetVisualChildren<GroupItem>().FirstOrDefault(o => o.DataContext == cvg);
                        break;
                    }
                }

                if (gi != null)
                {
                    var tb = gi.FindChild<ToggleButton>("HeaderSite");
                    tb?.Focus();
                }
            }
        }

        /// <summary>
        /// Same focusing as the overload above, starting from a group border already in hand.
        /// </summary>
        private async Task TryFocusOnGroup(Border? bdr)
        {
            // to align the cursor on group.
            if (bdr == null) return;
            await Task.Delay(60);
            var tb = bdr.FindChild<ToggleButton>("HeaderSite");
            tb?.Focus();
        }

        /// <summary>
        /// Acts only when the selected item is a RunTaskViewModel. Return is always marked handled
        /// but starts a remote session only with exactly one row selected. Escape clears the
        /// selection.
        /// </summary>
        private void lvControl_PreviewKeyDown(object sender, KeyEventArgs args)
        {
            if (sender is ListView lv)
            {
                if (lv.SelectedItem is RunTaskViewModel rvm)
                {
                    switch (args.Key)
                    {
                        case Key.Return:
                        {
                            args.Handled = true;
                            if (lv.SelectedItems.Count == 1)
                            {
                                // Uses the same two-backtick LaunchSession format as
                                // ButtonNewSession_Click, with Remote as the session type.
                                string command = "LaunchSession" + "``" + rvm.Id + "``" + ((int)(SessionTypeDefs.Remote)).ToString();
                                rvm.CommandAction.Execute(command);
                            }
                        }
                        break;
                        case Key.Escape:
                        {
                            ClearSelection();
                        }
                        break;
                        case Key.Left:
                            break;
                    }
                }
            }
        }

        private void GroupItem_PreviewKeyDown(object sender, KeyEventArgs args)
        {
            if (sender is Border border && border.Name == "BorderExpander")
            {
                var expander = border.FindChild<Expander>("ExpanderGroup");
                if (expander != null)
                {
                    var dic = expander.Tag;
                }
            }
        }


        /// <summary>
        /// When a group header gets focus, it waits 100 ms and then checks the group's first item.
        /// If that item has a SelectedCount of 1 and the first selected row is in another group, it
        /// seeks to the item without focusing it, so the item is recorded in
        /// _sdInvisibleWithGroupFocus.
        /// </summary>
        private void GroupItem_GotFocus(object sender, RoutedEventArgs args)
        {
            if (sender is Border border)
            {
                if (border.Name == "BorderExpander")
                {
                    var grid = border.FindParent<Grid>();
                    if (grid != null)
                    {
                        var bdrHoverEffect = grid.FindChild<Border>("BorderHoverEffect");
                    }
                    var expander = border.FindChild<Expander>("ExpanderGroup");
                    if (expander?.DataContext is CollectionViewGroup cvg)
                    {
                        AsyncHelper.RunInUIThread(async () =>
                        {
                            await Task.Delay(100);
                            if (cvg.Items.Count > 0 &&
                                cvg.Items[0] is StreamerDetails sd0 &&
                                sd0.SelectedCount == 1 &&
                                lvControl.SelectedItems[0] is StreamerDetails sd0s &&
                                sd0s.GroupKeyName != sd0.GroupKeyName)
                            {
                                _ = FocusOnListViewItem(sd0, true);
                            }
                        });
                    }
                }
            }
        }

        private void GroupItem_LostFocus(object sender, RoutedEventArgs args)
        {
            if (sender is Border border)
            {
                if (border.Name == "BorderExpander")
                {
                    var grid = border.FindParent<Grid>();
                    if (grid != null)
                    {
                        var bdrHoverEffect = grid.FindChild<Border>("BorderHoverEffect");
                    }
                    var expander = border.FindChild<Expander>("ExpanderGroup");
                }
            }
        }

        private StreamerDetails? _lastClickedItem = null;
        private readonly object _lockClickedItem = new object();
        /// <summary>
        /// Item last sought or not found by FocusOnListViewItem; it is cleared when an item
        /// actually receives focus.
        /// </summary>
        private StreamerDetails? _sdInvisibleWithGroupFocus = null;
        private bool _leftActionToCollapseGroup = true;
        private const double AUTO_SCROLL_EDGE_THRESHOLD = 50;
        private const double AUTO_SCROLL_SPEED = 10;
        private const int _customScrollBarDelta = 10;

        private ScrollViewer? _scrollViewer;
        private DispatcherTimer? _autoScrollTimer;
        /// <summary>
        /// -1, 0 or +1, multiplied by AUTO_SCROLL_SPEED on each tick; 0 means idle.
        /// </summary>
        private double _autoScrollDirection = 0;

        /// <summary>
        /// Looks up the first ScrollViewer under the list and caches it once found; until one is
        /// found, each access searches again.
        /// </summary>
        private ScrollViewer? ListScrollViewer
        {
            get
            {
                if (_scrollViewer == null)
                {
                    _scrollViewer = lvControl.FindChild<ScrollViewer>();
                }
                return _scrollViewer;
            }
        }

        int i = 0;
        /// <summary>
        /// Clears IsSelected on each selected row, deselects everything with SelectedIndex -1 and
        /// reports the change from the old count to 0. An empty selection does nothing.
        /// </summary>
        private void ClearSelection()
        {
            if (lvControl.SelectedItems.Count > 0)
            {
                var selCountStart = lvControl.SelectedItems.Count;
                foreach (var item in lvControl.SelectedItems)
                {
                    if (item is RunTaskViewModel vm)
                    {
                        vm.IsSelected = false;
                    }
                }
                lvControl.SelectedIndex = -1;
                SourceCollection?.OnSelectedItemCountChanged(selCountStart, 0);
            }
        }
        /// <summary>
        /// Environment.TickCount of the most recent wheel message seen by WndProc.
        /// </summary>
        int _tickStarScrolling = 0;
    }
}
