/*
 * Runs file transfer tasks for one session, keyed by file ID in _tasks and guarded by _taskLock.
 * Tasks arrive two ways: the listener overload of AddTask builds and starts a task at once under a
 * key made from the clock, while the five-argument AddTask only queues an FTCActionInfo under
 * _actionLock, and the worker loop in Run later turns it into a self-closing upload or download
 * task keyed by the caller's file ID. The session control manager is given this object as its
 * listener, and OnFTCDataReceived and OnFTCDataSentFailed read fileID and request from each JSON
 * header to hand the packet to the task with that ID. Run also stops and removes self-closing
 * tasks once they stop running. StartManager starts the loop, and StopManager, Destroy and Restart
 * each tear things down in a different order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using static solmetix.Utilities.Win32;
using solmetix.Utilities;
using solmetix.Log;
using solmetix.Common;
using System.Windows.Interop;

namespace solmetix.Sessions.FTC
{
    public class FTCTaskMgr : BaseThread, IDisposable, ILogSource, IFTCSessionDataListener, IFTCTaskSessionListener
    {
        public virtual string ModuleName { get { return GetType().Name; } }

        private string _sessionID;
        private string _sessionKey;
        private string _serverName;
        private string _serverUUID;

        /// <summary>
        /// Kept so Restart can hand the same connection info to the new session control manager it
        /// builds.
        /// </summary>
        private ConnectInfo _connectInfo;
        private FTCSessionCtrlMgr _sessionCtrlMgr;
        private IFTCSessionInfoProvider _sessionInfoProvider;
        /// <summary>
        /// Set true only by StopManager; once set, both data callbacks drop every packet.
        /// </summary>
        private bool _stopping;

        /// <summary>
        /// If the first Data Packet is required.
        /// </summary>
        public bool EnableFirstDataPacket { get; set; }

        /// <summary>
        /// 对各个task的管理
        /// </summary>
        private Dictionary<string, FTCTaskBase> _tasks = new Dictionary<string, FTCTaskBase>();
        /// <summary>
        /// A Mutex is owned by the thread that takes it, so each WaitOne below is paired with
        /// ReleaseMutex on the same thread in a finally block.
        /// </summary>
        private Mutex _taskLock = new Mutex();

        /// <summary>
        /// 引发task变化的事件队列
        /// </summary>
        private Queue<FTCActionInfo> _actions = new Queue<FTCActionInfo>();
        /// <summary>
        /// Shared between callers of the five-argument AddTask and PopAction on the worker thread.
        /// </summary>
        private Mutex _actionLock = new Mutex();

        /// <summary>
        /// Control whether to enable data compress
        /// </summary>
        private bool _enableDataCompress = true;

        /// <summary>
        /// Throws ArgumentNullException for a null connectInfo or provider, then builds and starts
        /// the session control manager with this object as its listener; the worker thread itself
        /// does not start until StartManager.
        /// </summary>
        public FTCTaskMgr(string sessionID, 
            string sessionKey, 
            ConnectInfo connectInfo, 
            IFTCSessionInfoProvider provider,
            string serverName = "", string serverUuid ="")
        {
            if (connectInfo == null) { throw new ArgumentNullException("connectInfo"); }
            if (provider == null) { throw new ArgumentNullException("provider"); }

            _sessionID = sessionID;
            _sessionKey = sessionKey;
            _connectInfo = connectInfo.Copy();
            _sessionInfoProvider = provider;

            _serverName = serverName;
            _serverUUID = serverUuid;

            _sessionCtrlMgr = new FTCSessionCtrlMgr(_sessionID, _sessionKey, _serverName, _serverUUID);
            _sessionCtrlMgr.SetSessionInfoProvider(_sessionInfoProvider);
            _sessionCtrlMgr.SetSessionCtrlListener(this);
            _sessionCtrlMgr.SetConnectionInfo(_connectInfo);
            _sessionCtrlMgr.StartManager();
        }

        /// <summary>
        /// The session control manager is disposed before the tasks, and each task is stopped with
        /// Stop and Join rather than StopTask before being disposed.
        /// </summary>
        public void Dispose()
        {
            CLogger.LOG_DEBUG(ModuleName, "destroy start++");

            if (_sessionCtrlMgr != null) { _sessionCtrlMgr.Dispose(); }

            //销毁所有task
            foreach (var x in _tasks)
            {
                x.Value.Stop();
                x.Value.Join();
                x.Value.Dispose();
            }
            _tasks.Clear();

            CLogger.LOG_DEBUG(ModuleName, "destroy end--");
        }

        /// <summary>
        /// Only the stored values change; the session control manager already running keeps the
        /// strings it was built with, and a new one gets these only through Restart.
        /// </summary>
        public void SetServerInfo(string ServerName, string ServerUUID)
        {
            _serverName     =   ServerName;
            _serverUUID     =   ServerUUID;
        }

        #region IFTCSessionDataListener
        /// <summary>
        /// Returns true on every path, whether the packet was routed, ignored or failed to parse.
        /// </summary>
        public bool OnFTCDataReceived(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
        {
            if ((IsRunning() == false) || IsStopRunning()) {
                CLogger.LOG_DEBUG(ModuleName, "FTCTaskMgr is stop running, ignore this ftc data, \n, "
                    + Encoding.ASCII.GetString(jsonData));
                return true;
            }

            if (_stopping) {
                CLogger.LOG_DEBUG(ModuleName, "FTCTaskMgr is stop running, ignore this ftc data, \n, "
                    + Encoding.ASCII.GetString(jsonData));
                return true;
            }

            try {
                if (jsonData == null) { throw new Exception("data is null"); }

                // The header is decoded as UTF-8; a missing fileID or request throws, and the
                // catch below logs it.
                var jsonInfo = new JsonInfoExt(Encoding.UTF8.GetString(jsonData));

                JsonNode fileIDJnode = jsonInfo.GetRoot();
                if (fileIDJnode["fileID"] == null) { throw new Exception("\"" + "fileID" + "\" empty"); }
                string fileID = fileIDJnode["fileID"].GetValue<string>();

                JsonNode requestJnode = fileIDJnode;
                if (requestJnode["request"] == null) { throw new Exception("\"" + "request" + "\" empty"); }
                string request = requestJnode["request"].GetValue<string>();
                // Responses to closeFile and cancelFile are dropped here and never reach a task.
                if ((request == "closeFile") || (request == "cancelFile")) {
                    CLogger.LOG_DEBUG(ModuleName, "ignore ID[" + fileID + "] request[" + request + "] response");
                    return true;
                }

                // If OnDataReceived throws, the mutex is released before the catch below runs.
                _taskLock.WaitOne();
                try {
                    if (_tasks.ContainsKey(fileID)) {
                        // The task's handler runs while _taskLock is held, so a slow handler holds
                        // up AddTask, StopTask, GetErrorString and the other callback.
                        _tasks[fileID].OnDataReceived(jsonDataLen, jsonData, dataLen, data);
                    } else {
                        CLogger.LOG_ERR(ModuleName, "can not find [" + fileID + "] obj");
                    }
                }
                finally {
                    _taskLock.ReleaseMutex();
                }
            }
            catch (Exception ex) {
                CLogger.LOG_ERR(ModuleName, "failed to parse response data, " + ex.Message);
            }

            return true;
        }

        /// <summary>
        /// Does the same routing as OnFTCDataReceived for packets that failed to send, but returns
        /// silently when stopping and requires fileID and request to be JSON strings.
        /// </summary>
        public void OnFTCDataSentFailed(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data)
        {
            if ((IsRunning() == false) || IsStopRunning()) { return; }
            if (_stopping) { return; }

            try {
                if (jsonData == null) { throw new Exception("data is null"); }
                //Remove json extra info
                for (int i=jsonData.Length-1; i >= 0; i--) {
                    if (jsonData[i] == 0) { jsonData[i] = (byte)' '; } else { break; }
                }

                var json1 = JsonDocument.Parse(System.Text.Encoding.UTF8.GetString(jsonData));
                JsonElement root = json1.RootElement;

                // GetProperty throws when the key is missing, and the catch below logs that.
                if (root.GetProperty("fileID").ValueKind != JsonValueKind.String) { throw new Exception("\"fileID\" not string"); }
                string fileID = root.GetProperty("fileID").GetString();
                if (root.GetProperty("request").ValueKind != JsonValueKind.String) { throw new Exception("\"request\" not string"); }
                string request = root.GetProperty("request").GetString();
                if ((request == "closeFile") || (request == "cancelFile")) {
                    CLogger.LOG_DEBUG(ModuleName, "ignore ID[" + fileID + "] request[" + request + "] sending failed");
                    return;
                }

                _taskLock.WaitOne();
                try {
                    if (_tasks.ContainsKey(fileID)) {
                        _tasks[fileID].OnDataSentFailed(jsonDataLen, jsonData, dataLen, data);
                    } else {
                        CLogger.LOG_ERR(ModuleName, "can not find [" + fileID + "] obj for sending failed");
                    }
                }
                finally {
                    _taskLock.ReleaseMutex();
                }
            }
            catch (Exception ex) {
                CLogger.LOG_ERR(ModuleName, "failed to parse response data, " + ex.Message);
            }
        }
        #endregion

        #region IFTCTaskSessionListener
        /// <summary>
        /// These listener members forward to whatever _sessionCtrlMgr currently holds, which
        /// Restart replaces; IsAvailable is also checked by Run before removing finished tasks.
        /// </summary>
        public bool IsAvailable()
        {
            return _sessionCtrlMgr.IsAvailable();
        }

        public void CancelRequst(object dataOwner)
        {
            _sessionCtrlMgr.CancelRequest(dataOwner);
        }

        public int GetMaxSessionCount()
        {
            return _sessionCtrlMgr.GetMaxSessionCnt();
        }

        public bool SendData(int jsonLen, byte[] json, int dataLen, byte[] data, object dataOwner)
        {
            return _sessionCtrlMgr.SendFTCData(jsonLen, json, dataLen, data, dataOwner);
        }

        public void SendCmdToMainSession(int jsonLen, byte[] json)
        {
            _sessionCtrlMgr.SendFTCCmdToMainSession(jsonLen, json);
        }
        #endregion


        /// <summary>
        /// Each pass takes at most one queued action and sleeps 100 ms twice, so queued actions
        /// start at most about five per second.
        /// </summary>
        protected override void Run()
        {
            FTCActionInfo info;
            List<string> deleteObjs = new List<string>();
            while (!IsStopRunning()) {
                //任务队列轮询，根据任务变化增删对应操作任务
                if (PopAction(out info)) {
                    if (info != null) DispatchAction(info);
                }

                //删除任务队列已经完成的任务
                deleteObjs.Clear();
                Thread.Sleep(100);
                // Finished self-closing tasks are removed only while this thread runs and the
                // session is available; otherwise their IDs are simply gathered again on the next
                // pass.
                GetSelfCloseFileID(out deleteObjs);
                if (IsRunning() && IsAvailable()) {
                    foreach (var delObj in deleteObjs) {
                        StopTask(delObj);
                    }
                }

                Thread.Sleep(100);
            }

            // On exit, every self-closing task is stopped and removed whether or not it has
            // finished, while tasks without SelfClose stay in _tasks.
            CLogger.LOG_INFO(ModuleName, "[{0}({1})]CFTCTaskManager::Run break and clear", _serverName, _serverUUID);
            deleteObjs.Clear();
            // Reads _tasks under _taskLock, which is released before StopTask takes the lock
            // itself for each removal.
            _taskLock.WaitOne();
            try {
                foreach (var item in _tasks) {
                    if (item.Value.SelfClose) {
                        deleteObjs.Add(item.Key);
                    }
                }
            }
            finally {
                _taskLock.ReleaseMutex();
            }

            CLogger.LOG_INFO(ModuleName, "[{0}({1})] CFTCTaskManager::Run stop tasks..", _serverName, _serverUUID);
            if (deleteObjs.Count > 0) {
                foreach (var item in deleteObjs) {
                    StopTask(item);
                }
            }

            CLogger.LOG_INFO(ModuleName, "[{0}({1})] CFTCTaskManager::Run--", _serverName, _serverUUID);
        }

        /// <summary>
        /// 添加任务
        /// </summary>
        /// <param name="type"></param>
        /// <param name="fileName"></param>
        /// <param name="fromFolder"></param>
        /// <param name="toFolder"></param>
        /// <param name="pProgressListener"></param>
        /// <returns></returns>
        public string AddTask(FTC_TASK_TYPE type, string fileName, string fromFolder, string toFolder, IFTCTaskProgressListener pProgressListener)
        {
            // Any type other than DOWNLOAD_FILEBASIC makes an upload task, and the returned key is
            // the ID that StopTask and GetErrorString take.
            FTCTaskBase task;
            if (type != FTC_TASK_TYPE.DOWNLOAD_FILEBASIC)
                task = new FTCTaskUpload(this, pProgressListener);
            else
                task = new FTCTaskDownload(this, pProgressListener);
            task.FileName = fileName;
            task.SourceFolder = fromFolder;
            task.DestFolder = toFolder;
            task.EnableFirstDataPacket = EnableFirstDataPacket;

            _taskLock.WaitOne();
            try {
                // On a clash the loop sleeps 100 ms and retries while still holding _taskLock, so
                // callbacks and other callers wait as well.
                string key = string.Format("{0}", GetTimeStamp());
                while (_tasks.ContainsKey(key)) {
                    Thread.Sleep(100);
                    key = string.Format("{0}", GetTimeStamp());
                }
                task.FileID = key;
                task.EnableDataCompress(_enableDataCompress);
                // The task is started before it is added, both under the lock, so no callback can
                // find the key before the task is running.
                task.Start();
                _tasks.Add(key, task);
                return key;
            }
            finally {
                _taskLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// 添加任务（资源文件管理器的操作，包括文件拖放功能以及复制粘贴功能的 ）
        /// </summary>
        /// <param name="type">任务类型</param>
        /// <param name="fileID">任务 ID</param>
        /// <param name="fileName">文件名字</param>
        /// <param name="fileSRCPath">来源的文件路径</param>
        /// <param name="fileSRSPath">目标的文件路径</param>
        public void AddTask(FTC_TASK_TYPE type, string fileID, string fileName, string fileSRCPath, string fileSRSPath)
        {
            // Only queues the request, and the worker thread builds and starts the task on a later
            // pass using the caller's fileID as key. DispatchAction drops any type other than the
            // four copy and drag types without making a task.
            _actionLock.WaitOne();
            FTCActionInfo item = new FTCActionInfo();
            item.TaskType = type;
            item.FileID = fileID;
            item.FileName = fileName;
            item.SRCPath = fileSRCPath;
            item.SRSPath = fileSRSPath;
            _actions.Enqueue(item);

            _actionLock.ReleaseMutex();
        }

        /// <summary>
        /// 结束任务
        /// </summary>
        /// <param name="taskID"></param>
        /// <returns></returns>
        public bool StopTask(string taskID)
        {
            // Returns false for an unknown or already removed ID, so a second call for the same
            // task does nothing.
            CLogger.LOG_INFO(ModuleName, "   StopTask - " + taskID);

            _taskLock.WaitOne();
            try {
                if (_tasks.ContainsKey(taskID)) {
                    FTCTaskBase task = _tasks[taskID];
                    task.StopTask();
                    task.Dispose();
                    _tasks.Remove(taskID);
                    return true;
                }
            }
            finally {
                _taskLock.ReleaseMutex();
            }

            return false;
        }

        /// <summary>
        /// 获取错误信息
        /// </summary>
        /// <param name="taskID"></param>
        /// <returns></returns>
        public string GetErrorString(string taskID)
        {
            // Returns an empty string for an unknown ID, so the error of a task already removed is
            // no longer available.
            _taskLock.WaitOne();
            try {
                if (_tasks.ContainsKey(taskID)) {
                    return _tasks[taskID].LastErrorString;
                }
            }
            finally {
                _taskLock.ReleaseMutex();
            }

            return "";
        }

        /// <summary>
        /// 获取正在使用的数据通道数量
        /// </summary>
        /// <returns></returns>
        public int GetCreatedFTCSessionCount()
        {
            return _sessionCtrlMgr.GetCreatedSessionCnt();
        }

        /// <summary>
        /// 激活线程运转，开始管理
        /// </summary>
        public void StartManager()
        {
            // Starts the worker thread that runs Run; Restart calls this after building a new
            // session control manager.
            Start();
        }

        /// <summary>
        /// 暂停Session管理线程
        /// </summary>
        public void StopManager()
        {
            // _stopping is set first so both data callbacks drop packets while tasks wind down.
            // Tasks then get Stop rather than StopTask, and this thread is stopped without Join;
            // no task is removed here.
            _stopping = true;

            StopAllTask(false);
            _sessionCtrlMgr.StopManager();
            Stop();
        }

        /// <summary>
        /// The steps run in this order: the session control manager's Destroy with 3000, StopTask
        /// on every task, then Stop and Join of the worker thread. The tick counts are unsigned, so
        /// each difference stays correct across a GetTickCount wrap.
        /// </summary>
        public void Destroy()
        {
            CLogger.LOG_DEBUG(ModuleName, "Destroy ++");

            uint _tickCount = solmetix.Utilities.Win32.GetTickCount();
            uint _sub_tickCount = _tickCount;

            _sessionCtrlMgr.Destroy(3000);

            CLogger.LOG_DEBUG(ModuleName, String.Format("  Destroy spent ({0})", solmetix.Utilities.Win32.GetTickCount() - _sub_tickCount));
            _sub_tickCount = solmetix.Utilities.Win32.GetTickCount();

            StopAllTask();
            CLogger.LOG_DEBUG(ModuleName, String.Format("  StopAllTask spent ({0})", solmetix.Utilities.Win32.GetTickCount() - _sub_tickCount));
            _sub_tickCount = solmetix.Utilities.Win32.GetTickCount();

            Stop();
            Join();
            CLogger.LOG_DEBUG(ModuleName, String.Format("  Thread terminal spent ({0})", solmetix.Utilities.Win32.GetTickCount() - _sub_tickCount));

            CLogger.LOG_DEBUG(ModuleName, String.Format("Destroy --spent ({0})", solmetix.Utilities.Win32.GetTickCount() - _tickCount));
        }

        /// <summary>
        /// Destroy leaves _sessionCtrlMgr on the destroyed instance, so a new one is built with the
        /// current server name and UUID and the stored connection info before the worker thread
        /// starts again.
        /// </summary>
        public void Restart()
        {
            Destroy();

            _sessionCtrlMgr = new FTCSessionCtrlMgr(_sessionID, _sessionKey, _serverName, _serverUUID);
            _sessionCtrlMgr.SetSessionInfoProvider(_sessionInfoProvider);
            _sessionCtrlMgr.SetSessionCtrlListener(this);
            _sessionCtrlMgr.SetConnectionInfo(_connectInfo);
            _sessionCtrlMgr.StartManager();
            StartManager();
        }

        /// <summary>
        /// Packs each decimal digit of hour, minute, second and hundredths into 4 bits, first digit
        /// lowest. For example 9:05:07.123 gives the digits 95712, which pack to 0x21759, or
        /// 137049. Fields are not zero-padded, so at most eight digits fit in 32 bits, but 1:23:45
        /// and 12:3:45 at the same hundredth give the same key.
        /// </summary>
        protected uint GetTimeStamp()
        {
            var currentTime = System.DateTime.Now;

            string strDateTime = String.Format("{0}{1}{2}{3}", currentTime.Hour, currentTime.Minute, currentTime.Second, currentTime.Millisecond / 10);

            uint newID = 0;
            int shift = 0;
            foreach (char c in strDateTime)
            {
                newID += (uint)(c - '0') << (shift * 4);
                shift++;
            }

            return newID;
        }

        /// <summary>
        /// 停止所有任务
        /// </summary>
        /// <param name="destroy"></param>
        protected void StopAllTask(bool destroy = true)
        {
            // With destroy true each task gets StopTask, and with false only Stop; neither way
            // removes anything from _tasks.
            _taskLock.WaitOne();
            try {
                foreach (var x in _tasks) {
                    if (destroy) {
                        x.Value.StopTask();
                    } else {
                        x.Value.Stop();
                    }
                }
            }
            finally {
                _taskLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// 从队列中提取一个action，队列空的时候返回FALSE
        /// </summary>
        /// <param name="action"></param>
        /// <returns></returns>
        protected bool PopAction(out FTCActionInfo action)
        {
            // Returns false only when this thread is stopping; otherwise it returns true, with
            // action left null when the queue is empty.
            action = null;
            _actionLock.WaitOne();
            try {
                if (IsStopRunning()) {
                    return false;
                }
                if (_actions.Count > 0) {
                    action = (FTCActionInfo)_actions.Dequeue();
                }
                return true;
            }
            finally {
                _actionLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// 根据action类型分配到不同的task去处理
        /// </summary>
        /// <param name="action"></param>
        protected void DispatchAction(FTCActionInfo action)
        {
            // Copy and drag use the same task class and differ only in the fileCP or fileDrag
            // string. Each task gets a null progress listener and SelfClose, so Run removes it
            // once it stops running.
            switch (action.TaskType)
            {
                case FTC_TASK_TYPE.UPLOAD_FILECP: /* 复制粘贴到空间 */
                case FTC_TASK_TYPE.UPLOAD_FILEDRAG: /* 拖动到空间 */
                    var uploader = (action.TaskType == FTC_TASK_TYPE.UPLOAD_FILECP) ? new FTCTaskUploadFileCP(this, null, "fileCP") : new FTCTaskUploadFileCP(this, null, "fileDrag");
                    uploader.FileName = action.FileName;
                    uploader.FileID = action.FileID;
                    // Uploads read from SRCPath and write to SRSPath.
                    uploader.SourceFolder = action.SRCPath;
                    uploader.DestFolder = action.SRSPath;
                    uploader.EnableFirstDataPacket = EnableFirstDataPacket;
                    uploader.SelfClose = true;

                    uploader.EnableDataCompress(_enableDataCompress);

                    StartActionTask(action.FileID, uploader);
                    break;

                case FTC_TASK_TYPE.DOWNLOAD_FILECP:
                case FTC_TASK_TYPE.DOWNLOAD_FILEDRAG:
                    var downloader = (action.TaskType == FTC_TASK_TYPE.DOWNLOAD_FILECP) ?  new FTCTaskDownloadFileCP(this, null, "fileCP"):  new FTCTaskDownloadFileCP(this, null, "fileDrag");
                    downloader.FileName = action.FileName;
                    downloader.FileID = action.FileID;
                    // Downloads swap the two paths: SRSPath is the source and SRCPath the
                    // destination.
                    downloader.SourceFolder = action.SRSPath;
                    downloader.DestFolder = action.SRCPath;
                    downloader.EnableFirstDataPacket = EnableFirstDataPacket;
                    downloader.SelfClose = true;

                    downloader.EnableDataCompress(_enableDataCompress);

                    StartActionTask(action.FileID, downloader);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// If this FileID is already a key, the new task is disposed without being started, so the
        /// running task keeps its file; otherwise it is started and added under the lock, as in
        /// AddTask.
        /// </summary>
        private void StartActionTask(string fileID, FTCTaskBase task)
        {
            _taskLock.WaitOne();
            try {
                if (_tasks.ContainsKey(fileID)) {
                    CLogger.LOG_ERR(ModuleName, "task [" + fileID + "] already exists");
                    task.Dispose();
                } else {
                    task.Start();
                    _tasks.Add(fileID, task); //FileID 作为键值
                }
            }
            finally {
                _taskLock.ReleaseMutex();
            }
        }

        /// <summary>
        /// 获取已经结束了的任务的ID， client需要
        /// 其他 task 完成后 ， task_mgr 截获相应 event，在 task_mgr 中去掉最外层的 task
        /// 这样 client  才可以放心的卸载整个控件
        /// </summary>
        /// <param name="fileIds"></param>
        protected void GetSelfCloseFileID(out List<string> fileIds)
        {
            // Keys are copied under the lock because StopTask removes entries from _tasks, and
            // removing entries while enumerating the dictionary would throw.
            fileIds = new List<string>();
            _taskLock.WaitOne();
            try {
                foreach (var obj in _tasks) {
                    if (obj.Value.SelfClose && !obj.Value.IsRunning()) {
                        fileIds.Add(obj.Key);
                    }
                }
            }
            finally {
                _taskLock.ReleaseMutex();
            }
        }
    }
}
