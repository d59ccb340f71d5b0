// Part of the SQL Server stand-in used on this machine (see Program.cs): one client connection, speaking the
// TDS 7.4 messages that System.Data.SqlClient sends without encryption and without MARS: PRELOGIN, LOGIN7,
// SQL batches, sp_executesql calls, transaction-manager requests (begin, commit, rollback) and attention.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    class TdsSession
    {
        // SQL_Latin1_General_CP1_CI_AS, SQL Server's default collation.
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        static readonly DateTime DayZero = new DateTime(1900, 1, 1);

        readonly TcpClient client;
        readonly SqliteConnection db;
        int packetSize = 4096;
        long transaction, lastTransaction;

        public TdsSession(TcpClient client, string connectionString)
        {
            this.client = client;
            client.NoDelay = true;
            db = new SqliteConnection(connectionString);
        }

        public void Run()
        {
            using (client)
            using (db)
            {
                try
                {
                    db.Open();
                    byte[] data;
                    int type;
                    while ((type = Receive(out data)) >= 0)
                        Answer(type, data);
                }
                catch (IOException)
                {
                    // The client has gone; SQLite rolls back what it left open.
                }
            }
        }

        void Answer(int type, byte[] data)
        {
            var w = new BinaryWriter(new MemoryStream());
            try
            {
                switch (type)
                {
                    case 0x12:
                        PreLogin(w);
                        break;
                    case 0x10:
                        Login(w, data);
                        break;
                    case 0x01:
                        int start = BitConverter.ToInt32(data, 0);
                        Results(w, Sql.Run(db, Encoding.Unicode.GetString(data, start, data.Length - start), new Dictionary<string, object>()), false);
                        break;
                    case 0x03:
                        Rpc(w, data);
                        break;
                    case 0x0E:
                        TransactionRequest(w, data);
                        break;
                    case 0x06:
                        // Attention: the answer to the request went out whole, so only the acknowledgement is left.
                        Done(w, 0xFD, 0x20, 0, 0);
                        break;
                    default:
                        throw new NotSupportedException("TDS message type " + type);
                }
            }
            catch (Exception e) when (!(e is IOException))
            {
                w = new BinaryWriter(new MemoryStream());
                // Every failure raised here or by SQLite reaches the client as error number 50000,
                // whereas SQL Server reports each failure under its own error number.
                Error(w, 50000, e.Message);
                Done(w, 0xFD, 0x02, 0, 0);
            }
            Send(((MemoryStream)w.BaseStream).ToArray());
        }

        void PreLogin(BinaryWriter w)
        {
            // Options VERSION, ENCRYPTION, INSTOPT, MARS (token, offset, length), the terminator, then their
            // data: version 15.0.2000, encryption not supported, no instance, no MARS.
            w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 15, 0, 0x07, 0xD0, 0, 0, 2, 0, 0 });
        }

        void Login(BinaryWriter w, byte[] data)
        {
            // Any SQL login is accepted. The database is at ibDatabase/cchDatabase (offset 68).
            int offset = BitConverter.ToUInt16(data, 68), length = BitConverter.ToUInt16(data, 70);
            // Any database name is accepted and sent back to the client, and every name uses the
            // one SQLite connection; SQL Server refuses a login to a database it does not have.
            string database = length > 0 ? Encoding.Unicode.GetString(data, offset, length * 2) : "master";
            // Only the database, collation and packet-size changes and the LOGINACK are sent,
            // whereas SQL Server also sends a language change and informational messages at login.
            EnvChange(w, 1, database, "master");
            w.Write((byte)0xE3);
            w.Write((short)8);
            w.Write((byte)7);
            w.Write((byte)5);
            w.Write(Collation);
            w.Write((byte)0);
            string name = "SQL Server stand-in";
            w.Write((byte)0xAD);
            w.Write((short)(10 + name.Length * 2));
            w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0, 0, 4 });
            BVarChar(w, name);
            w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
            // The answer is smaller than any packet size, so the client's size can apply at once.
            packetSize = BitConverter.ToInt32(data, 8);
            EnvChange(w, 4, packetSize.ToString(CultureInfo.InvariantCulture), "4096");
            Done(w, 0xFD, 0, 0, 0);
        }

        void TransactionRequest(BinaryWriter w, byte[] data)
        {
            // Only begin (5), commit (7) and rollback (8) are handled, and any other request, such
            // as a save point, gives error 50000, whereas SQL Server carries these requests out.
            int request = BitConverter.ToUInt16(data, BitConverter.ToInt32(data, 0));
            if (request == 5)
            {
                // The isolation level and name sent with a begin request are never read, and BEGIN
                // IMMEDIATE takes SQLite's write lock at once; SQL Server applies the level the
                // request asks for.
                Execute("BEGIN IMMEDIATE");
                transaction = ++lastTransaction;
                TransactionChange(w, 8, transaction, 0);
            }
            else if (request == 7 || request == 8)
            {
                Execute(request == 7 ? "COMMIT" : "ROLLBACK");
                TransactionChange(w, (byte)(request == 7 ? 9 : 10), 0, transaction);
                transaction = 0;
            }
            else
                throw new NotSupportedException("transaction request " + request);
            Done(w, 0xFD, 0, 0, 0);
        }

        void Execute(string text)
        {
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = text;
                cmd.ExecuteNonQuery();
            }
        }

        // sp_executesql: the statement, the parameter declarations (not needed), then the typed parameters.
        void Rpc(BinaryWriter w, byte[] data)
        {
            var r = new BinaryReader(new MemoryStream(data));
            r.BaseStream.Position = BitConverter.ToInt32(data, 0);
            int nameLength = r.ReadUInt16();
            string procedure = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "") : Chars(r, nameLength);
            // Only sp_executesql can be called, either by name or by procedure id 10, whereas SQL
            // Server runs any stored procedure.
            if (!procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException("procedure " + procedure);
            r.ReadUInt16();
            string statement = null;
            var parameters = new Dictionary<string, object>();
            for (int i = 0; r.BaseStream.Position < data.Length; i++)
            {
                string name = Chars(r, r.ReadByte());
                // The status flags of each parameter are skipped, so output parameters never get
                // values back, whereas SQL Server returns them in RETURNVALUE tokens.
                r.ReadByte();
                object value = ReadValue(r);
                if (i == 0)
                    statement = (string)value;
                else if (i > 1)
                    parameters[name] = value;
            }
            Results(w, Sql.Run(db, statement, parameters), true);
        }

        static object ReadValue(BinaryReader r)
        {
            byte type = r.ReadByte();
            switch (type)
            {
                case 0xE7: // nvarchar, nchar, varchar, char
                case 0xEF:
                case 0xA7:
                case 0xAF:
                {
                    int max = r.ReadUInt16();
                    r.ReadBytes(5);
                    byte[] bytes = max == 0xFFFF ? ReadPlp(r) : ReadBytes(r, r.ReadUInt16(), 0xFFFF);
                    return bytes == null ? null : (type >= 0xE7 ? Encoding.Unicode : Encoding.Latin1).GetString(bytes);
                }
                case 0x63: // ntext, text
                case 0x23:
                {
                    r.ReadInt32();
                    r.ReadBytes(5);
                    byte[] bytes = ReadBytes(r, r.ReadInt32(), -1);
                    return bytes == null ? null : (type == 0x63 ? Encoding.Unicode : Encoding.Latin1).GetString(bytes);
                }
                case 0x26: // int, bit, float, datetime
                case 0x68:
                case 0x6D:
                case 0x6F:
                {
                    r.ReadByte();
                    int length = r.ReadByte();
                    if (length == 0)
                        return null;
                    if (type == 0x6D)
                        return length == 4 ? r.ReadSingle() : r.ReadDouble();
                    if (type == 0x6F)
                    {
                        int days = r.ReadInt32();
                        uint ticks = r.ReadUInt32();
                        return Sql.DateText(DayZero.AddDays(days).AddMilliseconds(Math.Round(ticks * 10 / 3.0)));
                    }
                    return length == 1 ? r.ReadByte() : length == 2 ? r.ReadInt16() : length == 4 ? r.ReadInt32() : r.ReadInt64();
                }
                default:
                    // Parameters of types such as decimal, money, binary, uniqueidentifier, date
                    // or time give error 50000 here, whereas SQL Server accepts them.
                    throw new NotSupportedException("parameter type 0x" + type.ToString("X2"));
            }
        }

        static byte[] ReadBytes(BinaryReader r, int length, int nullLength)
        {
            return length == nullLength ? null : r.ReadBytes(length);
        }

        static byte[] ReadPlp(BinaryReader r)
        {
            if (r.ReadUInt64() == ulong.MaxValue)
                return null;
            var bytes = new MemoryStream();
            for (int chunk; (chunk = r.ReadInt32()) > 0; )
                bytes.Write(r.ReadBytes(chunk), 0, chunk);
            return bytes.ToArray();
        }

        // Each statement's result set or count, then DONE; inside sp_executesql DONEINPROC, the return status
        // and DONEPROC.
        void Results(BinaryWriter w, List<Result> results, bool inProcedure)
        {
            byte done = (byte)(inProcedure ? 0xFF : 0xFD);
            bool failed = false;
            for (int i = 0; i < results.Count; i++)
            {
                Result result = results[i];
                int more = inProcedure || i < results.Count - 1 ? 1 : 0;
                if (result.ErrorText != null)
                {
                    Error(w, result.ErrorNumber, result.ErrorText);
                    Done(w, done, more | 0x02, 0, 0);
                    failed = true;
                }
                else if (result.Rows != null)
                {
                    Rows(w, result);
                    Done(w, done, more | 0x10, 0xC1, result.Count);
                }
                else
                    Done(w, done, more | (result.Count >= 0 ? 0x10 : 0), 0, Math.Max(result.Count, 0));
            }
            if (inProcedure)
            {
                w.Write((byte)0x79);
                w.Write(failed ? 1 : 0);
                Done(w, 0xFE, failed ? 0x02 : 0, 0, 0);
            }
            else if (results.Count == 0)
                Done(w, 0xFD, 0, 0, 0);
        }

        void Rows(BinaryWriter w, Result result)
        {
            w.Write((byte)0x81);
            w.Write((short)result.Names.Count);
            for (int i = 0; i < result.Names.Count; i++)
            {
                string type = result.Types[i];
                w.Write(0);
                w.Write((short)1);
                if (type == "nvarchar")
                {
                    w.Write((byte)0xE7);
                    // Every string column is described as nvarchar(4000) whatever its real size,
                    // and every column as nullable with user type 0; SQL Server reports each
                    // column's declared size and nullability.
                    w.Write((short)8000);
                    w.Write(Collation);
                }
                else
                {
                    w.Write(TypeCode(type));
                    w.Write(Size(type));
                }
                BVarChar(w, result.Names[i]);
            }
            foreach (object[] row in result.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < row.Length; i++)
                    Value(w, result.Types[i], row[i]);
            }
        }

        static byte TypeCode(string type)
        {
            return (byte)(type == "bit" ? 0x68 : type == "datetime" ? 0x6F : type == "float" || type == "real" ? 0x6D : 0x26);
        }

        static byte Size(string type)
        {
            return (byte)(type == "bit" ? 1 : type == "smallint" ? 2 : type == "int" || type == "real" ? 4 : 8);
        }

        static void Value(BinaryWriter w, string type, object value)
        {
            if (type == "nvarchar")
            {
                if (value is DBNull)
                    w.Write((ushort)0xFFFF);
                else
                {
                    byte[] bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture));
                    w.Write((ushort)bytes.Length);
                    w.Write(bytes);
                }
                return;
            }
            if (value is DBNull)
            {
                w.Write((byte)0);
                return;
            }
            w.Write(Size(type));
            switch (type)
            {
                case "bit":
                    w.Write((byte)(Convert.ToInt64(value) != 0 ? 1 : 0));
                    break;
                case "smallint":
                    w.Write(Convert.ToInt16(value));
                    break;
                case "int":
                    w.Write(Convert.ToInt32(value));
                    break;
                case "bigint":
                    w.Write(Convert.ToInt64(value));
                    break;
                case "real":
                    w.Write(Convert.ToSingle(value));
                    break;
                case "float":
                    w.Write(Convert.ToDouble(value));
                    break;
                case "datetime":
                    // Days since 1900-01-01 and the time in 1/300 seconds.
                    DateTime date = DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
                    int ticks = (int)Math.Round(date.TimeOfDay.Ticks / (TimeSpan.TicksPerSecond / 300.0));
                    w.Write((date.Date - DayZero).Days);
                    w.Write(ticks);
                    break;
            }
        }

        static void Error(BinaryWriter w, int number, string text)
        {
            string server = "127.0.0.1";
            w.Write((byte)0xAA);
            w.Write((short)(14 + 2 * (text.Length + server.Length)));
            w.Write(number);
            w.Write((byte)1);
            w.Write((byte)(number == 2627 ? 14 : 16));
            w.Write((short)text.Length);
            w.Write(Encoding.Unicode.GetBytes(text));
            BVarChar(w, server);
            BVarChar(w, "");
            w.Write(1);
        }

        static void Done(BinaryWriter w, byte token, int status, int command, long count)
        {
            w.Write(token);
            w.Write((short)status);
            w.Write((short)command);
            w.Write(count);
        }

        static void EnvChange(BinaryWriter w, byte type, string value, string oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((short)(3 + 2 * (value.Length + oldValue.Length)));
            w.Write(type);
            BVarChar(w, value);
            BVarChar(w, oldValue);
        }

        // Begin (8), commit (9) or rollback (10) with the transaction descriptor as new or old value.
        static void TransactionChange(BinaryWriter w, byte type, long value, long oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((short)(3 + (value != 0 ? 8 : 0) + (oldValue != 0 ? 8 : 0)));
            w.Write(type);
            foreach (long descriptor in new[] { value, oldValue })
                if (descriptor != 0)
                {
                    w.Write((byte)8);
                    w.Write(descriptor);
                }
                else
                    w.Write((byte)0);
        }

        static void BVarChar(BinaryWriter w, string text)
        {
            w.Write((byte)text.Length);
            w.Write(Encoding.Unicode.GetBytes(text));
        }

        static string Chars(BinaryReader r, int count)
        {
            return Encoding.Unicode.GetString(r.ReadBytes(count * 2));
        }

        // One message from the client: its packets' data joined, and its type (-1 when the client closed).
        int Receive(out byte[] data)
        {
            var message = new MemoryStream();
            var header = new byte[8];
            data = null;
            do
            {
                if (!ReadFully(header))
                    return -1;
                var body = new byte[(header[2] << 8 | header[3]) - 8];
                if (!ReadFully(body))
                    return -1;
                message.Write(body, 0, body.Length);
            } while ((header[1] & 1) == 0);
            data = message.ToArray();
            return header[0];
        }

        bool ReadFully(byte[] buffer)
        {
            for (int done = 0, read; done < buffer.Length; done += read)
                if ((read = client.GetStream().Read(buffer, done, buffer.Length - done)) == 0)
                    return false;
            return true;
        }

        // The answer in packets of type 4 (tabular result), the last one marked end of message.
        void Send(byte[] data)
        {
            byte id = 1;
            int offset = 0;
            do
            {
                int length = Math.Min(packetSize - 8, data.Length - offset);
                var packet = new byte[length + 8];
                packet[0] = 4;
                packet[1] = (byte)(offset + length == data.Length ? 1 : 0);
                packet[2] = (byte)((length + 8) >> 8);
                packet[3] = (byte)(length + 8);
                // The SPID bytes of each packet header stay 0, whereas SQL Server puts the
                // session's process id there.
                packet[6] = id++;
                Buffer.BlockCopy(data, offset, packet, 8, length);
                client.GetStream().Write(packet, 0, packet.Length);
                offset += length;
            } while (offset < data.Length);
        }
    }
}
