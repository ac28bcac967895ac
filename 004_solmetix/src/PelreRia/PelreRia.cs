/*
 * Declares the shared constants and enumerations for an audio layer that deals with devices,
 * capture, rendering and codecs. Several enums hold numeric values equal to native Core Audio or
 * Opus constants, so those members must keep their numbers. PropertyKey pairs a property-group
 * GUID with an integer id inside that group.
 */
using System;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

using static PelreRia.Constant;

namespace PelreRia
{
    public static class Constant
    {
        public const string DLL_VERSION = "1.1.3.x";

        public const int AUDIO_STR_LEN = 512;
    }

    /// <summary>
    /// The values 0, 1 and 2 follow the Core Audio EDataFlow order (render, capture, all), so the
    /// order must not change.
    /// </summary>
    public enum DEVICE_DATAFLOW : int
    {
        RENDER = 0,
        CAPTURE = 1,
        ALL = 2
    };

    /// <summary>
    /// Each state is a separate bit, so several states can be combined into one mask, for example
    /// ACTIVE | UNPLUGGED = 0x9.
    /// </summary>
    public enum DEVICE_STATUS_TYPE : uint
    {
        UNKNOWN = 0x0,                                              // UNKNOWN
        ACTIVE = 0x00000001,                                        // DEVICE_STATE_ACTIVE      
        DISABLED = 0x00000002,                                      // DEVICE_STATE_DISABLED    
        NOTPRESENT = 0x00000004,                                    // DEVICE_STATE_NOTPRESENT  
        UNPLUGGED = 0x00000008                                      // DEVICE_STATE_UNPLUGGED   
    }

    public enum DEVICE_TYPE : int
    {
        UNKNOWN = 0,
        MICROPHONE = 1,
        SPEAKER = 2
    }

    /// <summary>
    /// The values follow the Core Audio ERole order (console, multimedia, communications).
    /// </summary>
    public enum DEVICE_ROLE : int
    {
        CONSOLE = 0,                                                // eConsole
        MULTIMEDIA = 1,                                             // eMultimedia
        COMMUNICATIONS = 2                                          // eCommunications
    }

    public enum CAPTOR_TYPE : int
    {
        UNKNOWN = 0,
        CORE = 1,
        AEC = 2,
        MANUAL_INPUT = 3
    }

    public enum CHANNEL_TYPE : int
    {
        UNKNOWN = 0,
        MONO = 1,
        STEREO = 2
    }

    public enum CODEC_TYPE : int
    {
        UNKNOWN = 0,
        CELT = 1,
        OPUS = 2
    }

    /// <summary>
    /// UNKNOWN = 0 has no Opus counterpart; only the other members match Opus application
    /// constants.
    /// </summary>
    public enum ENCODE_APPLICATION_TYPE : int
    {
        UNKNOWN = 0,
        VOIP = 2048,                                                // OPUS_APPLICATION_VOIP
        AUDIO = 2049,                                               // OPUS_APPLICATION_AUDIO
        LOWDELAY = 2051                                             // OPUS_APPLICATION_RESTRICTED_LOWDELAY
    }

    public enum ENCODE_BANDWIDTH_TYPE : int
    {
        UNKNOWN = 0,
        NARROWBAND = 1101,                                          // OPUS_BANDWIDTH_NARROWBAND
        MEDIUMBAND = 1102,                                          // OPUS_BANDWIDTH_MEDIUMBAND
        WIDEBAND = 1103,                                            // OPUS_BANDWIDTH_WIDEBAND
        SUPERWIDEBAND = 1104,                                       // OPUS_BANDWIDTH_SUPERWIDEBAND
        FULLBAND = 1105                                             // OPUS_BANDWIDTH_FULLBAND
    }

    /// <summary>
    /// AUTO (-1000) equals OPUS_AUTO, while VOICE (3001) and MUSIC (3002) equal the Opus
    /// signal-type constants.
    /// </summary>
    public enum ENCODE_SIGNAL_TYPE : int
    {
        UNKNOWN = 0,
        AUTO = -1000,
        VOICE = 3001,
        MUSIC = 3002
    }

    public enum RENDERER_TYPE : int
    {
        UNKNOWN = 0,
        CORE_AUDIO = 1
    }

    /// <summary>
    /// The fields follow the native PROPERTYKEY layout, a 16-byte GUID followed by a 32-bit id, so
    /// their order and types must not change.
    /// </summary>
    public struct PropertyKey
    {
        // The Guids are practically just namespaces shared across many properties
        // i.e. PID_DEVICE_NAME would be { PKEY_Device_FriendlyName, 2 };
        public Guid formatId;

        // Specifies the actual property inside this group.
        public int propertyId;
    }
}
