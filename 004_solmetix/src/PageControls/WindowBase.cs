/*
 * Pages report property changes through a settable delegate property, so assigning it with =
 * replaces any earlier handler.
 */
using ChromeTabs;
using System.ComponentModel;
using System.Windows.Interop;
using solmetix.Log;
using solmetix.ViewModel;
using System.Windows.Forms;

namespace solmetix.PageControls
{
    public interface IPagePropChange
    {
        OnPropChanged PropChanged { get; set; }
    }

    public delegate void OnPropChanged(solmetix.ViewModel.ITabBase sender, PropertyChangedEventArgs args);
}
