/*
 * Provides two toolbar tab view models that share most of their plumbing. Each forwards a property
 * name like "Model.Prop" to the first toolbar item with that ModelName, rebuilds its toolbar on
 * the background command "SyncRemoteSessionToolBar", and swaps the disconnect menu item between
 * disconnect and reconnect states. TabSos adds SOS state: its constructor builds the elevation
 * option list and an invitation view model, then sets up the inbox dialog and banner. Its
 * SetupToolbar creates the service desk and inbox items that ApplyUIFunctions and
 * UpdateShowInboxUI later show or hide, so it must run before them.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using solmetix.Flows;
using solmetix.Properties;

namespace solmetix.ViewModel
{
    public class TabServiceDesk : TabWithToolbar, ITabContentTask, IStandAloneWndModel
    {
        public solmetix.Main.WaterMarkTextBox txtEmail { get; set; }
        public const string KeyLaunchRemoteSession = "LaunchRemoteSession";

        public Action OnShowToolbar;
        public Action OnRefreshExtraInfo;

        public bool _connectAsAdmin;
        private string _sosId = string.Empty;

        public Visibility IconExtraInfoVisibility { get; set; } = Visibility.Collapsed;

        public string ExtraInfoTooltip { get; set; } = "";

        private Visibility _ShowSessionNote = Visibility.Collapsed;

        public TabServiceDesk():base()
        {
            ModelName = "TabServiceDesk";
        }

        public override string ModuleName => "TabServiceDesk";

        public override void SetupToolbar()
        {
            base.SetupToolbar();
        }

        /// <summary>
        /// Names without a dot go to the base implementation. A dotted name is split into a toolbar
        /// item's ModelName and the property to set on that item, and the item's own result is
        /// returned.
        /// </summary>
        public override bool SetPropValue(string name, object value)
        {
            bool bRet = false;

            // Only the first dot splits: "A.B.C" gives modelName "A" and propName "B.C", so the
            // rest is passed on whole, and ".X" gives an empty modelName.
            int dotSepPos = name.IndexOf('.');
            if (dotSepPos == -1)
            {
                bRet = base.SetPropValue(name, value);
            }
            else
            {
                string modelName = name.Substring(0, dotSepPos);
                string propName = name.Substring(dotSepPos + 1);

                // Items are searched in ToolMenu order and the loop stops at the first ModelName
                // match; if none matches, bRet stays false.
                foreach (ToolMenuItem item in this.ToolMenu)
                {
                    if (item.ModelName == modelName)
                    {
                        bRet = item.SetPropValue(propName, value);
                        break;
                    }
                }
            }

            return bRet;
        }

        /// <summary>
        /// Same routing as the object overload, but both the base call and the item call use their
        /// string-value overloads.
        /// </summary>
        public override bool SetPropValue(string name, string value)
        {
            bool bRet = false;

            int dotSepPos = name.IndexOf('.');
            if (dotSepPos == -1)
            {
                bRet = base.SetPropValue(name, value);
            }
            else
            {
                string modelName = name.Substring(0, dotSepPos);
                string propName = name.Substring(dotSepPos + 1);

                foreach (ToolMenuItem item in this.ToolMenu)
                {
                    if (item.ModelName == modelName)
                    {
                        bRet = item.SetPropValue(propName, value);
                        break;
                    }
                }
            }

            return bRet;
        }

        public override bool PreUICommandHandle(string Action)
        {
            bool bRet = false;

            if (Action.Contains("LaunchSession"))
            {
                string[] para = Action.Split(new char[] { '-' });
                if (para.Length >= 2)
                {
                    string kcdId = para[1];

                }
            }
            
            return bRet;
        }

        /// <summary>
        /// Handles "SyncRemoteSessionToolBar" itself by re-running SetupToolbar and returns false
        /// for it; every other action is delegated to the base, whose result is returned.
        /// </summary>
        public override bool BgCommandAction(string Action)
        {
            bool bRet = false;
            if (Action == "SyncRemoteSessionToolBar")
            {
                SetupToolbar();
            }
            else
            {
                bRet = base.BgCommandAction(Action);
            }
            return bRet;
        }

        #region IStandAloneWndModel
        public BgTask BackgroundTask { get; set; }
        public bool StandAloneWindow { get; set; }
        public Window ParentWindow { get; set; }
        #endregion IStandAloneWndModel

        /// <summary>
        /// _connectAsAdmin is also a public field, so assigning it directly skips SetProperty; this
        /// property is the path that goes through it.
        /// </summary>
        public bool ConnectAsAdmin
        {
            get => _connectAsAdmin;
            set
            {
                SetProperty(ref _connectAsAdmin, value);
            }
        }

        public String SOSID
        {
            get => _sosId;
            set
            {
                SetProperty(ref _sosId, value);
            }
        }

        public Visibility ShowSessionNote
        {
            get => _ShowSessionNote;
            set
            {
                SetProperty(ref _ShowSessionNote, value);
            }
        }

        /// <summary>
        /// When toOnline is true, MenuDisconnect gets the disconnect icon, the "ToolbarDisConn"
        /// action and the disconnect tooltip; when it is false, all three switch to the reconnect
        /// variants with the "Reconnect" action.
        /// </summary>
        public override void SwitchUIMode4OffSession(bool toOnline)
        {
            if (toOnline)
            {
                this.MenuDisconnect.IconUri = "icon_toolbar_off_session_disconnect";
                this.MenuDisconnect.Action = "ToolbarDisConn";
                this.MenuDisconnect.Title = Resources.IDS_TOOLTIP_DISCONNECT;
            }
            else
            {
                this.MenuDisconnect.IconUri = "icon_toolbar_off_session_reconnect";
                this.MenuDisconnect.Action = "Reconnect";
                this.MenuDisconnect.Title = Resources.IDS_TOOLTIP_RECONNECT;
            }
            // Runs once after all three menu fields are set, in either branch.
            this.InvalidateMenuIcons();
        }

        public delegate void ScrollAction(ChatMessageItem item);
    }

    /// <summary>
    /// Unlike TabServiceDesk it also implements IThemeAware and exposes OnThemeRefresh, and its
    /// SetupToolbar builds explicit menu items instead of deferring to the base.
    /// </summary>
    public class TabSos : TabWithToolbar, ITabContentTask, IThemeAware
    {
        public const string KeyLaunchRemoteSession = "LaunchRemoteSession";
        /// <summary>
        /// Asks the home task for the SOS invitation templates again (after a save).
        /// </summary>
        public const string CMD_UPDATE_SOS_INVITATION = "UpdateSosInvitation";
        public const int NormalSosIdLength = 9;
        public Action OnShowToolbar;
        public Action OnRefreshExtraInfo;

        public bool _connectAsAdmin;
        private bool _allowUnattendedStreamers;
        private string _sosId = string.Empty;

        public Visibility IconExtraInfoVisibility { get; set; } = Visibility.Collapsed;

        public string ExtraInfoTooltip { get; set; } = "";

        private Visibility _ShowSessionNote = Visibility.Collapsed;

        /// <summary>
        /// InitInboxDialog resolves to the override below even during construction, so ClickHandler
        /// is hooked before the constructor returns, after the invitation view model already has
        /// its ParentTab.
        /// </summary>
        public TabSos()
        {
            ModelName = "TabSos";
            // Entries are resource strings in a fixed order: off, elevation by client, elevation
            // by server.
            ConnectAsAdminFuncList = new ObservableCollection<string>()
            {
                Resources.IDS_COMMON_OFF,
                Resources.IDS_MSG_SOS_ELEVATING_OPTION_BY_CLIENT,
                Resources.IDS_MSG_SOS_ELEVATING_OPTION_BY_SERVER
            };
            InvitationViewModel = new SosInviteViewModel();
            InvitationViewModel.ParentTab = this;

            InitInboxDialog();
            InitBanner();
        }

        public override string ModuleName => "TabSos";

        public ObservableCollection<string> ConnectAsAdminFuncList { get; set; }

        public SosInviteViewModel InvitationViewModel { get; private set; }
        public ToolMenuItem MenuServiceDesk { get; private set; }
        public ToolMenuItem MenuInbox { get; private set; }

        public Action OnSetFocus { get; set; }
        public Action<bool> OnShowEntirePageLoading { get; set; }
        public Action<bool> OnShowConnectingLoading { get; set; }
        /// <summary>
        /// False when SessionData or PolicySrc is null, otherwise the policy's SosInvitationLink
        /// flag.
        /// </summary>
        public bool IsSosInvitationLinkVisible => SessionData?.PolicySrc?.UIControl.SosInvitationLink ?? false;
        /// <summary>
        /// Collapsed only when NonCommercial is false, Visible otherwise; it reads SessionData and
        /// TeamFeaturesInfo without null checks, so both must be set when this is read.
        /// </summary>
        public Visibility NonCommVisibility
        {
            get
            {
                if (SessionData.TeamFeaturesInfo.SupportTeam.NonCommercial == false)
                {
                    return Visibility.Collapsed;
                }
                return Visibility.Visible;
            }
        }

        /// <summary>
        /// Creates ToolMenuLeft on first use, then appends an 8-wide space, a separator, another
        /// 8-wide space and the 32x32 service desk button; the inbox button is built with the same
        /// layout and kept in MenuInbox.
        /// </summary>
        public override void SetupToolbar()
        {
            if (ToolMenuLeft == null)
            {
                ToolMenuLeft = new ObservableCollection<ToolMenuItem>();
            }

            ToolMenuItem menuItem = null;

            ToolMenuLeft.Add(new SpaceMenuItem() { SpaceWidth = 8 });
            ToolMenuLeft.Add((new SplitMenuItem()));
            ToolMenuLeft.Add(new SpaceMenuItem() { SpaceWidth = 8 });

            menuItem = new IconMenuItem(Resources.IDS_SOS_SERVICE_DESK, "icon_main_nav_service_desk")
            { Parent = this, AutomationId = "GotoServiceDesk", Width = 32, Height = 32, ImageMargin = new Thickness(4), Action = "GotoServiceDesk" };
            // MenuServiceDesk and MenuInbox are only assigned here, and ApplyUIFunctions and
            // UpdateShowInboxUI dereference them, so this method has to run first.
            MenuServiceDesk = menuItem;
            ToolMenuLeft.Add(menuItem);

            menuItem = new IconMenuItem(Resources.IDS_LIST_INBOX, "icon_main_nav_inbox")
            { Parent = this, AutomationId = "GotoInbox", Width = 32, Height = 32, ImageMargin = new Thickness(4), Action = "GotoInbox" };
            MenuInbox = menuItem;
        }

        /// <summary>
        /// Shows the service desk button only when the team supports it, applies the saved inbox
        /// preference, and may enable unattended streamers on the dashboard.
        /// </summary>
        public override void ApplyUIFunctions()
        {
            // When TeamFeaturesInfo is absent, MenuServiceDesk.ForceHiding keeps whatever value it
            // had.
            if (SessionData?.TeamFeaturesInfo != null)
            {
                if (SessionData.TeamFeaturesInfo.IsSupportServiceDesk())
                {
                    MenuServiceDesk.ForceHiding = false;
                }
                else
                {
                    MenuServiceDesk.ForceHiding = true;
                }
            }
            UpdateShowInboxUI(SessionData.Preference.ShowInboxUI);

            // The cast yields null when BackgroundTask is not a DashboardTask, and then the
            // streamer check is skipped.
            DashboardTask dashboardTask = (BackgroundTask as DashboardTask);
            if (dashboardTask != null)
            {
                if (dashboardTask.HomePage == DashboardTask.HomePageType.ComputerList ||
                    dashboardTask.HomePage == DashboardTask.HomePageType.SosPlusComputerList)
                {
                    // A null ComputerListData makes the lifted comparison false, as does a count
                    // of 0; for example, ServerCount 3 on a ComputerList home page enables
                    // streamers.
                    if (dashboardTask.ClientDataObj.ComputerListData?.ServerCount > 0)
                    {
                        // Only ever set to true here; nothing in this method turns it back off.
                        AllowUnattendedStreamers = true;
                    }
                }
            }
        }

        /// <summary>
        /// Adds ClickHandler only while MessageBoxClick has no subscribers, so repeated calls do
        /// not stack duplicate handlers, and if a handler is already attached elsewhere, this one
        /// is not added.
        /// </summary>
        public override void InitInboxDialog()
        {
            base.InitInboxDialog();
            if (InboxDataModel.MessageBoxClick == null)
            {
                InboxDataModel.MessageBoxClick += new MessageBoxClickDelegate(ClickHandler);
            }
        }

        /// <summary>
        /// ForceHiding is the inverse of show; MenuInbox must already exist from SetupToolbar.
        /// </summary>
        public override void UpdateShowInboxUI(bool show)
        {
            if (show)
            {
                MenuInbox.ForceHiding = false;
            }
            else
            {
                MenuInbox.ForceHiding = true;
            }
        }

        /// <summary>
        /// Sends a command string with two 0/1 flags separated by double backticks: unread true
        /// with ShowInboxUI false gives "InboxMenuProperties``1``0", and a null SessionData counts
        /// as 0 for the second flag.
        /// </summary>
        public override void UpdateInboxStatus(bool unread)
        {
            CommandAction.Execute($"InboxMenuProperties``{(unread ? 1 : 0)}" +
                $"``{(SessionData?.Preference.ShowInboxUI ?? false ? 1 : 0)}");
        }

        /// <summary>
        /// Acts only on clicks from an InboxViewModel whose command starts with "OpenUrl",
        /// forwarding the whole command unchanged to CommandAction; anything else is ignored.
        /// </summary>
        private void ClickHandler(string cmdParam, object objReturn)
        {
            if (objReturn is InboxViewModel)
            {
                bool closeDialog = false;

                if (cmdParam.StartsWith("OpenUrl"))
                {
                    closeDialog = true;
                    CommandAction.Execute(cmdParam);
                }
                return;
            }
        }

        /// <summary>
        /// Routes names exactly like TabServiceDesk.SetPropValue: a name with no dot goes to the
        /// base, otherwise the first ToolMenu item whose ModelName equals the text before the first
        /// dot receives the rest.
        /// </summary>
        public override bool SetPropValue(string name, object value)
        {
            bool bRet = false;

            int dotSepPos = name.IndexOf('.');
            if (dotSepPos == -1)
            {
                bRet = base.SetPropValue(name, value);
            }
            else
            {
                string modelName = name.Substring(0, dotSepPos);
                string propName = name.Substring(dotSepPos + 1);

                foreach (ToolMenuItem item in this.ToolMenu)
                {
                    if (item.ModelName == modelName)
                    {
                        bRet = item.SetPropValue(propName, value);
                        break;
                    }
                }
            }

            return bRet;
        }

        /// <summary>
        /// String-value counterpart of the overload above, with identical routing.
        /// </summary>
        public override bool SetPropValue(string name, string value)
        {
            bool bRet = false;

            int dotSepPos = name.IndexOf('.');
            if (dotSepPos == -1)
            {
                bRet = base.SetPropValue(name, value);
            }
            else
            {
                string modelName = name.Substring(0, dotSepPos);
                string propName = name.Substring(dotSepPos + 1);

                foreach (ToolMenuItem item in this.ToolMenu)
                {
                    if (item.ModelName == modelName)
                    {
                        bRet = item.SetPropValue(propName, value);
                        break;
                    }
                }
            }

            return bRet;
        }

        public override bool PreUICommandHandle(string Action)
        {
            bool bRet = false;

            if (Action.Contains("LaunchSession"))
            {
                string[] para = Action.Split(new char[] { '-' });
                if (para.Length >= 2)
                {
                    string kcdId = para[1];

                }
            }

            return bRet;
        }

        /// <summary>
        /// Same dispatch as TabServiceDesk: "SyncRemoteSessionToolBar" re-runs this class's
        /// SetupToolbar and returns false, and other actions return the base result.
        /// </summary>
        public override bool BgCommandAction(string Action)
        {
            bool bRet = false;
            if (Action == "SyncRemoteSessionToolBar")
            {
                SetupToolbar();
            }
            else
            {
                bRet = base.BgCommandAction(Action);
            }
            return bRet;
        }

        public bool ConnectAsAdmin
        {
            get => _connectAsAdmin;
            set
            {
                SetProperty(ref _connectAsAdmin, value);
            }
        }

        public String SOSID
        {
            get => _sosId;
            set
            {
                SetProperty(ref _sosId, value);
            }
        }

        public Visibility ShowSessionNote
        {
            get => _ShowSessionNote;
            set
            {
                SetProperty(ref _ShowSessionNote, value);
            }
        }

        /// <summary>
        /// Set to true by ApplyUIFunctions when the dashboard lists at least one server; any other
        /// writer goes through SetProperty like the other bound fields.
        /// </summary>
        public bool AllowUnattendedStreamers
        {
            get => _allowUnattendedStreamers;
            set
            {
                SetProperty(ref _allowUnattendedStreamers, value);
            }
        }

        #region IStandAloneWndModel
        public BgTask BackgroundTask { get; set; }
        public bool StandAloneWindow { get; set; }
        public Window ParentWindow { get; set; }
        #endregion IStandAloneWndModel

        /// <summary>
        /// Same toggle as in TabServiceDesk: true shows the disconnect action, false the reconnect
        /// action, and then the menu icons are invalidated.
        /// </summary>
        public override void SwitchUIMode4OffSession(bool toOnline)
        {
            if (toOnline)
            {
                this.MenuDisconnect.IconUri = "icon_toolbar_off_session_disconnect";
                this.MenuDisconnect.Action = "ToolbarDisConn";
                this.MenuDisconnect.Title = Resources.IDS_TOOLTIP_DISCONNECT;
            }
            else
            {
                this.MenuDisconnect.IconUri = "icon_toolbar_off_session_reconnect";
                this.MenuDisconnect.Action = "Reconnect";
                this.MenuDisconnect.Title = Resources.IDS_TOOLTIP_RECONNECT;
            }
            this.InvalidateMenuIcons();
        }

        #region theme

        /// <summary>
        /// Notify theme refreshed
        /// </summary>
        public Action OnThemeRefresh { get; set; }

        #endregion
    }
}
