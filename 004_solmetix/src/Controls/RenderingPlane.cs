using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using solmetix.Flows;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    /// <summary>
    /// The native window the video renderer draws into (HWndVideo). It is laid out centred in the
    /// element at the video size times the scale; Scale(0) zooms to fit. As the view of a remote
    /// session tab it hands the tab its video window and tells the tab's task that the page is up.
    /// </summary>
    public class RenderingPlane : HwndHost
    {
        const int WS_CHILD = 0x40000000;
        const int WS_VISIBLE = 0x10000000;
        const int WS_CLIPSIBLINGS = 0x04000000;

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr CreateWindowEx(int exStyle, string className, string windowName, int style,
            int x, int y, int width, int height, IntPtr hwndParent, IntPtr hMenu, IntPtr hInstance, IntPtr lpParam);

        [DllImport("user32.dll")]
        static extern bool DestroyWindow(IntPtr hwnd);

        [DllImport("user32.dll")]
        static extern bool MoveWindow(IntPtr hwnd, int x, int y, int width, int height, bool repaint);

        private IntPtr _hwndHost = IntPtr.Zero;
        private int _videoWidth;
        private int _videoHeight;
        private double _scale = 1.0;

        public RenderingPlane()
        {
            ZoomToFit = true;
            Loaded += OnLoaded;
        }

        /// <summary>
        /// The window video output targets; zero until the element is first shown.
        /// </summary>
        public IntPtr HWndVideo { get; private set; }

        public bool ZoomToFit { get; set; }

        public void SetVideoResolution(int width, int height)
        {
            _videoWidth = width;
            _videoHeight = height;
            Scale(ZoomToFit ? 0 : _scale);
        }

        /// <summary>
        /// Sizes the video window to the video size times scale; scale 0 (or less) fits it to the
        /// element. Returns the scale used.
        /// </summary>
        public double Scale(double scale)
        {
            ZoomToFit = scale <= 0;
            if (ZoomToFit)
            {
                scale = 1.0;
                if (_videoWidth > 0 && _videoHeight > 0 && ActualWidth > 0 && ActualHeight > 0)
                    scale = Math.Min(ActualWidth / _videoWidth, ActualHeight / _videoHeight);
            }
            _scale = scale;
            LayoutVideo();
            return scale;
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (DataContext is TabRemote tabRemote)
            {
                tabRemote.VideoHWnd = HWndVideo;
                ((tabRemote as ITabContentTask)?.BackgroundTask as IDataBindingNotification)?.OnPageLoaded(tabRemote);
            }
        }

        protected override HandleRef BuildWindowCore(HandleRef hwndParent)
        {
            _hwndHost = CreateWindowEx(0, "static", "", WS_CHILD | WS_VISIBLE | WS_CLIPSIBLINGS,
                0, 0, (int)Math.Max(ActualWidth, 1), (int)Math.Max(ActualHeight, 1), hwndParent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            HWndVideo = CreateWindowEx(0, "static", "", WS_CHILD | WS_VISIBLE,
                0, 0, (int)Math.Max(ActualWidth, 1), (int)Math.Max(ActualHeight, 1), _hwndHost, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            LayoutVideo();
            return new HandleRef(this, _hwndHost);
        }

        protected override void DestroyWindowCore(HandleRef hwnd)
        {
            DestroyWindow(hwnd.Handle);
            _hwndHost = IntPtr.Zero;
            HWndVideo = IntPtr.Zero;
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            Scale(ZoomToFit ? 0 : _scale);
        }

        /// <summary>
        /// Until the video size is known the video window fills the element.
        /// </summary>
        private void LayoutVideo()
        {
            if (HWndVideo == IntPtr.Zero)
                return;
            int width = (int)ActualWidth;
            int height = (int)ActualHeight;
            if (_videoWidth > 0 && _videoHeight > 0)
            {
                width = (int)(_videoWidth * _scale);
                height = (int)(_videoHeight * _scale);
            }
            MoveWindow(HWndVideo, (int)(ActualWidth - width) / 2, (int)(ActualHeight - height) / 2, width, height, true);
        }
    }
}
