/*
 * Hosts the chat page that binds to a TabChat data context, enables or disables chat input as the
 * session opens or closes, and forwards user input to that context as named commands. On each load
 * it subscribes its callbacks to the context's handler slots, starts an idle ticker and hooks the
 * window's message loop. Mouse moves reported by that hook go to the background task for edge
 * checks. A thread-pool timer reveals the top pane once session data exists, and a tab-close
 * callback stops the ticker, disposes the timer and issues a disconnect command.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using solmetix.ViewModel;
using solmetix.Sessions;
using common.Utilities;
using System.Windows.Interop;
using solmetix.Utilities;
using System.Threading.Tasks;
using solmetix.Log;
using static solmetix.Utilities.hotkeyproc;
using solmetix.Controls;
using solmetix.Flows;

namespace solmetix.PageControls
{
    /// <summary>
    /// PageChat.xaml 的交互逻辑
    /// </summary>
    public partial class PageChat : UserControl, ILogSource
    {
        public string ModuleName => "Chat";

        /// <summary>
        /// Set only in OnLoaded; most handlers return early or use null-conditional calls while it
        /// is still null.
        /// </summary>
        TabChat _DataContext;
        Timer _timer;
        /// <summary>
        /// Lets OnTimer resize the top pane only once, on the first tick that finds session data.
        /// </summary>
        bool _firstTimeConnected = true;
        DpiScale _dpiScale;
        UserIdleTicker _userIdleTicker;
        TaskCompletionSource<IntPtr> _tcsSpareWnd;
        /// <summary>
        /// Source currently carrying the WndProc hook, kept so a reload or unload can detach it
        /// before hooking again.
        /// </summary>
        HwndSource _hookedSource;

        /// <summary>
        /// Icon the pointer last left; MenuItem_MouseEnter resets its background when a different
        /// icon is entered.
        /// </summary>
        IconItem _lastThroughIconicToolbarItem = null;

        public PageChat()
        {
            InitializeComponent();

            Loaded += OnLoaded;
            Unloaded += OnUnloaded;

            // First tick after 2000 ms, then every 1000 ms, on a pool thread, until TabClosed
            // disposes the timer.
            _timer = new Timer(OnTimer, null, 2000, 1000);
        }

        private void OnTimer(object state)
        {
            if (_DataContext == null || _DataContext.SessionData == null)
                return;

            // The callback runs off the UI thread, so the row height change is queued to the
            // dispatcher.
            if (_firstTimeConnected)
            {
                _firstTimeConnected = false;
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    rowTopPane.Height = new GridLength(40);
                }));
            }
        }

        void TabClosed()
        {
            if (_userIdleTicker != null)
            {
                _userIdleTicker.Stop();
            }

            _timer?.Dispose();

            // Null-conditional because the page may close before OnLoaded ever set the context.
            _DataContext?.CommandAction.Execute("ToolbarDisConn");
        }

        void SessionStarted(BgTask task)
        {
            // Touches controls directly through SwitchUIMode, unlike SessionClosed, which queues
            // that call to the dispatcher.
            if (_DataContext.SessionData.SessionState == SESSION_STATE.STATE_IN_SESSION)
            {
                SwitchUIMode(true);
            }
            task.UpdateTabTitle(_DataContext);
        }

        void SessionClosed(BgTask task)
        {
            if (_DataContext == null)
                return;

            // Queued, so the state change and title update below run before the UI switch does.
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                SwitchUIMode(false);
            }));

            _DataContext.SessionData.SessionState = SESSION_STATE.STATE_CLOSE;
            task.UpdateTabTitle(_DataContext);
        }

        private async void OnLoaded(object sender, RoutedEventArgs args)
        {
            TabChat dataContext = DataContext as TabChat;
            if (dataContext != null)
            {
                _DataContext = dataContext;
            }

            rowTopPane.Height = new GridLength(0); // This will hide top pane by default.

            if (_DataContext != null)
            {
                // Each slot gets this page's handler only while it is empty, so a repeated Loaded
                // does not attach it twice, and a slot already filled by another subscriber is
                // left unchanged.
                if (_DataContext.TabClosedHandler == null)
                    _DataContext.TabClosedHandler += TabClosed;

                if (_DataContext.SessionStarted == null)
                    _DataContext.SessionStarted += SessionStarted;

                if (_DataContext.SessionClosed == null)
                    _DataContext.SessionClosed += SessionClosed;

                if (_DataContext.OnRefreshToolbar == null)
                    _DataContext.OnRefreshToolbar += RefreshToolbar;

                if (_DataContext.OnRefreshExtraInfo == null)
                    _DataContext.OnRefreshExtraInfo += RefreshExtraInfo;

                if (_DataContext.OnScrollItemIntoView == null)
                    _DataContext.OnScrollItemIntoView = ScrolltoItem;

                if (_DataContext.InvalidateVisualHandler == null)
                    _DataContext.InvalidateVisualHandler = RefreshUI;

                // Created once per page; each tick issues ResetUserIdleTick with the interval
                // value 5000.
                if (_userIdleTicker == null)
                {
                    _userIdleTicker = new UserIdleTicker(() =>
                    {
                        _DataContext.CommandAction.Execute("ResetUserIdleTick");
                    }, 5000);

                    _userIdleTicker.Start();
                }

                if (_DataContext?.BackgroundTask is IDataBindingNotification notif)
                {
                    notif.OnPageLoaded(_DataContext);
                }
            }

            var source = (HwndSource)PresentationSource.FromVisual(this);
            // A new delegate over the same instance and method compares equal, so this removes the
            // hook placed by an earlier load.
            _hookedSource?.RemoveHook(new HwndSourceHook(WndProc));
            _hookedSource = source;
            source.AddHook(new HwndSourceHook(WndProc));
        }

        private void OnUnloaded(object sender, RoutedEventArgs args)
        {
            _hookedSource?.RemoveHook(new HwndSourceHook(WndProc));
            _hookedSource = null;
        }

        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            base.OnDpiChanged(oldDpi, newDpi);

            // DpiScaleX is a factor, e.g. 144 DPI gives 1.5, and that factor is stored in the
            // session's system information.
            _dpiScale = newDpi;
            if (_DataContext != null)
                _DataContext.SessionData.BaseSetting.SystemInformation.DPIScale = _dpiScale.DpiScaleX;
        }

        private void ToolbarHide_Click(object sender, RoutedEventArgs args)
        {
            // Collapses the row at once; the two commands follow in a later dispatcher pass.
            rowTopPane.Height = new GridLength(0);

            this.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                if (_DataContext != null)
                {
                    _DataContext.CommandAction.Execute("RestoreRootGrid");
                    _DataContext.CommandAction.Execute("HideToolbar");
                }
            }));
        }

        public void RefreshToolbar()
        {
            this.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                // Waits 300 ms so the update that triggered the refresh can settle before the
                // lists are rebuilt.
                await Task.Delay(300);

                //There is a bug in the way the listbox ItemsSource binding and OneWayToSource MultiSelectSelectedItems  binding.
                //It is possible that the ItemsSource binding updates and the binding MultiSelectSelectedItems (one way to source) does not.
                //For this reason, always put the ItemsSource binding before the SelectedItem binding.
                //Because the ItemsSource binding is cleared , the selection ( ie. the binding for MultiSelectSelectedItems ) is also cleared.
                //You can work around this issue by having a back up copy of the list of items binded to the MultiSelectSelectedItems property.
                //When the item sources updates, reset the selections by binding them again.

                //Reference link: https://stackoverflow.com/questions/4015437/wpf-binding-issue-with-listbox-itemssource
                var toolbarMenuItemsSource = toolbarMenu.ItemsSource;

                // Setting null and then the same source again makes the control regenerate its
                // items; assigning the same source alone would change nothing.
                toolbarMenu.ItemsSource = null;
                toolbarMenu.ItemsSource = toolbarMenuItemsSource;
                toolbarGrid.InvalidateVisual();

                var chatListItemsSource = ChatListView.ItemsSource;

                ChatListView.ItemsSource = null;
                ChatListView.ItemsSource = chatListItemsSource;
            }));
        }

        public void RefreshExtraInfo()
        {
        }

        private void MenuItem_MouseEnter(object sender, MouseEventArgs args)
        {
            ContentControl clickedBtn = sender as ContentControl;

            //Can not find it by txtBlock.FindName("iconItem");
            IconItem currIcon = (IconItem)clickedBtn.Template.FindName("iconItem", clickedBtn);
            if (currIcon != null && _lastThroughIconicToolbarItem != null && _lastThroughIconicToolbarItem != currIcon)
            {
                _lastThroughIconicToolbarItem.ResetBackground();
            }
        }

        private void MenuItem_MouseLeave(object sender, MouseEventArgs args)
        {
            ContentControl clickedBtn = sender as ContentControl;

            //Can not find it by button.FindName("iconItem");
            IconItem currIcon = (IconItem)clickedBtn.Template.FindName("iconItem", clickedBtn);
            if (currIcon != null)
            {
                _lastThroughIconicToolbarItem = currIcon;
                foreach (var item in _DataContext.ToolMenu)
                {
                    // Binds the icon to the first matching unbound IconMenuItem by comparing its
                    // title with the icon's tooltip text; items already holding an icon are
                    // skipped.
                    if (item.IconCtrl == null && item is IconMenuItem && item.Title == _lastThroughIconicToolbarItem.ToolTip.ToString())
                    {
                        item.IconCtrl = _lastThroughIconicToolbarItem;
                    }
                }
            }
        }

        private void InputTextBox_KeyDown(object sender, KeyEventArgs args)
        {
            // KeyDown fires before the key is applied, so this copies the text as it was before
            // this keystroke.
            _DataContext.ChatInputMsg = InputTextBox.Text;

            if (args.Key == Key.Return)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Control) > 0)
                {
                    // Ctrl+Enter inserts a line break at the caret: "abcdef" with caret 3 becomes
                    // "abc\rdef" with caret 4; empty text becomes "\r" with caret 1.
                    int cIndex = InputTextBox.CaretIndex;

                    if (string.IsNullOrEmpty(InputTextBox.Text))
                    {
                        InputTextBox.Text += "\r";
                    }
                    else
                    {
                        InputTextBox.Text = InputTextBox.Text.Insert(cIndex, "\r");
                    }

                    InputTextBox.CaretIndex = cIndex + 1;
                }
                else
                {
                    // Plain Enter sends only non-empty text; the key is marked handled either way,
                    // so the box never inserts its own newline.
                    if (!string.IsNullOrEmpty(InputTextBox.Text))
                    {
                        _DataContext?.CommandAction.Execute("RSChatMsgEnter");
                    }
                }

                args.Handled = true;
            }
        }

        private void SwitchUIMode(bool allowInput)
        {
            if (_DataContext == null)
                return;

            if (allowInput)
            {
                // In this branch the context switches mode before the status line is added; the
                // closing branch switches it last.
                _DataContext.SwitchUIMode4OffSession(true);
                // Adds an online status line to the chat list.
                _DataContext.MoveChatMsgToList(" ", solmetix.Properties.Resources.IDS_STATUS_SYS_ONLINE, false, true, false);

                InputTextBox.IsEnabled = true;
                InputTextBox.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent);

                //Ref issue: https://github.com/dotnet/wpf/issues/5093
                //Keyboard.Focus(InputTextBox) will move the mouse left key to next ui item when user clicking on the UI 
                //and next focus UI is not chatrecord list.
                UIOperation.FocusOnParentWindow(this, () =>
                {
                    InputTextBox.Focus();
                });

                SendBtn.IsEnabled = true;
            }
            else
            {
                _DataContext.MoveChatMsgToList(" ", solmetix.Properties.Resources.IDS_STATUS_SYS_CLOSED, false, true, false);

                InputTextBox.IsEnabled = false;
                // Grey background marks the box as disabled while no session is active.
                InputTextBox.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(223, 228, 233));

                SendBtn.IsEnabled = false;

                _DataContext.SwitchUIMode4OffSession(false);
            }

            // Runs for both modes so the menu icons follow the new input state.
            _DataContext.InvalidateMenuIcons();
        }

        private void ScrolltoItem(ChatMessageItem item)
        {
            ChatListView.ScrollIntoView(item);
        }

        private void ChatListView_ScrollChanged(object sender, System.Windows.Controls.ScrollChangedEventArgs args)
        {
            if (_DataContext == null)
                return;

            // User has positioned the list to last item, so find the scrollBar position. 
            if ((args.VerticalOffset + args.ViewportHeight) < args.ExtentHeight)
            {
                _DataContext.HasPositionedLast = false;
            }
            else
            {
                _DataContext.HasPositionedLast = true;
            }
        }

        private void RefreshUI()
        {
            //The kind of background image is not updating in time when apply UpdateLayout()
            this.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                // Short delay before invalidating so the background image is redrawn after the
                // layout pass.
                await Task.Delay(100);
                ContentGrid.InvalidateVisual();
            }));
        }

        private void InputTextBox_TextChanged(object sender, TextChangedEventArgs args)
        {
            // Shows the placeholder only while the box is empty.
            if ((sender as System.Windows.Controls.TextBox).Text.Length > 0)
            {
                InputTextPlaceHolder.Visibility = Visibility.Hidden;
            }
            else
            {
                InputTextPlaceHolder.Visibility = Visibility.Visible;
            }
        }

        IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            IntPtr hwndResult = IntPtr.Zero;
            if (msg == Win32.WM_MOUSEMOVE)
            {
                // For WM_MOUSEMOVE the low word of lParam holds x and the high word y, in client
                // coordinates.
                int x = (int)Win32.LoWord((uint)lParam);
                int y = (int)Win32.HiWord((uint)lParam);

                _DataContext?.BackgroundTask?.CheckUpperEdgeTrigger(_DataContext, this, x, y);

                // Left unhandled so WPF and other hooks still process the mouse move; the result
                // stays zero.
                handled = false;
            }

            return hwndResult;
        }
    }
}
