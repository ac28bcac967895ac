/*
 * Reassembles a file that arrives block by block through a shared folder. A background loop polls
 * for an index file holding a DragDataHeader and a matching data file, copies each block into a
 * temporary file at its block offset, marks the block received and deletes the index file so the
 * slot is free for the next block. GetData blocks the caller until the contiguous run of received
 * blocks from block zero covers the requested range, or the whole file is in, and then reads from
 * the same temporary file. InitProvider must succeed before the loop runs, because it opens the
 * file that the loop writes and GetData reads. An error file, a bad header or a failed read sets
 * one error flag, which ends the loop and makes GetData return false.
 */
using System;
using System.IO;
using System.Threading;
using System.Collections.Generic;

using solmetix.Common;
using solmetix.Log;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Dispose deletes the assembled temporary file together with any index, data or error file
    /// still left for this ID.
    /// </summary>
    public class DragSourceStreamDataProvider : BaseThread, ILogSource, IDisposable
    {
        // path format {id}...
        public string ModuleName => "StreamDataProvider";
        public const string INDEX_FILE_FILE_EXTENSION = "idx";
        public const string DATA_FILE_FILE_EXTENSION = "dat";
        public const string PROCESS_ERR_FILE_EXTENSION = "stp";

        private readonly string _fileID;
        private string _tmpFilePath = "";
        private string _tmpFileName = "";
        private string _tmpIndexFile = "";
        private string _tmpDataFile = "";
        private string _tmpErrorFile = "";

        /// <summary>
        /// Expected total length from the constructor; every header's TotalFileLen must equal it,
        /// and GetData uses it as the upper bound of readable bytes.
        /// </summary>
        private long _fileSize;
        private bool _getFirstBlock = false;
        /// <summary>
        /// _blocks and _blockSize are set only from the first accepted header.
        /// </summary>
        private int _blocks;
        private int _blockSize;
        private long _currentSize;
        /// <summary>
        /// Set on any header, read or error-file failure; once true the loop exits and GetData
        /// returns false, and nothing here clears it again.
        /// </summary>
        private bool _isInternalErr;
        private Mutex _errorLock = new Mutex();
        /// <summary>
        /// Guards the stream position, _currentSize and _blockStatusList between the loop thread
        /// that writes blocks and the thread calling GetData; each seek stays in the same lock as
        /// its read or write, so the other thread cannot move the position in between.
        /// </summary>
        private readonly object _lockCurrentSize = new object();
        /// <summary>
        /// One flag per block, indexed by block number; GetData treats only the leading run of true
        /// entries as readable.
        /// </summary>
        private List<bool> _blockStatusList = new List<bool>();
        private FileStream _tmpFile;

        public DragSourceStreamDataProvider(string FileID, long FileSize)
        {
            this._fileID = FileID;
            this._fileSize = FileSize;
            this.InitDefaultFolderAndPath();
        }

        public void Dispose()
        {
            this.DestoryTmpFile();
        }

        /// <summary>
        /// Closes the stream and deletes the assembled, data, index and error files; on any
        /// exception it waits 50 ms and starts over, so the default of 3 allows at most four
        /// attempts before it gives up silently. Starting over does no harm for files already
        /// removed, since File.Delete does not throw for a missing file.
        /// </summary>
        private void DestoryTmpFile(int MaxRetryTimes = 3, int CurRetryTimes = 0)
        {
            try
            {
                if (this._tmpFile != null)
                {
                    this._tmpFile.Close();
                    this._tmpFile.Dispose();
                }

                this._tmpFile = null;
                File.Delete(this._tmpFileName);
                File.Delete(this._tmpDataFile);
                File.Delete(this._tmpIndexFile);
                File.Delete(this._tmpErrorFile);
            }
            catch (Exception)
            {
                if (CurRetryTimes < MaxRetryTimes)
                {
                    Thread.Sleep(50);
                    this.DestoryTmpFile(MaxRetryTimes, CurRetryTimes + 1);
                }
            }

        }

        /// <summary>
        /// Builds every path from the user's local application-data folder and the file ID: the
        /// bare ID names the assembled file, and .idx, .dat and .stp name the index, data and error
        /// files that the sender writes into the same folder.
        /// </summary>
        public void InitDefaultFolderAndPath()
        {
            string tmpPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            this._tmpFilePath = tmpPath + @"\Selrono\Selrono Remote Client for STB\FTC\";
            this._tmpFileName = _tmpFilePath + _fileID;
            this._tmpIndexFile = _tmpFileName + ".idx";
            this._tmpDataFile = _tmpFileName + ".dat";
            this._tmpErrorFile = _tmpFileName + ".stp";
        }

        /// <summary>
        /// Creates the folder if needed and opens the assembled file; if either step throws, it
        /// logs and returns false.
        /// </summary>
        public bool InitProvider()
        {
            bool rest = false;
            try
            {
                if (!Directory.Exists(_tmpFilePath))
                    Directory.CreateDirectory(_tmpFilePath);
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "create tmp folder fail, err: " + e.Message);
                return rest;
            }

            // create tmp file with file size
            try
            {
#pragma warning disable CA1806
                _tmpFile = File.Open(this._tmpFileName, FileMode.OpenOrCreate);
#pragma warning restore CA1806
                // Seeks to the expected size before closing; the file is then reopened with
                // FileMode.Open, and that handle stays in _tmpFile for Run to write and GetData to
                // read until DestoryTmpFile closes it.
                _tmpFile.Seek(_fileSize, SeekOrigin.Begin);
                _tmpFile.Close();
                _tmpFile.Dispose();
                _tmpFile = File.Open(_tmpFileName, FileMode.Open);
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "create tmp file fail, err: " + e.Message);
                // With _tmpFile null, Run logs each block as missing and does not delete its index
                // file, so the same block is found again on the next pass.
                _tmpFile = null;
                return rest;
            }
            rest = true;
            return rest;
        }

        /// <summary>
        /// Polls about every 10 ms until the base thread stops, the error flag is set or every
        /// block is marked received.
        /// </summary>
        protected override void Run()
        {
            CLogger.LOG_DEBUG(ModuleName, "StreamDataProvider[{0}] run ++", this._fileID);
            bool complete = false;
            // idxData starts empty and is grown to the header size, then replaced by a block-sized
            // buffer once the first header is accepted; ReadFile needs it to be at least as long
            // as the bytes it reads.
            byte[] idxData = new byte[0];
            DragDataHeader _cHeader = new DragDataHeader();
            int readSize = 0;
            while (this.IsRunning() && !this.IsStopRunning())
            {
                bool bNeedClearIndex = false;
                if (_isInternalErr)
                {
                    // processing internal error
                    break;
                }
                // The error file is checked before the index file, so once the sender signals an
                // error, a block still waiting in the slot is not consumed.
                if (File.Exists(_tmpErrorFile))
                {
                    // Process error
                    CLogger.LOG_ERR(ModuleName, "[{0}]Found err file", _fileID);
                    _isInternalErr = true;
                }
                else if (!File.Exists(_tmpIndexFile))
                {
                    // skip
                    Thread.Sleep(10);
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, "Found index file[{0}]", _fileID);
                    if (!File.Exists(_tmpDataFile))
                    {
                        CLogger.LOG_ERR(ModuleName, "[{0}]Found index, but failed to found data", _fileID);
                        _isInternalErr = true;
                    }
                    else
                    {
                        //read header
                        if (idxData.Length < DragDataHeader.Size)
                            Array.Resize(ref idxData, DragDataHeader.Size);
                        // ReadFile returns 0 and sets the error flag unless the index file is
                        // exactly DragDataHeader.Size bytes long; if it throws, it returns 0
                        // without the flag and the header is retried on the next pass.
                        readSize = this.ReadFile(this._tmpIndexFile, DragDataHeader.Size, this._fileID, ref idxData);
                        if (readSize < DragDataHeader.Size)
                        {
                            // error
                            CLogger.LOG_ERR(ModuleName, "[{0}] Failed to serialize DragDataHeader, length {1}/{2}",
                                _fileID, readSize, DragDataHeader.Size);
                        }
                        else
                        {
                            _cHeader = DragDataHeader.FromBytes(idxData);
                            // A header is rejected if any size field is zero, the block number is
                            // not below TotalBlocks, or TotalFileLen differs from the size given
                            // to the constructor; each of these cases stops the loop.
                            if (_cHeader.BlockSize == 0 || _cHeader.TotalBlocks == 0 || _cHeader.DataLen == 0)
                            {
                                CLogger.LOG_ERR(ModuleName, "DataProvider got wrong block info A[{0}][{1}/{2}]",
                                    _fileID, _cHeader.CurrentBlock, _cHeader.TotalBlocks);
                                _isInternalErr = true;
                            }
                            else if (_cHeader.CurrentBlock >= _cHeader.TotalBlocks)
                            {
                                // wrong block
                                CLogger.LOG_ERR(ModuleName, "DataProvider got wrong block info B[{0}][{1}/{2}]",
                                    _fileID, _cHeader.CurrentBlock, _cHeader.TotalBlocks);
                                _isInternalErr = true;
                            }
                            else if (_cHeader.TotalFileLen != _fileSize)
                            {
                                CLogger.LOG_ERR(ModuleName, "DataProvider had different file size [{0}], [{1}/{2}]",
                                    _fileID, _cHeader.TotalFileLen, _fileSize);
                                _isInternalErr = true;
                            }
                            else
                            {
                                // The first accepted header fixes the block count and size: for
                                // example, TotalBlocks 4 and BlockSize 100 add four false entries
                                // and switch idxData to a 100-byte buffer.
                                if (!this._getFirstBlock)
                                {
                                    //init
                                    _blocks = _cHeader.TotalBlocks;
                                    _blockSize = _cHeader.BlockSize;
                                    _fileSize = _cHeader.TotalFileLen;
                                    for (int i = 0; i < _blocks; i++)
                                        _blockStatusList.Add(false);
                                    _getFirstBlock = true;
                                    // The buffer is now BlockSize long, so a later header whose
                                    // DataLen exceeds BlockSize fails ReadFile's buffer check,
                                    // gets 0 back and ends the loop.
                                    idxData = new byte[_blockSize];
                                }

                                // When this read fails, the block is neither written nor marked
                                // as received, and the loop stops on its next pass.
                                if (this.ReadFile(this._tmpDataFile, _cHeader.DataLen, _fileID, ref idxData) != _cHeader.DataLen)
                                {
                                    _isInternalErr = true;
                                    continue;
                                }

                                CLogger.LOG_DEBUG(ModuleName, "file[{2}] Got index block data ({0}/{1})", _cHeader.CurrentBlock,
                                    _cHeader.TotalBlocks, _fileID);

                                if (_tmpFile == null)
                                {
                                    CLogger.LOG_ERR(ModuleName, "[{0}] not found tmp file.", _fileID);
                                }
                                else
                                {
                                    // write block to tmp file
                                    long offset = (long)_cHeader.CurrentBlock * _blockSize;
                                    // The offset is computed with a long multiply so large files
                                    // do not overflow int: block 300 with a block size of 10485760
                                    // lands at 3145728000, above int.MaxValue.
                                    lock (_lockCurrentSize)
                                    {
                                        _tmpFile.Seek(offset, SeekOrigin.Begin);
                                        _tmpFile.Write(idxData, 0, _cHeader.DataLen);
                                        _currentSize += _cHeader.DataLen;
                                    }

                                    if (_blockStatusList.Count < _cHeader.CurrentBlock)
                                    {
                                        CLogger.LOG_ERR(ModuleName, "[{0}] block fail B, ({1}/{2})", _fileID, _cHeader.CurrentBlock,
                                            _blockStatusList.Count);
                                        _isInternalErr = true;
                                    }
                                    else
                                    {
                                        lock (_lockCurrentSize)
                                            _blockStatusList[_cHeader.CurrentBlock] = true;
                                        // Only a block that was written and marked lets its index
                                        // file be deleted, and that deletion is what lets the
                                        // sender put the next block into the slot.
                                        bNeedClearIndex = true;
                                    }
                                }
                            }
                        }
                    }
                }

                // clear index file
                if (bNeedClearIndex)
                    File.Delete(this._tmpIndexFile);

                // check done
                if (this._getFirstBlock)
                    complete = this._blockStatusList.FindIndex((bool row) => !row) == -1;

                // complete becomes true when FindIndex finds no false entry, that is, when every
                // block has arrived; before the first header is accepted it stays false.
                if (complete)
                    break;

                Thread.Sleep(10);
            }
            CLogger.LOG_DEBUG(ModuleName, "StreamDataProvider[{0}] run --", this._fileID);
        }

        /// <summary>
        /// Reads a whole file into data and returns the byte count. The file's length must equal
        /// bytesToRead exactly, or it sets the error flag and returns 0. A null or too-small
        /// buffer, or an exception while opening or reading, also gives 0 but is only logged.
        /// </summary>
        private int ReadFile(string file, int bytesToRead, string fileId, ref byte[] data)
        {
            if (data == null || data.Length < bytesToRead)
            {
                CLogger.LOG_ERR(ModuleName, "[{0}][{1}] buffer cannot be null or smaller than expected size({2})", fileId, file, bytesToRead);
                return 0;
            }

            int rest = 0;
            try
            {
                using (FileStream fileRead = File.Open(file, FileMode.Open))
                {
                    if (fileRead.Length != bytesToRead)
                    {
                        _isInternalErr = true;
                        CLogger.LOG_ERR(ModuleName, "[{0}]read data failed B", fileId);
                        return rest;
                    }

                    // A single Read may return fewer bytes than asked; this is only logged here,
                    // and the caller compares the count.
                    rest = fileRead.Read(data, 0, bytesToRead);
                    if (rest < bytesToRead)
                    {
                        // error
                        CLogger.LOG_ERR(ModuleName, "[{0}] read error, length {1}/{2}", fileId, rest, bytesToRead);
                    }
                }
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "[{0}][{1}] read data failed B:{2:X8},{3}", fileId, file, e.HResult, e.Message);
            }
            return rest;
        }

        /// <summary>
        /// Reads the error flag while holding _errorLock; GetData polls it between its waits.
        /// </summary>
        public bool IsError()
        {
            try
            {
                this._errorLock.WaitOne();
                return this._isInternalErr;
            } 
            finally
            {
                this._errorLock.ReleaseMutex();
            }
        }
        /// <summary>
        /// Fills data with bytes from pos, waiting in 10 ms steps until the readable prefix covers
        /// pos + data.Length or the whole file has arrived. It returns false only if the error flag
        /// is seen while waiting, and done reports whether the whole file is in.
        /// </summary>
        public bool GetData(long pos, ref byte[] data, ref int readSize, ref bool done)
        {
            bool bSuccess = false;
            bool allComplete;
            bool bNotEnough;
            for (;;)
            {
                // we need to know if we got all data or not
                allComplete = false;
                bNotEnough = false;
                // check current progress
                lock (_lockCurrentSize)
                {
                    // readableSize adds BlockSize for each leading received block and is clamped
                    // to _fileSize: for a 350-byte file in four 100-byte blocks, two received
                    // blocks give 200, and all four give 400, clamped to 350.
                    long readableSize = 0;
                    foreach (bool status in _blockStatusList)
                    {
                        if (!status)
                            break;
                        readableSize += _blockSize;
                        readableSize = readableSize > _fileSize ? _fileSize : readableSize;
                    }

                    allComplete = readableSize == _fileSize;
                    // check if expected pos reached or we failed
                    bNotEnough = ((pos + data.Length) > readableSize);
                }
                if (IsError())
                    return bSuccess;

                // we got enough data, return it.
                if (!bNotEnough || allComplete)
                    break;
                
                Thread.Sleep(10);
            }

            // copy to target
            int needReadSize = bNotEnough ? (int)(_fileSize - pos) : data.Length;
            // When the range runs past the end, only the tail is copied: pos 300 with a 100-byte
            // buffer on the 350-byte file gives 350 - 300 = 50 bytes, and 50 + 300 reaching 350
            // then deletes the temporary files.
            if (needReadSize > 0)
            {
                byte[] buf = new byte[needReadSize];
                lock (_lockCurrentSize)
                {
                    _tmpFile.Seek(pos, SeekOrigin.Begin);
                    readSize = _tmpFile.Read(buf, 0, needReadSize);
                }
                // Only readSize bytes are copied, so the rest of data keeps its earlier contents.
                Array.Copy(buf, data, readSize);
            }
            // remove tmp file
            if (needReadSize + pos >= _fileSize)
                this.DestoryTmpFile();

            // done comes from allComplete, so it is true whenever every block has arrived, even
            // when this read stopped short of the end.
            done = allComplete;
            bSuccess = true;
            return bSuccess;
        }
    }
}
