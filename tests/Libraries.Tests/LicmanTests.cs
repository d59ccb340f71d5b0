/*
 * Checks Licman.GetData on small logs written by TempInput. GetData takes a path, a complete-read
 * flag, and the last row id and row text saved from an earlier read. It returns four tables: the
 * parsed records, the users still holding a licence, the matched open/close sessions, and one row
 * giving the read position. The incremental tests pass that position back in to show where reading
 * resumes, what happens at the end, and how a replaced file is read.
 */
using System.Data;
using System.Linq;
using LicmanDLL;
using Xunit;

public class LicmanTests
{
    const string AliceOpen = "12.05.23 08:00:00 host1 1 alice 1234 MOD_A 10 1";
    const string BobOpen = "12.05.23 08:30:00 host2 1 bob 2345 MOD_A 10 2";
    /// <summary>
    /// AliceOpen and AliceClose differ only in the request type (1 against 0), which is how they
    /// pair into one session.
    /// </summary>
    const string AliceClose = "12.05.23 09:00:00 host1 0 alice 1234 MOD_A 10 1";

    static string[] Column(DataTable table, string name)
    {
        // Every cell is compared as a string, whatever its column type.
        return table.Rows.Cast<DataRow>().Select(r => r[name].ToString()).ToArray();
    }

    [Fact]
    public void CompleteRead_GivesRecordsHoldersSessionsAndPosition()
    {
        string file = TempInput.Write("licman.log", AliceOpen, BobOpen, "", AliceClose);

        DataSet ds = new Licman().GetData(file, true, 0, "");

        Assert.Equal(4, ds.Tables.Count);
        // The blank line yields no record.
        Assert.Equal(new[] { "alice", "bob", "alice" }, Column(ds.Tables[0], "UserName"));
        Assert.Equal(new[] { "1", "1", "0" }, Column(ds.Tables[0], "RequestType"));
        Assert.Equal(new[] { "bob" }, Column(ds.Tables[1], "UserName"));
        DataRow session = Assert.Single(ds.Tables[2].Rows.Cast<DataRow>());
        Assert.Equal("12.05.23 08:00:00", session["StartTime"]);
        Assert.Equal("12.05.23 09:00:00", session["EndTime"]);
        Assert.Equal("alice", session["UserName"]);
        DataRow position = Assert.Single(ds.Tables[3].Rows.Cast<DataRow>());
        Assert.Equal(true, position["Changed"]);
        // The position reports 3 along with the close line's text. Passing these back unchanged
        // makes the next read empty, as the incremental test shows.
        Assert.Equal(3L, position["LastRowId"]);
        Assert.Equal(AliceClose, position["LastRowString"]);
    }

    [Fact]
    public void IncrementalRead_StartsAtLastrowIdAndGivesNoRowsAtTheEnd()
    {
        string file = TempInput.Write("licman.log", AliceOpen, BobOpen, "", AliceClose);

        // Resuming with id 1 and AliceOpen as the saved text reads from BobOpen onwards.
        DataSet ds = new Licman().GetData(file, false, 1, AliceOpen);

        Assert.Equal(new[] { "bob", "alice" }, Column(ds.Tables[0], "UserName"));
        Assert.Empty(ds.Tables[1].Rows);
        Assert.Empty(ds.Tables[2].Rows);
        Assert.Equal(false, ds.Tables[3].Rows[0]["Changed"]);
        Assert.Equal(3L, ds.Tables[3].Rows[0]["LastRowId"]);

        // Once resumed from the end, the read still gives four tables, but none has rows.
        ds = new Licman().GetData(file, false, 3, AliceClose);
        Assert.Equal(4, ds.Tables.Count);
        Assert.All(ds.Tables.Cast<DataTable>(), t => Assert.Empty(t.Rows));
    }

    [Fact]
    public void IncrementalRead_ReadsAReplacedLogFromItsFirstLine()
    {
        string file = TempInput.Write("licman.log", AliceOpen, BobOpen);
        DataRow position = new Licman().GetData(file, true, 0, "").Tables[3].Rows[0];
        // The rewritten file no longer holds the saved text at the saved place, so the read
        // restarts at its first line and returns all three records.
        System.IO.File.WriteAllLines(file, new[] { BobOpen, AliceOpen, AliceClose });

        DataSet ds = new Licman().GetData(file, false, (long)position["LastRowId"], (string)position["LastRowString"]);

        Assert.Equal(new[] { "bob", "alice", "alice" }, Column(ds.Tables[0], "UserName"));
    }

    [Fact]
    public void CompleteRead_SkipsHeaderAndUnparsableLines()
    {
        string file = TempInput.Write("licman.log", "Licman usage log",
            "-- licence server lmsrv01 restarted at 08:15:00 by admin",
            BobOpen, "12.05.23 09:00:00 host1 0 alice 1234 MOD_A 10 2");

        // The title and restart lines are skipped. alice's close has no open before it, which
        // leaves bob as the only holder.
        DataSet ds = new Licman().GetData(file, true, 0, "");

        Assert.Equal(new[] { "bob" }, Column(ds.Tables[1], "UserName"));
    }

    [Fact]
    public void ShortRecordWithTabIsNotJoinedWithTheNext()
    {
        string file = TempInput.Write("licman.log", "12.05.23 10:00:00 h\t1 u 7 M 5 1", "12.05.23 10:05:00 h 1 v 8 M 5 2");

        // A read that is not complete but starts from 0 and empty text reads from the start.
        DataTable records = new Licman().GetData(file, false, 0, "").Tables[0];

        Assert.Equal(new[] { "u", "v" }, Column(records, "UserName"));
    }

    [Fact]
    public void Records_SlashDatesJoinedLinesAndEmptyHostColumn()
    {
        string file = TempInput.Write("licman.log",
            "12/05/23 09:30:00 X host3 1 carol 4567 MOD_C 5 1",
            "12.05.23 10:00:00 host4 1 erin",
            "5678 MOD_D 5 1",
            "12.05.23 11:00:00" + new string(' ', 17) + "1 dave 3456 MOD_B 5 1");

        DataTable records = new Licman().GetData(file, true, 0, "").Tables[0];

        // The slash date is given back as 23.05.12. Erin's record is split over two lines and
        // joined, as MOD_D shows.
        Assert.Equal(new[] { "23.05.12 09:30:00", "12.05.23 10:00:00", "12.05.23 11:00:00" }, Column(records, "CurrentDateTime"));
        // With a slash date, the token after the time is skipped, so host3 is the host. Seventeen
        // spaces where the host should be give "EMPTY".
        Assert.Equal(new[] { "host3", "host4", "EMPTY" }, Column(records, "HostName"));
        Assert.Equal(new[] { "MOD_C", "MOD_D", "MOD_B" }, Column(records, "ModuleNumber"));
    }

    [Fact]
    public void EmptyFileGivesEmptyTablesAndBlankPathTablesWithoutColumns()
    {
        DataSet ds = new Licman().GetData(TempInput.Write("empty.log"), true, 0, "");

        Assert.Equal(4, ds.Tables.Count);
        Assert.All(ds.Tables.Cast<DataTable>(), t => Assert.Empty(t.Rows));
        Assert.Equal(8, ds.Tables[0].Columns.Count);
        // A blank path gives four tables too, but with no columns at all.
        Assert.All(new Licman().GetData(" ", true, 0, "").Tables.Cast<DataTable>(), t => Assert.Empty(t.Columns));
    }
}
