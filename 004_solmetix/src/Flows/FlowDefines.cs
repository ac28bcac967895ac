using System;

namespace solmetix.Flows
{
    // Names the tasks use for values the tree does not define. Unless a comment gives their
    // source, the numbers are this build's own.

    /// <summary>
    /// Timer ids under other names, on BaseTask.TimerId's numbers.
    /// </summary>
    public enum TaskTimerID
    {
        SyncKeyboardStatus = 0,     // TimerId.SyncKeyboardLockStatus
        CleanClipboard = 9,         // TimerId.CleanClipboard
        Clipboard2SyncData = 8,     // TimerId.SyncClipboard2Data
        UpdateAccessToken = 17,     // TimerId.UpdateAccessToken
        DoVerify = 18,              // TimerId.DoVerify
        APIHandlerHB = 30,
        KVPLogger = 6,              // TimerId.StartVideoPerformanceLog
    }

    public enum SessionTimerType
    {
        TopBarRemoteUsbInitTimeout = 10,            // TimerId.RemoteUsbInitTimeout
        RdpAdaptiveRenderAreaSyncInterval = 22,     // TimerId.SetupDynamicResolution
    }

    public enum TimerHandles
    {
        STUBTIMER_CHECK_USB = 19,           // TimerId.CheckUsbStub
        STUBTIMER_CHECK_USB_TIMEOUT = 20,   // TimerId.CheckUsbStubTimeout
    }

    /// <summary>
    /// Timer periods (ms).
    /// </summary>
    public static class TimerDefinitions
    {
        public const int SyncKeyboardStatus = 500;
        public const int VideoPerfCollect = 1000;
    }

    /// <summary>
    /// Bits of the backend's aggregate session permission (ClientFlags.AggregatePermissionObj), on
    /// SRC_AGGREGATE_SESSION_PERMISSION's numbers.
    /// </summary>
    public static class AggregatePermission
    {
        public const uint ClipboardSyncUp = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.COPY_PASTE_UPSTREAM;
        public const uint ClipboardSyncDw = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.COPY_PASTE_DOWNSTREAM;
        public const uint RelayRecording = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.RELAY_RECORDING;
    }

    public static class AggregatePermissionFlags
    {
        public const uint CopyClipboardToRemote = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.COPY_PASTE_UPSTREAM;
        public const uint CopyPasteRemoteToClient = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.COPY_PASTE_DOWNSTREAM;
        public const uint ClipboardCustomer = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.COPY_PASTE;
        public const uint FilePullClientDirectionDisable = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_DOWNSTREAM;
        public const uint FileQueueTransferDisable = (uint)Sessions.SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_UPSTREAM;
    }

    /// <summary>
    /// Bits of ClientFlags.InSessionStatusFlagObj that the session code sets.
    /// </summary>
    public enum IRIS_SESSION_STATUS
    {
        SESSION_STATUS_IN_SESSION = 40,
        SESSION_STATUS_SSH_ESTABLISHED = 41,
    }

    public enum InSessionStatusType
    {
        DISABLE_REMOTE_CAMERA = 42,
        ENABLE_REMOTE_WEBCAM = 43,
    }

    /// <summary>
    /// Codes of a data-channel command's reply.
    /// </summary>
    public enum StatusCode
    {
        CODE_SUCCESS = 0,
        CODE_NULL = -1,
    }

    public enum ExtraInfoDefs
    {
        AdminSession = 1,
    }

    /// <summary>
    /// How a launch reached the home process: a computer's uuid, or a shortcut token
    /// ("exec_cmd_type" 0 and 1, as BackgroundActions sends them).
    /// </summary>
    public enum ExecCommandType
    {
        Direct = 0,
        Shortcut = 1,
    }

    /// <summary>
    /// The extra command of a web-view (premium tool) session.
    /// </summary>
    public enum RDSESSION_EXTRA_CMD_ID : uint
    {
        RDVDC_SESSION_WINDOWS_TASK = 4,
    }

    public enum APIResult
    {
        Success = 0,
        Fail = -1,
    }

    /// <summary>
    /// A computer list entry's srs_type.
    /// </summary>
    public enum StreamerType
    {
        CLOUD_SV = 0,
        RDS_SV = 4,
    }

    public static class Preferences
    {
        [Flags]
        public enum SOSConnectAdminState
        {
            None = 0,
            AsOtherUserFromCurrentAccountIfPossible = 1,
            AsCurrentUserFromCurrentAccountIfPossible = 2,
        }
    }

    /// <summary>
    /// What the video container of a remote tab asks its task.
    /// </summary>
    public enum VideoContainerRequest : uint
    {
        READY = 0,
        RESOLUTION_CHANGED = 1,
        SPARE_VIDEO_WND = 2,
    }

    public static class FtCtrlMessage
    {
        public enum AbortReason
        {
            Canceled = 0,
            Closed = 1,
        }
    }

    /// <summary>
    /// Command message types of the session control channel.
    /// </summary>
    public enum eMsgTypes
    {
        SwitchDeskTap = 0x30,
        CleanClipboard = 0x31,
    }

    public static class WindowCtrl
    {
        [Flags]
        public enum WindowCtrlWindowType : uint
        {
            FIT_WINDOW = 1,
            FIT_SCREEN = 2,
        }
    }

    /// <summary>
    /// Replies of a page to its task.
    /// </summary>
    public enum UIEventResponseType
    {
        RESPONSE_WINDOW_CREATED = 0,
        RESPONSE_SENDING_PROPERTY_CHANGE = 1,
    }

    public partial class RemoteTask
    {
        const int REBOOT_MODE_NORMAL = 0;
        const int REBOOT_MODE_SAFE_MODE = 1;
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// The computer list's status filter: each value is a bit position of the saved filter.
    /// </summary>
    public enum UIStatusFilter
    {
        Online = 0,
        Offline = 1,
        Connecting = 2,
    }

    public enum RemoteSessionLaunchOption : uint
    {
        NONE = 0,
        TEXT_CHAT_UI = 1,
    }
}

namespace solmetix.Flows
{
    // Bits of the permission and capability flags the session code tests (ClientFlags' BitFlags);
    // the bit numbers are this build's own.
    public static class AGGREGATE_PERMISSION_TYPE
    {
        public const uint PERMSSION_BIT_REMOTECONTROL_POSSIBLE = 24;
        public const uint PHASE1_PERMSSION_BIT_CB_R2L = 25;
    }

    public static class AccessPermission
    {
        public const uint EnableSessionRecording = 20;
    }

    public static class Siflags
    {
        public const uint SF_CLIP_CP_UP = AggregatePermission.ClipboardSyncUp;
    }

    public static class CloudCapability
    {
        public const uint ANDROID_SOS = 40;
    }

    public static class FCAP
    {
        public const uint SESSION_NOTES = 41;
    }

    /// <summary>
    /// Bits of ClientFlags.InSessionStatusFlagObj.
    /// </summary>
    public static class SIF
    {
        public const uint OVERRIDE_KEYBOARD_KEYS = 44;
        public const uint ALLOW_USER_TO_ENABLE_PROMO = 45;
    }

    /// <summary>
    /// The API handler's AuthMethod. An SSO login sets 2 and keeps it through its two-step
    /// verification, which verifies with the SSO account and the X-Auth token.
    /// </summary>
    public enum AuthMethodType
    {
        Password = 1,
        SSO = 2,
        SSO_2FA = SSO,
    }

    public enum BE_Pre_Connect_Response
    {
        BE_APREQUEST_RECV_PARAMETER = 1,
    }

    public enum COMMAND_WPARAM : byte
    {
        FRAMEREPLAY = 0x20,
    }

    public enum VIDEO_FPS_TYPE : uint
    {
        VIDEO_FPS_LOW = 0,
        VIDEO_FPS_MID = 1,
        VIDEO_FPS_HIGH = 2,
    }

    public enum DATA_CH_TYPE : uint
    {
        DATA_CH_FTC = 1,
    }

    public static class PluginMsg
    {
        public const ushort INPUT_DISPATCHER_ID = 0;    // the id every command of the tree carries (SessionCtrl's SendCommandMessage)
    }

    public enum SRC_IPC_REQUEST : uint
    {
        NotifyVoiceCall = 40,
    }

    public enum TimerSn
    {
        TSN_START_PERFORMANCE_LOG = 6,  // TimerId.StartVideoPerformanceLog
    }

    public enum SessionVideoProfileCode : uint
    {
        QualityPolicy = 0x10,
    }

    /// <summary>
    /// Messages the home process sends a web-view task (RequestSystemToolSwitch).
    /// </summary>
    public enum WebViewReqMsgId
    {
        SWITCH_SYSTEM_TOOL = 25,
    }

    public enum ErrorCodes
    {
        ERR_CMPT_V1_OS_NOT_SUPPORTED = -2500,
    }

    public enum FeatureDataFlag
    {
        ClicksOffPrimaryScreen = 1,
    }

    /// <summary>
    /// Command names the home task builds with nameof.
    /// </summary>
    public static class BaseCommandName
    {
        public const string OpenUrl = "OpenUrl";
    }

    public static class DevCommand
    {
        public const string LaunchSession = "LaunchSession";
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// Result codes of the run-task (script task) API.
    /// </summary>
    public enum APIErrorCode
    {
        RS_RESULT_OK = 20200,
        RS_SCHEDULED_ACTION_UNAVAILABLE = 40401,
        RS_RESULT_TRIGGER_SCRIPT_FAILED = 40402,
        RS_RESULT_AUTHORITY_INVALID = 40403,
    }

    public enum WindowCloseReason
    {
        None,
        ClosingRequest,
    }
}

namespace solmetix.Flows
{
    /// <summary>
    /// Cloud capability bits (GetCapDef: bit numbers of LoginInformation.CloudCapabilityObj) and the
    /// feature bits a file-transfer session tells the streamer (GetZTACapDef, a mask).
    /// </summary>
    public static class CloudServiceApi
    {
        public enum GetCapDef : uint
        {
            CloudServiceCap_SupportSessionDiagnostic = 42,
        }

        [Flags]
        public enum GetZTACapDef : uint
        {
            ZTACapSessionShownFlags_FileMgr = 0x01,
            ZTACapSessionShownFlags_SessionDiagTool = 0x02,
            ShareCommand_FeatureSessionPermEnabled = 0x04,
            ShareCommand_SupportRestrictOSAdmin = 0x08,
            ShareCommand_ClientSupportKVMSwitch = 0x10,
        }
    }

    /// <summary>
    /// Which parts of a frame's timing the video performance log holds.
    /// </summary>
    [Flags]
    public enum VideoLog : byte
    {
        CAPTURE = 0x01,
        DECODE = 0x02,
        RRT = 0x04,
    }

    public partial class CommonSessionTask
    {
        /// <summary>
        /// Set while a session reconnects after its connection broke.
        /// </summary>
        protected bool IsReconnecting { get; set; } = false;
    }
}

namespace solmetix.ViewModel
{
    public static class Protocol
    {
        /// <summary>
        /// The frame rates a session offers, by their value.
        /// </summary>
        public enum FrameRateSupport
        {
            FPS8 = 8,
            FPS15 = 15,
            FPS30 = 30,
            FPS60 = 60,
            FPS240 = 240,
        }
    }
}

namespace solmetix.URIOperation
{
    public static class SrvMgr
    {
        /// <summary>
        /// A computer's platform, on DEV_TYPE's numbers.
        /// </summary>
        public enum DevType : uint
        {
            Win = solmetix.Iris.DEV_TYPE.DEV_TYPE_WINDOWS,
            Mac = solmetix.Iris.DEV_TYPE.DEV_TYPE_MAC,
            Linux = solmetix.Iris.DEV_TYPE.DEV_TYPE_LINUX,
            Android = solmetix.Iris.DEV_TYPE.DEV_TYPE_ANDROID,
        }
    }
}

namespace solmetix.Flows
{
    /// <summary>
    /// The feature bits a command-prompt session asks the streamer for (the session JSON's
    /// "featureOp"); this build's bit numbers.
    /// </summary>
    public static class FeatureOp
    {
        public enum FeatureMask : uint
        {
            MASK_FEATURE_OP_BLOCK_BACK_REF = 0,
            BIT_FEATURE_OP_NOTIFY_SHUT_DOWN = 1,
            BIT_FEATURE_OP_CMPT2_COMPATIBLE = 2,
        }
    }

    /// <summary>
    /// In-session states the session tasks keep in ClientFlags.InSessionStatusFlagObj beside the
    /// bits of Iris.InSessionStatusFlag (0-19). The tree names them (on ClientFlags) but gives no
    /// numbers: these are this build's, from 32 on so no state shares a bit with
    /// InSessionStatusFlag (the flag set grows as needed).
    /// </summary>
    public enum InSessionStatus : uint
    {
        PermissionRequested = 32,
        LockProfile,
        NoPermission,
        ON_UAC_PROMPT,
        DisplayTooLarge,
        IS_LAUNCH_INDICATOR,
        SRS_SETTING_INITIALIZED,
        TERMINAL_SESSION_DISCONNECTED,
        TERMINAL_SESSION_REPLACE_REQUEST,
        VIEW_ONLY_ENABLED,
    }
}

namespace solmetix.Flows
{
    public static class InSessionStatusExtensions
    {
        public static bool IsFlagOn(this Utilities.BitFlags flags, InSessionStatus status) => flags.IsFlagOn((uint)status);
        public static void SetFlag(this Utilities.BitFlags flags, InSessionStatus status, bool on) => flags.SetFlag((uint)status, on);
        public static bool IsFlagOn(this Utilities.BitFlags flags, Iris.InSessionStatusFlag status) => flags.IsFlagOn((uint)status);
        public static void SetFlag(this Utilities.BitFlags flags, Iris.InSessionStatusFlag status, bool on) => flags.SetFlag((uint)status, on);
        public static bool IsFlagOn(this Utilities.BitFlags flags, Iris.USR_PERM perm) => flags.IsFlagOn((uint)perm);
    }
}
