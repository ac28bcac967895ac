/*
 * Shows or hides a submenu's scroll-up and scroll-down RepeatButtons to match the scroll position
 * of a ScrollViewer. Setting the AutoWireChrome attached property to true on a ScrollViewer starts
 * the wiring, either at once or on its first Loaded. Wiring finds the two buttons by name through
 * the ScrollViewer's direct parent Grid, sets a private flag on the viewer, and hooks
 * ScrollChanged and SizeChanged to Update. Unloaded clears the flag. Update compares the vertical
 * offset with the largest possible offset and collapses each arrow that has nothing left to scroll
 * toward.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace solmetix
{
    /// <summary>
    /// MainMenu 的 SubMenuBorder 上下箭头显隐：
    /// 内容可滚动时才显示向上/向下按钮，滚到边界时隐藏对应方向的箭头。
    /// </summary>
    public static class MenuScrollChrome
    {
        /// <summary>
        /// Tolerance in device-independent units, so a fractional offset at either end still counts
        /// as being at that edge.
        /// </summary>
        private const double Epsilon = 0.5;

        /// <summary>
        /// 已附加箭头挂接的标记，防止重复挂 ScrollChanged。
        /// </summary>
        private static readonly DependencyProperty ScrollChromeAttachedProperty =
            DependencyProperty.RegisterAttached(
                "ScrollChromeAttached",
                typeof(bool),
                typeof(MenuScrollChrome),
                new PropertyMetadata(false));

        /// <summary>
        /// Only a ScrollViewer reacts, and only when the value becomes true; changing it back to
        /// false leaves any hooked handlers in place.
        /// </summary>
        public static readonly DependencyProperty AutoWireChromeProperty =
            DependencyProperty.RegisterAttached(
                "AutoWireChrome",
                typeof(bool),
                typeof(MenuScrollChrome),
                new PropertyMetadata(false, OnAutoWireChromeChanged));

        public static void SetAutoWireChrome(DependencyObject element, bool value)
        {
            element.SetValue(AutoWireChromeProperty, value);
        }

        public static bool GetAutoWireChrome(DependencyObject element)
        {
            return (bool)element.GetValue(AutoWireChromeProperty);
        }

        private static void OnAutoWireChromeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is ScrollViewer sv))
                return;

            if (!(bool)e.NewValue)
                return;

            // GetParent is used during wiring, so a viewer that is not yet loaded is wired from
            // its Loaded event instead.
            if (sv.IsLoaded)
                WireFromNames(sv);
            else
                sv.Loaded += OnScrollViewerLoaded;
        }

        private static void OnScrollViewerLoaded(object sender, RoutedEventArgs e)
        {
            var sv = (ScrollViewer)sender;
            // The handler removes itself, so one subscription leads to one wiring attempt.
            sv.Loaded -= OnScrollViewerLoaded;
            WireFromNames(sv);
        }

        /// <summary>
        /// 从同一 SubMenuGrid 内按名称查找 SubMenuScrollUp / SubMenuScrollDown，无需模板命名作用域。
        /// </summary>
        private static void WireFromNames(ScrollViewer sv)
        {
            // 防止重复挂载 ScrollChanged
            if ((bool)sv.GetValue(ScrollChromeAttachedProperty))
                return;

            // Only the direct visual parent is searched. If it is not a Grid, or either button is
            // missing, nothing is hooked and the flag stays false, so a later attempt can still
            // wire.
            if (!(VisualTreeHelper.GetParent(sv) is Grid grid))
                return;

            if (!(grid.FindName("SubMenuScrollUp") is RepeatButton up) ||
                !(grid.FindName("SubMenuScrollDown") is RepeatButton down))
                return;

            sv.SetValue(ScrollChromeAttachedProperty, true);
            // The lambdas capture this viewer and these two buttons; each successful wiring adds a
            // new pair of handlers.
            sv.ScrollChanged += (_, __) => Update(sv, up, down);
            sv.SizeChanged += (_, __) => Update(sv, up, down);

            // 卸载时清除标记，使主题热切换后重新挂载
            sv.Unloaded += (_, __) => sv.SetValue(ScrollChromeAttachedProperty, false);

            // Runs once immediately, so the arrows are correct before any scroll or size event
            // arrives.
            Update(sv, up, down);
        }

        private static void Update(ScrollViewer? sv, RepeatButton? up, RepeatButton? down)
        {
            if (sv == null || up == null || down == null)
                return;

            double extentHeight = sv.ExtentHeight;
            double viewportHeight = sv.ViewportHeight;
            double offset = sv.VerticalOffset;

            if (double.IsNaN(extentHeight) || double.IsNaN(viewportHeight) || double.IsNaN(offset))
                return;

            // Example: extent 300 and viewport 200 give max 100. Offset 0 hides up and shows down.
            // Offset 99.6 hides down, since 99.6 < 99.5 is false. Extent 150 with viewport 200
            // gives max 0, and both arrows collapse.
            double maxOffset = Math.Max(0, extentHeight - viewportHeight);

            bool canUp = offset > Epsilon;
            bool canDown = offset < maxOffset - Epsilon;

            up.Visibility = canUp ? Visibility.Visible : Visibility.Collapsed;
            down.Visibility = canDown ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}
