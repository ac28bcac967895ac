/*
 * Handles tab pages as they reach the loaded and overlay-bound stages, and routes property-change
 * and close requests coming from tabs. It also builds the home, account and tab menus as JSON and
 * sends them to the window host. OnPageLoaded wires each tab's command delegates and sets its icon
 * by type, then pushes window limits and brings the window forward; OnOverlayBound is the step
 * that sets PageLoaded. In the menu builders, a "Split" description marks a separator, and an
 * action may carry an argument after a double backtick. Every send goes through InternalSocket and
 * is skipped unless that socket is in the client role.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceProcess;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using Microsoft.Web.WebView2.Wpf;
using solmetix.Common;
using solmetix.Communication;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Main;
using solmetix.Utilities;
using solmetix.ViewModel;
using Task = System.Threading.Tasks.Task;

namespace solmetix.Flows
{
    public partial class DashboardTask : BgTask, ILogSource, IDataBindingNotification, IToolSessionListener
    {
        /// <summary>
        /// Runs when a tab page reports loaded. It wires command delegates, sets the title and the
        /// type-specific setup, then sends window limits and pin state before asking for the window
        /// to come to the front. The type branches are exclusive, so at most one icon is set per
        /// call.
        /// </summary>
        public void OnPageLoaded(ITabBase tabBase)
        {
            var tab = tabBase as TabBase;
            // Only TabBase instances get command delegates; other ITabBase implementations still
            // get the title, the type branches and the sync below. Commands are always allowed and
            // are relayed to TabVM_CommandRelay.
            if (tab != null)
            {
                CLogger.LOG_DEBUG(ModuleName, "page loaded:{0},{1}", tab.UIKey, tab.TabName);
                tab.UICommandCanExecute = p => true;
                tab.UICommandExecute = new TabBase.ExecuteCommandAction<string>(TabVM_CommandRelay);
            }

            UpdateTabTitle(tabBase);

            var loginTab = tabBase as TabLogin;
            if (loginTab != null)
            {
                // Copies the stored StayLoggedIn preference into the login page so it starts in
                // the saved state.
                loginTab.StayLoggedIn = _sessionDataModel.Preference.StayLoggedIn;
            }

            if (tabBase is TabSos sosTab)
            {
                SetTabIcon(tabBase.UIKey, TabIconId.SessionSos, true);
                // Focus is given only if the SOS page registered a callback; a null callback is
                // skipped.
                sosTab.OnSetFocus?.Invoke();
            }
            else if (tabBase is TabOptionConfig optionTab)
            {
                SetTabIcon(tabBase.UIKey, TabIconId.Setting, true);
                // Property changes on the option page are routed to
                // TabVM_PropertyChangedCommandExecute through this subscription.
                optionTab.PropChangedCommandExecute += new TabBase.ExecuteCommandAction<string>(TabVM_PropertyChangedCommandExecute);
                // IsWindowForm is true only while the session-established flag is still off.
                optionTab.IsWindowForm = !IsInSessionFlagOn(InSessionStatusFlag.SessionHasBeenEstablishedSuccessfully);
            }
            else if (tabBase is TabServiceDesk)
            {
                SetTabIcon(tabBase.UIKey, TabIconId.ServiceDesk, true);
            }
            else if (tabBase is TabFeedback feedbackTab)
            {
                // The feedback page receives the logged-in account; no icon is set for this type.
                feedbackTab.Account = _sessionDataModel.BaseSetting.LoginInformation.Account;
            }
            else
            {
                // Any tab not matched by the branches above gets the computer list icon.
                SetTabIcon(tabBase.UIKey, TabIconId.ComputerList, true);
                // The server list is refreshed here only for the combined SOS plus computer list
                // home page.
                if (HomePage == HomePageType.SosPlusComputerList)
                {
                    UpdateServerListUI();
                }
            }

            // These values are sent on every page load, whatever the tab type, so each tab window
            // gets the same minimum size and its own pin state.
            var syncData = new Dictionary<string, object>
            {
                ["MinWinWidth"] = MIN_WINDOW_WIDTH,
                ["MinWinHeight"] = MIN_WINDOW_HEIGHT,
                ["IsPinned"] = tabBase.IsPinned
            };
            UIDataSync(tabBase.UIKey, syncData);
            RequestSetWindowState(tabBase.UIKey, WinState.BringToFront);
        }

        /// <summary>
        /// Called when a page's overlay is bound. Setting PageLoaded at the end flags the tab as
        /// loaded only after the login-specific setup has run.
        /// </summary>
        public void OnOverlayBound(ITabBase tabBase)
        {
            if (tabBase is TabLogin)
            {
                tabBase.TabName = "Login";

                // A bound login page always leaves AllowUpdatingDimension on; the check skips the
                // assignment when it is already true.
                if (!_sessionDataModel.Preference.AllowUpdatingDimension)
                {
                    _sessionDataModel.Preference.AllowUpdatingDimension = true;
                }
            }

            CLogger.LOG_INFO(ModuleName, " overlay bound: {0}({1})", tabBase.TabName, tabBase.UIKey);

            tabBase.PageLoaded = true;
        }        

        /// <summary>
        /// Handles "Name=Value" strings from tab property changes. Because of the split on '=',
        /// fields[1] holds only the text up to the next '='; for "A=b=c" the value read is "b".
        /// Only ShowDiagnosticTool from the option page has an effect, and any other name is
        /// ignored without a log.
        /// </summary>
        public void TabVM_PropertyChangedCommandExecute(ITabBase tabBase, string propName)
        {
            if (string.IsNullOrEmpty(propName))
            {
                return;
            }

            var fields = propName.Split('=');
            // A string with no '=' yields one field and is logged as a format error; null or empty
            // input has already returned without a log.
            if (fields.Length < 2)
            {
                CLogger.LOG_ERR(ModuleName, " prop format error:{0}, type:{1}", propName, tabBase?.GetType().Name);
                return;
            }

            if (tabBase is TabOptionConfig && fields[0] == "ShowDiagnosticTool")
            {
                var isShowDiagTool = false;
                // bool.TryParse ignores case, so "ShowDiagnosticTool=True" and
                // "ShowDiagnosticTool=true" both give Visible. An unparsable value such as "yes"
                // falls back to false and Collapsed.
                if (bool.TryParse(fields[1], out bool outResult))
                {
                    isShowDiagTool = outResult;
                }

                TabComputerList computerListTab;
                // Only the first computer list tab is touched, and only its first streamer entry.
                // If no such tab exists, nothing is changed or logged.
                if (Tabs.FindFirst(out computerListTab))
                {
                    if (computerListTab.VirtualStreamerCollection.RealCount > 0)
                    {
                        // The entry is cast with as, so an item of another type is skipped without
                        // error, yet the log line below still reports the new state.
                        var streamer = computerListTab.VirtualStreamerCollection[0] as StreamerDetails;
                        if (streamer != null)
                        {
                            streamer.ShowDiagnosticTool = isShowDiagTool ? Visibility.Visible : Visibility.Collapsed;
                        }
                    }

                    CLogger.LOG_INFO(ModuleName, " diag tool {0}", isShowDiagTool ? "enabled" : "disabled");
                }
            }
        }

        /// <summary>
        /// Decides what happens when a tab asks to run a command, mainly closing. It always returns
        /// true; the effect comes from the side actions. The do/while(false) lets each break skip
        /// the remaining steps.
        /// </summary>
        protected override bool GetPermission(ITabBase tabVM, string cmd)
        {
            var permission = true;
            
            var tabHome = TryGetHomePage();

            do
            {                
                // The login tab skips this check. Any other tab is closed right away when two or
                // more home pages are left, or when exactly one is left and it is not this tab.
                // Example: with HomePageLeft 2 every non-login tab closes; with HomePageLeft 1
                // only a tab whose UIKey differs from the home page's closes.
                if (!(tabVM is TabLogin))
                {
                    if (HomePageLeft > 1 
                        || (HomePageLeft == 1 &&  tabVM.UIKey != tabHome?.UIKey))
                    {
                        RequestUIClose(tabVM?.UIKey);
                        break;
                    }
                }

                // Queued to the UI thread at normal priority and not awaited, so it may run after
                // this method returns. It only logs when the tab's email box has no binding yet.
                AsyncHelper.RunInUIThread(() =>
                {
                    {
                        var tab = tabVM as TabBase;
                        if (tab != null)
                        {
                            WaterMarkTextBox waterMarkTxt = null;
                            // FindTab overwrites tab with the instance registered under this
                            // UIKey, so the type checks below look at that registered tab.
                            if (Tabs.FindTab(tabVM.UIKey, false, out tab))
                            {
                                if (tab is TabServiceDesk sd)
                                {
                                    waterMarkTxt = sd.txtEmail;
                                }
                                else if (tab is TabFeedback fd)
                                {
                                    waterMarkTxt = fd.txtEmail;
                                }
                                else if (tab is TabCreateServiceDesk csd)
                                {
                                    waterMarkTxt = csd.txtEmail;
                                }

                                if (waterMarkTxt?.BindingExpression == null)
                                {
                                    CLogger.LOG_DEBUG(ModuleName, "tab email field has no binding yet!");
                                }
                            }
                        }
                    }
                }, 0, DispatcherPriority.Normal);

                // From here on, only the last remaining home page, or any tab when no home page
                // was found, can close the whole task.
                if (HomePageLeft <= 1)
                {
                    if (tabHome != null && tabVM.UIKey != tabHome.UIKey)
                    {
                        break;
                    }

                    // A tab already marked closing is not processed again, so a repeated close
                    // request does not save the environment twice.
                    if (tabVM.IsClosing)
                    {
                        break;
                    }

                    // Only these two command strings close the task; "closetab" is also the action
                    // AddCommonTabMenu puts on its Close entry. The home page is marked closing
                    // first, then the environment and the schedule access mode are saved.
                    // CloseTask is queued on the UI thread last, so it runs after both saves.
                    if (cmd == "closetab" || cmd == "CloseWindow")
                    {
                        if (tabHome != null)
                        {
                            tabHome.IsClosing = true;
                        }

                        SaveEnvironment(tabVM);

                        _sessionDataModel.Preference.SaveScheduleAccessMode();

                        AsyncHelper.RunInUIThread(CloseTask, 0, DispatcherPriority.Normal);
                    }
                }
            } while (false);

            return permission;
        }

        /// <summary>
        /// Sends the home menu and then the account menu to the given window; each send is dropped
        /// unless the socket is a client.
        /// </summary>
        protected void RequestToSetMenusOnTabWin(string uiKey)
        {
            // request to set menu items
            var jArray = ConstructHomeMenuJson();
            RequestToSetHomeMenuItem(uiKey, jArray);


            jArray = ConstructAccountMenuJson();
            RequestToSetAccountMenuItem(uiKey, jArray);
        }

        /// <summary>
        /// Gives a tab window one Close entry. It uses foreground_action rather than action to
        /// carry the closetab command.
        /// </summary>
        protected void AddCommonTabMenu(string uiKey)
        {
            var jArray = new JsonArray();
            var jObj = new JsonObject
            {
                ["description"] = solmetix.Properties.Resources.IDS_COMMON_CLOSE,
                ["foreground_action"] = "closetab"
            };

            jArray.Add(jObj);
            RequestToSetTabMenuItem(uiKey, jArray);
        }

        protected void RequestToSetHomeMenuItem(string uiKey, JsonArray jArray)
        {
            // Nothing is sent when the socket is null or not in the client role; the
            // null-conditional makes a null socket compare unequal to Client.
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                JsonNode jRoot = new JsonObject();
                // The home menu uses request code 15. The account, active-account and inbox
                // messages all use 23 and differ only in which fields they carry.
                jRoot["Request"] = 15;
                jRoot["UIKey"] = uiKey;
                jRoot["MenuItems"] = jArray;

                var s = jRoot.ToJsonString();
                CLogger.LOG_DEBUG(ModuleName, "home menu:{0}", s);
                InternalSocket.Send(s, SocketId);
            }
        }

        protected void RequestToSetAccountMenuItem(string uiKey, JsonArray jArray)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                var jRoot = new JsonObject();

                // Data carries the value GetNameInitials derives from the current login account
                // and is sent together with the full menu.
                var activeAccountString = StringOperation.GetNameInitials(_sessionDataModel.BaseSetting.LoginInformation.Account, true, 1);

                jRoot["Request"] = 23;
                jRoot["UIKey"] = uiKey;
                jRoot["MenuItems"] = jArray;
                jRoot["Data"] = activeAccountString;

                var s = jRoot.ToJsonString();
                CLogger.LOG_DEBUG(ModuleName, "account menu:{0}", s);
                InternalSocket.Send(s, SocketId);
            }
        }
        /// <summary>
        /// Uses the same request code as the account menu but has no MenuItems. Params.account
        /// carries the full account string next to the derived value in Data.
        /// </summary>
        protected void RequestToSetCurrentAccountChecked(string uiKey)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                var strActiveAccount = StringOperation.GetNameInitials(_sessionDataModel.BaseSetting.LoginInformation.Account, true, 1);

                var jParam = new JsonObject();
                jParam["account"] = _sessionDataModel.BaseSetting.LoginInformation.Account;        

                var jRoot = new JsonObject();
                jRoot["Request"] = 23;
                jRoot["UIKey"] = uiKey;
                jRoot["Data"] = strActiveAccount;
                jRoot["Params"] = jParam;

                var s = jRoot.ToJsonString();
                CLogger.LOG_DEBUG(ModuleName, "active account menu:{0}", s);
                InternalSocket.Send(s, SocketId);
            }
        }

        protected void RequestToSetInboxStatus(string uiKey, bool unread, bool visible)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                var jParam = new JsonObject();
                // The flag is sent as the number 1 or 0, not as a JSON boolean.
                jParam["inbox_unread"] = unread == true ? 1 : 0;

                JsonNode jRoot = new JsonObject();
                jRoot["Request"] = 23;
                jRoot["UIKey"] = uiKey;
                jRoot["Params"] = jParam;

                var s = jRoot.ToJsonString();
                CLogger.LOG_DEBUG(ModuleName, "inbox status:{0}", s);
                InternalSocket.Send(s, SocketId);
            }
        }

        protected void RequestToSetInboxVisible(string uiKey, bool visible)
        {
            if (InternalSocket?.Role == BidirectionalSocket.RoleType.Client)
            {
                var jParam = new JsonObject();
                // Same message shape as the inbox status, but with inbox_visible instead of
                // inbox_unread.
                jParam["inbox_visible"] = (visible == true ? 1 : 0);

                JsonNode jRoot = new JsonObject();
                jRoot["Request"] = 23;
                jRoot["UIKey"] = uiKey;
                jRoot["Params"] = jParam;

                var s = jRoot.ToJsonString();
                CLogger.LOG_DEBUG(ModuleName, "inbox status:{0}", s);
                InternalSocket.Send(s, SocketId);
            }
        }
        
        /// <summary>
        /// Builds the account dropdown: one entry per saved account, ordered by dictionary key,
        /// then fixed entries separated by "Split" items. For an account "user1" the action is
        /// "SwitchAccount``user1", with two backticks between the command and its argument.
        /// </summary>
        protected JsonArray ConstructAccountMenuJson()
        {
            var jArray = new JsonArray();
            JsonObject jObj = null;

            var l = from o in ClientDataObj.MyAccounts.Dictionary orderby o.Key select o;
            foreach (var o in l)
            {
                jObj = new JsonObject
                {
                    ["description"] = o.Value.Account,
                    ["action"] = string.Format("{0}{1}{2}", "SwitchAccount", "``", o.Value.Account)
                };

                // Only an exact string match with the current login account gets checked = 1;
                // other entries carry no checked key at all.
                if (o.Value.Account == _sessionDataModel.BaseSetting.LoginInformation.Account)
                {
                    jObj["checked"] = 1;
                }

                jArray.Add(jObj);
            }



            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] =
                    solmetix.Properties.Resources.IDS_ACCOUNT_TEAM_INFO + "...",
                ["action"] = "GoToAccountPage",
                ["icon"] = "icon_account_team_info",
            };
            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            jArray.Add(jObj);

            // Add account uses "SwitchAccount``" with an empty argument, while logout below uses a
            // bare "SwitchAccount"; the two actions differ only in that suffix.
            jObj = new JsonObject
            {
                ["description"] = solmetix.Properties.Resources.IDS_MENU_FILE_ADD_ACCOUNT,
                ["action"] = "SwitchAccount``",
                ["icon"] = "icon_account_add",
            };

            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            // insert separator
            jArray.Add(jObj);


            jObj = new JsonObject
            {
                ["description"] = solmetix.Properties.Resources.IDS_MENU_FILE_LOGOUT,
                ["action"] = "SwitchAccount",
                ["icon"] = "icon_account_logout",
            };

            jArray.Add(jObj);

            return jArray;
        }

        /// <summary>
        /// Builds the home dropdown. The top entries depend on the home page type and the team
        /// features, and the rest are fixed. Entries that hold a submenu have no action of their
        /// own. With a ComputerList home page and neither SOS nor Service Desk supported, the menu
        /// opens with the computer list entry followed directly by a separator.
        /// </summary>
        protected JsonArray ConstructHomeMenuJson()
        {
            var jArray = new JsonArray();
            JsonObject jObj = null;

            // The computer list entry appears only for the two home page types that include a
            // computer list.
            if (HomePage == HomePageType.ComputerList || HomePage == HomePageType.SosPlusComputerList)
            {
                jObj = new JsonObject
                {
                    ["description"] = Properties.Resources.IDS_MENU_WINDOW_CMP_LIST,
                    ["action"] = "GotoComputerList",
                    ["icon"] = "icon_home_home",
                };

                jArray.Add(jObj);
            }

            // The SOS entry and the Service Desk entry below are each added only when the team
            // features report support for them.
            if (_sessionDataModel.TeamFeaturesInfo.IsSupportSos())
            {
                jObj = new JsonObject
                {
                    ["description"] = "Selrono SOS",
                    ["action"] = "GotoSos",
                    ["icon"] = "icon_home_sos",
                };

                jArray.Add(jObj);
            }

            if (_sessionDataModel.TeamFeaturesInfo.IsSupportServiceDesk())
            {
                jObj = new JsonObject
                {
                    ["description"] = "Service Desk",
                    ["action"] = "GotoServiceDesk",
                    ["icon"] = "icon_home_service_desk"
                };

                jArray.Add(jObj);
            }

            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_FILE_CONFIG_ON_WEB,
                ["action"] = "GotoWebConsole",
                ["icon"] = "icon_home_web_console",
            };

            jArray.Add(jObj);


            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_FILE_SETUP_REMOTEPRINT,
                ["action"] = "ShowSetupRemotePrint",
                ["icon"] = "icon_home_printer",
            };

            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            jArray.Add(jObj);

            // The experimental submenu holds the old-interface switch, feedback and a learn-more
            // link. The link passes its URL to OpenUrl with the same double-backtick separator
            // used for account switching.
            var jSubMenu4FeatureArray = new JsonArray();

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_SWITCH_TO_OLD_APP_INTERFACE,
                ["action"] = "CloseAndBack2V3NextTime",
                ["icon"] = "icon_home_experimental_off",
            };
            jSubMenu4FeatureArray.Add(jObj);
            
            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_FEEDBACK_TITLE,
                ["action"] = "GiveUsFeedback",
                ["icon"] = "icon_home_help_feedback",
            };
            // The GiveUsFeedback action appears both here and in the Help submenu.
            jSubMenu4FeatureArray.Add(jObj);
            
            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_COMMON_LEARN_MORE,
                ["action"] = string.Format("{0}{1}{2}", "OpenUrl", "``", Consts.URL_V4_LEARN_MORE),
                ["icon"] = "icon_home_help",
            };
            jSubMenu4FeatureArray.Add(jObj);
            

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_EXPERIMENTAL_FEATURES,
                ["icon"] = "icon_home_experimental",
                ["submenu"] = jSubMenu4FeatureArray
            };

            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            jArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_FILE_OPTIONS,
                ["action"] = "GotoOption",
                ["icon"] = "icon_home_settings",
            };

            jArray.Add(jObj);

            // add separator
            jObj = new JsonObject
            {
                ["description"] = "Split"
            };

            jArray.Add(jObj);

            ////////////////////
            // help submenu ///
            ////////////////////
            var jSubMenuRightHelpArray = new JsonArray();

            // The Help submenu lists support and the connectivity, status and update checks, then
            // a separator before the send-log and feedback entries.
            jObj = new JsonObject
            {
                ["description"] = $"{StringSources.IDS_MAIN_TITLE} {Properties.Resources.IDS_MENU_HELP_SUPPORT}",
                ["action"] = "ShowBusinessSupport",
                ["icon"] = "icon_home_help_support",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_HELP_CHK_SERVER_CONNECTIVITY,
                ["action"] = "CheckServerConnectivity",
                ["icon"] = "icon_home_help_check_server_connectivity",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_HELP_CHK_SERVER_STATUS,
                ["action"] = "CheckServerStatus",
                ["icon"] = "icon_home_help_check_server_status",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_FILE_CHECK_FOR_UPDATE,
                ["action"] = "CheckForUpdate",
                ["icon"] = "icon_home_help_check_for_update",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = "Split",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_HELP_SENDLOG,
                ["action"] = "ShowSendDebugLog",
                ["icon"] = "icon_home_help_send_debug_log",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_HELP_FEEDBACK,
                ["action"] = "GiveUsFeedback",
                ["icon"] = "icon_home_help_feedback",
            };
            jSubMenuRightHelpArray.Add(jObj);

            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_HELP,
                ["icon"] = "icon_home_help",
                ["submenu"] = jSubMenuRightHelpArray
            };

            jArray.Add(jObj);

            // About is a top-level entry placed after Help and is the last item of the menu.
            jObj = new JsonObject
            {
                ["description"] = Properties.Resources.IDS_MENU_HELP_ABOUT,
                ["action"] = "GoToAboutPage",
                ["icon"] = "icon_about",
            };
            jArray.Add(jObj);

            return jArray;
        }

    }
}
