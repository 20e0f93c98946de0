''' <summary>
''' Dialog that asks for one URL. On OK, m_strUrl holds the trimmed text.
''' </summary>
Public Class frmAddUrl
    Inherits Form

    Public m_strUrl As String = ""
    Private ReadOnly txtUrl As New TextBox With {.Left = 12, .Top = 30, .Width = 360}

    Public Sub New()
        Text = "Add Url"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(384, 100)
        Dim btnOK As New Button With {.Text = "OK", .Left = 216, .Top = 64, .DialogResult = DialogResult.OK}
        Dim btnCancel As New Button With {.Text = "Cancel", .Left = 297, .Top = 64, .DialogResult = DialogResult.Cancel}
        AddHandler btnOK.Click, Sub() m_strUrl = txtUrl.Text.Trim()
        Controls.AddRange(New Control() {New Label With {.Text = "Url:", .Left = 12, .Top = 10}, txtUrl, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub
End Class
