/*
 * Supplies the two message lines and the passive flag for a full-page alert banner sized 590 by
 * 480. It also maps each alert kind to a pair of localized resource strings. Two static
 * GetAlertMessage overloads do that mapping and they differ, so the overload a caller reaches
 * decides the text. A call with only the alert type binds to the one-parameter overload, because
 * C# prefers a candidate that needs no optional-parameter defaults. The two-parameter overload is
 * chosen only when a device type is passed explicitly.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Properties;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    public class AlertBannerViewModel : FullPageDialogViewModel
    {
        private bool _passiveMode = false;
        private string _messageLine1 = string.Empty;
        private string _messageLine2 = string.Empty;

        /// <summary>
        /// UAC has no explicit case in the one-parameter mapping and reaches it through the default
        /// branch, which returns the same lock-message pair as the explicit UAC case in the other
        /// overload.
        /// </summary>
        public enum AlertMsgType
        {
            UAC,
            TerminalSessionDisconnect,
            Airplay,
            DroidPermission,
            RDPConnection,
            SosAR,
            VNCConnection,
            TerminalSessionWait,
            TerminalSessionAccept,
            TerminalSessionDeclines,
            TerminalSessionExpired,
            DroidScreenCaptureRevoke,
        }

        /// <summary>
        /// The two lines of an alert.
        /// </summary>
        public static (string line1, string line2) GetAlertMessage(AlertMsgType type)
        {
            // Single-line alerts return an empty second line. Here Airplay and DroidPermission
            // each get their own ON message pair, while the two-parameter overload gives both the
            // same broadcast guidance pair.
            switch (type)
            {
                case AlertMsgType.TerminalSessionDisconnect: return (solmetix.Properties.Resources.IDS_RDP_INACTIVE_MSG1, solmetix.Properties.Resources.IDS_RDP_INACTIVE_MSG2);
                case AlertMsgType.Airplay: return (solmetix.Properties.Resources.IDS_AIRPLAY_ON_MSG1, solmetix.Properties.Resources.IDS_AIRPLAY_ON_MSG2);
                case AlertMsgType.DroidPermission: return (solmetix.Properties.Resources.IDS_DROID_PERMISSION_ON_MSG1, solmetix.Properties.Resources.IDS_DROID_PERMISSION_ON_MSG2);
                case AlertMsgType.RDPConnection: return (solmetix.Properties.Resources.IDS_RDP_CNNT_MSG, "");
                case AlertMsgType.VNCConnection: return (solmetix.Properties.Resources.IDS_VNC_CNNT_MSG, "");
                case AlertMsgType.SosAR: return (solmetix.Properties.Resources.IDS_SOS_AR_UAC_MSG, "");
                case AlertMsgType.TerminalSessionWait: return (solmetix.Properties.Resources.IDS_UAC_TERMINAL_SESSION_WAIT, "");
                case AlertMsgType.TerminalSessionAccept: return (solmetix.Properties.Resources.IDS_UAC_TERMINAL_SESSION_ACCEPTS, "");
                case AlertMsgType.TerminalSessionDeclines: return (solmetix.Properties.Resources.IDS_UAC_TERMINAL_SESSION_DECLINES, "");
                case AlertMsgType.TerminalSessionExpired: return (solmetix.Properties.Resources.IDS_UAC_TERMINAL_SESSION_EXPIRED, "");
                case AlertMsgType.DroidScreenCaptureRevoke: return (solmetix.Properties.Resources.IDS_UAC_DROID_SCREEN_CAPTURE_REVOKE, "");
                // Any value not listed, including UAC and an out-of-range integer cast to the
                // enum, falls back to the lock-message pair.
                default: return (solmetix.Properties.Resources.IDS_SOS_UAC_LOCK_MSG1, solmetix.Properties.Resources.IDS_SOS_UAC_LOCK_MSG2);
            }
        }

        public AlertBannerViewModel() : base()
        {
            // Fixed banner size passed to the base popup settings.
            PopupWidth = 590;
            PopupHeight = 480;
        }

        /// <summary>
        /// Both accessors forward to the base unchanged, so behaviour matches the base property.
        /// </summary>
        public override bool IsShowControl
        {
            get => base.IsShowControl;
            set => base.IsShowControl = value;
        }

        public string MessageLine1
        {
            get => _messageLine1;
            set => SetProperty(ref _messageLine1, value);
        }

        public string MessageLine2
        {
            get => _messageLine2;
            set => SetProperty(ref _messageLine2, value);
        }

        public bool PassiveMode
        {
            get => _passiveMode;
            set => SetProperty(ref _passiveMode, value);
        }

        /// <summary>
        /// Same mapping as the one-parameter overload except that UAC is listed explicitly and
        /// Airplay and DroidPermission share one guidance pair.
        /// </summary>
        public static (string Message1, string Message2) GetAlertMessage(AlertMsgType type, DEV_TYPE devType = DEV_TYPE.DEV_TYPE_UNKNOWN)
        {
            string message1, message2;
            switch (type)
            {
                case AlertMsgType.UAC:
                    message1 = Resources.IDS_SOS_UAC_LOCK_MSG1;
                    message2 = Resources.IDS_SOS_UAC_LOCK_MSG2;
                    break;
                case AlertMsgType.TerminalSessionDisconnect:
                    message1 = Resources.IDS_RDP_INACTIVE_MSG1;
                    message2 = Resources.IDS_RDP_INACTIVE_MSG2;
                    break;
                case AlertMsgType.Airplay:
                // The two cases share one branch, so an Airplay alert and a DroidPermission alert
                // show identical text.
                case AlertMsgType.DroidPermission:
                    message1 = Resources.IDS_BROADCAST_GUIDANCE_CONNECTION_READY;
                    message2 = Resources.IDS_BROADCAST_GUIDANCE_GUID_CLICK;
                    break;
                case AlertMsgType.RDPConnection:
                    message1 = Resources.IDS_RDP_CNNT_MSG;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.SosAR:
                    message1 = Resources.IDS_SOS_AR_UAC_MSG;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.VNCConnection:
                    message1 = Resources.IDS_VNC_CNNT_MSG;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.TerminalSessionWait:
                    message1 = Resources.IDS_UAC_TERMINAL_SESSION_WAIT;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.TerminalSessionAccept:
                    message1 = Resources.IDS_UAC_TERMINAL_SESSION_ACCEPTS;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.TerminalSessionDeclines:
                    message1 = Resources.IDS_UAC_TERMINAL_SESSION_DECLINES;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.TerminalSessionExpired:
                    message1 = Resources.IDS_UAC_TERMINAL_SESSION_EXPIRED;
                    message2 = string.Empty;
                    break;
                case AlertMsgType.DroidScreenCaptureRevoke:
                    message1 = Resources.IDS_UAC_DROID_SCREEN_CAPTURE_REVOKE;
                    message2 = string.Empty;
                    break;
                // Out-of-range enum values land here and get the same lock-message pair as UAC.
                default:
                    message1 = Resources.IDS_SOS_UAC_LOCK_MSG1;
                    message2 = Resources.IDS_SOS_UAC_LOCK_MSG2;
                    break;
            }

            return (message1, message2);
        }
    }
}
