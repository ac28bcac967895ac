using System;
using System.Collections.Generic;

namespace solmetix
{
    /// <summary>
    /// A list that raises CountChanged when an item is added or removed through it.
    /// </summary>
    public class CustomEventList<T> : List<T>
    {
        public event EventHandler CountChanged;

        public new void Add(T item)
        {
            base.Add(item);
            CountChanged?.Invoke(this, EventArgs.Empty);
        }

        public new bool Remove(T item)
        {
            bool removed = base.Remove(item);
            if (removed)
                CountChanged?.Invoke(this, EventArgs.Empty);
            return removed;
        }
    }
}
