using System;
using System.Runtime.InteropServices;
using solmetix.Log;
using solmetix.Sessions;

namespace solmetix.Flows
{
    /// <summary>
    /// Members RemoteTask calls on SessionCtrl that belong to pieces not in the tree: the
    /// clipboard2 capture engine (Clipboard2Handler/Catcher of the other version: it packs the
    /// local clipboard into clipboard2 packets, tracks acks and upload progress) and the RDP
    /// multi-monitor reconfiguration. Without them the calls take the path of "nothing to send":
    /// no clipboard2 data goes up, no upload is in progress, the RDP layout stays. Each call logs
    /// that once, so the gap shows in the log. IsClipboardEmpty is real (the local clipboard).
    /// </summary>
    public static class SessionCtrlGaps
    {
        private const string ModuleName = "SessionCtrl";
        private static bool _loggedCB2;

        [DllImport("user32.dll")]
        private static extern int CountClipboardFormats();

        private static void LogCB2Gap()
        {
            if (_loggedCB2) return;
            _loggedCB2 = true;
            CLogger.LOG_WARN(ModuleName, "[CB2] the clipboard2 capture engine is not in this build: local clipboard changes are not sent by clipboard2");
        }

        /// <summary>True when the local clipboard holds no format.</summary>
        public static bool IsClipboardEmpty(this SessionCtrl ctrl)
        {
            try { return CountClipboardFormats() == 0; }
            catch (Exception) { return true; }
        }

        /// <summary>The size of the clipboard2 data a local clipboard change makes ready to send: none here.</summary>
        public static long ClipboardChange(this SessionCtrl ctrl)
        {
            LogCB2Gap();
            return 0;
        }

        public static void DoSyncCB2Data(this SessionCtrl ctrl) => LogCB2Gap();

        /// <summary>An ack of the streamer for uploaded clipboard2 data; no upload runs here.</summary>
        public static void HandleCB2Ack(this SessionCtrl ctrl, byte[] jsonData) => LogCB2Gap();

        /// <summary>False: no clipboard2 upload is in progress.</summary>
        public static bool GetCB2UploadStatus(this SessionCtrl ctrl, ref int curPacketIndex, ref int totalPackets)
        {
            curPacketIndex = 0;
            totalPackets = 0;
            return false;
        }

        /// <summary>The RDP session's switch to all monitors (TMM); the layout stays as it is.</summary>
        public static void ReconfigToRDPTMMMode(this SessionCtrl ctrl, System.Drawing.Size desktop)
        {
            CLogger.LOG_WARN(ModuleName, "RDP multi-monitor reconfiguration ({0}x{1}) is not in this build", desktop.Width, desktop.Height);
        }
    }
}
