/*
 * Tests the job that applies the rules in tblWildcard, both through the form's "Update from
 * Wildcards" button and through a direct call to GroupAdminWildcardProcess. The constructor
 * empties the rule, name, group and membership tables, so each test starts only from the rows it
 * inserts through Rule, Host and parameterised SQL. Results are read back from the junction tables
 * as comma-joined rows. AssertEachRuleMatches stores one feature rule per pattern, runs the job
 * and reports every pattern whose matched names differ from the expected ones.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using GroupAdminWildCard_DLL;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// "Update from Wildcards": the rules in tblWildcard add the names they match to their groups.
    /// </summary>
    [Collection("Group Administrator database")]
    public class WildcardUpdateTests
    {
        private readonly StandIn standIn;

        public WildcardUpdateTests(StandIn standIn)
        {
            this.standIn = standIn;
            // xUnit builds a new instance for every test, so this clean-up runs before each one.
            foreach (string table in new[] { "tblWildcard", "tblAppName", "tblServerNames", "tblUserDetails", "tblHostDetails", "tblGroups", "tblHostGroups",
                "tblAppGroupsJunction", "tblServerGroupsJunction", "tblUserNameGroup", "tblUserNameHostGroup" })
                standIn.Execute("DELETE FROM " + table);
        }

        [Fact]
        public void UpdateFromWildcardsAddsTheMatchedMembersOfEveryKind()
        {
            Rule("Feature", "CAD*", "CAD tools");
            Rule("Server", "*.lab", "Lab servers");
            Rule("User", "dev?", "Developers");
            Rule("Host", "ws*", "Workstations");
            // Address rules are matched against a host's HostIPv4 or HostIPv6 rather than its
            // name.
            Rule("HostIPv4", "10.1.*", "Net 10");
            Rule("HostIPv6", "fe80:*", "Link local");
            foreach (string name in new[] { "CAD_PLOT", "CAD_VIEW", "SIM_RUN" })
                standIn.Execute("INSERT INTO tblAppName (AppName) VALUES (@name)", new SqlParameter("@name", name));
            foreach (string name in new[] { "lic1.lab", "lic2.prod" })
                standIn.Execute("INSERT INTO tblServerNames (ServerName) VALUES (@name)", new SqlParameter("@name", name));
            foreach (string name in new[] { "dev1", "dev22", "tester" })
                standIn.Execute("INSERT INTO tblUserDetails (UserName) VALUES (@name)", new SqlParameter("@name", name));
            standIn.Execute("INSERT INTO tblGroups (GroupName) VALUES (@name)", new SqlParameter("@name", "Developers"));
            foreach (string name in new[] { "Workstations", "Net 10", "Link local" })
                standIn.Execute("INSERT INTO tblHostGroups (HostGroupName) VALUES (@name)", new SqlParameter("@name", name));
            Host("ws01", "192.168.1.5", null);
            Host("build01", "10.1.0.7", "fe80::1");
            Host("db01", "10.2.0.9", "2001:db8::9");

            Form form = Open();
            List<Form> messages = Click(form, "Update from Wildcards");

            // A successful run shows no message box.
            Assert.Empty(messages);
            // Feature and server memberships store the group name itself, so no tblAppGroups or
            // tblServerGroups row is needed. User and host memberships store an id and are joined
            // back to names.
            Assert.Equal(new[] { "CAD tools,CAD_PLOT", "CAD tools,CAD_VIEW" }, standIn.Table("SELECT AppGroupName, AppName FROM tblAppGroupsJunction"));
            Assert.Equal(new[] { "Lab servers,lic1.lab" }, standIn.Table("SELECT ServerGroupName, ServerName FROM tblServerGroupsJunction"));
            // dev? takes exactly one character after dev, so dev22 and tester stay out.
            Assert.Equal(new[] { "Developers,dev1" }, standIn.Table("SELECT g.GroupName, j.UserName FROM tblUserNameGroup j JOIN tblGroups g ON g.GroupId = j.GroupId"));
            // build01 joins two groups, one through its IPv4 address and one through its IPv6
            // address.
            Assert.Equal(new[] { "Link local,build01", "Net 10,build01", "Workstations,ws01" },
                standIn.Table("SELECT g.HostGroupName, j.HostName FROM tblUserNameHostGroup j JOIN tblHostGroups g ON g.HostGroupId = j.HostGroupId"));
            Close(form);
        }

        /// <summary>
        /// Each rule's group is named after its pattern. Text between stars matches without regard to case,
        /// as the prefix and suffix compares (and the database's names) do; each '?' stands for one character.
        /// </summary>
        [Fact]
        public void PatternsMatchTheirNamesAndASecondRunAddsNothing()
        {
            // Traced examples: CAD* also takes cad_mesh because case is ignored. *cad needs the
            // name to end in cad, so only SIM_CAD matches. *_V? needs exactly one character after
            // _V at the end, so CAD_VIEW fails it but passes *_V?*. ??? takes only three-letter
            // names.
            var expected = new Dictionary<string, string[]>
            {
                { "CAD*", new[] { "CAD_PLOT", "CAD_VIEW", "cad_mesh" } },
                { "*cad", new[] { "SIM_CAD" } },
                { "*cad*", new[] { "CAD_PLOT", "CAD_VIEW", "MY_CAD_V5", "PRO_CAD_X", "SIM_CAD", "cad_mesh" } },
                { "SIM*cad*", new[] { "SIM_CAD" } },
                { "*_cad*_x", new[] { "PRO_CAD_X" } },
                { "PRO*CAD*X", new[] { "PRO_CAD_X" } },
                { "P?O*CAD*X", new[] { "PRO_CAD_X" } },
                { "*A*_*X*", new[] { "PRO_CAD_X" } },
                { "CAD_V???", new[] { "CAD_VIEW" } },
                { "???", new[] { "ABC", "XYZ" } },
                { "*_V?", new[] { "MY_CAD_V5" } },
                { "*_V?*", new[] { "CAD_VIEW", "MY_CAD_V5" } },
                { "*A?C*", new[] { "ABC" } },
                { "S?M*", new[] { "SIM_CAD" } },
                { "*Q*", new string[0] },
            };
            // The job runs twice, and every expected list is free of duplicates, so the second run
            // must add no row that already exists.
            AssertEachRuleMatches(expected, new[] { "CAD_PLOT", "CAD_VIEW", "cad_mesh", "SIM_CAD", "MY_CAD_V5", "PRO_CAD_X", "ABC", "XYZ" }, 2);
        }

        /// <summary>
        /// The text between stars must come in the pattern's order, without overlap and within the name;
        /// a token with '?' may begin with '?' or hold nothing else.
        /// </summary>
        [Fact]
        public void StarredTokensKeepTheirOrderAndPlace()
        {
            // Traced examples: *B*A*C* fails ABC because no A follows its B. *AB*XYZW* fails ABXYZ
            // because there is no W. *????* needs four or more characters, which drops ABC. *B*BC
            // fails ABC because B and BC would overlap. A?*B* needs a B after the second
            // character, and only ABBC has one.
            var expected = new Dictionary<string, string[]>
            {
                { "*B*A*C*", new[] { "BAXC" } },
                { "*AB*XYZW*", new string[0] },
                { "*Q?*C*", new string[0] },
                { "*B*A?*", new[] { "BAXC" } },
                { "*?BC*", new[] { "ABBC", "ABC" } },
                { "*????*", new[] { "ABBC", "ABXYZ", "BAXC" } },
                { "*B*BC", new[] { "ABBC" } },
                { "AB*B*", new[] { "ABBC" } },
                { "*B*B?", new[] { "ABBC" } },
                { "A?*B*", new[] { "ABBC" } },
            };
            AssertEachRuleMatches(expected, new[] { "ABC", "BAXC", "ABBC", "ABXYZ" }, 1);
        }

        /// <summary>
        /// A rule of no known item type is skipped, and the rules after it still run. User and host rules
        /// find their group's id by name; an address rule stores the host's name.
        /// </summary>
        [Fact]
        public void RulesNeedAKnownTypeTheirGroupAndAnAddress()
        {
            // "Users" is no known item type, so this rule is skipped while the rules after it
            // still run.
            Rule("Users", "b*", "Known");
            Rule("User", "a*", "Known");
            // No group named Unknown is inserted, so bob joins no group.
            Rule("User", "b*", "Unknown");
            Rule("HostIPv4", "10.*", "Addressed");
            standIn.Execute("INSERT INTO tblGroups (GroupName) VALUES (@name)", new SqlParameter("@name", "Known"));
            standIn.Execute("INSERT INTO tblHostGroups (HostGroupName) VALUES (@name)", new SqlParameter("@name", "Addressed"));
            foreach (string name in new[] { "alice", "bob" })
                standIn.Execute("INSERT INTO tblUserDetails (UserName) VALUES (@name)", new SqlParameter("@name", name));
            Host("h1", "10.0.0.1", null);
            // h2 has no IPv4 address, so the HostIPv4 rule cannot match it.
            Host("h2", null, "fe80::2");

            // Called directly, without the form, so no message boxes are involved.
            new GroupAdminWildCard().GroupAdminWildcardProcess();

            Assert.Equal(new[] { "Known,alice" }, standIn.Table("SELECT g.GroupName, j.UserName FROM tblUserNameGroup j JOIN tblGroups g ON g.GroupId = j.GroupId"));
            Assert.Equal(new[] { "Addressed,h1" }, standIn.Table("SELECT g.HostGroupName, j.HostName FROM tblUserNameHostGroup j JOIN tblHostGroups g ON g.HostGroupId = j.HostGroupId"));
        }

        /// <summary>
        /// Stores a feature rule per pattern, whose group is named after it, and the feature names, runs
        /// the job the given number of times and checks the names each group got.
        /// </summary>
        private void AssertEachRuleMatches(Dictionary<string, string[]> expected, string[] names, int runs)
        {
            // Each pattern is also its group's name, which lets matched find the pattern's rows by
            // prefix.
            foreach (string pattern in expected.Keys)
                Rule("Feature", pattern, pattern);
            foreach (string name in names)
                standIn.Execute("INSERT INTO tblAppName (AppName) VALUES (@name)", new SqlParameter("@name", name));

            for (int run = 0; run < runs; run++)
                new GroupAdminWildCard().GroupAdminWildcardProcess();

            string[] rows = standIn.Table("SELECT AppGroupName, AppName FROM tblAppGroupsJunction");
            // For example, the rows "CAD*,CAD_PLOT" and "CAD*,CAD_VIEW" give "CAD_PLOT CAD_VIEW".
            // The trailing comma keeps "*cad" from picking up "*cad*" rows.
            Func<string, string> matched = pattern => string.Join(" ", rows.Where(row => row.StartsWith(pattern + ",")).Select(row => row.Substring(pattern.Length + 1)));
            // Expected names are sorted ordinally, so cad_mesh comes after the upper-case names.
            // The check holds only if Table lists each group's rows in that same order.
            List<string> wrong = expected.Where(rule => matched(rule.Key) != string.Join(" ", rule.Value.OrderBy(name => name, StringComparer.Ordinal)))
                .Select(rule => rule.Key + " matched [" + matched(rule.Key) + "]").ToList();
            // The message names every failing pattern together with what it matched, not just the
            // first failure.
            Assert.True(wrong.Count == 0, string.Join("; ", wrong));
        }

        private void Rule(string itemType, string wildcard, string itemGroup)
        {
            standIn.Execute("INSERT INTO tblWildcard (ItemType, Wildcard, ItemGroup) VALUES (@type, @wildcard, @group)",
                new SqlParameter("@type", itemType), new SqlParameter("@wildcard", wildcard), new SqlParameter("@group", itemGroup));
        }

        private void Host(string name, string ipv4, string ipv6)
        {
            // The object cast lets ?? choose DBNull.Value, which is what sends SQL NULL for a
            // missing address.
            standIn.Execute("INSERT INTO tblHostDetails (HostName, HostIPv4, HostIPv6) VALUES (@name, @ipv4, @ipv6)", new SqlParameter("@name", name),
                new SqlParameter("@ipv4", (object)ipv4 ?? DBNull.Value), new SqlParameter("@ipv6", (object)ipv6 ?? DBNull.Value));
        }
    }
}
