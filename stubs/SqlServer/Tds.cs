// TDS 7.4 for the SQL Server stand-in (see Program.cs): one client connection, its packets, and the
// token stream written back (login acknowledgement, result sets, row counts, errors).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>Serves one TDS client: prelogin, login, SQL batches and RPC calls, until the client hangs up.</summary>
    class TdsSession
    {
        readonly Stream net;
        readonly Engine engine;
        readonly Session session = new Session();
        int packetSize = 4096;

        public TdsSession(Stream net, Engine engine)
        {
            this.net = net;
            this.engine = engine;
        }

        public void Run()
        {
            while (true)
            {
                byte type, status;
                byte[] msg = ReadMessage(out type, out status);
                if (msg == null) return;
                // RESETCONNECTION / RESETCONNECTIONSKIPTRAN: a pooled connection is being reused.
                if ((status & 0x18) != 0) session.Reset();
                switch (type)
                {
                    case 0x12: Send(PreloginReply()); break;
                    case 0x10: if (!Login(msg)) return; break;
                    case 0x01: Batch(msg); break;
                    case 0x03: Rpc(msg); break;
                    case 0x06: { var w = new TokenWriter(); w.Done(0xFD, 0x20, 0, 0); Send(w.ToArray()); break; }
                    // Any other message type ends the session here, including the transaction
                    // manager request that SqlClient sends for BeginTransaction. SQL Server
                    // answers such requests.
                    default: return;
                }
            }
        }

        byte[] ReadMessage(out byte type, out byte status)
        {
            type = status = 0;
            var body = new MemoryStream();
            byte[] head = new byte[8];
            bool first = true;
            while (true)
            {
                if (!ReadFully(head, 8)) return null;
                if (first) { type = head[0]; status = head[1]; first = false; }
                int len = (head[2] << 8) | head[3];
                byte[] part = new byte[len - 8];
                if (!ReadFully(part, part.Length)) return null;
                body.Write(part, 0, part.Length);
                if ((head[1] & 0x01) != 0) return body.ToArray();
            }
        }

        bool ReadFully(byte[] buf, int count)
        {
            int got = 0;
            while (got < count)
            {
                int n = net.Read(buf, got, count - got);
                if (n <= 0) return false;
                got += n;
            }
            return true;
        }

        void Send(byte[] data)
        {
            int max = packetSize - 8, pos = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - pos);
                bool last = pos + n >= data.Length;
                byte[] p = new byte[n + 8];
                p[0] = 0x04; p[1] = (byte)(last ? 1 : 0);
                p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
                // The SPID bytes 4 and 5 are left 0 in every packet, where SQL Server fills in the
                // session's id.
                p[6] = id++;
                Buffer.BlockCopy(data, pos, p, 8, n);
                net.Write(p, 0, p.Length);
                pos += n;
            } while (pos < data.Length);
            net.Flush();
        }

        static byte[] PreloginReply()
        {
            // Options VERSION, ENCRYPTION (not supported: no TLS), INSTOPT, THREADID, MARS, then their data.
            byte[][] data = { new byte[] { 14, 0, 0x03, 0xE8, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            var ms = new MemoryStream();
            int offset = data.Length * 5 + 1;
            for (int i = 0; i < data.Length; i++)
            {
                ms.WriteByte((byte)i);
                ms.WriteByte((byte)(offset >> 8)); ms.WriteByte((byte)offset);
                ms.WriteByte(0); ms.WriteByte((byte)data[i].Length);
                offset += data[i].Length;
            }
            ms.WriteByte(0xFF);
            foreach (var d in data) ms.Write(d, 0, d.Length);
            return ms.ToArray();
        }

        /// <summary>LOGIN7: takes the packet size, user and database; the password is not looked at.</summary>
        bool Login(byte[] m)
        {
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            // Any user name is accepted. SQL Server fails the login with error 18456 for a login
            // it does not know.
            session.User = LoginString(m, 40);
            string db = LoginString(m, 68);
            var w = new TokenWriter();
            if (db.Length == 0) db = "master";
            string found = engine.DatabaseName(db);
            if (found == null)
            {
                w.Error(4060, 11, 1, "Cannot open database \"" + db + "\" requested by the login. The login failed.");
                w.Error(18456, 14, 1, "Login failed for user '" + session.User + "'.");
                w.Done(0xFD, 0x02, 0, 0);
                Send(w.ToArray());
                return false;
            }
            session.LoginDb = session.Db = found;
            // Only the database, collation and packet-size changes are sent. The language change
            // and the informational messages 5701 and 5703 that SQL Server sends at login are left
            // out.
            w.EnvChange(1, found, "master");
            w.EnvChangeCollation(TokenWriter.Collation);
            w.LoginAck();
            w.EnvChange(4, packetSize.ToString(), packetSize.ToString());
            w.Done(0xFD, 0, 0, 0);
            Send(w.ToArray());
            return true;
        }

        static string LoginString(byte[] m, int at)
        {
            int off = BitConverter.ToUInt16(m, at), len = BitConverter.ToUInt16(m, at + 2);
            return Encoding.Unicode.GetString(m, off, len * 2);
        }

        void Batch(byte[] m)
        {
            int headers = BitConverter.ToInt32(m, 0);
            string sql = Encoding.Unicode.GetString(m, headers, m.Length - headers);
            Reply(sql, null, false);
        }

        void Rpc(byte[] m)
        {
            var r = new BinaryReader(new MemoryStream(m), Encoding.Unicode);
            r.ReadBytes(r.ReadInt32() - 4);
            ushort nameLen = r.ReadUInt16();
            string proc = nameLen == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : new string(r.ReadChars(nameLen));
            r.ReadUInt16();
            var pars = new List<KeyValuePair<string, object>>();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string name = new string(r.ReadChars(r.ReadByte()));
                r.ReadByte();
                pars.Add(new KeyValuePair<string, object>(name, ReadValue(r)));
            }
            // SqlClient sends a command with parameters as sp_executesql: the statement, the declarations, the values.
            if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || pars.Count < 1)
            {
                // Every procedure other than sp_executesql gets error 2812 here, whether named or
                // given by another procedure id. SQL Server would run it.
                var w = new TokenWriter();
                w.Error(2812, 16, 1, "Could not find stored procedure '" + proc + "'.");
                w.Done(0xFE, 0x02, 0, 0);
                Send(w.ToArray());
                return;
            }
            var named = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            for (int i = 2; i < pars.Count; i++) named[pars[i].Key] = pars[i].Value;
            string sql = Convert.ToString(pars[0].Value);
            Reply(sql, named, true);
        }

        /// <summary>Runs the statements and writes their results; an error ends the batch like a batch-aborting error.</summary>
        void Reply(string sql, Dictionary<string, object> pars, bool rpc)
        {
            var results = new List<StmtResult>();
            SqlFault fault = null;
            var saved = (Session)session.Clone();
            try { engine.Execute(session, sql, pars, results); }
            catch (SqlFault f) { fault = f; }
            catch (Exception e) { fault = new SqlFault(50000, 16, e.Message); }
            if (rpc)
            {
                // SET options and USE inside sp_executesql last until it returns, as in SQL Server.
                if (saved.Db != session.Db && results.Count > 0) { results[results.Count - 1].NewDatabase = saved.Db; results[results.Count - 1].OldDatabase = session.Db; }
                session.Restore(saved);
            }
            if (Program.Trace)
                Console.WriteLine("[" + session.Db + "] " + (rpc ? "RPC " : "") + sql.Trim() + (pars != null && pars.Count > 0 ? "  {" + string.Join(", ", ParamText(pars)) + "}" : "") + (fault != null ? "  => error " + fault.Number + ": " + fault.Message : ""));
            var w = new TokenWriter();
            byte done = rpc ? (byte)0xFF : (byte)0xFD;
            for (int i = 0; i < results.Count; i++)
            {
                var res = results[i];
                if (res.NewDatabase != null) w.EnvChange(1, res.NewDatabase, res.OldDatabase);
                if (res.Rows != null) w.ResultSet(res.Rows, res.Browse);
                bool more = rpc || fault != null || i < results.Count - 1;
                ushort status = (ushort)((more ? 0x01 : 0) | (res.Count >= 0 ? 0x10 : 0));
                w.Done(done, status, res.CurCmd, Math.Max(0, res.Count));
            }
            if (fault != null)
            {
                w.Error(fault.Number, fault.Class, 1, fault.Message);
                if (!rpc) w.Done(0xFD, 0x02, 0, 0);
            }
            else if (!rpc && results.Count == 0) w.Done(0xFD, 0, 0, 0);
            if (rpc)
            {
                // No RETURNVALUE token follows, so no OUTPUT parameter value is sent back. SQL
                // Server returns each one after the return status.
                w.ReturnStatus(0);
                w.Done(0xFE, (ushort)(fault != null ? 0x02 : 0), 0, 0);
            }
            Send(w.ToArray());
        }

        static IEnumerable<string> ParamText(Dictionary<string, object> pars)
        {
            foreach (var p in pars) yield return p.Key + "=" + (p.Value is DBNull ? "NULL" : p.Value + ":" + p.Value.GetType().Name);
        }

        /// <summary>Reads one RPC parameter's TYPE_INFO and value (the types SqlClient sends for the program's
        /// values: int, bit, float/real, datetime, decimal, nvarchar) into a CLR value, DBNull for NULL.</summary>
        static object ReadValue(BinaryReader r)
        {
            byte t = r.ReadByte();
            switch (t)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F:
                    {
                        r.ReadByte();
                        int len = r.ReadByte();
                        if (len == 0) return DBNull.Value;
                        if (t == 0x26) return len == 1 ? r.ReadByte() : len == 2 ? r.ReadInt16() : len == 4 ? r.ReadInt32() : r.ReadInt64();
                        if (t == 0x68) return r.ReadByte() != 0;
                        if (t == 0x6D) return len == 4 ? (object)r.ReadSingle() : r.ReadDouble();
                        int days = r.ReadInt32();
                        uint ticks = r.ReadUInt32();
                        return new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks * (TimeSpan.TicksPerSecond / 300.0)));
                    }
                case 0x6A: case 0x6C:
                    {
                        r.ReadByte();
                        r.ReadByte();
                        byte scale = r.ReadByte();
                        int len = r.ReadByte();
                        if (len == 0) return DBNull.Value;
                        bool positive = r.ReadByte() == 1;
                        byte[] mag = new byte[16];
                        r.Read(mag, 0, len - 1);
                        return new decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), !positive, scale);
                    }
                case 0xE7:
                    {
                        int max = r.ReadUInt16();
                        r.ReadBytes(5);
                        byte[] bytes;
                        if (max == 0xFFFF) bytes = ReadPlp(r);
                        else { int len = r.ReadUInt16(); bytes = len == 0xFFFF ? null : r.ReadBytes(len); }
                        return bytes == null ? (object)DBNull.Value : Encoding.Unicode.GetString(bytes);
                    }
                default: throw new SqlFault(8009, 16, "The incoming parameter type 0x" + t.ToString("X2") + " is not supported by the stand-in.");
            }
        }

        static byte[] ReadPlp(BinaryReader r)
        {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (uint n = r.ReadUInt32(); n != 0; n = r.ReadUInt32()) ms.Write(r.ReadBytes((int)n), 0, (int)n);
            return ms.ToArray();
        }
    }

    /// <summary>Builds a TDS token stream.</summary>
    class TokenWriter
    {
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        readonly MemoryStream ms = new MemoryStream();
        readonly BinaryWriter w;

        public TokenWriter() { w = new BinaryWriter(ms, Encoding.Unicode); }

        public byte[] ToArray() { w.Flush(); return ms.ToArray(); }

        void BVarchar(BinaryWriter b, string s) { b.Write((byte)s.Length); b.Write(Encoding.Unicode.GetBytes(s)); }

        void UsVarchar(BinaryWriter b, string s) { b.Write((ushort)s.Length); b.Write(Encoding.Unicode.GetBytes(s)); }

        /// <summary>Writes a token whose body starts with a USHORT length.</summary>
        void Sized(byte token, Action<BinaryWriter> body)
        {
            var inner = new MemoryStream();
            var b = new BinaryWriter(inner, Encoding.Unicode);
            body(b);
            b.Flush();
            w.Write(token);
            w.Write((ushort)inner.Length);
            w.Write(inner.ToArray());
        }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            Sized(0xE3, b => { b.Write(type); BVarchar(b, newValue); BVarchar(b, oldValue); });
        }

        public void EnvChangeCollation(byte[] collation)
        {
            Sized(0xE3, b => { b.Write((byte)7); b.Write((byte)collation.Length); b.Write(collation); b.Write((byte)0); });
        }

        public void LoginAck()
        {
            Sized(0xAD, b =>
            {
                b.Write((byte)1);
                b.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
                BVarchar(b, "Microsoft SQL Server");
                b.Write(new byte[] { 14, 0, 0x03, 0xE8 });
            });
        }

        public void Error(int number, byte cls, byte state, string message)
        {
            Sized(0xAA, b =>
            {
                b.Write(number); b.Write(state); b.Write(cls);
                UsVarchar(b, message);
                BVarchar(b, Environment.MachineName);
                BVarchar(b, "");
                // The line number is always 1, where SQL Server gives the line of the batch on
                // which the error arose.
                b.Write(1);
            });
        }

        public void Done(byte token, ushort status, ushort curCmd, long count)
        {
            w.Write(token); w.Write(status); w.Write(curCmd); w.Write(count);
        }

        public void ReturnStatus(int value) { w.Write((byte)0x79); w.Write(value); }

        /// <summary>COLMETADATA, in browse mode TABNAME and COLINFO, then one ROW token a row.</summary>
        public void ResultSet(Rowset rs, bool browse)
        {
            var cols = rs.Columns;
            w.Write((byte)0x81);
            w.Write((ushort)cols.Count);
            foreach (var c in cols)
            {
                w.Write(0u);
                ushort flags = (ushort)((c.Nullable ? 1 : 0) | (c.Identity || c.BaseTable == null ? 0 : 0x08) | (c.Identity ? 0x10 : 0) | (c.Key ? 0x4000 : 0));
                w.Write(flags);
                var t = c.Type;
                bool fixedLen = !c.Nullable;
                switch (t.Kind)
                {
                    // A NOT NULL int, bit, float or datetime column goes as the fixed-length type, as SQL Server sends it.
                    case TypeKind.Int: if (fixedLen) w.Write(t.Size == 4 ? (byte)0x38 : (byte)0x7F); else { w.Write((byte)0x26); w.Write((byte)t.Size); } break;
                    case TypeKind.Bit: if (fixedLen) w.Write((byte)0x32); else { w.Write((byte)0x68); w.Write((byte)1); } break;
                    case TypeKind.Decimal: w.Write(t.Name == "decimal" ? (byte)0x6A : (byte)0x6C); w.Write((byte)t.Size); w.Write((byte)t.Precision); w.Write((byte)t.Scale); break;
                    case TypeKind.Float: if (fixedLen) w.Write(t.Size == 4 ? (byte)0x3B : (byte)0x3E); else { w.Write((byte)0x6D); w.Write((byte)t.Size); } break;
                    case TypeKind.DateTime: if (fixedLen) w.Write((byte)0x3D); else { w.Write((byte)0x6F); w.Write((byte)8); } break;
                    // Every string column, char, varchar and text included, goes out as nvarchar,
                    // or as nvarchar(max) past 4000 characters or without a length. SQL Server
                    // sends each with its own type.
                    default: w.Write((byte)0xE7); w.Write(t.Length < 0 || t.Length > 4000 ? (ushort)0xFFFF : (ushort)(Math.Max(1, t.Length) * 2)); w.Write(Collation); break;
                }
                BVarchar(w, c.Name);
            }
            var tables = new List<string>();
            if (browse)
            {
                foreach (var c in cols) if (c.BaseTable != null && !tables.Contains(c.BaseTable)) tables.Add(c.BaseTable);
                Sized(0xA4, b => { foreach (var tn in tables) { b.Write((byte)1); UsVarchar(b, tn); } });
                Sized(0xA5, b =>
                {
                    for (int i = 0; i < cols.Count; i++)
                    {
                        var c = cols[i];
                        bool different = c.BaseColumn != null && c.BaseColumn != c.Name;
                        b.Write((byte)(i + 1));
                        b.Write((byte)(c.BaseTable == null ? 0 : tables.IndexOf(c.BaseTable) + 1));
                        b.Write((byte)((c.BaseTable == null ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (different ? 0x20 : 0)));
                        if (different) BVarchar(b, c.BaseColumn);
                    }
                });
            }
            foreach (var row in rs.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < cols.Count; i++) WriteValue(cols[i].Type, row[i], !cols[i].Nullable);
            }
        }

        void WriteValue(SqlType t, object v, bool fixedLen)
        {
            bool isNull = v == null || v is DBNull;
            switch (t.Kind)
            {
                case TypeKind.Int:
                    if (isNull) { w.Write((byte)0); return; }
                    if (!fixedLen) w.Write((byte)t.Size);
                    long l = Convert.ToInt64(v);
                    if (t.Size == 4) w.Write((int)l); else w.Write(l);
                    return;
                case TypeKind.Bit:
                    if (isNull) { w.Write((byte)0); return; }
                    if (!fixedLen) w.Write((byte)1);
                    w.Write((byte)((bool)v ? 1 : 0));
                    return;
                case TypeKind.Decimal:
                    {
                        if (isNull) { w.Write((byte)0); return; }
                        decimal d = Math.Round((decimal)v, t.Scale, MidpointRounding.AwayFromZero);
                        bool negative = d < 0;
                        decimal whole = decimal.Truncate(Math.Abs(d) * Pow10(t.Scale));
                        int[] bits = decimal.GetBits(whole);
                        w.Write((byte)t.Size);
                        w.Write((byte)(negative ? 0 : 1));
                        byte[] mag = new byte[16];
                        Buffer.BlockCopy(bits, 0, mag, 0, 12);
                        w.Write(mag, 0, t.Size - 1);
                        return;
                    }
                case TypeKind.Float:
                    if (isNull) { w.Write((byte)0); return; }
                    if (!fixedLen) w.Write((byte)t.Size);
                    if (t.Size == 4) w.Write((float)(double)v); else w.Write((double)v);
                    return;
                case TypeKind.DateTime:
                    {
                        if (isNull) { w.Write((byte)0); return; }
                        DateTime dt = (DateTime)v;
                        long t300 = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                        if (!fixedLen) w.Write((byte)8);
                        w.Write((int)(dt.Date - new DateTime(1900, 1, 1)).TotalDays);
                        w.Write((uint)t300);
                        return;
                    }
                default:
                    {
                        bool plp = t.Length < 0 || t.Length > 4000;
                        if (isNull) { if (plp) w.Write(ulong.MaxValue); else w.Write((ushort)0xFFFF); return; }
                        byte[] bytes = Encoding.Unicode.GetBytes((string)v);
                        if (!plp) { w.Write((ushort)bytes.Length); w.Write(bytes); return; }
                        w.Write((ulong)bytes.Length);
                        if (bytes.Length > 0) { w.Write((uint)bytes.Length); w.Write(bytes); }
                        w.Write(0u);
                        return;
                    }
            }
        }

        static decimal Pow10(int n) { decimal p = 1; for (int i = 0; i < n; i++) p *= 10; return p; }
    }
}
