/*
 * Extends the tab window view model with the main window's tab strip options, tab insertion by
 * TabNumber and its header menus. AddItem assigns a tab's number or makes room for it, and
 * installs the TabNumber sort that the base class reorder logic depends on. CloneHomeMenu and
 * CloneAccountMenu build the Home and Account menus from another window's menus, reusing its child
 * items and command handlers. The Update methods then edit the Account menu in place, and
 * InvalidateMenuIcons refreshes both menus and every theme-aware tab.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using solmetix.ViewModel;
using System.Windows.Data;
using System.Linq;
using ChromeTabs;
using common.Utilities;

namespace solmetix.ViewModel
{
    public class ViewModelMain : ViewModelBase, IViewModelMain
    {
        ICollectionView _collectionView;
        ICollectionView _collectionViewAccount;
        bool _canMoveTabs    = true;
        /// <summary>
        /// The field starts true, but the constructor sets ShowAddButton to false.
        /// </summary>
        bool _showAddButton  = true;

        public ViewModelMain()
        {
            CanMoveTabs   = true;
            ShowAddButton = false;
            ShowSystemButtons = true;
            HomeMenuEnabled = false;
            AccountMenuEnabled = false;
        }

        /// <summary>
        /// These three are plain auto-properties with no change notification, so they must hold
        /// their values before a binding reads them.
        /// </summary>
        public bool ShowSystemButtons { get; set; }
        public bool HomeMenuEnabled { get; set; }
        public bool AccountMenuEnabled { get; set; }
        public bool CanMoveTabs
        {
            get { return _canMoveTabs; }
            set { SetProperty(ref _canMoveTabs, value); }
        }
        public bool ShowAddButton
        {
            get { return _showAddButton; }
            set { SetProperty(ref _showAddButton, value); }
        }
        public ICollectionView HomeMenuView
        {
            get { return _collectionView; }
            set { SetProperty(ref _collectionView, value); }
        }
        public ObservableCollection<ToolMenuItem> MenuHome { get; set; }


        public ICollectionView AccountMenuView
        {
            get { return _collectionViewAccount; }
            set { SetProperty(ref _collectionViewAccount, value); }
        }
        public ObservableCollection<ToolMenuItem> MenuAccount { get; set; }
        public void AddItem(ITabBase tabBase)
        {
            // A negative TabNumber means no slot was chosen. A pinned tab takes the highest pinned
            // number (0 if none), which is the same number that tab already has. An unpinned tab
            // goes after everything: numbers 0, 1 and 5 give Count 3 and MaxTabNumber 5, so it
            // gets max(3, 6) = 6.
            if (tabBase.TabNumber < 0) {
                if (tabBase.IsPinned) {
                    tabBase.TabNumber = LastPinnedTabNumber();
                 } else { 
                    tabBase.TabNumber = Math.Max(ItemCollection.Count, MaxTabNumber()+1);
                }
            } else {
                // A chosen number opens a slot: every tab at or above it moves up one, so adding
                // at 1 to tabs 0, 1, 2 renumbers them 0, 2, 3.
                foreach (var tab in ItemCollection) {
                    if (tab.TabNumber >= tabBase.TabNumber) {
                        tab.TabNumber++;
                    }

                }
            }
            ItemCollection.Add(tabBase);
            // The sort description is added when the first tab arrives, so the default view orders
            // tabs by TabNumber; the base class Refresh calls rely on it.
            if (ItemCollection.Count == 1) {
                CollectionViewSource.GetDefaultView(this.ItemCollection)
                                    .SortDescriptions
                                    .Add(new SortDescription("TabNumber", ListSortDirection.Ascending));
            }
        }


        /// <summary>
        /// MenuHome is cleared and reused when it exists. With an empty source it stays empty and
        /// HomeMenuView is left unchanged.
        /// </summary>
        public void CloneHomeMenu(ObservableCollection<ToolMenuItem> menu)
        {
            if (MenuHome == null) {
                MenuHome = new ObservableCollection<ToolMenuItem>();
            } else {
                MenuHome.Clear();
            }
            if (menu.Count > 0) {
                // Only menu[0] is used: the Home item takes its execute handler and its child
                // items, the same objects that menu[0] holds.
                var homeMenu = new IconMenuItem("Home", "home");
                homeMenu.Parent = null;
                homeMenu.ModelName = "Home";
                homeMenu.AutomationId = "HomeMenu";
                homeMenu.IsVisible = Visibility.Visible;
                homeMenu.IsCheckable = false;
                homeMenu.StayOpenOnClick = false;
                homeMenu.Width = 44;
                homeMenu.Height = 37;
                homeMenu.ImageMargin = new Thickness(10, 5, 10, 5);
                homeMenu.IsToolTipEnabled = false;
                homeMenu.UICommandCanExecute = (string param) => true;
                homeMenu.UICommandExecute = menu[0].UICommandExecute;
                foreach (var tab in menu[0].Children) {
                    homeMenu.Children.Add(tab);
                }
                MenuHome.Add(homeMenu);
                HomeMenuView = CollectionViewSource.GetDefaultView(MenuHome);
            }
  
        }

        /// <summary>
        /// The result, in order: the transition item, then the Inbox item found in the source after
        /// a 4-wide space, then a zero-width space and the account item. The Inbox item is added
        /// only when the source has one. The space needs a non-empty source, and the account item
        /// also needs the source's last item to be a CircularIconMenuItem. AccountMenuView is set
        /// in every case.
        /// </summary>
        public void CloneAccountMenu(ObservableCollection<ToolMenuItem> sourceMenu)
        {
            if (MenuAccount == null) {
                MenuAccount = new ObservableCollection<ToolMenuItem>();
            } else {
                MenuAccount.Clear();
            }
            var menuOldAppInterface = new IconMenuItem(Properties.Resources.IDS_MENU_SWITCH_TO_OLD_APP_INTERFACE, "icon_transition");
            menuOldAppInterface.Parent = null;
            menuOldAppInterface.ModelName = "Transition";
            menuOldAppInterface.AutomationId = "MenuOldAppInterface";
            menuOldAppInterface.IsVisible = Visibility.Visible;
            menuOldAppInterface.IsCheckable = false;
            menuOldAppInterface.StayOpenOnClick = false;
            menuOldAppInterface.Width = 28;
            menuOldAppInterface.Height = 28;
            menuOldAppInterface.ImageMargin = new Thickness(2);
            menuOldAppInterface.UICommandCanExecute = (string param) => true;
            menuOldAppInterface.Action = "CloseAndBack2V3NextTime";
            MenuAccount.Add(menuOldAppInterface);
            var inboxMenu = ToolMenuItem.FindWithModelName(sourceMenu, "Inbox");
            if (inboxMenu != null) {
                MenuAccount.Add(new SpaceMenuItem() { SpaceWidth = 4 });
                MenuAccount.Add(inboxMenu);
            }


            if (sourceMenu.Count > 0) {
                SpaceMenuItem menuAccountSpace = new SpaceMenuItem() { SpaceWidth = 0 };
                MenuAccount.Add(menuAccountSpace);

                var menuAccount = new CircularIconMenuItem(Properties.Resources.IDS_TEAMINFO_ACCOUNT);
                menuAccount.Width = 28;
                menuAccount.Height = 28;
                menuAccount.Diameter = 20;
                menuAccount.ContentIconUri = "icon_tab_account";
                menuAccount.ContentIconVisible = false;
                menuAccount.Abbreviation = "UU";
                // The source's last item supplies the account details. If it is not a
                // CircularIconMenuItem, no account item is added and the transition item gets no
                // execute handler.
                var subIndex = sourceMenu.Count - 1;
                if  (sourceMenu[subIndex] is CircularIconMenuItem item) { // Imitate IDS_TEAMINFO_ACCOUNT subitems
                    // The transition and Inbox items reuse the account item's execute handler.
                    menuOldAppInterface.UICommandExecute = item.UICommandExecute;
                    if (inboxMenu != null) {
                        inboxMenu.UICommandExecute = item.UICommandExecute;
                    }
                    menuAccount.Abbreviation = item.Abbreviation;
                    menuAccount.CircleBackground = item.CircleBackground;
                    menuAccount.UICommandCanExecute = (string param) => true;
                    menuAccount.UICommandExecute = item.UICommandExecute;
                    MenuAccount.Add(menuAccount);
                    foreach (var tab in item.Children) {
                        menuAccount.Children.Add(tab);
                    }
                }
            }
            AccountMenuView = CollectionViewSource.GetDefaultView(MenuAccount);
        }

        /// <summary>
        /// Looks only at the last item of MenuAccount, which is the account item when
        /// CloneAccountMenu added one. It sets IsChecked on the first child whose Title equals
        /// account.
        /// </summary>
        public void UpdateAccountMenu(string account, bool isChecked)
        {
            if (MenuAccount != null && MenuAccount.Count > 0) {
                var subIndex = MenuAccount.Count - 1;
                foreach (var item in MenuAccount[subIndex].Children) {
                    if (item.Title == account) {
                        item.IsChecked = isChecked;
                        break;
                    }
                }
            }
        }

        public void UpdateInboxMenu(bool unread)
        {
            if (MenuAccount != null && MenuAccount.Count > 0) {
                // The Inbox item is looked up by model name on each call, so nothing happens when
                // the source menu had none.
                var menu = ToolMenuItem.FindWithModelName(MenuAccount, "Inbox");
                if (menu != null) {
                    menu.IconUri = unread ? "icon_main_nav_inbox_unread" : "icon_main_nav_inbox";
                }
            }
        }

        public void UpdateInboxVisibility(bool visible)
        {
            if (MenuAccount != null && MenuAccount.Count > 0) {
                var menu = ToolMenuItem.FindWithModelName(MenuAccount, "Inbox");
                if (menu != null) {
                    // Collapsed hides the item and also frees its layout space.
                    menu.IsVisible = visible ? Visibility.Visible : Visibility.Collapsed;
                }
            }
        }

        public void InvalidateMenuIcons()
        {
            var headerMenu = new ObservableCollection<ToolMenuItem>[] { MenuHome, MenuAccount };
            foreach (var itemCollection in headerMenu) {
                UIOperation.InvalidateMenuIcons(itemCollection);
            }
            // Tabs that implement IThemeAware get their OnThemeRefresh callback run, when one is
            // set.
            foreach (var item in this.ItemCollection) { // Tab items on the item collection
                if (item is IThemeAware themeAware) {
                    themeAware.OnThemeRefresh?.Invoke();
                }
            }
        }

    }
}
