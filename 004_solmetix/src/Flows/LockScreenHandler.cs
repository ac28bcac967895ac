using System.Collections.Concurrent;
using System.Windows;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Flows
{
    /// <summary>
    /// The home process's own windows by key. The task tray is a hidden, non-modal window made once
    /// the user is logged on; it stands until it is closed, when the home page closes.
    /// </summary>
    public static class LockScreenHandler
    {
        public const string KEY_TASK_TRAY = "TaskTray";

        public static ConcurrentDictionary<string, Window> AppWindows { get; } = new ConcurrentDictionary<string, Window>();

        public static void CreateTaskTrayWindow()
        {
            AsyncHelper.RunInUIThread(() =>
            {
                if (AppWindows.ContainsKey(KEY_TASK_TRAY))
                    return;
                var window = new Window
                {
                    ShowInTaskbar = false,
                    ShowActivated = false,
                    WindowStyle = WindowStyle.None,
                    Width = 0,
                    Height = 0,
                };
                window.Closed += (s, e) => AppWindows.TryRemove(KEY_TASK_TRAY, out _);
                AppWindows[KEY_TASK_TRAY] = window;
                CLogger.LOG_INFO("LockScreenHandler", "task tray created");
            });
        }
    }

    /// <summary>
    /// The bridge to the SOS client's helper (Medivh), which is activated once a login has the SOS
    /// session and the account. The helper is not in the tree: there is no instance, as on a
    /// machine without it.
    /// </summary>
    public class MedivhBridge
    {
        public static MedivhBridge Instance { get; } = null;

        public bool Activated { get; private set; }

        public System.Threading.Tasks.Task<bool> SendReqMedivhActiveSync(string sosSessionId, string accountId)
        {
            return System.Threading.Tasks.Task.FromResult(Activated);
        }
    }
}
