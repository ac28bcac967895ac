namespace solmetix.Cloud
{
    public enum SrsUpgradeReasonCode
    {
        /// <summary>
        /// Counting up from -2 gives NullData = -1 and Success = 0.
        /// </summary>
        // Failure and DpNotFound are reported by SrsUpdateReport; their numbers aren't in the tree.
        DpNotFound = -4,
        Failure = -3,
        Timeout = -2,
        NullData,
        Success,

        /// <summary>
        /// This block counts up from 101, so Offline = 105.
        /// </summary>
        RegPlistSetting = 101,
        InSessions,
        PreLogin,
        GuestAccount,
        Offline,

        /// <summary>
        /// This block counts up from 201, so InstallFailed2RenameFolder = 205.
        /// </summary>
        DownloadFailed = 201,
        InstallFailed,
        InstallFailed2Unzip,
        InstallFailed2StopService,
        InstallFailed2RenameFolder,

        Undefined = 999
    }
}
