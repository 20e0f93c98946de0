' Declares the controls of a Windows Forms configuration window and the private state it edits.
' The controls include a tab control with several pages, group boxes, labels, combo boxes, numeric
' spinners, masked port boxes, IP entry boxes of the project's IPTextBox type, list boxes, buttons
' and a status strip. Each control is a Friend WithEvents field, so any handler declared with a
' Handles clause on it attaches when the field is assigned. Seven CConfigData objects and a
' detailed-logging flag sit alongside them as the form's working state. Dispose frees the
' component container before handing teardown to the base form.
Option Explicit On
Option Strict On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True only for an explicit Dispose call. When it is False the call comes
        ' from finalization, where other managed objects may already be gone, so the container is
        ' left alone then. The Nothing test covers a form whose container was never assigned.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call runs in both cases, disposing child controls and releasing the window
        ' handle; leaving it out would leak the handle.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control instance moves every
    ''' Handles-clause handler from the old instance to the new one, and assigning Nothing detaches
    ''' them without any error.
    ''' </summary>
    Friend WithEvents tbMain As System.Windows.Forms.TabControl
    Friend WithEvents tbPage0 As System.Windows.Forms.TabPage
    Friend WithEvents grpEvsatorApi As System.Windows.Forms.GroupBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    ''' <summary>
    ''' SelectedIndex is -1 while no entry is chosen, a case any code mapping this choice to a
    ''' setting meets before the user picks one.
    ''' </summary>
    Friend WithEvents cmbCertCheckType As System.Windows.Forms.ComboBox
    Friend WithEvents lblCertCheckType As System.Windows.Forms.Label
    Friend WithEvents lstOcspUrls As System.Windows.Forms.ListBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents txtScvpUrl As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtEvsatorLicense As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCertApi As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents tbPage2 As System.Windows.Forms.TabPage
    Friend WithEvents tbPage3 As System.Windows.Forms.TabPage
    Friend WithEvents tbPage4 As System.Windows.Forms.TabPage
    Friend WithEvents grpDalrivexSettings As System.Windows.Forms.GroupBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents grpCertCheckSettings As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCertType As System.Windows.Forms.ComboBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents cmbCredentialDescriptions As System.Windows.Forms.ComboBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents txtIgnoreCredential As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents chkTextLog As System.Windows.Forms.CheckBox
    Friend WithEvents cmbValidAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents cmbInvalidAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents grpUserEnroll As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' ThreeState is False by default on a CheckBox, so Checked is a plain Boolean here and the
    ''' indeterminate state does not arise unless that property is changed.
    ''' </summary>
    Friend WithEvents chkCheckCerts As System.Windows.Forms.CheckBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents grpPAM As System.Windows.Forms.GroupBox
    Friend WithEvents chkPAM As System.Windows.Forms.CheckBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents grpFASCN As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' The spinners in grpFASCN use NumericUpDown despite the cmb prefix. Value is a Decimal
    ''' clamped between Minimum and Maximum. Under Option Strict it needs an explicit conversion
    ''' such as CInt or CLng before it can go into an integer setting; for example, CInt of 12.0
    ''' gives 12.
    ''' </summary>
    Friend WithEvents cmbOrgId As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbPersonOrgAssoc As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbOrgCategory As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents cmbCredentialCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbPersonId As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbCredentialSeries As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents cmbSystemCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbCredentialNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents cmbAgencyCode As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents grpNetwork As System.Windows.Forms.GroupBox
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents chkBraveVan As System.Windows.Forms.CheckBox
    Friend WithEvents chkCertScheduler As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnrollmentListener As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' sbarLabel lives in the Items collection of sbar, not in the form's Controls collection, so
    ''' it is reached through this field rather than by searching Controls.
    ''' </summary>
    Friend WithEvents sbar As System.Windows.Forms.StatusStrip
    Friend WithEvents sbarLabel As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' With the default TextMaskFormat, Text keeps literal characters but drops prompt characters.
    ''' An untouched port mask therefore yields an empty string, which will not convert to a number,
    ''' and MaskCompleted reports whether all required positions are filled.
    ''' </summary>
    Friend WithEvents txtDalriVexPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtMiYIP As PIVCertConfig.IPTextBox
    Friend WithEvents txtEnrollPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtEnrollIP As PIVCertConfig.IPTextBox
    Friend WithEvents txtCertCheckTimeout As System.Windows.Forms.MaskedTextBox
    Friend WithEvents tbPage5 As System.Windows.Forms.TabPage
    Friend WithEvents chkTouchSecureListener As System.Windows.Forms.CheckBox
    Friend WithEvents grpTouchSecure As System.Windows.Forms.GroupBox
    Friend WithEvents txtTouchIP As PIVCertConfig.IPTextBox
    Friend WithEvents txtTouchPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtDalriVexCertCheckPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents txtCertCheckPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkNornetroListener As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnEditNornetro As System.Windows.Forms.Button
    Friend WithEvents txtClientListener As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnDeleteNornetro As System.Windows.Forms.Button
    Friend WithEvents btnAddNornetro As System.Windows.Forms.Button
    ''' <summary>
    ''' Items holds plain objects and the list shows each one's ToString text. SelectedIndex is -1
    ''' when nothing is selected, a case that any code acting on the selected entry meets.
    ''' </summary>
    Friend WithEvents lstNornetro As System.Windows.Forms.ListBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents txtIP As PIVCertConfig.IPTextBox
    Friend WithEvents txtOcspPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtPort As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents lblUDF1 As System.Windows.Forms.Label
    Friend WithEvents tbPage6 As System.Windows.Forms.TabPage
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents grpFICAMValidationOptions As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox4 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbLogLevel As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox9 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox8 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox7 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox6 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox5 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox13 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox12 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox11 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox10 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' The twelve chk509Flags boxes are declared in the order 4, 3, 2, 1, then 12 down to 5.
    ''' Declaration order has no effect on layout or tab order, which come from each control's own
    ''' properties and the order it is added to its parent.
    ''' </summary>
    Friend WithEvents chk509Flags4 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags3 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags2 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags1 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags12 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags11 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags10 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags9 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags8 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags7 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags6 As System.Windows.Forms.CheckBox
    Friend WithEvents chk509Flags5 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox15 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox14 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox17 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox16 As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Dim at class level gives these fields Private access, so code outside frmConfig reaches this
    ''' state only through members of the form itself.
    ''' </summary>
    Dim m_oNORNETROConfig As CConfigData.NORNETROConfig
    Dim m_oAPIConfig As CConfigData.APIConfig
    Dim m_oDalriVexConfig As CConfigData.DalriVexConfig
    Dim m_oEnrollmentConfig As CConfigData.EnrollmentConfig
    Dim m_oSchedulerConfig As CConfigData.CertSchedulerConfig
    Dim m_oTouchSecureConfig As CConfigData.TouchSecureConfig
    Dim m_oFICAMOption As CConfigData.FRTCValidationOptions
    ''' <summary>
    ''' A class-level Boolean starts as False, so detailed logging counts as off until something
    ''' sets this field.
    ''' </summary>
    Dim m_bDetailedLoggingEnabled As Boolean

End Class
