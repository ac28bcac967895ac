/*
 * Sends a PUT to the src_action endpoint asking for the fixed upgrade_srs action for the device
 * whose UUID the base class holds. GetUri appends GetContent, which pairs the action code with the
 * URL-encoded UUID, to the path as a query string.
 */
using System.Net.Http;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiUpgradeSRS : ApiBase
    {
        public ApiUpgradeSRS() : base(ApiFulogDefine.API_SRC_UPGRADE_SRS, HttpMethod.Put)
        {
        }

        public override string GetPath()
        {
            return "/api/fulong/v3/src_action";
        }

        public override string GetContent()
        {
            var content = $"action_code=upgrade_srs" +
                             $"&dev_uuid={HttpUtility.UrlEncode(DeviceUUID)}";
            return content;
        }

        public override string GetUri(string host)
        {
            var uri = host + GetPath() + "?" + GetContent();
            return uri;
        }
    }
}
