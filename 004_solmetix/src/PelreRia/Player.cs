/*
 * Wraps the native player object. Base creates it with state, device, property, decoded-data and
 * log callbacks. Start hands the native side an output configuration, and Present forwards audio
 * buffers to it. Each call returns ERROR_DLL when the module failed to load.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace PelreRia
{
    unsafe internal class Player : Base
    {
        public Player(Action<DEVICE_STATUS_TYPE> cbStateChanged,
                        Action<string> cbDeviceAdded, Action<string> cbDeviceRemoved,
                        Action<DEVICE_DATAFLOW, DEVICE_ROLE, string> cbDefaultDeviceChanged,
                        Action<PropertyKey> cbPropertyValueChanged,
                        Action<IntPtr, uint> cbDecodedData,
                        Action<string> cbLog)
            : base(TYPE.Player, cbStateChanged, cbDeviceAdded, cbDeviceRemoved, cbDefaultDeviceChanged, cbPropertyValueChanged, null, cbDecodedData, null, cbLog)
        {

        }

        public override void Dispose()
        {
            base.Dispose();
        }

        // 开始输出音频
        public RESULT Start(AudioPlayerParam playerParam)
        {
            RESULT rt = RESULT.ERROR_DLL;
            if (!IsModuleValid())
            {
                DumpLog("module has not been loaded.");
            }
            else
            {
                DllDelegate.PlayerStart func = Marshal.GetDelegateForFunctionPointer(_interface.PlayerStart, typeof(DllDelegate.PlayerStart)) as DllDelegate.PlayerStart;
                // GenGlobalPtr builds an unmanaged copy of the parameters, which is freed right
                // after the call, so the block exists only while PlayerStart runs.
                IntPtr param = playerParam.GenGlobalPtr();
                rt = func(_object, param);
                Marshal.FreeHGlobal(param);
            }
            return rt;
        }

        // 发送音频流
        public RESULT Present(IntPtr data, uint dataLen)
        {
            RESULT rt = RESULT.ERROR_DLL;
            if (!IsModuleValid())
            {
                DumpLog("module has not been loaded.");
            }
            else
            {
                var func = Marshal.GetDelegateForFunctionPointer(_interface.PlayerPresent, typeof(DllDelegate.PlayerPresent)) as DllDelegate.PlayerPresent;
                // The caller's pointer and length go to the native side unchanged; no copy is made
                // here.
                rt = func(_object, data, dataLen);
            }
            return rt;
        }
    }
}
