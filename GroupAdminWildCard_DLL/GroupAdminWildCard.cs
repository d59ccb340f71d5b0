/*
 * Links names from item tables to groups according to the wildcard rules stored in tblWildcard,
 * inserting each link that is not already stored into the link table for the rule's ItemType.
 * GroupAdminWildcardProcess drives the pass: per rule it trims the pattern, picks case 1, 2 or 3
 * by whether it holds '?', '*' or both, splits star patterns into alternating literal and "*"
 * tokens, then tests every trimmed item against them. The private helpers compare text position by
 * position with '?' fitting any one character. Instance fields carry the current pattern, case,
 * item and SQL text between steps, and DebugLog appends progress lines to a file when a registry
 * value enables it.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Microsoft.Win32;

namespace GroupAdminWildCard_DLL
{
    /// <summary>
    /// The string and int fields carry the current rule's SQL text, pattern, case number and item
    /// between the steps of GroupAdminWildcardProcess, which sets them again for each rule or item,
    /// so the matching branches read them directly instead of taking them as arguments.
    /// </summary>
    public class GroupAdminWildCard
    {
        // create sql query
        string strQuery = string.Empty;

        /// <summary>
        /// Trimmed pattern of the rule being processed; case 1 first compares items against its
        /// full raw text, and case 2 walks it character by character against the item.
        /// </summary>
        string strWildcard = string.Empty;
        string strWildcardName = string.Empty;
        string strStarPosition = string.Empty;
        /// <summary>
        /// Trimmed name of the item being tested; for HostIPv4 and HostIPv6 rules it is replaced by
        /// the row's HostName after a match, so the host name is what gets checked and inserted.
        /// </summary>
        string strItem = string.Empty;

        int iStarCount;
        int iQuestCount;

        /// <summary>
        /// Case chosen for the current pattern: 1 when it holds both '?' and '*', 3 when it holds
        /// only '*', and 2 when it holds only '?' or neither, in which case the item is compared
        /// with the whole pattern.
        /// </summary>
        int iCase;

        #region Logging

        /// <summary>
        /// Log errors in to a file if logging is enabled in registry
        /// </summary>
        /// <param name="ErrorMessage">Error message from exception</param>
        private void DebugLog(string ErrorMessage)
        {
            // Every step of logging sits inside this try, so a registry, path or file error is
            // swallowed by the empty catch at the end and never reaches GroupAdminWildcardProcess.
            try
            {
                // For checking whether debug log is needed
                bool boolDebugLog = false;
                // Directory for the log file as read from the registry; when it stays null or
                // empty the system temp folder is used instead.
                string TEMP = null;

                // Opens the settings key read-only under HKEY_LOCAL_MACHINE; OpenSubKey returns
                // null when the key is absent, and in that case nothing is written to the log.
                RegistryKey regKeyFlexReportCore = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FENROTOR World\FENROTOR FlexReport Core");

                if (regKeyFlexReportCore != null)
                {
                    try
                    {
                        // A missing DebugLog value reads as "0"; the text is parsed as a whole
                        // number, so "1" or any other nonzero number turns logging on and "0"
                        // leaves it off.
                        string strDebugLog = regKeyFlexReportCore.GetValue("DebugLog", "0").ToString();
                        // A value that is not a number throws here, the inner catch ignores it,
                        // and boolDebugLog keeps its false default, so logging stays off.
                        boolDebugLog = Convert.ToBoolean(Convert.ToInt32(strDebugLog));

                        // A missing temp value reads as an empty string, which later selects the
                        // system temp path.
                        TEMP = regKeyFlexReportCore.GetValue("temp", "").ToString();
                    }
                    catch
                    {
                        // If Reg Key access fails then ignore Debug Log. Anyway this reading is done to generate debug log.
                    }
                }

                regKeyFlexReportCore.Close();

                // Only a nonzero DebugLog registry value reaches the file write; otherwise the
                // message is dropped without touching the disk.
                if (boolDebugLog == true)
                {
                    // Write message to the log file
                    if (string.IsNullOrEmpty(TEMP))
                    {
                        // Path.GetTempPath already ends in a directory separator, so the file name
                        // can be appended to it directly.
                        TEMP = Path.GetTempPath();
                    }
                    else
                    {
                        // Environment variables in the registry value are expanded and the path
                        // made absolute, then trailing backslashes are trimmed and exactly one
                        // added back, so a value of C:\Logs or C:\Logs\ both give C:\Logs\ before
                        // the file name.
                        TEMP = Path.GetFullPath(Environment.ExpandEnvironmentVariables(TEMP)).TrimEnd(new char[] { '\\' }) + @"\";
                    }

                    // The StreamWriter opens in append mode, so messages from every call
                    // accumulate in one file, and the using block closes the file after each line.
                    using (StreamWriter DBLOG = new StreamWriter(TEMP + "FENROTORFlexReportDebug.log", true))
                    {
                        // Each line is the local time in the current culture's default date and
                        // time format, a space, then the message.
                        DBLOG.WriteLine(System.DateTime.Now.ToString() + " " + ErrorMessage);
                    }
                }
            }
            catch
            {
            }
        }
        #endregion

        /// <summary>
        /// Processes the wildcard rules
        /// </summary>
        public void GroupAdminWildcardProcess()
        {
            // Both datasets are declared outside the try so they stay in scope for the whole
            // method; dsReferDB is replaced by a fresh item table for every rule.
            DataSet dsWildcard = null;
            DataSet dsReferDB = null;

            try
            {
                // Progress messages go through DebugLog, so they appear only when logging is
                // enabled in the registry and never affect the pass itself.
                DebugLog("GroupAdminWildcardProcess started");

                // CreateDatabase with no name returns the default database configured for the
                // Enterprise Library data block; every query, lookup and insert below runs through
                // this one object.
                Database dbFlexReportCore = DatabaseFactory.CreateDatabase();
                DebugLog("GroupAdminWildcardProcess db created");

                // Loads every rule at once; each row gives the kind of item to match, the pattern,
                // and the group name that matched items are linked to.
                strQuery = "SELECT ItemType,Wildcard,ItemGroup FROM tblWildcard";
                DbCommand dbCommandWildcard = dbFlexReportCore.GetSqlStringCommand(strQuery);
                // A timeout of zero lets the command run without a time limit; the same setting is
                // applied to every command in this method.
                dbCommandWildcard.CommandTimeout = 0;
                dsWildcard = dbFlexReportCore.ExecuteDataSet(dbCommandWildcard);

                DebugLog("GroupAdminWildcardProcess strQuery executed, count=" + dsWildcard.Tables[0].Rows.Count.ToString());
                // With no rules the loop is skipped and the method only logs its end.
                if (dsWildcard.Tables[0].Rows.Count > 0)
                {
                    // Rules are processed one at a time in the order the query returns them; a
                    // rule with an empty pattern or an unrecognised ItemType is skipped with
                    // continue.
                    foreach (DataRow drWildcard in dsWildcard.Tables[0].Rows)
                    {
                        // Tokens of a star pattern in pattern order: literal runs and single "*"
                        // entries that alternate, because adjacent stars collapse into one. For
                        // example "*AB**CD" gives "*", "AB", "*", "CD" with istar 2.
                        List<string> arrayWord = new List<string>();
                        // Characters gathered since the last '*', flushed into arrayWord when the
                        // next '*' arrives or when the pattern ends.
                        string strLiteral = string.Empty;
                        // Last character the tokenizing loop saw; it is consulted only when the
                        // pattern ends without a pending literal.
                        string LastCharacter = string.Empty;

                        bool IsMatched = false;
                        strWildcardName = string.Empty;

                        // Number of "*" tokens added, so a run of stars counts once; the match
                        // code branches on one star, two stars, or more.
                        int istar = 0;

                        // Only surrounding whitespace is removed; the pattern keeps its case and
                        // inner spaces for the comparisons below.
                        strWildcard = drWildcard["Wildcard"].ToString().Trim();
                        // An empty pattern, including one that was only spaces, skips the rule
                        // before any item table is read.
                        if (strWildcard.Equals(string.Empty))
                        {
                            continue;
                        }

                        // Case 1 tokenizes on '*' exactly as case 3 does; each '?' stays inside
                        // its literal token and is resolved later by the '?' helpers.
                        if (strWildcard.Contains("?") && strWildcard.Contains("*"))
                        {
                            iCase = 1;
                            istar = 0;
                            for (int i = 0; i < strWildcard.Length; i++)
                            {
                                // Each '*' either starts the token list, follows a freshly flushed
                                // literal, or is dropped when it directly follows another star,
                                // which keeps stars and literals alternating.
                                if (strWildcard[i].Equals(Convert.ToChar("*")))
                                {
                                    // arrayWord is still empty only for the first star of the
                                    // pattern, whether or not literal characters came before it.
                                    if (arrayWord.Count > 0)
                                    {
                                        if (!arrayWord[arrayWord.Count - 1].Equals("*"))
                                        {
                                            if (!strLiteral.Equals(string.Empty))
                                            {
                                                arrayWord.Add(strLiteral);
                                                strLiteral = string.Empty;
                                            }
                                            arrayWord.Add(Convert.ToString(strWildcard[i]));
                                            istar = istar + 1;
                                        }
                                        else if (!strLiteral.Equals(string.Empty))
                                        {
                                            // A star after a new literal: the literal is stored
                                            // first and then the star, so the tokens keep pattern
                                            // order.
                                            arrayWord.Add(strLiteral);
                                            strLiteral = string.Empty;
                                            arrayWord.Add(Convert.ToString(strWildcard[i]));
                                            istar = istar + 1;
                                        }
                                    }
                                    else
                                    {
                                        // To Add the Star character if it is first character
                                        if (!strLiteral.Equals(string.Empty))
                                        {
                                            // Literal characters before the first star become the
                                            // prefix token arrayWord[0]; "AB*C" starts its list
                                            // with "AB", "*".
                                            arrayWord.Add(strLiteral);
                                            strLiteral = string.Empty;
                                        }
                                        // A leading '*' is stored as the first token, so
                                        // arrayWord[0] == "*" later marks a pattern with no fixed
                                        // prefix.
                                        arrayWord.Add(Convert.ToString(strWildcard[i]));
                                        istar = istar + 1;
                                    }
                                }
                                else
                                {
                                    // Any other character, '?' included, extends the current
                                    // literal.
                                    strLiteral = strLiteral + strWildcard[i];
                                }
                                LastCharacter = Convert.ToString(strWildcard[i]);
                            }
                            // A trailing literal becomes the last token; when the pattern ends in
                            // '*' the literal is empty and the final token stays "*", which later
                            // marks a pattern with no fixed suffix.
                            if (!strLiteral.Trim().Equals(string.Empty))
                            {
                                // For "AB*C?" this stores "C?" as the suffix token, giving "AB",
                                // "*", "C?" with istar 1.
                                arrayWord.Add(strLiteral);
                            }
                            else
                            {
                                // With the pattern already trimmed, an empty literal here means
                                // the pattern ended in '*', whose token is already last in
                                // arrayWord.
                                if (!LastCharacter.Trim().Equals(string.Empty))
                                {
                                    if (!arrayWord[arrayWord.Count - 1].Equals("*"))
                                    {
                                        arrayWord.Add(LastCharacter);
                                    }
                                }
                            }
                        }
                        else if (strWildcard.Contains("?"))
                        {
                            // '?' without '*': case 2 compares the item with the whole pattern,
                            // one character per position, without building tokens.
                            iCase = 2;
                        }
                        else if (strWildcard.Contains("*"))
                        {
                            // Case 3 builds the same token list as case 1; with no '?' present
                            // every literal is compared as plain text, ignoring case.
                            iCase = 3;
                            istar = 0;
                            for (int i = 0; i < strWildcard.Length; i++)
                            {
                                if (strWildcard[i].Equals(Convert.ToChar("*")))
                                {
                                    if (arrayWord.Count > 0)
                                    {
                                        if (!arrayWord[arrayWord.Count - 1].Equals("*"))
                                        {
                                            if (!strLiteral.Equals(string.Empty))
                                            {
                                                arrayWord.Add(strLiteral);
                                                strLiteral = string.Empty;
                                            }
                                            arrayWord.Add(Convert.ToString(strWildcard[i]));
                                            istar = istar + 1;
                                        }
                                        else if (!strLiteral.Equals(string.Empty))
                                        {
                                            arrayWord.Add(strLiteral);
                                            strLiteral = string.Empty;
                                            arrayWord.Add(Convert.ToString(strWildcard[i]));
                                            istar = istar + 1;
                                        }
                                    }
                                    else
                                    {
                                        // To Add the Star character if it is first character
                                        if (!strLiteral.Equals(string.Empty))
                                        {
                                            arrayWord.Add(strLiteral);
                                            strLiteral = string.Empty;
                                        }
                                        arrayWord.Add(Convert.ToString(strWildcard[i]));
                                        istar = istar + 1;
                                    }
                                }
                                else
                                {
                                    strLiteral = strLiteral + strWildcard[i];
                                }
                                LastCharacter = Convert.ToString(strWildcard[i]);
                            }
                            if (!strLiteral.Trim().Equals(string.Empty))
                            {
                                arrayWord.Add(strLiteral);
                            }
                            else
                            {
                                if (!LastCharacter.Trim().Equals(string.Empty))
                                {
                                    if (!arrayWord[arrayWord.Count - 1].Equals("*"))
                                    {
                                        arrayWord.Add(LastCharacter);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Neither '?' nor '*': case 2 then requires the item to equal the
                            // pattern exactly, with the same length and the same character, case
                            // included, at each position.
                            iCase = 2;
                        }


                        // ItemType picks the table of candidate names; each query aliases its name
                        // column to ItemName so the matching loop reads one column for every type.
                        if (drWildcard["ItemType"].ToString() == "Feature")
                        {
                            strQuery = "SELECT AppName AS ItemName FROM tblAppName";
                        }
                        else if (drWildcard["ItemType"].ToString() == "Server")
                        {
                            strQuery = "SELECT ServerName AS ItemName FROM tblServerNames";
                        }
                        else if (drWildcard["ItemType"].ToString() == "User")
                        {
                            strQuery = "SELECT UserName AS ItemName FROM tblUserDetails";
                        }
                        else if(drWildcard["ItemType"].ToString() == "Host" || drWildcard["ItemType"].ToString() == "HostIPv4" || drWildcard["ItemType"].ToString() == "HostIPv6")
                        {
                            // Host rules match on HostName, while HostIPv4 and HostIPv6 rules
                            // match on the column of that same name; the column text only ever
                            // comes from these three fixed values.
                            string strTableColumn = drWildcard["ItemType"].ToString().Trim() == "Host" ? "HostName" : drWildcard["ItemType"].ToString().Trim();
                            if(drWildcard["ItemType"].ToString() == "HostIPv4" || drWildcard["ItemType"].ToString() == "HostIPv6")
                            {
                                // IP rules also fetch HostName, because a matched address is
                                // linked to its host group by host name.
                                strQuery = "SELECT " + strTableColumn +" AS ItemName,HostName FROM tblHostDetails";
                            }
                            else
                            {
                                strQuery = "SELECT " + strTableColumn + " AS ItemName FROM tblHostDetails";
                            }
                        }
                        else
                        {
                            // A rule of any other type has no table to match, so it is skipped.
                            continue;
                        }
                        // The item table is queried anew for each rule, so a table is read once
                        // per rule that targets it.
                        DbCommand dbCommandReferTable = dbFlexReportCore.GetSqlStringCommand(strQuery);
                        dbCommandReferTable.CommandTimeout = 0;
                        // dsReferDB holds the whole item table in memory while this rule's items
                        // are tested.
                        dsReferDB = dbFlexReportCore.ExecuteDataSet(dbCommandReferTable);

                        // Each row is tested on its own; IsMatched is reset per item so a previous
                        // item's result never carries over.
                        foreach (DataRow drReferDB in dsReferDB.Tables[0].Rows)
                        {
                            IsMatched = false;
                            // Names are trimmed before matching, so spaces around a stored name do
                            // not affect any case.
                            strItem = drReferDB["ItemName"].ToString().Trim();

                            // For Case  *ABC*   ,   A_BC* ,   A_BC?    *ABC??
                            if (iCase == 1)
                            {
                                // An empty name is never matched in case 1.
                                if (strItem != string.Empty)
                                {
                                    // An item whose text starts with the raw pattern, '?' and '*'
                                    // included and ignoring case, stays unmatched; every other
                                    // item goes on to the token tests.
                                    if (strItem.IndexOf(strWildcard, 0, StringComparison.CurrentCultureIgnoreCase) != 0)
                                    {
                                        if (arrayWord.Count > 0)
                                        {
                                            if (strItem.Length >= 0)
                                            {
                                                // One star: the pattern is "*Y", "X*" or "X*Y", so
                                                // arrayWord holds two or three tokens.
                                                if (istar == 1)
                                                {
                                                    // Form "*Y": only the last len(Y) characters are
                                                    // compared; with '?' in Y they go through
                                                    // StringCheckMethod, which compares case exactly,
                                                    // otherwise the comparison ignores case.
                                                    if (arrayWord[0].Equals("*"))
                                                    {
                                                        if (arrayWord[arrayWord.Count - 1].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            // The length guard keeps Substring's start at zero
                                                            // or more; an item shorter than Y stays unmatched.
                                                            if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                            {
                                                                // For "*A?" and item "XAB" this takes the last two
                                                                // characters, "AB", and StringCheckMethod accepts
                                                                // them since 'A' equals 'A' and '?' fits 'B'.
                                                                strTempWord = strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length);
                                                                IsMatched = StringCheckMethod(strTempWord, arrayWord[arrayWord.Count - 1]);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                            {
                                                                if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else if (arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "X*": the first len(X) characters must fit X,
                                                        // so "A?*" accepts "ABCD" through its first two
                                                        // characters "AB".
                                                        if (arrayWord[0].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                strTempWord = strItem.Substring(0, arrayWord[0].Length);
                                                                IsMatched = StringCheckMethod(strTempWord, arrayWord[0]);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Form "X*Y": the prefix is tested first here, and
                                                        // the suffix only afterwards when the prefix fit.
                                                        if (arrayWord[0].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                strTempWord = strItem.Substring(0, arrayWord[0].Length);
                                                                IsMatched = StringCheckMethod(strTempWord, arrayWord[0]);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                        // The suffix is only tested after the prefix has
                                                        // matched, on an item long enough for both. The flag
                                                        // is cleared first so that the result reflects both ends.
                                                        if (IsMatched == true)
                                                        {
                                                            IsMatched = false;
                                                            if (arrayWord[arrayWord.Count - 1].Contains(Convert.ToChar("?")))
                                                            {
                                                                string strTempWord = string.Empty;
                                                                // The combined length stops prefix and suffix from
                                                                // sharing characters: for "A?*?C" an item needs at
                                                                // least four characters, so "ABC" fails even though
                                                                // "AB" fits the prefix.
                                                                if (strItem.Length >= arrayWord[0].Length + arrayWord[arrayWord.Count - 1].Length)
                                                                {
                                                                    strTempWord = strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length);
                                                                    IsMatched = StringCheckMethod(strTempWord, arrayWord[arrayWord.Count - 1]);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (strItem.Length >= arrayWord[0].Length + arrayWord[arrayWord.Count - 1].Length)
                                                                {
                                                                    if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                                    {
                                                                        IsMatched = true;
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                                else if (istar == 2 && (arrayWord[0].Equals("*") || arrayWord[arrayWord.Count - 1].Equals("*")))
                                                {
                                                    // Two stars with at least one at an end: "*X*",
                                                    // "*X*Y" or "X*Y*". A pattern like "X*Y*Z" has two
                                                    // stars but neither at an end and goes to the
                                                    // general branch below.
                                                    if (arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "*X*": X may appear anywhere; a token with
                                                        // '?' is searched by ContainStringCheckMethod
                                                        // starting at position 0.
                                                        if (arrayWord[1].Contains(Convert.ToChar("?")))
                                                        {
                                                            IsMatched = ContainStringCheckMethod(strItem, arrayWord[1],0);
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[1].Length)
                                                            {
                                                                // Without '?', a case-ignoring IndexOf finds X
                                                                // anywhere in the item.
                                                                if (strItem.IndexOf(arrayWord[1], StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else if (arrayWord[0].Equals("*") && !arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "*X*Y": X is searched only in the part of the
                                                        // item before the last len(Y) characters, so X and
                                                        // the suffix cannot overlap; Math.Max keeps that
                                                        // length at zero for items shorter than Y.
                                                        if (arrayWord[1].Contains(Convert.ToChar("?")))
                                                        {
                                                            IsMatched = ContainStringCheckMethod(strItem.Substring(0, Math.Max(0, strItem.Length - arrayWord[arrayWord.Count - 1].Length)), arrayWord[1], 0);
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[1].Length)
                                                            {
                                                                // IndexOf with a count searches only the first (item
                                                                // length - len(Y)) characters: for "*AB*C?" and item
                                                                // "ABCD" the count is 2, "AB" is found at 0, and the
                                                                // suffix "CD" then fits "C?".
                                                                if (strItem.IndexOf(arrayWord[1], 0, Math.Max(0, strItem.Length - arrayWord[arrayWord.Count - 1].Length), StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                        // X was found, so the suffix is now tested on its
                                                        // own; IsMatched is cleared first so it reports only
                                                        // the suffix result.
                                                        if (IsMatched == true)
                                                        {
                                                            IsMatched = false;
                                                            if (arrayWord[arrayWord.Count - 1].Contains(Convert.ToChar("?")))
                                                            {
                                                                string strTempWord = string.Empty;
                                                                if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                                {
                                                                    strTempWord = strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length);
                                                                    IsMatched = StringCheckMethod(strTempWord, arrayWord[arrayWord.Count - 1]);
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                                {
                                                                    if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                                    {
                                                                        IsMatched = true;
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else if (!arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "X*Y*": X must fit the start of the item
                                                        // before Y is looked for.
                                                        if (arrayWord[0].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                strTempWord = strItem.Substring(0, arrayWord[0].Length);
                                                                IsMatched = StringCheckMethod(strTempWord, arrayWord[0]);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                        if (IsMatched == true)
                                                        {
                                                            IsMatched = false;
                                                            // Y is searched from just after the prefix, so for
                                                            // "A?*B*" the item "AXB" matches but "ABC" does not,
                                                            // its only 'B' lying inside the prefix.
                                                            if (arrayWord[2].Contains(Convert.ToChar("?")))
                                                            {
                                                                // ContainStringCheckMethod starts its search at the
                                                                // prefix length, as the IndexOf in the other branch
                                                                // does.
                                                                IsMatched = ContainStringCheckMethod(strItem, arrayWord[2], arrayWord[0].Length);
                                                            }
                                                            else
                                                            {
                                                                if (strItem.Length >= arrayWord[2].Length)
                                                                {
                                                                    if (strItem.IndexOf(arrayWord[2], arrayWord[0].Length, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                                    {
                                                                        IsMatched = true;
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }

                                                }
                                                else if (istar >= 2)
                                                {
                                                    // For three or more stars, or "X*Y*Z", index is the first token
                                                    // that the loop below checks with a contains test.
                                                    // It stays -1 when a required prefix or suffix
                                                    // fails, so the item is rejected.
                                                    int index = -1;
                                                    // Both ends are stars, so nothing is anchored and
                                                    // the loop starts at the first literal,
                                                    // arrayWord[1].
                                                    if (arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        index = 1;
                                                    }
                                                    else if (!arrayWord[0].Equals("*") && !arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "X*...*Y": the prefix test sets IsMatched,
                                                        // which the suffix test below depends on.
                                                        if (arrayWord[0].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                strTempWord = strItem.Substring(0, arrayWord[0].Length);
                                                                IsMatched = StringCheckMethod(strTempWord, arrayWord[0]);
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                        // Form "X*...*Y": after the prefix matches, the
                                                        // suffix is checked too. Only then does index become
                                                        // 2, the first inner literal. The suffix token is
                                                        // checked again by the loop, after the inner tokens.
                                                        if (IsMatched == true)
                                                        {
                                                            // Cleared again so that only a passing suffix sets
                                                            // index to 2.
                                                            index = -1;
                                                            if (arrayWord[arrayWord.Count - 1].Contains(Convert.ToChar("?")))
                                                            {
                                                                string strTempWord = string.Empty;
                                                                if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                                {
                                                                    strTempWord = strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length);
                                                                    if (StringCheckMethod(strTempWord, arrayWord[arrayWord.Count - 1]))
                                                                    {
                                                                        index = 2;
                                                                    }
                                                                }
                                                            }
                                                            else
                                                            {
                                                                if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                                {
                                                                    if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                                    {
                                                                        index = 2;
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else if (arrayWord[0].Equals("*") && !arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "*...*Y": the suffix must fit the end of the
                                                        // item before the loop runs from arrayWord[1]; the
                                                        // suffix is also one of the tokens the loop
                                                        // searches.
                                                        if (arrayWord[arrayWord.Count - 1].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                            {
                                                                strTempWord = strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length);
                                                                if (StringCheckMethod(strTempWord, arrayWord[arrayWord.Count - 1]))
                                                                {
                                                                    index = 1;
                                                                }
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                            {
                                                                if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    index = 1;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else if (!arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                    {
                                                        // Form "X*...*": the prefix must fit the start;
                                                        // index 0 makes the loop search X again, which it
                                                        // finds at position 0 since the prefix already fit.
                                                        if (arrayWord[0].Contains(Convert.ToChar("?")))
                                                        {
                                                            string strTempWord = string.Empty;
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                strTempWord = strItem.Substring(0, arrayWord[0].Length);
                                                                if (StringCheckMethod(strTempWord, arrayWord[0]))
                                                                {
                                                                    index = 0;
                                                                }
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (strItem.Length >= arrayWord[0].Length)
                                                            {
                                                                if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    index = 0;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    if (index >= 0)
                                                    {
                                                        // Each token is searched from where the one before it
                                                        // ended (after the prefix in "X*...*Y"), so the tokens
                                                        // keep their order and do not overlap. For example,
                                                        // "*B*A*C*" accepts "BAC" but not "ABC".
                                                        int iFrom = index == 2 ? arrayWord[0].Length : 0;
                                                        // Stepping by two skips the "*" tokens, since
                                                        // literals and stars alternate; for "*AB*C?D*" with
                                                        // index 1 the loop visits "AB" and then "C?D".
                                                        for (; index < arrayWord.Count; index = index + 2)
                                                        {
                                                            // A token with '?' is tried at each place from iFrom
                                                            // on; the first place it fits is where it is found.
                                                            int iFound = -1;
                                                            if (arrayWord[index].Contains(Convert.ToChar("?")))
                                                            {
                                                                // A '?' token is tried at every start from iFrom
                                                                // whose remaining text is long enough, and the
                                                                // search stops at the first fit.
                                                                for (int iAt = iFrom; iFound < 0 && iAt + arrayWord[index].Length <= strItem.Length; iAt++)
                                                                {
                                                                    // InternalStringCheckMethod compares only the
                                                                    // token's length from iAt, so the characters after
                                                                    // it are free; its comparisons are case-exact.
                                                                    if (InternalStringCheckMethod(strItem.Substring(iAt), arrayWord[index]))
                                                                    {
                                                                        iFound = iAt;
                                                                    }
                                                                }
                                                            }
                                                            else
                                                            {
                                                                // A plain token uses a case-ignoring IndexOf from
                                                                // iFrom; -1 means it is absent from the rest of the
                                                                // item.
                                                                iFound = strItem.IndexOf(arrayWord[index], iFrom, StringComparison.CurrentCultureIgnoreCase);
                                                            }
                                                            if (iFound >= 0)
                                                            {
                                                                IsMatched = true;
                                                                // For "*AB*C?D*" and item "XABYCZD", "AB" is found
                                                                // at 1 so iFrom becomes 3; "C?D" fails at 3 but fits
                                                                // at 4, and iFrom becomes 7.
                                                                iFrom = iFound + arrayWord[index].Length;
                                                            }
                                                            else
                                                            {
                                                                IsMatched = false;
                                                                break;
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // A failed prefix or suffix leaves index at -1;
                                                        // IsMatched may still be true from the prefix test,
                                                        // so it is cleared here.
                                                        IsMatched = false;
                                                    }
                                                }
                                            }
                                        }                                  
                                    }
                                }
                            }
                            // For Case  ABC  or  ABC__
                            else if (iCase == 2)
                            {
                                // Case 2 compares the item with the whole pattern; an empty item
                                // is never matched.
                                if (!strItem.Equals(string.Empty))
                                {
                                    if (strItem.Length >= 0)
                                    {
                                        // Lengths must be equal, so "A?C" accepts "ABC" but not
                                        // "ABCD"; fixed characters compare case-exactly, so "abc"
                                        // fails too.
                                        if (strItem.Length.Equals(strWildcard.Length))
                                        {
                                            // Each position must hold the pattern's character or
                                            // sit under a '?'; the first other position sets
                                            // IsMatched false and stops the loop.
                                            for (int ic = 0; ic < strItem.Length; ic++)
                                            {
                                                if (!strWildcard[ic].Equals(Convert.ToChar("?")))
                                                {
                                                    if (strItem[ic].Equals(strWildcard[ic]))
                                                    {
                                                        IsMatched = true;
                                                        continue;
                                                    }
                                                }

                                                // Reached for a '?' or for a fixed character that
                                                // differed; only the latter ends the loop.
                                                if (strWildcard[ic].Equals(Convert.ToChar("?")))
                                                {
                                                    IsMatched = true;
                                                }
                                                else if (!strWildcard[ic].Equals(Convert.ToChar("?")))
                                                {
                                                    IsMatched = false;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            // For Case 1 :   *AB*CD*   2: A*BC*DF*   3: A*BC*DE***   4:  B*CD*
                            else if (iCase == 3)
                            {
                                // Case 3 mirrors case 1 without '?': every literal is compared
                                // with case ignored, so "AB*" accepts "abc", and there is no test
                                // against the raw pattern text.
                                if (strItem != string.Empty)
                                {
                                    // A case 3 pattern always contains a star, so arrayWord holds
                                    // at least the "*" token here.
                                    if (arrayWord.Count > 0)
                                    {
                                        if (strItem.Length >= 0)
                                        {
                                            // For '*'-only patterns, istar == 1 is prefix-only,
                                            // suffix-only or prefix*suffix. For example, "AB*CD"
                                            // needs "AB" at the start and "CD" at the end, so
                                            // "ABCD" matches. Prefix and suffix may not share
                                            // characters: "ABC" does not match "AB*BC".
                                            if (istar == 1)
                                            {
                                                // Form "*Y": a case-ignoring test on the last len(Y)
                                                // characters.
                                                if (arrayWord[0].Equals("*"))
                                                {
                                                    if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                    {
                                                        if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            IsMatched = true;
                                                        }
                                                    }
                                                }
                                                else if (arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    if (strItem.Length >= arrayWord[0].Length)
                                                    {
                                                        if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            IsMatched = true;
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (strItem.Length >= arrayWord[0].Length)
                                                    {
                                                        if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0], StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            if (strItem.Length >= arrayWord[0].Length + arrayWord[arrayWord.Count - 1].Length)
                                                            {
                                                                if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                                {
                                                                    IsMatched = true;
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            else if (istar == 2 && (arrayWord[0].Equals("*") || arrayWord[arrayWord.Count - 1].Equals("*")))
                                            {
                                                // Two stars with a star at one or both ends; a
                                                // pattern with no star at either end is handled by
                                                // the general branch.
                                                if (arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    // Form "*X*": X may sit anywhere in the item,
                                                    // ignoring case.
                                                    if (strItem.Length >= arrayWord[1].Length)
                                                    {
                                                        if (strItem.IndexOf(arrayWord[1], StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                        {
                                                            IsMatched = true;
                                                        }
                                                    }
                                                }
                                                else if (arrayWord[0].Equals("*") && !arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    // Form "*X*Y": X must appear before the suffix Y. The
                                                    // length guard keeps the Substring start and the search
                                                    // length at zero or more.
                                                    if (strItem.Length >= arrayWord[1].Length && strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                    {
                                                        if (strItem.IndexOf(arrayWord[1], 0, strItem.Length - arrayWord[arrayWord.Count - 1].Length, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                        {
                                                            if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                            {
                                                                IsMatched = true;
                                                            }
                                                        }
                                                    }
                                                }
                                                else if (!arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    // Form "X*Y*": X is a case-ignoring prefix and Y
                                                    // only needs to appear somewhere after it, also ignoring case.
                                                    if (strItem.Length >= arrayWord[0].Length && strItem.Length >= arrayWord[2].Length)
                                                    {
                                                        if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0],StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            if (strItem.IndexOf(arrayWord[2], arrayWord[0].Length, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                                            {
                                                                IsMatched = true;
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                            else if (istar >= 2)
                                            {
                                                // Same start index scheme as case 1: 1 after a
                                                // leading star, 2 after a checked prefix and suffix,
                                                // 0 when only the prefix is fixed, and -1 when an
                                                // anchored end fails.
                                                int index = -1;
                                                if (arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    index = 1;
                                                }
                                                else if (!arrayWord[0].Equals("*") && !arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    // Form "X*...*Y": both ends are checked before the
                                                    // loop; for "AB*CD*EF" and item "ABxCDyEF" both fit,
                                                    // index becomes 2, and the loop finds "CD" at 3 and
                                                    // then "EF" at 6.
                                                    if (strItem.Length >= arrayWord[0].Length && strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                    {
                                                        if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0],StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1], StringComparison.CurrentCultureIgnoreCase))
                                                            {
                                                                index = 2;
                                                            }
                                                        }
                                                    }
                                                }
                                                else if (arrayWord[0].Equals("*") && !arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    // Form "*...*Y": the suffix fits, so the loop starts
                                                    // at arrayWord[1] and meets Y again as its last
                                                    // token.
                                                    if (strItem.Length >= arrayWord[arrayWord.Count - 1].Length)
                                                    {
                                                        if (strItem.Substring(strItem.Length - arrayWord[arrayWord.Count - 1].Length, arrayWord[arrayWord.Count - 1].Length).Equals(arrayWord[arrayWord.Count - 1],StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            index = 1;
                                                        }
                                                    }
                                                }
                                                else if (!arrayWord[0].Equals("*") && arrayWord[arrayWord.Count - 1].Equals("*"))
                                                {
                                                    // Form "X*...*": the prefix fits, and the loop
                                                    // starts with X itself at index 0.
                                                    if (strItem.Length >= arrayWord[0].Length)
                                                    {
                                                        if (strItem.Substring(0, arrayWord[0].Length).Equals(arrayWord[0],StringComparison.CurrentCultureIgnoreCase))
                                                        {
                                                            index = 0;
                                                        }
                                                    }
                                                }
                                                // Each token is searched from where the one before it
                                                // ended (after the prefix in "X*...*Y"), so the tokens
                                                // keep their order and do not overlap, and a token
                                                // longer than the rest of the item is not found.
                                                if (index >= 0)
                                                {
                                                    int iFrom = index == 2 ? arrayWord[0].Length : 0;
                                                    for (; index < arrayWord.Count; index = index + 2)
                                                    {
                                                        // Case-ignoring search from the end of the previous
                                                        // token; -1 ends the loop with no match.
                                                        int iFound = strItem.IndexOf(arrayWord[index], iFrom, StringComparison.CurrentCultureIgnoreCase);
                                                        if (iFound >= 0)
                                                        {
                                                            IsMatched = true;
                                                            iFrom = iFound + arrayWord[index].Length;
                                                        }
                                                        else
                                                        {
                                                            IsMatched = false;
                                                            break;
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // An anchored end that did not fit leaves index at
                                                    // -1 and the item unmatched.
                                                    IsMatched = false;
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // A matched item is linked to the rule's group only if that pair is
                            // not already stored, so running the pass again adds no duplicates.
                            if (IsMatched == true)
                            {
                                // To check whether reference table value is already present in junction table
                                string strCheck = string.Empty;

                                // Feature and Server rules store the group name directly; both SQL
                                // texts use the @ItemName and @ItemGroup parameters added below.
                                if (drWildcard["ItemType"].ToString() == "Feature")
                                {
                                    strCheck = "SELECT COUNT(AppName) FROM tblAppGroupsJunction WHERE AppName=@ItemName AND AppGroupName=@ItemGroup";
                                    strQuery = "INSERT INTO tblAppGroupsJunction (AppName,AppGroupName) VALUES(@ItemName,@ItemGroup)";
                                }
                                else if (drWildcard["ItemType"].ToString() == "Server")
                                {
                                    strCheck = "SELECT COUNT(ServerName) FROM tblServerGroupsJunction WHERE ServerName=@ItemName AND ServerGroupName=@ItemGroup";
                                    strQuery = "INSERT INTO tblServerGroupsJunction (ServerName,ServerGroupName) VALUES(@ItemName,@ItemGroup)";
                                }
                                else if (drWildcard["ItemType"].ToString() == "User")
                                {
                                    // User rules store a numeric group id instead of the group
                                    // name, so the id is looked up in tblGroups first.
                                    strCheck = "SELECT GroupId FROM tblGroups WHERE GroupName=@ItemGroup";
                                    DbCommand dbCommandGroupId = dbFlexReportCore.GetSqlStringCommand(strCheck);
                                    dbCommandGroupId.CommandTimeout = 0;
                                    // The group name from the rule is passed as a parameter rather
                                    // than joined into the SQL text.
                                    dbFlexReportCore.AddInParameter(dbCommandGroupId, "@ItemGroup", DbType.String, drWildcard["ItemGroup"].ToString());
                                    // ExecuteScalar returns the first column of the first row, or
                                    // null when no group has this name.
                                    object objGroupId = dbFlexReportCore.ExecuteScalar(dbCommandGroupId);
                                    // A null, DBNull or 0 id means no usable group; strCheck is
                                    // then emptied so nothing is inserted for this item.
                                    if (objGroupId != null && !objGroupId.Equals(DBNull.Value) && !objGroupId.Equals(0))
                                    {
                                        // The id is written into the SQL text as a number; the
                                        // (int) unboxing expects the scalar to come back as a
                                        // 32-bit integer.
                                        strCheck = "SELECT COUNT(UserName) FROM tblUserNameGroup WHERE UserName=@ItemName AND GroupId=" + (int)objGroupId;
                                        strQuery = "INSERT INTO tblUserNameGroup (UserName,GroupId) VALUES(@ItemName," + (int)objGroupId + ")";
                                    }
                                    else
                                    {
                                        strCheck = string.Empty;
                                    }
                                }
                                else if(drWildcard["ItemType"].ToString() == "Host" || drWildcard["ItemType"].ToString() == "HostIPv4" || drWildcard["ItemType"].ToString() == "HostIPv6")
                                {
                                    // Host rules look up the group id from tblHostGroups the same
                                    // way user rules do.
                                    strCheck = "SELECT HostGroupId FROM tblHostGroups WHERE HostGroupName=@ItemGroup";
                                    DbCommand dbCommandGroupId = dbFlexReportCore.GetSqlStringCommand(strCheck);
                                    dbCommandGroupId.CommandTimeout = 0;
                                    dbFlexReportCore.AddInParameter(dbCommandGroupId, "@ItemGroup", DbType.String, drWildcard["ItemGroup"].ToString());
                                    object objGroupId = dbFlexReportCore.ExecuteScalar(dbCommandGroupId);

                                    // For IP rules the item was matched on its address, but the
                                    // link is stored under the row's HostName, which replaces
                                    // strItem.
                                    if (drWildcard["ItemType"].ToString() == "HostIPv4" || drWildcard["ItemType"].ToString() == "HostIPv6")
                                    {
                                        strItem = drReferDB["HostName"].ToString().Trim();
                                    }

                                    // An empty host name, for example an address row without a
                                    // name, skips the insert.
                                    if(!string.IsNullOrEmpty(strItem))
                                    {
                                        if (objGroupId != null && !objGroupId.Equals(DBNull.Value) && !objGroupId.Equals(0))
                                        {
                                            strCheck = "SELECT COUNT(HostName) FROM tblUserNameHostGroup WHERE HostName=@ItemName AND HostGroupId=" + (int)objGroupId;
                                            strQuery = "INSERT INTO tblUserNameHostGroup (HostName,HostGroupId) VALUES(@ItemName," + (int)objGroupId + ")";
                                        }
                                        else
                                        {
                                            strCheck = string.Empty;
                                        }
                                    }
                                    else
                                    {
                                        strCheck = string.Empty;
                                    }
                                }

                                // An empty strCheck means "do not insert": the group id was
                                // missing or the host name was empty.
                                if (strCheck != string.Empty)
                                {
                                    DbCommand dbCommandCheck = dbFlexReportCore.GetSqlStringCommand(strCheck);
                                    dbCommandCheck.CommandTimeout = 0;
                                    // strItem is the matched name, or the host name for IP rules.
                                    dbFlexReportCore.AddInParameter(dbCommandCheck, "@ItemName", DbType.String, strItem);
                                    dbFlexReportCore.AddInParameter(dbCommandCheck, "@ItemGroup", DbType.String, drWildcard["ItemGroup"].ToString());
                                    // COUNT returns 0 when the pair is not stored yet.
                                    object objExists = dbFlexReportCore.ExecuteScalar(dbCommandCheck);
                                    // Inserts only when the count is 0 or DBNull; a count of one
                                    // or more leaves the table unchanged.
                                    if (objExists.Equals(DBNull.Value) || objExists.Equals(0))
                                    {
                                        DbCommand dbCommandInsert = dbFlexReportCore.GetSqlStringCommand(strQuery);
                                        dbCommandInsert.CommandTimeout = 0;
                                        dbFlexReportCore.AddInParameter(dbCommandInsert, "@ItemName", DbType.String, strItem);
                                        dbFlexReportCore.AddInParameter(dbCommandInsert, "@ItemGroup", DbType.String, drWildcard["ItemGroup"].ToString());
                                        dbFlexReportCore.ExecuteNonQuery(dbCommandInsert);
                                    }
                                    else
                                    {
                                        // strQuery is cleared when the pair already exists; the
                                        // next matched item sets it again before any insert uses
                                        // it.
                                        strQuery = string.Empty;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (System.ArgumentOutOfRangeException ex)
            {
                // Each catch rethrows, so any failure ends the whole pass and reaches the caller,
                // and the ended message below is not logged.
                throw ex;
            }
            catch (System.SystemException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Logged only after every rule and item has been processed without an exception.
            DebugLog("GroupAdminWildcardProcess ended");
        }

        /// <summary>
        /// Only Wildcard '?' Check
        /// </summary>
        /// <param name="strWordTemp"></param>
        /// <param name="strArrayWord"></param>
        /// <returns></returns>
        private bool StringCheckMethod(string strWordTemp, string strArrayWord)
        {
            // Isflag starts false, so an empty strWordTemp returns false; callers cut strWordTemp
            // to the pattern's length before calling.
            bool Isflag = false;
            // The loop runs over strWordTemp, so the pattern must be at least that long; each
            // passing position sets Isflag true and a failing one sets it false and stops, so true
            // means every position passed. For "A?C", "ABC" passes and "abc" fails at the first
            // character.
            for (int iCount = 0; iCount < strWordTemp.Length; iCount++)
            {
                if (!strArrayWord[iCount].Equals(Convert.ToChar("?")))
                {
                    if (strWordTemp[iCount].Equals(strArrayWord[iCount]))
                    {
                        Isflag = true;
                        continue;
                    }
                }
                if (strArrayWord[iCount].Equals(Convert.ToChar("?")))
                {
                    Isflag = true;
                }
                else if (!strArrayWord[iCount].Equals(Convert.ToChar("?")))
                {
                    Isflag = false;
                    break;
                }
            }
            return Isflag;
        }

        /// <summary>
        /// String middle position Contains  '?'check
        /// </summary>
        /// <param name="strWordTemp"></param>
        /// <param name="strArrayWord"></param>
        /// <param name="iPosition"></param>
        /// <returns></returns>
        private bool ContainStringCheckMethod(string strWordTemp, string strArrayWord, int iPosition)
        {
            // Finds a '?' token anywhere at or after iPosition: it picks a candidate start from
            // the token's first fixed character, tests that start with InternalStringCheckMethod,
            // and on failure calls itself from one place further on.
            bool Isflag;
            try
            {
                Isflag = false;
                int iCountWordCount = 0;
                // Candidate start in strWordTemp; it stays at iPosition when the token has no
                // fixed character.
                int iPositionWordCount = iPosition;
                // A text shorter than the token cannot contain it, so Isflag stays false.
                if (strWordTemp.Length >= strArrayWord.Length)
                {
                    // Finds the first non-'?' pattern character and the first place in the item,
                    // as many places past iPosition as that character is into the pattern, where it
                    // occurs; the pattern is then tried from that many places before it.
                    while (iCountWordCount < strArrayWord.Length)
                    {
                        // Only the first fixed character of the token is searched for; the later
                        // ones are left to InternalStringCheckMethod.
                        if (!strArrayWord[iCountWordCount].Equals(Convert.ToChar("?")))
                        {
                            // That character can sit no earlier than iPosition plus its own offset
                            // in the token.
                            iPositionWordCount = iPosition + iCountWordCount;
                            while (iPositionWordCount < strWordTemp.Length)
                            {
                                // The search is case-exact, like the rest of the '?' matching.
                                if (strWordTemp[iPositionWordCount].Equals(strArrayWord[iCountWordCount]))
                                {
                                    Isflag = true;
                                    break;
                                }
                                iPositionWordCount++;
                            }
                            if (Isflag == false)
                            {
                                break;
                            }
                            // Steps back by the offset to get the start the token would have: with
                            // token "?B" and text "ABCB", 'B' is found at 1 and the candidate
                            // start is 0.
                            iPositionWordCount = iPositionWordCount - iCountWordCount;
                        }
                        if (Isflag == true)
                        {
                            break;
                        }
                        iCountWordCount++;
                    }
                    // A pattern of '?' only is tried from iPosition.
                    if (iCountWordCount == strArrayWord.Length)
                    {
                        Isflag = true;
                    }

                    if (Isflag == true)
                    {
                        // Only a tail at least as long as the pattern is tried.
                        if (strWordTemp.Substring(iPositionWordCount, strWordTemp.Length - iPositionWordCount).Length >= strArrayWord.Length)
                        {
                            // For "A?C" in "ABXAYC" from 0, the candidate start 0 gives "ABX",
                            // which fails at 'X'; the retry from 1 finds the next 'A' at 3, and
                            // "AYC" fits.
                            Isflag = InternalStringCheckMethod(strWordTemp.Substring(iPositionWordCount, strWordTemp.Length - iPositionWordCount), strArrayWord);
                            if (!Isflag)
                            {
                                // A retry needs room for the token after the candidate start; each
                                // retry starts one place later, so the recursion depth is at most
                                // the text length.
                                if (iPositionWordCount < strWordTemp.Length && (strWordTemp.Length - iPositionWordCount) >= strArrayWord.Length)
                                {
                                    Isflag = ContainStringCheckMethod(strWordTemp, strArrayWord, ++iPositionWordCount);
                                }
                            }
                        }
                        else
                        {
                            Isflag = false;
                        }
                    }
                }
            }
            catch
            {
                // Any exception while slicing or indexing counts as no match rather than reaching
                // the caller.
                Isflag = false;
            }
            return Isflag;
        }

        /// <summary>
        /// Prefix check of the pattern against the start of the string
        /// </summary>
        /// <param name="strWordTemp"></param>
        /// <param name="strArrayWord"></param>
        /// <returns></returns>
        private bool InternalStringCheckMethod(string strWordTemp, string strArrayWord)
        {
            // Tests whether the pattern fits the start of strWordTemp; characters past the
            // pattern's length are ignored, so "A?" fits "ABCD".
            bool Isflag = false;
            int iCount = 0;
            // Text shorter than the pattern returns false.
            if (strWordTemp.Length >= strArrayWord.Length)
            {
                // A pattern of '?' only fits any text long enough.
                Isflag = true;
                for (; iCount < strArrayWord.Length; iCount++)
                {
                    // A fixed character must equal the text character at the same index,
                    // case-exactly.
                    if (!strArrayWord[iCount].Equals(Convert.ToChar("?")))
                    {
                        if (strWordTemp[iCount].Equals(strArrayWord[iCount]))
                        {
                            Isflag = true;
                            continue;
                        }
                    }
                    // Reached only for a fixed character that differed, which returns false at
                    // once.
                    if (!strArrayWord[iCount].Equals(Convert.ToChar("?")))
                    {
                        Isflag = false;
                        break;
                    }
                }
            }
            return Isflag;
        }
    }
}
