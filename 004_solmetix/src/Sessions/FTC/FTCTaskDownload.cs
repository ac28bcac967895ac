/*
 * Downloads one file block by block through a session listener, using a step machine that Run
 * drives on the task thread while the receive and send-failure callbacks feed replies back into
 * it. ProcSendRequest sends a downloadFile request, and OnDataReceived routes the reply to
 * ProcResponseRequest, which records times, size, block size, the block list and the compression
 * choice. ProcCreateEmptyFile, ProcRequestBlocks and ProcWaitBlockResp then keep up to
 * GetMaxSessionCount block requests in flight. Each downloadBlock reply is MD5-checked,
 * decompressed if needed, and written at blockID times block size under _fileBlockLock. Once every
 * block is valid, DOWNLOAD_FINAL renames the file, applies times and attributes, and sends
 * closeFile; StopTask instead closes or cancels. ProcessStep, _sendRequestCount and the block
 * statuses are shared by the loop and the callbacks, which is why the counter uses Interlocked.
 */
using System;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.IO;
using System.Threading;

using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Sessions.FTC
{
	public class FTCTaskDownload : FTCTaskBase
	{
		//---------
		// members
		//---------

		/// <summary>
		/// retry send request count
		/// </summary>
		private int _stepRetryCount;

		/// <summary>
		/// sending file block request
		/// </summary>
		private int _sendRequestCount;

		/// <summary>
		/// 當收到檔案為壓縮型態時，暫存解壓縮後的檔案資料
		/// 需注意 buffer 大小，否則會發生 crash
		/// </summary>
		private FTCDataCompressBase _decompressor;
		/// <summary>
		/// Receives a copy of each decompressed block so its MD5 can be computed. It is sized by
		/// PrepareDecompressDataBuffer from the block size in the downloadFile reply. A
		/// decompressed block longer than this buffer, or a null buffer, makes Array.Copy throw,
		/// and OnDataReceived's catch turns that into DOWNLOAD_ERROR.
		/// </summary>
		private byte[] _decompressData;



		//--------------------
		// public declaration
		//--------------------
		public FTCTaskDownload(
			IFTCTaskSessionListener sessionListener, IFTCTaskProgressListener progressListener) :
		base(sessionListener, progressListener)
		{
			// initial values
			SetTaskStep(TASK_STEP.DOWNLOAD_SEND_REQUEST);
		}//public Constructor



		//------------------
		// public overrides
		//------------------

		public override string ModuleName
		{
			// Uses the runtime type name, so a derived class logs under its own name.
			get { return GetType().Name; }
		}

		/// <summary>
		/// Deletion runs only when FileID and DestFolder are both non-empty; these are the same
		/// pair that CreateTmpFile and DeleteFile are given elsewhere in this class.
		/// </summary>
		public override void Dispose()
		{
			if (FileID.Length > 0 && DestFolder.Length > 0)
			{
				DeleteFile(FileID, DestFolder);
			}

			// dispose after delete file
			if (_decompressor != null)
			{
				// The decompressor is released after the file deletion and before the base class
				// disposes its own state.
				_decompressor.Dispose();
			}

			//call parent Dispose()
			base.Dispose();
		}//Dispose


		/// <summary>
		/// Handles every reply for this task and ignores replies once the task is stopped or not
		/// running. The JSON header must be valid UTF-8 JSON with string "fileID" and "request"
		/// properties; GetProperty throws when either is missing, and the catch below turns that
		/// into INTERNAL_ERROR.
		/// </summary>
		public override void OnDataReceived(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
		{
			//check if main thread's running
			if (IsRunning() && !IsStopRunning())
			{
				try
				{
					if (jsonData == null)
					{
						throw new Exception("data is null");
					}
					// read json file packet
					string jsonstr = System.Text.Encoding.UTF8.GetString(jsonData);

					CLogger.LOG_DEBUG(ModuleName, "received:{0}", jsonstr);

					using JsonDocument doc = JsonDocument.Parse(jsonstr);
					JsonElement root = doc.RootElement;

					// check good file ID
					JsonElement fidProp = root.GetProperty("fileID");
					if (fidProp.ValueKind != JsonValueKind.String)
					{
						throw new Exception("\"fileID\" not string");
					}

					string respFilID = fidProp.GetString();

					// A reply carrying another fileID is logged and dropped without changing the
					// step.
					if (respFilID != FileID)
					{
						CLogger.LOG_ERR(
							ModuleName,
							"[" + FileName + "] Got different FileID[" + respFilID + "], ignore");
						return;
					}

					JsonElement reqProp = root.GetProperty("request");
					if (reqProp.ValueKind != JsonValueKind.String)
					{
						throw new Exception("\"request\" not string");
					}

					string respRequest = reqProp.GetString();

					if (respRequest == "downloadFile")
					{
						ProcResponseRequest(root);
					}
					else if (respRequest == "downloadBlock")
					{
						// The binary payload is passed along separately from the JSON header, so
						// dataLen and data hold the block bytes and not the header.
						ProcResponseDownloadBlock(root, dataLen, data);
					}
					else if (respRequest == "closeFile" || respRequest == "cancelFile")
					{
					}
					else
					{
						// closeFile and cancelFile replies fall into the empty branch above and
						// are ignored, because ProcCloseFile and ProcCancelFile do not wait for an
						// answer; any other request name is an error.
						CLogger.LOG_ERR(ModuleName, "[" + FileName + "] wrong response type [" + respRequest + "]");
						SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
					}
				}
				catch (Exception ex)
				{
					// Any exception from parsing or from the two handlers (for example
					// DateTime.FromFileTime range errors, Array.Copy or file writes) ends up here
					// as INTERNAL_ERROR.
					CLogger.LOG_ERR(ModuleName, "failed to parse response data, " + ex.Message);
					LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
					SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
				}
			}// if (IsRunning())

		}//OnDataReceived

		/// <summary>
		/// Reacts to sends that the listener reports as failed, and only in two steps. While
		/// waiting for the downloadFile reply, it returns to DOWNLOAD_SEND_REQUEST so Run resends
		/// the request. While blocks are in flight, it frees the block's slot and marks the block
		/// for another try. In every other step it does nothing.
		/// </summary>
		public override void OnDataSentFailed(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
		{
			if (!IsRunning() || IsStopRunning())
			{
				return;
			}

			if (ProcessStep == TASK_STEP.DOWNLOAD_WAIT_REQUEST_RESP)
			{
				// _stepRetryCount is never reset, so the limit covers the whole task: failures one
				// to five raise it to 5 and resend, and the sixth failure sees 5 and moves to
				// DOWNLOAD_ERROR.
				if (_stepRetryCount >= 5)
				{
					LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
					SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
				}
				else
				{
					_stepRetryCount++;
					SetTaskStep(TASK_STEP.DOWNLOAD_SEND_REQUEST);
					CLogger.LOG_ERR(
						ModuleName,
						string.Format("[{0}] failed to Send FTC request, retry count [{1}]",
							FileName, _stepRetryCount));
				}//if (_stepRetryCount >= 5)

			}//if -> wait request resp
			else if (ProcessStep == TASK_STEP.DOWNLOAD_WAIT_BLOCKS_RESP)
			{
				CLogger.LOG_ERR(ModuleName, "[" + FileName + "] failed to Send FTC data");

				// invalidate block if SendData failed
				try
				{
					if (jsonData == null)
					{
						throw new Exception("data is null");
					}
					// read json file packet
					string jsonstr = System.Text.Encoding.UTF8.GetString(jsonData);
					using JsonDocument doc = JsonDocument.Parse(jsonstr);
					// The failed packet is the request this task built in
					// PackAndSendDownloadRequest, so its "blockID" names the block that never
					// reached the server.
					JsonElement root = doc.RootElement;

					// check if requested packet is our echo request
					JsonElement reqProp = root.GetProperty("request");
					if (reqProp.ValueKind != JsonValueKind.String)
					{
						throw new Exception("\"request\" not string");
					}

					string respRequest = reqProp.GetString();

					if (respRequest != "downloadBlock")
					{
						CLogger.LOG_ERR(
							ModuleName,
							"[" + FileName + "] request not match [" + respRequest + "]");
					}
					else
					{
						JsonElement blockProp = root.GetProperty("blockID");
						if (blockProp.ValueKind != JsonValueKind.String)
						{
							throw new Exception("\"blockID\" not string");
						}

						// Int32.Parse throws on a non-numeric id; the catch below only logs it,
						// and the counter decrement after the try block still runs.
						int blockID = Int32.Parse(blockProp.GetString());

						// INVALID is the same status that PackAndSendDownloadRequest sets on a
						// synchronous send failure, so the block is treated the same way whichever
						// path reports the failure.
						UpdateBlockStatus(blockID, FTCBlockInfo.BLOCK_STATUS.INVALID, true, 0);
						UpdateStatusToListener(FTC_TASK_STATUS.FAILED_BLOCK, blockID);
					}

				}
				catch (Exception ex)
				{
					CLogger.LOG_ERR(ModuleName, "failed to load json data, " + ex.Message);
				}

				// Runs even when the echoed packet could not be parsed, so each failed block send
				// in this step frees exactly one of the slots counted by ProcWaitBlockResp.
				Interlocked.Decrement(ref _sendRequestCount);
			}

		}//OnDataSentFailed


		//------------------
		// public functions
		//------------------

		public override void StopTask()
		{
			// unsubscribe tasks
			Stop();

			// The listener is asked to cancel this task's requests only while it exists and
			// reports itself available.
			if (_sessionListener != null && _sessionListener.IsAvailable())
			{
				_sessionListener.CancelRequst(this);
			}

			// wait thread finished
			Join(1000);

			// After waiting up to one second for Run to finish, a task that has not reached
			// DOWNLOAD_READYTOREMOVE is closed. If it stopped at DOWNLOAD_FINAL, it finishes with
			// closeFile, which also sets READYTOREMOVE and reports FINISHED; any other step sends
			// cancelFile instead.
			if (ProcessStep != TASK_STEP.DOWNLOAD_READYTOREMOVE)
			{
				// close file
				CloseFile();

				// compelete file
				if (ProcessStep == TASK_STEP.DOWNLOAD_FINAL)
				{
					ProcCloseFile();
				}
				else
				{
					ProcCancelFile();
				}
			}
		}


		//-------------------
		// private functions
		//-------------------

		protected override void ProcTask()
		{
			// Steps that are not listed, such as DOWNLOAD_WAIT_REQUEST_RESP and
			// DOWNLOAD_READYTOREMOVE, do nothing here, because only OnDataReceived,
			// OnDataSentFailed and StopTask move the task out of them.
			switch (ProcessStep)
			{
				case TASK_STEP.DOWNLOAD_SEND_REQUEST:
					ProcSendRequest();
					break;

				case TASK_STEP.DOWNLOAD_CREATEEMPTYFILE:
					ProcCreateEmptyFile();
					break;

				case TASK_STEP.DOWNLOAD_REQUEST_BLOCKS:
					ProcRequestBlocks();
					break;

				case TASK_STEP.DOWNLOAD_WAIT_BLOCKS_RESP:
					ProcWaitBlockResp();
					break;

				// ProcWaitBlockResp enters this step once IsAllBlockValid is true.
				case TASK_STEP.DOWNLOAD_FINAL:
					CloseFile();

					if (RenameTmpFile(FileID, FileName, DestFolder))
					{
						SetFileTime(
							FileName, DestFolder,
							_creationTime,
							_lastWriteTime,
							_lastAccessTime,
							false);

						// The stored attributes are applied only when they include Hidden, and
						// then as a whole. Example: 0x22 (Hidden plus Archive) is set in full,
						// while 0x20 (Archive alone) is skipped.
						if ((_fileAttributes & FileAttributes.Hidden) == FileAttributes.Hidden)
						{
							if (!SetFileAttributes(FileName, DestFolder, _fileAttributes))
							{
								CLogger.LOG_ERR(ModuleName, "[{0}] failed to set file hidden attr", FileName);
							}
						}

						// ProcCloseFile sets DOWNLOAD_READYTOREMOVE, which makes Run leave its
						// loop after this pass.
						ProcCloseFile();
						// => DOWNLOAD_READYTOREMOVE

						ReportRecord(
							FileStatusType.complete,
							FileName);
					}
					else
					{
						// When the rename fails, the file keeps its temporary name until Dispose
						// deletes it by FileID.
						LastErrorCode = FTC_ERROR_CODE.DOWNLOAD_RENAME_FILE_FAIL;
						SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
					}
					break;

				case TASK_STEP.DOWNLOAD_ERROR:
					// The step is left at DOWNLOAD_ERROR, so each pass of Run repeats this report
					// and status update until the task is stopped.
					ReportRecord(
						FileStatusType.fail,
						FileName);

					UpdateStatusToListener(FTC_TASK_STATUS.ERROR, (int)LastErrorCode);
					break;

				default:
					//nothing need to do
					break;
			}//switch

		}//ProcTask

		/// <summary>
		/// Is the task thread body. It calls ProcTask until the step reaches DOWNLOAD_READYTOREMOVE
		/// or a stop is requested. It sleeps 10 ms between passes while blocks are in flight, so
		/// freed slots are refilled quickly, and 100 ms in every other step.
		/// </summary>
		protected override void Run()
		{
			CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Download Run ++");

			ReportRecord(
				FileStatusType.start,
				FileName);

			// GetTickCount counts milliseconds; this value and _tickEnd below feed PrintBenchmark.
			_tickStart = Win32.GetTickCount();

			while (IsRunning() && (!IsStopRunning()))
			{
				ProcTask();

				if (ProcessStep == TASK_STEP.DOWNLOAD_READYTOREMOVE)
				{
					_tickEnd = Win32.GetTickCount();

					PrintBenchmark();
					break;
				}

				if (ProcessStep == TASK_STEP.DOWNLOAD_WAIT_BLOCKS_RESP)
				{
					Thread.Sleep(10);
				}
				else
				{
					Thread.Sleep(100);
				}
			}

			// A stopped task reports cancel, but ReportRecord drops that report if fail was
			// already recorded.
			if (IsStopRunning())
			{
				ReportRecord(
					FileStatusType.cancel,
					FileName);
			}

			CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Download Run --");

		}//Run


		/// <summary>
		/// Builds the downloadFile request; "compressedOption" is included only when compression is
		/// enabled.
		/// </summary>
		private void ProcSendRequest()
		{
			if (_sessionListener == null || !_sessionListener.IsAvailable())
			{
				CLogger.LOG_ERR(ModuleName, "[" + FileName + "] ProcSendRequest w/o sessionctrl");
				LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);

				return;
			}

			CLogger.LOG_DEBUG(ModuleName, "[" + FileName + "] ProcSendRequest file");

			JsonNode node = JsonNode.Parse("{}");
			node["request"] = "downloadFile";
			node["fileID"] = FileID;
			node["fileName"] = FileName;
			if (_enableDataCompress == true)
			{
				// The compression type is sent as a decimal string of the enum value, which
				// matches how the reply's "compressedOption" is read back with Int32.TryParse.
				node["compressedOption"] = string.Format("{0}", (int)FTC_COMPRESS_TYPE.ZLIB);
			}
			// The path is joined by plain string concatenation, so SourceFolder must end with a
			// separator. Example: "dir/" plus "a.bin" gives "dir/a.bin".
			node["fullPath"] = SourceFolder + FileName;
			string jsonstr = node.ToJsonString();

			byte[] jsonbytes = System.Text.Encoding.UTF8.GetBytes(jsonstr);

			bool ret = _sessionListener.SendData(jsonbytes.Length, jsonbytes, 0, null, this);

			// When SendData returns false, the step stays DOWNLOAD_SEND_REQUEST, so Run calls this
			// method again after its 100 ms sleep.
			if (ret)
			{
				SetTaskStep(TASK_STEP.DOWNLOAD_WAIT_REQUEST_RESP);
			}


		}//ProcSendRequest

		private void ProcCreateEmptyFile()
		{
			// _fileSize comes from the "fileSize" field in the downloadFile reply, so this step
			// depends on ProcResponseRequest having run first.
			_fileStream = CreateTmpFile(FileID, DestFolder, _fileSize);
			if (_fileStream != null)
			{
				UpdateStatusToListener(FTC_TASK_STATUS.START, 0);
				SetTaskStep(TASK_STEP.DOWNLOAD_REQUEST_BLOCKS);
			}
			else
			{
				LastErrorCode = FTC_ERROR_CODE.DOWNLOAD_CREATE_FILE_FAIL;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
			}
		}//ProcCreateEmptyFile

		/// <summary>
		/// Sends the first batch of block requests, at most one per session.
		/// </summary>
		private void ProcRequestBlocks()
		{
			if (_sessionListener == null || !_sessionListener.IsAvailable())
			{
				LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
				return;
			}

			// set to next step
			SetTaskStep(TASK_STEP.DOWNLOAD_WAIT_BLOCKS_RESP);

			// 	trigger all sessions doing jobs
			int sessionCount = _sessionListener.GetMaxSessionCount();

			// Example: with 4 sessions and 10 blocks, four requests go out and _sendRequestCount
			// becomes 4; the remaining six are sent by ProcWaitBlockResp as slots free up.
			for (int i = 0; i < sessionCount; ++i)
			{
				string blockID = "";

				if (GetInvalidBlock(out blockID))
				{
					// A failed send ends this batch early; the step is already
					// DOWNLOAD_WAIT_BLOCKS_RESP, so ProcWaitBlockResp retries on the next pass.
					if (!PackAndSendDownloadRequest(blockID))
					{
						// block is invalidated in PackAndSendDataBlock
						break;
					}
				}
				else
				{
					// no more blocks need to send
					break;
				}

				//record _sendRequestCount
				Interlocked.Increment(ref _sendRequestCount);
			}

		}//ProcRequestBlocks


		/// <summary>
		/// Refills free request slots on each pass and moves to DOWNLOAD_FINAL once every block is
		/// valid.
		/// </summary>
		private void ProcWaitBlockResp()
		{
			if (_sessionListener == null || !_sessionListener.IsAvailable())
			{
				LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
				return;
			}

			// keep send block request
			int sessionCount = _sessionListener.GetMaxSessionCount();
			// Free slots equal the session count minus the requests still in flight. Example: 4
			// sessions and 3 outstanding gives one new request; if the count is at or above 4, the
			// loop body never runs.
			int blockRequestCount = sessionCount - _sendRequestCount;
			for (int i = 0; i < blockRequestCount; ++i)
			{
				string blockID = "";

				if (GetInvalidBlock(out blockID))
				{
					if (!PackAndSendDownloadRequest(blockID))
					{
						// block is invalidated in PackAndSendDataBlock
						break;
					}
				}
				else
				{
					//no more blocks need to send
					break;
				}

				//record _sendRequestCount
				Interlocked.Increment(ref _sendRequestCount);
			}

			// This check runs on every pass even when nothing was sent, so the last valid block
			// moves the task to FINAL on the next pass, about 10 ms later.
			if (IsAllBlockValid())
			{
				SetTaskStep(TASK_STEP.DOWNLOAD_FINAL);
			}

		}//ProcWaitBlockResp


		/// <summary>
		/// Sends closeFile on the main command session and marks the task removable without waiting
		/// for a reply. When the listener is unavailable, the task goes to DOWNLOAD_ERROR instead
		/// and no closeFile is sent.
		/// </summary>
		private void ProcCloseFile()
		{
			CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Ready to close");

			// sending request if server is available
			if (_sessionListener == null || !_sessionListener.IsAvailable())
			{
				LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
				return;
			}

			// pack as json data
			JsonNode node1 = JsonNode.Parse("{}");
			node1["request"] = "closeFile";
			node1["fileID"] = FileID;
			string jsonstr = node1.ToJsonString();
			byte[] jsonbytes = System.Text.Encoding.UTF8.GetBytes(jsonstr);

			// send close file command via command session
			_sessionListener.SendCmdToMainSession(jsonbytes.Length, jsonbytes);

			SetTaskStep(TASK_STEP.DOWNLOAD_READYTOREMOVE);

			UpdateStatusToListener(FTC_TASK_STATUS.FINISHED, 0);
		}//ProcCloseFile

		/// <summary>
		/// Sends cancelFile when the listener is available; otherwise it returns quietly. It never
		/// changes the step.
		/// </summary>
		private void ProcCancelFile()
		{
			CLogger.LOG_INFO(ModuleName, "[" + FileName + "] Ready to cancel");

			// canceling request if server is available
			if (_sessionListener == null || !_sessionListener.IsAvailable())
			{
				return;
			}

			// pack as json data
			JsonNode node1 = JsonNode.Parse("{}");
			node1["request"] = "cancelFile";
			node1["fileID"] = FileID;
			string jsonstr = node1.ToJsonString();
			byte[] jsonbytes = System.Text.Encoding.UTF8.GetBytes(jsonstr);

			// send cancel file command via command session
			_sessionListener.SendCmdToMainSession(jsonbytes.Length, jsonbytes);
		}//ProcCancelFile


		/// <summary>
		/// Reads the downloadFile reply. foundError starts as true, so every path that does not
		/// clear it ends at the label with INTERNAL_ERROR.
		/// </summary>
		private void ProcResponseRequest(JsonElement root)
		{
			bool foundError = true;

			if (ProcessStep != TASK_STEP.DOWNLOAD_WAIT_REQUEST_RESP)
			{
				// A repeat reply that arrives after the task already moved on to creating the file
				// or requesting blocks is only logged. In any other step the reply counts as an
				// error.
				if (ProcessStep == TASK_STEP.DOWNLOAD_CREATEEMPTYFILE ||
					ProcessStep == TASK_STEP.DOWNLOAD_REQUEST_BLOCKS)
				{
					// already sended echo request
					CLogger.LOG_DEBUG(
						ModuleName,
						string.Format("[{0}] already start download [{1}]", FileName, ProcessStep));

					foundError = false;
				}
				else
				{
					CLogger.LOG_ERR(ModuleName, "[" + FileName + "] can not handle response request");
				}
			}
			else if (!root.TryGetProperty("fileID", out JsonElement fileIDProp))
			{
				CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL fileID");
			}
			else if (fileIDProp.ValueKind != JsonValueKind.String ||
				fileIDProp.GetString() != FileID)
			{
				CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileID");
			}
			else
			{
				// process error property first
				if (root.TryGetProperty("error", out JsonElement errorProp))
				{
					// A non-empty "error" string from the server stores that text and ends in
					// DOWNLOAD_ERROR; LastErrorCode is not changed on this path.
					if (errorProp.ValueKind == JsonValueKind.String)
					{
						string strErr = errorProp.GetString();
						if (strErr != null && strErr.Length > 0)
						{
							CLogger.LOG_ERR(
								ModuleName,
								"[" + FileName + "] Got error from SRS, [" + strErr + "]");

							SetFTCLastErrorString(strErr);
							SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
							foundError = false;
							goto NEXT_TRESP;
						}
					}// errorProp.ValueKind == JsonValueKind.String)
				}

				// process creation date
				if (!root.TryGetProperty("createDate", out JsonElement createProp))
				{
					// Each required field is a number sent as a string, and they are checked in
					// order: createDate, modifyDate, accessDate, fileSize, blockSize. The first
					// one that is missing or unparsable stops processing and leaves foundError
					// set.
					CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL creationTime");
				}
				else
				{
					if (createProp.ValueKind != JsonValueKind.String ||
						!Int64.TryParse(createProp.GetString(), out long createTime))
					{
						CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong creationTime");
					}
					else
					{
						// FromFileTime reads the value as Windows file time (100 ns ticks since
						// 1601 UTC) and converts it to local time. A negative value throws, and
						// OnDataReceived's catch handles it.
						_creationTime = DateTime.FromFileTime(createTime);

						// process last write date
						if (!root.TryGetProperty("modifyDate", out JsonElement modifyProp))
						{
							CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL lastWriteTime");
						}
						else
						{
							if (modifyProp.ValueKind != JsonValueKind.String ||
								!Int64.TryParse(modifyProp.GetString(), out long modifyTime))
							{
								CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong lastWriteTime");
							}
							else
							{
								// set local variables
								_lastWriteTime = DateTime.FromFileTime(modifyTime);

								// process last access date
								if (!root.TryGetProperty("accessDate", out JsonElement accessProp))
								{
									CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL lastAccessTime");
								}
								else
								{
									if (accessProp.ValueKind != JsonValueKind.String ||
										!Int64.TryParse(accessProp.GetString(), out long accessTime))
									{
										CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong lastAccessTime");
									}
									else
									{
										// set local variables
										_lastAccessTime = DateTime.FromFileTime(accessTime);

										// process fileSize
										if (!root.TryGetProperty("fileSize", out JsonElement sizeProp))
										{
											CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL fileSize");
										}
										else
										{
											if (sizeProp.ValueKind != JsonValueKind.String ||
												!Int64.TryParse(sizeProp.GetString(), out Int64 fileSize))
											{
												CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileSize");
											}
											else
											{
												_fileSize = fileSize;

												// process block size
												if (!root.TryGetProperty("blockSize", out JsonElement bsizeProp))
												{
													CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL blockSize");
												}
												else
												{
													if (bsizeProp.ValueKind != JsonValueKind.String ||
														!Int32.TryParse(bsizeProp.GetString(), out int blockSize))
													{
														CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong blockSize");
													}
													else
													{
														// The block size is used as the write offset
														// multiplier and as the size of the decompression
														// buffer.
														_fileBlockSize = blockSize;

														if (root.TryGetProperty("attribute", out JsonElement attributeProp))
														{
															if (attributeProp.ValueKind != JsonValueKind.Number)
															{
																CLogger.LOG_ERR(ModuleName, "[{0}]Attribute format:{1}", FileName, attributeProp.ValueKind);
																// An attribute sent in a non-number form is logged,
																// but it is still used if it parses as an unsigned
																// number. A non-string kind makes GetString throw,
																// which the caller's catch turns into an error.
																if (UInt32.TryParse(attributeProp.GetString(), out uint protocolAttr))
																{
																	_fileAttributes = (FileAttributes)protocolAttr;
																}
															}
															else
															{
																// GetUInt32 throws FormatException for a negative or
																// fractional number, and that also reaches
																// OnDataReceived's catch.
																_fileAttributes = (FileAttributes)attributeProp.GetUInt32();
															}
														}

														// process file blocks information
														if (root.TryGetProperty("blocks", out JsonElement blocks))
														{
															if (blocks.ValueKind == JsonValueKind.Array)
															{
																// Entries that lack an id or md5 are logged and
																// skipped without failing the reply, so
																// _fileBlocksInfo can hold fewer blocks than the
																// array.
																for (int i = 0; i < blocks.GetArrayLength(); ++i)
																{
																	JsonElement element = blocks[i];

																	if (!element.TryGetProperty("id", out JsonElement blockIDProp))
																	{
																		CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks info");
																	}
																	else
																	{
																		if (blockIDProp.ValueKind != JsonValueKind.String ||
																			!Int32.TryParse(blockIDProp.GetString(), out int blockID))
																		{
																			CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks info");
																		}
																		else
																		{
																			// process MD5
																			if (!element.TryGetProperty("md5", out JsonElement md5Prop) ||
																				md5Prop.ValueKind != JsonValueKind.String)
																			{
																				CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks info");
																			}
																			else
																			{
																				// new FTCBlockInfo and add to list
																				FTCBlockInfo blockInfo = new FTCBlockInfo();
																				blockInfo.BlockID = blockIDProp.GetString();
																				blockInfo.BlockMD5 = md5Prop.GetString();

																				// The parsed number is the key, while BlockID keeps
																				// the original string. Example: id "007" is keyed as
																				// 7 but stored as "007".
																				_fileBlocksInfo.Add(blockID, blockInfo);
																			}
																		}
																	}
																}// for (int i = 0; i < blocks.GetArrayLength(); ++i)
															}
														}// process file blocks information



														// [數據壓縮協議_C09-08-00079](SRS-20100129-C-03)
														if (root.TryGetProperty("compressedOption", out JsonElement compressProp) == true)
														{
															// Only ZLIB enables decompression. Any other or
															// missing option leaves _compressType unchanged and
															// is only logged.
															if (compressProp.ValueKind == JsonValueKind.String &&
																Int32.TryParse(compressProp.GetString(), out int compressNumber))
															{
																// SRS support ZLIB
																if (compressNumber == (int)FTC_COMPRESS_TYPE.ZLIB)
																{
																	_compressType = FTC_COMPRESS_TYPE.ZLIB;
																	if (PrepareDecompressDataBuffer(_fileBlockSize) == false)
																	{
																		CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Failed to allocate uncompress data buffer");
																		// The jump leaves foundError set, so a buffer that
																		// could not be prepared ends in INTERNAL_ERROR.
																		goto NEXT_TRESP;
																	}
																}
																else
																{
																	CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
																}
																CLogger.LOG_INFO(ModuleName, string.Format("SRS supported compressed type[{0}], SRC used [{1}]", compressNumber, _compressType));
															}
															else
															{
																// not support
																CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
															}
														}// if [數據壓縮協議_C09-08-00079](SRS-20100129-C-03)
														else
														{
															// not support
															CLogger.LOG_INFO(ModuleName, "SRS not support data compress");
														}



														// Totals are reported and the step advanced only in
														// DOWNLOAD_WAIT_REQUEST_RESP. In any other step the
														// reply is logged but still not treated as an error.
														if (ProcessStep == TASK_STEP.DOWNLOAD_WAIT_REQUEST_RESP)
														{
															UpdateFileBlockInfoToListener(
																_fileSize, _fileBlockSize, _fileBlocksInfo.Count);

															SetTaskStep(TASK_STEP.DOWNLOAD_CREATEEMPTYFILE);
														}
														else
														{
															CLogger.LOG_ERR(
																ModuleName,
																string.Format("[{0}] Wrong step [{1}]", FileName, ProcessStep));
														}

														foundError = false;
													}// else -> (bsizeProp.ValueKind != JsonValueKind.String ||
													 //           !Int32.TryParse(bsizeProp.GetString(), out int blockSize))
													 //     then -> process block size
												}
											}// else -> (sizeProp.ValueKind != JsonValueKind.String ||
											 //           !Int64.TryParse(sizeProp.GetString(), out Int64 fileSize))
											 //     then -> process fileSize
										}
									}// else -> (accessProp.ValueKind != JsonValueKind.String ||
									 //          !Int64.TryParse(accessProp.GetString(), out long accessTime))
									 //     then -> process last access date
								}
							}// else -> (modifyProp.ValueKind != JsonValueKind.String ||
							 //           !Int64.TryParse(modifyProp.GetString(), out long modifyTime))
							 //     then -> process last write date
						}
					}// else -> (createProp.ValueKind != JsonValueKind.String ||
					 //     !Int64.TryParse(createProp.GetString(), out long createTime))
					 //     then -> process creation date
				}// else -> (!root.TryGetProperty("createDate", out JsonElement createProp))
				 //     then -> process creation date
			}

		NEXT_TRESP:
			if (foundError)
			{
				LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
			}
		}//ProcResponseRequest




		/// <summary>
		/// Handles one downloadBlock reply. The payload must be non-empty, the task must be waiting
		/// for blocks, and the fileID must match. The MD5 is checked over the decompressed bytes
		/// when the block is compressed, and the block is written at its offset in the file.
		/// </summary>
		private void ProcResponseDownloadBlock(
			JsonElement root, int dataLen, byte[] data)
		{
			bool foundError = true;

			if (dataLen <= 0 || data == null || data.Length == 0)
			{
				CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong parameter");
			}
			else if (ProcessStep != TASK_STEP.DOWNLOAD_WAIT_BLOCKS_RESP)
			{
				CLogger.LOG_ERR(
					ModuleName,
					"[" + FileName + "] can not handle response download block");
			}
			else
			{
				if (!root.TryGetProperty("fileID", out JsonElement fileIDProp))
				{
					CLogger.LOG_ERR(ModuleName, "[" + FileName + "] NULL fileID");
				}
				else
				{
					if (fileIDProp.ValueKind != JsonValueKind.String ||
						fileIDProp.GetString() != FileID)
					{
						CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong fileID");
					}
					else
					{
						// process error property first
						if (root.TryGetProperty("error", out JsonElement errorProp))
						{
							if (errorProp.ValueKind == JsonValueKind.String)
							{
								string strErr = errorProp.GetString();
								if (strErr != null && strErr.Length > 0)
								{
									CLogger.LOG_ERR(
										ModuleName,
										"[" + FileName + "] Got error from SRS download block, [" + strErr + "]");

									SetFTCLastErrorString(strErr);
									SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
									foundError = false;
									goto NEXT_TRESP;
								}
							}// errorProp.ValueKind == JsonValueKind.String
						}

						// process blockID
						if (!root.TryGetProperty("blockID", out JsonElement bIDProp) ||
							bIDProp.ValueKind != JsonValueKind.String ||
							!Int32.TryParse(bIDProp.GetString(), out int blockID))
						{
							CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Wrong block ID");
						}
						else
						{
							// process block MD5
							if (!root.TryGetProperty("md5", out JsonElement md5Prop) ||
								md5Prop.ValueKind != JsonValueKind.String)
							{
								CLogger.LOG_ERR(ModuleName, "[" + FileName + "] Invalid blocks MD5");
							}
							else
							{
								string blockMD5 = md5Prop.GetString();

								// process compressedType
								int compressedType = 0;
								// A missing or unparsable "compressedType" leaves 0, which means
								// the payload is stored as received.
								if (root.TryGetProperty("compressedType", out JsonElement compressedTypeProp) &&
									compressedTypeProp.ValueKind == JsonValueKind.String)
								{
									Int32.TryParse(compressedTypeProp.GetString(), out compressedType);
								}

								CLogger.LOG_DEBUG(
									ModuleName,
									string.Format(
										"[{0}][{1}] Got block[{2}], MD5[{3}], CompressedType[{4}]",
										FileName, FileID, blockID, blockMD5, compressedType));

								// perform uncompress
								string dataMD5 = "";
								byte[] dataUnCompressResult = null;
								// SetDataDecompressedType creates the decompressor the first time
								// a compressed block arrives, even if the downloadFile reply did
								// not advertise compression.
								if (compressedType != 0)
								{
									// 檢查系統是否支援解壓縮型態
									if (SetDataDecompressedType(compressedType) == false)
									{
										CLogger.LOG_ERR(
											ModuleName,
											string.Format(
												"[{0}] upload block [{1}], can not handle uncompress data A",
												FileName, blockID));
										goto NEXT_TRESP;
									}
									// 檢查解壓縮物件是否可用
									if (_decompressor == null)
									{
										CLogger.LOG_ERR(
											ModuleName,
											string.Format(
												"[{0}] upload block [{1}], can not handle uncompress data B",
												FileName, blockID));
										goto NEXT_TRESP;
									}

									// 解壓縮資料
									if (_decompressor.DecompressData(data, 0, dataLen, out dataUnCompressResult) == false ||
										dataUnCompressResult == null)
									{
										CLogger.LOG_ERR(
											ModuleName,
											string.Format(
												"[{0}] upload block [{1}], uncompress data failed",
												FileName, blockID));
										goto NEXT_TRESP;
									}
									// 將轉換後的資訊至 member buffer 中
									Array.Copy(dataUnCompressResult, _decompressData, dataUnCompressResult.Length);
									// Hashes only the first dataUnCompressResult.Length bytes,
									// because the buffer can be longer when an earlier reply set a
									// larger block size.
									dataMD5 = GetMD5(_decompressData, dataUnCompressResult.Length);
									CLogger.LOG_DEBUG(
										ModuleName,
										string.Format("[{0}] block[{1}] nDataLen:{2} nUnCompressResultSize:{3} MD5:[{4}]",
											FileName, blockID, dataLen, dataUnCompressResult.Length, dataMD5));
								}
								else
								{
									// compute MD5
									dataMD5 = GetMD5(data, dataLen);
								}


								// The mutex keeps each seek plus write on the shared stream, and
								// its status update, together. The goto inside the try still runs
								// finally, so the mutex is always released.
								_fileBlockLock.WaitOne();
								try
								{
									// A block id that is not in the list is ignored: no write, no
									// slot freed, and no error.
									if (_fileBlocksInfo.ContainsKey(blockID))
									{
										// downloaded data, update to block info
										Interlocked.Decrement(ref _sendRequestCount);

										// The comparison is an ordinal string match, so the
										// server's MD5 text must use the same case and format that
										// GetMD5 produces.
										if (dataMD5 == blockMD5)
										{
											// write to file
											long offset = (long)_fileBlockSize * blockID;
											_fileStream.Seek(offset, SeekOrigin.Begin);
											if (dataUnCompressResult != null)
											{
												_fileStream.Write(dataUnCompressResult, 0, dataUnCompressResult.Length);
											}
											else
											{
												_fileStream.Write(data, 0, dataLen);
											}

											// mark status as OK
											_fileBlocksInfo[blockID].Status = FTCBlockInfo.BLOCK_STATUS.VALID;
											// BlockSize stores dataLen, the length as received,
											// which for a compressed block is the compressed
											// length.
											_fileBlocksInfo[blockID].BlockSize = dataLen;

											// update listener's progress
											UpdateStatusToListener(FTC_TASK_STATUS.TRANSFERRING, ++_fileBlockTransferred);
										}
										else
										{
											// md5 not match
											_fileBlocksInfo[blockID].Status = FTCBlockInfo.BLOCK_STATUS.VALID; // SRS-20100129-C-03/SRS-20100129-C-04-RC01
											_fileBlocksInfo[blockID].BlockSize = 0;

											CLogger.LOG_ERR(
												ModuleName,
												"[" + FileName + "] Wrong block md5, block:[" + FileID + "]");

											LastErrorCode = FTC_ERROR_CODE.MD5_NOT_MATCH;
											SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
											foundError = false;
											goto NEXT_TRESP;
										}
									}// if (_fileBlocksInfo.ContainsKey(blockID))
								}
								finally
								{
									_fileBlockLock.ReleaseMutex();
								}

								foundError = false;
							}// else -> (!root.TryGetProperty("md5", out JsonElement md5Prop) ||
							 //     md5Prop.ValueKind != JsonValueKind.String)
						}// else -> (!root.TryGetProperty("blockID", out JsonElement bIDProp) ||
						 //     bIDProp.ValueKind != JsonValueKind.String ||
						 //     !Int32.TryParse(bIDProp.GetString(), out int blockID))
					}
				}// else -> (!root.TryGetProperty("fileID", out JsonElement fileIDProp))
			}

		NEXT_TRESP:
			if (foundError)
			{
				LastErrorCode = FTC_ERROR_CODE.INTERNAL_ERROR;
				SetTaskStep(TASK_STEP.DOWNLOAD_ERROR);
			}
		}//ProcResponseDownloadBlock


		/// <summary>
		/// Returns false without touching the block status when the listener is unavailable or a
		/// stop was requested. A true result means the caller counts the request as in flight.
		/// </summary>
		private bool PackAndSendDownloadRequest(string blockID)
		{
			// check if server available
			if (_sessionListener == null || !_sessionListener.IsAvailable())
			{
				//we are not success
				return false;
			}

			// pack as json data
			JsonNode node1 = JsonNode.Parse("{}");
			node1["request"] = "downloadBlock";
			node1["fileID"] = FileID;
			node1["blockID"] = blockID;
			string jsonstr = node1.ToJsonString();
			byte[] jsonbytes = System.Text.Encoding.UTF8.GetBytes(jsonstr);

			// check if high priority worker thread dying
			if (IsStopRunning())
			{
				CLogger.LOG_ERR(
					ModuleName,
					"[" + FileName + "] Skip to send FTC data BlockID[" + blockID + "] due to thread aborted..");
				return false;
			}

			// send data; the block is marked SENDING first, so an answer that comes before
			// SendData returns is not overwritten
			UpdateBlockStatus(Int32.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.SENDING, false, 0);
			bool ret = _sessionListener.SendData(jsonbytes.Length, jsonbytes, 0, null, this);
			if (ret)
			{
				CLogger.LOG_DEBUG(ModuleName, "[" + FileName + "][" + FileID + "] Send block[" + blockID + "]");
			}
			else
			{
				// A synchronous send failure resets the block to INVALID, the same status
				// OnDataSentFailed uses for failed block sends.
				UpdateBlockStatus(Int32.Parse(blockID), FTCBlockInfo.BLOCK_STATUS.INVALID, false, 0);
			}

			return ret;
		}//PackAndSendDownloadRequest


		/// <summary>
		/// 設定解壓縮方式，初始化解壓縮方式與解壓縮資料
		/// </summary>
		private bool SetDataDecompressedType(int type)
		{
			// Accepts only ZLIB. A decompressor of the matching type is reused; otherwise the old
			// one is disposed and a new one is created. Example: the first compressed block
			// creates an FTCDataCompressZlib, and later blocks reuse it. An unsupported type
			// returns false, which ProcResponseDownloadBlock treats as INTERNAL_ERROR.
			bool bRet = false;

			FTC_COMPRESS_TYPE defaultType = FTC_COMPRESS_TYPE.UNSUPPORT;
			bool isNeedReload = false;

			// decompress data
			if (type == (int)FTC_COMPRESS_TYPE.ZLIB)
			{
				defaultType = FTC_COMPRESS_TYPE.ZLIB;
			}
			else
			{
				// type out of boundry, unsupported
				CLogger.LOG_ERR(ModuleName, string.Format("Unsupported decompress type:[{0}]", type));
				goto END;
			}

			if (_decompressor == null || _decompressor.CompressionType != defaultType)
			{
				// current decompressor not initalized or wrong type
				isNeedReload = true;
			}

			// load decompressor by specified type
			if (isNeedReload == true)
			{
				if (_decompressor != null)
				{
					_decompressor.Dispose();
					_decompressor = null;
				}

				if (defaultType == FTC_COMPRESS_TYPE.ZLIB)
				{
					_decompressor = new FTCDataCompressZlib();
				}

				if (_decompressor == null)
				{
					goto END;
				}
			}

			bRet = true;

		END:
			return bRet;
		}

		/// <summary>
		/// 初始化解壓縮資料的 Buffer 大小，需控制足夠的長度，以免出現 crash
		/// </summary>
		private bool PrepareDecompressDataBuffer(int bufferSize)
		{
			// create buffer if needed
			if (_decompressData == null || bufferSize > _decompressData.Length)
			{
				// The buffer only grows. Example: after a block size of 65536, a later request for
				// 32768 keeps the 65536-byte buffer.
				_decompressData = new byte[bufferSize];
			}

			// return if buffer is null
			return (_decompressData == null) ? false : true;
		}

		private void ReportRecord(
			FileStatusType type, string fileName)
		{
			// Without a progress listener nothing is recorded, and _status is not updated either.
			if (_progressListener == null)
			{
				return;
			}

			// Once fail has been recorded, a later cancel is dropped, so a failed task that is
			// then stopped stays reported as failed. Any other type still replaces fail.
			if (_status == FileStatusType.fail &&
				type == FileStatusType.cancel)
			{
				return;
			}

			_status = type;

			_progressListener.OnFTCAddRecord(false, type, fileName);
		}
	}//class
}//namespace
