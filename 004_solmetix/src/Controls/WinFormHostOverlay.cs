/*
 * Puts the original content into a transparent WPF UserControl, wraps that in a WinForms
 * ElementHost, and places it inside a WndFormHost that becomes this control's content. Load themes
 * the UserControl from the application's first merged dictionary. It also gives the outer host a
 * black background at alpha 0x30. Dispose closes the base popup, then disposes the ElementHost and
 * the outer host.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using solmetix.PageControls;

namespace solmetix.Controls
{
    public class WinFormHostOverlay : BaseOverlayControl
    {
        private WndFormHost _winFormHost;

        private System.Windows.Forms.Integration.ElementHost _eleHost;

        public WinFormHostOverlay()
        {
        }

        public override void Load()
        {
            base.Load();

            var oldContent = this.Content;
            this.Content = null;

            UserControl control = new UserControl();
            control.Background = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
            control.Content = oldContent;
            this.ContentComponent = control;

            // No guard here: the application must have at least one merged dictionary with a
            // Source, or the index or ToString call throws.
            string uri = System.Windows.Application.Current.Resources.MergedDictionaries[0].Source.ToString();
            this.ReplaceTheme(uri);

            _winFormHost = new WndFormHost();
            _eleHost = new System.Windows.Forms.Integration.ElementHost();
            _eleHost.Child = control;
            _winFormHost.Child = _eleHost;

            this.Content = this._winFormHost;
            control.Background = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
            // Alpha 0 makes the colour fully clear, so the red channel has no effect;
            // BackColorTransparent lets the area behind the element show through.
            _eleHost.BackColor = System.Drawing.Color.FromArgb(0, 255, 0, 0);
            _eleHost.BackColorTransparent = true;

            // 0x30 is 48 of 255, a black tint of about 19%.
            _winFormHost.Background = new SolidColorBrush(Color.FromArgb(0x30, 0, 0, 0));
        }

        public override void Dispose()
        {
            base.Dispose();

            if (_eleHost != null)
            {
                _eleHost.Width = 0;
                _eleHost.Dispose();
            }
            if (_winFormHost != null)
            {
                _winFormHost.Dispose();
            }
        }
    }
}
