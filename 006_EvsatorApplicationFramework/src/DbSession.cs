/*
 * Holds one open connection and one transaction for a unit of database work, created inside the
 * assembly from a DatabaseManager. Query, QuerySchema and Execute all route through GetCommand,
 * which reuses either the default command or a command cached under a name, rewrites the SQL
 * through FixParameterizedCommand and reloads parameters through AddDbParameter. Every command
 * joins the session's transaction, so changes stay pending until Commit. Dispose then releases the
 * transaction, all commands and the connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace Evsator.Application.Framework
{
	public class DbSession: IDisposable
	{
		private readonly DatabaseManager _dbm;
		private readonly DbConnection _connection;
		private readonly DbCommand _command;
		private readonly Dictionary<string, DbCommand> _commands = new Dictionary<string, DbCommand>();

		internal DbSession(DatabaseManager dbm) : this(dbm, false)
		{
		}

		internal DbSession(DatabaseManager dbm, bool noTimeout)
		{
			_dbm = dbm;
			_connection = _dbm.CreateConnection();
			_connection.Open();

			_command = _connection.CreateCommand();

			// For SQL Server and MySQL the transaction gets an explicit ReadCommitted level; other
			// sources take the provider's default level.
			if (noTimeout)
			{
				if (dbm.DataSource == DatabaseManager.DataSources.SQLServer ||
					dbm.DataSource == DatabaseManager.DataSources.MySQL)
				{
					_command.Transaction = _connection.BeginTransaction(System.Data.IsolationLevel.ReadCommitted);
				}
				else
				{
					_command.Transaction = _connection.BeginTransaction();
				}

				// Zero means no time limit, and it applies only to the default command; named
				// commands keep the provider's default timeout.
				_command.CommandTimeout = 0;
			}
			else
			{
				_command.Transaction = _connection.BeginTransaction();
			}
		}

		public IEnumerable<DbRow> Query(string query)
		{
			return Query(query, new Dictionary<string, object>());
		}

		public IEnumerable<DbRow> Query(string query, IDictionary<string, object> parameters)
		{
			return Query(query, parameters, null);
		}

		/// <summary>
		/// A lazy iterator: the reader opens only when enumeration starts and closes when
		/// enumeration ends or the enumerator is disposed. Every yielded DbRow shares that reader.
		/// </summary>
		public IEnumerable<DbRow> Query(string query, IDictionary<string, object> parameters, string commandName)
		{
			using (DbDataReader reader = GetCommand(query, parameters, commandName).ExecuteReader())
			{
				while (reader.Read())
				{
					yield return new DbRow(reader);
				}		
			}
		}

		public bool HasRow(string query)
		{
			return HasRow(query, new Dictionary<string, object>());
		}

		public bool HasRow(string query, IDictionary<string, object> parameters)
		{
			using (var enumerator = Query(query, parameters).GetEnumerator())
			{
				// Disposing right after the first MoveNext closes the reader without reading
				// further rows.
				return enumerator.MoveNext();	
			}
		}

		public DataTable QuerySchema(string query)
		{
			return QuerySchema(query, new Dictionary<string, object>());
		}

		public DataTable QuerySchema(string query, IDictionary<string, object> parameters)
		{
			return QuerySchema(query, parameters, null);
		}

		public DataTable QuerySchema(string query, IDictionary<string, object> parameters, string commandName)
		{
			using (DbDataReader reader =
				GetCommand(query, parameters, commandName).ExecuteReader(CommandBehavior.SchemaOnly))
			{
				DataTable result = reader.GetSchemaTable();

				if (result == null)
				{
					throw new Exception("Could not obtain database schema information.");
				}

				return result;
			}
		}

		public void Execute(string sql)
		{
			Execute(sql, new Dictionary<string, object>());
		}

		public void Execute(string sql, IDictionary<string, object> parameters)
		{
			Execute(sql, parameters, null);
		}

		public void Execute(string sql, IDictionary<string, object> parameters, string commandName)
		{
			GetCommand(sql, parameters, commandName).ExecuteNonQuery();
		}

		private DbCommand GetCommand(string sql, IEnumerable<KeyValuePair<string, object>> parameters, 
			string name)
		{
			DbCommand	command = _command;

			// A name gives the call its own cached command, created on first use and joined to the
			// session transaction, so its text and parameters are separate from the default
			// command.
			if (name != null)
			{
				if (!_commands.ContainsKey(name))
				{
					_commands[name] = _connection.CreateCommand();
					_commands[name].Transaction = _command.Transaction;
				}

				command = _commands[name];
			}
			
			command.CommandText = _dbm.FixParameterizedCommand(sql);
			// Commands are reused, so parameters from the previous call are dropped before the new
			// ones are added.
			command.Parameters.Clear();

			foreach (var parameter in parameters)
			{
				_dbm.AddDbParameter(command, parameter.Key, parameter.Value);
			}

			return command;
		}

		public void Commit()
		{
			// The named commands share this transaction, so this one call commits their work too.
			_command.Transaction.Commit();
		}

		public void Dispose()
		{
			// The transaction is released before its commands and the connection, whether or not
			// Commit ran.
			if (_command.Transaction != null)
			{
				_command.Transaction.Dispose();
			}

			_command.Dispose();
			foreach (var command in _commands.Values)
			{
				command.Dispose();
			}
			_commands.Clear();

			_connection.Dispose();
		}
	}
}
