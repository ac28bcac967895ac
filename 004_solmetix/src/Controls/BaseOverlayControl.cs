/*
 * Moves content into an overlay component and swaps its theme. On Loaded, Load runs once, unless
 * _immediately is false or ContentComponent is already set. The base Load only records a
 * PopupControl found as the child of a Border content. Derived classes extend Load to move the
 * original content into ContentComponent. ReplaceTheme then swaps that component's first merged
 * dictionary, and Dispose closes the recorded popup.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace solmetix.Controls
{
    public class BaseOverlayControl : ContentControl, IDisposable
    {
        public bool _immediately = true;

        public BaseOverlayControl()
        {
            this.Loaded += OverlayControl_Loaded;
        }

        void OverlayControl_Loaded(object sender, RoutedEventArgs args)
        {
            // Derived Load sets ContentComponent, so a later Loaded event, such as after the
            // control is re-added to the tree, does not build a second component.
            if (this._immediately && this.ContentComponent == null)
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

        public ContentControl ContentComponent
        {
            set; get;
        }
        public virtual void Load()
        {
            // Only the exact shape Border containing a PopupControl is recognised; any other
            // content leaves PopupCtrl unchanged.
            Border b = Content as Border;
            if (b != null)
            {
                PopupControl pc = b.Child as PopupControl;
                if (pc != null)
                {
                    this.PopupCtrl = pc;
                }
            }
        }

        public virtual void Dispose()
        {
            if (this.PopupCtrl != null)
            {
                this.PopupCtrl.Close();
            }
        }

        public virtual void ReplaceTheme(string uri)
        {
            ContentControl content = this.ContentComponent;
            if (content != null)
            {
                // Slot 0 is treated as the theme, so replacing it keeps any later dictionaries.
                // With none present, the theme goes first and DefaultStyle second, so DefaultStyle
                // keys take precedence over equal theme keys.
                if (content.Resources.MergedDictionaries.Count > 0)
                {
                    content.Resources.MergedDictionaries[0] = new ResourceDictionary { Source = new Uri(uri, UriKind.RelativeOrAbsolute) };
                }
                else
                {
                    content.Resources.MergedDictionaries.Add(new ResourceDictionary { Source = new Uri(uri, UriKind.RelativeOrAbsolute) });
                    content.Resources.MergedDictionaries.Add(new ResourceDictionary { Source = new Uri("Resources/DefaultStyle.xaml", UriKind.RelativeOrAbsolute) });
                }
            }
        }
    }
}
