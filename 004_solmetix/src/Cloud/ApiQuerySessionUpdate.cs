using System.Net.Http;
using System.Web;

namespace solmetix.Cloud
{
    /// <summary>
    /// Reports a session's progress and result to the cloud; the reply may carry a questionnaire
    /// id in its commands (see CloudCtrl.SessionUpdate).
    /// </summary>
    public class ApiQuerySessionUpdate : ApiBase
    {
        public ApiQuerySessionUpdate() : base(ApiFulogDefine.API_SESSION_UPDATE, HttpMethod.Post)
        {
        }

        public uint Category { get; set; }
        public uint Option { get; set; }
        public int Progress { get; set; }
        public int Result { get; set; }
        public string SessionId { get; set; } = string.Empty;
        public string SrcUuid { get; set; } = string.Empty;
        public string SrsUuid { get; set; } = string.Empty;

        public override string GetPath()
        {
            // The tree names no path for this call; it is named after API_SESSION_UPDATE.
            return "/api/fulong/v3/session_update";
        }

        public override string GetContent()
        {
            return "dev_uuid=" + HttpUtility.UrlEncode(DeviceUUID) +
                "&session_id=" + HttpUtility.UrlEncode(SessionId) +
                "&src_uuid=" + HttpUtility.UrlEncode(SrcUuid) +
                "&srs_uuid=" + HttpUtility.UrlEncode(SrsUuid) +
                $"&category={Category}&option={Option}&progress={Progress}&result={Result}";
        }

        public override string GetUri(string host)
        {
            return host + GetPath();
        }
    }
}
