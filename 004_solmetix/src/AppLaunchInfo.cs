using System;
using System.Collections.Generic;
using solmetix.Cloud;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;
using solmetix.URIOperation;

namespace solmetix
{
    /// <summary>
    /// What a process of the program was started for: the command line and URI arguments that App
    /// reads (App holds one and gives its members out under the same names).
    /// </summary>
    public class AppLaunchInfo
    {
        const string ModuleName = "App";

        // ----- read from the command line -----
        /// <summary>SessionDefs flags of this process; 0 for the UI process.</summary>
        public uint Session { get; set; } = 0;
        public string SrvUUID { get; set; } = string.Empty;
        public string DisplayName { get; set; } = string.Empty;
        public DEV_TYPE SRSDevType { get; set; } = DEV_TYPE.DEV_TYPE_UNKNOWN;
        public ThemeMode Theme { get; set; } = ThemeMode.Default;
        /// <summary>-newtab asks for the session in a tab of the home window.</summary>
        public bool NewWindowForSession { get; set; } = true;
        public bool IsStandAloneWindow { get; set; } = false;
        /// <summary>-ext (web view function, command prompt mode).</summary>
        public int ExtraInfo { get; set; } = 0;
        public string Url { get; set; } = string.Empty;
        /// <summary>-sc, the service category of a computer session.</summary>
        public ServiceCategoryDefines ServiceCategory { get; set; } = ServiceCategoryDefines.SERVICE_ID_NONE;
        /// <summary>
        /// Port of the V3 client's API broker on 127.0.0.1 (-port=; the tree does not say where the
        /// V3 client gives it), which the UI process hands on to the home process.
        /// </summary>
        public int LocalAPIPort { get; set; } = 0;
        public TabDraggingStyle DraggingStyle { get; set; } = TabDraggingStyle.WithContent;

        // ----- read from a URI -----
        public BgActionCmd ActionCommand { get; set; } = BgActionCmd.RunDiagTool;
        public Dictionary<string, object> ActionCommandParameters { get; } = new Dictionary<string, object>();
        public string ShortcutToken { get; set; } = string.Empty;
        public SessionTypeDefs ShortcutSessionType { get; set; } = SessionTypeDefs.Max;

        /// <summary>
        /// Reads the arguments into the members above. A URI argument makes this a background-actions
        /// process; false when a URI can't be read.
        /// </summary>
        public bool ParseCommandLine(string[] args)
        {
            foreach (string arg in args ?? new string[0])
            {
                if (arg.StartsWith(Consts.URI_PREFIX, StringComparison.OrdinalIgnoreCase) ||
                    arg.StartsWith(Consts.URI_V3, StringComparison.OrdinalIgnoreCase))
                {
                    if (!ParseUri(arg))
                        return false;
                    continue;
                }
                if (!arg.StartsWith("-"))
                    continue;

                int eq = arg.IndexOf('=');
                string key = (eq < 0 ? arg.Substring(1) : arg.Substring(1, eq - 1)).ToLower();
                string value = eq < 0 ? string.Empty : arg.Substring(eq + 1).Trim('"');
                switch (key)
                {
                    case "session":
                        uint.TryParse(value, out uint session);
                        Session = session;
                        break;
                    case "id": SrvUUID = value; break;
                    case "name": DisplayName = value; break;
                    case "dev":
                        if (int.TryParse(value, out int dev))
                            SRSDevType = (DEV_TYPE)dev;
                        break;
                    case "theme":
                        if (int.TryParse(value, out int theme))
                            Theme = (ThemeMode)theme;
                        break;
                    case "newtab": NewWindowForSession = false; break;
                    case "ext":
                        int.TryParse(value, out int ext);
                        ExtraInfo = ext;
                        break;
                    case "url": Url = value; break;
                    case "port":
                        int.TryParse(value, out int port);
                        LocalAPIPort = port;
                        break;
                    case "sc":
                        if (int.TryParse(value, out int category))
                            ServiceCategory = (ServiceCategoryDefines)category;
                        break;
                }
            }
            return true;
        }

        /// <summary>
        /// The arguments the UI process starts the home process with: those of its own that the
        /// home process reads (the API broker's port, the theme).
        /// </summary>
        public string HomeProcessArgs()
        {
            return $"-session={(uint)SessionDefs.Dashboard} -port={LocalAPIPort} -theme={(int)Theme}";
        }

        /// <summary>
        /// A shortcut (token, or the encrypted shortcut blob) is handed on as ExecShortcut, a
        /// diagnostic request for a computer as RunDiagTool, anything else as ExecDirect with the
        /// computer's uuid; account, category, sos, sos_admin and init_retry go with it.
        /// </summary>
        public bool ParseUri(string uri)
        {
            int start = uri.IndexOf('?');
            if (start < 0)
                start = uri.IndexOf(':');
            string query = uri.Substring(start + 1).TrimStart('/');

            URIInfoSTB info = new URIInfoSTB(query);
            try
            {
                info.ParseInfo();
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "Cannot read the URI: {0}", e.Message);
                return false;
            }

            Session = (uint)SessionDefs.BgActions;
            if (info.GetParam(UriDefs.URI_PARAM_UUID, out object uuid))
                SrvUUID = uuid.ToString();
            foreach (string key in new[] { UriDefs.URI_PARAM_ACCOUNT, UriDefs.URI_PARAM_SOS, UriDefs.URI_PARAM_INIT_RETRY })
            {
                if (info.GetParam(key, out object value))
                    ActionCommandParameters[key] = value;
            }
            if ((info.GetParam(UriDefs.URI_PARAM_CATEGORY, out object cat) || info.GetParam(UriDefs.URI_PARAM_SOS_CATEGORY, out cat)) &&
                int.TryParse(cat.ToString(), out int category))
            {
                ActionCommandParameters[UriDefs.URI_PARAM_CATEGORY] = (ServiceCategoryDefines)category;
            }
            // the home process reads sos_admin as a number (DashboardTask.HandleExecCommand)
            if (info.GetParam(UriDefs.URI_PARAM_SOS_ADMIN, out object sosAdmin) && int.TryParse(sosAdmin.ToString(), out int asAdmin))
                ActionCommandParameters[UriDefs.URI_PARAM_SOS_ADMIN] = asAdmin;

            ShortcutToken = info.GetShortcutToken();
            ShortcutSessionType = info.GetSessionType();
            if (!string.IsNullOrEmpty(ShortcutToken))
                ActionCommand = BgActionCmd.ExecShortcut;
            else if (ShortcutSessionType == SessionTypeDefs.Diagnostic)
                ActionCommand = BgActionCmd.RunDiagTool;
            else
                ActionCommand = BgActionCmd.ExecDirect;
            return true;
        }
    }

    /// <summary>
    /// How a tab looks while it is dragged out of its window.
    /// </summary>
    public enum TabDraggingStyle
    {
        WithContent,
        WithoutContent,
    }

}
