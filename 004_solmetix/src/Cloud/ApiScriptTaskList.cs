/*
 * Builds a POST request for the script task list. The path is fixed, and the content is a JSON
 * object holding the team id, the device UUID and the server ids as an array. GetUri returns host
 * plus path only, without the content.
 */
using System.Collections.Generic;
using System.Text.Json.Nodes;

namespace solmetix.Cloud
{
    public class ApiScriptTaskList : ApiBase
    {
        public ApiScriptTaskList() : base(ApiDortenixDefine.API_GET_SCRIPT_TASK_LIST, System.Net.Http.HttpMethod.Post)
        {
        }

        public int StbTeamId { get; set; } = 0;
        public List<int> ServerIds { get; set; } = new List<int>();

        public override string GetPath()
        {
            return string.Format("/api/obbero/v3/emm/script_task_list");
        }

        public override string GetContent()
        {
            string result = string.Empty;
            JsonArray jarray = new JsonArray();
            // Ids are copied in list order, and an empty list sends "server_ids":[]. For example,
            // StbTeamId 5 with ServerIds {3,7} gives
            // {"stb_team_id":5,"dev_uuid":…,"server_ids":[3,7]}.
            foreach(int id in ServerIds)
            {
                jarray.Add(id);
            }
            JsonNode jnode = new JsonObject();
            jnode["stb_team_id"] = StbTeamId;
            jnode["dev_uuid"] = DeviceUUID;
            jnode["server_ids"] = jarray;
            // Keys appear in the order they were assigned above.
            result = jnode.ToJsonString();
            return result;
        }

        public override string GetUri(string host)
        {
            return host + GetPath();
        }
    }
}
