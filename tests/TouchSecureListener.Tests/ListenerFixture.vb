Imports System.IO.Compression
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

' The listener keeps its state in module globals, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in with 008's Velocity schema, and a config.xml whose sections are read
''' through CertConfig.CConfig.GetConfigData as 008 reads them.
''' </summary>
Public Class ListenerFixture
    Implements IDisposable

    Public ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "TouchSecureTests" & Guid.NewGuid().ToString("N"))
    Public ReadOnly m_objServer As SqlServerStandIn.TdsServer
    Public ReadOnly m_intPort As Integer
    Public ReadOnly m_objListener As New CListener()
    Public ReadOnly m_strLogFile As String = Path.Combine(Path.GetDirectoryName(GetType(CListener).Assembly.Location), "TouchSecureListenerLog.txt")
    Public ReadOnly m_strEarlierRunLine As String = "A line that an earlier run wrote " & Guid.NewGuid().ToString("N")

    Public Sub New()
        Directory.CreateDirectory(m_strDir)
        File.AppendAllText(m_strLogFile, m_strEarlierRunLine & vbCrLf)
        Dim strUsers As String = Path.Combine(m_strDir, "ntlm_users")
        File.WriteAllText(strUsers, "WORKGROUP:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", strUsers)
        Dim strSchema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../008_CCServer/schema")
        m_objServer = New SqlServerStandIn.TdsServer(0, Path.Combine(m_strDir, "data"), strSchema)
        m_objServer.Start()

        Dim objFree As New TcpListener(IPAddress.Loopback, 0)
        objFree.Start()
        m_intPort = CType(objFree.LocalEndpoint, IPEndPoint).Port
        objFree.Stop()

        Dim strError As String = ""
        Assert.True(StartListener(m_strDir, m_objListener, "<touchSecureListenerConfig><ip>127.0.0.1</ip><port>" & m_intPort & "</port>" &
            "<returnValidCertStatus>false</returnValidCertStatus><validateCertMode>velocity</validateCertMode></touchSecureListenerConfig>",
            "127.0.0.1," & m_objServer.Port, strError), strError)
    End Sub

    ''' <summary>
    ''' Writes config.xml and starts the listener with its nodes, as 008's start does.
    ''' </summary>
    Public Shared Function StartListener(strDir As String, objListener As CListener, strListenerXml As String, strSqlServer As String, ByRef strError As String, Optional strCertCheckXml As String = "") As Boolean
        Dim strFile As String = Path.Combine(strDir, "config.xml")
        File.WriteAllText(strFile, "<config><touchSecureListener>true</touchSecureListener>" & strListenerXml &
            "<certCheckConfig>" & strCertCheckXml & "</certCheckConfig><velocityConfig><database>Velocity</database><sqlServer>" & strSqlServer &
            "</sqlServer><appRole>Velocity Users</appRole><appRolePassword encrypted=""true"">role password</appRolePassword></velocityConfig></config>")
        Dim doc As XmlDocument = Nothing
        Dim ndRoot, ndListenerConfig, ndCertCheckConfig, ndVelocityConfig As XmlNode
        ndRoot = Nothing : ndListenerConfig = Nothing : ndCertCheckConfig = Nothing : ndVelocityConfig = Nothing
        CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.TouchSecureListener, doc, ndRoot, ndListenerConfig, ndCertCheckConfig, ndVelocityConfig, Nothing, strFile, Nothing, Nothing)
        Return objListener.Start(VelConfig.CConfig.enCCServerMode.smDEFAULT, ndListenerConfig, ndCertCheckConfig, ndVelocityConfig, strError)
    End Function

    Public Function Exec(strSql As String, ParamArray arrValues() As Object) As Object
        Using conn As New SqlConnection("Server=127.0.0.1," & m_objServer.Port & ";Database=Velocity;Trusted_Connection=yes;Pooling=False")
            Using cmd As New SqlCommand(strSql, conn)
                conn.Open()
                For i As Integer = 0 To UBound(arrValues)
                    cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Waits for the event that the listener records after it has answered the reader.
    ''' </summary>
    Public Function WaitForEventP2(intEventId As Integer, strP2Prefix As String) As String
        Dim dtEnd As Date = Now.AddSeconds(20)
        Do
            Dim obj As Object = Exec("SELECT P2 FROM IntegratedEvents WHERE EventID = @p0 AND P1 = '127.0.0.1' AND P2 LIKE @p1", intEventId, strP2Prefix & "%")
            If obj IsNot Nothing AndAlso Not TypeOf obj Is DBNull Then Return CStr(obj)
            If Now > dtEnd Then Return Nothing
            Threading.Thread.Sleep(200)
        Loop
    End Function

    Public Shared Function MakeCert(strSubject As String) As Byte()
        Dim objKeys As New RsaKeyPairGenerator()
        objKeys.Init(New KeyGenerationParameters(New SecureRandom(), 1024))
        Dim objPair As AsymmetricCipherKeyPair = objKeys.GenerateKeyPair()
        Dim objGen As New X509V3CertificateGenerator()
        objGen.SetSerialNumber(BigInteger.ValueOf(Now.Ticks))
        objGen.SetIssuerDN(New X509Name(strSubject))
        objGen.SetSubjectDN(New X509Name(strSubject))
        objGen.SetNotBefore(Date.UtcNow.AddDays(-1))
        objGen.SetNotAfter(Date.UtcNow.AddDays(30))
        objGen.SetPublicKey(objPair.Public)
        Return objGen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", objPair.Private)).GetEncoded()
    End Function

    Public Sub AddUserCert(lngHostUserId As Long, bCert() As Byte, strCertStatus As String)
        Dim strHash As String = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(bCert)).Replace("-", "").ToLowerInvariant()
        Exec("INSERT INTO Users (HostUserId, FirstName, LastName) VALUES (@p0, 'Card', 'Holder')", lngHostUserId)
        Exec("INSERT INTO UserCertificates (HostUserId, CertificateType, SHA256, CertStatus) VALUES (@p0, 'PIV', @p1, @p2)", lngHostUserId, strHash, strCertStatus)
    End Sub

    Private Shared Function Tlv(bTag As Byte, bValue() As Byte) As Byte()
        Dim ms As New MemoryStream()
        ms.WriteByte(bTag)
        If bValue.Length < &H80 Then
            ms.WriteByte(CByte(bValue.Length))
        Else
            ms.WriteByte(&H82) : ms.WriteByte(CByte(bValue.Length >> 8)) : ms.WriteByte(CByte(bValue.Length And &HFF))
        End If
        ms.Write(bValue, 0, bValue.Length)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' The PIV certificate object 0x53 { 0x70 certificate, 0x71 certInfo (1 = gzip) }.
    ''' </summary>
    Public Shared Function PivCertTlv(bCert() As Byte, fGzip As Boolean) As Byte()
        Dim bValue() As Byte = bCert
        If fGzip Then
            Dim ms As New MemoryStream()
            Using gz As New GZipStream(ms, CompressionMode.Compress)
                gz.Write(bCert, 0, bCert.Length)
            End Using
            bValue = ms.ToArray()
        End If
        Dim bCertValue() As Byte = Tlv(&H70, bValue)
        Dim bCertInfo() As Byte = Tlv(&H71, New Byte() {CByte(If(fGzip, 1, 0))})
        Return Tlv(&H53, bCertValue.Concat(bCertInfo).ToArray())
    End Function

    ''' <summary>
    ''' Plays the reader: sends one PivCardAuthenticationRequest and reads the answer until the
    ''' listener closes the connection.
    ''' </summary>
    Public Function SendRequest(bTlv() As Byte) As CAK.PivCardAuthenticationResponse
        Using objReader As New TcpClient()
            objReader.Connect(IPAddress.Loopback, m_intPort)
            Dim ns As NetworkStream = objReader.GetStream()
            ProtoBuf.Serializer.Serialize(ns, New CAK.PivCardAuthenticationRequest With {.pivCertificateTlv = bTlv, .nonce = New Byte() {1, 2, 3, 4}})
            ns.ReadTimeout = 20000
            Dim msAnswer As New MemoryStream()
            ns.CopyTo(msAnswer)
            msAnswer.Position = 0
            Return ProtoBuf.Serializer.Deserialize(Of CAK.PivCardAuthenticationResponse)(msAnswer)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objListener.Shutdown()
        m_objServer.Stop()
        Try
            Directory.Delete(m_strDir, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
