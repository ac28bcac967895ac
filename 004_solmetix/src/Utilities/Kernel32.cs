/*
 * Declares native Windows entry points for drive type, power requests and terminal session
 * queries, plus two helpers built on them. SetThreadExecutionActive turns on or off the calling
 * thread's request to keep the system and display awake. GetSessionId returns the console session
 * id, enumerating the local server's sessions when the direct query reports none.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace solmetix.Utilities
{
    public class Kernel32
    {
        /// <summary>
        /// Value WTSGetActiveConsoleSessionId returns when no session is attached to the console.
        /// </summary>
        public const uint INVALID_ID = 0xFFFFFFFF;

        public enum WTS_CONNECTSTATE_CLASS
        {
            WTSActive,
            WTSConnected,
            WTSConnectQuery,
            WTSShadow,
            WTSDisconnected,
            WTSIdle,
            WTSListen,
            WTSReset,
            WTSDown,
            WTSInit,
        }

        /// <summary>
        /// Sequential layout mirrors the native session record, so PtrToStructure can read
        /// consecutive array entries. The station name is marshalled from an ANSI string pointer.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct WTS_SESSION_INFO
        {
            public Int32 SessionID;
            [MarshalAs(UnmanagedType.LPStr)]
            public String WinStationName;
            public WTS_CONNECTSTATE_CLASS State;
        }

        [DllImport("kernel32.dll")]
        public static extern DriveType GetDriveType([MarshalAs(UnmanagedType.LPStr)] string lpRootPathName);

        [Flags]
        public enum ExecutionState : uint
        {
            SystemRequired = 0x00000001,
            DisplayRequired = 0x00000002,
            AwayModeRequired = 0x00000040,
            Continuous = 0x80000000,
        }

        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern ExecutionState SetThreadExecutionState(ExecutionState esFlags);

        [DllImport("kernel32.dll")]
        public static extern uint WTSGetActiveConsoleSessionId();

        [DllImport("Wtsapi32.dll")]
        public static extern bool WTSEnumerateSessions(IntPtr hServer, [MarshalAs(UnmanagedType.U4)] Int32 Reserved, [MarshalAs(UnmanagedType.U4)] Int32 Version, ref IntPtr ppSessionInfo, [MarshalAs(UnmanagedType.U4)] ref Int32 pCount);

        [DllImport("Wtsapi32.dll")]
        public static extern void WTSFreeMemory(IntPtr pMemory);

        public static bool SetThreadExecutionActive(bool active)
        {
            // true requests Continuous plus system and display required, while false sends
            // Continuous alone, which clears the earlier requirements. A zero return from the
            // native call means failure and gives false.
            return SetThreadExecutionState(active ? (ExecutionState.Continuous | ExecutionState.SystemRequired | ExecutionState.DisplayRequired) : ExecutionState.Continuous) != 0;
        }

        public static uint GetSessionId()
        {
            uint sessionId = WTSGetActiveConsoleSessionId();
            if (sessionId == INVALID_ID)
            {
                IntPtr pServer = IntPtr.Zero;
                IntPtr pSessionInfo = IntPtr.Zero;
                int nSessions = 0;
                // IntPtr.Zero as the server handle selects the local server, and the version
                // argument must be 1.
                bool ret = WTSEnumerateSessions(pServer, 0, 1, ref pSessionInfo, ref nSessions);
                int dataSize = Marshal.SizeOf(typeof(WTS_SESSION_INFO));
                // The returned array is walked by hand, advancing one struct size per entry.
                long current = (long)pSessionInfo;
                if (ret)
                {
                    for (int i = 0; i < nSessions; i++)
                    {
                        WTS_SESSION_INFO si = (WTS_SESSION_INFO)Marshal.PtrToStructure((System.IntPtr)current, typeof(WTS_SESSION_INFO));
                        current += dataSize;
                        // Only an entry named exactly "Console" is used; if none matches,
                        // INVALID_ID is returned. The buffer is freed only when the enumeration
                        // succeeded.
                        if (si.WinStationName == "Console")
                        {
                            sessionId = (uint)si.SessionID;
                            break;
                        }
                    }
                    WTSFreeMemory(pSessionInfo);
                }
            }

            return sessionId;
        }
    }
}
