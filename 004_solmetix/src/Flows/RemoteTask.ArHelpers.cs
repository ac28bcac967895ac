/*
 * Helpers for a remote session's AR features. Each async method sends a command string through
 * Proxy.sendCommand with a new TabRemote, then reads its JSON result to update the given TabInfo.
 * SendBodyChange copies body view, selection and face data. AddArObject registers an object and
 * adds a list item on the UI thread, and AttachObj later looks up that item's window by object and
 * window id. UpdateArMenuItems switches the flashlight and pause toolbar items from an event
 * parameter, and EnsureResultOk turns a JSON error code into a message box and a pass or fail
 * result.
 */
using common;
using common.IPC;
using Newtonsoft.Json;
using AlbeNix;
using System;
using System.Net.NetworkInformation;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Communication;
using solmetix.Controls;
using solmetix.DragDrop;
using static solmetix.Iris.SOSAR;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IRemoteControl, IPCListener,
        ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr,
        IRemoteUsbSocketListener, ICameraSourceListener
    {

        private async Task SendBodyChange(string cmd, TabInfo info)
        {
            var tabVM = new TabRemote();
            
            // If the command fails, info is left unchanged.
            if (!await Proxy.sendCommand(cmd, tabVM, false)) return;

            var ttab = JsonConvert.DeserializeObject<TabRemote>(tabVM.result);
            if (ttab == null) return;

            info.BodyView = ttab.BodyView;
            info.selRect = ttab.selRect;
            info.regType = ttab.regType;
            info.FaceList = ttab.FaceList;
            info.hintMask = ttab.hintMask;
            // Face becomes the first face whose IsValid is true, or null if there is none.
            var validFace = ttab.FaceList.Find(it => it.IsValid);
            info.Face = validFace;
            // Clears the status text, then raises "N_BodyView" so bindings refresh after all
            // fields are set.
            info.TextStatus = "";
            info.OnTabPropertyChanged("N_BodyView");
        }
        private async Task<bool> AddArObject(TabInfo info, SOSARObject obj, bool attach)
        {
            // Example: viewid 3, id 7 and type 2 give "re_addarobject 3 7 2", with " true"
            // appended when attaching.
            var addObjectCmd = $"re_addarobject {info.viewid} {obj.id} {obj.type}";
            if (attach) addObjectCmd += " true";
            var tabVM = new TabRemote();
            // On failure, nothing is added to the list and false is returned.
            if (!await Proxy.sendCommand(addObjectCmd, tabVM, false)) return false;

            var item = new Controls.SOSARList.ArObjectItem(obj.type, null)
            {
                Id = obj.id,
                IsAttached = attach,
                Windows = AttachableObjHelper.GetWindows(obj.type)
            };

            // ArObjectCtrlList is changed on the UI thread, because this method may resume on a
            // worker thread after the await.
            Application.Current.Dispatcher.Invoke(() => { info.ArObjectCtrlList.Add(item); });

            return true;
        }
        private async Task<BaseAttachableWnd> AttachObj(string cmd, TabInfo info)
        {
            var tabVM = new TabRemote();
            if (!await Proxy.sendCommand(cmd, tabVM, false)) return null;
            var obj = JsonConvert.DeserializeObject<SOSARObject>(tabVM.result);
            if (obj == null) return null;
            // The item must match both the object id and the window id. The method returns null if
            // the send fails, the result is null, or no item or window matches.
            var ctrl = info.ArObjectCtrlList.Find(it => it.Id == obj.id &&
                                             it.Windows?.Find(win=>win.WindowId == obj.windowId) != null);
            return ctrl?.Windows?.Find(win => win.WindowId == obj.windowId);
        }
        private static void UpdateArMenuItems(TabRemote tabVM, ArEvent arEvent, uint param)
        {
            if (arEvent == ArEvent.AR_EVENT_FLASHLIGHT)
            {
                // A param of 1 means the light is on, so the on icon shows and the title offers to
                // turn it off. Any other value gives the reverse.
                tabVM.SosArFlashlightMenuItem.IconUri = param == 1 ? "icon_toolbar_ar_flashlight_on" : "icon_toolbar_ar_flashlight_off";
                tabVM.SosArFlashlightMenuItem.Title = param == 1 ? Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_OFF : Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_ON;
            }
            if (arEvent == ArEvent.AR_EVENT_PAUSE_CAPTURE)
            {
                // A param of 1 shows the pause icon with the start-display title. Any other value
                // shows the play icon with the pause-display title.
                tabVM.SosArPauseDisplayMenuItem.IconUri = param == 1 ? "icon_toolbar_ar_pause" : "icon_toolbar_ar_play";
                tabVM.SosArPauseDisplayMenuItem.Title = param == 1 ? Resources.IDS_TOOLBAR_BTN_START_DISPLAY : Resources.IDS_TOOLBAR_BTN_PAUSE_DISPLAY;
            }
        }
        private bool EnsureResultOk(string processName, string result)
        {
            try
            {
                // While the remote is locked, every result counts as failed and is not parsed.
                if (RemoteInfo.isLocked)
                {
                    return false;
                }

                var res = JsonConvert.DeserializeObject<ResponseErrorCode>(result);
                // A null response or a missing errCode counts as success, as does "success".
                if (res?.errCode == null || res.errCode == "success")
                {
                    return true;
                }
                else if (res.errCode == ErrorCode.errProcessLimit)
                {
                    // An empty processName uses the generic title text. Otherwise the name is
                    // formatted into the message.
                    mViewModel.ShowModalMessageBox("", string.IsNullOrEmpty(processName) ? Resources.IDS_MSG_PROCESS_OVER_TITLE : string.Format(Resources.IDS_MSG_PROCESS_OVER, processName), ModalMsgBoxType.Common);
                    return false;
                }
                else if (res.errCode == ErrorCode.errLicenseLimit)
                {
                    mViewModel.ShowModalMessageBox("", Resources.IDS_MSG_SOSLICMSG_OVER, ModalMsgBoxType.Common);
                    return false;
                }
                else if (res.errCode == ErrorCode.errServiceLimit)
                {
                    mViewModel.ShowModalMessageBox("", Resources.IDS_MSG_DEAL_OVER, ModalMsgBoxType.Common);
                    return false;
                }
                else
                    ShowErrorMessage(res.errCode);

                return false;
            }
            catch (Exception)
            {
                // Any exception, such as a result that is not valid JSON, is treated as success.
                return true;
            }
        }    

    }
}
