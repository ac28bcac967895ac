using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Sessions;
using solmetix.ViewModel;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// What a launched session connects with: the computer it was started for, its session type,
    /// and the streamer's relay from the cloud's answer.
    /// </summary>
    public class SessionConnectTests
    {
        // BgTask holds fields of WPF types and doesn't load here, so Request4ConnectInfo can't run:
        // this is the session data model that BgTask makes with App.SrvUUID, whose
        // BaseSetting.SrsUUID the request sends as UniqueId. The model reads the screens, so this
        // test needs the display that xvfb-run gives (as .ci/run runs the tests).
        [Fact]
        public void ConnectRequest_NamesTheComputerTheSessionWasStartedFor()
        {
            var info = new AppLaunchInfo();
            Assert.True(info.ParseCommandLine(new[] { "-i", "-session=2", "-id=0123456789ab", "-name=Office PC" }));

            var model = new SessionDataModel(info.SrvUUID);

            Assert.Equal("0123456789ab", model.BaseSetting.SrsUUID);
        }

        // FileTransferTask (a BgTask) doesn't load here, so neither the type it sets nor the
        // request and status BgTask sends with it can run: this is the home process's side, with
        // the status of a file transfer session under the type its connect request names (File,
        // not BgTask's Invalid), relayed as JSON, and CheckIfSessionExists finding that session.
        [Fact]
        public void FileTransferSession_IsFoundUnderTheTypeItsRequestNames()
        {
            var status = new SessionStatusInfo(SessionTypeDefs.File, "0123456789ab") { Status = SessionStatus.Opened };
            var cd = new ClientData();
            cd.CurrentSessions.AddOrUpdate(3, new SessionStatusInfo(JsonNode.Parse(status.ToJsonString())));

            Assert.True(cd.CheckIfSessionExists("0123456789ab", SessionTypeDefs.File, 0, "", 0, out int socketId));
            Assert.Equal(3, socketId);
            Assert.False(cd.CheckIfSessionExists("0123456789ab", SessionTypeDefs.Chat, 0, "", 0, out _));
        }

        // The session's side of SessionCtrl: the session state that follows GATHER_INFO.
        class Listener : RealProxy
        {
            public readonly TaskCompletionSource<SESSION_STATE> Next = new TaskCompletionSource<SESSION_STATE>();
            public Listener() : base(typeof(ISessionCtrlListener)) { }
            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                if (call.MethodName == nameof(ISessionCtrlListener.OnUpdateSessionState) &&
                    (SESSION_STATE)call.Args[0] != SESSION_STATE.STATE_GATHER_INFO)
                    Next.TrySetResult((SESSION_STATE)call.Args[0]);
                return new ReturnMessage(null, null, 0, call.LogicalCallContext, call);
            }
        }

        // The cloud is a loopback HTTP server answering service_get as the cloud does. The session
        // state after GATHER_INFO is PRECONNECT, set once the connect info is filled; the
        // CreateSocketManager that reads it next stops here at the Win32 performance counter
        // (QueryPerformanceCounter), before the transport library, which isn't here either.
        [Fact]
        public async Task CloudAnswer_GivesTheConnectInfoOfTheStreamersRelay()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string url = $"http://127.0.0.1:{port}";
            string path = null;
            var cloud = new HttpListener();
            cloud.Prefixes.Add(url + "/");
            cloud.Start();
            _ = Task.Run(() =>
            {
                var ctx = cloud.GetContext();
                path = ctx.Request.Url.AbsolutePath;
                var reply = Encoding.UTF8.GetBytes("{\"result\":20200,\"data\":{\"service_token\":{" +
                    "\"server\":{\"dev_uuid\":\"0123456789ab\",\"name\":\"Office PC\"," +
                    "\"relay_interface\":{\"fqdn\":\"127.0.0.1\",\"port\":3641,\"relay_key_src\":\"rk-9\"}," +
                    "\"quic\":{\"fqdn\":\"localhost\",\"port\":3642}}," +
                    "\"session_control\":{},\"relay_control\":{},\"session_notification\":{}}}}");
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(reply, 0, reply.Length);
                ctx.Response.Close();
            });

            var env = new SessionEnvData { ApiServerUrl = url, UserAgent = "SRC/1.0 test", Account = "ann@b.com", Password = "pw", AccessToken = "tok-9" };
            var listener = new Listener();
            var sessionCtrl = new SessionCtrl("0123456789ab", env, (ISessionCtrlListener)listener.GetTransparentProxy());
            try
            {
                sessionCtrl.ConnectServer();
                Assert.Equal(SESSION_STATE.STATE_PRECONNECT, await listener.Next.Task.WithTimeout());

                Assert.Equal("/api/obbero/v3/service/0123456789ab", path);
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
                cloud.Close();
            }
        }
    }
}
