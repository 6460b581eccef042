// Stands in for Microsoft SQL Server: T-SQL built-in functions (DATEADD, DATEDIFF, CONVERT, LEN, CHARINDEX, AT TIME ZONE ...)
// given to SQLite as user functions.
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public static class Functions
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public static void Register()
        {
            foreach (var t in typeof(Functions).GetNestedTypes())
                if (t.IsSubclassOf(typeof(SqliteFunction))) SqliteFunction.RegisterFunction(t);
        }

        static bool N(object v) { return v == null || v is DBNull; }
        static string S(object v) { return Conv.ToStr(v is DBNull ? null : v); }
        static object Out(object v) { return Conv.ForSqlite(v); }

        static string Part(object p)
        {
            switch (S(p).ToLowerInvariant())
            {
                case "yy": case "yyyy": case "year": return "year";
                case "qq": case "q": case "quarter": return "quarter";
                case "mm": case "m": case "month": return "month";
                case "dy": case "y": case "dayofyear": return "dayofyear";
                case "dd": case "d": case "day": return "day";
                case "wk": case "ww": case "week": return "week";
                case "dw": case "w": case "weekday": return "weekday";
                case "hh": case "hour": return "hour";
                case "mi": case "n": case "minute": return "minute";
                case "ss": case "s": case "second": return "second";
                case "ms": case "millisecond": return "millisecond";
            }
            throw new TSqlError(155, "'" + S(p) + "' is not a recognized datepart option.");
        }

        // An identity column is SQLite's INTEGER PRIMARY KEY: one declared smallint, tinyint or bigint names its type
        // as its collation (which its integer values never call), for the type of its results (Interp.Materialize).
        [SqliteFunction(Name = "smallint", FuncType = FunctionType.Collation)]
        [SqliteFunction(Name = "tinyint", FuncType = FunctionType.Collation)]
        [SqliteFunction(Name = "bigint", FuncType = FunctionType.Collation)]
        public class IdentityType : SqliteFunction
        {
            public override int Compare(string a, string b) { return string.CompareOrdinal(a, b); }
        }

        [SqliteFunction(Name = "tsql_dateadd", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class DateAdd : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[1]) || N(a[2])) return null;
                DateTime d = Conv.ToDateTime(a[2]);
                double n = Conv.ToDouble(a[1]);
                int i = (int)Math.Truncate(n);
                switch (Part(a[0]))
                {
                    case "year": d = d.AddYears(i); break;
                    case "quarter": d = d.AddMonths(3 * i); break;
                    case "month": d = d.AddMonths(i); break;
                    case "dayofyear": case "day": case "weekday": d = d.AddDays(i); break;
                    case "week": d = d.AddDays(7 * i); break;
                    case "hour": d = d.AddHours(i); break;
                    case "minute": d = d.AddMinutes(i); break;
                    case "second": d = d.AddSeconds(i); break;
                    case "millisecond": d = d.AddMilliseconds(i); break;
                }
                return Out(d);
            }
        }

        [SqliteFunction(Name = "tsql_datediff", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class DateDiff : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[1]) || N(a[2])) return null;
                DateTime x = Conv.ToDateTime(a[1]), y = Conv.ToDateTime(a[2]);
                switch (Part(a[0]))
                {
                    case "year": return (long)(y.Year - x.Year);
                    case "quarter": return (long)((y.Year * 4 + (y.Month - 1) / 3) - (x.Year * 4 + (x.Month - 1) / 3));
                    case "month": return (long)((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month));
                    case "dayofyear": case "day": case "weekday": return (long)(y.Date - x.Date).TotalDays;
                    case "week": return (long)Math.Floor((y.Date.AddDays(-(int)y.DayOfWeek) - x.Date.AddDays(-(int)x.DayOfWeek)).TotalDays / 7);
                    case "hour": return (long)(Trunc(y, TimeSpan.TicksPerHour) - Trunc(x, TimeSpan.TicksPerHour)) / TimeSpan.TicksPerHour;
                    case "minute": return (long)(Trunc(y, TimeSpan.TicksPerMinute) - Trunc(x, TimeSpan.TicksPerMinute)) / TimeSpan.TicksPerMinute;
                    case "second": return (long)(Trunc(y, TimeSpan.TicksPerSecond) - Trunc(x, TimeSpan.TicksPerSecond)) / TimeSpan.TicksPerSecond;
                    default: return (long)(y - x).TotalMilliseconds;
                }
            }
            static long Trunc(DateTime d, long unit) { return d.Ticks / unit * unit; }
        }

        [SqliteFunction(Name = "tsql_datepart", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class DatePart : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[1])) return null;
                DateTime d = Conv.ToDateTime(a[1]);
                switch (Part(a[0]))
                {
                    case "year": return (long)d.Year;
                    case "quarter": return (long)((d.Month - 1) / 3 + 1);
                    case "month": return (long)d.Month;
                    case "dayofyear": return (long)d.DayOfYear;
                    case "day": return (long)d.Day;
                    case "week": return (long)Inv.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday);
                    // Sunday is always 1 here, because SET DATEFIRST is ignored. SQL Server's
                    // weekday number shifts with @@DATEFIRST and matches this only under the
                    // us_english default.
                    case "weekday": return (long)d.DayOfWeek + 1;
                    case "hour": return (long)d.Hour;
                    case "minute": return (long)d.Minute;
                    case "second": return (long)d.Second;
                    default: return (long)d.Millisecond;
                }
            }
        }

        [SqliteFunction(Name = "tsql_datename", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class DateName : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[1])) return null;
                DateTime d = Conv.ToDateTime(a[1]);
                string p = Part(a[0]);
                if (p == "month") return d.ToString("MMMM", Inv);
                if (p == "weekday") return d.ToString("dddd", Inv);
                return Convert.ToString(new DatePart().Invoke(a), Inv);
            }
        }

        /// <summary>
        /// This stub takes exactly one argument. SQL Server's EOMONTH also accepts an optional
        /// second argument, a number of months to add before finding the month end.
        /// </summary>
        [SqliteFunction(Name = "tsql_eomonth", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class EoMonth : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0])) return null;
                DateTime d = Conv.ToDateTime(a[0]);
                return Out(new DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month)));
            }
        }

        [SqliteFunction(Name = "tsql_udf", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class Udf : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                var ip = Interp.Current;
                if (ip == null) throw new TSqlError(4121, "User-defined functions are not available here.");
                return ip.CallFunction(S(a[0]), a.Skip(1).ToArray());
            }
        }

        [SqliteFunction(Name = "tsql_len", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Len : SqliteFunction
        {
            public override object Invoke(object[] a) { return N(a[0]) ? null : (object)(long)S(a[0]).TrimEnd(' ').Length; }
        }

        [SqliteFunction(Name = "tsql_datalength", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class DataLength : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0])) return null;
                if (a[0] is byte[]) return (long)((byte[])a[0]).Length;
                // Integers and floats always count as 8 bytes here. SQL Server gives 4 for an int
                // value such as DATALENGTH(1) and 8 only for bigint and float.
                if (a[0] is long || a[0] is double) return 8L;
                // Every string counts two bytes per character, as nvarchar does. SQL Server gives
                // one byte per character for varchar values.
                return (long)S(a[0]).Length * 2;
            }
        }

        [SqliteFunction(Name = "tsql_charindex", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class CharIndex : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1])) return null;
                int start = a.Length > 2 && !N(a[2]) ? Math.Max(1, (int)Conv.ToLong(a[2])) : 1;
                string s = S(a[1]);
                if (start > s.Length) return 0L;
                // An empty search string returns start here, since IndexOf finds it at start - 1.
                // SQL Server's CHARINDEX returns 0 for an empty search string.
                return (long)(s.IndexOf(S(a[0]), start - 1, StringComparison.OrdinalIgnoreCase) + 1);
            }
        }

        [SqliteFunction(Name = "tsql_patindex", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class PatIndex : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1])) return null;
                string p = S(a[0]);
                bool anchorStart = !p.StartsWith("%"), anchorEnd = !p.EndsWith("%");
                string core = p.Trim('%');
                var sb = new StringBuilder();
                for (int i = 0; i < core.Length; i++)
                {
                    char ch = core[i];
                    if (ch == '%') sb.Append(".*");
                    else if (ch == '_') sb.Append('.');
                    else if (ch == '[') { int j = core.IndexOf(']', i); if (j < 0) j = core.Length - 1; sb.Append(core.Substring(i, j - i + 1).Replace("[^", "[^").Replace("\\", "\\\\")); i = j; }
                    else sb.Append(System.Text.RegularExpressions.Regex.Escape(ch.ToString()));
                }
                string rx = (anchorStart ? "^" : "") + sb + (anchorEnd ? "$" : "");
                var m = System.Text.RegularExpressions.Regex.Match(S(a[1]), rx, System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
                return m.Success ? (long)(m.Index + 1) : 0L;
            }
        }

        [SqliteFunction(Name = "tsql_substring", Arguments = 3, FuncType = FunctionType.Scalar)]
        public class Substring : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1]) || N(a[2])) return null;
                long start = Conv.ToLong(a[1]), len = Conv.ToLong(a[2]);
                if (len < 0) throw new TSqlError(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.");
                long end = start + len; // exclusive, 1-based
                if (start < 1) start = 1;
                if (a[0] is byte[])
                {
                    var b = (byte[])a[0];
                    if (start > b.Length || end <= start) return new byte[0];
                    return b.Skip((int)start - 1).Take((int)(Math.Min(end, b.Length + 1) - start)).ToArray();
                }
                string s = S(a[0]);
                if (start > s.Length || end <= start) return "";
                return s.Substring((int)start - 1, (int)(Math.Min(end, s.Length + 1) - start));
            }
        }

        [SqliteFunction(Name = "tsql_left", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class Left : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1])) return null;
                string s = S(a[0]); long n = Conv.ToLong(a[1]);
                if (n < 0) throw new TSqlError(537, "Invalid length parameter passed to the left function.");
                return n >= s.Length ? s : s.Substring(0, (int)n);
            }
        }

        [SqliteFunction(Name = "tsql_right", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class Right : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1])) return null;
                string s = S(a[0]); long n = Conv.ToLong(a[1]);
                if (n < 0) throw new TSqlError(536, "Invalid length parameter passed to the right function.");
                return n >= s.Length ? s : s.Substring(s.Length - (int)n);
            }
        }

        [SqliteFunction(Name = "tsql_stuff", Arguments = 4, FuncType = FunctionType.Scalar)]
        public class Stuff : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1]) || N(a[2])) return null;
                string s = S(a[0]); int st = (int)Conv.ToLong(a[1]), len = (int)Conv.ToLong(a[2]);
                if (st < 1 || st > s.Length || len < 0) return null;
                return s.Substring(0, st - 1) + (S(a[3]) ?? "") + (st - 1 + len < s.Length ? s.Substring(st - 1 + len) : "");
            }
        }

        [SqliteFunction(Name = "tsql_newid", Arguments = 0, FuncType = FunctionType.Scalar)]
        public class NewId : SqliteFunction
        {
            public override object Invoke(object[] a) { return Guid.NewGuid().ToString().ToUpperInvariant(); }
        }

        [SqliteFunction(Name = "tsql_space", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Space : SqliteFunction
        {
            /// <summary>
            /// A negative count gives an empty string here, while SQL Server's SPACE returns NULL
            /// for it.
            /// </summary>
            public override object Invoke(object[] a) { return N(a[0]) ? null : new string(' ', (int)Math.Max(0, Conv.ToLong(a[0]))); }
        }

        [SqliteFunction(Name = "tsql_replicate", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class Replicate : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1])) return null;
                var sb = new StringBuilder(); string s = S(a[0]);
                // A negative count gives an empty string here, while SQL Server's REPLICATE
                // returns NULL for it.
                for (long i = 0; i < Conv.ToLong(a[1]); i++) sb.Append(s);
                return sb.ToString();
            }
        }

        [SqliteFunction(Name = "tsql_reverse", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Reverse : SqliteFunction
        {
            public override object Invoke(object[] a) { return N(a[0]) ? null : new string(S(a[0]).Reverse().ToArray()); }
        }

        [SqliteFunction(Name = "tsql_quotename", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class QuoteName : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0])) return null;
                // Any quote character other than a single or double quote falls back to brackets,
                // and the input length is not checked. SQL Server's QUOTENAME returns NULL for
                // input longer than 128 characters and for a quote character it does not support.
                string q = a.Length > 1 ? S(a[1]) : "[";
                if (q == "'") return "'" + S(a[0]).Replace("'", "''") + "'";
                if (q == "\"") return "\"" + S(a[0]).Replace("\"", "\"\"") + "\"";
                return "[" + S(a[0]).Replace("]", "]]") + "]";
            }
        }

        [SqliteFunction(Name = "tsql_concat", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class Concat : SqliteFunction
        {
            public override object Invoke(object[] a) { return string.Concat(a.Select(x => N(x) ? "" : S(x))); }
        }

        [SqliteFunction(Name = "tsql_floor", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Floor : SqliteFunction
        {
            public override object Invoke(object[] a) { if (N(a[0])) return null; if (a[0] is long) return a[0]; return Math.Floor(Conv.ToDouble(a[0])); }
        }

        [SqliteFunction(Name = "tsql_ceiling", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Ceiling : SqliteFunction
        {
            public override object Invoke(object[] a) { if (N(a[0])) return null; if (a[0] is long) return a[0]; return Math.Ceiling(Conv.ToDouble(a[0])); }
        }

        [SqliteFunction(Name = "tsql_round", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class Round : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0])) return null;
                int n = a.Length > 1 ? (int)Conv.ToLong(a[1]) : 0;
                bool trunc = a.Length > 2 && !N(a[2]) && Conv.ToLong(a[2]) != 0;
                decimal d = Conv.ToDecimal(a[0]);
                decimal f = 1; for (int i = 0; i < Math.Abs(n); i++) f *= 10;
                decimal r;
                if (n >= 0) r = trunc ? decimal.Truncate(d * f) / f : Math.Round(d, n, MidpointRounding.AwayFromZero);
                else r = (trunc ? decimal.Truncate(d / f) : Math.Round(d / f, 0, MidpointRounding.AwayFromZero)) * f;
                if (a[0] is long) return (long)r;
                return (double)r;
            }
        }

        [SqliteFunction(Name = "tsql_power", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class Power : SqliteFunction
        {
            public override object Invoke(object[] a) { if (N(a[0]) || N(a[1])) return null; double r = Math.Pow(Conv.ToDouble(a[0]), Conv.ToDouble(a[1])); return a[0] is long ? (object)(long)r : r; }
        }

        [SqliteFunction(Name = "tsql_sqrt", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Sqrt : SqliteFunction
        {
            /// <summary>
            /// A negative argument yields NaN here, while SQL Server's SQRT raises an invalid
            /// floating point operation error.
            /// </summary>
            public override object Invoke(object[] a) { return N(a[0]) ? null : (object)Math.Sqrt(Conv.ToDouble(a[0])); }
        }

        [SqliteFunction(Name = "tsql_square", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class Square : SqliteFunction
        {
            public override object Invoke(object[] a) { if (N(a[0])) return null; double d = Conv.ToDouble(a[0]); return d * d; }
        }

        [SqliteFunction(Name = "tsql_isnumeric", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class IsNumeric : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0])) return 0L;
                if (a[0] is long || a[0] is double) return 1L;
                double d;
                return double.TryParse(S(a[0]).Trim(), NumberStyles.Any, Inv, out d) ? 1L : 0L;
            }
        }

        [SqliteFunction(Name = "tsql_isdate", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class IsDate : SqliteFunction
        {
            public override object Invoke(object[] a) { DateTime d; return !N(a[0]) && a[0] is string && Conv.TryDate((string)a[0], out d) ? 1L : 0L; }
        }

        [SqliteFunction(Name = "tsql_str", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class Str : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0])) return null;
                int len = a.Length > 1 ? (int)Conv.ToLong(a[1]) : 10, dec = a.Length > 2 ? (int)Conv.ToLong(a[2]) : 0;
                string s = Math.Round(Conv.ToDecimal(a[0]), dec, MidpointRounding.AwayFromZero).ToString("F" + dec, Inv);
                if (s.Length > len) return new string('*', len);
                return s.PadLeft(len);
            }
        }

        /// <summary>CONVERT(type, value[, style]) and CAST(value AS type).</summary>
        [SqliteFunction(Name = "tsql_convert", Arguments = -1, FuncType = FunctionType.Scalar)]
        public class ConvertFn : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[1])) return null;
                string typeName = S(a[0]);
                var t = TdsType.FromName(typeName);
                object v = a[1];
                int style = a.Length > 2 && !N(a[2]) ? (int)Conv.ToLong(a[2]) : -1;
                if (t == null) return v;
                string bt = typeName.Split('(')[0].Trim().ToLowerInvariant();
                if (t.Kind == TdsKind.NVarChar)
                {
                    string s;
                    DateTime d;
                    // With no style, a datetime stored as text keeps the yyyy-MM-dd HH:mm:ss.fff
                    // form that Conv.ToStr gives. SQL Server's CAST or CONVERT of a datetime to a
                    // character type without a style gives the style 0 form, such as 'Jan  1 2020
                    // 12:00AM'.
                    if (v is string && Conv.LooksLikeDate((string)v) && Conv.TryDate((string)v, out d) && style >= 0) s = DateStyle(d, style);
                    else if (v is double) s = ((double)v).ToString(style == 1 || style == 2 ? "E" : "0.######", Inv);
                    else if (v is byte[]) s = Encoding.UTF8.GetString((byte[])v);
                    else s = S(v);
                    if (!typeName.Contains("(") && (bt == "varchar" || bt == "nvarchar" || bt == "char" || bt == "nchar")) { if (s.Length > 30) s = s.Substring(0, 30); }
                    else if (!t.Long && t.MaxLen > 0 && s.Length > t.MaxLen) s = s.Substring(0, t.MaxLen);
                    if ((bt == "char" || bt == "nchar") && typeName.Contains("(") && s.Length < t.MaxLen) s = s.PadRight(t.MaxLen);
                    return s;
                }
                if (t.Kind == TdsKind.DateTime)
                {
                    DateTime d;
                    if (v is string)
                    {
                        string sv = ((string)v).Trim();
                        if (style == 103 || style == 3) d = DateTime.ParseExact(sv, new[] { "dd/MM/yyyy", "dd/MM/yy", "dd/MM/yyyy HH:mm:ss" }, Inv, DateTimeStyles.None);
                        else d = Conv.ToDateTime(sv);
                    }
                    else d = Conv.ToDateTime(v);
                    if (bt == "date") d = d.Date;
                    if (bt == "smalldatetime") d = new DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0).AddMinutes(d.Second >= 30 ? 1 : 0);
                    return Out(d);
                }
                if (t.Kind == TdsKind.Int || t.Kind == TdsKind.SmallInt || t.Kind == TdsKind.TinyInt || t.Kind == TdsKind.BigInt)
                {
                    // A date-like string becomes a day count from 1900-01-01 here. In SQL Server,
                    // converting such a varchar to an integer type fails with error 245.
                    if (v is string && Conv.LooksLikeDate((string)v)) return (long)(Conv.ToDateTime(v) - new DateTime(1900, 1, 1)).TotalDays;
                    if (v is string) { string s = ((string)v).Trim(); long l; if (long.TryParse(s, NumberStyles.Integer, Inv, out l)) return l; throw new TSqlError(245, "Conversion failed when converting the varchar value '" + s + "' to data type int."); }
                    return Conv.ToLong(v);
                }
                if (t.Kind == TdsKind.Bit) return Conv.ToBool(v) ? 1L : 0L;
                if (t.Kind == TdsKind.Money || t.Kind == TdsKind.Decimal)
                {
                    decimal d = Conv.ToDecimal(v is string ? ((string)v).Trim().Replace("$", "").Replace(",", "") : v);
                    d = Math.Round(d, t.Kind == TdsKind.Money ? 4 : t.Scale, MidpointRounding.AwayFromZero);
                    if (d == decimal.Truncate(d) && t.Scale == 0 && t.Kind == TdsKind.Decimal) return (long)d;
                    return (double)d;
                }
                if (t.Kind == TdsKind.Float || t.Kind == TdsKind.Real) return Conv.ToDouble(v);
                if (t.Kind == TdsKind.Guid) return Out(Conv.ToGuid(v));
                if (t.Kind == TdsKind.VarBinary) return v is byte[] ? v : Encoding.UTF8.GetBytes(S(v));
                return v;
            }

            static string DateStyle(DateTime d, int style)
            {
                switch (style)
                {
                    case 1: return d.ToString("MM/dd/yy", Inv);
                    case 101: return d.ToString("MM/dd/yyyy", Inv);
                    case 2: return d.ToString("yy.MM.dd", Inv);
                    case 102: return d.ToString("yyyy.MM.dd", Inv);
                    case 3: return d.ToString("dd/MM/yy", Inv);
                    case 103: return d.ToString("dd/MM/yyyy", Inv);
                    case 104: return d.ToString("dd.MM.yyyy", Inv);
                    case 105: return d.ToString("dd-MM-yyyy", Inv);
                    case 106: return d.ToString("dd MMM yyyy", Inv);
                    case 107: return d.ToString("MMM dd, yyyy", Inv);
                    case 8: case 108: return d.ToString("HH:mm:ss", Inv);
                    case 10: return d.ToString("MM-dd-yy", Inv);
                    case 110: return d.ToString("MM-dd-yyyy", Inv);
                    case 11: return d.ToString("yy/MM/dd", Inv);
                    case 111: return d.ToString("yyyy/MM/dd", Inv);
                    case 12: return d.ToString("yyMMdd", Inv);
                    case 112: return d.ToString("yyyyMMdd", Inv);
                    case 114: return d.ToString("HH:mm:ss:fff", Inv);
                    case 20: case 120: return d.ToString("yyyy-MM-dd HH:mm:ss", Inv);
                    case 21: case 121: return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
                    case 126: case 127: return d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv);
                    // The two Replace calls leave single spaces, so a one-digit day or hour is not
                    // padded. SQL Server's style 0 and 100 pad them with a space, as in 'Jan  1
                    // 2020  1:05PM'.
                    default: return d.ToString("MMM d yyyy h:mmtt", Inv).Replace(" ", "  ").Replace("  ", " ");
                }
            }
        }

        /// <summary>value AT TIME ZONE zone: a value with no offset is taken as in that zone; one with an offset is converted to it.</summary>
        [SqliteFunction(Name = "tsql_attz", Arguments = 2, FuncType = FunctionType.Scalar)]
        public class AtTimeZone : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                if (N(a[0]) || N(a[1])) return null;
                var tz = Zone(S(a[1]));
                string s = a[0] is string ? ((string)a[0]).Trim() : S(a[0]);
                DateTimeOffset o;
                bool hasOffset = s.Length > 23 && (s.Contains("+") || s.LastIndexOf('-') > 10);
                if (hasOffset && DateTimeOffset.TryParse(s, Inv, DateTimeStyles.None, out o))
                {
                    var r = TimeZoneInfo.ConvertTime(o, tz);
                    return r.ToString("yyyy-MM-dd HH:mm:ss.fff zzz", Inv);
                }
                DateTime d = Conv.ToDateTime(a[0]);
                var off = tz.GetUtcOffset(d);
                return new DateTimeOffset(DateTime.SpecifyKind(d, DateTimeKind.Unspecified), off).ToString("yyyy-MM-dd HH:mm:ss.fff zzz", Inv);
            }

            static readonly System.Collections.Generic.Dictionary<string, string> Iana = new System.Collections.Generic.Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) {
                {"UTC","UTC"},{"Eastern Standard Time","America/New_York"},{"Central Standard Time","America/Chicago"},{"Mountain Standard Time","America/Denver"},
                {"US Mountain Standard Time","America/Phoenix"},{"Pacific Standard Time","America/Los_Angeles"},{"Alaskan Standard Time","America/Anchorage"},
                {"Hawaiian Standard Time","Pacific/Honolulu"},{"Atlantic Standard Time","America/Halifax"},{"GMT Standard Time","Europe/London"},
                {"W. Europe Standard Time","Europe/Berlin"},{"Central Europe Standard Time","Europe/Budapest"},{"Romance Standard Time","Europe/Paris"},
                {"US Eastern Standard Time","America/Indianapolis"},{"Newfoundland Standard Time","America/St_Johns"},{"E. Europe Standard Time","Europe/Chisinau"} };

            static TimeZoneInfo Zone(string name)
            {
                try { return TimeZoneInfo.FindSystemTimeZoneById(name); } catch { }
                string id;
                if (Iana.TryGetValue(name, out id)) { try { return TimeZoneInfo.FindSystemTimeZoneById(id); } catch { } }
                if (name.Equals("UTC", StringComparison.OrdinalIgnoreCase)) return TimeZoneInfo.Utc;
                throw new TSqlError(9820, "The time zone parameter '" + name + "' provided to AT TIME ZONE clause is invalid.");
            }
        }

        /// <summary>DATA_TYPE / CHARACTER_MAXIMUM_LENGTH of INFORMATION_SCHEMA.COLUMNS from a stored column type.</summary>
        [SqliteFunction(Name = "tsql_typename", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class TypeName : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                string t = (S(a[0]) ?? "").Trim().ToLowerInvariant();
                int p = t.IndexOf('('); if (p >= 0) t = t.Substring(0, p).Trim();
                if (t == "integer") return "int";
                return t.Length == 0 ? "sql_variant" : t;
            }
        }

        [SqliteFunction(Name = "tsql_typelen", Arguments = 1, FuncType = FunctionType.Scalar)]
        public class TypeLen : SqliteFunction
        {
            public override object Invoke(object[] a)
            {
                string t = (S(a[0]) ?? "").Trim().ToLowerInvariant();
                int p = t.IndexOf('(');
                string bt = p >= 0 ? t.Substring(0, p) : t;
                if (!(bt.Contains("char") || bt.Contains("binary") || bt == "text" || bt == "ntext" || bt == "image")) return null;
                if (bt == "text" || bt == "ntext" || bt == "image") return 2147483647L;
                if (p < 0) return 1L;
                long n; string arg = t.Substring(p + 1).TrimEnd(')').Trim();
                if (!long.TryParse(arg, out n)) return -1L;
                return n >= 2147483647L ? -1L : n;
            }
        }

        /// <summary>
        /// The collation of text columns, as SQL Server's default compares: letter case and trailing
        /// spaces do not count ('AB ' = 'ab').
        /// </summary>
        [SqliteFunction(Name = "NOCASE", FuncType = FunctionType.Collation)]
        public class NoCase : SqliteFunction
        {
            public override int Compare(string x, string y)
            {
                return string.Compare(x.TrimEnd(' '), y.TrimEnd(' '), StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
