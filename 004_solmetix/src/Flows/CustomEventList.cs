using System;
using System.Collections.ObjectModel;

namespace solmetix.Flows
{
    /// <summary>
    /// A list that tells when its count changes (the open windows that UITask watches).
    /// </summary>
    public class CustomEventList<T> : Collection<T>
    {
        public event EventHandler CountChanged;

        public T Find(Predicate<T> match)
        {
            foreach (T item in this)
            {
                if (match(item))
                    return item;
            }
            return default(T);
        }

        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            CountChanged?.Invoke(this, EventArgs.Empty);
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            CountChanged?.Invoke(this, EventArgs.Empty);
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            CountChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
