using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using solmetix.Common;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// The queue of a folder transfer, from the remote file manager (FileListCloud, fm given) or from
    /// this computer's disk (FileList, no fm): the chosen files and folders of the source folder,
    /// then, folder by folder, what each holds. A folder goes
    /// through NewFolderCreating (made at the destination), PathChanging (the source enters it and
    /// its list is asked for) and, when its content is done, Finished. Each GetReqTransferFile gives
    /// the next step; the file manager's responses move the queue on.
    /// </summary>
    public class TransFileList
    {
        private class Level
        {
            public string SrcSub;
            public string DestSub;
            public List<KeyValuePair<uint, FileListFileInfo>> Items;
            public int Next;
        }

        private readonly object _lock = new object();
        private readonly FileManager _fm;
        private readonly string _srcFolder;
        private readonly string _destFolder;
        private readonly char _destSlash;
        private readonly Stack<Level> _levels = new Stack<Level>();

        // state of the folder Items[Next] of the top level
        private FileTransferStatus _dirStatus = FileTransferStatus.None;
        private string _pendingSrcPath;
        private bool _filePending;

        public TransFileList(FileManager fm, string srcFolder, string destFolder, char destSlash, List<KeyValuePair<uint, FileListFileInfo>> list)
        {
            _fm = fm;
            _srcFolder = srcFolder ?? "";
            _destFolder = destFolder ?? "";
            _destSlash = destSlash;
            _levels.Push(new Level { SrcSub = "", DestSub = "", Items = new List<KeyValuePair<uint, FileListFileInfo>>(list) });
        }

        private char SrcSlash => _fm?.SlashChar ?? '\\';

        private static string Join(string a, char slash, string b)
        {
            return a.Length > 0 ? $"{a}{slash}{b}" : b;
        }

        /// <summary>
        /// The content of a folder is listed when the transfer reaches it, so nothing is to be loaded
        /// beforehand.
        /// </summary>
        public bool LoadSubList(bool recursive)
        {
            return true;
        }

        public bool GetReqTransferFile(ref string srcBaseFolder, ref string srcSubFolder,
            ref string destBaseFolder, ref string destSubFolder, ref FileListFileInfo fileInfo, ref uint fileIdx, ref FileTransferStatus trsStatus)
        {
            lock (_lock)
            {
                while (_levels.Count > 0)
                {
                    Level level = _levels.Peek();
                    if (level.Next >= level.Items.Count)
                    {
                        _levels.Pop();
                        if (_levels.Count == 0)
                            return false;
                        // back in the parent: its folder is done
                        level = _levels.Peek();
                        _dirStatus = FileTransferStatus.Finished;
                    }

                    var item = level.Items[level.Next];
                    srcBaseFolder = _srcFolder;
                    srcSubFolder = level.SrcSub;
                    destBaseFolder = _destFolder;
                    destSubFolder = level.DestSub;
                    fileInfo = item.Value;
                    fileIdx = item.Key;

                    if (!item.Value.IsDirectory())
                    {
                        level.Next++;
                        _filePending = true;
                        trsStatus = FileTransferStatus.Transferring;
                        return true;
                    }

                    if (_dirStatus == FileTransferStatus.None)
                        _dirStatus = FileTransferStatus.NewFolderCreating;
                    else if (_dirStatus == FileTransferStatus.PathChanging)
                        _pendingSrcPath = Join(Join(_srcFolder, SrcSlash, level.SrcSub), SrcSlash, item.Value.Label);
                    else if (_dirStatus == FileTransferStatus.Finished)
                    {
                        level.Next++;
                        _dirStatus = FileTransferStatus.None;
                    }
                    trsStatus = _dirStatus == FileTransferStatus.None ? FileTransferStatus.Finished : _dirStatus;
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Files and folders not yet handed out, over the levels listed so far.
        /// </summary>
        public bool GetTransListInfo(ref uint filesNeedTrans, ref uint dirNeedTrans)
        {
            lock (_lock)
            {
                filesNeedTrans = 0;
                dirNeedTrans = 0;
                foreach (Level level in _levels)
                {
                    for (int i = level.Next; i < level.Items.Count; i++)
                    {
                        if (level.Items[i].Value.IsDirectory())
                            dirNeedTrans++;
                        else
                            filesNeedTrans++;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// The destination folder was made: the source now enters it.
        /// </summary>
        public bool UpdateCreateNewFolder(FileManagerParamBase param)
        {
            lock (_lock)
            {
                if (_dirStatus != FileTransferStatus.NewFolderCreating)
                    return false;
                _dirStatus = FileTransferStatus.PathChanging;
                return true;
            }
        }

        /// <summary>
        /// The source entered the folder being transferred: its list is asked for (remote) or read
        /// from the disk (local).
        /// </summary>
        public bool ProcPathChg(FileManagerParamBase param, bool isSrcFolder)
        {
            lock (_lock)
            {
                if (!isSrcFolder || _dirStatus != FileTransferStatus.PathChanging || !(param is FileManagerParamPathChg pathChg)
                    || param.FuncResult != ERROR_RESULT.ERROR_SUCCESS || _pendingSrcPath == null)
                    return false;
                if (!string.Equals(pathChg.Path?.TrimEnd(SrcSlash), _pendingSrcPath.TrimEnd(SrcSlash), StringComparison.OrdinalIgnoreCase))
                    return false;
                _dirStatus = FileTransferStatus.ListRequesting;
            }
            if (_fm == null)
                return UpdateSubList(ListLocalFolder(_pendingSrcPath));
            int colon = _pendingSrcPath.IndexOf(':');
            return colon >= 0
                ? _fm.RequestList(_pendingSrcPath.Substring(0, colon + 1), _pendingSrcPath.Substring(colon + 1).TrimStart(SrcSlash))
                : _fm.RequestList(_pendingSrcPath, "");
        }

        private static FileManagerParamFiles ListLocalFolder(string path)
        {
            FileManagerParamFiles files = new FileManagerParamFiles(null);
            try
            {
                uint seq = 0;
                DirectoryInfo dir = new DirectoryInfo(path + "\\");
                foreach (FileSystemInfo item in dir.GetDirectories().Cast<FileSystemInfo>().Concat(dir.GetFiles()))
                {
                    files.FileList.Add(new FileManagerFile
                    {
                        Label = item.Name,
                        Seq = ++seq,
                        Attribute = (uint)item.Attributes,
                        Size = (item as FileInfo)?.Length ?? 0,
                        DateModified = Utilities.Time.FromDateTime(item.LastWriteTime),
                    });
                }
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                files.FuncResult = ERROR_RESULT.ERROR_FM_PATH;
            }
            return files;
        }

        /// <summary>
        /// The list of the folder being transferred arrived: its content becomes the next level.
        /// </summary>
        public bool UpdateSubList(FileManagerParamBase param)
        {
            lock (_lock)
            {
                if (_dirStatus != FileTransferStatus.ListRequesting || !(param is FileManagerParamFiles files)
                    || param.FuncResult != ERROR_RESULT.ERROR_SUCCESS)
                    return false;

                Level level = _levels.Peek();
                FileListFileInfo dir = level.Items[level.Next].Value;
                var items = new List<KeyValuePair<uint, FileListFileInfo>>();
                foreach (FileManagerFile file in files.FileList)
                {
                    if (file.Label == "." || file.Label == "..")
                        continue;
                    FileListFileInfo info = new FileListFileInfo(false);
                    info.Label = file.Label;
                    info.Attribute = file.Attribute;
                    info.IconIdx = file.IconIdx;
                    info.Seq = file.Seq;
                    info.ModifyTime = file.DateModified;
                    info.FileSize = file.Size;
                    items.Add(new KeyValuePair<uint, FileListFileInfo>(file.Seq, info));
                }
                _dirStatus = FileTransferStatus.None;
                _pendingSrcPath = null;
                _levels.Push(new Level
                {
                    SrcSub = Join(level.SrcSub, SrcSlash, dir.Label),
                    DestSub = Join(level.DestSub, _destSlash, dir.Label),
                    Items = items,
                });
                return true;
            }
        }

        /// <summary>
        /// A file handed out by GetReqTransferFile was transferred (or failed); true when one was
        /// waiting.
        /// </summary>
        public bool ProcFileTransferResp(FileManagerParamBase param)
        {
            lock (_lock)
            {
                if (!_filePending || param == null ||
                    (param.Type != FileManagerParamType.DOWNLOAD && param.Type != FileManagerParamType.UPLOAD))
                    return false;
                _filePending = false;
                return true;
            }
        }
    }
}
