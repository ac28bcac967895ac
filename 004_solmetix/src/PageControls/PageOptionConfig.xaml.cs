/*
 * Hosts the options screen: a side menu of page buttons and a frame that shows one options page at
 * a time. On load it binds to a TabOptionConfig data context, registers its page-change and
 * repaint callbacks, and sets up the window chrome. It then shows the General page and lays out
 * the menu for the current width. Menu buttons and search results go through the same steps:
 * navigate the frame to a cached page, clear every button's selection, and select the matching
 * one. Width changes decide whether the menu is pinned beside the content or opened as an animated
 * overlay that closes after each page choice.
 */
using common;
using common.Utilities;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using Microsoft.Web.WebView2.Core;
using Microsoft.Win32;
using System;
using System.Net.NetworkInformation;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Navigation;
using solmetix.Controls;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageOptionConfig.xaml
    /// </summary>
    public partial class PageOptionConfig : UserControl, ILogSource
    {
        //
        // For Log
        public BgTask BackgroundTask { get; set; }
        /// <summary>
        /// Name under which this control's log entries are grouped.
        /// </summary>
        public string ModuleName { get { return "OptionConfig"; } }


        /// <summary>
        /// Page widths at or below this many pixels unpin the menu: a width of 640 is narrow, while
        /// 641 pins it.
        /// </summary>
        public const int WidthNarrowView = 640;
        /// <summary>
        /// Width of the pinned menu column, and the target width of the overlay's opening
        /// animation.
        /// </summary>
        public const int WidthMenuGrid = 280;

        //
        // Data context
        private TabOptionConfig _dataContext;

        /// <summary>
        /// Option pages are built on first visit and then kept, so each page instance and its state
        /// is reused on every later switch back to it.
        /// </summary>
        private OptionGeneral _optionGeneral;
        private OptionConnect _optionConnect;
        private OptionAdvanced _optionAdvanced;
        private OptionProxy _optionProxy;
        private OptionAccount _optionAccount;
        private OptionOptimization _optionOptimization;
        private OptionAbout _optionAbout;

        private System.Threading.Timer _timer;


        /// <summary>
        /// Latest DPI reported to this control, also copied into the session's system information.
        /// </summary>
        private DpiScale _dpiScale;

        private TaskCompletionSource<IntPtr> _tcsSpareWnd;

        private bool _firstTimeConnected = true;

        /// <summary>
        /// One animation object is reused for every opening and closing of the overlay menu; only
        /// its From and To values change between runs.
        /// </summary>
        private DoubleAnimation _sidePaneAnimation = new DoubleAnimation();
        private AutoResetEvent _animationEvent = new AutoResetEvent(true);
        /// <summary>
        /// Collapsed (0) and expanded (WidthMenuGrid) widths of the overlay menu, set by
        /// InitSidePaneAnimation.
        /// </summary>
        private double _sidePaneWidth1;
        private double _sidePaneWidth2;



        public PageOptionConfig()
        {
            InitializeComponent();

            // Setup is deferred to Loaded, where the inherited DataContext, the host window and
            // the measured width can be read.
            Loaded += OnLoaded;
            SizeChanged += OnSizeChanged;
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Unhooked first, so the setup below runs only once even if the control is unloaded
            // and loaded again.
            Loaded -= OnLoaded;

            // Loads the 16-pixel frame of the icon as the title-row logo.
            this.ImageLogo.Source = ImagingUtil.LoadIconFrame(@"pack://application:,,,/IRISServ_Biz.ico", 16);

            // Without a TabOptionConfig data context, the callbacks and window setup are skipped,
            // but the General page and the layout still run.
            if (this.DataContext is TabOptionConfig d)
            {
                _dataContext = d;

                // Lets the data context request a page switch through the same path the menu
                // buttons use.
                d.OnPageChanged = OnPageChanged;

                d.SetPropertyChangeHandler(true);
            }

            if (_dataContext != null)
            {
                if (_dataContext.BackgroundTask is IDataBindingNotification n)
                {
                    n.OnPageLoaded(_dataContext);
                }

                // Registered only when no handler is set, so an existing subscriber is neither
                // replaced nor added twice.
                if (_dataContext.TabClosedHandler == null) _dataContext.TabClosedHandler += TabClosed;


                // Same rule for the repaint callback: an existing handler is kept.
                if (_dataContext.InvalidateVisualHandler == null) _dataContext.InvalidateVisualHandler = RefreshUI;

                if (Window.GetWindow(this) is SessionWnd w)
                {
                    // Window form gets resizing, a 32-pixel title row and a 10-pixel margin around
                    // the main border; otherwise the title row and margin are removed and resizing
                    // is turned off.
                    if (_dataContext.IsWindowForm)
                    {
                        w.StResizeMode = ResizeMode.CanResize;

                        this.ContentGrid.RowDefinitions[0].Height = new GridLength(32);
                        this.BorderMain.Margin = new Thickness(10);
                    }
                    else
                    {
                        w.StResizeMode = ResizeMode.NoResize;

                        this.ContentGrid.RowDefinitions[0].Height = new GridLength(0);
                        this.BorderMain.Margin = new Thickness(0);
                    }
                }
            }

            // Always opens on the General page, which also selects its button and calls
            // ShowOptionMenuPane(false).
            OnPageChanged(TabOptionConfig.OptionPage.OptionGeneral);


            // The widths must be set before Relayout, because Relayout may call
            // ShowOptionMenuPane, which reads the expanded width set here.
            InitSidePaneAnimation();
            Relayout(this.ActualWidth);
        }


        // WndProc
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            // The result stays zero and handled stays false for any message other than
            // WM_NCHITTEST, leaving it to default handling.
            IntPtr ret = IntPtr.Zero;

            switch (msg)
            {
                case 0x0084: // WM_NCHITTEST
                {
                    // lParam holds packed 16-bit screen coordinates. They are read as signed, so
                    // positions on monitors left of or above the primary come out negative.
                    int x = (short)Win32.LoWord((uint)lParam.ToInt64());
                    int y = (short)Win32.HiWord((uint)lParam.ToInt64());

                    // ProcNcHitTest returns -2 when the point is not on a resize border; the
                    // message is then left unhandled so the default hit test applies.
                    int hitTest = ProcNcHitTest(new Point(x, y));
                    if (hitTest != -2)
                    {
                        ret = (IntPtr)hitTest;
                        handled = true;
                    }
                }
                break;
            }

            return ret;
        }

        /// <summary>
        /// Maps a screen point to a Win32 hit-test code for the 10-unit resize band around this
        /// control's edges. Corners are tested before edges, so a point in two bands gets the
        /// diagonal code. For example, with ActualWidth 800, a point at X 795, Y 5 returns
        /// HTTOPRIGHT, while X 400, Y 5 returns HTTOP.
        /// </summary>
        private int ProcNcHitTest(Point ptOnScreen)
        {
            // This is strongly depends on XAML Design,
            Point ptInWindow = this.PointFromScreen(ptOnScreen);

            // The band is measured in device-independent units, since PointFromScreen returns
            // coordinates relative to this element.
            const int resizeAreaSize = 10;

            if (ptInWindow.X <= resizeAreaSize && ptInWindow.Y <= resizeAreaSize)
                return Win32.HTTOPLEFT;
            else if (ptInWindow.X >= ActualWidth - resizeAreaSize && ptInWindow.Y <= resizeAreaSize)
                return Win32.HTTOPRIGHT;
            else if (ptInWindow.X <= resizeAreaSize && ptInWindow.Y >= ActualHeight - resizeAreaSize)
                return Win32.HTBOTTOMLEFT;
            else if (ptInWindow.X >= ActualWidth - resizeAreaSize && ptInWindow.Y >= ActualHeight - resizeAreaSize)
                return Win32.HTBOTTOMRIGHT;
            else if (ptInWindow.X <= resizeAreaSize)    // left
                return Win32.HTLEFT;
            else if (ptInWindow.X >= ActualWidth - resizeAreaSize)  // right
                return Win32.HTRIGHT;
            else if (ptInWindow.Y <= resizeAreaSize)    // upper-side
                return Win32.HTTOP;
            else if (ptInWindow.Y >= ActualHeight - resizeAreaSize) // bottom
                return Win32.HTBOTTOM;


            // Sentinel meaning the point is on no border; WndProc checks for this exact value.
            return -2;
        }

        // OnPageChanged
        private void OnPageChanged(TabOptionConfig.OptionPage page)
        {
            // In non-RTM builds, moving to any page except About turns developer mode off on the
            // cached About page, if it exists.
            if (Consts.IsRTM == false && page != TabOptionConfig.OptionPage.OptionAbout)
            {
                _optionAbout?.ShowDeveloperMode(false);
            }

            // Each branch follows one pattern: build the page on first use, navigate the frame to
            // it, clear every button's selection, then select this page's button. A page value not
            // listed changes nothing but still reaches the pane call below.
            switch (page)
            {
                case TabOptionConfig.OptionPage.OptionGeneral:
                    if (_optionGeneral == null)
                    {
                        _optionGeneral = new OptionGeneral(_dataContext);
                    }

                    SettingContentFrame.NavigationService.Navigate(_optionGeneral);

                    ResetButtonBackground();

                    this.ButtonGeneral.IsSelected = true;
                    break;

                case TabOptionConfig.OptionPage.OptionConnect:
                    if (_optionConnect == null)
                    {
                        _optionConnect = new OptionConnect(_dataContext);
                    }

                    SettingContentFrame.NavigationService.Navigate(_optionConnect);

                    ResetButtonBackground();
                    this.ButtonConnect.IsSelected = true;
                    break;

                case TabOptionConfig.OptionPage.OptionAdvanced:
                    if (_optionAdvanced == null)
                    {
                        _optionAdvanced = new OptionAdvanced(_dataContext);
                    }

                    SettingContentFrame.NavigationService.Navigate(_optionAdvanced);

                    ResetButtonBackground();

                    this.ButtonAdvanced.IsSelected = true;
                    break;

                case TabOptionConfig.OptionPage.OptionAccount:
                    if (_optionAccount == null)
                    {
                        _optionAccount = new OptionAccount(_dataContext);
                    }
                    SettingContentFrame.NavigationService.Navigate(_optionAccount);

                    ResetButtonBackground();

                    this.ButtonAccount.IsSelected = true;
                    break;

                case TabOptionConfig.OptionPage.OptionProxy:
                    if (_optionProxy == null)
                    {
                        _optionProxy = new OptionProxy(_dataContext);
                    }

                    SettingContentFrame.NavigationService.Navigate(_optionProxy);

                    ResetButtonBackground();

                    this.ButtonProxy.IsSelected = true;
                    break;

                case TabOptionConfig.OptionPage.OptionOptimization:
                    if (_optionOptimization == null)
                    {
                        _optionOptimization = new OptionOptimization(_dataContext);
                    }

                    SettingContentFrame.NavigationService.Navigate(_optionOptimization);

                    ResetButtonBackground();

                    this.ButtonOptimization.IsSelected = true;
                    break;

                case TabOptionConfig.OptionPage.OptionAbout:
                    if (_optionAbout == null)
                    {
                        _optionAbout = new OptionAbout(_dataContext);
                    }
                    SettingContentFrame.NavigationService.Navigate(_optionAbout);

                    ResetButtonBackground();

                    this.ButtonAbout.IsSelected = true;
                    break;

                default:
                    break;
            }


            // Closes the overlay menu after a choice. When the menu is pinned this returns at
            // once, since ShowOptionMenuPane does nothing while the content grid spans one column.
            ShowOptionMenuPane(false);
        }

        // OnSizeChanged
        private void OnSizeChanged(object sender, SizeChangedEventArgs args)
        {
            Relayout(args.NewSize.Width);
        }


        /// <summary>
        /// 레이아웃 조정
        /// </summary>
        /// <param name="widthPage"></param>
        private void Relayout(double widthPage)
        {
            // 구성 패널 배치
            if (widthPage <= WidthNarrowView)
            {
                // Narrow layout only unpins; the overlay stays closed until the settings menu
                // button opens it.
                PinOptionMenuPane(false);
            }
            else
            {
                // Shown before pinning, while the content grid still spans two columns, which is
                // the only state in which ShowOptionMenuPane acts.
                ShowOptionMenuPane(true);
                PinOptionMenuPane(true);
            }
        }

        // TabClosed
        private void TabClosed()
        {
        }


        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            base.OnDpiChanged(oldDpi, newDpi);

            _dpiScale = newDpi;

            if (_dataContext != null)
            {
                // Only the horizontal DPI factor is stored; a 144-DPI display gives 1.5.
                _dataContext.SessionData.BaseSetting.SystemInformation.DPIScale = _dpiScale.DpiScaleX;
            }
        }


        /// <summary>
        /// Repaint request that can be made from any thread: the work is queued on the UI
        /// dispatcher, waits 100 ms, then invalidates the content grid. BeginInvoke returns at
        /// once, so callers do not wait for the repaint.
        /// </summary>
        private void RefreshUI()
        {
            // Invoke로 호출한다.
            Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await Task.Delay(100);
                this.ContentGrid.InvalidateVisual();

            }), Array.Empty<object>());
        }

        /// <summary>
        /// 계정 버튼 클릭
        /// </summary>
        private void ButtonClick_Account(object sender, RoutedEventArgs e)
        {
            // Each menu click handler only forwards its page to OnPageChanged, so selection and
            // pane handling stay in one place.
            OnPageChanged(TabOptionConfig.OptionPage.OptionAccount);
        }

        /// <summary>
        /// 일반 버튼 클릭
        /// </summary>
        private void ButtonClick_General(object sender, RoutedEventArgs e)
        {
            OnPageChanged(TabOptionConfig.OptionPage.OptionGeneral);
        }

        /// <summary>
        /// 고급 버튼 클릭
        /// </summary>
        private void ButtonClick_Advanced(object sender, RoutedEventArgs e)
        {
            OnPageChanged(TabOptionConfig.OptionPage.OptionAdvanced);
        }

        /// <summary>
        /// 프록시 버튼 클릭
        /// </summary>
        private void ButtonClick_Proxy(object sender, RoutedEventArgs e)
        {
            OnPageChanged(TabOptionConfig.OptionPage.OptionProxy);
        }

        /// <summary>
        /// 연결 버튼 클릭
        /// </summary>
        private void ButtonConnect_Click(object sender, RoutedEventArgs e)
        {
            OnPageChanged(TabOptionConfig.OptionPage.OptionConnect);
        }

        /// <summary>
        /// 계정 버튼 클릭
        /// </summary>
        private void ButtonAccount_Click(object sender, RoutedEventArgs e)
        {
            // Does the same as ButtonClick_Account.
            OnPageChanged(TabOptionConfig.OptionPage.OptionAccount);
        }

        /// <summary>
        /// 최적화 버튼 클릭
        /// </summary>
        private void ButtonOptimization_Click(object sender, RoutedEventArgs e)
        {
            OnPageChanged(TabOptionConfig.OptionPage.OptionOptimization);
        }




        /// <summary>
        /// Clears the selection of all seven menu buttons; callers select the shown page's button
        /// right after, so one stays selected.
        /// </summary>
        private void ResetButtonBackground()
        {
            this.ButtonConnect.IsSelected = false;
            this.ButtonAccount.IsSelected = false;
            this.ButtonOptimization.IsSelected = false;
            this.ButtonGeneral.IsSelected = false;
            this.ButtonProxy.IsSelected = false;
            this.ButtonAdvanced.IsSelected = false;
            this.ButtonAbout.IsSelected = false;
        }

        /// <summary>
        /// Scrolls the matched control into view, and objects of any other type are ignored. The
        /// type tests are needed because BringIntoView belongs to FrameworkElement, not
        /// DependencyObject.
        /// </summary>
        private void BringToView(DependencyObject obj)
        {
            switch (obj)
            {
                case TextBlock t:
                    t.BringIntoView(); break;

                case TextBox t:
                    t.BringIntoView(); break;

                case RadioButton t:
                    t.BringIntoView(); break;

                case OptionItem t:
                    t.BringIntoView(); break;
            }
        }


        /// <summary>
        /// Handles a click in the search results list before the list processes it. It hit-tests
        /// the click point, finds the ListBoxItem container around the visual hit, and maps that
        /// container back to its data item.
        /// </summary>
        private void ListBox_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            ListBox lb = sender as ListBox;

            HitTestResult result = VisualTreeHelper.HitTest(lb, e.GetPosition(lb));
            if (result != null)
            {
                ListBoxItem lbi = ItemsControl.ContainerFromElement(lb, result.VisualHit) as ListBoxItem;
                if (lbi != null)
                {
                    var c = lb.ItemContainerGenerator.ItemFromContainer(lbi);

                    // Only TabOptionConfig.SearchResultObj items act; clicks on padding or other
                    // items do nothing.
                    if (c is TabOptionConfig.SearchResultObj d)
                    {
                        var p = d as TabOptionConfig.SearchResultObj;

                        // Navigates to the cached page for the result and selects its button, like
                        // OnPageChanged but without building a page or closing the menu pane. An
                        // OptionAbout result matches no case and leaves the current page shown.
                        switch (p.optionPage)
                        {
                            case TabOptionConfig.OptionPage.OptionGeneral:
                                SettingContentFrame.NavigationService.Navigate(_optionGeneral);
                                ResetButtonBackground();
                                this.ButtonGeneral.IsSelected = true;
                                break;

                            case TabOptionConfig.OptionPage.OptionConnect:
                                SettingContentFrame.NavigationService.Navigate(_optionConnect);
                                ResetButtonBackground();
                                this.ButtonConnect.IsSelected = true;
                                break;

                            case TabOptionConfig.OptionPage.OptionAdvanced:
                                SettingContentFrame.NavigationService.Navigate(_optionAdvanced);
                                ResetButtonBackground();
                                this.ButtonAdvanced.IsSelected = true;
                                break;

                            case TabOptionConfig.OptionPage.OptionAccount:
                                SettingContentFrame.NavigationService.Navigate(_optionAccount);
                                ResetButtonBackground();
                                this.ButtonAccount.IsSelected = true;
                                break;

                            case TabOptionConfig.OptionPage.OptionProxy:
                                SettingContentFrame.NavigationService.Navigate(_optionProxy);
                                ResetButtonBackground();
                                this.ButtonProxy.IsSelected = true;
                                break;

                            case TabOptionConfig.OptionPage.OptionOptimization:
                                SettingContentFrame.NavigationService.Navigate(_optionOptimization);
                                ResetButtonBackground();
                                this.ButtonOptimization.IsSelected = true;
                                break;
                        }

                        // Scrolls to the matched control after navigation, so it is brought into
                        // view on the newly shown page.
                        BringToView(p.obj);

                        // Closes the results and clears the query, so the next search starts from
                        // an empty box.
                        _dataContext.IsOpenSearchResults = false;
                        _dataContext.SearchQuery = string.Empty;
                    }
                }
            }
        }


        #region About Slider Pane
        

        /// <summary>
        /// Sets the collapsed width to 0, the expanded width to WidthMenuGrid, and a 250 ms
        /// duration shared by the opening and closing animations.
        /// </summary>
        private void InitSidePaneAnimation()
        {
            _sidePaneWidth1 = 0;
            _sidePaneWidth2 = WidthMenuGrid;

            _sidePaneAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(250));
            Timeline.SetDesiredFrameRate(_sidePaneAnimation, 30); // 250ms * 30fps / 1000 = about 7 frames
        }


        /// <summary>
        /// Switches the menu between pinned beside the content and overlay mode. A visible
        /// btnSettingsIcon marks the pinned state, so repeated calls with the same value return at
        /// once. Layout changes apply only when settingGrid has more than one column.
        /// </summary>
        public void PinOptionMenuPane(bool pinned)
        {
            if (pinned)
            {
                if (this.btnSettingsIcon.Visibility == Visibility.Visible) return;

                if (settingGrid.ColumnDefinitions.Count > 1)
                {
                    btnSettingsMenu.Visibility = Visibility.Collapsed;
                    btnSettingsIcon.Visibility = Visibility.Visible;

                    // Pinned: the menu sits in row 2 at a fixed width with a transparent
                    // background, and the content moves to column 1 alone.
                    optionPageMenuGrid.Visibility = Visibility.Visible;
                    optionPageMenuGrid.Width = WidthMenuGrid;
                    optionPageMenuGrid.Background = new SolidColorBrush(Colors.Transparent);

                    btnCloseOptionMenu.Visibility = Visibility.Collapsed;
                    // The pinned layout has no close button, so Account sits 24 pixels from the
                    // top instead of 48.
                    ButtonAccount.Margin = new Thickness(24.5, 24, 24.5, 0);

                    Grid.SetRow(this.optionPageMenuGrid, 2);
                    Grid.SetColumn(this.optionPageGrid, 1);
                    Grid.SetColumnSpan(this.optionPageGrid, 1);
                }
            }
            else
            {
                if (this.btnSettingsIcon.Visibility == Visibility.Collapsed) return;

                if (settingGrid.ColumnDefinitions.Count > 1)
                {
                    btnSettingsMenu.Visibility = Visibility.Visible;
                    btnSettingsIcon.Visibility = Visibility.Collapsed;

                    // Overlay: the menu moves to row 1, hidden until opened, and takes the page
                    // background resource instead of Transparent. The content spans both columns,
                    // so the opened menu lies over it.
                    optionPageMenuGrid.Visibility = Visibility.Collapsed;

                    Brush b= this.FindResource("Option.PageOption.Background") as Brush;
                    optionPageMenuGrid.Background = b;

                    btnCloseOptionMenu.Visibility = Visibility.Visible;
                    // The extra top margin leaves room for the close button shown above.
                    ButtonAccount.Margin = new Thickness(24.5, 48, 24.5, 0);

                    Grid.SetRow(this.optionPageMenuGrid, 1);
                    Grid.SetColumn(this.optionPageGrid, 0);
                    Grid.SetColumnSpan(this.optionPageGrid, 2);
                }
            }
        }



        /// <summary>
        /// Animates the overlay menu's width open or closed, and does nothing while pinned (content
        /// span 1). The menu must be fully closed (within 0.1 of 0) to open, or fully open (within
        /// 0.1 of WidthMenuGrid) to close. For example, show at width 0 animates from 0 to 280,
        /// while show at width 280 matches neither case.
        /// </summary>
        public void ShowOptionMenuPane(bool show)
        {
            if (Grid.GetColumnSpan(this.optionPageGrid) <= 1) return;

            var expandedSize = _sidePaneWidth2;

            if (show && optionPageMenuGrid.ActualWidth.BeEqualTo(0, tolerance: 1e-1))
            {
                _sidePaneAnimation.From = _sidePaneWidth1;
                _sidePaneAnimation.To = expandedSize;
            }
            else if (!show && optionPageMenuGrid.ActualWidth.BeEqualTo(expandedSize, tolerance: 1e-1))
            {
                _sidePaneAnimation.From = expandedSize;
                _sidePaneAnimation.To = _sidePaneWidth1;
            }
            else
            {
                // Neither case applies, for example a close request while the menu is already at
                // 0: the border is collapsed and no animation runs.
                optionPageMenuBorder.Visibility = Visibility.Collapsed;

                return;
            }

            // Target and property are set on each call because the shared animation goes into a
            // new storyboard every time.
            Storyboard.SetTarget(_sidePaneAnimation, optionPageMenuGrid);
            Storyboard.SetTargetProperty(_sidePaneAnimation, new PropertyPath(WidthProperty));

            var storyboard = new Storyboard();
            storyboard.Children.Add(_sidePaneAnimation);


            double collapsedSize = 0;
            // When closing, the grid is hidden only after the animation ends; when opening, it is
            // made visible first so the growing width can be seen.
            if (collapsedSize.BeEqualTo(_sidePaneAnimation.To, tolerance: 1e-1))
            {
                // Hide the pane after animation finished
                storyboard.Completed += (s, e) =>
                {
                    // Rechecked at completion, so the menu is collapsed only if its width actually
                    // ended at zero.
                    if (optionPageMenuGrid.ActualWidth.BeEqualTo(collapsedSize, tolerance: 1e-1))
                    {
                        optionPageMenuGrid.Visibility = Visibility.Collapsed;
                    }
                };
            }
            else
            {
                // Show the pane before animation starts
                optionPageMenuGrid.Visibility = Visibility.Visible;

                storyboard.Completed += (s, e) =>
                {
                };
            }

            storyboard.Begin();
        }



        #endregion

        // btnSettingsMenu_Click
        private void btnSettingsMenu_Click(object sender, RoutedEventArgs args)
        {
            // Opening: the border is shown first, then the width animation starts.
            optionPageMenuBorder.Visibility = Visibility.Visible;

            this.ShowOptionMenuPane(true);
        }

        // btnCloseOptionMenu_Click
        private void btnCloseOptionMenu_Click(object sender, RoutedEventArgs args)
        {
            // Closing runs in reverse order: the animation starts first, then the border is
            // collapsed at once.
            this.ShowOptionMenuPane(false);

            this.optionPageMenuBorder.Visibility = Visibility.Collapsed;
        }

        // optionPageMenuGrid
        private void optionPageMenuGrid_LostFocus(object sender, RoutedEventArgs args)
        {
            // Only logs; losing focus does not close the menu.
            CLogger.LOG_DEBUG("*****", "menu grid lost focus");
        }

        // ButtonAbout_Click
        private void ButtonAbout_Click(object sender, RoutedEventArgs e)
        {
            // Same steps as the About branch of OnPageChanged, done inline: reuse or build the
            // page, navigate, select only the About button, and close the overlay. Developer mode
            // is left as it is.
            if (_optionAbout == null)
            {
                _optionAbout = new OptionAbout(_dataContext);
            }
            SettingContentFrame.NavigationService.Navigate(_optionAbout);


            ButtonConnect.IsSelected = false;
            ButtonAccount.IsSelected = false;
            ButtonOptimization.IsSelected = false;
            ButtonGeneral.IsSelected = false;
            ButtonProxy.IsSelected = false;
            ButtonAdvanced.IsSelected = false;
            ButtonAbout.IsSelected = true;


            ShowOptionMenuPane(false);
        }

        // ButtonAccount_IsVisibleChanged
        private void ButtonAccount_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // If the sender is not an IconButton, the handler does nothing.
            var button = sender as IconButton;
            if (button == null) return;

            // When Account is hidden, General becomes the first button and takes the 24-pixel top
            // margin; when Account is shown, General's top margin drops to zero.
            if(button.Visibility != Visibility.Visible)
            {
                ButtonGeneral.Margin = new Thickness(24.5, 24.0, 24.5, 0);
            }
            else
            {
                ButtonGeneral.Margin = new Thickness(24.5, 00.0, 24.5, 0);
            }
        }

        #region Controls for WindowForm

        private void btnClose_Click(object sender, RoutedEventArgs args)
        {
            // Closes the host window, if there is one.
            Window.GetWindow(this)?.Close();
        }

        // btnMaximize_Click
        private void btnMaximize_Click(object sender, RoutedEventArgs args)
        {
            // Toggles between maximized and normal. The margin around the main border is removed
            // while maximized and restored to 10 otherwise. Any state other than Normal, Minimized
            // included, switches back to Normal.
            var w = Window.GetWindow(this);
            if (w != null)
            {
                if (w.WindowState == WindowState.Normal)
                {
                    w.WindowState = WindowState.Maximized;
                    BorderMain.Margin = new Thickness(0);
                    return;
                }

                BorderMain.Margin = new Thickness(10);
                w.WindowState = WindowState.Normal;
            }
        }

        private void btnMinimize_Click(object sender, RoutedEventArgs args)
        {
            var w = Window.GetWindow(this);
            if (w != null)
            {
                // Does nothing when the control has no host window.
                w.WindowState = WindowState.Minimized;
            }
        }

        #endregion
    }
}
