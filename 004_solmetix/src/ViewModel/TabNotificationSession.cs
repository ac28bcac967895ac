using solmetix.Components;
using common.Utilities;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Imaging;
using solmetix.Notifications;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    public class TabNotificationSession : TabCommonSession, IStandAloneWndModel
    {
        // use for StandAlone case, see mainwindow.xaml.cs->MainWindow_StandAlone
        public Boolean StandAloneWindow { get; set; } = false;
        // use for StandAlone case, see mainwindow.xaml.cs->MainWindow_StandAlone
        public Window ParentWindow { get; set; } = null;

        private Visibility _warningbarVisibility = Visibility.Collapsed;
        private String _warningMessage = String.Empty;

        public InboxViewModel InboxDataModel { get; set; } = null;
        public BannerViewModel BannerDataModel { get; set; } = null;
        public solmetix.Notifications.NotificationMessage PopMessageDataModel { get; set; } = null;

        public Action OnRefreshBanner { get; set; } = null;
        public Action OnRefreshPopMessage { get; set; } = null;

        protected void InitBanner()
        {
            if (BannerDataModel is null) {
                BannerDataModel = new BannerViewModel();
                // The banner shares the tab's command handler instead of having its own.
                BannerDataModel.CommandAction = CommandAction; // reuse the same commandAction from TabViewModel (see TabCommonSession.CommandAction)
            }
        }

        // notification bar infomation.
        public void ResetNotifications()
        {
            ResetInboxItems();
            // Inbox and banner may each be absent; reset skips whichever has not been created.
            BannerDataModel?.ResetMessages(); // banner, notification bar.
            // The refresh callback runs on the UI thread because it touches banner controls.
            AsyncHelper.RunInUIThread(() =>
            {
                OnRefreshBanner?.Invoke();
            });
        }

        public Visibility WarningbarVisibility
        {
            get { return _warningbarVisibility; }
            set { SetProperty(ref _warningbarVisibility, value); }
        }

        public string WarningMessage
        {
            get {  return _warningMessage; }
            set { SetProperty(ref _warningMessage, value); }
        }

        // Options Management Inbox
        private BitmapImage _inboxIcon;
        public BitmapImage InboxIcon {
            get { return _inboxIcon; }
            set { SetProperty(ref _inboxIcon, value); }
        }

        #region inbox notification
        public virtual void InitInboxDialog()
        {
            if (InboxDataModel is null) {
                InboxDataModel = new InboxViewModel();
            }
            // init default setting.
            InboxDataModel.LayerHorizontalAlignment = HorizontalAlignment.Center;
            InboxDataModel.LayerVerticalAlignment = VerticalAlignment.Top;
            InboxDataModel.ContentMargin = new Thickness(0, 40, 0, 0);
        }
        public async Task ShowInbox()
        {
            if (InboxDataModel != null) {
                // The dialog only appears when the parent window can show notifications; otherwise
                // the call completes and shows nothing.
                if (ParentWindow is INotification notification)
                    await notification.ShowNotification(NotificationType.PopupDialog, InboxDataModel);
            }
        }

        public void AddInboxItem(string title, string msg, DateTime since, string linkText, NotificationLinkStyle linkStyle, string linkUrl, string imageUrl, bool isRead)
        {
            // Messages added before InitInboxDialog has created the inbox are dropped.
            if (InboxDataModel!= null) {
                InboxDataModel.AddMessage(title, msg, since, linkText, linkStyle, linkUrl, imageUrl, isRead);
            }
        }

        public void ResetInboxItems()
        {
            if (InboxDataModel != null) {
                InboxDataModel.ResetMessages();
            }
        }

        /// <summary>
        /// The base version only writes to the console; subclasses are expected to supply the real
        /// UI update.
        /// </summary>
        public virtual void UpdateShowInboxUI(bool show)
        {
            Console.WriteLine("you need to overwrite this funciton!!!!");
        }

        public virtual void UpdateInboxStatus(bool unread)
        {
            Console.WriteLine("you need to overwrite SetInboxUnread!!!!");
        }
        #endregion
    }
}
