Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Xunit

''' <summary>
''' Starts CListener as 008 does (on the SQL Server stand-in, Corestreet checks through CertValidator
''' and the PSGCorestreet stand-in) and plays the enrolment station over TCP.
''' </summary>
Public Class ListenerFixture
    Implements IDisposable

    Public Const Port As Integer = 19008
    Public Const CertCheckPort As Integer = 19041
    Public ReadOnly Listener As New EnrollmentListener.CListener
    Public ReadOnly RevokedFile As String
    Private ReadOnly m_objSql As SqlServerStandIn.TdsServer

    Public Sub New()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "EnrollmentListenerTests" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        File.WriteAllText(Path.Combine(strDir, "ntlm.txt"), "TESTS:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(strDir, "ntlm.txt"))
        RevokedFile = Path.Combine(strDir, "revoked.txt")
        File.WriteAllText(RevokedFile, "")
        Environment.SetEnvironmentVariable("PSGCORESTREET_STATUS_FILE", RevokedFile)

        Dim strBase As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strRepo As String = strBase
        While Not Directory.Exists(Path.Combine(strRepo, "008_CCServer"))
            strRepo = Path.GetDirectoryName(strRepo.TrimEnd(Path.DirectorySeparatorChar))
        End While
        m_objSql = New SqlServerStandIn.TdsServer(0, strDir, Path.Combine(strRepo, "008_CCServer", "schema"))
        m_objSql.Start()

        Dim doc As New XmlDocument
        doc.LoadXml("<config><enrollmentListenerConfig><ip>127.0.0.1</ip><port>" & Port & "</port><certCheckPort>" & CertCheckPort & "</certCheckPort>" &
                    "<certValidatorPath>" & strBase & "</certValidatorPath><enrollmentCertCheck>true</enrollmentCertCheck></enrollmentListenerConfig>" &
                    "<certCheckConfig><certCheckApi>corestreet</certCheckApi></certCheckConfig>" &
                    "<velocityConfig><sqlServer>127.0.0.1," & m_objSql.Port & "</sqlServer><database>Velocity</database><appRole>Velocity Users</appRole><appRolePassword>pw</appRolePassword></velocityConfig>" &
                    "<fascnUdfConfig><fascnUdfs><agencyCode udf=""1"" /><systemCode udf=""2"" /><credentialNumber udf=""3"" /></fascnUdfs></fascnUdfConfig>" &
                    "<uuidUdfConfig><uuidUdfs><uuid udf=""10"" /></uuidUdfs></uuidUdfConfig><pamConfig /></config>")
        Dim r As XmlNode = doc.DocumentElement
        Dim strError As String = ""
        If Not Listener.Start(VelConfig.CConfig.enCCServerMode._UNDEFINED_, r("enrollmentListenerConfig"), r("fascnUdfConfig"), r("velocityConfig"), r("certCheckConfig"), r("pamConfig"), r("uuidUdfConfig"), strError) Then
            Throw New Exception("CListener.Start failed: " & strError)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Shutdown()
        m_objSql.Stop()
    End Sub

    ''' <summary>A self-signed certificate with the given serial number, DER encoded.</summary>
    Public Shared Function MakeCert(lngSerial As Long) As Byte()
        Dim gen As New RsaKeyPairGenerator()
        gen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New SecureRandom(), 1024))
        Dim keys = gen.GenerateKeyPair()
        Dim certGen As New X509V3CertificateGenerator()
        Dim name As New X509Name("CN=Test " & lngSerial)
        certGen.SetSerialNumber(BigInteger.ValueOf(lngSerial))
        certGen.SetIssuerDN(name)
        certGen.SetSubjectDN(name)
        certGen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        certGen.SetNotAfter(DateTime.UtcNow.AddYears(1))
        certGen.SetPublicKey(keys.Public)
        Return certGen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", keys.Private)).GetEncoded()
    End Function

    ''' <summary>Connects, sends one message ending in chEnd, and reads until the next chEnd.</summary>
    Public Shared Function Exchange(intPort As Integer, strMessage As String, chEnd As Char) As String
        Using client As New TcpClient("127.0.0.1", intPort)
            client.ReceiveTimeout = 30000
            Dim stream = client.GetStream()
            Dim bOut = Encoding.UTF8.GetBytes(strMessage & chEnd)
            stream.Write(bOut, 0, bOut.Length)
            Return ReadMessage(stream, chEnd)
        End Using
    End Function

    Public Shared Function ReadMessage(stream As Stream, chEnd As Char) As String
        Dim ms As New MemoryStream
        Dim b As Integer = stream.ReadByte()
        While b >= 0 AndAlso b <> AscW(chEnd)
            ms.WriteByte(CByte(b))
            b = stream.ReadByte()
        End While
        Return Encoding.UTF8.GetString(ms.ToArray())
    End Function
End Class

Public Class EnrollmentListenerTests
    Implements IClassFixture(Of ListenerFixture)

    Private ReadOnly m_fx As ListenerFixture

    Public Sub New(fx As ListenerFixture)
        m_fx = fx
    End Sub

    Private Function ValidateCert(bCert As Byte()) As XmlElement
        Dim strReply = ListenerFixture.Exchange(ListenerFixture.Port, "<ValidateCertification><FirstName>Ann</FirstName><LastName>Lee</LastName><PIVAuthCertificate>" &
                                                Convert.ToBase64String(bCert) & "</PIVAuthCertificate></ValidateCertification>", Chr(0))
        Dim doc As New XmlDocument
        doc.LoadXml(strReply)
        Return doc.DocumentElement
    End Function

    <Fact>
    Public Sub ValidateCertification_GoodAndRevokedCerts()
        Dim bGood = ListenerFixture.MakeCert(1001)
        Dim bRevoked = ListenerFixture.MakeCert(1002)
        File.WriteAllText(m_fx.RevokedFile, "03EA" & vbLf)

        Assert.Equal("csValid", ValidateCert(bGood)("PivCertStatus").InnerText)
        Assert.Equal("csInvalid", ValidateCert(bRevoked)("PivCertStatus").InnerText)
    End Sub

    <Fact>
    Public Sub XmlCertCheck_AnswersOnCertCheckPort()
        Dim strReply = ListenerFixture.Exchange(ListenerFixture.CertCheckPort, "<x name=""checkCert"">" & Convert.ToBase64String(ListenerFixture.MakeCert(1003)) & "</x>", Chr(1))

        Assert.StartsWith("<result certMessageType=""valid"">", strReply)
    End Sub

    <Fact>
    Public Sub NornetroTransaction_ReachesConnectedClients_FilteredByMessageNumber()
        Using client As New TcpClient("127.0.0.1", ListenerFixture.Port)
            client.ReceiveTimeout = 30000
            Threading.Thread.Sleep(500)
            Dim strError As String = ""
            Assert.True(m_fx.Listener.SendTransaction(New EnrollmentListener.CListener.CNornetroTransactionData("127.0.0.1", 2001, "<msg><messageNumber>9999</messageNumber></msg>"), strError), strError)
            Assert.True(m_fx.Listener.SendTransaction(New EnrollmentListener.CListener.CNornetroTransactionData("127.0.0.1", 2001, "<msg><messageNumber>2006</messageNumber></msg>"), strError), strError)

            Dim doc As New XmlDocument
            doc.LoadXml(ListenerFixture.ReadMessage(client.GetStream(), Chr(0)))
            Assert.Equal("NornetroTransaction", doc.DocumentElement.Name)
            Assert.Contains("<messageNumber>2006</messageNumber>", doc.DocumentElement.InnerText)
        End Using
    End Sub
End Class
