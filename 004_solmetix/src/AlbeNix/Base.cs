using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;

namespace AlbeNix
{
    /// <summary>
    /// Common part of Player and Source: loads the native video module, keeps the handles it
    /// created and passes its callbacks on. When the module can't be loaded, _interface stays null,
    /// IsModuleValid is false and every call returns its error value without touching native code.
    /// </summary>
    public class Base : IDisposable
    {
        #region  Delegates
        // Kept in fields so they live as long as this object while the module holds their pointers.
        DllDelegate.CallbackEncodedData _cbEncodedDataInstance = new DllDelegate.CallbackEncodedData(HandleEncodedData);
        DllDelegate.CallbackDecodedData _cbDecodedDataInstance = new DllDelegate.CallbackDecodedData(HandleDecodedData);
        DllDelegate.CallbackError _cbErrorInstance = new DllDelegate.CallbackError(HandleError);
        DllDelegate.CallbackLog _cbLogInstance = new DllDelegate.CallbackLog(HandleLog);
        #endregion

        // interface handle from the module
        private IntPtr _handle = IntPtr.Zero;

        // module object, the first argument of every Init
        protected IntPtr _module = IntPtr.Zero;

        protected DllInterface _interface;

        // guards _listHandle and every native call made with one of its handles
        protected Mutex _mutex = new Mutex();

        // handles created by a successful Init and not yet released
        protected List<IntPtr> _listHandle = new List<IntPtr>();

        private GCHandle _callbackParam;

        Action<string> _cbLog;
        Action<IntPtr, IntPtr, uint, long, long, int> _cbEncodedData;
        Action<IntPtr, VIDEO_DATA_FORMAT_TYPE, uint, IntPtr, uint, uint, uint> _cbDecodedData;
        Action<IntPtr, RESULT> _cbError;

        /// <summary>
        /// The extended module (alpha channel) is a separate build of the library; it is chosen once,
        /// when the object is made.
        /// </summary>
        public bool ExMode { get; private set; }

        #region InterFace
        [DllImport("AlbeNixCtrl.dll", EntryPoint = "SrvcGetInterface")]
        static extern private IntPtr DllGetInterface();

        [DllImport("AlbeNixCtrlEx.dll", EntryPoint = "SrvcGetInterface")]
        static extern private IntPtr DllGetInterfaceEx();

        static private void HandleEncodedData(IntPtr handle, IntPtr data, uint dataLen, long captTime, long encodeTime, int qp, IntPtr param)
        {
            Base video = GCHandle.FromIntPtr(param).Target as Base;
            video?._cbEncodedData?.Invoke(handle, data, dataLen, captTime, encodeTime, qp);
        }

        static private void HandleDecodedData(IntPtr handle, VIDEO_DATA_FORMAT_TYPE format, uint monitorIdx, IntPtr data, uint pitch, uint width, uint height, IntPtr param)
        {
            Base video = GCHandle.FromIntPtr(param).Target as Base;
            video?._cbDecodedData?.Invoke(handle, format, monitorIdx, data, pitch, width, height);
        }

        static private void HandleError(IntPtr handle, RESULT result, IntPtr param)
        {
            Base video = GCHandle.FromIntPtr(param).Target as Base;
            video?._cbError?.Invoke(handle, result);
        }

        static private void HandleLog(IntPtr msg, IntPtr param)
        {
            Base video = GCHandle.FromIntPtr(param).Target as Base;
            video?.DumpLog(Marshal.PtrToStringAnsi(msg));
        }
        #endregion

        protected Base(bool exMode, Action<string> cbLog,
                        Action<IntPtr, IntPtr, uint, long, long, int> cbEncodedData,
                        Action<IntPtr, VIDEO_DATA_FORMAT_TYPE, uint, IntPtr, uint, uint, uint> cbDecodedData,
                        Action<IntPtr, RESULT> cbError)
        {
            ExMode = exMode;
            _cbLog = cbLog;
            _cbEncodedData = cbEncodedData;
            _cbDecodedData = cbDecodedData;
            _cbError = cbError;

            _callbackParam = GCHandle.Alloc(this);
            try
            {
                _handle = exMode ? DllGetInterfaceEx() : DllGetInterface();
                if (_handle != IntPtr.Zero)
                {
                    _interface = Marshal.PtrToStructure<DllInterface>(_handle);
                    var create = (DllDelegate.ModuleCreate)Marshal.GetDelegateForFunctionPointer(_interface.ModuleCreate, typeof(DllDelegate.ModuleCreate));
                    var ret = create(ref _module, _cbEncodedDataInstance, _cbDecodedDataInstance, _cbErrorInstance, _cbLogInstance, (IntPtr)_callbackParam);
                    DumpLog(string.Format("[dll] module loaded, {0}", ret));
                }
                else
                {
                    DumpLog("[dll] module interface not found");
                }
            }
            catch (Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException || e is BadImageFormatException)
            {
                DumpLog("[dll] module not found");
            }
        }

        /// <summary>
        /// The module object is released first, then the interface, then the callback context.
        /// </summary>
        public virtual void Dispose()
        {
            if (_interface != null)
            {
                if (_module != IntPtr.Zero && _interface.ModuleRelease != IntPtr.Zero)
                {
                    var func = (DllDelegate.ModuleRelease)Marshal.GetDelegateForFunctionPointer(_interface.ModuleRelease, typeof(DllDelegate.ModuleRelease));
                    func(_module);
                    _module = IntPtr.Zero;
                }
                if (_interface.ReleaseInterface != IntPtr.Zero)
                {
                    var func = (DllDelegate.ReleaseInterface)Marshal.GetDelegateForFunctionPointer(_interface.ReleaseInterface, typeof(DllDelegate.ReleaseInterface));
                    func(_handle);
                    _handle = IntPtr.Zero;
                }
                _interface = null;
            }

            if (_callbackParam.IsAllocated)
            {
                _callbackParam.Free();
            }
        }

        protected void DumpLog(string msg)
        {
            if (_cbLog != null && !string.IsNullOrEmpty(msg))
            {
                if (msg[0] == '[')
                {
                    _cbLog.Invoke($"[{GetType().Name}]{msg}");
                }
                else
                {
                    _cbLog.Invoke($"[{GetType().Name}] {msg}");
                }
            }
        }

        protected bool IsModuleValid()
        {
            return _handle != IntPtr.Zero && _interface != null && _module != IntPtr.Zero;
        }

        /// <summary>
        /// Fills the list with the video adapters the module sees; false when it can't be asked.
        /// </summary>
        protected bool GetVideoAdapterList(List<AdapterInfo> listAdapter, bool dumpLog)
        {
            if (listAdapter == null || !IsModuleValid() || _interface.EnumVideoAdapter == IntPtr.Zero)
                return false;

            listAdapter.Clear();
            var enumAdapter = (DllDelegate.EnumVideoAdapter)Marshal.GetDelegateForFunctionPointer(_interface.EnumVideoAdapter, typeof(DllDelegate.EnumVideoAdapter));
            uint num = 0;
            enumAdapter(IntPtr.Zero, ref num);
            if (num != 0)
            {
                int size = Marshal.SizeOf(typeof(AdapterInfo));
                IntPtr ptr0 = Marshal.AllocHGlobal((int)(size * num));
                if (enumAdapter(ptr0, ref num) == RESULT.SUCCESS)
                {
                    for (int i = 0; i < num; ++i)
                    {
                        listAdapter.Add(Marshal.PtrToStructure<AdapterInfo>(new IntPtr(ptr0.ToInt64() + i * size)));
                    }
                }
                Marshal.FreeHGlobal(ptr0);
            }

            if (dumpLog)
            {
                foreach (AdapterInfo info in listAdapter)
                    DumpLog(string.Format("[adapter] {0}, {1}", info.AdapterIndex, info.AdapterType));
            }
            return true;
        }

        /// <summary>
        /// True when the list holds a hardware adapter of a known vendor.
        /// </summary>
        protected bool IsVideoAdapterExist(List<AdapterInfo> listAdapter)
        {
            return listAdapter != null && listAdapter.Any(info => info.AdapterType != VIDEO_ADAPTER_TYPE.UNKNOWN);
        }

        /// <summary>
        /// Reads the frame kind, size and colour description of one encoded frame. Without the module
        /// the info stays empty (no I-frame, no SPS).
        /// </summary>
        public RESULT ParseFrameInfo(VIDEO_CODEC_TYPE type, IntPtr data, uint dataLen, out VideoFrameInfo frameInfo)
        {
            RESULT rtn = RESULT.ERROR_UNINIT;
            frameInfo = new VideoFrameInfo();
            if (IsModuleValid() && _interface.VideoPlayerParseFrameInfo != IntPtr.Zero)
            {
                var api = (DllDelegate.VideoPlayerParseFrameInfo)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerParseFrameInfo, typeof(DllDelegate.VideoPlayerParseFrameInfo));
                IntPtr info_ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(VideoFrameInfo)));
                Marshal.StructureToPtr(frameInfo, info_ptr, false);
                rtn = api(type, data, dataLen, info_ptr);
                if (rtn == RESULT.SUCCESS)
                    Marshal.PtrToStructure(info_ptr, frameInfo);
                Marshal.FreeHGlobal(info_ptr);
            }
            return rtn;
        }

        /// <summary>
        /// Converts an NV12 picture (Y plane, then interleaved U/V at half size) into I420 (Y, U, V
        /// planes). dst receives width*height*3/2 bytes, its Y rows dstPitch bytes apart.
        /// </summary>
        public unsafe void ConvertNV12toI420(IntPtr src, uint srcPitch, IntPtr dst, uint dstPitch, uint width, uint height)
        {
            byte* s = (byte*)src;
            byte* d = (byte*)dst;
            for (uint y = 0; y < height; y++)
                Buffer.MemoryCopy(s + y * srcPitch, d + y * dstPitch, width, width);

            byte* sUV = s + srcPitch * height;
            byte* dU = d + dstPitch * height;
            byte* dV = dU + (dstPitch / 2) * (height / 2);
            for (uint y = 0; y < height / 2; y++)
            {
                byte* row = sUV + y * srcPitch;
                for (uint x = 0; x < width / 2; x++)
                {
                    dU[y * (dstPitch / 2) + x] = row[2 * x];
                    dV[y * (dstPitch / 2) + x] = row[2 * x + 1];
                }
            }
        }
    }
}
