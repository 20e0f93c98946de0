namespace Evsator.PivCheck.Blacklists.Plugins {
    using System;
    using System.IO;
    using System.Data;
    using System.Data.Common;
    using System.Data.SQLite;
    using log4net;

    /// <summary>
    /// Model the CCL as a database
    /// </summary>
    class DbStorage {
        static readonly ILog log = LogManager.GetLogger(typeof(DbStorage));

        /// <summary>
        /// Model the CCL as a database
        /// </summary>
        public void BuildDbFromFile(string cclFile, TWICCCLPlugin.CacheStatusDelegate status) {
            // get the count of records first
            var fi = new FileInfo(cclFile);
            // This is an estimate that assumes 62 bytes per line, for example 60 characters plus
            // CR LF. A 6200-byte file gives 100. It is only a progress total and is also what gets
            // stored as RecordsProcessed.
            long recordsProcessing = fi.Length / 62;
            log.DebugFormat("lineCount: {0}", recordsProcessing);

            // delete, then build the database
            if (File.Exists(TWICCCLPlugin.DbFile))                
                File.Delete(TWICCCLPlugin.DbFile);

            // insert everything
            using (var conn = GetDbConnection()) {
                conn.Open();

                // One transaction around every insert keeps a large list from paying a disk sync
                // per row.
                using (var trans = conn.BeginTransaction()) {
                    using (var cmd = conn.CreateCommand()) {
                        cmd.Transaction = trans;
                        cmd.CommandText = " INSERT INTO " +
                                          "     CclEntries " +
                                          " VALUES (@FASCN); ";

                        // Lines count as read even when they are blank or shorter than 60
                        // characters, so progress can run ahead of the rows actually inserted.
                        using (var sr = new StreamReader(fi.OpenRead())) {
                            long records = 0;
                            while (sr.EndOfStream == false) {
                                var line = sr.ReadLine();

                                records++;
                                // add the input
                                if (!string.IsNullOrEmpty(line) && line.Length >= 60) {
                                    // The same command is reused for every row, so the parameter
                                    // is rebuilt each time.
                                    cmd.Parameters.Clear();
                                    // Only the first 50 characters are stored, and they must match
                                    // exactly what callers pass to FindFascn.
                                    AddParameter(cmd, "@FASCN", line.Substring(0, 50));

                                    try {
                                        // A duplicate card number breaks the primary key. The
                                        // matching exception is swallowed, so the first copy is
                                        // kept and later copies are dropped. Any other SQLite
                                        // error aborts the whole build, and because the
                                        // transaction is never committed, no rows are added.
                                        cmd.ExecuteNonQuery();

                                        // Status is reported every 100 lines read, not every 100
                                        // rows inserted. The count can reach or pass the estimated
                                        // total.
                                        if (status != null && records % 100 == 0)
                                            status("Building CCL database...", records, recordsProcessing);

                                    } catch (SQLiteException e) {
                                        // just ignore unique fields; no way to update?
                                        if (e.Message.ToLower().IndexOf("unique", StringComparison.Ordinal) < 0)
                                            throw; // throw it again
                                    }
                                }
                            }
                        }
                        trans.Commit();
                    }
                }
            }
            // update the database, inform the caller
            UpdateCclInfo(recordsProcessing);
        }

        /// <summary>
        /// Whether the SQLite database contains an entry that matches the input data
        /// </summary>
        public bool FindFascn(string fascn) {
            using (var conn = GetDbConnection()) {
                conn.Open();

                using (var trans = conn.BeginTransaction()) {
                    using (var cmd = conn.CreateCommand()) {
                        cmd.Transaction = trans;
                        cmd.CommandText = " SELECT " +
                                          "     FASCN " +
                                          " FROM " +
                                          "     CclEntries " +
                                          " WHERE " +
                                          "     FASCN = @FASCN ";
                        AddParameter(cmd, "@FASCN", fascn);

                        using (var dr = cmd.ExecuteReader()) {
                            // The primary key allows at most one match, so any row read means the
                            // card is listed.
                            return dr.Read(); // if any rows exist then return true, else false
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Datetime of the last update
        /// </summary>
        public DateTime LastUpdate {
            get {
                using (var conn = GetDbConnection()) {
                    conn.Open();

                    using (var cmd = conn.CreateCommand()) {
                        cmd.CommandText = "SELECT LastUpdate FROM CclInfo";
                        var o = cmd.ExecuteScalar();
                        // If the table holds no row, the default DateTime is returned, meaning it
                        // has never been loaded. The cast assumes the provider gives back a
                        // DateTime for the TimeStamp column.
                        return o != null ? (DateTime) o : default(DateTime);
                    }
                }
            }
        }

        /// <summary>
        /// Update the database
        /// </summary>
        private static void UpdateCclInfo(long recordsProcessed) {
            using (var conn = GetDbConnection()) {
                conn.Open();

                using (var cmd = conn.CreateCommand()) {
                    cmd.CommandText = "SELECT COUNT(*) FROM CclInfo";

                    // CclInfo is kept to a single row. The UPDATE has no WHERE clause, so it would
                    // overwrite every row anyway.
                    if ((long) cmd.ExecuteScalar() > 0) {
                        // update
                        cmd.CommandText = " UPDATE " +
                                          "     CclInfo " +
                                          " SET " +
                                          "     RecordsProcessed = @RecordsProcessed, " +
                                          "     LastUpdate = @LastUpdate ";
                    } else {
                        // insert
                        cmd.CommandText = " INSERT INTO " +
                                          "     CclInfo " +
                                          " VALUES " +
                                          "     (@RecordsProcessed, @LastUpdate) ";
                    }
                    AddParameter(cmd, "@RecordsProcessed", recordsProcessed);
                    // The timestamp is local time, not UTC.
                    AddParameter(cmd, "@LastUpdate", DateTime.Now);

                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Add a database connection parameter to ease the task of mapping C# to SQL types
        /// </summary>
        private static void AddParameter(IDbCommand command, string name, object value) {
            var param = command.CreateParameter();
            param.ParameterName = name;
            param.Value = value;
            command.Parameters.Add(param);
        }

        /// <summary>
        /// Return a DB connection
        /// </summary>
        private static DbConnection GetDbConnection() {
            // Every connection opens the same file, so deleting it in BuildDbFromFile starts from
            // empty tables.
            var cs = string.Format("Data Source={0};Page Size=4096;", TWICCCLPlugin.DbFile);

            // add any speed tuning parameters that you feel appropriate
            InitializeDatabase(new SQLiteConnection(cs));

            return new SQLiteConnection(cs);
        }

        /// <summary>
        /// Create the database if it doesn't already exist
        /// </summary>
        private static void InitializeDatabase(IDbConnection conn) {
            // create the main database if it doesn't exist
            using (var db = conn) {
                db.Open();
                using (var command = db.CreateCommand()) {
                    // the major database
                    command.CommandText = " CREATE TABLE IF NOT EXISTS " +
                                          "     CclEntries ( " +
                                          "     FASCN VARCHAR(255) PRIMARY KEY " +
                                          "     ) ";
                    command.ExecuteNonQuery();

                    // the information about the database used to create it
                    command.CommandText = " CREATE TABLE IF NOT EXISTS " +
                                          "     CclInfo ( " +
                                          "     RecordsProcessed INTEGER, " +
                                          "     LastUpdate TimeStamp " +
                                          "     ) ";
                    command.ExecuteNonQuery();
                }
            }
        }
    }
}
