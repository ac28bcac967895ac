/*
 * A switch-style control built around the templated ToggleButton mainToggleButton, in which a
 * round knob slides across a rounded track whose background changes between an on and an off
 * colour. Grid_SizeChanged sets the knob size and corner radius from the button's height, and
 * OnLoaded places the knob and sets the colour without animation. Each later change of
 * IsCheckedState runs a 0.2-second slide and colour fade. These methods look up named template
 * parts of mainToggleButton and compute the checked knob offset with the same formula.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using solmetix.Utilities;

namespace solmetix.Controls
{
    public partial class CommonToggleButton : UserControl
    {
        /// <summary>
        /// Default false; every change runs OnIsCheckedChanged, even before the control has been
        /// laid out.
        /// </summary>
        public static readonly DependencyProperty IsCheckedStateProperty = DependencyProperty.Register(
            "IsCheckedState",
            typeof(bool),
            typeof(CommonToggleButton),
            new PropertyMetadata(false, OnIsCheckedChanged));

        /// <summary>
        /// Default radius 4, replaced by Grid_SizeChanged with about half the button's height.
        /// </summary>
        public static readonly DependencyProperty ControlCornerRadiusProperty = DependencyProperty.Register(
            "ControlCornerRadius",
            typeof(CornerRadius),
            typeof(CommonToggleButton),
            new PropertyMetadata(new CornerRadius(4)));

        /// <summary>
        /// Default 20, replaced by Grid_SizeChanged; the offset calculations subtract it from the
        /// track width.
        /// </summary>
        public static readonly DependencyProperty CircleDiameterProperty = DependencyProperty.Register(
            "CircleDiameter",
            typeof(double),
            typeof(CommonToggleButton),
            new PropertyMetadata(20.0));

        /// <summary>
        /// Aqua here and LightGray below are only defaults, because OnLoaded ties both colours to
        /// theme resources.
        /// </summary>
        public static readonly DependencyProperty ToggleButtonOnBackgroundProperty =
            DependencyProperty.Register(
                "ToggleButtonOnBackground",
                typeof(Color),
                typeof(CommonToggleButton),
                new PropertyMetadata(Colors.Aqua));

        public static readonly DependencyProperty ToggleButtonOffBackgroundProperty =
            DependencyProperty.Register(
                "ToggleButtonOffBackground",
                typeof(Color),
                typeof(CommonToggleButton),
                new PropertyMetadata(Colors.LightGray));

        public CommonToggleButton()
        {
            InitializeComponent();

            this.Loaded += OnLoaded;
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // ApplyTemplate makes sure the template parts exist before FindName looks them up.
            mainToggleButton.ApplyTemplate();
            Border toggleBorder = (Border)mainToggleButton.Template.FindName("ToggleBtnBorder", mainToggleButton);
            Border border = (Border)mainToggleButton.Template.FindName("MainBorder", mainToggleButton);
            Ellipse ellipse = (Ellipse)mainToggleButton.Template.FindName("CircleButton",
                                                                           mainToggleButton);
            TranslateTransform transform = (TranslateTransform)mainToggleButton.Template.FindName(
                "CircleButtonTransform",
                mainToggleButton);

            // Before layout the width is 0, so the knob cannot be placed and nothing is changed.
            if (mainToggleButton.ActualWidth <= 0 || border is null || ellipse is null ||
                toggleBorder is null)
            {
                return;
            }

            // The knob's travel is the width, less the left padding of the three layers counted
            // once for each side, less the knob. With width 44, paddings 2, 0 and 0 and diameter
            // 20, the travel is 44 - 4 - 20 = 20.
            double offsetX = mainToggleButton.ActualWidth -
                            (2 * (toggleBorder.Padding.Left + border.Padding.Left +
                                  mainToggleButton.Padding.Left)) -
                            CircleDiameter;

            // From here on the two colour properties follow the named resources instead of their
            // defaults.
            SetResourceReference(ToggleButtonOnBackgroundProperty, "Option.CommonToggleButton.OnBackground");
            SetResourceReference(ToggleButtonOffBackgroundProperty, "Option.CommonToggleButton.OffBackground");

            if (IsCheckedState)
            {
                // A new SolidColorBrush is assigned because the colour animation's path goes
                // through SolidColorBrush.Color and needs such a brush to animate.
                border.Background = new SolidColorBrush(ToggleButtonOnBackground);
                transform.X = offsetX;
            }
            else
            {
                border.Background = new SolidColorBrush(ToggleButtonOffBackground);
                transform.X = 0.0;
            }
        }

        public bool IsCheckedState
        {
            get { return (bool)GetValue(IsCheckedStateProperty); }
            set { SetValue(IsCheckedStateProperty, value); }
        }

        public CornerRadius ControlCornerRadius
        {
            set { SetValue(ControlCornerRadiusProperty, value); }
            get { return (CornerRadius)GetValue(ControlCornerRadiusProperty); }
        }

        public double CircleDiameter
        {
            set { SetValue(CircleDiameterProperty, value); }
            get { return (double)GetValue(CircleDiameterProperty); }
        }

        /// <summary>
        /// Derives the knob size and corner radius from the button's actual height. With height 24,
        /// the radius is 12 - 2 = 10. With ToggleBtnBorder padding 2 at top and bottom, a 1-unit
        /// MainBorder border and no MainBorder padding, the diameter is 24 - (4 + 2) = 18.
        /// </summary>
        private void Grid_SizeChanged(object sender, SizeChangedEventArgs args)
        {
            double circleRadius = mainToggleButton.ActualHeight / 2;

            // A height of 6 or less keeps the full half-height as the radius.
            if (circleRadius > 3)
            {
                circleRadius -= 2;
            }

            mainToggleButton.ApplyTemplate();
            Border toggleBorder = (Border)mainToggleButton.Template.FindName("ToggleBtnBorder", mainToggleButton);
            Border border = (Border)mainToggleButton.Template.FindName("MainBorder", mainToggleButton);

            double circleDiameter = 0;
            if (border is not null && toggleBorder is not null)
            {
                double toggleBorderPaddingSum = toggleBorder.Padding.Top + toggleBorder.Padding.Bottom;
                double borderPaddingSum = border.BorderThickness.Top + border.BorderThickness.Bottom;
                borderPaddingSum += border.Padding.Top + border.Padding.Bottom;
                circleDiameter = mainToggleButton.ActualHeight - (toggleBorderPaddingSum + borderPaddingSum);
            }
            else
            {
                // When the parts are missing, 10 units are taken off the height, and the diameter
                // never goes below 10.
                circleDiameter = mainToggleButton.ActualHeight - 10;

                if (circleDiameter < 10)
                {
                    circleDiameter = 10;
                }
            }

            ControlCornerRadius = new CornerRadius(circleRadius);
            CircleDiameter = circleDiameter;

            // A checked knob rests at the far end, which moves with the width and diameter, so the
            // held animation value is released and the resting offset is set again.
            TranslateTransform transform = (TranslateTransform)mainToggleButton.Template.FindName(
                "CircleButtonTransform",
                mainToggleButton);
            if (IsCheckedState && transform is not null && border is not null && toggleBorder is not null &&
                mainToggleButton.ActualWidth > 0)
            {
                double offsetX = mainToggleButton.ActualWidth -
                                (2 * (toggleBorder.Padding.Left + border.Padding.Left +
                                      mainToggleButton.Padding.Left)) -
                                CircleDiameter;
                transform.BeginAnimation(TranslateTransform.XProperty, null);
                transform.X = offsetX;
            }
        }

        public Color ToggleButtonOnBackground
        {
            set { SetValue(ToggleButtonOnBackgroundProperty, value); }
            get { return (Color)GetValue(ToggleButtonOnBackgroundProperty); }
        }

        public Color ToggleButtonOffBackground
        {
            set { SetValue(ToggleButtonOffBackgroundProperty, value); }
            get { return (Color)GetValue(ToggleButtonOffBackgroundProperty); }
        }

        private static void OnIsCheckedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Also runs for changes made before load; ToggleButtonAnimation then returns early and
            // OnLoaded sets the starting state.
            CommonToggleButton btn = (CommonToggleButton)d;

            btn.ToggleButtonAnimation(btn.IsCheckedState);
        }

        /// <summary>
        /// Builds a new storyboard on every call that fades the track colour and slides the knob
        /// between 0 and the checked offset over 0.2 seconds. The From values are fixed, so a
        /// toggle made mid-slide restarts from the previous state's end position rather than from
        /// where the knob is. The storyboard's default fill behaviour holds the end values after it
        /// finishes.
        /// </summary>
        private void ToggleButtonAnimation(bool isChecked)
        {
            mainToggleButton.ApplyTemplate();
            Border toggleBorder = (Border)mainToggleButton.Template.FindName("ToggleBtnBorder", mainToggleButton);
            Border border = (Border)mainToggleButton.Template.FindName("MainBorder", mainToggleButton);
            Ellipse ellipse = (Ellipse)mainToggleButton.Template.FindName("CircleButton",
                                                                           mainToggleButton);

            if (mainToggleButton.ActualWidth <= 0 || border is null || ellipse is null ||
                toggleBorder is null)
            {
                return;
            }

            double mainWidth = mainToggleButton.ActualWidth;
            double sideSpace = 2 *
                              (toggleBorder.Padding.Left + border.Padding.Left + mainToggleButton.Padding.Left);

            double offsetX = mainWidth - sideSpace - CircleDiameter;

            if (isChecked)
            {
                ColorAnimation colorAnimation = new ColorAnimation
                {
                    From     = ToggleButtonOffBackground,
                    To       = ToggleButtonOnBackground,
                    Duration = TimeSpan.FromSeconds(0.2)
                };

                DoubleAnimation translateAnimation = new DoubleAnimation
                {
                    From     = 0,
                    To       = offsetX,
                    Duration = TimeSpan.FromSeconds(0.2)
                };

                Storyboard storyboard = new Storyboard();
                storyboard.Children.Add(colorAnimation);
                storyboard.Children.Add(translateAnimation);
                Storyboard.SetTarget(colorAnimation, border);
                Storyboard.SetTargetProperty(colorAnimation, new PropertyPath(
                                                 "(Border.Background).(SolidColorBrush.Color)"));
                // This path requires the ellipse's RenderTransform to be a TranslateTransform.
                Storyboard.SetTarget(translateAnimation, ellipse);
                Storyboard.SetTargetProperty(translateAnimation, new PropertyPath(
                                                 "(Ellipse.RenderTransform).(TranslateTransform.X)"));
                storyboard.Begin();
            }
            else
            {
                ColorAnimation colorAnimation = new ColorAnimation
                {
                    From     = ToggleButtonOnBackground,
                    To       = ToggleButtonOffBackground,
                    Duration = TimeSpan.FromSeconds(0.2)
                };

                DoubleAnimation translateAnimation = new DoubleAnimation
                {
                    From     = offsetX,
                    To       = 0,
                    Duration = TimeSpan.FromSeconds(0.2)
                };

                Storyboard storyboard = new Storyboard();
                storyboard.Children.Add(colorAnimation);
                storyboard.Children.Add(translateAnimation);
                Storyboard.SetTarget(colorAnimation, border);
                Storyboard.SetTargetProperty(colorAnimation, new PropertyPath(
                                                 "(Border.Background).(SolidColorBrush.Color)"));
                Storyboard.SetTarget(translateAnimation, ellipse);
                Storyboard.SetTargetProperty(translateAnimation, new PropertyPath(
                                                 "(Ellipse.RenderTransform).(TranslateTransform.X)"));
                storyboard.Begin();
            }
        }
    }
}
