/*
 * A loading indicator whose shown state lives in a LoadingAnimationViewModel; Start and Stop only
 * set that model's IsShowControl flag.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for LoadingIcon.xaml.
    /// </summary>
    public partial class LoadingIcon : UserControl
    {
        LoadingAnimationViewModel vm = new LoadingAnimationViewModel();
        public LoadingIcon()
        {
            InitializeComponent();
            this.Loaded += LoadingIcon_Loaded;
        }

        private void LoadingIcon_Loaded(object sender, RoutedEventArgs e)
        {
            // The view model exists from construction but becomes the DataContext only on Loaded,
            // so a Start or Stop call made earlier is already held in it by then.
            this.DataContext = vm;
        }

        public void Start()
        {
            vm.IsShowControl = true;
        }
        public void Stop()
        {
            vm.IsShowControl = false;
        }
    }
}
