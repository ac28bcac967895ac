/*
 * Holds the computer list tab's shared enums and constants, two WPF group descriptions that can
 * place one device in several schedule groups, and a read-only IList that serves a list of
 * StreamerDetails to an items control. SetSource must run first: it clears the private caches,
 * stores the source list and takes that list's default collection view. After that, the indexer,
 * Count, enumeration and every lookup read the list directly. Lookups and removals scan linearly
 * while holding SyncRoot. RealCount keeps the value RecountRealItems last computed, lowered only
 * by RemoveStreamer.
 */
using ChromeTabs;
using CommunityToolkit.Mvvm.Input;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Web.WebView2.Core;
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime;
using System.Security.Policy;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Forms;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using solmetix;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;
using solmetix.ViewModel;
using Point = System.Windows.Point;
using Task = System.Threading.Tasks.Task;
using Timer = System.Threading.Timer;
using ToolTip = System.Windows.Controls.ToolTip;

namespace solmetix.ViewModel
{
	public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
	{
		public enum FilterType
		{
			Name,
			Status,
			AllFields,
			GroupName,
			ComputerName,
			DeviceName,
			LogginUser,
			Notes,
			IP,
			Favorites,
			StreamerVersion
		}

		public enum FieldIndex
		{
			Group,
			ComputerName,
			DeviceName,
			LogginUser,
			Notes,
			IP,
			StreamerVersion
		}

		public partial class GroupCacheData
		{
			public enum CacheField
			{
				ItemCount,
				NameColumnWidth
			}

			/// <summary>
			/// Set to Environment.TickCount when the entry is created, in milliseconds since system
			/// start; this value wraps to negative after about 24.9 days.
			/// </summary>
			public int TickVolatile { get; set; } = Environment.TickCount;

			public int ItemCount { get; set; }

			public int NameColumnWidth { get; set; }
		}

		public enum LayoutType { Normal, WithoutSos }

		public enum SidePaneTarget { ViewSettings, GearSettings }

		/// <summary>
		/// Separates the fields of a page command.
		/// </summary>
		public const string CmdSeparator = "``";

		// Page commands the home task builds by name.
		public const string LaunchSession = "LaunchSession";
		public const string ClearOsc = "ClearOsc";

		/// <summary>
		/// The streamer actions of the gear menu, numbered as the restart modes of the cloud API
		/// (ApiSrcActionRestartSrs.RestartMode).
		/// </summary>
		public enum SRC_ACTION_ID
		{
			/// <summary>
			/// Values start at 1, so the enum's default value 0 names no action.
			/// </summary>
			ACTION_ID_SRS_RESTART = 1,
			ACTION_ID_WAKE_NORMAL_REBOOT = 2,
			ACTION_ID_WAKE_SAFEMODE_REBOOT = 3,
		}

		/// <summary>
		/// Members above the aliases take values 0 to 13 by position (Name 0, DeviceName 1, up to
		/// GroupCustomPriority 13). Inserting a member shifts every later value, including
		/// LastVisitAt, which is 14.
		/// </summary>
		public enum SortingColumnIndex
		{
			Name,
			DeviceName,
			Group,
			LoggedInUser,
			Notes,
			WANIP,
			LANIP,
			StreamerVersion,
			Favorites,
			OS,
			Online,
			GroupTree,
			InternalPriority,
			GroupCustomPriority,

			// The names the menus and sort rules also use for these columns.
			ComputerName = DeviceName,
			/// <summary>
			/// Each alias shares its value with a column above, so ComputerName and DeviceName are
			/// both 1. Turning such a value back into text may give either name, so compare by
			/// value, not by name.
			/// </summary>
			DisplayName = LoggedInUser,
			OSType = OS,
			ShowOfflineOnline = Online,
			IsInternalUser = InternalPriority,
			IsCustomGroup = GroupCustomPriority,
			// A column of a later list layout, not shown here.
			LastVisitAt = GroupCustomPriority + 1
		}

		public enum SortingKey
		{
			CustomGroup,
			Group,
			Internal,
			Column1,
			Column2
		}
	}

	/// <summary>
	/// Groups StreamerDetails items by their ScheduleIds. Because the group name it returns is a
	/// list, one item can appear under several groups at once.
	/// </summary>
	public class ScheduleAccessGroupDescription : GroupDescription
	{
		/// <summary>
		/// Optional lookup from a schedule id to (name, flag) pairs; while it is null, each id's
		/// decimal text is the group name.
		/// </summary>
		public Func<int, List<(string, bool)>> GetScheduleNamesById;

		public override object GroupNameFromItem(object item, int level, CultureInfo culture)
		{
			List<string> names = new List<string>();
			if (level == 0) // the top level
			{
				StreamerDetails device = item as StreamerDetails;
				if (device != null)
				{
					// One id may yield no names or several. Any item that is not a
					// StreamerDetails, or any level other than 0, gives an empty list.
					foreach (int id in device.ScheduleIds)
					{
                        if (GetScheduleNamesById == null) {
							names.Add(id.ToString());
						} else {
							foreach (var pair in GetScheduleNamesById(id))
							{
								// The name is the pair's text, then ``@, then 1 or 0 for the flag;
								// for example ("Lab", true) becomes "Lab``@1".
								var name = $"{pair.Item1}{"``@"}{(pair.Item2 ? 1 : 0)}";
								names.Add(name);
							}
						}
					}
				}
			}
			return names;
		}

		public override bool NamesMatch(object groupName, object itemName)
		{
			if (itemName is List<string> itemNames)
			{
				// The cast searches the list with object equality, which still compares strings by
				// value, so a group matches when its name equals any one of the item's names.
				return ((IEnumerable<object>)itemNames).Contains(groupName);
			}
			return base.NamesMatch(groupName, itemName);
		}
	}

	/// <summary>
	/// Builds the same names and matching as ScheduleAccessGroupDescription using its own copy of
	/// the code; the two classes share nothing, so a change to one does not reach the other.
	/// </summary>
	public class CommonGroupDescription : GroupDescription
	{
		public Func<int, List<(string, bool)>> GetScheduleNamesById;

		public override object GroupNameFromItem(object item, int level, CultureInfo culture)
		{
			var names = new List<string>();
			if (level == 0) // the top level
			{
				var device = item as StreamerDetails;
				if (device != null)
				{
					foreach (var id in device.ScheduleIds)
					{
						if (GetScheduleNamesById == null)
						{
							names.Add($"{id}");
						}
						else
						{
							foreach (var pair in GetScheduleNamesById(id))
							{
								var name = $"{pair.Item1}{"``@"}{(pair.Item2 ? 1 : 0)}";
								names.Add(name);
							}
						}
					}
				}
			}
			return names;
		}

		public override bool NamesMatch(object groupName, object itemName)
		{
			if (itemName is List<string> itemNames)
			{
				return ((IEnumerable<object>)itemNames).Contains(groupName);
			}
			return base.NamesMatch(groupName, itemName);
		}
	}

	//
	// VirtualComputerCollection
	//
	// This IList is a wrapper for the real sources (collections).
	// The XAML items control uses this wrapper instead of a real source collection.
	//
	public class VirtualComputerCollection : IList, INotifyCollectionChanged
	{
		public VirtualComputerCollection()
			: base()
		{
		}

		//
		// CollectionChanged event
		//
		// Provided for WPF's List control to update its view port
		//
		//
		public event NotifyCollectionChangedEventHandler CollectionChanged;

		//
		// RealCount
		//
		// Returns the count of just the real items.
		// Not the total number (this.Count) of this virtual list that conatains placeholder items.
		//

		private int _count = 0;

		/// <summary>
		/// Returns _count as stored. It is 0 until RecountRealItems runs, and afterwards only that
		/// method and RemoveStreamer change it, so it can lag behind other edits to the source.
		/// </summary>
		public int RealCount
		{
			get
			{
				return _count;
			}
		}

		private object _lock = new object();

		public int Count
		{
			get
			{
                if (SourceCollection != null) {
                    return SourceCollection.Count;
                }
				return 0;
			}
		}

		public object SyncRoot
		{
			get
			{
				return _lock;
			}
		}

		public bool IsSynchronized
		{
			get
			{
				return false;
			}
		}

		public void CopyTo(Array array, int index)
		{
			lock (SyncRoot)
			{
				// Writes item i to array slot i + index, so the array needs Count free slots from
				// index, or SetValue throws.
				for (int i = 0; i < Count; ++i)
				{
					array.SetValue(this[i], i + index);
				}
			}
		}

		public IEnumerator GetEnumerator()
		{
			// The lock is taken on the first MoveNext and held until the loop ends or the
			// enumerator is disposed. Other threads calling the locked lookups wait for the whole
			// enumeration.
			lock (SyncRoot)
			{
				for (int i = 0; i < Count; ++i)
				{
					yield return this[i];
				}
			}
		}

		/// <summary>
		/// Reads straight from the source list with no bounds check of its own, so a bad index
		/// throws from that list; the result is null only while no source is set.
		/// </summary>
		public object this[int index]
		{
			get
			{
				StreamerDetails sd = null;

                if (SourceCollection != null) {
					sd = SourceCollection[index];
				} else {
					return null;
				}
				return sd;
			}
			set
			{
				throw new NotSupportedException();
			}
		}

		public bool IsReadOnly
		{
			get
			{
				return false;
			}
		}

		public bool IsFixedSize
		{
			get
			{
				return false;
			}
		}

		public int Add(object value)
		{
			throw new NotSupportedException();
		}

		public bool Contains(object value)
		{
			return false;
		}

		public void Clear()
		{
			throw new NotSupportedException();
		}

		public int IndexOf(object value)
		{
			return -1;
		}

		public void Insert(int index, object value)
		{
			throw new NotSupportedException();
		}

		public void Remove(object value)
		{
			throw new NotSupportedException();
		}

		public void RemoveAt(int index)
		{
			throw new NotSupportedException();
		}

		//When a new item has been appended or removed, CollectionChanged event simply ignores it.

		public IList<StreamerDetails> SourceCollection { get; set; }

		/// <summary>
		/// Replaced on every SetSource with the new list's default view, so sorting or filtering
		/// applied to an earlier view does not carry over.
		/// </summary>
		public ICollectionView SourceCollectionView { get; set; }

		public void SetSource(IList<StreamerDetails> source)
		{
			// A null source is ignored; the previous source, view and cache stay in place.
			if (source != null)
			{
				// Clearing first means no cached entry of the old list survives under an index of
				// the new one.
				ClearCache();
				this.SourceCollection = source;
				SourceCollectionView = CollectionViewSource.GetDefaultView(SourceCollection);
			}
		}

		//
		// Real count
		//
		//

		public int RecountRealItems()
		{
			int count = 0;

			// Needs a source to be set, or the loop throws. Example: 10 entries of which 3 are
			// placeholders gives 7.
			foreach (var sd in SourceCollection)
			{
				if (!sd.IsPlaceholder) count++;
			}
			_count = count;
			return _count;
		}

		//
		// cache
		//
		//
		private int _lastIndex = -1; //last index for best hit rate
		private readonly int _maxCacheSize = 50;// max num of cache

		private void AddToCache(int index, StreamerDetails sd)
		{
			_cache[index] = sd;
			if (_cache.Count > _maxCacheSize) 
			{
				
				if (_lastIndex < _cache.Count)//min cache index
				{
					lock (SyncRoot)
						_cache.Remove(_lastIndex);
				}
			}
			
			_lastIndex = index;
		}

		public void ClearCache()
		{
			lock (SyncRoot)
			{
				_cache.Clear();
				_mru.Clear();
			}
		}

		private Dictionary<int, StreamerDetails> _cache = new Dictionary<int, StreamerDetails>();
		private LinkedList<int> _mru = new LinkedList<int>();

		//
		// Stream info methods
		//
		// They just return one or more references of the items of the source collection
		// if their conditions match the items.
		//
		// FindStreamers method is provided as a common function in a open scope.
		//
		private StreamerDetails GetServer(string uuid)
		{
			// Linear scan for the first entry whose UUID equals uuid; returns null when none
			// matches or no source is set.
			var ret = (StreamerDetails)null;

			lock (SyncRoot)
			{
				for (int i = 0; i < Count; ++i)
				{
					var sd = this[i] as StreamerDetails;
					if (sd != null && sd.UUID == uuid)
					{
						ret = sd;
						break;
					}
				}
			}
			return ret;
		}

		private IEnumerable<StreamerDetails> GetServerByRdsId(string uuid)
		{
			// Collects every RDS pool entry with that UUID, where GetServer stops at the first
			// match; returns an empty list when nothing matches.
			var sds = new List<StreamerDetails>();

			lock (SyncRoot)
			{
				for (int i = 0; i < Count; ++i)
				{
					var sd = this[i] as StreamerDetails;
					if (sd != null && sd.IsRdsPool && sd.UUID == uuid)
					{
						sds.Add(sd);
					}
				}
			}
			return sds;
		}

		private IEnumerable<StreamerDetails> GetServerByScheduleId(int id)
		{
			var ret = new List<StreamerDetails>();

			lock (SyncRoot)
			{
				for (int i = 0; i < Count; ++i)
				{
					var sd = this[i] as StreamerDetails;
					if (sd != null && sd.ScheduleIds.Contains(id))
					{
						ret.Add(sd);
					}
				}
			}
			return ret;
		}

		private IEnumerable<StreamerDetails> GetServerByTagId(int id)
		{
			var serverLists = new List<StreamerDetails>();

			lock (SyncRoot)
			{
				for (int i = 0; i < Count; ++i)
				{
					var sd = this[i] as StreamerDetails;
					// Only the low 32 bits of GroupId are compared, so a GroupId of 0x100000005
					// matches id 5.
					if (sd != null && (int)(sd.GroupId & 0xFFFFFFFF) == id)
					{
						serverLists.Add(sd);
					}
				}
			}
			return serverLists;
		}

		public IEnumerable<StreamerDetails> GetStreamerInfo(object id, ClientData.TypeOfUniqueID type)
		{
			var ret = new List<StreamerDetails>();

			// Enum.GetValues lists members in ascending order of value, and the loop stops for
			// good at NotSpecified. Only kinds ordered before it are searched, and each only when
			// all of its bits are set in type.
			foreach (var t in Enum.GetValues(typeof(ClientData.TypeOfUniqueID)))
			{
				if ((ClientData.TypeOfUniqueID)t == ClientData.TypeOfUniqueID.NotSpecified)
				{
					break;
				}
				if ((type & (ClientData.TypeOfUniqueID)t) != (ClientData.TypeOfUniqueID)t)
				{
					continue;
				}
				switch ((ClientData.TypeOfUniqueID)t)
				{
					case ClientData.TypeOfUniqueID.Device:
						var sd = GetServer(id as string);
						if (sd != null)
						{
							ret.Add(sd);
						}
						break;
					case ClientData.TypeOfUniqueID.Rds:
						var ssd = GetServerByRdsId(id as string);
						if (ssd != null)
						{
							ret.AddRange(ssd);
						}
						break;
					case ClientData.TypeOfUniqueID.Schedule:
						// Schedule and Tag ids must be boxed ints, or the unboxing cast throws. A
						// Device or Rds id that is not a string looks up a null UUID.
						var sssd = GetServerByScheduleId((int)id);
						if (sssd != null)
						{
							ret.AddRange(sssd);
						}
						break;
					case ClientData.TypeOfUniqueID.Tag:
						var ssssd = GetServerByTagId((int)id);
						if (ssssd != null)
						{
							ret.AddRange(ssssd);
						}
						break;
					default:
						CLogger.LOG_ERR("vlist", "Unknown ID type({0})", t.ToString());
						break;
				}
				if (ret.Count > 0)
				{
					// A Device or Rds match ends the search with what was found. Schedule and Tag
					// matches keep collecting, so one device can appear twice when both kinds
					// match it.
					if ((ClientData.TypeOfUniqueID)t == ClientData.TypeOfUniqueID.Device ||
						(ClientData.TypeOfUniqueID)t == ClientData.TypeOfUniqueID.Rds)
					{
						break;
					}
				}
			}
			return ret;
		}

		//'takeFirstOne' can help its callers minimize the scanning workload of the source collection.
		//They can control the number of its return-objects with this flag. 
		public IEnumerable<StreamerDetails> FindStreamers(Predicate<StreamerDetails> predicate, bool takeFirstOne = true)
		{
			var ret = new List<StreamerDetails>();

			lock (SyncRoot)
			{
				// A null predicate gives an empty list. With takeFirstOne true, the list holds at
				// most the first match in source order.
				if (predicate != null)
					for (int i = 0; i < Count; ++i)
					{
						var sd = this[i] as StreamerDetails;
						if (sd != null && predicate(sd))
						{
							ret.Add(sd);
							if (takeFirstOne)
								break;
						}
					}
			}
			return ret;
		}

		public int RemoveStreamer(string uuid)
		{
			int count = 0;

			if (Count > 0)
			{
				lock (SyncRoot)
				{
					// Walks backwards so RemoveAt never shifts entries still to be visited. Every
					// entry with that UUID is removed, placeholders included, and _count drops by
					// the number removed.
					for (int i = Count - 1; i >= 0; --i)
					{
						if (SourceCollection[i].UUID == uuid)
						{
							SourceCollection.RemoveAt(i);
							count++;
						}
					}
					_count -= count;
				}
			}
			return count;
		}

		public int RemoveStreamer(StreamerDetails sd)
		{
			int count = 0;

			lock (SyncRoot)
			{
				// Removes only the first occurrence of sd, so the result is 0 or 1; a source must
				// be set.
				if (SourceCollection.Remove(sd)) //maybe Remove() takes too long time if the list has too many items
					count++;
				_count -= count;
			}
			return count;
		}

	}
}
