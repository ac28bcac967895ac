/*
 * Prints a received document in the background. The constructor starts a thread that parses a
 * PrintHeader from the data, writes the payload to a temporary .PDF file, and hands that file to
 * the XPS viewer or the Acrobat executable with print switches. It then waits, closes the viewer
 * and deletes the file. An optional listener gets a Started report before the work and an Ended
 * report after it, each carrying the file name, the data and _lastError. Failures such as short
 * data, an unknown print type or a missing viewer set an ERROR_RESULT code in _lastError.
 */
using Microsoft.Win32;
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.definitions;
using static solmetix.Utilities.Shell32;
using solmetix.Common;

namespace solmetix.Sessions
{
    public class RemotePrint : ILogSource
    {
        public const int FILE_BLOCK_SIZE = 10240;
        /// <summary>
        /// Defaults for IsAccessDenied: retry every 500 ms for up to 5000 ms.
        /// </summary>
        public const int ACCESS_VIOLATION_CHECK_INTERVAL = 500;
        public const int ACCESS_VIOLATION_CHECK_DURATION = 5000;
        /// <summary>
        /// Key under HKEY_CLASSES_ROOT whose default value GetAdobeProductPath reads as the Acrobat
        /// executable path.
        /// </summary>
        public const string REG_PDF_EXE_PATH = @"Software\Adobe\Acrobat\Exe";
        private const uint FILE_ATTRIBUTE_NORMAL = 0x80;
        private const uint SHGFI_DISPLAYNAME = 0x200;
        private byte[] _data;
        private string _fileName;
        private bool _isSupportFileTransfer2 = false;
        private ERROR_RESULT _lastError;
        IRemotePrintListener _listener;

        /// <summary>
        /// Work begins as soon as the object is built. The thread is a background thread, so it
        /// does not keep the process alive and printing ends with the process.
        /// </summary>
        public RemotePrint(byte[] data, string fileName, bool isSupportFileTransfer2, IRemotePrintListener listener = null)
        {
            _data = data;
            _fileName = fileName;
            _isSupportFileTransfer2 = isSupportFileTransfer2;
            _listener = listener;
            _lastError = ERROR_RESULT.ERROR_SUCCESS;

            Thread thr = new Thread(Run);
            thr.IsBackground = true;
            thr.Start();
        }

        public String ModuleName { get { return "RemotePrint"; } }

        /// <summary>
        /// Matches the parameterized thread delegate; objData receives null because Start is called
        /// without an argument.
        /// </summary>
        private void Run(Object objData)
        {
            if (null != _listener)
            {
                _listener.OnPrintReport(_fileName, _data, PrintStatus.Started, _lastError);
            }

            DoProcPrint();

            if (null != _listener)
            {
                _listener.OnPrintReport(_fileName, _data, PrintStatus.Ended, _lastError);
            }
        }

        private void DoProcPrint()
        {

            if (_data == null)
            {
                CLogger.LOG_ERR(ModuleName, "Incorrect data size -1");
                _lastError = ERROR_RESULT.ERROR_RMPRINT_INCORRECT_DATA;
                return;
            }

            // Without FileTransfer2 support, the data carries a 4-byte prefix before the header,
            // which is skipped. The data must hold that prefix plus the 20 header bytes.
            int toStripHeaderLen = 0;
            if (_isSupportFileTransfer2 == false)
            {
                toStripHeaderLen += 4;
            }

            if (_data.Length < toStripHeaderLen + PrintHeader.SIZE)
            {
                CLogger.LOG_ERR(ModuleName, "Incorrect data size {0}", _data.Length);
                _lastError = ERROR_RESULT.ERROR_RMPRINT_INCORRECT_DATA;
                return;
            }

            PrintHeader pHeader = new PrintHeader();
            // Write parses the header fields from the 20 bytes after the prefix.
            pHeader.Write(_data, toStripHeaderLen, PrintHeader.SIZE);
            CLogger.LOG_INFO(ModuleName, "print type:{0}", pHeader.type);
            switch (pHeader.type)
            {
                case (int)TscPrintType.TSC_PRINT_TYPE_XPS:
                case (int)TscPrintType.TSC_PRINT_TYPE_PDF:
                    {
                        // Keeps the name up to its first dot, or the whole name if it has none,
                        // and always adds .PDF, even for XPS: "report.v2.xps" becomes "report.PDF"
                        // in the current user's common data folder.
                        var indexOfOne = _fileName.IndexOf('.');
                        if (indexOfOne == -1)
                        {
                            indexOfOne = _fileName.Length;
                        }

                        string tempFilePath = Consts.COMMON_DATA_PATH_FOR_CURRENT_USER + '\\' + _fileName.Substring(0, indexOfOne) + ".PDF";

                        // The payload starts right after the header and runs header.size bytes,
                        // cut short to what the data holds.
                        if (SaveDataToFile(_data, toStripHeaderLen + PrintHeader.SIZE, (int)pHeader.size, tempFilePath))
                        {
                            DoRemotePrintFilePdf(tempFilePath, pHeader.type);
                        }
                    }
                    break;
                default:
                    _lastError = ERROR_RESULT.ERROR_RMPRINT_PRINT_TYPE_NOT_SUPPORT;
                    break;
            }

        }

        /// <summary>
        /// Creates or overwrites filePath. An out-of-range startPos falls back to 0, and the write
        /// length is the smaller of count and the bytes left: with 1000 bytes, start 24 and count
        /// 5000, 976 bytes are written.
        /// </summary>
        private bool SaveDataToFile(byte[] data, int startPos, int count, String filePath)
        {
            if (data == null || data.Length == 0)
            {
                CLogger.LOG_ERR(ModuleName, " Empty data..");
                _lastError = ERROR_RESULT.ERROR_RMPRINT_INCORRECT_DATA;
                return false;
            }

            if (String.IsNullOrEmpty(filePath))
            {
                CLogger.LOG_ERR(ModuleName, " Empty file path..");
                _lastError = ERROR_RESULT.ERROR_RMPRINT_INCORRECT_DATA;
                return false;
            }

            Stream nfStream = new FileStream(filePath, FileMode.Create);

            if (startPos < 0 || startPos >= data.Length)
            {
                startPos = 0;
            }
            nfStream.Write(data, startPos, Math.Min(data.Length - startPos, count));
            nfStream.Close();

            return true;
        }

        /// <summary>
        /// Returns false without touching _lastError when the path is empty or the file is missing.
        /// Otherwise it launches a viewer in print mode and, if one started, waits 10 seconds, then
        /// polls until the file can be opened for writing. The temporary file is deleted whether or
        /// not a viewer was found.
        /// </summary>
        protected bool DoRemotePrintFilePdf(string filePath, uint type)
        {
            if (String.IsNullOrEmpty(filePath))
            {
                return false;
            }

            if (!File.Exists(filePath))
            {
                return false;
            }

            bool result = true;
            System.Diagnostics.Process printHandle = null;
            if (type == (uint)TscPrintType.TSC_PRINT_TYPE_XPS)
            {
                if (!IsXPSViewerExist())
                {
                    CLogger.LOG_ERR(ModuleName, "No xpsrchvw");
                    _lastError = ERROR_RESULT.ERROR_RMPRINT_XPS_EXE_NOT_FOUND;
                    result = false;
                }
                else
                {
                    // /p asks the XPS viewer to print the file; the path is quoted so that spaces
                    // in it survive.
                    printHandle = System.Diagnostics.Process.Start("xpsrchvw.exe", "/p \"" + filePath + "\"");
                }
            }
            else
            {
                string adobePath = GetAdobeProductPath();
                if (!String.IsNullOrEmpty(adobePath) && File.Exists(adobePath))
                {
                    // Acrobat is started with /n and /p and the quoted path.
                    printHandle = System.Diagnostics.Process.Start(adobePath, "/n /p \"" + filePath + "\"");
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "Adobe info is not correct, user may not have Adobe");
                    _lastError = ERROR_RESULT.ERROR_RMPRINT_ADOBE_EXE_NOT_FOUND;
                    result = false;
                }
            }

            if (result)
            {
                Thread.Sleep(10000);

                String fileName = Path.GetFileName(filePath);
                // Spends up to 5 more seconds waiting for the viewer to release the file; the code
                // logs and carries on either way.
                if (IsAccessDenied(filePath))
                {
                    CLogger.LOG_DEBUG(ModuleName, "Task in progress({0})", fileName);
                    Thread.Sleep(100);
                }
                CLogger.LOG_INFO(ModuleName, "Task done({0})", fileName);

                // If the viewer is still running it is killed and awaited, then disposed, all
                // before the file is deleted.
                if (printHandle != null)
                {
                    if (!printHandle.HasExited)
                    {
                        printHandle.Kill();
                        printHandle.WaitForExit();
                    }
                    printHandle.Dispose();
                }
            }

            File.Delete(filePath);

            return result;
        }

        /// <summary>
        /// Tries to open the file for writing every interval ms until a try succeeds or more than
        /// duration ms have passed. Returns true only when every try failed for the whole window; a
        /// first-try success leaves spent at 0 and returns false. Only IOException counts as a
        /// failed try, and other exceptions from File.Open reach the caller.
        /// </summary>
        private bool IsAccessDenied(string filePath, int duration = ACCESS_VIOLATION_CHECK_DURATION, int interval = ACCESS_VIOLATION_CHECK_INTERVAL)
        {
            int st = Environment.TickCount;
            int spent = 0;
            bool result = false;
            do
            {
                try
                {
                    FileStream fileStream = File.Open(filePath, FileMode.Open, FileAccess.Write, FileShare.Write);
                    fileStream.Close();
                }
                catch (IOException)
                {
                    Thread.Sleep(interval);
                    // continue jumps to the while test, and that test is where spent is updated.
                    continue;
                }
                break;
            }
            while ((spent = (Environment.TickCount - st)) <= duration);

            if (spent > duration)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Returns the default value of the Acrobat key with leading and trailing quotes removed,
        /// or an empty string when the key cannot be opened.
        /// </summary>
        public static String GetAdobeProductPath()
        {

            string adobePath = "";
            CRegistry cr = new CRegistry(RegistryHive.ClassesRoot, "");
            if (cr.SetRootPath(REG_PDF_EXE_PATH))
            {
                adobePath = cr.GetStringValue("");
            }

            return adobePath.Trim('"');
        }

        /// <summary>
        /// Treats the viewer as present when SHGetFileInfo, asked for the display name of
        /// xpsrchvw.exe in the system directory, returns nonzero.
        /// </summary>
        public static bool IsXPSViewerExist()
        {
            bool exist = false;
            String xpsPath = Environment.SystemDirectory + @"\xpsrchvw.exe";

            SHFILEINFO shfi = new SHFILEINFO();
            var ret = SHGetFileInfo(xpsPath,
                               FILE_ATTRIBUTE_NORMAL,
                               ref shfi,
                               (uint)Marshal.SizeOf(shfi),
                               SHGFI_DISPLAYNAME);
            if (ret != IntPtr.Zero)
            {
                exist = true;
            }

            return exist;
        }
    }




}
