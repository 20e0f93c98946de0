Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection

''' <summary>
''' The SQL Server stand-in with NORNETROListener rows written as 025 writes them, and the
''' service's config.xml beside DorveNix.exe pointing at it.
''' </summary>
Public Class ViewerFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "DorveNixTests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As SqlServerStandIn.TdsServer
    Public ReadOnly Request As Byte() = {&HFF, &HFF, &HFF, &HFF, &HC6, &HB, 0, 0, 0, 0, 0, 0, &HFE, &HFF, &HFF, &HFF}
    Public ReadOnly Response As Byte() = {&HFF, &HFF, &HFF, &HFF, &HC7, &HB, 0, 0, 0, 0, 0, 0, &HFE, &HFF, &HFF, &HFF}
    Public ReadOnly Day As New DateTime(2024, 3, 7)
    Public DayTransactionId As Long

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Directory.CreateDirectory(Dir)
        ' Mono's file dialog opens in the folder it last used, or on the Desktop once that folder is gone; a Save there
        ' in a folder that doesn't exist shows a box that no answer reaches, so its Desktop is a folder that does.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Dir)
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRoot, "008_CCServer", "schema"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Server = New SqlServerStandIn.TdsServer(0, Path.Combine(Dir, "data"), Path.Combine(strRoot, "008_CCServer", "schema"))
        Server.Start()
        Dim strConn As String = "Server=127.0.0.1," & Server.Port & ";Database=NORNETROListener;User Id=sa;Password=sa;Pooling=false"
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(GetType(DorveNix.frmMain).Assembly.Location), "config.xml"),
                          "<config><nornetroListenerConfig><connString value='" & strConn & "'/></nornetroListenerConfig></config>")
        Using conn As New SqlConnection(strConn)
            conn.Open()
            ' the inserts of 025's CDb: Messages, then ReaderTransactions, then the link, then the response; and the two logs
            For Each dt As DateTime In {Day.AddHours(10), Day.AddDays(-3)}
                Dim lngMessageId As Long = CLng(Exec(conn, "INSERT INTO NORNETROListener..Messages ([DateTime],ReaderIP,ReaderPort,BinaryMessage,MessageNumber) VALUES(@p0,'127.0.0.1',40001,@p1,3014); SELECT @@IDENTITY AS MessageID", dt, Request))
                Dim lngTransactionId As Long = CLng(Exec(conn, "INSERT INTO NORNETROListener..ReaderTransactions (MessageId) VALUES (@p0); SELECT @@IDENTITY AS ReaderTransactionID", lngMessageId))
                If dt = Day.AddHours(10) Then DayTransactionId = lngTransactionId
                Exec(conn, "UPDATE NORNETROListener..Messages SET ReaderTransactionId=@p0,ParsedData='<checkCertData><authCert>AAAA</authCert></checkCertData>',ResponseDescription='Sending 3015 reply message',BinaryResponse=@p1 WHERE MessageID=@p2", lngTransactionId, Response, lngMessageId)
                Exec(conn, "INSERT INTO NORNETROListener..Log_ReaderThread (Message,[DateTime]) VALUES (@p0,@p1)", "reader line " & dt.Day, dt)
                Exec(conn, "INSERT INTO NORNETROListener..Log_OcspThread (Message,[DateTime]) VALUES (@p0,@p1)", "ocsp line " & dt.Day, dt)
            Next
            ' the 3020 poll of the first transaction, with the certificate check's result and an error
            Exec(conn, "INSERT INTO NORNETROListener..Messages ([DateTime],ReaderIP,ReaderPort,MessageNumber,ReaderTransactionId,ResponseDescription,CertName,CertMsg,CertMsgType,MessageError) " &
                       "VALUES(@p0,'127.0.0.1',40002,3020,@p1,'Sending Cert Valid 3021 message','CN=Good Reader','certificate is not revoked','valid','Error sending response')",
                 Day.AddHours(10).AddMinutes(1), DayTransactionId)
        End Using
    End Sub

    ''' <summary>Runs the SQL with the values as its parameters @p0, @p1, ...</summary>
    Private Shared Function Exec(conn As SqlConnection, strSql As String, ParamArray arrValues() As Object) As Object
        Using cmd As New SqlCommand(strSql, conn)
            For i As Integer = 0 To UBound(arrValues)
                cmd.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

Public Class DorveNixTests
    Implements IClassFixture(Of ViewerFixture)

    Private ReadOnly m_fx As ViewerFixture

    Public Sub New(fx As ViewerFixture)
        m_fx = fx
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
    End Sub

    Private Shared Function Ctl(Of T)(frm As Form, strName As String) As T
        Return CType(frm.GetType().GetProperty(strName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(frm), T)
    End Function

    ''' <summary>Shows frmMain, picks the date range and clicks Refresh.</summary>
    Private Function OpenAndRefresh(dtStart As DateTime, dtEnd As DateTime) As DorveNix.frmMain
        Dim frm As New DorveNix.frmMain
        frm.Show()
        Application.DoEvents()
        Ctl(Of DateTimePicker)(frm, "dtStart").Value = dtStart
        Ctl(Of DateTimePicker)(frm, "dtEnd").Value = dtEnd
        Ctl(Of Button)(frm, "btnRefresh").PerformClick()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Answers the dialogs a click opens: a file dialog gets strFile and Save, a message box its button; returns their captions.</summary>
    Private Shared Function ClickAnsweringDialogs(btn As Button, strFile As String) As List(Of String)
        Dim captions As New List(Of String)
        Dim tmr As New Timer With {.Interval = 300}
        AddHandler tmr.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If TypeOf f Is DorveNix.frmMain OrElse Not f.Visible Then Continue For
                    If Not captions.Contains(f.Text) Then captions.Add(f.Text)
                    Dim ctls As List(Of Control) = AllControls(f)
                    Dim cmb = ctls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                    If cmb IsNot Nothing Then
                        cmb.Text = strFile
                        ctls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Save").PerformClick()
                    Else
                        ctls.OfType(Of Button).First().PerformClick()
                    End If
                    Exit For
                Next
            End Sub
        tmr.Start()
        btn.PerformClick()
        tmr.Stop()
        Return captions
    End Function

    Private Shared Function AllControls(c As Control) As List(Of Control)
        Dim l As New List(Of Control)
        For Each child As Control In c.Controls
            l.Add(child)
            l.AddRange(AllControls(child))
        Next
        Return l
    End Function

    <Fact>
    Public Sub RefreshShowsTheRowsInTheRangeAndTheFirstMessage()
        Dim frm = OpenAndRefresh(m_fx.Day, m_fx.Day.AddHours(23))
        Assert.Equal("reader line 7", Ctl(Of TextBox)(frm, "txtReaderLog").Text.Trim())
        Assert.Equal("ocsp line 7", Ctl(Of TextBox)(frm, "txtOcspLog").Text.Trim())
        Assert.Equal(1, Ctl(Of ComboBox)(frm, "cmbTransactions").Items.Count)
        Assert.Equal("3014", Ctl(Of TextBox)(frm, "txtMessageNumber").Text)
        Assert.Equal("127.0.0.1", Ctl(Of TextBox)(frm, "txtReaderIP").Text)
        Assert.Equal("Sending 3015 reply message", Ctl(Of TextBox)(frm, "txtResponseDescription").Text)
        frm.Close()
    End Sub

    ''' <summary>Under a day-first culture the pickers open on today and the queries read the picked days as the server does.</summary>
    <Fact>
    Public Sub UnderADayFirstCultureTheFormOpensOnTodayAndRefreshFindsTheRange()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Dim frm As New DorveNix.frmMain
        frm.Show()
        Application.DoEvents()
        Assert.Equal(Today, Ctl(Of DateTimePicker)(frm, "dtStart").Value)
        Assert.Equal(Today.AddDays(1).AddSeconds(-1), Ctl(Of DateTimePicker)(frm, "dtEnd").Value)
        frm.Close()

        frm = OpenAndRefresh(m_fx.Day, m_fx.Day.AddHours(23))
        Assert.Equal("reader line 7", Ctl(Of TextBox)(frm, "txtReaderLog").Text.Trim())
        Assert.Equal("ocsp line 7", Ctl(Of TextBox)(frm, "txtOcspLog").Text.Trim())
        Assert.Equal(1, Ctl(Of ComboBox)(frm, "cmbTransactions").Items.Count)
        frm.Close()
    End Sub

    <Fact>
    Public Sub BinaryRequestAndResponseWriteTheStoredBytes()
        Dim frm = OpenAndRefresh(m_fx.Day, m_fx.Day.AddHours(23))
        Ctl(Of TabControl)(frm, "tbLog").SelectedTab = Ctl(Of TabPage)(frm, "tbpMessageData")
        Application.DoEvents()
        Dim strRequest As String = Path.Combine(m_fx.Dir, "request.bin")
        Dim strResponse As String = Path.Combine(m_fx.Dir, "response.bin")
        ClickAnsweringDialogs(Ctl(Of Button)(frm, "btnBinaryRequest"), strRequest)
        ClickAnsweringDialogs(Ctl(Of Button)(frm, "btnBinaryResponse"), strResponse)
        Assert.Equal(m_fx.Request, File.ReadAllBytes(strRequest))
        Assert.Equal(m_fx.Response, File.ReadAllBytes(strResponse))
        frm.Close()
    End Sub

    ''' <summary>Delivers a key to the control as the keyboard does: key down, its character (Return), key up.</summary>
    Private Shared Sub PressKey(c As Control, key As Keys)
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
        For Each intMsg As Integer In If(key = Keys.Enter, {&H100, &H102, &H101}, {&H100, &H101})
            wndProc.Invoke(c, New Object() {Message.Create(c.Handle, intMsg, New IntPtr(key), IntPtr.Zero)})
        Next
    End Sub

    ''' <summary>Picked from the keyboard, as a user does: the transaction stays picked after Return.</summary>
    <Fact>
    Public Sub PickedTransactionAndMessageShowTheirFields()
        Dim frm = OpenAndRefresh(m_fx.Day.AddDays(-4), m_fx.Day.AddHours(23))
        Dim cmbTransactions = Ctl(Of ComboBox)(frm, "cmbTransactions")
        Assert.Equal(2, cmbTransactions.Items.Count)
        PressKey(cmbTransactions, If(cmbTransactions.Items.IndexOf("Transcation ID: " & m_fx.DayTransactionId) = 0, Keys.Up, Keys.Down))
        PressKey(cmbTransactions, Keys.Enter)
        Assert.Equal("2 total messages", Ctl(Of Label)(frm, "lblMessages").Text)
        PressKey(Ctl(Of ComboBox)(frm, "cmbMessages"), Keys.Down)
        Assert.Equal(m_fx.Day.AddHours(10).AddMinutes(1), CDate(Ctl(Of TextBox)(frm, "txtDateTime").Text))
        Assert.Equal("3020", Ctl(Of TextBox)(frm, "txtMessageNumber").Text)
        Assert.Equal("127.0.0.1", Ctl(Of TextBox)(frm, "txtReaderIP").Text)
        Assert.Equal("40002", Ctl(Of TextBox)(frm, "txtReaderPort").Text)
        Assert.Equal("Sending Cert Valid 3021 message", Ctl(Of TextBox)(frm, "txtResponseDescription").Text)
        Assert.Equal("Error sending response", Ctl(Of TextBox)(frm, "txtMessageError").Text)
        Assert.Equal("CN=Good Reader", Ctl(Of TextBox)(frm, "txtCertName").Text)
        Assert.Equal("certificate is not revoked", Ctl(Of TextBox)(frm, "txtCertMessage").Text)
        Assert.Equal("valid", Ctl(Of TextBox)(frm, "txtCertMessageType").Text)
        Assert.False(Ctl(Of Button)(frm, "btnParsedData").Enabled)
        frm.Close()
    End Sub

    ''' <summary>
    ''' Under Mono, Process.Start of the saved file runs the file itself rather than asking a shell (it turns to
    ''' xdg-open only for a file that isn't found): "Access denied", which the code shows as "File Open Error".
    ''' </summary>
    <Fact>
    Public Sub ParsedDataWritesTheXmlFileAndAsksToOpenIt()
        Dim frm = OpenAndRefresh(m_fx.Day, m_fx.Day.AddHours(23))
        Ctl(Of TabControl)(frm, "tbLog").SelectedTab = Ctl(Of TabPage)(frm, "tbpMessageData")
        Application.DoEvents()
        Dim strFile As String = Path.Combine(m_fx.Dir, "parsed.xml")
        Dim captions As List(Of String) = ClickAnsweringDialogs(Ctl(Of Button)(frm, "btnParsedData"), strFile)
        Dim doc As New Xml.XmlDocument
        doc.Load(strFile)
        Assert.Equal("<checkCertData><authCert>AAAA</authCert></checkCertData>", doc.DocumentElement.OuterXml)
        Assert.Equal({"Parsed Data", "File Open Error"}, captions.Skip(1))
        frm.Close()
    End Sub

    <Fact>
    Public Sub EmptyRangeAndEndBeforeStartShowNothing()
        For Each range As DateTime() In {New DateTime() {m_fx.Day.AddDays(1), m_fx.Day.AddDays(2)}, New DateTime() {m_fx.Day.AddHours(23), m_fx.Day}}
            Dim frm = OpenAndRefresh(range(0), range(1))
            Assert.Equal("", Ctl(Of TextBox)(frm, "txtReaderLog").Text)
            Assert.Equal("", Ctl(Of TextBox)(frm, "txtOcspLog").Text)
            Assert.Equal(0, Ctl(Of ComboBox)(frm, "cmbTransactions").Items.Count)
            Assert.False(Ctl(Of Button)(frm, "btnBinaryRequest").Enabled)
            frm.Close()
        Next
    End Sub

    <Fact>
    Public Sub GetOleDbDataSetOnASeparateThreadThrowsAFailedOpenToTheCaller()
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim intPort = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop() ' nothing listens there now

        ' Outside the test host, which keeps going, an open failure left unhandled on its thread ends the process; here the app role
        ' would then be set on the unopened connection.
        Assert.Throws(Of SqlException)(Function() DorveNix.MyData.GetOleDbDataSet("SELECT 1", "Server=127.0.0.1," & intPort & ";Database=NORNETROListener;Trusted_Connection=yes;Connect Timeout=5", Nothing, True, True, "Velocity Users", "pw", True))
    End Sub
End Class
