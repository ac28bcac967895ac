/*
 * Hosts a loading animation and captures its view model from the DataContext right after
 * InitializeComponent. It tells that view model to stop showing the control once this view becomes
 * hidden.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls {
    public partial class LoadingView : UserControl, ILogSource
    {
        private LoadingAnimationViewModel vm;
        public LoadingView() {
            this.InitializeComponent();
            vm = (LoadingAnimationViewModel)this.DataContext;
        }

        public string ModuleName => "LoadingView";


        private BitmapImage LoadImage(string filename) {
            return new BitmapImage(new System.Uri(filename));
        }


        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
            // Only the hidden transition is handled; becoming visible again leaves IsShowControl
            // unchanged.
            if (!this.IsVisible) {
                if (vm != null)
                    vm.IsShowControl = false;
            }
        }
    }
}
