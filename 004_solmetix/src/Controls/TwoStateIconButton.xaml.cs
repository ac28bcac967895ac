/*
 * Implements an icon button that flips between a selected and an unselected state on each left
 * press, and tints its border background from a single BackColor string. SetColor parses that
 * string and builds four brushes that share its RGB but carry the default, selected, hover and
 * press alpha bytes. SetColor runs on Loaded, whenever BackColor changes, and when the hover or
 * press alpha changes after load. The mouse handlers then swap IB_Border.Background among those
 * cached brushes, and the IsSelected, TextColor, TextColorSelected and BorderBrushSelected setters
 * repaint the border and text directly.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for TwoStateIconButton.xaml
    /// </summary>
    public partial class TwoStateIconButton : UserControl
    {
        /// <summary>
        /// These are cached brushes built by SetColor from BackColor's RGB. Each stays null until
        /// SetColor first runs, and the mouse handlers assign whatever SetColor last produced.
        /// </summary>
        private SolidColorBrush _borderBackgroundDefaultColor;
        private SolidColorBrush _borderBackgroundSelectedColor;
        private SolidColorBrush _borderBackgroundHoverColor;
        private SolidColorBrush _borderBackgroundPressColor;
        /// <summary>
        /// UserControl_IsEnabledChanged applies these to IB_Border: 1.00 while enabled and 0.24
        /// while disabled.
        /// </summary>
        private double _borderBackgroundActiveOpacity = 1.00;
        private double _borderBackgroundDisableOpacity = 0.24;

        public TwoStateIconButton()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Builds the brushes once the control is loaded. This also covers the default BackColor of
        /// #FFFFFF, which never fires OnBackColorChanged because the value never changes.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            SetColor(BackColor);
        }

        /// <summary>
        /// This is a plain CLR event re-raised by Button_Click with this control as sender, so
        /// handlers must subscribe to it directly.
        /// </summary>
        public event RoutedEventHandler Click;

        /// <summary>
        /// Takes any string ColorConverter accepts, such as "#FFFFFF". Only its RGB part is used,
        /// because SetColor replaces the alpha with the transparency bytes.
        /// </summary>
        public static readonly DependencyProperty BackColorProperty =
            DependencyProperty.Register("BackColor", typeof(string), typeof(TwoStateIconButton)
                , new PropertyMetadata ("#FFFFFF", OnBackColorChanged));

        public string BackColor
        {
            get { return (string)GetValue(BackColorProperty); }
            set { SetValue(BackColorProperty, value); }
        }
        
        /// <summary>
        /// Rebuilds every brush from the new string on each change. Unlike
        /// OnBorderTransparencyChanged, it does not check IsLoaded.
        /// </summary>
        static private void OnBackColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is TwoStateIconButton twoStateIconButton)
            {
                twoStateIconButton.SetColor((string)args.NewValue);
            }
        }

        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.Register("CornerRadius", typeof(string), typeof(TwoStateIconButton)
                , new PropertyMetadata("0"));

        public string CornerRadius
        {
            get { return (string)GetValue(CornerRadiusProperty); }
            set { SetValue(CornerRadiusProperty, value); }
        }

        public static readonly DependencyProperty SourceProperty =
            DependencyProperty.Register("Source", typeof(ImageSource), typeof(TwoStateIconButton));

        public ImageSource Source
        {
            get { return (ImageSource)GetValue(SourceProperty); }
            set { SetValue(SourceProperty, value); }
        }

        public static readonly DependencyProperty DownStateSourceProperty =
            DependencyProperty.Register("DownStateSource", typeof(ImageSource), typeof(TwoStateIconButton));

        public ImageSource DownStateSource
        {
            get { return (ImageSource)GetValue(DownStateSourceProperty); }
            set { SetValue(DownStateSourceProperty, value); }
        }

        /// <summary>
        /// Defaults to false, so a fresh button starts with the default brush, a transparent border
        /// and TextColor.
        /// </summary>
        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(TwoStateIconButton)
                , new PropertyMetadata(false, OnIsSelectedChanged));

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            // The setter repaints the background, border brush and text before storing the value.
            // These steps run only when code assigns through this CLR property, as the press
            // handler does. A binding or style writes with SetValue directly, so the visuals
            // follow at the next SetColor.
            set
            {
                if (value == true)
                {
                    IB_Border.Background = _borderBackgroundSelectedColor;
                    IB_Border.BorderBrush = BorderBrushSelected;
                    IB_TextBlock.Foreground = TextColorSelected;
                }
                else
                {
                    // The unselected state always gets a new transparent border brush, so
                    // BorderBrushSelected shows only while the button is selected.
                    IB_Border.Background = _borderBackgroundDefaultColor;
                    IB_Border.BorderBrush = new SolidColorBrush(Colors.Transparent);
                    IB_TextBlock.Foreground = TextColor;
                }

                SetValue(IsSelectedProperty, value);
            }
        }

        static private void OnIsSelectedChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
        {
            if (obj is TwoStateIconButton twoStateButton)
            {
                bool source = (bool) args.NewValue;
            }
        }

        public static readonly DependencyProperty CommandProperty =
            DependencyProperty.Register("Command", typeof(ICommand), typeof(TwoStateIconButton));

        public ICommand Command
        {
            get { return (ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }

        public static readonly DependencyProperty CommandParameterProperty =
            DependencyProperty.Register("CommandParameter", typeof(object), typeof(TwoStateIconButton));

        public object CommandParameter
        {
            get { return GetValue(CommandParameterProperty); }
            set { SetValue(CommandParameterProperty, value); }
        }

        public static readonly DependencyProperty BorderBrushSelectedProperty =
            DependencyProperty.Register("BorderBrushSelected", typeof(Brush), typeof(TwoStateIconButton)
                , new PropertyMetadata(new SolidColorBrush(Colors.Transparent)));

        public Brush BorderBrushSelected
        {
            get { return (Brush)GetValue(BorderBrushSelectedProperty); }
            // Applies the brush to IB_Border at once only while selected. Otherwise the border
            // stays transparent, and the stored brush is used when IsSelected is next set to true.
            set
            {
                if (IsSelected)
                {
                    IB_Border.BorderBrush = value;
                }
                else
                {
                    IB_Border.BorderBrush = new SolidColorBrush(Colors.Transparent);
                }

                SetValue(BorderBrushSelectedProperty, value);
            }
        }

        /// <summary>
        /// The four transparency bytes are alpha values from 0 (invisible) to 255 (opaque), applied
        /// over BackColor's RGB. With the defaults, the unselected and selected backgrounds are
        /// fully transparent, hover uses 40 and press uses 81.
        /// </summary>
        public static readonly DependencyProperty BorderDefaultTransparencyProperty =
            DependencyProperty.Register("BorderDefaultTransparency", typeof(byte), typeof(TwoStateIconButton)
                , new PropertyMetadata((byte)0));

        public byte BorderDefaultTransparency
        {
            get { return (byte)GetValue(BorderDefaultTransparencyProperty); }
            set { SetValue(BorderDefaultTransparencyProperty, value); }
        }
        
        public static readonly DependencyProperty BorderSelectedTransparencyProperty =
            DependencyProperty.Register("BorderSelectedTransparency", typeof(byte), typeof(TwoStateIconButton)
                , new PropertyMetadata((byte)0));

        public byte BorderSelectedTransparency
        {
            get { return (byte)GetValue(BorderSelectedTransparencyProperty); }
            set { SetValue(BorderSelectedTransparencyProperty, value); }
        }
        
        /// <summary>
        /// Only the hover and press alphas have a change callback. A new default or selected alpha
        /// takes effect at the next SetColor, which is triggered by a BackColor change or by load.
        /// </summary>
        public static readonly DependencyProperty BorderHoverTransparencyProperty =
            DependencyProperty.Register("BorderHoverTransparency", typeof(byte), typeof(TwoStateIconButton)
                , new PropertyMetadata((byte)40, OnBorderTransparencyChanged));

        public byte BorderHoverTransparency
        {
            get { return (byte)GetValue(BorderHoverTransparencyProperty); }
            set { SetValue(BorderHoverTransparencyProperty, value); }
        }
        
        public static readonly DependencyProperty BorderPressTransparencyProperty =
            DependencyProperty.Register("BorderPressTransparency", typeof(byte), typeof(TwoStateIconButton)
                , new PropertyMetadata((byte)81, OnBorderTransparencyChanged));

        public byte BorderPressTransparency
        {
            get { return (byte)GetValue(BorderPressTransparencyProperty); }
            set { SetValue(BorderPressTransparencyProperty, value); }
        }

        /// <summary>
        /// Skips the rebuild before load, because UserControl_Loaded builds every brush then. After
        /// load it reruns SetColor with the current BackColor, so hover and press pick up the new
        /// alpha.
        /// </summary>
        static private void OnBorderTransparencyChanged(DependencyObject obj,
            DependencyPropertyChangedEventArgs args)
        {
            if (obj is TwoStateIconButton twoStateButton)
            {
                if (twoStateButton.IsLoaded)
                {
                    twoStateButton.SetColor(twoStateButton.BackColor);
                }
            }
        }

        public static readonly DependencyProperty ImageMarginProperty =
            DependencyProperty.Register("ImageMargin", typeof(Thickness), typeof(TwoStateIconButton));

        public Thickness ImageMargin
        {
            get { return (Thickness)GetValue(ImageMarginProperty); }
            set { SetValue(ImageMarginProperty, value); }
        }

        /// <summary>
        /// ImageWidth and ImageHeight both default to 32.0.
        /// </summary>
        public static readonly DependencyProperty ImageWidthProperty =
            DependencyProperty.Register("ImageWidth", typeof(double), typeof(TwoStateIconButton)
                , new PropertyMetadata(32.0));

        public double ImageWidth
        {
            get { return (double)GetValue(ImageWidthProperty); }
            set { SetValue(ImageWidthProperty, value); }
        }
        
        public static readonly DependencyProperty ImageHeightProperty =
            DependencyProperty.Register("ImageHeight", typeof(double), typeof(TwoStateIconButton)
                , new PropertyMetadata(32.0));

        public double ImageHeight
        {
            get { return (double)GetValue(ImageHeightProperty); }
            set { SetValue(ImageHeightProperty, value); }
        }
        
        public static readonly DependencyProperty TextValueProperty =
            DependencyProperty.Register("TextValue", typeof(string), typeof(TwoStateIconButton));

        public string TextValue
        {
            get { return (string)GetValue(TextValueProperty); }
            set { SetValue(TextValueProperty, value); }
        }

        public static readonly DependencyProperty TextColorProperty =
            DependencyProperty.Register("TextColor", typeof(Brush), typeof(TwoStateIconButton));

        public Brush TextColor
        {
            get { return (Brush)GetValue(TextColorProperty); }
            // Applies the brush to the text at once only while unselected. While selected, the
            // text keeps TextColorSelected, and this brush is used when the selection clears
            // through the setter or SetColor.
            set
            {
                if (!IsSelected)
                {
                    IB_TextBlock.Foreground = value;
                }

                SetValue(TextColorProperty, value);
            }
        }

        public static readonly DependencyProperty TextColorSelectedProperty =
            DependencyProperty.Register("TextColorSelected", typeof(Brush), typeof(TwoStateIconButton));

        public Brush TextColorSelected
        {
            get { return (Brush)GetValue(TextColorSelectedProperty); }
            // Mirrors TextColor: the brush is applied immediately only while the button is
            // selected.
            set
            {
                if (IsSelected)
                {
                    IB_TextBlock.Foreground = value;
                }

                SetValue(TextColorSelectedProperty, value);
            }
        }

        public static readonly DependencyProperty TextMarginProperty =
            DependencyProperty.Register("TextMargin", typeof(Thickness), typeof(TwoStateIconButton));

        public Thickness TextMargin
        {
            get { return (Thickness)GetValue(TextMarginProperty); }
            set { SetValue(TextMarginProperty, value); }
        }

        /// <summary>
        /// Parses the colour string once and derives four brushes that differ only in alpha. For
        /// example, "#FF8000" with the default bytes gives hover ARGB (40, 255, 128, 0) and press
        /// (81, 255, 128, 0). A string the converter cannot parse makes the conversion throw. The
        /// method ends by repainting the border and text for the current IsSelected, so a rebuild
        /// shows at once.
        /// </summary>
        private void SetColor(string BackgroundColor)
        {
            var colorObj = (Color)ColorConverter.ConvertFromString(BackgroundColor);

            _borderBackgroundDefaultColor = new SolidColorBrush(Color.FromArgb(
                BorderDefaultTransparency,
                colorObj.R,
                colorObj.G,
                colorObj.B));

            _borderBackgroundSelectedColor = new SolidColorBrush(Color.FromArgb(
                BorderSelectedTransparency,
                colorObj.R,
                colorObj.G,
                colorObj.B));

            _borderBackgroundHoverColor = new SolidColorBrush(Color.FromArgb(
                BorderHoverTransparency,
                colorObj.R,
                colorObj.G,
                colorObj.B));

            _borderBackgroundPressColor = new SolidColorBrush(Color.FromArgb(
                BorderPressTransparency,
                colorObj.R,
                colorObj.G,
                colorObj.B));

            if (IsSelected)
            {
                IB_Border.Background = _borderBackgroundSelectedColor;
                IB_TextBlock.Foreground = TextColorSelected;
                IB_Border.BorderBrush = BorderBrushSelected;
            }
            else
            {
                IB_Border.Background = _borderBackgroundDefaultColor;
                IB_TextBlock.Foreground = TextColor;
                IB_Border.BorderBrush = new SolidColorBrush(Colors.Transparent);
            }
        }

        /// <summary>
        /// Hover replaces the background whether or not the button is selected. MouseLeave restores
        /// the brush that matches IsSelected.
        /// </summary>
        private void Button_MouseEnter(object sender, MouseEventArgs e)
        {
            IB_Border.Background = _borderBackgroundHoverColor;
        }

        private void Button_MouseLeave(object sender, MouseEventArgs e)
        {
            if (IsSelected)
            {
                IB_Border.Background = _borderBackgroundSelectedColor;
            }
            else
            {
                IB_Border.Background = _borderBackgroundDefaultColor;  
            }
        }

        /// <summary>
        /// Selection toggles on press, not on release. This assigns the press brush, then flips
        /// IsSelected through the CLR setter, which repaints border and text for the new state.
        /// </summary>
        private void Button_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            IB_Border.Background = _borderBackgroundPressColor;
            IsSelected = !IsSelected;
        }

        /// <summary>
        /// On release the background settles on the selected or default brush for the state just
        /// toggled, replacing any hover or press brush.
        /// </summary>
        private void Button_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (IsSelected)
            {
                IB_Border.Background = _borderBackgroundSelectedColor;
            }
            else
            {
                IB_Border.Background = _borderBackgroundDefaultColor;   
            }
        }

        /// <summary>
        /// Forwards the click as this control's Click, with the control as sender and a fresh
        /// RoutedEventArgs. With no subscribers, nothing is raised.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (this.Click != null)
            {
                this.Click(this, new RoutedEventArgs());
            }
        }

        /// <summary>
        /// Only IB_Border's opacity changes here; the text brush is left as it is.
        /// </summary>
        private void UserControl_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.IsEnabled == true)
            {
                IB_Border.Opacity = _borderBackgroundActiveOpacity;
            }
            else
            {
                IB_Border.Opacity = _borderBackgroundDisableOpacity;
            }
        }
    }
}
