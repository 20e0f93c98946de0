Imports System.IO
Imports CCServerConfig
Imports D = CCServerConfig.Tests.FormDriverTests

''' <summary>The jobs of the config program, driven through its forms under Xvfb.</summary>
Public Class ConfigFormsTests

    <Fact>
    Public Sub SelectTab_TurnsComponentsOnAndOff_InConfigXml()
        D.WriteConfig(Sub(doc) doc.SelectSingleNode("config/braveVan").InnerText = "true")
        Using frm As New frmConfig
            frm.Show()
            Assert.True(D.Find(Of CheckBox)(frm, "chkBraveVan").Checked)
            Assert.False(D.Find(Of CheckBox)(frm, "chkCertScheduler").Checked)
            D.Find(Of CheckBox)(frm, "chkNornetroListener").Checked = True
            D.Find(Of CheckBox)(frm, "chkCertScheduler").Checked = True
            D.Find(Of CheckBox)(frm, "chkBraveVan").Checked = False
            D.Click(D.Find(Of Button)(frm, "btnOk"))
        End Using
        Dim root As XmlNode = D.ReadConfig().DocumentElement
        Assert.Equal("True", root("nornetroListener").InnerText)
        Assert.Equal("True", root("certScheduler").InnerText)
        Assert.Equal("False", root("braveVan").InnerText)
        Assert.Equal("False", root("alveZa").InnerText)
        Assert.Equal("2001", root.SelectSingleNode("nornetroListenerConfig/port/@value").Value)
    End Sub

    <Fact>
    Public Sub NornetroListenerDialog_SavesPortUrlReaderAndPassword_AndShowsThemAgain()
        D.WriteConfig()
        Using frm As New frmConfigNornetroListener
            frm.Show()
            Assert.Equal("2001", D.Find(Of TextBox)(frm, "txtPort").Text)
            Assert.Equal("NORNETROListener", D.Find(Of TextBox)(frm, "txtNornetroDb").Text)
            D.Answer(Of frmAddUrl)(Sub(dlg)
                                       dlg.Controls.OfType(Of TextBox)().Single().Text = "http://127.0.0.1:8080/ocsp"
                                       D.Click(dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK"))
                                   End Sub)
            D.Click(D.Find(Of Button)(frm, "btnAddUrl"))
            D.Answer(Of frmAddNornetro)(Sub(dlg)
                                            D.Find(Of TextBox)(dlg, "txtIP").Text = "127.0.0.1"
                                            D.Find(Of TextBox)(dlg, "txtPort").Text = "4001"
                                            D.Find(Of TextBox)(dlg, "txtTimezone").Text = "-5"
                                            D.Find(Of TextBox)(dlg, "txtXmlIP").Text = "127.0.0.1"
                                            D.Find(Of TextBox)(dlg, "txtXmlPort").Text = "4002"
                                            D.Click(D.Find(Of Button)(dlg, "btnOK"))
                                        End Sub)
            D.Click(D.Find(Of Button)(frm, "btnAddNornetro"))
            D.Find(Of TextBox)(frm, "txtPort").Text = "2101"
            D.Find(Of TextBox)(frm, "txtNornetroSqlServer").Text = "127.0.0.1,1433"
            D.Find(Of TextBox)(frm, "txtAppRolePassword").Text = "s3cret"
            D.Find(Of TextBox)(frm, "txtAppRolePassword2").Text = "s3cret"
            D.Click(D.Find(Of Button)(frm, "btnOk"))
        End Using

        Dim root As XmlNode = D.ReadConfig().DocumentElement
        Dim app As XmlNode = root("nornetroListenerConfig")
        Assert.Equal("2101", app.SelectSingleNode("port/@value").Value)
        Assert.Equal("Server=127.0.0.1,1433;Database=NORNETROListener;Trusted_Connection=yes", app.SelectSingleNode("connString/@value").Value)
        Dim reader As XmlNode = app.SelectSingleNode("nornetroReader")
        Assert.Equal({"127.0.0.1", "4001", "-5"}, {reader.Attributes("ip").Value, reader.Attributes("port").Value, reader.Attributes("timezoneOffset").Value})
        Assert.Equal("4002", reader.SelectSingleNode("xmlServer/@port").Value)
        Assert.Contains("http://127.0.0.1:8080/ocsp", root.SelectSingleNode("certCheckConfig/evsatorOcspUrls").InnerText)
        Dim strStored As String = root.SelectSingleNode("velocityConfig/appRolePassword").InnerText
        Assert.NotEqual("s3cret", strStored)
        Assert.Equal("s3cret", D.Decrypt(strStored))

        Using frm As New frmConfigNornetroListener
            frm.Show()
            Assert.Equal("2101", D.Find(Of TextBox)(frm, "txtPort").Text)
            Assert.Equal(1, D.Find(Of ListBox)(frm, "lstNornetro").Items.Count)
            Assert.Equal("s3cret", D.Find(Of TextBox)(frm, "txtAppRolePassword").Text)
        End Using
    End Sub

    ''' <summary>A reader address already listed is refused, whatever the case of its letters.</summary>
    <Fact>
    Public Sub NornetroListenerDialog_RefusesAReaderAddressAlreadyListed_InAnyCase()
        D.WriteConfig(Sub(doc)
                          Dim reader As XmlElement = doc.CreateElement("nornetroReader")
                          reader.SetAttribute("ip", "Reader-A")
                          reader.SetAttribute("port", "4001")
                          doc.SelectSingleNode("config/nornetroListenerConfig").AppendChild(reader)
                      End Sub)
        D.MessageTitles.Clear()
        Using frm As New frmConfigNornetroListener
            frm.Show()
            D.Answer(Of frmAddNornetro)(Sub(dlg)
                                            D.Find(Of TextBox)(dlg, "txtIP").Text = "reader-a"
                                            D.Find(Of TextBox)(dlg, "txtPort").Text = "4002"
                                            D.Click(D.Find(Of Button)(dlg, "btnOK"))
                                        End Sub)
            D.Click(D.Find(Of Button)(frm, "btnAddNornetro"))
            Assert.Equal({"Duplicate Error"}, D.MessageTitles)
            Assert.Equal(1, D.Find(Of ListBox)(frm, "lstNornetro").Items.Count)
        End Using
    End Sub

    ''' <summary>Each component dialog keeps the app-role password encrypted in velocityConfig and shows it decrypted.</summary>
    <Theory>
    <InlineData(GetType(frmConfigBraveVan))>
    <InlineData(GetType(frmConfigTouchSecureListener))>
    <InlineData(GetType(frmConfigUnattendedEnrollment))>
    <InlineData(GetType(frmConfigCertScheduler))>
    <InlineData(GetType(frmConfigEnrollmentListener))>
    Public Sub ComponentDialog_StoresAppRolePasswordEncrypted_AndReadsItBack(ByVal formType As Type)
        D.WriteConfig()
        Using frm As Form = DirectCast(Activator.CreateInstance(formType), Form)
            frm.Show()
            D.Find(Of TextBox)(frm, "txtAppRolePassword").Text = "pw-" & formType.Name
            D.Find(Of TextBox)(frm, "txtAppRolePassword2").Text = "pw-" & formType.Name
            D.Click(D.Find(Of Button)(frm, "btnOk"))
        End Using
        Dim strStored As String = D.ReadConfig().SelectSingleNode("config/velocityConfig/appRolePassword").InnerText
        Assert.Equal("pw-" & formType.Name, D.Decrypt(strStored))
        Using frm As Form = DirectCast(Activator.CreateInstance(formType), Form)
            frm.Show()
            Assert.Equal("pw-" & formType.Name, D.Find(Of TextBox)(frm, "txtAppRolePassword").Text)
        End Using
    End Sub

    ''' <summary>A password stored as plain text (plaintext="true") is saved encrypted when OK is pressed with it unchanged.</summary>
    <Fact>
    Public Sub CertSchedulerDialog_SavesAPlainTextPasswordEncrypted_OnAnUnchangedOk()
        D.WriteConfig(Sub(doc)
                          Dim password As XmlElement = DirectCast(doc.SelectSingleNode("config/velocityConfig/appRolePassword"), XmlElement)
                          password.InnerText = "plain-pw"
                          password.SetAttribute("plaintext", "true")
                      End Sub)
        D.MessageTitles.Clear()
        D.Answer(Of frmConfigCertScheduler)(Sub(f) Return) ' starts the timer that closes the message box
        Using frm As New frmConfigCertScheduler
            frm.Show()
            D.Click(D.Find(Of Button)(frm, "btnOk"))
        End Using
        Assert.Empty(D.MessageTitles)
        Dim nd As XmlNode = D.ReadConfig().SelectSingleNode("config/velocityConfig/appRolePassword")
        Assert.Null(nd.Attributes("plaintext"))
        Assert.Equal("plain-pw", D.Decrypt(nd.InnerText))
    End Sub

    <Fact>
    Public Sub AddNornetroDialog_RefusesAnEmptyPort()
        D.MessageTitles.Clear()
        D.Answer(Of Form)(Sub(f) Return) ' starts the timer that closes the message box
        Using dlg As New frmAddNornetro
            dlg.Show()
            D.Find(Of TextBox)(dlg, "txtIP").Text = "127.0.0.1"
            D.Click(D.Find(Of Button)(dlg, "btnOK"))
            Assert.Equal({"Invalid Data"}, D.MessageTitles)
            Assert.NotEqual(DialogResult.OK, dlg.DialogResult)
            Assert.Null(dlg.m_objReaderData)
        End Using
    End Sub

    <Fact>
    Public Sub DbButton_CreatesTheNornetroListenerDatabase_ThenSaysItExists()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "CCServerConfigTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(strDir, "schema"))
        File.WriteAllText(Path.Combine(strDir, "ntlm"), "DOMAIN:tester:secret" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(strDir, "ntlm"))
        Dim server As New SqlServerStandIn.TdsServer(0, Path.Combine(strDir, "data"), Path.Combine(strDir, "schema"))
        server.Start()
        Try
            Dim strServer As String = "127.0.0.1," & server.Port
            D.WriteConfig(Sub(doc)
                              doc.SelectSingleNode("config/velocityConfig/sqlServer").InnerText = strServer
                              doc.SelectSingleNode("config/velocityConfig/appRole").InnerText = ""
                              doc.SelectSingleNode("config/nornetroListenerConfig/disableNornetroDb/@value").Value = "false"
                              doc.SelectSingleNode("config/nornetroListenerConfig/connString/@value").Value = "Server=" & strServer & ";Database=NORNETROListener;Trusted_Connection=yes"
                          End Sub)
            Dim statuses As New List(Of String)
            Using frm As New frmConfig
                frm.Show()
                For i As Integer = 1 To 2
                    D.Answer(Of frmDb)(Sub(dlg)
                                           D.Click(D.Find(Of Button)(dlg, "btnInstall"))
                                           statuses.Add(D.Find(Of TextBox)(dlg, "txtStatus").Text)
                                           dlg.Close()
                                       End Sub)
                    D.Click(D.Find(Of Button)(frm, "btnDb"))
                Next
            End Using
            Assert.StartsWith("The database 'NORNETROListener' was created", statuses(0))
            Assert.True(statuses(0).Contains("Table Messages: present"), statuses(0))
            Assert.StartsWith("The database 'NORNETROListener' already exists", statuses(1))
            Assert.True(File.Exists(Path.Combine(strDir, "data", "NORNETROListener.db")))
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Get License loads CertValidator\CertValidator.dll beside the program and asks the licence server with
    ''' this machine's system id; the stand-in refuses, and the form says so and keeps no licence.
    ''' </summary>
    <Fact>
    Public Sub EvsatorLicenseTab_AsksWithTheSystemId_AndShowsTheRefusal()
        D.WriteConfig()
        Dim server As LicenseServerStandIn.LicenseServer = New LicenseServerStandIn.LicenseServer(0).Start()
        Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & server.Port)
        D.MessageTitles.Clear()
        D.MessageTexts.Clear()
        D.Answer(Of Form)(Sub(f) Return) ' starts the timer that closes the message box
        Try
            Using frm As New frmConfig
                frm.Show()
                D.Click(D.Find(Of Button)(frm, "btnEvsatorLicense"))
                Assert.Equal("", D.Find(Of TextBox)(frm, "txtEvsatorLicense").Text)
                Assert.True(D.Find(Of Button)(frm, "btnEvsatorLicense").Enabled)
            End Using
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
            server.Stop()
        End Try

        Assert.Equal({"License Error"}, D.MessageTitles)
        Assert.StartsWith("Error getting license: GetTempLicense failed with error: Exception: ", D.MessageTexts(0))
        Assert.Contains("403", D.MessageTexts(0))
        Dim validator As Object = Activator.CreateInstance(Reflection.Assembly.LoadFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CertValidator", "CertValidator.dll")).GetType("CertValidator.CEvsatorValidator"), "", Nothing, "", "")
        Dim strId As String = "", strError As String = ""
        Assert.True(validator.GetApiSystemId(strId, strError), strError)
        Assert.NotEqual("", strId)
        Assert.Contains("systemid=" & strId & "&", server.LastRequest)
    End Sub
End Class
