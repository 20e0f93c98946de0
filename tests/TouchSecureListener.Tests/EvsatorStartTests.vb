''' <summary>
''' Stands in for CertValidator.dll in the test: the listener finds this class by name in the
''' assembly file at certValidatorPath.
''' </summary>
Public Class CEvsatorValidator
    Public Sub New(strLicense As String, arrOcspUrls As String(), strScvpUrl As String, strTimeout As String)
    End Sub
    Public Function GetApiSystemId(ByRef strId As String, ByRef strError As String) As Boolean
        strId = "TEST-SYSTEM-ID"
        Return True
    End Function
End Class

Public Class EvsatorStartTests

    ' CheckCA with the evsator API: the start needs the validator's system id, then the licence.
    <Fact>
    Public Sub CheckCaEvsatorStartDemandsSystemIdAndLicence()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "TouchSecureTests" & Guid.NewGuid().ToString("N"))
        Dim strValidatorDir As String = Path.Combine(strDir, "CertValidator")
        Directory.CreateDirectory(strValidatorDir)
        Dim strListenerXml As String = "<touchSecureListenerConfig><ip>127.0.0.1</ip><port>1</port><validateCertMode>ca</validateCertMode>" &
            "<certValidatorPath>" & strValidatorDir & "/</certValidatorPath></touchSecureListenerConfig>"
        Dim strCertCheckXml As String = "<certCheckApi>evsator</certCheckApi><certCheckType>ocsp</certCheckType><evsatorOcspUrls>http://127.0.0.1:1/ocsp</evsatorOcspUrls>"
        Dim strError As String = ""

        Assert.False(ListenerFixture.StartListener(strDir, New CListener(), strListenerXml, "127.0.0.1,1", strError, strCertCheckXml))
        Assert.StartsWith("DoInit failed with error: LoadRequiredConfig failed with error: GetEvsatorSystemId failed: LoadAssemblyFile failed", strError)

        File.Copy(GetType(CEvsatorValidator).Assembly.Location, Path.Combine(strValidatorDir, "CertValidator.dll"))
        Assert.False(ListenerFixture.StartListener(strDir, New CListener(), strListenerXml, "127.0.0.1,1", strError, strCertCheckXml))
        Assert.Equal("DoInit failed with error: LoadRequiredConfig failed with error: 'evsatorLicense' value not found; current API system id is: TEST-SYSTEM-ID", strError)
        Directory.Delete(strDir, True)
    End Sub

End Class
