using System;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using System.Windows;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
	public partial class SessionConnectingView : UserControl, ILogSource
	{
		public string ModuleName
		{
			get { return "SessionConnectingView"; }
		}
		private SessionConnectingViewModel vm;
		public SessionConnectingView()
		{
			InitializeComponent();
			// The view model is read once here; if DataContext is not set yet it stays null, and
			// later data context changes are not picked up.
			vm = (SessionConnectingViewModel)this.DataContext;
		}
		private BitmapImage LoadImage(string filename)
		{
			return new BitmapImage(new Uri(filename));
		}

		/// <summary>
		/// Only the transition to hidden updates the view model; becoming visible does not set
		/// IsShowControl.
		/// </summary>
		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs args)
		{
			if (!this.IsVisible && vm != null)
			{
				vm.IsShowControl = false;
			}
		}
	}
}
