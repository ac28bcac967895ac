/*
 * A tab base class whose toolbar items live in three observable collections (left, main and
 * right). Which items show depends on a toolbar mode chosen from the device type and SOS flag. The
 * constructor builds the collections and the show-toolbar button, and SetupToolbar adds the
 * disconnect item, which SwitchUIMode4OffSession later flips between disconnect and reconnect.
 * SetToolbarMode must run before SetMenuVisible or HideUnsupportedMenu, since both do nothing
 * while the mode is Unknown. After that, each item's Flags, tested with the mode value, decide
 * whether it may show.
 */
using ChromeTabs;
using CommunityToolkit.Mvvm.Input;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Web.WebView2.Core;
using System;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.Security.Policy;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Forms;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using solmetix;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;

namespace solmetix.ViewModel
{
	public class TabWithToolbar : TabNotificationSession
	{

		public Action OnRefreshToolbar
		{
			get;
			set;
		}

		public Action OnShowToolbar
		{
			get;
			set;
		}

		public Action OnHideToolbar
		{
			get;
			set;
		}

		public ObservableCollection<ToolMenuItem> ToolMenu { get; set; }
		public ObservableCollection<ToolMenuItem> ToolMenuLeft { get; set; }
		public ObservableCollection<ToolMenuItem> ToolMenuRight { get; set; }

		public ToolbarMode ToolBarMode { get; protected set; } = ToolbarMode.Unknown;

		public ToolMenuItem MenuDisconnect { get; protected set; }

		public OneButtonPanelViewModel ShowToolbarButtonViewModel { get; set; }

		// key value for MenuDisconnect, mainly for setting disable conditions
		public const string KeyDisconnect = "MenuDisconnect";

		public TabWithToolbar()
		{
			ToolMenu = new ObservableCollection<ToolMenuItem>();
			ToolMenuLeft = new ObservableCollection<ToolMenuItem>();
			ToolMenuRight = new ObservableCollection<ToolMenuItem>();
			ShowToolbarButtonViewModel = new OneButtonPanelViewModel();
			ShowToolbarButtonViewModel.PopupWidth = 32.0;
			ShowToolbarButtonViewModel.PopupHeight = 16.0;

			// FindResource throws when the key is missing; the type check only skips a resource
			// that is not a DrawingImage, which leaves the button without an icon. A running
			// Application is required.
			if (System.Windows.Application.Current.FindResource("icon_toolbar_handle_default") is System.Windows.Media.DrawingImage drawingImage)
			{
				ShowToolbarButtonViewModel.Icon = drawingImage;
			}
		}
		//
		// Related to toolbar button. Original version, before toolbar splits.
		//
		public virtual void SetupToolbar()
		{
			// The spacer is added only when items already exist, so an empty toolbar gets no
			// leading spacer. Each call appends again and replaces MenuDisconnect.
			if (ToolMenu.Count > 0)
			{
				ToolMenu.Add(new SpaceMenuItem());
			}

			MenuDisconnect = new IconMenuItem(solmetix.Properties.Resources.IDS_TOOLBAR_DISCONNECT, "icon_toolbar_off_session_disconnect")
			{
				Parent = this,
				ModelName = KeyDisconnect,
				Action = "ToolbarDisConn"
			};

			ToolMenu.Add(MenuDisconnect);
		}

		public void InvalidateMenuIcons()
		{
			// Covers only top-level items of the three collections, left first; child items are
			// not touched.
			foreach (var menus in new ObservableCollection<ToolMenuItem>[] { ToolMenuLeft, ToolMenu, ToolMenuRight })
			{
				foreach (var menu in menus)
				{
					if (menu is TextBetweenTwoIconsMenuItem tbtwim)
					{
						// Each icon property is assigned its own value so its setter runs again;
						// each collection's default view is refreshed afterwards.
						tbtwim.ContentIconUri = tbtwim.ContentIconUri;
						tbtwim.ContentIconUri2 = tbtwim.ContentIconUri2;
					}
					else
					{
						menu.IconUri = menu.IconUri;
					}
				}

				CollectionViewSource.GetDefaultView(menus)?.Refresh();
			}
		}

		public virtual void SwitchUIMode4OffSession(bool toOnline)
		{
			// Needs SetupToolbar to have created MenuDisconnect, or this throws. Offline, the item
			// becomes Reconnect, with its own title for TabFileTransfer tabs; online restores the
			// disconnect icon, action and title.
			if (toOnline)
			{
				MenuDisconnect.IconUri = "icon_toolbar_off_session_disconnect";
				MenuDisconnect.Action = "ToolbarDisConn";
				MenuDisconnect.Title = solmetix.Properties.Resources.IDS_TOOLBAR_DISCONNECT;
			}
			else
			{
				MenuDisconnect.IconUri = "icon_toolbar_off_session_reconnect";
				MenuDisconnect.Action = "Reconnect";
				if (this is TabFileTransfer)
				{
					MenuDisconnect.Title = "Reconnect file transfer";
				}
				else
				{
					MenuDisconnect.Title = "Reconnect";
				}
			}
			InvalidateMenuIcons();
		}

		public void SetMenuVisible(ToolMenuItem menu, bool visible)
		{
			if (menu == null || ToolBarMode == ToolbarMode.Unknown)
			{
				return;
			}
			// Shows the item only if the current mode's flag is on and visible is true; with
			// visible true but the flag off, the item is still collapsed.
			if ((menu.Flags.IsFlagOn((uint)ToolBarMode)) && visible == true)
			{
				menu.IsVisible = Visibility.Visible;
			}
			else
			{
				menu.IsVisible = Visibility.Collapsed;
			}
		}

		public bool IsMenuVisible(ToolMenuItem menu)
		{
			if (menu == null)
				return false;

			// Both conditions must hold, so an item set Visible but unsupported by the current
			// mode counts as hidden.
			if (menu.Flags.IsFlagOn((uint)ToolBarMode) && menu.IsVisible == Visibility.Visible)
				return true;

			return false;
		}

		public void HideUnsupportedMenu(ObservableCollection<ToolMenuItem> menuItemCollection = null)
		{
			if (ToolBarMode == ToolbarMode.Unknown)
				return;

			foreach (var item in menuItemCollection ?? ToolMenu)
			{
				// This only ever collapses items. An unsupported item is hidden along with its
				// children, while a supported one keeps its visibility and has its Children
				// checked the same way. A null argument means ToolMenu, so the left and right
				// collections have to be passed in.
				if (!item.Flags.IsFlagOn((uint)ToolBarMode))
				{

					item.IsVisible = Visibility.Collapsed;
				}
				else
				{
					HideUnsupportedMenu(item.Children);
				}
			}
		}

		public ToolbarMode SetToolbarMode(solmetix.Iris.DEV_TYPE devType, bool isSOS)
		{
			// Internal types for temporary tuple array
			(DEV_TYPE devType, bool? isSOS, ToolbarMode mode)[] mappings = {
				(DEV_TYPE.DEV_TYPE_IOS, null, ToolbarMode.iOS),
				(DEV_TYPE.DEV_TYPE_IPAD, null, ToolbarMode.iOS),
				(DEV_TYPE.DEV_TYPE_ANDROID, false, ToolbarMode.Android),
				(DEV_TYPE.DEV_TYPE_MAC, false, ToolbarMode.Mac),
				(DEV_TYPE.DEV_TYPE_LINUX, false, ToolbarMode.Linux),
				(DEV_TYPE.DEV_TYPE_WINDOWS, false, ToolbarMode.Windows),
				(DEV_TYPE.DEV_TYPE_PS5, null, ToolbarMode.iOS),
				(DEV_TYPE.DEV_TYPE_WEBOS, null, ToolbarMode.WebOS),
				(DEV_TYPE.DEV_TYPE_HTML5, null, ToolbarMode.HTML5),
				(DEV_TYPE.DEV_TYPE_MDS, null, ToolbarMode.MDS_Gateway),
				(DEV_TYPE.DEV_TYPE_RDS, null, ToolbarMode.Windows),
				(DEV_TYPE.DEV_TYPE_RDS_SESSION, null, ToolbarMode.WindowsRDP),
				(DEV_TYPE.DEV_TYPE_IOS_AR, null, ToolbarMode.iOS_AR),
				(DEV_TYPE.DEV_TYPE_ANDROID_AR, null, ToolbarMode.AndroidAR),
				(DEV_TYPE.DEV_TYPE_VNC, null, ToolbarMode.VNC),
				(DEV_TYPE.DEV_TYPE_ANDROID, true, ToolbarMode.AndroidSos),
				(DEV_TYPE.DEV_TYPE_MAC, true, ToolbarMode.MacSos),
				(DEV_TYPE.DEV_TYPE_WINDOWS, true, ToolbarMode.WinSos),
				(DEV_TYPE.DEV_TYPE_LINUX, true, ToolbarMode.Linux),
			};

			// Set default mode based on type
			ToolbarMode mode = ToolbarMode.Windows;

			// The first matching row wins, and a row with null isSOS matches either mode. Example:
			// Android with isSOS true skips (ANDROID, false) and takes (ANDROID, true), giving
			// AndroidSos. A device type in no row keeps Windows. A wildcard row placed before a
			// specific row for the same type would hide it.
			foreach (var mapping in mappings)
			{
				if (mapping.devType == devType)
				{
					// Check wildcard or actual match
					// Allow matching operating systems that are 
					// either remote support mode, sos mode or unspecified
					if (mapping.isSOS == null || mapping.isSOS == isSOS)
					{
						mode = mapping.mode;
						break;
					}
				}
			}

			// Stored so that SetMenuVisible, IsMenuVisible and HideUnsupportedMenu test item flags
			// against this mode.
			ToolBarMode = mode;
			return mode;
		}
	}
}
