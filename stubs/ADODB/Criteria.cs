// Stand-in for the ADO 2.x COM library (ADODB): the criteria of Recordset.Filter and Recordset.Find
// (field op value, joined by AND/OR with parentheses) and the column list of Recordset.Sort.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace ADODB
{
    internal abstract class Criteria
    {
        public abstract bool Match(Row r);

        private static Exception Err(string message)
        {
            return new System.Runtime.InteropServices.COMException(message, unchecked((int)0x800A0BB9));
        }

        /// <summary>The criteria for a Filter value, or null when the value lets every row through.</summary>
        public static Criteria ForFilter(object filter, RowData data)
        {
            if (filter == null || filter is int || filter is FilterGroupEnum || filter is short || filter is long)
            {
                int i = filter == null ? 0 : Convert.ToInt32(filter);
                if (i == (int)FilterGroupEnum.adFilterPendingRecords)
                    return new StateCriteria();
                // Other FilterGroupEnum values, such as adFilterAffectedRecords and
                // adFilterFetchedRecords, let every row through here, whereas ADO limits the view
                // to the matching records.
                return null;
            }
            if (filter is string)
            {
                if (((string)filter).Trim().Length == 0) return null;
                return Parse((string)filter, data);
            }
            if (filter is Array)
                return new BookmarkCriteria((Array)filter);
            throw Err("Filter cannot be opened.");
        }

        public static Criteria Parse(string text, RowData data)
        {
            Parser p = new Parser(text, data);
            Criteria c = p.ParseOr();
            p.SkipWs();
            if (p.Pos < text.Length)
                throw Err("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another. (criteria: " + text + ")");
            return c;
        }

        /// <summary>Orders rows by "col [ASC|DESC], ...", NULLs first, strings without case.</summary>
        public static List<Row> SortRows(List<Row> rows, string sort, RowData data)
        {
            List<KeyValuePair<int, bool>> keys = new List<KeyValuePair<int, bool>>();
            foreach (string part in sort.Split(','))
            {
                string s = part.Trim();
                if (s.Length == 0) continue;
                bool desc = false;
                if (s.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase)) { desc = true; s = s.Substring(0, s.Length - 5).Trim(); }
                else if (s.EndsWith(" ASC", StringComparison.OrdinalIgnoreCase)) s = s.Substring(0, s.Length - 4).Trim();
                if (s.StartsWith("[") && s.EndsWith("]")) s = s.Substring(1, s.Length - 2);
                keys.Add(new KeyValuePair<int, bool>(data.ColumnIndex(s, true), desc));
            }
            List<KeyValuePair<int, Row>> indexed = new List<KeyValuePair<int, Row>>();
            for (int i = 0; i < rows.Count; i++) indexed.Add(new KeyValuePair<int, Row>(i, rows[i]));
            indexed.Sort((a, b) =>
            {
                foreach (KeyValuePair<int, bool> k in keys)
                {
                    int c = CompareValues(a.Value.Values[k.Key], b.Value.Values[k.Key]);
                    if (c != 0) return k.Value ? -c : c;
                }
                return a.Key.CompareTo(b.Key);
            });
            return indexed.ConvertAll(x => x.Value);
        }

        public static int CompareValues(object a, object b)
        {
            bool an = a == null || a is DBNull, bn = b == null || b is DBNull;
            if (an || bn) return an == bn ? 0 : (an ? -1 : 1);
            if (a is string || b is string)
                return string.Compare(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
            if (a is DateTime && b is DateTime) return ((DateTime)a).CompareTo((DateTime)b);
            if (a is bool && b is bool) return ((bool)a).CompareTo((bool)b);
            if (IsNumber(a) && IsNumber(b)) return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b));
            if (a is IComparable && a.GetType() == b.GetType()) return ((IComparable)a).CompareTo(b);
            return string.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.OrdinalIgnoreCase);
        }

        private static bool IsNumber(object o)
        {
            return o is int || o is short || o is long || o is byte || o is sbyte || o is decimal || o is double
                || o is float || o is uint || o is ushort || o is ulong;
        }

        /// <summary>Rows whose column equals the value (no rows for NULL): a parent row's chapter.</summary>
        public static Criteria Chapter(int col, object value)
        {
            if (value == null || value is DBNull)
                return new Logic { Left = new StateCriteria(), Right = new BookmarkCriteria(new int[0]), IsAnd = true };
            return new Compare { Col = col, Op = "=", Value = value };
        }

        private class StateCriteria : Criteria
        {
            public override bool Match(Row r)
            {
                return r.State != RowState.Unchanged;
            }
        }

        private class BookmarkCriteria : Criteria
        {
            private readonly HashSet<int> mIds = new HashSet<int>();

            public BookmarkCriteria(Array a)
            {
                foreach (object o in a) mIds.Add(Convert.ToInt32(o));
            }

            public override bool Match(Row r)
            {
                return mIds.Contains(r.Id);
            }
        }

        private class Logic : Criteria
        {
            public Criteria Left, Right;
            public bool IsAnd;

            public override bool Match(Row r)
            {
                return IsAnd ? Left.Match(r) && Right.Match(r) : Left.Match(r) || Right.Match(r);
            }
        }

        private class Compare : Criteria
        {
            public int Col;
            public string Op;
            public object Value;      // DBNull for NULL
            public Regex Like;

            public override bool Match(Row r)
            {
                object v = r.Values[Col];
                bool isNull = v == null || v is DBNull;
                if (Value is DBNull)
                {
                    if (Op == "=") return isNull;
                    if (Op == "<>") return !isNull;
                    return false;
                }
                if (isNull) return false;
                if (Like != null)
                    return Like.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture));
                int c = CompareValues(v, Value);
                switch (Op)
                {
                    case "=": return c == 0;
                    case "<>": return c != 0;
                    case "<": return c < 0;
                    case ">": return c > 0;
                    case "<=": return c <= 0;
                    case ">=": return c >= 0;
                }
                return false;
            }
        }

        private class Parser
        {
            private readonly string s;
            private readonly RowData data;
            public int Pos;

            public Parser(string text, RowData d)
            {
                s = text;
                data = d;
            }

            public void SkipWs()
            {
                while (Pos < s.Length && char.IsWhiteSpace(s[Pos])) Pos++;
            }

            private bool Keyword(string k)
            {
                SkipWs();
                if (Pos + k.Length <= s.Length && string.Compare(s, Pos, k, 0, k.Length, StringComparison.OrdinalIgnoreCase) == 0
                    && (Pos + k.Length == s.Length || !char.IsLetterOrDigit(s[Pos + k.Length]) && s[Pos + k.Length] != '_'))
                {
                    Pos += k.Length;
                    return true;
                }
                return false;
            }

            /// <summary>
            /// AND binds tighter than OR and parentheses nest freely, so criteria that ADO rejects,
            /// such as an OR group joined to another clause by AND, are accepted here.
            /// </summary>
            public Criteria ParseOr()
            {
                Criteria left = ParseAnd();
                while (Keyword("OR"))
                    left = new Logic { Left = left, Right = ParseAnd(), IsAnd = false };
                return left;
            }

            private Criteria ParseAnd()
            {
                Criteria left = ParseFactor();
                while (Keyword("AND"))
                    left = new Logic { Left = left, Right = ParseFactor(), IsAnd = true };
                return left;
            }

            private Exception Bad()
            {
                return Err("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another. (criteria: " + s + ")");
            }

            private Criteria ParseFactor()
            {
                SkipWs();
                if (Pos < s.Length && s[Pos] == '(')
                {
                    Pos++;
                    Criteria c = ParseOr();
                    SkipWs();
                    if (Pos >= s.Length || s[Pos] != ')') throw Bad();
                    Pos++;
                    return c;
                }
                string name = ParseName();
                int col = data.ColumnIndex(name, false);
                if (col < 0)
                    throw Err("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another. (field '" + name + "' not found)");
                SkipWs();
                string op;
                if (Keyword("LIKE")) op = "LIKE";
                else
                {
                    int start = Pos;
                    while (Pos < s.Length && "<>=".IndexOf(s[Pos]) >= 0) Pos++;
                    op = s.Substring(start, Pos - start);
                    if (op != "=" && op != "<>" && op != "<" && op != ">" && op != "<=" && op != ">=") throw Bad();
                }
                Compare cmp = new Compare { Col = col, Op = op };
                SkipWs();
                object lit = ParseLiteral(out bool quoted);
                if (lit is DBNull)
                    cmp.Value = lit;
                else if (op == "LIKE")
                {
                    string pat = Convert.ToString(lit, CultureInfo.InvariantCulture);
                    StringBuilder re = new StringBuilder("^");
                    // Wildcards are accepted anywhere in the pattern here, while ADO allows * or %
                    // only at the end of the pattern or at both its ends.
                    foreach (char ch in pat)
                    {
                        if (ch == '%' || ch == '*') re.Append(".*");
                        else if (ch == '_') re.Append('.');
                        else re.Append(Regex.Escape(ch.ToString()));
                    }
                    re.Append('$');
                    cmp.Value = pat;
                    cmp.Like = new Regex(re.ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline);
                }
                else
                {
                    DataTypeEnum t = data.Columns[col].Type;
                    try
                    {
                        cmp.Value = t == DataTypeEnum.adChapter || t == DataTypeEnum.adVariant ? lit : RowData.Coerce(lit, t);
                    }
                    catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
                    {
                        cmp.Value = lit;
                    }
                }
                return cmp;
            }

            private string ParseName()
            {
                SkipWs();
                if (Pos < s.Length && s[Pos] == '[')
                {
                    int end = s.IndexOf(']', Pos);
                    if (end < 0) throw Bad();
                    string n = s.Substring(Pos + 1, end - Pos - 1);
                    Pos = end + 1;
                    return n;
                }
                int start = Pos;
                while (Pos < s.Length && (char.IsLetterOrDigit(s[Pos]) || s[Pos] == '_' || s[Pos] == '.' || s[Pos] == '$' || s[Pos] == '#' || s[Pos] == '@'))
                    Pos++;
                if (Pos == start) throw Bad();
                return s.Substring(start, Pos - start);
            }

            private object ParseLiteral(out bool quoted)
            {
                quoted = false;
                if (Pos >= s.Length) throw Bad();
                char q = s[Pos];
                if (q == '\'' || q == '"' || q == '#')
                {
                    quoted = true;
                    StringBuilder sb = new StringBuilder();
                    Pos++;
                    while (true)
                    {
                        if (Pos >= s.Length) throw Bad();
                        if (s[Pos] == q)
                        {
                            if (q != '#' && Pos + 1 < s.Length && s[Pos + 1] == q) { sb.Append(q); Pos += 2; continue; }
                            Pos++;
                            break;
                        }
                        sb.Append(s[Pos++]);
                    }
                    if (q == '#') return DateTime.Parse(sb.ToString(), CultureInfo.InvariantCulture);
                    return sb.ToString();
                }
                if (Keyword("NULL")) return DBNull.Value;
                int start = Pos;
                while (Pos < s.Length && !char.IsWhiteSpace(s[Pos]) && s[Pos] != ')') Pos++;
                string tok = s.Substring(start, Pos - start);
                if (tok.Length == 0) throw Bad();
                decimal d;
                if (decimal.TryParse(tok, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
                return tok;
            }
        }
    }
}
