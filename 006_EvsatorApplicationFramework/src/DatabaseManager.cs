/*
 * Wraps one ADO.NET provider and connection string so callers can run SQL without handling engine
 * differences themselves. The constructor resolves a DbProviderFactory and classifies the engine
 * from the factory type and connection string. AddDbParameter, FixParameterizedCommand and
 * GetDataType then branch on that classification to pick parameter prefixes and column types.
 * Query, HasRow, QuerySchema and Execute each work through a short-lived DbSession over this
 * manager. ValidateTableSchema and EnsureTableExists open raw connections to read schema metadata
 * and issue ALTER or CREATE TABLE statements.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Text;
using System.Text.RegularExpressions;
using log4net;

namespace Evsator.Application.Framework
{
    public class DatabaseManager
    {
        /// <summary>
        /// Connection string used for every new connection; it may differ from the constructor
        /// argument, as for SQL Server it is the rebuilt form with MARS enabled.
        /// </summary>
        readonly string _ConnectionString;

        readonly DbProviderFactory _DbProviderFactory;

        readonly string _provideName;

        /// <summary>
        /// Other is the result when none of SetDataSource's checks match; code branching on the
        /// engine then takes its default branches.
        /// </summary>
        public enum DataSources
        {
            Access,
            Informix,
            SQLServer,
            Oracle,
            MySQL,
            Other
        }

        DataSources _dataSource;

        public DataSources DataSource
        {
            get { return _dataSource; }
        }

        /// <summary>
        /// Classifies the engine by substring checks on the factory type name and the upper-cased
        /// connection string, tested in a fixed order where the first match wins: Oracle, SQL
        /// Server, Access, Informix, MySQL. For example, an OLE DB string naming SQLOLEDB yields
        /// SQLServer unless it also contains ORACLE, MSDAORA or ORAOLEDB. It reads ConnectionString
        /// and DbProviderFactory, so both fields must be assigned first.
        /// </summary>
        private void SetDataSource()
        {
            if (DbProviderFactory.GetType().ToString().ToUpper().Contains("ORACLE") ||
                ConnectionString.ToUpper().Contains("ORACLE") ||
                ConnectionString.ToUpper().Contains("MSDAORA") || ConnectionString.ToUpper().Contains("ORAOLEDB"))
            {
                _dataSource = DataSources.Oracle;
            }
            else if (DbProviderFactory is SqlClientFactory ||
                ConnectionString.ToUpper().Contains("SQLOLEDB") ||
                ConnectionString.ToUpper().Contains("SQL SERVER") ||
                ConnectionString.ToUpper().Contains("SQL NATIVE CLIENT") ||
                ConnectionString.ToUpper().Contains("SQLNCLI"))
            {
                _dataSource = DataSources.SQLServer;
            }
            else if (ConnectionString.ToUpper().Contains("MICROSOFT.JET") ||
                ConnectionString.ToUpper().Contains("MICROSOFT ACCESS") ||
                ConnectionString.ToUpper().Contains("MICROSOFT.ACE"))
            {
                _dataSource = DataSources.Access;
            }
            else if (DbProviderFactory.GetType().ToString().Contains("Informix") ||
                ConnectionString.ToUpper().Contains("IFXOLEDB") ||
                ConnectionString.ToUpper().Contains("INFORMIX"))
            {
                _dataSource = DataSources.Informix;
            }
            else if (DbProviderFactory.GetType().ToString().ToUpper().Contains("MYSQL"))
            {
                _dataSource = DataSources.MySQL;
            }
            else
            {
                _dataSource = DataSources.Other;
            }
        }

        public void AddDbParameter(DbCommand dbCommand, string key, object value)
        {
            DbParameter dbParam = dbCommand.CreateParameter();
            dbParam.ParameterName = (_dataSource == DataSources.Oracle ? ':' : '@') + key;

            // A null Value is not sent as SQL NULL, so DBNull.Value is used instead; on SQL Server
            // the DbType is also set to Binary so the parameter carries an explicit type.
            if (null == value)
            {
                dbParam.IsNullable = true;
                if (_dataSource == DataSources.SQLServer)
                {
                    dbParam.DbType = DbType.Binary;
                }
                value = DBNull.Value;
            }
            else if (value is DateTime && _dataSource == DataSources.Access)
            {
                value = value.ToString();
            }

            dbParam.Value = value;
            dbCommand.Parameters.Add(dbParam);
            // The value is passed through Redactor.Redact before logging, and the guard skips that
            // call entirely when debug logging is off.
            if ( Logger.IsDebugEnabled )
            {
                Logger.DebugFormat("Added parameter {0} with value {1}.", key, Redactor.Redact( value) );
            }
        }

        public string ConnectionString
        {
            get { return _ConnectionString; }
        }

        /// <summary>
        /// Returns an unopened connection carrying ConnectionString; the caller opens it and owns
        /// its disposal.
        /// </summary>
        public DbConnection CreateConnection()
        {
            DbConnection connection = DbProviderFactory.CreateConnection();
            if (connection == null)
            {
                throw new Exception("Could not create database connection");
            }
            connection.ConnectionString = _ConnectionString;
            
            return connection;
        }

        /// <summary>
        /// Normalises integer values whose boxed type varies by provider: long is unboxed, int is
        /// widened, and decimal goes through Convert.ToInt64, which rounds to the nearest integer
        /// (ties to even) and throws OverflowException outside the long range. Other types throw
        /// with the type name in the message.
        /// </summary>
        public long ConvertToLong(object data)
        {
            long retval;
            if (DBNull.Value.Equals(data))
            {
                retval = 1;
            }
            else if (data is long)
            {
                retval = (long)data;
            }
            else if (data is int)
            {
                retval = (int)data;
            }
            else if (data is decimal)
            {
                retval = Convert.ToInt64((decimal)data);
            }

            else
            {
                throw new Exception("Unknown integer data type: " + data.GetType());
            }
            return retval;
        }

        public DatabaseManager(string providerName, string connectionString) : this(providerName, connectionString, false)
        {
        }

        /// <summary>
        /// GetFactory throws ArgumentException for an unregistered provider name. The order
        /// matters: SetDataSource reads the stored string and factory, and the SQL Server rewrite
        /// depends on its result.
        /// </summary>
        public DatabaseManager(string providerName, string connectionString, bool quiet)
        {
            // The logger is static, so quiet switches off logging for every DatabaseManager in the
            // process from here on, not just this instance.
            if (quiet)
            { // turn off logging for this type
                ( (log4net.Repository.Hierarchy.Logger) _Logger.Logger).Level = log4net.Core.Level.Off;
            }

            _ConnectionString = connectionString;
            _provideName = providerName;
            _DbProviderFactory = DbProviderFactories.GetFactory(providerName);

            SetDataSource();
            // SqlConnectionStringBuilder re-serialises the string with
            // MultipleActiveResultSets=True, letting one connection keep several readers open at
            // once.
            if (DataSources.SQLServer == _dataSource)
            {
                var sqlServerStringBuilder = new SqlConnectionStringBuilder(connectionString);
                sqlServerStringBuilder.MultipleActiveResultSets = true;
                _ConnectionString = sqlServerStringBuilder.ConnectionString;
            }
            if (providerName.ToLower().Contains("firebird"))
            {
                _ConnectionString += "user=SYSDBA;password=masterkey";
            }

            // Both the caller's string and the effective string are logged only after passing
            // through HidePassword.
            if ( Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("Created DB manager using:");
                Logger.DebugFormat(" - Provider Name ......... : {0}", providerName);
                Logger.DebugFormat(" - Connection String ..... : {0}", HidePassword(connectionString));
                Logger.DebugFormat(" - Actual Conn. String ... : {0}", HidePassword(_ConnectionString));
                Logger.DebugFormat(" - Data Source ........... : {0}", _dataSource);
            }
        }

        /// <summary>
        /// Parses the string as generic key=value pairs and masks the password and pwd entries; key
        /// lookup ignores case, so Password=secret is masked too. If the text cannot be parsed, the
        /// ArgumentException is caught and only asterisks are returned.
        /// </summary>
        static string HidePassword(string connectionString)
        {
            try
            {
                var builder = new DbConnectionStringBuilder();
                builder.ConnectionString = connectionString;
                foreach (string key in new[] { "password", "pwd" })
                {
                    if (builder.ContainsKey(key))
                    {
                        builder[key] = "*****";
                    }
                }
                return builder.ConnectionString;
            }
            catch (ArgumentException)
            {
                return "*****";
            }
        }

        public DbProviderFactory DbProviderFactory
        {
            get { return _DbProviderFactory; }
        }

        public string ProviderName
        {
            get { return _provideName; }
        }

        /// <summary>
        /// Throws ApplicationException unless the table exposes every listed column. Names are
        /// trimmed and compared case-insensitively, so ' UserId' matches userid. An empty list only
        /// proves the SELECT runs; provider errors such as a missing table propagate uncaught.
        /// </summary>
        public void ValidateTableSchema(string tableName, params string[] columnNames)
        {
            using (DbConnection connection = CreateConnection())
            {
                connection.Open();

                try
                {
                    DataTable schemaTable;
                    using (DbCommand command = connection.CreateCommand())
                    {
                        command.CommandText = "SELECT * FROM " + tableName;

                        // SchemaOnly returns column metadata without fetching rows, so large
                        // tables cost nothing extra here.
                        using (DbDataReader reader = command.ExecuteReader(CommandBehavior.SchemaOnly))
                        {
                            schemaTable = reader.GetSchemaTable();
                        }
                    }

                    if (schemaTable == null)
                    {
                        throw new ApplicationException(string.Format("Table {0} is missing", tableName));
                    }

                    List<string> columnsFound = new List<string>();
                    foreach (DataRow columnRow in schemaTable.Rows)
                    {
                        string columnName = Convert.ToString(columnRow["ColumnName"]).ToLower();
                        columnsFound.Add(columnName);
                    }

                    foreach (string columnName in columnNames)
                    {
                        string baseColumnName = columnName.Trim().ToLower();
                        if (!columnsFound.Contains(baseColumnName))
                        {
                            throw new ApplicationException(
                                string.Format("Column {0} is missing from table {1}", columnName, tableName));
                        }
                    }
                }
                finally
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
            }
        }

        public IEnumerable<DbRow> Query(string query)
        {
            return Query(query, new Dictionary<string, object>());
        }

        /// <summary>
        /// Passes noTimeout=true to the session, whereas Query keeps the session default.
        /// </summary>
        public IEnumerable<DbRow> QueryNoTimeout(string query)
        {
            return QueryHelper(query, new Dictionary<string, object>(), true);
        }

        public IEnumerable<DbRow> Query(string query, IDictionary<string, object> parameters)
        {
            return QueryHelper(query, parameters, false);
        }

        /// <summary>
        /// An iterator, so nothing runs until enumeration starts: the session is created on the
        /// first MoveNext and disposed when enumeration ends or the enumerator is disposed,
        /// including a foreach that breaks early. A partly read enumerator that is never disposed
        /// keeps the session open.
        /// </summary>
        private IEnumerable<DbRow> QueryHelper(string query, IDictionary<string, object> parameters, bool noTimeout)
        {
            using ( DbSession session = CreateSession(noTimeout) )
            {
                foreach (DbRow row in session.Query(query, parameters))
                {
                    yield return row;
                }
            }
        }

        public bool HasRow(string query)
        {
            return HasRow(query, new Dictionary<string, object>());
        }

        /// <summary>
        /// Each call uses its own session, disposed before the result returns.
        /// </summary>
        public bool HasRow(string query, IDictionary<string, object> parameters)
        {
            using ( DbSession session = new DbSession(this) )
            {
                return session.HasRow(query, parameters);
            }
        }

        /// <summary>
        /// The returned DataTable is an in-memory object and stays usable after the session is
        /// disposed.
        /// </summary>
        public DataTable QuerySchema(string query)
        {
            using (DbSession session = new DbSession(this))
            {
                return session.QuerySchema(query);
            }
        }

        public DataTable QuerySchema(string query, IDictionary<string, object> parameters)
        {
            using (DbSession session = new DbSession(this))
            {
                return session.QuerySchema(query, parameters);
            }
        }
        public void Execute(string sql)
        {
            Execute(sql, new Dictionary<string, object>());
        }

        /// <summary>
        /// Commit is reached only when Execute returns without throwing; either way the session is
        /// disposed.
        /// </summary>
        public void Execute(string sql, Dictionary<string, object> parameters)
        {
            using ( DbSession dbSession = new DbSession(this) )
            {
                dbSession.Execute(sql, parameters);
                dbSession.Commit();
            }
        }

        public DbSession CreateSession()
        {
            return new DbSession(this);
        }

        public DbSession CreateSession(bool noTimeout)
        {
            return new DbSession(this, noTimeout);
        }

        public string FixParameterizedCommand(string sql)
        {
            string paramPrefix = "@";
            bool replaceEmptyParameters = false;
            if (DataSource == DataSources.Oracle)
            {
                paramPrefix = ":";
            }
            else if (DbProviderFactory is OleDbFactory || DbProviderFactory is OdbcFactory ||
                DataSource == DataSources.Informix)
            {
                replaceEmptyParameters = true;
                paramPrefix = "?";
            }

            // In the positional case the name is dropped, so a=@a AND b=@b becomes a=? AND b=?.
            string newSql = replaceEmptyParameters ?
                    Regex.Replace(sql, @"@\w+", paramPrefix) : 
                    Regex.Replace(sql, @"@(\w+)", m => paramPrefix + m.Groups[1]);

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("Old SQL: " + sql);
                Logger.Debug("Fixed SQL: " + newSql);
            }

            return newSql;
        }

        /// <summary>
        /// Creates the table when the schema probe fails; otherwise adds each DataTable column the
        /// database lacks, matched case-insensitively. Existing columns are never altered or
        /// dropped.
        /// </summary>
        public void EnsureTableExists(DataTable table)
        {
            Logger.DebugFormat("Checking existence of {0}...", table.TableName);

            bool tableExists = false;
            // Any DbException here is swallowed. If it comes from the probe, tableExists stays
            // false and the table is created below. If it comes later, while adding a column,
            // tableExists is already true, so no table is created and the loop stops without the
            // error reaching the caller. Other exceptions, including the null-schema one,
            // propagate.
            try
            {
                using (DbConnection connection = CreateConnection())
                {
                    connection.Open();
                    DbCommand command = connection.CreateCommand();
                    command.CommandText = string.Format("SELECT * FROM {0}", table.TableName);

                    DataTable schema;
                    using (DbDataReader reader = command.ExecuteReader(CommandBehavior.SchemaOnly))
                    {
                        schema = reader.GetSchemaTable();
                        if (schema == null)
                        {
                            throw new Exception("Could not get data table for " + table.TableName);
                        }
                    }

                    tableExists = true;

                    // make sure all of our columns are on the DB table
                    List<string> columnNames = new List<string>();
                    foreach (DataRow schemaRow in schema.Rows)
                    {
                        columnNames.Add(schemaRow["ColumnName"].ToString().ToLower());
                    }

                    foreach (DataColumn col in table.Columns)
                    {
                        if (!columnNames.Contains(col.ColumnName.ToLower()))
                        {
                            // need to add this
                            Logger.InfoFormat("Column {0} not found in table {1}, adding it.", col.ColumnName, table.TableName);
                            command.CommandText = string.Format("ALTER TABLE {0} ADD {1} {2}", table.TableName, 
                                col.ColumnName, GetDataType(col.DataType.ToString()));
                            command.ExecuteNonQuery();

                            Logger.DebugFormat("Successfully added column {0} to {1}", col.ColumnName, table.TableName);
                        }
                    }
                }
            }
            catch (DbException)
            {
                // silently ignore
            }

            Logger.DebugFormat("{0} table does{1} exist.", table.TableName, tableExists ? "" : " not");

            // Reached only when the probe failed; a fresh connection runs the statement built from
            // the DataTable's columns and primary key.
            if (!tableExists)
            {
                using (DbConnection connection = CreateConnection())
                {
                    connection.Open();

                    DbCommand command = connection.CreateCommand();
                    Logger.DebugFormat("Creating table {0}...", table.TableName);
                    command.CommandText = GetCreateTableStmt(table);

                    command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Emits columns in DataTable order and appends PRIMARY KEY after each column in
        /// dt.PrimaryKey. On SQL Server, Users with key Id (Int32) and Name (String) gives CREATE
        /// TABLE Users (Id Integer PRIMARY KEY , Name VARCHAR(255)).
        /// </summary>
        public string GetCreateTableStmt(DataTable dt)
        {
            // Get our key columns
            DataColumn[] keys = dt.PrimaryKey;
            ArrayList keyArray = null;
            if (keys.Length>0)
            { 
                keyArray = new ArrayList(keys);
            }

            StringBuilder builder = new StringBuilder();

            // Build create table command
            builder.Append("CREATE TABLE ");

            builder.Append(dt.TableName + " (");
            foreach (DataColumn col in dt.Columns)
            {
                builder.Append(col.ColumnName + " ");
                builder.Append(GetDataType(col.DataType.ToString()));

                // determine whether primary key constraint should be added
                if (keyArray != null && keyArray.Contains(col))
                {
                    builder.Append(" PRIMARY KEY ");
                }

                builder.Append(", ");
            }

            // Trim off last comma
            builder.Remove(builder.Length - 2, 2);

            builder.Append(")");
            Logger.DebugFormat("Generated create table SQL: {0}", builder);
            return builder.ToString();
        }

        /// <summary>
        /// Maps a CLR type's full name to a column type for the engine: String is VARCHAR(255),
        /// Int32 is Number(10) on Oracle and Integer elsewhere, and binary and DateTime vary per
        /// engine, with Access DateTime taking the default TimeStamp. Unlisted types such as
        /// System.Int64 log a warning and return an empty string, leaving the column type blank.
        /// </summary>
        public string GetDataType(string dataTypeName)
        {
            string retval = "";

            switch (dataTypeName)
            {
                case "System.String":
                    retval = "VARCHAR(255)";
                    break;
                case "System.Int32":
                    {
                        retval = (DataSource == DataSources.Oracle) ? "Number(10)" : "Integer";
                    }
                    break;
                case "System.Int16":
                    retval = "Smallint";
                    break;
                case "System.Byte[]":
                case "System.Drawing.Image":
                    switch (_dataSource)
                    {
                        case DataSources.Access:
                            retval = "LongBinary";
                            break;
                        case DataSources.Informix:
                            retval = "BYTE";
                            break;
                        case DataSources.SQLServer:
                            retval = "image";
                            break;
                        case DataSources.Oracle:
                            retval = "BLOB";
                            break;
                        case DataSources.MySQL:
                            retval = "LONGBLOB";
                            break;
                        default:
                            retval = "BLOB";
                            break;
                    }
                    break;
                case "System.DateTime":
                    switch (_dataSource)
                    {
                        case DataSources.Informix:
                            retval = "DateTime YEAR TO SECOND";
                            break;
                        case DataSources.SQLServer:
                            retval = "DateTime";
                            break;
                        case DataSources.Oracle:
                            retval = "Timestamp(0)";
                            break;
                        case DataSources.MySQL:
                            retval = "DateTime";
                            break;
                        default:
                            retval = "TimeStamp";
                            break;
                    }
                    break;
                default:
                    Logger.WarnFormat("Invalid data type name: {0}", dataTypeName);
                    break;
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.DebugFormat("Data type passed in was: {0}, Data type converted to: {1}", dataTypeName, retval);
            }
            return retval;
        }

        static readonly ILog _Logger = LogManager.GetLogger(typeof(DatabaseManager));
        static ILog Logger
        {
            get { return _Logger; }
        }
    }
}
