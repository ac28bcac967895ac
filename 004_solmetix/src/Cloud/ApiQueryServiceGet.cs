/*
 * Builds a GET request that looks up a service by key. The key goes into the path, and the device
 * UUID, the numeric category and the session type go into the query string, plus at most one
 * filter chosen by category. GetUri joins host, path, '?' and that query string.
 */
using System.Net.Http;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiQueryServiceGet : ApiBase
    {
        public ApiQueryServiceGet() : base(ApiDortenixDefine.API_SERVICE_GET, HttpMethod.Get)
        {
        }

        public string QueryKey
        {
            get;
            set;
        } = string.Empty;

        public ServiceCategoryDefines Category
        {
            get;
            set;
        } = ServiceCategoryDefines.SERVICE_ID_REMOTE_DESKTOP;

        public string SessionType
        {
            get;
            set;
        } = "remote";

        public string TargetId
        {
            get;
            set;
        } = string.Empty;

        public string TagId
        {
            get;
            set;
        } = string.Empty;

        public override string GetPath()
        {
            // QueryKey is inserted as given, so with the default empty key the path ends in
            // "/service/".
            return $"/api/obbero/v3/service/{QueryKey}";
        }

        public override string GetContent()
        {
            string result = string.Empty;
            result = $"dev_uuid={HttpUtility.UrlEncode(DeviceUUID)}";
            result = result + $"&category={((int)Category).ToString()}";
            result = result + $"&multi_session={SessionType}";
            // Only the connection-pool group category can add target_id and only the
            // connection-pool RDS category can add tag_id, each skipped when empty. Every other
            // category sends just the three base parameters.
            if (Category == ServiceCategoryDefines.SERVICE_ID_CONNECTION_POOL_GROUP)
            {
                if (!string.IsNullOrEmpty(TargetId))
                {
                    result = result + $"&target_id={TargetId}";
                }
            }
            else if (Category == ServiceCategoryDefines.SERVICE_ID_CONNECTION_POOL_RDS)
            {
                if (!string.IsNullOrEmpty(TagId))
                {
                    result = result + $"&tag_id={TagId}";
                }
            }
            return result;
        }

        public override string GetUri(string host)
        {
            return host + GetPath() + "?" + GetContent();
        }
    }
}
