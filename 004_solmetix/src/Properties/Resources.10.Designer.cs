namespace solmetix.Properties {
    public partial class Resources {
        
        public static string IDS_CLIPDRR_FILESIZE_OVERFLOW {
            get {
                return ResourceManager.GetString("IDS_CLIPDRR_FILESIZE_OVERFLOW", resourceCulture);
            }
        }
        
        public static string IDS_CLIPDRR_TELECONSULTATION_ERROR_CAPTION {
            get {
                return ResourceManager.GetString("IDS_CLIPDRR_TELECONSULTATION_ERROR_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_ERR_ML_FILE_CHOOSER_BIG {
            get {
                return ResourceManager.GetString("IDS_COMMON_ERR_ML_FILE_CHOOSER_BIG", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_ERR_MULTIPLE_FILE_CHOOSER_BIG {
            get {
                return ResourceManager.GetString("IDS_COMMON_ERR_MULTIPLE_FILE_CHOOSER_BIG", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_INF_AUDIO_IS_NOT_SUPPORTED_GRANTING {
            get {
                return ResourceManager.GetString("IDS_COMMON_INF_AUDIO_IS_NOT_SUPPORTED_GRANTING", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_INF_AUDIO_IS_NOT_SUPPORTED_REVOKING {
            get {
                return ResourceManager.GetString("IDS_COMMON_INF_AUDIO_IS_NOT_SUPPORTED_REVOKING", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_INF_TEAM_MEDIA_MODE_GUEST_NO_CONTENT_SHARING {
            get {
                return ResourceManager.GetString("IDS_COMMON_INF_TEAM_MEDIA_MODE_GUEST_NO_CONTENT_SHARING", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_WARN_STREAM_QUALITY_DRAWING_WRONG {
            get {
                return ResourceManager.GetString("IDS_COMMON_WARN_STREAM_QUALITY_DRAWING_WRONG", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_WARN_STREAM_QUALITY_MEDIA_WRONG {
            get {
                return ResourceManager.GetString("IDS_COMMON_WARN_STREAM_QUALITY_MEDIA_WRONG", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_WARN_STREAM_QUALITY_RESOLUTION_WRONG {
            get {
                return ResourceManager.GetString("IDS_COMMON_WARN_STREAM_QUALITY_RESOLUTION_WRONG", resourceCulture);
            }
        }
        
        public static string IDS_COMMON_WINDOW_CAPTION {
            get {
                return ResourceManager.GetString("IDS_COMMON_WINDOW_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_DEAL_OVER {
            get {
                return ResourceManager.GetString("IDS_MSG_DEAL_OVER", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PROCESS_OVER {
            get {
                return ResourceManager.GetString("IDS_MSG_PROCESS_OVER", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PROCESS_OVER_TITLE {
            get {
                return ResourceManager.GetString("IDS_MSG_PROCESS_OVER_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SOSLICMSG_OVER {
            get {
                return ResourceManager.GetString("IDS_MSG_SOSLICMSG_OVER", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL {
            get {
                return ResourceManager.GetString("IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_GUEST_MAC {
            get {
                return ResourceManager.GetString("IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_GUEST_MAC", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_GUEST_WINDOWS {
            get {
                return ResourceManager.GetString("IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_GUEST_WINDOWS", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_HOST_MAC {
            get {
                return ResourceManager.GetString("IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_HOST_MAC", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_HOST_WINDOWS {
            get {
                return ResourceManager.GetString("IDS_REMOTE_RDP_PASS_THROUGH_MODE_SWITCH_FAIL_HOST_WINDOWS", resourceCulture);
            }
        }
        
        public static string IDS_TOOLBAR_ACTIONS {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_ACTIONS", resourceCulture);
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
        
        public static string IDS_TOOLBAR_MULTI_MONITOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_MULTI_MONITOR", resourceCulture);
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
        
        public static string IDS_TOOLBAR_REMOTE_CAMERA {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_REMOTE_CAMERA", resourceCulture);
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
        
        public static string IDS_TOOLBAR_SESSION_FILE_CB_LIMITED {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_SESSION_FILE_CB_LIMITED", resourceCulture);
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
        
        public static string IDS_TOOLBAR_VIEW_SHOW_LOCAL_CURSOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_SHOW_LOCAL_CURSOR", resourceCulture);
            }
        }
        
        public static string IDS_TOOLBAR_VIEW_SHOW_LOCAL_REMOTE_CURSOR {
            get {
                return ResourceManager.GetString("IDS_TOOLBAR_VIEW_SHOW_LOCAL_REMOTE_CURSOR", resourceCulture);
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
        
        public static string IDS_TOOLTIP_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_TOOLTIP_DISCONNECT", resourceCulture);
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
        
        public static string IDS_TRIAL_COMMON_ERR_MSG {
            get {
                return ResourceManager.GetString("IDS_TRIAL_COMMON_ERR_MSG", resourceCulture);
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
        
        public static string IDS_UAC_DROID_SCREEN_CAPTURE_REVOKE {
            get {
                return ResourceManager.GetString("IDS_UAC_DROID_SCREEN_CAPTURE_REVOKE", resourceCulture);
            }
        }
        
        public static string IDS_UAC_TERMINAL_SESSION_ACCEPTS {
            get {
                return ResourceManager.GetString("IDS_UAC_TERMINAL_SESSION_ACCEPTS", resourceCulture);
            }
        }
        
        public static string IDS_UAC_TERMINAL_SESSION_DECLINES {
            get {
                return ResourceManager.GetString("IDS_UAC_TERMINAL_SESSION_DECLINES", resourceCulture);
            }
        }
        
        public static string IDS_UAC_TERMINAL_SESSION_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_UAC_TERMINAL_SESSION_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_UAC_TERMINAL_SESSION_WAIT {
            get {
                return ResourceManager.GetString("IDS_UAC_TERMINAL_SESSION_WAIT", resourceCulture);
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
        
        public static string IDS_USB_REDIRECTOR_SETUP_INST {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_INST", resourceCulture);
            }
        }
        
        public static string IDS_USB_REDIRECTOR_SETUP_UNINST {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_SETUP_UNINST", resourceCulture);
            }
        }
        
        public static string IDS_USB_REDIRECTOR_TTL {
            get {
                return ResourceManager.GetString("IDS_USB_REDIRECTOR_TTL", resourceCulture);
            }
        }
        
        public static string IDS_V4_FEATURE_DESC {
            get {
                return ResourceManager.GetString("IDS_V4_FEATURE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_V4_NEW_SESSION {
            get {
                return ResourceManager.GetString("IDS_V4_NEW_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_V4_NEW_TAB {
            get {
                return ResourceManager.GetString("IDS_V4_NEW_TAB", resourceCulture);
            }
        }
        
        public static string IDS_V4_NEW_WINDOW {
            get {
                return ResourceManager.GetString("IDS_V4_NEW_WINDOW", resourceCulture);
            }
        }
        
        public static string IDS_V4_RETURN_TO_CLASSIC_APP_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_V4_RETURN_TO_CLASSIC_APP_INTERFACE", resourceCulture);
            }
        }
        
        public static string IDS_V4_RETURN_TO_CLASSIC_APP_INTERFACE_DESC {
            get {
                return ResourceManager.GetString("IDS_V4_RETURN_TO_CLASSIC_APP_INTERFACE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_V4_THEME {
            get {
                return ResourceManager.GetString("IDS_V4_THEME", resourceCulture);
            }
        }
        
        public static string IDS_V4_THEME_AUTO {
            get {
                return ResourceManager.GetString("IDS_V4_THEME_AUTO", resourceCulture);
            }
        }
        
        public static string IDS_V4_THEME_DARK {
            get {
                return ResourceManager.GetString("IDS_V4_THEME_DARK", resourceCulture);
            }
        }
        
        public static string IDS_V4_THEME_LIGHT {
            get {
                return ResourceManager.GetString("IDS_V4_THEME_LIGHT", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_AUTO_MODE {
            get {
                return ResourceManager.GetString("IDS_VIEW_AUTO_MODE", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_AUTO_MODE_DESC {
            get {
                return ResourceManager.GetString("IDS_VIEW_AUTO_MODE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_MULTI_COLUMN {
            get {
                return ResourceManager.GetString("IDS_VIEW_MULTI_COLUMN", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_MULTI_COLUMN_DESC {
            get {
                return ResourceManager.GetString("IDS_VIEW_MULTI_COLUMN_DESC", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_SETTINGS {
            get {
                return ResourceManager.GetString("IDS_VIEW_SETTINGS", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_SINGLE_COLUMN {
            get {
                return ResourceManager.GetString("IDS_VIEW_SINGLE_COLUMN", resourceCulture);
            }
        }
        
        public static string IDS_VIEW_SINGLE_COLUMN_DESC {
            get {
                return ResourceManager.GetString("IDS_VIEW_SINGLE_COLUMN_DESC", resourceCulture);
            }
        }
        
        public static string IDS_VNC_CNNT_MSG {
            get {
                return ResourceManager.GetString("IDS_VNC_CNNT_MSG", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_BUSY {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_BUSY", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_CALLING {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_CALLING", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_DIALOG_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_DIALOG_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_GERNERAL_ERROR {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_GERNERAL_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_MESSAGE_CAPTION {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_MESSAGE_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_MUTE_MIC_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_MUTE_MIC_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_MUTE_SOUND_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_MUTE_SOUND_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_UNMUTE_MIC_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_UNMUTE_MIC_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_VOICECALL_UNMUTE_SOUND_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_VOICECALL_UNMUTE_SOUND_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_WAKE_HINT_INFO_ST2 {
            get {
                return ResourceManager.GetString("IDS_WAKE_HINT_INFO_ST2", resourceCulture);
            }
        }
    }
}
