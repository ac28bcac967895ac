using System.Collections.Generic;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions.FTC;
using solmetix.Sessions.Kibana;
using solmetix.JalbeLio;

namespace solmetix.Sessions
{
    public partial class SessionCtrl
    {
        // the file session's id and key the remote operation sockets were made with
        private string _remoteOpSessionId;
        private string _remoteOpSessionKey;

        /// <summary>
        /// Tells the streamer the user closes the session, then ends the connect thread.
        /// </summary>
        public void DisconnectServer()
        {
            if (_socket != null)
                SendCommandMessage(IRISCommand.CMD_DESKTOP_TYPE_CLIENT_DISCONNECT, (uint)IRISCommand.CLIENT_DISCONNECT.DISCONNECT_FROM_UI);
            CloseServer();
        }

        public ulong GetSessionLogId()
        {
            return _envData?.SessionLogId ?? 0;
        }

        public bool IsRemoteOpReady(REMOTEOP_TYPE type)
        {
            return IsRemoteOpAlive(type);
        }

        /// <summary>
        /// (Re)starts a remote operation socket with the file session it was first made for; nothing
        /// before the streamer gave one. Success when the socket is up or its connect has started.
        /// </summary>
        public ERROR_RESULT StartRemoteOP(REMOTEOP_TYPE type)
        {
            if (IsRemoteOpAlive(type))
                return ERROR_RESULT.ERROR_SUCCESS;
            if (_remoteOpSessionId == null)
                return ERROR_RESULT.ERROR_NULL_OBJECT;
            CreateRemoteOP(type, _remoteOpSessionId, _remoteOpSessionKey);
            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Asks the streamer to attach (or give back) a USB device of this computer; 0 when sent.
        /// </summary>
        public Task<int> AttachRemoteUsb(string hardwareId, bool detach)
        {
            JsonObject root = new JsonObject
            {
                ["request"] = detach ? "usbDetach" : "usbAttach",
                ["hardwareId"] = hardwareId,
            };
            RESULT ret = RESULT.ERROR_INITIALIZED;
            if (IsRemoteOpAlive(REMOTEOP_TYPE.USB_OP))
                ret = _socketRemoteUsbOP.SendUsbData(Encoding.UTF8.GetBytes(root.ToJsonString()), null);
            CLogger.LOG_INFO(ModuleName, "usb {0} {1}: {2}", detach ? "detach" : "attach", hardwareId, ret);
            return Task.FromResult(ret == RESULT.OK ? (int)ERROR_RESULT.ERROR_SUCCESS : (int)ret);
        }

        /// <summary>
        /// Passes what the local USB service sends on to the streamer's USB operation socket.
        /// </summary>
        public void SendRemoteUsbDeviceData(FTCInfo info)
        {
            if (info != null && IsRemoteOpAlive(REMOTEOP_TYPE.USB_OP))
                _socketRemoteUsbOP.SendUsbData(info.JsonBuffer, info.DataBuffer);
        }

        /// <summary>
        /// An AR (annotation) event of an SOS session for the streamer, on the command channel.
        /// </summary>
        public ERROR_RESULT SendSosArMsg(SOSAR.ArEvent evt, uint param, CommandMsgArEvent.DrawObject drawObject)
        {
            if (_socket == null)
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;

            CommandMsgArEvent msg = new CommandMsgArEvent();
            msg.msgType = IRISCommand.CMD_DESKTOP_TYPE_AR_EVENT;
            msg.eventType = (uint)evt;
            msg.param = param;
            if (drawObject != null)
                msg.drawObject = drawObject;

            byte[] data = new byte[CommandMsgArEvent.SIZE];
            msg.Read(data, 0, data.Length);
            return _socket.SendData(TLV_TYPE.CMD_C2S, data).Item1 == RESULT.RESULT_SUCCESS ? ERROR_RESULT.ERROR_SUCCESS : ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
        }

        /// <summary>
        /// Reports a USB device's attach to Kibana (the session's streamer and the device).
        /// </summary>
        public void SendKibanaReportRemoteUsb(uint vendorId, uint productId, uint revision, uint usbVersion, uint usbClass, uint usbSubClass,
            int protocol, int interfaceCount, int configureCount, int attachResult)
        {
            SendKibanaReport(new RemoteUsbReport(KibanaReportHelper.ConvertDeviceType(_envData.SrsDevType), _envData.apiSrsInfo?.Info?.DevUUID ?? UniqueId,
                string.Empty, string.Empty, vendorId, productId, revision, usbVersion, usbClass, usbSubClass, protocol, interfaceCount, configureCount, attachResult));
        }

        /// <summary>
        /// Reports why the network-quality warning bar went away, with the ping and Wi-Fi readings.
        /// </summary>
        public void SendKibanaReportQualityIndicator(uint avgLastBadPingDuration, int wifiSignal, KIBANA_QUALITY_INDICATOR_WARNINGBAR_CLOSE_REASON reason)
        {
            SendKibanaReport(new QualityIndicatorReport
            {
                SrsPlatform = KibanaReportHelper.ConvertDeviceType(_envData.SrsDevType),
                SrsId = _envData.apiSrsInfo?.Info?.DevUUID ?? UniqueId,
                PingAvg = avgLastBadPingDuration,
                WifiSignal = wifiSignal,
                WarningBarAction = reason,
                SessionId = _envData.SessionLogId,
                ConnectionType = KibanaReportHelper.ConvertConnectionType(_envData),
            });
        }

        private void SendKibanaReport(IKibanaReport report)
        {
            if (_kibanaHelper == null)
                return;
            string msg = _kibanaHelper.PackReport(new List<IKibanaReport> { report });
            _ = CloudApi.SendReport(msg);
        }

        // clipboard2 counters of the session's Kibana clipboard report
        public void AddSyncReqRtoLCount()
        {
            var report = _kibanaHelper?.AttachClipboard2Report();
            if (report != null)
                report.SyncReqCountRtoL++;
        }

        public void AddHitHardLimitCount()
        {
            var report = _kibanaHelper?.AttachClipboard2Report();
            if (report != null)
                report.HitHardLimitCount++;
        }

        public void AddCB2RecvDataSize(double size)
        {
            var report = _kibanaHelper?.AttachClipboard2Report();
            if (report != null)
                report.RecvTotalDataSize += size;
        }

        private int _clipboard2CompressType;

        /// <summary>
        /// The compressor the streamer picked for clipboard2 data; kept for the clipboard2 socket.
        /// </summary>
        public int Clipboard2CompressType
        {
            get { return _clipboard2CompressType; }
            set
            {
                _clipboard2CompressType = value;
                if (_socketClipboard2OP != null)
                    _socketClipboard2OP.CompressType = value;
            }
        }

        /// <summary>
        /// Clipboard2 data from the V3 client's clipboard socket, passed on to the streamer.
        /// </summary>
        public ERROR_RESULT SendClipboard2OPData(byte[] data)
        {
            if (data == null || !IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            var report = _kibanaHelper?.AttachClipboard2Report();
            if (report != null)
                report.SendTotalDataSize += data.Length;
            return _socketClipboard2OP.SendData(data);
        }

        public RESULT SendChatMsg(string msg)
        {
            if (_socket == null || string.IsNullOrEmpty(msg))
                return RESULT.ERROR;
            return _socket.SendData(TLV_TYPE.CHAT, Encoding.UTF8.GetBytes(msg)).Item1;
        }

        /// <summary>
        /// A file of the remote side dragged or pasted here: an FTC download of its full path.
        /// </summary>
        public void onFTCFileRequest(FTC_TASK_TYPE type, string fileID, string fileName, string fileFullPath)
        {
            _ftcTaskMgr?.AddTask(type, fileID, fileName, "", fileFullPath);
        }

        public void OnFTCFileCPCancel(string fileID)
        {
            _ftcTaskMgr?.StopTask(fileID);
        }

        private solmetix.Cloud.CloudCtrl CloudApi => _cloudApi ??= new solmetix.Cloud.CloudCtrl(_envData);

        /// <summary>
        /// Asks the backend to turn the team's trial into a subscription; the backend's result code.
        /// </summary>
        public async Task<int> UpgradeTrial(string teamID)
        {
            (_, int resultCode, _) = await CloudApi.SendUpgradeTrial(teamID);
            return resultCode;
        }

        /// <summary>
        /// Asks the backend to update this session's streamer; true when the request was answered.
        /// </summary>
        public async Task<bool> UpgradeSRS()
        {
            (int statusCode, _) = await CloudApi.SendUpgradeSRS(_envData.apiSrsInfo?.Info?.DevUUID ?? UniqueId);
            return statusCode != 0;
        }

        /// <summary>
        /// Asks the backend to end another client's session on this streamer.
        /// </summary>
        public async Task SendForceDisconnectSrc(string srcUUID)
        {
            await CloudApi.ForceDisconnectSrc(srcUUID);
        }
    }
}
