/*
 * Enums for file-manager requests, transfer and list status, file-operation results, and the
 * [Flags] kind of a file-info entry.
 */
using System;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Numbered from 0 in order: UPLOAD is 9, ICON 10, PATHCHG 11 and MAX 12.
    /// </summary>
    public enum FileManagerParamType
    {
        SHARES = 0,
        FILES,
        DOWNLOAD,
        OPEN_FILE,
        DELETE_FILE,
        RENAME,
        NEWFOLDER,
        SEARCH,
        THUMBNAIL,
        UPLOAD,

        // for FTC Lib Only
        ICON,

        PATHCHG,

        MAX,
    }

    public enum FileTransferStatus
    {
        /// <summary>
        /// Abort is -1 and None is 0, so the later states count up from 1.
        /// </summary>
        Abort = -1,
        None = 0,
        ListRequesting,
        ListLoaded,
        NewFolderCreating,
        NewFolderCreated,
        PathChanging,
        PathChanged,
        Transferring,
        Finished,
        BaseFolder
    }

    public enum FlStatus
    {
        NotReady = -3,
        Error = -2,
        Abort = -1,
        None = 0,
        Loading,
        Finished,
        // The other version's name for a list request in progress.
        Running = Loading,
    }

    public enum FileOpError
    {
        Success = 0,
        Failed,
        NullObject,       // Null object
        Parameter,        // Parameter Check Error
        Inused,
    }


    // FTC Define ============
    // JSON define
    [Flags]
    public enum FInfoType
    {
        Undefined = 0,

        Drive = 0x01,
        File = 0x02,
        Dir = 0x04,
        Folder = Dir,

        Search = 0x08,

        /// <summary>
        /// Raw is 0, like Undefined, so HasFlag(Raw) is true for every value and Raw can't be
        /// tested as a bit. Folder equals Dir (0x04).
        /// </summary>
        Raw = 0x00,
    }
    // ======================
}
