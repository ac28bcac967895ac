using System.Collections.Generic;
using System.Threading.Tasks;
using solmetix.Components;
using solmetix.Iris;
using solmetix.Sessions;
using solmetix.ViewModel;

namespace solmetix
{
    /// <summary>
    /// Layers that cover the window's content and wait for the user: message boxes, credential and
    /// code dialogs, loading and notification views. SessionWnd implements it; tasks reach it
    /// through the ParentWindow of their tab.
    /// </summary>
    public interface IBlockingViewNotification
    {
        void ShowModalMessageBox(string title, string msg, string linkDisplayName = "", string url = "", string innerMsg = "", string innerLinkDisplayName = "", string innerLinkUrl = "", string inputDisplayName = "", string intputText = "", ModalMsgBoxType type = ModalMsgBoxType.Common, string uiKey = "", MessageBoxClickDelegate clickHandler = null, KeyValuePair<string, System.Action<object>>[] handlers = null);
        void DismissModalMessageBox(object objReturn = null);
        Task<(bool isCanceled, OSCredential credential4Session)> ShowOSCAsync(OSCredential credential, bool reqReboot = false, bool isSPIDEntered = false);
        Task<(bool isCanceled, string secCode)> ShowPSCAsync(DEV_TYPE os, string srsName, int error);
        Task<(bool isCanceled, string secCode, bool isSaveCode)> ShowSCAsync(DEV_TYPE os, string srsName, bool allowSaveSecurityCode, int error);
        void ShowNotificationView(AnimationViewIconType iconType, string Message, int nMilliSeconds);
        void ShowNotificationView(AnimationViewIconType iconType, string Message, int nMilliSeconds, string token);
        void ShowNotificationView(AnimationViewIconType iconType, IFloatingLayerViewModel vm);
        void HideNotificationView(ulong retryMSec = 0);
        void ShowOSCInputByDialog(bool showSavingCredentialUI, bool isAllowSavingCredential, bool isCredentialSaved, MessageBoxClickDelegate clickHandler = null);
        void HideOSCInputByDialog();
        void ShowPrintScreenDialog(uint wParam, uint lParam, bool isSysMenu, MessageBoxClickDelegate clickHandler = null);
        void HidePrintScreenDialog();
        void ShowAlertBanner(string msg1, string msg2);
        void HideAlertBanner();
        void CoverWithTranslucentMask(bool dismiss);
        void ShowDeferralLayers();
    }

    /// <summary>
    /// Layers that float over the content and leave it usable: the warning bar, short messages,
    /// floating panels and the button that leaves full screen.
    /// </summary>
    public interface INonBlockingViewNotification
    {
        void InitializeWarningBar(MessageBoxClickDelegate clickHandler = null);
        void ShowWarningBar(string msg);
        void HideWarningBar();
        void ShowNotificationMessage(string msg, int milliseconds = 3 * 1000);
        void HideNotificationMessage();
        void AddFloatingLayer(string layerName, IFloatingLayerViewModel vm = null);
        void ShowFloatingLayer(IFloatingLayerViewModel vm = null);
        void HideFloatingLayer(string layerName);
        void ShowButtonForEscapingFromFullScreen(string uiKey, MessageBoxClickDelegate clickHandler);
        void HideButtonForEscapingFromFullScreen();
    }

    /// <summary>
    /// Names of the floating layers (the border a layer sits in is registered under this name).
    /// </summary>
    public enum FloatingLayer
    {
        ButtonForEscapingFromFullScreen,
        ShowToolbarButton,
    }

    /// <summary>
    /// Notifications shown in the window by type (full page, floating panel, popup dialog).
    /// </summary>
    public interface INotification
    {
        Task ShowNotification(NotificationType type, IFloatingLayerViewModel vm = null);
        void HideNotification(string id);
        void SwitchThemeForNotifications(ThemeMode mode);
    }
}
