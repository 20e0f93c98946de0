' Reads the certificate service's settings from SQL Server. The constructor builds one connection
' string from registry values, and each query method opens its own connection with it, runs one
' scalar query and closes it, so the methods can be called in any order. Failures are not thrown:
' they are reported through strError, and the method returns False or an empty string.
Imports Microsoft.Win32
Imports System.Data.SqlClient

Class CDb
    Private m_strConn As String = ""
    Public m_strAppRole As String = ""
    Public m_strAppRolePassword As String = ""

    Public Sub New()
        m_strConn = GetConnString()
    End Sub

    Private Function GetConnString() As String
        Dim strServer As String = ""
        Dim strDatabase As String = ""
        Dim sStartTimeout As String = ""
        Dim strConn As String = ""

        Try
            ' Each value is read from the native registry view first and, if empty, from the
            ' Wow6432Node view. A missing key makes GetValue return Nothing, which compares equal
            ' to an empty string here, so it also triggers the fallback.
            strServer = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "ServerName", "")

            If strServer = "" Then
                strServer = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "ServerName", "")
            End If

            strDatabase = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "Database", "")

            If strDatabase = "" Then
                strDatabase = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "Database", "")
            End If

            ' The default of 15 applies only when the native key exists but lacks the value; if
            ' the key itself is missing, the fallback read has an empty default.
            sStartTimeout = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "15")

            If sStartTimeout = "" Then
                sStartTimeout = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "")
            End If

            ' Windows authentication means the database sees the account the process runs under;
            ' Pooling=False makes each Open create a new physical connection.
            strConn = "Server=" & strServer &
                ";Database=" & strDatabase &
                ";Trusted_Connection=yes"

            strConn = strConn &
                ";Connect Timeout=" & sStartTimeout &
                ";Pooling=False"

        Catch ex As Exception
            ' On an exception the string built so far, possibly empty, is returned, and no error
            ' reaches the caller.
            Console.WriteLine("Exception in GetConnString: " & ex.Message)
        End Try

        Return strConn

    End Function

    Public Function GetVelocityDBMode(ByRef strError As String) As Boolean
        Dim bVelocityDBModeEnabled As Boolean = False
        Dim strSQL As String

        Using conn As New SqlConnection(m_strConn)

            strSQL = "SELECT Count(*) FROM [VelocityServices] Where [ServiceName] = 'Velocity Cert Check Service' and [Installed] = 1"
            Dim cmd As New SqlCommand(strSQL, conn)

            Try
                conn.Open()
                ' Count(*) converts to True for any non-zero count; the error text is appended to
                ' strError, whereas GetFICAMMode overwrites it.
                bVelocityDBModeEnabled = Convert.ToBoolean(cmd.ExecuteScalar())
                conn.Close()
            Catch ex As Exception
                strError += "Exception in GetVelocityDBMode: " & ex.Message
            End Try

        End Using

        Return bVelocityDBModeEnabled
    End Function

    Public Function GetFICAMMode(ByRef strError As String) As Boolean
        Dim bFICAmEnabled As Boolean = False
        Dim strSQL As String

        Using conn As New SqlConnection(m_strConn)

            strSQL = "SELECT Count(*) FROM [MiscProperties] Where [Name] = 'FICAMEnabled' and [Value] = 1"
            Dim cmd As New SqlCommand(strSQL, conn)

            Try
                conn.Open()
                bFICAmEnabled = Convert.ToBoolean(cmd.ExecuteScalar())
                conn.Close()
            Catch ex As Exception
                strError = "Exception in GetFICAMMode: " & ex.Message
            End Try

        End Using

        Return bFICAmEnabled

    End Function

    Public Function GetPIVCertCheckSetting(sApplication As String, sProperty As String, ByRef strError As String, Optional ByVal CardProfileID As Long = 0) As String
        Dim strSetting As String = ""
        Dim strSQL As String

        Using conn As New SqlConnection(m_strConn)

            ' The descending sort and ExecuteScalar reading only the first row let a
            ' profile-specific row outrank the default row with profile 0: for profile 5 with rows
            ' for 5 and 0, the value for 5 is returned.
            strSQL = "SELECT [Value] FROM [PIVCertCheckingServiceConfig] WHERE [Application] = @Application AND [Property] = @Property AND ([CardProfileID] = " & CardProfileID & " OR [CardProfileID] = 0)" & " ORDER BY [CardProfileID] DESC"
            Dim cmd As New SqlCommand(strSQL, conn)
            cmd.Parameters.AddWithValue("@Application", If(sApplication, ""))
            cmd.Parameters.AddWithValue("@Property", If(sProperty, ""))

            Try
                conn.Open()
                ' No matching row gives Nothing and a NULL column gives DBNull; Convert.ToString
                ' turns both into an empty string.
                strSetting = Convert.ToString(cmd.ExecuteScalar())
                conn.Close()
            Catch ex As Exception
                strError += "Exception in GetPIVCertCheckSetting: " & ex.Message
                conn.Close()
            End Try

        End Using

        Return strSetting
    End Function

End Class
