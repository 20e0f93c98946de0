''' <summary>
''' Dialog that adds or edits one NORNETRO reader (ip, port, timezone offset). On OK,
''' m_objReaderData holds the reader; m_objXmlData is handed back as given to InitForEdit.
''' </summary>
Public Class frmAddNornetro
    Inherits Form

    Public m_objReaderData As CConfigData.NORNETROReader
    Public m_objXmlData As CConfigData.NORNETROReader
    Private ReadOnly txtIP As New IPTextBox With {.Left = 120, .Top = 10, .Width = 140}
    Private ReadOnly txtPort As New TextBox With {.Left = 120, .Top = 40, .Width = 60}
    Private ReadOnly txtTimezone As New TextBox With {.Left = 120, .Top = 70, .Width = 60, .Text = "0"}

    Public Sub New()
        Text = "NORNETRO Reader"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(300, 140)
        Dim btnOK As New Button With {.Text = "OK", .Left = 132, .Top = 104}
        Dim btnCancel As New Button With {.Text = "Cancel", .Left = 213, .Top = 104, .DialogResult = DialogResult.Cancel}
        AddHandler btnOK.Click, AddressOf btnOK_Click
        Controls.AddRange(New Control() {New Label With {.Text = "IP:", .Left = 12, .Top = 12},
                                         New Label With {.Text = "Port:", .Left = 12, .Top = 42},
                                         New Label With {.Text = "Timezone offset:", .Left = 12, .Top = 72},
                                         txtIP, txtPort, txtTimezone, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Public Sub InitForEdit(ByVal objReaderData As CConfigData.NORNETROReader, ByVal objXmlData As CConfigData.NORNETROReader)
        txtIP.Text = objReaderData.IP
        txtPort.Text = objReaderData.Port
        txtTimezone.Text = objReaderData.TimezoneOffset
        m_objXmlData = objXmlData
    End Sub

    ' The IP must have all four fields and the port and offset must be whole numbers; the
    ' dialog stays open otherwise.
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Dim intValue As Integer
        If txtIP.Text.Split("."c).Any(Function(s) s = "" OrElse CInt(s) > 255) Then
            MyFunctions.ShowError("Please enter a valid IP address", "Invalid Data")
        ElseIf Not Integer.TryParse(txtPort.Text, intValue) OrElse Not Integer.TryParse(txtTimezone.Text, intValue) Then
            MyFunctions.ShowError("Please enter a numeric port and timezone offset", "Invalid Data")
        Else
            m_objReaderData = New CConfigData.NORNETROReader(txtIP.Text & "," & txtPort.Text.Trim() & "," & txtTimezone.Text.Trim())
            DialogResult = DialogResult.OK
        End If
    End Sub
End Class
