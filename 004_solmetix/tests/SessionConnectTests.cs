using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Iris;
using solmetix.JalbeLio;
using solmetix.Sessions;
using solmetix.ViewModel;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// What a launched session connects with: the computer it was started for and its session type
    /// (the streamer's relay from the cloud's answer: CloudApiTests).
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

        // The session's side of SessionCtrl: answers the OS logon prompt.
        class LogonListener : RealProxy
        {
            public List<OSCredential> Asked = new List<OSCredential>();
            public LogonListener() : base(typeof(ISessionCtrlListener)) { }
            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                object ret = null;
                if (call.MethodName == nameof(ISessionCtrlListener.OnRequestOSCredentialAsync))
                {
                    Asked.Add((OSCredential)call.Args[0]);
                    ret = Task.FromResult((false, new OSCredential { Account = "ann", Password = "pw" }));
                }
                return new ReturnMessage(ret, null, 0, call.LogicalCallContext, call);
            }
        }

        // The transport module (JalbeLioCtrl.dll) isn't here, and the connect stops before it
        // (CloudApiTests), so this is its auth step: the socket is a JalbeLioMgr whose module
        // table sends to a list and reads the streamer's acks from a stream. The first ack rejects
        // the command prompt's auth for the OS logon (12), the second accepts it. (The remote
        // session's auth, which carries the personal code, reads the shell's file info, which
        // isn't here either.)
        [Fact]
        public async Task AuthRejectedForTheLogon_AsksForItAndSendsItWithTheNextAuth()
        {
            var sent = new List<string>();
            var acks = new MemoryStream(Ack(12).Concat(Ack(0)).ToArray());
            DllDelegate.ConnSendTlv send = (IntPtr conn, TLV_TYPE type, IntPtr data, uint len, ref uint stop, ushort tag) =>
            {
                var b = new byte[len];
                Marshal.Copy(data, b, 0, (int)len);
                sent.Add(Encoding.UTF8.GetString(b));
                return RESULT.OK;
            };
            DllDelegate.ConnRecvTlv recv = (IntPtr conn, TLV_TYPE type, IntPtr buffer, uint len, ref uint stop) =>
            {
                var b = new byte[len];
                acks.Read(b, 0, b.Length);
                Marshal.Copy(b, 0, buffer, (int)len);
                return RESULT.OK;
            };
            var socket = new JalbeLioMgr("cmpt", "0123456789ab", "Office PC", null, null, null, false, false, false) { Connected = true };
            var all = BindingFlags.NonPublic | BindingFlags.Instance;
            typeof(JalbeLioBase).GetField("_handle", all).SetValue(socket, (IntPtr)1);
            typeof(JalbeLioConn).GetField("_conn", all).SetValue(socket, (IntPtr)1);
            typeof(JalbeLioBase).GetField("_interface", all).SetValue(socket, new DllInterface
            {
                ConnSendTlv = Marshal.GetFunctionPointerForDelegate(send),
                ConnRecvTlv = Marshal.GetFunctionPointerForDelegate(recv),
            });
            var env = new SessionEnvData { Account = "ann@b.com", MultiSessionType = MultiSessionType.CMPT, SrsDevType = DEV_TYPE.DEV_TYPE_MAC };
            env.apiSrsInfo = new StreamerInfo("0123456789ab", new ApiServerInfo("{\"name\":\"Office PC\"}"));
            var listener = new LogonListener();
            var sessionCtrl = new SessionCtrl("0123456789ab", env, (ISessionCtrlListener)listener.GetTransparentProxy());
            typeof(SessionCtrl).GetField("_socket", all).SetValue(sessionCtrl, socket);

            var err = await (Task<ERROR_RESULT>)typeof(SessionCtrl).GetMethod("SendAuthCheckWithRetry", all).Invoke(sessionCtrl, null);

            Assert.Equal(ERROR_RESULT.ERROR_SUCCESS, err);
            // asked once, for the computer's OS, with no error shown as no logon had been sent
            var asked = Assert.Single(listener.Asked);
            Assert.Equal(DEV_TYPE.DEV_TYPE_MAC, asked.OS);
            Assert.Equal(0, asked.ErrorType);
            Assert.Equal(2, sent.Count);
            Assert.DoesNotContain("\"osAcct\"", sent[0]);
            Assert.Contains("\"osAcct\":\"ann\"", sent[1]);
            Assert.Contains("\"osPwd\":\"pw\"", sent[1]);
            GC.KeepAlive(send);
            GC.KeepAlive(recv);
        }

        static byte[] Ack(byte accept)
        {
            var ack = new COMMAND_AUTH_ACK { type = (ushort)MSG_TYPE.MSG_TYPE_CMPT_AUTH_ACK, accept = accept, JSON = "{}" };
            ack.size = (ushort)(ack.Length - HDR.SIZE);
            var b = new byte[ack.Length];
            ack.Read(b, 0, b.Length);
            return b;
        }
    }
}
