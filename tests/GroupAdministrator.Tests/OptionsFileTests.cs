/*
 * Writes small options files to the temp folder and reads them through the Read from Options File
 * button of the User and Host group tabs. It checks the grid, and after Save the tables through
 * StandIn. For users, GROUP and USER_GROUP lines count; for hosts, HOST_GROUP lines count. A
 * trailing backslash continues a line onto the next. Rows seeded beforehand show that the import
 * adds missing names without overwriting stored descriptions, limits or addresses. Each test
 * deletes its file when done.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// Read from Options File: the group lines of a FlexLM options file, continued lines joined,
    /// become groups or members in the grid, or (member, group) pairs on the Lists tab, for Save.
    /// </summary>
    [Collection("Group Administrator database")]
    public class OptionsFileTests
    {
        /// <summary>
        /// Shared by the whole collection, so each test's names carry their own prefix to stay
        /// apart from the rest.
        /// </summary>
        private readonly StandIn standIn;

        public OptionsFileTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void UserGroupLinesBecomeGroupsAndUsers()
        {
            standIn.Execute("INSERT INTO tblGroups (GroupName, GroupDescription, MaxLic) VALUES ('OU_G1', 'kept', 7)");
            // The HOST_GROUP line adds no user group, nor does the INCLUDE line, which has GROUP
            // only in its middle. "  ou_c" continues OU_G1's member list.
            string file = Write("GROUP OU_G1 ou_a ou_b \\", "  ou_c", "USER_GROUP OU_G2 ou_a ou_d", "HOST_GROUP OU_HG oh_a", "INCLUDE f1 GROUP OU_G3");
            Form form = Open();
            var shown = ClickTab(form, "User Group", "User");
            shown.AddRange(Click(form, "User Group"));
            // The arguments after the button name answer what the button asks for, here the file
            // to read.
            shown.AddRange(Click(form, "Read from Options File", file));
            Assert.Equal(new[] { "OU_G1", "OU_G2" }, Names(form, "User Group Name", "OU_"));
            shown.AddRange(Click(form, "Save"));
            // OU_G1 keeps its seeded description and limit 7. OU_G2 is new, with an empty
            // description and a limit of 0.
            Assert.Equal(new[] { "OU_G1,kept,7", "OU_G2,,0" }, standIn.Table("SELECT GroupName, GroupDescription, MaxLic FROM tblGroups WHERE GroupName LIKE 'OU%'"));

            shown.AddRange(Click(form, "User"));
            shown.AddRange(Click(form, "Read from Options File", file));
            shown.AddRange(Click(form, "Save"));
            // ou_a is on two lines but is listed once, and ou_c comes from the continued line.
            // oh_a from the host line is not a user.
            Assert.Equal(new[] { "ou_a", "ou_b", "ou_c", "ou_d" }, Names(form, "User Name", "ou_"));
            Assert.Equal(new[] { "ou_a", "ou_b", "ou_c", "ou_d" }, standIn.Table("SELECT UserName FROM tblUserDetails WHERE UserName LIKE 'ou%'"));
            Assert.Empty(Messages(shown));
            Close(form);
            File.Delete(file);
        }

        /// <summary>
        /// Runs of spaces and a last line that ends in a continuation are read; a group or user
        /// stored already keeps its description and limit.
        /// </summary>
        [Fact]
        public void UserGroupLinesBecomePairsOnTheListsTab()
        {
            standIn.Execute("INSERT INTO tblGroups (GroupName, GroupDescription, MaxLic) VALUES ('OL_G1', 'ol kept', 7)");
            standIn.Execute("INSERT INTO tblUserDetails (UserName, UserDescription1) VALUES ('ol_a', 'ol kept')");
            // Two spaces separate the fields, and the final line ends in a backslash with no next
            // line to join.
            string file = Write("USER_GROUP  OL_G1  ol_a", "GROUP OL_G2 ol_b \\");
            Form form = Open();
            var shown = ClickTab(form, "User Group", "Lists");
            shown.AddRange(Click(form, "Read from Options File", file));
            // Grid order is not checked, so the pairs are sorted before comparing.
            Assert.Equal(new[] { "ol_a,OL_G1", "ol_b,OL_G2" }, Rows(form).Select(row => row["User Name"] + "," + row["User Group Name"]).OrderBy(row => row));
            shown.AddRange(Click(form, "Save"));
            Assert.Equal(new[] { "OL_G1,ol kept,7", "OL_G2,,0" }, standIn.Table("SELECT GroupName, GroupDescription, MaxLic FROM tblGroups WHERE GroupName LIKE 'OL%'"));
            // ol_a keeps its stored description, and ol_b is added with none.
            Assert.Equal(new[] { "ol_a,ol kept", "ol_b," }, standIn.Table("SELECT UserName, UserDescription1 FROM tblUserDetails WHERE UserName LIKE 'ol%'"));
            Assert.Empty(Messages(shown));
            Close(form);
            File.Delete(file);
        }

        /// <summary>A row the user started without a name does not stop the import.</summary>
        [Fact]
        public void UserLinesAreReadBesideARowWithoutAName()
        {
            string file = Write("GROUP ON_G on_a");
            Form form = Open();
            ClickTab(form, "User Group", "User");
            Click(form, "User");
            // A row with only a description, so the grid has a pending change when the file is
            // read.
            Add(form, "User Description1", "no name yet");
            // No declines saving that row, and the file path then answers the file prompt.
            Assert.Equal(new[] { "Do you want to save the changes?" }, Messages(Click(form, "Read from Options File", "No", file)));
            // The import went ahead: on_a is in the grid.
            Assert.NotEqual(-1, IndexOf(form, "User Name", "on_a"));
            Close(form);
            File.Delete(file);
        }

        [Fact]
        public void HostGroupLinesBecomePairsOnTheListsTab()
        {
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName, HostGroupDescription, MaxLic) VALUES ('OH_G2', 'oh kept', 7)");
            standIn.Execute("INSERT INTO tblHostDetails (HostName, HostDescription1, HostIPv4) VALUES ('oh_a', 'oh kept', '10.0.0.5')");
            // On the host tab the GROUP line is ignored, and oh_c comes from the continued OH_G1
            // line.
            string file = Write("HOST_GROUP OH_G1 oh_a oh_b \\", "oh_c", "GROUP OH_X oh_x", "HOST_GROUP OH_G2 oh_a");
            Form form = Open();
            var shown = ClickTab(form, "Host Group", "Lists");
            shown.AddRange(Click(form, "Read from Options File", file));
            // OH_G1 gives oh_a, oh_b and oh_c, and OH_G2 gives oh_a: four pairs in all.
            Assert.Equal(new[] { "oh_a,OH_G1", "oh_a,OH_G2", "oh_b,OH_G1", "oh_c,OH_G1" }, Rows(form).Select(row => row["Host Name"] + "," + row["Host Group Name"]).OrderBy(row => row));
            shown.AddRange(Click(form, "Save"));
            Assert.Equal(new[] { "oh_a,OH_G1", "oh_a,OH_G2", "oh_b,OH_G1", "oh_c,OH_G1" }, standIn.Table("SELECT m.HostName, g.HostGroupName FROM tblUserNameHostGroup m JOIN tblHostGroups g ON m.HostGroupId = g.HostGroupId WHERE m.HostName LIKE 'oh%'"));
            // oh_c is known only from the file, yet after Save it is among the Host items.
            Assert.Contains("oh_c", Items(form, "Host"));
            Assert.Equal(new[] { "OH_G1,,0", "OH_G2,oh kept,7" }, standIn.Table("SELECT HostGroupName, HostGroupDescription, MaxLic FROM tblHostGroups WHERE HostGroupName LIKE 'OH%'"));
            // The seeded host keeps its description and IPv4 address.
            Assert.Equal(new[] { "oh_a,oh kept,10.0.0.5" }, standIn.Table("SELECT HostName, HostDescription1, HostIPv4 FROM tblHostDetails WHERE HostName = 'oh_a'"));
            Assert.Empty(Messages(shown));
            Close(form);
            File.Delete(file);
        }

        private static string[] Names(Form form, string column, string prefix)
        {
            // Returns the values of one grid column that start with prefix, sorted so that the
            // order of the grid rows does not matter.
            return Rows(form).Select(row => (string)row[column]).Where(name => name.StartsWith(prefix)).OrderBy(name => name).ToArray();
        }

        private static string Write(params string[] lines)
        {
            // A random name in the temp folder keeps the files of different tests apart. Each
            // argument becomes one line of the file.
            string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".opt");
            File.WriteAllLines(file, lines);
            return file;
        }
    }
}
