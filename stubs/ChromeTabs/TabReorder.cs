// Stands in for the ChromeTabs WPF library (not served by NuGet): TabReorder, the argument of its
// reorder-tabs command (a tab dragged from one index to another).
namespace ChromeTabs
{
    public class TabReorder
    {
        public TabReorder(int from, int to)
        {
            FromIndex = from;
            ToIndex = to;
        }

        public int FromIndex { get; set; }
        public int ToIndex { get; set; }
    }
}
