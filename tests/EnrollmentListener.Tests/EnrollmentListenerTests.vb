Imports System.Data
Imports System.Data.SqlClient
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

        RunOnDatabaseFile("INSERT INTO CredentialTemplates (CredentialTemplateId, HostDescription) VALUES (7, 'PIV badge')")

        Dim doc As New XmlDocument
        doc.LoadXml("<config><enrollmentListenerConfig><ip>127.0.0.1</ip><port>" & Port & "</port><certCheckPort>" & CertCheckPort & "</certCheckPort>" &
                    "<certValidatorPath>" & strBase & "</certValidatorPath><enrollmentCertCheck>true</enrollmentCertCheck></enrollmentListenerConfig>" &
                    "<certCheckConfig><certCheckApi>corestreet</certCheckApi></certCheckConfig>" &
                    "<velocityConfig><sqlServer>127.0.0.1," & m_objSql.Port & "</sqlServer><database>Velocity</database><appRole>Velocity Users</appRole><appRolePassword>" & AlveZa.CConfig.EncryptString("pw", "") & "</appRolePassword></velocityConfig>" &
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
    Public Shared Function MakeCert(lngSerial As Long, Optional ByRef keys As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair = Nothing) As Byte()
        Dim gen As New RsaKeyPairGenerator()
        gen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New SecureRandom(), 1024))
        keys = gen.GenerateKeyPair()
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

    ''' <summary>Runs SQL on the stand-in's Velocity database, with the values as its parameters @p0, @p1, ..., and returns the rows.</summary>
    Public Function Query(strSql As String, ParamArray arrValues() As Object) As DataTable
        Dim tbl As New DataTable
        Using conn As New SqlConnection("Server=127.0.0.1," & m_objSql.Port & ";Database=Velocity;Trusted_Connection=yes;Pooling=False"), cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            conn.Open()
            tbl.Load(cmd.ExecuteReader())
        End Using
        Return tbl
    End Function

    ''' <summary>Runs SQLite statements on the stand-in's Velocity file, for what T-SQL batches can't carry.</summary>
    ''' <summary>The FICAM validation log finds the server in the registry (Mono's registry is shared by the machine, so it is set just before use).</summary>
    Public Sub SetVelocityRegistryKey()
        Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"
        Microsoft.Win32.Registry.SetValue(KEY, "ServerName", "127.0.0.1," & m_objSql.Port)
        Microsoft.Win32.Registry.SetValue(KEY, "Database", "Velocity")
        Microsoft.Win32.Registry.SetValue(KEY, "SQLServerStartTimout", "15")
    End Sub

    Public Sub RunOnDatabaseFile(strSql As String)
        SyncLock m_objSql.Dbs.Lock
            Using cmd = m_objSql.Dbs.Get("Velocity").CreateCommand()
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    ''' <summary>Sends one request to the enrolment port and parses the reply.</summary>
    Public Shared Function Request(strXml As String) As XmlElement
        Dim doc As New XmlDocument
        doc.LoadXml(Exchange(Port, strXml, Chr(0)))
        Return doc.DocumentElement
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
    Public Sub Enrollment_CreatesUserOnce_MatchedByFascnUdfs()
        Dim bPiv = ListenerFixture.MakeCert(2001)
        Dim bCard = ListenerFixture.MakeCert(2002)
        Dim msPhoto As New MemoryStream
        Using bmp As New Drawing.Bitmap(8, 8)
            bmp.Save(msPhoto, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim strRequest = "<Enrollment><FirstName>Eve</FirstName><LastName>Ray</LastName><Agency>1234</Agency><SystemCode>5678</SystemCode><CredentialNo>424242</CredentialNo>" &
            "<Affiliation1 fieldNo=""5"">Staff</Affiliation1><PIVAuthCertificate>" & Convert.ToBase64String(bPiv) & "</PIVAuthCertificate><CardAuthCertificate>" & Convert.ToBase64String(bCard) &
            "</CardAuthCertificate><PersonImage>" & Convert.ToBase64String(msPhoto.ToArray()) & "</PersonImage><ValidateCertificate>true</ValidateCertificate><CredentialTemplate>7</CredentialTemplate></Enrollment>"

        Dim reply = ListenerFixture.Request(strRequest)
        Assert.True(reply("Enrolled").InnerText = "true", reply("Message").InnerText)
        Assert.Equal("Passed", reply("PivCertStatus").InnerText)
        Assert.Equal("Passed", reply("CardCertStatus").InnerText)
        Dim users = m_fx.Query("SELECT HostUserId, PhotoID FROM Users WHERE LastName='Ray'")
        Assert.Equal(1, users.Rows.Count)
        Dim objId As Object = users.Rows(0)("HostUserId")
        Assert.Equal("1234|5678|424242|Staff", String.Join("|", m_fx.Query("SELECT Value FROM UserDefinedFields WHERE UserID=@p0 ORDER BY FieldNo", objId).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString())))
        Assert.Equal(2, m_fx.Query("SELECT * FROM UserCertificates WHERE HostUserId=@p0", objId).Rows.Count)
        Assert.Equal(1, m_fx.Query("SELECT * FROM UserImages WHERE UserImageId=@p0", users.Rows(0)("PhotoID")).Rows.Count)
        Assert.Equal("PIV badge", m_fx.Query("SELECT HostDescription FROM UserCredentials WHERE HostUserId=@p0", objId).Rows(0)(0))
        Assert.True(m_fx.Query("SELECT * FROM IntegratedEvents").Rows.Count > 0)

        reply = ListenerFixture.Request(strRequest)
        Assert.Equal("false", reply("Enrolled").InnerText)
        Assert.Equal(1, m_fx.Query("SELECT * FROM Users WHERE LastName='Ray'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Enrollment_PivIUser_MatchedByUuidUdf()
        Dim strRequest = "<Enrollment><FirstName>Ivo</FirstName><LastName>Piv</LastName><Agency>9999</Agency><SystemCode>9999</SystemCode><CredentialNo>999999</CredentialNo>" &
            "<GUID>" & Convert.ToBase64String(New Byte() {&HA1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}) & "</GUID><PIVAuthCertificate>" & Convert.ToBase64String(ListenerFixture.MakeCert(2101)) &
            "</PIVAuthCertificate><PivICredentialTemplate>7</PivICredentialTemplate></Enrollment>"

        Dim reply = ListenerFixture.Request(strRequest)
        Assert.True(reply("Enrolled").InnerText = "true", reply("Message").InnerText)
        Assert.Equal("a102030405060708090a0b0c0d0e0f10", m_fx.Query("SELECT Value FROM UserDefinedFields u JOIN Users s ON s.HostUserId = u.UserID WHERE s.LastName = 'Piv' AND u.FieldNo = 10").Rows(0)(0))

        reply = ListenerFixture.Request(strRequest)
        Assert.Equal("false", reply("Enrolled").InnerText)
        Assert.Equal(1, m_fx.Query("SELECT * FROM Users WHERE LastName='Piv'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Enrollment_WithoutCertificate_IsRefusedAndCreatesNoUser()
        Dim reply = ListenerFixture.Request("<Enrollment><FirstName>Nia</FirstName><LastName>Nocert</LastName><Agency>4444</Agency><SystemCode>5555</SystemCode><CredentialNo>666666</CredentialNo></Enrollment>")

        Assert.Equal("false", reply("Enrolled").InnerText)
        Assert.Contains("PIV cert data and Card cert data are both NULL", reply("Message").InnerText)
        Assert.Equal(0, m_fx.Query("SELECT * FROM Users WHERE LastName='Nocert'").Rows.Count)
    End Sub

    <Fact>
    Public Sub UpdateCerts_ReplacesTheUsersCertificateRows()
        Dim strPerson = "<FirstName>Uma</FirstName><LastName>Upd</LastName><Agency>1111</Agency><SystemCode>2222</SystemCode><CredentialNo>333333</CredentialNo>"
        Dim bNew = ListenerFixture.MakeCert(2202)
        Assert.Equal("true", ListenerFixture.Request("<Enrollment>" & strPerson & "<PIVAuthCertificate>" & Convert.ToBase64String(ListenerFixture.MakeCert(2201)) & "</PIVAuthCertificate></Enrollment>")("Enrolled").InnerText)

        Dim reply = ListenerFixture.Request("<UpdateCerts>" & strPerson & "<PIVAuthCertificate>" & Convert.ToBase64String(bNew) & "</PIVAuthCertificate></UpdateCerts>")
        Assert.True(reply("PivCertUpdated").InnerText = "true", reply("Message").InnerText)
        Assert.Equal("false", reply("UpdateError").InnerText)
        Dim rows = m_fx.Query("SELECT c.Certificate FROM UserCertificates c JOIN Users u ON u.HostUserId = c.HostUserId WHERE u.LastName = 'Upd'")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal(bNew, CType(rows.Rows(0)(0), Byte()))
    End Sub

    Private Shared Function Tlv(bTag As Byte, bValue As Byte()) As Byte()
        Dim bHead = If(bValue.Length > 255, New Byte() {bTag, &H82, CByte(bValue.Length >> 8), CByte(bValue.Length And 255)},
                       If(bValue.Length > 127, New Byte() {bTag, &H81, CByte(bValue.Length)}, New Byte() {bTag, CByte(bValue.Length)}))
        Return bHead.Concat(bValue).ToArray()
    End Function

    ''' <summary>A CHUID container (FASC-N, GUID, expiry, optional authentication key map, error detection) with a detached CMS issuer signature made by the signer; fTamper changes the GUID after signing.</summary>
    Private Shared Function MakeChuid(strExpiry As String, fTamper As Boolean, bSignerCert As Byte(), keys As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair, Optional bKeyMap As Byte() = Nothing) As String
        Dim bGuid = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim bKeyMapTlv = If(bKeyMap Is Nothing, New Byte() {}, Tlv(&H3D, bKeyMap))
        Dim bSigned = Tlv(&H30, New Byte(24) {}).Concat(Tlv(&H34, bGuid)).Concat(Tlv(&H35, Encoding.ASCII.GetBytes(strExpiry))).Concat(bKeyMapTlv).Concat(New Byte() {&HFE, 0}).ToArray()
        Dim bcCert = New X509CertificateParser().ReadCertificate(bSignerCert)
        Dim gen As New Org.BouncyCastle.Cms.CmsSignedDataGenerator()
        gen.AddSigner(keys.Private, bcCert, Org.BouncyCastle.Cms.CmsSignedDataGenerator.DigestSha256)
        gen.AddCertificates(Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection", New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters(New List(Of X509Certificate) From {bcCert})))
        Dim bSignature = gen.Generate(New Org.BouncyCastle.Cms.CmsProcessableByteArray(bSigned), False).GetEncoded()
        If fTamper Then bGuid(0) = &HFF
        Dim bChuid = Tlv(&H30, New Byte(24) {}).Concat(Tlv(&H34, bGuid)).Concat(Tlv(&H35, Encoding.ASCII.GetBytes(strExpiry))).Concat(bKeyMapTlv).Concat(Tlv(&H3E, bSignature)).Concat(New Byte() {&HFE, 0}).ToArray()
        Return Convert.ToBase64String(bChuid)
    End Function

    ''' <summary>Sends the card's containers for the FRTC checks and returns each check's result from ServerResponse and from FICAMValidationLog.</summary>
    Private Function FrtcChecks(strRequestId As String, strChuid As String, strPak As String, ByRef strGeneral As String, Optional strSecurityObject As String = "", Optional strChallengeResult As String = "") As Dictionary(Of String, String)
        Dim reply = ListenerFixture.Request("<FRTCChecks><RequestId>" & strRequestId & "</RequestId><PAK_Certificate>" & strPak & "</PAK_Certificate><CHUIDContainer_base64>" & strChuid & "</CHUIDContainer_base64>" &
                                            "<SecurityObject_base64>" & strSecurityObject & "</SecurityObject_base64><CardChallengeResult>" & strChallengeResult & "</CardChallengeResult></FRTCChecks>")
        Dim doc As New XmlDocument
        doc.LoadXml(reply("ServerResponse").InnerText)
        strGeneral = doc.SelectSingleNode("/ServerResponse/General/Result").InnerText
        Dim results As New Dictionary(Of String, String) From {{"general:Description", doc.SelectSingleNode("/ServerResponse/General/Description").InnerText}}
        For Each nd As XmlNode In doc.SelectNodes("/ServerResponse/FRTC/*")
            results(nd.Name) = nd("Result").InnerText
        Next
        For Each row As DataRow In m_fx.Query("SELECT ValidatorName, Result FROM FICAMValidationLog WHERE Uuid=@p0", strRequestId).Rows
            results("log:" & row(0).ToString()) = row(1).ToString()
        Next
        Return results
    End Function

    <Fact>
    Public Sub FrtcChecks_GoodCard_BadChuidSignature_ExpiredCard()
        m_fx.SetVelocityRegistryKey()
        Dim keys As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair = Nothing
        Dim bSigner = ListenerFixture.MakeCert(2301, keys)
        Dim strPak = Convert.ToBase64String(bSigner)
        Dim strFuture = DateTime.Today.AddYears(2).ToString("yyyyMMdd")
        Dim strGeneral As String = ""

        Dim good = FrtcChecks("card-good", MakeChuid(strFuture, False, bSigner, keys), strPak, strGeneral)
        Assert.Equal("pass", good("ChuidSignatureInvalidValidator"))
        Assert.Equal("pass", good("CHUIDExpiryValidator"))
        Assert.Equal("pass", good("log:ChuidSignatureInvalid"))
        Assert.Equal("Fail", strGeneral) ' no CAK, photo, fingerprints or security object on this card
        Assert.DoesNotContain("Card challenge response", good("general:Description")) ' nor a challenge result

        Dim challengeFailed = FrtcChecks("card-challenge", MakeChuid(strFuture, False, bSigner, keys), strPak, strGeneral, "", "ChallengeResponse|Validate|fail|The response did not verify")
        Assert.Contains("Card challenge response failed: The response did not verify", challengeFailed("general:Description"))
        Assert.Equal("fail", challengeFailed("log:ChallengeResponse"))
        Dim challengeMalformed = FrtcChecks("card-challenge-malformed", MakeChuid(strFuture, False, bSigner, keys), strPak, strGeneral, "", "garbage")
        Assert.Contains("Card challenge response result is malformed", challengeMalformed("general:Description"))

        Dim badSignature = FrtcChecks("card-badsig", MakeChuid(strFuture, True, bSigner, keys), strPak, strGeneral)
        Assert.Equal("fail", badSignature("ChuidSignatureInvalidValidator"))
        Assert.Equal("pass", badSignature("CHUIDExpiryValidator"))
        Assert.Equal("fail", badSignature("log:ChuidSignatureInvalid"))

        Dim expired = FrtcChecks("card-expired", MakeChuid(DateTime.Today.AddDays(-1).ToString("yyyyMMdd"), False, bSigner, keys), strPak, strGeneral)
        Assert.Equal("pass", expired("ChuidSignatureInvalidValidator"))
        Assert.Equal("fail", expired("CHUIDExpiryValidator"))
        Assert.Equal("fail", expired("log:CHUIDExpiry"))

        ' Valid through its expiry day; the 200-byte key map has the one-byte long form length 81 C8.
        Dim lastDay = FrtcChecks("card-lastday", MakeChuid(DateTime.Today.ToString("yyyyMMdd"), False, bSigner, keys, Enumerable.Repeat(CByte(&HFF), 200).ToArray()), strPak, strGeneral)
        Assert.Equal("pass", lastDay("RequiredDataValidator_CHUID"))
        Assert.Equal("pass", lastDay("ChuidSignatureInvalidValidator"))
        Assert.Equal("pass", lastDay("CHUIDExpiryValidator"))

        ' A security object (53: BA mapping, BB signed CMS, FE) holding an element of a tag the parser does not know.
        Dim bcSigner = New X509CertificateParser().ReadCertificate(bSigner)
        Dim gen As New Org.BouncyCastle.Cms.CmsSignedDataGenerator()
        gen.AddSigner(keys.Private, bcSigner, Org.BouncyCastle.Cms.CmsSignedDataGenerator.DigestSha256)
        gen.AddCertificates(Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection", New Org.BouncyCastle.X509.Store.X509CollectionStoreParameters(New List(Of X509Certificate) From {bcSigner})))
        Dim bSecurityObject = gen.Generate(New Org.BouncyCastle.Cms.CmsProcessableByteArray(Encoding.ASCII.GetBytes("data group hashes")), True).GetEncoded()
        Dim bContent = Tlv(&HBA, New Byte() {1, &H30, 1}).Concat(Tlv(&HC1, New Byte() {0, 0})).Concat(Tlv(&HBB, bSecurityObject)).Concat(New Byte() {&HFE, 0}).ToArray()
        Dim withSecurityObject = FrtcChecks("card-so", MakeChuid(strFuture, False, bSigner, keys), strPak, strGeneral, Convert.ToBase64String(Tlv(&H53, bContent)))
        Assert.Equal("pass", withSecurityObject("RequiredDataValidator_SecurityObject"))
        Assert.Equal("pass", withSecurityObject("SecurityObjectSignatureInvalidValidator"))
    End Sub

    <Fact>
    Public Sub GetOleDbDataSet_OnSeparateThread_ThrowsAFailedOpenToTheCaller()
        Dim free As New TcpListener(System.Net.IPAddress.Loopback, 0)
        free.Start()
        Dim intPort = CType(free.LocalEndpoint, System.Net.IPEndPoint).Port
        free.Stop() ' nothing listens there now
        Dim method = GetType(EnrollmentListener.CListener).Assembly.GetType("EnrollmentListener.MyData").GetMethods().Single(Function(m) m.Name = "GetOleDbDataSet" AndAlso m.GetParameters().Length = 8)

        ' Outside the test host, which keeps going, an open failure left unhandled on its thread ends the process; here the app role
        ' would then be set on the unopened connection.
        Dim ex = Assert.Throws(Of Reflection.TargetInvocationException)(Function() method.Invoke(Nothing, New Object() {"SELECT 1", "Server=127.0.0.1," & intPort & ";Database=Velocity;Trusted_Connection=yes;Connect Timeout=5", Nothing, True, True, "Velocity Users", "pw", True}))
        Assert.IsType(Of SqlException)(ex.InnerException)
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
