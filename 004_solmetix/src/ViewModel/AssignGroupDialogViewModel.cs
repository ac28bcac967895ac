/*
 * Backs a full-page dialog that lists groups from the computer-list API tags as checkable items,
 * filters them by search text and tracks the chosen group's id in SelectedTag, with -1 meaning
 * none. ImportGroups rebuilds GroupCollection on the UI thread and attaches RootFilter to the
 * collection's default view. After that, every SearchText change re-runs the filter. Filtering has
 * a side effect: hiding the selected group clears the selection. SetGroupAsSelected and SetChecked
 * set check marks by name or by id, and Reset clears both the search and the items.
 */
using solmetix.Common;
using solmetix.Common.ToolSession;
using solmetix.Utilities;
using CommunityToolkit.Mvvm.ComponentModel;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System;
using System.Windows.Data;
using System.Linq;

namespace solmetix.ViewModel
{
    public class AssignGroupDialogViewModel : FullPageDialogViewModel
    {
        private string _searchText = string.Empty;
        /// <summary>
        /// -1 means no group is selected; RootFilter and SetGroupAsSelected both fall back to it.
        /// </summary>
        private int _selectedTag = -1;

        public string CurrentSrsUuid { get; set; } = string.Empty;

        public ObservableCollection<GroupItem> GroupCollection { get; set; }

        public ICollectionView ItemsView { get; set; }

        public Action OnRefreshStart { get; set; }

        public Action OnRefreshEnd { get; set; }

        public string SearchText
        {
            get => _searchText;
            set
            {
                if (_searchText != value)
                {
                    SetProperty(ref _searchText, value);
                    // Reassigning the filter makes the view re-run RootFilter over every item.
                    // ItemsView stays null until ImportGroups runs, which attaches the filter with
                    // the current search text.
                    if (ItemsView != null)
                    {
                        ItemsView.Filter = RootFilter;
                    }
                }
            }
        }

        private int _selectedIndex = -1;

        public int SelectedTag
        {
            get => _selectedTag;
            set => SetProperty(ref _selectedTag, value);
        }

        public int SelectedIndex
        {
            get => _selectedIndex;
            set => SetProperty(ref _selectedIndex, value);
        }

        public enum TriggerType
        {
            ComputerListToolbar,
            GearInfo,
            ComputerListRightClick
        }

        public TriggerType TriggerFrom { get; set; }

        public AssignGroupDialogViewModel() : base()
        {
            LayerName = @"AssignGroup";

            AsyncHelper.RunInUIThread(() =>
            {
                // GroupCollection stays null until this delegate has run.
                GroupCollection = new ObservableCollection<GroupItem>();
            });
        }

        public void Reset()
        {
            // ResetSearch goes through the SearchText setter, so an attached view is re-filtered
            // before the items are removed.
            ResetSearch();
            GroupCollection.Clear();
        }

        public void ResetSearch()
        {
            SearchText = string.Empty;
        }

        public void ImportGroups(APIDataComputerList.ComputerListData.Tag[] groups)
        {
            AsyncHelper.RunInUIThread(() =>
            {
                // The two callbacks bracket the rebuild; either may be null and is then skipped.
                OnRefreshStart?.Invoke();
                GroupCollection.Clear();
                foreach (var tag in groups)
                {
                    GroupItem item = new GroupItem(tag);
                    GroupCollection.Add(item);
                }

                // GetDefaultView returns the one default view WPF keeps for this collection
                // instance, so repeated imports keep reusing the same view.
                ItemsView = CollectionViewSource.GetDefaultView(GroupCollection);
                ItemsView.Filter = RootFilter;
                OnRefreshEnd?.Invoke();
            });
        }

        /// <summary>
        /// An item matches when its name contains the search text, with both sides lowered so case
        /// is ignored. An empty search matches every item, because any string contains the empty
        /// string. Objects that are not GroupItem are hidden. Example: search "dev" shows "DevOps"
        /// and hides "QA"; if "QA" has id 7 and SelectedTag is 7, SelectedTag becomes -1.
        /// </summary>
        private bool RootFilter(object o)
        {
            bool result = false;

            if (o is GroupItem item)
            {
                if (item.Name.ToLower().Contains(SearchText.ToLower()))
                {
                    result = true;
                }
                else
                {
                    if (item.Id == SelectedTag)
                    {
                        SelectedTag = -1;
                    }
                }
            }

            return result;
        }

        public void SetGroupAsSelected(string groupName)
        {
            if (string.IsNullOrEmpty(groupName))
            {
                SelectedTag = -1;
                return;
            }

            // Only the first item whose name equals groupName exactly is checked, because
            // selectedTagId turns non-negative after it. Every other item, including later
            // duplicates, is unchecked, and with no match all items end unchecked and SelectedTag
            // stays -1.
            int selectedTagId = -1;
            foreach (var item in GroupCollection)
            {
                if (item.Name == groupName && selectedTagId < 0)
                {
                    selectedTagId = item.Id;
                    item.IsChecked = true;
                }
                else
                {
                    item.IsChecked = false;
                }
            }
            SelectedTag = selectedTagId;
        }

        public void SetChecked(int tagId, bool isChecked)
        {
            // Only the first item with this id changes; an id not in the list does nothing.
            var items = GroupCollection.Where(g => g.Id == tagId);
            if (items.Count() > 0)
            {
                items.First().IsChecked = isChecked;
            }
        }

        public class GroupItem
        {
            public GroupItem(int id, string name)
            {
                Id = id;
                Name = name;
                IsChecked = false;
            }

            /// <summary>
            /// A null tag becomes id 0 named "Unknown group", and a tag with a null Id also gets id
            /// 0.
            /// </summary>
            public GroupItem(APIDataComputerList.ComputerListData.Tag tag)
            {
                if (tag != null)
                {
                    Id = tag.Id ?? 0;
                    Name = tag.Name;
                }
                else
                {
                    Id = 0;
                    Name = "Unknown group";
                }

                IsChecked = false;
            }

            public int Id { get; set; }
            public string Name { get; set; }
            public bool IsChecked { get; set; }
        }
    }
}
