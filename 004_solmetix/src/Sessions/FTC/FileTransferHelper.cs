using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.TabFileTransfer;

namespace solmetix.Sessions.FTC
{
    public class FileTransferHelper: ILogSource, IFTCTaskProgressListener
    {
        public string ModuleName => "FTHelper";

        private FileListBase _fromFileList;
        private FileListBase _toFileList;
        private uint _filesTransferred;
        private uint _filesNeedTransfer;
        private uint _dirsNeedTransfer;
        private string _destFolder;
        private string _changedPath;
        private bool _forcePathChange;

        private FileManager _fileManager;
        private FTCTaskMgr _ftcTaskManager;

        private ProcessStep _inProcessStep;

        private IFTCProgressUIRenderer _ftcProgressUIRenderer;

        // transfer state
        private long _currentFileSize;
        private string _currentSrcPath;
        private string _transferringItemId = "";
        int _tickCount;
        readonly object _lockFileBLock = new object();
        uint _fileBlockSize;
        uint _fileBlockTotal;
        uint _fileBlockTransferred;
        bool _stopUpdateProgress;

        // completion source
        private TaskCompletionSource<uint> _ftcProcessCompletionSource;

        // result
        private uint _terminateResult = (uint)FTC_TERMINATE_RESULT.SUCCESS;
        private TabFileTransfer _ownerTabViewModel;
        private bool _isDownload;

        /// <summary>
        /// Called by the FTC task before blocks flow. It resets the block count of the current
        /// file. Progress positions and the speed use blockSize and blocks from here.
        /// </summary>
        public void OnFTCUpdateBlockInfo(long fileSize, int blockSize, int blocks)
        {
            CLogger.LOG_DEBUG(ModuleName, "***** file size:{0},block size:{1},blocks:{2}", fileSize, blockSize, blocks);
            lock (_lockFileBLock)
            {
                _fileBlockSize = (uint)blockSize;
                _fileBlockTotal = (uint)blocks;
                _fileBlockTransferred = 0;
            }
            UpdateCalculateInfo();
        }

        /// <summary>
        /// Callback from the FTC task. It can arrive on a thread other than DoProcess.
        /// </summary>
        public void OnFTCUpdateTaskStatus(FTC_TASK_STATUS status, int extInfo)
        {
            CLogger.LOG_DEBUG(ModuleName, "***** file status:{0},ext:{1},complete:{2}", 
                status, extInfo, _ftcProcessCompletionSource.Task.IsCompleted);

            OnFTCStatusUpdate(status, extInfo);
        }

        /// <summary>
        /// The first computer named in the log text is the sending side, the remote for a download.
        /// The second is the receiving side.
        /// </summary>
        public void OnFTCAddRecord(bool isUpload, FileStatusType type, string fileName)
        {
            string dlComputer = _isDownload ? _ownerTabViewModel.RemoteVM.ComputerName : _ownerTabViewModel.LocalVM.ComputerName;
            string ulComputer = _isDownload ? _ownerTabViewModel.LocalVM.ComputerName : _ownerTabViewModel.RemoteVM.ComputerName;

            switch (type)
            {
                case FileStatusType.start: _ownerTabViewModel.AddFileRecord(FileLogType.info, string.Format(Resources.IDS_STATUS_TRS_START, fileName, dlComputer, ulComputer)); break;
                case FileStatusType.complete: _ownerTabViewModel.AddFileRecord(FileLogType.info, string.Format(Resources.IDS_STATUS_TRS_COMPLETE, fileName, dlComputer, ulComputer)); break;
                case FileStatusType.fail: _ownerTabViewModel.AddFileRecord(FileLogType.error, string.Format(Resources.IDS_STATUS_TRS_FAIL, fileName, dlComputer, ulComputer)); break;
                case FileStatusType.cancel: _ownerTabViewModel.AddFileRecord(FileLogType.info, string.Format(Resources.IDS_STATUS_TRS_CANCEL, fileName, dlComputer, ulComputer)); break;
            }
        }

        public bool IsDownload => _isDownload;
        public uint TerminateResult => _terminateResult;

        public void SetOwnerTab(TabFileTransfer tab)
        {
            _ownerTabViewModel = tab;
        }

        public void SetFileManager(FileManager fm)
        {
            _fileManager = fm;
        }

        public void SetTaskManager(FTCTaskMgr ftcTaskMgr)
        {
            _ftcTaskManager = ftcTaskMgr;
        }

        public void SetProgressUIRenderer(IFTCProgressUIRenderer renderer)
        {
            _ftcProgressUIRenderer = renderer;
        }

        /// <summary>
        /// A new run starts only when no run exists or the last one has completed. A second call
        /// during a run does nothing, so an awaiting caller shares the same result.
        /// </summary>
        public void StartProcessing()
        {
            if (_ftcProcessCompletionSource == null || _ftcProcessCompletionSource.Task.IsCompleted)
            {
                _ftcProcessCompletionSource = new TaskCompletionSource<uint>();

                _inProcessStep = ProcessStep.CalculateInfo;

                DoProcess();
            }
        }

        public async Task<uint> DoProcessingAsync()
        {
            StartProcessing();
            uint result = await _ftcProcessCompletionSource.Task;
            return result;
        }

        /// <summary>
        /// Returns false when a list is null, and the other fields are then left unchanged.
        /// Trailing separators are removed from the destination, and that trimmed path is the first
        /// path the helper treats as current. destPath must not be null.
        /// </summary>
        public bool SetTransferInfo(bool isDownload, FileListBase fromList, FileListBase toList, List<uint> lstFiles, string destPath)
        {
            if (fromList == null || toList == null)
                return false;

            _isDownload = isDownload;
            _fromFileList = fromList;
            _toFileList = toList;
            _destFolder = destPath;
            _destFolder = _destFolder.TrimEnd(toList.SlashChar);
            _changedPath = _destFolder;
            _forcePathChange = false;

            return _fromFileList.CreateTransferList(lstFiles, _destFolder, _toFileList.SlashChar);
        }

        /// <summary>
        /// Messages are ignored once aborted. The return value is always false, whatever the
        /// handler returned.
        /// </summary>
        public bool HandleFMMsg(FileManagerParamBase param)
        {
            if (_inProcessStep == ProcessStep.Abort || param == null)
                return false;

            switch (param.Type)
            {
                case FileManagerParamType.DOWNLOAD:
                case FileManagerParamType.UPLOAD:
                    DoProcTransferFMMsg(param);
                    break;
                case FileManagerParamType.FILES:
                    DoProcSubListFMMsg(param);
                    break;
                case FileManagerParamType.NEWFOLDER:
                    DoProcNewFolderFMMsg(param);
                    break;
                case FileManagerParamType.PATHCHG:
                    DoProcPathChgFMMsg(param);
                    break;
            }

            return false;
        }

        /// <summary>
        /// A reply for a file that finished fills the progress bar, counting 100 when the block
        /// total is 0. It also stops the speed loop, counts the file and moves to the next entry.
        /// </summary>
        private bool DoProcTransferFMMsg(FileManagerParamBase param)
        {
            bool isBlockFile = _fromFileList.ProcFilesTransferResponse(param);
            if (isBlockFile)
            {
                _stopUpdateProgress = true;

                UpdateProgress(_fileBlockTotal > 0 ? _fileBlockTotal : 100);
                _filesTransferred++;
                DoProcess();
            }

            return isBlockFile;
        }
        
        private bool DoProcSubListFMMsg(FileManagerParamBase param)
        {
            bool isFileListMsg = _fromFileList.ProcFilesResponseEx(param);
            if (isFileListMsg)
            {
                DoProcess();
            }

            return isFileListMsg;
        }

        private bool DoProcNewFolderFMMsg(FileManagerParamBase param)
        {
            bool isNewFolderMsg = _fromFileList.ProcCreateNewFolder(ref param);
            // The pending create-folder target is cleared whether or not the message matched.
            _fromFileList.SetDestCreateFolderPath(null, null, null);

            if (isNewFolderMsg)
            {
                DoProcess();
            }

            return isNewFolderMsg;
        }

        private bool DoProcPathChgFMMsg(FileManagerParamBase param)
        {
            bool isPathChgMsg = _fromFileList.ProcPathChg(param, _isDownload);
            if (isPathChgMsg || _forcePathChange)
            {
                _forcePathChange = false;
                DoProcess();
            }

            return isPathChgMsg;
        }

        private void DoProcess()
        {
            // Each step runs on a pool thread after a 200 ms delay, so a handler that calls
            // DoProcess returns before the next step starts. Several runs can be queued at the
            // same time, and _inProcessStep is read and written without a lock.
            Task.Run(async () =>
            {
                await Task.Delay(200);

                ProcessStep nextStep = ProcessStep.None;
                switch (_inProcessStep)
                {
                    // calculate all list info
                    case ProcessStep.CalculateInfo:
                        {
                            nextStep = ProcCalculateAllListInfo();
                            break;
                        }
                    // transfer the files
                    case ProcessStep.FileTransfer:
                        {
                            nextStep = ProcTransferFiles();
                            break;
                        }
                    // transfer finished
                    case ProcessStep.Finished:
                        {
                            ProcTransFinished();
                            break;
                        }
                }

                // need a next step, and that step is higher than current step
                if (_inProcessStep > ProcessStep.None && nextStep > _inProcessStep) // ensure always go ahead
                {
                    _inProcessStep = nextStep;
                    DoProcess();
                }
                else if (_inProcessStep == ProcessStep.Abort)
                {
                    TerminateDlg((uint)FTC_TERMINATE_RESULT.ABORTED);
                }
            });
        }

        /// <summary>
        /// Stops the progress loop and the current FTC task. An empty id is passed when no file has
        /// been started.
        /// </summary>
        private void Exit()
        {
            _stopUpdateProgress = true;
            _ftcTaskManager?.StopTask(_transferringItemId);
        }

        private ProcessStep ProcCalculateAllListInfo()
        {
            if (_fromFileList == null)
                return ProcessStep.ObjErr;

            _filesTransferred = 0;
            CLogger.LOG_DEBUG(ModuleName, "[ProcCalculateAllListInfo]...");

            // request all list info
            if (_fromFileList.LoadTransFileSubList(true))
            {
                UpdateCalculateInfo();
                return ProcessStep.FileTransfer;
            }
            else
            {
                return ProcessStep.CalculateInfo;
            }
        }

        /// <summary>
        /// Handles one list entry on each call. Most branches wait for an asynchronous reply, and
        /// that reply calls DoProcess to move on.
        /// </summary>
        private ProcessStep ProcTransferFiles()
        {
            if (_fromFileList == null)
                return ProcessStep.ObjErr;

            string baseF = "", subFolder = "", fullSrcPath = "", destBaseF = "", destSubF = "", fullDestPath = "";
            FileListFileInfo fileItem = new FileListFileInfo(false);
            uint itemIndex = 0;
            FileTransferStatus tranStatus = FileTransferStatus.None;
            if (_fromFileList.GetTransFileRequest(ref baseF, ref subFolder, ref destBaseF, ref destSubF, ref fileItem, ref itemIndex, ref tranStatus))
            {
                CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles] BaseFolder:({0}) SubFolder:({1}) Label:({2}) idx:({3}) TrsSt:({4})",
                    baseF, subFolder, fileItem.Label, itemIndex, tranStatus);

                // get the source path
                if (subFolder.Length > 0)
                {
                    fullSrcPath = $"{baseF}{_fromFileList.SlashChar}{subFolder}";
                }
                else
                {
                    fullSrcPath = baseF;
                }
                // set the dest path
                if (destSubF.Length > 0)
                {
                    fullDestPath = $"{destBaseF}{_toFileList.SlashChar}{destSubF}";
                }
                else
                {
                    fullDestPath = destBaseF;
                }

                // The file manager must first be in the folder that holds this item. For a
                // download this is the remote source folder. For an upload it is the remote
                // destination folder, and the source list is moved to its local folder right away.
                // The step then returns and waits for the PATHCHG reply. _forcePathChange makes
                // that reply resume processing even when ProcPathChg does not claim the message.
                if ((_isDownload && _changedPath != fullSrcPath) || (!_isDownload && _changedPath != fullDestPath))
                {
                    // ignore the parent directory, change the path dircetly
                    if (_isDownload)
                    {
                        _changedPath = fullSrcPath;
                    }
                    else
                    {
                        FileManagerParamPathChg fmParamPathChange = new FileManagerParamPathChg(null);
                        fmParamPathChange.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
                        fmParamPathChange.Path = fullSrcPath;
                        _fromFileList.ProcPathChg(fmParamPathChange, true);

                        _changedPath = fullDestPath;
                    }
                    CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}]] Chg path 2 : Path({1})", _isDownload, fullSrcPath);

                    _forcePathChange = true;
                    _fileManager.RequestChangePath(_changedPath);
                    return ProcessStep.FileTransfer;
                }

                if ((fileItem.Attribute & (int)FileAttributes.Directory) != 0)
                {
                    if (tranStatus == FileTransferStatus.NewFolderCreating)
                    {
                        CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}] Create new folder: Path({1}) Label({2})",
                            _isDownload, fullDestPath, fileItem.Label);

                        string destPath = $"{fullDestPath}{_toFileList.SlashChar}{fileItem.Label}";

                        UpdateUIInfo(_inProcessStep, (int)tranStatus, destPath);

                        _fromFileList.SetDestCreateFolderPath(fileItem.Label, fullDestPath, fullSrcPath);

                        Iris.PushInfo info = new PushInfo();
                        // The folder's modify time is used for all three dates. For an upload, the
                        // real local folder times replace these values when the folder exists.
                        info.modifyDate.SizeHigh = (uint)fileItem.ModifyTime.dwHighDateTime;
                        info.modifyDate.SizeLow = (uint)fileItem.ModifyTime.dwLowDateTime;
                        info.accessDate.SizeHigh = (uint)fileItem.ModifyTime.dwHighDateTime;
                        info.accessDate.SizeLow = (uint)fileItem.ModifyTime.dwLowDateTime;
                        info.createDate.SizeHigh = (uint)fileItem.ModifyTime.dwHighDateTime;
                        info.createDate.SizeLow = (uint)fileItem.ModifyTime.dwLowDateTime;

                        if (!_isDownload)
                        {
                            string folderPath = $"{fullSrcPath}{_fromFileList.SlashChar}{fileItem.Label}";
                            // A failure to read local folder times is only logged. The folder is
                            // still created, using the times from the list entry.
                            try
                            {
                                if (Directory.Exists(folderPath))
                                {
                                    System.Runtime.InteropServices.ComTypes.FILETIME currentTime;

                                    currentTime = Time.FromDateTime(Directory.GetCreationTime(folderPath));
                                    info.createDate.SizeHigh = (uint)currentTime.dwHighDateTime;
                                    info.createDate.SizeLow = (uint)currentTime.dwLowDateTime;

                                    currentTime = Time.FromDateTime(Directory.GetLastAccessTime(folderPath));
                                    info.accessDate.SizeHigh = (uint)currentTime.dwHighDateTime;
                                    info.accessDate.SizeLow = (uint)currentTime.dwLowDateTime;

                                    currentTime = Time.FromDateTime(Directory.GetLastWriteTime(folderPath));
                                    info.modifyDate.SizeHigh = (uint)currentTime.dwHighDateTime;
                                    info.modifyDate.SizeLow = (uint)currentTime.dwLowDateTime;
                                }
                            }
                            catch (Exception e)
                            {
                                CLogger.LOG_DEBUG(ModuleName, "New folder creation - {0}", e.Message);
                            }
                        }
                        // The first argument is 4 for a download and 2 for an upload. The other
                        // values go to CreateFolder unchanged.
                        _toFileList.CreateFolder(_isDownload ? 
                            (byte)4 : 
                            (byte)2, fileItem.Label, fullDestPath, info, (FileAttributes)fileItem.Attribute);


                        // local folder creation should be process here
                        if (_isDownload)
                        {
                            FileManagerParamBase fmParam = new FileManagerParamNewFolder(null)
                            {
                                FuncResult = ERROR_RESULT.ERROR_SUCCESS,
                            };
                            _fromFileList.ProcCreateNewFolder(ref fmParam);
                            _fromFileList.SetDestCreateFolderPath(null, null, null);

                            DoProcess();
                        }
                    }
                    else if (tranStatus == FileTransferStatus.PathChanging)
                    {
                        // For a download, only the remote path changes, so _forcePathChange is
                        // cleared. For an upload, the local source list is moved right away and
                        // the remote destination is changed. The PATHCHG reply must then resume
                        // processing even if the list does not claim it.
                        if (_isDownload)
                        {
                            fullSrcPath += $"{_fromFileList.SlashChar}{fileItem.Label}";
                            _changedPath = fullSrcPath;
                            _forcePathChange = false;
                        }
                        else
                        {
                            FileManagerParamPathChg fmParamPathChange = new FileManagerParamPathChg(null);
                            fmParamPathChange.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
                            fmParamPathChange.Path = $"{fullSrcPath}{_fromFileList.SlashChar}{fileItem.Label}";
                            _fromFileList.ProcPathChg(fmParamPathChange, true);

                            fullDestPath += $"{_toFileList.SlashChar}{fileItem.Label}";
                            _changedPath = fullDestPath;
                            _forcePathChange = true;
                        }

                        CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}] Chg path : Path({1})", _isDownload, _changedPath);
                        _fileManager.RequestChangePath(_changedPath);
                    }
                    else if (tranStatus == FileTransferStatus.Finished)
                    {
                        DoProcess();
                    }
                }
                else
                {
                    _currentFileSize = fileItem.FileSize;
                    _currentSrcPath = $"{fullSrcPath}{_fromFileList.SlashChar}{fileItem.Label}";

                    CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}] File trans : Path({1}) ==> ({2})", _isDownload, _currentSrcPath, fullDestPath);
                    UpdateUIInfo(_inProcessStep, (int)tranStatus, _currentSrcPath);

                    _tickCount = Environment.TickCount;
                    FTC_TASK_TYPE type = _isDownload? FTC_TASK_TYPE.FTC_TASK_DOWNLOAD: FTC_TASK_TYPE.FTC_TASK_UPLOAD;

                    // Any task still listed for the previous file is stopped before the next one
                    // is added. Only one FTC task is active at a time.
                    if (_ftcTaskManager != null)
                    {
                        if (_transferringItemId.Length > 0)
                        {
                            _ftcTaskManager.StopTask(_transferringItemId);
                        }

                        // The task is given folder paths that end in the separator. The file name
                        // is passed on its own.
                        fullSrcPath += _fromFileList.SlashChar;
                        fullDestPath += _toFileList.SlashChar;

                        _transferringItemId = _ftcTaskManager.AddTask(type, fileItem.Label, fullSrcPath, fullDestPath, this);

                        _stopUpdateProgress = false;

                        UpdateFTCTransferringInfo();
                    }
                }
                return ProcessStep.FileTransfer;
            }
            else
            {
                // The transfer list has no more entries. The step after FileTransfer in the enum
                // order is taken as Finished.
                return _inProcessStep + 1; // Finished
            }

        }

        /// <summary>
        /// Refreshes the view on the receiving side so the new items show, then completes with
        /// success.
        /// </summary>
        private void ProcTransFinished()
        {
            string refreshCmd = _isDownload ? "fvcLocal" : "fvcRemote";
            _ownerTabViewModel?.CommandAction?.Execute($"{refreshCmd}.FTActionRefresh");

            TerminateDlg((uint)FTC_TERMINATE_RESULT.SUCCESS);
        }

        private void UpdateCalculateInfo()
        {
            if (_fromFileList == null)
                return;

            _fromFileList.GetTransListInfo(ref _filesNeedTransfer, ref _dirsNeedTransfer);
            UpdateUIInfo(ProcessStep.CalculateInfo);
        }
        private void UpdateUIInfo(ProcessStep step, int trsState = (int)FileTransferStatus.None, string path = null)
        {
            switch (step)
            {
                case ProcessStep.CalculateInfo:
                    CLogger.LOG_DEBUG(ModuleName, "cal=>f:{0},d:{1},b:{2}", _filesNeedTransfer, _dirsNeedTransfer, _fileBlockTotal);
                    _ftcProgressUIRenderer?.UpdateTotalItems((int)_filesNeedTransfer, (int)_dirsNeedTransfer, (int)_fileBlockTotal);
                    break;

                case ProcessStep.FileTransfer:
                    CLogger.LOG_DEBUG(ModuleName, "st:{0},transferred:{1},path:{2},{3}", trsState, _filesTransferred, path, _isDownload ? "dl" : "ul");
                    _ftcProgressUIRenderer?.UpdateTransferSpeed((FileTransferStatus)trsState, (int)_filesTransferred, path, _isDownload);
                    break;
            }
        }

        /// <summary>
        /// Can run more than once, for example after an error followed by an abort. Only the first
        /// result reaches the awaiting task, but the stored result is overwritten each time.
        /// </summary>
        private void TerminateDlg(uint result)
        {
            _stopUpdateProgress = true; ;
            _terminateResult = result;

            this.Exit();

            // hide FTC UI
            _ownerTabViewModel?.UICommandExecute(_ownerTabViewModel, "HideFTProgress");

            if (!_ftcProcessCompletionSource.Task.IsCompleted)
            {
                _ftcProcessCompletionSource.TrySetResult(_terminateResult);
            }
        }

        /// <summary>
        /// Refreshes the speed and status text every 100 ms until _stopUpdateProgress is set. The
        /// "n of total" file count is capped at the total.
        /// </summary>
        private void UpdateFTCTransferringInfo()
        {
            _stopUpdateProgress = false;
            Task.Run(async () =>
            {
                while (!_stopUpdateProgress) // stop this thread
                {
                    string tr = "", remain = "";
                    PackFTCBlockInfo(ref tr, ref remain);

                    // transferring info
                    string transferString = string.Format(Resources.IDS_FILEMGR_TRS_CONTENT_SPEED, tr);
                    _ftcProgressUIRenderer?.UpdateSpeedMessage(transferString);

                    // Shows the file being transferred as transferred + 1, so the first file reads
                    // 1 and not 0.
                    var left = String.Format(Resources.IDS_FILEMGR_TRS_CONTENT_FILES,
                        _filesTransferred + 1 >= _filesNeedTransfer ? _filesNeedTransfer : _filesTransferred + 1,
                        _filesNeedTransfer);
                    var speedMessage = String.Format(Resources.IDS_FILEMGR_TRS_CONTENT_REMAIN, remain);

                    var status = "(" + left + ") " + speedMessage;
                    _ftcProgressUIRenderer?.UpdateStatusMessage(status);

                    await Task.Delay(100);
                }

                return;
            });
        }

        private void PackFTCBlockInfo(ref string tr, ref string remain)
        {
            // Whole seconds since the current file's task was added; in the first second this is
            // 0, which takes the else branch below and avoids a division by zero in the speed.
            uint tickCount = (uint)((Environment.TickCount - _tickCount)/1000); // unit is second
            if (_tickCount != 0 && tickCount > 0)
            {
                lock (_lockFileBLock)
                {
                    // Bytes sent so far divided by elapsed seconds. Example: 50 blocks of 65536
                    // bytes after 8 s gives 409600 bytes per second.
                    double speed = (double)((double)((ulong)_fileBlockTransferred * _fileBlockSize) * 1 / tickCount); // byte per second
                    tr = FileListBase.PackFileSizeStr((ulong)speed); // unit KB/MB/GB
                    if (speed > 0)
                    {
                        // Seconds left are the remaining bytes divided by the current speed.
                        // Example: 150 blocks left of 65536 bytes at 409600 bytes per second gives
                        // 24 s.
                        tickCount = (uint)((ulong)(_fileBlockTotal - _fileBlockTransferred) * (ulong)_fileBlockSize / speed);
                        remain = FileListBase.PackFileRemainTimeStr(((uint)tickCount));
                    }
                    else
                    {
                        remain = Resources.IDS_FILEMGR_TRS_CONTENT_CALCULATE;
                    }
                }
            }
            else
            {
                tr = "0 KB";
                remain = Resources.IDS_FILEMGR_TRS_CONTENT_CALCULATE;
            }

        }

        private void UpdateProgress(uint pos)
        {
            _ftcProgressUIRenderer?.UpdateProgress((int)pos);
        }

        private void OnFTCStatusUpdate(FTC_TASK_STATUS status, int extInfo)
        {
            switch (status)
            {
                case FTC_TASK_STATUS.START:
                    HandleEventFTCTaskStart();
                    break;
                case FTC_TASK_STATUS.TRASNFERING:
                    HandleEventFTCTaskTransferingUpdate((uint)extInfo);
                    break;
                case FTC_TASK_STATUS.FINISHED:
                    HandleEventFTCTaskFinished();
                    break;
                case FTC_TASK_STATUS.ERROR:
                    HandleEventFTCTaskError((uint)extInfo);
                    TerminateDlg((uint)FTC_TERMINATE_RESULT.ABORTED);
                    break;
                case FTC_TASK_STATUS.ABORTED:
                    TerminateDlg((uint)FTC_TERMINATE_RESULT.ABORTED);
                    break;
                case FTC_TASK_STATUS.FAILED_BLOCK:
                    break;
            }
        }
        private void HandleEventFTCTaskStart()
        {
            CLogger.LOG_DEBUG(ModuleName, "FTC start transfer (0/{0})", _fileBlockTotal);
            lock (_lockFileBLock)
            {
                _fileBlockTransferred = 0;
                UpdateProgress(0);
            }
        }

        private void HandleEventFTCTaskTransferingUpdate(uint transferredBlock)
        {
            lock (_lockFileBLock)
            {
                _fileBlockTransferred = transferredBlock;
                UpdateProgress(transferredBlock);
            }
        }

        /// <summary>
        /// The task's finish event is turned into a DOWNLOAD or UPLOAD message. It goes through the
        /// same path as a file manager reply, which counts the file and goes on to the next one.
        /// </summary>
        private void HandleEventFTCTaskFinished()
        {
            CLogger.LOG_DEBUG(ModuleName, "FTC transfered block ({0}/{1})", _fileBlockTotal, _fileBlockTotal);
            lock (_lockFileBLock)
            {
                _fileBlockTransferred = _fileBlockTotal;
                UpdateProgress(_fileBlockTotal);

                // start next transfer
                if (_isDownload)
                {
                    FileManagerParamDownload param = new FileManagerParamDownload(null);
                    param.SrcPath = _currentSrcPath;
                    HandleFMMsg(param);
                }
                else
                {
                    FileManagerParamUpload param = new FileManagerParamUpload(null);
                    param.SourcePath = _currentSrcPath;
                    HandleFMMsg(param);
                }
            }
        }


        /// <summary>
        /// Maps the error code to text and stops the task. The caller then ends the run as aborted.
        /// Setting Abort makes later file manager messages be ignored.
        /// </summary>
        private void HandleEventFTCTaskError(uint err)
        {
            string text = "";
            FTC_ERROR_CODE errCode = (FTC_ERROR_CODE)(Int32)err;
            switch (errCode)
            {
                case FTC_ERROR_CODE.MD5_NOT_MATCH:
                    text = "DATA ERROR";
                    break;
                case FTC_ERROR_CODE.TEXT:
                    string tmp = "";
                    if (_ftcTaskManager != null)
                    {
                        tmp = _ftcTaskManager.GetErrorString(_transferringItemId);
                    }

                    if (tmp == "")
                    {
                        text = "INTERNAL ERROR";
                    }
                    else
                    {
                        text = tmp;
                    }
                    break;
                case FTC_ERROR_CODE.UPLOAD_READ_FILE_FAIL:
                    text = "Read file error";
                    break;
                case FTC_ERROR_CODE.INTERNAL_ERROR:
                default:
                    text = "INTERNAL ERROR";
                    break;
            }

            _ftcTaskManager?.StopTask(_transferringItemId);
            _inProcessStep = ProcessStep.Abort;
            _stopUpdateProgress = true;

            string title = Resources.IDS_FILEMGR_MSG_ABORT_TITLE;
            string message = string.Format("Transferring failed! ({0})", text);
            _ownerTabViewModel.ShowErrorMsg(title, message);
        }

        /// <summary>
        /// The order matters. The file manager is told first, then the step is set to Abort so late
        /// replies are dropped, and then the awaiting task is completed.
        /// </summary>
        public void Abort()
        {
            CLogger.LOG_INFO(ModuleName, "User aborted file transfer");
            _fileManager?.AbortTransfer(_isDownload);
            _stopUpdateProgress = true;
            _inProcessStep = ProcessStep.Abort;

            TerminateDlg((uint)FTC_TERMINATE_RESULT.ABORTED);
        }
    }

    /// <summary>
    /// A sent request kept so that its reply or a duplicate can be matched to it.
    /// </summary>
    public class RequestItem
    {
        public enum PkgType
        {
            CommandMsg,
            DataPacket,
            Undefined,
        }

        public object RequestPackage { get; private set; }
        public PkgType Type { get; private set; }

        public bool HasSent { get; set; }

        public RequestItem(CommandMsg msg)
        {
            Type = PkgType.CommandMsg;
            RequestPackage = msg;
            HasSent = false;
        }

        public RequestItem(SrDataCh.DataPacket msg)
        {
            Type = PkgType.DataPacket;
            RequestPackage = msg;
            HasSent = false;
        }

        /// <summary>
        /// A command reply matches when its type, wparam and lparam equal the request's. pluginID
        /// is not compared.
        /// </summary>
        public bool IsResponseItem(CommandMsg msg)
        {
            CommandMsg reqMsg;
            if (Type != PkgType.CommandMsg || (reqMsg = RequestPackage as CommandMsg) == null)
                return false;

            if (reqMsg.msgType == msg.msgType &&
                        reqMsg.wparam == msg.wparam &&
                        reqMsg.lparam == msg.lparam)
            {
                return true;
            }

            return false;
        }

        public bool IsResponseItem(SrDataCh.DataPacket msg)
        {
            SrDataCh.DataPacket reqPkt;
            if (Type != PkgType.DataPacket || (reqPkt = RequestPackage as SrDataCh.DataPacket) == null)
                return false;

            // The reply's FMT may have bit 0x80 set, and it is masked off before comparing. Only
            // the request's first Header.Length data bytes must match. A request with no data
            // matches on FMT alone.
            bool headerOK = reqPkt.Header.FMT == (msg.Header.FMT & ~(Byte)0x80);
            if (headerOK)
            {
                if (reqPkt.Header.Length > 0)
                {
                    bool contentOK = true;
                    for (int i = 0; i < reqPkt.Header.Length; i++)
                    {
                        if (reqPkt.Data[i] != msg.Data[i])
                        {
                            contentOK = false;
                            break;
                        }
                    }

                    return contentOK;
                }
                else
                {
                    return true;
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Two items repeat only when their kind and key fields match. A data packet with zero
        /// length never counts as a repeat.
        /// </summary>
        public bool IsRepeatItem(RequestItem item)
        {
            if (item.Type != Type)
                return false;

            switch (Type)
            {
                case PkgType.CommandMsg:
                    {
                        CommandMsg msg1 = RequestPackage as CommandMsg;
                        if (msg1 != null)
                        {
                            CommandMsg msg2 = item.RequestPackage as CommandMsg;
                            if (msg2 != null)
                            {
                                if (msg1.msgType == msg2.msgType &&
                                    msg1.pluginID == msg2.pluginID &&
                                    msg1.wparam == msg2.wparam &&
                                    msg1.lparam == msg2.lparam)
                                {
                                    return true;
                                }
                            }
                        }
                    }
                    break;
                case PkgType.DataPacket:
                    {
                        SrDataCh.DataPacket dpkt1 = RequestPackage as SrDataCh.DataPacket;
                        if (dpkt1 != null)
                        {
                            SrDataCh.DataPacket dpkt2 = item.RequestPackage as SrDataCh.DataPacket;
                            if (dpkt2 != null)
                            {
                                bool headerOK = dpkt1.Header.FMT == dpkt2.Header.FMT &&
                                                dpkt1.Header.PluginID == dpkt2.Header.PluginID &&
                                                dpkt1.Header.Length == dpkt2.Header.Length &&
                                                dpkt1.Header.Length > 0;

                                if (headerOK)
                                {
                                    bool contentOK = true;
                                    for (int i = 0; i < dpkt1.Header.Length; i++)
                                    {
                                        if (dpkt1.Data[i] != dpkt2.Data[i])
                                        {
                                            contentOK = false;
                                            break;
                                        }
                                    }

                                    return contentOK;
                                }
                            }
                        }
                    }
                    break;
            }

            return false;
        }

        public bool IsRepeatItem(CommandMsg item)
        {
            RequestItem repeatItem = new RequestItem(item);
            return IsRepeatItem(repeatItem);
        }

        public bool IsRepeatItem(SrDataCh.DataPacket item)
        {
            RequestItem repeatItem = new RequestItem(item);
            return IsRepeatItem(repeatItem);
        }
    }
}
