/*
 * Holds a flat JSON status record for one session. Typed properties sit over root-level keys, and
 * a nested ScriptTaskInfo wraps the "script_task_info" object. Every constructor ends by calling
 * CreateNodes, which makes sure that object exists and then wraps it, so ScriptTask is set once
 * construction completes. Getters return a default such as Remote, Unknown, 0 or "" for absent
 * keys, and setters compare against the getter before writing.
 */
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
    public class SessionStatusInfo : JsonInfoExt
    {
        public SessionStatusInfo(string jstr) : base(jstr)
        {
            CreateNodes();
        }

        public SessionStatusInfo(JsonNode jNode) : base(jNode)
        {
            CreateNodes();
        }
        /// <summary>
        /// SessionType and ServerKey only touch root keys, so setting them before CreateNodes does
        /// not interfere with the script_task_info object it adds.
        /// </summary>
        public SessionStatusInfo(SessionTypeDefs sessionType, string serverKey) : base("")
        {
            SessionType = sessionType;
            ServerKey = serverKey;
            CreateNodes();
        }

        private void CreateNodes()
        {
            // An existing script_task_info object from parsed input is reused as is. An empty one
            // is added only when the key is missing, so task data already present is kept.
            if (_jsonNode["script_task_info"] == null)
            {
                _jsonNode["script_task_info"] = new JsonObject();                
            }
            ScriptTask = new ScriptTaskInfo(_jsonNode["script_task_info"]);
        }

        public SessionTypeDefs SessionType
        {
            get
            {
                if(_jsonNode["session_type"] == null)
                {
                    return SessionTypeDefs.Remote;
                }
                
                // The stored integer is cast without a range check, so a number outside
                // SessionTypeDefs comes back as that raw enum value.
                return (SessionTypeDefs)_jsonNode["session_type"].GetValue<int>();
            }
            set
            {
                // The extra null test makes the first assignment always store the key. Without it,
                // setting Remote on a document lacking "session_type" would match the getter's
                // default and write nothing.
                if (SessionType != value || _jsonNode["session_type"] == null)
                {
                    _jsonNode["session_type"] = (int)value;
                }
            }
        }
        public SessionStatus Status
        {
            get
            {
                if (_jsonNode["session_status"] == null)
                {
                    return SessionStatus.Unknown;
                }

                return (SessionStatus)_jsonNode["session_status"].GetValue<int>();
            }
            set
            {
                // Setting Unknown on a document without "session_status" writes nothing, because
                // the getter already reports Unknown.
                if (Status != value)
                {
                    _jsonNode["session_status"] = (int)value;
                }
            }
        }

        public string ServerKey
        {
            get
            {
                if (_jsonNode["server_key"] == null) return "";

                return _jsonNode["server_key"].GetValue<string>();
            }
            set
            {
                if (ServerKey != value)
                {
                    _jsonNode["server_key"] = value;
                }
            }
        }

        public string ServerName
        {
            get
            {
                if (_jsonNode["server_name"] == null) return "";

                return _jsonNode["server_name"].GetValue<string>();
            }
            set
            {
                if (ServerName != value)
                {
                    _jsonNode["server_name"] = value;
                }
            }
        }
        public bool? RefreshServerList
        {
            get
            {
                if (_jsonNode["refresh_server_list"] == null) return false;

                return _jsonNode["refresh_server_list"].GetValue<bool>();
            }
            set
            {
                // The getter never yields null, since a missing key reads as false. Assigning null
                // still differs from false, so it writes a JSON null, which again reads as false.
                if (RefreshServerList != value)
                {
                    _jsonNode["refresh_server_list"] = value;
                }
            }
        }
        public uint ProcessId
        {
            get
            {
                // The process id is kept under the short root key "pid" and reads as 0 when that
                // key is absent.
                if (_jsonNode["pid"] == null) return 0;

                return _jsonNode["pid"].GetValue<uint>();
            }
            set
            {
                if (ProcessId != value)
                {
                    _jsonNode["pid"] = value;
                }
            }
        }
        /// <summary>
        /// Extra Information
        /// </summary>
        public int ExtraInfo
        {
            get
            {
                // Backed by the root key "extraCmd", even though the property is named ExtraInfo.
                if (_jsonNode["extraCmd"] == null) return 0;

                return _jsonNode["extraCmd"].GetValue<int>();
            }
            set
            {
                if (ExtraInfo != value)
                {
                    _jsonNode["extraCmd"] = value;
                }
            }

        }
       
        /// <summary>
        /// Assigned by CreateNodes in every constructor, wrapping the script_task_info object.
        /// </summary>
        public ScriptTaskInfo ScriptTask { get; set; }

        /// <summary>
        /// Wraps the script_task_info object with the same rules as the outer class: 0 when emm_id
        /// or task_id is missing, "" when task_name or url is missing, and writes only on change.
        /// </summary>
        public class ScriptTaskInfo : JsonInfoExt
        {
            public ScriptTaskInfo(string jstr) : base(jstr)
            {

            }

            public ScriptTaskInfo(JsonNode jNode) : base(jNode)
            {

            }
          
            public int EmmId
            {
                get
                {
                    if (_jsonNode["emm_id"] == null) return 0;

                    return _jsonNode["emm_id"].GetValue<int>();
                }
                set
                {
                    // Setting 0 on a missing emm_id leaves the key absent, because the getter
                    // already returns 0.
                    if (EmmId != value)
                    {
                        _jsonNode["emm_id"] = value;
                    }
                }
            }
            public int TaskId
            {
                get
                {
                    if (_jsonNode["task_id"] == null) return 0;

                    return _jsonNode["task_id"].GetValue<int>();
                }
                set
                {
                    if (TaskId != value)
                    {
                        _jsonNode["task_id"] = value;
                    }
                }
            }
            public string TaskName
            {
                get
                {
                    if (_jsonNode["task_name"] == null) return "";

                    return _jsonNode["task_name"].GetValue<string>();
                }
                set
                {
                    if (TaskName != value)
                    {
                        _jsonNode["task_name"] = value;
                    }
                }
            }
            public string Url
            {
                get
                {
                    if (_jsonNode["url"] == null) return "";

                    return _jsonNode["url"].GetValue<string>();
                }
                set
                {
                    // As with the other string setters here, assigning "" to a missing "url"
                    // writes nothing.
                    if (Url != value)
                    {
                        _jsonNode["url"] = value;
                    }
                }
            }
        }
    }
}
