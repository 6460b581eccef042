// Stands in for Microsoft SQL Server: translates T-SQL expressions and queries to SQLite SQL
// (names, functions, TOP, string +, N'..', [brackets], dbo., AT TIME ZONE, table hints).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SqlServer
{
    /// <summary>What the translator needs to know about the running code.</summary>
    public interface ITxContext
    {
        TdsType VarType(string name);
        string TableVar(string name);
        string CatalogPrefix(string catalog);
        bool IsStringColumn(string column);
    }

    public class Translator
    {
        public const string NowLocal = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";
        public const string NowUtc = "strftime('%Y-%m-%d %H:%M:%f','now')";

        static readonly Dictionary<string, string> Rename = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) {
            {"ISNULL","ifnull"},{"LEN","tsql_len"},{"DATALENGTH","tsql_datalength"},{"CHARINDEX","tsql_charindex"},{"SUBSTRING","tsql_substring"},
            {"LEFT","tsql_left"},{"RIGHT","tsql_right"},{"NEWID","tsql_newid"},{"STR","tsql_str"},{"SPACE","tsql_space"},{"REPLICATE","tsql_replicate"},
            {"FLOOR","tsql_floor"},{"CEILING","tsql_ceiling"},{"ISNUMERIC","tsql_isnumeric"},{"ISDATE","tsql_isdate"},{"EOMONTH","tsql_eomonth"},
            {"POWER","tsql_power"},{"CONCAT","tsql_concat"},{"REVERSE","tsql_reverse"},{"COUNT_BIG","count"},{"CHAR","char"},{"NCHAR","char"},
            {"ASCII","unicode"},{"UNICODE","unicode"},{"STUFF","tsql_stuff"},{"QUOTENAME","tsql_quotename"},{"PATINDEX","tsql_patindex"},
            {"SQRT","tsql_sqrt"},{"SQUARE","tsql_square"},{"LTRIM","ltrim"},{"RTRIM","rtrim"},{"TRIM","trim"},{"ROUND","tsql_round"},
        };
        static readonly HashSet<string> StrFuncs = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "LTRIM","RTRIM","TRIM","UPPER","LOWER","REPLACE","SUBSTRING","LEFT","RIGHT","STR","SPACE","REPLICATE","CONCAT","REVERSE","CHAR","NCHAR",
            "DATENAME","STUFF","QUOTENAME","NEWID","DB_NAME","USER_NAME","SUSER_SNAME","HOST_NAME","APP_NAME","ERROR_MESSAGE","OBJECT_NAME" };
        static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "NOLOCK","ROWLOCK","UPDLOCK","HOLDLOCK","READPAST","TABLOCK","TABLOCKX","XLOCK","READUNCOMMITTED","READCOMMITTED","PAGLOCK","SERIALIZABLE","REPEATABLEREAD","NOWAIT","INDEX","FORCESEEK" };

        readonly List<Tok> t;
        readonly ITxContext c;
        public readonly HashSet<string> Used;
        readonly List<string> o = new List<string>();
        int lastPrim = -1; bool lastStr; bool forceStr;
        readonly Dictionary<int, string> limits = new Dictionary<int, string>();
        readonly Stack<int> parenStart = new Stack<int>();

        Translator(List<Tok> toks, ITxContext ctx, HashSet<string> used) { t = toks; c = ctx; Used = used; }

        public static string Tx(List<Tok> toks, ITxContext ctx, HashSet<string> used)
        {
            return Tx(toks, 0, toks.Count, ctx, used);
        }
        public static string Tx(List<Tok> toks, int from, int to, ITxContext ctx, HashSet<string> used)
        {
            var tr = new Translator(toks, ctx, used);
            tr.Run(from, to);
            return string.Join(" ", tr.o);
        }

        public static string ParamName(string var) { return "@v_" + var.TrimStart('@').ToLowerInvariant(); }
        public static string Quote(string name) { return "\"" + name.Replace("\"", "\"\"") + "\""; }
        public static string Lit(string s) { return "'" + s.Replace("'", "''") + "'"; }

        void Emit(string s) { o.Add(s); }
        void Prim(int start, bool str) { lastPrim = start; lastStr = str || forceStr; forceStr = false; }

        int Match(int k, int to)
        {
            int depth = 0;
            for (int j = k; j < to; j++)
            {
                if (t[j].IsOp("(")) depth++;
                else if (t[j].IsOp(")")) { depth--; if (depth == 0) return j; }
            }
            return to - 1;
        }

        string Sub(List<Tok> toks) { return Tx(toks, 0, toks.Count, c, Used); }
        string Sub(int from, int to) { return Tx(t, from, to, c, Used); }

        bool NameStringish(int k, int to)
        {
            // last part of a name chain starting at k
            string last = null;
            int j = k;
            while (j < to && t[j].IsName) { last = t[j].Text; if (j + 2 < to && t[j + 1].IsOp(".")) j += 2; else break; }
            return last != null && c.IsStringColumn(last);
        }

        bool RightStringish(int k, int to)
        {
            if (k >= to) return false;
            var x = t[k];
            if (x.K == TK.Str) return true;
            if (x.K == TK.Var) { var vt = c.VarType(x.Text); return vt != null && vt.IsString; }
            if (x.K == TK.Word && k + 1 < to && t[k + 1].IsOp("("))
            {
                if (StrFuncs.Contains(x.Text)) return true;
                if (x.Is("CAST") || x.Is("CONVERT")) return CastType(k, to) is string ct && TdsType.FromName(ct) is TdsType tt && tt.IsString;
                if (x.Is("ISNULL") || x.Is("COALESCE")) return RightStringish(k + 2, to);
                return false;
            }
            if (x.IsName) return NameStringish(k, to);
            if (x.IsOp("(")) return RightStringish(k + 1, to);
            return false;
        }

        string CastType(int k, int to)
        {
            int m = Match(k + 1, to);
            if (t[k].Is("CONVERT"))
            {
                var sb = new StringBuilder();
                int depth = 0;
                for (int j = k + 2; j < m; j++) { if (t[j].IsOp("(")) depth++; if (t[j].IsOp(")")) depth--; if (depth == 0 && t[j].IsOp(",")) break; sb.Append(t[j].Text); }
                return sb.ToString();
            }
            int d = 0;
            for (int j = k + 2; j < m; j++)
            {
                if (t[j].IsOp("(")) d++; else if (t[j].IsOp(")")) d--;
                else if (d == 0 && t[j].Is("AS")) return string.Concat(t.Skip(j + 1).Take(m - j - 1).Select(z => z.Text));
            }
            return null;
        }

        void Run(int from, int to)
        {
            int depth = 0;
            for (int k = from; k < to; k++)
            {
                var x = t[k];
                switch (x.K)
                {
                    case TK.Str: Prim(o.Count, true); Emit(Lit(x.Text)); continue;
                    case TK.Num: Prim(o.Count, false); Emit(x.Text); continue;
                    case TK.Hex: Prim(o.Count, false); Emit("X'" + (x.Text.Length % 2 == 1 ? "0" : "") + x.Text + "'"); continue;
                    case TK.Var:
                        {
                            int st = o.Count;
                            string n = x.Text;
                            if (n.StartsWith("@@"))
                            {
                                string u = n.ToUpperInvariant();
                                // @@VERSION, @@SERVERNAME and @@SERVICENAME become fixed text in
                                // this stub and are not added to Used. SQL Server instead reports
                                // the running server's version string and its server or service
                                // name.
                                if (u == "@@IDENTITY") Emit("@__identity");
                                else if (u == "@@VERSION") Emit("'Microsoft SQL Server (SQLite stand-in)'");
                                else if (u == "@@SERVERNAME" || u == "@@SERVICENAME") Emit("'SQLSTANDIN'");
                                else { Emit("@__" + u.Substring(2).ToLowerInvariant()); }
                                if (u != "@@VERSION" && u != "@@SERVERNAME" && u != "@@SERVICENAME") Used.Add(o[o.Count - 1]);
                                Prim(st, false);
                                continue;
                            }
                            string tv = c.TableVar(n);
                            if (tv != null) { Emit(Quote(tv)); Prim(st, false); continue; }
                            string p = ParamName(n);
                            Used.Add(p);
                            Emit(p);
                            var vt = c.VarType(n);
                            Prim(st, vt != null && vt.IsString);
                            continue;
                        }
                    case TK.Op:
                        {
                            string op = x.Text;
                            if (op == "(")
                            {
                                // (NOLOCK) table hint
                                if (k + 2 < to && Hints.Contains(t[k + 1].Text) && t[k + 2].IsOp(")") && t[k + 1].K == TK.Word) { k += 2; continue; }
                                depth++;
                                parenStart.Push(k > from && t[k - 1].K == TK.Word && o.Count > 0 ? o.Count - 1 : o.Count);
                                Emit("(");
                                continue;
                            }
                            if (op == ")")
                            {
                                string lim;
                                if (limits.TryGetValue(depth, out lim)) { Emit(lim); limits.Remove(depth); }
                                depth--;
                                Emit(")");
                                bool ls = lastStr;
                                Prim(parenStart.Count > 0 ? parenStart.Pop() : o.Count - 1, ls);
                                continue;
                            }
                            if (op == "+")
                            {
                                if (lastStr || RightStringish(k + 1, to)) { Emit("||"); forceStr = true; continue; }
                                Emit("+"); continue;
                            }
                            if (op == "!<") { Emit(">="); continue; }
                            if (op == "!>") { Emit("<="); continue; }
                            // In T-SQL, ^ is bitwise exclusive OR, but this stub emits SQLite's
                            // bitwise OR, so results differ wherever both operands share a set
                            // bit: 6 ^ 3 gives 5 in SQL Server and 7 here.
                            if (op == "^") { Emit("|"); continue; }
                            Emit(op);
                            continue;
                        }
                }
                // dbo.function(...): a user-defined scalar function
                if (x.IsName && x.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && k + 3 < to && t[k + 1].IsOp(".") && t[k + 2].IsName && t[k + 3].IsOp("(") && !(k > 0 && NotExprBefore.Contains(t[k - 1].Text)))
                {
                    int m = Match(k + 3, to);
                    var args = Parser.SplitTop(t, k + 4, m);
                    if (args.Count == 1 && args[0].Count == 0) args.Clear();
                    int st = o.Count;
                    Emit("tsql_udf(" + Lit(t[k + 2].Text) + string.Concat(args.Select(a => ", " + (a.Count == 1 && a[0].Is("DEFAULT") ? "'DEFAULT'" : Sub(a)))) + ")");
                    Prim(st, false);
                    k = m;
                    continue;
                }
                // names and keywords
                if (x.K == TK.Word)
                {
                    string u = x.U;
                    bool call = k + 1 < to && t[k + 1].IsOp("(");
                    if (u == "TOP" && o.Count > 0 && (o[o.Count - 1].Equals("SELECT", StringComparison.OrdinalIgnoreCase) || o[o.Count - 1].Equals("DISTINCT", StringComparison.OrdinalIgnoreCase) || o[o.Count - 1].Equals("UPDATE", StringComparison.OrdinalIgnoreCase) || o[o.Count - 1].Equals("DELETE", StringComparison.OrdinalIgnoreCase)))
                    {
                        string expr; int j;
                        if (t[k + 1].IsOp("(")) { j = Match(k + 1, to); expr = Sub(k + 2, j); }
                        else { j = k + 1; expr = t[j].K == TK.Var ? Sub(j, j + 1) : t[j].Text; }
                        bool pct = j + 1 < to && t[j + 1].Is("PERCENT");
                        if (pct) j++;
                        if (j + 2 < to && t[j + 1].Is("WITH") && t[j + 2].Is("TIES")) j += 2;
                        bool dml = !o[o.Count - 1].Equals("SELECT", StringComparison.OrdinalIgnoreCase) && !o[o.Count - 1].Equals("DISTINCT", StringComparison.OrdinalIgnoreCase);
                        // TOP n PERCENT, TOP on UPDATE or DELETE, and WITH TIES add no LIMIT in
                        // this stub, so every matching row is returned or changed. SQL Server caps
                        // the row count and, with TIES, adds the tied rows.
                        if (!pct && !dml) limits[depth] = "LIMIT " + expr;
                        k = j;
                        continue;
                    }
                    if (u == "AT" && k + 2 < to && t[k + 1].Is("TIME") && t[k + 2].Is("ZONE"))
                    {
                        int st = lastPrim < 0 ? o.Count : lastPrim;
                        string left = string.Join(" ", o.Skip(st));
                        o.RemoveRange(st, o.Count - st);
                        int j = k + 3;
                        int e = j + 1;
                        while (e + 1 < to && t[e].IsOp(".") && t[e + 1].IsName) e += 2;
                        string zone = Sub(j, e);
                        Emit("tsql_attz(" + left + ", " + zone + ")");
                        Prim(st, false);
                        k = e - 1;
                        continue;
                    }
                    // Table hints, whether in WITH(...) or as a bare (NOLOCK) in parentheses, are
                    // dropped here and have no effect. SQL Server uses them to change locking and
                    // index choice.
                    if (u == "WITH" && call && k + 2 < to && Hints.Contains(t[k + 2].Text))
                    {
                        k = Match(k + 1, to);
                        continue;
                    }
                    if (u == "COLLATE" && k + 1 < to && t[k + 1].IsName)
                    {
                        // Only case sensitivity survives: a collation name containing _CS or BIN
                        // becomes BINARY and every other name becomes NOCASE. The accent, width
                        // and code-page settings that SQL Server collations also carry are
                        // ignored.
                        Emit(t[k + 1].Text.IndexOf("_CS", StringComparison.OrdinalIgnoreCase) >= 0 || t[k + 1].Text.IndexOf("BIN", StringComparison.OrdinalIgnoreCase) >= 0 ? "COLLATE BINARY" : "COLLATE NOCASE");
                        k++;
                        continue;
                    }
                    if (u == "CURRENT_TIMESTAMP") { Prim(o.Count, false); Emit(NowLocal); continue; }
                    // These always give 'dbo' in this stub, while SQL Server returns the current
                    // login or database user.
                    if (u == "SYSTEM_USER" || u == "SESSION_USER" || u == "CURRENT_USER") { Prim(o.Count, true); Emit("'dbo'"); continue; }
                    if (call && Function(ref k, to, u)) continue;
                }
                // a (possibly qualified) name
                {
                    int st = o.Count;
                    var parts = new List<Tok>();
                    int j = k;
                    parts.Add(t[j]);
                    while (j + 1 < to && t[j + 1].IsOp("."))
                    {
                        if (j + 2 < to && t[j + 2].IsOp(".")) { parts.Add(null); j += 1; continue; }
                        if (j + 2 < to && (t[j + 2].IsName || t[j + 2].IsOp("*"))) { parts.Add(t[j + 2]); j += 2; continue; }
                        break;
                    }
                    k = j;
                    string prefix = "";
                    if (parts.Count >= 3)
                    {
                        prefix = c.CatalogPrefix(parts[parts.Count - 3] == null ? "" : parts[parts.Count - 3].Text);
                        parts.RemoveRange(0, parts.Count - 2);
                        parts.RemoveAt(0);
                    }
                    else if (parts.Count == 2 && (parts[0] == null || parts[0].Is("dbo") || (parts[0].K == TK.QIdent && parts[0].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase))))
                        parts.RemoveAt(0);
                    else if (parts.Count == 2 && (parts[0].Is("sys") || parts[0].Is("INFORMATION_SCHEMA")))
                    {
                        Emit(parts[0].Text.ToUpperInvariant() == "SYS" ? "sys_" + parts[1].Text.ToLowerInvariant() : "INFORMATION_SCHEMA_" + parts[1].Text.ToUpperInvariant());
                        Prim(st, false);
                        continue;
                    }
                    var sb = new StringBuilder(prefix);
                    for (int p = 0; p < parts.Count; p++)
                    {
                        if (p > 0) sb.Append('.');
                        var pt = parts[p];
                        if (pt == null) continue;
                        if (pt.K == TK.QIdent || (pt.K == TK.Word && pt.Text.Contains("#"))) sb.Append(Quote(pt.Text));
                        else sb.Append(pt.Text);
                    }
                    Emit(sb.ToString());
                    var lastPart = parts[parts.Count - 1];
                    Prim(st, lastPart != null && lastPart.IsName && c.IsStringColumn(lastPart.Text) && !(lastPart.K == TK.Word && IsKeyword(lastPart.U)));
                }
            }
            string l0;
            if (limits.TryGetValue(depth, out l0)) { Emit(l0); limits.Remove(depth); }
        }

        static readonly HashSet<string> NotExprBefore = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "INTO","TABLE","REFERENCES","ON","JOIN","FROM","UPDATE","VIEW","INDEX","EXEC","EXECUTE","APPLY","PROCEDURE","PROC","FUNCTION","TRIGGER","INSERT","DELETE" };
        static readonly HashSet<string> Kw = new HashSet<string> { "SELECT","FROM","WHERE","AND","OR","NOT","NULL","IS","IN","AS","ON","JOIN","INNER","LEFT","RIGHT","OUTER","BY","ORDER","GROUP","HAVING","CASE","WHEN","THEN","ELSE","END","LIKE","BETWEEN","EXISTS","UNION","ALL","DISTINCT","SET","VALUES","INTO","INSERT","UPDATE","DELETE","ASC","DESC" };
        static bool IsKeyword(string u) { return Kw.Contains(u); }

        bool Function(ref int k, int to, string u)
        {
            int m = Match(k + 1, to);
            int st = o.Count;
            var args = Parser.SplitTop(t, k + 2, m);
            if (args.Count == 1 && args[0].Count == 0) args.Clear();
            string res = null; bool str = false;
            switch (u)
            {
                case "GETDATE": case "SYSDATETIME": res = NowLocal; break;
                case "GETUTCDATE": case "SYSUTCDATETIME": res = NowUtc; break;
                case "SCOPE_IDENTITY": res = "@__identity"; Used.Add(res); break;
                case "IDENT_CURRENT": res = "(SELECT seq FROM sqlite_sequence WHERE name = " + Sub(args[0]) + " COLLATE NOCASE)"; break;
                case "ERROR_MESSAGE": res = "@__errmsg"; Used.Add(res); str = true; break;
                case "ERROR_NUMBER": res = "@__errnum"; Used.Add(res); break;
                // ERROR_SEVERITY and ERROR_STATE return the fixed values 16 and 1 here. In SQL
                // Server they report the caught error's own values and give NULL outside a CATCH
                // block.
                case "ERROR_SEVERITY": res = "16"; break;
                case "ERROR_STATE": res = "1"; break;
                case "ERROR_LINE": res = "@__errline"; Used.Add(res); break;
                case "ERROR_PROCEDURE": res = "@__errproc"; Used.Add(res); str = true; break;
                case "DB_NAME": res = "@__dbname"; Used.Add(res); str = true; break;
                // Any argument is ignored, so USER_NAME(id) or SUSER_SNAME(sid) still gives 'dbo',
                // HOST_NAME gives 'localhost' and APP_NAME gives an empty string. SQL Server
                // returns the named user or the session's real workstation and application names.
                case "USER_NAME": case "SUSER_SNAME": case "SUSER_NAME": case "USER": res = "'dbo'"; str = true; break;
                case "HOST_NAME": res = "'localhost'"; str = true; break;
                case "APP_NAME": res = "''"; str = true; break;
                case "OBJECT_ID":
                    {
                        var a0 = args[0];
                        if (a0.Count == 1 && a0[0].K == TK.Str)
                        {
                            string name = a0[0].Text.Replace("[", "").Replace("]", "");
                            bool temp = name.StartsWith("tempdb", StringComparison.OrdinalIgnoreCase) || name.Contains("#");
                            int dot = name.LastIndexOf('.');
                            if (dot >= 0) name = name.Substring(dot + 1);
                            res = temp ? "(SELECT rowid FROM sqlite_temp_master WHERE name = " + Lit(name) + " COLLATE NOCASE AND type = 'table')"
                                       : "(SELECT object_id FROM sys_objects WHERE name = " + Lit(name) + " COLLATE NOCASE)";
                        }
                        else res = "(SELECT object_id FROM sys_objects WHERE name = " + Sub(a0) + " COLLATE NOCASE)";
                        break;
                    }
                case "OBJECTPROPERTY":
                    res = "(SELECT CASE lower(" + Sub(args[1]) + ") WHEN 'isprocedure' THEN type = 'P' WHEN 'isusertable' THEN type = 'U' WHEN 'istable' THEN type = 'U' WHEN 'isview' THEN type = 'V' WHEN 'isindex' THEN type = 'IX' ELSE 0 END FROM sys_objects WHERE object_id = " + Sub(args[0]) + ")";
                    break;
                case "OBJECT_NAME": res = "(SELECT name FROM sys_objects WHERE object_id = " + Sub(args[0]) + ")"; str = true; break;
                case "DATEADD": case "DATEDIFF": case "DATEPART": case "DATENAME":
                    {
                        var sb = new StringBuilder("tsql_" + u.ToLowerInvariant() + "(");
                        sb.Append(Lit(args[0].Count > 0 ? (args[0][0].K == TK.Str ? args[0][0].Text : args[0][0].Text).ToLowerInvariant() : "day"));
                        for (int a = 1; a < args.Count; a++) sb.Append(", ").Append(Sub(args[a]));
                        res = sb.Append(")").ToString();
                        str = u == "DATENAME";
                        break;
                    }
                case "YEAR": case "MONTH": case "DAY":
                    res = "tsql_datepart('" + u.ToLowerInvariant() + "', " + Sub(args[0]) + ")"; break;
                case "CAST":
                    {
                        string type = CastType(k, to);
                        int asAt = -1, d = 0;
                        for (int j = k + 2; j < m; j++)
                        {
                            if (t[j].IsOp("(")) d++; else if (t[j].IsOp(")")) d--;
                            else if (d == 0 && t[j].Is("AS")) asAt = j;
                        }
                        if (asAt < 0) return false;
                        res = "tsql_convert(" + Lit(type) + ", " + Sub(k + 2, asAt) + ")";
                        var tt = TdsType.FromName(type); str = tt != null && tt.IsString;
                        break;
                    }
                // TRY_CONVERT takes exactly the same path as CONVERT, with no separate
                // null-on-failure handling in this translation. In SQL Server, TRY_CONVERT yields
                // NULL where CONVERT would raise an error.
                case "TRY_CONVERT":
                case "CONVERT":
                    {
                        string type = CastType(k, to);
                        var sb = new StringBuilder("tsql_convert(" + Lit(type));
                        for (int a = 1; a < args.Count; a++) sb.Append(", ").Append(Sub(args[a]));
                        res = sb.Append(")").ToString();
                        var tt = TdsType.FromName(type); str = tt != null && tt.IsString;
                        break;
                    }
                case "IIF":
                    res = "(CASE WHEN " + Sub(args[0]) + " THEN " + Sub(args[1]) + " ELSE " + Sub(args[2]) + " END)"; break;
                default:
                    {
                        string rn;
                        if (!Rename.TryGetValue(u, out rn)) return false;
                        res = rn + "(" + string.Join(", ", args.Select(a => Sub(a))) + ")";
                        str = StrFuncs.Contains(u) || ((u == "ISNULL") && args.Count > 0 && RightStringish(k + 2, m));
                        break;
                    }
            }
            Emit(res);
            Prim(st, str);
            k = m;
            return true;
        }
    }
}
