// Stands in for the ChromeTabs WPF library (not served by NuGet): the tab strip's item and panel
// controls and its window, which solmetix's WindowBase tests elements against when a tab is dropped.
using System.Windows;
using System.Windows.Controls;

namespace ChromeTabs
{
    /// <summary>One tab header of the strip.</summary>
    public class ChromeTabItem : HeaderedContentControl
    {
        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register(nameof(IsSelected), typeof(bool), typeof(ChromeTabItem), new PropertyMetadata(false));

        public bool IsSelected
        {
            get => (bool)GetValue(IsSelectedProperty);
            set => SetValue(IsSelectedProperty, value);
        }
    }

    /// <summary>The panel that lays the tab headers out side by side.</summary>
    public class ChromeTabPanel : StackPanel
    {
        public ChromeTabPanel()
        {
            Orientation = Orientation.Horizontal;
        }
    }

    /// <summary>A window that hosts a tab strip.</summary>
    public class ChromeWindow : Window
    {
    }
}
