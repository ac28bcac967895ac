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

        // DashboardTask.OutputSessionCmdArgs = ClientData.OutputCmdArgs + SessionCmdLine's pieces (the
        // task itself holds windows, so it can't be made where WPF doesn't run; its steps are these).
        private static int SessionArgs(ClientData cd, string uuid, SessionTypeDefs type, int ext, ThemeMode theme, bool newTab, out string cmd)
        {
            int rt = cd.OutputCmdArgs(uuid, type, out cmd);
            if (rt == 0)
            {
                cmd = SessionCmdLine.AppendViewArgs(cmd, theme, newTab);
                cmd = SessionCmdLine.AppendSessionArgs(cmd, type, ext);
            }
            return rt;
        }

        [Fact]
        public void SessionArgs_RemoteAndFileTransfer_AreReadBackByApp()
        {
            var cd = WithComputer("0123456789ab", "Office PC", 3);

            // a remote session with a shortcut id: -sc; the default theme is sent as 1
            Assert.Equal(0, SessionArgs(cd, "0123456789ab", SessionTypeDefs.Remote, 7, ThemeMode.Default, false, out string remote));
            Assert.Equal($" -session=1 -id=0123456789ab -name=\"Office PC\" -dev={(int)DEV_TYPE.DEV_TYPE_WINDOWS} -theme=1 -sc=7", remote);

            // a file transfer, dark theme, as a tab: no -sc
            Assert.Equal(0, SessionArgs(cd, "0123456789ab", SessionTypeDefs.File, 7, ThemeMode.Dark, true, out string file));
            Assert.Equal($" -session=2 -id=0123456789ab -name=\"Office PC\" -dev={(int)DEV_TYPE.DEV_TYPE_WINDOWS} -theme=2 -newtab", file);

            // what App makes of it (SRProcess.Launch puts "-i" first; the name has no space here)
            var info = new AppLaunchInfo();
            Assert.True(info.ParseCommandLine(("-i" + file.Replace("\"Office PC\"", "Office")).Split(' ')));
            Assert.Equal((uint)SessionDefs.FileTransfer, info.Session);
            Assert.Equal("0123456789ab", info.SrvUUID);
            Assert.Equal(ThemeMode.Dark, info.Theme);
            Assert.False(info.NewWindowForSession);

            // no computer: the error code comes back and nothing is added
            Assert.Equal(-2, SessionArgs(cd, "", SessionTypeDefs.Remote, 7, ThemeMode.Default, false, out string none));
            Assert.Equal("", none);
        }

        [Fact]
        public void WebView_WithoutUrl_IsRefused()
        {
            string cmd = " -session=256 -id=x";
            Assert.Equal(-346, SessionCmdLine.AppendUrl(ref cmd, null));
            Assert.Equal(" -session=256 -id=x", cmd);
            Assert.Equal(0, SessionCmdLine.AppendUrl(ref cmd, "https://example.test/a b"));
            Assert.EndsWith(" -url=\"https://example.test/a b\"", cmd);
        }
    }
}
