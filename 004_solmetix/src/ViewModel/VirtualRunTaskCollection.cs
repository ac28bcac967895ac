/*
 * Recounts the items by enumerating the underlying source and stores the result in the base
 * collection's _count.
 */
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    public class VirtualRunTaskCollection : BaseVirtualCollection<RunTaskViewModel>
    {
        public VirtualRunTaskCollection()
        {
        }

        public int RecountRealItems()
        {
            int count = 0;
            foreach (var obj in this.SourceCollection)
            {
                count++;
            }
            _count = count;
            return _count;
        }
    }
}
