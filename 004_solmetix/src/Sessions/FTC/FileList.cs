using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using solmetix.Utilities;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// The file list of this computer's disks (the local side of the file transfer view, beside
    /// FileListCloud for the remote side): drives, then the folders and files of the folder shown.
    /// </summary>
    public class FileList : FileListBase
    {
        public FileList(IntPtr hWnd)
            : base(hWnd)
        {
        }

        public override void UnInit()
        {
            TerminateTransferList();
        }

        /// <summary>
        /// An empty folder lists the drives; otherwise "..", the sub-folders, then the files.
        /// </summary>
        public override FlStatus LoadList(string folder)
        {
            if (string.IsNullOrEmpty(folder))
            {
                Reset(FInfoType.File | FInfoType.Dir);
                _currentRoot = "";
                ReloadDrive();
                _flStatus = FlStatus.Finished;
                return _flStatus;
            }

            string path = CorrectPath(folder);
            DirectoryInfo dir = new DirectoryInfo(path + SlashChar);
            if (!dir.Exists)
            {
                _flStatus = FlStatus.Error;
                return _flStatus;
            }

            _flStatus = FlStatus.Loading;
            Reset(FInfoType.File | FInfoType.Dir);
            int slash = path.IndexOf(SlashChar);
            _currentRoot = slash < 0 ? path : path.Substring(0, slash);
            _currentFolder = slash < 0 ? "" : path.Substring(slash + 1);

            AddParentFolder();
            uint seq = 0;
            try
            {
                foreach (DirectoryInfo sub in dir.GetDirectories().OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase))
                    AddInfo(NewInfo(sub, ++seq, 0), (byte)FInfoType.Dir);
                foreach (FileInfo file in dir.GetFiles().OrderBy(f => f.Name, StringComparer.OrdinalIgnoreCase))
                    AddInfo(NewInfo(file, ++seq, file.Length), (byte)FInfoType.File);
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                Log.CLogger.LOG_ERR(ModuleName, "list {0}: {1}", path, e.Message);
                _flStatus = FlStatus.Error;
                return _flStatus;
            }
            _flStatus = FlStatus.Finished;
            return _flStatus;
        }

        private FileListFileInfo NewInfo(FileSystemInfo item, uint seq, long size)
        {
            FileListFileInfo info = new FileListFileInfo(false);
            info.Label = item.Name;
            info.Seq = seq;
            info.Attribute = (uint)item.Attributes;
            info.FileSize = size;
            info.ModifyTime = Time.FromDateTime(item.LastWriteTime);
            info.IconIdx = _iconTable?.AddIcon(item.FullName, item.Attributes) ?? -1;
            return info;
        }

        public override uint ReloadDrive()
        {
            Reset(FInfoType.Drive);
            uint count = 0;
            foreach (DriveInfo drive in DriveInfo.GetDrives())
            {
                if (AddNewDrv(drive.Name.TrimEnd(SlashChar), null, (byte)drive.DriveType))
                    count++;
            }
            return count;
        }

        protected override List<FileListFileInfo> DefaultTypeRule(ref FInfoType type)
        {
            switch (type)
            {
                case FInfoType.Undefined:
                    if (_lstFile.Count > 0 || _lstDir.Count > 0)
                    {
                        type = FInfoType.File | FInfoType.Dir;
                        return _lstRawData;
                    }
                    type = FInfoType.Drive;
                    return _lstDrive;
                case FInfoType.Drive:
                    return _lstDrive;
                case FInfoType.Dir:
                    return _lstDir;
                case FInfoType.File:
                    return _lstFile;
                default:
                    return type == (FInfoType.File | FInfoType.Dir) ? _lstRawData : null;
            }
        }

        /// <summary>
        /// An upload of the chosen entries of the folder shown; the content of chosen folders is
        /// read from the disk when the transfer reaches them.
        /// </summary>
        protected override bool CreateTransferList(List<KeyValuePair<uint, FileListFileInfo>> list, string destFolder, char destSlash)
        {
            TerminateTransferList();
            if (list.Count == 0)
                return false;
            _transFileList = new TransFileList(null, CurrentPath.TrimEnd(SlashChar), destFolder, destSlash, list);
            return true;
        }

        /// <summary>
        /// "C:\a\b\c.txt" is root "C:", folder "a\b", label "c.txt".
        /// </summary>
        public override bool ParseFilePath(string fullPath, ref string root, ref string folder, ref string label)
        {
            string path = CorrectPath(fullPath);
            if (string.IsNullOrEmpty(path))
                return false;
            int first = path.IndexOf(SlashChar);
            int last = path.LastIndexOf(SlashChar);
            if (first < 0)
            {
                root = path;
                folder = "";
                label = "";
                return true;
            }
            root = path.Substring(0, first);
            folder = last > first ? path.Substring(first + 1, last - first - 1) : "";
            label = path.Substring(last + 1);
            return true;
        }

        public override bool CreateFolder(byte type, string newName, string path = null, Iris.PushInfo pushInfo = null, FileAttributes attributes = 0)
        {
            string dir = PackFilePath(CorrectPath(path ?? CurrentPath), newName);
            try
            {
                Directory.CreateDirectory(dir);
                if ((attributes & FileAttributes.Hidden) != 0)
                    File.SetAttributes(dir, File.GetAttributes(dir) | FileAttributes.Hidden);
                if (pushInfo != null)
                {
                    Directory.SetCreationTime(dir, FromFileTime(pushInfo.createDate));
                    Directory.SetLastWriteTime(dir, FromFileTime(pushInfo.modifyDate));
                    Directory.SetLastAccessTime(dir, FromFileTime(pushInfo.accessDate));
                }
                return true;
            }
            catch (Exception e)
            {
                Log.CLogger.LOG_ERR(ModuleName, "create folder {0}: {1}", dir, e.Message);
                return false;
            }
        }

        private static DateTime FromFileTime(Iris.FILETIME ft)
        {
            return DateTime.FromFileTime(((long)ft.SizeHigh << 32) | ft.SizeLow);
        }

        public override UInt16 RemoveFile(byte type, List<uint> lstIdx)
        {
            FInfoType listType = (FInfoType)type;
            List<FileListFileInfo> list = DefaultTypeRule(ref listType);
            string folder = CorrectPath(CurrentPath);
            string[] paths = lstIdx.Where(i => list != null && i < list.Count && !list[(int)i].IsSystem)
                                   .Select(i => PackFilePath(folder, list[(int)i].Label)).ToArray();
            if (paths.Length == 0)
                return unchecked((UInt16)Common.ERROR_RESULT.ERROR_FM_PATH);
            return DoFileOperation((uint)Shell32.FileFunc.FO_DELETE, paths, null);
        }

        public override bool RenameFile(byte type, uint idx, string newName)
        {
            FInfoType listType = (FInfoType)type;
            List<FileListFileInfo> list = DefaultTypeRule(ref listType);
            if (list == null || idx >= list.Count || string.IsNullOrEmpty(newName))
                return false;
            string folder = CorrectPath(CurrentPath);
            return DoFileOperation((uint)Shell32.FileFunc.FO_RENAME, PackFilePath(folder, list[(int)idx].Label), PackFilePath(folder, newName)) == 0;
        }

        /// <summary>
        /// The path without surrounding blanks and trailing separators.
        /// </summary>
        public override string CorrectPath(string path)
        {
            return (path ?? "").Trim().TrimEnd(SlashChar);
        }
    }
}
