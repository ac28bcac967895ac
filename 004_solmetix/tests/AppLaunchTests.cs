using solmetix.Cloud;
using solmetix.Flows;
using solmetix.Iris;
using Xunit;

namespace solmetix.Tests
{
    public class AppLaunchTests
    {
        [Fact]
        public void CommandLine_OfASessionProcess()
        {
            // as SRProcess.Launch(SR_UI, ...) starts a session with DashboardTask.OutputSessionCmdArgs' arguments
            var info = new AppLaunchInfo();
            Assert.True(info.ParseCommandLine(new[] { "-i", "-session=2", "-id=0123456789", "-name=Office PC", "-dev=3", "-theme=2", "-newtab", "-ext=2" }));

            Assert.Equal((uint)SessionDefs.FileTransfer, info.Session);
            Assert.Equal("0123456789", info.SrvUUID);
            Assert.Equal("Office PC", info.DisplayName);
            Assert.Equal((DEV_TYPE)3, info.SRSDevType);
            Assert.Equal(ThemeMode.Dark, info.Theme);
            Assert.False(info.NewWindowForSession);
            Assert.Equal(2, info.ExtraInfo);
        }

        [Fact]
        public void HomeProcess_IsStartedWithTheArgumentsOfTheUIProcess()
        {
            // the V3 client gives the UI process its API broker's port
            var ui = new AppLaunchInfo();
            Assert.True(ui.ParseCommandLine(new[] { "-i", "-port=3641", "-theme=2" }));

            // as App starts the home process, through SRProcess.Launch(SR_UI, ...), which puts -i first
            var home = new AppLaunchInfo();
            Assert.True(home.ParseCommandLine(("-i " + ui.HomeProcessArgs()).Split(' ')));
            Assert.Equal((uint)SessionDefs.Dashboard, home.Session);
            Assert.Equal(3641, home.LocalAPIPort);
            Assert.Equal(ThemeMode.Dark, home.Theme);
        }

        [Fact]
        public void CommandLine_WithoutSession_IsTheUIProcess()
        {
            var info = new AppLaunchInfo();
            Assert.True(info.ParseCommandLine(new[] { "-i", "-session=", "-dev=x" }));

            Assert.Equal(0u, info.Session);
            Assert.Equal(DEV_TYPE.DEV_TYPE_UNKNOWN, info.SRSDevType);
            Assert.True(info.NewWindowForSession);
        }

        [Fact]
        public void Uri_WithComputer_IsADirectLaunch()
        {
            var info = new AppLaunchInfo();
            Assert.True(info.ParseCommandLine(new[] { "st-business-v4:uuid=abc&sessiontype=file&account=a%40b.example&category=33&sos_admin=1&foo=1" }));

            Assert.Equal((uint)SessionDefs.BgActions, info.Session);
            Assert.Equal(BgActionCmd.ExecDirect, info.ActionCommand);
            Assert.Equal("abc", info.SrvUUID);
            Assert.Equal(SessionTypeDefs.File, info.ShortcutSessionType);
            Assert.Equal("a@b.example", info.ActionCommandParameters["account"]);
            Assert.Equal((ServiceCategoryDefines)33, info.ActionCommandParameters["category"]);
            Assert.Equal(1, info.ActionCommandParameters["sos_admin"]);   // a number, as the home process reads it
            Assert.False(info.ActionCommandParameters.ContainsKey("foo"));
        }

        [Fact]
        public void Uri_Branches_ShortcutDiagnosticAndNoKey()
        {
            var shortcut = new AppLaunchInfo();
            Assert.True(shortcut.ParseUri("st-business://com.selrono.business?token=t0k&sessiontype=chat"));
            Assert.Equal(BgActionCmd.ExecShortcut, shortcut.ActionCommand);
            Assert.Equal("t0k", shortcut.ShortcutToken);
            Assert.Equal(SessionTypeDefs.Chat, shortcut.ShortcutSessionType);

            var diag = new AppLaunchInfo();
            Assert.True(diag.ParseUri("st-business-v4:uuid=abc&sessiontype=diag"));
            Assert.Equal(BgActionCmd.RunDiagTool, diag.ActionCommand);

            var sftp = new AppLaunchInfo();
            Assert.True(sftp.ParseUri("st-business-v4:uuid=abc&sessiontype=sftp"));
            Assert.Equal(SessionTypeDefs.SFTP, sftp.ShortcutSessionType);

            // the encrypted shortcut blob needs the session key, which this build does not hold
            var blob = new AppLaunchInfo();
            Assert.False(blob.ParseUri("st-business://com.selrono.business?shortcut=00112233445566778899AABBCCDDEEFF"));
            Assert.Equal(0u, blob.Session);
        }
    }
}
