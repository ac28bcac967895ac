/*
 * Builds the request that creates, reuses or assigns a service token. Every call sends category,
 * mode, kind, device UUID, target UUID and status as a query string, with enums written as their
 * integer codes. Some categories then append their own optional fields. GetUri places the whole
 * content after '?' in the URL, even though the method is POST.
 */
using System.ComponentModel.Design;
using System.Net.Http;
using System.Security.Cryptography;
using System.Web;

namespace solmetix.Cloud
{
    public class ApiServiceCreate : ApiBase
    {
        /// <summary>
        /// These integer values are what GetContent sends as "mode".
        /// </summary>
        public enum CreateMode
        {
            CreateNew = 1,
            ReuseOrCreateNew = 2,
            Assign = 3,
            AssignTicketBasedToken = 4,
        }

        /// <summary>
        /// These integer values are what GetContent sends as "kind".
        /// </summary>
        public enum PersistenceKind
        {
            Disposable = 1,
            Reusable = 2,
        }


        public ApiServiceCreate() : base(ApiDortenixDefine.API_SERVICE_CREATE, HttpMethod.Post)
        {
        }

        /// <summary>
        /// With all defaults the content is the shortcut-token category, mode=2, kind=1 and
        /// status=1, with empty UUID values.
        /// </summary>
        public ServiceCategoryDefines Category
        {
            get;
            set;
        } = ServiceCategoryDefines.SERVICE_ID_SHORTCUT_TOKEN;

        public CreateMode Mode
        {
            get;
            set;
        } = CreateMode.ReuseOrCreateNew;
        public PersistenceKind Kind
        {
            get;
            set;
        } = PersistenceKind.Disposable;
        public string AssignedToken
        {
            get;
            set;
        } = string.Empty;
        public string TargetId
        {
            get;
            set;
        } = string.Empty;
        public bool EnableToken
        {
            get;
            set;
        } = true;

        public string TeamId
        {
            get;
            set;
        } = string.Empty;
        public string Card
        {
            get;
            set;
        } = string.Empty;
        public string UserName
        {
            get;
            set;
        } = string.Empty;
        public string Issue
        {
            get;
            set;
        } = string.Empty;

        public override string GetPath()
        {
            return $"/api/obbero/v3/service";
        }

        public override string GetContent()
        {
            string result = string.Empty;
            result = "category=" + ((int)Category).ToString();
            result = result + "&mode=" + ((int)Mode).ToString();
            result = result + "&kind=" + ((int)Kind).ToString();
            result = result + $"&dev_uuid={HttpUtility.UrlEncode(DeviceUUID)}";
            // An empty TargetId still sends "target_dev_uuid=" with an empty value.
            result = result + $"&target_dev_uuid={HttpUtility.UrlEncode(TargetId)}";
            // Any true EnableToken sends status=1, and false sends status=0.
            result = result + $"&status=" + (EnableToken ? "1" : "0");
            // Only the cases below add fields. Any other category sends just the six base
            // parameters.
            switch (Category)
            {
                case ServiceCategoryDefines.SERVICE_ID_MSTSC_BY_ASSIGNED_TOKEN:
                case ServiceCategoryDefines.SERVICE_ID_BROWSER_BY_ASSIGNED_TOKEN:
                    {
                        // Both assigned-token categories add the URL-encoded token only when one
                        // is set.
                        if (!string.IsNullOrEmpty(AssignedToken))
                        {
                            result = result + $"&token={HttpUtility.UrlEncode(AssignedToken)}";
                        }
                    }
                    break;
                case ServiceCategoryDefines.SERVICE_ID_SOS:
                    {
                        if (!string.IsNullOrEmpty(TeamId))
                        {
                            // team_code is appended as given, without URL encoding.
                            result = result + $"&team_code={TeamId}";
                        }
                    }
                    break;
                // Adds up to four optional fields, each skipped when empty. name and issue are
                // URL-encoded, while team_code and card are not. For example, TeamId "T1" with
                // UserName "A B" appends "&team_code=T1&name=A+B".
                case ServiceCategoryDefines.SERVICE_ID_SERVICE_DESK_SOS_CALL:
                    {
                        if (!string.IsNullOrEmpty(TeamId))
                        {
                            result = result + $"&team_code={TeamId}";
                        }
                        if (!string.IsNullOrEmpty(Card))
                        {
                            result = result + $"&card={Card}";
                        }
                        if (!string.IsNullOrEmpty(UserName))
                        {
                            result = result + $"&name={HttpUtility.UrlEncode(UserName)}";
                        }
                        if (!string.IsNullOrEmpty(Issue))
                        {
                            result = result + $"&issue={HttpUtility.UrlEncode(Issue)}";
                        }
                    }
                    break;
            }
            return result;
        }

        public override string GetUri(string host)
        {
            // The same string from GetContent becomes the URL query, so every field above ends up
            // in the URL.
            return host + GetPath() + "?" + GetContent();
        }
    }    


    

}
