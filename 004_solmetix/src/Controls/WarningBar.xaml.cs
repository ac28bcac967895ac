/*
 * Forwards a warning bar's user actions to its WarningBarViewModel through the view model's
 * CommandAction. A left press on the content column sends "ClickWarningBar", and the close button
 * sends "CloseWarningBar". When the DataContext is not a WarningBarViewModel, both handlers do
 * nothing.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using solmetix.ViewModel;
using solmetix.Log;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for WarningBar.xaml
    /// </summary>
    public partial class WarningBar : UserControl, ILogSource
    {
        public WarningBar()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
        }
        
        public string ModuleName => "WarningBar";

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // The handler detaches itself first, so its body runs only on the first Loaded even if
            // the control is loaded again later.
            this.Loaded -= OnLoaded;
            var viewModel = this.DataContext as WarningBarViewModel;
        }
        
        private void ContentColumn_OnMouseLeftButtonDown(object sender, MouseButtonEventArgs args)
        {
            WarningBarViewModel viewModel = this.DataContext as WarningBarViewModel;
            if (viewModel != null)
            {
                viewModel.CommandAction.Execute("ClickWarningBar");
            }
        }
        
        private void CloseButton_Click(object sender, RoutedEventArgs args)
        {
            WarningBarViewModel viewModel = this.DataContext as WarningBarViewModel;
            if (viewModel != null)
            {
                viewModel.CommandAction.Execute("CloseWarningBar");
            }
        }
    }
}
