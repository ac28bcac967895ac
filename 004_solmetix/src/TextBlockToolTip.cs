/*
 * Gives a TextBlock a tooltip holding its full text only while that text is wider than the space
 * it has. The Enable attached property hooks Update to the block's Loaded and SizeChanged events,
 * and unhooks it when set back to false. Update measures the text with FormattedText, using the
 * block's own font, flow direction and DPI. It compares that width with ActualWidth minus the
 * horizontal padding, then sets or clears ToolTip.
 */
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace solmetix
{
    public static class TextBlockToolTip
    {
        /// <summary>
        /// Only TextBlocks react; the callback fires only when the value actually changes, so
        /// setting true twice does not double the handlers.
        /// </summary>
        public static readonly DependencyProperty EnableProperty =
            DependencyProperty.RegisterAttached(
                "Enable",
                typeof(bool),
                typeof(TextBlockToolTip),
                new PropertyMetadata(false, OnEnableChanged));

        public static void SetEnable(DependencyObject element, bool value)
        {
            element.SetValue(EnableProperty, value);
        }

        public static bool GetEnable(DependencyObject element)
        {
            return (bool)element.GetValue(EnableProperty);
        }

        private static void OnEnableChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not TextBlock textBlock)
                return;

            if ((bool)e.NewValue)
            {
                // One method serves both events because SizeChangedEventArgs derives from
                // RoutedEventArgs.
                textBlock.Loaded += Update;
                textBlock.SizeChanged += Update;
            }
            else
            {
                // Unhooking leaves whatever ToolTip the block currently has.
                textBlock.Loaded -= Update;
                textBlock.SizeChanged -= Update;
            }
        }

        private static void Update(object sender, RoutedEventArgs e)
        {
            if (sender is not TextBlock textBlock)
                return;

            // When the text block is loading, sender.Text is empty
            if (string.IsNullOrEmpty(textBlock.Text))
                return;

            var padding = textBlock.Padding.Left + textBlock.Padding.Right;
            // Example: ActualWidth 100 with padding 4 left and 4 right leaves 92 for the text.
            var width = textBlock.ActualWidth - padding;
            if (width <= 0)
                return;

            var typeface = new Typeface(
                textBlock.FontFamily,
                textBlock.FontStyle,
                textBlock.FontWeight,
                textBlock.FontStretch);

            // The brush has no effect on the measured width; PixelsPerDip makes the measurement
            // use the same DPI as the rendered text.
            var formattedText = new FormattedText(
                textBlock.Text,
                CultureInfo.CurrentCulture,
                textBlock.FlowDirection,
                typeface,
                textBlock.FontSize,
                Brushes.Black,
                VisualTreeHelper.GetDpi(textBlock).PixelsPerDip);

            // Example with width 92: text measuring 92.4 is not over, since 92.4 > 92.5 is false,
            // while 93 is, and gets the tooltip.
            if (formattedText.Width > width + 0.5) // add error tolerance 0.5
            {
                // Assigns only when the string differs, so repeated resizes do not replace an
                // equal tooltip; a non-string ToolTip is replaced by the text.
                if (textBlock.ToolTip as string != textBlock.Text)
                    textBlock.ToolTip = textBlock.Text;
            }
            else if (textBlock.ToolTip != null)
            {
                // This clears any tooltip, including one set elsewhere, whenever the text fits.
                textBlock.ToolTip = null;
            }
        }
    }
}
