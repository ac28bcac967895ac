/*
 * Lists the AR objects of a TabRemote's ArObjects collection and lets the user select or erase
 * them. On load the control subscribes to the collection's changes, then shows either the list or
 * an empty-state text and enables Erase All only when items exist. ArObjectItem builds each
 * entry's icon and label from its object type and index. Selection and per-item erase forward to
 * the tab's command action; erase sets ArObjectSelectedIndex first, then removes the item, and
 * that removal triggers the collection handler that refreshes the empty state.
 */
using System;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using static solmetix.Iris.SOSAR;
using solmetix.Log;
using solmetix.Properties;
using solmetix.ViewModel;

namespace solmetix.Controls
{
	public partial class SOSARList : UserControl, ILogSource
	{
		public string ModuleName
		{
			get { return "SOSARList"; }
		}

		/// <summary>
		/// The TabRemote whose collection is subscribed; it is replaced only when a new TabRemote
		/// data context is found on load.
		/// </summary>
		private TabRemote _DataContext;
		public SOSARList()
		{
			InitializeComponent();
			this.Loaded += OnLoaded;
		}
		/// <summary>
		/// The list or its empty state is shown on load as the collection holds, and again on each
		/// collection change.
		/// </summary>
		void OnLoaded(object sender, RoutedEventArgs args)
		{
			TabRemote item = this.DataContext as TabRemote;
			if (item != null)
			{
				// Unsubscribing the old collection first keeps a reload from leaving two handlers
				// attached.
				if (_DataContext != null)
					_DataContext.ArObjects.CollectionChanged -= ArObjects_CollectionChanged;
				_DataContext = item;
				_DataContext.ArObjects.CollectionChanged += ArObjects_CollectionChanged;
			}
			// Strips brackets from the empty-state text each time the control loads.
			ArListEmpty.Text = ArListEmpty.Text.Replace("(", "").Replace(")", "");
			// A missing TabRemote counts as empty, so only the empty text is shown.
			bool Empty = (_DataContext == null || _DataContext.ArObjects.Count == 0);
			ArListEmpty.Visibility = Empty ? Visibility.Visible : Visibility.Collapsed;
			ArListView.Visibility = Empty ? Visibility.Collapsed : Visibility.Visible;
			btnEraseAll.IsEnabled = !Empty;
		}
		/// <summary>
		/// One list entry; ID, type and index are fixed at construction, while Icon and Text notify
		/// bindings through SetProperty.
		/// </summary>
		public class ArObjectItem : TabBase
		{
			private int _id;
			private int _type;
			private int _index;

			public int ID
			{
				get { return _id; }
			}

			public int Type
			{
				get  { return _type; }
			}

			public int Index
			{
				get { return _index; }
			}

			private DrawingImage _icon;
			public DrawingImage Icon
			{
				get 
				{ 
					return _icon; 
				}
				set
				{
					SetProperty(ref _icon, value, "Icon");
				}
			}
			private string _txt = string.Empty;
			public string Text
			{
				get 
				{ 
					return _txt; 
				}
				set
				{
					SetProperty(ref _txt, value, "Text");
				}
			}

			public ArObjectItem(int id, int type, int index)
			{
				_id = id;
				_type = type;
				_index = index;

				// Each known type picks its own icon resource and a label of the resource text
				// followed by the index, so a line with index 3 gets the line text ending in "3";
				// an unknown type leaves Icon null and Text empty.
				switch ((ObjectType)type)
				{
					case ObjectType.AR_OBJECT_TYPE_ARROW:
						{
							Icon = Application.Current.FindResource("ar_list_arrow") as DrawingImage;
							Text = Properties.Resources.IDS_SOS_AR_LIST_TXT_ARROW + _index;
						}
						break;
					case ObjectType.AR_OBJECT_TYPE_LINE:
						{
							Icon = Application.Current.FindResource("ar_list_line") as DrawingImage;
							Text = Properties.Resources.IDS_SOS_AR_LIST_TXT_LINE + _index;
						}
						break;
					case ObjectType.AR_OBJECT_TYPE_ELLIPSE:
						{
							Icon = Application.Current.FindResource("ar_list_ellipse") as DrawingImage;
							Text = Properties.Resources.IDS_SOS_AR_LIST_TXT_ELLIPSE + _index;
						}
						break;
					case ObjectType.AR_OBJECT_TYPE_TEXT:
						{
							Icon = Application.Current.FindResource("ar_list_text") as DrawingImage;
							Text = Properties.Resources.IDS_SOS_AR_LIST_TXT_TEXT + _index;
						}
						break;
					default:
						break;
				}
			}
		}

		private void ArObjects_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			bool Empty = (_DataContext.ArObjects.Count == 0);
			ArListView.Visibility = Empty ? Visibility.Collapsed : Visibility.Visible;
			ArListEmpty.Visibility = Empty ? Visibility.Visible : Visibility.Collapsed;
			btnEraseAll.IsEnabled = !Empty;
		}

		private void ArListView_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			ArObjectItem arObjectItem = ArListView.SelectedItem as ArObjectItem;
			int index = ArListView.Items.IndexOf(arObjectItem);

			// IndexOf gives -1 for an item not in the list, such as no selection; the command runs
			// only when this index differs from the tab's stored one.
			if (_DataContext.ArObjectSelectedIndex != index)
			{
				_DataContext.CommandAction.Execute("ARSelectObject");
			}
		}

		private void EraseSelected_Click(object sender, RoutedEventArgs args)
		{
			ArObjectItem arObjectItem = (sender as IconButton).DataContext as ArObjectItem;
			// The index is set before the command so the erase command acts on this entry, and the
			// entry is then removed from the list.
			_DataContext.ArObjectSelectedIndex = ArListView.Items.IndexOf(arObjectItem);
			_DataContext.CommandAction.Execute("AREraseSelected");
			_DataContext.ArObjects.Remove(arObjectItem);
		}
	}
}
