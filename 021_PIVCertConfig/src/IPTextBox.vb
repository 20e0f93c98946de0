''' <summary>
''' An IPv4 address entry: four number fields separated by dots. Text gives "a.b.c.d" and takes such a
''' string back. When all fields are empty it gives "" until the user edits a field, then "...".
''' </summary>
Public Class IPTextBox
    Inherits UserControl

    Private ReadOnly m_fields(3) As TextBox
    Private m_bSetting As Boolean
    Private m_bEdited As Boolean

    Public Sub New()
        For i As Integer = 0 To 3
            Dim txt As New TextBox With {.MaxLength = 3, .Width = 28, .Left = i * 34, .Top = 0, .TextAlign = HorizontalAlignment.Center}
            AddHandler txt.KeyPress, AddressOf Field_KeyPress
            AddHandler txt.TextChanged, AddressOf Field_TextChanged
            m_fields(i) = txt
            Controls.Add(txt)
            If i < 3 Then Controls.Add(New Label With {.Text = ".", .Width = 6, .Left = i * 34 + 28, .Top = 3})
        Next
        Height = m_fields(0).Height
    End Sub

    ' Digits and control keys only; "." moves to the next field.
    Private Sub Field_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = "."c Then
            Dim ix As Integer = Array.IndexOf(m_fields, sender)
            If ix < 3 Then m_fields(ix + 1).Focus()
            e.Handled = True
        ElseIf Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub Field_TextChanged(sender As Object, e As EventArgs)
        If Not m_bSetting Then m_bEdited = True
    End Sub

    <System.ComponentModel.Browsable(True)>
    Public Overrides Property Text As String
        Get
            If Not m_bEdited AndAlso m_fields.All(Function(t) t.Text.Trim() = "") Then Return ""
            Return String.Join(".", m_fields.Select(Function(t) t.Text.Trim()))
        End Get
        Set(value As String)
            Dim parts() As String = If(value, "").Split("."c)
            m_bSetting = True
            For i As Integer = 0 To 3
                m_fields(i).Text = If(i < parts.Length, parts(i).Trim(), "")
            Next
            m_bSetting = False
            m_bEdited = False
        End Set
    End Property
End Class
