namespace solmetix.Properties {
    public partial class Resources {
        
        public static string IDS_MENU_VIEW_SHOW_OFFLINE {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_OFFLINE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SHOW_ONLINE {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_ONLINE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SHOW_OS_LOGON {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_OS_LOGON", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SHOW_OS_LOGON_ALL {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_OS_LOGON_ALL", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SHOW_OS_LOGON_NONE {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_OS_LOGON_NONE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SHOW_OS_LOGON_USER_NAME_ONLY {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_OS_LOGON_USER_NAME_ONLY", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_ASCENDING {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_ASCENDING", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_BY_NAME {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_BY_NAME", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_BY_ONLINE {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_BY_ONLINE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_BY_OS {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_BY_OS", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_COMP {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_COMP", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_DESCENDING {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_DESCENDING", resourceCulture);
            }
        }
        
        public static string IDS_MENU_VIEW_SORT_GROUPS {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SORT_GROUPS", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW_CAPTION_CHAT {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW_CAPTION_CHAT", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW_CAPTION_CLOSE {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW_CAPTION_CLOSE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW_CAPTION_CMD {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW_CAPTION_CMD", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW_CAPTION_DIAG {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW_CAPTION_DIAG", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW_CAPTION_FILE {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW_CAPTION_FILE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_WINDOW_CMP_LIST {
            get {
                return ResourceManager.GetString("IDS_MENU_WINDOW_CMP_LIST", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_BE_ERROR {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_BE_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_COMPLETED {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_COMPLETED", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_DISCONNECTED {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_DISCONNECTED", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_ITEM_APPLY {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_ITEM_APPLY", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_ITEM_CHECK_NETWORK {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_ITEM_CHECK_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_ITEM_CONTACT_US {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_ITEM_CONTACT_US", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_ITEM_SEND_LOG {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_ITEM_SEND_LOG", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ACION_NO_ERROR {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ACION_NO_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_APPLY_FAIL {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_APPLY_FAIL", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_APPLY_SUCCESS {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_APPLY_SUCCESS", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_APPLYING_SETTINGS {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_APPLYING_SETTINGS", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ERROR_BUSY {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ERROR_BUSY", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ERROR_NETWORK {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ERROR_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ERROR_SESSION_DROP {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ERROR_SESSION_DROP", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_ERROR_SRS_NOT_READY {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_ERROR_SRS_NOT_READY", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_GET_LOCAL_NETWORK {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_GET_LOCAL_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_GET_REMOTE_NETWORK {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_GET_REMOTE_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_AUTO {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_AUTO", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_BRIDGE {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_BRIDGE", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_FAILED {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_FAILED", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_MANUAL {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_MANUAL", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_MEDIUM {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_MEDIUM", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_NA {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_NA", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_PASSED {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_PASSED", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_STRONG {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_STRONG", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_TUNNEL {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_TUNNEL", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_RESULT_WEAK {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_RESULT_WEAK", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_START_DIAGNOSTIC {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_START_DIAGNOSTIC", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_API_SERVER {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_API_SERVER", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_CURRENT_SETTING {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_CURRENT_SETTING", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_PROXY_SETTING {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_PROXY_SETTING", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_RELAY_SERVER {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_RELAY_SERVER", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_SUGGEST_SETTING {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_SUGGEST_SETTING", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_THIRD_PARTY_FIREWALL {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_THIRD_PARTY_FIREWALL", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_SUB_WIFI_SIGNAL {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_SUB_WIFI_SIGNAL", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_TEST_CONNECT_TYPE {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_TEST_CONNECT_TYPE", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_TEST_CONNECTIVITY {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_TEST_CONNECTIVITY", resourceCulture);
            }
        }
        
        public static string IDS_MESSAGE_TEST_RELAY_SPEED {
            get {
                return ResourceManager.GetString("IDS_MESSAGE_TEST_RELAY_SPEED", resourceCulture);
            }
        }
        
        public static string IDS_MM_MSG_NOT_SUPPORT_ALL {
            get {
                return ResourceManager.GetString("IDS_MM_MSG_NOT_SUPPORT_ALL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_ADVANCED_APP_DESC_STB {
            get {
                return ResourceManager.GetString("IDS_MSG_ADVANCED_APP_DESC_STB", resourceCulture);
            }
        }
        
        public static string IDS_MSG_ADVANCED_APP_TTL_STB {
            get {
                return ResourceManager.GetString("IDS_MSG_ADVANCED_APP_TTL_STB", resourceCulture);
            }
        }
        
        public static string IDS_MSG_AUDIO_QUALITY_NO_SUBSCRIBE_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_AUDIO_QUALITY_NO_SUBSCRIBE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_ASK_CLEAR_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_ASK_CLEAR_ACCOUNT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_CHECK_LOGOUT_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_CHECK_LOGOUT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_RDP_FILE_TRANS_CHK {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_RDP_FILE_TRANS_CHK", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_RDP_FILE_TRANS_TXT {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_RDP_FILE_TRANS_TXT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_RDP_FILE_TRANS_WARNING_CAP {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_RDP_FILE_TRANS_WARNING_CAP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_SRS_CHANGE_PWD_SUCC {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_SRS_CHANGE_PWD_SUCC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_WACOM_BRIDGE_CAPTION {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_WACOM_BRIDGE_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_WACOM_BRIDGE_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_WACOM_BRIDGE_DISCONNECT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_WACOM_BRIDGE_DRIVER_NOT_EXIST {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_WACOM_BRIDGE_DRIVER_NOT_EXIST", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_WACOM_BRIDGE_DRIVER_REQUEST_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_WACOM_BRIDGE_DRIVER_REQUEST_DISCONNECT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_WACOM_BRIDGE_IN_SESSION_ERR {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_WACOM_BRIDGE_IN_SESSION_ERR", resourceCulture);
            }
        }
        
        public static string IDS_MSG_BOX_WACOM_BRIDGE_NOT_CONNECT {
            get {
                return ResourceManager.GetString("IDS_MSG_BOX_WACOM_BRIDGE_NOT_CONNECT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_CLOSEAPP_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_CLOSEAPP_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_COMMON_ACTION_FAILED_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_MSG_COMMON_ACTION_FAILED_DEFAULT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_COMMON_FORCE_INFRA_GEN_ERROR {
            get {
                return ResourceManager.GetString("IDS_MSG_COMMON_FORCE_INFRA_GEN_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MSG_COMMON_OUTDATED_SRC {
            get {
                return ResourceManager.GetString("IDS_MSG_COMMON_OUTDATED_SRC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_DISABLE_VIEW_ONLY_ANNOTATION_WHEN_UNAVAILABLE {
            get {
                return ResourceManager.GetString("IDS_MSG_DISABLE_VIEW_ONLY_ANNOTATION_WHEN_UNAVAILABLE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_DISABLE_VIEW_ONLY_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_DISABLE_VIEW_ONLY_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_DISABLE_VIEW_ONLY_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_DISABLE_VIEW_ONLY_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FAVORITES_DESC_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_MSG_FAVORITES_DESC_DEFAULT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FAVORITES_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_FAVORITES_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_DISABLED_BY_ADMIN_FMT {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_DISABLED_BY_ADMIN_FMT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_DISABLED_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_DISABLED_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_DISABLED_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_DISABLED_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_NOT_ALLOW_IN_RDP_FMT {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_NOT_ALLOW_IN_RDP_FMT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_SWITCH_USER {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_SWITCH_USER", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_UNAVAILABLE_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_UNAVAILABLE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_UNAVAILABLE_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_UNAVAILABLE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_UNSUPPORTED_DESC_DEF {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_UNSUPPORTED_DESC_DEF", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_UNSUPPORTED_DESC_OEM {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_UNSUPPORTED_DESC_OEM", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_UNSUPPORTED_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_UNSUPPORTED_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT {
            get {
                return ResourceManager.GetString("IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_INVALID_SSO_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_MSG_INVALID_SSO_ACCOUNT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOCK_KB_MOUSE_AS_ADMIN_CAP {
            get {
                return ResourceManager.GetString("IDS_MSG_LOCK_KB_MOUSE_AS_ADMIN_CAP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOCK_KB_MOUSE_AS_ADMIN_TXT {
            get {
                return ResourceManager.GetString("IDS_MSG_LOCK_KB_MOUSE_AS_ADMIN_TXT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOGIN_FAIL_CA_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_MSG_LOGIN_FAIL_CA_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOGIN_NOT_TEAM_MEMBER_DEF {
            get {
                return ResourceManager.GetString("IDS_MSG_LOGIN_NOT_TEAM_MEMBER_DEF", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOGIN_NOT_TEAM_MEMBER_NRRD {
            get {
                return ResourceManager.GetString("IDS_MSG_LOGIN_NOT_TEAM_MEMBER_NRRD", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOGIN_SUBSCRIPTION_EXPIRED_DEF {
            get {
                return ResourceManager.GetString("IDS_MSG_LOGIN_SUBSCRIPTION_EXPIRED_DEF", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOGIN_SUBSCRIPTION_EXPIRED_NRRD {
            get {
                return ResourceManager.GetString("IDS_MSG_LOGIN_SUBSCRIPTION_EXPIRED_NRRD", resourceCulture);
            }
        }
        
        public static string IDS_MSG_LOGOUT_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_LOGOUT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_OPTION_LIMITED_BY_POLICY_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_OPTION_LIMITED_BY_POLICY_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_OPTION_LIMITED_BY_POLICY_FPS_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_OPTION_LIMITED_BY_POLICY_FPS_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_OS_UNSUPPORTED_DESC_SSH {
            get {
                return ResourceManager.GetString("IDS_MSG_OS_UNSUPPORTED_DESC_SSH", resourceCulture);
            }
        }
        
        public static string IDS_MSG_OS_UNSUPPORTED_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_OS_UNSUPPORTED_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PORTABLE_CHECK_UPDATES {
            get {
                return ResourceManager.GetString("IDS_MSG_PORTABLE_CHECK_UPDATES", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PORTABLE_CHECK_UPDATES_HL {
            get {
                return ResourceManager.GetString("IDS_MSG_PORTABLE_CHECK_UPDATES_HL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PORTABLE_NOT_SUPPORT_FEATURE_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_PORTABLE_NOT_SUPPORT_FEATURE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PORTABLE_NOT_SUPPORT_FEATURE_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_PORTABLE_NOT_SUPPORT_FEATURE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_PROHIBIT_STANDALONE_USE_EJRD {
            get {
                return ResourceManager.GetString("IDS_MSG_PROHIBIT_STANDALONE_USE_EJRD", resourceCulture);
            }
        }
        
        public static string IDS_MSG_QUAILTY_OPTIONS_CAP {
            get {
                return ResourceManager.GetString("IDS_MSG_QUAILTY_OPTIONS_CAP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_RDP_MULTI_MONITOR_PROMO_CAP {
            get {
                return ResourceManager.GetString("IDS_MSG_RDP_MULTI_MONITOR_PROMO_CAP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_RDP_MULTI_MONITOR_PROMO_TXT {
            get {
                return ResourceManager.GetString("IDS_MSG_RDP_MULTI_MONITOR_PROMO_TXT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_AGENT_NOT_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_AGENT_NOT_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_GENERAL_ERROR {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_GENERAL_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_IN_PRELOGIN_SESSION {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_IN_PRELOGIN_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_IN_TERMINAL_SESSION {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_IN_TERMINAL_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_NO_CAPABILITY {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_NO_CAPABILITY", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOT_WRONG_SUBSCRIPTION {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOT_WRONG_SUBSCRIPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REBOOTING {
            get {
                return ResourceManager.GetString("IDS_MSG_REBOOTING", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REMOTE_CAMERA_ACTION_FAILED_IN_OTHER_SESSION {
            get {
                return ResourceManager.GetString("IDS_MSG_REMOTE_CAMERA_ACTION_FAILED_IN_OTHER_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REMOTE_CAMERA_ACTION_FAILED_LOCAL {
            get {
                return ResourceManager.GetString("IDS_MSG_REMOTE_CAMERA_ACTION_FAILED_LOCAL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS {
            get {
                return ResourceManager.GetString("IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS_TL {
            get {
                return ResourceManager.GetString("IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS_TL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_REMOTE_STYLUS_NO_SUBSCRIPTION {
            get {
                return ResourceManager.GetString("IDS_MSG_REMOTE_STYLUS_NO_SUBSCRIPTION", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SELCERT_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_MSG_SELCERT_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SELCERT_ISSUE_BY {
            get {
                return ResourceManager.GetString("IDS_MSG_SELCERT_ISSUE_BY", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SELCERT_ISSUE_TO {
            get {
                return ResourceManager.GetString("IDS_MSG_SELCERT_ISSUE_TO", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SELCERT_SEL_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_SELCERT_SEL_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SELCERT_VIEW_CA {
            get {
                return ResourceManager.GetString("IDS_MSG_SELCERT_VIEW_CA", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_NOTES_SEND_ERR_CAP {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_NOTES_SEND_ERR_CAP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_NOTES_SEND_ERR_DESC {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_NOTES_SEND_ERR_DESC", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_NOTES_SEND_ERR_TTL {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_NOTES_SEND_ERR_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_RECORD_CAP {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_RECORD_CAP", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_RECORD_DISABLE {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_RECORD_DISABLE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_RECORD_HAS_ERROR {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_RECORD_HAS_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_RECORD_NOTAVAILABLE {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_RECORD_NOTAVAILABLE", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_RECORD_RUNXP_ERRMSG {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_RECORD_RUNXP_ERRMSG", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SESSION_RECORDING_REVERT_TO_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_MSG_SESSION_RECORDING_REVERT_TO_DEFAULT", resourceCulture);
            }
        }
        
        public static string IDS_MSG_SHORTCUT_ERROR {
            get {
                return ResourceManager.GetString("IDS_MSG_SHORTCUT_ERROR", resourceCulture);
            }
        }
    }
}
