using System;
using System.Collections.Generic;
using System.Drawing;
using solmetix.Common;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Result of one file manager request, handed to FileManager.OnFMCallback. Type tells which of the
    /// FileManagerParam* kinds it is.
    /// </summary>
    public class FileManagerParamBase
    {
        public FileManagerParamType Type { get; }
        public ERROR_RESULT FuncResult { get; set; } = ERROR_RESULT.ERROR_SUCCESS;
        public Object Owner { get; }

        protected FileManagerParamBase(FileManagerParamType type, Object owner)
        {
            Type = type;
            Owner = owner;
        }
    }

    public class FileManagerParamShares : FileManagerParamBase
    {
        public List<FileManagerShare> ShareList { get; } = new List<FileManagerShare>();
        public FileManagerParamShares(Object owner) : base(FileManagerParamType.SHARES, owner) { }
    }

    public class FileManagerParamFiles : FileManagerParamBase
    {
        public String ShareFolder { get; set; } = "";
        public String FolderPath { get; set; } = "";
        public List<FileManagerFile> FileList { get; } = new List<FileManagerFile>();
        public FileManagerParamFiles(Object owner) : base(FileManagerParamType.FILES, owner) { }
    }

    public class FileManagerParamSearch : FileManagerParamBase
    {
        public String Key { get; set; } = "";
        public List<FileManagerFileSearch> FileList { get; } = new List<FileManagerFileSearch>();
        public FileManagerParamSearch(Object owner) : base(FileManagerParamType.SEARCH, owner) { }
    }

    public class FileManagerParamIcon : FileManagerParamBase
    {
        public List<KeyValuePair<int, Bitmap>> Icon { get; } = new List<KeyValuePair<int, Bitmap>>();
        public FileManagerParamIcon(Object owner) : base(FileManagerParamType.ICON, owner) { }
    }

    public class FileManagerParamDownload : FileManagerParamBase
    {
        public String SrcPath { get; set; }
        public String DestPath { get; set; }
        public String FilePath { get; set; }
        public FileManagerParamDownload(Object owner) : base(FileManagerParamType.DOWNLOAD, owner) { }
    }

    public class FileManagerParamUpload : FileManagerParamBase
    {
        public String SourcePath { get; set; }
        public FileManagerParamUpload(Object owner) : base(FileManagerParamType.UPLOAD, owner) { }
    }

    public class FileManagerParamPathChg : FileManagerParamBase
    {
        public String Path { get; set; }
        public FileManagerParamPathChg(Object owner) : base(FileManagerParamType.PATHCHG, owner) { }
    }

    public class FileManagerParamNewFolder : FileManagerParamBase
    {
        public String ShareFolder { get; set; }
        public String FilePath { get; set; }
        public FileManagerParamNewFolder(Object owner) : base(FileManagerParamType.NEWFOLDER, owner) { }
    }

    public class FileManagerParamDeleteFile : FileManagerParamBase
    {
        public FileManagerParamDeleteFile(Object owner) : base(FileManagerParamType.DELETE_FILE, owner) { }
    }

    public class FileManagerParamRenameFile : FileManagerParamBase
    {
        public FileManagerParamRenameFile(Object owner) : base(FileManagerParamType.RENAME, owner) { }
    }

    /// <summary>
    /// A share or drive of the remote side (FileManagerParamShares).
    /// </summary>
    public class FileManagerShare
    {
        public Byte Type;
        public UInt32 ID;
        public UInt32 IconIdx;
        public String Label;
        public String LinkPath;
    }

    /// <summary>
    /// A file or folder of a remote listing (FileManagerParamFiles).
    /// </summary>
    public class FileManagerFile
    {
        public String Label;
        public UInt32 Seq;
        public UInt32 Attribute;
        public Int32 IconIdx;
        public Int64 Size;
        public System.Runtime.InteropServices.ComTypes.FILETIME DateModified;
    }

    /// <summary>
    /// A search hit, with the absolute path of the file found.
    /// </summary>
    public class FileManagerFileSearch : FileManagerFile
    {
        public String AbsPath;
    }
}
