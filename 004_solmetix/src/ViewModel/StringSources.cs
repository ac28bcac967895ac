/*
 * Exposes localized strings as public static fields so XAML can bind to them. Each field is filled
 * once from Properties.Resources when the class is first used, in the UI culture current at that
 * moment. A culture change made afterwards doesn't reach these values, and because the fields
 * aren't readonly, any code can overwrite one for every binding. Several field names don't match
 * the resource they read, so bindings depend on the field name, not the resource key.
 */
namespace solmetix.ViewModel
{
    /// <summary>
    /// This class provides an easy code friendly environment for string usage in binding 
    /// All what you need to do is simply edit this class
    /// XAML can refer these strings with out concerning string resources.
    /// </summary>
    public class StringSources
    {
        #region MainWindow / Window Title
        /// <summary>
        /// Takes the value of the resource whose key ends in _STB.
        /// </summary>
        public static string IDS_MAIN_TITLE = Properties.Resources.IDS_MAIN_TITLE_STB;
        #endregion
        #region common
        public static string IDS_LOGIN_FAIL_TITLE = Properties.Resources.IDS_LOGIN_FAIL_TITLE_STP;
        public static string IDS_BACKEND_SERVICE_UNAVAILABLE = Properties.Resources.IDS_COMMON_ERR_BKSRV_UNAVAILABLE_STP;
        public static string IDS_MSG_LOGIN_NOT_TEAM_MEMBER = Properties.Resources.IDS_MSG_LOGIN_NOT_TEAM_MEMBER_DEF;
        public static string IDS_MSG_LOGIN_SUBSCRIPTION_EXPIRED = Properties.Resources.IDS_MSG_LOGIN_SUBSCRIPTION_EXPIRED_DEF;


        public static string IDS_REACH_SERVICE_FAIL_TITLE = Properties.Resources.IDS_REACH_SERVICE_FAIL_TITLE_DEF;

        public static string IDS_COMMON_EMAIL_HINT = Properties.Resources.IDS_COMMON_EMAIL_HINT_B;
        public static string IDS_AUTH_CONNECTION_REPEATED = Properties.Resources.IDS_AUTH_CONNECTION_REPEATED_DEF;

        public static string IDS_PASSWORD_REQUIRED = Properties.Resources.IDS_PASSWORD_REQUIRED_ST2;
        /// <summary>
        /// The field name refers to a session code, but the value comes from the resource key
        /// IDS_SOS_SESSION_NOT_EXIST.
        /// </summary>
        public static string IDS_SESSION_CODE_NOT_EXIST = Properties.Resources.IDS_SOS_SESSION_NOT_EXIST;
        public static string IDS_AUTH_WRONG_PASSWORD = Properties.Resources.IDS_AUTH_WRONG_PASSWORD_DEF;
        public static string IDS_CLOSE_FILETRANSFER = Properties.Resources.IDS_CLOSE_FILETRANSFER;
        public static string IDS_ISC_DESCRIPTION = Properties.Resources.IDS_ISC_DESCRIPTION_DEF;
        public static string IDS_MAKE_SURE_STREAMER_RUNNING = Properties.Resources.IDS_MAKE_SURE_STREAMER_RUNNING_DEF;
        public static string IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT = Properties.Resources.IDS_TOOLBAR_MSG_UPGRADE_SRS_FMT_DEF;
        public static string IDS_TOOLBAR_CHAT_TOOLTIP_OLD_SRS = Properties.Resources.IDS_TOOLBAR_CHAT_TOOLTIP_OLD_SRS_DEF;
        public static string IDS_CHAT_MSG_FEAT_NOT_SUPPORT = Properties.Resources.IDS_CHAT_MSG_FEAT_NOT_SUPPORT_DEF;
        public static string IDS_FM_MSG_FEAT_NOT_SUPPORT = Properties.Resources.IDS_FM_MSG_FEAT_NOT_SUPPORT_DEF;
        public static string IDS_MSG_FEATURE_UNSUPPORTED_DESC = Properties.Resources.IDS_MSG_FEATURE_UNSUPPORTED_DESC_DEF;
        public static string IDS_MENU_SOS = Properties.Resources.IDS_MENU_SOS_DEF;
        public static string IDS_MENU_SOS_PROMOTION = Properties.Resources.IDS_MENU_SOS_PROMOTION_DEF;
        public static string IDS_SOS_INVITE_MAIL_SUBJECT = Properties.Resources.IDS_SOS_INVITE_MAIL_SUBJECT_DEF;
        public static string IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT = Properties.Resources.IDS_OPTIONS_CLIPBOARDSYNC_ATTENDED_HINT_STB;
        public static string IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT = Properties.Resources.IDS_OPTIONS_FULLCONTROL_ATTENDED_HINT_STB;
        public static string IDS_FEEDBACK_EMAIL_SUBJECT = Properties.Resources.IDS_FEEDBACK_EMAIL_SUBJECT_DEF;
        public static string IDS_SENDLOG_SUCCESS = Properties.Resources.IDS_SENDLOG_SUCCESS_DEF;
        public static string IDS_ABOUT_SELRONO_CR = Properties.Resources.IDS_ABOUT_SELRONO_CR_DEF;
        public static string IDS_SOS_INV_CC_APPLICATION_NAME_HINT = Properties.Resources.IDS_SOS_INV_CC_APPLICATION_NAME_HINT_DEF;
        /// <summary>
        /// These two numbered fields read the learn-more and sign-up-for-trial login strings, in
        /// that order.
        /// </summary>
        public static string IDS_LOGIN_EXT_1 = Properties.Resources.IDS_LOGIN_LEARN_MORE_STB;
        public static string IDS_LOGIN_EXT_2 = Properties.Resources.IDS_LOGIN_SIGN_TRIAL_STB;
        public static string IDS_PRO_LOGIN_EMAIL = Properties.Resources.IDS_PRO_LOGIN_EMAIL_DEF;
        public static string IDS_FORPWD_INFO = Properties.Resources.IDS_FORPWD_INFO_STP;
        public static string IDS_COMMON_ERR_NO_NETWORK = Properties.Resources.IDS_COMMON_ERR_NO_NETWORK_DEF;
        public static string IDS_WAKE_HINT_INFO = Properties.Resources.IDS_WAKE_HINT_INFO_ST2;
        public static string IDS_EMPTYLIST_DESC = Properties.Resources.IDS_EMPTYLIST_DESC_DEF;
        /// <summary>
        /// Unlike most fields here, these five carry the _DEF suffix on the field name while the
        /// resource keys don't.
        /// </summary>
        public static string IDS_USB_REDIRECTOR_SETUP_DESC_DEF = Properties.Resources.IDS_USB_REDIRECTOR_SETUP_DESC;
        public static string IDS_USB_REDIRECTOR_SETUP_INST_DEF = Properties.Resources.IDS_USB_REDIRECTOR_SETUP_INST;
        public static string IDS_USB_REDIRECTOR_SETUP_UNINST_DEF = Properties.Resources.IDS_USB_REDIRECTOR_SETUP_UNINST;
        public static string IDS_MSG_USB_STUB_REQUIRE_TTL_DEF = Properties.Resources.IDS_MSG_USB_STUB_REQUIRE_TTL;
        public static string IDS_MSG_USB_STUB_REQUIRE_DESC_DEF = Properties.Resources.IDS_MSG_USB_STUB_REQUIRE_DESC;
        #endregion

    }
}
