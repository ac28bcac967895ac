using System;
using System.Linq;
using System.IO;

namespace SRWebview.Prefrence
{
    /// <summary>
    /// Every member is a const string that names one stored preference entry. C# copies const
    /// values into each calling assembly at compile time, so a changed string reaches other
    /// assemblies only after they are rebuilt. Entries are found by the string, not by the constant
    /// name, and the two often differ: SPT_PASSWORD is "SPTPW", CLIENT_UUID is "CUUID", and
    /// SESSION_POSITION_COLUMNS is just "Columns". Changing a value also leaves whatever was saved
    /// under the old text unread. REPLACE_WITH_UUID is "{0}", the first placeholder of
    /// string.Format, so formatting a string that contains it with one argument puts that argument
    /// in its place.
    /// </summary>
    public class ClientRegKeys
    {
        #region Registry Key Path Types
        /// <summary>
        /// Flags makes the members combinable bits, and Both is Global | AccountBased, i.e. 0x1 |
        /// 0x2 = 0x3. Test membership with (value &amp; Global) != 0 or HasFlag rather than with
        /// ==, because a Both value is not equal to Global yet still covers it. A new member needs
        /// the next free bit, 0x4; any value of 0x3 or below would be indistinguishable from a
        /// combination of the existing bits. No member is 0, so default(RegKeyPathType) has neither
        /// bit set and fails every flag test.
        /// </summary>
        [Flags]
        public enum RegKeyPathType : int
        {
            /// <summary>
            /// Bit 0. Each path type owns exactly one bit, so combinations can be tested
            /// independently.
            /// </summary>
            Global = 0x1,
            /// <summary>
            /// Bit 1, disjoint from Global, so a value can carry either bit, both bits, or neither.
            /// </summary>
            AccountBased = 0x2,
            /// <summary>
            /// Both is written as a literal rather than computed, so it has to be kept equal to the
            /// OR of all path bits. If another bit is added, Both does not include it until this
            /// literal is changed. Because 0x3 has its own name, ToString() on Global |
            /// AccountBased returns "Both" rather than "Global, AccountBased".
            /// </summary>
            Both = 0x3
        };
        #endregion
        #region Miscellaneous
        //  \brief Replace with UUID keyword - used in version check.
        public const string REPLACE_WITH_UUID = "{0}";
        #endregion

        #region Client Reg keys
        /// \ingroup PrefrenceClientRegKeys
        /// \brief LastWinPos - last Main Dialog position
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string LAST_WINDOW_POS = "LastWinPos";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief TabDraggingStyle - drag and drop tabs to another window o new window
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string TAB_DRAGGING_STYLE = "TabDraggingStyle";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudServerID - lookup server id from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_SERVER_ID = "CloudServerID";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudInfGen - cloud server environment from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_INFRA_GEN = "CloudInfraGen";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief InfraGen - general server environment from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string INFRA_GEN = "InfraGen";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudRelayBridge - cloud relay server bridge from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_RELAY_BRIDGE = "CloudRelayBridge";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief RelayConnectionMode - cloud relay server mode from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string RELAY_CONNECTION_MODE = "RelayConnectionMode";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudServer - lookup server from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_SERVER = "CloudServer";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudSSL - lookup server SSL from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_SSL = "CloudSSL";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudPort - lookup server port from last login.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PORT = "CloudPort";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudHttpTimeout - server's http connection time out.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_HTTP_TIMEOUT = "CloudHttpTimeout";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudHttpTimeoutConnect - server's http connect time out.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_HTTP_TIMEOUT_CONNECT = "CloudHttpTimeoutConnect";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudHttpTimeoutServers - server's http servers time out.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_HTTP_TIMEOUT_SERVERS = "CloudHttpTimeoutServers";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyEnable.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_ENABLE = "CloudProxyEnable";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyAuth.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_AUTH = "CloudProxyAuth";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyUser.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_USER = "CloudProxyUser";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyPassword.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_PASSWORD = "CloudProxyPassword";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyPasswordEx.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_PASSWORD_EX = "CloudProxyPasswordEx";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyManual.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_MANUAL = "CloudProxyManual";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyLastProxy.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_LAST_PROXY = "CloudProxyLastProxy";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyLastPAC.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_LAST_PAC = "CloudProxyLastPAC";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief CloudProxyLastAutoDetect.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLOUD_PROXY_LAST_AUTODETECT = "CloudProxyLastAutoDetect";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ShowSolidColorBackground - show black screen after connected.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SHOW_SOLID_COLOR_BACKGROUND = "ShowSolidColorBackground";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief AllowScreenSaver - set broadcaster shutdown,windows display shutdown.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ALLOW_SCREEN_SAVER = "AllowScreenSaver";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief AllowOptimizeFor3G - optimization for 3g.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ALLOW_OPTIMIZE_FOR_3G = "AllowOptimizeFor3G";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTName - the user name for SPT server authentication.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_NAME = "SPTName";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTPassword - the password for SPT server authentication.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_PASSWORD = "SPTPW";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTPasswordEx - the password for SPT server authentication.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_PASSWORD_EX = "SPTPWEX";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTServURL - SPT server.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_SERV_URL = "SPTURL";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTRegion - the region which you choose for SPT server authentication.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_REGION = "SPTRegion";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTSOSTeam - the SOS team id from SPT which signed with you last time.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_SOS_TEAM = "SPTSOSTeam";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTSTATeam - the STA team id from SPT which signed with you last time.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_STA_TEAM = "SPTSTATeam";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTSTBTeam - the STB team id from SPT which signed with you last time.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_STB_TEAM = "SPTSTBTeam";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SPTAuthMethod - the SPT authentication method.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SPT_AUTH_METHOD = "SPTAM";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClientUUID - client's unique id
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIENT_UUID = "CUUID";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClientStayLogedIn - if the user want to stay logged to account ex. redvector or spt.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIENT_STAY_LOGGED_IN = "StayLoggedIn";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief LoginMode - user's account login mode.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string LOGIN_MODE = "LoginMode";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableGlobalLookup - switch to RedVector.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_GLOBAL_LOOKUP = "EnableGlobalLookup";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief GlobalRegion - the region which you choose for global server authentication.
        ///                       Global server will hash the user email to the server address that has a slower response.
        ///                       If the last authentication server is a fast response server. The global server will record
        ///                       that setting into cookies. Client will put its cookies on the header of next time.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string GLOBAL_REGION = "GlobalRegion";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClientUUIDChanged - a flag which mark the uuid is changed at this time. it will use in version check.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIENT_UUID_CHANGED = "CUCG";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief DefUDefinedSPID - defUndefinedSPID ("SUPPORT")
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string DEF_UDEFINED_SPID = "SUPPORT";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief Resolutions - resolutions supported by client.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string RESOLUTIONS = "Resolutions";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief KeyFPSSetting - remote and local fps.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FPS_SETTING = "FPSSetting";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief LanKeyFPSSetting - local lan fps.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string LAN_FPS_SETTING = "LanFPSSetting";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief MonitorMode.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string MONITOR_MODE = "MonitorMode";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief FMLocalPath - local path of file manager.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FM_LOCALPATH = "FMLocalPath";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief FMRemotePath - remote path of file manager.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FM_REMOTEPATH = "FMRemotePath";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief FMLocalAttribute - local attributes of file manager.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FM_LOCAL_ATTRIBUTE = "FMLocalAttribute";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief FMRemoteAttribute - remote attributes of file manager.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FM_REMOTE_ATTRIBUTE = "FMRemoteAttribute";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief FMOffsessionRemotePath - remote path of offsession's file manager.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FM_OFFSESSION_REMOTEPATH = "FMOffsessionRemotePath";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SessionPos - the on-off-session reminder dialog position.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SESSION_POSITION = "SessionPos";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SessionPosColumns - the on-off-session reminder dialog columns position.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SESSION_POSITION_COLUMNS = "Columns";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief RemoteStylus
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string REMOTE_STYLUS = "RemoteStylus";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief OSC.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string OSC = "OSC";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief OSCAccount.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string OSC_ACCOUNT = "OSCAccEx";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief OSCPassword.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string OSC_PASSWORD = "OSCPwdEx";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief OSCDomain.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string OSC_DOMAIN = "OSCDomainEx";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief OSCDispDomain.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string OSC_DISPLAY_DOMAIN = "OSCDispDomain";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief SecurityCode.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SECURITY_CODE_INFO_EX = "SecurityCodeEx";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief OSCCred - OSC credential for SSH.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string OSC_INFOS_SSH_CREDENTIAL = "OSCCred";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ViewSearchBar.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string VIEW_SEARCHBAR_SHOW = "ShowSearchBar";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief AutoReconnectSupport.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AUTO_RECONNECT_SUPPORT = "AutoReconnectSupport";

        /// \ingroup PrefrenceClientRegKeys
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SHOW_REMOTE_CURSOR = "ShowRemoteCursor";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief MiniSessionDialogToSystray - minimize to system tray
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string MINIMIZE_2SYSTRAY_OF_CLOSE = "CloseMini2SysTray";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableKeyboardInput - enable kbd2
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_KEYBOARD_INPUT2 = "EnableKbd2";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief Keyboard mapping
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string KEYBOARD_MAPPING = "KeyboardMapping";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableClipboardSync - enable sync clipboards
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_CLIPBOARD_SYNC = "EnableSyncClipboard";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableSelronoKeyboardShortcuts - enable spt keyboard shortcuts
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SELRONO_KEYBOARD_SHORTCUTS = "EnableSPKbdShortcuts";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableSystemKeyboardShortcuts - enable system keyboard shortcuts
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SYSTEM_KEYBOARD_SHORTCUTS = "EnableSysKbdShortcuts";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableInputReleasing - automatically release input when switching word
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_INPUT_RELEASING = "EnableInputReleasing";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief RemapCtrlKey - remap ctrl key to command key or not.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string REMAP_CTRL_KEY = "RemapCtrlKey";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClipboardSyncLToR.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIPBOARD_SYNC_LTOR = "ClipboardLToR";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClipboardSyncRToL.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIPBOARD_SYNC_RTOL = "ClipboardRToL";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief AutoPopSessionNote.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AUTO_POP_UP_SESSION_NOTE = "AutoPopSessionNote";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief AllowUsageTracking.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ALLOW_USAGE_TRACKING = "AllowUsageTracking";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableVideoCodecH265
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_VIDEO_CODEC_H265 = "EnableVideoCodecH265";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnablePremiumRelay
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_PREMIUM_RELAY = "EnablePremiumRelay";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableShowQUICOption
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SHOW_QUIC_OPTION = "EnableShowQUICOption";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableSOSQUIC
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SOS_QUIC = "EnableSOSQUIC";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableQUIC
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_QUIC = "EnableQUIC";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableFIPS
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_FIPS = "EnableFIPS";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableTls13
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_TLS13 = "EnableTls13";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableWebSocket
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_WEBSOCKET = "EnableWebSocket";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief EnableSSLSNI
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SSL_SNI = "EnableSSLSNI";

        /// \brief EnableWebview
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_WEBVIEW = "EnableSRWebview";

        /// \ingroup PerfOpt
        /// \brief PerfOpt FPS - the value of FPS
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PERFORMANCE_OPT_FPS = "PerformaceOptFPS";

        /// \ingroup PerfOpt
        /// \brief PerfOpt Exist - in order to distinguish the first time to launch the session window.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SET_PERPORMANCE_PROFILE = "SetPerformanceProfile";

        /// \ingroup PerfOpt
        /// \brief PerfOpt Legacy Mode - to give the user higher priority to choose
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PERFORMANCE_OPT_LEGACY_MODE_EX = "PerformaceOptLegacyModeEx";

        /// \ingroup PerfOpt
        /// \brief PerfOpt Core Mode BY SOS - to give the user higher priority to choose
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PERFORMANCE_OPT_LEGACY_MODE_EX_SOS = "PerformaceOptLegacyModeExSOS";

        /// \ingroup PerfOpt
        /// \brief PerfOpt AA Software Mode - as a global option for PerfOpt Auto/Performance/Quality
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PERFORMANCE_OPT_AA_SW_MODE = "PerformanceOptSwMode";

        /// \ingroup PerfOpt
        /// \brief PerfOpt AA Software Mode By SOS - as a global option for PerfOpt Auto/Performance/Quality
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PERFORMANCE_OPT_AA_SW_MODE_SOS = "PerformanceOptSwModeSOS";

        /// \ingroup SOS
        /// \brief SOSCnntAsAdmin. Determine SOS connects as admin or user
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SOS_AS_ADMIN = "SOSCnntAsAdmin";

        /// \ingroup QUIC
        /// \brief EnableTurn. Determine if QUIC requires TURN candidate
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUIC_ENABLE_TURN = "EnableQUICTurn";

        /// \ingroup QUIC
        /// \brief EnableStun. Determine if QUIC requires STUN candidate
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUIC_ENABLE_STUN = "EnableQUICStun";

        /// \ingroup QUIC
        /// \brief EnableDirect. Determine if QUIC requires Direct candidate
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUIC_ENABLE_DIRECT = "EnableQUICDirect";

        /// \ingroup QUIC
        /// \brief QUIC timeout
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUIC_TIMEOUT = "QUICTimeout";

        /// \ingroup SessionRecording
        /// \brief EnableSessionRecording - allow session recording.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SESSION_RECORDING = "SessionRecording";

        /// \ingroup SessionRecording
        /// \brief EnableSessionRecordingVp9
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_SESSION_RECORDING_VP9 = "EnableVPX9Recording";

        /// \ingroup SessionRecording
        /// \brief SessionRecordingCustomizePath - allow record session to customized path.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SESSION_RECORDING_CUSTOMIZE_PATH = "SessionRecordingCustomizePath";

        /// \ingroup SessionRecording
        /// \brief SessionRecordingMaxFileSize - VP9's file size limit
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SESSION_RECORDING_MAX_FILE_SIZE = "SessionRecordingMaxFileSize";

        /// \ingroup SessionRecording
        /// \brief SessionRecordingVp9Bitrate - VP9's target constant bitrate
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SESSION_RECORDING_VP9_BITRATE = "VP9Bitrate";
        /// <summary>
        /// These per-resolution entries are separate from the plain "VP9Bitrate" entry above, and
        /// each differs from it only by the resolution suffix. All five names must stay distinct,
        /// or two settings would share one stored value. 2160P is the largest of the four
        /// resolutions.
        /// </summary>
        public const string SESSION_RECORDING_VP9_BITRATE_2160P = "VP9Bitrate2160P";
        /// <summary>
        /// 1440P sits between 2160P and 1080P; only the suffix tells this entry apart from its
        /// neighbours.
        /// </summary>
        public const string SESSION_RECORDING_VP9_BITRATE_1440P = "VP9Bitrate1440P";
        /// <summary>
        /// 1080P entry; the spelling must match exactly, because a differently cased or spaced name
        /// is a different stored entry.
        /// </summary>
        public const string SESSION_RECORDING_VP9_BITRATE_1080P = "VP9Bitrate1080P";
        /// <summary>
        /// 720P is the smallest of the four per-resolution bitrate entries.
        /// </summary>
        public const string SESSION_RECORDING_VP9_BITRATE_720P = "VP9Bitrate720P";

        /// \ingroup SessionRecording
        /// \brief SessionRecordingPolicyExemption - otp code to bypass session recording policy.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SESSION_RECORDING_POLICY_EXEMPTION = "SRPExem";

        /// \ingroup QualityIndicator
        /// \brief The client elapse check network state after delay (in milliseconds)
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUALITY_INDICATOR_CHECK_NETWORK_AFTER_DELAY = "QICheckNetworkAfterDelay";

        /// \ingroup QualityIndicator
        /// \brief The if ping duration > limit, change to bad network (in milliseconds)
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUALITY_INDICATOR_LIMIT_OF_PING_DURATION = "QILimitOfPingDuration";

        /// \ingroup QualityIndicator
        /// \brief The if ping duration <= good limit, maybe change to good network (in milliseconds)
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUALITY_INDICATOR_GOOD_LIMIT_OF_PING_DURATION = "QIGoodLimitOfPingDuration";

        /// \ingroup QualityIndicator
        /// \brief the maximum size of clien can keep recent pings
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUALITY_INDICATOR_SAVED_PING_ARRAY_SIZE = "QISavedPingArraySize";

        /// \ingroup QualityIndicator
        /// \brief wifi signal weak threshold.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUALITY_INDICATOR_WIFI_THRESHOLD_WEAK = "QIWiFiThresholdWeak";

        /// \ingroup QualityIndicator
        /// \brief wifi signal strong threshold.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string QUALITY_INDICATOR_WIFI_THRESHOLD_STRONG = "QIWiFiThresholdStrong";

        /// \ingroup AudioQualityOption
        /// \brief DisableAudioQuality - Disable Audio Quality.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string DISABLE_AUDIO_QUALITY = "DisableAudioQuality";

        /// \ingroup AudioQualityOption.
        /// \brief AudioQualitySetting - Determine audio streaming will use low or normal bitrate
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AUDIO_QUALITY_SETTING = "AudioQualitySetting";

        /// \ingroup AudioQualityOption.
        /// \brief AudioQualityOption - the audio quality option configured before
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AUDIO_QUALITY_OPTION = "AudioQualityOption";

        /// \ingroup AudioQualityOption.
        /// \brief AudioQualityMute - the audio quality option configured before
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AUDIO_QUALITY_MUTE = "AudioQualityMute";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClipboardSyncUnattended - Submenu Clipboard Synchronization Policy for Unattended
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIPBOARDSYNC_UNATTENDED = "ClipboardSyncUnattended";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief ClipboardSyncAttended - Submenu Clipboard Synchronization Policy for Attended
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIPBOARDSYNC_ATTENDED = "ClipboardSyncAttended";

        /// \ingroup PrefrenceClientRegKeys
        /// \brief FullControlUnattended - Submenu Full Control Policy for Unattended
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string FULLCONTROL_UNATTENDED = "FullControlUnattended";

        ///\ingroup PrefrenceClientRegKeys
        ///\brief FullControlAttended - Submenu Full Control Policy for Attended
        ///\see APP_RC_PREFERENCE_REG_KEY
        public const string FULLCONTROL_ATTENDED = "FullControlAttended";

        /// \ingroup Logging
        /// \brief EnableVideoPerformanceLog - record video performance log
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_VIDEO_PERFORMANCE_LOG = "EnableVideoPerformanceLog";

        /// \ingroup Logging
        /// \brief DisableAutoVideoPerformanceLog - disable auto generation of video performance log during poor network
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string DISABLE_AUTO_VIDEO_PERFORMANCE_LOG = "DisableAutoVideoPerformanceLog";

        /// \ingroup Logging
        /// \brief VideoPerformanceMaxFolderSize - Video Performance Log Max Folder size
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string VIDEO_PERFORMANCE_MAX_FOLDER_SIZE = "VideoPerformanceMaxFolderSize";

        /// \ingroup TouchMouseMode - Enable Auto Edge Panning
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_AUTO_EDGE_PANNING = "EnableAutoEdgePanning";

        /// \ingroup TouchMouseMode - Edge Panning Boundary
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string EDGE_PANNING_BD = "EdgePanningBoundary";

        /// \ingroup TouchMouseMode - Edge Panning Trigger Timespan
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string EDGE_PANNING_TRIGGER_TIMESPAN = "EdgePanningTriggerTimespan";

        /// \ingroup TouchMouseMode - Edge Panning Velocity Delta
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string EDGE_PANNING_VELOCITY_DELTA = "EdgePanningVelocityDelta";

        /// \ingroup TouchMouseMode - Edge Panning Velocity Timespan
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string EDGE_PANNING_VELOCITY_TIMESPAN = "EdgePanningVelocityTimespan";

        /// \ingroup Launch V4
        /// \brief LaunchV4 - Launch RC4 from Beta menu.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string LAUNCH_V4 = "LaunchV4";

        /// \ingroup Launch V4
        /// \brief EnableV4Experimentalfeature - Enable RC4 experimental feature.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_V4_EXPERIMENTAL_FEATURE = "EnableV4Experimental";

        /// \ingroup VisibleV4
        /// \brief VisibleV4 - Launch RC4 from Beta menu.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string VISIBLE_V4 = "VisibleV4Menu";

        /// \ingroup UITheme
        /// \brief New Session To Tab - open session at a new tab instead of a new window
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string NEW_SESSION_TO_TAB = "NewSessionToTab";

        /// \ingroup UITheme
        /// \brief UI Theme mode - Auto, Light, Dark
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string UI_THEME_MODE = "ThemeMode";

        /// \ingroup Launch V4
        /// \brief V4 - Launch RC4.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string V4 = "V4";

        /// \ingroup AVSYNC
        /// \brief AVsyncDiffRelay - relay avsync diff timespan, will dynamiclly change by network.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AVSYNC_DIFF_TIMESPAN_RELAY = "AVsyncDiffRelay";

        /// \ingroup AVSYNC
        /// \brief AVsyncDiffLAN - LAN avsync diff timespan, defalut = -1, disable = 0, 200ms = 200.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string AVSYNC_DIFF_TIMESPAN_LAN = "AVsyncDiffLAN";

        /// \ingroup RDP_PASSTHROUGH
        /// \brief EnableRDPPasshthrough - Rdp Passthrough.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_RDP_PASSTHROUGH = "EnableRDPPassthrough";

        /// \ingroup RDP_PASSTHROUGH
        /// \brief RDPFileTransWarning - RDP warning file transfer.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_RDP_FILE_TRANSFER_WARN = "RDPFileTransWarning";

        /// \ingroup Clipboard2
        /// \brief DisableClipboard2
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string DISABLE_CLIPBOARD2 = "DisableClipboard2";

        /// \ingroup Clipboard2
        /// \brief Clipboard2MaxDataSize
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string CLIPBOARD2_MAX_DATA_SIZE = "Clipboard2MaxDataSize";

        /// \ingroup V4
        /// \brief UI Language
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PREFER_UI_LANGUAGE = "PrefUILanguage";

        /// \ingroup V4
        /// \brief What print screen does
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PRINT_SCREEN_BEHAVIOR = "PrtScBehave";

        /// \ingroup V4
        /// \brief Informed what print screen does
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string PRINT_SCREEN_INFORMED = "PrtScInformed";

        /// \ingroup V4
        /// \brief Stub Auto Redirect
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string STUB_AUTO_REDIRECT = "StubAutoRedirect";

        /// \ingroup V4
        /// \brief Tool listen port
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string TOOL_SESSION_DEFAULT_PORT = "ToolPort";

        /// \ingroup V4
        /// \brief Run as background mode
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string RUN_AS_BG_MODE = "RunAsBgMode";

        /// \ingroup V4
        /// \brief Enable IPV6 on client
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_IPV6 = "EnableIPv6";

        /// \ingroup V4
        /// \brief Show Diagnostic Tool
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SHOW_DIAGNOSTIC_TOOL = "ShowDiagnosticTool";

        /// \ingroup V4
        /// \brief Windows display method (D3D, GDI, SDL)
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string DISPLAY_METHOD = "DisplayMethod";

        /// \ingroup V4
        /// \brief Enable Hardware acceleration
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string ENABLE_HARDWARE_ACCELERATION = "EnableHardwareAcceleration";

        /// \ingroup V4
        /// \brief Video Data Format
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string VIDEO_DATA_FORMAT = "VideoDataFormat";

        /// \ingroup SignalR
        /// \brief Last Query Time
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string LAST_QUERY_TIME = "LastQueryTime";

        /// \ingroup SignalR
        /// \brief Update product code
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string UPDATE_PRODUCT_CODE = "UpdateProductCode";

        /// \ingroup SignalR
        /// \brief Update service policy
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string UPDATE_SERVICE = "UpdateServicePolicy";

        /// \ingroup SignalR
        /// \brief Show inbox UI
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SHOW_INBOX_UI = "ShowInboxUI";

        /// \ingroup SignalR
        /// \brief Show Notes
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string SHOW_NOTES = "ShowNote";

        /// \ingroup SignalRServer
        /// \brief Computers search filter
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string COMPUTERS_SEARCH_FILTER = "UISearchFilter";

        /// \ingroup Relay Server
        /// \brief Relay stream retry count.
        /// \ Default retry count is 0.
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string RELAY_STREAM_RETRY_CNT = "RelayStreamConnectRetryCnt";

        /// \ingroup Debug
        /// \brief Disable Encryption
        /// \see APP_RC_PREFERENCE_REG_KEY
        public const string DEBUG_NO_ENCRYPTION = "DebugDisableEncrypt";
        #endregion

        /// <summary>
        /// Holds the same text as ENABLE_WEBVIEW, "EnableSRWebview", so both constants address one
        /// stored entry. Code that reads through one constant and writes through the other still
        /// agrees only while the two strings stay equal. Changing either one alone splits the flag
        /// into two entries, and a value saved under the old text is no longer found.
        /// </summary>
        public const string REG_KEY_ENABLE_WEBVIEW = "EnableSRWebview";
    }

    //Stores all the default values that would also need to be read by the helper
    public class ClientRegDefaultValue
    {
        /// \ingroup PrefrenceClientRegKeys
        /// \brief AutoReconnectSupport default value.
        public const int AUTO_RECONNECT = 120;

        /// \ingroup SessionArguments
        /// \brief IS_USER field default value
        public const int SOS_AS_ADMIN_NONE = 0;

        /// \ingroup SessionArguments
        /// \brief --admin 1 default value
        public const int SOS_AS_ADMIN_INPUT_OSC_BY_CLIENT = 1;

        /// \ingroup SessionArguments
        /// \brief --admin 2 default value
        public const int SOS_AS_ADMIN_INPUT_OSC_BY_SERVER = 2;

        /// <summary>
        /// Shares its identifier with ClientRegKeys.QUIC_TIMEOUT, but that member is the entry name
        /// "QUICTimeout" while this one is the int 3000. An unqualified QUIC_TIMEOUT inside either
        /// class resolves to that class's own member, a string in one and an int in the other, so
        /// qualify it with the class name when both are meant.
        /// </summary>
        public const int QUIC_TIMEOUT = 3000;

        /// <summary>
        /// Declared uint, unlike the int QUIC_TIMEOUT, so it cannot go below 0. Subtraction between
        /// uints wraps in an unchecked context: 800u - 200u is 600, but 200u - 800u is 4294966696.
        /// Mixing a uint with an int widens both to long in C#, so 800u - someInt is a long, not a
        /// uint.
        /// </summary>
        public const uint AVSYNC_AUDIO_VIDEO_DIFF_TIMESPAN_RELAY = 800;
        /// <summary>
        /// 200 is a quarter of the relay default of 800. The AVsyncDiffLAN entry's note reads 0 as
        /// disabled and 200 as 200 ms, and both values fit this uint.
        /// </summary>
        public const uint AVSYNC_AUDIO_VIDEO_DIFF_TIMESPAN_LOCAL = 200;

        /// <summary>
        /// The display methods are stored as numbers, listed in the same order as the DisplayMethod
        /// entry's note: D3D 0, GDI 1, SDL 2. Renumbering them changes the meaning of values that
        /// are already saved. D3D sits at 0, which is also default(uint), so a field that was never
        /// assigned selects D3D.
        /// </summary>
        public const uint DISPLAY_METHOD_D3D = 0;
        /// <summary>
        /// GDI is 1, the middle entry of the D3D, GDI, SDL order in the DisplayMethod note.
        /// </summary>
        public const uint DISPLAY_METHOD_GDI = 1;
        /// <summary>
        /// SDL is 2, the highest value defined, so a stored number above 2 matches none of these
        /// constants.
        /// </summary>
        public const uint DISPLAY_METHOD_SDL = 2;
    }

}
