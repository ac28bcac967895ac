/*
 * Sample tab page used to try out embedding and layout features. On load it gives a TabSample view
 * model the rendering plane's video handle. Its buttons switch between two theme dictionaries,
 * send test menu commands through the view model, and embed or release native windows, either by
 * reparenting them with Win32 calls or by hosting them in a WndContainer inside borderTest;
 * _bIsEmbedded, _hWnd and _wndContainer hold the shared state of these embed toggles. Three
 * storyboards, built in the constructor by CreateGridAnimation, slide the right column, the top
 * row and the bottom panel between two sizes, with the clicked button's arrow text recording the
 * current direction. The OnPropChanged delegate and the IPagePropChange interface are how the page
 * forwards view-model property changes to an owner.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.ComponentModel;
using System.Runtime.InteropServices;

using solmetix.Utilities;
using solmetix.Controls;
using solmetix.Log;

using solmetix.ViewModel;

using solmetix.Flows;
using System.Threading;

namespace solmetix.PageControls
{
    // for tab content create notification.
    public delegate bool OnPropChanged(object viewModel, PropertyChangedEventArgs args);

    // Tab content interface
    public interface IPagePropChange
    {
        /// <summary>
        /// Callback slot set by the owner of a page. PageSample invokes it for each forwarded
        /// property change and ignores its bool result.
        /// </summary>
        OnPropChanged PropChanged { get; set;  }
    }

    /// <summary>
    /// Interaction logic for PageSample.xaml
    /// </summary>
    public partial class PageSample : UserControl, IPagePropChange, ILogSource
    {
        /// <summary>
        /// Win32 values used to restore a window (WM_SYSCOMMAND sent with SC_RESTORE) and to keep a
        /// window's size in SetWindowPos (SWP_NOSIZE).
        /// </summary>
        const int WM_SYSCOMMAND = 0x0112;
        const int SC_RESTORE = 0xF120;
        const uint SWP_NOSIZE = 0x0001;

        /// <summary>
        /// Toggle state for test2 and test3: true after a window has been put into borderTest,
        /// false after it is released.
        /// </summary>
        bool _bIsEmbedded = false; // remote session is attached
        /// <summary>
        /// Child handle remembered when test2 or test3 releases a window; test2 passes it to a
        /// newly created WndContainer.
        /// </summary>
        nint _hWnd;

        /// <summary>
        /// The sign flips on each Button1 click. It starts at 1, so the first click selects the
        /// dark theme.
        /// </summary>
        private int nThemeSwitch = 1;
        public OnPropChanged PropChanged { get; set; }

        public string ModuleName { get { return "PageSample"; } }
        public string UIKey { get; set; }

        Storyboard _sbRightPane = new Storyboard();
        Storyboard _sbTopPane = new Storyboard();

        Storyboard _sbBottomPane = new Storyboard();
        Storyboard _sbLeftPane = new Storyboard();

        // Animate the width of the right pane
        GridLengthAnimation _gridRightPaneAnimation = new GridLengthAnimation();
        GridLengthAnimation _gridTopPaneAnimation = new GridLengthAnimation();
        /// <summary>
        /// Pane sizes in pixels: 20 when collapsed, 150 for the expanded right column, 50 for the
        /// expanded top row.
        /// </summary>
        GridLength _gridLength1 = new GridLength(20);
        GridLength _gridLength2 = new GridLength(150);
        GridLength _gridLength3 = new GridLength(50);
        DoubleAnimation _bottomPaneAnimation = new DoubleAnimation();
        DoubleAnimation _leftPaneAnimation = new DoubleAnimation();

        #region UI Objects
        WndContainer? _wndContainer = null;
        #endregion //UI Objects

        public PageSample()
        {
            InitializeComponent();
            // Shows a newly generated GUID, so each page instance displays its own id.
            ID.Text = Guid.NewGuid().ToString();
            ButtonPlay.CommandParameter = "videostart";
            ButtonStop.CommandParameter = "videostop";

            // Runs after InitializeComponent because it names and registers the column, row and
            // panel created from XAML.
            this.CreateGridAnimation();
            this.Loaded += new RoutedEventHandler(OnLoaded);
        }

        #region Event Handlers

        void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (this.DataContext is TabSample viewModel)
            {
                // The view model gets the rendering plane's window handle, then the plane is set
                // to a 1920x1080 video resolution.
                viewModel.HWndVideo = this.renderingPlane.HWndVideo;
                renderingPlane.SetVideoResolution(1920, 1080);

                this.UIKey = viewModel.UIKey;

                {
                    // BackgroundTask is reached through ITabContentTask. No notification is sent
                    // if the view model does not implement that interface or if its task is not an
                    // IDataBindingNotification.
                    ITabContentTask? cTask = viewModel as ITabContentTask;
                    {
                        IDataBindingNotification? dataBindingTask = cTask?.BackgroundTask as IDataBindingNotification;
                        dataBindingTask?.OnPageLoaded(viewModel);
                    }
                }
            }
        }
        /// <summary>
        /// Logs the change and passes it on to PropChanged when an owner has set one; senders other
        /// than TabSample are dropped.
        /// </summary>
        private void Tab1_PropertyChanged(object? sender, PropertyChangedEventArgs args)
        {
            if (sender is not TabSample tabSample)
                return;
            CLogger.LOG_INFO(ModuleName, "PropertyChanged()=>Tab {0}, prop {1},", tabSample.TabName, args.PropertyName);
            if (PropChanged != null)
                PropChanged(tabSample, args);
        }

        private void Button1_Click(object sender, RoutedEventArgs args)
        {
            // Needs at least one merged dictionary, because the theme swap replaces the Source of
            // the first one.
            if (this.Resources.MergedDictionaries.Count <= 0)
                return;

            // Example: starting at 1, the first click gives -1 and loads DarkTheme with Scale(1);
            // the second click gives 1 and loads DefaultTheme with Scale(0).
            nThemeSwitch = 0 - nThemeSwitch;
            if (nThemeSwitch > 0)
            {
                this.Resources.MergedDictionaries[0].Source =
                    new Uri(@"../Resources/DefaultTheme.xaml", UriKind.Relative);
                renderingPlane.Scale(0);
            }
            else
            {
                this.Resources.MergedDictionaries[0].Source =
                    new Uri(@"../Resources/DarkTheme.xaml", UriKind.Relative);
                renderingPlane.Scale(1);
            }
        }

        private void ButtonPlay_Click(object sender, RoutedEventArgs args)
        {
        }

        private void ButtonStop_Click(object sender, RoutedEventArgs args)
        {
        }

        private void ButtonCommandTest_Click(object sender, RoutedEventArgs arga)
        {
            if (this.DataContext is not TabSample tabSample)
                return;

            string cmd_name = "";
            string cmdText = txtCmdString.Text;
            // Maps short test words to menu update commands, for example "son" to
            // updatemenusessionwndonline. Any other text leaves cmd_name empty, and the empty name
            // is still passed to Execute.
            switch (cmdText)
            {
                case "on":
                    cmd_name = "updatemenufilewndonline";
                    break;
                case "off":
                    cmd_name = "updatemenufilewndoffline";
                    break;
                case "shut":
                    cmd_name = "updatemenufilewndshutdown";
                    break;
                case "son":
                    cmd_name = "updatemenusessionwndonline";
                    break;
                case "soff":
                    cmd_name = "updatemenusessionwndoffline";
                    break;
                case "sopen":
                    cmd_name = "updatemenusessionwndopened";
                    break;
                case "sclose":
                    cmd_name = "updatemenusessionwndclosed";
                    break;
            }

            tabSample.CommandAction.Execute(cmd_name);
        }

        private void ButtonEmbedWnd_Click(object sender, RoutedEventArgs arga)
        {
            // The text box also acts as a selector: exactly "test1" runs the reparenting test, and
            // anything else toggles embedding through test2.
            if (txtCmdString.Text == "test1")
            {
                test1();
                return;
            }
            test2();
        }
        #endregion // Event Handlers
        void test1()
        { // test embedd remote window

            renderingPlane.Visibility = Visibility.Visible;
            string executablePath = "D:\\code\\V4\\solmetix\\playerSession\\bin\\Debug\\net6.0-windows\\playerSession.exe";

            var processInfo = new ProcessStartInfo
            {
                FileName = executablePath
            };
            using var process = new Process { StartInfo = processInfo };
            process.Start();

            // Blocks the calling thread for three seconds so the started process has time to
            // create its window before FindWindow searches for it by title.
            Thread.Sleep(3000);

          
            IntPtr rHWND = Win32.FindWindow(null, "selronosession");
            solmetix.Utilities.Win32.SendMessage(rHWND, WM_SYSCOMMAND, SC_RESTORE, 0);
            // The style is read, WS_CHILD is added, and then the highest bit and the 0x00800000
            // bit are cleared before the value is written back. WS_CHILD is set before SetParent
            // so the window takes part as a child of the rendering plane.
            uint wndStyleEx = Win32.GetWindowLong(rHWND, Win32.GWL_STYLE);
            wndStyleEx |= (uint)(Win32.WS_CHILD);
            wndStyleEx &= 0x7fffffff;
            wndStyleEx &= 0xFF7FFFFF;
            solmetix.Utilities.Win32.SetWindowLong(rHWND, Win32.GWL_STYLE, wndStyleEx);

            Win32.W32Rect wRect = new();
            solmetix.Utilities.Win32.SetParent(rHWND, this.renderingPlane.HWndVideo);

            solmetix.Utilities.Win32.GetWindowRect(rHWND, ref wRect);
            // Moves the window to 0,0 in its new parent; SWP_NOSIZE keeps its current size, so the
            // zero width and height are ignored.
            Win32.SetWindowPos(rHWND, IntPtr.Zero, 0, 0, 0, 0, SWP_NOSIZE);
        }

        /// <summary>
        /// When a window is embedded, releases it from its WndContainer, remembers its handle in
        /// _hWnd and restores it. Otherwise it hides the rendering plane and hosts a WndContainer
        /// in borderTest.
        /// </summary>
        void test2()
        {
            if (_bIsEmbedded == true)
            {
                if (this.borderTest.Child is WndContainer wndContainer)
                {
                    _hWnd = wndContainer.HWNDChild;
                    wndContainer.DetachWin();
                    solmetix.Utilities.Win32.SendMessage(wndContainer.HWNDChild, WM_SYSCOMMAND, SC_RESTORE, 0);
                }
                _bIsEmbedded = false;
            }
            else
            {
                _bIsEmbedded = true;

                this.renderingPlane.Visibility = Visibility.Hidden;

                // embed window
                CLogger.LOG_INFO(ModuleName, "Try to find caption " + UIKey + " and attach it to the tab content");

                if (_wndContainer == null)
                {
                    // The first embed creates the container around _hWnd; later embeds reuse it
                    // through AttachWin.
                    _wndContainer = new WndContainer(200.0, 200.0, _hWnd);
                }
                else
                {
                    _wndContainer.AttachWin(0);
                }

                this.borderTest.Child = _wndContainer;
            }
        }
        /// <summary>
        /// Same toggle as test2, except that it embeds the handle it is given and rejects a zero
        /// handle before changing any state.
        /// </summary>
        void test3(nint hwnd)
        {
            if (hwnd == IntPtr.Zero)
            {
                CLogger.LOG_INFO(ModuleName, "hwnd is null");
                return;
            }

            if (_bIsEmbedded == true)
            {
                if (this.borderTest.Child is WndContainer wndContainer)
                {
                    _hWnd = wndContainer.HWNDChild;
                    wndContainer.DetachWin();
                    solmetix.Utilities.Win32.SendMessage(wndContainer.HWNDChild, WM_SYSCOMMAND, SC_RESTORE, 0);
                }
                _bIsEmbedded = false;
            }
            else
            {
                _bIsEmbedded = true;

                this.renderingPlane.Visibility = Visibility.Hidden;

                if (_wndContainer == null)
                {
                    _wndContainer = new WndContainer(200.0, 200.0, hwnd);
                }
                else
                {
                    _wndContainer.AttachWin((int)hwnd);
                }

                this.borderTest.Child = _wndContainer;
            }
        }

        /// <summary>
        /// The arrow text holds the state: "&lt;" means the right column is at 20 and is animated
        /// to 150, and any other text animates it back from 150 to 20. From and To are changed on
        /// the one shared animation before Begin, so a single storyboard serves both directions.
        /// </summary>
        private void btnRightPane_Click(object sender, RoutedEventArgs args)
        {
            Button? btn = sender as Button;
            if (null != btn)
            {
                TextBlock? tb = btn.Content as TextBlock;
                if (null != tb)
                {
                    if (tb.Text == "<")
                    {
                        tb.Text = ">";
                        _gridRightPaneAnimation.From = _gridLength1;
                        _gridRightPaneAnimation.To = _gridLength2;

                        _sbRightPane.Begin(colRightPane);
                    }
                    else
                    {
                        tb.Text = "<";
                        _gridRightPaneAnimation.From = _gridLength2;
                        _gridRightPaneAnimation.To = _gridLength1;

                        _sbRightPane.Begin(colRightPane);
                    }
                }
            }
        }

        /// <summary>
        /// "v" animates the top row from 20 to 50 over 150 ms; any other text animates it from 50
        /// back to 20.
        /// </summary>
        private void btnTopPane_Click(object sender, RoutedEventArgs args)
        {
            Button? btn = sender as Button;
            if (null != btn)
            {
                TextBlock? tb = btn.Content as TextBlock;
                if (null != tb)
                {
                    if (tb.Text == "v")
                    {
                        tb.Text = "^";
                        _gridTopPaneAnimation.From = _gridLength1;
                        _gridTopPaneAnimation.To = _gridLength3;

                        _sbTopPane.Begin(rowTopPane);
                    }
                    else
                    {
                        tb.Text = "v";
                        _gridTopPaneAnimation.From = _gridLength3;
                        _gridTopPaneAnimation.To = _gridLength1;

                        _sbTopPane.Begin(rowTopPane);
                    }
                }
            }
        }


        /// <summary>
        /// "^" grows spBottomPane's height from 20 to 60 over 200 ms; any other text shrinks it
        /// from 60 back to 20.
        /// </summary>
        private void btnBottomPane_Click(object sender, RoutedEventArgs args)
        {
            Button? btn = sender as Button;
            if (null != btn)
            {
                TextBlock? tb = btn.Content as TextBlock;
                if (null != tb)
                {
                    if (tb.Text == "^")
                    {
                        tb.Text = "v";
                        _bottomPaneAnimation.From = 20;
                        _bottomPaneAnimation.To = 60;

                        _sbBottomPane.Begin(spBottomPane);
                    }
                    else
                    {
                        tb.Text = "^";
                        _bottomPaneAnimation.From = 60;
                        _bottomPaneAnimation.To = 20;

                        _sbBottomPane.Begin(spBottomPane);
                    }
                }
            }
        }

        /// <summary>
        /// Acts only when zoom-to-fit is on: it rescales the plane and shows the returned scale in
        /// lblZoomScale.
        /// </summary>
        private void renderingPlane_SizeChanged(object sender, SizeChangedEventArgs args)
        {
            Controls.RenderingPlane? rp = sender as Controls.RenderingPlane;
            if (null != rp)
            {
                if (rp.ZoomToFit == true)
                {
                    double d = rp.Scale(0);
                    this.lblZoomScale.Content = string.Format(string.Format("{0}", d));
                }
            }
        }

        /// <summary>
        /// Gives the page its own NameScope and registers colRightPane, rowTopPane and spBottomPane
        /// in it, so each storyboard can resolve its target by name when begun. Each animation gets
        /// its starting endpoints, a duration (500, 150 and 200 ms) and the dependency property it
        /// animates.
        /// </summary>
        private void CreateGridAnimation()
        {
            NameScope.SetNameScope(this, new NameScope());

            colRightPane.Name = "colRightPane";
            this.RegisterName(colRightPane.Name, colRightPane);
            _gridRightPaneAnimation.From = _gridLength1;
            _gridRightPaneAnimation.To = _gridLength2;
            _gridRightPaneAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(500d));
            Storyboard.SetTargetName(_gridRightPaneAnimation, colRightPane.Name);
            Storyboard.SetTargetProperty(_gridRightPaneAnimation, new PropertyPath(ColumnDefinition.WidthProperty));
            _sbRightPane.Children.Add(_gridRightPaneAnimation);

            rowTopPane.Name = "rowTopPane";
            this.RegisterName(rowTopPane.Name, rowTopPane);
            _gridTopPaneAnimation.From = _gridLength1;
            _gridTopPaneAnimation.To = _gridLength3;
            _gridTopPaneAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(150d));
            Storyboard.SetTargetName(_gridTopPaneAnimation, rowTopPane.Name);
            Storyboard.SetTargetProperty(_gridTopPaneAnimation, new PropertyPath(RowDefinition.HeightProperty));
            _sbTopPane.Children.Add(_gridTopPaneAnimation);

            spBottomPane.Name = "spBottomPane";
            this.RegisterName(spBottomPane.Name, spBottomPane);
            _bottomPaneAnimation.From = 20;
            _bottomPaneAnimation.To = 60;
            _bottomPaneAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(200d));
            Storyboard.SetTargetName(_bottomPaneAnimation, spBottomPane.Name);
            Storyboard.SetTargetProperty(_bottomPaneAnimation, new PropertyPath(StackPanel.HeightProperty));
            _sbBottomPane.Children.Add(_bottomPaneAnimation);
        }
    }
}
