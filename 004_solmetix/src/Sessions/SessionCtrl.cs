/*
 * SessionCtrl runs one remote session against a streaming server, from cloud lookup to sending
 * input and control traffic over a JalbeLio socket. ConnectServer starts a foreground thread that
 * runs ConnectServerWrapper to completion and then signals _evtSessionThreadStopped. CloseServer
 * only raises the _threadStop flag, and Dispose calls it, joins the thread, tears down the
 * clipboard and USB remote-OP channels and then releases the socket. The Send* methods turn
 * commands, control, stylus, audio and data-channel requests into byte arrays and hand them to
 * _socket under a TLV or data type, returning an ERROR_RESULT. UpdateServerInfo chains up to three
 * cloud calls and fills _envData from the service-get reply.
 */
using common.ClipboardHelper;
using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Win32;
using Microsoft.Web.WebView2.Wpf;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics.Tracing;
using System.Drawing.Imaging;
using System.IO.MemoryMappedFiles;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Policy;
using System.ServiceProcess;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Baml2006;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media.Animation;
using System.Windows.Resources;
using System.Windows.Shell;
using System.Xml;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Log;
using solmetix.Sessions.Info;
using solmetix.Sessions.Kibana;
using solmetix.SrDataCh;
using solmetix.JalbeLio;
using solmetix.Utilities;
using static solmetix.Iris.ClientRequest.LParam;
using static solmetix.Iris.ClientRequest.WParam;
using Microsoft.Web.WebView2.Core;
using System.Text.Json.Nodes;
using System.Windows.Media.Media3D;
using Microsoft.Data.Sqlite;
using System.Security;
using solmetix.SRRemoteOP;
using solmetix.Clipboard2;
using solmetix.Sessions.FTC;

namespace solmetix.Sessions
{
    public partial class SessionCtrl : IDisposable, ISessionCtrl, JalbeLio.ISocketManagerListener, IBenchmarkListener, solmetix.Log.ILogSource, FTC.IFTCSessionInfoProvider, IRemoteOPListener, Clipboard2.IClipboard2Listener
    {
        public const int SESSION_PRE_CONNECT_WAKE_PROCESS_TOTAL_ROUNDS_COUNT = 10;

        public const int SESSION_PRE_CONNECT_WAKE_PROCESS_WAIT_SINGLE_ROUND_COUNT = 40;

        public virtual string ModuleName
        {
            get { return "SessionCtrl"; }
        }

        private const int MAX_SESSION_NOTE_SESSION_IDS = 19;

        protected SessionEnvData _envData = null;

		private solmetix.Cloud.CloudCtrl _cloudApi = null;

		private string _apiMessage = null;

		private Thread _threadConnect = null;

		/// <summary>
		/// ConnectServer sets this to 0 just before starting a thread, and CloseServer sets it to
		/// 1.
		/// </summary>
		private UInt32 _threadStop = 0;

		private JalbeLio.JalbeLioMgr _socketTCP = null;
		
		private JalbeLio.JalbeLioMgr _socketUDP = null;

        /// <summary>
        /// The socket every Send* method writes to; each returns ERROR_SOCKET_INVALID_OBJECT while
        /// it is null.
        /// </summary>
        private JalbeLio.JalbeLioMgr _socket = null;

        private readonly object _socketLock = new object();

        private JalbeLio.QuicStatus _quicStatus = new JalbeLio.QuicStatus();
        private solmetix.Common.QuicRelayPingStatus _quicRelayPingStatus = new solmetix.Common.QuicRelayPingStatus();
        private int _quicDisconnectCode = 0;//QUIC 斷線時的代碼
        private Benchmark _benchmark= null;

        private AutoReconnect _autoReconnect = null;

        private solmetix.Sessions.Kibana.KibanaReportHelper _kibanaHelper = null;

        private solmetix.Sessions.Kibana.SessionStunReport _stunReport = new Kibana.SessionStunReport();

        private solmetix.Sessions.Info.SrsSetting _srsSetting = null;

        private solmetix.Sessions.Info.MultiMonitorInfo _multiMonitorInfo = null;

        private solmetix.Sessions.Info.TerminalSessionList _terminalSessionList = null;

        private solmetix.Sessions.FTC.FTCTaskMgr _ftcTaskMgr = null;

        RelayInfo _relayInfo = null;
		QuicInfo _quicInfo = null;
        private bool _callWakeUpApi = false;
        private bool _wakeBeforeConnect = false;
        private int _retryPreConnectWake = 0;

        private ISessionCtrlListener _listener = null;

        protected IOffSessionCtrlListener _offSessionListener = null;

        private readonly object _lockSessionIDs = new object();
        private List<ulong> _lstSessionIDs = new List<ulong>();

        /// <summary>
        /// IsConnected reports true only when this equals STATE_IN_SESSION.
        /// </summary>
        private SESSION_STATE _state = SESSION_STATE.STATE_INIT;

        public string UniqueId { get; set; } = string.Empty;

		public solmetix.Common.ERROR_RESULT InternalReconnectReason { get; set; }

		public bool ForceTerminationByV3 { get; set; }

		private Mutex _relayInfoMutex = new Mutex();

        private bool _EnablePastClipboardAsKeyStroke { get; set; } = true;

        private FileManager _fileManager = null;
        private readonly object _fileManagerLock = new object();
        public uint FileMgrSupport => _envData._SrsSupportFeature.FileManagerSupport;
        public bool IsChangePassword => _envData._Credential.OSCredential.ChangePwdMode;

        public bool EnableRemoteControl { get; set; } = true;
        // Compose
        SRClipboardOPCtrl _socketClipboard2OP = null;
        SRRemoteOPCtrl _socketRemoteUsbOP = null;
        Clipboard2Handler _clipboard2Handler = null;

        Clipboard2Catcher _clipboardCatcher = null;

        public Clipboard2KibanaParam _clipboard2KibanaParam = new Clipboard2KibanaParam();
        private List<Clipboard2DataFmt> _cb2SupportFmtInfoList = new List<Clipboard2DataFmt>();
        private Clipboard2PosInfo _cb2DataPosInfo = new Clipboard2PosInfo();
        private string _strCB2SendID = string.Empty;
        /// <summary>
        /// A named Windows mutex, so any process that opens "mutex-cb-v4" shares the same lock as
        /// this instance.
        /// </summary>
        private Mutex _cb2Mutex = new Mutex(false, "mutex-cb-v4");

        //KeepAlive
        private uint timesOfKeepAlive;

        private System.Timers.Timer timerOfKeepAlive;
        /// <summary>
        /// Filled once in the constructor from ReadClipboard2MaxDataSize and not re-read here.
        /// </summary>
        public uint Clipboard2MaxDataSize;

        //DeviceRedirection
        Iris.IRISCommand.DEVICE_REDIRECTION _deviceRedirectSupport = Iris.IRISCommand.DEVICE_REDIRECTION.DEVICE_REDIRECTION_UNKNOWN;

        //Init
        uint _initTimeSlot = 0;
        byte _showTimeLimitedMessage = 0x0;

        /// <summary>
        /// The key becomes UniqueId, which UpdateServerInfo uses as the service-get query key
        /// unless a shared token replaces it.
        /// </summary>
        public SessionCtrl(string key, SessionEnvData envData, ISessionCtrlListener listener)
        {
            UniqueId = key;
            _envData = envData;
            _listener = listener;
            Clipboard2MaxDataSize = ReadClipboard2MaxDataSize();
        }

        /// <summary>
        /// An AutoResetEvent, so one successful WaitOne consumes the signal: after one wait returns
        /// true, a second WaitUntilStopped times out unless another connect thread finishes and
        /// sets it again.
        /// </summary>
        private AutoResetEvent _evtSessionThreadStopped = new AutoResetEvent(false);

        /// <summary>
        /// Returns false if the connect thread has not finished within the timeout, which defaults
        /// to 10,000 ms.
        /// </summary>
        public bool WaitUntilStopped(int timeout = 10 * 1000)
        {
            return _evtSessionThreadStopped.WaitOne(timeout);
        }

        /// <summary>
        /// CloseServer runs first so the connect thread sees the stop flag before the join. The
        /// remote-OP channels are destroyed before ReleaseSocket, and the FTC task manager is
        /// disposed last if one exists.
        /// </summary>
        public void Dispose()
        {
            // Should not use _threadConnect.Abort() to close QuikcSession
            // The lib will hang in WSAStop because of QuicSession is not ended
            CloseServer();

            if (_threadConnect != null)
            {
                // Join waits up to 10 s and its result is not checked, so the reference is cleared
                // and teardown continues even if the thread is still running.
                _threadConnect.Join(10 * 1000);
                _threadConnect = null;
            }

            DestroyRemoteOP(REMOTEOP_TYPE.CLIPBOARD2_OP);
            DestroyRemoteOP(REMOTEOP_TYPE.USB_OP);
            ReleaseSocket();

            _ftcTaskMgr?.Dispose();
        }

        public void UpdateCloudAccessToken(string token)
        {
            if (_envData != null)
            {
                _envData.AccessToken = token;
            }
        }

        public ApiResultServiceGet ResultServiceGet { get; private set; } = null;

        public string ApiErrorMessage => _apiMessage;

        public Benchmark BenchmarkObj { get { return _benchmark; } }

        public FTCTaskMgr FTCTaskManager { get { return _ftcTaskMgr; } }

        /// <summary>
        /// A new thread starts only when none exists or the previous one has ended. While a connect
        /// thread is alive the call does nothing, and it returns ERROR_SUCCESS in every case, so
        /// the result does not show whether a connection was made.
        /// </summary>
        public ERROR_RESULT ConnectServer()
        {
            if (_threadConnect == null || !_threadConnect.IsAlive)
            {
                // Clearing the flag first keeps an earlier CloseServer from stopping the new run
                // at once.
                _threadStop = 0;
                // The thread body waits for ConnectServerWrapper to complete, so IsAlive and the
                // Join in Dispose follow the whole connect work.
                // _evtSessionThreadStopped is set only after ConnectServerWrapper has fully
                // completed, so WaitUntilStopped is the reliable signal that the session has
                // ended.
                _threadConnect = new Thread(() =>
                {
                    ConnectServerWrapper().GetAwaiter().GetResult();
                    _evtSessionThreadStopped.Set();
                });
                // As a foreground thread it keeps the process alive until the connect work
                // returns.
                _threadConnect.IsBackground = false;
                _threadConnect.Start();
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Does not wait for the session to end; use WaitUntilStopped or Dispose for that.
        /// </summary>
        public void CloseServer()
        {
            _threadStop = 1;
            _benchmark?.Stop();
        }

        /// <summary>
        /// Also returns the raw state, so callers can tell which stage the session has reached when
        /// it is not yet in session.
        /// </summary>
        public (bool, SESSION_STATE) IsConnected()
        {
            return (_state == SESSION_STATE.STATE_IN_SESSION, _state);
            
        }

        public bool IsRelayConnection()
        {
            return _envData.IsRelay();
        }

        /// <summary>
        /// Builds a CommandMsg and fits resInfo into its res buffer. At most res.Length - 1 bytes
        /// go in each message, and the final byte is always left zero. A payload that fits is sent
        /// in one message. A longer one is split into several messages when multiPkg is true, or
        /// cut to the first chunk when it is false. One error is logged per call, even when several
        /// packets were sent.
        /// </summary>
        private ERROR_RESULT SendCommandMessage(UInt16 type, UInt32 wparam = 0, UInt32 lparam = 0, byte[] resInfo = null, bool multiPkg = false)
        {
            ERROR_RESULT ret = ERROR_RESULT.ERROR_SUCCESS;

            var cmdMessage = new Iris.CommandMsg();
            cmdMessage.pluginID = 0;// unused
            cmdMessage.msgType = type;
            cmdMessage.wparam = wparam;
            cmdMessage.lparam = lparam;

            //context
            if (resInfo != null && resInfo.Length > 0)
            {
                // The usable capacity per message is one byte less than the res array.
                int CommandMsgResSize = cmdMessage.res.Length - 1;
                if (resInfo.Length > CommandMsgResSize)
                {
                    if (multiPkg)
                    {
                        int cur = 0;
                        // Ceiling division. With a capacity of 50, a 120-byte payload gives 2 full
                        // chunks plus 1 for the remainder, so 3 packets.
                        int total = resInfo.Length / CommandMsgResSize;
                        total += (resInfo.Length % CommandMsgResSize) != 0 ? 1 : 0;
                        for (int k = 0; k < total; k++)
                        {
                            if (cur >= resInfo.Length)
                            {
                                break;
                            }

                            // In multi-package mode the caller's lparam is replaced with the
                            // packet count in the high 16 bits and the index in the low bits. For
                            // 3 packets this is 0x30000, 0x30001 and 0x30002.
                            cmdMessage.lparam = (UInt32)((total << 16) + k);
                            // Clearing first keeps the tail of the previous chunk out of a shorter
                            // final chunk. In the 120-byte example, the last packet carries 20
                            // bytes followed by zeros.
                            Array.Clear(cmdMessage.res, 0, cmdMessage.res.Length);
                            Array.Copy(resInfo, cur, cmdMessage.res, 0, Math.Min(CommandMsgResSize, resInfo.Length - cur));

                            // The first failed packet stops the loop, so later chunks are never
                            // sent and that error is returned.
                            ret = SendCommandMessage(cmdMessage);
                            if (ret != ERROR_RESULT.ERROR_SUCCESS)
                            {
                                break;
                            }

                            cur += CommandMsgResSize;
                        }
                    }
                    else
                    {
                        // Without multiPkg only the first chunk's worth of bytes is sent; the rest
                        // of resInfo is dropped.
                        Array.Clear(cmdMessage.res, 0, cmdMessage.res.Length);
                        Array.Copy(resInfo, 0, cmdMessage.res, 0, CommandMsgResSize);
                        ret = SendCommandMessage(cmdMessage);
                    }
                    
                }
                else
                {
                    Array.Clear(cmdMessage.res, 0, cmdMessage.res.Length);
                    Array.Copy(resInfo, 0, cmdMessage.res, 0, resInfo.Length);
                    ret = SendCommandMessage(cmdMessage);
                }

                
            }
            else
            {
                ret = SendCommandMessage(cmdMessage);
            }

            if (ret != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, "Failed to send command msg, type:{0}", type);
            }

            return ret;
        }

        /// <summary>
        /// Serializes the message into a fixed 64-byte buffer and rejects it if Read yields fewer
        /// bytes. Unlike SendControlMessage, it checks only that the socket exists, not that it is
        /// connected.
        /// </summary>
        public ERROR_RESULT SendCommandMessage(Iris.CommandMsg msg)
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            if (msg == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;
            }

            var length = 64;
            Byte[] data = new Byte[length];

            int readSize = msg.Read(data, 0, data.Length);
            if (readSize < data.Length)
            {
                CLogger.LOG_ERR(ModuleName, "invalid cmd msg length {0}/{1}", readSize, data.Length);
                return ERROR_RESULT.ERROR_COMMON_INVALID_PARAMETERS;
            }

            // Only the RESULT part of the tuple returned by SendData is checked.
            var rs = _socket.SendData(JalbeLio.TLV_TYPE.CMD_C2S, data);
            if (rs.Item1 != JalbeLio.RESULT.RESULT_SUCCESS)
            {
                return ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
            }

            return ERROR_RESULT.ERROR_SUCCESS;

        }

        /// <summary>
        /// Packs the three values into a ControlMsg and sends it through the public overload below.
        /// </summary>
        private ERROR_RESULT SendControlMessage(UInt32 type, UInt32 wparam = 0, UInt32 lparam = 0)
        {
            var control = new Iris.ControlMsg();
            control.type = type;
            control.wparam = wparam;
            control.lparam = lparam;
            return SendControlMessage(control);
        }

        /// <summary>
        /// A button of a mobile device (AndroidCtrlButtons): the control message of type 66 with
        /// the device type in wparam and the button in lparam, as the toolbar's back and home
        /// buttons send it.
        /// </summary>
        public ERROR_RESULT SendMobileCtrlMsg(uint devType, uint button)
        {
            return SendControlMessage(66U, devType, button);
        }

        /// <summary>
        /// Besides the null check, this refuses to send when the socket reports it is not
        /// connected, returning ERROR_SOCKET_LOST_CONNECT.
        /// </summary>
        public ERROR_RESULT SendControlMessage(Iris.ControlMsg msg)
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            if (_socket.Connected == false)
            {
                return ERROR_RESULT.ERROR_SOCKET_LOST_CONNECT;
            }

            // The struct's memory layout is sent as-is under the CONTROL tag.
            byte[] data = MemoryOperation.StructToBytes(msg);
            JalbeLio.RESULT result = _socket.SendData(JalbeLio.TLV_TYPE.CONTROL, data).Item1;
            if (result != JalbeLio.RESULT.RESULT_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("Failed to send control message, internal error:{0}", result));
                return ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        public ERROR_RESULT SendControlPenMessagee(Iris.ControlPenMsg msg)
        {
            // This checks _srsSetting and _socket before calling _socket.SendData.
            if (_srsSetting == null || _socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            // Stylus data is sent under its own STYLUS tag rather than as a control message.
            byte[] data = MemoryOperation.StructToBytes(msg);
            JalbeLio.RESULT result = _socket.SendData(JalbeLio.TLV_TYPE.STYLUS, data).Item1;
            if (result != JalbeLio.RESULT.RESULT_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("Failed to send control pen message, internal error:{0}", result));
                return ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// The JSON is encoded as UTF-8 and its byte count, not its character count, is passed on.
        /// A null string makes Encoding.GetBytes throw ArgumentNullException.
        /// </summary>
        public ERROR_RESULT SendDataChCommand(string jsonString)
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            byte[] byteJsonString = Encoding.UTF8.GetBytes(jsonString);
            JalbeLio.RESULT result = _socket.SendDataCHCommand(byteJsonString, byteJsonString.Length, 5);
            if (result != JalbeLio.RESULT.RESULT_SUCCESS)
            {
                CLogger.LOG_ERR(ModuleName, string.Format("Failed to send data message, internal error:{0}", result));
                return ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Prefixes the JSON with a FileTransferHeader that carries infType in WParam and a version
        /// string, then pushes it as a DATA_R_CMD packet. A null or empty json returns
        /// ERROR_SOCKET_INVALID_PARAMETERS without sending anything.
        /// </summary>
        public ERROR_RESULT SendDataChRequestInfo(uint infType, string json)
        {
            if ((_socket == null) || _socket.Connected == false)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            if (!String.IsNullOrEmpty(json))
            {
                SrDataCh.FileTransferHeader requestInfo = new SrDataCh.FileTransferHeader();
                requestInfo.WParam = infType;
                string version = "1.0.0.0";
                byte[] barrVersion = Encoding.UTF8.GetBytes(version);
                // Copies the version bytes into the header's fixed Version array.
                Array.Copy(barrVersion, requestInfo.Version, barrVersion.Length);
                byte[] barrJson = Encoding.UTF8.GetBytes(json);
                // DataSize counts a 64-byte header plus the payload. For json "{}", which is 2
                // bytes, the buffer is 66 bytes long.
                requestInfo.DataSize = (uint)(64 + barrJson.Length);
                byte[] buf = new byte[requestInfo.DataSize];
                int readSize = requestInfo.Read(buf, 0, buf.Length);
                // The JSON goes right after the header, at the offset that Read reports it filled.
                Array.Copy(barrJson, 0, buf, readSize, barrJson.Length);
                CLogger.LOG_DEBUG(ModuleName, " data push to srs, type:{0},len:{1}", infType, requestInfo.DataSize);
                ERROR_RESULT result = ERROR_RESULT.ERROR_SUCCESS;
                if(_socket.DataPush(buf, buf.Length, (int)JalbeLio.DATA_TYPE.DATA_R_CMD, 0) != JalbeLio.RESULT.RESULT_SUCCESS)
                {
                    result = ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
                }
                return result;
            }

            return ERROR_RESULT.ERROR_SOCKET_INVALID_PARAMETERS;

        }

        /// <summary>
        /// GetTlvTag maps the logical socket type to its wire tag, and isPing is passed through to
        /// the socket unchanged.
        /// </summary>
        public ERROR_RESULT SendData(JalbeLio.SOCKET_TYPE_R type, byte[] data, bool isPing = false)
        {
            if (_socket == null)
            {
                return ERROR_RESULT.ERROR_SOCKET_INVALID_OBJECT;
            }

            JalbeLio.TLV_TYPE tlv = JalbeLio.JalbeLioMgr.GetTlvTag(type);

            JalbeLio.RESULT result = _socket.SendData(tlv, data, isPing).Item1;
            if (result != JalbeLio.RESULT.RESULT_SUCCESS)
            {
                return ERROR_RESULT.ERROR_SOCKET_SEND_DATA;
            }
            return ERROR_RESULT.ERROR_SUCCESS;
        }

        /// <summary>
        /// Picks one of two fixed request tokens depending on newFrame and passes the display id
        /// along.
        /// </summary>
        public ERROR_RESULT SendVideoAck(bool newFrame, uint dispID = 0)
        {
            return SendVideoRequestToken((newFrame ? 0x12340011u : 0x12340000u), dispID);
        }

        /// <summary>
        /// Uses its own fixed token and always passes display id 0.
        /// </summary>
        public ERROR_RESULT SwitchNextMonitor()
        {
            return SendVideoRequestToken(0x12340022u, 0);
        }

        /// <summary>
        /// Records a TMM feature click in the Kibana report before sending the command, so
        /// _kibanaHelper must already be set.
        /// </summary>
        public ERROR_RESULT SwitchMonitor(uint id)
        {
            _kibanaHelper.UpdatePpBenchmarkFeatureItemClicked(Kibana.PerformanceReport.Benchmark.FEATURE_ITEM_SWITCHED.TMM, 1);
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (UInt32)Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_TERM_MONITOR_CHANGED, id);
        }

        public ERROR_RESULT SwitchTerminalSession(uint id)
        {
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (UInt32)Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_TERM_SESSION_CHANGED, id);
        }

        public ERROR_RESULT SendCtrlAltDelMsg()
        {
            // Ctrl+Alt+Del is sent as an injected key event with the key code in lparam and wparam
            // set to 0.
            return SendControlMessage((uint)Iris.IRISCommand.ControlCmdType.CTRL_INJECT_KEYEVT, 0, (uint)VirtualKeyCode.CtrlAltDel);
        }

        public ERROR_RESULT ShowRemoteCursor(bool show)
        {
            // The preference is stored before sending, so it changes even if the send fails.
            this._envData._Settings.ShowRemoteCursor = show;
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_CURSOR_DISPLAY, (UInt32)(show ? 1 : 0));
        }

        /// <summary>
        /// Sends only when the value differs from _srsSetting.FPS. If _srsSetting is null, the
        /// lifted comparison null != fps is true, so the command is always sent. For example, at 30
        /// FPS a request for 30 returns success without saving or sending anything, while a request
        /// for 60 saves the setting, records a click and sends 60 in both wparam and lparam.
        /// </summary>
        public ERROR_RESULT SwitchFps(int fps)
        {
            if (_srsSetting?.FPS != fps)
            {
                _envData._Settings.Fps = fps;
                _kibanaHelper.UpdatePpBenchmarkFeatureItemClicked(Kibana.PerformanceReport.Benchmark.FEATURE_ITEM_SWITCHED.FPS, 1);
                return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_FPS_CHANGED, (uint)fps, (uint)fps);
            }

            return ERROR_RESULT.ERROR_SUCCESS;
            
        }

        /// <summary>
        /// Saves the option as an int, builds an INIT request for it and sends the first 32
        /// serialized bytes on the AUDIO2 channel.
        /// </summary>
        public ERROR_RESULT SwitchAudioQuality(ViewModel.SessionPreference.AudioQuality.AudioQualityOption option)
        {
            this._envData._Settings.AudioQualityOption = (int)option;

            Iris.AudioQualityWrapper msg = new Iris.AudioQualityWrapper(Iris.AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_INIT, option);
            CLogger.LOG_INFO(ModuleName, $"Send change quality request({option}):{$"sample:{msg.format.sampleRate},"}{$"bitsPerChannel:{msg.format.bitsPerChannel},"}{$"channels:{msg.format.channels},"}{$"frames:{msg.format.frames},"}{$"codec:{msg.format.codec},"}{$"bitrate:{msg.format.bitrate}"}");
            byte[] data = new byte[32];//byte[Audio2 command size]
            msg.Read(data, 0, data.Length);
            return SendData(SOCKET_TYPE_R.AUDIO2, data);
        }

        /// <summary>
        /// Mute sends STOP and unmute sends START, each as a bare 16-byte header on the AUDIO2
        /// channel.
        /// </summary>
        public ERROR_RESULT SendAudioQualityMute(bool mute)
        {
            Iris.AudioQualityHdr.AudioQualityCmd command = mute ? Iris.AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_STOP
                                                                : Iris.AudioQualityHdr.AudioQualityCmd.AUDIO2_COMMAND_START;
            Iris.AudioQualityHdr msg = new Iris.AudioQualityHdr();
            msg.command = (UInt16)command;
            byte[] data = new byte[16];//byte[Audio2 command hdr size]
            msg.Read(data, 0, data.Length);
            return SendData(SOCKET_TYPE_R.AUDIO2, data);
        }

        public ERROR_RESULT EnableBlankScreen(bool enable)
        {
            // The flag travels as 1 or 0 in lparam.
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (uint)Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_BLANK_SCREEN_CHANGED, (uint)(enable ? 1 : 0));
        }

        public ERROR_RESULT SendLockInput(bool enable)
        {
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (uint)Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_LOCK_INPUT_CHANGED, (uint)(enable ? 1 : 0));
        }


        public ERROR_RESULT DoAutoLogin()
        {
            // Only wparam carries the request; lparam stays 0.
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (uint)(Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_GET_AUTO_LOGIN_SATE));
        }

        /// <summary>
        /// The profile click is recorded even when doSync is false and nothing is sent.
        /// </summary>
        public ERROR_RESULT SetVideoProfile(uint profile, bool doSync = true)
        {
            _kibanaHelper.UpdatePpBenchmarkFeatureItemClicked(Kibana.PerformanceReport.Benchmark.FEATURE_ITEM_SWITCHED.PROFILE, 1);
            if (doSync)
            {
                return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (UInt32)Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_VIDEO_PROFILE_CHANGED, profile);
            }

            return ERROR_RESULT.ERROR_SUCCESS;
        }

        public ERROR_RESULT InformSrsSessionRecording(bool start)
        {
            // The boolean is mapped to a SessionRecordingState value before it goes into lparam.
            uint wp = (uint)(start ? SessionRecordingState.Start
                                   : SessionRecordingState.Stop);
            return SendCommandMessage((UInt16)Iris.IRISCommand.CmdType.STREAM_SRS_APP_INFO, (UInt32)Iris.IRISCommand.SrsApp.SRS_APP_UI_CMD.UI_RECORDING_STATE_UPDATE, wp);
        }

        public (uint, uint) GetDispResolution()
        {
            // Reads the resolution from the session settings, not from anything the server
            // reported.
            return (_envData._Settings._Resolution.Width, _envData._Settings._Resolution.Height);
        }

        public bool IsBECapabilityOn(SRC_CAPABILITY flag)
        {
            return _envData.IsBECapabilityOn(flag);
        }

        /// <summary>
        /// To cehck if feature on SRS on
        /// </summary>
        /// <param name="flag"></param>
        /// <returns></returns>
        public bool IsSRSCapabilityOn(SRS_CAPABILITY flag)
        {
            return _envData.IsSRSCapabilityOn(flag);
        }

        public bool IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION flag)
        {
            // Returns false until apiSrsInfo has been filled, which UpdateServerInfo does on a
            // successful service get.
            return _envData.apiSrsInfo?.AggregatePermissionObj.IsFlagOn((uint)flag) ?? false;
        }

        public bool IsEnablePasteAsKeyStroke()
        {
            return _EnablePastClipboardAsKeyStroke;
        }

        /// <summary>
        /// Needs _envData and a non-empty password. Logs in first if no access token exists,
        /// resolves a shared query key when SrsType is 2, then runs service get and copies the
        /// reply into _envData. The code treats 20200 as success and maps 40416, 43416 and 43409 to
        /// specific results; any other code ends as ERROR_COMMON_CLOUD_API_ERROR.
        /// </summary>
        private async Task<ERROR_RESULT> UpdateServerInfo()
        {
            if (_envData == null || _envData.Password.Length <= 0)
            {
                CLogger.LOG_ERR(ModuleName, "[Cloud] Invalid parameters...");
                return ERROR_RESULT.ERROR_COMMON_INVALID_PARAMETERS;
            }

            ERROR_RESULT result = ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR;
            // The message from any earlier call is cleared, and a new CloudCtrl is built from the
            // current environment data on every call.
            _apiMessage = null;
            _cloudApi = new solmetix.Cloud.CloudCtrl(_envData);

            int code;
            string response;
            // Login runs only when CloudCtrl reports no existing access token.
            if (!_cloudApi.IsAccessTokenEixst())
            {
                if (_envData.Account.Length <= 0 || _envData.Password.Length <= 0)
                {
                    CLogger.LOG_ERR(ModuleName, "[Cloud] Invalid verify parameters...");
                    return ERROR_RESULT.ERROR_COMMON_INVALID_PARAMETERS;
                }

                CLogger.LOG_INFO(ModuleName, "[Cloud] Start to verify...");
                (_, code, response) = await _cloudApi.LoginVerify(_envData.Account, _envData.Password);
                // Any failing login code returns the generic cloud error and leaves _apiMessage
                // null.
                if (code != 20200)
                {
                    return result;
                }
            }

            CLogger.LOG_INFO(ModuleName, "[Cloud] Start to service_get...");
            string queryKey = UniqueId;
            // For SrsType 2, a remote-desktop service get runs first, and its shared token becomes
            // the query key for the main call, falling back to UniqueId.
            if (_envData.SrsType == 2)
            {
                (_, code, response) = await _cloudApi.ServiceGet(UniqueId, ServiceCategoryDefines.SERVICE_ID_REMOTE_DESKTOP, _envData.MultiSessionType, "", "");
                if (code != 20200)
                {
                    ApiResultBase errorResult = new ApiResultBase(response);
                    _apiMessage = errorResult.Messages;
                    // For 43409 the full reply is kept in ResultServiceGet so callers can read it,
                    // and FromBackendError maps the code to a result.
                    if (code == 43409)
                    {
                        ResultServiceGet = new ApiResultServiceGet(response);
                        result = solmetix.Cloud.CloudCtrl.FromBackendError(code, result);
                    }
                    return result;
                }

                ApiResultServiceGet sharedResult = new ApiResultServiceGet(response);
                queryKey = sharedResult.Data?.ServiceToken?.Server?.SharedToken ?? UniqueId;
            }

            (_, code, response) = await _cloudApi.ServiceGet(queryKey, _envData.GetServiceCategory(), _envData.MultiSessionType, "", "");
            if (code == 20200)
            {
                CLogger.LOG_DEBUG(ModuleName, "[Cloud] Service get result received, length:{0}", response?.Length ?? 0);
                ApiResultServiceGet serviceGet = new ApiResultServiceGet(response);
                // Copies the ServiceToken-level session notification into the Server object by
                // rebuilding it from its JSON string.
                serviceGet.Data.ServiceToken.Server._SessionNotification = new ApiServerInfo.SessionNotification(serviceGet.Data.ServiceToken._SessionNotification.ToJsonString());
                string sharedToken = serviceGet.Data?.ServiceToken?.Server?.SharedToken ?? "";
                string spid = serviceGet.Data?.ServiceToken?.Server?.SPID ?? "";
                // For SrsType 3, both the shared token and the SPID are set to the query key,
                // which here is UniqueId.
                if (_envData.SrsType == 3)
                {
                    sharedToken = spid = queryKey;
                }

                // Falls back to DEV_TYPE_UNKNOWN when the reply has no OS field.
                _envData.SrsDevType = serviceGet.Data?.ServiceToken?.Server?.Extra_Info?.OS ?? Iris.DEV_TYPE.DEV_TYPE_UNKNOWN;
                _envData.apiSrsInfo = new StreamerInfo(UniqueId, sharedToken, spid,
                    serviceGet.Data?.ServiceToken?.Info?.Credential ?? "",
                    serviceGet.Data?.ServiceToken?.Server,
                    serviceGet.Data?.ServiceToken?.AggregatePermission ?? "",
                    serviceGet.Data?.ServiceToken?.SessionControl,
                    serviceGet.Data?.ServiceToken?.RelayControl);
                // ReqPwd takes ForceAuth from the stored server info and becomes 0 when that field
                // is missing.
                _envData._Credential.ReqPwd = _envData.apiSrsInfo?.Info.Extra_Info?.ForceAuth ?? 0;
                _envData.Watermark = serviceGet.Data?.ServiceToken?.Watermark;
                result = ERROR_RESULT.ERROR_SUCCESS;
            }
            else if (code == 40416)
            {
                // 40416 maps to ERROR_BEAPI_SOS_NOT_EXIST for SrsType 3, 4 or 5, and to
                // ERROR_BEAPI_NOT_ACCESSIBLE for any other type.
                if (_envData.SrsType == 3 || _envData.SrsType == 4 || _envData.SrsType == 5)
                {
                    result = ERROR_RESULT.ERROR_BEAPI_SOS_NOT_EXIST;
                }
                else
                {
                    result = ERROR_RESULT.ERROR_BEAPI_NOT_ACCESSIBLE;
                }
            }
            else if (code == 43416)
            {
                result = ERROR_RESULT.ERROR_BEAPI_SOS_AR_NOT_GRANTED;
            }
            else if (code == 43409)
            {
                ApiResultBase errorResult = new ApiResultBase(response);
                _apiMessage = errorResult.Messages;
                ResultServiceGet = new ApiResultServiceGet(response);
                result = solmetix.Cloud.CloudCtrl.FromBackendError(code, result);
            }
            else
            {
                // When the reply has no message text, _apiMessage becomes "error:" plus the Result
                // field, or "error:-5" when Result is null.
                ApiResultBase errorResult = new ApiResultBase(response);
                if (string.IsNullOrEmpty(errorResult.Messages))
                {
                    _apiMessage = string.Format("error:{0}", errorResult.Result ?? -5);
                }
                else
                {
                    _apiMessage = errorResult.Messages;
                }
                result = ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR;
            }

            return result;
        }
    }
}
