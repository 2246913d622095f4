// Stand-in for SQL Server: a TDS 7.x endpoint on 127.0.0.1 (SQL login, no encryption) that runs the batches
// and sp_executesql calls it gets on an in-memory SQLite database and answers rows, row counts and errors.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace TdsStandIn
{
    public class TdsServer
    {
        readonly SqliteConnection db;
        readonly string database, user, password;
        TcpListener listener;
        public TextWriter Log;

        public TdsServer(string seedSql, string database, string user, string password)
        {
            this.database = database; this.user = user; this.password = password;
            db = new SqliteConnection("Data Source=:memory:");
            db.Open();
            using (var cmd = db.CreateCommand()) { cmd.CommandText = seedSql; cmd.ExecuteNonQuery(); }
        }

        // Listens on 127.0.0.1:port (0 = any free port) and returns the port.
        public int Start(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(() =>
            {
                try { while (true) { var c = listener.AcceptTcpClient(); new Thread(() => Serve(c)) { IsBackground = true }.Start(); } }
                catch (SocketException) { }
            }) { IsBackground = true }.Start();
            return ((IPEndPoint)listener.LocalEndpoint).Port;
        }

        public void Stop() { listener.Stop(); }

        // TdsServer.exe [port] [seed.sql]
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 14330;
            string seed = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql");
            var server = new TdsServer(File.ReadAllText(seed), "demo", "demo", "demo1") { Log = Console.Out };
            Console.WriteLine("SQL Server stand-in on 127.0.0.1," + server.Start(port) + " database demo, login demo / demo1");
            Thread.Sleep(Timeout.Infinite);
        }

        void Serve(TcpClient client)
        {
            using (client)
            {
                var c = new Conn(client.GetStream());
                try
                {
                    byte type;
                    for (var m = c.Read(out type); m != null && Handle(c, type, m); m = c.Read(out type)) { }
                }
                catch (IOException) { }
            }
        }

        bool Handle(Conn c, byte type, byte[] m)
        {
            var w = new Tokens();
            switch (type)
            {
                case 0x12: c.Send(PreLogin()); return true;
                case 0x10: return Login(c, m);
                case 0x01: Batch(w, c, Encoding.Unicode.GetString(m, BitConverter.ToInt32(m, 0), m.Length - BitConverter.ToInt32(m, 0))); break;
                case 0x03: Rpc(w, c, m); break;
                case 0x06: w.Done(0xFD, 0x20, 0, 0); break;
                // Message types other than prelogin, login, SQL batch, RPC and attention, such as
                // transaction manager requests, get an error here, whereas SQL Server serves them.
                default: w.Error(0, 16, "TDS message type " + type + " is not served"); w.Done(0xFD, 2, 0, 0); break;
            }
            c.Send(w.ToArray());
            return true;
        }

        // PRELOGIN answer: version 12.0, encryption not supported.
        static byte[] PreLogin()
        {
            return new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 12, 0, 0x07, 0xD0, 0, 0, 2 };
        }

        bool Login(Conn c, byte[] m)
        {
            Func<int, byte[]> field = at => m.Skip(BitConverter.ToUInt16(m, at)).Take(BitConverter.ToUInt16(m, at + 2) * 2).ToArray();
            string login = Encoding.Unicode.GetString(field(40)), catalog = Encoding.Unicode.GetString(field(68));
            var pw = field(44).Select(b => (byte)((b ^ 0xA5) << 4 | (b ^ 0xA5) >> 4)).ToArray();
            var w = new Tokens();
            if (login != user || Encoding.Unicode.GetString(pw) != password)
                w.Error(18456, 14, "Login failed for user '" + login + "'.");
            else if (catalog.Length > 0 && !catalog.Equals(database, StringComparison.OrdinalIgnoreCase))
                w.Error(4060, 11, "Cannot open database \"" + catalog + "\" requested by the login. The login failed.");
            if (w.Length > 0) { w.Done(0xFD, 2, 0, 0); c.Send(w.ToArray()); return false; }
            int size = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            w.EnvChange(1, database, "master");
            var t = new Tokens();
            t.Write((byte)7); t.Write((byte)5); t.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); t.Write((byte)0);
            w.Sub(0xE3, t);   // collation SQL_Latin1_General_CP1_CI_AS
            w.EnvChange(4, size.ToString(), c.PacketSize.ToString());
            t = new Tokens();
            t.Write((byte)1); t.Write(BitConverter.GetBytes(BitConverter.ToUInt32(m, 4)).Reverse().ToArray());
            t.BStr("SQL Server stand-in"); t.Write(new byte[] { 12, 0, 0x07, 0xD0 });
            w.Sub(0xAD, t);   // LOGINACK with the client's TDS version
            w.Done(0xFD, 0, 0, 0);
            c.Send(w.ToArray());
            c.PacketSize = size;
            return true;
        }

        static readonly Regex SetOption = new Regex(@"\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase);

        // A batch: SET FMTONLY / NO_BROWSETABLE switch the session's options, the rest runs in order.
        void Batch(Tokens w, Conn c, string sql)
        {
            if (Log != null) Log.WriteLine("batch: " + sql.Trim());
            int at = 0;
            bool ok = true;
            foreach (Match o in SetOption.Matches(sql))
            {
                ok = ok && Run(w, c, sql.Substring(at, o.Index - at), null, 0xFD);
                bool on = o.Groups[2].Value.ToUpper() == "ON";
                if (o.Groups[1].Value.ToUpper() == "FMTONLY") c.FmtOnly = on; else c.Browse = on;
                at = o.Index + o.Length;
            }
            ok = ok && Run(w, c, sql.Substring(at), null, 0xFD);
            // The options are cleared at the end of every batch, unlike SQL Server, where a SET
            // option stays in force for the session until it is changed.
            c.FmtOnly = c.Browse = false;
            w.Done(0xFD, 0, 0, 0);
        }

        // RPC: sp_executesql (stmt, declarations, parameters...).
        void Rpc(Tokens w, Conn c, byte[] m)
        {
            var r = new Reader { M = m, Pos = BitConverter.ToInt32(m, 0) };
            int len = r.U16();
            string proc = len == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "#") : Encoding.Unicode.GetString(r.Bytes(len * 2));
            r.U16();
            var pars = new List<KeyValuePair<string, object>>();
            while (r.Pos < m.Length)
            {
                string name = Encoding.Unicode.GetString(r.Bytes(r.U8() * 2));
                r.U8();
                pars.Add(new KeyValuePair<string, object>(name, r.Value()));
            }
            bool ok = false;
            // Only sp_executesql, by name or by procedure id 10, is run here. Any other procedure
            // gets error 2812, even system procedures such as sp_prepare that SQL Server provides.
            if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                w.Error(2812, 16, "Could not find stored procedure '" + proc + "'.");
            else
            {
                if (Log != null) Log.WriteLine("sp_executesql: " + pars[0].Value + " (" + pars[1].Value + ")" + string.Concat(pars.Skip(2).Select(p => " " + p.Key + "=" + (p.Value ?? "NULL"))));
                ok = Run(w, c, (string)pars[0].Value, pars.Skip(2), 0xFF);
            }
            w.Write((byte)0x79); w.Write(ok ? 0 : -6);
            w.Done(0xFE, ok ? 0 : 2, 0, 0);
        }

        // Runs one statement on SQLite; writes its result set or row count, or its error.
        bool Run(Tokens w, Conn c, string sql, IEnumerable<KeyValuePair<string, object>> pars, byte done)
        {
            sql = sql.Trim().TrimEnd(';');
            if (sql.Length == 0) return true;
            // Statements run in SQLite's dialect. Only a TOP at the very start of a SELECT is
            // rewritten to LIMIT, so other T-SQL syntax fails here although SQL Server would
            // accept it.
            var top = Regex.Match(sql, @"^SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase);
            if (top.Success) sql = "SELECT " + sql.Substring(top.Length) + " LIMIT " + top.Groups[1].Value;
            var t = new Tokens();
            try
            {
                lock (db)
                    using (var cmd = db.CreateCommand())
                    {
                        cmd.CommandText = sql;
                        foreach (var p in pars ?? new KeyValuePair<string, object>[0]) cmd.Parameters.AddWithValue(p.Key, p.Value ?? DBNull.Value);
                        using (var r = cmd.ExecuteReader())
                        {
                            if (r.FieldCount == 0) t.Done(done, 0x11, 0xC5, r.RecordsAffected);
                            else ResultSet(t, c, r, done);
                        }
                    }
            }
            catch (Exception e)
            {
                // Every failure is sent as error 50000 class 16 with SQLite's message, such as
                // UNIQUE constraint failed. SQL Server instead sends its own numbers and texts,
                // for example 2627 for a duplicate key.
                w.Error(50000, 16, e.Message);
                w.Done(done, 0x03, 0, 0);
                return false;
            }
            w.Write(t.ToArray());
            return true;
        }

        // COLMETADATA, in browse mode TABNAME and COLINFO (base table, key columns), the rows and DONE.
        static void ResultSet(Tokens w, Conn c, SqliteDataReader r, byte done)
        {
            var schema = r.GetSchemaTable().Rows.Cast<DataRow>().ToArray();
            int n = r.FieldCount;
            var rows = new List<object[]>();
            while (!c.FmtOnly && r.Read()) { var v = new object[n]; r.GetValues(v); rows.Add(v); }
            var kind = new char[n];
            var fixedLen = new bool[n];   // NOT NULL numbers go as the fixed types (INT4, INT8, FLT8, BIT)
            w.Write((byte)0x81); w.Write((ushort)n);
            for (int i = 0; i < n; i++)
            {
                string decl = (schema[i]["DataTypeName"] as string ?? "").ToUpper();
                object first = rows.Select(v => v[i]).FirstOrDefault(v => !(v is DBNull));
                // Column types are reduced to int, bigint, float, bit, nvarchar and varbinary,
                // judged from SQLite's declared type or the first value. A decimal or date column
                // is therefore not described with its SQL Server type.
                kind[i] = decl.Contains("BIGINT") ? 'l' : decl.Contains("INT") ? 'i' : decl.Contains("CHAR") || decl.Contains("TEXT") ? 's'
                    : decl.Contains("BINARY") || decl.Contains("BLOB") ? 'x'
                    : decl.Contains("REAL") || decl.Contains("FLOA") || decl.Contains("DOUB") ? 'f' : decl.Contains("BIT") || decl.Contains("BOOL") ? 'b'
                    : first is long ? 'l' : first is double ? 'f' : 's';
                w.Write(0);
                bool notNull = Equals(schema[i]["IsKey"], true) || Equals(schema[i]["AllowDBNull"], false);   // SQL Server keys are NOT NULL
                bool identity = Equals(schema[i]["IsAutoIncrement"], true);
                w.Write((ushort)((notNull ? 0 : 1) | (identity ? 0x10 : 8)));   // an identity is read-only, the rest "unknown" as SQL Server sends them
                fixedLen[i] = notNull && kind[i] != 's';
                // Every text column is declared as nvarchar of 8000 bytes with one fixed
                // collation, whatever length the table declares, unlike SQL Server, which reports
                // the declared length.
                if (kind[i] == 's') { w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); }
                else if (kind[i] == 'x') { w.Write((byte)0xA5); w.Write((ushort)8000); }
                else if (fixedLen[i]) w.Write((byte)(kind[i] == 'f' ? 0x3E : kind[i] == 'b' ? 0x32 : kind[i] == 'i' ? 0x38 : 0x7F));
                else { w.Write((byte)(kind[i] == 'f' ? 0x6D : kind[i] == 'b' ? 0x68 : 0x26)); w.Write((byte)(kind[i] == 'i' ? 4 : kind[i] == 'b' ? 1 : 8)); }
                w.BStr(r.GetName(i));
            }
            if (c.Browse)
            {
                var tables = schema.Select(s => s["BaseTableName"] as string).Where(s => !string.IsNullOrEmpty(s)).Distinct().ToList();
                var t = new Tokens();
                foreach (var name in tables) { t.Write((byte)1); t.UsStr(name); }
                w.Sub(0xA4, t);
                t = new Tokens();
                for (int i = 0; i < n; i++)
                {
                    int table = tables.IndexOf(schema[i]["BaseTableName"] as string) + 1;
                    string baseName = schema[i]["BaseColumnName"] as string ?? "";
                    bool other = table > 0 && baseName != r.GetName(i);
                    t.Write((byte)(i + 1)); t.Write((byte)table);
                    t.Write((byte)((table == 0 ? 4 : 0) | (Equals(schema[i]["IsKey"], true) ? 8 : 0) | (other ? 0x20 : 0)));
                    if (other) t.BStr(baseName);
                }
                w.Sub(0xA5, t);
            }
            foreach (var v in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < n; i++)
                {
                    if (kind[i] == 's' || kind[i] == 'x')
                    {
                        if (v[i] is DBNull) { w.Write((ushort)0xFFFF); continue; }
                        var b = kind[i] == 'x' ? (byte[])v[i] : Encoding.Unicode.GetBytes(Convert.ToString(v[i]));
                        w.Write((ushort)b.Length); w.Write(b);
                    }
                    else if (v[i] is DBNull) w.Write((byte)0);
                    else
                    {
                        if (!fixedLen[i]) w.Write((byte)(kind[i] == 'i' ? 4 : kind[i] == 'b' ? 1 : 8));
                        if (kind[i] == 'i') w.Write(Convert.ToInt32(v[i]));
                        else if (kind[i] == 'l') w.Write(Convert.ToInt64(v[i]));
                        else if (kind[i] == 'f') w.Write(Convert.ToDouble(v[i]));
                        else w.Write(Convert.ToBoolean(v[i]));
                    }
                }
            }
            w.Done(done, 0x11, 0xC1, rows.Count);
        }

        class Conn
        {
            readonly Stream stream;
            public int PacketSize = 4096;
            public bool FmtOnly, Browse;
            public Conn(Stream s) { stream = s; }

            // One message: the packets up to the one marked end of message.
            public byte[] Read(out byte type)
            {
                var msg = new MemoryStream();
                var head = new byte[8];
                type = 0;
                while (true)
                {
                    if (!Fill(head)) return null;
                    type = head[0];
                    var body = new byte[(head[2] << 8 | head[3]) - 8];
                    if (!Fill(body)) return null;
                    msg.Write(body, 0, body.Length);
                    if ((head[1] & 1) != 0) return msg.ToArray();
                }
            }

            bool Fill(byte[] b)
            {
                for (int n = 0, r; n < b.Length; n += r) if ((r = stream.Read(b, n, b.Length - n)) <= 0) return false;
                return true;
            }

            public void Send(byte[] data)
            {
                int max = PacketSize - 8;
                byte id = 1;
                for (int off = 0; ; off += max)
                {
                    int n = Math.Min(max, data.Length - off);
                    bool last = off + n >= data.Length;
                    var p = new byte[n + 8];
                    p[0] = 4; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = id++;
                    Buffer.BlockCopy(data, off, p, 8, n);
                    stream.Write(p, 0, p.Length);
                    if (last) return;
                }
            }
        }

        class Tokens : BinaryWriter
        {
            public Tokens() : base(new MemoryStream()) { }
            public byte[] ToArray() { return ((MemoryStream)BaseStream).ToArray(); }
            public long Length { get { return BaseStream.Length; } }
            public void BStr(string s) { Write((byte)s.Length); Write(Encoding.Unicode.GetBytes(s)); }
            public void UsStr(string s) { Write((ushort)s.Length); Write(Encoding.Unicode.GetBytes(s)); }
            public void Sub(byte token, Tokens t) { var b = t.ToArray(); Write(token); Write((ushort)b.Length); Write(b); }
            public void Done(byte token, int status, int curCmd, long count) { Write(token); Write((ushort)status); Write((ushort)curCmd); Write(count); }
            public void EnvChange(byte type, string now, string before) { var t = new Tokens(); t.Write(type); t.BStr(now); t.BStr(before); Sub(0xE3, t); }
            public void Error(int number, byte cls, string text)
            {
                var t = new Tokens();
                t.Write(number); t.Write((byte)1); t.Write(cls); t.UsStr(text); t.BStr("TdsServer"); t.BStr(""); t.Write(1);
                Sub(0xAA, t);
            }
        }

        // Parameter values of an RPC: TYPE_INFO then the value, for the types the result sets describe.
        class Reader
        {
            public byte[] M;
            public int Pos;
            public int U8() { return M[Pos++]; }
            public int U16() { Pos += 2; return BitConverter.ToUInt16(M, Pos - 2); }
            public byte[] Bytes(int n) { Pos += n; return M.Skip(Pos - n).Take(n).ToArray(); }

            public object Value()
            {
                int type = U8();
                if (type == 0x26 || type == 0x68 || type == 0x6D)   // INTN, BITN, FLTN
                {
                    U8();
                    int n = U8();
                    if (n == 0) return null;
                    var b = Bytes(n);
                    if (type == 0x68) return b[0] != 0;
                    if (type == 0x6D) return n == 4 ? BitConverter.ToSingle(b, 0) : BitConverter.ToDouble(b, 0);
                    return n == 1 ? b[0] : n == 2 ? BitConverter.ToInt16(b, 0) : n == 4 ? BitConverter.ToInt32(b, 0) : BitConverter.ToInt64(b, 0);
                }
                // Parameters of other types, such as datetime or decimal, are not read here,
                // whereas SQL Server accepts them.
                if (type != 0xE7 && type != 0xEF && type != 0xA5) throw new NotSupportedException("TDS parameter type 0x" + type.ToString("X2") + " is not served");
                int max = U16();
                if (type == 0xA5) { int n = U16(); return n == 0xFFFF ? null : Bytes(n); }   // BIGVARBINARY up to 8000 bytes
                Bytes(5);
                if (max != 0xFFFF) { int n = U16(); return n == 0xFFFF ? null : Encoding.Unicode.GetString(Bytes(n)); }
                if (BitConverter.ToInt64(Bytes(8), 0) == -1) return null;   // PLP: chunks up to a zero length
                var s = new MemoryStream();
                for (int n; (n = BitConverter.ToInt32(Bytes(4), 0)) > 0; ) s.Write(Bytes(n), 0, n);
                return Encoding.Unicode.GetString(s.ToArray());
            }
        }
    }
}
