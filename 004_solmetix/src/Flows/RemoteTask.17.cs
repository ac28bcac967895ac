using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    /// <summary>
    /// What the last reboot / switch-user request asked the remote computer for.
    /// </summary>
    public enum RemoteOperation
    {
        None,
        NormalReboot,
        SafeModeReboot,
        SwitchUser,
        ReconnectAsAdmin,
    }

    /// <summary>
    /// Return codes of the streamer's reboot and switch-user commands. The numbers are not in the
    /// tree: this build's own.
    /// </summary>
    public static class SwitchResult
    {
        public const int REBOOT_CODE_NO_ERROR = 0;
        public const int REBOOT_CODE_OSERR_AUTH_FAILED = 1;
        public const int REBOOT_CODE_OSERR_ADMIN_ONLY = 2;
        public const int REBOOT_CODE_OSERR_INPUT_INVALID = 3;
        public const int REBOOT_CODE_OSERR_SAME_SPID = 4;
        public const int REBOOT_CODE_WINOSERR_CANT_REBOOT = 5;
        public const int REBOOT_CODE_WINOSERR_CANT_SWITCH = 6;
        public const int REBOOT_CODE_WINOSERR_IN_WTS_SESSION = 7;
        public const int REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION = 8;
    }

    public partial class RemoteTask
    {
        // Credential errors as OSCViewModel.GetErrorString reads them.
        const int OSCERR_NONE = 0;
        const int OSCERR_WRONG_PSWD = 12;
        const int OSCERR_NEED_ADMIN_ACCT = 17;
        const int OSCERR_SAME_SPIDS = 18;
        const int OSCERR_EMPTY_INPUT = 20;

        const int REBOOT_CODE_NO_ERROR = SwitchResult.REBOOT_CODE_NO_ERROR;
        const int REBOOT_CODE_OSERR_AUTH_FAILED = SwitchResult.REBOOT_CODE_OSERR_AUTH_FAILED;
        const int REBOOT_CODE_OSERR_ADMIN_ONLY = SwitchResult.REBOOT_CODE_OSERR_ADMIN_ONLY;
        const int REBOOT_CODE_OSERR_INPUT_INVALID = SwitchResult.REBOOT_CODE_OSERR_INPUT_INVALID;
        const int REBOOT_CODE_OSERR_SAME_SPID = SwitchResult.REBOOT_CODE_OSERR_SAME_SPID;
        const int REBOOT_CODE_WINOSERR_CANT_REBOOT = SwitchResult.REBOOT_CODE_WINOSERR_CANT_REBOOT;
        const int REBOOT_CODE_WINOSERR_CANT_SWITCH = SwitchResult.REBOOT_CODE_WINOSERR_CANT_SWITCH;
        const int REBOOT_CODE_WINOSERR_IN_WTS_SESSION = SwitchResult.REBOOT_CODE_WINOSERR_IN_WTS_SESSION;
        const int REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION = SwitchResult.REBOOT_CODE_WINOSERR_IN_PRELOGIN_SESSION;

        /// <summary>
        /// The session's data model under the name the in-session handlers use.
        /// </summary>
        SessionDataModel SessionDataModel => _sessionDataModel;

        #region IStreamWrapperListener
        public void OnStreamFinish(string FileId)
        {
            CLogger.LOG_DEBUG(ModuleName, "[FileCP][{0}] stream finished", FileId);
        }

        public void OnStreamError(string FileId)
        {
            CLogger.LOG_ERR(ModuleName, "[FileCP][{0}] stream failed", FileId);
        }
        #endregion
    }
}
