/*
 * Wraps a native video capture-and-encode library: each public method turns a function pointer
 * held in the inherited _interface into a delegate and calls it. Init builds an ordered list of
 * candidate encoding adapters from the enumerated adapters and a bit mask, tries them in turn, and
 * records the first handle the native side creates in _listHandle. Every later per-handle call
 * runs under _mutex and reaches native code only while the handle is still in that list, so a
 * handle must come from Init and stops working after Release or Dispose. GetMonitorList and
 * GetWebCamList enumerate devices without needing a handle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace AlbeNix
{
    /// <summary>
    /// Keeps no state of its own; it relies on _interface, _module, _mutex and _listHandle from
    /// Base, and Init must succeed before any handle-taking method does anything.
    /// </summary>
    public class Source : Base
    {
        /// <summary>
        /// Passes null as the fourth Base callback, so only the log, encoded-data and error
        /// callbacks are supplied by the caller.
        /// </summary>
        public Source(bool exMode, Action<string> cbLog, Action<IntPtr, IntPtr, uint, long, long, int> cbEncodedData, Action<IntPtr, RESULT> cbError) : base(exMode, cbLog, cbEncodedData, null, cbError)
        {
        }

        /// <summary>
        /// Releases every handle Init created and not yet passed to Release, so native capture
        /// objects do not outlive this wrapper.
        /// </summary>
        public override void Dispose()
        {
            // If the interface or its release entry point is missing, the handle list is left
            // untouched and only base.Dispose runs.
            if (_interface != null && _interface.VideoSourceRelease != IntPtr.Zero)
            {
                DllDelegate.VideoSourceRelease release = (DllDelegate.VideoSourceRelease)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceRelease, typeof(DllDelegate.VideoSourceRelease));
                // The mutex is held across all native releases so no concurrent getter or Release
                // can use a handle while it is being freed.
                _mutex.WaitOne();
                foreach (IntPtr handle in _listHandle)
                {
                    release(handle);
                }
                // Clearing the list makes every later per-handle call fall through to its default
                // return value instead of touching freed handles.
                _listHandle.Clear();
                _mutex.ReleaseMutex();
            }
            // Base cleanup runs last, after the handles that depend on the loaded module are gone.
            base.Dispose();
        }

        /// <summary>
        /// 获取视频适配器显示器列表
        /// </summary>
        /// <param name="adapterIndex">适配器索引</param>
        /// <param name="listMonitor">(output)显示器列表</param>
        /// <returns>获取成功与否</returns>
        public bool GetMonitorList(uint adapterIndex, List<MonitorInfo> listMonitor)
        {
            // Returns false when the output list is null or the native EnumMonitor entry point is
            // unavailable.
            bool ret = false;
            if (listMonitor != null)
            {
                DllDelegate.EnumMonitor enumMonitor = null;
                if (_interface != null && _interface.EnumMonitor != IntPtr.Zero)
                {
                    enumMonitor = (DllDelegate.EnumMonitor)Marshal.GetDelegateForFunctionPointer(_interface.EnumMonitor, typeof(DllDelegate.EnumMonitor));
                }

                if (enumMonitor != null)
                {
                    // Two-call pattern: the first call with a null buffer only reports the count
                    // in num, and the second fills a buffer sized from that count.
                    uint num = 0;
                    //call 1st to get the number of monitor
                    enumMonitor(adapterIndex, IntPtr.Zero, ref num);
                    // Zero monitors skips allocation entirely but still counts as success, leaving
                    // the list unchanged.
                    if (num != 0)
                    {
                        // Buffer holds num back-to-back structures; for example num = 3 gives
                        // entries at offsets 0, 1×size and 2×size, which is exactly what the loop
                        // below reads.
                        IntPtr ptr0 = Marshal.AllocHGlobal((int)((uint)Marshal.SizeOf(typeof(MonitorInfo)) * num));
                        //call 2nd to get the list of monitor
                        enumMonitor(adapterIndex, ptr0, ref num);
                        // num may have been updated by the second call, and results are appended,
                        // so entries already in listMonitor are kept.
                        for (int i = 0; i < num; ++i)
                        {
                            IntPtr ptr1 = new IntPtr(ptr0.ToInt64() + (i * Marshal.SizeOf(typeof(MonitorInfo))));
                            listMonitor.Add((MonitorInfo)Marshal.PtrToStructure(ptr1, typeof(MonitorInfo)));
                        }
                        Marshal.FreeHGlobal(ptr0);
                    }
                    // Success means the native call was made, not that any monitor was found.
                    ret = true;
                }
            }
            return ret;
        }

        /// <summary>
        /// 获取web摄像头列表
        /// </summary>
        /// <param name="webCamIndex">webCam索引</param>
        /// <param name="listWebCam">(output)webCam列表</param>
        /// <returns>获取成功与否</returns>
        public bool GetWebCamList(uint webCamIndex, List<WebCamInfo> listWebCam)
        {
            // Same count-then-fill pattern as GetMonitorList; the enumeration takes no index, so
            // all webcams the native side reports are appended to listWebCam.
            bool ret = false;
            if (listWebCam != null)
            {
                DllDelegate.EnumWebCam enumWebCam = null;
                if (_interface != null && _interface.EnumWebCam != IntPtr.Zero)
                {
                    enumWebCam = (DllDelegate.EnumWebCam)Marshal.GetDelegateForFunctionPointer(_interface.EnumWebCam, typeof(DllDelegate.EnumWebCam));
                }

                if (enumWebCam != null)
                {
                    uint num = 0;
                    //call 1st to get the number of SRV_WEBCAM_INFO_t
                    enumWebCam(IntPtr.Zero, ref num);
                    if (num != 0)
                    {
                        // Unmanaged buffer sized for num WebCamInfo entries; it is freed after the
                        // entries are copied into managed structures.
                        IntPtr ptr0 = Marshal.AllocHGlobal((int)((uint)Marshal.SizeOf(typeof(WebCamInfo)) * num));
                        //call 2nd to get the list of SRV_WEBCAM_INFO_t
                        enumWebCam(ptr0, ref num);
                        for (int i = 0; i < num; ++i)
                        {
                            IntPtr ptr1 = new IntPtr(ptr0.ToInt64() + (i * Marshal.SizeOf(typeof(WebCamInfo))));
                            listWebCam.Add((WebCamInfo)Marshal.PtrToStructure(ptr1, typeof(WebCamInfo)));
                        }
                        Marshal.FreeHGlobal(ptr0);
                    }
                    // Returns true even when no webcam exists; false only for a null list or a
                    // missing entry point.
                    ret = true;
                }
            }
            return ret;
        }

        /// <summary>
        /// 初始化
        /// </summary>
        /// <param name="param">初始参数</param>
        /// <param name="objHandle">（out）视频捕捉句柄</param>
        /// <param name="mask">视频编码适配器白名单，用于实现适配器切换</param>
        /// <returns>初始化成功与否</returns>
        public RESULT Init(SourceParam param, out IntPtr objHandle, ushort mask = 0xFFFF)
        {
            //check params
            if (param.CaptorType == VIDEO_SOURCE_CAPTOR_TYPE.MONITOR)
            {
                // At most 16 monitor slots are logged; an AdapterIndex of 0xFFFF marks the end of
                // the used slots.
                for (int i = 0; i < 16; ++i)
                {
                    if (param.CaptMonitorParam[i].AdapterIndex == 0xFFFF)
                    {
                        break;
                    }
                    DumpLog($"[Source] init param, capt monitor '{param.CaptMonitorParam[i].AdapterIndex}'-'{param.CaptMonitorParam[i].MonitorDeviceName}'");
                }
            }
            else if (param.CaptorType == VIDEO_SOURCE_CAPTOR_TYPE.WEBCAM)
            {
                DumpLog($"[Source] init param, capt webcam '{param.CaptWebCamParam.Index}'");
            }

            DumpLog($"[Source] init param, adapter {param.EncodeParam.AdapterIndex}" +
                $", codec {param.EncodeParam.CodecType}" +
                $", color {param.EncodeParam.ColorFormatType} - {param.EncodeParam.ColorSpaceType}" +
                $", csc {param.ForceCscWithIpp}" +
                $", 4k {param.Test4K}" +
                $", sw-dxgi {param.EnableSwCaptorDxgi}" +
                $", sw-layer {param.GdiIncludeLayeredWindows}" +
                $", mask {mask}");

            // Stays ERROR_UNSUPPORT when no candidate adapter is found, since the try loop below
            // then never runs.
            RESULT ret = RESULT.ERROR_UNSUPPORT;
            objHandle = IntPtr.Zero;
            // Module validity is checked before any adapter work because every later step calls
            // into the native interface.
            if (!IsModuleValid())
            {
                ret = RESULT.ERROR_UNSUPPORT;
            }
            else if (!Helper.IsWindowsVersionAtLeast(Environment.OSVersion, 6, 1, 0, 0))
            {
                ret = RESULT.ERROR_OS_UNSUPPORT;
            }
            else
            {
                List<AdapterInfo> listAdapter = new List<AdapterInfo>();
                // When adapter enumeration fails, the encode adapter is forced to 0xFFFD, which
                // below selects only the software candidate (if mask bit 8 is set).
                if (!GetVideoAdapterList(listAdapter, false))
                {
                    param.EncodeParam.AdapterIndex = 0xFFFD;
                }

                //check birds in hand
                if (param.CaptorType == VIDEO_SOURCE_CAPTOR_TYPE.MONITOR)
                {
                    // Scans slots up to the 0xFFFF terminator: any index at or above 0xF000 is
                    // invalid, and if the first slot is already the terminator no monitor is
                    // enabled. For example [0, 0xFFFF] passes, [0xFFFF] is "all disabled", and [1,
                    // 0xF001] is invalid.
                    bool bHasInvalidIndex = false;
                    // Starts true and is cleared by the first real slot, so it stays true only
                    // when no slot precedes the terminator.
                    bool bHasDisabledMonitor = true;
                    foreach (CaptMonitorParam c in param.CaptMonitorParam)
                    {
                        if (c.AdapterIndex == 0xFFFF)
                        {
                            break;
                        }
                        if (c.AdapterIndex >= 0xF000)
                        {
                            bHasInvalidIndex = true;
                            break;
                        }
                        bHasDisabledMonitor = false;
                    }

                    if (bHasInvalidIndex)
                    {
                        DumpLog("[Source] invalid capt index");
                        ret = RESULT.ERROR_INVALID_PARAM;
                        return ret;
                    }
                    if (bHasDisabledMonitor)
                    {
                        DumpLog("[Source] capt index all disabled");
                        ret = RESULT.ERROR_INVALID_PARAM;
                        return ret;
                    }
                }

                List<uint> listAdapterIndex = new List<uint>();
                // Marker pushed into the candidate list to request the software encoding path; it
                // equals the 0xFFFD value handled below.
                const uint DUMY_ADAPTER_FOR_SW_OPR = 0xFFFD;
                // Mask bits choose allowed encoders: 1 NVIDIA, 2 AMD, 4 INTEL, 8 software. With
                // 0xFFFE the capture adapter comes first if its type is allowed, then other
                // NVIDIA, AMD and INTEL adapters, then software. Example: mask 0x000D with an AMD
                // capture adapter yields NVIDIA adapters, INTEL adapters, then 0xFFFD.
                if (param.EncodeParam.AdapterIndex == 0xFFFE)//采集端已知
                {
                    //先找采集端的 adapter type 是否在白名单
                    foreach (AdapterInfo a in listAdapter)
                    {
                        // Only the first capture slot decides which adapter is preferred for
                        // encoding.
                        if (a.AdapterIndex == param.CaptMonitorParam[0].AdapterIndex)
                        {
                            if (a.AdapterType == VIDEO_ADAPTER_TYPE.NVIDIA && ((mask & 1) > 0))
                            {
                                listAdapterIndex.Add(a.AdapterIndex);
                            }
                            else if (a.AdapterType == VIDEO_ADAPTER_TYPE.AMD && ((mask & 2) > 0))
                            {
                                listAdapterIndex.Add(a.AdapterIndex);
                            }
                            else if (a.AdapterType == VIDEO_ADAPTER_TYPE.INTEL && ((mask & 4) > 0))
                            {
                                listAdapterIndex.Add(a.AdapterIndex);
                            }
                            // Stops at the matching adapter even when its type is not allowed, so
                            // a disallowed capture adapter is simply skipped.
                            break;
                        }
                    }

                    //把其它 type 的白名单 add 到列表
                    if ((mask & 1) > 0)
                    {
                        // The capture adapter is excluded here so it is never added twice.
                        foreach (AdapterInfo a in listAdapter)
                        {
                            if (a.AdapterIndex != param.CaptMonitorParam[0].AdapterIndex && a.AdapterType == VIDEO_ADAPTER_TYPE.NVIDIA)
                            {
                                listAdapterIndex.Add(a.AdapterIndex);
                            }
                        }
                    }
                    if ((mask & 2) > 0)
                    {
                        foreach (AdapterInfo a in listAdapter)
                        {
                            if (a.AdapterIndex != param.CaptMonitorParam[0].AdapterIndex && a.AdapterType == VIDEO_ADAPTER_TYPE.AMD)
                            {
                                listAdapterIndex.Add(a.AdapterIndex);
                            }
                        }
                    }
                    if ((mask & 4) > 0)
                    {
                        foreach (AdapterInfo a in listAdapter)
                        {
                            if (a.AdapterIndex != param.CaptMonitorParam[0].AdapterIndex && a.AdapterType == VIDEO_ADAPTER_TYPE.INTEL)
                            {
                                listAdapterIndex.Add(a.AdapterIndex);
                            }
                        }
                    }
                    //最后再把 SW 插入列表
                    if ((mask & 8) > 0)
                    {
                        listAdapterIndex.Add(DUMY_ADAPTER_FOR_SW_OPR);
                    }
                }
                else if (param.EncodeParam.AdapterIndex == 0xFFFD)
                {
                    //把 SW 插入列表
                    if ((mask & 8) > 0)
                    {
                        // Software is the only candidate here; without mask bit 8 the list stays
                        // empty and Init fails.
                        listAdapterIndex.Add(DUMY_ADAPTER_FOR_SW_OPR);
                    }
                }
                else if (param.EncodeParam.AdapterIndex < 0xF000)//自定义适配器
                {
                    //先把自定义适配器加入列表
                    foreach (AdapterInfo a in listAdapter)
                    {
                        // A caller-chosen adapter is used only if enumeration reported it with a
                        // nonzero AdapterType; otherwise only the software fallback can follow.
                        if (a.AdapterIndex == param.EncodeParam.AdapterIndex && a.AdapterType != 0)
                        {
                            listAdapterIndex.Add(param.EncodeParam.AdapterIndex);
                            break;
                        }
                    }
                    //再把 SW 插入列表
                    if ((mask & 8) > 0)
                    {
                        listAdapterIndex.Add(DUMY_ADAPTER_FOR_SW_OPR);
                    }
                }

                // Reached for an empty mask selection or any encode index from 0xF000 to 0xFFFC
                // (except 0xFFFD and 0xFFFE) or 0xFFFF, which no branch above handles.
                if (listAdapterIndex.Count() == 0)
                {
                    DumpLog($"[Source] no availible adapter, capt {param.CaptMonitorParam[0].AdapterIndex}, encode {param.EncodeParam.AdapterIndex}, {mask}");
                }
                else
                {
                    // Candidates are tried in list order, so the order built above is the
                    // preference order, and the returned RESULT is that of the last attempt.
                    foreach (uint adapter in listAdapterIndex)
                    {
                        // The candidate is written into the parameters before they are marshalled,
                        // so the native side sees the adapter being tried.
                        param.EncodeParam.AdapterIndex = adapter;
                        DllDelegate.VideoSourceInit init = (DllDelegate.VideoSourceInit)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceInit, typeof(DllDelegate.VideoSourceInit));
                        // Parameters are copied to unmanaged memory for each attempt and freed
                        // right after the call, whatever its result.
                        IntPtr ptrParam = param.GenGlobalPtr();
                        ret = init(_module, ptrParam, ref objHandle);
                        Marshal.FreeHGlobal(ptrParam);

                        // Any nonzero RESULT counts as failure; the handle is reset so a failed
                        // attempt never leaks a stale value to the caller.
                        if (ret != 0)
                        {
                            objHandle = IntPtr.Zero;
                            DumpLog($"[Source] init fail, {param.EncodeParam.AdapterIndex}, {ret}");
                        }
                        else
                        {
                            // Only successful handles are recorded; this list is what every other
                            // per-handle method and Dispose check.
                            _mutex.WaitOne();
                            _listHandle.Add(objHandle);
                            _mutex.ReleaseMutex();
                            DumpLog($"[Source] init succ, {param.EncodeParam.AdapterIndex}");
                            break;
                        }
                    }
                }
            }
            // On success objHandle holds the tracked handle; on every failure path it is
            // IntPtr.Zero.
            return ret;
        }

        /// <summary>
        /// 输出采集源宽度
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>采集源宽度</returns>
        public uint GetSourceWidth(IntPtr objHandle)
        {
            uint ret = 0;
            _mutex.WaitOne();
            // Unknown or already released handles return 0; the native query runs while the mutex
            // is held so Release cannot free the handle mid-call.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetSourceWidth get = (DllDelegate.VideoSourceGetSourceWidth)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetSourceWidth, typeof(DllDelegate.VideoSourceGetSourceWidth));
                get(objHandle, ref ret);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 输出采集源高度
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>采集源高度</returns>
        public uint GetSourceHeight(IntPtr objHandle)
        {
            uint ret = 0;
            _mutex.WaitOne();
            // Same guard as GetSourceWidth; 0 means the handle was not tracked or the native call
            // left the value unset.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetSourceHeight get = (DllDelegate.VideoSourceGetSourceHeight)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetSourceHeight, typeof(DllDelegate.VideoSourceGetSourceHeight));
                get(objHandle, ref ret);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 获取输出图像宽度
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>输出图像宽度</returns>
        public uint GetOutputWidth(IntPtr objHandle)
        {
            uint ret = 0;
            _mutex.WaitOne();
            // Output size may differ from source size; both are read from the native object, and 0
            // is returned for an untracked handle.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetOutputWidth get = (DllDelegate.VideoSourceGetOutputWidth)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetOutputWidth, typeof(DllDelegate.VideoSourceGetOutputWidth));
                get(objHandle, ref ret);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 获取输出图像高度
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>输出图像高度</returns>
        public uint GetOutputHeight(IntPtr objHandle)
        {
            uint ret = 0;
            _mutex.WaitOne();
            // Returns 0 for an untracked handle, following the same locked lookup as the other
            // getters.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetOutputHeight get = (DllDelegate.VideoSourceGetOutputHeight)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetOutputHeight, typeof(DllDelegate.VideoSourceGetOutputHeight));
                get(objHandle, ref ret);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 启动捕捉
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>启动捕捉成功与否</returns>
        public RESULT Start(IntPtr objHandle)
        {
            RESULT ret = RESULT.ERROR;
            _mutex.WaitOne();
            // An untracked handle yields RESULT.ERROR without calling native code.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceStart start = (DllDelegate.VideoSourceStart)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceStart, typeof(DllDelegate.VideoSourceStart));
                ret = start(objHandle);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 申请强刷视频关键帧
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>申请强刷关键帧成功与否</returns>
        public RESULT ForceKeyFrame(IntPtr objHandle)
        {
            RESULT ret = RESULT.ERROR;
            _mutex.WaitOne();
            // Untracked handles get RESULT.ERROR; otherwise the native result is returned
            // unchanged.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceForceKeyFrame force = (DllDelegate.VideoSourceForceKeyFrame)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceForceKeyFrame, typeof(DllDelegate.VideoSourceForceKeyFrame));
                ret = force(objHandle);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 控制鼠标图标显示
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <param name="enable">启用/禁用鼠标显示</param>
        /// <returns>控制鼠标图标显示成功与否</returns>
        public RESULT ShowCursor(IntPtr objHandle, bool enable)
        {
            RESULT ret = RESULT.ERROR;
            _mutex.WaitOne();
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceShowCursor cur = (DllDelegate.VideoSourceShowCursor)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceShowCursor, typeof(DllDelegate.VideoSourceShowCursor));
                // The native function takes a byte flag, so the bool is passed as 1 or 0.
                ret = cur(objHandle, (byte)(enable ? 1 : 0));
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 获取视频编码器中帧数量
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>缓存帧数量</returns>
        public uint GetEncoderCacheFrameNum(IntPtr objHandle)
        {
            uint count = 0;
            _mutex.WaitOne();
            // Returns 0 both for an untracked handle and for an empty encoder cache.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetEncoderCacheFrameNum get = (DllDelegate.VideoSourceGetEncoderCacheFrameNum)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetEncoderCacheFrameNum, typeof(DllDelegate.VideoSourceGetEncoderCacheFrameNum));
                get(objHandle, ref count);
            }
            _mutex.ReleaseMutex();
            return count;
        }

        /// <summary>
        /// 获取实际输出捕捉器类型
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>视频捕捉类型</returns>
        public VIDEO_CAPTOR_TYPE GetCaptorType(IntPtr objHandle)
        {
            VIDEO_CAPTOR_TYPE ret = VIDEO_CAPTOR_TYPE.UNKNOWN;
            _mutex.WaitOne();
            // UNKNOWN is returned for an untracked handle, or when the native call leaves the
            // value unchanged.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetCaptorType get = (DllDelegate.VideoSourceGetCaptorType)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetCaptorType, typeof(DllDelegate.VideoSourceGetCaptorType));
                get(objHandle, ref ret);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 获取实际输出编码器类型
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        /// <returns>视频编码类型</returns>
        public VIDEO_ENCODER_TYPE GetEncoderType(IntPtr objHandle)
        {
            VIDEO_ENCODER_TYPE ret = VIDEO_ENCODER_TYPE.UNKNOWN;
            _mutex.WaitOne();
            // Reports the encoder actually chosen, which after Init's fallback loop can be
            // software rather than the requested adapter.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceGetEncoderType get = (DllDelegate.VideoSourceGetEncoderType)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceGetEncoderType, typeof(DllDelegate.VideoSourceGetEncoderType));
                get(objHandle, ref ret);
            }
            _mutex.ReleaseMutex();
            return ret;
        }

        /// <summary>
        /// 释放接口
        /// </summary>
        /// <param name="objHandle">视频捕捉句柄</param>
        public void Release(IntPtr objHandle)
        {
            _mutex.WaitOne();
            // Releasing an untracked handle does nothing, so calling Release twice with the same
            // handle is harmless.
            if (_listHandle.Contains(objHandle))
            {
                DllDelegate.VideoSourceRelease release = (DllDelegate.VideoSourceRelease)Marshal.GetDelegateForFunctionPointer(_interface.VideoSourceRelease, typeof(DllDelegate.VideoSourceRelease));
                release(objHandle);
                // Removal happens under the same lock as the native release, so later calls with
                // this handle fall through to their default results.
                _listHandle.Remove(objHandle);
            }
            _mutex.ReleaseMutex();
        }
    }
}
