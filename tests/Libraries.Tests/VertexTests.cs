/*
 * Checks Vertex.GetData on a text report that has an availability section (feature and count) and
 * a usage section (each feature's users with host, address and port). It returns one table,
 * VertexOutPut, with a row for each user of a feature. A feature nobody uses gets one row with
 * blank user fields.
 */
using System.Data;
using System.Linq;
using VertexDLL;
using Xunit;

public class VertexTests
{
    [Fact]
    public void GetData_GivesAvailabilityAndUsersPerFeature()
    {
        string file = TempInput.Write("vertex.txt",
            "Total number of available licenses:",
            "FEAT_A 5",
            "FEAT_B 2",
            "",
            "Current license usage:",
            "FEAT_A:",
            "   1 license  DOM\\alice,  host1.dom(10.0.0.1:1001)",
            "   1 license  <userUnknown>,  host2(10.0.0.2:1002)");

        DataSet ds = new Vertex().GetData(file);

        DataTable table = Assert.Single(ds.Tables.Cast<DataTable>());
        Assert.Equal("VertexOutPut", table.TableName);
        // DOM\alice loses its domain and host1.dom its suffix; the address and port are split at
        // ':'.
        Assert.Equal(new object[] { "FEAT_A", "5", "alice", "host1", "10.0.0.1", "1001" }, table.Rows[0].ItemArray);
        // The <userUnknown> placeholder comes back as UserUnknown.
        Assert.Equal(new object[] { "FEAT_A", "5", "UserUnknown", "host2", "10.0.0.2", "1002" }, table.Rows[1].ItemArray);
        // A feature nobody uses still gets a row.
        Assert.Equal(new object[] { "FEAT_B", "2", "", "", "", "" }, table.Rows[2].ItemArray);
    }

    [Fact]
    public void IndentedAvailabilityLines_KeepTheirFeatures()
    {
        string file = TempInput.Write("vertex.txt",
            "Total number of available licenses:",
            "   FEAT_A 5",
            "   FEAT_B 2",
            "Current license usage:",
            "FEAT_A:",
            "   1 license  DOM\\alice,  host1(10.0.0.1:1001)");

        DataTable table = new Vertex().GetData(file).Tables[0];

        Assert.Equal(new object[] { "FEAT_A", "5", "alice", "host1", "10.0.0.1", "1001" }, table.Rows[0].ItemArray);
        Assert.Equal(new object[] { "FEAT_B", "2", "", "", "", "" }, table.Rows[1].ItemArray);
    }

    [Fact]
    public void UsageHeaderAsLastLine_GivesOneRowPerFeature()
    {
        // A usage header with nothing after it still gives each feature its blank row.
        string file = TempInput.Write("vertex.txt", "Total number of available licenses:", "FEAT_A 5", "Current license usage:");

        DataTable table = new Vertex().GetData(file).Tables[0];

        Assert.Equal(new object[] { "FEAT_A", "5", "", "", "", "" }, Assert.Single(table.Rows.Cast<DataRow>()).ItemArray);
    }

    [Fact]
    public void EmptyFileAndBlankPathGiveOneEmptyTable()
    {
        // An empty file and a blank path both give the same six-column table with no rows.
        foreach (string path in new[] { TempInput.Write("empty.txt"), " " })
        {
            DataTable table = Assert.Single(new Vertex().GetData(path).Tables.Cast<DataTable>());
            Assert.Equal(6, table.Columns.Count);
            Assert.Empty(table.Rows);
        }
    }
}
