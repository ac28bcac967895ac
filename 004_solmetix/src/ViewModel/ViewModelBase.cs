/*
 * Keeps the tab list of one tab window and the commands that reorder, pin, close and add tabs.
 * Display order comes from each tab's TabNumber, not from its position in ItemCollection. The
 * reorder and pin logic rewrites TabNumber values and refreshes the default collection view, whose
 * TabNumber sort is installed by the subclass. Selection, activation, window handle and location
 * changes are pushed to each affected tab as a JSON TabWinEvent through uiTask, and nothing is
 * sent while uiTask is null. MigrateItemsFrom moves all tabs from another view model into this
 * one, numbering them after the existing tabs and then moving pinned ones through the reorder
 * command.
 */
using ChromeTabs;
using CommunityToolkit.Mvvm.ComponentModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using solmetix.Communication;
using CommunityToolkit.Mvvm.Input;
using System.Text;
using System.Text.Json.Nodes;
using System.Text.Json;
using common.Utilities;
using System.Windows.Controls;
using solmetix.Flows;

namespace solmetix.ViewModel
{
    public class ViewModelBase : ObservableObject, IViewModelBase
    {
        /// <summary>
        /// Starts true, so a window counts as active until Activate is set otherwise.
        /// </summary>
        bool _Activate = true;
        /// <summary>
        /// Zero until the owning window assigns its handle; it goes out with every tab event as
        /// TabWinHwnd.
        /// </summary>
        nint _TabWinHwnd = IntPtr.Zero;
        public ViewModelBase()
        {
            ItemCollection = new ObservableCollection<ITabBase>();
            this.ItemCollection.CollectionChanged += ItemCollection_CollectionChanged;

            this.ReorderTabsCommand = new RelayCommand<TabReorder>(
                 new System.Action<TabReorder>(ReorderTabsCommandAction));
            this.AddTabCommand = new RelayCommand(new Action(AddTabCommandAction));
            this.CloseTabCommand = new RelayCommand<ITabBase>(new System.Action<ITabBase>(CloseTabCommandAction),
                                                              new System.Predicate<ITabBase>(this.CanCloseTab));
            this.PinTabCommand = new RelayCommand<ITabBase>(new System.Action<ITabBase>(PinTabCommandAction));
         }
        public delegate bool ItemRemovingHandler(ITabBase vm);
        public delegate void ItemRemovedHandler(ITabBase vm);
        /// <summary>
        /// Raised after CloseTabCommandAction removes a tab; it is not raised when the close is
        /// handed to the background side instead.
        /// </summary>
        public event ItemRemovedHandler OnItemRemoved;
        public RelayCommand<TabReorder> ReorderTabsCommand { get; set; }
        public RelayCommand AddTabCommand { get; set; }
        public RelayCommand<ITabBase> CloseTabCommand { get; set; }
        public RelayCommand<ITabBase> PinTabCommand { get; set; }
        public ObservableCollection<ITabBase> ItemCollection { get; set; }
        public void MigrateItemsFrom(IViewModelBase vm)
        {
            // Incoming tabs are numbered after the highest existing TabNumber, with Count as the
            // floor. Existing numbers 0, 1 and 4 start at Count 3, which the tab numbered 4 raises
            // to 5, so migrated tabs get 5, 6 and so on.
            int tabNumber = ItemCollection.Count;
            foreach (var tab in ItemCollection) {
                if (tab.TabNumber >= tabNumber) {
                    tabNumber = tab.TabNumber + 1;
                }
                // Existing container tabs get the SplitTabFromThisWindow menu enabled as well as
                // the incoming ones.
                if (tab is TabContainer tabContainer) {
                    tabContainer.SetMenuEnabled("SplitTabFromThisWindow", true);
                }
            }
            var openedMenus = new List<TabReorder>();
            foreach (var tab in vm.ItemCollection) {
                tab.TabNumber = tabNumber++;
                if (tab is TabContainer tabContainer) {
                    tabContainer.IsWndAttached = false;
                    tabContainer.SetMenuEnabled("SplitTabFromThisWindow", true);
                }
                // Cleared so migrated tabs do not arrive marked selected; SelectedTab itself is
                // not changed here.
                tab.IsSelected = false;
                ItemCollection.Add(tab);

                // A pinned tab's recorded index is its position in the TabNumber-sorted list,
                // because it was just given the highest number. The reorders run only after every
                // tab is added. Each one moves one pinned tab to position 0 and shifts only the
                // tabs before it, so later recorded indexes stay valid and the last pinned tab
                // processed ends up first.
                if (tab.IsPinned) {
                    openedMenus.Add(new TabReorder(ItemCollection.Count - 1, 0));
                }

            }
            foreach (var tabReorder in openedMenus) {
                ReorderTabsCommand.Execute(tabReorder); // After tabWin.IsWndAttached = false;
            }
            vm.ItemCollection.Clear(); // No impact to "ItemCollection" (because it is ObservableCollection)
        }

        ITabBase _selectedTab;
        public ITabBase SelectedTab
        {
            get { return _selectedTab; }
            set
            {
                // IsSelected is set by TabNumber match, so the new tab's number must be unique.
                // With null every tab is deselected, because an int never equals a null int?.
                if (_selectedTab != value) {
                    foreach (var t in ItemCollection) {
                        t.IsSelected = t.TabNumber == value?.TabNumber ? true : false;
                    }
                    // UnSelected is sent only when one tab replaces another. Clearing the
                    // selection sends no event, and a first selection sends only Selected.
                    if (_selectedTab != null && value != null) {
                        SendTabWinEvent(_selectedTab, WinState.UnSelected);
                    }
                    SetProperty(ref _selectedTab, value);
                    if (value != null) {
                        SendTabWinEvent(value, WinState.Selected);
                    }
                }
            }
        }

        public bool Activate
        {
            get { return _Activate; }
            set
            {
                // The events go out on every assignment, even when the value is unchanged and
                // SetProperty raises no notification.
                SetProperty(ref _Activate, value);
                var winState = value ? WinState.Activated : WinState.Deactivated;
                foreach (var t in ItemCollection) { 
                    SendTabWinEvent(t, winState);
                }
            }
        }
        public UITask uiTask { get; set; }
        public nint TabWinHwnd
        {
            get { return _TabWinHwnd; }
            set
            {
                // Assigned without change notification; then each tab is told the window handle
                // changed.
                _TabWinHwnd = value;
                foreach (var t in ItemCollection) { 
                    SendTabWinEvent(t, WinState.TabHwndChanged);
                }
            }
        }
        public string WinTitle
        {
            get
            {
                // Falls back to the first tab in collection order, not the lowest TabNumber, and
                // to an empty string when there are no tabs.
                if (SelectedTab != null) {
                    return SelectedTab.TabName;

                }
                string winTitle = "";
                if (ItemCollection.Count > 0)
                    winTitle = ItemCollection[0].TabName;
                return winTitle;
            }
        }
        /// <summary>
        /// FromIndex and ToIndex are positions in the TabNumber-sorted list, clamped to the valid
        /// range. The moved tab takes the target's number and the tabs in between shift one step
        /// toward the gap. With A 0, B 1, C 2, D 3 and a move from 0 to 2, A becomes 2, B 0 and C
        /// 1, so the order is B, C, A, D.
        /// </summary>
        protected virtual void ReorderTabsCommandAction(TabReorder reorder)
        {
            var view = CollectionViewSource.GetDefaultView(this.ItemCollection);
            int from = reorder.FromIndex;
            int to = reorder.ToIndex;
            // Every item must be a TabBase for this cast to succeed.
            var list = view.Cast<TabBase>().OrderBy(o => o.TabNumber).ToList();
            int count = list.Count;
            if (from >= count)
                from = count - 1;
            if (from < 0)
                from = 0;
            if (to >= count)
                to = count - 1;
            if (to < 0)
                to = 0;
            list[from].TabNumber = list[to].TabNumber;
            if (to > from) {
                for (int i = from + 1; i <= to; i++) {
                    list[i].TabNumber = list[i].TabNumber - 1;
                }
            } else if (from > to) {
                // Moving left, for example from 3 to 1 over A 0, B 1, C 2, D 3: D takes 1, and B
                // and C move up to 2 and 3.
                for (int i = to; i < from; i++) {
                    list[i].TabNumber = list[i].TabNumber + 1;
                }
            }
            view.Refresh(); // So, the ItemsControl can update with new order.
        }
        void ItemCollection_CollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            switch (args.Action) {
                case NotifyCollectionChangedAction.Remove:
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// The message body is UTF-8 JSON holding the WinState as an integer, the tab's UIKey and
        /// the window handle as a 32-bit integer. It is relayed for that tab under
        /// UIReqTag.TabWinEvent. Without a uiTask the call does nothing.
        /// </summary>
        public void SendTabWinEvent(ITabBase tabBase, WinState state)
        {
            if (uiTask == null)
                return;
            var jsonData = new JsonObject();
            jsonData["WindowState"] = (int)state;
            jsonData["UIKey"] = tabBase.UIKey;
            jsonData["TabWinHwnd"] = ((IntPtr)TabWinHwnd).ToInt32();
            string jsonString = jsonData.ToJsonString();
            var msgBody = Encoding.UTF8.GetBytes(jsonString);

            uiTask.TabVM_SocketRelay(tabBase, UIReqTag.TabWinEvent, msgBody);
        }
        /// <summary>
        /// A tab flagged TerminateMeAfterClose whose UIKey does not start with the drag-window key
        /// is not removed here while uiTask exists; instead the background side is asked to close
        /// it by tab. Every other tab is removed at once and OnItemRemoved is raised.
        /// </summary>
        void CloseTabCommandAction(ITabBase vm){ 
            if (vm == null)
                return;
            if (vm.TerminateMeAfterClose && !vm.UIKey.StartsWith("ASpecialKeyForDraggingWindow") && uiTask != null) {
                uiTask.InformBgToClose(vm, UIClosingType.ByTab, false);
                return;
            }
            ItemCollection.Remove(vm);
            OnItemRemoved?.Invoke(vm);
         }
        /// <summary>
        /// Returns true for any non-null tab through one of the first two checks. For null it
        /// returns true only when uiTask is null, and false otherwise.
        /// </summary>
        bool CanCloseTab(ITabBase vm)
        {
            if (vm != null && !vm.TerminateMeAfterClose)
                return true;
            if ((vm != null && vm.UIKey.StartsWith("ASpecialKeyForDraggingWindow")) || uiTask == null)
                return true;
            // Otherwise the background session is told to close when the command runs.
            return vm != null;
         }
        /// <summary>
        /// Positions are taken from the default view's current order, while
        /// ReorderTabsCommandAction reads them against the TabNumber-sorted list. The two agree
        /// only while the view is sorted by TabNumber.
        /// </summary>
        void PinTabCommandAction(ITabBase vm)
        {
            if (vm == null)
                return;
            var view = CollectionViewSource.GetDefaultView(this.ItemCollection);
            var list = view.Cast<TabBase>().ToList();
            var from = 0;
            var to = -1;
            int currentIndex = 0;
            int maxPinnedIndex = -1;
            // An unpinned tab moves to just after the highest pinned TabNumber, or to position 0
            // when no tab is pinned. With pinned tabs numbered 0 and 1 and this tab at position 4,
            // this runs reorder(4, 2).
            if (vm.IsPinned == false) {
                foreach (var tab in list) {
                    if (tab.UIKey == vm.UIKey) {
                        from = currentIndex;
                    }
                    if (tab.IsPinned) {
                        // A pinned tab at number 0 raises maxPinnedIndex from its start of -1, so
                        // to becomes 1.
                        if (tab.TabNumber > maxPinnedIndex) {
                            maxPinnedIndex = tab.TabNumber;
                            to = maxPinnedIndex + 1;
                        }
                    }
                    currentIndex++;
                }
                if (to < 0) {
                    to = 0;
                }
                var reorder = new TabReorder(from, to);
                ReorderTabsCommand.Execute(reorder);
                return; // Let ReorderTabsCommandAction set TabNumber
            } else { // Check if Already Pinned
                to = 0;
                // A pinned tab moves to the slot after the pinned tabs that precede it. A view of
                // P, U, X with P and X pinned gives from 2 and to 1, so X moves ahead of U. When
                // from equals to, no reorder runs.
                foreach (var tab in list) {
                    if (tab.UIKey == vm.UIKey) {
                        break;
                    }
                    from++;
                    if (tab.IsPinned) {
                        to++;
                    }
                }
                if (from != to) {
                    var reorder = new TabReorder(from, to);
                    ReorderTabsCommand.Execute(reorder);
                }

            }
            // Refresh runs only on the pinned path; the unpinned path returned after the reorder,
            // which refreshes the view itself.
            view.Refresh();
        }
        void AddTabCommandAction()
        {
            // The sample tab is added directly, without the TabNumber assignment that
            // ViewModelMain.AddItem performs.
            var item = CreateSampleTab();
            ItemCollection.Add(item);
        }

        protected TabSample CreateSampleTab()
        {
            return new TabSample()
            {
                TabName = $"Connecting",
                MyStringContent = $"Try drag the tab from left to right...",
            };
        }


        /// <summary>
        /// Starts one past vm, else one past the selected tab, else at 0, then walks the tabs in
        /// TabNumber order. Each pinned tab at or past the candidate bumps it by one, and the first
        /// unpinned tab at or past it gives the result. With tabs 0 pinned, 1 pinned and 2 unpinned
        /// and vm at 0, the candidate 1 is bumped to 2 by tab 1, then tab 2 returns 2. If no such
        /// unpinned tab exists, the bumped candidate is returned.
        /// </summary>
        public int NextUnpinnedTabNumber(ITabBase vm) // If vm is given, the function will compare on TabNumber directly
        {
            var nextUnpinnedTabNumber = 0;
            if (vm != null) {
                nextUnpinnedTabNumber = vm.TabNumber + 1;
            } else if (SelectedTab != null) {
                nextUnpinnedTabNumber = SelectedTab.TabNumber + 1;
            } else {
                nextUnpinnedTabNumber = 0;
            }
            if (ItemCollection.Count > 0) {
                foreach (var tab in CollectionViewSource.GetDefaultView(this.ItemCollection).Cast<TabBase>().OrderBy(o => o.TabNumber).ToList()) {
                    if (tab.TabNumber >= nextUnpinnedTabNumber) {
                        if (tab.IsPinned) {
                            nextUnpinnedTabNumber++;
                        } else {
                            nextUnpinnedTabNumber = tab.TabNumber;
                            break;
                        }
                    }
                }
            }
            return nextUnpinnedTabNumber;
        }
        /// <summary>
        /// Highest TabNumber among pinned tabs. It returns 0 when none is pinned, and also when the
        /// only pinned tab is number 0.
        /// </summary>
        public int LastPinnedTabNumber()
        {
            int lastPinnedTabNumber = 0;
            if (ItemCollection.Count > 0) {
                foreach (var tab in CollectionViewSource.GetDefaultView(this.ItemCollection).Cast<TabBase>().Where(o => o.IsPinned).ToList()) {
                    if (tab.TabNumber > lastPinnedTabNumber) {
                        lastPinnedTabNumber = tab.TabNumber;
                    }
                }
            }
            return lastPinnedTabNumber;
        }

        /// <summary>
        /// Highest TabNumber across all tabs, or 0 for an empty collection.
        /// </summary>
        public int MaxTabNumber()
        {
            var firstTab = 0;
            if (ItemCollection.Count > 0) {
                firstTab = CollectionViewSource.GetDefaultView(this.ItemCollection).Cast<TabBase>().OrderByDescending(o => o.TabNumber).ToList().First().TabNumber;
            }
            return firstTab;

        }

        /// <summary>
        /// Sends LocationChanged for each tab; nothing is sent while uiTask is null.
        /// </summary>
        public void LocationChanged()
        {
            foreach (var t in ItemCollection) { 
                SendTabWinEvent(t, WinState.LocationChanged);
            }
        }
    }
}
