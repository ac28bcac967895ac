/*
 * Builds the request for the user preference endpoint and parses its reply. ApiPreference reads
 * preferences with GET when SrsUuidList is empty. Otherwise it adds those ids to the favourite
 * computers, or removes them, with PUT, and it chooses the method as a side effect of GetContent.
 * ApiResultPreference wraps "data" at construction and copies its three id arrays into lists.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Text.Json.Nodes;
using System.Web;

using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiPreference : ApiBase
    {
        public ApiPreference() : base(ApiFulogDefine.API_PREFERENCE_GET, HttpMethod.Get) { }

        /// <summary>
        /// Defaults to true, so a caller that fills SrsUuidList without setting Remove takes those
        /// ids out of the favourites.
        /// </summary>
        public bool Remove { get; set; } = true;
        public List<string> SrsUuidList { get; set; } = new List<string>();
        public const string REMOVE_FAVORITE_SRS = "rm_favor_computers";
        public const string ADD_FAVORITE_SRS = "add_favor_computers";

        public override string GetPath()
        {
            return string.Format("/api/fulong/v3/user/preference");
        }

        /// <summary>
        /// Joins the ids with commas and URL-encodes the result; for example, ["a","b"] with Remove
        /// true gives "rm_favor_computers=a%2cb". Method is set here, so it is only accurate once
        /// GetContent or GetUri has run. An empty list gives "" and GET.
        /// </summary>
        public override string GetContent()
        {
            string submitStr = string.Empty;
            if (SrsUuidList.Count > 0)
            {
                string addSrsStr = string.Empty;
                for (int i = 0; i < SrsUuidList.Count; i++)
                {
                    if (i == 0)
                    {
                        addSrsStr = SrsUuidList[i];
                    }
                    else
                    {
                        addSrsStr += "," + SrsUuidList[i];
                    }
                }
                if (Remove)
                {
                    submitStr += REMOVE_FAVORITE_SRS + "=" + HttpUtility.UrlEncode(addSrsStr);
                }
                else
                {
                    submitStr += ADD_FAVORITE_SRS + "=" + HttpUtility.UrlEncode(addSrsStr);
                }
                Method = HttpMethod.Put;
            }
            else
            {
                Method = HttpMethod.Get;
            }
            return submitStr;
        }

        /// <summary>
        /// Content goes on the query for both GET and PUT; with an empty list the URI ends in a
        /// bare "?".
        /// </summary>
        public override string GetUri(string host)
        {
            return host + GetPath() + "?" + GetContent();
        }
    }

    public class ApiResultPreference : ApiResultBase
    {
        public ApiResultPreference(string jstr) : base(jstr) { CreateNodes(); }

        public class PreferenceResultData : JsonInfoExt
        {
            public PreferenceResultData(JsonNode jnode) : base(jnode) { CreateNodes(); }

            /// <summary>
            /// Each list is empty, never null, when its key is absent. Entries must be JSON strings
            /// for GetValue&lt;string&gt; to read them.
            /// </summary>
            void CreateNodes()
            {
                FavoriteComputers = new List<string>();
                if (_jsonNode?["favor_computers"] != null)
                {
                    foreach (var jn in _jsonNode?["favor_computers"].AsArray())
                    {
                        FavoriteComputers.Add(jn.GetValue<string>());
                    }
                }

                UpdatedComputers = new List<string>();
                if (_jsonNode?["updated_computers"] != null)
                {
                    foreach (var jn in _jsonNode?["updated_computers"].AsArray())
                    {
                        UpdatedComputers.Add(jn.GetValue<string>());
                    }
                }

                FailedComputers = new List<string>();
                if (_jsonNode?["failed_computers"] != null)
                {
                    foreach (var jn in _jsonNode?["failed_computers"].AsArray())
                    {
                        FailedComputers.Add(jn.GetValue<string>());
                    }
                }
            }

            public string Email
            {
                get { return _jsonNode?["email"]?.GetValue<string?>(); }
                set { _jsonNode["email"] = value; }
            }

            public int? Version
            {
                get { return _jsonNode?["version"]?.GetValue<int?>(); }
                set { _jsonNode["version"] = value; }
            }

            public int? PreviousVersion
            {
                get { return _jsonNode?["previous_version"]?.GetValue<int?>(); }
                set { _jsonNode["previous_version"] = value; }
            }

            /// <summary>
            /// Copied from "favor_computers" at construction; changes to these lists are not
            /// written back to the JSON.
            /// </summary>
            public List<string> FavoriteComputers { get; set; }

            public string Action
            {
                get { return _jsonNode?["action"]?.GetValue<string?>(); }
                set { _jsonNode["action"] = value; }
            }

            public List<string> UpdatedComputers { get; set; }
            public List<string> FailedComputers { get; set; }
        }

        /// <summary>
        /// Data is built once, here, from "data", even when that member is missing.
        /// </summary>
        void CreateNodes()
        {
            Data = new PreferenceResultData(_jsonNode?["data"]);
        }

        public PreferenceResultData Data { get; set; }
    }
}
