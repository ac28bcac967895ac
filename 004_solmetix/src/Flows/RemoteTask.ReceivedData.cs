/*
 * Handles what the remote session sends back to a remote-control task: audio quality format and
 * menu state, remote microphone format and status, clipboard and file-copy data in both
 * directions, cursor images, print jobs, data-channel command replies, reporting queries, file
 * drag messages and remote USB operation messages. Most handlers first test client capability
 * flags, aggregate permission flags and user preferences in _sessionDataModel, and return with a
 * log line when one fails. Handlers that pass either update session state and the open tabs, or
 * forward data through _sessionCtrl or the V3 sockets. State kept across calls includes
 * _remoteMicMgr and _remoteMicStatus, which OnReceiveRemoteMicFormat and OnRemoteMicStatus share,
 * the _remotePrintTasks queue keyed by file name, and _dataObject with
 * _taskSendDragInfoCompletionSource for drag replies.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using common.IPC;
using solmetix.Common;
using solmetix.Communication;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Sessions.Kibana;
using solmetix.SrDataCh;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.SessionPreference;
using AlbeNix;
using WinForms = System.Windows.Forms;
using System.Text.Json.Nodes;
using TcpPacketType = solmetix.Sessions.TCP_PACKET_TYPE;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask,
                                      IPCListener,
                                      IRemoteControl,
                                      ISessionCtrlListener,
                                      IVideoSource,
                                      IRemotePrintListener,
                                      IVideoRecord,
                                      IRemoteMicMgr,
                                      IDataBindingNotification,
                                      IStreamWrapperListener,
                                      IVoiceChatMgr,
                                      IRemoteUsbSocketListener,
                                      ICameraSourceListener
    {
        #region IRemoteControl

        /// <summary>
        /// Applies the remote's audio format. It initializes the player, maps the bitrate to a menu
        /// option and shows that option on every remote tab. On the first format of the session, if
        /// the user's saved choice differs, a background task puts that choice back about a second
        /// later. Example: saved HIGH, remote reports MEDIUM. The menus first show MEDIUM, then the
        /// task sets HIGH again and runs the "RSAudioQuality" command.
        /// </summary>
        public void OnReceiveAudioQualityFmt(AudioQualityFmt audioQualityFmt)
        {
            CLogger.LOG_INFO(ModuleName, "-- Audio2 --\n{0}\n", audioQualityFmt.Dump());

            InitAudioPlayer(null, audioQualityFmt);

            SessionPreference.AudioQuality.AudioQualityOption option;
            // A bitrate that maps to no option leaves the preference and the menus as they are;
            // only the player has been reinitialized.
            if (SessionPreference.AudioQuality.BitrateToOption(audioQualityFmt.bitrate, out option))
            {
                // The Audio2FmtInitialized flag limits the restore check to the first format that
                // maps; later formats only update the menus.
                if (!IsInSessionFlagOn(InSessionStatusFlag.Audio2FmtInitialized))
                {
                    SetInSessionFlag(InSessionStatusFlag.Audio2FmtInitialized, true);
                    // Read here, before the assignment below overwrites qualityOption with the
                    // remote's value, so the task can write the user's choice back.
                    var preferredAudioOption = _sessionDataModel.Preference.AudioQualitySettings.qualityOption;
                    if (preferredAudioOption != option)
                    {
                        // The task is discarded and runs on the thread pool, so this method
                        // returns at once and the menus below show the remote's option first.
                        _ = Task.Run(async () =>
                            {
                                // With no remote tab open nothing is restored, and the preference
                                // keeps the remote's option.
                                if (Tabs.FindFirst(out TabRemote tr))
                                {
                                    await Task.Delay(1000);
                                    CLogger.LOG_INFO(ModuleName, "[Audio2] Restore to {0}", (int)preferredAudioOption);
                                    _sessionDataModel.Preference.AudioQualitySettings.qualityOption = preferredAudioOption;
                                    tr.SetAudioQualityMenu(true, _sessionDataModel.Preference.AudioQualitySettings);
                                    tr.CommandAction.Execute("RSAudioQuality");
                                }
                            });
                    }
                }

                _sessionDataModel.Preference.AudioQualitySettings.qualityOption = option;

                // Runs on the calling thread, unlike OnReceiveAudioQualityMenuChange, which
                // marshals to the dispatcher.
                Tabs.IterateTabAndDo((TabRemote tabVM) =>
                {
                    tabVM.SetAudioQualityMenu(true, _sessionDataModel.Preference.AudioQualitySettings);
                });
            }
        }

        /// <summary>
        /// Whatever isEnable says, this forces the option to MEDIUM and marks the menu disabled.
        /// isEnable only decides whether each tab shows the limited-function banner.
        /// </summary>
        public void OnReceiveAudioQualityMenuChange(bool isEnable)
        {
            _sessionDataModel.Preference.AudioQualitySettings.qualityOption = SessionPreference.AudioQuality.AudioQualityOption.MEDIUM;
            _sessionDataModel.Preference.AudioQualitySettings.isMenuDisabled = true;

            // Invoke is synchronous, so the caller waits until every remote tab has been updated.
            App.Current.Dispatcher.Invoke(() =>
                {
                    Tabs.IterateTabAndDo((TabRemote tabVM) =>
                    {
                        // Show Limited description banner when AudioQuality feature is disabled.
                        tabVM.SetLimitedAlert(TabRemote.LimitedFunctions.AudioQuality, !isEnable);
                        tabVM.SetAudioQualityMenu(true, _sessionDataModel.Preference.AudioQualitySettings);
                    });
                });
        }

        /// <summary>
        /// Only the first format creates the mic manager. Later formats are logged but do not
        /// change its rate or frame size. Init is not called here; OnRemoteMicStatus calls it when
        /// the status becomes READY.
        /// </summary>
        public void OnReceiveRemoteMicFormat(AudioFormat format)
        {
            CLogger.LOG_INFO(ModuleName, string.Format("OnReceiveRemoteMicSample - sample:{0} bitspersample:{1} framesize:{2}",
                         format.sample, format.bitspersample, format.framesize));

            if (_remoteMicMgr == null)
            {
                _remoteMicMgr = new RemoteMicMgr(this);
                // Mono is fixed here and is not taken from the format.
                _remoteMicMgr.Channel = 1;
                _remoteMicMgr.SampleRate = (int)format.sample;
                _remoteMicMgr.FrameSize = format.framesize;
                _remoteMicMgr.Mute = false;
            }
        }

        /// <summary>
        /// Sends local clipboard content to the remote. Type 13 is clipboard data and type 15 is
        /// file clipboard data; any other type is ignored without a log. Nothing happens while sync
        /// is off in preferences or when there is no session control.
        /// </summary>
        public void ClipboardSync(SessionClipboardData clipboardData)
        {
            if (_sessionDataModel.Preference.EnableClibpardSync == false)
            {
                return;
            }

            if (_sessionCtrl == null)
            {
                return;
            }

            // Type 13 needs all of these: clipboard support in the client flags, both the
            // ClipboardCustomer and CopyClipboardToRemote permissions, and both the sync and
            // upstream preferences.
            if (clipboardData.Type == 13)
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportClipboard == false)
                {
                    CLogger.LOG_INFO(ModuleName, "[{0}] Not support clipboard request", _sessionDataModel.DumpLogPrefix);
                    return;
                }

                if (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermissionFlags.ClipboardCustomer) == false ||
                    _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermissionFlags.CopyClipboardToRemote) == false)
                {
                    CLogger.LOG_INFO(ModuleName, "[{0}] Clipboard l2r not support", _sessionDataModel.DumpLogPrefix);
                    return;
                }

                if (_sessionDataModel.Preference.EnableClibpardSync == false ||
                    _sessionDataModel.Preference.ClipboardSyncUpstream == false)
                {
                    CLogger.LOG_INFO(ModuleName, "[{0}] Clipboard l2r disabled", _sessionDataModel.DumpLogPrefix);
                    return;
                }

                // When clipboard2 is supported and its remote op is alive, ClipboardChanged takes
                // over and the legacy send below is skipped. If the op is not alive, the code
                // falls back to the legacy path.
                if (_sessionDataModel.IsSupportClipboard2())
                {
                    if (_sessionCtrl.IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
                    {
                        // the local clipboard has changed: clipboard2 sends it
                        ClipboardChanged();
                        return;
                    }
                }

                // Data holds hex text, so it is turned back into bytes before it is sent together
                // with the server key.
                _sessionCtrl.SyncClipboardDataFromMain(clipboardData.ServerKey, clipboardData.Data.ToHexArray());
            }
            else if (clipboardData.Type == 15)
            {
                // Any exception from the checks, the hex conversion or the send is logged and
                // swallowed, so a bad file payload never reaches the caller.
                try
                {
                    if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileCP == false)
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] Not support fileCP request",
                                         _sessionDataModel.DumpLogPrefix);
                        return;
                    }

                    // The send goes ahead only when the FileQueueTransferDisable permission flag
                    // is on; when it is off, the method logs and returns.
                    if (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj
                        .IsFlagOn((uint)AggregatePermissionFlags.FileQueueTransferDisable) == false)
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0} [FilePush] Not support due to file status disabled.",
                            _sessionDataModel.DumpLogPrefix);
                        return;
                    }

                    _sessionCtrl.SyncClipboardFileDataFromMain(clipboardData.ServerKey, clipboardData.Data.ToHexArray());
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(ModuleName, ex.Message);
                }
            }
        }

        /// <summary>
        /// Forwards remote clipboard bytes to the main side as a legacy CB2 message. The message is
        /// three sends on _srcV3Socket: a TCP packet header typed PACKET_TYPE_CB2, an 8-byte FTC
        /// header, then a UTF-8 JSON body holding a type-13 SessionClipboardData with the bytes as
        /// hex. The FTC header carries the body length, so the three sends must stay in this order.
        /// </summary>
        public void OnReceiveClipboardInfo(byte[] data)
        {
            // View-only sessions, missing clipboard support, a missing ClipboardCustomer or
            // CopyPasteRemoteToClient permission, or sync or downstream preferences turned off
            // each stop the forward.
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Not support fileCP request(view only)", _sessionDataModel.DumpLogPrefix);
                return;
            }
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportClipboard == false)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Not support clipboard request", _sessionDataModel.DumpLogPrefix);
                return;
            }

            if (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermissionFlags.ClipboardCustomer) == false ||
                _sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn((uint)AggregatePermissionFlags.CopyPasteRemoteToClient) == false)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Not support copy/paste r2l request", _sessionDataModel.DumpLogPrefix);
                return;
            }

            if (_sessionDataModel.Preference.EnableClibpardSync == false ||
                _sessionDataModel.Preference.ClipboardSyncDownstream == false)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] clipboard r2l disabled", _sessionDataModel.DumpLogPrefix);
                return;
            }

            // While the clipboard2 op is alive it carries remote clipboard changes itself, so
            // nothing is sent here and the call is not logged.
            if (_sessionDataModel.IsSupportClipboard2())
            {
                if (_sessionCtrl.IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
                {
                    return;
                }
            }

            SessionClipboardData clipboardData = new SessionClipboardData(null);
            clipboardData.ServerKey = _sessionDataModel.BaseSetting.SrsUUID;
            clipboardData.Type = 13;
            clipboardData.Data = data.ToHexString();
            byte[] sendBytes = Encoding.UTF8.GetBytes(clipboardData.ToJsonString());

            TcpPacketHeader tcpHeader = new TcpPacketHeader();
            tcpHeader.packetType = (byte)TcpPacketType.PACKET_TYPE_CB2;
            // The buffer is sized from the marshalled struct layout. The same buffer is filled by
            // Read and then sent, so its length must match the header size.
            byte[] header = new byte[Marshal.SizeOf(typeof(TcpPacketHeader))];
            tcpHeader.Read(header, 0, header.Length);
            _srcV3Socket.SendV3CB2Data(header, header.Length);

            FTCHeader ftcHeader = new FTCHeader();
            // The body is the whole JSON text and carries no separate data part. Example: a
            // 120-byte JSON body gives JsonLength 0 and DataLength 120.
            ftcHeader.JsonLength = 0;
            ftcHeader.DataLength = (uint)sendBytes.Length;
            // This header uses a fixed 8-byte buffer rather than a Marshal-derived size.
            byte[] ftc = new byte[8];
            ftcHeader.Read(ftc, 0, ftc.Length);

            CLogger.LOG_DEBUG(ModuleName, string.Format("[CB1] Sync to main, json size: {0}, data size: {1}", ftcHeader.JsonLength, ftcHeader.DataLength));
            _srcV3Socket.SendV3CB2Data(ftc, ftc.Length);
            string dumpStr = Encoding.UTF8.GetString(sendBytes);
            CLogger.LOG_DEBUG(ModuleName, "[CB1] " + dumpStr);
            _srcV3Socket.SendV3CB2Data(sendBytes, sendBytes.Length);
        }

        /// <summary>
        /// Accepts a file-copy description from the remote and passes it to SetFileCpInfo. Before
        /// that it must pass these checks: not view-only, clipboard and file-copy support present,
        /// and the FilePullClientDirectionDisable permission flag on. When the flag is off, the
        /// method logs and returns.
        /// </summary>
        public void OnReceiveClipboardFileInfo(string strInfo)
        {
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Not support fileCP request(view only)", _sessionDataModel.DumpLogPrefix);
                return;
            }
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportClipboard == false)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Not support clipboard request", _sessionDataModel.DumpLogPrefix);
                return;
            }
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileCP == false)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Not support File CP request", _sessionDataModel.DumpLogPrefix);
                return;
            }
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj
                .IsFlagOn((uint)AggregatePermissionFlags.FilePullClientDirectionDisable) == false)
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Not support file request due to disable", _sessionDataModel.DumpLogPrefix);
                return;
            }

            SetFileCpInfo(strInfo);
        }

        /// <summary>
        /// Builds the remote cursor from a payload made of an 8-byte CursorHeader followed by image
        /// bytes that Bitmap can decode. The image is scaled by the DPI factor and the header
        /// hotspot is applied. View-only sessions skip this entirely.
        /// </summary>
        public void OnReceiveCursorInfo(byte[] data)
        {
            if (_sessionDataModel.IsViewOnlyModeOn())
            {
                return;
            }

            int headerSize = 8;
            // The check is >=, so a payload of exactly 8 bytes, which has a header and no image,
            // is rejected. A 108-byte payload leaves 100 image bytes.
            if (headerSize >= data.Length)
            {
                CLogger.LOG_ERR(ModuleName, "Cursor info len {0} < sizeof(header)({1}",
                                data.Length, headerSize);
                return;
            }

            CLogger.LOG_DEBUG(ModuleName, " srs cursor changed");

            using (var stream = new MemoryStream())
            {
                CursorHeader hdr = new CursorHeader();
                // Fills hdr from the first 8 bytes so the hotspot can be read below.
                hdr.Write(data, 0, headerSize);

                stream.Write(data, headerSize, data.Length - headerSize);
                // The stream has to be rewound after writing, or Bitmap would start reading at the
                // end.
                stream.Seek(0, SeekOrigin.Begin);


                using Bitmap bmap = new Bitmap(stream);

                // The cast truncates. Example: a 32x32 image at DPIScale 1.5 becomes 48x48, and a
                // 33-pixel side at 1.25 gives 41.25, which becomes 41.
                int desiredWidth = (int)(bmap.Width * _sessionDataModel.BaseSetting.SystemInformation.DPIScale);
                int desiredHeight = (int)(bmap.Height * _sessionDataModel.BaseSetting.SystemInformation.DPIScale);

                // A negative ShowLocalCursorAccount defers to the ShowLocalCursor preference, a
                // positive value always applies the cursor, and zero never does.
                if (_sessionDataModel.Preference.ShowLocalCursorAccount < 0 && _sessionDataModel.Preference.ShowLocalCursor ||
                    _sessionDataModel.Preference.ShowLocalCursorAccount > 0)
                {
                    _sessionDataModel.RemoteCursor = bmap.CreateResizedCursor(desiredWidth, desiredHeight, (int)hdr.HotspotX, (int)hdr.HotspotY);
                }

                // Runs whether or not RemoteCursor was replaced, so when the condition fails the
                // spare gets the previous cursor.
                _sessionDataModel.SpareRemoteCursor = _sessionDataModel.RemoteCursor;
            }
        }

        /// <summary>
        /// Queues a remote print job keyed by file name. A job whose name is empty, or already
        /// queued, is rejected with a log. The SupportFileTransfer2 flag decides whether
        /// RemotePrint is told to use a JSON header.
        /// </summary>
        public void OnReceivePrintInfo(byte[] data, string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                CLogger.LOG_ERR(ModuleName, "Unknown file name...");
                return;
            }

            if (_remotePrintTasks.ContainsKey(fileName))
            {
                CLogger.LOG_ERR(ModuleName, "Task {0} is already in queue..", fileName);
                return;
            }

            bool jsonForHeader = _sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileTransfer2;
            // The TryAdd result is discarded. A name stays blocked from requeueing for as long as
            // its entry remains in _remotePrintTasks.
            _ = _remotePrintTasks.TryAdd(fileName, new RemotePrint(data, fileName, jsonForHeader, this));
        }

        /// <summary>
        /// Tracks the remote microphone status. Once the stored status is NO_SUBSCRIPT, every later
        /// status is ignored here. A READY status with an existing mic manager triggers Init, and a
        /// failed Init turns the status into INIT_FAIL. The UI is refreshed before any error box
        /// appears.
        /// </summary>
        public void OnRemoteMicStatus(IRISCommand.MICROPHONE_STATUS status)
        {
            if (_remoteMicStatus == IRISCommand.MICROPHONE_STATUS.NO_SUBSCRIPT)
            {
                CLogger.LOG_INFO(ModuleName, "Skip to handle remote mic status due to no subscription.");
                return;
            }

            CLogger.LOG_INFO(ModuleName, string.Format("MICROPHONE STATUS {0} >> {1}", _remoteMicStatus, status));
            _remoteMicStatus = status;

            if (_remoteMicStatus == IRISCommand.MICROPHONE_STATUS.READY && _remoteMicMgr != null)
            {
                if (!_remoteMicMgr.Init())
                {
                    _remoteMicStatus = IRISCommand.MICROPHONE_STATUS.INIT_FAIL;
                }
            }

            UpdateRemoteMicUI();

            // This covers both a failed Init above and an INIT_FAIL status sent directly by the
            // remote.
            if (_remoteMicStatus == IRISCommand.MICROPHONE_STATUS.INIT_FAIL)
            {
                var desc = string.Format(Resources.IDS_MSG_COMMON_ACTION_FAILED_DEFAULT, Resources.IDS_TOOLBAR_REMOTE_MIC);
                ShowModalMessageBox(Resources.IDS_TOOLBAR_REMOTE_MIC,
                                    desc,
                                    ModalMsgBoxType.Common);
            }
        }

        public void OnReceiveChatData(string msg)
        {
        }

        /// <summary>
        /// Frame info is dropped when no performance logger exists.
        /// </summary>
        public void OnReceiveSRSVideoFrameInfo(VideoPerformanceFrameInfo videoPerformanceFrameInfo)
        {
            if (_videoPerformanceLogger != null)
            {
                _videoPerformanceLogger.SetSRSVideoPerformanceFrameInfo(videoPerformanceFrameInfo);
            }
        }

        public void OnBenchmarkLog(string msg)
        {
            if (_videoPerformanceLogger != null)
            {
                // Prefixes local wall-clock time with milliseconds, for example "14:03:07.250, "
                // followed by the message.
                var combinedMsg = string.Format(DateTime.Now.ToString("HH:mm:ss.fff") + ", " + msg);
                _videoPerformanceLogger.WriteVideoLog(VIDEOLOG_TYPE.BENCHMARK, combinedMsg);
            }
        }

        /// <summary>
        /// Routes a data-channel reply by command name to its handler. A missing Code is passed on
        /// as CODE_NULL, and commands other than the four listed are ignored.
        /// </summary>
        public void OnHandleDataChCommand(DataChCommand cmd)
        {
            if (cmd.Command == DataChCommand.DATACH_CMMD_REBOOT)
            {
                HandleDataChCommandResponseReboot(cmd.Code ?? (int)StatusCode.CODE_NULL,
                                                  cmd.Message,
                                                  cmd.AutoLoginAccount);
            }
            else if (cmd.Command == DataChCommand.DATACH_CMMD_SOS_SWITCH_USER)
            {
                HandleDataChCommandResponseSwitchUser(cmd.Code ?? (int)StatusCode.CODE_NULL,
                                                      cmd.Message);
            }
            else if (cmd.Command == DataChCommand.DATACH_CMMD_SOS_ELEVATE_PRIVILEGE)
            {
                HandleDataChCommandResponseElevatePrivilege(cmd.Code ?? (int)StatusCode.CODE_NULL,
                                                      cmd.Message);
            }
            else if (cmd.Command == DataChCommand.DATACH_CMMD_RDP_DISCONNECT)
            {
                HandleDataChCommandRDPDisconnect(cmd.Code ?? (int)StatusCode.CODE_NULL,
                                                      cmd.Message);
            }
        }

        /// <summary>
        /// Returns false when no recording manager exists; otherwise the manager fills reports and
        /// its result is returned.
        /// </summary>
        public bool OnRequestSessionRecordingReports(ref List<SessionRecordingReport.Param> reports)
        {
            if (_recordingManager == null)
            {
                return false;
            }
            return _recordingManager.GetKibanaReports(ref reports);
        }

        /// <summary>
        /// Fills the performance report. Each feature is NOT_SET when the team's features do not
        /// offer it; otherwise it is ON or OFF from the client flag or preference. Hardware option
        /// and indicator are always ON. Video fields come from the media manager for the active
        /// monitor, or from cached values when there is no media manager. The method always returns
        /// true.
        /// </summary>
        public bool OnRequestKibanaPerformanceInfo(ref PerformanceReport.Settings settings,
                                                   ref PerformanceReport.Video video)
        {
            settings.OptionEnableHardwareOption = (int)PerformanceReport.OPTION_SUBLEVEL.ON;
            settings.OptionEnableIndicator = (int)PerformanceReport.OPTION_SUBLEVEL.ON;


            if (_sessionDataModel.TeamFeaturesInfo.IsSupportH265(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos))
            {
                // Any value other than false counts as ON.
                settings.OptionEnableH265 = _sessionDataModel.BaseSetting.ClientFlagsObj.IsVideoCodecH265Enabled != false ? (int)PerformanceReport.OPTION_SUBLEVEL.ON : (int)PerformanceReport.OPTION_SUBLEVEL.OFF;
            }
            else
            {
                settings.OptionEnableH265 = (int)PerformanceReport.OPTION_SUBLEVEL.NOT_SET;
            }

            if (_sessionDataModel.TeamFeaturesInfo.IsShowUltraHighFps(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos))
            {
                settings.OptionEnableUltraHFps = (int)PerformanceReport.OPTION_SUBLEVEL.ON;
            }
            else
            {
                settings.OptionEnableUltraHFps = (int)PerformanceReport.OPTION_SUBLEVEL.NOT_SET;
            }

            // Tests only bit value 2 of the team video profile. Example: profile 3 gives 3 & 2 =
            // 2, which is ON; profile 1 gives 0, which is NOT_SET.
            if ((_sessionDataModel.TeamFeaturesInfo.GetVideoProfile(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos) & 2u) == 2u)
            {
                settings.OptionEnableProfile = (int)PerformanceReport.OPTION_SUBLEVEL.ON;
            }
            else
            {
                settings.OptionEnableProfile = (int)PerformanceReport.OPTION_SUBLEVEL.NOT_SET;
            }

            if (_sessionDataModel.TeamFeaturesInfo.IsSupportPremiumRelay(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos))
            {
                settings.OptionEnablePremiumRelay = _sessionDataModel.Preference.EnablePremiumRelay != false ? (int)PerformanceReport.OPTION_SUBLEVEL.ON : (int)PerformanceReport.OPTION_SUBLEVEL.OFF;
            }
            else
            {
                settings.OptionEnablePremiumRelay = (int)PerformanceReport.OPTION_SUBLEVEL.NOT_SET;
            }

            if (_sessionDataModel.TeamFeaturesInfo.IsSupportQUIC(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos))
            {
                // SOS sessions read the SOS QUIC preference and others read the regular one; any
                // value of 1 or more is ON.
                if (_sessionDataModel.BaseSetting.IsSos)
                {
                    settings.OptionEnableQUIC = _sessionDataModel.Preference.EnableSosQuic >= 1 ? (int)PerformanceReport.OPTION_SUBLEVEL.ON : (int)PerformanceReport.OPTION_SUBLEVEL.OFF;
                }
                else
                {
                    settings.OptionEnableQUIC = _sessionDataModel.Preference.EnableQuic >= 1 ? (int)PerformanceReport.OPTION_SUBLEVEL.ON : (int)PerformanceReport.OPTION_SUBLEVEL.OFF;
                }
            }
            else
            {
                settings.OptionEnableQUIC = (int)PerformanceReport.OPTION_SUBLEVEL.NOT_SET;
            }

            settings.ProfileType = _sessionDataModel.GetVideoProfile(TeamTypeCode.Max);
            settings.FpsSetting = _sessionCtrl.IsRelayConnection() ?
                    _sessionDataModel.Preference.RelayFPS : _sessionDataModel.Preference.LanFPS;
            // With no media manager the null-conditional yields null, which never equals H265, so
            // H264 is reported.
            settings.VideoType = _mediaManager?.GetVideoCodec(0) == VIDEO_CODEC_TYPE.H265 ? KIBANA_VIDEO_TYPE.H265 : KIBANA_VIDEO_TYPE.H264;

            // Monitor 0 is used when there is no multi-monitor information.
            uint activeMonitor = 0;
            if (_sessionDataModel.MultiMonitorInformation != null)
            {
                activeMonitor = _sessionDataModel.MultiMonitorInformation.ActiveID;
            }

            VIDEO_DECODER_TYPE dt = _mediaManager == null ? _videoDecoderType : _mediaManager.GetVideoDecoderType(activeMonitor);
            video.SrcDecoderType = TabPerformanceStatus.DecoderType2String(dt);
            VIDEO_RENDERER_TYPE rt = _mediaManager == null ? _videoRendererType : _mediaManager.GetVideoRenderingOption(activeMonitor);
            video.SrcRenderType = TabPerformanceStatus.RenderingOpt2String(rt);
            video.SrcSupportH265 = _sessionDataModel.BaseSetting.ClientFlagsObj.SupportHwH265Yuv420 == 1 ? (int)PerformanceReport.OPTION_SUBLEVEL.ON : (int)PerformanceReport.OPTION_SUBLEVEL.OFF;
            video.SrcResultCode = (int)PerformanceReport.PERFORMANCE_ERROR_CODE.SUCCESS;
            return true;
        }

        #endregion

        /// <summary>
        /// FTC messages are only logged here; the data buffer is not used.
        /// </summary>
        public void OnReceiveFTC(string jsonString, byte[] dataBuffer, int dataLen)
        {
            CLogger.LOG_DEBUG(ModuleName, "ftc:{0}", jsonString);
        }

        /// <summary>
        /// Whether a device arrives or leaves, every file transfer tab refreshes its remote view.
        /// The refresh is queued on the dispatcher without waiting.
        /// </summary>
        public void OnReceiveDeviceChange(bool isArrival)
        {
            Application.Current.Dispatcher.BeginInvoke(
            new Action(() =>
            {
                Tabs.IterateTabAndDo((TabFileTransfer tft) =>
                {
                    tft.CommandAction.Execute("fvcRemote.FTActionRefresh");
                });
            }));
        }

        /// <summary>
        /// Handles file drag messages and returns to its caller at the first await.
        /// "fileListRequest" needs upstream permission and is answered with the virtual file list.
        /// "fileListResponse" needs downstream permission; it applies the parsed files to the
        /// pending drag object and releases the waiting sender. Any other request needs downstream
        /// permission and starts a virtual file drag.
        /// </summary>
        public async void OnHandleFileDrag(string data)
        {
            if (_sessionDataModel.BaseSetting.ClientFlagsObj.SupportFileDrag == false)
            {
                CLogger.LOG_ERR(ModuleName, "{0} Not support fileDrag request", _sessionDataModel.DumpLogPrefix);
                return;
            }

            // The synced flag is set before the data is validated, so even an empty or unparsable
            // message marks the drag info as synced.
            _sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(
                (uint)InSessionStatusFlag.DragFileJsonInfoSynced, true);

            CLogger.LOG_DEBUG(ModuleName, "{0} file drag info [len({1})]", _sessionDataModel.DumpLogPrefix, data?.Length ?? 0);
            if (string.IsNullOrEmpty(data))
            {
                CLogger.LOG_ERR(ModuleName, "{0} Empty file drag info.", _sessionDataModel.DumpLogPrefix);
                return;
            }

            var dragDataInfo = new DragDataInfo(data);
            if (string.IsNullOrEmpty(dragDataInfo.Request))
            {
                CLogger.LOG_ERR(ModuleName, "Failed to get filedrag request");
                return;
            }

            if (dragDataInfo.Request == "fileListRequest")
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.IsFileDirectionalEnabled(AggregatePermissionDirectional.Upstream) == true)
                {
                    ResponseVirtualFileList(dragDataInfo);
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "{0} can't handle drag file list request", _sessionDataModel.DumpLogPrefix);
                }
            }
            else if (dragDataInfo.Request == "fileListResponse")
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.IsFileDirectionalEnabled(AggregatePermissionDirectional.Downstream) == true)
                {
                    List<DragDropFileUtil.DropFileInfo> dropFileInfos;
                    DragDropFileUtil.ParseCPJsonInfo(dragDataInfo, "", "", out dropFileInfos);

                    // A response whose ID does not match the current drag object leaves its
                    // descriptors unset, but the waiting sender below is still released.
                    if (_dataObject != null && dragDataInfo.ID == _dataObject.ObjectID)
                    {
                        List<DataObjectEx.FILEDESCRIPTOR> fileDescriptors = new List<DataObjectEx.FILEDESCRIPTOR>();
                        List<string> fullPaths = new List<string>();
                        foreach (var dropInfo in dropFileInfos)
                        {
                            DataObjectEx.FILEDESCRIPTOR desc;
                            // Entries that fail conversion are left out of both lists together, so
                            // each descriptor stays at the same index as its full path.
                            if (DataObjectEx.FromDropFileInfo(dropInfo, out desc))
                            {
                                fileDescriptors.Add(desc);
                                fullPaths.Add(dropInfo.FileFullPath);
                            }
                        }

                        _dataObject.SetFileDescriptors(fileDescriptors.ToArray(), fullPaths.ToArray());
                    }

                    // Only an unfinished task is completed, so a late or repeated response does
                    // not change an earlier outcome.
                    if (_taskSendDragInfoCompletionSource != null && _taskSendDragInfoCompletionSource.Task.IsCompleted != true && _taskSendDragInfoCompletionSource.Task.IsCanceled != true)
                    {
                        _taskSendDragInfoCompletionSource.TrySetResult(true);
                    }
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "{0} can't handle drag file list response", _sessionDataModel.DumpLogPrefix);
                }
            }
            else
            {
                if (_sessionDataModel.BaseSetting.ClientFlagsObj.IsFileDirectionalEnabled(AggregatePermissionDirectional.Downstream) == true)
                {
                    // Success and failure both end the method here; a failed drag is not logged in
                    // this method.
                    if (await DragVirtualFile(_sessionDataModel.BaseSetting.SrsUUID, dragDataInfo) == DragDropError.Success)
                    {
                        return;
                    }
                }
                else
                {
                    CLogger.LOG_ERR(ModuleName, "{0} can't handle drag file list update", _sessionDataModel.DumpLogPrefix);
                }
            }
        }

        /// <summary>
        /// Handles a remote USB operation message whose JSON names the request. Attach and detach
        /// share one handler, "usbData" forwards the data buffer to the USB socket when the header
        /// reports data, and any other request is ignored. Only JSON parse errors are caught and
        /// logged.
        /// </summary>
        public void OnRemoteUsbOpDataReceive(FTCInfo info)
        {
            try
            {
                // The JSON buffer may end with a NUL terminator, which is trimmed before parsing.
                // Example: a JsonBufferSize of 20 with a last byte of 0 parses 19 bytes.
                bool bIsNullMark = info.JsonBuffer[info.JsonBufferSize - 1] != 0 ? false : true;
                // The bytes are decoded as ASCII, not UTF-8.
                var root = JsonNode.Parse(Encoding.ASCII.GetString(info.JsonBuffer, 0, info.JsonBufferSize - (bIsNullMark ? 1 : 0)));
                if (root["request"] == null)
                {
                    CLogger.LOG_ERR(ModuleName, "[RemoteUsb] Failed to parse RemoteOP msg, null request type");
                    return;
                }
                switch (root["request"].GetValue<string>())
                {
                    case "usbAttach":
                    case "usbDetach":
                        {
                            HandleAttachResponse(root);
                        }
                        break;
                    case "usbData":
                        {
                            // A message with a header DataLength of zero sends nothing to the
                            // device.
                            if (info.Header.DataLength > 0)
                            {
                                _v3RemoteUsbSocket.SendDeviceData(info.DataBuffer);
                            }
                        }
                        break;
                    default:
                        break;
                }
            }
            catch (JsonException je)
            {
                CLogger.LOG_ERR(ModuleName, "[RemoteUsb] Failed to parse RemoteOP msg, parse json failed (" + je.Message + ")");
            }
        }
    }
}
