using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;

using solmetix.Utilities;
using solmetix.ViewModel;

namespace common.Utilities
{
	public static class UIOperation
	{
		/// <summary>  
		/// Finds the child control  
		/// </summary>  
		/// <typeparam name="T"></typeparam>  
		/// <param name="parent"></param>  
		/// <param name="childName"></param>  
		/// <returns></returns>  
		public static T FindChild<T>(this DependencyObject parent, string childName = "")
			where T : DependencyObject
		{
			// Searches depth first. Only children that are not T are descended into, so a T with
			// another name hides any matching T inside it. A null or empty name returns the first
			// T found.
			if (parent == null) return null;

			T childControl = null;
			var childrenCount = VisualTreeHelper.GetChildrenCount(parent);
			for (int i = 0; i < childrenCount; i++)
			{
				var child = VisualTreeHelper.GetChild(parent, i);
				var childType = child as T;
				if (childType == null)
				{
					childControl = FindChild<T>(child, childName);
					if (childControl != null) break;
				}
				else if (!string.IsNullOrEmpty(childName))
				{
					var frameworkElement = child as FrameworkElement;
					if (frameworkElement != null && frameworkElement.Name == childName)
					{
						childControl = (T)child;
						break;
					}
				}
				else
				{
					childControl = (T)child;
					break;
				}
			}

			return childControl;
		}

		/// <summary>
		/// Traverse visual tree to find an element of specific type.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="depObj"></param>
		/// <returns></returns>
		public static IEnumerable<T> GetVisualChildren<T>(this DependencyObject depObj) where T : DependencyObject
		{
			if (depObj != null)
			{
				// Lazy, pre-order, and includes T elements nested inside other T elements. depObj
				// itself is never yielded.
				for (int i = 0; i < VisualTreeHelper.GetChildrenCount(depObj); i++)
				{
					DependencyObject child = VisualTreeHelper.GetChild(depObj, i);
					if (child != null && child is T)
					{
						yield return (T)child;                        
					}

					foreach (T childOfChild in GetVisualChildren<T>(child))
					{
						yield return childOfChild;
					}
				}
			}
		}

		/// <summary>  
		/// Finds the parent of specific type.  
		/// </summary>  
		/// <typeparam name="T"></typeparam>  
		/// <param name="child"></param>  
		/// <param name="parentName"></param>  
		/// <returns></returns>  
		public static T FindParent<T>(this DependencyObject child, string parentName = "")
			where T : DependencyObject
		{
			// Stops at the first ancestor of type T, whatever its name. A non-T ancestor named
			// parentName also ends the search, and then null is returned.
			DependencyObject parent = VisualTreeHelper.GetParent(child);

			while (parent != null && !(parent is T))
			{
				if (!string.IsNullOrEmpty(parentName))
				{
					FrameworkElement frameworkElement = parent as FrameworkElement;
					if (frameworkElement != null && frameworkElement.Name == parentName)
					{
						break;
					}
				}

				parent = VisualTreeHelper.GetParent(parent);
			}

			return parent as T;
		}

		/// <summary>
		/// Invalidate icons in the collection
		/// </summary>
		/// <param name="menuCollection"></param>
		public static void InvalidateMenuIcons(IEnumerable<ToolMenuItem> menuCollection)
		{
			if (menuCollection == null) return;

			foreach (var item in menuCollection)
			{
				if (item is IconMenuItem itemLevel1)
				{
					// Assigns the current value back so the property setter runs again.
					var iconUri = itemLevel1.IconUri;
					itemLevel1.IconUri = iconUri;
					// as string yields null if the resource is missing or is not a string.
					itemLevel1.IconBackColor = Application.Current.Resources["String.Toolbar.Button.BackColor"] as string;
				}
				else if (item is TextBetweenTwoIconsMenuItem item2)
				{
					var uri = item2.ContentIconUri;
					item2.ContentIconUri = uri;
					uri = item2.ContentIconUri2;
					item2.ContentIconUri2 = uri;
					item2.IconBackColor = Application.Current.Resources["String.Toolbar.Button.BackColor"] as string;
				}

				// Children must not be null for any item.
				if (item.Children.Count > 0)
				{
					//Recursion to invalidate the icons of child menus.
					InvalidateMenuIcons(item.Children);
				}
			}

			//Trigger UI refreshing.
			CollectionViewSource.GetDefaultView(menuCollection)?.Refresh();
		}

		/// <summary>
		/// Get column header in ListView by its column name.
		/// </summary>
		/// <param name="listView"></param>
		/// <param name="content"></param>
		/// <returns></returns>
		public static GridViewColumnHeader GetColumnHeaderByContent(ListView listView, string content)
		{
			if (string.IsNullOrEmpty(content))
			{
				return null;
			}

			GridViewColumnHeader result = null;

			// Expects the template root to be a Decorator whose Child is a ScrollViewer; any other
			// template returns null. Content is compared by ToString, ignoring case.
			for (int i = 0; i < VisualTreeHelper.GetChildrenCount(listView); i++)
			{
				Decorator border = VisualTreeHelper.GetChild(listView, i) as Decorator;
				if (border != null)
				{
					ScrollViewer scrollviewer = border.Child as ScrollViewer;
					if (scrollviewer != null)
					{
						// An empty name returns the first header row presenter.
						var presenter = FindChild<GridViewHeaderRowPresenter>(scrollviewer, "");
						if (presenter != null)
						{
							for (int j = 0; j < VisualTreeHelper.GetChildrenCount(presenter); j++)
							{
								GridViewColumnHeader colHeader = VisualTreeHelper.GetChild(presenter, j) as GridViewColumnHeader;
								if (colHeader != null && colHeader.Content != null && content.Equals(colHeader.Content.ToString(), StringComparison.InvariantCultureIgnoreCase))
								{
									result = colHeader;
									break;
								}
							}
						}
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Animate the scroll of the item in roller.
		/// </summary>
		/// <param name="fe"></param>
		/// <param name="from"></param>
		/// <param name="to"></param>
		public static void MarginAnimateScroll(FrameworkElement fe, double from, double to)
		{
			ThicknessAnimation animation = new ThicknessAnimation()
			{
				From = new Thickness(from, 0, 0, 0),
				To = new Thickness(to, 0, 0, 0),
				Duration = TimeSpan.FromMilliseconds(100),
				EasingFunction = new CubicEase() { EasingMode = EasingMode.EaseOut }
			};
			// Only the left margin moves; the other sides are forced to 0. After the 100 ms run
			// the animation keeps holding Margin at "to", so a later local Margin value stays
			// hidden until the animation is removed.
			fe.BeginAnimation(FrameworkElement.MarginProperty, animation);
		}

		/// <summary>
		/// Set the focus on parent window so the visuals will be refreshed.
		/// </summary>
		/// <param name="vs"></param>
		/// <param name="extraSetting">A handler to do extra setting.</param>
		public static void FocusOnParentWindow(
			Visual vs,
			Action extraSetting = null)
		{
			AsyncHelper.RunInUIThread(async () =>
			{
				await Task.Delay(1000);

				// The source is null when the visual is not shown, and then only extraSetting
				// runs.
				HwndSource source = (HwndSource)PresentationSource.FromVisual(vs);
				if (source != null)
				{
					Win32.SendMessage(source.Handle, 0x7, (int)source.Handle, 0);
				}

				if (extraSetting != null)
				{
					extraSetting();
				}
			});
		}

		/// <summary>
		/// Set the focus on the specified UIElement.
		/// </summary>
		/// <param name="ele"></param>
		/// <param name="delay"></param>
		public static void FocusOnUIElement(UIElement ele, int delay = 10)
		{
			if (ele == null) return;

			// The delay is clamped to 10..5000: 0 becomes 10 and 8000 becomes 5000.
			if (delay < 10)
			{
				delay = 10;
			}
			else if (delay > 5000)
			{
				delay = 5000;
			}

			AsyncHelper.RunInUIThread(() =>
			{
				var window = Window.GetWindow(ele);
				window?.Activate();

				ele.Focus();
				Keyboard.Focus(ele);
				Win32.SendTab();
			},
			delay);
		}

		/// <summary>
		/// Measure the width of a piece of text with specific font size.
		/// </summary>
		/// <param name="text"></param>
		/// <param name="fontSize"></param>
		/// <param name="typeface"></param>
		/// <returns></returns>
		public static double MeasureTextWidth(string text, double fontSize, Typeface typeface)
		{
			// Uses the main window's DPI, so Application.Current.MainWindow must be set. Trailing
			// spaces count, so "ab " measures wider than "ab".
			FormattedText formattedText = new FormattedText(
				text,
				CultureInfo.CurrentUICulture,
				FlowDirection.LeftToRight,
				typeface,
				fontSize,
				Brushes.Black,
				VisualTreeHelper.GetDpi(Application.Current.MainWindow).PixelsPerDip
				);

			return formattedText.WidthIncludingTrailingWhitespace;
		}

		/// <summary>
		/// Finds the first focusable element among the children recursively.
		/// </summary>
		/// <param name="parent"></param>
		/// <returns></returns>
		public static IInputElement FindFirstFocusable(DependencyObject parent)
		{
			IInputElement firstFocusable = null;

			// Walks the logical tree depth first, searching a non-focusable child's descendants
			// before its next sibling. Logical children may be plain objects such as strings,
			// hence the casts. Returns null when nothing is focusable.
			foreach (var child in LogicalTreeHelper.GetChildren(parent))
			{
				var uiElement = child as UIElement;
				if (uiElement != null && uiElement.Focusable == true)
				{
					firstFocusable = uiElement;
					break;
				}

				var dependencyObject = child as DependencyObject;
				if (dependencyObject != null)
				{
					var focusableChild = FindFirstFocusable(dependencyObject);
					if (focusableChild != null)
					{
						firstFocusable = focusableChild;
						break;
					}
				}
			}

			return firstFocusable;
		}

		/// <summary>
		/// Asks a stand-alone window to close, on its own thread.
		/// </summary>
		public static void StandAloneCloseRequest(this Window window)
		{
			window.Dispatcher.BeginInvoke(new Action(() => window.Close()));
		}
	}
}
