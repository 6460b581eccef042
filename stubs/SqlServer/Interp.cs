// Stands in for Microsoft SQL Server: runs T-SQL batches and stored procedures statement by statement over SQLite
// (variables are given to SQLite as parameters).
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServer
{
    /// <summary>
    /// Statements run one at a time against SQLite, and SQLite failures are mapped by their message
    /// text onto a few SQL Server error numbers; unlike SQL Server, only SET NOCOUNT is honoured
    /// and message line numbers are always 1.
    /// </summary>
    public class Variable { public TdsType Type; public object Value; }

    public class Frame
    {
        public Dictionary<string, Variable> Vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, string> TableVars = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public List<string> TempTables = new List<string>();
        public bool NoCount;
        public long RowCount;
        public object Identity;
        public string ProcName;
        public int Depth;
        public TSqlError Caught;
        public int ErrorNumber;
        public bool IsFunction;
    }

    /// <summary>Receives what statements produce (the TDS session, or a capture for INSERT ... EXEC).</summary>
    public interface ISink
    {
        void Result(List<Column> cols, List<object[]> rows);
        void Done(int curCmd, long count, bool hasCount, bool inProc);
        void Message(bool error, int number, byte cls, string msg, string proc, int line);
    }

    public class CaptureSink : ISink
    {
        public List<object[]> Rows = new List<object[]>();
        public void Result(List<Column> cols, List<object[]> rows) { Rows.AddRange(rows); }
        public void Done(int curCmd, long count, bool hasCount, bool inProc) { }
        public void Message(bool error, int number, byte cls, string msg, string proc, int line) { }
    }

    public class NullSink : ISink
    {
        public List<string> Errors = new List<string>();
        public void Result(List<Column> cols, List<object[]> rows) { }
        public void Done(int curCmd, long count, bool hasCount, bool inProc) { }
        public void Message(bool error, int number, byte cls, string msg, string proc, int line) { if (error) Errors.Add(msg); }
    }

    class ReturnSignal : Exception { }

    public class CallArg { public string Name; public object Value; public bool Output; public bool IsDefault; public TdsType Type; public object OutValue; }

    class Cursor { public List<Tok> Select; public List<object[]> Rows; public int Pos; public Frame Frame; }

    public enum Flow { Next, Return, Break, Continue }

    public partial class Interp : ITxContext
    {
        public const int CmdSelect = 0xC1, CmdInsert = 0xC3, CmdDelete = 0xC4, CmdUpdate = 0xC5;

        public readonly Server Server;
        public SqliteConnection Db;
        public string Catalog;
        public ISink Sink;
        public int TranCount;
        public int Spid;
        public string Login = "sa";
        public Frame F;
        public int ReturnValue;
        public object ReturnObject;
        [ThreadStatic] public static Interp Current;
        public int FetchStatus = -1;
        /// <summary>The session whose open transaction this request runs in (Session.Run), or null.</summary>
        public Interp HostTran;
        readonly HashSet<string> savepoints = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        readonly HashSet<string> attached = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, Cursor> cursors = new Dictionary<string, Cursor>(StringComparer.OrdinalIgnoreCase);
        HashSet<string> stringCols, numCols;
        int tvCounter;
        public bool SessionNoCount;
        public bool ScriptMode;
        public virtual void OnUsed(string oldCatalog) { }

        public Interp(Server server) { Server = server; }

        // ---------------- catalogs ----------------
        public void Use(string catalog)
        {
            if ((TranCount > 0 || HostTran != null) && Db != null) throw new TSqlError(226, "USE statement not allowed within multi-statement transaction.");
            var conn = Server.Open(catalog);
            if (Db != null) Db.Dispose();
            Db = conn;
            Catalog = Server.CatalogName(catalog);
            attached.Clear();
            stringCols = null;
            Server.CreateSystemViews(Db, Catalog);
        }

        public string CatalogPrefix(string catalog)
        {
            if (string.IsNullOrEmpty(catalog) || catalog.Equals(Catalog, StringComparison.OrdinalIgnoreCase) || catalog.Equals("tempdb", StringComparison.OrdinalIgnoreCase)) return "";
            string name = Server.CatalogName(catalog);
            if (!attached.Contains(name))
            {
                string path = Server.EnsureCatalog(name);
                using (var cmd = new SqliteCommand("ATTACH DATABASE @p AS " + Translator.Quote(name), Db))
                {
                    cmd.Parameters.AddWithValue("@p", path);
                    cmd.ExecuteNonQuery();
                }
                attached.Add(name);
            }
            return Translator.Quote(name) + ".";
        }

        public TdsType VarType(string name) { Variable v; return F != null && F.Vars.TryGetValue(name, out v) ? v.Type : null; }
        public string TableVar(string name) { string s; return F != null && F.TableVars.TryGetValue(name, out s) ? s : null; }

        public bool IsStringColumn(string column)
        {
            if (stringCols == null)
            {
                stringCols = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                numCols = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                try
                {
                    using (var cmd = new SqliteCommand("SELECT p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table','view')", Db))
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                        {
                            var tt = TdsType.FromName(r.GetString(1));
                            if (tt != null && tt.IsString) stringCols.Add(r.GetString(0)); else numCols.Add(r.GetString(0));
                        }
                }
                catch { }
            }
            return stringCols.Contains(column) && !numCols.Contains(column);
        }
        void SchemaChanged() { stringCols = null; }

        // ---------------- running ----------------
        public void RunBatch(string sql, Frame frame)
        {
            var b = Parser.ParseBatch(sql);
            var old = F;
            F = frame;
            try { RunBlock(b.Body); }
            catch (ReturnSignal) { }
            finally { F = old; }
        }

        Flow RunBlock(List<Stmt> body)
        {
            foreach (var s in body)
            {
                Flow fl;
                try { fl = Run(s); }
                catch (TSqlError e) when (InTry == 0 && s is SqlStmt && (e.Number == 2627 || e.Number == 2601 || e.Number == 515 || e.Number == 547))
                {
                    // constraint violations end the statement, not the batch: the error goes to the client and @@ERROR is set
                    Sink.Message(true, e.Number, e.Class, e.Message, F.ProcName, s.Line);
                    F.ErrorNumber = e.Number; F.RowCount = 0;
                    continue;
                }
                if (fl != Flow.Next) return fl;
            }
            return Flow.Next;
        }

        Flow Run(Stmt s)
        {
            try { return RunInner(s); }
            catch (SqliteException ex) { throw MapError(ex, s); }
            catch (TSqlError) { throw; }
            catch (ReturnSignal) { throw; }
            catch (FormatException ex) { throw new TSqlError(245, ex.Message); }
            catch (InvalidCastException ex) { throw new TSqlError(245, ex.Message); }
            catch (OverflowException ex) { throw new TSqlError(8115, "Arithmetic overflow error. " + ex.Message); }
        }

        static TSqlError MapError(SqliteException ex, Stmt s)
        {
            string m = ex.Message;
            int nl = m.IndexOf('\n'); if (nl >= 0 && nl + 1 < m.Length) m = m.Substring(nl + 1).Trim();
            // Unique index violations also come out as 2627 here, whereas SQL Server reports 2601
            // for a unique index and keeps 2627 for a PRIMARY KEY or UNIQUE constraint.
            if (m.Contains("UNIQUE constraint failed") || m.Contains("PRIMARY KEY")) return new TSqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. (" + m + ")", 14, 1);
            if (m.Contains("NOT NULL constraint failed")) return new TSqlError(515, "Cannot insert the value NULL into column; column does not allow nulls. (" + m + ")");
            if (m.Contains("FOREIGN KEY") || m.Contains("CHECK constraint")) return new TSqlError(547, "The statement conflicted with a constraint. (" + m + ")");
            if (m.Contains("no such table")) return new TSqlError(208, "Invalid object name '" + m.Substring(m.IndexOf("no such table") + 15).Trim() + "'.");
            if (m.Contains("no such column")) return new TSqlError(207, "Invalid column name '" + m.Substring(m.IndexOf("no such column") + 16).Trim() + "'.");
            if (m.Contains("already exists")) return new TSqlError(2714, "There is already an object named that in the database. (" + m + ")");
            // A locked or busy SQLite file becomes deadlock error 1205 at once, whereas SQL Server
            // blocks and waits for the lock, with no limit while LOCK_TIMEOUT is -1.
            if (m.Contains("database is locked") || m.Contains("busy")) return new TSqlError(1205, "Transaction was deadlocked on lock resources with another process. (" + m + ")", 13, 1);
            // Every other SQLite error, whatever its cause, is reported as 102, which is SQL
            // Server's syntax-error number.
            return new TSqlError(102, m + (s is SqlStmt ? "" : ""));
        }

        Flow RunInner(Stmt s)
        {
            switch (s)
            {
                case BlockStmt b: return RunBlock(b.Body);
                case IfStmt i:
                    if (Cond(i.Cond)) return Run(i.Then);
                    return i.Else != null ? Run(i.Else) : Flow.Next;
                case WhileStmt w:
                    while (Cond(w.Cond))
                    {
                        var fl = Run(w.Body);
                        if (fl == Flow.Break) break;
                        if (fl == Flow.Return) return fl;
                    }
                    return Flow.Next;
                case FlowStmt fs: return fs.Op == "BREAK" ? Flow.Break : Flow.Continue;
                case DeclareStmt d: Declare(d); return Flow.Next;
                case SetStmt st: Set(st); return Flow.Next;
                case ReturnStmt r:
                    {
                        object rv = r.Expr != null && r.Expr.Count > 0 ? Eval(r.Expr) : null;
                        if (F.IsFunction) ReturnObject = rv;
                        else ReturnValue = rv == null ? 0 : (int)Conv.ToLong(rv);
                        return Flow.Return;
                    }
                case ExecStmt e: Exec(e); return Flow.Next;
                case CreateProcStmt cp:
                    using (var cmd = new SqliteCommand("INSERT OR REPLACE INTO __procs(name, src) VALUES (@n, @s)", Db))
                    {
                        cmd.Parameters.AddWithValue("@n", cp.Name); cmd.Parameters.AddWithValue("@s", cp.Source);
                        cmd.ExecuteNonQuery();
                    }
                    Server.ForgetProc(Catalog, cp.Name);
                    return Flow.Next;
                case TranStmt tr: Tran(tr.Op, tr.Name); return Flow.Next;
                case TryStmt ts:
                    try { InTry++; return RunBlock(ts.Try.Body); }
                    catch (TSqlError err)
                    {
                        InTry--;
                        var old = F.Caught; F.Caught = err; F.ErrorNumber = err.Number;
                        try { return RunBlock(ts.Catch.Body); }
                        finally { F.Caught = old; InTry++; }
                    }
                    finally { InTry--; }
                case MsgStmt m: Msg(m); return Flow.Next;
                case UseStmt u: if (!ScriptMode) { string oldDb = Catalog; Use(u.Db); OnUsed(oldDb); } return Flow.Next;
                case CursorStmt cs: CursorOp(cs); return Flow.Next;
                case NoopStmt _: return Flow.Next;
                case SqlStmt q: RunSql(q); return Flow.Next;
            }
            return Flow.Next;
        }

        // ---------------- parameters and expressions ----------------
        SqliteCommand Cmd(string sql, HashSet<string> used)
        {
            var cmd = new SqliteCommand(sql, Db);
            foreach (string p in used)
            {
                object v;
                if (p.StartsWith("@v_"))
                {
                    Variable var;
                    string name = "@" + p.Substring(3);
                    if (!F.Vars.TryGetValue(name, out var)) throw new TSqlError(137, "Must declare the scalar variable \"" + name + "\".");
                    v = var.Value;
                }
                else v = SysVar(p);
                cmd.Parameters.AddWithValue(p, Conv.ForSqlite(v));
            }
            return cmd;
        }

        object SysVar(string p)
        {
            switch (p)
            {
                case "@__rowcount": return F.RowCount;
                case "@__identity": return F.Identity;
                case "@__trancount": return (long)TranCount;
                case "@__error": return (long)F.ErrorNumber;
                case "@__fetch_status": return (long)FetchStatus;
                case "@__spid": return (long)Spid;
                case "@__errmsg": return F.Caught?.Message;
                case "@__errnum": return F.Caught == null ? (object)null : (long)F.Caught.Number;
                // ERROR_LINE() gives 1 for every caught error here, whereas SQL Server gives the
                // line where the error was raised.
                case "@__errline": return F.Caught == null ? (object)null : 1L;
                case "@__errproc": return F.Caught == null ? null : F.ProcName;
                case "@__dbname": return Catalog;
                case "@__nestlevel": return (long)F.Depth;
                // @@PROCID is always 0 here, even inside a procedure, whereas SQL Server returns
                // the running module's object id there.
                case "@__procid": return 0L;
                // @@OPTIONS is always 0 here, whereas SQL Server returns a bitmask of the
                // session's current SET options.
                case "@__options": return 0L;
                case "@__language": return "us_english";
                case "@__datefirst": return 7L;
                case "@__textsize": return 2147483647L;
                case "@__max_precision": return 38L;
                case "@__lock_timeout": return -1L;
            }
            return null;
        }

        public object Eval(List<Tok> expr)
        {
            if (expr.Count == 1)
            {
                var x = expr[0];
                if (x.K == TK.Str) return x.Text;
                if (x.K == TK.Num) return x.Text.Contains(".") || x.Text.Contains("e") || x.Text.Contains("E") ? (object)decimal.Parse(x.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture) : long.Parse(x.Text);
                if (x.Is("NULL")) return null;
                if (x.K == TK.Var && !x.Text.StartsWith("@@")) { Variable v; if (F.Vars.TryGetValue(x.Text, out v)) return v.Value; }
            }
            var used = new HashSet<string>();
            string sql = "SELECT " + Translator.Tx(expr, this, used);
            using (var cmd = Cmd(sql, used))
            {
                object r = cmd.ExecuteScalar();
                return r is DBNull ? null : r;
            }
        }

        bool Cond(List<Tok> cond)
        {
            var used = new HashSet<string>();
            string sql = "SELECT CASE WHEN (" + Translator.Tx(cond, this, used) + ") THEN 1 ELSE 0 END";
            using (var cmd = Cmd(sql, used))
                return Conv.ToLong(cmd.ExecuteScalar()) == 1;
        }

        void Assign(string name, object value)
        {
            Variable v;
            if (!F.Vars.TryGetValue(name, out v)) throw new TSqlError(137, "Must declare the scalar variable \"" + name + "\".");
            v.Value = Conv.To(v.Type, value);
        }

        void Declare(DeclareStmt d)
        {
            foreach (var v in d.Vars)
            {
                if (v.CursorSelect != null) { cursors[v.Name] = new Cursor { Select = v.CursorSelect }; continue; }
                if (v.TableDef != null)
                {
                    string tn = "@tv" + (++tvCounter) + "_" + v.Name.TrimStart('@');
                    var toks = new List<Tok> { W("CREATE"), W("TABLE"), new Tok { K = TK.QIdent, Text = "#" + tn } };
                    toks.AddRange(v.TableDef);
                    CreateTable(toks, true);
                    F.TableVars[v.Name] = "#" + tn;
                    F.TempTables.Add("#" + tn);
                    continue;
                }
                var type = v.Type ?? TdsType.FromName(v.TypeName) ?? new TdsType(TdsKind.NVarChar);
                // A character variable declared without a length gets 30 here for varchar, nchar
                // and nvarchar, and 1 only for char; SQL Server gives all four length 1 in a
                // DECLARE and uses 30 only in CAST and CONVERT.
                if (v.TypeName != null && (v.TypeName.StartsWith("char", StringComparison.OrdinalIgnoreCase) || v.TypeName.StartsWith("varchar", StringComparison.OrdinalIgnoreCase) || v.TypeName.StartsWith("nchar", StringComparison.OrdinalIgnoreCase) || v.TypeName.StartsWith("nvarchar", StringComparison.OrdinalIgnoreCase)) && !v.TypeName.Contains("(")) type.MaxLen = v.TypeName.StartsWith("n", StringComparison.OrdinalIgnoreCase) || v.TypeName.StartsWith("var", StringComparison.OrdinalIgnoreCase) ? 30 : 1;
                // Declaring a name the frame already holds raises no error here. Without an
                // initializer, the old variable and its value stay; with one, the variable is
                // replaced. SQL Server rejects the second DECLARE with error 134.
                if (!F.Vars.ContainsKey(v.Name) || v.Init != null) F.Vars[v.Name] = new Variable { Type = type };
                if (v.Init != null) Assign(v.Name, Eval(v.Init));
            }
        }

        static Tok W(string s) { return new Tok { K = TK.Word, Text = s }; }

        void Set(SetStmt st)
        {
            if (st.Option != null)
            {
                // Only SET NOCOUNT takes effect here. Every other SET option, such as DATEFIRST,
                // LOCK_TIMEOUT or XACT_ABORT, is accepted and ignored, so the fixed values in
                // SysVar never change, unlike SQL Server.
                if (st.Option.Count >= 2 && st.Option[0].Is("NOCOUNT"))
                {
                    F.NoCount = st.Option[1].Is("ON");
                    if (F.Depth == 0) SessionNoCount = F.NoCount;
                }
                return;
            }
            object v = Eval(st.Expr);
            if (st.Op != "=")
            {
                Variable cur;
                if (!F.Vars.TryGetValue(st.Var, out cur)) throw new TSqlError(137, "Must declare the scalar variable \"" + st.Var + "\".");
                var a = cur.Value;
                string op = st.Op.Substring(0, 1);
                if (Conv.IsNull(a) || Conv.IsNull(v)) v = null;
                else if (op == "+" && (a is string || v is string)) v = Conv.ToStr(a) + Conv.ToStr(v);
                else
                {
                    decimal x = Conv.ToDecimal(a), y = Conv.ToDecimal(v);
                    decimal r = op == "+" ? x + y : op == "-" ? x - y : op == "*" ? x * y : op == "/" ? x / y : op == "%" ? x % y : op == "&" ? (long)x & (long)y : (long)x | (long)y;
                    v = r;
                }
            }
            Assign(st.Var, v);
        }

        void Msg(MsgStmt m)
        {
            if (m.Op == "PRINT") { Sink.Message(false, 0, 0, Conv.ToStr(Eval(m.Args[0])) ?? "", F.ProcName, 1); return; }
            if (m.Op == "THROW")
            {
                if (m.Args.Count == 0 || m.Args[0].Count == 0) { if (F.Caught != null) throw F.Caught; throw new TSqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block."); }
                throw new TSqlError((int)Conv.ToLong(Eval(m.Args[0])), Conv.ToStr(Eval(m.Args[1])), 16, (int)Conv.ToLong(Eval(m.Args[2])));
            }
            // RAISERROR(msg, severity, state, args...)
            object msg = Eval(m.Args[0]);
            int sev = m.Args.Count > 1 ? (int)Conv.ToLong(Eval(m.Args[1])) : 16;
            int state = m.Args.Count > 2 ? (int)Conv.ToLong(Eval(m.Args[2])) : 1;
            var fmtArgs = m.Args.Skip(3).Select(a => Eval(a)).ToList();
            int number = 50000;
            string text;
            // A numeric message id is not looked up anywhere: the text is simply "Error" followed
            // by the number. SQL Server takes the text from sys.messages and rejects ids that are
            // not defined there.
            if (msg is long) { number = (int)(long)msg; text = "Error " + number; }
            else text = Format(Conv.ToStr(msg) ?? "", fmtArgs);
            if (sev <= 10) { Sink.Message(false, number, (byte)sev, text, F.ProcName, 1); return; }
            var err = new TSqlError(number, text, (byte)Math.Min(sev, 25), state);
            if (InTry > 0) throw err;
            F.ErrorNumber = number;
            Sink.Message(true, number, err.Class, text, F.ProcName, 1);
        }
        public int InTry;

        static string Format(string fmt, List<object> args)
        {
            var sb = new StringBuilder();
            int a = 0;
            for (int i = 0; i < fmt.Length; i++)
            {
                if (fmt[i] == '%' && i + 1 < fmt.Length)
                {
                    if (fmt[i + 1] == '%') { sb.Append('%'); i++; continue; }
                    int j = i + 1;
                    while (j < fmt.Length && "-+ #0123456789.*hlI6".IndexOf(fmt[j]) >= 0) j++;
                    if (j < fmt.Length && "sdiuxXo".IndexOf(fmt[j]) >= 0)
                    {
                        sb.Append(a < args.Count ? (Conv.ToStr(args[a]) ?? "(null)") : "(null)");
                        a++; i = j; continue;
                    }
                }
                sb.Append(fmt[i]);
            }
            return sb.ToString();
        }

        // ---------------- transactions ----------------
        public void Tran(string op, string name)
        {
            switch (op)
            {
                case "BEGIN":
                    if (TranCount == 0) Exec0(HostTran == null ? "BEGIN IMMEDIATE" : "SAVEPOINT joined");
                    TranCount++;
                    break;
                case "COMMIT":
                    if (TranCount == 0) throw new TSqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                    TranCount--;
                    if (TranCount == 0) { Exec0(HostTran == null ? "COMMIT" : "RELEASE joined"); savepoints.Clear(); }
                    break;
                case "ROLLBACK":
                    if (name != null && savepoints.Contains(name)) { Exec0("ROLLBACK TO " + Translator.Quote(name)); break; }
                    if (TranCount == 0) throw new TSqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                    TranCount = 0; savepoints.Clear();
                    if (HostTran != null) Exec0("ROLLBACK TO joined");
                    Exec0(HostTran == null ? "ROLLBACK" : "RELEASE joined");
                    break;
                case "SAVE":
                    if (TranCount == 0) throw new TSqlError(628, "Cannot issue SAVE TRANSACTION when there is no active transaction.");
                    Exec0("SAVEPOINT " + Translator.Quote(name ?? "sp"));
                    savepoints.Add(name ?? "sp");
                    break;
            }
        }

        public void Exec0(string sql)
        {
            using (var cmd = new SqliteCommand(sql, Db)) cmd.ExecuteNonQuery();
        }

        // ---------------- cursors ----------------
        void CursorOp(CursorStmt cs)
        {
            Cursor c;
            if (!cursors.TryGetValue(cs.Cursor, out c)) throw new TSqlError(16916, "A cursor with the name '" + cs.Cursor + "' does not exist.");
            switch (cs.Op)
            {
                case "OPEN":
                    {
                        var used = new HashSet<string>();
                        var toks = RewriteSelectList(c.Select, out _, out _);
                        using (var cmd = Cmd(Translator.Tx(toks, this, used), used))
                        using (var r = cmd.ExecuteReader())
                        {
                            c.Rows = new List<object[]>();
                            while (r.Read()) { var row = new object[r.FieldCount]; for (int k = 0; k < row.Length; k++) row[k] = Get(r, k); c.Rows.Add(row); }
                        }
                        c.Pos = 0;
                        break;
                    }
                case "FETCH":
                    if (c.Rows == null) throw new TSqlError(16917, "Cursor is not open.");
                    if (c.Pos < c.Rows.Count)
                    {
                        var row = c.Rows[c.Pos++];
                        for (int k = 0; k < cs.Into.Count && k < row.Length; k++) Assign(cs.Into[k], row[k]);
                        FetchStatus = 0;
                    }
                    else FetchStatus = -1;
                    break;
                case "CLOSE": c.Rows = null; break;
                case "DEALLOCATE": cursors.Remove(cs.Cursor); break;
            }
        }

        static object Get(IDataRecord r, int i)
        {
            if (r.IsDBNull(i)) return null;
            try { return r.GetValue(i); }
            catch { try { return r.GetString(i); } catch { return null; } }
        }

        // ---------------- results ----------------
        /// <summary>The types of the top-level select list's CAST(x AS type) AS name columns.</summary>
        readonly Dictionary<string, string> castTypes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        List<object[]> Materialize(SqliteDataReader r, out List<Column> cols)
        {
            int n = r.FieldCount;
            var rows = new List<object[]>();
            string[] decl = new string[n];
            for (int i = 0; i < n; i++) { try { decl[i] = r.GetDataTypeName(i); } catch { decl[i] = null; } }
            if (decl.Contains("INTEGER")) // an identity column: its declared type, when not int, is its collation
            {
                var origin = r.GetSchemaTable();
                for (int i = 0; i < n; i++) if (decl[i] == "INTEGER" && IdentityTypes.Contains(origin.Rows[i]["CollationType"] as string ?? "")) decl[i] = (string)origin.Rows[i]["CollationType"];
            }
            while (r.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++) row[i] = Get(r, i);
                rows.Add(row);
            }
            cols = new List<Column>();
            for (int i = 0; i < n; i++)
            {
                string name = r.GetName(i) ?? "";
                if (name.Contains("(") || name.StartsWith("@") || name.StartsWith("'") || (name.Length > 0 && (char.IsDigit(name[0]) || name[0] == '-') && !name.Any(char.IsLetter))) name = "";
                TdsType tt = TdsType.FromName(decl[i]);
                string cast;
                if (tt == null || decl[i] == null || decl[i].Length == 0) tt = castTypes.TryGetValue(name, out cast) && TdsType.FromName(cast) != null ? TdsType.FromName(cast) : Infer(rows, i);
                if (tt.Kind == TdsKind.NVarChar || tt.Kind == TdsKind.VarBinary)
                {
                    int max = 0;
                    foreach (var row in rows)
                    {
                        var v = row[i];
                        if (v == null) continue;
                        int len = tt.Kind == TdsKind.NVarChar ? (Conv.ToStr(v) ?? "").Length : (v as byte[] ?? Encoding.UTF8.GetBytes(Conv.ToStr(v))).Length;
                        if (len > max) max = len;
                    }
                    int cap = tt.Kind == TdsKind.NVarChar ? 4000 : 8000;
                    if (max > cap) { tt.Long = true; tt.MaxLen = -1; }
                    else if (!tt.Long && max > tt.MaxLen) tt.MaxLen = max;
                }
                cols.Add(new Column(name, tt));
                foreach (var row in rows) row[i] = Conv.To(tt, row[i]);
            }
            return rows;
        }

        static TdsType Infer(List<object[]> rows, int i)
        {
            TdsType t = null;
            bool allDates = true, anyStr = false, anyDouble = false, anyLong = false, anyBig = false, anyBlob = false, anyOther = false;
            foreach (var row in rows)
            {
                var v = row[i];
                if (v == null) continue;
                if (v is string) { anyStr = true; if (!Conv.LooksLikeStoredDate((string)v)) allDates = false; }
                else if (v is long) { anyLong = true; long l = (long)v; if (l > int.MaxValue || l < int.MinValue) anyBig = true; }
                else if (v is int || v is short || v is byte) anyLong = true;
                else if (v is double || v is float) anyDouble = true;
                else if (v is byte[]) anyBlob = true;
                else { anyOther = true; t = Conv.TypeOf(v); }
            }
            if (anyStr) return allDates && !anyLong && !anyDouble ? new TdsType(TdsKind.DateTime) : new TdsType(TdsKind.NVarChar) { MaxLen = 1 };
            if (anyBlob) return new TdsType(TdsKind.VarBinary) { MaxLen = 1 };
            if (anyDouble) return new TdsType(TdsKind.Float);
            if (anyLong) return new TdsType(anyBig ? TdsKind.BigInt : TdsKind.Int);
            if (anyOther) return t;
            return new TdsType(TdsKind.NVarChar) { MaxLen = 1 };
        }

        void Done(int cmd, long count)
        {
            F.RowCount = count;
            // @@ERROR is cleared only here and set only on errors, so statements that never reach
            // Done, such as SET, DECLARE, IF and PRINT, leave it unchanged; SQL Server resets it
            // after every statement.
            F.ErrorNumber = 0;
            Sink.Done(cmd, count, !F.NoCount, F.Depth > 0);
        }
    }
}
