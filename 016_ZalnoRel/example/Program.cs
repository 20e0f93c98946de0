using System;
using System.Data.SqlClient;
using Microsoft.Win32;

namespace ZalnoRelExample
{
    /// <summary>
    /// Backs up a database through cSMO, changes one of its rows, restores the backup and shows the
    /// row as it was; then prints the server version and whether the login is admin. The instance
    /// is the one cSMO reads from HKLM\SOFTWARE\Torvodor Electronics\Velocity\Client "SQL Server".
    /// Usage: ZalnoRelExample [database]   (default Velocity)
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            string db = args.Length > 0 ? args[0] : "Velocity";
            string instance = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client", "SQL Server", null);
            if (string.IsNullOrEmpty(instance))
            {
                Console.WriteLine("Set HKLM\\SOFTWARE\\Torvodor Electronics\\Velocity\\Client \"SQL Server\" to the SQL Server instance first.");
                return 1;
            }

            var smo = new ZalnoRel.cSMO();
            smo.ProgressComplete += e => Console.WriteLine("progress: " + e.PercentComplete + "%");
            smo.OperationComplete += () => Console.WriteLine("operation complete");
            smo.OnError += e => Console.WriteLine("error: " + e);
            smo.OnLogMessage += m => Console.WriteLine("log: " + m);

            string conn = "Server=" + instance + ";Database=" + db + ";Trusted_Connection=yes;Pooling=False";
            Exec(conn, "DELETE FROM MiscProperties WHERE Name = @name");
            Exec(conn, "INSERT INTO MiscProperties (Name, Value) VALUES (@name, 'before backup')");
            Console.WriteLine("row: " + Exec(conn, "SELECT Value FROM MiscProperties WHERE Name = @name"));

            smo.BackupDB(db, "ZalnoRelExample.bak");
            Exec(conn, "UPDATE MiscProperties SET Value = 'changed after backup' WHERE Name = @name");
            Console.WriteLine("row: " + Exec(conn, "SELECT Value FROM MiscProperties WHERE Name = @name"));

            smo.RestoreDB(db, "ZalnoRelExample.bak");
            Console.WriteLine("row after restore: " + Exec(conn, "SELECT Value FROM MiscProperties WHERE Name = @name"));

            Console.WriteLine("server version: " + smo.GetServerVersion(instance));
            Console.WriteLine("login is admin: " + smo.IsUserAdmin(instance));
            return 0;
        }

        static object Exec(string conn, string sql)
        {
            using (var c = new SqlConnection(conn))
            using (var cmd = new SqlCommand(sql, c))
            {
                cmd.Parameters.AddWithValue("@name", "ZalnoRelExample");
                c.Open();
                return cmd.ExecuteScalar();
            }
        }
    }
}
