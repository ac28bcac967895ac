/*
 * Runs a two-pane file transfer page with a local and a remote pane. On load it binds to a
 * TabFileTransfer data context and hooks the pane events and data-context callbacks, each only
 * when that callback slot is still empty. It also hooks the host window's message loop and starts
 * an idle ticker. Session start and close callbacks turn the panes and the upload and download
 * buttons on or off according to aggregate permission. A transfer log is kept in a list capped at
 * 500 entries and shown in a RichTextBox, and UI work from timer or callback threads is sent to
 * the dispatcher.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using solmetix.Controls;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Utilities;
using static solmetix.Utilities.hotkeyproc;
using solmetix.ViewModel;
namespace solmetix.PageControls
{
    /// <summary>
    /// Interaction logic for PageFileTransfer.xaml
    /// </summary>
    public partial class PageFileTransfer : UserControl, ILogSource
    {
        /// <summary>
        /// Standard Win32 message ids; WndProc treats a WM_COMMAND whose wParam is zero as a
        /// request to refresh the local pane, and reads pointer coordinates from WM_MOUSEMOVE.
        /// </summary>
        private const int WM_COMMAND = 0x0111;
        private const int WM_MOUSEMOVE = 0x0200;

        /// <summary>
        /// Set from DataContext in OnLoaded and null before that, which is why the timer and
        /// session callbacks return early while it is unset.
        /// </summary>
        TabFileTransfer         _DataContext;
        /// <summary>
        /// First fires after 2 s and then every second, but only its first tick after the data
        /// context is set does any work; TabClosed disposes it.
        /// </summary>
        System.Threading.Timer  _timer;
        /// <summary>
        /// Cleared by the first timer tick that sees a data context; while it is still true,
        /// OnLoaded keeps the toolbar row at zero height.
        /// </summary>
        private bool            _firstTimeConnected = true;
        UserIdleTicker          _userIdleTicker;
        /// <summary>
        /// The first log line goes into the document's existing first paragraph rather than a new
        /// one, so the log does not start with an empty block.
        /// </summary>
        private bool            _firstRecord = true;
        /// <summary>
        /// The icon item the pointer last left; its background is reset when the pointer enters a
        /// different item.
        /// </summary>
        IconItem                _lastThroughIconicToolbarItem;
        /// <summary>
        /// Backing store for the log, capped at 500 by AppendRecord and replayed by OnReloadRecord;
        /// it is read and written under _RecordLock.
        /// </summary>
        List<RecordMsg>         _RecordList = new List<RecordMsg>();
        private readonly object _RecordLock = new object();
        /// <summary>
        /// Kept so a repeated load can drop the hook from the previous source before hooking again,
        /// and so TabClosed can remove it.
        /// </summary>
        HwndSource              _hwndSource;

        public PageFileTransfer()
        {
            InitializeComponent();
            this.Loaded += OnLoaded;
            // The callback runs on a thread-pool thread, so OnTimer must not touch UI elements
            // directly.
            _timer = new Timer(OnTimer, null, 2 * 1000, 1 * 1000);
        }
        
        public string ModuleName
        {
            get { return "File Transfer"; }
        }

        /// <summary>
        /// Hook on the host window's message loop; it returns zero for every message and signals
        /// consumption only through the handled flag.
        /// </summary>
        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            IntPtr hRet = (IntPtr)0;            
            switch (msg)
            {
                case WM_COMMAND:
                    
                    // Only a zero wParam is consumed, and it triggers a local list refresh; other
                    // WM_COMMAND values pass on to normal processing.
                    if((int)wParam == 0)
                    {
                        if (_DataContext != null)
                        {
                            _DataContext.UpdateListItem(FMViewType.Local);
                        }
                        handled = true;
                    }
                    break;
                case WM_MOUSEMOVE:
                    // lParam packs client coordinates, x in the low word and y in the high word; a
                    // low word of 100 and a high word of 200 give x 100 and y 200.
                    int xpos = (int)Win32.LoWord((uint)lParam);
                    int ypos = (int)Win32.HiWord((uint)lParam);
                    if (_DataContext?.BackgroundTask != null)
                    {
                        _DataContext.BackgroundTask.CheckUpperEdgeTrigger(_DataContext, this, xpos, ypos);
                    }
                    // Left unhandled so WPF still gets its normal mouse-move handling after the
                    // edge check.
                    handled = false;
                    break;
            }
            return hRet;
        }

        private void OnTimer(Object state)
        {
            if (_DataContext == null)
                return;

            if (_firstTimeConnected)
            {
                _firstTimeConnected = false;
                // Posted to the dispatcher because this runs on the timer thread; the row opens to
                // 40 px once, since the flag was cleared just above.
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    rowTopPane.Height = new GridLength(40);
                }));
            }
        }

        /// <summary>
        /// Loaded can fire again when the page is re-added to the visual tree, and the null checks
        /// on each delegate slot stop a handler being subscribed twice. If a slot already holds any
        /// other handler, this page's handler is not added.
        /// </summary>
        private async void OnLoaded(object sender, RoutedEventArgs args)
        {
            if (this.DataContext is TabFileTransfer dc)
            {
                _DataContext = dc;

                if (this.fvcLocal.OnPathChanged == null)
                {
                    fvcLocal.OnPathChanged += this.OnLocalPathChangedFromUI;
                }
                if (this.fvcLocal.OnFileSelected == null)
                {
                    fvcLocal.OnFileSelected += this.OnLocalFileSelected;
                }
                if (this.fvcLocal.OnFileDoubleClicked == null)
                {
                    fvcLocal.OnFileDoubleClicked += this.OnLocalFileDoubleClicked;
                }
                if (this.fvcRemote.OnPathChanged == null)
                {
                    fvcRemote.OnPathChanged += this.OnRemotePathChangedFromUI;
                }
                if (this.fvcRemote.OnFileSelected == null)
                {
                    fvcRemote.OnFileSelected += this.OnRemoteFileSelected;
                }
                if(_DataContext.OnPathChanged == null)
                {
                    _DataContext.OnPathChanged += OnPathChanged;
                }
                if (_DataContext.OnTransferDone == null)
                {
                    _DataContext.OnTransferDone += OnTransferDone;
                }
                if (_DataContext.OnReSort == null)
                {
                    _DataContext.OnReSort += OnReSort;
                }
                if (_DataContext.OnRefresh == null)
                {
                    _DataContext.OnRefresh += OnRefresh;
                }
            }
            if (_DataContext.InvalidateVisualHandler == null)
            {
                _DataContext.InvalidateVisualHandler = RefreshUI;
            }

            // Removing the hook from the previous source before adding it to the current one keeps
            // a reload from running WndProc twice per message.
            HwndSource source = (HwndSource)HwndSource.FromVisual(this);
            _hwndSource?.RemoveHook(WndProc);
            _hwndSource = source;
            source.AddHook(new HwndSourceHook(WndProc));
            // The toolbar row stays collapsed at the first load; the timer opens it later.
            if (_firstTimeConnected)
                rowTopPane.Height = new GridLength(0);

            if (_DataContext.TabClosedHandler == null)
            {
                _DataContext.TabClosedHandler += TabClosed;
            }
            if (_DataContext.SessionStarted == null)
            {
                _DataContext.SessionStarted += SessionStarted;
            }
            if (_DataContext.SessionClosed == null)
            {
                _DataContext.SessionClosed += SessionClosed;
            }

            if (_DataContext.OnRefreshToolbar == null)
            {
                _DataContext.OnRefreshToolbar += RefreshToolbar;
            }

            // Background tasks that implement the notification interface are told that the page
            // finished loading.
            if (_DataContext?.BackgroundTask is IDataBindingNotification notification)
                notification.OnPageLoaded(_DataContext);

            // Created once per page instance; its action runs the "ResetUserIdleTick" command, and
            // 5000 ms is passed as its second argument.
            if (_userIdleTicker == null)
            {
                _userIdleTicker = new UserIdleTicker(() =>
                {
                    _DataContext.CommandAction.Execute("ResetUserIdleTick");
                }, 5 * 1000);
                _userIdleTicker.Start();
            }
            
            // Reassigned on every load. Invoke blocks the caller until AddRecord has run on the UI
            // thread, so records from worker threads are appended in the order they arrive.
            _DataContext.OnAddFileRecord = (TabFileTransfer.FileLogType type, string msg)=>
            {
                System.Windows.Application.Current.Dispatcher.Invoke(new Action(() =>
                {
                    AddRecord(type, msg);
                }));
            };
            _DataContext.OnReloadFileRecord = OnReloadRecord;

            // Waits 2 s before checking the session; an error state is only logged, because no
            // loading work follows this point.
            await Task.Delay(1*1000*2);

            if (_DataContext.SessionData?.SessionState == SESSION_STATE.STATE_ERROR)
            {
                CLogger.LOG_ERR(ModuleName, "session error, stop loading page");
                return;
            }
        }
        /// <summary>
        /// Prefixes the message with a bracketed local timestamp to the minute, then appends it
        /// under the lock shared with the replay in OnReloadRecord.
        /// </summary>
        void AddRecord(TabFileTransfer.FileLogType type, string msg)
        {
            lock (_RecordLock)
            {
                var m = new RecordMsg();
                m.Type = type;
                m.Message = "[" + System.DateTime.Now.ToString("yyyy-MM-dd HH:mm") + "] " + msg;
               AppendRecord(m, true);
            }
        }
        /// <summary>
        /// newLog is false during replay so the list is not filled with duplicates; each line uses
        /// the body text style and the info colour, and error lines switch to the error colour.
        /// </summary>
        void AppendRecord(RecordMsg msg,bool newLog)
        {
            if(newLog)
                _RecordList.Add(msg);
            Run nRun = new Run(msg.Message);
            nRun.FontSize = (double)(Application.Current.FindResource("Text.Body.03.FontSize"));
            nRun.FontFamily = (FontFamily)(Application.Current.FindResource("Text.Body.03.FontFamily"));
            nRun.FontWeight = (FontWeight)(Application.Current.FindResource("Text.Body.03.FontWeight"));
            nRun.Foreground = new
            SolidColorBrush((Color)(Application.Current.FindResource("FileTransfer.Log.Info")));
            if(msg.Type == TabFileTransfer.FileLogType.error)
            {
                nRun.Foreground = new SolidColorBrush((Color)(Application.Current.FindResource("FileTransfer.Log.Err")));
            }

            // After OnReloadRecord clears the document, FirstBlock is null, so replayed lines each
            // get their own paragraph; once _firstRecord is false, every line gets a new one.
            Paragraph para = (Paragraph)FileRecord.Document.Blocks.FirstBlock;
            if (_firstRecord && para != null)
                para.Inlines.Add(nRun);
            else
            {
                Paragraph n = new Paragraph();
                n.Inlines.Add(nRun);
                FileRecord.Document.Blocks.Add(n);
            }

            _firstRecord = false;
            // Keeps list and document the same length: with 500 entries, adding one makes 501, so
            // the oldest list item and the first paragraph are removed, bringing it back to 500.
            // Replay never hits this, since it adds nothing to the list.
            if (_RecordList.Count > 500)
            {
                _RecordList.RemoveAt(0);
                FileRecord.Document.Blocks.Remove(FileRecord.Document.Blocks.FirstBlock);
            }
        }
        /// <summary>
        /// Rebuilds the log document from the list on the UI thread, then forces both panes to
        /// refresh their contents.
        /// </summary>
        public void OnReloadRecord()
        {
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                lock (_RecordLock)
                {
                    FileRecord.Document.Blocks.Clear();
                    foreach (var item in _RecordList)
                    {
                        AppendRecord(item, false);
                    }
                }

                fvcLocal.ForceRefresh();
                fvcRemote.ForceRefresh();
            }));
        }

        /// <summary>
        /// Teardown runs in this order: stop the idle ticker, dispose the timer, unhook the message
        /// loop, then send either "StopFileManager" in session mode or "ToolbarDisConn" otherwise.
        /// </summary>
        private void TabClosed()
        {
            if(_userIdleTicker != null)
            {
                _userIdleTicker.Stop();
            }
            _timer?.Dispose();
            _hwndSource?.RemoveHook(WndProc);
            
            if(_DataContext?.IsInSessionMode == true)
            {
                _DataContext?.CommandAction.Execute("StopFileManager");
            }
            else
            {
                _DataContext?.CommandAction.Execute("ToolbarDisConn");
            }            
        }
        /// <summary>
        /// Records the online status, removes the disabling overlay and makes both path lists
        /// editable. It then sets the upload and download icons and tooltips from aggregate
        /// permission; the tooltip text later serves as the check in OnLocalFileSelected and
        /// OnRemoteFileSelected.
        /// </summary>
        private void SessionStarted(BgTask task)
        {
            if (_DataContext == null)
                return;
            
            AddRecord(TabFileTransfer.FileLogType.info, Properties.Resources.IDS_FILE_STATUS_SYS_ONLINE);
            DisableGrid.Visibility = Visibility.Collapsed;
            fvcLocal.OftenList.IsEditable = true;
            fvcRemote.OftenList.IsEditable = true;

            this.Dispatcher.Invoke(new Action(() =>
            {
                _DataContext.startDeviceDetection();
            }));

            if (_DataContext.IsAggregatePermissionOn(true))
            {
                UploadImage.Source = Application.Current.FindResource("icon_file_upload") as DrawingImage;
                UploadGrid.ToolTip = Properties.Resources.IDS_FILEMGR_UPLOAD;
            }
            else
            {
                UploadImage.Source = Application.Current.FindResource("icon_file_upload_limited") as DrawingImage;
                UploadGrid.ToolTip = Properties.Resources.IDS_FILEMGR_DIRECTION_LIMITED;
            }

            if (_DataContext.IsAggregatePermissionOn(false))
            {
                DownloadImage.Source = Application.Current.FindResource("icon_file_download") as DrawingImage;
                DownloadGrid.ToolTip = Properties.Resources.IDS_FILEMGR_DOWNLOAD;
            }
            else
            {
                DownloadImage.Source = Application.Current.FindResource("icon_file_download_limited") as DrawingImage;
                DownloadGrid.ToolTip = Properties.Resources.IDS_FILEMGR_DIRECTION_LIMITED;
            }

            //if session is in session, then switch to in-session mode
            if (_DataContext.SessionData.SessionState == SESSION_STATE.STATE_IN_SESSION && _DataContext.IsInSessionMode == false)
                _DataContext.SwitchUIMode4OffSession(true);

            // Fills both computer names, loads defaults and, when a file manager exists, loads
            // attribute settings twice keyed by SrsUUID, then refreshes the buttons of both panes.
            this.Dispatcher.Invoke(new Action(() =>
            {
                _DataContext.RemoteVM.ComputerName = _DataContext.SessionData.BaseSetting.ServerName;
                _DataContext.LocalVM.ComputerName = _DataContext.SessionData.BaseSetting.SystemInformation.ComputerName;
                _DataContext.LoadDefault();

                if(_DataContext.FileMgr != null)
                {
                    var mac = _DataContext.SessionData.BaseSetting.SrsUUID;
                    _DataContext.FileMgr.LoadAttributeSettings(true, mac);
                    _DataContext.FileMgr.LoadAttributeSettings(false, mac);
                }

                UpdateFileIconButton(FMViewType.Local);
                UpdateFileIconButton(FMViewType.Remote);                
            }));
            task.UpdateTabTitle(_DataContext);
        }

        /// <summary>
        /// The UI changes are posted with BeginInvoke, so the mode switch and the STATE_CLOSE
        /// assignment below can run before the overlay and buttons actually change.
        /// </summary>
        private void SessionClosed(BgTask task)
        {
            if (_DataContext == null)
                return;

            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                AddRecord(TabFileTransfer.FileLogType.info, Properties.Resources.IDS_FILE_STATUS_SYS_CLOSED);
                DisableGrid.Visibility = Visibility.Visible;
                EnableFileTransferringButton(true, false);
                EnableFileTransferringButton(false, false);
                fvcLocal.OftenList.IsEditable = false;
                fvcRemote.OftenList.IsEditable = false;
                _DataContext.stopDeviceDetection();
            }));

            _DataContext.SwitchUIMode4OffSession(false);
            _DataContext.SessionData.SessionState = SESSION_STATE.STATE_CLOSE;
            task.UpdateTabTitle(_DataContext);
        }
        /// <summary>
        /// Keeps the log scrolled to its newest line whenever text is added.
        /// </summary>
        private void History_TextChanged(object sender, TextChangedEventArgs e)
        {
            var tb = (RichTextBox)sender;
            tb.ScrollToEnd();
        }
        /// <summary>
        /// Only clears the highlight of the previously left item, and only when the pointer enters
        /// a different icon item.
        /// </summary>
        private void MenuItem_MouseEnter(object sender, MouseEventArgs args)
        {
            var ci = sender as Control;
            IconItem iconItem = ci.Template.FindName("iconItem", ci) as IconItem;
            if (iconItem != null && _lastThroughIconicToolbarItem != null)
            {
                if (_lastThroughIconicToolbarItem != iconItem)
                    _lastThroughIconicToolbarItem.ResetBackground();
            }
        }
        /// <summary>
        /// Records the item just left and attaches it to each icon menu entry that has no IconCtrl
        /// yet and whose Title equals the item's tooltip text.
        /// </summary>
        private void MenuItem_MouseLeave(object sender, MouseEventArgs args)
        {
            var ci = sender as Control;
            IconItem iconItem = ci.Template.FindName("iconItem", ci) as IconItem;
            if (iconItem != null)
            {
                _lastThroughIconicToolbarItem = iconItem;
                foreach (var menu in this._DataContext.ToolMenu)
                {
                    if (menu.IconCtrl == null && menu is IconMenuItem)
                    {
                        if (menu.Title == _lastThroughIconicToolbarItem.ToolTip.ToString())
                            menu.IconCtrl = _lastThroughIconicToolbarItem;
                    }
                }
            }
        }
        #region fileview events
        /// <summary>
        /// Paths that don't exist on the local disk are ignored; the remote handler below does no
        /// such check, because the path is not local.
        /// </summary>
        private void OnLocalPathChangedFromUI(DirectoryItemInfo dii)
        {
            if (!Directory.Exists(dii.Path))
                return;

            if(_DataContext != null)
            {
                _DataContext.ChangeFolder(FMViewType.Local, dii.Path, true, true);
            }            
        }
        private void OnRemotePathChangedFromUI(DirectoryItemInfo dii)
        {
            if(_DataContext != null)
            {
                _DataContext.ChangeFolder(FMViewType.Remote, dii.Path, true, true);
            }            
        }
        /// <summary>
        /// The tooltip equals the upload string only while upload permission is on, so selection
        /// cannot enable a blocked direction.
        /// </summary>
        private void OnLocalFileSelected(bool isSelected)
        {
            if (UploadGrid.ToolTip.ToString() != Properties.Resources.IDS_FILEMGR_UPLOAD)
                return;

            //Workaround for bug: no back button on remote, yet user can select unlimited item in local
            if (_DataContext.IsBtnSupport(FMViewType.Remote, FMBtnType.Home) == false)
                return;

            // Reached only when upload is permitted and the remote pane supports Home.
            EnableFileTransferringButton(true, isSelected);
        }
        private void OnRemoteFileSelected(bool isSelected)
        {
            // Mirrors the local handler: needs download permission, shown by the tooltip, and Home
            // support on the local pane.
            if (DownloadGrid.ToolTip.ToString() != Properties.Resources.IDS_FILEMGR_DOWNLOAD)
                return;

            if (_DataContext.IsBtnSupport(FMViewType.Local, FMBtnType.Home) == false)
                return;

            EnableFileTransferringButton(false, isSelected);
        }

        /// <summary>
        /// OnLocalFileDoubleClicked -> txt, log and pdf files open in the system's default viewer
        /// </summary>
        /// <param name="dii"></param>
        private void OnLocalFileDoubleClicked(DirectoryItemInfo dii)
        {
            // Folders are ignored, and the extension is compared as an exact string, so case must
            // match.
            if (dii.IsFolder)
                return;
            if (dii.FileExtension == "txt" || dii.FileExtension == "log" || dii.FileExtension == "pdf")
            {
                CLogger.LOG_DEBUG(this.ModuleName, "user d-clicked:{0}, {1}", dii.Path, dii.Name);
                var path = dii.Path;
                // Strips the name from the full path to get the directory, e.g. Path
                // "C:\logs\a.txt" with Name "a.txt" gives "C:\logs\".
                if (dii.Path.EndsWith(dii.Name))
                {
                    path = dii.Path.Substring(0, dii.Path.Length - dii.Name.Length);
                } 
                try
                {
                    // The using block disposes only the Process object after starting it, not the
                    // program it launched; a start failure is logged and swallowed.
                    using (Process proc = new Process()
                    {
                        StartInfo = new ProcessStartInfo()
                        {
                            FileName = dii.Name,
                            WorkingDirectory = path
                        }
                    })
                    {
                        proc.Start();
                    }
                }
                catch (Exception ex)
                {
                    CLogger.LOG_ERR(this.ModuleName, "open file failed: " + ex.Message);
                }
            }
        }
        private void OnPathChanged(FMViewType type)
        {
            UpdateFileIconButton(type);
        }
        /// <summary>
        /// Clears the selection in both panes on the UI thread once a transfer finishes.
        /// </summary>
        private void OnTransferDone()
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                fvcLocal.UnselectedItem();
                fvcRemote.UnselectedItem();
            }));
        }
        
        /// <summary>
        /// Each call builds its own one-shot timer: turning the spinner on takes effect at the next
        /// dispatcher pass, while turning it off waits 500 ms. The transfer buttons treat a visible
        /// spinner as a refresh in progress.
        /// </summary>
        private void OnRefresh(FMViewType type, bool on)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                DispatcherTimer timer = new DispatcherTimer();
                timer.Interval = TimeSpan.FromMilliseconds(on ? 0 : 500);
                timer.Tick += (sender, e) =>
                {
                    FileViewControl fvc;
                    if (type == FMViewType.Local)
                        fvc = fvcLocal;
                    else
                        fvc = fvcRemote;

                    fvc.ButtonRefresh.Visibility = on ? Visibility.Collapsed : Visibility.Visible;
                    fvc.ImageRefreshing.Visibility = !on ? Visibility.Collapsed : Visibility.Visible;
                    ((DispatcherTimer)sender).Stop();
                };
                timer.Start();
            }));
        }
        private void OnReSort(FMViewType type)
        {
            if (type == FMViewType.Local)
                fvcLocal.ReSort();
            else
                fvcRemote.ReSort();
        }
#endregion

        /// <summary>
        /// Runs on the UI thread. Hidden-file buttons are enabled only when the pane has a current
        /// path, and for the remote pane only when the file manager supports remote hidden files.
        /// Navigation buttons follow IsBtnSupport, and each grey cover rectangle is shown while its
        /// button is disabled.
        /// </summary>
        void UpdateFileIconButton(FMViewType type)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                FileViewControl selfFVC, otherFVC;

                bool isEnableHidden = false;
                if (type == FMViewType.Local)
                {                    
                    selfFVC = fvcLocal;
                    otherFVC = fvcRemote;
                    if (string.IsNullOrEmpty(_DataContext?.LocalVM.CurrentPath.Path) != true)
                        isEnableHidden = true;
                }
                else
                {
                    selfFVC = fvcRemote;
                    otherFVC = fvcLocal;
                    if (_DataContext?.FileMgr != null)
                        fvcRemote.ButtonHiddenFiles.IsEnabled = _DataContext.FileMgr.SupportRemoteHiddenFiles;
                    if (_DataContext?.FileMgr?.SupportRemoteHiddenFiles == true)
                    {
                        if (string.IsNullOrEmpty(_DataContext?.RemoteVM.CurrentPath.Path) != true)
                            isEnableHidden = true;
                    }
                }

                selfFVC.ButtonHiddenFiles.IsEnabled = isEnableHidden;

                if (_DataContext != null)
                {
                    selfFVC.ButtonHome.IsEnabled = _DataContext.IsBtnSupport(type, FMBtnType.Home);
                    selfFVC.ButtonPrevious.IsEnabled = _DataContext.IsBtnSupport(type, FMBtnType.Previous);
                    selfFVC.ButtonNext.IsEnabled = _DataContext.IsBtnSupport(type, FMBtnType.Next);
                    selfFVC.ButtonParentFolder.IsEnabled = _DataContext.IsBtnSupport(type, FMBtnType.ParentFolder);
                    selfFVC.ButtonNewFolder.IsEnabled = _DataContext.IsBtnSupport(type, FMBtnType.NewFolder);
                }

                selfFVC.RectHome.Visibility = selfFVC.ButtonHome.IsEnabled ? Visibility.Collapsed : Visibility.Visible;
                selfFVC.RectPrevious.Visibility = selfFVC.ButtonPrevious.IsEnabled ? Visibility.Collapsed : Visibility.Visible;
                selfFVC.RectNext.Visibility = selfFVC.ButtonNext.IsEnabled ? Visibility.Collapsed : Visibility.Visible;
                selfFVC.RectParentFolder.Visibility = selfFVC.ButtonParentFolder.IsEnabled ? Visibility.Collapsed : Visibility.Visible;
                selfFVC.RectNewFolder.Visibility = selfFVC.ButtonNewFolder.IsEnabled ? Visibility.Collapsed : Visibility.Visible;

                // While the other pane's delete button is enabled, a Local update sets the
                // download button and a Remote update sets the upload button, both from this
                // pane's Home state.
                if (otherFVC.ButtonDelete.IsEnabled)
                {
                    //direction button is limited by aggregated permission setting
                    if (type == FMViewType.Local)
                        EnableFileTransferringButton(isUpload: false, selfFVC.ButtonHome.IsEnabled);                    
                    else
                        EnableFileTransferringButton(isUpload: true, selfFVC.ButtonHome.IsEnabled);
                }

                // The null-conditionals cover both the data context and its file manager.
                fvcLocal.SetHiddenFileButton(_DataContext?.FileMgr?.LocalShowHiddenFiles == true);
                // The remote hidden-file toggle is synced only while the remote pane is enabled.
                if(fvcRemote.IsEnabled == true)
                    fvcRemote.SetHiddenFileButton(_DataContext?.FileMgr?.RemoteShowHiddenFiles == true); 
            }));
        }

        /// <summary>
        /// Posted so callers on any thread return at once. After 300 ms, setting ItemsSource to
        /// null and back makes the menu regenerate its items, and then the icons of both panes are
        /// redrawn.
        /// </summary>
        public void RefreshToolbar()
        {
            this.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await Task.Delay(300);
                var s = toolbarMenu.ItemsSource;
                toolbarMenu.ItemsSource = null;
                toolbarMenu.ItemsSource = s;
                toolbarGrid.InvalidateVisual();
                fvcLocal.RefreshIcons();
                fvcRemote.RefreshIcons();
            }));
        }
        /// <summary>
        /// Posted, then after a 100 ms delay the content grid is invalidated on the UI thread.
        /// </summary>
        private void RefreshUI()
        {
            this.Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await Task.Delay(100);
                ContentGrid.InvalidateVisual();
            }));
        }

        /// <summary>
        /// Refused while either pane shows its refreshing spinner; the refusal is logged and added
        /// to the transfer log.
        /// </summary>
        private void ButtonUpload_Click(object sender, RoutedEventArgs args)
        {
            if (fvcLocal.ImageRefreshing.Visibility == Visibility.Visible ||
                fvcRemote.ImageRefreshing.Visibility == Visibility.Visible )
            {
                string msg = $"[UL] Still refreshing folder";
                CLogger.LOG_ERR(ModuleName, msg);
                _DataContext?.OnAddFileRecord(TabFileTransfer.FileLogType.error, msg);
                return;
            }
            _DataContext?.CommandAction.Execute("FTActionUploadFile");
        }
        /// <summary>
        /// Same guard as upload, with a download tag in the message.
        /// </summary>
        private void ButtonDownload_Click(object sender, RoutedEventArgs args)
        {
            if (fvcLocal.ImageRefreshing.Visibility == Visibility.Visible ||
                fvcRemote.ImageRefreshing.Visibility == Visibility.Visible)
            {
                string msg = $"[DL] Still refreshing folder";
                CLogger.LOG_ERR(ModuleName, msg);
                _DataContext?.OnAddFileRecord(TabFileTransfer.FileLogType.error, msg);
                return;
            }
            _DataContext?.CommandAction.Execute("FTActionDownloadFile");
        }

        /// <summary>
        /// With permission off, the button is disabled and given the limited tooltip whatever
        /// enable says. With permission on, the normal tooltip is restored, which lets the
        /// selection handlers enable the button again.
        /// </summary>
        private void EnableFileTransferringButton(bool isUpload, bool enable)
        {
            Grid directControl = isUpload == true ? UploadGrid : DownloadGrid;
            StandardButton directButton = isUpload == true ? ButtonUpload : ButtonDownload;
            
            if (_DataContext.IsAggregatePermissionOn(isUpload) == true)
            {
                if (isUpload)
                    UploadGrid.ToolTip = Properties.Resources.IDS_FILEMGR_UPLOAD;
                else
                    DownloadGrid.ToolTip = Properties.Resources.IDS_FILEMGR_DOWNLOAD;

                directButton.IsEnabled = enable;
            }
            else
            {
                directControl.ToolTip = Properties.Resources.IDS_FILEMGR_DIRECTION_LIMITED;
                directButton.IsEnabled = false;
            }
        }

        /// <summary>
        /// One log entry: the type chooses the colour, and the message already carries its
        /// timestamp.
        /// </summary>
        private class RecordMsg
        {
            public TabFileTransfer.FileLogType Type { get; set; }
            public string Message { get; set; }
        }
    }
}
