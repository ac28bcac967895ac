/*
 * Contracts between a session controller and its owners. ISessionCtrl is the outward surface: it
 * connects and closes the server link, sends command, control and video-ack messages, changes
 * monitors, fps and video profile, and answers capability and permission queries. Results come
 * back as ERROR_RESULT codes or tuples. ISessionCtrlListener takes the controller's callbacks:
 * state and event changes, credential prompts, incoming video, audio, clipboard, cursor, print,
 * chat and file-transfer data, and report requests. Narrower listeners cover benchmark pings,
 * remote USB and clipboard operations, print reports, SSH credential retry and off-session feature
 * authorization.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Security.Cryptography;
using System.Threading.Tasks;
using System.Windows.Interop;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using solmetix.SrDataCh;
using System.Text.Json;
using System.Runtime.CompilerServices;
using System.Text.Json.Nodes;
using System.Windows;
using System.Windows.Forms;
using solmetix.Sessions.Kibana;

namespace solmetix.Sessions
{
    public interface ISessionCtrl
    {
        void UpdateCloudAccessToken(string token);
        ERROR_RESULT ConnectServer();
        void CloseServer();
        (bool result, SESSION_STATE state) IsConnected();
        bool IsRelayConnection();
        ERROR_RESULT SendCommandMessage(CommandMsg msg);
        ERROR_RESULT SendControlMessage(ControlMsg msg);

        ERROR_RESULT SendVideoAck(bool newFrame, uint dispID = 0); // the gmp1 display ID is 0
        ERROR_RESULT SwitchNextMonitor();
        ERROR_RESULT SwitchMonitor(uint id);
        ERROR_RESULT SwitchTerminalSession(uint id);
        ERROR_RESULT SendCtrlAltDelMsg();
        ERROR_RESULT ShowRemoteCursor(bool show);

        ERROR_RESULT SwitchFps(int fps);
        ERROR_RESULT EnableBlankScreen(bool enable);
        ERROR_RESULT SendLockInput(bool enable);

        /// <summary>
        /// doSync defaults to true; pass false to set the profile without the synchronizing step
        /// the flag selects.
        /// </summary>
        ERROR_RESULT SetVideoProfile(uint profile, bool doSync = true);

        (uint width, uint height) GetDispResolution();

        /// <summary>
        /// Each check takes one flag of its own enum and reports whether that bit is on for the
        /// session.
        /// </summary>
        bool IsBECapabilityOn(SRC_CAPABILITY flag);
        bool IsSRSCapabilityOn(SRS_CAPABILITY flag);
        bool IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION flag);
    }

    public interface ISessionCtrlListener
    {
        /// <summary>
        /// extCode defaults to EXT_NONE; EXT_HANDSHAKE_WAIT_PERMISSION is the other defined code.
        /// </summary>
        void OnUpdateSessionState(SESSION_STATE state, int extCode = (int)SESSION_EXT_CODE.EXT_NONE, bool refreshSrsList = false);
        /// <summary>
        /// The meaning of extInfo and extJson depends on evt; for EVENT_FORCE_DISCONNECT, extInfo
        /// carries a DISCONNECT_REASON.
        /// </summary>
        void OnSessionEvent(SESSION_EVENT evt, int extInfo = 0, string extJson = null);
        void OnSessionRequest(SESSION_REQUEST req, int param);
        void OnUpdateProcessingMessage(SESSION_PROC_MSG_TYPE msgType);
        /// <summary>
        /// The listener writes the answer into the ref arguments and returns whether it supplied
        /// one.
        /// </summary>
        bool OnRequestSPIDPassword(ref string password);
        bool OnRequestSecurityCode(ref string passCode, ref bool save, bool showError); // check only, no popup dialog
        bool OnRequestPersonalCode(ref string passCode, bool showError);
        void OnUpdateVoiceChatEvent(IRISCommand.VOICE_CHAT_EVENT evt, uint lparam);

        /// <summary>
        /// C# async methods cannot take ref parameters, so these variants return the prompted
        /// values in a tuple instead.
        /// </summary>
        Task<(bool result, string passCode, bool save)> OnRequestSecurityCodeAsync(DEV_TYPE os, string srsName, int error);
        Task<(bool result, string passcode)> OnRequestPersonalCodeAsync(DEV_TYPE os, string srsName, int error);
        Task<(bool result, OSCredential newOsc)> OnRequestOSCredentialAsync(OSCredential credential);

        //video audio
        void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideoType);
        void OnReceiveAudio(byte[] data, int len, int timestamp);
        void OnReceiveAudioSample(AudioFormat format);
        void OnReceiveAudioQualityFmt(AudioQualityFmt audioQualityFmt);
        void OnReceiveAudioQualityMenuChange(bool isEnable);
        void OnReceiveRemoteMicFormat(AudioFormat format);

        //clipboard cursor print
        void OnReceiveClipboardInfo(byte[] data);
        void OnReceiveClipboardFileInfo(string strInfo);
        void OnReceiveCursorInfo(byte[] data);
        void OnReceivePrintInfo(byte[] data, string fileName);
        void OnRemoteMicStatus(IRISCommand.MICROPHONE_STATUS status);

        //chat data
        void OnReceiveChatData(string msg);
        void OnReceiveVoiceChatData(byte[] data);

        void OnReceiveSRSVideoFrameInfo(VideoPerformanceFrameInfo videoPerformanceFrameInfo);
        void OnBenchmarkLog(string msg);

        void OnHandleDataChCommand(DataChCommand cmd);
        /// <summary>
        /// The list is passed by ref, so the listener may fill it or replace it.
        /// </summary>
        bool OnRequestSessionRecordingReports(ref List<solmetix.Sessions.Kibana.SessionRecordingReport.Param> reports);
        bool OnRequestKibanaPerformanceInfo(ref PerformanceReport.Settings settings, ref PerformanceReport.Video video);

        void OnReceiveFTC(string jsonString, byte[] dataBuffer, int dataLen);

        void OnReceiveDeviceChange(bool isArrival);
        void OnHandleFileDrag(string data);

        void OnClipboard2OPDataReceive(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data);
        void OnShowQuestionNaire(ulong questionNaireId, ulong sessionId, ulong firstSessionId, string kibanaHeader);
        void OnRemoteUsbOpDataReceive(FTCInfo info);
        void OnRemoteUsbStatusResponse(IRISCommand.DEVICE_REDIRECTION status);
        bool OnCheckH265Supported();
        /// <summary>
        /// The listener sets both flags through ref.
        /// </summary>
        void OnCheckTeam(ref bool isSos, ref bool isStbPlusAdmin);

        void OnRemoteCameraStatus(uint wParam, uint lParam);
    }


    public interface IBenchmarkListener
    {
        void OnMessageLog(string message);
        bool OnSendPing(uint tick, uint latency, uint counter, uint timeout, uint lastRft,uint lastFps,uint lastBps);
        bool OnSendRTT(uint tick);
        bool OnNetworkQualityChanged(Benchmark.NETWORK_QUALITY_TYPE type, uint extValue);
        //主要是用来在Session.cs文件中打印Log
        void OnPrintBenchmarkLog(string message);
        void OnSessionHeartbeat(int duration, int avgPing, double avgFPS, double avgBandwidth);
    }

    public interface IRemoteOPListener
    {
        ERROR_RESULT OnRequestNewSessionInfo(ref ConnectInfo info, string type);
        /// <summary>
        /// These two have the same signatures as the ISessionCtrlListener methods, so a class
        /// implementing both interfaces can satisfy each with one method.
        /// </summary>
        void OnClipboard2OPDataReceive(int jsonDataLen, byte[] jsonData, int dataLen, byte[] data);
        void OnRemoteUsbOpDataReceive(FTCInfo info);
    }

    public interface IRemotePrintListener
    {
        void OnPrintReport(string fileName, byte[] data, PrintStatus status, ERROR_RESULT error);
    }

    public interface ISSHFlowControllListener
    {
        /// <summary>
        /// Being an out parameter, newOsc must be assigned on every return path, including a false
        /// result.
        /// </summary>
        bool RequestOSCredential(int error, string errorMsg, out OSCredential newOsc);
    }

    public interface IOffSessionCtrlListener
    {
        /// <summary>
        /// Returns the auth info as a JSON string.
        /// </summary>
        string OnGetFeatureJsonAuthInfo();
    }
}
