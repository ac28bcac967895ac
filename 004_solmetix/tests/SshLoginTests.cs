using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json.Nodes;
using solmetix.JalbeLio;
using solmetix.Sessions;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// The SSH login request (sshOSCVerify) the terminal session sends for the streamer's
    /// destination list, and for one embedded account; an SFTP session's prompt answered with a logon.
    /// </summary>
    public class SshLoginTests
    {
        [Fact]
        public void Inpage_SendsChosenDestinationAndOnlyWhatItLacks()
        {
            var wrapper = new SSHProtocolWrapper();
            wrapper.SetOscMode(SSHDef.OscMode.Inpage);
            var osc = new FTCJsonInfo("{\"request\":\"sshOSC\",\"destination\":[" +
                "{\"host\":\"db.example:2222\",\"name\":\"db\",\"user\":\"ops\",\"index\":1,\"type\":1}," +
                "{\"host\":\"web.example\",\"name\":\"web\",\"index\":2,\"type\":0}]}");
            wrapper.SetUsers(osc.DestinationCollection);
            wrapper.OSC = new OSCredential { Account = "ops", Password = "pw", SelectedCredentialIndex = 1 };

            JsonNode login = JsonNode.Parse(wrapper.PackAuthJson(80, 24));

            Assert.Equal("sshOSCVerify", (string)login["request"]);
            Assert.Equal(1, (int)login["index"]);
            // the destination fixes the user: only the password goes
            Assert.Null(login["user"]);
            Assert.Equal("pw", (string)login["password"]);
            Assert.Equal("db.example", wrapper.OSC.IP);
            Assert.Equal(2222, wrapper.OSC.Port);
        }

        [Fact]
        public void Embedded_SendsHostUserAndPassword()
        {
            var wrapper = new SSHProtocolWrapper();
            wrapper.SetOscMode(SSHDef.OscMode.Embedded);
            wrapper.OSC = new OSCredential { IP = "host.example", Port = 22, Account = "root", Password = "pw" };

            JsonNode login = JsonNode.Parse(wrapper.PackAuthJson(80, 24));

            Assert.Equal("host.example:22", (string)login["host"]);
            Assert.Equal("root", (string)login["user"]);
            Assert.Equal("pw", (string)login["password"]);
        }

        // FileTransferTask (a BgTask) doesn't load here, so this listener answers its prompt as
        // FileTransferTask.RequestOSCredential does: false with the logon the user gave.
        class LogonGiven : ISSHFlowControllListener
        {
            public bool RequestOSCredential(int error, string errorMsg, out OSCredential newOsc)
            {
                newOsc = new OSCredential { IP = "host.example", Port = 22, Account = "root", Password = "pw" };
                return false;
            }
        }

        // The transport module isn't here: the session control's socket is a JalbeLioMgr whose
        // module table keeps what is sent (as SessionConnectTests does).
        [Fact]
        public void SftpPrompt_AnsweredWithALogon_SendsTheLogin()
        {
            var sent = new List<string>();
            DllDelegate.ConnSendTlv send = (IntPtr conn, TLV_TYPE type, IntPtr data, uint len, ref uint stop, ushort tag) =>
            {
                var b = new byte[len];
                Marshal.Copy(data, b, 0, (int)len);
                sent.Add(Encoding.UTF8.GetString(b));
                return RESULT.OK;
            };
            var socket = new JalbeLioMgr("ssh", "0123456789ab", "Office PC", null, null, null, false, false, false) { Connected = true };
            var all = BindingFlags.NonPublic | BindingFlags.Instance;
            typeof(JalbeLioBase).GetField("_handle", all).SetValue(socket, (IntPtr)1);
            typeof(JalbeLioConn).GetField("_conn", all).SetValue(socket, (IntPtr)1);
            typeof(JalbeLioBase).GetField("_interface", all).SetValue(socket, new DllInterface { ConnSendTlv = Marshal.GetFunctionPointerForDelegate(send) });
            var sessionCtrl = new SSHSessionCtrl("0123456789ab", new SessionEnvData(), null);
            typeof(SessionCtrl).GetField("_socket", all).SetValue(sessionCtrl, socket);

            new SSHFlowController(sessionCtrl, null, new LogonGiven()).HandleOSCRequest(new FTCJsonInfo("{\"request\":\"sshOSC\",\"mode\":1}"));

            Assert.NotEmpty(sent);
            JsonNode login = JsonNode.Parse(sent[sent.Count - 1]);
            Assert.Equal("sshOSCVerify", (string)login["request"]);
            Assert.Equal("root", (string)login["user"]);
            Assert.Equal("pw", (string)login["password"]);
            GC.KeepAlive(send);
        }
    }
}
