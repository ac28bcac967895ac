using System;
using System.Windows.Input;

namespace solmetix.Controls
{
    /// <summary>
    /// The view model of an in-window popup (PopupControl, PopupControlEx). SessionWnd hands it the
    /// keys it takes from the hosted session while the popup is shown.
    /// </summary>
    public interface IInnerPopup
    {
        bool IsShowControl { get; set; }

        /// <summary>
        /// Called when a Tab key moves the focus inside the popup.
        /// </summary>
        Action OnFocusMove { get; set; }

        /// <summary>
        /// Raises the key on the focused element of the popup; true when it was taken.
        /// </summary>
        bool RedirectKey(Key key, bool down);
    }
}
