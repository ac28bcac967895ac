/*
 * Draws a clickable icon button whose border background is one base color at four alpha levels:
 * idle, selected, hover and pressed. The mouse handlers and the selection setters swap between
 * these levels. SetColor builds the four brushes from BackColor's red, green and blue plus the
 * four transparency properties. It runs on Loaded and whenever BackColor changes, and the handlers
 * that read the brushes depend on it having run. Clicks on the inner button are re-raised as this
 * control's Click event, and disabling the control dims the border.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace solmetix.Controls;
/// <summary>
/// IconButton.xaml 的互動邏輯
/// </summary>
public partial class IconButton : System.Windows.Controls.UserControl
{
    /// <summary>
    /// Cached brushes read by the mouse handlers and the selection setters. They stay null until
    /// SetColor first runs and are replaced as a set each time it does.
    /// </summary>
    SolidColorBrush _borderBackgroundDefaultColor;
    SolidColorBrush _borderBackgroundSelectedColor;
    SolidColorBrush _borderBackgroundHoverColor;
    SolidColorBrush _borderBackgroundPressColor;

    /// <summary>
    /// Border opacity for the enabled and disabled states; 0.24 leaves a disabled button at about a
    /// quarter strength.
    /// </summary>
    double _borderBackgroundActiveOpacity = 1;
    double _borderBackgroundDisableOpacity = 0.24;

    public IconButton()
    {
        InitializeComponent();
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        SetColor(BackColor);
    }

    /// <summary>
    /// Defaults to white and must be a string ColorConverter can parse. The change callback
    /// rebuilds all four brushes at once, and Loaded calls SetColor again so the default applies
    /// even when no value is ever set.
    /// </summary>
    public static readonly DependencyProperty BackColorProperty =
    DependencyProperty.Register("BackColor", typeof(string), typeof(IconButton),
        new PropertyMetadata("#FFFFFF", OnBackColorChanged));
    public string BackColor
    {
        get => (string)GetValue(BackColorProperty);
        set
        {
            SetValue(BackColorProperty, value);
        }
    }

    static void OnBackColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs args)
    {
        // The callback is static, so the instance is recovered from the sender before its brushes
        // are rebuilt.
        if (obj as IconButton is IconButton ib)
        {
            ib.SetColor((string)args.NewValue);
        }
    }

    public static readonly DependencyProperty CornerRadiusProperty =
        DependencyProperty.Register("CornerRadius", typeof(string), typeof(IconButton),
           new PropertyMetadata("0"));
    public string CornerRadius
    {
        get => (string)GetValue(CornerRadiusProperty);
        set
        {
            SetValue(CornerRadiusProperty, value);
        }
    }

    public static readonly DependencyProperty SourceProperty =
        DependencyProperty.Register("Source", typeof(System.Windows.Media.ImageSource), typeof(IconButton));
    public ImageSource Source
    {
        get => (ImageSource)GetValue(SourceProperty);
        set
        {
            SetValue(SourceProperty, value);
        }
    }

    public static readonly DependencyProperty IsSelectedProperty =
        DependencyProperty.Register("IsSelected", typeof(bool), typeof(IconButton),
            new PropertyMetadata(false));
    /// <summary>
    /// Bindings, styles and XAML attributes set this through SetValue and bypass the setter below.
    /// The border repaint in the setter therefore runs only when code assigns the property
    /// directly; SetColor repeats the same repaint.
    /// </summary>
    public bool IsSelected
    {
        get => (bool)GetValue(IsSelectedProperty);
        set
        {
            if (value == true)
            {
                IB_Border.Background = _borderBackgroundSelectedColor;
                IB_Border.BorderBrush = BorderBrushSelected;
            }
            else
            {
                IB_Border.Background = _borderBackgroundDefaultColor;
                // A fresh transparent brush hides the border outline whenever the button is not
                // selected.
                IB_Border.BorderBrush = new SolidColorBrush(Colors.Transparent);
            }

            SetValue(IsSelectedProperty, value);
        }
    }

    public static readonly DependencyProperty CommandProperty =
            DependencyProperty.Register("Command", typeof(ICommand), typeof(IconButton));

    public ICommand Command
    {
        get => (ICommand)GetValue(CommandProperty);
        set
        {
            SetValue(CommandProperty, value);
        }
    }

    public static readonly DependencyProperty CommandParameterProperty =
        DependencyProperty.Register("CommandParameter", typeof(object), typeof(IconButton));

    public object CommandParameter
    {
        get => GetValue(CommandParameterProperty);
        set => SetValue(CommandParameterProperty, value);
    }

    /// <summary>
    /// Outline shown only while selected. It defaults to a transparent brush, so selection changes
    /// only the background unless a brush is supplied.
    /// </summary>
    public static readonly DependencyProperty BorderBrushSelectedProperty =
        DependencyProperty.Register(nameof(BorderBrushSelected), typeof(System.Windows.Media.Brush), typeof(IconButton),
            new PropertyMetadata(new SolidColorBrush(Colors.Transparent)));

    public Brush BorderBrushSelected
    {
        get => (Brush)GetValue(BorderBrushSelectedProperty);
        set
        {
            // Setting this while unselected stores the brush without showing it; it appears on the
            // next selection through IsSelected or SetColor.
            if (IsSelected == true)
                IB_Border.BorderBrush = value;
            else
                IB_Border.BorderBrush = new SolidColorBrush(Colors.Transparent);

            SetValue(BorderBrushSelectedProperty, value);
        }
    }

    /// <summary>
    /// Alpha byte, 0 to 255, for the idle background; the default 0 makes the idle button fully
    /// transparent whatever BackColor is.
    /// </summary>
    public static readonly DependencyProperty BorderDefaultTransparencyProperty =
        DependencyProperty.Register(nameof(BorderDefaultTransparency), typeof(byte), typeof(IconButton),
            new PropertyMetadata(byte.MinValue));

    public byte BorderDefaultTransparency
    {
        get => (byte)GetValue(BorderDefaultTransparencyProperty);
        set => SetValue(BorderDefaultTransparencyProperty, value);
    }

    /// <summary>
    /// Alpha bytes for the selected, hover and pressed backgrounds default to 20, 20 and 40. None
    /// of the four transparency properties has a change callback, so a new value is seen only when
    /// SetColor next runs, on a BackColor change or on Loaded.
    /// </summary>
    public static readonly DependencyProperty BorderSelectedTransparencyProperty =
        DependencyProperty.Register(nameof(BorderSelectedTransparency), typeof(byte), typeof(IconButton),
            new PropertyMetadata((byte)20));

    public byte BorderSelectedTransparency
    {
        get => (byte)GetValue(BorderSelectedTransparencyProperty);
        set => SetValue(BorderSelectedTransparencyProperty, value);
    }

    public static readonly DependencyProperty BorderHoverTransparencyProperty =
        DependencyProperty.Register(nameof(BorderHoverTransparency), typeof(byte), typeof(IconButton),
            new PropertyMetadata((byte)20));

    public byte BorderHoverTransparency
    {
        get => (byte)GetValue(BorderHoverTransparencyProperty);
        set => SetValue(BorderHoverTransparencyProperty, value);
    }

    public static readonly DependencyProperty BorderPressTransparencyProperty =
        DependencyProperty.Register(nameof(BorderPressTransparency), typeof(byte), typeof(IconButton),
            new PropertyMetadata((byte)40));

    public byte BorderPressTransparency
    {
        get => (byte)GetValue(BorderPressTransparencyProperty);
        set => SetValue(BorderPressTransparencyProperty, value);
    }

    public static readonly DependencyProperty ImageMarginProperty =
        DependencyProperty.Register(nameof(ImageMargin), typeof(Thickness), typeof(IconButton));

    public Thickness ImageMargin
    {
        get => (Thickness)GetValue(ImageMarginProperty);
        set => SetValue(ImageMarginProperty, value);
    }

    /// <summary>
    /// Icon size defaults to 32 by 32.
    /// </summary>
    public static readonly DependencyProperty ImageWidthProperty =
        DependencyProperty.Register(nameof(ImageWidth), typeof(double), typeof(IconButton),
            new PropertyMetadata(32.0));

    public double ImageWidth
    {
        get => (double)GetValue(ImageWidthProperty);
        set => SetValue(ImageWidthProperty, value);
    }

    public static readonly DependencyProperty ImageHeightProperty =
        DependencyProperty.Register(nameof(ImageHeight), typeof(double), typeof(IconButton),
            new PropertyMetadata(32.0));

    public double ImageHeight
    {
        get => (double)GetValue(ImageHeightProperty);
        set => SetValue(ImageHeightProperty, value);
    }

    public static readonly DependencyProperty TextValueProperty =
        DependencyProperty.Register("TextValue", typeof(string), typeof(IconButton));

    public string TextValue
    {
        get => (string)GetValue(TextValueProperty);
        set => SetValue(TextValueProperty, value);
    }

    public static readonly DependencyProperty TextColorProperty =
        DependencyProperty.Register("TextColor", typeof(System.Windows.Media.Brush), typeof(IconButton));

    public Brush TextColor
    {
        get => (Brush)GetValue(TextColorProperty);
        set => SetValue(TextColorProperty, value);
    }

    public static readonly DependencyProperty TextColorSelectedProperty =
        DependencyProperty.Register("TextColorSelected", typeof(System.Windows.Media.Brush), typeof(IconButton));

    public Brush TextColorSelected
    {
        get => (Brush)GetValue(TextColorSelectedProperty);
        set => SetValue(TextColorSelectedProperty, value);
    }


    public static readonly DependencyProperty TextMarginProperty =
        DependencyProperty.Register(nameof(TextMargin), typeof(Thickness), typeof(IconButton));

    public Thickness TextMargin
    {
        get => (Thickness)GetValue(TextMarginProperty);
        set => SetValue(TextMarginProperty, value);
    }


    /// <summary>
    /// Example: BackColor "#3366FF" with the default transparencies gives idle #003366FF, selected
    /// and hover #143366FF, and pressed #283366FF, since 20 and 40 are 0x14 and 0x28. Any alpha
    /// written in BackColor is dropped because only R, G and B are copied, and a string
    /// ColorConverter cannot parse throws here.
    /// </summary>
    void SetColor(string BackgroundColor)
    {
        var color = (Color)ColorConverter.ConvertFromString(BackgroundColor);

        _borderBackgroundDefaultColor = new SolidColorBrush(Color.FromArgb(BorderDefaultTransparency, color.R, color.G, color.B));
        _borderBackgroundSelectedColor = new SolidColorBrush(Color.FromArgb(BorderSelectedTransparency, color.R, color.G, color.B));
        _borderBackgroundHoverColor = new SolidColorBrush(Color.FromArgb(BorderHoverTransparency, color.R, color.G, color.B));
        _borderBackgroundPressColor = new SolidColorBrush(Color.FromArgb(BorderPressTransparency, color.R, color.G, color.B));

        // Reapplies the current selection state so a color change shows at once rather than on the
        // next mouse event.
        if (IsSelected == true)
        {
            IB_Border.Background = _borderBackgroundSelectedColor;
            IB_Border.BorderBrush = BorderBrushSelected;
        }
        else
        {
            IB_Border.Background = _borderBackgroundDefaultColor;
            IB_Border.BorderBrush = new SolidColorBrush(Colors.Transparent);
        }
    }

    private void Button_MouseEnter(object sender, MouseEventArgs e)
    {
        // Hover overrides the selected tint too; MouseLeave restores whichever of selected or idle
        // applies.
        IB_Border.Background = _borderBackgroundHoverColor;
    }

    private void Button_MouseLeave(object sender, MouseEventArgs e)
    {
        if (IsSelected == true)
            IB_Border.Background = _borderBackgroundSelectedColor;
        else
            IB_Border.Background = _borderBackgroundDefaultColor;
    }

    /// <summary>
    /// The pressed tint is applied on the tunneling preview event, before any inner element can
    /// mark the press handled.
    /// </summary>
    private void Button_PreviewMouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
        IB_Border.Background = _borderBackgroundPressColor;
    }

    private void Button_PreviewMouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
    {
        // Release goes straight back to selected or idle, not to hover, even though the pointer is
        // still over the button; hover returns only on the next MouseEnter.
        if (IsSelected == true)
            IB_Border.Background = _borderBackgroundSelectedColor;
        else
            IB_Border.Background = _borderBackgroundDefaultColor;
    }

    public event RoutedEventHandler? Click;

    /// <summary>
    /// Re-raises as a plain CLR event with this control as sender and a fresh RoutedEventArgs, so
    /// handlers never see the inner button or its event data.
    /// </summary>
    private void Button_Click(object sender, RoutedEventArgs e)
    {
        if (Click != null)
            Click(this, new RoutedEventArgs());
    }

    private void UserControl_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        IB_Border.Opacity = IsEnabled == true ? _borderBackgroundActiveOpacity : _borderBackgroundDisableOpacity;
    }
}
