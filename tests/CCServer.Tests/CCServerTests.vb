Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

''' <summary>
''' One run of the built CCServer.exe under mono-service, as the README starts it: a copy of its
''' build folder with the test's config.xml, the SQL Server stand-in on a free port, and a registry
''' of this test process alone (MONO_REGISTRY_PATH), so other tests' Velocity keys don't meet it.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    Private Const KEY As String = "SOFTWARE\Torvodor Electronics\Velocity\Database"
    Private Shared ReadOnly s_strRegistry As String = SetRegistryPath()
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "CCServerTests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly RunDir As String = Path.Combine(Dir, "run")
    Public ReadOnly Server As SqlServerStandIn.TdsServer
    Public ReadOnly Config As New XmlDocument
    Public ReadOnly NornetroPort, BraveVanPort, TouchSecurePort, EnrollmentPort As Integer
    Private m_objProcess As Process

    Private Shared Function SetRegistryPath() As String
        SetRegistryPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", SetRegistryPath)
    End Function

    Public Sub New()
        Dim strRepo As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRepo, "008_CCServer"))
            strRepo = Path.GetDirectoryName(strRepo.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim strBin As String = Path.Combine(strRepo, "008_CCServer", "src", "bin", "Debug")
        For Each strFile As String In Directory.GetFiles(strBin, "*", SearchOption.AllDirectories)
            If strFile.EndsWith(".txt") Then Continue For
            Dim strTarget As String = RunDir & strFile.Substring(strBin.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
            File.Copy(strFile, strTarget)
        Next
        File.WriteAllText(Path.Combine(Dir, "ntlm"), "WORKGROUP:tester:secret" & vbLf)
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(Dir, "data"), Path.Combine(strRepo, "008_CCServer", "schema"))
        Server.Start()

        Config.Load(Path.Combine(strRepo, "008_CCServer", "config.xml"))
        NornetroPort = FreePortInto("nornetroListenerConfig/port")
        FreePortInto("nornetroListenerConfig/ocspPort")
        BraveVanPort = FreePortInto("braveVanConfig/port")
        FreePortInto("braveVanConfig/certCheckPort")
        TouchSecurePort = FreePortInto("touchSecureListenerConfig/port")
        EnrollmentPort = FreePortInto("enrollmentListenerConfig/port")
        Config.SelectSingleNode("config/velocityConfig/sqlServer").InnerText = "127.0.0.1," & Server.Port
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Function FreePortInto(strPath As String) As Integer
        FreePortInto = FreePort()
        Dim el As XmlElement = CType(Config.SelectSingleNode("config/" & strPath), XmlElement)
        If el.HasAttribute("value") Then el.SetAttribute("value", CStr(FreePortInto)) Else el.InnerText = CStr(FreePortInto)
    End Function

    ''' <summary>Turns on the named components of config.xml and every other one off.</summary>
    Public Sub Enable(ParamArray strNames() As String)
        For Each strFlag As String In {"nornetroListener", "braveVan", "touchSecureListener", "certScheduler", "alveZa", "enrollmentListener"}
            Config.DocumentElement(strFlag).InnerText = If(strNames.Contains(strFlag), "true", "false")
        Next
    End Sub

    ''' <summary>Runs SQL on the Velocity database, with the values as @p0, @p1, ...; returns the first column of its first row.</summary>
    Public Function Exec(strSql As String, ParamArray arrValues() As Object) As Object
        Using conn As New SqlConnection("Server=127.0.0.1," & Server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"), cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>DB mode: the service's VelocityServices row, and its one enabled component in PIVCertCheckingServiceConfig.</summary>
    Public Sub InstallInDb(strEnabled As String)
        Exec("INSERT INTO VelocityServices (ServiceName, Installed) VALUES ('Velocity Cert Check Service', 1)")
        For Each strApp As String In {"nornetroListener", "braveVan", "touchSecureListener", "certScheduler", "UnattendedAlveZa", "enrollmentListener"}
            Exec("INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value]) VALUES (@p0, 'enabled', @p1)", strApp, (strApp = strEnabled).ToString())
        Next
    End Sub

    ''' <summary>Writes config.xml (or the given text in its place) and starts the service.</summary>
    Public Sub Start(Optional strConfigText As String = Nothing)
        If strConfigText Is Nothing Then Config.Save(Path.Combine(RunDir, "config.xml")) Else File.WriteAllText(Path.Combine(RunDir, "config.xml"), strConfigText)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(KEY)
            k.SetValue("ServerName", "127.0.0.1," & Server.Port)
            k.SetValue("Database", "Velocity")
            k.Flush()
        End Using
        ' The Velocity client's own key, which 037 reads in DB mode for the components' velocityConfig.
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Torvodor Electronics\Velocity\Client")
            k.SetValue("SQL Server", "127.0.0.1," & Server.Port)
            k.SetValue("Database", "Velocity")
            k.Flush()
        End Using
        Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(Dir, "lock") & " -d:" & RunDir & " CCServer.exe")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = s_strRegistry
        psi.EnvironmentVariables("NTLM_USER_FILE") = Path.Combine(Dir, "ntlm")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Dir, "events")
        ' The Application log and the service's event sources, which Windows has once the service is installed: two threads creating one at once in an empty store makes Mono throw.
        For Each strSource As String In {"Velocity Cert Check Service", "Torvodor NORNETROListener", "Torvodor BraveVan", "Torvodor TouchSecureListener", "Torvodor EnrollmentListener", "Torvodor CertValidator"}
            Directory.CreateDirectory(Path.Combine(Dir, "events", "Application", strSource))
        Next
        m_objProcess = Process.Start(psi)
        m_objProcess.BeginOutputReadLine()
        m_objProcess.BeginErrorReadLine()
    End Sub

    Public ReadOnly Property ExitCode As Integer
        Get
            Assert.True(m_objProcess.WaitForExit(90000), "the service did not end")
            Return m_objProcess.ExitCode
        End Get
    End Property

    ''' <summary>Asks the service to stop as the SCM does (kill of its pid) and waits for it to end.</summary>
    Public Function StopService() As Integer
        Process.Start("kill", CStr(m_objProcess.Id)).WaitForExit()
        Return ExitCode
    End Function

    Public Function ReadLog(Optional strName As String = "CCServer.txt") As String
        Dim strFile As String = Path.Combine(RunDir, strName)
        If Not File.Exists(strFile) Then Return ""
        Using sr As New StreamReader(New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>Waits until the log (CCServer.txt unless named) holds the text or the service has ended.</summary>
    Public Function WaitForLog(strText As String, Optional strName As String = "CCServer.txt") As String
        For i As Integer = 1 To 180
            If ReadLog(strName).Contains(strText) OrElse m_objProcess.HasExited Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Return ReadLog(strName)
    End Function

    Public Function EventLog() As String
        Dim strDir As String = Path.Combine(Dir, "events")
        If Not Directory.Exists(strDir) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(strDir, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Shared Function CanConnect(intPort As Integer) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect(IPAddress.Loopback, intPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_objProcess IsNot Nothing AndAlso Not m_objProcess.HasExited Then
            Process.Start("kill", CStr(m_objProcess.Id)).WaitForExit()
            If Not m_objProcess.WaitForExit(30000) Then m_objProcess.Kill()
        End If
        Server.Stop()
        Try
            Directory.Delete(Dir, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>The service's jobs, each through CCServer.exe started under mono-service.</summary>
Public Class CCServerTests
    Private Const STARTED As String = "Velocity Cert Check Service has started successfully"

    <Fact>
    Public Sub ConfiguredComponentsStartAndTheLogsSaySo()
        Using run As New ServiceRun
            run.Enable("braveVan", "touchSecureListener", "enrollmentListener")
            run.Start()
            Dim strLog As String = run.WaitForLog(STARTED)
            Assert.Contains("BraveVan successfully started", strLog)
            Assert.Contains("TouchSecure Listener successfully started", strLog)
            Assert.Contains("Enrollment Listener successfully started", strLog)
            Assert.Contains("NORNETRO Listener is NOT configured to run", strLog)
            Assert.Contains(STARTED, run.EventLog())
        End Using
    End Sub

    <Fact>
    Public Sub DbModeTakesTheComponentsFromPIVCertCheckingServiceConfig()
        Using run As New ServiceRun
            run.Enable("braveVan")
            run.InstallInDb("touchSecureListener")
            run.Start()
            Dim strLog As String = run.WaitForLog(STARTED)
            Assert.Contains("Read settings from Velocity db=True", strLog)
            Assert.Contains("TouchSecure Listener successfully started", strLog)
            Assert.Contains("BraveVan is NOT configured to run", strLog)
        End Using
    End Sub

    ''' <summary>The listener's settings come through 037 and 015, which connect with what the service's start put in GlobalResource.</summary>
    <Fact>
    Public Sub DbModeEnrollmentListenerListensOnThePortStoredInTheDatabase()
        Using run As New ServiceRun
            run.InstallInDb("enrollmentListener")
            Dim intPort As Integer = ServiceRun.FreePort()
            run.Exec("INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value]) VALUES ('enrollmentListener', 'ip', '127.0.0.1'), ('enrollmentListener', 'port', @p0)", intPort.ToString())
            run.Start()
            Assert.Contains("Enrollment Listener successfully started", run.WaitForLog(STARTED))
            Assert.Contains("<port>" & intPort & "</port>", run.ReadLog())
            Assert.True(ServiceRun.CanConnect(intPort))
            Assert.Equal(0, run.StopService())
        End Using
    End Sub

    <Fact>
    Public Sub FicamModeWithoutALicenceStopsTheService()
        Using run As New ServiceRun
            run.Enable("touchSecureListener")
            run.Exec("INSERT INTO MiscProperties ([Name], [Value]) VALUES ('FICAMEnabled', '1')")
            File.WriteAllText(Path.Combine(run.RunDir, "license.txt"), "not a licence")
            run.Start()
            Assert.NotEqual(0, run.ExitCode)
            Dim strLog As String = run.ReadLog()
            Assert.Contains("FICAM Mode enabled=True", strLog)
            Assert.Contains("CheckLicense failed with error: Unable to decrypt license", strLog)
            Assert.Contains("CheckLicense failed with error: Unable to decrypt license", run.EventLog())
            Assert.DoesNotContain("successfully started", strLog)
        End Using
    End Sub

    <Fact>
    Public Sub FicamDbModeWithoutALicenceStopsTheService()
        Using run As New ServiceRun
            run.InstallInDb("touchSecureListener")
            run.Exec("INSERT INTO MiscProperties ([Name], [Value]) VALUES ('FICAMEnabled', '1')")
            run.Start()
            Assert.NotEqual(0, run.ExitCode)
            Dim strLog As String = run.ReadLog()
            Assert.Contains("CheckLicense failed with error: CheckLicense failed: Velocity Certificate Checking Service license not found", strLog)
            Assert.DoesNotContain("successfully started", strLog)
        End Using
    End Sub

    ''' <summary>The FASC-N as 40 five-bit characters (four data bits then odd parity), packed high bit first.</summary>
    Private Shared Function Fascn(strChars As String) As Byte()
        Dim codes As String = "0000110000010001100100100101010110111100000101001111010101101111111"
        Dim keys As String = "0123456789SFE"
        Dim bits As New Text.StringBuilder
        For Each ch As Char In strChars
            bits.Append(codes.Substring(keys.IndexOf(ch) * 5, 5))
        Next
        Dim b(24) As Byte
        For i As Integer = 0 To 199
            If bits(i) = "1"c Then b(i \ 8) = CByte(b(i \ 8) Or (&H80 >> (i Mod 8)))
        Next
        Return b
    End Function

    ''' <summary>Plays a NORNETRO reader: one framed message (FF FF FF FF, number, length, data, FE FF FF FF), then reads the listener's reply.</summary>
    Private Shared Sub SendFrame(intPort As Integer, intNumber As Integer, data() As Byte)
        Using reader As New TcpClient("127.0.0.1", intPort)
            Dim frame As New MemoryStream
            frame.Write(New Byte() {&HFF, &HFF, &HFF, &HFF}, 0, 4)
            frame.Write(BitConverter.GetBytes(intNumber), 0, 4)
            frame.Write(BitConverter.GetBytes(data.Length), 0, 4)
            frame.Write(data, 0, data.Length)
            frame.Write(New Byte() {&HFE, &HFF, &HFF, &HFF}, 0, 4)
            reader.GetStream().Write(frame.ToArray(), 0, CInt(frame.Length))
            reader.GetStream().Read(New Byte(15) {}, 0, 16)
        End Using
    End Sub

    ''' <summary>
    ''' AlveZa, with the shipped config.xml's UDFs, writes the PIV certificate's expiry into UDF 1 (its default outside DB mode):
    ''' the card's holder is found again when no FASC-N field shares that UDF.
    ''' </summary>
    <Fact>
    Public Sub SameCardReadTwiceEnrolsOneUser()
        Using run As New ServiceRun
            run.Enable("nornetroListener", "alveZa")
            run.Config.SelectSingleNode("config/alveZaConfig/checkPivCert").InnerText = "false"
            run.Exec("INSERT INTO CredentialTemplates (CredentialTemplateId, HostDescription) VALUES (1, 'PIV badge')")
            run.Start()
            Assert.Contains(STARTED, run.WaitForLog(STARTED))

            ' A 2006 card dump: accessGranted, FASC-N, GUID, expiry date, PIV authentication certificate (self-signed, DER), card
            ' authentication certificate, printed information (fields each opened by its tag and a length byte, closed by 254), time stamp.
            Dim data(3567) As Byte
            Fascn("S1234F5678F123456F1F1F0000012345200011E0").CopyTo(data, 4)
            Dim strPrinted As String = Chr(1) & " Doe, Jane Q" & Chr(2) & " Employee" & Chr(4) & " 2030DEC31" & Chr(5) & " 0001" & Chr(6) & " ISS1"
            Text.Encoding.ASCII.GetBytes(strPrinted).CopyTo(data, 3436)
            data(3436 + strPrinted.Length) = 254
            Convert.FromBase64String("MIIBezCCASGgAwIBAgIUTMwv1tC/z9aAszzdiKjN8lnk50owCgYIKoZIzj0EAwIwEzERMA8GA1UEAwwISmFuZSBEb2UwHhcNMjYxMjE1MDYyNDAzWhcNMzYxMjEyMDYyNDAzWjATMREwDwYDVQQDDAhKYW5lIERvZTBZMBMGByqGSM49AgEGCCqGSM49AwEHA0IABEFAAxX1ontj+5Rz+yPj9+hftCKJeJ2nASWnxafqMJNimpAoRr/5C8+WAY0hOoA3Usre4274neZFsuOIsKvvlSujUzBRMB0GA1UdDgQWBBRQqZR8f6AKGINXuUKxaPi9cr9ujjAfBgNVHSMEGDAWgBRQqZR8f6AKGINXuUKxaPi9cr9ujjAPBgNVHRMBAf8EBTADAQH/MAoGCCqGSM49BAMCA0gAMEUCIQDJlNVjTgKfoeG3nLfZAh8stv4Kx8SG8j/5DGIYjIgQ1AIgVZDOGJVHYcxdUpAIcizqQF9im0aWCR6ZIRtXDjRjecw=").CopyTo(data, 53)
            SendFrame(run.NornetroPort, 2006, data)
            Assert.Contains("Velocity user successfully processed with host user id '1'", run.WaitForLog("successfully processed", "AlveZaLog.txt"))
            SendFrame(run.NornetroPort, 2006, data)
            Assert.Contains("Velocity user with id '1' has matching FASCN UDF values", run.WaitForLog("has matching FASCN UDF values", "AlveZaLog.txt"))
            Assert.Equal(1, CInt(run.Exec("SELECT COUNT(*) FROM Users")))
        End Using
    End Sub

    ''' <summary>A DalriVex card whose PIV certificate does not decode makes AlveZa's transaction throw; the service still stops.</summary>
    <Fact>
    Public Sub ServiceStopsAfterADalrivexTransactionThatThrows()
        Using run As New ServiceRun
            run.Enable("braveVan", "alveZa")
            run.Config.SelectSingleNode("config/alveZaConfig/checkPivCert").InnerText = "false"
            run.Exec("INSERT INTO CredentialTemplates (CredentialTemplateId, HostDescription) VALUES (1, 'PIV badge')")
            run.Start()
            Assert.Contains(STARTED, run.WaitForLog(STARTED))
            Using reader As New TcpClient("127.0.0.1", run.BraveVanPort)
                Dim b() As Byte = Text.Encoding.ASCII.GetBytes("<dalrivex><readerIP>127.0.0.1</readerIP><accessGranted>true</accessGranted><fascn><agencyCode>1234</agencyCode>" &
                    "<systemCode>5678</systemCode><credentialNumber>123456</credentialNumber><cs>1</cs><ici>1</ici><pi>0000012345</pi><oc>2</oc><oi>0001</oi><poa>1</poa></fascn>" &
                    "<printedInfo><name>Dale Vex</name></printedInfo><authCert>AAAA</authCert></dalrivex>" & Chr(1))
                reader.GetStream().Write(b, 0, b.Length)
            End Using
            Assert.Contains("Exception in ProcessBraveVanTransaction", run.WaitForLog("Exception in ProcessBraveVanTransaction", "AlveZaLog.txt"))
            Assert.Equal(0, run.StopService())
        End Using
    End Sub

    ''' <summary>DB mode: an AlveZa certificate check setting that is missing stops the start, as a missing template id does.</summary>
    <Fact>
    Public Sub DbModeAlveZaWithoutItsCheckSettingsDoesNotStart()
        Using run As New ServiceRun
            run.InstallInDb("UnattendedAlveZa")
            run.Exec("UPDATE PIVCertCheckingServiceConfig SET [Value]='True' WHERE [Application]='braveVan'")
            Dim arrRows As New List(Of String) From {"braveVan:listenAllIps:False", "braveVan:ip:127.0.0.1", "braveVan:port:" & ServiceRun.FreePort(), "braveVan:certCheckPort:" & ServiceRun.FreePort(),
                "UUIDUdfConfig:UUIDUDFField:11", "UUIDUdfConfig:CheckAgencyCodeOnly:False", "UnattendedAlveZa:PIVCredentialTemplateId:1", "UnattendedAlveZa:PIV-ICredentialTemplateId:1",
                "UnattendedAlveZa:logAllTransactions:False", "UnattendedAlveZa:maxLogSize:10", "UnattendedAlveZa:logBackupCount:5"}
            For Each strField As String In {"agencyCode", "systemCode", "credentialNumber", "credentialSeries", "credentialCode", "personId", "orgCategory", "orgId", "personOrgAssoc"}
                arrRows.Add("FASCNUdfConfig:" & strField & ":" & (arrRows.Count + 1))
            Next
            For Each strRow As String In arrRows
                Dim arr() As String = strRow.Split(":"c)
                run.Exec("INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value]) VALUES (@p0, @p1, @p2)", arr(0), arr(1), arr(2))
            Next
            run.Start()
            Assert.NotEqual(0, run.ExitCode)
            Assert.Contains("Error loading transaction and certificate check settings", run.ReadLog())
        End Using
    End Sub

    <Fact>
    Public Sub NornetroTransactionIsRelayedToTheEnrollmentClients()
        Using run As New ServiceRun
            run.Enable("nornetroListener", "enrollmentListener")
            run.Start()
            Assert.Contains(STARTED, run.WaitForLog(STARTED))

            Using station As New TcpClient("127.0.0.1", run.EnrollmentPort)
                station.ReceiveTimeout = 30000
                Threading.Thread.Sleep(500)
                ' A 2010 transaction: accessGranted, FASC-N, GUID, time stamp, card authentication certificate.
                Dim ms As New MemoryStream
                ms.Write(BitConverter.GetBytes(1), 0, 4)
                ms.Write(Fascn("S1234F5678F123456F1F1F0000012345200011E0"), 0, 25)
                ms.Write(Guid.NewGuid().ToByteArray(), 0, 16)
                ms.Write(New Byte() {0, 0, &H21, &H4A, &H70, 0, 0, 4, 1, 2, 3, 4}, 0, 12)
                SendFrame(run.NornetroPort, 2010, ms.ToArray())

                Dim msg As New MemoryStream
                Dim b As Integer = station.GetStream().ReadByte()
                While b > 0
                    msg.WriteByte(CByte(b))
                    b = station.GetStream().ReadByte()
                End While
                Dim doc As New XmlDocument
                doc.LoadXml(Text.Encoding.UTF8.GetString(msg.ToArray()))
                Assert.Equal("NornetroTransaction", doc.DocumentElement.Name)
                Assert.Contains("<messageNumber>2010</messageNumber>", doc.DocumentElement.InnerText)
            End Using
            Assert.Contains("EnrollmentListener.SendTransaction called successfully", run.WaitForLog("EnrollmentListener.SendTransaction called successfully"))
        End Using
    End Sub

    <Fact>
    Public Sub StopShutsTheComponentsDown()
        Using run As New ServiceRun
            run.Enable("touchSecureListener", "enrollmentListener")
            run.Start()
            Assert.Contains(STARTED, run.WaitForLog(STARTED))
            Assert.Equal(0, run.StopService())
            Assert.Contains("Time to shutdown from SCM!", run.ReadLog())
            Assert.Contains("Service is shutting down...", run.ReadLog("TouchSecureListenerLog.txt"))
            Assert.False(ServiceRun.CanConnect(run.TouchSecurePort) Or ServiceRun.CanConnect(run.EnrollmentPort))
        End Using
    End Sub

    <Fact>
    Public Sub MalformedConfigFailsTheStart()
        Using run As New ServiceRun
            run.Start("<config><nornetroListener>true</nornetroListener>")
            Assert.NotEqual(0, run.ExitCode)
            Assert.Matches("DoInit failed with error: Unable to load config data from file '.*config.xml'", run.ReadLog())
        End Using
    End Sub
End Class
