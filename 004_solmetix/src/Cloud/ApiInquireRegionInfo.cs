/*
 * Builds a GET request to the lookup endpoint that asks for one region's information, and a
 * matching result type. GetUri puts the whole query from GetContent after the path, so nothing
 * goes in a request body.
 */
using System.Net.Http;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiInquireRegionInfo : ApiBase
    {
        public string RegionCode { get; set; } = string.Empty;
        public string UserAgent { get; set; } = string.Empty;

        public ApiInquireRegionInfo() : base(ApiFulogDefine.API_GL_REGION_INFO, HttpMethod.Get) { }

        public LookupBuildMode LookupBuild { get; set; }

        public override string GetPath()
        {
            return string.Format("/api/v1/lookup");
        }

        /// <summary>
        /// UserAgent is sent as the version value, and DeviceUUID comes from ApiBase. Any
        /// LookupBuild other than Internal gives "official".
        /// </summary>
        public override string GetContent()
        {
            return string.Format("region_code={0}&dev_uuid={1}&version={2}&build_mode={3}",
                HttpUtility.UrlEncode(RegionCode),
                HttpUtility.UrlEncode(DeviceUUID),
                HttpUtility.UrlEncode(UserAgent),
                (LookupBuild == LookupBuildMode.Internal) ? "internal" : "official");
        }

        public override string GetUri(string host)
        {
            return host + GetPath() + "?" + GetContent();
        }
    }

    public class ApiResultInquireRegionInfo : ApiResultBase
    {
        public ApiResultInquireRegionInfo(string jstr) : base(jstr) { CreateNodes(); }

        public string JsonData { get; set; }

        void CreateNodes()
        {

        }
    }
}
