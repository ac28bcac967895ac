namespace SRWebview.Properties {
    public partial class Resources {
        
        public static string IDS_SOS_INVITATION_STATUS_ACTIVE {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_STATUS_ACTIVE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_STATUS_CLOSED {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_STATUS_CLOSED", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_STATUS_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_STATUS_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_STATUS_IN_QUEUE {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_STATUS_IN_QUEUE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_STATUS_ON_HOLD {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_STATUS_ON_HOLD", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_STATUS_WAITING {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_STATUS_WAITING", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_FORM {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_FORM", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_COPIED {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_COPIED", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_COPY {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_COPY", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_PINCODE_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_PINCODE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_TAB_LINK {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_TAB_LINK", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_TAB_PINCODE {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_TAB_PINCODE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_SUPPORT_SESSION_TITLE {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_SUPPORT_SESSION_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TAKE {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TAKE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSCRIPT {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSCRIPT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSCRIPT_DLG_BTN_SEND {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSCRIPT_DLG_BTN_SEND", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSCRIPT_DLG_SHOW_COMMENT {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSCRIPT_DLG_SHOW_COMMENT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSCRIPT_DLG_TXT_CHATMSG_HINT {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSCRIPT_DLG_TXT_CHATMSG_HINT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSCRIPT_ERROR_RETRIVING_LOGS {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSCRIPT_ERROR_RETRIVING_LOGS", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSER_SS {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSER_SS", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSER_SS_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSER_SS_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_TRANSFER {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_TRANSFER", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITATION_UNATTENDED_ACCESS {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITATION_UNATTENDED_ACCESS", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_COPY {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_COPY", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MAIL_SUBJECT_DEF {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MAIL_SUBJECT_DEF", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MAIL_SUBJECT_NRRD {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MAIL_SUBJECT_NRRD", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MSG_DOWNLOAD {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MSG_DOWNLOAD", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MSG_FIN {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MSG_FIN", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MSG_HI {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MSG_HI", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MSG_SOS_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MSG_SOS_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_MSG_SOS_DESC_STEOP {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_MSG_SOS_DESC_STEOP", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_SAVE {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_SAVE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_SEND {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_SEND", resourceCulture);
            }
        }
        
        public static string IDS_SOS_INVITE_USER {
            get {
                return ResourceManager.GetString("IDS_SOS_INVITE_USER", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_CLOSE_CAP {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_CLOSE_CAP", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_CLOSE_TXT {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_CLOSE_TXT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_COPYSESSIONLINK_CAP {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_COPYSESSIONLINK_CAP", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_COPYSESSIONLINK_TXT {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_COPYSESSIONLINK_TXT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_DELETE_CAP {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_DELETE_CAP", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_DELETE_TXT {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_DELETE_TXT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_RELEASE_CAP {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_RELEASE_CAP", resourceCulture);
            }
        }
        
        public static string IDS_SOS_MSG_RELEASE_TXT {
            get {
                return ResourceManager.GetString("IDS_SOS_MSG_RELEASE_TXT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_NON_COMMERCIAL {
            get {
                return ResourceManager.GetString("IDS_SOS_NON_COMMERCIAL", resourceCulture);
            }
        }
        
        public static string IDS_SOS_NON_COMMERCIAL_HL {
            get {
                return ResourceManager.GetString("IDS_SOS_NON_COMMERCIAL_HL", resourceCulture);
            }
        }
        
        public static string IDS_SOS_POPUP_CONNECTION_MANAGER {
            get {
                return ResourceManager.GetString("IDS_SOS_POPUP_CONNECTION_MANAGER", resourceCulture);
            }
        }
        
        public static string IDS_SOS_POPUP_INVITE_USER {
            get {
                return ResourceManager.GetString("IDS_SOS_POPUP_INVITE_USER", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SELECT_ADMIN_MODE_CONNECT_DIRECTLY {
            get {
                return ResourceManager.GetString("IDS_SOS_SELECT_ADMIN_MODE_CONNECT_DIRECTLY", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SELECT_ADMIN_MODE_INPUT_BY_REMOTE_USER {
            get {
                return ResourceManager.GetString("IDS_SOS_SELECT_ADMIN_MODE_INPUT_BY_REMOTE_USER", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SELECT_ADMIN_MODE_INPUT_BY_TECH {
            get {
                return ResourceManager.GetString("IDS_SOS_SELECT_ADMIN_MODE_INPUT_BY_TECH", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SELECT_CONNECT_OSC_MODE_CAP {
            get {
                return ResourceManager.GetString("IDS_SOS_SELECT_CONNECT_OSC_MODE_CAP", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SERVICE_DESK {
            get {
                return ResourceManager.GetString("IDS_SOS_SERVICE_DESK", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SESSION_NOT_EXIST {
            get {
                return ResourceManager.GetString("IDS_SOS_SESSION_NOT_EXIST", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SESSION_REMOVED {
            get {
                return ResourceManager.GetString("IDS_SOS_SESSION_REMOVED", resourceCulture);
            }
        }
        
        public static string IDS_SOS_SESSION_WINDOWS_TITLE {
            get {
                return ResourceManager.GetString("IDS_SOS_SESSION_WINDOWS_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TEXT_ASSIGNEE_YOU {
            get {
                return ResourceManager.GetString("IDS_SOS_TEXT_ASSIGNEE_YOU", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TEXT_SUSPENDED {
            get {
                return ResourceManager.GetString("IDS_SOS_TEXT_SUSPENDED", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TTL_LIMITED_PRIVILIEGE {
            get {
                return ResourceManager.GetString("IDS_SOS_TTL_LIMITED_PRIVILIEGE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TTL_SYSTEM_PRIVILIEGE {
            get {
                return ResourceManager.GetString("IDS_SOS_TTL_SYSTEM_PRIVILIEGE", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TXT_CC_APPLICATION_NAME_LIMITATION {
            get {
                return ResourceManager.GetString("IDS_SOS_TXT_CC_APPLICATION_NAME_LIMITATION", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TXT_EDT_APPLICATION_NAME_HINT {
            get {
                return ResourceManager.GetString("IDS_SOS_TXT_EDT_APPLICATION_NAME_HINT", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TXT_HINT_OPTIONAL {
            get {
                return ResourceManager.GetString("IDS_SOS_TXT_HINT_OPTIONAL", resourceCulture);
            }
        }
        
        public static string IDS_SOS_TXT_HINT_SOS_CALL_NAME {
            get {
                return ResourceManager.GetString("IDS_SOS_TXT_HINT_SOS_CALL_NAME", resourceCulture);
            }
        }
        
        public static string IDS_SOS_UAC_LOCK_MSG1 {
            get {
                return ResourceManager.GetString("IDS_SOS_UAC_LOCK_MSG1", resourceCulture);
            }
        }
        
        public static string IDS_SOS_UAC_LOCK_MSG2 {
            get {
                return ResourceManager.GetString("IDS_SOS_UAC_LOCK_MSG2", resourceCulture);
            }
        }
        
        public static string IDS_SOS_UNASSIGNED {
            get {
                return ResourceManager.GetString("IDS_SOS_UNASSIGNED", resourceCulture);
            }
        }
        
        public static string IDS_SOS_UNSAVE_COMMENT_BTN_DISCARD {
            get {
                return ResourceManager.GetString("IDS_SOS_UNSAVE_COMMENT_BTN_DISCARD", resourceCulture);
            }
        }
        
        public static string IDS_SOS_UNSAVE_COMMENT_TXT_DESC {
            get {
                return ResourceManager.GetString("IDS_SOS_UNSAVE_COMMENT_TXT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_SOS_UNSAVE_COMMENT_TXT_TITLE {
            get {
                return ResourceManager.GetString("IDS_SOS_UNSAVE_COMMENT_TXT_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_CLEAR_OSC {
            get {
                return ResourceManager.GetString("IDS_SRVSET_CLEAR_OSC", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_COMPUTERINFO {
            get {
                return ResourceManager.GetString("IDS_SRVSET_COMPUTERINFO", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_CONNECT_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_CONNECT_OPTIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_DELETE_COMPUTER {
            get {
                return ResourceManager.GetString("IDS_SRVSET_DELETE_COMPUTER", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_DEV_NAME {
            get {
                return ResourceManager.GetString("IDS_SRVSET_DEV_NAME", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_DISCONNECT {
            get {
                return ResourceManager.GetString("IDS_SRVSET_DISCONNECT", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_IP {
            get {
                return ResourceManager.GetString("IDS_SRVSET_IP", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_CHAT_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_CHAT_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_CMPT_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_CMPT_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_DIAGNOSIS_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_DIAGNOSIS_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_FILE_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_FILE_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_PREMIUM_TOOL_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_PREMIUM_TOOL_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_REMOTE_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_REMOTE_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_SESSION_NEVER {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_SESSION_NEVER", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LAST_SSH_SESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LAST_SSH_SESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_LOGGED_IN_USER_NA {
            get {
                return ResourceManager.GetString("IDS_SRVSET_LOGGED_IN_USER_NA", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_OS_LOGON {
            get {
                return ResourceManager.GetString("IDS_SRVSET_OS_LOGON", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_OS_LOGON_NA {
            get {
                return ResourceManager.GetString("IDS_SRVSET_OS_LOGON_NA", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_OS_VERSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_OS_VERSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_PRIVATE_IP {
            get {
                return ResourceManager.GetString("IDS_SRVSET_PRIVATE_IP", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_QUIC {
            get {
                return ResourceManager.GetString("IDS_SRVSET_QUIC", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_QUIC_INCOMPATIBLE_SRC {
            get {
                return ResourceManager.GetString("IDS_SRVSET_QUIC_INCOMPATIBLE_SRC", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_QUIC_INCOMPATIBLE_SRS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_QUIC_INCOMPATIBLE_SRS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_REBOOT {
            get {
                return ResourceManager.GetString("IDS_SRVSET_REBOOT", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_REBOOT_CMP_RESTART {
            get {
                return ResourceManager.GetString("IDS_SRVSET_REBOOT_CMP_RESTART", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_REBOOT_SAFEMODE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_REBOOT_SAFEMODE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_REBOOT_SRS_RESTART {
            get {
                return ResourceManager.GetString("IDS_SRVSET_REBOOT_SRS_RESTART", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_RESOLUTION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_RESOLUTION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_RESOLUTION_BEST_FIT {
            get {
                return ResourceManager.GetString("IDS_SRVSET_RESOLUTION_BEST_FIT", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_RESOLUTION_NATIVE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_RESOLUTION_NATIVE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_RESOLUTION_RDP_MY_MON {
            get {
                return ResourceManager.GetString("IDS_SRVSET_RESOLUTION_RDP_MY_MON", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_ACTIVE_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_ACTIVE_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_CHAT_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_CHAT_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_CMPT_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_CMPT_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_DIAGNOSIS_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_DIAGNOSIS_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_FILE_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_FILE_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_INSESSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_INSESSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_OFFLINE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_OFFLINE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_OFFLINE_SINCE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_OFFLINE_SINCE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_ONLINE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_ONLINE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_ONLINE_SINCE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_ONLINE_SINCE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_PREMIUM_TOOL_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_PREMIUM_TOOL_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_REMOTE_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_REMOTE_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_STATUS_SSH_SESSIONS {
            get {
                return ResourceManager.GetString("IDS_SRVSET_STATUS_SSH_SESSIONS", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_TITLE {
            get {
                return ResourceManager.GetString("IDS_SRVSET_TITLE", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY_ACTIVENOW {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY_ACTIVENOW", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY_FOR_N_DAY {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY_FOR_N_DAY", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY_FOR_N_HOUR {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY_FOR_N_HOUR", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY_FOR_N_MIN {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY_FOR_N_MIN", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY_NA {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY_NA", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_USER_ACTIVITY_UPDATESTREAMER {
            get {
                return ResourceManager.GetString("IDS_SRVSET_USER_ACTIVITY_UPDATESTREAMER", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_VERSION {
            get {
                return ResourceManager.GetString("IDS_SRVSET_VERSION", resourceCulture);
            }
        }
        
        public static string IDS_SRVSET_WAKEUP {
            get {
                return ResourceManager.GetString("IDS_SRVSET_WAKEUP", resourceCulture);
            }
        }
        
        public static string IDS_SSH_TOOLTIP {
            get {
                return ResourceManager.GetString("IDS_SSH_TOOLTIP", resourceCulture);
            }
        }
        
        public static string IDS_SSL_WARNING {
            get {
                return ResourceManager.GetString("IDS_SSL_WARNING", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_ERR_BUSY {
            get {
                return ResourceManager.GetString("IDS_STATUS_ERR_BUSY", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_ERR_COMMON {
            get {
                return ResourceManager.GetString("IDS_STATUS_ERR_COMMON", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_ERR_COMMON_TTL {
            get {
                return ResourceManager.GetString("IDS_STATUS_ERR_COMMON_TTL", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_ERR_PRELOGIN {
            get {
                return ResourceManager.GetString("IDS_STATUS_ERR_PRELOGIN", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_SYS_CLOSED {
            get {
                return ResourceManager.GetString("IDS_STATUS_SYS_CLOSED", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_SYS_ONLINE {
            get {
                return ResourceManager.GetString("IDS_STATUS_SYS_ONLINE", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_SYS_START {
            get {
                return ResourceManager.GetString("IDS_STATUS_SYS_START", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_SYS_START_CHAT {
            get {
                return ResourceManager.GetString("IDS_STATUS_SYS_START_CHAT", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_SYS_START_CMPT {
            get {
                return ResourceManager.GetString("IDS_STATUS_SYS_START_CMPT", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_TRS_CANCEL {
            get {
                return ResourceManager.GetString("IDS_STATUS_TRS_CANCEL", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_TRS_COMPLETE {
            get {
                return ResourceManager.GetString("IDS_STATUS_TRS_COMPLETE", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_TRS_FAIL {
            get {
                return ResourceManager.GetString("IDS_STATUS_TRS_FAIL", resourceCulture);
            }
        }
        
        public static string IDS_STATUS_TRS_START {
            get {
                return ResourceManager.GetString("IDS_STATUS_TRS_START", resourceCulture);
            }
        }
        
        public static string IDS_SUBGROUP_ALL_BUSY {
            get {
                return ResourceManager.GetString("IDS_SUBGROUP_ALL_BUSY", resourceCulture);
            }
        }
        
        public static string IDS_SUBGROUP_AVAILABLE_SERVER {
            get {
                return ResourceManager.GetString("IDS_SUBGROUP_AVAILABLE_SERVER", resourceCulture);
            }
        }
        
        public static string IDS_SWITCH_TEAM {
            get {
                return ResourceManager.GetString("IDS_SWITCH_TEAM", resourceCulture);
            }
        }
        
        public static string IDS_SYSTRAY_CLOSE {
            get {
                return ResourceManager.GetString("IDS_SYSTRAY_CLOSE", resourceCulture);
            }
        }
        
        public static string IDS_SYSTRAY_OPEN {
            get {
                return ResourceManager.GetString("IDS_SYSTRAY_OPEN", resourceCulture);
            }
        }
        
        public static string IDS_SYSTRAY_TIPS_NOT_LOGIN {
            get {
                return ResourceManager.GetString("IDS_SYSTRAY_TIPS_NOT_LOGIN", resourceCulture);
            }
        }
        
        public static string IDS_TEAM_EXPIRED {
            get {
                return ResourceManager.GetString("IDS_TEAM_EXPIRED", resourceCulture);
            }
        }
        
        public static string IDS_TEAM_LIST_STATUS {
            get {
                return ResourceManager.GetString("IDS_TEAM_LIST_STATUS", resourceCulture);
            }
        }
        
        public static string IDS_TEAM_PLAN {
            get {
                return ResourceManager.GetString("IDS_TEAM_PLAN", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_ACCOUNT", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_DISP_NAME {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_DISP_NAME", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_MAIN {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_MAIN", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_MORE {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_MORE", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_MORE_HL {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_MORE_HL", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_NAME {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_NAME", resourceCulture);
            }
        }
        
        public static string IDS_TEAMINFO_REGION {
            get {
                return ResourceManager.GetString("IDS_TEAMINFO_REGION", resourceCulture);
            }
        }
    }
}
