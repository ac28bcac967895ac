/*
 * Collects constants for reporting, survey URLs and lookup requests in CloudDefs, together with a
 * mapping from OsType to DEV_TYPE, and defines CloudServerUrlInfo, a mutable host, port and
 * security setting whose defaults come from Reset.
 */
using System.Text.Json.Nodes;
using solmetix.Iris;

namespace solmetix.Cloud
{
    public class CloudDefs
    {
        public const int API_TRACK_DATA_VERSION_V1 = 1;
        public const int API_TRACK_DATA_VERSION_V3 = 3;

        public const int API_TRACK_PRODUCT_CODE = 2;
        public const int API_TRACK_AGENT_TYPE = 1;
        public const int API_TRACK_OS_CODE = 3;
        public const int API_TRACK_DEVICE_TYPE = 3;

        public const string API_REPORTING_URL_V2 = @"https://report-v2.example/api/fulong";
        public const string API_REPORTING_URL_V3 = @"https://report-v3.example/api/fulong";

        /// <summary>
        /// Holds a printf-style %s placeholder rather than a .NET {0} one, so string.Format leaves
        /// it unchanged.
        /// </summary>
        public const string API_REPORTING_FMT_HEADER = @"Referer:%s\r\n";

        /// <summary>
        /// IOS and BLACKBERRY share DEV_TYPE_IPHONE and CHROME maps to DEV_TYPE_WEBOS; any other
        /// value, including one outside the enum, stays DEV_TYPE_UNKNOWN.
        /// </summary>
        public static DEV_TYPE OsType2DevType(OsType os)
        {
            DEV_TYPE result = DEV_TYPE.DEV_TYPE_UNKNOWN;

            switch (os)
            {
                case OsType.IOS:
                case OsType.BLACKBERRY:
                    result = DEV_TYPE.DEV_TYPE_IPHONE;
                    break;
                case OsType.ANDROID:
                    result = DEV_TYPE.DEV_TYPE_ANDROID;
                    break;
                case OsType.WINDOWS:
                    result = DEV_TYPE.DEV_TYPE_WINDOWS;
                    break;
                case OsType.MAC:
                    result = DEV_TYPE.DEV_TYPE_MAC;
                    break;
                case OsType.LINUX:
                    result = DEV_TYPE.DEV_TYPE_LINUX;
                    break;
                case OsType.CHROME:
                    result = DEV_TYPE.DEV_TYPE_WEBOS;
                    break;
            }

            return result;
        }

        public const string RMS_URL_FORMAL = @"https://survey.example/survey";
        public const string RMS_URL_TEST = @"https://survey-test.example/survey";

        public const string KEY_API_LOOKUP_PURPOSE_SIGNIN = "signin";
        public const string KEY_API_LOOKUP_PURPOSE_SIGNUP = "signup";

        public const string KEY_API_LOOKUP_BUILDMODE_OFFICIAL = "official";
        public const string KEY_API_LOOKUP_BUILDMODE_INTERNAL = "internal";

    }
    public class CloudServerUrlInfo
    {
        /// <summary>
        /// Calls Reset so a new instance starts with an empty, not null, Host, port 0 and Secure
        /// false; calling Reset later restores that state.
        /// </summary>
        public CloudServerUrlInfo()
        {
            Reset();
        }

        public string Host { get; set; }
        public uint Port { get; set; }
        public bool Secure { get; set; }

        public void Reset()
        {
            Host = string.Empty;
            Port = 0;
            Secure = false;
        }
    }
}
