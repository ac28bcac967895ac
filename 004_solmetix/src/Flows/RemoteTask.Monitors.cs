/*
 * Handles the remote session's keyboard and mouse lock toggle, and the monitor menu and monitor
 * switching for remote tabs. SendLockInput asks the session controller to flip the remote lock;
 * when nothing is sent, SetLockInputMenuState redraws the lock menu from the stored setting.
 * DetermineMonitorMenu rebuilds every remote tab's monitor menu on the UI dispatcher from
 * MultiMonitorInformation, and DetermineRDPTMMMenu decides whether single-monitor entries are left
 * out. SwitchMonitor parses a menu action string, checks team and client support, then pauses the
 * menu and video dispatching before sending the request. ArrangeTMMUI fits the set of tab windows
 * to a display id, and InitVideoPlayer and InitVideoAfterVWinReady bind each tab's video window to
 * a player.
 */
using common.IPC;
using common.Utilities;
using Microsoft.Web.WebView2.Wpf;
using AlbeNix;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using solmetix.Common;
using solmetix.Communication;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Sessions.Info;
using solmetix.Utilities;
using solmetix.ViewModel;
using Size = System.Drawing.Size;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        #region LockInput

        /// <summary>
        /// Toggles the remote input lock. Without a session controller, without SRS settings, or
        /// for an unprivileged SOS session, nothing is sent and the lock menu is redrawn from the
        /// stored state.
        /// </summary>
        private void SendLockInput()
        {
            // Tracks whether a request went out; only then is the menu refresh left to whatever
            // follows the request.
            bool isSendingDone = false;

            if (_sessionCtrl != null)
            {
                // No SRS settings means the lock state is unknown, so the user gets an upgrade
                // message that names the lock action.
                if (_sessionDataModel.SRSSetting == null)
                {
                    string messageText = string.Format(StringSources.IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT, Resources.IDS_TOOLBAR_ACT_LOCK_KM);
                    ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_LOCK_KM, messageText);
                }
                else if (_sessionDataModel.BaseSetting.IsSos &&
                         _sessionDataModel.BaseSetting.IsSOSPrivileged == false)
                {
                    ShowModalMessageBox(Resources.IDS_MSG_LOCK_KB_MOUSE_AS_ADMIN_CAP, Resources.IDS_MSG_LOCK_KB_MOUSE_AS_ADMIN_TXT);
                }
                else
                {
                    // The request asks for the opposite of the stored state; an unknown (null)
                    // state counts as unlocked, so the request is to lock.
                    bool setLock = !(_sessionDataModel.SRSSetting.LockInput ?? false);
                    ERROR_RESULT rc = _sessionCtrl.SendLockInput(setLock);

                    // Set whether or not rc reports success; only the result code is logged.
                    isSendingDone = true;
                    CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} request srs to turn lock input ({setLock}) rc({(int)rc})");
                }
            }

            // Redrawing puts a clicked checkable entry back to the state that is really stored,
            // since no change was requested.
            if (!isSendingDone)
            {
                SetLockInputMenuState();
            }
        }

        /// <summary>
        /// Pushes the lock entry's enabled and checked state to every remote tab.
        /// </summary>
        private void SetLockInputMenuState()
        {
            // Enabled only when remote control is allowed, view-only mode is off and the lock
            // state is known; a missing SRSSetting also makes it unknown.
            bool enable = _sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled &&
                          !_sessionDataModel.IsViewOnlyModeOn() &&
                          _sessionDataModel.SRSSetting?.LockInput != null;

            // Checked only for a stored true; false and null both leave it unchecked.
            bool isChecked = _sessionDataModel.SRSSetting?.LockInput == true;
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                tabVM.SetLockInputMenu(enable, isChecked);
            });
        }
        #endregion LockInput

        #region Monitor

        /// <summary>
        /// Returns true when single-monitor entries must be hidden, which happens only for RDP
        /// pass-through sessions.
        /// </summary>
        private bool DetermineRDPTMMMenu()
        {
            bool skipSingleMonitor = false;
            if (_sessionDataModel.BaseSetting.IsRDPPassThroughType)
            {
                // Without RDP TMM support, the session's monitor layout decides: more than one
                // monitor and no cloud recording hides single entries.
                if (!_sessionDataModel.BaseSetting.ClientFlagsObj.SupportRDPTMM)
                {
                    if (_sessionDataModel.BaseSetting.MonitorLayout.Count > 1 && 
                        !_sessionDataModel.IsEnableCloudRecording)
                    {
                        skipSingleMonitor = true;
                    } else
                    {
                        skipSingleMonitor = false;
                    }
                }
                else if (_sessionDataModel.MultiMonitorInformation.Monitors.Count <= 1)
                {
                    // With TMM support, the live monitor list decides instead: one or no monitors
                    // keeps single entries, more hides them.
                    skipSingleMonitor = false;
                } else
                {
                    skipSingleMonitor = true;
                }
            }

            return skipSingleMonitor;
        }
        /// <summary>
        /// activeDisplayId 0xFFFFFFF0 acts as "not given": each monitor's own Active flag then
        /// picks the checked entry, otherwise the entry whose ID matches is checked.
        /// </summary>
        private void DetermineMonitorMenu(uint activeDisplayId = 0xFFFFFFF0u)
        {
            // With no tabs or no monitor information there is no menu to build, so nothing is
            // queued.
            if (Tabs.IsEmpty)
            {
                return;
            }

            if (_sessionDataModel.MultiMonitorInformation == null)
            {
                return;
            }

            // Computed once outside the loop, so every tab gets the same choice.
            bool skipSingleMonitor = DetermineRDPTMMMenu();

            foreach (ITabBase tabBase in Tabs.GetTabCollection<TabRemote>())
            {
                TabRemote tabRemote = tabBase as TabRemote;
                CLogger.LOG_DEBUG(ModuleName, $"monitor menu: {activeDisplayId}");
                // The rebuild runs on the UI dispatcher; BeginInvoke does not wait, so this method
                // returns before any menu is rebuilt.
                CurrentApp.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                {
                    tabRemote.MonitorMenu.Children.Clear();
                    // Monitor count is read again inside the dispatched work, so it reflects the
                    // information at the time the rebuild runs.
                    int count = _sessionDataModel.MultiMonitorInformation.Monitors.Count;
                    bool enabled = count > 0;

                    if (enabled)
                    {
                        tabRemote.SetMenuVisible(tabRemote.MonitorMenu, true);
                        tabRemote.SetMenuVisible(tabRemote.MonitorSpaceMenu, true);

                        tabRemote.MonitorMenu.IsEnabled = true;
                        tabRemote.MonitorSpaceMenu.IsEnabled = true;

                        // id counts only entries actually added, aggregate ones included, so it is
                        // the entry's index in Children and the basis for checkedId.
                        int id = 0;
                        int checkedId = -1;
                        string iconUri = "";
                        bool hasAllInOneWindow = false;
                        bool hasMultiMonitorsWindows = false;
                        // Reserved IDs become aggregate entries; every other ID becomes a
                        // single-monitor entry unless skipSingleMonitor is set.
                        foreach (MultiMonitorInfo.MonitorInfo monitorInfo in _sessionDataModel.MultiMonitorInformation.Monitors)
                        {
                            DrawIconAndText menu = null;
                            string multiMonitorType = monitorInfo.Name;
                            // isChecked decides the toolbar icon and checkedId; a single entry's
                            // own IsChecked starts from monitorInfo.Active.
                            bool isChecked = activeDisplayId != 0xFFFFFFF0u ?
                                monitorInfo.ID == activeDisplayId : monitorInfo.Active;
                            switch (monitorInfo.ID)
                            {
                                //all in one
                                case (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_CONFINED_TO_ONE_WINDOW:
                                    // The "all monitors in one window" entry; its action carries
                                    // the reserved ID, so SwitchMonitor receives that ID.
                                    menu = new(Resources.IDS_TOOLBAR_ALL_MONITORS + Resources.IDS_TOOLBAR_ALL_MONITORS_1_W)
                                    {
                                        ModelName = "MultiOneWindow",
                                        Parent = tabRemote.MonitorMenu,
                                        RadioGroup = "Monitors",
                                        IsCheckable = true,
                                        Action = $"{UIEvents.RSSwitchMonitors}_{monitorInfo.ID}",
                                        IsTextVisible = Visibility.Visible
                                    };
                                    if (isChecked)
                                    {
                                        iconUri = "icon_toolbar_switch_monitor_all_in_one";
                                    }

                                    hasAllInOneWindow = true;
                                    break;
                                // The "all monitors in separate windows" entry, built the same way
                                // with its own reserved ID.
                                case (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS:
                                    menu = new(Resources.IDS_TOOLBAR_ALL_MONITORS + Resources.IDS_TOOLBAR_ALL_MONITORS_M_W)
                                    {
                                        ModelName = "MultiMultiWindows",
                                        Parent = tabRemote.MonitorMenu,
                                        RadioGroup = "Monitors",
                                        IsCheckable = true,
                                        Action = $"{UIEvents.RSSwitchMonitors}_{monitorInfo.ID}",
                                        IsTextVisible = Visibility.Visible
                                    };
                                    if (isChecked)
                                    {
                                        iconUri = "icon_toolbar_switch_monitor_multi_windows";
                                    }
                                    hasMultiMonitorsWindows = true;
                                    break;
                                default:
                                    if (!skipSingleMonitor)
                                    {
                                        menu = new(multiMonitorType)
                                        {
                                            ModelName = $"Monitor - {id}",
                                            Parent = tabRemote.MonitorMenu,
                                            RadioGroup = "Monitors",
                                            IsCheckable = true,
                                            IsChecked = monitorInfo.Active,
                                            Action = $"{UIEvents.RSSwitchMonitors}_{monitorInfo.ID}",
                                            IsTextVisible = Visibility.Visible
                                        };
                                        if (isChecked)
                                        {
                                            // Icons exist for the first twelve positions: id 0
                                            // gives icon_toolbar_switch_monitor1, id 4 gives
                                            // icon_toolbar_switch_monitor5, and id 12 or higher
                                            // falls back to icon_toolbar_switch_monitor1.
                                            if (id >= 12)
                                            {
                                                iconUri = "icon_toolbar_switch_monitor1";
                                            }
                                            else
                                            {
                                                iconUri = $"icon_toolbar_switch_monitor{id + 1}";
                                            }
                                        }
                                    }
                                    break;
                            }

                            // No entry is made for a hidden single monitor, so id does not advance
                            // and the remaining entries keep matching indexes.
                            if (menu != null)
                            {
                                CLogger.LOG_DEBUG(ModuleName, $"monitor menu, id: {id}, type: {monitorInfo.ID}, active: {isChecked}");
                                tabRemote.MonitorMenu.Children.Add(menu);
                                if (isChecked)
                                {
                                    checkedId = id;
                                }
                                id++;
                            }
                        }  //end foreach

                        // fTMMShown controls whether the missing aggregate entries are appended
                        // below.
                        bool fTMMShown = true;
                        // An RDP session without TMM support that hides single monitors gets its
                        // menu replaced by two entries whose actions are the promo events instead
                        // of switch commands; nothing is checked.
                        if ((_sessionDataModel.IsRDPMode && 
                            !_sessionDataModel.BaseSetting.ClientFlagsObj.SupportRDPTMM) && skipSingleMonitor)
                        {                                                                  
                            tabRemote.MonitorMenu.Children.Clear();      
                            DrawIconAndText menuAIO = new (Resources.IDS_TOOLBAR_ALL_MONITORS + Resources.IDS_TOOLBAR_ALL_MONITORS_1_W)
                            {
                                ModelName = "MultiOneWindow",            
                                Parent = tabRemote.MonitorMenu,          
                                RadioGroup = "Monitors",                 
                                IsCheckable = true,                      
                                Action = $"{UIEvents.RSSwitchRDPTMMAIOPromo}",       
                                IsTextVisible = Visibility.Visible       
                            };                                                       
                            tabRemote.MonitorMenu.Children.Add(menuAIO);
                                                                         
                            DrawIconAndText menuMW = new (Resources.IDS_TOOLBAR_ALL_MONITORS + Resources.IDS_TOOLBAR_ALL_MONITORS_M_W)
                            {                                            
                                ModelName = "MultiMultiWindows",         
                                Parent = tabRemote.MonitorMenu,          
                                RadioGroup = "Monitors",                 
                                IsCheckable = true,                      
                                Action = $"{UIEvents.RSSwitchRDPTMMAIMPromo}",       
                                IsTextVisible = Visibility.Visible       
                            };                                                           
                            tabRemote.MonitorMenu.Children.Add(menuMW);  
                                
                            checkedId = -1;
                            fTMMShown = false;
                        }

                        // Linux remote devices never get the aggregate entries appended.
                        if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_LINUX)
                        {
                            fTMMShown = false;
                        }

                        // With more than one monitor, aggregate entries that the monitor list
                        // itself did not provide are appended with switch actions built from the
                        // reserved IDs.
                        if (_sessionDataModel.MultiMonitorInformation.Monitors.Count > 1 &&
                            fTMMShown)
                        {
                            if (!hasAllInOneWindow)
                            {
                                DrawIconAndText menuAIO = new(Resources.IDS_TOOLBAR_ALL_MONITORS + Resources.IDS_TOOLBAR_ALL_MONITORS_1_W)
                                {
                                    ModelName = "MultiOneWindow",
                                    Parent = tabRemote.MonitorMenu,
                                    RadioGroup = "Monitors",
                                    IsCheckable = true,
                                    Action = $"{UIEvents.RSSwitchMonitors}_{(uint)MultiMonitorInfo.Reserved.ALL_MONITOR_CONFINED_TO_ONE_WINDOW}",
                                    IsTextVisible = Visibility.Visible
                                };
                                tabRemote.MonitorMenu.Children.Add(menuAIO);
                            }

                            if (!hasMultiMonitorsWindows)
                            {
                                DrawIconAndText menuMW = new(Resources.IDS_TOOLBAR_ALL_MONITORS + Resources.IDS_TOOLBAR_ALL_MONITORS_M_W)
                                {
                                    ModelName = "MultiMultiWindows",
                                    Parent = tabRemote.MonitorMenu,
                                    RadioGroup = "Monitors",
                                    IsCheckable = true,
                                    Action = $"{UIEvents.RSSwitchMonitors}_{(uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS}",
                                    IsTextVisible = Visibility.Visible
                                };

                                // Only the first trial feature slot is consulted to mark the
                                // separate-windows entry as a trial.
                                if (_sessionDataModel.GetTrialFeatures()[0] == SessionDataModel.TrialType.ShowTrial)
                                {
                                    menuMW.IsTrial = true;
                                }

                                tabRemote.MonitorMenu.Children.Add(menuMW);
                            }
                        }

                        //Delay and navigate to the selected monitor.
                        await Task.Delay(1000);
                        // The menu may have been cleared or rebuilt during the one-second wait, so
                        // checkedId is checked against the current child count before use.
                        if (checkedId >= 0 && checkedId < tabRemote.MonitorMenu.Children.Count)
                        {
                            tabRemote.MonitorMenu.IconUri = iconUri;
                            tabRemote.MonitorMenu.Children[checkedId].IsChecked = true;
                        }

                    }
                    else
                    {
                        // With no monitors at all, both the monitor menu and its spacer are
                        // collapsed and the next-monitor menu is turned off.
                        tabRemote.MonitorMenu.IsVisible = Visibility.Collapsed;
                        tabRemote.MonitorSpaceMenu.IsVisible = Visibility.Collapsed;

                        SetNextMonitorMenu(false);
                    }
                }), new object[0]);
            }
        }

        /// <summary>
        /// Turns a position in the TMM display list into the same action string the menu uses; for
        /// the list [1, 2, 3] and index 1 it sends "&lt;switch event&gt;_2". Out-of-range indexes
        /// and missing information are ignored.
        /// </summary>
        public void SwitchMonitorByIndex(uint index, string currentUIKey = "")
        {
            MultiMonitorInfo info = _sessionDataModel.MultiMonitorInformation;
            if (info != null && info.GetTMMModeList(out List<uint> idList) && idList.Count > index)
            {
                uint val = idList[(int)index];
                string cmdString = $"{UIEvents.RSSwitchMonitors}_{val}";
                SwitchMonitor(cmdString, false, currentUIKey);
            }
        }

        /// <summary>
        /// Returns 0 when a request was sent or nothing needed sending, and negative codes for
        /// failures: -1 and -2 bad command, -3 and -4 mode not supported, -5 send failed, -6 not a
        /// switch command, -7 already on that display.
        /// </summary>
        public int SwitchMonitor(string cmd, bool forceSwitching = false, string uiKey = "")
        {
            List<uint> didTMMList = default;
            int rc = (int)ERROR_RESULT.ERROR_SUCCESS;
            uint monID = 0;
            bool fRequestTMM = false;

            // Any command without the switch event text gives -6.
            if (cmd.Contains(UIEvents.RSSwitchMonitors))
            {
                // The display id is the text after the first underscore, parsed as an unsigned
                // number.
                int i = cmd.IndexOf('_');
                if (i < 0)
                {
                    CLogger.LOG_ERR(ModuleName, "Unknown cmd({0})", cmd);
                    rc = -1;
                }
                else if (!uint.TryParse(cmd.Substring(i + 1), out monID))
                {
                    CLogger.LOG_ERR(ModuleName, "Unknown cmd({0})", cmd);
                    rc = -2;
                }
                else
                {
                    uint targetDid = monID;
                    // Picking the display that is already active sends nothing; the icon is reset
                    // and the entry with the same action is checked again, leaving rc at 0.
                    if (targetDid == _sessionDataModel.MultiMonitorInformation?.ActiveID)
                    {
                        Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                        {
                            tabVM.MonitorMenu.IconUri = tabVM.MonitorMenu.GetIconUri();
                            for (int i = 0; i < tabVM.MonitorMenu.Children.Count; i++)
                            {
                                if (tabVM.MonitorMenu.Children[i].Action == cmd)
                                {
                                    tabVM.MonitorMenu.Children[i].IsChecked = true;
                                    break;
                                }
                            }
                        });

                        CLogger.LOG_INFO(ModuleName, "Skip switch mm due to the same did({0})", monID);
                    }
                    else
                    {
                        // idxOfMM is the UI index of the display id; missing monitor information
                        // gives 0, which takes the first branch.
                        int idxOfMM = _sessionDataModel.MultiMonitorInformation?.GetUIIdxByDisplayId(monID) ?? 0;
                        SessionDataModel.TrialType[] trialFeatures = _sessionDataModel.GetTrialFeatures();
                        // For index 0, only the two aggregate ids are checked here; a supported
                        // request falls through to the switch below with monID unchanged.
                        if (idxOfMM == 0)
                        {
                            bool isNotSupported = false;
                            // Display id 0xFFFFFFFF without multi-monitor support for the team
                            // shows a not-supported message naming the one-window entry.
                            if (monID == 0xFFFFFFFF && !_sessionDataModel.TeamFeaturesInfo.IsSupportMultiMonitor(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos))
                            {
                                string messageTitle = Resources.IDS_TOOLBAR_MULTI_MONITOR;
                                string messageText = string.Format(Resources.IDS_MM_MSG_NOT_SUPPORT_ALL, Resources.IDS_TOOLBAR_ALL_MONITORS_1_W);

                                ShowModalMessageBox(messageTitle, messageText);
                                isNotSupported = true;
                            }

                            // Display id 0xFFFFFFFE while the first trial slot is ShowTrial shows
                            // the trial message instead of switching.
                            if (monID == 0xFFFFFFFE && trialFeatures[0] == SessionDataModel.TrialType.ShowTrial)
                            {
                                ShowTrialMsg($"{Resources.IDS_TOOLBAR_ALL_MONITORS}{Resources.IDS_TOOLBAR_ALL_MONITORS_M_W}");
                                isNotSupported = true;
                            }

                            // A refused request sends nothing and re-checks the entry of the
                            // display still in use, so the radio group does not show the refused
                            // choice; rc stays 0.
                            if (isNotSupported)
                            {
                                Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                                {
                                    tabVM.MonitorMenu.IconUri = tabVM.MonitorMenu.GetIconUri();
                                    // The entry is found by its action, which carries the active
                                    // display id.
                                    string activeCmd = $"{UIEvents.RSSwitchMonitors}_{_sessionDataModel.ActiveDisplayId}";
                                    for (int j = 0; j < tabVM.MonitorMenu.Children.Count; j++)
                                    {
                                        if (tabVM.MonitorMenu.Children[j].Action == activeCmd)
                                        {
                                            tabVM.MonitorMenu.Children[j].IsChecked = true;
                                            break;
                                        }
                                    }
                                });

                                goto BailOut;
                            }
                        }
                        else if (_sessionDataModel.IsRDPPassthroughMode)
                        {    
                            // In RDP pass-through mode only aggregate modes are requested; any
                            // single-monitor id becomes the separate-windows id.
                            if (monID != (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS &&
                                monID != (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_CONFINED_TO_ONE_WINDOW)
                            {
                                monID = (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS;
                            }
                        }    
                        else if (idxOfMM != 0 ||
                            ((monID != (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS || 
                            !_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(MultiMonitorInfo.SUPPORT_RDP_THRU_PASS)) &&
                            (monID != (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_CONFINED_TO_ONE_WINDOW || 
                            !_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(MultiMonitorInfo.SUPPORT_RDP_THRU_PASS))))
                        {
                            // The display id is read back from the monitor at that UI index, so
                            // monID becomes that monitor's own ID when it has one.
                            MultiMonitorInfo.MonitorInfo monitorInfo = _sessionDataModel.MultiMonitorInformation?.Monitors[idxOfMM];
                            if (monitorInfo != null && monitorInfo.ID != null)
                            {
                                monID = monitorInfo.ID.Value;
                            }
                            // Already on this display and not forced: the menu is rebuilt around
                            // it and -7 is returned without sending.
                            if (_sessionDataModel.MultiMonitorInformation?.ActiveID == monID && !forceSwitching)
                            {
                                DetermineMonitorMenu(monID);
                                rc = -7;
                                goto BailOut;
                            }
                        }

                        bool iamIS = _sessionDataModel.BaseSetting.IsSos;

                        // Support is checked for the final monID, after any substitution above.
                        switch (monID)
                        {
                            // Separate windows need both team support for true multi-monitor and
                            // the client's multiple video stream flag; either missing gives -4,
                            // and only this case sets fRequestTMM.
                            case (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS:
                                if (!(_sessionDataModel.TeamFeaturesInfo?.IsSupportTrueMultiMonitor(TeamTypeCode.Max, iamIS) ?? false))
                                {
                                    rc = -4;
                                    break;
                                }

                                if (_sessionDataModel.BaseSetting.ClientFlagsObj.MultiVideoStream)
                                {
                                    fRequestTMM = true;
                                }
                                else
                                {
                                    rc = -4;
                                }
                                break;
                            // One window needs team multi-monitor support, else -3.
                            case (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_CONFINED_TO_ONE_WINDOW:
                                if (!(_sessionDataModel.TeamFeaturesInfo?.IsSupportMultiMonitor(TeamTypeCode.Max, iamIS) ?? false))
                                {
                                    rc = -3;
                                }
                                break;
                            default:
                                // A single-monitor switch started from a tab keeps only that tab's
                                // video; others are removed by RemoveVideoOtherThan.
                                if(!string.IsNullOrEmpty(uiKey))
                                {
                                    RemoveVideoOtherThan(uiKey);
                                }
                                break;
                        }

                        if (rc == (int)ERROR_RESULT.ERROR_SUCCESS)
                        {
                            // Each display id in the TMM list is mapped to its UI index, and that
                            // list plus fRequestTMM goes to the benchmark object; the list is
                            // skipped when none is available.
                            if (_sessionDataModel.MultiMonitorInformation?.GetTMMModeList(out didTMMList) ?? false)
                            {
                                List<int> uiIdxList = new();
                                foreach (uint did in didTMMList) 
                                {
                                    idxOfMM = _sessionDataModel.MultiMonitorInformation.GetUIIdxByDisplayId(did);
                                    uiIdxList.Add(idxOfMM);
                                }

                                BenchmarkObj.UpdateVideoUIIndex(uiIdxList, fRequestTMM);
                            }

                            // The menu stays disabled and dispatching stopped until the new
                            // display arrives; a failed send sets rc -5 and restores both.
                            EnableMonitorMenu(false);
                            StopVideoDispatching();

                            if (_sessionCtrl.SwitchMonitor(monID) != ERROR_RESULT.ERROR_SUCCESS)
                            {
                                rc = -5;
                                EnableMonitorMenu(true);
                                ResumeVideoDispatching();
                            }
                        }
                    }
                }
            }
            else
            {
                rc = -6;
            }

            // All early exits come here, so the final monID and rc are always logged.
            BailOut:
            CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Switch monitor - ({monID}) rc({rc})");

            return rc;
        }

        /// <summary>
        /// Returns false when there are no tabs or another arrangement holds the event; otherwise
        /// true, even when no TMM list is available and nothing changes.
        /// </summary>
        private bool ArrangeTMMUI(uint displayId, bool resumeVideo = true)
        {
            if (Tabs.IsEmpty)
            {
                return false;
            }

            List<uint> didTMMList = default;
            // All branches need the TMM display list; without it nothing is rearranged and video
            // is not resumed.
            if (_sessionDataModel.MultiMonitorInformation?.GetTMMModeList(out didTMMList) ?? false)
            {
                int remoteMonitorCount = didTMMList.Count;
                var tabVMList = Tabs.GetTabCollection<IVideoPlay>();
                // Separate-windows mode: one tab per remote display.
                if (displayId == (uint)MultiMonitorInfo.Reserved.ALL_MONITOR_WINDOWS)
                {
                    // Waits at most 10 ms on the arrangement event; an unsignalled event means
                    // another arrangement is running and this call gives up.
                    if (!_arrangeTMMEvent.WaitOne(10))
                    {
                        CLogger.LOG_ERR(ModuleName, "TMM UI arrangement is in progress");
                        return false;
                    }

                    // Tabs are added only when there are fewer than remote displays; with enough
                    // tabs this block is skipped and only the delayed video init runs.
                    if (tabVMList.Count() < remoteMonitorCount)
                    {
                        List<IVideoPlay> filteredLst = new();
                        foreach (var tab in tabVMList)
                        {
                            filteredLst.Add(tab as IVideoPlay);
                        }

                        SequentialUIEvents delayCloseObj = new SequentialUIEvents();
                        delayCloseObj.IntervalBetweenEvents = 500;

                        // Existing tabs take the first displays in order and new windows are
                        // requested for the rest. With 3 displays and 1 tab, the tab gets
                        // didTMMList[0] and windows with TabIndex 1 and 2 are queued.
                        for (int i = 0; i < remoteMonitorCount; i++)
                        {
                            if (filteredLst.Count > 0)
                            {
                                var tabVM = filteredLst[0];
                                filteredLst.RemoveAt(0);
                                CLogger.LOG_DEBUG(ModuleName, "***** set did(mid) {0}(original:{2},{3}) to tab {1}", didTMMList[i], tabVM.UIKey, tabVM.DisplayId, tabVM.MonitorIdx);

                                // In pass-through mode only a tab on monitor index 0 has its
                                // render target detached before it is re-initialized; in other
                                // modes the display id is reset to 0 first.
                                if(_sessionDataModel.IsRDPPassthroughMode)
                                {
                                    if (tabVM.MonitorIdx == 0)
                                    {
                                        _mediaManager?.DetachRenderTarget((tabVM as ITabBase).UIKey, tabVM.MonitorIdx);
                                    }
                                }
                                else
                                {
                                    tabVM.DisplayId = 0;
                                }
                                InitVideoPlayer((tabVM as ITabBase), didTMMList[i]);
                                (tabVM as TabRemote)?.LoadScreenZoomOption();
                            }
                            else
                            {
                                // The index is copied so each queued creation keeps its own value
                                // rather than the loop variable.
                                uint tempUIIdx = (uint)i;
                                CLogger.LOG_DEBUG(ModuleName, $"Create tab for did[{i}]:{didTMMList[i]},");
                                delayCloseObj.Push(() =>
                                {
                                    RequestUICreate(TabType.tabRemote, null, new TabRemoteInitParam()
                                    {
                                        WindowTitle = _sessionDataModel.TabRemoteInitInfo.WindowTitle,
                                        ConnectionType = _sessionDataModel.BaseSetting.ConnMode,
                                        TabIndex = tempUIIdx
                                    });
                                });
                            }
                        }
                    }

                    // Runs in the background without being awaited, giving new windows time to
                    // appear before the first tab's video is set up.
                    Task.Run(async () =>
                    {
                        await Task.Delay(TIMEOUT_TO_WAIT_MONITOR_INFO);

                        InitVideoAfterVWinReady();
                    });
                }
                else if (_sessionDataModel.ActiveDisplayId == 0xFFFFFFFE || (tabVMList.Count() > 1))
                {
                    // Any other mode with a displayed 0xFFFFFFFE id or several tabs folds back to
                    // one tab: the selected tab stays and the others close.
                    List<TabRemote> tempTabList = new();
                    TabRemote tabSelected = null;
                    Tabs.IterateTabAndDo<TabRemote>(tabVM =>
                    {
                        tabVM.InitVideoOnceVWinReady = true;

                        if (tabVM.Selected)
                        {
                            tabSelected = tabVM;
                        }
                        else
                        {
                            tempTabList.Add(tabVM);
                        }
                    });

                    // With no selected tab, the first non-selected tab is kept instead.
                    if(tabSelected == null)
                    {
                        tabSelected = tempTabList[0];
                        tempTabList.RemoveAt(0);
                    }

                    // Orders the tabs to close by display id, using the unsigned difference cast
                    // to int: 2 and 1 give 1, 1 and 2 give -1.
                    tempTabList.Sort(delegate (TabRemote x, TabRemote y)
                    {
                        return (int)(x.DisplayId - y.DisplayId);
                    });

                    foreach (TabRemote tabVM in tempTabList)
                    {
                        if(_sessionDataModel.IsRDPPassthroughMode)
                        {
                            _mediaManager?.DetachRenderTarget(tabVM.UIKey, tabVM.MonitorIdx);
                        }

                        // Marked to close on its own before the close request is made.
                        tabVM.CloseIndependently = true;
                        RequestUIClose(tabVM.UIKey);
                    }

                    //Delay for a while to prevent conflict on reuse of tab window.
                    Task.Run(async () =>
                    {
                        await Task.Delay(TIMEOUT_TO_WAIT_MONITOR_INFO);

                        InitVideoAfterVWinReady();
                    });
                }
                else if(resumeVideo)
                {
                    // A single tab needs no rearranging, so video only resumes when the caller
                    // asks for it.
                    ResumeVideoDispatching();
                }
            }

            return true;
        }

        /// <summary>
        /// Binds a tab's video window to a player and returns true when a player or render target
        /// was set up; a plain reassignment returns false.
        /// </summary>
        private bool InitVideoPlayer(ITabBase tabBase, uint reassignDisplayId = 0xFFFFFFF0u)
        {
            bool fInited = false;
            if (tabBase is IVideoPlay tabVMV)
            {
                // Pass-through mode with players already running only re-targets rendering: values
                // below 16 are taken as a monitor index, larger values such as 0xFFFFFFF0 keep the
                // current one.
                if (_sessionDataModel.IsRDPPassthroughMode && _mediaManager.PlayerCount > 0)
                {
                    if(reassignDisplayId < 16)
                    {
                        tabVMV.MonitorIdx = reassignDisplayId;
                    }
                    // Detaching before attaching keeps one render target per tab and monitor index
                    // when a tab is re-initialized.
                    _mediaManager?.DetachRenderTarget(tabBase.UIKey, tabVMV.MonitorIdx);
                    _mediaManager.AttachRenderTarget(tabBase.UIKey, tabVMV.VideoHWnd, tabVMV.MonitorIdx);
                    // Recording is set up only once per tab key.
                    if (_recordingManager == null || !_recordingManager.Exist(tabBase.UIKey))
                    {
                        InitRecording(tabVMV);
                    }
                    fInited = true;
                }
                else if (tabVMV.DisplayId == (uint)MultiMonitorInfo.Reserved.NONE_DID)
                {
                    // The first player takes the session's display resolution; outside
                    // pass-through it follows the active display when multiple streams are allowed
                    // (1 when unknown) and uses 0 otherwise.
                    if (_mediaManager.PlayerCount == 0)
                    {
                        var (resX, resY) = _sessionCtrl.GetDispResolution();

                        if (!_sessionDataModel.IsRDPPassthroughMode)
                        {
                            if(_sessionDataModel.BaseSetting.ClientFlagsObj.MultiVideoStream)
                            {
                                tabVMV.DisplayId = _sessionDataModel.MultiMonitorInformation?.ActiveID ?? 1;
                            }
                            else
                            {
                                tabVMV.DisplayId = 0;
                            }
                        }
                        tabVMV.Resolution = new Size((int)resX, (int)resY);
                    }
                    else
                    {
                        // Later players start at 640x480. Without a given id, the player count
                        // picks the display: with 2 players and list [1, 2, 3] the tab gets 3,
                        // past the end it gets 1.
                        tabVMV.Resolution = new Size(640, 480);
                        if (reassignDisplayId == (uint)MultiMonitorInfo.Reserved.NONE_DID)
                        {
                            if (_sessionDataModel.MultiMonitorInformation?.GetTMMModeList(out List<uint> didList) ?? false)
                            {
                                int i = _mediaManager.PlayerCount;
                                if(i < didList.Count)
                                {
                                    tabVMV.DisplayId = didList[i];
                                }
                                else
                                {
                                    tabVMV.DisplayId = 1;
                                }
                            }
                        }
                        else
                        {
                            tabVMV.DisplayId = reassignDisplayId;
                        }
                    }

                    (tabBase as TabRemote)?.CommandAction.Execute("RSResolutionChanged");
                    // The resolution change command runs before the video starts so the tab knows
                    // the size first.
                    InitVideo(tabVMV);
                    fInited = true;
                }
                else if( reassignDisplayId != (uint)MultiMonitorInfo.Reserved.NONE_DID )
                {
                    // A tab that already has a display only changes its id; the media manager
                    // reassigns the video only when the id really differs.
                    var oldDid = tabVMV.DisplayId;
                    tabVMV.DisplayId = reassignDisplayId;
                    CLogger.LOG_INFO(ModuleName, "Tab:{0},Reassign video:{1}=>{2}", tabBase.UIKey, oldDid, reassignDisplayId );
                    if(oldDid != reassignDisplayId)
                    {
                        _mediaManager.ReassignVideo((tabVMV as ITabBase).UIKey, reassignDisplayId);
                    }
                }
            }

            return fInited;
        }
        /// <summary>
        /// Runs off the UI thread and, once the first tab is ready, waits for its video window
        /// handle before starting that tab's player.
        /// </summary>
        private async Task InitVideoAfterVWinReady()
        {
            await Task.Run(() =>
            {
                Tabs.ExecuteAfterFirstTabReady(async (tabVM) =>
                {
                    int startTick = Environment.TickCount;

                    // 5000 and 100 are the timing for the helper; the first lambda is the
                    // readiness check, the second initializes the player and the third logs a
                    // skip.
                    await AsyncHelper.DoItOrCancelIfAsync(5000, 100,
                        () =>
                        {
                            // Ready only when the tab plays video and its window handle is
                            // nonzero; the log shows the milliseconds waited since startTick.
                            if(tabVM is IVideoPlay videoPlayTabVM && videoPlayTabVM.VideoHWnd != IntPtr.Zero)
                            {
                                CLogger.LOG_DEBUG(ModuleName, $"Delay {Environment.TickCount - startTick}ms, VideoWnd:{(uint)(IntPtr)videoPlayTabVM.VideoHWnd:X8}");
                                return true;
                            }
                            return false;
                        },
                        async () =>
                        {

                            // NONE_DID lets InitVideoPlayer choose the display itself from the
                            // player count and TMM list.
                            if (tabVM is IVideoPlay)
                            {
                                InitVideoPlayer(tabVM, (uint)MultiMonitorInfo.Reserved.NONE_DID);
                            }
                            else
                            {
                                CLogger.LOG_ERR(ModuleName, "First tab({0}) err type:{1}", tabVM.UIKey, tabVM.GetType().Name);
                            }
                        },
                        async () => {
                            if (tabVM is IVideoPlay)
                            {
                                CLogger.LOG_ERR(ModuleName, $"Skip init video, hwnd:{(uint)(IntPtr)(tabVM as IVideoPlay).VideoHWnd:X8}");
                            }
                        }
                    );
                }, 500);
            });
        }
        #endregion Monitor

        /// <summary>
        /// One more window for a tab of the type (tabRemote: a remote window); it asks the hub for
        /// its tab like the first (App.Startup, BaseAttachableWnd), beside the parent tab when one
        /// is given.
        /// </summary>
        private void RequestUICreate(TabType type, ITabBase parentTab, TabRemoteInitParam param)
        {
            // type and TabIndex appear only in this log line; only the window title from param is
            // applied to the new window.
            CLogger.LOG_INFO(ModuleName, "create {0}, index:{1}, conn:{2}", type, param.TabIndex, param.ConnectionType);
            // The window uses the remote and container templates, receives this task, and gets the
            // parent tab's key, or an empty string when there is no parent.
            var w = new SessionWnd(UITemplate.Remote | UITemplate.Container, this, false, parentTab?.UIKey ?? "", true);
            w.Title = param.WindowTitle;
            w.Show();
        }
    }
}
