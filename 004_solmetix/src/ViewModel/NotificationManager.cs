using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using solmetix.Log;
using solmetix.Notifications;
using solmetix.Utilities;

namespace solmetix.Notifications
{
    /// <summary>
    /// One message of the backend's notification list (inbox, banner, pop-up).
    /// </summary>
    public class NotificationMessageBase : JsonInfoExt
    {
        public NotificationMessageBase(JsonNode node) : base(node) { }

        public ulong KeyId => GetUInt64Value(_jsonNode?["key_id"]);
        public int Id => (int)GetInt64Value(_jsonNode?["id"]);
        public string Text => GetStringValue(_jsonNode?["text"], "");
        public string ImageUrl => GetStringValue(_jsonNode?["image_url"], "");
        public string LinkText => GetStringValue(_jsonNode?["link_text"], "");
        public string LinkUrl => GetStringValue(_jsonNode?["link_url"], "");
        public NotificationLinkStyle? LinkStyle => _jsonNode?["link_style"] == null ? (NotificationLinkStyle?)null : (NotificationLinkStyle)GetInt64Value(_jsonNode["link_style"]);
        public NotificationCategory Category => (NotificationCategory)GetInt64Value(_jsonNode?["category"]);
        /// <summary>
        /// When the message was sent, in local time ("since": seconds since 1970, UTC).
        /// </summary>
        public DateTime SinceLocal => DateTimeOffset.FromUnixTimeSeconds(GetInt64Value(_jsonNode?["since"])).LocalDateTime;
        public NotificationKind Kind => (NotificationKind)GetInt64Value(_jsonNode?["kind"]);
        public NotificationPlacement Placement => (NotificationPlacement)GetInt64Value(_jsonNode?["placement"]);
        public string Title => GetStringValue(_jsonNode?["title"], "");
        public string Content => GetStringValue(_jsonNode?["content"], "");
        public NotificationReadFlag Read { get; set; } = NotificationReadFlag.Unread;
    }

    public class NotificationMessage : NotificationMessageBase
    {
        public NotificationMessage(JsonNode node) : base(node) { }

        /// <summary>
        /// The size the ad window shows the message in ("width"/"height" of the message, in pixels);
        /// 580 x 580 (the window's minimum) when the message gives none.
        /// </summary>
        public System.Drawing.Size GetDisplaySize()
        {
            var w = (int)GetInt64Value(_jsonNode?["width"], 0);
            var h = (int)GetInt64Value(_jsonNode?["height"], 0);
            return new System.Drawing.Size(w > 0 ? w : 580, h > 0 ? h : 580);
        }
    }
}

namespace solmetix.ViewModel
{
    using solmetix.Notifications;

    /// <summary>
    /// Keeps the notifications the backend sends (DoGetNotification) and hands them out by kind and
    /// placement; banners and pop-ups have a cool-down time between two showings.
    /// </summary>
    public class NotificationManager : ILogSource
    {
        public string ModuleName => "NtfManager";

        private readonly List<NotificationMessageBase> _messages = new List<NotificationMessageBase>();
        private readonly Dictionary<NotificationKind, DateTime> _coolDown = new Dictionary<NotificationKind, DateTime>();

        public string MessageVersion { get; private set; } = "0";
        public string Account { get; private set; } = string.Empty;
        public IntPtr HWND { get; private set; } = IntPtr.Zero;

        public Task InitManager(string account, IntPtr hwnd)
        {
            Account = account;
            HWND = hwnd;
            return Task.CompletedTask;
        }

        /// <summary>
        /// Takes the backend's reply: {"version": n, "messages": [...]}.
        /// </summary>
        public void UpdateBENotifications(string json)
        {
            var info = new JsonInfoExt(json);
            if (!info.IsDataValid)
            {
                CLogger.LOG_ERR(ModuleName, "invalid notification data");
                return;
            }
            JsonNode root = info.GetRoot();
            lock (_messages)
            {
                MessageVersion = root["version"]?.ToString() ?? MessageVersion;
                _messages.Clear();
                foreach (JsonNode n in (root["messages"] as JsonArray) ?? new JsonArray())
                    _messages.Add(new NotificationMessage(n));
            }
        }

        /// <summary>
        /// The messages of a kind and placement (Undefined: any), unread ones only if asked.
        /// </summary>
        public List<NotificationMessage> GetNotification(NotificationKind kind, NotificationPlacement placement, bool unreadOnly = false)
        {
            lock (_messages)
            {
                return _messages.OfType<NotificationMessage>().Where(m => (kind == NotificationKind.Undefined || m.Kind == kind) &&
                                            (placement == NotificationPlacement.Undefined || m.Placement == placement) &&
                                            (!unreadOnly || m.Read == NotificationReadFlag.Unread)).ToList();
            }
        }

        public bool IsCoolTimeKind(NotificationKind kind)
        {
            return _coolDown.TryGetValue(kind, out DateTime until) && DateTime.Now < until;
        }

        public void SetCoolDownTime(NotificationKind kind)
        {
            _coolDown[kind] = DateTime.Now.AddHours(1);
        }

        /// <summary>
        /// Marks a message (key 0: all) read, or, when clicked, marked as read by the user.
        /// </summary>
        public void OnUpdateMessageReadState(ulong keyId, int filter, NotificationPlacement placement, bool clicked = false)
        {
            lock (_messages)
            {
                foreach (var m in _messages.Where(m => keyId == 0 || m.KeyId == keyId))
                    m.Read = clicked ? NotificationReadFlag.MarkAsRead : NotificationReadFlag.Read;
            }
        }
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// The banner of the computer list: its messages shown one page at a time.
    /// </summary>
    public class BannerViewModel : CommunityToolkit.Mvvm.ComponentModel.ObservableObject
    {
        public System.Collections.ObjectModel.ObservableCollection<BannerItemViewModel> SubPages { get; } =
            new System.Collections.ObjectModel.ObservableCollection<BannerItemViewModel>();

        public CommunityToolkit.Mvvm.Input.RelayCommand<string> CommandAction { get; set; }

        private int _pageNo = 0;
        /// <summary>
        /// The page shown, from 1; 0 while there is none.
        /// </summary>
        public int PageNo
        {
            get => _pageNo;
            private set
            {
                SetProperty(ref _pageNo, value);
                OnPropertyChanged(nameof(CurrentPage));
            }
        }

        public BannerItemViewModel CurrentPage => PageNo > 0 && PageNo <= SubPages.Count ? SubPages[PageNo - 1] : null;

        public ulong BannerID => (ulong)(CurrentPage?.ID ?? 0);

        /// <summary>
        /// The command of the current page's link ("OpenUrl``url").
        /// </summary>
        public string BannerLinkCommand => $"OpenUrl``{CurrentPage?.LinkUrl}";

        public void ResetMessages()
        {
            SubPages.Clear();
            PageNo = 0;
        }

        public void AddMessage(NotificationMessageBase ntf)
        {
            SubPages.Add(new BannerItemViewModel(ntf) { CommandAction = CommandAction });
            if (PageNo == 0)
                PageNo = 1;
        }

        /// <summary>
        /// Shows the next (or previous) page, round; the new page number, 0 without pages.
        /// </summary>
        public int AdvancePage(bool forward)
        {
            if (SubPages.Count == 0)
                return 0;
            int n = PageNo + (forward ? 1 : -1);
            PageNo = n > SubPages.Count ? 1 : (n < 1 ? SubPages.Count : n);
            return PageNo;
        }
    }
}
