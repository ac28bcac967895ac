using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace common.Controls.Adorners
{
    /// <summary>
    /// Draws a grey hint over an empty TextBox. Any other adorned element draws nothing.
    /// </summary>
    public class PlaceholderAdorner : Adorner
    {
        public string Placeholder { get; set; }

        public PlaceholderAdorner(UIElement element, string placeholder) : base(element)
        {
            Placeholder = placeholder;
            // Clicks pass through to the TextBox underneath.
            IsHitTestVisible = false; // ✅ 确保占位符不会干扰鼠标操作
        }

        protected override void OnRender(DrawingContext dc)
        {
            // The hint disappears as soon as the box holds any text, and reappears when it is
            // empty again.
            if (AdornedElement is not TextBox textBox || !string.IsNullOrEmpty(textBox.Text))
                return;

            // 获取 `TextBox` 的内边距
            double paddingLeft = textBox.Padding.Left + 2.0; // 额外增加 2px，模拟 caret 的位置
            double paddingTop = textBox.Padding.Top + 1.0;   // 额外增加 1px，确保文字对齐
            // Clamped at zero so a box narrower than its padding still gives valid text bounds; a
            // box with no height left inside its padding draws nothing.
            double maxWidth = Math.Max(0, textBox.ActualWidth - paddingLeft - textBox.Padding.Right);
            double maxHeight = Math.Max(0, textBox.ActualHeight - paddingTop - textBox.Padding.Bottom);
            if (maxHeight <= 0)
                return;

            FormattedText formattedText = new(
                Placeholder,
                CultureInfo.CurrentCulture,
                FlowDirection.LeftToRight,
                new Typeface(textBox.FontFamily, textBox.FontStyle, textBox.FontWeight, textBox.FontStretch),
                textBox.FontSize,
                Brushes.Gray,
                VisualTreeHelper.GetDpi(this).PixelsPerDip)
            {
                MaxTextWidth = maxWidth,  // 让占位符受 `TextBox` 宽度影响
                MaxTextHeight = maxHeight,
                Trimming = TextTrimming.CharacterEllipsis // 允许单行截断
            };

            // Drawn at the padded origin so the hint sits where typed text would begin.
            dc.DrawText(formattedText, new Point(paddingLeft, paddingTop));
        }
    }
}
