using System;
using System.Collections.Generic;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// Lists the drives, shares and folders of the remote device through a FileManager. Every
    /// request needs that manager set by Init; until then LoadList does nothing and several members
    /// throw.
    /// </summary>
    public class FileListCloud : FileListBase
    {
        public const int ADD_DRVICE_THREAD_TIMEOUT = 5000;

        protected FileManager _cloudFM;
        protected List<FileListFileInfo> _lstSearch = new List<FileListFileInfo>();
        protected int _lstSearchIndex = -1;

        public FileListCloud(nint hWnd)
            : base(hWnd)
        {
            _cloudFM = null;
        }

        public override string ModuleName
        {
            get
            {
                return this.GetType().Name;
            }
        }

        /// <summary>
        /// Falls back to a backslash until a manager is attached, so path handling works before
        /// Init.
        /// </summary>
        public override char SlashChar
        {
            get
            {
                char slashChar;
                if (_cloudFM == null)
                {
                    slashChar = '\\';
                }
                else
                {
                    FileManager manager = _cloudFM;
                    slashChar = manager.SlashChar;
                }
                return slashChar;
            }
        }

        public virtual void Init(IconTable iconTbl, FileManager cloudFM)
        {
            base.Init(iconTbl);
            _cloudFM = cloudFM;
        }

        public override void UnInit()
        {
        }

        /// <summary>
        /// Empty folder means "show the share list"; anything else splits the path into
        /// _currentRoot and _currentFolder and requests that listing. Only the folder branch sets
        /// the status to Running.
        /// </summary>
        public override FlStatus LoadList(string folder)
        {
            FlStatus flStatus = FlStatus.None;
            if (_cloudFM != null)
            {
                int rootLen;
                if (string.IsNullOrEmpty(folder))
                {
                    Reset(FInfoType.Undefined);
                    _cloudFM.RequestShares();
                    _currentRoot = "";
                    _currentFolder = "";
                }
                else
                {
                    Reset(FInfoType.File | FInfoType.Dir);
                    string path = folder;
                    // Strips trailing separators, but keeps the input when the path is nothing but
                    // separators (for example "/"), so the root itself stays addressable.
                    path = path.TrimEnd(_cloudFM.SlashChar);
                    if (path.Length == 0)
                    {
                        path = folder;
                    }
                    // On iOS the root is the parent path with its trailing slash, and the folder
                    // is the last element. Example: "/a/b" gives root "/a/" and folder "b".
                    if (_cloudFM.IsIOS)
                    {
                        string parentPath = path;
                        TrimPath(ref parentPath, 1);
                        if (parentPath != "")
                        {
                            if (parentPath.StartsWith(string.Format("{0}", _cloudFM.SlashChar)))
                            {
                                _currentRoot = parentPath;
                                _currentFolder = path.Substring(parentPath.Length);
                            }
                            else
                            {
                                if (parentPath.StartsWith(".."))
                                {
                                    parentPath = parentPath.TrimStart('.');
                                }
                                _currentRoot = string.Format("{0}", _cloudFM.SlashChar);
                                _currentFolder = "";
                            }
                        }
                        else
                        {
                            _currentRoot = string.Format("{0}", _cloudFM.SlashChar);
                            _currentFolder = "";
                        }
                    }
                    else if (_currentRoot == "" || path.IndexOf(_currentRoot) == -1)
                    {
                        _currentRoot = path;
                        _currentFolder = "";
                    }
                    else
                    {
                        // Under a bare-separator root the folder starts right after it; otherwise
                        // one more character is skipped for the separator after the root. Example:
                        // root "C:", path "C:\x\y" gives rootLen 3 and folder "x\y".
                        bool isRoot = _currentRoot == string.Format("{0}", _cloudFM.SlashChar);
                        if (!path.StartsWith(_currentRoot))
                        {
                            _currentRoot = path.Substring(0, _currentRoot.Length);
                        }
                        rootLen = _currentRoot.Length;
                        if (!isRoot)
                        {
                            rootLen++;
                        }
                        // Measured against the untrimmed folder, so a path equal to the root gives
                        // an empty folder.
                        if (rootLen < folder.Length)
                        {
                            _currentFolder = folder.Substring(rootLen).TrimEnd(_cloudFM.SlashChar);
                        }
                        else
                        {
                            _currentFolder = "";
                        }
                    }
                    _cloudFM.RequestList(_currentRoot, _currentFolder);
                    FileListCloud fileListCloud = this;
                    FlStatus flStatus2 = FlStatus.Running;
                    FlStatus flStatus3 = flStatus2;
                    fileListCloud._flStatus = flStatus2;
                    flStatus = flStatus3;
                }
            }
            return flStatus;
        }

        /// <summary>
        /// Rebuilds the drive list from a SHARES reply. A non-zero type becomes a drive letter
        /// built from the ID (for example "C:"); type 0 uses the share's link path.
        /// </summary>
        public virtual bool ProcSharesResponse(FileManagerParamBase param)
        {
            if (param == null || param.Type != FileManagerParamType.SHARES)
            {
                return false;
            }
            FileManagerParamShares shares = param as FileManagerParamShares;
            if (shares == null)
            {
                return false;
            }
            string path = "";
            foreach (FileManagerShare item in shares.ShareList)
            {
                if (item.Type != 0)
                {
                    path = string.Format("{0}:", (char)item.ID);
                }
                else
                {
                    path = string.Format("{0}", item.LinkPath);
                }
                AddNewDrv(path, item.Label, item.Type, item.IconIdx);
            }
            _flStatus = FlStatus.Finished;
            return true;
        }

        /// <summary>
        /// Fills the file list from a FILES reply. _currentFolder is saved around Reset because
        /// Reset clears it.
        /// </summary>
        public virtual bool ProcFilesResponse(FileManagerParamBase param)
        {
            uint fileCount;
            if (param == null || param.Type != FileManagerParamType.FILES)
            {
                return false;
            }
            FileManagerParamFiles files = param as FileManagerParamFiles;
            if (files == null)
            {
                return false;
            }
            string curFolder = _currentFolder;
            Reset(FInfoType.File | FInfoType.Dir);
            _currentFolder = curFolder;
            // ".." always comes first, so directory insertion starts at index 1.
            AddParentFolder();
            char slashChar = _cloudFM.SlashChar;
            string lstRoot;
            if (_currentRoot.Length > 0)
            {
                lstRoot = string.Format("{0}{1}{2}", _currentRoot, slashChar, _currentFolder);
            }
            else
            {
                lstRoot = _currentFolder;
            }
            lstRoot = lstRoot.TrimEnd(slashChar);
            string paramRoot;
            if (files.ShareFolder.Length > 0)
            {
                paramRoot = string.Format("{0}{1}{2}", files.ShareFolder, slashChar, files.FolderPath);
            }
            else
            {
                paramRoot = files.FolderPath;
            }
            paramRoot = paramRoot.TrimEnd(slashChar);
            // The entries are added only when the reply's path matches the listing that is
            // currently shown. A reply for another folder leaves just "..", but the status still
            // becomes Finished.
            if (Shell32.ComparePath(lstRoot, paramRoot, true) >= 0)
            {
                fileCount = 1u;
                foreach (FileManagerFile file in files.FileList)
                {
                    fileCount = (uint)AddNew(file, (int)fileCount, (byte)FInfoType.File);
                }
            }
            _flStatus = FlStatus.Finished;
            return true;
        }

        /// <summary>
        /// Replaces any earlier search results. A reply with an empty key leaves only "..", and
        /// this method never changes the status.
        /// </summary>
        public virtual bool ProcSearchResponse(FileManagerParamBase param)
        {
            if (param == null || param.Type != FileManagerParamType.SEARCH)
            {
                return false;
            }
            FileManagerParamSearch search = param as FileManagerParamSearch;
            if (search == null)
            {
                return false;
            }
            Reset(FInfoType.Search);
            AddParentFolder((byte)FInfoType.Search);
            if (!string.IsNullOrEmpty(search.Key))
            {
                uint fileCount = 1u;
                foreach (FileManagerFileSearch file in search.FileList)
                {
                    fileCount = (uint)AddNew(file, (int)fileCount, (byte)FInfoType.Search);
                }
            }
            return true;
        }

        /// <summary>
        /// Adds one entry and returns the index where the next directory will be inserted. With
        /// CloudDirSort on, directories are kept at the front in arrival order, and the index moves
        /// up only when a directory is added.
        /// </summary>
        protected virtual int AddNew(FileManagerFile paramFile, int nDirEndIdx, byte type = (byte)FInfoType.File)
        {
            lock (_lockObj)
            {
                int curDirEndIdx = nDirEndIdx;
                FileListFileInfo info = new FileListFileInfo(false);
                info.Seq = paramFile.Seq;
                info.Label = paramFile.Label;
                info.Attribute = paramFile.Attribute;
                info.TypeName = GetTypeName(info.Label, info.Attribute);
                info.ModifyTime = paramFile.DateModified;
                info.FileSize = paramFile.Size;
                info.IconIdx = (int)paramFile.IconIdx;
                if (info.IconIdx < 0)
                {
                    _iconTable.AddIcon(paramFile.Label, (System.IO.FileAttributes)info.Attribute);
                }
                // Attribute bit 0x10 is the directory flag, the same value as
                // FileAttributes.Directory.
                if (_cloudFM.CloudDirSort && (info.Attribute & 0x10) != 0)
                {
                    if (type == (byte)FInfoType.Search)
                    {
                        _lstSearch.Insert(curDirEndIdx, info);
                    }
                    else
                    {
                        AddInfo(info, (info.Attribute & 0x10) != 0 ? (byte)FInfoType.Dir : (byte)FInfoType.File);
                    }
                    curDirEndIdx++;
                }
                else if (type == (byte)FInfoType.Search)
                {
                    _lstSearch.Add(info);
                }
                else
                {
                    AddInfo(info, (info.Attribute & 0x10) != 0 ? (byte)FInfoType.Dir : (byte)FInfoType.File);
                }
                return curDirEndIdx;
            }
        }

        /// <summary>
        /// Splits at the first separator into root, then at the last one into folder and label. A
        /// trailing separator makes the rest a folder with an empty label. No separator, or a
        /// leading one, puts the whole path in label. Always returns false.
        /// </summary>
        public override bool ParseFilePath(string fullPath, ref string root, ref string folder, ref string label)
        {
            if (string.IsNullOrEmpty(fullPath))
            {
                return false;
            }
            bool result = false;
            char slashChar = _cloudFM.SlashChar;
            root = folder = label = "";
            int sepIdx = fullPath.IndexOf(slashChar);
            if (sepIdx > 0)
            {
                root = fullPath.Substring(0, sepIdx);
                label = fullPath.Substring(sepIdx + 1);
                // label is never empty here, because a trailing separator is handled by its own
                // branch.
                if (label[label.Length - 1] == slashChar)
                {
                    folder = label;
                    folder = folder.TrimEnd(slashChar);
                    label = "";
                }
                else
                {
                    sepIdx = label.LastIndexOf(slashChar);
                    if (sepIdx > 0)
                    {
                        folder = label.Substring(0, sepIdx);
                        label = label.Substring(sepIdx + 1);
                    }
                }
            }
            else
            {
                label = fullPath;
            }
            return result;
        }

        /// <summary>
        /// Returns 0 when the delete was sent, 1 when the command failed, 2 with no manager, and 3
        /// when no current path exists (for example at the share list).
        /// </summary>
        public override ushort RemoveFile(byte type, List<uint> lstIdx)
        {
            if (_cloudFM == null)
            {
                return 2;
            }
            char slashChar = _cloudFM.SlashChar;
            string curPath = string.Format("{0}{1}{2}", _currentRoot, slashChar, _currentFolder).TrimEnd(slashChar);
            if (curPath.Length > 0)
            {
                List<uint> lstSeq = new List<uint>();
                foreach (uint item2 in lstIdx)
                {
                    lstSeq.Add(GetFileSeq(item2, 0));
                }
                return (ushort)((!_cloudFM.Cmd_DeleteFiles(curPath, lstSeq)) ? 1 : 0);
            }
            return 3;
        }

        /// <summary>
        /// Returns false in every case, even when the rename command was sent.
        /// </summary>
        public override bool RenameFile(byte type, uint idx, string newName)
        {
            if (_cloudFM == null)
            {
                return false;
            }
            char slashChar = _cloudFM.SlashChar;
            string curPath = string.Format("{0}{1}{2}", _currentRoot, slashChar, _currentFolder).TrimEnd(slashChar);
            if (curPath.Length > 0)
            {
                uint seq = GetFileSeq(idx, 0);
                _cloudFM.Cmd_RenameFile(curPath, seq, newName);
            }
            return false;
        }

        /// <summary>
        /// Collapses repeated separators. On Windows it keeps one leading doubled separator so UNC
        /// paths ("\\\\server\\share") stay intact. Example: "C:\\\\a\\\\\\b" becomes "C:\\a\\b".
        /// </summary>
        public override string CorrectPath(string path)
        {
            if (path.Length <= 0)
            {
                return "";
            }
            string slashChar = string.Format("{0}", _cloudFM.SlashChar);
            string slashString = slashChar ?? "";
            string twoSlash = slashChar + slashChar;
            if (slashChar == "\\")
            {
                path = path.Replace("\\", slashString);
                bool unc = path.Length > 1 && path.Substring(0, 2) == twoSlash;
                while (true)
                {
                    string correctedPath = path.Replace(twoSlash, slashString);
                    if (correctedPath == path)
                    {
                        break;
                    }
                    path = correctedPath;
                }
                if (unc)
                {
                    path = slashString + path;
                }
                return path;
            }
            while (true)
            {
                string correctedPath = path.Replace(twoSlash, slashString);
                if (correctedPath == path)
                {
                    break;
                }
                path = correctedPath;
            }
            return path;
        }

        /// <summary>
        /// An explicit path overrides the current location. An empty path sends nothing and returns
        /// false.
        /// </summary>
        public override bool CreateFolder(byte type, string newName, string path = null, Iris.PushInfo pushInfo = null, System.IO.FileAttributes attributes = (System.IO.FileAttributes)0)
        {
            if (_cloudFM == null)
            {
                return false;
            }
            string curPath;
            if (path != null)
            {
                curPath = path;
            }
            else
            {
                char slashChar = _cloudFM.SlashChar;
                curPath = string.Format("{0}{1}{2}", _currentRoot, slashChar, _currentFolder).TrimEnd(slashChar);
            }
            return curPath.Length > 0 && _cloudFM.Cmd_NewFolder(curPath, newName, pushInfo, attributes);
        }

        /// <summary>
        /// Undefined clears all three groups: files/dirs, drives and search.
        /// </summary>
        protected override void Reset(FInfoType type = FInfoType.Undefined)
        {
            if (type == FInfoType.Undefined)
            {
                Reset(FInfoType.File | FInfoType.Dir);
                Reset(FInfoType.Drive);
                Reset(FInfoType.Search);
                return;
            }
            lock (_lockObj)
            {
                if ((type & FInfoType.Drive) != 0)
                {
                    _currentRoot = "";
                    _lstDrive.Clear();
                }
                if ((type & (FInfoType.File | FInfoType.Dir)) != 0)
                {
                    _currentFolder = "";
                    _lstDir.Clear();
                    _lstFile.Clear();
                    _lstRawData.Clear();
                }
                if ((type & FInfoType.Search) != 0)
                {
                    _lstSearch.Clear();
                }
            }
        }

        /// <summary>
        /// Undefined picks the view that has data, in this priority: search results, then the
        /// folder listing, then drives. The caller's type is updated to match the list returned.
        /// </summary>
        protected override List<FileListFileInfo> DefaultTypeRule(ref FInfoType type)
        {
            switch (type)
            {
                case FInfoType.Undefined:
                    if (_lstSearch.Count > 0)
                    {
                        type = FInfoType.Search;
                        return _lstSearch;
                    }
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
                case FInfoType.Search:
                    return _lstSearch;
                default:
                    if (type != (FInfoType.File | FInfoType.Dir))
                    {
                        return null;
                    }
                    return _lstRawData;
            }
        }

        /// <summary>
        /// In file mode the ".." entry goes into _lstFile and is also added as a directory through
        /// AddInfo.
        /// </summary>
        public override bool AddParentFolder(byte type = 0)
        {
            FileListFileInfo info = new FileListFileInfo(false);
            info.Label = "..";
            info.Attribute = 16u;
            info.IconIdx = _cloudFM.ParentIconIdx;
            lock (_lockObj)
            {
                if (type == (byte)FInfoType.Search)
                {
                    _lstSearch.Add(info);
                }
                else
                {
                    _lstFile.Add(info);
                    AddInfo(info, (byte)FInfoType.Dir);
                }
            }
            return true;
        }

        /// <summary>
        /// Only requests the shares; drives arrive later through ProcSharesResponse, so the count
        /// returned is always 0.
        /// </summary>
        public override uint ReloadDrive()
        {
            uint nDrvCnt = 0u;
            Reset(FInfoType.Drive);
            _cloudFM.RequestShares();
            return nDrvCnt;
        }

        /// <summary>
        /// Returns the full remote path of an entry. With onlyFolder set, non-directories return
        /// "". ".." resolves to the parent, or to "" at a share's root.
        /// </summary>
        public override string GetFilePath(byte type, uint idx, ref string root, ref string folder, ref string label, bool? onlyFolder = false)
        {
            string path = "";
            lock (_lockObj)
            {
                FInfoType infoType = (FInfoType)type;
                List<FileListFileInfo> lstInfo = DefaultTypeRule(ref infoType);
                if (lstInfo != null)
                {
                    int cnt = lstInfo.Count;
                    if (cnt > 0 && idx < cnt)
                    {
                        if (!onlyFolder.GetValueOrDefault() || (lstInfo[(int)idx].Attribute & 0x10) != 0)
                        {
                            if (type == (byte)FInfoType.Drive)
                            {
                                FileListDriveInfo info = lstInfo[(int)idx] as FileListDriveInfo;
                                if (info != null)
                                {
                                    path = info.DrivePath;
                                    if (root != null)
                                    {
                                        root = path;
                                        return path;
                                    }
                                }
                            }
                            else
                            {
                                if (root != null)
                                {
                                    root = _currentRoot;
                                }
                                if (folder != null)
                                {
                                    folder = _currentFolder;
                                }
                                if (label != null)
                                {
                                    label = lstInfo[(int)idx].Label;
                                }
                                char slash = _cloudFM.SlashChar;
                                if (lstInfo[(int)idx].Label == "..")
                                {
                                    if (string.IsNullOrEmpty(_currentFolder))
                                    {
                                        path = "";
                                        return path;
                                    }
                                    path = string.Format("{0}{1}{2}", _currentRoot, slash, _currentFolder);
                                    TrimPath(ref path, 1);
                                }
                                else
                                {
                                    string tmpPath = string.Format("{0}{1}", _currentFolder, slash);
                                    path = string.Format("{0}{1}{2}{3}", _currentRoot, slash, string.IsNullOrEmpty(_currentFolder) ? "" : tmpPath, lstInfo[(int)idx].Label);
                                }
                            }
                        }
                    }
                }
                return path;
            }
        }

        /// <summary>
        /// Removes `level` trailing path elements. On iOS the result always ends with a separator.
        /// Example: "/a/b/c" with level 1 gives "/a/b/".
        /// </summary>
        public override void TrimPath(ref string path, int level)
        {
            if (string.IsNullOrEmpty(path))
            {
                return;
            }
            char slash = _cloudFM.SlashChar;
            path = path.TrimEnd(slash);
            int nPos = -1;
            for (int i = 0; i < level; i++)
            {
                nPos = path.LastIndexOf(slash);
                if (nPos >= 0)
                {
                    path = path.Substring(0, nPos);
                }
            }
            if (_cloudFM.IsIOS)
            {
                path = string.Concat(path, _cloudFM.SlashChar.ToString());
            }
        }

        /// <summary>
        /// Discards any earlier transfer list before building a new one from the current folder.
        /// </summary>
        protected override bool CreateTransferList(List<KeyValuePair<uint, FileListFileInfo>> list, string destFolder, char destSlash)
        {
            TerminateTransferList();
            if (list.Count > 0)
            {
                string srcFolder;
                if (_currentRoot.Length > 0)
                {
                    srcFolder = string.Format("{0}{1}{2}", _currentRoot, _cloudFM.SlashChar, _currentFolder);
                }
                else
                {
                    srcFolder = _currentFolder;
                }
                _transFileList = new TransFileList(_cloudFM, srcFolder, destFolder, destSlash, list);
                return true;
            }
            CLogger.LOG_ERR(ModuleName, "Empty file list..", Array.Empty<object>());
            return false;
        }
    }
}
