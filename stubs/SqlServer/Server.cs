// Stands in for Microsoft SQL Server: the server program. Listens on 127.0.0.1 (one thread per connection) and keeps each
// database (catalog) as one SQLite file in the data folder, created from the schema scripts (PHXSYS.sql, or Agency.sql and
// each Agency.*.sql in name order) when new.
//   usage: SqlServer.exe PORT DATADIR [DBSCRIPTDIR]
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Mono.Data.Sqlite;

namespace SqlServer
{
    public class Server
    {
        public readonly string DataDir, ScriptDir;
        readonly object createLock = new object();
        readonly object masterLock = new object();
        readonly ConcurrentDictionary<int, Session> sessions = new ConcurrentDictionary<int, Session>();
        readonly ConcurrentDictionary<string, ProcDef> procs = new ConcurrentDictionary<string, ProcDef>();
        int nextSpid = 50;
        static readonly HashSet<string> SystemDbs = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "master", "tempdb", "model", "msdb" };

        public Server(string dataDir, string scriptDir)
        {
            DataDir = Path.GetFullPath(dataDir);
            ScriptDir = scriptDir == null ? null : Path.GetFullPath(scriptDir);
            Directory.CreateDirectory(DataDir);
            Master("CREATE TABLE IF NOT EXISTS logins (name TEXT PRIMARY KEY, password TEXT, defdb TEXT)");
            Master("CREATE TABLE IF NOT EXISTS dbusers (db TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, login TEXT, PRIMARY KEY (db, name))");
            Master("CREATE TABLE IF NOT EXISTS rolemembers (db TEXT COLLATE NOCASE, role TEXT COLLATE NOCASE, member TEXT COLLATE NOCASE, PRIMARY KEY (db, role, member))");
        }

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: SqlServer.exe PORT DATADIR [DBSCRIPTDIR]");
                return 2;
            }
            int port = int.Parse(args[0]);
            Functions.Register();
            var server = new Server(args[1], args.Length > 2 ? args[2] : null);
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("listening on 127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
            Console.Out.Flush();
            while (true)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (SocketException) { continue; }
                client.NoDelay = true;
                int spid = Interlocked.Increment(ref server.nextSpid);
                var s = new Session(server, client, spid);
                server.sessions[spid] = s;
                new Thread(s.Run) { IsBackground = true, Name = "spid" + spid }.Start();
            }
        }

        public IEnumerable<Session> Sessions() { return sessions.Values.OrderBy(s => s.Spid).ToList(); }
        public void Remove(Session s) { Session x; sessions.TryRemove(s.Spid, out x); }

        public void Kill(int spid, Interp self)
        {
            if (spid == self.Spid) throw new TSqlError(6104, "Cannot use KILL to kill your own process.");
            Session s;
            if (!sessions.TryGetValue(spid, out s)) throw new TSqlError(6106, "Process ID " + spid + " is not an active process ID.");
            // No permission is checked, so any session can kill any other, while SQL Server
            // requires ALTER ANY CONNECTION for KILL.
            s.Kill();
        }

        public void Master(string sql, params string[] values)
        {
            lock (masterLock)
                using (var c = new SqliteConnection("Data Source=" + Path.Combine(DataDir, "__master.db") + ";Version=3;"))
                {
                    c.Open();
                    using (var cmd = new SqliteCommand(sql, c))
                    {
                        for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@" + (char)('a' + i), (object)values[i] ?? DBNull.Value);
                        cmd.ExecuteNonQuery();
                    }
                }
        }

        // ---------------- catalogs ----------------
        public string CatalogName(string name)
        {
            name = name.Trim().Trim('[', ']');
            if (Directory.Exists(DataDir))
                foreach (var f in Directory.GetFiles(DataDir, "*.db"))
                {
                    string n = Path.GetFileNameWithoutExtension(f);
                    if (n.Equals(name, StringComparison.OrdinalIgnoreCase)) return n;
                }
            return name;
        }

        /// <summary>Returns the catalog's file, creating it from the schema script when it does not exist yet.</summary>
        public string EnsureCatalog(string catalog)
        {
            string name = CatalogName(catalog);
            string path = Path.Combine(DataDir, name + ".db");
            if (File.Exists(path)) return path;
            lock (createLock)
            {
                if (File.Exists(path)) return path;
                string tmp = path + ".new";
                if (File.Exists(tmp)) File.Delete(tmp);
                using (var c = Connect(tmp, false))
                {
                    // PHXSYS.sql makes the system catalog; any other gets Agency.sql, then each Agency.*.sql in name order.
                    string script = null;
                    if (ScriptDir != null && !SystemDbs.Contains(name))
                    {
                        bool system = name.Equals("PHXSYS", StringComparison.OrdinalIgnoreCase);
                        string f = Path.Combine(ScriptDir, system ? "PHXSYS.sql" : "Agency.sql");
                        if (File.Exists(f)) script = File.ReadAllText(f);
                        if (script != null && !system)
                            foreach (var area in Directory.GetFiles(ScriptDir, "Agency.*.sql").OrderBy(a => a, StringComparer.Ordinal))
                                script += "\nGO\n" + File.ReadAllText(area);
                    }
                    if (script != null)
                    {
                        var ip = new Interp(this) { Db = c, Catalog = name, Sink = new NullSink(), ScriptMode = true };
                        CreateSystemViews(c, name);
                        int n = 0;
                        var prev = Interp.Current; Interp.Current = ip;
                        foreach (var batch in Lexer.SplitGo(script))
                        {
                            n++;
                            try { ip.RunBatch(batch, new Frame()); }
                            catch (Exception ex) { Console.Error.WriteLine("SqlServer: " + name + " script batch " + n + ": " + ex.Message); }
                            foreach (var e in ((NullSink)ip.Sink).Errors) Console.Error.WriteLine("SqlServer: " + name + " script batch " + n + ": " + e);
                            ((NullSink)ip.Sink).Errors.Clear();
                        }
                        Interp.Current = prev;
                        if (ip.TranCount > 0) { try { ip.Exec0("COMMIT"); } catch { } }
                    }
                }
                SqliteConnection.ClearAllPools();
                File.Move(tmp, path);
            }
            return path;
        }

        static SqliteConnection Connect(string path, bool wal)
        {
            var c = new SqliteConnection("Data Source=" + path + ";Version=3;Pooling=False;Journal Mode=" + (wal ? "WAL" : "Default") + ";");
            c.Open();
            using (var cmd = new SqliteCommand("PRAGMA busy_timeout = 10000;" + (wal ? " PRAGMA journal_mode = WAL;" : "") +
                " CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, src TEXT);", c))
                cmd.ExecuteNonQuery();
            return c;
        }

        public SqliteConnection Open(string catalog)
        {
            // Any catalog name opens here, because one without a file is created, from the scripts
            // or left empty; SQL Server instead fails the open when the database does not exist.
            return Connect(EnsureCatalog(catalog), true);
        }

        public void CreateSystemViews(SqliteConnection c, string catalog)
        {
            string cat = Translator.Lit(catalog);
            string user = "m.type IN ('table','view') AND m.name NOT LIKE 'sqlite%' AND m.name <> '__procs'";
            // Every object is reported in schema dbo, and numeric precision, scale, datetime
            // precision and collation columns are always NULL, while SQL Server gives each
            // object's real schema and fills those columns for the types they apply to.
            string sql = @"
DROP VIEW IF EXISTS temp.INFORMATION_SCHEMA_TABLES;
CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT " + cat + @" AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME,
  CASE m.type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM main.sqlite_master m WHERE " + user + @";
DROP VIEW IF EXISTS temp.INFORMATION_SCHEMA_COLUMNS;
CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT " + cat + @" AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME, p.name AS COLUMN_NAME,
  p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" = 1 OR p.pk = 1 THEN 'NO' ELSE 'YES' END AS IS_NULLABLE,
  tsql_typename(p.type) AS DATA_TYPE, tsql_typelen(p.type) AS CHARACTER_MAXIMUM_LENGTH, tsql_typelen(p.type) AS CHARACTER_OCTET_LENGTH,
  NULL AS NUMERIC_PRECISION, NULL AS NUMERIC_PRECISION_RADIX, NULL AS NUMERIC_SCALE, NULL AS DATETIME_PRECISION, NULL AS CHARACTER_SET_CATALOG,
  NULL AS CHARACTER_SET_SCHEMA, NULL AS CHARACTER_SET_NAME, NULL AS COLLATION_CATALOG, NULL AS COLLATION_SCHEMA, NULL AS COLLATION_NAME
  FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE " + user + @";
DROP VIEW IF EXISTS temp.INFORMATION_SCHEMA_ROUTINES;
CREATE TEMP VIEW INFORMATION_SCHEMA_ROUTINES AS SELECT " + cat + @" AS ROUTINE_CATALOG, 'dbo' AS ROUTINE_SCHEMA, name AS ROUTINE_NAME, 'PROCEDURE' AS ROUTINE_TYPE, src AS ROUTINE_DEFINITION FROM main.__procs;
DROP VIEW IF EXISTS temp.sys_objects;
CREATE TEMP VIEW sys_objects AS SELECT m.rowid AS object_id, m.name AS name, CASE m.type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'IX' END AS type,
  CASE m.type WHEN 'table' THEN 'USER_TABLE' WHEN 'view' THEN 'VIEW' ELSE 'INDEX' END AS type_desc, 1 AS schema_id
  FROM main.sqlite_master m WHERE m.name NOT LIKE 'sqlite%' AND m.name <> '__procs'
  UNION ALL SELECT rowid + 1000000, name, 'P', 'SQL_STORED_PROCEDURE', 1 FROM main.__procs;
DROP VIEW IF EXISTS temp.sysobjects;
CREATE TEMP VIEW sysobjects AS SELECT object_id AS id, name, type AS xtype, type, 1 AS uid FROM sys_objects;
DROP VIEW IF EXISTS temp.sys_tables;
CREATE TEMP VIEW sys_tables AS SELECT object_id, name, type, schema_id FROM sys_objects WHERE type = 'U';
DROP VIEW IF EXISTS temp.sys_views;
CREATE TEMP VIEW sys_views AS SELECT object_id, name, type, schema_id FROM sys_objects WHERE type = 'V';
DROP VIEW IF EXISTS temp.sys_procedures;
CREATE TEMP VIEW sys_procedures AS SELECT object_id, name, type, schema_id FROM sys_objects WHERE type = 'P';
DROP VIEW IF EXISTS temp.sys_columns;
CREATE TEMP VIEW sys_columns AS SELECT m.rowid AS object_id, p.name AS name, p.cid + 1 AS column_id FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE " + user + @";
DROP VIEW IF EXISTS temp.syscolumns;
CREATE TEMP VIEW syscolumns AS SELECT object_id AS id, name, column_id AS colid FROM sys_columns;
DROP VIEW IF EXISTS temp.sys_indexes;
CREATE TEMP VIEW sys_indexes AS SELECT (SELECT t.rowid FROM main.sqlite_master t WHERE t.name = m.tbl_name) AS object_id, m.name AS name FROM main.sqlite_master m WHERE m.type = 'index';
";
            using (var cmd = new SqliteCommand(sql, c)) cmd.ExecuteNonQuery();
        }

        // ---------------- procedures ----------------
        public ProcDef GetProc(Interp ip, string name)
        {
            string key = ip.Catalog.ToLowerInvariant() + "|" + name.ToLowerInvariant();
            ProcDef def;
            if (procs.TryGetValue(key, out def)) return def;
            string src;
            using (var cmd = new SqliteCommand("SELECT src FROM __procs WHERE name = @n", ip.Db))
            {
                cmd.Parameters.AddWithValue("@n", name);
                src = cmd.ExecuteScalar() as string;
            }
            if (src == null) return null;
            def = Parser.ParseProc(src);
            procs[key] = def;
            return def;
        }

        public void ForgetProc(string catalog, string name)
        {
            ProcDef d;
            procs.TryRemove(catalog.ToLowerInvariant() + "|" + name.ToLowerInvariant(), out d);
        }
    }
}
