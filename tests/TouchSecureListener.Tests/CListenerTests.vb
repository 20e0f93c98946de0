Imports CAK
Imports CertSdk

''' <summary>
''' A reader's requests over TCP to the listener that CListener starts, answered from the Velocity
''' database and recorded as integrated events.
''' </summary>
Public Class CListenerTests
    Implements IClassFixture(Of ListenerFixture)

    Private Const FASCN_HEX As String = "d4e739da739ced39ce739d836858210842108421384210c3f2"
    Private ReadOnly m_fx As ListenerFixture

    Public Sub New(fx As ListenerFixture)
        m_fx = fx
    End Sub

    Private Shared Function HolderCert() As Byte()
        Return ListenerFixture.MakeCert("CN=Card Holder " & Guid.NewGuid().ToString("N") & ", SERIALNUMBER=" & FASCN_HEX)
    End Function

    <Fact>
    Public Sub CertOfActiveUserIsValidWithFascnAndRecorded()
        Dim bCert() As Byte = HolderCert()
        m_fx.AddUserCert(101, bCert, "A")

        Dim objResponse As PivCardAuthenticationResponse = m_fx.SendRequest(ListenerFixture.PivCertTlv(bCert, False))

        Assert.Equal(CertificateStatus.VALID, objResponse.certificateStatus)
        Assert.Equal(FASCN_HEX, BitConverter.ToString(objResponse.fascn).Replace("-", "").ToLowerInvariant())
        Assert.Equal(FASCN_HEX, m_fx.WaitForEventP2(CTouchSecureEvent.VALID_VELOCITY_CERT_STATUS, FASCN_HEX))
    End Sub

    <Fact>
    Public Sub CertNotInDatabaseIsInvalidAndRecorded()
        Dim objResponse As PivCardAuthenticationResponse = m_fx.SendRequest(ListenerFixture.PivCertTlv(HolderCert(), False))

        Assert.Equal(CertificateStatus.INVALID, objResponse.certificateStatus)
        Assert.Equal(FASCN_HEX, m_fx.WaitForEventP2(CTouchSecureEvent.INVALID_VELOCITY_CERT_STATUS, FASCN_HEX))
    End Sub

    <Fact>
    Public Sub GzipCertTlvIsReadTheSame()
        Dim bCert() As Byte = HolderCert()
        m_fx.AddUserCert(102, bCert, "A")

        Dim objResponse As PivCardAuthenticationResponse = m_fx.SendRequest(ListenerFixture.PivCertTlv(bCert, True))

        Assert.Equal(CertificateStatus.VALID, objResponse.certificateStatus)
        Assert.Equal(FASCN_HEX, BitConverter.ToString(objResponse.fascn).Replace("-", "").ToLowerInvariant())
    End Sub

    <Fact>
    Public Sub StartKeepsTheLogOfAnEarlierRun()
        Assert.Contains(m_fx.m_strEarlierRunLine, File.ReadAllText(m_fx.m_strLogFile))
    End Sub

    <Fact>
    Public Sub MalformedRequestIsRecordedAndListenerGoesOnServing()
        Dim bTlv() As Byte = ListenerFixture.PivCertTlv(HolderCert(), False)
        bTlv(0) = &H54

        Assert.Equal(CertificateStatus.INVALID, m_fx.SendRequest(bTlv).certificateStatus)
        Assert.Equal("Exception: Invalid PivCertTlv tag 20", m_fx.WaitForEventP2(CTouchSecureEvent.ERROR_PROCESSING_MSG, "Exception: Invalid PivCertTlv"))

        Dim bCert() As Byte = HolderCert()
        m_fx.AddUserCert(103, bCert, "A")
        Assert.Equal(CertificateStatus.VALID, m_fx.SendRequest(ListenerFixture.PivCertTlv(bCert, False)).certificateStatus)
    End Sub

End Class
