// Stands in for Microsoft SQL Server: one client connection speaking TDS 7.4 (PRELOGIN without encryption, LOGIN7,
// SQL batches, RPC requests, transaction-manager requests, attention), answering with token streams.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServer
{
    /// <summary>
    /// Serves one client connection, reading one TDS message and sending its whole reply before
    /// reading the next, with T-SQL run on SQLite rather than on SQL Server's engine. Unlike SQL
    /// Server, it offers no encryption or MARS, never reads a password, and lets a request join
    /// another session's open transaction instead of waiting on that session's locks.
    /// </summary>
    public class Session : Interp, ISink
    {
        readonly TcpClient client;
        TdsStream io;
        TdsWriter w;
        string loginCatalog = "master";
        bool rpcMode;
        long tranId;
        bool idle;

        public Session(Server server, TcpClient client, int spid) : base(server)
        {
            this.client = client;
            Spid = spid;
            Sink = this;
        }

        static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") == "1";

        public void Kill() { try { client.Close(); } catch { } }

        public void Run()
        {
            try
            {
                Current = this;
                io = new TdsStream(client.GetStream());
                while (true)
                {
                    byte[] data;
                    byte type = io.ReadMessage(out data);
                    if (Trace) Console.Error.WriteLine("SqlServer: spid " + Spid + " <- type " + type + " (" + data.Length + " bytes)");
                    w = new TdsWriter();
                    sentAlready = false;
                    if ((io.LastStatus & 0x18) != 0 && (type == 1 || type == 3 || type == 14)) ResetConnection((io.LastStatus & 0x08) != 0);
                    // SQLite lets one connection write at a time, where SQL Server locks rows: a request made
                    // while another session's transaction in the catalog waits for its client runs inside that
                    // transaction (as a savepoint of it when it begins one), instead of waiting on its lock. One that
                    // has run no request yet holds no lock, as on SQL Server, and lets nobody in.
                    Session host = null;
                    if ((type == 1 || type == 3) && TranCount == 0)
                        foreach (var s in Server.Sessions())
                            if (s != this && s.TranCount > 0 && string.Equals(s.Catalog, Catalog, StringComparison.OrdinalIgnoreCase) && Monitor.TryEnter(s))
                            {
                                if (s.TranCount > 0 && !s.idle) { host = s; break; }
                                Monitor.Exit(s);
                            }
                    var own = Db;
                    lock (this)
                        try
                        {
                            if (host != null) { Db = host.Db; HostTran = host; }
                            switch (type)
                            {
                                case 18: PreLogin(); break;
                                case 16: Login7(data); break;
                                case 1: Batch(data); break;
                                case 3: Rpc(data); break;
                                case 14: TransactionManager(data); break;
                                case 6: w.Done(0xFD, TdsWriter.DoneAttn, 0, 0); break;
                                default: Error(new TSqlError(4002, "The incoming tabular data stream (TDS) protocol stream is incorrect.")); w.Done(0xFD, TdsWriter.DoneError, 0, 0); break;
                            }
                        }
                        finally { if (host != null) { Db = own; HostTran = null; Monitor.Exit(host); } }
                    if (!sentAlready) io.WriteMessage(4, w.ToArray());
                }
            }
            catch (EndOfStreamException) { }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (Exception ex) { Console.Error.WriteLine("SqlServer: spid " + Spid + ": " + ex); }
            finally
            {
                try { if (TranCount > 0) { TranCount = 0; Exec0("ROLLBACK"); } } catch { }
                try { if (Db != null) Db.Dispose(); } catch { }
                try { client.Close(); } catch { }
                Server.Remove(this);
            }
        }

        void ResetConnection(bool rollback)
        {
            try
            {
                if (rollback && TranCount > 0) { TranCount = 0; Exec0("ROLLBACK"); }
                string old = Catalog;
                if (!string.Equals(Catalog, loginCatalog, StringComparison.OrdinalIgnoreCase)) { Use(loginCatalog); w.EnvChange(1, Catalog, old); }
                else
                {
                    // drop the temporary tables of the previous use
                    var names = new List<string>();
                    using (var cmd = new Mono.Data.Sqlite.SqliteCommand("SELECT name FROM sqlite_temp_master WHERE type = 'table'", Db))
                    using (var r = cmd.ExecuteReader()) while (r.Read()) names.Add(r.GetString(0));
                    foreach (var n in names) Exec0("DROP TABLE IF EXISTS temp." + Translator.Quote(n));
                }
                // Of the session's SET options only NOCOUNT is reset here, while SQL Server's
                // connection reset returns the other SET options to their defaults as well.
                SessionNoCount = false;
            }
            catch (Exception ex) { Console.Error.WriteLine("SqlServer: reset: " + ex.Message); }
            w.EnvChangeBytes(18, new byte[0], new byte[0]);
        }

        // ---------------- ISink ----------------
        public void Result(List<Column> cols, List<object[]> rows)
        {
            w.ColMetadata(cols);
            foreach (var r in rows) w.Row(cols, r);
        }

        public void Done(int curCmd, long count, bool hasCount, bool inProc)
        {
            w.Done((byte)(inProc || rpcMode ? 0xFF : 0xFD), TdsWriter.DoneMore | (hasCount ? TdsWriter.DoneCount : 0), curCmd, hasCount ? count : 0);
        }

        public void Message(bool error, int number, byte cls, string msg, string proc, int line)
        {
            w.Message(error, number, cls, msg, proc, line);
        }

        void Error(TSqlError e) { w.Message(true, e.Number, e.Class, e.Message, F?.ProcName ?? "", 1); }

        public override void OnUsed(string oldCatalog)
        {
            if (w != null) w.EnvChange(1, Catalog, oldCatalog ?? "master");
        }

        // ---------------- PRELOGIN / LOGIN7 ----------------
        void PreLogin()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, MARS
            byte[] opts = { 0, 1, 2, 4 };
            byte[] lens = { 6, 1, 1, 1 };
            int off = opts.Length * 5 + 1;
            var data = new List<byte>();
            for (int i = 0; i < opts.Length; i++)
            {
                w.U8(opts[i]); w.U8(off >> 8); w.U8(off); w.U8(0); w.U8(lens[i]);
                off += lens[i];
            }
            w.U8(0xFF);
            w.Raw(new byte[] { 9, 0, 0x13, 0x88, 0, 0 });
            // Encryption is answered as not supported and MARS as off whatever the client asked
            // for, since the client's PRELOGIN payload is never read; SQL Server can negotiate
            // both.
            w.U8(2); w.U8(0); w.U8(0);
        }

        void Login7(byte[] d)
        {
            var r = new TdsReader(d);
            int packetSize = BitConverter.ToInt32(d, 8);
            Func<int, string> field = pos =>
            {
                int o = BitConverter.ToUInt16(d, pos), l = BitConverter.ToUInt16(d, pos + 2);
                if (l == 0 || o + l * 2 > d.Length) return "";
                return Encoding.Unicode.GetString(d, o, l * 2);
            };
            Host = field(36);
            // The password in the LOGIN7 record is never read, so any login is accepted, where SQL
            // Server rejects bad credentials.
            Login = field(40);
            if (Login.Length == 0) Login = Environment.UserName;
            string db = field(68);
            if (db.Length > 0) loginCatalog = db;
            try
            {
                Use(loginCatalog);
                loginCatalog = Catalog;
            }
            catch (Exception ex)
            {
                w.Message(true, 4060, 11, "Cannot open database \"" + loginCatalog + "\" requested by the login. The login failed. " + ex.Message, "", 1);
                w.Done(0xFD, TdsWriter.DoneError, 0, 0);
                return;
            }
            w.EnvChange(1, Catalog, "master");
            w.Message(false, 5701, 0, "Changed database context to '" + Catalog + "'.", "", 1);
            w.EnvChangeBytes(7, TdsWriter.Collation, new byte[0]);
            w.EnvChange(2, "us_english", "");
            w.LoginAck();
            if (packetSize < 512 || packetSize > 32767) packetSize = 4096;
            w.EnvChange(4, packetSize.ToString(), io.PacketSize.ToString());
            w.Done(0xFD, 0, 0, 0);
            io.WriteMessage(4, w.ToArray());
            io.PacketSize = packetSize;
            w = new TdsWriter();
            sentAlready = true;
        }

        bool sentAlready;

        // ---------------- requests ----------------
        void Batch(byte[] d)
        {
            var r = new TdsReader(d);
            r.SkipAllHeaders();
            string sql = Encoding.Unicode.GetString(d, r.P, d.Length - r.P);
            rpcMode = false;
            try
            {
                var fr = new Frame { NoCount = SessionNoCount };
                Begun();
                RunBatch(sql, fr);
                SessionNoCount = fr.NoCount;
                w.Done(0xFD, 0, 0, 0);
            }
            catch (Exception ex)
            {
                Error(AsError(ex));
                w.Done(0xFD, TdsWriter.DoneError, 0, 0);
            }
        }

        static TSqlError AsError(Exception ex)
        {
            var e = ex as TSqlError;
            if (e != null) return e;
            // SQLite failures become error 50000 with SQLite's own message, not the error number
            // and text SQL Server would give for the same fault.
            if (ex is Mono.Data.Sqlite.SqliteException) return new TSqlError(50000, ex.Message);
            Console.Error.WriteLine("SqlServer: " + ex);
            return new TSqlError(50000, ex.GetType().Name + ": " + ex.Message);
        }

        static string ProcIdName(int id)
        {
            switch (id)
            {
                case 1: return "sp_cursor"; case 2: return "sp_cursoropen"; case 3: return "sp_cursorprepare"; case 4: return "sp_cursorexecute";
                case 5: return "sp_cursorprepexec"; case 6: return "sp_cursorunprepare"; case 7: return "sp_cursorfetch"; case 8: return "sp_cursoroption";
                case 9: return "sp_cursorclose"; case 10: return "sp_executesql"; case 11: return "sp_prepare"; case 12: return "sp_execute";
                case 13: return "sp_prepexec"; case 14: return "sp_prepexecrpc"; case 15: return "sp_unprepare";
            }
            return "sp_" + id;
        }

        void Rpc(byte[] d)
        {
            var r = new TdsReader(d);
            r.SkipAllHeaders();
            rpcMode = true;
            try
            {
                Begun();
                while (!r.Eof)
                {
                    int nameLen = r.U16();
                    string name = nameLen == 0xFFFF ? ProcIdName(r.U16()) : r.UStr(nameLen);
                    r.U16(); // option flags
                    var args = new List<CallArg>();
                    while (!r.Eof && r.B[r.P] != 0x80 && r.B[r.P] != 0xFF && r.B[r.P] != 0xFE)
                    {
                        string pname = r.BVarChar();
                        byte status = r.U8();
                        TdsType type;
                        object v = TdsParam.Read(r, out type);
                        args.Add(new CallArg { Name = pname.Length == 0 ? null : pname, Value = v, Output = (status & 1) != 0, Type = type, IsDefault = (status & 2) != 0 });
                    }
                    bool more = !r.Eof;
                    if (more) r.U8();
                    try
                    {
                        F = new Frame { NoCount = SessionNoCount };
                        ReturnValue = 0;
                        int rc = Call(name, args);
                        w.ReturnStatus(rc);
                        for (int i = 0; i < args.Count; i++)
                        {
                            var a = args[i];
                            if (!a.Output) continue;
                            w.U8(0xAC); w.U16(i); w.BVarChar(a.Name ?? ""); w.U8(1); w.I32(0); w.U16(0);
                            var t = a.Type ?? Conv.TypeOf(a.OutValue);
                            object v = Conv.To(t, a.OutValue);
                            if (t.Kind == TdsKind.NVarChar && !t.Long && v != null && ((string)v).Length > t.MaxLen) { t = t.Clone(); t.MaxLen = Math.Min(4000, ((string)v).Length); }
                            w.TypeInfo(t); w.Value(t, v);
                        }
                        w.Done(0xFE, more ? TdsWriter.DoneMore : 0, 0, 0);
                    }
                    catch (Exception ex)
                    {
                        Error(AsError(ex));
                        w.Done(0xFE, TdsWriter.DoneError | (more ? TdsWriter.DoneMore : 0), 0, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                Error(AsError(ex));
                w.Done(0xFE, TdsWriter.DoneError, 0, 0);
            }
            finally { rpcMode = false; F = null; }
        }

        // Mono's SqlClient sends a transaction name's length in bytes, not in characters.
        static string TranName(TdsReader r)
        {
            int nb = r.U8();
            string s = System.Text.Encoding.Unicode.GetString(r.B, r.P, nb);
            r.P += nb;
            return s;
        }

        /// <summary>Takes SQLite's write lock for the transaction the client began, at its first request in it.</summary>
        void Begun()
        {
            if (idle && TranCount > 0) { Exec0("COMMIT"); Exec0("BEGIN IMMEDIATE"); }
            idle = false;
        }

        void TransactionManager(byte[] d)
        {
            var r = new TdsReader(d);
            r.SkipAllHeaders();
            int req = r.U16();
            try
            {
                F = new Frame();
                byte[] desc = BitConverter.GetBytes(tranId);
                switch (req)
                {
                    case 5: // begin: SQLite's write lock waits for the session's next request (Begun)
                        {
                            if (!r.Eof) { r.U8(); if (!r.Eof) TranName(r); }
                            if (TranCount == 0) { Exec0("BEGIN"); TranCount = 1; idle = true; } else Tran("BEGIN", null);
                            tranId++;
                            w.EnvChangeBytes(8, BitConverter.GetBytes(tranId), new byte[0]);
                            break;
                        }
                    case 7: // commit
                        {
                            string name = r.Eof ? "" : TranName(r);
                            int flags = r.Eof ? 0 : r.U8();
                            if (TranCount > 1) TranCount = 1;
                            Tran("COMMIT", null);
                            w.EnvChangeBytes(9, new byte[0], desc);
                            if ((flags & 1) != 0) { Tran("BEGIN", null); tranId++; w.EnvChangeBytes(8, BitConverter.GetBytes(tranId), new byte[0]); }
                            break;
                        }
                    case 8: // rollback
                        {
                            string name = r.Eof ? "" : TranName(r);
                            int flags = r.Eof ? 0 : r.U8();
                            if (name.Length > 0) { Tran("ROLLBACK", name); break; }
                            Tran("ROLLBACK", null);
                            w.EnvChangeBytes(10, new byte[0], desc);
                            if ((flags & 1) != 0) { Tran("BEGIN", null); tranId++; w.EnvChangeBytes(8, BitConverter.GetBytes(tranId), new byte[0]); }
                            break;
                        }
                    case 9: // save
                        Tran("SAVE", TranName(r));
                        break;
                    default:
                        // Only begin, commit, rollback and save are handled; the
                        // distributed-transaction requests that SQL Server accepts in this message
                        // fail here with 8509.
                        throw new TSqlError(8509, "Distributed transactions are not supported.");
                }
                w.Done(0xFD, 0, 0, 0);
            }
            catch (Exception ex)
            {
                Error(AsError(ex));
                w.Done(0xFD, TdsWriter.DoneError, 0, 0);
            }
            finally { F = null; }
        }
    }
}
