Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Runs the SQL Server stand-in on 127.0.0.1 with a Velocity database holding
''' PIVCertCheckingServiceConfig rows, and points 015's GlobalResource at it.
''' </summary>
Public Class VelocityDbFixture
    Implements IDisposable

    Private ReadOnly m_dir As String = Path.Combine(Path.GetTempPath(), "VelConfigTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_server As SqlServerStandIn.TdsServer

    Public Sub New()
        Directory.CreateDirectory(m_dir)
        File.WriteAllText(Path.Combine(m_dir, "Velocity.sql"),
            "CREATE TABLE PIVCertCheckingServiceConfig (Application TEXT, Property TEXT, Value TEXT, CardProfileID INTEGER DEFAULT 0);")
        m_server = New SqlServerStandIn.TdsServer(0, Path.Combine(m_dir, "data"), m_dir)
        m_server.Start()
        Dim strConn As String = "Server=127.0.0.1," & m_server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"

        Using conn As New SqlConnection(strConn)
            conn.Open()
            For Each row As String() In {
                New String() {"touchSecureListener", "enabled", "True"},
                New String() {"touchSecureListener", "ip", "10.1.2.3"},
                New String() {"touchSecureListener", "port", "9011"},
                New String() {"certScheduler", "enabled", "True"},
                New String() {"certScheduler", "checkIntervalHours", "6"},
                New String() {"certScheduler", "invalidCertAction", "1"},
                New String() {"certScheduler", "validCertAction", "0"},
                New String() {"certScheduler", "credentialDescriptions", "1"}}
                Using cmd As New SqlCommand("INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES (@a, @p, @v)", conn)
                    cmd.Parameters.AddWithValue("@a", row(0))
                    cmd.Parameters.AddWithValue("@p", row(1))
                    cmd.Parameters.AddWithValue("@v", row(2))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using

        DalbeTia.Common.GlobalResource.Instance.ConnectionString = strConn
        DalbeTia.Common.GlobalResource.Instance.ApplicationRole = "rolepassword"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_server.Stop()
    End Sub
End Class

Public Class VelConfigDbModeTests
    Implements IClassFixture(Of VelocityDbFixture)

    Public Sub New(fixture As VelocityDbFixture)
    End Sub

    <Fact>
    Public Sub TouchSecureSectionComesFromTheDatabaseRows()
        Dim nd As XmlNode = Nothing
        Dim strError As String = Nothing

        Assert.True(VelConfig.CConfig.GetTouchSecureListenerConfig(nd, strError), strError)

        Assert.Equal("touchSecureListenerConfig", nd.Name)
        Assert.Equal("10.1.2.3", nd.SelectSingleNode("ip").InnerText)
        Assert.Equal("9011", nd.SelectSingleNode("port").InnerText)
    End Sub

    <Fact>
    Public Sub SchedulerActionsAndCredentialsAreWrittenAsText()
        Dim nd As XmlNode = Nothing
        Dim strError As String = Nothing

        Assert.True(VelConfig.CConfig.GetCertSchedulerConfig(nd, strError), strError)

        Assert.Equal("6", nd.SelectSingleNode("checkIntervalHours").InnerText)
        Assert.Equal("disable", nd.SelectSingleNode("invalidCertAction").InnerText)
        Assert.Equal("", nd.SelectSingleNode("validCertAction").InnerText)
        Assert.Equal("piv", nd.SelectSingleNode("credentialDescriptions").InnerText)
    End Sub

    <Fact>
    Public Sub ServerInitFlagsFollowTheEnabledRows()
        Dim fNornetro, fBraveVan, fTouchSecure, fScheduler, fAlveZa, fEnrollment As Boolean
        Dim strError As String = Nothing

        Assert.True(VelConfig.CConfig.GetCCServerInit(fNornetro, fBraveVan, fTouchSecure, fScheduler, fAlveZa, fEnrollment, strError), strError)

        Assert.True(fTouchSecure)
        Assert.True(fScheduler)
        Assert.False(fNornetro)
        Assert.False(fEnrollment)
    End Sub
End Class
