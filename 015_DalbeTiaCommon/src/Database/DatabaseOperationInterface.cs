using System.Data;

namespace DalbeTia.Common.Database
{
    /// <summary>
    /// The operations a database command wrapper offers (SqlServerDatabaseOperation).
    /// </summary>
    public interface DatabaseOperationInterface
    {
        string CommandText { get; set; }
        CommandType CommandType { get; set; }
        bool ExecuteNonQuery();
        DataTable ExecuteDataTable();
        object ExecuteScalar();
    }
}
