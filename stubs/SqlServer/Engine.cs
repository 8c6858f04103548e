// The SQL Server stand-in's engine (see Program.cs): databases as SQLite files, and each T-SQL statement the
// program sends, run on SQLite (Microsoft.Data.Sqlite) after translating what SQLite spells or converts otherwise.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    class Session
    {
        public object Clone() { return MemberwiseClone(); }

        public void Restore(Session saved) { Db = saved.Db; IdentityInsert = saved.IdentityInsert; FmtOnly = saved.FmtOnly; Browse = saved.Browse; }

        public string User = "", LoginDb = "master", Db = "master", IdentityInsert;
        public bool FmtOnly, Browse;

        /// <summary>What sp_reset_connection does when a pooled connection is reused.</summary>
        public void Reset() { Db = LoginDb; IdentityInsert = null; FmtOnly = Browse = false; }
    }

    class SqlFault : Exception
    {
        public readonly int Number;
        public readonly byte Class;
        public SqlFault(int number, byte cls, string message) : base(message) { Number = number; Class = cls; }
    }

    class StmtResult
    {
        public Rowset Rows;
        public long Count = -1;
        public ushort CurCmd;
        public string NewDatabase, OldDatabase;
        public bool Browse;
    }

    class Rowset
    {
        public List<ColumnMeta> Columns = new List<ColumnMeta>();
        public List<object[]> Rows = new List<object[]>();
    }

    class ColumnMeta
    {
        public string Name, BaseTable, BaseColumn;
        public SqlType Type;
        public bool Nullable = true, Identity, Key;
    }

    class TableInfo
    {
        public string Name;
        public List<ColumnMeta> Columns = new List<ColumnMeta>();
        public ColumnMeta Col(string name) { return Columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)); }
    }

    /// <summary>The server: the catalogue of databases (master.mdf) and statement execution, one batch at a time.</summary>
    class Engine
    {
        readonly object gate = new object();
        readonly string masterPath;
        public readonly string DataDir;

        public Engine(string dataDir)
        {
            DataDir = dataDir;
            Directory.CreateDirectory(dataDir);
            masterPath = Path.Combine(dataDir, "master.mdf");
            // Every database here is a SQLite file, and this one is too. Its sysdatabases table
            // holds only a name and a file path for each user database. SQL Server's master
            // carries far more catalogue than that.
            using (var c = Open(masterPath))
                NonQuery(c, "CREATE TABLE IF NOT EXISTS sysdatabases (name TEXT PRIMARY KEY COLLATE NOCASE, filename TEXT NOT NULL)");
        }

        static SqliteConnection Open(string path)
        {
            var c = new SqliteConnection("Data Source=" + path + ";Pooling=False");
            c.Open();
            return c;
        }

        static long NonQuery(SqliteConnection c, string sql, params object[] args)
        {
            using (var cmd = c.CreateCommand())
            {
                cmd.CommandText = sql;
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("$" + i, args[i] ?? DBNull.Value);
                return cmd.ExecuteNonQuery();
            }
        }

        static List<object[]> Query(SqliteConnection c, string sql, params object[] args)
        {
            var rows = new List<object[]>();
            using (var cmd = c.CreateCommand())
            {
                cmd.CommandText = sql;
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("$" + i, args[i] ?? DBNull.Value);
                using (var r = cmd.ExecuteReader())
                    while (r.Read()) { var row = new object[r.FieldCount]; r.GetValues(row); rows.Add(row); }
            }
            return rows;
        }

        /// <summary>The database's name as created, or null when there is none (or its file is gone).</summary>
        public string DatabaseName(string name)
        {
            if (name.Equals("master", StringComparison.OrdinalIgnoreCase)) return "master";
            lock (gate)
            {
                using (var c = Open(masterPath))
                {
                    var rows = Query(c, "SELECT name, filename FROM sysdatabases WHERE name = $0", name);
                    if (rows.Count == 0) return null;
                    if (File.Exists((string)rows[0][1])) return (string)rows[0][0];
                    NonQuery(c, "DELETE FROM sysdatabases WHERE name = $0", name);
                    return null;
                }
            }
        }

        string FileOf(string db)
        {
            if (db.Equals("master", StringComparison.OrdinalIgnoreCase)) return masterPath;
            using (var c = Open(masterPath))
            {
                var rows = Query(c, "SELECT filename FROM sysdatabases WHERE name = $0", db);
                return rows.Count == 0 ? null : (string)rows[0][0];
            }
        }

        public void Execute(Session s, string sql, Dictionary<string, object> pars, List<StmtResult> output)
        {
            // One lock covers the whole engine, so batches from all sessions run one after
            // another. SQL Server runs sessions concurrently, so blocking, deadlocks and
            // interleaving between connections never show up here.
            lock (gate)
            {
                using (var batch = new Batch(this, s, pars ?? new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)))
                    foreach (var st in Lexer.Split(Lexer.Tokenize(sql)))
                        output.Add(batch.Run(st));
            }
        }

        /// <summary>A path as Mono resolves it for the client (MONO_IOMAP=all): backslashes become slashes and a
        /// drive letter stays a folder under the working directory. Reading, a name that differs only in case is
        /// found too (the server stood for is on Windows); writing, missing folders are made.</summary>
        public static string Resolve(string winPath, bool write)
        {
            string p = winPath.Replace('\\', '/');
            if (write) Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(p)));
            if (write || File.Exists(p)) return p;
            return Find(p.StartsWith("/") ? "/" : ".", p.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries), 0) ?? p;
        }

        static string Find(string dir, string[] parts, int i)
        {
            if (i == parts.Length) return File.Exists(dir) ? dir : null;
            if (!Directory.Exists(dir)) return null;
            foreach (var entry in Directory.EnumerateFileSystemEntries(dir))
                if (Path.GetFileName(entry).Equals(parts[i], StringComparison.OrdinalIgnoreCase))
                {
                    string found = Find(entry, parts, i + 1);
                    if (found != null) return found;
                }
            return null;
        }

        /// <summary>The statements of one batch, on one SQLite connection to the session's database.</summary>
        class Batch : IDisposable
        {
            readonly Engine e;
            readonly Session s;
            readonly Dictionary<string, object> pars;
            SqliteConnection conn;
            Dictionary<string, TableInfo> schema;
            int paramNo;

            public Batch(Engine e, Session s, Dictionary<string, object> pars) { this.e = e; this.s = s; this.pars = pars; }

            public void Dispose() { Close(); }

            void Close() { if (conn != null) conn.Dispose(); conn = null; schema = null; }

            SqliteConnection Conn
            {
                get
                {
                    if (conn != null) return conn;
                    string file = e.FileOf(s.Db);
                    if (file == null || !File.Exists(file))
                        throw new SqlFault(911, 16, "Database '" + s.Db + "' does not exist. Make sure that the name is entered correctly.");
                    conn = Open(file);
                    return conn;
                }
            }

            Dictionary<string, TableInfo> Schema
            {
                get
                {
                    if (schema != null) return schema;
                    schema = new Dictionary<string, TableInfo>(StringComparer.OrdinalIgnoreCase);
                    var idents = new List<object[]>();
                    foreach (var t in Query(Conn, "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'"))
                    {
                        string name = (string)t[0];
                        if (name == "__identity") { idents = Query(Conn, "SELECT tbl, col, type, pk FROM __identity"); continue; }
                        if (name.StartsWith("__")) continue;
                        var ti = new TableInfo { Name = name };
                        foreach (var c in Query(Conn, "PRAGMA table_info(" + Quote(name) + ")"))
                            ti.Columns.Add(new ColumnMeta { Name = (string)c[1], Type = SqlType.Parse((string)c[2]), Nullable = (long)c[3] == 0, Key = (long)c[5] > 0, BaseTable = name, BaseColumn = (string)c[1] });
                        schema[name] = ti;
                    }
                    foreach (var id in idents)
                    {
                        TableInfo ti;
                        if (!schema.TryGetValue((string)id[0], out ti) || ti.Col((string)id[1]) == null) continue;
                        var col = ti.Col((string)id[1]);
                        col.Identity = true; col.Nullable = false; col.Type = SqlType.Parse((string)id[2]); col.Key = (long)id[3] != 0;
                    }
                    return schema;
                }
            }

            TableInfo Table(string name)
            {
                TableInfo ti;
                if (!Schema.TryGetValue(name, out ti)) throw new SqlFault(208, 16, "Invalid object name '" + name + "'.");
                return ti;
            }

            static string Quote(string name) { return "\"" + name.Replace("\"", "\"\"") + "\""; }

            public StmtResult Run(List<Tok> t)
            {
                var c = new Cursor(t);
                string k = c.Peek.Text.ToUpperInvariant();
                if (s.FmtOnly && k != "SELECT" && k != "SET") return new StmtResult();
                try
                {
                    switch (k)
                    {
                        case "SELECT": case "INSERT": case "UPDATE": case "DELETE": return Dml(t, k);
                        case "SET": c.Next(); return Set(c);
                        case "USE": c.Next(); return Use(c.Name());
                        case "CREATE": c.Next(); return Create(c);
                        case "DROP": c.Next(); return Drop(c);
                        case "ALTER": c.Next(); return Alter(c);
                        case "BACKUP": c.Next(); return Backup(c);
                        case "RESTORE": c.Next(); return Restore(c);
                        case "EXEC": case "EXECUTE": c.Next(); return Exec(c);
                    }
                    throw Syntax(c.Peek);
                }
                catch (SqliteException x) { throw Map(x); }
            }

            static SqlFault Syntax(Tok t) { return new SqlFault(102, 15, "Incorrect syntax near '" + (t == null ? "" : t.Text) + "'."); }

            /// <summary>SQLite's message as the SQL Server error the program checks for.</summary>
            SqlFault Map(SqliteException x)
            {
                string m = x.Message;
                int q = m.IndexOf('\'');
                if (q >= 0 && m.EndsWith("'.")) m = m.Substring(q + 1, m.Length - q - 3);
                string rest = m.Contains(": ") ? m.Substring(m.IndexOf(": ") + 2) : m;
                string table = rest.Contains(".") ? rest.Substring(0, rest.IndexOf('.')) : rest;
                string col = rest.Contains(".") ? rest.Substring(rest.IndexOf('.') + 1) : rest;
                if (m.StartsWith("no such table")) return new SqlFault(208, 16, "Invalid object name '" + rest + "'.");
                if (m.StartsWith("no such column")) return new SqlFault(207, 16, "Invalid column name '" + col + "'.");
                // Every SQLite uniqueness failure comes back as a PRIMARY KEY violation named PK_
                // plus the table name. SQL Server reports a UNIQUE constraint as a UNIQUE KEY
                // violation and gives the constraint's real name. Text that parses the message
                // sees only this one form.
                if (m.StartsWith("UNIQUE constraint failed"))
                    return new SqlFault(2627, 14, "Violation of PRIMARY KEY constraint 'PK_" + table + "'. Cannot insert duplicate key in object 'dbo." + table + "'.");
                if (m.StartsWith("NOT NULL constraint failed"))
                    return new SqlFault(515, 16, "Cannot insert the value NULL into column '" + col + "', table '" + s.Db + ".dbo." + table + "'; column does not allow nulls.");
                // SQL Server's message also names the constraint, database, table and column. This
                // one leaves them all out.
                if (m.StartsWith("FOREIGN KEY")) return new SqlFault(547, 16, "The statement conflicted with a FOREIGN KEY constraint.");
                if (m.Contains("already exists")) return new SqlFault(2714, 16, "There is already an object named '" + m.Split(' ')[1].Trim('"') + "' in the database.");
                if (m.StartsWith("duplicate column name")) return new SqlFault(2705, 16, "Column names in each table must be unique. Column name '" + rest + "' is specified more than once.");
                if (m.Contains("values were supplied") || m.Contains("values for")) return new SqlFault(213, 16, "Column name or number of supplied values does not match table definition.");
                if (m.Contains("syntax error")) return new SqlFault(102, 15, "Incorrect syntax near '" + m.Split('"').Skip(1).FirstOrDefault() + "'.");
                // Any SQLite error not matched above keeps SQLite's own text and takes number
                // 50000. SQL Server would raise its own specific error number for such a case.
                return new SqlFault(50000, 16, m);
            }

            StmtResult Set(Cursor c)
            {
                string opt = c.Next().Text.ToUpperInvariant();
                if (opt == "IDENTITY_INSERT")
                {
                    var ti = Table(c.Name());
                    bool on = c.Next().Is("ON");
                    if (!ti.Columns.Any(x => x.Identity))
                        throw new SqlFault(8106, 16, "Table '" + ti.Name + "' does not have the identity property. Cannot perform SET operation.");
                    // SQL Server allows IDENTITY_INSERT ON for only one table per session, and
                    // raises an error when another table already has it. Here a second ON just
                    // replaces the table name held in the session.
                    if (on) s.IdentityInsert = ti.Name;
                    else if (ti.Name.Equals(s.IdentityInsert, StringComparison.OrdinalIgnoreCase)) s.IdentityInsert = null;
                }
                else if (opt == "FMTONLY") s.FmtOnly = c.Next().Is("ON");
                else if (opt == "NO_BROWSETABLE") s.Browse = c.Next().Is("ON");
                // Any SET option other than the three handled above is accepted and then ignored,
                // for example NOCOUNT or ANSI_NULLS. SQL Server would apply it to the session.
                return new StmtResult();
            }

            StmtResult Use(string name)
            {
                string db = e.DatabaseName(name);
                if (db == null) throw new SqlFault(911, 16, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
                Close();
                var r = new StmtResult { NewDatabase = db, OldDatabase = s.Db };
                s.Db = db;
                return r;
            }

            // ---- databases -------------------------------------------------------------------------------

            StmtResult Create(Cursor c)
            {
                if (c.Accept("DATABASE")) return CreateDatabase(c);
                if (c.Accept("TABLE")) return CreateTable(c);
                if (c.Accept("VIEW"))
                {
                    string view = c.Name();
                    c.Expect("AS");
                    var select = StripQualifiers(c.Rest());
                    var typed = new Dictionary<Tok, SqlType>();
                    TypeValues(select, typed, new List<TableInfo>());
                    NonQuery(Conn, "CREATE VIEW " + Quote(view) + " AS " + Emit(select, typed, null));
                    return new StmtResult();
                }
                throw Syntax(c.Peek);
            }

            StmtResult CreateDatabase(Cursor c)
            {
                string name = c.Name();
                if (e.DatabaseName(name) != null)
                    throw new SqlFault(1801, 16, "Database '" + name + "' already exists. Choose a different database name.");
                string dataName = name, dataFile = Path.Combine(e.DataDir, name + ".mdf"), logName = name + "_log", logFile = Path.Combine(e.DataDir, name + "_log.ldf");
                // Only the first data file and the LOG ON file are read. Extra data files after a
                // comma are skipped, and no log file is ever written. The log name and path are
                // only recorded in __files, whereas SQL Server creates the .ldf.
                if (c.Accept("ON"))
                {
                    c.Accept("PRIMARY");
                    var spec = FileSpec(c.Group());
                    dataName = spec.Item1 ?? dataName; dataFile = spec.Item2 ?? dataFile;
                    while (c.AcceptSym(",")) c.Group();
                    if (c.Accept("LOG"))
                    {
                        c.Expect("ON");
                        spec = FileSpec(c.Group());
                        logName = spec.Item1 ?? logName; logFile = spec.Item2 ?? logFile;
                    }
                }
                string path = Resolve(dataFile, true);
                // A file already at the target path is deleted and replaced. SQL Server refuses to
                // create a database over an existing file.
                File.Delete(path);
                using (var db = Open(path))
                    NonQuery(db, "CREATE TABLE __files (name TEXT, data_name TEXT, data_file TEXT, log_name TEXT, log_file TEXT); INSERT INTO __files VALUES ($0, $1, $2, $3, $4)", name, dataName, dataFile, logName, logFile);
                Register(name, path);
                return new StmtResult();
            }

            static Tuple<string, string> FileSpec(List<Tok> group)
            {
                string name = null, file = null;
                foreach (var item in Items(group))
                {
                    if (item.Count < 3 || !item[1].IsSym("=")) continue;
                    if (item[0].Is("NAME")) name = item[2].Text;
                    if (item[0].Is("FILENAME")) file = item[2].Text;
                }
                return Tuple.Create(name, file);
            }

            void Register(string name, string path)
            {
                using (var m = Open(e.masterPath)) NonQuery(m, "INSERT OR REPLACE INTO sysdatabases (name, filename) VALUES ($0, $1)", name, path);
            }

            string Existing(string name)
            {
                string db = e.DatabaseName(name);
                if (db == null) throw new SqlFault(911, 16, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
                return db;
            }

            StmtResult Drop(Cursor c)
            {
                if (c.Accept("DATABASE"))
                {
                    do
                    {
                        string name = c.Name();
                        string db = e.DatabaseName(name);
                        if (db == null || db == "master") throw new SqlFault(3701, 11, "Cannot drop the database '" + name + "', because it does not exist or you do not have permission.");
                        // The in-use check looks only at this session's current database. SQL
                        // Server refuses the drop while any connection is using the database.
                        if (db.Equals(s.Db, StringComparison.OrdinalIgnoreCase)) throw new SqlFault(3702, 16, "Cannot drop database \"" + db + "\" because it is currently in use.");
                        string file = e.FileOf(db);
                        using (var m = Open(e.masterPath)) NonQuery(m, "DELETE FROM sysdatabases WHERE name = $0", db);
                        File.Delete(file);
                    } while (c.AcceptSym(","));
                    return new StmtResult();
                }
                if (c.Accept("TABLE"))
                {
                    do
                    {
                        var ti = Table(c.Name());
                        NonQuery(Conn, "DROP TABLE " + Quote(ti.Name));
                        if (ti.Columns.Any(x => x.Identity)) NonQuery(Conn, "DELETE FROM __identity WHERE tbl = $0", ti.Name);
                        schema = null;
                    } while (c.AcceptSym(","));
                    return new StmtResult();
                }
                throw Syntax(c.Peek);
            }

            StmtResult Alter(Cursor c)
            {
                if (c.Accept("DATABASE"))
                {
                    // SET SINGLE_USER / MULTI_USER and the like: the stand-in serves one batch at a time anyway.
                    Existing(c.Name());
                    return new StmtResult();
                }
                if (!c.Accept("TABLE")) throw Syntax(c.Peek);
                var ti = Table(c.Name());
                // ADD is the only form handled. ALTER COLUMN, DROP COLUMN and every other form end
                // in syntax error 102, though SQL Server accepts them. An IDENTITY or PRIMARY KEY
                // on an added column is not recorded in __identity.
                if (c.Accept("ADD"))
                {
                    foreach (var item in Items(c.Rest()))
                    {
                        var col = ColumnDef(item);
                        NonQuery(Conn, "ALTER TABLE " + Quote(ti.Name) + " ADD COLUMN " + col.Item1);
                    }
                }
                else throw Syntax(c.Peek);
                schema = null;
                return new StmtResult();
            }

            StmtResult Backup(Cursor c)
            {
                c.Expect("DATABASE");
                string db = Existing(c.Name());
                c.Expect("TO"); c.Expect("DISK"); c.ExpectSym("=");
                string target = Resolve(c.Next().Text, true);
                // The .bak is a copy of the database file (one backup set: NOINIT does not append here).
                Close();
                File.Copy(e.FileOf(db), target, true);
                return new StmtResult();
            }

            StmtResult Restore(Cursor c)
            {
                c.Expect("DATABASE");
                string name = c.Name();
                c.Expect("FROM"); c.Expect("DISK"); c.ExpectSym("=");
                string device = c.Next().Text;
                string bak = Resolve(device, false);
                bool replace = false;
                var moves = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                // Only REPLACE and MOVE are read. Every other WITH option is ignored, including
                // FILE, RECOVERY and STATS, so the single copy in the .bak is always the one
                // restored.
                if (c.Accept("WITH"))
                    foreach (var item in Items(c.Rest()))
                    {
                        if (item[0].Is("REPLACE")) replace = true;
                        if (item[0].Is("MOVE") && item.Count >= 4) moves[item[1].Text] = item[3].Text;
                    }
                if (!File.Exists(bak))
                    throw new SqlFault(3201, 16, "Cannot open backup device '" + device + "'. Operating system error 2(The system cannot find the file specified.).");
                object[] files;
                using (var b = new SqliteConnection("Data Source=" + bak + ";Mode=ReadOnly;Pooling=False"))
                {
                    b.Open();
                    files = Query(b, "SELECT name, data_name, data_file, log_name, log_file FROM __files")[0];
                }
                foreach (var logical in moves.Keys)
                    if (!logical.Equals((string)files[1], StringComparison.OrdinalIgnoreCase) && !logical.Equals((string)files[3], StringComparison.OrdinalIgnoreCase))
                        throw new SqlFault(3234, 16, "Logical file '" + logical + "' is not part of database '" + name + "'. Use RESTORE FILELISTONLY to list the logical file names.");
                string existing = e.DatabaseName(name);
                if (existing != null && !replace && !((string)files[0]).Equals(name, StringComparison.OrdinalIgnoreCase))
                    throw new SqlFault(3154, 16, "The backup set holds a backup of a database other than the existing '" + name + "' database.");
                string dataFile, logFile;
                if (!moves.TryGetValue((string)files[1], out dataFile)) dataFile = (string)files[2];
                if (!moves.TryGetValue((string)files[3], out logFile)) logFile = (string)files[4];
                string path = Resolve(dataFile, true);
                Close();
                string old = existing == null ? null : e.FileOf(existing);
                File.Copy(bak, path, true);
                if (old != null && Path.GetFullPath(old) != Path.GetFullPath(path)) File.Delete(old);
                using (var db = Open(path)) NonQuery(db, "UPDATE __files SET name = $0, data_file = $1, log_file = $2", existing ?? name, dataFile, logFile);
                Register(existing ?? name, path);
                return new StmtResult();
            }

            StmtResult Exec(Cursor c)
            {
                string proc = c.Name();
                var args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (var item in Items(c.Rest()))
                {
                    var v = item[item.Count - 1];
                    object value = v.Kind == TokKind.Param ? Param(v.Text) : v.Text;
                    args[item.Count >= 3 ? item[0].Text : "@" + args.Count] = value;
                }
                switch (proc.ToLowerInvariant())
                {
                    case "sp_databases":
                        {
                            // The list holds only master and the databases this engine registered,
                            // with no tempdb, model or msdb as SQL Server shows. Each size is the
                            // SQLite file's length in KB, which has no log to add.
                            var rs = new Rowset();
                            rs.Columns.Add(new ColumnMeta { Name = "DATABASE_NAME", Type = SqlType.Parse("nvarchar(128)"), Nullable = false });
                            rs.Columns.Add(new ColumnMeta { Name = "DATABASE_SIZE", Type = SqlType.Parse("int") });
                            rs.Columns.Add(new ColumnMeta { Name = "REMARKS", Type = SqlType.Parse("varchar(254)") });
                            var names = new List<object[]> { new object[] { "master", e.masterPath } };
                            using (var m = Open(e.masterPath)) names.AddRange(Query(m, "SELECT name, filename FROM sysdatabases"));
                            foreach (var n in names.OrderBy(x => (string)x[0], StringComparer.OrdinalIgnoreCase))
                                if (File.Exists((string)n[1])) rs.Rows.Add(new object[] { n[0], new FileInfo((string)n[1]).Length / 1024, DBNull.Value });
                            return new StmtResult { Rows = rs, Count = rs.Rows.Count, CurCmd = 0xC1 };
                        }
                    case "sp_delete_database_backuphistory":
                        // The stand-in keeps no backup history in msdb, so there is none to delete.
                        return new StmtResult();
                }
                throw new SqlFault(2812, 16, "Could not find stored procedure '" + proc + "'.");
            }

            object Param(string name)
            {
                object v;
                if (!pars.TryGetValue(name, out v)) throw new SqlFault(137, 15, "Must declare the scalar variable \"" + name + "\".");
                return v;
            }

            // ---- tables ----------------------------------------------------------------------------------

            StmtResult CreateTable(Cursor c)
            {
                string table = c.Name();
                var defs = new List<string>();
                var pk = new List<string>();
                var uniques = new List<string>();
                ColumnMeta identity = null;
                long seed = 1;
                foreach (var item in Items(c.Group()))
                {
                    var ic = new Cursor(item);
                    if (ic.Accept("CONSTRAINT")) ic.Name();
                    if (ic.Accept("PRIMARY")) { ic.Expect("KEY"); pk.AddRange(Items(KeyGroup(ic)).Select(x => x[0].Text)); continue; }
                    if (ic.Accept("UNIQUE")) { uniques.Add(string.Join(", ", Items(KeyGroup(ic)).Select(x => Quote(x[0].Text)))); continue; }
                    // FOREIGN KEY and CHECK constraints are dropped from the table, so SQLite
                    // never enforces them. SQL Server would reject rows that break them.
                    if (ic.Accept("FOREIGN") || ic.Accept("CHECK")) continue;
                    var def = ColumnDef(item);
                    if (def.Item2 != null) { identity = def.Item2; seed = def.Item3; }
                    if (def.Item4) pk.Add(item[0].Text);
                    defs.Add(def.Item1);
                }
                bool identityKey = identity != null && pk.Count == 1 && pk[0].Equals(identity.Name, StringComparison.OrdinalIgnoreCase);
                // An identity column always becomes SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, so
                // its values stay unique even without IDENTITY_INSERT guarding them. A declared
                // key that is not that one column is kept as UNIQUE. SQL Server does not make an
                // identity column unique by itself.
                if (pk.Count > 0 && !identityKey) defs.Add((identity == null ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", pk.Select(Quote)) + ")");
                foreach (var u in uniques) defs.Add("UNIQUE (" + u + ")");
                NonQuery(Conn, "CREATE TABLE " + Quote(table) + " (" + string.Join(", ", defs) + ")");
                if (identity != null)
                {
                    NonQuery(Conn, "CREATE TABLE IF NOT EXISTS __identity (tbl TEXT COLLATE NOCASE, col TEXT, type TEXT, pk INTEGER)");
                    NonQuery(Conn, "INSERT INTO __identity VALUES ($0, $1, $2, $3)", table, identity.Name, identity.Type.Name + TypeArgs(identity.Type), identityKey ? 1 : 0);
                    if (seed != 1) NonQuery(Conn, "INSERT INTO sqlite_sequence (name, seq) VALUES ($0, $1)", table, seed - 1);
                }
                schema = null;
                return new StmtResult();
            }

            static string TypeArgs(SqlType t) { return t.Kind == TypeKind.Decimal ? "(" + t.Precision + "," + t.Scale + ")" : ""; }

            static List<Tok> KeyGroup(Cursor c)
            {
                c.Accept("CLUSTERED"); c.Accept("NONCLUSTERED");
                return c.Group();
            }

            /// <summary>One column of CREATE TABLE / ALTER TABLE ADD: the SQLite definition, the identity column if
            /// it is one (with its seed), and whether it is declared PRIMARY KEY.</summary>
            Tuple<string, ColumnMeta, long, bool> ColumnDef(List<Tok> item)
            {
                var c = new Cursor(item);
                string name = c.Next().Text;
                var tt = c.Next();
                string type = tt.Text.ToLowerInvariant();
                if (c.Peek != null && c.Peek.IsSym(".")) { c.Next(); type = c.Next().Text.ToLowerInvariant(); }
                if (c.Peek != null && c.Peek.IsSym("(")) type += "(" + string.Join(",", Items(c.Group()).Select(x => x[0].Is("max") ? "-1" : x[0].Text)) + ")";
                var st = SqlType.Parse(type);
                var sb = new StringBuilder(Quote(name) + " " + type);
                ColumnMeta identity = null;
                long seed = 1;
                bool key = false;
                while (c.Peek != null)
                {
                    if (c.Accept("IDENTITY"))
                    {
                        identity = new ColumnMeta { Name = name, Type = st };
                        // Only the seed of IDENTITY(seed, increment) is read. The increment is
                        // ignored, so values always rise by 1, as AUTOINCREMENT gives.
                        if (c.Peek != null && c.Peek.IsSym("(")) seed = long.Parse(Items(c.Group())[0][0].Text);
                        sb = new StringBuilder(Quote(name) + " INTEGER PRIMARY KEY AUTOINCREMENT");
                    }
                    else if (c.Accept("NOT")) { c.Expect("NULL"); if (identity == null) sb.Append(" NOT NULL"); }
                    else if (c.Accept("NULL")) { }
                    else if (c.Accept("CONSTRAINT")) c.Name();
                    else if (c.Accept("DEFAULT"))
                    {
                        var expr = c.Peek.IsSym("(") ? c.Group() : new List<Tok> { c.Next() };
                        var typed = new Dictionary<Tok, SqlType>();
                        foreach (var v in expr) if (v.Kind == TokKind.Str || v.Kind == TokKind.Num) typed[v] = st;
                        sb.Append(" DEFAULT (" + Emit(expr, typed, null) + ")");
                    }
                    else if (c.Accept("PRIMARY")) { c.Expect("KEY"); c.Accept("CLUSTERED"); c.Accept("NONCLUSTERED"); key = true; }
                    else if (c.Accept("UNIQUE")) { c.Accept("CLUSTERED"); c.Accept("NONCLUSTERED"); sb.Append(" UNIQUE"); }
                    else if (c.Accept("COLLATE")) c.Next();
                    else c.Next();
                }
                return Tuple.Create(sb.ToString(), identity, seed, key);
            }

            // ---- SELECT / INSERT / UPDATE / DELETE ----------------------------------------------------

            StmtResult Dml(List<Tok> t, string kind)
            {
                t = StripQualifiers(t);
                var typed = new Dictionary<Tok, SqlType>();
                var scope = t.Where(x => x.IsName && Schema.ContainsKey(x.Text)).Select(x => Schema[x.Text]).Distinct().ToList();
                if (kind == "INSERT") t = Insert(t, typed);
                if (kind == "DELETE" && !t[1].Is("FROM")) t.Insert(1, new Tok(TokKind.Word, "FROM"));
                TypeValues(t, typed, scope);
                using (var cmd = Conn.CreateCommand())
                {
                    cmd.CommandText = Emit(t, typed, cmd);
                    ushort curCmd = kind == "SELECT" ? (ushort)0xC1 : kind == "INSERT" ? (ushort)0xC3 : kind == "DELETE" ? (ushort)0xC4 : (ushort)0xC5;
                    if (kind != "SELECT")
                    {
                        long n = cmd.ExecuteNonQuery();
                        return new StmtResult { Count = n, CurCmd = curCmd };
                    }
                    var rs = new Rowset();
                    using (var r = cmd.ExecuteReader())
                    {
                        var info = r.GetSchemaTable();
                        for (int i = 0; i < r.FieldCount; i++)
                        {
                            string bt = info.Rows[i]["BaseTableName"] as string, bc = info.Rows[i]["BaseColumnName"] as string;
                            TableInfo ti;
                            ColumnMeta src = !string.IsNullOrEmpty(bt) && Schema.TryGetValue(bt, out ti) ? ti.Col(bc) : null;
                            rs.Columns.Add(src == null
                                ? new ColumnMeta { Name = r.GetName(i), Type = null }
                                : new ColumnMeta { Name = r.GetName(i), Type = src.Type, Nullable = src.Nullable, Identity = src.Identity, Key = src.Key, BaseTable = src.BaseTable, BaseColumn = src.BaseColumn });
                        }
                        while (r.Read())
                        {
                            var row = new object[r.FieldCount];
                            r.GetValues(row);
                            if (!s.FmtOnly) rs.Rows.Add(row);
                        }
                    }
                    for (int i = 0; i < rs.Columns.Count; i++)
                    {
                        var col = rs.Columns[i];
                        // A result column with no base column takes its type from its first
                        // non-null value. With no rows, or only nulls, it falls back to int. SQL
                        // Server types such a column from its expression, whatever the rows hold.
                        if (col.Type == null) col.Type = Infer(rs.Rows.Select(x => x[i]).FirstOrDefault(x => !(x is DBNull)));
                        foreach (var row in rs.Rows) row[i] = Values.FromStore(row[i], col.Type);
                    }
                    return new StmtResult { Rows = rs, Count = rs.Rows.Count, CurCmd = curCmd, Browse = s.Browse };
                }
            }

            static SqlType Infer(object v)
            {
                if (v is long) return SqlType.Parse((long)v > int.MaxValue || (long)v < int.MinValue ? "bigint" : "int");
                if (v is double) return SqlType.Parse("float");
                if (v is string) return SqlType.Parse(((string)v).Length > 4000 ? "nvarchar(max)" : "nvarchar(4000)");
                return SqlType.Parse("int");
            }

            /// <summary>Drops schema and database qualifiers (dbo.T, db.dbo.T, db..T): one database file holds one schema.</summary>
            static List<Tok> StripQualifiers(List<Tok> t)
            {
                // A database qualifier is dropped as well as the schema, so db.dbo.T reads T from
                // the session's current database. SQL Server would reach into the other database.
                var r = new List<Tok>();
                for (int i = 0; i < t.Count; i++)
                {
                    bool dot1 = i + 1 < t.Count && t[i + 1].IsSym(".");
                    if (t[i].IsName && dot1 && (t[i].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase)
                        || (i + 2 < t.Count && (t[i + 2].IsSym(".") || (t[i + 2].Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 3 < t.Count && t[i + 3].IsSym("."))))))
                    {
                        i++;
                        continue;
                    }
                    if (t[i].IsSym(".") && r.Count > 0 && r[r.Count - 1].IsSym(".")) continue;
                    r.Add(t[i]);
                }
                return r;
            }

            /// <summary>INSERT: names the columns when the statement leaves them out (every column but the identity,
            /// as SQL Server fills them), checks IDENTITY_INSERT, and types each VALUES item by its column.</summary>
            List<Tok> Insert(List<Tok> t, Dictionary<Tok, SqlType> typed)
            {
                var c = new Cursor(t);
                c.Next();
                c.Accept("INTO");
                var ti = Table(c.Name());
                List<ColumnMeta> cols;
                if (c.Peek != null && c.Peek.IsSym("("))
                {
                    cols = new List<ColumnMeta>();
                    foreach (var item in Items(c.Group()))
                    {
                        var col = ti.Col(item[item.Count - 1].Text);
                        if (col == null) throw new SqlFault(207, 16, "Invalid column name '" + item[item.Count - 1].Text + "'.");
                        if (col.Identity && !ti.Name.Equals(s.IdentityInsert, StringComparison.OrdinalIgnoreCase))
                            throw new SqlFault(544, 16, "Cannot insert explicit value for identity column in table '" + ti.Name + "' when IDENTITY_INSERT is set to OFF.");
                        cols.Add(col);
                    }
                }
                else cols = ti.Columns.Where(x => !x.Identity).ToList();
                var rest = c.Rest();
                var head = new List<Tok> { new Tok(TokKind.Word, "INSERT"), new Tok(TokKind.Word, "INTO"), new Tok(TokKind.Ident, ti.Name), new Tok(TokKind.Sym, "(") };
                for (int i = 0; i < cols.Count; i++)
                {
                    if (i > 0) head.Add(new Tok(TokKind.Sym, ","));
                    head.Add(new Tok(TokKind.Ident, cols[i].Name));
                }
                head.Add(new Tok(TokKind.Sym, ")"));
                if (rest.Count > 0 && rest[0].Is("VALUES"))
                {
                    var rc = new Cursor(rest);
                    rc.Next();
                    do
                    {
                        var items = Items(rc.Group());
                        if (items.Count != cols.Count)
                            throw new SqlFault(213, 16, "Column name or number of supplied values does not match table definition.");
                        for (int i = 0; i < items.Count; i++)
                        {
                            var v = items[i][items[i].Count - 1];
                            if (v.IsValue && (items[i].Count == 1 || (items[i].Count == 2 && items[i][0].IsSym("-")))) typed[v] = cols[i].Type;
                        }
                    } while (rc.AcceptSym(","));
                }
                head.AddRange(rest);
                return head;
            }

            /// <summary>Types each literal and parameter that meets a column (col = v, v = col, col IN (v, ...),
            /// SET col = v), so that it is converted as SQL Server converts it.</summary>
            void TypeValues(List<Tok> t, Dictionary<Tok, SqlType> typed, List<TableInfo> scope)
            {
                string[] ops = { "=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>" };
                for (int i = 1; i < t.Count - 1; i++)
                {
                    var op = t[i];
                    if (op.Kind == TokKind.Sym && ops.Contains(op.Text))
                    {
                        var left = ColumnBefore(t, i, scope);
                        int vi = t[i + 1].IsSym("-") ? i + 2 : i + 1;
                        if (left != null && vi < t.Count && t[vi].IsValue && !typed.ContainsKey(t[vi])) typed[t[vi]] = left;
                        var right = ColumnAfter(t, i, scope);
                        if (right != null && t[i - 1].IsValue && !typed.ContainsKey(t[i - 1])) typed[t[i - 1]] = right;
                    }
                    else if (op.Is("IN") && t[i + 1].IsSym("("))
                    {
                        var left = ColumnBefore(t, t[i - 1].Is("NOT") ? i - 1 : i, scope);
                        if (left == null) continue;
                        int depth = 0;
                        for (int j = i + 1; j < t.Count; j++)
                        {
                            if (t[j].IsSym("(")) depth++;
                            if (t[j].IsSym(")") && --depth <= 0) break;
                            if (t[j].IsValue) typed[t[j]] = left;
                        }
                    }
                }
            }

            SqlType ColumnBefore(List<Tok> t, int i, List<TableInfo> scope)
            {
                if (i < 1 || !t[i - 1].IsName || t[i - 1].Is("NULL")) return null;
                string qual = i >= 3 && t[i - 2].IsSym(".") ? t[i - 3].Text : null;
                return ColumnType(qual, t[i - 1].Text, scope);
            }

            SqlType ColumnAfter(List<Tok> t, int i, List<TableInfo> scope)
            {
                if (i + 1 >= t.Count || !t[i + 1].IsName) return null;
                if (i + 3 < t.Count && t[i + 2].IsSym(".")) return ColumnType(t[i + 1].Text, t[i + 3].Text, scope);
                if (i + 2 < t.Count && t[i + 2].IsSym("(")) return null;
                return ColumnType(null, t[i + 1].Text, scope);
            }

            SqlType ColumnType(string qual, string name, List<TableInfo> scope)
            {
                TableInfo ti;
                if (qual != null && Schema.TryGetValue(qual, out ti) && ti.Col(name) != null) return ti.Col(name).Type;
                foreach (var x in scope.Concat(Schema.Values)) if (x.Col(name) != null) return x.Col(name).Type;
                return null;
            }

            /// <summary>Writes tokens as SQLite text: [names] quoted, typed values converted, parameters bound.</summary>
            string Emit(List<Tok> t, Dictionary<Tok, SqlType> typed, SqliteCommand cmd)
            {
                var sb = new StringBuilder();
                for (int i = 0; i < t.Count; i++)
                {
                    var x = t[i];
                    SqlType type;
                    typed.TryGetValue(x, out type);
                    if (sb.Length > 0 && !x.IsSym(".") && !(i > 0 && t[i - 1].IsSym("."))) sb.Append(' ');
                    switch (x.Kind)
                    {
                        case TokKind.Ident: sb.Append(Quote(x.Text)); break;
                        case TokKind.Str: sb.Append(Values.Literal(type != null ? Values.ToStore(x.Text, type) : x.Text)); break;
                        case TokKind.Num:
                            sb.Append(type != null ? Values.Literal(Values.ToStore(decimal.Parse(x.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture), type)) : x.Text);
                            break;
                        case TokKind.Param:
                            {
                                object v = Param(x.Text);
                                string n = "@__p" + paramNo++;
                                cmd.Parameters.AddWithValue(n, type != null ? Values.ToStore(v, type) : Values.Canonical(v));
                                sb.Append(n);
                                break;
                            }
                        default: sb.Append(x.Text); break;
                    }
                }
                return sb.ToString();
            }

            /// <summary>Splits tokens at top-level commas.</summary>
            static List<List<Tok>> Items(List<Tok> t)
            {
                var items = new List<List<Tok>>();
                var cur = new List<Tok>();
                int depth = 0;
                foreach (var x in t)
                {
                    if (x.IsSym("(")) depth++;
                    if (x.IsSym(")")) depth--;
                    if (x.IsSym(",") && depth == 0) { if (cur.Count > 0) items.Add(cur); cur = new List<Tok>(); continue; }
                    cur.Add(x);
                }
                if (cur.Count > 0) items.Add(cur);
                return items;
            }
        }
    }

    /// <summary>Reads a statement's tokens in order.</summary>
    class Cursor
    {
        readonly List<Tok> t;
        int i;

        public Cursor(List<Tok> t) { this.t = t; }

        public Tok Peek { get { return i < t.Count ? t[i] : null; } }

        public Tok Next()
        {
            if (i >= t.Count) throw new SqlFault(102, 15, "Incorrect syntax near '" + (t.Count > 0 ? t[t.Count - 1].Text : "") + "'.");
            return t[i++];
        }

        public bool Accept(string word) { if (Peek != null && Peek.Is(word)) { i++; return true; } return false; }

        public bool AcceptSym(string sym) { if (Peek != null && Peek.IsSym(sym)) { i++; return true; } return false; }

        public void Expect(string word) { if (!Accept(word)) throw new SqlFault(156, 15, "Incorrect syntax near the keyword '" + (Peek == null ? "" : Peek.Text) + "'."); }

        public void ExpectSym(string sym) { if (!AcceptSym(sym)) throw new SqlFault(102, 15, "Incorrect syntax near '" + (Peek == null ? "" : Peek.Text) + "'."); }

        /// <summary>A possibly qualified name (server.db.schema.object): its last part.</summary>
        public string Name()
        {
            string name = Next().Text;
            while (Peek != null && Peek.IsSym("."))
            {
                i++;
                if (Peek != null && Peek.IsSym(".")) continue;
                name = Next().Text;
            }
            return name;
        }

        /// <summary>A parenthesized group: the tokens inside the parentheses.</summary>
        public List<Tok> Group()
        {
            ExpectSym("(");
            var g = new List<Tok>();
            int depth = 1;
            while (true)
            {
                var x = Next();
                if (x.IsSym("(")) depth++;
                if (x.IsSym(")") && --depth == 0) return g;
                g.Add(x);
            }
        }

        public List<Tok> Rest() { var r = t.GetRange(i, t.Count - i); i = t.Count; return r; }
    }
}
