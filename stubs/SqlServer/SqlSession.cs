// Stand-in for Microsoft SQL Server: runs the T-SQL that the code sends on SQLite, one file per database, after a thin rewrite.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public static class Sqlite
    {
        public static string Date(DateTime d) { return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture); }

        public static bool TryDate(object v, out DateTime d)
        {
            if (v is DateTime dt) { d = dt; return true; }
            return DateTime.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, out d);
        }
    }

    /// <summary>The SQLite files, one per database, made from &lt;name&gt;.sql in the schema folder on first use.</summary>
    public class Databases
    {
        readonly string dataDir, schemaDir;
        readonly Dictionary<string, SqliteConnection> open = new Dictionary<string, SqliteConnection>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<SqliteConnection, HashSet<string>> attached = new Dictionary<SqliteConnection, HashSet<string>>();
        public readonly object Lock = new object();

        public Databases(string dataDir, string schemaDir)
        {
            this.dataDir = dataDir;
            this.schemaDir = schemaDir;
            SqliteFunction.RegisterFunction(typeof(SqlServerCollation));
            Directory.CreateDirectory(dataDir);
        }

        public string FilePath(string name) { return Path.Combine(dataDir, name + ".db"); }
        public string BackupDir { get { return Path.Combine(dataDir, "backup") + Path.DirectorySeparatorChar; } }

        /// <summary>Closes a database's file, so that it can be replaced or removed.</summary>
        public void Close(string name)
        {
            SqliteConnection conn;
            if (!open.TryGetValue(name, out conn)) return;
            open.Remove(name);
            attached.Remove(conn);
            conn.Dispose();
            SqliteConnection.ClearAllPools();
        }
        string SchemaPath(string name) { return Path.Combine(schemaDir, name + ".sql"); }

        public IEnumerable<string> Names()
        {
            return new[] { "master", "tempdb" }.Concat(Directory.GetFiles(dataDir, "*.db").Concat(Directory.GetFiles(schemaDir, "*.sql")).Select(Path.GetFileNameWithoutExtension))
                .Distinct(StringComparer.OrdinalIgnoreCase);
        }

        public bool Exists(string name)
        {
            return open.ContainsKey(name) || File.Exists(FilePath(name)) || File.Exists(SchemaPath(name))
                || name.Equals("master", StringComparison.OrdinalIgnoreCase) || name.Equals("tempdb", StringComparison.OrdinalIgnoreCase);
        }

        public SqliteConnection Get(string name, bool create = false)
        {
            SqliteConnection conn;
            if (open.TryGetValue(name, out conn)) return conn;
            if (!create && !Exists(name)) return null;
            bool created = !File.Exists(FilePath(name));
            conn = new SqliteConnection("Data Source=" + FilePath(name) + ";Version=3;");
            conn.Open();
            if (created && File.Exists(SchemaPath(name)))
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = DefaultCollation(File.ReadAllText(SchemaPath(name)));
                    cmd.ExecuteNonQuery();
                }
            open[name] = conn;
            attached[conn] = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            return conn;
        }

        /// <summary>Text columns compare without regard to case or trailing blanks, as under SQL Server's default collation.</summary>
        public static string DefaultCollation(string ddl)
        {
            return Regex.Replace(ddl, @"\b((?:n?var)?n?char\s*\(\s*(?:\d+|max)\s*\)|n?text)(?=[\s,)])(?!\s+COLLATE)", "$1 COLLATE SQLSERVER", RegexOptions.IgnoreCase);
        }

        [SqliteFunction(Name = "SQLSERVER", FuncType = FunctionType.Collation)]
        class SqlServerCollation : SqliteFunction
        {
            public override int Compare(string x, string y)
            {
                return string.Compare(x.TrimEnd(' '), y.TrimEnd(' '), StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>Makes another database reachable as "name".table from conn.</summary>
        public void Attach(SqliteConnection conn, string name)
        {
            if (attached[conn].Contains(name) || Get(name) == null) return;
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = "ATTACH DATABASE @file AS \"" + name + "\"";
                cmd.Parameters.Add(new SqliteParameter("@file", FilePath(name)));
                cmd.ExecuteNonQuery();
            }
            attached[conn].Add(name);
        }
    }

    /// <summary>One client's state: its database, app role, last identity.</summary>
    public class SqlSession
    {
        readonly Databases dbs;
        public string Database;
        public string AppRole;
        public string Login;
        string loginDb;
        long? lastIdentity;

        public SqlSession(Databases dbs) { this.dbs = dbs; }

        public string Use(string db)
        {
            db = db.Trim().Trim('[', ']', '"');
            lock (dbs.Lock)
                if (dbs.Get(db) == null) return "Cannot open database \"" + db + "\" requested by the login. The login failed.";
            Database = db;
            if (loginDb == null) loginDb = db;
            return null;
        }

        public void Reset() { Database = loginDb; AppRole = null; }

        // ---- procedures ----

        public List<StatementResult> ExecuteProcedure(string name, List<string> names, List<object> values)
        {
            lock (dbs.Lock) return Procedure(name, names, values);
        }

        List<StatementResult> Procedure(string name, List<string> names, List<object> values)
        {
            var results = new List<StatementResult>();
            string proc = name.Split('.').Last().Trim('[', ']');
            switch (proc.ToLowerInvariant())
            {
                case "sp_executesql":
                    {
                        var prms = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        for (int i = 2; i < values.Count; i++)
                            if (names[i].Length > 1) prms[names[i].StartsWith("@") ? names[i] : "@" + names[i]] = values[i];
                        return Batch(Convert.ToString(values[0]), prms);
                    }
                case "sp_setapprole":
                    AppRole = values.Count > 0 ? Convert.ToString(values[0]) : "";
                    return results;
                case "sp_reset_connection":
                    Reset();
                    return results;
            }
            // A stored procedure of the schema: a row of StoredProcedures (Name, Body) whose body takes @parameters.
            var conn = dbs.Get(Database);
            string body = null;
            try
            {
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = "SELECT Body FROM StoredProcedures WHERE Name = @name COLLATE NOCASE";
                    cmd.Parameters.Add(new SqliteParameter("@name", proc));
                    body = cmd.ExecuteScalar() as string;
                }
            }
            catch (SqliteException) { }
            if (body == null)
            {
                results.Add(new StatementResult { Error = "Could not find stored procedure '" + proc + "'." });
                return results;
            }
            var args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (Match p in Regex.Matches(body, @"@\w+")) args[p.Value] = DBNull.Value;
            for (int i = 0; i < values.Count; i++)
                if (names[i].Length > 0) args[names[i].StartsWith("@") ? names[i] : "@" + names[i]] = values[i];
            return Batch(body, args);
        }

        // ---- batches ----

        public List<StatementResult> ExecuteBatch(string sql, Dictionary<string, object> prms)
        {
            lock (dbs.Lock) return Batch(sql, prms ?? new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase));
        }

        List<StatementResult> Batch(string sql, Dictionary<string, object> prms)
        {
            var results = new List<StatementResult>();
            // like SQL Server, a "?" outside literals and comments is a syntax error: parameters go by name
            if (HasQuestionMark(sql))
            {
                results.Add(new StatementResult { Error = "Incorrect syntax near '?'." });
                return results;
            }
            if (Regex.IsMatch(sql, @"^\s*DECLARE\b[\s\S]*\bWHILE\b", RegexOptions.IgnoreCase))
            {
                AddColumnsScript(sql, results);
                return results;
            }
            foreach (string stmt in Split(sql))
            {
                try { Statement(stmt, prms, results); }
                catch (Exception ex) when (ex is SqliteException || ex is FormatException || ex is InvalidCastException)
                {
                    results.Add(new StatementResult { Error = ex.Message.Replace("\r", " ").Replace("\n", " ") });
                    break;
                }
            }
            return results;
        }

        void Statement(string stmt, Dictionary<string, object> prms, List<StatementResult> results)
        {
            // comment lines before a statement are dropped
            string s = Regex.Replace(stmt, @"^\s*(--[^\n]*(\n|$)\s*)*", "").Trim();
            var first = Regex.Match(s, @"^[\w@]+").Value.ToUpperInvariant();
            switch (first)
            {
                case "": case "SET": case "DECLARE": case "PRINT": case "BEGIN": case "COMMIT": case "ROLLBACK": return;
                case "USE":
                    {
                        string err = Use(s.Substring(3));
                        results.Add(new StatementResult { Error = err });
                        return;
                    }
                case "IF":
                    {
                        int body = BodyStart(s);
                        if (body < 0) throw new FormatException("IF form not supported by the stand-in: " + s);
                        var probe = new List<StatementResult>();
                        Run("SELECT CASE WHEN " + s.Substring(2, body - 2) + " THEN 1 ELSE 0 END", prms, probe);
                        if (Convert.ToInt64(probe[0].Rows[0][0]) != 0) Statement(s.Substring(body), prms, results);
                        return;
                    }
            }
            if (BackupOrRestore(s, prms, results)) return;
            var createDb = Regex.Match(s, @"^CREATE\s+DATABASE\s+\[?(\w+)\]?", RegexOptions.IgnoreCase);
            if (createDb.Success)
            {
                dbs.Get(createDb.Groups[1].Value, true);
                return;
            }
            if (first == "EXEC" || first == "EXECUTE" || first.StartsWith("SP_"))
            {
                var m = Regex.Match(s, @"^(?:EXEC(?:UTE)?\s+)?([\w.\[\]]+)\s*(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                var names = new List<string>();
                var values = new List<object>();
                foreach (Match a in Regex.Matches(m.Groups[2].Value, @"\s*(?:(@\w+)\s*=\s*)?(N?'(?:[^']|'')*'|[^,]+)\s*(?:,|$)"))
                {
                    names.Add(a.Groups[1].Value);
                    string v = a.Groups[2].Value.Trim();
                    if (v.StartsWith("'") || v.StartsWith("N'")) values.Add(v.Substring(v.IndexOf('\'') + 1, v.Length - v.IndexOf('\'') - 2).Replace("''", "'"));
                    else if (v.StartsWith("@") && prms.ContainsKey(v)) values.Add(prms[v]);
                    else if (v.Equals("NULL", StringComparison.OrdinalIgnoreCase)) values.Add(DBNull.Value);
                    else values.Add(double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out double d) ? (object)d : v);
                }
                results.AddRange(Procedure(m.Groups[1].Value, names, values));
                return;
            }
            Run(first == "CREATE" || first == "ALTER" ? Databases.DefaultCollation(s) : s, prms, results);
            if (first == "INSERT")
            {
                using (var cmd = dbs.Get(Database).CreateCommand())
                {
                    cmd.CommandText = "SELECT last_insert_rowid()";
                    lastIdentity = Convert.ToInt64(cmd.ExecuteScalar());
                }
            }
        }

        /// <summary>
        /// BACKUP DATABASE copies the database's file to the disk file, RESTORE VERIFYONLY checks that
        /// a backup file is a sound database, RESTORE DATABASE ... WITH REPLACE puts it back, and
        /// DROP DATABASE removes the file (ALTER DATABASE options are taken as they come).
        /// </summary>
        bool BackupOrRestore(string s, Dictionary<string, object> prms, List<StatementResult> results)
        {
            // a database name or disk file may be written out or be a parameter
            s = Regex.Replace(s, @"@\w+", p => prms.ContainsKey(p.Value) ? "N'" + Convert.ToString(prms[p.Value]).Replace("'", "''") + "'" : p.Value);
            s = Regex.Replace(s, @"^(\w+\s+DATABASE\s+)N'(\w+)'", "$1[$2]", RegexOptions.IgnoreCase);
            var m = Regex.Match(s, @"^BACKUP\s+DATABASE\s+\[?(\w+)\]?\s+TO\s+DISK\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase);
            if (m.Success)
            {
                string file = m.Groups[2].Value.Replace("''", "'");
                var conn = dbs.Get(m.Groups[1].Value);
                if (conn == null) { results.Add(new StatementResult { Error = "Database '" + m.Groups[1].Value + "' does not exist." }); return true; }
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)));
                if (File.Exists(file)) File.Delete(file);
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = "VACUUM INTO @file";
                    cmd.Parameters.Add(new SqliteParameter("@file", file));
                    cmd.ExecuteNonQuery();
                }
                return true;
            }
            m = Regex.Match(s, @"^RESTORE\s+(VERIFYONLY|DATABASE\s+\[?(\w+)\]?)\s+FROM\s+DISK\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase);
            if (m.Success)
            {
                string file = m.Groups[3].Value.Replace("''", "'");
                string check = null;
                try
                {
                    using (var backup = new SqliteConnection("Data Source=" + file + ";Version=3;FailIfMissing=True;Read Only=True;"))
                    {
                        backup.Open();
                        using (var cmd = backup.CreateCommand())
                        {
                            cmd.CommandText = "PRAGMA integrity_check";
                            check = Convert.ToString(cmd.ExecuteScalar());
                        }
                    }
                }
                catch (SqliteException ex) { check = ex.Message; }
                if (check != "ok")
                {
                    results.Add(new StatementResult { Error = "The media family on device '" + file + "' is incorrectly formed: " + check });
                    return true;
                }
                if (m.Groups[2].Success)
                {
                    dbs.Close(m.Groups[2].Value);
                    File.Copy(file, dbs.FilePath(m.Groups[2].Value), true);
                }
                return true;
            }
            m = Regex.Match(s, @"^DROP\s+DATABASE\s+\[?(\w+)\]?", RegexOptions.IgnoreCase);
            if (m.Success)
            {
                dbs.Close(m.Groups[1].Value);
                File.Delete(dbs.FilePath(m.Groups[1].Value));
                return true;
            }
            return Regex.IsMatch(s, @"^ALTER\s+DATABASE\b", RegexOptions.IgnoreCase);
        }

        /// <summary>Where the statement that an IF governs begins: the first statement keyword outside parentheses.</summary>
        static int BodyStart(string s)
        {
            int depth = 0;
            for (int i = 2; i < s.Length; i++)
            {
                if (s[i] == '\'') { i = s.IndexOf('\'', i + 1); if (i < 0) return -1; continue; }
                if (s[i] == '(') depth++;
                if (s[i] == ')') depth--;
                if (depth == 0 && char.IsLetter(s[i]) && !char.IsLetterOrDigit(s[i - 1]))
                {
                    string word = Regex.Match(s.Substring(i), @"^\w+").Value;
                    if (StatementWords.Contains(word)) return i;
                    i += word.Length - 1;
                }
            }
            return -1;
        }

        void Run(string tsql, Dictionary<string, object> prms, List<StatementResult> results)
        {
            var conn = dbs.Get(Database);
            string sql = Rewrite(tsql, conn, prms);
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = sql;
                foreach (var kv in prms)
                    if (Regex.IsMatch(sql, Regex.Escape(kv.Key) + @"(?!\w)"))
                        cmd.Parameters.Add(new SqliteParameter(kv.Key, kv.Value ?? DBNull.Value));
                using (var r = cmd.ExecuteReader())
                {
                    do
                    {
                        if (r.FieldCount == 0) continue;
                        var res = new StatementResult { Names = new string[r.FieldCount], DeclaredTypes = new string[r.FieldCount], Rows = new List<object[]>() };
                        for (int i = 0; i < r.FieldCount; i++)
                        {
                            // like SQL Server, an expression without an alias has no column name
                            res.Names[i] = Regex.IsMatch(r.GetName(i), @"^\w+$") ? r.GetName(i) : "";
                            res.DeclaredTypes[i] = r.GetDataTypeName(i);
                        }
                        while (r.Read())
                        {
                            var row = new object[r.FieldCount];
                            for (int i = 0; i < row.Length; i++)
                            {
                                try { row[i] = r.GetValue(i); }
                                catch (FormatException) { row[i] = r.GetString(i); }
                            }
                            res.Rows.Add(row);
                        }
                        results.Add(res);
                        return;
                    } while (r.NextResult());
                    results.Add(new StatementResult { RowCount = r.RecordsAffected });
                }
            }
        }

        static bool HasQuestionMark(string sql)
        {
            return Regex.Replace(sql, @"'(?:[^']|'')*'|--[^\n]*|/\*[\s\S]*?\*/", "").Contains("?");
        }

        // ---- splitting and rewriting ----

        static readonly HashSet<string> StatementWords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            { "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "USE", "DECLARE", "EXEC", "EXECUTE", "IF", "CREATE", "ALTER", "DROP", "GO", "PRINT", "BACKUP", "RESTORE" };

        /// <summary>Splits a batch into statements at ';', GO and at a statement keyword that begins a new statement.</summary>
        public static List<string> Split(string sql)
        {
            var list = new List<string>();
            int start = 0, depth = 0;
            string first = null, prev = null;
            bool values = false;
            for (int i = 0; i < sql.Length;)
            {
                char c = sql[i];
                if (c == '\'' || c == '"' || c == '[')
                {
                    char close = c == '[' ? ']' : c;
                    int j = sql.IndexOf(close, i + 1);
                    while (j >= 0 && c != '[' && j + 1 < sql.Length && sql[j + 1] == close) j = sql.IndexOf(close, j + 2);
                    i = j < 0 ? sql.Length : j + 1;
                    continue;
                }
                if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') { int j = sql.IndexOf('\n', i); i = j < 0 ? sql.Length : j; continue; }
                if (c == '(') depth++;
                if (c == ')') depth--;
                if (c == ';' && depth == 0)
                {
                    list.Add(sql.Substring(start, i - start));
                    start = ++i; first = null; values = false;
                    continue;
                }
                if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    int ws = i;
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || "_@#$".IndexOf(sql[i]) >= 0)) i++;
                    string u = sql.Substring(ws, i - ws).ToUpperInvariant();
                    if (depth != 0 || ws > 0 && sql[ws - 1] == '.') { prev = u; continue; }
                    if (first == null) first = u;
                    else if (first == "IF" && StatementWords.Contains(u) && u != "SELECT" && prev != "EXISTS") first = u;
                    else if (u == "GO" || StatementWords.Contains(u) && NewStatement(u, first, prev, values))
                    {
                        list.Add(sql.Substring(start, ws - start));
                        start = ws; first = u; values = false;
                    }
                    if (u == "GO") { start = i; first = null; }
                    if (u == "VALUES") values = true;
                    prev = u;
                    continue;
                }
                i++;
            }
            list.Add(sql.Substring(start));
            return list.Where(s => s.Trim().Length > 0).ToList();
        }

        static bool NewStatement(string u, string first, string prev, bool values)
        {
            if (first == "CREATE" || first == "ALTER" || first == "DROP") return u != "SELECT" && u != "SET";
            if (u == "SET") return first != "UPDATE";
            if (u == "SELECT") return !(first == "INSERT" && !values) && prev != "UNION" && prev != "ALL" && prev != "EXCEPT" && prev != "INTERSECT";
            return true;
        }

        /// <summary>The thin T-SQL to SQLite rewrite, outside string literals.</summary>
        string Rewrite(string sql, SqliteConnection conn, Dictionary<string, object> prms)
        {
            var sb = new StringBuilder();
            string limit = null;
            sql = Regex.Replace(sql, @"\bIDENT_CURRENT\s*\(\s*'\[?(\w+)\]?'\s*\)", "(SELECT max(rowid) FROM \"$1\")", RegexOptions.IgnoreCase);
            // The server's own properties: its backup folder and the version its login answer gives.
            sql = Regex.Replace(sql, @"\bSERVERPROPERTY\s*\(\s*N?'InstanceDefaultBackupPath'\s*\)", "'" + dbs.BackupDir.Replace("'", "''") + "'", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bSERVERPROPERTY\s*\(\s*N?'ProductVersion'\s*\)", "'11.0.3000.0'", RegexOptions.IgnoreCase);
            // Every login is taken as it comes, with all rights: it is a member of every server role.
            sql = Regex.Replace(sql, @"\bIS_SRVROLEMEMBER\s*\([^)]*\)", "1", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bSUSER_SNAME\s*\(\s*\)", "'" + (Login ?? "dbo").Replace("'", "''") + "'", RegexOptions.IgnoreCase);
            // SESSION_USER is the app role once sp_setapprole has run, else dbo.
            sql = Regex.Replace(sql, @"\bSESSION_USER\b", "'" + (AppRole ?? "dbo").Replace("'", "''") + "'", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bOBJECT_ID\s*\(\s*N?'(?:\[?dbo\]?\.)?\[?(\w+)\]?'\s*\)", "(SELECT 1 FROM sqlite_master WHERE name = '$1' COLLATE NOCASE)", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bmaster\.sys\.master_files\b", "(SELECT 'master' AS name, '" + dbs.FilePath("master").Replace("'", "''") + "' AS physical_name)", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bsys\.databases\b", "(SELECT '" + string.Join("' AS name UNION ALL SELECT '", dbs.Names().Select(n => n.Replace("'", "''"))) + "' AS name)", RegexOptions.IgnoreCase);
            // a date written as text in the server's default (us_english) form is stored and compared as a date
            sql = Regex.Replace(sql, @"'(\d{1,2}/\d{1,2}/\d{4}(?: \d{1,2}:\d{2}(?::\d{2})?(?: [AP]M)?)?)'", m =>
            {
                DateTime d;
                return DateTime.TryParse(m.Groups[1].Value, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, out d) ? "'" + Sqlite.Date(d) + "'" : m.Value;
            });
            foreach (Match part in Regex.Matches(sql, @"'(?:[^']|'')*'|[^']+"))
            {
                string p = part.Value;
                if (p.StartsWith("'")) { sb.Append(p); continue; }
                p = Regex.Replace(p, @"(?<![\w\]])N$", "");
                p = Regex.Replace(p, @"(\[[^\]]+\]|\b\w+)\.(?:\[dbo\]|dbo)?\.(?=[\[\w])", m =>
                {
                    string db = m.Groups[1].Value.Trim('[', ']');
                    if (db.Equals(Database, StringComparison.OrdinalIgnoreCase)) return "";
                    dbs.Attach(conn, db);
                    return "\"" + db + "\".";
                }, RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"(""\w+""\.)?\bsysobjects\b", m => "(SELECT name, 'u' AS xtype FROM " + m.Groups[1].Value + "sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"(?<![\w.\]])(?:\[dbo\]|dbo)\.", "", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"\bLEN\s*\(", "LENGTH(", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"\bSUBSTRING\s*\(", "SUBSTR(", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"(?:\bWITH\s*)?\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", lastIdentity.HasValue ? lastIdentity.Value.ToString(CultureInfo.InvariantCulture) : "NULL", RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"\b(SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?", m => { limit = m.Groups[2].Value; return m.Groups[1].Value; }, RegexOptions.IgnoreCase);
                p = Regex.Replace(p, @"(?<!@)@\w+", m => prms.Keys.FirstOrDefault(k => k.Equals(m.Value, StringComparison.OrdinalIgnoreCase)) ?? m.Value);
                sb.Append(p);
            }
            if (limit != null) sb.Append(" LIMIT " + limit);
            return sb.ToString();
        }

        /// <summary>
        /// The batch form that adds missing columns: DECLARE ... WHILE with one CASE listing the column names and one
        /// listing the ALTER TABLE statements. Each pass gives a one-row result, "X already exists" or "X successfully added".
        /// </summary>
        void AddColumnsScript(string sql, List<StatementResult> results)
        {
            var cases = Regex.Matches(sql, @"CASE\s+@\w+((?:\s*WHEN\s+\d+\s+THEN\s+'(?:[^']|'')*')+)\s*END", RegexOptions.IgnoreCase);
            if (cases.Count < 2) { results.Add(new StatementResult { Error = "T-SQL script form not supported by the stand-in" }); return; }
            var fields = Regex.Matches(cases[0].Groups[1].Value, @"'((?:[^']|'')*)'");
            var alters = Regex.Matches(cases[1].Groups[1].Value, @"'((?:[^']|'')*)'");
            var conn = dbs.Get(Database);
            for (int i = 0; i < fields.Count && i < alters.Count; i++)
            {
                string field = fields[i].Groups[1].Value, alter = alters[i].Groups[1].Value.Replace("''", "'");
                string table = Regex.Match(alter, @"ALTER\s+TABLE\s+([\w\[\]]+)", RegexOptions.IgnoreCase).Groups[1].Value.Trim('[', ']');
                bool exists;
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = "SELECT count(*) FROM pragma_table_info(@t) WHERE name = @f COLLATE NOCASE";
                    cmd.Parameters.Add(new SqliteParameter("@t", table));
                    cmd.Parameters.Add(new SqliteParameter("@f", field));
                    exists = Convert.ToInt64(cmd.ExecuteScalar()) > 0;
                }
                if (!exists) Run(Regex.Replace(alter, @"\bADD\s+(?!COLUMN)", "ADD COLUMN ", RegexOptions.IgnoreCase), new Dictionary<string, object>(), new List<StatementResult>());
                results.Add(new StatementResult { Names = new[] { "" }, DeclaredTypes = new[] { "nvarchar" }, Rows = new List<object[]> { new object[] { field + (exists ? " already exists" : " successfully added") } } });
            }
        }
    }
}
