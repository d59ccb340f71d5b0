using System.Collections.Generic;
using System.Data.SqlClient;
using System.Windows.Forms;
using Xunit;
using static GroupAdministrator.Tests.FormDriver;

namespace GroupAdministrator.Tests
{
    [Collection("Group Administrator database")]
    public class FormTests
    {
        private readonly StandIn standIn;

        public FormTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        [Fact]
        public void FeatureButtonListsTheStoredFeatures()
        {
            standIn.Execute("INSERT INTO tblAppName (AppName, Description, MaxLic) VALUES (@name, @description, @maxLic)",
                new SqlParameter("@name", "CAD_SOLVER"), new SqlParameter("@description", "solver"), new SqlParameter("@maxLic", 4));

            Form form = Open();
            // No answers are given, so any message box shown is closed, and an empty list means
            // the listing raised none.
            List<Form> messages = Click(form, "Feature");

            Assert.Empty(messages);
            Assert.True(Grid(form).Visible);
            Assert.Contains(Rows(form), row => "CAD_SOLVER".Equals(row["Feature Name"]) && "solver".Equals(row["Feature Description"]));
            Close(form);
        }
    }
}
