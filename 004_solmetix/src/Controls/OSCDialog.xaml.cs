/*
 * Drives a login and change-password form. Enter in any of the four text boxes runs the view
 * model's "OK" command, but only while confirm is enabled. On load, focus goes to a field chosen
 * by mode and by whether an error is shown. A domain panel's height moves between 0 and 45 through
 * one storyboard. InitAnimation must run, from Loaded, before any show or hide, because it
 * registers the panel's name and adds the animation. Picking a user copies that stored credential
 * into the view model and sets which fields and the OK button are usable, based on its fixed mode.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Animation;
using static solmetix.Sessions.SSHDef;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    using Log;
    using solmetix.Utilities;

    /// <summary>
    /// OSCDialog.xaml 的交互逻辑
    /// </summary>
    public partial class OSCDialog : UserControl, ILogSource
    {
        /// <summary>
        /// Full height of the domain panel. OnLoaded uses it for the instant initial size and the
        /// animation uses it as an endpoint, so changing it changes both.
        /// </summary>
        private const double HEIGHT_DOMAIN_PANEL = 45.0;
        /// <summary>
        /// One animation serves both directions. ShowDomain and HideDomain overwrite From and To
        /// before each Begin, and the Completed handler reads To to tell which direction just ran.
        /// </summary>
        private DoubleAnimation _domainPanelAnimation = new DoubleAnimation();
        private Storyboard _sbDomainPanel = new Storyboard();
        
        public OSCDialog()
        {
            InitializeComponent();

            // Date: 2021-01-04
            // Desc: 注册Loaded事件，加载事件中初始化动画，否则创建OSCDialogWindow出现卡顿时间变长，而且附属项会卡顿。
            this.Loaded += OnLoaded;

            // Only PasswordTextBox also gets a KeyUp handler, which keeps the OK button in step
            // with the typed password.
            UserAccountTextBox.KeyDown += OnTextBoxKeyDown;
            PasswordTextBox.KeyDown += OnTextBoxKeyDown;
            //Date:2021-08-30
            //Desc:这儿需要监听KeyUp方法是因为"用户名、密码输入窗口"改成了一个窗口承载多个用户控件，导致多个用户控件动态绑定的数据DataContext，会共享一个窗口的数据；导致当用户名
            //密码的不能为空时，出现无论用户名或者密码不输入，登录按钮都出现置灰才能用的问题；
            PasswordTextBox.KeyUp += PasswordTextBox_KeyUp;
            NewPasswordTextBox.KeyDown += OnTextBoxKeyDown;
            ConfirmPasswordTextBox.KeyDown += OnTextBoxKeyDown;
        }

        /// <summary>
        /// Returns the literal class name as this control's ILogSource module name.
        /// </summary>
        public string ModuleName => nameof(OSCDialog);

        /// <summary>
        /// Loaded事件中初始动画，否则创建OSCDialogWindow出现卡顿时间变长，而且附属项会卡顿。
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // The animation is built here so it exists before the first ShowDomain or HideDomain
            // call reaches the storyboard.
            InitAnimation();
            var osc = DataContext as OSCViewModel;
            if (osc == null) return;
            // In change-password mode only focus is set. The domain panel keeps its laid-out size
            // and the password tips are left alone.
            if (osc.IsChangePwdMode)
            {
                NewPasswordTextBox.NativePasswordBox.Focus();
            }
            else
            {
                // The panel snaps to 0 and is disabled without animating, then opens to 45 only if
                // the view model lists at least one domain; with an empty list it stays at 0 and
                // disabled.
                spDomain.Height = 0.0;
                spDomain.IsEnabled = false;
                if (osc.DomainList.Count > 0)
                {
                    spDomain.Height = HEIGHT_DOMAIN_PANEL;
                    spDomain.IsEnabled = true;
                }
                // Any ShowError value other than Collapsed, Hidden included, sends focus to the
                // account box; otherwise focus goes to the password box.
                if (osc.ShowError != Visibility.Collapsed)
                {
                    UserAccountTextBox.NativeTextBox.Focus();
                }
                else
                {
                    PasswordTextBox.NativePasswordBox.Focus();
                }

                //Date:2021-08-09
                //Desc:为了解决“编码过程中出现干扰信号，导致意外触发水印（鬼影）”；所以修改原先绑定KeyDown方法不对密码长度进行判断，改为判断"用户名,密码");                
                if (string.IsNullOrEmpty(osc.Password))
                {
                    // Placeholder tips show only while no password is held; an empty string clears
                    // them once a password exists.
                    PasswordTextBox.BackgroundTips = osc.PasswordTips;
                }
                else
                {
                    PasswordTextBox.BackgroundTips = string.Empty;
                }
            }
        }

        //Desc:初始动画
        private void InitAnimation()
        {
            //name需要和Stroyboard绑定的element保持一致，后面会用到
            spDomain.Name = "spDomain";
            //注册，注意下面的"spDomain.Name"
            this.RegisterName(spDomain.Name, spDomain);
            //帧率
            _domainPanelAnimation.From = 0;
            // 0 to 45 over 150 ms at a requested 30 frames per second gives about four or five
            // rendered steps.
            _domainPanelAnimation.To = HEIGHT_DOMAIN_PANEL;
            _domainPanelAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(150));
            Timeline.SetDesiredFrameRate(_domainPanelAnimation, 30);
            //绑定StoryBoard关键属性
            Storyboard.SetTargetName(_domainPanelAnimation, spDomain.Name);
            // The target is found by the name registered above, so Begin(spDomain) resolves it
            // through that registration.
            Storyboard.SetTargetProperty(_domainPanelAnimation, new PropertyPath(HeightProperty));
            //添加到Children属性
            _sbDomainPanel.Children.Add(_domainPanelAnimation);
            // Subscribed once here; every later run of the shared storyboard raises this same
            // handler.
            _sbDomainPanel.Completed += StoryboardDomainPanel_Completed;
        }

        //Desc:结束时如果是hide状态则修改当前窗口为不可用状态
        private void StoryboardDomainPanel_Completed(object sender, EventArgs e)
        {
            // To below 1 means the last run was HideDomain (To = 0). The panel is disabled only
            // after the collapse finishes, while ShowDomain enables it at once.
            if (_domainPanelAnimation.To < 1)
            {
                spDomain.IsEnabled = false;
            }
        }

        //Desc:点击窗口内部arrow左右箭头时触发
        private void btnArrow_Clicked(object sender, EventArgs args)
        {
            // The toggle reads ActualHeight, so a panel still mid-animation with any height above
            // 0 counts as open and gets hidden.
            if (spDomain.ActualHeight > 0)
            {
                HideDomain();
            }
            else
            {
                ShowDomain();
            }
        }

        //Date:2018-08-13
        //Desc:界面窗口可见性发送改变是触发，主要是为了动画同步功能        
        private void ResetDomainVisible()
        {
            // Called on every visibility change, so the panel's state follows the current domain
            // list each time the form is shown or hidden.
            var osc = DataContext as OSCViewModel;
            if (osc == null) return;
            if (osc.DomainList.Count > 0)
            {
                ShowDomain();
            }
            else
            {
                HideDomain();
            }
        }

        //Desc:控制展开
        private void ShowDomain()
        {
            // Always restarts from 0, so a panel already at 45 drops to 0 and grows again.
            _domainPanelAnimation.From = 0;
            _domainPanelAnimation.To = HEIGHT_DOMAIN_PANEL;
            _sbDomainPanel.Begin(spDomain);
            spDomain.IsEnabled = true;
        }

        //Desc:控制隐藏
        private void HideDomain()
        {
            // Likewise always starts from 45, so an already closed panel briefly jumps open and
            // then shrinks.
            _domainPanelAnimation.From = HEIGHT_DOMAIN_PANEL;
            _domainPanelAnimation.To = 0;
            _sbDomainPanel.Begin(spDomain);
        }

        //Desc:只有当窗口不可见是才把数据进行清空
        private void OSC_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            // The password box is cleared only when the control becomes hidden outside
            // change-password mode; every other case reloads it from the view model's Password.
            if (this.IsVisible == false && ((OSCViewModel)this.DataContext).IsChangePwdMode != true)
            {
                PasswordTextBox.NativePasswordBox.Password = "";
            }
            else
            {
                PasswordTextBox.NativePasswordBox.Password = ((OSCViewModel)this.DataContext).Password;
            }
            ResetDomainVisible();
        }

        //Desc:当点击键盘回车键时，触发登录方法
        private void OnTextBoxKeyDown(object sender, KeyEventArgs args)
        {
            // Enter does nothing while IsConfirmEnabled is false. When it acts, Handled stops
            // further processing of that key.
            if (args.Key == Key.Return && DataContext is OSCViewModel osc && osc.IsConfirmEnabled)
            {
                osc.CommandAction.Execute("OK");
                args.Handled = true;
            }
        }
        private void PasswordTextBox_KeyUp(object sender, KeyEventArgs e)
        {
            //要先判断密码框是否为空，然后再判断当前用户的登录模式为“独立”
            if (DataContext is SSHCredentialViewModel cred && cred.Users.ContainsKey(UserComboBox.SelectedIndex) && cred.Users.TryGetValue(UserComboBox.SelectedIndex, out var credential))
            {
                if (credential.FixedMode != OscFixedMode.WithPrivateKey)
                {
                    // Outside the private-key mode, OK is enabled exactly while the password text
                    // is non-empty; this is what re-enables it after the NoPassword branch below
                    // turns it off.
                    ButtonOK.IsEnabled = PasswordTextBox.Text.Length > 0;
                }
            }
        }
        private void UserComboBox_SelectionChanged(object sender, SelectionChangedEventArgs args)
        {
            //switch user need enable the 'OK' button
            ButtonOK.IsEnabled = true;
            if (sender is ComboBox combo)
            {
                if (DataContext is SSHCredentialViewModel cred && cred.Users.ContainsKey(combo.SelectedIndex) && cred.Users.TryGetValue(combo.SelectedIndex, out var credential))
                {
                    // NoPassword mode: the account is shown but read-only. A stored password is
                    // copied and marked as saved; with none stored, the password is cleared and OK
                    // stays off until text is typed.
                    if (credential.FixedMode == OscFixedMode.NoPassword)
                    {
                        cred.UserAccount = credential.Account;
                        UserAccountTextBox.Visibility = Visibility.Visible;
                        UserAccountTextBox.ReadOnly = true;
                        //Date:2019-07-22
                        //Desc:因为username显示部分是隐藏式的，但是username的TextBox仍然是获取焦点的，所以此处直接rebind对应的SecureString变量给UI上的密码框，否则两者值不一致；因为有关联readonly属性，req-9760
                        if (!string.IsNullOrEmpty(credential.Password))
                        {
                            cred.Password = credential.Password;
                            cred.IsSaveCredential = true;
                        }
                        else
                        {
                            cred.Password = "";
                            cred.IsSaveCredential = false;
                            ButtonOK.IsEnabled = false;
                        }
                        PasswordTextBox.IsEnabled = true;
                    }
                    else if (credential.FixedMode == OscFixedMode.WithPrivateKey)
                    {
                        // WithPrivateKey mode: the account box is hidden and cleared, the
                        // credential's Account value goes into Password, the password box is
                        // disabled, and OK stays enabled.
                        cred.UserAccount = "";
                        UserAccountTextBox.Visibility = Visibility.Hidden;
                        cred.Password = credential.Account;
                        PasswordTextBox.IsEnabled = false;
                    }
                    else
                    {
                        // Any other mode: both fields are editable, and OK is enabled only when
                        // both the account and the password are non-empty, e.g. an account with an
                        // empty password gives false.
                        cred.UserAccount = credential.Account;
                        UserAccountTextBox.Visibility = Visibility.Visible;
                        cred.Password = credential.Password;
                        UserAccountTextBox.ReadOnly = false;
                        PasswordTextBox.IsEnabled = true;
                        //fix faint bug#521 : User name and password with configuration do not carry forward
                        ButtonOK.IsEnabled = (!string.IsNullOrEmpty(cred.UserAccount) && !string.IsNullOrEmpty(cred.Password) ? true : false);
                    }
                }
            }
        }
    }
}
