Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports DalbeTia.Common
Imports DalbeTia.Common.Configuration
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
        Me.New(True)
    End Sub

    ''' <param name="bSettingsRows">False: the database as a new install leaves it, with no listener rows.</param>
    Friend Sub New(bSettingsRows As Boolean)
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "PIVCertConfigTests_" & Guid.NewGuid().ToString("N"))
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRoot, "008_CCServer", "schema"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(strDir, "data"), Path.Combine(strRoot, "008_CCServer", "schema"))
        Server.Start()
        ConnString = "Server=127.0.0.1," & Server.Port & ";Database=Velocity;User Id=sa;Password=sa;Pooling=false"
        If bSettingsRows Then Exec("INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES " &
             "('nornetroListener','enabled','True'),('nornetroListener','ip','127.0.0.1'),('nornetroListener','port','7001')," &
             "('nornetroListener','nornetroReader','127.0.0.2,8001,5|127.0.0.3,8002,5')," &
             "('certScheduler','enabled','True'),('certScheduler','checkIntervalHours','6'),('certScheduler','invalidCertAction','0')," &
             "('braveVan','ip','127.0.0.1');" &
             "INSERT INTO MiscProperties VALUES ('EnableDetailedLogging','1');" &
             "INSERT INTO Sites VALUES (1,'Main site');" &
             "INSERT INTO Workstations VALUES (3,@p0,1)", Environment.MachineName)
        GlobalResource.Instance.ConnectionString = ConnString
        GlobalResource.Instance.ApplicationRole = "rolepassword"
        GlobalResource.Instance.OperatorName = "tester"
        GlobalResource.Instance.WorkstationID = 3
    End Sub

    ''' <summary>Runs the SQL with the values as its parameters @p0, @p1, ...</summary>
    Public Function Exec(strSql As String, ParamArray arrValues() As Object) As DataTable
        Using conn As New SqlConnection(ConnString), cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            conn.Open()
            Dim dt As New DataTable
            Using rdr = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            Return dt
        End Using
    End Function

    Public Function Setting(strApp As String, strProperty As String) As String
        Return Convert.ToString(Exec("SELECT Value FROM PIVCertCheckingServiceConfig WHERE Application=@p0 AND Property=@p1", strApp, strProperty).Rows(0)(0))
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
        For Each txtField As TextBox In Ctl(Of Control)(frm, "txtMiYIP").Controls.OfType(Of TextBox)()
            txtField.Text = ""
        Next
        Ctl(Of MaskedTextBox)(frm, "txtDalriVexPort").Text = "7301"

        Assert.Equal("Data Invalid", ClickOk(frm))

        Assert.True(frm.Visible)
        Assert.Equal("127.0.0.1", m_fx.Setting("braveVan", "ip"))
        frm.Close()
    End Sub

    <Fact>
    Public Sub OnANewDatabaseTheAddressBoxesShowTheLocalAddressAndOkSavesEveryTab()
        Using fxNew As New VelocityFixture(False)
            Try
                Dim frm = OpenForm()
                Dim strLocal As String = Ctl(Of Control)(frm, "txtIP").Text
                Assert.Matches("^\d+\.\d+\.\d+\.\d+$", strLocal)
                Assert.Equal({strLocal, strLocal, strLocal}, {"txtMiYIP", "txtEnrollIP", "txtTouchIP"}.Select(Function(s) Ctl(Of Control)(frm, s).Text))

                Assert.Null(ClickOk(frm))

                Dim rows As DataTable = fxNew.Exec("SELECT Application, Value FROM PIVCertCheckingServiceConfig WHERE Property = 'ip' ORDER BY Application")
                Assert.Equal({"braveVan", "enrollmentListener", "nornetroListener", "touchSecureListener"}.Select(Function(s) s & ":" & strLocal),
                             rows.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString() & ":" & r(1).ToString()))
                Assert.Equal(8, fxNew.Exec("SELECT DISTINCT Application FROM PIVCertCheckingServiceConfig").Rows.Count)
            Finally
                GlobalResource.Instance.ConnectionString = m_fx.ConnString
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CertCheckApiTabShowsItsRowsAndSavesTheCheckTypeAndTimeout()
        m_fx.Exec("DELETE FROM PIVCertCheckingServiceConfig WHERE Application='certCheckApi';" &
                  "INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES ('certCheckApi','certCheckApi','1')," &
                  "('certCheckApi','evsatorLicense','stored licence text'),('certCheckApi','certCheckType','0'),('certCheckApi','certCheckTimeout','30')," &
                  "('certCheckApi','evsatorScvpUrl','http://127.0.0.1:9/scvp'),('certCheckApi','evsatorOcspUrls','http://127.0.0.1:9/a|http://127.0.0.1:9/b')")
        Dim frm = OpenForm()
        Assert.Equal(1, Ctl(Of ComboBox)(frm, "cmbCertApi").SelectedIndex)
        Assert.Equal("stored licence text", Ctl(Of TextBox)(frm, "txtEvsatorLicense").Text)
        Assert.Equal({"http://127.0.0.1:9/a", "http://127.0.0.1:9/b"}, Ctl(Of ListBox)(frm, "lstOcspUrls").Items.Cast(Of String)())

        Ctl(Of ComboBox)(frm, "cmbCertCheckType").SelectedIndex = 1
        Ctl(Of MaskedTextBox)(frm, "txtCertCheckTimeout").Text = "45"
        Assert.Null(ClickOk(frm))

        Assert.Equal("1", m_fx.Setting("certCheckApi", "certCheckType"))
        Assert.Equal("45", m_fx.Setting("certCheckApi", "certCheckTimeout"))
        Assert.Equal("stored licence text", m_fx.Setting("certCheckApi", "evsatorLicense"))
        Dim frmAgain = OpenForm()
        Assert.Equal(1, Ctl(Of ComboBox)(frmAgain, "cmbCertCheckType").SelectedIndex)
        frmAgain.Close()
    End Sub

    <Fact>
    Public Sub OcspUrlAddedThroughItsDialogIsSaved()
        Dim frm = OpenForm()
        Ctl(Of ComboBox)(frm, "cmbCertApi").SelectedIndex = 1
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick,
            Sub()
                Dim dlg = Application.OpenForms.OfType(Of PIVCertConfig.frmAddUrl)().FirstOrDefault()
                If dlg Is Nothing Then Return
                tmr.Stop()
                dlg.Controls.OfType(Of TextBox)().Single().Text = " http://127.0.0.1:9/added "
                dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
            End Sub
        tmr.Start()
        Ctl(Of Button)(frm, "btnAddUrl").PerformClick()
        tmr.Stop()
        Assert.Contains("http://127.0.0.1:9/added", Ctl(Of ListBox)(frm, "lstOcspUrls").Items.Cast(Of String)())

        Assert.Null(ClickOk(frm))

        Assert.EndsWith("http://127.0.0.1:9/added", m_fx.Setting("certCheckApi", "evsatorOcspUrls"))
    End Sub

    <Fact>
    Public Sub EnrollmentTabShowsItsRowsAndSavesPortCertCheckAndFascnUdf()
        m_fx.Exec("DELETE FROM PIVCertCheckingServiceConfig WHERE Application IN ('enrollmentListener','FASCNUdfConfig');" &
                  "INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES ('enrollmentListener','enabled','True')," &
                  "('enrollmentListener','ip','127.0.0.1'),('enrollmentListener','port','5001'),('enrollmentListener','certCheckPort','5002')," &
                  "('enrollmentListener','enrollmentCertCheck','True'),('FASCNUdfConfig','agencyCode','3'),('FASCNUdfConfig','personId','7')")
        Dim frm = OpenForm()
        Assert.Equal("5001", Ctl(Of MaskedTextBox)(frm, "txtEnrollPort").Text)
        Assert.True(Ctl(Of CheckBox)(frm, "chkCheckCerts").Checked)
        Assert.Equal(3D, Ctl(Of NumericUpDown)(frm, "cmbAgencyCode").Value)

        Ctl(Of MaskedTextBox)(frm, "txtEnrollPort").Text = "5101"
        Ctl(Of CheckBox)(frm, "chkCheckCerts").Checked = False
        Ctl(Of NumericUpDown)(frm, "cmbPersonId").Value = 9
        Assert.Null(ClickOk(frm))

        Assert.Equal("5101", m_fx.Setting("enrollmentListener", "port"))
        Assert.Equal("False", m_fx.Setting("enrollmentListener", "enrollmentCertCheck"))
        Assert.Equal("9", m_fx.Setting("FASCNUdfConfig", "personId"))
        Assert.Equal("3", m_fx.Setting("FASCNUdfConfig", "agencyCode"))
        Dim frmAgain = OpenForm()
        Assert.Equal(9D, Ctl(Of NumericUpDown)(frmAgain, "cmbPersonId").Value)
        frmAgain.Close()
    End Sub

    <Fact>
    Public Sub TouchSecureTabShowsItsRowsAndSavesEnabledAndPort()
        m_fx.Exec("DELETE FROM PIVCertCheckingServiceConfig WHERE Application='touchSecureListener';" &
                  "INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES ('touchSecureListener','enabled','False')," &
                  "('touchSecureListener','ip','127.0.0.1'),('touchSecureListener','port','6001')")
        Dim frm = OpenForm()
        Assert.False(Ctl(Of CheckBox)(frm, "chkTouchSecureListener").Checked)
        Assert.Equal("6001", Ctl(Of MaskedTextBox)(frm, "txtTouchPort").Text)

        Ctl(Of CheckBox)(frm, "chkTouchSecureListener").Checked = True
        Ctl(Of MaskedTextBox)(frm, "txtTouchPort").Text = "6101"
        Assert.Null(ClickOk(frm))

        Assert.Equal("True", m_fx.Setting("touchSecureListener", "enabled"))
        Assert.Equal("6101", m_fx.Setting("touchSecureListener", "port"))
        Dim frmAgain = OpenForm()
        Assert.Equal("6101", Ctl(Of MaskedTextBox)(frmAgain, "txtTouchPort").Text)
        frmAgain.Close()
    End Sub

    ''' <summary>The tab edits the default rows (CardProfileID 0); a card profile's own row neither shows nor is lost.</summary>
    <Fact>
    Public Sub FicamTabSavesTheDefaultValidationOptionsAndKeepsACardProfilesOwnRow()
        m_fx.Exec("DELETE FROM PIVCertCheckingServiceConfig WHERE Application='FRTCValidationOptions';" &
                  "INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value) VALUES ('FRTCValidationOptions','UseStrictNameChaining','True')," &
                  "('FRTCValidationOptions','UseStrictAKIDSKIDChaining','False'),('FRTCValidationOptions','CPVFlags','5'),('FRTCValidationOptions','LogLevel','2');" &
                  "INSERT INTO PIVCertCheckingServiceConfig (Application, Property, Value, CardProfileID) VALUES ('FRTCValidationOptions','UseStrictNameChaining','False',3)")
        Dim frm = OpenForm()
        Assert.True(Ctl(Of CheckBox)(frm, "CheckBox15").Checked)
        Assert.True(Ctl(Of CheckBox)(frm, "chk509Flags3").Checked)
        Assert.Equal(2, Ctl(Of ComboBox)(frm, "cmbLogLevel").SelectedIndex)

        Ctl(Of CheckBox)(frm, "CheckBox14").Checked = True
        Ctl(Of CheckBox)(frm, "chk509Flags3").Checked = False
        Assert.Null(ClickOk(frm))

        Dim rows As DataTable = m_fx.Exec("SELECT CardProfileID, Value FROM PIVCertCheckingServiceConfig WHERE Application='FRTCValidationOptions' AND Property IN ('UseStrictAKIDSKIDChaining','CPVFlags','UseStrictNameChaining') ORDER BY Property, CardProfileID")
        Assert.Equal({"0:1", "0:True", "0:True", "3:False"}, rows.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString() & ":" & r(1).ToString()))
        Dim frmAgain = OpenForm()
        Assert.True(Ctl(Of CheckBox)(frmAgain, "CheckBox14").Checked)
        Assert.False(Ctl(Of CheckBox)(frmAgain, "chk509Flags3").Checked)
        frmAgain.Close()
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

    <Fact>
    Public Sub ProductConfigCacheReadsTheDatabaseItIsGiven()
        Using fxOther As New VelocityFixture(False)
            GlobalResource.Instance.ConnectionString = m_fx.ConnString
            fxOther.Exec("INSERT INTO MiscProperties VALUES ('CacheSource','other database')")

            Assert.Equal("other database", New ProductConfigCache(fxOther.ConnString).GetValue("cachesource"))
        End Using
    End Sub

    <Fact>
    Public Sub CustomerCacheKeepsItsCustomersWhenAReloadFails()
        m_fx.Exec("INSERT INTO Customers VALUES ('Acme','http://crm.example/acme')")
        Try
            Dim cache As New CustomerCache(m_fx.ConnString)
            Assert.Equal("Acme", cache.GetList().Single().CustomerName)

            m_fx.Exec("UPDATE StoredProcedures SET Name='sp_GetCustomerNamesGone' WHERE Name='sp_GetCustomerNames'")
            cache.ReloadCache()
            Assert.Equal("Acme", cache.GetList().Single().CustomerName)
        Finally
            m_fx.Exec("UPDATE StoredProcedures SET Name='sp_GetCustomerNames' WHERE Name='sp_GetCustomerNamesGone'")
            m_fx.Exec("DELETE FROM Customers")
        End Try
    End Sub
End Class
