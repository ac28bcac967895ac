/*
 * Static logging front end. The LOG_* calls format a line carrying a category number, a timestamp,
 * the process label and the module name, then queue it. One background thread drains the queues
 * and passes each line to the handler chosen by Init: a named pipe, a file, a BidirectionalSocket
 * or an SRAPIHandler. Init must run first, because LOG_ASIS drops lines while no main handler is
 * connected. Flag files under Consts.LOG_PATH switch debug and KBD lines on, and a module listed
 * there with level -1 has its lines sent to a second per-process file instead.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Security.Cryptography;
using System.Text;
using System.Globalization;
using System.Diagnostics;
using System.Threading;
using solmetix.Communication;
using solmetix.Utilities;
using solmetix.definitions;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Windows.Threading;
using System.Linq;
using solmetix.SRRemoteOP;
using System.Text.Json.Nodes;
using static solmetix.Log.CLogger;

namespace solmetix.Log
{
    /// <summary>
    /// All state is static, so one logger configuration and one drain thread serve the whole
    /// process.
    /// </summary>
    public class CLogger
    {
        public static string LogServerName
        {
            // The pipe name joins the project code and the session id, e.g. StrwincltLogPipeSTB001
            // for session 1, so each session gets its own pipe name.
            get { return string.Format("StrwincltLogPipe{0}{1}", Consts.DEFAULT_DVM_PROJECT_CODE, Kernel32.GetSessionId()); }
        }
        /// <summary>
        /// Fills the [..] field of every line; it stays empty until Init sets it.
        /// </summary>
        private static string _processId = "";
        //logger worker thread variables
        static bool _isStop = false;
        /// <summary>
        /// Created only by the first successful Init; later Init calls reuse the running thread.
        /// </summary>
        static Thread _logThread;
        /// <summary>
        /// Taken around each enqueue in LOG_ASIS and each dequeue on the drain thread, on top of
        /// the queues' own thread safety.
        /// </summary>
        static private readonly object _lockObj = new object();
        /// <summary>
        /// _logQueue feeds the main handler; _localLogQueue below feeds the per-process debug file.
        /// </summary>
        static ConcurrentQueue<string> _logQueue = new ConcurrentQueue<string>();
        static ConcurrentQueue<string> _localLogQueue = new ConcurrentQueue<string>();
        //logger handler
        static CLoggerHandler _logger;
        /// <summary>
        /// Stays null unless the debug file listed at least one module when Init ran.
        /// </summary>
        static CLoggerHandler _loggerLocal;

        /// <summary>
        /// Maps a module name to the level read from the debug file; only a level of -1 has any
        /// effect, in LOG_MSG.
        /// </summary>
        private static Dictionary<string, int> _moduleVerbosity = new Dictionary<string, int>();
        private const string DEBUG_FILE = "debug.dvm";
        private const string DEBUG_FILE_KBD = "debugKBD.dvm";
        private static bool DebugLog = false;  // Debug flag to logging flag will reduce the performance.
        private static bool DebugKDB = false;  // Debug flag to logging KBD. KDB flag will reduce the performance.

        /// <summary>
        /// The last line logged under the NET module name (CATEGORY.NET).
        /// </summary>
        private static string _lastNetLine = "";

        /// <summary>
        /// Module names a caller can read the last line of (GetLastLoggedLineInCategory).
        /// </summary>
        public enum CATEGORY
        {
            NET,
        }

        /// <summary>
        /// The last line logged under the module name; empty when there is none.
        /// </summary>
        public static string GetLastLoggedLineInCategory(string category)
        {
            // The argument is compared with the enum member's name, so a caller passes "NET". Any
            // other string, including null, returns empty.
            return category == nameof(CATEGORY.NET) ? _lastNetLine : "";
        }

        // debug modules. If module is not here, use default log level 
        public const string MODULE_KIBANA_HELPER = "KibanaHelper";
        public const string MODULE_REMOTE_MIC_MANAGER = "RemoteMicMgr";
        public const string MODULE_MEDIA_MANAGER = "MediaMgr";
        public const string MODULE_VIDEO_PLAYER = "VdoPlay";

        /// <summary>
        /// param must be a BidirectionalSocket or an SRAPIHandler for the two socket types.
        /// Otherwise the as cast yields null, and that handler's Connect returns false. When
        /// Connect fails, Init returns false and leaves _logger null. An unknown type throws
        /// ArgumentException after the debug flags and the process label are already set.
        /// </summary>
        public static bool Init(LOG_TYPE type, string processId, object param = null)
        {
            bool retVal = false;

            // Runs first because the local-file decision below reads the module table that this
            // call fills.
            InitDebugFlags();
            _processId = processId;
            switch (type)
            {
                case LOG_TYPE.IPC_LOGGER:
                    _logger = new CIPCLogger(LogServerName);
                    break;
                case LOG_TYPE.FILE_LOGGER:
                    // InitFile may move a file from an earlier day aside before the handler opens
                    // the path.
                    _logger = new CFileLogger(InitFile());
                    break;
                case LOG_TYPE.SOCKET_LOGGER:
                    _logger = new CSocketLogger(param as BidirectionalSocket);
                    break;
                case LOG_TYPE.BK_SOCKET_LOGGER:
                    _logger = new CBkSocketLogger(param as SRAPIHandler);
                    break;
                default:
                    throw new ArgumentException(string.Format("undefined log type {0}", type));
            }

            if (_logger.Connect() == false)
            {
                retVal = false;
                // While _logger is null, LOG_ASIS discards every line until a later Init succeeds.
                _logger = null;
            }
            else
            {
                //further init logger for local when verbosity module setting found
                if (_moduleVerbosity.Count > 0)
                {
                    // The name uses the OS process id, e.g. dbg_4312.txt for process 4312, in the
                    // same folder as the main log file.
                    _loggerLocal = new CFileLogger(InitFile(string.Format("dbg_{0}.txt", Process.GetCurrentProcess().Id)));
                    _loggerLocal.Connect();
                }

                // init log queue
                if (_logThread == null)
                {
                    // A background thread does not keep the process alive on exit; Stop asks it to
                    // end.
                    _logThread = new Thread(LogThreadHandler);
                    _logThread.IsBackground = true;
                    _logThread.Start();
                }
                retVal = true;
            }

            return retVal;
        }

        /// <summary>
        /// Sets the flag the drain loop checks, waits up to 5000 ms for the loop to end, then
        /// disposes the main handler. Lines still queued when the loop exits are not written.
        /// _isStop is not reset and _logThread is kept, so a later Init does not start a new drain
        /// thread.
        /// </summary>
        public static void Stop()
        {
            _isStop = true;
            _logThread?.Join(5000);

            _logger?.Dispose();
        }

        /// <summary>
        /// Each line of the debug file reads module,level; for example "MediaMgr,-1" stores
        /// MediaMgr with -1. Reading stops at the first line that has no comma or a module name
        /// longer than 16 characters. A level that doesn't parse as an int is skipped. A repeated
        /// module name makes Add throw; the empty catch swallows it, and reading ends with the
        /// entries stored so far.
        /// </summary>
        private static void InitDebugFlags()
        {
            string basePath = Consts.LOG_PATH;
            string file = $"{basePath}{DEBUG_FILE}";
            //for debug with module verbosity check
            if (File.Exists(file))
            {
                // Debug lines are enabled by the file merely existing, even when it is empty or
                // has no valid entries.
                DebugLog = true;
                try
                {
                    foreach (string s in System.IO.File.ReadLines(file))
                    {
                        //each line format -> CLogger,-1
                        string[] kv = s.Split(',');
                        int verbose = 0;
                        //only work on subordinate verbosity check for avoid performance issue
                        if (kv.Length <= 1 || kv[0].Length > 16)
                        {
                            break;
                        }

                        if (int.TryParse(kv[1], out verbose))
                        {
                            _moduleVerbosity.Add(kv[0], verbose);
                        }
                    }
                }
                catch (Exception)
                {

                }
            }

            //for debug with KBD flag
            file = $"{basePath}{DEBUG_FILE_KBD}";
            // Only the KBD file's existence counts; its contents are never read.
            if (File.Exists(file))
            {
                DebugKDB = true;
            }
        }

        /// <summary>
        /// The path sits under CommonApplicationData, the product folder and the user name, with
        /// src_v4.txt as the default name. An existing file last written on a different month and
        /// day is renamed with that MMdd appended, so a fresh file starts. Debug flag files, in
        /// contrast, are read from Consts.LOG_PATH.
        /// </summary>
        private static string InitFile(string filename = null)
        {
            string programData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            string dirPath = programData + @"\Selrono\" + Consts.FOLDER_NAME + @"\" + Environment.UserName + @"\log\";
            string file = dirPath + String.Format("src_v4.txt");
            if (!string.IsNullOrEmpty(filename))
            {
                file = dirPath + filename;
            }

            if (File.Exists(file))
            {
                //log file backup procedure per day
                string lastLogDate = File.GetLastWriteTime(file).ToString("MMdd");
                // Only month and day are compared, so a file last written on the same month and
                // day of an earlier year is kept as the current file.
                if (lastLogDate != DateTime.Now.ToString("MMdd"))
                {
                    string bkFile = file + "." + lastLogDate;

                    //clean up exist bkfile
                    if (File.Exists(bkFile))
                    {
                        // File.Move throws when the target already exists, so an older backup with
                        // the same suffix is removed first.
                        File.Delete(bkFile);
                    }
                    File.Move(file, bkFile);
                }
            }

            return file;
        }

        /// <summary>
        /// Each pass takes at most one line from each queue, main queue first, and sleeps only when
        /// neither queue gave a line. _logger is copied into a local, so an Init running at the
        /// same time cannot swap the handler in the middle of a pass.
        /// </summary>
        private static void LogThreadHandler()
        {
            while (_isStop == false)
            {
                bool recvData = false;

                ////check log queue firstly
                CLoggerHandler logger = _logger;
                if (logger != null && _logQueue.Count > 0)
                {
                    string content = "";
                    lock (_lockObj)
                    {
                        // Only this thread dequeues, so once Count > 0 has been seen, TryDequeue
                        // succeeds and content holds that line.
                        if (_logQueue.TryDequeue(out var outputData))
                        {
                            content = outputData;
                        }
                    }
                    logger.WriteLog(content);
                    recvData = true;
                }
                //check local log queue secondarily
                if (_localLogQueue != null && _localLogQueue.Count > 0)
                {
                    string content = "";
                    lock (_lockObj)
                    {
                        if (_localLogQueue.TryDequeue(out var outputData))
                        {
                            content = outputData;
                        }
                    }
                    _loggerLocal.WriteLog(content);
                    recvData = true;
                }
                if (recvData == false)
                {
                    // The short sleep keeps the idle loop from spinning a core.
                    Thread.Sleep(1);
                }
            }
        }

        //public api for debug log
        public static void LOG_DEBUG(string moduleName, string fmt, params object[] arg)
        {
            // Returns before formatting, so disabled debug calls cost no string.Format.
            if (DebugLog == false)
            {
                return;
            }
            // fmt is passed through unformatted when there are no args, so braces in a plain
            // message cannot make string.Format throw. With args, a malformed fmt throws
            // FormatException to the caller.
            string msg = (arg != null && arg.Length > 0) ? (string.Format(fmt, arg)) : (fmt);
            LOG_MSG(LogCategory.Debug, moduleName, msg);
        }

        //public api for regular log
        public static void LOG_INFO(string moduleName, string fmt, params object[] arg)
        {
            string msg = (arg != null && arg.Length > 0) ? (string.Format(fmt, arg)) : (fmt);
            LOG_MSG(LogCategory.Info, moduleName, msg);
        }

        //pulbic api for error log
        public static void LOG_ERR(string moduleName, string fmt, params object[] arg)
        {
            string msg = (arg != null && arg.Length > 0) ? (string.Format(fmt, arg)) : (fmt);
            LOG_MSG(LogCategory.Error, moduleName, msg);
        }

        //public api for warning log
        public static void LOG_WARN(string moduleName, string fmt, params object[] arg)
        {
            string msg = (arg != null && arg.Length > 0) ? (string.Format(fmt, arg)) : (fmt);
            LOG_MSG(LogCategory.Warning, moduleName, msg);
        }

        //pulbic api for KBD Log
        public static void DEBUG_KBD(string moduleName, string fmt, params object[] arg)
        {
            if (DebugKDB == false)
            {
                return;
            }
            string msg = (arg != null && arg.Length > 0) ? (string.Format(fmt, arg)) : (fmt);
            LOG_MSG(LogCategory.KBD, moduleName, msg);
        }

        /// <summary>
        /// Queues msg unchanged. The line is discarded while _logger is null, even when toLocal
        /// selects the local queue.
        /// </summary>
        public static void LOG_ASIS(string msg, bool toLocal = false)
        {
            if (_logger != null)
            {
                lock (_lockObj)
                {
                    if (toLocal == true)
                    {
                        _localLogQueue.Enqueue(msg);
                    }
                    else
                    {
                        _logQueue.Enqueue(msg);
                    }
                }
            }
        }

        /// <summary>
        /// No callstack output.
        /// Please use one of the following:
        ///     CLogger.LOG_DEBUG
        ///     CLogger.LOG_INFO
        ///     CLogger.LOG_WARN
        ///     CLogger.LOG_ERR
        /// </summary>
        public static void LOG_CALL_STACK(string moduleName, int level = 1, string msg = "")
        {
        }   

        private static void LOG_MSG(LogCategory category, string module, string msg)
        {
            // The fixed en-US culture keeps month abbreviations in English whatever the user's
            // locale.
            string now = DateTime.Now.ToString("MMM dd HH:mm:ss.fff", new CultureInfo("en-US"));
            // The layout is <category number>, timestamp, [process label], the module left-aligned
            // in 12 columns, then msg and \n. For example, module "VdoPlay" becomes "(VdoPlay
            // )"; longer names are not cut.
            string log = String.Format("<{0}>{1} [{2}]:({3,-12}) {4}" + "\n", (int)category, now, _processId, module, msg);
            bool tolocal = false;
            // Only level -1 diverts the line. A diverted line goes to the local queue alone, not
            // to the main handler.
            if (_moduleVerbosity.TryGetValue(module, out int moduleLevel) && moduleLevel == -1)
            {
                // if moduleName is found and gloablSwitch found, enable the debug log
                tolocal = true;
            }
            // Keeps the raw msg, without the header, for GetLastLoggedLineInCategory.
            if (module == nameof(CATEGORY.NET))
                _lastNetLine = msg;
            LOG_ASIS(log, tolocal);
        }
    }

    //Base Log handler
    abstract class CLoggerHandler : IDisposable
    {
        /// <summary>
        /// Init keeps a handler only when Connect returns true. LogThreadHandler then calls
        /// WriteLog with one formatted line at a time.
        /// </summary>
        public abstract bool Connect();
        public abstract void WriteLog(string msg);
        public abstract void Dispose();
    }

    //IPC Log named pipe handler
    class CIPCLogger : CLoggerHandler
    {
        private string pipeName;
        private NamedPipeClientStream pipeClient;

        public CIPCLogger(string pipeName)
        {
            this.pipeName = pipeName;
        }

        /// <summary>
        /// The client is created once and reused on later calls. Connect(1000) waits up to one
        /// second for the pipe server and throws if none answers, which is reported as false.
        /// </summary>
        public override bool Connect()
        {
            try
            {
                if (pipeClient == null)
                {
                    pipeClient = new NamedPipeClientStream(pipeName);
                }
                pipeClient.Connect(1000);
                return true;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Each line is sent with a trailing NUL byte. As async void, the method returns to the
        /// drain thread at the await, without waiting for the write. Lines are dropped while the
        /// pipe is not connected, and write errors are swallowed.
        /// </summary>
        public override async void WriteLog(string msg)
        {
            var bytes = Encoding.UTF8.GetBytes(msg + "\0");
            try
            {
                if (pipeClient.IsConnected)
                {
                    await pipeClient.WriteAsync(bytes, 0, bytes.Length);
                }
            }
            catch (Exception)
            {
                // it's over heat to display it
            }
        }

        /// <summary>
        /// Setting pipeClient to null lets a later Connect build a new client.
        /// </summary>
        public override void Dispose()
        {
            if (pipeClient != null)
            {
                pipeClient.Close();
                pipeClient.Dispose();
                pipeClient = null;
            }
        }
    }

    //File Log handler
    class CFileLogger : CLoggerHandler
    {
        private string fileName;
        private StreamWriter sw;
        public CFileLogger(string fileName)
        {
            this.fileName = fileName;
        }

        /// <summary>
        /// Creates the folder and an empty file when missing, then opens a StreamWriter in append
        /// mode, so existing content is kept.
        /// </summary>
        public override bool Connect()
        {
            try
            {
                string dirPath = Path.GetDirectoryName(fileName);
                if (!Directory.Exists(dirPath))
                {
                    Directory.CreateDirectory(dirPath);
                }
                if (!File.Exists(fileName))
                {
                    File.Create(fileName).Close();
                }
                sw = new StreamWriter(fileName, true);
                return true;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }

        public override void WriteLog(string msg)
        {
            // Nothing is written until Connect has succeeded.
            if (sw == null)
            {
                return;
            }
            // Runs through the Dispatcher of whichever thread calls this. On the logger thread
            // that is a new Dispatcher. Invoke returns after the line is written and flushed.
            Dispatcher.CurrentDispatcher.Invoke(() =>
            {
                sw.Write(msg);
                sw.Flush();
            });
        }

        /// <summary>
        /// Flushes before closing so buffered text reaches the file; afterwards, with sw null,
        /// WriteLog does nothing.
        /// </summary>
        public override void Dispose()
        {
            if (sw != null)
            {
                sw.Flush();
                sw.Close();
                sw.Dispose();
                sw = null;
            }
        }
    }

    //Socket Log handler
    class CSocketLogger : CLoggerHandler
    {
        private BidirectionalSocket _socket;
        private bool _isV3RunAsBackgroundMode;

        public CSocketLogger(BidirectionalSocket internalSocket)
        {
            _socket = internalSocket;
            // Read once, at construction: the App's background-mode flag fixes the wire format for
            // this handler's lifetime. It is false when the current application is not an App.
            _isV3RunAsBackgroundMode = (System.Windows.Application.Current as App)?.IsV3InBackgroundMode ?? false;
        }

        /// <summary>
        /// A server-role socket counts as connected at once; otherwise the socket's own connection
        /// must be up. A null socket gives false.
        /// </summary>
        public override bool Connect()
        {
            bool retVal = false;

            if (_socket?.Role == BidirectionalSocket.RoleType.Server)
            {
                retVal = true;
            }
            else if (_socket?.SelfSocketData.socket.Connected == true)
            {
                retVal = true;
            }

            return retVal;
        }

        public override async void WriteLog(string msg)
        {
            if (_socket == null)
            {
                return;
            }

            // In background mode the line goes as JSON through RelaySend; otherwise it goes as
            // UTF-8 bytes tagged UIReqTag.Log through Send. Both results are discarded, so the
            // drain thread does not wait on them.
            if (_isV3RunAsBackgroundMode)
            {
                string packInJson = PackLogRequestInJson(msg);
                _ = _socket.RelaySend(packInJson);
            }
            else
            {
                var bytes = Encoding.UTF8.GetBytes(msg);
                _ = _socket.Send(bytes, bytes.Length, UIReqTag.Log);
            }
        }

        public override void Dispose()
        {
            if (_socket != null)
            {
                _socket.Close();
                _socket = null;
            }
        }

        /// <summary>
        /// For example, msg "hi\n" becomes {"Request":&lt;Log tag as int&gt;,"Data":"hi\n"}, with
        /// the newline JSON-escaped inside the string.
        /// </summary>
        private string PackLogRequestInJson(string msg)
        {
            JsonNode obj = new JsonObject();
            obj["Request"] = (int)UIReqTag.Log;
            obj["Data"] = msg;
            return obj.ToJsonString();
        }
    }

    class CBkSocketLogger : CLoggerHandler
    {
        private SRAPIHandler _handler;

        public CBkSocketLogger(SRAPIHandler handler)
        {
            _handler = handler;
        }

        /// <summary>
        /// Both IsAlive and IsRunning must return true; a null handler gives false.
        /// </summary>
        public override bool Connect()
        {
            return _handler?.IsAlive() == true && _handler?.IsRunning() == true;
        }

        public override async void WriteLog(string msg)
        {
            if (_handler == null || _handler.IsAlive() == false)
            {
                return;
            }

            // Trailing newlines added by LOG_MSG are stripped, e.g. "x\n" becomes "x". Each send
            // rechecks only IsAlive.
            _handler.SendLog(msg.TrimEnd('\n'));
        }

        public override void Dispose()
        {
            // Disposes the SRAPIHandler that Init passed in, so this handler owns it from then on;
            // CSocketLogger likewise closes its socket.
            _handler?.Dispose();
        }
    }
}
