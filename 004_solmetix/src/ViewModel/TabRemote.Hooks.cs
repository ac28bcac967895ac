using System;
using System.Windows;
using solmetix.Iris;
using solmetix.Properties;
using static solmetix.Controls.SOSARList;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Members RemoteTask calls on a remote tab. They keep state the session view binds to, or hand
    /// a request on to the view through an Action it sets; with no view attached a request does
    /// nothing.
    /// </summary>
    public partial class TabRemote
    {
        private bool _isViewOnlyModeRestricted;
        /// <summary>True while a trial limits the session to view only (MB_PARAM_TRIAL_CLOSE closes such tabs).</summary>
        public bool IsViewOnlyModeRestricted
        {
            get => _isViewOnlyModeRestricted;
            set => SetProperty(ref _isViewOnlyModeRestricted, value);
        }

        private bool _isFullScreen;
        public bool IsFullScreen
        {
            get => _isFullScreen;
            private set => SetProperty(ref _isFullScreen, value);
        }

        /// <summary>Enters or leaves full screen; the menu item follows.</summary>
        public void SetFullScreenState(bool on)
        {
            IsFullScreen = on;
            if (FullScreenMenuItem != null)
                FullScreenMenuItem.Title = on ? Resources.IDS_TOOLBAR_FUULSCREEN_OFF : Resources.IDS_TOOLBAR_FUULSCREEN_ON;
        }

        private bool _isTxtNotifyVisible;
        /// <summary>The clipboard-sync notice over the video (MB_PARAM_HIDE_CLIPBOARD_SYNC_ALERT hides it).</summary>
        public bool IsTxtNotifyVisible
        {
            get => _isTxtNotifyVisible;
            set => SetProperty(ref _isTxtNotifyVisible, value);
        }

        private Visibility _showCaptureVideo = Visibility.Collapsed;
        /// <summary>The capture-video button of an AR session.</summary>
        public Visibility ShowCaptureVideo
        {
            get => _showCaptureVideo;
            set => SetProperty(ref _showCaptureVideo, value);
        }

        /// <summary>Set while a tab waits for its video window before the video starts.</summary>
        public bool InitVideoOnceVWinReady { get; set; }

        /// <summary>Whether this tab is the selected one of its window.</summary>
        public bool Selected => IsSelected;

        /// <summary>Set by the view: sends the AR text box's text (MB_PARAM_SOS_AR_TEXT_SEND).</summary>
        public Action ArTextSendRequested { get; set; }
        public void ClickArTextButton() => ArTextSendRequested?.Invoke();

        /// <summary>Set by the view: offers auto-login with the account name of the remote logon screen.</summary>
        public Action<string> AutoLoginRequested { get; set; }
        public void RequestAutoLogin(string accountName) => AutoLoginRequested?.Invoke(accountName);

        /// <summary>The keyboard mapping menu follows the preference (map 2 or the default map).</summary>
        public void OnSwitchKeyboardMap(bool useMapping2) => SetKeyboardInput2Menu(AlternativeMappingMenuItem?.IsEnabled ?? true, useMapping2);

        /// <summary>An AR object the other side drew joins the list of AR objects.</summary>
        public void AddArObjectItem(ArObjectItem item)
        {
            if (item == null) return;
            if (Application.Current?.Dispatcher is { } d && !d.CheckAccess())
                d.Invoke(() => ArObjects.Add(item));
            else
                ArObjects.Add(item);
        }

        /// <summary>
        /// The AR toolbar follows the other side: param 1 = on (flashlight lit, capture paused).
        /// </summary>
        public void SosArToolbarIconUpdate(uint param, SOSAR.ArEvent arEvent)
        {
            bool on = param != 0;
            switch (arEvent)
            {
                case SOSAR.ArEvent.AR_EVENT_FLASHLIGHT:
                    if (SosArFlashlightMenuItem != null)
                    {
                        SosArFlashlightMenuItem.IsChecked = on;
                        SosArFlashlightMenuItem.Title = on ? Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_OFF : Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_ON;
                    }
                    break;
                case SOSAR.ArEvent.AR_EVENT_PAUSE_CAPTURE:
                    if (SosArPauseDisplayMenuItem != null)
                        SosArPauseDisplayMenuItem.IsChecked = on;
                    break;
            }
        }

        private int _sosArInputTextState;
        /// <summary>The state of the AR text input the other side reports (extInfo of EVENT_SOS_AR_INPUT_TEXT).</summary>
        public int SosArInputTextState
        {
            get => _sosArInputTextState;
            set => SetProperty(ref _sosArInputTextState, value);
        }
        public void SosArINputTextinMSGUpdate(int extInfo) => SosArInputTextState = extInfo;
    }
}
