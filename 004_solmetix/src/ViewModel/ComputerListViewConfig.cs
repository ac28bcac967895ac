/*
 * Holds the computer-list view settings: grouping and compact flags, a view type, a user-name
 * option, and an ordered list of column settings whose order is the display order. AddColumn keeps
 * column ids unique in that list, updating an existing column and by default moving it to the end.
 * CopyFrom replays another config's columns through AddColumn, so the result follows the source's
 * order.
 */
using System.Collections.Generic;

namespace solmetix.ViewModel
{
    public class ColumnConfig
    {
        public int Id { get; set; }
        public double Width { get; set; }
        public bool Visible { get; set; }

        /// <summary>
        /// The parameterless constructor gives column 0 at width 100, visible.
        /// </summary>
        public ColumnConfig()
        {
            Id = 0;
            Width = 100;
            Visible = true;
        }

        public ColumnConfig(int id, double width, bool visible)
        {
            Id = id;
            Width = width;
            Visible = visible;
        }
    }

    public class ComputerListViewConfig
    {
        // Column ids, numbered as TabComputerList.SortingColumnIndex.
        public const int NAME_COLUMN_ID = 0;
        public const int DEVICE_NAME_COLUMN_ID = 1;
        public const int CATEGORY_COLUMN_ID = 2;
        public const int LOGON_USER_COLUMN_ID = 3;
        public const int DESCRIPTION_COLUMN_ID = 4;
        public const int WANIP_COLUMN_ID = 5;
        public const int LANIP_COLUMN_ID = 6;
        public const int STREAMER_VERSION_COLUMN_ID = 7;
        public const int FAVORITE_COLUMN_ID = 8;

        public bool GroupView { get; set; }
        public bool CompactView { get; set; }
        public int ViewType { get; set; }
        public List<ColumnConfig> Columns { get; private set; }
        public bool LogonUserNameOnly { get; set; }

        public ComputerListViewConfig()
        {
            GroupView = true;
            CompactView = false;
            ViewType = 2;
            LogonUserNameOnly = false;

            var def_width = 20d;
            // The default layout in display order is 0, 2, 3, 8, 4, 6, 7, 5. Column 1 is not in
            // the list, and only columns 0, 3, 6 and 7 start visible.
            Columns = new List<ColumnConfig>()
            {
                new ColumnConfig(0, def_width, true),
                new ColumnConfig(2, def_width, false),
                new ColumnConfig(3, def_width, true),
                new ColumnConfig(8, def_width, false),
                new ColumnConfig(4, def_width, false),
                new ColumnConfig(6, def_width, true),
                new ColumnConfig(7, def_width, true),
                new ColumnConfig(5, def_width, false),
            };
        }

        /// <summary>
        /// Produces one line such as View settings:1,0,2,User name only:0/0,20,True/2,20,False,
        /// with each column appended as id, width and visibility.
        /// </summary>
        public string DumpLog()
        {
            string log = string.Format("View settings:{0},{1},{2},User name only:{3}", 
                GroupView ? 1 : 0, CompactView ? 1 : 0, ViewType, LogonUserNameOnly ? 1 : 0);
            foreach(var col in Columns)
            {
                log += string.Format("/{0},{1},{2}", col.Id, col.Width, col.Visible);
            }
            return log;
        }

        /// <summary>
        /// A null source is ignored. With keepOld, columns already present are updated and moved to
        /// the end in the source's order, while columns the source lacks stay in front; without it,
        /// the list is rebuilt from copies of the source columns.
        /// </summary>
        public void CopyFrom(ComputerListViewConfig config, bool keepOld = false)
        {
            if(config == null)
            {
                return;
            }

            GroupView = config.GroupView;
            CompactView = config.CompactView;
            ViewType = config.ViewType;
            LogonUserNameOnly = config.LogonUserNameOnly;

            if (!keepOld)
            {
                this.Columns.Clear();
            }

            foreach (var col in config.Columns)
            {
                this.AddColumn(new ColumnConfig(col.Id, col.Width, col.Visible));
            }
        }

        /// <summary>
        /// Returns the column's position before any move: for an existing id with reinsertIfExists
        /// the column ends up last, but its old index is returned. A new column is appended and its
        /// last index is returned.
        /// </summary>
        public int AddColumn(ColumnConfig config, bool reinsertIfExists = true)
        {
            var index = Columns.FindIndex(o => o.Id == config.Id);
            if (index >= 0)
            {
                Columns[index].Width = config.Width;
                Columns[index].Visible = config.Visible;

                if (reinsertIfExists)
                {
                    var preference = this.Columns[index];
                    Columns.RemoveAt(index);
                    Columns.Add(preference);
                }
            }
            else
            {
                // A new column is stored as the given instance, not as a copy.
                Columns.Add(config);
                index = Columns.Count - 1;
            }

            return index;
        }
    }

}
