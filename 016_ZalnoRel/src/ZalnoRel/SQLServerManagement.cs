using System;
using System.IO;
using Microsoft.SqlServer;
using Microsoft.SqlServer.Management;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using System.Security.Permissions;
using System.Runtime.InteropServices;
using Microsoft.Win32;


namespace ZalnoRel
{
    // Declare the delegate (if using non-generic pattern).
    [ComVisible(false)]
    public delegate void PercentCompleteHandler(MyEventArgs e);

    // Declare the rest of the delegates (if using the non-generic pattern).
    public delegate void OperationCompleteHandler();
    public delegate void OnErrorHandler(string sErr);
    public delegate void OnLogMessageHandler(string sMsg);


    // Declare an event-args class if needed by the notification.
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class MyEventArgs : EventArgs
    {
        /// <summary>
        /// The percent is passed as text, for example "35", for COM clients.
        /// </summary>
        public string PercentComplete { get; set; }
    }


    // Declare the event-sink interface for the class.
    // Register the interface as a source interface for the class.
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IMyEvents
    {
        /// <summary>
        /// DispIds fix the dispatch ids COM sinks bind to; renumbering breaks compiled clients.
        /// Method names here must match the event names in cSMO.
        /// </summary>
        [DispId(1)]
        void ProgressComplete(MyEventArgs e);
        [DispId(2)]
        void OperationComplete();
        [DispId(3)]
        void OnError(string sErr);
        [DispId(4)]
        void OnLogMessage(string sMsg);
    }


    // Declare a class to publish the events via a COM interface.
    [ComVisible(true)]
    [ComSourceInterfaces(typeof(IMyEvents))]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class cSMO
    {

        // Declare the events as according to the delegate declared above.
        public event PercentCompleteHandler ProgressComplete;
        /// <summary>
        /// Each event is raised with no null check, so a client must attach handlers to all four
        /// before calling BackupDB or RestoreDB, or the raise throws into the catch.
        /// </summary>
        public event OperationCompleteHandler OperationComplete;
        public event OnErrorHandler OnError;
        public event OnLogMessageHandler OnLogMessage;

        private static Server GetServer()
        {
            // The instance name comes from the client's registry key under HKLM; the registry
            // value must hold a string.
            RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Torvodor Electronics\Velocity\Client");
            string sqlinstance = (string)rk.GetValue(@"SQL Server");
            ServerConnection myServerConn = new ServerConnection(sqlinstance);

            // A zero statement timeout means no limit, so long backups and restores are not cut
            // off by the client.
            myServerConn.StatementTimeout = 0;  // remove timeout value

            Server svr = new Server(myServerConn);

            return svr;
        } // GetServer


        public void BackupDB(string databaseName, string backupFileName)
        {
            try
            {
                Server svr = GetServer();

                Backup bk = new Backup();

                // The folder is the server's default backup directory, but File.Exists and
                // File.Delete work on this machine's file system, so both only see the file when
                // that path resolves the same way here.
                string dbBackupFileName = Path.Combine(svr.BackupDirectory.ToString(), backupFileName);

                // Delete file if it exists
                if (File.Exists(dbBackupFileName)) File.Delete(dbBackupFileName);

                bk.Action = BackupActionType.Database;
                bk.Database = databaseName;
                bk.Devices.AddDevice(dbBackupFileName, DeviceType.File);
                // False makes this a full backup, not a differential one.
                bk.Incremental = false;

                // Status Events
                bk.PercentCompleteNotification = 5;
                // With a notification step of 5, ProgressComplete fires at about every 5 percent,
                // about 20 times per operation.
                bk.PercentComplete += new PercentCompleteEventHandler(Operation_PercentComplete);
                bk.Complete += new ServerMessageEventHandler(Operation_Complete);
                
                // Do backup
                bk.SqlBackup(svr);

                // Notify
                OnLogMessage("Backup file was successfully created: " + dbBackupFileName);

                // Verify
                Restore rs = new Restore();
                rs.Devices.AddDevice(dbBackupFileName, DeviceType.File);
                // Verification only checks that the backup set is complete and readable; it
                // restores nothing.
                bool bRetVerify = rs.SqlVerify(svr);

                // Notify
                if (bRetVerify)
                {
                    // Notify
                    this.OnLogMessage("Backup Verified!");
                }
                else
                {
                    // Notify
                    this.OnError("ERROR: Backup not verified!");
                }
            }
            catch (Exception ex)
            {
                OnError(ex.ToString());
            }
        } // BackupDB


        public void RestoreDB(string databaseName, string backupFileName)
        {
            try
            {
                Server svr = GetServer();

                Restore rs = new Restore();

                // Set full path to backup file
                string dbBackupFileName = Path.Combine(svr.BackupDirectory.ToString(), backupFileName);

                // Make sure backup file exists
                if (!File.Exists(dbBackupFileName))
                {
                    OnError("Backup file not found: " + dbBackupFileName);
                    // Returning here, before the connections are ended below, leaves the
                    // existing database untouched when the backup file is missing.
                    return;
                }

                rs.Database = databaseName;

                // End connections to the database if it exists
                Database myDatabase = svr.Databases[databaseName];
                if (myDatabase != null)
                {
                    // KillAllProcesses ends its connections, so the restore never meets users
                    // still attached to the old copy.
                    svr.KillAllProcesses(databaseName);
                }

                rs.Action = RestoreActionType.Database;
                rs.Devices.AddDevice(dbBackupFileName, DeviceType.File);

                rs.PercentCompleteNotification = 5;
                // Lets the restore overwrite a database of the same name, even one created from a
                // different backup.
                rs.ReplaceDatabase = true;

                // Status Events
                rs.PercentComplete += new PercentCompleteEventHandler(this.Operation_PercentComplete);
                rs.Complete += new ServerMessageEventHandler(Operation_Complete);

                // Do restore
               rs.SqlRestore(svr);
               OnLogMessage("Restore of " + databaseName + " Complete!");
            }
            catch (Exception ex)
            {
                OnError(ex.ToString());
            }
        } // RestoreDB


        private Server GetServerInfo(string serverinstance)
        {
            Server svr = null;
            try
            {
                if (serverinstance == null)
                {
                    OnError("ERROR: Server instance value cannot be null!");
                    return null;
                }
                // Windows authentication is used, and connecting may take up to 300 seconds before
                // failing.
                ServerConnection conn = new ServerConnection(serverinstance)
                {
                    LoginSecure = true,
                    ConnectTimeout = 300 // 5 min
                };

                svr = new Server(conn);
            }
            catch (Exception e)
            {
                OnError(e.ToString());
            }
            return svr;
        } // GetServerInfo


        public bool IsUserAdmin(string serverinstance)
        {
            bool bIsAdmin = false;
            try
            {
                Server svr = GetServerInfo(serverinstance);
                if (svr != null)
                {
                    // TrueLogin is the login the connection authenticated with. A name not in
                    // Logins yields null, which is left as not admin.
                    Login login = svr.Logins[svr.ConnectionContext.TrueLogin];
                    if (login != null)
                    {
                        bIsAdmin = login.IsMember("sysadmin");
                    }
                }

            }
            catch (Exception e)
            {
                OnError(e.ToString());
            }

            return bIsAdmin;
        } // IsUserAdmin


        public int GetServerVersion(string serverinstance)
        {
            try
            {
                Server svr = GetServerInfo(serverinstance);

                // A null server from GetServerInfo throws here and ends in the catch, so the
                // method returns 0.
                return svr.VersionMajor;
            }
            catch (Exception e)
            {
                OnError(e.ToString());
            }

            // 0 marks failure; no real server reports major version 0.
            return 0;
        } // GetServerVersion


        private void Operation_Complete(object sender, ServerMessageEventArgs e)
        {
            OperationComplete();
        }

        private void Operation_PercentComplete(object sender, Microsoft.SqlServer.Management.Smo.PercentCompleteEventArgs e)
        {
            MyEventArgs args = new MyEventArgs();
            
            // Notify the UI of the change.
            args.PercentComplete = e.Percent.ToString();
            ProgressComplete(args);
        } // Operation_PercentComplete

    } // cSMO class
}
