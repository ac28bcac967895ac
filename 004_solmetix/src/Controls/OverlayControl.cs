/*
 * Moves its original content into a separate OverlayWindow and embeds that window's handle back
 * into itself through HwndHostEx. Load runs on Loaded while _immediately is true and no host
 * exists yet. It records a PopupControl found inside a Border content and exposes the window as
 * OverlayWnd. Dispose disposes the host before closing the window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using solmetix.PageControls;

namespace solmetix.Controls
{
    public class OverlayControl : ContentControl, IDisposable
    {
        private OverlayWindow w;
        private HwndHostEx host;

        public bool _immediately = true;

        public OverlayControl()
        {
            this.Loaded += OverlayControl_Loaded;
        }

        void OverlayControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (this._immediately && this.host == null)
            {
                this.Load();
            }
        }

        public OverlayWindow OverlayWnd
        {
            set; get;
        }

        public PopupControl PopupCtrl
        {
            set; get;
        }

        public void Load()
        {
            // Captured before Content is cleared below, because the window takes it as its own
            // content.
            object oldContent = this.Content;

            Border b = Content as Border;
            if (b != null)
            {
                PopupControl pc = b.Child as PopupControl;
                if (pc != null)
                {
                    this.PopupCtrl = pc;
                }
            }

            this.Content = null;
            w = new OverlayWindow();
            w.Content = oldContent;
            // Showing forces the native handle to exist so WindowInteropHelper returns a non-zero
            // value; the window is hidden again right after.
            w.Show();
            IntPtr wndHandle = new WindowInteropHelper(w).Handle;
            w.Hide();

            this.OverlayWnd = w;

            host = new HwndHostEx(wndHandle);

            this.Content = this.host;
        }

        public void Dispose()
        {
            // The host goes first, then the window whose handle it wraps.
            if (host != null)
                host.Dispose();

            if (w != null)
                w.Close();
        }
    }
}
