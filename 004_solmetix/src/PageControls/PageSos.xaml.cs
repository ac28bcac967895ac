/*
 * Code-behind for the SOS page: it lets the user type or paste a numeric SOS ID of up to 9 digits,
 * launch a remote session for it, copy or share an invitation link, and pick the role the
 * connection uses. When the page loads it takes its TabSos view model from DataContext, fills the
 * UI, and hands the view model its callbacks for session start and close, loading spinners, focus
 * and theme changes. It also hooks the host window's message procedure, once per window, to
 * throttle idle-timer resets on key and mouse input and to forward clipboard changes to the
 * DashboardTask. A connect saves the role choice, reuses any existing session window, and
 * otherwise sends a "LaunchSession" command and shows a spinner until a window appears.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using System.Collections.ObjectModel;
using solmetix.Controls;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;
using solmetix.Flows;

namespace solmetix.PageControls
{
    public partial class PageSos : System.Windows.Controls.UserControl, ILogSource
    {
        /// <summary>
        /// Tick of the last input that sent an idle reset. It starts at construction time, so input
        /// in the first 5000 ms sends no reset.
        /// </summary>
        private int _tickLastInputAction = Environment.TickCount;
        /// <summary>
        /// How long the "link copied" indicator stays visible after ImageCopy_MouseLeftButtonDown
        /// copies the link.
        /// </summary>
        public const Int32 TIMESPAN_LINK_COPIED_DISPLAY = 3000; // in ms
        /// <summary>
        /// Minimum gap between two "ResetUserIdleTick" commands, so a stream of mouse moves sends
        /// at most one command per 5000 ms.
        /// </summary>
        private const Int32 TIMESPAN_RESET_IDLE_COOLING = 5000;
        /// <summary>
        /// Tag passed to every CLogger call on this page.
        /// </summary>
        public string ModuleName
        {
            get { return "Sos"; }
        }
        /// <summary>
        /// Set only in OnLoaded, and only when DataContext is a TabSos; it stays null otherwise, so
        /// most handlers check it first.
        /// </summary>
        TabSos _dataContext = null;
        DpiScale _dpiScale;

        /// <summary>
        /// One row of SosRecordListView, filled by InitUI.
        /// </summary>
        class SosRecordItem
        {
            public DrawingImage DeviceIcon { get; set; }
            public string DeviceName { get; set; }
            public string ConnectTime { get; set; }
            public string SosToken { get; set; }
        }
        /// <summary>
        /// Rebuilt each time InitUI runs and then bound as the list's ItemsSource.
        /// </summary>
        private ObservableCollection<SosRecordItem> Items { get; set; }

        private System.Threading.Tasks.TaskCompletionSource<IntPtr> _tcsSpareWnd = null;
        private bool _firstTimeConnected = true;
        /// <summary>
        /// Window whose message procedure is hooked. OnLoaded compares against it so a repeated
        /// Loaded on the same window neither hooks WndProc twice nor registers the clipboard
        /// listener again.
        /// </summary>
        private HwndSource? _hookedSource = null;

        public string SosSessionCode { get; set; } = string.Empty;
        /// <summary>
        /// Three role labels: standard user first, then two admin variants that join the shared
        /// admin text with a by-client or a by-server elevation note.
        /// </summary>
        private static string[] _menuText = new string[] {
            "Connect as standard user",
            $"{Properties.Resources.IDS_SOS_CONNECT_AS_ADMIN} - {Properties.Resources.IDS_MSG_SOS_ELEVATING_OPTION_BY_CLIENT}",
            $"{Properties.Resources.IDS_SOS_CONNECT_AS_ADMIN} - {Properties.Resources.IDS_MSG_SOS_ELEVATING_OPTION_BY_SERVER}",
        };

        /// <summary>
        /// Created on the first copy click and reused after that; its Tick handler restores the
        /// link button.
        /// </summary>
        private DispatcherTimer _copyTimer = null;
        /// <summary>
        /// Everything that needs the view model or the window handle is deferred to OnLoaded,
        /// because PresentationSource.FromVisual gives no source until the control is connected to
        /// a window.
        /// </summary>
        public PageSos()
        {
            this.InitializeComponent();
            this.Loaded += OnLoaded;
        }

        /// <summary>
        /// Registered as the view model's TabClosedHandler; closing the tab disconnects through the
        /// "ToolbarDisConn" command.
        /// </summary>
        private void TabClosed()
        {
            _dataContext?.CommandAction.Execute("ToolbarDisConn");
        }

        /// <summary>
        /// Input is switched on only when the session is really in session, but the tab title is
        /// refreshed in every case. The view model is not null-checked because this is attached
        /// only when it exists.
        /// </summary>
        private void SessionStarted(BgTask task)
        {
            if (_dataContext.SessionData.SessionState == Sessions.SESSION_STATE.STATE_IN_SESSION)
            {
                SwitchUIMode(true);
            }
            task.UpdateTabTitle(_dataContext);
        }

        /// <summary>
        /// The UI switch is queued on the page's dispatcher, while the state becomes STATE_CLOSE
        /// and the title is refreshed right away, before the queued switch runs.
        /// </summary>
        private void SessionClosed(BgTask task)
        {
            if (_dataContext is null)
                return;
            this.Dispatcher.BeginInvoke(() =>
            {
                SwitchUIMode(false);
            });
            _dataContext.SessionData.SessionState = Sessions.SESSION_STATE.STATE_CLOSE;
            task.UpdateTabTitle(_dataContext);
        }

        /// <summary>
        /// InitUI runs even without a TabSos view model; the window hooks and callbacks below are
        /// set up only when one exists.
        /// </summary>
        private async void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (DataContext is TabSos model)
            {
                _dataContext = model;
            }
            InitUI();

            if (_dataContext != null)
            {
                // Registers the host window for WM_CLIPBOARDUPDATE, which WndProc handles. A
                // failure is only logged; the page keeps working but gets no clipboard notices.
                HwndSource? src = PresentationSource.FromVisual(this) as HwndSource;
                if (src != null && src != _hookedSource)
                {
                    var hr = Win32.AddClipboardFormatListener(src.Handle);
                    if (!hr)
                    {
                        CLogger.LOG_ERR(ModuleName, "AddClipboardFormatListener failed.0x{0:X8}", (UInt32)src.Handle);
                    }
                }

                // Each callback is attached only when its slot is empty, so a second Loaded adds
                // no duplicate handler and keeps a handler that is already set.
                if (_dataContext.TabClosedHandler == null)
                {
                    _dataContext.TabClosedHandler += TabClosed;
                }
                if (_dataContext.SessionStarted == null)
                {
                    _dataContext.SessionStarted += SessionStarted;
                }
                if (_dataContext.SessionClosed == null)
                {
                    _dataContext.SessionClosed += SessionClosed;
                }
                if (_dataContext.OnRefreshToolbar == null)
                {
                    _dataContext.OnRefreshToolbar += RefreshToolbar;
                }

                if(_dataContext.OnRefreshExtraInfo == null)
                {
                    _dataContext.OnRefreshExtraInfo += RefreshExtraInfo;
                }

                if (_dataContext.InvalidateVisualHandler == null)
                {
                    _dataContext.InvalidateVisualHandler += RefreshUI;
                }
                if (_dataContext.OnSetFocus == null)
                {
                    _dataContext.OnSetFocus += this.SetInputFocus;
                }
                if (_dataContext.OnShowEntirePageLoading == null)
                {
                    _dataContext.OnShowEntirePageLoading = ShowEntirePageLoading;
                }
                if(_dataContext.OnShowConnectingLoading == null)
                {
                    _dataContext.OnShowConnectingLoading = ShowConnectingLoading;
                }

                // Unlike the callbacks above, the theme callback is assigned without a check and
                // replaces any earlier one.
                if (_dataContext is IThemeAware vmTheme)
                {
                    vmTheme.OnThemeRefresh = RefreshTheme;
                }

                // Runs after the callbacks are set, so they are already in place when the
                // background task reacts to the page load.
                if (_dataContext.BackgroundTask is IDataBindingNotification task)
                {
                    task.OnPageLoaded(_dataContext);
                }

                // _hookedSource is updated only here, after the clipboard check above has run
                // against its old value, so on the first load both the listener and the hook are
                // added, and on a reload into the same window neither is.
                var src2 = (HwndSource)PresentationSource.FromVisual(this);
                if (src2 != _hookedSource)
                {
                    src2.AddHook(WndProc);
                    _hookedSource = src2;
                }
            }
        }

        /// <summary>
        /// Message hook on the host window. Key and mouse-move messages are left unhandled so
        /// normal processing continues, and the return value is always zero.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            var retVal = IntPtr.Zero;
            if (msg == Win32.WM_KEYUP || msg == Win32.WM_KEYDOWN ||
                msg == 0x0200 /* WM_MOUSEMOVE */)
            {
                var now = Environment.TickCount;
                // Throttle example: last reset at tick 4000 and a move at 10000 gives a gap of
                // 6000, over 5000, so a reset is sent and 10000 is stored; a move at 12000 gives
                // 2000 and is ignored.
                if (now - _tickLastInputAction > TIMESPAN_RESET_IDLE_COOLING)
                {
                    _tickLastInputAction = now;
                    _dataContext?.CommandAction.Execute("ResetUserIdleTick");
                }
            }
            else if (msg == Win32.WM_CLIPBOARDUPDATE)
            {
                // The clipboard message is marked handled. The DashboardTask is told through
                // AsyncHelper.RunAsync, and only when the view model's background task is a
                // DashboardTask.
                handled = true;
                CLogger.LOG_DEBUG(ModuleName, "Clipboard changed.");
                AsyncHelper.RunAsync(() =>
                {
                    CLogger.LOG_DEBUG(ModuleName, "Notify clipboard changed");
                    if (_dataContext is ITabContentTask extInfoMsg)
                    {
                        if (extInfoMsg.BackgroundTask is DashboardTask ext)
                        {
                            ext.ProcCBUpdate();
                        }
                    }
                });
            }
            return retVal;
        }

        /// <summary>
        /// Keeps the new DPI and pushes only its horizontal scale into the session's system
        /// information; before the view model exists, only the field is updated.
        /// </summary>
        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            base.OnDpiChanged(oldDpi, newDpi);
            _dpiScale = newDpi;
            if(_dataContext != null)
            {
                _dataContext.SessionData.BaseSetting.SystemInformation.DPIScale = _dpiScale.DpiScaleX;
            }
        }

        private void ToolbarHide_Click(object sender, RoutedEventArgs args)
        {
            // Queued on the dispatcher; the root grid is restored and then the toolbar is hidden,
            // in that order.
            Dispatcher.BeginInvoke(async () =>
            {
                if(_dataContext != null)
                {
                    _dataContext.CommandAction.Execute("RestoreRootGrid");
                    _dataContext.CommandAction.Execute("HideToolbar");
                }
            });
        }

        public void RefreshToolbar()
        {
        }

        public void RefreshExtraInfo()
        {

        }

        /// <summary>
        /// Turning input on enables the view model side first and then the textbox; turning it off
        /// reverses that order. Menu icons are invalidated in both cases.
        /// </summary>
        private void SwitchUIMode(bool allowInput)
        {
            if (_dataContext == null)
                return;

            if (allowInput == true)
            {
                _dataContext.SwitchUIMode4OffSession(true);
                SosTokenTextBox.IsEnabled = true;
            }
            else
            {
                SosTokenTextBox.IsEnabled = false;
                _dataContext.SwitchUIMode4OffSession(false);
            }

            _dataContext.InvalidateMenuIcons();
        }

        private void RefreshUI()
        {
            // Waits 100 ms on the UI thread before invalidating ContentGrid, without blocking the
            // caller.
            this.Dispatcher.BeginInvoke(async () =>
            {
                await System.Threading.Tasks.Task.Delay(100);
                ContentGrid.InvalidateVisual();
            });
        }

        private void SaveConnectAsAdmin()
        {
            // Any index outside 0..2, including -1 when nothing is selected, is stored as 0; for
            // example an index of 3 saves 0.
            int state = ActionsRoleComboBox.SelectedIndex;
            if (state < 0 || state > 2)
                state = 0;
            _dataContext.SessionData.Preference.SOSConnectAsAdminState = state;
            // Writes the clamped value into the preference and then persists it.
            _dataContext.SessionData.Preference.SaveSOSConnectAsAdminState(_dataContext.SessionData.Preference.SOSConnectAsAdminState);
        }

        private void InitUI()
        {
            // Restores the saved role, falling back to 0 when the view model or its session data
            // is missing.
            ActionsRoleComboBox.SelectedIndex = _dataContext?.SessionData?.Preference.SOSConnectAsAdminState ?? 0;
            // Fixed set of eight rows, one per device icon resource; SosToken is not set on any of
            // them.
            Items = new ObservableCollection<SosRecordItem>
            {
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_pc_win") as DrawingImage,
                    DeviceName = "Computer-A (Windows)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_pc_mac") as DrawingImage,
                    DeviceName = "Computer-B (Mac)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_pc_linux") as DrawingImage,
                    DeviceName = "Computer-C (Linux)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_android_icon") as DrawingImage,
                    DeviceName = "Computer-D (Android)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_pc_rdp") as DrawingImage,
                    DeviceName = "Computer-E (RDP)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_pc_ssh") as DrawingImage,
                    DeviceName = "Computer-F (SSH)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_pc_vnc") as DrawingImage,
                    DeviceName = "Computer-G (VNC)",
                    ConnectTime = "2024/01/01 00:00:00"
                },
                new SosRecordItem()
                {
                    DeviceIcon = Application.Current.FindResource("icon_dev_phonepad_icon") as DrawingImage,
                    DeviceName = "Computer-H (iOS)",
                    ConnectTime = "2024/01/01 00:00:00"
                }
            };
            // Replaces the previous collection, so repeated loads do not stack rows.
            SosRecordListView.ItemsSource = Items;

            // Focus is set after a one-second delay; see SetInputFocus.
            SetInputFocus();

            string strDesc = Properties.Resources.IDS_SOS_CONNECT_AS_ADMIN_DESC;
            // Remove blanks and parentheses
            string strReplace = strDesc.Trim(new char[] { ' ', '(', ')' }); 
            // Trim strips these characters only at the two ends, so " (Run as admin) " becomes
            // "Run as admin" and inner spaces stay.
            ImageConnectInfo.ToolTip = strReplace;

            // Drops the {0} placeholder; TrimEnd with an empty array then removes trailing
            // whitespace.
            string first = Properties.Resources.IDS_SOS_INSTRUCTION_SUPPORT.Replace("{0}", "").TrimEnd(Array.Empty<char>());
            TextBlockInstruction.Text = first;

            // "\n" is removed before "\r" turns into a space, so a "\r\n" pair becomes one space;
            // every period is removed as well.
            first = Properties.Resources.IDS_SOS_NON_COMMERCIAL.Replace("{0}", "").Replace("\n", "").Replace("\r", " ").Replace(".", "");
            // Drops the last character of the cleaned text; an empty result would make Substring
            // throw ArgumentOutOfRangeException.
            NonCommFirst.Text = first.Substring(0, first.Length - 1);
            NonCommSecond.Text = Properties.Resources.IDS_SOS_NON_COMMERCIAL_HL;
            NonCommLink.NavigateUri = new Uri(definitions.Consts.URL_SELRONO_SOS_PURCHASE);

            // Inbox filling and ApplyUIFunctions need the view model, so they are skipped without
            // one.
            if (_dataContext != null)
            {
                if (_dataContext.BackgroundTask is DashboardTask md)
                {
                    md.FillTabInbox(_dataContext);
                }
                _dataContext.ApplyUIFunctions();
            }
        }

        /// <summary>
        /// Opens the link in the shell's default handler; UseShellExecute must be true for a URL to
        /// open that way on .NET Core.
        /// </summary>
        private void Link_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs args)
        {
            try
            {
                var info = new System.Diagnostics.ProcessStartInfo(args.Uri.ToString())
                {
                    FileName = args.Uri.AbsoluteUri,
                    UseShellExecute = true,
                };
                System.Diagnostics.Process.Start(info);
                // Handled is set whether or not the start succeeds, and any exception is
                // swallowed, so a failed open is silent.
                args.Handled = true;
            }
            catch (Exception)
            {
                args.Handled = true;
            }
        }

        private void SOS_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Inbox_Click(object sender, RoutedEventArgs e)
        {
        }

        private void ActionsRoleMenuItem_Click(object sender, RoutedEventArgs e)
        {
            // The menu's PlacementTarget is the combo, set by ActionsRoleComboBox_Click when it
            // opened the menu. The cast expects the menu item to be a direct child of that
            // ContextMenu.
            var menuItem = (MenuItem)sender;
            var cb = (ComboBox)menuItem.Parent.GetValue(ContextMenu.PlacementTargetProperty);
            // The chosen role is the combo's item of the same place, which SaveConnectAsAdmin stores.
            cb.SelectedIndex = ((ContextMenu)menuItem.Parent).Items.IndexOf(menuItem);
            // FindName returns null when the combo's template has no such part, so the visible
            // label is then left unchanged.
            var content = (TextBlock)cb.Template.FindName("ConnTypeTextBlock", cb);
            if (content != null)
            {
                content.Text = menuItem.Header.ToString();
            }
        }

        private void ActionsRoleComboBox_Click(object sender, RoutedEventArgs e)
        {
            // The button lives inside the combo's template, so TemplatedParent gives the combo
            // itself.
            var button = (Button)sender;
            var cb = (ComboBox)button.TemplatedParent;
            if(cb.ContextMenu != null)
            {
                // Setting PlacementTarget here is what lets ActionsRoleMenuItem_Click find the
                // combo again.
                cb.ContextMenu.PlacementTarget = cb;
                cb.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                cb.ContextMenu.IsOpen = true;
            }
        }

        private void SosConnect_Click(object sender, RoutedEventArgs args)
        {
            // Uses the SOSID already held by the view model rather than reading the textbox.
            ConnectSession(_dataContext.SOSID);
        }

        private void SosRecordConnect_Click(object sender, RoutedEventArgs e)
        {

        }

        private void Invite_Click(object sender, RoutedEventArgs e)
        {
        }
        private void CopyStdSosLink_Click(object sender, RoutedEventArgs e)
        {
            // Switches the link button to its copied look; the timer below switches it back.
            CopyImage.Source = this.FindResource("sos_copy") as DrawingImage;
            CopyTextBlock.Text = "Copied!";
            CopyTextBlock.Foreground = (SolidColorBrush)Application.Current.FindResource("Sos.Copy.Link");
            if (_copyTimer == null)
            {
                _copyTimer = new DispatcherTimer();
                // Three seconds, after which the Tick handler restores the original icon, text and
                // brush.
                _copyTimer.Interval = TimeSpan.FromSeconds((double)3);
                _copyTimer.Tick += (object? sender, EventArgs e) =>
                {
                    // Stopping inside Tick makes the timer fire once per start.
                    _copyTimer.Stop();
                    CopyImage.Source = this.FindResource("sos_link") as DrawingImage;
                    CopyTextBlock.Text = "Copy Standard SOS Link";
                    CopyTextBlock.Foreground = (SolidColorBrush)Application.Current.FindResource("Dialog.Link");
                };
            }
            // Stop then Start restarts the countdown, so a click at 0 s and another at 2 s restore
            // the button at 5 s.
            _copyTimer.Stop();
            _copyTimer.Start();
        }

        private void ButtonMaintance_Click(object sender, RoutedEventArgs args)
        {
            _dataContext?.ShowInbox();
        }
        // DFS search UI elements
        private T? FindChild<T>(DependencyObject? parent, string childName)
           where T : DependencyObject
        {
            // Depth-first, pre-order: each child is tested before its own subtree and before its
            // next sibling, and the first element of type T with that Name is returned. A T that
            // is not a FrameworkElement has no Name and never matches; null means no match.
            var count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                var child = VisualTreeHelper.GetChild(parent, i);
                if (child is T t)
                {
                    if ((child as FrameworkElement)?.Name == childName)
                    {
                        return t;
                    }
                }
                var res = FindChild<T>(child, childName);
                if (res != null)
                {
                    return res;
                }
            }
            return null;
        }

        private void SosRecord_MouseEnter(object sender, MouseEventArgs args)
        {
            var item = sender as ListViewItem;
            if (item != null)
            {
                var siMouseOver = FindChild<IconButton>(item, "ConnectIconButton");
                if(siMouseOver != null)
                {
                    // Hidden rather than Collapsed keeps the button's layout space, so the row
                    // does not resize on hover.
                    siMouseOver.Visibility = Visibility.Visible;
                }
            }
        }

        private void SosRecord_MouseLeave(object sender, MouseEventArgs args)
        {
            var item = sender as ListViewItem;
            if (item != null)
            {
                var siMouseOver = FindChild<IconButton>(item, "ConnectIconButton");
                if (siMouseOver != null)
                {
                    siMouseOver.Visibility = Visibility.Hidden;
                }
            }
        }

        private void BorderInviteByEmail_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
        {
        }

        private void BorderInviteByEmail_MouseLeftButtonUp(object sender, MouseButtonEventArgs args)
        {
            // Acts on button release. If SessionData is null, the old WebUrl is kept and the
            // dialog is still shown.
            if (sender is Border)
            {
                if (_dataContext != null) 
                {
                    if(_dataContext.SessionData != null)
                    {
                        // The invitation's web URL comes from the region of the current login.
                        _dataContext.InvitationViewModel.WebUrl = _dataContext.SessionData.RegionInformation.GetWebUrl(_dataContext.SessionData.BaseSetting.LoginInformation.Region, true, true);
                    }
                    if (_dataContext is ITabContentTask vmTask)
                    {
                        if (vmTask.BackgroundTask is DashboardTask mdBgProcedure)
                        {
                            mdBgProcedure.ShowInviteDialog(_dataContext);
                        }
                    }
                }
            }
        }

        private void ImageCopy_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
        {
            // Stays empty without a view model or session data, and becomes null when
            // RegionInformation is null; either value is passed on as is.
            string url = string.Empty;
            var model = _dataContext;
            if (model != null)
            {
                if (model.SessionData != null)
                {
                    url = model.SessionData.RegionInformation?.GetWebUrl(model.SessionData.BaseSetting.LoginInformation?.Region, true, true);
                }
            }
            Dispatcher.BeginInvoke(async () =>
            {
                // The copied indicator appears only after this call completes.
                await common.ClipboardHelper.ClipboardUtil.TrySetClipboardTextAsync(url, 10, 50);
                // Update UI to reflect the copy status
                ShowCopyLinkFinished(true);

                // Each click runs its own delay, so clicks at 0 s and 2 s hide the indicator at
                // about 3 s, only 1 s after the second click.
                await Task.Delay(PageSos.TIMESPAN_LINK_COPIED_DISPLAY);
                ShowCopyLinkFinished(false);
            });
        }

        private void TextBlockAddNew_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
        {
            // Sends the "GotoComputerList" command to the view model.
            _dataContext?.CommandAction.Execute("GotoComputerList");
        }

        /// <summary>
        /// Swaps the copy icon and text for the copied image and back; Hidden keeps layout space so
        /// nothing shifts.
        /// </summary>
        private void ShowCopyLinkFinished(bool show)
        {
            if (show)
            {
                CopyTextBlock.Visibility = Visibility.Hidden;
                CopyImage.Visibility = Visibility.Hidden;
                ImageLinkCopied.Visibility = Visibility.Visible;
            }
            else
            {
                CopyTextBlock.Visibility = Visibility.Visible;
                CopyImage.Visibility = Visibility.Visible;
                ImageLinkCopied.Visibility = Visibility.Hidden;
            }
        }

        private void TextBoxSosID_KeyDown(object sender, KeyEventArgs args)
        {
            // Space is swallowed so it never reaches the ID box.
            if (args.Key == Key.Space)
            {
                args.Handled = true;
            }
            if (args.Key == Key.Enter)
            {
                var tb = sender as TextBox;
                if (tb != null)
                {
                    // Passes the raw text on; ConnectSession extracts the digits and checks the
                    // length.
                    ConnectSession(tb.Text);
                }
            }
        }

        private void TextBoxSosId_PreviewTextInput(object sender, TextCompositionEventArgs args)
        {
            var tb = sender as TextBox;
            // Rejects non-digit text, and rejects any input once 9 characters are present with no
            // selection. With 9 digits and 2 selected, a typed digit replaces the selection and is
            // allowed.
            if (!IsNumbers(args.Text) || (tb.Text.Length >= 9 && tb.SelectedText.Length == 0))
            {
                args.Handled = true;
                return;
            }
        }

        private void ConnectSession(string id)
        {
            SaveConnectAsAdmin();
            if (_dataContext == null)
            {
                CLogger.LOG_ERR(ModuleName, "Err, null model");
                return;
            }
            // The ID kept is what ExtractNumbers returns from the input; only lengths 1 to 9 go
            // on.
            _dataContext.SOSID = StringOperation.ExtractNumbers(id);
            if (_dataContext.SOSID.Length <= 0 || _dataContext.SOSID.Length > 9)
            {
                CLogger.LOG_ERR(ModuleName, " not a valid SOS ID({0})", _dataContext.SOSID);
                return;
            }
            // Kept in a local so the delayed check below tests the ID of this attempt, even if
            // SOSID changes meanwhile.
            var currentSosId = _dataContext.SOSID;

            ShowConnectingLoading(true);

            // An existing window for this ID is brought to front, and no new session is launched.
            if (IsSessionWindowExisting(currentSosId, true))
            {
                ShowConnectingLoading(false);
                return;
            }
            // {3} is the separator, so ID 123456789 gives "LaunchSession``123456789``0".
            var request = string.Format("{0}{3}{1}{3}{2}", "LaunchSession", _dataContext.SOSID, 0, "``");
            _dataContext.CommandAction.Execute(request);

            // After 2000 ms the spinner is cleared only if no session window appeared; otherwise
            // it stays on until ShowConnectingLoading(false) is called, for example through the
            // view model's OnShowConnectingLoading callback.
            AsyncHelper.RunInUIThread(async () =>
            {
                await Task.Delay(2000);
                if (!IsSessionWindowExisting(currentSosId, false))
                {
                    ShowConnectingLoading(false);
                }
            });
        }

        /// <summary>
        /// Returns false when the view model is not an ITabContentTask whose background task is a
        /// DashboardTask. It brings the window to front only when asked, so the delayed check in
        /// ConnectSession is silent.
        /// </summary>
        private bool IsSessionWindowExisting(string sosId, bool bringToFront)
        {
            if (_dataContext is ITabContentTask vmTask)
            {
                if (vmTask.BackgroundTask is DashboardTask mdBgProcedure)
                {
                    if(mdBgProcedure.ClientDataObj.CheckIfSessionExists(sosId, Iris.SessionTypeDefs.Remote, 0, "", 0, out var hWnd))
                    {
                        if (bringToFront)
                        {
                            mdBgProcedure.RequestSetWindowState(hWnd, Communication.WinState.BringToFront);
                        }
                        return true;
                    }
                }
            }
            return false;
        }

        private void SetInputFocus()
        {
            // Called from InitUI and through the view model's OnSetFocus; the one-second delay is
            // queued on the dispatcher, so the caller is not blocked.
            this.Dispatcher.BeginInvoke(async () =>
            {
                await Task.Delay(1000);
                TextBoxSosId.Focus();
            });
        }
        private void RefreshTheme()
        {
            // Nothing is queued without a view model. With one, the menus, invitation menus and
            // maintenance bar are redrawn 300 ms later.
            if(_dataContext == null)
                return;
            Dispatcher.BeginInvoke(async () =>
            {
                await Task.Delay(300);
                _dataContext.InvalidateMenuIcons();
                _dataContext.InvitationViewModel?.InvalidateInvitationDialogMenus();
                this.MaintainceBar.InvalidateVisual();
            });
        }
        /// <summary>
        /// Handed to the view model as OnShowEntirePageLoading. The animation starts before the
        /// overlay is shown and stops only after it is hidden.
        /// </summary>
        public void ShowEntirePageLoading(bool show)
        {
            if (show)
            {
                LoadingControlEntirePage.Start();
                GridEntirePageLoading.Visibility = Visibility.Visible;
            }
            else
            {
                GridEntirePageLoading.Visibility = Visibility.Hidden;
                LoadingControlEntirePage.Stop();
            }
        }
        private void ShowConnectingLoading(bool show)
        {
            if (show)
            {
                // The button is emptied and disabled while the spinner runs, so a second click
                // cannot start another connect; its label is restored from resources afterwards.
                ButtonConnect.Text = "";
                ButtonConnect.IsEnabled = false;
                LoadingControlConnecting.Visibility = Visibility.Visible;
                LoadingControlConnecting.Start();
            }
            else
            {
                LoadingControlConnecting.Stop();
                LoadingControlConnecting.Visibility = Visibility.Hidden;
                ButtonConnect.IsEnabled = true;
                ButtonConnect.Text = Properties.Resources.IDS_CONNECT;
            }
        }
        private void TextBoxSosIdPaste_CanExecute(object sender, CanExecuteRoutedEventArgs args)
        {
            try
            {
                // Paste is enabled only when the clipboard text is all digits; empty text fails
                // the pattern too, so it disables paste and plays the exclamation sound.
                if (IsNumbers(Clipboard.GetText()))
                {
                    args.CanExecute = true;
                }
                else
                {
                    args.CanExecute = false;
                    System.Media.SystemSounds.Exclamation.Play();
                }
                args.Handled = true;
            }
            catch (Exception e)
            {
                // Clipboard object may be occupied by the other applications.
                // CTRL+V keyword will be disabled accordingly.
                CLogger.LOG_ERR(ModuleName, "Get clipboard failed,{0},{1}",
                                e.HResult, e.Message);
                // On a clipboard access error, paste is disabled and the event marked handled, so
                // the default paste does not run.
                args.CanExecute = false;
                args.Handled = true;
                return;
            }
        }

        private void TextBoxSosIdPaste_Executed(object sender, ExecutedRoutedEventArgs args)
        {
            TextBox tb = sender as TextBox;
            if(tb != null)
            {
                // Same 9-digit limit as the typing and ConnectSession checks. The clipboard is
                // read again here and relies on CanExecute having passed for the digit check.
                int maxLen = 9;
                string strPaste = Clipboard.GetText();
                if (!String.IsNullOrEmpty(tb.SelectedText))
                {
                    // With a selection, the result length is text minus selection plus paste. For
                    // "12345678" with 2 selected and "9999" pasted: 8-2+4=10, over 9 by 1, so
                    // "999" replaces the selection.
                    int newLength = tb.Text.Length - tb.SelectionLength + strPaste.Length;
                    if (newLength > maxLen)
                    {
                        int exceedLen = newLength - maxLen;
                        if (exceedLen <= strPaste.Length)
                        {
                            strPaste = strPaste.Substring(0, strPaste.Length - exceedLen);
                            tb.SelectedText = strPaste;
                        }
                    } 
                    else
                    {
                        tb.SelectedText = strPaste;                        
                    }
                }
                else if (tb.Text.Length > 0)
                {
                    int caretIdx = tb.CaretIndex;
                    // With no selection, the paste is cut to fit and inserted at the caret. For
                    // "1234567" and "4567": 7+4=11, over by 2, so "45" goes in and the caret moves
                    // 2 places. At 9 characters the cut leaves an empty string.
                    int newLength = tb.Text.Length + strPaste.Length;
                    if (newLength > maxLen)
                    {
                        int exceedLen = newLength - maxLen;
                        if (exceedLen <= strPaste.Length)
                        {
                            strPaste = strPaste.Substring(0, strPaste.Length - exceedLen);
                        }
                        else
                        {
                            strPaste = string.Empty;
                        }

                    }
                    tb.Text = tb.Text.Insert(tb.CaretIndex, strPaste);
                    tb.CaretIndex = caretIdx + strPaste.Length;
                }
                else
                {
                    // Into an empty box only the first 9 characters are pasted, and the caret
                    // moves to the end.
                    tb.Text = strPaste.Length > maxLen ? strPaste.Substring(0, maxLen) : strPaste;
                    tb.CaretIndex = tb.Text.Length;
                }
                args.Handled = true;
            }
        }

        private bool IsNumbers(string text)
        {
            // True only for one or more digits and nothing else, so an empty string is false.
            return StringOperation.IsMatchPattern(text, "^\\d+$");
        }
    }
}
