/*
 * Describes one call on SOS invitation templates. The Func property picks the operation, and with
 * it the API identifier and HTTP method held by ApiBase. GetPath adds the template Id for Update
 * and Delete. GetContent form-encodes Name, Subject and Body for Create and Update. GetUri appends
 * that content as a query only when the method is GET.
 */
using System.Net.Http;
using System.Web;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiSosInvitation : ApiBase
    {
        /// <summary>
        /// Starts as Get with GET, which matches _func's default of Function.Get, so a first
        /// assignment of Func = Get changes nothing.
        /// </summary>
        public ApiSosInvitation() : base(ApiFulogDefine.API_SOS_INVITE_TEMPLATE_GET, HttpMethod.Get)
        {
        }

        private Function _func;

        public string Name { get; set; } = string.Empty;
        public string Subject { get; set; } = string.Empty;
        public string Body { get; set; } = string.Empty;

        /// <summary>
        /// API function
        /// </summary>
        public Function Func
        {
            get => _func;
            set
            {
                // Reassigning the current value skips the switch. A value outside the four cases
                // also leaves Api and Method as they were last set.
                if (value != _func)
                {
                    _func = value;
                    switch (value)
                    {
                        default:
                            break;

                        case Function.Get:
                            this.Api = ApiFulogDefine.API_SOS_INVITE_TEMPLATE_GET;
                            this.Method = HttpMethod.Get;
                            break;

                        case Function.Create:
                            this.Api = ApiFulogDefine.API_SOS_INVITE_TEMPLATE_CREATE;
                            this.Method = HttpMethod.Post;
                            break;

                        case Function.Update:
                            this.Api = ApiFulogDefine.API_SOS_INVITE_TEMPLATE_UPDATE;
                            this.Method = HttpMethod.Put;
                            break;

                        case Function.Delete:
                            this.Api = ApiFulogDefine.API_SOS_INVITE_TEMPLATE_DELETE;
                            this.Method = HttpMethod.Delete;
                            break;

                    }
                }
            }
        }

        /// <summary>
        /// Function description
        /// </summary>
        public string FuncDescription
        {
            get
            {
                string desc = string.Empty;
                switch (Func)
                {
                    case Function.Get:
                        desc = $"Get SOS invitation templates";
                        break;

                    case Function.Create:
                        desc = $"Create SOS invitation template";
                        break;

                    case Function.Update:
                        desc = $"Update SOS invitation template, id:{Id}";
                        break;

                    case Function.Delete:
                        desc = $"Delete SOS invitation template, id:{Id}";
                        break;

                    default:
                        desc = Func.ToString();
                        break;

                }
                return desc;
            }
        }


        /// <summary>
        /// Used only by the Update and Delete paths and descriptions. For example, Update with Id
        /// 42 gives the path '/api/fulong/v3/sos_invitation/42'.
        /// </summary>
        public int Id { get; set; }

        public override string GetPath()
        {
            string path = $"/api/fulong/v3/sos_invitation";
            if (Func == Function.Update || Func == Function.Delete)
            {
                path += $"/{Id}";
            }
            return path;
        }

        public override string GetContent()
        {
            string content = string.Empty;

            // Get and Delete send no form content.
            if (Func == Function.Create || Func == Function.Update)
            {
                content += $"name={HttpUtility.UrlEncode(Name)}&subject={HttpUtility.UrlEncode(Subject)}&text={HttpUtility.UrlEncode(Body)}";
            }
            return content;
        }

        public override string GetUri(string host)
        {
            string uri = host + GetPath();
            // Only GET requests carry GetContent in the query. For Function.Get that content is
            // empty, so the URI ends in a bare '?'.
            if (Method == HttpMethod.Get)
            {
                uri += "?" + GetContent();
            }
            return uri;
        }

        public enum Function
        {
            /// <summary>
            /// List and Modify share the values of Get and Update, so every switch and equality
            /// test in this class treats them as those two.
            /// </summary>
            Get,
            Create,
            Update,
            Delete,

            /// <summary>
            /// The callers' other names: List is the list (Get), Modify the update of a stored
            /// template (Update). Write saves a customized template; SosInvitationTemplate sends it
            /// as Create when the template is not stored yet and as Update when it is.
            /// </summary>
            List = Get,
            Modify = Update,
            Write,
        }
    }
}
