/*
 * Holds the per-session state that a connection reads and updates: connection info, credentials,
 * client settings, policy, team data and the features the remote side reports. The constructor
 * creates the main nested objects. Capability checks decode hex strings into flag sets on first
 * use and cache them, so their sources, CapabilityHex and apiSrsInfo, should be in place before
 * the first query. GetServiceCategory derives a service id from SrsType and SessionCategory, and
 * Reset clears the error fields between attempts. Resolution and ThreadDestroy are small shared
 * holders used alongside it.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Iris;
using solmetix.JalbeLio;
using solmetix.Utilities;
using static solmetix.Cloud.ServiceCategoryDefines;
using static solmetix.Cloud.CloudCtrl;
using static solmetix.Iris.IRIS;
using Watermark = solmetix.Cloud.ApiResultServiceGet.ServiceGetResultData.ApiResultServiceToken.WatermarkInfo;

namespace solmetix.Sessions;



public class SessionEnvData: EnvData {

    // Bits of _Settings.VideoProfile. Bit 0 is the performance (encoder) profile the team feature
    // sets also test with 0x1; the HDR playback bit is not in the tree (this build takes 0x4).
    public const uint VIDEO_PROFILE_CTRL_PERFORMACCE_MODE = 0x1;
    public const uint VIDEO_PROFILE_CTRL_HDR_PLAYBACK_MODE = 0x4;

    /// <summary>
    /// Parsed once from CapabilityHex on the first IsBECapabilityOn call and never rebuilt, so
    /// later changes to CapabilityHex are not seen by that method.
    /// </summary>
    private BitFlags _capabilityBE;

    /// <summary>
    /// Same one-time parse for IsSRSCapabilityOn. If apiSrsInfo is still null at the first call, an
    /// empty string is parsed, and that result sticks.
    /// </summary>
    private BitFlags _capabilitySRS;

    /// <summary>
    /// Unlike the two BitFlags caches, each HexStringFeatureUtil is parsed again on every call
    /// while IsValid reports false, so a value that arrives later can still be picked up.
    /// </summary>
    private HexStringFeatureUtil _capabilityExtSRSState;

    private HexStringFeatureUtil _aggregatePermission;

    public ConnectInfo _ConnectInfo { get; set; }

    public solmetix.Cloud.StreamerInfo apiSrsInfo;

    /// <summary>
    /// Data Definition : SERVER_TYPE 
    /// </summary>
    public int SrsType { get; set; }

    public DEV_TYPE SrsDevType { get; set; } = DEV_TYPE.DEV_TYPE_UNKNOWN;
    public bool IsLocalSrs { get; set; }

    public string MultiSessionType { get; set; }

    /// <summary>
    /// Data Definition : SosConnectType 
    /// </summary>
    public SosConnectType SOSConnectType { get; set; } = 0;

    public int SessionCategory { get; set; } = -1;

    public int SOSPrivilegeStateSystem { get; set; } = -1;

    public bool NewWindowForSession { get; set; } = true;

    /// <summary>
    /// True only when every bit of connectType is set: for a mask of two flags both must be
    /// present, and 0 always yields true.
    /// </summary>
    public bool IsSOSType(SosConnectType connectType) {
        return (SOSConnectType & (connectType)) == (connectType);
    }

    public bool IsARSOS => SrsDevType == DEV_TYPE.DEV_TYPE_IOS_AR || SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID_AR;


    public Watermark Watermark { get; set; }

    public int AutoReconnectTimeout { get; set; }
    public int InitRetryTimeout { get; set; }

    public ulong SessionLogId { get; set; }

    public ulong FirstSessionLogId { get; set; }

    //socket environment
    public ERROR_RESULT SessionResult { get; set; }
    public int ApiStatusResult { get; set; }

    public int ApiCodeResult { get; set; }
    public ERROR_RESULT SocketErr { get; set; }

    public string AuthAckErrorMessage { get; set; } = string.Empty;
    public bool FirstPersonalCode { get; set; } = true;

    public bool UserClosed { get; set; }

    public string ClientDeviceName { get; set; } = string.Empty;

    public int ForcedDisconnected { get; set; }
    public bool Reconnecting { get; set; }

    public byte AuthAckRetryType { get; set; }

    public REMOTE_AUTH_ACK_JSON_ERROR AuthAckError { get; set; }


    public Credential _Credential { get; set; }
    public class Credential {
        public string ConnectPassword { get; set; } = string.Empty;
        public string SCode { get; set; } = string.Empty;
        public OSCredential OSCredential { get; set; } = new OSCredential();
        public string PersonalCode { get; set; } = string.Empty;
        public string PermissionToken { get; set; } = string.Empty;
        public string ExpiredPassword { get; set; } = string.Empty;
       
        public int ReqPwd{ get; set; }
        public bool TwoFAVerified { get; set; }

        /// <summary>
        /// ReqPwd is widened to long before masking. With ReqPwd 6 (binary 110), type 2 gives true
        /// and type 3 gives false because bit 0 is clear.
        /// </summary>
        public bool IsReqPwd(uint type) {
            return (ReqPwd & (long)type) == (long)type;
        }
        public bool saveSCode { get; set; }
    }
    public FeatureControl _FeatureControl { get; set; }
    public class FeatureControl {
        public bool MultiVideoStream { get; set; }
        public bool MultiVideoType { get; set; } = true; //false: virtual mode mmcap, true: attach mode
    }
    public Settings _Settings { get; set; }
    public class Settings {
        public int AudioQualityOption { get; set; } = 1; //only support high-level
        public bool EnablePremiumRelay { get; set; }
        public bool AllowOptimize3G { get; set; }
        public int Fps { get; set; } = 30;
        public int LanFps { get; set; } = 30;
        public EnumResolutions ResolutionOption { get; set; } = EnumResolutions.RES_NATIVE;
        public Resolution _Resolution { get; set; } = new Resolution();
        public bool EnableRDPPassthrough { get; set; } = true;
        public int DpiScale { get; set; } = 100;

        public bool ShowSolidColorBackground { get; set; }

        public bool KeyboardInput2 { get; set; }

        public bool RemoteUsb { get; set; }

        public bool EnableAudioQuality { get; set; }

        public bool AudioMute { get; set; }

        public bool PerformanceOptLegacyMode { get; set; } 

        public bool PerformanceOptLegacyModeSOS { get; set; }

        
        public bool EnableVideoCodecH265 { get; set; }

        public int PerformanceProfile { get; set; }

        public uint VideoProfile { get; set; }

        public bool ShowRemoteCursor { get; set; }
        public bool SupportShowRmoteCursor { get; set; }


        public bool EnableVideoPerformanceLog { get; set; }

        public bool EnableClipboard2 { get; set; }

        public bool EnableVideo240FPS { get; set; }

        public int PerformanceOptFPS { get; set; }

        public bool EnableLegacyMode { get; set; }
        public bool EnableLegacyModeSOS { get; set; }

        //WebView Display
        public int DisplayMethod { get; set; }
        public int VideoDataFormat { get; set; }
        public bool EnableHardwareAcceleration { get; set; }

        public bool IsV3BackgroundMode { get; set; }

        public bool EnableQuic { get; set; }
        public bool ForceRelayConnect { get; set; }
        public bool EnableSessionRecording  { get; set; }
        public bool EnableSessionRecordingVp9  { get; set; }
        public string SessionRecordingPath { get; set; } = string.Empty;
        public int SessionRecordingMaxSize { get; set; }
    }
    public Policy _Policy { get; set; }

    public class Policy {
        public bool HideBubble { get; set; }
    }
    public TeamInfo _TeamInfo { get; set; }
    public class TeamInfo {
        public int Id { get; set; } = 0; //-1 invalid team id
        public int Type { get; set; }
    }

    public SrsSupportFeature _SrsSupportFeature { get; set; }
    /// <summary>
    /// Inherits the MultiVideoStream and MultiVideoType switches from FeatureControl and adds the
    /// flags reported by the remote side.
    /// </summary>
    public class SrsSupportFeature : FeatureControl {
        private string _strFeatureOp { get; set; } = string.Empty;
        public string FeatureOp {
            get => _strFeatureOp;
            // Clearing the cached parse makes the next IsFeatureOpOn rebuild it from the new
            // string.
            set {
                _strFeatureOp = value;
                _featureOpUtil = null;
            }
        }
        /// <summary>
        /// FeatureAr has no such reset: once IsFeatureArOn has run, reassigning FeatureAr does not
        /// change its answers.
        /// </summary>
        public string FeatureAr { get; set; } = string.Empty;

        public byte CapabilityFromProbeAck { get; set; }
        private BitFlags _featureOpUtil;
        private BitFlags _featureArUtil;

        public bool EnableAVSync { get; set; }

        public bool SupportAudioQuality { get; set; }
        public bool SupportAnnotation { get; set; }

        public bool SupportVideoPerformanceLog { get; set; }

        public bool DynamicResolution { get; set; }

        public bool SupportFile64 { get; set; }

        public bool SupportClipboard { get; set; }

        public bool SupportChat { get; set; }

        public bool ReqPermissionExt { get; set; }

        public bool SupportClipboard2 { get; set; }
        public bool FileTransfer2 { get; set; }
        public bool RemotePrint { get; set; }
        public bool SupportFileCP { get; set; }
        public bool SupportFileDrag { get; set; }

        public bool SupportKeyboardMapping2 { get; set; }

        public bool SupportRemoteUSB { get; set; }
        public bool SupportRemoteUSBV2 { get; set; }

        public int PerformanceCfg { get; set; }

        public bool SupprotVoiceCall { get; set; }
        public uint FileManagerSupport { get; set; }

        /// <summary>
        /// Like IsSOSType, every bit of flag must be set in PerformanceCfg.
        /// </summary>
        public bool IsPerformanceCfgOn(PerformanceConfig flag) {
            return (PerformanceCfg & (int)flag) == (int)flag;
        }

        public bool IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP flag) {
            if (_featureOpUtil == null) {
                _featureOpUtil = new BitFlags(FeatureOp);
            }

            return _featureOpUtil.IsFlagOn((uint)flag);
        }



        public bool IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR flag) {
            if (_featureArUtil == null) {
                _featureArUtil = new BitFlags(FeatureAr);
            }

            return _featureArUtil.IsFlagOn((uint)flag);
        }
        public int IsSupportPenMode { get; set; } = -1;
    }
    public uint _MMDisplayCount { get; set; } = 0;

    public AggregatePermissionDirectional AggregateFileTransferControl { get; set; }

    public List<DisplayData> MonitorLayout { get; set; }

    public uint _ActiveDispID { get; set; } = 0xFFFFFFF0;

    /// <summary>
    /// Creates the nested objects so that callers can write through _Settings, _Credential and the
    /// rest without null checks. Watermark, apiSrsInfo, AggregateFileTransferControl and
    /// MonitorLayout are not created here.
    /// </summary>
    public SessionEnvData() {
        MultiSessionType = "remote";
        _ConnectInfo = new ConnectInfo();
        _Credential = new Credential();
        _FeatureControl = new FeatureControl();
        _Settings = new Settings();
        _Policy = new Policy();
        _TeamInfo = new TeamInfo();


        _SrsSupportFeature = new SrsSupportFeature();

    }

    public bool IsRelay() {
        // A null _ConnectInfo makes the lifted comparison false; otherwise the session counts as
        // relayed when RelayKey has a positive Length.
        return _ConnectInfo?.RelayKey.Length > 0;
    }

    public ServiceCategoryDefines GetServiceCategory() {
        ServiceCategoryDefines serviceType = SERVICE_ID_REMOTE_DESKTOP;
        // SrsType is cast to SERVER_TYPE, so any value that is not shared or SOS takes the default
        // branch.
        switch ((SERVER_TYPE)SrsType) {
            case SERVER_TYPE.SERVER_SHARED:
                // Shared sessions ignore SessionCategory.
                serviceType = SERVICE_ID_SHARING;
                break;
            case SERVER_TYPE.SERVER_SOS:
                // -1 means no category was set. SrsType SOS with SessionCategory -1 gives
                // SERVICE_ID_SOS, while any other value is cast as is, with no range check.
                serviceType = (SessionCategory == -1 ? SERVICE_ID_SOS : (ServiceCategoryDefines)SessionCategory);
                break;

            default:
                serviceType = (SessionCategory == -1 ? SERVICE_ID_REMOTE_DESKTOP : (ServiceCategoryDefines)SessionCategory);
                break;
        }

        return serviceType;
    }

    /// <summary>
    /// Clears only the socket error and the auth-ack message and retry type. SessionResult, the API
    /// results and the capability caches keep their values.
    /// </summary>
    public void Reset(bool reconnect) {
        SocketErr = ERROR_RESULT.ERROR_SUCCESS;
        AuthAckErrorMessage = string.Empty;
        AuthAckRetryType = 0;
    }

    
    public bool IsBECapabilityOn(SRC_CAPABILITY flag) {
        // init on demand
        if (_capabilityBE == null) {
            _capabilityBE = new BitFlags(64);
            // CapabilityHex is read here, and only on the first call.
            _capabilityBE.FromHexString(CapabilityHex);
        }

        return _capabilityBE.IsFlagOn((uint)flag);
    }

    public bool IsSRSCapabilityOn(SRS_CAPABILITY flag) {
        // init on demand
        if (_capabilitySRS == null) {
            _capabilitySRS = new BitFlags(64);
            _capabilitySRS.FromHexString(apiSrsInfo?.Info?.CapabilityHex ?? "");
        }

        return _capabilitySRS.IsFlagOn((uint)flag);
    }

    public bool IsExtSRSStateCapabilityOn(EXT_SRS_STATE flag) {
        // init on demand
        if (_capabilityExtSRSState == null) {
            _capabilityExtSRSState = new HexStringFeatureUtil(2);
        }

        if (!_capabilityExtSRSState.IsValid) {
            // A missing Extra_Info parses as an empty string, which leaves every flag off.
            _capabilityExtSRSState.ParseHexString(apiSrsInfo?.Info?.Extra_Info?.SRSState ?? "");
        }

        return _capabilityExtSRSState.IsFlagOn((int)flag);
    }


    public bool IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION flag) {
        // init on demand
        if (_aggregatePermission == null) {
            // Backed by apiSrsInfo.AggregatePermission, with an empty string while apiSrsInfo or
            // that value is null.
            _aggregatePermission = new HexStringFeatureUtil(37);
        }

        if (!_aggregatePermission.IsValid) {
            _aggregatePermission.ParseHexString(apiSrsInfo?.AggregatePermission ?? "");
        }

        return _aggregatePermission.IsFlagOn((int)flag);
    }
}
/// <summary>
/// Width and height default to 0 when an argument is omitted.
/// </summary>
public class Resolution {
    public uint Width { get; set; }
    public uint Height { get; set; }
    public Resolution(uint width = 0, uint height = 0) {
        Width = width;
        Height = height;
    }
}

/// <summary>
/// Static but not const, so a change to either value is seen by every user of ThreadDestroy.
/// </summary>
public class ThreadDestroy {
    public static int DEF_DESTROY_JOIN_TIMEOUT_AUTO = 3000;
    public static int DEF_DESTROY_JOIN_TIMEOUT_USERCLOSE = 5000;
}
