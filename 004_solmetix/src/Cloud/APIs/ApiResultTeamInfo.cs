using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud.APIs
{
    /// <summary>
    /// One entry of "team_options" in the team list reply: the STB, SOS and STA teams that sign in
    /// together, with the STB team's name and plan.
    /// </summary>
    public class ApiResultTeamInfo : JsonInfoExt
    {
        public ApiResultTeamInfo(JsonNode jnode) : base(jnode)
        {
        }

        public int StbTeamId
        {
            get => _jsonNode?["stb_team_id"]?.GetValue<int>() ?? -1;
            set => _jsonNode["stb_team_id"] = value;
        }

        public int SosTeamId
        {
            get => _jsonNode?["sos_team_id"]?.GetValue<int>() ?? -1;
            set => _jsonNode["sos_team_id"] = value;
        }

        public int StaTeamId
        {
            get => _jsonNode?["sta_team_id"]?.GetValue<int>() ?? -1;
            set => _jsonNode["sta_team_id"] = value;
        }

        public string StbTeamName
        {
            get => _jsonNode?["stb_team_name"]?.GetValue<string>() ?? string.Empty;
            set => _jsonNode["stb_team_name"] = value;
        }

        public string StbTeamPlan
        {
            get => _jsonNode?["stb_team_plan"]?.GetValue<string>() ?? "--";
            set => _jsonNode["stb_team_plan"] = value;
        }

        public int AuthMethod
        {
            get => _jsonNode?["auth_method"]?.GetValue<int>() ?? 0;
            set => _jsonNode["auth_method"] = value;
        }

        public bool Default
        {
            get => _jsonNode?["default"]?.GetValue<bool>() ?? false;
            set => _jsonNode["default"] = value;
        }

        public bool Expired
        {
            get => _jsonNode?["expired"]?.GetValue<bool>() ?? false;
            set => _jsonNode["expired"] = value;
        }

        public bool IsExpired()
        {
            return Expired;
        }

        /// <summary>
        /// The name shown in the team combo box, "name (plan)" when withPlan is set.
        /// </summary>
        public string PackTeamNameString(bool withPlan)
        {
            return withPlan ? $"{StbTeamName} ({StbTeamPlan})" : StbTeamName;
        }

        /// <summary>
        /// True when this entry holds the given teams, as saved for the account.
        /// </summary>
        public bool CheckSameTeamID(ref int stbTeam, ref int sosTeam, ref int staTeam)
        {
            return StbTeamId == stbTeam && SosTeamId == sosTeam && StaTeamId == staTeam;
        }
    }
}
