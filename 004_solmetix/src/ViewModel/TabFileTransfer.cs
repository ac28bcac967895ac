/*
 * Runs a two-pane file-transfer tab: a local pane backed by a FileList and a remote pane backed by
 * a FileListCloud, each mirrored into an FTControlViewModel that the view binds to. UI commands
 * arrive as dot-separated strings in PreUICommandHandle and become navigation (ChangeFolder plus
 * history), folder creation, rename, delete or a transfer. Replies from the session's file manager
 * come back through OnHandleFileManager; they are either applied to the remote list or, while a
 * transfer runs, handed to the FileTransferHelper under _lockProgress. After a list changes,
 * UpdateListItem and UpdateAddressItem rebuild the pane's items and breadcrumb on the WPF
 * dispatcher. Dialogs are raised by filling the Alert properties and executing the "ShowMessage"
 * command, and the async variants wait on a TaskCompletionSource that the dialog side completes.
 * LoadDefault must run after FileMgr is set, because it creates both file lists; until then
 * ChangeFolder returns early.
 */
namespace solmetix.ViewModel
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Globalization;
    using System.IO;
    using System.Management;
    using System.Runtime.InteropServices;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Media;
    using solmetix;
    using solmetix.Flows;
    using solmetix.Log;
    using solmetix.PageControls;
    using solmetix.Properties;
    using solmetix.Sessions.FTC;
    using solmetix.Utilities;

    public partial class TabFileTransfer : TabWithToolbar, ITabContentTask, solmetix.ViewModel.IStandAloneWndModel, ILogSource, IUIAlert
    {        
        /// <summary>
        /// Toolbar action names for each pane. None of them is matched in this class's
        /// PreUICommandHandle switch, so commands using them fall through to
        /// base.PreUICommandHandle.
        /// </summary>
        public const string CActionLocalGoBack = "LocalGoBack";
        public const string CActionLocalGoHome = "LocalGoHome";
        public const string CActionLocalRefresh = "LocalRefresh";
        public const string CActionLocalAddDirectory = "LocalAddDirectory";
        public const string CActionLocalTrash = "LocalTrash";
        public const string CActionRemoteGoBack = "RemoteGoBack";
        public const string CActionRemoteGoHome = "RemoteGoHome";
        public const string CActionRemoteRefresh = "RemoteRefresh";
        public const string CActionRemoteAddDirectory = "RemoteAddDirectory";
        public const string CActionRemoteTrash = "RemoteTrash";
        
        /// <summary>
        /// Action names matched in PreUICommandHandle. A command puts the pane name before the
        /// action and may add more dot-separated arguments, as in "fvcRemote.FTActionRefresh" or
        /// "fvcLocal.FTActionToggleHiddenFiles.show".
        /// </summary>
        public const string FTActionGoHome = "FTActionGoHome";
        public const string FTActionGoBack = "FTActionGoBack";
        public const string FTActionGoNext = "FTActionGoNext";
        public const string FTActionParentFolder = "FTActionParentFolder";
        public const string FTActionNewFolder = "FTActionNewFolder";
        public const string FTActionToggleHiddenFiles = "FTActionToggleHiddenFiles";
        public const string FTActionDelete = "FTActionDelete";
        public const string FTActionRefresh = "FTActionRefresh";
        public const string FTActionRename = "FTActionRename";
        public const string FTActionUploadFile = "FTActionUploadFile";
        public const string FTActionDownloadFile = "FTActionDownloadFile";

        /// <summary>
        /// Further command names. PreUICommandHandle in this class does not match these values.
        /// </summary>
        public const string CAtionUploadLocalFile = "UplaodLocalFile";
        public const string CAtionDownloadRemoteFile = "DownloadRemoteFile";

        /// <summary>
        /// ModelName of the toolbar item that SetupToolbar always adds, whose Action is
        /// "URILaunchRemoteSession".
        /// </summary>
        public const string KeyLaunchRemoteSession = "LaunchRemoteSession";

        /// <summary>
        /// Pane names used as the first segment of a command. In the pane-specific handlers, any
        /// other first segment, or none at all, selects the remote pane.
        /// </summary>
        public const string LocalFileViewName = "fvcLocal";
        public const string RemoteFileViewName = "fvcRemote";

        /// <summary>
        /// Passed as the first argument to AsyncHelper.DoItOrCancelIfAsync in ChangeFolder, with
        /// 1000 as the second, while a folder listing loads.
        /// </summary>
        public const int MAX_TIME_LOADING_LIST = 30000;

        /// <summary>
        /// Callback signatures the view subscribes to: path changes, the end of a transfer, and the
        /// start or stop of a refresh. For a refresh, start is true before a load and false on
        /// timeout or cancel. The others cover re-sorting after a list rebuild and adding or
        /// reloading transfer log records.
        /// </summary>
        public delegate void PathChangedHandler(solmetix.PageControls.FMViewType type);
        public delegate void TransferDoneHandler();
        public delegate void RefreshHandler(solmetix.PageControls.FMViewType type, bool start);
        public delegate void ReSortHandler(solmetix.PageControls.FMViewType type);
        public delegate void AddFileRecordEvent(FileLogType type, string msg);
        public delegate void ReloadFileRecordEvent();

        /// <summary>
        /// Severity of a transfer log line passed to OnAddFileRecord. VerifyFileSize uses error for
        /// an oversized file.
        /// </summary>
        public enum FileLogType
        {
            error,
            info
        }

        /// <summary>
        /// Abort and ObjErr are negative and None is 0. The remaining steps count up from 1 in
        /// declaration order.
        /// </summary>
        public enum ProcessStep
        {
            ObjErr = -2,
            Abort = -1, 
            None = 0, 
            CalculateInfo, 
            FileTransfer, 
            Finished
        }

        public enum FileStatusType
        {
            start,
            complete,
            fail,
            cancel
        }

        public Window FTWindow;
        /// <summary>
        /// Created in LoadDefault. It is null until then, so ChangeFolder does nothing for the
        /// local pane.
        /// </summary>
        private FileList _localFileList;
        /// <summary>
        /// Remote listing, filled from file-manager replies in OnHandleFileManager and also created
        /// in LoadDefault.
        /// </summary>
        private FileListCloud _remoteFileList;
        /// <summary>
        /// Invoked through AddFileRecord and ReloadFileRecord with ?.Invoke, so either may be left
        /// null.
        /// </summary>
        public AddFileRecordEvent OnAddFileRecord;
        public ReloadFileRecordEvent OnReloadFileRecord;
        /// <summary>
        /// Set by SetFileTransferHelper. It runs the transfer in DoFileTransfer and receives
        /// sub-list, path-change and new-folder replies while a transfer is active.
        /// </summary>
        private FileTransferHelper _fileTransferHelper;
        /// <summary>
        /// Serialises the calls that hand file-manager replies to _fileTransferHelper.
        /// </summary>
        private readonly object _lockProgress = new object();

        /// <summary>
        /// Replaced on each ShowFileExistingMessageAsync call and exposed through
        /// MessageBoxCompletionSource. The dialog side completes it with the clicked button and the
        /// apply-to-all checkbox state.
        /// </summary>
        private TaskCompletionSource<(string Result, bool checkBoxState)> _msgBoxCompletionSource;
        /// <summary>
        /// The same pattern for ordinary dialogs through ShowMessageAsync. The result carries the
        /// button name and the dialog view model, from which DoFileNewFolder reads InputText.
        /// </summary>
        private TaskCompletionSource<(string, ModalMsgBoxViewModel)> _genericMsgBoxCompletionSource;
        public string AlertCaption { get; set; } = "Alert";

        /// <summary>
        /// The culture's short date plus short time, for example "M/d/yyyy h:mm tt" under en-US.
        /// AddItem uses it for the modified-time text.
        /// </summary>
        private string _dateTimeFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern + " " +
                                                                        CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern;

        public FTControlViewModel LocalVM { get; set; }
        public FTControlViewModel RemoteVM { get; set; }

        public FileManager FileMgr { get; set; }

        /// <summary>
        /// True only while DoFileTransfer awaits DoProcessingAsync.
        /// </summary>
        public bool IsFileTransferringInProgress { get; set; } = false;

        public TaskCompletionSource<(string Result, bool checkBoxState)> MessageBoxCompletionSource => _msgBoxCompletionSource;
        public TaskCompletionSource<(string operation, ModalMsgBoxViewModel result)> GenericMessageBoxCompletionSource => _genericMsgBoxCompletionSource;
        public PathChangedHandler OnPathChanged { get; set; }
        public TransferDoneHandler OnTransferDone { get; set; }
        public RefreshHandler OnRefresh { get; set; }
        public ReSortHandler OnReSort { get; set; }

        /// <summary>
        /// Starts in off-session mode and gives both panes this tab as Parent, an empty computer
        /// name and a side-specific tooltip. The file lists are not created here; LoadDefault
        /// creates them.
        /// </summary>
        public TabFileTransfer()
        {
            IsOffSession = true;
            LocalVM = new FTControlViewModel();
            LocalVM.Parent = this;
            LocalVM.ComputerName = "";
            LocalVM.ComputerTips = Resources.IDS_FILEMGR_COMPUTER_LC;

            RemoteVM = new FTControlViewModel();
            RemoteVM.Parent = this;
            RemoteVM.ComputerName = "";
            RemoteVM.ComputerTips = Resources.IDS_FILEMGR_COMPUTER_RM;

        }

        public string ModuleName => "TabFileTransfer";
        public BgTask BackgroundTask { get; set; }
        public bool StandAloneWindow { get; set; }

        public Window ParentWindow { get; set; }

        public string AlertMessage { get; set; }

        public ModalMsgBoxType AlertMsgBoxType { get; set; }

        /// <summary>
        /// Created on the first startDeviceDetection call and reused afterwards.
        /// stopDeviceDetection stops them but keeps them, so a later start resumes the same
        /// watchers.
        /// </summary>
        ManagementEventWatcher _insertWatcher;
        ManagementEventWatcher _removeWatcher;
        /// <summary>
        /// The two WQL queries split Win32_DeviceChangeEvent by EventType: 2 is wired to
        /// DeviceInsertedEvent and 3 to DeviceRemovedEvent. Each watcher and its handler are built
        /// only when still null, so calling this again restarts the watchers without subscribing a
        /// second handler.
        /// </summary>
        public void startDeviceDetection()
        {
            if (_insertWatcher == null)
            {
                WqlEventQuery insertQuery = new WqlEventQuery("SELECT * FROM Win32_DeviceChangeEvent WHERE EventType = 2");
                _insertWatcher = new ManagementEventWatcher(insertQuery);
                _insertWatcher.EventArrived += new EventArrivedEventHandler(DeviceInsertedEvent);
            }
            _insertWatcher.Start();

            if (_removeWatcher == null)
            {
                WqlEventQuery removeQuery = new WqlEventQuery("SELECT * FROM Win32_DeviceChangeEvent WHERE EventType = 3");
                _removeWatcher = new ManagementEventWatcher(removeQuery);
                _removeWatcher.EventArrived += new EventArrivedEventHandler(DeviceRemovedEvent);
            }
            _removeWatcher.Start();
        }

        public void stopDeviceDetection()
        {
            // Either watcher is null if startDeviceDetection was never called, hence the checks.
            if (_insertWatcher != null)
                _insertWatcher.Stop();
            if (_removeWatcher != null)
                _removeWatcher.Stop();
        }

        /// <summary>
        /// Reacts only to events whose DriveName property is a non-empty string. It then reloads
        /// the local pane at its current path with forceReload and without adding history, so the
        /// listing reflects the change.
        /// </summary>
        private void DeviceInsertedEvent(object sender, EventArrivedEventArgs e)
        {
           foreach(PropertyData prop in e.NewEvent.Properties)
           {
                if(prop.Name == "DriveName")
                {
                    string volumn = prop.Value as string;
                    if(volumn != null && volumn.Length > 0)
                    {
                        ChangeFolder(FMViewType.Local, LocalVM.CurrentPath.Path, true, false);
                    }
                }
            }
        }

        /// <summary>
        /// Same reload as DeviceInsertedEvent, for events from the removal watcher.
        /// </summary>
        private void DeviceRemovedEvent(object sender, EventArrivedEventArgs e)
        {
            foreach (PropertyData prop in e.NewEvent.Properties)
            {
                if (prop.Name == "DriveName")
                {
                    string volumn = prop.Value as string;
                    if (volumn != null && volumn.Length > 0)
                    {
                        ChangeFolder(FMViewType.Local, LocalVM.CurrentPath.Path, true, false);
                    }
                }
            }
        }

        private string _oscAccountName = string.Empty;
        public string OSCAccountName {
            get => _oscAccountName;
            set => base.SetProperty(ref _oscAccountName, value);
        }
        /// <summary>
        /// True only when the background task is a RemoteTask. A FileTransferTask or any other task
        /// gives false.
        /// </summary>
        public bool IsInSessionMode
        {
            get
            {
                if (this.BackgroundTask is RemoteTask)
                    return true;
                else
                    return false;
            }
        }

        /// <summary>
        /// Guards the clearing and refilling of DirectoryItems in UpdateListItem.
        /// </summary>
        private readonly object _lockDirectoryItems = new object();

        /// <summary>
        /// The remote-session item is always added first. The base toolbar items follow only when
        /// the tab is not in session mode.
        /// </summary>
        public override void SetupToolbar()
        {
           
            IconMenuItem item;

            item = new IconMenuItem(Resources.IDS_TOOLTIP_REMOTE_SESSION, "icon_toolbar_off_session_remote") { Parent = this, ModelName = KeyLaunchRemoteSession, Action = "URILaunchRemoteSession" };
            ToolMenu.Add(item);
            if (!IsInSessionMode)
            {
                base.SetupToolbar();
            }
        }

        public override void SwitchUIMode4OffSession(bool toOnline)
        {
            // When toOnline is true, the menu item becomes a disconnect action; when false, it
            // becomes Reconnect. InvalidateMenuIcons then refreshes the drawn icons.
            if (toOnline)
            {
                MenuDisconnect.IconUri = "icon_toolbar_off_session_disconnect";
                MenuDisconnect.Action = "ToolbarDisConn";
                MenuDisconnect.Title = Resources.IDS_FILE_TOOLTIP_DISCONNECT;
            }
            else
            {
                MenuDisconnect.IconUri = "icon_toolbar_off_session_reconnect";
                MenuDisconnect.Action = "Reconnect";
                MenuDisconnect.Title = Resources.IDS_FILE_TOOLTIP_RECONNECT;
            }
            InvalidateMenuIcons();
        }

        /// <summary>
        /// Also gives the helper a back-reference to this tab, so this one call links both ends.
        /// </summary>
        public void SetFileTransferHelper( FileTransferHelper helper)
        {
            _fileTransferHelper = helper;
            helper.SetOwnerTab(this);
        }

        /// <summary>
        /// Converts one listing entry at position idx into a DirectoryItemInfo, with fi already
        /// filled for that position by the caller. Drive entries take their DrivePath, while other
        /// entries ask the file list for the full path. Folders are given a size of -1 instead of
        /// their FileSize, and idx is stored as the item's Index for later rename, delete and
        /// transfer calls.
        /// </summary>
        private DirectoryItemInfo AddItem(solmetix.PageControls.FMViewType type, FileListFileInfo fi, uint idx)
        {
            // A type of 0 picks the local list; any other value picks the remote list.
            FileListBase flistBase = (FileListBase)(type == 0 ? (object)_localFileList : (object)_remoteFileList);
            string folderName = null;
            string fileName = null;
            string typeStr = null;
            // Holds the pane's show-hidden-files setting, and stays false when FileMgr is null. It
            // decides the visibility of hidden entries at the end of this method.
            bool IsHiddenFile = false;
            if (FileMgr != null)
            {
                if (type == FMViewType.Local)
                    IsHiddenFile = FileMgr.LocalShowHiddenFiles;
                else
                    IsHiddenFile = FileMgr.RemoteShowHiddenFiles;
            }

            string path;
            if (fi is FileListDriveInfo)
            {
                path = (fi as FileListDriveInfo).DrivePath;
            }
            else 
            { 
                path = flistBase.GetFilePath((byte)0, idx, ref folderName, ref fileName, ref typeStr, null); 
            }
            // The raw modified time packs the FILETIME halves into one 64-bit value: high 1 and
            // low 5 give (1 << 32) + 5 = 4294967301. The low half is cast to uint so a value with
            // its top bit set is not sign-extended. An all-zero FILETIME shows as an empty date
            // string instead of being formatted.
            DirectoryItemInfo dii = new DirectoryItemInfo(fi.IsSystem, 
                                                                  fi.Label, 
                                                                  path, 
                                                                  fi.TypeName, 
                                                                  fi.IsDirectory(), 
                                                                  fi.IsDirectory() ? -1L : (long)fi.FileSize, 
                                                                  ((long)fi.ModifyTime.dwHighDateTime << 32) + (uint)fi.ModifyTime.dwLowDateTime, 
                                                                  (fi.ModifyTime.dwHighDateTime == 0 && fi.ModifyTime.dwLowDateTime == 0) ? "" : Utilities.Time.FromFILETIME(fi.ModifyTime).ToString(_dateTimeFormat),
                                                                  null, 
                                                                  idx);

            // Local entries get shell icons looked up from their path. The ".." entry on either
            // side uses the shared parent-folder drawing when that resource is found.
            if (type == 0)
            {
                if (fi.Label == "..")
                {
                    DrawingImage image = Application.Current.FindResource("icon_file_list_parent") as DrawingImage;
                    if (image != null)
                        dii.Icon = image;
                }
                else
                {
                    if (dii.IsFolder)
                    {
                        dii.Icon = IconReader.GetFolderIcon(path, IconReader.IconSize.Small, IconReader.FolderType.Open);
                    }
                    else
                    {
                        dii.Icon = IconReader.GetFileIcon(path, IconReader.IconSize.Small, false);
                    }
                }
            }
            else
            {
                if (fi.Label == "..")
                {
                    DrawingImage image = Application.Current.FindResource("icon_file_list_parent") as DrawingImage;
                    if (image != null)
                        dii.Icon = image;
                }
                else
                {
                    // Remote icons come from the session's FileManager by IconIdx, taken from
                    // whichever task type owns the tab. With neither task type, or no icon for
                    // that index, the entry keeps the null icon it was built with.
                    FileManager mgr = null;
                    if (this.BackgroundTask is FileTransferTask)
                    {
                        mgr = (BackgroundTask as FileTransferTask).SessionControl.AssignFileMgr();
                    }
                    else if (this.BackgroundTask is RemoteTask)
                    {
                        mgr = (BackgroundTask as RemoteTask).SessionControl.AssignFileMgr();
                    }

                    if (mgr != null)
                    {
                        ImageSource icon = mgr.GetIconByCloudIdx((uint)fi.IconIdx);
                        if (icon != null)
                        {
                            dii.Icon = icon;
                        }
                    }
                }
            }
            // Entries with the value 2 bit set in Attribute are dimmed to 0.4 opacity. They stay
            // visible only when the pane's show-hidden setting is on.
            if ((fi.Attribute & 2) > 0)
            {
                dii.IconOpacity = 0.4;
                dii.IsVisible = IsHiddenFile;
            }
            return dii;
        }

        /// <summary>
        /// Splits Action on '.': one part is the bare action, two or more give the pane name and
        /// then the action, and a third part is an extra argument. For example,
        /// "fvcLocal.FTActionToggleHiddenFiles.show" gives arg fvcLocal, action
        /// FTActionToggleHiddenFiles and offest show. Every handled action returns true, even when
        /// it does nothing; anything else goes to the base class with the untouched string.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            CLogger.LOG_DEBUG(ModuleName, "PreUICommandHandle:{0}", Action);
            var parts = Action.Split('.');
            string action = Action;
            string offest = string.Empty;
            string arg = "";
            if (parts.Length > 1)
            {
                arg = parts[0];
                action = parts[1];
            }
            if(parts.Length > 2)
            {
                offest = parts[2];
            }

            switch (action)
            {
                case TabFileTransfer.FTActionGoBack:
                    if (arg == TabFileTransfer.LocalFileViewName)
                    {
                        DoGoingBack(FMViewType.Local);
                    }
                    else
                    {
                        DoGoingBack(FMViewType.Remote);
                    }
                    return true;
                case TabFileTransfer.FTActionGoNext:
                    if (arg == TabFileTransfer.LocalFileViewName)
                    {
                        DoGoingNext(FMViewType.Local);
                    }
                    else
                    {
                        DoGoingNext(FMViewType.Remote);
                    }
                    return true;
                case TabFileTransfer.FTActionGoHome:
                    FTControlViewModel vm = arg == TabFileTransfer.LocalFileViewName ? LocalVM : RemoteVM;
                    FMViewType type = arg == TabFileTransfer.LocalFileViewName ? FMViewType.Local : FMViewType.Remote;
                    // Home is the empty path. Because forceReload is false, it reloads only when
                    // the pane is not already at root, and it records the move in history.
                    ChangeFolder(type, "", false, true);
                    return true;
                case TabFileTransfer.FTActionRefresh:

                    vm = arg == TabFileTransfer.LocalFileViewName ? LocalVM : RemoteVM;
                    type = arg == TabFileTransfer.LocalFileViewName ? FMViewType.Local : FMViewType.Remote;
                    // Refresh forces a reload of the current path without adding a history entry.
                    ChangeFolder(type, vm.CurrentPath.Path, true, false);
                    return true;
                case TabFileTransfer.FTActionParentFolder: {
                        if (arg == null)
                            return true;
                        vm = arg == TabFileTransfer.LocalFileViewName ? LocalVM : RemoteVM;
                        if (vm == null)
                            return true;
                        // At root (an empty path) there is no parent, so nothing happens.
                        if (vm.CurrentPath.Path.Length <= 0)
                            return true;

                        FileListBase fl = arg == LocalFileViewName ? _localFileList : (FileListBase)_remoteFileList;
                        string path = vm.CurrentPath.Path;
                        // TrimPath removes one level. If the result is null or compares equal to
                        // the current path as a path, the pane goes to root instead.
                        fl.TrimPath(ref path, 1);
                        if (path == null || common.Utilities.UtilExtensions.CompareAsPath(path, vm.CurrentPath.Path))
                        {
                            path = "";
                        }
                        type = arg == LocalFileViewName ? FMViewType.Local : FMViewType.Remote;
                        ChangeFolder(type, path, true, true);
                    }
                    return true;
                case TabFileTransfer.FTActionNewFolder:                          
                    type = arg == TabFileTransfer.LocalFileViewName ? FMViewType.Local : FMViewType.Remote;
                    DoFileNewFolder(type);
                    return true;
                case TabFileTransfer.FTActionToggleHiddenFiles:
                    vm = arg == TabFileTransfer.LocalFileViewName ? LocalVM : RemoteVM;
                    if (vm == null)
                        return true;
                    // Only the literal third segment "show" turns hidden files on. Any other
                    // value, or a missing segment, turns them off.
                    bool show = offest == "show";
                    if (FileMgr != null)
                    {
                        // The setting is written to FileMgr either way, but saved for the session
                        // only when an SrsUUID is available. It is then applied to the items
                        // already listed, so no reload is needed.
                        string uuid = SessionData?.BaseSetting.SrsUUID;
                        if (arg == LocalFileViewName)
                        {
                            FileMgr.LocalShowHiddenFiles = show;
                            if (!string.IsNullOrEmpty(uuid))
                                FileMgr.SaveAttributeSettings(true, uuid);
                        }
                        else
                        {
                            FileMgr.RemoteShowHiddenFiles = show;
                            if (!string.IsNullOrEmpty(uuid))
                                FileMgr.SaveAttributeSettings(false, uuid);
                        }
                    }

                    foreach (DirectoryItemInfo item in vm.DirectoryItems)
                    {
                        if (item.IsHidden)
                        {
                            item.IsVisible = show;
                        }
                    }
                    return true;
                case TabFileTransfer.FTActionDelete:                          
                    type = arg == TabFileTransfer.LocalFileViewName ? FMViewType.Local : FMViewType.Remote;
                    DoFileDelete(type);
                    return true;
                case TabFileTransfer.FTActionRename:
                    // Rename carries the old path and the new name as Base64 of UTF-8. The Base64
                    // alphabet has no '.', so dots in either value survive the split on '.'. With
                    // fewer than four parts, the command is ignored.
                    if(parts.Length >= 4)
                    {
#pragma warning disable CA1416
                        string temp = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts[2]));
                        string newName = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts[3]));
#pragma warning restore CA1416

                        type = arg == TabFileTransfer.LocalFileViewName ? FMViewType.Local : FMViewType.Remote;
                        DoFileRename(type, temp, newName);
                    }
                    return true;
                // Download and upload ignore the pane name: download always goes from remote to
                // local and upload from local to remote. Each runs only when its source pane has a
                // selection.
                case TabFileTransfer.FTActionDownloadFile:
                    if (RemoteVM.SelectedItemCount > 0)
                        DoFileTransfer(FMViewType.Remote, FMViewType.Local);
                    return true;
                case TabFileTransfer.FTActionUploadFile:
                    if (LocalVM.SelectedItemCount > 0)
                        DoFileTransfer(FMViewType.Local, FMViewType.Remote);
                    return true;
                default:
                    return base.PreUICommandHandle(Action);
            }
        }

        /// <summary>
        /// Puts the text, caption and box type into the Alert properties and asks the view to show
        /// them through the "ShowMessage" command. It does not wait for an answer, and nothing is
        /// shown when CommandAction is null.
        /// </summary>
        private void ShowMessage(string message, string caption = "File Transfer", ModalMsgBoxType msgBoxType = ModalMsgBoxType.Common)
        {
           AlertCaption = caption;
           AlertMessage = message;
           AlertMsgBoxType = msgBoxType;
            CommandAction?.Execute("ShowMessage");
        }

        /// <summary>
        /// Creates the completion source before raising the dialog, so the dialog side finds it
        /// through MessageBoxCompletionSource. The await ends only when that side sets a result.
        /// </summary>
        private async Task<(string, bool)> ShowFileExistingMessageAsync(string message, string caption = "File Transfer", ModalMsgBoxType msgBoxType = ModalMsgBoxType.Common)
        {
            _msgBoxCompletionSource = new TaskCompletionSource<(string, bool)>();

            ShowMessage(message, caption, msgBoxType);

            return await _msgBoxCompletionSource.Task;
        }

        /// <summary>
        /// General form of the same pattern. The caller gets the button text, such as "OK",
        /// together with the dialog view model.
        /// </summary>
        private async Task<(string, ModalMsgBoxViewModel)> ShowMessageAsync(string message, string caption = "File Transfer", ModalMsgBoxType msgBoxType = ModalMsgBoxType.Common)
        {
            _genericMsgBoxCompletionSource = new TaskCompletionSource<(string, ModalMsgBoxViewModel)>();

            ShowMessage(message, caption, msgBoxType);

            return await _genericMsgBoxCompletionSource.Task;
         }

        /// <summary>
        /// Rebuilds the pane's breadcrumb (ClickablePaths) and sets CurrentPath from the list. An
        /// empty listing leaves both as they were. The rebuild is posted to the dispatcher and
        /// first waits 300 ms, so this method returns before the breadcrumb changes.
        /// </summary>
        private void UpdateAddressItem(solmetix.PageControls.FMViewType type)
        {
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase flistBase = ((FileListBase)(type == FMViewType.Local ? (object)_localFileList : (object)_remoteFileList));
            FlStatus? fstate = null;
            FInfoType? infoType = FInfoType.Undefined;

            // infoType is filled by this first query. When it reports Drive, the breadcrumb
            // entries are read as drives; otherwise they are read as folders.
            uint nSize = flistBase.GetSize(FInfoType.Undefined, ref fstate, ref infoType);
            if (nSize == 0)
                return;
            
            Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await System.Threading.Tasks.Task.Delay(300);
                FInfoType gfiType = (infoType == FInfoType.Drive) ? FInfoType.Drive : FInfoType.Folder;
                nSize = flistBase.GetSize(gfiType, ref fstate, ref infoType);
                FileListFileInfo fi = new FileListFileInfo(false);
                vm.ClickablePaths.Clear();
                string currentPath = flistBase.CurrentPath;
                string pathParent = currentPath;
                Utilities.Util.TrimPath(ref pathParent, 1);
                string path = "";
                // Each entry gets its path this way: ".." maps to the current path trimmed by one
                // level, and a drive uses its DrivePath. Anything else is the current path +
                // SlashChar + label, so with current path C:\Data, SlashChar '\' and label Logs
                // the result is C:\Data\Logs.
                for (uint i = 0; i < nSize; i++)
                {
                    flistBase.GetFileInfo(i, ref fi, (byte)gfiType);
                    if (fi.Label == "..")
                        path = pathParent;
                    
                    else if(gfiType == FInfoType.Drive)
                        path = (fi as FileListDriveInfo).DrivePath;
                    
                    else
                        path = currentPath + flistBase.SlashChar.ToString() + fi.Label;

                    PathItem pi = new PathItem(fi.Label, path, true);
                    vm.ClickablePaths.Add(pi);
                }
                vm.CurrentPath.Path = flistBase.CurrentPath;
            }));

        }

        /// <summary>
        /// Refreshes both the breadcrumb and the item list of one pane. The item count is read on
        /// the calling thread. Clearing and refilling DirectoryItems runs on the dispatcher under
        /// _lockDirectoryItems, so the bound collection changes only on the UI thread, and OnReSort
        /// follows the refill.
        /// </summary>
        public void UpdateListItem(solmetix.PageControls.FMViewType type)
        {
            UpdateAddressItem(type);
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;
            FlStatus? fstate = FlStatus.None;
            FInfoType? infoType = null;
            FileListBase flistBase = (FileListBase)((type == FMViewType.Local) ? (object)_localFileList : (object)_remoteFileList);
            FileListFileInfo fi = new FileListFileInfo(false);

            uint nSize = flistBase.GetSize(FInfoType.Undefined, ref fstate, ref infoType);
            Application.Current.Dispatcher.BeginInvoke(new Action(() =>
            {
                lock (_lockDirectoryItems)
                {
                    vm.DirectoryItems.Clear();
                    for (uint i = 0; i < nSize; i++)
                    {
                        flistBase.GetFileInfo(i, ref fi, 0);
                        DirectoryItemInfo dii = AddItem(type, fi, i);
                        vm.DirectoryItems.Add(dii);
                    }
                }
                if (OnReSort != null)
                    OnReSort(type);
            }));
        }

        /// <summary>
        /// Stores the pane's root, parent folder and full path with FileMgr, keyed by the session's
        /// SrsUUID, the side and IsOffSession, so LoadDefault can restore them. Does nothing when
        /// FileMgr or SessionData is null.
        /// </summary>
        private void SaveCurrentPath(FMViewType type)
        {
            if(FileMgr != null && SessionData != null)
            {
                string root = "";
                string folder = "";
                string path = "";

                if (type == FMViewType.Local)
                {
                    _localFileList.GetCurrentParentFolder(ref root, ref folder);
                    path = _localFileList.CurrentPath;
                }
                else
                {
                    _remoteFileList.GetCurrentParentFolder(ref root, ref folder);
                    path = _remoteFileList.CurrentPath;
                }
                FileMgr.SaveCurrentPath(
                    SessionData.BaseSetting.SrsUUID,
                    root,
                    folder,
                    path,
                    type == FMViewType.Local,
                    IsOffSession
                );
            }
        }

        /// <summary>
        /// Reverse of SaveCurrentPath: fills root and folder and returns the saved path. It returns
        /// an empty string when FileMgr or SessionData is null.
        /// </summary>
        private string LoadCurrentPath(FMViewType type,ref string root, ref string folder)
        {
            string path = "";
            if (FileMgr != null && SessionData != null)
            {
                path = FileMgr.LoadCurrentPath(
                    SessionData.BaseSetting.SrsUUID,
                    ref root,
                    ref folder,
                    type == FMViewType.Local,
                    IsOffSession
                );
            }
            return path;
        }

        /// <summary>
        /// Creates both file lists on HWNDAttached with icon tables from FileMgr, so FileMgr must
        /// be set first, and SessionData is read without a null check at the end. The local pane
        /// reopens its saved path only if that directory still exists on disk; the remote pane
        /// reopens any non-empty saved path. Otherwise each pane opens at root, and
        /// InitParentFolder runs before ChangeFolder for a restored path.
        /// </summary>
        public void LoadDefault()
        {
            _localFileList = new FileList(HWNDAttached);
            _localFileList.Init(FileMgr.AssignIconTable());
            _remoteFileList = new FileListCloud(HWNDAttached);
            _remoteFileList.Init(FileMgr.AssignIconTable(), FileMgr);
            string root = "";
            string folder = "";
            string path = LoadCurrentPath(FMViewType.Local, ref root, ref folder);
            CLogger.LOG_INFO(ModuleName, "LOCAL -- ({0})", path);  
            if (Directory.Exists(path))
            {
                CLogger.LOG_DEBUG(ModuleName, "LOCAL Init parent folder ({0}) ({1})", root, folder);
                InitParentFolder(FMViewType.Local, root, folder);
                CLogger.LOG_DEBUG(ModuleName, "LOCAL ChangeFolder folder ({0})", path);
                ChangeFolder(FMViewType.Local, path, true, true);

            }
            else
            {
                ChangeFolder(FMViewType.Local, "", true, true);
            }
            UpdateListItem(FMViewType.Local);
            
            path = LoadCurrentPath(FMViewType.Remote, ref root, ref folder);
            CLogger.LOG_INFO(ModuleName, "REMOTE -- ({0})", path);
            if (!string.IsNullOrEmpty(path))
            {
                CLogger.LOG_DEBUG(ModuleName, "REMOTE Init parent folder ({0}) ({1})", root, folder);
                InitParentFolder(FMViewType.Remote, root, folder);
                CLogger.LOG_DEBUG(ModuleName, "REMOTE ChangeFolder folder ({0})", path);
                ChangeFolder(FMViewType.Remote, path, true, true);
            }
            else
            {
                ChangeFolder(FMViewType.Remote, "", true, true);
            }
            
            UpdateListItem(FMViewType.Remote);

            // For an RDP back end, the warning box appears only while FileMgr reports it enabled
            // for this account and server.
            if (SessionData.BaseSetting.BeSrsType == solmetix.Common.BackendSrsType.RDP 
                && FileMgr.IsRdpWarningEnabled(SessionData.BaseSetting.LoginInformation.Account, SessionData.BaseSetting.SrsUUID))
            {
                // RDP first time file transation warning msgbox
                BackgroundTask.ShowModalMessageBoxWithHyperlinkInline(Resources.IDS_MSG_BOX_RDP_FILE_TRANS_WARNING_CAP, Resources.IDS_MSG_BOX_RDP_FILE_TRANS_TXT,
                    Resources.IDS_COMMON_LEARN_MORE, solmetix.definitions.Consts.URL_RDP_FILE_TRANS_LEARN_MORE_URL, "", "", "", "", ModalMsgBoxType.RdpFTWarningMsg, null, this);
            }
        }

        private void InitParentFolder(solmetix.PageControls.FMViewType type, string root, string folder)
        {
            // Uses null-conditional calls, so before LoadDefault creates the lists this does
            // nothing.
            if (type == FMViewType.Local)
            {
                _localFileList?.InitParentFolder(root, folder);
            }
            else
            {
                _remoteFileList?.InitParentFolder(root, folder);
            }
        }

        /// <summary>
        /// Loads a path into a pane after normalising it with CorrectPath. If the result equals the
        /// current path and forceReload is false, nothing loads, but the log line and OnPathChanged
        /// still fire. Otherwise OnRefresh(true) is raised, the list's update event is cleared, and
        /// CurrentPath is set before LoadList starts the load. The path is then saved, and added to
        /// history only when saveAsHistory is true.
        /// </summary>
        public void ChangeFolder(solmetix.PageControls.FMViewType type, string path, bool forceReload, bool saveAsHistory)
        {
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase flistBase = ((FileListBase)(type == FMViewType.Local ? (object)_localFileList : (object)_remoteFileList));
            if (flistBase == null)
                return;

            path = flistBase.CorrectPath(path);
            if (path != vm.CurrentPath.Path  || forceReload)
            {
                if (OnRefresh != null)
                    OnRefresh(type, true);
                // The event is cleared before LoadList, so the check below can only be met by an
                // update that follows this load. For the remote list, OnHandleFileManager sets the
                // event after each reply.
                flistBase.SetUpdateListEvent(false);
                vm.CurrentPath.Path = path;
                flistBase.LoadList(path);
                // WaitForUpdateListEventFinished(100) is the completion check. The timeout handler
                // raises OnRefresh(false); the cancel handler also clears the update event first.
                solmetix.Utilities.AsyncHelper.DoItOrCancelIfAsync(
                        MAX_TIME_LOADING_LIST,
                        1000,
                        delegate { return flistBase.WaitForUpdateListEventFinished(100); },
                        async delegate // Timeout
                        {                            
                            if (OnRefresh != null)
                                OnRefresh(type, false);
                        },
                        async delegate // Cancel
                        {
                            flistBase.SetUpdateListEvent(false);
                            if (OnRefresh != null)
                                OnRefresh(type, false);
                        }
                    );
                // SaveCurrentPath reads the path back from the file list, not from vm.
                SaveCurrentPath(type);
                if (saveAsHistory)
                    vm.SaveCurrentAsHistory();
            }
            CLogger.LOG_INFO(ModuleName, "[{0}] Change Folder [{1}]", type, string.IsNullOrEmpty(path) ? "ROOT" : path);

            if (OnPathChanged != null)
                OnPathChanged(type);
        }

        public void AddFileRecord(FileLogType type, string msg)
        {
            this.OnAddFileRecord?.Invoke(type, msg);
        }

        public void ReloadFileRecord()
        {
            this.OnReloadFileRecord?.Invoke();
        }

        /// <summary>
        /// Entry point for file-manager replies. FILES replies go to the transfer helper while the
        /// remote list reports a transfer. While either list reports a transfer, NEWFOLDER and
        /// PATHCHG go to the helper and DELETE_FILE and RENAME are not acted on. Outside a
        /// transfer, delete errors are shown, the remote pane is refreshed after any delete, rename
        /// or new-folder reply, and PATHCHG is ignored.
        /// </summary>
        public void OnHandleFileManager(FileManagerParamBase param)
        {
            if (param == null)
                return;

            CLogger.LOG_INFO(ModuleName, "UIHandleFMMessage() TYPE({0}) Result({1})", param.Type.ToString(), (int)param.FuncResult);
            switch (param.Type)
            {
                case FileManagerParamType.SHARES:
                    CLogger.LOG_INFO(ModuleName, "ProcCloudFMShares()");
                    ProcCloudFMShares(param);

                    break;
                case FileManagerParamType.FILES:
                    CLogger.LOG_INFO(ModuleName, "ProcCloudFMFiles()");
                    if (_remoteFileList.IsFileTransfering())
                    {
                        this.ProcCloudFMFileTransferReqSubList(param);
                    }
                    else
                    {
                        this.ProcCloudFMFiles(param);
                    }

                    break;
                case FileManagerParamType.DOWNLOAD:
                case FileManagerParamType.UPLOAD:
                    CLogger.LOG_INFO(ModuleName, "ProcCloudFMFileTransfer()");
                    this.ProcCloudFMFileTransfer(param);
                    break;
                case FileManagerParamType.OPEN_FILE:
                    CLogger.LOG_INFO(ModuleName, "FILE OPEN()");
                    

                    break;
                case FileManagerParamType.DELETE_FILE:
                case FileManagerParamType.RENAME:
                case FileManagerParamType.NEWFOLDER:
                    if((_localFileList.IsFileTransfering()) || (_remoteFileList.IsFileTransfering()))
                    {
                        if(param.Type == FileManagerParamType.NEWFOLDER)
                        {
                            this.ProcCloudFMFileTransferReqNewFolder(param);
                        }
                    }
                    else
                    {
                        if(param.Type == FileManagerParamType.DELETE_FILE)
                        {
                            // Any nonzero FuncResult is reported with its code in the text. For
                            // ERROR_FM_FILEOPERATION_INUSED, the system message for Win32 error 32
                            // is appended.
                            if((int)param.FuncResult != 0)
                            {
                                string msg = string.Format(Resources.IDS_FM_MSG_OPERATION_ERR, param.FuncResult);
                                if(param.FuncResult == solmetix.Common.ERROR_RESULT.ERROR_FM_FILEOPERATION_INUSED)
                                {
                                    msg += string.Format(" {0}", new Win32Exception(32).Message);
                                }
                                this.ShowMessage(msg, caption: Resources.IDS_FILEMGR_CAPTION_DEL);
                            }
                        }
                        // The refresh also runs after a failed delete, so the pane is re-read in
                        // every case.
                        this.OperatedRefresh(FMViewType.Remote);
                    }
                    break;
                case FileManagerParamType.SEARCH:
                    CLogger.LOG_INFO(ModuleName, "ProcCloudFMSearch()");
                    this.ProcCloudFMSearch(param);
                    break;
                case FileManagerParamType.PATHCHG:
                    if ((_localFileList.IsFileTransfering()) || (_remoteFileList.IsFileTransfering()))
                    {
                        this.ProcCloudFMFileTransferReqPathChg(param);
                    }
                    break;
            }
            // Set after every reply type, including types without a case above. This is the event
            // that the ChangeFolder wait checks for the remote pane.
            _remoteFileList.SetUpdateListEvent(true);
        }

        /// <summary>
        /// Applies the shares reply. When that succeeds and the remote pane sits at root, the
        /// remote item list is redrawn; a failure is only logged.
        /// </summary>
        private void ProcCloudFMShares(FileManagerParamBase param)
        {
            if (param == null || _remoteFileList == null)
                return;

            if (_remoteFileList.ProcSharesResponse(param))
            {
                if (string.IsNullOrEmpty(RemoteVM.CurrentPath.Path))
                {
                    CLogger.LOG_INFO(ModuleName, "REMOTE root ready, load default folder..");
                    UpdateListItem(FMViewType.Remote);
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "(1) Handle FM response failed!! (shares)...");
            }
        }

        /// <summary>
        /// A sub-folder listing requested during a transfer is passed to the helper under
        /// _lockProgress. Non-files replies and a missing helper are skipped without a log line.
        /// </summary>
        private void ProcCloudFMFileTransferReqSubList(FileManagerParamBase param)
        {
            if (param == null || _remoteFileList == null)
                return;

            FileManagerParamFiles param_files = param as FileManagerParamFiles;
            if (param_files == null)
                return;

            lock (_lockProgress)
            {
                if (_fileTransferHelper != null)
                {
                   _fileTransferHelper.HandleFMMsg(param_files);
                   CLogger.LOG_INFO(ModuleName, "Transfer request sub list [{0}] {1}!! ({2})...", param_files.FolderPath, ((int)param.FuncResult == 0) ? "done" : "failed", param.FuncResult);
                }
            }
        }

        /// <summary>
        /// Same routing for path-change replies, with a debug line when no helper is set.
        /// </summary>
        private void ProcCloudFMFileTransferReqPathChg(FileManagerParamBase param)
        {
            if (param == null)
                return;

            FileManagerParamPathChg param_pathchg = param as FileManagerParamPathChg;
            if (param_pathchg == null)
                return;

            lock (_lockProgress)
            {
                if (_fileTransferHelper != null)
                {
                    _fileTransferHelper.HandleFMMsg(param_pathchg);
                    CLogger.LOG_INFO(ModuleName, "Transfer request path change [{0}] {1}!! ({2})...", param_pathchg.Path, ((int)param.FuncResult == 0) ? "done" : "failed", param.FuncResult);
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, "Empty FileTransferHelper!");
                }
            }
        }

        /// <summary>
        /// Same routing for new-folder replies that arrive during a transfer.
        /// </summary>
        private void ProcCloudFMFileTransferReqNewFolder(FileManagerParamBase param)
        {
            if (param == null)
                return;

            FileManagerParamNewFolder param_newfolder = param as FileManagerParamNewFolder;
            if (param_newfolder == null)
                return;

            lock (_lockProgress)
            {
                if (_fileTransferHelper != null)
                {
                    _fileTransferHelper.HandleFMMsg(param_newfolder);
                    CLogger.LOG_INFO(ModuleName, "Transfer request new folder [{0}] {1}!! ({2})...", param_newfolder.FilePath, ((int)param.FuncResult == 0) ? "done" : "failed", param.FuncResult);
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, "Empty FileTransferHelper!");
                }
            }
        }

        /// <summary>
        /// A null-path error sends the remote pane back to root and records it in history.
        /// Otherwise a successfully applied listing redraws the pane, and a failure is only logged.
        /// </summary>
        private void ProcCloudFMFiles(FileManagerParamBase param)
        {
            if (param == null || _remoteFileList == null)
                return;

            if(param.FuncResult == solmetix.Common.ERROR_RESULT.ERROR_FM_INFO_NULLPATH)
            {
                this.ChangeFolder(FMViewType.Remote, "", true, true);
                return;
            }

            if (_remoteFileList.ProcFilesResponse(param))
            {
                UpdateListItem(FMViewType.Remote);
            }
            else
            {
                CLogger.LOG_INFO(ModuleName, "(1) Handle FM response failed!! (files)...");
            }
        }

        private void ProcCloudFMFileTransfer(FileManagerParamBase param)
        {
            if (param == null || _remoteFileList == null)
                return;
        }

        /// <summary>
        /// Re-reads the pane's current folder after an operation. A 100 ms delay on the thread pool
        /// comes first; ChangeFolder is then called from that pool thread with forceReload true and
        /// no history.
        /// </summary>
        void OperatedRefresh(FMViewType type)
        {
            Task.Run(async () =>
            {
                await System.Threading.Tasks.Task.Delay(100);
                if (type == FMViewType.Local)
                {
                    ChangeFolder(type, LocalVM.CurrentPath.Path, true, false);
                }
                else
                {
                    ChangeFolder(type, RemoteVM.CurrentPath.Path, true, false);
                }
            });
        }

        /// <summary>
        /// Search results are applied to the remote list and redrawn the same way as FILES replies.
        /// </summary>
        private void ProcCloudFMSearch(FileManagerParamBase param)
        {
            if (param == null || _remoteFileList == null)
                return;

            if(_remoteFileList.ProcSearchResponse(param))
            {
                UpdateListItem(FMViewType.Remote);
            }
            else
            {
                CLogger.LOG_INFO(ModuleName, "(1) Handle FM response failed!! (files)...");
            }
        }

        /// <summary>
        /// Finds the listed item whose Path equals path and renames it by its listing Index. Only
        /// the first match is used, and nothing happens at root or when no item matches. The pane
        /// is refreshed whether or not the rename succeeded.
        /// </summary>
        private async Task DoFileRename(solmetix.PageControls.FMViewType type, string path, string newName)
        {
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase fileList = (type == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            if (fileList != null)
            {
                if (!string.IsNullOrEmpty(vm.CurrentPath.Path))
                {
                    foreach (DirectoryItemInfo di in vm.DirectoryItems)
                    {
                        if (di.Path == path)
                        {
                            if(fileList.RenameFile(2, di.Index, newName))
                            {
                                CLogger.LOG_INFO(ModuleName, "[{0}] DoFileDelete ...rename {1}", type, path);
                            }
                            else
                            {
                                CLogger.LOG_INFO(ModuleName, "[{0}] DoFileDelete ...failed to rename file {1}", type, path);
                            }
                            OperatedRefresh(type);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Asks OK/Cancel with a single-item message, or with IDS_FILEMGR_MSG_DEL_MULTI formatted
        /// with the count when more are selected (3 items gives the text with 3). It then passes
        /// the Index of every selected item to RemoveFile. A return of 0 is logged as success, and
        /// the pane is refreshed either way. Nothing happens at root or with no selection.
        /// </summary>
        private async Task DoFileDelete(solmetix.PageControls.FMViewType type)
        {
            FTControlViewModel destVM = type == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase destFileList = (type == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            if (destFileList != null)
            {
                if (!string.IsNullOrEmpty(destVM.CurrentPath.Path))
                {
                    if (destVM.SelectedItemCount <= 0)
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] DoFileDelete ...nothing to delete", type);
                        return;
                    }

                    string msg = Resources.IDS_FILEMGR_MSG_DEL;
                    if (destVM.SelectedItemCount > 1)
                    {
                        msg = string.Format(Resources.IDS_FILEMGR_MSG_DEL_MULTI, destVM.SelectedItemCount);
                    }

                    var result = await this.ShowMessageAsync(msg, caption: Resources.IDS_FILEMGR_CAPTION_DEL, msgBoxType: ModalMsgBoxType.OKCancel);
                    if (result.Item1 == "OK")
                    {
                        List<uint> list = new List<uint>();
                        foreach (DirectoryItemInfo di in destVM.DirectoryItems)
                        {
                            if (!di.IsSelected)
                                continue;
                            list.Add(di.Index);
                        }

                        ushort resultRd = destFileList.RemoveFile(2, list);
                        if (resultRd == 0)
                        {
                            CLogger.LOG_INFO(ModuleName, "[{0}] DoFileDelete ...delete {1} file(s)", type, list.Count);
                        }
                        else
                        {
                            CLogger.LOG_INFO(ModuleName, "[{0}] DoFileDelete ...failed to delete rd({1})", type, resultRd);
                        }
                        OperatedRefresh(type);
                    }

                }
            }
        }

        /// <summary>
        /// GotoHistory(-1) gives the index of the entry to open. If it lies within PreviousList,
        /// that path opens without forcing a reload and without writing history, so stepping back
        /// does not add entries.
        /// </summary>
        private void DoGoingBack(solmetix.PageControls.FMViewType type)
        {
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase flBase = (FileListBase)((type == FMViewType.Local) ? (object)_localFileList : (object)_remoteFileList);
            if (flBase == null)
                return;

            int idx = vm.GotoHistory(-1);
            if (vm.PreviousList.Count > idx)
            {
                ChangeFolder(type, vm.PreviousList[idx].Path, false, false);
            }
        }

        /// <summary>
        /// Mirror of DoGoingBack, using GotoHistory(1).
        /// </summary>
        private void DoGoingNext(solmetix.PageControls.FMViewType type)
        {
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;

            int idx = vm.GotoHistory(1);
            if (vm.PreviousList.Count > idx)
            {
                ChangeFolder(type, vm.PreviousList[idx].Path, false, false);
            }
        }

        /// <summary>
        /// Prompts with a text-input box, and only "OK" creates a folder named by InputText. The
        /// pane then refreshes whether creation succeeded or not. At root, or before the list
        /// exists, no prompt appears.
        /// </summary>
        private async Task DoFileNewFolder(solmetix.PageControls.FMViewType type)
        {
            FTControlViewModel destVM = type == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase destFileList = (type == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            if (destFileList != null && !string.IsNullOrEmpty(destVM.CurrentPath.Path))
            {
                var result = await this.ShowMessageAsync(Resources.IDS_FILEMGR_CREATE_FOLDER_DESC, Resources.IDS_FILEMGR_TITLE_FOLDER, ModalMsgBoxType.TextInput);
                if(result.Item1 == "OK")
                {
                    string folder = result.Item2.InputText;
                    bool res = destFileList.CreateFolder(4, folder);
                    if (res)
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] DoFileNewFolder ...new folder [{1}]", type, folder);
                    }
                    else
                    {
                        CLogger.LOG_INFO(ModuleName, "[{0}] DoFileNewFolder ...failed to create folder [{1}]", type, folder);
                    }
                    OperatedRefresh(type);
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, "[{0}] DoFileNewFolder ...abort!", type);
                }   
            }
        }

        /// <summary>
        /// Builds the list of indexes to transfer, checking size and name clashes item by item,
        /// then hands it to the helper and awaits the whole transfer. It needs a selection in the
        /// source pane and a destination pane that is not at root.
        /// </summary>
        private async Task DoFileTransfer(solmetix.PageControls.FMViewType from, solmetix.PageControls.FMViewType to)
        {
            FTControlViewModel fromVM = from == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase sourceFilelsit = (from == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            FTControlViewModel destVM = to == FMViewType.Local ? LocalVM : RemoteVM;
            FileListBase destFileList = (to == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;

            if (fromVM.SelectedItemCount == 0 || destVM.CurrentPath.Path == "")
                return;
            CLogger.LOG_INFO(ModuleName, "({0}) From [{1}].....", from, fromVM.CurrentPath.Path);

            int selCount = 0;
            int totalSelectedFiles = fromVM.SelectedItemCount;
            int result = -1;
            int lastResult = 0;
            bool applyAll = false;
            List<uint> lstSelected = new List<uint>();
            // Query if file exits in the destination host
            foreach (DirectoryItemInfo item in fromVM.DirectoryItems)
            {
                // System items are skipped. selCount counts only the others, and the loop ends
                // once it reaches SelectedItemCount.
                if (!item.IsSystem && item.IsSelected)
                {
                    ++selCount;
                    // One oversized item cancels the whole transfer, not just that item.
                    if (!this.VerifyFileSize(from, item.Index))
                    {
                        CLogger.LOG_INFO(ModuleName, "Abort trasnferring of the file size is more than 64 GB. ");
                        return;
                    }

                    // remaining decides whether the overwrite prompt offers apply-to-all; it is 0
                    // for the last counted item.
                    int remaining = totalSelectedFiles - selCount;
                    string currentPath = item.Path;
                    Util.TrimPath(ref currentPath, 1);
                    // Once apply-to-all is ticked, the flag is passed in and the returned checkbox
                    // state is discarded. Before that, the prompt's checkbox state becomes
                    // applyAll.
                    if (applyAll)
                    {
                        (result, _) = await this.VerifyDestFileExists(to, item.Name, destVM.CurrentPath.Path, true, remaining);
                    }
                    else
                    {
                        (result, applyAll) = await this.VerifyDestFileExists(to, item.Name, destVM.CurrentPath.Path, applyAll, remaining);
                    }
                    // The codes are 1 for absent, 2 for overwrite, 0 for skip and 3 for exists
                    // under apply-to-all. A 3 takes the decision of the last prompted item, and
                    // only 0 or 2 update lastResult. Example: three clashing files, the first
                    // answered Overwrite with apply-to-all ticked, give lastResult 2; the next two
                    // return 3 and become 2, so all three are added. Answering Skip instead makes
                    // lastResult 0, and the other two are left out.
                    if (result == 3)
                    {
                        result = lastResult;
                    }
                    else if (result != 1)
                    {
                        lastResult = result;
                    }
                    // Absent files (1) and confirmed overwrites (2) are queued.
                    if (result > 0)
                    {
                        lstSelected.Add(item.Index);
                        CLogger.LOG_INFO(ModuleName, "({0})  -- [{1}]", from, item.Name);
                    }
                    if (selCount >= totalSelectedFiles)
                        break;
                }
            }
            CLogger.LOG_INFO(ModuleName, "({0}) --- {1} objects ---", from, lstSelected.Count);
            if (lstSelected.Count <= 0)
            {
                CLogger.LOG_INFO(ModuleName, "Abort trasnferring of empty data");
                return;
            }

            // isDownload is true when the source is the remote pane. The progress view is shown,
            // the busy flag set and the helper's processing awaited. Afterwards the source list's
            // transfer list is ended, the flag cleared and OnTransferDone raised.
            AddFileTransfer((from == FMViewType.Remote), sourceFilelsit, destFileList, lstSelected, destVM.CurrentPath.Path);
            this.CommandAction.Execute("ShowFTProgress");
            this.IsFileTransferringInProgress = true;
            uint tuid = await _fileTransferHelper.DoProcessingAsync();
            sourceFilelsit.TerminateTransferList();
            this.IsFileTransferringInProgress = false;
            CLogger.LOG_INFO(ModuleName, "File transferring -- {0}", tuid);

            if (this.OnTransferDone != null)
                this.OnTransferDone();
        }

        /// <summary>
        /// Rejects an item of 64 GiB or more: 64 × 1024 × 1024 × 1024 = 68,719,476,736 bytes, and a
        /// size exactly equal to that already fails. On failure the user sees a message, and an
        /// error record names the file and both computer names.
        /// </summary>
        private bool VerifyFileSize(solmetix.PageControls.FMViewType type, uint idx)
        {
            FileListBase indexDoc = (type == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            long fileSize = indexDoc.GetFileSize(0, idx);
            int limitedGB = 64;
            long limitedFileSize = ((long)limitedGB) * (((long)0x400) * ((long)0x400) * ((long)0x400));
            if (fileSize >= limitedFileSize)
            {
                string message = string.Format(Resources.IDS_FILEMGR_MSG_4GFILESIZE_DESC, limitedGB);
                ShowMessage(message, Resources.IDS_FILEMGR_MSG_4GFILESIZE_TTL);

                // remoteText is the source pane's computer name and localText the other pane's,
                // whichever side the source is on.
                string remoteText = type == FMViewType.Remote ? this.RemoteVM.ComputerName : this.LocalVM.ComputerName;
                string localText = type == FMViewType.Remote ? this.LocalVM.ComputerName : this.RemoteVM.ComputerName;

                string folderName = null;
                string fileName = null;
                string typeStr = null;
                string path = indexDoc.GetFilePath(0, idx, ref folderName, ref fileName, ref typeStr, null);
                AddFileRecord(TabFileTransfer.FileLogType.error, string.Format(Resources.IDS_STATUS_TRS_FAIL, Path.GetFileName(path), remoteText, localText));
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns (code, appliedAll). Code 1 means the item is absent, the label is empty, or the
        /// destination is a remote folder that is not the one being viewed, so nothing is checked.
        /// Code 2 means overwrite was confirmed, 0 means declined, and 3 means it exists and the
        /// overwrite box's apply-to-all was already ticked. The second value is the checkbox state
        /// from the prompt.
        /// </summary>
        private async Task<(int, bool)> VerifyDestFileExists(FMViewType type, string label, string destFolder, bool hasAppliedAll, int remainingFileCount = 0)
        {
            bool hasAppliedAll2 = false;
            int result = 1;
            if (string.IsNullOrEmpty(label))
            {
                return (result, hasAppliedAll2);
            }
            FileListBase destFileList = (type == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            FTControlViewModel vm = type == FMViewType.Local ? LocalVM : RemoteVM;

            bool exist = false;
            // When the destination folder is the one shown in that pane, the pane's listing
            // answers. Otherwise only a local folder can be checked on disk.
            if (destFolder == vm.CurrentPath.Path)
            {
                if (destFileList.IsFileExists(label))
                {
                    exist = true;
                }
            }
            else if (type == FMViewType.Local)
            {
                // Only a regular file at destFolder\label counts as a clash; a directory with that
                // name is not reported.
                string path = string.Format("{0}\\{1}", destFolder, label);
                if (File.Exists(path))
                {
                    FileAttributes attr = File.GetAttributes(path);
                    if (attr != 0 && (attr & FileAttributes.Directory) == 0)
                    {
                        exist = true;
                    }
                }
            }
            else
            {
                return (1, hasAppliedAll2);
            }

            if (exist)
            {
                if (hasAppliedAll)
                {
                    return (3, true);
                }
                var text = string.Format(Resources.IDS_FILEMGR_MSG_OVERWRITE, label);
                // The window's overwrite box: its apply-to-all checkbox appears only when more
                // selected items follow. For the last item Overwrite/Skip alone is offered.
                var flag = (remainingFileCount > 0) ? (ModalMsgBoxType.OverwriteRequest) : (ModalMsgBoxType.OverwriteRequestWithoutApplyAll);
                var fileOverriteResult = await this.ShowFileExistingMessageAsync(text, Resources.IDS_FILEMGR_TITLE, flag);
                hasAppliedAll2 = fileOverriteResult.Item2;
                // Overwrite counts only when the dialog returns exactly "FileOverwritten". Any
                // other answer, including Skip, declines this item.
                if (fileOverriteResult.Item1 == "FileOverwritten")
                {
                    result = 2;
                }
                else
                {
                    result = 0;
                }
            }
            return (result, hasAppliedAll2);
        }

        /// <summary>
        /// Only configures the helper. It does nothing for a null list, an empty selection or a
        /// missing helper, and a false result from SetTransferInfo is only logged.
        /// </summary>
        private void AddFileTransfer(bool isDownload, FileListBase flFrom, FileListBase flTo, List<uint> lstFiles, string destFolder)
        {
            if (flFrom == null || flTo == null || lstFiles.Count <= 0)
                return;

            if (_fileTransferHelper == null)
                return;

            bool ret = _fileTransferHelper.SetTransferInfo(isDownload, flFrom, flTo, lstFiles, destFolder);
            if (ret == false)
            {
                CLogger.LOG_ERR(ModuleName, "failed to start progress dialog");
                return;
            }
        }

        /// <summary>
        /// Maps upload to the upstream aggregate permission and download to the downstream one,
        /// using the session of the owning task. Any other task type gives false.
        /// </summary>
        public bool IsAggregatePermissionOn(bool isUpload)
        {
            if (this.BackgroundTask is FileTransferTask)
            {
                if (isUpload)
                    return (this.BackgroundTask as FileTransferTask).SessionControl.IsAggregatePermissionOn(Sessions.SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_UPSTREAM);
                else
                    return (this.BackgroundTask as FileTransferTask).SessionControl.IsAggregatePermissionOn(Sessions.SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_DOWNSTREAM);
            }
            else if (this.BackgroundTask is RemoteTask)
            {
                if (isUpload)
                    return (this.BackgroundTask as RemoteTask).SessionControl.IsAggregatePermissionOn(Sessions.SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_UPSTREAM);
                else
                    return (this.BackgroundTask as RemoteTask).SessionControl.IsAggregatePermissionOn(Sessions.SRC_AGGREGATE_SESSION_PERMISSION.FILE_TRANSFER_DOWNSTREAM);
            }
            return false;
        }

        /// <summary>
        /// Home, ParentFolder and NewFolder are enabled only away from root. Previous and Next
        /// depend on the position in history, and any other button gives false.
        /// </summary>
        public bool IsBtnSupport(solmetix.PageControls.FMViewType viewType, solmetix.PageControls.FMBtnType btnType)
        {
            FileListBase fl = (viewType == FMViewType.Local) ? (FileListBase)_localFileList : (FileListBase)_remoteFileList;
            FTControlViewModel vm = viewType == FMViewType.Local ? LocalVM : RemoteVM;
            switch (btnType)
            {
                case FMBtnType.Home:
                    if (fl.CurrentPath != "")
                        return true;
                    break;
                case FMBtnType.Previous:
                    if (vm.AtFirstOfHistory()==false)
                        return true;
                    break;
                case FMBtnType.Next:
                    if (vm.AtLastOfHistory()==false)
                        return true;
                    break;
                case FMBtnType.ParentFolder:
                    if (fl.CurrentPath != "")
                        return true;
                    break;
                case FMBtnType.NewFolder:
                    if (fl.CurrentPath != "")
                        return true;
                    break;
            }
            return false;
        }

        /// <summary>
        /// Shows a common box whose OK handler forces a reload of both panes at their current
        /// paths, without adding history.
        /// </summary>
        public void ShowErrorMsg(string title, string msg)
        {
            KeyValuePair<string, Action<object>>[] selections = new[] {
               new KeyValuePair<string, Action<object>>(
                    "OK", ( object o ) =>
                    {
                        ChangeFolder(FMViewType.Local, this.LocalVM.CurrentPath.Path, true, false);
                        ChangeFolder(FMViewType.Remote, this.RemoteVM.CurrentPath.Path, true, false);
                    }
                )};
            BackgroundTask.ShowModalMessageBox(title, msg, ModalMsgBoxType.Common, selections, this);           
        }
    }
}
