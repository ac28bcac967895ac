using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;
using IComDataObject = System.Runtime.InteropServices.ComTypes.IDataObject;

namespace solmetix.DragDrop
{
    /// <summary>
    /// Data object for files that are not on this machine yet. FileGroupDescriptorW lists them, and
    /// each FileContents request asks GetFileContent for the stream of that file (an IStream
    /// pointer), so the data is fetched only when a paste or a drop reads it. Every other format
    /// is served by the WinForms DataObject underneath. Through IAsyncOperation the shell may read
    /// the contents on a background thread; when it ends, ReleaseContent is raised for each file
    /// whose stream was handed out.
    /// </summary>
    public class DataObjectEx : System.Windows.Forms.DataObject, IComDataObject, IAsyncOperation
    {
        public const string CFSTR_FILEDESCRIPTORW = "FileGroupDescriptorW";
        public const string CFSTR_FILECONTENTS = "FileContents";
        public const string CFSTR_PERFORMEDDROPEFFECT = "Performed DropEffect";

        public const uint FD_ATTRIBUTES = 0x00000004;
        public const uint FD_CREATETIME = 0x00000008;
        public const uint FD_ACCESSTIME = 0x00000010;
        public const uint FD_WRITESTIME = 0x00000020;
        public const uint FD_FILESIZE = 0x00000040;
        public const uint FD_PROGRESSUI = 0x00004000;

        public const uint FILE_ATTRIBUTE_READONLY = 0x00000001;
        public const uint FILE_ATTRIBUTE_HIDDEN = 0x00000002;
        public const uint FILE_ATTRIBUTE_SYSTEM = 0x00000004;
        public const uint FILE_ATTRIBUTE_DIRECTORY = 0x00000010;
        public const uint FILE_ATTRIBUTE_NORMAL = 0x00000080;

        private const int DV_E_FORMATETC = unchecked((int)0x80040064);
        private const int DV_E_LINDEX = unchecked((int)0x80040068);

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct FILEDESCRIPTOR
        {
            public uint dwFlags;
            public Guid clsid;
            public int sizelcx;
            public int sizelcy;
            public int pointlx;
            public int pointly;
            public uint dwFileAttributes;
            public FILETIME ftCreationTime;
            public FILETIME ftLastAccessTime;
            public FILETIME ftLastWriteTime;
            public uint nFileSizeHigh;
            public uint nFileSizeLow;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string cFileName;
        }

        // The base class's own IDataObject methods, for the formats this class does not serve.
        private static readonly InterfaceMapping _baseMap = typeof(System.Windows.Forms.DataObject).GetInterfaceMap(typeof(IComDataObject));

        private FILEDESCRIPTOR[] _fileDescriptors = new FILEDESCRIPTOR[0];
        private string[] _fullPaths = new string[0];
        private readonly DataObjectOpType _opType;
        private readonly HashSet<int> _contentIndexes = new HashSet<int>();
        private bool _asyncMode = true;
        private bool _inOperation;

        public event GetFileContentDelegate GetFileContent;
        public event ReleaseContentFileDelegate ReleaseContent;

        /// <summary>
        /// Names this object in the file list request and response of a drag.
        /// </summary>
        public string ObjectID { get; set; } = Guid.NewGuid().ToString("N");

        /// <summary>
        /// An object for a drag; its files are set later with SetFileDescriptors.
        /// </summary>
        public DataObjectEx()
        {
            _opType = DataObjectOpType.DragDrop;
        }

        /// <summary>
        /// An object for copy and paste; fullPaths[i] is the remote path of descriptors[i].
        /// </summary>
        public DataObjectEx(FILEDESCRIPTOR[] descriptors, string[] fullPaths)
        {
            _opType = DataObjectOpType.CopyPaste;
            SetFileDescriptors(descriptors, fullPaths);
        }

        public void SetFileDescriptors(FILEDESCRIPTOR[] descriptors, string[] fullPaths)
        {
            lock (_contentIndexes)
            {
                _fileDescriptors = descriptors ?? new FILEDESCRIPTOR[0];
                _fullPaths = fullPaths ?? new string[0];
                _contentIndexes.Clear();
            }
        }

        /// <summary>
        /// A descriptor with name, size, times and attributes; false when the entry has no name.
        /// </summary>
        public static bool FromDropFileInfo(DragDropFileUtil.DropFileInfo info, out FILEDESCRIPTOR desc)
        {
            desc = new FILEDESCRIPTOR();
            if (string.IsNullOrEmpty(info.FileName))
                return false;

            desc.cFileName = info.FileName;
            desc.dwFlags = FD_PROGRESSUI | FD_ATTRIBUTES | FD_CREATETIME | FD_ACCESSTIME | FD_WRITESTIME;
            desc.ftCreationTime = info.CreationTime;
            desc.ftLastAccessTime = info.LastAccessTime;
            desc.ftLastWriteTime = info.LastWriteTime;
            if (info.IsFolder)
            {
                desc.dwFileAttributes = FILE_ATTRIBUTE_DIRECTORY;
            }
            else
            {
                desc.dwFlags |= FD_FILESIZE;
                desc.dwFileAttributes = FILE_ATTRIBUTE_NORMAL;
                desc.nFileSizeLow = (uint)(info.FileSize & 0xFFFFFFFF);
                desc.nFileSizeHigh = (uint)(info.FileSize >> 32);
            }
            if (info.IsHiddenFile) desc.dwFileAttributes |= FILE_ATTRIBUTE_HIDDEN;
            if (info.IsReadOnly) desc.dwFileAttributes |= FILE_ATTRIBUTE_READONLY;
            if (info.IsSystemFile) desc.dwFileAttributes |= FILE_ATTRIBUTE_SYSTEM;
            return true;
        }

        #region IDataObject
        void IComDataObject.GetData(ref FORMATETC format, out STGMEDIUM medium)
        {
            medium = new STGMEDIUM();
            string name = System.Windows.Forms.DataFormats.GetFormat(format.cfFormat).Name;
            if (name == CFSTR_FILEDESCRIPTORW && (format.tymed & TYMED.TYMED_HGLOBAL) != 0)
            {
                medium.tymed = TYMED.TYMED_HGLOBAL;
                medium.unionmember = CreateFileGroupDescriptor();
                return;
            }
            if (name == CFSTR_FILECONTENTS && (format.tymed & TYMED.TYMED_ISTREAM) != 0)
            {
                FILEDESCRIPTOR desc;
                string path;
                lock (_contentIndexes)
                {
                    if (format.lindex < 0 || format.lindex >= _fileDescriptors.Length)
                        Marshal.ThrowExceptionForHR(DV_E_LINDEX);
                    desc = _fileDescriptors[format.lindex];
                    path = format.lindex < _fullPaths.Length ? _fullPaths[format.lindex] : "";
                    _contentIndexes.Add(format.lindex);
                }
                object stream = GetFileContent?.Invoke(format.lindex, desc, path, _opType);
                if (!(stream is IntPtr ptr) || ptr == IntPtr.Zero)
                    Marshal.ThrowExceptionForHR(DV_E_FORMATETC);
                medium.tymed = TYMED.TYMED_ISTREAM;
                medium.unionmember = (IntPtr)stream;
                return;
            }
            object[] args = new object[] { format, null };
            InvokeBase("GetData", args);
            medium = (STGMEDIUM)args[1];
        }

        int IComDataObject.QueryGetData(ref FORMATETC format)
        {
            string name = System.Windows.Forms.DataFormats.GetFormat(format.cfFormat).Name;
            if (name == CFSTR_FILEDESCRIPTORW || name == CFSTR_FILECONTENTS)
                return 0;
            object[] args = new object[] { format };
            return (int)InvokeBase("QueryGetData", args);
        }

        void IComDataObject.GetDataHere(ref FORMATETC format, ref STGMEDIUM medium)
        {
            object[] args = new object[] { format, medium };
            InvokeBase("GetDataHere", args);
            medium = (STGMEDIUM)args[1];
        }

        int IComDataObject.GetCanonicalFormatEtc(ref FORMATETC formatIn, out FORMATETC formatOut)
        {
            object[] args = new object[] { formatIn, null };
            int hr = (int)InvokeBase("GetCanonicalFormatEtc", args);
            formatOut = (FORMATETC)args[1];
            return hr;
        }

        void IComDataObject.SetData(ref FORMATETC formatIn, ref STGMEDIUM medium, bool release)
        {
            object[] args = new object[] { formatIn, medium, release };
            InvokeBase("SetData", args);
        }

        IEnumFORMATETC IComDataObject.EnumFormatEtc(DATADIR direction)
        {
            return (IEnumFORMATETC)InvokeBase("EnumFormatEtc", new object[] { direction });
        }

        int IComDataObject.DAdvise(ref FORMATETC pFormatetc, ADVF advf, IAdviseSink adviseSink, out int connection)
        {
            object[] args = new object[] { pFormatetc, advf, adviseSink, null };
            int hr = (int)InvokeBase("DAdvise", args);
            connection = (int)args[3];
            return hr;
        }

        void IComDataObject.DUnadvise(int connection)
        {
            InvokeBase("DUnadvise", new object[] { connection });
        }

        int IComDataObject.EnumDAdvise(out IEnumSTATDATA enumAdvise)
        {
            object[] args = new object[] { null };
            int hr = (int)InvokeBase("EnumDAdvise", args);
            enumAdvise = (IEnumSTATDATA)args[0];
            return hr;
        }

        private object InvokeBase(string method, object[] args)
        {
            for (int i = 0; i < _baseMap.InterfaceMethods.Length; i++)
            {
                if (_baseMap.InterfaceMethods[i].Name == method)
                {
                    try
                    {
                        return _baseMap.TargetMethods[i].Invoke(this, args);
                    }
                    catch (TargetInvocationException e) when (e.InnerException != null)
                    {
                        throw e.InnerException;
                    }
                }
            }
            throw new NotSupportedException(method);
        }

        /// <summary>
        /// FILEGROUPDESCRIPTORW in global memory: the count, then one FILEDESCRIPTORW per file.
        /// </summary>
        private IntPtr CreateFileGroupDescriptor()
        {
            FILEDESCRIPTOR[] descriptors;
            lock (_contentIndexes)
            {
                descriptors = _fileDescriptors;
            }
            int size = Marshal.SizeOf(typeof(FILEDESCRIPTOR));
            IntPtr data = Marshal.AllocHGlobal(sizeof(uint) + size * descriptors.Length);
            Marshal.WriteInt32(data, descriptors.Length);
            for (int i = 0; i < descriptors.Length; i++)
            {
                Marshal.StructureToPtr(descriptors[i], data + sizeof(uint) + size * i, false);
            }
            return data;
        }
        #endregion

        #region IAsyncOperation
        void IAsyncOperation.SetAsyncMode(int fDoOpAsync)
        {
            _asyncMode = fDoOpAsync != 0;
        }

        void IAsyncOperation.GetAsyncMode(out int pfIsOpAsync)
        {
            pfIsOpAsync = _asyncMode ? 1 : 0;
        }

        void IAsyncOperation.StartOperation(IBindCtx pbcReserved)
        {
            _inOperation = true;
        }

        void IAsyncOperation.InOperation(out int pfInAsyncOp)
        {
            pfInAsyncOp = _inOperation ? 1 : 0;
        }

        void IAsyncOperation.EndOperation(int hResult, IBindCtx pbcReserved, uint dwEffects)
        {
            _inOperation = false;
            List<KeyValuePair<int, FILEDESCRIPTOR>> released = new List<KeyValuePair<int, FILEDESCRIPTOR>>();
            lock (_contentIndexes)
            {
                foreach (int index in _contentIndexes)
                {
                    if (index < _fileDescriptors.Length)
                        released.Add(new KeyValuePair<int, FILEDESCRIPTOR>(index, _fileDescriptors[index]));
                }
                _contentIndexes.Clear();
            }
            foreach (var item in released)
            {
                ReleaseContent?.Invoke(item.Key, item.Value);
            }
        }
        #endregion
    }
}
