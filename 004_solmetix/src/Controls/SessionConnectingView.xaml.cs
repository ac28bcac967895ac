/*
 * Clears the connecting view model's IsShowControl flag whenever the control becomes hidden, using
 * the view model taken from the data context at construction and after every data context change.
 */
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
			// The view model is read here and again whenever the data context changes.
			vm = (SessionConnectingViewModel)this.DataContext;
			this.DataContextChanged += (s, e) => vm = e.NewValue as SessionConnectingViewModel;
		}
		private BitmapImage LoadImage(string filename)
		{
			return new BitmapImage(new Uri(filename));
		}

		private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs args)
		{
			// A null view model is skipped, so a non-SessionConnectingViewModel context is
			// ignored.
			if (!this.IsVisible && vm != null)
			{
				vm.IsShowControl = false;
			}
		}
	}
}
