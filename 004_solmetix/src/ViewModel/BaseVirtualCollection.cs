/*
 * Presents a typed source list to WPF as a non-generic, read-only IList that can raise
 * collection-change events. Reads go straight through to SourceCollection: Count and the indexer
 * return zero and null while no source is set, and every mutating IList member throws
 * NotSupportedException. SetSource swaps in a new list, clears the index cache and takes the
 * list's default collection view. RealCount reports a protected counter that is kept apart from
 * Count.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;

namespace solmetix.ViewModel
{
    /// <summary>
    /// A indexed collection with virtual capability.
    /// </summary>
    public class BaseVirtualCollection<T> : IList, INotifyCollectionChanged where T : ObservableObject
    {
        /// <summary>
        /// Separate from Count, which always reflects the current source list's size.
        /// </summary>
        protected int _count;
        private readonly object _lock = new object();
        private readonly Dictionary<int, T> _cache = new Dictionary<int, T>();
        private readonly LinkedList<int> _mru = new LinkedList<int>();
        private int _lastIndex = -1;

        private readonly int _maxCacheSize = 50;

        public BaseVirtualCollection()
        {
            
        }

        public event NotifyCollectionChangedEventHandler CollectionChanged;

        public int RealCount => _count;

        public int Count => SourceCollection?.Count ?? 0;

        /// <summary>
        /// One lock object shared by CopyTo, GetEnumerator, ClearCache and FindItems.
        /// </summary>
        public object SyncRoot => _lock;

        public bool IsSynchronized => false;

        public void CopyTo(Array array, int index)
        {
            // Items are copied in order starting at the given array index, so the array needs room
            // for Count elements from that position.
            lock (this.SyncRoot)
            {
                for (int i = 0; i < this.Count; i++)
                    array.SetValue(this[i], i + index);
            }
        }

        public IEnumerator GetEnumerator()
        {
            // Because this is an iterator, the lock is taken on the first MoveNext and held until
            // enumeration ends or the enumerator is disposed.
            lock (this.SyncRoot)
            {
                for (int i = 0; i < this.Count; i++)
                    yield return this[i];
            }
        }

        public object this[int index]
        {
            get
            {
                if (SourceCollection != null)
                {
                    return SourceCollection[index];
                }
                return null;
            }
            set => throw new NotSupportedException();
        }

        public bool IsReadOnly => false;

        public bool IsFixedSize => false;

        public int Add(object value) => throw new NotSupportedException();

        /// <summary>
        /// Contains and IndexOf report no match for any value, so lookups by item never find
        /// anything in this list.
        /// </summary>
        public bool Contains(object value) => false;

        public void Clear() => throw new NotSupportedException();

        public int IndexOf(object value) => -1;

        public void Insert(int index, object value) => throw new NotSupportedException();

        public void Remove(object value) => throw new NotSupportedException();

        public void RemoveAt(int index) => throw new NotSupportedException();

        public IList<T> SourceCollection { get; set; }

        public ICollectionView SourceCollectionView { get; set; }

        public void SetSource(IList<T> source)
        {
            // A null source is ignored, leaving the previous list, view and cache in place.
            if (source != null)
            {
                ClearCache();
                SourceCollection = source;
                SourceCollectionView = CollectionViewSource.GetDefaultView(SourceCollection);
            }
            
        }

        private void AddToCache(int index, T sd)
        {
            _cache[index] = sd;

            if (_cache.Count > _maxCacheSize)
            {
                if (_lastIndex < _cache.Count)
                {
                    lock (SyncRoot)
                    {
                        _cache.Remove(_lastIndex);
                    }
                }
            }

            _lastIndex = index;
        }

        public void ClearCache()
        {
            lock (this.SyncRoot)
            {
                _cache.Clear();
                _mru.Clear();
            }
        }

        public IEnumerable<T> FindItems(Predicate<T> predicate)
        {
            lock (this.SyncRoot)
            {
                if (predicate != null)
                {
                    // Entries that are not T, such as the null the indexer returns without a
                    // source, are skipped. A null predicate yields nothing.
                    for (int i = 0; i < Count; i++)
                    {
                        if (this[i] is T data && predicate(data))
                        {
                            yield return data;
                        }
                    }
                }
            }
        }
    }
}
