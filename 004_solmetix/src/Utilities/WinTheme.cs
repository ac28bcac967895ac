/*
 * Reports whether Windows apps use the light or dark theme, and raises AppsThemeChanged when that
 * setting flips. StartWatching records the current theme and subscribes to
 * SystemEvents.UserPreferenceChanged. On each General-category change the theme is read again and
 * compared with the recorded one, and the event fires only on a difference. StopWatching
 * unsubscribes, and _isWatching makes repeated start or stop calls do nothing.
 */
using Microsoft.Win32;
using System;
using System.Text.Json;

namespace solmetix.Utilities
{
    public class WinTheme
    {
        #region Windows Theme Detector
        public enum WindowsTheme
        {
            Light,
            Dark
        }

        public static class WindowsThemeDetector
        {
            /// <summary>
            /// The last theme seen, compared against on each change so the event fires only on a
            /// real switch.
            /// </summary>
            private static WindowsTheme _lastAppsTheme;
            private static bool _isWatching;

            /// <summary>
            /// 現在の Windows のアプリケーションテーマを取得します。
            /// </summary>
            public static WindowsTheme GetAppsTheme()
            {
                // Light is returned only when the helper reports light; any other answer counts as
                // dark.
                if (!SystemHelper.IsAppsUseLightTheme())
                    return WindowsTheme.Dark;
                return WindowsTheme.Light;
            }

            /// <summary>
            /// Windows テーマ変更イベントを購読します。
            /// 一度呼べば常時監視状態になる。
            /// </summary>
            public static event EventHandler<WindowsTheme>? AppsThemeChanged;

            /// <summary>
            /// Windows のテーマ変更監視を開始します。
            /// </summary>
            public static void StartWatching()
            {
                if (_isWatching) return;

                // The baseline is recorded before subscribing, so the first preference change is
                // compared against the theme in effect at start.
                _lastAppsTheme = GetAppsTheme();
                SystemEvents.UserPreferenceChanged += OnUserPreferenceChanged;
                _isWatching = true;
            }

            /// <summary>
            /// Windows のテーマ変更監視を終了します。
            /// </summary>
            public static void StopWatching()
            {
                if (!_isWatching) return;

                SystemEvents.UserPreferenceChanged -= OnUserPreferenceChanged;
                _isWatching = false;
            }

            private static void OnUserPreferenceChanged(object sender, UserPreferenceChangedEventArgs e)
            {
                // Theme changes arrive under the General category; other categories are ignored.
                if (e.Category == UserPreferenceCategory.General)
                {
                    CheckForThemeChanges();
                }
            }

            private static void CheckForThemeChanges()
            {
                var currentAppsTheme = GetAppsTheme();
                if (currentAppsTheme != _lastAppsTheme)
                {
                    _lastAppsTheme = currentAppsTheme;
                    // The sender is null because the detector is static and has no instance to
                    // pass.
                    AppsThemeChanged?.Invoke(null, currentAppsTheme);
                }
            }
        }
        #endregion
    }
}
