using System.Net.Http;

namespace solmetix.Cloud
{
    /// <summary>
    /// Base of every cloud API request. CloudCtrl picks the host from Api, builds the URI with
    /// GetUri, sends GetContent as the body of a POST or PUT, and uses HeaderMediaType for the
    /// content type and the Accept header.
    /// </summary>
    public abstract class ApiBase
    {
        public const string MEDIA_TYPE_FORM = "application/x-www-form-urlencoded";

        protected ApiBase(ApiFulogDefine api, HttpMethod method)
        {
            Api = api;
            Method = method;
        }

        /// <summary>
        /// The obbero service APIs; Api stays API_NONE for them, so they go to the API server.
        /// </summary>
        protected ApiBase(ApiDortenixDefine api, HttpMethod method) : this(ApiFulogDefine.API_NONE, method)
        {
            DortenixApi = api;
        }

        public ApiFulogDefine Api { get; set; }
        public ApiDortenixDefine DortenixApi { get; set; } = ApiDortenixDefine.API_NONE;
        public HttpMethod Method { get; set; }
        public string HeaderMediaType { get; set; } = MEDIA_TYPE_FORM;

        public string DeviceUUID { get; set; } = string.Empty;
        public string DeviceName { get; set; } = string.Empty;

        public abstract string GetPath();
        public abstract string GetContent();
        public abstract string GetUri(string host);
    }
}
