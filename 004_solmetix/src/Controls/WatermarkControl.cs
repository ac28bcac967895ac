/*
 * Embeds a WatermarkWindow, built from a WatermarkInfo and given a message hook, into this control
 * through HwndHostEx. Every Loaded event first disposes any existing host and window, then
 * creates, shows and embeds a fresh transparent window, so repeated loads never stack windows.
 * Dispose nulls both fields, so it can run more than once.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using static solmetix.Cloud.ApiResultServiceGet.ServiceGetResultData.ApiResultServiceToken;
using solmetix.PageControls;

namespace solmetix.Controls
{
    public class WatermarkControl : ContentControl, IDisposable
    {
        private WatermarkWindow _win;
        private HwndHostEx _wndHostEx;
        private WndProcMsgDelegate _wndProcHook;

        private WatermarkInfo _info;

        public WatermarkControl(WndProcMsgDelegate wndProcHook, WatermarkInfo info)
        {
            this._wndProcHook = wndProcHook;
            this._info = info;

            this.Loaded += OverlayControl_Loaded;
        }

        void OverlayControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Clears the host and window from an earlier Loaded before new ones are built.
            this.Dispose();
            this._win = new WatermarkWindow(this._info);
            this._win.WndProcHook = this._wndProcHook;
            this._win.Background = new SolidColorBrush(Colors.Transparent);
            // Show creates the native handle that the next line passes to HwndHostEx.
            this._win.Show();

            this._wndHostEx = new HwndHostEx(new WindowInteropHelper(this._win).Handle);
            this.Content = this._wndHostEx;
        }

        public void Dispose()
        {
            if (this._wndHostEx != null)
            {
                // The host is disposed before the window it wraps is closed.
                this._wndHostEx.Dispose();
                this._wndHostEx = null;
            }
            if (this._win != null)
            {
                if (this._win != null) this._win.Close();
                this._win = null;
            }
        }
    }
}
