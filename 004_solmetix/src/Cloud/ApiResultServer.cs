/*
 * Wraps a JSON server response whose "data" object describes one remote machine: its details under
 * "info" and the actions allowed on it under "action". The constructor passes the "data" node to
 * ServerResultData, which builds the nested arrays and objects into lists and dictionaries once,
 * keyed by the ActionType and SessionType enums. Scalar fields are read from and written to the
 * JSON nodes on each property access. String keys map to enum values by their position in fixed
 * string arrays, so each array must stay in the same order as its enum. Time fields are parsed
 * from server strings and shifted to local time when read.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiResultServer : ApiResultBase
    {
        /// <summary>
        /// _jsonNode comes from the base class parsing jstr. When it is null or lacks "data",
        /// ServerResultData gets null, and the ?. checks in its CreateNodes leave its collections
        /// empty.
        /// </summary>
        public ApiResultServer(string jstr) : base(jstr)
        {
            Data = new ServerResultData(_jsonNode?["data"]);
        }

        /// <summary>
        /// Entry i is the key name for SessionType value i, so "chat" at index 2 maps to
        /// SessionType.Chat = 2. Convert2SessionType and Convert2SessionString both rely on this
        /// position, so a new entry needs its enum member at the same index, ahead of Unknown.
        /// </summary>
        public readonly static string[] SessionString = new string[]{
                                                       "remote",
                                                       "file",
                                                       "chat",
                                                       "cmpt",
                                                       "diagnosis",
                                                       "fileop",
                                                       "premium_tool",
                                                       "ssh",
                                                       "sftp",
                                                       };

        #region enum

        /// <summary>
        /// Values 0 to 6 follow the order of the array inside Convert2ActionType. Unknown, at 7, is
        /// returned for any name that array does not list.
        /// </summary>
        public enum ActionType
        {
            Rename = 0,
            Note,
            Disconnect,
            WakeUp,
            Reboot,
            Delete,
            Upgrade,
            // Unknown
            Unknown,
        }
        /// <summary>
        /// Numbering starts at 1, so default(RebootMode), which is 0, names no member.
        /// </summary>
        public enum RebootMode
        {
            // restart streamer
            RestartStreamer = 1,
            // normal reboot
            NormalReboot,
            // reboot to safemore
            RebootToSafeMode,
        }
        /// <summary>
        /// Values 0 to 8 match the indices of SessionString. Unknown comes after the last entry, so
        /// it has no string there and Convert2SessionString handles it separately.
        /// </summary>
        public enum SessionType
        {
            Remote = 0,
            File,
            Chat,
            Cmpt,
            Diagnosis,
            FileOp,
            PremiumTool,
            Ssh,
            SFTP,
            // Unknown
            Unknown,
        }

        #endregion

        #region convert

        /// <summary>
        /// Linear search for an exact, case-sensitive match; the index where the loop stops becomes
        /// the enum value. For "wakeup" the loop breaks at 3, giving WakeUp. For "Reboot" or null
        /// it runs on to 7, the array length, and Unknown is returned.
        /// </summary>
        public static ActionType Convert2ActionType(string action)
        {
            // The array is rebuilt on every call, and its order must match ActionType values 0 to
            // 6.
            string[] ActionTypes = new string[] {
                "rename",
                "note",
                "disconnect",
                "wakeup",
                "reboot",
                "delete",
                "upgrade",
            };

            int idx = 0;
            for (; idx < ActionTypes.Length; idx++)
            {
                if (action == ActionTypes[idx])
                {
                    break;
                }
            }
            if (idx < ActionTypes.Length)
            {
                return (ActionType)idx;
            }
            return ActionType.Unknown;
        }

        /// <summary>
        /// Same search as Convert2ActionType, run against SessionString. "ssh" stops at 7 and gives
        /// Ssh, while "SSH" or an empty string reaches 9 and gives Unknown.
        /// </summary>
        public static SessionType Convert2SessionType(string session)
        {
            int idx = 0;

            for (; idx < SessionString.Length; idx++)
            {
                if (session == SessionString[idx])
                {
                    break;
                }
            }

            if (idx < SessionString.Length)
            {
                return (SessionType)idx;
            }

            return SessionType.Unknown;
        }

        /// <summary>
        /// Inverse of Convert2SessionType for the listed members. Unknown returns its enum name,
        /// "Unknown". Any other value outside 0 to 8 raises IndexOutOfRangeException from the array
        /// lookup.
        /// </summary>
        public string Convert2SessionString(SessionType type)
        {
            if (type == SessionType.Unknown)
            {
                return type.ToString();
            }
            return SessionString[(int)type];
        }

        #endregion


        #region model

        /// <summary>
        /// Set by the constructor from the "data" node. Its lists and dictionaries are built once
        /// and are not rebuilt when that node changes later.
        /// </summary>
        public ServerResultData Data { get; set;}

        /// <summary>
        /// Its constructor runs CreateNodes, so ServerInfo and Actions are non-null after
        /// construction even when the wrapped node is null.
        /// </summary>
        public class ServerResultData : JsonInfoExt
        {
            public ServerResultData(JsonNode jnode) : base(jnode)
            {
                CreateNodes();
            }

            public class Action : JsonInfoExt
            {
                public Action(JsonNode jsonNode) : base(jsonNode)
                {
                    CreateNodes();
                }

                /// <summary>
                /// Options always starts as an empty list, and each element of the "options" array
                /// becomes an Option wrapper in array order. AsArray throws
                /// InvalidOperationException if "options" holds an object or a scalar instead of an
                /// array.
                /// </summary>
                private void CreateNodes()
                {
                    Options = [];
                    if (_jsonNode?["options"] is not null)
                    {
                        var jary = _jsonNode?["options"]?.AsArray();
                        if (jary is not null)
                        {
                            foreach (var snode in jary)
                            {
                                Options.Add(new Option(snode));
                            }
                        }
                    }
                }

                public string? Name
                {
                    get { return _jsonNode?["name"]?.GetValue<string>(); }
                    set { _jsonNode!["name"] = value; }
                }

                /// <summary>
                /// A missing "readonly" key reads as false, the fallback passed to GetBooleanValue.
                /// </summary>
                public bool Readonly
                {
                    get { return GetBooleanValue(_jsonNode?["readonly"], false); }
                    set { _jsonNode!["readonly"] = value; }
                }

                public List<Option> Options { get; set; }

                public class Option : JsonInfoExt
                {
                    public Option(JsonNode jsonNode) : base(jsonNode)
                    {
                    }

                    public string? Name
                    {
                        get { return _jsonNode?["name"]?.GetValue<string>(); }
                        set { _jsonNode!["name"] = value; }
                    }

                    public int? Mode
                    {
                        get { return _jsonNode?["mode"]?.GetValue<int>(); }
                        set { _jsonNode!["mode"] = value; }
                    }
                }
            }

            /// <summary>
            /// Always assigned by CreateNodes, which wraps "info" even when that key is missing.
            /// </summary>
            public Info ServerInfo { get; set; }

            private void CreateNodes()
            {
                ServerInfo = new Info(_jsonNode?["info"]);
                
                // Each "action" key is converted before it is added. Two unrecognised keys both
                // map to Unknown, and only the first of them is kept.
                Actions = [];
                if (_jsonNode?["action"] is not null)
                {
                    // AsObject requires "action" to be a JSON object. Each property name is taken
                    // as the action name, and its value becomes that action's wrapper.
                    foreach (var item in _jsonNode["action"]!.AsObject())
                    {
                        ActionType type = Convert2ActionType(item.Key);
                        if (!Actions.ContainsKey(type)) Actions.Add(type, new Action(item.Value!));
                    }
                }
            }

            public Dictionary<ActionType, Action> Actions { get; set; }
            
            public class Info : JsonInfoExt
            {
                public Info(JsonNode jnode) : base(jnode)
                {
                    CreateNodes();
                }

                /// <summary>
                /// Each collection is reset to empty before its key is read, so a missing key
                /// leaves an empty list or dictionary rather than null.
                /// </summary>
                private void CreateNodes()
                {
                    Domain = [];
                    if (_jsonNode?["domain"] is not null)
                    {
                        var jary = _jsonNode?["domain"]?.AsArray();
                        if (jary is not null)
                        {
                            foreach (var snode in jary)
                            {
                                // Each element is read with GetValue<string>, so an element that
                                // is not a JSON string throws.
                                Domain.Add(snode.GetValue<string>());
                            }
                        }
                    }

                    // Maps each session type key to its list of active sessions. Unrecognised keys
                    // map to Unknown, and only the first of them is kept.
                    CurrentSessions = [];
                    if (_jsonNode?["sessions"] is not null)
                    {
                        foreach (var item in _jsonNode["sessions"]!.AsObject())
                        {
                            // Each key's value must be an array. Its elements are wrapped as
                            // Session objects in order before the key is converted, so the list
                            // built for a second Unknown key is then dropped.
                            var jary = item.Value.AsArray();
                            if (jary is not null)
                            {
                                List<Session> sessions = [];
                                foreach (var snode in jary)
                                {
                                    sessions.Add(new Session(snode));
                                }
                                SessionType type = Convert2SessionType(item.Key);
                                if (!CurrentSessions.ContainsKey(type)) CurrentSessions.Add(type, sessions);
                            }
                        }
                    }

                    LastSessions = [];
                    if (_jsonNode?["last_sessions"] is not null)
                    {
                        // Unlike "sessions", each value here is a single session object rather
                        // than an array, so LastSessions holds one Session per type.
                        foreach (var item in _jsonNode["last_sessions"]!.AsObject())
                        {
                            Session last_session = new(item.Value);
                            SessionType type = Convert2SessionType(item.Key);
                            if (!LastSessions.ContainsKey(type)) LastSessions.Add(type, last_session);
                        }
                    }

                    NetworkInterfaces = [];
                    if (_jsonNode?["network_interfaces"] is not null)
                    {
                        var jary = _jsonNode?["network_interfaces"]?.AsArray();
                        if (jary is not null)
                        {
                            foreach (var snode in jary)
                            {
                                NetworkInterfaces.Add(new Common.NetworkInterface(snode));
                            }
                        }
                    }

                    if (_jsonNode?["os_logon"] is not null)
                    {
                        Login = new OSLogin(_jsonNode["os_logon"]!);
                    }

                    if (_jsonNode?["os_logon_info"] is not null)
                    {
                        LoginInfo = new(_jsonNode["os_logon_info"]!);
                    }
                }

                public string? Name
                {
                    get { return _jsonNode?["name"]?.GetValue<string>(); }
                    set { _jsonNode!["name"] = value; }
                }

                public string? HostName
                {
                    get { return _jsonNode?["host_name"]?.GetValue<string>(); }
                    set { _jsonNode!["host_name"] = value; }
                }

                public string? SPID
                {
                    get { return _jsonNode?["spid"]?.GetValue<string>(); }
                    set { _jsonNode!["spid"] = value; }
                }

                public List<string> Domain { get; set; }

                public bool Online
                {
                    // A missing "online" key reads as false, the same as a machine reported
                    // offline.
                    get { return GetBooleanValue(_jsonNode?["online"], false); }
                    set { _jsonNode!["online"] = value; }
                }

                public bool Shared
                {
                    get { return GetBooleanValue(_jsonNode?["shared"], false); }
                    set { _jsonNode!["shared"] = value; }
                }

                public string? ConnectedBy
                {
                    get { return _jsonNode?["connected_by"]?.GetValue<string>(); }
                    set { _jsonNode!["connected_by"] = value; }
                }

                /// <summary>
                /// The server string is parsed, then shifted by the local UTC offset in effect at
                /// that instant, daylight saving included. A missing or unparsable value gives null.
                /// </summary>
                public DateTime? ConnectedAt
                {
                    get
                    {
                        var strTime = _jsonNode?["connected_at"]?.GetValue<string>();
                        if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                        {
                            // Example: a stored "08:00:00" read where the local offset is +09:00
                            // at that instant becomes 17:00:00. Where the offset is -05:00, it
                            // becomes 03:00:00 on the previous day.
                            v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                            return v;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    // Writes the value's own clock reading with no offset removed, and a null
                    // value stores a JSON null. Setting 17:00:00 and reading it back where the
                    // offset is +09:00 gives 02:00:00 on the next day.
                    set
                    {
                        if (value == null)
                        {
                            _jsonNode!["connected_at"] = null;
                        }
                        else
                        {
                            _jsonNode!["connected_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                    }
                }

                /// <summary>
                /// A type gets an entry only if the server sent a key for it, so a type with no key
                /// has no entry rather than an empty list. An empty array from the server does give
                /// an entry with an empty list.
                /// </summary>
                public Dictionary<SessionType, List<Session>> CurrentSessions { get; set; }

                public Dictionary<SessionType, Session> LastSessions { get; set; }

                public string? Version
                {
                    get { return _jsonNode?["version"]?.GetValue<string>(); }
                    set { _jsonNode!["version"] = value; }
                }

                public int? SrsType
                {
                    get { return _jsonNode?["srs_type"]?.GetValue<int>(); }
                    set { _jsonNode!["srs_type"] = value; }
                }

                public string? OS
                {
                    get { return _jsonNode?["os"]?.GetValue<string>(); }
                    set { _jsonNode!["os"] = value; }
                }

                public string? OSVersion
                {
                    get { return _jsonNode?["os_version"]?.GetValue<string>(); }
                    set { _jsonNode!["os_version"] = value; }
                }

                public string? OSProduct
                {
                    get { return _jsonNode?["os_product"]?.GetValue<string>(); }
                    set { _jsonNode!["os_product"] = value; }
                }

                public string? OSBuild
                {
                    get { return _jsonNode?["os_build"]?.GetValue<string>(); }
                    set { _jsonNode!["os_build"] = value; }
                }

                public string? OSBuildRevision
                {
                    get { return _jsonNode?["os_build_rev"]?.GetValue<string>(); }
                    set { _jsonNode!["os_build_rev"] = value; }
                }

                public string? Architecture
                {
                    get { return _jsonNode?["architecture"]?.GetValue<string>(); }
                    set { _jsonNode!["architecture"] = value; }
                }

                public string? PublicIP
                {
                    get { return _jsonNode?["ip_addr"]?.GetValue<string>(); }
                    set { _jsonNode!["ip_addr"] = value; }
                }

                public string? PrivateIP
                {
                    get { return _jsonNode?["private_ip_addr"]?.GetValue<string>(); }
                    set { _jsonNode!["private_ip_addr"] = value; }
                }

                /// <summary>
                /// Uses the same parse and offset shift as ConnectedAt. A setter round trip is
                /// also not symmetric.
                /// </summary>
                public DateTime? LastActivityAt
                {
                    get
                    {
                        var strTime = _jsonNode?["last_activity_at"]?.GetValue<string>();
                        if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                        {
                            v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                            return v;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    set
                    {
                        if (value == null)
                        {
                            _jsonNode!["last_activity_at"] = null;
                        }
                        else
                        {
                            _jsonNode!["last_activity_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                    }
                }

                /// <summary>
                /// Uses the same parse and offset shift as ConnectedAt.
                /// </summary>
                public DateTime? OnlineSince
                {
                    get
                    {
                        var strTime = _jsonNode?["online_since"]?.GetValue<string>();
                        if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                        {
                            v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                            return v;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    set
                    {
                        if (value == null)
                        {
                            _jsonNode!["online_since"] = null;
                        }
                        else
                        {
                            _jsonNode!["online_since"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                    }
                }

                /// <summary>
                /// Uses the same parse and offset shift as ConnectedAt.
                /// </summary>
                public DateTime? LastSessionAt
                {
                    get
                    {
                        var strTime = _jsonNode?["last_session_at"]?.GetValue<string>();
                        if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                        {
                            v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                            return v;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    set
                    {
                        if (value == null)
                        {
                            _jsonNode!["last_session_at"] = null;
                        }
                        else
                        {
                            _jsonNode!["last_session_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                    }
                }

                public int? IdleTime
                {
                    get { return _jsonNode?["idle_time"]?.GetValue<int>(); }
                    set { _jsonNode!["idle_time"] = value; }
                }

                /// <summary>
                /// Filled in array order from "network_interfaces", and empty when that key is
                /// missing.
                /// </summary>
                public List<Common.NetworkInterface> NetworkInterfaces { get; set; }

                public bool RebootRequired
                {
                    get { return GetBooleanValue(_jsonNode?["reboot_required"], false); }
                    set { _jsonNode!["reboot_required"] = value; }
                }

                /// <summary>
                /// Uses the same parse and offset shift as ConnectedAt.
                /// </summary>
                public DateTime? UpdateRequestedAt
                {
                    get
                    {
                        var strTime = _jsonNode?["update_requested_at"]?.GetValue<string>();
                        if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                        {
                            v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                            return v;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    set
                    {
                        if (value == null)
                        {
                            _jsonNode!["update_requested_at"] = null;
                        }
                        else
                        {
                            _jsonNode!["update_requested_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                    }
                }

                public int? LastUpdateFailureCode
                {
                    // Raw failure code. LastUpgradeFailed tests only whether this key holds a
                    // non-null value.
                    get { return _jsonNode?["last_update_failure_code"]?.GetValue<int>(); }
                    set { _jsonNode!["last_update_failure_code"] = value; }
                }

                /// <summary>
                /// True whenever "last_update_failure_code" exists with a non-null value, whatever
                /// the code, so a code of 0 still gives true. A missing key, an explicit JSON null,
                /// or a wrapped node that is not a JSON object gives false.
                /// </summary>
                public bool LastUpgradeFailed
                {
                    get
                    {
                        if (_jsonNode is JsonObject jobj)
                        {
                            if (jobj.ContainsKey("last_update_failure_code") && jobj["last_update_failure_code"] != null)
                            {
                                return true;
                            }
                        }
                        return false;
                    }
                }

                /// <summary>
                /// Uses the same parse and offset shift as ConnectedAt.
                /// </summary>
                public DateTime? LastUpdateFailedAt
                {
                    get
                    {
                        var strTime = _jsonNode?["last_update_failed_at"]?.GetValue<string>();
                        if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                        {
                            v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                            return v;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    set
                    {
                        if (value == null)
                        {
                            _jsonNode!["last_update_failed_at"] = null;
                        }
                        else
                        {
                            _jsonNode!["last_update_failed_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                    }
                }

                public string? AdminNote
                {
                    get { return _jsonNode?["admin_note"]?.GetValue<string>(); }
                    set { _jsonNode!["admin_note"] = value; }
                }


                /// <summary>
                /// Wraps the "os_logon" object with its domain and user text fields.
                /// </summary>
                public class OSLogin : JsonInfoExt
                {
                    public OSLogin(JsonNode jsonNode) : base(jsonNode)
                    {
                    }

                    public string? Domain
                    {
                        get { return _jsonNode?["domain"]?.GetValue<string>(); }
                        set { _jsonNode!["domain"] = value; }
                    }

                    public string? User
                    {
                        get { return _jsonNode?["user"]?.GetValue<string>(); }
                        set { _jsonNode!["user"] = value; }
                    }
                }

                /// <summary>
                /// One session record, used both in the per-type lists of CurrentSessions and as
                /// the single entry per type in LastSessions.
                /// </summary>
                public class Session : JsonInfoExt
                {
                    public Session(JsonNode jsonNode) : base(jsonNode)
                    {
                    }

                    public string? ConnectedBy
                    {
                        get { return _jsonNode?["connected_by"]?.GetValue<string>(); }
                        set { _jsonNode!["connected_by"] = value; }
                    }

                    /// <summary>
                    /// Uses the same parse and offset shift as the Info time properties.
                    /// </summary>
                    public DateTime? ConnectedAt
                    {
                        get
                        {
                            var strTime = _jsonNode?["connected_at"]?.GetValue<string>();
                            if (strTime != null && Time.FromDateTimeString(strTime, out var v))
                            {
                                v += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(v, DateTimeKind.Utc));
                                return v;
                            }
                            else
                            {
                                return null;
                            }
                        }
                        // As in Info.ConnectedAt, the value is written without removing the local
                        // offset that the getter adds.
                        set
                        {
                            if (value == null)
                            {
                                _jsonNode!["connected_at"] = null;
                            }
                            else
                            {
                                _jsonNode!["connected_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                            }
                        }
                    }

                    public int? Duration
                    {
                        get { return _jsonNode?["duration"]?.GetValue<int>(); }
                        set { _jsonNode!["duration"] = value; }
                    }
                }

                /// <summary>
                /// Null unless "os_logon" was present when Info was constructed, so callers should
                /// check it before use.
                /// </summary>
                public OSLogin Login { get; set; }

                /// <summary>
                /// Null unless "os_logon_info" was present at construction, like Login.
                /// </summary>
                public Common.OsLogonInfo LoginInfo { get; set; }
            }
        }
        #endregion
    }
}
