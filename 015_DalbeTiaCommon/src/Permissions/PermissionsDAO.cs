using System;
using System.Data;
using DalbeTia.Common.Database;

namespace DalbeTia.Common
{
    /// <summary>Kinds of objects whose access is granted per operator.</summary>
    public enum ObjectTypes
    {
    }

    /// <summary>Sub items (tabs, buttons) of a secured component.</summary>
    public enum SubPermissions
    {
    }

    /// <summary>Screens and functions that carry add/delete/view/save rights.</summary>
    public enum SecuredComponents
    {
    }
}

namespace DalbeTia.Common.Permissions
{
    /// <summary>
    /// Reads operator permissions from the Velocity database through its stored procedures.
    /// </summary>
    public static class PermissionsDAO
    {
        public static SecuredComponent GetSecuredComponentPermissions(int operatorId, int securedComponentId)
        {
            using (SqlServerDatabaseOperation op = new SqlServerDatabaseOperation())
            {
                op.CommandType = CommandType.StoredProcedure;
                op.CommandText = "sp_GetSecuredComponentPermissions";
                op.Parameters.AddWithValue("@OperatorID", operatorId);
                op.Parameters.AddWithValue("@SecuredComponentID", securedComponentId);
                using (DataTable dt = op.ExecuteDataTable())
                {
                    if (dt.Rows.Count == 0)
                        return null;
                    DataRow row = dt.Rows[0];
                    return new SecuredComponent(operatorId, securedComponentId, Convert.ToBoolean(row["CanAddNew"]),
                        Convert.ToBoolean(row["CanDelete"]), Convert.ToBoolean(row["CanView"]), Convert.ToBoolean(row["CanSave"]));
                }
            }
        }

        public static bool GetPermission(int operatorId, ObjectTypes objType, int identity)
        {
            using (SqlServerDatabaseOperation op = new SqlServerDatabaseOperation())
            {
                op.CommandType = CommandType.StoredProcedure;
                op.CommandText = "sp_GetPermission";
                op.Parameters.AddWithValue("@OperatorID", operatorId);
                op.Parameters.AddWithValue("@ObjectType", (int)objType);
                op.Parameters.AddWithValue("@Identity", identity);
                object o = op.ExecuteScalar();
                return o != null && o != DBNull.Value && Convert.ToBoolean(o);
            }
        }

        public static bool GetComponentSubitemPermission(int operatorId, SubPermissions subItemId, string tabName = null)
        {
            using (SqlServerDatabaseOperation op = new SqlServerDatabaseOperation())
            {
                op.CommandType = CommandType.StoredProcedure;
                op.CommandText = "sp_GetComponentSubitemPermission";
                op.Parameters.AddWithValue("@OperatorID", operatorId);
                op.Parameters.AddWithValue("@SubItemID", (int)subItemId);
                op.Parameters.AddWithValue("@TabName", (object)tabName ?? DBNull.Value);
                object o = op.ExecuteScalar();
                return o != null && o != DBNull.Value && Convert.ToBoolean(o);
            }
        }
    }
}
