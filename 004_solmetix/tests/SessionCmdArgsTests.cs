using System.Text.Json.Nodes;
using solmetix.Common.ToolSession;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.ViewModel;
using Xunit;

namespace solmetix.Tests
{
    /// <summary>
    /// The command line the home process gives a session process (ClientData.OutputCmdArgs,
    /// DashboardTask.OutputSessionCmdArgs), and that App reads back (AppLaunchInfo).
    /// </summary>
    public class SessionCmdArgsTests
    {
        private static ClientData WithComputer(string uuid, string name, int os)
        {
            var cd = new ClientData();
            cd.ComputerListData = new APIDataComputerList.ComputerListData(JsonNode.Parse(
                $"{{\"servers\":[{{\"dev_uuid\":\"{uuid}\",\"name\":\"{name}\",\"os\":{os}}}]}}"));
            return cd;
        }

        [Fact]
        public void ClientData_RemoteSession_OfAListedComputer()
        {
            var cd = WithComputer("0123456789ab", "Office PC", 3);

            Assert.Equal(0, cd.OutputCmdArgs("0123456789ab", SessionTypeDefs.Remote, out string cmd));
            Assert.Equal($" -session=1 -id=0123456789ab -name=\"Office PC\" -dev={(int)DEV_TYPE.DEV_TYPE_WINDOWS}", cmd);
        }

        [Fact]
        public void ClientData_FileTransferSession_OfAListedComputer()
        {
            var cd = WithComputer("0123456789ab", "Mac mini", 4);

            Assert.Equal(0, cd.OutputCmdArgs("0123456789ab", SessionTypeDefs.File, out string cmd));
            Assert.Equal($" -session=2 -id=0123456789ab -name=\"Mac mini\" -dev={(int)DEV_TYPE.DEV_TYPE_MAC}", cmd);
        }

        [Fact]
        public void ClientData_MissingOrUnknownComputer()
        {
            var cd = WithComputer("0123456789ab", "Office PC", 3);

            // no uuid
            Assert.Equal(-2, cd.OutputCmdArgs("", SessionTypeDefs.Remote, out string cmd));
            Assert.Equal("", cmd);
            // an unlisted short id is refused
            Assert.Equal(-2, cd.OutputCmdArgs("abc", SessionTypeDefs.Remote, out cmd));
            // an unlisted full id goes with itself as the name and no -dev
            Assert.Equal(0, cd.OutputCmdArgs("fedcba9876543210", SessionTypeDefs.Remote, out cmd));
            Assert.Equal(" -session=1 -id=fedcba9876543210 -name=\"fedcba9876543210\"", cmd);
        }

        // DashboardTask.OutputSessionCmdArgs adds -theme, -newtab, -sc, -ext and -url to this; its type
        // can't be loaded where WPF doesn't run (BgTask has fields of WPF types), so here App reads back
        // the base that ClientData builds.
        [Fact]
        public void SessionArgs_AreReadBackByApp()
        {
            var cd = WithComputer("0123456789ab", "Office", 4);
            Assert.Equal(0, cd.OutputCmdArgs("0123456789ab", SessionTypeDefs.File, out string file));

            var info = new AppLaunchInfo();
            Assert.True(info.ParseCommandLine(("-i" + file.Replace("\"", "") + " -theme=2 -newtab").Split(' ')));
            Assert.Equal((uint)SessionDefs.FileTransfer, info.Session);
            Assert.Equal("0123456789ab", info.SrvUUID);
            Assert.Equal(ThemeMode.Dark, info.Theme);
            Assert.False(info.NewWindowForSession);
        }
    }
}
