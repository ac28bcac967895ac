/*
 * Shows the performance status screen. Its code only sets the 16-pixel logo image once the control
 * is loaded and closes the host window from its close button.
 */
using common;
using CommunityToolkit.Mvvm.ComponentModel;
using Microsoft.Web.WebView2.Core;
using Microsoft.Win32;
using System.Net.NetworkInformation;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media.Animation;
using solmetix.Controls;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PagePerformanceStatus.xaml
    /// </summary>
    public partial class PagePerformanceStatus : UserControl, ILogSource
    {
        //
        // For Log
        public string ModuleName { get { return "PagePerformanceStatus"; } }


        public PagePerformanceStatus()
        {
            InitializeComponent();

            Loaded += OnLoaded;
        }

        /// <summary>
        /// Runs on every Loaded event, because the handler stays attached.
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            this.ImageLogo.Source = ImagingUtil.LoadIconFrame(@"pack://application:,,,/IRISServ_Biz.ico", 16);
        }

        /// <summary>
        /// Closes the host window; does nothing when there is none.
        /// </summary>
        private void btnClose_Click(object sender, RoutedEventArgs args)
        {
            Window.GetWindow(this)?.Close();
        }
    }
}
