/*
 * Product settings for this client build. It holds fixed flags and names, folder and registry
 * paths, web addresses, theme resources, and the string keys the UI passes between components.
 * Nearly every member is a constant or a get-only property, and IsRTM is the only one that can be
 * set. Several getters compute their value on every read: the per-user data paths come from
 * environment variables, PATH_INSTALL from a running process, URI_CURRENT_THEME from the WPF
 * application's resources, and the support article links from Lang.SupportLanguageCode. Most
 * folder and registry paths are built from FOLDER_NAME, so they move together when it changes.
 */
#region Using Directives
using System;
using System.IO;
using System.Reflection;
using System.Windows;
using solmetix.Sessions.Kibana;
using solmetix.Utilities;
#endregion

namespace solmetix.definitions
{
    /// <summary>
    /// No instance state is kept; callers use the static members directly.
    /// </summary>
    public class Consts
    {
        /// <summary>
        /// As const fields, these values are copied into calling assemblies at compile time, so
        /// changing one takes a rebuild of every assembly that reads it. The same holds for the
        /// other const members below.
        /// </summary>
        public const bool FOR_BUSINESS = true;
        public const bool FOR_RMM = false;

        public const int SRC_UUID_SIZE = 128;

        /// <summary>
        /// PRODUCT_LINE returns Business in this build; the other members exist as values to
        /// compare against.
        /// </summary>
        public enum ProductLine
        {
            None,
            Personal,
            Business,
            Enterprose,
            BusinessInPersonal,    /// <summary> As known as SOS (Support On Supply)</summary>
            BusinessInEnterprise,  /// <summary> As known as SOS (Support On Supply)</summary>
            EnterpriseOnPremise
        }

        /// <summary>
        /// An auto-property that reads false until some code sets it.
        /// </summary>
        public static bool IsRTM { get; set; }

        /// <summary>
        /// Returns Business whatever IsRTM or FOR_BUSINESS hold.
        /// </summary>
        public static ProductLine PRODUCT_LINE
        {
            get { return ProductLine.Business; }
        }

        public static string DEFAULT_DVM_PROJECT_CODE
        {
            // CLogger.LogServerName builds this code into the log pipe name, so changing it
            // changes the pipe the IPC logger connects to.
            get { return "STB00"; }
        }

        public static string FORMAT_USER_AGENT
        {
            // {0} is a string.Format placeholder; the value put there is chosen by the caller.
            get { return "SRC/{0} selrono2 win STB"; }
        }

        public static string FOLDER_NAME
        {
            // Feeds REG_KEY_PATH, the log, webview, DAT and common data paths, and
            // CLogger.InitFile's folder, so a rename moves all of them at once.
            get { return "Selrono Remote Client for STB"; }
        }

        public static string REG_KEY_PATH
        {
            // A relative key path with no hive, so the caller chooses which registry root to open
            // it under.
            get { return String.Format(@"Software\Selrono Inc.\{0}",FOLDER_NAME); }
        }

        public static string SERVER_FOLDER_NAME
        {
            // Builds REG_KEY_SERVER_PATH the same way FOLDER_NAME builds REG_KEY_PATH.
            get { return "Selrono Remote Server"; }
        }

        public static string REG_KEY_SERVER_PATH
        {
            get { return String.Format(@"Software\Selrono Inc.\{0}",SERVER_FOLDER_NAME); }
        }

        public static string LOG_PATH
        {
            // Uses the programData and UserName environment variables. If either is unset, it
            // falls back to a log folder under the current directory, so the result then depends
            // on the working directory. Both branches end in a backslash, which CLogger relies on
            // when it appends the debug file names directly.
            get {
                string programData = Environment.GetEnvironmentVariable("programData");
                string userName = Environment.GetEnvironmentVariable("UserName");
                if (programData == null || userName == null)
                {
                    return System.IO.Directory.GetCurrentDirectory() + @"\log\";
                }
                else
                {
                    return programData + @"\Selrono\" + FOLDER_NAME + @"\" + userName + @"\log\";
                }
            }
        }

        public static string WEBVIEW_CACHE_PATH
        {
            // Follows the same fallback rule as LOG_PATH, for the webview cache folder.
            get
            {
                string programData = Environment.GetEnvironmentVariable("programData");
                string userName = Environment.GetEnvironmentVariable("UserName");
                if (programData == null || userName == null)
                {
                    return System.IO.Directory.GetCurrentDirectory() + @"\webview\";
                }
                else
                {
                    return programData + @"\Selrono\" + FOLDER_NAME + @"\" + userName + @"\webview\";
                }
            }
        }

        public static string COMMON_DATA_PATH_FOR_CURRENT_USER
        {
            // Has no fallback: an unset ALLUSERSPROFILE or USERNAME contributes an empty string,
            // because concatenating null yields empty. Unlike the paths above, there is no
            // trailing backslash.
            get { return Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + @"\Selrono\" + FOLDER_NAME + @"\" + Environment.GetEnvironmentVariable("USERNAME"); }
        }

        public static string FOLDER_PATH_VIDEOPERFORMANCE
        {
            // LOG_PATH already ends in a backslash, so the result contains two backslashes before
            // video_performance and ends in a single one.
            get { return String.Format(@"{0}\video_performance\", LOG_PATH); }
        }

        public static string NTF_DB_PATH
        {
            // Follows the same fallback rule as LOG_PATH, for the DAT folder.
            get
            {
                string programData = Environment.GetEnvironmentVariable("programData");
                string userName = Environment.GetEnvironmentVariable("UserName");
                if (programData == null || userName == null)
                {
                    return System.IO.Directory.GetCurrentDirectory() + @"\DAT\";
                }
                else
                {
                    return programData + @"\Selrono\" + FOLDER_NAME + @"\" + userName + @"\DAT\";
                }
            }
        }

        public static KIBANA_ENDPOINT_TYPE KibanaEndpointType
        {
            get { return KIBANA_ENDPOINT_TYPE.STB; }
        }

        public static string OEM
        {
            get
            {
                return "selrono";
            }
        }

        public static string FEEDBACK_EMAIL
        {
            get { return "feedback@vendor.example"; }
        }

        public static string WINDOW_TITLE_SRUPDATE
        {
            get
            {
                return "Selrono Business Update";
            }
        }

        public static int LEGAL_COPYRIGHT_YEAR
        {
            get { return 2026; }
        }

        public static string PATH_INSTALL
        {
            get
            {
                // Searches for the process named SRProcess.SRCV3ProcessName on every read, so each
                // read can be slow and its result can change. The executable path is passed to
                // Util.TrimPath with 1, and the result is empty when no such process is found.
                // Reading MainModule of another process can throw when access to it is denied.
                var v3Process = SRProcess.FindProcessByProcessName(SRProcess.SRCV3ProcessName);
                string installFolder = string.Empty;
                if (v3Process != null)
                {
                    installFolder = v3Process.MainModule.FileName;
                    Util.TrimPath(ref installFolder, 1);
                }

                return installFolder;
            }
        }

        public static string URL_MY_SELRONO_COM
        {
            get
            {
                return "https://portal.vendor.example";
            }
        }

        public static string URL_SELRONO_BUSINESS_SUPPORT
        {
            get
            {
                return "https://support.vendor.example/hc";
            }
        }

        /// <summary>
        /// An alias of the business support root; the language-coded article links below build on
        /// that root.
        /// </summary>
        public static string URL_SELRONO_SUPPORT
        {
            get
            {
                return URL_SELRONO_BUSINESS_SUPPORT;
            }
        }

        public static string URL_SETUP_REMOTE_PRINT
        {
            // Each article link is the support root, a slash, Lang.SupportLanguageCode and an
            // article path. It is recomputed on every read, so a language change shows up on the
            // next read.
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/212725383"; }
        }

        public static string URL_SESSION_NOTES
        {
            get
            {
                return "https://portal.vendor.example/logs/sessions";
            }
        }

        public static string URL_SESSION_NOTES_EU
        {
            get
            {
                return "https://portal.vendor-eu.example/logs/sessions";
            }
        }

        public static string URL_SELRONO_SOS_SWITCH_USER
        {
            get
            {
                return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360052269391-Can-I-switch-users-with-SOS-";
            }
        }

        public static string URL_SELRONO_BUSINESS_PRO
        {
            get
            {
                return "https://www.vendor.example/business#pro-feature";
            }
        }

        public static string URL_SELRONO_BUSINESS_SRS_PREMIUM
        {
            get
            {
                return "https://www.vendor.example/remote-support/premium";
            }
        }

        public const string HTTPS_SCHEMA = "https://";

        public static string URI_PREFIX
        {
            get { return "st-business-v4:"; }
        }

        public static string URI_V3
        {
            get { return "st-business://com.selrono.business"; }
        }

        public static string URI_SELRONO_SERVER_CONNECTIVITY
        {
            get { return "https://www.vendor.example/check"; }
        }

        public static string URL_SELRONO_SERVER_STATUS
        {
            get { return "https://status.vendor.example"; }
        }

        public static string URL_SELRONO_SOS_AR_BETA_INVITATION
        {
            get { return "https://www.vendor.example/sos-ar-beta-program"; }
        }


        public static string URL_SELRONO_SOS_PURCHASE
        {
            get { return "https://portal.vendor.example/payment/buyfeature/sos"; }
        }

        public static string URL_SELRONO_BUSINESS_PERFORMANCE
        {
            get
            {
                return "https://www.vendor.example/products/business-access/performance";
            }
        }

        public static string URL_SELRONO_VOICECALL_LEARN_MORE
        {
            get
            {
                return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/4414489812123";
            }
        }

        public static string URL_SELRONO_WARP_FPS_UNSUPPORT
        {
            get
            {
                return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/21548143528219";
            }
        }

        public static string URL_SHARESCREEN_HELP
        {
            get
            {
                return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/115002370303";
            }
        }

        public static string URL_RDP_FILE_TRANS_LEARN_MORE_URL
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/6621516784411"; }
        }

        public static string URL_SETUP_REMOTE_USB
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360051913172"; }
        }

        public static string URL_SESSION_NOTE_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360060404371-Live-Session-notes"; }
        }

        public static string URL_V4_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/9565639411995"; }
        }

        public static string URL_PERFORMANCE_OPTIONS_LEARN_MORE_STB
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/6193537936027"; }
        }

        public static string URL_QUIC_LEARN_MORE
        {
            // Forwards to the STB performance article property below; as a property, it does not
            // depend on declaration order.
            get { return URL_PERFORMANCE_QUIC_LEARN_MORE_STB; }
        }


        public static string URL_PERFORMANCE_QUIC_LEARN_MORE_STB
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/9305390384923"; }
        }

        public static string URL_SESSION_RECORDING_LEARN_MORE_STB
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360021851931-SESSION-RECORDING"; }
        }

        public static string URL_DIAGNOSTIC_TOOL_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360035241292"; }
        }

        public static string URL_VIDEO_RENDERING_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360039306932"; }
        }

        public static string URL_HARDWARE_ACCELERATION_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/360039820791"; }
        }

        public static string URL_SELRONO_SUPPORT_ADDCOMPUTER
        {
            get
            {
                return "https://portal.vendor.example/computers/add";
            }
        }

        public static string URL_SELRONO_ACKNOWLEDGMENTS
        {
            // A file path, not a web address: it resolves one folder above the folder of the entry
            // assembly.
            get { return Path.GetDirectoryName(Assembly.GetEntryAssembly().Location) + @"\..\Acknowledgements.htm"; }
        }

        public static string URL_DISABLE_HARDWARE_ACCELERATION_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/36472760677275"; }
        }


        /// <summary>
        /// The download-failure and install-failure properties return the same article.
        /// </summary>
        public static string URL_SRS_UPDATE_SUPPORT_DOWNLOAD_FAILED
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/10583258612635-Why-can-t-I-update-streamer-"; }
        }

        public static string URL_SRS_UPDATE_SUPPORT_INSTALL_FAILED
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/10583258612635-Why-can-t-I-update-streamer-"; }
        }

        public static string URL_SELRONO_WACOM_BRIDGE_LEARN_MORE
        {
            get { return URL_SELRONO_BUSINESS_SUPPORT + @"/" + Lang.SupportLanguageCode + @"/articles/14825771633563-Wacom-Bridge"; }
        }

        public static string URL_SCRIPT_TASK_PROGRESS
        {
            // {0} takes the host and {1} the keyword. The %5B and %5D are brackets already
            // percent-encoded, and string.Format leaves them unchanged.
            get { return "https://{0}/logs/schedule_action?pcp_logs_scheduled_action_logs_form%5Bbase_on%5D=computer_based&pcp_logs_scheduled_action_logs_form%5Bkeyword%5D={1}"; }
        }

        public static string URL_SCRIPT_TASK_ACTIONS
        {
            // {0} takes the host, as in the template above.
            get { return "https://{0}/actions"; }
        }

        #region "Theme"
        public static string URI_CURRENT_THEME
        {
            get
            {
                // Treats the first merged dictionary as the active theme, so the theme dictionary
                // must stay at index 0 for this to report it. With no merged dictionaries, it
                // returns the default theme path.
                if (Application.Current.Resources.MergedDictionaries.Count > 0)
                {
                    return Application.Current.Resources.MergedDictionaries[0].Source.ToString();
                }
                else
                {
                    return URI_DEFAULT_THEME;
                }
            }
        }
        public const string URI_DEFAULT_THEME = @"Resources/DefaultTheme.xaml";
        public const string URI_DARK_THEME = @"Resources/DarkTheme.xaml";
        #endregion

        public const string DEF_FNAME_SRUPDATE = "SRUpdate.exe";
        public const string DEF_FNAME_SRUPDATE_API = "SRUpdateAPI.exe";
        public static string API_PRODUCT_COMPANY
        {
            get { return "st"; }
        }

        public static string API_PRODUCT_AGENT
        {
            get { return "stb"; }
        }

        
        /// <summary>
        /// Begins with the two characters of SPLITTER, so any text containing this separator also
        /// contains SPLITTER, and splitting on SPLITTER cuts through it.
        /// </summary>
        public const string GroupNameConnectionPoolSplitter = "``@";

        // multi-monitor
        public const bool D_ENABLE_MULTI_MONITOR = true;

        public const int MAX_KEYSTORKES_LENGTH = 80;

        public const string URL_SHARESCREEN_LINK = "https://share.vendor.example/";

        /// <summary>
        /// Separates the fields of a page command ("RestartStreamer``1``uuid").
        /// </summary>
        public const string SPLITTER = "``";
        public const string CMD_STR_OPEN_URL = "OpenUrl";

        // The parameters a modal message box hands to its button handlers: the two plain buttons
        // as ModalMsgBox names them, the others by their own name.
        public const string MB_PARAM_OK = "OK";
        public const string MB_PARAM_CANCEL = "Cancel";
        public const string MB_PARAM_QI_OK = "QI_OK";
        public const string MB_PARAM_QI_RUN_DIAGNOSTIC_TOOL = "QI_RUN_DIAGNOSTIC_TOOL";
        public const string MB_PARAM_QI_DO_NOT_SHOW_AGAIN = "QI_DO_NOT_SHOW_AGAIN";
        public const string MB_PARAM_HIDE_CHAT_POPUP = "HIDE_CHAT_POPUP";
        public const string MB_PARAM_CLOSE_WARNING_BAR = "CLOSE_WARNING_BAR";
        public const string MB_PARAM_CLICK_WARNING_BAR = "CLICK_WARNING_BAR";
        public const string MB_PARAM_ENTER_OSC_BY_CLIENT = "ENTER_OSC_BY_CLIENT";
        public const string MB_PARAM_ENTER_OSC_BY_REMOTE = "ENTER_OSC_BY_REMOTE";
        public const string MB_PARAM_PRINT_SCREEN_REMOTE = "PRINT_SCREEN_REMOTE";
        public const string MB_PARAM_PRINT_SCREEN_LOCAL = "PRINT_SCREEN_LOCAL";
        public const string MB_PARAM_SHOW_TOOLBAR = "SHOW_TOOLBAR";
        public const string MB_PARAM_RS_CHAT_MSG_ENTER = "RS_CHAT_MSG_ENTER";
        public const string MB_PARAM_FILE_OVERWRITTEN = "FILE_OVERWRITTEN";
        public const string MB_PARAM_SKIP_FILE_OVERWRITTEN = "SKIP_FILE_OVERWRITTEN";
        public const string MB_PARAM_CANCEL_FT = "CANCEL_FT";
        public const string MB_PARAM_TRIAL_NOW = "TRIAL_NOW";
        public const string MB_PARAM_TRIAL_CLOSE = "TRIAL_CLOSE";
        public const string MB_PARAM_SOS_AR_TEXT_SEND = "SOS_AR_TEXT_SEND";
        public const string MB_PARAM_RDP_FT_WARNING_MSG = "RDP_FT_WARNING_MSG";
        public const string MB_PARAM_HIDE_CLIPBOARD_SYNC_ALERT = "HIDE_CLIPBOARD_SYNC_ALERT";

        /// <summary>
        /// The UI key of a modal message box shown as a tab.
        /// </summary>
        public const string MODAL_TAB_MODAL_MSG_BOX = "ModalTabModalMsgBox";

        /// <summary>
        /// What a streamer's portal account may do without asking for a password (bits of
        /// Credential.ReqPwd); this build's numbers.
        /// </summary>
        [System.Flags]
        public enum PORTAL_ACC_OPER : long
        {
            /// <summary>
            /// The values are powers of two, so they combine with |. For example, CONNECT | VIEW is
            /// 5; test a single bit with &amp; or HasFlag rather than ==.
            /// </summary>
            PORTAL_ACC_OPER_CONNECT = 1,
            PORTAL_ACC_OPER_CHAT = 2,
            PORTAL_ACC_OPER_VIEW = 4,
        }
    }
}
