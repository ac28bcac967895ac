using solmetix.Iris;

namespace solmetix.Flows
{
    /// <summary>
    /// The pieces DashboardTask.OutputSessionCmdArgs adds after ClientData.OutputCmdArgs'
    /// " -session= -id= -name= -dev=" (App reads them back, AppLaunchInfo.ParseCommandLine).
    /// </summary>
    public static class SessionCmdLine
    {
        /// <summary>
        /// " -theme=": Dark passes its own enum value, every other theme is sent as 1;
        /// " -newtab" when new sessions open as tabs.
        /// </summary>
        public static string AppendViewArgs(string cmd, ThemeMode theme, bool newSessionToTab)
        {
            cmd += theme == ThemeMode.Dark ? string.Format(" -theme={0}", (int)theme) : " -theme=1";
            if (newSessionToTab)
            {
                cmd += " -newtab";
            }
            return cmd;
        }

        /// <summary>
        /// The argument of the session type: a remote session's " -sc=" only for a positive value;
        /// a web view's " -ext=" (its tool); a PowerShell prompt's " -ext=2" for 2 or 3, else 0.
        /// Other types get nothing.
        /// </summary>
        public static string AppendSessionArgs(string cmd, SessionTypeDefs sessionType, int extParam)
        {
            switch (sessionType)
            {
                case SessionTypeDefs.Remote:
                    if (extParam > 0)
                    {
                        cmd += string.Format(" -sc={0}", extParam);
                    }
                    break;
                case SessionTypeDefs.WebView:
                    cmd += string.Format(" -ext={0}", extParam);
                    break;
                case SessionTypeDefs.CmptV2PowerShellX64:
                    cmd += string.Format(" -ext={0}", (extParam == 2 || extParam == 3) ? 2 : 0);
                    break;
            }
            return cmd;
        }

        /// <summary>
        /// A web-view session cannot start without a URL: -346 and no " -url" for none; else the
        /// URL in quotes (spaces stay inside one argument) and 0.
        /// </summary>
        public static int AppendUrl(ref string cmd, string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                return -346;
            }
            cmd += string.Format(" -url=\"{0}\"", url);
            return 0;
        }
    }
}
