namespace solmetix.Properties {
    public partial class Resources {
        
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

        public static string IDS_REMOTE_COMMAND_V2_CMD {
            get {
                return ResourceManager.GetString("IDS_REMOTE_COMMAND_V2_CMD", resourceCulture);
            }
        }

        public static string IDS_REMOTE_COMMAND_V2_POWER_SHELL {
            get {
                return ResourceManager.GetString("IDS_REMOTE_COMMAND_V2_POWER_SHELL", resourceCulture);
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

        public static string IDS_RENDERING_OPTION_D3D_RGB {
            get {
                return ResourceManager.GetString("IDS_RENDERING_OPTION_D3D_RGB", resourceCulture);
            }
        }

        public static string IDS_RENDERING_OPTION_D3D_YUV {
            get {
                return ResourceManager.GetString("IDS_RENDERING_OPTION_D3D_YUV", resourceCulture);
            }
        }
        
        public static string IDS_RENDERING_OPTION_OPTIMIZED {
            get {
                return ResourceManager.GetString("IDS_RENDERING_OPTION_OPTIMIZED", resourceCulture);
            }
        }

        public static string IDS_RENDERING_OPTION_RDP {
            get {
                return ResourceManager.GetString("IDS_RENDERING_OPTION_RDP", resourceCulture);
            }
        }

        public static string IDS_RENDERING_OPTION_SDL_RGB {
            get {
                return ResourceManager.GetString("IDS_RENDERING_OPTION_SDL_RGB", resourceCulture);
            }
        }

        public static string IDS_RENDERING_OPTION_SDL_YUV {
            get {
                return ResourceManager.GetString("IDS_RENDERING_OPTION_SDL_YUV", resourceCulture);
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

        public static string IDS_RUN_TASK_BTN_CANCEL {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_BTN_CANCEL", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_BTN_RUN {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_BTN_RUN", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_CANNOT_GET_TASK_LIST {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_CANNOT_GET_TASK_LIST", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_CANNOT_RUN {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_CANNOT_RUN", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_EMPTY_TASK_MSG {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_EMPTY_TASK_MSG", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_FAILED_TO_GET_TASK_LIST {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_FAILED_TO_GET_TASK_LIST", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_FAILED_TO_RUN_TASK {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_FAILED_TO_RUN_TASK", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_NOT_ALLOW {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_NOT_ALLOW", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_OUT_OF_RANGE {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_OUT_OF_RANGE", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_SELECT {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_SELECT", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_TASK_CREATED_BY {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_TASK_CREATED_BY", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_TASK_DESC {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_TASK_DESC", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_TASK_NAME {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_TASK_NAME", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_TASK_UPDATED_BY {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_TASK_UPDATED_BY", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_TWO_STEP_NOT_ALLOW {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_TWO_STEP_NOT_ALLOW", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_VIEW {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_VIEW", resourceCulture);
            }
        }

        public static string IDS_RUN_TASK_WEB_CONSOLE {
            get {
                return ResourceManager.GetString("IDS_RUN_TASK_WEB_CONSOLE", resourceCulture);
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
        
        public static string IDS_SLOGAN_SECURE_HIGH_PERFORMANCE {
            get {
                return ResourceManager.GetString("IDS_SLOGAN_SECURE_HIGH_PERFORMANCE", resourceCulture);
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

        public static string IDS_SOS_AR_BETA_INVITATION_MSG {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_BETA_INVITATION_MSG", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_BETA_INVITATION_TITLE {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_BETA_INVITATION_TITLE", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_BTN_CLOSE {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_BTN_CLOSE", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_BTN_ERASE_ALL {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_BTN_ERASE_ALL", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_TXT_ARROW {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_TXT_ARROW", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_TXT_CAPTION {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_TXT_CAPTION", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_TXT_ELLIPSE {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_TXT_ELLIPSE", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_TXT_EMPTY_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_TXT_EMPTY_DESC", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_TXT_LINE {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_TXT_LINE", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_LIST_TXT_TEXT {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_LIST_TXT_TEXT", resourceCulture);
            }
        }

        public static string IDS_SOS_AR_UAC_MSG {
            get {
                return ResourceManager.GetString("IDS_SOS_AR_UAC_MSG", resourceCulture);
            }
        }

        public static string IDS_SOS_BTN_REQUEST_AGAIN {
            get {
                return ResourceManager.GetString("IDS_SOS_BTN_REQUEST_AGAIN", resourceCulture);
            }
        }

        public static string IDS_SOS_BTN_REQUEST_REMOTE_PERMISSION {
            get {
                return ResourceManager.GetString("IDS_SOS_BTN_REQUEST_REMOTE_PERMISSION", resourceCulture);
            }
        }

        public static string IDS_SOS_BTN_START_REMOTE_SESSION {
            get {
                return ResourceManager.GetString("IDS_SOS_BTN_START_REMOTE_SESSION", resourceCulture);
            }
        }

        public static string IDS_SOS_CALL_BTN_TIPS {
            get {
                return ResourceManager.GetString("IDS_SOS_CALL_BTN_TIPS", resourceCulture);
            }
        }

        public static string IDS_SOS_CALL_COPY_SESSION_LINK {
            get {
                return ResourceManager.GetString("IDS_SOS_CALL_COPY_SESSION_LINK", resourceCulture);
            }
        }

        public static string IDS_SOS_CALL_LINK_COPIED_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_CALL_LINK_COPIED_DESC", resourceCulture);
            }
        }

        public static string IDS_SOS_CHANNEL_REMOVED {
            get {
                return ResourceManager.GetString("IDS_SOS_CHANNEL_REMOVED", resourceCulture);
            }
        }

        public static string IDS_SOS_CONNECT_AS_ADMIN {
            get {
                return ResourceManager.GetString("IDS_SOS_CONNECT_AS_ADMIN", resourceCulture);
            }
        }

        public static string IDS_SOS_CONNECT_AS_ADMIN_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_CONNECT_AS_ADMIN_DESC", resourceCulture);
            }
        }

        public static string IDS_SOS_CONNECT_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_SOS_CONNECT_TOOLTIP", resourceCulture);
            }
        }

        public static string IDS_SOS_CONNECT_USER {
            get {
                return ResourceManager.GetString("IDS_SOS_CONNECT_USER", resourceCulture);
            }
        }

        public static string IDS_SOS_DEFAULT_CHANNEL {
            get {
                return ResourceManager.GetString("IDS_SOS_DEFAULT_CHANNEL", resourceCulture);
            }
        }

        public static string IDS_SOS_DLG_NEW_SESSION_CLOSE_CONFIRM_CAP {
            get {
                return ResourceManager.GetString("IDS_SOS_DLG_NEW_SESSION_CLOSE_CONFIRM_CAP", resourceCulture);
            }
        }

        public static string IDS_SOS_DLG_NEW_SESSION_CLOSE_CONFIRM_TXT {
            get {
                return ResourceManager.GetString("IDS_SOS_DLG_NEW_SESSION_CLOSE_CONFIRM_TXT", resourceCulture);
            }
        }

        public static string IDS_SOS_EDIT_CUSTOMER_NAME {
            get {
                return ResourceManager.GetString("IDS_SOS_EDIT_CUSTOMER_NAME", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_1_DAY {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_1_DAY", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_1_HOUR {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_1_HOUR", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_3_DAYS {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_3_DAYS", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_30_MINS {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_30_MINS", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_7_DAYS {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_7_DAYS", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_8_HOURS {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_8_HOURS", resourceCulture);
            }
        }

        public static string IDS_SOS_EXPIRES_AT_NO_EXT {
            get {
                return ResourceManager.GetString("IDS_SOS_EXPIRES_AT_NO_EXT", resourceCulture);
            }
        }

        public static string IDS_SOS_INPUT_ID_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_INPUT_ID_DESC", resourceCulture);
            }
        }

        public static string IDS_SOS_INSTRUCTION_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_SOS_INSTRUCTION_SUPPORT", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_APPLICATION_NAME {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_APPLICATION_NAME", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_APPLICATION_NAME_HINT_DEF {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_APPLICATION_NAME_HINT_DEF", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_APPLICATION_NAME_HINT_SOP {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_APPLICATION_NAME_HINT_SOP", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_COLUMN_CREATE_DATE {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_COLUMN_CREATE_DATE", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_COLUMN_LINK {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_COLUMN_LINK", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_COLUMN_NAME {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_COLUMN_NAME", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_COLUMN_TECHNICIAN {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_COLUMN_TECHNICIAN", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_CREATE {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_CREATE", resourceCulture);
            }
        }

        public static string IDS_SOS_INV_CC_DELETE {
            get {
                return ResourceManager.GetString("IDS_SOS_INV_CC_DELETE", resourceCulture);
            }
        }
    }
}
