/*
 * Handles clipboard-clean requests, Print Screen hotkey routing, window dimension saving and,
 * mainly, USB device redirection for a remote session. Device state arrives as JSON on a socket
 * and is rebuilt into two observable collections: LocalDevices for devices not attached and
 * RemoteDevices for attached ones. The same two instances are handed to every TabRemote, so the
 * tabs show whatever this code changes. Attach and detach requests go both to that socket and to
 * the session control, and timers bound the waits, debounce hotkeys and re-queries, and space out
 * telemetry reports. Collection and UI updates are posted to the WPF dispatcher, so they run after
 * the caller returns, in the order they were posted.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using common;
using common.IPC;
using solmetix.Communication;
using common.Utilities;
using solmetix.Iris;
using solmetix.Log;
using solmetix.RemoteUsb;
using solmetix.Sessions;
using solmetix.ViewModel;
using AlbeNix;
using static solmetix.Iris.IRISCommand;
using solmetix.DragDrop;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// Command code in a socket message that carries a new device list and rule set; handled in
        /// OnRecvV3RemoteUsbCommand.
        /// </summary>
        private const int REMOTEUSB_CMD_NEW_RULE = -256;

        /// <summary>
        /// Checks, in order: the overall clipboard permission, the local-to-remote permission, and
        /// the two user preferences; any failed check logs and returns without cleaning.
        /// </summary>
        protected override void OnSyncCleanClipboard()
        {
            if (false == _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)SRC_AGGREGATE_SESSION_PERMISSION.COPY_CLIPBOARD))
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Clipboard l2r not support", _sessionDataModel.DumpLogPrefix);
                return;
            }
            else if (false == _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)SRC_AGGREGATE_SESSION_PERMISSION.COPY_CLIPBOARD_L2R))
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Clipboard l2r not support", _sessionDataModel.DumpLogPrefix);
                return;
            }

            if (false
                == _sessionDataModel.Preference.EnableClibpardSync || false == _sessionDataModel.Preference.ClipboardSyncUpstream)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Clipboard l2r disabled", _sessionDataModel.DumpLogPrefix);
                return;
            }

            // If the newer clipboard channel is unsupported or its remote operation is not alive,
            // the clean runs from a zero-delay timer. Otherwise the request is only recorded in
            // _cleanClipboard and no timer is set.
            if (false == _sessionDataModel.IsSupportClipboard2() || false == _sessionCtrl.IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
            {
                this.SetTimer(TimerId.CleanClipboard, 0, CleanClipboard);
            }
            else
            {
                _cleanClipboard = true;
            }
        }

        /// <summary>
        /// Applies the Print Screen key to every open TabRemote. isLocal picks whether the key goes
        /// to this machine or the remote one, and isSysMenu picks the system-key variant.
        /// </summary>
        public void ProceedPrintScreen(bool isLocal, uint wParam, uint lParam, bool isSysMenu)
        {
            CLogger.LOG_INFO(ModuleName, "[HOTKEY] PrSc,w:0x{0:X8},l:0x{1:X8},sys:{2},local:{3}", wParam, lParam, isSysMenu ? 1 : 0, isLocal ? 1 : 0);
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                if (isLocal)
                {
                    if (isSysMenu)
                    {
                        tabVM.InputHandler.SysHotKeyToLocalMachine(wParam, lParam);
                    }
                    else
                    {
                        tabVM.InputHandler.SendHotKeyToLocalMachine(wParam, lParam);
                    }
                }
                else
                {
                    switch (_sessionDataModel.BaseSetting.SrsDevType)
                    {
                        // A Mac remote gets a fixed hotkey call that takes neither wParam, lParam
                        // nor isSysMenu into account.
                        case DEV_TYPE.DEV_TYPE_MAC:
                            tabVM.InputHandler.SendHotKeyToRemoteMachine4Mac();
                            break;
                        default:
                            if (isSysMenu)
                            {
                                tabVM.InputHandler.SysHotKeyToRemoteMachine4Windows(wParam, lParam);
                            }
                            else
                            {
                                tabVM.InputHandler.SendHotKeyToRemoteMachine4Windows(wParam, lParam);
                            }
                            break;

                    }
                }
            });
        }

        /// <summary>
        /// Saves the tab's window geometry to preferences. availRect is always an empty Rect, and
        /// zoomedRate stays at 100 for any tab that is not a TabRemote.
        /// </summary>
        public override void UpdateDimension(ITabBase tabBase, Rect rect, uint flags)
        {
            Rect availRect = new Rect();
            uint zoomedRate = 100;
            uint windowId = GetSessionWindowId(tabBase);
            if (tabBase is TabRemote tabRemote)
            {
                // A checked original-size menu item adds FIT_WINDOW to the flags passed in, before
                // they are stored.
                flags |= (uint)(tabRemote.OriginalOptionMenu.IsChecked ? WindowCtrl.WindowCtrlWindowType.FIT_WINDOW : 0);
                bool currentFullScreen = (flags & (uint)WindowCtrl.WindowCtrlWindowType.FIT_SCREEN) != 0;
                // The menu is given the opposite of the FIT_SCREEN state. For example, flags
                // containing FIT_SCREEN leave the tab in full screen, so
                // UpdateFullScreenMenu(false) is called.
                tabRemote.UpdateFullScreenMenu(!currentFullScreen);
                zoomedRate = (uint)tabRemote.CurrentZoomPercentage;
            }
            _sessionDataModel.Preference.UpdateDimension(windowId, availRect, rect, flags, zoomedRate, SessionType);
        }

        /// <summary>
        /// A null tab is tolerated: a null UI key goes to UICommandAction and the menu update is
        /// skipped.
        /// </summary>
        private void SetFullScreen(TabRemote tabRemote, bool fullScreen)
        {
            UICommandAction(tabRemote?.UIKey, fullScreen ? "RSRequestFullScreen" : "RSCancelFullScreen");
            tabRemote?.UpdateFullScreenMenu(!fullScreen);
        }

        #region Remote Usb

        /// <summary>
        /// Entry point for command messages from the device socket. Any message, even one that is
        /// not handled, first stops the RemoteUsb timer that RemoteUsbInitTimeout would otherwise
        /// fire.
        /// </summary>
        public void OnRecvV3RemoteUsbCommand(JsonNode jNode)
        {
            KillTimer(TimerId.RemoteUsb);
            CLogger.LOG_DEBUG(ModuleName, "v4 recv remoteusb cmd: " + jNode.ToJsonString(), new object[0]{});
            // A message without "cmd" maps to the null case and is ignored. Any number other than
            // the new-rule code is only logged.
            switch ((int?)(jNode["cmd"]?.GetValue<int>()))
            {
                case REMOTEUSB_CMD_NEW_RULE:
                    {
                        KillTimer(TimerId.RemoteUsb);
                        // The list rebuild is posted to the dispatcher, so the helper below can
                        // start before the collections are refreshed.
                        UpdateRemoteUsbLocalList(jNode, _sessionDataModel.Preference.AutoRedirectDevices);
                        // The auto-redirect helper is created and started only once. Later
                        // new-rule messages reuse it with the same preference list.
                        if (null == _usbAutoRedirectHelper)
                        {
                            _usbAutoRedirectHelper = new RemoteUsbAutoRedirectHelper(this, _sessionDataModel.Preference.AutoRedirectDevices);
                            _usbAutoRedirectHelper.Start();
                        }
                        Tabs.IterateTabAndDo<TabRemote>((tr) =>
                        {
                            // Each tab's refresh callback is posted to the UI thread, because this
                            // handler may run on the socket's thread.
                            Application.Current.Dispatcher.BeginInvoke(() => tr.OnRefreshRemoteUsb?.Invoke(), new object[0]{});
                        });
                        break;
                    }
                case null:
                    break;
                default:
                    {
                        CLogger.LOG_ERR(ModuleName, $"unkown cmd: {jNode["cmd"]?.GetValue<int>()}", new object[0]{});
                        break;
                    }
            }
        }

        public void OnRecvV3RemoteUsbDeviceData(FTCInfo info)
        {
            _sessionCtrl.SendRemoteUsbDeviceData(info);
        }

        /// <summary>
        /// The first message after the socket connects identifies this session by its server UUID
        /// under "serv_key".
        /// </summary>
        public void OnV3RemoteUsbConnected()
        {
            JsonNode root = new JsonObject();
            root["serv_key"] = _sessionDataModel.BaseSetting.SrsUUID;
            _v3RemoteUsbSocket.SendJsonData(root.ToJsonString());
        }

        public bool IsRemoteOpReady(REMOTEOP_TYPE type)
        {
            return _sessionCtrl.IsRemoteOpReady(type);
        }

        /// <summary>
        /// Starts the USB remote operation and polls its readiness every 100 ms. It then sends the
        /// request both to the socket and to the session control and returns the session control's
        /// result, or -397 if the operation never became ready.
        /// </summary>
        public async Task<int> SendRemoteUsbAttach(string hardwareId, bool detach = false)
        {
            _sessionCtrl.StartRemoteOP(REMOTEOP_TYPE.USB_OP);
            // wait OP ready
            int MAX_CONNECT_TIMEOUT = 10000;//10s
            int waitMS = 0;
            while (true)
            {
                // The loop ends once waitMS passes 10000. That happens after the delay that takes
                // it from 10000 to 10100, so a dead operation is polled 101 times, about 10.1 s.
                if (waitMS > MAX_CONNECT_TIMEOUT)
                {
                    break;
                }
                else if (IsRemoteOpReady(REMOTEOP_TYPE.USB_OP))
                {
                    break;
                }
                await Task.Delay(100);
                waitMS += 100;
            }

            if (waitMS > MAX_CONNECT_TIMEOUT)
            {
                CLogger.LOG_ERR(ModuleName, "detach devie fail deu to remote op start failed");
                return -397;
            }

            // A detach stores the id so that UpdateRemoteUsbLocalList can re-enable the UI once
            // the device shows up as local again. An attach instead arms the attach timeout, which
            // HandleAttachResponse or RemoteUsbAttachTimeout clears.
            if (detach)
            {
                _detachHardwareId = hardwareId;
            }
            else
            {
                SetRemoteUsbAttachTimer();
            }
            SendAttachToV3(hardwareId, detach);

            return await _sessionCtrl.AttachRemoteUsb(hardwareId, detach);
        }

        /// <summary>
        /// Tells the socket side about an attach or detach. The "cmd" strings are the same values
        /// HandleAttachResponse compares against "request".
        /// </summary>
        private void SendAttachToV3(string hardwareId, bool detach)
        {
            JsonNode root = new JsonObject();
            root["cmd"] = detach ? "usbDetach" : "usbAttach";
            root["name"] = _sessionDataModel.BaseSetting.ServerName;
            root["sessionLogId"] = _sessionCtrl.GetSessionLogId();
            root["hardwareId"] = hardwareId;
            _v3RemoteUsbSocket.SendJsonData(root.ToJsonString());
        }

        /// <summary>
        /// Asks the socket for the device list, limited to the USB classes the session's
        /// permissions allow. With no permissions on, "class" is sent as an empty array.
        /// </summary>
        public void QueryRemoteUsbList()
        {
            JsonNode root = new JsonObject();
            root["cmd"] = "query";

            JsonArray classArr = new JsonArray();
            if (_sessionCtrl.IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.REDIRECT_HID))
            {
                classArr.Add((int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_HUMAN_INTERFACE);
            }
            if (_sessionCtrl.IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.REDIRECT_PRINTER))
            {
                classArr.Add((int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_PRINTER);
            }
            if (_sessionCtrl.IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.REDIRECT_CARD_READER))
            {
                classArr.Add((int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_SMART_CARD);
            }

            var userAddedDevice = _sessionCtrl.IsAggregatePermissionOn(SRC_AGGREGATE_SESSION_PERMISSION.REDIRECT_USER_ADDED_DEVICE);
            // Sent as 1 or 0, not as a JSON boolean.
            root["enable_user_add_device"] = userAddedDevice ? 1 : 0;
            root["class"] = classArr;

            CLogger.LOG_DEBUG(ModuleName, "query remote usb list: " + root.ToJsonString(), new object[0]{});
            _v3RemoteUsbSocket.SendJsonData(root.ToJsonString());
        }

        public void SwitchAutoRedirect(string hardwareId, bool isAuto)
        {
           _sessionDataModel.Preference.SwitchAutoRedirect(hardwareId, isAuto);
        }

        /// <summary>
        /// Handles the result of an attach or detach. It marks USB ready, stops the attach timeout
        /// and hides both loading indicators before looking at the result, so the UI unblocks on
        /// both success and failure. Missing fields default to an empty id, an empty request and
        /// error 0.
        /// </summary>
        private void HandleAttachResponse(JsonNode jRoot)
        {
            SetRemoteUsbReady(true);
            ClearRemoteUsbAttachTimer();
            SetRemoteUsbLoading(Visibility.Collapsed, Visibility.Collapsed);
            string hardwareId = "";
            string request = "";
            int errorCode = 0;
            if (null != jRoot["hardwareID"])
            {
                hardwareId = jRoot["hardwareID"]!.GetValue<string>();
            }
            if (null != jRoot["request"])
            {
                request = jRoot["request"]!.GetValue<string>();
            }
            if (null != jRoot["errorCode"])
            {
                errorCode = jRoot["errorCode"]!.GetValue<int>();
            }
            // A negative errorCode means failure. For a failed attach, the device is moved back to
            // the local list and the socket is told it is detached, so both sides agree the device
            // is not attached.
            if (errorCode < 0)
            {
                CLogger.LOG_ERR(ModuleName, $"[RemoteUsb] Failed to attach/detach hardware {hardwareId} due to {errorCode}", new object[0]{});
                if (request == "usbAttach")
                {
                    RemoteUsbRedirectChange(hardwareId, true);
                    SendAttachToV3(hardwareId, true);
                }
                // Only the two "too many" error codes get their own messages; every other negative
                // code shows the generic failure text.
                switch ((USB_JSON_CMD_RESULT)errorCode)
                {
                    case USB_JSON_CMD_RESULT.ERROR_TOO_MANY_STUB:
                        ShowModalMessageBox(Properties.Resources.IDS_USB_REDIRECTOR_TTL, Properties.Resources.IDS_MSG_USB_TOO_MANY_DEVICES_STUB, ModalMsgBoxType.Common);
                        break;
                    case USB_JSON_CMD_RESULT.ERROR_TOO_MANY_VHCI:
                        ShowModalMessageBox(Properties.Resources.IDS_USB_REDIRECTOR_TTL, Properties.Resources.IDS_MSG_USB_TOO_MANY_DEVICES_VHCI, ModalMsgBoxType.Common);
                        break;
                    default:
                        ShowModalMessageBox(Properties.Resources.IDS_USB_REDIRECTOR_TTL, Properties.Resources.IDS_MSG_USB_ACTION_FAILED_DEFAULT, ModalMsgBoxType.Common);
                        break;
                }
            }
            else
            {
                CLogger.LOG_DEBUG(ModuleName, $"[RemoteUsb] USB attach/detach :[{hardwareId}]", new object[0]{});
                // Any request other than exactly "usbAttach", including a missing one, is treated
                // as a detach.
                var detach = request != "usbAttach";
                RemoteUsbRedirectChange(hardwareId, detach);

                if (detach)
                {
                    // remove temperary auto redirect for local detach request
                    SetDeviceAutoRedirect(hardwareId, false);
                }
                Tabs.IterateTabAndDo<TabRemote>((tr) =>
                {
                    tr.OnRefreshRemoteUsb?.Invoke();
                });
            }

            // The device is looked up in both lists, because the move queued above may not have
            // run yet. Its result code is queued for the telemetry report, and the 500 ms timer
            // restarts on each response.
            var target = LocalDevices.TryFinding(o => o.HardwareId == hardwareId, null) ?? RemoteDevices.TryFinding(o => o.HardwareId == hardwareId, null);
            if (null != target)
            {
                target.LastError = errorCode;
                _deviceForKibana.Enqueue(target);
                this.SetTimer(TimerId.SendKibana, 500, SendKibana);
            }
        }

        /// <summary>
        /// Receives the device-redirection status. An INVALID stored value marks the first report;
        /// after storing the new status, a first report that is not disabled-by-admin triggers a
        /// list query. Later reports query nothing.
        /// </summary>
        public void OnRemoteUsbStatusResponse(DEVICE_REDIRECTION status)
        {
            CLogger.LOG_INFO(ModuleName, $"current DEVICE_REDIRECTION status: {(uint)status}", new object[0]{});
            bool firstSet = false;
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.DeviceRedirectionStatus == DEVICE_REDIRECTION.INVALID)
            {
                // if invalid, means first time set. maybe other value(diable/enable)
                // if from disabled->enable, do the query
                firstSet = true;
            }

            _sessionDataModel.BaseSetting.ClientFlagsObj.DeviceRedirectionStatus = status;
            if (status == DEVICE_REDIRECTION.DISABLED_BY_ADMIN)
            {
                CLogger.LOG_INFO(ModuleName, "{0} Detach all redirected devices due to feature disabled. ({1})", _sessionDataModel.DumpLogPrefix, (uint)status);
                // An empty hardware id with detach set is used to detach every redirected device;
                // the returned task is not awaited.
                _sessionCtrl.AttachRemoteUsb("", true);
            }
            else
            {
                if (firstSet)
                {
                    QueryRemoteUsbList();
                }
            }
        }

        /// <summary>
        /// Killing and re-arming the timer debounces the hotkey: presses closer together than
        /// timespan restart the wait, so only the last one acts.
        /// </summary>
        public void SetRemoteUsbHotkeyTimer(int timespan = 500)
        {
            KillTimer(TimerId.HotkeyUsbChange);
            this.SetTimer(TimerId.HotkeyUsbChange, timespan, HandleRemoteUsbHotkey);
        }

        /// <summary>
        /// Toggles redirection. If any device is attached by this session, all such devices are
        /// detached and remembered in _attachHistory. Otherwise the remembered devices are
        /// re-attached and the history is emptied. Nothing happens while USB is not ready.
        /// </summary>
        private async void HandleRemoteUsbHotkey()
        {
            KillTimer(TimerId.HotkeyUsbChange);
            if (!_isRemoteUsbReady)
            {
                CLogger.LOG_DEBUG(ModuleName, "handle device redirect hotkey, but ignore due to not ready");
                return;
            }

            bool hasActive = false;
            var selfDevice = RemoteDevices.TryFinding(o => o.IsSelfAttach, null);
            if (null != selfDevice)
            {
                _attachHistory.Clear();
                // Iterates a ToList snapshot because each awaited request can let RemoteDevices
                // change in between. Requests go out one at a time, each possibly waiting up to
                // about 10 s.
                foreach (var item in RemoteDevices.ToList())
                {
                    if (item.IsSelfAttach)
                    {
                        hasActive = true;
                        _attachHistory.Add(item.HardwareId, true);
                        await SendRemoteUsbAttach(item.HardwareId, true);
                    }
                }
            }
            else
            {
                if (_attachHistory.Count > 0)
                {
                    foreach (var kv in _attachHistory)
                    {
                        hasActive = true;
                        await SendRemoteUsbAttach(kv.Key, false);
                    }
                }
                _attachHistory.Clear();
            }

            // After any request, a list query is scheduled 1 s later so that both collections
            // reflect the new state.
            if (hasActive)
            {
                SetDeviceChangeTimer();
            }
        }

        /// <summary>
        /// Fires when the initial device list did not arrive in time. It switches every tab from
        /// the loading image to the not-ready notice, using a blocking dispatcher Invoke.
        /// </summary>
        private void RemoteUsbInitTimeout()
        {
            CLogger.LOG_DEBUG(ModuleName, "TimerId.RemoteUsbInitTimeout is timeup");
            KillTimer(TimerId.RemoteUsb);
            Application.Current.Dispatcher.Invoke(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((vm) =>
                {
                    vm.ShowDRLoadingImg = Visibility.Collapsed;
                    vm.ShowRemoteUsbNotReady = Visibility.Visible;
                });
            });
        }

        /// <summary>
        /// Restarts the attach timeout, so only the most recent attach is timed.
        /// </summary>
        public void SetRemoteUsbAttachTimer(int timespan = TIMESPAN_REMOTEUSB_ATTACH_TIMEOUT)
        {
            ClearRemoteUsbAttachTimer();
            this.SetTimer(TimerId.RemoteUsbTimeout, timespan, RemoteUsbAttachTimeout);
        }

        public void ClearRemoteUsbAttachTimer()
        {
            KillTimer(TimerId.RemoteUsbTimeout);
        }

        /// <summary>
        /// The same UI unblocking as HandleAttachResponse, but without moving any device between
        /// lists.
        /// </summary>
        private void RemoteUsbAttachTimeout()
        {
            CLogger.LOG_DEBUG(ModuleName, "RemoteUsbAttach timeout");
            ClearRemoteUsbAttachTimer();
            SetRemoteUsbReady(true);
            SetRemoteUsbLoading(Visibility.Collapsed, Visibility.Collapsed);
        }

        /// <summary>
        /// Debounces list re-queries: each call pushes the query back by timespan, 1000 ms by
        /// default.
        /// </summary>
        public void SetDeviceChangeTimer(int timespan = 1000)
        {
            KillTimer(TimerId.RemoteUsbDeviceChange);
            this.SetTimer(TimerId.RemoteUsbDeviceChange, timespan, RemoteUsbDeviceChange);

        }

        private void RemoteUsbDeviceChange()
        {
            Application.Current.Dispatcher.BeginInvoke(()=>{
                KillTimer(TimerId.RemoteUsbDeviceChange);
                QueryRemoteUsbList();
            });
            
        }

        /// <summary>
        /// Both collections start as null. UpdateRemoteUsbLocalList or RemoteUsbDataBinding must
        /// create them before SetRemoteUsbReady, SetRemoteUsbStatus or RemoteUsbRedirectChange run,
        /// because those iterate or search them without a null check.
        /// </summary>
        public ObservableCollection<DeviceItem> LocalDevices { get; set; } = null!;
        public ObservableCollection<DeviceItem> RemoteDevices { get; set; } = null!;

        /// <summary>
        /// Rebuilds both collections from a device-list message on the UI thread. Existing
        /// collections are cleared in place rather than replaced, so the instances already bound to
        /// tabs keep receiving the updates.
        /// </summary>
        private void UpdateRemoteUsbLocalList(JsonNode jNode, List<string> autoDevices)
        {
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                string localSessionUUID = _sessionDataModel.BaseSetting.SrsUUID;
                string localSessionName = _sessionDataModel.BaseSetting.ServerName;

                if (LocalDevices == null)
                {
                    LocalDevices = new ObservableCollection<DeviceItem>();
                }
                else
                {
                    LocalDevices.Clear();
                }

                if (RemoteDevices == null)
                {
                    RemoteDevices = new ObservableCollection<DeviceItem>();
                }
                else
                {
                    RemoteDevices.Clear();
                }

                if (null != jNode["device_array"])
                {
                    foreach (var device in jNode["device_array"]!.AsArray())
                    {
                        // A device is listed when "support" is missing or true. product_name,
                        // manufacturer and hardware_id are required, while every numeric field
                        // defaults to 0 when absent.
                        if (null == device["support"] || device["support"]!.GetValue<bool>())
                        {
                            DeviceItem deviceItem = new DeviceItem();
                            deviceItem.Name = device["product_name"]!.GetValue<string>();
                            deviceItem.ProductId = device["product_id"]?.GetValue<int>() ?? 0;
                            deviceItem.Vendor = device["manufacturer"]!.GetValue<string>();
                            deviceItem.VendorId = device["vendor_id"]?.GetValue<int>() ?? 0;
                            deviceItem.HardwareId = device["hardware_id"]!.GetValue<string>();
                            deviceItem.Class = device["class"]?.GetValue<int>() ?? 0;
                            deviceItem.SubClass = device["subclass"]?.GetValue<int>() ?? 0;
                            deviceItem.Version = device["device_version"]?.GetValue<int>() ?? 0;
                            deviceItem.UsbVersion = device["usb_version"]?.GetValue<int>() ?? 0;
                            deviceItem.NumberOfConfiguration = device["num_configurations"]?.GetValue<int>() ?? 0;
                            deviceItem.NumberOfInterface = device["num_interfaces"]?.GetValue<int>() ?? 0;
                            deviceItem.Protocol = device["protocol"]?.GetValue<int>() ?? 0;
                            // New local items take the current ready state; IsAutoRedirect stays
                            // at its default for devices that are not attached.
                            deviceItem.IsEnabled = _isRemoteUsbReady;
                            SetDeviceIcon(ref deviceItem);
                            LocalDevices.Add(deviceItem);
                        }
                    }
                }
                // Each attached device is moved from LocalDevices to RemoteDevices, so
                // RemoteDevices holds devices attached by any session. Attached ids not found in
                // the local list, such as unsupported devices, are skipped.
                if (null != jNode["attached_list"])
                {
                    foreach (var device in jNode["attached_list"]!.AsArray())
                    {
                        string hardwareId = device["hardware_id"]!.GetValue<string>();
                        var tragetDevice = LocalDevices.TryFinding((o) => o.HardwareId == hardwareId);
                        if (null != tragetDevice)
                        {
                            string attachUUID = device["attachedUUID"]!.GetValue<string>();
                            string attachSessionName = device["sessionName"]?.GetValue<string>()!;
                            // Without a session name, the attaching session's UUID is shown
                            // instead.
                            if (string.IsNullOrEmpty(attachSessionName))
                            {
                                // compability
                                attachSessionName = attachUUID;
                            }
                            tragetDevice.IsAttach = true;
                            // A device counts as this session's own when the attaching UUID equals
                            // this session's SrsUUID. Only such devices can be enabled, and only
                            // while USB is ready.
                            tragetDevice.IsSelfAttach = localSessionUUID == attachUUID;
                            tragetDevice.SrsName = attachSessionName;
                            tragetDevice.IsAutoRedirect = autoDevices.IndexOf(tragetDevice.HardwareId) > -1;
                            tragetDevice.IsEnabled = _isRemoteUsbReady && tragetDevice.IsSelfAttach;
                            SetDeviceIcon(ref tragetDevice);
                            RemoteDevices.Add(tragetDevice);
                            LocalDevices.Remove(tragetDevice);
                        }
                    }
                }

                // A pending detach ends once its device appears in the local list: the stored id
                // is cleared and the UI re-enabled. If the device is still attached, the id is
                // kept for the next list.
                if (!string.IsNullOrEmpty(_detachHardwareId))
                {
                    var attachedItem = LocalDevices.TryFinding(o => o.HardwareId == _detachHardwareId);
                    if (null != attachedItem)
                    {
                        _detachHardwareId = "";
                        SetRemoteUsbReady(true);
                    }
                }

                // Only the local loading indicator is hidden; null leaves the remote one as it is.
                SetRemoteUsbLoading(Visibility.Collapsed, null);
                SetRemoteUsbStatus();
            });
        }

        /// <summary>
        /// Picks the icon by USB class, using the "_auto" variant when the device auto-redirects.
        /// Classes other than HID, printer and smart card get the generic "others" icon of the
        /// matching variant.
        /// </summary>
        public void SetDeviceIcon(ref DeviceItem item)
        {
            Dictionary<int, string> deviceIconMap = new Dictionary<int, string>()
            {
                {(int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_HUMAN_INTERFACE,"icon_24px_usb_classes_hid"},
                {(int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_PRINTER,"icon_24px_usb_classes_printer"},
                {(int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_SMART_CARD,"icon_24px_usb_classes_card_reader"}
            };
            Dictionary<int, string> deviceIconMapAuto = new Dictionary<int, string>()
            {
                {(int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_HUMAN_INTERFACE, "icon_24px_usb_classes_hid_auto"},
                {(int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_PRINTER,"icon_24px_usb_classes_printer_auto"},
                {(int)Devctrl.USBD_CLASS_CODE.USB_DEVICE_CLASS_SMART_CARD,"icon_24px_usb_classes_card_reader_auto"}
            };
            string key = "icon_24px_usb_classes_others";
            if (item.IsAutoRedirect)
            {
                key = deviceIconMapAuto.ContainsKey(item.Class) ? deviceIconMapAuto[item.Class] : "icon_24px_usb_classes_others_auto";
            }
            else
            {
                key = deviceIconMap.ContainsKey(item.Class) ? deviceIconMap[item.Class] : "icon_24px_usb_classes_others";
            }
            item.DeviceIcon = Application.Current.FindResource(key) as DrawingImage;
        }

        /// <summary>
        /// Moves one device between the collections on the UI thread. detach=true moves it from
        /// RemoteDevices to LocalDevices and clears IsAttach; false does the reverse. If the id is
        /// not found, the lists are unchanged but the empty-state flags are still refreshed.
        /// </summary>
        public void RemoteUsbRedirectChange(string hardwareId, bool detach)
        {
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                var remove = detach ? RemoteDevices : LocalDevices;
                var add = detach ? LocalDevices : RemoteDevices;
                var target = remove.TryFinding(o => o.HardwareId == hardwareId);
                if (null != target)
                {
                    target.IsAttach = !detach;
                    remove.Remove(target);
                    add.Add(target);
                }
                SetRemoteUsbStatus();
            });
        }

        /// <summary>
        /// Searches only RemoteDevices; a device not in that list is left unchanged.
        /// </summary>
        private void SetDeviceAutoRedirect(string hardwareId, bool auto)
        {
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                var target = RemoteDevices.TryFinding(o => o.HardwareId == hardwareId);
                if (null != target)
                {
                    target.IsAutoRedirect = auto;
                    SetDeviceIcon(ref target);
                }
            });
        }

        /// <summary>
        /// A null argument leaves that indicator unchanged. Because each value is checked for null
        /// first, the Hidden fallback is never used.
        /// </summary>
        public void SetRemoteUsbLoading(Visibility? localLoading, Visibility? remoteLoading)
        {
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                {
                    if (localLoading != null)
                    {
                        tabVM.ShowDRLoadingImg = localLoading.GetValueOrDefault(Visibility.Hidden);
                    }
                    if (remoteLoading != null)
                    {
                        tabVM.ShowDRRemoteLoadingImg = remoteLoading.GetValueOrDefault(Visibility.Hidden);
                    }
                });
            });
        }

        /// <summary>
        /// The flag changes at once, but the items are updated later on the UI thread. Local items
        /// follow ready, while remote items are enabled only if this session attached them, the
        /// same rule UpdateRemoteUsbLocalList applies.
        /// </summary>
        public void SetRemoteUsbReady(bool ready)
        {
            _isRemoteUsbReady = ready;
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                foreach (var item in LocalDevices)
                {
                    item.IsEnabled = ready;
                }
                foreach (var item in RemoteDevices)
                {
                    item.IsEnabled = item.IsSelfAttach && ready;
                }
            });
        }

        /// <summary>
        /// Creates the shared collections if needed and hands the same instances to the tab, so all
        /// tabs show one set of lists.
        /// </summary>
        private void RemoteUsbDataBinding(ITabBase tvm)
        {
            if (tvm is TabRemote vm)
            {
                if (null == LocalDevices)
                {
                    LocalDevices = new ObservableCollection<DeviceItem>();
                }
                if (null == RemoteDevices)
                {
                    RemoteDevices = new ObservableCollection<DeviceItem>();
                }
                vm.InitRemtoeUsbList(LocalDevices, RemoteDevices);
            }
        }

        /// <summary>
        /// Shows each list's empty-state notice when that list has no items.
        /// </summary>
        private void SetRemoteUsbStatus()
        {
            Application.Current.Dispatcher.BeginInvoke(() =>
            {
                Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                {
                    tabVM.ShowRemoteUsbNoDeviceLocal = LocalDevices.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
                    tabVM.ShowRemoteUsbRemoteEmpty = RemoteDevices.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
                });
            });
        }

        /// <summary>
        /// Sends one queued device report per timer tick and re-arms the timer while items remain.
        /// For example, three queued failures go out over about 1.5 s. If SessionControl is null,
        /// the dequeued item is dropped without being sent.
        /// </summary>
        private void SendKibana()
        {
            KillTimer(TimerId.SendKibana);
            if (_deviceForKibana.TryDequeue(out var kibanaItem))
            {
                SessionControl?.SendKibanaReportRemoteUsb((uint)kibanaItem.VendorId, (uint)kibanaItem.ProductId, ((uint)kibanaItem.Version)
                    , (uint)kibanaItem.UsbVersion, (uint)kibanaItem.Class, (uint)kibanaItem.SubClass, kibanaItem.Protocol
                    , kibanaItem.NumberOfInterface, kibanaItem.NumberOfConfiguration, kibanaItem.LastError);
            }

            if (_deviceForKibana.Count > 0)
            {
                this.SetTimer(TimerId.SendKibana, 500, SendKibana);
            }
        }

        #endregion
    }
}
