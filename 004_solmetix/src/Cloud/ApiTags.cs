/*
 * Builds requests that create, rename or delete a tag, and parses the tag list in the reply.
 * Operation decides the path in GetPath and the HTTP method and content in GetContent, so Method
 * is only settled once GetContent or GetUri has run. ApiResultTags wraps "data" in its constructor
 * and copies each "tags" entry into a TagItem. It writes the list back into the JSON only when
 * ToJsonString is called.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Web;

using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiTags : ApiBase
    {
        public const int DEFAULT_TAG_ID = 0;
        public const string DEFAULT_TAG_NAME = "Default";

        /// <summary>
        /// Used by Create and Rename; Delete ignores it.
        /// </summary>
        public string TagName { get; set; } = DEFAULT_TAG_NAME;
        public StbGroupKind TagKind { get; set; } = StbGroupKind.Computer;

        public ApiTags() : base(ApiFulogDefine.API_TAGS, HttpMethod.Post) { }

        /// <summary>
        /// Rename and Delete address one tag by id; for example, TagId 7 gives
        /// "/api/fulong/v3/tags/7". Create posts to the collection path.
        /// </summary>
        public override string GetPath()
        {
            string basePath = "/api/fulong/v3/tags";
            switch (Operation)
            {

                case TagOp.Rename:
                case TagOp.Delete:
                    basePath += string.Format("/{0}", TagId);
                    break;
            }
            return basePath;
        }

        /// <summary>
        /// Rename is the first member, so an ApiTags whose Operation is never set performs a
        /// rename.
        /// </summary>
        public TagOp Operation { get; set; }
        public int TagId { get; set; }

        /// <summary>
        /// Rename uses PUT with "name=...", Delete uses DELETE with no content, and Create uses
        /// POST with the name and the integer value of TagKind. Any other value leaves Method as it
        /// was, which is POST from the constructor.
        /// </summary>
        public override string GetContent()
        {
            string data = string.Empty;
            switch (Operation)
            {
                case TagOp.Rename:
                    Method = HttpMethod.Put;
                    data += string.Format("name={0}", HttpUtility.UrlEncode(TagName));
                    break;
                case TagOp.Delete:
                    Method = HttpMethod.Delete;
                    break;
                case TagOp.Create:
                    Method = HttpMethod.Post;
                    data += string.Format("name={0}", HttpUtility.UrlEncode(TagName));
                    data += string.Format("&kind={0}", (int)TagKind);
                    break;
                default:
                    break;
            }
            return data;
        }

        /// <summary>
        /// Content goes on the query only for methods other than POST and PUT, and only when it is
        /// not empty. With the three operations that never happens, since Delete has no content.
        /// </summary>
        public override string GetUri(string host)
        {
            string res = host + GetPath();
            string v = GetContent();
            if (Method != HttpMethod.Post && Method != HttpMethod.Put && !string.IsNullOrEmpty(v))
            {
                res = res + "?" + v;
            }
            return res;
        }

        public enum TagOp
        {
            Rename,
            Delete,
            Create
        }
    }

    public class ApiResultTags : ApiResultBase
    {
        public ApiResultTags(string jstr) : base(jstr) { info = new TagsResultData(_jsonNode?["data"]); }

        public class TagsResultData : JsonInfoExt
        {
            public TagsResultData(System.Text.Json.Nodes.JsonNode jnode) : base(jnode) { CreateNodes(); }

            void CreateNodes()
            {
                Tags = new List<TagItem>();
                if (_jsonNode?["tags"] != null)
                {
                    var jar = _jsonNode?["tags"].AsArray();
                    if (jar != null)
                    {

                        foreach (var jn in jar)
                        {
                            Tags.Add(new TagItem(jn));
                        }

                    }
                }
            }

            public List<TagItem> Tags { get; set; }

            /// <summary>
            /// When Tags is empty, the existing "tags" node is left as it is, so clearing the list
            /// does not clear the JSON.
            /// </summary>
            public override string ToJsonString()
            {
                if (Tags.Count > 0)
                {
                    var jnArray = new System.Text.Json.Nodes.JsonArray();
                    foreach (var item in Tags)
                    {
                        // Each tag is reparsed from its serialised string, so "tags" stays an
                        // array of objects.
                        jnArray.Add(System.Text.Json.Nodes.JsonNode.Parse(item.ToJsonString()));
                    }
                    _jsonNode["tags"] = jnArray;
                }
                return base.ToJsonString();
            }

            public class TagItem : JsonInfoExt
            {

                public TagItem(System.Text.Json.Nodes.JsonNode jnode) : base(jnode)
                {

                }

                public int? Id
                {
                    get { return _jsonNode?["tag_id"]?.GetValue<int?>(); }
                    set { _jsonNode["tag_id"] = value; }
                }

                public string Name
                {
                    get { return _jsonNode?["tag_name"]?.GetValue<string?>(); }
                    set { _jsonNode["tag_name"] = value; }
                }

                public int? Kind
                {
                    get { return _jsonNode?["tag_kind"]?.GetValue<int?>(); }
                    set { _jsonNode["tag_kind"] = value; }
                }
            }
        }

        private TagsResultData info = null;

        public TagsResultData Data
        {
            get { return info; }
            set { info = value; _jsonNode["data"] = value.GetRoot(); }
        }
    }
}
