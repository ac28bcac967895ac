/*
 * Holds the bindable state of a warning bar on top of BubbleDialogViewModel: the message text,
 * whether a close button shows, and a link string. Each setter raises PropertyChanged under its
 * own property name through SetProperty.
 */
using CommunityToolkit.Mvvm.ComponentModel;


namespace solmetix.ViewModel
{
    public class WarningBarViewModel : BubbleDialogViewModel
    {
        private string _warningMessage = string.Empty;
        /// <summary>
        /// The close button is shown unless a caller turns it off.
        /// </summary>
        private bool _showCloseButton = true;
        /// <summary>
        /// Starts empty like the message.
        /// </summary>
        private string _messageBoxLink = string.Empty;


        ////////////////////////////////////////////////////////////////////////
        // CONSTRUCTOR
        ////////////////////////////////////////////////////////////////////////

        public WarningBarViewModel() : base() { }

        ////////////////////////////////////////////////////////////////////////
        // PROPERTIES
        ////////////////////////////////////////////////////////////////////////

        public string WarningMessage
        {
            get { return _warningMessage; }
            set { SetProperty(ref _warningMessage, value, nameof(WarningMessage)); }
        }

        public bool ShowCloseButton
        {
            get { return _showCloseButton; }
            set { SetProperty(ref _showCloseButton, value, nameof(ShowCloseButton)); }
        }

        public string MessageBoxLink
        {
            get { return _messageBoxLink; }
            set { SetProperty(ref _messageBoxLink, value, nameof(MessageBoxLink)); }
        }

    }
}
