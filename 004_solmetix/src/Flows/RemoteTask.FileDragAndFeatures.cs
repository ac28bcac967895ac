/*
 * Carries files between the local Windows shell and the remote side, both by clipboard copy and by
 * drag, and also handles several session features. SetFileCpInfo and DragVirtualFile turn a remote
 * file list into a DataObjectEx that holds parallel arrays of descriptors and source paths, and
 * put it on the clipboard. When the shell later asks for a file's bytes, the GetFileContent
 * handler starts a transfer with OnFileCPRequest and returns a COM IStream backed by a
 * StreamWrapper. Other methods report feature flags through the session controller, gate and
 * launch desktop sharing, switch terminal sessions, video profiles and RDP multi-monitor mode, and
 * run clipboard sync. Clipboard sync uses timers 8 and 9 and the _v3MainPageHwnd handle, which is
 * set from IPC commands.
 */
using CommunityToolkit.Mvvm.Messaging;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using solmetix.Common;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.DragDrop;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Sessions.Kibana;
using solmetix.JalbeLio;
using solmetix.Utilities;
using solmetix.ViewModel;
using static solmetix.ViewModel.SessionPreference.AudioQuality;
using static common.IPC.IPCHandler;
using IPC = common.IPC;

namespace solmetix.Flows
{
    public partial class RemoteTask : BgTask, IPC.IPCListener, IRemoteControl, ISessionCtrlListener, AlbeNix.IVideoSource, IRemotePrintListener, AlbeNix.IVideoRecord,
        IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener,
        AlbeNix.ICameraSourceListener
    {
        #region Interface Methods

        /// <summary>
        /// Builds the clipboard data object for a remote copy. The JSON must have Request
        /// "updateClipboard" and a non-null Files list; otherwise the method logs and returns, and
        /// the clipboard is left as it was. A file gets a descriptor only when CopyPath,
        /// CreateDate, AccessDate and ModifyDate are all non-empty. Files without them are dropped
        /// without any log, yet the data object still replaces the clipboard even if no items
        /// remain.
        /// </summary>
        private void SetFileCpInfo(string jsonStr)
        {
            SessionClipboardFileData data = new SessionClipboardFileData(jsonStr);
            if (data.Request != "updateClipboard")
            {
                CLogger.LOG_ERR(ModuleName, "[CPF] json data format error - 2");
                return;
            }
            if (data.Files == null)
            {
                CLogger.LOG_ERR(ModuleName, "[CPF] json data format error - 3");
                return;
            }

            List<DataObjectEx.FILEDESCRIPTOR> items = new List<DataObjectEx.FILEDESCRIPTOR> { };
            List<string> itemPath = new List<string> { };

            foreach (var file in data.Files)
            {
                var item = new DataObjectEx.FILEDESCRIPTOR();
                item.cFileName = file.FileName;
                item.dwFlags = 0x4000; // FD_PROGRESSUI

                //Copy情形，會有copy路徑
                if (string.IsNullOrEmpty(file.CopyPath) == false)
                {
                    // Splits the 64-bit size across the two 32-bit descriptor fields. For example,
                    // 5 GiB (0x1_4000_0000) gives a low part of 0x40000000 and a high part of 1.
                    // GetFileContent joins the halves back in the same way.
                    item.nFileSizeLow = (uint)(file.FileSize & 0xffffffff);
                    item.nFileSizeHigh = (uint)(file.FileSize >> 32);

                    if (string.IsNullOrEmpty(file.CreateDate) == false)
                    {
                        long lcTime;
                        // A date that fails to parse leaves that FILETIME zero, but the file is
                        // still added. Only an empty string removes it from the list.
                        if (long.TryParse(file.CreateDate, out lcTime))
                        {
                            // The date string is read as a raw FILETIME tick count and split into
                            // two halves. The int casts keep the same 32 bits, so a low half above
                            // int.MaxValue is stored as a negative number without losing any bits.
                            item.ftCreationTime.dwLowDateTime = (int)(lcTime & 0xffffffff);
                            item.ftCreationTime.dwHighDateTime = (int)(lcTime >> 32);
                        }

                        if (string.IsNullOrEmpty(file.AccessDate) == false)
                        {
                            long laTime;
                            if (long.TryParse(file.AccessDate, out laTime))
                            {
                                item.ftLastAccessTime.dwLowDateTime = (int)(laTime & 0xffffffff);
                                item.ftLastAccessTime.dwHighDateTime = (int)(laTime >> 32);
                            }

                            if (string.IsNullOrEmpty(file.ModifyDate) == false)
                            {
                                long luTime;
                                if (long.TryParse(file.ModifyDate, out luTime))
                                {
                                    item.ftLastWriteTime.dwLowDateTime = (int)(luTime & 0xffffffff);
                                    item.ftLastWriteTime.dwHighDateTime = (int)(luTime >> 32);
                                }

                                //categorize file hint
                                if (file.IsFolder == false)
                                {
                                    // Only plain files carry FD_FILESIZE, so the shell uses their
                                    // size. Folders get attributes only, even though their size
                                    // fields were filled above.
                                    item.dwFlags |= DataObjectEx.FD_FILESIZE;
                                    item.dwFlags |= DataObjectEx.FD_ATTRIBUTES;
                                    item.dwFileAttributes = DataObjectEx.FILE_ATTRIBUTE_NORMAL;
                                }
                                else
                                {
                                    item.dwFlags |= DataObjectEx.FD_ATTRIBUTES;
                                    item.dwFileAttributes = DataObjectEx.FILE_ATTRIBUTE_DIRECTORY | DataObjectEx.FILE_ATTRIBUTE_NORMAL;
                                }
                                //file attribute data
                                if (file.WinAttrList != null)
                                {
                                    // The flags are OR'd across every entry in the list, so one
                                    // entry that sets a flag is enough to turn it on.
                                    foreach (var attr in file.WinAttrList)
                                    {
                                        if (attr.IsHidden) item.dwFileAttributes |= DataObjectEx.FILE_ATTRIBUTE_HIDDEN;
                                        if (attr.IsReadonly) item.dwFileAttributes |= DataObjectEx.FILE_ATTRIBUTE_READONLY;
                                        if (attr.IsSystem) item.dwFileAttributes |= DataObjectEx.FILE_ATTRIBUTE_SYSTEM;
                                    }
                                }

                                // The descriptor and its path are added together, so index i of
                                // one array always matches index i of the other. GetFileContent
                                // receives that index and that path.
                                items.Add(item);
                                itemPath.Add(file.CopyPath);
                            }
                        }
                    }
                }
            }

            // Replaces the stored data object with one built from the two parallel arrays. The
            // content and release handlers are attached before the object is placed on the
            // clipboard.
            _dataObject = new DataObjectEx(items.ToArray(), itemPath.ToArray());
            _dataObject.GetFileContent += GetFileContent;
            _dataObject.ReleaseContent += ReleaseContentFile;

            // Registers the descriptor, contents and drop-effect formats with a null payload. The
            // file bytes come later through the GetFileContent handler, not from this call.
            _dataObject.SetData(DataObjectEx.CFSTR_FILEDESCRIPTORW, null);
            _dataObject.SetData(DataObjectEx.CFSTR_FILECONTENTS, null);
            _dataObject.SetData(DataObjectEx.CFSTR_PERFORMEDDROPEFFECT, null);

            //NOTE: change to BeginInvoke. When closing whole session, the DataObject is also closed by ole and that will cause deadlock.
            System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Action(() =>
            {
                Clipboard.SetDataObject(_dataObject);
            }));
        }

        /// <summary>
        /// Only logs when the data object releases an item's content. No transfer or stream state
        /// is cleaned up here.
        /// </summary>
        private void ReleaseContentFile(int index, DataObjectEx.FILEDESCRIPTOR item)
        {
            CLogger.LOG_DEBUG(ModuleName, "[FileDrag] releas content index:{0}", index);
        }

        /// <summary>
        /// Called by the data object when the shell reads an item's content. It returns a COM
        /// IStream pointer as an object. A descriptor whose size is zero, such as a folder from
        /// DragVirtualFile, gets an empty stream and no transfer request. Any other descriptor gets
        /// a new transfer id, a request to the remote side and then a StreamWrapper of the item's
        /// size. If the wrapper fails to initialise, IntPtr.Zero is returned.
        /// </summary>
        private object GetFileContent(int index, DataObjectEx.FILEDESCRIPTOR item, string FileFullPath, DataObjectOpType opType = DataObjectOpType.CopyPaste)
        {

            if (item.nFileSizeLow == 0 && item.nFileSizeHigh == 0)
            {
                CLogger.LOG_DEBUG(ModuleName, "GetFileContent zero size");
                StreamWrapper emptyStream = new StreamWrapper(this, "", 0);
                emptyStream.InitStream();
                return Marshal.GetComInterfaceForObject(emptyStream, typeof(IStream));
            }

            // The transfer id starts as the current Unix time in milliseconds, which is a 13-digit
            // string such as "1700000000123".
            string TransferID = DateTimeOffset.Now.ToUnixTimeMilliseconds().ToString();
            String logTag = (opType == DataObjectOpType.DragDrop) ? "FileDrag" : "FileCP";
            CLogger.LOG_DEBUG(ModuleName, "[{3}] get content index:{0},file:{1},id:{2}", index, FileFullPath, TransferID, logTag);
            if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_MAC)
            {
                if (TransferID.Length > 9)
                {
                    // For a Mac host, only the last nine digits are kept. For example,
                    // "1700000000123" becomes "000000123".
                    TransferID = TransferID.Substring(TransferID.Length - 9, 9);
                }
            }
            else
            {
                // 002.82.512 file drag and drop crash (.EXE)
                // need to append at least 3 more characters to make it distinct from second file
                TransferID += solmetix.Utilities.Util.RandomString(3, true);
            }

            CLogger.LOG_DEBUG(ModuleName, "[{0}] tmp file:{1}", logTag, TransferID);

            // The transfer request is sent before the stream exists, so the remote side starts on
            // this id even when InitStream fails below.
            OnFileCPRequest(TransferID, item.cFileName, FileFullPath, opType);

            // Joins the size halves back together. For example, a high part of 1 and a low part of
            // 0x40000000 give 5368709120 bytes, which the wrapper uses as the stream length.
            long itemSize = ((long)(item.nFileSizeHigh) << 32) | item.nFileSizeLow;

            IntPtr stream = IntPtr.Zero;
            var streamWrapper = new StreamWrapper(this, TransferID, itemSize);
            if (!streamWrapper.InitStream())
            {
                return stream;
            }

            CLogger.LOG_DEBUG(ModuleName, "[{0}][{1}] Init Succ", logTag, TransferID);
            stream = Marshal.GetComInterfaceForObject(streamWrapper, typeof(IStream));

            return stream;
        }

        /// <summary>
        /// Handles a remote drag of files. The drag JSON is parsed as "fileDragQuery" into a file
        /// list. A parse failure returns WrongDataInfo and an empty list returns EmptyDatatInfo.
        /// Otherwise the data object is built on the UI dispatcher and placed on the clipboard.
        /// Success is returned even when building throws, because the exception is only logged
        /// inside the delegate.
        /// </summary>
        private async Task<DragDropError> DragVirtualFile(string srsId, DragDataInfo dragDataInfo)
        {
            List<DragDropFileUtil.DropFileInfo> dropFileInfoList = new List<DragDropFileUtil.DropFileInfo>();
            if (!DragDropFileUtil.ParseDragJsonInfo(dragDataInfo, "fileDragQuery", ref dropFileInfoList))
            {
                CLogger.LOG_ERR(ModuleName, "[FileDrag] Invalid file drag data info...");
                return DragDropError.WrongDataInfo;
            }
            if (dropFileInfoList.Count <= 0)
            {
                return DragDropError.EmptyDatatInfo;
            }
            // Building the object and calling Clipboard.SetDataObject must happen on the WPF UI
            // thread. The only await inside is on a completed task, so the delegate runs straight
            // through.
            await System.Windows.Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new Func<Task>(async () =>
            {
                try
                {
                    // The remote files of the drag, described by the drag JSON itself (the other
                    // version read them from an XML file, RemoteFile, whose format is not in the
                    // tree): one descriptor per dragged entry; a folder comes without its content.
                    var descriptors = new List<DataObjectEx.FILEDESCRIPTOR>();
                    var paths = new List<string>();
                    foreach (var f in dropFileInfoList)
                    {
                        // Every entry carries FD_PROGRESSUI and FD_ATTRIBUTES plus the three
                        // timestamps from the drag info. Only plain files add FD_FILESIZE and a
                        // size.
                        var item = new DataObjectEx.FILEDESCRIPTOR
                        {
                            cFileName = f.FileName,
                            dwFlags = 0x4000 | DataObjectEx.FD_ATTRIBUTES, // FD_PROGRESSUI
                            ftCreationTime = f.CreationTime,
                            ftLastAccessTime = f.LastAccessTime,
                            ftLastWriteTime = f.LastWriteTime,
                        };
                        // A folder keeps a zero size. When its content is asked for,
                        // GetFileContent therefore returns an empty stream and sends no transfer
                        // request.
                        if (f.IsFolder)
                        {
                            item.dwFileAttributes = DataObjectEx.FILE_ATTRIBUTE_DIRECTORY | DataObjectEx.FILE_ATTRIBUTE_NORMAL;
                        }
                        else
                        {
                            item.dwFlags |= DataObjectEx.FD_FILESIZE;
                            item.dwFileAttributes = DataObjectEx.FILE_ATTRIBUTE_NORMAL;
                            item.nFileSizeLow = (uint)(f.FileSize & 0xffffffff);
                            item.nFileSizeHigh = (uint)(f.FileSize >> 32);
                        }
                        if (f.IsHiddenFile) item.dwFileAttributes |= DataObjectEx.FILE_ATTRIBUTE_HIDDEN;
                        if (f.IsReadOnly) item.dwFileAttributes |= DataObjectEx.FILE_ATTRIBUTE_READONLY;
                        if (f.IsSystemFile) item.dwFileAttributes |= DataObjectEx.FILE_ATTRIBUTE_SYSTEM;
                        descriptors.Add(item);
                        paths.Add(f.FileFullPath);
                    }

                    DataObjectEx dataObject = new DataObjectEx();
                    // The descriptors and paths are set after construction here. SetFileCpInfo
                    // passes them to the constructor instead; in both cases the two arrays stay
                    // index-aligned.
                    dataObject.SetFileDescriptors(descriptors.ToArray(), paths.ToArray());
                    dataObject.GetFileContent += GetFileContent;
                    dataObject.ReleaseContent += ReleaseContentFile;

                    CLogger.LOG_INFO(ModuleName, "[FileDrag] Build DataObject done.");
                    // Passing true asks the clipboard to keep the data after this application
                    // exits.
                    System.Windows.Clipboard.SetDataObject(dataObject, true);
                    await Task.CompletedTask;
                }
                catch (Exception e)
                {
                    CLogger.LOG_ERR(ModuleName, "[Upload][FileDrag] exception {0} caught, Failed to build data object by xml file.", e.ToString());
                }
            }));

            return DragDropError.Success;
        }

        /// <summary>
        /// Parses the drag info the same way as DragVirtualFile. Instead of building a data object,
        /// it packs the list into a "fileListRequest" message tagged with objID and sends it to the
        /// remote side. It returns the same error codes for bad or empty input.
        /// </summary>
        private DragDropError DataObjectFileRequest(string objID, DragDataInfo dragDataInfo)
        {
            List<DragDropFileUtil.DropFileInfo> dropFileInfoList = new List<DragDropFileUtil.DropFileInfo>();
            if (!DragDropFileUtil.ParseDragJsonInfo(dragDataInfo, "fileDragQuery", ref dropFileInfoList))
            {
                CLogger.LOG_ERR(ModuleName, "[FileDrag] Invalid file drag data info...");
                return DragDropError.WrongDataInfo;
            }
            if (dropFileInfoList.Count <= 0)
            {
                return DragDropError.EmptyDatatInfo;
            }

            string fileListJsonStr = DragDropFileUtil.PackJsonInfo("fileListRequest", objID, dropFileInfoList);
            SendFileDragInfo(fileListJsonStr);
            return DragDropError.Success;
        }

        /// <summary>
        /// Answers a virtual file list request. A reply is sent only when
        /// ParseVirtualFileListRequest succeeds and fills in the response string; otherwise the
        /// method just logs.
        /// </summary>
        private void ResponseVirtualFileList(DragDataInfo ddInfo)
        {
            string fileListResponseStr;
            if (DragDropFileUtil.ParseVirtualFileListRequest(ddInfo, out fileListResponseStr))
            {
                CLogger.LOG_INFO(ModuleName, "[VDataObj] Get virtual file list and response.");
                SendFileDragInfo(fileListResponseStr);
            }
            else
            {
                CLogger.LOG_INFO(ModuleName, "[VDataObj] Get virtual file list and failed to response.");
            }
        }

        /// <summary>
        /// Shows the no-subscription box for a feature. The owner choice follows the premium flag
        /// from GetTeamTrialStatus. The trial status itself is read but not used here.
        /// </summary>
        private void ShowTrialMsg(string featureName)
        {
            (var status, bool isPremium, bool isSos) = _sessionDataModel.GetTeamTrialStatus();
            bool isOwner = isPremium;

            string title = isOwner ? Properties.Resources.IDS_TRIAL_QUESTION_SBA_PERFORMANCE_OWNER : Properties.Resources.IDS_TRIAL_QUESTION_SBA_PERFORMANCE_USER;
            string link = Properties.Resources.IDS_COMMON_LEARN_MORE_THIS_PLAN; ;
            var url = Consts.URL_SELRONO_BUSINESS_PERFORMANCE;

            // On a SOS session, the performance-plan title, link text and URL are all swapped for
            // the premium-plan versions.
            if (isSos)
            {
                title = isOwner ? Properties.Resources.IDS_TRIAL_QUESTION_SBA_PREMIUM_OWNER : Properties.Resources.IDS_TRIAL_QUESTION_SBA_PREMIUM_USER;
                link = Properties.Resources.IDS_COMMON_LEARN_MORE;
                url = Consts.URL_SELRONO_BUSINESS_SRS_PREMIUM;
            }

            // Owners get a Common box with a Learn More action, while other users get the
            // SbaTrialWithLink box.
            ShowModalMessageBoxWithHyperlinkInline(featureName, Properties.Resources.IDS_COMMON_NO_SUBSCRIPTION, "", "", title, link, url, "",
                isOwner ? (ModalMsgBoxType.Common | ModalMsgBoxType.LearnMore) : ModalMsgBoxType.SbaTrialWithLink);
        }

        /// <summary>
        /// Blocks the calling thread until the controller's trial upgrade finishes, then returns
        /// its server response code.
        /// </summary>
        private int UpgradeTrial(string teamID)
        {
            CLogger.LOG_INFO(ModuleName, "[TrialNow] Send trial now");
            return AsyncHelper.RunSync(async () => await _sessionCtrl.UpgradeTrial(teamID));
        }

        /// <summary>
        /// The trial request under the other version's name (IrisAPI.startTrial): UpgradeTrial for
        /// the signed-in account's team; true when the backend grants it. It blocks.
        /// </summary>
        private RemoteTask IrisAPI => this;

        /// <summary>
        /// Ignores the loginInformation argument and uses the session's team id. It returns true
        /// only when UpgradeTrial answers with BE_SUCCESS.
        /// </summary>
        private bool startTrial(ClientBaseSetting.LoginInfo loginInformation)
        {
            return UpgradeTrial(SessionDataModel.TeamId.ToString()) == (int)ServerResponseCode.BE_SUCCESS;
        }

        /// <summary>
        /// Pushes the current feature settings to Kibana through the session controller:
        /// annotation, audio quality, Mac key remap, clipboard sync, full control and theme. Every
        /// call is skipped when _sessionCtrl is null.
        /// </summary>
        private void SaveFeaturesSettingToKibanaReporter()
        {
            // 001.60.000 Sync Full Control and View Only flag
            if (_sessionDataModel.TeamFeaturesInfo?.IsSupportViewOnlyAnnotation(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos) == true && _sessionDataModel.BaseSetting.ClientFlagsObj.SupportAnnotation)
            {
                _sessionCtrl?.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.ANNOTATION_PEN, 0); // 000.39.000 kibana sync final annotation setting
                _sessionCtrl?.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.ANNOTATION_LASER_POINTER, 0);
            }

            // Audio is full quality
            var tabs = Tabs.GetTabCollection<TabRemote>(null);
            bool foundItemToSyncStatus = false; // When no audio controls are available. I will not send status		
            foreach (var tab in tabs)
            {
                // Scans the remote tabs and stops at the first one that shows the audio quality
                // control.
                if ((tab as TabRemote).IsShowAudioQuality())
                {
                    foundItemToSyncStatus = true;
                    break;
                }
            }
            if (foundItemToSyncStatus && _sessionDataModel.BaseSetting.ClientFlagsObj.SupportAudioQuality)
            {
                // When the SRS audio output setting is 2, DUMMY is reported; otherwise the user's
                // chosen quality option is sent. SRSSetting being null counts as not 2.
                _sessionCtrl?.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.AUDIO_QUALITY_FULL, (int)(_sessionDataModel.SRSSetting?.AudioOutput == 2 ? AudioQualityOption.DUMMY : _sessionDataModel.Preference.AudioQualitySettings.qualityOption));
            }

            // 000.040.000 Report Ctrl+Cmd and Cmd+Ctrl is in Use by Host
            if (_sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_MAC)
            {
                // Sends 1 when Ctrl/Cmd remapping is on and 0 otherwise, for Mac hosts only.
                _sessionCtrl?.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.REMAP_CMD_CTRL, (_sessionDataModel.Preference.RemapCtrlKey == true) ? 1 : 0);
            }

            // 002.09.000 Clipboard report
            SaveClipboardSyncFlagToKibanaReport();

            // 002.99.999 kibana report
            SaveFullControlFlagToKibanaReport();

            _sessionCtrl?.UpdateKibanaV4Setting(_sessionDataModel.Preference.Theme);
        }

        /// <summary>
        /// Encodes clipboard sync as a bit mask. 0x2 means upstream is both allowed and enabled,
        /// and 0x1 means the same for downstream, so both directions give 3 and neither gives 0.
        /// </summary>
        private void SaveClipboardSyncFlagToKibanaReport()
        {
            int clipboardSyncSetting = 0;
            clipboardSyncSetting |= (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(AggregatePermission.ClipboardSyncUp) &&
                _sessionDataModel.Preference.ClipboardSyncUpstream) ? 0x2 : 0;
            clipboardSyncSetting |= (_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(AggregatePermission.ClipboardSyncDw) &&
                _sessionDataModel.Preference.ClipboardSyncDownstream) ? 0x1 : 0;

            _sessionCtrl?.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.CLIPBOARD_SYNC, clipboardSyncSetting);
        }

        /// <summary>
        /// Reported only when the team supports view-only mode. The value is 0 while view-only is
        /// on and 1 for full control.
        /// </summary>
        private void SaveFullControlFlagToKibanaReport()
        {
            if (_sessionDataModel.TeamFeaturesInfo?.IsSupportViewOnly(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos) == true)
            {
                _sessionCtrl?.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.FULL_CONTROL, _sessionDataModel.IsViewOnlyModeOn() ? 0 : 1);
            }
        }

        /// <summary>
        /// Checks three gates in order before asking the main process to share the desktop:
        /// subscription, admin policy, then OS version. The first gate that fails shows its own
        /// message and stops.
        /// </summary>
        private void DoShareScreen()
        {
            // Check subscription
            if (_sessionDataModel.TeamFeaturesInfo.IsSupportShareScreen(TeamTypeCode.Max, _sessionDataModel.BaseSetting.IsSos) == false)
            {
                (var st, _, _) = _sessionDataModel.GetTeamTrialStatus();
                // A team that can still start a trial gets the trial prompt. Any other team gets
                // the not-supported box with a help link.
                if (st == TrialStatusType.Triable)
                {
                    CLogger.LOG_INFO(ModuleName, "{0} [Trial] SS Share My Desktop is not available in your current subscription. SOS({1})", _sessionDataModel.DumpLogPrefix, _sessionDataModel.BaseSetting.IsSos ? 1 : 0);
                    ShowTrialMsg(Properties.Resources.IDS_TOOLBAR_ACT_SHARE_SCREEN);
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, "{0} SS Share My Desktop is not available in your current subscription. SOS({1})", _sessionDataModel.DumpLogPrefix, _sessionDataModel.BaseSetting.IsSos ? 1 : 0);
                    ShowModalMessageBoxWithHyperlinkInline(Properties.Resources.IDS_TOOLBAR_ACT_SHARE_SCREEN,
                                                           Properties.Resources.IDS_SHARESCREEN_MSG_NOT_SUPPORT,
                                                           Properties.Resources.IDS_SHARESCREEN_MSG_NOT_SUPPORT_HL,
                                                           Consts.URL_SHARESCREEN_HELP, "", "", "", "",
                                                           ModalMsgBoxType.Common);
                }
                return;
            }

            // Check Policy
            var policySrc = _sessionDataModel.PolicySrc;
            var featureCtrl = policySrc.FeatureControl;
            // A SOS session is checked against the SOS share-screen policy and any other session
            // against the regular one.
            bool isAllowed = _sessionDataModel.BaseSetting.IsSos ? featureCtrl.ShareScreenSos : featureCtrl.ShareScreen;
            if (isAllowed == false)
            {
                ShowModalMessageBox(Properties.Resources.IDS_TOOLBAR_ACT_SHARE_SCREEN,
                                    Properties.Resources.IDS_SHARESCREEN_MSG_DISABLED_BY_ADMIN,
                                    ModalMsgBoxType.Common);
                return;
            }


            // Check OS if support Dxgi (win8 or later)
            Win32.OSVERSIONINFOEXW osInfo = new Win32.OSVERSIONINFOEXW();
            var osVer = Win32.GetOSVerEx(ref osInfo);
            // Any OS type at or below WIN_2008_R2 is rejected. The check compares enum order, so
            // it relies on how OS_TYPE is ordered.
            if (osVer <= Win32.OS_TYPE.WIN_2008_R2)
            {
                CLogger.LOG_INFO(ModuleName, "[SS] Share My Desktop is not available OS type ({0})", (int)osVer);
                ShowModalMessageBox(Properties.Resources.IDS_TOOLBAR_ACT_SHARE_SCREEN,
                                    Properties.Resources.IDS_SHARESCREEN_MSG_OS_NOT_SUPPORT,
                                    ModalMsgBoxType.Common);
                return;
            }

            RequestToRunShareScreen();
        }

        /// <summary>
        /// Sends SHARE_MY_SCREEN to the main process. The payload is the SRS UUID in UTF-8 followed
        /// by one byte, '1' for SOS and '0' otherwise. For example, UUID "ab" on SOS becomes the
        /// bytes 'a', 'b', '1'. A send failure is only logged.
        /// </summary>
        private void RequestToRunShareScreen()
        {
            byte[] srsUUID = Encoding.UTF8.GetBytes(_sessionDataModel.BaseSetting.SrsUUID);

            byte[] buf = new byte[srsUUID.Length + 1];
            Array.Copy(srsUUID, buf, srsUUID.Length);
            buf[buf.Length - 1] = _sessionDataModel.BaseSetting.IsSos ? (byte)'1' : (byte)'0';

            if (_ipcHandler.Send(IPC.IPC_ROLE.SRC_MAIN, IPC.IPC_OBJ_EVENT.SHARE_MY_SCREEN, 0, 0, buf) == false)
            {
                CLogger.LOG_ERR(ModuleName, "Failed to send packet {0} to main", IPC.IPC_OBJ_EVENT.SHARE_MY_SCREEN);
            }
        }

        /// <summary>
        /// Asks the host to switch to another terminal session. The command must contain
        /// "ToolbarShare" and end in "_&lt;id&gt;". It returns 0 on success or when nothing was
        /// sent, -1 for another command, -2 when there is no underscore, and -3 when the send fails
        /// or no controller exists.
        /// </summary>
        private int SwitchTerminalSession(string cmd)
        {
            int ret = 0;
            if (cmd.Contains("ToolbarShare")) // SRS remote control case. Remote control a remote session
            {
                // The terminal-session menus are disabled on every remote tab before the command
                // is parsed, whatever the outcome. This method never re-enables them.
                Tabs.IterateTabAndDo((TabRemote tabVM) =>
                {
                    tabVM.EnableTerminalSessionMenu(false); // Block simultaneously operations
                });

                // cmd: SwitchTerminalSession_TerminalSessionID                
                int pos = cmd.LastIndexOf('_');
                // The id is the text after the last underscore. For example, "..._ToolbarShare_3"
                // gives "3", so nId is 3. A suffix that does not parse as a uint leaves ret at 0
                // and sends nothing.
                if (pos < 0)
                {
                    CLogger.LOG_ERR(ModuleName, "Unknown cmd({0})", cmd);
                    ret = -2;
                }
                else if (uint.TryParse(cmd.Substring(pos + 1), out uint nId))
                {
                    CommandMsg cmdMsg = new CommandMsg();
                    cmdMsg.pluginID = 0;
                    cmdMsg.msgType = (int)eMsgTypes.SwitchDeskTap;
                    cmdMsg.wparam = (uint)iSrsConst.DT_WM_REQ_USER_SELECT;
                    cmdMsg.lparam = nId;

                    ERROR_RESULT? res = _sessionCtrl?.SendCommandMessage(cmdMsg);
                    CLogger.LOG_INFO(ModuleName, "{0} Switch terminal session - ({1}) rc({2})", _sessionDataModel.DumpLogPrefix, nId, res);
                    // The menus are updated to the new id only when the command succeeds. A null
                    // result, caused by a missing controller, counts as failure.
                    if (res == ERROR_RESULT.ERROR_SUCCESS)
                    {
                        Tabs.IterateTabAndDo((TabRemote tabVM) =>
                        {
                            tabVM.UpdateTerminalSessionMenu((int)nId);      // Update status bar / checkbox
                        });
                    }
                    else
                    {
                        ret = -3;
                    }
                }
            }
            else
            {
                ret = -1;
            }

            return ret;
        }

        /// <summary>
        /// Updates the video profile menu on every remote tab, then stores the profile and sends it
        /// to the controller. A maps to BestQuality, B to BestSpeed, the two 444 profiles to
        /// BestQualityWithYUV444, and any other profile to Original.
        /// </summary>
        private void SetVideoProfile(EncoderProfile profile)
        {
            Tabs.IterateTabAndDo<TabRemote>((tabVM) =>
            {
                if (profile == EncoderProfile.A)
                {
                    tabVM.SetVideoProfileMenuStates(TabRemote.VideoProfileMenu.BestQuality);
                }
                else if (profile == EncoderProfile.B)
                {
                    tabVM.SetVideoProfileMenuStates(TabRemote.VideoProfileMenu.BestSpeed);
                }
                else if (profile == EncoderProfile.Quality264_444 || profile == EncoderProfile.Quality265_444)
                {
                    tabVM.SetVideoProfileMenuStates(TabRemote.VideoProfileMenu.BestQualityWithYUV444);
                }
                else
                {
                    tabVM.SetVideoProfileMenuStates(TabRemote.VideoProfileMenu.Original);
                }
            });

            _sessionDataModel.BaseSetting.ClientFlagsObj.PerformanceProfile = (int)profile;
            _sessionCtrl?.SetVideoProfile((uint)profile);
        }

        /// <summary>
        /// Asks the user before reconnecting in RDP multi-monitor mode. OK sets the reconnect
        /// reason and monitor mode from dispId, where the all-monitors id means all-in-one and any
        /// other id means multi-monitor. It then resizes to the host's monitor union and detaches
        /// the tab's video. Cancel unchecks that monitor menu item on every remote tab.
        /// </summary>
        private void ShowSwitchingRDPTMM(uint dispId, ITabBase tabVM)
        {
            string caption = Properties.Resources.IDS_MSG_RDP_MULTI_MONITOR_PROMO_CAP;
            string msg = Properties.Resources.IDS_MSG_RDP_MULTI_MONITOR_PROMO_TXT;

            ShowModalMessageBox(caption, msg, ModalMsgBoxType.YesNo, new[]{
                new KeyValuePair<string, Action<object>>("OK", (object o)=>{
                    if (dispId == iSrsConst.TMM_RDPAIO_ALL_MONITORS)
                    {
                        _sessionCtrl.InternalReconnectReason = ERROR_RESULT.ERROR_RDP_SWITCH_ALL_IN_ONE;
                        _sessionDataModel.Preference.MonitorMode = iSrsConst.TMM_RDPAIO_ALL_MONITORS;
                    }
                    else
                    {
                        _sessionCtrl.InternalReconnectReason = ERROR_RESULT.ERROR_RDP_SWITCH_TMM; // To make center screen of Host the same as Client in RDP 2-Display.
                        _sessionDataModel.Preference.MonitorMode = iSrsConst.TMM_RDPAIO_MULTI_MONITORS;
                    }

                    _sessionDataModel.Preference.SrsResolutionIndex = EnumResolutions.RES_RDP_USE_ALL_MONITORS;

                    // Shifts the host layout by the negated monitor origin so that it starts at
                    // 0,0. For example, an origin of (-1920, 0) moves every rectangle 1920 pixels
                    // to the right before the union is taken.
                    List<Rectangle> displayList = DisplayDataList.ToRectangleList(_sessionDataModel.BaseSetting.MonitorLayout, 0 - _sessionDataModel.BaseSetting.MonitorsOriginX, 0 - _sessionDataModel.BaseSetting.MonitorsOriginY);
                    Screens.GetUnionRectangle(false, displayList, out var hostDisplayRectList, out var hostDisplayRect);

                    // The union's width and height become the size requested for the RDP session.
                    _sessionCtrl.ReconfigToRDPTMMMode(new System.Drawing.Size(hostDisplayRect.Width, hostDisplayRect.Height));
                    _toSwitchToPreferredMonitor = false;
 
                    _mediaManager.RemoveVideo(tabVM.UIKey);
                    if (tabVM is IVideoPlay videoPlay)
                    {
                        videoPlay.DisplayId = 0xfffffff0; // SRS_INTERNAL_SWITCHING
                    }
                }),
                new KeyValuePair<string, Action<object>>("Cancel", (object o)=>{
                    Tabs.IterateTabAndDo<TabRemote>(((remoteTab) =>
                    {
                        remoteTab.UncheckMonitorMenu(dispId);
                    }));
                })});
        }

        #endregion

        #region Implement IPC.IPCListener

        /// <summary>
        /// Handles packets on the clipboard IPC channel. CMD packets carry JSON whose integer "cmd"
        /// picks the action, and unknown commands are ignored. DATA packets are forwarded unchanged
        /// to the controller. A missing JSON key makes the cast throw.
        /// </summary>
        void OnReceiveSrcV3(UIReqHeader header, byte[] data, int bytesReceived, int socketId = 0)
        {
            TCP_TAG tag = (TCP_TAG)header.tag;
            switch (tag)
            {
                case TCP_TAG.CMD:
                    {
                        Utf8JsonReader reader = new Utf8JsonReader(data);
                        JsonNode Obj = JsonNode.Parse(ref reader);
                        int cmd = (int)Obj["cmd"];
                        switch (cmd)
                        {
                            case iSrsConst.SC_CP_CMD_COMPRESSOR:
                                {
                                    int be_compress = (int)Obj["compressor"];
                                    if (SessionControl != null)
                                    {
                                        SessionControl.Clipboard2CompressType = be_compress;
                                        CLogger.LOG_DEBUG(ModuleName, "TCP_TAG.CMD, compressor: {0}", SessionControl.Clipboard2CompressType);
                                    }
                                    break;
                                }
                            case iSrsConst.SC_CP_CMD_HIT_LIMIT:
                                {
                                    if (_sessionCtrl != null)
                                    {
                                        _sessionCtrl.AddHitHardLimitCount();
                                    }
                                    // Hitting the hard limit resets clipboard progress and
                                    // refreshes the tab tips. The alert box is shown only while it
                                    // has not been hidden.
                                    _sessionDataModel.BaseSetting.Clipboard2Progress.Reset();
                                    Tabs.IterateTabAndDo<TabRemote>(tabVM => UpdateTabTips(tabVM));
                                    if (_hideClipboardSyncAlert == false)
                                    {
                                        ShowModalMessageBox(Properties.Resources.IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CAPTION, Properties.Resources.IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CONTENT, ModalMsgBoxType.ClipboardSyncCancel);
                                    }
                                    break;
                                }
                            case iSrsConst.SC_CP_CMD_FILECP_INTERVAL:
                                {
                                    // Schedules SyncClipboard2Data on timer 8. That method kills
                                    // the timer as its first step, so the timer fires once.
                                    SetTimer(8, 0, new Action(SyncClipboard2Data));
                                    break;
                                }
                            case iSrsConst.SC_CP_CMD_FILECP_HWND:
                                {
                                    // Saves the owner window handle. ClipboardChanged compares the
                                    // clipboard owner against it to ignore changes made by that
                                    // window.
                                    _v3MainPageHwnd = (int)Obj["owner"];
                                    CLogger.LOG_DEBUG(ModuleName, string.Format("TCP_TAG.CMD, hwnd: {0}", _v3MainPageHwnd));
                                    break;
                                }
                            case iSrsConst.SC_CP_CMD_UPDATE_COPY_LENGTH:
                                {
                                    // The reported length is added to the controller's
                                    // received-size count only when a controller exists.
                                    double copy_length = (double)Obj["length"];
                                    if (_sessionCtrl != null)
                                    {
                                        _sessionCtrl.AddCB2RecvDataSize(copy_length);
                                    }
                                    break;
                                }
                        }

                        break;
                    }
                case TCP_TAG.DATA:
                    {
                        if (_sessionCtrl != null)
                        {
                            _sessionCtrl.SendClipboard2OPData(data);
                        }
                        break;
                    }
            }
        }
        #endregion

        #region Interface Implements

        /// <summary>
        /// Reacts to a local clipboard change by syncing it to the remote side, and stops at the
        /// first check that fails. The checks are: the change came from the saved owner window, no
        /// controller, upstream not permitted, upstream disabled in preferences, empty clipboard,
        /// clipboard2 not supported, and clipboard2 operation not alive.
        /// </summary>
        public void ClipboardChanged()
        {
            int owner = Win32.GetClipboardOwner();
            if (_v3MainPageHwnd == owner)
            {
                CLogger.LOG_DEBUG(ModuleName, string.Format("Skip clipboard changed. Hwnd: {0}, owner: {1}", _v3MainPageHwnd, owner));
                return;
            }

            if (_sessionCtrl == null) return;

            // 001.34.000 Clibpoard Sync
            if (!_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(AggregatePermission.ClipboardSyncUp) ||
                !_sessionDataModel.BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(Siflags.SF_CLIP_CP_UP))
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

            // An emptied clipboard is not sent as data. If clipboard2 cannot be used, a clean
            // command is scheduled on timer 9; otherwise only the _cleanClipboard flag is set.
            if (_sessionCtrl.IsClipboardEmpty())
            {
                // Handle copy to empty clipboard
                if (!_sessionDataModel.IsSupportClipboard2() ||
                    !_sessionCtrl.IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
                {
                    SetTimer(9, 0, new Action(CleanClipboard));
                }
                else
                {
                    _cleanClipboard = true;
                }
                return;
            }

            if (!_sessionDataModel.IsSupportClipboard2())
            {
                CLogger.LOG_INFO(ModuleName, "[{0}] Not support clipboard2 request", _sessionDataModel.DumpLogPrefix);
                return;
            }

            if (!_sessionCtrl.IsRemoteOpAlive(REMOTEOP_TYPE.CLIPBOARD2_OP))
            {
                return;
            }

            // Keeps the size returned by the controller's clipboard change as the pending
            // clipboard2 data size.
            _pendingCB2DataSize = _sessionCtrl.ClipboardChange();
        }

        /// <summary>
        /// Runs from timer 8, which the FILECP_INTERVAL command starts. It stops the timer first so
        /// the sync runs once per command.
        /// </summary>
        void SyncClipboard2Data()
        {
            CLogger.LOG_DEBUG(ModuleName, "[CB2] sync..");
            KillTimer(8);
            if (_sessionCtrl != null)
            {
                _sessionCtrl.DoSyncCB2Data();
            }
        }

        /// <summary>
        /// Runs from timer 9, which ClipboardChanged sets. It kills the timer, then tells the host
        /// to clear its clipboard, and logs only when the send succeeds.
        /// </summary>
        void CleanClipboard()
        {
            KillTimer(9);
            CommandMsg cmd = new CommandMsg();
            cmd.pluginID = 0;
            cmd.msgType = (int)eMsgTypes.CleanClipboard;
            if (_sessionCtrl?.SendCommandMessage(cmd) == ERROR_RESULT.ERROR_SUCCESS)
            {
                CLogger.LOG_DEBUG(ModuleName, "Send clean clipboard");
            }
        }

        #endregion
    }
}
