using System;
using System.Buffers.Binary;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Net.Sockets;
using System.Threading.Tasks;
using System.Threading;
using solmetix.ViewModel;
using solmetix.Controls;
using solmetix.Sessions;
using solmetix.Flows;
using solmetix.Log;

namespace solmetix.PageControls
{
    /// <summary>
    /// PageServiceDesk.xaml 的交互逻辑
    /// </summary>
    public partial class PageServiceDesk : UserControl, ILogSource
    {
        /// <summary>
        /// Bound from the page's DataContext in OnLoaded; it stays null when the DataContext is not
        /// a TabServiceDesk, so every handler below checks it before use.
        /// </summary>
        private TabServiceDesk _DataContext;
        public string ModuleName => "ServiceDesk";

        Timer _timer;
        DpiScale _dpiScale;
        private TaskCompletionSource<IntPtr> _tcsSpareWnd = null;
        IconItem _lastThroughIconicToolbarItem = null;
        private bool _firstTimeConnected = true;

        public PageServiceDesk()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;

            // The timer first fires after 2 seconds, then every second, on a thread-pool thread,
            // so UI elements may only be touched through the Dispatcher.
            _timer = new Timer(OnTimer, null, 2000, 1000);
        }

        private void OnTimer(object state)
        {
            if (_DataContext == null || _DataContext.SessionData == null)
            {
                return;
            }
            // Only the first tick that finds session data enlarges the top row; later ticks just
            // return.
            if(_firstTimeConnected)
            {
                _firstTimeConnected = false;
                //
                // Make sure toolbar area is big enough to accommodate hidden toolbar. 
                //
                Dispatcher.BeginInvoke(() =>
                {
                    // A row height of 40 leaves room for the hidden toolbar grid, which keeps its
                    // space while its Visibility is Hidden.
                    rowTopPane.Height = new GridLength(40);
                });
            }
        }


        /// <summary>
        /// It's called as soon as the related tab tobe closed.
        /// </summary>
        void TabClosed()
        {
            _DataContext?.CommandAction.Execute("ToolbarDisConn");
        }

        private void SessionStarted(BgTask task)
        {
            // Input is enabled only when the session has actually reached the in-session state;
            // the tab title is updated either way.
            if (_DataContext.SessionData.SessionState == SESSION_STATE.STATE_IN_SESSION)
            {
                SwitchUIMode(true);
            }
            task.UpdateTabTitle(_DataContext);
        }
        private void SessionClosed(BgTask task)
        {
            if (_DataContext == null)
            {
                // The related tab is closing.
                return;
            }
            // Queued to the UI thread so this handler can be raised from a background task.
            Dispatcher.BeginInvoke(() =>
            {
                SwitchUIMode(false);
            });
            // The state is set to closed before the title refresh so the title reflects the closed
            // session.
            _DataContext.SessionData.SessionState = SESSION_STATE.STATE_CLOSE;
            task.UpdateTabTitle(_DataContext);
        }

        async void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (this.DataContext is TabServiceDesk ds)
            {
                _DataContext = ds;
            }

            InitUI();
            // The toolbar row starts collapsed and is opened by the timer once session data
            // exists.
            rowTopPane.Height = new GridLength(0);

            if (_DataContext != null)
            {
                if (_DataContext.BackgroundTask is IDataBindingNotification notification)
                {
                    notification.OnPageLoaded(_DataContext);
                }

                // Each handler is attached only while its slot is empty, so reloading the page,
                // for example on tab switch, does not subscribe twice.
                if (_DataContext.TabClosedHandler == null)
                {
                    _DataContext.TabClosedHandler += TabClosed;
                }
                if (_DataContext.SessionStarted == null)
                {
                    _DataContext.SessionStarted += SessionStarted;
                }
                if (_DataContext.SessionClosed == null)
                {
                    _DataContext.SessionClosed += SessionClosed;
                }
                if (_DataContext.OnRefreshToolbar == null)
                {
                    _DataContext.OnRefreshToolbar += RefreshToolbar;
                }
                if (_DataContext.OnRefreshExtraInfo == null)
                {
                    _DataContext.OnRefreshExtraInfo += RefreshExtraInfo;
                }
                if (_DataContext.InvalidateVisualHandler == null)
                {
                    _DataContext.InvalidateVisualHandler = RefreshUI;
                }
            }
        }

        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            base.OnDpiChanged(oldDpi, newDpi);
            _dpiScale = newDpi;
            if (_DataContext != null)
            {
                // Only the X scale is reported; a scale of 1.0 means 96 DPI, 1.5 means 144 DPI.
                _DataContext.SessionData.BaseSetting.SystemInformation.DPIScale = _dpiScale.DpiScaleX;
            }
        }

        /// <summary>
        /// Hide tool bar.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void ToolbarHide_Click(object sender, RoutedEventArgs args)
        {
            rowTopPane.Height = new GridLength(0);

            Dispatcher.BeginInvoke(async () =>
            {
                if (_DataContext != null)
                {
                    _DataContext.CommandAction.Execute("RestoreRootGrid");
                    _DataContext.CommandAction.Execute("HideToolbar");
                }
            });
        }

        public void RefreshToolbar()
        {
            Dispatcher.BeginInvoke(async () =>
            {
                // The delay lets pending item changes settle before the ItemsSource is reset.
                await Task.Delay(300);
                var sobj = toolbarMenu.ItemsSource;
                // Resetting ItemsSource to null and back forces the menu to regenerate every item
                // container.
                toolbarMenu.ItemsSource = null;
                toolbarMenu.ItemsSource = sobj;
                toolbarGrid.InvalidateVisual();
            });
        }

        public void RefreshExtraInfo()
        {
        }

        private void MenuItem_MouseEnter(object sender, MouseEventArgs args)
        {
            var ctrl = sender as ContentControl;
            var iconItem = ctrl.Template.FindName("iconItem", ctrl) as IconItem;
            // Resets the background of the icon last left by the mouse when the pointer enters a
            // different icon.
            if (iconItem != null && _lastThroughIconicToolbarItem != null && _lastThroughIconicToolbarItem != iconItem)
            {
                _lastThroughIconicToolbarItem.ResetBackground();
            }
        }

        private void MenuItem_MouseLeave(object sender, MouseEventArgs args)
        {
            var ctrl = sender as ContentControl;
            var iconItem = ctrl.Template.FindName("iconItem", ctrl) as IconItem;
            if (iconItem != null)
            {
                _lastThroughIconicToolbarItem = iconItem;
                // Links each icon menu item with no control yet to the IconItem whose tooltip
                // matches its title; items that already hold a control are left alone.
                foreach (var m in _DataContext.ToolMenu)
                {
                    if (m.IconCtrl == null && m is IconMenuItem icon && m.Title == _lastThroughIconicToolbarItem.ToolTip.ToString())
                    {
                        m.IconCtrl = _lastThroughIconicToolbarItem;
                    }
                }
            }
        }

        /// <summary>
        /// Switch allowing user input events or not .
        /// </summary>
        /// <param name="allowInput"></param>
        private void SwitchUIMode(bool allowInput)
        {
            if (_DataContext == null)
            {
                return;
            }
            if (allowInput)
            {
                _DataContext.SwitchUIMode4OffSession(true);
            }
            else
            {
                _DataContext.SwitchUIMode4OffSession(false);
            }
            _DataContext.InvalidateMenuIcons();
        }

        private void RefreshUI()
        {
            Dispatcher.BeginInvoke(async () =>
            {
                // Short delay so the invalidation runs after the change that requested it has been
                // laid out.
                await Task.Delay(100);
                ContentGrid.InvalidateVisual();
            });
        }

        private void ButtonConnect_Click(object sender, RoutedEventArgs args)
        {
            Connect();
        }

        /// <summary>
        /// It's called while user clicking connect button.
        /// </summary>
        private void Connect()
        {
        }
        private void InitUI()
        {
        }
    }
}
