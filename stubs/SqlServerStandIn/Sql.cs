// Part of the SQL Server stand-in used on this machine (see Program.cs): runs a T-SQL batch on SQLite, one
// statement at a time, after rewriting only the forms the project's statements use:
// - SET LANGUAGE does nothing (dates are kept in one text form, DateText);
// - TOP(n) becomes LIMIT n at the end of its SELECT, also inside INSERT ... SELECT;
// - CREATE TABLE leaves an existing table alone, compares text without regard to case (as SQL Server's
//   default collation does) and turns "int IDENTITY(1,1) ... PRIMARY KEY" into SQLite's autoincrement key.
// [bracketed] names and @name parameters are SQLite's own syntax too.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    // What one statement gave: a result set (Names, Types, Rows), or a count of rows changed (-1: none
    // counted), or an error with SQL Server's number.
    class Result
    {
        public List<string> Names = new List<string>();
        public List<string> Types = new List<string>();
        public List<object[]> Rows;
        public long Count = -1;
        public int ErrorNumber;
        public string ErrorText;
    }

    static class Sql
    {
        const RegexOptions IgnoreCase = RegexOptions.IgnoreCase;

        // Runs each statement of the batch with the parameters; an error ends the batch.
        public static List<Result> Run(SqliteConnection db, string batch, Dictionary<string, object> parameters)
        {
            var results = new List<Result>();
            foreach (string statement in Split(batch))
            {
                var result = new Result();
                results.Add(result);
                string text = Translate(statement);
                if (text == null)
                    continue;
                try
                {
                    using (var cmd = db.CreateCommand())
                    {
                        cmd.CommandText = text;
                        foreach (var parameter in parameters)
                            cmd.Parameters.AddWithValue(parameter.Key, parameter.Value ?? DBNull.Value);
                        using (var reader = cmd.ExecuteReader())
                        {
                            if (reader.FieldCount == 0)
                            {
                                result.Count = reader.RecordsAffected;
                                continue;
                            }
                            for (int i = 0; i < reader.FieldCount; i++)
                            {
                                result.Names.Add(reader.GetName(i));
                                result.Types.Add(TypeOf(reader.GetDataTypeName(i)));
                            }
                            result.Rows = new List<object[]>();
                            while (reader.Read())
                            {
                                var row = new object[reader.FieldCount];
                                reader.GetValues(row);
                                result.Rows.Add(row);
                            }
                            result.Count = result.Rows.Count;
                        }
                    }
                }
                catch (SqliteException e)
                {
                    // 2627: duplicate primary or unique key; 515: NULL into a NOT NULL column.
                    int code = e.SqliteExtendedErrorCode;
                    result.ErrorNumber = code == 1555 || code == 2067 ? 2627 : code == 1299 ? 515 : 50000;
                    result.ErrorText = e.Message;
                    break;
                }
            }
            return results;
        }

        // The one text form in which datetimes are stored, the same as the project's 'yyyy-MM-dd HH:mm:ss'
        // literals, so that keys and comparisons hold between literals and parameters.
        public static string DateText(DateTime value)
        {
            return value.ToString(value.Millisecond == 0 ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
        }

        // The SQL Server type sent for a column, from its declared type (or SQLite's type of the value).
        static string TypeOf(string declared)
        {
            string type = declared.ToLowerInvariant();
            if (type.IndexOf('(') >= 0)
                type = type.Substring(0, type.IndexOf('('));
            switch (type.Trim())
            {
                case "int":
                case "integer":
                    return "int";
                case "smallint":
                case "bigint":
                case "bit":
                case "datetime":
                case "float":
                case "real":
                    return type.Trim();
                default:
                    return "nvarchar";
            }
        }

        static string Translate(string statement)
        {
            if (Regex.IsMatch(statement, @"^\s*SET\s+LANGUAGE\b", IgnoreCase))
                return null;
            if (Regex.IsMatch(statement, @"^\s*CREATE\s+TABLE\b", IgnoreCase))
            {
                statement = Regex.Replace(statement, @"^\s*CREATE\s+TABLE\b", "CREATE TABLE IF NOT EXISTS", IgnoreCase);
                statement = Regex.Replace(statement, @"\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY\b", "INTEGER PRIMARY KEY AUTOINCREMENT", IgnoreCase);
                return Regex.Replace(statement, @"\b(n?varchar|n?char|n?text)\b(\s*\(\s*\w+\s*\))?", "$0 COLLATE NOCASE", IgnoreCase);
            }
            Match top;
            string mask;
            while ((top = Regex.Match(mask = Mask(statement), @"\bTOP\s*\(?\s*(\d+)\s*\)?", IgnoreCase)).Success)
            {
                // The SELECT that holds TOP ends at the end of the statement or at the parenthesis that
                // closes around it.
                int after = top.Index + top.Length, end = after, depth = 0;
                for (; end < mask.Length; end++)
                {
                    if (mask[end] == '(')
                        depth++;
                    else if (mask[end] == ')')
                    {
                        if (depth == 0)
                            break;
                        depth--;
                    }
                }
                statement = statement.Substring(0, top.Index) + statement.Substring(after, end - after).TrimEnd()
                    + " LIMIT " + top.Groups[1].Value + statement.Substring(end);
            }
            return statement;
        }

        // The statements of a batch, split at the semicolons between them, without the comments before them.
        static List<string> Split(string batch)
        {
            var statements = new List<string>();
            string mask = Mask(batch);
            int start = 0;
            for (int i = 0; i <= batch.Length; i++)
                if (i == batch.Length || mask[i] == ';')
                {
                    if (mask.Substring(start, i - start).Trim() != "")
                        statements.Add(Regex.Replace(batch.Substring(start, i - start), @"^(\s*--[^\n]*)*\s*", ""));
                    start = i + 1;
                }
            return statements;
        }

        // The text with the inside of 'strings' and [names] and -- comments blanked, so that keywords,
        // parentheses and semicolons are seen only where they are SQL.
        static string Mask(string text)
        {
            char[] chars = text.ToCharArray();
            char end = '\0';
            for (int i = 0; i < chars.Length; i++)
            {
                if (end != '\0')
                {
                    if (chars[i] == end)
                        end = '\0';
                    else
                        chars[i] = ' ';
                }
                else if (chars[i] == '\'')
                    end = '\'';
                else if (chars[i] == '[')
                    end = ']';
                else if (chars[i] == '-' && i + 1 < chars.Length && chars[i + 1] == '-')
                {
                    end = '\n';
                    chars[i] = ' ';
                }
            }
            return new string(chars);
        }
    }
}
