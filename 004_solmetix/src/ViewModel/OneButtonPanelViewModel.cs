/*
 * Describes a small floating panel with one button, shown as a named layer. It holds the size (32
 * by 16 by default), margin, alignment, corner rounding, icon, tooltip and click command, plus
 * flags that make the hover effect, the press effect and the background transparent.
 * ApplySettingTo copies the size, margin, alignment and corner radius onto a Border. Derived
 * getters turn the flags into alpha bytes and choose between the shared caption brush and a
 * transparent copy of it.
 */
using System.Windows;
using System.Windows.Media;
using CommunityToolkit.Mvvm.Input;
using System.Threading.Tasks;
using System.Windows.Controls;

namespace solmetix.ViewModel
{
    public class OneButtonPanelViewModel : InnerPopupViewModel, IFloatingLayerViewModel
    {
        public bool ReuseExistingLayer { get; set; } = true;
        public string LayerName { get; set; } = "OneButtonPanel";
        private Thickness _margin = new Thickness(0, 0, 0, 0);
        public HorizontalAlignment LayerHorizontalAlignment { get; set; } = HorizontalAlignment.Center;
        /// <summary>
        /// Only the bottom corners are rounded by default, each with radius 4.
        /// </summary>
        private CornerRadius _cornerRadius = new CornerRadius(0, 0, 4, 4);
        public string ButtonToolTip { get; set; } = string.Empty;
        public string ClickActionCommand { get; set; } = string.Empty;
        public OneButtonPanelViewModel()
        {
            PopupWidth = 32;
            PopupHeight = 16;
        }

        public TaskCompletionSource<string> ShowingTaskCompletionSource { get; set; }
        public int DisplayDuration { get; set; }
        public Thickness ContentMargin 
        {
            get => _margin;
            set => SetProperty(ref _margin, value);
        }
        public CornerRadius CornerRadiusSetting
        {
            get => _cornerRadius;
            set => SetProperty(ref _cornerRadius, value);
        }
        /// <summary>
        /// No initializer, so it defaults to Top, the enum's zero value, and ApplySettingTo passes
        /// that on.
        /// </summary>
        public VerticalAlignment LayerVerticalAlignment { get; set; }

        public void ApplySettingTo(Border border)
        {
            border.CornerRadius = CornerRadiusSetting;
            border.Width = PopupWidth;
            border.Height = PopupHeight;
            border.Margin = ContentMargin;
            border.HorizontalAlignment = LayerHorizontalAlignment;
            border.VerticalAlignment = LayerVerticalAlignment;
        }

        /// <summary>
        /// The tooltip is enabled only for non-empty text.
        /// </summary>
        public bool EnableToolTip => !string.IsNullOrEmpty(ButtonToolTip);

        public ImageSource Icon { set; get; }

        public byte HoverTransparency
        {
            get
            {
                if( IsHoverTransparent )
                {
                    // Zero alpha hides the hover overlay; otherwise it uses 64 of 255.
                    return 0;
                }
                else
                {
                    return 64;
                }
            }
        }
        public bool IsHoverTransparent { set; get; }

        public byte PressTransparency
        {
            get
            {
                if( IsPressTransparent )
                {
                    return 0;
                }
                else
                {
                    // The pressed overlay uses alpha 129 of 255 unless IsPressTransparent is set,
                    // in which case it uses 0.
                    return 129;
                }
            }
        }
        public bool IsPanelBackgroundTransparent { set; get; }

        public SolidColorBrush PanelBackground
        {
            get
            {
                // gets color's brush resource
                var colorBrush = Application.Current.FindResource("CaptionBackground") as SolidColorBrush;

                if (IsPanelBackgroundTransparent)
                {
                    // changes the opacity of a copy, leaving the shared brush as it is
                    colorBrush = colorBrush.Clone();
                    colorBrush.Opacity = 0;
                }
                // Without the flag, the shared resource brush itself is returned.
                return colorBrush;
            }
        }

        public bool IsPressTransparent { set; get; }

    }
}
