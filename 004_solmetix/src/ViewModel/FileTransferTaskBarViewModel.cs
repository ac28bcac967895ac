using CommunityToolkit.Mvvm.ComponentModel;

namespace solmetix.ViewModel
{
    /// <summary>
    /// The in-session file transfer bar of a remote tab: whether an operation runs, and the text it
    /// shows.
    /// </summary>
    public class FileTransferTaskBarViewModel : ObservableObject
    {
        private bool _isOperationActive = false;
        private string _operationText = string.Empty;

        public bool IsOperationActive
        {
            get { return _isOperationActive; }
            set { SetProperty(ref _isOperationActive, value, nameof(IsOperationActive)); }
        }

        public string OperationText
        {
            get { return _operationText; }
            set { SetProperty(ref _operationText, value, nameof(OperationText)); }
        }

        /// <summary>
        /// Ends the operation the bar shows; the bar keeps the reason given.
        /// </summary>
        public void InactivateCurrentOperation(string reason)
        {
            IsOperationActive = false;
            OperationText = reason;
        }
    }
}
