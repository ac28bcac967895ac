/*
 * Shows an icon over a border whose background marks three states: resting, hovered and opened.
 * Colors arrive as strings in dependency properties, and SetColor turns them into three brushes
 * kept in fields. The mouse handlers, IsOpened and ResetBackground then choose among those
 * brushes. Loaded and changes to BackColor, HoverColor or ActiveColor rebuild the brushes, while
 * setting IconUri loads the picture as either a DrawingImage resource or a PNG file, depending on
 * IsSvg at that moment.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Imaging;

namespace solmetix.Controls
{
    public partial class IconItem : UserControl {
        public IconItem() {
            InitializeComponent();
        }

        #region
        /// <summary>
        /// The three state brushes stay null until SetColor first runs. That happens on Loaded, on
        /// a BackColor, HoverColor or ActiveColor change, or when IsOpened turns false.
        /// </summary>
        private SolidColorBrush defColor;
        private SolidColorBrush hoverColor;
        private SolidColorBrush activeColor;
        private double activeOpacity = 1.0;
        private double disableOpacity = 0.24;

        /// <summary>
        /// Derives all three brushes from one color string. The resting brush keeps the
        /// background's RGB with alpha 0, so it is fully transparent. Hover and active use their
        /// own color strings when set, and otherwise the same RGB at alpha 0x14 and 0x28. For
        /// "#FFFFFF" that gives #00FFFFFF, #14FFFFFF and #28FFFFFF.
        /// </summary>
        public void SetColor(string BackgroundColor) {
            Color backColor = (Color)ColorConverter.ConvertFromString(BackgroundColor);
            defColor = new SolidColorBrush(Color.FromArgb(0x00, backColor.R, backColor.G, backColor.B));
            if (!string.IsNullOrEmpty(HoverColor))
                hoverColor = new SolidColorBrush((Color)ColorConverter.ConvertFromString(HoverColor));
            else
                hoverColor = new SolidColorBrush(Color.FromArgb(0x14, backColor.R, backColor.G, backColor.B));

            if (!string.IsNullOrEmpty(ActiveColor))
                activeColor = new SolidColorBrush((Color)ColorConverter.ConvertFromString(ActiveColor));
            else
                activeColor = new SolidColorBrush(Color.FromArgb(0x28, backColor.R, backColor.G, backColor.B));
        }

        public event RoutedEventHandler Click;

        public static readonly DependencyProperty IsOpenedProperty = DependencyProperty.Register("IsOpened",
            typeof(bool),
            typeof(IconItem), new PropertyMetadata(false, OnIsOpenedChanged));

        public bool IsOpened {
            get => (bool)GetValue(IsOpenedProperty);
            // Paints the border before storing the value. Bindings and styles set the property
            // without calling this setter, so OnIsOpenedChanged repaints in those cases as well.
            set {
                if (value)
                    ImageBorder.Background = activeColor;
                else
                    ImageBorder.Background = defColor;

                SetValue(IsOpenedProperty, value);
            }
        }

        private static void OnIsOpenedChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args) {
            IconItem item = obj as IconItem;
            if (item != null) {
                var oldValue = (bool)args.OldValue;
                var newValue = (bool)args.NewValue;

                // Opening shows the active brush. Closing rebuilds the brushes from BackColor and
                // returns to the transparent resting brush, even if the pointer is still over the
                // item.
                if (oldValue != newValue) {
                    if (newValue)
                        item.SetBackground(true, false);
                    else
                        item.ResetBackground();
                }
            }
        }

        public static readonly DependencyProperty BackColorProperty = DependencyProperty.Register("BackColor",
           typeof(string),
           typeof(IconItem), new PropertyMetadata("#FFFFFF", new PropertyChangedCallback(OnBackColorChanged)));

        public string BackColor {
            get => (string)GetValue(BackColorProperty);
            set => SetValue(BackColorProperty, value);
        }

        private static void OnBackColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args) {
            IconItem item = obj as IconItem;
            if (item != null) {
                // Rebuilds the brushes but does not repaint the border. The new colors appear on
                // the next repaint by a mouse handler, IsOpened or ResetBackground.
                item.SetColor((string)args.NewValue);
            }
        }

        //hover悬停背景色
        public static readonly DependencyProperty HoverColorProperty = DependencyProperty.Register("HoverColor",
           typeof(string),
           typeof(IconItem), new PropertyMetadata(null, new PropertyChangedCallback(OnHoverOrActiveColorChanged)));

        public string HoverColor {
            get => (string)GetValue(HoverColorProperty);
            set => SetValue(HoverColorProperty, value);
        }

        //isopen激活背景色
        public static readonly DependencyProperty ActiveColorProperty = DependencyProperty.Register("ActiveColor",
           typeof(string),
           typeof(IconItem), new PropertyMetadata(null, new PropertyChangedCallback(OnHoverOrActiveColorChanged)));

        public string ActiveColor {
            get => (string)GetValue(ActiveColorProperty);
            set => SetValue(ActiveColorProperty, value);
        }

        private static void OnHoverOrActiveColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args) {
            IconItem item = obj as IconItem;
            if (item != null) {
                // Recomputes the brushes so the new hover or active color takes effect, then shows
                // the resting brush.
                item.ResetBackground();
            }
        }
        public static readonly DependencyProperty CornerRadiusProperty = DependencyProperty.Register("CornerRadius",
           typeof(string),
           typeof(IconItem), new PropertyMetadata("0"));

        public string CornerRadius {
            get => (string)GetValue(CornerRadiusProperty);
            set => SetValue(CornerRadiusProperty, value);
        }

        public static readonly DependencyProperty IsSvgProperty = DependencyProperty.Register("IsSvg",
            typeof(bool),
            typeof(IconItem), new PropertyMetadata(true));

        public bool IsSvg {
            get => (bool)GetValue(IsSvgProperty);
            set => SetValue(IsSvgProperty, value);
        }

        public static readonly DependencyProperty IconUriProperty = DependencyProperty.Register("IconUri",
            typeof(string),
            typeof(IconItem), new PropertyMetadata("", new PropertyChangedCallback(OnIconUriChanged)));

        public string IconUri {
            get => (string)GetValue(IconUriProperty);
            set => SetValue(IconUriProperty, value);
        }

        public static readonly DependencyProperty TextValueProperty = DependencyProperty.Register("TextValue",
            typeof(string),
            typeof(IconItem));

        public string TextValue {
            get => (string)GetValue(TextValueProperty);
            set => SetValue(TextValueProperty, value);
        }

        public static readonly DependencyProperty ImageMarginProperty = DependencyProperty.Register("ImageMargin",
            typeof(Thickness),
            typeof(IconItem));

        public Thickness ImageMargin {
            get => (Thickness)GetValue(ImageMarginProperty);
            set => SetValue(ImageMarginProperty, value);
        }

        private static void OnIconUriChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args) {
            IconItem item = obj as IconItem;
            // An empty or null URI leaves the current image in place.
            if (item != null && item.IconUri != null && item.IconUri.Length > 0) {
                item.SetImage((string)args.NewValue);
            }
        }

        private void SetImage(string resource) {
            // IsSvg is only read here, so it has to be set before IconUri for the choice of loader
            // to apply.
            if (IsSvg) {
                // FindResource searches upward from this control to the application resources and
                // throws when the key is missing. The null check only skips a resource that is not
                // a DrawingImage.
                var drawingImage = this.FindResource(resource) as DrawingImage;
                if (drawingImage != null)
                    img.Source = drawingImage;
            }
            else {
                // The file name is the application-wide root string plus the resource name plus
                // ".png", so "home" becomes root + "home.png". The result must form an absolute
                // URI, or the Uri constructor throws.
                var root = Application.Current.Resources["String.MenuItem.IconRootPath"] as string;
                var filename = root + resource + ".png";
                img.Source = new BitmapImage(new Uri(filename));

            }
        }

        #endregion

        private void Border_MouseEnter(object sender, MouseEventArgs e) {
            // An opened item keeps its active brush under the pointer instead of switching to the
            // hover brush.
            if (IsOpened)
                ImageBorder.Background = activeColor;
            else
                ImageBorder.Background = hoverColor;
        }

        private void Border_MouseLeave(object sender, MouseEventArgs e) {
            // Only a closed item falls back to the transparent brush; an opened one keeps the
            // active color.
            if (!IsOpened)
                ImageBorder.Background = defColor;
        }

        bool isLeftMouseDown;
        private void ImageBorder_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e) {

        }

        private void ImageBorder_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e) {
            // Reapplies the active brush on release, so an opened item shows it after a click.
            if (IsOpened) {
                ImageBorder.Background = activeColor;
            }
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs args) {
            // Builds the brushes once the control is loaded, because BackColor's callback does not
            // fire for its default value.
            ResetBackground();
        }
        private void UserControl_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs args) {
            // Dims the border to 24% opacity while disabled and restores full opacity when
            // enabled.
            ImageBorder.Opacity = IsEnabled ? activeOpacity : disableOpacity;
        }
        public void ResetBackground() {
            this.SetColor(BackColor);
            ImageBorder.Background = defColor;
        }
        public void SetBackground(bool isActive, bool isHover) {
            if (isActive)
                ImageBorder.Background = activeColor;
            else if (isHover)
                ImageBorder.Background = hoverColor;
            else
                ImageBorder.Background = defColor;
        }
    }
}
