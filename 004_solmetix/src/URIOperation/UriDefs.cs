/*
 * Holds the parameter names and session-type values shared by link creation and link parsing, and
 * turns a launch string into a key-value map. BaseURIInfo.ParseInfo reads either a command-line
 * style "-key value" string or an '&'-separated query. URIInfoSTB then decrypts a "shortcut"
 * parameter, merges its inner pairs, drops the encrypted one and offers getters for session type
 * and token. URIManager creates one URIInfoSTB, wires logging into it, parses it and caches it for
 * later calls. The session-type strings must match what ShortcutHelper.ConvertSessionType writes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;

using solmetix.Utilities;

using solmetix.Cloud;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Log;
using System.Management;
using solmetix.URIOperation;
using System.Windows.Threading;
using System.Security;

using System.Web;



namespace solmetix.URIOperation
{
    public class UriDefs
    {
        /// <summary>
        /// "shortcut" holds the encrypted payload, and "token" and "sessiontype" appear inside it
        /// once it is decrypted.
        /// </summary>
        public const string URI_PARAM_SHORTCUT = "shortcut";
        public const string URI_PARAM_TOKEN = "token";
        public const string URI_PARAM_SESSION_TYPE = "sessiontype";
        public const string URI_PARAM_ACCOUNT = "account";
        public const string URI_PARAM_SOS = "sos";
        public const string URI_PARAM_UUID = "uuid";
        public const string URI_PARAM_CATEGORY = "category";
        public const string URI_PARAM_SOS_CATEGORY = "sos_category";
        public const string URI_PARAM_SOS_ADMIN = "sos_admin";
        public const string URI_PARAM_INIT_RETRY = "init_retry";

        public const string URI_PARAM_SESSION_TYPE_VAL_REMOTE = "remote";
        public const string URI_PARAM_SESSION_TYPE_VAL_FILE = "file";
        public const string URI_PARAM_SESSION_TYPE_VAL_CHAT = "chat";
        public const string URI_PARAM_SESSION_TYPE_VAL_CMPT = "cmpt";
        public const string URI_PARAM_SESSION_TYPE_VAL_DIAG = "diag";
        public const string URI_PARAM_SESSION_TYPE_VAL_CMPT_POWERSHELL = "cmpt_pshell";
        public const string URI_PARAM_SESSION_TYPE_VAL_SSH = "ssh";
        public const string URI_PARAM_SESSION_TYPE_VAL_SFTP = "sftp";
    }

    public class BaseURIInfo
    {
        /// <summary>
        /// Query pairs are stored with Dictionary.Add, so a key repeated in one string, or a second
        /// ParseInfo on the same instance, throws ArgumentException.
        /// </summary>
        protected Dictionary<string, object> Params { get; } = new Dictionary<string, object>();
        private Action<LogCategory, string> _onLog;

        public BaseURIInfo(string uri = "")
        {
            this.FullUri = uri;
        }

        public string FullUri { get; private set; }

        public virtual void ParseInfo()
        {
            if (string.IsNullOrEmpty(this.FullUri))
                return;

            // A string with no '&' that starts with '-' is read as command-line style "-key value";
            // otherwise it is read as a query string (a shortcut link has one pair only).
            if (this.FullUri.IndexOf('&') == -1 && this.FullUri.TrimStart().StartsWith("-"))
            {
                // Example: "-account bob smith -sos 12" gives account="bob smith" and sos="12";
                // words before the first key are dropped.
                string[] queryArray = this.FullUri.Trim().Split(' ');

                string key = string.Empty;
                foreach (string item in queryArray)
                {
                    if (item.StartsWith("-"))       //start with key
                    {
                        // A dash followed only by digits right after a key, as in "-retry -5", is
                        // stored as the value "-5" rather than read as a new key; Add throws if
                        // that key already has a value.
                        if (StringOperation.AllDigits(item.Substring(1)) && !string.IsNullOrEmpty(key))   //plus number
                            Params.Add(key, item);
                        else
                            key = item.Substring(1);
                    }
                    else if (!string.IsNullOrEmpty(key))                                                     //value
                        Params[key] = Params.ContainsKey(key) ? Params[key] + " " + item : item;
                }
                return;
            }
            {
                // Each "k=v" item keeps only the text between the first and second '=', so "a=b=c"
                // stores "b"; items without '=' are ignored.
                string[] queryArray = this.FullUri.Trim().Split('&');
            
                foreach(string item in queryArray)
                {
                    string[] param = item.Split('=');
                    if (param.Length >= 2)
                    {
                        Params.Add(param[0], HttpUtility.UrlDecode(param[1]));
                    }
                }
            }
        }

        public virtual bool GetParam(string key, out object value)
        {
            bool ret = false;
            // A missing key sets value to a boxed int 0, not null, so callers must check the
            // return value before using it.
            value = 0;

            object tempvalue;
            if (this.Params.TryGetValue(key, out tempvalue))
            {
                value = tempvalue;
                ret = true;
            }

            return ret;
        }

        public void SetLogger(Action<LogCategory, string> cbLog)
        {
            _onLog = cbLog;
        }

        public virtual void DumpInfo()
        {
            // Nothing is logged until SetLogger has supplied a callback.
            if (_onLog != null) 
            {
                _onLog(LogCategory.Info, "-- Base URI info --");
                foreach (KeyValuePair<string, object> item in Params)
                {
                    _onLog(LogCategory.Info, $"{item.Key}:\t{item.Value?.ToString()}");
                }
            }
        }
    }

    public class URIInfoSTB : BaseURIInfo
    {
        public URIInfoSTB(string uri = "") : base(uri) { }

        /// <summary>
        /// Returns Max when the parameter is missing or unknown.
        /// </summary>
        public SessionTypeDefs GetSessionType()
        {
            SessionTypeDefs retval = SessionTypeDefs.Max;

            object value;
            if (this.GetParam(UriDefs.URI_PARAM_SESSION_TYPE, out value))
            {
                // The stored text is lower-cased first, so "Remote" and "REMOTE" both match.
                switch (value?.ToString().ToLower())
                {
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_REMOTE: retval = SessionTypeDefs.Remote; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_FILE: retval = SessionTypeDefs.File; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_CHAT: retval = SessionTypeDefs.Chat; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_CMPT: retval = SessionTypeDefs.Cmpt; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_DIAG: retval = SessionTypeDefs.Diagnostic; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_CMPT_POWERSHELL: retval = SessionTypeDefs.CmptV2PowerShellX64; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_SSH: retval = SessionTypeDefs.Ssh; break;
                    case UriDefs.URI_PARAM_SESSION_TYPE_VAL_SFTP: retval = SessionTypeDefs.SFTP; break;
                }
            }

            return retval;
        }

        public string GetShortcutToken()
        {
            string retval = string.Empty;

            object objValue;
            if (this.GetParam(UriDefs.URI_PARAM_TOKEN, out objValue))
            {
                retval = objValue?.ToString();
            }

            return retval;
        }

        /// <summary>
        /// The base parse runs first so Params holds the outer pairs; the hex payload is then
        /// decrypted with the SESSION key, which reverses
        /// ShortcutHelper.ComposeSessionConnectionInfo, and its pairs are added. An inner key that
        /// is already present in the outer string makes Add throw.
        /// </summary>
        public override void ParseInfo()
        {
            base.ParseInfo();

            object parmstr;
            if(this.Params.TryGetValue(UriDefs.URI_PARAM_SHORTCUT, out parmstr))
            {
                foreach(string parms in Encoding.UTF8.GetString(AesApiCrypto.AesApiDecrypt(StringOperation.ToHexBytes(parmstr.ToString()), IRISUtil.VerKey.GetKey(IRISUtil.VerKey.Ver.SESSION, false))).Trim().Split('&'))
                {
                    string[] param = parms.Split('=');
                    if (param.Length >= 2)
                    {
                        Params.Add(param[0], HttpUtility.UrlDecode(param[1]));
                    }
                }

                //remove the encrypted info
                Params.Remove(UriDefs.URI_PARAM_SHORTCUT);
            }
        }
    }

    public class URIManager : ILogSource
    {
        private BaseURIInfo _uriInfo;

        public URIManager()
        {
        }

        public string ModuleName => "URIManager";

        /// <summary>
        /// The instance is built and parsed only on the first call or when createNew is true; other
        /// calls return the cached object and ignore uri.
        /// </summary>
        public BaseURIInfo GetURIInfo(string uri, bool createNew = false)
        {
            if (_uriInfo == null || createNew)
            {
                _uriInfo = new URIInfoSTB(uri);
                // Routes Error and Info to their log levels and every other category to debug, all
                // under this manager's ModuleName.
                _uriInfo.SetLogger((x, msg) =>
                {
                    switch (x)
                    {
                        case LogCategory.Error: CLogger.LOG_ERR(ModuleName, msg); break;
                        case LogCategory.Info: CLogger.LOG_INFO(ModuleName, msg); break;
                        default: CLogger.LOG_DEBUG(ModuleName, msg); break;
                    }
                });

                // Parsing runs after SetLogger, so DumpInfo on the returned object can log at
                // once.
                _uriInfo.ParseInfo();
            }

            return _uriInfo;
        }
    }
}
