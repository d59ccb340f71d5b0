// Calls the parser library named on the command line on the file given and prints each table of
// the returned DataSet: its name, its columns and its rows.
// Usage: ShowTables.exe slm|rlm|licman|lmx|vertex <file>
using System;
using System.Data;
using System.Linq;

class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.Error.WriteLine("usage: ShowTables.exe slm|rlm|licman|lmx|vertex <file>");
            // Both usage errors return 2, and only a full run returns 0. An exception thrown by a
            // library is not caught, so it ends the program instead of giving an exit code.
            return 2;
        }
        string file = args[1];
        DataSet ds;
        switch (args[0])
        {
            case "slm":
                ds = new SLM.ClsSLM().ReadData(file, true, 0, "");
                break;
            case "rlm":
                // The RLM reader takes these two by ref, starting from zero and an empty string.
                // Whatever it writes back is not read again here.
                long lastRowId = 0;
                string lastRowString = "";
                ds = new RLM.RlmRptLog().ReadLog(file, true, ref lastRowId, ref lastRowString);
                break;
            case "licman":
                ds = new LicmanDLL.Licman().GetData(file, true, 0, "");
                break;
            case "lmx":
                // For lmx, a blank path gives an empty DataSet, so nothing is printed. Its two
                // tables have no names, so their header lines read just "Table ".
                ds = new LM_X_DLL.ClsLM_X().GetData(file);
                break;
            case "vertex":
                ds = new VertexDLL.Vertex().GetData(file);
                break;
            default:
                Console.Error.WriteLine("unknown library: " + args[0]);
                return 2;
        }
        foreach (DataTable table in ds.Tables)
        {
            Console.WriteLine("Table " + table.TableName);
            Console.WriteLine(string.Join(" | ", table.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
            foreach (DataRow row in table.Rows)
                Console.WriteLine(string.Join(" | ", row.ItemArray));
            Console.WriteLine();
        }
        return 0;
    }
}
