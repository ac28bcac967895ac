namespace SRWebview.Properties {
    public partial class Resources {
        public static string IDS_LIST_SELECTOR_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_LIST_SELECTOR_TOOLTIP", resourceCulture);
            }
        }
        public static string IDS_LOGIN_ACTIVATE_HINT {
            get {
                return ResourceManager.GetString("IDS_LOGIN_ACTIVATE_HINT", resourceCulture);
            }
        }
        public static string IDS_LOGIN_ACTIVE_FAIL_HEADER {
            get {
                return ResourceManager.GetString("IDS_LOGIN_ACTIVE_FAIL_HEADER", resourceCulture);
            }
        }
        public static string IDS_LOGIN_ACTIVE_SUCC_HEADER {
            get {
                return ResourceManager.GetString("IDS_LOGIN_ACTIVE_SUCC_HEADER", resourceCulture);
            }
        }
        public static string IDS_LOGIN_ACTIVE_SUCC_MSG {
            get {
                return ResourceManager.GetString("IDS_LOGIN_ACTIVE_SUCC_MSG", resourceCulture);
            }
        }
        public static string IDS_LOGIN_CREATE_NEW_STP {
            get {
                return ResourceManager.GetString("IDS_LOGIN_CREATE_NEW_STP", resourceCulture);
            }
        }
        public static string IDS_LOGIN_ERR_NO_POLICY_DEF {
            get {
                return ResourceManager.GetString("IDS_LOGIN_ERR_NO_POLICY_DEF", resourceCulture);
            }
        }
        public static string IDS_LOGIN_ERR_NO_POLICY_SLTRD {
            get {
                return ResourceManager.GetString("IDS_LOGIN_ERR_NO_POLICY_SLTRD", resourceCulture);
            }
        }
        public static string IDS_LOGIN_FAIL_ACCNT_ERR {
            get {
                return ResourceManager.GetString("IDS_LOGIN_FAIL_ACCNT_ERR", resourceCulture);
            }
        }
        public static string IDS_LOGIN_FAIL_INVALID_SYSTEM_DATE_TIME {
            get {
                return ResourceManager.GetString("IDS_LOGIN_FAIL_INVALID_SYSTEM_DATE_TIME", resourceCulture);
            }
        }
        public static string IDS_LOGIN_FAIL_TITLE_S4B {
            get {
                return ResourceManager.GetString("IDS_LOGIN_FAIL_TITLE_S4B", resourceCulture);
            }
        }
        public static string IDS_LOGIN_FAIL_TITLE_STP {
            get {
                return ResourceManager.GetString("IDS_LOGIN_FAIL_TITLE_STP", resourceCulture);
            }
        }
        public static string IDS_LOGIN_FORGET_PWD {
            get {
                return ResourceManager.GetString("IDS_LOGIN_FORGET_PWD", resourceCulture);
            }
        }
        public static string IDS_LOGIN_GATEWAY_NOT_SUPPORT_SSO {
            get {
                return ResourceManager.GetString("IDS_LOGIN_GATEWAY_NOT_SUPPORT_SSO", resourceCulture);
            }
        }
        public static string IDS_LOGIN_INIT_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_LOGIN_INIT_ACCOUNT", resourceCulture);
            }
        }
        public static string IDS_LOGIN_INIT_PWD_FAIL_HEADER {
            get {
                return ResourceManager.GetString("IDS_LOGIN_INIT_PWD_FAIL_HEADER", resourceCulture);
            }
        }
        public static string IDS_LOGIN_INIT_PWD_SUCC_HEADER {
            get {
                return ResourceManager.GetString("IDS_LOGIN_INIT_PWD_SUCC_HEADER", resourceCulture);
            }
        }
        public static string IDS_LOGIN_INIT_PWD_SUCC_MSG {
            get {
                return ResourceManager.GetString("IDS_LOGIN_INIT_PWD_SUCC_MSG", resourceCulture);
            }
        }
        public static string IDS_LOGIN_LEARN_MORE_STB {
            get {
                return ResourceManager.GetString("IDS_LOGIN_LEARN_MORE_STB", resourceCulture);
            }
        }
        public static string IDS_LOGIN_LEARN_MORE_STP {
            get {
                return ResourceManager.GetString("IDS_LOGIN_LEARN_MORE_STP", resourceCulture);
            }
        }
        public static string IDS_LOGIN_SIGN_TRIAL_STB {
            get {
                return ResourceManager.GetString("IDS_LOGIN_SIGN_TRIAL_STB", resourceCulture);
            }
        }
        public static string IDS_LOGIN_STAY_LOGIN {
            get {
                return ResourceManager.GetString("IDS_LOGIN_STAY_LOGIN", resourceCulture);
            }
        }
        public static string IDS_LOGIN_STE_SWITCH_E_SLTRD {
            get {
                return ResourceManager.GetString("IDS_LOGIN_STE_SWITCH_E_SLTRD", resourceCulture);
            }
        }
        public static string IDS_LOGIN_STE_SWITCH_STE {
            get {
                return ResourceManager.GetString("IDS_LOGIN_STE_SWITCH_STE", resourceCulture);
            }
        }
        public static string IDS_LOGIN_SUBHEADER_STB {
            get {
                return ResourceManager.GetString("IDS_LOGIN_SUBHEADER_STB", resourceCulture);
            }
        }
        public static string IDS_LOGIN_SUBHEADER_STE {
            get {
                return ResourceManager.GetString("IDS_LOGIN_SUBHEADER_STE", resourceCulture);
            }
        }
        public static string IDS_LOGIN_SWITCH_TO_NORMAL {
            get {
                return ResourceManager.GetString("IDS_LOGIN_SWITCH_TO_NORMAL", resourceCulture);
            }
        }
        public static string IDS_LOGIN_SWITCH_TO_NORMAL_OEM {
            get {
                return ResourceManager.GetString("IDS_LOGIN_SWITCH_TO_NORMAL_OEM", resourceCulture);
            }
        }
        public static string IDS_LOGIN_SWITCH_TO_SSO {
            get {
                return ResourceManager.GetString("IDS_LOGIN_SWITCH_TO_SSO", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_CPRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_CPRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_CSRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_CSRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_EJRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_EJRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_LNVRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_LNVRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_MSRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_MSRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_NRRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_NRRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_OMS3 {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_OMS3", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_RCMB {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_RCMB", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_RMM {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_RMM", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_RMOP {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_RMOP", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_SLTRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_SLTRD", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_STB {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_STB", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_STE {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_STE", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_STOP {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_STOP", resourceCulture);
            }
        }
        public static string IDS_MAIN_TITLE_STP {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_STP", resourceCulture);
            }
        }
        public static string IDS_MAKE_SURE_STREAMER_RUNNING_DEF {
            get {
                return ResourceManager.GetString("IDS_MAKE_SURE_STREAMER_RUNNING_DEF", resourceCulture);
            }
        }
        public static string IDS_MAKE_SURE_STREAMER_RUNNING_OEM {
            get {
                return ResourceManager.GetString("IDS_MAKE_SURE_STREAMER_RUNNING_OEM", resourceCulture);
            }
        }
        public static string IDS_MAKE_SURE_STREAMER_RUNNING_SOS {
            get {
                return ResourceManager.GetString("IDS_MAKE_SURE_STREAMER_RUNNING_SOS", resourceCulture);
            }
        }
        public static string IDS_MEDIA_START_FAILED {
            get {
                return ResourceManager.GetString("IDS_MEDIA_START_FAILED", resourceCulture);
            }
        }
        public static string IDS_MENU_ACCOUNT_SPID {
            get {
                return ResourceManager.GetString("IDS_MENU_ACCOUNT_SPID", resourceCulture);
            }
        }
        public static string IDS_MENU_ACCOUNT_TEAM {
            get {
                return ResourceManager.GetString("IDS_MENU_ACCOUNT_TEAM", resourceCulture);
            }
        }
        public static string IDS_MENU_EXPERIMENTAL_FEATURES {
            get {
                return ResourceManager.GetString("IDS_MENU_EXPERIMENTAL_FEATURES", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_AAP {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_AAP", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_ADD_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_ADD_ACCOUNT", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_CALLBACK {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_CALLBACK", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_CHECK_FOR_UPDATE {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_CHECK_FOR_UPDATE", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_CONFIG_ON_WEB {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_CONFIG_ON_WEB", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_EXIT {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_EXIT", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_LOGOUT {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_LOGOUT", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_OPTIONS", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_REFRESH {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_REFRESH", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_SETUP_REMOTEPRINT {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_SETUP_REMOTEPRINT", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_SHARE_SCREEN {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_SHARE_SCREEN", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_SELRONO_VAULT {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_SELRONO_VAULT", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_SUBSCRIPTIONS {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_SUBSCRIPTIONS", resourceCulture);
            }
        }
        public static string IDS_MENU_FILE_TEAM_INFO {
            get {
                return ResourceManager.GetString("IDS_MENU_FILE_TEAM_INFO", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP_ABOUT {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP_ABOUT", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP_CHK_SERVER_CONNECTIVITY {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP_CHK_SERVER_CONNECTIVITY", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP_CHK_SERVER_STATUS {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP_CHK_SERVER_STATUS", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP_FEEDBACK {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP_FEEDBACK", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP_SENDLOG {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP_SENDLOG", resourceCulture);
            }
        }
        public static string IDS_MENU_HELP_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_MENU_HELP_SUPPORT", resourceCulture);
            }
        }
        public static string IDS_MENU_MENU_SERVICE_DESK {
            get {
                return ResourceManager.GetString("IDS_MENU_MENU_SERVICE_DESK", resourceCulture);
            }
        }
        public static string IDS_MENU_MENU_SERVICE_DESK_LEARN_MORE {
            get {
                return ResourceManager.GetString("IDS_MENU_MENU_SERVICE_DESK_LEARN_MORE", resourceCulture);
            }
        }
        public static string IDS_MENU_NEW_SESSION_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_MENU_NEW_SESSION_INTERFACE", resourceCulture);
            }
        }
        public static string IDS_MENU_PREMIUM {
            get {
                return ResourceManager.GetString("IDS_MENU_PREMIUM", resourceCulture);
            }
        }
        public static string IDS_MENU_PREMIUM_PROMOTION {
            get {
                return ResourceManager.GetString("IDS_MENU_PREMIUM_PROMOTION", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_CONNECT {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_CONNECT", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_DEF {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_DEF", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_INVITE {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_INVITE", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_NRRD {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_NRRD", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_PROMOTION_DEF {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_PROMOTION_DEF", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_PROMOTION_OEM {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_PROMOTION_OEM", resourceCulture);
            }
        }
        public static string IDS_MENU_SOS_PURCHASE {
            get {
                return ResourceManager.GetString("IDS_MENU_SOS_PURCHASE", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_COLLAPSE_ALL {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_COLLAPSE_ALL", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_COMPACT_VIEW {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_COMPACT_VIEW", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_EXPAND_ALL {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_EXPAND_ALL", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_ALL {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_ALL", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_COMP {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_COMP", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_DEV_NAME {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_DEV_NAME", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_FAVORITES {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_FAVORITES", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_GROUPS {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_GROUPS", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_INBOX_BUTTON {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_INBOX_BUTTON", resourceCulture);
            }
        }
        public static string IDS_MENU_VIEW_SHOW_NOTES {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_NOTES", resourceCulture);
            }
        }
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
    }
}
