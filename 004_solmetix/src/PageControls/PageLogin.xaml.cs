/*
 * Code-behind for the login page: it lets a TabLogin view model drive the page and plays a
 * decorative light-streak animation. When the control loads, it adopts a TabLogin DataContext and
 * assigns its own methods to the view model's callback properties. Those callbacks cover hiding
 * and closing the window, connection state, password-reset feedback, credential filling, the
 * stay-logged-in setting, the spinner and the mode switch. The page talks back through
 * CommandAction ("Login", "ForgotPwd") and by setting view-model properties. SwitchUI moves panel
 * visibility between account-and-password mode and SSO mode and records the choice in LoginMode. A
 * DispatcherTimer started on load adds a new animated streak every two seconds.
 */
using common.Utilities;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using System.Windows.Shapes;
using solmetix.Common;
using solmetix.Log;
using solmetix.ViewModel;
using solmetix.Flows;
using solmetix.Utilities;
using System.Diagnostics;
using System.Threading.Tasks;
using solmetix.Controls;

namespace solmetix.PageControls
{
    public partial class PageLogin : UserControl, ILogSource
    {
        /// <summary>
        /// Assigned only in OnLoaded, and only when DataContext is a TabLogin; otherwise it stays
        /// null. SwitchUI, Logging, FillInfo and RefreshTheme check for that.
        /// </summary>
        private TabLogin _dataContext = null;
        /// <summary>
        /// Created once by StartLineGeneration and reused on later starts, so the Tick handler is
        /// attached only once.
        /// </summary>
        private DispatcherTimer _lineTimer = null;
        private Random _random = new Random();
        /// <summary>
        /// Mode of the last streak. It starts at -1 so the first tick can take any of the six
        /// modes; later ticks reroll until the mode differs from this one.
        /// </summary>
        private int _preLineMode = -1;
        public String ModuleName
        {
            get { return "PageLogin"; }
        }

        public PageLogin()
        {
            InitializeComponent();
            // The DataContext is read in OnLoaded rather than here, and all callback wiring
            // happens there.
            Loaded += OnLoaded;
            KeyDown += OnKeyDown;
        }

        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            var login = DataContext as TabLogin;
            if (login != null)
            {
                _dataContext = login;
                login.OnHideWindow = HideWindow;
                login.OnCloseWindow = CloseWindow;
                login.OnLogging = Logging;
                login.OnResetPwdFeedback = ResetPwdFeedback;
                login.OnFillInfo = FillInfo;
                login.OnStayLoggedInChanged = OnStayLoggedInChanged;
                login.OnShowLoading = ShowLoading;
                login.OnSwitchUI = SwitchUI;
                // Only SSO is applied explicitly; otherwise the panels keep the visibility they
                // already have.
                if (login.LoginMode == (int)UILoginMode.SSO)
                {
                    SwitchUI(UILoginMode.SSO);
                }
                // Loaded can fire more than once; StartLineGeneration reuses the existing timer,
                // so the streaks do not multiply.
                StartLineGeneration();
                (_dataContext?.BackgroundTask as IDataBindingNotification)?.OnPageLoaded(_dataContext);
                // The theme hook is assigned only when the view model also implements IThemeAware.
                if (_dataContext is IThemeAware themeAware)
                {
                    themeAware.OnThemeRefresh = RefreshTheme;
                }
            }
        }

        private void OnKeyDown(object sender, KeyEventArgs args)
        {
            // Enter pressed anywhere in the control runs the same "Login" command as the login
            // button.
            if (args.Key == Key.Return)
            {
                _dataContext?.CommandAction.Execute("Login");
            }
        }

        private void HideWindow()
        {
            // Queued on the dispatcher so the view model can call this from any thread. It only
            // stops new streaks; streaks already on the canvas finish and remove themselves.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                StopLineGeneration();
            }));
        }

        private void CloseWindow()
        {
            Dispatcher.BeginInvoke(new Action(() =>
            {
                // The timer is stopped before closing so no tick adds a line to a closing window.
                // The null check covers a close that happens before OnLoaded ever started the
                // timer.
                _lineTimer?.Stop();
                var window = Window.GetWindow(this);
                if (window != null)
                {
                    window.Close();
                }
            }));
        }

        private void StartLineGeneration()
        {
            if (_lineTimer == null)
            {
                _lineTimer = new DispatcherTimer();
                _lineTimer.Interval = TimeSpan.FromSeconds(2);
                _lineTimer.Tick += new EventHandler(CreateMovingLine);
            }
            _lineTimer.Start();
        }

        private void StopLineGeneration()
        {
            // Requires StartLineGeneration to have run first, because _lineTimer is null until
            // then.
            _lineTimer.Stop();
        }

        /// <summary>
        /// Each tick draws one streak: a 4-pixel polyline over a fixed path, whose stroke is
        /// transparent except for a white band that slides along it. The line removes itself from
        /// the canvas when the animation ends.
        /// </summary>
        private void CreateMovingLine(object sender, EventArgs e)
        {
            PointCollection points = null;
            double lengthFactor = 0.4;
            double seconds;
            // Modes come in pairs that run the same route in opposite directions: 0/1 use a
            // three-point route, 2/3 and 4/5 use two-point routes. The loop prevents the same mode
            // twice in a row.
            int mode = _random.Next(6);
            while (mode == _preLineMode)
            {
                mode = _random.Next(6);
            }
            _preLineMode = mode;
            if (mode == 0)
            {
                points = new PointCollection()
                {
                    new Point(440, 78),
                    new Point(308, 119),
                    new Point(188, 220)
                };
                // The longer three-point route gets 1.5 seconds; the short routes get 0.7.
                seconds = 1.5;
            }
            else if (mode == 1)
            {
                points = new PointCollection()
                {
                    new Point(188, 220),
                    new Point(308, 119),
                    new Point(440, 78)
                };
                seconds = 1.5;
            }
            else if (mode == 2)
            {
                points = new PointCollection()
                {
                    new Point(194, 241),
                    new Point(318, 258)
                };
                seconds = 0.7;
            }
            else if (mode == 3)
            {
                points = new PointCollection()
                {
                    new Point(318, 258),
                    new Point(194, 241),
                };
                seconds = 0.7;
            }
            else if (mode == 4)
            {
                points = new PointCollection()
                {
                    new Point(383, 227),
                    new Point(450, 109),
                };
                seconds = 0.7;
            }
            else
            {
                points = new PointCollection()
                {
                    new Point(450, 109),
                    new Point(383, 227),
                };
                seconds = 0.7;
            }

            double direction = 1;
            // Direction comes from the first and last X. For example, mode 0 runs 440 to 188,
            // giving -1, and mode 2 runs 194 to 318, giving +1. The brush runs from (0,0) to (1,0)
            // relative to the line's bounds, so offset 0 is its left edge and 1 its right edge.
            if (points.First().X > points.Last().X)
            {
                direction = -1;
            }

            LinearGradientBrush brush = new LinearGradientBrush
            {
                StartPoint = new Point(0, 0),
                EndPoint = new Point(1, 0)
            };

            GradientStop start;
            GradientStop mid;
            GradientStop end;

            // direction is only ever 1 or -1, so this branch is the left-to-right case.
            if (direction.BeEqualTo(1, 0.1))
            {
                // The band starts just left of the visible stroke: start at -0.41, white mid at
                // -0.01, end at 0. The stroke fades up to white and then cuts off sharply at the
                // leading edge. The stops at -2 and 2 keep everything outside the band
                // transparent.
                brush.GradientStops.Add(new GradientStop(Colors.Transparent, -2));
                start = new GradientStop(Colors.Transparent, 0 - lengthFactor - 0.01);
                brush.GradientStops.Add(start);
                mid = new GradientStop(Colors.White, -0.01);
                brush.GradientStops.Add(mid);
                end = new GradientStop(Colors.Transparent, 0);
                brush.GradientStops.Add(end);
                brush.GradientStops.Add(new GradientStop(Colors.Transparent, 2));
            }
            else
            {
                // This mirrors the left-to-right case: start 1.41, mid 1.01 and end 1 sit just
                // past the right edge. Shifting each by -1.4 ends the band at -0.4 to 0.01, past
                // the left edge.
                brush.GradientStops.Add(new GradientStop(Colors.Transparent, -2));
                start = new GradientStop(Colors.Transparent, 1 + lengthFactor + 0.01);
                brush.GradientStops.Add(start);
                mid = new GradientStop(Colors.White, 1.01);
                brush.GradientStops.Add(mid);
                end = new GradientStop(Colors.Transparent, 1);
                brush.GradientStops.Add(end);
                brush.GradientStops.Add(new GradientStop(Colors.Transparent, 2));
            }

            var line = new Polyline()
            {
                Stroke = brush,
                StrokeThickness = 4,
                Points = points,
            };
            animationCanvas.Children.Add(line);

            // All three stops move the same distance, (1 + 0.4) × direction, over the same time,
            // so the band keeps its width. Left to right, start goes -0.41 to 0.99, mid -0.01 to
            // 1.39 and end 0 to 1.4, which leaves the band entirely past the far edge. HoldEnd
            // keeps the final offsets until the line is removed.
            var startAnimation = new DoubleAnimation()
            {
                From = start.Offset,
                To = start.Offset + (1 + lengthFactor) * direction,
                Duration = TimeSpan.FromSeconds(seconds),
                FillBehavior = FillBehavior.HoldEnd,
            };
            // Only this animation removes the line. The three share one duration, so the whole
            // band has passed by the time it completes.
            startAnimation.Completed += (object s, EventArgs a) =>
            {
                animationCanvas.Children.Remove(line);
            };
            var midAnimation = new DoubleAnimation()
            {
                From = mid.Offset,
                To = mid.Offset + (1 + lengthFactor) * direction,
                Duration = TimeSpan.FromSeconds(seconds),
                FillBehavior = FillBehavior.HoldEnd,
            };
            var endAnimation = new DoubleAnimation()
            {
                From = end.Offset,
                To = end.Offset + (1 + lengthFactor) * direction,
                Duration = TimeSpan.FromSeconds(seconds),
                FillBehavior = FillBehavior.HoldEnd,
            };

            end.BeginAnimation(GradientStop.OffsetProperty, endAnimation);
            mid.BeginAnimation(GradientStop.OffsetProperty, midAnimation);
            start.BeginAnimation(GradientStop.OffsetProperty, startAnimation);
        }

        /// <summary>
        /// Connection-state callback. While connecting, it shows Cancel instead of Login and
        /// disables Close and the config menu. It also mirrors the state into LogonInProgress and
        /// shows the spinner.
        /// </summary>
        private void Logging(bool connecting, bool canCancel)
        {
            ButtonLogin.Visibility = (connecting) ? Visibility.Collapsed : Visibility.Visible;
            ButtonCancelLogin.Visibility = (connecting) ? Visibility.Visible : Visibility.Collapsed;
            // Cancel can be visible yet disabled when the view model reports that the attempt
            // cannot be cancelled.
            ButtonCancelLogin.IsEnabled = canCancel;
            if (_dataContext != null)
            {
                _dataContext.LogonInProgress = connecting;
            }
            ButtonClose.IsEnabled = !connecting;
            MenuConfig.IsEnabled = !connecting;
            ShowLoading(connecting);
            // focus on input
            if (!connecting)
            {
                // After connecting ends, focus goes to the SSO box in SSO mode. Otherwise it goes
                // to the account box if the account is empty, or to the password box if it isn't.
                if (_dataContext?.LoginMode == (int)UILoginMode.SSO)
                {
                    SsoTextBox.FocusOnInput();
                }
                else
                {
                    if (string.IsNullOrEmpty(_dataContext?.UserAccount))
                    {
                        UserAccountTextBox.FocusOnInput();
                    }
                    else
                    {
                        PasswordTextBox.FocusOnInput();
                    }
                }
            }
        }

        /// <summary>
        /// Applies a saved authentication method and credentials. It records the method, switches
        /// the UI to match, copies the credentials in once, and then may queue an automatic login.
        /// </summary>
        private void FillInfo(string acc, string pwd, CloudAuthMethod authMethod)
        {
            if (_dataContext != null)
            {
                _dataContext.AuthMethod = (int)authMethod;
                bool autoLogin = false;
                // Any method other than SSO shows the account-and-password UI.
                if (authMethod == CloudAuthMethod.SSO)
                {
                    SwitchUI(UILoginMode.SSO);
                }
                else
                {
                    SwitchUI(UILoginMode.Normal);
                }
                if (_dataContext.AutoFillLogin)
                {
                    // The flag is cleared before copying, so later FillInfo calls do not overwrite
                    // what the user has typed since.
                    _dataContext.AutoFillLogin = false;
                    if (_dataContext.AuthMethod == (int)CloudAuthMethod.SSO)
                    {
                        _dataContext.SsoAccount = acc;
                    }
                    else
                    {
                        _dataContext.UserAccount = acc;
                        _dataContext.Password = pwd;
                    }
                }
                // Auto-login needs every field for the method to be non-empty. With StayLoggedIn
                // on, Normal method, account "a" and an empty password, nothing is queued. The
                // check uses the view-model values whether or not they were just filled.
                if (_dataContext.StayLoggedIn)
                {
                    if (_dataContext.AuthMethod == (int)CloudAuthMethod.SSO)
                    {
                        if (!string.IsNullOrEmpty(_dataContext.SsoAccount))
                        {
                            autoLogin = true;
                        }
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(_dataContext.UserAccount) && !string.IsNullOrEmpty(_dataContext.Password))
                        {
                            autoLogin = true;
                        }
                    }
                    if (autoLogin)
                    {
                        // The dispatcher runs the async lambda on the UI thread. After the 800 ms
                        // delay the continuation resumes there and issues the same "Login" command
                        // as the button.
                        Dispatcher.BeginInvoke(new Func<Task>(async () =>
                        {
                            await Task.Delay(800);
                            _dataContext.CommandAction.Execute("Login");
                        }));
                    }
                }
            }
        }

        /// <summary>
        /// Clears every input and error field the page binds to. It is called when entering the
        /// forgot-password view.
        /// </summary>
        private void ResetInput()
        {
            _dataContext.ResetEmail = string.Empty;
            _dataContext.ResetEmailErrorMessage = string.Empty;
            _dataContext.UserAccount = string.Empty;
            _dataContext.Password = string.Empty;
            _dataContext.SsoAccount = string.Empty;
            _dataContext.ErrorMessage = string.Empty;
        }

        private void OnButtonClick(object sender, RoutedEventArgs e)
        {
            // Other senders routed to this handler do nothing.
            if (sender == ButtonClose)
            {
                CloseWindow();
            }
        }

        /// <summary>
        /// Reply to a "ForgotPwd" request. It re-enables the buttons and hides the spinner that
        /// OnClickResetPwd set. A null message means success and swaps to the done panel; any other
        /// message is shown and the form stays open.
        /// </summary>
        private void ResetPwdFeedback(string errorMessage)
        {
            AsyncHelper.RunInUIThread(() =>
            {
                ButtonForgotOk.IsEnabled = true;
                BtnBackToLogin.IsEnabled = true;
                ResetEmailLoadingControl.Stop();
                ResetEmailLoadingControl.Visibility = Visibility.Collapsed;
                if (errorMessage != null)
                {
                    _dataContext.ResetEmailErrorMessage = errorMessage;
                }
                else
                {
                    ResetEmailMainPanel.Visibility = Visibility.Collapsed;
                    ResetEmailDonePanel.Visibility = Visibility.Visible;
                }
            }, 0, DispatcherPriority.Normal);
        }

        /// <summary>
        /// Locks the reset form and starts its spinner; ResetPwdFeedback undoes both when the
        /// result arrives.
        /// </summary>
        private void OnClickResetPwd(object sender, RoutedEventArgs args)
        {
            ButtonForgotOk.IsEnabled = false;
            BtnBackToLogin.IsEnabled = false;
            ResetEmailLoadingControl.Visibility = Visibility.Visible;
            ResetEmailLoadingControl.Start();
            _dataContext.CommandAction.Execute("ForgotPwd");
        }

        private void OnClickBackToLoginUI(object sender, RoutedEventArgs args)
        {
            // SwitchUI(Normal) hides the reset panel and restores the account panel; the reset
            // fields are then cleared.
            SwitchUI(UILoginMode.Normal);
            _dataContext.ResetEmailErrorMessage = string.Empty;
            _dataContext.ResetEmail = string.Empty;
        }

        private void OnClickForgotPassword(object sender, RoutedEventArgs args)
        {
            // Opens the reset view over the login panels without changing LoginMode, then clears
            // all inputs.
            ResetEmailInputPanel.Visibility = Visibility.Visible;
            ResetEmailMainPanel.Visibility = Visibility.Visible;
            ResetEmailDonePanel.Visibility = Visibility.Collapsed;
            AccountInputPanel.Visibility = Visibility.Collapsed;
            SwitchToSsoPanel.Visibility = Visibility.Collapsed;
            SwitchToAccountLoginPanel.Visibility = Visibility.Collapsed;
            FreeTrialPanel.Visibility = Visibility.Collapsed;
            this.ResetInput();
        }

        private void OnClickSwitchToSSO(object sender, RoutedEventArgs args)
        {
            SwitchUI(UILoginMode.SSO);
        }

        private void OnClickSwitchToAccountLogin(object sender, RoutedEventArgs args)
        {
            SwitchUI(UILoginMode.Normal);
        }

        private void OnClickTrial(object sender, RoutedEventArgs args)
        {
            // UseShellExecute is needed for Process.Start to open a URL in the default browser on
            // .NET Core and later.
            Process.Start(new ProcessStartInfo("https://www.vendor.example/win-trial") { UseShellExecute = true });
        }

        private void OnClickLearnMore(object sender, RoutedEventArgs args)
        {
            Process.Start(new ProcessStartInfo("https://www.vendor.example") { UseShellExecute = true });
        }

        private void OnStayLoggedInChanged(bool newValue)
        {
            // The setting is persisted only when the background task is a DashboardTask; for other
            // tasks the change is not saved here.
            if (_dataContext.BackgroundTask is DashboardTask dashboardTask)
            {
                dashboardTask.SaveStayLoggedIn(newValue);
            }
        }

        /// <summary>
        /// Shared by Logging and the view model's OnShowLoading callback.
        /// </summary>
        public void ShowLoading(bool show)
        {
            if (show)
            {
                LoadingControl.Visibility = Visibility.Visible;
                LoadingControl.Start();
            }
            else
            {
                LoadingControl.Visibility = Visibility.Collapsed;
                LoadingControl.Stop();
            }
        }

        /// <summary>
        /// Does nothing until a TabLogin DataContext is set. The SSO branch leaves
        /// AccountInputPanel and ResetEmailInputPanel as they are, while the Normal branch restores
        /// them, which also closes the reset view. FreeTrialPanel is visible in both modes.
        /// </summary>
        public void SwitchUI(UILoginMode mode)
        {
            if (_dataContext == null)
            {
                return;
            }
            if (mode == UILoginMode.SSO)
            {
                UserAccountTextBox.Visibility = Visibility.Collapsed;
                PasswordTextBox.Visibility = Visibility.Collapsed;
                SsoTextBox.Visibility = Visibility.Visible;
                ForgotPasswordPanel.Visibility = Visibility.Collapsed;
                SwitchToSsoPanel.Visibility = Visibility.Collapsed;
                SwitchToAccountLoginPanel.Visibility = Visibility.Visible;
                FreeTrialPanel.Visibility = Visibility.Visible;
                _dataContext.LoginMode = (int)UILoginMode.SSO;
                LoginTitle.Text = Properties.Resources.IDS_LOGIN_SWITCH_TO_SSO;
            }
            else
            {
                ResetEmailInputPanel.Visibility = Visibility.Collapsed;
                AccountInputPanel.Visibility = Visibility.Visible;
                UserAccountTextBox.Visibility = Visibility.Visible;
                PasswordTextBox.Visibility = Visibility.Visible;
                SsoTextBox.Visibility = Visibility.Collapsed;
                ForgotPasswordPanel.Visibility = Visibility.Visible;
                SwitchToSsoPanel.Visibility = Visibility.Visible;
                SwitchToAccountLoginPanel.Visibility = Visibility.Collapsed;
                FreeTrialPanel.Visibility = Visibility.Visible;
                _dataContext.LoginMode = (int)UILoginMode.Normal;
                LoginTitle.Text = Properties.Resources.IDS_COMMON_LOGIN;
            }
        }

        /// <summary>
        /// Called through the IThemeAware hook; it has the view model rebuild its menu icons for
        /// the new theme.
        /// </summary>
        public void RefreshTheme()
        {
            if (_dataContext != null)
            {
                _dataContext.InvalidateMenuIcons();
            }
        }
    }//class
}//namespace
