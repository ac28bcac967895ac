/*
 * Represents one banner notification for display: title, text, image, link and link style. An item
 * is built either from a notification message or by copying another banner item, and it holds a
 * nested SubPages collection of further banner items. It names its log module for ILogSource.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using System.Collections.ObjectModel;
using solmetix.Common;
using solmetix.Log;
using solmetix.Notifications;

namespace solmetix.ViewModel
{
    public class BannerItemViewModel : ObservableObject, ILogSource
    {
        public ObservableCollection<BannerItemViewModel> SubPages { get; set; } = new ObservableCollection<BannerItemViewModel>();

        public BannerItemViewModel() : base()
        {
            // -1 marks an item that was not built from a notification.
            ID = -1;
        }

        public BannerItemViewModel(NotificationMessageBase ntf) : base()
        {
            ID = ntf.Id;
            Title = ntf.Title;
            Message = ntf.Text;
            ImageUrl = ntf.ImageUrl;
            LinkText = ntf.LinkText;
            // A null link style falls back to the enum's default value.
            LinkStyle = ntf.LinkStyle ?? default;
            LinkUrl = ntf.LinkUrl;
        }

        /// <summary>
        /// deep copy
        /// </summary>
        public BannerItemViewModel(BannerItemViewModel vm) : base()
        {
            // Only the scalar fields are copied; the copy starts with its own empty SubPages and a
            // null CommandAction.
            ID = vm.ID;
            Title = vm.Title;
            Message = vm.Message;
            ImageUrl = vm.ImageUrl;
            LinkText = vm.LinkText;
            LinkStyle = vm.LinkStyle;
            LinkUrl = vm.LinkUrl;
        }

        public RelayCommand<string> CommandAction { get; set; }
        public string Title { get; set; }
        public string Message { get; set; }
        public string ImageUrl { get; set; }
        public string LinkText { get; set; }
        public NotificationLinkStyle LinkStyle { get; set; }
        /// <summary>
        /// Recomputed on each read, so it follows LinkStyle; none of these auto-properties raise
        /// change notification when set.
        /// </summary>
        public bool IsButton => LinkStyle == NotificationLinkStyle.Button;
        public string LinkUrl { get; set; }
        public int ID { get; set; }


        #region ILogSource
        /// <summary>
        /// Return the module name for the log
        /// </summary>
        public string ModuleName => @"BannerViewModel";
        #endregion
    }
}
