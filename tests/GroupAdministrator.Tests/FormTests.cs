using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using Group_Administrator;
using Xceed.Grid;
using Xunit;

namespace GroupAdministrator.Tests
{
    public class FormTests : IClassFixture<StandIn>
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

        private static IEnumerable<Control> Controls(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                yield return child;
                foreach (Control inner in Controls(child))
                    yield return inner;
            }
        }

        /// <summary>
        /// Runs the action and returns the message boxes it showed over the form, closing each so the
        /// test goes on.
        /// </summary>
        private static List<Form> Run(Form form, Action action)
        {
            var shown = new List<Form>();
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (sender, e) =>
                {
                    foreach (Form other in Application.OpenForms.Cast<Form>().Where(other => other != form).ToList())
                    {
                        shown.Add(other);
                        other.Close();
                    }
                };
                timer.Start();
                action();
            }
            return shown;
        }
    }
}
