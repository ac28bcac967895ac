/*
 * View models for the tabs of a tabbed window. TabBase keeps the state each tab shows, such as its
 * name, tooltips, status icons and message. It sends two kinds of traffic up a chain of Parent
 * tabs. Property changes become encoded strings that reach PropChangedCommandExecute, and command
 * keys pass through PreUICommandHandle before reaching UICommandExecute. Values come back by
 * property name through reflection in SetPropValue. TabChat, TabSample, TabCommandPrompt and
 * TabCommonSession add chat history and saving, sample options, console rendering and session data
 * on top of this base.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using ChromeTabs;
using System.Threading.Tasks;
using System.Windows.Input;
using solmetix.Utilities;
using System.Collections.ObjectModel;
using System.Windows.Data;
using System.Reflection;
using solmetix.Flows;
using solmetix.Communication;
using solmetix.Properties;
using solmetix.Log;
using System.Diagnostics;
using System.Collections.Generic;
using common.Utilities;

using System;
using System.Windows;
using System.IO;
using System.Threading;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Base of every tab model. Property-change forwarding stays off until
    /// SetPropertyChangeHandler(true) is called, while command routing is wired in the constructor.
    /// </summary>
    public abstract class TabBase : ObservableObject, ITabBase, ILogSource
    {
        // 特殊的Key, 表示是拖拉窗口命令
        public const string UIKEY_DRAGGING_WINDOW = "ASpecialKeyForDraggingWindow";
        /// <summary>
        /// Module name written with each log line; subclasses override it with their own type name.
        /// </summary>
        public virtual string ModuleName { get {  return "TabBase"; } }

        /// <summary>
        /// The hub's replies about a tab, by their "Response" number: 0 the page is up, 2 property
        /// values, 7 pause or resume the video, 13 and 14 the window minimized and restored.
        /// </summary>
        public enum UIResponse
        {
            RequestInitialize = 0,
            ParsePropertyChange = 2,
            PauseVideo = 7,
            ActivateWindow = 13,
            DeActivateWindow = 14,
        }

        /// <summary>
        /// Filled once by CreateTabIcons in a fixed order, so an element's index equals the numeric
        /// value of its TabIconId; SetIcon and IsIconVisible index it directly with that value.
        /// </summary>
        public ObservableCollection<IconElement> TabIconCollection { get; }

        public void InvalidateTabIcons()
        {
           // Setting Visible on an element does not change the collection itself, so the default
           // view is refreshed to make bound item controls read the elements again; the work is
           // marshalled to the UI thread because callers may be on other threads.
           AsyncHelper.RunInUIThread(
               () =>
               {
                   var cvs = CollectionViewSource.GetDefaultView(TabIconCollection);
                   // GetDefaultView can return null, so the refresh is skipped then.
                   cvs?.Refresh();
               });
        }

        /// <summary>
        /// When this is a TabBase, property notices and commands go to it instead of being handled
        /// here; see OnPropertyChanged and Execute.
        /// </summary>
        public ITabBase Parent { get; set; } = null;

        private int _tabNumber;
        public int TabNumber
        {
            get => _tabNumber;
            set => SetProperty(ref _tabNumber, value);
        }

        /// <summary>
        /// 這個屬性, 在OnPropertyChanged時會廣播
        /// </summary>
        private string _tabName = string.Empty;
        public string TabName
        {
            get => _tabName;
            set => SetProperty(ref _tabName, value); 
        }

        /// <summary>
        /// Backing slots for TabTipsExtraInfo1_1 to 1_3. SetProperty takes a ref to an array
        /// element, which is a variable, so change notices work; the slots start as null, not
        /// empty.
        /// </summary>
        private string[] _tabTipsExtraInfo = new string[3]; 

        public string TabTipsExtraInfo1_1
        {
            get => _tabTipsExtraInfo[0];
            set => SetProperty(ref _tabTipsExtraInfo[0], value);
        }
        public string TabTipsExtraInfo1_2
        {
            get => _tabTipsExtraInfo[1];
            set => SetProperty(ref _tabTipsExtraInfo[1], value);
        }
        public string TabTipsExtraInfo1_3
        {
            get => _tabTipsExtraInfo[2];
            set => SetProperty(ref _tabTipsExtraInfo[2], value);
        }

        private string _tabTipsExtraInfo2 = string.Empty;
        public string TabTipsExtraInfo2
        {
            get => _tabTipsExtraInfo2;
            set => SetProperty(ref _tabTipsExtraInfo2, value);
        }

        protected string _automationId = string.Empty;
        /// <summary>
        /// Falls back to "V4Tab_" plus UIKey while no explicit id is set, so UIKey "abc" gives
        /// "V4Tab_abc"; setting an empty string restores the fallback.
        /// </summary>
        public virtual string AutomationId
        {
            get
            {
                if (!string.IsNullOrEmpty(_automationId)) return _automationId;
                else return $"V4Tab_{UIKey}";
            }
            set => SetProperty(ref _automationId, value);
        }

        // 因為Command是在不同的object instance 被觸發, 所以必須用定義除特定的顯示邊嚼子
        // 在這裡的Key只是給ToolbarMenuItem用, 不是給RelayCommand用
        // 因此需要一並將Key傳給RelayCommand
        private string _uiKey = string.Empty;
        public string UIKey
        {
            get => _uiKey;
            set => SetProperty(ref _uiKey, value);
        }

        private string _message = string.Empty;
        /// <summary>
        /// A message the page shows, such as why a connection failed.
        /// </summary>
        public string Message
        {
            get => _message;
            set => SetProperty(ref _message, value);
        }

        /// <summary>
        /// The session of the tab was disconnected by force: the page shows it.
        /// </summary>
        public virtual void OnTabDisconnect(solmetix.Sessions.DISCONNECT_REASON reason)
        {
            CLogger.LOG_INFO(ModuleName, "disconnected, reason:{0}", (int)reason);
            // Setting Message raises PropertyChanged, so with the handler enabled the new text is
            // also reported through OnPropertyChanged.
            Message = Resources.IDS_MESSAGE_ACION_DISCONNECTED;
        }

        /// <summary>
        /// What the page of the tab was opened with (the home page's is a string).
        /// </summary>
        public object Tag { get; set; }

        /// <summary>
        /// Window handle attached to this tab; change notices let bindings follow it.
        /// </summary>
        private IntPtr _hwndAttached = IntPtr.Zero;
        public IntPtr HWNDAttached
        {
            get => _hwndAttached;
            set => SetProperty(ref _hwndAttached, value);
        }

        private IntPtr _HWNDTabWin = IntPtr.Zero;

        public virtual bool IsSelected { get; set; } = false;
        public virtual IntPtr HWNDTabWin { get; set; } = IntPtr.Zero;

        public bool IsPinned { get; set; } = false;

        public virtual bool IsActivated { get; set; }

        public bool IsClosing { get; set; } = false;

        public bool IsHome { get; set; } = false;

        public bool IsWindowForm { get; set; } = false;

        public bool TerminateMeAfterClose { get; set; } = true; // v4 會有會啟新的process, 所以當view被關掉的時候, 應該把process kill掉

        /// <summary>
        /// Default minimum window size in pixels, 352 by 274.
        /// </summary>
        public int MinWinWidth { get; set; } = 352;
        public int MinWinHeight { get; set; } = 274;
        /// <summary>
        /// The icons are created first so every index is valid before anything calls SetIcon;
        /// CommandAction routes through the private Execute and CanExecute below.
        /// </summary>
        public TabBase()
        {
            TabIconCollection = new ObservableCollection<IconElement>();
            CreateTabIcons();
            TerminateMeAfterClose = true;
            this.CommandAction = new RelayCommand<string>(Execute, CanExecute);

        }
        /// <summary>
        /// Sets a public property of the runtime type by name from text. Strings are stored as
        /// given. A bool becomes true only for "true" in any letter case, so "TRUE" gives true and
        /// "yes" gives false. An int is stored only when the text parses. It returns false when the
        /// property is missing, read-only or of another type.
        /// </summary>
        public virtual bool SetPropValue(string name, string value)
        {
            bool ret = true;
            PropertyInfo propExist = GetType().GetProperty(name);
            if (propExist is not null && propExist.CanWrite)
            {
                if (propExist.PropertyType == typeof(string))
                {
                    propExist.SetValue(this, value);
                }
                else if (propExist.PropertyType == typeof(bool))
                {
                    if (value.ToLower() == "true") propExist.SetValue(this, true);
                    else propExist.SetValue(this, false);
                }
                else if (propExist.PropertyType == typeof(int))
                {
                    if (int.TryParse(value, out var val))
                    {
                        ret = true;
                        propExist.SetValue(this, val);
                    }
                }
                else
                {
                    ret = false;
                }
            }
            else
            {
                ret = false;
            }
            return ret;
        }

        public bool PageLoaded { get; set; } = false;

        /// <summary>
        /// Ids past the end of the collection are ignored. It does not refresh the view; call
        /// InvalidateTabIcons after a batch of changes.
        /// </summary>
        public void SetIcon(TabIconId id, bool visible)
        {
            int index = (int)id;
            if (index < TabIconCollection.Count)
            {
                TabIconCollection[index].Visible = visible;
            }
        }

        public bool IsIconVisible(TabIconId id)
        {
            // Ids past the end read as hidden instead of throwing.
            if ((int)id >= TabIconCollection.Count) return false;
            return TabIconCollection[(int)id].Visible;
        }
        public Action TabClosedHandler { get; set; } = null;

        public bool ClosePermission { get; set; }

        public Action InvalidateVisualHandler { get; set; } = null;

        private bool _isBlinking = false;
        public bool IsBlinking
        {
            get => _isBlinking;
            set => SetProperty(ref _isBlinking, value);
        }

        public delegate void ExecuteCommandAction<T>(ITabBase tabBase, T param);
        public delegate void ExecuteSocketAction<T>(ITabBase tabBase, UIReqTag tag, T param);
        public delegate bool CanExecuteSocketAction(string param);
        /// <summary>
        /// Receives the encoded property string once it reaches a tab that has no named TabBase
        /// parent; see OnPropertyChanged.
        /// </summary>
        public ExecuteCommandAction<string> PropChangedCommandExecute = null;
        /// <summary>
        /// Receives command keys that PreUICommandHandle did not take and that no parent tab
        /// received.
        /// </summary>
        public ExecuteCommandAction<string> UICommandExecute = null;
        /// <summary>
        /// When null every command is enabled; otherwise it decides per command key.
        /// </summary>
        public Predicate<string> UICommandCanExecute = null;
        public ExecuteSocketAction<byte[]> UICommandSocketExecute = null;

        private string _modelName = string.Empty;
        /// <summary>
        /// The name also serves as this tab's prefix when its notices pass through a parent, and
        /// TabChat matches dotted property names against the ModelName of toolbar items.
        /// </summary>
        public string ModelName
        {
            get => _modelName;
            set
            {
                SetProperty(ref _modelName, value);
                // Raises a second notice for AutomationId after the ModelName one.
                OnPropertyChanged("AutomationId");
            }
        }
        private bool _showTabPanel = true;
        public bool ShowTabPanel
        {
            get => _showTabPanel;
            set => SetProperty(ref _showTabPanel, value);
        }

        
        /// <summary>
        /// Turns a change into one string and hands it to the top of the Parent chain. Names
        /// without '=' are first encoded with this tab's current value; strings that already
        /// contain '=' pass unchanged. Each hop that receives a notice from another tab prefixes
        /// that tab's ModelName and a dot. For example, A raises a change with parent B, whose
        /// parent is C. A forwards to B, and B prefixes "A.". B forwards to C, which prefixes "B.",
        /// so C's PropChangedCommandExecute gets "B.A." plus the encoded text.
        /// </summary>
        protected void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs args)
        {
            // Only notices raised by tab models are handled; other senders are dropped.
            if (sender is not TabBase) return;
            var propName = args.PropertyName;
            if (string.IsNullOrEmpty(propName)) return;

            // do the trick below so as to make prop notify between modules identifiable
            if (!propName.Contains('='))
            {
                propName = StringOperation.MakePropValueString(propName, this);
            }

            if (sender != this) propName = ((TabBase)sender).ModelName + '.' + propName;

            // A parent with an empty ModelName stops the forwarding, so this tab reports the
            // change itself.
            if (Parent is TabBase tab && !string.IsNullOrEmpty(tab.ModelName))
            {
                tab.OnPropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propName));
                return;
            }

            PropChangedCommandExecute?.Invoke(this, propName);
        }

        // With following method, we can determine whether enables Base Class's OnPropertyChanged handler or not
        public void SetPropertyChangeHandler(bool enable)
        {
            // Removing first keeps at most one subscription, so enabling twice does not send each
            // change twice, and disabling is the removal alone.
            PropertyChanged -= OnPropertyChanged;
            if (enable)
            {
                PropertyChanged += OnPropertyChanged;
            }
        }

        /// <summary>
        /// Hook for requests from the background process; false means not handled here.
        /// </summary>
        public virtual bool BgCommandAction(string Action) => false;

        /// <summary>
        /// Sets a property from a JsonNode or an already typed value; string, bool, int and double
        /// are supported, and false is returned for a writable property of any other type.
        /// </summary>
        public virtual bool SetPropValue(string name, object value)
        {
            PropertyInfo propInfo = GetType().GetProperty(name);
            if (propInfo != null && propInfo.CanWrite)
            {
                switch (propInfo.PropertyType.ToString())
                {
                    case "System.String":
                        propInfo.SetValue(this, GetValue<string>(value));
                        break;
                    case "System.Boolean":
                        propInfo.SetValue(this, GetValue<bool>(value));
                        break;
                    case "System.Int32":
                        propInfo.SetValue(this, GetValue<int>(value));
                        break;
                    case "System.Double":
                        propInfo.SetValue(this, GetValue<double>(value));
                        break;
                    default:
                        return false;
                }
            }
            return true;
        }

        /// <summary>
        /// A JsonNode is converted by its own GetValue&lt;T&gt;; anything else is unboxed with a
        /// cast, which needs the exact type, so a boxed int 3 fails when T is double.
        /// </summary>
        internal T GetValue<T>(object value)
        {
            if (value is System.Text.Json.Nodes.JsonNode jsonNode)
            {
                return jsonNode.GetValue<T>();
            }
            else
            {
                return (T)value;
            }
        }

        /// <summary>
        /// Command the views bind to; its parameter is the command key string.
        /// </summary>
        public RelayCommand<string> CommandAction { get; set; }

        private bool CanExecute(string param)
        {
            string key = param;
            return UICommandCanExecute == null || UICommandCanExecute(key);
        }
        /// <summary>
        /// Commands run in order. Empty keys are dropped. PreUICommandHandle gets the first chance,
        /// so a subclass can take a key locally, as TabChat does for "SaveChat". Otherwise the key
        /// goes up to the parent's command, and only a tab without a TabBase parent calls
        /// UICommandExecute.
        /// </summary>
        private void Execute(string param)
        {
            if (string.IsNullOrEmpty(param)) return; // MVVM-Light會傳null進來. 這是用來彌補老codebase架構的肯定

            if (PreUICommandHandle(param)) return;
            if (Parent is TabBase parent)
            {
                parent.CommandAction.Execute(param);
                return;
            }

            if (UICommandExecute != null)
            {
                UICommandExecute(this, param);
            }
        }

        public virtual bool PreUICommandHandle(string Action) => false;
        /// <summary>
        /// Appends 29 hidden icons whose order must match TabIconId. The status light is at 0 and
        /// the remote session at 1. The twelve monitors are at 2 to 13, followed by the file
        /// through service-desk icons at 14 to 25 and setting, system tool and run task at 26 to
        /// 28. Inserting an entry shifts every later index.
        /// </summary>
        private void CreateTabIcons()
        {
            // status light is special, so it is first element
            TabIconCollection.Add(new IconElement { Title = "Green dot", IconUri = "status_light", Visible = false });

            // following consts must conform to enum TabIconId
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_COMMON_REMOTE_SESSION, IconUri = "session_remote", Visible = false });
            // The monitor icon names use two digits, so i = 3 gives title "Monitor 3" and icon
            // "tmm03".
            for (int i = 1; i <= 12; ++i)
            {
                TabIconCollection.Add(new IconElement { Title = string.Format("Monitor {0}", i), IconUri = string.Format(@"tmm{0:D2}", i), Visible = false });
            }
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_FILEMGR_TITLE, IconUri = "session_file", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_CHAT_TITLE, IconUri = "session_chat", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_CMPT_TOOLTIP, IconUri = "session_cmd", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_MSG_SESSION_RECORD_CAP, IconUri = "recording", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_REMOTEPRINT_PRINTING, IconUri = "printing", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_TOOLBAR_VIEW_VIEW_ONLY, IconUri = "viewonly", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_VOICECALL_DIALOG_TOOLTIP, IconUri = "voicecall", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_VOICECALL_MUTE_SOUND_TOOLTIP, IconUri = "mute", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_SSH_TOOLTIP, IconUri = "session_ssh", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_MENU_WINDOW_CMP_LIST, IconUri = "computer_list", Visible = false }); // Computer List
            TabIconCollection.Add(new IconElement { Title = StringSources.IDS_MENU_SOS, IconUri = "sos_tab", Visible = false }); // SOS
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_MENU_MENU_SERVICE_DESK, IconUri = "service_desk_tab", Visible = false }); // Service Desk

            TabIconCollection.Add(new IconElement { Title = "Setting", IconUri = "setting", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_PREMIUM_TOOL, IconUri = "system_tool", Visible = false });
            TabIconCollection.Add(new IconElement { Title = Resources.IDS_PREMIUM_TOOL_RUN_TASK, IconUri = "run_task", Visible = false });
        }
    }


    /// <summary>
    /// Chat tab. It keeps the message list, adds remote-session and save-chat toolbar buttons,
    /// writes the history to a text file and routes dotted property names to its toolbar items.
    /// </summary>
    public class TabChat : TabWithToolbar, ITabContentTask, IStandAloneWndModel
    {
        public System.Windows.Visibility IconExtraInfoVisibility { get; set; }    = Visibility.Collapsed;
        public string ExtraInfoTooltip { get; set; } = string.Empty;
        public Action OnShowToolbar = null;
        public Action OnRefreshExtraInfo = null;

        /// <summary>
        /// Callback MoveChatMsgToList uses to bring a newly added message into view.
        /// </summary>
        public delegate void ScrollAction(ChatMessageItem item);
        public ScrollAction OnScrollItemIntoView = null;
        /// <summary>
        /// Backing field of ShowAutoLogin.
        /// </summary>
        public System.Windows.Visibility _showAutoLogin = Visibility.Collapsed;

        private string _oscAccountName = string.Empty;

        public string DisplayName { get; set; } = string.Empty;

        private Visibility _ShowSessionNote = Visibility.Collapsed;

        private string _ChatInputMsg = string.Empty;
        /// <summary>
        /// When true, messages from others also scroll into view; the user's own messages always
        /// do.
        /// </summary>
        public bool HasPositionedLast { get; set; } = true;
        public TabChat()
        {
            // Setting ModelName gives this tab its prefix for forwarded notices and names it for
            // parents.
            ModelName = nameof(TabChat);
            Messages = new ObservableCollection<ChatMessageItem>();
        }
        public override string ModuleName { get { return nameof(TabChat); } }
        /// <summary>
        /// Adds the remote-session button, a spacer and the save-chat button, then calls
        /// base.SetupToolbar last. The save button's Action is KeySaveChat, the key that
        /// PreUICommandHandle takes locally.
        /// </summary>
        public override void SetupToolbar()
        {
            
            var RemoteSessionMenu = new IconMenuItem(Resources.IDS_TOOLTIP_REMOTE_SESSION, "icon_toolbar_off_session_remote")
            {
                Parent = this, ModelName = KeyLaunchRemoteSession, Action = "URILaunchRemoteSession"
            };
            ToolMenu.Add(RemoteSessionMenu);
            ToolMenu.Add(new SpaceMenuItem());
            var SaveChatMenu = new IconMenuItem(Resources.IDS_TOOLTIP_SAVE_CHAT, "icon_toolbar_off_session_save_chat")
            {
                Parent = this, ModelName = KeySaveChat, Action = KeySaveChat
            };
            ToolMenu.Add(SaveChatMenu);
            base.SetupToolbar();
        }

        /// <summary>
        /// A name without a dot sets a property of this tab. Otherwise the name is split at the
        /// first dot and sent to the first ToolMenu item whose ModelName matches the part before
        /// it. For example, "SaveChat.IsEnabled" sets IsEnabled on the save button, and "A.B.C"
        /// looks for item "A" with property "B.C". No match returns false.
        /// </summary>
        public override bool SetPropValue(string name, object value)
        {
            bool ret = false;
            int index = name.IndexOf('.');
            if (index == -1) // 這個name是這個物件的屬性
            {
                ret = base.SetPropValue(name, value);
            }
            else
            {
                string semanticType = name.Substring(0, index);
                string subPropName = name.Substring(index + 1);
                foreach (var ele in ToolMenu)
                {
                    if (ele.ModelName == semanticType)
                    {
                        ret = ele.SetPropValue(subPropName, value);
                        break;
                    }
                }
            }
            return ret;
        }



        /// <summary>
        /// Same routing as the object overload, for values given as text.
        /// </summary>
        public override bool SetPropValue(string name, string value)
        {
            bool ret = false;
            int index = name.IndexOf('.');
            if (index == -1) // 這個name是這個物件的屬性
            {
                ret = base.SetPropValue(name, value);
            }
            else
            {
                string semanticType = name.Substring(0, index);
                string subPropName = name.Substring(index + 1);
                foreach (var ele in ToolMenu)
                {
                    if (ele.ModelName == semanticType)
                    {
                        ret = ele.SetPropValue(subPropName, value);
                        break;
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Both keys return true so they never reach a parent or UICommandExecute. The save is
        /// started without waiting, because the dialog and file writing complete later.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            switch (Action)
            {
                case KeySaveChat:
                    _ = SaveChat();
                    return true;
                case "SaveAndCloseChat":
                    // The close request is queued on the dispatcher and waits for the save to
                    // finish.
                    _ = Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                    {
                        await SaveChat();
                        if (this is ITabContentTask tc)
                        {
                            // The close request names this tab by its UIKey.
                            tc.BackgroundTask.RequestUIClose(UIKey);
                        }
                    }));
                    return true;

                default:
                    break;
            }
            return false;
        }

        public override bool BgCommandAction(string Action)
        {
            bool ret = false;
            // Rebuilding the toolbar here lets the background process ask for it again; the items
            // are cleared first, so each request leaves one set. This always reports false, so the
            // caller is not told it was handled.
            if (Action == "SyncRemoteSessionToolBar")
            {
                // The items are cleared first, so each request leaves one set of buttons.
                ToolMenu.Clear();
                SetupToolbar();
            }
            else
            {
                ret = base.BgCommandAction(Action);
            }
            return ret;
        }

        public bool ShowOSC { get; set; } = false;

        public Visibility ShowAutoLogin
        {
            get => _showAutoLogin;
            set => SetProperty(ref _showAutoLogin, value);
        }

        public string OSCAccountName
        {
            get => _oscAccountName;
            set => SetProperty(ref _oscAccountName, value);
        }

        public Visibility ShowSessionNote
        {
            get => _ShowSessionNote; set => SetProperty(ref _ShowSessionNote, value);
        }

        public string ChatInputMsg
        {
            get => _ChatInputMsg; 
            set => SetProperty(ref _ChatInputMsg, value);
        }

        public ObservableCollection<ChatMessageItem> Messages { get; set; }
        /// <summary>
        /// Adds a chat line. An empty name uses DisplayName, and an empty msg sends the text in the
        /// input box and then clears the box. The scroll decision is taken before the add, so a
        /// message from others scrolls only while HasPositionedLast is true. For example, a call
        /// with no arguments posts the typed text as the user's own message, scrolls to it and
        /// empties the input.
        /// </summary>
        public void MoveChatMsgToList(string name = "", string msg = "", bool fromSelf=true, bool isSystem=false, bool isError=false)
        {
            bool autoScrollAndMoveCaret = fromSelf || HasPositionedLast;
            ChatMessageItem cmi = new ChatMessageItem
            {
                Name = string.IsNullOrEmpty(name) ? DisplayName : name,
                Message = string.IsNullOrEmpty(msg) ? ChatInputMsg : msg,
                FromSelf = fromSelf,
                ArrivedTime = DateTime.Now,
                IsSystem = isSystem,
                IsError = isError
            };
            Messages.Add(cmi);

            if (autoScrollAndMoveCaret)
            {
                OnScrollItemIntoView?.Invoke(cmi);
            }

            if (string.IsNullOrEmpty(msg)) ChatInputMsg = string.Empty;
        }

        public void EmptyChatList()
        {
            this.Messages.Clear();
        }
        // from ITabContentTask
        public BgTask BackgroundTask { get; set; } = null;
        public bool StandAloneWindow { get; set; } = false;

        public Window ParentWindow { get; set; } = null;
        /// <summary>
        /// This is the ModelName of the remote-session button, used for dotted property names; its
        /// command key is the separate "URILaunchRemoteSession".
        /// </summary>
        public const string KeyLaunchRemoteSession = "LaunchRemoteSession";
        /// <summary>
        /// Used both as the save button's ModelName and as its command key.
        /// </summary>
        public const string KeySaveChat = "SaveChat";

        /// <summary>
        /// Turns the same toolbar button into disconnect or reconnect, changing its icon, tooltip
        /// and the command key it sends ("ToolbarDisConn" or "Reconnect"). It then redraws the menu
        /// icons.
        /// </summary>
        public override void SwitchUIMode4OffSession(bool toOnline)
        {
            if (toOnline)
            {
                MenuDisconnect.IconUri = "icon_toolbar_off_session_disconnect";
                MenuDisconnect.Action = "ToolbarDisConn";
                MenuDisconnect.Title = Resources.IDS_TOOLTIP_DISCONNECT;
            }
            else
            {
                MenuDisconnect.IconUri = "icon_toolbar_off_session_reconnect";
                MenuDisconnect.Action = "Reconnect";
                MenuDisconnect.Title = Resources.IDS_TOOLTIP_RECONNECT;
            }
            InvalidateMenuIcons();
        }

        /// <summary>
        /// Offers a file named from the current time, so 14:05 gives a name ending in "_1405". Only
        /// an OK in the dialog writes; any failure while creating or writing is shown in a message
        /// box instead of being thrown.
        /// </summary>
        private async Task SaveChat()
        {
            var dlg = new Microsoft.Win32.SaveFileDialog();

            DateTime now = DateTime.Now;
            dlg.FileName = string.Format("Selrono_Chat_{0}_{1}", now.ToString("yyyyMMdd"), now.ToString("HHmm"));
            dlg.DefaultExt = ".txt"; // Default file extension
            dlg.Filter = "Text documents (.txt)|*.txt"; // Filter files by extension

            // Show save file dialog box
            bool? result = dlg.ShowDialog();
            // Process save file dialog box results
            if (result == true)
            {
                try
                {
                    string FilePath = dlg.FileName;
                    string row = "";
                    using FileStream fs = File.Create(FilePath);
                    using StreamWriter sw = new StreamWriter(fs);
                    foreach (var item in Messages)
                    {
                        // Each line takes the form "[HH:mm] Name: text" with a lone "\n" ending. A
                        // name that is blank after trimming drops the "Name: " part, so a 09:30
                        // system line "hi" becomes "[09:30] hi".
                        row = string.Format("[{0}] {1}{2}\n", item.ArrivedTime.ToString("HH:mm"), string.IsNullOrEmpty(item.Name.Trim()) ? "" : item.Name + ": ", item.Message);
                        await sw.WriteAsync(row);
                    }
                    await sw.FlushAsync();
                    sw.Close();
                    fs.Close();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
            }
        }
    }

    /// <summary>
    /// Sample tab model. It holds three option flags, a text value, a zoom-to-fit flag and a video
    /// window handle, each with change notices except the handle, plus the ITabContentTask members.
    /// </summary>
    public class TabSample : TabBase, ITabContentTask, IStandAloneWndModel
    {
        private bool _isSelected;
        public bool IsSelected // from ITabContentTask
        {
            get { return _isSelected; }
            set => SetProperty(ref _isSelected, value);
        }
        public TabSample()
        {
            HWndVideo = IntPtr.Zero;
        }
        private bool _option1Selected;
        public bool Option1Selected
        {
            get => _option1Selected;
            set => SetProperty(ref _option1Selected, value);
        }

        private bool _option2Selected;
        public bool Option2Selected
        {
            get => _option2Selected;
            set => SetProperty(ref _option2Selected, value);
        }

        private bool _option3Selected;
        public bool Option3Selected
        {
            get => _option3Selected;
            set => SetProperty(ref _option3Selected, value);
        }

        private string _myStringContent = string.Empty;
        public string MyStringContent
        {
            get => _myStringContent;
            set => SetProperty(ref _myStringContent, value);
        }

        // Used in remote attachment process
        public IntPtr HWndVideo { get; set; }

        private bool _zoomToFit;
        public bool ZoomToFit
        {
            get => _zoomToFit;
            set => SetProperty(ref _zoomToFit, value);
        }

        #region ITabContentTask添加內容
        public BgTask BackgroundTask { get; set; } = null;
        public bool StandAloneWindow { get; set; } = false; // (default is false) true if this is a window rather than a docking tab
        public Window ParentWindow { get; set; } = null;
        #endregion
    }

    /// <summary>
    /// Console tab. Its toolbar has disconnect, full-screen and an actions menu with
    /// paste-clipboard-as-keystrokes, and it takes save requests locally. Rendering is done through
    /// the IConsoleRender delegates that another part of the program assigns.
    /// </summary>
    public class TabCommandPrompt : TabWithToolbar, ITabContentTask, IStandAloneWndModel, IConsoleRender
    {

        public ToolMenuItem FullScreenMenuItem = null;

        public const string KeyFullScreen = "MenuFullScreen";
        public ToolMenuItem ActionsMenu = null;
        public ToolMenuItem PasteClipboardAsKeystrokesMenu = null;
        private Visibility _showFullScreenMinIcon = Visibility.Collapsed;
        public Visibility ShowFullScreenMinIcon
        {
            get => _showFullScreenMinIcon; 
            set => SetProperty(ref _showFullScreenMinIcon, value);
        }

        public TabCommandPrompt()
        {
        }
        public override string ModuleName { get { return nameof(TabCommandPrompt); } }
        /// <summary>
        /// Replaces MenuDisconnect with a new button and builds the whole toolbar itself, without
        /// calling base.SetupToolbar. The divider entries are disabled 18-pixel images without
        /// tooltips.
        /// </summary>
        public override void SetupToolbar()
        {
            MenuDisconnect = new IconMenuItem(Resources.IDS_TOOLBAR_DISCONNECT, "icon_toolbar_disconnect_default")
            {
                Parent = this, ModelName = "DisconnMenu", Key = "ScreenOptions", Action = "ToolbarDisConn"
            };
            ToolMenu.Add(MenuDisconnect);
            ToolMenu.Add(new SpaceMenuItem());
            ToolMenu.Add(new IconMenuItem("line", "toolbar/divider")
            {
                IsEnabled = false,
                IsToolTipEnabled = false,
                Width = 18,
                IsSvg = false
            });

            FullScreenMenuItem = new IconMenuItem(Resources.IDS_TOOLBAR_FUULSCREEN_ON, "icon_toolbar_full_screen")
            {
                ModelName = KeyFullScreen, Parent = this, Action = "RSFullScreen"
            };
            ToolMenu.Add(FullScreenMenuItem);
            ToolMenu.Add(new SpaceMenuItem());
            ToolMenu.Add(new IconMenuItem("line", "toolbar/divider")
            {
                IsEnabled = false,
                IsToolTipEnabled = false,
                Width = 18,
                IsSvg = false
            });



            // The actions button has no Action of its own; it only holds child entries.
            ActionsMenu = new IconMenuItem(Resources.IDS_TOOLBAR_ACTIONS, "icon_toolbar_more_default")
            {
                Parent = this, AutomationId = "ActionMenu"
            };

            // The paste entry's Parent is ActionsMenu, not this tab, and it sends
            // "RSPasteClipAsKeyboard".
            PasteClipboardAsKeystrokesMenu = new DrawIconAndText(Resources.IDS_TOOLBAR_ACT_PASTE_CB_KEYS, null)
            {
                Parent = ActionsMenu,
                Action = "RSPasteClipAsKeyboard",
                IsTextVisible = Visibility.Visible,
                IsCheckable = false,
                ReserveSpace4NonCheckable = false,
            };
            ActionsMenu.Children.Add(PasteClipboardAsKeystrokesMenu);
            ToolMenu.Add(ActionsMenu);
        }

        /// <summary>
        /// "SaveConsole" and "SaveAndCloseCmpt" are taken locally like the chat keys; any other key
        /// returns false and continues up the route in Execute.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            bool ret = false;

            switch (Action)
            {
                case "SaveConsole":
                    _ = SaveConsole();
                    ret = true;
                    break;
                case "SaveAndCloseCmpt":
                    // Queued on the dispatcher so the close request waits for the save to finish.
                    _ = Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                    {
                        await SaveConsole();
                        if (this is ITabContentTask tc)
                        {
                            tc.BackgroundTask.RequestUIClose(UIKey);
                        }
                    }));
                    ret = true;
                    break;
            }
            return ret;
        }

        public override bool BgCommandAction(string Action)
        {
            bool ret = false;
            ret = base.BgCommandAction(Action);

            return ret;
        }

        #region ITabContentTask添加內容
        public BgTask BackgroundTask { get; set; } = null;
        public bool StandAloneWindow { get; set; } = false; // (default is false) true if this is a window rather than a docking tab
        public Window ParentWindow { get; set; } = null;
        #endregion

        #region IConsoleRender添加內容
        /// <summary>
        /// Console rendering callbacks; each stays null until assigned.
        /// </summary>
        public ConsoleRenderInitDelegate ConsoleRenderInit { get; set; } = null;
        public ConsoleRenderGetDisplayWidthDelegate ConsoleRenderGetDisplayWidth { get; set; } = null;
        public ConsoleRenderGetDisplayHeightDelegate ConsoleRenderGetDisplayHeight { get; set; } = null;
        public ConsoleRenderWriteDelegate ConsoleRenderWrite { get; set; } = null;
        #endregion

        private async Task SaveConsole()
        {
            var dlg = new Microsoft.Win32.SaveFileDialog();

            DateTime now = DateTime.Now;
            // Same naming as the chat file, with "Cmpt" in place of "Chat".
            dlg.FileName = string.Format("Selrono_Cmpt_{0}_{1}", now.ToString("yyyyMMdd"), now.ToString("HHmm"));
            dlg.DefaultExt = ".txt"; // Default file extension
            dlg.Filter = "Text documents (.txt)|*.txt"; // Filter files by extension

            // Show save file dialog box
            bool? result = dlg.ShowDialog();
        }
    }


    // data contract between UI and backend process for session tab types
    public class TabCommonSession : TabBase
    {
        /// <summary>
        /// Session tabs start in off-session mode.
        /// </summary>
        public bool IsOffSession { get; set; } = true;

        /// <summary>
        /// Callbacks given the background task when a session starts or closes; nothing here
        /// invokes them.
        /// </summary>
        public Action<BgTask> SessionStarted = null;
        public Action<BgTask> SessionClosed = null;

        public TabCommonSession() 
        {
        }

        public SessionDataModel SessionData { get; set; } = null;

        /// <summary>
        /// Empty hook for session tabs to apply their own UI functions.
        /// </summary>
        public virtual void ApplyUIFunctions()
        {

        }
    }
}
