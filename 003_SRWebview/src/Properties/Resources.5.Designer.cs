namespace SRWebview.Properties {
    public partial class Resources {
        public static string IDS_MSGBOX_SSH_VERIFY_CAPTION {
            get { return ResourceManager.GetString("IDS_MSGBOX_SSH_VERIFY_CAPTION", resourceCulture); }
        }

        public static string IDS_MSGBOX_SSH_VERIFY_CONTENT {
            get { return ResourceManager.GetString("IDS_MSGBOX_SSH_VERIFY_CONTENT", resourceCulture); }
        }

        public static string IDS_MSGBOX_WACOMBRIDGE_REMIND_FPS_LOW {
            get { return ResourceManager.GetString("IDS_MSGBOX_WACOMBRIDGE_REMIND_FPS_LOW", resourceCulture); }
        }

        public static string IDS_MSGBOX_WAKEUP_DESC {
            get { return ResourceManager.GetString("IDS_MSGBOX_WAKEUP_DESC", resourceCulture); }
        }

        public static string IDS_MSGBOX_WAKEUP_DESC2 {
            get { return ResourceManager.GetString("IDS_MSGBOX_WAKEUP_DESC2", resourceCulture); }
        }

        public static string IDS_MSGBOX_WAKEUP_TTL {
            get { return ResourceManager.GetString("IDS_MSGBOX_WAKEUP_TTL", resourceCulture); }
        }

        public static string IDS_NEWACC_CREATE_NG_TITLE {
            get { return ResourceManager.GetString("IDS_NEWACC_CREATE_NG_TITLE", resourceCulture); }
        }

        public static string IDS_NEWACC_GO_LOGIN {
            get { return ResourceManager.GetString("IDS_NEWACC_GO_LOGIN", resourceCulture); }
        }

        public static string IDS_NEWACC_HEADER {
            get { return ResourceManager.GetString("IDS_NEWACC_HEADER", resourceCulture); }
        }

        public static string IDS_NEWACC_OK_HEADER {
            get { return ResourceManager.GetString("IDS_NEWACC_OK_HEADER", resourceCulture); }
        }

        public static string IDS_NEWACC_PWD_HINT {
            get { return ResourceManager.GetString("IDS_NEWACC_PWD_HINT", resourceCulture); }
        }

        public static string IDS_NON_COMMERCIAL_USE {
            get { return ResourceManager.GetString("IDS_NON_COMMERCIAL_USE", resourceCulture); }
        }

        public static string IDS_NON_COMMERCIAL_USE_ONLY {
            get { return ResourceManager.GetString("IDS_NON_COMMERCIAL_USE_ONLY", resourceCulture); }
        }

        public static string IDS_NOT_LAN_CONNECT_PROMO_DESC {
            get { return ResourceManager.GetString("IDS_NOT_LAN_CONNECT_PROMO_DESC", resourceCulture); }
        }

        public static string IDS_NOT_LAN_CONNECT_PROMO_TTL {
            get { return ResourceManager.GetString("IDS_NOT_LAN_CONNECT_PROMO_TTL", resourceCulture); }
        }

        public static string IDS_OFFLINE_CHAT_DLG_HINT {
            get { return ResourceManager.GetString("IDS_OFFLINE_CHAT_DLG_HINT", resourceCulture); }
        }

        public static string IDS_OFFLINECHAT_DLG_CLOSE {
            get { return ResourceManager.GetString("IDS_OFFLINECHAT_DLG_CLOSE", resourceCulture); }
        }

        public static string IDS_OFFLINECHAT_DLG_CLOSE_AND_SAVE {
            get { return ResourceManager.GetString("IDS_OFFLINECHAT_DLG_CLOSE_AND_SAVE", resourceCulture); }
        }

        public static string IDS_OFFLINECHAT_MSG_EX_TITLE {
            get { return ResourceManager.GetString("IDS_OFFLINECHAT_MSG_EX_TITLE", resourceCulture); }
        }

        public static string IDS_OFFLINECMPT_DLG_CLOSE {
            get { return ResourceManager.GetString("IDS_OFFLINECMPT_DLG_CLOSE", resourceCulture); }
        }

        public static string IDS_OFFLINECMPT_DLG_CLOSE_AND_SAVE {
            get { return ResourceManager.GetString("IDS_OFFLINECMPT_DLG_CLOSE_AND_SAVE", resourceCulture); }
        }

        public static string IDS_OFFLINECMPT_MSG_EX_TITLE {
            get { return ResourceManager.GetString("IDS_OFFLINECMPT_MSG_EX_TITLE", resourceCulture); }
        }

        public static string IDS_OFFLINEFILE_DLG_CLOSE {
            get { return ResourceManager.GetString("IDS_OFFLINEFILE_DLG_CLOSE", resourceCulture); }
        }

        public static string IDS_OFFLINEFILE_DLG_CLOSE_AND_SAVE {
            get { return ResourceManager.GetString("IDS_OFFLINEFILE_DLG_CLOSE_AND_SAVE", resourceCulture); }
        }

        public static string IDS_OFFLINEFILE_MSG_EX_TITLE {
            get { return ResourceManager.GetString("IDS_OFFLINEFILE_MSG_EX_TITLE", resourceCulture); }
        }

        public static string IDS_ONLY_ALLOW_ONE_DIAGNOSTIC {
            get { return ResourceManager.GetString("IDS_ONLY_ALLOW_ONE_DIAGNOSTIC", resourceCulture); }
        }

        public static string IDS_OPTIMIZATION_ADVANCED_ARCHITECHTURE_H265_NOT_SUPPORT {
            get {
                return ResourceManager.GetString("IDS_OPTIMIZATION_ADVANCED_ARCHITECHTURE_H265_NOT_SUPPORT",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIMIZATION_NETWORK {
            get { return ResourceManager.GetString("IDS_OPTIMIZATION_NETWORK", resourceCulture); }
        }

        public static string IDS_OPTIMIZATION_NETWORK_GCP {
            get { return ResourceManager.GetString("IDS_OPTIMIZATION_NETWORK_GCP", resourceCulture); }
        }

        public static string IDS_OPTIMIZATION_QUALITY_BEST_QUALITY {
            get { return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_BEST_QUALITY", resourceCulture); }
        }

        public static string IDS_OPTIMIZATION_QUALITY_BEST_QUALITY_YUV444 {
            get { return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_BEST_QUALITY_YUV444", resourceCulture); }
        }

        public static string IDS_OPTIMIZATION_QUALITY_BEST_SPEED {
            get { return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_BEST_SPEED", resourceCulture); }
        }

        public static string IDS_OPTIMIZATION_QUALITY_ORIGINAL {
            get { return ResourceManager.GetString("IDS_OPTIMIZATION_QUALITY_ORIGINAL", resourceCulture); }
        }

        public static string IDS_OPTIMIZE_FOR_3G_S4B {
            get { return ResourceManager.GetString("IDS_OPTIMIZE_FOR_3G_S4B", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_BROWSE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_BROWSE", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_DEFAULT_PATH {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_BTN_SESSION_RECORDING_DEFAULT_PATH",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_DIAGNOSTICS {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_DIAGNOSTICS", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_HARDWARE_ACCELERATION {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_HARDWARE_ACCELERATION", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_H265 {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_H265", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE_SOS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_PERFORMANCE_LEGACY_MODE_SOS", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING_CODEC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_CHK_SESSION_RECORDING_CODEC", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_HIGH {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_HIGH", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_LOW {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_LOW", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_MID {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_MID", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_ULTRAHIGH {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_ULTRAHIGH", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_WARP {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_FPS_WARP", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_QUALITY {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_QUALITY",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_SPEED {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_BEST_SPEED",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_ORIGINAL {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_PERFORMANCE_PROFILE_ORIGINAL",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_ARGB {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_ARGB", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_YUYV {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_D3D_YUYV", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_GDI {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_GDI", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_COMBO_RENDERING_SDL {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_COMBO_RENDERING_SDL", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_DESC_DIAGNOSTICS {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_DESC_DIAGNOSTICS", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_FILE_SIZE_HINT {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_FILE_SIZE_HINT", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_FILE_SIZE_UNIT {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_FILE_SIZE_UNIT", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_LEARN_MORE {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_LEARN_MORE", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE_SOS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_MSGBOX_TXT_USE_LEGACY_MODE_SOS", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_DIAGNOSTICS {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_DIAGNOSTICS", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_HARDWARE_ACCELERATION_DESC", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_NETWORK_QUIC_SOS_DESC", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_FPS_DESC", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_H265_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_H265_DESC", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS_FMT {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_LEGACY_ADV_SETTINGS_FMT",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_OPTIONS {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_OPTIONS", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_PROFILE {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_PERFORMANCE_PROFILE", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_RENDERING_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_RENDERING_DESC", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_RENDERING_OPTION {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_RENDERING_OPTION", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CODEC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CODEC", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CONTROLLED_BY_TEAM {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_CONTROLLED_BY_TEAM",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_PATH {
            get { return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_PATH", resourceCulture); }
        }

        public static string IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_TEAM_SETTINGS {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_ADVANCED_TXT_SESSION_RECORDING_TEAM_SETTINGS",
                                                 resourceCulture);
            }
        }

        public static string IDS_OPTIONS_ALLOW_SCREENSAVER {
            get { return ResourceManager.GetString("IDS_OPTIONS_ALLOW_SCREENSAVER", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLEAR_ALL_OSC {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLEAR_ALL_OSC", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_DEF {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_DEF", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_STB {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_STB", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED_HINT {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLIPBOARDSYNC_UNATTENDED_HINT", resourceCulture); }
        }

        public static string IDS_OPTIONS_CLOSE_MINI2_STSTRAY {
            get { return ResourceManager.GetString("IDS_OPTIONS_CLOSE_MINI2_STSTRAY", resourceCulture); }
        }

        public static string IDS_OPTIONS_EDGE_PANNING {
            get { return ResourceManager.GetString("IDS_OPTIONS_EDGE_PANNING", resourceCulture); }
        }

        public static string IDS_OPTIONS_EDGE_PANNING_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_EDGE_PANNING_DESC", resourceCulture); }
        }

        public static string IDS_OPTIONS_ENABLE_CLIPBOARDSYNC {
            get { return ResourceManager.GetString("IDS_OPTIONS_ENABLE_CLIPBOARDSYNC", resourceCulture); }
        }

        public static string IDS_OPTIONS_ENABLE_FULLCONTROL {
            get { return ResourceManager.GetString("IDS_OPTIONS_ENABLE_FULLCONTROL", resourceCulture); }
        }

        public static string IDS_OPTIONS_FEEDBACK {
            get { return ResourceManager.GetString("IDS_OPTIONS_FEEDBACK", resourceCulture); }
        }

        public static string IDS_OPTIONS_FEEDBACK_HINT {
            get { return ResourceManager.GetString("IDS_OPTIONS_FEEDBACK_HINT", resourceCulture); }
        }

        public static string IDS_OPTIONS_FIPS {
            get { return ResourceManager.GetString("IDS_OPTIONS_FIPS", resourceCulture); }
        }

        public static string IDS_OPTIONS_FIPS_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_FIPS_DESC", resourceCulture); }
        }

        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED {
            get { return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_ATTENDED", resourceCulture); }
        }

        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_DEF {
            get { return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_DEF", resourceCulture); }
        }

        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_STB {
            get { return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_STB", resourceCulture); }
        }

        public static string IDS_OPTIONS_FULLCONTROL_UNATTENDED {
            get { return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_UNATTENDED", resourceCulture); }
        }

        public static string IDS_OPTIONS_FULLCONTROL_UNATTENDED_HINT {
            get { return ResourceManager.GetString("IDS_OPTIONS_FULLCONTROL_UNATTENDED_HINT", resourceCulture); }
        }

        public static string IDS_OPTIONS_GENERAL {
            get { return ResourceManager.GetString("IDS_OPTIONS_GENERAL", resourceCulture); }
        }

        public static string IDS_OPTIONS_LABS {
            get { return ResourceManager.GetString("IDS_OPTIONS_LABS", resourceCulture); }
        }

        public static string IDS_OPTIONS_MAIN {
            get { return ResourceManager.GetString("IDS_OPTIONS_MAIN", resourceCulture); }
        }

        public static string IDS_OPTIONS_NOT_SUPPORT_FROM_SRS {
            get { return ResourceManager.GetString("IDS_OPTIONS_NOT_SUPPORT_FROM_SRS", resourceCulture); }
        }

        public static string IDS_OPTIONS_OPTIMIZATION {
            get { return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZATION", resourceCulture); }
        }

        public static string IDS_OPTIONS_OPTIMIZE_NETWORK {
            get { return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZE_NETWORK", resourceCulture); }
        }

        public static string IDS_OPTIONS_OPTIMIZE_NETWORK_HINT {
            get { return ResourceManager.GetString("IDS_OPTIONS_OPTIMIZE_NETWORK_HINT", resourceCulture); }
        }

        public static string IDS_OPTIONS_PROXY {
            get { return ResourceManager.GetString("IDS_OPTIONS_PROXY", resourceCulture); }
        }

        public static string IDS_OPTIONS_PROXY_AUTO {
            get { return ResourceManager.GetString("IDS_OPTIONS_PROXY_AUTO", resourceCulture); }
        }

        public static string IDS_OPTIONS_PROXY_MANUAL {
            get { return ResourceManager.GetString("IDS_OPTIONS_PROXY_MANUAL", resourceCulture); }
        }

        public static string IDS_OPTIONS_PROXY_NONE {
            get { return ResourceManager.GetString("IDS_OPTIONS_PROXY_NONE", resourceCulture); }
        }

        public static string IDS_OPTIONS_PROXY_SERVER {
            get { return ResourceManager.GetString("IDS_OPTIONS_PROXY_SERVER", resourceCulture); }
        }

        public static string IDS_OPTIONS_PROXY_USERNAME {
            get { return ResourceManager.GetString("IDS_OPTIONS_PROXY_USERNAME", resourceCulture); }
        }

        public static string IDS_OPTIONS_SHOW_REMOTE_CURSOR {
            get { return ResourceManager.GetString("IDS_OPTIONS_SHOW_REMOTE_CURSOR", resourceCulture); }
        }

        public static string IDS_OPTIONS_SHOW_REMOTE_CURSOR_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_SHOW_REMOTE_CURSOR_DESC", resourceCulture); }
        }

        public static string IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END {
            get { return ResourceManager.GetString("IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END", resourceCulture); }
        }

        public static string IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END_DESC {
            get {
                return ResourceManager.GetString("IDS_OPTIONS_SHOW_SESSION_NOTES_IN_THE_END_DESC", resourceCulture);
            }
        }

        public static string IDS_OPTIONS_SHOW_SOLID_COLOR {
            get { return ResourceManager.GetString("IDS_OPTIONS_SHOW_SOLID_COLOR", resourceCulture); }
        }

        public static string IDS_OPTIONS_SHOW_SOLID_COLOR_DESC {
            get { return ResourceManager.GetString("IDS_OPTIONS_SHOW_SOLID_COLOR_DESC", resourceCulture); }
        }

        public static string IDS_OSC_SETTING_NOT_MATCH_PWD {
            get { return ResourceManager.GetString("IDS_OSC_SETTING_NOT_MATCH_PWD", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ACCOUNT {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ACCOUNT", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ACCOUNT_MAC {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ACCOUNT_MAC", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ACCOUNT_WIN {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ACCOUNT_WIN", resourceCulture); }
        }

        public static string IDS_OSCSETTING_CONFIRM_PWD {
            get { return ResourceManager.GetString("IDS_OSCSETTING_CONFIRM_PWD", resourceCulture); }
        }

        public static string IDS_OSCSETTING_DESC {
            get { return ResourceManager.GetString("IDS_OSCSETTING_DESC", resourceCulture); }
        }

        public static string IDS_OSCSETTING_DESC_ADMIN {
            get { return ResourceManager.GetString("IDS_OSCSETTING_DESC_ADMIN", resourceCulture); }
        }

        public static string IDS_OSCSETTING_DESC_MAC {
            get { return ResourceManager.GetString("IDS_OSCSETTING_DESC_MAC", resourceCulture); }
        }

        public static string IDS_OSCSETTING_DESC_WIN {
            get { return ResourceManager.GetString("IDS_OSCSETTING_DESC_WIN", resourceCulture); }
        }

        public static string IDS_OSCSETTING_DOMAIN {
            get { return ResourceManager.GetString("IDS_OSCSETTING_DOMAIN", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ERR {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ERR", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ERR_ADMIN {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ERR_ADMIN", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ERR_DISPNAME {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ERR_DISPNAME", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ERR_NULL_PWD {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ERR_NULL_PWD", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ERR_SOS_REBOOT {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ERR_SOS_REBOOT", resourceCulture); }
        }

        public static string IDS_OSCSETTING_ERR_SPID {
            get { return ResourceManager.GetString("IDS_OSCSETTING_ERR_SPID", resourceCulture); }
        }
    }
}
