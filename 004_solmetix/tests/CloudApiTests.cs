using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Win32;
using solmetix.Cloud;
using solmetix.definitions;
using solmetix.Sessions;
using solmetix.Utilities;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// The cloud API jobs through CloudCtrl and the Api* requests, against a small HTTP server on a
    /// loopback port that records each request and answers what the test gives it. The address
    /// comes from the client's own registry override (SPTURL, read by CloudServer).
    /// </summary>
    public class CloudApiTests : IDisposable
    {
        sealed class Seen
        {
            public string Method, Path, Body, ContentType;
            public NameValueCollection Query, Headers;
        }

        readonly HttpListener _listener = new HttpListener();
        readonly string _url;
        Seen Last;
        int Status = 200;
        string Reply = "{\"result\":20200}";

        public CloudApiTests()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _url = $"http://127.0.0.1:{port}";
            _listener.Prefixes.Add(_url + "/");
            _listener.Start();
            Task.Run(Serve);
        }

        void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); } catch { return; }
                var req = ctx.Request;
                Last = new Seen
                {
                    Method = req.HttpMethod,
                    Path = req.Url.AbsolutePath,
                    Query = req.QueryString,
                    Headers = req.Headers,
                    ContentType = req.ContentType,
                    Body = new StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd(),
                };
                var bytes = Encoding.UTF8.GetBytes(Reply);
                ctx.Response.StatusCode = Status;
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        public void Dispose()
        {
            _listener.Close();
        }

        // The client's setting for a fixed server: SPTURL under its registry key, which CloudServer
        // reads when it is made for a registry URL.
        CloudCtrl MakeCtrl(string accessToken = "")
        {
            using (var reg = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                reg.SetStringValue("SPTURL", _url);
            }
            var server = new CloudServer(true, true, false);
            server.LoadInfo();
            string host = server.GetInfo();
            return new CloudCtrl(new CloudCtrl.EnvData
            {
                Host = host,
                ApiServerUrl = host,
                DeviceUUID = "dev-1",
                DeviceName = "PC 1",
                UserAgent = "SRC/1.0 test",
                Region = "eu",
                AccessToken = accessToken,
            });
        }

        [Fact]
        public async Task LookupRegion_SendsGetWithoutAuthorization_AndAppliesRegionFqdn()
        {
            Reply = "{\"result\":20200,\"data\":{\"recommended_region\":\"US\",\"region_fqdns\":[" +
                    "{\"region_code\":\"eu\",\"api\":\"eu.api\",\"tracking_cas\":\"eu.cas\"}," +
                    "{\"region_code\":\"us\",\"api\":\"us.api\",\"tracking_cas\":\"us.cas\"}]}}";
            var ctrl = MakeCtrl();

            var (status, code, json) = await ctrl.LookupRegion(LookupPurpose.Signin, "a@b.com", LookupBuildMode.Official);

            Assert.Equal((200, 20200), (status, code));
            Assert.Equal("GET", Last.Method);
            Assert.Equal("/api/v1/lookup", Last.Path);
            Assert.Equal("signin", Last.Query["purpose"]);
            Assert.Equal("a@b.com", Last.Query["email"]);
            Assert.Equal("dev-1", Last.Query["dev_uuid"]);
            Assert.Equal("official", Last.Query["build_mode"]);
            Assert.Null(Last.Headers["Authorization"]);
            Assert.Equal("dev-1", Last.Headers["X-SP-DevUUID"]);
            Assert.Equal("eu", Last.Headers["X-SP-Region"]);
            Assert.Equal("", Last.Body);

            var lookup = new ApiResultLookup(json);
            Assert.Equal(2, lookup.Data.RegionFqdns.Count);
            Assert.True(ctrl.ApplyFqdn(lookup));
            Assert.Equal("US", ctrl.EnvironmentData.Region);
            Assert.Equal("https://us.api", ctrl.EnvironmentData.ApiServerUrl);
            Assert.Equal("https://us.cas", ctrl.EnvironmentData.HostTrackingCas);
        }

        [Fact]
        public async Task LoginVerify_SendsPutWithBasicAuth_AndKeepsTheToken()
        {
            Reply = "{\"result\":20200,\"data\":{\"user\":{\"name\":\"Ann\",\"stb_alias\":\"ann-stb\"," +
                    "\"auth_tokens\":{\"access_token\":\"tok-9\",\"access_token_ttl\":3600}}}}";
            var ctrl = MakeCtrl();

            var (status, code, json) = await ctrl.LoginVerify("ann@b.com", "pw");

            Assert.Equal((200, 20200), (status, code));
            Assert.Equal("PUT", Last.Method);
            Assert.Equal("/api/fulong/v3/user/verify", Last.Path);
            Assert.Equal("ann@b.com", Last.Query["email"]);
            Assert.Equal("PC 1", Last.Query["dev_name"]);
            Assert.Equal("3", Last.Query["os"]);
            Assert.StartsWith("email=ann%40b.com&password=", Last.Body);
            Assert.StartsWith("application/x-www-form-urlencoded", Last.ContentType);
            Assert.False(string.IsNullOrEmpty(Last.Headers["Authorization"]));
            Assert.DoesNotContain("Bearer", Last.Headers["Authorization"]);

            var result = new ApiResultVerify(json);
            Assert.Equal("tok-9", result.Data.User.AuthTokens.AccessToken);
            Assert.Equal(3600, result.Data.User.AuthTokens.AccessTokenTTL);
            Assert.Equal("tok-9", ctrl.EnvironmentData.AccessToken);
            Assert.Equal("Ann", ctrl.EnvironmentData.Name);
            Assert.Equal("ann-stb", ctrl.EnvironmentData.NameSTB);
        }

        [Fact]
        public async Task SrcActionRestart_SendsPutToSrcAction_WithBearerToken()
        {
            Reply = "{\"result\":40400,\"messages\":[\"offline\"],\"data\":{}}";
            var ctrl = MakeCtrl("tok-9");

            var (status, code, json) = await ctrl.DoSrcActionRestartSrs("srs-7", (int)ApiSrcActionRestartSrs.RestartMode.NormalReboot);

            Assert.Equal((200, 40400), (status, code));
            Assert.Equal("PUT", Last.Method);
            Assert.Equal("/api/fulong/v3/src_action", Last.Path);
            Assert.Equal("reboot_srs", Last.Query["action_code"]);
            Assert.Equal("2", Last.Query["mode"]);
            Assert.Equal("srs-7", Last.Query["dev_uuid"]);
            Assert.Equal("action_code=reboot_srs&mode=2&dev_uuid=srs-7", Last.Body);
            Assert.Equal("Bearer tok-9", Last.Headers["Authorization"]);

            var result = new ApiResultSrcAction(json);
            Assert.False(result.IsSuccess());
            Assert.Equal("offline", result.Messages);
            Assert.NotNull(result.Data);
        }

        [Fact]
        public async Task FailedCalls_ReturnStatusWithoutBody()
        {
            var ctrl = MakeCtrl("tok-9");

            // an HTTP error: its status, no result code, no body
            Status = 503;
            Assert.Equal((503, 0, ""), await ctrl.DoSrcActionWakeup("srs-7"));

            // no server at all: status 0
            _listener.Close();
            Assert.Equal((0, 0, ""), await ctrl.DoSrcActionWakeup("srs-7"));
        }

        sealed class GenListener : ICloudServerListener
        {
            public readonly ManualResetEventSlim Done = new ManualResetEventSlim();
            public int Result;
            public string Url;
            public void OnUpdateInfraGenResult(int result, uint infraGenStatus, string url)
            {
                Result = result;
                Url = url;
                Done.Set();
            }
        }

        [Fact]
        public void DetectInfraGen_EchoesTheRegistryServer()
        {
            MakeCtrl();
            var server = new CloudServer(true, true, false) { HttpUserAgent = "SRC/1.0 test" };
            server.LoadInfo();
            var listener = new GenListener();
            server.RegisterListener(listener);

            Assert.True(server.DetectInfraGen());
            Assert.True(listener.Done.Wait(20000));

            Assert.NotEqual((int)CloudServerReturnCode.Failed, listener.Result);
            Assert.Equal(_url, listener.Url);
            Assert.Equal("GET", Last.Method);
            Assert.StartsWith("/api/v1/echo/", Last.Path);
            Assert.Null(Last.Headers["Authorization"]);
        }

        // The session's side of SessionCtrl: the session state that follows GATHER_INFO.
        class SessionListener : RealProxy
        {
            public readonly TaskCompletionSource<SESSION_STATE> Next = new TaskCompletionSource<SESSION_STATE>();
            public SessionListener() : base(typeof(ISessionCtrlListener)) { }
            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                if (call.MethodName == nameof(ISessionCtrlListener.OnUpdateSessionState) &&
                    (SESSION_STATE)call.Args[0] != SESSION_STATE.STATE_GATHER_INFO)
                    Next.TrySetResult((SESSION_STATE)call.Args[0]);
                return new ReturnMessage(null, null, 0, call.LogicalCallContext, call);
            }
        }

        // The cloud answers service_get as the cloud does. The session state after GATHER_INFO is
        // PRECONNECT, set once the connect info is filled; the CreateSocketManager that reads it
        // next stops here at the Win32 performance counter (QueryPerformanceCounter), before the
        // transport library, which isn't here either.
        [Fact]
        public async Task CloudAnswer_GivesTheConnectInfoOfTheStreamersRelay()
        {
            Reply = "{\"result\":20200,\"data\":{\"service_token\":{" +
                    "\"server\":{\"dev_uuid\":\"0123456789ab\",\"name\":\"Office PC\"," +
                    "\"relay_interface\":{\"fqdn\":\"127.0.0.1\",\"port\":3641,\"relay_key_src\":\"rk-9\"}," +
                    "\"quic\":{\"fqdn\":\"localhost\",\"port\":3642}}," +
                    "\"session_control\":{},\"relay_control\":{},\"session_notification\":{}}}}";
            var env = new SessionEnvData { ApiServerUrl = _url, UserAgent = "SRC/1.0 test", Account = "ann@b.com", Password = "pw", AccessToken = "tok-9" };
            var listener = new SessionListener();
            var sessionCtrl = new SessionCtrl("0123456789ab", env, (ISessionCtrlListener)listener.GetTransparentProxy());
            try
            {
                sessionCtrl.ConnectServer();
                Assert.Equal(SESSION_STATE.STATE_PRECONNECT, await listener.Next.Task.WithTimeout());

                Assert.Equal("/api/obbero/v3/service/0123456789ab", Last.Path);
                Assert.Equal(SRS_CONNECT_TYPE.WAN_RELAY, env._ConnectInfo.ConnectionType);
                Assert.Equal("127.0.0.1", env._ConnectInfo.Host);
                Assert.Equal(3641, env._ConnectInfo.Port);
                Assert.Equal("rk-9", env._ConnectInfo.RelayKey);
                Assert.Equal(JalbeLio.QUIC.CURRENT_VERSION, env._ConnectInfo.QuicVersion);
                Assert.Equal("localhost", env._ConnectInfo.QuicServerHost);
                Assert.Equal(3642, env._ConnectInfo.QuicServerPort);
                Assert.Equal("rk-9", env._ConnectInfo.QuicKey);
            }
            finally
            {
                sessionCtrl.CloseServer();
            }
        }
    }
}
