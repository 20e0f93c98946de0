' Reads database settings from the registry once, at construction, and turns them into a
' Windows-authenticated SQL Server connection string. Each query method opens its own connection
' with that string, runs one scalar query and returns a Boolean or string result. When a query
' fails, the method logs the error and returns False or an empty string instead of throwing. Log
' lines go to a text file next to the executing assembly, and a shared mutex serialises the
' writes.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports VelConfig
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Class CDb
    ''' <summary>
    ''' Set once by the constructor and reused by every query method, so registry changes take
    ''' effect only in a new instance.
    ''' </summary>
    Private m_strConn As String = ""

    Public Sub New()
        ' Field initializers, including m_debugFile, run before this body, so logging inside
        ' GetConnString already has its file path.
        Me.m_strConn = Me.GetConnString()
    End Sub

    Private Function GetConnString() As String
        Dim strServer, strDb, strConnTimeout As String
        Dim strConn As String

        strServer = ""
        strDb = ""
        strConnTimeout = ""
        strConn = ""

        Try
            ' GetValue returns Nothing when the key is missing, and CStr turns that into "", which
            ' triggers the lookup under the 32-bit registry view.
            strServer = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "ServerName", ""))
            If strServer = "" Then
                strServer = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "ServerName", ""))
            End If

            strDb = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "Database", ""))
            If strDb = "" Then
                strDb = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "Database", ""))
            End If

            ' The "15" default applies only when the key exists but lacks this value. A missing
            ' key yields "" and the Wow6432Node lookup.
            strConnTimeout = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", "15"))
            If strConnTimeout = "" Then
                strConnTimeout = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Torvodor Electronics\Velocity\Database", "SQLServerStartTimout", ""))
            End If

            ' Example: server SQL1 and database DB gives
            ' "Server=SQL1;Database=DB;Trusted_Connection=yes;Connect Timeout=15;Pooling=False".
            strConn = "Server=" + strServer + ";Database=" + strDb + ";Trusted_Connection=yes"
            strConn = strConn + ";Connect Timeout=" + strConnTimeout + ";Pooling=False"
        Catch ex As Exception
            ' If a registry read throws, strConn is still "", so each later Open fails and is
            ' logged by the query method.
            WriteToLog("Exception in GetConnString: " + ex.Message)
        End Try
        WriteToLog("Connection String: " + strConn)
        Return strConn
    End Function

    Public Function GetVelocityDBMode() As Boolean
        Dim bVel As Boolean = False

        Using connection As New SqlConnection(Me.m_strConn)
            ' Convert.ToBoolean turns any non-zero count into True, so 2 matching rows also give
            ' True.
            Dim sCommand As New SqlCommand("SELECT Count(*) FROM [VelocityServices] Where [ServiceName] = 'Velocity Cert Check Service' and [Installed] = 1", connection)
            Try
                connection.Open()
                bVel = Convert.ToBoolean(sCommand.ExecuteScalar())
                connection.Close()
                Return bVel
            Catch ex As Exception
                WriteToLog("Exception in GetVelocityDBMode: " + ex.Message)
            End Try
        End Using

        Return bVel
    End Function

    Public Function GetFICAMMode() As Boolean
        Dim bFICAM As Boolean = False

        Using connection As New SqlConnection(Me.m_strConn)
            Dim sCommand As New SqlCommand("SELECT Count(*) FROM [MiscProperties] Where [Name] = 'FICAMEnabled' and [Value] = 1", connection)
            Try
                connection.Open()
                bFICAM = Convert.ToBoolean(sCommand.ExecuteScalar())
                connection.Close()
                Return bFICAM
            Catch ex As Exception
                WriteToLog("Exception in GetFICAMMode: " + ex.Message)
            End Try
        End Using
        Return bFICAM
    End Function

    Public Function GetPIVCertCheckSetting(ByVal sApplication As String, ByVal sProperty As String) As String
        Dim strValue As String = ""

        Using connection As New SqlConnection(Me.m_strConn)
            Dim sCommand As New SqlCommand("SELECT [Value] FROM [PIVCertCheckingServiceConfig] WHERE [Application] = @Application AND [Property] = @Property", connection)
            ' If() replaces Nothing with "", so the parameter always carries a value.
            sCommand.Parameters.AddWithValue("@Application", If(sApplication, ""))
            sCommand.Parameters.AddWithValue("@Property", If(sProperty, ""))
            Try
                connection.Open()
                ' With no matching row, ExecuteScalar returns Nothing and CStr gives "". With
                ' several rows, the first row's value is used.
                strValue = CStr(sCommand.ExecuteScalar())
                connection.Close()
                Return strValue
            Catch ex As Exception
                WriteToLog("Exception in GetPIVCertCheckSetting: " + ex.Message)
            End Try
        End Using
        Return strValue
    End Function

    Public m_strAppRole As String = ""
    Public m_strAppRolePassword As String = ""
    Private m_debugFile As String = AppPath() + "BraveVanLog.txt"

    Private Sub WriteToLog(str As String, Optional fWriteLine As Boolean = True)
        'check if debug logging
        If m_debugFile <> "" Then
            Dim sw As StreamWriter
            ' Any error skips to the next statement, so logging never throws to the caller and
            ' ReleaseMutex is still reached.
            On Error Resume Next
            g_mFile.WaitOne()
            sw = File.AppendText(m_debugFile)
            If fWriteLine Then
                sw.WriteLine(str)
            Else
                sw.Write(str)
            End If
            sw.Close()
            g_mFile.ReleaseMutex()
            On Error GoTo 0 'Return to default error handling
        End If
    End Sub

    Private Function AppPath() As String
        Return FilePathOnly(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Private Function FilePathOnly(strPath As String) As String
        Dim intI As Integer

        ' Example: "C:/app/x.dll" becomes "C:\app\x.dll", InStrRev returns 7, and Left keeps
        ' "C:\app\". With no backslash the result is "".
        strPath = Replace(strPath, "/", "\")
        intI = InStrRev(strPath, "\")
        FilePathOnly = Left(strPath, intI)
    End Function


End Class
