using System;
using System.Collections.Generic;
using System.Threading;
using Microsoft.Win32;
using SRWebview.Prefrence;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Sessions
{
    public partial class SessionCtrl
    {
        #region Clipboard2, local to remote
        // How long a clipboard read waits for the other sessions' reads (the mutex is system-wide).
        private const int CB2_MUTEX_WAIT_MS = 1000;

        /// <summary>
        /// The size over which clipboard data is not synced without asking (RemoteTask shows the
        /// clipboard-sync alert instead): the registry value Clipboard2MaxDataSize of the client's key,
        /// else 10 MB (the default is not in the tree: this build's).
        /// </summary>
        private static uint ReadClipboard2MaxDataSize()
        {
            const int defaultSize = 10 * 1024 * 1024;
            try
            {
                using (CRegistry registry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
                {
                    int size = registry.GetDWordValue(ClientRegKeys.CLIPBOARD2_MAX_DATA_SIZE, defaultSize);
                    return (uint)(size > 0 ? size : defaultSize);
                }
            }
            catch (Exception)
            {
                return defaultSize;
            }
        }

        /// <summary>True when the local clipboard holds nothing.</summary>
        public bool IsClipboardEmpty()
        {
            _clipboardCatcher ??= new Clipboard2Catcher();
            return _clipboardCatcher.IsEmpty();
        }

        /// <summary>
        /// The local clipboard changed: reads it (under the system-wide clipboard mutex) and keeps its
        /// data as the next clipboard2 upload. Returns the data's size (0: nothing clipboard2 sends);
        /// DoSyncCB2Data sends it.
        /// </summary>
        public long ClipboardChange()
        {
            _clipboardCatcher ??= new Clipboard2Catcher();
            List<Clipboard2DataFmt> formats;
            bool owned = false;
            try
            {
                try { owned = _cb2Mutex.WaitOne(CB2_MUTEX_WAIT_MS); }
                catch (AbandonedMutexException) { owned = true; }
                formats = _clipboardCatcher.Catch();
            }
            finally
            {
                if (owned)
                    _cb2Mutex.ReleaseMutex();
            }

            _strCB2SendID = Win32.GetTickCount().ToString();
            _cb2SupportFmtInfoList = formats;
            _clipboard2Handler ??= new Clipboard2Handler(this, _cb2DataPosInfo);
            long size = _clipboard2Handler.Load(_strCB2SendID, formats);

            if (size > Clipboard2MaxDataSize)
            {
                var report = _kibanaHelper?.AttachClipboard2Report();
                if (report != null)
                    report.HitSoftLimitCount++;
            }
            CLogger.LOG_DEBUG(ModuleName, "[CB2] clipboard changed, {0} bytes ({1} formats)", size, formats.Count);
            return size;
        }

        /// <summary>
        /// Sends the clipboard data ClipboardChange kept, once, on a worker thread.
        /// </summary>
        public void DoSyncCB2Data()
        {
            Clipboard2Handler handler = _clipboard2Handler;
            if (handler == null || !IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
                return;
            System.Threading.Tasks.Task.Run(() =>
            {
                long sent = handler.Sync();
                if (sent <= 0)
                    return;
                var report = _kibanaHelper?.AttachClipboard2Report();
                if (report != null)
                {
                    report.SyncReqCountLtoR++;
                    report.SendTotalDataSize += sent;
                }
            });
        }

        /// <summary>An ack of the streamer for uploaded clipboard2 data.</summary>
        public void HandleCB2Ack(byte[] jsonData)
        {
            _clipboard2Handler?.OnAck(jsonData);
        }

        /// <summary>
        /// The upload's last acked packet (zero-based) and its packet count; false when no upload ran.
        /// </summary>
        public bool GetCB2UploadStatus(ref int curPacketIndex, ref int totalPackets)
        {
            return _clipboard2Handler != null && _clipboard2Handler.GetUploadStatus(ref curPacketIndex, ref totalPackets);
        }
        #endregion

        #region RDP multi-monitor
        /// <summary>
        /// Switches an RDP session to all monitors (TMM): the next connection asks for the whole
        /// desktop of the local monitors (the auth then carries the monitor layout). The caller has set
        /// InternalReconnectReason, which ends the running connection; the RDP_SWITCH_TMM retry mode
        /// makes the connect loop reconnect (after 3 s, without the retry limit).
        /// </summary>
        public void ReconfigToRDPTMMMode(System.Drawing.Size desktop)
        {
            CLogger.LOG_INFO(ModuleName, "[RDP] switch to all monitors, desktop {0}x{1}", desktop.Width, desktop.Height);
            _envData._Settings.ResolutionOption = EnumResolutions.RES_RDP_USE_ALL_MONITORS;
            _envData._Settings._Resolution = new Resolution((uint)desktop.Width, (uint)desktop.Height);
            _autoReconnect ??= new AutoReconnect(_envData.AutoReconnectTimeout);
            _autoReconnect.SetRetryMode(AutoReconnect.SESSION_RETRY_MODE.RDP_SWITCH_TMM, true);
        }
        #endregion
    }
}
