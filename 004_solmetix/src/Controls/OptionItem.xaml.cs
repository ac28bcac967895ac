/*
 * Provides a reusable option row: a title plus one of six alternate controls, chosen by the
 * ItemType string, with the other five set Hidden. Dependency properties carry text, checked
 * state, combo-box source and paths, and sizes so XAML can bind them. Changes to ItemType and
 * IsShowImage are applied through static property-changed callbacks, so bindings and styles take
 * effect as well as direct assignment. Clicks on the inner buttons and combo-box selection changes
 * are raised again as Click and SelectionChanged, with the OptionItem as sender. When the grid is
 * resized, the title is capped at its measured text width, gets a tooltip when clipped, and the
 * image link text block takes the remaining width.
 */
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Navigation;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    /// <summary>
    /// OptionItem.xaml 的交互逻辑
    /// </summary>
    public partial class OptionItem : UserControl
    {
        /// <summary>
        /// Registered under the CLR wrapper name ItemType; every change runs SetControlType
        /// through OnItemTypeChanged.
        /// </summary>
        public static readonly DependencyProperty ItemTypeProperty =
            DependencyProperty.Register("ItemType", typeof(string), typeof(OptionItem), new PropertyMetadata("", OnItemTypeChanged));

        /// <summary>
        /// WPF calls this static callback for every instance. The cast guards against a
        /// non-OptionItem target, though registration limits the owner to OptionItem.
        /// </summary>
        private static void OnItemTypeChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            OptionItem control = d as OptionItem;
            if (control != null)
            {
                // A non-string new value becomes null, which matches no branch in SetControlType
                // and so changes no visibility.
                control.SetControlType(e.NewValue as string);
            }
        }

        /// <summary>
        /// Text properties with "" metadata start empty instead of null; StandardBtnText below has
        /// no metadata and starts null.
        /// </summary>
        public static readonly DependencyProperty TitleTextProperty =
            DependencyProperty.Register("TitleText", typeof(string), typeof(OptionItem), new PropertyMetadata(""));

        public static readonly DependencyProperty StandardBtnTextProperty =
            DependencyProperty.Register("StandardBtnText", typeof(string), typeof(OptionItem));

        public static readonly DependencyProperty ContentTextProperty =
            DependencyProperty.Register("ContentText", typeof(string), typeof(OptionItem), new PropertyMetadata(""));

        public static readonly DependencyProperty TextBoxTextProperty =
            DependencyProperty.Register("TextBoxText", typeof(string), typeof(OptionItem), new PropertyMetadata(""));

        /// <summary>
        /// Registered without metadata, so IsChecked starts at false, the default for bool.
        /// </summary>
        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool), typeof(OptionItem));

        /// <summary>
        /// The source, display path and value path are passed straight through to the inner combo
        /// box by the XAML bindings; no code here reads them.
        /// </summary>
        public static readonly DependencyProperty ComboBoxItemSourceProperty =
            DependencyProperty.Register("ComboBoxItemSource", typeof(ObservableCollection<TabOptionConfig.ComboBoxItem>), typeof(OptionItem));

        public static readonly DependencyProperty ComboBoxDisplayMemberPathProperty =
            DependencyProperty.Register("ComboBoxDisplayMemberPath", typeof(string), typeof(OptionItem));

        public static readonly DependencyProperty ComboBoxSelectedValuePathProperty =
            DependencyProperty.Register("ComboBoxSelectedValuePath", typeof(string), typeof(OptionItem));

        /// <summary>
        /// An int with no metadata, so the selected value starts at 0.
        /// </summary>
        public static readonly DependencyProperty ComboBoxSelectedValueProperty =
            DependencyProperty.Register("ComboBoxSelectedValue", typeof(int), typeof(OptionItem));

        /// <summary>
        /// Default text box size is 30 by 24.
        /// </summary>
        public static readonly DependencyProperty TextBoxWidthProperty =
            DependencyProperty.Register("TextBoxWidth", typeof(double), typeof(OptionItem), new PropertyMetadata(30.0));
        public static readonly DependencyProperty TextBoxHeightProperty =
            DependencyProperty.Register("TextBoxHeight", typeof(double), typeof(OptionItem), new PropertyMetadata(24.0));

        /// <summary>
        /// Default combo box size is 100 by 32.
        /// </summary>
        public static readonly DependencyProperty ComboBoxWidthProperty =
            DependencyProperty.Register("ComboBoxWidth", typeof(double), typeof(OptionItem), new PropertyMetadata(100.0));
        public static readonly DependencyProperty ComboBoxHeightProperty =
            DependencyProperty.Register("ComboBoxHeight", typeof(double), typeof(OptionItem), new PropertyMetadata(32.0));

        public static readonly DependencyProperty ImageURIProperty =
            DependencyProperty.Register("ImageURI", typeof(Uri), typeof(OptionItem));

        /// <summary>
        /// The callback runs only when the value actually changes, so the default false never
        /// triggers it. The link block keeps its XAML visibility until IsShowImage is first set to
        /// true.
        /// </summary>
        public static readonly DependencyProperty IsShowImageProperty =
            DependencyProperty.Register("IsShowImage", typeof(bool), typeof(OptionItem), new PropertyMetadata(false, OnIsShowImageChanged));

        public static readonly DependencyProperty StandardBtnIsEnabledProperty =
            DependencyProperty.Register("StandardBtnIsEnabled", typeof(bool), typeof(OptionItem), new PropertyMetadata(true));

        /// <summary>
        /// NaN is WPF's auto size, so the text block sizes to its content unless a width or height
        /// is given.
        /// </summary>
        public static readonly DependencyProperty TextBlockWidthProperty =
            DependencyProperty.Register("TextBlockWidth", typeof(double), typeof(OptionItem), new PropertyMetadata(double.NaN));
        public static readonly DependencyProperty TextBlockHeightProperty =
            DependencyProperty.Register("TextBlockHeight", typeof(double), typeof(OptionItem), new PropertyMetadata(double.NaN));

        public OptionItem()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Matching is exact and case-sensitive. An unknown type, including the default "", leaves
        /// every visibility as the XAML set it. Hidden keeps each unused control's layout space,
        /// unlike Collapsed.
        /// </summary>
        void SetControlType(string type)
        {
            if(type == "ToggleButton")
            {
                OptionToggleBtn.Visibility = System.Windows.Visibility.Visible;
                OptionBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionComboBox.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBlock.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBox.Visibility = System.Windows.Visibility.Hidden;
                OptionIconButton.Visibility = System.Windows.Visibility.Hidden;
            }
            else if(type == "StandardButton")
            {
                OptionToggleBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionBtn.Visibility = System.Windows.Visibility.Visible;
                OptionComboBox.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBlock.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBox.Visibility = System.Windows.Visibility.Hidden;
                OptionIconButton.Visibility = System.Windows.Visibility.Hidden;
            }
            else if(type == "ComboBox")
            {
                OptionToggleBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionComboBox.Visibility = System.Windows.Visibility.Visible;
                OptionTextBlock.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBox.Visibility = System.Windows.Visibility.Hidden;
                OptionIconButton.Visibility = System.Windows.Visibility.Hidden;
            }
            else if(type == "TextBlock")
            {
                OptionToggleBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionComboBox.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBlock.Visibility = System.Windows.Visibility.Visible;
                OptionTextBox.Visibility = System.Windows.Visibility.Hidden;
                OptionIconButton.Visibility = System.Windows.Visibility.Hidden;
            }
            else if (type == "TextBox")
            {
                OptionToggleBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionComboBox.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBlock.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBox.Visibility = System.Windows.Visibility.Visible;
                OptionIconButton.Visibility = System.Windows.Visibility.Hidden;
            }
            else if (type == "IconButton")
            {
                OptionToggleBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionBtn.Visibility = System.Windows.Visibility.Hidden;
                OptionComboBox.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBlock.Visibility = System.Windows.Visibility.Hidden;
                OptionTextBox.Visibility = System.Windows.Visibility.Hidden;
                OptionIconButton.Visibility = System.Windows.Visibility.Visible;
            }
        }

        public string ItemType
        {
            get { return (string)GetValue(ItemTypeProperty); }
            // SetControlType runs from OnItemTypeChanged, so values set by binding, style or
            // SetValue also change which control is visible.
            set
            {
                SetValue(ItemTypeProperty, value);
            }

        }

        public string TitleText
        {
            get { return (string)GetValue(TitleTextProperty); }
            set { SetValue(TitleTextProperty, value); }
        }

        public string StandardBtnText
        {
            get { return (string)GetValue(StandardBtnTextProperty); }
            set { SetValue(StandardBtnTextProperty, value); }
        }

        public string ContentText
        {
            get { return (string)GetValue(ContentTextProperty); }
            set { SetValue(ContentTextProperty, value); }
        }

        public string TextBoxText
        {
            get { return (string)GetValue(TextBoxTextProperty); }
            set { SetValue(TextBoxTextProperty, value); }
        }

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public ObservableCollection<TabOptionConfig.ComboBoxItem> ComboBoxItemSource
        {
            get { return (ObservableCollection<TabOptionConfig.ComboBoxItem>)GetValue(ComboBoxItemSourceProperty); }
            set { SetValue(ComboBoxItemSourceProperty, value); }
        }

        public string ComboBoxDisplayMemberPath
        {
            get { return (string)GetValue(ComboBoxDisplayMemberPathProperty); }
            set { SetValue(ComboBoxDisplayMemberPathProperty, value); }
        }

        public string ComboBoxSelectedValuePath
        {
            get { return (string)GetValue(ComboBoxSelectedValuePathProperty); }
            set { SetValue(ComboBoxSelectedValuePathProperty, value); }
        }
        public int ComboBoxSelectedValue
        {
            get { return (int)GetValue(ComboBoxSelectedValueProperty); }
            set { SetValue(ComboBoxSelectedValueProperty, value); }
        }

        public event RoutedEventHandler Click;
        /// <summary>
        /// Raised as a plain CLR event with this control as sender and fresh RoutedEventArgs, so
        /// handlers never see which inner button was clicked.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (Click != null)
            {
                Click(this, new RoutedEventArgs());
            }
        }

        public double TextBoxWidth
        {
            get { return (double)GetValue(TextBoxWidthProperty); }
            set { SetValue(TextBoxWidthProperty, value); }
        }

        public double TextBoxHeight
        {
            get { return (double)GetValue(TextBoxHeightProperty); }
            set { SetValue(TextBoxHeightProperty, value); }
        }

        public double ComboBoxWidth
        {
            get { return (double)GetValue(ComboBoxWidthProperty); }
            set { SetValue(ComboBoxWidthProperty, value); }
        }

        public double ComboBoxHeight
        {
            get { return (double)GetValue(ComboBoxHeightProperty); }
            set { SetValue(ComboBoxHeightProperty, value); }
        }

        /// <summary>
        /// Opens the clicked link through the shell with the OS default handler. FileName is set to
        /// AbsoluteUri, replacing the value the constructor received. Any exception is swallowed,
        /// and Handled is set on both paths so the navigation goes no further.
        /// </summary>
        private void Link_RequestNavigate(object sender, RequestNavigateEventArgs args)
        {
            try
            {
                Process.Start(new ProcessStartInfo(args.Uri.ToString())
                {
                    FileName = args.Uri.AbsoluteUri,
                    UseShellExecute = true,
                });
                args.Handled = true;
            }
            catch (Exception)
            {
                args.Handled = true;
            }
        }

        public Uri ImageURI
        {
            get { return (Uri)GetValue(ImageURIProperty); }
            set { SetValue(ImageURIProperty, value); }
        }

        public bool IsShowImage
        {
            get { return (bool)GetValue(IsShowImageProperty); }
            set 
            {
                // This setter runs only for direct CLR assignment, not for bindings. The change
                // callback already sets both Visible and Collapsed, so the extra line here only
                // repeats the Visible case.
                SetValue(IsShowImageProperty, value);
                if (value)
                {
                    ImageURITextblock.Visibility = Visibility.Visible;
                }
            }
        }

        static void OnIsShowImageChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            OptionItem control = d as OptionItem;
            if (control != null)
            {
                bool isShowImage = (bool)e.NewValue;
                // False gives Collapsed, so the link block also gives up its layout space.
                control.ImageURITextblock.Visibility = isShowImage ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        public bool StandardBtnIsEnabled
        {
            get { return (bool)GetValue(StandardBtnIsEnabledProperty); }
            set { SetValue(StandardBtnIsEnabledProperty, value); }
        }

        /// <summary>
        /// Measures the single-line width of the text with the text block's own font face, size and
        /// current DPI. Trailing spaces count, so "Name " is wider than "Name". The brush has no
        /// effect on width.
        /// </summary>
        private double MeasureTextWidth(string text, TextBlock textBlock)
        {
            var typeface = new Typeface(textBlock.FontFamily,
                                        textBlock.FontStyle,
                                        textBlock.FontWeight,
                                        textBlock.FontStretch);
            var dpi = VisualTreeHelper.GetDpi(textBlock).PixelsPerDip;
            var formattedText = new FormattedText(
                text,
                System.Globalization.CultureInfo.CurrentCulture,
                FlowDirection.LeftToRight,
                typeface,
                textBlock.FontSize,
                Brushes.Black,
                dpi);

            return formattedText.WidthIncludingTrailingWhitespace;
        }

        private void Grid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The title can never grow wider than its own text, plus 0.5 device-independent pixels
            // of slack.
            OptionTitle.MaxWidth = MeasureTextWidth(OptionTitle.Text, OptionTitle) + 0.5;
            // The tooltip appears only when the measured width exceeds the rendered width, i.e.
            // the title is clipped; for example, measured 120 against an actual 90 shows the full
            // text as a tooltip.
            if (MeasureTextWidth(OptionTitle.Text, OptionTitle) > OptionTitle.ActualWidth)
            {
                OptionTitle.ToolTip = OptionTitle.Text;
            }
            else
            {
                OptionTitle.ToolTip = null;
            }

            // The link block's width is managed only while it is visible; a hidden or collapsed
            // block keeps its last width.
            if (!ImageURITextblock.IsVisible)
            {
                return;
            }
            if ((sender as Grid) == null)
            {
                return;
            }

            // The link gets whatever the grid has left after the title and its right margin. For
            // example, a 300-wide grid minus MaxWidth 120.5 and margin 10 leaves 169.5; a grid of
            // 130.5 or less falls back to MinWidth.
            var actualWidth = (sender as Grid).ActualWidth;
            var titleWidth = OptionTitle.MaxWidth + OptionTitle.Margin.Right;

            if (actualWidth > titleWidth)
            {
                ImageURITextblock.Width = actualWidth - titleWidth;
            }
            else
            {
                ImageURITextblock.Width = ImageURITextblock.MinWidth;
            }
        }

        public event SelectionChangedEventHandler SelectionChanged;
        
        /// <summary>
        /// The combo box's own event arguments are passed on unchanged; only the sender becomes
        /// this OptionItem.
        /// </summary>
        private void OptionComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (SelectionChanged != null)
            {
                SelectionChanged(this, e);
            }
        }

        /// <summary>
        /// Defaults to NaN (auto) through the metadata above; callers bind a fixed size when
        /// needed.
        /// </summary>
        public double TextBlockWidth
        {
            get { return (double)GetValue(TextBlockWidthProperty); }
            set { SetValue(TextBlockWidthProperty, value); }
        }

        public double TextBlockHeight
        {
            get { return (double)GetValue(TextBlockHeightProperty); }
            set { SetValue(TextBlockHeightProperty, value); }
        }
    }
}
