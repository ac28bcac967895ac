/*
 * Provides the shared machinery for a file transfer task that moves a file in fixed-size blocks.
 * FTCBlockInfo holds one block's status, MD5 and size. FTCTaskBase keeps these in _fileBlocksInfo,
 * keyed by block index and guarded by _fileBlockLock; a block ID is the decimal string of that
 * index. The base class also creates, renames and timestamps files, splits a size into 5 MiB
 * blocks, hashes blocks with MD5, and reports block layout and status to an optional progress
 * listener. Subclasses supply the thread body, the task procedure and the handlers for received
 * and failed data.
 */
using System;
using System.IO;
using System.Collections.Generic;
using solmetix.SrDataCh;
using solmetix.Common;
using solmetix.Log;
using System.Net.Http;
using System.Threading.Tasks;
using System.Security.Principal;
using System.Security.Cryptography;

namespace solmetix.Sessions.FTC
{
    public class FTCBlockInfo
    {
        /// <summary>
        /// INVALID marks a block still to be handled: GetInvalidBlock picks from these, and
        /// IsAllBlockValid needs every block to be VALID.
        /// </summary>
        public enum BLOCK_STATUS
        {
             INVALID = 0,
             SENDING = 1,
             VALID = 2,
        }

        public FTCBlockInfo.BLOCK_STATUS Status { get; set; }
        public string BlockID { get; set; } = "";
        public string BlockMD5 { get; set; } = "";
        public int BlockSize { get; set; }

        /// <summary>
        /// Puts the block back to INVALID so that GetInvalidBlock offers it again, and clears its
        /// MD5 and size.
        /// </summary>
        public void Reset()
        {
            Status = FTCBlockInfo.BLOCK_STATUS.INVALID;
            BlockID = "";
            BlockMD5 = "";
            BlockSize = 0;
        }
    }

    public abstract class FTCTaskBase : BaseThread, IDisposable, ILogSource
    {

        public const int FTC_CREATEFILE_RETRY_TIMESPAN_UNIT = 50; //ms
        /// <summary>
        /// 6 × 50 = 300 ms.
        /// </summary>
        public const int FTC_CREATEFILE_RETRY_TIMESPAN = 6 * FTC_CREATEFILE_RETRY_TIMESPAN_UNIT; //ms
        /// <summary>
        /// Default for _compressMaxRetryCnt.
        /// </summary>
        public const int FTC_COMPRESS_MAX_FAIL_TIMES = 10;
        public const int MAX_SEND_REQUEST_ERR_CNT = 5;

        public string FileName { get; set; } = "";
        public string SourceFolder { get; set; } = "";
        public string DestFolder { get; set; } = "";
        public string LastErrorString { get { return _lastErrorString; } }
        public string FileID { get; set; } = ""; // relative path

        private string _lastErrorString = "";
        /// <summary>
        /// One lowercase hex MD5 per block in file order; CalcBlocksMD5 rebuilds it.
        /// </summary>
        private List<string> _blocksMD5 = new List<string>();
        protected IFTCTaskSessionListener _sessionListener;
        protected System.Threading.Mutex _fileBlockLock = new System.Threading.Mutex();
        /// <summary>
        /// Maps a block index to its state; it is read and written only under _fileBlockLock.
        /// </summary>
        protected Dictionary<Int32, FTCBlockInfo> _fileBlocksInfo = new Dictionary<Int32, FTCBlockInfo>();
        protected FileStatusType _status;
        protected DateTime _creationTime;
        protected DateTime _lastWriteTime;
        protected DateTime _lastAccessTime;
        protected FileAttributes _fileAttributes;
        protected long _fileSize = 0;
        /// <summary>
        /// Block count and block size in the form CalcFileBlockSize produces; CalcBlocksMD5 needs
        /// both to be non-zero.
        /// </summary>
        protected Int32 _fileBlocks = 0;
        protected Int32 _fileBlockSize = 0;
        protected Int32 _fileBlockTransferred = 0;
        protected IFTCTaskProgressListener _progressListener;
        protected bool _enableDataCompress = true;
        protected FTC_COMPRESS_TYPE _compressType = FTC_COMPRESS_TYPE.ZLIB;
        protected int _compressMaxRetryCnt = FTC_COMPRESS_MAX_FAIL_TIMES;

        private TASK_STEP _processStep;
        protected FileStream _fileStream = null;
        protected UInt32 _tickStart = 0, _tickEnd = 0;

        protected TASK_STEP ProcessStep
        {
            get { return _processStep; }
        }
        protected FTC_ERROR_CODE LastErrorCode { get; set; }
        public bool SelfClose { get; set; } = false;
        public bool EnableFirstDataPacket { get; set; } = false; 
         
        /// <summary>
        /// The session listener is required, and null throws. The progress listener may be null, in
        /// which case the ToListener helpers return false.
        /// </summary>
        public FTCTaskBase(IFTCTaskSessionListener sessionListener, IFTCTaskProgressListener progressListener)
        {
            if (sessionListener == null)
            {
                throw new ArgumentNullException("sessionListener");
            }

            this._sessionListener = sessionListener;
            _progressListener = progressListener;
        }

        /// <summary>
        /// Virtual so that subclasses can add their own cleanup; here it only closes the file
        /// stream.
        /// </summary>
        public virtual void Dispose()
        {
            CloseFile();
        }

        public void EnableDataCompress(bool enable)
        {
            this._enableDataCompress = enable;
        }

        protected void SetTaskStep(TASK_STEP newStep)
        {
            // Setting the same step again is a no-op and logs nothing; leaving UNKNOWN is not
            // logged either.
            if (_processStep == newStep) return;

            // A change away from PREPARE is not logged. Any other change logs the file name with
            // the old and new step.
            if(_processStep != TASK_STEP.PREPARE)
            {
                CLogger.LOG_INFO(ModuleName, string.Format("[{0}] step [{1}] change to [{2}]", this.FileName, this._processStep,newStep));
            }
                
            _processStep = newStep;
        }

        protected void SetFTCLastErrorCode(FTC_ERROR_CODE errCode)
        {
            this.LastErrorCode = errCode;
        }

        /// <summary>
        /// Also switches the code to TEXT, which marks LastErrorString as the detail to report.
        /// </summary>
        protected void SetFTCLastErrorString(string error)
        {
            _lastErrorString = error;
            this.LastErrorCode = FTC_ERROR_CODE.TEXT;
        }

        /// <summary>
        /// Returns the first INVALID block the dictionary enumerates, which is not guaranteed to be
        /// the lowest index. When none is left, blockID stays empty and the result is false.
        /// </summary>
        protected bool GetInvalidBlock(out string blockID)
        {
            var ret = false;
            blockID = "";

            _fileBlockLock.WaitOne();
            try
            {
                foreach (var item in _fileBlocksInfo)
                {
                    if (item.Value.Status == FTCBlockInfo.BLOCK_STATUS.INVALID)
                    {
                        blockID = Convert.ToString(item.Key);
                        ret = true;
                        break;
                    }
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// An empty table counts as all valid.
        /// </summary>
        protected bool IsAllBlockValid()
        {
            var ret = true;

            _fileBlockLock.WaitOne();
            try
            {
                foreach (var item in _fileBlocksInfo)
                {
                    if (item.Value.Status != FTCBlockInfo.BLOCK_STATUS.VALID)
                    {
                        ret = false;
                        break;
                    }
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }
            return ret;
        }

        /// <summary>
        /// An index that is not in the table is ignored; the size is written only when
        /// resetBlockSize is true.
        /// </summary>
        protected void UpdateBlockStatus(int blockIdx, FTCBlockInfo.BLOCK_STATUS status, bool resetBlockSize, int blockSize)
        {
            _fileBlockLock.WaitOne();
            try
            {
                if (_fileBlocksInfo.ContainsKey(blockIdx))
                {
                    _fileBlocksInfo[blockIdx].Status = status;
                    if (resetBlockSize) _fileBlocksInfo[blockIdx].BlockSize = blockSize;
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }
        }

        protected bool IsBlockExist(int blockIdx)
        {
            _fileBlockLock.WaitOne();
            try
            {
                return _fileBlocksInfo.ContainsKey(blockIdx);
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// Returns false only when no progress listener was given.
        /// </summary>
        protected bool UpdateFileBlockInfoToListener(long fileSize, int blockSize, int blocks)
        {
            if (_progressListener == null)
                return false;

            _progressListener.OnFTCUpdateBlockInfo(fileSize, blockSize, blocks);

            return true;
        }

        protected bool UpdateStatusToListener(FTC_TASK_STATUS status, int extInfo = 0)
        {
            if (_progressListener == null)
                return false;

            _progressListener.OnFTCUpdateTaskStatus(status, extInfo);

            return true;
        }

        /// <summary>
        /// Creates the file with CreateNew, so an existing file makes it fail. It preallocates the
        /// file to fileSize when positive and then reopens it for writing with read/write sharing.
        /// Any failure is logged and gives null.
        /// </summary>
        protected FileStream CreateTmpFile(string fileName, string fileFolder, long fileSize)
        {
            FileStream fs = null;
            var folderPath = fileFolder;

            try
            {
                if (!Directory.Exists(folderPath))
                {
                    CLogger.LOG_ERR(ModuleName, "failed to create tmp file, folder not exist file[" + folderPath + "]");
                    return fs;
                }

                // fileFolder is joined without a separator, unlike the other path helpers that
                // insert a backslash, so it must already end with one.
                folderPath = folderPath + fileName;
                using (FileStream tmpFS = new FileStream(folderPath, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                {
                    if(fileSize > 0)
                        tmpFS.SetLength(fileSize);

                    tmpFS.Close();
                }

                fs = ItemTransfer.FileOpen(folderPath, null, FileMode.Open, FileAccess.Write, FileShare.ReadWrite);
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "failed to create tmp file, " + folderPath + ", " + e.Message);
            }
            return fs;
        }

        /// <summary>
        /// Hashes only the first length bytes of data. BitConverter gives upper-case pairs such as
        /// "AB-CD-..."; removing the dashes and lowering gives "abcd...", a 32-character string for
        /// MD5's 16 bytes.
        /// </summary>
        protected string GetMD5(byte[] data, int length)
        {
            using (MD5 md5Hash = MD5.Create())
            {
                byte[] hash = md5Hash.ComputeHash(data, 0, length);
                // Convert byte array to a string   
                return BitConverter.ToString(hash).Replace("-", string.Empty).ToLower();
            }
        }

        protected bool RenameTmpFile(string tmpFileName, string fileName, string fileFolder)
        {
            // The destination is deleted before the rename, and the result reflects only the
            // rename.
            ItemTransfer.FileDelete(fileFolder + @"\" + fileName);

            return ItemTransfer.RenameFile(fileFolder + @"\" + tmpFileName, fileFolder + @"\" + fileName);
        }

        protected void DeleteFile(string fileName, string fileFolder)
        {
            ItemTransfer.FileDelete(fileFolder + @"\" + fileName);
        }

        protected void CloseFile()
        {
            // Once the stream is null, further calls do nothing.
            if (_fileStream == null) return;

            _fileStream.Close();
            _fileStream.Dispose();
            _fileStream = null;
        }

        /// <summary>
        /// Any exception returns false; if one setter throws, the times set before it stay applied.
        /// </summary>
        protected bool SetFileTime(string fileName, string fileFolder, DateTime creationTime, DateTime lastWriteTime, DateTime lastAccessTime, bool utcTime = false)
        {
            try
            {
                string path = fileFolder + @"\" + fileName;

                if (utcTime)
                {
                    File.SetCreationTimeUtc(path, creationTime);
                    File.SetLastWriteTimeUtc(path, lastWriteTime);
                    File.SetLastAccessTimeUtc(path, lastAccessTime);
                }
                else
                {
                    File.SetCreationTime(path, creationTime);
                    File.SetLastWriteTime(path, lastWriteTime);
                    File.SetLastAccessTime(path, lastAccessTime);
                }
                return true;
            }
            catch (Exception) { }
            return false;
        }

        protected bool SetFileAttributes(string fileName, string fileFolder, FileAttributes attr)
        {
            try
            {
                File.SetAttributes(fileFolder + @"\" + fileName, attr);
                return true;
            }
            catch (Exception) { }
            return false;
        }

        protected bool IsFilePathExist(string filePath)
        {
            return File.Exists(filePath);
        }

        /// <summary>
        /// The out values default to the current time and 0, so they are assigned even when reading
        /// fails.
        /// </summary>
        protected bool GetFileTimeSizeInfo(string strFilePath, out DateTime creationTime, out DateTime lastWriteTime, out DateTime lastAccessTime, out long fileSize, bool utcTime)
        {
            DateTime creationTimeTemp;
            DateTime lastWriteTimeTemp;
            DateTime lastAccessTimeTemp;
            long fileSizeTemp;

            creationTime = DateTime.Now; // CreationTime
            lastWriteTime = DateTime.Now; // LastWriteTime
            lastAccessTime = DateTime.Now; // LastAccessTime
            fileSize = 0;

            try
            {
                creationTimeTemp = DateTime.Now; // CreationTime
                lastWriteTimeTemp = DateTime.Now; // LastWriteTime
                lastAccessTimeTemp = DateTime.Now; // LastAccessTime
                fileSizeTemp = 0;

                // A lambda cannot use out parameters, so it writes locals that are copied out
                // afterwards. It runs under the caller's current Windows identity.
                WindowsIdentity.RunImpersonated(WindowsIdentity.GetCurrent().AccessToken, () => {
                    FileInfo fi = new FileInfo(strFilePath);

                    if (utcTime)
                    {
                        creationTimeTemp = fi.CreationTimeUtc;
                        lastWriteTimeTemp = fi.LastWriteTimeUtc;
                        lastAccessTimeTemp = fi.LastAccessTimeUtc;
                    }
                    else
                    {
                        creationTimeTemp = fi.CreationTime;
                        lastWriteTimeTemp = fi.LastWriteTime;
                        lastAccessTimeTemp = fi.LastAccessTime;
                    }

                    fileSizeTemp = fi.Length;
                });

                creationTime = creationTimeTemp;
                lastWriteTime = lastWriteTimeTemp;
                lastAccessTime = lastAccessTimeTemp;
                fileSize = fileSizeTemp;
                return true;
            }
            catch (Exception)
            {
                CLogger.LOG_ERR(ModuleName, "failed to open file [" + strFilePath + "].");
            }
            return false;
        }

        /// <summary>
        /// The block size is fixed at 5 MiB and the count rounds up. A 12 MiB file gives 2 full
        /// blocks plus a 2 MiB remainder, so 3 blocks; a 0-byte file gives 0 blocks.
        /// </summary>
        protected void CalcFileBlockSize(long fileSize, out Int32 fileBlocks, out Int32 blockSize)
        {
            blockSize = 5 * 1024 * 1024;
            fileBlocks = (Int32)(fileSize / blockSize);

            if (fileSize % blockSize != 0)
                fileBlocks++;
        }

        /// <summary>
        /// Needs an open _fileStream and non-zero _fileBlocks and _fileBlockSize; otherwise it
        /// returns false with the list left empty. It reads from the start one block at a time. It
        /// succeeds only when no stop was requested, the stream ended exactly at _fileSize and
        /// there is one hash per block.
        /// </summary>
        protected bool CalcBlocksMD5()
        {
            var bRet = false;
            byte[] buf = new byte[_fileBlockSize];
            _blocksMD5.Clear();

            if (_fileStream != null && _fileBlocks != 0 && _fileBlockSize != 0)
            {
                _fileStream.Position = 0;
                for (int i = 0; i < _fileBlocks; ++i)
                {
                    if (this.IsStopRunning())
                        break;

                    Array.Clear(buf, 0, buf.Length);
                    var len = _fileStream.Read(buf, 0, _fileBlockSize);
                    // A short read before the last block ends hashing, and the count check below
                    // then fails. For a 12 MiB file in 5 MiB blocks, the reads return 5, 5 and 2
                    // MiB, which leaves Position at 12 MiB to match _fileSize.
                    if(len != _fileBlockSize && i != (_fileBlocks - 1))
                    {
                        break;
                    }

                    _blocksMD5.Add(GetMD5(buf, len));
                }

                if (this.IsStopRunning())
                {
                    CLogger.LOG_ERR(ModuleName, "Task end by thread close");
                }
                else if(_fileStream.Position != _fileSize)
                {
                    CLogger.LOG_ERR(ModuleName, "File [" + FileName + "] not end");
                }
                else if (_blocksMD5.Count != _fileBlocks)
                {
                    CLogger.LOG_ERR(ModuleName, "File [" + FileName + "] blocks MD5 not matched");
                }
                else
                {
                    bRet = true;
                }
                    
            }
            return bRet;
        }

        protected void UpdateBlockMD5(string blockID, string blockMD5)
        {
            _fileBlockLock.WaitOne();
            try
            {
                // A block ID must be a decimal index. A non-numeric ID throws FormatException out
                // of the method after the finally releases the lock. An index not in the table is
                // ignored.
                var blockNo = Int32.Parse(blockID);
                if (_fileBlocksInfo.ContainsKey(blockNo))
                {
                    _fileBlocksInfo[blockNo].BlockMD5 = blockMD5;
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// Opens a read-only handle that lets others read the file but not write it. Returns null
        /// with a logged error when the file cannot be opened.
        /// </summary>
        protected FileStream OpenFileHandle(string filePath)
        {
            try
            {
                return new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "Can not get file [" + FileName + "] handle, error:" + e.Message);
            }
            return null;
        }

        public abstract void StopTask();
        public abstract void OnDataReceived(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data);
        public abstract void OnDataSentFailed(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data);
        protected abstract void ProcTask();
        protected abstract override void Run();

        public virtual string ModuleName
        {
            get { return GetType().Name; }
        }

        /// <summary>
        /// PSize sums the BlockSize recorded per block, which can differ from OSize, the file size.
        /// The duration is the difference of the two tick fields.
        /// </summary>
        protected void PrintBenchmark()
        {
            long psize = 0;

            _fileBlockLock.WaitOne();
            try
            {
                foreach (var item in _fileBlocksInfo)
                {
                    psize += item.Value.BlockSize;
                }
            }
            finally
            {
                _fileBlockLock.ReleaseMutex();
            }

            CLogger.LOG_INFO(ModuleName, "Sum << File name:[" + FileName + "]" +
                string.Format(", OSize:[{0}]", _fileSize) +
                string.Format(", PSize:[{0}]", psize) +
                string.Format(", total block:[{0}]", _fileBlocks) +
                string.Format(", block size:[{0}]", _fileBlockSize) +
                string.Format(", duration:[{0}] >>", (_tickEnd-_tickStart))
            );
        }
    }
}
