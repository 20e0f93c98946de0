Imports DalbeTia.Common

Namespace My

    Partial Friend Class MyApplication

        ' Before frmConfig loads its settings: the Velocity database that every
        ' SqlServerDatabaseOperation uses, its application-role password, and the operator and
        ' workstation that the audit rows name.
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            CConfigData.VelocityDatabase.SetGlobalResource()

            With GlobalResource.Instance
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
