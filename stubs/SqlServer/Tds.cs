// Stands in for Microsoft SQL Server: the TDS 7.4 wire protocol (packets, tokens, value encodings)
// as far as Mono's System.Data.SqlClient uses it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace SqlServer
{
    /// <summary>Kinds of column/parameter values sent to the client.</summary>
    public enum TdsKind { Int, SmallInt, TinyInt, BigInt, Bit, Money, Decimal, Float, Real, DateTime, NVarChar, VarBinary, Guid }

    /// <summary>Type of a result column, output parameter or variable.</summary>
    public class TdsType
    {
        public TdsKind Kind;
        public byte Precision = 18, Scale;
        public int MaxLen = 4000;   // characters (nvarchar) or bytes (varbinary); -1 = max
        public bool Long;           // varchar(max)/text: sent as PLP
        public TdsType(TdsKind k) { Kind = k; }
        public TdsType Clone() { return (TdsType)MemberwiseClone(); }

        /// <summary>Maps a SQL type name (int, varchar(50), decimal(10,2), ...) to a TdsType; null when unknown.</summary>
        public static TdsType FromName(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            string n = name.Trim().ToLowerInvariant().Replace("[", "").Replace("]", "");
            int p = n.IndexOf('(');
            string args = p >= 0 ? n.Substring(p + 1).TrimEnd(')', ' ') : null;
            string b = (p >= 0 ? n.Substring(0, p) : n).Trim();
            if (b.StartsWith("dbo.")) b = b.Substring(4);
            TdsType t;
            // Besides real type names, this also accepts boolean, string, clob and blob, which SQL
            // Server has no type names for, and it gives null for an unknown name where SQL Server
            // raises an error.
            switch (b)
            {
                case "int": case "integer": case "int identity": return new TdsType(TdsKind.Int);
                case "smallint": return new TdsType(TdsKind.SmallInt);
                case "tinyint": return new TdsType(TdsKind.TinyInt);
                case "bigint": return new TdsType(TdsKind.BigInt);
                case "bit": case "boolean": return new TdsType(TdsKind.Bit);
                case "money": case "smallmoney": return new TdsType(TdsKind.Money);
                case "decimal": case "numeric":
                    t = new TdsType(TdsKind.Decimal);
                    if (args != null)
                    {
                        string[] a = args.Split(',');
                        byte.TryParse(a[0].Trim(), out t.Precision);
                        if (a.Length > 1) byte.TryParse(a[1].Trim(), out t.Scale);
                        if (t.Precision == 0 || t.Precision > 38) t.Precision = 38;
                    }
                    return t;
                case "float": case "double": case "double precision": return new TdsType(TdsKind.Float);
                case "real": return new TdsType(TdsKind.Real);
                case "datetime": case "smalldatetime": case "date": case "datetime2": case "time": case "datetimeoffset":
                    return new TdsType(TdsKind.DateTime);
                case "char": case "varchar": case "nchar": case "nvarchar": case "sysname": case "text": case "ntext":
                case "xml": case "character": case "varying": case "string": case "clob":
                    t = new TdsType(TdsKind.NVarChar);
                    if (b == "text" || b == "ntext" || b == "xml") { t.Long = true; t.MaxLen = -1; }
                    else if (args != null)
                    {
                        int len;
                        // A length over 4000 or one that does not parse becomes max here. SQL
                        // Server instead rejects an nvarchar length above 4000 or an invalid
                        // length, and allows varchar up to 8000.
                        if (args.Trim() == "max" || !int.TryParse(args.Trim(), out len) || len > 4000) { t.Long = true; t.MaxLen = -1; }
                        else t.MaxLen = Math.Max(1, len);
                    }
                    else t.MaxLen = 4000;
                    return t;
                case "varbinary": case "binary": case "image": case "timestamp": case "rowversion": case "blob":
                    t = new TdsType(TdsKind.VarBinary);
                    if (b == "image") { t.Long = true; t.MaxLen = -1; }
                    else if (args != null)
                    {
                        int len;
                        if (args.Trim() == "max" || !int.TryParse(args.Trim(), out len) || len > 8000) { t.Long = true; t.MaxLen = -1; }
                        else t.MaxLen = len;
                    }
                    else t.MaxLen = 8000;
                    return t;
                case "uniqueidentifier": case "guid": return new TdsType(TdsKind.Guid);
            }
            return null;
        }

        public bool IsString { get { return Kind == TdsKind.NVarChar; } }
    }

    /// <summary>Reads and writes TDS packets on one socket.</summary>
    public class TdsStream
    {
        readonly Stream s;
        public int PacketSize = 4096;
        public byte LastStatus;
        public TdsStream(Stream stream) { s = stream; }

        static void ReadFull(Stream s, byte[] b, int off, int n)
        {
            while (n > 0)
            {
                int r = s.Read(b, off, n);
                if (r <= 0) throw new EndOfStreamException();
                off += r; n -= r;
            }
        }

        /// <summary>Reads one whole message (all packets up to end-of-message). Returns its type.</summary>
        public byte ReadMessage(out byte[] data)
        {
            var ms = new MemoryStream();
            byte type = 0;
            byte[] h = new byte[8];
            bool first = true;
            while (true)
            {
                ReadFull(s, h, 0, 8);
                if (first) { type = h[0]; LastStatus = h[1]; first = false; }
                int len = (h[2] << 8) | h[3];
                byte[] body = new byte[len - 8];
                ReadFull(s, body, 0, body.Length);
                ms.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) break;
            }
            data = ms.ToArray();
            return type;
        }

        public void WriteMessage(byte type, byte[] data)
        {
            int max = PacketSize - 8;
            int off = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - off);
                bool last = off + n >= data.Length;
                byte[] p = new byte[n + 8];
                p[0] = type; p[1] = (byte)(last ? 1 : 0);
                p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
                // Bytes 4-5 (the SPID) and byte 7 stay zero, whereas SQL Server puts the session's
                // SPID in each packet header it sends.
                p[6] = id++;
                Buffer.BlockCopy(data, off, p, 8, n);
                s.Write(p, 0, p.Length);
                off += n;
            } while (off < data.Length);
            s.Flush();
        }
    }

    /// <summary>Little-endian reader over a message body.</summary>
    public class TdsReader
    {
        public byte[] B; public int P;
        public TdsReader(byte[] b, int p = 0) { B = b; P = p; }
        public bool Eof { get { return P >= B.Length; } }
        public byte U8() { return B[P++]; }
        public ushort U16() { ushort v = BitConverter.ToUInt16(B, P); P += 2; return v; }
        public int I32() { int v = BitConverter.ToInt32(B, P); P += 4; return v; }
        public uint U32() { uint v = BitConverter.ToUInt32(B, P); P += 4; return v; }
        public long I64() { long v = BitConverter.ToInt64(B, P); P += 8; return v; }
        public byte[] Bytes(int n) { byte[] r = new byte[n]; Buffer.BlockCopy(B, P, r, 0, n); P += n; return r; }
        public string UStr(int chars) { string r = Encoding.Unicode.GetString(B, P, chars * 2); P += chars * 2; return r; }
        public string BVarChar() { return UStr(U8()); }
        public void SkipAllHeaders()
        {
            if (B.Length - P < 4) return;
            int total = BitConverter.ToInt32(B, P);
            if (total >= 4 && total <= B.Length - P) P += total;
        }
        public byte[] Plp()
        {
            ulong total = BitConverter.ToUInt64(B, P); P += 8;
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            while (true)
            {
                int n = I32();
                if (n == 0) break;
                ms.Write(B, P, n); P += n;
            }
            return ms.ToArray();
        }
    }

    /// <summary>Builds a token stream response.</summary>
    public class TdsWriter
    {
        public MemoryStream M = new MemoryStream();
        public void U8(int v) { M.WriteByte((byte)v); }
        public void U16(int v) { U8(v); U8(v >> 8); }
        public void I32(int v) { var b = BitConverter.GetBytes(v); M.Write(b, 0, 4); }
        public void I64(long v) { var b = BitConverter.GetBytes(v); M.Write(b, 0, 8); }
        public void Raw(byte[] b) { M.Write(b, 0, b.Length); }
        public void BVarChar(string s) { s = s ?? ""; if (s.Length > 255) s = s.Substring(0, 255); U8(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
        public void USVarChar(string s) { s = s ?? ""; if (s.Length > 32000) s = s.Substring(0, 32000); U16(s.Length); Raw(Encoding.Unicode.GetBytes(s)); }
        public byte[] ToArray() { return M.ToArray(); }
        public long Length { get { return M.Length; } }

        // Collation Latin1_General_CI_AS / SQL_Latin1_General_CP1_CI_AS
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        public void EnvChange(byte type, string newV, string oldV)
        {
            var t = new TdsWriter();
            t.U8(type); t.BVarChar(newV); t.BVarChar(oldV);
            U8(0xE3); U16((int)t.Length); Raw(t.ToArray());
        }
        public void EnvChangeBytes(byte type, byte[] newV, byte[] oldV)
        {
            var t = new TdsWriter();
            t.U8(type); t.U8(newV.Length); t.Raw(newV); t.U8(oldV.Length); t.Raw(oldV);
            U8(0xE3); U16((int)t.Length); Raw(t.ToArray());
        }
        public void LoginAck()
        {
            var t = new TdsWriter();
            t.U8(1); t.U8(0x74); t.U8(0); t.U8(0); t.U8(4);
            t.BVarChar("Microsoft SQL Server");
            t.U8(9); t.U8(0); t.U8(0x13); t.U8(0x88); // 9.0.5000
            U8(0xAD); U16((int)t.Length); Raw(t.ToArray());
        }
        public void Message(bool error, int number, byte cls, string msg, string proc, int line)
        {
            var t = new TdsWriter();
            // The state byte is always 1 and the server name is a fixed string, whereas SQL Server
            // sends each message's own state and its own server name.
            t.I32(number); t.U8(1); t.U8(cls); t.USVarChar(msg); t.BVarChar("SQLSTANDIN"); t.BVarChar(proc ?? ""); t.I32(line);
            U8(error ? 0xAA : 0xAB); U16((int)t.Length); Raw(t.ToArray());
        }
        public const int DoneMore = 1, DoneError = 2, DoneCount = 0x10, DoneAttn = 0x20;
        public void Done(byte token, int status, int curCmd, long rows)
        {
            U8(token); U16(status); U16(curCmd); I64(rows);
        }
        public void ReturnStatus(int v) { U8(0x79); I32(v); }

        // ---- types and values ----
        public void TypeInfo(TdsType t)
        {
            switch (t.Kind)
            {
                case TdsKind.Int: U8(0x26); U8(4); break;
                case TdsKind.SmallInt: U8(0x26); U8(2); break;
                case TdsKind.TinyInt: U8(0x26); U8(1); break;
                case TdsKind.BigInt: U8(0x26); U8(8); break;
                case TdsKind.Bit: U8(0x68); U8(1); break;
                case TdsKind.Money: U8(0x6E); U8(8); break;
                // Decimals are always declared, and later sent, with 17 bytes, whereas SQL Server
                // uses 5, 9, 13 or 17 bytes depending on the precision.
                case TdsKind.Decimal: U8(0x6A); U8(17); U8(t.Precision); U8(t.Scale); break;
                case TdsKind.Float: U8(0x6D); U8(8); break;
                case TdsKind.Real: U8(0x6D); U8(4); break;
                // Every date and time kind (date, time, datetime2, datetimeoffset, smalldatetime)
                // goes out as an 8-byte datetime here, whereas SQL Server sends each in its own
                // type and encoding.
                case TdsKind.DateTime: U8(0x6F); U8(8); break;
                case TdsKind.Guid: U8(0x24); U8(16); break;
                case TdsKind.NVarChar:
                    // All character types, including varchar, char, text and xml, are sent as
                    // nvarchar with one fixed collation, whereas SQL Server keeps each column's
                    // own type and collation.
                    U8(0xE7); U16(t.Long ? 0xFFFF : t.MaxLen * 2); Raw(Collation); break;
                case TdsKind.VarBinary:
                    U8(0xA5); U16(t.Long ? 0xFFFF : t.MaxLen); break;
            }
        }

        static readonly DateTime Base = new DateTime(1900, 1, 1);

        public void Value(TdsType t, object v)
        {
            if (v == null || v is DBNull)
            {
                if (t.Kind == TdsKind.NVarChar || t.Kind == TdsKind.VarBinary)
                {
                    if (t.Long) I64(-1); else U16(0xFFFF);
                }
                else U8(0);
                return;
            }
            switch (t.Kind)
            {
                case TdsKind.Int: U8(4); I32(Convert.ToInt32(v)); break;
                case TdsKind.SmallInt: U8(2); U16(Convert.ToInt16(v)); break;
                case TdsKind.TinyInt: U8(1); U8(Convert.ToByte(v)); break;
                case TdsKind.BigInt: U8(8); I64(Convert.ToInt64(v)); break;
                case TdsKind.Bit: U8(1); U8(Conv.ToBool(v) ? 1 : 0); break;
                case TdsKind.Money:
                    {
                        long m = (long)Math.Round(Conv.ToDecimal(v) * 10000m);
                        U8(8); I32((int)(m >> 32)); I32((int)(m & 0xFFFFFFFF));
                        break;
                    }
                case TdsKind.Decimal:
                    {
                        decimal d = Math.Round(Conv.ToDecimal(v), Math.Min((int)t.Scale, 28), MidpointRounding.AwayFromZero);
                        decimal scaled = Math.Abs(d);
                        for (int i = 0; i < t.Scale; i++) scaled *= 10;
                        scaled = decimal.Truncate(scaled);
                        int[] bits = decimal.GetBits(scaled);
                        U8(17); U8(d < 0 ? 0 : 1);
                        I32(bits[0]); I32(bits[1]); I32(bits[2]); I32(0);
                        break;
                    }
                case TdsKind.Float: U8(8); Raw(BitConverter.GetBytes(Conv.ToDouble(v))); break;
                case TdsKind.Real: U8(4); Raw(BitConverter.GetBytes((float)Conv.ToDouble(v))); break;
                case TdsKind.DateTime:
                    {
                        DateTime d = Conv.ToDateTime(v);
                        // Dates before 1900-01-01 are raised to that day, whereas SQL Server's
                        // datetime goes back to 1753 by using negative day counts.
                        if (d < Base) d = Base;
                        int days = (int)(d.Date - Base).TotalDays;
                        long ticks = (d - d.Date).Ticks;
                        uint t300 = (uint)Math.Round(ticks * 300.0 / TimeSpan.TicksPerSecond);
                        U8(8); I32(days); I32((int)t300);
                        break;
                    }
                case TdsKind.Guid: U8(16); Raw(Conv.ToGuid(v).ToByteArray()); break;
                case TdsKind.NVarChar:
                    {
                        byte[] b = Encoding.Unicode.GetBytes(Conv.ToStr(v));
                        if (t.Long) Plp(b); else { U16(b.Length); Raw(b); }
                        break;
                    }
                case TdsKind.VarBinary:
                    {
                        byte[] b = v as byte[] ?? Encoding.UTF8.GetBytes(Conv.ToStr(v));
                        if (t.Long) Plp(b); else { U16(b.Length); Raw(b); }
                        break;
                    }
            }
        }

        void Plp(byte[] b)
        {
            I64(b.Length);
            if (b.Length > 0) { I32(b.Length); Raw(b); }
            I32(0);
        }

        public void ColMetadata(IList<Column> cols)
        {
            U8(0x81); U16(cols.Count);
            foreach (var c in cols)
            {
                // Every column gets user type 0 and the same flags word (its nullable bit set),
                // whereas SQL Server sets the flags for each column from its definition.
                I32(0); U16(0x0009); TypeInfo(c.Type); BVarChar(c.Name);
            }
        }

        public void Row(IList<Column> cols, object[] row)
        {
            U8(0xD1);
            for (int i = 0; i < cols.Count; i++) Value(cols[i].Type, row[i]);
        }
    }

    public class Column
    {
        public string Name; public TdsType Type;
        public Column(string n, TdsType t) { Name = n; Type = t; }
    }

    /// <summary>Reads parameter type info and values the client sends in RPC requests.</summary>
    public static class TdsParam
    {
        static readonly DateTime Base = new DateTime(1900, 1, 1);

        public static Encoding Ansi
        {
            get
            {
                try { return Encoding.GetEncoding(1252); } catch { return Encoding.GetEncoding(28591); }
            }
        }

        /// <summary>Reads TYPE_INFO and the value; returns the value and sets the type to answer with.</summary>
        public static object Read(TdsReader r, out TdsType type)
        {
            byte tok = r.U8();
            switch (tok)
            {
                case 0x26: // INTN
                    {
                        int max = r.U8(); int len = r.U8();
                        type = new TdsType(max == 1 ? TdsKind.TinyInt : max == 2 ? TdsKind.SmallInt : max == 8 ? TdsKind.BigInt : TdsKind.Int);
                        if (len == 0) return null;
                        if (len == 1) return (long)r.U8();
                        if (len == 2) return (long)(short)r.U16();
                        if (len == 4) return (long)r.I32();
                        return r.I64();
                    }
                case 0x30: type = new TdsType(TdsKind.TinyInt); return (long)r.U8();
                case 0x34: type = new TdsType(TdsKind.SmallInt); return (long)(short)r.U16();
                case 0x38: type = new TdsType(TdsKind.Int); return (long)r.I32();
                case 0x7F: type = new TdsType(TdsKind.BigInt); return r.I64();
                case 0x32: type = new TdsType(TdsKind.Bit); return r.U8() != 0;
                case 0x68:
                    {
                        r.U8(); int len = r.U8(); type = new TdsType(TdsKind.Bit);
                        if (len == 0) return null; return r.U8() != 0;
                    }
                case 0x6D: // FLTN
                    {
                        int max = r.U8(); int len = r.U8();
                        type = new TdsType(max == 4 ? TdsKind.Real : TdsKind.Float);
                        if (len == 0) return null;
                        if (len == 4) { float f = BitConverter.ToSingle(r.B, r.P); r.P += 4; return (double)f; }
                        double d = BitConverter.ToDouble(r.B, r.P); r.P += 8; return d;
                    }
                case 0x3E: { type = new TdsType(TdsKind.Float); double d = BitConverter.ToDouble(r.B, r.P); r.P += 8; return d; }
                case 0x6E: // MONEYN
                    {
                        r.U8(); int len = r.U8(); type = new TdsType(TdsKind.Money);
                        if (len == 0) return null;
                        if (len == 4) return r.I32() / 10000m;
                        long hi = r.I32(); long lo = r.U32();
                        return ((hi << 32) | lo) / 10000m;
                    }
                case 0x6A: case 0x6C: // DECIMALN/NUMERICN
                    {
                        r.U8(); byte prec = r.U8(); byte scale = r.U8(); int len = r.U8();
                        type = new TdsType(TdsKind.Decimal) { Precision = prec, Scale = scale };
                        if (len == 0) return null;
                        byte sign = r.U8();
                        byte[] mag = r.Bytes(len - 1);
                        var bi = new System.Numerics.BigInteger(Concat(mag, new byte[] { 0 }));
                        decimal d = (decimal)bi;
                        for (int i = 0; i < scale; i++) d /= 10;
                        return sign == 1 ? d : -d;
                    }
                case 0x6F: // DATETIMN
                    {
                        r.U8(); int len = r.U8(); type = new TdsType(TdsKind.DateTime);
                        if (len == 0) return null;
                        if (len == 4) { int days = r.U16(); int mins = r.U16(); return Base.AddDays(days).AddMinutes(mins); }
                        int dd = r.I32(); uint t = r.U32();
                        return Base.AddDays(dd).AddTicks((long)Math.Round(t * (double)TimeSpan.TicksPerSecond / 300.0));
                    }
                case 0x3D: { type = new TdsType(TdsKind.DateTime); int dd = r.I32(); uint t = r.U32(); return Base.AddDays(dd).AddTicks((long)Math.Round(t * (double)TimeSpan.TicksPerSecond / 300.0)); }
                case 0x28: // DATE
                    {
                        type = new TdsType(TdsKind.DateTime); int len = r.U8();
                        if (len == 0) return null;
                        int days = r.B[r.P] | (r.B[r.P + 1] << 8) | (r.B[r.P + 2] << 16); r.P += 3;
                        return new DateTime(1, 1, 1).AddDays(days);
                    }
                case 0x29: case 0x2A: case 0x2B: // TIME, DATETIME2, DATETIMEOFFSET
                    {
                        byte scale = r.U8(); int len = r.U8();
                        type = new TdsType(TdsKind.DateTime);
                        if (len == 0) return null;
                        int tlen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                        long tv = 0;
                        for (int i = 0; i < tlen; i++) tv |= (long)r.B[r.P + i] << (8 * i);
                        r.P += tlen;
                        for (int i = scale; i < 7; i++) tv *= 10;
                        if (tok == 0x29) return new DateTime(1900, 1, 1).AddTicks(tv);
                        int days = r.B[r.P] | (r.B[r.P + 1] << 8) | (r.B[r.P + 2] << 16); r.P += 3;
                        DateTime d = new DateTime(1, 1, 1).AddDays(days).AddTicks(tv);
                        if (tok == 0x2B) { short off = (short)r.U16(); d = d.AddMinutes(off); }
                        return d;
                    }
                case 0x24: // GUID
                    {
                        int max = r.U8(); int len = r.U8(); type = new TdsType(TdsKind.Guid);
                        if (len == 0) return null;
                        return new Guid(r.Bytes(16));
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: // NVARCHAR NCHAR VARCHAR CHAR
                    {
                        int max = r.U16(); r.Bytes(5);
                        bool uni = tok == 0xE7 || tok == 0xEF;
                        type = new TdsType(TdsKind.NVarChar);
                        if (max == 0xFFFF) { type.Long = true; type.MaxLen = -1; }
                        else type.MaxLen = Math.Max(1, uni ? max / 2 : max);
                        byte[] b;
                        if (max == 0xFFFF) b = r.Plp();
                        else { int len = r.U16(); if (len == 0xFFFF) return null; b = r.Bytes(len); }
                        if (b == null) return null;
                        return uni ? Encoding.Unicode.GetString(b) : Ansi.GetString(b);
                    }
                case 0xA5: case 0xAD: // VARBINARY BINARY
                    {
                        int max = r.U16(); type = new TdsType(TdsKind.VarBinary);
                        if (max == 0xFFFF) { type.Long = true; type.MaxLen = -1; return r.Plp(); }
                        type.MaxLen = max;
                        int len = r.U16(); if (len == 0xFFFF) return null;
                        return r.Bytes(len);
                    }
                case 0x23: case 0x63: case 0x22: // TEXT NTEXT IMAGE
                    {
                        r.I32();
                        if (tok != 0x22) r.Bytes(5);
                        type = new TdsType(tok == 0x22 ? TdsKind.VarBinary : TdsKind.NVarChar) { Long = true, MaxLen = -1 };
                        int len = r.I32();
                        if (len == -1) return null;
                        byte[] b = r.Bytes(len);
                        if (tok == 0x22) return b;
                        return tok == 0x63 ? Encoding.Unicode.GetString(b) : Ansi.GetString(b);
                    }
                case 0xF1: // XML
                    {
                        byte schema = r.U8();
                        if (schema != 0) { r.BVarChar(); r.BVarChar(); r.UStr(r.U16()); }
                        type = new TdsType(TdsKind.NVarChar) { Long = true, MaxLen = -1 };
                        byte[] b = r.Plp();
                        return b == null ? null : Encoding.Unicode.GetString(b);
                    }
            }
            throw new TSqlError(8016, "Unsupported parameter data type 0x" + tok.ToString("X2"));
        }

        static byte[] Concat(byte[] a, byte[] b) { var r = new byte[a.Length + b.Length]; a.CopyTo(r, 0); b.CopyTo(r, a.Length); return r; }
    }
}
