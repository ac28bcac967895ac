/*
 * Drives the performance status window and local session recording for a remote session, and
 * finishes per-tab setup once a tab's page has loaded. Opening the status window creates it once
 * and waits for its view model to appear. It then registers that view model as the single
 * performance listener and starts timer 1, which calls ReportePerformanceStatus every second until
 * the window closes and the timer is killed. Recording requests pass through
 * ProcSessionRecording's checks before StartSessionRecording or StopSessionRecording act on every
 * video tab through one lazily created RecordingManager keyed by tab UIKey. OnPageLoaded wires
 * command relays, binds a video tab to a display id or a file transfer tab to a file manager,
 * refreshes the menus and marks the tab loaded.
 */
using ChromeTabs;
using common.IPC;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Ink;
using System.Windows.Threading;
using solmetix;
using solmetix.Common;
using solmetix.Communication;
using solmetix.Components;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Sessions.FTC;
using solmetix.Sessions.Info;
using solmetix.ViewModel;
using static solmetix.ViewModel.TabRemote;
using System.Management;

using Timer = System.Timers.Timer;
using System.ComponentModel.Design;
using AlbeNix;
using solmetix.DragDrop;
using Microsoft.Web.WebView2.Core;
using System.Web;
using static System.Windows.Forms.VisualStyles.VisualStyleElement;
using System.Security.Policy;


namespace solmetix.Flows
{   
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// Picks which video profile menu item is checked on every remote tab from the performance
        /// profile flag, and refreshes trial markers. Menus are left untouched for unknown devices
        /// and iPhones. They are also left untouched when the Max team profile lacks the
        /// QualityPolicy bit, unless the YUV444 best-quality trial is in its ShowTrial state.
        /// </summary>
        void DetermineQualitySettingMenu()
        {
            if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_UNKNOWN ||
               _sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_IPHONE)
                return;

            var trialFeatures = _sessionDataModel.GetTrialFeatures();
            // The trial case both lets the menu past the policy check below and blocks the YUV444
            // choice, so a ShowTrial state never yields BestQualityWithYUV444.
            bool isOneTrialOfVo420 = (trialFeatures[(int)SessionDataModel.TrialFeatureType.VideoBestQuality444] == SessionDataModel.TrialType.ShowTrial);

            if ((_sessionDataModel.GetVideoProfile(TeamTypeCode.Max) & (uint)SessionVideoProfileCode.QualityPolicy) == 0 &&
                !isOneTrialOfVo420)
                return;

            int profile = _sessionDataModel.BaseSetting.ClientFlagsObj.PerformanceProfile;
            bool allowedVo444 = false;
            // Example: profile 3 with YUV444 support and no trial checks BestQualityWithYUV444.
            // Profile 3 without support falls past the 1 and 2 branches and checks Original.
            // Profile 1 checks BestQuality and profile 2 checks BestSpeed.
            if (!isOneTrialOfVo420 && _sessionDataModel.IsSupportPPYUV444())
            {
                if (profile == 3 || profile == 4)
                    allowedVo444 = true;
            }

            VideoProfileMenu newChecked = VideoProfileMenu.Original;
            if (allowedVo444)
                newChecked = VideoProfileMenu.BestQualityWithYUV444;
            else if (profile == 1)
                newChecked = VideoProfileMenu.BestQuality;
            else if (profile == 2)
                newChecked = VideoProfileMenu.BestSpeed;
            else
                newChecked = VideoProfileMenu.Original;
            Tabs.IterateTabAndDo<TabRemote>(tr =>
            {
                tr.SetVideoProfileMenuStates(newChecked);
                // Trial status is read again for each tab, and trial badges are pushed only while
                // the team is Triable; otherwise the tab's earlier trial state is left as it is.
                var status = _sessionDataModel.GetTeamTrialStatus();
                if (status.Item1 == TrialStatusType.Triable)
                    tr.SetTrial(_sessionDataModel.GetTrialFeatures());
            });
        }

        /// <summary>
        /// Holds a single listener slot, so a second registration replaces the first. The display
        /// id list is pushed at once when multi-monitor data exists, so a new listener does not
        /// wait for the next timer tick to learn it.
        /// </summary>
        public void RegisterPerformanceStatusListener(IPerformanceStatusListener listener)
        {
            this._performanceStatusListener = listener;
            if (_sessionDataModel.MultiMonitorInformation != null && _sessionDataModel.MultiMonitorInformation.GetTMMModeList(out var tmms))
                _performanceStatusListener?.OnUpdateDisplayIdList(tmms);
        }

        public void UnregisterPerformanceStatusListener(IPerformanceStatusListener listener)
        {
            // Clears the slot only when the caller still owns it, so a late unregister from an old
            // window cannot drop a newer listener.
            if (this._performanceStatusListener == listener)
                this._performanceStatusListener = null;
        }

        /// <summary>
        /// Opens the performance status window at most once and otherwise raises the existing one.
        /// It does nothing when no tabs exist, since the new window takes its parent key from the
        /// first tab.
        /// </summary>
        private async Task ShowPerformanceStatus()
        {
            if (Tabs.IsEmpty)
                return;
            //search existing performance window
            BaseAttachableWnd wnd = await GetPerformanceStatusWindow();
            if (wnd != null)
            {
                // Setting Topmost and clearing it again after 200 ms lifts the existing window
                // above others without leaving it pinned on top.
                await Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                {
                    wnd.Topmost = true;
                    await Task.Delay(200);
                    wnd.Topmost = false;
                }));
                return;
            }

            // An empty parent key is passed on if FindFirst finds no tab.
            string UIKey = string.Empty;
            if (Tabs.FindFirst<ITabBase>(out var fisrt))
                UIKey = fisrt.UIKey;

            // Create performance window
            SessionWnd createdWnd = new SessionWnd(
               UITemplate.PerformanceStatus,
               this,
               standAlone: true,
               parentTabUIKey: UIKey);
            createdWnd.Closed += OnPerformanceStatusWindowClosed;
            if(createdWnd !=null)
            {
                var nwnd = createdWnd;
                // The view model is bound after the window is created, so this posted loop polls
                // DataContext once a second, at most ten times (10,000 ms / 1,000 ms). It
                // registers the view model as the performance listener as soon as it implements
                // IPerformanceStatusListener.
                Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                {
                    int elapsedTime = 0;
                    int maxWaitingTime = 10000; // Assume max waiting time is 10 seconds

                    while (elapsedTime < maxWaitingTime)
                    {
                        await Task.Delay(1000);
                        elapsedTime += 1000;

                        if (nwnd.ContentGrid.DataContext is IPerformanceStatusListener pssService)
                        {
                            RegisterPerformanceStatusListener(pssService);

                            // Titles the tab as the server name followed by the localized
                            // performance status label.
                            if (nwnd.ContentGrid.DataContext is TabPerformanceStatus tabVM)
                                tabVM.TabName = $"{_sessionDataModel.BaseSetting.ServerName} - {solmetix.Properties.Resources.IDS_PERFORMANCE_STATUS}";
                            break;
                        }
                    }
                    // Runs whether or not the poll succeeded, so the command relay is wired
                    // whenever the DataContext is a TabBase, even if it never became a listener.
                    if (nwnd.ContentGrid.DataContext is TabBase tabBase)
                    {
                        tabBase.UICommandCanExecute = (p) => { return true; };
                        tabBase.UICommandExecute = TabVM_CommandRelay;
                    }
                }));
                createdWnd.Show();
                // Timer id 1 is shared with OnPerformanceStatusWindowClosed, which kills it.
                // Reports run every 1000 ms and return early until a listener has been registered.
                SetTimer(1, (int)TimeSpan.FromSeconds(1).TotalMilliseconds, ReportePerformanceStatus);
            }        
        }
        

        /// <summary>
        /// Stops the one-second reports and drops the window's view model as listener. It then
        /// closes the tab entry whose view model is that same object, so the status window leaves
        /// no tab behind.
        /// </summary>
        private void OnPerformanceStatusWindowClosed(object sender, EventArgs args)
        {
            KillTimer(1);
            if (sender is SessionWnd sessionWnd)
            {
                if (sessionWnd.ContentGrid.DataContext is IPerformanceStatusListener ps)
                {
                    UnregisterPerformanceStatusListener(ps);
                    Tabs.IterateTabAndDo<ITabBase>(tabVM =>
                    {
                        if (tabVM == ps)
                            HandleTabClosed(Tabs[tabVM.UIKey], null);
                    });
                }
            }            
        }

        /// <summary>
        /// Returns the window hosting the first TabPerformanceStatus tab. It returns null when no
        /// such tab exists or no app window is found for its attached handle.
        /// </summary>
        private async Task<BaseAttachableWnd> GetPerformanceStatusWindow()
        {
            if (Tabs.FindFirst<TabPerformanceStatus>(out var pstab))
            {
                var wnd = await FindAppWindow(pstab.HWNDAttached);
                if (wnd != null)
                    return wnd;
            }
            return null;
        }

        /// <summary>
        /// Pushes one snapshot of connection, profile, capture and per-display video statistics to
        /// the listener. The push is skipped while no listener exists or while video dispatching is
        /// stopped.
        /// </summary>
        void ReportePerformanceStatus()
        {
            if (_performanceStatusListener == null)
                return;

            if (_stopVideoDispatching)
                return;

            // The connection type is written back to the data model on every tick; an Unknown
            // value is stored but not reported.
            _sessionDataModel.PPConnectionType = _sessionCtrl.GetConnectionType();
            uint connType = (uint)_sessionDataModel.PPConnectionType;
            if (_sessionDataModel.PPConnectionType != SessionPPConnectionType.Unknown)
                _performanceStatusListener?.OnUpdateConnectionType(connType);

            // No performance profile is reported for iOS AR, iPhone or unknown devices.
            if (_sessionDataModel.BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_IOS_AR &&
                _sessionDataModel.BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_IPHONE &&
                _sessionDataModel.BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_UNKNOWN)
            {
                int profile = _sessionDataModel.BaseSetting.ClientFlagsObj.PerformanceProfile;
                _performanceStatusListener?.OnUpdatePerformanceProfile((uint)profile);
            }

            if (_sessionDataModel.SRSSetting != null)
                _performanceStatusListener?.OnUpdateSrsInfo(_sessionDataModel.SRSSetting.Captor, _sessionDataModel.SRSSetting.HwAcceleration);

            int isMultiMode = 0;
            // isMultiMode is 1 only when ActiveID equals 0xFFFFFFFE. A null
            // MultiMonitorInformation makes the comparison false, which gives 0.
            if (_sessionDataModel.MultiMonitorInformation?.ActiveID == 0xFFFFFFFE)
                isMultiMode = 1;
            _performanceStatusListener?.OnSwitchTMMMode((uint)isMultiMode);
            uint displayID = 0;
            int uiIndex = 0;
            bool dashTimeFormat = false;
            VIDEO_COLOR_FORMAT_TYPE tempColorFormat = VIDEO_COLOR_FORMAT_TYPE.YUV420;
            if (_sessionDataModel.MultiMonitorInformation != null)
            {
                displayID = _sessionDataModel.MultiMonitorInformation.ActiveID;
                uiIndex = _sessionDataModel.MultiMonitorInformation.GetUIIdxByDisplayId(displayID);
            }
            // Example: a mode list [5, 7] reports display 5 at UI index 0 and display 7 at index
            // 1, and resends audio bitrate and ping for each display. Codec and color attributes
            // come from index 0 only, and the method then returns without the single-display
            // report.
            if (isMultiMode == 1)
            {
                if (_sessionDataModel.MultiMonitorInformation?.GetTMMModeList(out var tmms) == true)
                {
                    uint TMM_ui_idx = 0;
                    foreach (var tmm_display_id in tmms)
                    {
                        _performanceStatusListener?.OnUpdateResolution(TMM_ui_idx, _mediaManager.GetVideoSize(tmm_display_id));
                        _performanceStatusListener?.OnBenchmark(GetAudioBps(), GetPingValue());
                        _performanceStatusListener?.OnBenchmark2(TMM_ui_idx, GetVideoFps((int)TMM_ui_idx), GetVideoBps((int)TMM_ui_idx));                        
                        if (TMM_ui_idx == 0)
                        {
                            (dashTimeFormat, tempColorFormat) = _mediaManager.GetVideoColorFormat(tmm_display_id);
                            _performanceStatusListener?.OnUpdateVideoAttributes(_mediaManager.GetVideoRenderingOption(tmm_display_id), _mediaManager.GetVideoCodec(tmm_display_id), _mediaManager.GetVideoDecoderType(tmm_display_id), dashTimeFormat ? (int)tempColorFormat : -1);
                        }                            
                        ++TMM_ui_idx;
                    }
                    return;
                }
            }
            // Outside Mac sources the single-display report reads display 1 at UI index 0,
            // overriding the active id read above. Mac keeps the active id and its mapped UI
            // index.
            if (_sessionDataModel.BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_MAC)
            {
                displayID = 1;
                uiIndex = 0;
            }
            _performanceStatusListener?.OnUpdateResolution(0, _mediaManager.GetVideoSize(displayID));
            _performanceStatusListener?.OnBenchmark(GetAudioBps(), GetPingValue());
            _performanceStatusListener?.OnBenchmark2(0, GetVideoFps(uiIndex), GetVideoBps(uiIndex));
            (dashTimeFormat, tempColorFormat) = _mediaManager.GetVideoColorFormat(displayID);
            // The color format is sent as its enum value only when the first tuple element is
            // true, and as -1 otherwise.
            _performanceStatusListener?.OnUpdateVideoAttributes(_mediaManager.GetVideoRenderingOption(displayID), _mediaManager.GetVideoCodec(displayID), _mediaManager.GetVideoDecoderType(displayID), dashTimeFormat ? (int)tempColorFormat : -1);
        }

        /// <summary>
        /// Falls back to 0 fps when no benchmark object exists; GetVideoBps does the same for
        /// bitrate.
        /// </summary>
        private int GetVideoFps(int uiIdx)
        {
            return (int)(BenchmarkObj?.GetFpsLast(uiIdx) ?? 0);
        }

        public string GetServerName()
        {
           return _sessionDataModel.BaseSetting.ServerName;
        }
        public string GetServerUuid()
        {
            return _sessionDataModel.BaseSetting.SrsUUID;
        }

        private int GetVideoBps(int uiIdx)
        {
            return (int)(BenchmarkObj?.GetBpsLast(uiIdx) ?? 0);
        }
        /// <summary>
        /// Checks and queries the player under _audioLock so both steps happen together with
        /// respect to other holders of that lock. Returns 0 when no player exists.
        /// </summary>
        private int GetAudioBps()
        {
            lock (_audioLock)
            {
                return _audioPlayer != null ? (int)_audioPlayer.GetLastBps() : 0;
            }
        }

        /// <summary>
        /// Defaults to 1000 when no benchmark object exists, unlike the fps and bitrate helpers,
        /// which default to 0.
        /// </summary>
        private int GetPingValue()
        {
            return (int)(BenchmarkObj?.GetPingLatency() ?? 1000);
        }

        /// <summary>
        /// Hides both recording menu entries on one remote tab. It is called where the relay
        /// recording capability and permission are both on.
        /// </summary>
        private void HideSessionRecordingMenu(string uiKey)
        {
            if (Tabs.FindByKeyAndType<TabRemote>(uiKey, out var tabInfo))
            {
                if (tabInfo.ViewModel is TabRemote tv)
                {
                    tv.SetMenuVisible(tv?.RecordMenu, false);
                    tv.SetMenuVisible(tv?.RecordSpaceMenu, false);
                }
            }
        }

        /// <summary>
        /// Starts or resumes local recording on every video tab, not only tabBase, which is passed
        /// on solely for the retry after a path reset. The manager is built once and kept, so later
        /// calls reuse its path and size even if preferences change.
        /// </summary>
        private void StartSessionRecording(ITabBase tabBase, bool autoStart = false)
        {
            var portocol = _sessionDataModel.PolicySrc.SecurityControl.GetSessionRecordingPolicy(_sessionDataModel.BaseSetting.IsSos);
            if (_recordingManager == null)
            {
                _recordingManager = new RecordingManager(this);
                _recordingManager.VP9 = _sessionDataModel.Preference.SessionRecordingInformation.VP9;
                _recordingManager.SPID = _sessionDataModel.BaseSetting.LoginInformation.Account;
                _recordingManager.Path = _sessionDataModel.Preference.SessionRecordingInformation.Path;
                _recordingManager.MaxSize = _sessionDataModel.Preference.SessionRecordingInformation.MaxSize;
                // Policy overrides preferences at creation: a non-empty policy storage path
                // replaces the preference path, and the policy size limit replaces the preference
                // limit whenever a policy exists.
                if (portocol != null)
                {
                    if (portocol.StoragePath?.Length > 0)
                        _recordingManager.Path = portocol.StoragePath;
                    _recordingManager.MaxSize = portocol.MaxSizeMb;
                }
            }

            var videoPlays = Tabs.GetTabCollection<IVideoPlay>();
            foreach (var item in videoPlays)
            {
                var videoPlay = item as IVideoPlay;
                // A manager entry for the UIKey means the tab was recorded before and then paused
                // by StopSessionRecording. In that case it resumes at the tab's current resolution
                // instead of calling Start.
                if (_recordingManager.Exist(item.UIKey))
                {
                    if (_recordingManager.Resume(item.UIKey, videoPlay.Resolution.Width, videoPlay.Resolution.Height))
                    {
                        // Raw frame callbacks are switched on only after Start or Resume has
                        // succeeded for that tab.
                        _mediaManager.CallbackRawData(item.UIKey, true);
                        var tabRemote = item as TabRemote;
                        if (tabRemote != null)
                        {
                            tabRemote.UpdateRecordingMenu(true);
                            UICommandAction(tabRemote.UIKey, "RSStartRecording");
                            _sessionCtrl?.InformSrsSessionRecording(true);
                        }
                    }
                    else
                    {
                        CLogger.LOG_INFO(ModuleName, $"failed to resume session recording");
                        OnRecordingError(item.UIKey);
                    }
                }
                else
                {
                    if (_recordingManager.Start(_sessionDataModel.BaseSetting.ServerName, videoPlay.DisplayId, item.UIKey, videoPlay.Resolution.Width, videoPlay.Resolution.Height))
                    {
                        _mediaManager.CallbackRawData(item.UIKey, true);
                        var tabRemote = item as TabRemote;
                        if (tabRemote != null)
                        {
                            // When the start is automatic and a recording policy exists, the menu
                            // shows the by-policy title; otherwise it shows the plain recording
                            // state.
                            if (autoStart && portocol != null)
                                tabRemote.UpdateRecordingMenu(true, false, solmetix.Properties.Resources.IDS_TOOLBAR_SESSION_RECORDING_BY_POLICY);
                            else
                                tabRemote.UpdateRecordingMenu(true);
                            UICommandAction(tabRemote.UIKey, "RSStartRecording");
                            _sessionCtrl?.InformSrsSessionRecording(true);
                        }
                    }
                    else
                    {
                        // When Start fails on a custom path, the user is offered the default path.
                        // On OK the path is reset and the whole method runs again over all video
                        // tabs. A failure on the default path goes straight to OnRecordingError.
                        if (_recordingManager.Path != OnRecordingGetDefaultPath())
                        {
                            string content = string.Format(solmetix.Properties.Resources.IDS_MSG_SESSION_RECORDING_REVERT_TO_DEFAULT, OnRecordingGetDefaultPath());
                            ShowModalMessageBox(solmetix.Properties.Resources.IDS_MSG_SESSION_RECORD_CAP, content, ModalMsgBoxType.Common, new[] {
                                 new KeyValuePair<string, Action<object>>(
                                       "OK",
                                       new Action <object>(o =>
                                       {
                                           CLogger.LOG_INFO(ModuleName, $"set recording path to default");
                                           _recordingManager.Path = OnRecordingGetDefaultPath();
                                           StartSessionRecording(tabBase,autoStart);
                                       }))
                             },item); 
                        }
                        else
                            OnRecordingError(item.UIKey);
                    }
                }
            }
        }

        /// <summary>
        /// Pauses each tab's recording rather than ending it, keeping its manager entry so a later
        /// start resumes it, and turns off raw frame callbacks. tabBase is not used. The SRS side
        /// is informed once per remote tab.
        /// </summary>
        private void StopSessionRecording(ITabBase tabBase)
        {
            var videoPlays = Tabs.GetTabCollection<IVideoPlay>();
            foreach (var item in videoPlays)
            {
                if (_recordingManager != null)
                    _recordingManager.Pause(item.UIKey);
                _mediaManager.CallbackRawData(item.UIKey, false);
            }

            Tabs.IterateTabAndDo<TabRemote>(tr =>
            {
                tr.UpdateRecordingMenu(false);
                UICommandAction(tr.UIKey, "RSStopRecording");
                _sessionCtrl?.InformSrsSessionRecording(false);
            });
        }

        /// <summary>
        /// Checks every recording request before acting on it. Outside an active session only
        /// automatic starts pass. The team must then support recording and the access permission
        /// flag must be on. Only video tabs are acted upon.
        /// </summary>
        void ProcSessionRecording(ITabBase tabBase, bool startRecording, bool autoStart = false)
        {
            if (autoStart == false && _sessionDataModel.SessionState != SESSION_STATE.STATE_IN_SESSION)
            {
                CLogger.LOG_ERR(ModuleName, $"{_sessionDataModel.DumpLogPrefix} Ignore session recording due to not in session");
                return;
            }

            // Both trial branches show the same not-available promotion; only the log line
            // differs.
            if (_sessionDataModel.TeamFeaturesInfo.IsSupportSessionRecording((TeamTypeCode)(_sessionDataModel.BaseSetting.IsSos ? TeamTypeCode.SOS : TeamTypeCode.STB), _sessionDataModel.BaseSetting.IsSos) == false)
            {
                var status = _sessionDataModel.GetTeamTrialStatus();
                if (status.Item1 == TrialStatusType.Triable)
                {
                    CLogger.LOG_INFO(ModuleName, $"{_sessionDataModel.DumpLogPrefix} [Trial] Session recording is not available in your current subscription. SOS({(_sessionDataModel.BaseSetting.IsSos ? 1 : 0)})");
                    ShowSessionRecordingPromotion(false);
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, "[SessionRecording] team not triable");
                    ShowSessionRecordingPromotion(false);
                }
                return;
            }

            if (_sessionDataModel.BaseSetting.ClientFlagsObj.AccessPermissionObj.IsFlagOn((uint)AccessPermission.EnableSessionRecording) == false)
            {
                CLogger.LOG_INFO(ModuleName, $"[SessionRecording] no access permission({_sessionDataModel.BaseSetting.ClientFlagsObj.AccessPermissionHex})");
                // Passing true selects the disabled message, for a team that has the feature but
                // lacks the per-client permission.
                ShowSessionRecordingPromotion(true);
                return;
            }

            if (tabBase is IVideoPlay)
            {
                if (startRecording)
                    StartSessionRecording(tabBase, autoStart);
                else
                    StopSessionRecording(tabBase);
                UpdateTabTips(tabBase);
            }
        }


        /// <summary>
        /// Sends a one-entry icon map per tab, so each call sets only the given icon id.
        /// </summary>
        private void SetTabIconToAllTabs(TabIconId id, bool visible)
        {
            Tabs.IterateTabAndDo<ITabBase>(tabVM =>
            {
                RequestToSetTabIcons(tabVM.UIKey, new Dictionary<int, bool> { [(int)id] = visible });
            });
        }

        private void ShowSessionRecordingPromotion(bool haveSubscription)
        {
            string msg = haveSubscription ? solmetix.Properties.Resources.IDS_MSG_SESSION_RECORD_DISABLE : solmetix.Properties.Resources.IDS_MSG_SESSION_RECORD_NOTAVAILABLE;

            ShowModalMessageBox(solmetix.Properties.Resources.IDS_MSG_SESSION_RECORD_CAP, msg, ModalMsgBoxType.Common,null,null);
        }

        /// <summary>
        /// Decides whether a newly set up video tab records locally on its own. It does not when
        /// the relay recording capability and permission are both on, nor without the access
        /// permission or team support. Auto start comes from the preference or a forcing policy.
        /// Failing both, the tab joins only if another tab is already recording.
        /// </summary>
        private void InitRecording(IVideoPlay viewModel)
        {
            if (_sessionCtrl.IsBECapabilityOn(SRC_CAPABILITY.RELAY_RECORDING) == true &&
                _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermission.RelayRecording) == true)
            {
                CLogger.LOG_INFO(ModuleName, "using cloud recording");
                return;
            }

            if (_sessionDataModel.BaseSetting.ClientFlagsObj.AccessPermissionObj.IsFlagOn((uint)AccessPermission.EnableSessionRecording) == false)
                return;


            if (_sessionDataModel.TeamFeaturesInfo.IsSupportSessionRecording((TeamTypeCode)(_sessionDataModel.BaseSetting.IsSos ? TeamTypeCode.SOS : TeamTypeCode.STB), _sessionDataModel.BaseSetting.IsSos))
            {
                _sessionDataModel.PolicySrc.SecurityControl.GetSessionRecordingPolicy(_sessionDataModel.BaseSetting.IsSos);
                bool enableSessionRecording = _sessionDataModel.Preference.SessionRecordingInformation.AutoStart;
                bool forceSessionRecording = _sessionDataModel.IsForceSessionRecordingByPolicy();
                if (enableSessionRecording || forceSessionRecording)
                    ProcSessionRecording(viewModel as ITabBase, true, true);
                else
                {
                    // if there is already any tab recording, auto start this new tab session recording
                    if (_recordingManager != null)
                    {
                        bool any = false;
                        var videoPlays = Tabs.GetTabCollection<IVideoPlay>();
                        foreach (var item in videoPlays)
                        {
                            // The new tab is excluded so it cannot count itself, and a single
                            // running tab is enough to start it.
                            if (item != viewModel && _recordingManager.IsRunning(item.UIKey))
                            {
                                any = true;
                                break;
                            }
                        }
                        if (any)
                            ProcSessionRecording(viewModel as ITabBase, true, true);
                    }
                }
            }
        }
        #region IRecordingManagerListener
        public string OnRecordingGetDefaultPath()
        {
            return _sessionDataModel.Preference.SessionRecordingInformation.DefaultPath;
        }
        /// <summary>
        /// Resets the preference path, not the manager's Path, which StartSessionRecording sets
        /// separately.
        /// </summary>
        public void OnRecordingResetDefaultPath()
        {
            _sessionDataModel.Preference.SessionRecordingInformation.Path = _sessionDataModel.Preference.SessionRecordingInformation.DefaultPath;
        }

        /// <summary>
        /// Handles a failed start or resume for one tab. Raw frames stop, the record menu becomes a
        /// disabled alert item, the stop command and SRS notice are sent, and a modal error is
        /// shown with the tab's view model passed along. Nothing happens if no video tab has that
        /// key.
        /// </summary>
        public void OnRecordingError(string uiKey)
        {
            if(Tabs.FindByKeyAndType<IVideoPlay>(uiKey,out var tabInfo) == true)
            {
                _mediaManager.CallbackRawData(tabInfo.ViewModel.UIKey, false);

                ((TabRemote)tabInfo.ViewModel).RecordMenu.IconUri = "icon_toolbar_session_recording_alert_default";
                ((TabRemote)tabInfo.ViewModel).RecordMenu.Title = solmetix.Properties.Resources.IDS_TOOLBAR_SESSION_RECORDING_WITH_PROBLEM;
                ((TabRemote)tabInfo.ViewModel).RecordMenu.IsEnabled = false;
                UICommandAction(((TabRemote)tabInfo.ViewModel).UIKey, "RSStopRecording");
                _sessionCtrl?.InformSrsSessionRecording(false);

                ShowModalMessageBox(solmetix.Properties.Resources.IDS_MSG_SESSION_RECORD_CAP, solmetix.Properties.Resources.IDS_MSG_SESSION_RECORD_HAS_ERROR, ModalMsgBoxType.Common, null, tabInfo.ViewModel);
            }
        }
        #endregion

        public void OnPageDataBinding(ITabBase tabBase)
        {
            CLogger.LOG_INFO(this.ModuleName, $@" page data binding:{tabBase.TabName}({tabBase.UIKey})");
        }
        /// <summary>
        /// Completes setup once a tab's page has loaded. Command relays come first, then
        /// session-state setup, icons, title, warning bar and bring-to-front, and PageLoaded is set
        /// only at the very end.
        /// </summary>
        public void OnPageLoaded(ITabBase tabBase)
        {
            CLogger.LOG_INFO(ModuleName, $@" page loaded: {tabBase.TabName}({tabBase.UIKey})");

            if (tabBase is TabBase tabVM)
            {
                tabVM.UICommandCanExecute = (p) => { return true; };
                tabVM.UICommandExecute = TabVM_CommandRelay;

                RemoteUsbDataBinding(tabBase);
            }

            // Before a session exists, that is while closed or probing, the tab only shows the
            // connecting view. Video and file setup wait for the in-session state.
            if (_sessionDataModel.SessionState == SESSION_STATE.STATE_CLOSE || _sessionDataModel.SessionState == SESSION_STATE.STATE_PROBE)
            {
                ShowLoadingView(solmetix.Properties.Resources.IDS_CONNECTING,  DEV_TYPE.DEV_TYPE_UNKNOWN, false);
            }
            else if (_sessionDataModel.SessionState == SESSION_STATE.STATE_IN_SESSION)
            {
                if (tabBase is TabWithToolbar tbt)
                {
                    tbt.SetToolbarMode(_sessionDataModel.BaseSetting.SrsDevType, _sessionDataModel.BaseSetting.IsSos);
                    tbt.HideUnsupportedMenu();
                }

                if (tabBase is IVideoPlay vp)
                {                    
                    // Display ids come from the multi-monitor mode list. With no list the tab gets
                    // no video player here, but the menus are still determined below.
                    if (_sessionDataModel.MultiMonitorInformation?.GetTMMModeList(out List<uint> display_ids) == true)
                    {
                        if (_sessionDataModel.IsRDPPassthroughMode)
                        {
                            // In RDP passthrough mode, attachment waits 2100 ms on a thread-pool
                            // task and then numbers the tab by the current count of video tabs
                            // before binding it to display id 0xFFFFFFF0. Example: if the
                            // collection holds two video tabs, MonitorIdx becomes 2.
                            Task.Run(async () => {
                                await Task.Delay(2100);
                                if (_mediaManager != null)
                                {
                                    var videoPlayTabs = Tabs.GetTabCollection<IVideoPlay>();
                                    vp.MonitorIdx = (uint)videoPlayTabs.Count();
                                    CLogger.LOG_INFO(ModuleName, $" Page {tabBase.UIKey} loaded. RDP monitor:{vp.MonitorIdx},hWnd:{(uint)(int)(IntPtr)vp.VideoHWnd:X8}, delay attached");
                                    InitVideoPlayer(tabBase, 0xFFFFFFF0);
                                    RestoreWindowPos(tabBase.UIKey, true);
                                    (tabBase as TabRemote)?.LoadScreenZoomOption();
                                    if (_sessionCtrl.IsBECapabilityOn(SRC_CAPABILITY.RELAY_RECORDING) == true &&
                                        _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermission.RelayRecording) == true)
                                    {
                                        HideSessionRecordingMenu(tabBase.UIKey);
                                    }
                                }
                            });
                        }
                        else
                        {
                            // The tab takes the first listed display id that has no video data
                            // listener yet, and only that one. Example: with ids [5, 7] where 5
                            // already has a listener, this tab gets 7. If every id has a listener,
                            // no player is set up.
                            foreach (var displayId in display_ids)
                            {
                                if (_videoDataListeners.ContainsKey(displayId) == false)
                                {
                                    CLogger.LOG_INFO(ModuleName, $" Page {tabBase.UIKey} loaded, assign did {displayId} to it");
                                    InitVideoPlayer(tabBase, displayId);

                                    if (tabBase is TabRemote tabRemote)
                                    {
                                        RestoreWindowPos(tabBase.UIKey, true);
                                        tabRemote.LoadScreenZoomOption();
                                        if (_sessionCtrl.IsBECapabilityOn(SRC_CAPABILITY.RELAY_RECORDING) == true &&
                                            _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermission.RelayRecording) == true)
                                        {
                                            HideSessionRecordingMenu(tabBase.UIKey);
                                        }
                                    }
                                    break;
                                }

                            }
                        }
                    }

                    // Menus are recomputed on every video tab load, whether or not a display id
                    // was assigned.
                    DetermineMonitorMenu(0xFFFFFFF0);
                    DetermineFpsMenu();
                    DetermineQualitySettingMenu();
                    DetermineActionMenu();
                    DetermineTerminalSessionMenu();
                    DetermineCADIcon();
                    DetermineChatMenu();
                    DetermineViewOnlyMenu();
                    DetermineAudioMenu();
                    DetermineDeviceRedirect();
                    DetermineCursorMenu();
                }
                else if (tabBase is TabFileTransfer tabFt)
                {
                    tabFt.IsOffSession = false;
                   
                    // Blocks the calling thread, retrying every 10 ms with no limit, until session
                    // control hands out a file manager.
                    _fileManager = _sessionCtrl.AssignFileMgr();
                    while (_fileManager == null)
                    {
                        Thread.Sleep(10);
                        _fileManager = _sessionCtrl.AssignFileMgr();
                    }

                    // The file manager's callback goes to this tab. The shared helper is pointed
                    // at the same manager and at the task manager before SessionStarted fires.
                    _fileManager.OnFMCallback = tabFt.OnHandleFileManager;
                    tabFt.FileMgr = this._fileManager;

                    _fileTransferHelper.SetFileManager(_fileManager);
                    _fileTransferHelper.SetTaskManager(_sessionCtrl.FTCTaskManager);
                    tabFt.SetFileTransferHelper(_fileTransferHelper);
                    tabFt.SessionStarted?.Invoke(this);
                }
            }

            // File transfer tabs get the file icon and all other tabs get the remote icon, in any
            // session state.
            if (tabBase is TabFileTransfer)
                SetTabIcon(tabBase.UIKey, TabIconId.SessionFile, true);
            else
                SetTabIcon(tabBase.UIKey, TabIconId.SessionRemote, true);

            UpdateTabTitle(tabBase);

            // Stand-alone windows get their warning bar with MessageBoxClick as the click handler.
            if (tabBase is IStandAloneWndModel tbStandAlone)
            {
                if (tbStandAlone.ParentWindow is INonBlockingViewNotification win)
                {
                    win.InitializeWarningBar(MessageBoxClick);
                }
            }

            RequestSetWindowState(tabBase.UIKey, solmetix.Communication.WinState.BringToFront);

            // Set last, after all of the setup above has run.
            tabBase.PageLoaded = true;
        }

        public void OnOverlayBound(ITabBase tabBase)
        {
            CLogger.LOG_INFO(ModuleName, $@" page overlay bound: {tabBase.TabName}({tabBase.UIKey})");
        }
    }
}
