/*
 * Wraps the native device notifier, which is created with only device-arrival, removal,
 * default-device-change and log callbacks. Init is called after construction to start it.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;

namespace PelreRia
{
    unsafe internal class Notifier : Base
    {
        public Notifier(Action<string> cbDeviceAdded,
                        Action<string> cbDeviceRemoved,
                        Action<DEVICE_DATAFLOW, DEVICE_ROLE, string> cbDefaultDeviceChanged,
                        Action<string> cbLog)
            : base(TYPE.Notifier, null, cbDeviceAdded, cbDeviceRemoved, cbDefaultDeviceChanged, null, null, null, null, cbLog)
        {

        }

        public override void Dispose()
        {
            base.Dispose();
        }

        // 初始化，等待回调
        public RESULT Init()
        {
            RESULT rt = RESULT.ERROR_DLL;
            if (!IsModuleValid())
            {
                DumpLog("module has not been loaded.");
            }
            else
            {
                var func = Marshal.GetDelegateForFunctionPointer(_interface.NotifierInit, typeof(DllDelegate.NotifierInit)) as DllDelegate.NotifierInit;
                rt = func(_object);
            }
            return rt;
        }
    }
}
