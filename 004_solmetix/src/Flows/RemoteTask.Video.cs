/*
 * Handles the video side of a remote session: it registers each video view with the media manager,
 * routes incoming encoded frames to per-display listeners, and feeds frame timing into benchmark
 * and performance logging. It also handles file drag-and-drop toward the remote side, FPS and
 * blank-screen menu state, and keyboard lock-key sync. Incoming frames pass through
 * DispatchVideoData to listeners keyed by display ID. While dispatching is stopped, frames are
 * parked in the media manager's pool, and ResumeVideoDispatching drains that pool back out and
 * sends fresh acks. The listener map is shared across threads and is touched only under
 * _lockVideoDataListeners. ForceSingleVideoAck, set on resume, redirects every later video ack to
 * one display.
 */
using System.Drawing;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using Microsoft.Web.WebView2.Wpf;
using System.Collections.Generic;

using common.IPC;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Cloud;
using solmetix.ViewModel;
using solmetix.DragDrop;
using solmetix.JalbeLio;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Sessions.Info;
using solmetix.Communication;
using System;
using System.Collections.Concurrent;
using System.Linq;
using AlbeNix;
using System.Windows.Markup;
using System.Drawing.Imaging;
using System.Windows.Interop;
using WinForm = System.Windows.Forms;
using System.Security.Cryptography;
using solmetix.Properties;
using lxmIrisMsg = solmetix.Iris.ClientRequest.LParam;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
    {
        /// <summary>
        /// Registers a video view with the media manager and starts recording support only if that
        /// registration succeeds. The view model must also implement ITabBase, because its UIKey is
        /// read through a cast further down.
        /// </summary>
        public void InitVideo(IVideoPlay viewModel)
        {
            if (viewModel == null)
            {
                return;
            }

            // The layout list describes the remote monitors this view renders, each as a rectangle
            // relative to a 0,0 origin.
            List<Rectangle> monitorLayoutList = new List<Rectangle>();

            if (_sessionDataModel.IsRDPPassthroughMode)
            {
                // With dynamic RDP resolution the layout is a single rectangle the size of the
                // matching tab's render area; if no tab matches, or that tab has no size callback,
                // the list stays empty.
                if (_sessionDataModel.Preference.SrsResolutionIndex == EnumResolutions.RES_RDP_DYNAMIC)
                {
                    Tabs.IterateTabAndDo<TabRemote>((tabRemote) =>
                    {
                        if ((viewModel is ITabBase) && (tabRemote.UIKey == ((ITabBase)viewModel).UIKey) && tabRemote.OnRenderSizeRetrieval != null)
                        {
                            System.Drawing.Size size = tabRemote.OnRenderSizeRetrieval();
                            Rectangle monitorLayout = new Rectangle() { X = 0, Y = 0, Width = size.Width, Height = size.Height };
                            monitorLayoutList.Add(monitorLayout);
                        }
                        return;
                    });
                }
                else
                {
                    // The configured layout is shifted by the negated desktop origin so the
                    // top-left monitor lands at 0,0; for example, origin (-1920, 0) moves every
                    // rectangle right by 1920.
                    monitorLayoutList = DisplayDataList.ToRectangleList(
                        _sessionDataModel.BaseSetting.MonitorLayout,
                        0 - _sessionDataModel.BaseSetting.MonitorsOriginX, 0 - _sessionDataModel.BaseSetting.MonitorsOriginY);
                }
            }
            else
            {
                // Outside RDP passthrough there is exactly one rectangle: the view's current
                // resolution.
                monitorLayoutList.Add(new Rectangle()
                {
                    X = 0,
                    Y = 0,
                    Width = viewModel.Resolution.Width,
                    Height = viewModel.Resolution.Height
                });
            }

            CLogger.LOG_DEBUG(ModuleName, "add vdo,{0},hwnd:0x{1:X8}", viewModel.DisplayId, viewModel.VideoHWnd);

            // Legacy mode is forced for RDP passthrough, and in legacy mode H.265 is passed as
            // disabled whatever the client flag says.
            bool isLegacyMode = _sessionDataModel.IsEnablePerformanceLegacyMode() || _sessionDataModel.IsRDPPassthroughMode;
            if (_mediaManager.AddVideo(viewModel.DisplayId, viewModel.VideoHWnd, monitorLayoutList,
                                       isLegacyMode, ((ITabBase)viewModel).UIKey, _sessionDataModel.BaseSetting.SrsDevType,
                                       !isLegacyMode && _sessionDataModel.BaseSetting.ClientFlagsObj.EnableVideoCodecH265,
                                       _sessionDataModel.BaseSetting.ClientFlagsObj.EnableColorSpaceConversion,
                                       _sessionDataModel.BaseSetting.ClientFlagsObj.EnableCustomColorSpace,
                                       viewModel.VideoHWndSpare)
                )
            {
                InitRecording(viewModel);
            }
        }

        //IStreamWrapperListener
        #region FileDragDrop
        public bool OnDragEnter(string[] files)
        {
            // The direction check runs before any file is read, so a refused drag costs no file
            // access.
            if (!AllowDragIn())
            {
                return false;
            }

            ICollection<DragDropFileUtil.DropFileInfo> dropFileInfo = null;
            if (!DragDropFileUtil.ReadFileData(files, out dropFileInfo))
            {
                return false;
            }

            string jsonStr = DragDropFileUtil.PackJsonInfo("fileDragEnter", "", dropFileInfo);
            // Unlike OnDragDrop, the return value here follows whether the drag info was actually
            // sent.
            return SendFileDragInfo(jsonStr);
        }

        public void OnDragLeave()
        {
            string eventType = "fileDragLeave";
            // During a remote-to-remote drag, leaving the window is reported to the remote side as
            // a drop rather than a cancelled drag.
            if (Remote2RemoteDragging)
            {
                eventType = "fileDropped";
            }
            string jsonStr = DragDropFileUtil.PackJsonInfo(eventType, "", null);
            SendFileDragInfo(jsonStr);
        }

        public bool OnDragDrop(string[] files)
        {
            if(!AllowDragIn())
            {
                CLogger.LOG_ERR(ModuleName, "[FileDrag] ft aggregation not allowed");
                return false;
            }

            ICollection<DragDropFileUtil.DropFileInfo> dropFileInfo = null;
            if (!DragDropFileUtil.ReadFileData(files, out dropFileInfo))
            {
                CLogger.LOG_ERR(ModuleName, "[FileDrag] failed to read file content");
                return false;
            }

            string jsonStr = DragDropFileUtil.PackJsonInfo("fileDropped", "", dropFileInfo);
            // The send result is ignored; once the files are read, the drop counts as accepted.
            SendFileDragInfo(jsonStr);
            return true;
        }

        public void OnDragOut()
        {
            // Drag-out queries are suppressed whenever the annotation status is positive.
            if (_sessionDataModel.GetAnnotationStatus() > 0)
            {
                return;
            }

            string jsonStr = DragDropFileUtil.PackJsonInfo("fileDragQuery", "", null);
            SendFileDragInfo(jsonStr);
        }

        public DependencyObject DragSource { get; set; }

        public bool Remote2RemoteDragging { get; set; } = false;

        /// <summary>
        /// A direction mask of 0 means no restriction; otherwise bit 0x1 must be set for inbound
        /// drags. For example, 2 gives false and 3 gives true.
        /// </summary>
        private bool AllowDragIn()
        {
            uint allowedFTDirection = _sessionDataModel.BaseSetting.ClientFlagsObj.AggregateFileTransferDirectional;
            if (allowedFTDirection != 0)
            {
                uint aggregateDirection = 1;
                if ((allowedFTDirection & aggregateDirection) == 0)
                {
                    return false;
                }
            }

            return true;
        }
        #endregion FileDragDrop

        #region IVideoSource
        public void RegisterVideoListener(IVideoDataListener listener, uint displayId)
        {
            CLogger.LOG_INFO(ModuleName, "register display ID:{0}", displayId);

            lock (_lockVideoDataListeners)
            {
                // A listener already registered for this display is not added twice, so one
                // listener never receives the same frame twice for one display.
                if (_videoDataListeners.ContainsKey(displayId))
                {
                    if (_videoDataListeners[displayId].FindIndex(a => a == listener) < 0)
                    {
                        _videoDataListeners[displayId].Add(listener);
                    }
                    //Else: already exists, do nothing
                }
                else
                {
                    List<IVideoDataListener> listeners = new List<IVideoDataListener>();
                    listeners.Add(listener);
                    // Each display's list is created holding one listener, so the map never stores
                    // an empty list through this path.
                    _videoDataListeners.TryAdd(displayId, listeners);
                }
            }
        }

        /// <summary>
        /// Removes a listener from one display, dropping that display's entry once its list is
        /// empty. When the default ID is passed and no entry exists under it, the listener is
        /// removed from every display instead.
        /// </summary>
        public void UnregisterVideoListener(IVideoDataListener listener, uint displayId = 0xFFFFFFF0)
        {
            CLogger.LOG_INFO(ModuleName, "unregister display ID:{0}", displayId);

            lock (_lockVideoDataListeners)
            {
                if (_videoDataListeners.ContainsKey(displayId))
                {
                    _videoDataListeners[displayId].Remove(listener);
                    if (_videoDataListeners[displayId].Count == 0)
                    {
                        _videoDataListeners.TryRemove(displayId, out List<IVideoDataListener> dummy);
                    }
                }
                else if (displayId == 0xFFFFFFF0)
                {
                    foreach (KeyValuePair<uint, List<IVideoDataListener>> kv in _videoDataListeners)
                    {
                        kv.Value.Remove(listener);
                        if (kv.Value.Count == 0)
                        {
                            _videoDataListeners.TryRemove(kv.Key, out List<IVideoDataListener> dummy);
                        }
                    }
                }
            }
        }

        /* IVideoSource */
        public void OnVideoBenchmark(uint dispId, uint timestamp, uint dataSize, uint frameTime)
        {
            // Must run before UpdateVideoRTT, which measures processing time from the receive tick
            // stored here.
            int rttRC = UpdateVideoTimeStamp(timestamp);

            // Displays without multi-monitor information fall back to UI index 0.
            int srsTabRemoteIdx = _sessionDataModel.MultiMonitorInformation?.GetUIIdxByDisplayId(dispId) ?? 0;

            if (rttRC > 0)
            {
                UpdateVideoRTT();
            }

            if (BenchmarkObj != null)
            {
                BenchmarkObj.UpdateBpsVideoDataSize(dataSize, srsTabRemoteIdx);
                BenchmarkObj.UpdateRft(frameTime, srsTabRemoteIdx);
            }

            if (_videoPerformanceLogger != null)
            {
                // This is called on every benchmarked frame, so the media manager's performance
                // mode tracks the logger's writing state frame by frame.
                _mediaManager.StartVideoPerformance(_videoPerformanceLogger.IsWrittingLog);
                if (_videoPerformanceLogger.IsWrittingLog)
                {
                    _videoPerformanceLogger.SetRTTVideoPerformanceFrameInfo(timestamp, dispId);
                }
            }
        }

        //update fps here
        public void OnVideoBenchmarkFPS(uint displayId,bool isFirstFrame)
        {
            if(BenchmarkObj == null)
            {
                return;
            }

            int srsTabRemoteIdx = _sessionDataModel.MultiMonitorInformation?.GetUIIdxByDisplayId(displayId) ?? 0;

            // On the first frame of a display, both the session controller and the benchmark are
            // told, and they are updated before the FPS counter for that same frame.
            if (isFirstFrame)
            {
                _sessionCtrl?.UpdateReceivedFirstFrame(srsTabRemoteIdx);

                BenchmarkObj.UpdateReceivedFirstFrameTick(srsTabRemoteIdx);
            }

            //fps
            BenchmarkObj.UpdateFps(srsTabRemoteIdx);
        }

        /// <summary>
        /// Handles notifications from a video container. This is async void, so callers are not
        /// made to wait for the awaited window swap below, and any exception escapes to the
        /// synchronization context.
        /// </summary>
        public async void OnVideoPlayerRequest(string uiKey, uint displayId, uint request, object param)
        {
            switch (request)
            {
                case (uint)VideoContainerRequest.READY:
                    CLogger.LOG_INFO(ModuleName, "[dispId:{0}][tab:{1}] Ready to play video,rdp:{2}", displayId, uiKey, _sessionDataModel.IsRDPPassthroughMode ? 1 : 0);

                    // The monitor menu targets this display only on a Mac remote after an explicit
                    // next-monitor click with an active display other than 0xFFFFFFFE. The click
                    // flag is consumed so the next READY falls back to the 0xFFFFFFF0 menu.
                    if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_MAC &&
                        _sessionDataModel.ActiveDisplayId != 0xFFFFFFFE &&
                        _nextMonitorClicked)
                    {
                        _nextMonitorClicked = false;
                        DetermineMonitorMenu(displayId);
                    }
                    else
                    {
                        DetermineMonitorMenu(0xFFFFFFF0);
                    }

                    EnableMonitorMenu(true);

                    // The keyboard lock sync fires once after 1000 ms; its handler kills its own
                    // timer.
                    SetTimer(IDT_KEYBOARD_TIMER, 1000, SyncKeyboardLockStatus);
                    
                    // Video performance logging starts 300000 ms (five minutes) after the video is
                    // ready.
                    SetTimer(6, 300000, StartVideoPerformanceLog);

                    if (Tabs.ContainsKey(uiKey))
                    {
                        TabInfo tab = Tabs[uiKey];
                        UpdateTabTitle(tab.ViewModel);
                        // IS_READY is set further down in this same case, so silent USB
                        // auto-redirect runs only on the first READY of the session.
                        if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatusFlag.IS_READY))
                        {
                            if (tab.ViewModel is TabRemote tr && _sessionDataModel.Preference.AutoRedirectDevices.Count > 0)
                            {
                                tr.CommandAction.Execute("RSRemoteUSBEnableSilently");
                            }
                        }
                    }

                    // For SOS sessions the loading view stays up while a UAC prompt is flagged.
                    // Other sessions clear the UAC flag, hide the loading view, and give focus to
                    // the first remote tab.
                    if (_sessionDataModel.BaseSetting.IsSos)
                    {
                        if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatusFlag.UAC_EXIST))
                        {
                            HideLoadingViewAndSelfMask();
                        }
                    }
                    else
                    {
                        if (_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatusFlag.UAC_EXIST))
                        {
                            CLogger.LOG_INFO(ModuleName, "UAC is existing(srs)");
                            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatusFlag.UAC_EXIST, false);
                        }
                        HideLoadingViewAndSelfMask();
                        if (Tabs.FindFirst(out TabRemote tabRemote))
                        {
                            tabRemote.OnSetFocus?.Invoke();
                        }
                    }

                    if (_sessionCtrl != null)
                    {
                        _sessionCtrl.StartRemoteOP(REMOTEOP_TYPE.CLIPBOARD2_OP);

                        // When the client flags demand it, a lock message with lparam 1 is sent
                        // right after the clipboard operation starts.
                        if (_sessionDataModel.BaseSetting.ClientFlagsObj.LockKeyboardMouseTouchpad)
                        {
                            CLogger.LOG_INFO(ModuleName, " lock srs kmt");
                            CommandMsg cmdToLockKMT = new CommandMsg();
                            cmdToLockKMT.msgType = CommandMsg.NET_MSG_KEYPRESS_RES;
                            cmdToLockKMT.wparam = (uint)lxmIrisMsg.ParamIndex.AdboeAVLock;
                            cmdToLockKMT.lparam = 1; // True
                            _sessionCtrl.SendCommandMessage(cmdToLockKMT);
                        }
                    }

                    if (!_sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(InSessionStatusFlag.IS_READY))
                    {
                        _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(InSessionStatusFlag.IS_READY, true);
                    }

                    // Display 0 is queried when no multi-monitor information exists; the decoder
                    // and renderer types are cached for that active display only.
                    uint activeDispId = 0;
                    if (_sessionDataModel.MultiMonitorInformation != null)
                    {
                        activeDispId = _sessionDataModel.MultiMonitorInformation.ActiveID;
                    }
                    _videoDecoderType = _mediaManager?.GetVideoDecoderType(activeDispId) ?? VIDEO_DECODER_TYPE.UNKNOWN;
                    _videoRendererType = _mediaManager?.GetVideoRenderingOption(activeDispId) ?? VIDEO_RENDERER_TYPE.UNKNOWN;

                    break;
                case (uint)VideoContainerRequest.RESOLUTION_CHANGED:

                    if (param == null)
                    {
                        CLogger.LOG_INFO(ModuleName, "[dispId:{0}][tab:{1}] Resolution changed to ??", displayId, uiKey);
                    }
                    else
                    {
                        // The unboxing cast assumes any non-null param is a Rectangle. X and Y
                        // become the tab's origin, and Width and Height its resolution.
                        Rectangle sizeVideo = (Rectangle)param;
                        {
                            bool tabFound = false;
                            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
                            {
                                if (tabVM.UIKey == uiKey)
                                {
                                    tabVM.Origin = new System.Drawing.Point(sizeVideo.X, sizeVideo.Y);
                                    tabVM.Resolution = new System.Drawing.Size(sizeVideo.Width, sizeVideo.Height);
                                    tabVM.CommandAction.Execute("RSResolutionChanged");
                                    tabFound = true;
                                }
                                return;
                            });

                            CLogger.LOG_INFO(ModuleName, "[dispId:{0}][tab:{3}] Resolution changed to {1}x{2}, origin:{4},{5}, found:{6}",
                                             displayId, sizeVideo.Width, sizeVideo.Height, uiKey, sizeVideo.X, sizeVideo.Y, tabFound ? 1 : 0);
                        }
                    }
                    break;
                case (uint)VideoContainerRequest.SPARE_VIDEO_WND:
                {
                    // The parameter is the window handle the container offers; the tab may answer
                    // with a different handle to use as the spare.
                    if ((param != null) && (param is IntPtr))
                    {
                        IntPtr srcAVBlockWnd = (IntPtr)param;

                        {
                            if (Tabs.FindByKeyAndType<TabRemote>(uiKey, out TabInfo tabInfo))
                            {
                                IntPtr hwnd = IntPtr.Zero;
                                // Without a window-change callback, IntPtr.Zero is registered as
                                // the spare window for this tab.
                                if ((tabInfo.ViewModel is TabRemote srcTabRemote) && (srcTabRemote.OnVideoWndChanged != null))
                                {
                                    hwnd = await srcTabRemote.OnVideoWndChanged(srcAVBlockWnd);
                                }

                                _mediaManager.SetSpareVideoWnd(uiKey, hwnd);
                            }
                        }
                    }
                    break;
                }
            }
        }
        #endregion IVideoSource

        #region ISrMediaListener
        public void OnVideoDecodedData(string uiKey, VIDEO_DATA_FORMAT_TYPE format, uint monitorIdx, IntPtr data, uint pitch, uint width, uint height)
        {
            // Starts true so that, with no recording manager at all, raw frame callbacks are also
            // turned off.
            bool isNotYetCallback = true;

            if (_recordingManager != null)
            {
                if (_recordingManager.AddVideo(uiKey, format, data, pitch, width, height, monitorIdx))
                {
                    isNotYetCallback = false;
                }
            }

            if (isNotYetCallback)
            {
                _mediaManager.CallbackRawData(uiKey, false); // no recorder took the frame: raw frames stop
            }
        }

        public bool IsSessionRecording(string uiKey)
        {
            // Without a recording manager, no tab counts as recording.
            return _recordingManager == null ? false : _recordingManager.IsRunning(uiKey);
        }

        #endregion ISrMediaListener

        public int GetVideoFPS()
        {
            if (_sessionCtrl == null || _sessionDataModel == null)
            {
                return 0;
            }
            // Relay and LAN connections keep separate FPS preferences, and a missing controller or
            // data model yields 0.
            return _sessionCtrl.IsRelayConnection() ? _sessionDataModel.Preference.RelayFPS : _sessionDataModel.Preference.LanFPS;
        }

        public void OnVideoResolutionChanged(string uiKey, int width, int height)
        {
            if (_recordingManager != null)
            {
                // The recorder is paused before resuming with the new width and height, so frames
                // of the old size are not mixed with the new one.
                _recordingManager.Pause(uiKey);
                _recordingManager.Resume(uiKey, width, height);
            }
        }

        public void SendVideoAck(uint displayId, bool newFrame = false)
        {
            if (_sessionCtrl != null)
            {
                // 0xFFFFFFF0 means no override. After a single-tab resume sets ForceSingleVideoAck
                // to 1, an ack for display 3, for example, is sent for display 1.
                if (ForceSingleVideoAck != 0xFFFFFFF0)
                {
                    displayId = ForceSingleVideoAck;
                }
                _sessionCtrl?.SendVideoAck(newFrame, displayId);
            }
        }

        public string GetBenchmarkDebugString(uint displayId)
        {
            // The debug string is indexed by UI position, not display ID, and is null when no
            // benchmark object exists.
            int srsMonitorIdx = _sessionDataModel.MultiMonitorInformation?.GetUIIdxByDisplayId(displayId) ?? 0;
            return BenchmarkObj?.GetDebugString(srsMonitorIdx);
        }

        public void ShowWatermark(string uiKey)
        {
            // _sessionCtrl is dereferenced without a null check, so this relies on a live session
            // controller; a null watermark means nothing is drawn.
            solmetix.Cloud.ApiResultServiceGet.ServiceGetResultData.ApiResultServiceToken.WatermarkInfo info = _sessionCtrl.GetWatermark();
            if (info == null)
            {
                return;
            }

            if (Tabs.FindByKeyAndType<TabRemote>(uiKey, out TabInfo tabInfo))
            {
                (tabInfo.ViewModel as TabRemote)?.InitWatermark(info);
            }
        }

        public void OnSetVideoPerformanceFrameInfo(uint timestamp, long diff)
        {
            if (_videoPerformanceLogger != null)
            {
                _videoPerformanceLogger.SetSRCVideoPerformanceFrameInfo(timestamp, diff);
            }
        }

        public App GetApp()
        {
            return base.CurrentApp;
        }

        private void StopVideoDispatching()
        {
            // From now on DispatchVideoData parks every frame in the media manager's pool until
            // ResumeVideoDispatching runs.
            _stopVideoDispatching = true;
        }

        private void ResumeVideoDispatching()
        {
            var tabs = Tabs.GetTabCollection<IVideoPlay>();
            // With one video tab, pooled frames for all displays are pulled into that tab, and
            // acks are pinned to display 1 through ForceSingleVideoAck.
            if(tabs.Count() == 1)
            {
                var tab = tabs.First();
                ForceSingleVideoAck = 1;
                _mediaManager.PullFromPool(0xFFFFFFF0, tab.UIKey); //all displayId
                _sessionCtrl?.SendVideoAck(true, 1);
            }
            else
            {
                // With several tabs, each tab pulls the frames for its own display, then a
                // new-frame ack goes to every display in the TMM mode list, if that list is
                // available.
                foreach(ITabBase tab in tabs)
                {
                    _mediaManager.PullFromPool(((IVideoPlay)tab).DisplayId, tab.UIKey);
                }
                if(_sessionDataModel.MultiMonitorInformation.GetTMMModeList(out var idList))
                {
                    foreach(uint displayId in idList)
                    {
                        _sessionCtrl?.SendVideoAck(true, displayId);
                    }
                }
            }
            // The flag is cleared only after the pools are drained and the acks sent, so until
            // then incoming frames keep going to the pool.
            _stopVideoDispatching = false;
        }

        public void DispatchVideoData(byte[] data, int len, uint timestamp, uint displayId, int multiVideoType)
        {
            if(_stopVideoDispatching)
            {
                _mediaManager.PushToPool(data, len, timestamp, displayId, (uint)multiVideoType);
                return;
            }

            lock (_lockVideoDataListeners)
            {
                // With exactly one registered display, frames go to that display's first listener
                // whatever displayId the frame carries.
                if (_videoDataListeners.Count() == 1)
                {
                    var valueList = _videoDataListeners.First().Value;
                    valueList.First().OnVideoDataReceived(data, len, timestamp, displayId, multiVideoType);
                    return;
                }
                if (_videoDataListeners.ContainsKey(displayId))
                {
                    foreach (var renderer in _videoDataListeners[displayId])
                    {
                        renderer.OnVideoDataReceived(data, len, timestamp, displayId, multiVideoType);
                    }
                }
                else
                {
                    // Frames for a display with no listener are pooled rather than dropped, so a
                    // view registered later can pull them.
                    _mediaManager.PushToPool(data, len, timestamp, displayId, (uint)multiVideoType);
                }
            }
        }

        /// <summary>
        /// Always returns 1. It records how long the frame took since UpdateVideoTimeStamp stored
        /// its receive tick, then publishes the frame timestamp for GetCurrentVideoTimeStamp.
        /// </summary>
        private int UpdateVideoRTT()
        {
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableAVSync)
            {
                BenchmarkObj?.UpdateRttAck();
            }

            // Unsigned subtraction keeps the difference correct across a TickCount wrap; for
            // example, a receive tick of 4294967290 and a current tick of 4 give 10.
            _videoTimeInfo.Video_Proc_MS = (uint)Environment.TickCount - _videoTimeInfo.Video_Rcv_MS;

            _videoTimeInfo.Video_MS = _videoTimeInfo.Video_Timestamp;

            return 1;
        }

        /// <summary>
        /// Returns 1 only when AV sync is enabled and the timestamp's low bit is set (for example,
        /// 1001 gives 1 and 1000 gives 0). The timestamp and receive tick are stored on every frame
        /// while AV sync is on.
        /// </summary>
        private int UpdateVideoTimeStamp(uint timestamp)
        {
            int rc = 0;

            if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableAVSync)
            {
                if ((timestamp & 0x01) == 0x01)
                {
                    rc = 1;
                }

                _videoTimeInfo.Video_Timestamp = timestamp;
                _videoTimeInfo.Video_Rcv_MS = (uint)Environment.TickCount;
            }

            return rc;
        }

        public uint GetCurrentVideoTimeStamp()
        {
            // Holds the last timestamp published by UpdateVideoRTT, so it advances only on frames
            // that passed the low-bit check.
            return _videoTimeInfo.Video_MS;
        }

        public void UpdateVideoSize(string uiKey)
        {
            if (_mediaManager != null)
            {
                _mediaManager.UpdateVideoSize(uiKey);
            }
        }

        //------------------------------------------------------------------------------
        #region VideoSetting
        private void DetermineFpsMenu()
        {
            // Both the data model and the controller are needed: the connection type picks the FPS
            // rules, and the model holds the preferences.
            if (_sessionDataModel == null || _sessionCtrl == null)
            {
                CLogger.LOG_ERR(ModuleName, "Session's not ready yet");
                return;
            }

            bool ShowOptimized = false;
            bool ShowUltraHigh = false;
            bool ShowTubo = false;

            bool isSosSession = _sessionDataModel.BaseSetting.IsSos;

            if (_sessionCtrl.IsRelayConnection())
            {
                // No Optimized FPS in Relay
                ShowOptimized = false;

                if (_sessionDataModel.TeamFeaturesInfo != null && _sessionDataModel.TeamFeaturesInfo.IsShowUltraHighFps(TeamTypeCode.Max, isSosSession))
                {
                    ShowUltraHigh = true;
                }
                else
                {
                    ShowUltraHigh = false;
                }

                // A relay FPS of 0 means unset; it is set to 30 and pushed through SwitchFps
                // before the menu is built.
                if (_sessionDataModel.Preference.RelayFPS == 0)
                {
                    _sessionDataModel.Preference.RelayFPS = 30;
                    SwitchFps(30);
                    CLogger.LOG_INFO(ModuleName, string.Format("Set initial FPS to {0}(relay)", _sessionDataModel.Preference.RelayFPS));
                }
            }
            else
            {
                if (_sessionDataModel.Preference.LanFPS == 0)
                {
                    // On LAN an unset FPS becomes 61, the value the menu below maps to
                    // OptimizedFrameRate.
                    _sessionDataModel.Preference.LanFPS = 61;
                    SwitchFps(61);
                    CLogger.LOG_INFO(ModuleName, string.Format("Set initial FPS to {0}(LAN)", _sessionDataModel.Preference.LanFPS));
                }

                ShowOptimized = true;
                ShowUltraHigh = true;
            }

            if (_sessionDataModel.TeamFeaturesInfo != null)
            {
                if (_sessionDataModel.TeamFeaturesInfo.IsShowTurboFps(TeamTypeCode.Max, isSosSession))
                {
                    ShowTubo = true;
                }
            }

            // A trial marked ShowTrial makes the ultra-high and turbo items visible even when the
            // connection or team features would hide them.
            if (_sessionDataModel.GetTrialFeatures()[(int)SessionDataModel.TrialFeatureType.VideoUltraHighFPS] == SessionDataModel.TrialType.ShowTrial)
            {
                ShowUltraHigh = true;
            }

            if (_sessionDataModel.GetTrialFeatures()[(int)SessionDataModel.TrialFeatureType.VideoTurbo240FPS] == SessionDataModel.TrialType.ShowTrial)
            {
                ShowTubo = true;
            }

            // The remote side's FPS setting, when present, takes priority over the local relay or
            // LAN preference.
            Int32 fps = _sessionDataModel.SRSSetting != null ? _sessionDataModel.SRSSetting.FPS.Value : (_sessionCtrl.IsRelayConnection() ? _sessionDataModel.Preference.RelayFPS : _sessionDataModel.Preference.LanFPS);

            Tabs.IterateTabAndDo<TabRemote>((tr) =>
            {
                tr.FpsOptimizedMenuItem.IsVisible = ShowOptimized ? Visibility.Visible : Visibility.Collapsed;
                tr.FpsUltraHighMenuItem.IsVisible = ShowUltraHigh ? Visibility.Visible : Visibility.Collapsed;
                tr.FpsTurboMenuItem.IsVisible = ShowTubo ? Visibility.Visible : Visibility.Collapsed;

                foreach (ToolMenuItem item in tr.FpsOverviewMenuItem.Children)
                {
                    if (item.RadioGroup == "FrameRate")
                    {
                        // Only the first matching radio item is checked. For example, fps 45
                        // checks HighFrameRate and 61 checks OptimizedFrameRate, while a value
                        // such as 100 matches no item and nothing is checked.
                        if ((item.ModelName == "LowFrameRate" && fps < 15) ||
                            (item.ModelName == "MediumFrameRate" && fps >= 15 && fps < 30) ||
                            (item.ModelName == "HighFrameRate" && fps >= 30 && fps < 60) ||
                            (item.ModelName == "UltraHighFrameRate" && fps == 60) ||
                            (item.ModelName == "OptimizedFrameRate" && fps == 61) ||
                            (item.ModelName == "TurboFrameRate" && fps == 240))
                        {
                            item.IsChecked = true;
                            break;
                        }
                    }
                }

                tr.SetFpsOverviewTitle(fps);
            }
            );
        }
        #endregion
        //------------------------------------------------------------------------------

        #region Toolbar Actions

        private void SendCtrlAltDelMsg()
        {
            ERROR_RESULT result = _sessionCtrl?.SendCtrlAltDelMsg() ?? ERROR_RESULT.ERROR_UNKNOWN;
            if (result != ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_INFO(ModuleName, "Failed to send CAD ({0})", result);
            }
        }

        #region TIMER ID 0
        private void SyncKeyboardLockStatus()
        {
            // The timer is killed first, so this sync runs once per SetTimer call even when it
            // returns early.
            KillTimer(IDT_KEYBOARD_TIMER);

            // Lock-key state is not sent when remote control is disabled or the session is
            // view-only.
            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled ||
                _sessionDataModel.IsViewOnlyModeOn())
            {
                return;
            }

            lxmIrisMsg.SyncKeyboardLock flags = (lxmIrisMsg.SyncKeyboardLock)0;
            // Each lock key always sends either its On or its Off bit, so the remote side gets an
            // explicit state for all three keys rather than just the toggled ones.
            if (Keyboard.GetKeyStates(Key.CapsLock) == KeyStates.Toggled)
            {
                flags |= lxmIrisMsg.SyncKeyboardLock.CapslockOn;
            }
            else
            {
                flags |= lxmIrisMsg.SyncKeyboardLock.CapslockOff;
            }
            if (Keyboard.GetKeyStates(Key.NumLock) == KeyStates.Toggled)
            {
                flags |= lxmIrisMsg.SyncKeyboardLock.NumlockOn;
            }
            else
            {
                flags |= lxmIrisMsg.SyncKeyboardLock.NumlockOff;
            }
            if (Keyboard.GetKeyStates(Key.Scroll) == KeyStates.Toggled)
            {
                flags |= lxmIrisMsg.SyncKeyboardLock.ScrolllockOn;
            }
            else
            {
                flags |= lxmIrisMsg.SyncKeyboardLock.ScrolllockOff;
            }
            if (_sessionCtrl != null)
            {
                CommandMsg cmdMsg = new CommandMsg();
                cmdMsg.pluginID = PluginMsg.INPUT_DISPATCHER_ID;
                cmdMsg.msgType = CommandMsg.NET_MSG_KEYPRESS_RES;
                cmdMsg.wparam = (uint)lxmIrisMsg.ParamIndex.SyncKeyboardLock;
                cmdMsg.lparam = (uint)flags;
                _sessionCtrl?.SendCommandMessage(cmdMsg);
            }
        }
        #endregion /TIMER ID 0

        private void EnableBlankScreen()
        {
            // Stays false on every refusal path and whenever no streamer info is available, so the
            // menu is reset to the current state. After a successful request, the menu is left for
            // a later update.
            bool setBlankMenuOnly = false;

            if (_sessionCtrl != null && _sessionCtrl.GetStreamerInfo(out StreamerInfo streamerInfo))
            {
                // The checks run in order: a Windows remote in an SOS session, missing remote
                // settings, unmet criteria, then a policy-set preference. Each refusal shows its
                // own message box.
                if (_sessionDataModel.BaseSetting.IsSos &&
                    streamerInfo.Info.Extra_Info?.OS == DEV_TYPE.DEV_TYPE_WINDOWS)
                {
                    ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_BLANK_SCREEN, Resources.IDS_TOOLBAR_MSG_BS_NOT_SUPPORT_SOS, ModalMsgBoxType.Common);
                }
                else if (_sessionDataModel.SRSSetting == null)
                {
                    string what = string.Format(StringSources.IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT, Resources.IDS_TOOLBAR_ACT_BLANK_SCREEN);
                    ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_BLANK_SCREEN, what, ModalMsgBoxType.Common);
                }
                else if (_sessionDataModel.SRSSetting.CanEnableBlankScreen != 1)
                {
                    ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_BLANK_SCREEN, Resources.IDS_TOOLBAR_MSG_BS_CRITERIA_UNMET, ModalMsgBoxType.Common);
                }
                else if (_sessionDataModel.SRSSetting.PrefBlankScreen != null)
                {
                    ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_BLANK_SCREEN, Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_DESC, ModalMsgBoxType.Common);
                }
                else
                {
                    // The request asks for the opposite of the current state: BlankScreen 1 asks
                    // to turn it off, and any other value asks to turn it on.
                    bool flag_on = (_sessionDataModel.SRSSetting.BlankScreen == 1) ? false : true;
                    ERROR_RESULT rc = _sessionCtrl.EnableBlankScreen(flag_on);

                    setBlankMenuOnly = true;

                    CLogger.LOG_INFO(ModuleName, "{0} request srs to turn blank screen ({1}) rc({2})", _sessionDataModel.DumpLogPrefix, flag_on, (int)rc);
                }
            }

            if (!setBlankMenuOnly)
            {
                SetBlankScreenMenuState();
            }
        }

        private void SetBlankScreenMenuState()
        {
            // The blank-screen item is enabled only when remote control is allowed and view-only
            // mode is off. It is checked only when the remote setting reports 1; with no remote
            // settings it shows unchecked.
            bool enable = _sessionDataModel.BaseSetting.ClientFlagsObj.IsRemoteControlEnabled && !_sessionDataModel.IsViewOnlyModeOn();
            bool isChecked = (_sessionDataModel.SRSSetting?.BlankScreen == 1);

            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                tabVM.SetBlankScreenMenu(enable, isChecked);
                return;
            });
        }
        #endregion /Toolbar Actions
    }
}
