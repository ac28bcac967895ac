using System;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// One row of a file list (FileListBase): a file, a folder or, as a system object that is not
    /// transferred, the parent entry "..".
    /// </summary>
    public class FileListFileInfo
    {
        public String Label;
        public String TypeName = "";
        public UInt32 Attribute;
        public Int32 IconIdx = -1;
        public Int64 FileSize;
        public UInt32 Seq;
        public System.Runtime.InteropServices.ComTypes.FILETIME ModifyTime;

        // index in the raw list, in its category (drive, folder or file) and the size of the
        // categories before it
        public Int32 RawIdx = -1;
        public Int32 CateIdx = -1;
        public Int32 CateSize;

        public bool IsSystem { get; }

        public FileListFileInfo(bool isSystem)
        {
            IsSystem = isSystem;
        }

        public bool IsDirectory()
        {
            return (Attribute & 0x10) != 0;
        }
    }

    /// <summary>
    /// A drive row of a file list.
    /// </summary>
    public class FileListDriveInfo : FileListFileInfo
    {
        public String DrivePath;
        public Byte DriveType;

        public FileListDriveInfo() : base(true)
        {
        }
    }
}
