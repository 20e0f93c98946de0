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

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Directory.CreateDirectory(Dir)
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
                Dim cmd As New SqlCommand("INSERT INTO NORNETROListener..Messages ([DateTime],ReaderIP,ReaderPort,BinaryMessage,MessageNumber) VALUES('" & dt.ToString() & "','127.0.0.1',40001,@bMessage,3014); SELECT @@IDENTITY AS MessageID", conn)
                cmd.Parameters.Add("@bMessage", SqlDbType.Binary).Value = Request
                Dim lngMessageId As Long = CLng(cmd.ExecuteScalar())
                Dim lngTransactionId As Long = CLng(New SqlCommand("INSERT INTO NORNETROListener..ReaderTransactions (MessageId) VALUES (" & lngMessageId & "); SELECT @@IDENTITY AS ReaderTransactionID", conn).ExecuteScalar())
                cmd = New SqlCommand("UPDATE NORNETROListener..Messages SET ReaderTransactionId=" & lngTransactionId & ",ParsedData='<checkCertData><authCert>AAAA</authCert></checkCertData>',ResponseDescription='Sending 3015 reply message',BinaryResponse=@bResponse WHERE MessageID=" & lngMessageId, conn)
                cmd.Parameters.Add("@bResponse", SqlDbType.Binary).Value = Response
                cmd.ExecuteNonQuery()
                Call New SqlCommand("INSERT INTO NORNETROListener..Log_ReaderThread (Message,[DateTime]) VALUES ('reader line " & dt.Day & "','" & dt.ToString() & "')", conn).ExecuteNonQuery()
                Call New SqlCommand("INSERT INTO NORNETROListener..Log_OcspThread (Message,[DateTime]) VALUES ('ocsp line " & dt.Day & "','" & dt.ToString() & "')", conn).ExecuteNonQuery()
            Next
        End Using
    End Sub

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

    ''' <summary>Answers the dialogs a click opens: a file dialog gets strFile and Save, a message box its button.</summary>
    Private Shared Sub ClickAnsweringDialogs(btn As Button, strFile As String)
        Dim tmr As New Timer With {.Interval = 300}
        AddHandler tmr.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If TypeOf f Is DorveNix.frmMain OrElse Not f.Visible Then Continue For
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
    End Sub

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
End Class
