using System;
using System.Runtime.InteropServices;

using static PelreRia.Constant;

namespace PelreRia
{
    /// <summary>
    /// The function table that PelreRiaCtrl.dll hands out through SracGetInterface.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal class DllInterface
    {
        public IntPtr ReleaseInterface;

        public IntPtr SourceCreate;
        public IntPtr SourceRelease;
        public IntPtr SourceEnumDevice;
        public IntPtr SourceStart;
        public IntPtr SourceMute;

        public IntPtr PlayerCreate;
        public IntPtr PlayerRelease;
        public IntPtr PlayerEnumDevice;
        public IntPtr PlayerStart;
        public IntPtr PlayerPresent;

        public IntPtr NotifierCreate;
        public IntPtr NotifierRelease;
        public IntPtr NotifierInit;
    }

    internal static class DllDelegate
    {
        // callbacks; param is the GCHandle of the Base object
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackStateChanged(DEVICE_STATUS_TYPE newState, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackDeviceAdded(IntPtr deviceId, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackDeviceRemoved(IntPtr deviceId, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackDefaultDeviceChanged(DEVICE_DATAFLOW dataFlow, DEVICE_ROLE role, IntPtr newDefaultDeviceId, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackPropertyValueChanged(IntPtr key, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackEncodedData(IntPtr data, uint dataLen, Int64 llCaptStartTime, Int64 llEncodeStartTime, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackDecodedData(IntPtr data, uint dataLen, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackError(RESULT result, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackLog(IntPtr msg, IntPtr param);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void ReleaseInterface(IntPtr handle);

        // source
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT SourceCreate(ref IntPtr source,
                                            CallbackStateChanged cbStateChanged,
                                            CallbackDeviceAdded cbDeviceAdded, CallbackDeviceRemoved cbDeviceRemoved,
                                            CallbackDefaultDeviceChanged cbDefaultDeviceChanged,
                                            CallbackPropertyValueChanged cbPropertyValueChanged,
                                            CallbackEncodedData cbEncodedData,
                                            CallbackError cbError, CallbackLog cbLog,
                                            IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void SourceRelease(IntPtr source);
        /// <summary>
        /// With a null buffer only count is set, and ERROR_MORE_DATA returned.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT SourceEnumDevice(IntPtr source, uint stateMask, IntPtr devices, ref uint count);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT SourceStart(IntPtr source, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT SourceMute(IntPtr source, bool mute);

        // player
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT PlayerCreate(ref IntPtr player,
                                            CallbackStateChanged cbStateChanged,
                                            CallbackDeviceAdded cbDeviceAdded, CallbackDeviceRemoved cbDeviceRemoved,
                                            CallbackDefaultDeviceChanged cbDefaultDeviceChanged,
                                            CallbackPropertyValueChanged cbPropertyValueChanged,
                                            CallbackDecodedData cbDecodedData,
                                            CallbackLog cbLog,
                                            IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void PlayerRelease(IntPtr player);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT PlayerEnumDevice(IntPtr player, uint stateMask, IntPtr devices, ref uint count);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT PlayerStart(IntPtr player, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT PlayerPresent(IntPtr player, IntPtr data, uint dataLen);

        // notifier
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT NotifierCreate(ref IntPtr notifier,
                                              CallbackDeviceAdded cbDeviceAdded, CallbackDeviceRemoved cbDeviceRemoved,
                                              CallbackDefaultDeviceChanged cbDefaultDeviceChanged,
                                              CallbackLog cbLog,
                                              IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void NotifierRelease(IntPtr notifier);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT NotifierInit(IntPtr notifier);
    }

    /// <summary>
    /// One audio endpoint as the enumerate functions list it; strings hold at most AUDIO_STR_LEN
    /// characters.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct AudioDeviceInfo
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = AUDIO_STR_LEN)]
        public string Id;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = AUDIO_STR_LEN)]
        public string Name;
        public DEVICE_TYPE Type;
        public DEVICE_STATUS_TYPE State;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class AudioSourceParam
    {
        public CAPTOR_TYPE CaptorType;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = AUDIO_STR_LEN)]
        public string DeviceId;
        public SAMPLE_RATE_TYPE SampleRate;
        public CHANNEL_TYPE Channel;
        public CODEC_TYPE Codec;
        public ENCODE_APPLICATION_TYPE Application;
        public ENCODE_BANDWIDTH_TYPE Bandwidth;
        public ENCODE_SIGNAL_TYPE Signal;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class AudioPlayerParam
    {
        public RENDERER_TYPE RendererType;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = AUDIO_STR_LEN)]
        public string DeviceId;
        public SAMPLE_RATE_TYPE SampleRate;
        public CHANNEL_TYPE Channel;
        public CODEC_TYPE Codec;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }
}
