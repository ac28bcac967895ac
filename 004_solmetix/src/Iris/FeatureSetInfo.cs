/*
 * Names the JSON keys and values used in team and feature-set data, and wraps one feature-set
 * object so that each key reads and writes as a typed property. The JsonDef classes hold only key
 * strings, and TeamFeatureKindTable turns a numeric kind into its text by array index.
 * FeatureSetInfo passes its optional JSON string to JsonInfoExt. Each getter then reads
 * _jsonNode[key] through GetBooleanValue, GetInt64Value or GetUInt64Value with a fallback
 * argument. Each setter reads through its own getter first and writes to the node only when the
 * value it reports differs from the one assigned.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Text.Json.Nodes;
using solmetix.Utilities;
using solmetix.Log;

namespace solmetix.Iris
{
    /// <summary>
    /// Key names inside a feature_set object. The FeatureSetInfo properties spell these same
    /// strings as literals rather than using these constants, so a renamed key has to change in
    /// both places.
    /// </summary>
    public class FeatureSetJsonDef
    {
        public const string FileTransfer = "file_transfer";
		public const string RemotePrint = "remote_print";
		public const string Chat = "chat";
		public const string WakeOnLan = "wake_on_lan";
		public const string RemoteReboot = "remote_reboot";
		public const string Audio = "audio";
		public const string TerminalSession = "terminal_session";
		public const string MultiMonitor = "multi_monitor";
		public const string ShareScreen = "share_screen";
		public const string OffSessionChat = "off_session_chat";
		public const string CommandPrompt = "command_prompt";
		public const string OffSessionFile = "off_session_file";
		public const string SSHComputer = "ssh_computer";
		public const string TrueMultiMonitor = "true_multi_monitor";
		public const string PremierPack = "premier_pack";
		public const string SessionRecording = "session_recording";
		public const string MultiSession = "multi_session";
		public const string AccessSchedule = "access_schedule";
		public const string RemoteMic = "remote_mic";
		public const string RemoteCamera = "remote_cam";
		public const string DeviceRedirect = "device_redirect";
		public const string ViewOnly = "viewonly";
		public const string CustomizedTokenAccess = "customized_token_access";
		public const string SessionNote = "session_note";
		/// <summary>
		/// The key is the short form conn_fps, which FeatureSetInfo.ConnectionFps reads as a
		/// number, not a boolean.
		/// </summary>
		public const string ConnectionFps = "conn_fps";
		public const string VideoProfile = "video_profile";
		public const string VideoCodec = "video_codec";
		public const string PerformanceRelay = "performance_relay";
		public const string PerformanceStun = "performance_stun";
		public const string Annotation = "annotation";
		public const string Watermark = "watermark";
		public const string RdpComputer = "rdp_computer";
		public const string VoiceCall = "voice_call";
		public const string AudioQuality = "audio_quality";
		public const string BitDefender = "bitdefender";
		public const string H265 = "h265";
		public const string MobileStreamer = "mobile_streamer";
		public const string OneToMany = "one_to_many";
		public const string PerformanceArchitecture = "performance_arch";
		public const string PerformanceFps = "performance_fps";
		public const string PerformanceH265 = "performance_h265";
		public const string PerformanceIndicator = "performance_indicator";
		public const string PerformanceProfile = "performance_profile";
		public const string RestrictPcpIp = "restrict_pcp_ip";
		public const string RestrictSrcIp = "restrict_src_ip";
		public const string Siem = "siem";
		public const string SingleSignOn = "sso";
		public const string VulnerabilityScore = "vulnerability_score";
		public const string WebSrc = "web_src";
		/// <summary>
		/// Every key from here to the end of the class carries the sos_ prefix. These keys form a
		/// second set beside the plain keys above and are read by the FeatureSetInfo properties
		/// whose names end in Sos.
		/// </summary>
		public const string MultiMonitorSos = "sos_multi_monitor";
		public const string ShareScreenSos = "sos_share_screen";
		public const string MobileDeviceSos = "sos_mobile_device";
		public const string RebootSos = "sos_reboot";
		public const string TrueMultiMonitorSos = "sos_true_multi_monitor";
		public const string SessionRecordingSos = "sos_session_recording";
		public const string MultiSessionSos = "sos_multi_session";
		public const string ViewOnlySos = "sos_viewonly";
		public const string SessionNoteSos = "sos_session_note";
		public const string AnnotationSos = "sos_annotation";
		public const string WatermarkSos = "sos_watermark";
		public const string ServiceDeskSos = "sos_service_desk";
		public const string ServiceDeskPsaSos = "sos_service_desk_psa";
		public const string ConnectionFpsSos = "sos_conn_fps";
		public const string VideoProfileSos = "sos_video_profile";
		public const string VideoCodecSos = "sos_video_codec";
		public const string PerformanceRelaySos = "sos_performance_relay";
		public const string PerformanceStunSos = "sos_performance_stun";
		public const string VoiceCallSos = "sos_voice_call";
		public const string ARSos = "sos_ar";
		public const string AudioQualitySos = "sos_audio_quality";
		public const string H265Sos = "sos_h265";
		public const string PerformanceArchitectureSos = "sos_performance_arch";
		public const string PerformanceFpsSos = "sos_performance_fps";
		public const string PerformanceH265Sos = "sos_performance_h265";
		public const string PerformanceIndicatorSos = "sos_performance_indicator";
		public const string PerformanceProfileSos = "sos_performance_profile";
		/// <summary>
		/// sos_sessions holds a count and is read by FeatureSetInfo.SessionCountSos, not by a
		/// property named after this constant.
		/// </summary>
		public const string SessionsSos = "sos_sessions";
		public const string SingleSignOnSos = "sos_sso";
		public const string TicketSessionSos = "sos_ticket_session";
    };

    /// <summary>
    /// Keys of one team entry. Its feature_set value is the object that FeatureSetInfo wraps, and
    /// its role value is one of the TeamRoleJsonDef strings.
    /// </summary>
    public class TeamInfoJsonDef
    {
		public const string TeamId = "team_id";
		public const string TeamMemberId = "team_member_id";
		public const string TeamType = "team_type";
		public const string TeamName = "team_name";
		public const string OwnerEmail = "owner_email";
		public const string Seats = "seats";
		public const string Capacity = "capacity";
		public const string Role = "role";
		public const string Privilege = "privilege";
		public const string EnabledSeat = "enabled_seat";
		public const string TimeLeft = "time_left";
		public const string NonCommercial = "non_commercial";
		public const string FeatureSet = "feature_set";
		public const string Kind = "kind";
		public const string SbaProTrialTimeLeft = "sba_pro_trial_time_left";
		public const string SrsPremiumTrialTimeLeft = "srs_premium_trial_time_left";
    };

    /// <summary>
    /// Key strings only; nothing in this class parses or checks the data that uses them.
    /// </summary>
    public class FeaturesJsonDef
    {
        public const string BusinessTeam = "business_team";
        public const string ClassroomTeam = "classroom_team";
        public const string SupportTeam = "support_team";
        public const string RMMTeam = "rmm_team";
        public const string Integration = "integration";
        public const string Features = "features";
    };

    ///
    /// *
    /// * { "selrono_vault":{"status":{"since":-1,"web_urls":["https://127.0.0.1:4743"]}}}
    /// *
    public class SelronoVaultJsonDef
    {
        /// <summary>
        /// Root is the outer key, with Status and its Since and WebUrls children under it as the
        /// example shows. ListCredential and AddCredential are not part of that example.
        /// </summary>
        public const string Root = "selrono_vault";
        public const string Status = "status";
        public const string Since = "since";
        public const string WebUrls = "web_urls";
        public const string ListCredential = "list_credential";
        public const string AddCredential = "add_credential";
    };

    ///
    /// *
    /// * "feature_set":{"sso":{"candidate":true,"code":"accessory-sso","kind":6,"purchasable":false}}
    /// *
    public class FeatureInfoJsonDef
    {
        /// <summary>
        /// Keys of one entry under feature_set, as in the example above. Only the key names are
        /// fixed here; their value types come from the data.
        /// </summary>
        public const string Code = "code";
        public const string Kind = "kind";
        public const string TimeLeft = "time_left";
        public const string Purchasable = "purchasable";
        public const string Candidate = "candidate";
        public const string Capacity = "capacity";
        public const string RenewAt = "renew_at";
    };

    ///
    /// *
    /// * "kind" :
    /// *   0="", 1="purchase", 2="subscription", 3="trial", 4="auto_upgraded", 5="given", 6="resold"
    /// *
    public class TeamFeatureKindTable
    {
        /// <summary>
        /// Indexed by a kind number. The array has seven entries, so only 0 through 6 are valid:
        /// for example, Table[3] is "trial", while index 7 or -1 throws IndexOutOfRangeException.
        /// Index 0 gives an empty string rather than throwing. readonly fixes only the array
        /// reference, so the elements themselves can still be reassigned.
        /// </summary>
        public static readonly string[] Table = { "", "purchase", "subscription", "trial", "auto_upgraded", "given", "resold" };
    }

    ///
    /// *
    /// * "role" :
    /// *   owner
    /// *   admin
    /// *   member
    /// *
    public class TeamRoleJsonDef
    {
        /// <summary>
        /// These are values of the role key named by TeamInfoJsonDef.Role, not key names
        /// themselves.
        /// </summary>
        public const string Owner = "owner";
        public const string Admin = "admin";
        public const string Member = "member";
    };

    /// <summary>
    /// Typed view over a feature_set JSON object. JsonInfoExt supplies _jsonNode and the Get*Value
    /// helpers, and ILogSource needs ModuleName. The properties keep no fields of their own, so
    /// each read goes to the node and each change lands in it at once, with no separate save step
    /// in this class.
    /// </summary>
    public class FeatureSetInfo : JsonInfoExt, ILogSource
    {
        /// <summary>
        /// jstr goes to the base unchanged and may be null; the body adds nothing of its own.
        /// </summary>
        public FeatureSetInfo(string? jstr = null) : base(jstr) // whatever _jsonNode is the ChildNode[x]["feature_set"], in the team query
        {
        }

        /// <summary>
        /// A fixed name for log output. It is virtual, so a subclass reports its own name by
        /// overriding it.
        /// </summary>
        public virtual string ModuleName { get { return "FeatureSetInfo"; } }

        /// <summary>
        /// The boolean properties share one pattern: the getter passes false as the fallback to
        /// GetBooleanValue, and the setter compares with the getter before writing. If the getter
        /// reports the fallback for an absent key, then assigning false leaves the key absent
        /// rather than storing an explicit false.
        /// </summary>
        public bool AccessSchedule
        {
            get { return GetBooleanValue(_jsonNode["access_schedule"], false); }
            // Since the getter runs before each write, a set costs one read, and a value equal to
            // what is already reported causes no write.
            set { if (AccessSchedule != value) { _jsonNode["access_schedule"] = value; } }
        }

        public bool Annotation
        {
            get { return GetBooleanValue(_jsonNode["annotation"], false); }
            set { if (Annotation != value) { _jsonNode["annotation"] = value; } }
        }

        public bool Audio
        {
            get { return GetBooleanValue(_jsonNode["audio"], false); }
            set { if (Audio != value) { _jsonNode["audio"] = value; } }
        }

        /// <summary>
        /// The numeric properties read through GetInt64Value and narrow with an explicit cast. In
        /// an unchecked context this keeps the low 32 bits, so a stored 4294967297 reads as 1, and
        /// assigning 1 then writes nothing because the narrowed getter already reports 1.
        /// </summary>
        public int AudioQuality
        {
            get { return (int)GetInt64Value(_jsonNode["audio_quality"], 0); }
            set { if (AudioQuality != value) { _jsonNode["audio_quality"] = value; } }
        }

        public bool BitDefender
        {
            get { return GetBooleanValue(_jsonNode["bitdefender"], false); }
            set { if (BitDefender != value) { _jsonNode["bitdefender"] = value; } }
        }

        public bool Chat
        {
            get { return GetBooleanValue(_jsonNode["chat"], false); }
            set { if (Chat != value) { _jsonNode["chat"] = value; } }
        }

        public bool CommandPrompt
        {
            get { return GetBooleanValue(_jsonNode["command_prompt"], false); }
            set { if (CommandPrompt != value) { _jsonNode["command_prompt"] = value; } }
        }

        /// <summary>
        /// The key is conn_fps, shorter than the property name. The fallback is 0, and the value is
        /// a number unlike the boolean PerformanceFps below.
        /// </summary>
        public int ConnectionFps
        {
            get { return (int)GetInt64Value(_jsonNode["conn_fps"], 0); }
            set { if (ConnectionFps != value) { _jsonNode["conn_fps"] = value; } }
        }

        public bool CustomizedTokenAccess
        {
            get { return GetBooleanValue(_jsonNode["customized_token_access"], false); }
            set { if (CustomizedTokenAccess != value) { _jsonNode["customized_token_access"] = value; } }
        }

        public bool DeviceRedirect
        {
            get { return GetBooleanValue(_jsonNode["device_redirect"], false); }
            set { if (DeviceRedirect != value) { _jsonNode["device_redirect"] = value; } }
        }

        public bool FileTransfer
        {
            get { return GetBooleanValue(_jsonNode["file_transfer"], false); }
            set { if (FileTransfer != value) { _jsonNode["file_transfer"] = value; } }
        }

        /// <summary>
        /// H265 is read as a number with fallback 0, unlike the boolean PerformanceH265 below; the
        /// two keys are independent.
        /// </summary>
        public int H265
        {
            get { return (int)GetInt64Value(_jsonNode["h265"], 0); }
            set { if (H265 != value) { _jsonNode["h265"] = value; } }
        }

        public bool MobileStreamer
        {
            get { return GetBooleanValue(_jsonNode["mobile_streamer"], false); }
            set { if (MobileStreamer != value) { _jsonNode["mobile_streamer"] = value; } }
        }

        public bool MultiMonitor
        {
            get { return GetBooleanValue(_jsonNode["multi_monitor"], false); }
            set { if (MultiMonitor != value) { _jsonNode["multi_monitor"] = value; } }
        }

        public bool MultiSession
        {
            get { return GetBooleanValue(_jsonNode["multi_session"], false); }
            set { if (MultiSession != value) { _jsonNode["multi_session"] = value; } }
        }

        public bool OffSessionChat
        {
            get { return GetBooleanValue(_jsonNode["off_session_chat"], false); }
            set { if (OffSessionChat != value) { _jsonNode["off_session_chat"] = value; } }
        }

        public bool OffSessionFile
        {
            get { return GetBooleanValue(_jsonNode["off_session_file"], false); }
            set { if (OffSessionFile != value) { _jsonNode["off_session_file"] = value; } }
        }

        public bool SSHComputer
        {
            get { return GetBooleanValue(_jsonNode["ssh_computer"], false); }
            set { if (SSHComputer != value) { _jsonNode["ssh_computer"] = value; } }
        }

        public bool OneToMany
        {
            get { return GetBooleanValue(_jsonNode["one_to_many"], false); }
            set { if (OneToMany != value) { _jsonNode["one_to_many"] = value; } }
        }

        /// <summary>
        /// The key is shortened to performance_arch, matching
        /// FeatureSetJsonDef.PerformanceArchitecture.
        /// </summary>
        public bool PerformanceArchitecture
        {
            get { return GetBooleanValue(_jsonNode["performance_arch"], false); }
            set { if (PerformanceArchitecture != value) { _jsonNode["performance_arch"] = value; } }
        }

        /// <summary>
        /// performance_fps is read as a boolean flag, while conn_fps above is read as a number.
        /// Setting one never changes the other.
        /// </summary>
        public bool PerformanceFps
        {
            get { return GetBooleanValue(_jsonNode["performance_fps"], false); }
            set { if (PerformanceFps != value) { _jsonNode["performance_fps"] = value; } }
        }

        public bool PerformanceH265
        {
            get { return GetBooleanValue(_jsonNode["performance_h265"], false); }
            set { if (PerformanceH265 != value) { _jsonNode["performance_h265"] = value; } }
        }

        public bool PerformanceIndicator
        {
            get { return GetBooleanValue(_jsonNode["performance_indicator"], false); }
            set { if (PerformanceIndicator != value) { _jsonNode["performance_indicator"] = value; } }
        }

        public bool PerformanceProfile
        {
            get { return GetBooleanValue(_jsonNode["performance_profile"], false); }
            set { if (PerformanceProfile != value) { _jsonNode["performance_profile"] = value; } }
        }

        public bool PerformanceRelay
        {
            get { return GetBooleanValue(_jsonNode["performance_relay"], false); }
            set { if (PerformanceRelay != value) { _jsonNode["performance_relay"] = value; } }
        }

        public bool PerformanceStun
        {
            get { return GetBooleanValue(_jsonNode["performance_stun"], false); }
            set { if (PerformanceStun != value) { _jsonNode["performance_stun"] = value; } }
        }

        public bool PremierPack
        {
            get { return GetBooleanValue(_jsonNode["premier_pack"], false); }
            set { if (PremierPack != value) { _jsonNode["premier_pack"] = value; } }
        }

        public bool RdpComputer
        {
            get { return GetBooleanValue(_jsonNode["rdp_computer"], false); }
            set { if (RdpComputer != value) { _jsonNode["rdp_computer"] = value; } }
        }

        public bool RemoteMic
        {
            get { return GetBooleanValue(_jsonNode["remote_mic"], false); }
            set { if (RemoteMic != value) { _jsonNode["remote_mic"] = value; } }
        }

        /// <summary>
        /// The key is remote_cam, not remote_camera, matching FeatureSetJsonDef.RemoteCamera.
        /// </summary>
        public bool RemoteCamera
        {
            get { return GetBooleanValue(_jsonNode["remote_cam"], false); }
            set { if (RemoteCamera != value) { _jsonNode["remote_cam"] = value; } }
        }

        public bool RemotePrint
        {
            get { return GetBooleanValue(_jsonNode["remote_print"], false); }
            set { if (RemotePrint != value) { _jsonNode["remote_print"] = value; } }
        }

        public bool RemoteReboot
        {
            get { return GetBooleanValue(_jsonNode["remote_reboot"], false); }
            set { if (RemoteReboot != value) { _jsonNode["remote_reboot"] = value; } }
        }

        /// <summary>
        /// restrict_pcp_ip and restrict_src_ip on the next property are separate keys; setting one
        /// leaves the other as it was.
        /// </summary>
        public bool RestrictPcpIp
        {
            get { return GetBooleanValue(_jsonNode["restrict_pcp_ip"], false); }
            set { if (RestrictPcpIp != value) { _jsonNode["restrict_pcp_ip"] = value; } }
        }

        public bool RestrictSrcIp
        {
            get { return GetBooleanValue(_jsonNode["restrict_src_ip"], false); }
            set { if (RestrictSrcIp != value) { _jsonNode["restrict_src_ip"] = value; } }
        }

        public bool SessionNote
        {
            get { return GetBooleanValue(_jsonNode["session_note"], false); }
            set { if (SessionNote != value) { _jsonNode["session_note"] = value; } }
        }

        public bool SessionRecording
        {
            get { return GetBooleanValue(_jsonNode["session_recording"], false); }
            set { if (SessionRecording != value) { _jsonNode["session_recording"] = value; } }
        }

        public bool ShareScreen
        {
            get { return GetBooleanValue(_jsonNode["share_screen"], false); }
            set { if (ShareScreen != value) { _jsonNode["share_screen"] = value; } }
        }

        public bool Siem
        {
            get { return GetBooleanValue(_jsonNode["siem"], false); }
            set { if (Siem != value) { _jsonNode["siem"] = value; } }
        }

        /// <summary>
        /// Every property from here through WatermarkSos reads a sos_-prefixed key. Each is stored
        /// apart from its plain counterpart, so setting AnnotationSos leaves annotation untouched,
        /// and reading one never consults the other.
        /// </summary>
        public bool AnnotationSos
        {
            get { return GetBooleanValue(_jsonNode["sos_annotation"], false); }
            set { if (AnnotationSos != value) { _jsonNode["sos_annotation"] = value; } }
        }

        /// <summary>
        /// The key is sos_ar, and this class has no plain property to pair with it.
        /// </summary>
        public bool ARSos
        {
            get { return GetBooleanValue(_jsonNode["sos_ar"], false); }
            set { if (ARSos != value) { _jsonNode["sos_ar"] = value; } }
        }

        /// <summary>
        /// The fallback here is -1 rather than the 0 used by AudioQuality. When the helper falls
        /// back, the getter reports -1, so assigning -1 in that state writes nothing, while
        /// assigning 0 adds the key.
        /// </summary>
        public int AudioQualitySos
        {
            get { return (int)GetInt64Value(_jsonNode["sos_audio_quality"], -1); }
            set { if (AudioQualitySos != value) { _jsonNode["sos_audio_quality"] = value; } }
        }

        /// <summary>
        /// Same shape as ConnectionFps, reading sos_conn_fps with fallback 0; the two values are
        /// stored separately.
        /// </summary>
        public int ConnectionFpsSos
        {
            get { return (int)GetInt64Value(_jsonNode["sos_conn_fps"], 0); }
            set { if (ConnectionFpsSos != value) { _jsonNode["sos_conn_fps"] = value; } }
        }

        /// <summary>
        /// Numeric like H265, unlike the boolean PerformanceH265Sos; the keys are sos_h265 and
        /// sos_performance_h265.
        /// </summary>
        public int H265Sos
        {
            get { return (int)GetInt64Value(_jsonNode["sos_h265"], 0); }
            set { if (H265Sos != value) { _jsonNode["sos_h265"] = value; } }
        }

        public bool MobileDeviceSos
        {
            get { return GetBooleanValue(_jsonNode["sos_mobile_device"], false); }
            set { if (MobileDeviceSos != value) { _jsonNode["sos_mobile_device"] = value; } }
        }

        public bool MultiMonitorSos
        {
            get { return GetBooleanValue(_jsonNode["sos_multi_monitor"], false); }
            set { if (MultiMonitorSos != value) { _jsonNode["sos_multi_monitor"] = value; } }
        }

        public bool MultiSessionSos
        {
            get { return GetBooleanValue(_jsonNode["sos_multi_session"], false); }
            set { if (MultiSessionSos != value) { _jsonNode["sos_multi_session"] = value; } }
        }

        public bool PerformanceArchitectureSos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_arch"], false); }
            set { if (PerformanceArchitectureSos != value) { _jsonNode["sos_performance_arch"] = value; } }
        }

        public bool PerformanceFpsSos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_fps"], false); }
            set { if (PerformanceFpsSos != value) { _jsonNode["sos_performance_fps"] = value; } }
        }

        public bool PerformanceH265Sos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_h265"], false); }
            set { if (PerformanceH265Sos != value) { _jsonNode["sos_performance_h265"] = value; } }
        }

        public bool PerformanceIndicatorSos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_indicator"], false); }
            set { if (PerformanceIndicatorSos != value) { _jsonNode["sos_performance_indicator"] = value; } }
        }

        public bool PerformanceProfileSos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_profile"], false); }
            set { if (PerformanceProfileSos != value) { _jsonNode["sos_performance_profile"] = value; } }
        }

        public bool PerformanceRelaySos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_relay"], false); }
            set { if (PerformanceRelaySos != value) { _jsonNode["sos_performance_relay"] = value; } }
        }

        public bool PerformanceStunSos
        {
            get { return GetBooleanValue(_jsonNode["sos_performance_stun"], false); }
            set { if (PerformanceStunSos != value) { _jsonNode["sos_performance_stun"] = value; } }
        }

        public bool RebootSos
        {
            get { return GetBooleanValue(_jsonNode["sos_reboot"], false); }
            set { if (RebootSos != value) { _jsonNode["sos_reboot"] = value; } }
        }

        /// <summary>
        /// sos_service_desk and sos_service_desk_psa on the next property are separate keys;
        /// neither setter changes the other.
        /// </summary>
        public bool ServiceDeskSos
        {
            get { return GetBooleanValue(_jsonNode["sos_service_desk"], false); }
            set { if (ServiceDeskSos != value) { _jsonNode["sos_service_desk"] = value; } }
        }

        public bool ServiceDeskPsaSos
        {
            get { return GetBooleanValue(_jsonNode["sos_service_desk_psa"], false); }
            set { if (ServiceDeskPsaSos != value) { _jsonNode["sos_service_desk_psa"] = value; } }
        }

        public bool SessionNoteSos
        {
            get { return GetBooleanValue(_jsonNode["sos_session_note"], false); }
            set { if (SessionNoteSos != value) { _jsonNode["sos_session_note"] = value; } }
        }

        public bool SessionRecordingSos
        {
            get { return GetBooleanValue(_jsonNode["sos_session_recording"], false); }
            set { if (SessionRecordingSos != value) { _jsonNode["sos_session_recording"] = value; } }
        }

        /// <summary>
        /// The fallback is 1 rather than 0, and the key sos_sessions does not echo the property
        /// name. When the getter already falls back to 1, assigning 1 adds no key, while assigning
        /// 2 stores the number.
        /// </summary>
        public int SessionCountSos
        {
            get { return (int)GetInt64Value(_jsonNode["sos_sessions"], 1); }
            set { if (SessionCountSos != value) { _jsonNode["sos_sessions"] = value; } }
        }

        public bool ShareScreenSos
        {
            get { return GetBooleanValue(_jsonNode["sos_share_screen"], false); }
            set { if (ShareScreenSos != value) { _jsonNode["sos_share_screen"] = value; } }
        }

        public bool SingleSignOnSos
        {
            get { return GetBooleanValue(_jsonNode["sos_sso"], false); }
            set { if (SingleSignOnSos != value) { _jsonNode["sos_sso"] = value; } }
        }

        public bool TicketSessionSos
        {
            get { return GetBooleanValue(_jsonNode["sos_ticket_session"], false); }
            set { if (TicketSessionSos != value) { _jsonNode["sos_ticket_session"] = value; } }
        }

        public bool TrueMultiMonitorSos
        {
            get { return GetBooleanValue(_jsonNode["sos_true_multi_monitor"], false); }
            set { if (TrueMultiMonitorSos != value) { _jsonNode["sos_true_multi_monitor"] = value; } }
        }

        /// <summary>
        /// Numeric with fallback 0 through GetInt64Value, so the same 32-bit narrowing as the other
        /// int properties applies.
        /// </summary>
        public int VideoCodecSos
        {
            get { return (int)GetInt64Value(_jsonNode["sos_video_codec"], 0); }
            set { if (VideoCodecSos != value) { _jsonNode["sos_video_codec"] = value; } }
        }

        /// <summary>
        /// Reads through GetUInt64Value and narrows to UInt32. In an unchecked context a stored
        /// 4294967296 reads as 0, so assigning 0 over it writes nothing. The setter stores the uint
        /// it is given.
        /// </summary>
        public UInt32 VideoProfileSos
        {
            get { return (UInt32)GetUInt64Value(_jsonNode["sos_video_profile"], 0); }
            set { if (VideoProfileSos != value) { _jsonNode["sos_video_profile"] = value; } }
        }

        public bool ViewOnlySos
        {
            get { return GetBooleanValue(_jsonNode["sos_viewonly"], false); }
            set { if (ViewOnlySos != value) { _jsonNode["sos_viewonly"] = value; } }
        }

        public bool VoiceCallSos
        {
            get { return GetBooleanValue(_jsonNode["sos_voice_call"], false); }
            set { if (VoiceCallSos != value) { _jsonNode["sos_voice_call"] = value; } }
        }

        public bool WatermarkSos
        {
            get { return GetBooleanValue(_jsonNode["sos_watermark"], false); }
            set { if (WatermarkSos != value) { _jsonNode["sos_watermark"] = value; } }
        }

        /// <summary>
        /// The plain keys resume here after the sos_ block, and this key is the short form sso,
        /// matching FeatureSetJsonDef.SingleSignOn.
        /// </summary>
        public bool SingleSignOn
        {
            get { return GetBooleanValue(_jsonNode["sso"], false); }
            set { if (SingleSignOn != value) { _jsonNode["sso"] = value; } }
        }

        public bool TerminalSession
        {
            get { return GetBooleanValue(_jsonNode["terminal_session"], false); }
            set { if (TerminalSession != value) { _jsonNode["terminal_session"] = value; } }
        }

        public bool TrueMultiMonitor
        {
            get { return GetBooleanValue(_jsonNode["true_multi_monitor"], false); }
            set { if (TrueMultiMonitor != value) { _jsonNode["true_multi_monitor"] = value; } }
        }

        /// <summary>
        /// Numeric with fallback 0, read separately from sos_video_codec.
        /// </summary>
        public int VideoCodec
        {
            get { return (int)GetInt64Value(_jsonNode["video_codec"], 0); }
            set { if (VideoCodec != value) { _jsonNode["video_codec"] = value; } }
        }

        /// <summary>
        /// The same UInt32 narrowing as VideoProfileSos applies, with fallback 0. The plain and
        /// sos_ keys are stored apart.
        /// </summary>
        public UInt32 VideoProfile
        {
            get { return (UInt32)GetUInt64Value(_jsonNode["video_profile"], 0); }
            set { if (VideoProfile != value) { _jsonNode["video_profile"] = value; } }
        }

        /// <summary>
        /// The key is viewonly with no underscore, matching FeatureSetJsonDef.ViewOnly, while the
        /// sos_ form is sos_viewonly.
        /// </summary>
        public bool ViewOnly
        {
            get { return GetBooleanValue(_jsonNode["viewonly"], false); }
            set { if (ViewOnly != value) { _jsonNode["viewonly"] = value; } }
        }

        public bool VoiceCall
        {
            get { return GetBooleanValue(_jsonNode["voice_call"], false); }
            set { if (VoiceCall != value) { _jsonNode["voice_call"] = value; } }
        }

        public bool VulnerabilityScore
        {
            get { return GetBooleanValue(_jsonNode["vulnerability_score"], false); }
            set { if (VulnerabilityScore != value) { _jsonNode["vulnerability_score"] = value; } }
        }

        public bool WakeOnLan
        {
            get { return GetBooleanValue(_jsonNode["wake_on_lan"], false); }
            set { if (WakeOnLan != value) { _jsonNode["wake_on_lan"] = value; } }
        }

        public bool Watermark
        {
            get { return GetBooleanValue(_jsonNode["watermark"], false); }
            set { if (Watermark != value) { _jsonNode["watermark"] = value; } }
        }

        /// <summary>
        /// web_src matches FeatureSetJsonDef.WebSrc. A new key added to this class follows the same
        /// get-compare-set shape and picks its own fallback, which also decides what assigning that
        /// value to an absent key does.
        /// </summary>
        public bool WebSrc
        {
            get { return GetBooleanValue(_jsonNode["web_src"], false); }
            set { if (WebSrc != value) { _jsonNode["web_src"] = value; } }
        }
    }
}
