using System;
using System.Runtime.InteropServices;

namespace solmetix.Utilities
{
    /// <summary>
    /// P/Invoke declarations for kernel32 and user32 used across the client.
    /// </summary>
    public class Win32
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

        [DllImport("kernel32.dll")]
        public static extern uint GetTickCount();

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
    }
}
