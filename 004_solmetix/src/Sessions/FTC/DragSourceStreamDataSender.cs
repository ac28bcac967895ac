/*
 * Defines the 24-byte header that describes one block of a transfer, together with the writer side
 * of the folder-based handoff that DragSourceStreamDataProvider reads. SendData puts a block into
 * the slot only when no index file is present, writing the data file before the index file, and
 * the provider deletes the index once it has taken the block. ProcessError leaves an empty error
 * file that makes the provider stop. Dispose removes whatever index, data or error file is left
 * for the sender's ID.
 */
using System;
using System.IO;
using System.Threading;

using solmetix.Common;
using solmetix.Log;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Explicit offsets fix the layout at 24 bytes: two ints, a long at offset 8, then ints at 16
    /// and 20. This matches Size and the exact length the provider requires of an index file.
    /// </summary>
    [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)]
    struct DragDataHeader
    {
        [System.Runtime.InteropServices.FieldOffset(0)]
        public int TotalBlocks;
        [System.Runtime.InteropServices.FieldOffset(4)]
        public int BlockSize;
        [System.Runtime.InteropServices.FieldOffset(8)]
        public long TotalFileLen;
        [System.Runtime.InteropServices.FieldOffset(16)]
        public int CurrentBlock;
        [System.Runtime.InteropServices.FieldOffset(20)]
        public int DataLen;

        public static int Size = 24;     // sizeof(DragDataHeader)

        public DragDataHeader()
        {
            TotalBlocks = 0;
            BlockSize = 0;
            TotalFileLen = 0;
            CurrentBlock = 0;
            DataLen = 0;
            this.Reset();
        }

        public void Reset()
        {
            TotalBlocks = 0;
            BlockSize = 0;
            TotalFileLen = 0;
            CurrentBlock = 0;
            DataLen = 0;
        }

        /// <summary>
        /// Pins a boxed copy of the struct and copies its raw memory, so the bytes follow the
        /// machine's byte order; FromBytes reverses this.
        /// </summary>
        public byte[] ToBytes()
        {
            byte[] bytes = new byte[System.Runtime.InteropServices.Marshal.SizeOf(typeof(DragDataHeader))];
            System.Runtime.InteropServices.GCHandle handle = System.Runtime.InteropServices.GCHandle.Alloc(this, System.Runtime.InteropServices.GCHandleType.Pinned);
            try
            {
                System.Runtime.InteropServices.Marshal.Copy(handle.AddrOfPinnedObject(), bytes, 0, bytes.Length);

                return bytes;
            }
            finally
            {
                handle.Free();
            }
        }

        /// <summary>
        /// Copies the first Size bytes into unmanaged memory and marshals them back into a struct;
        /// the array must hold at least Size bytes, which the provider ensures by reading exactly
        /// that many.
        /// </summary>
        public static DragDataHeader FromBytes(byte[] bytes)
        {
            // Read in the struct.
            int size = DragDataHeader.Size;
            IntPtr ptr = System.Runtime.InteropServices.Marshal.AllocHGlobal(size);
            try
            {
                System.Runtime.InteropServices.Marshal.Copy(bytes, 0, ptr, size);
                return System.Runtime.InteropServices.Marshal.PtrToStructure<DragDataHeader>(ptr);
            }
            finally
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(ptr);
            }
        }

    }

    class DragSourceStreamDataSender : IDisposable, ILogSource
    {
        // path format {id}...
        public const string FILE_DRAG_SHARED_MAPPING_FILENAME_FORMAT = "src_filestream_data_%s";
        public const string FILE_DRAG_SHARED_MAPPING_INDEX_FILENAME_FORMAT = "src_filestream_idx_%s";
        public const int FILE_DRAG_SHARED_MAPPING_MAX_DATA_SIZE = 10485760 /*10M buffer*/;
        public const string INDEX_FILE_FILE_EXTENSION = "idx"; 
        public const string DATA_FILE_FILE_EXTENSION = "dat";
        public const string PROCESS_ERR_FILE_EXTENSION = "stp";

        private string _fileID;
        private string _tmpFilePath = "";
        public virtual string ModuleName => this.GetType().Name;

        public DragSourceStreamDataSender(string fileID)
        {
            _fileID = fileID;
            InitDefaultFolderAndPath();
        }
        public void Dispose()
        {
            // The index, data and error files of this transfer are all deleted here.
            string[] tmpFiles = { _tmpFilePath + _fileID + ".idx", _tmpFilePath + _fileID + ".dat", _tmpFilePath + _fileID + ".stp" };
            // Deletion failures are only logged; these paths use the ID given to the constructor,
            // while SendData and ProcessError build paths from the ID passed to them.
            try
            {
                foreach (string tmpFile in tmpFiles)
                {
                    if (File.Exists(tmpFile))
                        File.Delete(tmpFile);
                }
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "del tmp file fail err:${0}", e.Message);
            }
        }

        /// <summary>
        /// Returns false without writing, after a 10 ms pause, while the previous block's index
        /// file is still present, so callers keep calling until it returns true. The data file is
        /// written and closed before the index file is created, because the provider looks for the
        /// index first and then requires the data file's length to equal DataLen.
        /// </summary>
        public bool SendData(string fileID, DragDataHeader header, byte[] data)
        {
            string tmpIndexFile = _tmpFilePath + fileID + ".idx";
            string tmpDataFile = _tmpFilePath + fileID + ".dat";
            bool bFailed = false, bSuccess = false;
            try
            {
                if (File.Exists(tmpIndexFile))
                {
                    Thread.Sleep(10);
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, "Index file{0} not exist, write block[{1}] size[{2}]", fileID, header.CurrentBlock, header.DataLen);
                    // initial write data
                    using (FileStream fileData = File.Create(tmpDataFile))
                    {
                        fileData.Write(data, 0, data.Length);
                        fileData.Flush();
                    }

                    // initial write index
                    using (FileStream fileIdx = File.Create(tmpIndexFile))
                    {
                        byte[] bytes = header.ToBytes();
                        fileIdx.Write(bytes, 0, bytes.Length);
                        fileIdx.Flush();
                    }
                    bSuccess = true;
                }
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, e.Message);
                bFailed = true;
            }
            // After an exception, the index file is deleted so that a partly written header is not
            // taken up by the provider, and the method returns false.
            if (bFailed)
                File.Delete(tmpIndexFile);

            return bSuccess;
        }

        /// <summary>
        /// Creates an empty error file for fileID; the provider checks for it before any index file
        /// and stops when it sees it. Failures are only logged.
        /// </summary>
        public void ProcessError(string fileID)
        {
            string tmpIndexFile = _tmpFilePath + fileID + ".stp";
            try
            {
                using (File.Create(tmpIndexFile)) {};    // create & close
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, e.Message);
            }
        }

        /// <summary>
        /// Uses the same folder as the provider and creates it if it is missing, logging the
        /// failure instead of throwing.
        /// </summary>
        private void InitDefaultFolderAndPath()
        {
            string tmpPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            _tmpFilePath = tmpPath + @"\Selrono\Selrono Remote Client for STB\FTC\";
            try
            {
                if (!Directory.Exists(_tmpFilePath))
                    Directory.CreateDirectory(_tmpFilePath);
            }
            catch(Exception e)
            {
                CLogger.LOG_ERR(ModuleName, $"create tmp folder fail, err:{e.Message}");
            }
        }
    }
}
