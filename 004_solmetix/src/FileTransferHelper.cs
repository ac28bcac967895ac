/*
 * Drives a multi-file transfer between a source and a destination file list as a step machine:
 * compute totals, transfer items one at a time, then finish or abort. SetTransferInfo and the Set*
 * methods supply the lists, file manager, task manager and renderer before StartProcessing or
 * DoProcessingAsync; the awaited task completes with the value TerminateDlg stores. Each file is
 * sent as an FTC task with this object as its listener, and the block callbacks feed shared
 * counters that a polling loop turns into speed, remaining time and file count. Path changes and
 * folder creation go through the file manager, and its responses re-enter through HandleFMMsg,
 * where each accepted one schedules the next DoProcess step.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using solmetix.Common;
using solmetix.Log;
using solmetix.Sessions.FTC;
using solmetix.Sessions.SETTING;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.TabFileTransfer;

public class FileTransferHelper : solmetix.Log.ILogSource, solmetix.Sessions.FTC.IFTCTaskProgressListener
{
	FileListBase _fromFileList;
	FileListBase _toFileList;
	/// <summary>
	/// Counts files whose transfer response has been accepted; it is reset at the calculate step
	/// and shown one ahead in the status line.
	/// </summary>
	uint _filesTransferred;
	uint _filesNeedTransfer;
	uint _dirsNeedTransfer;

	string _destFolder;
	/// <summary>
	/// Holds the last folder the file manager was asked to switch to; it is compared with the next
	/// item's source (download) or destination (upload) to decide whether a path change must come
	/// first.
	/// </summary>
	string _changedPath;

	/// <summary>
	/// When set, a PATHCHG response re-runs DoProcess even if the source list does not accept it.
	/// </summary>
	bool _forcePathChange;

	FileManager _fileManager;
	FTCTaskMgr _ftcTaskManager;
	ProcessStep _inProcessStep;
	IFTCProgressUIRenderer _ftcProgressUIRenderer;

	long _currentFileSize;
	string _currentSrcPath;
	/// <summary>
	/// Holds Environment.TickCount from when the current file task was started; the speed and
	/// remaining-time figures are measured from it.
	/// </summary>
	int _tickCount;
	uint _fileBlockSize;
	uint _fileBlockTotal;
	/// <summary>
	/// Block counters for the current file are written by FTC callbacks and read by the progress
	/// loop on another thread, so every access holds _lockFileBLock.
	/// </summary>
	uint _fileBlockTransferred;

	/// <summary>
	/// Ends the polling loop started by UpdateFTCTransferringInfo.
	/// </summary>
	bool _stopUpdateProgress;
	object _lockFileBLock = new();
	System.Threading.Tasks.TaskCompletionSource<uint> _ftcProcessCompletionSource;
	/// <summary>
	/// Id returned by AddTask for the running file task; it stays empty until the first file
	/// starts.
	/// </summary>
	string _transferringItemId = "";

	TabFileTransfer _ownerTabViewModel;
	/// <summary>
	/// Stays 1 unless a termination passes another value; the finish path passes 1, and the abort
	/// and error paths pass 3.
	/// </summary>
	uint _terminateResult = 1u;
	bool _isDownload = false;

	#region	public methods
	public FileTransferHelper()
	{
	}

	public string ModuleName
	{
		get { return "FTHelper"; }
	}
	//--- IFTCTaskProcessListener implementation begin
	public void OnFTCUpdateBlockInfo(long fileSize, int blockSize, int blocks)
	{
		CLogger.LOG_DEBUG(ModuleName, "***** file size:{0},block size:{1},blocks:{2}", fileSize, blockSize, blocks);

		lock (_lockFileBLock)
		{
			// The new file's block geometry replaces the old one and restarts the transferred
			// count at zero.
			_fileBlockSize = (uint)blockSize;
			_fileBlockTotal = (uint)blocks;
			_fileBlockTransferred = 0;
		}

		UpdateCalculateInfo();
	}

	public void OnFTCUpdateTaskStatus(FTC_TASK_STATUS status, int extInfo)
	{
		CLogger.LOG_DEBUG(ModuleName, "***** file status:{0},ext:{1},complete:{2}", status, extInfo, _ftcProcessCompletionSource.Task.IsCompleted);

		OnFTCStatusUpdate(status, extInfo);
	}

	public void OnFTCAddRecord(bool isUpload, FileStatusType type, string fileName)
	{
		// A download moves data from the remote view's computer to the local one, and an upload
		// goes the other way; status types not listed below add no record.
		string from = _isDownload ? _ownerTabViewModel.RemoteVM.ComputerName : _ownerTabViewModel.LocalVM.ComputerName;
		string to = _isDownload ? _ownerTabViewModel.LocalVM.ComputerName : _ownerTabViewModel.RemoteVM.ComputerName;

		switch (type)
		{
			case FileStatusType.start:
				_ownerTabViewModel.AddFileRecord(FileLogType.info, string.Format(solmetix.Properties.Resources.IDS_STATUS_TRS_START, fileName, from, to));
				break;
			case FileStatusType.complete:
				_ownerTabViewModel.AddFileRecord(FileLogType.info, string.Format(solmetix.Properties.Resources.IDS_STATUS_TRS_COMPLETE, fileName, from, to));
				break;
			case FileStatusType.fail:
				_ownerTabViewModel.AddFileRecord(FileLogType.error, string.Format(solmetix.Properties.Resources.IDS_STATUS_TRS_FAIL, fileName, from, to));
				break;
			case FileStatusType.cancel:
				_ownerTabViewModel.AddFileRecord(FileLogType.info, string.Format(solmetix.Properties.Resources.IDS_STATUS_TRS_CANCEL, fileName, from, to));
				break;
		}
	}


	//--- iftctaskProcessListener implementation end

	/// <summary>
	/// For logic query
	/// </summary>
	public bool IsDownload
	{
		get
		{
			return _isDownload;
		}
	}

	public uint TerminateResult
	{
		get
		{
			return _terminateResult;
		}
	}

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
	/// Start to transfer
	/// </summary>
	public void StartProcessing()
	{
		// A call while a run is still pending does nothing, so a second start cannot reset the
		// step machine mid-transfer.
		if (_ftcProcessCompletionSource == null || _ftcProcessCompletionSource.Task.IsCompleted)
		{
			_ftcProcessCompletionSource = new System.Threading.Tasks.TaskCompletionSource<uint>();
			_inProcessStep = ProcessStep.CalculateInfo;
			DoProcess();
		}
	}

	/// <summary>
	/// Call this function to do transfer asynchronously
	/// </summary>
	/// <returns>The terminate reason of the transfer process</returns>
	public async System.Threading.Tasks.Task<uint> DoProcessingAsync()
	{
		StartProcessing();
		// Completes only when TerminateDlg sets the result.
		return await _ftcProcessCompletionSource.Task;
	}

	/// <summary>
	/// Set files to be transffered
	/// </summary>
	/// <param name="isDownload">Transfer direction</param>
	/// <param name="fromList">Source list</param>
	/// <param name="toList">Destination list</param>
	/// <param name="lstFiles">Files to be transferred</param>
	/// <param name="destPath">destnation path to be placed</param>
	public bool SetTransferInfo(bool isDownload, FileListBase fromList, FileListBase toList,
		List<uint> lstFiles, string destPath)
	{
		if (fromList == null || toList == null)
			return false;

		_isDownload = isDownload;
		_fromFileList = fromList;
		_toFileList = toList;
		_destFolder = destPath;
		// Trailing separators are dropped, e.g. "/data/" becomes "/data" when SlashChar is '/', so
		// later joins with SlashChar produce a single separator.
		_destFolder = _destFolder.TrimEnd(toList.SlashChar);
		// Starts equal to the destination folder, so no path change is requested while upload
		// items target that same folder.
		_changedPath = _destFolder;
		_forcePathChange = false;

		return _fromFileList.CreateTransferList(lstFiles, _destFolder, _toFileList.SlashChar);
	}

	/// <summary>
	/// Response to FM message. It will decode the message and determine next step.
	/// </summary>
	/// <param name="param">Response message to be received from FM</param>
	public bool HandleFMMsg(FileManagerParamBase param)
	{
		// Once aborted, late responses are dropped so that nothing schedules further steps.
		if ((_inProcessStep == ProcessStep.Abort) || (param == null))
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
	#endregion

	#region private methods
	private bool DoProcTransferFMMsg(FileManagerParamBase param)
	{
		bool bUsed = _fromFileList.ProcFilesTransferResponse(param);

		if (bUsed)
		{
			_stopUpdateProgress = true;
			// Stops the polling loop and forces the bar to full: the block total, or 100 when no
			// block info arrived.
			UpdateProgress(_fileBlockTotal > 0 ? _fileBlockTotal : 100);
			_filesTransferred++;

			DoProcess();
		}

		return bUsed;
	}

	private bool DoProcSubListFMMsg(FileManagerParamBase param)
	{
		bool bUsed = _fromFileList.ProcFilesResponseEx(param);
		if (bUsed)
		{
			DoProcess();
		}

		return bUsed;
	}

	private bool DoProcNewFolderFMMsg(FileManagerParamBase param)
	{
		bool bUsed = _fromFileList.ProcCreateNewFolder(ref param);

		// The pending folder path is cleared whether or not the response was accepted.
		_fromFileList.SetDestCreateFolderPath(null, null, null);
		if (bUsed)
		{
			DoProcess();
		}

		return bUsed;
	}

	private bool DoProcPathChgFMMsg(FileManagerParamBase param)
	{
		bool bUsed = _fromFileList.ProcPathChg(param, _isDownload);

		// An accepted response continues the process; _forcePathChange also continues it once when
		// ProcTransferFiles requested the change itself.
		if (bUsed || _forcePathChange)
		{
			_forcePathChange = false;
			DoProcess();
		}

		return bUsed;
	}

	private void DoProcess()
	{
		// Each call runs one step on the thread pool after 200 ms. A step that waits on a file
		// manager response or an FTC callback returns its current step, and the matching handler
		// calls DoProcess again later.
		System.Threading.Tasks.Task.Run(async () =>
		{
			await System.Threading.Tasks.Task.Delay(200);

			ProcessStep nextStep = ProcessStep.None;
			switch (_inProcessStep)
			{
				case ProcessStep.CalculateInfo:
					nextStep = ProcCalculateAllListInfo();
					break;

				case ProcessStep.FileTransfer:
					nextStep = ProcTransferFiles();
					break;

				case ProcessStep.Finished:
					ProcTransFinished();
					break;
			}

			// Advances only when the returned step compares greater than the current one; a
			// repeated step leaves the next move to the message handlers, and an Abort set in the
			// meantime terminates with 3.
			if (_inProcessStep > 0 && nextStep > _inProcessStep)
			{
				// proceed to next step
				_inProcessStep = nextStep;
				DoProcess();
			}
			else
			{
				if (_inProcessStep == ProcessStep.Abort)
				{
					TerminateDlg(3u);
				}
			}
		});
	}

	private void Exit()
	{
		_stopUpdateProgress = true;
		_ftcTaskManager?.StopTask(_transferringItemId);
	}

	/// <summary>
	/// Retrieves all files/folders to get needed information
	/// </summary>
	/// <returns>Next process step</returns>
	private ProcessStep ProcCalculateAllListInfo()
	{
		if (_fromFileList == null)
		{
			return ProcessStep.ObjErr;
		}

		_filesTransferred = 0;

		CLogger.LOG_DEBUG(ModuleName, "[ProcCalculateAllListInfo]...");
		// When the sub-list load returns false, the step stays CalculateInfo; a FILES response
		// accepted by DoProcSubListFMMsg calls DoProcess again to retry.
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
	/// Send next file transfer request to FM to get process to run
	/// </summary>
	/// <returns>Next process step</returns>
	private ProcessStep ProcTransferFiles()
	{
		if (_fromFileList == null)
			return ProcessStep.ObjErr;

		string baseFolder = "";
		string subFolder = "";
		string src = "";
		string destBaseFolder = "";
		string destSubFolder = "";
		string dest = "";
		FileListFileInfo label = new FileListFileInfo(false);
		uint idx = 0;
		FileTransferStatus trsState = FileTransferStatus.None;

		// Returns false when no item remains, which ends the FileTransfer step below.
		if (_fromFileList.GetTransFileRequest(ref baseFolder, ref subFolder, ref destBaseFolder,
			ref destSubFolder, ref label, ref idx, ref trsState))
		{
			CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles] BaseFolder:({0}) SubFolder:({1}) Label:({2}) idx:({3}) TrsSt:({4})",
				baseFolder, subFolder, label.Label, idx, trsState);

			if (subFolder.Length > 0)
			{
				// Joins with the source side's separator, e.g. "/home" + '/' + "docs" gives
				// "/home/docs"; an empty sub-folder leaves the base as it is.
				src = string.Format("{0}{1}{2}", baseFolder, _fromFileList.SlashChar, subFolder);
			}
			else
			{
				src = baseFolder;
			}

			if (destSubFolder.Length > 0)
			{
				dest = string.Format("{0}{1}{2}", destBaseFolder, _toFileList.SlashChar, destSubFolder);
			}
			else
			{
				dest = destBaseFolder;
			}

			// A path change must complete before the item is handled. On download the source
			// folder is requested. On upload, the source list is fed a synthetic successful path
			// change to src and the destination folder is requested. The step returns unchanged
			// and the PATHCHG response resumes it.
			if ((_isDownload && _changedPath != src) || (!_isDownload && _changedPath != dest))
			{
				// we need to change path
				if (_isDownload)
				{
					_changedPath = src;
				}
				else
				{
					FileManagerParamPathChg param = new FileManagerParamPathChg(null);
					param.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
					param.Path = src;
					_fromFileList.ProcPathChg(param, true);

					_changedPath = dest;
				}

				CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}]] Chg path 2 : Path({1})", _isDownload, src);
				_forcePathChange = true;
				_fileManager.RequestChangePath(_changedPath);
				return ProcessStep.FileTransfer;
			}


			// Items with this attribute bit set go through folder handling (create, enter or
			// finish); all others are sent as FTC file tasks.
			if ((label.Attribute & 0x00000010) == 0x00000010)
			{
				if (trsState == FileTransferStatus.NewFolderCreating)
				{
					CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}] Create new folder: Path({1}) Label({2})", _isDownload, dest, label.Label);

					string realDest =String.Format("{0}{1}{2}", dest, _toFileList.SlashChar, label.Label);
					UpdateUIInfo(_inProcessStep, (int)trsState, realDest);

					// Remembers the pending folder for the NEWFOLDER response; it is cleared again
					// after that response is processed.
					_fromFileList.SetDestCreateFolderPath(label.Label, dest, src);

					solmetix.Iris.PushInfo info = new solmetix.Iris.PushInfo();
					// All three timestamps default to the entry's modify time. On upload they are
					// replaced by the local directory's real times when that directory exists, and
					// any error there is only logged.
					info.modifyDate.SizeHigh = (uint)label.ModifyTime.dwHighDateTime;
					info.modifyDate.SizeLow = (uint)label.ModifyTime.dwLowDateTime;
					info.accessDate.SizeHigh = (uint)label.ModifyTime.dwHighDateTime;
					info.accessDate.SizeLow = (uint)label.ModifyTime.dwLowDateTime;
					info.createDate.SizeHigh = (uint)label.ModifyTime.dwHighDateTime;
					info.createDate.SizeLow = (uint)label.ModifyTime.dwLowDateTime;

					// If source is on Host
					if (!_isDownload)
					{
						string absolutePath = string.Format("{0}{1}{2}", src, _fromFileList.SlashChar, label.Label);

						try
						{
							if (Directory.Exists(absolutePath))
							{
								System.Runtime.InteropServices.ComTypes.FILETIME time = Time.FromDateTime(Directory.GetCreationTime(absolutePath));
								info.createDate.SizeHigh = (uint)time.dwHighDateTime;
								info.createDate.SizeLow = (uint)time.dwLowDateTime;

								time = Time.FromDateTime(Directory.GetLastAccessTime(absolutePath));
								info.accessDate.SizeHigh = (uint)time.dwHighDateTime;
								info.accessDate.SizeLow = (uint)time.dwLowDateTime;

								time = Time.FromDateTime(Directory.GetLastWriteTime(absolutePath));
								info.modifyDate.SizeHigh = (uint)time.dwHighDateTime;
								info.modifyDate.SizeLow = (uint)time.dwLowDateTime;
							}
						}
						catch (System.Exception ex)
						{
							CLogger.LOG_DEBUG(ModuleName, "New folder creation - {0}", ex.Message);
						}
					}

					_toFileList.CreateFolder(_isDownload ? (byte)FM_COMMAND.CMD_CREATE_FOLDER_DOWNLOAD : (byte)FM_COMMAND.CMD_CREATE_FOLDER_UPLOAD,
						label.Label, dest, info, (System.IO.FileAttributes)label.Attribute);

					// for local side
					if (_isDownload)
					{
						// On download no NEWFOLDER message is awaited: a successful one is built
						// here and processing continues at once. On upload, DoProcNewFolderFMMsg
						// continues the process when the reply arrives.
						FileManagerParamBase param = new solmetix.Sessions.FTC.FileManagerParamNewFolder(null) { FuncResult = ERROR_RESULT.ERROR_SUCCESS };
						_fromFileList.ProcCreateNewFolder(ref param);
						_fromFileList.SetDestCreateFolderPath(null, null, null);
						DoProcess();
					}
				}
				else if (trsState == FileTransferStatus.PathChanging)
				{
					// Entering a sub-folder works differently per direction. Download appends the
					// label to the source path and requests it without a forced continue. Upload
					// feeds the source list the extended source path and requests the extended
					// destination with _forcePathChange set.
					if (_isDownload)
					{
						src += string.Format("{0}{1}", _fromFileList.SlashChar, label.Label);
						_changedPath = src;
						_forcePathChange = false;
					}
					else
					{
						FileManagerParamPathChg param = new FileManagerParamPathChg(null);
						param.FuncResult = ERROR_RESULT.ERROR_SUCCESS;
						param.Path = string.Format("{0}{1}{2}", src, _fromFileList.SlashChar, label.Label);
						_fromFileList.ProcPathChg(param, true);

						dest += string.Format("{0}{1}", _toFileList.SlashChar, label.Label);
						_changedPath = dest;
						_forcePathChange = true;
					}

					CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}] Chg path : Path({1})", _isDownload, _changedPath);
					_fileManager.RequestChangePath(_changedPath);
				}
				else
				if (trsState == FileTransferStatus.Finished)
				{
					// A folder already finished needs no request, so the next item is fetched
					// directly.
					DoProcess();
				}
			}
			else
			{
				// The size and full source path of the current file are kept for the finish event,
				// which reports that path back through HandleFMMsg.
				_currentFileSize = label.FileSize;
				_currentSrcPath = string.Format("{0}{1}{2}", src, _fromFileList.SlashChar, label.Label);
				CLogger.LOG_DEBUG(ModuleName, "[ProcTransferFiles][{0}] File trans : Path({1}) ==> ({2})",
					_isDownload, _currentSrcPath, dest);

				UpdateUIInfo(_inProcessStep, (int)trsState, _currentSrcPath);
				_tickCount = Environment.TickCount;
				FTC_TASK_TYPE ftcType = _isDownload ? FTC_TASK_TYPE.FILE_DOWNLOAD : FTC_TASK_TYPE.FILE_UPLOAD;

				if (_ftcTaskManager != null)
				{
					if (_transferringItemId.Length > 0)
					{
						// Any previous task is stopped before a new one is added, so only one file
						// task is active per helper.
						_ftcTaskManager.StopTask(_transferringItemId);
					}

					// Both paths get a trailing separator before they are handed to AddTask.
					src += _fromFileList.SlashChar;
					dest += _toFileList.SlashChar;

					_transferringItemId = _ftcTaskManager.AddTask(ftcType, label.Label, src, dest, this);

					_stopUpdateProgress = false;
					// Restarts the polling loop for this file; DoProcTransferFMMsg or termination
					// stops it.
					UpdateFTCTransferringInfo();
				}
			}

			// Staying on FileTransfer makes DoProcess wait for the FTC or file manager callback
			// instead of advancing.
			return ProcessStep.FileTransfer;

		}
		else
		{
			// Moves to the step after FileTransfer once no item is left.
			return (ProcessStep)((int)_inProcessStep + 1);
		}
	}

	/// <summary>
	/// Complete the transfer process and close the windows
	/// </summary>
	private void ProcTransFinished()
	{
		// Refreshes the destination view (the local one after a download, the remote one after an
		// upload), then ends the run with result 1.
		string vmKey = _isDownload ? "fvcLocal" : "fvcRemote";
		_ownerTabViewModel?.CommandAction?.Execute($"{vmKey}.FTActionRefresh");
		TerminateDlg(1u);
	}

	private void UpdateCalculateInfo()
	{
		if (_fromFileList == null)
		{
			return;
		}

		// Reads the file and folder totals from the transfer list into the counters used by the
		// renderer and the status line.
		_fromFileList.GetTransListInfo(ref _filesNeedTransfer, ref _dirsNeedTransfer);
		UpdateUIInfo(ProcessStep.CalculateInfo);
	}

	private void UpdateUIInfo(ProcessStep step, int trsState = 0, string path = null)
	{
		switch (step)
		{
			case ProcessStep.CalculateInfo:
				CLogger.LOG_DEBUG(ModuleName, "cal=>f:{0},d:{1},b:{2}",
					_filesNeedTransfer, _dirsNeedTransfer, _fileBlockTotal);
				_ftcProgressUIRenderer?.UpdateTotalItems((int)_filesNeedTransfer, (int)_dirsNeedTransfer, (int)_fileBlockTotal);
				break;
			case ProcessStep.FileTransfer:
				CLogger.LOG_DEBUG(ModuleName, "st:{0},transferred:{1},path:{2},{3}",
					trsState, _filesTransferred, path, _isDownload ? "dl" : "ul");
				_ftcProgressUIRenderer?.UpdateTransferSpeed((FileTransferStatus)trsState, (int)_filesTransferred, path, _isDownload);
				break;
			default:
				return;
		}
	}

	private void TerminateDlg(uint result)
	{
		_stopUpdateProgress = true;
		_terminateResult = result;
		Exit();
		if (_ownerTabViewModel != null)
			_ownerTabViewModel.UICommandExecute(_ownerTabViewModel, "HideFTProgress");
		// Termination can run more than once, e.g. an FTC error followed by an abort. Only the
		// first call completes the task; later calls still stop the task and hide the progress.
		if (!_ftcProcessCompletionSource.Task.IsCompleted)
			_ftcProcessCompletionSource.TrySetResult(_terminateResult);
	}

	private void UpdateFTCTransferringInfo()
	{
		_stopUpdateProgress = false;
		System.Threading.Tasks.Task.Run(async () =>
		{
			// Refreshes the speed and status text every 100 ms until _stopUpdateProgress is set.
			while (!_stopUpdateProgress)
			{
				string tr = "";
				string remain = "";

				PackFTCBlockInfo(ref tr, ref remain);
				string strSpeed = string.Format(solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_SPEED, tr);
				_ftcProgressUIRenderer?.UpdateSpeedMessage(strSpeed);

				// Shows the file in progress, capped at the total: with 0 of 3 done it shows 1 of
				// 3, and with 2 or 3 done it shows 3 of 3.
				string strFilesStatus = string.Format(solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_FILES,
					(_filesTransferred + 1) >= _filesNeedTransfer ? _filesNeedTransfer : _filesTransferred + 1, _filesNeedTransfer);
				string strRemain = string.Format(solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_REMAIN, remain);
				string strMsg = '(' + strFilesStatus + ')' + ' ' + strRemain;
				_ftcProgressUIRenderer?.UpdateStatusMessage(strMsg);
				await System.Threading.Tasks.Task.Delay(100);
			}
		});
	}

	private void PackFTCBlockInfo(ref string tr, ref string remain)
	{
		// Whole seconds since the file started; before the first full second, or with no start
		// recorded, placeholder text is shown.
		uint interval = (uint)((Environment.TickCount - _tickCount) / 1000);

		if (_tickCount != 0 && interval > 0)
		{
			lock (_lockFileBLock)
			{
				// Gives speed in bytes per second, e.g. 100 blocks of 65536 bytes in 4 s is
				// 1,638,400. With 300 blocks in total, the remaining 200 blocks then take 8 s.
				double fSpeed = ((double)((ulong)_fileBlockTransferred * _fileBlockSize) * 1.0f) / interval;
				tr = FileListBase.PackFileSizeStr((ulong)fSpeed, false);

				if (fSpeed > 0)
				{
					interval = (uint)(((ulong)(_fileBlockTotal - _fileBlockTransferred) * (ulong)_fileBlockSize) / fSpeed);
					remain = FileListBase.PackFileRemainTimeStr(interval);
				}
				else
				{
					// the speed is too low to be calculate
					remain = solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_CALCULATE;
				}
			}
		}
		else
		{
			tr = "0 KB";
			remain = solmetix.Properties.Resources.IDS_FILEMGR_TRS_CONTENT_CALCULATE;
		}
	}

	private void UpdateProgress(uint pos)
	{
		_ftcProgressUIRenderer?.UpdateProgress((int)pos);
	}

	#region	--- Event handler functions
	private void OnFTCStatusUpdate(FTC_TASK_STATUS status, int extInfo)
	{
		// ERROR and ABORTED end the run with result 3; FAILED_BLOCK is ignored.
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
				TerminateDlg(3u);
				break;
			case FTC_TASK_STATUS.ABORTED:
				TerminateDlg(3u);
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
			// The counter reset and the bar update happen under the same lock that the progress
			// loop takes.
			_fileBlockTransferred = 0;
			UpdateProgress(0);
		}
	}

	private void HandleEventFTCTaskTransferingUpdate(uint transferredBlock)
	{
		lock (_lockFileBLock)
		{
			// The value from extInfo is the number of blocks done so far; it drives both the bar
			// and the speed estimate.
			_fileBlockTransferred = transferredBlock;
			UpdateProgress(transferredBlock);
		}
	}

	private void HandleEventFTCTaskFinished()
	{
		CLogger.LOG_DEBUG(ModuleName, "FTC transfered block ({0}/{1})", _fileBlockTotal, _fileBlockTotal);
		lock (_lockFileBLock)
		{
			// finish : pack message and call DoProcess
			_fileBlockTransferred = _fileBlockTotal;
			UpdateProgress(_fileBlockTotal);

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

	private void HandleEventFTCTaskError(uint err)
	{
		string error = "";
		string strMsg;

		// Maps the FTC error code to text; TEXT uses the task manager's message and falls back to
		// "INTERNAL ERROR" when that message is empty.
		FTC_ERROR_CODE errType = (FTC_ERROR_CODE)err;
		switch (errType)
		{
			case FTC_ERROR_CODE.MD5_NOT_MATCH:
				error = "DATA ERROR"; break;
			case FTC_ERROR_CODE.TEXT:
				string ftcErr = "";
				if (_ftcTaskManager != null)
				{
					ftcErr = _ftcTaskManager.GetErrorString(_transferringItemId);
				}

				if (ftcErr == "")
				{
					error = "INTERNAL ERROR";
				}
				else
				{
					error = ftcErr;
				}
				break;
			case FTC_ERROR_CODE.UPLOAD_READ_FILE_FAIL:
				error = "Read file error"; break;
			case FTC_ERROR_CODE.INTERNAL_ERROR:
			default:
				error = "INTERNAL ERROR"; break;
		}

		_ftcTaskManager?.StopTask(_transferringItemId);

		// Setting Abort makes HandleFMMsg drop later responses; OnFTCStatusUpdate then terminates
		// the run with 3.
		_inProcessStep = ProcessStep.Abort;
		_stopUpdateProgress = true;
		strMsg = $"Transferring failed! ({error})";
		_ownerTabViewModel.ShowErrorMsg(solmetix.Properties.Resources.IDS_FILEMGR_MSG_ABORT_TITLE, strMsg);
	}

	public void Abort()
	{

		CLogger.LOG_INFO(ModuleName, "User aborted file transfer");
		// The file manager is told to abort before the run is marked aborted and completed with 3.
		_fileManager?.AbortTransfer(_isDownload);
		_stopUpdateProgress = true;
		_inProcessStep = ProcessStep.Abort;
		TerminateDlg(3u);
	}
	#endregion
	#endregion
}
