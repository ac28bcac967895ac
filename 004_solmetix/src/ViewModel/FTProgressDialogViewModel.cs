/*
 * Keeps the state shown by a file-transfer progress dialog and receives updates through the
 * IFTCProgressUIRenderer methods: totals, percentage, the current file and its direction, and the
 * speed and status texts. Each update method only writes bindable properties, which report their
 * changes through SetProperty. UpdateTotalItems makes the block count the bar's maximum, so
 * progress is measured in blocks. CurrentFileDescription combines the direction and the path, and
 * it is refreshed only through the CurrentFile setter.
 */
using System;
using System.Windows;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix;
using solmetix.Sessions.FTC;
using System.Windows.Controls;
using System.Windows.Threading;
using System.IO.IsolatedStorage;
using System.Xml.Serialization;
using System.Security.Policy;

namespace solmetix.ViewModel
{
    public class FTProgressDialogViewModel : FullPageDialogViewModel, IFTCProgressUIRenderer
    {
        /// <summary>
        /// Why the dialog is being closed (ClosingRequest: its window is closing).
        /// </summary>
        public WindowCloseReason CloseReason { get; set; } = WindowCloseReason.None;

        private string _speedDescription = string.Empty;
        private string _statusDescription = string.Empty;
        /// <summary>
        /// Private block total from UpdateTotalItems; it raises no change itself and is copied into
        /// ProgressMax.
        /// </summary>
        private int TotalBlocks { set; get; }

        public FTProgressDialogViewModel()
        {

        }

        public void UpdateProgress(int percentage)
        {
            // The value is stored as given, with no clamping against ProgressMax.
            ProgressPercentage = percentage;
        }

        public void UpdateTotalItems(int fileCount, int dirCount, int blockCount)
        {
            TotalFiles = fileCount;
            TotalDirs = dirCount;
            TotalBlocks = blockCount;
            // The maximum follows the block count; for example, 0 blocks gives a maximum of 1
            // through the ProgressMax setter.
            ProgressMax = TotalBlocks;
        }

        public void UpdateTransferSpeed(FileTransferStatus ftStatus, int filesTransferred, string path, bool isDownload)
        {
            FileTransferred = filesTransferred;
            // The direction is set first, as the change that CurrentFile raises shows it.
            IsDownload = isDownload;
            CurrentFile = path;
        }

        public void UpdateSpeedMessage(string msg)
        {
            SpeedDescription = msg;
        }

        public void UpdateStatusMessage(string msg)
        {
            StatusDescription = msg;
        }

        /// <summary>
        /// Raises no change of its own; a new direction shows only when CurrentFile's setter
        /// reports CurrentFileDescription.
        /// </summary>
        public bool IsDownload { set; get; }
        /// <summary>
        /// Prefixes the path with the download or upload resource text. For example, when
        /// IsDownload is false, the result is the upload text, a space, and the path.
        /// </summary>
        public string CurrentFileDescription => $"{(IsDownload ? Resources.IDS_FILEMGR_TRS_DOWNLOAD : Resources.IDS_FILEMGR_TRS_UPLOAD)} {CurrentFile}";

        public string SpeedDescription 
        {
            get { return _speedDescription; }
            set {
                SetProperty(ref _speedDescription, value, "SpeedDescription");
            }
        }

        public string StatusDescription
        {
            get { return _statusDescription; }
            set
            {
                SetProperty(ref _statusDescription, value, "StatusDescription");
            }
        }

        public FileTransferStatus FTStatus 
        { 
            get => _ftStatus; 
            set => SetProperty(ref _ftStatus, value); 
        }

        public string CurrentFile 
        { 
            get => _CurrentFile; 
            // Passes CurrentFileDescription as the reported name, so a view bound to the combined
            // text refreshes when the path changes.
            set => SetProperty(ref _CurrentFile, value, nameof(CurrentFileDescription)); 
        }

        public string ProgressSpeed
        {
            // The stored value is a plain string set by callers; the getter wraps it with a label
            // and a KB/s unit each time it is read.
            get { return $"傳輸速度:{_ProgressSpeed} KB/s"; }
            set {
                SetProperty(ref _ProgressSpeed, value, "ProgressSpeed");
            }
        }

        public int ProgressMax
        {
            set {
                // A maximum of zero is replaced by one, so the stored maximum is never zero; a
                // transfer with no blocks gets a maximum of 1.
                if( value == 0 )
                {
                    value = 1;
                }
                SetProperty(ref _progressMax, value, "ProgressMax");
            }
            get { return _progressMax; }
        }
        public int ProgressPercentage
        {
            get { return _ProgressPercentage; }
            set {
                SetProperty(ref _ProgressPercentage, value);
            }
        }

        public int CurrentFileIndex
        {
            get { return _CurrentFileIndex; }
            set { 
                SetProperty(ref _CurrentFileIndex, value, "CurrentFileIndex");
            }
        }

        public int TotalFiles
        {
            get { return _TotalFiles; }
            set { 
                // The change is reported under the name TotalFileDescriptoin, which TotalDirs also
                // uses.
                SetProperty(ref _TotalFiles, value, "TotalFileDescriptoin");
            }
        }

        public int TotalDirs
        {
            get { return _totalDirs; }
            set { 
                SetProperty(ref _totalDirs, value, "TotalFileDescriptoin");
            }
        }

        public int FileTransferred
        {
            get { return _fileTransferred; }
            set
            {
                SetProperty(ref _fileTransferred, value, "FileTransferred");
            }
        }

        FileTransferStatus _ftStatus;
        int _ProgressPercentage = 0;
        int _CurrentFileIndex = 0;
        int _TotalFiles = 0;
        string _CurrentFile = string.Empty;
        string _ProgressSpeed = string.Empty;
        int _totalDirs;
        int _fileTransferred;
        /// <summary>
        /// Starts at 100 until UpdateTotalItems supplies a block count.
        /// </summary>
        int _progressMax = 100;

        private string PackFileSizeStr(ulong sizePerSecond, bool isFolder = false)
        {
            ulong szTotalByteRead = sizePerSecond;
            string szTotalByteReadDescription = "";
            if (szTotalByteRead > (UInt64)0)
            {
                string szByteDescription = "bKMG";
                int idx = 0;
                ulong temp = szTotalByteRead;
                double calcSpeed = szTotalByteRead * 1.0;
                while (temp / 1024 > 0)
                {
                    calcSpeed = temp * 1.0 / 1024.0;
                    temp = temp / 1024;
                    idx++;
                }
                szTotalByteReadDescription = string.Format("{0:f1} {1}{2}", calcSpeed, szByteDescription.Substring(idx, 1), idx == 0 ? ' ' : 'B');
            }
            else if (!isFolder)
            {
                szTotalByteReadDescription = "0 KB";
            }

            return szTotalByteReadDescription;
        }
    }
}
