Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports LicenseServerStandIn
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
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
        Return generator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", RootKey.Private))
    End Function

    ''' <summary>The registry values are set just before CDb reads them: Mono's registry is shared by the machine.</summary>
    Private Shared Function CDb(port As Integer) As Object
        Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Torvodor Electronics\Velocity\Database"
        Microsoft.Win32.Registry.SetValue(KEY, "ServerName", "127.0.0.1," & port)
        Microsoft.Win32.Registry.SetValue(KEY, "Database", "Velocity")
        Return Activator.CreateInstance([Assembly].LoadFile(ValidatorDir & "CertValidator.dll").GetType("CertValidator.CDb"), True)
    End Function

    Private Shared Sub Exec(port As Integer, sql As String)
        Using conn As New SqlConnection("Server=127.0.0.1," & port & ";Database=Velocity;Trusted_Connection=yes;Pooling=False"), cmd As New SqlCommand(sql, conn)
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub CorestreetCheckCertAnswersValidAndInvalidThroughThePSGCorestreetComponent()
        Dim good As BcCertificate = Issue("CN=Good Card", NewKey().Public, False)
        Dim revoked As BcCertificate = Issue("CN=Revoked Card", NewKey().Public, False)
        Dim status As String = Path.GetTempFileName()
        File.WriteAllText(status, New X509Certificate2(revoked.GetEncoded()).SerialNumber & vbLf)
        Environment.SetEnvironmentVariable("PSGCORESTREET_STATUS_FILE", status)
        Try
            Dim checkCert As MethodInfo = [Assembly].LoadFile(ValidatorDir & "CertValidator.dll").GetTypes().First(Function(t) LCase(t.Name) = "ccorestreetvalidator").GetMethod("CheckCert")
            Dim args As Object() = {good.GetEncoded(), "", "", "", ""}
            Assert.True(checkCert.Invoke(Nothing, args))
            Assert.Equal({"valid", ""}, {args(3), args(4)})
            Assert.Contains("Good Card", CStr(args(1)))
            args = New Object() {revoked.GetEncoded(), "", "", "", ""}
            Assert.True(checkCert.Invoke(Nothing, args))
            Assert.Equal({"invalid", "certificate is revoked"}, {args(3), args(2)})
        Finally
            Environment.SetEnvironmentVariable("PSGCORESTREET_STATUS_FILE", Nothing)
            File.Delete(status)
        End Try
    End Sub

    ''' <summary>CDb as each check method makes it: the registry names the SQL Server stand-in, which holds the Velocity schema.</summary>
    <Fact>
    Public Sub TheDbSettingsComeFromTheServerTheRegistryNamesForTheCardProfile()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "CertValidatorTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "ntlm"), "DOMAIN:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(dir, "ntlm"))
        Dim server As New SqlServerStandIn.TdsServer(0, Path.Combine(dir, "data"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "008_CCServer", "schema"))
        server.Start()
        Try
            Exec(server.Port, "DELETE FROM PIVCertCheckingServiceConfig WHERE [Application] = 'FRTCValidationOptions'")
            Exec(server.Port, "INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value], CardProfileID) VALUES ('FRTCValidationOptions', 'CPVFlags', '3840', 0), ('FRTCValidationOptions', 'CPVFlags', '16', 7), ('FRTCValidationOptions', 'UseStrictNameChaining', 'True', 0)")
            Dim db As Object = CDb(server.Port)
            Dim err As String = ""
            Assert.False(db.GetVelocityDBMode(err))
            Exec(server.Port, "INSERT INTO VelocityServices (ServiceName, Installed) VALUES ('Velocity Cert Check Service', 1)")
            Assert.True(db.GetVelocityDBMode(err))
            Assert.Equal("16", db.GetPIVCertCheckSetting("FRTCValidationOptions", "CPVFlags", err, 7))
            Assert.Equal("3840", db.GetPIVCertCheckSetting("FRTCValidationOptions", "CPVFlags", err, 3))
            Assert.Equal("True", db.GetPIVCertCheckSetting("FRTCValidationOptions", "UseStrictNameChaining", err, 7))
            Assert.Equal("", db.GetPIVCertCheckSetting("FRTCValidationOptions", "UseStrictAKIDSKIDChaining", err, 7))
            Assert.Equal("", err)
        Finally
            server.Stop()
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetApiSystemIdReturnsTheSystemIdOfPIVCheckAPI()
        Dim id As String = "", err As String = ""
        Assert.True(Validator("", Nothing).GetApiSystemId(id, err))
        Assert.NotEqual("", id)
        Assert.Equal(Api("Evsator.PIVCheckAPI.PIVCheckAPICore").GetProperty("SystemID").GetValue(Nothing), id)
    End Sub

    ''' <summary>The validator's resolver stays hooked in the process: a name without a version, which it does not reference, is left to the default failure.</summary>
    <Fact>
    Public Sub AnAssemblyNameWithoutAVersionFailsAsNotFoundOnceAValidatorIsMade()
        Validator("", Nothing)
        Assert.Throws(Of FileNotFoundException)(Function() [Assembly].Load("NoSuchAssembly"))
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
End Class
