// Stand-in for the access-control system's SDK (VelocityAdapter.dll): only the members 004_CertSdk calls.
// SendIntegratedEvent records the event in the Velocity database's IntegratedEvents table through SqlClient.
using System;
using System.Data;
using System.Data.SqlClient;

namespace VelocityAdapter
{
    public interface IIntegratedEvent
    {
        string Address { get; set; }
        int EventID { get; set; }
        DateTime TimeStamp { get; }
        string P1 { get; set; }
        string P2 { get; set; }
        string P3 { get; set; }
        string P4 { get; set; }
        string P5 { get; set; }
        string P6 { get; set; }
        string P7 { get; set; }
        string P8 { get; set; }
        string P9 { get; set; }
        string P10 { get; set; }
    }

    public class VelocityServer
    {
        SqlConnection m_conn;

        public VelocityServer(bool fInternal) { }

        /// <summary>The SDK's unlock key; any non-empty value is taken, and Connect needs one.</summary>
        public string AssemblyVersion { get; set; }

        public bool isInternalSDK { get; set; }

        int m_intClientId, m_intWorkstationId;

        public void setIds(int clientId, int workstationId)
        {
            m_intClientId = clientId;
            m_intWorkstationId = workstationId;
        }

        /// <summary>Opens the Velocity database and takes on the "Velocity Users" application role.</summary>
        public void ConnectNoCheck(string sqlServer, string database, string appRolePassword)
        {
            if (string.IsNullOrEmpty(AssemblyVersion)) throw new InvalidOperationException("AssemblyVersion is not set");
            Disconnect();
            var conn = new SqlConnection("Server=" + sqlServer + ";Database=" + database + ";Trusted_Connection=yes;Pooling=false");
            conn.Open();
            try
            {
                using (var cmd = new SqlCommand("sp_setapprole", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.AddWithValue("@rolename", "Velocity Users");
                    cmd.Parameters.AddWithValue("@password", appRolePassword);
                    cmd.ExecuteNonQuery();
                }
            }
            catch
            {
                conn.Dispose();
                throw;
            }
            m_conn = conn;
        }

        public void SendIntegratedEvent(IIntegratedEvent objEvent)
        {
            if (m_conn == null) throw new InvalidOperationException("not connected");
            using (var cmd = new SqlCommand(
                "INSERT INTO IntegratedEvents (Address, EventID, EventTime, P1, P2, P3, P4, P5, P6, P7, P8, P9, P10) " +
                "VALUES (@Address, @EventID, @EventTime, @P1, @P2, @P3, @P4, @P5, @P6, @P7, @P8, @P9, @P10)", m_conn))
            {
                cmd.Parameters.AddWithValue("@Address", objEvent.Address ?? "");
                cmd.Parameters.AddWithValue("@EventID", objEvent.EventID);
                cmd.Parameters.AddWithValue("@EventTime", objEvent.TimeStamp);
                string[] p = { objEvent.P1, objEvent.P2, objEvent.P3, objEvent.P4, objEvent.P5, objEvent.P6, objEvent.P7, objEvent.P8, objEvent.P9, objEvent.P10 };
                for (int i = 0; i < p.Length; i++)
                    cmd.Parameters.AddWithValue("@P" + (i + 1), p[i] ?? "");
                cmd.ExecuteNonQuery();
            }
        }

        public void Disconnect()
        {
            if (m_conn != null) m_conn.Dispose();
            m_conn = null;
        }
    }
}
