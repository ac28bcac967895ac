namespace solmetix.Iris
{
    // Be careful for the revised code. some values are used as checksum in Session Key.
    public enum LogoutReason
    {
        /// <summary>
        /// Values are explicit from 0 to 5 and must not change.
        /// </summary>
        EndSession = 0,
        AddAccount = 1,
        SwitchAccount = 2,
        SwitchAccountTeam = 3,
        ForceLogout = 4,
        UpdateRefreshTokenFailed = 5,
        /// <summary>
        /// Not in the tree by number: the callers' names after UpdateRefreshTokenFailed.
        /// </summary>
        LogoutByUser,
        Request,

    }
}
