Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Runs the SQL Server stand-in with the Velocity schema of 008, points the registry and the
''' velocity config section at it, and starts CEnroller the way 008 does.
''' </summary>
Public Class EnrollerFixture
    Implements IDisposable

    Public Const CERT As String = "MIIBgDCCASegAwIBAgIUdJ8DaVxZRuRB1uHLr1eShJxTQUMwCgYIKoZIzj0EAwIwFjEUMBIGA1UEAwwLVGVzdCBIb2xkZXIwHhcNMjYxMjE0MjMxMjIwWhcNMzYxMjExMjMxMjIwWjAWMRQwEgYDVQQDDAtUZXN0IEhvbGRlcjBZMBMGByqGSM49AgEGCCqGSM49AwEHA0IABOBkQPQDJwxziSA2JHtsH21sf9Z8rUVtM55R9UwFmov4NkMKGZQuGYv9VEJXxIv4L2rqHZ9mp+qzsi1NYNd/CZ6jUzBRMB0GA1UdDgQWBBQ3gtOHW7hMPmlCuD41ATPMkr/E/jAfBgNVHSMEGDAWgBQ3gtOHW7hMPmlCuD41ATPMkr/E/jAPBgNVHRMBAf8EBTADAQH/MAoGCCqGSM49BAMCA0cAMEQCIHkn263T/OMe6YKY821r/6BftDbevMvhZmHH424lIPaWAiAjrJV46hh3AyX1UFbtwx0O2A5bmJoE/u6CitQr0NBnfg=="
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "AlveZaTests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As SqlServerStandIn.TdsServer
    Public ReadOnly Enroller As New AlveZa.CEnroller
    Public ReadOnly StartError As String = ""

    Public Sub New()
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "ntlm"), "DOMAIN:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(Dir, "ntlm"))
        Dim strRepo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(Dir, "data"), Path.Combine(strRepo, "008_CCServer", "schema"))
        Server.Start()
        Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\"
        Registry.SetValue(KEY & "Database", "ServerName", "127.0.0.1," & Server.Port)
        Registry.SetValue(KEY & "Database", "Database", "Velocity")
        Registry.SetValue(KEY & "Client", "ApplicationRole", "")
        Exec("INSERT INTO CredentialTemplates (CredentialTemplateId, HostDescription) VALUES (7, 'PIV badge')")
        Exec("INSERT INTO PersonGroups (PersonGroupID, GroupName) VALUES (3, 'Visitors')")

        Dim doc As New XmlDocument
        doc.LoadXml("<c><app><credentialTemplateId>7</credentialTemplateId><pivICredentialTemplateId>7</pivICredentialTemplateId><newUserPersonGroup>Visitors</newUserPersonGroup></app>" &
                    "<fascn><fascnUdfs><agencyCode udf=""4""/><systemCode udf=""2""/><credentialNumber udf=""3""/></fascnUdfs></fascn>" &
                    "<uuid><uuidUdfs><uuid udf=""9""/></uuidUdfs></uuid>" &
                    "<velocity><database>Velocity</database><sqlServer>127.0.0.1," & Server.Port & "</sqlServer></velocity>" &
                    "<certCheck><checkPivCert>false</checkPivCert></certCheck></c>")
        Dim r As XmlNode = doc.DocumentElement
        Enroller.Start(r("app"), r("fascn"), r("velocity"), r("certCheck"), Nothing, r("uuid"), StartError)
    End Sub

    Public Sub Exec(strSql As String)
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(strSql, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(strSql As String, ParamArray arrValues() As Object) As Object
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Server=127.0.0.1," & Server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"
        End Get
    End Property

    Public Shared Function NornetroXml(intMessage As Integer, strAgency As String, strSystem As String, strCredNumber As String, strName As String, Optional strExtra As String = "") As String
        Return "<nornetro><messageNumber>" & intMessage & "</messageNumber><readerIP>127.0.0.1</readerIP>" & strExtra &
               "<fascn><agencyCode>" & strAgency & "</agencyCode><systemCode>" & strSystem & "</systemCode><credentialNumber>" & strCredNumber & "</credentialNumber></fascn>" &
               "<printedInfo><name>" & strName & "</name></printedInfo><authCert>" & CERT & "</authCert></nornetro>"
    End Function

    ''' <summary>Sends the card twice through CEnroller and waits until the second is matched.</summary>
    Public Function SendTwiceAndWaitForMatch(strXml As String) As Boolean
        Dim evMatched As New Threading.ManualResetEvent(False)
        Dim strError As String = ""
        Dim h As AlveZa.CEnroller.NornetroUserAlreadyRegisteredEventHandler = Sub(ip, name, id) evMatched.Set()
        AddHandler Enroller.NornetroUserAlreadyRegistered, h
        Try
            Dim intUsers As Integer = CInt(Scalar("SELECT COUNT(*) FROM Users"))
            Assert.True(Enroller.ProcessTransaction(New AlveZa.CEnroller.CNornetroTransactionData("127.0.0.1", 4001, strXml), strError), strError)
            WaitForCount("SELECT COUNT(*) FROM Users", intUsers + 1)
            Assert.True(Enroller.ProcessTransaction(New AlveZa.CEnroller.CNornetroTransactionData("127.0.0.1", 4001, strXml), strError), strError)
            Return evMatched.WaitOne(15000)
        Finally
            RemoveHandler Enroller.NornetroUserAlreadyRegistered, h
        End Try
    End Function

    ''' <summary>Waits for the enroller's worker thread to write what the query counts.</summary>
    Public Function WaitForCount(strSql As String, intExpected As Integer, ParamArray arrValues() As Object) As Integer
        Dim intCount As Integer
        For i As Integer = 1 To 60
            intCount = CInt(Scalar(strSql, arrValues))
            If intCount >= intExpected Then Exit For
            Threading.Thread.Sleep(250)
        Next
        Return intCount
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Enroller.Shutdown()
        Server.Stop()
    End Sub
End Class

Public Class EnrollerTests
    Implements IClassFixture(Of EnrollerFixture)

    Private ReadOnly m_fx As EnrollerFixture

    Public Sub New(fx As EnrollerFixture)
        m_fx = fx
    End Sub

    <Fact>
    Public Sub NewCardHolderIsAddedWithUdfsCredentialAndCertificate()
        Assert.Equal("", m_fx.StartError)
        Dim strError As String = ""
        Dim objTrans As New AlveZa.CEnroller.CNornetroTransactionData("127.0.0.1", 4001, EnrollerFixture.NornetroXml(2006, "1111", "0001", "123456", "Doe, Jane"))
        Assert.True(m_fx.Enroller.ProcessTransaction(objTrans, strError), strError)

        Assert.Equal(1, m_fx.WaitForCount("SELECT COUNT(*) FROM Users u JOIN UserCredentials c ON c.HostUserId=u.HostUserId WHERE u.LastName='Doe' AND u.FirstName='Jane' AND c.HostDescription='PIV badge'", 1))
        Dim intUser As Integer = CInt(m_fx.Scalar("SELECT HostUserId FROM Users WHERE LastName='Doe'"))
        Assert.Equal("123456", m_fx.Scalar("SELECT Value FROM UserDefinedFields WHERE FieldNo=3 AND UserID=@p0", intUser))
        Assert.Equal(1, m_fx.WaitForCount("SELECT COUNT(*) FROM UserCertificates WHERE HostUserId=@p0", 1, intUser))
    End Sub

    ''' <summary>The card's printed expiry goes to UDF 1, the default outside DB mode, after the certificate's expiry.</summary>
    <Fact>
    Public Sub NewCardHolderGetsThePrintedExpiryOfTheCard()
        Dim strXml As String = "<nornetro><messageNumber>2006</messageNumber><readerIP>127.0.0.1</readerIP>" &
            "<fascn><agencyCode>5555</agencyCode><systemCode>0005</systemCode><credentialNumber>555555</credentialNumber></fascn>" &
            "<printedInfo><name>Pia Printed</name><expirationDate>2030-12-31</expirationDate></printedInfo><authCert>" & EnrollerFixture.CERT & "</authCert></nornetro>"
        Dim strError As String = ""
        Assert.True(m_fx.Enroller.ProcessTransaction(New AlveZa.CEnroller.CNornetroTransactionData("127.0.0.1", 4001, strXml), strError), strError)

        Assert.Equal(1, m_fx.WaitForCount("SELECT COUNT(*) FROM Users u JOIN UserCredentials c ON c.HostUserId=u.HostUserId WHERE u.LastName='Printed'", 1))
        Dim intUser As Integer = CInt(m_fx.Scalar("SELECT HostUserId FROM Users WHERE LastName='Printed'"))
        Assert.Equal("2030-12-31", m_fx.Scalar("SELECT Value FROM UserDefinedFields WHERE FieldNo=1 AND UserID=@p0", intUser))
    End Sub

    <Fact>
    Public Sub SameCardAgainIsMatchedAndNotAddedTwice()
        Assert.True(m_fx.SendTwiceAndWaitForMatch(EnrollerFixture.NornetroXml(2010, "2222", "0002", "222222", "Rita Roe")))
        Assert.Equal(1, CInt(m_fx.Scalar("SELECT COUNT(*) FROM Users WHERE LastName='Roe'")))
    End Sub

    <Fact>
    Public Sub PivICardIsMatchedByItsUuidUdf()
        Dim strGuid As String = "<guid>" & Convert.ToBase64String(Guid.NewGuid().ToByteArray()) & "</guid>"
        Assert.True(m_fx.SendTwiceAndWaitForMatch(EnrollerFixture.NornetroXml(2006, "9999", "9999", "999999", "Ivan Pivi", strGuid)))
        Assert.Equal(1, CInt(m_fx.Scalar("SELECT COUNT(*) FROM Users WHERE LastName='Pivi'")))
        Assert.Equal(1, CInt(m_fx.Scalar("SELECT COUNT(*) FROM UserDefinedFields WHERE FieldNo=9 AND Value<>''")))
    End Sub

    <Fact>
    Public Sub DalrivexTransactionWithAccessGrantedEnrolsTheHolder()
        Dim strError As String = ""
        Dim strXml As String = EnrollerFixture.NornetroXml(2006, "3333", "0003", "333333", "Dale Vex", "<accessGranted>true</accessGranted>")
        Assert.True(m_fx.Enroller.ProcessDalrivexTransaction(New AlveZa.CEnroller.CDalrivexTransactionData("127.0.0.1", 4002, strXml), strError), strError)
        Assert.Equal(1, m_fx.WaitForCount("SELECT COUNT(*) FROM Users WHERE LastName='Vex'", 1))
    End Sub

    <Fact>
    Public Sub FilteredOutMessageNumberChangesNothing()
        Dim strError As String = ""
        Dim strXml As String = EnrollerFixture.NornetroXml(2001, "4444", "0004", "444444", "Paul Poe")
        Assert.True(m_fx.Enroller.ProcessTransaction(New AlveZa.CEnroller.CNornetroTransactionData("127.0.0.1", 4001, strXml), strError), strError)
        Threading.Thread.Sleep(2000)
        Assert.Equal(0, CInt(m_fx.Scalar("SELECT COUNT(*) FROM Users WHERE LastName='Poe'")))
    End Sub

    <Fact>
    Public Sub TransactionWithoutFascnEnrolsNobody()
        Dim strError As String = ""
        Dim strXml As String = "<nornetro><messageNumber>2006</messageNumber><readerIP>127.0.0.1</readerIP><printedInfo><name>Nora Nofascn</name></printedInfo><authCert>" & EnrollerFixture.CERT & "</authCert></nornetro>"
        Assert.True(m_fx.Enroller.ProcessTransaction(New AlveZa.CEnroller.CNornetroTransactionData("127.0.0.1", 4001, strXml), strError), strError)
        Threading.Thread.Sleep(2000)
        Assert.Equal(0, CInt(m_fx.Scalar("SELECT COUNT(*) FROM Users WHERE LastName='Nofascn'")))
    End Sub

    ''' <summary>A new setting goes to the database the connection names, where it is read back.</summary>
    <Fact>
    Public Sub NewSettingIsStoredInTheConfiguredDatabase()
        m_fx.Exec("CREATE DATABASE VelocityTwo")
        Dim strConn As String = m_fx.ConnectionString.Replace("Database=Velocity;", "Database=VelocityTwo;")
        Using conn As New SqlConnection(strConn), cmd As New SqlCommand("CREATE TABLE PIVCertCheckingServiceConfig ([Application] nvarchar(64), [Property] nvarchar(64), [Value] nvarchar(4000))", conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim db As New AlveZa.EnrollmentDatabase(strConn, "", "", "VelocityTwo", "127.0.0.1," & m_fx.Server.Port, 7, 7)
        db.SetPIVCertCheckSetting("UnattendedAlveZa", "newUserPersonGroup", "Visitors")
        Assert.Equal("Visitors", db.GetPIVCertCheckSetting("UnattendedAlveZa", "newUserPersonGroup"))
        Assert.Equal(0, CInt(m_fx.Scalar("SELECT COUNT(*) FROM PIVCertCheckingServiceConfig WHERE [Application]='UnattendedAlveZa'")))
    End Sub

    <Fact>
    Public Sub VelocitySectionRoundTripsWithTheAppRolePasswordEncrypted()
        Dim doc As New XmlDocument
        doc.LoadXml("<velocity/>")
        Dim strError As String = ""
        Assert.True(AlveZa.CConfig.SaveVelocityDbConfig(doc.DocumentElement, "Velocity", "127.0.0.1,1433", "Velocity Users", "s3cret", strError), strError)
        Assert.NotEqual("s3cret", doc.DocumentElement("appRolePassword").InnerText)

        Dim strDb As String = "", strServer As String = "", strRole As String = "", strPassword As String = ""
        AlveZa.CConfig.LoadVelocityDbConfig(doc.DocumentElement, strDb, strServer, strRole, strPassword, strError)
        Assert.Equal("", strError)
        Assert.Equal({"Velocity", "127.0.0.1,1433", "Velocity Users", "s3cret"}, {strDb, strServer, strRole, strPassword})
    End Sub

    <Fact>
    Public Sub AppRolePasswordThatDoesNotDecryptIsReportedAndAnEmptyOneIsKept()
        Dim doc As New XmlDocument
        doc.LoadXml("<velocity><sqlServer>127.0.0.1</sqlServer><appRolePassword>s3cret</appRolePassword></velocity>")
        Dim strDb As String = "", strServer As String = "", strRole As String = "", strPassword As String = "", strError As String = ""
        AlveZa.CConfig.LoadVelocityDbConfig(doc.DocumentElement, strDb, strServer, strRole, strPassword, strError)
        Assert.Contains("Error decrypting string value for var 'appRolePassword'", strError)

        doc.DocumentElement("appRolePassword").InnerText = ""
        AlveZa.CConfig.LoadVelocityDbConfig(doc.DocumentElement, strDb, strServer, strRole, strPassword, strError)
        Assert.Equal("", strError)
        Assert.Equal({"127.0.0.1", ""}, {strServer, strPassword})
    End Sub
End Class
