// Stands in for Microsoft SQL Server: value conversions between T-SQL types, SQLite storage and TDS.
using System;
using System.Globalization;

namespace SqlServer
{
    /// <summary>An error raised as a SQL Server error token (the client throws SqlException).</summary>
    public class TSqlError : Exception
    {
        public int Number; public byte Class = 16; public int State = 1;
        public TSqlError(int number, string msg) : base(msg) { Number = number; }
        public TSqlError(int number, string msg, byte cls, int state) : base(msg) { Number = number; Class = cls; State = state; }
    }

    public static class Conv
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        public const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
        static readonly string[] DateFormats = {
            "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
            "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFFzzz", "yyyy-MM-ddTHH:mm:ss.FFFFFFFzzz",
            "yyyy-MM-dd HH:mm:ss.FFFFFFF zzz", "M/d/yyyy", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy H:mm", "M/d/yyyy h:mm tt" };

        public static bool IsNull(object v) { return v == null || v is DBNull; }

        public static bool TryDate(string s, out DateTime d)
        {
            s = s.Trim();
            if (DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, out d))
            {
                if (s.Length > 19 && (s.Contains("+") || s.LastIndexOf('-') > 10))
                {
                    DateTimeOffset o;
                    if (DateTimeOffset.TryParse(s, Inv, DateTimeStyles.None, out o)) d = o.DateTime;
                }
                return true;
            }
            return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out d);
        }

        public static bool LooksLikeDate(string s)
        {
            return s.Length >= 10 && s.Length <= 35 && s[4] == '-' && s[7] == '-' && char.IsDigit(s[0]) && char.IsDigit(s[9])
                && (s.Length == 10 || s[10] == ' ' || s[10] == 'T');
        }

        /// <summary>The form dates are stored in (yyyy-MM-dd HH:mm:ss.fff, maybe with an offset): used to type expression columns.</summary>
        public static bool LooksLikeStoredDate(string s)
        {
            return (s.Length == 23 || (s.Length == 30 && (s[24] == '+' || s[24] == '-'))) && LooksLikeDate(s) && s[10] == ' ' && s[19] == '.';
        }

        public static DateTime ToDateTime(object v)
        {
            if (v is DateTime) return (DateTime)v;
            if (v is DateTimeOffset) return ((DateTimeOffset)v).DateTime;
            if (v is string)
            {
                DateTime d;
                if (TryDate((string)v, out d)) return d;
                throw new TSqlError(241, "Conversion failed when converting date and/or time from character string.");
            }
            if (v is long || v is int || v is double || v is decimal)
                return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v, Inv));
            throw new TSqlError(241, "Conversion failed when converting date and/or time.");
        }

        public static string ToStr(object v)
        {
            if (IsNull(v)) return null;
            if (v is string) return (string)v;
            if (v is DateTime) return ((DateTime)v).ToString(DateFormat, Inv);
            if (v is bool) return (bool)v ? "1" : "0";
            if (v is double) return ((double)v).ToString("R", Inv);
            if (v is Guid) return ((Guid)v).ToString().ToUpperInvariant();
            if (v is byte[]) return System.Text.Encoding.UTF8.GetString((byte[])v);
            return Convert.ToString(v, Inv);
        }

        public static decimal ToDecimal(object v)
        {
            if (v is decimal) return (decimal)v;
            if (v is bool) return (bool)v ? 1 : 0;
            if (v is string)
            {
                decimal d;
                if (decimal.TryParse(((string)v).Trim(), NumberStyles.Float, Inv, out d)) return d;
                throw new TSqlError(8114, "Error converting data type varchar to numeric.");
            }
            if (v is double) return (decimal)(double)v;
            return Convert.ToDecimal(v, Inv);
        }

        public static double ToDouble(object v)
        {
            if (v is double) return (double)v;
            if (v is bool) return (bool)v ? 1 : 0;
            if (v is string)
            {
                double d;
                if (double.TryParse(((string)v).Trim(), NumberStyles.Float, Inv, out d)) return d;
                throw new TSqlError(8114, "Error converting data type varchar to float.");
            }
            return Convert.ToDouble(v, Inv);
        }

        public static long ToLong(object v)
        {
            if (v is long) return (long)v;
            if (v is bool) return (bool)v ? 1 : 0;
            if (v is string)
            {
                long l; string s = ((string)v).Trim();
                if (long.TryParse(s, NumberStyles.Integer, Inv, out l)) return l;
                throw new TSqlError(245, "Conversion failed when converting the varchar value '" + s + "' to data type int.");
            }
            if (v is double || v is decimal) return (long)Math.Truncate(Convert.ToDecimal(v, Inv));
            return Convert.ToInt64(v, Inv);
        }

        public static bool ToBool(object v)
        {
            if (v is bool) return (bool)v;
            if (v is string)
            {
                string s = ((string)v).Trim();
                if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return true;
                if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return false;
            }
            return ToDouble(v) != 0;
        }

        public static Guid ToGuid(object v)
        {
            if (v is Guid) return (Guid)v;
            if (v is byte[] && ((byte[])v).Length == 16) return new Guid((byte[])v);
            try { return new Guid(ToStr(v).Trim()); }
            catch { throw new TSqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier."); }
        }

        /// <summary>Converts a value to the C# form kept for a T-SQL type (variables, parameters, columns).</summary>
        public static object To(TdsType t, object v)
        {
            if (IsNull(v)) return null;
            if (t == null) return v;
            switch (t.Kind)
            {
                case TdsKind.Int: case TdsKind.SmallInt: case TdsKind.TinyInt: case TdsKind.BigInt:
                    if (v is DateTime) return (long)((DateTime)v - new DateTime(1900, 1, 1)).TotalDays;
                    if (v is double || v is decimal) return (long)Math.Truncate(Convert.ToDecimal(v));
                    // The result is not checked against the range of the declared integer type, so
                    // 300 as tinyint or 70000 as smallint is kept as it is, while SQL Server
                    // raises an arithmetic overflow error for such values.
                    return ToLong(v);
                case TdsKind.Bit: return ToBool(v);
                case TdsKind.Money: return Math.Round(ToDecimal(v), 4);
                case TdsKind.Decimal: return Math.Round(ToDecimal(v), t.Scale, MidpointRounding.AwayFromZero);
                case TdsKind.Float: case TdsKind.Real: return ToDouble(v);
                case TdsKind.DateTime: return ToDateTime(v);
                case TdsKind.Guid: return ToGuid(v);
                case TdsKind.VarBinary: return v is byte[] ? v : System.Text.Encoding.UTF8.GetBytes(ToStr(v));
                case TdsKind.NVarChar:
                    {
                        string s = ToStr(v);
                        // Text longer than MaxLen is cut off without an error. SQL Server also
                        // cuts silently when assigning to a variable or parameter, but with
                        // default settings it raises a truncation error when inserting into a
                        // column.
                        if (!t.Long && t.MaxLen > 0 && s.Length > t.MaxLen) s = s.Substring(0, t.MaxLen);
                        return s;
                    }
            }
            return v;
        }

        /// <summary>The form a value is given to SQLite in.</summary>
        public static object ForSqlite(object v)
        {
            if (IsNull(v)) return DBNull.Value;
            if (v is DateTime) return ((DateTime)v).ToString(DateFormat, Inv);
            if (v is DateTimeOffset) return ((DateTimeOffset)v).ToString("yyyy-MM-dd HH:mm:ss.fff zzz", Inv);
            if (v is Guid) return ((Guid)v).ToString().ToUpperInvariant();
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is decimal) { decimal d = (decimal)v; if (d == decimal.Truncate(d) && Math.Abs(d) < long.MaxValue) return (long)d; return (double)d; }
            if (v is int || v is short || v is byte || v is uint || v is ushort || v is sbyte) return Convert.ToInt64(v);
            if (v is float) return (double)(float)v;
            return v;
        }

        /// <summary>A type that fits a value, for variables and result columns with no declared type.</summary>
        public static TdsType TypeOf(object v)
        {
            if (v is long) { long l = (long)v; return new TdsType(l >= int.MinValue && l <= int.MaxValue ? TdsKind.Int : TdsKind.BigInt); }
            if (v is int || v is short || v is byte) return new TdsType(TdsKind.Int);
            if (v is double || v is float) return new TdsType(TdsKind.Float);
            if (v is decimal) return new TdsType(TdsKind.Decimal) { Precision = 38, Scale = (byte)((decimal.GetBits((decimal)v)[3] >> 16) & 0xFF) };
            if (v is bool) return new TdsType(TdsKind.Bit);
            if (v is DateTime) return new TdsType(TdsKind.DateTime);
            if (v is Guid) return new TdsType(TdsKind.Guid);
            if (v is byte[]) return new TdsType(TdsKind.VarBinary);
            return new TdsType(TdsKind.NVarChar);
        }
    }
}
