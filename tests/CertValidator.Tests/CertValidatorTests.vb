Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports LicenseServerStandIn
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Ocsp
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports Xunit
Imports BcCertificate = Org.BouncyCastle.X509.X509Certificate

Public Class CertValidatorTests
    Private Shared ReadOnly ValidatorDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CertValidator") & Path.DirectorySeparatorChar
    Private Shared ReadOnly Random As New SecureRandom()
    Private Shared ReadOnly RootKey As AsymmetricCipherKeyPair = NewKey()
    Private Shared ReadOnly Root As BcCertificate = Issue("CN=CertValidator Test Root " & Guid.NewGuid().ToString(), RootKey.Public, True)

    ''' <summary>As the callers' CAsmFuncs: LoadFile of CertValidator.dll, the class by its simple name, its four-value constructor.</summary>
    Private Shared Function Validator(license As String, ocspUrls As String()) As Object
        Dim asm As [Assembly] = [Assembly].LoadFile(ValidatorDir & "CertValidator.dll")
        Dim typ As Type = asm.GetTypes().First(Function(t) LCase(t.Name) = "cevsatorvalidator")
        Return Activator.CreateInstance(typ, New Object() {license, ocspUrls, "http://127.0.0.1:1/scvp", "5"})
    End Function

    ''' <summary>A type of the libraries that CertValidator loads from its folder.</summary>
    Private Shared Function Api(name As String) As Type
        For Each file As String In New String() {"PIVCheckAPI.NET", "Evsator", "PKI Plugin"}
            Dim typ As Type = [Assembly].LoadFrom(ValidatorDir & file & ".dll").GetType(name)
            If typ IsNot Nothing Then Return typ
        Next
        Return Nothing
    End Function

    Private Shared Function NewKey() As AsymmetricCipherKeyPair
        Dim generator As New RsaKeyPairGenerator()
        generator.Init(New KeyGenerationParameters(Random, 1024))
        Return generator.GenerateKeyPair()
    End Function

    Private Shared Function Issue(subject As String, publicKey As AsymmetricKeyParameter, ca As Boolean) As BcCertificate
        Dim generator As New X509V3CertificateGenerator()
        generator.SetSerialNumber(BigInteger.ValueOf(DateTime.Now.Ticks))
        generator.SetSubjectDN(New X509Name(subject))
        generator.SetIssuerDN(If(ca, New X509Name(subject), Root.SubjectDN))
        generator.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        generator.SetNotAfter(DateTime.UtcNow.AddYears(1))
        generator.SetPublicKey(publicKey)
        generator.AddExtension(X509Extensions.SubjectKeyIdentifier, False, New Extension.SubjectKeyIdentifierStructure(publicKey))
        generator.AddExtension(X509Extensions.AuthorityKeyIdentifier, False, New Extension.AuthorityKeyIdentifierStructure(RootKey.Public))
        generator.AddExtension(X509Extensions.BasicConstraints, True, New BasicConstraints(ca))
        generator.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(If(ca, KeyUsage.KeyCertSign Or KeyUsage.CrlSign, KeyUsage.DigitalSignature)))
        Return generator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", RootKey.Private))
    End Function

    <Fact>
    Public Sub GetApiSystemIdReturnsTheSystemIdOfPIVCheckAPI()
        Dim id As String = "", err As String = ""
        Assert.True(Validator("", Nothing).GetApiSystemId(id, err))
        Assert.NotEqual("", id)
        Assert.Equal(Api("Evsator.PIVCheckAPI.PIVCheckAPICore").GetProperty("SystemID").GetValue(Nothing), id)
    End Sub

    <Fact>
    Public Sub WithoutALicenceEachCheckReportsTheLicenceFailureAndNoTemporaryLicenceIsGiven()
        Dim checker As Object = Validator("ABCDEFGHIJKLMNOPQRST", New String() {"http://127.0.0.1:1/ocsp"})
        Dim cert As Byte() = Issue("CN=Card", NewKey().Public, False).GetEncoded()
        Dim name As String = "", msg As String = "", type As String = "", err As String = ""

        Assert.False(checker.CheckCertWithOcsp(cert, name, msg, type, err))
        Assert.Equal("unexpected error", type)
        Assert.Equal("Exception creating PIVCheckAPICore: The license key ABCDEFGHIJKLMNOPQRST is invalid.", err)
        Assert.False(checker.CheckCertWithCPV(cert, name, msg, type, err))
        Assert.Equal("unexpected error", type)
        Assert.Equal("Exception creating PIVCheckAPICore: The license key ABCDEFGHIJKLMNOPQRST is invalid.", err)
        Assert.False(checker.CheckCertWithScvp(cert, name, msg, type, err))
        Assert.Equal("", type)
        Assert.Equal("CheckCertWithSCVP failed with error: Exception creating PIVCheckAPICore: The license key ABCDEFGHIJKLMNOPQRST is invalid.", err)

        Dim server As LicenseServer = New LicenseServer(0).Start()
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & server.Port)
        Try
            Dim license As String = ""
            Assert.False(checker.GetTempLicense(license, err))
            Assert.Contains("403", err)
        Finally
            WebRequest.DefaultWebProxy = proxy
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Behind PIVCheckAPICore's licence check: the calls each OCSP check makes through 022's PKIManager (made as the
    ''' core makes it), the strict pass and the weakened pass with the default DB settings, against a local responder.
    ''' </summary>
    <Fact>
    Public Sub BehindTheLicenceTheOcspPassesFindAGoodCertificateValidAndARevokedOneInvalid()
        Dim good As BcCertificate = Issue("CN=Good Card", NewKey().Public, False)
        Dim revoked As BcCertificate = Issue("CN=Revoked Card", NewKey().Public, False)
        Dim listener As New HttpListener()
        Dim port As New Sockets.TcpListener(IPAddress.Loopback, 0)
        port.Start()
        Dim url As String = "http://127.0.0.1:" & CType(port.LocalEndpoint, IPEndPoint).Port & "/"
        port.Stop()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim responder As New Thread(
            Sub()
                Try
                    While listener.IsListening
                        Dim context As HttpListenerContext = listener.GetContext()
                        Dim request As New OcspReq(New BinaryReader(context.Request.InputStream).ReadBytes(CInt(context.Request.ContentLength64)))
                        Dim generator As New BasicOcspRespGenerator(RootKey.Public)
                        For Each one As Req In request.GetRequestList()
                            generator.AddResponse(one.GetCertID(), If(one.GetCertID().SerialNumber.Equals(revoked.SerialNumber),
                                New RevokedStatus(DateTime.UtcNow.AddHours(-1), CrlReason.KeyCompromise), CType(CertificateStatus.Good, CertificateStatus)),
                                DateTime.UtcNow, DateTime.UtcNow.AddDays(1), Nothing)
                        Next
                        Dim body As Byte() = New OCSPRespGenerator().Generate(OCSPRespGenerator.Successful,
                            generator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", RootKey.Private), Nothing, DateTime.UtcNow)).GetEncoded()
                        context.Response.OutputStream.Write(body, 0, body.Length)
                        context.Response.Close()
                    End While
                Catch ex As Exception
                End Try
            End Sub)
        responder.IsBackground = True
        responder.Start()

        ' The administrator's part: the root is trusted and its CRL, empty, is in the data folder.
        Dim store As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        store.Add(New X509Certificate2(Root.GetEncoded()))
        Directory.CreateDirectory(ValidatorDir & "crls")
        Dim crl As New X509V2CrlGenerator()
        crl.SetIssuerDN(Root.SubjectDN)
        crl.SetThisUpdate(DateTime.UtcNow.AddHours(-1))
        crl.SetNextUpdate(DateTime.UtcNow.AddDays(7))
        File.WriteAllBytes(ValidatorDir & "crls" & Path.DirectorySeparatorChar & "root.crl", crl.Generate(New Asn1SignatureFactory("SHA256WITHRSA", RootKey.Private)).GetEncoded())
        Try
            ' As PIVCheckAPICore.PKIManager: the PKI plug-in is registered with the framework, then the manager made.
            Dim frameworkType As Type = Api("Evsator.Application.Framework.IApplicationFramework")
            Dim framework As Object = Api("Evsator.Application.Framework.AppFramework").GetMethod("Init", New Type() {GetType(Boolean)}).Invoke(Nothing, New Object() {False})
            Dim plugin As Object = Activator.CreateInstance(Api("Evsator.PivCheck.Blacklists.Plugins.PkiPlugin"))
            plugin.Initialize(frameworkType.GetProperty("ConfigSerializer").GetValue(framework), frameworkType.GetProperty("LicenseController").GetValue(framework))
            Dim manager As Object = Activator.CreateInstance(Api("Evsator.PIVCheckAPI.PKIManager"), True)
            Dim validate As MethodInfo = Api("Evsator.PIVCheckAPI.IPKIManager").GetMethod("ValidateCertificate")
            Dim noFlags As Object = [Enum].ToObject(Api("Evsator.PIVCheckAPI.CPVFlags"), 0)

            ' strict: CheckCertWithOCSP's first pass; weakened: its second pass with the default DB settings
            For Each strict As Boolean In New Boolean() {True, False}
                For Each card As BcCertificate In New BcCertificate() {good, revoked}
                    Dim context As Object = Activator.CreateInstance(Api("Evsator.PIVCheckAPI.CertificateValidationContext"),
                        New Object() {card.GetEncoded(), New String() {url}, 5, noFlags, True, strict, strict, New String() {}, New String() {}})
                    Dim failure As Exception = Nothing
                    Try
                        validate.Invoke(manager, New Object() {context})
                    Catch ex As TargetInvocationException
                        failure = ex.InnerException
                    End Try
                    If card Is good Then
                        Assert.Null(failure)
                    Else
                        ' the PKIException that CheckCertWithOCSP reports as "invalid"
                        Assert.Equal("Evsator.PIVCheckAPI.PKIException", failure.GetType().FullName)
                        Assert.Contains("revoked", failure.Message)
                    End If
                Next
            Next
        Finally
            store.Remove(New X509Certificate2(Root.GetEncoded()))
            store.Close()
            listener.Close()
        End Try
    End Sub
End Class
