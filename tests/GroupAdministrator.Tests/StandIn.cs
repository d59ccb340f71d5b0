/*
 * Runs SqlServerStandIn.dll as a separate dotnet process and gives the tests SQL access to it. The
 * constructor finds the repository root and starts the process on Port, with a fresh database file
 * and the schema script. It then blocks until the process reports it is listening. Execute and
 * Table each open a new connection through the App.config connection string. Dispose stops the
 * process and removes the temp folder with the database file.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// The test classes share the stand-in on one port (and WinForms), so they run one after another.
    /// </summary>
    [CollectionDefinition("Group Administrator database")]
    public class DatabaseCollection : ICollectionFixture<StandIn>
    {
    }

    /// <summary>
    /// Starts the SQL Server stand-in on the schema, on the port of the test's App.config, whose
    /// default database the form's Enterprise Library calls reach.
    /// </summary>
    public sealed class StandIn : IDisposable
    {
        /// <summary>
        /// Must match the port in the App.config connection string and in the listening line
        /// awaited below.
        /// </summary>
        public const int Port = 14332;
        /// <summary>
        /// A random folder for this run's database file. Dispose deletes it with its contents.
        /// </summary>
        private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly Process process = new Process();

        public StandIn()
        {
            string binDir = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar);
            string repo = binDir;
            // Climbs from the output folder up to the folder holding LicenseReporting.slnx, the
            // repository root.
            while (!File.Exists(Path.Combine(repo, "LicenseReporting.slnx")))
                repo = Path.GetDirectoryName(repo);
            Directory.CreateDirectory(folder);
            // The parent of the output folder names the build configuration. For example,
            // bin\Debug\<framework> gives Debug, so the process started is the one built in the
            // same configuration under net10.0.
            string dll = Path.Combine(repo, "stubs", "SqlServerStandIn", "bin", new DirectoryInfo(binDir).Parent.Name, "net10.0", "SqlServerStandIn.dll");
            var ready = new ManualResetEvent(false);
            // The arguments are the dll, the port, the database file and the schema script, with
            // the paths quoted in case they contain spaces.
            process.StartInfo = new ProcessStartInfo("dotnet", string.Format("\"{0}\" {1} \"{2}\" \"{3}\"", dll, Port, Path.Combine(folder, "flexreport.db"), Path.Combine(repo, "database", "schema.sql")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            // Only the exact listening line for Port signals ready. The handler is attached before
            // reading starts so that line cannot be missed.
            process.OutputDataReceived += (sender, e) => { if (e.Data == "listening on 127.0.0.1:" + Port) ready.Set(); };
            process.Start();
            // Without this call no OutputDataReceived events are raised, and the wait would always
            // time out.
            process.BeginOutputReadLine();
            // Waits up to 60 seconds. On timeout, Dispose stops the process and removes the folder
            // before the exception is thrown.
            if (!ready.WaitOne(60000))
            {
                Dispose();
                throw new TimeoutException("The SQL Server stand-in did not start: " + dll);
            }
        }

        public void Execute(string sql, params SqlParameter[] parameters)
        {
            // A new connection is opened per call, and the parameters are optional.
            using (var connection = new SqlConnection(ConfigurationManager.ConnectionStrings["ConnectionStringServer"].ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                connection.Open();
                command.ExecuteNonQuery();
            }
        }

        /// <summary>The rows of a query, each as its values joined by commas, in order.</summary>
        public string[] Table(string sql)
        {
            var rows = new List<string>();
            using (var connection = new SqlConnection(ConfigurationManager.ConnectionStrings["ConnectionStringServer"].ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                connection.Open();
                using (SqlDataReader reader = command.ExecuteReader())
                    while (reader.Read())
                    {
                        var row = new object[reader.FieldCount];
                        reader.GetValues(row);
                        // string.Join calls ToString on each value, so a database NULL, read as
                        // DBNull, becomes an empty field, as in "OU_G2,,0".
                        rows.Add(string.Join(",", row));
                    }
            }
            // An ordinal sort makes the result independent of the query's own order, which is why
            // tests list expected rows already sorted.
            rows.Sort(StringComparer.Ordinal);
            return rows.ToArray();
        }

        public void Dispose()
        {
            // The process is killed only if it is still running; it is disposed and the folder
            // removed either way.
            if (!process.HasExited)
                process.Kill();
            process.Dispose();
            Directory.Delete(folder, true);
        }
    }
}
