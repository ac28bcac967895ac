namespace SRWebview.Properties {
    public partial class Resources {
        
        public static string IDS_OSCSETTING_ERR_SPID_MORE {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR_SPID_MORE", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_EXT_LESS {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_EXT_LESS", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_EXT_MORE {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_EXT_MORE", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_IP {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_IP", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_NEW_PWD {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_NEW_PWD", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_PORT {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_PORT", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_PWD {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_PWD", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_PWD_MAC {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_PWD_MAC", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_PWD_WIN {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_PWD_WIN", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_REQ_CHANGE_PWD {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_REQ_CHANGE_PWD", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_REQ_CHANGE_PWD_DETAIL {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_REQ_CHANGE_PWD_DETAIL", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_SAVE {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_SAVE", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_TTL {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_TTL", resourceCulture);
            }
        }
        
        public static string IDS_PASSWORD_REQUIRED_S4B {
            get {
                return ResourceManager.GetString("IDS_PASSWORD_REQUIRED_S4B", resourceCulture);
            }
        }
        
        public static string IDS_PASSWORD_REQUIRED_ST2 {
            get {
                return ResourceManager.GetString("IDS_PASSWORD_REQUIRED_ST2", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_AUDIO {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_AUDIO", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_BPS {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_BPS", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_CAPTOR {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_CAPTOR", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_COL_ITEM {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_COL_ITEM", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_COL_STATUS {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_COL_STATUS", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_COLOR_SPACE {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_COLOR_SPACE", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_CONNECTION_TYPE {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_CONNECTION_TYPE", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_DATA_FORMAT {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_DATA_FORMAT", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_FPS {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_FPS", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_HW_ACC_SRC {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_HW_ACC_SRC", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_HW_ACC_SRS {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_HW_ACC_SRS", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_PING {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_PING", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_PROFILE {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_PROFILE", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_RENDERING_OPT {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_RENDERING_OPT", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_RESOLUTION {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_RESOLUTION", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_STATUS {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_STATUS", resourceCulture);
            }
        }
        
        public static string IDS_PERFORMANCE_VIDEO {
            get {
                return ResourceManager.GetString("IDS_PERFORMANCE_VIDEO", resourceCulture);
            }
        }
        
        public static string IDS_POPUPMENU_ADD_FAVORITES {
            get {
                return ResourceManager.GetString("IDS_POPUPMENU_ADD_FAVORITES", resourceCulture);
            }
        }
        
        public static string IDS_POPUPMENU_ADD_NEW_CREDENTIAL {
            get {
                return ResourceManager.GetString("IDS_POPUPMENU_ADD_NEW_CREDENTIAL", resourceCulture);
            }
        }
        
        public static string IDS_POPUPMENU_DEL_FAVORITES {
            get {
                return ResourceManager.GetString("IDS_POPUPMENU_DEL_FAVORITES", resourceCulture);
            }
        }
        
        public static string IDS_PREMIUM_TOOL {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL", resourceCulture);
            }
        }
        
        public static string IDS_PREMIUM_TOOL_2FA_REQUIRED {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL_2FA_REQUIRED", resourceCulture);
            }
        }
        
        public static string IDS_PREMIUM_TOOL_DEVICE_MANAGER {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL_DEVICE_MANAGER", resourceCulture);
            }
        }
        
        public static string IDS_PREMIUM_TOOL_REGISTRY_EDITOR {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL_REGISTRY_EDITOR", resourceCulture);
            }
        }
        
        public static string IDS_PREMIUM_TOOL_SERVICE_MANAGER {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL_SERVICE_MANAGER", resourceCulture);
            }
        }
        
        public static string IDS_PREMIUM_TOOL_TASK_MANAGER {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL_TASK_MANAGER", resourceCulture);
            }
        }
        
        public static string IDS_PRINT_KEY_WARNING_CAPTION {
            get {
                return ResourceManager.GetString("IDS_PRINT_KEY_WARNING_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_PRINT_KEY_WARNING_DESC {
            get {
                return ResourceManager.GetString("IDS_PRINT_KEY_WARNING_DESC", resourceCulture);
            }
        }
        
        public static string IDS_PRINT_KEY_WARNING_HDR {
            get {
                return ResourceManager.GetString("IDS_PRINT_KEY_WARNING_HDR", resourceCulture);
            }
        }
        
        public static string IDS_PRINT_KEY_WARNING_MSG {
            get {
                return ResourceManager.GetString("IDS_PRINT_KEY_WARNING_MSG", resourceCulture);
            }
        }
        
        public static string IDS_PRINT_LOCAL {
            get {
                return ResourceManager.GetString("IDS_PRINT_LOCAL", resourceCulture);
            }
        }
        
        public static string IDS_PRINT_REMOTE {
            get {
                return ResourceManager.GetString("IDS_PRINT_REMOTE", resourceCulture);
            }
        }
        
        public static string IDS_PRO_LOGIN_EMAIL_DEF {
            get {
                return ResourceManager.GetString("IDS_PRO_LOGIN_EMAIL_DEF", resourceCulture);
            }
        }
        
        public static string IDS_PRO_LOGIN_EMAIL_SLTRD {
            get {
                return ResourceManager.GetString("IDS_PRO_LOGIN_EMAIL_SLTRD", resourceCulture);
            }
        }
        
        public static string IDS_PRO_LOGIN_URL_DEF {
            get {
                return ResourceManager.GetString("IDS_PRO_LOGIN_URL_DEF", resourceCulture);
            }
        }
        
        public static string IDS_PRO_LOGIN_URL_SLTRD {
            get {
                return ResourceManager.GetString("IDS_PRO_LOGIN_URL_SLTRD", resourceCulture);
            }
        }
        
        public static string IDS_PSC_ERR {
            get {
                return ResourceManager.GetString("IDS_PSC_ERR", resourceCulture);
            }
        }
        
        public static string IDS_PSC_HEADLINE {
            get {
                return ResourceManager.GetString("IDS_PSC_HEADLINE", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_CHECK_NETWORK {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_CHECK_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_DO_NOT_SHOW_AGAIN {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_DO_NOT_SHOW_AGAIN", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_POOR_CONNECTION {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_POOR_CONNECTION", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_POOR_INTERNET {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_POOR_INTERNET", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_RUN_DIAGNOSTICS {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_RUN_DIAGNOSTICS", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_UNSTABLE_CONNECTION {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_UNSTABLE_CONNECTION", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_USE_DIAGNOSTIC {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_USE_DIAGNOSTIC", resourceCulture);
            }
        }
        
        public static string IDS_QUALITY_INDICATOR_WEAK_WIFI_SIGNAL {
            get {
                return ResourceManager.GetString("IDS_QUALITY_INDICATOR_WEAK_WIFI_SIGNAL", resourceCulture);
            }
        }
        
        public static string IDS_RDP_CNNT_MSG {
            get {
                return ResourceManager.GetString("IDS_RDP_CNNT_MSG", resourceCulture);
            }
        }
        
        public static string IDS_RDP_DISCONNECT_MSG_BY_OTHERS {
            get {
                return ResourceManager.GetString("IDS_RDP_DISCONNECT_MSG_BY_OTHERS", resourceCulture);
            }
        }
        
        public static string IDS_RDP_DISCONNECT_MSG_NETWORK_UNREACHABLE {
            get {
                return ResourceManager.GetString("IDS_RDP_DISCONNECT_MSG_NETWORK_UNREACHABLE", resourceCulture);
            }
        }
        
        public static string IDS_RDP_DISCONNECT_MSG_OFFLINE {
            get {
                return ResourceManager.GetString("IDS_RDP_DISCONNECT_MSG_OFFLINE", resourceCulture);
            }
        }
        
        public static string IDS_RDP_DISCONNECT_MSG_OTHERS {
            get {
                return ResourceManager.GetString("IDS_RDP_DISCONNECT_MSG_OTHERS", resourceCulture);
            }
        }
        
        public static string IDS_RDP_DISCONNECT_MSG_PERMISSION_DENIED {
            get {
                return ResourceManager.GetString("IDS_RDP_DISCONNECT_MSG_PERMISSION_DENIED", resourceCulture);
            }
        }
        
        public static string IDS_RDP_DISCONNECT_MSG_WRONG_PASSWORD {
            get {
                return ResourceManager.GetString("IDS_RDP_DISCONNECT_MSG_WRONG_PASSWORD", resourceCulture);
            }
        }
        
        public static string IDS_RDP_INACTIVE_MSG1 {
            get {
                return ResourceManager.GetString("IDS_RDP_INACTIVE_MSG1", resourceCulture);
            }
        }
        
        public static string IDS_RDP_INACTIVE_MSG2 {
            get {
                return ResourceManager.GetString("IDS_RDP_INACTIVE_MSG2", resourceCulture);
            }
        }
        
        public static string IDS_RDP_MONITOR_PREFIX_NAME {
            get {
                return ResourceManager.GetString("IDS_RDP_MONITOR_PREFIX_NAME", resourceCulture);
            }
        }
        
        public static string IDS_REACH_SERVICE_FAIL_TITLE_DEF {
            get {
                return ResourceManager.GetString("IDS_REACH_SERVICE_FAIL_TITLE_DEF", resourceCulture);
            }
        }
        
        public static string IDS_REACH_SERVICE_FAIL_TITLE_NRRD {
            get {
                return ResourceManager.GetString("IDS_REACH_SERVICE_FAIL_TITLE_NRRD", resourceCulture);
            }
        }
        
        public static string IDS_RECONNECTING_S {
            get {
                return ResourceManager.GetString("IDS_RECONNECTING_S", resourceCulture);
            }
        }
        
        public static string IDS_REFRESH_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_REFRESH_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_CONTROL_DISABLED {
            get {
                return ResourceManager.GetString("IDS_REMOTE_CONTROL_DISABLED", resourceCulture);
            }
        }
        
        public static string IDS_REMOTE_PRINTING {
            get {
                return ResourceManager.GetString("IDS_REMOTE_PRINTING", resourceCulture);
            }
        }
        
        public static string IDS_REMOTEPRINT_PRINTING {
            get {
                return ResourceManager.GetString("IDS_REMOTEPRINT_PRINTING", resourceCulture);
            }
        }
        
        public static string IDS_RMM_AUTH_WRONG_PASSWORD {
            get {
                return ResourceManager.GetString("IDS_RMM_AUTH_WRONG_PASSWORD", resourceCulture);
            }
        }
        
        public static string IDS_RMM_SESSION_NOT_EXIST {
            get {
                return ResourceManager.GetString("IDS_RMM_SESSION_NOT_EXIST", resourceCulture);
            }
        }
        
        public static string IDS_RMPRT_ERR_UNSUPPORT_DESC {
            get {
                return ResourceManager.GetString("IDS_RMPRT_ERR_UNSUPPORT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_RMPRT_ERR_UNSUPPORT_LINK {
            get {
                return ResourceManager.GetString("IDS_RMPRT_ERR_UNSUPPORT_LINK", resourceCulture);
            }
        }
        
        public static string IDS_RMPRT_ERR_UNSUPPORT_TTL {
            get {
                return ResourceManager.GetString("IDS_RMPRT_ERR_UNSUPPORT_TTL", resourceCulture);
            }
        }
        
        public static string IDS_RMPRT_SAVE {
            get {
                return ResourceManager.GetString("IDS_RMPRT_SAVE", resourceCulture);
            }
        }
        
        public static string IDS_SEARCH_FILTER {
            get {
                return ResourceManager.GetString("IDS_SEARCH_FILTER", resourceCulture);
            }
        }
        
        public static string IDS_SEARCH_FILTER_BY {
            get {
                return ResourceManager.GetString("IDS_SEARCH_FILTER_BY", resourceCulture);
            }
        }
        
        public static string IDS_SEARCH_FILTER_GROUP_NAME {
            get {
                return ResourceManager.GetString("IDS_SEARCH_FILTER_GROUP_NAME", resourceCulture);
            }
        }
        
        public static string IDS_SEARCH_FILTER_IP {
            get {
                return ResourceManager.GetString("IDS_SEARCH_FILTER_IP", resourceCulture);
            }
        }
        
        public static string IDS_SEARCH_FILTER_NOT_SHOWN {
            get {
                return ResourceManager.GetString("IDS_SEARCH_FILTER_NOT_SHOWN", resourceCulture);
            }
        }
        
        public static string IDS_SEARCH_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_SEARCH_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_SEARCHBOX_NOT_IN_GROUP {
            get {
                return ResourceManager.GetString("IDS_SEARCHBOX_NOT_IN_GROUP", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_DESC {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_FAILED {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_FAILED", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_LAST_NUMBER {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_LAST_NUMBER", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_SEND {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_SEND", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_SUCCESS_DEF {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_SUCCESS_DEF", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_SUCCESS_NRRD {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_SUCCESS_NRRD", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_SUPPORT_HL {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_SUPPORT_HL", resourceCulture);
            }
        }
        
        public static string IDS_SENDLOG_TITLE {
            get {
                return ResourceManager.GetString("IDS_SENDLOG_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_SERVER_NOTIFICATION {
            get {
                return ResourceManager.GetString("IDS_SERVER_NOTIFICATION", resourceCulture);
            }
        }
        
        public static string IDS_SERVICE_DESK_CONSOLE_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_SERVICE_DESK_CONSOLE_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_CAPTION_TMM_MNTR {
            get {
                return ResourceManager.GetString("IDS_SESSION_CAPTION_TMM_MNTR", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_IDLE_BTN_OK {
            get {
                return ResourceManager.GetString("IDS_SESSION_IDLE_BTN_OK", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_IDLE_CONTENT {
            get {
                return ResourceManager.GetString("IDS_SESSION_IDLE_CONTENT", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_IDLE_TERMINATED_TITLE {
            get {
                return ResourceManager.GetString("IDS_SESSION_IDLE_TERMINATED_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_BTN_CLOSE {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_BTN_CLOSE", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_BTN_UPDATE {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_BTN_UPDATE", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_NOTES_HINT {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_NOTES_HINT", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_SUBJECT_HINT {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_SUBJECT_HINT", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_TXT_CAPTION {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_TXT_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_TXT_NOTES_HEADER {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_TXT_NOTES_HEADER", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_TXT_SUBJECT_HEADER {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_TXT_SUBJECT_HEADER", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_NOTE_WORD_LIMIT {
            get {
                return ResourceManager.GetString("IDS_SESSION_NOTE_WORD_LIMIT", resourceCulture);
            }
        }
        
        public static string IDS_SESSION_RECORDING {
            get {
                return ResourceManager.GetString("IDS_SESSION_RECORDING", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_AUTORECORDING {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_AUTORECORDING", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_MAIN {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_MAIN", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_SIZELIMIT {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_SIZELIMIT", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_STORAGEPATH {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_STORAGEPATH", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_TEAM_ON {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_TEAM_ON", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_TEAM_ON_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_TEAM_ON_DEFAULT", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_TEAM_ON_LOCAL {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_TEAM_ON_LOCAL", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_TEAM_SIZE_UNIT {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_TEAM_SIZE_UNIT", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONRECORDING_UNLIMITITED_SIZE {
            get {
                return ResourceManager.GetString("IDS_SESSIONRECORDING_UNLIMITITED_SIZE", resourceCulture);
            }
        }
        
        public static string IDS_SESSIONS_LIMIT {
            get {
                return ResourceManager.GetString("IDS_SESSIONS_LIMIT", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_BUY {
            get {
                return ResourceManager.GetString("IDS_SETTING_BUY", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_LEGACY_MODE {
            get {
                return ResourceManager.GetString("IDS_SETTING_LEGACY_MODE", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_DISABLED {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_DISABLED", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_DOWNLOAD_FALIED {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_DOWNLOAD_FALIED", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_GUEST_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_GUEST_ACCOUNT", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_INSESSION {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_INSESSION", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_INSESSION_PAST {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_INSESSION_PAST", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_INSTALL_FALIED {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_INSTALL_FALIED", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_LAST_FAILED_TTL {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_LAST_FAILED_TTL", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_OFFLINE {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_OFFLINE", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_PRELOGIN {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_PRELOGIN", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_PRELOGIN_PAST {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_PRELOGIN_PAST", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_SCHEDULED {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_SCHEDULED", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_SCHEDULED_TTL {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_SCHEDULED_TTL", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_UNDEFINED {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_UNDEFINED", resourceCulture);
            }
        }
        
        public static string IDS_SETTING_SRS_UPGRADE_VERSION {
            get {
                return ResourceManager.GetString("IDS_SETTING_SRS_UPGRADE_VERSION", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_EXIT {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_EXIT", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_HOST {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_HOST", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_LINK {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_LINK", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_AGENT_FOLDER_MISSING {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_AGENT_FOLDER_MISSING", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_AGENT_PROCESS_MISSING {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_AGENT_PROCESS_MISSING", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_DISABLED_BY_ADMIN {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_DISABLED_BY_ADMIN", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_MAX_VIEWERS {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_MAX_VIEWERS", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_NOT_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_NOT_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_NOT_SUPPORT_HL {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_NOT_SUPPORT_HL", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_MSG_OS_NOT_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_MSG_OS_NOT_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_PAUSE {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_PAUSE", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_START {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_START", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_SWITCH_MONITOR {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_SWITCH_MONITOR", resourceCulture);
            }
        }
        
        public static string IDS_SHARESCREEN_VIEWERS {
            get {
                return ResourceManager.GetString("IDS_SHARESCREEN_VIEWERS", resourceCulture);
            }
        }
        
        public static string IDS_SIGNUP_STB_LINK {
            get {
                return ResourceManager.GetString("IDS_SIGNUP_STB_LINK", resourceCulture);
            }
        }
        
        public static string IDS_SOP_FEATURE_UNAVAILABLE {
            get {
                return ResourceManager.GetString("IDS_SOP_FEATURE_UNAVAILABLE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_AR_BETA_INVITATION_HL {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_BETA_INVITATION_HL", resourceCulture);
            }
        }
    }
}
