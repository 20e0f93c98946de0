/*
 * Immutable provider-and-connection-string pair that lazily builds and caches a DatabaseManager
 * once both values are non-empty. The cached manager is excluded from CompactFormatter
 * serialization and is rebuilt on first access afterward.
 */
using CompactFormatter.Attributes;
using System.Reflection;

namespace Evsator.Application.Framework
{
	public class DatabaseConnectionParams
	{
		private readonly string _provider;
		private readonly string _connectionString;

		[Obfuscation(Exclude = false)]
		[NotSerialized]
		private DatabaseManager	_databaseManager;
	
		public DatabaseConnectionParams(string provider, string connectionString)
		{
			_provider			= provider;
			_connectionString	= connectionString;
		}

		/// <summary>
		/// Leaves both values null, so DatabaseManager stays null for this instance.
		/// </summary>
		public DatabaseConnectionParams()
		{
		}

		public string	Provider
		{
			get
			{
				return _provider;
			}
		}

		public string	ConnectionString
		{
			get
			{
				return _connectionString;
			}
		}

		public DatabaseManager	DatabaseManager
		{
			get
			{
				// Returns null while either value is null or empty; callers must be ready for
				// that.
				if (_databaseManager == null &&
					!string.IsNullOrEmpty(Provider) &&
					!string.IsNullOrEmpty(ConnectionString))
				{
					_databaseManager = new DatabaseManager(Provider, ConnectionString);
				}

				return _databaseManager;
			}
		}
	}
}
