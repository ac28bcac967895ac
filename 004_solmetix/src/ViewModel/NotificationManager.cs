using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Notifications
{
    /// <summary>
    /// One message of the backend's notification list (inbox, banner, pop-up).
    /// </summary>
    public class NotificationMessageBase : JsonInfoExt
    {
        public NotificationMessageBase(JsonNode node) : base(node) { }

        public int KeyId => (int)GetInt64Value(_jsonNode?["key_id"]);
        public NotificationKind Kind => (NotificationKind)GetInt64Value(_jsonNode?["kind"]);
        public NotificationPlacement Placement => (NotificationPlacement)GetInt64Value(_jsonNode?["placement"]);
        public string Title => GetStringValue(_jsonNode?["title"], "");
        public string Content => GetStringValue(_jsonNode?["content"], "");
        public bool IsRead { get; set; }
    }

    public class NotificationMessage : NotificationMessageBase
    {
        public NotificationMessage(JsonNode node) : base(node) { }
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

        public int MessageVersion { get; private set; } = 0;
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
                MessageVersion = (int)info.GetInt64Value(root["version"], MessageVersion);
                _messages.Clear();
                foreach (JsonNode n in (root["messages"] as JsonArray) ?? new JsonArray())
                    _messages.Add(new NotificationMessage(n));
            }
        }

        public List<NotificationMessageBase> GetNotification(NotificationKind kind, NotificationPlacement placement)
        {
            lock (_messages)
            {
                return _messages.Where(m => (kind == NotificationKind.Undefined || m.Kind == kind) &&
                                            (placement == NotificationPlacement.Undefined || m.Placement == placement)).ToList();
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

        public void OnUpdateMessageReadState(int keyId, int filter, NotificationPlacement placement)
        {
            lock (_messages)
            {
                foreach (var m in _messages.Where(m => keyId == 0 || m.KeyId == keyId))
                    m.IsRead = true;
            }
        }
    }
}

namespace solmetix.ViewModel
{
    /// <summary>
    /// The banners shown on the notification tab.
    /// </summary>
    public class BannerViewModel : CommunityToolkit.Mvvm.ComponentModel.ObservableObject
    {
        public System.Collections.ObjectModel.ObservableCollection<BannerItemViewModel> Items { get; } =
            new System.Collections.ObjectModel.ObservableCollection<BannerItemViewModel>();
    }
}
