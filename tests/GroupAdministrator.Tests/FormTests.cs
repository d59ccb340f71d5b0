using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using Group_Administrator;
using Xceed.Grid;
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

            using (var form = new frmGroupAdmin())
            {
                List<Form> messages = Run(form, form.Show);
                Button feature = Controls(form).OfType<Button>().Single(button => button.Text == "Feature" && button.Parent is RibbonBar);
                messages.AddRange(Run(form, feature.PerformClick));
                GridControl grid = Controls(form).OfType<GridControl>().Single();

                Assert.Empty(messages);
                Assert.True(grid.Visible);
                Assert.Contains(grid.DataRows, row => "CAD_SOLVER".Equals(row.Cells["Feature Name"].Value) && "solver".Equals(row.Cells["Feature Description"].Value));
                form.Close();
            }
        }
    }
}
