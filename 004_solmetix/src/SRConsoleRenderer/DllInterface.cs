using System;
using System.Runtime.InteropServices;

namespace SRConsoleRenderer
{
    /// <summary>
    /// Results of SRConsoleRendererCtrl.dll. The values cross into the native module and can't be
    /// read from the tree: success is 0 under both names callers use, the errors are the callers'
    /// names in the order first met, counting down from -1.
    /// </summary>
    public enum RESULT
    {
        OK = 0,
        RET_SUCC = OK,

        ERROR = -1,
        ERROR_DLL = -2,
        ERROR_INITIALIZED = -3,
        ERROR_NOT_INIT = -4,
        ERROR_MORE_DATA = -5,
    }

    /// <summary>
    /// Levels of the module's log callback; values can't be read from the tree (callers' order).
    /// </summary>
    public enum LOG_LEVEL
    {
        DEBUG,
        ERROR,
    }

    /// <summary>
    /// Mouse actions passed to MouseCtrl; values can't be read from the tree (callers' order).
    /// </summary>
    public enum MOUSE_BUTTON
    {
        LEFT,
        RIGHT,
        AUTO_SELECT,
    }

    /// <summary>
    /// How the renderer draws: into DrawTargetWindow, with the font, code page (65001 for UTF-8),
    /// scroll-back length in lines and margin in pixels given here.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public class InitParam
    {
        public bool ShowConsole;
        public IntPtr DrawTargetWindow;
        public uint CodePage;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string FontFamily;
        public int FontSize;
        public uint MaxBufferLine;
        public int Margin;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    /// <summary>
    /// The function table that SRConsoleRendererCtrl.dll hands out through SrcrcGetInterface.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class DllInterface
    {
        public IntPtr ReleaseInterface;
        public IntPtr Create;
        public IntPtr Release;
        public IntPtr Write;
        public IntPtr SetCursor;
        public IntPtr ChangeColor;
        public IntPtr Scroll;
        public IntPtr MouseCtrl;
        public IntPtr CopySelected;
        public IntPtr UpdateSize;
        public IntPtr Dump;
        public IntPtr GetDisplaySize;
    }

    public static unsafe class DllDelegate
    {
        // callbacks; param is the GCHandle of the ConsoleRenderer
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackUpdateScrollRange(UInt16 currentPos, UInt16 maxPos, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackCopy(IntPtr data, UInt32 len, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void CallbackLog(LOG_LEVEL level, IntPtr msg, IntPtr param);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void ReleaseInterface(IntPtr handle);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT Create(ref IntPtr ctrl, IntPtr initParam, CallbackUpdateScrollRange cbUpdateScrollRange, CallbackCopy cbCopy, CallbackLog cbLog, IntPtr param);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void Release(IntPtr ctrl);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT Write(IntPtr ctrl, IntPtr data, UInt32 dataLen);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT SetCursor(IntPtr ctrl, CURSOR type);
        /// <summary>
        /// color is 0xAABBGGRR.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT ChangeColor(IntPtr ctrl, COLOR type, UInt32 color);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT Scroll(IntPtr ctrl, UInt16 pos, UInt32* stop);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT MouseCtrl(IntPtr ctrl, MOUSE_BUTTON type, bool isDown, UInt32 posX, UInt32 posY);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT CopySelected(IntPtr ctrl);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT UpdateSize(IntPtr ctrl);
        /// <summary>
        /// With a null buffer only len is set (in characters), and ERROR_MORE_DATA returned.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT Dump(IntPtr ctrl, IntPtr buffer, UInt32 bufferLen, ref UInt32 len, UInt32* stop);
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate RESULT GetDisplaySize(IntPtr ctrl, ref UInt16 width, ref UInt16 height);
    }
}
