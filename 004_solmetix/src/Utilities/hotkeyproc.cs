/*
 * Declares the client's private window message numbers and the P/Invoke signatures of
 * hotkeyproc.dll. GetMonitorKeys copies the native key-map array into managed structs and then
 * frees it. UserIdleTicker installs the message hook, polls the native tick on a timer and calls a
 * reporter whenever that tick has advanced.
 */
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace solmetix.Utilities
{
    public class hotkeyproc
    {
        public enum WMMSG_CLIENT : int
        {
            WM_USER = 0x0400,//1024  
            /// <summary>
            /// Each later member is one more than the one before it, 0x0601 for
            /// WM_UI_LIST_UPDATE_ITEM up to 0x0618 for BACKGROUNDACTION_SWITCH, so inserting a
            /// member renumbers every member that follows.
            /// </summary>
            WM_SYSTRAY_NOTIFY = 0x0600,//1536  
            WM_UI_LIST_UPDATE_ITEM,
            WM_UI_ACTION_NOTIFY,
            WM_THREAD_OPERATION,
            WM_SESSION_NOTIFY,
            WM_SESSION_MENUBAR_NOTIFY,
            WM_SESSION_SHIELD_HOT_KEY, // 阻断一些组合键的响应
            WM_SHARESCREEN_NOTIFY,
            WM_SHARESCREEN_AGENT_UPDATE,
            WM_FILETRANSFER_NOTIFY,
            WM_FTC_STATUS_UPDATE,
            WM_DDL_NOTIFY,
            WM_CLIENT_IPC_NOTIFY,
            WM_TMM_SWITCH_CLOSEUI,
            WM_HOT_AREA_NOTIFY,
            WM_SHOW_FEED_BACK,
            WM_SHOW_SEND_DEBUG_LOG,
            WM_FILEPROGRESS_CLOSE_WND,
            WM_RDP_SESSION_DISCONNECTED,
            WM_SHOW_NEW_SUPPORT_SESSION_DLG,
            WM_USERIDLE_UPDATE,
            WM_FORCE_CLOSE_DIALOG_WITH_IGNORE_RETURN,
            WM_FORCE_REFRESH_SERVICE_DESK_DIALOGS,
            WM_SERVICE_DESK_SUPPORT_SESSION_UPDATE,
            BACKGROUNDACTION_SWITCH
        }

        /// <summary>
        /// Sequential layout of two ints, 8 bytes in all, which GetMonitorKeys reads element by
        /// element from native memory.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct KEYMAP
        {
            public int vkCode;
            public int scanCode;
        }

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern int InstallHook(System.IntPtr hWnd, int msg, uint filter, int times);

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern int InstallHookPost(System.IntPtr hWnd, System.IntPtr hPostWnd, int msg, uint filter, int times);
        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern void EndHook();

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern System.IntPtr GetMonitorKeyMaps(out int nSize);

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern void FreeKeyMaps(System.IntPtr KeyMapPointer);

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern bool NeedReleaseKeyCodeCnt();
        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern int GetReleaseKeyCodeCnt();

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern uint GetReleaseKeyCode(int nIdx);

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern void ResetReleaseKeyCode();

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern void EnableSystemHotKey(bool bEnable);

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern void EndMessageHook();

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern int InstallMessageHook();

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern void FreeHookKeyStruct(System.IntPtr KeyStruct);

        [DllImport("hotkeyproc.dll", CharSet = CharSet.Auto)]
        public static extern uint GetTimeTick();

        /// <summary>
        /// Copies count structs starting at the returned pointer, element i at map + i * size
        /// (element 2 at byte 16 with 8-byte structs). It then hands the block back to FreeKeyMaps,
        /// so all copying must finish before that call. A count of 0 gives an empty array.
        /// </summary>
        public static KEYMAP[] GetMonitorKeys()
        {
            System.IntPtr map;
            int count;
            int i = 0;

            map = GetMonitorKeyMaps(out count);

            int size = Marshal.SizeOf(typeof(KEYMAP));
            KEYMAP[] keys = new KEYMAP[count];

            for (i = 0; i < count; ++i)
            {
                System.IntPtr data = new System.IntPtr(map.ToInt64() + ((long)i * size));
                keys[i] = (KEYMAP)Marshal.PtrToStructure(data, typeof(KEYMAP));
            }

            FreeKeyMaps(map);

            return keys;
        }

        /// <summary>
        /// Polls GetTimeTick every interval ms and calls the reporter once for each poll in which
        /// the tick is higher than the last value seen.
        /// </summary>
        public class UserIdleTicker
        {
            uint _lastTick = 0;
            int _interval;
            bool _stop = false;
            private System.Action _reporter;

            public UserIdleTicker(System.Action reporter, int interval = 5000)
            {
                _reporter = reporter;
                _interval = interval;
                // The constructor installs the message hook but ignores whether that succeeded;
                // InstallHook counts a positive return as success.
                InstallHook();
            }

            public bool InstallHook()
            {
                return InstallMessageHook() > 0;
            }

            public async Task Run()
            {
                do
                {
                    // Stop is noticed only after the current delay and poll, so the reporter can
                    // fire once more after Stop.
                    await Task.Delay(_interval);

                    uint tick = GetTimeTick();
                    if (tick > _lastTick)
                    {
                        _lastTick = tick;
                        if (null != _reporter)
                        {
                            _reporter();
                        }
                    }
                } while (!_stop);

                // Resetting the last tick lets the next Start report the first nonzero tick it
                // reads.
                _lastTick = 0;
                return;
            }

            public void Start()
            {
                _stop = false;
                // Run goes to the thread pool and its task is not kept, so exceptions from the
                // reporter or the native calls are not observed here.
                Task.Run(Run);
            }

            public void Stop()
            {
                _stop = true;
            }
        }
    }
}
