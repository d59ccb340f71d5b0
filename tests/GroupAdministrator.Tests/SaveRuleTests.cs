using System.Linq;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>The rules a save rests on: the duplicate check and the prompt to save pending rows.</summary>
    [Collection("Group Administrator database")]
    public class SaveRuleTests
    {
        private readonly StandIn standIn;

        public SaveRuleTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        /// <summary>
        /// Before a save, a name repeated in another case, or a wildcard rule repeated with its
        /// group, is removed and the save waits for the next click; the same wildcard with another
        /// group is kept.
        /// </summary>
        [Fact]
        public void RepeatedRowsAreRemovedBeforeTheSave()
        {
            const string Removed = "Duplicate value(s) removed.";
            standIn.Execute("INSERT INTO tblServerNames (ServerName) VALUES ('DC_A')");
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName) VALUES ('DC_G1'), ('DC_G2')");
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES ('Server', 'dc_*', 'DC_G1')");
            Form form = Open();
            ClickTab(form, "Server Group", "Server");
            Click(form, "Server");
            Add(form, "Server Name", "dc_a");
            Add(form, "Server Name", "DC_B");
            Assert.Equal(new[] { Removed }, Messages(Click(form, "Save")));
            Assert.Equal(-1, IndexOf(form, "Server Name", "dc_a"));
            Assert.Empty(standIn.Table("SELECT ServerName FROM tblServerNames WHERE ServerName = 'DC_B'"));
            Assert.Empty(Messages(Click(form, "Save")));
            Assert.Equal(new[] { "DC_A", "DC_B" }, standIn.Table("SELECT ServerName FROM tblServerNames WHERE ServerName LIKE 'DC%'"));

            Click(form, "Wildcard Server");
            Add(form, "Wildcard", "dc_*", "Item Group", "DC_G1");
            Add(form, "Wildcard", "dc_*", "Item Group", "DC_G2");
            Assert.Equal(new[] { Removed }, Messages(Click(form, "Save")));
            Assert.Empty(Messages(Click(form, "Save")));
            Assert.Equal(new[] { "dc_*,DC_G1", "dc_*,DC_G2" }, standIn.Table("SELECT Wildcard, ItemGroup FROM tblWildcard WHERE Wildcard LIKE 'dc%'"));
            Close(form);
        }

        /// <summary>A rule row still without a group is skipped by the duplicate check and the save.</summary>
        [Fact]
        public void RuleRowsWithoutAGroupAreLeftOut()
        {
            standIn.Execute("INSERT INTO tblAppGroups (AppGroupName) VALUES ('DN_G')");
            Form form = Open();
            Click(form, "Wildcard Feature");
            Add(form, "Wildcard", "dn_a*");
            Add(form, "Wildcard", "dn_a*", "Item Group", "DN_G");
            Assert.Empty(Messages(Click(form, "Save")));
            Assert.Equal(new[] { "dn_a*,DN_G" }, standIn.Table("SELECT Wildcard, ItemGroup FROM tblWildcard WHERE Wildcard LIKE 'dn%'"));
            Close(form);
        }

        /// <summary>
        /// A save the database refuses is reported, and the grid keeps the user's rows; a rename
        /// in it is still a rename when the corrected rows are saved again.
        /// </summary>
        [Fact]
        public void ARefusedSaveIsReported()
        {
            standIn.Execute("INSERT INTO tblAppName (AppName) VALUES ('SF_OLD')");
            Form form = Open();
            Click(form, "Feature");
            Enter(form, IndexOf(form, "Feature Name", "SF_OLD"), "Feature Name", "SF_NEW");
            Add(form, "Feature Name", "SF_LOGGED", "Feature Description", "typed");
            standIn.Execute("INSERT INTO tblAppName (AppName) VALUES ('SF_LOGGED')");
            Assert.Single(Messages(Click(form, "Save")));
            Assert.Equal("typed", Row(form, "Feature Name", "SF_LOGGED")["Feature Description"]);
            Enter(form, IndexOf(form, "Feature Name", "SF_LOGGED"), "Feature Name", "SF_FIXED");
            Assert.Empty(Messages(Click(form, "Save")));
            Assert.Equal(new[] { "SF_FIXED", "SF_LOGGED", "SF_NEW" }, standIn.Table("SELECT AppName FROM tblAppName WHERE AppName LIKE 'SF%' ORDER BY AppName"));
            Close(form);
        }

        /// <summary>A row pending when the user leaves the list is saved if the user says Yes to the prompt.</summary>
        [Fact]
        public void PendingRowsAreSavedWhenTheUserSaysSoOnLeavingTheList()
        {
            const string Prompt = "Do you want to save the changes?";
            Form form = Open();
            Click(form, "Feature");
            Add(form, "Feature Name", "PS_YES");
            Assert.Equal(new[] { Prompt }, Messages(Click(form, "Feature Group", "Yes")));
            Click(form, "Feature");
            Add(form, "Feature Name", "PS_NO");
            Assert.Equal(new[] { Prompt }, Messages(ClickTab(form, "Server Group", "Server", "No")));
            Assert.Equal(new[] { "PS_YES" }, standIn.Table("SELECT AppName FROM tblAppName WHERE AppName LIKE 'PS%'"));
            Close(form);
        }

        /// <summary>
        /// Delete's prompt saves a pending row without reloading the grid; the next save of that row
        /// updates it rather than adding it again.
        /// </summary>
        [Fact]
        public void RowsSavedByDeletesPromptAreUpdatedByTheNextSave()
        {
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName) VALUES ('PD_GONE')");
            standIn.Execute("INSERT INTO tblHostDetails (HostName) VALUES ('pd_gone')");
            standIn.Execute("INSERT INTO tblAppGroups (AppGroupName) VALUES ('PD_G')");
            standIn.Execute("INSERT INTO tblServerGroups (ServerGroupName) VALUES ('PD_G')");
            standIn.Execute("INSERT INTO tblGroups (GroupName) VALUES ('PD_G')");
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES ('Feature', 'pd_gone*', 'PD_G'), ('Server', 'pd_gone*', 'PD_G'), ('User', 'pd_gone*', 'PD_G'), ('Host', 'pd_gone*', 'PD_G')");
            Form form = Open();
            AddDeleteEdit(form, "Host", "Host Group", "Host Group Name", "PD_G", "PD_GONE", "Host Group Description", "after");
            AddDeleteEdit(form, "Host", "Host", "Host Name", "pd_h", "pd_gone", "Host Description1", "after", "Host IPv4", "10.0.0.9");
            foreach (string kind in new[] { "Feature", "Server", "User", "Host" })
                AddDeleteEdit(form, kind, "Wildcard " + kind, "Wildcard", "pd_" + kind + "*", "pd_gone*", "Wildcard", "pd_" + kind + "?", "Item Group", "PD_G");
            Close(form);

            Assert.Equal(new[] { "PD_G,after" }, standIn.Table("SELECT HostGroupName, HostGroupDescription FROM tblHostGroups WHERE HostGroupName LIKE 'PD%'"));
            Assert.Equal(new[] { "pd_h,after,10.0.0.9" }, standIn.Table("SELECT HostName, HostDescription1, HostIPv4 FROM tblHostDetails WHERE HostName LIKE 'pd%'"));
            Assert.Equal(new[] { "Feature,pd_Feature?", "Host,pd_Host?", "Server,pd_Server?", "User,pd_User?" }, standIn.Table("SELECT ItemType, Wildcard FROM tblWildcard WHERE Wildcard LIKE 'pd%'"));
        }

        /// <summary>Adds a row, deletes the row named gone saving the new one first, then edits and saves it.</summary>
        private static void AddDeleteEdit(Form form, string tab, string list, string name, string value, string gone, string edited, string editedValue, params string[] cells)
        {
            ClickTab(form, tab + " Group", tab);
            Click(form, list);
            Add(form, new[] { name, value }.Concat(cells).ToArray());
            Select(form, IndexOf(form, name, gone));
            Assert.Equal(new[] { "Do you want to save pending changes to the database first?", "Do you want to delete selected record(s)?" }, Messages(Click(form, "Delete", "Yes", "Yes")));
            Enter(form, IndexOf(form, name, value), edited, editedValue);
            Click(form, "Save");
        }
    }
}
