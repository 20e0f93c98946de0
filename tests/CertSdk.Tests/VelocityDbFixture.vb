Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The tests share one SQL Server stand-in, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free port of 127.0.0.1 with the
''' Velocity schema that ships in 008_CCServer/schema, and logs in through NTLM_USER_FILE.
''' </summary>
Public Class VelocityDbFixture
    Implements IDisposable

    Public Const DATABASE As String = "Velocity"
    Public Const APP_ROLE_PASSWORD As String = "stand-in app role password"
    Public ReadOnly m_strSqlServer As String
    Private ReadOnly m_procServer As Process
    Private ReadOnly m_strDataDir As String

    Public Sub New()
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        m_strDataDir = Path.Combine(Path.GetTempPath(), "certsdk-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_strDataDir)
        Dim strUserFile As String = Path.Combine(m_strDataDir, "ntlm_user")
        File.WriteAllText(strUserFile, "TESTS:tester:tester" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", strUserFile)

        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()

        Dim strSchema As String = Path.GetFullPath(Path.Combine(strBin, "../../../../008_CCServer/schema"))
        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(strBin, "SqlServer.exe") & """ --port " & intPort & " --data """ & m_strDataDir & """ --schema """ & strSchema & """")
        objStart.UseShellExecute = False
        m_procServer = Process.Start(objStart)
        m_strSqlServer = "127.0.0.1," & intPort

        Dim dtEnd As Date = Now.AddSeconds(30)
        Do
            Try
                Using objClient As New TcpClient("127.0.0.1", intPort)
                End Using
                Exit Do
            Catch ex As SocketException
                If Now > dtEnd Then Throw
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Runs strSql on the Velocity database with the values as @p0, @p1, ... and returns the
    ''' first column of the first row, or Nothing.
    ''' </summary>
    Public Function Scalar(ByVal strSql As String, ByVal ParamArray arrValues() As Object) As Object
        Using conn As New SqlConnection("Server=" & m_strSqlServer & ";Database=" & DATABASE & ";Trusted_Connection=yes")
            conn.Open()
            Using cmd As New SqlCommand(strSql, conn)
                For i As Integer = 0 To UBound(arrValues)
                    cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
                Next
                Dim objResult As Object = cmd.ExecuteScalar()
                If TypeOf objResult Is DBNull Then Return Nothing
                Return objResult
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_procServer.HasExited Then m_procServer.Kill()
        m_procServer.WaitForExit()
        Directory.Delete(m_strDataDir, True)
    End Sub

End Class
