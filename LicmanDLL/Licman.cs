/*
 * Turns a whitespace-separated log file into a DataSet of four tables. GetData reads every
 * non-empty line, cleans each with RemoveExtraSpace and splits it into words. A forward pass
 * copies each parsed record into the first table. It also pairs each opening record (request type
 * 1) with the earliest later unclaimed closing record (type 0) for the same host, user, process
 * and module, writing the pair into the third table. On a complete read, backward passes fill the
 * second table with openings still unclosed per module. The fourth table returns the line count
 * and last line, which a caller passes back to read only lines added later.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;


namespace LicmanDLL
{
    /// <summary>
    /// Holds no state between calls: each call to GetData builds its lists, hash tables and tables
    /// afresh, so results depend only on the file and the arguments.
    /// </summary>
    public class Licman
    {
        /// <summary>
        /// FilePath must not be null. A blank path skips reading and returns four tables that have
        /// no columns. With CompleteLog false, LastrowID and LastRowString, taken from a prior
        /// call's fourth table, choose where the forward pass starts. With CompleteLog true they
        /// are ignored and the backward passes also run. Exceptions reach the caller.
        /// </summary>
        public DataSet GetData(string FilePath, bool CompleteLog, long LastrowID, string LastRowString)
        {
            try
            {
                // Every non-empty line of the file, in order. All passes index into this list, and
                // a joined record is built from two adjacent entries.
                ArrayList ObjAryListAllValue = new ArrayList();
                // Row indices of opening records claimed by a closing record during the backward
                // walks. A claimed opening is not reported as still in use.
                Hashtable hTable = new Hashtable();
                // Maps each module word to the clsFeatureInfo of its latest record, filled by the
                // first backward pass.
                Hashtable hTableLicuse = new Hashtable();
                // Row indices of closing records already paired in the forward pass, so each close
                // ends at most one session.
                Hashtable hTableClosed = new Hashtable();
                // These four starting tables have no columns. They are replaced with typed tables
                // only when a path is given, so a blank path returns them as they are.
                DataTable ObjDataTableForOutPut1 = new DataTable();
                //Features In Use
                DataTable ObjDataTableForOutPut2 = new DataTable();
                DataTable ObjDataTableForOutPut3 = new DataTable();
                DataTable ObjDataTableForOutPut4 = new DataTable();
                DataSet ObjDataSet = new DataSet();
                int rowIndex = 0;
                // Stays true unless the saved position shows nothing new. It gates both passes and
                // the fourth table.
                bool HasNewRows = true;
                string CurrentDateTime = string.Empty;
                string RequestType = string.Empty;
                string ProcessNumber = string.Empty;
                string CurrentDateTime1 = string.Empty;
                string RequestType1 = string.Empty;
                string ProcessNumber1 = string.Empty;
                string TempStrValue1 = string.Empty;
                string ModuleNumber = string.Empty;
                string ModuleNumber1 = string.Empty;
                string TempStrValue = string.Empty;
                string StrHostname = string.Empty;
                string StrUserName = string.Empty;
                string StrNoLic = string.Empty;
                string StrUseNoLic = string.Empty;
                string StrHostname1 = string.Empty;
                string StrUserName1 = string.Empty;
                string StrNoLic1 = string.Empty;
                string StrUseNoLic1 = string.Empty;
                // Trim on a null path throws, and that exception is rethrown by the outer catch
                // blocks.
                if (FilePath.Trim() != string.Empty)
                {
                    using (StreamReader StrRead = new StreamReader(FilePath, System.Text.Encoding.Default))
                    {
                        string LineValue = string.Empty;
                        // Empty lines are dropped here, so row indices and the count in the fourth
                        // table count only non-empty lines. A line holding only spaces is kept.
                        while ((LineValue = StrRead.ReadLine()) != null)
                        {
                            if (LineValue != null)
                                if (LineValue != string.Empty)
                                    ObjAryListAllValue.Add(LineValue);
                        }
                        StrRead.Close();
                    }
                    rowIndex = 0;
                    // The first and second tables share one schema, because a row in the second is
                    // a log record copied the same way as in the first.
                    ObjDataTableForOutPut1 = GetDataTableForOutPut1();
                    ObjDataTableForOutPut2 = GetDataTableForOutPut1();
                    ObjDataTableForOutPut3 = GetDataTableForOutPut3();
                    ObjDataTableForOutPut4 = GetDataTableForOutPut4();

                    // Example: a prior call returned LastRowId 100 and its last line. If the file
                    // now has 120 non-empty lines and index 99 is unchanged, the forward pass
                    // reads indices 100 to 119. With exactly 100 lines it returns no rows. If
                    // index 99 differs, all 120 are read.
                    if (CompleteLog == false)
                    {
                        // A saved position at or past the current line count means nothing new has
                        // been appended. All four tables then come back without rows. When the line
                        // before the saved position is not the saved LastRowString, the log was
                        // replaced, so it is read again from its first line.
                        if (LastrowID >= ObjAryListAllValue.Count)
                            HasNewRows = false;
                        else if (LastrowID > 0 && ObjAryListAllValue[Convert.ToInt32(LastrowID) - 1].ToString() == LastRowString)
                            rowIndex = Convert.ToInt32(LastrowID);
                    }
                }
                // A file with no non-empty lines is not parsed, and the fourth table stays empty
                // because it needs a last line.
                if (HasNewRows && ObjAryListAllValue.Count > 0)
                {
                  
                    // rowIndex starts at 0 or at the resume point. Both the loop header and the
                    // join below advance it.
                    for (; rowIndex < ObjAryListAllValue.Count; rowIndex++)
                    {
                        CurrentDateTime = string.Empty;
                        RequestType = string.Empty;
                        StrHostname = string.Empty;
                        StrUserName = string.Empty;
                        ProcessNumber = string.Empty;
                        ModuleNumber = string.Empty;
                        StrNoLic = string.Empty;
                        StrUseNoLic = string.Empty;

                        TempStrValue = ObjAryListAllValue[rowIndex].ToString();
                        // Cleaning first keeps an empty fixed-width column as a word, so word
                        // positions match the layouts below. A line of only spaces cleans to an
                        // empty string and splits to one word, so it is joined with the next line.
                        TempStrValue = RemoveExtraSpace(TempStrValue);
                        // Split uses single spaces only. After cleaning there are no runs of
                        // spaces or tabs, so each field is one word.
                        string[] StrSplit = TempStrValue.Split(' ');

                        // A record with fewer than 9 words is taken to continue on the next stored
                        // line. The two lines are joined and split again, and rowIndex moves past
                        // the line it consumed, so that line is never read as a record of its own.
                        if (StrSplit.Length < 9)
                        {
                            rowIndex++;
                            TempStrValue = TempStrValue + " " + ObjAryListAllValue[rowIndex].ToString();
                            TempStrValue = RemoveExtraSpace(TempStrValue);
                            StrSplit = TempStrValue.Split(' ');
                        }

                        // Any line that cannot be parsed adds nothing to the tables and is skipped
                        // silently. The loop then goes on with the next line. A join past the last
                        // line above is not caught here and leaves GetData.
                        try
                        {
                            // A third character of '/' marks a first word such as 01/02/03, which
                            // is reordered to 03.02.01 and followed by the second word as the
                            // time. This layout skips the third word and needs ten words, so a
                            // nine-word line throws at index 9 and is skipped.
                            if (StrSplit[0].Trim().Substring(2, 1) == "/")
                            {
                                CurrentDateTime = StrSplit[0].Trim().Substring(6, 2) + "." + StrSplit[0].Trim().Substring(3, 2) + "." + StrSplit[0].Trim().Substring(0, 2) + " " + StrSplit[1].Trim();
                                StrHostname = StrSplit[3].Trim();
                                RequestType = StrSplit[4].Trim();
                                StrUserName = StrSplit[5].Trim();
                                ProcessNumber = StrSplit[6].Trim();
                                ModuleNumber = StrSplit[7].Trim();
                                StrNoLic = StrSplit[8].Trim();
                                StrUseNoLic = StrSplit[9].Trim();
                            }
                            else
                            {
                                // Otherwise the first two words are kept as they are for the time,
                                // and the seven fields follow from index 2.
                                CurrentDateTime = StrSplit[0].Trim() + " " + StrSplit[1].Trim();
                                StrHostname = StrSplit[2].Trim();
                                RequestType = StrSplit[3].Trim();
                                StrUserName = StrSplit[4].Trim();
                                ProcessNumber = StrSplit[5].Trim();
                                ModuleNumber = StrSplit[6].Trim();
                                StrNoLic = StrSplit[7].Trim();
                                StrUseNoLic = StrSplit[8].Trim();
                            }

                            // Every parsed record goes into the first table in file order,
                            // whatever its request type.
                            DataRow NewDataRow = ObjDataTableForOutPut1.NewRow();
                            NewDataRow[0] = CurrentDateTime;
                            NewDataRow[1] = StrHostname;
                            NewDataRow[2] = RequestType;
                            NewDataRow[3] = StrUserName;
                            NewDataRow[4] = ProcessNumber;
                            NewDataRow[5] = ModuleNumber;
                            NewDataRow[6] = StrNoLic;
                            NewDataRow[7] = StrUseNoLic;
                            ObjDataTableForOutPut1.Rows.Add(NewDataRow);

                            // Only a request type of exactly 1 starts a search. The search runs
                            // inside the same try, so a later line that cannot be parsed, or a
                            // join past the last line, ends it there. The opening then gets no
                            // third-table row, although its first-table row was already added.
                            if (RequestType.Trim().Equals("1"))
                                for (int i = rowIndex + 1; i < ObjAryListAllValue.Count; i++)
                                {
                                    CurrentDateTime1 = string.Empty;
                                    RequestType1 = string.Empty;
                                    StrHostname1 = string.Empty;
                                    StrUserName1 = string.Empty;
                                    ProcessNumber1 = string.Empty;
                                    ModuleNumber1 = string.Empty;
                                    TempStrValue1 = string.Empty;
                                    StrNoLic1 = string.Empty;
                                    StrUseNoLic1 = string.Empty;

                                    TempStrValue1 = ObjAryListAllValue[i].ToString();
                                    TempStrValue1 = RemoveExtraSpace(TempStrValue1);
                                    string[] StrSplit1 = TempStrValue1.Split(' ');
                                    // Same join rule as the outer pass, but advancing i here does
                                    // not move rowIndex.
                                    if (StrSplit1.Length < 9)
                                    {
                                        i++;
                                        TempStrValue1 = TempStrValue1 + " " + ObjAryListAllValue[i].ToString();
                                        TempStrValue1 = RemoveExtraSpace(TempStrValue1);
                                        StrSplit1 = TempStrValue1.Split(' ');
                                    }
                                    if (StrSplit1[0].Trim().Substring(2, 1) == "/")
                                    {
                                        CurrentDateTime1 = StrSplit1[0].Trim().Substring(6, 2) + "." + StrSplit1[0].Trim().Substring(3, 2) + "." + StrSplit1[0].Trim().Substring(0, 2) + " " + StrSplit1[1].Trim();
                                        StrHostname1 = StrSplit1[3].Trim();
                                        RequestType1 = StrSplit1[4].Trim();
                                        StrUserName1 = StrSplit1[5].Trim();
                                        ProcessNumber1 = StrSplit1[6].Trim();
                                        ModuleNumber1 = StrSplit1[7].Trim();
                                        StrNoLic1 = StrSplit1[8].Trim();
                                        StrUseNoLic1 = StrSplit1[9].Trim();
                                    }
                                    else
                                    {
                                        CurrentDateTime1 = StrSplit1[0].Trim() + " " + StrSplit1[1].Trim();
                                        StrHostname1 = StrSplit1[2].Trim();
                                        RequestType1 = StrSplit1[3].Trim();
                                        StrUserName1 = StrSplit1[4].Trim();
                                        ProcessNumber1 = StrSplit1[5].Trim();
                                        ModuleNumber1 = StrSplit1[6].Trim();
                                        StrNoLic1 = StrSplit1[7].Trim();
                                        StrUseNoLic1 = StrSplit1[8].Trim();
                                    }

                                    // Only the earliest matching close not yet claimed is used,
                                    // because of the break. Its row index goes into hTableClosed,
                                    // so a later close for the same key is left for a later
                                    // opening line to claim.
                                    if (StrHostname1.Equals(StrHostname) && StrUserName1.Equals(StrUserName) && ProcessNumber1.Equals(ProcessNumber) && ModuleNumber1.Equals(ModuleNumber) && RequestType1.Equals("0") && !hTableClosed.ContainsKey(i))
                                    {
                                        hTableClosed.Add(i, null);
                                        DataRow NewDataRow1 = ObjDataTableForOutPut3.NewRow();
                                        // StartTime comes from the opening record and EndTime from
                                        // the matched close. TotalNoLic is the opening's value.
                                        NewDataRow1[0] = CurrentDateTime;
                                        NewDataRow1[1] = CurrentDateTime1;
                                        NewDataRow1[2] = StrHostname;
                                        NewDataRow1[3] = StrUserName;
                                        NewDataRow1[4] = ProcessNumber;
                                        NewDataRow1[5] = ModuleNumber;
                                        NewDataRow1[6] = StrNoLic;
                                        ObjDataTableForOutPut3.Rows.Add(NewDataRow1);
                                        break;
                                    }
                                }

                        }
                        catch
                        { }
                    }
                    // The backward passes run only on a full read. They always walk from the last
                    // line, whatever position the forward pass began at.
                    if (CompleteLog)
                    {
                        // Walking back from the last line, the first record seen for a module is
                        // its latest one. That record's in-use count becomes the module's limit.
                        for (rowIndex = ObjAryListAllValue.Count - 1; rowIndex >= 0; rowIndex --)
                        {
                            CurrentDateTime = string.Empty;
                            RequestType = string.Empty;
                            StrHostname = string.Empty;
                            StrUserName = string.Empty;
                            ProcessNumber = string.Empty;
                            ModuleNumber = string.Empty;
                            TempStrValue = string.Empty;

                            StrNoLic = string.Empty;
                            StrUseNoLic = string.Empty;

                            TempStrValue = ObjAryListAllValue[rowIndex].ToString();
                            TempStrValue = RemoveExtraSpace(TempStrValue);

                            string[] StrSplit = TempStrValue.Split(' ');
                            // Going backwards, a short line is the tail of a record, so it is
                            // joined after the line before it. A line that cannot be parsed,
                            // including a join before the first line, is skipped as in the
                            // forward pass.
                            try
                            {
                                if (StrSplit.Length < 9)
                                {
                                    // rowIndex moves onto the head line, so the combined record is
                                    // known by the head's index. The later walks use that same
                                    // index for it.
                                    rowIndex--;
                                    TempStrValue = ObjAryListAllValue[rowIndex].ToString() + " " + TempStrValue;
                                    TempStrValue = RemoveExtraSpace(TempStrValue);
                                    StrSplit = TempStrValue.Split(' ');
                                }
                                // Same two layouts as the forward pass. An unparsable record is
                                // skipped by the continue before any module is recorded.
                                if (StrSplit[0].Trim().Substring(2, 1) == "/")
                                {
                                    CurrentDateTime = StrSplit[0].Trim().Substring(6, 2) + "." + StrSplit[0].Trim().Substring(3, 2) + "." + StrSplit[0].Trim().Substring(0, 2) + " " + StrSplit[1].Trim();
                                    StrHostname = StrSplit[3].Trim();
                                    RequestType = StrSplit[4].Trim();
                                    StrUserName = StrSplit[5].Trim();
                                    ProcessNumber = StrSplit[6].Trim();
                                    ModuleNumber = StrSplit[7].Trim();
                                    StrNoLic = StrSplit[8].Trim();
                                    StrUseNoLic = StrSplit[9].Trim();
                                }
                                else
                                {
                                    CurrentDateTime = StrSplit[0].Trim() + " " + StrSplit[1].Trim();
                                    StrHostname = StrSplit[2].Trim();
                                    RequestType = StrSplit[3].Trim();
                                    StrUserName = StrSplit[4].Trim();
                                    ProcessNumber = StrSplit[5].Trim();
                                    ModuleNumber = StrSplit[6].Trim();
                                    StrNoLic = StrSplit[7].Trim();
                                    StrUseNoLic = StrSplit[8].Trim();
                                }
                            }
                            catch
                            { continue; }

                            // Only the latest record per module is kept. Older records of the same
                            // module are ignored here.
                            if (!hTableLicuse.ContainsKey(ModuleNumber))
                            {
                                clsFeatureInfo TempFeatureInfo = new clsFeatureInfo();
                                TempFeatureInfo.RowNumber = rowIndex;
                                // Convert.ToInt32 runs outside the try. A non-numeric in-use word
                                // in a module's latest record therefore throws out of GetData
                                // instead of being skipped.
                                TempFeatureInfo.NoOfLicUsed = Convert.ToInt32(StrUseNoLic);
                                TempFeatureInfo.RowValue = TempStrValue;
                                hTableLicuse.Add(ModuleNumber, TempFeatureInfo);
                            }
                        }
                        // Each module is walked separately, starting from its latest record and
                        // going back toward the first line.
                        foreach (DictionaryEntry de in hTableLicuse)
                        {
                            clsFeatureInfo TempFeatureInfo = (clsFeatureInfo)de.Value;
                            rowIndex = TempFeatureInfo.RowNumber;
                            // Counts the openings reported as still in use for this module.
                            int TempCount = 0;
                            // Example for one module with limit 2: index 0 opens for A, index 1
                            // opens for B, index 2 closes A, index 3 opens for C. Going back,
                            // index 3 is added (count 1), index 2 claims index 0 in hTable, index
                            // 1 is added (count 2) and the walk stops. C and B are reported.
                            for (; rowIndex >= 0; rowIndex--)
                            {
                                CurrentDateTime = string.Empty;
                                RequestType = string.Empty;
                                StrHostname = string.Empty;
                                StrUserName = string.Empty;
                                ProcessNumber = string.Empty;
                                ModuleNumber = string.Empty;
                                TempStrValue = string.Empty;

                                StrNoLic = string.Empty;
                                StrUseNoLic = string.Empty;

                                TempStrValue = ObjAryListAllValue[rowIndex].ToString();
                                TempStrValue = RemoveExtraSpace(TempStrValue);
                                string[] StrSplit = TempStrValue.Split(' ');
                                try
                                {
                                    if (StrSplit.Length < 9)
                                    {
                                        rowIndex--;
                                        TempStrValue = ObjAryListAllValue[rowIndex].ToString() + " " + TempStrValue;
                                        TempStrValue = RemoveExtraSpace(TempStrValue);
                                        StrSplit = TempStrValue.Split(' ');
                                    }

                                    if (StrSplit[0].Trim().Substring(2, 1) == "/")
                                    {
                                        CurrentDateTime = StrSplit[0].Trim().Substring(6, 2) + "." + StrSplit[0].Trim().Substring(3, 2) + "." + StrSplit[0].Trim().Substring(0, 2) + " " + StrSplit[1].Trim();
                                        StrHostname = StrSplit[3].Trim();
                                        RequestType = StrSplit[4].Trim();
                                        StrUserName = StrSplit[5].Trim();
                                        ProcessNumber = StrSplit[6].Trim();
                                        ModuleNumber = StrSplit[7].Trim();
                                        StrNoLic = StrSplit[8].Trim();
                                        StrUseNoLic = StrSplit[9].Trim();
                                    }
                                    else
                                    {
                                        CurrentDateTime = StrSplit[0].Trim() + " " + StrSplit[1].Trim();
                                        StrHostname = StrSplit[2].Trim();
                                        RequestType = StrSplit[3].Trim();
                                        StrUserName = StrSplit[4].Trim();
                                        ProcessNumber = StrSplit[5].Trim();
                                        ModuleNumber = StrSplit[6].Trim();
                                        StrNoLic = StrSplit[7].Trim();

                                        StrUseNoLic = StrSplit[8].Trim();
                                    }
                                }
                                catch
                                { continue; }

                                // Records of other modules are passed over. A line that cannot be
                                // parsed was already skipped by the continue.
                                if (ModuleNumber.Trim().Equals(de.Key.ToString()))
                                {
                                    // An opening already claimed in hTable by a close later in the
                                    // log is not reported.
                                    if (RequestType.Trim().Equals("1") && !hTable.ContainsKey(rowIndex))
                                    {
                                        // Checking before adding stops at once when the limit is
                                        // 0, so that module adds no rows.
                                        if (TempCount.Equals(TempFeatureInfo.NoOfLicUsed))
                                            break;

                                        DataRow NewDataRow = ObjDataTableForOutPut2.NewRow();
                                        NewDataRow[0] = CurrentDateTime;
                                        NewDataRow[1] = StrHostname;
                                        NewDataRow[2] = RequestType;
                                        NewDataRow[3] = StrUserName;
                                        NewDataRow[4] = ProcessNumber;
                                        NewDataRow[5] = ModuleNumber;
                                        NewDataRow[6] = StrNoLic;
                                        NewDataRow[7] = StrUseNoLic;
                                        ObjDataTableForOutPut2.Rows.Add(NewDataRow);

                                        TempCount += 1;

                                        // Checking again after adding ends the walk as soon as the
                                        // limit is reached, without reading further back.
                                        if (TempCount.Equals(TempFeatureInfo.NoOfLicUsed))
                                            break;
                                    }
                                    else
                                        if (RequestType.Trim().Equals("0"))
                                            for (int i = rowIndex - 1; i >= 0; i--)
                                            {
                                                // A close searches back from the line before it for
                                                // the nearest matching unclaimed opening. Claiming
                                                // that opening in hTable keeps the walk from
                                                // reporting it when the walk reaches that row.
                                                CurrentDateTime1 = string.Empty;
                                                RequestType1 = string.Empty;
                                                StrHostname1 = string.Empty;
                                                StrUserName1 = string.Empty;
                                                ProcessNumber1 = string.Empty;
                                                ModuleNumber1 = string.Empty;
                                                TempStrValue1 = string.Empty;
                                                StrNoLic1 = string.Empty;
                                                StrUseNoLic1 = string.Empty;

                                                TempStrValue1 = ObjAryListAllValue[i].ToString();
                                                TempStrValue1 = RemoveExtraSpace(TempStrValue1);
                                                string[] StrSplit1 = TempStrValue1.Split(' ');
                                                try
                                                {
                                                    // Joins as in the other backward passes. A join
                                                    // before index 0 throws, and the continue moves i
                                                    // past it, which ends the search.
                                                    if (StrSplit1.Length < 9)
                                                    {
                                                        i--;
                                                        TempStrValue1 = ObjAryListAllValue[i].ToString() + " " + TempStrValue1;
                                                        TempStrValue1 = RemoveExtraSpace(TempStrValue1);
                                                        StrSplit1 = TempStrValue1.Split(' ');
                                                    }

                                                    if (StrSplit1[0].Trim().Substring(2, 1) == "/")
                                                    {
                                                        CurrentDateTime1 = StrSplit1[0].Trim().Substring(6, 2) + "." + StrSplit1[0].Trim().Substring(3, 2) + "." + StrSplit1[0].Trim().Substring(0, 2) + " " + StrSplit1[1].Trim();
                                                        StrHostname1 = StrSplit1[3].Trim();
                                                        RequestType1 = StrSplit1[4].Trim();
                                                        StrUserName1 = StrSplit1[5].Trim();
                                                        ProcessNumber1 = StrSplit1[6].Trim();
                                                        ModuleNumber1 = StrSplit1[7].Trim();
                                                        StrNoLic1 = StrSplit1[8].Trim();
                                                        StrUseNoLic1 = StrSplit1[9].Trim();
                                                    }
                                                    else
                                                    {
                                                        CurrentDateTime1 = StrSplit1[0].Trim() + " " + StrSplit1[1].Trim();
                                                        StrHostname1 = StrSplit1[2].Trim();
                                                        RequestType1 = StrSplit1[3].Trim();
                                                        StrUserName1 = StrSplit1[4].Trim();
                                                        ProcessNumber1 = StrSplit1[5].Trim();
                                                        ModuleNumber1 = StrSplit1[6].Trim();
                                                        StrNoLic1 = StrSplit1[7].Trim();
                                                        StrUseNoLic1 = StrSplit1[8].Trim();
                                                    }
                                                }
                                                catch
                                                { continue; }

                                                // An opening line already claimed by a later close
                                                // is passed over, so this close claims the nearest
                                                // unclaimed one.
                                                if (StrHostname1.Equals(StrHostname) && StrUserName1.Equals(StrUserName) && ProcessNumber1.Equals(ProcessNumber) && ModuleNumber1.Equals(ModuleNumber) && RequestType1.Equals("1") && !hTable.ContainsKey(i))
                                                {
                                                    try
                                                    {
                                                        // Only the key is looked up later. The stored line
                                                        // text is not read in GetData.
                                                        hTable.Add(i, TempStrValue1);
                                                        break;
                                                    }
                                                    catch
                                                    { break; }
                                                }
                                            }
                                }

                            }
                        }
                    }
                    // Table 4 is the resume point for the next call. LastRowId is the number of
                    // stored non-empty lines, so passing it back as LastrowID starts at the first
                    // line added since, and LastRowString, the last line, passed back with it shows
                    // whether the log was replaced. Changed records whether this call read the
                    // complete log.
                    DataRow NewDataRow4 = ObjDataTableForOutPut4.NewRow();
                    NewDataRow4[0] = CompleteLog;
                    NewDataRow4[1] = Convert.ToInt64(ObjAryListAllValue.Count);
                    // The last entry is the raw last line, not the cleaned one, so the next call
                    // compares it with the list entry exactly as read.
                    NewDataRow4[2] = ObjAryListAllValue[ObjAryListAllValue.Count - 1].ToString();
                    ObjDataTableForOutPut4.Rows.Add(NewDataRow4);
                }

                // Tables are added in the order first to fourth. DataSet positions 0 to 3 are all
                // records, open at the end, paired sessions and the resume point.
                if (ObjDataTableForOutPut1 != null)
                    ObjDataSet.Tables.Add(ObjDataTableForOutPut1);
                if (ObjDataTableForOutPut2 != null)
                    ObjDataSet.Tables.Add(ObjDataTableForOutPut2);
                if (ObjDataTableForOutPut3 != null)
                    ObjDataSet.Tables.Add(ObjDataTableForOutPut3);
                if (ObjDataTableForOutPut4 != null)
                    ObjDataSet.Tables.Add(ObjDataTableForOutPut4);

                return ObjDataSet;
            }
            catch (ArgumentOutOfRangeException ex)
            {
                // Each catch block rethrows the exception it caught, so callers see the original
                // exception type.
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
        /// Builds the eight-column schema shared by the first and second tables. Every column is a
        /// string, so counts such as NumberOfLicUsed stay as text. Column order matches the indices
        /// GetData writes.
        /// </summary>
        private DataTable GetDataTableForOutPut1()
        {
            DataTable ObjDataTable = new DataTable();
            DataColumn ObjDataColumn = new DataColumn("CurrentDateTime");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("HostName");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("RequestType");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("UserName");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("ProcessNumber");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("ModuleNumber");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("TotalNoLic");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("NumberOfLicUsed");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);

            return ObjDataTable;
        }

        /// <summary>
        /// Builds the seven-column session schema. StartTime and EndTime hold the date and time
        /// strings of the opening and closing records.
        /// </summary>
        private DataTable GetDataTableForOutPut3()
        {
            DataTable ObjDataTable = new DataTable();
            DataColumn ObjDataColumn = new DataColumn("StartTime");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("EndTime");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("HostName");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("UserName");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("ProcessNumber");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("ModuleNumber");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("TotalNoLic");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);

            return ObjDataTable;
        }

        /// <summary>
        /// Builds the resume table, which gets at most one row: Changed is Boolean, LastRowId is
        /// Int64 to match the LastrowID parameter, and LastRowString is text.
        /// </summary>
        private DataTable GetDataTableForOutPut4()
        {
            DataTable ObjDataTable = new DataTable();
            DataColumn ObjDataColumn = new DataColumn("Changed");
            ObjDataColumn.DataType = System.Type.GetType("System.Boolean");
            ObjDataTable.Columns.Add(ObjDataColumn);

            ObjDataColumn = new DataColumn("LastRowId");
            ObjDataColumn.DataType = System.Type.GetType("System.Int64");
            ObjDataTable.Columns.Add(ObjDataColumn);
            ObjDataColumn = new DataColumn("LastRowString");
            ObjDataColumn.DataType = System.Type.GetType("System.String");
            ObjDataTable.Columns.Add(ObjDataColumn);
            return ObjDataTable;
        }

        /// <summary>
        /// Normalizes one log line so that Split(' ') gives one word per field. It marks an empty
        /// fixed column, turns characters with codes 1 and 2 and tabs into spaces, trims, and
        /// collapses runs of spaces. Any exception returns the input unchanged.
        /// </summary>
        private string RemoveExtraSpace(string Value)
        {
            try
            {
                // Offsets 17 to 32 are checked on the raw line, before tabs and control characters
                // are replaced and before trimming, so leading spaces count toward them.
                string StrData = Value;
                // If the 16 characters from offset 17 are all blank, that column is empty. The
                // character at offset 18 is replaced with the word EMPTY so the column still
                // counts as a word after the spaces are collapsed. Without this, every later field
                // would shift one index to the left. A line shorter than that has no such column.
                if (StrData.Length >= 33 && StrData.Substring(17, 16).Trim(' ') == "")
                    StrData = StrData.Substring(0, 18) + "EMPTY" + StrData.Substring(19);

                // Characters with codes 1 and 2 become spaces, which the loop below then collapses
                // like any other space.
                StrData = StrData.Replace(Convert.ToChar(1), ' ').Replace(Convert.ToChar(2), ' ').Trim(' ');
                // Each pass shortens every run of spaces without removing it, so the loop repeats:
                // a run of four spaces becomes two, then one. Each pass that finds a match removes
                // tabs or shortens the string, so the loop ends.
                while (((0 < StrData.LastIndexOf("  ")) || (0 < StrData.LastIndexOf("\t"))))
                {
                    StrData = StrData.Replace("\t", " ");
                    StrData = StrData.Replace("  ", " ");
                }
                return StrData;
            }
            catch
            {
                return Value;
            }
        }
    }
    /// <summary>
    /// Carries one module's latest record from the first backward pass to the second. RowNumber is
    /// where the walk back begins, NoOfLicUsed caps how many unclaimed openings are reported, and
    /// RowValue holds the cleaned record text.
    /// </summary>
    public class clsFeatureInfo
    {
        /// <summary>
        /// For a joined record this is the index of the head line.
        /// </summary>
        public Int32 RowNumber { get; set; }
        public Int32 NoOfLicUsed { get; set; }
        public string RowValue { get; set; }
    }
}
