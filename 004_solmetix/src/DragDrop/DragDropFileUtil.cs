/*
 * Turns local file paths into DropFileInfo records and packs them into the JSON messages used for
 * drag, drop, clipboard copy and file-list exchanges. ReadFileData and PackFileList walk the file
 * system, filling in names relative to a dropped root along with times, sizes and attribute flags.
 * The parse methods go the other way, turning a received DragDataInfo into DropFileInfo lists.
 * ParseVirtualFileListRequest ties both directions together: it expands the requested paths with
 * PackFileList, then serialises the result with PackJsonInfo as a fileListResponse. All public
 * methods are static, and failures are logged and returned as false rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json.Nodes;
using System.Runtime.InteropServices;
using solmetix.Utilities;

namespace solmetix.DragDrop
{
    public class DragDropFileUtil
    {
        public const string ModuleName = "DDFileUtil";
        /// <summary>
        /// One file or folder entry. FileName can be a relative path such as "docs\\a.txt", while
        /// FileFullPath is the local source path, or empty for folders listed by PackFileList.
        /// </summary>
        public struct DropFileInfo
        {
            public System.Runtime.InteropServices.ComTypes.FILETIME CreationTime;
            public System.Runtime.InteropServices.ComTypes.FILETIME LastAccessTime;
            public System.Runtime.InteropServices.ComTypes.FILETIME LastWriteTime;
            public UInt64 FileSize;
            public string FileName;
            public string FileFullPath;
            public bool IsFolder;
            public bool IsReadOnly;
            public bool IsSystemFile;
            public bool IsHiddenFile;
            /// <summary>
            /// Zeroes every time field and flag, and sets both strings to "" rather than null.
            /// </summary>
            public void Reset()
            {
                CreationTime.dwHighDateTime = CreationTime.dwLowDateTime = 0;
                LastAccessTime.dwHighDateTime = LastAccessTime.dwLowDateTime = 0;
                LastWriteTime.dwHighDateTime = LastWriteTime.dwLowDateTime = 0;
                FileSize = 0;
                FileName = "";
                FileFullPath = "";
                IsFolder = IsReadOnly = IsSystemFile = IsHiddenFile = false;
            }

            /// <summary>
            /// Copies every field. Because the type is a struct, later edits to the copy, such as
            /// prefixing FileName, leave the source entry unchanged.
            /// </summary>
            public void CopyFrom(DropFileInfo dfi)
            {
                this.CreationTime = dfi.CreationTime;
                this.LastAccessTime = dfi.LastAccessTime;
                this.LastWriteTime = dfi.LastWriteTime;
                this.FileSize = dfi.FileSize;
                this.FileName = dfi.FileName;
                this.FileFullPath = dfi.FileFullPath;
                this.IsFolder = dfi.IsFolder;
                this.IsReadOnly = dfi.IsReadOnly;
                this.IsSystemFile = dfi.IsSystemFile;
                this.IsHiddenFile = dfi.IsHiddenFile;
            }
        }
        private object _lockAccessDraggingInfo = new object();

        public DragDropFileUtil()
        {
        }

        /// <summary>
        /// Builds {"request", optional "ID", optional "files"}. The "files" key is left out when
        /// files is null or empty. Each file always carries fileName, a path key and isFolder as
        /// "1" or "0".
        /// </summary>
        public static string PackJsonInfo(string requestType, string objectID, ICollection<DropFileInfo> files)
        {
            JsonObject jsonRoot = new JsonObject
            {
                ["request"] = requestType,
            };
            if (!string.IsNullOrEmpty(objectID))
            {
                // The ID is written only for the two file-list request types, and only when it is
                // non-empty.
                if (requestType == "fileListResponse" || requestType == "fileListRequest")
                { jsonRoot["ID"] = objectID; }
            }

            if (files != null && files.Count > 0)
            {
                JsonArray jsonFiles = new JsonArray();
                foreach (DropFileInfo dropfileInfo in files)
                {
                    DropFileInfo info = dropfileInfo;
                    JsonObject jsonFile = new JsonObject
                    {
                        ["fileName"] = info.FileName
                    };
                    // The same FileFullPath goes under "copyPath" for clipboard updates and under
                    // "dragPath" for every other request.
                    if (requestType == "updateClipboard")
                    {
                        jsonFile.Add("copyPath", info.FileFullPath);
                    }
                    else
                    {
                        jsonFile.Add("dragPath", info.FileFullPath);
                    }
                    jsonFile.Add("isFolder", info.IsFolder ? "1" : "0");
                    //fileDragEnter added the file infomation!
                    if (requestType != "fileDragEnter" && requestType != "fileListRequest")
                    {
                        jsonFile["fileSize"] = info.FileSize.ToString();
                        // Joins the two 32-bit FILETIME halves into one 64-bit count written as
                        // decimal text. For example, high 1 and low 5 give 4294967296 + 5 =
                        // 4294967301. The (uint) cast keeps a negative low half from
                        // sign-extending, so low -1 adds 4294967295.
                        UInt64 uTime = ((UInt64)info.CreationTime.dwHighDateTime << 32) + (UInt64)(uint)info.CreationTime.dwLowDateTime;
                        jsonFile["createDate"] = uTime.ToString();
                        uTime = ((UInt64)info.LastAccessTime.dwHighDateTime << 32) + (UInt64)(uint)info.LastAccessTime.dwLowDateTime;
                        jsonFile["accessDate"] = uTime.ToString();
                        uTime = ((UInt64)info.LastWriteTime.dwHighDateTime << 32) + (UInt64)(uint)info.LastWriteTime.dwLowDateTime;
                        jsonFile["modifyDate"] = uTime.ToString();
                        // The attributes are wrapped in a one-element array under "windowsAttr",
                        // with each flag as "1" or "0".
                        JsonObject jsonAttr = new JsonObject { ["isHidden"] = info.IsHiddenFile ? "1" : "0", ["isSystem"] = info.IsSystemFile ? "1" : "0", ["isReadonly"] = info.IsReadOnly ? "1" : "0" };
                        var jsonAttrs = new JsonArray();
                        jsonAttrs.Add(jsonAttr);
                        jsonFile["windowsAttr"] = jsonAttrs;
                    }
                    jsonFiles.Add(jsonFile);
                }
                jsonRoot["files"] = jsonFiles;
            }

            return jsonRoot.ToJsonString();
        }

        /// <summary>
        /// Returns false only for a null or empty array. Otherwise it returns true even when no
        /// path could be read, and unreadable paths are silently skipped.
        /// </summary>
        public static bool ReadFileData(string[] files, out ICollection<DropFileInfo> infos, bool isDragDrop = true)
        {
            infos = new List<DropFileInfo>();

            if (files == null || files.Length == 0)
                return false;

            foreach (var path in files)
            {
                DropFileInfo info;
                if (ReadFileData(path, out info))
                {
                    infos.Add(info);
                    // Only the non-drag path expands folders. The folder's own entry is added
                    // first, then all of its contents follow it, recursively with isDragDrop
                    // false.
                    if (false == isDragDrop && info.IsFolder)
                    {//meet a folder ''dragPath' is empty!
                        string folderName = info.FileName;
                        ICollection<DropFileInfo> subInfos;
                        if (ReadFileData(Directory.GetFileSystemEntries(info.FileFullPath), out subInfos, false))
                        {
                            foreach (var subInfo in subInfos)
                            {
                                DropFileInfo llnfo = new DropFileInfo(); ;
                                llnfo.CopyFrom(subInfo);
                                // Each level adds its own folder name. For example, "c.txt" inside
                                // B inside A comes back from the inner call as "B\\c.txt" and
                                // becomes "A\\B\\c.txt" here.
                                llnfo.FileName = folderName + "\\" + llnfo.FileName;
                                infos.Add(llnfo);
                            }
                            subInfos.Clear();
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns false when the path is neither a file nor a folder. A folder gets only its name,
        /// path and IsFolder set. A file also gets its three times and its size, but its read-only,
        /// system and hidden flags stay false.
        /// </summary>
        public static bool ReadFileData(string file, out DropFileInfo info)
        {
            info = new DropFileInfo();
            if (!File.Exists(file))
            {
                //may be it's a folder
                if (!Directory.Exists(file))
                {
                    return false;
                }
                else
                {
                    info.IsFolder = true;
                    // A folder path with no backslash, or one ending in a backslash, still
                    // succeeds but with FileName "".
                    int nFolderNamePos = file.LastIndexOf('\\');
                    if (nFolderNamePos < 0 || nFolderNamePos + 1 >= file.Length)
                    {
                        info.FileName = "";
                    }
                    else
                    {
                        info.FileName = file.Substring(nFolderNamePos + 1);
                    }
                    info.FileFullPath = file;
                    return true;
                }
            }

            // A file path needs a backslash followed by at least one character; otherwise the
            // method fails even though the file exists.
            int nPos = file.LastIndexOf('\\');
            if (nPos < 0 || nPos + 1 >= file.Length)
            {
                return false;
            }

            info.FileName = file.Substring(nPos + 1);
            info.FileFullPath = file;

            FileInfo fi = new FileInfo(file);
            info.CreationTime = Time.FromDateTime(fi.CreationTime);
            info.LastAccessTime = Time.FromDateTime(fi.LastAccessTime);
            info.LastWriteTime = Time.FromDateTime(fi.LastWriteTime);
            info.FileSize = (UInt64)fi.Length;
            if ((fi.Attributes & FileAttributes.Directory) == FileAttributes.Directory)
                info.IsFolder = true;
            else
                info.IsFolder = false;

            return true;
        }

        /// <summary>
        /// Opens the file only to read its length, so a file that cannot be opened is logged and
        /// skipped. Attribute flags are left for the caller to fill in.
        /// </summary>
        private static bool PackFileInfo(string path, out DropFileInfo info)
        {
            bool bSuccess = false;
            info = new DropFileInfo();

            FileStream fs = null;
            try
            {
                fs = File.OpenRead(path);
            }
            catch (Exception ex)
            {
                Log.CLogger.LOG_ERR(ModuleName, "Failed to open clipboard file({0}), error:{1}({2}),", path, ex.Message, ex.HResult);
                return bSuccess;
            }
            info.FileSize = (UInt64)fs.Length;
            info.CreationTime = Time.FromDateTime(File.GetCreationTime(path));
            info.LastAccessTime = Time.FromDateTime(File.GetLastAccessTime(path));
            info.LastWriteTime = Time.FromDateTime(File.GetLastWriteTime(path));
            fs.Close();

            info.IsFolder = false;
            bSuccess = true;
            return bSuccess;
        }

        /// <summary>
        /// Appends entries to infos for either one path or, when fullPath ends in "\\*", every
        /// entry of its directory. Names are prefixed with rootFolder, and folders are walked
        /// recursively. It returns false only when a "\\*" pattern names a missing directory, and
        /// the result of each recursive call is ignored.
        /// </summary>
        private static bool PackFileList(string fullPath, string rootFolder, ref List<DropFileInfo> infos)
        {
            if (infos == null)
                infos = new List<DropFileInfo>();

            string rootPath = rootFolder;
            string parentPath = fullPath;
            Util.TrimPath(ref parentPath, 1);
            // parentPath plus this backslash serves both as the directory listed for a "\\*"
            // pattern and as the prefix that rebuilds each file's full path.
            parentPath += "\\";
            string fullPath2 = "";

            List<string> listFiles = new List<string>();

            if (fullPath.EndsWith("\\*"))
            {
                if (Directory.Exists(parentPath))
                {
                    var files = Directory.EnumerateFileSystemEntries(parentPath);
                    listFiles.AddRange(files);
                }
                else
                {
                    return false;
                }
            }
            else
            {
                listFiles.Add(fullPath);
            }

            // df is a struct, so each Add stores a copy. Every field is reassigned for each folder
            // except FileSize, which stays 0.
            DropFileInfo df = new DropFileInfo();
            string strRootFolder = "";
            foreach (string item in listFiles)
            {
                FileAttributes faFiles;
                try
                {
                    faFiles = File.GetAttributes(item);
                }
                catch (Exception ex)
                {
                    Log.CLogger.LOG_ERR(ModuleName, "Failed to get attributes of ({0}), error:{1}({2}),", item, ex.Message, ex.HResult);
                    // An entry whose attributes cannot be read is left out, and the rest of the
                    // listing goes on.
                    continue;
                }
                string strFileName = "";
                int nPos = item.LastIndexOf("\\");
                if (nPos >= 0 && nPos + 1 < item.Length)
                {
                    strFileName = item.Substring(nPos + 1);
                }

                if ((faFiles & FileAttributes.Directory) == FileAttributes.Directory)
                {
                    if (fullPath.EndsWith("\\.") || fullPath.EndsWith("\\.."))
                    {
                        continue;
                    }
                    // Worked case: "C:\\x\\docs" with rootFolder "" adds folder "docs", then
                    // recurses with "C:\\x\\docs\\*" and root "docs\\". A file a.txt inside it
                    // becomes FileName "docs\\a.txt".
                    string folderPath = item + "\\*";
                    strRootFolder = rootPath + strFileName + "\\";
                    df.IsFolder = true;
                    df.CreationTime = Time.FromDateTime(Directory.GetCreationTime(item));
                    df.LastAccessTime = Time.FromDateTime(Directory.GetLastAccessTime(item));
                    df.LastWriteTime = Time.FromDateTime(Directory.GetLastWriteTime(item));
                    df.IsReadOnly = (faFiles & FileAttributes.ReadOnly) != 0;
                    df.IsSystemFile = (faFiles & FileAttributes.System) != 0;
                    df.IsHiddenFile = (faFiles & FileAttributes.Hidden) != 0;
                    df.FileName = rootFolder + strFileName;
                    df.FileFullPath = "";//you don't need save the folder fullpath for TMP!

                    infos.Add(df);
                    PackFileList(folderPath, strRootFolder, ref infos);
                    continue;
                }

                // The file's path is rebuilt from the parent directory and its leaf name, and that
                // rebuilt path is what is stored in FileFullPath.
                fullPath2 = parentPath + strFileName;
                DropFileInfo info;
                if (PackFileInfo(fullPath2, out info))
                {
                    info.FileName = rootFolder + strFileName;
                    info.FileFullPath = fullPath2;
                    info.IsReadOnly = (faFiles & FileAttributes.ReadOnly) != 0;
                    info.IsSystemFile = (faFiles & FileAttributes.System) != 0;
                    info.IsHiddenFile = (faFiles & FileAttributes.Hidden) != 0;

                    infos.Add(info);
                }
            }

            return true;
        }

        /// <summary>
        /// Succeeds only when the request has an ID, at least one non-empty path and at least one
        /// resulting entry. On any failure jsonStr stays "{}" and the method returns false.
        /// </summary>
        public static bool ParseVirtualFileListRequest(DragDataInfo dragDataInfo, out string jsonStr)
        {
            jsonStr = "{}";
            bool bSuccess = false;
            List<string> filePathList = new List<string>();

            if (String.IsNullOrEmpty(dragDataInfo.ID))
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileListRequest] json data format error - 3");
                return bSuccess;
            }
            foreach (DragFileInfo item in dragDataInfo.Files)
            {
                if (!String.IsNullOrEmpty(item.Path))
                {
                    filePathList.Add(item.Path);
                }
            }

            if (filePathList.Count == 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileListRequest] null request list");
                return bSuccess;
            }

            List<DropFileInfo> vfInfos = new List<DropFileInfo>();
            foreach (var path in filePathList)
            {
                // Every path starts at the root with an empty prefix, and all results go into one
                // shared list.
                PackFileList(path, "", ref vfInfos);
            }

            if (vfInfos.Count == 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileListRequest] null response list");
                return bSuccess;
            }
            jsonStr = DragDropFileUtil.PackJsonInfo("fileListResponse", dragDataInfo.ID, vfInfos);
            bSuccess = true;
            return bSuccess;
        }

        /// <summary>
        /// Needs a non-empty Request and at least one file. Items without a FileName are dropped,
        /// and the rest are converted by ToDropFileInfo. It returns false when nothing survives.
        /// </summary>
        public static bool ParseCPJsonInfo(DragDataInfo dragDataInfo, string strRequest, string objectId, out List<DropFileInfo> infos)
        {
            bool bSuccess = false;
            infos = new List<DropFileInfo>();

            if (string.IsNullOrEmpty(dragDataInfo.Request))
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileDrag] json data format error - 1");
                return bSuccess;
            }

            if (dragDataInfo.Files.Count <= 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileDrag] json data format error - 2");
                return bSuccess;
            }

            foreach (DragFileInfo drFileInfo in dragDataInfo.Files)
            {
                if (String.IsNullOrEmpty(drFileInfo.FileName))
                    continue;

                DropFileInfo info = drFileInfo.ToDropFileInfo();
                infos.Add(info);
            }//foreach file in drag list

            if (infos.Count <= 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileDrag] NULL drag data");
                return bSuccess;
            }

            bSuccess = true;
            return bSuccess;
        }

        /// <summary>
        /// Appends to the caller's list, creating one when null. An entry stores only name, path
        /// and folder flag, so its times and size stay zero.
        /// </summary>
        public static bool ParseDragJsonInfo(DragDataInfo ddInfo, string request, ref List<DropFileInfo> infos)
        {
            bool bSuccess = false;
            if (infos == null)
                infos = new List<DropFileInfo>();

            if (String.IsNullOrEmpty(ddInfo.Request))
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileDrag] json data format error - 1");
                return bSuccess;
            }


            if (ddInfo.Files.Count == 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileDrag] json data format error - 2");
                return bSuccess;
            }

            foreach (DragFileInfo item in ddInfo.Files)
            {
                DropFileInfo info = new DropFileInfo();
                if (String.IsNullOrEmpty(item.FileName))
                    continue;

                info.FileName = item.FileName;
                // An item must have both a FileName and a Path to be kept.
                if (String.IsNullOrEmpty(item.Path))
                    continue;
                info.FileFullPath = item.Path;
                info.IsFolder = item.IsFolder;

                infos.Add(info);
            }//info

            // The count covers entries already in a list passed in, not only the entries added
            // here.
            if (infos.Count == 0)
            {
                Log.CLogger.LOG_ERR(ModuleName, "[FileDrag] NULL drag data");
                return bSuccess;
            }

            bSuccess = true;
            return bSuccess;
        }

    }
}
