using solmetix.Iris;

namespace solmetix.Sessions
{
    /// <summary>
    /// The session type names sent to the cloud ("session_type") and used as the session's socket
    /// name; the same words as the URI's sessiontype values (UriDefs).
    /// </summary>
    public static class MultiSessionType
    {
        public const string REMOTE = "remote";
        public const string FILE = "file";
        public const string CHAT = "chat";
        public const string CMPT = "cmpt";
        public const string DIAG = "diag";
        public const string SSH = "ssh";
        public const string SFTP = "sftp";

        /// <summary>
        /// Types without a name of their own (the premium tools) are sent as remote.
        /// </summary>
        public static string FromSessionTypeDefs(SessionTypeDefs type)
        {
            switch (type)
            {
                case SessionTypeDefs.File: return FILE;
                case SessionTypeDefs.Chat: return CHAT;
                case SessionTypeDefs.Cmpt:
                case SessionTypeDefs.CmptV2PowerShellX64: return CMPT;
                case SessionTypeDefs.Diagnostic: return DIAG;
                case SessionTypeDefs.Ssh: return SSH;
                case SessionTypeDefs.SFTP: return SFTP;
                default: return REMOTE;
            }
        }
    }
}
