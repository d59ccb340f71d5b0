// A stand-in for SQL Server, used on this machine where no SQL Server can be had. It listens on
// 127.0.0.1:<port>, speaks the part of TDS 7.4 that Mono's System.Data.SqlClient uses (SQL login, no
// encryption, no MARS), keeps the data in a SQLite file and rewrites the few T-SQL forms that the
// project's statements send (Sql.cs).
//   dotnet SqlServerStandIn.dll <port> <database-file> [<script.sql>]
// The script (the schema) runs at the start; its CREATE TABLEs leave existing tables alone. When the
// server is ready it prints "listening on 127.0.0.1:<port>".
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: SqlServerStandIn <port> <database-file> [<script.sql>]");
                return 2;
            }
            int port = int.Parse(args[0]);
            // No pooling: a connection closed inside a transaction must roll it back, not keep it.
            string connectionString = new SqliteConnectionStringBuilder { DataSource = args[1], Pooling = false }.ToString();
            using (var db = new SqliteConnection(connectionString))
            {
                db.Open();
                using (var cmd = db.CreateCommand())
                {
                    // Readers on one connection go on while another holds a transaction.
                    cmd.CommandText = "PRAGMA journal_mode=WAL";
                    cmd.ExecuteNonQuery();
                }
                if (args.Length > 2)
                    foreach (Result result in Sql.Run(db, File.ReadAllText(args[2]), new Dictionary<string, object>()))
                        if (result.ErrorText != null)
                        {
                            Console.Error.WriteLine(args[2] + ": " + result.ErrorText);
                            return 1;
                        }
            }
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("listening on 127.0.0.1:" + port);
            while (true)
            {
                var session = new TdsSession(listener.AcceptTcpClient(), connectionString);
                new Thread(session.Run) { IsBackground = true }.Start();
            }
        }
    }
}
