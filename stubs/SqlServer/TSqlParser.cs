// Stands in for Microsoft SQL Server: a T-SQL lexer and a statement parser (the statements are run one by one
// by Interp; expressions and queries are handed on to SQLite by Translator).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace SqlServer
{
    /// <summary>
    /// Reads T-SQL far more loosely than SQL Server. A statement runs until a semicolon, an
    /// unmatched END or close parenthesis, or a keyword that starts another statement, and many
    /// options and clauses are skipped rather than checked. So some text that SQL Server rejects
    /// parses here, and some options that SQL Server honors have no effect.
    /// </summary>
    public enum TK { Word, QIdent, Var, Str, Num, Hex, Op }

    public class Tok
    {
        public TK K; public string Text; public int Line;
        public string U { get { return K == TK.Word ? Text.ToUpperInvariant() : null; } }
        public bool Is(string word) { return K == TK.Word && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase); }
        public bool IsOp(string op) { return K == TK.Op && Text == op; }
        public bool IsName { get { return K == TK.Word || K == TK.QIdent; } }
        public override string ToString() { return K == TK.Str ? "'" + Text.Replace("'", "''") + "'" : K == TK.QIdent ? "[" + Text + "]" : Text; }
    }

    public static class Lexer
    {
        public static List<Tok> Lex(string s)
        {
            var r = new List<Tok>();
            int i = 0, n = s.Length, line = 1;
            while (i < n)
            {
                char c = s[i];
                if (c == '\n') { line++; i++; continue; }
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && s[i + 1] == '*')
                {
                    int depth = 0;
                    while (i < n)
                    {
                        if (s[i] == '/' && i + 1 < n && s[i + 1] == '*') { depth++; i += 2; continue; }
                        if (s[i] == '*' && i + 1 < n && s[i + 1] == '/') { depth--; i += 2; if (depth == 0) break; continue; }
                        if (s[i] == '\n') line++;
                        i++;
                    }
                    continue;
                }
                var t = new Tok { Line = line };
                if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'')
                {
                    var sb = new StringBuilder(); i++;
                    while (i < n)
                    {
                        if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                        if (s[i] == '\n') line++;
                        sb.Append(s[i++]);
                    }
                    t.K = TK.Str; t.Text = sb.ToString(); r.Add(t); continue;
                }
                // Double quotes always delimit an identifier, as with QUOTED_IDENTIFIER ON,
                // whereas SQL Server reads them as a string when that option is OFF.
                if (c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : '"';
                    var sb = new StringBuilder(); i++;
                    while (i < n)
                    {
                        if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                        sb.Append(s[i++]);
                    }
                    t.K = TK.QIdent; t.Text = sb.ToString(); r.Add(t); continue;
                }
                if (c == '@' || c == '#' || char.IsLetter(c) || c == '_')
                {
                    int st = i; i++;
                    while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                    t.Text = s.Substring(st, i - st);
                    t.K = c == '@' ? TK.Var : c == '#' ? TK.QIdent : TK.Word;
                    r.Add(t); continue;
                }
                if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X'))
                {
                    int st = i + 2; i += 2;
                    while (i < n && Uri.IsHexDigit(s[i])) i++;
                    t.K = TK.Hex; t.Text = s.Substring(st, i - st); r.Add(t); continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
                {
                    int st = i;
                    while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                    if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || ((s[i + 1] == '-' || s[i + 1] == '+') && i + 2 < n && char.IsDigit(s[i + 2]))))
                    { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                    t.K = TK.Num; t.Text = s.Substring(st, i - st); r.Add(t); continue;
                }
                // A currency sign before a digit is dropped and the number is lexed on its own, so
                // $12 becomes the plain number 12 where SQL Server reads a money constant.
                if (c == '$' && i + 1 < n && char.IsDigit(s[i + 1])) { i++; continue; }
                string two = i + 1 < n ? s.Substring(i, 2) : null;
                if (two != null && (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "!<" || two == "!>" || two == "+=" || two == "-=" || two == "*=" || two == "/=" || two == "||" || two == "::" || two == "%=" || two == "&=" || two == "|="))
                { t.K = TK.Op; t.Text = two; i += 2; r.Add(t); continue; }
                t.K = TK.Op; t.Text = c.ToString(); i++; r.Add(t);
            }
            return r;
        }

        /// <summary>Splits a script into batches at lines holding only GO.</summary>
        public static List<string> SplitGo(string script)
        {
            var r = new List<string>();
            var sb = new StringBuilder();
            foreach (string raw in script.Replace("\r\n", "\n").Split('\n'))
            {
                string l = raw.Trim();
                // Any text after GO, such as a repeat count, is ignored and the batch is kept
                // once, while sqlcmd runs the batch that many times.
                if (l.Equals("GO", StringComparison.OrdinalIgnoreCase) || l.StartsWith("GO ", StringComparison.OrdinalIgnoreCase) || l.Equals("GO;", StringComparison.OrdinalIgnoreCase))
                { if (sb.ToString().Trim().Length > 0) r.Add(sb.ToString()); sb.Clear(); continue; }
                sb.Append(raw).Append('\n');
            }
            if (sb.ToString().Trim().Length > 0) r.Add(sb.ToString());
            return r;
        }
    }

    // ---------------- statements ----------------
    public abstract class Stmt { public int Line; }
    public class SqlStmt : Stmt { public List<Tok> T; public string Kind; }
    public class BlockStmt : Stmt { public List<Stmt> Body = new List<Stmt>(); }
    public class IfStmt : Stmt { public List<Tok> Cond; public Stmt Then, Else; }
    public class WhileStmt : Stmt { public List<Tok> Cond; public Stmt Body; }
    public class DeclVar { public string Name; public string TypeName; public TdsType Type; public List<Tok> Init; public List<Tok> TableDef; public List<Tok> CursorSelect; }
    public class DeclareStmt : Stmt { public List<DeclVar> Vars = new List<DeclVar>(); }
    public class SetStmt : Stmt { public string Var; public string Op; public List<Tok> Expr; public List<Tok> Option; }
    public class ReturnStmt : Stmt { public List<Tok> Expr; }
    public class ExecArg { public string Name; public List<Tok> Expr; public bool Output; public bool Default; }
    public class ExecStmt : Stmt { public string RetVar; public string Proc; public List<Tok> Dynamic; public List<ExecArg> Args = new List<ExecArg>(); }
    public class ProcParam { public string Name; public string TypeName; public TdsType Type; public List<Tok> Default; public bool Output; }
    public class CreateProcStmt : Stmt { public string Name; public string Source; }
    public class TranStmt : Stmt { public string Op; public string Name; }
    public class TryStmt : Stmt { public BlockStmt Try, Catch; }
    public class MsgStmt : Stmt { public string Op; public List<List<Tok>> Args = new List<List<Tok>>(); }
    public class UseStmt : Stmt { public string Db; }
    public class FlowStmt : Stmt { public string Op; }
    public class CursorStmt : Stmt { public string Op; public string Cursor; public List<string> Into = new List<string>(); }
    public class NoopStmt : Stmt { }

    public class ProcDef
    {
        public string Name; public List<ProcParam> Params = new List<ProcParam>(); public BlockStmt Body; public bool IsFunction; public TdsType ReturnType;
    }

    public class Parser
    {
        static readonly HashSet<string> StartKw = new HashSet<string>(StringComparer.OrdinalIgnoreCase) {
            "SELECT","INSERT","UPDATE","DELETE","DECLARE","SET","IF","ELSE","WHILE","BEGIN","END","RETURN","EXEC","EXECUTE",
            "PRINT","RAISERROR","THROW","CREATE","DROP","ALTER","TRUNCATE","USE","COMMIT","ROLLBACK","SAVE","BREAK","CONTINUE",
            "WITH","MERGE","KILL","BACKUP","OPEN","FETCH","CLOSE","DEALLOCATE","GOTO","WAITFOR","GRANT","DENY","REVOKE" };

        readonly List<Tok> t; int i;
        public Parser(List<Tok> toks) { t = toks; }

        Tok Peek(int o = 0) { return i + o < t.Count ? t[i + o] : null; }
        bool AtWord(string w, int o = 0) { var x = Peek(o); return x != null && x.Is(w); }
        bool AtOp(string op, int o = 0) { var x = Peek(o); return x != null && x.IsOp(op); }
        TSqlError Err(string msg) { var x = Peek(); return new TSqlError(102, "Incorrect syntax near '" + (x == null ? "end of batch" : x.Text) + "'. " + msg); }

        public static BlockStmt ParseBatch(string sql)
        {
            var p = new Parser(Lexer.Lex(sql));
            var b = new BlockStmt();
            // a batch that starts with a procedure name runs it, as EXEC does
            if (p.t.Count > 0 && p.t[0].IsName && !p.IsStart(p.t[0]) && !(p.t.Count > 1 && p.t[1].IsOp(":"))) b.Body.Add(p.ExecBody());
            while (p.i < p.t.Count)
            {
                if (p.AtOp(";")) { p.i++; continue; }
                b.Body.Add(p.Statement());
            }
            return b;
        }

        public static ProcDef ParseProc(string source)
        {
            var toks = Lexer.Lex(source);
            var p = new Parser(toks);
            var def = new ProcDef();
            // CREATE [OR ALTER] PROC[EDURE] name
            while (p.i < toks.Count && !(p.Peek().Is("PROC") || p.Peek().Is("PROCEDURE") || p.Peek().Is("FUNCTION"))) p.i++;
            def.IsFunction = p.AtWord("FUNCTION");
            p.i++;
            def.Name = p.ObjectName();
            if (p.AtOp(";")) { p.i += 2; }
            bool paren = false;
            if (p.AtOp("(")) { paren = true; p.i++; }
            while (p.Peek() != null && p.Peek().K == TK.Var)
            {
                var pp = new ProcParam { Name = p.Peek().Text }; p.i++;
                if (p.AtWord("AS")) p.i++;
                pp.TypeName = p.TypeName(); pp.Type = TdsType.FromName(pp.TypeName);
                while (p.Peek() != null)
                {
                    if (p.AtOp("=")) { p.i++; pp.Default = new List<Tok>(); if (p.AtOp("-")) { pp.Default.Add(p.Peek()); p.i++; } pp.Default.Add(p.Peek()); p.i++; }
                    else if (p.AtWord("OUT") || p.AtWord("OUTPUT")) { pp.Output = true; p.i++; }
                    else if (p.AtWord("VARYING") || p.AtWord("READONLY") || p.AtWord("NULL")) p.i++;
                    else break;
                }
                def.Params.Add(pp);
                if (p.AtOp(",")) p.i++;
            }
            if (paren && p.AtOp(")")) p.i++;
            if (def.IsFunction && p.AtWord("RETURNS")) { p.i++; if (p.Peek().K == TK.Var) p.i++; string rt = p.TypeName(); def.ReturnType = TdsType.FromName(rt); }
            while (p.Peek() != null && !p.AtWord("AS") && !(def.IsFunction && p.AtWord("BEGIN"))) p.i++; // WITH RECOMPILE etc.
            // The words skipped just above, such as WITH RECOMPILE or EXECUTE AS, are dropped
            // rather than applied, and unknown words there raise no error as they would on SQL
            // Server.
            if (p.AtWord("AS")) p.i++;
            def.Body = new BlockStmt();
            while (p.i < toks.Count)
            {
                if (p.AtOp(";")) { p.i++; continue; }
                def.Body.Body.Add(p.Statement());
            }
            return def;
        }

        /// <summary>Parses "@a int, @b varchar(10) OUTPUT" (the parameter list of sp_executesql).</summary>
        public static List<ProcParam> ParseParamDecl(string decl)
        {
            var p = new Parser(Lexer.Lex(decl ?? ""));
            var r = new List<ProcParam>();
            while (p.Peek() != null && p.Peek().K == TK.Var)
            {
                var pp = new ProcParam { Name = p.Peek().Text }; p.i++;
                pp.TypeName = p.TypeName(); pp.Type = TdsType.FromName(pp.TypeName);
                while (p.AtWord("OUT") || p.AtWord("OUTPUT") || p.AtWord("READONLY")) { if (!p.AtWord("READONLY")) pp.Output = true; p.i++; }
                if (p.AtOp("=")) { p.i++; pp.Default = new List<Tok> { p.Peek() }; p.i++; }
                r.Add(pp);
                if (p.AtOp(",")) p.i++; else break;
            }
            return r;
        }

        /// <summary>Reads a possibly qualified object name and returns its last part.</summary>
        string ObjectName()
        {
            string last = null;
            while (Peek() != null && (Peek().IsName || AtOp(".")))
            {
                if (Peek().IsName) { last = Peek().Text; i++; if (!AtOp(".")) break; }
                else i++;
            }
            return last;
        }

        string TypeName()
        {
            var sb = new StringBuilder();
            while (Peek() != null && Peek().IsName && !Peek().Is("OUTPUT") && !Peek().Is("OUT") && !Peek().Is("AS") && !Peek().Is("READONLY") && !Peek().Is("NULL") && !Peek().Is("NOT") && !Peek().Is("VARYING"))
            {
                if (sb.Length > 0 && !sb.ToString().EndsWith(".")) { if (!(Peek().Is("PRECISION") || Peek().Is("VARYING"))) break; sb.Append(' '); }
                sb.Append(Peek().Text); i++;
                if (AtOp(".")) { sb.Append('.'); i++; }
            }
            if (AtOp("("))
            {
                sb.Append('(');
                i++;
                while (Peek() != null && !AtOp(")")) { sb.Append(Peek().Text); i++; }
                sb.Append(')'); i++;
            }
            return sb.ToString();
        }

        bool IsStart(Tok x) { return x != null && x.K == TK.Word && StartKw.Contains(x.Text); }

        /// <summary>Collects the tokens of one statement (or expression) up to where the next statement starts.</summary>
        List<Tok> Collect(bool allowSelect = false, bool allowSet = false, bool allowDml = false, bool allowExec = false, bool stopComma = false)
        {
            var r = new List<Tok>();
            int depth = 0, caseDepth = 0;
            while (i < t.Count)
            {
                var x = t[i];
                if (depth == 0 && x.IsOp(";")) break;
                if (stopComma && depth == 0 && caseDepth == 0 && x.IsOp(",")) break;
                if (depth == 0 && caseDepth == 0 && r.Count > 0 && IsStart(x))
                {
                    var prev = r[r.Count - 1];
                    bool ok = false;
                    string u = x.U;
                    if (u == "SELECT" && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT") || allowSelect)) { ok = true; allowSelect = false; allowExec = false; }
                    else if (u == "SET" && allowSet) { ok = true; allowSet = false; }
                    else if (u == "WITH" && (AtOp("(", 1) || prev.Is("WITH"))) ok = true;
                    else if ((u == "EXEC" || u == "EXECUTE") && allowExec) { ok = true; allowExec = false; allowSelect = false; }
                    else if (allowDml && (u == "SELECT" || u == "INSERT" || u == "UPDATE" || u == "DELETE" || u == "MERGE"))
                    {
                        ok = true; allowDml = false;
                        if (u == "INSERT") { allowSelect = true; allowExec = true; }
                        if (u == "UPDATE") allowSet = true;
                    }
                    if (!ok) break;
                }
                if (x.Is("CASE")) caseDepth++;
                else if (x.Is("END")) { if (caseDepth > 0) caseDepth--; else if (depth == 0) break; }
                else if (x.Is("VALUES") && depth == 0) { allowSelect = false; allowExec = false; }
                else if (x.IsOp("(")) depth++;
                else if (x.IsOp(")")) { if (depth == 0) break; depth--; }
                r.Add(x); i++;
            }
            return r;
        }

        public Stmt Statement()
        {
            var x = Peek();
            int line = x.Line;
            Stmt s = StatementInner();
            s.Line = line;
            return s;
        }

        Stmt StatementInner()
        {
            var x = Peek();
            if (x.K == TK.Word && AtOp(":", 1)) { i += 2; return new NoopStmt(); } // label
            if (x.K != TK.Word) throw Err("");
            string u = x.U;
            switch (u)
            {
                case "BEGIN":
                    if (AtWord("TRAN", 1) || AtWord("TRANSACTION", 1) || AtWord("DISTRIBUTED", 1))
                    {
                        i += AtWord("DISTRIBUTED", 1) ? 3 : 2;
                        return new TranStmt { Op = "BEGIN", Name = TranName() };
                    }
                    if (AtWord("TRY", 1))
                    {
                        i += 2;
                        var ts = new TryStmt { Try = new BlockStmt(), Catch = new BlockStmt() };
                        while (Peek() != null && !(AtWord("END") && AtWord("TRY", 1))) { if (AtOp(";")) { i++; continue; } ts.Try.Body.Add(Statement()); }
                        i += 2;
                        while (AtOp(";")) i++;
                        if (AtWord("BEGIN") && AtWord("CATCH", 1))
                        {
                            i += 2;
                            while (Peek() != null && !(AtWord("END") && AtWord("CATCH", 1))) { if (AtOp(";")) { i++; continue; } ts.Catch.Body.Add(Statement()); }
                            i += 2;
                        }
                        return ts;
                    }
                    {
                        i++;
                        var b = new BlockStmt();
                        while (Peek() != null && !AtWord("END")) { if (AtOp(";")) { i++; continue; } b.Body.Add(Statement()); }
                        i++;
                        return b;
                    }
                case "IF":
                    {
                        i++;
                        var st = new IfStmt { Cond = Collect() };
                        while (AtOp(";")) i++;
                        st.Then = Statement();
                        while (AtOp(";")) i++;
                        if (AtWord("ELSE")) { i++; while (AtOp(";")) i++; st.Else = Statement(); }
                        return st;
                    }
                case "WHILE":
                    {
                        i++;
                        var st = new WhileStmt { Cond = Collect() };
                        while (AtOp(";")) i++;
                        st.Body = Statement();
                        return st;
                    }
                case "DECLARE":
                    {
                        i++;
                        var d = new DeclareStmt();
                        while (true)
                        {
                            var v = new DeclVar { Name = Peek().Text }; i++;
                            if (v.Name[0] != '@')
                            {
                                // DECLARE c CURSOR [options] FOR select
                                while (Peek() != null && !AtWord("FOR")) i++;
                                // Cursor options between CURSOR and FOR, such as SCROLL or STATIC,
                                // are passed over unread and have no effect on the cursor.
                                i++;
                                v.CursorSelect = Collect(allowSelect: true);
                                if (AtWord("FOR") && AtWord("READ", 1)) i += 3;
                                d.Vars.Add(v); break;
                            }
                            if (AtWord("AS")) i++;
                            if (AtWord("TABLE"))
                            {
                                i++;
                                var def = new List<Tok>(); int depth = 0;
                                do { var y = Peek(); if (y.IsOp("(")) depth++; if (y.IsOp(")")) depth--; def.Add(y); i++; } while (depth > 0 && i < t.Count);
                                v.TableDef = def; v.TypeName = "table";
                            }
                            else
                            {
                                v.TypeName = TypeName(); v.Type = TdsType.FromName(v.TypeName);
                                if (AtOp("=")) { i++; v.Init = Collect(stopComma: true); }
                            }
                            d.Vars.Add(v);
                            if (AtOp(",")) { i++; continue; }
                            break;
                        }
                        return d;
                    }
                case "SET":
                    {
                        i++;
                        var y = Peek();
                        if (y.K == TK.Var && !y.Text.StartsWith("@@") && Peek(1) != null && Peek(1).K == TK.Op && Peek(1).Text.EndsWith("="))
                        {
                            var st = new SetStmt { Var = y.Text, Op = Peek(1).Text }; i += 2;
                            st.Expr = CollectExpr();
                            return st;
                        }
                        var opt = Collect();
                        return new SetStmt { Option = opt };
                    }
                case "RETURN":
                    {
                        i++;
                        var st = new ReturnStmt();
                        var y = Peek();
                        if (y != null && !y.IsOp(";") && !IsStart(y)) st.Expr = CollectExpr();
                        return st;
                    }
                case "EXEC": case "EXECUTE":
                    i++;
                    return ExecBody();
                case "PRINT": case "RAISERROR": case "THROW":
                    {
                        i++;
                        var m = new MsgStmt { Op = u };
                        bool paren = u == "RAISERROR" && AtOp("(");
                        var all = paren ? null : Collect();
                        if (paren)
                        {
                            i++;
                            all = new List<Tok>(); int depth = 1;
                            while (i < t.Count) { var y = Peek(); if (y.IsOp("(")) depth++; if (y.IsOp(")")) { depth--; if (depth == 0) { i++; break; } } all.Add(y); i++; }
                            // NOWAIT, LOG and SETERROR are skipped without effect, while SQL
                            // Server uses them to send the message at once, write it to the error
                            // log and set @@ERROR.
                            if (AtWord("WITH")) { i++; while (Peek() != null && (Peek().Is("NOWAIT") || Peek().Is("LOG") || Peek().Is("SETERROR") || AtOp(","))) i++; }
                        }
                        if (u == "PRINT") m.Args.Add(all);
                        else m.Args = SplitTop(all, 0, all.Count);
                        return m;
                    }
                case "USE":
                    { i++; var st = new UseStmt { Db = Peek().Text }; i++; return st; }
                case "COMMIT": case "ROLLBACK": case "SAVE":
                    {
                        i++;
                        if (AtWord("TRAN") || AtWord("TRANSACTION") || AtWord("WORK")) i++;
                        return new TranStmt { Op = u, Name = TranName() };
                    }
                case "BREAK": case "CONTINUE": i++; return new FlowStmt { Op = u };
                // GOTO and its label are both consumed as no-ops, so execution goes on with the
                // next statement where SQL Server would jump to the label.
                case "GOTO": i += 2; return new NoopStmt();
                case "OPEN": case "CLOSE": case "DEALLOCATE":
                    { i++; if (AtWord("GLOBAL")) i++; var c = new CursorStmt { Op = u, Cursor = Peek().Text }; i++; return c; }
                case "FETCH":
                    {
                        i++;
                        var c = new CursorStmt { Op = u };
                        while (Peek() != null && !AtWord("FROM")) i++;
                        i++;
                        if (AtWord("GLOBAL")) i++;
                        c.Cursor = Peek().Text; i++;
                        if (AtWord("INTO"))
                        {
                            i++;
                            while (Peek() != null && Peek().K == TK.Var) { c.Into.Add(Peek().Text); i++; if (AtOp(",")) i++; else break; }
                        }
                        return c;
                    }
                case "CREATE": case "ALTER":
                    {
                        int k = 1;
                        if (AtWord("OR", 1)) k = 3;
                        if (AtWord("PROC", k) || AtWord("PROCEDURE", k) || AtWord("FUNCTION", k) || AtWord("TRIGGER", k))
                        {
                            int st = i;
                            bool isProc = AtWord("PROC", k) || AtWord("PROCEDURE", k) || AtWord("FUNCTION", k);
                            i = t.Count; // the rest of the batch
                            // A CREATE or ALTER TRIGGER swallows the rest of the batch and creates
                            // nothing, where SQL Server would create the trigger.
                            if (!isProc) return new NoopStmt();
                            var toks = t.GetRange(st, t.Count - st);
                            var nameP = new Parser(toks) { i = k + 1 };
                            string name = nameP.ObjectName();
                            return new CreateProcStmt { Name = name, Source = Render(toks) };
                        }
                        if (AtWord("VIEW", k)) { var r0 = Collect(allowDml: true); return new SqlStmt { T = r0, Kind = u }; }
                        var r = Collect();
                        return new SqlStmt { T = r, Kind = u };
                    }
                case "WITH":
                    return new SqlStmt { T = Collect(allowDml: true), Kind = "WITH" };
                case "INSERT":
                    return new SqlStmt { T = Collect(allowSelect: true, allowExec: true), Kind = u };
                case "UPDATE":
                    return new SqlStmt { T = Collect(allowSet: true), Kind = u };
                case "ELSE": case "END":
                    throw Err("");
                default:
                    return new SqlStmt { T = Collect(), Kind = u };
            }
        }

        List<Tok> CollectExpr() { return Collect(); }

        string TranName()
        {
            var y = Peek();
            if (y != null && (y.K == TK.Var || ((y.K == TK.Word || y.K == TK.QIdent) && !IsStart(y) && !y.Is("ELSE")))) { i++; return y.Text; }
            return null;
        }

        Stmt ExecBody()
        {
            var st = new ExecStmt();
            if (AtOp("("))
            {
                var e = Collect(); // includes the parens
                st.Dynamic = e; return st;
            }
            if (Peek().K == TK.Var && AtOp("=", 1)) { st.RetVar = Peek().Text; i += 2; }
            if (Peek().K == TK.Var && !AtOp(".", 1)) { st.Dynamic = new List<Tok> { Peek() }; i++; return st; }
            // procedure name
            var sb = new StringBuilder();
            while (Peek() != null && (Peek().IsName || AtOp(".")))
            {
                sb.Append(Peek().IsName ? Peek().Text : "."); i++;
                if (Peek() != null && Peek().IsName && sb.Length > 0 && sb[sb.Length - 1] != '.') break;
            }
            st.Proc = sb.ToString();
            // A procedure number after a semicolon, as in EXEC p;2, is dropped, so the call goes
            // to the named procedure rather than to the numbered one SQL Server would run.
            if (AtOp(";") && Peek(1) != null && Peek(1).K == TK.Num) i += 2;
            var args = Collect();
            foreach (var a in SplitTop(args, 0, args.Count))
            {
                var ea = new ExecArg();
                int s = 0, e = a.Count;
                if (a.Count >= 2 && a[0].K == TK.Var && a[1].IsOp("=")) { ea.Name = a[0].Text; s = 2; }
                if (e > s && (a[e - 1].Is("OUTPUT") || a[e - 1].Is("OUT"))) { ea.Output = true; e--; }
                if (e == s + 1 && a[s].Is("DEFAULT")) ea.Default = true;
                ea.Expr = a.GetRange(s, e - s);
                st.Args.Add(ea);
            }
            return st;
        }

        /// <summary>Splits tokens at top-level commas.</summary>
        public static List<List<Tok>> SplitTop(List<Tok> toks, int from, int to)
        {
            var r = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0, caseDepth = 0;
            for (int k = from; k < to; k++)
            {
                var x = toks[k];
                if (x.IsOp("(")) depth++;
                else if (x.IsOp(")")) depth--;
                else if (x.Is("CASE")) caseDepth++;
                else if (x.Is("END") && caseDepth > 0) caseDepth--;
                if (x.IsOp(",") && depth == 0 && caseDepth == 0) { r.Add(cur); cur = new List<Tok>(); continue; }
                cur.Add(x);
            }
            if (cur.Count > 0 || r.Count > 0) r.Add(cur);
            return r;
        }

        /// <summary>
        /// Rebuilds text from tokens, so comments, original spacing and the N prefix of strings are
        /// lost, and the stored procedure source differs from the text SQL Server keeps for the
        /// module.
        /// </summary>
        public static string Render(List<Tok> toks)
        {
            var sb = new StringBuilder();
            int line = toks.Count > 0 ? toks[0].Line : 0;
            foreach (var x in toks)
            {
                if (x.Line != line) { sb.Append('\n'); line = x.Line; }
                else if (sb.Length > 0) sb.Append(' ');
                sb.Append(x.K == TK.Hex ? "0x" + x.Text : x.ToString());
            }
            return sb.ToString();
        }
    }
}
