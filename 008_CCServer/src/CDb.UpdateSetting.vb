Imports System.Data.SqlClient

Partial Class CDb
    ''' <summary>
    ''' Writes one PIVCertCheckingServiceConfig value, adding the row when the setting is not there.
    ''' </summary>
    Public Sub UpdatePIVCertCheckSetting(ByVal sApplication As String, ByVal sProperty As String, ByVal sValue As String)
        Using connection As New SqlConnection(Me.m_strConn)
            Dim sCommand As New SqlCommand("UPDATE [PIVCertCheckingServiceConfig] SET [Value] = @value WHERE [Application] = @app AND [Property] = @prop", connection)
            sCommand.Parameters.AddWithValue("@value", sValue)
            sCommand.Parameters.AddWithValue("@app", sApplication)
            sCommand.Parameters.AddWithValue("@prop", sProperty)
            Try
                connection.Open()
                If sCommand.ExecuteNonQuery() = 0 Then
                    sCommand.CommandText = "INSERT INTO [PIVCertCheckingServiceConfig] ([Application], [Property], [Value]) VALUES (@app, @prop, @value)"
                    sCommand.ExecuteNonQuery()
                End If
            Catch ex As Exception
                WriteToLog("Exception in UpdatePIVCertCheckSetting: " + ex.Message)
            End Try
        End Using
    End Sub
End Class
