/*
 * Owns at most one instance of each cached report kind per helper, plus a common header filled
 * from the constructor. Callers get a report from an Attach method, fill it in, and pass a list of
 * reports to PackReport. PackReport puts the header first, joins each report's output with commas,
 * and logs a debug variant. Two exceptions: the connection report exists only after
 * UpdateConnectTime has run, and AttachSrsUpgradeReport builds a new object on each call. Reset
 * clears only the connection and feature reports. Static converters map session, device and result
 * data onto the report enums.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Security.Cryptography;
using System.Text;
using solmetix.Common;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Sessions.Kibana
{
    public class KibanaReportHelper : ILogSource
    {
        /// <summary>
        /// Created only by UpdateConnectTime; AttachConnectionReport never creates it.
        /// </summary>
        private SessionConnectionReport _connect;
        private SatisfactionTrackingReport _satisfactionTracking;
        private PerformanceReport.Benchmark _pPBenchmark;
        private FeatureReport _features;
        private HeartbeatReport _heartbeat;
        private Clipboard2Report _clipboard2;
        private RemoteUsbReport _remoteUsb;

        /// <summary>
        /// Filled by the constructor and UpdateSessionId. Its packed output starts every string
        /// that PackReport and GetHeader return.
        /// </summary>
        private CommonHeader _commonHeader = new CommonHeader();
        public virtual string ModuleName { get { return "KibanaHelper"; } }

        public KibanaReportHelper(string appVer, KIBANA_ENDPOINT_TYPE endpointType, string endpointId, string oem, int teamId, int teamType, ComputerListVersion listVersion)
        {
            _commonHeader.EndpointVersion = appVer;
            _commonHeader.EndpointType = endpointType;
            _commonHeader.EndpointID = endpointId;
            _commonHeader.OEM = oem;
            _commonHeader.TeamId = teamId;
            _commonHeader.TeamType = teamType;
            _commonHeader.ListVersion = listVersion;
        }

        /// <summary>
        /// Creates the connection report on first use, so this must run before
        /// AttachConnectionReport can return a non-null report.
        /// </summary>
        public void UpdateConnectTime(CONNECTION_SECT sect, bool isEnd = false)
        {
            if (_connect == null)
            {
                _connect = new SessionConnectionReport();
            }

            _connect.UpdateConnectTime(sect, isEnd);
        }

        public bool IsConnectTimeValid(CONNECTION_SECT sect, bool isEnd = false)
        {
            // False when no connection report exists yet, as well as when the report itself says
            // the time is not valid.
            return _connect?.IsConnectTimeValid(sect, isEnd) ?? false;
        }

        /// <summary>
        /// Stamps the result code and returns the cached report. It returns null if
        /// UpdateConnectTime has never run, and PackReport skips null entries.
        /// </summary>
        public SessionConnectionReport AttachConnectionReport(int resultCode)
        {
            if (_connect != null)
                _connect.ResultCode = resultCode;

            return _connect;
        }

        public SatisfactionTrackingReport AttachSatisfactionTrackingReport()
        {
            if (_satisfactionTracking == null)
            {
                _satisfactionTracking = new SatisfactionTrackingReport();
            }
            return _satisfactionTracking;
        }

        public PerformanceReport.Benchmark AttachPpBenchmark()
        {
            if (_pPBenchmark == null)
                _pPBenchmark = new PerformanceReport.Benchmark();

            return _pPBenchmark;
        }

        // extended by caller.
        public void UpdatePpBenchmarkFeatureItemClicked(PerformanceReport.Benchmark.FEATURE_ITEM_SWITCHED item, int flag)
        {
            // Creates the benchmark if needed, so switch flags recorded before AttachPpBenchmark
            // are kept.
            if (_pPBenchmark == null)
                _pPBenchmark = new PerformanceReport.Benchmark();

            _pPBenchmark.SetFeatureItemSwitched(item, flag);
        }

        public FeatureReport AttachFeatureReport()
        {
            if (_features == null)
                _features = new FeatureReport();
            return _features;
        }

        public HeartbeatReport AttachHeartbeatReport()
        {
            if (_heartbeat == null)
                _heartbeat = new HeartbeatReport();

            return _heartbeat;
        }

        public Clipboard2Report AttachClipboard2Report()
        {
            if (_clipboard2 == null)
                _clipboard2 = new Clipboard2Report();
            return _clipboard2;
        }

        public RemoteUsbReport AttachRemoteUsbReport()
        {
            if (_remoteUsb == null)
                _remoteUsb = new RemoteUsbReport();
            return _remoteUsb;
        }

        /// <summary>
        /// Not cached: each call returns a fresh report carrying only the given reason code, with
        /// Action and TriggeredBy at their defaults.
        /// </summary>
        public SrsUpdateReport AttachSrsUpgradeReport(Cloud.SrsUpgradeReasonCode code = Cloud.SrsUpgradeReasonCode.NullData)
        {
            return new SrsUpdateReport
            {
                Error = code
            };
        }

        public void UpdateFeatureFlag(KIBANA_FEATURE_ID id, int flag)
        {
            // Creates the feature report on first use. This path never passes isDefault, and the
            // false returned for unknown ids does not reach the caller.
            if (_features == null)
                _features = new FeatureReport();

            _features?.UpdateFeatureFlag(id, flag);
        }

        public void Reset()
        {
            // Heartbeat, clipboard, USB, satisfaction and benchmark reports keep their data.
            _connect?.Reset();
            _features?.Reset();
        }

        public string PackReport(List<IKibanaReport> reports)
        {
            // An empty list logs an error and returns an empty string, so no header is sent on its
            // own.
            if (reports.Count <= 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Invalid parameter for send report.");
                return "";
            }

            // Convert each kibanaReport to string messages.
            var report = _commonHeader.PackReport();
            var debug = _commonHeader.PackReport(true);
            foreach (var item in reports)
            {
                if (item == null) continue;

                // Each report is packed twice. The debug string is only written to the log; the
                // encoded one is returned.
                debug += string.Format(",{0}", item.PackReport(true));
                report += string.Format(",{0}", item.PackReport(false));
            }

            CLogger.LOG_DEBUG(ModuleName, " {0}", debug);
            return report;
        }

        /// <summary>
        /// Returns the same header text that PackReport uses as its prefix.
        /// </summary>
        public string GetHeader()
        {
            return _commonHeader.PackReport();
        }

        public void UpdateSessionId(ulong sid)
        {
            // Affects only strings packed after this call.
            _commonHeader.SessionID = sid;
        }

        // Common function.
        public static (KIBANA_RESULT, int) ConvertResult(SessionEnvData envData)
        {
            KIBANA_RESULT result = KIBANA_RESULT.SRS_CONNECTED_ERR;
            int err = 0;
            var code = envData.SessionResult;

            if (code == ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR)
            {
                result = envData.ApiCodeResult != 0 ? KIBANA_RESULT.API_ERR_W_RC : KIBANA_RESULT.API_ERR_WO_RC;
                err = envData.ApiCodeResult != 0 ? envData.ApiCodeResult : envData.ApiStatusResult;
            }
            else if ((int)code >= -102 && (int)code <= -100)
            {
                result = envData.apiSrsInfo?.Info?.Online == true ? KIBANA_RESULT.PROBE_FAIL_SRS_ONLINE : KIBANA_RESULT.PROBE_FAIL_SRS_OFFLINE;
                err = (int)envData.SessionResult;
            }
            else if (code == ERROR_RESULT.ERROR_AUTH_SRS_BUSY)
            {
                result = KIBANA_RESULT.SRS_BUSY;
                err = (int)envData.SessionResult;
            }
            else if (code == ERROR_RESULT.ERROR_AUTH_SRS_FEAT_NOT_SUPPORT)
            {
                result = KIBANA_RESULT.FEAT_NOT_SUPPORT;
                err = (int)envData.SessionResult;
            }
            else if (code <= ERROR_RESULT.ERROR_VIRTUAL_CHANNEL_SET_FAILED && code >= ERROR_RESULT.ERROR_VIRTUAL_CHANNEL_ENABLE_H264)
            {
                result = KIBANA_RESULT.SOCKET_ERR;
                err = (int)envData.SessionResult;
            }
            else if (code == ERROR_RESULT.ERROR_SESSION_TIME_LIMITED_EXPIRED)
            {
                result = KIBANA_RESULT.IDLE_CLOSE;
                err = (int)envData.SessionResult;
            }
            else if (code == ERROR_RESULT.ERROR_SUCCESS)
            {
                // Success reports error 0, split by whether the user closed the session.
                result = envData.UserClosed == true ? KIBANA_RESULT.USER_CLOSE : KIBANA_RESULT.BG_CLOSE;
            }
            else
            {
                err = (int)envData.SessionResult;
            }

            return (result, err);
        }

        /// <summary>
        /// Prefers the backend's SRS type. Missing info is treated as 0. Unless 0 is one of the
        /// listed backend types, it falls through to the local SrsType. Null envData gives
        /// UNDEFINED.
        /// </summary>
        public static KIBANA_SRS_TYPE ConvertSRSType(SessionEnvData envData)
        {
            KIBANA_SRS_TYPE srsType = KIBANA_SRS_TYPE.UNDEFINED;
            if (envData != null)
            {
                switch ((BackendSrsType)(envData.apiSrsInfo?.Info?.SrsType ?? 0))
                {
                    case BackendSrsType.SPID:
                        srsType = KIBANA_SRS_TYPE.GENERIC;
                        break;

                    case BackendSrsType.CSRS:
                        srsType = KIBANA_SRS_TYPE.CSRS;
                        break;

                    case BackendSrsType.SOS:
                        srsType = KIBANA_SRS_TYPE.SOS;
                        // An AR session refines SOS into SOS_AR.
                        if (envData.IsARSOS == true) srsType = KIBANA_SRS_TYPE.SOS_AR;
                        break;
                    case BackendSrsType.RDS:
                    case BackendSrsType.RDP:
                        srsType = KIBANA_SRS_TYPE.RDP;
                        break;
                    case BackendSrsType.VNC:
                        srsType = KIBANA_SRS_TYPE.VNC;
                        break;
                    default:
                        switch ((SERVER_TYPE)envData.SrsType)
                        {
                            case SERVER_TYPE.SERVER_REGULAR:
                                // If apiSrsInfo is null, the lifted comparison is false and the
                                // result is GENERIC; a non-empty shared credential gives
                                // CUSTOMIZED.
                                srsType = (envData.apiSrsInfo?.SharedCredential.Length > 0) ? KIBANA_SRS_TYPE.CUSTOMIZED : KIBANA_SRS_TYPE.GENERIC;
                                break;
                            case SERVER_TYPE.SERVER_SHARED:
                                srsType = KIBANA_SRS_TYPE.CSRS;
                                break;
                            case SERVER_TYPE.SERVER_SOS:
                                srsType = KIBANA_SRS_TYPE.SOS;
                                if (envData.IsARSOS == true) srsType = KIBANA_SRS_TYPE.SOS_AR;
                                break;
                            default:
                                break;
                        }
                        break;
                }
            }

            return srsType;
        }

        /// <summary>
        /// AR, tablet and handheld variants collapse onto their base OS. Any device type not listed
        /// gives UNDEFINED.
        /// </summary>
        public static KIBANA_OS ConvertDeviceType(Iris.DEV_TYPE type)
        {
            var result = KIBANA_OS.UNDEFINED;

            switch (type)
            {
                case Iris.DEV_TYPE.DEV_TYPE_IOS_AR:
                case Iris.DEV_TYPE.DEV_TYPE_IPAD:
                case Iris.DEV_TYPE.DEV_TYPE_IPHONE:
                case Iris.DEV_TYPE.DEV_TYPE_IPODTOUCH:
                    result = KIBANA_OS.IOS;
                    break;
                case Iris.DEV_TYPE.DEV_TYPE_ANDROID_AR:
                case Iris.DEV_TYPE.DEV_TYPE_ANDROID:
                    result = KIBANA_OS.ANDROID;
                    break;
                case Iris.DEV_TYPE.DEV_TYPE_WINDOWS:
                case Iris.DEV_TYPE.DEV_TYPE_WINDOWS_RDP:
                    result = KIBANA_OS.WINDOWS;
                    break;
                case Iris.DEV_TYPE.DEV_TYPE_WINDOWS_METRO:
                    result = KIBANA_OS.WIN_METRO;
                    break;
                case Iris.DEV_TYPE.DEV_TYPE_MAC:
                    result = KIBANA_OS.MAC;
                    break;
                case Iris.DEV_TYPE.DEV_TYPE_LINUX:
                    result = KIBANA_OS.LINUX;
                    break;
                default:
                    break;
            }
            return result;
        }

        /// <summary>
        /// WebSocket is checked first, so a relay over WebSocket is never reported as MULTI_RELAY.
        /// Other connection types and null envData give UNDEFINED.
        /// </summary>
        public static KIBANA_CONNECTION_TYPE ConvertConnectionType(SessionEnvData envData)
        {
            KIBANA_CONNECTION_TYPE conn = KIBANA_CONNECTION_TYPE.UNDEFINED;
            if (envData != null)
            {
                switch (envData._ConnectInfo.ConnectionType)
                {
                    case SRS_CONNECT_TYPE.LAN_SSL:
                        if (envData._ConnectInfo.EnableWebSocket == true)
                            conn = KIBANA_CONNECTION_TYPE.LAN_WEBSOCKET;
                        else
                            conn = KIBANA_CONNECTION_TYPE.LAN_SSL;
                        break;

                    case SRS_CONNECT_TYPE.WAN_RELAY:
                        if (envData._ConnectInfo.EnableWebSocket == true)
                            conn = KIBANA_CONNECTION_TYPE.RELAY_WEBSOCKET;
                        else if (envData.IsSRSCapabilityOn(SRS_CAPABILITY.MULTI_SESSIONS_REMOTE) == true)
                            conn = KIBANA_CONNECTION_TYPE.MULTI_RELAY;
                        else
                            conn = KIBANA_CONNECTION_TYPE.RELAY;
                        break;

                    default:
                        break;
                }
            }

            return conn;
        }

        /// <summary>
        /// A plain cast with no range check: an int with no named member still becomes an enum
        /// value.
        /// </summary>
        public static KIBANA_AUDIO_QUALITY_TYPE ConvertAudioQualityType(int type)
        {
            return (KIBANA_AUDIO_QUALITY_TYPE)type;
        }

        /// <summary>
        /// Hashes the UTF-8 bytes of the input with SHA-1 (20 bytes) and renders them through
        /// StringOperation.ToHexString; the using block disposes the hasher.
        /// </summary>
        public static string UtilSha1(string org)
        {
            using (var sha1 = SHA1.Create())
            {
                return StringOperation.ToHexString(sha1.ComputeHash(Encoding.UTF8.GetBytes(org)));
            }
        }
    }

}
