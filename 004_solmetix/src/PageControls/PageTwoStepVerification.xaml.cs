/*
 * Drives the second-step code page: on first load it gives its retry and close handlers to the
 * TabTwoStepVerification view model and tells the model's background task the page is ready. Typed
 * digits flow from DigitInputPanel into SecurityCode, and once six or more are present the panel
 * is locked and the "Verify2SV" command runs after a short pause. The Verify button issues the
 * same command at once. A failed check comes back through OnShowRetry, which clears and re-enables
 * the panel, while OnCloseWindow and both buttons close the hosting window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using solmetix.definitions;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;
using ChromeTabs;
using solmetix.Flows;
using System.Net.WebSockets;
using System.Threading.Tasks;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageTwoStepVerification.xaml
    /// </summary>
    public partial class PageTwoStepVerification : UserControl, ILogSource
    {
        /// <summary>
        /// Minimum SecurityCode length that starts verification automatically in
        /// DigitInputPanel_OnInputComplete.
        /// </summary>
        public const int DIGIT_COUNT = 6;

        private TabTwoStepVerification _dataContext;

#region logsource
        public string ModuleName { get { return "Page2SV"; } }

#endregion

        public PageTwoStepVerification()
        {
            InitializeComponent();
            Loaded += new RoutedEventHandler(OnLoaded);
        }

        void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Unsubscribing makes the setup below run only on this instance's first Loaded event.
            Loaded -= new RoutedEventHandler(OnLoaded);

            ImageLogo.Source = ImagingUtil.LoadIconFrame("pack://application:,,,/IRISServ_Biz.ico", 16);

            TabTwoStepVerification tabTwoStepVerification = this.DataContext as TabTwoStepVerification;
            if (tabTwoStepVerification != null)
            {
                _dataContext = tabTwoStepVerification;
                // Callbacks are filled in only when empty, so a view model that already carries
                // handlers keeps them.
                if (_dataContext.OnShowRetry == null)
                {
                    _dataContext.OnShowRetry = ShowRetry;
                }
                if (_dataContext.OnCloseWindow == null)
                {
                    _dataContext.OnCloseWindow = CloseWindow;
                }

                if (_dataContext != null && _dataContext.BackgroundTask is IDataBindingNotification)
                {
                    IDataBindingNotification notification = _dataContext.BackgroundTask as IDataBindingNotification;
                    notification.OnPageLoaded(_dataContext);
                }
            }
        }

        private void ShowRetry()
        {
            TextBlock2SVRequire.Text = Properties.Resources.IDS_2SV_INVALID;
            TextBlock2SVRequire.Foreground = new SolidColorBrush(Colors.Red);
            TextBlock2SVRequire.SetResourceReference(Control.ForegroundProperty, "TwoStepVerification.Error.Foreground");
            DigitInputPanel.ClearAll();
            DigitInputPanel.IsEnabled = true;
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs args)
        {
            CloseWindow();
        }

        private void CloseWindow()
        {
            // The close is queued on the dispatcher, so it happens after the current event or
            // callback has finished.
            Dispatcher.BeginInvoke((Action)(() =>
            {
                Window.GetWindow(this).Close();
            }));
        }

        private void ButtonVerify_Click(object sender, RoutedEventArgs args)
        {
            _dataContext?.CommandAction.Execute("Verify2SV");
        }

        private void TextBlockTrustDevice_LeftButtonUp(object sender, MouseButtonEventArgs args)
        {
            // IsChecked is a nullable bool, so an indeterminate (null) box stays null; true and
            // false swap.
            this.CheckBoxTrustDevice.IsChecked = !this.CheckBoxTrustDevice.IsChecked;
        }

        private void DigitInputPanel_OnInputComplete(object sender, RoutedEventArgs args)
        {
            if (_dataContext == null)
            {
                return;
            }

            var ctrl = sender as solmetix.Controls.ByCharInputPanel;
            if (ctrl != null)
            {
                _dataContext.SecurityCode = ctrl.Text;
            }
            else
            {
                _dataContext.SecurityCode = string.Empty;
            }

            // Example: "12345" (length 5) does nothing, while "123456" (length 6) starts
            // verification; a non-panel sender gives an empty code and never does.
            if (_dataContext.SecurityCode.Length >= solmetix.PageControls.PageTwoStepVerification.DIGIT_COUNT)
            {
                Dispatcher.BeginInvoke(new Func<Task>(async () =>
                {
                    // The panel stays disabled while the command is pending; ShowRetry is what
                    // turns it back on.
                    DigitInputPanel.IsEnabled = false;
                    await Task.Delay(600);
                    _dataContext.CommandAction.Execute("Verify2SV");
                }));
            }
        }

        private void Button_Click(object sender, RoutedEventArgs args)
        {
            CloseWindow();
        }
    }
}
