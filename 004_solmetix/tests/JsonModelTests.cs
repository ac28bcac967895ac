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
