/*
 * Wraps an existing native window handle so WPF layout can host it. When the host builds its
 * window, the handle's style is replaced with the child style, and the window is reparented under
 * the host's parent. DestroyWindowCore does nothing, so the window's owner must close it.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using solmetix.Utilities;

namespace solmetix.Controls
{
    public class HwndHostEx : HwndHost
    {
        private IntPtr ChildHandle = IntPtr.Zero;

        public HwndHostEx(IntPtr handle)
        {
            ChildHandle = handle;
        }

        protected override HandleRef BuildWindowCore(HandleRef hwndParent)
        {
            HandleRef hwndRet = new HandleRef();
            // With a zero handle an empty HandleRef is returned and nothing is reparented.
            if (ChildHandle != IntPtr.Zero)
            {
                const int GWL_STYLE = -16;
                // 0x40000000 is WS_CHILD; overwriting the whole style also drops caption, border
                // and popup bits.
                Win32.SetWindowLong(ChildHandle, GWL_STYLE, 0x40000000);

                Win32.SetParent(ChildHandle, hwndParent.Handle);

                hwndRet = new HandleRef(this, ChildHandle);
            }
            return hwndRet;
        }

        protected override void DestroyWindowCore(HandleRef hwnd)
        {
        }
    }
}
