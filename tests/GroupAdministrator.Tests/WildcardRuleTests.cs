/*
 * Drives the Group Administrator form through the wildcard rule list of each item kind (Feature,
 * Server, User and Host), then checks both the grid and tblWildcard. Each test first puts a group
 * and its rules straight into the database through standIn. It then calls AddEditDelete, which
 * opens the form, picks the kind's tab and wildcard list, and adds, edits and deletes rules
 * through the FormDriver helpers. Every rule and group carries a per-kind prefix, and each final
 * SELECT filters on it with LIKE, so a test sees only its own rows in the shared database.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// Wildcard rule lists: a value without * or ? is refused with the program's message; rules are
    /// added, edited and deleted.
    /// </summary>
    [Collection("Group Administrator database")]
    public class WildcardRuleTests
    {
        /// <summary>
        /// Compared exactly with the message text, so any change in the program's wording fails
        /// every test here.
        /// </summary>
        private const string Refused = "Please enter valid wildcard value.";
        private readonly StandIn standIn;

        /// <summary>
        /// xUnit hands the same StandIn to every class in the "Group Administrator database"
        /// collection, and tests in one collection run one after another.
        /// </summary>
        public WildcardRuleTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void FeatureRulesNeedAWildcard()
        {
            standIn.Execute("INSERT INTO tblAppGroups (AppGroupName) VALUES ('WF_G')");
            // old* is later edited to edit? and gone* is deleted, so neither appears among the
            // expected rows.
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES ('Feature', 'wf_old*', 'WF_G'), ('Feature', 'wf_gone*', 'WF_G')");
            AddEditDelete("Feature", "wf_");
            // new* comes from the insertion row and edit? from the edited old* rule; the LIKE
            // 'wf%' filter keeps other tests' rules out.
            Assert.Equal(new[] { "Feature,wf_edit?,WF_G", "Feature,wf_new*,WF_G" }, standIn.Table("SELECT ItemType, Wildcard, ItemGroup FROM tblWildcard WHERE Wildcard LIKE 'wf%'"));
        }

        [Fact]
        public void ServerRulesNeedAWildcard()
        {
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName) VALUES ('WS_G')");
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES ('Server', 'ws_old*', 'WS_G'), ('Server', 'ws_gone*', 'WS_G')");
            AddEditDelete("Server", "ws_");
            Assert.Equal(new[] { "Server,ws_edit?,WS_G", "Server,ws_new*,WS_G" }, standIn.Table("SELECT ItemType, Wildcard, ItemGroup FROM tblWildcard WHERE Wildcard LIKE 'ws%'"));
        }

        [Fact]
        public void UserRulesNeedAWildcard()
        {
            standIn.Execute("INSERT INTO tblGroups (GroupName) VALUES ('WU_G')");
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES ('User', 'wu_old*', 'WU_G'), ('User', 'wu_gone*', 'WU_G')");
            AddEditDelete("User", "wu_");
            Assert.Equal(new[] { "User,wu_edit?,WU_G", "User,wu_new*,WU_G" }, standIn.Table("SELECT ItemType, Wildcard, ItemGroup FROM tblWildcard WHERE Wildcard LIKE 'wu%'"));
        }

        [Fact]
        public void HostRulesNeedAWildcardAndTakeTheirItemType()
        {
            // On an empty list the new row's Item Type is current and shows "Host"; a pattern typed
            // first, then the group, makes a Host rule without a message.
            standIn.Execute("DELETE FROM tblWildcard WHERE ItemType NOT IN ('Feature', 'Server', 'User')");
            // The rule's group must already exist as a host group before the form is opened.
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName) VALUES ('WH_G')");
            Form form = Open();
            ClickTab(form, "Host Group", "Host");
            Click(form, "Wildcard Host");
            var shown = Add(form, "Wildcard", "wh_first*", "Item Group", "WH_G");
            shown.AddRange(Click(form, "Save"));
            Assert.Empty(Messages(shown));
            Close(form);

            // The edited rule keeps its stored HostIPv6 type, while the new row gets HostIPv4
            // through the extra Item Type pair passed below.
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES ('HostIPv6', 'wh_old*', 'WH_G'), ('Host', 'wh_gone*', 'WH_G')");
            AddEditDelete("Host", "wh_", "Item Type", "HostIPv4");
            // The expected rows are the rule from the empty list (typed Host), the added HostIPv4
            // rule and the edited HostIPv6 rule.
            Assert.Equal(new[] { "Host,wh_first*,WH_G", "HostIPv4,wh_new*,WH_G", "HostIPv6,wh_edit?,WH_G" }, standIn.Table("SELECT ItemType, Wildcard, ItemGroup FROM tblWildcard WHERE Wildcard LIKE 'wh%'"));
        }

        /// <summary>
        /// Types a plain value into the insertion row, then a wildcard and the group (and the other
        /// cells given); edits the rule prefix old* to prefix edit?; saves; deletes prefix gone*.
        /// </summary>
        private void AddEditDelete(string kind, string prefix, params string[] cells)
        {
            // For example, prefix "wf_" gives "WF_G", the group each test inserts first.
            string group = prefix.ToUpper() + "G";
            Form form = Open();
            ClickTab(form, kind + " Group", kind);
            Click(form, "Wildcard " + kind);
            // A value with neither * nor ? must raise exactly one Refused message.
            Assert.Equal(new[] { Refused }, Messages(Add(form, "Wildcard", prefix + "plain")));
            // The insertion row is the grid's last data row, and the refused value must have left
            // its Wildcard cell blank.
            int added = Grid(form).DataRows.Count - 1;
            Assert.Equal("", Rows(form)[added]["Wildcard"]);
            var shown = Enter(form, added, "Wildcard", prefix + "new*");
            shown.AddRange(Enter(form, added, "Item Group", group));
            // cells is read as column/value pairs, so it needs an even length.
            for (int i = 0; i < cells.Length; i += 2)
                shown.AddRange(Enter(form, added, cells[i], cells[i + 1]));
            int old = IndexOf(form, "Wildcard", prefix + "old*");
            // An edit to an existing rule is refused in the same way before the valid value edit?
            // is entered.
            Assert.Equal(new[] { Refused }, Messages(Enter(form, old, "Wildcard", prefix + "edit")));
            shown.AddRange(Enter(form, old, "Wildcard", prefix + "edit?"));
            shown.AddRange(Click(form, "Save"));
            // After saving, the new rule's Wildcard Hidden column holds the same text as its
            // Wildcard column.
            Assert.Equal(prefix + "new*", Row(form, "Wildcard", prefix + "new*")["Wildcard Hidden"]);

            Select(form, IndexOf(form, "Wildcard", prefix + "gone*"));
            // The "Yes" argument answers the delete confirmation.
            shown.AddRange(Click(form, "Delete", "Yes"));
            // -1 means no grid row holds that value any more.
            Assert.Equal(-1, IndexOf(form, "Wildcard", prefix + "gone*"));
            // shown gathers everything from the valid entries, the save and the delete, so the
            // confirmation must be the only message among them.
            Assert.Equal(new[] { "Do you want to delete selected record(s)?" }, Messages(shown));
            Close(form);
        }
    }
}
