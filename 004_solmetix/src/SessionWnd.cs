/*
 * Hosts a session tab's content and stacks overlay layers above it: modal message boxes,
 * credential and code prompts, loading and error notices, banners, a warning bar and a button that
 * slides in to leave full screen. Each layer is a named Border added to MainGrid. When the layer
 * has a view model, it is also recorded in _layersDic under the same name, so showing, hiding,
 * theming and key routing all find layers by name. Show and hide requests are pushed onto
 * _uiEventAsyncProcessor. ShowNotification picks or creates a layer, then DeferShow either runs
 * the show step or parks it until ShowDeferralLayers while the tab is not selected. The credential
 * and code prompts await the view model's ClickTask and hand the entered values back as tuples.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shell;
using System.Windows.Threading;
using solmetix.Controls;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Utilities;
using solmetix.ViewModel;
using solmetix.Components;


namespace solmetix
{
    /// <summary>
    /// Interaction logic for SessionWnd.xaml
    /// </summary>
    public partial class SessionWnd : BaseAttachableWnd, IBlockingViewNotification, INonBlockingViewNotification, INotification
    {
        /// <summary>
        /// Layer name of the warning bar. InitializeWarningBar skips its setup when a grid element
        /// already carries this name, and HideWarningBar hides every tracked layer whose name
        /// starts with it.
        /// </summary>
        private const string NAME_WARNING_BAR_BORDER = "WarningBarFloatingBorder";

        /// <summary>
        /// Names under which each kind of overlay is registered in MainGrid and _layersDic. Hiding
        /// by prefix matches any layer whose name starts with one of these, so a token such as
        /// "Loading2" passed to ShowNotificationView is still hidden by HideNotificationView.
        /// </summary>
        private const string LAYER_NAME_LOADING = "Loading";
        private const string LAYER_NAME_BANNER = "Banner";
        private const string LAYER_NAME_OSC = "OSC";
        private const string LAYER_NAME_PSC = "PSC";
        private const string LAYER_NAME_SC = "SC";
        private const string LAYER_NAME_MODAL_MSG_BOX = "ModalMsgBox";
        private const string LAYER_NAME_OSC_INPUT_BY = "OSCInputBy";
        private const string LAYER_NAME_TRANSLUCENT_MASK = "TranslucentMask";
        private const string LAYER_NAME_PRINT_SCREEN = "PrintScreen";

        /// <summary>
        /// Queue into which show, hide, removal and animation steps are pushed instead of touching
        /// MainGrid directly. It is created in the constructor once InitializeComponent has built
        /// the named elements.
        /// </summary>
        private common.Utilities.SequentialUIEvents _uiEventAsyncProcessor;

        /// <summary>
        /// Receives the twenty loading frames that OnLoaded looks up.
        /// </summary>
        private LoadingAnimationViewModel _loadingAnimationViewModel = new LoadingAnimationViewModel();
        private OSCViewModel _oscViewModel = new OSCViewModel();
        /// <summary>
        /// These view models are shared single instances. Each ShowOSCInputByDialog,
        /// ShowPrintScreenDialog, ShowAlertBanner or ShowWarningBar call overwrites fields on the
        /// same object rather than making a new one.
        /// </summary>
        private OSCInputByViewModel _oscInputByViewModel = new OSCInputByViewModel();
        private AlertBannerViewModel _alertBannerViewModel = new AlertBannerViewModel();
        private NotificationViewModel _notificationViewModel = new NotificationViewModel();
        private WarningBarViewModel _warningBarViewModel = new WarningBarViewModel();
        private PrintScreenViewModel _printScreenViewModel = new PrintScreenViewModel();
        /// <summary>
        /// Maps a layer name to the view model shown in it. AddLayer fills it and RemoveLayer
        /// empties it. HideNotificationWithPrefix and SwitchThemeForNotifications walk only this
        /// map, so a Border added without a view model is invisible to them.
        /// </summary>
        private ConcurrentDictionary<string, IFloatingLayerViewModel> _layersDic = new ConcurrentDictionary<string, IFloatingLayerViewModel>();
        /// <summary>
        /// Guards writes to _layersDic, the key snapshots taken from it, and the child scan in
        /// GetTopLayerComponent.
        /// </summary>
        private readonly object _layersLockObj = new object();


        /// <summary>
        /// Applied only to a stand-alone window, in OnLoaded.
        /// </summary>
        public double DefaultWidth = 600;
        public double DefaultHeight = 450;

        /// <summary>
        /// Backdrop style chosen in ShowNotification from the NotificationType: the solid full page
        /// maps to Transparent, the translucent one to Translucent, and the lowest translucent one
        /// to AlphaOne.
        /// </summary>
        public enum NotificationMask
        {
            Transparent = 0,
            Translucent = 1,
            AlphaOne = 2
        }

        /// <summary>
        /// session window
        /// </summary>
        /// <param name="uiId"></param>
        /// <param name="bgTask"></param>
        /// <param name="standAlone"></param>
        public SessionWnd(UITemplate uiId, BgTask bgTask = null, bool standAlone = false, string parentTabUIKey = "", bool nextToSelectedTab = false, bool forceNewTab = false, bool transparentBackground = false) :
            base(uiId, bgTask, standAlone, parentTabUIKey, nextToSelectedTab, forceNewTab, transparentBackground)
        {
            // InitializeComponent runs first so the named grids exist before anything can be
            // pushed to the queue.
            InitializeComponent();
            _uiEventAsyncProcessor = new common.Utilities.SequentialUIEvents(this);
        }

        public override string ModuleName => "SessionWnd";

        #region override functions

        /// <summary>
        /// Keeps the WindowChrome resize border in step with the resize mode: a 10-unit grab band
        /// when resizing is allowed, and none for every other mode.
        /// </summary>
        public override ResizeMode StResizeMode
        {
            get => base.StResizeMode;
            set
            {
                base.StResizeMode = value;

                if (value == ResizeMode.CanResize)
                    WinChrome.ResizeBorderThickness = new Thickness(10);
                else
                    WinChrome.ResizeBorderThickness = new Thickness(0);
            }
        }

        protected override void OnLoaded(object sender, RoutedEventArgs args)
        {
            base.OnLoaded(sender, args);

            // Stand-alone windows start at DefaultWidth by DefaultHeight. Other windows keep
            // whatever size base.OnLoaded left them.
            if (StandAloneWindow)
            {
                this.Width = DefaultWidth;
                this.Height = DefaultHeight;
            }

            // Looks up frames loading01 to loading20. The {0:00} format pads to two digits, so i =
            // 7 looks up "loading07". FindResource throws if any frame is missing.
            for (int i = 1; i <= 20; i++)
            {
                var img = this.FindResource(string.Format("loading{0:00}", i)) as DrawingImage;
                _loadingAnimationViewModel.AnimationImages.Add(img);
            }
            // Prepares the full-screen escape button's view model and its slide animations so
            // ShowButtonForEscapingFromFullScreen finds them ready.
            InitButtonForEscapingFromFullScreen();
        }

        #endregion


        /// <summary>
        /// Builds a modal dialog view model, fills it and shows it on the ModalMsgBox layer. type
        /// selects the button set through SetMessageBoxType. The exception is AddNewComputer, which
        /// gets its own dialog carrying url as DownloadLink. A box still on that layer receives a
        /// Cancel command first, so only the newest one stays.
        /// </summary>
        public void ShowModalMessageBox(string title, string msg, string linkDisplayName = "", string url = "", string innerMsg = "", string innerLinkDisplayName = "", string innerLinkUrl = "", string checkboxMsg = "", string inputText = "", ModalMsgBoxType type = ModalMsgBoxType.Common, string uiKey = "", MessageBoxClickDelegate clickHandler = null, KeyValuePair<string, Action<object>>[] handlers = null)
        {
            FullPageDialogViewModel vm = null;
            // Default backdrop; the LowestTranslucentMask flag checked below can switch it.
            NotificationType notificationType = NotificationType.FullPageWithTranslucentBackground;

            if(type ==ModalMsgBoxType.AddNewComputer)/* 新增电脑 */
            {
                AddComputerDialogViewModel acdvm = null;
                // View models are created through the application dispatcher so they are built on
                // the UI thread even when a worker thread calls this method. Dispatcher.Invoke
                // returns only after the delegate has run, so acdvm is already set on the next
                // line.
                Application.Current.Dispatcher.Invoke(() => { acdvm = new AddComputerDialogViewModel() {DownloadLink = url }; });
                vm = acdvm;
            }
            else
            {
                ModalMsgBoxViewModel modalMsgBoxVM = null;
                // SaveAndCloseChat uses the vertical layout; every other type uses the plain modal
                // box.
                Application.Current.Dispatcher.Invoke(() => {
                    if (type == ModalMsgBoxType.SaveAndCloseChat)
                        modalMsgBoxVM = new VerticalModalMsgBoxViewModel();
                    else
                        modalMsgBoxVM = new ModalMsgBoxViewModel();
                });
                modalMsgBoxVM.UIKey = uiKey;
                modalMsgBoxVM.MessageBoxTitle = title;

                modalMsgBoxVM.MessageBoxDescript = msg;
                modalMsgBoxVM.MessageBoxLink = url;
                modalMsgBoxVM.MessageBoxLinkDisplayName = linkDisplayName;

                modalMsgBoxVM.InnerMessage = innerMsg;
                modalMsgBoxVM.InnerLink = innerLinkUrl;
                modalMsgBoxVM.InnerLinkDisplayName = innerLinkDisplayName;

                modalMsgBoxVM.CheckBoxText = checkboxMsg;

                // LowestTranslucentMask is a flag bit combined with the real type. XOR clears it
                // once it has been seen. For OKCancel | LowestTranslucentMask, the backdrop
                // becomes the lowest translucent one and SetMessageBoxType receives plain
                // OKCancel.
                if ((type & ModalMsgBoxType.LowestTranslucentMask) != 0)
                {
                    notificationType = NotificationType.FullPageWithLowestTranslucentBackground;
                    type = type ^ ModalMsgBoxType.LowestTranslucentMask;
                }
                // Must run after MessageBoxDescript is set, because TextInputWithHint moves that
                // text into the input hint.
                SetMessageBoxType(type, modalMsgBoxVM);

                modalMsgBoxVM.InputText = inputText;


                vm = modalMsgBoxVM as FullPageDialogViewModel;
            }//VM type

            // A caller-supplied click handler replaces the view model's handler. With null, the
            // view model keeps whatever handler it already has.
            if (clickHandler != null)
            {
                vm.MessageBoxClick = null;
                vm.MessageBoxClick = clickHandler;
            }

            vm.RegisterHandlers(handlers);
            vm.LayerName = LAYER_NAME_MODAL_MSG_BOX;

            // A box left on the layer is cancelled before the new one is queued. Without this,
            // GetLayer would remove that layer without running the old box's cancel path.
            if (GetLayerByName(vm.LayerName, out IFloatingLayerViewModel popupVM))
            {
                if (popupVM is InnerPopupViewModel popup)
                    popup.CommandAction.Execute("Cancel");
            }
            // Enter and Escape triggers on the view model work through this window handler.
            // DismissModalMessageBox detaches it again.
            this.KeyDown += vm.GetKeyEventHandler();
            ShowNotification(notificationType, vm);
        }

        /// <summary>
        /// Hides the layer named by the view model a dialog passes back; any other object is
        /// ignored. The key handler is detached only when the object is a ModalMsgBoxViewModel.
        /// </summary>
        public void DismissModalMessageBox(object objReturn = null)
        {
            if (objReturn is IFloatingLayerViewModel vm)
            {
                HideNotification(vm.LayerName);

                if (objReturn is ModalMsgBoxViewModel mmbvm)
                    this.KeyDown -= mmbvm.GetKeyEventHandler();
            }
        }

        /// <summary>
        /// Shows the credential prompt and waits for the user. It loops only when change-password
        /// mode gets a new password that differs from its confirmation. The same credential object
        /// is updated with the entered values and returned. isCanceled is true when the prompt
        /// finished with the "Cancel" command.
        /// </summary>
        public async Task<(bool isCanceled, OSCredential credential4Session)> ShowOSCAsync(OSCredential credential, bool reqReboot = false, bool isSPIDEntered = false)
        {
            bool isCanceled = false;
            OSCViewModel oscVM;

            while (true)
            {
                if (credential.ErrorType == 12)
                {
                    if (!isSPIDEntered)
                        credential.Password = "";//Password if not cleared will be shown
                }

                // SSH sessions use SSHCredentialViewModel, which can offer a list of saved users.
                // Other sessions use a plain OSCViewModel that shows a domain field.
                if (credential.SessionType == SessionTypeDefs.Ssh)
                {
                    oscVM = new SSHCredentialViewModel();//need call GetKeyEventHandler function of SSHCredentialViewModel type object
                    SSHCredentialViewModel sssh = oscVM as SSHCredentialViewModel;

                    // Saved SSH entries are added in ascending Index order and the IP and port
                    // fields are hidden. With no saved entries, SelectedIndex is -1, the user list
                    // is hidden, and IP and port become editable.
                    if (credential.CredentialList.Count > 0)
                    {
                        foreach (var item in credential.CredentialList.OrderBy((o)=>o.Index))
                        {
                            sssh.Users.Add(item.Index, item);
                        }

                        sssh.RegenUserList();

                        oscVM.ShowIpText = false;
                        oscVM.ShowPortText = false;
                    }
                    else
                    {
                        oscVM.SelectedIndex = -1;
                        oscVM.ShowUserList = false;

                        oscVM.ShowIpText = true;
                        oscVM.ShowPortText = true;
                    }
                    oscVM.ShowAdvanced = false;
                    oscVM.ShowDomain = false;
                }
                else
                {
                    oscVM = new OSCViewModel();
                    oscVM.SessionType = credential.SessionType;
                    // ShowIpText follows PassiveMode. The IP is copied back after the prompt only
                    // when the field was shown.
                    oscVM.ShowIpText = credential.PassiveMode;
                    oscVM.ShowDomain = true;
                }
                oscVM.LayerHorizontalAlignment = HorizontalAlignment.Stretch;
                oscVM.LayerVerticalAlignment = VerticalAlignment.Stretch;

                oscVM.ComputerName = credential.ComputerName;
                oscVM.UserAccount = credential.Account;
                oscVM.Password = credential.Password;
                // The save box starts unticked on every pass, including a repeat pass after a
                // password mismatch.
                oscVM.IsSaveCredential = false;
                oscVM.IsAllowSaveCredential = credential.AllowSaveCredential;

                string errorMessage = string.Empty;
                string errorMessageDetail = string.Empty;
                // Resolves the text for a non-zero ErrorType. When GetErrorString yields neither a
                // message nor a detail, credential.ErrorMsg is used instead. Any resulting message
                // blanks the password field.
                if (credential.ErrorType != 0)/* get error resource*/
                {
                    oscVM.GetErrorString(credential.ErrorType, out errorMessage, out errorMessageDetail, reqReboot, isSPIDEntered);
                    if (errorMessage == "" && errorMessageDetail == "")
                    {
                        if (!string.IsNullOrEmpty(credential.ErrorMsg))
                            errorMessage = credential.ErrorMsg;
                    }
                    if (!string.IsNullOrEmpty(errorMessage))/* clear password if error found */
                        oscVM.Password = String.Empty;/* if password previous setting in cache, must clear it at this time for requring rempte auth input code*/
                }
                oscVM.ErrorMessage = errorMessage;/* set error message */
                oscVM.ErrorMessageDetail = errorMessageDetail;
                // Precedence of the shown error, lowest to highest: the resolved text, then
                // ErrorMsg when ErrorReson is not NONE, then ErrorMsg again in change-password
                // mode. In change-password mode, the mismatch text set at the bottom of the loop
                // therefore reaches the user on the next pass.
                if (credential.ErrorReson != IRIS.REMOTE_AUTH_ACK_JSON_ERROR.NONE)/*overwrite error message*/
                {
                    oscVM.ErrorMessage = credential.ErrorMsg;
                }
                oscVM.OnlyAdminPermitted = credential.OnlyAdminPermitted;
                oscVM.OS = credential.OS;

                if (credential.ChangePwdMode) /* if change pwd mode */
                {
                    oscVM.ErrorMessage = credential.ErrorMsg;
                    oscVM.IsChangePwdMode = credential.ChangePwdMode;
                    oscVM.NewPassword = String.Empty;
                    oscVM.ConfirmPassword = String.Empty;
                }

                // VNC targets hide the account, advanced and domain fields, overriding whatever
                // the session branch set above.
                if (credential.OS == DEV_TYPE.DEV_TYPE_VNC)
                {
                    oscVM.ShowUserAccount = false;
                    oscVM.ShowAdvanced = false;
                    oscVM.ShowDomain = false;
                }

                // The domain list is rebuilt on each pass. SelectedDomain is the credential's
                // Domain when that is non-empty, and otherwise the first listed domain. With an
                // empty list, SelectedDomain is left unset.
                oscVM.DomainList.Clear();
                foreach (var item in credential.DomainList)
                    oscVM.DomainList.Add(item);
                oscVM.Domain = credential.Domain;
                if (oscVM.DomainList.Count > 0)
                    oscVM.SelectedDomain = oscVM.Domain != "" ? oscVM.Domain : oscVM.DomainList.First();


                // CreateAwaitingSource must run before ClickTask is awaited below. The key
                // triggers send OK for Enter and Cancel for Escape.
                oscVM.CreateAwaitingSource();
                oscVM.LayerName = LAYER_NAME_OSC;
                oscVM.AddKeyTrigger(Key.Return, "OK");
                oscVM.AddKeyTrigger(Key.Escape, "Cancel");
                this.KeyDown += oscVM.GetKeyEventHandler();

                // Brings the window forward before the solid full-page prompt is queued.
                // ShowNotification itself is not awaited; the wait is on ClickTask, whose string
                // result is compared with "Cancel".
                this.Activate();
                ShowNotification(NotificationType.FullPageWithSolidBackground, oscVM);
                isCanceled = await oscVM.ClickTask.Task == "Cancel";

                // The layer and key handler are removed on every pass, so a repeat pass builds a
                // fresh view model and a fresh layer.
                HideNotification(oscVM.LayerName);/* notification should be cleared */
                this.KeyDown -= oscVM.GetKeyEventHandler();


                // Fields hidden during the prompt are not copied back, so a hidden IP or port
                // keeps the credential's earlier value.
                if (oscVM.ShowIpText)
                    credential.IP = oscVM.IP;
                if (oscVM.ShowPortText)
                    credential.Port = oscVM.Port;
                credential.Account = oscVM.UserAccount;
                credential.Password = oscVM.Password;
                credential.Domain = oscVM.Domain;
                credential.SaveCredential = oscVM.IsSaveCredential;
                // For SSH, a selected index inside CredentialList is recorded, and the entered
                // account and password are written into that entry. SelectedIndex -1 from the
                // empty-list case skips this.
                if(credential.SessionType == SessionTypeDefs.Ssh && oscVM.SelectedIndex >= 0 && oscVM.SelectedIndex < credential.CredentialList.Count)
                {
                    credential.SelectedCredentialIndex = oscVM.SelectedIndex;
                    credential.CredentialList[oscVM.SelectedIndex].Account = oscVM.UserAccount;
                    credential.CredentialList[oscVM.SelectedIndex].Password = oscVM.Password;
                }

                // A cancelled change-password prompt is not checked for a match. On a mismatch,
                // the message is stored in ErrorMsg and the loop runs again; change-password mode
                // then shows the message and clears the new and confirm fields. On a match,
                // NewPassword is stored and the loop ends.
                if (credential.ChangePwdMode && !isCanceled)/*Change Password */
                {
                    if (oscVM.NewPassword != oscVM.ConfirmPassword)
                    {
                        credential.ErrorMsg = solmetix.Properties.Resources.IDS_OSC_SETTING_NOT_MATCH_PWD;
                        continue;
                    }
                    credential.NewPassword = oscVM.NewPassword;
                }
                break;
            }//while inf loop

            return (isCanceled, credential);
        }

        /// <summary>
        /// Shows the personal code prompt once and returns whether it was cancelled, together with
        /// the code entered. The view model turns error into the shown message. The layer and key
        /// handler are removed before returning, whichever button was used.
        /// </summary>
        public async Task<(bool isCanceled, string secCode)> ShowPSCAsync(DEV_TYPE os, string srsName, int error)
        {
            bool isCanceled = false;
            string code = string.Empty;
            {
                PSCViewModel vm = new PSCViewModel();

                vm.CreateAwaitingSource();

                vm.GetErrorString(error, out string errorMessage);
                vm.ErrorMessage = errorMessage;
                vm.ComputerName = srsName;
                vm.OS = os;

                vm.LayerName = LAYER_NAME_PSC;
                vm.AddKeyTrigger(Key.Return, "OK");
                vm.AddKeyTrigger(Key.Escape, "Cancel");
                this.KeyDown += vm.GetKeyEventHandler();


                ShowNotification(NotificationType.FullPageWithSolidBackground, vm);

                isCanceled = await vm.ClickTask.Task == "Cancel";

                HideNotification(vm.LayerName);
                this.KeyDown -= vm.GetKeyEventHandler();

                code = vm.PersonalCode;
            }
            return (isCanceled, code);
        }

        /// <summary>
        /// Same flow as ShowPSCAsync, for the security code. allowSaveSecurityCode is handed to the
        /// view model, and isSaveCode is read back from IsSaveSecurityCode after the prompt closes.
        /// </summary>
        public async Task<(bool isCanceled, string secCode, bool isSaveCode)> ShowSCAsync(DEV_TYPE os, string srsName, bool allowSaveSecurityCode, int error)
        {
            bool isCanceled = false;
            string code = string.Empty;
            bool isSaveCode = false;
            {
                SCViewModel vm = new SCViewModel();

                vm.CreateAwaitingSource();

                vm.GetErrorString(error, out string errorMessage);
                vm.ErrorMessage = errorMessage;
                vm.ComputerName = srsName;
                vm.OS = os;
                vm.IsAllowSaveSecurityCode = allowSaveSecurityCode;                
                vm.LayerName = LAYER_NAME_SC;
                vm.AddKeyTrigger(Key.Return, "OK");
                vm.AddKeyTrigger(Key.Escape, "Cancel");
                this.KeyDown += vm.GetKeyEventHandler();

                ShowNotification(NotificationType.FullPageWithSolidBackground, vm);

                isCanceled = await vm.ClickTask.Task == "Cancel";

                HideNotification(LAYER_NAME_SC);
                this.KeyDown -= vm.GetKeyEventHandler();

                code = vm.SecurityCode;
                isSaveCode = vm.IsSaveSecurityCode;
            }
            return (isCanceled, code, isSaveCode);
        }

        /// <summary>
        /// Builds a notification view model for iconType and shows it on the Loading layer for
        /// nMilliSeconds. Loading types start the animation at once, hourglass and error types show
        /// a fixed icon, and the two Sos types add a large guide image with notes.
        /// SessionConnecting has no case here and falls to the default.
        /// </summary>
        public void ShowNotificationView(AnimationViewIconType iconType, string Message, int nMilliSeconds)
        {
            IFloatingLayerViewModel vm = null;
            _notificationViewModel = new NotificationViewModel();

            switch (iconType)
            {
                case AnimationViewIconType.Loading:
                case AnimationViewIconType.LoadingWithoutMask:
                    // In every branch, an empty Message collapses the text line so that only the
                    // icon shows.
                    vm = new NotificationViewModel() { ShowLoading = true, Message = Message };
                    (vm as NotificationViewModel).StartAnimation();
                    (vm as NotificationViewModel).Message = Message;
                    (vm as NotificationViewModel).MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible;
                    break;
                case AnimationViewIconType.Hourglass:
                case AnimationViewIconType.HourglassWithoutMask:
                    vm = new NotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_hourglass") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false
                    };
                    break;
                case AnimationViewIconType.Error:
                    vm = new NotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_error") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false
                    };
                    break;
                case AnimationViewIconType.SosAndroid:
                    // The two Sos variants differ in the large image, the lead text and its
                    // colour; only the iOS variant sets Note1.
                    vm = new ExtNotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_hourglass") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false,
                        LargeImage = this.FindResource("sos_support_android_img") as DrawingImage,
                        SpecialText = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_START_NOW,
                        SpecialTextColor = Colors.Black,
                        Note2 = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_NOTE_LANGUAGE
                    };
                    break;
                case AnimationViewIconType.SosiOS:
                    vm = new ExtNotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_hourglass") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false,
                        LargeImage = this.FindResource("sos_support_img") as DrawingImage,
                        SpecialText = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_START_BROADCAST,
                        SpecialTextColor = Colors.White,
                        Note1 = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_NOTE_NOGUI,
                        Note2 = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_NOTE_LANGUAGE
                    };
                    break;
                // Any other icon type gets a plain loading animation view model.
                default:
                    vm = new LoadingAnimationViewModel()
                    {
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        AnimationVisibility = Visibility.Visible
                    };
                    break;
            }
            // ShowNotification reads DisplayDuration. A value above zero closes the layer after
            // that many milliseconds; zero or less leaves it until it is hidden.
            vm.LayerName = LAYER_NAME_LOADING;
            vm.DisplayDuration = nMilliSeconds;
            ShowNotificationView(iconType, vm);
        }

        /// <summary>
        /// Same as the three-argument overload, but the layer is named by token when one is given.
        /// A token that starts with "Loading" is still hidden by HideNotificationView; any other
        /// token must be hidden through HideNotification with that exact name.
        /// </summary>
        public void ShowNotificationView(AnimationViewIconType iconType, string Message, int nMilliSeconds, string token)
        {
            IFloatingLayerViewModel vm = null;
            _notificationViewModel = new NotificationViewModel();

            switch (iconType)
            {
                case AnimationViewIconType.Loading:
                case AnimationViewIconType.LoadingWithoutMask:
                    vm = new NotificationViewModel() { ShowLoading = true, Message = Message };
                    (vm as NotificationViewModel).StartAnimation();
                    (vm as NotificationViewModel).Message = Message;
                    (vm as NotificationViewModel).MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible;
                    break;
                case AnimationViewIconType.Hourglass:
                case AnimationViewIconType.HourglassWithoutMask:
                    vm = new NotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_hourglass") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false
                    };
                    break;
                case AnimationViewIconType.Error:
                    vm = new NotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_error") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false
                    };
                    break;
                case AnimationViewIconType.SosAndroid:
                    vm = new ExtNotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_hourglass") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false,
                        LargeImage = this.FindResource("sos_support_android_img") as DrawingImage,
                        SpecialText = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_START_NOW,
                        SpecialTextColor = Colors.Black,
                        Note2 = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_NOTE_LANGUAGE
                    };
                    break;
                case AnimationViewIconType.SosiOS:
                    vm = new ExtNotificationViewModel()
                    {
                        Image = this.FindResource("icon_32px_hourglass") as DrawingImage,
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        ShowLoading = false,
                        LargeImage = this.FindResource("sos_support_img") as DrawingImage,
                        SpecialText = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_START_BROADCAST,
                        SpecialTextColor = Colors.White,
                        Note1 = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_NOTE_NOGUI,
                        Note2 = solmetix.Properties.Resources.IDS_BROADCAST_GUIDANCE_NOTE_LANGUAGE
                    };
                    break;
                default:
                    vm = new LoadingAnimationViewModel()
                    {
                        Message = Message,
                        MessageVisibility = Message == "" ? Visibility.Collapsed : Visibility.Visible,
                        AnimationVisibility = Visibility.Visible
                    };
                    break;
            }

            if (string.IsNullOrEmpty(token))
                vm.LayerName = LAYER_NAME_LOADING;
            else
                vm.LayerName = token;

            vm.DisplayDuration = nMilliSeconds;
            ShowNotificationView(iconType, vm);
        }


        /// <summary>
        /// From inside a queued step, maps an icon type to a backdrop and shows vm through
        /// ShowNotification. Plain loading, hourglass and error types use the translucent page. The
        /// WithoutMask types use a floating panel, and the Sos types keep the solid page.
        /// </summary>
        public void ShowNotificationView(AnimationViewIconType iconType, IFloatingLayerViewModel vm)
        {
            _uiEventAsyncProcessor.Push(async () =>
            {
                IFloatingLayerViewModel notificationVM = null;
                NotificationType type = NotificationType.FullPageWithSolidBackground;

                switch (iconType)
                {
                    case AnimationViewIconType.Loading:
                        notificationVM = vm;
                        type = NotificationType.FullPageWithTranslucentBackground;
                        break;
                    case AnimationViewIconType.Hourglass:
                        if (vm is NotificationViewModel nvm)
                            nvm.Image = this.FindResource("icon_32px_hourglass") as DrawingImage;
                        notificationVM = vm;
                        type = NotificationType.FullPageWithTranslucentBackground;
                        break;
                    case AnimationViewIconType.Error:
                        if (vm is NotificationViewModel envm)
                            envm.Image = this.FindResource("icon_32px_error") as DrawingImage;
                        notificationVM = vm;
                        type = NotificationType.FullPageWithTranslucentBackground;
                        break;
                    // A SessionConnecting request with ReuseExistingLayer updates the
                    // SessionConnectingViewModel already on the Loading layer in place and shows
                    // nothing new. Only SessionType and OS are refreshed; the existing message and
                    // computer name stay. Otherwise a fresh view model copies the request's fields
                    // with DisplayDuration 0, so it stays until hidden.
                    case AnimationViewIconType.SessionConnecting:
                        if (vm is SessionConnectingViewModel scvm)
                        {
                            if (scvm.ReuseExistingLayer && _layersDic.TryGetValue(LAYER_NAME_LOADING, out var existing)
                                && existing is SessionConnectingViewModel reuseable)
                            {
                                reuseable.SessionType = scvm.SessionType;
                                reuseable.OS = scvm.OS;
                                return;
                            }
                            else
                            {
                                notificationVM = new SessionConnectingViewModel() { LayerName = LAYER_NAME_LOADING, Message = scvm.Message, MessageVisibility = Visibility.Visible, DisplayDuration = 0, SessionType = scvm.SessionType, OS = scvm.OS, ComputerName = scvm.ComputerName, AnimationVisibility = Visibility.Visible };
                            }
                        }
                        break;
                    case AnimationViewIconType.SosAndroid:
                        notificationVM = vm;
                        break;
                    case AnimationViewIconType.SosiOS:
                        notificationVM = vm;
                        break;
                    case AnimationViewIconType.LoadingWithoutMask:
                        notificationVM = vm;
                        type = NotificationType.FloatingPanel;
                        break;
                    case AnimationViewIconType.HourglassWithoutMask:
                        if (vm is NotificationViewModel nvmm)
                            nvmm.Image = this.FindResource("icon_32px_hourglass") as DrawingImage;
                        notificationVM = vm;
                        type = NotificationType.FloatingPanel;
                        break;
                    default:
                        if (vm is LoadingAnimationViewModel lavm)
                            lavm.AnimationVisibility = Visibility.Visible;
                        break;
                }

                // Only branches that set notificationVM lead to a shown layer. The others are
                // logged with the numeric icon type and the view model's type name. The returned
                // task is discarded because, for timed layers, it lasts until the layer closes.
                if (notificationVM != null)
                    _ = ShowNotification(type, notificationVM);
                else
                    CLogger.LOG_ERR(ModuleName, "[Notification] Animation icon type:{0}, err, vm:{1}", (int)iconType, vm.GetType().Name);
            });
        }
        /// <summary>
        /// Hides every tracked layer whose name starts with Loading. With retryMSec above zero, it
        /// keeps looking every 100 ms, so a layer that is registered shortly after the call can
        /// still be found.
        /// </summary>
        public void HideNotificationView(ulong retryMSec = 0)
        {
            HideNotificationWithPrefix(LAYER_NAME_LOADING, retryMSec);
        }

        /// <summary>
        /// Reuses one view model. Each call overwrites its save-credential flags and, when given,
        /// its click handler, then shows it on the OSCInputBy layer over a translucent page.
        /// </summary>
        public void ShowOSCInputByDialog(bool showSavingCredentialUI, bool isAllowSavingCredential, bool isCredentialSaved, MessageBoxClickDelegate clickHandler = null)
        {
            _oscInputByViewModel.ShowSaveCredentialUI = showSavingCredentialUI;
            _oscInputByViewModel.IsAllowSaveCredential = isAllowSavingCredential;
            _oscInputByViewModel.IsSaveCredential = isCredentialSaved;
            if (clickHandler != null)
            {
                _oscInputByViewModel.MessageBoxClick = null;
                _oscInputByViewModel.MessageBoxClick = clickHandler;
            }

            _oscInputByViewModel.LayerName = LAYER_NAME_OSC_INPUT_BY;
            ShowNotification(NotificationType.FullPageWithTranslucentBackground, _oscInputByViewModel);
        }
        public void HideOSCInputByDialog()
        {
            HideNotificationWithPrefix(LAYER_NAME_OSC_INPUT_BY);
        }

        /// <summary>
        /// Stores wParam, lParam and isSysMenu on the shared view model before showing it on the
        /// PrintScreen layer over a translucent page.
        /// </summary>
        public void ShowPrintScreenDialog(uint wParam, uint lParam, bool isSysMenu, MessageBoxClickDelegate clickHandler = null)
        {
            _printScreenViewModel.WParam = wParam;
            _printScreenViewModel.LParam = lParam;
            _printScreenViewModel.IsSysMenu = isSysMenu;
            if (clickHandler != null)
            {
                _printScreenViewModel.MessageBoxClick = null;
                _printScreenViewModel.MessageBoxClick = clickHandler;
            }

            _printScreenViewModel.LayerName = LAYER_NAME_PRINT_SCREEN;
            ShowNotification(NotificationType.FullPageWithTranslucentBackground, _printScreenViewModel);
        }
        public void HidePrintScreenDialog()
        {
            HideNotificationWithPrefix(LAYER_NAME_PRINT_SCREEN);
        }

        /// <summary>
        /// Both banner lines are written to the shared view model before it is shown on the Banner
        /// layer.
        /// </summary>
        public void ShowAlertBanner(string msg1, string msg2)
        {
            _alertBannerViewModel.MessageLine1 = msg1;
            _alertBannerViewModel.MessageLine2 = msg2;

            _alertBannerViewModel.LayerName = LAYER_NAME_BANNER;
            ShowNotification(NotificationType.FullPageWithTranslucentBackground, _alertBannerViewModel);
        }
        public void HideAlertBanner()
        {
            HideNotificationWithPrefix(LAYER_NAME_BANNER);
        }

        /// <summary>
        /// Shows or removes an empty full-page dialog that only dims the page. A second show
        /// replaces the earlier mask, because GetLayer removes a same-named layer unless the view
        /// model asks for reuse.
        /// </summary>
        public void CoverWithTranslucentMask(bool dismiss)
        {
            if (dismiss)
            {
                HideNotification(LAYER_NAME_TRANSLUCENT_MASK);
            }
            else
            {
                FullPageDialogViewModel vm = new FullPageDialogViewModel();
                vm.LayerName = LAYER_NAME_TRANSLUCENT_MASK;
                ShowNotification(NotificationType.FullPageWithTranslucentBackground, vm);
            }
        }

        /// <summary>
        /// Runs the show steps that DeferShow parked while the tab was not selected.
        /// </summary>
        public void ShowDeferralLayers()
        {
            RunDeferAction();
        }

        /// <summary>
        /// Configures the warning bar view model but does not show it. It returns at once if a grid
        /// element already carries the bar's name. Otherwise it waits 5 seconds before writing the
        /// settings, so ShowWarningBar, which relies on the LayerName set here, needs to follow
        /// that wait.
        /// </summary>
        public async void InitializeWarningBar(MessageBoxClickDelegate clickHandler = null)
        {
            if (MainGrid.FindName(NAME_WARNING_BAR_BORDER) != null)
                return;

            await Task.Delay(5000);

            _warningBarViewModel.MessageBoxClick = clickHandler;
            _warningBarViewModel.CornerRadiusSetting = new CornerRadius(0);
            _warningBarViewModel.ContentMargin = new Thickness(0, 40, 0, 0);
            _warningBarViewModel.LayerName = NAME_WARNING_BAR_BORDER;
            // NaN leaves the width unset so that the stretch alignment decides it; the height is
            // fixed at 30.
            _warningBarViewModel.PopupWidth = Double.NaN;
            _warningBarViewModel.PopupHeight = 30;
            _warningBarViewModel.LayerHorizontalAlignment = HorizontalAlignment.Stretch;
            _warningBarViewModel.LayerVerticalAlignment = VerticalAlignment.Top;
        }
        /// <summary>
        /// Updates the text on the shared view model and shows it as a floating panel under the
        /// name set by InitializeWarningBar.
        /// </summary>
        public void ShowWarningBar(string msg)
        {
            _warningBarViewModel.WarningMessage = msg;
            ShowNotification(NotificationType.FloatingPanel, _warningBarViewModel);
        }
        public void HideWarningBar()
        {
            HideNotificationWithPrefix(NAME_WARNING_BAR_BORDER);
        }

        /// <summary>
        /// A short text notice with the hourglass icon, closed automatically after milliseconds
        /// (3000 by default) through the timed path in ShowNotification.
        /// </summary>
        public void ShowNotificationMessage(string msg, int milliseconds = 3 * 1000)
        {
            ShowNotificationView(AnimationViewIconType.Hourglass, msg, milliseconds);
        }
        public void HideNotificationMessage()
        {
            HideNotificationView();
        }

        /// <summary>
        /// Adds an empty, hidden floating layer named layerName ahead of any show, and does nothing
        /// when the name is already taken. The border is registered by name in MainGrid only, not
        /// in _layersDic. Hiding by prefix therefore does not see it, while GetLayer and
        /// RemoveLayer still find it by name.
        /// </summary>
        public async void AddFloatingLayer(string layerName, IFloatingLayerViewModel vm = null)
        {
            if (MainGrid.FindName(layerName) != null)
                return;

            /// PopupCtrl will not show until this control visible after parent visible.
            await Task.Delay(TIME_CANCEL_FULL_SCREEN_BUTTON_STILL);

            PopupControl popup = new PopupControl();
            OverlayControl floatingLayer = new OverlayControl();

            // PopupControl can not know our mouse down in client area;
            // add event to switch our floating layer.
            Border border = new Border();
            // Alpha 0 makes the brush invisible while still giving the border a background, so
            // mouse input over it is hit-tested instead of passing through.
            border.Background = new SolidColorBrush(Color.FromArgb(0, 0xff, 0, 0));
            border.Child = popup;
            floatingLayer.Content = border;

            Border FloatingBorder = new Border();
            FloatingBorder.Background = new SolidColorBrush(Color.FromArgb(0, 28, 28, 28));
            FloatingBorder.HorizontalAlignment = HorizontalAlignment.Stretch;
            FloatingBorder.VerticalAlignment = VerticalAlignment.Top;
            // The view model's settings size and place the border. Without a view model, the
            // border gets a 32 by 12 placeholder at the top.
            if (vm != null)
                vm.ApplySettingTo(FloatingBorder);
            else
            {
                FloatingBorder.Width = 32;
                FloatingBorder.Height = 12;
            }
            FloatingBorder.Name = layerName;
            FloatingBorder.Child = floatingLayer;
            // The content stays hidden until a later show makes it visible.
            floatingLayer.Visibility = System.Windows.Visibility.Hidden;
            MainGrid.Children.Add(FloatingBorder);
            MainGrid.RegisterName(layerName, FloatingBorder);
        }

        /// <summary>
        /// Shows vm as a floating panel under its LayerName. With vm null, the layer name is
        /// "anonymous" and the show step only logs.
        /// </summary>
        public void ShowFloatingLayer(IFloatingLayerViewModel vm = null)
        {
            ShowNotification(NotificationType.FloatingPanel, vm);
        }

        /// <summary>
        /// Hides by prefix, so a name such as "Panel" also hides a layer named "Panel2".
        /// </summary>
        public void HideFloatingLayer(string layerName)
        {
            HideNotificationWithPrefix(layerName);
        }

        /// <summary>
        /// First tells the tab's background task about the binding, and only then gives ContentGrid
        /// the tab as DataContext. One second later, in a queued step, it binds the overlay and
        /// calls OnOverlayBound. Only tasks implementing IDataBindingNotification are told.
        /// DeferShow reads this DataContext to decide whether to defer.
        /// </summary>
        public override async void AssignViewModel(ITabBase tabVM)
        {
            if (tabVM is ITabContentTask vb && vb.BackgroundTask is IDataBindingNotification taskNotifier)
                taskNotifier.OnPageDataBinding(tabVM);

            ContentGrid.DataContext = tabVM;

            _uiEventAsyncProcessor.Push(async () =>
            {
                await Task.Delay(1000);
                BindOverlayControl();

                if (tabVM is ITabContentTask vvb && vvb.BackgroundTask is IDataBindingNotification t)
                    t.OnOverlayBound(tabVM);
            });
        }

        private void BindOverlayControl()
        {
        }

        /// <summary>
        /// Fills the button row of a modal box according to type. Each button gets a label, a
        /// command string and a visibility, and AddKeyTrigger ties Enter to one of those command
        /// strings. SaveOrDiscard and DeleteOrCancel add no Enter trigger. Types without a case,
        /// including Common, get a single OK button.
        /// </summary>
        private void SetMessageBoxType(ModalMsgBoxType type, ModalMsgBoxViewModel vm)
        {
            switch (type)
            {
                case ModalMsgBoxType.PoorNetwork:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_QUALITY_INDICATOR_DO_NOT_SHOW_AGAIN;
                        vm.Button1CommandParameter = "QIDoNotShowAgain";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_QUALITY_INDICATOR_RUN_DIAGNOSTICS;
                        vm.Button2CommandParameter = "RunDiagnosticTool";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button3CommandParameter = "OK";
                        vm.Button3Visibility = Visibility.Visible;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }

                case ModalMsgBoxType.RemotePrintUnsupportFormat:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_RMPRT_SAVE;
                        vm.Button1CommandParameter = "RemotePrintSaveFile";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button2CommandParameter = "OK";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "RemotePrintSaveFile");
                        break;
                    }

                // Offers an apply-to-all checkbox. The variant below blanks the checkbox text and
                // otherwise matches.
                case ModalMsgBoxType.OverwriteRequest:
                    {
                        vm.CheckBoxText = solmetix.Properties.Resources.IDS_FILEMGR_MSG_APPLY;
                        vm.IsChecked = false;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OVERWRITE;
                        vm.Button1CommandParameter = "FileOverwritten";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_SKIP;
                        vm.Button2CommandParameter = "SkipFileOverwritten";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "FileOverwritten");
                        break;
                    }
                case ModalMsgBoxType.OverwriteRequestWithoutApplyAll:
                    {
                        vm.CheckBoxText = "";
                        vm.IsChecked = false;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OVERWRITE;
                        vm.Button1CommandParameter = "FileOverwritten";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_SKIP;
                        vm.Button2CommandParameter = "SkipFileOverwritten";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "FileOverwritten");
                        break;
                    }
                case ModalMsgBoxType.OKCancel:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                // Same buttons as OKCancel, except that clicking OK sends OKWithCheckbox while
                // Enter still sends plain OK.
                case ModalMsgBoxType.OKCancelWithCheckbox:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "OKWithCheckbox";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                case ModalMsgBoxType.OKCancelWithAlert:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.IsAlert = true;
                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                case ModalMsgBoxType.YesNo:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_YES;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_NO;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                // The Agree label is a literal string rather than a resource, unlike the other
                // labels.
                case ModalMsgBoxType.AgreeCancel:
                    {
                        vm.Button1Description = "Agree";
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                // Single-line input limited to 64 characters, with AllowSubmitEmpty turned off.
                case ModalMsgBoxType.TextInput:
                    {
                        vm.InputTextBoxVisibility = Visibility.Visible;
                        vm.InputTextLimitation = 64;
                        vm.AllowSubmitEmpty = false;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                // Moves the description into the input hint and clears the description, so the
                // message text appears only as the hint.
                case ModalMsgBoxType.TextInputWithHint: /* remove Hint into textbox according UR */
                    {
                        vm.InputTextBoxVisibility = Visibility.Visible;
                        vm.InputTextLimitation = 64;
                        vm.InputHint = vm.MessageBoxDescript;
                        vm.AllowSubmitEmpty = false;
                        vm.MessageBoxDescript = string.Empty;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                case ModalMsgBoxType.SaveAndCloseChat:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_OFFLINECHAT_DLG_CLOSE_AND_SAVE;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CLOSE;
                        vm.Button2CommandParameter = "Close";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                // Enter triggers the inner TrialNow command rather than the visible Close button.
                // Both trial types turn CloseUponClick off.
                case ModalMsgBoxType.TrialOwner:
                    {
                        vm.Button1Visibility = Visibility.Collapsed;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CLOSE;
                        vm.Button2CommandParameter = "TrialClose";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.InnerMsgVisibility = Visibility.Visible;
                        vm.ButtonInnerVisibility = Visibility.Visible;

                        vm.ButtonInnerDescription = solmetix.Properties.Resources.IDS_TRIAL_NOW;
                        vm.ButtonInnerCommandParameter = "TrialNow";

                        vm.AddKeyTrigger(Key.Return, "TrialNow");
                        vm.CloseUponClick = false;
                        break;
                    }
                case ModalMsgBoxType.TrialMember:
                    {
                        vm.Button1Visibility = Visibility.Visible;
                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_CLOSE;
                        vm.Button1CommandParameter = "TrialClose";


                        vm.Button2Visibility = Visibility.Collapsed;
                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.InnerMsgVisibility = Visibility.Visible;
                        vm.ButtonInnerVisibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "TrialClose");
                        vm.CloseUponClick = false;
                        break;
                    }
                // Text input with no length limit or empty-input rule set here; both OK and Enter
                // send SosArTextSend.
                case ModalMsgBoxType.SosArText:
                    {
                        vm.InputTextBoxVisibility = Visibility.Visible;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "SosArTextSend";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        vm.AddKeyTrigger(Key.Return, "SosArTextSend");
                        break;
                    }
                case ModalMsgBoxType.RdpFTWarningMsg:
                    {
                        vm.CheckBoxText = solmetix.Properties.Resources.IDS_MSG_BOX_RDP_FILE_TRANS_CHK;
                        vm.IsChecked = false;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "RdpFTWarningMsg";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Visibility = Visibility.Collapsed;
                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "RdpFTWarningMsg");
                        break;
                    }
                // Enter chooses OK, not the Disconnect button shown first.
                case ModalMsgBoxType.DisconnectOK:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_TOOLBAR_DISCONNECT;
                        vm.Button1CommandParameter = "DisconnectOtherSessions";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button2CommandParameter = "OK";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                case ModalMsgBoxType.SaveAndCloseCmpt:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_OFFLINECMPT_DLG_CLOSE_AND_SAVE;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CLOSE;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                case ModalMsgBoxType.SaveOrDiscard:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_SOS_INVITATION_SAVE;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_SOS_UNSAVE_COMMENT_BTN_DISCARD;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        break;
                    }
                case ModalMsgBoxType.DeleteOrCancel:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_SOS_INVITATION_DELETE;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        break;
                    }
                // The second button is labelled OK but sends Cancel, so declining the update
                // arrives as a cancel.
                case ModalMsgBoxType.UpdateNow:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_BTN_UPDATE_NOW;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;
                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
                // Only Button1's label and command and Button2's visibility are set here. Button1
                // and Button3 visibility keep whatever the new view model starts with.
                case ModalMsgBoxType.ClipboardSyncCancel:
                    {
                        vm.CheckBoxText = solmetix.Properties.Resources.IDS_MSGBOX_CLIPBOARDSYNC_ALERT_OPTION;
                        vm.IsChecked = false;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "HideClipboardSyncAlert";
                        vm.Button2Visibility = Visibility.Collapsed;
                        vm.AddKeyTrigger(Key.Return, "HideClipboardSyncAlert");
                        break;
                    }

                // Multi-line input of up to 512 characters, 89 units tall, top-aligned and
                // wrapping. It is the only type here that also maps Escape, to Cancel.
                case ModalMsgBoxType.YesNoWithTextInput:
                    {
                        vm.InputTextBoxVisibility = Visibility.Visible;
                        vm.InputTextLimitation = 512;
                        vm.InputBoxHeight = 89;
                        vm.InputTextWrapping = TextWrapping.Wrap;
                        vm.InputVerticalAlignment = VerticalAlignment.Top;
                        vm.InputBackgroundTips = solmetix.Properties.Resources.IDS_TOOLBAR_CHAT_HINT;

                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_YES;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_NO;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Visible;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        vm.AddKeyTrigger(Key.Escape, "Cancel");
                        break;
                    }
                default:
                    {
                        vm.Button1Description = solmetix.Properties.Resources.IDS_COMMON_OK;
                        vm.Button1CommandParameter = "OK";
                        vm.Button1Visibility = Visibility.Visible;

                        vm.Button2Description = solmetix.Properties.Resources.IDS_COMMON_CANCEL;
                        vm.Button2CommandParameter = "Cancel";
                        vm.Button2Visibility = Visibility.Collapsed;

                        vm.Button3Visibility = Visibility.Collapsed;

                        vm.AddKeyTrigger(Key.Return, "OK");
                        break;
                    }
            }
        }

        /// <summary>
        /// Registers vm as a layer of the given kind and queues its show. When vm has a positive
        /// DisplayDuration, it then waits for ShowingTaskCompletionSource and queues the removal;
        /// for untimed layers, the task completes right after queuing. Without a view model, the id
        /// is "anonymous": GetLayer only removes any old layer of that name, and the show step
        /// finds no border and logs.
        /// </summary>
        public async Task ShowNotification(NotificationType type, IFloatingLayerViewModel vm = null)
        {
            string id = "anonymous";

            if (vm != null)
            {
                id = vm.LayerName;
                // Created before anything is queued, so the await below has a task even if the
                // queued step has not run yet. A shared view model shown again gets a fresh source
                // here.
                vm.ShowingTaskCompletionSource = new TaskCompletionSource<string>();
            }

            _uiEventAsyncProcessor.Push(async () =>
            {
                switch (type)
                {
                    case NotificationType.FullPageWithSolidBackground:
                        {
                            // GetLayer creates or reuses the named border first. DeferShow then
                            // either queues the show step or parks it until ShowDeferralLayers.
                            GetLayer(id, vm, true);
                            await DeferShow(id, () => ShowFullPageNotification(NotificationMask.Transparent, id, vm));
                            break;
                        }
                    case NotificationType.FullPageWithTranslucentBackground:
                        {
                            GetLayer(id, vm, true);
                            await DeferShow(id, () => ShowFullPageNotification(NotificationMask.Translucent, id, vm));
                            break;
                        }
                    case NotificationType.FloatingPanel:
                        {
                            GetLayer(id, vm, true);
                            await DeferShow(id, () => ShowFloatingPanel(id, vm));
                            break;
                        }
                    // Popup dialogs skip deferral and manage their own layer. ShowPopupDialog's
                    // task is not awaited, so this queued step ends before the dialog closes.
                    case NotificationType.PopupDialog:
                        {
                            ShowPopupDialog(id, vm);
                            break;
                        }
                    case NotificationType.FullPageWithLowestTranslucentBackground:
                        {
                            GetLayer(id, vm, true);
                            await DeferShow(id, () => ShowFullPageNotification(NotificationMask.AlphaOne, id, vm));
                            break;
                        }


                    default:
                        {
                            break;
                        }
                }

                // Timed layers complete their source with "Close" after DisplayDuration
                // milliseconds. The timer starts when this step runs, even if the show itself was
                // deferred. Example: ShowNotificationMessage with 3000 closes the layer about
                // three seconds later, unless HideNotification completed the source first.
                if (vm != null && vm.DisplayDuration > 0)
                {
                    _ = Task.Run(async () =>
                    {
                        await Task.Delay(vm.DisplayDuration);
                        vm.ShowingTaskCompletionSource.TrySetResult("Close");
                    });
                }

            });

            // Waits for the timer or an explicit hide, then queues RemoveLayer. Both paths use
            // TrySetResult, so whichever comes first wins and the other is ignored.
            if (vm != null && vm.DisplayDuration > 0 && vm.ShowingTaskCompletionSource != null)
            {
                await vm.ShowingTaskCompletionSource.Task;

                if (vm.ShowingTaskCompletionSource.Task.IsCompleted)
                    _uiEventAsyncProcessor.Push(() => RemoveLayer(id));
            }
        }

        /// <summary>
        /// Hides layer id from a queued step. A timed layer gets its completion source finished. A
        /// popup with a PopupObj is left for ShowPopupDialog, which closes and removes it once its
        /// ClickTask ends. Every other case, including ids not in _layersDic, restores a hidden
        /// child and removes the layer directly.
        /// </summary>
        public void HideNotification(string id)
        {
            _uiEventAsyncProcessor.Push(async () =>
            {
                bool isDefaultLayer = true;
                if (_layersDic.TryGetValue(id, out IFloatingLayerViewModel vm))
                {
                    if (vm.DisplayDuration > 0 && vm.ShowingTaskCompletionSource != null)
                        vm.ShowingTaskCompletionSource.TrySetResult("Close");
                    else if (vm is InnerPopupViewModel ppvm)
                    {
                        ppvm.TerminateAwaitingSource("Close");
                        if (ppvm.PopupObj != null)
                        {
                            isDefaultLayer = false;
                        }
                    }
                }
                if (isDefaultLayer)
                {

                    // Undoes the collapse made when a Transparent full-page layer was shown.
                    // Scanning from the top, the first child whose name differs from id is made
                    // visible again.
                    if (MainGrid.Children.Count > 1)
                    {
                        for (int i = (MainGrid.Children.Count - 1); i >= 0; i--)
                        {
                            if (MainGrid.Children[i] is FrameworkElement st)
                            {
                                if (st.Name != id)
                                {
                                    st.Visibility = Visibility.Visible;
                                    break;
                                }
                            }
                        }
                    }

                    RemoveLayer(id);
                }
            });
        }

        /// <summary>
        /// Swaps the theme dictionary of every tracked layer whose border holds a
        /// BaseOverlayControl. Borders not in _layersDic, such as those from AddFloatingLayer, keep
        /// their theme. The loop runs under the layer lock, which AddLayer and RemoveLayer also
        /// take for their writes.
        /// </summary>
        public void SwitchThemeForNotifications(ThemeMode mode)
        {
            lock (_layersLockObj)
            {
                foreach (var key in _layersDic.Keys)
                {
                    if (MainGrid.FindName(key) is Border border)
                    {
                        if (border.Child is BaseOverlayControl control)
                        {
                            if (mode == ThemeMode.Dark)
                                control.ReplaceTheme("Resources/DarkTheme.xaml");
                            else
                                control.ReplaceTheme("Resources/DefaultTheme.xaml");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Hides each tracked layer whose name starts with prefix. The names are copied under the
        /// lock because the queued hides change _layersDic later. When nothing matches, it tries
        /// again every 100 ms until st.TimeMs exceeds retryMSec. A match ends the loop after that
        /// pass, even if further matching layers appear later.
        /// </summary>
        private async Task HideNotificationWithPrefix(string prefix, ulong retryMSec = 0)
        {
            var st = new PerformanceCounter();

            while (true)
            {
                List<string> names = null;
                lock (_layersLockObj)
                {
                    names = _layersDic.Keys.ToList();
                }

                bool found = false;
                foreach (var name in names)
                {
                    if (name.StartsWith(prefix))
                    {
                        HideNotification(name);
                        found = true;
                    }
                }

                if (found || st.TimeMs > retryMSec)
                    break;
                else
                    await Task.Delay(100);
            }
        }


        /// <summary>
        /// Tab, Escape and the arrow keys coming from an HwndHostEx are offered to the top popup
        /// through RedirectKey. These keys never reach base.OnKeyDown, whatever their source. When
        /// a key is redirected, Handled is set, which also keeps KeyDown handlers added with +=
        /// from seeing it.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs args)
        {
            switch (args.Key)
            {
                case Key.Tab:
                case Key.Escape:
                case Key.Left:
                case Key.Up:
                case Key.Right:
                case Key.Down:
                    {
                        if (args.OriginalSource is HwndHostEx)
                        {
                            if (RedirectKey(args.Key, true))
                            {
                                args.Handled = true;
                                return;
                            }
                        }
                        return;
                    }
                default:
                    break;
            }

            base.OnKeyDown(args);
        }

        /// <summary>
        /// Arrow key-ups are offered to the top popup from any source; Tab and Escape act on
        /// key-down only. Arrow key-ups that are not redirected still skip base.OnKeyUp.
        /// </summary>
        protected override void OnKeyUp(KeyEventArgs args)
        {
            switch (args.Key)
            {
                case Key.Left:
                case Key.Up:
                case Key.Right:
                case Key.Down:
                    {
                        if (RedirectKey(args.Key, false))
                        {
                            args.Handled = true;
                            return;
                        }
                        break;
                    }
                default:
                    base.OnKeyUp(args);
                    break;
            }
        }

        /// <summary>
        /// Looks for the popup view model in the top overlay, first in a PopupControl and then in a
        /// PopupControlEx, and hands it the key. Tab moves focus, Escape runs the Cancel command,
        /// and arrows go to the popup's own RedirectKey with down marking press or release. Returns
        /// false when there is no top border, no overlay content or no popup view model.
        /// </summary>
        private bool RedirectKey(Key key, bool down)
        {
            bool ret = false;

            var border = GetTopLayerComponent();
            if (border == null)
                return ret;

            var layer = border.Child as BaseOverlayControl;
            if (layer?.ContentComponent != null)
            {
                IInnerPopup ip = null;
                ip = common.Utilities.UIOperation.FindChild<PopupControl>(layer.ContentComponent, "")?.DataContext as IInnerPopup;
                if (ip == null)
                    ip = common.Utilities.UIOperation.FindChild<PopupControlEx>(layer.ContentComponent, "")?.DataContext as IInnerPopup;

                switch (key)
                {
                    case Key.Tab:
                        if (ip != null)
                        {
                            ip.OnFocusMove?.Invoke();
                            ret = true;
                        }
                        break;

                    case Key.Escape:
                        if (ip != null)
                        {
                            (ip as InnerPopupViewModel).CommandAction.Execute("Cancel");
                            ret = true;
                        }
                        break;

                    default:
                        {
                            if (ip != null)
                            {
                                if (ip.RedirectKey(key, down))
                                    ret = true;
                            }
                        }
                        break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Returns the topmost Border child of MainGrid, or null when the grid has at most one
        /// child. The do-while checks the last child first and stops before index 1. With 3
        /// children it looks only at index 2; with 2 children only at index 1. Index 0 is never
        /// returned.
        /// </summary>
        private Border GetTopLayerComponent()
        {
            Border ret = null;


            if (MainGrid.Children.Count > 1)
            {
                lock (_layersLockObj)
                {
                    int i = MainGrid.Children.Count - 1;
                    do
                    {
                        if (MainGrid.Children[i] is Border border)
                        {
                            ret = border;
                            break;
                        }
                        i--;
                    } while (i > 1);
                }
            }

            return ret;
        }

        /// <summary>
        /// Attaches a full-page overlay to the existing layer border and shows vm in it. If the
        /// border is gone, as when the layer was hidden before a deferred show ran, it logs and
        /// returns. Transparent uses a WinFormHostOverlay; Translucent and AlphaOne use an
        /// HWndHostOverlay, and AlphaOne also sets Transparency to 1.
        /// </summary>
        private void ShowFullPageNotification(NotificationMask mask, string layerName, IFloatingLayerViewModel vm = null)
        {
            Border FloatingBorder = null;

            FloatingBorder = MainGrid.FindName(layerName) as Border;
            if (FloatingBorder == null)
            {
                CLogger.LOG_DEBUG(ModuleName, "1.layer:{0} closed", layerName);
                return;
            }


            PopupControl popup = new PopupControl();
            BaseOverlayControl overlayControl = null;
            if (mask == NotificationMask.Transparent)
            {
                overlayControl = new WinFormHostOverlay();
            }
            else
            {
                overlayControl = new HWndHostOverlay();
                if (mask == NotificationMask.AlphaOne)
                    (overlayControl as HWndHostOverlay).Transparency = 1;
            }

            // PopupControl can not know our mouse down in client area;
            // add event to switch our floating layer.
            Border border = new Border();
            border.Background = new SolidColorBrush(Color.FromArgb(0, 0xff, 0, 0));
            border.Child = popup;
            overlayControl.Content = border;

            // The view model's size and placement settings go to the layer border, not to the
            // popup.
            if (vm != null)
                vm.ApplySettingTo(FloatingBorder);

            FloatingBorder.Child = overlayControl;

            // Two queued steps: first the popup gets its DataContext and is shown, then the border
            // is made visible. For Transparent, scanning down from the second-to-last child, the
            // first element other than this layer is collapsed; HideNotification makes it visible
            // again.
            _uiEventAsyncProcessor.Push(() =>
            {
                popup.DataContext = vm;
                overlayControl.Visibility = System.Windows.Visibility.Visible;
                popup.Show();
            }).Push(() =>
                {
                    FloatingBorder.Visibility = Visibility.Visible;
                    if (mask == NotificationMask.Transparent && MainGrid.Children.Count > 1)
                    {
                        for (int i = MainGrid.Children.Count - 2; i >= 0; i--)
                        {
                            if (MainGrid.Children[i] is FrameworkElement st && st != FloatingBorder)
                            {
                                st.Visibility = Visibility.Collapsed;
                                break;
                            }
                        }
                    }
                });
        }

        /// <summary>
        /// Shows vm in a centred PopupControlEx on its own layer. For an InnerPopupViewModel, it
        /// waits for ClickTask, then closes the popup, removes the layer and resets the source. Any
        /// other view model never has Show called: its popup is closed and its layer removed
        /// straight away.
        /// </summary>
        private async Task ShowPopupDialog(string layerName, IFloatingLayerViewModel vm = null)
        {
            Border FloatingBorder = GetLayer(layerName, vm);
            // GetLayer returns null only when vm is null, so this check turns a missing view model
            // into a log entry.
            if (FloatingBorder == null || vm == null)
            {
                CLogger.LOG_ERR(ModuleName, " Empty ViewModel - {0}", layerName);
                return;/* viewmodel shoud be returned */
            }

            if (vm != null)
                vm.ApplySettingTo(FloatingBorder);

            PopupControlEx popup = new PopupControlEx
            {
                AllowsTransparency = true,
                Placement = System.Windows.Controls.Primitives.PlacementMode.Center,
                DataContext = vm
            };

            BaseOverlayControl overlayControl = new HWndHostOverlay();

            // PopupControl can not know our mouse down in client area;
            // add event to switch our floating layer.
            Border border = new Border();
            border.Background = new SolidColorBrush(Color.FromArgb(0, 0, 0, 0));
            popup.PlacementTarget = border;
            border.Child = popup;
            overlayControl.Content = border;

            FloatingBorder.Child = overlayControl;
            
            if(vm is BubbleDialogViewModel)
                (overlayControl as HWndHostOverlay).IsBackgroundTransparent = true;

            if (vm is InnerPopupViewModel ivm)
            {
                // Setting PopupObj is what makes HideNotification leave this layer for the code
                // below to remove.
                ivm.PopupObj = popup;
                ivm.CreateAwaitingSource();
                popup.Show(ivm.ClickTask);
                await ivm.ClickTask.Task;
            }

            popup.Close();

            RemoveLayer(layerName);
            if (vm is InnerPopupViewModel iivm)
                iivm.TerminateAwaitingSource("");
        }

        /// <summary>
        /// Attaches a transparent HWndHostOverlay to the existing layer border; if the border is
        /// gone, it logs and returns. Settings, content and DataContext are applied in one queued
        /// step. The overlay is made visible and shown in a further step pushed from inside that
        /// one.
        /// </summary>
        private void ShowFloatingPanel(string layerName, IFloatingLayerViewModel vm = null)
        {
            IFloatingLayerViewModel layerVM = vm;

            Border FloatingBorder = MainGrid.FindName(layerName) as Border;
            if (FloatingBorder == null)
            {
                CLogger.LOG_DEBUG(ModuleName, "2.layer:{0} closed", layerName);
                return;
            }


            PopupControl popup = new PopupControl();
            HWndHostOverlay overlayControl = new HWndHostOverlay();
            overlayControl.IsBackgroundTransparent = true;

            // PopupControl can not know our mouse down in client area;
            // add event to switch our floating layer.
            Border border = new Border();
            border.Background = new SolidColorBrush(Color.FromArgb(0, 0xff, 0, 0));
            border.Child = popup;
            overlayControl.Content = border;

            _uiEventAsyncProcessor.Push(() =>
            {
                if (layerVM != null)
                    layerVM.ApplySettingTo(FloatingBorder);

                FloatingBorder.Child = overlayControl;

                popup.DataContext = layerVM;

                _uiEventAsyncProcessor.Push(() =>
                {
                    overlayControl.Visibility = System.Windows.Visibility.Visible;
                    popup.Show();
                });
            });
        }

        /// <summary>
        /// Names, adds and registers the border. RegisterName throws when the name is already
        /// registered, which is why GetLayer removes a same-named layer first. Only layers with a
        /// view model enter _layersDic, and TryAdd keeps an existing entry for that name.
        /// </summary>
        private void AddLayer(string layerName, Border border, IFloatingLayerViewModel vm)
        {
            border.Name = layerName;
            MainGrid.Children.Add(border);
            MainGrid.RegisterName(layerName, border);

            if (vm != null)
            {
                lock (_layersLockObj)
                {
                    _layersDic.TryAdd(layerName, vm);
                }
            }
        }


        /// <summary>
        /// Collapses, detaches and unregisters the named border at once. Closing the overlay's
        /// popup and disposing the overlay are queued for later. The dictionary entry and any
        /// parked deferred show are dropped only when the name is in _layersDic. For a name with
        /// nothing left, it does nothing.
        /// </summary>
        private void RemoveLayer(string layerName)
        {
            if (MainGrid.FindName(layerName) is Border border)
            {
                border.Visibility = System.Windows.Visibility.Collapsed;

                MainGrid.Children.Remove(border);
                MainGrid.UnregisterName(layerName);

                if (border.Child is UIElement uie)
                {
                    if (uie is BaseOverlayControl oc)
                    {
                        _uiEventAsyncProcessor.Push(async () =>
                         {
                             oc.Visibility = Visibility.Collapsed;

                             if (oc.PopupCtrl != null)
                                 oc.PopupCtrl.Close();
                             oc.Dispose();
                         });
                    }
                }
            }

            if (_layersDic.ContainsKey(layerName))
            {
                lock (_layersLockObj)
                {
                    _layersDic.TryRemove(layerName, out _);
                }
                lock (_lockDefer)
                {
                    _deferActions.TryRemove(layerName, out _);
                }
            }
        }

        /// <summary>
        /// Returns the border for layerName, adding a fresh one when needed. A view model with
        /// ReuseExistingLayer keeps an existing border of that name; otherwise the old layer is
        /// removed first. With vm null, the old layer is removed and null is returned. visible
        /// false would add the new border collapsed; the callers here all pass true.
        /// </summary>
        private Border GetLayer(string layerName, IFloatingLayerViewModel vm, bool visible = true)
        {
            Border FloatingBorder = null;

            if (vm != null && vm.ReuseExistingLayer)
                FloatingBorder = MainGrid.FindName(layerName) as Border;
            else
                RemoveLayer(layerName);


            if (vm == null)
                return FloatingBorder;

            if (FloatingBorder == null)
            {
                FloatingBorder = new Border();
                if (!visible)
                    FloatingBorder.Visibility = System.Windows.Visibility.Collapsed;
                AddLayer(layerName, FloatingBorder, vm);
            }

            return FloatingBorder;
        }

        /// <summary>
        /// Plain lookup in _layersDic: true with the view model when the name is present, false
        /// with null when it is absent.
        /// </summary>
        private bool GetLayerByName(string layerName, out IFloatingLayerViewModel vm)
        {
            bool ret = false;
            vm = null;
            if (_layersDic.ContainsKey(layerName))
            {
                vm = _layersDic[layerName];
                ret = true;
            }
            return ret;
        }

        /// <summary>
        /// Always returns one default CustomPopupPlacement, which puts the popup at offset (0,0)
        /// with no preferred axis.
        /// </summary>
        public CustomPopupPlacement[] PopupPlacementCallback(Size popupSize, Size targetSize, Point offset)
        {
            return new CustomPopupPlacement[]
            {
                new CustomPopupPlacement()
            };
        }

        /// <summary>
        /// View model of the small button that slides down to leave full screen. It is built once
        /// and reused with ReuseExistingLayer, so the same border is kept across shows.
        /// </summary>
        private OneButtonPanelViewModel ButtonForEscapingFromFullScreenViewModel { get; set; }
        public const string STR_NAME_BUTTON_FOR_ESCAPING_FROM_FULL_SCREEN = "ButtonForEscapingFromFullScreen";
        /// <summary>
        /// Milliseconds the escape button stays out per show. AddFloatingLayer also waits this long
        /// before creating its border.
        /// </summary>
        public const int TIME_CANCEL_FULL_SCREEN_BUTTON_STILL = 4000;
        private double _topHigh;                                        // 縮起來看不見的高度
        private double _topLow;                                         // 展開後看得見的高度
        /// <summary>
        /// True from fly-in until fly-out. A show while it is true only extends the time.
        /// </summary>
        private bool _isShowingFullScreenClosingButton = false;
        private readonly object _lockFullScreenClosingButton = new object();
        /// <summary>
        /// Remaining milliseconds before the button flies out. Each show adds 4000 and the
        /// countdown takes away 1000 per second.
        /// </summary>
        private int _timeButtonFlyingOut = 0;
        /// <summary>
        /// Shows the escape button for uiKey by queuing four steps: create the floating layer if no
        /// border has its name; wait for the border and park it above the top edge; add time and
        /// slide it in unless it is already showing; count down and hide. Example: one call sets
        /// the counter to 4000, four one-second steps bring it to 0, then
        /// HideButtonForEscapingFromFullScreen slides it out. A null handler does nothing.
        /// </summary>
        public void ShowButtonForEscapingFromFullScreen(string uiKey, MessageBoxClickDelegate clickHandler)
        {
            if (clickHandler == null)
                return;
            if (ButtonForEscapingFromFullScreenViewModel == null)
                InitButtonForEscapingFromFullScreen();
            ButtonForEscapingFromFullScreenViewModel.TabUIKey = uiKey;
            ButtonForEscapingFromFullScreenViewModel.MessageBoxClick = clickHandler;

            _uiEventAsyncProcessor.Push(() =>
            {
                if (MainGrid.FindName(FloatingLayer.ButtonForEscapingFromFullScreen.ToString()) is Border)
                    return;
                ShowFloatingLayer(ButtonForEscapingFromFullScreenViewModel);
            });

            _uiEventAsyncProcessor.Push(async () =>
            {
                int elapsedTime = 0;
                Border floatingBorder = null;
                // Looks at 0, 1000 and so on up to 5000 ms elapsed, six looks in all. If the
                // border never appears, the margin is not set.
                do
                {
                    floatingBorder = MainGrid.FindName(FloatingLayer.ButtonForEscapingFromFullScreen.ToString()) as Border;
                    if (floatingBorder != null)
                        break;

                    await Task.Delay(1000);
                    elapsedTime += 1000;
                } while (elapsedTime <= 5000);

                if (floatingBorder != null)
                    floatingBorder.Margin = new Thickness(0, _topHigh, 0, 0);
            });

            /// 放大至可見
            _uiEventAsyncProcessor.Push(() =>
            {
                lock (_lockFullScreenClosingButton)
                    _timeButtonFlyingOut += TIME_CANCEL_FULL_SCREEN_BUTTON_STILL;/* 如果正在顯示, 則延後其關閉時間. */
                if (_isShowingFullScreenClosingButton)
                    return;
                _isShowingFullScreenClosingButton = true;
                var floatingBorder = MainGrid.FindName(FloatingLayer.ButtonForEscapingFromFullScreen.ToString()) as Border;
                if (floatingBorder != null)
                {
                    // Slides the border's top margin from _topHigh to _topLow over the 300 ms set
                    // in InitButtonForEscapingFromFullScreen. The shared animation object is
                    // re-targeted on each show.
                    var story = new Storyboard();
                    _flyInAnimation.From = new Thickness(0, _topHigh, 0, 0);
                    _flyInAnimation.To = new Thickness(0, _topLow, 0, 0);
                    Storyboard.SetTarget(_flyInAnimation, floatingBorder);
                    Storyboard.SetTargetProperty(_flyInAnimation, new PropertyPath(MarginProperty));
                    story.Children.Add(_flyInAnimation);
                    story.Begin();
                }
            });

            _uiEventAsyncProcessor.Push(async () =>
            {
                do
                {
                    await Task.Delay(1000);
                    lock (_lockFullScreenClosingButton)
                        _timeButtonFlyingOut -= 1000;
                } while (_timeButtonFlyingOut > 0);
                HideButtonForEscapingFromFullScreen();
            });
        }

        private ThicknessAnimation _flyInAnimation = new ThicknessAnimation();
        private ThicknessAnimation _flyOutAnimation = new ThicknessAnimation();
        /// <summary>
        /// Slides the escape button out. While time remains, it only zeroes the counter and
        /// returns, and the countdown loop calls it again on its next tick. Example: called with
        /// 3000 left, the counter becomes 0 and the next tick makes it -1000. The loop then ends,
        /// and the second call finds no time left and animates.
        /// </summary>
        public void HideButtonForEscapingFromFullScreen()
        {
            if (_timeButtonFlyingOut > 0)
            {
                lock (_lockFullScreenClosingButton)
                    _timeButtonFlyingOut = 0;
                return;
            }

            _uiEventAsyncProcessor.Push(() =>
            {
                // Does nothing when the button is not showing, so repeated hides have no effect.
                if (!_isShowingFullScreenClosingButton)
                    return;
                _isShowingFullScreenClosingButton = false;
                var floatingBorder = MainGrid.FindName(FloatingLayer.ButtonForEscapingFromFullScreen.ToString()) as Border;
                if (floatingBorder != null)
                {
                    var story = new Storyboard();
                    _flyOutAnimation.From = new Thickness(0, _topLow, 0, 0);
                    _flyOutAnimation.To = new Thickness(0, _topHigh, 0, 0);
                    Storyboard.SetTarget(_flyOutAnimation, floatingBorder);
                    Storyboard.SetTargetProperty(_flyOutAnimation, new PropertyPath(MarginProperty));
                    story.Children.Add(_flyOutAnimation);
                    story.Begin();
                }
            });
        }

        /// <summary>
        /// Sets the escape button's resting positions, its view model, and the 300 ms slide
        /// animations capped at 30 frames per second. The icon comes from application resources; a
        /// resource that is not a DrawingImage leaves the icon unset.
        /// </summary>
        private void InitButtonForEscapingFromFullScreen()
        {
            _topHigh = -65;
            _topLow = 68;

            ButtonForEscapingFromFullScreenViewModel = new OneButtonPanelViewModel();
            ButtonForEscapingFromFullScreenViewModel.LayerName = FloatingLayer.ButtonForEscapingFromFullScreen.ToString();
            ButtonForEscapingFromFullScreenViewModel.CloseUponClick = false;
            ButtonForEscapingFromFullScreenViewModel.PopupWidth = 48;
            ButtonForEscapingFromFullScreenViewModel.PopupHeight = 48;
            ButtonForEscapingFromFullScreenViewModel.ReuseExistingLayer = true;
            ButtonForEscapingFromFullScreenViewModel.ClickActionCommand = "RSCancelFullScreen";
            ButtonForEscapingFromFullScreenViewModel.IsPanelBackgroundTransparent = true;
            ButtonForEscapingFromFullScreenViewModel.IsHoverTransparent = true;
            ButtonForEscapingFromFullScreenViewModel.IsPressTransparent = true;
            {
                var img = Application.Current.FindResource("button_full_screen_close") as DrawingImage;
                if (img != null)
                    ButtonForEscapingFromFullScreenViewModel.Icon = img;
            }

            _flyInAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(300));
            Timeline.SetDesiredFrameRate(_flyInAnimation, 30);
            _flyOutAnimation.Duration = new Duration(TimeSpan.FromMilliseconds(300));
            Timeline.SetDesiredFrameRate(_flyOutAnimation, 30);
        }

        private void ClipboardMonitor_OnClipboardChange(common.ClipboardHelper.eClipboardFormat format, object data)
        {
        }

        /// <summary>
        /// Queues action now, or parks it under layerName when the tab bound to ContentGrid is not
        /// selected; the selection check runs on the UI thread. A DataContext that is not an
        /// ITabBase never defers. A parked action runs when ShowDeferralLayers is called.
        /// </summary>
        public async Task DeferShow(string layerName, Action action)
        {
            bool defer = false;
            await AsyncHelper.RunInUIThread(()=> 
            {
                if (this.ContentGrid.DataContext is ITabBase iTab)
                {
                    if (!iTab.IsSelected)
                        defer = true;
                }
            });
            
            if (defer)
                SetDeferAction(action, layerName);
            else
                _uiEventAsyncProcessor.Push(action);
        }

        private readonly object _lockDefer = new object();
        /// <summary>
        /// Parked show steps keyed by layer name. A later show for the same name replaces the
        /// earlier one, and RemoveLayer drops the entry when its layer is removed.
        /// </summary>
        private ConcurrentDictionary<string, Action> _deferActions = new ConcurrentDictionary<string, Action>();
        /// <summary>
        /// A null action clears an existing entry. For a name with no entry, null is stored and
        /// later skipped with a log by RunDeferAction.
        /// </summary>
        private void SetDeferAction(Action action, string layerName)
        {
            lock (_lockDefer)
            {
                if (_deferActions.ContainsKey(layerName))
                {
                    if (action == null)
                    {
                        _deferActions.TryRemove(layerName, out _);
                        return;
                    }
                    else
                        _deferActions[layerName] = action;
                }
                else
                    _deferActions.TryAdd(layerName, action);
            }
        }
        /// <summary>
        /// Queues one step that walks MainGrid's children from bottom to top and runs the parked
        /// action of each Border, looked up by its name, so stacked layers show in stacking order.
        /// Each action is removed as it runs, and a Border without one is logged.
        /// </summary>
        private bool RunDeferAction()
        {
            bool ret = false;
            lock (_lockDefer)
            {
                _uiEventAsyncProcessor.Push(() =>
                {
                    foreach (var child in this.MainGrid.Children)
                    {
                        if (child is Border frame)
                        {
                            if (_deferActions.TryRemove(frame.Name, out var action) && action != null)
                                action();
                            else
                            { CLogger.LOG_ERR(ModuleName, "Layer:{0}, no action found", frame.Name); }
                        }
                    }
                });
            }
            return ret;
        }
    }
}
