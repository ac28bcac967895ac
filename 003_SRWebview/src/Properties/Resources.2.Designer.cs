namespace SRWebview.Properties {
    public partial class Resources {
        
        public static string IDS_DLG_OPT_GEN_TXT_PRINT_SCREEN_DESC {
            get {
                return ResourceManager.GetString("IDS_DLG_OPT_GEN_TXT_PRINT_SCREEN_DESC", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_BTN_FILL {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_BTN_FILL", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_CAPTION {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_CAPTION", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_LIST_COL_COMPUTER_NAME {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_LIST_COL_COMPUTER_NAME", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_LIST_COL_NOTE {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_LIST_COL_NOTE", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_LIST_COL_OS_DOMAIN {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_LIST_COL_OS_DOMAIN", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_LIST_COL_TITLE {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_LIST_COL_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_LIST_COL_USER_NAME {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_LIST_COL_USER_NAME", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_MSGBOX_ERR_DEFAULT {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_MSGBOX_ERR_DEFAULT", resourceCulture);
            }
        }
        
        public static string IDS_DLG_SP_VAULT_TITLE {
            get {
                return ResourceManager.GetString("IDS_DLG_SP_VAULT_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_DLG_TXT_ERROR {
            get {
                return ResourceManager.GetString("IDS_DLG_TXT_ERROR", resourceCulture);
            }
        }

        public static string IDS_DROID_PERMISSION_ON_MSG1 {
            get {
                return ResourceManager.GetString("IDS_DROID_PERMISSION_ON_MSG1", resourceCulture);
            }
        }
        
        public static string IDS_DROID_PERMISSION_ON_MSG2 {
            get {
                return ResourceManager.GetString("IDS_DROID_PERMISSION_ON_MSG2", resourceCulture);
            }
        }
        
        public static string IDS_EDIT_COMPUTER_NAME_DESC {
            get {
                return ResourceManager.GetString("IDS_EDIT_COMPUTER_NAME_DESC", resourceCulture);
            }
        }
        
        public static string IDS_EDIT_COMPUTER_NAME_DLG_DESC {
            get {
                return ResourceManager.GetString("IDS_EDIT_COMPUTER_NAME_DLG_DESC", resourceCulture);
            }
        }
        
        public static string IDS_EDIT_COMPUTER_NAME_TTL {
            get {
                return ResourceManager.GetString("IDS_EDIT_COMPUTER_NAME_TTL", resourceCulture);
            }
        }
        
        public static string IDS_EDIT_NOTE_HINT {
            get {
                return ResourceManager.GetString("IDS_EDIT_NOTE_HINT", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_ADD_SRS {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_ADD_SRS", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_DEF {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_DEF", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_FAVORITES {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_FAVORITES", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_HL {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_HL", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_SCHEDULED {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_SCHEDULED", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_STE {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_STE", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_STE_GET {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_STE_GET", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_STE_GET_HL {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_STE_GET_HL", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_STE_INST {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_STE_INST", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_DESC_STE_LOGIN {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_STE_LOGIN", resourceCulture);
            }
        }

        public static string IDS_EMPTYLIST_DESC_STEOP {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_DESC_STEOP", resourceCulture);
            }
        }

        public static string IDS_EMPTYLIST_MEMBER_DESC {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_MEMBER_DESC", resourceCulture);
            }
        }

        public static string IDS_EMPTYLIST_MY_CALENDER {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_MY_CALENDER", resourceCulture);
            }
        }
        
        public static string IDS_EMPTYLIST_TTL {
            get {
                return ResourceManager.GetString("IDS_EMPTYLIST_TTL", resourceCulture);
            }
        }
        
        public static string IDS_ERR_AUTH_FAIL {
            get {
                return ResourceManager.GetString("IDS_ERR_AUTH_FAIL", resourceCulture);
            }
        }
        
        public static string IDS_ERR_AUTH_OSC_ACCOUNT_LOCKED_OUT {
            get {
                return ResourceManager.GetString("IDS_ERR_AUTH_OSC_ACCOUNT_LOCKED_OUT", resourceCulture);
            }
        }
        
        public static string IDS_ERR_AUTH_OSC_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_ERR_AUTH_OSC_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_ERR_CONNECTION_LOST {
            get {
                return ResourceManager.GetString("IDS_ERR_CONNECTION_LOST", resourceCulture);
            }
        }
        
        public static string IDS_ERROR_TEAM_BLOCKED {
            get {
                return ResourceManager.GetString("IDS_ERROR_TEAM_BLOCKED", resourceCulture);
            }
        }
        
        public static string IDS_ERROR_TEAM_CONFLICT {
            get {
                return ResourceManager.GetString("IDS_ERROR_TEAM_CONFLICT", resourceCulture);
            }
        }
        
        public static string IDS_FEATURE_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_FEATURE_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_FEATURE_NEVER_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_FEATURE_NEVER_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_FEATURE_NOT_EXPIRED_YET {
            get {
                return ResourceManager.GetString("IDS_FEATURE_NOT_EXPIRED_YET", resourceCulture);
            }
        }
        
        public static string IDS_FEATURE_VALID_SBA_SUBSCRIPTION {
            get {
                return ResourceManager.GetString("IDS_FEATURE_VALID_SBA_SUBSCRIPTION", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_DESC {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_DESC", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_EMAIL_SUBJECT_DEF {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_EMAIL_SUBJECT_DEF", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_EMAIL_SUBJECT_NRRD {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_EMAIL_SUBJECT_NRRD", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_EMAIL_SUBJECT_STP {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_EMAIL_SUBJECT_STP", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_SEND {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_SEND", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_SUPPORT", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_TICKET {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_TICKET", resourceCulture);
            }
        }
        
        public static string IDS_FEEDBACK_TITLE {
            get {
                return ResourceManager.GetString("IDS_FEEDBACK_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_FILE_CAPTION_ALIVE {
            get {
                return ResourceManager.GetString("IDS_FILE_CAPTION_ALIVE", resourceCulture);
            }
        }
        
        public static string IDS_FILE_CAPTION_DEAD {
            get {
                return ResourceManager.GetString("IDS_FILE_CAPTION_DEAD", resourceCulture);
            }
        }
        
        public static string IDS_FILE_CONFIRM_CLOSE_SESSION {
            get {
                return ResourceManager.GetString("IDS_FILE_CONFIRM_CLOSE_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_FILE_ERR_AUTH_FAIL {
            get {
                return ResourceManager.GetString("IDS_FILE_ERR_AUTH_FAIL", resourceCulture);
            }
        }
        
        public static string IDS_FILE_FIELD_MODIFYTIME {
            get {
                return ResourceManager.GetString("IDS_FILE_FIELD_MODIFYTIME", resourceCulture);
            }
        }
        
        public static string IDS_FILE_FIELD_NAME {
            get {
                return ResourceManager.GetString("IDS_FILE_FIELD_NAME", resourceCulture);
            }
        }
        
        public static string IDS_FILE_FIELD_SIZE {
            get {
                return ResourceManager.GetString("IDS_FILE_FIELD_SIZE", resourceCulture);
            }
        }
        
        public static string IDS_FILE_FIELD_TYPE {
            get {
                return ResourceManager.GetString("IDS_FILE_FIELD_TYPE", resourceCulture);
            }
        }
        
        public static string IDS_FILE_STATUS_ERR_PRELOGIN {
            get {
                return ResourceManager.GetString("IDS_FILE_STATUS_ERR_PRELOGIN", resourceCulture);
            }
        }
        
        public static string IDS_FILE_STATUS_SYS_CLOSED {
            get {
                return ResourceManager.GetString("IDS_FILE_STATUS_SYS_CLOSED", resourceCulture);
            }
        }
        
        public static string IDS_FILE_STATUS_SYS_ONLINE {
            get {
                return ResourceManager.GetString("IDS_FILE_STATUS_SYS_ONLINE", resourceCulture);
            }
        }
        
        public static string IDS_FILE_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_FILE_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_FILE_TOOLTIP_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_FILE_TOOLTIP_DISCONNECT", resourceCulture);
            }
        }
        
        public static string IDS_FILE_TOOLTIP_RECONNECT {
            get {
                return ResourceManager.GetString("IDS_FILE_TOOLTIP_RECONNECT", resourceCulture);
            }
        }
        
        public static string IDS_FILE_TRANSFER_BTN_HINT_DISABLE_HIDDEN_FILES {
            get {
                return ResourceManager.GetString("IDS_FILE_TRANSFER_BTN_HINT_DISABLE_HIDDEN_FILES", resourceCulture);
            }
        }
        
        public static string IDS_FILE_TRANSFER_BTN_HINT_ENABLE_HIDDEN_FILES {
            get {
                return ResourceManager.GetString("IDS_FILE_TRANSFER_BTN_HINT_ENABLE_HIDDEN_FILES", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_BACKWARD {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_BACKWARD", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_CAPTION_DEL {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_CAPTION_DEL", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_COMPUTER_LC {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_COMPUTER_LC", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_COMPUTER_RM {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_COMPUTER_RM", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_CREATE_FOLDER_DESC {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_CREATE_FOLDER_DESC", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_DELETE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_DELETE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_DIRECTION_LIMITED {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_DIRECTION_LIMITED", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_DOWNLOAD {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_DOWNLOAD", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_FIELD_MODIFYTIME {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_FIELD_MODIFYTIME", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_FIELD_NAME {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_FIELD_NAME", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_FIELD_SIZE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_FIELD_SIZE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_FIELD_TYPE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_FIELD_TYPE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_HOME {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_HOME", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_LOG_NORMAL {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_LOG_NORMAL", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_LOG_TRANS {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_LOG_TRANS", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_LOG_TTL {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_LOG_TTL", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_4GFILESIZE_DESC {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_4GFILESIZE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_4GFILESIZE_TTL {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_4GFILESIZE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_ABORT {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_ABORT", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_ABORT_TITLE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_ABORT_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_APPLY {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_APPLY", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_CANCELLING {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_CANCELLING", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_DEL {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_DEL", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_DEL_MULTI {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_DEL_MULTI", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_DISABLE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_DISABLE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_DISABLE_MEETING {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_DISABLE_MEETING", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_LOGIN_REQ {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_LOGIN_REQ", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_OVERWRITE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_OVERWRITE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_MSG_WAIT_HB {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_MSG_WAIT_HB", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_NEWFOLDER {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_NEWFOLDER", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_PRINT {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_PRINT", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_REFRESH {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_REFRESH", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_SEL_INFO {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_SEL_INFO", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_SEL_INFOS {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_SEL_INFOS", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TITLE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TITLE_FOLDER {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TITLE_FOLDER", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CALCULATING {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CALCULATING", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CALCULATING_FMT {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CALCULATING_FMT", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_CALCULATE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_CALCULATE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_FILES {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_FILES", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_HOUR {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_HOUR", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_MINUTE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_MINUTE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_REMAIN {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_REMAIN", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_SECOND {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_SECOND", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_CONTENT_SPEED {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_CONTENT_SPEED", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_DOWNLOAD {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_DOWNLOAD", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_PROC_DIR {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_PROC_DIR", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_TITLE {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_TRS_UPLOAD {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_TRS_UPLOAD", resourceCulture);
            }
        }
        
        public static string IDS_FILEMGR_UPLOAD {
            get {
                return ResourceManager.GetString("IDS_FILEMGR_UPLOAD", resourceCulture);
            }
        }
        
        public static string IDS_FM_MSG_FEAT_NOT_SUPPORT_DEF {
            get {
                return ResourceManager.GetString("IDS_FM_MSG_FEAT_NOT_SUPPORT_DEF", resourceCulture);
            }
        }
        
        public static string IDS_FM_MSG_FEAT_NOT_SUPPORT_OEM {
            get {
                return ResourceManager.GetString("IDS_FM_MSG_FEAT_NOT_SUPPORT_OEM", resourceCulture);
            }
        }
        
        public static string IDS_FM_MSG_OPERATION_ERR {
            get {
                return ResourceManager.GetString("IDS_FM_MSG_OPERATION_ERR", resourceCulture);
            }
        }
        
        public static string IDS_FORGET_PWD_S4B {
            get {
                return ResourceManager.GetString("IDS_FORGET_PWD_S4B", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_HEADER {
            get {
                return ResourceManager.GetString("IDS_FORPWD_HEADER", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_INFO_STE {
            get {
                return ResourceManager.GetString("IDS_FORPWD_INFO_STE", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_INFO_STP {
            get {
                return ResourceManager.GetString("IDS_FORPWD_INFO_STP", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_NO_ACCOUNT_MSG {
            get {
                return ResourceManager.GetString("IDS_FORPWD_NO_ACCOUNT_MSG", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_SEND_NG_TITLE {
            get {
                return ResourceManager.GetString("IDS_FORPWD_SEND_NG_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_SEND_OK_MSG {
            get {
                return ResourceManager.GetString("IDS_FORPWD_SEND_OK_MSG", resourceCulture);
            }
        }
        
        public static string IDS_FORPWD_SEND_OK_TITLE {
            get {
                return ResourceManager.GetString("IDS_FORPWD_SEND_OK_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_FREEMIUM_SUBJECT {
            get {
                return ResourceManager.GetString("IDS_FREEMIUM_SUBJECT", resourceCulture);
            }
        }
        
        public static string IDS_FREEMIUM_USER {
            get {
                return ResourceManager.GetString("IDS_FREEMIUM_USER", resourceCulture);
            }
        }
        
        public static string IDS_GOBACK {
            get {
                return ResourceManager.GetString("IDS_GOBACK", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_ASSIGN_TTL {
            get {
                return ResourceManager.GetString("IDS_GROUP_ASSIGN_TTL", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_CREATE_TTL {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_CREATE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_DELETE_DESC {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_DELETE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_DELETE_TTL {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_DELETE_TTL", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_DESC {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_MENU_CREATE {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_MENU_CREATE", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_MENU_DELETE {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_MENU_DELETE", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_MENU_MODIFY {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_MENU_MODIFY", resourceCulture);
            }
        }
        
        public static string IDS_GROUP_EDIT_MODIFY_TTL {
            get {
                return ResourceManager.GetString("IDS_GROUP_EDIT_MODIFY_TTL", resourceCulture);
            }
        }
        
        public static string IDS_IAP_AAP_DESC {
            get {
                return ResourceManager.GetString("IDS_IAP_AAP_DESC", resourceCulture);
            }
        }
        
        public static string IDS_IAP_AAP_HEADER {
            get {
                return ResourceManager.GetString("IDS_IAP_AAP_HEADER", resourceCulture);
            }
        }
        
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
    }
}
