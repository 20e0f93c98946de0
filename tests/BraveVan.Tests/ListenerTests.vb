Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports TorriBex.Data.Certificates
Imports TorriBex.Messaging
Imports TorriBex.Messaging.RalleTix2

''' <summary>
''' Starts BraveVan.CListener as 008 does (XML mode, the braveVanConfig, certCheckConfig and velocityConfig
''' sections), on the SQL Server stand-in, with the Corestreet check through CertValidator.dll and the
''' PSGCorestreet stand-in, whose status file lists the revoked certificate.
''' </summary>
Public Class ListenerFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "BraveVanTests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As SqlServerStandIn.TdsServer
    Public ReadOnly Listener As New BraveVan.CListener
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly CertCheckPort As Integer = FreePort()
    Public ReadOnly StartError As String = ""
    Public ReadOnly Messages As New BlockingCollection(Of String)
    Public ReadOnly GoodCert As Byte() = MakeCert("CN=Good Reader", 1001)
    Public ReadOnly RevokedCert As Byte() = MakeCert("CN=Revoked Reader", 1002)
    Public Const EARLIER_RUN_LINE As String = "A line that an earlier run wrote"

    Public Sub New()
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "BraveVanLog.txt"), EARLIER_RUN_LINE & vbCrLf)
        File.WriteAllText(Path.Combine(Dir, "ntlm"), "DOMAIN:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(Dir, "ntlm"))
        File.WriteAllText(Path.Combine(Dir, "revoked.txt"), New System.Security.Cryptography.X509Certificates.X509Certificate2(RevokedCert).Thumbprint & vbLf)
        Environment.SetEnvironmentVariable("PSGCORESTREET_STATUS_FILE", Path.Combine(Dir, "revoked.txt"))
        Dim strRepo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(Dir, "data"), Path.Combine(strRepo, "008_CCServer", "schema"))
        Server.Start()
        Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"
        Registry.SetValue(KEY, "ServerName", "127.0.0.1," & Server.Port)
        Registry.SetValue(KEY, "Database", "Velocity")

        Dim doc As New XmlDocument
        doc.LoadXml("<config><braveVanConfig><ip>127.0.0.1</ip><listenAllIps>false</listenAllIps><port>" & Port & "</port>" &
                    "<certCheckPort>" & CertCheckPort & "</certCheckPort><debugFilePath>" & Dir & "</debugFilePath>" &
                    "<certValidatorPath>" & AppDomain.CurrentDomain.BaseDirectory & "</certValidatorPath></braveVanConfig>" &
                    "<certCheckConfig><certCheckApi>corestreet</certCheckApi></certCheckConfig>" &
                    "<velocityConfig><sqlServer>127.0.0.1," & Server.Port & "</sqlServer><database>Velocity</database><appRole>Velocity Users</appRole>" &
                    "<appRolePassword encrypted=""true"">secret</appRolePassword></velocityConfig></config>")
        AddHandler Listener.DalrivexMessage, Sub(ip, port, msg) Messages.Add(ip & "|" & msg)
        Dim r As XmlNode = doc.DocumentElement
        Listener.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, r("braveVanConfig"), r("certCheckConfig"), r("velocityConfig"), StartError)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Shared Function MakeCert(strSubject As String, lngSerial As Long) As Byte()
        Dim gen As New RsaKeyPairGenerator
        gen.Init(New KeyGenerationParameters(New SecureRandom, 1024))
        Dim keys As AsymmetricCipherKeyPair = gen.GenerateKeyPair()
        Dim certGen As New X509V3CertificateGenerator
        certGen.SetSerialNumber(BigInteger.ValueOf(lngSerial))
        certGen.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name(strSubject))
        certGen.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name(strSubject))
        certGen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        certGen.SetNotAfter(DateTime.UtcNow.AddDays(30))
        certGen.SetPublicKey(keys.Public)
        Return certGen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", keys.Private)).GetEncoded()
    End Function

    ''' <summary>Plays the DalriVex reader: one connection for each request, the answer read to its end.</summary>
    Public Function Exchange(bRequest As Byte()) As Byte()
        Using client As New TcpClient
            client.Connect(IPAddress.Loopback, CertCheckPort)
            client.ReceiveTimeout = 10000
            Dim ns As NetworkStream = client.GetStream()
            ns.Write(bRequest, 0, bRequest.Length)
            Dim ms As New MemoryStream
            Dim buf(4095) As Byte
            Dim n As Integer = ns.Read(buf, 0, buf.Length)
            While n > 0
                ms.Write(buf, 0, n)
                n = ns.Read(buf, 0, buf.Length)
            End While
            Return ms.ToArray()
        End Using
    End Function

    Public Function Send(msg As ProtocolMessage, strReader As String) As ProtocolMessage
        msg.SenderId = New TorriBex.Net.MacAddress(strReader)
        Return RalleTix2Parser.Parse(Exchange(RalleTix2Writer.Write(msg)))
    End Function

    Public Shared Function Result(msg As ProtocolMessage) As CertificateValidationResult
        Dim eResult As CertificateValidationResult
        MessageBuilder.ParseSendCertificateValidationResult(msg, eResult, Nothing, Nothing)
        Return eResult
    End Function

    Public Sub SendTransaction(strText As String)
        Using client As New TcpClient
            client.Connect(IPAddress.Loopback, Port)
            Dim b As Byte() = Text.Encoding.ASCII.GetBytes(strText & Chr(1))
            client.GetStream().Write(b, 0, b.Length)
            Threading.Thread.Sleep(300)
        End Using
    End Sub

    Public Function Scalar(strSql As String) As Object
        Using conn As New SqlConnection("Server=127.0.0.1," & Server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"), cmd As New SqlCommand(strSql, conn)
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Shutdown()
        Server.Stop()
    End Sub
End Class

Public Class ListenerTests
    Implements IClassFixture(Of ListenerFixture)

    Private ReadOnly m_fx As ListenerFixture

    Public Sub New(fx As ListenerFixture)
        m_fx = fx
        Assert.Equal("", fx.StartError)
    End Sub

    <Fact>
    Public Sub StartKeepsTheLogOfAnEarlierRun()
        Assert.StartsWith(ListenerFixture.EARLIER_RUN_LINE, File.ReadAllText(Path.Combine(m_fx.Dir, "BraveVanLog.txt")))
    End Sub

    <Fact>
    Public Sub XmlTransactionIsRaisedWithItsDateTime()
        m_fx.SendTransaction("<dalrivex><readerIP>127.0.0.1</readerIP><accessGranted>true</accessGranted></dalrivex>")
        Dim strMsg As String = Nothing
        Assert.True(m_fx.Messages.TryTake(strMsg, 10000))
        Dim doc As New XmlDocument
        doc.LoadXml(Split(strMsg, "|", 2)(1))
        Assert.Equal("127.0.0.1", Split(strMsg, "|")(0))
        Assert.Equal("braveVanDateTime", doc.DocumentElement.FirstChild.Name)
        Assert.Equal("true", doc.DocumentElement("accessGranted").InnerText)
    End Sub

    <Fact>
    Public Sub TransactionThatIsNotXmlIsDroppedAndTheListenerGoesOn()
        m_fx.SendTransaction("this is not xml")
        m_fx.SendTransaction("<other/>")
        m_fx.SendTransaction("<dalrivex><accessGranted>false</accessGranted></dalrivex>")
        Dim strMsg As String = Nothing
        Assert.True(m_fx.Messages.TryTake(strMsg, 10000))
        Assert.Contains("<accessGranted>false</accessGranted>", strMsg)
        Assert.False(m_fx.Messages.TryTake(strMsg, 500))
    End Sub

    Private Function CheckCert(bCert As Byte(), strReader As String) As CertificateValidationResult
        Dim msgBegin As ProtocolMessage = m_fx.Send(MessageBuilder.BeginCertificateValidation(0, bCert, 30), strReader)
        Assert.Equal(0UI, msgBegin.MessageId)
        Dim eResult As CertificateValidationResult = CertificateValidationResult.ServerProcessingMessage
        For i As Integer = 1 To 50
            eResult = ListenerFixture.Result(m_fx.Send(MessageBuilder.GetCertificateValidationResult(), strReader))
            If eResult <> CertificateValidationResult.ServerProcessingMessage Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Equal(CertificateValidationResult.None, ListenerFixture.Result(m_fx.Send(MessageBuilder.EndCertificateValidation(), strReader)))
        Return eResult
    End Function

    <Fact>
    Public Sub CertCheckAnswersValidForAGoodCertAndInvalidForARevokedOne()
        Assert.Equal(CertificateValidationResult.ValidCertificate, CheckCert(m_fx.GoodCert, "02:00:00:00:00:01"))
        Assert.Equal(CertificateValidationResult.InvalidCertificate, CheckCert(m_fx.RevokedCert, "02:00:00:00:00:02"))

        Assert.Equal(CertSdk.CCertCheckEvent.VALID_CERT_EVENT, CInt(m_fx.Scalar("SELECT EventID FROM IntegratedEvents WHERE P2 = 'CN=Good Reader'")))
        Assert.Equal(CertSdk.CCertCheckEvent.INVALID_CERT_EVENT, CInt(m_fx.Scalar("SELECT EventID FROM IntegratedEvents WHERE P2 = 'CN=Revoked Reader'")))
        Dim strLog As String = File.ReadAllText(Path.Combine(m_fx.Dir, "DalrivexCertCheckLog.txt"))
        Assert.Contains("Sending ValidCert result to reader with ID '02:00:00:00:00:01'", strLog)
        Assert.Contains("Sending InvalidCert result to reader with ID '02:00:00:00:00:02'", strLog)
    End Sub
End Class
