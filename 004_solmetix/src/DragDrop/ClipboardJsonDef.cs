/*
 * String constants used as JSON keys and values for clipboard-update and file drag-and-drop
 * messages. The class has no behaviour of its own: it is a request key with its possible values,
 * followed by the keys for each per-file field.
 */
using System.Reflection.Emit;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Windows.Interop;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.ViewModel;

namespace solmetix.DragDrop
{
    internal class ClipboardJsonDef
    {
        /// <summary>
        /// Being const, each literal is copied into every caller at compile time, so changing a
        /// value changes the text that both ends of the exchange must match and requires rebuilding
        /// any code that refers to it.
        /// </summary>
        public const string TAG_REQUEST = "request";
        public const string VAL_UPDATECLIPBOARD = "updateClipboard";

        public const string VAL_FILEDRAGENTER = "fileDragEnter";
        public const string VAL_FILEDROPPED = "fileDropped";
        public const string VAL_FILEDRAGLEAVE = "fileDragLeave";
        public const string VAL_FILEDRAGQUERY = "fileDragQuery";
        public const string VAL_FILELISTREQUEST = "fileListRequest";
        public const string VAL_FILELISTRESPONSE = "fileListResponse";

        public const string TAG_FILE_FILES = "files";
        public const string TAG_FILE_FILENAME = "fileName";
        public const string TAG_FILE_FULLPATH = "fullPath";
        public const string TAG_FILE_COPYPATH = "copyPath";
        public const string TAG_FILE_DRAGPATH = "dragPath";
        public const string TAG_FILE_FILESIZE = "fileSize";
        public const string TAG_FILE_CREATEDATE = "createDate";
        public const string TAG_FILE_ACCESSDATE = "accessDate";
        public const string TAG_FILE_MODIFYDATE = "modifyDate";
        public const string TAG_FILE_ISFOLDER = "isFolder";
        public const string TAG_FILE_ISHIDDEN = "isHidden";
        public const string TAG_FILE_WINDOWSATTR = "windowsAttr";
        public const string TAG_FILE_ISSYSTEM = "isSystem";
        public const string TAG_FILE_ISREADONLY = "isReadonly";
        /// <summary>
        /// Unlike the camel-case keys above, this key is upper-case and must be matched exactly as
        /// written.
        /// </summary>
        public const string TAG_FILE_ID = "ID";
    }
}
