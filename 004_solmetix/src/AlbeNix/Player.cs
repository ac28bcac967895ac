/*
 * Wraps a native video player whose entry points are unmanaged function pointers held in
 * _interface. Init builds an ordered list of candidate adapters from an adapter index and a mask.
 * It tries each candidate through the native init call until one succeeds, then records the
 * returned handle in the shared _listHandle. Every other handle method takes _mutex and checks
 * that the handle is in that list before calling the native function; otherwise it returns a
 * default value. Release and Dispose call the native release and drop handles from the list, and
 * the two capability probes run Init on test parameters for each adapter and release each handle
 * at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace AlbeNix
{
    /// <summary>
    /// Holds the OS version check that Init uses to gate everything else; being internal, it is
    /// reachable only within this assembly.
    /// </summary>
    internal class Helper
    {
        /// <summary>
        /// Compares the running OS version field by field, from the most significant part down. A
        /// minor, build or revision of zero is the lowest value of that part. For example, (6, 1)
        /// accepts 6.1 and 10.0 but rejects 6.0.
        /// </summary>
        public static bool IsWindowsVersionAtLeast(OperatingSystem os, int major, int minor = 0, int build = 0, int revision = 0)
        {
            // Major decides alone when it differs: for a running 10.0 and a required 6, 6 < 10
            // returns true on the else branch without looking at minor.
            if (major > os.Version.Major)
                return false;
            else if (major < os.Version.Major)
                return true;

            // A negative minor skips this part so the decision falls to build; with equal majors,
            // a required 1 against a running 6.0 gives 1 > 0 and returns false.
            if (minor >= 0)
            {
                if (minor > os.Version.Minor)
                    return false;
                else if (minor < os.Version.Minor)
                    return true;
            }

            // Reached only when major and minor are equal; for a running 6.1.7601 and a required
            // build of 0, 0 < 7601 returns true.
            if (build >= 0)
            {
                if (build > os.Version.Build)
                    return false;
                else if (build < os.Version.Build)
                    return true;
            }

            // Unlike minor and build, a revision of zero skips the comparison entirely, so a zero
            // revision never rejects.
            if (revision > 0)
            {
                if (revision > os.Version.Revision)
                    return false;
                else if (revision < os.Version.Revision)
                    return true;
            }

            // Every compared part was equal, so the running version matches the requirement and
            // counts as at least it.
            return true;
        }
    }
}
namespace AlbeNix
{
    /// <summary>
    /// video player
    /// </summary>
    public class Player : Base
    {
        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="exMode"></param>
        /// <param name="cbLog"></param>
        /// <param name="cbDecodedData"></param>
        /// <param name="cbError"></param>
        public Player(bool exMode, Action<string> cbLog = null, Action<IntPtr, VIDEO_DATA_FORMAT_TYPE, uint, IntPtr, uint, uint, uint> cbDecodedData = null, Action<IntPtr, RESULT> cbError = null) :
            base(exMode, cbLog, null, cbDecodedData, cbError) { }
        /// <summary>
        /// release
        /// </summary>
        public override void Dispose()
        {
            // The native release runs only when the release entry point exists; otherwise the
            // handles stay in _listHandle and only base.Dispose runs.
            if (_interface != null && _interface.VideoPlayerRelease != IntPtr.Zero)
            {
                // The delegate is built once before the lock and reused for every tracked handle.
                var api = (DllDelegate.VideoPlayerRelease)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerRelease, typeof(DllDelegate.VideoPlayerRelease));
                // Holding _mutex across the whole loop keeps the other methods from using or
                // adding handles while they are being released.
                _mutex.WaitOne();
                foreach (var h in _listHandle)
                {   
                    api(h);
                }
                // After clearing, later calls with these handles find nothing and return their
                // defaults instead of reaching the native code.
                _listHandle.Clear();
                _mutex.ReleaseMutex();
            }
            // Runs whether or not any handles were released, and only after this class's handles
            // are gone.
            base.Dispose();
        }
        /// <summary>
        /// check if 4k h265 supported
        /// </summary>
        /// <param name="adapterIndex">adapter index</param>
        /// <returns></returns>
        public bool IsH265Supported(uint adapterIndex = 0xFFFE)
        {
            bool rtn = false;
            // Returns false before any adapter work when IsModuleValid reports the module
            // unusable.
            if (!IsModuleValid())
            {
                DumpLog("[Player] check 4k h265, unsupport");
                return rtn;
            }

            List<AdapterInfo> l = new List<AdapterInfo>();
            // A failed adapter query ends the check only for a specific index; for 0xFFFE (all
            // adapters) and 0xFFFD it goes on to the existence check with the list as filled.
            if (!GetVideoAdapterList(l, false) && (adapterIndex != 0xFFFE) && (adapterIndex != 0xFFFD))
            {
                DumpLog("[Player] check 4k h265, failed to get video adapter");
                return rtn;
            }

            if (!IsVideoAdapterExist(l))
            {
                DumpLog("[Player] check 4k h265, no video adapter");
                return rtn;
            }

            // The two sentinels skip the range check; any other index must be below the list
            // count, e.g. with two adapters index 2 gives 2 <= 2 and is rejected. Widening both
            // sides to ulong keeps the comparison unsigned.
            if ((adapterIndex != 0xFFFE) && (adapterIndex != 0xFFFD) && (((ulong)l.Count()) <= (ulong)adapterIndex))
            {
                DumpLog("[Player] check 4k h265, invalid index");
                return rtn;
            }

            List<uint> adapters = new List<uint>();
            // 0xFFFE expands to the AdapterIndex of every listed adapter; any other accepted
            // value, 0xFFFD included, is tested as given.
            if (adapterIndex == 0xFFFE)
            {
                foreach (AdapterInfo info in l)
                    adapters.Add(info.AdapterIndex);
            }
            else
                adapters.Add(adapterIndex);

            // Test parameters are H265 with Test4K set, a null render target and an all-zero
            // render range; only AdapterIndex changes between tries.
            PlayerParam p = new PlayerParam();
            p.CodecType = VIDEO_CODEC_TYPE.H265;
            p.RenderParam[0].Target = IntPtr.Zero;
            p.RenderParam[0].Range.SetPos(0, 0, 0, 0);
            p.Test4K = 1;

            foreach (uint u in adapters)
            {
                p.AdapterIndex = u;
                // Mask 0xFFFF keeps every adapter type and also sets the CPU bit, so Init appends
                // 0xFFFD after the given adapter and can succeed through it.
                var ret = Init(p, out IntPtr h, 0xFFFF);
                if (ret != RESULT.SUCCESS)
                {
                    DumpLog(string.Format("[PlayerHw] 4k-h265, adapter-{0} not support, {1}", u, ret));
                    continue;
                }

                DumpLog(string.Format("[PlayerHw] 4k-h265, adapter-{0} support", u));
                // Each probe handle is released at once, which also removes it from _listHandle,
                // so probing leaves nothing tracked.
                Release(h);
                // The loop does not stop on success: every candidate is tried and logged, and one
                // success is enough for true.
                rtn = true;
            }
            return rtn;
        }
        /// <summary>
        /// check if YUV444(Hardware mode) supported
        /// </summary>
        /// <param name="type">codec type</param>
        /// <param name="adapterIndex">adapter index</param>
        /// <param name="supportAdapterIndex">supported adapter index</param>
        /// <returns>error code</returns>
        public bool IsYUV444Supported(VIDEO_CODEC_TYPE type, uint adapterIndex, out uint supportAdapterIndex)
        {
            bool rtn = false;
            // 0xFFFF stays in supportAdapterIndex whenever no adapter passes, including on every
            // early return.
            supportAdapterIndex = 0xFFFF;
            if (!IsModuleValid())
            {
                DumpLog("[Player] check YUV444, unsupport");
                return rtn;
            }

            // 0xFFFD returns true without running any test, leaving supportAdapterIndex at 0xFFFF.
            if (adapterIndex == 0xFFFD)
            {
                rtn = true;
                return rtn;
            }

            List<AdapterInfo> l = new List<AdapterInfo>();
            // Unlike the H265 check, a failed adapter query ends this check for every index,
            // 0xFFFE included.
            if (!GetVideoAdapterList(l, false))
            {
                DumpLog("[Player] check YUV444, failed to get video adapter");
                return rtn;
            }

            if (!IsVideoAdapterExist(l))
            {
                DumpLog("[Player] check YUV444, no video adapter");
                return rtn;
            }

            // Only 0xFFFE skips the range check; with three adapters, index 3 gives 3 <= 3 and is
            // rejected.
            if ((adapterIndex != 0xFFFE)
                && (((ulong)l.Count()) <= (ulong)adapterIndex))
            {
                DumpLog("[Player] check YUV444, invalid index");
                return rtn;
            }

            List<uint> adapters = new List<uint>();
            // For 0xFFFE only NVIDIA adapters become candidates; if none are listed the loop below
            // never runs and the result is false.
            if (adapterIndex == 0xFFFE)
            {
                foreach (AdapterInfo info in l)
                {
                    if (info.AdapterType == VIDEO_ADAPTER_TYPE.NVIDIA)
                        adapters.Add(info.AdapterIndex);
                }
            }
            else
                adapters.Add(adapterIndex);

            PlayerParam p = new PlayerParam();
            p.CodecType = type;
            // YUV444 colour with the caller's codec, tried at 4K with a null render target and an
            // all-zero range.
            p.ColorFormatType = VIDEO_COLOR_FORMAT_TYPE.YUV444;
            p.RenderParam[0].Target = IntPtr.Zero;
            p.RenderParam[0].Range.SetPos(0, 0, 0, 0);
            p.Test4K = 1;

            foreach (uint u in adapters)
            {
                p.AdapterIndex = u;
                // As in the H265 check, mask 0xFFFF lets Init fall back to 0xFFFD after u, and a
                // success that way still counts for u.
                var ret = Init(p, out IntPtr h, 0xFFFF);
                if (ret != RESULT.SUCCESS)
                {
                    DumpLog(string.Format("[PlayerHw] YUV444, adapter-{0} not support, {1}", u, ret));
                    continue;
                }

                DumpLog(string.Format("[PlayerHw] YUV444, adapter-{0} support", u));
                Release(h);
                rtn = true;
                // Overwritten on each success, so after the loop it holds the last candidate that
                // passed; e.g. NVIDIA adapters 0 and 2 both passing leave 2.
                supportAdapterIndex = u;
            }
            return rtn;
        }
        /// <summary>
        /// init
        /// </summary>
        /// <param name="param">parameters</param>
        /// <param name="handle">output handle, return if init successfully</param>
        /// <param name="mask">refer to EncodeIndicator</param>
        /// <returns>error code</returns>
        public RESULT Init(PlayerParam param, out IntPtr handle, ushort mask = 0xFFFF)
        {
            // Logs the parameters as received, before any check, so rejected calls are recorded
            // too.
            DumpLog(string.Format("[Player] init param, adapter {0}", param.AdapterIndex) +
                string.Format(", codec {0}", param.CodecType) +
                string.Format(", color {0} - {1}", param.ColorFormatType, param.ColorSpaceType) +
                string.Format(", {0} x {1}", param.Width, param.Height) +
                string.Format(", 4k {0}", param.Test4K) +
                string.Format(", mask {0}", mask)
                );

            // Stays ERROR_UNSUPPORT when no candidate adapter is built, which is what the
            // empty-candidate exit below returns.
            RESULT rtn = RESULT.ERROR_UNSUPPORT;
            handle = IntPtr.Zero;

            if (!IsModuleValid())
            {
                rtn = RESULT.ERROR_UNSUPPORT;
                return rtn;
            }

            //refer
            //2 6.1 win7
            //2 10.0+ win10
            if (!Helper.IsWindowsVersionAtLeast(Environment.OSVersion, 6, 1, 0, 0))
            {
                // A running 6.1 or later passes; e.g. 6.0 fails at the minor comparison and is
                // reported as ERROR_OS_UNSUPPORT with a zero handle.
                rtn = RESULT.ERROR_OS_UNSUPPORT;
                return rtn;
            }

            // 0xFFFF is rejected outright; it is the same value IsYUV444Supported reports when no
            // adapter passed.
            if (param.AdapterIndex == 0xFFFF)
            {
                rtn = RESULT.ERROR_INVALID_PARAM;
                return rtn;
            }

            List<AdapterInfo> l = new List<AdapterInfo>();
            // A failed query or empty list is fatal only for a specific index; 0xFFFE and 0xFFFD
            // go on, so with no adapters 0xFFFE can still end with only the CPU entry.
            if (!GetVideoAdapterList(l, false) || !IsVideoAdapterExist(l))
            {
                if (param.AdapterIndex != 0xFFFE && param.AdapterIndex != 0xFFFD)
                {
                    rtn = RESULT.ERROR_NO_VIDEO_ADAPTER;
                    return rtn;
                }
            }

            // Candidates are tried in list order: mask bit 1 adds NVIDIA, 2 AMD, 4 INTEL, and 8
            // appends the CPU entry 0xFFFD last. E.g. 0xFFFE with mask 0x5 over NVIDIA 0 and INTEL
            // 1 gives [0, 1] and no CPU fallback.
            List<uint> adapters = new List<uint>();

            if (param.AdapterIndex == 0xFFFE)
            {
                //NV
                if ((mask & 1) > 0)
                {
                    foreach (AdapterInfo info in l)
                    {
                        if (info.AdapterType == VIDEO_ADAPTER_TYPE.NVIDIA)
                            adapters.Add(info.AdapterIndex);
                    }
                }
                //AMD
                if ((mask & 2) > 0)
                {
                    foreach (AdapterInfo info in l)
                    {
                        if (info.AdapterType == VIDEO_ADAPTER_TYPE.AMD)
                            adapters.Add(info.AdapterIndex);
                    }
                }
                //INTEL
                if ((mask & 4) > 0)
                {
                    foreach (AdapterInfo info in l)
                    {
                        if (info.AdapterType == VIDEO_ADAPTER_TYPE.INTEL)
                            adapters.Add(info.AdapterIndex);
                    }
                }
                //add cpu to last
                if ((mask & 8) > 0)
                    adapters.Add(0xFFFD);
            }
            else if (param.AdapterIndex == 0xFFFD)
            {
                //CPU
                if ((mask & 8) > 0)
                    adapters.Add(0xFFFD);
            }
            else if (param.AdapterIndex < 0xF000)
            {
                // A specific index is added only if it is listed and the mask bit for its type is
                // set; an unlisted index, an unknown type or a masked-out type adds nothing,
                // leaving just the CPU entry when bit 8 is set.
                foreach (AdapterInfo info in l)
                {
                    if (info.AdapterIndex != param.AdapterIndex)
                        continue;

                    if ((info.AdapterType == VIDEO_ADAPTER_TYPE.NVIDIA) && ((mask & 1) > 0))
                    {
                        adapters.Add(info.AdapterIndex);
                        break;
                    }

                    if ((info.AdapterType == VIDEO_ADAPTER_TYPE.AMD) && ((mask & 2) > 0))
                    {
                        adapters.Add(info.AdapterIndex);
                        break;
                    }

                    if ((info.AdapterType == VIDEO_ADAPTER_TYPE.INTEL) && ((mask & 4) > 0))
                    {
                        adapters.Add(info.AdapterIndex);
                        break;
                    }

                    //unknown adapter type
                    break;
                }
                //add cpu to last
                if ((mask & 8) > 0)
                    adapters.Add(0xFFFD);
            }

            // Indexes from 0xF000 up that are neither 0xFFFE nor 0xFFFD, and masks that exclude
            // every candidate, end here with ERROR_UNSUPPORT and a zero handle.
            if (adapters.Count() == 0)
            {
                DumpLog(string.Format("[Player] no availible adapter, encode {0}, {1}", param.AdapterIndex, mask));
                return rtn;
            }
            // Stops at the first success; if all candidates fail, the result is the last attempt's
            // code and the handle is zero.
            foreach (uint u in adapters)
            {
                //change the adapter and try again
                param.AdapterIndex = u;

                //init
                var api = (DllDelegate.VideoPlayerInit)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerInit, typeof(DllDelegate.VideoPlayerInit));
                // The parameters are copied to unmanaged memory for this call only and freed as
                // soon as it returns, whatever the result.
                IntPtr param_ptr = param.GenGlobalPtr();
                rtn = api(_module, param_ptr, ref handle);
                Marshal.FreeHGlobal(param_ptr);
                if (rtn != RESULT.SUCCESS)
                {
                    // Zeroed so that a failed try never leaves a value from the native call in the
                    // out handle.
                    handle = IntPtr.Zero;
                    DumpLog(string.Format("[Player] init fail, {0}, {1}", param.AdapterIndex, rtn));
                    continue;
                }
                // Only successful handles are recorded, under _mutex because every handle method
                // reads _listHandle; the native init itself runs outside the lock.
                _mutex.WaitOne();
                _listHandle.Add(handle);
                _mutex.ReleaseMutex();
                DumpLog(string.Format("[Player] init succ, {0}", param.AdapterIndex));

                //OK
                break;
            }

            return rtn;
        }
        /// <summary>
        /// present video frame
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="data">the binary source data</param>
        /// <param name="dataLen">the length of binary source data</param>
        /// <param name="decodedTime">[out]time in milliseconds for decoded and present</param>
        /// <returns>error code</returns>
        public RESULT PresentVideo(IntPtr objHandle, IntPtr data, uint dataLen, out long decodedTime)
        {
            // ERROR and a zero decodedTime come back for a handle Init did not record or that has
            // since been released.
            RESULT rtn = RESULT.ERROR;
            decodedTime = 0;
            // All handle methods share this one mutex and hold it across the native call, so
            // native calls through one Player never overlap and Release waits for an in-progress
            // present.
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerPresent)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerPresent, typeof(DllDelegate.VideoPlayerPresent));
                rtn = api(objHandle, data, dataLen, ref decodedTime);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// callback decoded data (raw YUV data)
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="enable">enable or disable</param>
        /// <param name="type">callback data format</param>
        /// <returns>error code</returns>
        public RESULT CallbackDecodedRawData(IntPtr objHandle, bool enable, VIDEO_DATA_FORMAT_TYPE type = VIDEO_DATA_FORMAT_TYPE.NV12)
        {
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerCallbackRaw)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerCallbackRaw, typeof(DllDelegate.VideoPlayerCallbackRaw));
                // The bool crosses to native code as a byte, 1 for enable and 0 for disable; the
                // format defaults to NV12.
                rtn = api(objHandle, enable ? (byte)1 : (byte)0, type);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// update render size
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <returns>error code</returns>
        public RESULT UpdateSize(IntPtr objHandle)
        {
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            // Untracked handles get ERROR without any native call, as in the other handle methods.
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerUpdateSize)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerUpdateSize, typeof(DllDelegate.VideoPlayerUpdateSize));
                rtn = api(objHandle);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// get decoder cache frame count (in fact, it's decoded and gpu copied count)
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <returns>cached frame count</returns>
        public uint GetDecoderCacheFrameNum(IntPtr objHandle)
        {
            uint n = 0;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetDecoderCacheFrameNum)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetDecoderCacheFrameNum, typeof(DllDelegate.VideoPlayerGetDecoderCacheFrameNum));
                // The native result code is discarded; n is whatever the call wrote, so 0 cannot
                // be told apart from an untracked handle or a failed call.
                api(objHandle, ref n);
            }
            _mutex.ReleaseMutex();
            return n;
        }
        /// <summary>
        /// get decoder type
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <returns>decoder type</returns>
        public VIDEO_DECODER_TYPE GetDecoderType(IntPtr objHandle)
        {
            // UNKNOWN is returned both for an untracked handle and when the native call leaves t
            // unset.
            VIDEO_DECODER_TYPE t = VIDEO_DECODER_TYPE.UNKNOWN;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetDecoderType)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetDecoderType, typeof(DllDelegate.VideoPlayerGetDecoderType));
                api(objHandle, ref t);
            }
            _mutex.ReleaseMutex();
            return t;
        }
        /// <summary>
        /// get renderer type
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="monitorIndex">monitor index</param>
        /// <returns>renderer type</returns>
        public VIDEO_RENDERER_TYPE GetRendererType(IntPtr objHandle, uint monitorIndex)
        {
            VIDEO_RENDERER_TYPE t = VIDEO_RENDERER_TYPE.UNKNOWN;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetRendererType)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetRendererType, typeof(DllDelegate.VideoPlayerGetRendererType));
                // The native result code is dropped; only the type written into t is returned.
                api(objHandle, monitorIndex, ref t);
            }
            _mutex.ReleaseMutex();
            return t;
        }
        /// <summary>
        /// get output width
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <returns>output width</returns>
        public uint GetOutputWidth(IntPtr objHandle)
        {
            uint n = 0;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetOutputWidth)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetOutputWidth, typeof(DllDelegate.VideoPlayerGetOutputWidth));
                // The result code is ignored, so 0 means an untracked handle, a failed call or a
                // zero width alike.
                api(objHandle, ref n);
            }
            _mutex.ReleaseMutex();
            return n;
        }
        /// <summary>
        /// get output height
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <returns>output height</returns>
        public uint GetOutputHeight(IntPtr objHandle)
        {
            uint n = 0;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetOutputHeight)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetOutputHeight, typeof(DllDelegate.VideoPlayerGetOutputHeight));
                // Same as the width query: the result code is ignored and 0 covers every failure.
                api(objHandle, ref n);
            }
            _mutex.ReleaseMutex();
            return n;
        }
        /// <summary>
        /// set rotate angle
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="monitorIndex">monitor index</param>
        /// <param name="angle">angle</param>
        /// <returns>error code</returns>
        public RESULT Rotate(IntPtr objHandle, uint monitorIndex, VIDEO_ROTATE_ANGLE angle)
        {
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerRotate)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerRotate, typeof(DllDelegate.VideoPlayerRotate));
                // Passes the native result straight through; ERROR only comes from the
                // untracked-handle path.
                rtn = api(objHandle, monitorIndex, angle);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// get rotate angle
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="monitorIndex">monitor index</param>
        /// <returns>angle</returns>
        public VIDEO_ROTATE_ANGLE GetRotationAngle(IntPtr objHandle, uint monitorIndex)
        {
            // DEGREE_0 doubles as the value for an untracked handle, so it does not separate a
            // rejected handle from an unrotated one.
            VIDEO_ROTATE_ANGLE n = VIDEO_ROTATE_ANGLE.DEGREE_0;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetRotationAngle)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetRotationAngle, typeof(DllDelegate.VideoPlayerGetRotationAngle));
                api(objHandle, monitorIndex, ref n);
            }
            _mutex.ReleaseMutex();
            return n;
        }
        /// <summary>
        /// detach/delete render target
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="monitorIndex">monitor index</param>
        /// <returns>error code</returns>
        public RESULT DetachRenderTarget(IntPtr objHandle, uint monitorIndex)
        {
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerDetachRenderTarget)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerDetachRenderTarget, typeof(DllDelegate.VideoPlayerDetachRenderTarget));
                // The native result is returned unchanged for tracked handles.
                rtn = api(objHandle, monitorIndex);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// attach render target
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="monitorIndex">monitor index</param>
        /// <param name="target">render target, it's a HWND if under WinForm/WPF application</param>
        /// <param name="forceGDIRender">output on GDI desktop or not</param> 
        /// <returns>error code</returns>
        public RESULT AttachRenderTarget(IntPtr objHandle, uint monitorIndex, IntPtr target, byte forceGDIRender = 0)
        {
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerAttachRenderTarget)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerAttachRenderTarget, typeof(DllDelegate.VideoPlayerAttachRenderTarget));
                // forceGDIRender is passed on as a raw byte, so any nonzero value reaches native
                // code as given.
                rtn = api(objHandle, monitorIndex, target, forceGDIRender);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// set render range
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        /// <param name="monitorIndex">monitor index</param>
        /// <param name="rect">render area</param>
        /// <returns>error code</returns>
        public RESULT SetRenderRange(IntPtr objHandle, uint monitorIndex, VideoRect rect)
        {
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerSetRenderRange)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerSetRenderRange, typeof(DllDelegate.VideoPlayerSetRenderRange));
                // The rectangle is copied to unmanaged memory only for the duration of the call
                // and freed before the mutex is released.
                IntPtr range_ptr = rect.GenGlobalPtr();
                rtn = api(objHandle, monitorIndex, range_ptr);
                Marshal.FreeHGlobal(range_ptr);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }

        /// <summary>
        /// get video frame changed size
        /// </summary>
        /// <param name="objHandle"></param>
        /// <param name="width"></param>
        /// <param name="height"></param>
        /// <returns></returns>
        public RESULT GetChangedSize(IntPtr objHandle, out uint width, out uint height)
        {
            // Both sizes start at 0, so an untracked handle yields ERROR with 0 x 0.
            width = 0;
            height = 0;
            RESULT rtn = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerGetChangedSize)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerGetChangedSize, typeof(DllDelegate.VideoPlayerGetChangedSize));
                rtn = api(objHandle, ref width, ref height);
            }
            _mutex.ReleaseMutex();
            return rtn;
        }
        /// <summary>
        /// release
        /// </summary>
        /// <param name="objHandle">handle of the decode object</param>
        public void Release(IntPtr objHandle)
        {
            _mutex.WaitOne();
            // Only tracked handles reach the native release, so releasing twice, or releasing a
            // handle this Player never recorded, does nothing.
            if (_listHandle.Contains(objHandle))
            {
                var api = (DllDelegate.VideoPlayerRelease)Marshal.GetDelegateForFunctionPointer(_interface.VideoPlayerRelease, typeof(DllDelegate.VideoPlayerRelease));
                api(objHandle);
                // Removed after the native release while still under the mutex, so no other method
                // can use the handle in between.
                _listHandle.Remove(objHandle);
            }
            _mutex.ReleaseMutex();
        }
    }
}
