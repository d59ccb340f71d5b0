/*
 * Checks ClsLM_X.GetData on LM-X XML status files. Read makes the input's folder the current
 * directory for the call, because the library writes its corrected copy there, and restores it
 * afterwards. GetData returns a table of features with their licence path and counts, and a table
 * of users for each feature. The correction tests feed leading plain text, unclosed USER tags and
 * indented lines.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml;
using LM_X_DLL;
using Xunit;

// The library writes its corrected copy as CurrentDirectory + "\Temp_<name>", so these tests run
// with MONO_IOMAP=all and inside the input's own folder.
public class LmxTests
{
    static DataSet Read(string file)
    {
        string saved = Environment.CurrentDirectory;
        Environment.CurrentDirectory = Path.GetDirectoryName(file);
        try
        {
            return new ClsLM_X().GetData(file);
        }
        finally
        {
            // Runs in finally, so the directory is restored even when GetData throws, as in the
            // empty-file test.
            Environment.CurrentDirectory = saved;
        }
    }

    [Fact]
    public void GetData_GivesFeaturesAndTheirUsers()
    {
        string file = TempInput.Write("lmx.xml",
            "<?xml version=\"1.0\"?>",
            "<LM-X STAT_VERSION=\"3.0\">",
            "<LICENSE_PATH TYPE=\"NETWORK\" HOST=\"6200@lmxsrv\">",
            "<FEATURE NAME=\"featA\" USED_LICENSES=\"1\" TOTAL_LICENSES=\"10\">",
            "<USED>",
            "<USER NAME=\"alice\" HOST=\"host1\" IP=\"10.0.0.1\" USED_LICENSES=\"1\" LOGIN_TIME=\"2015-04-15 09:00\" CHECKOUT_TIME=\"2015-04-15 09:05\" BORROW_EXPIRE_TIME=\"\"/>",
            "</USED>",
            "</FEATURE>",
            "<FEATURE NAME=\"featB\" USED_LICENSES=\"0\" TOTAL_LICENSES=\"5\"/>",
            "</LICENSE_PATH>",
            "</LM-X>");

        DataSet ds = Read(file);

        Assert.Equal(2, ds.Tables.Count);
        // Columns are the licence path's HOST, then the feature's name and its used and total
        // counts, all kept as text.
        Assert.Equal(new object[] { "6200@lmxsrv", "featA", "1", "10" }, ds.Tables[0].Rows[0].ItemArray);
        Assert.Equal(new object[] { "6200@lmxsrv", "featB", "0", "5" }, ds.Tables[0].Rows[1].ItemArray);
        DataRow user = Assert.Single(ds.Tables[1].Rows.Cast<DataRow>());
        // An empty BORROW_EXPIRE_TIME stays an empty string.
        Assert.Equal(new object[] { "6200@lmxsrv", "featA", "alice", "host1", "10.0.0.1", "1", "2015-04-15 09:00", "2015-04-15 09:05", "" }, user.ItemArray);
    }

    [Fact]
    public void Correction_DropsPlainTextAndClosesUnclosedTags()
    {
        string file = TempInput.Write("lmx.xml",
            "lmxendutil status report",
            "<LM-X>",
            "<LICENSE_PATH HOST=\"6200@lmxsrv\">",
            "<FEATURE NAME=\"featA\" USED_LICENSES=\"2\" TOTAL_LICENSES=\"10\">",
            "<USER NAME=\"alice\" HOST=\"host1\">",
            "<USER NAME=\"bob\" HOST=\"host2\">",
            "</FEATURE>",
            "</LICENSE_PATH>",
            "</LM-X>");

        DataSet ds = Read(file);

        // Here the USER tags sit outside any USED element and are never closed, yet both users are
        // read.
        Assert.Equal(new[] { "alice", "bob" }, ds.Tables[1].Rows.Cast<DataRow>().Select(r => r["User Name"]));
    }

    [Fact]
    public void Correction_KeepsIndentedLines()
    {
        string file = TempInput.Write("lmx.xml",
            "<LM-X>",
            "  <LICENSE_PATH HOST=\"6200@lmxsrv\">",
            "    <FEATURE NAME=\"featA\" USED_LICENSES=\"1\" TOTAL_LICENSES=\"10\">",
            "\t\t<USER NAME=\"alice\" HOST=\"host1\"/>",
            "    </FEATURE>",
            "    <FEATURE NAME=\"featB\" USED_LICENSES=\"0\" TOTAL_LICENSES=\"5\"/>",
            "  </LICENSE_PATH>",
            "</LM-X>");

        DataSet ds = Read(file);

        Assert.Equal(new[] { "featA", "featB" }, ds.Tables[0].Rows.Cast<DataRow>().Select(r => r["Feature"]));
        // Only the first four user columns are checked, since this USER element carries no other
        // attributes.
        Assert.Equal(new object[] { "6200@lmxsrv", "featA", "alice", "host1" }, Assert.Single(ds.Tables[1].Rows.Cast<DataRow>()).ItemArray.Take(4));
    }

    [Fact]
    public void EmptyFileIsNoXmlAndBlankPathGivesNoTables()
    {
        // An empty file throws instead of giving empty tables, while a blank path returns a
        // DataSet with no tables.
        Assert.Throws<XmlException>(() => Read(TempInput.Write("empty.xml")));
        Assert.Empty(new ClsLM_X().GetData(" ").Tables);
    }
}
