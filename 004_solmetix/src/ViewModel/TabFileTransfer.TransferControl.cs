using solmetix.Flows;
using solmetix.Log;

namespace solmetix.ViewModel
{
    /// <summary>
    /// The answers of the file-transfer message boxes (overwrite, cancel) that the session task
    /// passes on.
    /// </summary>
    public partial class TabFileTransfer
    {
        /// <summary>
        /// The user has said an existing file may be overwritten.
        /// </summary>
        private bool _overwriteConfirmed = false;

        /// <summary>
        /// Set while a transfer runs, so no new drag starts.
        /// </summary>
        public bool CannotDrag { get; set; } = false;

        public void IndicateFileOverWritten()
        {
            _overwriteConfirmed = true;
        }

        public void ClearFileOverwriteFlagWhenFileOverwriteModalClose()
        {
            _overwriteConfirmed = false;
        }

        public void StartTransfer()
        {
            CLogger.LOG_INFO(ModuleName, "start transfer (overwrite:{0})", _overwriteConfirmed);
            _fileTransferHelper?.StartProcessing();
        }

        /// <summary>
        /// Skips what the remote side can't take (folders over RDP) and goes on.
        /// </summary>
        public void SkipDirAndGoNext() => StartTransfer();

        public void StopTransferWhenFileOverwriteModalClose()
        {
            ClearFileOverwriteFlagWhenFileOverwriteModalClose();
            SendCancel(FtCtrlMessage.AbortReason.Canceled);
        }

        public void SendCancel(FtCtrlMessage.AbortReason reason)
        {
            CLogger.LOG_INFO(ModuleName, "cancel transfer ({0})", reason);
            _fileTransferHelper?.Abort();
            CannotDrag = false;
        }

        public void CancelTransferByConnectionBroken() => SendCancel(FtCtrlMessage.AbortReason.Closed);
    }
}
