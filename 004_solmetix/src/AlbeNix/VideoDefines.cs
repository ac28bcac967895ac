using System;
using System.Runtime.InteropServices;

namespace AlbeNix
{
    // The native video library (decoder, renderer, capture) is not in the tree, so the values of the
    // enums below, which cross into it, can't be read from the code: each holds its callers' names in
    // the order they are declared here, from 0 up.

    /// <summary>
    /// Result of a native call. 0 is success (Source.Init tests "ret != 0"); OK and SUCCESS are the
    /// two names callers use for it.
    /// </summary>
    public enum RESULT
    {
        SUCCESS = 0,
        OK = SUCCESS,
        ERROR,
        ERROR_UNINIT,
        ERROR_INVALID_PARAM,
        ERROR_UNSUPPORT,
        ERROR_OS_UNSUPPORT,
        ERROR_NO_VIDEO_ADAPTER,
        ERROR_DECODER_SIZE_CHANGED,
    }

    /// <summary>
    /// 0 is an adapter of unknown type (Source.Init skips "AdapterType != 0"); the vendors follow in
    /// the order of the adapter mask bits: 1 NVIDIA, 2 AMD, 4 INTEL.
    /// </summary>
    public enum VIDEO_ADAPTER_TYPE
    {
        UNKNOWN,
        NVIDIA,
        AMD,
        INTEL,
    }

    public enum VIDEO_CODEC_TYPE
    {
        H264,
        H265,
        RDP,
    }

    /// <summary>
    /// In the order of VideoDecoderTypeString.Table ("--", NVIDIA, AMD, INTEL, Software, Dummy).
    /// </summary>
    public enum VIDEO_DECODER_TYPE
    {
        UNKNOWN,
        NVIDIA,
        AMD,
        INTEL,
        FFMPEG,
        RDP,
    }

    public enum VIDEO_RENDERER_TYPE
    {
        UNKNOWN,
        D3D11,
        GDI,
    }

    public enum VIDEO_DATA_FORMAT_TYPE
    {
        NV12,
    }

    public enum VIDEO_COLOR_FORMAT_TYPE
    {
        YUV420,
        YUV444,
    }

    public enum VIDEO_COLOR_SPACE_TYPE
    {
        BT601,
        BT709,
    }

    public enum VIDEO_ROTATE_ANGLE
    {
        DEGREE_0,
        DEGREE_90,
        DEGREE_180,
        DEGREE_270,
    }

    public enum VIDEO_SOURCE_CAPTOR_TYPE
    {
        MONITOR,
        WEBCAM,
    }

    public enum VIDEO_CAPTOR_TYPE
    {
        UNKNOWN,
    }

    public enum VIDEO_ENCODER_TYPE
    {
        UNKNOWN,
    }

    /// <summary>
    /// A rectangle in pixels, as the renderer takes it: right and bottom are exclusive edges.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct VideoRect
    {
        public uint Left;
        public uint Top;
        public uint Right;
        public uint Buttom;

        /// <summary>
        /// Sets the rectangle from its position and size, so (10, 20, 100, 50) spans 10..110 by 20..70.
        /// </summary>
        public void SetPos(uint x, uint y, uint width, uint height)
        {
            Left = x;
            Top = y;
            Right = x + width;
            Buttom = y + height;
        }

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(VideoRect)));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct RenderParam
    {
        public IntPtr Target;
        public VideoRect Range;
    }

    /// <summary>
    /// Decoder and renderer set-up. Render slot 0 is the whole picture, slots 1 and up one monitor
    /// each.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class PlayerParam
    {
        public uint AdapterIndex = 0xFFFE;
        public VIDEO_CODEC_TYPE CodecType = VIDEO_CODEC_TYPE.H264;
        public VIDEO_COLOR_FORMAT_TYPE ColorFormatType = VIDEO_COLOR_FORMAT_TYPE.YUV420;
        public VIDEO_COLOR_SPACE_TYPE ColorSpaceType = VIDEO_COLOR_SPACE_TYPE.BT601;
        public uint Width;
        public uint Height;
        public byte Test4K;
        public byte LowLatencyMode;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 17)]
        public RenderParam[] RenderParam = new RenderParam[17];

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(PlayerParam)));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct CaptMonitorParam
    {
        public uint AdapterIndex;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string MonitorDeviceName;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct CaptWebCamParam
    {
        public uint Index;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct EncodeParam
    {
        public uint AdapterIndex;
        public VIDEO_CODEC_TYPE CodecType;
        public VIDEO_COLOR_FORMAT_TYPE ColorFormatType;
        public VIDEO_COLOR_SPACE_TYPE ColorSpaceType;
    }

    /// <summary>
    /// Capture and encoder set-up. The monitor list ends at the first AdapterIndex of 0xFFFF.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class SourceParam
    {
        public VIDEO_SOURCE_CAPTOR_TYPE CaptorType;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public CaptMonitorParam[] CaptMonitorParam = new CaptMonitorParam[16];
        public CaptWebCamParam CaptWebCamParam;
        public EncodeParam EncodeParam;
        public byte ForceCscWithIpp;
        public byte Test4K;
        public byte EnableSwCaptorDxgi;
        public byte GdiIncludeLayeredWindows;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(SourceParam)));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct AdapterInfo
    {
        public uint AdapterIndex;
        public VIDEO_ADAPTER_TYPE AdapterType;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct MonitorInfo
    {
        public uint AdapterIndex;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string MonitorDeviceName;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct WebCamInfo
    {
        public uint Index;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public string Name;
    }

    /// <summary>
    /// What the parser reads from one encoded frame: the frame kind and, from its parameter sets,
    /// the picture size and the colour description.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class VideoFrameInfo
    {
        public int IsIFrame;
        public int GotSPS;
        public int Width;
        public int Height;
        public int VideoSignalTypePresentFlag;
        public int ColourDescriptionPresentFlag;
        public int MatrixCoefficients;
    }

    /// <summary>
    /// Table of the native entry points, as the module's interface handle points at it.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class DllInterface
    {
        public IntPtr ReleaseInterface;
        public IntPtr ModuleCreate;
        public IntPtr ModuleRelease;
        public IntPtr EnumVideoAdapter;
        public IntPtr EnumMonitor;
        public IntPtr EnumWebCam;
        public IntPtr VideoPlayerInit;
        public IntPtr VideoPlayerRelease;
        public IntPtr VideoPlayerPresent;
        public IntPtr VideoPlayerCallbackRaw;
        public IntPtr VideoPlayerUpdateSize;
        public IntPtr VideoPlayerParseFrameInfo;
        public IntPtr VideoPlayerGetDecoderCacheFrameNum;
        public IntPtr VideoPlayerGetDecoderType;
        public IntPtr VideoPlayerGetRendererType;
        public IntPtr VideoPlayerGetOutputWidth;
        public IntPtr VideoPlayerGetOutputHeight;
        public IntPtr VideoPlayerRotate;
        public IntPtr VideoPlayerGetRotationAngle;
        public IntPtr VideoPlayerAttachRenderTarget;
        public IntPtr VideoPlayerDetachRenderTarget;
        public IntPtr VideoPlayerSetRenderRange;
        public IntPtr VideoPlayerGetChangedSize;
        public IntPtr VideoSourceInit;
        public IntPtr VideoSourceRelease;
        public IntPtr VideoSourceStart;
        public IntPtr VideoSourceForceKeyFrame;
        public IntPtr VideoSourceShowCursor;
        public IntPtr VideoSourceGetSourceWidth;
        public IntPtr VideoSourceGetSourceHeight;
        public IntPtr VideoSourceGetOutputWidth;
        public IntPtr VideoSourceGetOutputHeight;
        public IntPtr VideoSourceGetEncoderCacheFrameNum;
        public IntPtr VideoSourceGetCaptorType;
        public IntPtr VideoSourceGetEncoderType;
    }

    /// <summary>
    /// Signatures of the entry points in DllInterface and of the callbacks the module calls back.
    /// </summary>
    public static class DllDelegate
    {
        public delegate void CallbackEncodedData(IntPtr handle, IntPtr data, uint dataLen, long captTime, long encodeTime, int qp, IntPtr param);
        public delegate void CallbackDecodedData(IntPtr handle, VIDEO_DATA_FORMAT_TYPE format, uint monitorIdx, IntPtr data, uint pitch, uint width, uint height, IntPtr param);
        public delegate void CallbackError(IntPtr handle, RESULT result, IntPtr param);
        public delegate void CallbackLog(IntPtr msg, IntPtr param);

        public delegate void ReleaseInterface(IntPtr handle);
        public delegate RESULT ModuleCreate(ref IntPtr module, CallbackEncodedData cbEncodedData, CallbackDecodedData cbDecodedData, CallbackError cbError, CallbackLog cbLog, IntPtr param);
        public delegate void ModuleRelease(IntPtr module);
        public delegate RESULT EnumVideoAdapter(IntPtr adapters, ref uint num);
        public delegate RESULT EnumMonitor(uint adapterIndex, IntPtr monitors, ref uint num);
        public delegate RESULT EnumWebCam(IntPtr webCams, ref uint num);

        public delegate RESULT VideoPlayerInit(IntPtr module, IntPtr param, ref IntPtr handle);
        public delegate void VideoPlayerRelease(IntPtr handle);
        public delegate RESULT VideoPlayerPresent(IntPtr handle, IntPtr data, uint dataLen, ref long decodedTime);
        public delegate RESULT VideoPlayerCallbackRaw(IntPtr handle, byte enable, VIDEO_DATA_FORMAT_TYPE type);
        public delegate RESULT VideoPlayerUpdateSize(IntPtr handle);
        public delegate RESULT VideoPlayerParseFrameInfo(VIDEO_CODEC_TYPE type, IntPtr data, uint dataLen, IntPtr info);
        public delegate RESULT VideoPlayerGetDecoderCacheFrameNum(IntPtr handle, ref uint num);
        public delegate RESULT VideoPlayerGetDecoderType(IntPtr handle, ref VIDEO_DECODER_TYPE type);
        public delegate RESULT VideoPlayerGetRendererType(IntPtr handle, uint monitorIndex, ref VIDEO_RENDERER_TYPE type);
        public delegate RESULT VideoPlayerGetOutputWidth(IntPtr handle, ref uint width);
        public delegate RESULT VideoPlayerGetOutputHeight(IntPtr handle, ref uint height);
        public delegate RESULT VideoPlayerRotate(IntPtr handle, uint monitorIndex, VIDEO_ROTATE_ANGLE angle);
        public delegate RESULT VideoPlayerGetRotationAngle(IntPtr handle, uint monitorIndex, ref VIDEO_ROTATE_ANGLE angle);
        public delegate RESULT VideoPlayerAttachRenderTarget(IntPtr handle, uint monitorIndex, IntPtr target, byte forceGDIRender);
        public delegate RESULT VideoPlayerDetachRenderTarget(IntPtr handle, uint monitorIndex);
        public delegate RESULT VideoPlayerSetRenderRange(IntPtr handle, uint monitorIndex, IntPtr range);
        public delegate RESULT VideoPlayerGetChangedSize(IntPtr handle, ref uint width, ref uint height);

        public delegate RESULT VideoSourceInit(IntPtr module, IntPtr param, ref IntPtr handle);
        public delegate void VideoSourceRelease(IntPtr handle);
        public delegate RESULT VideoSourceStart(IntPtr handle);
        public delegate RESULT VideoSourceForceKeyFrame(IntPtr handle);
        public delegate RESULT VideoSourceShowCursor(IntPtr handle, byte enable);
        public delegate RESULT VideoSourceGetSourceWidth(IntPtr handle, ref uint width);
        public delegate RESULT VideoSourceGetSourceHeight(IntPtr handle, ref uint height);
        public delegate RESULT VideoSourceGetOutputWidth(IntPtr handle, ref uint width);
        public delegate RESULT VideoSourceGetOutputHeight(IntPtr handle, ref uint height);
        public delegate RESULT VideoSourceGetEncoderCacheFrameNum(IntPtr handle, ref uint num);
        public delegate RESULT VideoSourceGetCaptorType(IntPtr handle, ref VIDEO_CAPTOR_TYPE type);
        public delegate RESULT VideoSourceGetEncoderType(IntPtr handle, ref VIDEO_ENCODER_TYPE type);
    }
}
