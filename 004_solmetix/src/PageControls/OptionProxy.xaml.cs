/*
 * Proxy settings panel bound to a TabOptionConfig, which loads the saved proxy config before the
 * radio buttons are set from ProxyMode. Each of the three radio handlers writes a pending mode (0,
 * 1 or 2) to ProxyTmpMode, enables only the matching input boxes and clears the other two buttons.
 * A collapsible section holds the inputs and the save button, and saving awaits the view model
 * while a spinner shows. The input widths follow the section's width, each capped at its MaxWidth.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using solmetix.Controls;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    /// <summary>
    /// OptionProxy.xaml 的交互逻辑
    /// </summary>
    public partial class OptionProxy : System.Windows.Controls.UserControl
    {
		/// <summary>
		/// Expanded state of the details section. It starts false to match the collapsed layout set
		/// in InitUI.
		/// </summary>
		private bool _showProxyInfo = false;

		public OptionProxy(TabOptionConfig dataContext)
		{
			this.InitializeComponent();
			this.DataContext = dataContext;
			((TabOptionConfig)this.DataContext).LoadProxyConfig();
			InitUI();
		}

		private void InitUI()
		{
			ProxyInfoArrowBtn.Source = Application.Current.FindResource("icon_option_arrow_down") as ImageSource;
			ProxyInfoGrid.Visibility = Visibility.Collapsed;
			SaveBtnGrid.Visibility = Visibility.Collapsed;

			// A ProxyMode outside 0 to 2 leaves every radio button as declared in XAML.
			switch (((TabOptionConfig)this.DataContext).ProxyMode)
			{
				case 0:
					ProxyNoneRadioBtn.IsChecked = true;
					ProxyAutoRadioBtn.IsChecked = false;
					ProxyManualRadioBtn.IsChecked = false;
					break;
				case 1:
					ProxyNoneRadioBtn.IsChecked = false;
					ProxyAutoRadioBtn.IsChecked = true;
					ProxyManualRadioBtn.IsChecked = false;
					break;
				case 2:
					ProxyNoneRadioBtn.IsChecked = false;
					ProxyAutoRadioBtn.IsChecked = false;
					ProxyManualRadioBtn.IsChecked = true;
					break;
			}
		}

		/// <summary>
		/// Mode 0 disables all four inputs.
		/// </summary>
		private void ProxyNoneRadioBtn_Checked(object sender, RoutedEventArgs e)
		{
			((TabOptionConfig)this.DataContext).ProxyTmpMode = 0;
			ServerIPTextBox.IsEnabled = false;
			ServerPortTextBox.IsEnabled = false;
			UserNameTextBox.IsEnabled = false;
			PwdTextBox.IsEnabled = false;

			ProxyAutoRadioBtn.IsChecked = false;
			ProxyManualRadioBtn.IsChecked = false;
		}

		/// <summary>
		/// Mode 1 keeps server address and port disabled but allows the user name and password.
		/// </summary>
		private void ProxyAutoRadioBtn_Checked(object sender, RoutedEventArgs e)
		{
			((TabOptionConfig)this.DataContext).ProxyTmpMode = 1;
			ServerIPTextBox.IsEnabled = false;
			ServerPortTextBox.IsEnabled = false;
			UserNameTextBox.IsEnabled = true;
			PwdTextBox.IsEnabled = true;

			ProxyNoneRadioBtn.IsChecked = false;
			ProxyManualRadioBtn.IsChecked = false;
		}

		/// <summary>
		/// Mode 2 enables all four inputs.
		/// </summary>
		private void ProxyManualRadioBtn_Checked(object sender, RoutedEventArgs e)
		{
			((TabOptionConfig)this.DataContext).ProxyTmpMode = 2;
			ServerIPTextBox.IsEnabled = true;
			ServerPortTextBox.IsEnabled = true;
			UserNameTextBox.IsEnabled = true;
			PwdTextBox.IsEnabled = true;

			ProxyAutoRadioBtn.IsChecked = false;
			ProxyNoneRadioBtn.IsChecked = false;
		}

		public void ShowLoading(bool show)
		{
			if (show)
			{
				LoadingControl.Visibility = Visibility.Visible;
				LoadingControl.Start();
			}
			else
			{
				LoadingControl.Visibility = Visibility.Collapsed;
				LoadingControl.Stop();
			}
		}

		private async void SaveBtn_Click(object sender, RoutedEventArgs e)
        {
			ShowLoading(true);
			// The spinner stays visible until the save completes or fails.
			try
			{
				// A failure is only logged, and the finally block always hides the spinner.
				await ((TabOptionConfig)this.DataContext).SaveProxySetting();
			}
			catch (Exception ex)
			{
				Log.CLogger.LOG_ERR("OptionProxy", "Save proxy setting failed: {0}", ex.Message);
			}
			finally
			{
				ShowLoading(false);
			}
		}

        private void IconButton_Click(object sender, RoutedEventArgs e)
        {
			// Each click flips the state, swapping the arrow icon and showing or hiding the
			// details grid and save button together.
			_showProxyInfo = !_showProxyInfo;
			if (_showProxyInfo)
			{
				ProxyInfoArrowBtn.Source = Application.Current.FindResource("icon_option_arrow_up") as ImageSource;
				ProxyInfoGrid.Visibility = Visibility.Visible;
				SaveBtnGrid.Visibility = Visibility.Visible;
			}
			else
			{
				ProxyInfoArrowBtn.Source = Application.Current.FindResource("icon_option_arrow_down") as ImageSource;
				ProxyInfoGrid.Visibility = Visibility.Collapsed;
				SaveBtnGrid.Visibility = Visibility.Collapsed;
			}
		}

        private void ProxyInfoGrid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
			// For an ActualWidth of 600, width is 396, so IP gets 297, port 99, and user name and
			// password 396 each, before the caps below.
			double width = ProxyInfoGrid.ActualWidth * 0.66;
			ServerIPTextBox.Width = width * 0.75;
			ServerPortTextBox.Width = width * 0.25;
			UserNameTextBox.Width = width;
			PwdTextBox.Width = width;

            // Each box is capped on its own, so after capping, IP plus port may no longer add up
            // to width.
            if (ServerIPTextBox.Width > ServerIPTextBox.MaxWidth)
            {
				ServerIPTextBox.Width = ServerIPTextBox.MaxWidth;
            }

			if (ServerPortTextBox.Width > ServerPortTextBox.MaxWidth)
			{
				ServerPortTextBox.Width = ServerPortTextBox.MaxWidth;
			}

			if (UserNameTextBox.Width > UserNameTextBox.MaxWidth)
			{
				UserNameTextBox.Width = UserNameTextBox.MaxWidth;
			}

			if (PwdTextBox.Width > PwdTextBox.MaxWidth)
			{
				PwdTextBox.Width = PwdTextBox.MaxWidth;
			}
		}

		private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
			if (scr.ComputedVerticalScrollBarVisibility == Visibility.Visible)
			{
				ProxyGrid.Margin = new Thickness(0, 0, 16, 0);
			}
			else
			{
				ProxyGrid.Margin = new Thickness(0, 0, 24, 0);
			}
		}

		private void OnLoaded(object sender, RoutedEventArgs e)
        {
			TabOptionConfig dataContext = (TabOptionConfig)this.DataContext;
			// The password is restored from ProxyTmpPwd only when the pending mode is not 0. It is
			// written straight to the inner NativePasswordBox in code.
			if(dataContext.ProxyTmpMode != 0)
            {
				PwdTextBox.NativePasswordBox.Password = dataContext.ProxyTmpPwd;
			}
		}
	}
}
