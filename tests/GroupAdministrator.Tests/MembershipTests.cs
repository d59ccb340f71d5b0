/*
 * Checks the membership grids reached by the "<kind> and Group" and "Not in Group" buttons, for
 * features, servers, users and hosts. It also checks that the server combo lists each name once.
 * Each test seeds four members and two groups under its own prefix, with B already in G1.
 * PickAndRemove edits and saves through FormDriver, and the test reads the stored memberships back
 * through StandIn. User and host memberships hold a group id, so their queries join to the group
 * table to compare by name.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// Membership grids, all members and those in no group: a member and a group picked in the
    /// combo cells are stored on Save; "None" removes the membership.
    /// </summary>
    [Collection("Group Administrator database")]
    public class MembershipTests
    {
        /// <summary>
        /// Shared by the whole collection, so rows persist between tests; the prefixes keep each
        /// test's members and groups apart.
        /// </summary>
        private readonly StandIn standIn;

        public MembershipTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void FeaturesJoinAndLeaveGroups()
        {
            standIn.Execute("INSERT INTO tblAppName (AppName) VALUES ('FM_A'), ('FM_B'), ('FM_C'), ('FM_D')");
            standIn.Execute("INSERT INTO tblAppGroups (AppGroupName) VALUES ('FM_G1'), ('FM_G2')");
            standIn.Execute("INSERT INTO tblAppGroupsJunction (AppName, AppGroupName) VALUES ('FM_B', 'FM_G1')");
            PickAndRemove("Feature", "FM_");
            // A's row became C in G2, and B went from G1 to None and then to G2. So C-G2 and B-G2
            // are all that remain for the prefix.
            Assert.Equal(new[] { "FM_B,FM_G2", "FM_C,FM_G2" }, standIn.Table("SELECT AppName, AppGroupName FROM tblAppGroupsJunction WHERE AppName LIKE 'FM%'"));
        }

        [Fact]
        public void ServersJoinAndLeaveGroups()
        {
            standIn.Execute("INSERT INTO tblServerNames (ServerName) VALUES ('SM_A'), ('SM_B'), ('SM_C'), ('SM_D')");
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName) VALUES ('SM_G1'), ('SM_G2')");
            standIn.Execute("INSERT INTO tblServerGroupsJunction (ServerName, ServerGroupName) VALUES ('SM_B', 'SM_G1')");
            PickAndRemove("Server", "SM_");
            Assert.Equal(new[] { "SM_B,SM_G2", "SM_C,SM_G2" }, standIn.Table("SELECT ServerName, ServerGroupName FROM tblServerGroupsJunction WHERE ServerName LIKE 'SM%'"));
        }

        [Fact]
        public void UsersJoinAndLeaveGroups()
        {
            standIn.Execute("INSERT INTO tblUserDetails (UserName) VALUES ('UM_A'), ('UM_B'), ('UM_C'), ('UM_D')");
            standIn.Execute("INSERT INTO tblGroups (GroupName) VALUES ('UM_G1'), ('UM_G2')");
            // tblUserNameGroup takes an id, so B's membership is seeded by selecting G1's GroupId.
            standIn.Execute("INSERT INTO tblUserNameGroup (UserName, GroupId) SELECT 'UM_B', GroupId FROM tblGroups WHERE GroupName = 'UM_G1'");
            PickAndRemove("User", "UM_");
            Assert.Equal(new[] { "UM_B,UM_G2", "UM_C,UM_G2" }, standIn.Table("SELECT m.UserName, g.GroupName FROM tblUserNameGroup m JOIN tblGroups g ON m.GroupId = g.GroupId WHERE m.UserName LIKE 'UM%'"));
        }

        [Fact]
        public void HostsJoinAndLeaveGroups()
        {
            standIn.Execute("INSERT INTO tblHostDetails (HostName) VALUES ('HM_A'), ('HM_B'), ('HM_C'), ('HM_D')");
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName) VALUES ('HM_G1'), ('HM_G2')");
            standIn.Execute("INSERT INTO tblUserNameHostGroup (HostName, HostGroupId) SELECT 'HM_B', HostGroupId FROM tblHostGroups WHERE HostGroupName = 'HM_G1'");
            PickAndRemove("Host", "HM_");
            Assert.Equal(new[] { "HM_B,HM_G2", "HM_C,HM_G2" }, standIn.Table("SELECT m.HostName, g.HostGroupName FROM tblUserNameHostGroup m JOIN tblHostGroups g ON m.HostGroupId = g.HostGroupId WHERE m.HostName LIKE 'HM%'"));
        }

        [Fact]
        public void EachServerIsOfferedOnce()
        {
            standIn.Execute("INSERT INTO tblServerNames (ServerName) VALUES ('SO_A'), ('SO_B')");
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName) VALUES ('SO_G1'), ('SO_G2')");
            // SO_A is in two groups, so it has two junction rows, yet it must be offered only
            // once.
            standIn.Execute("INSERT INTO tblServerGroupsJunction (ServerName, ServerGroupName) VALUES ('SO_A', 'SO_G1'), ('SO_A', 'SO_G2'), ('SO_B', 'SO_G1')");
            Form form = Open();
            ClickTab(form, "Server Group", "Server");
            Click(form, "Server and Group");
            DataGridView view = Controls(Grid(form)).OfType<DataGridView>().Single();
            // The Server Name column is a combo column, and its Items are the names offered.
            var names = (DataGridViewComboBoxColumn)view.Columns.Cast<DataGridViewColumn>().Single(column => column.HeaderText == "Server Name");
            // Names from other tests are filtered out. A second SO_A would break the sequence
            // match.
            Assert.Equal(new[] { "SO_A", "SO_B" }, names.Items.Cast<string>().Where(name => name.StartsWith("SO_")));
            Close(form);
        }

        /// <summary>
        /// Members A-D, groups G1 and G2, B in G1. On all members: A's row takes member C and group
        /// G2, B's group becomes None. Then on those in no group, B takes G2 and leaves the list.
        /// </summary>
        private void PickAndRemove(string kind, string prefix)
        {
            // The grid columns are named after the kind, as in "User Name" and "User Group Name".
            string member = kind + " Name", group = kind + " Group Name";
            Form form = Open();
            var shown = ClickTab(form, kind + " Group", kind);
            shown.AddRange(Click(form, kind + " and Group"));
            // The seeded membership of B in G1 must show before any edit.
            Assert.Equal(prefix + "G1", Row(form, member, prefix + "B")[group]);
            // A's index is read once and reused for both edits, because the first edit changes
            // that row's member from A to C.
            int a = IndexOf(form, member, prefix + "A");
            shown.AddRange(Enter(form, a, member, prefix + "C"));
            shown.AddRange(Enter(form, a, group, prefix + "G2"));
            // None in the group cell removes B's membership. After Save, the grid shows B with an
            // empty group.
            shown.AddRange(Enter(form, IndexOf(form, member, prefix + "B"), group, "None"));
            shown.AddRange(Click(form, "Save"));
            Assert.Equal("", Row(form, member, prefix + "B")[group]);

            shown.AddRange(Click(form, "Not in Group"));
            // A's row now holds C, so A, B (just removed) and D are in no group, while C is in G2.
            // Substring(3) drops the three-character prefix, for example "FM_A" becomes "A".
            Assert.Equal(new[] { "A", "B", "D" }, Rows(form).Select(row => (string)row[member]).Where(name => name.StartsWith(prefix)).Select(name => name.Substring(3)));
            shown.AddRange(Enter(form, IndexOf(form, member, prefix + "B"), group, prefix + "G2"));
            shown.AddRange(Click(form, "Save"));
            // Once B is saved in G2 it no longer belongs to the Not in Group list, so IndexOf
            // finds no row.
            Assert.Equal(-1, IndexOf(form, member, prefix + "B"));
            // No prompt or error appeared anywhere in the run.
            Assert.Empty(Messages(shown));
            Close(form);
        }
    }
}
