/*
 * Reads a text log and turns its dated event lines into DataSet tables of feature, user, host and
 * event times. ReadData loads every line, then parses each one as comma-separated once any line
 * has mentioned "Sentinel Protection Server", and as space-separated otherwise. For an "in" event
 * it scans later lines for a matching closing event of the same host and user, takes the out time
 * from that line, and records its index so that line gives no row of its own. Rows go to OutPut1,
 * "in" rows with no out time also go to OutPut4, and OutPut3 gets one row whose LastRowId a caller
 * can pass back as LastrowID to parse only lines added since. The GetDataTableForOutPut methods
 * build the empty tables, and ReadData fills them by column position.
 */
using System;
using System.Data;
using System.IO;
using System.Globalization;
using System.Collections;

namespace SLM
{
    /// <summary>
    /// Has no fields, so calls to ReadData share no state.
    /// </summary>
    public class ClsSLM
    {
        public DataSet ReadData(string FilePath, Boolean CompleteLog, Int64 LastrowID, string LastRowString)
        {
            try
            {
                // Holds every line of the file as a string, so the look-ahead scan can reach any
                // later line by index.
                ArrayList aLines = new ArrayList();
                // Holds indexes of lines already used as the closing event of an earlier "in"
                // line; each entry is removed when the main loop reaches that line.
                ArrayList aLinesIn = new ArrayList();
                DataTable dt1 = null;
                DataTable dt3 = null;
                DataTable dt4 = null;
                int i = 0;
                // The five fields are reset at the top of each pass, so a line that matches no
                // test leaves them empty and adds no row.
                string sBuffer, sUserName, sHostName, sFeature, sInDate, sOutDate = "";
                // Once set, this stays true for the rest of the call, so every later line is read
                // in the comma-separated layout.
                bool blnSNP = false;
                // A fixed en-US culture lets the English month abbreviations in the built date
                // strings parse whatever the machine's culture is.
                CultureInfo ci = new CultureInfo("en-US");

                if (FilePath.Trim() != "")
                {
                    // read all file
                    StreamReader sr = new StreamReader(FilePath);

                    string sLine = "";
                    while (sLine != null)
                    {
                        sLine = sr.ReadLine();
                        if (sLine != null)
                            aLines.Add(sLine);
                    }
                    sr.Close();

                    i = 0;
                    if (CompleteLog == false)
                    {
                        // A value below aLines.Count always fits in an int here. A negative
                        // LastrowID also passes this test, and the first aLines[i] then throws
                        // ArgumentOutOfRangeException to the caller.
                        if (LastrowID < aLines.Count)
                            i = Convert.ToInt32(LastrowID);
                        else
                        {
                            return new DataSet();
                        }

                        // A Sentinel header before the starting line still sets the format.
                        for (int k = 0; k < i; k++)
                            if (aLines[k].ToString().Contains("Sentinel Protection Server") == true)
                                blnSNP = true;
                    }

                    // The tables are created only after the start index passes the check above, so
                    // the early return carries no tables.
                    dt1 = GetDataTableForOutPut1();
                    dt3 = GetDataTableForOutPut3();
                    dt4 = GetDataTableForOutPut4();

                    // Callers find the tables by these names.
                    dt1.TableName = "OutPut1";
                    dt3.TableName = "OutPut3";
                    dt4.TableName = "OutPut4";
                    
                    if (aLines.Count > 0)
                    {
                        while (i < aLines.Count)
                        {
                            sUserName = "";
                            sHostName = "";
                            sFeature = "";
                            sInDate = "";
                            sOutDate = "";

                            sBuffer = aLines[i].ToString();

                            // This test comes before the comment and length checks, so a header
                            // line beginning with '#' still switches the format.
                            if (sBuffer.Contains("Sentinel Protection Server") == true)
                                blnSNP = true;


                            // Lines of two characters or fewer and lines starting with '#' are not
                            // parsed; they reach the row test with empty fields and add nothing.
                            if ((sBuffer.Length > 2) && (sBuffer.Substring(0, 1) != "#"))
                            {
                                sBuffer = sBuffer.Trim(' ');
                                // Each pass turns tabs into spaces and roughly halves runs of
                                // spaces, so "a\t\t b" becomes "a   b", then "a b". A single-space
                                // split then gives fixed field positions.
                                while ((sBuffer.LastIndexOf("  ") > 0) || (sBuffer.LastIndexOf("\t") > 0))
                                {
                                    sBuffer = sBuffer.Replace("\t", " ");
                                    sBuffer = sBuffer.Replace("  ", " ");
                                }

                                // Only a line with a month abbreviation between spaces is treated
                                // as a record.
                                if ((sBuffer.Contains(" Jan ")) ||
                                    (sBuffer.Contains(" Feb ")) ||
                                    (sBuffer.Contains(" Mar ")) ||
                                    (sBuffer.Contains(" Apr ")) ||
                                    (sBuffer.Contains(" May ")) ||
                                    (sBuffer.Contains(" Jun ")) ||
                                    (sBuffer.Contains(" Jul ")) ||
                                    (sBuffer.Contains(" Aug ")) ||
                                    (sBuffer.Contains(" Sep ")) ||
                                    (sBuffer.Contains(" Oct ")) ||
                                    (sBuffer.Contains(" Nov ")) ||
                                    (sBuffer.Contains(" Dec ")))
                                {
                                    string[] oArr;
                                    if (blnSNP == true)
                                        oArr = sBuffer.Split(',');
                                    else
                                        oArr = sBuffer.Split(' ');

                                    // A line with fewer than 8 (comma) or 16 (space) fields leaves
                                    // both strings empty and gives no row.
                                    string strEventCode = "";
                                    string strIN = "";
                                    // A line with fewer fields than a record (8 Sentinel, 16 plain)
                                    // gives no row.
                                   if (oArr.Length > (blnSNP ? 7 : 15))
                                    {

                                        // The event code is zero-based field 1 in the comma layout
                                        // and field 11 in the space layout.
                                        if (blnSNP == true)
                                            strEventCode = oArr[1].Trim();
                                        else
                                            strEventCode = oArr[11];

                                        if (blnSNP == true)
                                        {
                                            string[] strDate;
                                            // Field 3 is split on spaces and its tokens are
                                            // reordered as 4-1-2 3, so tokens "A B C D E" become
                                            // "E-B-C D".
                                            strDate = oArr[3].Trim().Split(' ');

                                            // Only codes 1 and 2 are recognised here; any other
                                            // code leaves strIN, host, user and feature empty, so
                                            // the line gives no row.
                                            if (strEventCode == "1")
                                            {
                                                sInDate = strDate[4] + "-" + strDate[1] + "-" + strDate[2] + " " + strDate[3];
                                                strIN = "in";
                                            }
                                            else if (strEventCode == "2")
                                            {
                                                sOutDate = strDate[4] + "-" + strDate[1] + "-" + strDate[2] + " " + strDate[3];
                                                strIN = "out";
                                            }
                                        }
                                        else
                                        {
                                            // In the space layout, codes 0 and 8 are "in", and
                                            // every other code is taken as "out".
                                            if (strEventCode == "0" || strEventCode == "8")
                                            {
                                                // Fields 4 to 7 are reordered as 7-4-5 6 to form the
                                                // date string.
                                                sInDate = oArr[7] + "-" + oArr[4] + "-" + oArr[5] + " " + oArr[6];
                                                strIN = "in";
                                            }
                                            else
                                            {
                                                sOutDate = oArr[7] + "-" + oArr[4] + "-" + oArr[5] + " " + oArr[6];
                                                strIN = "out";
                                            }
                                        }

                                        // Comma layout: host is field 4, user field 6, feature
                                        // field 7.
                                        if (blnSNP == true && strIN != "")
                                        {
                                            sHostName = oArr[4];
                                            sFeature = oArr[7];
                                            sUserName = oArr[6];
                                        }

                                        // Space layout: host, feature and user are fields 9, 14
                                        // and 15, taken whatever the event code is.
                                        if (blnSNP == false)
                                        {
                                            sHostName = oArr[9];
                                            sFeature = oArr[14];
                                            sUserName = oArr[15];
                                        }
                                    }



                                    //look for in
                                    int j = i + 1;
                                    // Only an "in" line searches for its closing line; an "out"
                                    // line keeps just its own out time.
                                    if (strIN == "in")
                                    {
                                        // The scan can run to the end of the file, so an "in" line
                                        // that is never closed checks every later line.
                                        while (j < aLines.Count)
                                        {

                                            sBuffer = aLines[j].ToString();
                                            sBuffer = sBuffer.Trim(' ');
                                            while ((sBuffer.LastIndexOf("  ") > 0) || (sBuffer.LastIndexOf("\t") > 0))
                                            {
                                                sBuffer = sBuffer.Replace("\t", " ");
                                                sBuffer = sBuffer.Replace("  ", " ");
                                            }

                                            // Lines are matched by substring on host and user
                                            // only, not on feature, so host "pc1" also matches a
                                            // line containing "pc10".
                                            if (sBuffer.Contains(sHostName) && sBuffer.Contains(sUserName))
                                            {
                                                // This month test has no surrounding spaces, so it
                                                // is looser than the test on the main line.
                                                if ((sBuffer.Contains("Jan")) ||
                                                    (sBuffer.Contains("Feb")) ||
                                                    (sBuffer.Contains("Mar")) ||
                                                    (sBuffer.Contains("Apr")) ||
                                                    (sBuffer.Contains("May")) ||
                                                    (sBuffer.Contains("Jun")) ||
                                                    (sBuffer.Contains("Jul")) ||
                                                    (sBuffer.Contains("Aug")) ||
                                                    (sBuffer.Contains("Sep")) ||
                                                    (sBuffer.Contains("Oct")) ||
                                                    (sBuffer.Contains("Nov")) ||
                                                    (sBuffer.Contains("Dec")))
                                                {
                                                    // The closing line is split in the same layout as
                                                    // the main line, so the same field positions apply.
                                                    string[] oNextArr;

                                                    if (blnSNP == true)
                                                        oNextArr = sBuffer.Split(',');
                                                    else
                                                        oNextArr = sBuffer.Split(' ');

                                                    if (oNextArr.Length > (blnSNP ? 7 : 15))
                                                    {
                                                        string strNextEventCode = "";
                                                        if (blnSNP == true)
                                                            strNextEventCode = oNextArr[1].Trim();
                                                        else
                                                            strNextEventCode = oNextArr[11];

                                                        // Accepted pairs: space layout 0 followed by 2 or 1,
                                                        // space layout 8 followed by 9, comma layout 1
                                                        // followed by 2 or another 1. Any other line for the
                                                        // same host and user is passed over and the scan
                                                        // goes on.
                                                        if ((blnSNP == false && strEventCode == "0" && (strNextEventCode == "2" || strNextEventCode == "1")) ||
                                                            (blnSNP == false && strEventCode == "8" && strNextEventCode == "9") ||
                                                            (blnSNP == true && strEventCode == "1" && (strNextEventCode == "2" || strNextEventCode == "1")))
                                                        {
                                                            if (blnSNP == true)
                                                            {
                                                                string[] strDate;
                                                                strDate = oNextArr[3].Trim().Split(' ');
                                                                // The feature from the closing line replaces the one
                                                                // taken from the "in" line.
                                                                sFeature = oNextArr[7];
                                                                sOutDate = strDate[4] + "-" + strDate[1] + "-" + strDate[2] + " " + strDate[3];
                                                            }
                                                            else
                                                            {
                                                                sFeature = oNextArr[14];
                                                                sOutDate = oNextArr[7] + "-" + oNextArr[4] + "-" + oNextArr[5] + " " + oNextArr[6];
                                                            }


                                                            // The first matching line ends the scan; recording
                                                            // its index keeps the main loop from making a second
                                                            // row when it reaches that line.
                                                            aLinesIn.Add(j); //add index in the in list to dont evaluate in other scann
                                                            break;
                                                        }
                                                    }
                                                }
                                            }

                                            j++;
                                        }
                                    }
                                }

                            }

                            // A row is written only when host, feature and user are all set.
                            if (sHostName != "" && sFeature != "" && sUserName != "")
                            {
                                DataRow oRow = dt1.NewRow();
                                // Values are written by position, so their order must follow
                                // GetDataTableForOutPut1: index 3 gets the in time and index 4 the
                                // out time.
                                oRow[0] = sFeature;
                                oRow[1] = sUserName;
                                oRow[2] = sHostName;

                                // A date that fails to parse is ignored and its column stays
                                // DBNull. A bad in date also skips the out date, since both parse
                                // in one try block, and the row is still added.
                                try
                                {
                                    if (sInDate.Trim() != "")
                                        oRow[3] = Convert.ToDateTime(sInDate, ci);

                                    if (sOutDate.Trim() != "")
                                        oRow[4] = Convert.ToDateTime(sOutDate, ci);

                                }
                                catch
                                {
                                }

                                // This is a linear search for i among the recorded closing lines.
                                // Removing the hit keeps the list down to closings not yet
                                // reached.
                                bool bIn = false;
                                for (int x = 0; x < aLinesIn.Count; x++)
                                {

                                    if (i == Convert.ToInt32(aLinesIn[x]))
                                    {
                                        bIn = true;
                                        aLinesIn.RemoveAt(x);
                                        break;
                                    }
                                }
                                // A closing line not consumed by an earlier "in" line still gets
                                // its own row, with only the out time set.
                                if (bIn == false)
                                {
                                    dt1.Rows.Add(oRow);

                                    // An "in" line with no closing line found is also listed in
                                    // OutPut4. The test is on the string, so an in date that
                                    // failed to parse copies DBNull.
                                    if (sInDate.Trim() != "" && sOutDate.Trim().Equals("") == true)
                                    {
                                        DataRow oRow4 = dt4.NewRow();
                                        oRow4[0] = sFeature;
                                        oRow4[1] = sUserName;
                                        oRow4[2] = sHostName;
                                        oRow4[3] = oRow[3];
                                        dt4.Rows.Add(oRow4);
                                    }
                                }

                            }

                            i++;
                        } //end while


                        // Changed gets CompleteLog, and LastRowId gets the line count, which is
                        // the index of the first unread line next time. For a 150-line file that
                        // is 150. LastRowString gets the last line.
                        DataRow oRow3 = dt3.NewRow();
                        oRow3[0] = CompleteLog;
                        oRow3[1] = Convert.ToInt64(aLines.Count);
                        oRow3[2] = aLines[aLines.Count - 1].ToString();
                        dt3.Rows.Add(oRow3);
                    }
                }


                DataSet oDS = new DataSet();

                // The tables are null only when FilePath was blank, which gives an empty DataSet.
                if (dt1 != null) oDS.Tables.Add(dt1);
                if (dt3 != null) oDS.Tables.Add(dt3);
                if (dt4 != null) oDS.Tables.Add(dt4);

                return oDS;
            }
            catch (ArgumentOutOfRangeException ex)
            {
                // Errors are passed on to the caller; no partial DataSet is returned.
                throw ex;
            }
            catch (IOException ex)
            {
                throw ex;
            }
            catch (Exception ex) { throw ex; }

        }

        /// <summary>
        /// Builds the five-column session table; ReadData relies on this column order when it
        /// writes by index.
        /// </summary>
        private DataTable GetDataTableForOutPut1()
        {
            DataTable dt = new DataTable();

            DataColumn column;

            // Create new DataColumn, set DataType, ColumnName and add to DataTable.    
            column = new DataColumn("Feature");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            // Create second column.
            column = new DataColumn("UserName");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            // Create third column.
            column = new DataColumn("HostName");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            // Create fourth column.
            column = new DataColumn("Data_Out");
            column.DataType = System.Type.GetType("System.DateTime");
            dt.Columns.Add(column);

            // Create fifth column.
            column = new DataColumn("Data_In");
            column.DataType = System.Type.GetType("System.DateTime");
            dt.Columns.Add(column);

            return dt;
        }

        /// <summary>
        /// Builds the single-row status table that holds the values for the next incremental call.
        /// </summary>
        private DataTable GetDataTableForOutPut3()
        {
            DataTable dt = new DataTable();

            DataColumn column;

            // Create new DataColumn, set DataType, ColumnName and add to DataTable.    
            column = new DataColumn("Changed");
            column.DataType = System.Type.GetType("System.Boolean");
            dt.Columns.Add(column);

            // Create second column.
            column = new DataColumn("LastRowId");
            column.DataType = System.Type.GetType("System.Int64");
            dt.Columns.Add(column);

            // Create third column.
            column = new DataColumn("LastRowString");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            return dt;
        }

        /// <summary>
        /// Builds the table of "in" rows without an out time; its four columns repeat the first
        /// four of OutPut1.
        /// </summary>
        private DataTable GetDataTableForOutPut4()
        {
            DataTable dt = new DataTable();

            DataColumn column;

            // Create new DataColumn, set DataType, ColumnName and add to DataTable.    
            column = new DataColumn("Feature");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            // Create second column.
            column = new DataColumn("UserName");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            // Create third column.
            column = new DataColumn("HostName");
            column.DataType = System.Type.GetType("System.String");
            dt.Columns.Add(column);

            // Create fourth column.
            column = new DataColumn("Data_Out");
            column.DataType = System.Type.GetType("System.DateTime");
            dt.Columns.Add(column);

            return dt;
        }
    }
}
