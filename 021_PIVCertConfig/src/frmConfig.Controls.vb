' Declares the configuration form's buttons and two numeric up-down controls as private fields for
' the other parts of this partial class.
#Region " Imports "
Imports System.Windows.Forms
#End Region

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' WithEvents lets methods bind to these controls' events through Handles clauses.
    ''' </summary>
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnDeleteUrl As System.Windows.Forms.Button
    Private WithEvents btnAddUrl As System.Windows.Forms.Button
    Private WithEvents cmbHours As System.Windows.Forms.NumericUpDown
    Private WithEvents cmbMinutes As System.Windows.Forms.NumericUpDown
#End Region

End Class
