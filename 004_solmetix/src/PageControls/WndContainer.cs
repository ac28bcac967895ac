using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace solmetix.PageControls
{
    /// <summary>
    /// Hosts an existing top-level window, given by handle, inside a WPF element. DetachWin gives the
    /// window back to the desktop as a top-level window; AttachWin takes it (or another) in again.
    /// </summary>
    public class WndContainer : HwndHost
    {
        const int GWL_STYLE = -16;
        const int WS_CHILD = 0x40000000;
        const int WS_VISIBLE = 0x10000000;
        const int WS_CLIPCHILDREN = 0x02000000;
        const int WS_OVERLAPPEDWINDOW = 0x00CF0000;

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr CreateWindowEx(int exStyle, string className, string windowName, int style,
            int x, int y, int width, int height, IntPtr hwndParent, IntPtr hMenu, IntPtr hInstance, IntPtr lpParam);

        [DllImport("user32.dll")]
        static extern bool DestroyWindow(IntPtr hwnd);

        [DllImport("user32.dll")]
        static extern IntPtr SetParent(IntPtr hwndChild, IntPtr hwndNewParent);

        [DllImport("user32.dll")]
        static extern int GetWindowLong(IntPtr hwnd, int index);

        [DllImport("user32.dll")]
        static extern int SetWindowLong(IntPtr hwnd, int index, int newLong);

        [DllImport("user32.dll")]
        static extern bool MoveWindow(IntPtr hwnd, int x, int y, int width, int height, bool repaint);

        private readonly double _width;
        private readonly double _height;
        private IntPtr _hwndHost = IntPtr.Zero;
        private int _childStyle;

        public WndContainer(double width, double height, IntPtr hwndChild)
        {
            _width = width;
            _height = height;
            HWNDChild = hwndChild;
        }

        /// <summary>
        /// The hosted window; it stays set after DetachWin so the caller can restore it.
        /// </summary>
        public IntPtr HWNDChild { get; private set; }

        /// <summary>
        /// Makes the window a child of this container. 0 takes back the window held last.
        /// </summary>
        public void AttachWin(int hwnd)
        {
            if (hwnd != 0)
                HWNDChild = (IntPtr)hwnd;
            if (HWNDChild == IntPtr.Zero || _hwndHost == IntPtr.Zero)
                return;

            _childStyle = GetWindowLong(HWNDChild, GWL_STYLE);
            SetWindowLong(HWNDChild, GWL_STYLE, WS_CHILD | WS_VISIBLE);
            SetParent(HWNDChild, _hwndHost);
            FitChild();
        }

        /// <summary>
        /// Gives the window back its own style and the desktop as parent.
        /// </summary>
        public void DetachWin()
        {
            if (HWNDChild == IntPtr.Zero)
                return;

            SetParent(HWNDChild, IntPtr.Zero);
            SetWindowLong(HWNDChild, GWL_STYLE, _childStyle != 0 ? _childStyle : WS_OVERLAPPEDWINDOW | WS_VISIBLE);
        }

        protected override HandleRef BuildWindowCore(HandleRef hwndParent)
        {
            _hwndHost = CreateWindowEx(0, "static", "", WS_CHILD | WS_VISIBLE | WS_CLIPCHILDREN,
                0, 0, (int)_width, (int)_height, hwndParent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            AttachWin(0);
            return new HandleRef(this, _hwndHost);
        }

        protected override void DestroyWindowCore(HandleRef hwnd)
        {
            // The hosted window belongs to its own process: it is let go, not destroyed.
            DetachWin();
            DestroyWindow(hwnd.Handle);
            _hwndHost = IntPtr.Zero;
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            FitChild();
        }

        private void FitChild()
        {
            if (HWNDChild == IntPtr.Zero || _hwndHost == IntPtr.Zero)
                return;
            Size size = RenderSize.Width > 0 ? RenderSize : new Size(_width, _height);
            MoveWindow(HWNDChild, 0, 0, (int)size.Width, (int)size.Height, true);
        }
    }
}
