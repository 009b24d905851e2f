// Stand-in for SQL Server. It answers SqlClient over TDS on 127.0.0.1 and hands the SQL work to
// SQLite: a stored procedure call runs the SQLite SQL in DIR/<name>.sql with the call's parameters,
// a batch runs as SQLite SQL, and begin, commit and rollback requests map to SQLite transactions.
// Start: dotnet SqlServerStandIn.dll --port N --database FILE --procedures DIR [--schema FILE]
using System.Net;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    public static class Program
    {
        public static string Database, Procedures;

        public static void Main(string[] args)
        {
            var options = new Dictionary<string, string>();
            for (int i = 0; i + 1 < args.Length; i += 2) options[args[i]] = args[i + 1];
            Database = options["--database"];
            Procedures = options["--procedures"];
            if (options.TryGetValue("--schema", out string schema))
            {
                using var connection = Session.OpenDatabase();
                using var command = connection.CreateCommand();
                command.CommandText = File.ReadAllText(schema);
                command.ExecuteNonQuery();
            }
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(options["--port"]));
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + options["--port"]);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }
    }

    /// <summary>Builds a TDS response: tokens written in order, sent as packets of at most 4096 bytes.</summary>
    public class TdsWriter
    {
        public readonly MemoryStream Body = new MemoryStream();
        private readonly BinaryWriter _w;
        public TdsWriter() { _w = new BinaryWriter(Body, Encoding.Unicode); }

        public TdsWriter Byte(int b) { _w.Write((byte)b); return this; }
        public TdsWriter UShort(int v) { _w.Write((ushort)v); return this; }
        public TdsWriter Int(int v) { _w.Write(v); return this; }
        public TdsWriter Long(long v) { _w.Write(v); return this; }
        public TdsWriter Bytes(byte[] b) { _w.Write(b); return this; }
        public TdsWriter BVarChar(string s) { Byte(s.Length); return Bytes(Encoding.Unicode.GetBytes(s)); }
        public TdsWriter UsVarChar(string s) { UShort(s.Length); return Bytes(Encoding.Unicode.GetBytes(s)); }

        public TdsWriter EnvChange(int type, byte[] newValue, byte[] oldValue)
        {
            Byte(0xE3).UShort(3 + newValue.Length + oldValue.Length).Byte(type);
            return Byte(newValue.Length).Bytes(newValue).Byte(oldValue.Length).Bytes(oldValue);
        }

        public TdsWriter Done(int token, int status, long count, int command = 0) { return Byte(token).UShort(status).UShort(command).Long(count); }

        public TdsWriter Error(string message)
        {
            // Every error carries number 50000, state 1 and severity 16 whatever SQLite reported,
            // unlike SQL Server, which sends its own error numbers.
            var text = new TdsWriter().Int(50000).Byte(1).Byte(16).UsVarChar(message).BVarChar("StandIn").BVarChar("").Int(1);
            return Byte(0xAA).UShort((int)text.Body.Length).Bytes(text.Body.ToArray());
        }

        public void Send(Stream stream, byte type)
        {
            byte[] data = Body.ToArray();
            int offset = 0, id = 1;
            do
            {
                int size = Math.Min(4096 - 8, data.Length - offset);
                bool last = offset + size >= data.Length;
                var header = new byte[] { type, (byte)(last ? 1 : 0), (byte)((size + 8) >> 8), (byte)(size + 8), 0, 0, (byte)id++, 0 };
                stream.Write(header, 0, 8);
                stream.Write(data, offset, size);
                offset += size;
            } while (offset < data.Length);
            stream.Flush();
        }
    }

    /// <summary>A parameter of a stored procedure call, with its type as sent, to echo it back when it is an output.</summary>
    public class RpcParam
    {
        public string Name;
        public bool IsOutput;
        public byte Type;
        public byte[] TypeInfo;
        public int MaxLength, Scale;
        public object Value;
    }

    public class Session
    {
        private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        private static readonly DateTime Epoch = new DateTime(1900, 1, 1);
        private readonly TcpClient _client;
        private readonly NetworkStream _stream;
        private SqliteConnection _db;
        private long _transactionId;

        public Session(TcpClient client) { _client = client; _stream = client.GetStream(); }

        public static SqliteConnection OpenDatabase()
        {
            var connection = new SqliteConnection("Data Source=" + Program.Database + ";Default Timeout=30");
            connection.Open();
            return connection;
        }

        public void Run()
        {
            try
            {
                using (_db = OpenDatabase())
                {
                    while (true)
                    {
                        (byte type, byte[] payload) = ReadMessage();
                        if (type == 0) break;
                        var reply = new TdsWriter();
                        try
                        {
                            switch (type)
                            {
                                case 0x12: PreLogin(reply); break;
                                case 0x10: Login(reply); break;
                                case 0x01: Batch(reply, payload); break;
                                case 0x03: Rpc(reply, payload); break;
                                case 0x0E: TransactionRequest(reply, payload); break;
                                // An attention request is answered with a DONE marked as
                                // acknowledged, but nothing is cancelled, unlike SQL Server, which
                                // stops the running request.
                                case 0x06: reply.Done(0xFD, 0x20, 0); break;
                            }
                        }
                        catch (Exception ex) when (ex is SqliteException || ex is FileNotFoundException)
                        {
                            reply = new TdsWriter();
                            reply.Error(ex.Message);
                            reply.Done(type == 0x03 ? 0xFE : 0xFD, 0x02, 0);
                        }
                        reply.Send(_stream, 0x04);
                    }
                }
            }
            catch (IOException) { }
            finally { _client.Close(); }
        }

        private (byte, byte[]) ReadMessage()
        {
            var message = new MemoryStream();
            byte type = 0;
            while (true)
            {
                byte[] header = ReadExactly(8);
                if (header == null) return (0, null);
                type = header[0];
                byte[] body = ReadExactly(((header[2] << 8) | header[3]) - 8);
                message.Write(body, 0, body.Length);
                if ((header[1] & 0x01) != 0) return (type, message.ToArray());
            }
        }

        private byte[] ReadExactly(int count)
        {
            var buffer = new byte[count];
            for (int read = 0; read < count;)
            {
                int n = _stream.Read(buffer, read, count - read);
                if (n == 0) return null;
                read += n;
            }
            return buffer;
        }

        private static void PreLogin(TdsWriter reply)
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then their data.
            int[][] options = { new[] { 0, 6 }, new[] { 1, 1 }, new[] { 2, 1 }, new[] { 3, 4 }, new[] { 4, 1 } };
            int offset = options.Length * 5 + 1;
            foreach (int[] option in options)
            {
                reply.Byte(option[0]).Byte(offset >> 8).Byte(offset).Byte(0).Byte(option[1]);
                offset += option[1];
            }
            reply.Byte(0xFF).Bytes(new byte[] { 16, 0, 0, 0, 0, 0 }).Byte(2).Byte(0).Int(0).Byte(0);
        }

        /// <summary>
        /// Any login is accepted without reading its payload, so user name, password and requested
        /// database are ignored; SQL Server checks the credentials and switches to the requested
        /// database, while here the database is always reported as master and the packet size as
        /// 4096.
        /// </summary>
        private static void Login(TdsWriter reply)
        {
            reply.Byte(0xE3).UShort(3 + 12).Byte(1).BVarChar("master").BVarChar("");
            reply.Byte(0xE3).UShort(3 + 16).Byte(4).BVarChar("4096").BVarChar("4096");
            reply.EnvChange(7, Collation, new byte[0]);
            var ack = new TdsWriter().Byte(1).Bytes(new byte[] { 0x74, 0, 0, 4 }).BVarChar("Microsoft SQL Server").Bytes(new byte[] { 16, 0, 0, 0 });
            reply.Byte(0xAD).UShort((int)ack.Body.Length).Bytes(ack.Body.ToArray());
            reply.Done(0xFD, 0, 0);
        }

        private static int SkipHeaders(byte[] payload) { return BitConverter.ToInt32(payload, 0); }

        private void Batch(TdsWriter reply, byte[] payload)
        {
            int start = SkipHeaders(payload);
            string sql = Encoding.Unicode.GetString(payload, start, payload.Length - start);
            long affected = Execute(reply, sql, new List<RpcParam>(), 0xFD, out _);
            reply.Done(0xFD, 0x10, affected);
        }

        /// <summary>
        /// Only begin, commit and rollback change anything here; a save-point or other transaction
        /// request gets a bare DONE, and the transaction descriptor is a per-session counter rather
        /// than one issued by SQL Server.
        /// </summary>
        private void TransactionRequest(TdsWriter reply, byte[] payload)
        {
            int request = BitConverter.ToUInt16(payload, SkipHeaders(payload));
            byte[] current = BitConverter.GetBytes(_transactionId);
            using var command = _db.CreateCommand();
            if (request == 5)
            {
                command.CommandText = "BEGIN";
                command.ExecuteNonQuery();
                reply.EnvChange(8, BitConverter.GetBytes(++_transactionId), new byte[0]);
            }
            else if (request == 7 || request == 8)
            {
                command.CommandText = request == 7 ? "COMMIT" : "ROLLBACK";
                command.ExecuteNonQuery();
                reply.EnvChange(request == 7 ? 9 : 10, new byte[0], current);
            }
            reply.Done(0xFD, 0, 0);
        }

        private void Rpc(TdsWriter reply, byte[] payload)
        {
            var r = new BinaryReader(new MemoryStream(payload), Encoding.Unicode);
            r.BaseStream.Position = SkipHeaders(payload);
            int nameLength = r.ReadUInt16();
            // A procedure sent by number rather than by name, such as sp_executesql, is not run as
            // SQL Server's system procedure; it is looked up as a file named proc plus that
            // number.
            string name = nameLength == 0xFFFF ? "proc" + r.ReadUInt16() : new string(r.ReadChars(nameLength));
            r.ReadUInt16();
            var parameters = new List<RpcParam>();
            while (r.BaseStream.Position < payload.Length && payload[r.BaseStream.Position] != 0x80)
                parameters.Add(ReadParam(r));

            name = name.Replace("[", "").Replace("]", "");
            name = name.Substring(name.LastIndexOf('.') + 1);
            string file = Path.Combine(Program.Procedures, name + ".sql");
            if (!File.Exists(file)) throw new FileNotFoundException("Could not find stored procedure '" + name + "'.");
            string sql = File.ReadAllText(file);
            long affected = Execute(reply, sql, parameters, 0xFF, out Dictionary<string, object> lastRow);
            if (affected > 0) reply.Done(0xFF, 0x11, affected);
            // The return status is always 0, and output parameters are filled from the first row
            // of the last result set, matched by column name without the @ and ignoring case, or
            // null if that set had no rows or no such column; in SQL Server the procedure itself
            // sets both.
            reply.Byte(0x79).Int(0);
            int ordinal = 0;
            foreach (RpcParam p in parameters)
            {
                ordinal++;
                if (!p.IsOutput) continue;
                object value = lastRow != null && lastRow.TryGetValue(p.Name.TrimStart('@'), out object v) ? v : null;
                reply.Byte(0xAC).UShort(ordinal - 1).BVarChar(p.Name).Byte(1).Int(0).UShort(1).Bytes(p.TypeInfo);
                WriteValue(reply, p.Type, p.MaxLength, p.Scale, value);
            }
            reply.Done(0xFE, 0, 0);
        }

        private static RpcParam ReadParam(BinaryReader r)
        {
            var p = new RpcParam { Name = new string(r.ReadChars(r.ReadByte())) };
            p.IsOutput = (r.ReadByte() & 1) != 0;
            long typeStart = r.BaseStream.Position;
            p.Type = r.ReadByte();
            bool text = p.Type == 0xE7 || p.Type == 0xA7 || p.Type == 0xEF || p.Type == 0xAF;
            if (text || p.Type == 0xA5 || p.Type == 0xAD) { p.MaxLength = r.ReadUInt16(); if (text) r.ReadBytes(5); }
            else if (p.Type == 0x6A || p.Type == 0x6C) { p.MaxLength = r.ReadByte(); r.ReadByte(); p.Scale = r.ReadByte(); }
            else p.MaxLength = r.ReadByte();
            long typeEnd = r.BaseStream.Position;
            r.BaseStream.Position = typeStart;
            p.TypeInfo = r.ReadBytes((int)(typeEnd - typeStart));

            byte[] data;
            if (p.MaxLength == 0xFFFF && (text || p.Type == 0xA5))
            {
                data = null;
                if (r.ReadUInt64() != ulong.MaxValue)
                {
                    var all = new MemoryStream();
                    for (int chunk = r.ReadInt32(); chunk > 0; chunk = r.ReadInt32()) all.Write(r.ReadBytes(chunk));
                    data = all.ToArray();
                }
            }
            else if (text || p.Type == 0xA5 || p.Type == 0xAD)
            {
                int length = r.ReadUInt16();
                data = length == 0xFFFF ? null : r.ReadBytes(length);
            }
            else
            {
                int length = r.ReadByte();
                data = length == 0 ? null : r.ReadBytes(length);
            }
            p.Value = data == null ? null : Decode(p, data);
            return p;
        }

        private static object Decode(RpcParam p, byte[] data)
        {
            switch (p.Type)
            {
                case 0x26: return data.Length == 8 ? BitConverter.ToInt64(data) : data.Length == 4 ? BitConverter.ToInt32(data) : data.Length == 2 ? BitConverter.ToInt16(data) : data[0];
                case 0x68: return data[0] != 0 ? 1L : 0L;
                case 0x6D: return data.Length == 8 ? BitConverter.ToDouble(data) : BitConverter.ToSingle(data);
                // Datetime parameters reach SQLite as text in yyyy-MM-dd HH:mm:ss.fff form, and
                // decimal and numeric ones as double, so precision beyond a double is lost, unlike
                // SQL Server, which keeps them typed.
                case 0x6F: return Epoch.AddDays(BitConverter.ToInt32(data)).AddMilliseconds(BitConverter.ToUInt32(data, 4) * 10 / 3.0).ToString("yyyy-MM-dd HH:mm:ss.fff");
                case 0x6A:
                case 0x6C:
                    var magnitude = new decimal(BitConverter.ToInt32(data, 1), data.Length > 5 ? BitConverter.ToInt32(data, 5) : 0, data.Length > 9 ? BitConverter.ToInt32(data, 9) : 0, data[0] == 0, (byte)p.Scale);
                    return (double)magnitude;
                case 0xE7:
                case 0xEF: return Encoding.Unicode.GetString(data);
                case 0xA7:
                case 0xAF: return Encoding.Latin1.GetString(data);
                default: return data;
            }
        }

        /// <summary>Runs SQLite SQL; each result set goes back with its columns and rows. Returns the rows changed.</summary>
        private long Execute(TdsWriter reply, string sql, List<RpcParam> parameters, int doneToken, out Dictionary<string, object> lastRow)
        {
            lastRow = null;
            using var command = _db.CreateCommand();
            command.CommandText = sql;
            foreach (RpcParam p in parameters) command.Parameters.AddWithValue(p.Name, p.Value ?? DBNull.Value);
            using var reader = command.ExecuteReader();
            do
            {
                if (reader.FieldCount == 0) continue;
                var rows = new List<object[]>();
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    rows.Add(row);
                }
                var types = new byte[reader.FieldCount];
                reply.Byte(0x81).UShort(reader.FieldCount);
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string declared = (reader.GetDataTypeName(i) ?? "").ToUpperInvariant();
                    object sample = rows.Select(row => row[i]).FirstOrDefault(v => v != DBNull.Value);
                    // Unlike SQL Server, each column is reported as bit, datetime, 8-byte integer,
                    // float or nvarchar(max), picked from the SQLite declared type name and the
                    // first non-null value in the column.
                    types[i] = declared.Contains("BIT") || declared.Contains("BOOL") ? (byte)0x68
                        : declared.Contains("DATE") || declared.Contains("TIME") ? (byte)0x6F
                        : sample is long ? (byte)0x26 : sample is double ? (byte)0x6D : (byte)0xE7;
                    reply.Int(0).UShort(1).Byte(types[i]);
                    if (types[i] == 0xE7) reply.UShort(0xFFFF).Bytes(Collation); else reply.Byte(types[i] == 0x68 ? 1 : 8);
                    reply.BVarChar(reader.GetName(i));
                }
                foreach (object[] row in rows)
                {
                    reply.Byte(0xD1);
                    for (int i = 0; i < row.Length; i++) WriteValue(reply, types[i], types[i] == 0xE7 ? 0xFFFF : 8, 0, row[i]);
                }
                reply.Done(doneToken, 0x11, rows.Count, 0xC1);
                lastRow = rows.Count == 0 ? null : Enumerable.Range(0, reader.FieldCount).ToDictionary(i => reader.GetName(i), i => rows[0][i], StringComparer.OrdinalIgnoreCase);
            } while (reader.NextResult());
            return reader.RecordsAffected;
        }

        private static void WriteValue(TdsWriter w, byte type, int maxLength, int scale, object value)
        {
            bool isNull = value == null || value == DBNull.Value;
            bool plp = maxLength == 0xFFFF;
            switch (type)
            {
                case 0x26:
                    if (isNull) { w.Byte(0); break; }
                    long number = Convert.ToInt64(value);
                    w.Byte(maxLength);
                    w.Bytes(BitConverter.GetBytes(number).Take(maxLength).ToArray());
                    break;
                case 0x68:
                    if (isNull) w.Byte(0); else w.Byte(1).Byte(Convert.ToBoolean(value is string s ? s != "0" && s.ToLowerInvariant() != "false" : Convert.ToInt64(value) != 0) ? 1 : 0);
                    break;
                case 0x6D:
                    if (isNull) w.Byte(0);
                    else if (maxLength == 4) w.Byte(4).Bytes(BitConverter.GetBytes(Convert.ToSingle(value)));
                    else w.Byte(8).Bytes(BitConverter.GetBytes(Convert.ToDouble(value)));
                    break;
                case 0x6F:
                    if (isNull) { w.Byte(0); break; }
                    DateTime date = Convert.ToDateTime(value, System.Globalization.CultureInfo.InvariantCulture);
                    w.Byte(8).Int((date.Date - Epoch).Days).Int((int)Math.Round(date.TimeOfDay.TotalMilliseconds * 0.3));
                    break;
                case 0x6A:
                case 0x6C:
                    if (isNull) { w.Byte(0); break; }
                    decimal d = Convert.ToDecimal(value);
                    int[] bits = decimal.GetBits(decimal.Truncate(decimal.Round(Math.Abs(d) * (decimal)Math.Pow(10, scale))));
                    w.Byte(maxLength).Byte(d < 0 ? 0 : 1);
                    for (int i = 0; i < (maxLength - 1) / 4; i++) w.Int(bits[i]);
                    break;
                default:
                    byte[] data = isNull ? null : type == 0xA7 || type == 0xAF ? Encoding.Latin1.GetBytes(Convert.ToString(value)) : Encoding.Unicode.GetBytes(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
                    if (plp)
                    {
                        if (data == null) { w.Long(-1); break; }
                        w.Long(data.Length);
                        if (data.Length > 0) w.Int(data.Length).Bytes(data);
                        w.Int(0);
                    }
                    else if (data == null) w.UShort(0xFFFF);
                    else w.UShort(data.Length).Bytes(data);
                    break;
            }
        }
    }
}
