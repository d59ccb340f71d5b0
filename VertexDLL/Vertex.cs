/*
 * Turns a text license status report into a one-table DataSet. The table has one row per license
 * user and one row for each feature with no user. GetData reads all non-empty lines into memory.
 * It then collects feature-to-available-count pairs from the block after the "Total number of
 * available licenses:" header. After "Current license usage:", a line naming a known feature
 * switches the current feature, and any other line is split into user, host, IP address and
 * handle. GetDataTableForOutPut1 supplies the empty table, and GetData fills its cells by
 * position, so both must agree on column order.
 */
using System;
using System.Linq;
using System.Text;
using System.Collections;
using System.IO;
using System.Data;

namespace VertexDLL
{
    /// <summary>
    /// This class reads Vertex License Status File and retun a dataset containaing readable data
    /// The returned data set table will have columns Feature,NumberOfAvailableLic,UserName,HostName,IPv4,LicHandle.
    /// </summary>
    public class Vertex
    {
        /// <summary>
        /// This function takes the vertex lic status file path as input.reads it completly and return the readable data in dataset format
        /// </summary>

        public DataSet GetData(string FilePath)
        {
            StreamReader StatusFile;
            ArrayList FileContent = new ArrayList();
            DataTable dt = new DataTable();
            DataSet MainDataSet = new DataSet();
            string FeatureName=string.Empty;
            string UserName=string.Empty;
            string HostName=string.Empty;
            string IPv4=string.Empty;
            string NumberofAvailableLic=string.Empty;
            // Maps each feature name to its available-license count as text. It is filled from the
            // first section, then used to recognise feature lines in the usage section and to add
            // rows for features that have no users.
            Hashtable htOutputForAvailableLic = new Hashtable();
            string LicHandle=string.Empty;
            string LicRecord = string.Empty;
            int i = 0;
            string[] TempArry;
            string[] UsageTokens;
            string HostField = string.Empty;
            string CurrentLine = string.Empty;
            try
            {
                // A blank or whitespace-only path skips reading, so an empty table is returned. A
                // null path makes Trim throw, and the outer handlers rethrow that exception.
                if (FilePath.Trim() != string.Empty)
                {
                    // System.Text.Encoding.Default decodes the file, so the characters read depend
                    // on the platform's default encoding.
                    StatusFile = new StreamReader(FilePath,System.Text.Encoding.Default);
                    while (LicRecord != null)
                    {
                        LicRecord = StatusFile.ReadLine();
                        // Empty lines are dropped here, so the section loops below stop only on a
                        // header or a whitespace-only line, which still passes this test.
                        if (LicRecord != null && LicRecord != string.Empty)
                        {
                            FileContent.Add(LicRecord);
                        }
                    }
                    StatusFile.Close();
                }
                // Cells are written below by index 0 to 5, which must match the column order this
                // method creates.
                dt =GetDataTableForOutPut1();
                dt.TableName = "VertexOutPut";
                if (FileContent.Count > 0)
                {
                    for (i = 0; i < FileContent.Count; i++)
                    {
                        try
                        {
                            CurrentLine = FileContent[i].ToString();
                            //to find Total number of available licenses for each feature
                            if (CurrentLine.Trim().Equals("Total number of available licenses:"))
                            {
                                // Steps past the header onto the first count line. If the header
                                // is the last line, the ArrayList indexer throws
                                // ArgumentOutOfRangeException.
                                i++;
                                CurrentLine = FileContent[i].ToString().Trim();
                                // Reading stops at the usage header or a whitespace-only line. If
                                // neither appears before the end, the index runs past the last
                                // item and throws. The usage header is left in CurrentLine, so the
                                // check below handles it in this same pass.
                                while (!(CurrentLine.Trim().Equals(string.Empty) || CurrentLine.Trim().Equals("Current license usage:")))
                                {
                                    TempArry = CurrentLine.Split(' ');
                                    if (TempArry.Length > 0)
                                    {
                                        // The first two space-separated words become feature and
                                        // count, so "featA 5" maps featA to "5". A one-word line
                                        // throws on index 1, and a feature listed twice makes
                                        // Hashtable.Add throw ArgumentException.
                                        htOutputForAvailableLic.Add(TempArry[0], TempArry[1]);
                                    }
                                    i++;
                                    CurrentLine = FileContent[i].ToString().Trim();
                                }
                            }

                            //to find Fetaure and respected client information
                            if (!(CurrentLine.Trim().Equals(string.Empty)) && CurrentLine.Trim().Equals("Current license usage:"))
                            {
                                i++;
                                if (i < FileContent.Count)
                                {
                                    // This loop consumes every remaining line, so the outer loop
                                    // ends once the usage section has been read.
                                    for (; i < FileContent.Count; i++)
                                    {
                                        CurrentLine = FileContent[i].ToString();
                                        CurrentLine = CurrentLine.Trim();
                                        // A line equal to a known feature after colons become
                                        // spaces and the result is trimmed, such as "featA:",
                                        // starts that feature's group. Usage lines before any such
                                        // line get an empty feature and count.
                                        if (!(CurrentLine.Trim().Equals(string.Empty)) && htOutputForAvailableLic.Contains(CurrentLine.Replace(':', ' ').Trim()))
                                        {
                                            FeatureName = CurrentLine.Replace(':', ' ').Trim();
                                            NumberofAvailableLic = htOutputForAvailableLic[FeatureName].ToString();
                                        }
                                        else if (!(CurrentLine.Trim().Equals(string.Empty)))
                                        {
                                            //to remove extra tabs and spaces from readed line 
                                            UserName = string.Empty;
                                            HostName = string.Empty;
                                            IPv4 = string.Empty;
                                            LicHandle = string.Empty;
                                            // Tabs become spaces and double spaces are halved
                                            // until neither remains, so Split yields one token per
                                            // field. The line is already trimmed, so a match at
                                            // index 0 cannot occur.
                                            while (CurrentLine.LastIndexOf("  ") > 0 || CurrentLine.LastIndexOf("\t") > 0)
                                            {
                                                CurrentLine = CurrentLine.Replace("\t", " ");
                                                CurrentLine = CurrentLine.Replace("  ", " ");
                                            }
                                            // Tokens 0 and 1 are not used; token 2 is the user and
                                            // token 3 the host field. A line with fewer than four
                                            // tokens throws IndexOutOfRangeException below.
                                            UsageTokens = CurrentLine.Split(' ');
                                            if (UsageTokens.Length > 0)
                                            {
                                                if (UsageTokens[2].Trim().Equals("<userUnknown>,"))
                                                {
                                                    // The marker "<userUnknown>," is matched only with
                                                    // its trailing comma and becomes a fixed name.
                                                    UserName = "UserUnknown";
                                                }
                                                else if (UsageTokens[2].Trim().Contains('\\'))
                                                {
                                                    // This keeps the text after the first backslash and
                                                    // drops the last character, which is the trailing
                                                    // comma. For "DOMAIN\jdoe," the result is "jdoe".
                                                    UserName = UsageTokens[2].Substring(UsageTokens[2].IndexOf('\\') + 1, UsageTokens[2].Length - (UsageTokens[2].IndexOf('\\') + 1) - 1);
                                                }
                                                else
                                                {
                                                    // A user with no domain, "jdoe,", is kept without its comma.
                                                    UserName = UsageTokens[2].TrimEnd(',');
                                                }

                                                HostField = UsageTokens[3].Trim();
                                                HostName = HostField.Split('(')[0].Split('.')[0];
                                                IPv4 = HostField.Split('(')[1].Split(':')[0];
                                                LicHandle = HostField.Split('(')[1].Split(':')[1].Split(')')[0];

                                            }
                                            // Feature and count come from the most recent feature
                                            // line, so each user row is filed under the feature
                                            // line above it.
                                            DataRow workRow = dt.NewRow();
                                            workRow[0] = FeatureName;
                                            workRow[1] = NumberofAvailableLic;
                                            workRow[2] = UserName;
                                            workRow[3] = HostName;
                                            workRow[4] = IPv4;
                                            workRow[5] = LicHandle;
                                            dt.Rows.Add(workRow);
                                        }
                                    }
                                }
                                else
                                {
                                    // Reached only when the usage header is the last line. Every
                                    // feature then gets a row with empty user fields, and these
                                    // rows satisfy the check below, so no feature is added twice.
                                    foreach (DictionaryEntry de in htOutputForAvailableLic)
                                    {
                                        DataRow workRow = dt.NewRow();
                                        workRow[0] = de.Key;
                                        workRow[1] = de.Value;
                                        workRow[2] = string.Empty;
                                        workRow[3] = string.Empty;
                                        workRow[4] = string.Empty;
                                        workRow[5] = string.Empty;
                                        dt.Rows.Add(workRow);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            throw ex;
                        }
                    }
                }
                // Adds a row with empty client fields for each feature that no row names yet,
                // found by scanning every row per feature. Hashtable enumeration order is not
                // insertion order, so these rows need not follow the file order.
                foreach (DictionaryEntry de in htOutputForAvailableLic)
                {
                    bool bFeaturePresent = false;
                    for (int j = 0; j < dt.Rows.Count; j++)
                    {
                        if (dt.Rows[j][0].ToString() == de.Key.ToString())
                        {
                            bFeaturePresent = true;
                            break;
                        }
                    }
                    if (!bFeaturePresent)
                    {
                        DataRow workRow = dt.NewRow();
                        workRow[0] = de.Key;
                        workRow[1] = de.Value;
                        workRow[2] = string.Empty;
                        workRow[3] = string.Empty;
                        workRow[4] = string.Empty;
                        workRow[5] = string.Empty;
                        dt.Rows.Add(workRow);
                    }
                }

                // dt was assigned from GetDataTableForOutPut1 above, so the table is added here
                // whenever this point is reached.
                if (dt != null)
                {
                    MainDataSet.Tables.Add(dt);
                }
                return MainDataSet;
            }
            catch (ArgumentOutOfRangeException ex)
            {
                // Each handler rethrows the exception it caught, so the caller receives the same
                // exception type that occurred.
                throw ex;
            }
            catch (IOException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Builds the empty result table with six string columns. Their order is the contract
        /// GetData relies on when it writes cells by index.
        /// </summary>
        private DataTable GetDataTableForOutPut1()
        {
            DataTable dtOutput = new DataTable();

            DataColumn ColFeatureName = new DataColumn("Feature");
            ColFeatureName.DataType = System.Type.GetType("System.String");
            dtOutput.Columns.Add(ColFeatureName);

            DataColumn ColNumberOfAvailableLic = new DataColumn("NumberOfAvailableLic");
            ColNumberOfAvailableLic.DataType = System.Type.GetType("System.String");
            dtOutput.Columns.Add(ColNumberOfAvailableLic);

            DataColumn ColUserName = new DataColumn("UserName");
            ColUserName.DataType = System.Type.GetType("System.String");
            dtOutput.Columns.Add(ColUserName);

            DataColumn ColHost = new DataColumn("HostName");
            ColHost.DataType = System.Type.GetType("System.String");
            dtOutput.Columns.Add(ColHost);

            DataColumn ColIPv4 = new DataColumn("IPv4");
            ColIPv4.DataType = System.Type.GetType("System.String");
            dtOutput.Columns.Add(ColIPv4);

            DataColumn ColLicHandle = new DataColumn("LicHandle");
            ColLicHandle.DataType = System.Type.GetType("System.String");
            dtOutput.Columns.Add(ColLicHandle);

            return dtOutput;

        }
    }
}
