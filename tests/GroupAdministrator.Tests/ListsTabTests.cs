/*
 * Drives the Lists tab of each group tab through FormDriver, against the database that StandIn
 * serves. Each test seeds two names and two groups under its own prefix. PairAndUnpair saves all
 * four pairs and then deletes two of them from the grid. The test then reads the junction table
 * back. Table sorts its rows ordinally, so each expected array is written in that order.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// The Lists tabs: Save pairs every name selected in the left list box with every group
    /// selected in the right one; Delete removes the pairs selected in the grid.
    /// </summary>
    [Collection("Group Administrator database")]
    public class ListsTabTests
    {
        /// <summary>
        /// The one StandIn is shared by the whole collection, so rows stay in the database between
        /// tests. Each test's name prefix keeps its rows apart from the others.
        /// </summary>
        private readonly StandIn standIn;

        public ListsTabTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void FeatureListsPairAndUnpair()
        {
            standIn.Execute("INSERT INTO tblAppName (AppName) VALUES ('FL_A'), ('FL_B')");
            standIn.Execute("INSERT INTO tblAppGroups (AppGroupName) VALUES ('FL_G1'), ('FL_G2')");
            PairAndUnpair("Feature", "FL_");
            // Save made A-G1, A-G2, B-G1 and B-G2. Deleting A-G1 and B-G2 leaves only the two
            // pairs listed.
            Assert.Equal(new[] { "FL_A,FL_G2", "FL_B,FL_G1" }, standIn.Table("SELECT AppName, AppGroupName FROM tblAppGroupsJunction WHERE AppName LIKE 'FL%'"));
        }

        [Fact]
        public void ServerListsPairAndUnpair()
        {
            standIn.Execute("INSERT INTO tblServerNames (ServerName) VALUES ('SL_A'), ('SL_B')");
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName) VALUES ('SL_G1'), ('SL_G2')");
            PairAndUnpair("Server", "SL_");
            Assert.Equal(new[] { "SL_A,SL_G2", "SL_B,SL_G1" }, standIn.Table("SELECT ServerName, ServerGroupName FROM tblServerGroupsJunction WHERE ServerName LIKE 'SL%'"));
        }

        [Fact]
        public void UserListsPairAndUnpair()
        {
            standIn.Execute("INSERT INTO tblUserDetails (UserName) VALUES ('UL_A'), ('UL_B')");
            standIn.Execute("INSERT INTO tblGroups (GroupName) VALUES ('UL_G1'), ('UL_G2')");
            PairAndUnpair("User", "UL_");
            // The user junction stores a GroupId, so the join turns it back into the group name;
            // the host query below does the same with HostGroupId.
            Assert.Equal(new[] { "UL_A,UL_G2", "UL_B,UL_G1" }, standIn.Table("SELECT m.UserName, g.GroupName FROM tblUserNameGroup m JOIN tblGroups g ON m.GroupId = g.GroupId WHERE m.UserName LIKE 'UL%'"));
        }

        [Fact]
        public void HostListsPairAndUnpair()
        {
            standIn.Execute("INSERT INTO tblHostDetails (HostName) VALUES ('HL_A'), ('HL_B')");
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName) VALUES ('HL_G1'), ('HL_G2')");
            PairAndUnpair("Host", "HL_");
            Assert.Equal(new[] { "HL_A,HL_G2", "HL_B,HL_G1" }, standIn.Table("SELECT m.HostName, g.HostGroupName FROM tblUserNameHostGroup m JOIN tblHostGroups g ON m.HostGroupId = g.HostGroupId WHERE m.HostName LIKE 'HL%'"));
        }

        /// <summary>Pairs names A and B with groups G1 and G2, then deletes the pairs A-G1 and B-G2.</summary>
        private void PairAndUnpair(string kind, string prefix)
        {
            // Grid columns are named after the kind, as in "Server Name" and "Server Group Name".
            string member = kind + " Name", group = kind + " Group Name";
            Form form = Open();
            // shown gathers what each driver call returns, so one Messages check at the end covers
            // the whole run.
            var shown = ClickTab(form, kind + " Group", "Lists");
            Pick(form, kind, prefix + "A", prefix + "B");
            Pick(form, kind + " Group", prefix + "G1", prefix + "G2");
            shown.AddRange(Click(form, "Save"));
            // 2 names × 2 groups = 4 pairs. Only rows where both columns carry the prefix are
            // counted, so pairs left by other tests are ignored.
            Assert.Equal(4, Rows(form).Count(row => ((string)row[member]).StartsWith(prefix) && ((string)row[group]).StartsWith(prefix)));

            var rows = Rows(form);
            // FindIndex gives the grid positions of A-G1 and B-G2, taken from the fresh Rows
            // snapshot just above.
            Select(form, rows.FindIndex(row => Equals(row[member], prefix + "A") && Equals(row[group], prefix + "G1")),
                rows.FindIndex(row => Equals(row[member], prefix + "B") && Equals(row[group], prefix + "G2")));
            // Yes answers the delete prompt. 4 − 2 leaves 2 pairs, and that prompt must be the
            // only message of the whole run.
            shown.AddRange(Click(form, "Delete", "Yes"));
            Assert.Equal(2, Rows(form).Count(row => ((string)row[member]).StartsWith(prefix) && ((string)row[group]).StartsWith(prefix)));
            Assert.Equal(new[] { "Do you want to delete selected association(s)?" }, Messages(shown));
            Close(form);
        }
    }
}
