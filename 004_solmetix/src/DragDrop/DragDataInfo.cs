using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.DragDrop
{
    /// <summary>
    /// A file drag or clipboard message (see ClipboardJsonDef): the request, the object ID and the
    /// files it names.
    /// </summary>
    public class DragDataInfo : JsonInfoExt
    {
        public DragDataInfo(string jstr = null) : base(jstr)
        {
        }

        public string Request
        {
            get { return GetStringValue(_jsonNode[ClipboardJsonDef.TAG_REQUEST], ""); }
        }

        public string ID
        {
            get { return GetStringValue(_jsonNode[ClipboardJsonDef.TAG_FILE_ID], ""); }
        }

        /// <summary>
        /// The entries of "files"; an entry that is not an object is skipped.
        /// </summary>
        public List<DragFileInfo> Files
        {
            get
            {
                List<DragFileInfo> files = new List<DragFileInfo>();
                if (_jsonNode[ClipboardJsonDef.TAG_FILE_FILES] is JsonArray array)
                {
                    foreach (JsonNode node in array)
                    {
                        if (node is JsonObject)
                            files.Add(new DragFileInfo(node));
                    }
                }
                return files;
            }
        }
    }

    /// <summary>
    /// One entry of the "files" array. Numbers and flags travel as strings ("1" is true).
    /// </summary>
    public class DragFileInfo : JsonInfoExt
    {
        public DragFileInfo(JsonNode jnode) : base(jnode)
        {
        }

        public string FileName
        {
            get { return GetStringValue(_jsonNode[ClipboardJsonDef.TAG_FILE_FILENAME], ""); }
        }

        /// <summary>
        /// The drag path, or for a clipboard entry the copy path.
        /// </summary>
        public string Path
        {
            get
            {
                return GetStringValue(_jsonNode[ClipboardJsonDef.TAG_FILE_DRAGPATH]) ??
                    GetStringValue(_jsonNode[ClipboardJsonDef.TAG_FILE_COPYPATH]) ??
                    GetStringValue(_jsonNode[ClipboardJsonDef.TAG_FILE_FULLPATH], "");
            }
        }

        public bool IsFolder
        {
            get { return GetStringValue(_jsonNode[ClipboardJsonDef.TAG_FILE_ISFOLDER]) == "1"; }
        }

        public DragDropFileUtil.DropFileInfo ToDropFileInfo()
        {
            DragDropFileUtil.DropFileInfo info = new DragDropFileUtil.DropFileInfo();
            info.Reset();
            info.FileName = FileName;
            info.FileFullPath = Path;
            info.IsFolder = IsFolder;
            info.FileSize = ParseUInt64(ClipboardJsonDef.TAG_FILE_FILESIZE);
            info.CreationTime = ToFileTime(ParseUInt64(ClipboardJsonDef.TAG_FILE_CREATEDATE));
            info.LastAccessTime = ToFileTime(ParseUInt64(ClipboardJsonDef.TAG_FILE_ACCESSDATE));
            info.LastWriteTime = ToFileTime(ParseUInt64(ClipboardJsonDef.TAG_FILE_MODIFYDATE));
            if (_jsonNode[ClipboardJsonDef.TAG_FILE_WINDOWSATTR] is JsonArray attrs)
            {
                foreach (JsonNode attr in attrs)
                {
                    if (attr == null) continue;
                    info.IsHiddenFile |= GetStringValue(attr[ClipboardJsonDef.TAG_FILE_ISHIDDEN]) == "1";
                    info.IsSystemFile |= GetStringValue(attr[ClipboardJsonDef.TAG_FILE_ISSYSTEM]) == "1";
                    info.IsReadOnly |= GetStringValue(attr[ClipboardJsonDef.TAG_FILE_ISREADONLY]) == "1";
                }
            }
            return info;
        }

        private UInt64 ParseUInt64(string key)
        {
            UInt64 value;
            return UInt64.TryParse(GetStringValue(_jsonNode[key]), out value) ? value : 0;
        }

        private static System.Runtime.InteropServices.ComTypes.FILETIME ToFileTime(UInt64 value)
        {
            System.Runtime.InteropServices.ComTypes.FILETIME ft;
            ft.dwLowDateTime = (int)(value & 0xFFFFFFFF);
            ft.dwHighDateTime = (int)(value >> 32);
            return ft;
        }
    }
}
