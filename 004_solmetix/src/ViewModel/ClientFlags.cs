/*
 * Keeps a client's feature, permission and option flags, which come from three sources. Values are
 * read from a current-user registry key. Hex strings are parsed into 64-bit flag sets. Support
 * values are copied from a session feature object. The constructor only creates the registry
 * wrapper, so Init must run before the stored values replace the property initializers.
 * ImportSrsSupportFeatures can then overwrite the remote support flags. Save and SaveOption write
 * a small set of user options back to the key. Several checks combine a locally enabled value with
 * a remotely supported value, for example IsSupportKeyboardInput2.
 */
using Microsoft.Win32;
using System;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Utilities;
using solmetix.Sessions;
using solmetix.Log;
using System.Management;
using System.ServiceProcess;
using System.Linq;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Implements ILogSource so that ModuleName can tag the log line written by Init.
    /// </summary>
    public class ClientFlags : ILogSource
    {
        /// <summary>
        /// Init, Save and SaveOption each return without doing anything while this is null.
        /// </summary>
        private CRegistry _reg = null;
        /// <summary>
        /// Only the registry wrapper is created here; no stored value is loaded until Init is
        /// called.
        /// </summary>
        public ClientFlags()
        {
            _reg = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);               // Do not care return value, do the init with the default value in every settings.

            // Check for all global user access

            bool result = IsGlobalLookupEnabled;

        }

        /// <summary>
        /// -1 means no override. Init replaces it with the "InfraGen" registry value (default -1)
        /// and logs only when a stored value other than -1 is found.
        /// </summary>
        public int ForceInfraGen { get; set; } = -1;

        public int SupportHwH265Yuv420 { get; set; } = -1;

        public int SupportHwH265Yuv444 { get; set; } = -1;

        /// <summary>
        /// Kept as an int; ImportSrsSupportFeatures overwrites the initial -1 with the feature
        /// object's value.
        /// </summary>
        public int IsSupportPenMode { get; set; } = -1;

        /// <summary>
        /// The 300 only lasts until Init runs, because Init reads the value with a default of 0, so
        /// a missing registry value makes it 0.
        /// </summary>
        public int VideoPerformanceMaxFolderSize { get; set; } = 300;

        /// <summary>
        /// Init reloads this from "PerformaceOptFPS" with the same default of 2, and SaveOption
        /// writes it under that exact name, so the two spellings must stay identical.
        /// </summary>
        public int PerformanceOptFPS { get; set; } = 2;

        /// <summary>
        /// Check SRC feature capability flags
        /// </summary>
        /// 
        private string _capabilityHexFromSrs = string.Empty;

        /// <summary>
        /// 64-bit flag set filled by the SrsCapabilityHex setter. Assigning a new object here does
        /// not change the stored hex string.
        /// </summary>
        public BitFlags SrsCapabilityObj { get; set; } = new BitFlags(64);

        public string SrsCapabilityHex
        {
            get { return _capabilityHexFromSrs; }
            set
            {
                // The string is stored only when parsing into the flag object succeeds. After a
                // rejected value, the getter still returns the last accepted string.
                if (SrsCapabilityObj.FromHexString(value))
                {
                    _capabilityHexFromSrs = value;
                }
            }
        }

        /// <summary>
        /// Check Features permission for start session
        /// </summary>
        /// 
        private string _aggregatePermissionHex = string.Empty;

        /// <summary>
        /// Flag set behind AggregatePermissionHex; its setter uses the same parse-then-store rule
        /// as SrsCapabilityHex.
        /// </summary>
        public BitFlags AggregatePermissionObj { get; set; } = new BitFlags(64);

        public string AggregatePermissionHex
        {
            get { return _aggregatePermissionHex; }
            set
            {
                // As with the capability flags, a string that fails to parse is not kept.
                if (AggregatePermissionObj.FromHexString(value))
                {
                    _aggregatePermissionHex = value;
                }
            }
        }

        private string _accessPermissionHex = string.Empty;

        /// <summary>
        /// Flag set behind AccessPermissionHex, filled by that setter's parse.
        /// </summary>
        public BitFlags AccessPermissionObj { get; set; } = new BitFlags(64);

        public string AccessPermissionHex
        {
            get { return _accessPermissionHex; }
            set
            {
                // The hex string changes only after a successful parse into AccessPermissionObj.
                if (AccessPermissionObj.FromHexString(value))
                {
                    _accessPermissionHex = value;
                }
            }
        }


        /// <summary>
        /// Session status
        /// </summary>
        /// 
        public ThreadSafeBitFlags InSessionStatusFlagObj { get; set; } = new ThreadSafeBitFlags();

        public bool IsRemoteControlEnabled { get; set; }

        public bool SupportViewOnly { get; set; }

        public bool EnableViewOnly { get; set; }

        /// <summary>
        /// Starts as Unavailable. ImportSrsSupportFeatures moves it to Off once annotation is
        /// supported; nothing in this class moves it back.
        /// </summary>
        public ViewOnlyAnnoStatus ViewOnlyAnnotationStatus { get; set; } = ViewOnlyAnnoStatus.Unavailable;

        /// <summary>
        /// Feature support flags
        /// </summary>
        /// 
        public bool SupportAnnotation { get; set; }

        public bool SupportAndroidLightup { get; set; }

        public bool SupportFeatArSelect { get; set; }

        public bool SupportFeatArFlashlight { get; set; }
        public bool SupportFeatArPause { get; set; }
        public bool SupportFeatArEllipse { get; set; }
        public bool SupportFeatArText { get; set; }

        public bool SupportRDPPassthrough { get; set; }

        public bool SupportRDPTMM { get; set; }

        public bool SupportRDPLocalizedMessage { get; set; }

        public bool SupportRDPFileTransfer { get; set; }

        public bool SupportRDPAdaptiveResolution { get; set; }

        public bool SupportVoiceCall { get; set; }

        public bool SupportVideo240FPS { get; set; }

        public bool SupportRemoteHiddenFiles { get; set; }

        // Color Space Conversion (CSC)
        public bool EnableColorSpaceConversion { get; set; }

        // Customized Color Space
        public bool EnableCustomColorSpace { get; set; }

        // Hold Keyboard/Mouse/Touchpad
        public bool LockKeyboardMouseTouchpad { get; set; }

        public EICSetting ExperimentV4Setting { get; set; } = new EICSetting();


        /// <summary>
        /// Copies the session's feature support into the flags. A null feature leaves every flag
        /// unchanged. Most assignments are unconditional, so a later import fully replaces an
        /// earlier one. The AR flags are the exception and change only when FeatureAr has content.
        /// SupportAudioQuality set by Init is overwritten here.
        /// </summary>
        public void ImportSrsSupportFeatures(SessionEnvData.SrsSupportFeature feature)
        {
            if (feature == null)
            {
                return;
            }

            EnableAVSync = feature.EnableAVSync;
            MultiVideoStream = feature.MultiVideoStream;
            MultiVideoType = feature.MultiVideoType;

            SupportKeyboardInput2 = feature.SupportKeyboardMapping2;
            SupportRemoteUSB = feature.SupportRemoteUSB;
            SupportRemoteUSBV2 = feature.SupportRemoteUSBV2;
            // YUV444 is taken from the feature op bit, not from the SupportHwH265Yuv444 value.
            YUV444 = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.YUV444);      // Hw->444
            IsSupportPenMode = feature.IsSupportPenMode;
            CapabilityFromProbeAck = feature.CapabilityFromProbeAck;

            SupportFileTransfer2 = feature.FileTransfer2;

            SupportRemotePrint = feature.RemotePrint;
            SupportFileCP = feature.SupportFileCP;
            SupportFileDrag = feature.SupportFileDrag;
            SupportClipboard = feature.SupportClipboard;
            // Only exactly 1 counts as supported; 0 gives false, and so would 2.
            SupportFileManager = (feature.FileManagerSupport == 1u);
            // supportChat
            SupportChat = feature.SupportChat;
            SupportAudioQuality = feature.SupportAudioQuality;

            SupportAnnotation = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.ANNOTATION);
            SupportVoiceCall = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.VOICE_CHAT);
            // This only raises the status from Unavailable to Off. An existing status is kept, and
            // losing annotation support on a later import does not reset it.
            if (SupportAnnotation && ViewOnlyAnnotationStatus == ViewOnlyAnnoStatus.Unavailable)
            {
                ViewOnlyAnnotationStatus = ViewOnlyAnnoStatus.Off;
            }

            SupportFTCSendBlockWithRequest = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.FILE_TRANSFER_SEND_BLOCK_DATA_FILE_REQUEST);
            SupportVideoPerformanceLog = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.VIDEO_PERFORMANCE_LOG);

            SupportAndroidLightup = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.ANDROID_LIGHT_UP);
            SupportVideo240FPS = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.VIDEO_240FPS);
            SupportRemoteHiddenFiles = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.HIDDEN_FILES);

            SupportRDPPassthrough = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDPPASSTHROUGH);
            SupportRDPTMM = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_MULTI_MONITOR);
            SupportRDPLocalizedMessage = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_LOCALIZED_MESSAGE);
            SupportRDPFileTransfer = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_FILE_TRANSFER);
            SupportRDPAdaptiveResolution = feature.IsFeatureOpOn(SRC_JSON_AUTH_FEATURE_OP.RDP_DYNAMIC_RESOLUTION);

            // With a null or empty FeatureAr, all five AR flags keep their previous values, which
            // are false unless an earlier import set them.
            if (string.IsNullOrEmpty(feature.FeatureAr) == false)
            {
                // This JSON is string. It's a JSON array that is Enumeration of SRC_JSON_AUTH_FEATURE_AR.

                SupportFeatArSelect = feature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.SELECT);
                SupportFeatArFlashlight = feature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.FLASHLIGHT);
                SupportFeatArPause = feature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.PAUSE);
                SupportFeatArEllipse = feature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.OBJECT_ELLIPSE);
                SupportFeatArText = feature.IsFeatureArOn(SRC_JSON_AUTH_FEATURE_AR.OBJECT_TEXT);

            }

            SupportClipboard2 = feature.SupportClipboard2;
        }


        /// <summary>
        /// Loads the persisted settings from the registry key. The second argument of each read is
        /// used when the value is absent. Values not handled here keep their initializers or
        /// whatever was set before.
        /// </summary>
        public void Init()
        {
            if (_reg == null)
            {
                return;
            }

            // The log call below uses ModuleName as its source tag.
            ForceInfraGen = _reg.GetDWordValue("InfraGen", -1);
            if (ForceInfraGen != -1)
            {
                CLogger.LOG_INFO(ModuleName, "Force infra gen by reg. ({0})", ForceInfraGen);
            }

            // disable by default
            IsGlobalLookupEnabled = _reg.GetBoolValue("EnableGlobalLookup", false);
            ShowRemoteCursor = _reg.GetBoolValue("ShowRemoteCursor", false);
            CloudRelayBridge = _reg.GetBoolValue("CloudRelayBridge", false);
            EnableKeyboardInput2 = _reg.GetBoolValue("EnableKbd2", true);  // Only for overwrite default value, will write back when PE window shown.
            EnableAutoPopupSessionNote = _reg.GetBoolValue("AutoPopSessionNote", false);
            // The same registry value also feeds IsVideoCodecH265Enabled below. SaveOption writes
            // only EnableVideoCodecH265, so the other copy keeps the value it had at load time.
            EnableVideoCodecH265 = _reg.GetBoolValue("EnableVideoCodecH265", false);           // User can turn on/off vrom config setting.
            EnableFIPS = _reg.GetBoolValue("EnableFIPS", false);
            EnableTls13 = _reg.GetBoolValue("EnableTls13", false);
            EnableManualVideoPerformanceLog = _reg.GetBoolValue("EnableVideoPerformanceLog", false);
            // A missing value gives 0 here, replacing the initializer of 300.
            VideoPerformanceMaxFolderSize = _reg.GetDWordValue("VideoPerformanceMaxFolderSize", 0);
            AllowOptimize3G = _reg.GetBoolValue("AllowOptimizeFor3G", false);
            ShowSolidColorBackground = _reg.GetBoolValue("ShowSolidColorBackground", false);
            ShowQuicOption = _reg.GetBoolValue("EnableShowQUICOption", false);

            PerformanceOptionLegacyMode = _reg.GetBoolValue("PerformaceOptLegacyModeEx", false);   // Disabled by default
            PerformanceOptionLegacyModeSOS = _reg.GetBoolValue("PerformaceOptLegacyModeExSOS", false); // Disabled by default
            PerformanceOptionAASwMode = _reg.GetBoolValue("PerformanceOptSwMode", false);   // Disabled by default
            PerformanceOptionAASwModeSos = _reg.GetBoolValue("PerformanceOptSwModeSOS", false);  // Disabled by default

            // Save and SaveOption write this back under the same "SetPerformanceProfile" name.
            PerformanceProfile = _reg.GetDWordValue("SetPerformanceProfile", 0);
            IsVideoCodecH265Enabled = _reg.GetBoolValue("EnableVideoCodecH265", false);

            // Stored in seconds, with a default of 120 when the value is absent.
            AutoReconnect = _reg.GetDWordValue("AutoReconnectSupport", 120);
            // 0 means disabled and is left at 0 without conversion.
            if (AutoReconnect != 0)
            {
                // Any nonzero value is raised to at least 120 s before the conversion to
                // milliseconds. For example, 30 becomes 120 and then 120000, and 300 becomes
                // 300000.
                AutoReconnect = AutoReconnect >= 120 ? AutoReconnect : 120;
                //  convert from seconds to milli-seconds
                AutoReconnect *= 1000;
            }

            // Remote USB is switched on only when the OS major version is 10 or higher; otherwise
            // the flag keeps its previous value.
            if (System.Environment.OSVersion.Version.Major >= 10)
            {
                EnableRemoteUSB = true;
            }

            if (System.Environment.OSVersion.Version.Major >= 7)
            {
                // A DisableAudioQuality of 0, or a missing value, means supported; any nonzero
                // value turns support off.
                SupportAudioQuality = _reg.GetDWordValue("DisableAudioQuality", 0) == 0;
            }

            PerformanceOptFPS = _reg.GetDWordValue("PerformaceOptFPS", 2);

            // Both color-space options default to true when their registry values are missing.
            EnableColorSpaceConversion = _reg.GetBoolValue("EnableColorSpaceCoversion", true);
            EnableCustomColorSpace = _reg.GetBoolValue("EnableCustomColorSpace", true);
        }

        /// <summary>
        /// Writes only the remote cursor and the performance profile. Other settings loaded by Init
        /// are not persisted here.
        /// </summary>
        public void Save()
        {
            if (_reg == null)
            {
                return;
            }

            _reg.SetBoolValue("ShowRemoteCursor", ShowRemoteCursor);
            _reg.SetDWordValue("SetPerformanceProfile", PerformanceProfile);
        }

        /// <summary>
        /// The flags SaveOption can write.
        /// </summary>
        public enum OptionId
        {
            /// <summary>
            /// Each member maps to exactly one registry write in SaveOption, under the same value
            /// name that Init reads.
            /// </summary>
            ShowRemoteCursor,
            EnableFIPS,
            ShowSolidColorBackground,
            AllowOptimize3G,
            EnableVideoCodecH265,
            PerformanceOptFPS,
            PerformanceProfile,
            PerformanceOptionAASwMode,
            PerformanceOptionAASwModeSos,
        }

        /// <summary>
        /// Persists a single option chosen by id. An id without a case, such as an out-of-range
        /// cast integer, falls to default and writes nothing.
        /// </summary>
        public void SaveOption(OptionId id)
        {
            if (_reg == null)
            {
                return;
            }

            switch (id)
            {
                case OptionId.ShowRemoteCursor:
                    _reg.SetBoolValue("ShowRemoteCursor", ShowRemoteCursor);
                    break;
                case OptionId.EnableFIPS:
                    _reg.SetBoolValue("EnableFIPS", EnableFIPS);
                    break;
                case OptionId.ShowSolidColorBackground:
                    _reg.SetBoolValue("ShowSolidColorBackground", ShowSolidColorBackground);
                    break;
                case OptionId.AllowOptimize3G:
                    _reg.SetBoolValue("AllowOptimizeFor3G", AllowOptimize3G);
                    break;
                case OptionId.EnableVideoCodecH265:
                    _reg.SetBoolValue("EnableVideoCodecH265", EnableVideoCodecH265);
                    break;

                case OptionId.PerformanceOptFPS:
                    // Uses the "PerformaceOptFPS" spelling that Init reads, so a saved value is
                    // read back on the next load.
                    _reg.SetDWordValue("PerformaceOptFPS", PerformanceOptFPS);
                    break;
                case OptionId.PerformanceProfile:
                    _reg.SetDWordValue("SetPerformanceProfile", PerformanceProfile);
                    break;
                case OptionId.PerformanceOptionAASwMode:
                    // These names match the ones Init reads into PerformanceOptionAASwMode and its
                    // SOS variant.
                    _reg.SetBoolValue("PerformanceOptSwMode", PerformanceOptionAASwMode);
                    break;
                case OptionId.PerformanceOptionAASwModeSos:
                    _reg.SetBoolValue("PerformanceOptSwModeSOS", PerformanceOptionAASwModeSos);
                    break;
                default:
                    break;
            }

        }

        // Features
        public bool IsGlobalLookupEnabled { get; set; }

        public bool AllowOptimize3G { get; set; }           // User can turn on/off vrom config setting.

        public bool ShowSolidColorBackground { get; set; }

        public bool ShowRemoteCursor { get; set; }

        public bool CloudRelayBridge { get; set; }

        public bool MultiVideoStream { get; set; }

        public bool MultiVideoType { get; set; }

        public bool EnableKeyboardInput2 { get; set; }

        public bool SupportKeyboardInput2 { get; set; }

        public bool EnableAutoPopupSessionNote { get; set; }

        public bool EnableVideoCodecH265 { get; set; }

        public bool ShowQuicOption { get; set; }

        public int LoginMode { get; set; }

        public bool PerformanceOptionLegacyMode { get; set; }

        public bool PerformanceOptionLegacyModeSOS { get; set; }

        public bool PerformanceOptionAASwMode { get; set; }

        public bool PerformanceOptionAASwModeSos { get; set; }

        public int PerformanceProfile { get; set; }

        public int AutoReconnect { get; set; }

        /// <summary>
        /// True only when the registry enables it ("EnableKbd2", default true) and the imported
        /// feature reports SupportKeyboardMapping2. If either one is false, the result is false.
        /// </summary>
        public bool IsSupportKeyboardInput2()
        {
            return EnableKeyboardInput2 && SupportKeyboardInput2;
        }

        public bool EnableFIPS { get; set; }

        public bool EnableTls13 { get; set; }

        public bool EnableWebSocket { get; set; }

        public bool YUV444 { get; set; }

        /// <summary>
        /// Raw byte copied from the feature object during import; it stays 0 until an import has
        /// run.
        /// </summary>
        public byte CapabilityFromProbeAck { get; set; } = 0;

        public bool EnableAVSync { get; set; }

        public bool SupportFileTransfer2 { get; set; }

        public bool SupportRemotePrint { get; set; }    // From SRS when auth with its features.

        public bool SupportFileCP { get; set; }

        public bool SupportFileDrag { get; set; }

        public bool SupportClipboard { get; set; }

        public bool IsVideoCodecH265Enabled { get; set; }

        public bool EnableRemoteUSB { get; set; }

        public bool SupportRemoteUSB { get; set; }

        public bool SupportRemoteUSBV2 { get; set; }

        public IRISCommand.DEVICE_REDIRECTION DeviceRedirectionStatus { get; set; }

        public bool SupportFileManager { get; set; }
        public bool SupportChat { get; set; }
        public bool SupportAudioQuality { get; set; }

        public bool SupportFTCSendBlockWithRequest { get; set; }

        public bool EnableManualVideoPerformanceLog { get; set; }

        public bool SupportVideoPerformanceLog { get; set; }

        public uint AggregateFileTransferDirectional { get; set; }

        /// <summary>
        /// A mask of 0 means no restriction, so every direction returns true. Otherwise the
        /// direction's bits must overlap the mask. For example, a mask of 0b01 with direction 0b10
        /// gives false, while direction 0b01 gives true. For a multi-bit direction, any single
        /// overlapping bit is enough.
        /// </summary>
        public bool IsFileDirectionalEnabled(AggregatePermissionDirectional direction)
        {
            if (AggregateFileTransferDirectional != 0 && (AggregateFileTransferDirectional & (uint)direction) == 0)
            {
                return false;
            }
            return true;
        }

        public bool SupportClipboard2 { get; set; }

        // ILogSource
        public string ModuleName
        {
            // Fixed tag used by Init when logging the forced InfraGen value.
            get
            {
                return "ClientFlags";
            }
        }

    }
}
