/*
 * Wraps the native capture source. Base creates it with state, device, property, encoded-data,
 * error and log callbacks. Start passes a capture configuration, and Mute toggles muting on it.
 * Encoded audio reaches callers only through the encoded-data callback, which Base forwards with
 * its two timestamps.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace PelreRia
{
    unsafe internal class Source : Base
    {
        public Source(Action<DEVICE_STATUS_TYPE> cbStateChanged,
                        Action<string> cbDeviceAdded, Action<string> cbDeviceRemoved,
                        Action<DEVICE_DATAFLOW, DEVICE_ROLE, string> cbDefaultDeviceChanged,
                        Action<PropertyKey> cbPropertyValueChanged,
                        Action<IntPtr, uint, Int64, Int64> cbEncodedData,
                        Action<RESULT> cbError,
                        Action<string> cbLog)
            : base(TYPE.Source, cbStateChanged, cbDeviceAdded, cbDeviceRemoved, cbDefaultDeviceChanged, cbPropertyValueChanged, cbEncodedData, null, cbError, cbLog)
        {

        }

        public override void Dispose()
        {
            base.Dispose();
        }

        // 开始采集
        public RESULT Start(AudioSourceParam sourceParam)
        {
            RESULT rt = RESULT.ERROR_DLL;
            if (!IsModuleValid())
            {
                DumpLog("module has not been loaded.");
            }
            else
            {
                DllDelegate.SourceStart func = Marshal.GetDelegateForFunctionPointer(_interface.SourceStart, typeof(DllDelegate.SourceStart)) as DllDelegate.SourceStart;
                // The parameters are copied into an unmanaged block that is freed as soon as
                // SourceStart returns.
                IntPtr param = sourceParam.GenGlobalPtr();
                rt = func(_object, param);
                Marshal.FreeHGlobal(param);
            }
            return rt;
        }

        // 设置静音
        public RESULT Mute(bool mute)
        {
            RESULT rt = RESULT.ERROR_DLL;
            if (!IsModuleValid())
            {
                DumpLog("module has not been loaded.");
            }
            else
            {
                DllDelegate.SourceMute func = Marshal.GetDelegateForFunctionPointer(_interface.SourceMute, typeof(DllDelegate.SourceMute)) as DllDelegate.SourceMute;
                // The native result is returned as is; only a failed module check produces
                // ERROR_DLL here without a native call.
                rt = func(_object, mute);
            }
            return rt;
        }
    }
}
