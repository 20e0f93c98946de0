''' <summary>
''' An IPv4 address entry: four number fields separated by dots. Text gives "a.b.c.d" ("..." when
''' all are empty) and takes such a string back.
''' </summary>
Public Class IPTextBox
    Inherits UserControl

    Private ReadOnly m_fields(3) As TextBox

    Public Sub New()
        For i As Integer = 0 To 3
            Dim txt As New TextBox With {.MaxLength = 3, .Width = 28, .Left = i * 34, .Top = 0, .TextAlign = HorizontalAlignment.Center}
            AddHandler txt.KeyPress, AddressOf Field_KeyPress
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

    <System.ComponentModel.Browsable(True)>
    Public Overrides Property Text As String
        Get
            Return String.Join(".", m_fields.Select(Function(t) t.Text.Trim()))
        End Get
        Set(value As String)
            Dim parts() As String = If(value, "").Split("."c)
            For i As Integer = 0 To 3
                m_fields(i).Text = If(i < parts.Length, parts(i).Trim(), "")
            Next
        End Set
    End Property
End Class
