namespace solmetix.Properties {
    public partial class Resources {
        
        public static string IDS_IAP_AAP_PERSONAL_USE_UPGRADE {
            get {
                return ResourceManager.GetString("IDS_IAP_AAP_PERSONAL_USE_UPGRADE", resourceCulture);
            }
        }
        
        public static string IDS_IAP_MAIN_BUY {
            get {
                return ResourceManager.GetString("IDS_IAP_MAIN_BUY", resourceCulture);
            }
        }
        
        public static string IDS_IAP_STB_DESC {
            get {
                return ResourceManager.GetString("IDS_IAP_STB_DESC", resourceCulture);
            }
        }
        
        public static string IDS_IAP_STB_SUBSCRIBE_NOW {
            get {
                return ResourceManager.GetString("IDS_IAP_STB_SUBSCRIBE_NOW", resourceCulture);
            }
        }
        
        public static string IDS_IAP_STB_TITLE {
            get {
                return ResourceManager.GetString("IDS_IAP_STB_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_IDLE_LOGOUT_CAPTION {
            get {
                return ResourceManager.GetString("IDS_IDLE_LOGOUT_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_IDLE_LOGOUT_TEXT {
            get {
                return ResourceManager.GetString("IDS_IDLE_LOGOUT_TEXT", resourceCulture);
            }
        }
        
        public static string IDS_IGNORE_STRING {
            get {
                return ResourceManager.GetString("IDS_IGNORE_STRING", resourceCulture);
            }
        }
        
        public static string IDS_IN_A_VOICE_CALL {
            get {
                return ResourceManager.GetString("IDS_IN_A_VOICE_CALL", resourceCulture);
            }
        }
        
        public static string IDS_INBOX_MARK_ALL_AS_READ {
            get {
                return ResourceManager.GetString("IDS_INBOX_MARK_ALL_AS_READ", resourceCulture);
            }
        }
        
        public static string IDS_INBOX_NO_MESSAGES {
            get {
                return ResourceManager.GetString("IDS_INBOX_NO_MESSAGES", resourceCulture);
            }
        }
        
        public static string IDS_INVALID_SC_URL_DEF {
            get {
                return ResourceManager.GetString("IDS_INVALID_SC_URL_DEF", resourceCulture);
            }
        }
        
        public static string IDS_INVALID_SC_URL_SLTRD {
            get {
                return ResourceManager.GetString("IDS_INVALID_SC_URL_SLTRD", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_BODY_PLACEHOLDER {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_BODY_PLACEHOLDER", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_BODY_TEXT {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_BODY_TEXT", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_COPIED {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_COPIED", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_COPY_LINK_HINT {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_COPY_LINK_HINT", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_CUSTOMIZED_TEMPLATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_CUSTOMIZED_TEMPLATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DELETE_FAILED {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DELETE_FAILED", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DELETE_FAILED_DESC {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DELETE_FAILED_DESC", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DELETE_LOCAL_TEMPLATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DELETE_LOCAL_TEMPLATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DELETE_LOCAL_TEMPLATE_DESC {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DELETE_LOCAL_TEMPLATE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DELETE_TEMPLATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DELETE_TEMPLATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DELETE_TEMPLATE_DESC {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DELETE_TEMPLATE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_DUPLICATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_DUPLICATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_GLOBAL_TEMPLATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_GLOBAL_TEMPLATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_LOAD_TEMPLATE_FAILED_TTL {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_LOAD_TEMPLATE_FAILED_TTL", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_NEW_TEMPLATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_NEW_TEMPLATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SAVE_FAILED {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SAVE_FAILED", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SAVE_FAILED_DESC {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SAVE_FAILED_DESC", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SAVE_N_SEND_BY_EMAIL {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SAVE_N_SEND_BY_EMAIL", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SAVED_LCOAL_TEMPLATE {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SAVED_LCOAL_TEMPLATE", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SAVED_LCOAL_TEMPLATE_WARNING {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SAVED_LCOAL_TEMPLATE_WARNING", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SUBJECT {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SUBJECT", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_SUBJECT_HINT {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_SUBJECT_HINT", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_TEMPLATE_LIMIT_DESC {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_TEMPLATE_LIMIT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_TEMPLATE_LIMIT_TTL {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_TEMPLATE_LIMIT_TTL", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_TEMPLATE_NAME {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_TEMPLATE_NAME", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_UNSAVED_CHANGES {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_UNSAVED_CHANGES", resourceCulture);
            }
        }
        
        public static string IDS_INVITE_USER_UNSAVED_CHANGES_DESC {
            get {
                return ResourceManager.GetString("IDS_INVITE_USER_UNSAVED_CHANGES_DESC", resourceCulture);
            }
        }
        
        public static string IDS_ISC_DESCRIPTION_DEF {
            get {
                return ResourceManager.GetString("IDS_ISC_DESCRIPTION_DEF", resourceCulture);
            }
        }
        
        public static string IDS_ISC_DESCRIPTION_OEM {
            get {
                return ResourceManager.GetString("IDS_ISC_DESCRIPTION_OEM", resourceCulture);
            }
        }
        
        public static string IDS_ISC_ERROR {
            get {
                return ResourceManager.GetString("IDS_ISC_ERROR", resourceCulture);
            }
        }
        
        public static string IDS_ISC_HEADLINE {
            get {
                return ResourceManager.GetString("IDS_ISC_HEADLINE", resourceCulture);
            }
        }
        
        public static string IDS_ISC_SAVE_SC {
            get {
                return ResourceManager.GetString("IDS_ISC_SAVE_SC", resourceCulture);
            }
        }
        
        public static string IDS_LEARN_MORE_SUBSCRIPTION {
            get {
                return ResourceManager.GetString("IDS_LEARN_MORE_SUBSCRIPTION", resourceCulture);
            }
        }
        
        public static string IDS_LIST_INBOX {
            get {
                return ResourceManager.GetString("IDS_LIST_INBOX", resourceCulture);
            }
        }
        
        public static string IDS_LIST_LOGON_USER_SEPARATER {
            get {
                return ResourceManager.GetString("IDS_LIST_LOGON_USER_SEPARATER", resourceCulture);
            }
        }
        
        public static string IDS_LIST_SELECTOR_COMPUTER {
            get {
                return ResourceManager.GetString("IDS_LIST_SELECTOR_COMPUTER", resourceCulture);
            }
        }
        
        public static string IDS_LIST_SELECTOR_FAVORITES {
            get {
                return ResourceManager.GetString("IDS_LIST_SELECTOR_FAVORITES", resourceCulture);
            }
        }
        
        public static string IDS_LIST_SELECTOR_SCHEDULED {
            get {
                return ResourceManager.GetString("IDS_LIST_SELECTOR_SCHEDULED", resourceCulture);
            }
        }
        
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
        
        public static string IDS_MAIN_TITLE_SHRD {
            get {
                return ResourceManager.GetString("IDS_MAIN_TITLE_SHRD", resourceCulture);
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
        
        public static string IDS_MENU_DISABLE_NEW_SESSION_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_MENU_DISABLE_NEW_SESSION_INTERFACE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_DISABLE_NEW_SESSION_INTERFACE_TTL {
            get {
                return ResourceManager.GetString("IDS_MENU_DISABLE_NEW_SESSION_INTERFACE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MENU_ENABLE_NEW_SESSION_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_MENU_ENABLE_NEW_SESSION_INTERFACE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_ENABLE_NEW_SESSION_INTERFACE_TTL {
            get {
                return ResourceManager.GetString("IDS_MENU_ENABLE_NEW_SESSION_INTERFACE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_MENU_EXPERIMENTAL_FEATURES {
            get {
                return ResourceManager.GetString("IDS_MENU_EXPERIMENTAL_FEATURES", resourceCulture);
            }
        }
        
        public static string IDS_MENU_FAILED_TO_LOAD_EXPERIMENTAL_FEATURE {
            get {
                return ResourceManager.GetString("IDS_MENU_FAILED_TO_LOAD_EXPERIMENTAL_FEATURE", resourceCulture);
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
        
        public static string IDS_MENU_FILTER_CONNECTED {
            get {
                return ResourceManager.GetString("IDS_MENU_FILTER_CONNECTED", resourceCulture);
            }
        }
        
        public static string IDS_MENU_FILTER_FAVORITES {
            get {
                return ResourceManager.GetString("IDS_MENU_FILTER_FAVORITES", resourceCulture);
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
        
        public static string IDS_MENU_NEW_APP_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_MENU_NEW_APP_INTERFACE", resourceCulture);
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
        
        public static string IDS_MENU_SORT_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_MENU_SORT_TOOLTIP", resourceCulture);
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
        
        public static string IDS_MENU_SWITCH_TO_OLD_APP_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_MENU_SWITCH_TO_OLD_APP_INTERFACE", resourceCulture);
            }
        }
        
        public static string IDS_MENU_UPGRADE_OS_NEW_SESSION_INTERFACE {
            get {
                return ResourceManager.GetString("IDS_MENU_UPGRADE_OS_NEW_SESSION_INTERFACE", resourceCulture);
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
        
        public static string IDS_MENU_VIEW_SHOW_ENDPOINT_POSTURE {
            get {
                return ResourceManager.GetString("IDS_MENU_VIEW_SHOW_ENDPOINT_POSTURE", resourceCulture);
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
    }
}
