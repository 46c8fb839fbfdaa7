// Stand-in for SQL Server (part 3 of 3): the TDS 7.4 protocol that System.Data.SqlClient speaks:
// pre-login (no encryption), login, SQL batches, RPC (sp_executesql and stored procedures with output
// parameters), transaction manager requests, and the result, row-count, error and ENVCHANGE tokens.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    class TdsSession
    {
        const int PacketSize = 4096;
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        static readonly Encoding Latin;
        static TdsSession() { Encoding.RegisterProvider(CodePagesEncodingProvider.Instance); Latin = Encoding.GetEncoding(1252); }

        readonly Stream net; readonly Engine engine;
        MemoryStream outBuf = new MemoryStream(); BinaryWriter w;
        bool error;

        public TdsSession(Stream net, string dataDir) { this.net = net; engine = new Engine(dataDir); w = new BinaryWriter(outBuf, Encoding.Unicode); }

        public void Serve()
        {
            try
            {
                while (true)
                {
                    var (type, status, data) = ReadMessage();
                    if (data == null) return;
                    if ((status & 0x18) != 0) engine.Reset();
                    var r = new BinaryReader(new MemoryStream(data), Encoding.Unicode);
                    switch (type)
                    {
                        // The pre-login reply always sets encryption to not supported, so no TLS
                        // handshake follows and the login arrives in clear, unlike SQL Server,
                        // which can negotiate TLS and normally encrypts at least the login.
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(r, data); break;
                        case 0x01: SkipHeaders(r); Batch(Encoding.Unicode.GetString(data, (int)r.BaseStream.Position, data.Length - (int)r.BaseStream.Position)); break;
                        case 0x03: SkipHeaders(r); Rpc(r); break;
                        case 0x0E: SkipHeaders(r); TransactionRequest(r); break;
                        case 0x06: Done(0xFD, 0x20, 0, 0); Send(0x04); break;
                        default: return;
                    }
                }
            }
            catch (IOException) { }
            finally { engine.Dispose(); net.Dispose(); }
        }

        (byte, byte, byte[]) ReadMessage()
        {
            var all = new MemoryStream(); byte type = 0, status = 0, first = 0xFF; var head = new byte[8];
            do
            {
                if (!ReadFull(head, 8)) return (0, 0, null);
                type = head[0]; status = head[1]; if (first == 0xFF) first = status;
                int len = (head[2] << 8) | head[3];
                var body = new byte[len - 8];
                if (!ReadFull(body, body.Length)) return (0, 0, null);
                all.Write(body, 0, body.Length);
            } while ((status & 1) == 0);
            return (type, first, all.ToArray());
        }

        bool ReadFull(byte[] b, int n)
        {
            for (int o = 0; o < n;) { int k = net.Read(b, o, n - o); if (k <= 0) return false; o += k; }
            return true;
        }

        void Send(byte type)
        {
            var data = outBuf.ToArray(); int pos = 0; byte id = 1;
            do
            {
                int n = Math.Min(PacketSize - 8, data.Length - pos);
                var p = new byte[n + 8];
                p[0] = type; p[1] = (byte)(pos + n >= data.Length ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[5] = 0x33; p[6] = id++;
                Buffer.BlockCopy(data, pos, p, 8, n); net.Write(p, 0, p.Length); pos += n;
            } while (pos < data.Length);
            net.Flush(); outBuf.SetLength(0); error = false;
        }

        static void SkipHeaders(BinaryReader r) { int total = r.ReadInt32(); r.BaseStream.Position += total - 4; }

        void PreLogin()
        {
            // options: VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off), terminator
            byte[] opts = { 0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF };
            w.Write(opts); w.Write(new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }); w.Write((byte)2); w.Write((byte)0); w.Write((byte)0);
            Send(0x04);
        }

        void Login(BinaryReader r, byte[] data)
        {
            // Only the database name is read from the login record; the user name and password are
            // ignored, so any login succeeds once the database opens, unlike SQL Server, which
            // checks credentials.
            r.BaseStream.Position = 68;
            int off = r.ReadUInt16(), len = r.ReadUInt16();
            string database = Encoding.Unicode.GetString(data, off, len * 2);
            try { engine.Open(database); }
            catch (Exception e) { Error(4060, "Cannot open database \"" + database + "\" requested by the login. " + e.Message); Done(0xFD, 2, 0, 0); Send(0x04); return; }
            EnvChange(1, BVarChar(engine.Database), BVarChar("master"));
            EnvChange(7, new byte[] { 5 }.Concat(Collation).ToArray(), new byte[] { 0 });
            // The packet size is always set to 4096, whatever size the client asked for in its
            // login, unlike SQL Server, which uses the requested size when it lies in the allowed
            // range.
            EnvChange(4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()));
            var ack = new MemoryStream(); var a = new BinaryWriter(ack);
            a.Write((byte)1); a.Write(new byte[] { 0x74, 0, 0, 4 }); a.Write(BVarChar("SqlServerStandIn")); a.Write(new byte[] { 15, 0, 0x07, 0xD0 });
            w.Write((byte)0xAD); w.Write((ushort)ack.Length); w.Write(ack.ToArray());
            Done(0xFD, 0, 0, 0);
            Send(0x04);
        }

        static byte[] BVarChar(string s) => new[] { (byte)s.Length }.Concat(Encoding.Unicode.GetBytes(s)).ToArray();

        void EnvChange(byte type, byte[] newValue, byte[] oldValue)
        {
            w.Write((byte)0xE3); w.Write((ushort)(1 + newValue.Length + oldValue.Length)); w.Write(type); w.Write(newValue); w.Write(oldValue);
        }

        void Done(byte token, ushort status, ushort cmd, long count)
        {
            if (error && token != 0xFF) status |= 2;
            w.Write(token); w.Write(status); w.Write(cmd); w.Write(count);
        }

        void Error(int number, string message)
        {
            var m = new MemoryStream(); var e = new BinaryWriter(m, Encoding.Unicode);
            e.Write(number); e.Write((byte)1); e.Write((byte)16);
            e.Write((ushort)message.Length); e.Write(Encoding.Unicode.GetBytes(message));
            e.Write(BVarChar("SqlServerStandIn")); e.Write((byte)0); e.Write(1);
            w.Write((byte)0xAA); w.Write((ushort)m.Length); w.Write(m.ToArray());
            error = true;
        }

        // Runs the engine and writes what it produced; errors end the batch as SQL Server reports them.
        void Execute(Action work, byte doneToken)
        {
            engine.Out.Clear();
            // SQLite errors and the listed .NET conversion errors all reach the client as error
            // 50000 with their own message text, unlike SQL Server, which reports its own error
            // numbers.
            try { work(); }
            catch (SqlError e) { Flush(doneToken); Error(e.Number, e.Message); return; }
            catch (SqliteException e) { Flush(doneToken); Error(50000, e.Message); return; }
            catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException || e is ArgumentException || e is IndexOutOfRangeException || e is InvalidOperationException)
            { Flush(doneToken); Error(50000, e.Message); return; }
            Flush(doneToken);
        }

        void Flush(byte doneToken)
        {
            foreach (var o in engine.Out)
                switch (o)
                {
                    case ResultSet rs: Result(rs); Done(doneToken, (ushort)(rs.FmtOnly || engine.NoCount ? 1 : 0x11), 0xC1, rs.Rows.Count); break;
                    case RowCount rc: Done(doneToken, (ushort)(engine.NoCount ? 1 : 0x11), 0xC3, rc.Count); break;
                    case TranChange tc:
                        var d = new byte[] { 8 }.Concat(BitConverter.GetBytes(tc.Descriptor)).ToArray();
                        if (tc.Type == 8) EnvChange(8, d, new byte[] { 0 }); else EnvChange(tc.Type, new byte[] { 0 }, d);
                        break;
                    case DbChange dc: EnvChange(1, BVarChar(dc.Name), BVarChar(dc.Old)); break;
                }
            engine.Out.Clear();
        }

        void Batch(string sql)
        {
            Execute(() => engine.Run(sql, new Dictionary<string, object>()), 0xFD);
            Done(0xFD, 0, 0, 0);
            Send(0x04);
        }

        void TransactionRequest(BinaryReader r)
        {
            int request = r.ReadUInt16();
            Execute(() =>
            {
                // Only begin, commit, rollback and save are acted on. Any other transaction
                // manager request, including the distributed-transaction ones SQL Server handles,
                // does nothing but still ends with a DONE token. Begin discards the
                // isolation-level byte, and commit reads no name.
                switch (request)
                {
                    case 5: r.ReadByte(); engine.Begin(ReadName(r)); break;
                    case 7: engine.Commit(); break;
                    case 8: engine.Rollback(ReadName(r)); break;
                    case 9: engine.Save(ReadName(r)); break;
                }
            }, 0xFD);
            Done(0xFD, 0, 0, 0);
            Send(0x04);
        }

        // transaction names come with their length in bytes
        static string ReadName(BinaryReader r) => Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte()));
        static string ReadBVarChar(BinaryReader r) { int n = r.ReadByte(); return Encoding.Unicode.GetString(r.ReadBytes(n * 2)); }

        void Rpc(BinaryReader r)
        {
            int nameLen = r.ReadUInt16();
            // A procedure can be given by ID instead of by name. Of the IDs SQL Server accepts,
            // only the one for sp_executesql is recognised, and any other becomes "?".
            string proc = nameLen == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2));
            r.ReadUInt16();
            var ps = new List<Engine.Param>();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                var p = new Engine.Param { Name = ReadBVarChar(r) };
                p.Output = (r.ReadByte() & 1) != 0;
                p.Type = ReadTypeInfo(r, out byte tds);
                p.Value = Engine.ToStored(ReadValue(r, tds, p.Type));
                ps.Add(p);
            }
            object status = null;
            Execute(() =>
            {
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    var vars = ps.Skip(2).ToDictionary(p => p.Name.ToLowerInvariant(), p => p.Value);
                    engine.Run(Engine.Text(ps[0].Value), vars);
                    foreach (var p in ps.Skip(2).Where(p => p.Output)) p.Value = vars[p.Name.ToLowerInvariant()];
                }
                else status = engine.CallProcedure(proc, ps);
            }, 0xFF);
            if (!error)
            {
                w.Write((byte)0x79); w.Write(status == null ? 0 : (int)Engine.ToDec(status));
                for (int i = 0; i < ps.Count; i++)
                {
                    var p = ps[i]; if (!p.Output) continue;
                    w.Write((byte)0xAC); w.Write((ushort)i); w.Write(BVarChar(p.Name)); w.Write((byte)1); w.Write(0); w.Write((ushort)0);
                    WriteTypeInfo(p.Type);
                    WriteValue(p.Type, p.Type.Convert(p.Value));
                }
            }
            Done(0xFE, 0, 0xE0, 0);
            Send(0x04);
        }

        // ---------- types ----------
        SqlType ReadTypeInfo(BinaryReader r, out byte tds)
        {
            tds = r.ReadByte();
            switch (tds)
            {
                case 0x26: case 0x38: case 0x7F: case 0x34: case 0x30:
                    int n = tds == 0x26 ? r.ReadByte() : tds == 0x38 ? 4 : tds == 0x7F ? 8 : tds == 0x34 ? 2 : 1;
                    return new SqlType { Kind = n == 8 ? Kind.BigInt : n == 4 ? Kind.Int : n == 2 ? Kind.SmallInt : Kind.TinyInt };
                case 0x68: r.ReadByte(); return new SqlType { Kind = Kind.Bit };
                case 0x32: return new SqlType { Kind = Kind.Bit };
                case 0x6A: case 0x6C: r.ReadByte(); return new SqlType { Kind = Kind.Decimal, Precision = r.ReadByte(), Scale = r.ReadByte() };
                case 0x6D: r.ReadByte(); return new SqlType { Kind = Kind.Float };
                case 0x6E: r.ReadByte(); return new SqlType { Kind = Kind.Decimal, Precision = 19, Scale = 4 };
                case 0x6F: r.ReadByte(); return new SqlType { Kind = Kind.DateTime };
                case 0x28: return new SqlType { Kind = Kind.DateTime };
                // For time, datetime2 and datetimeoffset, the scale byte the client sends is
                // discarded and scale 7 is assumed in its place, unlike SQL Server, which reads
                // the value at the declared scale.
                case 0x29: case 0x2A: case 0x2B: r.ReadByte(); return new SqlType { Kind = Kind.DateTime, Scale = 7 };
                case 0x24: r.ReadByte(); return new SqlType { Kind = Kind.Guid };
                case 0xE7: case 0xEF: case 0xA7: case 0xAF:
                    { int len = r.ReadUInt16(); r.ReadBytes(5); bool uni = tds == 0xE7 || tds == 0xEF; return new SqlType { Kind = uni ? Kind.NVarChar : Kind.VarChar, Length = len == 0xFFFF ? -1 : uni ? len / 2 : len }; }
                case 0xA5: case 0xAD: { int len = r.ReadUInt16(); return new SqlType { Kind = Kind.VarBinary, Length = len == 0xFFFF ? -1 : len }; }
                case 0x63: case 0x23: r.ReadInt32(); r.ReadBytes(5); return new SqlType { Kind = tds == 0x63 ? Kind.NVarChar : Kind.VarChar, Length = -1 };
                case 0x22: r.ReadInt32(); return new SqlType { Kind = Kind.VarBinary, Length = -1 };
                case 0xF1: r.ReadByte(); return new SqlType { Kind = Kind.NVarChar, Length = -1 };
                // Other parameter types, such as table-valued parameters or sql_variant, which SQL
                // Server accepts, are rejected here by throwing.
                default: throw new InvalidDataException("TDS type 0x" + tds.ToString("X2") + " is not supported");
            }
        }

        static object ReadValue(BinaryReader r, byte tds, SqlType t)
        {
            byte[] bytes;
            if (t.IsMax && (tds == 0xE7 || tds == 0xA7 || tds == 0xA5 || tds == 0xF1)) bytes = ReadPlp(r);
            else if (tds == 0x63 || tds == 0x23 || tds == 0x22) { int n = r.ReadInt32(); bytes = n < 0 ? null : r.ReadBytes(n); }
            else if (tds == 0xE7 || tds == 0xEF || tds == 0xA7 || tds == 0xAF || tds == 0xA5 || tds == 0xAD) { int n = r.ReadUInt16(); bytes = n == 0xFFFF ? null : r.ReadBytes(n); }
            else if (tds == 0x38 || tds == 0x7F || tds == 0x34 || tds == 0x30 || tds == 0x32) bytes = r.ReadBytes(tds == 0x38 ? 4 : tds == 0x7F ? 8 : tds == 0x34 ? 2 : 1);
            else { int n = r.ReadByte(); bytes = n == 0 ? null : r.ReadBytes(n); }
            if (bytes == null) return null;
            switch (tds)
            {
                case 0xE7: case 0xEF: case 0x63: case 0xF1: return Encoding.Unicode.GetString(bytes);
                case 0xA7: case 0xAF: case 0x23: return Latin.GetString(bytes);
                case 0xA5: case 0xAD: case 0x22: return bytes;
                case 0x24: return new Guid(bytes);
                case 0x68: case 0x32: return bytes[0] != 0;
                case 0x6D: return bytes.Length == 4 ? BitConverter.ToSingle(bytes, 0) : BitConverter.ToDouble(bytes, 0);
                case 0x6E: return (bytes.Length == 4 ? BitConverter.ToInt32(bytes, 0) : ((long)BitConverter.ToInt32(bytes, 0) << 32) | BitConverter.ToUInt32(bytes, 4)) / 10000m;
                case 0x6F:
                    if (bytes.Length == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2));
                    return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytes, 4) * 10 / 3.0));
                case 0x6A: case 0x6C:
                    {
                        var mag = new BigInteger(bytes.Skip(1).Concat(new byte[] { 0 }).ToArray());
                        var v = decimal.Parse(mag.ToString(), CultureInfo.InvariantCulture) / (decimal)Math.Pow(10, t.Scale);
                        return bytes[0] == 1 ? v : -v;
                    }
                // For datetimeoffset, only the UTC time and date are decoded, and the trailing
                // offset bytes are ignored, so the value loses its offset, unlike SQL Server,
                // which keeps it.
                case 0x28: case 0x2A: case 0x2B:
                    {
                        int tl = tds == 0x28 ? 0 : t.Scale <= 2 ? 3 : t.Scale <= 4 ? 4 : 5;
                        long units = 0; for (int i = tl - 1; i >= 0; i--) units = (units << 8) | bytes[i];
                        int days = bytes[tl] | (bytes[tl + 1] << 8) | (bytes[tl + 2] << 16);
                        return new DateTime(1, 1, 1).AddDays(days).AddTicks(units * (long)Math.Pow(10, 7 - t.Scale));
                    }
                // A time parameter becomes a DateTime on 1 January 1900 rather than a time of day.
                case 0x29: { long units = 0; for (int i = bytes.Length - 1; i >= 0; i--) units = (units << 8) | bytes[i]; return new DateTime(1900, 1, 1).AddTicks(units * (long)Math.Pow(10, 7 - t.Scale)); }
                default: // integers
                    long x = 0; for (int i = bytes.Length - 1; i >= 0; i--) x = (x << 8) | bytes[i];
                    return bytes.Length == 1 ? x : bytes.Length == 2 ? (short)x : bytes.Length == 4 ? (int)x : x;
            }
        }

        static byte[] ReadPlp(BinaryReader r)
        {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue) return null;
            var m = new MemoryStream();
            for (int n; (n = r.ReadInt32()) != 0;) m.Write(r.ReadBytes(n), 0, n);
            return m.ToArray();
        }

        void WriteTypeInfo(SqlType t)
        {
            switch (t.Kind)
            {
                case Kind.Int: w.Write((byte)0x26); w.Write((byte)4); break;
                case Kind.BigInt: w.Write((byte)0x26); w.Write((byte)8); break;
                case Kind.SmallInt: w.Write((byte)0x26); w.Write((byte)2); break;
                case Kind.TinyInt: w.Write((byte)0x26); w.Write((byte)1); break;
                case Kind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                case Kind.Decimal: w.Write((byte)0x6A); w.Write((byte)17); w.Write(t.Precision); w.Write(t.Scale); break;
                case Kind.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                // Every DateTime kind goes back as the 8-byte datetime type, rounded to 1/300
                // second by WriteValue, including values read as datetime2, time or
                // datetimeoffset. SQL Server instead returns them in their own types at full
                // precision.
                case Kind.DateTime: w.Write((byte)0x6F); w.Write((byte)8); break;
                case Kind.Guid: w.Write((byte)0x24); w.Write((byte)16); break;
                // Output and column strings are always described with the fixed Latin1 collation,
                // whatever collation the data had.
                case Kind.NVarChar: w.Write((byte)0xE7); w.Write((ushort)(t.IsMax ? 0xFFFF : t.Length * 2)); w.Write(Collation); break;
                case Kind.VarChar: w.Write((byte)0xA7); w.Write((ushort)(t.IsMax ? 0xFFFF : t.Length)); w.Write(Collation); break;
                case Kind.VarBinary: w.Write((byte)0xA5); w.Write((ushort)(t.IsMax ? 0xFFFF : t.Length)); break;
            }
        }

        void WriteValue(SqlType t, object v)
        {
            switch (t.Kind)
            {
                case Kind.Int: case Kind.BigInt: case Kind.SmallInt: case Kind.TinyInt:
                    {
                        int n = t.Kind == Kind.BigInt ? 8 : t.Kind == Kind.Int ? 4 : t.Kind == Kind.SmallInt ? 2 : 1;
                        if (v == null) { w.Write((byte)0); return; }
                        w.Write((byte)n); w.Write(BitConverter.GetBytes(Convert.ToInt64(v)), 0, n); return;
                    }
                case Kind.Bit: if (v == null) w.Write((byte)0); else { w.Write((byte)1); w.Write((byte)((bool)v ? 1 : 0)); } return;
                case Kind.Float: if (v == null) w.Write((byte)0); else { w.Write((byte)8); w.Write((double)v); } return;
                case Kind.Guid: if (v == null) w.Write((byte)0); else { w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); } return;
                case Kind.Decimal:
                    {
                        if (v == null) { w.Write((byte)0); return; }
                        var d = (decimal)v; var mag = BigInteger.Parse(Math.Abs(d).ToString("F" + t.Scale, CultureInfo.InvariantCulture).Replace(".", ""), CultureInfo.InvariantCulture).ToByteArray();
                        var b = new byte[16]; Array.Copy(mag, b, Math.Min(16, mag.Length));
                        w.Write((byte)17); w.Write((byte)(d < 0 ? 0 : 1)); w.Write(b); return;
                    }
                case Kind.DateTime:
                    {
                        if (v == null) { w.Write((byte)0); return; }
                        var d = (DateTime)v; int days = (d.Date - new DateTime(1900, 1, 1)).Days;
                        long t300 = (long)Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                        if (t300 >= 25920000) { days++; t300 = 0; }
                        w.Write((byte)8); w.Write(days); w.Write((uint)t300); return;
                    }
                default:
                    {
                        byte[] b = v == null ? null : v is byte[] bin ? bin : t.Kind == Kind.VarChar ? Latin.GetBytes((string)v) : Encoding.Unicode.GetBytes((string)v);
                        if (t.IsMax)
                        {
                            if (b == null) { w.Write(ulong.MaxValue); return; }
                            w.Write((ulong)b.Length); if (b.Length > 0) { w.Write(b.Length); w.Write(b); } w.Write(0); return;
                        }
                        if (b == null) { w.Write((ushort)0xFFFF); return; }
                        w.Write((ushort)b.Length); w.Write(b); return;
                    }
            }
        }

        // COLMETADATA, then in browse mode (KeyInfo) TABNAME and COLINFO, then the rows.
        void Result(ResultSet rs)
        {
            w.Write((byte)0x81); w.Write((ushort)rs.Columns.Count);
            foreach (var c in rs.Columns)
            {
                // The updatable bits in these flags reflect only whether a column has a source
                // table or is an identity, not actual permissions.
                w.Write(0); w.Write((ushort)(1 | (c.Identity ? 0x10 : c.Table != null ? 0x08 : 0))); // always nullable: the variable-length (N) forms are sent
                WriteTypeInfo(c.Type); w.Write(BVarChar(c.Name));
            }
            if (rs.Browse)
            {
                var tables = rs.Columns.Where(c => c.Table != null).Select(c => c.Table).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                var tn = new MemoryStream(); var tw = new BinaryWriter(tn);
                foreach (var t in tables) { tw.Write((byte)1); tw.Write((ushort)t.Length); tw.Write(Encoding.Unicode.GetBytes(t)); }
                w.Write((byte)0xA4); w.Write((ushort)tn.Length); w.Write(tn.ToArray());
                var ci = new MemoryStream(); var cw = new BinaryWriter(ci);
                for (int i = 0; i < rs.Columns.Count; i++)
                {
                    var c = rs.Columns[i]; int tnum = c.Table == null ? 0 : tables.FindIndex(x => x.Equals(c.Table, StringComparison.OrdinalIgnoreCase)) + 1;
                    bool different = c.Table != null && !c.Name.Equals(c.BaseName, StringComparison.Ordinal);
                    cw.Write((byte)(i + 1)); cw.Write((byte)tnum); cw.Write((byte)((c.Table == null ? 4 : 0) | (c.Key ? 8 : 0) | (different ? 0x20 : 0)));
                    if (different) cw.Write(BVarChar(c.BaseName));
                }
                w.Write((byte)0xA5); w.Write((ushort)ci.Length); w.Write(ci.ToArray());
            }
            foreach (var row in rs.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < row.Length; i++) WriteValue(rs.Columns[i].Type, row[i]);
            }
        }
    }
}
