using common.Utilities;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;
using solmetix.Notifications;
using solmetix.Utilities;
using static System.Windows.Clipboard;

namespace solmetix.ViewModel
{
    public class PathItem
    {
        public ImageSource IconUri { get; set; }
        public string Name { get; set; }
        public string Path { get; set; }
        public bool IsFolder { get; set; }

        public PathItem() { }
        public PathItem(string name, string path, bool isFolder)
        {
            Name = name;
            Path = path;
            IsFolder = isFolder;
        }
    }

    public class DirectoryItemInfo : TabBase
    {
        public bool IsSystem { get; private set; }
        /// <summary>
        /// Hidden is inferred from the icon being drawn faded: any opacity not within 0.1 of full
        /// counts as hidden.
        /// </summary>
        public bool IsHidden { get { return 
                    UtilExtensions.BeEqualTo(IconOpacity, 1d, 0.1)
                    == false; } }
        public string Name { get { return _name; } set { SetProperty(ref _name, value); } }
        public string Path { get { return _path; } set { SetProperty(ref _path, value); } }
        public string FileType { get; set; }
        public string FileExtension {
            get {
                // Folders never report an extension, even when their name contains a dot.
                if (IsFolder) { return string.Empty;}

                int idx = Name.LastIndexOf('.');
                // A name ending in '.' has nothing after the dot and yields an empty extension; a
                // leading dot such as ".cfg" yields "cfg".
                if (idx >= 0 && idx + 1 < Name.Length) { // " if idx = Name.Length -1" means the Name is ending with '.'
                    return Name.Substring(idx + 1).ToLower(); // return the character exist after '.' 
                }
                return string.Empty;
            }
        }
        public bool IsFolder { get; set; }
        public string FileSize { get { return Utilities.Util.FileSizeToStr(FileSizeInBytes); } }
        public long ModifyFileTime { get; set; }
        public string ModifyDate { get; set; }
        public ImageSource Icon { get; set; }
        public uint Index { get; set; } // determine the index of item within a view.

        private string _name = string.Empty;
        private string _path = string.Empty;
        /// <summary>
        /// -1 is the starting value, used before a size has been assigned.
        /// </summary>
        public long FileSizeInBytes { get; set; } = -1;
        public double IconOpacity { get; set; } = 1;

        public DirectoryItemInfo() { }

        public DirectoryItemInfo(bool isSystem,
            string name, string path, string Type, bool isFolder, long fileSize,
            long modifyFileTime, string modifyDate, ImageSource icon, uint index)
        {
            IsSystem = isSystem;
            Name = name;
            FileType = Type;
            Path = path;
            IsFolder = isFolder;
            FileSizeInBytes = fileSize;
            ModifyFileTime = modifyFileTime;
            ModifyDate = modifyDate;
            Icon = icon;
            Index = index;
        }

        /// <summary>
        /// IsSystem, IconOpacity and the UI state flags are not copied; the target keeps its own
        /// values.
        /// </summary>
        public void CopyFrom(DirectoryItemInfo info)
        {
            Name = info.Name;
            Path = info.Path;
            FileType = info.FileType;
            IsFolder = info.IsFolder;
            FileSizeInBytes = info.FileSizeInBytes;
            ModifyFileTime = info.ModifyFileTime;
            ModifyDate = info.ModifyDate;
            Icon = info.Icon;
            Index = info.Index;
        }

        public DateTime RenameLastClickTime { get; set; } = DateTime.MinValue;

        private bool _isVisible = true;
        private bool _isMouseOver;
        private bool _isEditing;
        public bool IsVisible { get { return _isVisible; } set { SetProperty(ref _isVisible, value); } }
                
        public bool IsMouseOver { get { return _isMouseOver; } set { SetProperty(ref _isMouseOver, value); } }

        /// <summary>
        /// Raises the change notification on every assignment, even when the value is unchanged.
        /// </summary>
        public bool IsEditing { get { return _isEditing; } set { _isEditing = value; OnPropertyChanged("IsEditing"); } }
    }

    public class FTControlViewModel : TabBase
    {
        // indicate which item selected currently.
        // default is -1, means no item selected.
        private int _SelectedPathIndex = -1;
        private ImageSource _SelectedPathImg;

        public ObservableCollection<PathItem> ClickablePaths { get; set; }
        

        public ImageSource SelectedPathImg {
            get { return _SelectedPathImg; }
            set { SetProperty(ref _SelectedPathImg, value); }
        }

        public int SelectedPathIndex
        {
            get { return _SelectedPathIndex; }
            set
            {
                SetProperty(ref _SelectedPathIndex, value);
                // Any index outside the path bar, including the -1 default, clears the selected
                // icon.
                if (value > -1 && value < ClickablePaths.Count) { 
                    SelectedPathImg = ClickablePaths[value].IconUri;  
                }
                else {
                    SelectedPathImg = null;
                }
            }
        }

        public ObservableCollection<DirectoryItemInfo> DirectoryItems { get; set; }

        /// <summary>
        /// Counted on each read by walking the whole listing, so the cost grows with the number of
        /// items.
        /// </summary>
        public int SelectedItemCount
        {
            get
            {
                int selCnt = 0;
                foreach (DirectoryItemInfo item in DirectoryItems)
                {
                    if (item.IsSelected) { selCnt++; }
                }
                return selCnt;
            }
        }

        private int _DirectoryItemsSelectedIndex = -1;
        public int DirectoryItemsSelectedIndex
        {
            get { return _DirectoryItemsSelectedIndex; }
            set {
                SetProperty(ref _DirectoryItemsSelectedIndex, value);
            }
        }

        public List<DirectoryItemInfo> PreviousList;
        private string _ComputerName = string.Empty;
        public string ComputerName {
            get { return _ComputerName; }
            set { SetProperty(ref _ComputerName, value); } }
        private string _ComputerTips = string.Empty;
        public string ComputerTips
        {
            get { return _ComputerTips; }
            set { SetProperty(ref _ComputerTips, value); }
        }

        public DirectoryItemInfo CurrentPath { get; set; }
        private int _currentPathIdx = -1;

        public FTControlViewModel()
        {
            ClickablePaths = new ObservableCollection<PathItem>();
            DirectoryItems = new ObservableCollection<DirectoryItemInfo>();
            PreviousList = new List<DirectoryItemInfo>();
            // The root placeholder starts as a system folder with empty name and path.
            CurrentPath = new DirectoryItemInfo(true, "", "", "", true, 0, 0, "", null, 0xffff);
        }

        public void SaveCurrentAsHistory()
        {
            // History holds a copy, so later edits to CurrentPath do not change entries already
            // saved.
            DirectoryItemInfo currentHistoryItem = new DirectoryItemInfo();
            currentHistoryItem.CopyFrom(CurrentPath);

            // Only trims when the cursor sits before the last entry; at the end there is nothing
            // to drop, and below zero nothing has been saved yet.
            if (_currentPathIdx >=0 && _currentPathIdx < PreviousList.Count - 1)
            {
                // remove all history after current.
                int start = _currentPathIdx + 1;
                // Going back and then saving a new path discards the forward branch, like a
                // browser. With 5 entries and the cursor at 1, start is 2 and 3 entries are
                // removed.
                PreviousList.RemoveRange(start, PreviousList.Count - start);
            }
            // .... then add new item.
            PreviousList.Add(currentHistoryItem);

            // The first save places the cursor on the entry just added, index 0 for an empty list;
            // later saves advance by one, which lands on the new last entry after the trim.
            if (_currentPathIdx < 0)
            {
                _currentPathIdx = PreviousList.Count - 1;
            }
            else
            {
                _currentPathIdx++;
            }
        }

        /// <summary>
        /// Moves the cursor by n steps (negative goes back) and clamps it to the list. With 3
        /// entries at index 1, n = 5 gives 2 and n = -4 gives 0. On an empty list the result is -1.
        /// </summary>
        public int GotoHistory(int n)
        {
            int tmp = _currentPathIdx + n;
            // Values past either end are clamped instead of rejected, so callers always get an
            // index inside the list when it is non-empty.
            if (tmp < 0) { tmp = 0; }
            else if (tmp >= PreviousList.Count) { tmp = PreviousList.Count - 1; }

            _currentPathIdx = tmp;

            return tmp;
        }

        public bool AtFirstOfHistory()
        {
            // An empty history counts as both first and last, so back and forward both read as
            // unavailable.
            if (PreviousList.Count == 0) return true;
            // A cursor of -1 with a non-empty list reports false here, since only index 0 counts
            // as first.
            if (_currentPathIdx == 0) return true;

            return false;
        }

        public bool AtLastOfHistory()
        {
            if (PreviousList.Count == 0) return true;
            if (_currentPathIdx == PreviousList.Count - 1) return true;

            return false;
        }

        public void UnselectAll()
        {
            if (DirectoryItems != null && DirectoryItems.Count > 0) {
                foreach (DirectoryItemInfo item in DirectoryItems) {
                    item.IsSelected = false;
                }
            }
        }
    }

    public class IconElement
    {
        private string _iconUri = string.Empty;
        public int Size { get; set; } = 16;

        public IconElement() { }

        public string Title { get; set; }
        public string IconUri { get { return _iconUri; } set { _iconUri = value; } }
        public bool Visible { get; set; }
    }
}
