using System;
using System.Windows;
using System.Windows.Interop;

namespace solmetix.PageControls
{
    /// <summary>
    /// A hidden window that gives the web view page a native handle: the application messages it
    /// receives (WM_USER and up) are passed to the page's OnRecvMsg.
    /// </summary>
    public class IdentifyWnd : Window
    {
        const int WM_USER = 0x0400;

        public IdentifyWnd()
        {
            WindowStyle = WindowStyle.None;
            ShowInTaskbar = false;
            ShowActivated = false;
            Width = 0;
            Height = 0;
            Left = -32000;
            Top = -32000;
            SourceInitialized += (s, e) => HwndSource.FromHwnd(new WindowInteropHelper(this).Handle)?.AddHook(WndProc);
        }

        public PageWebView WebviewControl { get; set; }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg >= WM_USER && WebviewControl != null)
            {
                WebviewControl.OnRecvMsg(msg, wParam, lParam);
                handled = true;
            }
            return IntPtr.Zero;
        }
    }
}
