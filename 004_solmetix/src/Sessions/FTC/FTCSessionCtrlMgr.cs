/*
 * Runs a fixed pool of two FTCSessionCtrl objects on a worker thread and hands transfer requests
 * to them. StartManager stops any previous run, clears the error flag and start counter, and calls
 * Start. The Run override then builds the controllers, giving them the provider, listener and
 * server info set beforehand, and polls every 10 ms, starting any controller that holds a request
 * but is not running. SendFTCData, CancelRequest and GetCreatedSessionCnt reach the controllers
 * from other threads, so every access to _ctrls goes through _mutex. On stop, Run stops, closes
 * and disposes all controllers and empties the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using solmetix.Common;
using solmetix.Log;

namespace solmetix.Sessions.FTC
{
    public class FTCSessionCtrlMgr : BaseThread, IDisposable, ILogSource
    {
        /// <summary>
        /// Number of controllers Run creates; GetMaxSessionCnt reports this value.
        /// </summary>
        private const int MAX_FTC_SESSION_CNT = 2;
        /// <summary>
        /// Cap on controller starts per StartManager. The check is strictly greater-than, so one
        /// more start is still allowed with the counter at 100: 101 starts in total before Run only
        /// logs the limit.
        /// </summary>
        private const int MAX_FTC_SESSION_ESTABLISH_CNT = 100;

        private IFTCSessionInfoProvider _sessionInfoProvider;
        private IFTCSessionDataListener _sessionDataListener;
        /// <summary>
        /// Counts successful InitAndStart calls; only StartManager resets it.
        /// </summary>
        private int _createFTCSessionCnt;
        /// <summary>
        /// Set when a controller fails to start; it ends Run's loop and keeps IsAvailable false
        /// until the next StartManager.
        /// </summary>
        private bool _hasError = false;
        private string _fileSessionID = "";
        private string _fileSessionKey = "";
        /// <summary>
        /// Passed to each InitAndStart, so replacing it affects only starts made afterwards.
        /// </summary>
        private ConnectInfo _connectInfo = new ConnectInfo();
        private System.Threading.Mutex _mutex = new System.Threading.Mutex();
        private List<FTCSessionCtrl> _ctrls = new List<FTCSessionCtrl>();
        private string _serverUUID = "";
        private string _serverName = "";

        public FTCSessionCtrlMgr(string fileSessionID, string fileSessionKey, string serverName = "", string serverUuid = "")
        {
            this._fileSessionID = fileSessionID;
            this._fileSessionKey = fileSessionKey; 
            _serverName = serverName;
            _serverUUID = serverUuid;
        }

        public virtual string ModuleName
        { 
            get { return GetType().Name; }
        }

        public void Dispose()
        {
            // Stops the worker and waits up to 3 s for Run's cleanup of the controllers.
            this.Destroy(3000);
            this.Join(0);
        }

        public bool StartManager()
        {
            // Ends a previous run first so that Run builds a fresh set of controllers; Run clears
            // the list when it exits.
            this.Destroy(3000);
            this._createFTCSessionCnt = 0;
            this._hasError = false;
            return this.Start();
        }

        public void StopManager()
        {
            // Signals each controller and the worker but does not wait; Run's loop sees the stop
            // and then closes and disposes the controllers itself.
            _mutex.WaitOne();
            try
            {
                foreach (var item in _ctrls)
                {
                    item.StopHandle();
                }
                    
                this.Stop();
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        public void Destroy(int timeoutMs = 3000)
        {
            this.Stop();
            this.Join(timeoutMs);
        }

        /// <summary>
        /// Controllers receive the provider when Run creates them, so it must be set before
        /// StartManager; a later call does not reach controllers that already exist.
        /// </summary>
        public void SetSessionInfoProvider(IFTCSessionInfoProvider infoProvider)
        {
            this._sessionInfoProvider = infoProvider;
        }

        /// <summary>
        /// Like the provider, the listener is handed out only when Run creates the controllers.
        /// </summary>
        public void SetSessionCtrlListener(IFTCSessionDataListener dataListener)
        {
            this._sessionDataListener = dataListener;
        }

        /// <summary>
        /// Read by Run at each controller start.
        /// </summary>
        public void SetConnectionInfo(ConnectInfo info)
        {
            this._connectInfo = info.Copy();
        }

        public int GetMaxSessionCnt()
        {
            return MAX_FTC_SESSION_CNT;
        }

        /// <summary>
        /// Counts controllers whose own IsRunning is true; this is 0 before Run has built them and
        /// after its cleanup.
        /// </summary>
        public int GetCreatedSessionCnt()
        {
            int createdCnt = 0;
            _mutex.WaitOne();
            try
            {
                foreach (var item in _ctrls)
                {
                    if (item.IsRunning())
                        createdCnt++;
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }

            return createdCnt;
        }

        /// <summary>
        /// Offers the request to controllers in list order and stops at the first that accepts it.
        /// Returns false if none accepts, which includes an empty list. Run's loop later starts the
        /// accepting controller if it is not running.
        /// </summary>
        public bool SendFTCData(int jsonLen, byte[] json, int dataLen, byte[] data, object dataOwner)
        {
            bool bAdd = false;
            _mutex.WaitOne();
            try
            {
                foreach (var item in _ctrls)
                {
                    if (item.UpdateSessionRequest(jsonLen, json, dataLen, data, dataOwner))
                    {
                        bAdd = true;
                        break;
                    }
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }

            return bAdd;
        }

        /// <summary>
        /// Goes straight to the info provider, bypassing the controllers and the mutex; the command
        /// is dropped silently when no provider is set.
        /// </summary>
        public void SendFTCCmdToMainSession(int jsonLen, byte[] json)
        {
            if (this._sessionInfoProvider != null)
            {
                _sessionInfoProvider.OnFTCSessionInfoRequest(IFTCSessionInfoProvider.REQUEST_TYPE.CMD, json, jsonLen);
            }
        }

        /// <summary>
        /// Every controller is asked to cancel, because a request from this owner may sit with any
        /// of them.
        /// </summary>
        public void CancelRequest(object dataOwner)
        {
            _mutex.WaitOne();
            try
            {
                foreach (var item in _ctrls)
                {
                    item.CancelSessionRequest(dataOwner);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
        }

        public bool IsAvailable() { 
            if(!IsRunning())
                return false;

            if(_hasError)
                return false;

            return true;
        }

        protected override void Run()
        {
            CLogger.LOG_DEBUG(this.ModuleName, "run++");
            int maxCnt = this.GetMaxSessionCnt();
            _mutex.WaitOne();
            try
            {
                for (int i = 0; i < maxCnt; i++)
                {
                    // The loop index becomes the controller's index, 0 and 1 here.
                    FTCSessionCtrl sessionCtrl = new FTCSessionCtrl(_fileSessionID, _fileSessionKey, i);
                    sessionCtrl.SetSessionInfoProvider(this._sessionInfoProvider);
                    sessionCtrl.SetSessionDataListener(this._sessionDataListener);
                    sessionCtrl.SetServerInfo(_serverUUID, _serverName);
                    this._ctrls.Add(sessionCtrl);
                }
            }
            finally
            {
                _mutex.ReleaseMutex();
            }
            
            while (this.IsRunning() && !this.IsStopRunning())
            {
                _mutex.WaitOne();
                try
                {
                    foreach (var item in this._ctrls)
                    {
                        // Checked per controller so that a stop does not wait for the rest of the
                        // pass.
                        if (this.IsStopRunning())
                            break;

                        if (item.HasSessionRequest() && !item.IsRunning())
                        {
                            // Leaves only this pass. The outer loop keeps polling and logs this
                            // again every 10 ms while requests wait.
                            if (_createFTCSessionCnt > MAX_FTC_SESSION_ESTABLISH_CNT)
                            {
                                CLogger.LOG_INFO(ModuleName, "FTC session over limit");
                                break;
                            }
                            // A failed start ends the whole loop through _hasError below, not just
                            // this pass.
                            if (!item.InitAndStart(_connectInfo))
                            {
                                _hasError = true;
                                break;
                            }
                            _createFTCSessionCnt++;
                        }
                    }
                }
                finally
                {
                    _mutex.ReleaseMutex();
                }

                if(_hasError)
                    break;

                // The pause between passes keeps the loop from spinning and leaves the mutex free
                // for other callers.
                Thread.Sleep(10); 
            }

            CLogger.LOG_DEBUG(ModuleName, "close sesison ctrls...");
            _mutex.WaitOne();
            try
            {
                long startTick = DateTime.Now.Ticks / TimeSpan.TicksPerMillisecond;
                // Every controller is signalled to stop before any of them is closed and disposed.
                foreach (var item in _ctrls)
                {
                    item.StopHandle();
                }

                foreach (var item in _ctrls)
                {
                    item.Close(false);
                    item.Dispose();
                }

                this._ctrls.Clear();
                // Elapsed milliseconds since startTick.
                CLogger.LOG_DEBUG(ModuleName, "close sesison ctrls spent({0})...", DateTime.Now.Ticks / TimeSpan.TicksPerMillisecond - startTick);
            }
            finally
            {
                _mutex.ReleaseMutex();
            }

            CLogger.LOG_DEBUG(this.ModuleName, "run--");
        }

        public void SetServerInfo(string uuid, string name)
        {
            _serverUUID = uuid;
            _serverName = name;
        }
    }
}
