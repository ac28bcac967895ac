using System.Text.Json.Nodes;
using solmetix.JalbeLio;
using solmetix.Sessions;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// The SSH login request (sshOSCVerify) the terminal session sends for the streamer's
    /// destination list, and for one embedded account.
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
    }
}
