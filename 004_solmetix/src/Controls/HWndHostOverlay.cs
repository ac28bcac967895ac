/*
 * Wraps the original content in a separate borderless WPF Window and embeds that window's native
 * handle back into this control through HwndHostEx. Load shows the window so a handle exists and
 * copies the application's first theme into it. It then replaces Content with the host. The window
 * background is black, with alpha taken from Transparency, or fully clear when
 * IsBackgroundTransparent is set. Both setters repaint only once Load has created the window.
 * Dispose closes the base popup, then the window, then disposes the host.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;

namespace solmetix.Controls
{
    public class HWndHostOverlay : BaseOverlayControl
    {
        private bool _isBackgroundTransparent = false;
        private HwndHostEx _hwndHostEx;

        /// <summary>
        /// Alpha of the black background, from 0 to 255; the default 80 is about 31% opacity.
        /// </summary>
        byte _transparency = 80;

        public HWndHostOverlay()
        {
        }

        public bool IsBackgroundTransparent
        {
            get { return this._isBackgroundTransparent; }
            set
            {
                if (_isBackgroundTransparent != value)
                {
                    _isBackgroundTransparent = value;

                    // Before Load, ContentComponent is null, so only the flag is stored and Load
                    // applies it.
                    Window win = this.ContentComponent as Window;
                    if (win != null)
                    {
                        // Turning transparency off restores the alpha that Transparency
                        // currently holds.
                        if (_isBackgroundTransparent)
                            win.Background = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
                        else
                            win.Background = new SolidColorBrush(Color.FromArgb(_transparency, 0, 0, 0));
                    }
                }
            }
        }

        /// <summary>
        /// [0,255] for color
        /// </summary>
        public byte Transparency
        {
            get { return _transparency; }
            // Once Load has run, this repaints the window at once unless the background is
            // transparent; before Load, the value is only stored for Load to use.
            set
            {
                this._transparency = value;
                Window win = this.ContentComponent as Window;
                if (win != null && !_isBackgroundTransparent)
                {
                    win.Background = new SolidColorBrush(Color.FromArgb(value, 0, 0, 0));
                }
            }
        }

        public override void Load()
        {
            base.Load();

            // The content must be detached here because a WPF element can have only one logical
            // parent; only then can it become the new window's content.
            var oldContent = this.Content;
            this.Content = null;

            Window win = new Window();
            win.Width = 1;
            win.Height = 1;
            // WPF requires WindowStyle.None whenever AllowsTransparency is true, and both must be
            // set before the window is shown.
            win.AllowsTransparency = true;
            win.WindowStyle = WindowStyle.None;
            if (IsBackgroundTransparent)
            {
                win.Background = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
            }
            else
            {
                win.Background = new SolidColorBrush(Color.FromArgb(this.Transparency, 0, 0, 0));
            }
            win.Content = oldContent;
            // Show creates the native handle that WindowInteropHelper reads below; before that,
            // Handle is IntPtr.Zero and HwndHostEx would build nothing.
            win.Show();
            this.ContentComponent = win;

            // The theme is copied only when the application has a first merged dictionary with a
            // Source; otherwise the window keeps no dictionary of its own.
            if (System.Windows.Application.Current.Resources.MergedDictionaries.Count > 0
                && System.Windows.Application.Current.Resources.MergedDictionaries[0].Source != null)
            {
                string uri = System.Windows.Application.Current.Resources.MergedDictionaries[0].Source.ToString();
                this.ReplaceTheme(uri);
            }

            IntPtr wndHandle = new WindowInteropHelper(win).Handle;

            _hwndHostEx = new HwndHostEx(wndHandle);

            this.Content = this._hwndHostEx;
        }

        public override void Dispose()
        {
            base.Dispose();

            // If Load never ran, ContentComponent is null; the cast then yields null and the close
            // is skipped.
            Window win = (Window)this.ContentComponent;
            if (win != null) win.Close();

            if (_hwndHostEx != null)
                _hwndHostEx.Dispose();
        }
    }
}
