/*
 * Shows one directory listing as a sortable, column-reorderable WPF ListView, with a toolbar, an
 * editable path combo box (OftenList) and an animated loading image. The control does no file work
 * itself. Toolbar buttons, keys and renames become dot-separated command strings that start with
 * this control's Name and run through the view model's CommandAction, while path changes,
 * selection and file double-clicks go to the host through three delegate properties. The view
 * model is taken from DataContext on Loaded. Sorting, selection totals, arrow keys and type-ahead
 * search all index DirectoryItems by position, so they rely on its order matching the ListView's
 * items.
 */
using ChromeTabs.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using System.Windows.Shapes;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for FileViewControl.xaml
    /// </summary>
    public partial class FileViewControl : UserControl, ILogSource
    {
        /// <summary>
        /// Set only in OnLoaded, and only when DataContext is an FTControlViewModel. Most handlers
        /// return early while it is null, but SortColumn, ReSort, ForceRefresh and the key handlers
        /// expect it to be set, so they should only run after Loaded.
        /// </summary>
        FTControlViewModel _DataContext = null;
        /// <summary>
        /// Tag that CLogger calls use to mark this control as the log source.
        /// </summary>
        public string ModuleName { get { return "FileViewCtrl"; } }
        public PathChangedHandler OnPathChanged { get; set; }
        public FileSelectedHandler OnFileSelected { get; set; }
        public FileDoubleClickedHandler OnFileDoubleClicked { get; set; }
        /// <summary>
        /// The starting sort state is the name header with Descending, so the first click on a
        /// header whose text equals this string toggles it to Ascending. Any other header starts at
        /// Ascending.
        /// </summary>
        private string _lastSortHeader = Properties.Resources.IDS_FILE_FIELD_NAME;
        private ListSortDirection _lastSortDirection = ListSortDirection.Descending;
        /// <summary>
        /// Header armed by a left press on its text. It is cleared at the start of every press and
        /// after every drop.
        /// </summary>
        private GridViewColumnHeader? _draggingHeader = null;
        private Point _dragStartPoint;
        /// <summary>
        /// Type-ahead prefix, kept lower-case. It grows with each typed character and is cut back
        /// to the newest character when the longer prefix matches no name.
        /// </summary>
        private string _historyInputKey = "";

        /// <summary>
        /// The getter is true when both controls are disabled, which matches the loading state the
        /// setter applies.
        /// </summary>
        public bool LoadingMode
        {
            get
            {
                return !OftenList.IsEnabled && !FileListView.IsEnabled;
            }
            set
            {
                // Both controls are switched together, so the getter's "both disabled" test stays
                // true for exactly the state this branch sets.
                if (value)
                {
                    OftenList.IsEnabled = false;
                    FileListView.IsEnabled = false;
                }    
                else
                {
                    OftenList.IsEnabled = true;
                    FileListView.IsEnabled = true;
                }    
            }
        }

        /// <summary>
        /// True while a row's rename TextBox is active. FileList_PreviewKeyDown ignores every key
        /// while it is set, so typing in the box does not trigger type-ahead, F2, F5 or Delete on
        /// the list.
        /// </summary>
        private bool _itemEditing = false;
        /// <summary>
        /// Background loop that cycles the loading frames. The loop sets it back to null when it
        /// exits.
        /// </summary>
        private Task? _refreshTask = null;
        /// <summary>
        /// Read by the animation loop after each frame delay, so a stop takes effect within about
        /// 100 ms of StopAnimation.
        /// </summary>
        private bool _stopRefresh = false;
        /// <summary>
        /// Filled in OnLoaded with the frames "loading01" to "loading16", in that order.
        /// </summary>
        private List<DrawingImage> _refreshImages = new List<DrawingImage>();
        /// <summary>
        /// The loop only logs when an entry of Items is itself a ListViewItem. It has no effect on
        /// the returned count, which comes from the ListView's own SelectedItems.
        /// </summary>
        public int SelectedItemCount
        {
            get
            {
                foreach (var item in FileListView.Items)
                {
                    ListViewItem? listViewItem = item as ListViewItem;
                    if (listViewItem != null)
                    {
                        CLogger.LOG_DEBUG(ModuleName, "***** IsSelected:{0}", listViewItem.IsSelected);
                    }
                }
                return FileListView.SelectedItems.Count;
            }
        }

        public FileViewControl()
        {
            InitializeComponent();
            // The view model and the frame images are picked up in OnLoaded, when the control is
            // in the tree and an inherited DataContext can be read.
            Loaded += OnLoaded;
        }

        private async void OnLoaded(object sender, RoutedEventArgs args)
        {
            // If DataContext is not an FTControlViewModel, _DataContext stays null and most
            // handlers become no-ops.
            var dataContext = this.DataContext as FTControlViewModel;
            if (dataContext != null)
            {
                _DataContext = dataContext;
            }
            ImageRefreshing.IsVisibleChanged += ImageRefreshing_IsVisibleChanged;
            // The "{0:00}" format pads to two digits: i = 1 gives "loading01" and i = 16 gives
            // "loading16". FindResource throws if a key is missing, and a resource that is not a
            // DrawingImage is added as null.
            for (int i = 1; i <= 16; i++)
            {
                var source = Application.Current.FindResource("loading" + String.Format("{0:00}", i)) as DrawingImage;
                _refreshImages.Add(source);
            }
        }

        /// <summary>
        /// Makes column 0 fill the width the other columns leave free, with a floor of 150.
        /// Example: a list 800 wide with columns of 300, 120, 100 and 130 gives width = -300 + 650
        /// = 350, so column 0 becomes 800 - 350 = 450. A list 400 wide gives 50, so column 0 falls
        /// back to 150. The GridView needs at least one column.
        /// </summary>
        private void SetFilesColumnSize()
        {
            GridView? gv = FileListView.View as GridView;
            if (gv != null)
            {
                // Starting at minus column 0's width leaves, after the loop, the total width of
                // every column except column 0.
                double width = -gv.Columns[0].ActualWidth;

                foreach (var column in gv.Columns)
                {
                    width += column.ActualWidth;
                }

                var defaultWidth = 150;
                gv.Columns[0].Width = (FileListView.ActualWidth - width) > defaultWidth ? FileListView.ActualWidth - width : defaultWidth;
            }
        }
        /// <summary>
        /// Sizes the columns once, on load. OnSizeChanged repeats this on every resize.
        /// </summary>
        private void MainWindow_Loaded(object sender, RoutedEventArgs e)
        {
            SetFilesColumnSize();
        }
        private void ComboBox_Selected(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {

        }

        private void OnSizeChanged(object sender, SizeChangedEventArgs args)
        {
            SetFilesColumnSize();
        }
        /// <summary>
        /// Acts on the first DirectoryItems entry, in collection order, that is selected or under
        /// the mouse. A folder that is selected or hovered raises OnPathChanged. A file raises
        /// OnFileDoubleClicked only when it is hovered. A selected file that is not hovered is
        /// skipped, so the search goes on. Example: a selected file at 2 and a hovered folder at 5
        /// lead to a path change to the folder.
        /// </summary>
        private void FileList_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs args)
        {
            if (!(sender is System.Windows.Controls.ListView))
            {
                return;
            }
            if (_DataContext == null)
            {
                return;
            }
            // Only left-button double-clicks are handled. Other buttons leave the list unchanged.
            if (args.LeftButton != MouseButtonState.Pressed)
            {
                return;
            }
            foreach (var item in _DataContext.DirectoryItems)
            {
                if (item.IsSelected || item.IsMouseOver)
                {
                    if (item.IsFolder)
                    {
                        if (OnPathChanged != null)
                        {
                            OnPathChanged(item);
                        }
                        break;
                    }
                    else
                    {
                        if (item.IsMouseOver)
                        {
                            if (OnFileDoubleClicked != null)
                            {
                                OnFileDoubleClicked(item);
                            }
                            break;
                        }
                    }    
                }    
            }
        }
        /// <summary>
        /// Clears the selection when the topmost visual under the pointer is not exactly a
        /// ListBoxItem. The test compares exact runtime types, so a derived container or an element
        /// drawn inside a row counts as "not a ListBoxItem".
        /// </summary>
        private void FileList_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
        {
            var hit = VisualTreeHelper.HitTest(FileListView, args.GetPosition(FileListView));
            if (hit.VisualHit.GetType() != typeof(ListBoxItem))
            {
                FileListView.UnselectAll();
            }
        }

        private void OftenList_KeyDown(object sender, System.Windows.Input.KeyEventArgs args)
        {
            // Enter navigates to the typed text. The third constructor argument is the path, as
            // the item-based call in OftenList_SelectionChanged shows, so the raw combo text goes
            // in as the path with an empty name.
            if (args.Key == Key.Return)
            {
                DirectoryItemInfo info = new DirectoryItemInfo(false, "", OftenList.Text, "", true, 0, 0, "", null, UInt16.MaxValue);
                if (OnPathChanged != null)
                {
                    OnPathChanged(info);
                }
            }
            else
            {
                // Other keys close the drop-down while the text matches no entry, so free typing
                // does not leave the list open.
                if (OftenList.SelectedIndex == -1)
                {
                    OftenList.IsDropDownOpen = false;
                }
            }
            return;
        }

        private void OftenList_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs args)
        {
            // SelectedIndex is -1 when the text was edited or cleared. That is not a navigation,
            // so nothing is raised.
            if (OftenList.SelectedIndex == -1)
            {
                return;
            }

            if (_DataContext == null)
            {
                return;
            }
            // Assumes the combo's items are in the same order as ClickablePaths, since the combo
            // index is used directly as an index into it.
            var item = _DataContext.ClickablePaths[OftenList.SelectedIndex];
            DirectoryItemInfo info = new DirectoryItemInfo(false, item.Name, item.Path, "", true, 0, 0, "", null, UInt16.MaxValue);
            if (OnPathChanged != null)
            {
                OnPathChanged(info);
            }
        }
        /// <summary>
        /// OrderBy is a stable sort, so items that compare equal keep their relative order. The
        /// sorted copy is written back into the same DirectoryItems instance with Clear and Add, so
        /// anything bound to that collection keeps its reference. Needs _DataContext to be set.
        /// </summary>
        private void SortColumn(string sortBy, ListSortDirection direction)
        {
            var sortedList = _DataContext.DirectoryItems.OrderBy(item => item, new SortComparer(sortBy, direction)).ToList();
            _DataContext.DirectoryItems.Clear();
            foreach (DirectoryItemInfo info in sortedList)
            {
                _DataContext.DirectoryItems.Add(info);
            }
        }
        private void GridViewColumnHeader_Click(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader? header = e.OriginalSource as GridViewColumnHeader;
            // The Padding role belongs to the filler header to the right of the last column.
            // Clicking it does not sort.
            if (header != null && header.Role != GridViewColumnHeaderRole.Padding)
            {
                ListSortDirection newDir;
                // A different column always starts Ascending, and the same column toggles.
                // Example: with Name/Descending stored, clicking Name sorts Ascending, and then
                // clicking Size sorts Size Ascending. The header text is the sort key, matched in
                // SortComparer against the resource strings.
                if (header.Column.Header as string != _lastSortHeader)
                {
                    newDir = ListSortDirection.Ascending;
                }
                else
                {
                    if (_lastSortDirection == ListSortDirection.Ascending)
                    {
                        newDir = ListSortDirection.Descending;
                    }
                    else
                    {
                        newDir = ListSortDirection.Ascending;
                    }
                }
                SortColumn(header.Column.Header as string, newDir);
                // Stored only after sorting. ReSort reapplies this pair, for example after the
                // items have been reloaded.
                _lastSortHeader = header.Column.Header as string;
                _lastSortDirection = newDir;
            }
        }

        public void ReSort()
        {
            // The stored header can be null when a clicked header's content was not a string.
            if (_lastSortHeader != null)
            {
                SortColumn(_lastSortHeader, _lastSortDirection);
            }
        }
        /// <summary>
        /// Arms a column drag only when the press started on the header's TextBlock. Presses
        /// elsewhere on the header, such as on the resize gripper, leave _draggingHeader null, so a
        /// column resize never starts a move.
        /// </summary>
        private void ColumnHeader_PreviewMouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            _draggingHeader = null;
            if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                if (!(e.OriginalSource is TextBlock))
                {
                    return;
                }
                GridViewColumnHeader? header = sender as GridViewColumnHeader;
                if (header != null)
                {
                    // GetPosition(null) is used here and in ColumnHeader_MouseMove, so both points
                    // share one reference frame for the distance test.
                    _dragStartPoint = e.GetPosition(null);
                    _draggingHeader = header;
                }
            }
        }

        private void ColumnHeader_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (_draggingHeader != null && e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                Point currentPosition = e.GetPosition(null);
                // The system drag thresholds keep a plain click on a header from being treated as
                // a drag, so a click still reaches GridViewColumnHeader_Click.
                if (Math.Abs(currentPosition.X - _dragStartPoint.X) > SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(currentPosition.Y - _dragStartPoint.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    // The header is both the drag source and the data. DoDragDrop does not return
                    // until the drop or cancel has finished.
                    System.Windows.DragDrop.DoDragDrop(_draggingHeader, _draggingHeader, DragDropEffects.Move);
                }
            }
        }

        /// <summary>
        /// Moves the dragged column to the slot of the column it was dropped on. Example with
        /// columns [A,B,C,D]: dropping B (1) on D (3) removes B to give [A,C,D], then inserts at 3
        /// to give [A,C,D,B], so B lands after D. Dropping D (3) on B (1) gives [A,B,C] and then
        /// [A,D,B,C], so D lands before B.
        /// </summary>
        private void ColumnHeader_Drop(object sender, DragEventArgs e)
        {
            if (_draggingHeader == null)
            {
                return;
            }

            TextBlock? target = e.OriginalSource as TextBlock;
            if (target != null)
            {
                GridView? gridView = FileListView.View as GridView;
                GridViewColumn? targetColumn = null;
                // The target column is found by matching header text, so when two columns have the
                // same header text the first one wins.
                foreach (GridViewColumn column in gridView.Columns)
                {
                    if ((column.Header as string) == target.Text)
                    {
                        targetColumn = column;
                        break;
                    }
                }

                if (targetColumn != null && _draggingHeader.Column != targetColumn)
                {
                    int draggedIndex = gridView.Columns.IndexOf(_draggingHeader.Column);
                    int targetIndex = gridView.Columns.IndexOf(targetColumn);

                    gridView.Columns.RemoveAt(draggedIndex);
                    gridView.Columns.Insert(targetIndex, _draggingHeader.Column);
                }
            }

            // Cleared on every path that gets past the first check, including drops that do not
            // land on a TextBlock.
            _draggingHeader = null;
        }
        public void RefreshIcons()
        {
            // Forces the toolbar to redraw, so icon changes show up.
            toolbarPanel.InvalidateVisual();
        }
        public void ForceRefresh()
        {
            // Sends the same "<Name>.FTActionRefresh" command as the refresh button and F5,
            // without any user input.
            _DataContext.CommandAction.Execute(this.Name + ".FTActionRefresh");
        }
        private void Button_Click(object sender, RoutedEventArgs args)
        {
            if (_DataContext == null)
            {
                return;
            }
            IconButton? source = sender as IconButton;
            if (source == null)
            {
                return;
            }

            // Each case maps a toolbar button's x:Name to a command string that starts with this
            // control's Name. A button whose name is not listed does nothing.
            switch (source.Name)
            {
                case "ButtonHome":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionGoHome");
                    break;
                case "ButtonPrevious":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionGoBack");
                    break;
                case "ButtonNext":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionGoNext");
                    break;
                case "ButtonParentFolder":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionParentFolder");
                    break;
                case "ButtonNewFolder":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionNewFolder");
                    break;
                case "ButtonHiddenFiles":
                    {
                        // The IsEnabled check stops a disabled button from changing its icon and
                        // sending a toggle.
                        if (!source.IsEnabled)
                        {
                            break;
                        }

                        var action = this.Name + ".FTActionToggleHiddenFiles";
                        var img = Application.Current.FindResource("icon_file_menu_file_hidden") as DrawingImage;
                        // The current mode is read from the button's image. It is compared by
                        // reference with the instance FindResource returns. The "hidden" icon
                        // means files are hidden now, so the button switches to "show" and sends
                        // ".show". Any other image switches it back and sends ".hide".
                        // SetHiddenFileButton uses the same two resources, which keeps this test
                        // consistent.
                        if (source.Source == img)
                        {
                            source.Source = Application.Current.FindResource("icon_file_menu_file_show") as DrawingImage;
                            source.ToolTip = "Current: Show Hidden Files\nClick to hide";
                            action += ".show";
                        }
                        else
                        {
                            source.Source = img;
                            source.ToolTip = "Current: Don't Show Hidden Files\nClick to show";
                            action += ".hide";
                        }
                        _DataContext.CommandAction.Execute(action);
                    }
                    break;
                case "ButtonDelete":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionDelete");
                    break;
                case "ButtonRefresh":
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionRefresh");
                    break;
            }
        }

        /// <summary>
        /// Rebuilds the selection summary, the Delete button state and the OnFileSelected notice on
        /// every selection change. Deleting is allowed when any selected entry is not a system item
        /// and is not "." or "..".
        /// </summary>
        private void FileList_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs args)
        {
            bool deleteable = false;
            int selectedItemCount = 0;
            string totalFileSize = "0 KB";
            ListView? fileListView = sender as ListView;
            if (fileListView != null)
            {
                selectedItemCount = fileListView.SelectedItems.Count;
                if (_DataContext != null )
                {
                    int index = 0;
                    long totalFileSizeInBytes = 0;
                    // ListView items and DirectoryItems are walked together by position and stop
                    // at the shorter of the two. An entry counts as selected when its IsSelected
                    // is set or when its position equals the ListView's SelectedIndex.
                    foreach (var item in fileListView.Items)
                    {
                        if (index >= _DataContext.DirectoryItems.Count)
                        {
                            break;
                        }
                        var dii = _DataContext.DirectoryItems[index];
                        if (dii.IsSelected || (index == fileListView.SelectedIndex))
                        {
                            if (!dii.IsSystem && dii.Name != ".."  && dii.Name != ".")
                            {
                                deleteable = true;
                            }
                            // Only positive sizes are added. Example: selected files of 1024 and
                            // 2048 bytes plus a folder of size 0 give 3072, which FileSizeToStr
                            // formats.
                            if (dii.FileSizeInBytes > 0)
                            {
                                totalFileSizeInBytes += dii.FileSizeInBytes;
                            }
                        }    
                        index++;
                    }
                    totalFileSize = Util.FileSizeToStr(totalFileSizeInBytes);
                }    
            }
            lbSelectedCount.Content = String.Format(Properties.Resources.IDS_FILEMGR_SEL_INFO, selectedItemCount, totalFileSize);
            ButtonDelete.IsEnabled = deleteable;
            // The overlay rectangle shows exactly when Delete is disabled.
            RectDelete.Visibility = ButtonDelete.IsEnabled ? Visibility.Collapsed : Visibility.Visible;
            if (OnFileSelected != null)
            {
                // The host receives the deleteable flag, not a plain "anything selected" flag.
                OnFileSelected(deleteable);
            }
        }

        /// <summary>
        /// Collects, in list order, the ListView items whose DirectoryItems names start with the
        /// current prefix, ignoring case. It returns them together with the position, within that
        /// match list, of the last match whose IsSelected is set, or -1 if none is. The comparison
        /// uses _historyInputKey, which is also what every caller passes as the key.
        /// </summary>
        private (List<object>, int) SearchItemStartsWith(ListView lv, string key)
        {
            List<object> isList = new List<object>();
            int currentIndex = -1;
            int index = -1;
            foreach (var item in lv.Items)
            {
                index++;
                if (index < _DataContext.DirectoryItems.Count)
                {
                    var fileInfo = _DataContext.DirectoryItems[index];
                    if (fileInfo.Name.ToLower().StartsWith(_historyInputKey))
                    {
                        isList.Add(item);
                        if (fileInfo.IsSelected) 
                        {
                            currentIndex = isList.Count - 1;
                        }
                    }
                }
            }
            return new (isList, currentIndex);
        }

        /// <summary>
        /// Turns a WPF Key into the character it types under the current keyboard state and layout,
        /// including Shift, using Win32 GetKeyboardState and ToUnicode. Only a result of exactly
        /// one character is returned. Anything else gives null, so keys that translate to no
        /// character are handled by the Key overload of HandleKey.
        /// </summary>
        private char? GetCharFromKey(Key key)
        {
            var virtualKey = KeyInterop.VirtualKeyFromKey(key);
            if (virtualKey == 0) return null;

            byte[] keyboardState = new byte[256];
            Win32.GetKeyboardState(keyboardState);

            StringBuilder sb = new StringBuilder(2);
            int result = Win32.ToUnicode((uint)KeyInterop.VirtualKeyFromKey(key), 0, keyboardState, sb, sb.Capacity, 0);
            if (result == 1)
            {
                return sb[0];
            }
            return null;
        }

        /// <summary>
        /// Runs as a Preview handler, so it sees keys before the ListView's own handling. Character
        /// keys feed type-ahead but stay unhandled, so the ListView still gets them. A navigation
        /// or command key that HandleKey acts on is marked handled, which stops the ListView's
        /// default response, for example its own arrow-key movement.
        /// </summary>
        private void FileList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (_DataContext == null) 
            { 
                return; 
            }
            ListView? lv = sender as ListView;
            if (lv==null)
            {
                return;
            }

            // While a rename box is open, its keys tunnel through here first. Returning early lets
            // them reach the TextBox untouched.
            if (_itemEditing)
            {
                return;
            }
            var character = GetCharFromKey(e.Key);
            if (character !=null )
            {
                HandleKey(lv, character.ToString().ToLower());
            }
            else if (HandleKey(lv, e.Key))
            {
                e.Handled = true;
            }
        }
        /// <summary>
        /// Handles arrows, F2, F5 and Delete, and returns true when it acted, so the caller can
        /// mark the key handled.
        /// </summary>
        private bool HandleKey(ListView lv, Key key)
        {
            bool isMoved = false;
            switch (key)
            {
                case Key.Up:
                case Key.Down:
                    {
                        int currentIndex = -1;
                        int index = -1;
                        // Starts from the first DirectoryItems entry with IsSelected set. With
                        // nothing selected, either arrow goes to index 0. Movement wraps around:
                        // with 5 items, Up from 0 goes to 4 and Down from 4 goes to 0.
                        foreach (var item in lv.Items)
                        {
                            index++;
                            if (index < _DataContext.DirectoryItems.Count)
                            {
                                if (_DataContext.DirectoryItems[index].IsSelected)
                                {
                                    currentIndex = index;
                                    break;
                                }
                            }
                        }
                        if (currentIndex == -1)
                        {
                            currentIndex = 0;
                        }
                        else if (key == Key.Up)
                        {
                            if (currentIndex == 0) 
                            {
                                currentIndex = lv.Items.Count - 1;
                            }
                            else
                            {
                                currentIndex--;
                            }                                    
                        }
                        else if (key == Key.Down)
                        {
                            if (currentIndex == lv.Items.Count - 1)
                            {
                                currentIndex = 0;
                            }
                            else
                            {
                                currentIndex++;
                            }
                        }

                        // An empty list has no index 0, so nothing is selected.
                        if (lv.Items.Count == 0)
                        {
                            break;
                        }
                        var item0 = lv.Items[currentIndex];
                        // The selection is set through the view model's
                        // DirectoryItemsSelectedIndex rather than on the ListView directly, and
                        // the row is then scrolled into view.
                        _DataContext.DirectoryItemsSelectedIndex = lv.Items.IndexOf(item0);
                        lv.ScrollIntoView(item0);
                        isMoved = true;
                    }
                    break;
                case Key.F2:
                    // Rename starts only when the view model reports exactly one selected item.
                    // Rows whose container has not been generated give a null container, which
                    // FindListViewItemObj skips.
                    if (_DataContext.SelectedItemCount == 1)
                    {
                        foreach (var item in FileListView.Items)
                        {
                            ListViewItem lvitem = (ListViewItem)FileListView.ItemContainerGenerator.ContainerFromItem(item);
                            var obj = FindListViewItemObj(lvitem, "TextBoxName");
                            TextBox? textBox = obj as TextBox;
                            if (textBox != null)
                            {
                                var dii = textBox.DataContext as DirectoryItemInfo;
                                if (dii != null && !dii.IsSystem && dii.IsSelected)
                                {
                                    // If that row is already being edited, the text is left alone
                                    // and the key is still reported as handled.
                                    if (!dii.IsEditing)
                                    {
                                        textBox.Text = dii.Name;
                                        dii.IsEditing = true;
                                        _itemEditing = true;
                                        textBox.Focus();
                                        textBox.CaretIndex = textBox.Text.Length;
                                    }
                                    isMoved = true;
                                    break;
                                }
                            }
                        }
                    }
                    break;
                case Key.F5:
                    _DataContext.CommandAction.Execute(this.Name + ".FTActionRefresh");
                    isMoved = true;
                    break;
                case Key.Delete:
                    // Delete is sent only when the ListView has a selection. Otherwise the key is
                    // left unhandled.
                    if (FileListView.SelectedItems.Count > 0)
                    {
                        _DataContext?.CommandAction.Execute(this.Name + ".FTActionDelete");
                        isMoved = true;
                    }    
                    break;
            }
            return isMoved;
        }

        /// <summary>
        /// Type-ahead search. The character is first added to the prefix and the first match is
        /// used. If nothing matches, the prefix restarts at this one character, and repeated
        /// presses cycle through the matches. Example with "alpha", "apple" and "beta": typing a
        /// selects alpha, and typing p selects apple. Typing a again makes "apa", which matches
        /// nothing, so the prefix resets to "a" and, because apple is the last match, selection
        /// wraps to alpha.
        /// </summary>
        private void HandleKey(ListView lv, string character)
        {
            if (string.IsNullOrEmpty(character))
            {
                return;
            }

            if (character.Length != 1)
            {
                return;
            }
            object? selectedItem = null;
            _historyInputKey += character;
            var (isList, currentIndex) = SearchItemStartsWith(lv, _historyInputKey);
            if (isList.Count > 0)
            {
                selectedItem = isList[0];
            }
            if (selectedItem == null)
            {
                _historyInputKey = character;
                (isList, currentIndex) = SearchItemStartsWith(lv, _historyInputKey);
                if (isList.Count == 1)
                {
                    selectedItem = isList[0];
                }
                else if (isList.Count > 1)
                {
                    // With no selected match, or with the last match selected, the search wraps to
                    // the first match. Otherwise it moves to the match after the selected one.
                    if (currentIndex == -1 || currentIndex == isList.Count - 1)
                    { 
                        selectedItem = isList[0]; 
                    }
                    else
                    {
                        selectedItem = isList[currentIndex + 1];
                    }
                }
            }
            if (selectedItem!=null)
            {
                _DataContext.DirectoryItemsSelectedIndex = lv.Items.IndexOf(selectedItem);
                lv.ScrollIntoView(selectedItem);
            }    
        }

        public void UnselectedItem()
        {
            // Clears the selection on the ListView itself, which also raises
            // FileList_SelectionChanged.
            FileListView.SelectedItem = null;
        }

        /// <summary>
        /// Depth-first search of the visual tree for the first TextBox whose Name matches. Other
        /// element types are only searched through, and a matching TextBox is returned without
        /// looking at its children. A null start returns null.
        /// </summary>
        private object? FindListViewItemObj(DependencyObject? parent, string name)
        {
            if (parent == null) { return null; }

            TextBox? currentItem = parent as TextBox;
            if (currentItem!=null && currentItem.Name == name)
            {
                return currentItem;
            }    
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(parent, i);
                object? result = FindListViewItemObj(child, name);
                if (result != null)
                {
                    return result;
                }
            }
            return null;
        }
        /// <summary>
        /// Starts a rename on a slow second click on the same name. The gap must be longer than the
        /// system double-click time but shorter than that time plus 1000 ms. Example with a 500 ms
        /// double-click time: a 700 ms gap starts the rename, while 300 ms or 1600 ms only records
        /// this click as the new first click. System items are never renamed.
        /// </summary>
        private void TextBlockName_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
            {
                TextBlock? textBlock = sender as TextBlock;
                if (textBlock != null) 
                {
                    var item = textBlock.DataContext as DirectoryItemInfo;
                    if (item != null)
                    {
                        if (item.IsSystem)
                        {
                            return;
                        }
                        var now = DateTime.Now;
                        var interval = now - item.RenameLastClickTime;
                        var doubleClikeTime = MouseUtilities.GetDoubleClickTime();
                        if ( interval.TotalMilliseconds > doubleClikeTime && interval.TotalMilliseconds < doubleClikeTime + 1000)
                        {
                            var dockPanel = textBlock.Parent as DockPanel;
                            if (dockPanel!=null)
                            {
                                // find TextBox by name
                                var textBox = dockPanel.FindName("TextBoxName") as TextBox;
                                if (textBox != null)
                                {
                                    textBox.Text = item.Name; // set textbox content
                                    item.IsEditing = true;
                                    _itemEditing = true;
                                    textBox.Focus();
                                    textBox.CaretIndex = textBox.Text.Length;
                                }
                            }
                            // Resetting to MinValue makes the next gap far too large, so a third
                            // click does not start another edit.
                            item.RenameLastClickTime = DateTime.MinValue;
                            e.Handled = true;
                        }
                        else
                        {
                            item.RenameLastClickTime = now;
                            // Clearing every other item's click time means clicking A, then B,
                            // then A again never counts as a second click on A.
                            foreach ( var dii in _DataContext.DirectoryItems)
                            {
                                if (dii!=item) 
                                {
                                    dii.RenameLastClickTime = DateTime.MinValue;
                                }
                            }
                        }
                    }    
                }
            }
        }
        /// <summary>
        /// Commits a rename when the box loses focus, but only if _itemEditing is still set. Enter
        /// and Escape clear the flag first, so the loss of focus that follows them neither commits
        /// twice nor commits a cancelled edit. Text equal to the current name sends nothing.
        /// </summary>
        private void TextBoxName_LostFocus(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if ( textBox != null )
            {
                var item = textBox.DataContext as DirectoryItemInfo;
                if ( item != null )
                {
                    item.IsEditing = false;
                    if (_itemEditing)
                    {
                        _itemEditing = false;
                        if (item.Name != textBox.Text)
                        {
                            DoRename(item.Path, textBox.Text);
                        }
                    }    
                }    
            }    
        }
        /// <summary>
        /// Enter commits the new text, and Escape ends the edit without sending anything. Both mark
        /// the key handled so the list does not act on it.
        /// </summary>
        private void TextBoxName_KeyDown(object sender, KeyEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                var item = textBox.DataContext as DirectoryItemInfo;
                if (item != null)
                {
                    if (e.Key == Key.Return)
                    {
                        item.IsEditing = false;
                        _itemEditing = false;
                        e.Handled = true;
                        if (item.Name != textBox.Text)
                        {
                            DoRename(item.Path, textBox.Text);
                        }
                    }
                    else if (e.Key == Key.Escape)
                    {
                        item.IsEditing = false;
                        _itemEditing = false;
                        e.Handled = true;
                    }
                }
            }    
        }
        /// <summary>
        /// Sends "&lt;Name&gt;.FTActionRename.&lt;path&gt;.&lt;newName&gt;", with both values UTF-8
        /// encoded and then Base64 encoded. The Base64 alphabet has no dot, so the dots in a file
        /// name cannot be confused with the command's separators. For example, "a.txt" becomes
        /// "YS50eHQ=".
        /// </summary>
        private void DoRename(string path, string newName)
        {
            var encodingPath = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(path));
            var encodingName = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(newName));
            _DataContext?.CommandAction.Execute(this.Name + ".FTActionRename." + encodingPath + "." + encodingName);

        }
        /// <summary>
        /// The loading image's visibility drives the animation, so showing it starts the frames and
        /// hiding it requests a stop.
        /// </summary>
        private void ImageRefreshing_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var newValue = (bool)e.NewValue;
            if (newValue)
            {
                StartAnimation();
            }
            else
            {
                StopAnimation();
            }    
        }
        private void StopAnimation()
        {
            _stopRefresh = true;
        }
        private void StartAnimation()
        {
            // Only one animation task runs at a time. A show that arrives while the previous loop
            // is still running clears the stop request, so that loop keeps going.
            _stopRefresh = false;
            // A new loop starts only when there is none, or when the previous one has completed or
            // set itself back to null.
            if (_refreshTask?.IsCompleted ?? true)
            {
                // The loop runs on the thread pool, and each frame is assigned through
                // Dispatcher.Invoke because the Image must be changed on its UI thread. It shows
                // frames 0 to 15 in turn and wraps, at 100 ms each, so with 16 frames one cycle
                // takes about 1.6 s. The stop flag is checked only after the delay, so at least
                // one frame is always shown.
                _refreshTask = Task.Run(async () =>
                {
                    int idx = 0;
                    do
                    {
                        this.Dispatcher.Invoke(() =>
                        {
                            ImageRefreshing.Source = _refreshImages[idx];
                        });
                        idx++;
                        if (idx >= _refreshImages.Count)
                        {
                            idx = 0;
                        }    
                        await Task.Delay(100);
                    } while (!_stopRefresh);
                    _refreshTask = null;
                });
            }
        }

        /// <summary>
        /// Sets the hidden-files icon and tooltip to match a given state without sending a command.
        /// It uses the same resources as Button_Click, whose reference test reads the state back
        /// from this image.
        /// </summary>
        public void SetHiddenFileButton(bool show)
        {
            var img = Application.Current.FindResource("icon_file_menu_file_hidden") as DrawingImage;
            if (show)
            {
                ButtonHiddenFiles.Source = Application.Current.FindResource("icon_file_menu_file_show") as DrawingImage;
                ButtonHiddenFiles.ToolTip = "Current: Show Hidden Files\nClick to hide";
            }
            else
            {
                ButtonHiddenFiles.Source = img;
                ButtonHiddenFiles.ToolTip = "Current: Don't Show Hidden Files\nClick to show";
            }
        }
        /// <summary>
        /// Hover state is kept on the item itself. FileList_MouseDoubleClick uses it to find the
        /// double-clicked row.
        /// </summary>
        private void FileListViewItem_MouseEnter(object sender, MouseEventArgs args)
        {
            ListViewItem? lvItem = sender as ListViewItem;
            if (lvItem!=null)
            {
                var fileInfo = lvItem.DataContext as DirectoryItemInfo;
                if (fileInfo != null) 
                {
                    fileInfo.IsMouseOver = true;
                }
            }
        }
        private void FileListViewItem_MouseLeave(object sender, MouseEventArgs args)
        {
            ListViewItem? lvItem = sender as ListViewItem;
            if (lvItem != null)
            {
                var fileInfo = lvItem.DataContext as DirectoryItemInfo;
                if (fileInfo != null)
                {
                    fileInfo.IsMouseOver = false;
                }
            }
        }

        /// <summary>
        /// Orders DirectoryItemInfo by the header text given to it. ".." always comes first in
        /// either direction, because it is decided before the direction is applied. The column
        /// comparison keeps its natural sign for Descending and is negated for Ascending. For
        /// example, sizes 10 and 20 sort 10 then 20 under Descending and 20 then 10 under
        /// Ascending.
        /// </summary>
        private class SortComparer : IComparer<DirectoryItemInfo>
        {
            private string _sortBy;
            private ListSortDirection _direction;

            public SortComparer(string sortBy, ListSortDirection direction)
            {
                _sortBy = sortBy;
                _direction = direction;
            }

            public int Compare(DirectoryItemInfo x, DirectoryItemInfo y)
            {
                if (x == y)
                {
                    return 0;
                }
                if (x.Name == "..")
                {
                    if (y.Name == "..")
                    {
                        return 0;
                    }
                    return -1;
                }
                if (y.Name == "..")
                {
                    return 1;
                }

                int result;
                if (_sortBy == Properties.Resources.IDS_FILEMGR_FIELD_SIZE)
                {
                    result = x.FileSizeInBytes.CompareTo(y.FileSizeInBytes);
                }
                else if (_sortBy == Properties.Resources.IDS_FILEMGR_FIELD_MODIFYTIME)
                {
                    result = x.ModifyFileTime.CompareTo(y.ModifyFileTime);
                }
                else if (_sortBy == Properties.Resources.IDS_FILEMGR_FIELD_TYPE)
                {
                    result = x.FileType.CompareTo(y.FileType);
                }
                else if (_sortBy == Properties.Resources.IDS_FILEMGR_FIELD_NAME)
                {
                    // The name column sorts in tiers. Two system items with different Index values
                    // go by Index. Then system items come before the rest, then folders before
                    // files, and finally names are compared with string.CompareTo, which is
                    // culture-sensitive. The direction flip applies to every tier, so under
                    // Ascending system items and folders move to the end.
                    if (x.IsSystem && y.IsSystem && x.Index != y.Index)
                    {
                        result = x.Index < y.Index ? -1 : 1;
                    }
                    else if (x.IsSystem != y.IsSystem)
                    {
                        result = x.IsSystem ? -1 : 1;
                    }
                    else if (x.IsFolder != y.IsFolder)
                    {
                        result = x.IsFolder ? -1 : 1;
                    }
                    else
                    {
                        result = x.Name.CompareTo(y.Name);
                    }
                }
                else
                {
                    // Any header text that matches none of the known columns falls back to
                    // comparing names.
                    result = x.Name.CompareTo(y.Name);
                }

                if (result != 0 && _direction == ListSortDirection.Ascending)
                {
                    result *= -1;
                }
                return result;
            }
        }

        /// <summary>
        /// The host's handler receives the entry that was double-clicked, always a file row, never
        /// a folder.
        /// </summary>
        public delegate void FileDoubleClickedHandler(DirectoryItemInfo info);
        public delegate void FileSelectedHandler(bool isSelected);
        /// <summary>
        /// Receives either a list entry or a DirectoryItemInfo built from the path box, which
        /// carries the path, a name that may be empty, and constant values for the other fields.
        /// </summary>
        public delegate void PathChangedHandler(DirectoryItemInfo info);
    }
}
