/*
 * A WPF control that lists the script tasks for one target and lets the user run one of them. On
 * first load it takes a RunTaskCollectionViewModel from its DataContext and gives it callbacks for
 * mode switching, focus moves and theme refresh. It then builds hint texts that link to the web
 * console and fetches the task list through the parent tab's DashboardTask. The fetch runs as
 * three pushed steps: show loading, call the API, then pick Normal or Empty mode on the
 * dispatcher. Hiding the control resets the search and detaches the source, and running a task
 * sends "OK" to the view model before the panel is hidden.
 */
using common;
using common.typedefs;
using common.Utilities;

using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Threading;
using solmetix.Cloud;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls
{
    public partial class RunTaskDialog : UserControl, ILogSource
    {
        public const int  TIMESPAN_COPIED_BUTTON_DISPLAY = 3000;

        public enum CopyButton { Subject, Body }

        /// <summary>
        /// Set only in OnLoaded and only when DataContext is the expected view model; otherwise it
        /// stays null and every null-conditional call below does nothing.
        /// </summary>
        RunTaskCollectionViewModel? _dataContext = null;

        public RunTaskDialog()
        {
            InitializeComponent();

            Loaded += OnLoaded;
            IsVisibleChanged += OnIsVisibleChanged;
            
        }

        /// <summary>
        /// Tag passed to every CLogger call in this class.
        /// </summary>
        public string ModuleName => "RunTaskDlg";

        void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
            // Queued on the dispatcher and delayed 200 ms. The captured args decide, so the
            // visibility value from this change is used, not the current one. Only hiding resets
            // the search and detaches the source; becoming visible does nothing here.
            Dispatcher.BeginInvoke(new Func<Task>(async () =>
            {
                await Task.Delay(200);

                if ((bool)args.NewValue == false)
                {
                    _dataContext?.ResetSearch();
                    _dataContext?.DetachSource();
                }

            }));
        }

        void OnLoaded(object sender, RoutedEventArgs args)
        {
            // Unsubscribing makes the wiring and task fetch run once, even if Loaded fires again
            // when the control re-enters the visual tree.
            Loaded -= OnLoaded;

            if (DataContext is RunTaskCollectionViewModel vm)
            {
                _dataContext = vm;
                // Plain assignment, so each of these replaces any delegate the view model held
                // before.
                _dataContext.OnSwitchUIMode = this.SwitchUIMode;
                _dataContext.OnFocusMove = this.OnFocusMove;
                if (_dataContext is IThemeAware taw)
                    taw.OnThemeRefresh = RefreshTheme;

                // init ui
                InitUI();

                lvRunTask.CustomSortHandler = OnCustomSortHeaderClick;

                GetScriptTaskList();

            }
        }


        private void InitUI()
        {
            // Fallback base URL, replaced by the region's web URL whenever the parent tab has
            // session data.
            string urlWebConsole = Consts.URL_MY_SELRONO_COM;
            if (_dataContext?.ParentTab?.SessionData is not null)
                urlWebConsole = _dataContext.ParentTab.SessionData.RegionInformation.GetWebUrl(
                    _dataContext.ParentTab.SessionData.BaseSetting.LoginInformation.Region, false, false);

            // The target's name is URL-encoded before it fills the template's second placeholder,
            // so spaces or symbols in it cannot break the link.
            string url = string.Format(Consts.URL_SCRIPT_TASK_PROGRESS, urlWebConsole, System.Web.HttpUtility.UrlEncode(_dataContext?.TargetStreamer.Name));
            SetHyperlinkText(TextBlockHint, Properties.Resources.IDS_RUN_TASK_VIEW, url);

            url = string.Format(Consts.URL_SCRIPT_TASK_ACTIONS, urlWebConsole);
            SetHyperlinkText(TextBlockEmptyWarning, Properties.Resources.IDS_RUN_TASK_EMPTY_TASK_MSG, url);

            // Starts with the run spinner hidden and the list and buttons enabled.
            ShowTaskLoadingIcon(false);
        }

        private void SetHyperlinkText(TextBlock tb, string resourceTemplate, string url)
        {
            // Builds text, link, text. For "See {0} for details" this gives "See ", the link, then
            // " for details". A template without "{0}" keeps all its text first with the link at
            // the end, and text after a second "{0}" is not added.
            var splitTemplate = resourceTemplate.Split("{0}");

            // Constructing the Uri throws if the formatted URL is not a valid absolute URI.
            Hyperlink link = new(new Run(Properties.Resources.IDS_RUN_TASK_WEB_CONSOLE)) { NavigateUri = new(url) };
            link.RequestNavigate += Link_RequestNavigate;
            link.Foreground = Application.Current.FindResource("Dialog.Link") as SolidColorBrush;

            // Clearing first makes repeated calls replace the inlines instead of appending.
            tb.Inlines.Clear();
            if (splitTemplate.Length > 0)
                tb.Inlines.Add(new Run(splitTemplate[0]));

            tb.Inlines.Add(link);

            if (splitTemplate.Length > 1)
                tb.Inlines.Add(new Run(splitTemplate[1]));
        }

        private void Link_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs args)
        {
            // UseShellExecute is needed to open a URL in the default browser; without it, .NET
            // tries to run the URL as an executable.
            Process.Start(new ProcessStartInfo(args.Uri.ToString()) { UseShellExecute = true });
        }

        private void ListView_ScrollChanged(object sender, ScrollChangedEventArgs args)
        {
        }


        /// <summary>
        /// Empty and Loading both show GridEmpty. Loading also hides the warning, disables
        /// PanelContent and starts the spinner. Any mode other than Empty or Loading takes the
        /// Normal branch.
        /// </summary>
        public void SwitchUIMode(RunTaskCollectionViewModel.UIMode mode)
        {
            switch (mode)
            {
                case RunTaskCollectionViewModel.UIMode.Empty:
                    GridSubTitle.Visibility = Visibility.Hidden;
                    TextBoxSearch.Visibility = Visibility.Hidden;
                    BorderListView.Visibility = Visibility.Hidden;                    
                    GridRemind.Visibility = Visibility.Hidden;
                    GridEmpty.Visibility = Visibility.Visible;
                    WarningEmpty.Visibility = Visibility.Visible;
                    PanelContent.IsEnabled = true;
                    LoadingControl.Visibility = Visibility.Hidden;
                    LoadingControl.Stop();
                    break;
                case RunTaskCollectionViewModel.UIMode.Loading:
                    GridSubTitle.Visibility = Visibility.Hidden;
                    TextBoxSearch.Visibility = Visibility.Hidden;
                    BorderListView.Visibility = Visibility.Hidden;
                    GridRemind.Visibility = Visibility.Hidden;
                    GridEmpty.Visibility = Visibility.Visible;
                    WarningEmpty.Visibility = Visibility.Hidden;
                    PanelContent.IsEnabled = false;
                    LoadingControl.Visibility = Visibility.Visible;
                    LoadingControl.Start();
                    break;
                case RunTaskCollectionViewModel.UIMode.Normal:
                default:
                    GridSubTitle.Visibility = Visibility.Visible;
                    TextBoxSearch.Visibility = Visibility.Visible;
                    BorderListView.Visibility = Visibility.Visible;
                    GridRemind.Visibility = Visibility.Visible;
                    GridEmpty.Visibility = Visibility.Hidden;
                    PanelContent.IsEnabled = true;
                    LoadingControl.Visibility = Visibility.Hidden;
                    LoadingControl.Stop();
                    break;
            }
        }
        
        /// <summary>
        /// While the spinner shows, the list and buttons are disabled, so no input reaches them
        /// until it is hidden again.
        /// </summary>
        private void ShowTaskLoadingIcon(bool show)
        {
            if (show)
            {
                LoadingControlRunning.Visibility = Visibility.Visible;
                LoadingControlRunning.Start();
                lvRunTask.IsEnabled = false;
                GridButtons.IsEnabled = false;
            }
            else
            {
                LoadingControlRunning.Stop();
                LoadingControlRunning.Visibility = Visibility.Hidden;
                lvRunTask.IsEnabled = true;
                GridButtons.IsEnabled = true;
            }
        }

        #region Service

        private void GetScriptTaskList()
        {
            // These locals are shared by the three steps through closures. If the API is never
            // called, the last step reports the defaults: 503, Success and no result.
            bool getTaskListDone = false;
            int statusCode = 503;
            int resultCode = ApiResultErrorCode.Success;
            ApiResultBase? apiResultBase = null;

            new SequentialEvents()
                .Push(async () => await Dispatcher.BeginInvoke(() => SwitchUIMode(RunTaskCollectionViewModel.UIMode.Loading)))
                .Push(async () =>
                {
                    // The call needs a target, plus a parent tab that implements ITabContentTask
                    // and whose BackgroundTask is a DashboardTask; otherwise this step does
                    // nothing and the failure branch runs later.
                    if (_dataContext?.TargetStreamer is not null && _dataContext?.ParentTab is not null &&
                        _dataContext.ParentTab as ITabContentTask is { BackgroundTask: DashboardTask bt })
                    {
                        // Requests tasks for the single target ID.
                        var apiResult = await bt.ScriptTaskList(new List<int>() { _dataContext.TargetStreamer.ID });
                        if (apiResult.resultCode == ApiResultErrorCode.Success &&
                            apiResult.apiResultBase is ApiResultScriptTaskList aTaskList)
                        {
                            getTaskListDone = true;
                            _dataContext.Import(aTaskList);
                        }
                        else
                        {
                            (statusCode, resultCode, apiResultBase) = apiResult;
                            CLogger.LOG_ERR(ModuleName, " Get list failed({0},{1})", apiResult.statusCode, apiResult.resultCode);
                            if (apiResult.apiResultBase is not null)
                                CLogger.LOG_DEBUG(ModuleName, "=>{0}", apiResult.apiResultBase.ToJsonString());
                        }
                    }
                })
                .Push(async () => await Dispatcher.BeginInvoke(new Func<Task>(async () =>
                {
                    // Runs on the dispatcher. After 1 s it picks the mode by item count: more than
                    // zero refreshes the view and shows Normal. Zero, or a null data context (null
                    // > 0 is false), shows Empty.
                    if (getTaskListDone)
                    {
                        await Task.Delay(1000);
                        if (_dataContext?.VirtualCollection.Count > 0)
                        {
                            _dataContext?.ItemsView?.Refresh();
                            SwitchUIMode(RunTaskCollectionViewModel.UIMode.Normal);
                        }
                        else
                            SwitchUIMode(RunTaskCollectionViewModel.UIMode.Empty);

                        // After another 300 ms it calls OnFocusMove, which is empty in this class.
                        await Task.Delay(300);
                        OnFocusMove();
                    }
                    else
                    {
                        // The failure path passes the captured status, result code and result to
                        // the view model, then shows Empty.
                        _dataContext?.HandleError(statusCode, resultCode, apiResultBase, true);
                        SwitchUIMode(RunTaskCollectionViewModel.UIMode.Empty);
                    }
                })));
        }

        private void OnFocusMove()
        {
        }

        #endregion // Service

        private void ButtonRun_Click(object sender, RoutedEventArgs args)
        {
            // The spinner goes up before the command, so the list and buttons stay disabled while
            // it runs.
            ShowTaskLoadingIcon(true);
            _dataContext?.CommandAction.Execute("OK");

            // Queued at Background priority 500 ms later, this hides the spinner and asks the
            // parent tab to hide this panel.
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Func<Task>(async () =>
            {
                await Task.Delay(500);
                ShowTaskLoadingIcon(false);
                _dataContext?.ParentTab?.HideRunTask();
            }));
        }

        private void ButtenCancel_Click(object sender, RoutedEventArgs args)
        {
        }

        private void OnCustomSortHeaderClick(RunTaskCollectionViewModel.SortingColumnIndex sci, ListSortDirection sortDir)
        {
            if (_dataContext is not null)
            {
                // Column and direction are sent as integers separated by double backticks. A
                // column with value 2 sorted Descending (1) gives "SortBy``2``1".
                var cmdStr = $"SortBy``{(int)sci}``{(int)sortDir}";
                _dataContext.CommandAction.Execute(cmdStr);
            }
            else
                CLogger.LOG_ERR(ModuleName, " tab is null");
        }

        private void RefreshTheme()
        {
            // Returns early if OnLoaded never captured a view model.
            if (_dataContext is null)
                return;

            // Queued on the dispatcher so the view can be refreshed even when the callback is
            // raised off the UI thread.
            Dispatcher.BeginInvoke(() => CollectionViewSource.GetDefaultView(_dataContext.ItemsView)?.Refresh());
        }
    }
}
