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
        /// The other version's names for the user's own logout, the reason above that clears the
        /// password: aliases, no new values.
        /// </summary>
        LogoutByUser = EndSession,
        Request = EndSession,

    }
}
