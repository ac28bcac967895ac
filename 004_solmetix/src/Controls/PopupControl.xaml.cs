/*
 * Shows and hides itself through an IInnerPopup view model held as DataContext. Show sets the
 * model's IsShowControl and makes the control visible; Close collapses it and clears the flag.
 * Both do nothing when DataContext is null or is not an IInnerPopup. AssignViewModel clears the
 * flag on the previous model before switching, without touching visibility.
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for PopupControl.xaml
    /// </summary>
    public partial class PopupControl : UserControl, ILogSource
    {
        public FrameworkElement CoverElement
        {
            set; get;
        }

        public PopupControl()
        {
            InitializeComponent();
        }

        ~PopupControl()
        {
        }

        public string ModuleName
        {
            get { return "PopupControl"; }
        }

        public void Show()
        {
            if (this.DataContext == null)
                return;

            IInnerPopup popVm = this.DataContext as IInnerPopup;
            if (popVm == null)
                return;

            popVm.IsShowControl = true;
            this.Visibility = Visibility.Visible;
        }

        public void Close()
        {
            if (this.DataContext == null)
                return;

            IInnerPopup popVm = this.DataContext as IInnerPopup;
            if (popVm == null)
                return;

            this.Visibility = Visibility.Collapsed;
            popVm.IsShowControl = false;
        }

        private void SnapScreenshot()
        {
        }

        public void AssignViewModel(IInnerPopup vm)
        {
            // Only the outgoing model is reset; the incoming vm keeps whatever IsShowControl value
            // it already had.
            IInnerPopup popVm = this.DataContext as IInnerPopup;
            if (popVm != null)
                popVm.IsShowControl = false;

            this.DataContext = vm;
        }
    }
}
