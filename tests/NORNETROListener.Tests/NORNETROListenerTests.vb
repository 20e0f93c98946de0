Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' Starts the SQL Server stand-in with the NORNETROListener schema, then NORNETROListener.CListener
''' the way 008 starts it, on free ports of 127.0.0.1, with the Corestreet check through CertValidator.dll
''' and the PSGCorestreet stand-in, whose status file lists the revoked certificate.
''' </summary>
Public Class ListenerFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "NornetroTests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As SqlServerStandIn.TdsServer
    Public ReadOnly Listener As New NORNETROListener.CListener
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly OcspPort As Integer = FreePort()
    Public ReadOnly ConnString As String
    Public ReadOnly Events As New Concurrent.BlockingCollection(Of String())
    Public ReadOnly GoodCert As Byte() = MakeCert("CN=Good Reader", 1001)
    Public ReadOnly RevokedCert As Byte() = MakeCert("CN=Revoked Reader", 1002)

    Public Sub New()
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Path.Combine(Dir, "revoked.txt"), New System.Security.Cryptography.X509Certificates.X509Certificate2(RevokedCert).Thumbprint & vbLf)
        Environment.SetEnvironmentVariable("PSGCORESTREET_STATUS_FILE", Path.Combine(Dir, "revoked.txt"))
        Server = StartSqlServer(Dir)
        ConnString = "Server=127.0.0.1," & Server.Port & ";Database=NORNETROListener;User Id=sa;Password=sa;Pooling=false"

        Dim doc As New XmlDocument
        doc.LoadXml("<config><nornetroListenerConfig><ip value='127.0.0.1'/><port value='" & Port & "'/><ocspPort value='" & OcspPort & "'/>" &
                    "<connString value='" & ConnString & "'/><disableNornetroDb value='false'/>" &
                    "<certValidatorPath>" & AppDomain.CurrentDomain.BaseDirectory & "</certValidatorPath></nornetroListenerConfig>" &
                    "<certCheckConfig><certCheckApi>corestreet</certCheckApi></certCheckConfig>" &
                    "<velocityConfig><sqlServer>127.0.0.1," & Server.Port & "</sqlServer><database>Velocity</database></velocityConfig></config>")
        AddHandler Listener.NORNETROMessage, Sub(ip, port, msg) Events.Add(New String() {ip, CStr(port), msg})
        Dim strError As String = ""
        Dim fStarted As Boolean = Listener.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, doc.SelectSingleNode("config/nornetroListenerConfig"),
                                                  doc.SelectSingleNode("config/certCheckConfig"), doc.SelectSingleNode("config/velocityConfig"), strError)
        Assert.True(fStarted, strError)
    End Sub

    ''' <summary>
    ''' The SQL Server stand-in with 008's schema. The Velocity database registry key points at it: CDb's
    ''' DB-mode check connects there with Windows auth (NTLM user file), and finds no DB mode.
    ''' </summary>
    Public Shared Function StartSqlServer(strDir As String) As SqlServerStandIn.TdsServer
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRoot, "008_CCServer", "schema"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Dim objServer As New SqlServerStandIn.TdsServer(0, Path.Combine(strDir, "data"), Path.Combine(strRoot, "008_CCServer", "schema"))
        objServer.Start()
        File.WriteAllText(Path.Combine(strDir, "ntlm"), "DOMAIN:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(strDir, "ntlm"))
        Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"
        Microsoft.Win32.Registry.SetValue(KEY, "ServerName", "127.0.0.1," & objServer.Port)
        Microsoft.Win32.Registry.SetValue(KEY, "Database", "Velocity")
        Return objServer
    End Function

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>A self-signed certificate, DER: its SEQUENCE header (30 82, then the length) is the 4-byte header the parser reads.</summary>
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

    Public Function Query(strSql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(strSql, ConnString)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Shutdown()
        WaitForServiceEnd()
        Server.Stop()
    End Sub

    ''' <summary>
    ''' Shutdown returns before the service thread ends and closes the listener's global mutexes; a next
    ''' start in this process waits for that, or the old thread closes the new listener's mutexes.
    ''' </summary>
    Public Shared Sub WaitForServiceEnd()
        For i As Integer = 1 To 100
            If NORNETROListener.MyGlobals.g_mDbMutex Is Nothing Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
    End Sub
End Class

''' <summary>
''' A NORNETRO reader: sends one framed message (FF FF FF FF, message number, data length, data,
''' FE FF FF FF) per connection and reads the listener's reply until it closes the connection.
''' The listener's state is global, so the classes that start one share a collection and run one after the other.
''' </summary>
<Collection("NORNETRO listener")>
Public Class NORNETROListenerTests
    Implements IClassFixture(Of ListenerFixture)

    Private ReadOnly m_fx As ListenerFixture

    Public Sub New(fx As ListenerFixture)
        m_fx = fx
    End Sub

    Friend Shared Function Frame(intNumber As Integer, bData() As Byte, Optional intDeclaredLength As Integer = -1) As Byte()
        If intDeclaredLength = -1 Then intDeclaredLength = bData.Length
        Dim ms As New MemoryStream
        ms.Write(New Byte() {&HFF, &HFF, &HFF, &HFF}, 0, 4)
        ms.Write(BitConverter.GetBytes(intNumber), 0, 4)
        ms.Write(BitConverter.GetBytes(intDeclaredLength), 0, 4)
        ms.Write(bData, 0, bData.Length)
        ms.Write(New Byte() {&HFE, &HFF, &HFF, &HFF}, 0, 4)
        Return ms.ToArray()
    End Function

    Friend Shared Function Send(intPort As Integer, bMsg() As Byte, Optional ByRef intLocalPort As Integer = 0, Optional strLocalIP As String = "127.0.0.1") As Byte()
        Using c As New TcpClient(New IPEndPoint(IPAddress.Parse(strLocalIP), 0))
            c.Connect(IPAddress.Loopback, intPort)
            intLocalPort = CType(c.Client.LocalEndPoint, IPEndPoint).Port
            c.ReceiveTimeout = 20000
            Dim ns As NetworkStream = c.GetStream()
            ns.Write(bMsg, 0, bMsg.Length)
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

    Friend Shared Function ReplyNumber(bReply() As Byte) As Integer
        Return BitConverter.ToInt32(bReply, 4)
    End Function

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

    ''' <summary>An authentication certificate field: 4-byte header whose bytes 3 and 4 hold the length, big-endian.</summary>
    Private Shared Function AuthCert(bCert() As Byte) As Byte()
        Dim b(bCert.Length + 3) As Byte
        b(0) = &H70
        b(2) = CByte(bCert.Length >> 8)
        b(3) = CByte(bCert.Length And &HFF)
        Array.Copy(bCert, 0, b, 4, bCert.Length)
        Return b
    End Function

    Private Shared ReadOnly CertBytes As Byte() = Text.Encoding.ASCII.GetBytes("test certificate bytes")

    Friend Shared Function Data2010(bCert() As Byte) As Byte()
        Dim ms As New MemoryStream
        ms.Write(BitConverter.GetBytes(1), 0, 4)                                       'accessGranted
        ms.Write(Fascn("S1234F5678F123456F1F1F0000012345200011E0"), 0, 25)            'fascn
        ms.Write(Guid.NewGuid().ToByteArray(), 0, 16)                                   'guid
        ms.Write(New Byte() {0, 0, &H21, &H4A}, 0, 4)                                   'timestamp
        ms.Write(bCert, 0, bCert.Length)                                                'cardAuthCert
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub Transaction2010IsAckedRaisedWithParsedXmlAndLogged()
        Dim bCert() As Byte = AuthCert(CertBytes)
        Dim intLocalPort As Integer
        Dim bReply() As Byte = Send(m_fx.Port, Frame(2010, Data2010(bCert)), intLocalPort)

        Assert.Equal(16, bReply.Length)
        Assert.Equal(2001, ReplyNumber(bReply))

        Dim ev As String() = Nothing
        Assert.True(m_fx.Events.TryTake(ev, 10000))
        Assert.Equal("127.0.0.1", ev(0))
        Assert.Equal(CStr(intLocalPort), ev(1))
        Dim doc As New XmlDocument
        doc.LoadXml(ev(2))
        Assert.Equal("2010", doc.SelectSingleNode("nornetro/messageNumber").InnerText)
        Assert.Equal("1", doc.SelectSingleNode("nornetro/accessGranted").InnerText)
        Assert.Equal("1234", doc.SelectSingleNode("nornetro/fascn/agencyCode").InnerText)
        Assert.Equal("5678", doc.SelectSingleNode("nornetro/fascn/systemCode").InnerText)
        Assert.Equal("123456", doc.SelectSingleNode("nornetro/fascn/credentialNumber").InnerText)
        Assert.Equal("0000012345", doc.SelectSingleNode("nornetro/fascn/pi").InnerText)
        Assert.Equal(Convert.ToBase64String(bCert), doc.SelectSingleNode("nornetro/cardAuthCert").InnerText)

        Dim dt As DataTable = m_fx.Query("SELECT Message FROM NORNETROListener..Log_ReaderThread")
        Assert.Contains(dt.Rows.Cast(Of DataRow), Function(r) CStr(r("Message")).Contains("Message #: 2010"))
    End Sub

    <Fact>
    Public Sub CardDump2006CarriesTheCertificatesUnderTheNamesTheirReadersRead()
        ' accessGranted, FASC-N, GUID, expiry date, PIV and card authentication certificates, then neither printed info nor image
        Dim bData(3439) As Byte
        Fascn("S1234F5678F123456F1F1F0000012345200011E0").CopyTo(bData, 4)
        m_fx.GoodCert.CopyTo(bData, 53)
        m_fx.RevokedCert.CopyTo(bData, 1653)
        Assert.Equal(2001, ReplyNumber(Send(m_fx.Port, Frame(2006, bData))))

        Dim ev As String() = Nothing
        Assert.True(m_fx.Events.TryTake(ev, 10000))
        Dim doc As New XmlDocument
        doc.LoadXml(ev(2))
        Assert.Equal("2006", doc.SelectSingleNode("nornetro/messageNumber").InnerText)
        Assert.Equal(Convert.ToBase64String(m_fx.GoodCert), doc.SelectSingleNode("nornetro/authCert").InnerText)
        Assert.Equal(Convert.ToBase64String(m_fx.RevokedCert), doc.SelectSingleNode("nornetro/cardAuthCert").InnerText)
    End Sub

    <Fact>
    Public Sub HeartbeatGets3009AndTimeRequestGets3023()
        Assert.Equal(3009, ReplyNumber(Send(m_fx.Port, Frame(3008, New Byte() {}))))
        Assert.Equal(3023, ReplyNumber(Send(m_fx.Port, Frame(3022, New Byte() {}))))
    End Sub

    ''' <summary>The time goes out in two-second steps: at an odd second such as :03 it is rounded down to :02, never up to :04.</summary>
    <Fact>
    Public Sub HeartbeatReplyTimeIsNotAheadOfTheClock()
        Dim dtBefore As Date = Now
        While dtBefore.Second Mod 4 <> 3 OrElse dtBefore.Second = 59 OrElse dtBefore.Millisecond > 500
            Threading.Thread.Sleep(20)
            dtBefore = Now
        End While
        Dim bReply() As Byte = Send(m_fx.Port, Frame(3008, New Byte() {}))
        Dim dtAfter As Date = Now

        ' Bits 0-4 hold the seconds divided by two, 5-10 the minute, 11-15 the hour.
        Dim intStamp As Integer = BitConverter.ToInt32(bReply, 12)
        Dim tsReply As New TimeSpan((intStamp >> 11) And &H1F, (intStamp >> 5) And &H3F, 2 * (intStamp And &H1F))
        Assert.InRange(tsReply, New TimeSpan(dtBefore.Hour, dtBefore.Minute, dtBefore.Second - 1), dtAfter.TimeOfDay)
    End Sub

    <Fact>
    Public Sub CertCheck3014IsStoredAnd3020PollsUntilTheCheckEnds()
        Dim bMsg() As Byte = Frame(3014, AuthCert(CertBytes))
        Dim bReply() As Byte = Send(m_fx.OcspPort, bMsg)
        Assert.Equal(3015, ReplyNumber(bReply))

        ' The response is saved after the listener closes the connection.
        Dim row As DataRow = Nothing
        For i As Integer = 1 To 50
            Dim dt As DataTable = m_fx.Query("SELECT m.ReaderTransactionId, m.BinaryMessage, m.BinaryResponse, m.ResponseDescription, m.ParsedData FROM NORNETROListener..Messages m " &
                                             "JOIN NORNETROListener..ReaderTransactions t ON t.ReaderTransactionID = m.ReaderTransactionId WHERE m.MessageNumber = 3014")
            row = dt.Rows.Cast(Of DataRow).Single(Function(r) CType(r("BinaryMessage"), Byte()).SequenceEqual(bMsg))
            If Not IsDBNull(row("ResponseDescription")) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("Sending 3015 reply message", CStr(row("ResponseDescription")))
        Assert.Equal(bReply, CType(row("BinaryResponse"), Byte()))
        Assert.Contains("<authCert", CStr(row("ParsedData")))

        ' The bytes are no certificate: the Corestreet check ends in an error, which the reader hears as invalid (2).
        Assert.Equal(2, PollStatus())
    End Sub

    ''' <summary>Sends 3020 until the 3021 answer is no longer "processing" (0); returns 1 (valid) or 2 (invalid).</summary>
    Private Function PollStatus() As Integer
        For i As Integer = 1 To 50
            Dim bStatus() As Byte = Send(m_fx.OcspPort, Frame(3020, New Byte() {}))
            Assert.Equal(3021, ReplyNumber(bStatus))
            If bStatus(12) <> 0 Then Return bStatus(12)
            Threading.Thread.Sleep(200)
        Next
        Return 0
    End Function

    ''' <summary>The last 3020 row, once its response is saved (that happens after the reply is sent).</summary>
    Private Function Last3020() As DataRow
        For i As Integer = 1 To 50
            Dim dt As DataTable = m_fx.Query("SELECT MessageId, CertName, CertMsgType, ResponseDescription FROM NORNETROListener..Messages WHERE MessageNumber = 3020 ORDER BY MessageId DESC")
            If Not IsDBNull(dt.Rows(0)("ResponseDescription")) Then Return dt.Rows(0)
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub CertCheckAnswersValidForAGoodAndInvalidForARevokedCertificate()
        Assert.Equal(3015, ReplyNumber(Send(m_fx.OcspPort, Frame(3014, m_fx.GoodCert))))
        Assert.Equal(1, PollStatus())
        Dim row As DataRow = Last3020()
        Assert.Equal("valid", CStr(row("CertMsgType")))
        Assert.Equal("CN=Good Reader", CStr(row("CertName")))

        Assert.Equal(3015, ReplyNumber(Send(m_fx.OcspPort, Frame(3014, m_fx.RevokedCert))))
        Assert.Equal(2, PollStatus())
        row = Last3020()
        Assert.Equal("invalid", CStr(row("CertMsgType")))
        Assert.Equal("Sending Cert INVALID 3021 message", CStr(row("ResponseDescription")))
    End Sub

    <Fact>
    Public Sub MalformedHeaderIsRefusedAndTheListenerGoesOn()
        Assert.Empty(Send(m_fx.Port, Frame(2010, New Byte() {1, 2, 3}, -5)))
        Assert.Equal(3009, ReplyNumber(Send(m_fx.Port, Frame(3008, New Byte() {}))))
    End Sub

    <Fact>
    Public Sub MessagesThatEndInAnErrorGetNoReplyAndTheirConnectionClosed()
        ' A reader that has sent no 3014 yet sends a 3020, then a 3014 without its certificate; then a message of unknown number.
        Assert.Empty(Send(m_fx.OcspPort, Frame(3020, New Byte() {}), strLocalIP:="127.0.0.2"))
        Assert.Empty(Send(m_fx.OcspPort, Frame(3014, New Byte() {}), strLocalIP:="127.0.0.2"))
        Assert.Empty(Send(m_fx.Port, Frame(9999, New Byte() {1, 2, 3})))
    End Sub
End Class

''' <summary>
''' A second start of CListener with one configured reader (checkOcsp off, send1938 on) that forwards to an
''' xmlServer, and with disableNornetroDb set: the test plays the reader, which answers each set-up command
''' with the next message number, and the xmlServer, which reads the XML up to its Chr(1) terminator.
''' </summary>
<Collection("NORNETRO listener")>
Public Class ReaderSetupTests

    Private Shared Function ReadExact(ns As NetworkStream, intCount As Integer) As Byte()
        Dim b(intCount - 1) As Byte
        Dim intRead As Integer = 0
        While intRead < intCount
            Dim n As Integer = ns.Read(b, intRead, intCount - intRead)
            If n = 0 Then Throw New IOException("connection closed")
            intRead += n
        End While
        Return b
    End Function

    <Fact>
    Public Sub AtStartTheReaderGets1938_1058_1024AndTransactionsAreRelayedWithTheDatabaseOff()
        Dim reader As New TcpListener(IPAddress.Loopback, 0)
        Dim xmlServer As New TcpListener(IPAddress.Loopback, 0)
        reader.Start()
        xmlServer.Start()
        Dim commands As New Concurrent.BlockingCollection(Of Byte())
        Dim xmls As New Concurrent.BlockingCollection(Of String)
        Dim thReader As New Threading.Thread(
            Sub()
                Try
                    Do
                        Using c As TcpClient = reader.AcceptTcpClient()
                            Dim ns As NetworkStream = c.GetStream()
                            Dim bHeader() As Byte = ReadExact(ns, 12)
                            Dim bRest() As Byte = ReadExact(ns, BitConverter.ToInt32(bHeader, 8) + 4)
                            commands.Add(bHeader.Concat(bRest).ToArray())
                            Dim bReply() As Byte = NORNETROListenerTests.Frame(BitConverter.ToInt32(bHeader, 4) + 1, Text.Encoding.ASCII.GetBytes("1.2.3"))
                            ns.Write(bReply, 0, bReply.Length)
                        End Using
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        Dim thXml As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim c As TcpClient = xmlServer.AcceptTcpClient()
                        Dim ms As New MemoryStream
                        Dim intByte As Integer = c.GetStream().ReadByte()
                        While intByte > 1
                            ms.WriteByte(CByte(intByte))
                            intByte = c.GetStream().ReadByte()
                        End While
                        xmls.Add(Text.Encoding.Default.GetString(ms.ToArray()))
                        c.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        thReader.Start()
        thXml.Start()

        Dim strDir As String = Path.Combine(Path.GetTempPath(), "NornetroTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Dim server As SqlServerStandIn.TdsServer = ListenerFixture.StartSqlServer(strDir)
        Dim intPort As Integer = ListenerFixture.FreePort()
        Dim doc As New XmlDocument
        doc.LoadXml("<config><nornetroListenerConfig><ip value='127.0.0.1'/><port value='" & intPort & "'/><ocspPort value='" & ListenerFixture.FreePort() & "'/>" &
                    "<disableNornetroDb value='true'/><nornetroReader ip='127.0.0.1' port='" & CType(reader.LocalEndpoint, IPEndPoint).Port & "' checkOcsp='false' send1938='true'>" &
                    "<xmlServer ip='127.0.0.1' port='" & CType(xmlServer.LocalEndpoint, IPEndPoint).Port & "'/></nornetroReader></nornetroListenerConfig>" &
                    "<certCheckConfig><certCheckApi>corestreet</certCheckApi></certCheckConfig><velocityConfig><sqlServer>127.0.0.1</sqlServer></velocityConfig></config>")
        Dim listener As New NORNETROListener.CListener
        Dim strError As String = ""
        Try
            Assert.True(listener.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, doc.SelectSingleNode("config/nornetroListenerConfig"),
                                       doc.SelectSingleNode("config/certCheckConfig"), doc.SelectSingleNode("config/velocityConfig"), strError), strError)
            Dim received As New Dictionary(Of Integer, Byte())
            Dim bCommand() As Byte = Nothing
            While received.Count < 3 AndAlso commands.TryTake(bCommand, 15000)
                received(BitConverter.ToInt32(bCommand, 4)) = bCommand
            End While
            Assert.Equal({1024, 1058, 1938}, received.Keys.OrderBy(Function(k) k))
            Assert.Equal(&H694, BitConverter.ToInt32(received(1938), 12))        'printed info, images, decoded CHUID, extended fields
            Assert.Equal(6, BitConverter.ToInt32(received(1058), 8))              'year-2000, month, day, hour, minute, second

            Assert.Equal(2001, NORNETROListenerTests.ReplyNumber(NORNETROListenerTests.Send(intPort, NORNETROListenerTests.Frame(2010, NORNETROListenerTests.Data2010(New Byte() {&H70, 0, 0, 1, 0})))))
            Dim strXml As String = Nothing
            Assert.True(xmls.TryTake(strXml, 10000))
            Dim docXml As New XmlDocument
            docXml.LoadXml(strXml)
            Assert.Equal("2010", docXml.SelectSingleNode("nornetro/messageNumber").InnerText)
        Finally
            listener.Shutdown()
            ListenerFixture.WaitForServiceEnd()
            reader.Stop()
            xmlServer.Stop()
            server.Stop()
        End Try
    End Sub
End Class

''' <summary>
''' Velocity database mode: the settings come from PIVCertCheckingServiceConfig as 021 stores them, and 021 writes no
''' nornetroReader row when no reader is configured.
''' </summary>
<Collection("NORNETRO listener")>
Public Class DatabaseModeTests

    <Fact>
    Public Sub ListenerStartsWithNoReaderConfigured()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "NornetroTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strDir)
        Dim server As SqlServerStandIn.TdsServer = ListenerFixture.StartSqlServer(strDir)
        Dim intPort As Integer = ListenerFixture.FreePort()
        Using cn As New SqlConnection("Server=127.0.0.1," & server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false")
            cn.Open()
            Dim cmd As New SqlCommand("INSERT INTO VelocityServices (ServiceName, Installed) VALUES ('Velocity Cert Check Service', 1); " &
                                      "INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES ('enrollmentListener', 'ip', '127.0.0.1'), " &
                                      "('nornetroListener', 'port', @port), ('nornetroListener', 'ocspPort', @ocspPort), ('certCheckApi', 'certCheckApi', '0')", cn)
            cmd.Parameters.AddWithValue("@port", CStr(intPort))
            cmd.Parameters.AddWithValue("@ocspPort", CStr(ListenerFixture.FreePort()))
            cmd.ExecuteNonQuery()
        End Using
        Dim doc As New XmlDocument
        doc.LoadXml("<config><nornetroListenerConfig/><certCheckConfig/><velocityConfig/></config>")
        Dim listener As New NORNETROListener.CListener
        Dim strError As String = ""
        Try
            ' Start waits for the service thread without a time limit, and an exception there would end that thread unreported.
            Dim tStart As Task(Of Boolean) = Task.Run(Function() listener.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, doc.SelectSingleNode("config/nornetroListenerConfig"),
                                                                                doc.SelectSingleNode("config/certCheckConfig"), doc.SelectSingleNode("config/velocityConfig"), strError))
            Assert.True(tStart.Wait(30000) AndAlso tStart.Result, strError)
            Assert.Equal(3009, NORNETROListenerTests.ReplyNumber(NORNETROListenerTests.Send(intPort, NORNETROListenerTests.Frame(3008, New Byte() {}))))
        Finally
            listener.Shutdown()
            ListenerFixture.WaitForServiceEnd()
            server.Stop()
        End Try
    End Sub
End Class
