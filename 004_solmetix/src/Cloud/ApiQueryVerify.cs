/*
 * Builds the query string for a credential check sent with PUT, then appends it to the host and
 * path to form the full URI. GetUri calls GetContent, which URL-encodes the account and the device
 * UUID and name held by the base class. The password is first encoded through IRISUtil, and that
 * result is then URL-encoded.
 */
using System.Net.Http;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiQueryVerify : ApiBase
    {
        public string Account { get; set; } = string.Empty;
        public string Password { get; set; } = string.Empty;
        public string CapabilityHex { get; set; } = string.Empty;
        public int AutoLogin { get; set; } = 0;

        public ApiQueryVerify() : base(ApiFulogDefine.API_VERIFY, HttpMethod.Put)
        { 
        }

        public override string GetPath()
        {
            return "/api/fulong/v3/user/verify";
        }

        /// <summary>
        /// Calls IRISUtil.EncodeCredential with a fixed first argument of 1 and returns its three
        /// values unchanged. GetContent sends them as auth_m, auth_i and the password.
        /// </summary>
        protected (string, int, string) EncodeCredential(string credential)
        {
            var (auth_m, auth_i, encByteStr) = solmetix.Utilities.IRISUtil.EncodeCredential(1, credential);

            return (auth_m, auth_i, encByteStr);
        }

        public override string GetContent()
        {
            // Fixed value sent as the os parameter; no property changes it.
            uint mode = 3;

            // The AutoLogin property is sent as the auto_login parameter.
            int auto_login = AutoLogin;

            var account = HttpUtility.UrlEncode(Account);
            var urlDevUUID = HttpUtility.UrlEncode(DeviceUUID);
            var urlDevName = HttpUtility.UrlEncode(DeviceName);

            var (auth_m, auth_i, encByteStr) = EncodeCredential(Password);
            var pwd = HttpUtility.UrlEncode(encByteStr);

            // Parameters are joined with & in this fixed order, so an empty Account still yields
            // the key as "email=".
            var content = $"email={account}" +
                             $"&password={pwd}" +
                             $"&os={mode}" +
                             $"&dev_uuid={urlDevUUID}" +
                             $"&dev_name={urlDevName}" +
                             $"&auto_login={auto_login}" +
                             $"&auth_m={auth_m}&auth_i={auth_i}" +
                             $"&capability_hex={CapabilityHex}";
            return content;
        }

        public override string GetUri(string host)
        {
            var uri = host + GetPath() + "?" + GetContent();
            return uri;
        }
    }
}
