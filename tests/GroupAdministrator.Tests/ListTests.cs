using System.Linq;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// Features, servers, users and hosts, and their groups: each list shows the stored rows, takes
    /// a new row through the insertion row and a rename through the hidden previous-name column on
    /// Save (memberships follow the new name), and deletes the selected rows after its prompt.
    /// </summary>
    [Collection("Group Administrator database")]
    public class ListTests
    {
        private readonly StandIn standIn;

        public ListTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void FeaturesAreAddedRenamedAndDeleted()
        {
            // The OLD row is the one renamed and GONE the one deleted. The junction row then shows
            // whether the membership follows the rename.
            standIn.Execute("INSERT INTO tblAppName (AppName, Description, MaxLic) VALUES ('FT_OLD', 'old', 1), ('FT_GONE', 'gone', 2)");
            standIn.Execute("INSERT INTO tblAppGroupsJunction (AppName, AppGroupName) VALUES ('FT_OLD', 'ft_group')");
            AddRenameDelete("Feature", "Feature", "Feature Name", "FT_", "Feature Description", "new", "Override Available Licenses", "3");
            // GONE must be missing. NEW carries the given cells. RENAMED keeps its MaxLic of 1 but
            // its description becomes "edited", because the description is the first column after
            // the name in the pairs.
            Assert.Equal(new[] { "FT_NEW,new,3", "FT_RENAMED,edited,1" }, standIn.Table("SELECT AppName, Description, MaxLic FROM tblAppName WHERE AppName LIKE 'FT%'"));
            Assert.Equal(new[] { "FT_RENAMED" }, standIn.Table("SELECT AppName FROM tblAppGroupsJunction WHERE AppGroupName = 'ft_group'"));
        }

        [Fact]
        public void ServersAreAddedRenamedAndDeleted()
        {
            standIn.Execute("INSERT INTO tblServerNames (ServerName, Description, MaxLic) VALUES ('SV_OLD', 'old', 1), ('SV_GONE', 'gone', 2)");
            standIn.Execute("INSERT INTO tblServerGroupsJunction (ServerName, ServerGroupName) VALUES ('SV_OLD', 'sv_group')");
            AddRenameDelete("Server", "Server", "Server Name", "SV_", "Server Description", "new", "Override Available Licenses", "3");
            Assert.Equal(new[] { "SV_NEW,new,3", "SV_RENAMED,edited,1" }, standIn.Table("SELECT ServerName, Description, MaxLic FROM tblServerNames WHERE ServerName LIKE 'SV%'"));
            Assert.Equal(new[] { "SV_RENAMED" }, standIn.Table("SELECT ServerName FROM tblServerGroupsJunction WHERE ServerGroupName = 'sv_group'"));
        }

        [Fact]
        public void UsersAreAddedRenamedAndDeleted()
        {
            // UserDescription2 is left out of the pairs for the new row, so it reads back empty in
            // "US_NEW,d1,,d3".
            standIn.Execute("INSERT INTO tblUserDetails (UserName, UserDescription1, UserDescription2, UserDescription3) VALUES ('US_OLD', 'a', 'b', 'c'), ('US_GONE', '', '', '')");
            // The membership is keyed by GroupId, so the check below finds it by that number and
            // not by user name.
            standIn.Execute("INSERT INTO tblUserNameGroup (UserName, GroupId) VALUES ('US_OLD', 9001)");
            AddRenameDelete("User", "User", "User Name", "US_", "User Description1", "d1", "User Description3", "d3");
            Assert.Equal(new[] { "US_NEW,d1,,d3", "US_RENAMED,edited,b,c" }, standIn.Table("SELECT UserName, UserDescription1, UserDescription2, UserDescription3 FROM tblUserDetails WHERE UserName LIKE 'US%'"));
            Assert.Equal(new[] { "US_RENAMED" }, standIn.Table("SELECT UserName FROM tblUserNameGroup WHERE GroupId = 9001"));
        }

        [Fact]
        public void HostsAreAddedRenamedAndDeleted()
        {
            // HO_OLD's HostIPv6 is NULL, which is why the expected renamed row ends with a
            // trailing comma.
            standIn.Execute("INSERT INTO tblHostDetails (HostName, HostDescription1, HostDescription2, HostIPv4, HostIPv6) VALUES ('HO_OLD', 'a', 'b', '10.0.0.1', NULL), ('HO_GONE', '', '', NULL, NULL)");
            // Three pairs follow the name here, so the new host gets a description and both
            // addresses.
            AddRenameDelete("Host", "Host", "Host Name", "HO_", "Host Description1", "d1", "Host IPv4", "10.0.0.2", "Host IPv6", "fe80::2");
            Assert.Equal(new[] { "HO_NEW,d1,,10.0.0.2,fe80::2", "HO_RENAMED,edited,b,10.0.0.1," }, standIn.Table("SELECT HostName, HostDescription1, HostDescription2, HostIPv4, HostIPv6 FROM tblHostDetails WHERE HostName LIKE 'HO%'"));
        }

        [Fact]
        public void FeatureGroupsAreAddedRenamedAndDeleted()
        {
            standIn.Execute("INSERT INTO tblAppGroups (AppGroupName, Description, MaxLic) VALUES ('FG_OLD', 'old', 1), ('FG_GONE', 'gone', 2)");
            // fg_member belongs to both groups. Only the FG_RENAMED row is expected afterwards, so
            // deleting FG_GONE must also drop its membership row, and renaming must carry FG_OLD's
            // row.
            standIn.Execute("INSERT INTO tblAppGroupsJunction (AppName, AppGroupName) VALUES ('fg_member', 'FG_OLD'), ('fg_member', 'FG_GONE')");
            AddRenameDelete("Feature", "Feature Group", "Feature Group Name", "FG_", "Feature Group Description", "new", "Override Available Licenses", "5");
            Assert.Equal(new[] { "FG_NEW,new,5", "FG_RENAMED,edited,1" }, standIn.Table("SELECT AppGroupName, Description, MaxLic FROM tblAppGroups WHERE AppGroupName LIKE 'FG%'"));
            Assert.Equal(new[] { "fg_member,FG_RENAMED" }, standIn.Table("SELECT AppName, AppGroupName FROM tblAppGroupsJunction WHERE AppName = 'fg_member'"));
        }

        [Fact]
        public void ServerGroupsAreAddedRenamedAndDeleted()
        {
            // Server groups are seeded with no membership rows, so only the group table is
            // checked.
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName, Description, MaxLic) VALUES ('SG_OLD', 'old', 1), ('SG_GONE', 'gone', 2)");
            AddRenameDelete("Server", "Server Group", "Server Group Name", "SG_", "Server Group Description", "new", "Override Available Licenses", "5");
            Assert.Equal(new[] { "SG_NEW,new,5", "SG_RENAMED,edited,1" }, standIn.Table("SELECT ServerGroupName, Description, MaxLic FROM tblServerGroups WHERE ServerGroupName LIKE 'SG%'"));
        }

        [Fact]
        public void UserGroupsAreAddedRenamedAndDeleted()
        {
            standIn.Execute("INSERT INTO tblGroups (GroupName, GroupDescription, MaxLic) VALUES ('UG_OLD', 'old', 1), ('UG_GONE', 'gone', 2)");
            AddRenameDelete("User", "User Group", "User Group Name", "UG_", "User Group Description", "new", "Override Available Licenses", "5");
            Assert.Equal(new[] { "UG_NEW,new,5", "UG_RENAMED,edited,1" }, standIn.Table("SELECT GroupName, GroupDescription, MaxLic FROM tblGroups WHERE GroupName LIKE 'UG%'"));
        }

        [Fact]
        public void HostGroupsAreAddedRenamedAndDeleted()
        {
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName, HostGroupDescription, MaxLic) VALUES ('HG_OLD', 'old', 1), ('HG_GONE', 'gone', 2)");
            AddRenameDelete("Host", "Host Group", "Host Group Name", "HG_", "Host Group Description", "new", "Override Available Licenses", "5");
            Assert.Equal(new[] { "HG_NEW,new,5", "HG_RENAMED,edited,1" }, standIn.Table("SELECT HostGroupName, HostGroupDescription, MaxLic FROM tblHostGroups WHERE HostGroupName LIKE 'HG%'"));
        }

        /// <summary>
        /// On the tab, lists with the button; adds prefix NEW with the other cells given, renames
        /// prefix OLD to prefix RENAMED and edits its first other cell, and saves; then deletes
        /// prefix GONE.
        /// </summary>
        private void AddRenameDelete(string tab, string button, string name, string prefix, params string[] cells)
        {
            Form form = Open();
            // The label of the ribbon group is the tab name plus " Group", as in "Feature Group",
            // and the tab is the first button after that label.
            var shown = ClickTab(form, tab + " Group", tab);
            shown.AddRange(Click(form, button));
            Assert.Contains(Rows(form), row => Equals(row[name], prefix + "OLD"));
            // The name pair comes first, so Add types the name into the insertion row and the
            // other pairs into the data row that typing creates.
            shown.AddRange(Add(form, new[] { name, prefix + "NEW" }.Concat(cells).ToArray()));
            // The index is taken while the row still has its OLD name, and both edits below reuse
            // it after the rename.
            int old = IndexOf(form, name, prefix + "OLD");
            shown.AddRange(Enter(form, old, name, prefix + "RENAMED"));
            shown.AddRange(Enter(form, old, cells[0], "edited"));
            shown.AddRange(Click(form, "Save"));
            // After Save, the hidden previous-name column must hold the current name, both for the
            // renamed row and for the new one. A second rename would then start from the saved
            // name.
            Assert.Equal(prefix + "RENAMED", Row(form, name, prefix + "RENAMED")[name + " Hidden"]);
            Assert.Equal(prefix + "NEW", Row(form, name, prefix + "NEW")[name + " Hidden"]);

            Select(form, IndexOf(form, name, prefix + "GONE"));
            // "Yes" answers the delete prompt. Without it, the prompt would be closed unanswered.
            shown.AddRange(Click(form, "Delete", "Yes"));
            Assert.Equal(-1, IndexOf(form, name, prefix + "GONE"));
            // Only message boxes are counted, across every step since opening. Exactly one means
            // the adds, edits and Save raised none.
            Assert.Equal(new[] { "Do you want to delete selected record(s)?" }, Messages(shown));
            // Close answers "No" to the save prompt by default.
            Close(form);
        }
    }
}
