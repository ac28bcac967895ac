/*
 * Backs a dialog that lists the script tasks a server returns for one target streamer and runs the
 * ones the user selects. Import validates the server reply and fills CurrentCollection. That list
 * is the source of VirtualCollection, whose default collection view (ItemsView) applies RootFilter
 * and the current sort whenever AttachSourceAsync runs. Every button and header command arrives as
 * a string through Execute: "SortBy" strings re-sort the view, "OK" runs a task in the background,
 * and anything else goes to MessageBoxClick. A successful run records the task in ScriptsInSession
 * under _lockScriptTask and asks the parent tab to launch a session.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using solmetix.Cloud;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Utilities;
using static solmetix.ViewModel.RunTaskCollectionViewModel;

namespace solmetix.ViewModel
{
    public class RunTaskCollectionViewModel : FullPageDialogViewModel, ILogSource, IThemeAware
    {
        public enum UIMode
        {
            Normal,
            Empty,
            Loading
        }

        /// <summary>
        /// Lower bound for every column width; each ColumnWidth setter clamps to it.
        /// </summary>
        public const double MIN_WIDTH_COLUMN_COMMON = 155.0;

        /// <summary>
        /// Indexed by (int)SortingColumnIndex, so the order must match that enum's members.
        /// </summary>
        private string[] _sortingPropertyNames = new string[]
        {
            "Name",
            "Description",
            "UpdatedBy",
            "CreatedBy"
        };
        private double _columnHeaderHeight = 28;
        private double _columnWidthName = 155.0;
        private double _columnWidthDescription = 155.0;
        private double _columnWidthUpdatedBy = 155.0;
        private double _columnWidthCreatedBy = 155.0;
        private string _searchText = string.Empty;
        private string _currentServerName = string.Empty;
        private SortDescription _sortDescriptions;
        private bool _canRun;
        /// <summary>
        /// Guards ScriptsInSession, which is changed from the background run task and read by
        /// RemoveScriptTaskInSession.
        /// </summary>
        private readonly object _lockScriptTask = new object();

        public const string WEB_PROGRESS = "https://{0}/logs/schedule_action?pcp_logs_scheduled_action_logs_form%5Bbase_on%5D=computer_based&pcp_logs_scheduled_action_logs_form%5Bkeyword%5D={1}";
        public const int MAX_WEBVIEW_COUNT = 3;

        /// <summary>
        /// The numeric values are the column indexes carried in "SortBy``&lt;index&gt;" commands
        /// and passed back through OnUpdateHeaderSortIcon.
        /// </summary>
        public enum SortingColumnIndex
        {
            Name,
            Description,
            UpdatedBy,
            CreatedBy,
        }

        /// <summary>
        /// The session and sub-session numbers of a script task's launch: the home process opens
        /// it as the web view's premium function RunScriptTask (DashboardTask.CommandLoop.cs).
        /// </summary>
        public enum SessionType
        {
            TASKEXEC = SessionTypeDefs.WebView,
        }

        public enum SubSessionTypes
        {
            TASKEXEC = ApiPremiumSession.Function.RunScriptTask,
        }

        /// <summary>
        /// Script tasks started from this dialog, keyed by EmmId and TaskId; later matched and
        /// removed by their NextStepUrl.
        /// </summary>
        public List<ScriptTaskInSession> ScriptsInSession { get; set; } = new List<ScriptTaskInSession>();

        public RunTaskCollectionViewModel() : base()
        {
            LayerName = "RunTaskDialog";
            PopupWidth = 720;
            PopupHeight = 640;

            // The view model keeps this list for its whole life, so the virtual collection built
            // below always shows whatever Import or DetachSource writes into it.
            CurrentCollection = new List<RunTaskViewModel>(100);
            CommandAction = new CommunityToolkit.Mvvm.Input.RelayCommand<string>(Execute);
            // The collection and its default view are created on the UI thread, because the view
            // is bound to WPF controls.
            Action action = new Action(() =>
            {
                VirtualCollection = new VirtualRunTaskCollection();
                VirtualCollection.SetSource(CurrentCollection);
                ItemsView = System.Windows.Data.CollectionViewSource.GetDefaultView(VirtualCollection);
            });
            AsyncHelper.RunInUIThread(action);
        }

        public string ModuleName => "RunTaskVM";

        public Action OnThemeRefresh { get; set; }
        public TabComputerList ParentTab { get; set; }
        public List<RunTaskViewModel> CurrentCollection { get; private set; }
        public VirtualRunTaskCollection VirtualCollection { get; private set; }
        public System.ComponentModel.ICollectionView ItemsView { get; set; }
        public StreamerDetails TargetStreamer { get; set; }
        public Action<UIMode> OnSwitchUIMode { get; set; }
        public Action<SortingColumnIndex, ListSortDirection> OnUpdateHeaderSortIcon { get; set; }

        public double ColumnHeaderHeight
        {
            get { return _columnHeaderHeight; }
            set { SetProperty(ref _columnHeaderHeight, value); }
        }

        public double ColumnWidthName
        {
            get => _columnWidthName;
            set
            {
                // Clamped, not rejected: setting 100 stores 155 and raises a change for the
                // clamped value.
                var newValue = Math.Max(RunTaskCollectionViewModel.MIN_WIDTH_COLUMN_COMMON, value);
                SetProperty(ref _columnWidthName, newValue);
            }
        }

        public double ColumnWidthDescription
        {
            get => _columnWidthDescription;
            set
            {
                var newValue = Math.Max(RunTaskCollectionViewModel.MIN_WIDTH_COLUMN_COMMON, value);
                SetProperty(ref _columnWidthDescription, newValue);
            }
        }

        public double ColumnWidthUpdatedBy
        {
            get => _columnWidthUpdatedBy;
            set
            {
                var newValue = Math.Max(RunTaskCollectionViewModel.MIN_WIDTH_COLUMN_COMMON, value);
                SetProperty(ref _columnWidthUpdatedBy, newValue);
            }
        }

        public double ColumnWidthCreatedBy
        {
            get => _columnWidthCreatedBy;
            set
            {
                var newValue = Math.Max(RunTaskCollectionViewModel.MIN_WIDTH_COLUMN_COMMON, value);
                SetProperty(ref _columnWidthCreatedBy, newValue);
            }
        }

        public string SearchText
        {
            get => _searchText;
            set
            {
                if (_searchText != value)
                {
                    SetProperty(ref _searchText, value);
                    // Each visible item gets the new text while the virtual collection is locked,
                    // so a concurrent rebuild can't change the enumeration.
                    lock (VirtualCollection.SyncRoot)
                    {
                        foreach (var item in VirtualCollection)
                        {
                            var task = item as RunTaskViewModel;
                            if (task != null)
                            {
                                task.SearchText = value;
                            }
                        }
                    }
                    // Re-attaching the view reapplies RootFilter with the new text; the call is
                    // not awaited, so the setter returns before the view refreshes.
                    AttachSourceAsync();
                }
            }
        }

        public string CurrentServerName
        {
            get => _currentServerName;
            set
            {
                if (_currentServerName != value)
                {
                    SetProperty(ref _currentServerName, value);
                    // Title is a computed property, so its change has to be raised by hand.
                    OnPropertyChanged("Title");
                }
            }
        }

        public string Title
        {
            get
            {
                // Falls back to a fixed label when no target streamer has been set yet.
                return string.Format("{0} - {1}", TargetStreamer?.Name ?? "Unknown streamer", Resources.IDS_PREMIUM_TOOL_RUN_TASK);
            }
        }

        public bool CanRun
        {
            get
            {
                // An empty or not-yet-created view always disables running, whatever the selection
                // count says.
                if ((ItemsView == null) || (ItemsView.IsEmpty))
                {
                    return false;
                }
                return _canRun;
            }
            set
            {
                if (value != _canRun)
                {
                    SetProperty(ref _canRun, value);
                }
            }
        }

        public string NextStepUrl { get; set; }

        public void ResetSearch()
        {
            SearchText = string.Empty;
        }

        /// <summary>
        /// Case-insensitive substring match on Name, UpdatedBy or CreatedBy only; Description is
        /// not searched. For example, the text "ad" keeps a task named "Admin Cleanup". A null
        /// UpdatedBy or CreatedBy just fails that test. An empty SearchText matches every item.
        /// </summary>
        private bool RootFilter(object o)
        {
            var IsAdded = false;
            var task = o as RunTaskViewModel;
            if (task != null)
            {
                if ((task.Name.ToLower().Contains(SearchText.ToLower())) ||
                    (task.UpdatedBy?.ToLower().Contains(SearchText.ToLower()) == true) || (task.CreatedBy?.ToLower().Contains(SearchText.ToLower()) == true))
                {
                    IsAdded = true;
                }
            }
            return IsAdded;
        }

        /// <summary>
        /// Called by the view when the selection count changes; any count above zero enables
        /// running.
        /// </summary>
        public void OnSelectedItemCountChanged(int oldValue, int newValue)
        {
            if (newValue != oldValue)
            {
                CanRun = (newValue > 0);
            }
        }

        private void Execute(string param)
        {
            if (string.IsNullOrEmpty(param))
            {
                return;
            }
            var found = false;
            // Sort commands look like "SortBy``<column>``<direction>" and are parsed by
            // HandleSorting.
            if (param.StartsWith("SortBy"))
            {
                HandleSorting(param);
                found = true;
            }
            else if (param == "OK")
            {
                found = true;
                var p = ParentTab;
                if (p != null)
                {
                    var bgTask = p.BackgroundTask;
                    var dt = bgTask as DashboardTask;
                    if (dt != null)
                    {
                        // Selected items are copied before the background task starts, so
                        // selection changes made afterwards do not affect this run.
                        var currentTaskList = new List<RunTaskViewModel>(VirtualCollection.FindItems(o => o.IsSelected)).Where(t => t.IsSelected).ToList();
                        var srs = new List<int>();
                        // The run targets only the dialog's single target streamer.
                        srs.Add(TargetStreamer.ID);
                        Task.Run(async () =>
                        {
                            var taskIds = new List<int>();
                            foreach (var task in currentTaskList)
                            {
                                taskIds.Add(task.Id);
                                break;
                            }
                            // The tuple is (HTTP status, API result code, parsed result).
                            // HandleError shows any message box and returns true for the failures
                            // it handles itself.
                            var stat = await dt.RunScriptTask(srs, taskIds);
                            // A false return also covers a non-200 HTTP status. That case reaches
                            // the else branch below, because the result code is then not checked
                            // as OK.
                            if (!HandleError(stat.Item1, stat.Item2, stat.Item3, false))
                            {
                                var result = stat.Item3 as ApiResultRunScriptTask;
                                if ((stat.Item2 == (int)APIErrorCode.RS_RESULT_OK) && (result != null))
                                {
                                    NextStepUrl = result.Data.RunTaskInfo.NextStepUrl;

                                    // Save the executed task(s) info in session
                                    foreach (var task in currentTaskList.Where(t => taskIds.Contains(t.Id)))
                                    {
                                        // One session record per task sent, all sharing the
                                        // same next-step URL.
                                        var info = new ScriptTaskInSession()
                                        {
                                            EmmId = TargetStreamer.ID,
                                            TaskId = task.Id,
                                            TaskName = task.Name,
                                            SrsUuid = TargetStreamer.UUID
                                        };
                                        info.NextStepUrl = this.NextStepUrl;
                                        AddOrUpdateScriptTaskInSession(info);
                                    }
                                    // With "``" as the separator this builds
                                    // "LaunchSession``<streamer UUID>``<session
                                    // type>``<sub-session type>".
                                    var navPara = string.Format("{1}{0}{2}{0}{3}{0}{4}", "``", "LaunchSession", TargetStreamer.UUID, (int)SessionType.TASKEXEC, (int)SubSessionTypes.TASKEXEC);
                                    ParentTab?.CommandAction.Execute(navPara);
                                }
                                else
                                {
                                    NextStepUrl = string.Empty;
                                    CLogger.LOG_ERR(ModuleName, " Run script task failed({0},{1})", stat.Item1, stat.Item2);
                                }
                            }
                        });
                    }
                }
            }
            if (!found)
            {
                // Commands this method doesn't handle go to the dialog's message-box handler,
                // which receives the parameter and this view model.
                MessageBoxClick?.Invoke(param, this);
            }
        }

        
        /// <summary>
        /// Returns 0 on success, -1 for a missing or invalid reply, -2 when no target streamer is
        /// set, -3 when the target is not in EligibleServerIds, and -4 when it is listed in
        /// SkippedServers. The list is only rebuilt on 0.
        /// </summary>
        public int Import(ApiResultScriptTaskList result)
        {
            int ret = 0;
            if ((result == null) || (!result.IsDataValid) || (result.Data == null))
            {
                ret = -1;
            }
            else if (TargetStreamer == null)
            {
                CLogger.LOG_ERR(ModuleName, " no target srs found");
                ret = -2;
            }
            else if (!result.Data.EligibleServerIds.Contains(TargetStreamer.ID))
            {
                CLogger.LOG_ERR(ModuleName, " target srs({0}) is not eligible", TargetStreamer.ID);
                ret = -3;
            }
            else if (result.Data.SkippedServers.FindAll(o => o.ID == TargetStreamer.ID).Count > 0)
            {
                CLogger.LOG_ERR(ModuleName, " target srs({0}) is skipped", TargetStreamer.ID);
                ret = -4;
            }
            else
            {
                // DeferRefresh holds back view updates while the whole list is cleared and
                // refilled, so the view refreshes once; with no view yet, the using block gets
                // null and the list is filled directly.
                using (ItemsView?.DeferRefresh())
                {
                    CurrentCollection.Clear();
                    foreach (var task in result.Data.ScriptTaskList)
                    {
                        CurrentCollection.Add(new RunTaskViewModel()
                        {
                            Id = task.ScriptTaskId,
                            Name = task.Name,
                            Description = task.Description,
                            UpdatedBy = task.UpdatedBy,
                            CreatedBy = task.CreatedBy,
                            CommandAction = CommandAction
                        });
                    }
                }
                // A fresh import always starts sorted by Name ascending, which also re-attaches
                // the filter.
                Sortby(SortingColumnIndex.Name, ListSortDirection.Ascending);
            }
            return ret;
        }

        /// <summary>
        /// Re-reads the default view and reinstalls the filter and the single sort description on
        /// the UI thread. Both SearchText and Sortby rely on this to make changes visible.
        /// </summary>
        public async Task AttachSourceAsync()
        {
            CLogger.LOG_DEBUG(ModuleName, "attach source ++");
            var action = new Action(() =>
            {
                ItemsView = System.Windows.Data.CollectionViewSource.GetDefaultView(VirtualCollection);
                if (ItemsView != null)
                {
                    ItemsView.Filter = RootFilter;
                    ItemsView.SortDescriptions.Clear();
                    // Only one sort key is ever active; the previous one is cleared first.
                    ItemsView.SortDescriptions.Add(_sortDescriptions);
                }
                CLogger.LOG_DEBUG(ModuleName, "attach source --");
            });
            await AsyncHelper.RunInUIThread(action);
        }

        /// <summary>
        /// Empties the shared source list and refreshes the view, leaving an empty grid without
        /// rebuilding the collection.
        /// </summary>
        public void DetachSource()
        {
            CurrentCollection.Clear();
            ItemsView?.Refresh();
        }

        public void Sortby(SortingColumnIndex colIndex, ListSortDirection dir)
        {
            var idx = (int)colIndex;
            // An index past the name table falls back to "Name".
            var propertyName = (idx < _sortingPropertyNames.Length) ? _sortingPropertyNames[idx] : _sortingPropertyNames[0];

            _sortDescriptions.PropertyName = propertyName;
            _sortDescriptions.Direction = dir;
            AttachSourceAsync();
            // The header icon update is posted to the UI thread separately from the view
            // re-attach.
            AsyncHelper.RunInUIThread(() =>
            {
                OnUpdateHeaderSortIcon?.Invoke(colIndex, dir);
            });
        }

        /// <summary>
        /// Parses "SortBy``&lt;column&gt;``&lt;direction&gt;". For example, "SortBy``2``1" splits
        /// into ["SortBy","2","1"], which sorts by UpdatedBy, Descending. A missing or non-numeric
        /// direction means Ascending. A missing, non-numeric or out-of-range column is logged and
        /// ignored.
        /// </summary>
        private async Task HandleSorting(string cmd)
        {
            var seps = cmd.Split(new[] { "``" }, StringSplitOptions.None);
            if (seps.Length <= 1)
            {
                CLogger.LOG_ERR(ModuleName, " invalid parameter({0})", cmd);
                return;
            }
            int colIdx;
            if (!int.TryParse(seps[1], out colIdx) || (colIdx < 0) || (colIdx >= Enum.GetNames(typeof(SortingColumnIndex)).Length))
            {
                CLogger.LOG_ERR(ModuleName, " invalid column index({0})", cmd);
                return;
            }
            var newdir = ListSortDirection.Ascending;
            int dir;
            if ((seps.Length > 2) && (int.TryParse(seps[2], out dir)))
            {
                newdir = (ListSortDirection)dir;
            }
            if ((colIdx >= 0) && (colIdx < _sortingPropertyNames.Length))
            {
                _sortDescriptions.PropertyName = _sortingPropertyNames[colIdx];
                _sortDescriptions.Direction = newdir;
                Sortby((SortingColumnIndex)colIdx, newdir);
            }
        }

        /// <summary>
        /// Upserts by (EmmId, TaskId). An existing entry keeps its object but takes SocketId,
        /// SrsUuid and NextStepUrl from the new one. Returns the entry's index in ScriptsInSession.
        /// </summary>
        private int AddOrUpdateScriptTaskInSession(ScriptTaskInSession task)
        {
            int index = 0;
            lock (_lockScriptTask)
            {
                var existed = ScriptsInSession.FindIndex(o => o.EmmId == task.EmmId && o.TaskId == task.TaskId);
                if (existed >= 0)
                {
                    ScriptsInSession[existed].SocketId = task.SocketId;
                    ScriptsInSession[existed].SrsUuid = task.SrsUuid;
                    ScriptsInSession[existed].NextStepUrl = task.NextStepUrl;
                    index = existed;
                }
                else
                {
                    ScriptsInSession.Add(task);
                    index = (ScriptsInSession.Count - 1);
                }
            }

            return index;
        }

        /// <summary>
        /// Finds the first entry whose NextStepUrl equals url ignoring case, removes it and hands
        /// it back through task. Returns false, with task left null, when nothing matches.
        /// </summary>
        public bool RemoveScriptTaskInSession(string url, out ScriptTaskInSession task)
        {
            var isRemoved = false;
            task = null;

            lock (_lockScriptTask)
            {
                var index = ScriptsInSession.FindIndex(o => o.NextStepUrl.Equals(url, StringComparison.InvariantCultureIgnoreCase));
                if (index >= 0)
                {
                    task = ScriptsInSession[index];
                    ScriptsInSession.RemoveAt(index);
                    isRemoved = true;
                }
            }
            return isRemoved;
        }

        

        /// <summary>
        /// Chooses a title by whether the list fetch or the run failed, and shows a modal box
        /// whenever a message remains. For HTTP 200 the result code decides: OK clears the message
        /// and returns false, and every other code returns true. For any other HTTP status the
        /// default message is shown but false is returned.
        /// </summary>
        public bool HandleError(int status, int result, ApiResultBase apiResult, bool fromList)
        {
            bool ret = false;
            var title = fromList ? Resources.IDS_RUN_TASK_CANNOT_GET_TASK_LIST : Resources.IDS_RUN_TASK_CANNOT_RUN;
            var message = Resources.IDS_RUN_TASK_FAILED_TO_GET_TASK_LIST;
           
            if (status == (int)System.Net.HttpStatusCode.OK)
            {
                switch ((APIErrorCode)result)
                {
                    case APIErrorCode.RS_RESULT_OK:
                        message = string.Empty;
                        break;
                    case APIErrorCode.RS_SCHEDULED_ACTION_UNAVAILABLE:
                        if (apiResult != null)
                        {
                            // The server's own text replaces the default message when it is
                            // non-empty.
                            var msg = apiResult.Messages;
                            if (!string.IsNullOrEmpty(msg))
                            {
                                message = msg;
                            }
                        }
                        ret = true;
                        break;
                    case APIErrorCode.RS_RESULT_TRIGGER_SCRIPT_FAILED:
                        message = Resources.IDS_RUN_TASK_FAILED_TO_RUN_TASK;
                        ret = true;
                        break;
                    // This case overrides the title even for list fetches.
                    case APIErrorCode.RS_RESULT_AUTHORITY_INVALID:
                        title = Resources.IDS_RUN_TASK_CANNOT_RUN;
                        message = Resources.IDS_RUN_TASK_NOT_ALLOW;
                        ret = true;
                        break;
                    default:
                        ret = true;
                        break;
                }
            }
           
            if (!string.IsNullOrEmpty(message))
            {
                // The message box can only be shown when the parent tab exposes a background task;
                // otherwise the message is dropped.
                var task = ParentTab as ITabContentTask;
                if (task != null)
                {
                    task.BackgroundTask.ShowModalMessageBox(title, message, ModalMsgBoxType.Common);
                }
            }

            return ret;
        }
    }
}
