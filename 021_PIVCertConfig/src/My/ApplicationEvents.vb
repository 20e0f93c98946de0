Imports DalbeTia.Common
Imports Microsoft.Win32

Namespace My

    Partial Friend Class MyApplication

        ' Before frmConfig loads its settings: the Velocity database that every
        ' SqlServerDatabaseOperation uses, its application-role password, and the operator and
        ' workstation that the audit rows name. The values come from the same registry keys that
        ' the services read.
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Const strDbKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"
            Const strClientKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Client"

            With GlobalResource.Instance
                .ConnectionString = "Server=" & CStr(Registry.GetValue(strDbKey, "ServerName", "")) &
                    ";Database=" & CStr(Registry.GetValue(strDbKey, "Database", "")) & ";Trusted_Connection=yes"
                Dim strRole As String = CStr(Registry.GetValue(strClientKey, "ApplicationRole", ""))
                If strRole <> "" Then
                    .ApplicationRole = New CommonVMO.Velocity().DecryptApplicationRole(strRole)
                End If
                .OperatorName = Environment.UserName
                Try
                    Using DB As New Database.SqlServerDatabaseOperation()
                        DB.CommandType = CommandType.Text
                        DB.CommandText = "select WorkstationID from Workstations where WorkstationName = @WorkstationName"
                        DB.Parameters.AddWithValue("@WorkstationName", Environment.MachineName)
                        .WorkstationID = CInt(Val(Convert.ToString(DB.ExecuteScalar())))
                    End Using
                Catch ex As Exception
                    Global.DalbeTia.Common.Log.Logger.Instance.WriteException(ex)
                End Try
            End With
        End Sub

    End Class

End Namespace
