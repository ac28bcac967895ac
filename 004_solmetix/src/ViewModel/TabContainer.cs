/*
 * Backs a browser tab in a window: it holds the tab's display state (selection, attachment to a
 * window, full screen, the recording icon) and the tab's right-click menu, and it handles commands
 * sent from the background task. BgCommandAction looks up the window hosting this tab through the
 * application's uiTask and resizes, full-screens or restores that window. It passes any command it
 * does not recognise to the base class. SetMenuEnabled lets other code switch menu entries on and
 * off by their ModelName.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net.NetworkInformation;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using solmetix.Flows;
using solmetix.ViewModel;
using System.Web.UI;
using Microsoft.Web.WebView2.Core;
using common.Utilities;
using common;
using common;

namespace solmetix.ViewModel
{
    public class TabContainer : TabBase, ISubordinateTab, IThemeAware
    {
        private bool _isWndAttached;
        private bool _isSelected;

        public TabContainer():base()
        {
            // Builds the three tab menu entries: merge, move to a new window and close. Only the
            // merge entry starts disabled, so it stays unusable until
            // SetMenuEnabled("MergeAllTabsIntoThisWindow", true) is called.
            TabPopupMenu = new ObservableCollection<ToolMenuItem>()
            {
                    new DrawIconAndText("Merge all tabs", "icon_tab_merge_all")
                    {
                        // Each entry points back to this tab, and its Action string names the
                        // command it triggers.
                        Parent = this,
                        Action = "MergeAllTabsIntoThisWindow",
                        ModelName = "MergeAllTabsIntoThisWindow",
                        Width = 24,
                        Height = 24,
                        IsCheckable = false,
                        IsEnabled = false,
                        IsDerivedIconVisible = Visibility.Visible,
                        IsTextVisible = Visibility.Visible,
                        ReserveSpace4NonCheckable = false,
                    },
                    new DrawIconAndText("Move to new window", "icon_tab_move_to_new_window")
                    {
                        Parent = this,
                        Action = "SplitTabFromThisWindow",
                        ModelName = "SplitTabFromThisWindow",
                        Width = 24,
                        Height = 24,
                        IsCheckable = false,
                        IsDerivedIconVisible = Visibility.Visible,
                        IsTextVisible = Visibility.Visible,
                        ReserveSpace4NonCheckable = false,
                    },
                    new DrawIconAndText(Properties.Resources.IDS_COMMON_CLOSE, "icon_tab_close")
                    {
                        Parent = this,
                        Action = "closetab",
                        ModelName = "closetab",
                        Width = 24,
                        Height = 24,
                        IsCheckable = false,
                        IsDerivedIconVisible = Visibility.Visible,
                        IsTextVisible = Visibility.Visible,
                        ReserveSpace4NonCheckable = false,
                    },
            };
        }

        public bool IsWndAttached { get => _isWndAttached; set => SetProperty(ref _isWndAttached, value); }
        public override bool IsSelected { get => _isSelected; set => SetProperty(ref _isSelected, value); }

        private int _IconSize;
        public int IconSize { get => _IconSize; set => SetProperty(ref _IconSize, value); }
        private string _TabIcon = "";
        public string TabIcon
        {
            get => _TabIcon;
            set
            {
                // A null or empty icon hides the icon slot with size 0, and any other value gives
                // 16. IconSize is set before the icon itself changes, so the layout size is
                // already right when the icon change is raised.
                if (string.IsNullOrEmpty(value))
                { IconSize = 0; }
                else
                { IconSize = 16; }
                SetProperty(ref _TabIcon, value);
                
            }
        }
        private bool _isFullScreen = false;
        public bool IsFullScreen { get => _isFullScreen; set => SetProperty(ref _isFullScreen, value); }
        public ObservableCollection<ToolMenuItem> TabPopupMenu { get; set; }

        /// <summary>
        /// Returns true only when a recognised command actually reached a hosting window, or when
        /// it changed the recording icon. Unknown commands go to TabBase and return its result
        /// unchanged.
        /// </summary>
        public override bool BgCommandAction(string Action)
        {
            bool result = false;
            switch (Action)
            {
                case "RSRequestFullScreen":
                case "RSCancelFullScreen":
                    // If no hosting window is found, nothing happens and the method returns false.
                    WindowBase owner = (App.Current as App).uiTask.FindWindow(this, false);
                    if (owner != null)
                    {
                        if (Action == "RSRequestFullScreen")
                        {
                            owner.FullScreen();
                        }
                        else
                        {
                            owner.RestoreWindowRect();
                        }
                        (App.Current as App).uiTask.ReportWindowSizeToBg(this.UIKey);
                        result = true;
                    }
                    break;
                case "FullScreenIfSingleTab":
                    {
                        WindowBase owner2 = (App.Current as App).uiTask.FindWindow(this, false);
                        if (owner2 != null)
                        {
                            var dataContext = owner2.DataContext as ViewModelBase;
                            // A count of 0 or 1 both qualify, so a window with one tab (or none)
                            // goes full screen, while a window with two or more tabs is left as it
                            // is. The command still counts as handled in either case.
                            if (dataContext != null && dataContext.ItemCollection.Count <= 1)
                            {
                                owner2.FullScreen();
                            }
                            result = true;
                        }
                    }
                    break;
                case "RSStartRecording":
                    // Setting TabIcon also sets IconSize to 16. Clearing it on stop collapses the
                    // icon back to 0.
                    TabIcon = "recording";
                    result = true;
                    break;
                case "RSStopRecording":
                    TabIcon = "";
                    result = true;
                    break;
                case "ShrinkRootGrid":
                    {
                        WindowBase owner2 = (App.Current as App).uiTask.FindWindow(this, false);
                        if (owner2 != null)
                        {
                            // ResizeRootGrid(true, true) shrinks the window's root grid, and
                            // RestoreRootGrid below calls it with false to undo that.
                            owner2.ResizeRootGrid(true, true);

                            result = true;
                        }
                    }
                    break;
                case "RestoreRootGrid":
                    {
                        WindowBase owner2 = (App.Current as App).uiTask.FindWindow(this, false);
                        if (owner2 != null)
                        {
                            owner2.ResizeRootGrid(false, true);

                            result = true;
                        }
                    }
                    break;
                default:
                    return base.BgCommandAction(Action);
            }
            return result;
        }

        public void SetMenuEnabled(string modelName, bool enable)
        {
            // A null or empty name is ignored, so no entry is changed.
            if (string.IsNullOrEmpty(modelName))
            {
                return;
            }

            foreach (var item in TabPopupMenu)
            {
                // Only the first entry with a matching ModelName is changed; the loop stops there
                // even if later entries have the same name.
                if (item.ModelName == modelName)
                {
                    item.IsEnabled = enable;
                    break;
                }
            }
        }

        private string _parentTabKey="";
        public string ParentTabKey { get => _parentTabKey; set => this.SetProperty(ref _parentTabKey, value); }
        public Action OnThemeRefresh { get; set; }

        public void InvalidateMenuIcons()
        {
            // Wraps the single menu collection in an array so that each menu is passed to
            // UIOperation.InvalidateMenuIcons in turn.
            foreach (var menu in new[] { TabPopupMenu })
            {
                UIOperation.InvalidateMenuIcons(menu);
            }
        }
    }

}
