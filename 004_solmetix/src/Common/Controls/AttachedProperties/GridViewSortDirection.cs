/*
 * Lists the sort states a grid view column can have; None is the zero default.
 */
using System.Windows;
using System.Windows.Controls;

namespace common.Controls.AttachedProperties
{
    #region Sorting attached property

    public enum GridViewSortDirection
    {
        None,
        Ascending,
        Descending
    }
    #endregion
}
