Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in with the NORNETROListener schema, then NORNETROListener.CListener
''' the way 008 starts it, on free ports of 127.0.0.1.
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

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRoot, "008_CCServer", "schema"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(Dir, "data"), Path.Combine(strRoot, "008_CCServer", "schema"))
        Server.Start()
        ConnString = "Server=127.0.0.1," & Server.Port & ";Database=NORNETROListener;User Id=sa;Password=sa;Pooling=false"

        Dim doc As New XmlDocument
        doc.LoadXml("<config><nornetroListenerConfig><ip value='127.0.0.1'/><port value='" & Port & "'/><ocspPort value='" & OcspPort & "'/>" &
                    "<connString value='" & ConnString & "'/><disableNornetroDb value='false'/></nornetroListenerConfig>" &
                    "<certCheckConfig><certCheckApi>corestreet</certCheckApi></certCheckConfig>" &
                    "<velocityConfig><sqlServer>127.0.0.1," & Server.Port & "</sqlServer><database>Velocity</database></velocityConfig></config>")
        AddHandler Listener.NORNETROMessage, Sub(ip, port, msg) Events.Add(New String() {ip, CStr(port), msg})
        Dim strError As String = ""
        Dim fStarted As Boolean = Listener.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, doc.SelectSingleNode("config/nornetroListenerConfig"),
                                                  doc.SelectSingleNode("config/certCheckConfig"), doc.SelectSingleNode("config/velocityConfig"), strError)
        Assert.True(fStarted, strError)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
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
        Server.Stop()
    End Sub
End Class

''' <summary>
''' A NORNETRO reader: sends one framed message (FF FF FF FF, message number, data length, data,
''' FE FF FF FF) per connection and reads the listener's reply until it closes the connection.
''' </summary>
Public Class NORNETROListenerTests
    Implements IClassFixture(Of ListenerFixture)

    Private ReadOnly m_fx As ListenerFixture

    Public Sub New(fx As ListenerFixture)
        m_fx = fx
    End Sub

    Private Shared Function Frame(intNumber As Integer, bData() As Byte, Optional intDeclaredLength As Integer = -1) As Byte()
        If intDeclaredLength = -1 Then intDeclaredLength = bData.Length
        Dim ms As New MemoryStream
        ms.Write(New Byte() {&HFF, &HFF, &HFF, &HFF}, 0, 4)
        ms.Write(BitConverter.GetBytes(intNumber), 0, 4)
        ms.Write(BitConverter.GetBytes(intDeclaredLength), 0, 4)
        ms.Write(bData, 0, bData.Length)
        ms.Write(New Byte() {&HFE, &HFF, &HFF, &HFF}, 0, 4)
        Return ms.ToArray()
    End Function

    Private Shared Function Send(intPort As Integer, bMsg() As Byte, Optional ByRef intLocalPort As Integer = 0) As Byte()
        Using c As New TcpClient()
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

    Private Shared Function ReplyNumber(bReply() As Byte) As Integer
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

    <Fact>
    Public Sub Transaction2010IsAckedRaisedWithParsedXmlAndLogged()
        Dim ms As New MemoryStream
        ms.Write(BitConverter.GetBytes(1), 0, 4)                                       'accessGranted
        ms.Write(Fascn("S1234F5678F123456F1F1F0000012345200011E0"), 0, 25)            'fascn
        ms.Write(Guid.NewGuid().ToByteArray(), 0, 16)                                   'guid
        ms.Write(New Byte() {0, 0, &H21, &H4A}, 0, 4)                                   'timestamp
        Dim bCert() As Byte = AuthCert(CertBytes)
        ms.Write(bCert, 0, bCert.Length)                                                'cardAuthCert
        Dim intLocalPort As Integer
        Dim bReply() As Byte = Send(m_fx.Port, Frame(2010, ms.ToArray()), intLocalPort)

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
    Public Sub HeartbeatGets3009AndTimeRequestGets3023()
        Assert.Equal(3009, ReplyNumber(Send(m_fx.Port, Frame(3008, New Byte() {}))))
        Assert.Equal(3023, ReplyNumber(Send(m_fx.Port, Frame(3022, New Byte() {}))))
    End Sub

    <Fact>
    Public Sub CertCheck3014IsStoredAnd3020PollsUntilTheCheckEnds()
        Dim bMsg() As Byte = Frame(3014, AuthCert(CertBytes))
        Assert.Equal(3015, ReplyNumber(Send(m_fx.OcspPort, bMsg)))

        Dim dt As DataTable = m_fx.Query("SELECT m.ReaderTransactionId, m.BinaryMessage, m.ResponseDescription, m.ParsedData FROM NORNETROListener..Messages m " &
                                         "JOIN NORNETROListener..ReaderTransactions t ON t.ReaderTransactionID = m.ReaderTransactionId WHERE m.MessageNumber = 3014")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(bMsg, CType(dt.Rows(0)("BinaryMessage"), Byte()))
        Assert.Equal("Sending 3015 reply message", CStr(dt.Rows(0)("ResponseDescription")))
        Assert.Contains("<authCert", CStr(dt.Rows(0)("ParsedData")))

        ' No CertValidator.dll here: the Corestreet check ends in an error, which the reader hears as invalid (2).
        Dim bStatus() As Byte = Nothing
        For i As Integer = 1 To 50
            bStatus = Send(m_fx.OcspPort, Frame(3020, New Byte() {}))
            Assert.Equal(3021, ReplyNumber(bStatus))
            If bStatus(12) <> 0 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Equal(2, CInt(bStatus(12)))
    End Sub

    <Fact>
    Public Sub MalformedHeaderIsRefusedAndTheListenerGoesOn()
        Assert.Empty(Send(m_fx.Port, Frame(2010, New Byte() {1, 2, 3}, -5)))
        Assert.Equal(3009, ReplyNumber(Send(m_fx.Port, Frame(3008, New Byte() {}))))
    End Sub
End Class
