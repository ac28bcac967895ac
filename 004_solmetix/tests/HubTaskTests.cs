using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using solmetix.Communication;
using solmetix.Flows;
using solmetix.Iris;
using Xunit;

namespace solmetix.Tests
{
    public class HubTaskTests
    {
        // A task of each role, as UITask (hub) and BgTask (client) are: the hub answers a request
        // with the reply of the same number, as UITask.HandleClientCount does.
        class Task4Test : BaseTask
        {
            public Task4Test(BidirectionalSocket.RoleType role, int port) : base(role, port) { }
            public readonly TaskCompletionSource<JsonNode> Json = new TaskCompletionSource<JsonNode>();
            public readonly TaskCompletionSource<(UIReqTag, string)> Raw = new TaskCompletionSource<(UIReqTag, string)>();
            public BidirectionalSocket Socket => InternalSocket;
            public int HubPort => Port;

            protected override bool OnReceiveJson(JsonNode jNode, int socketId = 0)
            {
                if (jNode["Request"] != null)
                {
                    var reply = new JsonObject { ["Response"] = jNode["Request"].GetValue<int>(), ["UIKey"] = jNode["UIKey"]?.GetValue<string>() };
                    InternalSocket.Send(reply.ToJsonString(), socketId);
                }
                Json.TrySetResult(jNode);
                return true;
            }
            public byte[] RawData;
            protected override void OnReceiveRaw(UIReqTag tag, byte[] data, int bytesReceived, int socketId = 0)
            {
                RawData = data;
                Raw.TrySetResult((tag, Encoding.UTF8.GetString(data, 0, bytesReceived)));
            }
            protected override bool InitLogger() => true;
            protected override void OnSyncCleanClipboard() { }
            protected override void OnUpdateVoiceCallStatus(bool status) { }
        }

        static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        static async Task<(Task4Test hub, Task4Test client)> StartPair()
        {
            int port = FreePort();
            var hub = new Task4Test(BidirectionalSocket.RoleType.Server, port);
            var client = new Task4Test(BidirectionalSocket.RoleType.Client, port);
            Task hubRun = hub.Run();
            await Task.Delay(200);
            await client.Run();
            await hubRun;
            return (hub, client);
        }

        [Fact]
        public async Task HubAnswersARequestOfAClient()
        {
            var (hub, client) = await StartPair();
            try
            {
                client.Socket.Send(new JsonObject { ["Request"] = (int)RequestType.ClientCount, ["UIKey"] = "k1" }.ToJsonString());

                var request = await hub.Json.Task.WithTimeout();
                Assert.Equal((int)RequestType.ClientCount, request["Request"].GetValue<int>());
                var reply = await client.Json.Task.WithTimeout();
                Assert.Equal((int)UIRespDefs.UI_RESP_CLIENT_COUNT_IN_ALL_SESSIONS, reply["Response"].GetValue<int>());
                Assert.Equal("k1", reply["UIKey"].GetValue<string>());
            }
            finally
            {
                client.Socket.Close();
                hub.Socket.Close();
            }
        }

        // The hub's window events of a tab (Selected, the tab window's handle) reach a session
        // process this way; its handler, CommonSessionTask.OnReceiveRaw, is a BgTask's and doesn't
        // load here, so the test of a file transfer or chat tab's selection stops at this dispatch.
        [Fact]
        public async Task AFrameThatIsNoJsonGoesToTheRawHandler()
        {
            var (hub, client) = await StartPair();
            try
            {
                byte[] data = Encoding.UTF8.GetBytes("window event");
                client.Socket.Send(data, data.Length, UIReqTag.TabWinEvent);

                var (tag, text) = await hub.Raw.Task.WithTimeout();
                Assert.Equal(UIReqTag.TabWinEvent, tag);
                Assert.Equal("window event", text);
                Assert.False(hub.Json.Task.IsCompleted);
            }
            finally
            {
                client.Socket.Close();
                hub.Socket.Close();
            }
        }

        // UITask, BgTask and DashboardTask hold fields of WPF types and don't load here, so neither
        // the hub's routing (UITask.HandleRelay) nor the home process's answer can run: this is the
        // session's request as BgTask.Request4ConnectInfo sends it, with the one-argument RelaySend,
        // reaching the hub addressed to -1, which HandleRelay sends on to HubSocketId, the home
        // process (the first client).
        [Fact]
        public async Task ConnectInfoRequestOfASession_IsForTheHomeProcess()
        {
            var (hub, home) = await StartPair();
            var session = new Task4Test(BidirectionalSocket.RoleType.Client, hub.HubPort);
            try
            {
                await session.Run();
                string request = new JsonObject
                {
                    ["Request"] = (int)RequestTag.Request_SessionConnectInfo,
                    ["UniqueId"] = "0123456789ab",
                    ["SessionType"] = (int)SessionTypeDefs.Remote,
                }.ToJsonString();
                Assert.True(session.Socket.RelaySend(request) > 0);

                var (tag, _) = await hub.Raw.Task.WithTimeout();
                Assert.Equal(UIReqTag.Relay, tag);
                var header = new RelayHeader();
                header.Write(hub.RawData, 0, RelayHeader.SIZE);
                Assert.Equal(-1, header.Target);
                Assert.Equal(request, Encoding.UTF8.GetString(hub.RawData, RelayHeader.SIZE, header.Length));
                Assert.Equal(1, hub.Socket.HubSocketId);
            }
            finally
            {
                session.Socket.Close();
                home.Socket.Close();
                hub.Socket.Close();
            }
        }
    }

    static class TaskTimeout
    {
        public static async Task<T> WithTimeout<T>(this Task<T> task)
        {
            if (await Task.WhenAny(task, Task.Delay(5000)) != task)
                throw new System.TimeoutException();
            return await task;
        }
    }
}
