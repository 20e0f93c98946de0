Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports PamServicesStandIn

' ActivatePivCredential as 014 and 024 call it, against the PAM services stand-in on a free port.
' The endpoints come from this assembly's app.config, as the client's default constructors read
' them; each test points their addresses at the stand-in's port.
Public Class ActivationTests
    Implements IDisposable

    Private ReadOnly m_server As PamServer

    Public Sub New()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        SetEndpointPort(intPort)
        m_server = New PamServer(intPort)
        m_server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_server.Dispose()
    End Sub

    Private Shared Sub SetEndpointPort(ByVal intPort As Integer)
        Dim objClients = CType(ConfigurationManager.GetSection("system.serviceModel/client"), System.ServiceModel.Configuration.ClientSection)
        For Each ep As System.ServiceModel.Configuration.ChannelEndpointElement In objClients.Endpoints
            ep.Address = New Uri("http://127.0.0.1:" & intPort & "/" & ep.Name)
        Next
    End Sub

    <Fact>
    Public Sub ActivatesTheCardAndReturnsItsStatesAndBadgeId()
        Dim strModState As String = Nothing, strCredState As String = Nothing, strError As String = Nothing
        Dim arrBadgeIds() As String = Nothing

        Dim fOk As Boolean = PamSdk.CApi.CEnroller.ActivatePivCredential(New Byte() {&H30, &H82, 1}, New Byte() {&H30, 1, 2}, "70999100001234", strModState, strCredState, arrBadgeIds, strError)

        Assert.True(fOk, strError)
        Assert.Equal("ACTIVE", strModState)
        Assert.Equal("ACTIVE", strCredState)
        Assert.Equal(New String() {"70999100001234"}, arrBadgeIds)
        Assert.Equal("ACTIVE", m_server.Modules.Single().State)
        Assert.Equal(2, m_server.Credentials.Count)
    End Sub

    <Fact>
    Public Sub AnUnknownSecurityModuleIsNotActivated()
        Dim strError As String = Nothing
        Dim objId As New PamSdk.SecurityModuleManagerImpl.SecurityModuleId()
        objId.id = "SM99"

        Assert.False(PamSdk.CApi.ActivateSecurityModule(objId, strError))

        Assert.StartsWith("Activate exception: NoSuchSecurityModuleException", strError)
    End Sub

    <Fact>
    Public Sub TheServiceDownFailsTheImport()
        m_server.Dispose()
        Dim strModState As String = Nothing, strCredState As String = Nothing, strError As String = Nothing
        Dim arrBadgeIds() As String = Nothing

        Assert.False(PamSdk.CApi.CEnroller.ActivatePivCredential(New Byte() {&H30, &H82, 1}, New Byte() {1}, "1", strModState, strCredState, arrBadgeIds, strError))

        Assert.StartsWith("ImportPivCert failed: Exception importing security module: ", strError)
    End Sub
End Class
