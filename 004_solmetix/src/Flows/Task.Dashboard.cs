/*
 * Partial of DashboardTask that answers commands from the SOS invitation dialog and works out,
 * builds and tears down the home page around login. It also wraps several cloud calls (invitation
 * templates, team list, tags, usage reports) and opens the feedback, option and two-step
 * verification windows. Dialog commands reach SosInvitationDialogEventHandler, which confirms
 * unsaved edits through ShowModalMessageBox callbacks before it changes the SosInviteViewModel or
 * calls the cloud. Home-page handling depends on the HomePage property: ProceedAfterLoggedOn sets
 * it through DeterminHome, and HomePageLeft, TryGetHomePage and TryClosingHomePage then read it.
 * Windows opened here share OnWindowClosed, which maps each closed window back to its tab so the
 * tab gets closed.
 */
using common;
using common.IPC;
using common.Utilities;
using ChromeTabs;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Controls;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions.Kibana;
using solmetix.Utilities;
using solmetix.ViewModel;
using System.Web;
using solmetix.Cloud.APIs;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Web.WebView2.Wpf;
using static solmetix.Flows.DashboardTask;
using static solmetix.Flows.LockScreenHandler;
using _systemLogger = solmetix.Log.CLogger;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, IToolSessionListener
    {
        // This is not quite unload - meaning just SOSInvitation goes away
        public void HideSosInviteDialog()
        {
            // Only the first SOS tab is used; with none, nothing happens.
            if (Tabs.FindFirst(out TabSos tabSos))
            {
                var sosWin = tabSos as IStandAloneWndModel;
                // The invitation is hidden only when the tab's parent window can show
                // notifications and the tab has an invitation view model; the `as` cast may give
                // null, which the null-conditional check absorbs.
                if (sosWin?.ParentWindow is INotification win && tabSos.InvitationViewModel != null)
                {
                    // temporarily save the select templateId:
                    tabSos.InvitationViewModel.SaveLastTemplateId(tabSos.InvitationViewModel.TemplateId);
                    // The view model's layer name tells the parent window which notification layer
                    // to hide.
                    win.HideNotification(tabSos.InvitationViewModel.LayerName);
                }
            }
        }

        /// <summary>
        /// Entry point for every SOS invitation dialog command, where param is the command text and
        /// objReturn the dialog's view model.
        /// </summary>
        void SosInvitationDialogEventHandler(string param, object objReturn)
        {
            // Anything other than a SosInviteViewModel is logged with its type name and the
            // command, then ignored.
            if (!(objReturn is SosInviteViewModel sosiVM))
            {
                CLogger.LOG_ERR(ModuleName, "[SOSInvite] Unknown model:{0}, cmd:{1}", objReturn.GetType().Name, param);
                return;
            }

            bool handled = false;
            CLogger.LOG_INFO(ModuleName, "[SOSInvite] Cmd:{0}", param);

            // A prefix match is used because the customize command can carry a backend template id
            // after a "``" separator, e.g. "SosInviteTemplateCustomize``12". With unsaved edits
            // the user confirms first: OK applies the chosen template and Cancel puts the current
            // template id back into the selector.
            if (param.StartsWith("SosInviteTemplateCustomize"))
            {
                if (sosiVM.IsModified)
                {
                    void cancelCustomize(object _)
                    {
                        // set back templateId into selector-combo
                        sosiVM.SaveLastTemplateId(sosiVM.TemplateId);
                        CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Discard changes");
                    }
                    void discardAndOpenTemplate(object _)
                    {
                        // Fire-and-forget; the confirmation callback does not wait for the
                        // template to be applied.
                        _ = HandleSosInviteCustomizeTemplate(param, sosiVM).ConfigureAwaitFalse();
                    }
                    ShowModalMessageBox(
                        Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES,
                        Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES_DESC,
                        ModalMsgBoxType.SaveOrDiscard,
                        new KeyValuePair<string, Action<object>>[] {
                                    new KeyValuePair<string, Action<object>>("OK", discardAndOpenTemplate),
                                    new KeyValuePair<string, Action<object>>("Cancel", cancelCustomize)
                        });
                }
                else
                {
                    _ = HandleSosInviteCustomizeTemplate(param, sosiVM);
                }
                // Once the customize command is handled, the return below keeps it out of the
                // exact-match switch.
                handled = true;
            }

            if (handled) return;

            // Every named case counts as handled; only the default case resets the flag.
            handled = true;
            switch (param)
            {
                case "Close":
                    // With unsaved edits the close is deferred to the message box: OK hides the
                    // dialog and Cancel keeps it open with the selector restored. The return skips
                    // the unconditional hide below.
                    if (sosiVM.IsModified)
                    {
                        void showConfirmCloseDlg(object _)
                        {
                            HideSosInviteDialog();
                        }
                        void closeContentsOnly(object _)
                        {
                            // set back templateId into selector-combo
                            sosiVM.SaveLastTemplateId(sosiVM.TemplateId);
                            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Discard changes");
                        }
                        ShowModalMessageBox(
                            Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES,
                            Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES_DESC,
                            ModalMsgBoxType.SaveOrDiscard,
                            new KeyValuePair<string, Action<object>>[] {
                                    new KeyValuePair<string, Action<object>>("OK", showConfirmCloseDlg),
                                    new KeyValuePair<string, Action<object>>("Cancel", closeContentsOnly)
                            });
                        return;
                    }
                    // else slide off sos-invitation
                    HideSosInviteDialog();
                    break;
                // The template limit is checked before unsaved edits, so at the limit the user
                // sees the limit message even when there are pending edits.
                case "SosInviteTemplateNew":
                    // imposes stricter limitation on the maximum number of templates
                    if (sosiVM.ReachMaxItems)
                    {
                        ShowModalMessageBox(
                            Properties.Resources.IDS_INVITE_USER_TEMPLATE_LIMIT_TTL,
                            Properties.Resources.IDS_INVITE_USER_TEMPLATE_LIMIT_DESC,
                            ModalMsgBoxType.Common);
                        return;
                    }
                    if (sosiVM.IsModified)
                    {
                        // Runs only on OK, so the new template is added after the user agrees to
                        // drop the current edits.
                        void showAddDialog(object _)
                        {
                            sosiVM.AddNewTemplate();
                            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, added", sosiVM.TemplateName);
                        }
                        void cancelEvent(object _)
                        {
                            sosiVM.SaveLastTemplateId(sosiVM.TemplateId);
                            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Discard changes");
                        }
                        ShowModalMessageBox(
                            Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES,
                            Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES_DESC,
                            ModalMsgBoxType.SaveOrDiscard,
                            new KeyValuePair<string, Action<object>>[] {
                                    new KeyValuePair<string, Action<object>>("OK", showAddDialog),
                                    new KeyValuePair<string, Action<object>>("Cancel", cancelEvent)
                            });
                    }
                    else
                    {
                        // With no pending edits the template is added directly, as on the
                        // confirmed path.
                        sosiVM.AddNewTemplate();
                        CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, added", sosiVM.TemplateName);
                    }
                    break;

                // Same flow as "SosInviteTemplateNew": limit check, optional confirmation, then
                // duplication of the current template. The log suffixes tell the confirmed path
                // from the direct one.
                case "SosInviteTemplateDuplicate":
                    if (sosiVM.ReachMaxItems)
                    {
                        ShowModalMessageBox(
                            Properties.Resources.IDS_INVITE_USER_TEMPLATE_LIMIT_TTL,
                            Properties.Resources.IDS_INVITE_USER_TEMPLATE_LIMIT_DESC,
                            ModalMsgBoxType.Common);
                        return;
                    }

                    if (sosiVM.IsModified)
                    {
                        void showDuplicateDialog(object _)
                        {
                            sosiVM.DuplicateCurrentTemplate();
                            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, duplicated-1", sosiVM.TemplateName);
                        }
                        void cancelEvent(object _)
                        {
                            sosiVM.SaveLastTemplateId(sosiVM.TemplateId);
                            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Discard changes");
                        }
                        ShowModalMessageBox(
                            Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES,
                            Properties.Resources.IDS_INVITE_USER_UNSAVED_CHANGES_DESC,
                            ModalMsgBoxType.SaveOrDiscard,
                            new KeyValuePair<string, Action<object>>[] {
                                    new KeyValuePair<string, Action<object>>("OK", showDuplicateDialog),
                                    new KeyValuePair<string, Action<object>>("Cancel", cancelEvent)
                            });
                    }
                    else
                    {
                        sosiVM.DuplicateCurrentTemplate();
                        CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, duplicated-3", sosiVM.TemplateName);
                    }
                    break;
                // Deletion always asks first. Only an OK action is given, so dismissing the box
                // any other way leaves the template as it is.
                case "SosInviteTemplateDelete":
                    ShowModalMessageBox(
                        Properties.Resources.IDS_INVITE_USER_DELETE_TEMPLATE,
                        Properties.Resources.IDS_INVITE_USER_DELETE_TEMPLATE_DESC,
                        ModalMsgBoxType.DeleteOrCancel,
                        new KeyValuePair<string, Action<object>>[] {
                                    new KeyValuePair<string, Action<object>>("OK", (obj)=>{
                                        CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, delete<YES>", sosiVM.TemplateName);
                                        sosiVM.RemoveCurrentTemplate();
                                    })
                        });
                    break;
                // The save runs inside SosInvitationProceedInProgress, so the toolbar loading
                // indicator is on while it runs.
                case "SosInviteTemplateSave":
                    SosInvitationProceedInProgress(sosiVM, () =>
                    {
                        Task<int> r = SosInvitationTemplateSave(sosiVM);
                        // Result blocks until the cloud call finishes. A positive template id
                        // counts as saved: the modified flag is cleared and the SOS tab is told to
                        // refresh its invitation. Any other value (for example -1 for a null
                        // model) leaves the model marked modified.
                        if (r.Result > 0)
                        {
                            CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Template:{0}, saved!", sosiVM.TemplateName);
                            sosiVM.SetModified(false);
                            if (Tabs.FindFirst(out TabSos tabSos))
                                tabSos.CommandAction.Execute(TabSos.CMD_UPDATE_SOS_INVITATION);
                        }
                    });
                    break;

                // This constant command goes to Proceed_SosInviteDeleteTemplate, separately from
                // the confirm-then-remove path of "SosInviteTemplateDelete" above.
                case SosInviteViewModel.CMD_REMOVE_CURRENT_TEMPLATE:
                    Proceed_SosInviteDeleteTemplate(sosiVM, param);
                    break;

                case "SosInviteSendByEmail":
                    CLogger.LOG_DEBUG(ModuleName, "[SOSInvite] Send by email,subject:{0}", sosiVM.Subject);
                    // An empty recipient is passed, together with the current template's subject
                    // and body.
                    SRProcess.Mailto("", sosiVM.Subject, sosiVM.Body);
                    break;
                default:
                    handled = false;
                    break;
            }
        }

        /// <summary>
        /// Applies the template named in a customize command. "SosInviteTemplateCustomize" with no
        /// separator applies internal index 0, "SosInviteTemplateCustomize``7" applies backend id
        /// 7, and a non-numeric suffix applies nothing. A null or empty command or a null model
        /// returns at once.
        /// </summary>
        async Task HandleSosInviteCustomizeTemplate(string cmd, SosInviteViewModel vm)
        {
            if (string.IsNullOrEmpty(cmd) || vm == null)
            {
                return;
            }

            // customized-templateId: <cmd>``{id}
            string[] ss = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
            if (ss.Length <= 1)
            {
                vm.ApplyTemplate(0, SosInviteViewModel.IdType.InternalIndex);
            }
            else
            {
                if (int.TryParse(ss[1], out int backendIdx))
                {
                    vm.ApplyTemplate(backendIdx, SosInviteViewModel.IdType.BackendIndex);
                }
            }
        }
        /// <summary>
        /// Sends the dialog's current template to the backend and returns the template id from the
        /// reply, or -1 when the model is null.
        /// </summary>
        async Task<int> SosInvitationTemplateSave(SosInviteViewModel sosiVM)
        {
            int idx = -1;
            if (sosiVM == null)
            {
                return idx;
            }

            // backend must acquire valid template-id:
            //   default-template: modifying only
            //   custom-template: modifying or newly created(not be saved in backend)
            Cloud.ApiResultSosInvitation rst = await SosInvitationTemplatesOperation(sosiVM.IsCustomTemplate ?
                Cloud.ApiSosInvitation.Function.Write :
                Cloud.ApiSosInvitation.Function.Modify,
                new SosInviteTemplate
                {
                    Id = sosiVM.TemplateId,
                    BgColor = sosiVM.BgColor,
                    IsCustom = sosiVM.IsCustomTemplate,
                    Name = sosiVM.TemplateName,
                    Subject = sosiVM.Subject,
                    Body = sosiVM.Body
                });
            // The id is returned whether or not the call succeeded; the caller decides success by
            // checking that it is positive.
            idx = rst.TemplateId;
            return idx;
        }

        /// <summary>
        /// Wraps CloudControl.SosInvitationTemplate. The tuple's Item2 is the backend return code
        /// and Item3 the payload, which is wrapped in an ApiResultSosInvitation. The wrapped result
        /// is returned even when the code reports an error.
        /// </summary>
        public async Task<Cloud.ApiResultSosInvitation> SosInvitationTemplatesOperation(
            Cloud.ApiSosInvitation.Function func,
            SosInviteTemplate template)
        {
            int retval = 0;
            string extInfo = string.Empty;
            Cloud.ApiResultSosInvitation rst = null;

            var rt = await CloudControl.SosInvitationTemplate(func, template);
            retval = rt.Item2;
            rst = new Cloud.ApiResultSosInvitation(rt.Item3);
            // Any code other than 20200 is passed to HandleBackendError.
            if (retval != 20200)
            {
                HandleBackendError(retval);
            }
            else
            {
                // On a successful Delete the id is taken from the template that was sent, not from
                // the reply.
                if (func == Cloud.ApiSosInvitation.Function.Delete)
                {
                    rst.DeletedId = template.Id;
                }
            }
            return rst;
        }

        /// <summary>
        /// Queues three steps in order on a SequentialEvents: show the loading indicator on the UI
        /// thread, run the action, then hide the indicator on the UI thread. A null model queues
        /// nothing, so the action does not run.
        /// </summary>
        void SosInvitationProceedInProgress(SosInviteViewModel sosiVM, Action action)
        {
            if (sosiVM == null) return;

            SequentialEvents events = new SequentialEvents();
            // toggle-1: show toolbar's loading hourglass
            _ = events
                .Push(() =>
                    _ = AsyncHelper.RunInUIThread(() =>
                    {
                        sosiVM.OnShowLoading?.Invoke(true);
                    }, 0, System.Windows.Threading.DispatcherPriority.Normal)
                )
                .Push(() => action?.Invoke())
                .Push(() => _ = AsyncHelper.RunInUIThread(() =>
                {
                    sosiVM.OnShowLoading?.Invoke(false);
                }, 0, System.Windows.Threading.DispatcherPriority.Normal));
        }


        /// <summary>
        /// Shows the computer list page. An existing computer list tab only gets its window
        /// restored, its position restored and its column layout reapplied from preferences.
        /// Otherwise a new main window is built from the ComputerList template.
        /// </summary>
        async Task CreateComputerListPage()
        {
            string keySosPage = string.Empty;
            if (Tabs.FindFirst(out TabComputerList tabCL))
            {
                // keySosPage holds the computer list tab's UIKey; it stays empty when no such tab
                // exists.
                keySosPage = tabCL.UIKey;
            }
            if (string.IsNullOrEmpty(keySosPage))
            {
                await AsyncHelper.RunInUIThread(() =>
                {
                    // create computer list page:
                    CreateAndShowMainWindow(UITemplate.ComputerList, CurrentApp.IsStandAloneWindow, "", false);
                }, 0, System.Windows.Threading.DispatcherPriority.Normal);

                // After the new page is created, an open SOS tab has its computer-list icon turned
                // off and its SOS session icon turned on.
                if (Tabs.FindFirst(out TabSos tabSos))
                {
                    SetTabIcon(tabSos.UIKey, TabIconId.ComputerList, false);
                    SetTabIcon(tabSos.UIKey, TabIconId.SessionSos, true);
                }
            }
            else
            {
                RequestSetWindowState(keySosPage, Communication.WinState.RestoreToNormal);
                RestoreWindowPos(keySosPage);
                tabCL.ApplyColumnConfig(_sessionDataModel.Preference.SrsViewConfig);
            }
        }
        /// <summary>
        /// Set by ProceedAfterLoggedOn from DeterminHome; TryGetHomePage, HomePageLeft and
        /// TryClosingHomePage read it.
        /// </summary>
        public HomePageType HomePage { get; private set; }

        /// <summary>
        /// Counts the open tabs that belong to the current home-page type. For example,
        /// SosPlusComputerList with one SOS tab, one computer list tab and one session tab gives 2.
        /// TryClosingHomePage waits until the total tab count falls to this number.
        /// </summary>
        public int HomePageLeft
        {
            get
            {
                int count = 0;
                Tabs.IterateTabAndDo<ITabBase>((tabBase) =>
                {
                    switch (HomePage)
                    {
                        case HomePageType.ComputerList:
                            if (tabBase is TabComputerList)
                            {
                                count++;
                            }
                            break;
                        case HomePageType.Sos:
                            if (tabBase is TabSos)
                            {
                                count++;
                            }
                            break;
                        case HomePageType.SosPlusComputerList:
                            if (tabBase is TabSos || tabBase is TabComputerList)
                            {
                                count++;
                            }
                            break;
                        default:
                            break;
                    }
                });
                return count;
            }
        }

        /// <summary>
        /// Defaults to ComputerList. When the team features say the client is SOS-page based, the
        /// switchable flag returned by reference chooses between SOS only and SOS plus computer
        /// list.
        /// </summary>
        HomePageType DeterminHome()
        {
            HomePageType homeType = HomePageType.ComputerList;

            bool bSwitchable = false;
            if (_sessionDataModel.TeamFeaturesInfo.IsSosPageBased(ref bSwitchable))
            {
                if (bSwitchable)
                {
                    // Sos -> computer list <-> sos
                    homeType = HomePageType.SosPlusComputerList;
                }
                else
                {
                    // Sos only
                    homeType = HomePageType.Sos;
                }
            }
            return homeType;
        }

        /// <summary>
        /// Returns the tab that acts as home page for HomePage, or null when that tab is not open.
        /// For any unlisted HomePage value it falls back to the login tab.
        /// </summary>
        TabBase TryGetHomePage()
        {
            TabBase tabHome = null;
            switch (HomePage)
            {
                case HomePageType.ComputerList:
                    if (Tabs.FindFirst(out TabComputerList tabCL))
                    {
                        tabHome = tabCL as TabBase;
                    }
                    break;
                case HomePageType.Sos:
                    if (Tabs.FindFirst(out TabSos tabSos))
                    {
                        tabHome = tabSos as TabBase;
                    }
                    break;
                case HomePageType.SosPlusComputerList:
                    // NOTE: SOS page would be put after computer list page,
                    //       so return sos page first
                    if (Tabs.FindFirst(out TabSos tabSos0))
                    {
                        tabHome = tabSos0 as TabBase;
                    }
                    else if (Tabs.FindFirst(out TabComputerList tabCL0))
                    {
                        tabHome = tabCL0 as TabBase;
                    }
                    break;
                default:
                    if (Tabs.FindFirst(out TabLogin tabLogin))
                    {
                        tabHome = tabLogin as TabBase;
                    }
                    break;
            }
            return tabHome;
        }

        /// <summary>
        /// Asks the home tab to close all its sessions, shows its loading state, then polls every
        /// 1000 ms until only home tabs remain or TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN runs out.
        /// Returns false at once when there is no home tab.
        /// </summary>
        async Task<bool> TryClosingHomePage()
        {
            TabBase tabHome = TryGetHomePage();
            if (tabHome == null)
            {
                CLogger.LOG_ERR(ModuleName, "There's no home tab for closing!!");
                return false;
            }

            tabHome.CommandAction.Execute("CloseAllSessions");

            ShowEntirePageLoading(true, tabHome);
            return await AsyncHelper.DoItOrCancelIfAsync(TIMESPAN_RETRY_UPDATING_REFRESH_TOKEN, 1000, () =>
            {
                return Tabs.TabCount <= HomePageLeft;
            }, async () =>
            {
                // Condition met: the loading state is cleared and the home page is set up again
                // through ProceedAfterLoggedOn(false), but only while the task tray window is
                // still registered.
                ShowEntirePageLoading(false, tabHome);
                // User may close the App while waiting
                if (AppWindows.ContainsKey(KEY_TASK_TRAY))
                {
                    await ProceedAfterLoggedOn(false);
                }
            }, () =>
            {
                // Cancel path: only the loading state is cleared.
                ShowEntirePageLoading(false, tabHome);
                return Task.CompletedTask;
            });
        }
        /// <summary>
        /// Turns the full-page loading state on or off. The computer list gets the flag on both
        /// arguments of OnShowEmptyList, the SOS tab uses OnShowEntirePageLoading, and other tab
        /// types are left as they are.
        /// </summary>
        void ShowEntirePageLoading(bool show, ITabBase tabBase)
        {
            if (tabBase is TabComputerList tabCL)
            {
                tabCL.OnShowEmptyList?.Invoke(show, show);
            }
            else if (tabBase is TabSos tabSos)
            {
                tabSos.OnShowEntirePageLoading?.Invoke(show);
            }
        }
        /// <summary>
        /// Builds the home page after login. Every 1000 ms for up to 8000 ms it recomputes HomePage
        /// and waits while a tab of the other kind is still open, e.g. a ComputerList home while an
        /// SOS tab remains. SosPlusComputerList never waits.
        /// </summary>
        async Task ProceedAfterLoggedOn(bool firstLogin)
        {
            await AsyncHelper.DoItOrCancelIfAsync(8000, 1000, () =>
            {
                // Set working page to computer-list or sos page:
                HomePage = DeterminHome();

                bool bWaitBeforeCreatingHomePage = false;
                switch (HomePage)
                {
                    case HomePageType.ComputerList:
                        if (Tabs.HasSosTab())
                        {
                            bWaitBeforeCreatingHomePage = true;
                        }
                        break;

                    case HomePageType.Sos:
                        if (Tabs.HasComputerListTab())
                        {
                            bWaitBeforeCreatingHomePage = true;
                        }
                        break;

                    case HomePageType.SosPlusComputerList:
                        break;
                }
                CLogger.LOG_INFO(ModuleName, "Determin home page: homeType={0}, bWait={1}", HomePage, bWaitBeforeCreatingHomePage);
                // True ends the polling and runs the set-up callback below.
                return !bWaitBeforeCreatingHomePage;
            }, async () =>
            {
                // Create a non-modal task tray - the main GUI of sosclient:
                LockScreenHandler.CreateTaskTrayWindow();

                /* Activator创建Sos/CL:
                 * 1. Load TabSos
                 * 2. Load TabComputerList
                 */
                switch (HomePage)
                {
                    case HomePageType.ComputerList:
                        // Creation is dispatched to the UI thread at Input priority and not
                        // awaited, so the HasComputerListTab check below sees only a tab that
                        // already existed.
                        _ = AsyncHelper.RunInUIThread(async () => await CreateComputerListPage(), 0, System.Windows.Threading.DispatcherPriority.Input).ConfigureAwaitFalse();
                        // A page kept from the last login only has its window restored, with no
                        // first show: set it up as that does (the menus, the list).
                        if (Tabs.HasComputerListTab())
                            OnHomeTabReady();
                        break;
                    case HomePageType.Sos:
                    case HomePageType.SosPlusComputerList:
                        if (!Tabs.HasSosTab())
                        {
                            // Restoring the SOS connection state and the board preferences is
                            // asked for only on the first login. The new window follows
                            // _windowControl's state: it stays minimized when that window is
                            // minimized, otherwise it is restored to normal and put back at its
                            // saved position.
                            string winKey = CreateSosWindow(CurrentApp.IsStandAloneWindow,
                                firstLogin && _sessionDataModel.IsSosConnected,
                                firstLogin && _sessionDataModel.Preference.SosBoardPreferences.RestorePreference);
                            if (_windowControl.WindowState == WindowState.Minimized)
                            {
                                RequestSetWindowState(winKey, Communication.WinState.Minimized);
                            }
                            else
                            {
                                RequestSetWindowState(winKey, Communication.WinState.RestoreToNormal);
                                // Restore pos of main window:
                                RestoreWindowPos(winKey);
                            }
                        }
                        // A page kept from the last login is set up as the computer list's is.
                        else
                            OnHomeTabReady();
                        break;
                    default:
                        break;
                }
                // The home page is up: the login window goes (IsLoggedOn reads its visibility).
                HideLogin();
                //Medivh-Activation
                try
                {
                    // An activation request is sent only when the bridge instance exists and is
                    // not yet activated. Any exception is logged as a warning, so a failure here
                    // does not stop the login flow.
                    var hookMedivh = MedivhBridge.Instance;
                    if (hookMedivh != null && !hookMedivh.Activated)
                    {
                        _ = hookMedivh.SendReqMedivhActiveSync(_sessionDataModel.SosSessionId, _sessionDataModel.AccountId);
                    }
                }
                catch (Exception ex)
                {
                    _systemLogger.LOG_WARN(ModuleName, $"[medivh] fails to activate on login!Ex:{ex.Message}");
                }
            }, () =>
            {
                // When PC connected and firstLogin equals true then connect offline would not happen.
                // In the below case, we call ConnectSosServer() to reconnect the connection,
                // because the disconnected event would be triggered.
                if (!firstLogin)
                    _ = ConnectSosServer();

                return Task.CompletedTask;
            });
        }

        /// <summary>
        /// Collapses the group menu and re-derives the status and field filters. The empty search
        /// that clears the custom filter message is queued on the UI thread and not awaited.
        /// </summary>
        void ResetFilters(TabComputerList tabCL)
        {
            tabCL.SetExpandGroupMenu(false);
            tabCL.DetermineStatusFilter();
            tabCL.DetermineFieldFilter();
            _ = AsyncHelper.RunInUIThread(() =>
            {
                // reset custom filter's message:
                tabCL.ApplySearch("", false);
            }, 0, System.Windows.Threading.DispatcherPriority.Normal);
        }

        /// <summary>
        /// do/while(false) works as a block that can be left with break. A missing Kibana helper or
        /// cloud control gives ERROR_COMMON_INVALID_OBJECT. Otherwise the feature flag is updated,
        /// a single feature report is packed and sent, and only rc 200 counts as success; any other
        /// rc gives ERROR_COMMON_CLOUD_API_ERROR.
        /// </summary>
        public async Task<ERROR_RESULT> SendKibanaFeatures(KIBANA_FEATURE_ID fid, int flag)
        {
            ERROR_RESULT err = ERROR_RESULT.ERROR_SUCCESS;
            do
            {
                if (KibanaHelper == null || CloudControl == null)
                {
                    err = ERROR_RESULT.ERROR_COMMON_INVALID_OBJECT;
                    break;
                }

                KibanaHelper.UpdateFeatureFlag(fid, flag);
                FeatureReport rpt = KibanaHelper.AttachFeatureReport();

                //build the report
                string strRpt = KibanaHelper.PackReport(new List<IKibanaReport> { rpt });


                //send the report
                int rc = await CloudControl.SendReport(strRpt);
                CLogger.LOG_INFO(ModuleName, "click button to web console,rc={0}",rc);
                if (rc != 200)
                {
                    err = ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR;
                    break;
                }

                break;
            } while (false);
            return err;
        }

        /// <summary>
        /// Same shape as SendKibanaFeatures, but the report carries an SRS upgrade reason code, no
        /// feature flag is updated and rc is not logged.
        /// </summary>
        public async Task<ERROR_RESULT> SendKibanaSrsUpgrade(SrsUpgradeReasonCode code)
        {
            ERROR_RESULT err = ERROR_RESULT.ERROR_SUCCESS;
            do
            {
                if (KibanaHelper == null || CloudControl == null)
                {
                    err = ERROR_RESULT.ERROR_COMMON_INVALID_OBJECT;
                    break;
                }

                SrsUpdateReport rpt = KibanaHelper.AttachSrsUpgradeReport(code);

                string strRpt = KibanaHelper.PackReport(new List<IKibanaReport> { rpt });

                int rc = await CloudControl.SendReport(strRpt);
                if (rc != 200)
                {
                    err = ERROR_RESULT.ERROR_COMMON_CLOUD_API_ERROR;
                    break;
                }

                break;
            } while (false);
            return err;
        }

        /// <summary>
        /// Returns the feedback tab's window, found by its attached handle, or null when either the
        /// tab or the window is missing.
        /// </summary>
        async Task<BaseAttachableWnd> GetFeedbackWindow()
        {
            if (Tabs.FindFirst(out TabFeedback tabFeedback))
            {
                BaseAttachableWnd attachableWnd = await FindAppWindow(tabFeedback.HWNDAttached);
                if (attachableWnd != null)
                {
                    return attachableWnd;
                }
            }
            return null;
        }

        /// <summary>
        /// Shared Closed handler for the feedback, option and two-step windows. It reads the tab
        /// from the window content's DataContext and closes that tab through HandleTabClosed. Other
        /// SessionWnd contents are left alone.
        /// </summary>
        void OnWindowClosed(object sender, EventArgs args)
        {
            if (sender is SessionWnd win)
            {
                string tabKey = string.Empty;
                if (win.ContentGrid.DataContext is TabFeedback tabFeedback)
                {
                    tabKey = tabFeedback.UIKey;
                }
                else if (win.ContentGrid.DataContext is TabOptionConfig tabOptionConfig)
                {
                    tabKey = tabOptionConfig.UIKey;
                    // Clearing the cache makes ShowOptionAsDialog build a new option window next
                    // time.
                    _configWindow = null;
                }
                else if (win.ContentGrid.DataContext is TabTwoStepVerification tabTwoStepVerification)
                {
                    tabKey = tabTwoStepVerification.UIKey;
                }

                if (!string.IsNullOrEmpty(tabKey) && Tabs.FindByKey(tabKey, out TabInfo tabInfo))
                {
                    HandleTabClosed(tabInfo, null);
                }
            }
        }

        /// <summary>
        /// An open feedback window is brought forward by setting it topmost for 200 ms. Otherwise a
        /// new 640x325 window is created under the computer list tab, or under the login tab when
        /// there is no computer list.
        /// </summary>
        async Task ShowFeedbackWindow()
        {
            if (Tabs.IsEmpty)
            {
                return;
            }

            BaseAttachableWnd attachableWnd = await GetFeedbackWindow();
            if (attachableWnd != null)
            {
                await AsyncHelper.RunInUIThread(async () =>
                {
                    attachableWnd.Topmost = true;
                    await Task.Delay(200);
                    attachableWnd.Topmost = false;
                }, 0, System.Windows.Threading.DispatcherPriority.Normal);
            }
            else
            {
                // Retrieve main tab as parent key:
                string parentKey = string.Empty;
                Window ownerWindow = null;
                if (Tabs.FindFirst(out TabComputerList tabCL))
                {
                    parentKey = tabCL.UIKey;
                }
                // Only the login fallback sets an owner, which makes the window modal and centred
                // on the login window. E.g. an 800x600 login window at (100,100) gives Left = 100
                // + (800-640)/2 = 180 and Top = 100 + (600-325)/2 = 237.5.
                if (string.IsNullOrEmpty(parentKey) && Tabs.FindFirst(out TabLogin tabLogin))
                {
                    parentKey = tabLogin.UIKey;
                    ownerWindow = _loginWindow;
                }

                await AsyncHelper.RunInUIThread(() =>
                {
                    var win = new SessionWnd(UITemplate.Feedback, this, true, parentKey, false, false, true);
                    // Subscribing before the window is shown makes its tab close together with the
                    // window.
                    win.Closed += OnWindowClosed;
                    win.DefaultWidth = 640;
                    win.DefaultHeight = 325;

                    var monitor = solmetix.Utilities.Screens.GetMonitorRectFromWindow(win.HWND);
                    Rect rect = new Rect(monitor.X, monitor.Y, monitor.Width, monitor.Height);

                    if (ownerWindow != null)
                    {
                        win.Owner = ownerWindow;
                        win.Left = ownerWindow.Left + (ownerWindow.ActualWidth - 640) / 2;
                        win.Top = ownerWindow.Top + (ownerWindow.ActualHeight - 325) / 2;

                        // Use modal-dialog mode
                        win.ShowDialog();
                    }
                    else
                    {
                        win.Show();
                    }
                }, 0, System.Windows.Threading.DispatcherPriority.Normal);
            }
        }

        // Need to call below when user switch account:
        //  1. In login window
        //  2. Within CL window
        public void SwitchAccount(string account)
        {
            if (Tabs.FindFirst(out TabComputerList tabCL))
            {
                // Command and account are joined with the "``" separator, so an empty account
                // sends "SwitchAccount``".
                tabCL.CommandAction.Execute("SwitchAccount" + "``" + account);
            }
        }

        /// <summary>
        /// Returns null when there is no cloud control. Otherwise the payload is wrapped, any code
        /// other than 20200 goes to HandleBackendError, and the wrapped result is still returned.
        /// </summary>
        public async Task<ApiResultTeamList> TeamList()
        {
            int retval = 0;
            string extInfo = string.Empty;
            ApiResultTeamList arsl = null;
            if (CloudControl != null)
            {
                var rt = await CloudControl.TeamList();
                retval = rt.Item2;
                arsl = new ApiResultTeamList(rt.Item3);
                if (retval != 20200)
                {
                    HandleBackendError(retval);
                }
            }
            return arsl;
        }

        /// <summary>
        /// Reads the team choice from the option page (STB, SOS and STA team ids plus the auth
        /// method, starting at -1, -1, -1 and 0), stores it in the session data and the registry,
        /// then logs in again through the login tab. Returns 0 when logout was started and -2 when
        /// there is no login tab.
        /// </summary>
        public async Task<int> HandleSwitchAccountTeam(string cmd)
        {
            int retval = 0;

            int iSTBTeamId = -1;
            int iSosTeamId = -1;
            int iSTATeamId = -1;
            int iAuth = 0;
            // Fill launch page account/team cache:
            if (Tabs.FindFirst(out TabOptionConfig tabOptionConfig))
            {
                tabOptionConfig.GetSwitchTeam(ref iSTBTeamId, ref iSosTeamId, ref iSTATeamId, ref iAuth);
                _sessionDataModel.SetAccountTeam(ref iSTBTeamId, ref iSosTeamId, ref iSTATeamId, ref iAuth, true);
                _sessionDataModel.BaseSetting.TeamListInformation.SaveTeamInfo2Registry(solmetix.definitions.Consts.REG_KEY_PATH);
            }
            bool bSwitchReLogin = false;
            // We call login again:
            if (Tabs.FindFirst(out TabLogin tabLogin))
            {
                tabLogin.AutoFillLogin = true;
                tabLogin.StayLoggedIn = true;

                tabLogin.StbTeamId = _sessionDataModel.BaseSetting.TeamListInformation.STBTeam;
                tabLogin.SosTeamId = _sessionDataModel.BaseSetting.TeamListInformation.SOSTeam;
                tabLogin.StaTeamId = _sessionDataModel.BaseSetting.TeamListInformation.STATeam;
                tabLogin.AuthMethod = (int)_sessionDataModel.BaseSetting.LoginInformation.AuthMethod;
                // Must set reason here before we call login:
                ClientDataObj.ReasonForLogout = LogoutReason.SwitchAccountTeam;
                bSwitchReLogin = true;
            }
            if (bSwitchReLogin && Tabs.FindFirst(out TabLogin tabLogin2))
            {
                tabLogin2.CommandAction.Execute("Logout");
            }
            else
            {
                retval = -2;
            }
            return retval;
        }

        /// <summary>
        /// Opens the assign-group dialog for a computer list tab. The category comes from the text
        /// after "``" in the command, or else from the selected computers: the first category found
        /// is kept and cleared once a later one differs. E.g. "A","A" gives "A"; "A","B" gives "".
        /// Other tab types log an error and return -1.
        /// </summary>
        protected async Task<int> ShowAssignGroup(string cmd, TabInfo ti)
        {
            int retval = 0;
            if (ti.ViewModel is TabComputerList tabCL)
            {
                string category = string.Empty;
                string[] ps = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
                if (ps.Length > 1)
                {
                    category = ps[1];
                }
                else
                {
                    // If all item in the selected list has the same groups, fill it.
                    // Otherwise, leave it blank!
                    var cds = tabCL.VirtualStreamerCollection.FindStreamers((streamer) =>
                    {
                        return streamer.IsSelected;
                    }, true);
                    int selectedCount = cds.Count();
                    if (selectedCount > 0)
                    {
                        foreach (StreamerDetails cd in cds)
                        {
                            if (string.IsNullOrEmpty(category))
                            {
                                category = cd.Category;
                            }
                            else if (category != cd.Category)
                            {
                                category = string.Empty;
                                break;
                            }
                        }
                    }
                }

                await tabCL.ShowAssignGroup(category, AssignGroupDialogViewModel.TriggerType.ComputerListToolbar);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "[AssignTag] Shouldn't show assign tag from tabs other than computer list({0})", ti.ViewModel.GetType().Name);
                retval = -1;
            }
            return retval;
        }

        /// <summary>
        /// Assigns tag tagId to the listed SRS uuids. Any code other than 20200 goes to
        /// HandleBackendError, and the wrapped result is returned either way.
        /// </summary>
        public async Task<ApiResultAssignTag> AssignTag(int tagId, List<string> srsUuids)
        {
            int retval = 0;
            string extInfo = string.Empty;
            var rt = await CloudControl.AssignTag(tagId, srsUuids);
            retval = rt.Item2;
            ApiResultAssignTag arsl = new ApiResultAssignTag(rt.Item3);
            if (retval != 20200)
            {
                HandleBackendError(retval);
            }
            return arsl;
        }

        /// <summary>
        /// Runs a tag operation through the cloud; name defaults to empty and kind to Computer.
        /// Error handling is the same as in AssignTag.
        /// </summary>
        public async Task<ApiResultTags> TagsOp(ApiTags.TagOp op, int tagId, string name = "", StbGroupKind kind = StbGroupKind.Computer)
        {
            int retval = 0;
            string extInfo = string.Empty;
            var rt = await CloudControl.TagsOp(op, tagId, name, kind);
            retval = rt.Item2;
            ApiResultTags arsl = new ApiResultTags(rt.Item3);
            if (retval != 20200)
            {
                HandleBackendError(retval);
            }
            return arsl;
        }

        /// <summary>
        /// SwitchAccount with an empty account clears the computer list's account first. A login
        /// tab then has its SSO flag reset, its password cleared and its logging state turned off.
        /// </summary>
        public void HandleCancellingLogin()
        {
            // The fundamental solution is to switch to Login page by another task and call ("logout") rather than this
            // After login page is loaded then we can do cancelling login.
            // Please note: we need to clear token cache if we choose to do so.
            SwitchAccount(string.Empty);

            if (Tabs.FindFirst(out TabLogin tabLogin))
            {
                // Reset sso flag
                ProceedSSOLogin(true);

                tabLogin.Password = string.Empty;
                tabLogin.OnLogging?.Invoke(false, false);
            }
        }

        /// <summary>
        /// Builds the option window once and keeps it in _configWindow until OnWindowClosed clears
        /// it, so repeated calls reuse the same modal window owned by the login window.
        /// </summary>
        void ShowOptionAsDialog(TabOptionConfig.OptionPage optionPage)
        {
            if (_configWindow == null)
            {
                SessionWnd win = new SessionWnd(UITemplate.OptionConfig, this, true, "", false, false, true)
                {
                    MinWidth = 1024,
                    MinHeight = 640,
                    Owner = _loginWindow
                };
                win.Closed += OnWindowClosed;
                _configWindow = win;
            }

            // Switching to option page would throw exception in TabContentWapper.InitWebView, we must wait for tab loaded dutifully; otherwise menu might not appear.
            AsyncHelper.DoItIf(TIMESPAN_IDLE_CHECK, 200, () =>
            {
                // Polls every 200 ms, for up to TIMESPAN_IDLE_CHECK, until the option tab reports
                // PageLoaded.
                if (Tabs.FindFirst(out TabOptionConfig tabConfig) && tabConfig.PageLoaded)
                {
                    return true;
                }
                return false;
            }, () =>
            {
                // Then the tab is switched to window form and to the requested page.
                if (Tabs.FindFirst(out TabOptionConfig tabConfig))
                {
                    tabConfig.IsWindowForm = true;
                    tabConfig.SelectedPage = optionPage;
                }
            });
            // The page-loaded poll is set up before this blocking modal call.
            _configWindow.ShowDialog();
        }

        /// <summary>
        /// Same lookup as GetFeedbackWindow, for the two-step verification tab.
        /// </summary>
        async Task<BaseAttachableWnd> GetTwoStepVerificationWindow()
        {
            if (Tabs.FindFirst(out TabTwoStepVerification tabTwoStepVerification))
            {
                BaseAttachableWnd attachableWnd = await FindAppWindow(tabTwoStepVerification.HWNDAttached);
                if (attachableWnd != null)
                {
                    return attachableWnd;
                }
            }
            return null;
        }
        /// <summary>
        /// An open two-step window first gets OnShowRetry, then is made topmost for 200 ms and
        /// shown modally. Otherwise a new one is created under the login tab and centred on the
        /// login window as a modal dialog; with no login tab it is shown modeless.
        /// </summary>
        async Task ShowTwoStepVerificationWindow()
        {
            if (Tabs.IsEmpty)
            {
                return;
            }

            BaseAttachableWnd attachableWnd = await GetTwoStepVerificationWindow();
            if (attachableWnd != null)
            {
                await AsyncHelper.RunInUIThread(async () =>
                {
                    // Notify servicePool to show TwoStep beforehand - prior to topmost
                    if (Tabs.FindFirst(out TabTwoStepVerification twoStepVerifTab))
                    {
                        twoStepVerifTab.OnShowRetry?.Invoke();
                    }

                    attachableWnd.Topmost = true;
                    await Task.Delay(200);
                    attachableWnd.Topmost = false;

                    attachableWnd.ShowDialog();
                }, 0, System.Windows.Threading.DispatcherPriority.Normal);
            }
            else
            {
                // Retrieve main tab as parent key:
                string parentKey = string.Empty;
                Window ownerWindow = null;
                Point pt = new Point(100, 100);
                if (Tabs.FindFirst(out TabLogin tabLogin))
                {
                    parentKey = tabLogin.UIKey;
                    ownerWindow = _loginWindow;
                }

                await AsyncHelper.RunInUIThread(() =>
                {
                    var winDiag = new SessionWnd(UITemplate.TwoStepVerification, this, true, parentKey, false, false, true);
                    winDiag.DefaultWidth = 420;
                    winDiag.DefaultHeight = 620;

                    // Height follows the content, while the centring below still uses the nominal
                    // 620 height.
                    winDiag.SizeToContent = SizeToContent.Height;

                    winDiag.Closed += OnWindowClosed;
                    if (ownerWindow != null)
                    {
                        winDiag.Owner = ownerWindow;
                        winDiag.Left = ownerWindow.Left + (ownerWindow.ActualWidth - 420) / 2;
                        winDiag.Top = ownerWindow.Top + (ownerWindow.ActualHeight - 620) / 2;

                        // Use modal-dialog mode
                        winDiag.ShowDialog();
                    }
                    else
                    {
                        winDiag.Show();
                    }
                }, 0, System.Windows.Threading.DispatcherPriority.Normal);
            }
        }

        /// <summary>
        /// Sets up an IPC handler in the session role and sends RUN_SRCCLIENT to the update service
        /// role with zero arguments and no payload. Nothing is restarted inside this method.
        /// </summary>
        void RelaunchLater()
        {
            CLogger.LOG_INFO(ModuleName, "Will restart src soon...");
            var ipc = new IPCHandler(IPC_ROLE.SRC_SESSION);
            ipc.Run();
            ipc.Send(IPC_ROLE.SRC_UPDATE_SERVICE, IPC_OBJ_EVENT.RUN_SRCCLIENT, 0, 0, null);
        }
    }
}
