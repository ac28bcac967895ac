using common.Utilities;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using Microsoft.Win32;
using solmetix.ViewModel;
using solmetix.Utilities;
using solmetix.definitions;
using solmetix.Controls;

namespace solmetix.PageControls
{
    /// <summary>
    /// OptionAbout.xaml 的互動邏輯
    /// </summary>
    public partial class OptionAbout
    {
        /// <summary>
        /// Largest gap, in milliseconds of Environment.TickCount, allowed between two icon clicks
        /// for them to count toward the same burst.
        /// </summary>
        private const int INTERVAL_CLICK_DEVELOP = 1000;        // ms
        /// <summary>
        /// Number of clicks in one burst needed to toggle the cloud-server picker.
        /// </summary>
        private const int COUNT_CLICK_DEVELOP = 5;
        /// <summary>
        /// Clicks in the current burst. It is reset to 1 when a click comes too late and to 0 after
        /// a toggle.
        /// </summary>
        private int _clickCountSPIcon = 0;
        private int _tickLastClick = 0;

        public OptionAbout(TabOptionConfig dataContext)
        {
            InitializeComponent();
            DataContext = dataContext;
            InitUI();
        }

        private void InitUI()
        {
            string cr = string.Format(Properties.Resources.IDS_ABOUT_SELRONO_CR_DEF, Consts.LEGAL_COPYRIGHT_YEAR);
            CopyRightDes.Text = cr;
            ProductName.Text = StringSources.IDS_MAIN_TITLE;
            if (DataContext is TabOptionConfig toc)
            {
                toc.InitCloudServerMenu();
            }
            // Loads the 64-pixel frame of the application icon from the pack resource.
            SelronoIcon.Source = ImagingUtil.LoadIconFrame("pack://application:,,,/IRISServ_Biz.ico", 64);
        }

        private void ScrollViewer_SCrollChanged(object sender, System.Windows.Controls.ScrollChangedEventArgs e)
        {
            // Uses a right margin of 16 when the vertical scrollbar shows and 24 when it is
            // hidden.
            if (scr.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                AccountGrid.Margin = new System.Windows.Thickness(0, 0, 16, 0);
            }
            else
            {
                AccountGrid.Margin = new System.Windows.Thickness(0, 0, 24, 0);
            }
        }

        private void RedirectIcon_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // The process is started only when a file exists at that path; otherwise the click
            // does nothing.
            if (File.Exists(Consts.URL_SELRONO_ACKNOWLEDGMENTS))
            {
                Process.Start(new ProcessStartInfo(Consts.URL_SELRONO_ACKNOWLEDGMENTS));
            }
        }

        private void SelronoIcon_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs args)
        {

            // When IsRTM is set, the click gesture is ignored entirely.
            if (Consts.IsRTM)
                return;
            int currTick = Environment.TickCount;
            bool toShowDeveloperMode = false;
            // Example: clicks at 0, 300, 600, 900 and 1200 ms give counts 1, 2, 3, 4 and 5, so the
            // fifth click toggles the picker. A pause of 1000 ms or more restarts the count at 1.
            if (currTick - _tickLastClick < INTERVAL_CLICK_DEVELOP)
            {
                if( ++_clickCountSPIcon >= COUNT_CLICK_DEVELOP)
                    toShowDeveloperMode = true;
            }
            else
            {
                _clickCountSPIcon = 1;
            }
            _tickLastClick = currTick;
            if (toShowDeveloperMode)
            {
                // The count is reset so the next toggle needs a fresh burst of five clicks.
                _clickCountSPIcon = 0;
                CloudServerToggle.Visibility = (CloudServerToggle.Visibility == Visibility.Visible) ? Visibility.Collapsed : Visibility.Visible; 
            }
        }

        private void CloudServerToggle_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs args)
        {
            // The picker is hidden as soon as a choice is made, so it has to be revealed again
            // with the click burst.
            CloudServerToggle.Visibility = Visibility.Collapsed;
            using (var reg = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                // Writes 0 when DataContext is not a TabOptionConfig. Removing GlobalRegion leaves
                // CloudServerID as the only stored server setting, and disposing the wrapper
                // through using ends registry access.
                int selectedID = (DataContext is TabOptionConfig toc) ? toc.CloudServerOptionId : 0;
                reg.SetDWordValue("CloudServerID", selectedID);
                reg.DeleteValue("GlobalRegion");
            }
        }
        public void ShowDeveloperMode(bool show)
        {
            CloudServerToggle.Visibility = (show)? Visibility.Visible : Visibility.Collapsed;
        }
    }
}
