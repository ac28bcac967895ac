using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// Typed view over the "data" object of script-task replies; the lists are copied once at
    /// construction, so later edits to the JSON are not reflected in them.
    /// </summary>
    public class ScriptTaskResultData : JsonInfoExt
    {
        public ScriptTaskResultData(JsonNode jnode) : base(jnode)
        {
            CreateNodes();
        }

        public int StbTeamId
        {
            get => (int)GetInt64Value(_jsonNode?["stb_team_id"], 0);
            set => _jsonNode["stb_team_id"] = value;
        }

        /// <summary>
        /// Filled once by CreateNodes; the getter does not reread "eligible_server_ids".
        /// </summary>
        public List<int> EligibleServerIds
        {
            get;
            set;
        }

        public List<SkippedServerInfo> SkippedServers
        {
            get;
            set;
        }

        public string HistoryLogUrl
        {
            get => GetStringValue(_jsonNode?["history_log_url"], "");
            set => _jsonNode["history_log_url"] = value;
        }

        public List<ApiResultScriptTask> ScriptTaskList
        {
            get;
            set;
        }
        
        public ApiResultRunTaskInfo RunTaskInfo
        {
            get;
            set;
        }




        /// <summary>
        /// Each list is always created, even when its key is missing or null, so callers can
        /// iterate without null checks.
        /// </summary>
        private void CreateNodes()
        {
            EligibleServerIds = new List<int>();
            JsonArray? jarray = null;
            if (_jsonNode?["eligible_server_ids"] != null)
            {
                jarray = _jsonNode["eligible_server_ids"]?.AsArray();
                if (jarray != null)
                {
                    foreach(JsonNode node in jarray)
                    {
                        // GetValue<int> throws if an element is not an integer value, for example
                        // a string or null entry.
                        EligibleServerIds.Add(node.GetValue<int>());
                    }
                }
            }

            SkippedServers = new List<SkippedServerInfo>();
            // The key is "skipped_server_ids", but each element is read as an object with "id" and
            // "reason", not as a bare number.
            if (_jsonNode?["skipped_server_ids"] != null)
            {
                jarray = _jsonNode["skipped_server_ids"]?.AsArray();
                if (jarray != null)
                {
                    foreach (JsonNode node in jarray)
                    {
                        SkippedServers.Add(new SkippedServerInfo(node));
                    }
                }
            }
            ScriptTaskList = new List<ApiResultScriptTask>();
            if (_jsonNode?["script_tasks"] != null)
            {
                jarray = _jsonNode["script_tasks"]?.AsArray();
                if (jarray != null)
                {
                    foreach (JsonNode node in jarray)
                    {
                        ScriptTaskList.Add(new ApiResultScriptTask(node));
                    }
                }
            }
            // Built even when "run_task_info" is absent; NextStepUrl then reads as an empty
            // string.
            RunTaskInfo = new ApiResultRunTaskInfo(_jsonNode?["run_task_info"]);
        }

        /// <summary>
        /// One server the server-side filter left out, with its id and the reason text.
        /// </summary>
        public class SkippedServerInfo : JsonInfoExt
        {
            public SkippedServerInfo(JsonNode jnode) : base(jnode)
            {
            }

            public int ID
            {
                // The 64-bit value is narrowed to int; a missing id reads as 0.
                get => (int)GetInt64Value(_jsonNode?["id"], 0);
                set => _jsonNode["id"] = value;
            }
            public string Reason
            {
                get => GetStringValue(_jsonNode?["reason"], "");
                set => _jsonNode["reason"] = value;
            }
        }

        public class ApiResultScriptTask : JsonInfoExt
        {
            public ApiResultScriptTask(JsonNode jnode) : base(jnode)
            {
            }

            public int ScriptTaskId
            {
                get => (int)GetInt64Value(_jsonNode?["script_task_id"], 0);
                set => _jsonNode["script_task_id"] = value;
            }

            public string Name
            {
                get => GetStringValue(_jsonNode?["name"], "");
                set => _jsonNode["name"] = value;
            }

            public string Description
            {
                get => GetStringValue(_jsonNode?["desc"], "");
                set => _jsonNode["desc"] = value;
            }

            public int Kind
            {
                get => (int)GetInt64Value(_jsonNode?["kind"], 0);
                set => _jsonNode["kind"] = value;
            }

            public string KindName
            {
                get => GetStringValue(_jsonNode?["kind_name"], "");
                set => _jsonNode["kind_name"] = value;
            }

            public string? UpdatedBy
            {
                get => _jsonNode?["updated_by"]?.GetValue<string>();
                set => _jsonNode["updated_by"] = value;
            }

            /// <summary>
            /// Read as a timestamp string and shifted by the local offset in effect at that time,
            /// daylight saving included; for example, at UTC+9 a stored 01:00 reads as 10:00.
            /// </summary>
            public DateTime? UpdatedAt
            {
                get
                {
                    if (Time.FromDateTimeString(_jsonNode?["updated_at"]?.GetValue<string>(), out DateTime dtm))
                    {
                        dtm += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(dtm, DateTimeKind.Utc));
                        return dtm;
                    }
                    return null;
                }
                set
                {
                    if (value.HasValue)
                    {
                        // The setter writes the value as given, without removing the offset added
                        // by the getter, so a read followed by a write moves the stored time.
                        _jsonNode["updated_at"] = value.Value.ToString("yyyy/MM/dd HH:mm:ss");
                    }
                    else
                    {
                        _jsonNode["updated_at"] = null;
                    }
                }
            }
            public string? CreatedBy
            {
                get => _jsonNode?["created_by"]?.GetValue<string>();
                set => _jsonNode["created_by"] = value;
            }

            public DateTime? CreatedAt
            {
                get
                {
                    if (Time.FromDateTimeString(_jsonNode?["created_at"]?.GetValue<string>(), out DateTime dtm))
                    {
                        dtm += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(dtm, DateTimeKind.Utc));
                        return dtm;
                    }
                    return null;
                }
                set
                {
                    if (value.HasValue)
                    {
                        _jsonNode["created_at"] = value.Value.ToString("yyyy/MM/dd HH:mm:ss");
                    }
                    else
                    {
                        _jsonNode["created_at"] = null;
                    }
                }
            }
        }

        public class ApiResultRunTaskInfo : JsonInfoExt
        {
            public ApiResultRunTaskInfo(JsonNode jnode) : base(jnode)
            {
            }
            public string NextStepUrl
            {
                get => GetStringValue(_jsonNode?["next_step_url"], "");
                set => _jsonNode["next_step_url"] = value;
            }
        }
    }

}
