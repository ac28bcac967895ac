/*
 * Drives a web-view session. The constructor fixes the session type, and overrides of the base
 * session task handle tab titles and icons, window size, relayed data, UI responses, commands and
 * tab closing. When BaseSetting.ExtraCmd equals the Windows-task command ID, tabs get a
 * task-progress title and the RunTask icon. Otherwise they get the base title and, on page load,
 * the SystemTool icon.
 */
using System;
using System.Windows;
using System.Timers;
using System.Windows.Interop;
using System.Web;
using System.Text.Json;
using System.Text.Json.Nodes;

using solmetix.Communication;
using solmetix.Iris;
using solmetix.definitions;
using solmetix.Sessions;
using solmetix.Log;
using solmetix.ViewModel;
using solmetix.Utilities;

namespace solmetix.Flows
{
    public class WebViewTask : CommonSessionTask, ILogSource
    {
        public WebViewTask(App app = null) : base(app: app)
        {
            SessionType = SessionTypeDefs.WebView;
        }

        public override string ModuleName => "Web view task";

        /// <summary>
        /// Only the first web-view tab found is updated, and only in task mode; otherwise nothing
        /// changes here.
        /// </summary>
        protected override void OnSessionConnectInfoReceived()
        {
            TabWebView twv = null;
            if (Tabs.FindFirst(out twv))
            {
                if (_sessionDataModel.BaseSetting.ExtraCmd == (uint)RDSESSION_EXTRA_CMD_ID.RDVDC_SESSION_WINDOWS_TASK)
                {
                    UpdateTabTitle(twv);
                    SetTabIcon(twv.UIKey, TabIconId.RunTask, true);
                }
            }
        }

        /// <summary>
        /// In task mode the title is "&lt;server&gt; - &lt;progress text&gt; (&lt;task name&gt;)",
        /// using the app's display name when ServerName is empty. The first tooltip line is set to
        /// the same text and the other extra-info lines are cleared.
        /// </summary>
        protected override string GetTabName(ITabBase tabBase)
        {
            string str = string.Empty;
            if (_sessionDataModel.BaseSetting.ExtraCmd == (uint)RDSESSION_EXTRA_CMD_ID.RDVDC_SESSION_WINDOWS_TASK)
            {
                var serverName = string.IsNullOrEmpty(_sessionDataModel.BaseSetting.ServerName) ? CurrentApp.DisplayName : _sessionDataModel.BaseSetting.ServerName;
                str = $"{serverName} - {Properties.Resources.IDS_TASK_PROGRESS} ({_sessionDataModel.BaseSetting.TaskName})";
                tabBase.TabTipsExtraInfo1_1 = str;
                tabBase.TabTipsExtraInfo1_2 = "";
                tabBase.TabTipsExtraInfo1_3 = "";
                tabBase.TabTipsExtraInfo2 = "";
            }
            else
            {
                str = base.GetTabName(tabBase);
            }

            return str;
        }

        public override void OnPageLoaded(ITabBase tabBase)
        {
            _sessionDataModel.SessionState = SESSION_STATE.STATE_IN_SESSION;
            // base.OnPageLoaded must be called first
            base.OnPageLoaded(tabBase);

            UpdateTabTitle(tabBase);
            if (_sessionDataModel.BaseSetting.ExtraCmd == (uint)RDSESSION_EXTRA_CMD_ID.RDVDC_SESSION_WINDOWS_TASK)
            {
                SetTabIcon(tabBase.UIKey, TabIconId.RunTask, true);
            }
            else
            {
                SetTabIcon(tabBase.UIKey, TabIconId.SystemTool, true);
            }
            // Hiding the loading view is queued to the UI thread with a delay argument of 1000
            // rather than done at once.
            AsyncHelper.RunInUIThread(() =>
            {
                HideLoadingView();
            }, 1000, System.Windows.Threading.DispatcherPriority.Normal);
        }

        public override void OnOverlayBound(ITabBase tabBase)
        {
            base.OnOverlayBound(tabBase);

            Win32.W32Point point = new Win32.W32Point();
            Win32.GetCursorPos(ref point);  // NOTE, this property is not for high-dpi-machine
            Win32.GetMonitorRectFromPointer(point.X, point.Y);

            int wDvc = 800;
            int hDvc = 600;

            // The window request is a fixed 800×600 rectangle at (30, 30) with a last argument of
            // 1, independent of the cursor position and monitor queried just before.
            RequestWindowDimension(tabBase.UIKey, new Rect(30, 30, wDvc, hDvc), 1);
        }

        protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
        {
            base.OnReceiveRaw(tag, data, bytesReceived, socketId);

            // immediate relay (from controller to target)
            if (tag == UIReqTag.Relay)
            {
                // Uses bytesReceived, so only the received bytes are passed on.
                HandleRelay(data, bytesReceived);
            }
        }

        protected override void OnUIUpdated(TabInfo info, JsonNode jNode)
        {
            base.OnUIUpdated(info, jNode);
            // Stays -1 when the JSON has no "Response" node, which falls to the default branch and
            // does nothing.
            int resCode = -1;
            // This check runs after the base call, so the base handler has already received info
            // even when it is null.
            if (info == null)
                throw new ArgumentNullException("Tab info is null");
            if (jNode["Response"] != null)
                resCode = jNode["Response"].GetValue<int>();
            switch (resCode)
            {
                case (int)WebViewReqMsgId.SWITCH_SYSTEM_TOOL:
                    // GetValue<int> throws if "Data" is not an integer value. The value is read
                    // before the dispatcher call, so the queued action uses it as captured here.
                    int taskTab = jNode["Data"].GetValue<int>();
                    // BeginInvoke queues the work and returns at once, so each TabWebView is
                    // switched later on the UI thread, not before this method returns.
                    Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        Tabs.IterateTabAndDo<TabWebView>((TabWebView twv) =>
                        {
                            twv.OnSwitchSystemTool(taskTab);
                        });
                    }));
                    break;
                default:
                    break;
            }
        }

        protected override void ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
        {
            base.ExecuteCommandAction(cmd, info, jNode);

            // "WebviewClose" closes the UI of the tab that sent the command; other commands get
            // only the base handling.
            switch (cmd)
            {
                case "WebviewClose":
                    RequestUIClose(info.ViewModel.UIKey);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Always returns true; close commands are carried out here as a side effect rather than
        /// being refused.
        /// </summary>
        protected override bool GetPermission(ITabBase tabVM, string cmd)
        {
            bool permission = true;

            switch (cmd)
            {
                case "closetab":
                case "CloseWindow":
                    if (tabVM is TabWebView) // task tab
                    {
                        TabWebView tWebView = (TabWebView)tabVM;
                        // IsClosing is set before closing, so a repeated close command for the
                        // same tab does nothing. The tab's own OnTabClose callback is used when
                        // set; otherwise the UI is closed by key.
                        if (!tWebView.IsClosing)
                        {
                            tWebView.IsClosing = true;
                            if (tWebView.OnTabClose != null)
                                tWebView.OnTabClose();
                            else
                            {
                                RequestUIClose(tabVM?.UIKey);
                            }
                        }
                    }
                    else
                    {
                        // Tabs that are not web views, and a null tabVM (which fails the type
                        // test), are closed directly by key.
                        RequestUIClose(tabVM?.UIKey);
                    }
                    break;
            }

            return permission;
        }
    }
}
