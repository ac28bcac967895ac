/*
 * Gathers the string keys for session JSON messages in one place, as public constants on a class
 * with no other members. Each value is the literal key name, spelling and letter case included, so
 * editing one changes the key that is read or written wherever that constant is used.
 */
namespace solmetix.Iris
{
    public class SessionJsonDef
    {
        /// <summary>
        /// Session, authentication and server keys, mostly in snake_case.
        /// </summary>
        public const string Auth = "auth";
        public const string AuthToken = "auth_token";
        public const string AccessToken = "access_token";
        public const string CloudUrl = "cloud_url";
        public const string CloudCapabilityHex = "capability_hex";
        public const string Pwd = "pwd";
        public const string Region = "region";
        public const string Spid = "spid";
        public const string HostTrackingCas = "host_tracking_cas";
        /// <summary>
        /// Some keys keep unusual forms, such as a leading digit here or all capitals in QUIC, and
        /// they must be matched exactly as written.
        /// </summary>
        public const string TwoFAVerified = "2FA_verified";
        public const string Session = "session";
        public const string DevType = "dev_type";
        public const string ServerKey = "server_key";
        public const string ServerName = "server_name";
        public const string ServerType = "server_type";
        public const string SrsType = "srs_type";
        public const string RdsUUID = "rds_uuid";
        public const string Type = "type";
        public const string SessionCategory = "session_category";
        public const string ProcessId = "pid";
        public const string Settings = "settings";
        public const string QUIC = "QUIC";
        public const string AutotestScriptFile = "autotest_script_file";

        public const string DisplayName = "display_name";
        public const string DoReconnect = "do_reconnect";
        public const string PolicySrc = "policy_src";
        /// <summary>
        /// Uses camelCase, unlike its neighbours.
        /// </summary>
        public const string PremiumRelay = "premiumRelay";
        public const string Features = "features";
        public const string SessionType = "session_type";
        public const string SessionStatus = "session_status";
        public const string RefreshServerList = "refresh_server_list";

        /// <summary>
        /// Generic wrapper keys for a message's payload and its request.
        /// </summary>
        public const string Data = "data";
        public const string Request = "request";

        /// <summary>
        /// File-listing keys in camelCase, covering each file's dates, size, folder flag and
        /// Windows attribute flags.
        /// </summary>
        public const string Files = "files";
        public const string AccessDate = "accessDate";
        public const string CopyPath = "copyPath";
        public const string CreateDate = "createDate";
        public const string FileName = "fileName";
        public const string FileSize = "fileSize";
        public const string IsFolder = "isFolder";
        public const string ModifyDate = "modifyDate";
        public const string WindowsAttr = "windowsAttr";
        public const string IsHidden = "isHidden";
        public const string IsReadonly = "isReadonly";
        public const string IsSystem = "isSystem";
        public const string QuestionNaireId = "questionNaireId";
        public const string QueryId = "queryId";
        public const string FirstSessionId = "firstSessionId";
        public const string SessionId = "sessionId";
        public const string KibanaHeader = "kibanaHeader";
        /// <summary>
        /// The remaining keys cover client capabilities and scripted tasks.
        /// </summary>
        public const string SupportBlendCursor = "support_blend_cursor";
        public const string Url = "url";
        public const string ExtraCmd = "extraCmd";
        public const string ScriptTaskInfo = "script_task_info";
        public const string EmmId = "emm_id";
        public const string TaskId = "task_id";
        public const string TaskName = "task_name";

        public SessionJsonDef() { }
    }
}
