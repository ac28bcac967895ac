/*
 * Represents a group row in the streamer list, holding child StreamerDetails and whether the group
 * is expanded. The expand flag lives in StreamerGroupExpandState, keyed by GroupKeyName, as a pair
 * of group id and flag. Reading the flag fills in the default when no entry exists. Changing it
 * sends a save command and tells the parent list to expand or collapse.
 */
using System.Collections.ObjectModel;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    public class StreamerGroup : StreamerDetails
    {
        public ObservableCollection<StreamerDetails> Items { get; set; } = [];

        public StreamerGroup()
        {
            IsGroupItem = true;
        }

        public TabComputerList Parent { get; set; }

        public bool IsExpanded
        {
            get
            {
                bool expanded = true;
                if (StreamerGroupExpandState.ContainsKey(GroupKeyName))
                {
                    var item2 = StreamerGroupExpandState[GroupKeyName];
                    ulong gi = item2.Item1;
                    expanded = item2.Item2;

                    // A stale stored id is replaced by the current GroupId, keeping the stored
                    // flag.
                    if (gi != GroupId)
                        StreamerGroupExpandState[GroupKeyName] = new(GroupId, expanded);
                }
                else
                {
                    // The default is recorded, so later reads and writes take the first branch.
                    expanded = DefaultGroupExpandedState;
                    StreamerGroupExpandState[GroupKeyName] = new(GroupId, expanded);
                }

                return expanded;
            }
            set
            {
                if (StreamerGroupExpandState.ContainsKey(GroupKeyName))
                {
                    var item = StreamerGroupExpandState[GroupKeyName];
                    ulong gi = item.Item1;

                    // Saving and notifying the parent happen only on a real change, but the
                    // property change is raised whenever an entry exists.
                    if (item.Item2 != value)
                    {
                        StreamerGroupExpandState[GroupKeyName] = new(GroupId, value);
                        // Uses the current group id, which the write above also stores.
                        var cmd = $"SaveGroupExpandState``{GroupId}``{(value ? 1 : 0)}";
                        AsyncHelper.RunAsync(() => CommandAction.Execute(cmd));

                        Parent?.ExpandGroup(this, value);
                    }

                    OnPropertyChanged(nameof(IsExpanded));
                } 
                else
                {
                    // Without an entry, only a non-default value is stored; nothing is saved or
                    // raised.
                    if (value != DefaultGroupExpandedState)
                        StreamerGroupExpandState[GroupKeyName] = new(GroupId, value);
                }
            }

        }


        public int ItemCount
        {
            get
            {
                // Hidden children are skipped, so three items with one hidden give "(2)".
                int c = 0;
                foreach (var item in Items)
                    if (!item.HideFromGroup) ++c;

                return c;
            }
        }

        public string ItemCountString => $"({ItemCount})";

        public void AddItem(StreamerDetails sd)
        {
            Items.Add(sd);

            // ItemCount itself is not raised here.
            OnPropertyChanged(nameof(ItemCountString));
        }
    }
}
