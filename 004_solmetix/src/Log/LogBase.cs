namespace solmetix.Log
{
    /// <summary>
    /// ModuleName is the name a log source is tagged with.
    /// </summary>
    public interface ILogSource
    {
        string ModuleName { get; }
    }

    /// <summary>
    /// Values are explicit, so the logger kind can be chosen by number and reordering does not
    /// change it.
    /// </summary>
    public enum LOG_TYPE
    {
        /* logger would send the logs to IPC via shared memory to log viewer */
        IPC_LOGGER = 0,
        FILE_LOGGER = 1,
        SOCKET_LOGGER = 2,
        BK_SOCKET_LOGGER = 3
    };

    /// <summary>
    /// Values are explicit and not ordered by severity: Error is 0, Debug is 3.
    /// </summary>
    public enum LogCategory //only Error, debug will log file
    {
        Error = 0,
        Info = 1,
        Warning = 2,
        Debug = 3,
        SIT = 4,
        DebugAV = 5,
        Sys   = 6,
        KBD   = 7,
        /// <summary>
        /// Used to carry video decoding information such as fps and rtt.
        /// </summary>
        VInfo = 8,    //传递视频解码信息: fps, rtt
    }
}
