Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports DalbeTia.Common
Imports DalbeTia.Common.Database
Imports DalbeTia.Common.Log

''' <summary>
''' The SQL Server stand-in on 127.0.0.1 with the Velocity schema and a few settings rows; 015's
''' GlobalResource points at it, as the program's start does.
''' </summary>
Public Class VelocityFixture
    Implements IDisposable

    Public ReadOnly Server As SqlServerStandIn.TdsServer
    Public ReadOnly ConnString As String

    Public Sub New()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "PIVCertConfigTests_" & Guid.NewGuid().ToString("N"))
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRoot, "008_CCServer", "schema"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(strDir, "data"), Path.Combine(strRoot, "008_CCServer", "schema"))
        Server.Start()
        ConnString = "Server=127.0.0.1," & Server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"
        Exec("INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES " &
             "('nornetroListener','enabled','True'),('nornetroListener','ip','127.0.0.1'),('nornetroListener','port','7001')," &
             "('nornetroListener','nornetroReader','127.0.0.2,8001,5|127.0.0.3,8002,5')," &
             "('certScheduler','enabled','True'),('certScheduler','checkIntervalHours','6'),('certScheduler','invalidCertAction','0')," &
             "('braveVan','ip','127.0.0.1');" &
             "INSERT INTO MiscProperties VALUES ('EnableDetailedLogging','1');" &
             "INSERT INTO Sites VALUES (1,'Main site');" &
             "INSERT INTO Workstations VALUES (3,'" & Environment.MachineName & "',1)")
        GlobalResource.Instance.ConnectionString = ConnString
        GlobalResource.Instance.ApplicationRole = "rolepassword"
        GlobalResource.Instance.OperatorName = "tester"
        GlobalResource.Instance.WorkstationID = 3
    End Sub

    Public Function Exec(strSql As String) As DataTable
        Using conn As New SqlConnection(ConnString)
            conn.Open()
            Dim dt As New DataTable
            Using rdr = New SqlCommand(strSql, conn).ExecuteReader()
                dt.Load(rdr)
            End Using
            Return dt
        End Using
    End Function

    Public Function Setting(strApp As String, strProperty As String) As String
        Return Convert.ToString(Exec("SELECT Value FROM PIVCertCheckingServiceConfig WHERE Application='" & strApp & "' AND Property='" & strProperty & "'").Rows(0)(0))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

<CollectionDefinition("Velocity")>
Public Class VelocityCollection
    Implements ICollectionFixture(Of VelocityFixture)
End Class

<Collection("Velocity")>
Public Class FrmConfigTests

    Private ReadOnly m_fx As VelocityFixture

    Public Sub New(fx As VelocityFixture)
        m_fx = fx
    End Sub

    Private Shared Function Ctl(Of T)(frm As Form, strName As String) As T
        Return CType(frm.GetType().GetProperty(strName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(frm), T)
    End Function

    ''' <summary>A new start: each settings class loads its rows again on first use, then frmConfig is shown.</summary>
    Private Shared Function OpenForm() As PIVCertConfig.frmConfig
        For Each t As Type In GetType(PIVCertConfig.CConfigData.NORNETROConfig).Assembly.GetTypes()
            Dim fld As FieldInfo = t.GetField("_Instance", BindingFlags.Static Or BindingFlags.NonPublic)
            If t.Namespace = "PIVCertConfig.CConfigData" AndAlso fld IsNot Nothing Then fld.SetValue(Nothing, Nothing)
        Next
        Dim frm As New PIVCertConfig.frmConfig
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Clicks OK; a message box it opens is closed and its caption returned.</summary>
    Private Shared Function ClickOk(frm As Form) As String
        Dim strCaption As String = Nothing
        Dim tmr As New Timer With {.Interval = 300}
        AddHandler tmr.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If f IsNot frm AndAlso f.Visible Then
                        strCaption = f.Text
                        f.Close()
                    End If
                Next
            End Sub
        tmr.Start()
        Ctl(Of Button)(frm, "btnOk").PerformClick()
        Application.DoEvents()
        tmr.Stop()
        Return strCaption
    End Function

    <Fact>
    Public Sub NornetroListenerAddressEditedInTheFormIsSavedAndReloaded()
        Dim frm = OpenForm()
        Assert.Equal("127.0.0.1", Ctl(Of Control)(frm, "txtIP").Text)
        Assert.Equal("7001", Ctl(Of MaskedTextBox)(frm, "txtPort").Text)

        Ctl(Of Control)(frm, "txtIP").Text = "127.0.0.9"
        Ctl(Of MaskedTextBox)(frm, "txtPort").Text = "7101"
        Assert.Null(ClickOk(frm))

        Assert.True(frm.IsDisposed OrElse Not frm.Visible)
        Assert.Equal("127.0.0.9", m_fx.Setting("nornetroListener", "ip"))
        Assert.Equal("7101", m_fx.Setting("nornetroListener", "port"))
        Assert.Equal("127.0.0.2,8001,5|127.0.0.3,8002,5", m_fx.Setting("nornetroListener", "nornetroReader"))
        Dim frmAgain = OpenForm()
        Assert.Equal("127.0.0.9", Ctl(Of Control)(frmAgain, "txtIP").Text)
        frmAgain.Close()
    End Sub

    <Fact>
    Public Sub SchedulerIntervalAndActionAreSavedWithAnAuditRow()
        Dim frm = OpenForm()
        Assert.Equal(6D, Ctl(Of NumericUpDown)(frm, "cmbHours").Value)

        Ctl(Of NumericUpDown)(frm, "cmbHours").Value = 3
        Ctl(Of ComboBox)(frm, "cmbInvalidAction").SelectedIndex = 1
        Assert.Null(ClickOk(frm))

        Assert.Equal("3", m_fx.Setting("certScheduler", "checkIntervalHours"))
        Assert.Equal("1", m_fx.Setting("certScheduler", "invalidCertAction"))
        Dim audit As DataTable = m_fx.Exec("SELECT OperatorName, WorkstationID, SecurityDomain FROM OperatorDetailLog WHERE ActionTaken = 'Scheduled User Cert Check Interval Hours is changed from 6 to 3'")
        Assert.Equal(1, audit.Rows.Count)
        Assert.Equal("tester", audit.Rows(0)("OperatorName"))
        Assert.Equal("Main site", audit.Rows(0)("SecurityDomain"))
    End Sub

    <Fact>
    Public Sub OkRefusesAnEmptyBraveVanAddressAndSavesNothing()
        Dim frm = OpenForm()
        Ctl(Of Control)(frm, "txtMiYIP").Text = ""
        Ctl(Of MaskedTextBox)(frm, "txtDalriVexPort").Text = "7301"

        Assert.Equal("Data Invalid", ClickOk(frm))

        Assert.True(frm.Visible)
        Assert.Equal("127.0.0.1", m_fx.Setting("braveVan", "ip"))
        frm.Close()
    End Sub
End Class

<Collection("Velocity")>
Public Class DalbeTiaCommonTests

    Private ReadOnly m_fx As VelocityFixture

    Public Sub New(fx As VelocityFixture)
        m_fx = fx
    End Sub

    <Fact>
    Public Sub PoolLendsOpenAppRoleConnectionsAndTakesThemBack()
        Dim first As DbConnection = ConnectionPool.Instance.AquireConnection(m_fx.ConnString, "rolepassword")
        Dim second As DbConnection = ConnectionPool.Instance.AquireConnection(m_fx.ConnString, "rolepassword")

        Assert.NotEqual(first.PoolId, second.PoolId)
        Assert.Equal(ConnectionState.Open, first.SqlCon.State)
        Assert.Equal("rolepassword", first.AppRole)
        ConnectionPool.Instance.ReleaseConnection(second.PoolId)
        Assert.Equal(second.PoolId, ConnectionPool.Instance.AquireConnection(m_fx.ConnString, "rolepassword").PoolId)
        ConnectionPool.Instance.ReleaseConnection(first.PoolId)
        ConnectionPool.Instance.ReleaseConnection(second.PoolId)
    End Sub

    <Fact>
    Public Sub LoggerWritesDebugEntriesOnlyAtTheDebugLevel()
        Logger.Instance.WriteLog("logger test")
        Dim appender = CType(log4net.LogManager.GetRepository().GetAppenders().First(Function(a) TypeOf a Is log4net.Appender.FileAppender), log4net.Appender.FileAppender)
        Dim strTag As String = Guid.NewGuid().ToString("N")

        Logger.Instance.LogMode = Logger.LoggingMode.NORMAL
        Logger.Instance.DebugLog("normal " & strTag)
        Logger.Instance.LogMode = Logger.LoggingMode.DEBUG
        Logger.Instance.DebugLog("debug " & strTag)
        Logger.Instance.LogMode = Logger.LoggingMode.NORMAL

        Dim strLog As String
        Using fs As New FileStream(appender.File, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), rdr As New StreamReader(fs)
            strLog = rdr.ReadToEnd()
        End Using
        Assert.Contains("|DEBG|MSG=debug " & strTag, strLog)
        Assert.DoesNotContain("normal " & strTag, strLog)
    End Sub
End Class
