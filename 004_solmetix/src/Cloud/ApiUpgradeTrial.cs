/*
 * Sends a POST to the team upgrade trial endpoint, with QueryID appended as the last path segment.
 * GetUri adds no query string after the path. An empty QueryID leaves the path ending in a slash.
 */
using System.Net.Http;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiUpgradeTrial : ApiBase
    {
        public string QueryID { get; set; } = "";
        public ApiUpgradeTrial() : base(ApiFulogDefine.API_UPGRADE_TRIAL, HttpMethod.Post)
        {
        }

        public override string GetPath()
        {
            return "/api/fulong/v3/team_upgrade_trial/"+QueryID;
        }

        public override string GetContent()
        {
            return "";
        }

        public override string GetUri(string host)
        {
            var uri = host + GetPath();
            return uri;
        }
    }
}
