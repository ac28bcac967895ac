/*
 * On load, sets up the dialog footer from an OSCInputByViewModel when that model allows saving
 * credentials. If one is already saved, it shows the saved message, hides the save check box and
 * reveals BorderTextBlock1. Otherwise it shows the admin-required message. With any other
 * DataContext, or when saving is not allowed, the XAML defaults stay.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for OSCInputByDialog.xaml
    /// </summary>
    public partial class OSCInputByDialog : UserControl, ILogSource
    {
        public OSCInputByDialog()
        {
            InitializeComponent();
            Loaded += OnLoaded;
        }

        public string ModuleName
        {
            get { return "OSCInputBy"; }
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            OSCInputByViewModel vm = this.DataContext as OSCInputByViewModel;
            if (vm != null && vm.IsAllowSaveCredential)
            {
                if (vm.IsSaveCredential)
                {
                    this.tbFooter.Text = Properties.Resources.IDS_MSG_SOS_ELEVATING_AUTO_LOGIN_SAVED;
                    this.SaveCredCheckBox.Visibility = Visibility.Collapsed;
                    this.BorderTextBlock1.Visibility = Visibility.Visible;
                }
                else
                {
                    this.tbFooter.Text = Properties.Resources.IDS_MSG_SOS_ELEVATING_REQUIRE_ADMIN;
                }
            }
        }
    }
}
