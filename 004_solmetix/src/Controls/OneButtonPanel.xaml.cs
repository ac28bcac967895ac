/*
 * Single-button panel whose click runs the view model's command action with its
 * ClickActionCommand, or with "ShowToolbar" when that is null or empty.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.ViewModel;

namespace solmetix.Controls;
/// <summary>
/// OneButtonPanel.xaml 的互動邏輯
/// </summary>
public partial class OneButtonPanel : System.Windows.Controls.UserControl
{
    public OneButtonPanel()
    {
        InitializeComponent();
        Loaded += OnLoaded;
    }

    void OnLoaded(object sender, RoutedEventArgs args)
    {
        // Unsubscribes on first load so this handler runs only once even if the control is loaded
        // again.
        Loaded -= OnLoaded;

        if (DataContext is OneButtonPanelViewModel vm)
        {

        }
    }

    private void Button_Click(object sender, RoutedEventArgs args)
    {
        if (DataContext is OneButtonPanelViewModel vm)
        {
            if (string.IsNullOrEmpty(vm.ClickActionCommand))
                vm.CommandAction.Execute("ShowToolbar");
            else
                vm.CommandAction.Execute(vm.ClickActionCommand);
        }
    }
}
