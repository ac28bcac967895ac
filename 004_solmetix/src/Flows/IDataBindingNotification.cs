/*
 * Callbacks for page data binding, page load and overlay binding on a tab.
 */
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public interface IDataBindingNotification
    {
        void OnPageDataBinding(ITabBase tabBase);
        void OnPageLoaded(ITabBase tabBase);
        void OnOverlayBound(ITabBase tabBase);
    }
}
