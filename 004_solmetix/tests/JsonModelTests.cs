using System.Text.Json.Nodes;
using solmetix.Iris;
using solmetix.ViewModel;
using Xunit;
using static solmetix.Iris.PolicyUIControl;

namespace solmetix.Tests
{
    public class JsonModelTests
    {
        [Fact]
        public void PolicyUIControl_ReadsPresentMissingAndWronglyTypedFields()
        {
            var policy = new PolicyUIControl("{\"conn_bubble\":{\"show_premium_tool_bubble\":false},\"access_computer_notes\":1}");
            Assert.True(policy.IsDataValid);
            Assert.False(policy.ShowPremiumToolBubble);
            Assert.Equal(AccessSrsNotesDef.Read, policy.AccessComputerNotes);
            Assert.False(policy.SosInvitationLink);             // missing: its default

            var empty = new PolicyUIControl("{}");
            Assert.True(empty.ShowPremiumToolBubble);           // missing: default true
            Assert.Equal(AccessSrsNotesDef.Undefined, empty.AccessComputerNotes);

            var wrong = new PolicyUIControl("{\"conn_bubble\":{\"show_premium_tool_bubble\":\"no\"},\"access_computer_notes\":\"2\",\"sos_invitation_link\":1}");
            Assert.True(wrong.ShowPremiumToolBubble);
            Assert.Equal(AccessSrsNotesDef.Undefined, wrong.AccessComputerNotes);
            Assert.False(wrong.SosInvitationLink);
        }

        [Fact]
        public void PolicyUIControl_FromBadText_IsInvalidButWritable()
        {
            var policy = new PolicyUIControl("not json");
            Assert.False(policy.IsDataValid);

            policy.AccessComputerNotes = AccessSrsNotesDef.ReadWrite;
            policy.ShowPremiumToolBubble = false;

            var copy = new PolicyUIControl(policy.ToJsonString());
            Assert.Equal(AccessSrsNotesDef.ReadWrite, copy.AccessComputerNotes);
            Assert.False(copy.ShowPremiumToolBubble);
        }

        [Fact]
        public void SessionInterfaceV4Options_ThemeAndViewReadBackWhatIsSet()
        {
            var options = new SessionInterfaceV4Options("{}");
            options.Theme = 2;
            options.View = 2;

            var copy = new SessionInterfaceV4Options(options.ToJsonString());
            Assert.Equal(2, copy.Theme);    // dark
            Assert.Equal(2, copy.View);     // tab
        }

        // A session recording edit made through the security section reaches the whole document.
        [Fact]
        public void PolicySrcInfo_WritesBackTheSessionRecordingEdits()
        {
            var policy = new PolicySrcInfo("{\"security_control\":{\"force_session_recording\":{\"max_size_mb\":10}}}");
            policy.SecurityControl.GetSessionRecordingPolicy(false).MaxSizeMb = 50;

            var copy = new PolicySrcInfo(policy.ToJsonString());
            Assert.Equal(50, copy.SecurityControl.GetSessionRecordingPolicy(false).MaxSizeMb);
        }

        // The account menu's items as DashboardTask.ConstructAccountMenuJson writes them, read as
        // the hub reads the home process's request (UITask.HandleAccountMenuItems).
        [Fact]
        public void JsonMenuItem_OfTheAccountMenu_TicksTheLoggedInAccount()
        {
            var current = new JsonObject { ["description"] = "a@b.c", ["action"] = "SwitchAccount``a@b.c" };
            current["checked"] = 1;
            var other = new JsonObject { ["description"] = "d@e.f", ["action"] = "SwitchAccount``d@e.f" };
            var items = JsonNode.Parse(new JsonArray(current, other).ToJsonString()).AsArray();

            Assert.True(new JsonMenuItem(items[0]).Checked);
            Assert.False(new JsonMenuItem(items[1]).Checked);
        }
    }
}
