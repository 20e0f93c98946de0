// Stand-in for SQL Server Management Objects (SMO): the members 016_ZalnoRel calls, each sent to
// the server as the T-SQL that SMO itself would send, through System.Data.SqlClient.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using Microsoft.SqlServer.Management.Common;

namespace Microsoft.SqlServer.Management.Common
{
    public class ServerMessageEventArgs : EventArgs
    {
    }

    public delegate void ServerMessageEventHandler(object sender, ServerMessageEventArgs e);

    public class ServerConnection
    {
        public ServerConnection(string serverInstance) { ServerInstance = serverInstance; }

        public string ServerInstance { get; }
        public bool LoginSecure { get; set; } = true;
        public int ConnectTimeout { get; set; } = 15;
        public int StatementTimeout { get; set; } = 600;

        public string TrueLogin { get { return Convert.ToString(ExecuteScalar("SELECT SUSER_SNAME()")); } }

        internal object ExecuteScalar(string sql, params object[] args)
        {
            using (var conn = new SqlConnection("Server=" + ServerInstance + ";Database=master;Trusted_Connection=" + (LoginSecure ? "yes" : "no")
                + ";Connect Timeout=" + ConnectTimeout + ";Pooling=false"))
            using (var cmd = new SqlCommand(sql, conn) { CommandTimeout = StatementTimeout })
            {
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }
    }
}

namespace Microsoft.SqlServer.Management.Smo
{
    public enum BackupActionType { Database, Files, Log }
    public enum RestoreActionType { Database, Files, Log }
    public enum DeviceType { LogicalDevice, Tape, File, Pipe, VirtualDevice, Url }

    public class PercentCompleteEventArgs : EventArgs
    {
        public PercentCompleteEventArgs(int percent) { Percent = percent; }
        public int Percent { get; }
    }

    public delegate void PercentCompleteEventHandler(object sender, PercentCompleteEventArgs e);

    public class Server
    {
        public Server(ServerConnection serverConnection) { ConnectionContext = serverConnection; }

        public ServerConnection ConnectionContext { get; }

        public string BackupDirectory { get { return Convert.ToString(ConnectionContext.ExecuteScalar("SELECT SERVERPROPERTY('InstanceDefaultBackupPath')")); } }

        public int VersionMajor { get { return new Version(Convert.ToString(ConnectionContext.ExecuteScalar("SELECT SERVERPROPERTY('ProductVersion')"))).Major; } }

        public DatabaseCollection Databases { get { return new DatabaseCollection(this); } }

        public LoginCollection Logins { get { return new LoginCollection(this); } }

        public void KillAllProcesses(string database)
        {
            ConnectionContext.ExecuteScalar("ALTER DATABASE @p0 SET SINGLE_USER WITH ROLLBACK IMMEDIATE", database);
            ConnectionContext.ExecuteScalar("ALTER DATABASE @p0 SET MULTI_USER", database);
        }
    }

    public class Database
    {
        internal Database(string name) { Name = name; }
        public string Name { get; }
    }

    public class DatabaseCollection
    {
        readonly Server server;
        internal DatabaseCollection(Server server) { this.server = server; }

        public Database this[string name]
        {
            get
            {
                object found = server.ConnectionContext.ExecuteScalar("SELECT name FROM sys.databases WHERE name = @p0", name);
                return found == null || found is DBNull ? null : new Database(Convert.ToString(found));
            }
        }
    }

    public class Login
    {
        readonly Server server;
        internal Login(Server server, string name) { this.server = server; Name = name; }
        public string Name { get; }

        public bool IsMember(string role)
        {
            return Convert.ToInt32(server.ConnectionContext.ExecuteScalar("SELECT IS_SRVROLEMEMBER(@p0, @p1)", role, Name)) == 1;
        }
    }

    public class LoginCollection
    {
        readonly Server server;
        internal LoginCollection(Server server) { this.server = server; }
        public Login this[string name] { get { return string.IsNullOrEmpty(name) ? null : new Login(server, name); } }
    }

    public class BackupDeviceList : List<string>
    {
        public void AddDevice(string name, DeviceType deviceType) { Add(name); }
    }

    /// <summary>What Backup and Restore share: the devices, and the progress and completion events.</summary>
    public abstract class BackupRestoreBase
    {
        public BackupDeviceList Devices { get; } = new BackupDeviceList();
        public string Database { get; set; }
        public int PercentCompleteNotification { get; set; } = 10;
        public event PercentCompleteEventHandler PercentComplete;
        public event ServerMessageEventHandler Complete;

        /// <summary>Runs the statement, then reports it done: progress 100 and the completion message.</summary>
        protected void Run(Server server, string sql)
        {
            server.ConnectionContext.ExecuteScalar(sql, Database, Devices[0]);
            PercentComplete?.Invoke(this, new PercentCompleteEventArgs(100));
            Complete?.Invoke(this, new ServerMessageEventArgs());
        }
    }

    public class Backup : BackupRestoreBase
    {
        public BackupActionType Action { get; set; }
        public bool Incremental { get; set; }

        public void SqlBackup(Server srv)
        {
            Run(srv, "BACKUP DATABASE @p0 TO DISK = @p1" + (Incremental ? " WITH DIFFERENTIAL" : ""));
        }
    }

    public class Restore : BackupRestoreBase
    {
        public RestoreActionType Action { get; set; }
        public bool ReplaceDatabase { get; set; }

        public bool SqlVerify(Server srv)
        {
            try
            {
                srv.ConnectionContext.ExecuteScalar("RESTORE VERIFYONLY FROM DISK = @p0", Devices[0]);
                return true;
            }
            catch (SqlException)
            {
                return false;
            }
        }

        public void SqlRestore(Server srv)
        {
            Run(srv, "RESTORE DATABASE @p0 FROM DISK = @p1" + (ReplaceDatabase ? " WITH REPLACE" : ""));
        }
    }
}
