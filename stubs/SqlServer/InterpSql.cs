// Stands in for Microsoft SQL Server: the query and DDL statements (SELECT/INSERT/UPDATE/DELETE, CREATE TABLE/INDEX/VIEW,
// DROP, ALTER TABLE ADD), stored procedure calls and the system procedures the product calls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public partial class Interp
    {
        static readonly HashSet<string> SelectEnd = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "FROM","INTO","WHERE","GROUP","ORDER","UNION","HAVING","OPTION","EXCEPT","INTERSECT","FOR" };

        void RunSql(SqlStmt q)
        {
            var t = q.T;
            switch (q.Kind)
            {
                case "SELECT": RunSelect(t); return;
                case "WITH": RunWith(t); return;
                case "INSERT": RunInsert(t); return;
                case "UPDATE": RunUpdate(t); return;
                case "DELETE": RunDelete(t); return;
                case "CREATE": RunCreate(t); return;
                case "DROP": RunDrop(t); return;
                case "ALTER": RunAlter(t); return;
                case "TRUNCATE":
                    {
                        var toks = new List<Tok> { W("DELETE"), W("FROM") };
                        toks.AddRange(t.Skip(2));
                        NonQuery(toks, CmdDelete, false);
                        using (var cmd = new SqliteCommand("DELETE FROM sqlite_sequence WHERE name = @n", Db)) { cmd.Parameters.AddWithValue("@n", t[t.Count - 1].Text); try { cmd.ExecuteNonQuery(); } catch (SqliteException) { } }
                        return;
                    }
                case "KILL":
                    {
                        int spid = (int)Conv.ToLong(Eval(t.Skip(1).ToList()));
                        Server.Kill(spid, this);
                        return;
                    }
                // GRANT, DENY and REVOKE change no permissions here, and WAITFOR returns at once
                // without waiting. SQL Server applies the permission change, and WAITFOR blocks
                // until the given delay or time.
                case "GRANT": case "DENY": case "REVOKE": case "WAITFOR": return;
                case "BACKUP": // BACKUP DATABASE name TO DISK = 'file': a copy of the catalog's file, made by SQLite
                    {
                        string file = Conv.ToStr(Eval(t.GetRange(6, 1)));
                        // The target file is deleted first, so each backup replaces whatever was
                        // there. With the default NOINIT option, SQL Server instead appends a new
                        // backup set to the existing media.
                        System.IO.File.Delete(file);
                        using (var c = Server.Open(t[2].K == TK.Var ? Conv.ToStr(Eval(t.GetRange(2, 1))) : t[2].Text))
                        using (var cmd = new SqliteCommand("VACUUM INTO @f", c)) { cmd.Parameters.AddWithValue("@f", file); cmd.ExecuteNonQuery(); }
                        return;
                    }
            }
            throw new TSqlError(102, "Incorrect syntax near '" + (t.Count > 0 ? t[0].Text : "") + "'.");
        }

        /// <summary>Finds the end of the top-level select list; handles SELECT @v = ..., alias = expr and INTO.</summary>
        List<Tok> RewriteSelectList(List<Tok> t, out List<string> assign, out List<Tok> into)
        {
            assign = null; into = null; castTypes.Clear();
            int k = 1;
            if (k < t.Count && (t[k].Is("DISTINCT") || t[k].Is("ALL"))) k++;
            if (k < t.Count && t[k].Is("TOP"))
            {
                k++;
                if (t[k].IsOp("(")) { int d = 0; do { if (t[k].IsOp("(")) d++; if (t[k].IsOp(")")) d--; k++; } while (d > 0); }
                else k++;
                if (k < t.Count && t[k].Is("PERCENT")) k++;
                if (k + 1 < t.Count && t[k].Is("WITH") && t[k + 1].Is("TIES")) k += 2;
            }
            int start = k, depth = 0, caseDepth = 0, end = t.Count;
            for (int j = k; j < t.Count; j++)
            {
                var x = t[j];
                if (x.IsOp("(")) depth++;
                else if (x.IsOp(")")) depth--;
                else if (x.Is("CASE")) caseDepth++;
                else if (x.Is("END") && caseDepth > 0) caseDepth--;
                else if (depth == 0 && caseDepth == 0 && x.K == TK.Word && SelectEnd.Contains(x.Text)) { end = j; break; }
            }
            var items = Parser.SplitTop(t, start, end);
            var r = new List<Tok>(t.Take(start));
            bool first = true;
            foreach (var it in items)
            {
                if (!first) r.Add(new Tok { K = TK.Op, Text = "," });
                first = false;
                if (it.Count >= 2 && it[0].K == TK.Var && it[1].K == TK.Op && it[1].Text.EndsWith("=") && !it[0].Text.StartsWith("@@"))
                {
                    if (assign == null) assign = new List<string>();
                    assign.Add(it[0].Text);
                    r.AddRange(it.Skip(2));
                }
                else if (it.Count >= 3 && it[0].IsName && it[1].IsOp("=") && !(it[0].K == TK.Word && (it[0].Is("CASE") || it[0].Is("NULL"))))
                {
                    r.AddRange(it.Skip(2));
                    r.Add(W("AS")); r.Add(new Tok { K = TK.QIdent, Text = it[0].Text });
                }
                else if (it.Count >= 3 && it[0].K == TK.Str && it[1].IsOp("="))
                {
                    r.AddRange(it.Skip(2));
                    r.Add(W("AS")); r.Add(new Tok { K = TK.QIdent, Text = it[0].Text });
                }
                else
                {
                    r.AddRange(it);
                    // CAST(x AS type) AS name: the column keeps the type (SQLite gives an expression none)
                    int asAt = -1;
                    for (int j = 2, d = 1; j < it.Count - 3 && asAt < 0; j++) { if (it[j].IsOp("(")) d++; else if (it[j].IsOp(")")) d--; else if (d == 1 && it[j].Is("AS")) asAt = j; }
                    if (it.Count > 6 && it[0].Is("CAST") && asAt > 0 && it[it.Count - 2].Is("AS") && it[it.Count - 3].IsOp(")")) castTypes[it[it.Count - 1].Text] = it[asAt + 1].Text;
                }
            }
            int rest = end;
            if (rest < t.Count && t[rest].Is("INTO"))
            {
                int j = rest + 1;
                into = new List<Tok> { t[j] };
                j++;
                while (j + 1 < t.Count && t[j].IsOp(".")) { into.Add(t[j]); into.Add(t[j + 1]); j += 2; }
                rest = j;
            }
            r.AddRange(t.Skip(rest));
            return r;
        }

        void RunSelect(List<Tok> t)
        {
            List<string> assign; List<Tok> into;
            var toks = RewriteSelectList(t, out assign, out into);
            if (into != null)
            {
                bool temp = into[into.Count - 1].Text.StartsWith("#");
                var used0 = new HashSet<string>();
                string name = Translator.Tx(into, this, used0);
                string sql = "CREATE " + (temp ? "TEMP " : "") + "TABLE " + name + " AS " + Translator.Tx(toks, this, used0);
                long n;
                using (var cmd = Cmd(sql, used0)) cmd.ExecuteNonQuery();
                using (var cmd = new SqliteCommand("SELECT count(*) FROM " + name, Db)) n = (long)cmd.ExecuteScalar();
                if (temp && F.Depth > 0) F.TempTables.Add(into[into.Count - 1].Text);
                SchemaChanged();
                Done(CmdSelect, n);
                return;
            }
            var used = new HashSet<string>();
            string q = Translator.Tx(toks, this, used);
            if (assign != null)
            {
                long n = 0;
                using (var cmd = Cmd(q, used))
                using (var r = cmd.ExecuteReader())
                {
                    var vals = new List<object[]>();
                    while (r.Read())
                    {
                        n++;
                        for (int i = 0; i < assign.Count && i < r.FieldCount; i++) Assign(assign[i], Get(r, i));
                    }
                }
                F.RowCount = n; F.ErrorNumber = 0;
                return;
            }
            Query(q, used);
        }

        void Query(string sql, HashSet<string> used)
        {
            List<Column> cols; List<object[]> rows;
            using (var cmd = Cmd(sql, used))
            using (var r = cmd.ExecuteReader())
                rows = Materialize(r, out cols);
            if (cols.Count == 0) { Done(CmdSelect, 0); return; }
            Sink.Result(cols, rows);
            Done(CmdSelect, rows.Count);
        }

        void RunWith(List<Tok> t)
        {
            // find the statement after the CTE definitions
            int depth = 0, k;
            for (k = 1; k < t.Count; k++)
            {
                if (t[k].IsOp("(")) depth++;
                else if (t[k].IsOp(")")) depth--;
                else if (depth == 0 && (t[k].Is("SELECT") || t[k].Is("INSERT") || t[k].Is("UPDATE") || t[k].Is("DELETE"))) break;
            }
            var used = new HashSet<string>();
            if (k < t.Count && t[k].Is("SELECT"))
            {
                List<string> assign; List<Tok> into;
                var sel = RewriteSelectList(t.Skip(k).ToList(), out assign, out into);
                var all = t.Take(k).Concat(sel).ToList();
                Query(Translator.Tx(all, this, used), used);
                return;
            }
            NonQuery(t, k < t.Count && t[k].Is("INSERT") ? CmdInsert : k < t.Count && t[k].Is("DELETE") ? CmdDelete : CmdUpdate, false);
        }

        long NonQuery(List<Tok> toks, int cmdKind, bool identity)
        {
            var used = new HashSet<string>();
            string sql = Translator.Tx(toks, this, used);
            return NonQuerySql(sql, used, cmdKind, identity);
        }

        long NonQuerySql(string sql, HashSet<string> used, int cmdKind, bool identity)
        {
            long n;
            using (var cmd = Cmd(sql, used))
            {
                n = cmd.ExecuteNonQuery();
            }
            if (identity && n > 0) using (var c2 = new SqliteCommand("SELECT last_insert_rowid()", Db)) F.Identity = c2.ExecuteScalar();
            Done(cmdKind, n);
            return n;
        }

        int TopLevel(List<Tok> t, int from, params string[] words)
        {
            int depth = 0;
            for (int k = from; k < t.Count; k++)
            {
                if (t[k].IsOp("(")) depth++;
                else if (t[k].IsOp(")")) depth--;
                else if (depth == 0 && t[k].K == TK.Word && words.Any(w => t[k].Is(w))) return k;
            }
            return -1;
        }

        void RunInsert(List<Tok> t)
        {
            var toks = new List<Tok>(t);
            if (!toks[1].Is("INTO")) toks.Insert(1, W("INTO"));
            int ex = TopLevel(toks, 2, "EXEC", "EXECUTE");
            if (ex > 0)
            {
                // INSERT INTO target [(cols)] EXEC proc ...
                var p = new Parser(toks.Skip(ex).ToList());
                var es = (ExecStmt)p.Statement();
                var cap = new CaptureSink();
                var old = Sink; Sink = cap;
                try { Exec(es); } finally { Sink = old; }
                var head = toks.Take(ex).ToList();
                var used = new HashSet<string>();
                string target = Translator.Tx(head, this, used);
                long n = 0;
                foreach (var row in cap.Rows)
                {
                    var sb = new StringBuilder(target).Append(" VALUES (");
                    using (var cmd = Cmd("", used))
                    {
                        for (int i = 0; i < row.Length; i++)
                        {
                            if (i > 0) sb.Append(", ");
                            sb.Append("@__c" + i);
                            cmd.Parameters.AddWithValue("@__c" + i, Conv.ForSqlite(row[i]));
                        }
                        cmd.CommandText = sb.Append(")").ToString();
                        n += cmd.ExecuteNonQuery();
                    }
                }
                Done(CmdInsert, n);
                return;
            }
            int sel = TopLevel(toks, 2, "SELECT");
            if (sel > 0)
            {
                List<string> a; List<Tok> into;
                var s2 = RewriteSelectList(toks.Skip(sel).ToList(), out a, out into);
                toks = toks.Take(sel).Concat(s2).ToList();
            }
            NonQuery(toks, CmdInsert, true);
        }

        /// <summary>Reads "name [AS] alias" from a FROM list at k; returns the index after it.</summary>
        int TableRef(List<Tok> t, int k, int end, out List<Tok> name, out string alias)
        {
            name = new List<Tok> { t[k] }; k++;
            while (k + 1 < end && t[k].IsOp("."))
            {
                name.Add(t[k]);
                if (t[k + 1].IsOp(".")) { k++; continue; }
                name.Add(t[k + 1]); k += 2;
            }
            alias = null;
            if (k < end && t[k].Is("AS")) k++;
            if (k < end && t[k].IsName && !(t[k].K == TK.Word && (SelectEnd.Contains(t[k].Text) || t[k].Is("INNER") || t[k].Is("LEFT") || t[k].Is("RIGHT") || t[k].Is("JOIN") || t[k].Is("CROSS") || t[k].Is("FULL") || t[k].Is("ON") || t[k].Is("WITH") || t[k].Is("SET"))))
            { alias = t[k].Text; k++; }
            if (k < end && t[k].Is("WITH") && k + 1 < end && t[k + 1].IsOp("(")) { int d = 0; do { if (t[k].IsOp("(")) d++; if (t[k].IsOp(")")) d--; k++; } while (d > 0 && k < end); }
            else if (k + 2 < end && t[k].IsOp("(") && t[k + 1].Is("NOLOCK")) k += 3;
            return k;
        }

        /// <summary>Turns "FROM T x JOIN B ON c ... WHERE w" with target x into (table, alias, from-rest, extra-where).</summary>
        bool SplitFrom(List<Tok> t, int from, int where, string target, out List<Tok> table, out string alias, out List<Tok> rest, out List<Tok> cond)
        {
            List<Tok> name; string al;
            int k = TableRef(t, from + 1, where, out name, out al);
            table = name; alias = al; rest = new List<Tok>(); cond = null;
            string tname = name[name.Count - 1].Text;
            if (!(string.Equals(target, al, StringComparison.OrdinalIgnoreCase) || string.Equals(target, tname, StringComparison.OrdinalIgnoreCase))) return false;
            if (k >= where) return true;
            // k at [INNER] JOIN or ','
            if (t[k].IsOp(",")) { rest.AddRange(t.Skip(k + 1).Take(where - k - 1)); return true; }
            if (t[k].Is("INNER")) k++;
            if (!t[k].Is("JOIN")) return false;
            k++;
            int on = TopLevel(t, k, "ON");
            if (on < 0 || on > where) return false;
            rest.AddRange(t.Skip(k).Take(on - k));
            int next = k;
            int depth = 0; int j;
            for (j = on + 1; j < where; j++)
            {
                if (t[j].IsOp("(")) depth++;
                else if (t[j].IsOp(")")) depth--;
                else if (depth == 0 && (t[j].Is("JOIN") || t[j].Is("INNER") || t[j].Is("LEFT") || t[j].Is("RIGHT") || t[j].Is("CROSS") || t[j].Is("FULL"))) break;
            }
            cond = t.Skip(on + 1).Take(j - on - 1).ToList();
            rest.AddRange(t.Skip(j).Take(where - j));
            return true;
        }

        void RunUpdate(List<Tok> t)
        {
            int k = 1;
            if (t[k].Is("TOP")) { k++; if (t[k].IsOp("(")) { while (!t[k].IsOp(")")) k++; } k++; }
            int set = TopLevel(t, k, "SET");
            var targetToks = t.Skip(k).Take(set - k).ToList();
            int from = TopLevel(t, set, "FROM");
            int where = TopLevel(t, set, "WHERE");
            int setEnd = from > 0 ? from : where > 0 ? where : t.Count;
            // SET list: strip qualifiers from the assigned columns
            var sets = Parser.SplitTop(t, set + 1, setEnd);
            var setToks = new List<Tok>();
            var assignVars = new List<Tuple<string, List<Tok>>>();
            foreach (var s in sets)
            {
                int eq = 0;
                while (eq < s.Count && !(s[eq].K == TK.Op && s[eq].Text.EndsWith("="))) eq++;
                if (s[0].K == TK.Var && eq == 1)
                {
                    // SET @v = expr (or @v = col = expr)
                    assignVars.Add(Tuple.Create(s[0].Text, s.Skip(2).ToList()));
                    continue;
                }
                if (setToks.Count > 0) setToks.Add(new Tok { K = TK.Op, Text = "," });
                setToks.Add(s[eq - 1]);
                string op = s[eq].Text;
                setToks.Add(new Tok { K = TK.Op, Text = "=" });
                if (op != "=")
                {
                    setToks.Add(s[eq - 1]); setToks.Add(new Tok { K = TK.Op, Text = op.Substring(0, 1) });
                    setToks.Add(new Tok { K = TK.Op, Text = "(" }); setToks.AddRange(s.Skip(eq + 1)); setToks.Add(new Tok { K = TK.Op, Text = ")" });
                }
                else setToks.AddRange(s.Skip(eq + 1));
            }
            var toks = new List<Tok> { W("UPDATE") };
            List<Tok> whereToks = where > 0 ? t.Skip(where + 1).ToList() : null;
            if (from > 0 && targetToks.Count == 1)
            {
                List<Tok> table, rest, cond; string alias;
                if (SplitFrom(t, from, where > 0 ? where : t.Count, targetToks[0].Text, out table, out alias, out rest, out cond))
                {
                    toks.AddRange(table);
                    if (alias != null) { toks.Add(W("AS")); toks.Add(new Tok { K = TK.QIdent, Text = alias }); }
                    toks.Add(W("SET")); toks.AddRange(setToks);
                    if (rest.Count > 0) { toks.Add(W("FROM")); toks.AddRange(rest); }
                    var w = new List<Tok>();
                    if (cond != null) { w.Add(new Tok { K = TK.Op, Text = "(" }); w.AddRange(cond); w.Add(new Tok { K = TK.Op, Text = ")" }); }
                    if (whereToks != null) { if (w.Count > 0) w.Add(W("AND")); w.Add(new Tok { K = TK.Op, Text = "(" }); w.AddRange(whereToks); w.Add(new Tok { K = TK.Op, Text = ")" }); }
                    if (w.Count > 0) { toks.Add(W("WHERE")); toks.AddRange(w); }
                    FinishUpdate(toks, assignVars, table, alias, w);
                    return;
                }
            }
            toks.AddRange(targetToks);
            toks.Add(W("SET")); toks.AddRange(setToks);
            toks.AddRange(t.Skip(setEnd));
            FinishUpdate(toks, assignVars, targetToks, null, whereToks);
        }

        void FinishUpdate(List<Tok> toks, List<Tuple<string, List<Tok>>> assignVars, List<Tok> table, string alias, List<Tok> where)
        {
            if (assignVars.Count > 0)
            {
                // UPDATE ... SET @v = expr: give @v the value for the (last) row updated, read before the update
                foreach (var av in assignVars)
                {
                    var q = new List<Tok> { W("SELECT") };
                    q.AddRange(av.Item2);
                    q.Add(W("FROM")); q.AddRange(table);
                    if (alias != null) q.Add(new Tok { K = TK.QIdent, Text = alias });
                    if (where != null && where.Count > 0) { q.Add(W("WHERE")); q.AddRange(where); }
                    var used = new HashSet<string>();
                    using (var cmd = Cmd(Translator.Tx(q, this, used), used))
                    using (var r = cmd.ExecuteReader())
                        while (r.Read()) Assign(av.Item1, Get(r, 0));
                }
                if (toks.Count <= 3 || !toks.Any(x => x.Is("SET"))) return;
                int si = toks.FindIndex(x => x.Is("SET"));
                if (si == toks.Count - 1 || toks[si + 1].Is("WHERE") || toks[si + 1].Is("FROM")) return;
            }
            NonQuery(toks, CmdUpdate, false);
        }

        void RunDelete(List<Tok> t)
        {
            int k = 1;
            if (t[k].Is("TOP")) { k++; if (t[k].IsOp("(")) { while (!t[k].IsOp(")")) k++; } k++; }
            var toks = new List<Tok> { W("DELETE") };
            if (t[k].Is("FROM")) k++;
            int from2 = TopLevel(t, k, "FROM");
            int where = TopLevel(t, k, "WHERE");
            if (from2 > 0)
            {
                string target = t[from2 - 1].Text;
                List<Tok> table, rest, cond; string alias;
                int wend = where > 0 ? where : t.Count;
                List<Tok> name; string al;
                TableRef(t, from2 + 1, wend, out name, out al);
                // DELETE FROM T WHERE rowid IN (SELECT x.rowid FROM ... WHERE ...)
                var q = new List<Tok> { W("DELETE"), W("FROM") };
                q.AddRange(name);
                q.Add(W("WHERE")); q.Add(W("rowid")); q.Add(W("IN")); q.Add(new Tok { K = TK.Op, Text = "(" });
                q.Add(W("SELECT")); q.Add(new Tok { K = TK.QIdent, Text = target }); q.Add(new Tok { K = TK.Op, Text = "." }); q.Add(W("rowid"));
                q.AddRange(t.Skip(from2));
                q.Add(new Tok { K = TK.Op, Text = ")" });
                NonQuery(q, CmdDelete, false);
                return;
            }
            toks.Add(W("FROM"));
            toks.AddRange(t.Skip(k));
            NonQuery(toks, CmdDelete, false);
        }

        // ---------------- DDL ----------------
        void RunCreate(List<Tok> t)
        {
            int k = 1;
            if (t[k].Is("TABLE")) { CreateTable(t, false); return; }
            bool unique = false;
            while (k < t.Count && (t[k].Is("UNIQUE") || t[k].Is("CLUSTERED") || t[k].Is("NONCLUSTERED"))) { if (t[k].Is("UNIQUE")) unique = true; k++; }
            if (t[k].Is("INDEX"))
            {
                string ix = t[k + 1].Text;
                int on = k + 2; // ON
                int p = TopLevel(t, on, "(") ;
                int open = t.FindIndex(on, x => x.IsOp("("));
                int close = open; int d = 0;
                for (int j = open; j < t.Count; j++) { if (t[j].IsOp("(")) d++; if (t[j].IsOp(")")) { d--; if (d == 0) { close = j; break; } } }
                var tableToks = t.Skip(on + 1).Take(open - on - 1).ToList();
                var cols = t.Skip(open).Take(close - open + 1).ToList();
                var used = new HashSet<string>();
                string tname = Translator.Tx(tableToks, this, used);
                // IF NOT EXISTS makes a second CREATE INDEX with the same name do nothing. SQL
                // Server raises an error when an index of that name already exists on the table.
                string sql = "CREATE " + (unique ? "UNIQUE " : "") + "INDEX IF NOT EXISTS " + Translator.Quote(tableToks[tableToks.Count - 1].Text + "_" + ix) + " ON " + tname + " " + Translator.Tx(cols, this, used);
                Exec0(sql);
                return;
            }
            if (t[k].Is("VIEW"))
            {
                int asAt = TopLevel(t, k, "AS");
                var nameToks = t.Skip(k + 1).Take(asAt - k - 1).ToList();
                List<string> a; List<Tok> into;
                var sel = RewriteSelectList(t.Skip(asAt + 1).ToList(), out a, out into);
                var used = new HashSet<string>();
                Exec0("CREATE VIEW " + Translator.Tx(nameToks, this, used) + " AS " + Translator.Tx(sel, this, used));
                SchemaChanged();
                return;
            }
            // CREATE USER/LOGIN/ROLE/SCHEMA/STATISTICS/TYPE/DATABASE...: nothing to keep
        }

        static readonly HashSet<string> TextTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier", "xml" };
        /// <summary>An identity column of these types keeps its type as its collation (Functions.IdentityType).</summary>
        static readonly HashSet<string> IdentityTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "smallint", "tinyint", "bigint" };

        public void CreateTable(List<Tok> t, bool forceTemp)
        {
            int open = t.FindIndex(x => x.IsOp("("));
            var nameToks = t.Skip(2).Take(open - 2).ToList();
            bool temp = forceTemp || nameToks[nameToks.Count - 1].Text.StartsWith("#");
            int close = open, d = 0;
            for (int j = open; j < t.Count; j++) { if (t[j].IsOp("(")) d++; if (t[j].IsOp(")")) { d--; if (d == 0) { close = j; break; } } }
            var defs = Parser.SplitTop(t, open + 1, close);
            var used = new HashSet<string>();
            string tname = Translator.Tx(nameToks, this, used);
            var cols = new List<string>();
            var cons = new List<string>();
            string identity = null;
            var pkCols = new List<string>();
            string pkConstraint = null;
            foreach (var def0 in defs)
            {
                var def = def0;
                if (def.Count == 0) continue;
                if (def[0].Is("CONSTRAINT")) def = def.Skip(2).ToList();
                // FOREIGN KEY, CHECK and INDEX table constraints are read past and never created,
                // so nothing enforces them. SQL Server enforces foreign keys and check constraints
                // and builds the index.
                if (def[0].Is("PRIMARY") || def[0].Is("UNIQUE") || def[0].Is("FOREIGN") || def[0].Is("CHECK") || def[0].Is("INDEX"))
                {
                    if (def[0].Is("PRIMARY") || def[0].Is("UNIQUE"))
                    {
                        int po = def.FindIndex(x => x.IsOp("("));
                        int pc = def.FindIndex(x => x.IsOp(")"));
                        var list = def.Skip(po + 1).Take(pc - po - 1).Where(x => x.IsName && !x.Is("ASC") && !x.Is("DESC")).Select(x => Translator.Quote(x.Text)).ToList();
                        if (def[0].Is("PRIMARY")) { pkCols = list; pkConstraint = string.Join(", ", list); }
                        else cons.Add("UNIQUE (" + string.Join(", ", list) + ")");
                    }
                    continue;
                }
                // column definition
                string col = def[0].Text;
                if (def.Count > 2 && def[1].Is("AS"))
                {
                    cols.Add(Translator.Quote(col) + " GENERATED ALWAYS AS (" + Translator.Tx(def, 2, def.Count, this, used) + ") VIRTUAL");
                    continue;
                }
                int k = 1;
                var tsb = new StringBuilder();
                if (k < def.Count && def[k].IsName) { tsb.Append(def[k].Text); k++; }
                while (k + 1 < def.Count && def[k].IsOp(".")) { tsb.Clear(); tsb.Append(def[k + 1].Text); k += 2; }
                if (k < def.Count && def[k].IsOp("("))
                {
                    tsb.Append('(');
                    k++;
                    while (k < def.Count && !def[k].IsOp(")")) { tsb.Append(def[k].Is("max") ? "2147483647" : def[k].Text); k++; }
                    tsb.Append(')'); k++;
                }
                string type = tsb.ToString();
                string baseType = type.Split('(')[0];
                var sb = new StringBuilder(Translator.Quote(col)).Append(' ');
                bool isIdentity = false, notNull = false, pkInline = false, uniqueInline = false;
                string dflt = null;
                while (k < def.Count)
                {
                    var x = def[k];
                    // The seed and increment inside IDENTITY(...) are skipped, so numbering always
                    // follows SQLite AUTOINCREMENT from 1 in steps of 1. SQL Server starts at the
                    // declared seed and adds the declared increment.
                    if (x.Is("IDENTITY")) { isIdentity = true; k++; if (k < def.Count && def[k].IsOp("(")) { while (!def[k].IsOp(")")) k++; k++; } continue; }
                    if (x.Is("NOT") && k + 1 < def.Count && def[k + 1].Is("NULL")) { notNull = true; k += 2; continue; }
                    if (x.Is("NOT") && k + 1 < def.Count && def[k + 1].Is("FOR")) { k += 3; continue; }
                    if (x.Is("NULL")) { k++; continue; }
                    if (x.Is("CONSTRAINT")) { k += 2; continue; }
                    if (x.Is("DEFAULT"))
                    {
                        k++;
                        int st = k;
                        if (def[k].IsOp("(")) { int dd = 0; do { if (def[k].IsOp("(")) dd++; if (def[k].IsOp(")")) dd--; k++; } while (dd > 0 && k < def.Count); }
                        else { if (def[k].IsOp("-")) k++; k++; if (k < def.Count && def[k].IsOp("(")) { int dd = 0; do { if (def[k].IsOp("(")) dd++; if (def[k].IsOp(")")) dd--; k++; } while (dd > 0 && k < def.Count); } }
                        dflt = "(" + Translator.Tx(def, st, k, this, used) + ")";
                        continue;
                    }
                    if (x.Is("PRIMARY")) { pkInline = true; k += 2; continue; }
                    if (x.Is("UNIQUE")) { uniqueInline = true; k++; continue; }
                    if (x.Is("CLUSTERED") || x.Is("NONCLUSTERED") || x.Is("ROWGUIDCOL") || x.Is("SPARSE") || x.Is("ASC") || x.Is("DESC")) { k++; continue; }
                    if (x.Is("COLLATE")) { k += 2; continue; }
                    // An inline REFERENCES clause and its ON DELETE/ON UPDATE actions are consumed
                    // without creating a foreign key. SQL Server enforces the reference and runs
                    // the cascade actions.
                    if (x.Is("REFERENCES"))
                    {
                        k++;
                        while (k < def.Count && (def[k].IsName || def[k].IsOp("."))) k++;
                        if (k < def.Count && def[k].IsOp("(")) { while (!def[k].IsOp(")")) k++; k++; }
                        while (k < def.Count && (def[k].Is("ON") || def[k].Is("DELETE") || def[k].Is("UPDATE") || def[k].Is("CASCADE") || def[k].Is("NO") || def[k].Is("ACTION") || def[k].Is("SET") || def[k].Is("NULL") || def[k].Is("DEFAULT"))) k++;
                        continue;
                    }
                    // Inline CHECK and FOREIGN clauses are skipped up to their closing parenthesis
                    // and never enforced, unlike in SQL Server.
                    if (x.Is("CHECK") || x.Is("FOREIGN")) { k++; while (k < def.Count && !def[k].IsOp("(")) k++; int dd = 0; do { if (def[k].IsOp("(")) dd++; if (def[k].IsOp(")")) dd--; k++; } while (dd > 0 && k < def.Count); continue; }
                    k++;
                }
                if (isIdentity) { identity = col; sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT" + (IdentityTypes.Contains(baseType) ? " COLLATE " + baseType : "")); }
                else
                {
                    sb.Append(type.Length > 0 ? type : "sql_variant");
                    if (notNull) sb.Append(" NOT NULL");
                    if (dflt != null) sb.Append(" DEFAULT ").Append(dflt);
                    if (TextTypes.Contains(baseType)) sb.Append(" COLLATE NOCASE");
                    if (pkInline) pkCols = new List<string> { Translator.Quote(col) };
                    if (uniqueInline) cons.Add("UNIQUE (" + Translator.Quote(col) + ")");
                }
                cols.Add(sb.ToString());
            }
            if (pkCols.Count > 0)
            {
                if (identity == null) cons.Insert(0, "PRIMARY KEY (" + string.Join(", ", pkCols) + ")");
                else if (!(pkCols.Count == 1 && pkCols[0] == Translator.Quote(identity))) cons.Insert(0, "UNIQUE (" + string.Join(", ", pkCols) + ")");
            }
            string sql = "CREATE " + (temp ? "TEMP " : "") + "TABLE " + tname + " (" + string.Join(", ", cols.Concat(cons)) + ")";
            using (var cmd = Cmd(sql, used)) cmd.ExecuteNonQuery();
            if (temp && F.Depth > 0 && !forceTemp) F.TempTables.Add(nameToks[nameToks.Count - 1].Text);
            SchemaChanged();
        }

        void RunDrop(List<Tok> t)
        {
            string what = t[1].U;
            int k = 2;
            bool ifExists = false;
            if (k + 1 < t.Count && t[k].Is("IF") && t[k + 1].Is("EXISTS")) { ifExists = true; k += 2; }
            var names = Parser.SplitTop(t, k, t.Count);
            foreach (var n in names)
            {
                var used = new HashSet<string>();
                // Only TABLE, VIEW, PROC/PROCEDURE and INDEX match a case. Other kinds, such as
                // FUNCTION, TRIGGER or SCHEMA, fall through with no change and no error, and SQL
                // Server would drop the object or report that it is missing.
                switch (what)
                {
                    case "TABLE": case "VIEW":
                        Exec0("DROP " + what + (ifExists ? " IF EXISTS " : " ") + Translator.Tx(n, this, used));
                        break;
                    case "PROC": case "PROCEDURE":
                        using (var cmd = new SqliteCommand("DELETE FROM __procs WHERE name = @n", Db))
                        {
                            cmd.Parameters.AddWithValue("@n", n[n.Count - 1].Text);
                            if (cmd.ExecuteNonQuery() == 0 && !ifExists) throw new TSqlError(3701, "Cannot drop the procedure '" + n[n.Count - 1].Text + "', because it does not exist or you do not have permission.");
                        }
                        Server.ForgetProc(Catalog, n[n.Count - 1].Text);
                        break;
                    case "INDEX":
                        {
                            int on = n.FindIndex(x => x.Is("ON"));
                            string ix, tb;
                            if (on > 0) { ix = n[on - 1].Text; tb = n[n.Count - 1].Text; }
                            else { ix = n[n.Count - 1].Text; tb = n.Count >= 3 ? n[n.Count - 3].Text : ""; }
                            // IF EXISTS is always added, so dropping a missing index succeeds
                            // silently. Without IF EXISTS, SQL Server raises an error for an index
                            // that does not exist.
                            Exec0("DROP INDEX IF EXISTS " + Translator.Quote(tb + "_" + ix));
                            break;
                        }
                }
            }
            SchemaChanged();
        }

        void RunAlter(List<Tok> t)
        {
            // Any ALTER other than ALTER TABLE, such as ALTER PROCEDURE or ALTER VIEW, returns
            // without changing anything. SQL Server replaces the object's definition.
            if (!t[1].Is("TABLE")) return;
            int k = 2;
            var nameToks = new List<Tok>();
            while (k < t.Count && (t[k].IsName || t[k].IsOp(".")) && !t[k].Is("ADD") && !t[k].Is("DROP") && !t[k].Is("ALTER") && !t[k].Is("WITH") && !t[k].Is("CHECK") && !t[k].Is("NOCHECK")) { nameToks.Add(t[k]); k++; }
            var used = new HashSet<string>();
            string tname = Translator.Tx(nameToks, this, used);
            if (k >= t.Count) return;
            if (t[k].Is("ADD"))
            {
                foreach (var def in Parser.SplitTop(t, k + 1, t.Count))
                {
                    if (def.Count == 0) continue;
                    var cdef = def;
                    string cname = null;
                    if (cdef[0].Is("CONSTRAINT")) { cname = cdef[1].Text; cdef = cdef.Skip(2).ToList(); }
                    if (cdef[0].Is("DEFAULT")) { AddDefault(nameToks[nameToks.Count - 1].Text, tname, cdef, used); continue; }
                    if (cdef[0].Is("PRIMARY") || cdef[0].Is("UNIQUE"))
                    {
                        int po = cdef.FindIndex(x => x.IsOp("(")), pc = cdef.FindIndex(x => x.IsOp(")"));
                        var list = cdef.Skip(po + 1).Take(pc - po - 1).Where(x => x.IsName && !x.Is("ASC") && !x.Is("DESC")).Select(x => Translator.Quote(x.Text)).ToList();
                        bool rowidPk = false;
                        using (var cmd = new SqliteCommand("SELECT count(*) FROM pragma_table_info(@t) WHERE pk = 1 AND lower(type) = 'integer' AND name = @c COLLATE NOCASE", Db))
                        {
                            cmd.Parameters.AddWithValue("@t", nameToks[nameToks.Count - 1].Text);
                            cmd.Parameters.AddWithValue("@c", list.Count == 1 ? list[0].Trim('"') : "");
                            rowidPk = list.Count == 1 && Convert.ToInt64(cmd.ExecuteScalar()) > 0;
                        }
                        if (!rowidPk) Exec0("CREATE UNIQUE INDEX IF NOT EXISTS " + Translator.Quote(nameToks[nameToks.Count - 1].Text + "_" + (cname ?? string.Join("_", list).Replace("\"", ""))) + " ON " + tname + " (" + string.Join(", ", list) + ")");
                        continue;
                    }
                    // Added FOREIGN KEY and CHECK constraints are passed over and not enforced,
                    // whereas SQL Server validates existing rows against them and enforces them
                    // from then on.
                    if (cdef[0].Is("FOREIGN") || cdef[0].Is("CHECK")) continue;
                    // reuse CREATE TABLE's column translation through a scratch table definition
                    var toks = new List<Tok> { W("CREATE"), W("TABLE"), new Tok { K = TK.QIdent, Text = "#__alter" }, new Tok { K = TK.Op, Text = "(" } };
                    toks.AddRange(def); toks.Add(new Tok { K = TK.Op, Text = ")" });
                    Exec0("DROP TABLE IF EXISTS temp.\"#__alter\"");
                    CreateTable(toks, true);
                    string colSql;
                    using (var cmd = new SqliteCommand("SELECT sql FROM sqlite_temp_master WHERE name = '#__alter'", Db)) colSql = (string)cmd.ExecuteScalar();
                    Exec0("DROP TABLE IF EXISTS temp.\"#__alter\"");
                    int o = colSql.IndexOf('(');
                    string coldef = colSql.Substring(o + 1, colSql.LastIndexOf(')') - o - 1);
                    Exec0("ALTER TABLE " + tname + " ADD COLUMN " + coldef);
                }
                SchemaChanged();
                return;
            }
            // Only ADD and DROP COLUMN make changes. ALTER COLUMN, DROP CONSTRAINT and the other
            // ALTER TABLE actions fall through without error or effect, unlike SQL Server.
            if (t[k].Is("DROP") && k + 1 < t.Count && t[k + 1].Is("COLUMN"))
            {
                foreach (var c in Parser.SplitTop(t, k + 2, t.Count)) Exec0("ALTER TABLE " + tname + " DROP COLUMN " + Translator.Quote(c[c.Count - 1].Text));
                SchemaChanged();
            }
        }

        /// <summary>ALTER TABLE t ADD [CONSTRAINT n] DEFAULT (expr) FOR col: rebuilds the table with the default in its column.</summary>
        void AddDefault(string table, string tname, List<Tok> def, HashSet<string> used)
        {
            int forAt = def.FindLastIndex(x => x.Is("FOR"));
            if (forAt < 0) return;
            string col = def[forAt + 1].Text;
            string expr = Translator.Tx(def, 1, forAt, this, used);
            string sql;
            using (var cmd = new SqliteCommand("SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @n COLLATE NOCASE", Db))
            {
                cmd.Parameters.AddWithValue("@n", table);
                sql = cmd.ExecuteScalar() as string;
            }
            if (sql == null) throw new TSqlError(4902, "Cannot find the object \"" + table + "\" because it does not exist or you do not have permissions.");
            // find the column definition at the top level of the column list
            int start = sql.IndexOf('(') + 1, depth = 0, colStart = start;
            int at = -1, end = -1;
            bool inStr = false;
            for (int i = start; i < sql.Length; i++)
            {
                char ch = sql[i];
                if (ch == '\'' ) inStr = !inStr;
                if (inStr) continue;
                if (ch == '(') depth++;
                else if (ch == ')' && depth > 0) depth--;
                else if ((ch == ',' && depth == 0) || (ch == ')' && depth == 0))
                {
                    string part = sql.Substring(colStart, i - colStart).Trim();
                    if (part.StartsWith(Translator.Quote(col) + " ", StringComparison.OrdinalIgnoreCase)) { at = colStart; end = i; break; }
                    colStart = i + 1;
                    if (ch == ')') break;
                }
            }
            if (at < 0) return;
            string colDef = sql.Substring(at, end - at);
            int d = colDef.IndexOf(" DEFAULT ", StringComparison.OrdinalIgnoreCase);
            if (d >= 0) return;
            string newSql = sql.Substring(0, end) + " DEFAULT (" + expr + ")" + sql.Substring(end);
            var indexes = new List<string>();
            using (var cmd = new SqliteCommand("SELECT sql FROM sqlite_master WHERE type = 'index' AND tbl_name = @n COLLATE NOCASE AND sql IS NOT NULL", Db))
            {
                cmd.Parameters.AddWithValue("@n", table);
                using (var r = cmd.ExecuteReader()) while (r.Read()) indexes.Add(r.GetString(0));
            }
            string old = Translator.Quote(table + "__old");
            Exec0("PRAGMA legacy_alter_table = ON");
            try
            {
                Exec0("ALTER TABLE " + tname + " RENAME TO " + old);
                Exec0(newSql);
                Exec0("INSERT INTO " + tname + " SELECT * FROM " + old);
                Exec0("DROP TABLE " + old);
                foreach (var ix in indexes) Exec0(ix);
            }
            finally { Exec0("PRAGMA legacy_alter_table = OFF"); }
            SchemaChanged();
        }

        // ---------------- EXEC and procedures ----------------
        void Exec(ExecStmt e)
        {
            if (e.Dynamic != null)
            {
                string sql = Conv.ToStr(Eval(e.Dynamic));
                var fr = new Frame { NoCount = F.NoCount, Depth = F.Depth, ProcName = F.ProcName };
                RunBatch(sql ?? "", fr);
                F.RowCount = fr.RowCount;
                return;
            }
            var args = new List<CallArg>();
            foreach (var a in e.Args)
            {
                var ca = new CallArg { Name = a.Name, Output = a.Output, IsDefault = a.Default };
                if (!a.Default)
                {
                    if (a.Expr.Count == 1 && a.Expr[0].K == TK.Word && !a.Expr[0].Is("NULL")) ca.Value = a.Expr[0].Text;
                    else ca.Value = Eval(a.Expr);
                    if (a.Expr.Count == 1 && a.Expr[0].K == TK.Var) { var vt = VarType(a.Expr[0].Text); if (vt != null) ca.Type = vt; }
                }
                args.Add(ca);
            }
            int rc = Call(e.Proc, args);
            for (int i = 0; i < args.Count; i++)
                if (e.Args[i].Output && e.Args[i].Expr.Count == 1 && e.Args[i].Expr[0].K == TK.Var)
                    Assign(e.Args[i].Expr[0].Text, args[i].OutValue);
            if (e.RetVar != null) Assign(e.RetVar, (long)rc);
        }

        static string ProcShortName(string name)
        {
            string n = name.Replace("[", "").Replace("]", "").Trim();
            int semi = n.IndexOf(';'); if (semi >= 0) n = n.Substring(0, semi);
            int dot = n.LastIndexOf('.');
            return dot >= 0 ? n.Substring(dot + 1) : n;
        }

        /// <summary>Runs a stored procedure (user or system) with its arguments; sets OutValue of output arguments.</summary>
        public int Call(string procName, List<CallArg> args)
        {
            string name = ProcShortName(procName);
            int? sys = SystemProc(name, args);
            if (sys.HasValue) return sys.Value;
            var def = Server.GetProc(this, name);
            if (def == null) throw new TSqlError(2812, "Could not find stored procedure '" + name + "'.");
            if (F != null && F.Depth >= 32) throw new TSqlError(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).");
            var fr = new Frame { NoCount = F != null ? F.NoCount : SessionNoCount, Depth = (F != null ? F.Depth : 0) + 1, ProcName = def.Name };
            var bound = new CallArg[def.Params.Count];
            int pos = 0;
            foreach (var a in args)
            {
                int idx;
                if (a.Name != null)
                {
                    idx = def.Params.FindIndex(p => p.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase));
                    if (idx < 0) throw new TSqlError(8145, a.Name + " is not a parameter for procedure " + def.Name + ".");
                }
                else
                {
                    idx = pos++;
                    if (idx >= def.Params.Count) throw new TSqlError(8144, "Procedure or function " + def.Name + " has too many arguments specified.");
                }
                bound[idx] = a;
            }
            for (int i = 0; i < def.Params.Count; i++)
            {
                var p = def.Params[i];
                var type = p.Type ?? TdsType.FromName(p.TypeName) ?? new TdsType(TdsKind.NVarChar);
                object v;
                if (bound[i] == null || bound[i].IsDefault)
                {
                    if (p.Default == null && !p.Output) throw new TSqlError(201, "Procedure or function '" + def.Name + "' expects parameter '" + p.Name + "', which was not supplied.");
                    v = p.Default == null ? null : EvalIn(fr, p.Default);
                }
                else v = bound[i].Value;
                fr.Vars[p.Name] = new Variable { Type = type, Value = Conv.To(type, v) };
            }
            var old = F; var oldRv = ReturnValue;
            F = fr; ReturnValue = 0;
            int rc;
            try
            {
                RunBlock(def.Body.Body);
                rc = ReturnValue;
            }
            finally
            {
                F = old; ReturnValue = oldRv;
                foreach (var tt in fr.TempTables) { try { Exec0("DROP TABLE IF EXISTS temp." + Translator.Quote(tt)); } catch { } }
            }
            for (int i = 0; i < def.Params.Count; i++)
                if (bound[i] != null && def.Params[i].Output) bound[i].OutValue = fr.Vars[def.Params[i].Name].Value;
            if (old != null) { old.RowCount = fr.RowCount; }
            return rc;
        }

        /// <summary>Runs a user-defined scalar function (called from SQLite through tsql_udf).</summary>
        public object CallFunction(string name, object[] args)
        {
            var def = Server.GetProc(this, name);
            if (def == null || !def.IsFunction) throw new TSqlError(4121, "Cannot find either column \"dbo\" or the user-defined function or aggregate \"dbo." + name + "\", or the name is ambiguous.");
            var fr = new Frame { NoCount = true, Depth = (F != null ? F.Depth : 0) + 1, ProcName = def.Name, IsFunction = true };
            for (int i = 0; i < def.Params.Count; i++)
            {
                var p = def.Params[i];
                var type = p.Type ?? new TdsType(TdsKind.NVarChar);
                object v = i < args.Length ? args[i] : (p.Default == null ? null : EvalIn(fr, p.Default));
                if (v is DBNull) v = null;
                if (v is string && p.Default != null && i < args.Length && ((string)v).Equals("DEFAULT", StringComparison.OrdinalIgnoreCase)) v = EvalIn(fr, p.Default);
                fr.Vars[p.Name] = new Variable { Type = type, Value = Conv.To(type, v) };
            }
            var old = F; var oldRo = ReturnObject; var oldSink = Sink;
            F = fr; ReturnObject = null; Sink = new NullSink();
            try
            {
                RunBlock(def.Body.Body);
                return Conv.ForSqlite(Conv.To(def.ReturnType, ReturnObject));
            }
            finally { F = old; ReturnObject = oldRo; Sink = oldSink; }
        }

        object EvalIn(Frame fr, List<Tok> expr)
        {
            var old = F; F = fr;
            try { return Eval(expr); } finally { F = old; }
        }

        /// <summary>sp_executesql: runs parameterized text with its declared parameters.</summary>
        public void ExecuteSql(string sql, string paramDecl, List<CallArg> args)
        {
            var decl = Parser.ParseParamDecl(paramDecl);
            var fr = new Frame { NoCount = F != null ? F.NoCount : SessionNoCount, Depth = F != null ? F.Depth : 0, ProcName = F?.ProcName };
            int pos = 0;
            var bound = new CallArg[decl.Count];
            foreach (var a in args)
            {
                int idx = a.Name != null ? decl.FindIndex(p => p.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) : pos++;
                if (idx < 0 || idx >= decl.Count) throw new TSqlError(8145, (a.Name ?? "parameter") + " is not a parameter for procedure sp_executesql.");
                bound[idx] = a;
            }
            for (int i = 0; i < decl.Count; i++)
            {
                var p = decl[i];
                var type = p.Type ?? bound[i]?.Type ?? new TdsType(TdsKind.NVarChar);
                if (bound[i] == null && p.Default == null) throw new TSqlError(8178, "The parameterized query '(" + paramDecl + ")' expects the parameter '" + p.Name + "', which was not supplied.");
                fr.Vars[p.Name] = new Variable { Type = type, Value = Conv.To(type, bound[i] != null ? bound[i].Value : EvalIn(fr, p.Default)) };
            }
            var old = F;
            RunBatch(sql ?? "", fr);
            if (old == null) SessionNoCount = fr.NoCount;
            for (int i = 0; i < decl.Count; i++) if (bound[i] != null && decl[i].Output) bound[i].OutValue = fr.Vars[decl[i].Name].Value;
            if (old != null) old.RowCount = fr.RowCount;
        }

        static object Arg(List<CallArg> args, int i, string name)
        {
            var a = args.FirstOrDefault(x => x.Name != null && x.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (a == null && i < args.Count && args[i].Name == null) a = args[i];
            return a?.Value;
        }

        int? SystemProc(string name, List<CallArg> args)
        {
            switch (name.ToLowerInvariant())
            {
                case "sp_executesql":
                    ExecuteSql(Conv.ToStr(args.Count > 0 ? args[0].Value : null), Conv.ToStr(args.Count > 1 ? args[1].Value : null), args.Skip(2).ToList());
                    return 0;
                case "sp_prepexec": case "sp_prepare":
                    {
                        int h = ++prepCounter;
                        prepared[h] = Tuple.Create(Conv.ToStr(args[2].Value), Conv.ToStr(args[1].Value));
                        args[0].OutValue = (long)h;
                        if (name.Equals("sp_prepexec", StringComparison.OrdinalIgnoreCase)) ExecuteSql(prepared[h].Item1, prepared[h].Item2, args.Skip(3).ToList());
                        return 0;
                    }
                case "sp_execute":
                    {
                        Tuple<string, string> ps;
                        if (!prepared.TryGetValue((int)Conv.ToLong(args[0].Value), out ps)) throw new TSqlError(8179, "Could not find prepared statement with handle " + args[0].Value + ".");
                        ExecuteSql(ps.Item1, ps.Item2, args.Skip(1).ToList());
                        return 0;
                    }
                case "sp_unprepare":
                    prepared.Remove((int)Conv.ToLong(args[0].Value));
                    return 0;
                case "sp_addlogin":
                    // INSERT OR REPLACE overwrites the password and default database of an
                    // existing login with the same name. SQL Server's sp_addlogin fails when the
                    // login already exists.
                    Server.Master("INSERT OR REPLACE INTO logins(name, password, defdb) VALUES (@a, @b, @c)", Conv.ToStr(Arg(args, 0, "@loginame")), Conv.ToStr(Arg(args, 1, "@passwd")), Conv.ToStr(Arg(args, 2, "@defdb")) ?? "master");
                    return 0;
                case "sp_droplogin":
                    // Dropping a login that does not exist deletes nothing and raises no error.
                    // SQL Server's sp_droplogin reports that the login is not valid.
                    Server.Master("DELETE FROM logins WHERE name = @a", Conv.ToStr(Arg(args, 0, "@loginame")));
                    return 0;
                case "sp_grantdbaccess": case "sp_adduser":
                    {
                        string login = Conv.ToStr(Arg(args, 0, "@loginame"));
                        string user = Conv.ToStr(Arg(args, 1, "@name_in_db")) ?? login;
                        Server.Master("INSERT OR REPLACE INTO dbusers(db, name, login) VALUES (@a, @b, @c)", Catalog, user, login);
                        return 0;
                    }
                case "sp_revokedbaccess": case "sp_dropuser":
                    Server.Master("DELETE FROM dbusers WHERE db = @a AND (name = @b OR login = @b)", Catalog, Conv.ToStr(Arg(args, 0, "@name_in_db")));
                    Server.Master("DELETE FROM rolemembers WHERE db = @a AND member = @b", Catalog, Conv.ToStr(Arg(args, 0, "@name_in_db")));
                    return 0;
                case "sp_addrolemember":
                    Server.Master("INSERT OR REPLACE INTO rolemembers(db, role, member) VALUES (@a, @b, @c)", Catalog, Conv.ToStr(Arg(args, 0, "@rolename")), Conv.ToStr(Arg(args, 1, "@membername")));
                    return 0;
                case "sp_droprolemember":
                    Server.Master("DELETE FROM rolemembers WHERE db = @a AND role = @b AND member = @c", Catalog, Conv.ToStr(Arg(args, 0, "@rolename")), Conv.ToStr(Arg(args, 1, "@membername")));
                    return 0;
                // sp_who2 returns the same nine sp_who columns here. SQL Server's sp_who2 returns
                // a different set, with columns such as BlkBy, CPUTime, DiskIO, LastBatch and
                // ProgramName.
                case "sp_who": case "sp_who2":
                    {
                        var cols = new List<Column> {
                            new Column("spid", new TdsType(TdsKind.SmallInt)), new Column("ecid", new TdsType(TdsKind.SmallInt)),
                            new Column("status", new TdsType(TdsKind.NVarChar) { MaxLen = 30 }), new Column("loginame", new TdsType(TdsKind.NVarChar) { MaxLen = 128 }),
                            new Column("hostname", new TdsType(TdsKind.NVarChar) { MaxLen = 128 }), new Column("blk", new TdsType(TdsKind.NVarChar) { MaxLen = 5 }),
                            new Column("dbname", new TdsType(TdsKind.NVarChar) { MaxLen = 128 }), new Column("cmd", new TdsType(TdsKind.NVarChar) { MaxLen = 16 }),
                            new Column("request_id", new TdsType(TdsKind.Int)) };
                        var rows = new List<object[]>();
                        string filter = Conv.ToStr(Arg(args, 0, "@loginame"));
                        foreach (var s in Server.Sessions())
                        {
                            if (filter != null && !filter.Equals("active", StringComparison.OrdinalIgnoreCase) && filter != s.Login && filter != s.Spid.ToString()) continue;
                            // ecid and request_id are always 0 and blk is always "0". The status
                            // and cmd values are fixed: runnable/SELECT for the calling session
                            // and sleeping/AWAITING COMMAND for every other one. SQL Server
                            // reports each session's real state and the spid blocking it.
                            rows.Add(new object[] { (long)s.Spid, 0L, s == this ? "runnable" : "sleeping", s.Login, s.Host ?? "", "0", s.Catalog, s == this ? "SELECT" : "AWAITING COMMAND", 0L });
                        }
                        Sink.Result(cols, rows);
                        Done(CmdSelect, rows.Count);
                        return 0;
                    }
                case "sp_helptext":
                    {
                        var cols = new List<Column> { new Column("Text", new TdsType(TdsKind.NVarChar) { MaxLen = 255 }) };
                        string src;
                        using (var cmd = new SqliteCommand("SELECT src FROM __procs WHERE name = @n", Db)) { cmd.Parameters.AddWithValue("@n", ProcShortName(Conv.ToStr(Arg(args, 0, "@objname")))); src = cmd.ExecuteScalar() as string; }
                        if (src == null) throw new TSqlError(15009, "The object does not exist in the database.");
                        var rows = src.Split('\n').Select(l => new object[] { l + "\n" }).ToList();
                        Sink.Result(cols, rows); Done(CmdSelect, rows.Count);
                        return 0;
                    }
            }
            return null;
        }

        public string Host;
        int prepCounter;
        readonly Dictionary<int, Tuple<string, string>> prepared = new Dictionary<int, Tuple<string, string>>();
    }
}
