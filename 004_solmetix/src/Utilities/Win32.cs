using System;
using System.Runtime.InteropServices;

namespace solmetix.Utilities
{
    /// <summary>
    /// P/Invoke declarations for kernel32 and user32 used across the client.
    /// </summary>
    public static class Win32
    {
        public const uint SPI_SETSCREENSAVEACTIVE = 0x0011;
        public const uint SPIF_NONE = 0x0000;

        private const byte VK_TAB = 0x09;
        private const uint KEYEVENTF_KEYUP = 0x0002;

        public enum MonitorType : uint
        {
            MONITOR_DEFAULTTONULL = 0x00000000,
            MONITOR_DEFAULTTOPRIMARY = 0x00000001,
            MONITOR_DEFAULTTONEAREST = 0x00000002,
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct W32Point
        {
            public int X;
            public int Y;

            public W32Point(int x, int y)
            {
                X = x;
                Y = y;
            }
        }

        // Milliseconds since start-up, wrapping at 2^32: kernel32's GetTickCount, also where there is no kernel32.
        public static uint GetTickCount()
        {
            return (uint)Environment.TickCount;
        }

        /// <summary>
        /// The error code of the last failed native call on this thread.
        /// </summary>
        public static int GetLastError()
        {
            return Marshal.GetLastWin32Error();
        }

        public static string GetComputerName()
        {
            return Environment.MachineName;
        }

        [DllImport("kernel32.dll")]
        public static extern bool QueryPerformanceCounter(ref long lpPerformanceCount);

        [DllImport("kernel32.dll")]
        public static extern bool QueryPerformanceFrequency(ref long lpFrequency);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool SystemParametersInfo(uint uiAction, uint uiParam, IntPtr pvParam, uint fWinIni);

        [DllImport("user32.dll")]
        public static extern IntPtr MonitorFromPoint(W32Point pt, uint dwFlags);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wParam, int lParam);

        [DllImport("user32.dll")]
        private static extern void keybd_event(byte bVk, byte bScan, uint dwFlags, UIntPtr dwExtraInfo);

        [DllImport("kernel32.dll", EntryPoint = "RtlMoveMemory")]
        public static extern void CopyMemory(IntPtr dest, IntPtr src, uint length);

        [DllImport("kernel32.dll", EntryPoint = "RtlZeroMemory")]
        public static extern void ZeroMemory(IntPtr dest, uint length);

        /// <summary>
        /// The high 16 bits, e.g. 0x04380780 gives 0x0438.
        /// </summary>
        public static uint HiWord(uint value)
        {
            return (value >> 16) & 0xFFFF;
        }

        public static uint LoWord(uint value)
        {
            return value & 0xFFFF;
        }

        /// <summary>
        /// Presses and releases the Tab key, as if the user had typed it.
        /// </summary>
        public static void SendTab()
        {
            keybd_event(VK_TAB, 0, 0, UIntPtr.Zero);
            keybd_event(VK_TAB, 0, KEYEVENTF_KEYUP, UIntPtr.Zero);
        }
    

        public const int WM_KEYDOWN = 0x0100;
        public const int WM_KEYUP = 0x0101;
        public const int WM_CHAR = 0x0102;
        public const int WM_SYSKEYDOWN = 0x0104;
        public const int WM_SYSKEYUP = 0x0105;
        public const int WM_MOUSEMOVE = 0x0200;
        public const int WM_LBUTTONDOWN = 0x0201;
        public const int WM_LBUTTONUP = 0x0202;
        public const int WM_LBUTTONDBLCLK = 0x0203;
        public const int WM_RBUTTONDOWN = 0x0204;
        public const int WM_MOUSEWHEEL = 0x020A;
        public const int WM_CLIPBOARDUPDATE = 0x031D;
        public const int HTLEFT = 10;
        public const int HTRIGHT = 11;
        public const int HTTOP = 12;
        public const int HTTOPLEFT = 13;
        public const int HTTOPRIGHT = 14;
        public const int HTBOTTOM = 15;
        public const int HTBOTTOMLEFT = 16;
        public const int HTBOTTOMRIGHT = 17;
        public const int GWL_STYLE = -16;
        public const int WS_CHILD = 0x40000000;
        public const int VK_LBUTTON = 0x01;

        [StructLayout(LayoutKind.Sequential)]
        public struct CRECT
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
            public int X => Left;
            public int Y => Top;
            public int Width => Right - Left;
            public int Height => Bottom - Top;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct W32Rect
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct MONITORINFO
        {
            public int cbSize;
            public CRECT rcMonitor;
            public CRECT rcWork;
            public uint dwFlags;
        }

        [DllImport("user32.dll")]
        public static extern bool GetCursorPos(ref W32Point lpPoint);

        /// <summary>The cursor position in screen pixels, as a WPF point.</summary>
        public static bool GetCursorPos(ref System.Windows.Point point)
        {
            W32Point pt = new W32Point();
            bool ok = GetCursorPos(ref pt);
            point.X = pt.X;
            point.Y = pt.Y;
            return ok;
        }

        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(IntPtr hWnd, out CRECT lpRect);

        [DllImport("user32.dll")]
        public static extern bool GetWindowRect(IntPtr hWnd, ref W32Rect lpRect);

        /// <summary>The window's bounds in screen pixels.</summary>
        public static System.Windows.Rect GetWindowRect(System.Windows.Window win)
        {
            GetWindowRect(new System.Windows.Interop.WindowInteropHelper(win).Handle, out CRECT rc);
            return new System.Windows.Rect(rc.Left, rc.Top, rc.Width, rc.Height);
        }

        [DllImport("user32.dll")]
        private static extern IntPtr MonitorFromWindow(IntPtr hwnd, uint dwFlags);

        [DllImport("user32.dll")]
        private static extern bool GetMonitorInfo(IntPtr hMonitor, ref MONITORINFO lpmi);

        /// <summary>The bounds, in screen pixels, of the monitor the window is on (the nearest one).</summary>
        public static System.Windows.Rect GetMonitorRectFromWindow(IntPtr hwnd)
        {
            MONITORINFO mi = new MONITORINFO { cbSize = Marshal.SizeOf(typeof(MONITORINFO)) };
            GetMonitorInfo(MonitorFromWindow(hwnd, (uint)MonitorType.MONITOR_DEFAULTTONEAREST), ref mi);
            return new System.Windows.Rect(mi.rcMonitor.Left, mi.rcMonitor.Top, mi.rcMonitor.Width, mi.rcMonitor.Height);
        }

        [DllImport("user32.dll")]
        public static extern uint SetWindowLong(IntPtr hWnd, int nIndex, uint dwNewLong);

        [DllImport("user32.dll")]
        public static extern uint GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll")]
        public static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);

        [DllImport("user32.dll")]
        public static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);

        [DllImport("user32.dll")]
        public static extern bool IsWindow(IntPtr hWnd);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr FindWindow(string lpClassName, string lpWindowName);

        [DllImport("user32.dll")]
        public static extern bool GetKeyboardState(byte[] lpKeyState);

        [DllImport("user32.dll")]
        public static extern short GetKeyState(int nVirtKey);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int ToUnicode(uint wVirtKey, uint wScanCode, byte[] lpKeyState, System.Text.StringBuilder pwszBuff, int cchBuff, uint wFlags);

        [DllImport("user32.dll")]
        public static extern int ToAscii(int uVirtKey, int uScanCode, byte[] lpKeyState, byte[] lpChar, int uFlags);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool AddClipboardFormatListener(IntPtr hwnd);

        [DllImport("user32.dll")]
        private static extern IntPtr GetWindow(IntPtr hWnd, uint uCmd);

        /// <summary>
        /// The windows in Z order, topmost first (the order the desktop shows them).
        /// </summary>
        public static System.Collections.Generic.IEnumerable<T> SortWindowsTopToBottom<T>(this System.Collections.Generic.IEnumerable<T> windows) where T : System.Windows.Window
        {
            var byHandle = new System.Collections.Generic.Dictionary<IntPtr, T>();
            foreach (T win in windows)
            {
                IntPtr h = new System.Windows.Interop.WindowInteropHelper(win).Handle;
                if (h != IntPtr.Zero && !byHandle.ContainsKey(h))
                    byHandle.Add(h, win);
            }
            const uint GW_HWNDFIRST = 0, GW_HWNDNEXT = 2;
            IntPtr first = byHandle.Count == 0 ? IntPtr.Zero : GetWindow(System.Linq.Enumerable.First(byHandle.Keys), GW_HWNDFIRST);
            for (IntPtr h = first; h != IntPtr.Zero; h = GetWindow(h, GW_HWNDNEXT))
            {
                if (byHandle.TryGetValue(h, out T win))
                    yield return win;
            }
        }
        public const int WM_ACTIVATE = 0x0006;
        public const int WM_CLOSE = 0x0010;

        public enum WM : uint
        {
            USER = 0x0400,
        }

        /// <summary>
        /// Windows releases in version order (a later release compares greater).
        /// </summary>
        public enum OS_TYPE
        {
            UNKNOWN = 0,
            WIN_2000,
            WIN_XP,
            WIN_2003,
            WIN_VISTA,
            WIN_2008,
            WIN_7,
            WIN_2008_R2,
            WIN_8,
            WIN_2012,
            WIN_8_1,
            WIN_2012_R2,
            WIN_10,
            WIN_SERVER_2016,
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct OSVERSIONINFOEXW
        {
            public int dwOSVersionInfoSize;
            public int dwMajorVersion;
            public int dwMinorVersion;
            public int dwBuildNumber;
            public int dwPlatformId;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string szCSDVersion;
            public ushort wServicePackMajor;
            public ushort wServicePackMinor;
            public ushort wSuiteMask;
            public byte wProductType;
            public byte wReserved;
        }

        private const byte VER_NT_WORKSTATION = 1;

        [DllImport("ntdll.dll")]
        private static extern int RtlGetVersion(ref OSVERSIONINFOEXW versionInfo);

        /// <summary>
        /// Fills osInfo with the running Windows version (RtlGetVersion, which is not shimmed by the
        /// manifest) and names the release; UNKNOWN when it can't be read.
        /// </summary>
        public static OS_TYPE GetOSVerEx(ref OSVERSIONINFOEXW osInfo)
        {
            osInfo.dwOSVersionInfoSize = Marshal.SizeOf(typeof(OSVERSIONINFOEXW));
            if (RtlGetVersion(ref osInfo) != 0)
                return OS_TYPE.UNKNOWN;

            bool workstation = osInfo.wProductType == VER_NT_WORKSTATION;
            switch (osInfo.dwMajorVersion)
            {
                case 5:
                    return osInfo.dwMinorVersion == 0 ? OS_TYPE.WIN_2000 : osInfo.dwMinorVersion == 1 ? OS_TYPE.WIN_XP : OS_TYPE.WIN_2003;
                case 6:
                    switch (osInfo.dwMinorVersion)
                    {
                        case 0: return workstation ? OS_TYPE.WIN_VISTA : OS_TYPE.WIN_2008;
                        case 1: return workstation ? OS_TYPE.WIN_7 : OS_TYPE.WIN_2008_R2;
                        case 2: return workstation ? OS_TYPE.WIN_8 : OS_TYPE.WIN_2012;
                        default: return workstation ? OS_TYPE.WIN_8_1 : OS_TYPE.WIN_2012_R2;
                    }
                default:
                    if (osInfo.dwMajorVersion > 6)
                        return workstation ? OS_TYPE.WIN_10 : OS_TYPE.WIN_SERVER_2016;
                    return OS_TYPE.UNKNOWN;
            }
        }

        [DllImport("user32.dll", EntryPoint = "PostMessageW")]
        private static extern bool PostMessageNative(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam);

        public static bool PostMessage(IntPtr hWnd, uint msg, int wParam, int lParam)
        {
            return PostMessageNative(hWnd, msg, (IntPtr)wParam, (IntPtr)lParam);
        }

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool OpenClipboard(IntPtr hWndNewOwner);

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool EmptyClipboard();

        [DllImport("user32.dll", SetLastError = true)]
        public static extern bool CloseClipboard();

        [DllImport("user32.dll", EntryPoint = "GetClipboardOwner")]
        private static extern IntPtr GetClipboardOwnerNative();

        /// <summary>
        /// The handle of the window that owns the clipboard now (0 when none), as the int the
        /// callers keep their window handles in.
        /// </summary>
        public static int GetClipboardOwner()
        {
            return (int)GetClipboardOwnerNative();
        }

        [DllImport("user32.dll", EntryPoint = "BringWindowToTop")]
        private static extern bool BringWindowToTopNative(IntPtr hWnd);

        /// <summary>
        /// Brings the top-level window with this title to the top; false when there is none.
        /// </summary>
        public static bool BringWindowToTop(string windowTitle)
        {
            IntPtr hwnd = FindWindow(null, windowTitle);
            return hwnd != IntPtr.Zero && BringWindowToTopNative(hwnd);
        }

        /// <summary>
        /// The bounds, in screen pixels, of the monitor under the point (the nearest one).
        /// </summary>
        public static System.Windows.Rect GetMonitorRectFromPointer(int x, int y)
        {
            MONITORINFO mi = new MONITORINFO { cbSize = Marshal.SizeOf(typeof(MONITORINFO)) };
            GetMonitorInfo(MonitorFromPoint(new W32Point(x, y), (uint)MonitorType.MONITOR_DEFAULTTONEAREST), ref mi);
            return new System.Windows.Rect(mi.rcMonitor.Left, mi.rcMonitor.Top, mi.rcMonitor.Width, mi.rcMonitor.Height);
        }
    }
}
