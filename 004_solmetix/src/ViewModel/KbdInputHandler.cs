using System;
using System.Runtime.InteropServices;
using solmetix.Log;

namespace solmetix.Utilities
{
    /// <summary>
    /// Sends a key the session intercepted (Print Screen, asked in PrintScreenDialog whether it is
    /// meant for this machine or the remote one) on to where the user chose. wParam/lParam are
    /// those of the intercepted WM_KEYDOWN / WM_SYSKEYDOWN (isSysMenu: Alt was held).
    /// A key for this machine is played again with keybd_event while the session's keyboard hook
    /// lets it through; a key for the remote machine goes through RemoteKeySender, which the
    /// session's video view sets (the key path of the renderer); without it the key is dropped
    /// and logged.
    /// </summary>
    public class KbdInputHandler : ILogSource
    {
        public string ModuleName => "KbdInput";

        private const uint WM_KEYDOWN = 0x0100, WM_KEYUP = 0x0101, WM_SYSKEYDOWN = 0x0104, WM_SYSKEYUP = 0x0105;
        private const byte VK_SNAPSHOT = 0x2C, VK_MENU = 0x12, VK_LWIN = 0x5B, VK_SHIFT = 0x10, VK_S = 0x53, VK_3 = 0x33, VK_CONTROL = 0x11;
        private const uint KEYEVENTF_KEYUP = 0x0002;

        /// <summary>(message, wParam, lParam) of one key message for the remote machine.</summary>
        public Action<uint, uint, uint> RemoteKeySender { get; set; }

        /// <summary>True while a key played on this machine must pass the session's keyboard hook.</summary>
        public bool PassingLocalKey { get; private set; }

        [DllImport("user32.dll")]
        private static extern void keybd_event(byte bVk, byte bScan, uint dwFlags, UIntPtr dwExtraInfo);

        private static byte VirtualKey(uint wParam) => wParam == 0 ? VK_SNAPSHOT : (byte)(wParam & 0xFF);

        private void PlayLocal(bool withAlt, uint wParam)
        {
            PassingLocalKey = true;
            try
            {
                var vk = VirtualKey(wParam);
                if (withAlt) keybd_event(VK_MENU, 0, 0, UIntPtr.Zero);
                keybd_event(vk, 0, 0, UIntPtr.Zero);
                keybd_event(vk, 0, KEYEVENTF_KEYUP, UIntPtr.Zero);
                if (withAlt) keybd_event(VK_MENU, 0, KEYEVENTF_KEYUP, UIntPtr.Zero);
            }
            catch (Exception ex)
            {
                CLogger.LOG_ERR(ModuleName, "local key failed: {0}", ex.Message);
            }
            finally
            {
                PassingLocalKey = false;
            }
        }

        private void SendRemote(uint down, uint up, uint wParam, uint lParam)
        {
            if (RemoteKeySender == null)
            {
                CLogger.LOG_WARN(ModuleName, "no key path to the remote machine; key 0x{0:X2} dropped", wParam);
                return;
            }
            RemoteKeySender(down, wParam, lParam);
            // key-up: previous state and transition bits set
            RemoteKeySender(up, wParam, lParam | 0xC0000000);
        }

        public void SysHotKeyToLocalMachine(uint wParam, uint lParam) => PlayLocal(true, wParam);

        public void SendHotKeyToLocalMachine(uint wParam, uint lParam) => PlayLocal(false, wParam);

        /// <summary>
        /// A Mac has no Print Screen key: its screenshot is Cmd+Shift+3, sent as Win(Cmd)+Shift+3.
        /// </summary>
        public void SendHotKeyToRemoteMachine4Mac()
        {
            if (RemoteKeySender == null)
            {
                CLogger.LOG_WARN(ModuleName, "no key path to the remote machine; Mac screenshot keys dropped");
                return;
            }
            foreach (var vk in new[] { VK_LWIN, VK_SHIFT, VK_3 })
                RemoteKeySender(WM_KEYDOWN, vk, 0);
            foreach (var vk in new[] { VK_3, VK_SHIFT, VK_LWIN })
                RemoteKeySender(WM_KEYUP, vk, 0xC0000000);
        }

        public void SysHotKeyToRemoteMachine4Windows(uint wParam, uint lParam) => SendRemote(WM_SYSKEYDOWN, WM_SYSKEYUP, wParam == 0 ? VK_SNAPSHOT : wParam, lParam);

        public void SendHotKeyToRemoteMachine4Windows(uint wParam, uint lParam) => SendRemote(WM_KEYDOWN, WM_KEYUP, wParam == 0 ? VK_SNAPSHOT : wParam, lParam);
    }
}
