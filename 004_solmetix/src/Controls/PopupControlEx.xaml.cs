/*
 * Shows and hides a popup whose data context is an IInnerPopup view model, keeping the view
 * model's IsShowControl flag in step with the popup. A caller assigns the view model with
 * AssignViewModel, then opens the popup with Show and passes a TaskCompletionSource, which
 * receives "Close" when the popup's Closed event fires. PopupEx underneath finds its host Window
 * once loaded and, if IsPositionFollowingParent is true, re-places the open popup whenever that
 * window moves or resizes. Opening the popup or changing Topmost calls UpdateWindow, which sets
 * centred placement when the window rectangle of the session tab's handle can be read.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
	public partial class PopupControlEx : PopupEx, ILogSource
	{
		public string ModuleName
		{
			get { return "PopupControl"; }
		}
		public PopupControlEx()
		{
			InitializeComponent();
			// Every close, whether from Close(), a click outside or the framework, ends in
			// OnClosed, so the view model and any waiting task are updated in one place.
			this.Closed += OnClosed;
		}

		public FrameworkElement CoverElement
		{
			get;
			set;
		}

		void OnClosed(object sender, EventArgs args)
		{
			IInnerPopup viewModel = this.DataContext as IInnerPopup;
			if (viewModel != null)
				viewModel.IsShowControl = false;
			// TrySetResult does nothing if the task is already complete, so a second close after
			// one Show raises no exception.
			_taskCompletionSource?.TrySetResult("Close");
		}

		/// <summary>
		/// Holds the task from the latest Show; OnClosed completes it and it is replaced on the
		/// next Show.
		/// </summary>
		System.Threading.Tasks.TaskCompletionSource<string> _taskCompletionSource = null;
		public void Show(System.Threading.Tasks.TaskCompletionSource<string> taskCompletionSource)
		{
			// Without an IInnerPopup data context the popup is not opened and the task is neither
			// stored nor completed.
			if (this.DataContext == null)
				return;
			IInnerPopup viewModel = this.DataContext as IInnerPopup;
			if (viewModel == null)
				return;
			_taskCompletionSource = taskCompletionSource;

			viewModel.IsShowControl = true;
			this.Visibility = Visibility.Visible;
			this.IsOpen = true;
			// With StaysOpen false, a click outside the popup closes it and so raises Closed.
			this.StaysOpen = false;
		}

		public void Close()
		{
			if (this.DataContext == null)
				return;

			IInnerPopup viewModel = this.DataContext as IInnerPopup;
			if (viewModel == null)
				return;
			this.Visibility = Visibility.Collapsed;
			// Setting IsOpen to false raises Closed, which clears IsShowControl and completes the
			// task.
			this.IsOpen = false;
		}

		public void AssignViewModel(IInnerPopup vm)
		{
			IInnerPopup viewModel = this.DataContext as IInnerPopup;
			if (viewModel != null)
			{
				// The previous view model is told it is no longer shown before the new one
				// replaces it.
				viewModel.IsShowControl = false;
			}

			this.DataContext = vm;

		}
		
	}

	/// <summary>	Popup Extensions. </summary>
	public class PopupEx : Popup
	{
		private Window _sessionWnd = null;

		public PopupEx() : base()
		{
			this.Loaded += OnLoaded;
		}

		#region Dependency Properties

		public static readonly DependencyProperty IsPositionFolloingParentProperty =
			DependencyProperty.Register("IsPositionFollowingParent", typeof(bool), typeof(PopupEx),	  // Declaring-type 
				new PropertyMetadata(true));

		public bool IsPositionFollowingParent
		{
			get { return (bool)GetValue(IsPositionFolloingParentProperty); }
			set { SetValue(IsPositionFolloingParentProperty, value); }
		}

		// Using a DependencyProperty as the backing store for Topmost.  This enables animation, styling, binding, etc...
		public static readonly DependencyProperty TopmostProperty =
			Window.TopmostProperty.AddOwner(typeof(System.Windows.Controls.Primitives.Popup),
			new FrameworkPropertyMetadata(false, OnTopmostChanged));

		public bool Topmost
		{
			get { return (bool)GetValue(TopmostProperty); }
			set { SetValue(TopmostProperty, value); }
		}

		#endregion

		#region Event Handlers

		void OnLoaded(object sender, RoutedEventArgs args)
		{
			Window oWindow = null;

			DependencyObject o = VisualTreeHelper.GetParent(sender as Popup);
			while (o != null)
			{
				if (o is Window)
					break;
				o = VisualTreeHelper.GetParent(o);
			}

			oWindow = o as Window;
			if (oWindow != null)
			{
				_sessionWnd = oWindow;

				// Detaching first keeps repeated Loaded events from adding the handler twice.
				oWindow.LocationChanged -= LocationChanged;
				oWindow.SizeChanged -= LocationChanged;

				// The IsPositionFollowingParent default is true, so popups follow their window
				// unless it is turned off.
				if (IsPositionFollowingParent)
				{
					oWindow.LocationChanged += LocationChanged;
					oWindow.SizeChanged += LocationChanged;
				}
			}
		}

		void LocationChanged(object sender, EventArgs args)
		{
			try
			{
				// Popup's non-public UpdatePosition is found by reflection and called only while
				// open; any failure is swallowed and the popup stays where it was.
				System.Reflection.MethodInfo m = 
					typeof(System.Windows.Controls.Primitives.Popup).GetMethod("UpdatePosition", 
					System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
				if (IsOpen)
					m?.Invoke(this, null);
			}
			catch
			{
			}

		}

		#endregion

		#region Static Methods

		static void OnTopmostChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
		{
			(obj as PopupEx)?.UpdateWindow();
		}
		
		#endregion

		protected override void OnOpened(EventArgs args)
		{
			base.OnOpened(args);
			UpdateWindow();
		}

		private void UpdateWindow()
		{
			// hWnd stays zero unless the session window's content grid holds an ITabBase.
			Utilities.Win32.CRECT Rect;
			IntPtr hWnd = IntPtr.Zero;
			SessionWnd wnd = _sessionWnd as SessionWnd;
			if (wnd != null)
			{
				ITabBase tab = wnd.ContentGrid.DataContext as ITabBase;
				if (tab != null)
				{
					hWnd = tab.HWNDTabWin;
				}
			}
			if (Utilities.Win32.GetWindowRect(hWnd, out Rect))
			{
				this.Placement = PlacementMode.Center;
			}
		}
	}
}
