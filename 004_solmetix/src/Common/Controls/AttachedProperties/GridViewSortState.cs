/*
 * Stores a sort direction on each GridViewColumn as an attached dependency property, which is read
 * and written through the static Get and Set accessors below.
 */
using System.Windows;
using System.Windows.Controls;

namespace common.Controls.AttachedProperties
{
    public static class GridViewSortState
    {
        /// <summary>
        /// The default is GridViewSortDirection.None, and the AffectsRender option requests a new
        /// render pass whenever the value changes.
        /// </summary>
        public static readonly DependencyProperty SortDirectionProperty = DependencyProperty.RegisterAttached("SortDirection",
                                                    typeof(GridViewSortDirection),
                                                    typeof(GridViewSortState),
                                                    new FrameworkPropertyMetadata(GridViewSortDirection.None,
                                                                                  FrameworkPropertyMetadataOptions.AffectsRender));

        public static void SetSortDirection(GridViewColumn column, GridViewSortDirection value)
        {
            column.SetValue(SortDirectionProperty, value);
        }

        public static GridViewSortDirection GetSortDirection(GridViewColumn column)
        {
            return (GridViewSortDirection)column.GetValue(SortDirectionProperty);
        }
    }
}
