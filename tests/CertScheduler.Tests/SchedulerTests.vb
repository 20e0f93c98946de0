Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Runs the SQL Server stand-in with 008's Velocity schema, fills it with three users whose
''' certificates differ (valid, revoked, bytes that are no certificate), and starts CScheduler the
''' way 008 starts it. The Corestreet stand-in reads the revoked serial from a status file.
''' </summary>
Public Class SchedulerTests
    Implements IDisposable

    Const GOOD_CERT As String = "MIIBfTCCASOgAwIBAgIUBEatMvK+AO9uGTXgONVhKYggOTAwCgYIKoZIzj0EAwIwFDESMBAGA1UEAwwJVGVzdCBnb29kMB4XDTI2MTIxNDIzMTcxNVoXDTM2MTIxMTIzMTcxNVowFDESMBAGA1UEAwwJVGVzdCBnb29kMFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAESPfED0rI0SJ0+mesd3jMpPP3uZsfq30IB+Aa3/g8fXQQB7hYVNwy8ZkefzU6Ew8e+VojqSNzobJJA1PrIBOXZKNTMFEwHQYDVR0OBBYEFJeVn2bCnYzt0aDpl/mGknbNeyrgMB8GA1UdIwQYMBaAFJeVn2bCnYzt0aDpl/mGknbNeyrgMA8GA1UdEwEB/wQFMAMBAf8wCgYIKoZIzj0EAwIDSAAwRQIgYOSyXLJf+AgQg80HPNzZ57RCx2qUpVKmjUmHwlPrw5wCIQDvtJQvHdd8EtOCj6QxIyuYBP9qmQj3RM67Z6Tq1VPmow=="
    Const REVOKED_CERT As String = "MIIBejCCASGgAwIBAgIUWEkiu3uhYO7rHNEjsrHP6+VSX50wCgYIKoZIzj0EAwIwEzERMA8GA1UEAwwIVGVzdCBiYWQwHhcNMjYxMjE0MjMxNzE1WhcNMzYxMjExMjMxNzE1WjATMREwDwYDVQQDDAhUZXN0IGJhZDBZMBMGByqGSM49AgEGCCqGSM49AwEHA0IABJQsR09RfQn/s+g7ymho1jXeEhyreew5CfNMCv2EqkKeIPiTL5ns0plRiG2zn0YLQnh8QLfapXGBD/rfQm78oT2jUzBRMB0GA1UdDgQWBBTdNygsyseQ91+ZNqEy/NXwLas3XzAfBgNVHSMEGDAWgBTdNygsyseQ91+ZNqEy/NXwLas3XzAPBgNVHRMBAf8EBTADAQH/MAoGCCqGSM49BAMCA0cAMEQCIHpWbXGNThx86AArMjwck1GhZ6/u0/2bJww15D9ppGs5AiBTQF2x8R5NaA8kG4IfUXpE7RbnvY+EE7XxrHtTsN4SqQ=="
    Const REVOKED_SERIAL As String = "584922BB7BA160EEEB1CD123B2B1CFEBE5525F9D"
    Const FINISHED_EVENTS As String = "SELECT COUNT(*) FROM IntegratedEvents WHERE EventID IN (52518, 52539)"

    ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "CertSchedulerTests_" & Guid.NewGuid().ToString("N"))
    ReadOnly m_objServer As SqlServerStandIn.TdsServer
    ReadOnly m_objScheduler As New CertScheduler.CScheduler

    Public Sub New()
        Directory.CreateDirectory(m_strDir)
        File.WriteAllText(Path.Combine(m_strDir, "ntlm"), "DOMAIN:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(m_strDir, "ntlm"))
        File.WriteAllText(Path.Combine(m_strDir, "status.txt"), REVOKED_SERIAL & vbLf)
        Environment.SetEnvironmentVariable("PSGCORESTREET_STATUS_FILE", Path.Combine(m_strDir, "status.txt"))
        Dim strRepo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        m_objServer = New SqlServerStandIn.TdsServer(0, Path.Combine(m_strDir, "data"), Path.Combine(strRepo, "008_CCServer", "schema"))
        m_objServer.Start()
        Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\"
        Registry.SetValue(KEY & "Database", "ServerName", "127.0.0.1," & m_objServer.Port)
        Registry.SetValue(KEY & "Database", "Database", "Velocity")
        Registry.SetValue(KEY & "Client", "ApplicationRole", New CommonVMO.Velocity().EncryptApplicationRole("secret"))

        Exec("INSERT INTO MiscProperties ([Name], [Value]) VALUES ('FICAMEnabled', '1')")
        Exec("INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value]) VALUES ('FRTCValidationOptions', 'PAKCertCheck', '1')")
        Exec("UPDATE PIVCertCheckingServiceConfig SET [Value] = '1' WHERE [Application] = 'FRTCValidationOptions' AND [Property] = 'CAKCertCheck'")
        ' user 1 holds a valid certificate and a disabled credential, user 2 a revoked certificate
        ' and an active credential, user 3 bytes that are no certificate and an active credential
        AddUser(1, "Valerie", Convert.FromBase64String(GOOD_CERT), 1)
        AddUser(2, "Ronald", Convert.FromBase64String(REVOKED_CERT), 0)
        AddUser(3, "Una", Text.Encoding.ASCII.GetBytes("no certificate here"), 0)
    End Sub

    Private Sub AddUser(intId As Integer, strName As String, bCert As Byte(), intDeactivated As Integer)
        Dim strHash As String = "", strError As String = ""
        VelocityCertCheck.CertCheck.GetSha256Hash(bCert, strHash, strError)
        Exec("INSERT INTO Users (HostUserId, FirstName, LastName) VALUES (@p0, @p1, 'Tester')", intId, strName)
        Exec("INSERT INTO UserCertificates (HostUserId, CertificateType, Certificate, SHA256, Uuid, ValidationProfileID) VALUES (@p0, 'PIVAuthenticationCert', @p1, @p2, @p3, 0)",
             intId, bCert, strHash, "uuid-" & intId)
        Exec("INSERT INTO UserCredentials (CredentialId, HostUserId, HostDescription, HostIsActivated, fDeactivated, HostExpirationDate) VALUES (@p0, @p1, 'PIV card', 1, @p2, '2099-01-01')",
             intId * 10 + 1, intId, intDeactivated)
    End Sub

    ''' <summary>Starts the scheduler with legacy config nodes, as 008 hands them on.</summary>
    Private Function StartScheduler(strApi As String, intMinutes As Integer, ByRef strError As String) As Boolean
        Dim doc As New XmlDocument
        doc.LoadXml("<c><certScheduler><checkIntervalMinutes>" & intMinutes & "</checkIntervalMinutes><invalidCertAction>disable</invalidCertAction>" &
                    "<validCertAction>enable</validCertAction><credentialDescriptions>piv</credentialDescriptions><textLog>true</textLog>" &
                    "<userCertType>piv</userCertType><certCheckApi>" & strApi & "</certCheckApi><certCheckType>ocsp</certCheckType>" &
                    "<evsatorLicense>unlicensed</evsatorLicense><evsatorOcspUrls>http://127.0.0.1:9/ocsp</evsatorOcspUrls>" &
                    "<certValidatorPath>" & AppDomain.CurrentDomain.BaseDirectory & "</certValidatorPath></certScheduler>" &
                    "<certCheck/><velocity><database>Velocity</database><sqlServer>127.0.0.1," & m_objServer.Port & "</sqlServer>" &
                    "<appRole>Velocity Users</appRole><appRolePassword plaintext=""true"">secret</appRolePassword></velocity></c>")
        Dim r As XmlNode = doc.DocumentElement
        Return m_objScheduler.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, r("certScheduler"), r("certCheck"), r("velocity"), strError)
    End Function

    Private Sub Exec(strSql As String, ParamArray arrValues() As Object)
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(strSql As String, ParamArray arrValues() As Object) As Object
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private ReadOnly Property ConnectionString As String
        Get
            Return "Server=127.0.0.1," & m_objServer.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"
        End Get
    End Property

    ''' <summary>Waits for the scheduler's worker thread to write what the query counts.</summary>
    Private Function WaitForCount(strSql As String, intExpected As Integer, Optional intSeconds As Integer = 60) As Integer
        Dim intCount As Integer
        For i As Integer = 1 To intSeconds * 4
            intCount = CInt(Scalar(strSql))
            If intCount >= intExpected Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Return intCount
    End Function

    ''' <summary>Whether credentials 11, 21 and 31 (users 1, 2, 3) are deactivated.</summary>
    Private Function Deactivated() As Boolean()
        Return {11, 21, 31}.Select(Function(id) CBool(Scalar("SELECT fDeactivated FROM UserCredentials WHERE CredentialId=@p0", id))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objScheduler.Shutdown()
        m_objServer.Stop()
    End Sub

    <Fact>
    Public Sub PassDisablesTheRevokedUserAndEnablesTheValidOne()
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 1, strError), strError)
        Assert.Equal(1, WaitForCount(FINISHED_EVENTS, 1))

        Assert.Equal({False, True, False}, Deactivated())
        Assert.Equal({"valid", "disabled"}, {CStr(Scalar("SELECT FICAMState FROM UserCertificates WHERE HostUserId=1")),
                                             CStr(Scalar("SELECT FICAMState FROM UserCertificates WHERE HostUserId=2"))})
        Dim S = Function(e As VelocityCertCheck.CertCheck.enCertStatus) VelocityCertCheck.CertCheck.GetCertStatusDbValue(e)
        Assert.Equal({S(VelocityCertCheck.CertCheck.enCertStatus.Valid), S(VelocityCertCheck.CertCheck.enCertStatus.Revoked), S(VelocityCertCheck.CertCheck.enCertStatus.Skipped)}, {CStr(Scalar("SELECT CertStatus FROM UserCertificates WHERE HostUserId=1")),
                                       CStr(Scalar("SELECT CertStatus FROM UserCertificates WHERE HostUserId=2")),
                                       CStr(Scalar("SELECT CertStatus FROM UserCertificates WHERE HostUserId=3"))})
        Assert.Equal("disable", Scalar("SELECT ActionTaken FROM FICAMValidationLog WHERE Uuid='uuid-2' AND Result='invalid'"))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationLog WHERE Uuid='uuid-3' AND Result='fail'")))
        Assert.Equal({"valid", "invalid"}, {CStr(Scalar("SELECT CertMsgType FROM PSGUserCredentialCertificateLog WHERE HostUserId=1")),
                                            CStr(Scalar("SELECT CertMsgType FROM PSGUserCredentialCertificateLog WHERE HostUserId=2"))})
        Assert.NotEqual("", CStr(Scalar("SELECT CheckCertError FROM PSGUserCredentialCertificateLog WHERE HostUserId=3")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52513")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52514")))
        ' Una's check, the last of the pass, fails, but the pass as a whole finished
        Assert.Equal({1, 0}, {CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52518")),
                              CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52539"))})
    End Sub

    <Fact>
    Public Sub PassWhoseProfileSkipsEveryCertificateIsReportedFinished()
        Exec("UPDATE PIVCertCheckingServiceConfig SET [Value] = '0' WHERE [Application] = 'FRTCValidationOptions' AND [Property] = 'PAKCertCheck'")
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 1, strError), strError)
        Assert.Equal(1, WaitForCount(FINISHED_EVENTS, 1))

        Assert.Equal(3, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationLog WHERE Description='Not checked due to profile'")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52518")))
    End Sub

    <Fact>
    Public Sub PassOutsideFicamModeActsOnTheCredentialsAndWritesNoFicamState()
        Exec("DELETE FROM MiscProperties WHERE [Name]='FICAMEnabled'")
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 1, strError), strError)
        ' outside FICAM mode only a pass whose checks all fail sends an event at its end
        Assert.Equal(3, WaitForCount("SELECT COUNT(*) FROM FICAMValidationConfigurationLog WHERE EndTime IS NOT NULL", 3))
        m_objScheduler.Shutdown()
        Assert.Equal(0, CInt(Scalar(FINISHED_EVENTS)))

        Assert.Equal({False, True, False}, Deactivated())
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM UserCertificates WHERE FICAMState <> ''")))
        Assert.Equal({"valid", "invalid"}, {CStr(Scalar("SELECT CertMsgType FROM PSGUserCredentialCertificateLog WHERE HostUserId=1")),
                                            CStr(Scalar("SELECT CertMsgType FROM PSGUserCredentialCertificateLog WHERE HostUserId=2"))})
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationLog WHERE Uuid='uuid-3' AND Result='fail'")))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID IN (52513, 52514)")))
    End Sub

    <Fact>
    Public Sub PassStopsTheBatchOfEachCertificateOfAUser()
        Dim bCert As Byte() = Convert.FromBase64String(REVOKED_CERT), strHash As String = "", strError As String = ""
        VelocityCertCheck.CertCheck.GetSha256Hash(bCert, strHash, strError)
        Exec("INSERT INTO UserCertificates (HostUserId, CertificateType, Certificate, SHA256, Uuid, ValidationProfileID) VALUES (1, 'PIVAuthenticationCert', @p0, @p1, 'uuid-1b', 0)", bCert, strHash)
        Assert.True(StartScheduler("corestreet", 1, strError), strError)
        Assert.Equal(1, WaitForCount(FINISHED_EVENTS, 1))

        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationConfigurationLog")))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationConfigurationLog WHERE EndTime IS NULL")))
    End Sub

    <Fact>
    Public Sub PassEnablesADisabledCredentialWithoutExpiryDate()
        Exec("UPDATE UserCredentials SET HostExpirationDate=NULL WHERE CredentialId=11")
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 1, strError), strError)
        Assert.Equal(1, WaitForCount(FINISHED_EVENTS, 1))

        Assert.Equal({False, True, False}, Deactivated())
    End Sub

    <Fact>
    Public Sub EvsatorWithoutLicenceFailsEachCheckAndChangesNoCredential()
        Dim strError As String = ""
        Assert.True(StartScheduler("evsator", 1, strError), strError)
        Assert.Equal(1, WaitForCount(FINISHED_EVENTS, 1))

        ' The two real certificates reach the licence check and fail there; Una's bytes are no certificate.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationLog WHERE Result='fail' AND Description LIKE '%Exception creating PIVCheckAPICore%'")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM UserCredentials WHERE fDeactivated=1")))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID IN (52513, 52514)")))
    End Sub

    <Fact>
    Public Sub NextPassWaitsForTheIntervalSinceTheLoggedStart()
        Dim dtLast As Date = Now.AddSeconds(-45)
        Exec("INSERT INTO FICAMValidationConfigurationLog (StartTime, [Type]) VALUES (@p0, 2)", dtLast)
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 1, strError), strError)
        Threading.Thread.Sleep(3000)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationConfigurationLog")))

        Assert.True(WaitForCount("SELECT COUNT(*) FROM FICAMValidationConfigurationLog", 2, 40) >= 2)
        Dim dtNext As Date = CDate(Scalar("SELECT MIN(StartTime) FROM FICAMValidationConfigurationLog WHERE FICAMValidationConfigurationID > 1"))
        Assert.InRange((dtNext - dtLast).TotalSeconds, 59.5, 75)
    End Sub

    <Fact>
    Public Sub StartReadsAMissingOCSPfailoverRowAsFalse()
        ' 021's save writes back only its own certCheckApi rows, so OCSPfailover may be gone
        Exec("DELETE FROM PIVCertCheckingServiceConfig WHERE [Application]='certCheckApi' AND [Property]='OCSPfailover'")
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 0, strError), strError)
    End Sub

    <Fact>
    Public Sub StartReadsANumericOCSPfailoverValue()
        Exec("UPDATE PIVCertCheckingServiceConfig SET [Value]='1' WHERE [Application]='certCheckApi' AND [Property]='OCSPfailover'")
        Dim strError As String = ""
        Assert.True(StartScheduler("evsator", 0, strError), strError)
    End Sub

    <Fact>
    Public Sub ShutdownStopsTheWorkerAndLogsStopped()
        Dim strError As String = ""
        Assert.True(StartScheduler("corestreet", 0, strError), strError)
        m_objScheduler.Shutdown()
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52511")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM IntegratedEvents WHERE EventID=52512")))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM FICAMValidationConfigurationLog")))
    End Sub
End Class
