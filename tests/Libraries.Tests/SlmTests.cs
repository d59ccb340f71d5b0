/*
 * Checks ClsSLM.ReadData on space- or comma-separated licence logs. It takes the same
 * complete-read flag and saved row id and text as Licman. It returns OutPut1 (checkouts paired
 * with returns as Data_Out/Data_In), OutPut3 (the read position) and OutPut4 (checkouts left
 * open), or no tables when nothing is left to read. The tests cover comment lines, the
 * comma-separated Sentinel format, resuming, and lines that are short, undated or hold an
 * impossible time.
 */
using System;
using System.Data;
using System.Linq;
using SLM;
using Xunit;

public class SlmTests
{
    const string AliceOut = "a b c Mon Jan 5 10:00:00 2015 x host1 y 0 z w FEAT_A alice";
    const string BobOut = "a b c Mon Jan 5 10:05:00 2015 x host2 y 0 z w FEAT_B bob";
    /// <summary>
    /// The date takes tokens 4 to 8 and host1 is token 10. Token 12 is 0 for a checkout and 1 for a
    /// return, and the feature and user come last.
    /// </summary>
    const string AliceIn = "a b c Mon Jan 5 11:00:00 2015 x host1 y 1 z w FEAT_A alice";

    static void AssertNames(DataRow row, string host, string feature, string user)
    {
        Assert.Equal(new object[] { host, feature, user }, new[] { row["HostName"], row["Feature"], row["UserName"] });
    }

    [Fact]
    public void CompleteRead_PairsCheckoutWithReturnAndListsOpenCheckouts()
    {
        string file = TempInput.Write("slm.log", "# SLM log", AliceOut, BobOut, AliceIn);

        DataSet ds = new ClsSLM().ReadData(file, true, 0, "");

        DataTable sessions = ds.Tables["OutPut1"];
        Assert.Equal(2, sessions.Rows.Count);
        AssertNames(sessions.Rows[0], "host1", "FEAT_A", "alice");
        Assert.Equal(new DateTime(2015, 1, 5, 10, 0, 0), sessions.Rows[0]["Data_Out"]);
        Assert.Equal(new DateTime(2015, 1, 5, 11, 0, 0), sessions.Rows[0]["Data_In"]);
        AssertNames(sessions.Rows[1], "host2", "FEAT_B", "bob");
        // bob's checkout has no return, so Data_In is DBNull, and he also appears in OutPut4.
        Assert.Equal(DBNull.Value, sessions.Rows[1]["Data_In"]);
        DataRow position = Assert.Single(ds.Tables["OutPut3"].Rows.Cast<DataRow>());
        Assert.Equal(true, position["Changed"]);
        // 4 counts the "#" header line as well.
        Assert.Equal(4L, position["LastRowId"]);
        Assert.Equal(AliceIn, position["LastRowString"]);
        DataRow open = Assert.Single(ds.Tables["OutPut4"].Rows.Cast<DataRow>());
        AssertNames(open, "host2", "FEAT_B", "bob");
        Assert.Equal(new DateTime(2015, 1, 5, 10, 5, 0), open["Data_Out"]);
    }

    [Fact]
    public void SentinelLog_SplitsOnCommasAndIgnoresOtherCodes()
    {
        // Code 1 is a checkout and 2 a return. The code-5 line between them changes nothing.
        string file = TempInput.Write("sentinel.log",
            "Sentinel Protection Server log",
            "x,1,y,Mon Jan 5 10:00:00 2015,host1,z,alice,FEAT_A",
            "x,5,y,Mon Jan 5 10:30:00 2015,host1,z,alice,FEAT_A",
            "x,2,y,Mon Jan 5 11:00:00 2015,host1,z,alice,FEAT_A");

        DataSet ds = new ClsSLM().ReadData(file, true, 0, "");

        DataRow session = Assert.Single(ds.Tables["OutPut1"].Rows.Cast<DataRow>());
        AssertNames(session, "host1", "FEAT_A", "alice");
        Assert.Equal(new DateTime(2015, 1, 5, 10, 0, 0), session["Data_Out"]);
        Assert.Equal(new DateTime(2015, 1, 5, 11, 0, 0), session["Data_In"]);
        Assert.Empty(ds.Tables["OutPut4"].Rows);

        // Resuming past the header still splits on commas.
        session = Assert.Single(new ClsSLM().ReadData(file, false, 1, "").Tables["OutPut1"].Rows.Cast<DataRow>());
        Assert.Equal(new DateTime(2015, 1, 5, 11, 0, 0), session["Data_In"]);
    }

    [Fact]
    public void IncrementalRead_StartsAtLastrowIdAndReturnsNoTablesAtTheEnd()
    {
        string file = TempInput.Write("slm.log", "# SLM log", AliceOut, BobOut, AliceIn);

        // Resuming at 3 reads only AliceIn.
        DataSet ds = new ClsSLM().ReadData(file, false, 3, AliceIn);

        // Alice's checkout lies before the saved position, so her return stands alone.
        DataRow returned = Assert.Single(ds.Tables["OutPut1"].Rows.Cast<DataRow>());
        Assert.Equal(DBNull.Value, returned["Data_Out"]);
        Assert.Equal(new DateTime(2015, 1, 5, 11, 0, 0), returned["Data_In"]);
        Assert.Empty(ds.Tables["OutPut4"].Rows);
        Assert.Equal(false, ds.Tables["OutPut3"].Rows[0]["Changed"]);
        Assert.Equal(4L, ds.Tables["OutPut3"].Rows[0]["LastRowId"]);

        // At the last line a DataSet with no tables comes back, unlike Licman's four empty tables.
        Assert.Empty(new ClsSLM().ReadData(file, false, 4, AliceIn).Tables);
    }

    [Fact]
    public void SkippedLines_CommentsShortLinesAndLinesWithoutMonthGiveNoRows()
    {
        // A "#" line, a two-character line and a line with no month each give no row.
        string file = TempInput.Write("slm.log", "#" + AliceOut, "ab", "server started on host1 for alice");

        DataSet ds = new ClsSLM().ReadData(file, true, 0, "");

        Assert.Empty(ds.Tables["OutPut1"].Rows);
        // The position still counts all three skipped lines.
        Assert.Equal(3L, ds.Tables["OutPut3"].Rows[0]["LastRowId"]);
    }

    [Fact]
    public void ShortDatedLineAndBadDate_DoNotAbortTheRead()
    {
        // The second line starts with its date, so too few fields follow it. The last line's hour
        // 25 is not a valid time.
        string file = TempInput.Write("slm.log", AliceOut,
            "Mon Jan 5 10:30:00 2015 server on host1 restarted for alice", AliceIn,
            "a b c Mon Jan 5 25:00:00 2015 x host2 y 0 z w FEAT_B bob");

        DataSet ds = new ClsSLM().ReadData(file, true, 0, "");

        // The rows are alice's pair and bob's entry, whose date could not be read.
        Assert.Equal(2, ds.Tables["OutPut1"].Rows.Count);
        Assert.Equal(new DateTime(2015, 1, 5, 11, 0, 0), ds.Tables["OutPut1"].Rows[0]["Data_In"]);
        DataRow open = Assert.Single(ds.Tables["OutPut4"].Rows.Cast<DataRow>());
        AssertNames(open, "host2", "FEAT_B", "bob");
        Assert.Equal(DBNull.Value, open["Data_Out"]);
    }

    [Fact]
    public void EmptyFileGivesEmptyTablesAndBlankPathNoTables()
    {
        DataSet ds = new ClsSLM().ReadData(TempInput.Write("empty.log"), true, 0, "");

        // Exactly these three tables come back, in this order; there is no OutPut2.
        Assert.Equal(new[] { "OutPut1", "OutPut3", "OutPut4" }, ds.Tables.Cast<DataTable>().Select(t => t.TableName));
        Assert.All(ds.Tables.Cast<DataTable>(), t => Assert.Empty(t.Rows));
        Assert.Empty(new ClsSLM().ReadData(" ", true, 0, "").Tables);
    }
}
