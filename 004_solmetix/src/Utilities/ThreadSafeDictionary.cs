using System.Collections.Generic;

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
    }
}
