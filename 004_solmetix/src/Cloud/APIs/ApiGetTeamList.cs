/*
 * Describes a GET request for the team list and parses its reply. ApiGetTeamList supplies the
 * path, an empty body, and a URI made by appending the path to the host. ApiResultTeamList wraps
 * the reply JSON and builds ApiResultTeamOption from its "data" node, which turns each entry of
 * the "team_options" array into an ApiResultTeamInfo.
 */
using solmetix.Cloud.APIs;
using System.Collections.Generic;
using System.Text.Json;
using solmetix.Utilities;
using System.Web;
using System.Management;
using System.Net.Http;
using System.Text.Json.Nodes;

namespace solmetix.Cloud.APIs
{
    public class ApiGetTeamList : ApiBase
    {
        public ApiGetTeamList(ApiFulogDefine api) : base(api, HttpMethod.Get)
        {
        }

        public override string GetPath()
        {
            return "/api/fulong/v3/team_list";
        }

        public override string GetContent()
        {
            string content = "";
            return content;
        }

        public override string GetUri(string host)
        {
            return host + GetPath();
        }
    }

    public class ApiResultTeamOption : JsonInfoExt
    {
        public ApiResultTeamOption(JsonNode jnode) : base(jnode)
        {
            // When "team_options" is absent, TeamLists stays null rather than empty, so callers
            // must check for null.
            if (_jsonNode?["team_options"] != null)
            {
                TeamLists = new List<ApiResultTeamInfo>();
                var teamOptionList = _jsonNode["team_options"].AsArray();
                if ( teamOptionList != null )
                {
                    foreach ( var teamOptionNode in teamOptionList )
                    {
                        this.TeamLists.Add(new ApiResultTeamInfo(teamOptionNode));
                    }
                }
            }
        }

        public List<ApiResultTeamInfo> TeamLists { get; set; }
    }

    public class ApiResultTeamList : ApiResultBase
    {
        private ApiResultTeamOption _data = null;

        public ApiResultTeamList(string jstr) : base(jstr)
        {
        }

        public ApiResultTeamOption Data
        {
            get
            {
                // Built from the "data" node on the first read and cached for later reads.
                if (_data == null)
                {
                    ApiResultTeamOption data = new ApiResultTeamOption(_jsonNode?["data"]);
                    _data = data;
                }
                return _data;
            }
            set
            {
                // Writes the new object's root back into the wrapped JSON so the document and Data
                // stay in step; assigning null sets "data" to null.
                if (_data != value)
                {
                    _data = value;
                    _jsonNode["data"] = value?.GetRoot();
                }
            }
        }
    }
}
