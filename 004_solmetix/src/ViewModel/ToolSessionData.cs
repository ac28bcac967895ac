using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Common.ToolSession
{
    /// <summary>
    /// A reply of the V3 client's API broker (SRAPIHandler): result code, messages, commands and
    /// the request's data. The key names are the backend's snake case, as in the Cloud replies.
    /// </summary>
    public class APIDataBase : JsonInfoExt
    {
        public APIDataBase(string jstr) : base(jstr) { }
        public APIDataBase(byte[] data) : base(Encoding.UTF8.GetString(data ?? new byte[0])) { }

        public int? Result => _jsonNode?["result"]?.GetValue<int>();

        public List<string> Messages =>
            (_jsonNode?["messages"] as JsonArray)?.Select(m => m?.ToString() ?? "").ToList() ?? new List<string>();

        public CommandsData Commands => _jsonNode?["commands"] == null ? null : new CommandsData(_jsonNode["commands"]);

        public class CommandsData : JsonInfoExt
        {
            public CommandsData(JsonNode node) : base(node) { }
            public bool? ForceLogoff => _jsonNode?["force_logoff"] == null ? (bool?)null : GetBooleanValue(_jsonNode["force_logoff"]);
            /// <summary>
            /// The period (ms) to poll the notifications at, when the backend sets one.
            /// </summary>
            public uint? UpdateNotification => _jsonNode?["update_notification"] == null ? (uint?)null : (uint)GetUInt64Value(_jsonNode["update_notification"]);
        }
    }

    public class APIDataVerify : APIDataBase
    {
        public APIDataVerify(string jstr) : base(jstr) { }

        public VerifyData Data => new VerifyData(_jsonNode?["data"]);

        public class VerifyData : JsonInfoExt
        {
            public VerifyData(JsonNode node) : base(node) { }

            public User UserData => new User(_jsonNode?["user"]);
            /// <summary>
            /// The token an SSO sign-in gives, to verify with.
            /// </summary>
            public string XAuthToken => GetStringValue(_jsonNode?["xauth_token"], "");
            public Backend BackendInformation => new Backend(_jsonNode?["backend"]);

            public class User : JsonInfoExt
            {
                public User(JsonNode node) : base(node) { }

                public AuthTokens AuthenticationTokens => new AuthTokens(_jsonNode?["auth_tokens"]);
                public int? TwoFAVerified => _jsonNode?["two_fa_verified"]?.GetValue<int>();
                public int? IdleLogout => _jsonNode?["idle_logout"]?.GetValue<int>();
                public string Name => GetStringValue(_jsonNode?["name"], "");
                public string StbAlias => GetStringValue(_jsonNode?["stb_alias"], "");
                public int? AuthMethod => _jsonNode?["auth_method"]?.GetValue<int>();

                public class AuthTokens : JsonInfoExt
                {
                    public AuthTokens(JsonNode node) : base(node) { }

                    public string AccessToken { get => GetStringValue(_jsonNode?["access_token"]); set => _jsonNode["access_token"] = value; }
                    public int? AccessTokenTtl { get => _jsonNode?["access_token_ttl"]?.GetValue<int>(); set => _jsonNode["access_token_ttl"] = value; }
                    public string RefreshToken { get => GetStringValue(_jsonNode?["refresh_token"]); set => _jsonNode["refresh_token"] = value; }
                    public int? RefreshTokenTtl { get => _jsonNode?["refresh_token_ttl"]?.GetValue<int>(); set => _jsonNode["refresh_token_ttl"] = value; }
                }
            }

            public class Backend : JsonInfoExt
            {
                public Backend(JsonNode node) : base(node) { }
                public string SrcCapabilityHex => GetStringValue(_jsonNode?["src_capability_hex"]);
                public string SrsCapabilityHex => GetStringValue(_jsonNode?["srs_capability_hex"]);
            }
        }
    }

    public class APIDataUpdateAccessToken : APIDataBase
    {
        public APIDataUpdateAccessToken(string jstr) : base(jstr) { }
        public APIDataVerify.VerifyData.User.AuthTokens Data => new APIDataVerify.VerifyData.User.AuthTokens(_jsonNode?["data"]);
    }

    public class ApiDataXAuth : APIDataBase
    {
        public ApiDataXAuth(string jstr) : base(jstr) { }
        public XAuthData Data => new XAuthData(_jsonNode?["data"]);

        public class XAuthData : JsonInfoExt
        {
            public XAuthData(JsonNode node) : base(node) { }
            public string XAuthUrl => GetStringValue(_jsonNode?["xauth_url"]);
            public string XAuthSessionId => GetStringValue(_jsonNode?["xauth_session_id"]);
            public int PollingInterval => (int)GetInt64Value(_jsonNode?["polling_interval"], 5);
        }
    }

    public class ApiDataXAuthResult : APIDataVerify
    {
        public ApiDataXAuthResult(string jstr) : base(jstr) { }
    }

    public class APIDataComputerList : APIDataBase
    {
        public APIDataComputerList(byte[] data) : base(data)
        {
            Data = new ComputerListData(_jsonNode?["data"]);
        }

        public ComputerListData Data { get; }

        public class ComputerListData : JsonInfoExt, System.IDisposable
        {
            public ComputerListData(JsonNode node) : base(node) { }

            public void Dispose() { }

            public class Tag : JsonInfoExt
            {
                public Tag(JsonNode node) : base(node) { }
                public int? Id => _jsonNode?["id"]?.GetValue<int>();
                public string Name { get => GetStringValue(_jsonNode?["name"]); set => _jsonNode["name"] = value; }
                public int? ConnectionPool => _jsonNode?["connection_pool"]?.GetValue<int>();
            }

            public class Schedule : JsonInfoExt
            {
                public Schedule(JsonNode node) : base(node) { }
                public int? Id => _jsonNode?["id"]?.GetValue<int>();
                public int? TimeSlotId => _jsonNode?["time_slot_id"]?.GetValue<int>();
                public string ScheduleName => GetStringValue(_jsonNode?["name"], "");
                public string TimeSlotName => GetStringValue(_jsonNode?["time_slot_name"], "");
                public DateTime? StartTime => DateTime.TryParse(GetStringValue(_jsonNode?["start_time"], ""), out DateTime t) ? t : (DateTime?)null;
                public DateTime? EndTime => DateTime.TryParse(GetStringValue(_jsonNode?["end_time"], ""), out DateTime t) ? t : (DateTime?)null;
                public int? ConnectionPool => _jsonNode?["connection_pool"]?.GetValue<int>();
            }

            public class OOBE : JsonInfoExt
            {
                public OOBE(JsonNode node) : base(node) { }
                public string Link => GetStringValue(_jsonNode?["link"], "");
            }

            public class SRServer : JsonInfoExt
            {
                /// <summary>
                /// Capability bits of a computer (StreamerDetails.CapabilityFlags); the number is not
                /// in the tree (the caller's name).
                /// </summary>
                public enum SrsCapabilityFlags : uint
                {
                    SRS_SUPPORT_DT,
                }

                public SRServer(JsonNode node) : base(node) { }
                public string Name => GetStringValue(_jsonNode?["name"], "");
                public int? SrsType => _jsonNode?["srs_type"]?.GetValue<int>();
                public int? OS => _jsonNode?["os"]?.GetValue<int>();
                public string DevUUID => GetStringValue(_jsonNode?["dev_uuid"], "");
                public string RdsUuid => GetStringValue(_jsonNode?["rds_uuid"], "");
                public string HostName => GetStringValue(_jsonNode?["host_name"], "");
                public string Version => GetStringValue(_jsonNode?["version"], "");
                public string PublicIP => GetStringValue(_jsonNode?["pub_ip"], "");
                public string PrivateIP => GetStringValue(_jsonNode?["private_ip"], "");
                public string CapabilityHex => GetStringValue(_jsonNode?["capability_hex"], "");
                public List<int> TagIds => ((_jsonNode?["tag_ids"] as JsonArray) ?? new JsonArray()).Select(n => (int)(n?.GetValue<long>() ?? 0)).ToList();
                /// <summary>The group (tag) the list shows the computer in: the first of its tags.</summary>
                public int? TagId => TagIds.Count > 0 ? TagIds[0] : (int?)null;
                public int? ID => _jsonNode?["id"] == null ? (int?)null : (int)GetInt64Value(_jsonNode["id"]);
                public bool Online => GetBooleanValue(_jsonNode?["online"], false);
                public bool Connected => GetBooleanValue(_jsonNode?["connected"], false);
                public long? AccessPermission => _jsonNode?["access_permission"] == null ? (long?)null : GetInt64Value(_jsonNode["access_permission"]);
                public string Note => GetStringValue(_jsonNode?["note"], "");
                /// <summary>Who is logged on to the computer's OS; null when the list doesn't say.</summary>
                public solmetix.Cloud.Common.OsLogonInfo OSLogonInformation =>
                    _jsonNode?["os_logon_info"] is JsonNode n ? new solmetix.Cloud.Common.OsLogonInfo(n) : null;
                public List<int> ScheduleIds => ((_jsonNode?["schedules"] as JsonArray) ?? new JsonArray()).Select(n => (int)(n?.GetValue<long>() ?? 0)).ToList();
            }

            public List<Tag> Tags => ((_jsonNode?["tags"] as JsonArray) ?? new JsonArray()).Select(n => new Tag(n)).ToList();
            public List<Schedule> Schedules => ((_jsonNode?["schedules"] as JsonArray) ?? new JsonArray()).Select(n => new Schedule(n)).ToList();
            public OOBE Oobe => new OOBE(_jsonNode?["oobe"]);
            public List<SRServer> Servers => ((_jsonNode?["servers"] as JsonArray) ?? new JsonArray()).Select(n => new SRServer(n)).ToList();
            public int ServerCount => (_jsonNode?["servers"] as JsonArray)?.Count ?? 0;

            public SRServer GetServer(string uuid) => Servers.FirstOrDefault(s => s.DevUUID == uuid);
            public IEnumerable<SRServer> GetServerByRdsId(string rdsId) => Servers.Where(s => s.RdsUuid == rdsId);
            public IEnumerable<SRServer> GetServerByScheduleId(int id) => Servers.Where(s => s.ScheduleIds.Contains(id));
            public IEnumerable<SRServer> GetServerByTagId(int id) => Servers.Where(s => s.TagIds.Contains(id));

            private int _nextIndex = 0;

            /// <summary>
            /// The next count servers of the list; restart begins again from the first.
            /// </summary>
            public IEnumerable<SRServer> GetStreamerInfo(int count, bool restart)
            {
                if (restart)
                    _nextIndex = 0;
                var page = Servers.Skip(_nextIndex).Take(count).ToList();
                _nextIndex += page.Count;
                return page;
            }
        }
    }

    /// <summary>
    /// The broker's envelope of a reply: which request it answers and how the HTTP call went.
    /// </summary>
    public class APIBrokerReturnParam : JsonInfoExt
    {
        public APIBrokerReturnParam(string jstr) : base(jstr) { }
        public int? Request => _jsonNode?["request"]?.GetValue<int>();
        public int? HttpCode => _jsonNode?["http_code"]?.GetValue<int>();
        public int? PlayerErrorCode => _jsonNode?["player_error_code"]?.GetValue<int>();
    }

    /// <summary>
    /// The team features (request 4) and the source initialisation (request 3).
    /// </summary>
    public class APIFeature : APIDataBase
    {
        public APIFeature(string jstr) : base(jstr) { }
        public solmetix.Iris.ClientDataFeatures Data => new solmetix.Iris.ClientDataFeatures(_jsonNode?["data"]?.ToJsonString() ?? "");
    }

    /// <summary>
    /// The source policy (request 6).
    /// </summary>
    public class APIPolicySrc : APIDataBase
    {
        public APIPolicySrc(string jstr) : base(jstr) { }
        public PolicyData Data => new PolicyData(_jsonNode?["data"]);

        public class PolicyData : JsonInfoExt
        {
            public PolicyData(JsonNode node) : base(node) { }
            public solmetix.Iris.PolicySrcInfo Policy => new solmetix.Iris.PolicySrcInfo(_jsonNode?["policy"]?.ToJsonString() ?? "");
        }
    }

    /// <summary>
    /// A Kibana report the broker hands on with its heartbeat.
    /// </summary>
    public class HBSendKibana : JsonInfoExt
    {
        public HBSendKibana(string jstr) : base(jstr) { }
        public string Body => GetStringValue(_jsonNode?["body"], "");
    }
}
