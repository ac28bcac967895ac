/*
 * Builds a POST whose JSON body asks the server to run one script task on a list of servers for a
 * team. GetUri adds no query, since every value is in the body.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Text.Json.Nodes;

namespace solmetix.Cloud
{
    public class ApiRunScriptTask : ApiBase
    {
        public ApiRunScriptTask() : base(ApiFulogDefine.API_RUN_SCRIPT_TASK, HttpMethod.Post) { }

        public int StbTeamId { get; set; }
        public int ScriptTaskId { get; set; }
        public List<int> ServerIds { get; set; } = new List<int>();

        public override string GetPath()
        {
            return string.Format("/api/fulong/v3/emm/run_script_task");
        }

        /// <summary>
        /// ServerIds [3, 5] gives "server_ids":[3,5], and an empty list still sends an empty array.
        /// dev_uuid comes from ApiBase.
        /// </summary>
        public override string GetContent()
        {
            JsonArray jArray = new JsonArray();
            foreach (var serverid in ServerIds)
            {
                jArray.Add(serverid);
            }

            JsonNode jnNode = new JsonObject();
            jnNode["stb_team_id"] = StbTeamId;
            jnNode["dev_uuid"] = DeviceUUID;
            jnNode["server_ids"] = jArray;
            jnNode["script_task_id"] = ScriptTaskId;

            return jnNode.ToJsonString();
        }

        public override string GetUri(string host)
        {
            return host + GetPath();
        }
    }
}
