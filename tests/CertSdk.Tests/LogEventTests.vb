''' <summary>
''' Each event family's LogEvent sends its event through the VelocityAdapter stand-in, which
''' writes it to the Velocity database's IntegratedEvents table.
''' </summary>
Public Class LogEventTests
    Implements IClassFixture(Of VelocityDbFixture)

    Private ReadOnly m_objDb As VelocityDbFixture

    Public Sub New(ByVal objDb As VelocityDbFixture)
        m_objDb = objDb
    End Sub

    Private Shared Function NewEvent(ByVal strFamily As String) As CVelocityEvent
        Select Case strFamily
            Case "CertCheck" : Return New CCertCheckEvent.CValidCertEvent("Tests", "piv", "CN=a,O=b")
            Case "CertCheckByXml" : Return New CCertCheckByXmlEvent.CInvalidCertEvent("Tests", "CN=a,O=b")
            Case "CertScheduler" : Return New CCertSchedulerEvent.CCredentialDisabled("Tests", 12, 34)
            Case "Pam" : Return New CPamEvent.CActivatedEvent("Tests", 34, "FASCN1")
            Case "TouchSecure" : Return New CTouchSecureEvent.CValidVelocityCertEvent("Tests", "reader1", "FASCN1")
            Case "UIEnrollment" : Return New CUIEnrollmentEvent.CRegistrationSucceededEvent("Tests", "client1", 34, 12)
            Case Else : Return New CUnattendedEnrollmentEvent.CServiceStartingEvent("Tests")
        End Select
    End Function

    ''' <summary>
    ''' Calls the LogEvent of the event's own family, as the components do.
    ''' </summary>
    Private Shared Function LogEvent(ByVal objEvent As CVelocityEvent, ByVal strSqlServer As String, ByRef strError As String) As Boolean
        Dim strDb As String = VelocityDbFixture.DATABASE
        Dim strPwd As String = VelocityDbFixture.APP_ROLE_PASSWORD
        Select Case True
            Case TypeOf objEvent Is CCertCheckEvent : Return CCertCheckEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
            Case TypeOf objEvent Is CCertCheckByXmlEvent : Return CCertCheckByXmlEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
            Case TypeOf objEvent Is CCertSchedulerEvent : Return CCertSchedulerEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
            Case TypeOf objEvent Is CPamEvent : Return CPamEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
            Case TypeOf objEvent Is CTouchSecureEvent : Return CTouchSecureEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
            Case TypeOf objEvent Is CUIEnrollmentEvent : Return CUIEnrollmentEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
            Case Else : Return CUnattendedEnrollmentEvent.LogEvent(objEvent, strSqlServer, strDb, strPwd, strError)
        End Select
    End Function

    <Theory>
    <InlineData("CertCheck")>
    <InlineData("CertCheckByXml")>
    <InlineData("CertScheduler")>
    <InlineData("Pam")>
    <InlineData("TouchSecure")>
    <InlineData("UIEnrollment")>
    <InlineData("UnattendedEnrollment")>
    Public Sub LogEventWritesTheEventToTheVelocityDatabase(ByVal strFamily As String)
        Dim objEvent As CVelocityEvent = NewEvent(strFamily)
        Dim strCount As String = "SELECT COUNT(*) FROM IntegratedEvents WHERE Address=@p0 AND EventID=@p1 AND P1=@p2 AND P2=@p3 AND P3=@p4"
        Dim arrValues() As Object = {"\\" & Environment.MachineName & "\Tests", objEvent.EventID, objEvent.P1, objEvent.P2, objEvent.P3}
        Dim intBefore As Integer = CInt(m_objDb.Scalar(strCount, arrValues))
        Dim strError As String = ""

        Assert.True(LogEvent(objEvent, m_objDb.m_strSqlServer, strError), strError)

        Assert.Equal(intBefore + 1, CInt(m_objDb.Scalar(strCount, arrValues)))
    End Sub

    <Fact>
    Public Sub LogEventWithoutAServerFailsAndWritesNothing()
        Dim intBefore As Integer = CInt(m_objDb.Scalar("SELECT COUNT(*) FROM IntegratedEvents"))
        Dim strError As String = ""

        Assert.False(LogEvent(NewEvent("Pam"), "", strError))

        Assert.Equal("sql server data is required", strError)
        Assert.Equal(intBefore, CInt(m_objDb.Scalar("SELECT COUNT(*) FROM IntegratedEvents")))
    End Sub

End Class
