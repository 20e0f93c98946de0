''' <summary>
''' Dialog that adds or edits one NORNETRO reader (ip, port, timezone offset) and the optional
''' server its XML transaction data is forwarded to. On OK, m_objReaderData holds the reader and
''' m_objXmlData the forward target (Nothing when its ip is left blank).
''' </summary>
Public Class frmAddNornetro
    Inherits Form

    ''' <summary>One endpoint: a reader, or the server its XML data is forwarded to.</summary>
    Public Class CData
        Public m_strIP As String
        Public m_intPort As Integer
        Public m_intTimezoneOffset As Integer

        Public Sub New(ByVal strIP As String, ByVal intPort As Integer, Optional ByVal intTimezoneOffset As Integer = 0)
            m_strIP = strIP
            m_intPort = intPort
            m_intTimezoneOffset = intTimezoneOffset
        End Sub
    End Class

    Public m_objReaderData As CData = Nothing
    Public m_objXmlData As CData = Nothing
    Friend ReadOnly txtIP As New TextBox With {.Name = "txtIP", .Left = 130, .Top = 10, .Width = 140}
    Friend ReadOnly txtPort As New TextBox With {.Name = "txtPort", .Left = 130, .Top = 40, .Width = 60}
    Friend ReadOnly txtTimezone As New TextBox With {.Name = "txtTimezone", .Left = 130, .Top = 70, .Width = 60, .Text = "0"}
    Friend ReadOnly txtXmlIP As New TextBox With {.Name = "txtXmlIP", .Left = 130, .Top = 100, .Width = 140}
    Friend ReadOnly txtXmlPort As New TextBox With {.Name = "txtXmlPort", .Left = 130, .Top = 130, .Width = 60}
    Friend ReadOnly btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Left = 132, .Top = 164}

    Public Sub New()
        Text = "NORNETRO Reader"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(300, 200)
        Dim btnCancel As New Button With {.Text = "Cancel", .Left = 213, .Top = 164, .DialogResult = DialogResult.Cancel}
        AddHandler btnOK.Click, AddressOf btnOK_Click
        Controls.AddRange(New Control() {New Label With {.Text = "IP:", .Left = 12, .Top = 12},
                                         New Label With {.Text = "Port:", .Left = 12, .Top = 42},
                                         New Label With {.Text = "Timezone offset:", .Left = 12, .Top = 72},
                                         New Label With {.Text = "Forward XML to IP:", .Left = 12, .Top = 102, .Width = 115},
                                         New Label With {.Text = "Forward port:", .Left = 12, .Top = 132},
                                         txtIP, txtPort, txtTimezone, txtXmlIP, txtXmlPort, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Public Sub InitForEdit(ByVal objReaderData As CData, ByVal objXmlData As CData)
        If objReaderData IsNot Nothing Then
            txtIP.Text = objReaderData.m_strIP
            txtPort.Text = objReaderData.m_intPort
            txtTimezone.Text = objReaderData.m_intTimezoneOffset
        End If
        If objXmlData IsNot Nothing Then
            txtXmlIP.Text = objXmlData.m_strIP
            txtXmlPort.Text = objXmlData.m_intPort
        End If
    End Sub

    ' The ip is required and the port and offset must be whole numbers; the dialog stays open
    ' otherwise. The forward port is required only when a forward ip is given.
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Dim intPort, intTimezone, intXmlPort As Integer
        If txtIP.Text.Trim() = "" Then
            ShowError("Please enter the reader's IP address", "Invalid Data")
        ElseIf Not Integer.TryParse(txtPort.Text, intPort) OrElse Not Integer.TryParse(txtTimezone.Text, intTimezone) Then
            ShowError("Please enter a numeric port and timezone offset", "Invalid Data")
        ElseIf txtXmlIP.Text.Trim() <> "" AndAlso Not Integer.TryParse(txtXmlPort.Text, intXmlPort) Then
            ShowError("Please enter a numeric port to forward XML data to", "Invalid Data")
        Else
            m_objReaderData = New CData(txtIP.Text.Trim(), intPort, intTimezone)
            m_objXmlData = If(txtXmlIP.Text.Trim() = "", Nothing, New CData(txtXmlIP.Text.Trim(), intXmlPort))
            DialogResult = DialogResult.OK
        End If
    End Sub
End Class
