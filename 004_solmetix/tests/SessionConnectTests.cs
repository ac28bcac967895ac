using System.Text.Json.Nodes;
using solmetix.Iris;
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
    }
}
