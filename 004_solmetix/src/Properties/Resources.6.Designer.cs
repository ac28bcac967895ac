namespace solmetix.Properties {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    public partial class Resources {
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_H265_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_H265_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS_FMT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS_FMT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_OPTIONS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_OPTIONS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_PROFILE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_PROFILE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_RENDERING_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_RENDERING_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_RENDERING_OPTION {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_RENDERING_OPTION", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CODEC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CODEC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CONTROLLED_BY_TEAM {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CONTROLLED_BY_TEAM", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_PATH {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_PATH", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_TEAM_SETTINGS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_TEAM_SETTINGS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ALLOW_SCREENSAVER {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ALLOW_SCREENSAVER", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLEAR_ALL_OSC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLEAR_ALL_OSC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_DEF {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_DEF", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_STB {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_STB", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED_HINT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED_HINT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CLOSE_MINI2_STSTRAY {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CLOSE_MINI2_STSTRAY", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CONNECT_TXT_REMOTE_PRINT_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CONNECT_TXT_REMOTE_PRINT_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CURSOR_CONTROL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CURSOR_CONTROL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_CURSOR_CONTROL_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_CURSOR_CONTROL_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_DEVICE_POSTURE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_DEVICE_POSTURE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_EDGE_PANNING {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_EDGE_PANNING", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_EDGE_PANNING_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_EDGE_PANNING_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ENABLE_CLIPBOARDSYNC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ENABLE_CLIPBOARDSYNC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_ENABLE_FULLCONTROL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ENABLE_FULLCONTROL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FEEDBACK {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FEEDBACK", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FEEDBACK_HINT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FEEDBACK_HINT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FIPS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FIPS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FIPS_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FIPS_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_ATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_DEF {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_DEF", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_STB {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_STB", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FULLCONTROL_UNATTENDED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_UNATTENDED", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_FULLCONTROL_UNATTENDED_HINT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_UNATTENDED_HINT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_GENERAL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_GENERAL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_LABS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_LABS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_MAIN {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_MAIN", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_NOT_SUPPORT_FROM_SRS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_NOT_SUPPORT_FROM_SRS", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_OPTIMIZATION {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZATION", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_OPTIMIZATION_TXT_DISABLE_HW_ACCELERATION {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZATION_TXT_DISABLE_HW_ACCELERATION", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_OPTIMIZATION_TXT_DISABLE_HW_ACCELERATION_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZATION_TXT_DISABLE_HW_ACCELERATION_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_OPTIMIZATION_TXT_PERFORMANCE_OPTION_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZATION_TXT_PERFORMANCE_OPTION_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_OPTIMIZE_NETWORK {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZE_NETWORK", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_OPTIMIZE_NETWORK_HINT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZE_NETWORK_HINT", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_PROXY {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_PROXY", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_PROXY_AUTO {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_PROXY_AUTO", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_PROXY_MANUAL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_PROXY_MANUAL", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_PROXY_NONE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_PROXY_NONE", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_PROXY_SERVER {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_PROXY_SERVER", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_PROXY_USERNAME {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_PROXY_USERNAME", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_LOCAL_CURSOR {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_LOCAL_CURSOR", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_LOCAL_REMOTE_CURSOR {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_LOCAL_REMOTE_CURSOR", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_REMOTE_CURSOR {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_REMOTE_CURSOR", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_SOLID_COLOR {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_SOLID_COLOR", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SHOW_SOLID_COLOR_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_SOLID_COLOR_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OPTIONS_SOUNDS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SOUNDS", resourceCulture);
            }
        }
        
        public static string IDS_OSC_SETTING_NOT_MATCH_PWD {
            get {
                return ResourceManager.GetString("IDS_OSC_SETTING_NOT_MATCH_PWD", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ACCOUNT {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ACCOUNT", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ACCOUNT_MAC {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ACCOUNT_MAC", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ACCOUNT_WIN {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ACCOUNT_WIN", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_CONFIRM_PWD {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_CONFIRM_PWD", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_DESC {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_DESC", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_DESC_ADMIN {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_DESC_ADMIN", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_DESC_MAC {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_DESC_MAC", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_DESC_WIN {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_DESC_WIN", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_DOMAIN {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_DOMAIN", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ERR {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ERR_ADMIN {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR_ADMIN", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ERR_DISPNAME {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR_DISPNAME", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ERR_NULL_PWD {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR_NULL_PWD", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ERR_SOS_REBOOT {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR_SOS_REBOOT", resourceCulture);
            }
        }
        
        public static string IDS_OSCSETTING_ERR_SPID {
            get {
                return ResourceManager.GetString("IDS_OSCSETTING_ERR_SPID", resourceCulture);
            }
        }
        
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
        
        public static string IDS_PREMIUM_TOOL_RUN_TASK {
            get {
                return ResourceManager.GetString("IDS_PREMIUM_TOOL_RUN_TASK", resourceCulture);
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
    }
}
