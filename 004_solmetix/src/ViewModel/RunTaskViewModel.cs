/*
 * Represents one selectable task row, with descriptive fields, hover and search state, and a
 * static counter of how many rows are selected across every instance.
 */
namespace solmetix.ViewModel
{
    using CommunityToolkit.Mvvm.ComponentModel;
    using CommunityToolkit.Mvvm.Input;

    public class RunTaskViewModel : ObservableObject
    {
        public int Id { get; set; }
        public string Name { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public string UpdatedBy { get; set; } = string.Empty;
        public string CreatedBy { get; set; } = string.Empty;

        bool _isSelected;
        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                // The counter moves only when the value really changes, so repeated true
                // assignments count once; selecting two rows and then deselecting one leaves
                // SelectedCount at 1. The count is clamped at zero.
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

                    if (_selectedCount < 0)
                    {
                        _selectedCount = 0;
                    }
                    SetProperty(ref _isSelected, value);
                }
            }
        }
        bool _isMouseHover;
        public bool IsMouseHover { get => _isMouseHover; set => SetProperty(ref _isMouseHover, value); }

        /// <summary>
        /// Static, so it is shared by every instance, including rows from earlier lists;
        /// SelectedCount raises no change notification of its own.
        /// </summary>
        static int _selectedCount;
        public int SelectedCount { get => _selectedCount; }
        double _rowHeight = 32;
        public double RowHeight { get { return _rowHeight; } }

        string _searchText = string.Empty;
        public string SearchText
        {
            get => _searchText;
            set => SetProperty(ref _searchText, value);
        }
        public RelayCommand<string> CommandAction { get; set; }

        /// <summary>
        /// Copies only the five data fields; selection, hover, search text and command stay as they
        /// are, so copying never changes the selected count.
        /// </summary>
        public void CopyFrom(RunTaskViewModel rtvm)
        {
            Id = rtvm.Id;
            Name = rtvm.Name;
            Description = rtvm.Description;
            UpdatedBy = rtvm.UpdatedBy;
            CreatedBy = rtvm.CreatedBy;
        }
    }
}
