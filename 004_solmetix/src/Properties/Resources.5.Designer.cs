namespace solmetix.Properties {
    public partial class Resources {
        
        public static string IDS_MSG_SHORTCUT_ERROR_ADD_FAILED {
            get {
                return ResourceManager.GetString("IDS_MSG_SHORTCUT_ERROR_ADD_FAILED", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SHORTCUT_FILE_EXISTS {
            get {
                return ResourceManager.GetString("IDS_MSG_SHORTCUT_FILE_EXISTS", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SHORTCUT_FILE_EXISTS_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_SHORTCUT_FILE_EXISTS_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SMC_DO_NOT_REMIND {
            get {
                return ResourceManager.GetString("IDS_MSG_SMC_DO_NOT_REMIND", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SMC_TITLE {
            get {
                return ResourceManager.GetString("IDS_MSG_SMC_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_AUTO_LOGIN_SAVED {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_AUTO_LOGIN_SAVED", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_OPTION_AUTO_LOGIN {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_OPTION_AUTO_LOGIN", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_OPTION_BY_CLIENT {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_OPTION_BY_CLIENT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_OPTION_BY_SERVER {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_OPTION_BY_SERVER", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_OPTION_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_OPTION_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_OPTION_TITLE {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_OPTION_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOS_ELEVATING_REQUIRE_ADMIN {
            get {
                return ResourceManager.GetString("IDS_MSG_SOS_ELEVATING_REQUIRE_ADMIN", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SELRONO_UPDATE_SYSTEM_UNEXPECTED_ERROR {
            get {
                return ResourceManager.GetString("IDS_MSG_SELRONO_UPDATE_SYSTEM_UNEXPECTED_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SWITCH_TEAM_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_SWITCH_TEAM_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SWITCH_USER_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_SWITCH_USER_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SWITCH_USER_GENERAL_ERROR {
            get {
                return ResourceManager.GetString("IDS_MSG_SWITCH_USER_GENERAL_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SYSTEMTOOL_INVALID_SSL_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_SYSTEMTOOL_INVALID_SSL_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SYSTEMTOOL_INVALID_SSL_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_SYSTEMTOOL_INVALID_SSL_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_TTL_SUBSCRIPTION_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_MSG_TTL_SUBSCRIPTION_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_ACTION_FAILED_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_ACTION_FAILED_DEFAULT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_NOT_SUPPORT_IN_RDP {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_NOT_SUPPORT_IN_RDP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_SRC_NOT_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_SRC_NOT_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_STUB_REQUIRE_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_STUB_REQUIRE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_STUB_REQUIRE_DESC_SERVICE {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_STUB_REQUIRE_DESC_SERVICE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_STUB_REQUIRE_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_STUB_REQUIRE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_STUB_REQUIRE_TTL_SERVICE {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_STUB_REQUIRE_TTL_SERVICE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_TOO_MANY_DEVICES_STUB {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_TOO_MANY_DEVICES_STUB", resourceCulture);
            }
        }
        
        public static string IDS_MSG_USB_TOO_MANY_DEVICES_VHCI {
            get {
                return ResourceManager.GetString("IDS_MSG_USB_TOO_MANY_DEVICES_VHCI", resourceCulture);
            }
        }
        
        public static string IDS_MSG_VALID_SSO_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_MSG_VALID_SSO_ACCOUNT", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_ADD_NOTE_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_ADD_NOTE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLEAR_OSC_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLEAR_OSC_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLEAR_OSC_DESC_ALL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLEAR_OSC_DESC_ALL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLEAR_OSC_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLEAR_OSC_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_ALERT_BTN_OK {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_ALERT_BTN_OK", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CAPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CONTENT {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_ALERT_CONTENT", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_ALERT_OPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_ALERT_OPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_BTN_CANCEL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_BTN_CANCEL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_BTN_SYNC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_BTN_SYNC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_CONTENT {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_CONTENT", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_LTOR_CAPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_LTOR_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_OPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_OPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_CLIPBOARDSYNC_RTOL_CAPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_CLIPBOARDSYNC_RTOL_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_DEL_SRS_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_DEL_SRS_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_DEL_SRS_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_DEL_SRS_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_DISCONNECT_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_DISCONNECT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_DISCONNECT_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_DISCONNECT_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_NORMAL_REBOOT_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_NORMAL_REBOOT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_NORMAL_REBOOT_DESC2 {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_NORMAL_REBOOT_DESC2", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_NORMAL_REBOOT_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_NORMAL_REBOOT_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_RESTART_SRS_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_RESTART_SRS_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_RESTART_SRS_DESC2 {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_RESTART_SRS_DESC2", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_RESTART_SRS_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_RESTART_SRS_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SAFEMODE_REBOOT_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SAFEMODE_REBOOT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SAFEMODE_REBOOT_DESC2 {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SAFEMODE_REBOOT_DESC2", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SAFEMODE_REBOOT_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SAFEMODE_REBOOT_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SOS_AR_INPUT_TEXT_BTN_SEND {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SOS_AR_INPUT_TEXT_BTN_SEND", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SOS_AR_INPUT_TEXT_CAPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SOS_AR_INPUT_TEXT_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SOS_AR_INPUT_TEXT_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SOS_AR_INPUT_TEXT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SOS_AR_INPUT_TEXT_HINT {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SOS_AR_INPUT_TEXT_HINT", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SOS_AR_INPUT_TEXT_LIMIT {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SOS_AR_INPUT_TEXT_LIMIT", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SSH_VERIFY_CAPTION {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SSH_VERIFY_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_SSH_VERIFY_CONTENT {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_SSH_VERIFY_CONTENT", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_WACOMBRIDGE_REMIND_FPS_LOW {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_WACOMBRIDGE_REMIND_FPS_LOW", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_WAKEUP_DESC {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_WAKEUP_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_WAKEUP_DESC2 {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_WAKEUP_DESC2", resourceCulture);
            }
        }
        
        public static string IDS_MSGBOX_WAKEUP_TTL {
            get {
                return ResourceManager.GetString("IDS_MSGBOX_WAKEUP_TTL", resourceCulture);
            }
        }
        
        public static string IDS_NEWACC_CREATE_NG_TITLE {
            get {
                return ResourceManager.GetString("IDS_NEWACC_CREATE_NG_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_NEWACC_GO_LOGIN {
            get {
                return ResourceManager.GetString("IDS_NEWACC_GO_LOGIN", resourceCulture);
            }
        }
        
        public static string IDS_NEWACC_HEADER {
            get {
                return ResourceManager.GetString("IDS_NEWACC_HEADER", resourceCulture);
            }
        }
        
        public static string IDS_NEWACC_OK_HEADER {
            get {
                return ResourceManager.GetString("IDS_NEWACC_OK_HEADER", resourceCulture);
            }
        }
        
        public static string IDS_NEWACC_PWD_HINT {
            get {
                return ResourceManager.GetString("IDS_NEWACC_PWD_HINT", resourceCulture);
            }
        }
        
        public static string IDS_NON_COMMERCIAL_USE {
            get {
                return ResourceManager.GetString("IDS_NON_COMMERCIAL_USE", resourceCulture);
            }
        }
        
        public static string IDS_NON_COMMERCIAL_USE_ONLY {
            get {
                return ResourceManager.GetString("IDS_NON_COMMERCIAL_USE_ONLY", resourceCulture);
            }
        }
        
        public static string IDS_NOT_LAN_CONNECT_PROMO_DESC {
            get {
                return ResourceManager.GetString("IDS_NOT_LAN_CONNECT_PROMO_DESC", resourceCulture);
            }
        }
        
        public static string IDS_NOT_LAN_CONNECT_PROMO_TTL {
            get {
                return ResourceManager.GetString("IDS_NOT_LAN_CONNECT_PROMO_TTL", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINE_CHAT_DLG_HINT {
            get {
                return ResourceManager.GetString("IDS_OFFLINE_CHAT_DLG_HINT", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINECHAT_DLG_CLOSE {
            get {
                return ResourceManager.GetString("IDS_OFFLINECHAT_DLG_CLOSE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINECHAT_DLG_CLOSE_AND_SAVE {
            get {
                return ResourceManager.GetString("IDS_OFFLINECHAT_DLG_CLOSE_AND_SAVE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINECHAT_MSG_EX_TITLE {
            get {
                return ResourceManager.GetString("IDS_OFFLINECHAT_MSG_EX_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINECMPT_DLG_CLOSE {
            get {
                return ResourceManager.GetString("IDS_OFFLINECMPT_DLG_CLOSE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINECMPT_DLG_CLOSE_AND_SAVE {
            get {
                return ResourceManager.GetString("IDS_OFFLINECMPT_DLG_CLOSE_AND_SAVE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINECMPT_MSG_EX_TITLE {
            get {
                return ResourceManager.GetString("IDS_OFFLINECMPT_MSG_EX_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINEFILE_DLG_CLOSE {
            get {
                return ResourceManager.GetString("IDS_OFFLINEFILE_DLG_CLOSE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINEFILE_DLG_CLOSE_AND_SAVE {
            get {
                return ResourceManager.GetString("IDS_OFFLINEFILE_DLG_CLOSE_AND_SAVE", resourceCulture);
            }
        }
        
        public static string IDS_OFFLINEFILE_MSG_EX_TITLE {
            get {
                return ResourceManager.GetString("IDS_OFFLINEFILE_MSG_EX_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_ONLY_ALLOW_ONE_DIAGNOSTIC {
            get {
                return ResourceManager.GetString("IDS_ONLY_ALLOW_ONE_DIAGNOSTIC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_ADVANCED_ARCHITECHTURE_H265_NOT_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_ADVANCED_ARCHITECHTURE_H265_NOT_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_NETWORK {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_NETWORK_GCP {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_NETWORK_GCP", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_QUALITY_BEST_QUALITY {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_BEST_QUALITY", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_QUALITY_BEST_QUALITY_YUV444 {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_BEST_QUALITY_YUV444", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_QUALITY_BEST_SPEED {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_BEST_SPEED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZATION_QUALITY_ORIGINAL {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_ORIGINAL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIMIZE_FOR_3G_S4B {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZE_FOR_3G_S4B", resourceCulture);
            }
        }
        
        public static string IDS_OPTION_ATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTION_ATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTION_BOTH {
            get {
                return ResourceManager.GetString("IDS_OPTION_BOTH", resourceCulture);
            }
        }
        
        public static string IDS_OPTION_CREDENTIALS_CLEAR {
            get {
                return ResourceManager.GetString("IDS_OPTION_CREDENTIALS_CLEAR", resourceCulture);
            }
        }
        
        public static string IDS_OPTION_ENABLE_QUIC_UNATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTION_ENABLE_QUIC_UNATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTION_ENABLE_QUIC_UNATTENDED_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTION_ENABLE_QUIC_UNATTENDED_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTION_UNATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTION_UNATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_BROWSE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_BROWSE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_DEFAULT_PATH {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_DEFAULT_PATH", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_DIAGNOSTICS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_DIAGNOSTICS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_HARDWARE_ACCELERATION {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_HARDWARE_ACCELERATION", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_H265 {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_H265", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE_SOS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE_SOS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING_CODEC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING_CODEC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_HIGH {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_HIGH", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_LOW {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_LOW", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_MID {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_MID", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_ULTRAHIGH {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_ULTRAHIGH", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_WARP {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_WARP", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_QUALITY {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_QUALITY", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_SPEED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_SPEED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_ORIGINAL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_ORIGINAL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_ARGB {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_ARGB", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_YUYV {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_YUYV", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_GDI {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_GDI", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_SDL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_SDL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_DESC_DIAGNOSTICS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_DESC_DIAGNOSTICS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_FILE_SIZE_HINT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_FILE_SIZE_HINT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_FILE_SIZE_UNIT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_FILE_SIZE_UNIT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_LEARN_MORE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_LEARN_MORE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE_SOS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE_SOS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_DIAGNOSTICS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_DIAGNOSTICS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS_DESC", resourceCulture);
            }
        }
    }
}
