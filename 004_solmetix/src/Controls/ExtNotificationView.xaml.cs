/*
 * Clears the view model's show flag whenever the control stops being visible, keeping that flag in
 * step with the control.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls;

/// <summary>
/// ExtNotificationView.xaml 的互動邏輯
/// </summary>
public partial class ExtNotificationView : System.Windows.Controls.UserControl, ILogSource
{
    ExtNotificationViewModel? vm;
    public string ModuleName => "ExtNotificationView";

    public ExtNotificationView()
    {
        InitializeComponent();
        // Captured once; if DataContext is null here, vm stays null and hiding the control does
        // nothing.
        vm = (ExtNotificationViewModel)DataContext;
    }

    private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs args)
    {
        if (!IsVisible && vm != null)
        {
            vm.IsShowControl = false;
        }
    }
}
