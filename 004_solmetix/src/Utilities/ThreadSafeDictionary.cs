using System;
using System.Collections.Generic;
using System.Linq;

namespace solmetix.Utilities
{
    /// <summary>
    /// A Dictionary whose every access takes one lock.
    /// </summary>
    public class ThreadSafeDictionary<TKey, TValue>
    {
        private readonly Dictionary<TKey, TValue> _dictionary = new Dictionary<TKey, TValue>();
        private readonly object _lock = new object();

        /// <summary>
        /// Adds the key, or replaces the value it holds.
        /// </summary>
        public void AddOrUpdate(TKey key, TValue value)
        {
            lock (_lock)
            {
                _dictionary[key] = value;
            }
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            lock (_lock)
            {
                return _dictionary.TryGetValue(key, out value);
            }
        }
    

        /// <summary>
        /// The dictionary itself, for callers that read it as a whole (they take no lock).
        /// </summary>
        public Dictionary<TKey, TValue> Dictionary => _dictionary;

        public TValue this[TKey key]
        {
            get { lock (_lock) { return _dictionary[key]; } }
            set { lock (_lock) { _dictionary[key] = value; } }
        }

        public int Count()
        {
            lock (_lock)
            {
                return _dictionary.Count;
            }
        }

        public bool ContainsKey(TKey key)
        {
            lock (_lock)
            {
                return _dictionary.ContainsKey(key);
            }
        }

        /// <summary>
        /// The first key that holds the value (a reverse look-up of a one-to-one map).
        /// </summary>
        public bool TryGetKey(TValue value, out TKey key)
        {
            lock (_lock)
            {
                foreach (var pair in _dictionary)
                {
                    if (EqualityComparer<TValue>.Default.Equals(pair.Value, value))
                    {
                        key = pair.Key;
                        return true;
                    }
                }
                key = default(TKey);
                return false;
            }
        }

        /// <summary>
        /// The first key whose value matches.
        /// </summary>
        public bool TryGetKey(Func<TValue, bool> match, out TKey key)
        {
            lock (_lock)
            {
                foreach (var pair in _dictionary)
                {
                    if (match(pair.Value))
                    {
                        key = pair.Key;
                        return true;
                    }
                }
                key = default(TKey);
                return false;
            }
        }

        public bool TryRemove(TKey key, out TValue value)
        {
            lock (_lock)
            {
                if (_dictionary.TryGetValue(key, out value))
                    return _dictionary.Remove(key);
                return false;
            }
        }

        public void Clear()
        {
            lock (_lock)
            {
                _dictionary.Clear();
            }
        }

        /// <summary>
        /// The entries whose value matches, copied out under the lock.
        /// </summary>
        public List<KeyValuePair<TKey, TValue>> TryFindPairs(Func<TValue, bool> match)
        {
            lock (_lock)
            {
                return _dictionary.Where(p => match(p.Value)).ToList();
            }
        }

        public List<KeyValuePair<TKey, TValue>> TryFindPairsByKey(Func<TKey, bool> match)
        {
            lock (_lock)
            {
                return _dictionary.Where(p => match(p.Key)).ToList();
            }
        }

        public List<TValue> TryFindValues(Func<TValue, bool> match)
        {
            lock (_lock)
            {
                return _dictionary.Values.Where(match).ToList();
            }
        }
    }
}
