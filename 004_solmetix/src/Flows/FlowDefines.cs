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
        KVPLogger = 31,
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
    /// Bits of the backend's aggregate session permission (ClientFlags.AggregatePermissionObj).
    /// </summary>
    public static class AggregatePermission
    {
        public const uint ClipboardSyncUp = 16;
        public const uint ClipboardSyncDw = 17;
        public const uint RelayRecording = 18;
    }

    public static class AggregatePermissionFlags
    {
        public const uint CopyClipboardToRemote = 19;
        public const uint CopyPasteRemoteToClient = 20;
        public const uint ClipboardCustomer = 21;
        public const uint FilePullClientDirectionDisable = 22;
        public const uint FileQueueTransferDisable = 23;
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
