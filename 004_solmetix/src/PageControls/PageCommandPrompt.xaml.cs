/*
 * Hosts the terminal view of a command-prompt session tab. It connects the tab's TabCommandPrompt
 * data context to a native ConsoleRenderer that draws into the hosted window CmptWndHost, and
 * turns keyboard and mouse window messages into bytes sent to the session or into renderer mouse
 * and scroll calls. OnLoaded does all the wiring once; after that the data context calls back in
 * to create the renderer, ask its size and feed it output. Each write is checked for an exit
 * pattern, and SessionClosed uses the result to decide between closing the tab quietly and warning
 * that the connection was lost. _lockRenderer serialises every renderer call, because calls arrive
 * from the UI thread, timer callbacks and short-lived threads.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using SRConsoleRenderer;
using static solmetix.Utilities.hotkeyproc;
using solmetix.ViewModel;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Interop;
using System.Windows.Forms;
using System.Windows.Media;
using solmetix.Flows;
using solmetix.Utilities;
using MouseButton = System.Windows.Input.MouseButton;
using solmetix.Log;
using KeyEventArgs = System.Windows.Input.KeyEventArgs;
using solmetix.Sessions;
using Keyboard = System.Windows.Input.Keyboard;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using common.Utilities;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageCommandPrompt.xaml
    /// </summary>
    public partial class PageCommandPrompt : System.Windows.Controls.UserControl, IPagePropChange, ILogSource
    {
        #region 变量
        /// <summary>
        /// Set once in OnLoaded and only from a TabCommandPrompt DataContext; most handlers below
        /// null-check it because events can arrive before the page has loaded.
        /// </summary>
        private TabCommandPrompt _dataContext = null;
        /// <summary>
        /// Created and started in OnLoaded, stopped in TabClosed; its callback runs the
        /// "ResetUserIdleTick" command with the interval argument 5000.
        /// </summary>
        private UserIdleTicker _userIdleTicker = null;
        /// <summary>
        /// Guards both the creation of _renderer and every call on it; the lock is taken on the UI
        /// thread, in the resize timer callback and in the scroll threads.
        /// </summary>
        private readonly object _lockRenderer = new object();
        /// <summary>
        /// Null until ConsoleRenderInit creates it, so every use checks for null inside the lock.
        /// </summary>
        private ConsoleRenderer _renderer = null;
        //滚动条最初更新，如果是首次更新，则设置窗口大小以保证刷新显示
        private bool _rendererFirstScroll = true;
        /// <summary>
        /// The pending one-shot resize timer; each size change replaces it, so only the last change
        /// within 100 ms leads to a renderer resize.
        /// </summary>
        private System.Threading.Timer _cmptSizeChangeTimer = null;

        /// <summary>
        /// Guards swapping _cmptSizeChangeTimer between the UI thread that creates it and the
        /// thread-pool callback that clears it.
        /// </summary>
        private readonly Mutex _cmptSizeChangeLock = new Mutex();

        /// <summary>
        /// Last mouse position forwarded while dragging; a move to the same position is not
        /// forwarded again.
        /// </summary>
        private int _cmptMouseLastX; //鼠标最后位置X
        private int _cmptMouseLastY;//鼠标最后位置Y

        /// <summary>
        /// Set by WM_LBUTTONDOWN and cleared by WM_LBUTTONUP in this window, so a drag that began
        /// outside the terminal is not forwarded as a selection.
        /// </summary>
        private bool _cmptMouseLeftBtnDown;//鼠标左键是否按下了

        //输入队列
        private readonly List<byte> _inputQueue = new List<byte>();

        //等待低位代理项的高位代理项
        private char _pendingHighSurrogate = '\0';

        //上一次经过的工具栏项目
        private Controls.IconItem _lastThroughIconicToolbarItem = null;

        #endregion 变量

        #region Page初始化

        /// <summary>
        /// Wiring is deferred to OnLoaded because the data context and the window source used for
        /// the message hook are only available once the control is in a window.
        /// </summary>
        public PageCommandPrompt()
        {
            InitializeComponent();
            Loaded += OnLoaded;
        }

        /// <summary>
        /// Used as the log tag for every CLogger call in this class.
        /// </summary>
        public string ModuleName => "CmdPrompt";

        #endregion Page初始化

        #region 实现类

        #region 实现IPagePropChange

        public OnPropChanged PropChanged { get; set; }

        #endregion

        /// <summary>
        /// Attached in OnLoaded as the tab-closed handler; stops the idle ticker first, then asks
        /// the view model to disconnect through the "ToolbarDisConn" command.
        /// </summary>
        private void TabClosed()
        {
            _userIdleTicker?.Stop();
            _dataContext?.CommandAction.Execute("ToolbarDisConn");
        }

        /// <summary>
        /// Refreshes the tab title when the session starts.
        /// </summary>
        private void SessionStarted(BgTask task)
        {
            task.UpdateTabTitle(_dataContext);
        }

        /// <summary>
        /// Becomes true once ConsoleRenderWrite sees an exit pattern in the output and is never
        /// reset here; SessionClosed reads it to tell a user exit from a lost connection.
        /// </summary>
        public bool IsExiting { get; private set; }

        /// <summary>
        /// Marks the session closed and refreshes the title, then branches on session type. SSH
        /// sessions always show the lost-connection warning. A PowerShell session closes its tab
        /// directly when an exit was detected and shows the warning otherwise. Any other session
        /// type only gets the title update.
        /// </summary>
        private void SessionClosed(BgTask task)
        {
            if (_dataContext == null)
                return;

            // The state is set before the title update, which is passed the same data context
            // carrying this state.
            _dataContext.SessionData.SessionState = Sessions.SESSION_STATE.STATE_CLOSE;
            task.UpdateTabTitle(_dataContext);

            // macOS不会关闭当前TAB，所以直接报错。兼容AS 3.2以下的Windows，弹窗提示用户重连。
            if (_dataContext.BackgroundTask.SessionType == Iris.SessionTypeDefs.Ssh)
            {
                ShowConnectionLostWarning();
            }
            else if (_dataContext.BackgroundTask.SessionType == Iris.SessionTypeDefs.CmptV2PowerShellX64)
            {
                if (IsExiting)
                {
                    _dataContext.BackgroundTask.RequestUIClose(_dataContext.UIKey);
                }
                else
                {
                    ShowConnectionLostWarning();
                }
            }
        }
        /// <summary>
        /// Shows a modal box with a single OK button whose action closes the tab; it does nothing
        /// when there is no data context or background task.
        /// </summary>
        private void ShowConnectionLostWarning()
        {
            if (_dataContext == null || _dataContext.BackgroundTask == null)
                return;

            // Header and description are separated by a blank line.
            var msg = $"{Properties.Resources.IDS_CONNECTION_LOST_HEADER}\n\n{Properties.Resources.IDS_CONNECTION_LOST_DESC}";

            _dataContext.BackgroundTask.ShowModalMessageBox(
                StringSources.IDS_MAIN_TITLE,
                msg,
                ModalMsgBoxType.Common,
                new KeyValuePair<string, Action<object>>[]
                {
                    new KeyValuePair<string, Action<object>>("OK", _ =>
                    {
                        _dataContext.BackgroundTask.RequestUIClose(_dataContext.UIKey);
                    })
                },
                null
            );
        }

        /// <summary>
        /// 当界面加载完毕
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Unsubscribing first makes the wiring below run only once, even if Loaded is raised
            // again when the control is re-parented.
            Loaded -= OnLoaded;

            // Only a TabCommandPrompt DataContext is taken.
            if (DataContext is TabCommandPrompt dataContext)
            {
                _dataContext = dataContext;
            }

            ((HwndSource)PresentationSource.FromVisual(this)).AddHook(WndProc);

            // Each handler is attached only when its slot is empty, so a data context that already
            // has handlers does not gain a duplicate; InvalidateVisualHandler is assigned rather
            // than added.
            if (_dataContext.TabClosedHandler == null)
                _dataContext.TabClosedHandler += TabClosed;

            if (_dataContext.SessionStarted == null)
                _dataContext.SessionStarted += SessionStarted;

            if (_dataContext.SessionClosed == null)
                _dataContext.SessionClosed += SessionClosed;

            if (_dataContext.InvalidateVisualHandler == null)
                _dataContext.InvalidateVisualHandler = RefreshUI;

            if (_dataContext.OnShowToolbar == null)
                _dataContext.OnShowToolbar += ShowToolbar;

            if (_dataContext.OnHideToolbar == null)
                _dataContext.OnHideToolbar += HideToolbar;

            // The ticker is created only once per page, even if this code were reached again.
            if (_userIdleTicker == null)
            {
                _userIdleTicker = new UserIdleTicker(() =>
                {
                    _dataContext.CommandAction.Execute("ResetUserIdleTick");
                }, 5000);
                _userIdleTicker.Start();
            }

            //通知数据源界面已经加载
            if (_dataContext.BackgroundTask is IDataBindingNotification bindingNotification)
                bindingNotification.OnPageLoaded(_dataContext);

            //初始化绘图
            _dataContext.ConsoleRenderInit += ConsoleRenderInit;
            // These renderer callbacks, together with ConsoleRenderInit on the line above, are
            // added with += and no empty check; the data context invokes them to create the
            // renderer, read its size in rows and columns, and write session output.
            _dataContext.ConsoleRenderGetDisplayWidth += ConsoleRenderGetDisplayWidth;
            _dataContext.ConsoleRenderGetDisplayHeight += ConsoleRenderGetDisplayHeight;
            _dataContext.ConsoleRenderWrite += ConsoleRenderWrite;

            // Size changes go through the debounced resize, messages of the hosted window go
            // through CmptPreWndProc to WndProc, and moving the scrollbar scrolls the renderer.
            CmptWndHost.SizeChanged += CmptSizeChanged;
            CmptWndHost.PreWndProcHook += CmptPreWndProc;
            CmptScrollbar.ValueChanged += CmptScrollbarValueChanged;
        }

        /// <summary>
        /// 控制台渲染模块初始化
        /// </summary>
        /// <returns></returns>
        private int ConsoleRenderInit()
        {
            // Return codes: 1 when a renderer already exists (nothing is re-initialised), 0 when
            // Init succeeds, and -1 when Init fails.
            int ret = -1;
            lock (_lockRenderer)
            {
                if (_renderer != null)
                {
                    ret = 1;
                    return ret;
                }

                // First callback: the renderer reports its scroll position and maximum. It is
                // marshalled with BeginInvoke because the scrollbar may only be touched on the UI
                // thread.
                _renderer = new ConsoleRenderer((currentPos, maxPos) =>//notifyPosChanged当前位置，maxpos最大位置
                {
                    this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        // Nothing to scroll, meaning a maximum of 0 or a position and maximum both
                        // of 1, so the scrollbar is hidden.
                        if (maxPos == 0 || (currentPos == 1 && maxPos == 1))
                        {
                            CmptScrollbar.Visibility = Visibility.Collapsed;
                        }
                        else
                        {
                            CmptScrollbar.Visibility = Visibility.Visible;
                            // Setting Value raises ValueChanged, which scrolls the renderer again,
                            // so differences of 1 or less are ignored; for example, a Value of 100
                            // with currentPos 101 leaves the scrollbar unchanged.
                            if (Math.Abs(CmptScrollbar.Maximum - maxPos) > 1)
                            {
                                CmptScrollbar.Minimum = 0;
                                CmptScrollbar.Maximum = maxPos;
                            }
                            if (Math.Abs(CmptScrollbar.Value - currentPos) > 1)//滑轮位置
                            {
                                CmptScrollbar.Value = currentPos;
                            }

                            // The first time the scrollbar has something to show, the debounced
                            // resize path runs once so the renderer recomputes its size and
                            // redraws.
                            if (_rendererFirstScroll)
                            {
                                //更新窗口，以确保内容立即被刷新到窗口缓冲区并呈现出来
                                CmptSizeChanged(null, null);
                                _rendererFirstScroll = false;
                            }
                        }
                    }));
                }, (mouseCopyData, mouseCopyDataLen) => //复制内容
                {
                    // Second callback: copied text. The length counts UTF-16 code units, so twice
                    // that many bytes are read (5 characters become 10 bytes). The text is then
                    // re-encoded as UTF-8 and sent to the session as input.
                    var buf = new byte[mouseCopyDataLen * 2];
                    Marshal.Copy(mouseCopyData, buf, 0, (int)mouseCopyDataLen * 2);
                    var str = Encoding.Unicode.GetString(buf);

                    var b = Encoding.UTF8.GetBytes(str);
                    // A UTF-8 result of 10240 bytes or more is not sent; only its size is logged.
                    if (b.Length < 10240)          // SendInput不支持过大的内容
                    {
                        var ssh = _dataContext?.BackgroundTask as CommandPromptTask;
                        ssh?.SendInput(b);
                    }
                    else
                    {
                        CLogger.LOG_ERR(ModuleName, $"Can not copy ssh data, size is {b.Length}");
                    }
                }, (logLevel, msg) => // 记录渲染器的LOG日志
                {
                    // Third callback: renderer log lines go to debug or info level, and a null
                    // message is logged as an empty string.
                    if (logLevel == LOG_LEVEL.DEBUG)
                        CLogger.LOG_DEBUG(ModuleName, msg ?? "");
                    else
                        CLogger.LOG_INFO(ModuleName, msg ?? "");
                });
                // The preferred font is used when it is installed, otherwise the fallback font;
                // both lookups are logged.
                var desiredFont = "Cascadia Mono";
                var fontExists = StringOperation.FontExists(desiredFont);

                var random = "Consolas";
                var randomFontExist = StringOperation.FontExists(random);

                CLogger.LOG_DEBUG("*****", "font {0}:{1}", fontExists, randomFontExist);

                // The renderer draws straight into the hosted window's handle instead of showing
                // its own console window.
                var param = new InitParam //初始化参数
                {
                    ShowConsole = false, //控制台是否显示
                    DrawTargetWindow = (IntPtr)CmptWndHost.Handle,//目的窗口
                    CodePage = 65001, //utf8编码,为了能在shell的prop.profile/.bashrc设置中文环境
                    FontFamily = fontExists ? desiredFont : random,               //字体
                    FontSize = 9,//字体大小
                    MaxBufferLine = 1024,//最大显示字符为1024
                    Margin = 8, //显示窗口的边距
                };

                // Any result other than RET_SUCC is logged with its numeric value and the method
                // falls through to return -1.
                var ret2 = _renderer.Init(param);
                if (ret2 == RESULT.RET_SUCC)
                {
                    ret = 0;
                    return ret;
                }

                CLogger.LOG_ERR(ModuleName, $"[SRCRC] failed to init console renderer, {(int)ret2}");
            }

            return ret;
        }

        /// <summary>
        /// Returns 0 when no renderer has been created yet.
        /// </summary>
        private short ConsoleRenderGetDisplayWidth()
        {
            short w = 0;

            lock (_lockRenderer)
            {
                //这里不太可能为空
                if (_renderer != null) w = (short)_renderer.GetDisplayWidth();
            }

            return w;
        }

        private short ConsoleRenderGetDisplayHeight()
        {
            short h = 0;
            lock (_lockRenderer)
            {
                //这里不太可能为空
                if (_renderer != null)
                {
                    // Heights outside 1..999 are replaced by 30; for example, 0 or 1200 both give
                    // 30. Without a renderer the result stays 0.
                    var ch = (short)_renderer.GetDisplayHeight();
                    if (ch <= 0 || ch > 999)
                        ch = 30;
                    h = ch;
                }
            }

            return h;
        }

        /// <summary>
        /// The exit check runs before the write and under the same lock, so IsExiting is already
        /// set when this output is rendered.
        /// </summary>
        private void ConsoleRenderWrite(byte[] data, int len)
        {
            lock (_lockRenderer)
            {
                if (CheckExiting(data, len))
                {
                    IsExiting = true;
                }
                if (_renderer != null)
                    _renderer.Write(data, len);
            }
        }

        /// <summary>
        /// 判断exit、logout等命令执行后将退出会话
        /// Mac:      “exit<换行符>”
        /// Windows:  包含“cmd.exe”字符
        /// 不同的OS有不同的提示（如长连接超时），在这里捕获到确认退出的时候，再主动关闭。
        /// </summary>
        /// <param name="data"></param>
        /// <param name="len"></param>
        private bool CheckExiting(byte[] data, int len)
        {
            // Output chunks shorter than 3 bytes never count as an exit. For a Mac device, the hex
            // form of the chunk must equal the constant exactly, so the echoed exit line must
            // arrive as a chunk on its own.
            bool ret = false;

            if (len >= 3)
            {
                var ssh = _dataContext;
                if (ssh?.SessionData != null)
                {
                    if (ssh.SessionData.BaseSetting.SrsDevType == Iris.DEV_TYPE.DEV_TYPE_MAC)
                    {
                        //过滤输入命令后收到的字符
                        if (StringOperation.ToHexString(data).Equals("657869740D0A", StringComparison.OrdinalIgnoreCase))
                        {
                            ret = true;
                        }
                    }
                    else if (ssh.SessionData.BaseSetting.SrsDevType == Iris.DEV_TYPE.DEV_TYPE_WINDOWS)
                    {
                        // For a Windows device the chunk is decoded as UTF-8 and CSI sequences
                        // (ESC followed by '[') are removed. The title-setting sequence starts
                        // with ESC ']' and survives this step, which is why the cmd branch then
                        // looks for ESC at the start and BEL at the end; for example, ESC[0m
                        // followed by the title sequence reduces to the title sequence alone.
                        // ExtraCmd values other than 0 and 2 never match.
                        var dataStr = Encoding.UTF8.GetString(data, 0, len);
                        //详细的logout过程如下:>>[0m>>[m]0;C:\Windows\sysnative\cmd.exe

                        //去掉转义指令（如改变颜色、改变terminal title的OSC等），仅保留单纯的文字
                        dataStr = StringOperation.ReplacePattern(dataStr, @"\x1B\[[0-?]*[ -/]*[@-~]", "");

                        //文献1：https://en.wikipedia.org/wiki/ANSI_escape_code

                        var logoutExtraCmd = ssh.SessionData.BaseSetting.ExtraCmd;
                        // Substring(1, Length - 2) drops the leading ESC and the trailing BEL, and
                        // the text left must equal the title body exactly.
                        if (logoutExtraCmd == 0) //cmd
                        {
                            //自定义的退出命令
                            //定值掩码：ESC ] 0 ; C_S_cmd BEL
                            //事干猫：\x1B]0;C:\Windows\sysnative\cmd.exe\x07
                            if (dataStr.Length > 2 && dataStr[0] == 0x1B && dataStr[dataStr.Length - 1] == 0x07)
                            {
                                //[1:dataStr.Length-1]==>去掉前后
                                if (dataStr.Substring(1, dataStr.Length - 2) == "]0;C:\\Windows\\sysnative\\cmd.exe")
                                {
                                    ret = true;
                                }
                            }
                        }
                        else if (logoutExtraCmd == 2) //powershell
                        {
                            //退出指令是exit，此处匹配的内容是CSI m（==“重置字符格式”）
                            //定值掩码：ESC [ m
                            //事干猫：\x1B[m
                            if (StringOperation.ToHexString(data).Equals("1B5B6D", StringComparison.OrdinalIgnoreCase))
                                ret = true;
                        }
                    }
                }
            }

            // The PowerShell branch compares the raw chunk, not the stripped text, so the chunk
            // must consist of exactly those three bytes.
            return ret;
        }

        /// <summary>
        /// 当控件大小发送变化
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CmptSizeChanged(object sender, EventArgs e)
        {
            // Debounce: any pending timer is disposed and a new one-shot timer is started for 100
            // ms. Three size events 30 ms apart produce one resize, 100 ms after the last event.
            // The scroll callback also calls this with null arguments.
            _cmptSizeChangeLock.WaitOne();
            if (_cmptSizeChangeTimer != null)
            {
                _cmptSizeChangeTimer.Dispose();
                _cmptSizeChangeTimer = null;
            }

            _cmptSizeChangeTimer = new System.Threading.Timer(_ =>
            {
                // The callback clears its own field under the mutex before doing any work, so a
                // size change arriving after this point starts a fresh timer.
                _cmptSizeChangeLock.WaitOne();
                _cmptSizeChangeTimer.Dispose();
                _cmptSizeChangeTimer = null;
                _cmptSizeChangeLock.ReleaseMutex();

                // The resize is skipped when the renderer does not exist yet or when the session
                // is a CommandPromptTask that has not logged in; because the timer field is
                // already cleared, the next size change tries again.
                lock (_lockRenderer)
                {
                    //渲染器没有初始化完成
                    if (_renderer == null)
                        return;

                    var ssh = _dataContext?.BackgroundTask as CommandPromptTask;
                    if (ssh != null && !ssh.HasLoggedIn)
                    {
                        return;
                    }

                    // The renderer fits itself to the window, and the resulting display size is
                    // then sent as a resize, cast to short, but only when the task is a
                    // CommonSessionTask whose control is an SSHSessionCtrl.
                    _renderer.UpdateSize();

                    var (w, h) = _renderer.GetDisplaySize();

                    var task = _dataContext?.BackgroundTask as CommonSessionTask;
                    if (task != null)
                    {
                        if (task.SessionControl is SSHSessionCtrl control)
                            control.SendResize((short)w, (short)h);
                    }
                }
            }, null, 100, Timeout.Infinite);
            _cmptSizeChangeLock.ReleaseMutex();
        }

        #region WndProc相关

        /// <summary>
        /// Pre-filter for messages of the hosted window. The listed keyboard and mouse messages go
        /// to the same WndProc that is hooked on the page window, and its handled flag decides
        /// whether the hosted window still sees them. All other messages return false and are
        /// processed normally.
        /// </summary>
        private bool CmptPreWndProc(ref Message m)
        {
            switch (m.Msg)
            {
                case Win32.WM_KEYDOWN:
                case Win32.WM_KEYUP:        // 否则会输入2个
                case Win32.WM_CHAR:
                case Win32.WM_SYSKEYDOWN:
                case Win32.WM_SYSKEYUP:     // 如果SYSKEYUP被吞掉了，那么ALT+ENTER不触发全屏
                case Win32.WM_MOUSEMOVE:
                case Win32.WM_LBUTTONDOWN:
                case Win32.WM_LBUTTONUP:
                case Win32.WM_LBUTTONDBLCLK:
                case Win32.WM_RBUTTONDOWN:
                case Win32.WM_MOUSEWHEEL:
                {
                    var handled = false;
                    // The hwnd argument is not read by WndProc, so IntPtr.Zero is passed.
                    this.WndProc(IntPtr.Zero, m.Msg, m.WParam, m.LParam, ref handled);
                    return handled;
                }
            }

            return false;
        }

        /// <summary>
        /// Always returns IntPtr.Zero; whether the message is consumed is reported only through
        /// handled. Key-ups, left-button presses and releases, mouse moves and wheel messages are
        /// never marked handled.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msgId, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msgId)
            {
                // Character code 0x16 is not sent as text. Instead the clipboard is sent as
                // keystrokes through the SSH session control, and the message is marked handled
                // even when there is no such control.
                case Win32.WM_CHAR:
                {
                    // 处理ENTER、tab或者其他CHAR消息
                    if ((int)wParam == 0x16)
                    {
                        var sshTask = _dataContext?.BackgroundTask as CommonSessionTask;
                        if (sshTask?.SessionControl is SSHSessionCtrl control)
                            control.SendClipboardAsKeystroke();
                        handled = true;
                        break;
                    }

                    var ascii = (char)(int)wParam;
                    // A character outside the BMP arrives as two halves; the high half is held
                    // until the low half comes so the pair is encoded as one character.
                    if (char.IsHighSurrogate(ascii))
                    {
                        _pendingHighSurrogate = ascii;
                        handled = true;
                        break;
                    }
                    // A low surrogate with no pending high half is sent alone. Any other character
                    // clears a pending high half without sending it. For example, U+1F600 arrives
                    // as D83D and then DE00, and is sent once as 4 UTF-8 bytes.
                    var chars = char.IsLowSurrogate(ascii) && _pendingHighSurrogate != '\0'
                        ? new[] { _pendingHighSurrogate, ascii }
                        : new[] { ascii };
                    _pendingHighSurrogate = '\0';
                    var byChar = System.Text.Encoding.UTF8.GetBytes(chars);
                    var ssh = _dataContext?.BackgroundTask as CommandPromptTask;
                    ssh?.SendInput(byChar); //直接传出ascii，目的端会按照shell的设置来解析（默认是utf-8）
                    handled = true;
                    break;
                }
                case Win32.WM_SYSKEYDOWN:
                case Win32.WM_KEYDOWN:
                {
                    // n counts the bytes written. The longest sequence below is 6 bytes (the
                    // Ctrl+arrow forms), which fits in the 10-byte buffer. Keys not listed leave n
                    // at 0 and the message is not marked handled.
                    var byData = new byte[10];
                    int n = 0;

                    // https://docs.microsoft.com/en-us/windows/win32/api/winuser/ns-winuser-keyboard_event?redirectedfrom=MSDN
                    switch ((uint)(int)wParam)
                    {
                        // BACKSPACE
                        case 0x8:
                        {
                            // Backspace sends the byte 0x7F, not the key code 0x8.
                            byData[n++] = (byte)0x7F;
                            break;
                        }
                        // TAB
                        case 0x9:
                        // ENTER
                        case 0xD:
                        {
                            // 通过GetAsciiCode来处理不同键盘布局
                            HandleSingleChar((int)wParam, (int)lParam, ref byData, ref n);
                            break;
                        }
                        // Left Arrow
                        case 0x25:
                        {
                            // Each arrow key sends ESC followed by a plain two-byte form or, when
                            // either Ctrl key is down, a five-byte form with a modifier parameter
                            // inserted. Both forms end in the same final byte, which tells the
                            // four arrows apart.
                            byData[n++] = 0x1b;
                            if ((Keyboard.GetKeyStates(Key.LeftCtrl) & KeyStates.Down) != 0 ||
                                (Keyboard.GetKeyStates(Key.RightCtrl) & KeyStates.Down) != 0)
                            {
                                // Ctrl + <-
                                byData[n++] = 0x5B;
                                byData[n++] = 0x31;
                                byData[n++] = 0x3B;
                                byData[n++] = 0x35;
                                byData[n++] = 0x44;
                            }
                            else
                            {
                                byData[n++] = 0x5B;
                                byData[n++] = 0x44;
                            }


                            break;
                        }
                        // Right Arrow
                        case 0x27:
                        {
                            // Same scheme as the left arrow, with final byte 0x43.
                            byData[n++] = 0x1b;
                            if ((Keyboard.GetKeyStates(Key.LeftCtrl) & KeyStates.Down) != 0 ||
                                (Keyboard.GetKeyStates(Key.RightCtrl) & KeyStates.Down) != 0)
                            {
                                // Ctrl + ->
                                byData[n++] = 0x5B;
                                byData[n++] = 0x31;
                                byData[n++] = 0x3B;
                                byData[n++] = 0x35;
                                byData[n++] = 0x43;
                            }
                            else
                            {
                                byData[n++] = 0x5B;
                                byData[n++] = 0x43;
                            }


                            break;
                        }
                        // Up Arrow
                        case 0x26:
                        {
                            // Same scheme as the left arrow, with final byte 0x41.
                            byData[n++] = 0x1b;
                            if ((Keyboard.GetKeyStates(Key.LeftCtrl) & KeyStates.Down) != 0 ||
                                (Keyboard.GetKeyStates(Key.RightCtrl) & KeyStates.Down) != 0)
                            {
                                // Ctrl + ^
                                byData[n++] = 0x5B;
                                byData[n++] = 0x31;
                                byData[n++] = 0x3B;
                                byData[n++] = 0x35;
                                byData[n++] = 0x41;
                            }
                            else
                            {
                                byData[n++] = 0x5B;
                                byData[n++] = 0x41;
                            }


                            break;
                        }
                        // Down Arrow
                        case 0x28:
                        {
                            // Same scheme as the left arrow, with final byte 0x42.
                            byData[n++] = 0x1b;
                            if ((Keyboard.GetKeyStates(Key.LeftCtrl) & KeyStates.Down) != 0 ||
                                (Keyboard.GetKeyStates(Key.RightCtrl) & KeyStates.Down) != 0)
                            {
                                // Ctrl + v
                                byData[n++] = 0x5B;
                                byData[n++] = 0x31;
                                byData[n++] = 0x3B;
                                byData[n++] = 0x35;
                                byData[n++] = 0x42;
                            }
                            else
                            {
                                byData[n++] = 0x5B;
                                byData[n++] = 0x42;
                            }
                            break;
                        }
                        // Home
                        case 0x24:
                        {
                            // Home and End send three bytes each and differ only in the final
                            // byte.
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x48;
                            break;
                        }
                        // end
                        case 0x23:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x46;
                            break;
                        }
                        // PageUp
                        case 0x21:
                        {
                            // PageUp, PageDown, Delete and Insert send four bytes ending in 0x7e
                            // and differ only in the third byte.
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x35;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // PageDown
                        case 0x22:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x36;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // delete
                        case 0x2E:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x33;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // insert
                        case 0x2D:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x32;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F1
                        case 0x70:
                        {
                            // F1 to F4 use a three-byte form with second byte 0x4f; F5 to F12
                            // below use a five-byte form ending in 0x7e.
                            byData[n++] = 0x1b;
                            byData[n++] = 0x4f;
                            byData[n++] = 0x50;
                            break;
                        }
                        // F2
                        case 0x71:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x4f;
                            byData[n++] = 0x51;
                            break;
                        }
                        // F3
                        case 0x72:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x4f;
                            byData[n++] = 0x52;
                            break;
                        }
                        // F4
                        case 0x73:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x4f;
                            byData[n++] = 0x53;
                            break;
                        }
                        // F5
                        case 0x74:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x31;
                            byData[n++] = 0x35;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F6
                        case 0x75:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x31;
                            byData[n++] = 0x37;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F7
                        case 0x76:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x31;
                            byData[n++] = 0x38;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F8
                        case 0x77:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x31;
                            byData[n++] = 0x39;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F9
                        case 0x78:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x32;
                            byData[n++] = 0x30;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F10
                        case 0x79:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x32;
                            byData[n++] = 0x31;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F11
                        case 0x7a:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x32;
                            byData[n++] = 0x33;
                            byData[n++] = 0x7e;
                            break;
                        }
                        // F12
                        case 0x7b:
                        {
                            byData[n++] = 0x1b;
                            byData[n++] = 0x5b;
                            byData[n++] = 0x32;
                            byData[n++] = 0x34;
                            byData[n++] = 0x7e;
                            break;
                        }
                    }


                    // The buffer is trimmed to n bytes before sending. The message is marked
                    // handled as soon as any bytes are produced, even when the task is not a
                    // CommandPromptTask and nothing is sent.
                    if (n > 0)
                    {
                        CLogger.DEBUG_KBD(ModuleName, "WM_KEYDOWN, data[0]:0x{0:X8}, len:{1}", byData[0], n);

                        handled = true;
                        var ssh = _dataContext?.BackgroundTask as CommandPromptTask;
                        if (ssh != null)
                        {
                            Array.Resize(ref byData, n);
                            ssh?.SendInput(byData);
                        }
                    }
                    else
                    {
                        CLogger.DEBUG_KBD(ModuleName, "WM_KEYDOWN, null data");
                    }
                    break;
                }
                case Win32.WM_SYSKEYUP:
                case Win32.WM_KEYUP:
                {
                    // Key-ups are only logged and left unhandled.
                    CLogger.DEBUG_KBD(ModuleName, "WM_KEYUP, vk code:0x{0:X8}", (uint)(int)wParam);
                    break;
                }
                case Win32.WM_MOUSEMOVE:
                {
                    //鼠标移动时，先判断全局鼠标左键是否在按，否则当鼠标在窗口内按下左键，然后移出知道窗口外释放鼠标的时候，强制更新窗口内容
                    var x = (short)(lParam.ToInt32() & 0xffff);
                    // The low and high words of lParam give client coordinates; casting to short
                    // keeps positions left of or above the window negative.
                    var y = (short)((lParam.ToInt32() >> 16) & 0xffff);

                    // A drag is forwarded only while the system reports the left button down (bit
                    // 0x8000 of GetKeyState) and this window saw the press; a move to an unchanged
                    // position is skipped.
                    if ((Win32.GetKeyState(Win32.VK_LBUTTON) & 0x8000) != 0 && _cmptMouseLeftBtnDown)
                    {
                        if (_cmptMouseLastX != x || _cmptMouseLastY != y)
                        {
                            lock (_lockRenderer)
                            {
                                if (_renderer != null)
                                    _renderer.MouseCtrl(MOUSE_BUTTON.LEFT, true, (uint)x, (uint)y);
                            }

                            _cmptMouseLastX = x;
                            _cmptMouseLastY = y;
                        }
                    }

                    break;
                }
                // Starts a selection in the renderer and records the position and button state
                // used by the drag handling; not marked handled, so the hosted window still
                // receives the press.
                case Win32.WM_LBUTTONDOWN:
                {
                    var x = (short)(lParam.ToInt32() & 0xffff);
                    var y = (short)((lParam.ToInt32() >> 16) & 0xffff);

                    lock (_lockRenderer)
                    {
                        if (_renderer != null)
                            _renderer.MouseCtrl(MOUSE_BUTTON.LEFT, true, (uint)x, (uint)y);
                    }

                    _cmptMouseLastX = x;
                    _cmptMouseLastY = y;
                    _cmptMouseLeftBtnDown = true;

                    break;
                }
                // Ends the selection and clears the drag flag, which stops any further move
                // forwarding.
                case Win32.WM_LBUTTONUP:
                {
                    var x = (short)(lParam.ToInt32() & 0xffff);
                    var y = (short)((lParam.ToInt32() >> 16) & 0xffff);

                    lock (_lockRenderer)
                    {
                        if (_renderer != null)
                            _renderer.MouseCtrl(MOUSE_BUTTON.LEFT, false, (uint)x, (uint)y);
                    }

                    _cmptMouseLeftBtnDown = false;
                    break;
                }
                // Right-button presses are passed to the renderer and consumed.
                case Win32.WM_RBUTTONDOWN:
                {
                    var x = (short)(lParam.ToInt32() & 0xffff);
                    var y = (short)((lParam.ToInt32() >> 16) & 0xffff);

                    lock (_lockRenderer)
                    {
                        if (_renderer != null)
                            _renderer.MouseCtrl(MOUSE_BUTTON.RIGHT, true, (uint)x, (uint)y);
                    }

                    handled = true;
                    break;
                }
                // A double click asks the renderer to auto-select at that point and is consumed.
                case Win32.WM_LBUTTONDBLCLK: //鼠标双击
                {
                    var x = (short)(lParam.ToInt32() & 0xffff);
                    var y = (short)((lParam.ToInt32() >> 16) & 0xffff);

                    lock (_lockRenderer)
                    {
                        if (_renderer != null)
                            _renderer.MouseCtrl(MOUSE_BUTTON.AUTO_SELECT, true, (uint)x, (uint)y);
                    }

                    handled = true;

                    break;
                }
                case Win32.WM_MOUSEWHEEL://鼠标滚动
                {
                    // The wheel delta is the signed high word of wParam. One notch scrolls by half
                    // the display height, and a positive delta moves toward the top. With a height
                    // of 30 and a Value of 100, wheel-up gives 85, clamped to Minimum and Maximum.
                    var z = (short)((wParam.ToInt64() >> 16) & 0xffff);
                    var half = 0;

                    lock (_lockRenderer)//锁定渲染，防止其他线程操作
                    {
                        if (_renderer != null)
                            half = (int)_renderer.GetDisplayHeight();
                    }

                    half /= 2;

                    if (z > 0)
                        half *= -1;

                    var min = CmptScrollbar.Minimum;
                    var max = CmptScrollbar.Maximum;

                    var value = CmptScrollbar.Value;
                    value += half;

                    if (value < min)
                        value = min;
                    else if (value > max)
                        value = max;

                    // The scrollbar and renderer are updated only when the new value differs from
                    // the current one by more than 0.1.
                    if (!value.BeEqualTo(CmptScrollbar.Value, 0.1))
                    {
                        CmptScrollbar.Value = value;
                        // The renderer scroll runs on a new thread, so the UI thread does not wait
                        // on _renderer's lock.
                        var t = new Thread(() =>
                        {
                            lock (_lockRenderer)
                            {
                                if (_renderer != null)
                                {
                                    var newV = (ushort)value;
                                    uint ret = 0;
                                    _renderer.Scroll(newV, ref ret);
                                }
                            }
                        });

                        t.Start();
                    }
                    break;
                }
                default:
                {
                    break;
                }
            }

            return IntPtr.Zero;
        }

        /// <summary>
        /// Translates the key into its character for the current keyboard layout. The scan code
        /// comes from bits 16 to 23 of lParam, and the full 256-byte key state comes from
        /// GetKeyboardState. ToAscii writes the result at the start of byChar, and len is always
        /// advanced by one.
        /// </summary>
        private void HandleSingleChar(int wParam, int lParam, ref byte[] byChar, ref int len)
        {
            var ch = wParam;

            var scanCode = (lParam >> 16) & 0x00ff;

            // GetKeyBoardSate第一个参数需要是大小为256的byte数组
            var keyState = new byte[256];

            // 获取系统键盘状态
            Win32.GetKeyboardState(keyState); //获得按键的状态
            Win32.ToAscii(ch, scanCode, keyState, byChar, 0);

            len++;
        }

        private void CmptScrollbarValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
        {
            // The scrollbar value is truncated to ushort (120.7 becomes 120), and the renderer is
            // scrolled on a new thread under the renderer lock.
            var value = (ushort)CmptScrollbar.Value;

            var t = new Thread(() =>
            {
                lock (_lockRenderer)
                {
                    if (_renderer != null)
                    {
                        uint ret = 0;
                        _renderer.Scroll(value, ref ret);
                    }
                }
            });

            t.Start();
        }

        #endregion WndProc相关

        /// <summary>
        /// Installed as the data context's InvalidateVisualHandler. The redraw is queued on the
        /// dispatcher and delayed by 100 ms with an await, so the UI thread is not blocked while
        /// waiting.
        /// </summary>
        private void RefreshUI()
        {
            Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await Task.Delay(100);
                ContentGrid.InvalidateVisual();
            }));
        }

        /// <summary>
        /// 切换按钮的UI状态
        /// </summary>
        /// <param name="allowInput"></param>
        private void SwitchUIMode(bool allowInput)
        {
            // Passes the flag to the view model, then refreshes the menu icons in both cases;
            // nothing happens without a data context.
            if (_dataContext == null)
                return;

            if (allowInput)
            {
                _dataContext.SwitchUIMode4OffSession(true);
            }
            else
            {
                _dataContext.SwitchUIMode4OffSession(false);
            }

            _dataContext.InvalidateMenuIcons();
        }

        /// <summary>
        /// 顶部菜单项目鼠标进入事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void MenuItem_MouseEnter(object sender, MouseEventArgs args)
        {
            // When the pointer enters a different icon item than the one it last left, that
            // earlier item's background is reset.
            if (sender is ContentControl control)
            {
                //由于界面显示的是隐藏工具条，所以无法通过findElement的方式以及Listbox控件绑定ItemClick事件的方式
                //来找到具体的控件（他们都是ToolMenu项目）
                //因此采用的方法，设置ToolMenu首项目的Source为控件Control，由于控件和按钮一样有生命周期，因此
                //只能动态**而不能在ViewModel中绑定，因此当ContentControl指针进入和离开的时候，将控件的指针
                //赋给ToolMenu项目的Source属性，通过当前控件的Tag拿到ToolMenu中工具条项目的command，来执行
                //相关命令。
                if (control.Template.FindName("iconItem", control) is Controls.IconItem icon && _lastThroughIconicToolbarItem != null && !ReferenceEquals(_lastThroughIconicToolbarItem, icon))
                {
                    _lastThroughIconicToolbarItem.ResetBackground();
                }
            }
        }

        /// <summary>
        /// Records the icon item just left and attaches it to each IconMenuItem whose IconCtrl is
        /// still empty and whose Title equals the item's tooltip text, so later commands can reach
        /// the live control.
        /// </summary>
        private void MenuItem_MouseLeave(object sender, MouseEventArgs args)
        {
            if (sender is ContentControl control)
            {
                if (control.Template.FindName("iconItem", control) is Controls.IconItem icon)
                {
                    _lastThroughIconicToolbarItem = icon;

                    foreach (var toolMenu in _dataContext.ToolMenu)
                    {
                        if (toolMenu.IconCtrl == null)
                        {
                            if (toolMenu is IconMenuItem && toolMenu.Title == _lastThroughIconicToolbarItem.ToolTip.ToString())
                            {
                                toolMenu.IconCtrl = _lastThroughIconicToolbarItem;
                            }
                        }
                    }
                }
            }
        }

        //隐藏工具栏
        private void ToolbarHide_Click(object sender, RoutedEventArgs args)
        {
            // The hide button takes the same path as a hide request from the view model.
            HideToolbar();
        }

        //窗口最小化、全屏切换
        private void ToolbarFullScreenMinimize_Click(object sender, RoutedEventArgs args)
        {
            // Sends the "windowminimized" command to the view model, if one is attached.
            _dataContext?.CommandAction.Execute("windowminimized");
        }

        public void ShowToolbar()
        {
            // Restores the top row to 40 units, which makes the toolbar visible.
            rowTopPane.Height = new GridLength(40);
        }

        public void HideToolbar()
        {
            // Collapses the top row at once, then queues "RestoreRootGrid" followed by
            // "HideToolbar" on the dispatcher in that order; nothing is queued when there is no
            // data context.
            rowTopPane.Height = new GridLength(0);
            Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                if (_dataContext != null)
                {
                    _dataContext.CommandAction.Execute("RestoreRootGrid");
                    _dataContext.CommandAction.Execute("HideToolbar");
                }
            }));
        }
        #endregion 实现类
    }
}
