/*
 * Hosts a WebView2 browser page for a TabWebView model, together with an IdentifyWnd that is shown
 * from the constructor and holds a reference back to this page. On first load the page registers
 * refresh, tab-close and tool-switch callbacks on the model and starts InitializeAsync. That
 * method loads the application's Url into the browser or, on failure, passes it to Process.Start
 * and writes a registry flag. Numeric tool switches reach OnRecvMsg and become window.changeTab
 * script calls. Each closing path (empty Url, init failure, a "close" web message, tab close) ends
 * with CloseIdentifyWindow followed by the "WebviewClose" command.
 */
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;
using static System.Net.WebRequestMethods;
using solmetix.definitions;
using solmetix.Flows;
using System.Reflection.Emit;
using System.Net;

namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageWebview.xaml
    /// </summary>
    public partial class PageWebView : UserControl, ILogSource
    {
        /// <summary>
        /// Message numbers compared in OnRecvMsg; only BACKGROUNDACTION_SWITCH is acted on.
        /// </summary>
        enum WM_WEBVIEW {
            WM_SYSTRAY_NOTIFY = 1536,
            WM_UI_LIST_UPDATE_ITEM = 1537,
            WM_UI_ACTION_NOTIFY = 1538,
            WM_THREAD_OPERATION = 1539,
            WM_SESSION_NOTIFY = 1540,
            WM_SESSION_MENUBAR_NOTIFY = 1541,
            WM_SESSION_SHIELD_HOT_KEY = 1542,
            WM_SHARESCREEN_NOTIFY = 1543,
            WM_SHARESCREEN_AGENT_UPDATE = 1544,
            WM_FILETRANSFER_NOTIFY = 1545,
            WM_FTC_STATUS_UPDATE = 1546,
            WM_DDL_NOTIFY = 1547,
            WM_CLIENT_IPC_NOTIFY = 1548,
            WM_TMM_SWITCH_CLOSEUI = 1549,
            WM_HOT_AREA_NOTIFY = 1550,
            WM_SHOW_FEED_BACK = 1551,
            WM_SHOW_SEND_DEBUG_LOG = 1552,
            WM_FILEPROGRESS_CLOSE_WND = 1553,
            WM_RDP_SESSION_DISCONNECTED = 1554,
            WM_SHOW_NEW_SUPPORT_SESSION_DLG = 1555,
            WM_USERIDLE_UPDATE = 1556,
            WM_FORCE_CLOSE_DIALOG_WITH_IGNORE_RETURN = 1557,
            WM_FORCE_REFRESH_SERVICE_DESK_DIALOGS = 1558,
            WM_SERVICE_DESK_SUPPORT_SESSION_UPDATE = 1559,
            BACKGROUNDACTION_SWITCH = 1560,
        };

        /// <summary>
        /// Values carried in wParam of BACKGROUNDACTION_SWITCH; FUNC_MAX has no case, so it and any
        /// other value are ignored.
        /// </summary>
        enum FUNCTION
        {
            FUNC_TASK_MANAGER = 0,
            FUNC_SERVICE_MANAGER = 1,
            FUNC_REGISTRY_EDITOR = 2,
            FUNC_DEVICE_MANAGER = 3,
            FUNC_MAX = 4
        };

        public string ModuleName { get { return nameof(TabWebView); } }
        private TabWebView _dataContext;
        private IdentifyWnd _identifyWindow = null;
        /// <summary>
        /// Keeps InitializeAsync to a single run even though OnLoaded stays subscribed and fires on
        /// every load.
        /// </summary>
        private bool _webViewInitStarted = false;

        public PageWebView()
        {
            InitializeComponent();
            Loaded += new RoutedEventHandler(OnLoaded);
            // The window is created and shown with the page and given a reference to it;
            // CloseIdentifyWindow is where it is released.
            _identifyWindow = new IdentifyWnd();
            _identifyWindow.WebviewControl = this;
            _identifyWindow.Show();
        }

        public void OnRecvMsg(int msg, IntPtr wParam, IntPtr lParam)
        {
            if (msg == (int)WM_WEBVIEW.BACKGROUNDACTION_SWITCH)
            {
                // wParam is narrowed to int before the enum cast; for example, wParam 2 selects
                // 'registry_editor'. The script tasks are not awaited.
                switch ((FUNCTION)(int)wParam)
                {
                    case FUNCTION.FUNC_TASK_MANAGER:
                        webView.ExecuteScriptAsync("window.changeTab('task_manager');");
                        break;
                    case FUNCTION.FUNC_SERVICE_MANAGER:
                        webView.ExecuteScriptAsync("window.changeTab('service_manager');");
                        break;
                    case FUNCTION.FUNC_REGISTRY_EDITOR:
                        webView.ExecuteScriptAsync("window.changeTab('registry_editor');");
                        break;
                    case FUNCTION.FUNC_DEVICE_MANAGER:
                        webView.ExecuteScriptAsync("window.changeTab('device_manager');");
                        break;

                }
            }
        }

        private async Task InitializeAsync()
        {
            App app = System.Windows.Application.Current as App;
            // With no Url there is nothing to load, so the page closes at once through the same
            // path as a failure.
            if (string.IsNullOrEmpty(app.Url))
            {
                CloseWaitTimer(null);
                return;
            }
            string url = app.Url;

            // if webview is already installed
            try
            {
                string appPath = definitions.Consts.WEBVIEW_CACHE_PATH;
                // The second argument is the user data folder, keeping browser cache and profile
                // under the configured path; a null first argument uses the installed runtime.
                var environment = await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(null, appPath);

                await webView.EnsureCoreWebView2Async(environment);
                // Handlers that use CoreWebView2 are attached only after EnsureCoreWebView2Async,
                // because that property is null until the core exists.
                webView.WebMessageReceived += new EventHandler<CoreWebView2WebMessageReceivedEventArgs>(UpdateAddressBar);
                webView.CoreWebView2.ServerCertificateErrorDetected += WebView_ServerCertificateErrorDetected;
                webView.Source = new Uri(url);
                webView.CoreWebView2.NewWindowRequested += WebViewNewWindowRequest;
            }
            catch(Exception ex)
            {
                CLogger.LOG_ERR(ModuleName, "ebView2 init failed, fallback to system browser:0x{0:X8},{1}", ex.HResult, ex.Message);
                // On failure the URL is handed to Process.Start, and EnableSRWebview is written as
                // 0 under the current user's key before the page closes.
                Process.Start(url);

                var usrReg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, definitions.Consts.REG_KEY_PATH);
                usrReg.SetDWordValue("EnableSRWebview", 0);
                CloseWaitTimer(null);
            }
        }

        /// <summary>
        /// Not unsubscribed, so the model lookup and callback assignments repeat on each load and
        /// replace the earlier handlers.
        /// </summary>
        void OnLoaded(object sender, RoutedEventArgs args)
        {
            TabWebView tabWebViewData = this.DataContext as TabWebView;
            if (tabWebViewData != null)
            {
                _dataContext = tabWebViewData as TabWebView;
            }

            if (_dataContext != null)
            {
                if (_dataContext.BackgroundTask is IDataBindingNotification)
                {
                    IDataBindingNotification notification = _dataContext.BackgroundTask as IDataBindingNotification;
                    notification.OnPageLoaded(_dataContext);
                }

                _dataContext.InvalidateVisualHandler = RefreshUI;
                _dataContext.OnTabClose = OnTabClosed;
                _dataContext.OnSwitchSystemTool = OnSwitchSystemTool;
            }
            // Starts browser setup once, without awaiting; failures are handled inside InitializeAsync.
            if (!_webViewInitStarted)
            {
                _webViewInitStarted = true;
                InitializeAsync();
            }

        }

        void OnSwitchSystemTool(int tab)
        {
            // Sends a tool index through the same handling as a received BACKGROUNDACTION_SWITCH
            // message.
            OnRecvMsg((int)WM_WEBVIEW.BACKGROUNDACTION_SWITCH, (IntPtr)tab, IntPtr.Zero);
        }

        public async Task<bool> OnTabClosed()
        {
            // The delayed close is started first and not awaited, so the page shuts one second
            // later even if the closeWebview script below never completes; the returned true does
            // not depend on the script.
            Task.Run(async () =>
            {
                // destroy the window
                await Task.Delay(1000);
                CloseWaitTimer(null);
            });

            await webView.ExecuteScriptAsync("window.closeWebview();");
            return true;
        }

        private void CloseWaitTimer(object sender)
        {
            // Invoke moves the work onto the UI thread, which is needed because OnTabClosed calls
            // this from a thread-pool task.
            Application.Current.Dispatcher.Invoke(() =>
            {
                CloseIdentifyWindow();
                if(_dataContext != null)
                {
                    _dataContext.CommandAction.Execute("WebviewClose");
                }
            });
        }

        private void WebView_ServerCertificateErrorDetected(object sender, CoreWebView2ServerCertificateErrorDetectedEventArgs e)
        {
        }

        private void WebViewNewWindowRequest(object sender, CoreWebView2NewWindowRequestedEventArgs e)
        {
            // Marking the request handled stops WebView2 from opening its own popup window for it.
            e.Handled = true;
        }

        private void UpdateAddressBar(object sender, CoreWebView2WebMessageReceivedEventArgs args)
        {
            // Each web message is read as a JSON string; only {"action":"close"} has an effect,
            // and {"action":"open"}, for example, is ignored.
            var o = System.Text.Json.Nodes.JsonNode.Parse(args.TryGetWebMessageAsString());

            if(o["action"] != null)
            {
                if (o["action"].GetValue<string>() == "close")
                {
                    CloseIdentifyWindow();
                    _dataContext.CommandAction.Execute("WebviewClose");
                }
            }
        }

        private void RefreshUI()
        {
            // The invalidation runs on the UI thread 100 ms after the request rather than
            // immediately.
            Dispatcher.BeginInvoke(new Func<Task>(async () => {
                await Task.Delay(100);
                ContentGrid.InvalidateVisual();
            }));
        }

        private void CloseIdentifyWindow()
        {
            if (_identifyWindow != null)
            {
                // The back-reference is cleared before closing and the field is nulled afterward,
                // so repeat calls from the several close paths do nothing.
                _identifyWindow.WebviewControl = null;
                _identifyWindow.Close();
                _identifyWindow = null;
            }
        }
    }
}
