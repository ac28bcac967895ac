namespace SRWebview.Properties {
    public partial class Resources {
        public static string IDS_TEAMINFO_ROLE {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_ROLE", resourceCulture);
            }
        }
        public static string IDS_TEAMINFO_SOS {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_SOS", resourceCulture);
            }
        }
        public static string IDS_TEAMINFO_TEAM_NAME {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_TEAM_NAME", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_BLANK_SCREEN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_BLANK_SCREEN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_CLIPBOARD_LTOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_CLIPBOARD_LTOR", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_CLIPBOARD_RTOL {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_CLIPBOARD_RTOL", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_CLIPBOARD_SYNC {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_CLIPBOARD_SYNC", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_DEVICE_REDIRECTION {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_DEVICE_REDIRECTION", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_LOCK_KM {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_LOCK_KM", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_PASTE_CB_KEYS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_PASTE_CB_KEYS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_PASTE_CB_KEYS_DISABLED_DESC {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_PASTE_CB_KEYS_DISABLED_DESC", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_PASTE_CB_KEYS_DISABLED_TTL {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_PASTE_CB_KEYS_DISABLED_TTL", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_RECONNECT_AS_ADMIN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_RECONNECT_AS_ADMIN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_SHARE_SCREEN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_SHARE_SCREEN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_SHOW_SESSION_NOTES {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_SHOW_SESSION_NOTES", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_SWITCH_USER {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_SWITCH_USER", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACT_WACOM_REDIRECTION {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACT_WACOM_REDIRECTION", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ACTIONS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACTIONS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ALL_MONITORS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ALL_MONITORS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ALL_MONITORS_1_W {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ALL_MONITORS_1_W", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ALL_MONITORS_M_W {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ALL_MONITORS_M_W", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ANDROID_LIGHT_UP {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ANDROID_LIGHT_UP", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AR_OPT_DRAW {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AR_OPT_DRAW", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AR_OPT_DRAW_ARROW {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AR_OPT_DRAW_ARROW", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AR_OPT_DRAW_ELLIPSE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AR_OPT_DRAW_ELLIPSE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AR_OPT_DRAW_TEXT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AR_OPT_DRAW_TEXT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_HIGH {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_HIGH", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_LOW {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_LOW", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_MEDIUM {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_MEDIUM", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_MUTE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_MUTE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH1 {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH1", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH2 {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_AUDIO_QUALITY_ULTRAHIGH2", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BACK {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BACK", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_AR_OBJ_LIST {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_AR_OBJ_LIST", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_ERASE_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_ERASE_OPTIONS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_FLASHLIGHT_OFF {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_FLASHLIGHT_OFF", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_FLASHLIGHT_ON {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_FLASHLIGHT_ON", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_PAUSE_DISPLAY {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_PAUSE_DISPLAY", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_START_DISPLAY {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_START_DISPLAY", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_BTN_UNDO {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_BTN_UNDO", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_CHAT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_CHAT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_CHAT_HINT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_CHAT_HINT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_CHAT_TOOLTIP_OLD_SRS_DEF {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_CHAT_TOOLTIP_OLD_SRS_DEF", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_CHAT_TOOLTIP_OLD_SRS_OEM {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_CHAT_TOOLTIP_OLD_SRS_OEM", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_DISCONNECT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ERASE_ALL {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ERASE_ALL", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ERASE_MY_DRAWINGS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ERASE_MY_DRAWINGS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_ERASE_USER_DRAWINGS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ERASE_USER_DRAWINGS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_FILE_TRANSFER {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_FILE_TRANSFER", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_FUULSCREEN_OFF {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_FUULSCREEN_OFF", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_FUULSCREEN_ON {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_FUULSCREEN_ON", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_HIDE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_HIDE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_HOME {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_HOME", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_MAPPING {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_MAPPING", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_MAPPING_ALTERNATIVE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_MAPPING_ALTERNATIVE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_MAPPING_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_MAPPING_DEFAULT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_SHORTCUTS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_SHORTCUTS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_SHORTCUTS_ENABLE_FOCUS_RETURN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_SHORTCUTS_ENABLE_FOCUS_RETURN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_SHORTCUTS_ENABLE_SYSTEM {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_SHORTCUTS_ENABLE_SYSTEM", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_SHORTCUTS_REMAP_CTRL_KEY {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_SHORTCUTS_REMAP_CTRL_KEY", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_KEYBOARD_SHORTCUTS_SEND_TO_REMOTE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_KEYBOARD_SHORTCUTS_SEND_TO_REMOTE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MENU {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MENU", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MENU_ERASE_SELECTION {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MENU_ERASE_SELECTION", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MINIMIZE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MINIMIZE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MSG_BS_CRITERIA_UNMET {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MSG_BS_CRITERIA_UNMET", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MSG_BS_NOT_SUPPORT_SOS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MSG_BS_NOT_SUPPORT_SOS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT_DEF {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT_DEF", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT_OEM {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT_OEM", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_MULTI_MONITOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MULTI_MONITOR", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_NETWORK_QUALITY_POOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_NETWORK_QUALITY_POOR", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_NEXT_MONITOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_NEXT_MONITOR", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_OVERVIEW {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_OVERVIEW", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_PEN_MODE {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_PEN_MODE", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_REMOTE_MIC {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_REMOTE_MIC", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_CLIPBOARD_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_CLIPBOARD_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_CLIPBOARD2_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_CLIPBOARD2_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_FILE_CB_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_FILE_CB_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_FILE_CB2_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_FILE_CB2_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_FILE_TRANSFER_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_FILE_TRANSFER_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_RECORDING_BY_POLICY {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_RECORDING_BY_POLICY", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_RECORDING_START {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_RECORDING_START", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_RECORDING_STOP {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_RECORDING_STOP", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SESSION_RECORDING_WITH_PROBLEM {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_RECORDING_WITH_PROBLEM", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SHOW {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SHOW", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SPKEY_MAC {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SPKEY_MAC", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_SPKEY_WIN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SPKEY_WIN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_START_VOICECALL {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_START_VOICECALL", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_TERMINALSESSION {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_TERMINALSESSION", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIDEO_PERFORMANCE_DEBUG {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIDEO_PERFORMANCE_DEBUG", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS_H {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS_H", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS_L {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS_L", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS_M {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS_M", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS_OPTIMIZED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS_OPTIMIZED", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS_UH {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS_UH", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_FPS_WARP {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_FPS_WARP", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ONLY_CLEARALL {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ONLY_CLEARALL", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ONLY_LASER_POINTER {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ONLY_LASER_POINTER", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ONLY_PEN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ONLY_PEN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_OPTIONS", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ORIGINAL {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ORIGINAL", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_REMOTE_CURSOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_REMOTE_CURSOR", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ROTATE_LEFT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ROTATE_LEFT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ROTATE_RIGHT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ROTATE_RIGHT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_VIEW_ONLY {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_VIEW_ONLY", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ZOMM_TO_FIT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ZOMM_TO_FIT", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ZOOM_IN {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ZOOM_IN", resourceCulture);
            }
        }
        public static string IDS_TOOLBAR_VIEW_ZOOM_OUT {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_ZOOM_OUT", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_BADGE_MULTIPLE_TECH {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_BADGE_MULTIPLE_TECH", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_BADGE_SUPPORT_FORM {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_BADGE_SUPPORT_FORM", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_BADGE_UNREAD_CHAT {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_BADGE_UNREAD_CHAT", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_DISCONNECT", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_FILE_DOWNLOAD {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_FILE_DOWNLOAD", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_FILE_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_FILE_LIMITED", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_FILE_UPLOAD {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_FILE_UPLOAD", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_HELP {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_HELP", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_RECONNECT {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_RECONNECT", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_REMOTE_SESSION {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_REMOTE_SESSION", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_SAVE_CHAT {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_SAVE_CHAT", resourceCulture);
            }
        }
        public static string IDS_TOOLTIP_SAVE_CMPT {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_SAVE_CMPT", resourceCulture);
            }
        }
        public static string IDS_TRIAL_NOW {
            get {
                return ResourceManager.GetString("IDS_TRIAL_NOW", resourceCulture);
            }
        }
        public static string IDS_TRIAL_QUESTION_SBA_PERFORMANCE_OWNER {
            get {
                return ResourceManager.GetString("IDS_TRIAL_QUESTION_SBA_PERFORMANCE_OWNER", resourceCulture);
            }
        }
        public static string IDS_TRIAL_QUESTION_SBA_PERFORMANCE_USER {
            get {
                return ResourceManager.GetString("IDS_TRIAL_QUESTION_SBA_PERFORMANCE_USER", resourceCulture);
            }
        }
        public static string IDS_TRIAL_QUESTION_SBA_PREMIUM_OWNER {
            get {
                return ResourceManager.GetString("IDS_TRIAL_QUESTION_SBA_PREMIUM_OWNER", resourceCulture);
            }
        }
        public static string IDS_TRIAL_QUESTION_SBA_PREMIUM_USER {
            get {
                return ResourceManager.GetString("IDS_TRIAL_QUESTION_SBA_PREMIUM_USER", resourceCulture);
            }
        }
        public static string IDS_TRIAL_RESULT_SUCCESS {
            get {
                return ResourceManager.GetString("IDS_TRIAL_RESULT_SUCCESS", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_ACT_REDIRECT {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_ACT_REDIRECT", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_EMPTY_LIST_LOCAL {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_EMPTY_LIST_LOCAL", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_EMPTY_LIST_REMOTE {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_EMPTY_LIST_REMOTE", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_LOCAL {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_LOCAL", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_REMOTE {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_REMOTE", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_REMOTE_HL {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_REMOTE_HL", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_RUSB_NOT_READY {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_RUSB_NOT_READY", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_DESC {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_DESC", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_DESC_HL {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_DESC_HL", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_DESC_SERVICE {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_DESC_SERVICE", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_DONE {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_DONE", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_ERROR {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_ERROR", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_INST {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_INST", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_INST_SERVICE {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_INST_SERVICE", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_TTL {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_TTL", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_UNINST {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_UNINST", resourceCulture);
            }
        }
        public static string IDS_USB_REDIRECTOR_SETUP_UNINST_SERVICE {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_UNINST_SERVICE", resourceCulture);
            }
        }
    }
}
