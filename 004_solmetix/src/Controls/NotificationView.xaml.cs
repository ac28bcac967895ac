/*
 * A notification view that takes its NotificationViewModel from the DataContext and sets the
 * model's IsShowControl flag to false whenever the view becomes invisible.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;

namespace solmetix.Controls
{
    /// <summary>
    /// NotificationView.xaml 的交互逻辑
    /// </summary>
    public partial class NotificationView : UserControl, ILogSource
    {
        ViewModel.NotificationViewModel vm;
        public NotificationView()
        {
            InitializeComponent();
            // Read right after InitializeComponent, so the value is whatever the XAML set. The
            // cast throws for another type, and with no data context vm stays null and the
            // visibility handler does nothing.
            vm = (ViewModel.NotificationViewModel)this.DataContext;
        }

        public string ModuleName => "NotificationView";

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (!this.IsVisible)
            {
                if (vm != null)
                {
                    vm.IsShowControl = false;
                }
            }
        }
    }
}
