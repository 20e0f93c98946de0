' Copies the configuration form's control values back into its configuration objects and saves
' each one. It also has small helpers that move OCSP URL lists, reader lists and numeric values
' between those objects and the controls. Most save routines follow one pattern: compare each
' stored property with its control, write a detail log entry of the old and new values when
' m_bDetailedLoggingEnabled is set, assign only when they differ, then call SaveConfigData once at
' the end. The enrollment certificate and FASCN values, and all TouchSecure values, are assigned
' without comparison or logging. A save routine that throws shows the error to the user and logs
' it instead of rethrowing. Option Strict Off lets the code compare enum properties with combo
' indexes and mix Integer, Double and Object arithmetic without explicit casts.
Option Strict Off
Option Explicit On

Imports System.Text
Imports DalbeTia.Common.Log
Imports DalbeTia.Common.IrisAccess
Imports DalbeTia.Common

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Saves the scheduled certificate check settings. Each combo box's SelectedIndex is used
    ''' directly as the numeric value of the matching CConfigData enum, so the item order in every
    ''' combo must match that enum's value order. If an exception occurs part way through, the
    ''' properties assigned before it stay changed in memory, but SaveConfigData is skipped because
    ''' control jumps to the catch.
    ''' </summary>
    Private Sub SaveSchedulerConfigData()
        Try
            'Check if there is any changes from user input.
            If m_oSchedulerConfig.Enabled <> chkCertScheduler.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Enable Scheduled User Certificate Checking is changed from " & m_oSchedulerConfig.Enabled.ToString() & " to " & chkCertScheduler.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.Enabled = chkCertScheduler.Checked
            End If

            If m_oSchedulerConfig.UserCertType <> cmbCertType.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    ' Enum.GetName returns Nothing when the index has no named member, for example
                    ' -1 when nothing is selected. Concatenating Nothing yields an empty string,
                    ' so the log line is still written with a blank name.
                    MyFunctions.DetailLogEvent("Scheduled Cert Check User Cert Type is changed from " & System.Enum.GetName(GetType(CConfigData.enUserCertType), m_oSchedulerConfig.UserCertType) & " to " & System.Enum.GetName(GetType(CConfigData.enUserCertType), cmbCertType.SelectedIndex), "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.UserCertType = CType(cmbCertType.SelectedIndex, CConfigData.enUserCertType)
            End If

            ' Hours and minutes are stored as two separate Integer properties and are compared on
            ' their own. Changing both writes two log entries, and changing only one leaves the
            ' other untouched.
            If m_oSchedulerConfig.IntervalHours <> cmbHours.Value Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled User Cert Check Interval Hours is changed from " & m_oSchedulerConfig.IntervalHours.ToString & " to " & cmbHours.Value.ToString, "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.IntervalHours = Convert.ToInt32(cmbHours.Value)
            End If

            If m_oSchedulerConfig.IntervalMinutes <> cmbMinutes.Value Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled User Cert Check Interval Minutes is changed from " & m_oSchedulerConfig.IntervalMinutes.ToString & " to " & cmbMinutes.Value.ToString, "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.IntervalMinutes = Convert.ToInt32(cmbMinutes.Value)
            End If

            If m_oSchedulerConfig.InvalidCertCheckAction <> cmbInvalidAction.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled User Cert Check Action for Invalid Certificates is changed from " & System.Enum.GetName(GetType(CConfigData.enInvalidCertCheckAction), m_oSchedulerConfig.InvalidCertCheckAction) & " to " & System.Enum.GetName(GetType(CConfigData.enInvalidCertCheckAction), cmbInvalidAction.SelectedIndex), "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.InvalidCertCheckAction = CType(cmbInvalidAction.SelectedIndex, CConfigData.enInvalidCertCheckAction)
            End If

            If m_oSchedulerConfig.ValidCertCheckAction <> cmbValidAction.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled User Cert Check Action for Valid Certificates is changed from " & System.Enum.GetName(GetType(CConfigData.enValidCertCheckAction), m_oSchedulerConfig.ValidCertCheckAction) & " to " & System.Enum.GetName(GetType(CConfigData.enValidCertCheckAction), cmbValidAction.SelectedIndex), "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.ValidCertCheckAction = CType(cmbValidAction.SelectedIndex, CConfigData.enValidCertCheckAction)
            End If

            If m_oSchedulerConfig.IncludeCreds <> cmbCredentialDescriptions.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled Cert Check Credentials to Process is changed from " & System.Enum.GetName(GetType(CConfigData.enIncludeCreds), m_oSchedulerConfig.IncludeCreds) & " to " & System.Enum.GetName(GetType(CConfigData.enIncludeCreds), cmbCredentialDescriptions.SelectedIndex), "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.IncludeCreds = CType(cmbCredentialDescriptions.SelectedIndex, CConfigData.enIncludeCreds)
            End If

            ' The text is trimmed before both comparing and storing. If the stored value is "A"
            ' and the box holds "  A ", the check sees no change and nothing is logged.
            If m_oSchedulerConfig.IgnoreCreds <> txtIgnoreCredential.Text.Trim() Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled Cert Check Credentials to Ignore is changed from '" & m_oSchedulerConfig.IgnoreCreds & "' to '" & txtIgnoreCredential.Text.Trim() & "'", "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.IgnoreCreds = txtIgnoreCredential.Text.Trim()
            End If

            If m_oSchedulerConfig.TextLog <> chkTextLog.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Scheduled Cert Check Write Text Log is changed from" & m_oSchedulerConfig.TextLog.ToString & " to " & chkTextLog.Checked.ToString, "FICAM Configuration", 0, "", "")
                End If
                m_oSchedulerConfig.TextLog = chkTextLog.Checked
            End If

            ' Saving runs once after every property has been set. It runs even when no property
            ' changed, so an unchanged form still rewrites the scheduler data.
            m_oSchedulerConfig.SaveConfigData()

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the enrollment listener settings. Only Enabled, IP and Port are checked for changes
    ''' and logged. The certificate checking, PAM and FASCN values below are overwritten on every
    ''' save, whether or not they changed.
    ''' </summary>
    Private Sub SaveEnrollmentListenerConfigData()
        Try
            'Check if there is any changes from user input.
            If m_oEnrollmentConfig.Enabled <> chkEnrollmentListener.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Enable Enrollment Listener is changed from " & m_oEnrollmentConfig.Enabled.ToString() & " to " & chkEnrollmentListener.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oEnrollmentConfig.Enabled = chkEnrollmentListener.Checked
            End If

            If m_oEnrollmentConfig.IP <> txtEnrollIP.Text.Trim() Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Enrollment Listener remote IP is changed from " & m_oEnrollmentConfig.IP.ToString() & " to " & txtEnrollIP.Text.Trim(), "FICAM Configuration", 0, "", "")
                End If
                m_oEnrollmentConfig.IP = txtEnrollIP.Text.Trim()
            End If

            ' Port is compared and stored as text, not as a number. A stored "80" against a typed
            ' "080" therefore counts as a change, and no numeric range check happens here.
            If m_oEnrollmentConfig.Port <> txtEnrollPort.Text.Trim() Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Enrollment Listener port is changed from " & m_oEnrollmentConfig.Port.ToString() & " to " & txtEnrollPort.Text.Trim(), "FICAM Configuration", 0, "", "")
                End If
                m_oEnrollmentConfig.Port = txtEnrollPort.Text.Trim()
            End If

            'Save the data from Enrollment Certificate Checking section
            m_oEnrollmentConfig.EnrollmentCertCheck = chkCheckCerts.Checked
            ' The certificate check port is taken as typed, without the Trim applied to the
            ' listener IP and port above.
            m_oEnrollmentConfig.CertCheckPort = txtCertCheckPort.Text
            m_oEnrollmentConfig.PamEnrollment = chkPAM.Checked

            'Save the data from FASCN Attributes section
            m_oEnrollmentConfig.FASCN_AgencyCode = Convert.ToInt32(cmbAgencyCode.Value)
            m_oEnrollmentConfig.FASCN_SystemCode = Convert.ToInt32(cmbSystemCode.Value)
            m_oEnrollmentConfig.FASCN_CredentialNumber = Convert.ToInt32(cmbCredentialNumber.Value)
            m_oEnrollmentConfig.FASCN_CredentialSeries = Convert.ToInt32(cmbCredentialSeries.Value)
            m_oEnrollmentConfig.FASCN_CredentialCode = Convert.ToInt32(cmbCredentialCode.Value)
            m_oEnrollmentConfig.FASCN_PersonID = Convert.ToInt32(cmbPersonId.Value)
            m_oEnrollmentConfig.FASCN_OrgCategory = Convert.ToInt32(cmbOrgCategory.Value)
            m_oEnrollmentConfig.FASCN_OrgID = Convert.ToInt32(cmbOrgId.Value)
            m_oEnrollmentConfig.FASCN_PersonOrgAssoc = Convert.ToInt32(cmbPersonOrgAssoc.Value)

            m_oEnrollmentConfig.SaveConfigData()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the TouchSecure listener settings. Enabled, IP and Port are overwritten and saved
    ''' every time, with no change check and no detail logging.
    ''' </summary>
    Private Sub SaveTouchSecureConfigData()
        Try
            'Save TouchSecure Listener Data
            m_oTouchSecureConfig.Enabled = chkTouchSecureListener.Checked
            m_oTouchSecureConfig.IP = CStr(txtTouchIP.Text)
            m_oTouchSecureConfig.Port = txtTouchPort.Text


            m_oTouchSecureConfig.SaveConfigData()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the FICAM card validation options. Each numbered checkbox is tied to one property only
    ''' by its pairing in this method. This method is therefore the reference for which box drives
    ''' which option; for example, CheckBox16 sets the security object requirement and CheckBox17
    ''' sets its signature check.
    ''' </summary>
    Private Sub SaveFICAMOptions()
        Try
            'Check if there is any changes from user input.
            If m_oFICAMOption.RequiredDataValidator_PIV <> CheckBox1.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'PIV Authentication Cert Required' is changed from " & m_oFICAMOption.RequiredDataValidator_PIV.ToString() & " to " & CheckBox1.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.RequiredDataValidator_PIV = CheckBox1.Checked
            End If
            If m_oFICAMOption.RequiredDataValidator_CAC <> CheckBox2.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Card Authentication Cert Required' is changed from " & m_oFICAMOption.RequiredDataValidator_CAC.ToString() & " to " & CheckBox2.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.RequiredDataValidator_CAC = CheckBox2.Checked
            End If
            If m_oFICAMOption.RequiredDataValidator_CHUID <> CheckBox3.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'CHUID Required' is changed from " & m_oFICAMOption.RequiredDataValidator_CHUID.ToString() & " to " & CheckBox3.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.RequiredDataValidator_CHUID = CheckBox3.Checked
            End If
            If m_oFICAMOption.RequiredDataValidator_PHOTO <> CheckBox4.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'PHOTO Required' is changed from " & m_oFICAMOption.RequiredDataValidator_PHOTO.ToString() & " to " & CheckBox4.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.RequiredDataValidator_PHOTO = CheckBox4.Checked
            End If
            If m_oFICAMOption.RequiredDataValidator_SECURITYOBJ <> CheckBox16.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Security Object Required' is changed from " & m_oFICAMOption.RequiredDataValidator_SECURITYOBJ.ToString() & " to " & CheckBox16.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.RequiredDataValidator_SECURITYOBJ = CheckBox16.Checked
            End If

            ' The options below cover expiry, consistency and signature checks. They follow the
            ' same compare, log and assign pattern as the required-data options above.
            If m_oFICAMOption.CertExpiryAfterChuidExpiryValidator <> CheckBox5.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Cert/CHUID Expiry check' is changed from " & m_oFICAMOption.CertExpiryAfterChuidExpiryValidator.ToString() & " to " & CheckBox5.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.CertExpiryAfterChuidExpiryValidator = CheckBox5.Checked
            End If

            If m_oFICAMOption.CHUIDExpiryValidator <> CheckBox6.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'CHUID Expiry check' is changed from " & m_oFICAMOption.CHUIDExpiryValidator.ToString() & " to " & CheckBox6.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.CHUIDExpiryValidator = CheckBox6.Checked
            End If

            If m_oFICAMOption.CHUIDToCertValidator <> CheckBox7.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'UUID Consitency check' is changed from " & m_oFICAMOption.CHUIDToCertValidator.ToString() & " to " & CheckBox7.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.CHUIDToCertValidator = CheckBox7.Checked
            End If

            If m_oFICAMOption.CHUIDSignatureInvalidValidator <> CheckBox8.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'CHUID Signature Check' is changed from " & m_oFICAMOption.CHUIDSignatureInvalidValidator.ToString() & " to " & CheckBox8.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.CHUIDSignatureInvalidValidator = CheckBox8.Checked
            End If

            If m_oFICAMOption.PhotoSignatureInvalidValidator <> CheckBox9.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Photo Signature Check' is changed from " & m_oFICAMOption.PhotoSignatureInvalidValidator.ToString() & " to " & CheckBox9.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.PhotoSignatureInvalidValidator = CheckBox9.Checked
            End If

            If m_oFICAMOption.SecurityObjectSignatureInvalidValidator <> CheckBox17.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Security Object Signature Check' is changed from " & m_oFICAMOption.SecurityObjectSignatureInvalidValidator.ToString() & " to " & CheckBox17.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.SecurityObjectSignatureInvalidValidator = CheckBox17.Checked
            End If


            ' The per-object certificate check options run from CheckBox10 through CheckBox13.
            If m_oFICAMOption.PAKCertCheck <> CheckBox10.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'PIV Authentication Cert Check' is changed from " & m_oFICAMOption.PAKCertCheck.ToString() & " to " & CheckBox10.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.PAKCertCheck = CheckBox10.Checked
            End If

            If m_oFICAMOption.CAKCertCheck <> CheckBox11.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Card Authentication Cert Required' is changed from " & m_oFICAMOption.CAKCertCheck.ToString() & " to " & CheckBox11.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.CAKCertCheck = CheckBox11.Checked
            End If

            If m_oFICAMOption.CHUIDCertCheck <> CheckBox12.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'CHUID Cert Required' is changed from " & m_oFICAMOption.CHUIDCertCheck.ToString() & " to " & CheckBox12.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.CHUIDCertCheck = CheckBox12.Checked
            End If

            If m_oFICAMOption.PHOTOCertCheck <> CheckBox13.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'PHOTO Cert Required' is changed from " & m_oFICAMOption.PHOTOCertCheck.ToString() & " to " & CheckBox13.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.PHOTOCertCheck = CheckBox13.Checked
            End If


            ' The two chaining options are independent booleans, and this method does not stop
            ' both from being enabled together.
            If m_oFICAMOption.UseStrictAKIDSKIDChaining <> CheckBox14.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Use strict AKID-SKID chaining' is changed from " & m_oFICAMOption.UseStrictAKIDSKIDChaining.ToString() & " to " & CheckBox14.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.UseStrictAKIDSKIDChaining = CheckBox14.Checked
            End If
            If m_oFICAMOption.UseStrictNameChaining <> CheckBox15.Checked Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Use strict name chaining' is changed from " & m_oFICAMOption.UseStrictNameChaining.ToString() & " to " & CheckBox15.Checked.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.UseStrictNameChaining = CheckBox15.Checked
            End If
            ' The log level is stored as the raw SelectedIndex and logged as a number, unlike the
            ' scheduler options, which are logged by enum name.
            If m_oFICAMOption.LogLevel <> cmbLogLevel.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'Log Level' is changed from " & m_oFICAMOption.LogLevel.ToString() & " to " & cmbLogLevel.SelectedIndex.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.LogLevel = cmbLogLevel.SelectedIndex
            End If
            'Save Certificate Verification Flags
            Dim intFlagValue As Integer
            ' Builds a bitmask in which checkbox n adds 2 to the power n-1. For example, with
            ' flags 1, 3 and 12 checked the value is 1 + 4 + 2048 = 2053; with all twelve checked
            ' it is 4095; with none checked it is 0. IIf returns Object and the Double literal
            ' makes each product a Double, which Option Strict Off converts back to Integer on
            ' each addition. The values are whole numbers, so no rounding occurs.
            intFlagValue += IIf(chk509Flags1.Checked, 1, 0) * 1.0
            intFlagValue += IIf(chk509Flags2.Checked, 1, 0) * 2.0
            intFlagValue += IIf(chk509Flags3.Checked, 1, 0) * 4.0
            intFlagValue += IIf(chk509Flags4.Checked, 1, 0) * 8.0
            intFlagValue += IIf(chk509Flags5.Checked, 1, 0) * 16.0
            intFlagValue += IIf(chk509Flags6.Checked, 1, 0) * 32.0
            intFlagValue += IIf(chk509Flags7.Checked, 1, 0) * 64.0
            intFlagValue += IIf(chk509Flags8.Checked, 1, 0) * 128.0
            intFlagValue += IIf(chk509Flags9.Checked, 1, 0) * 256.0
            intFlagValue += IIf(chk509Flags10.Checked, 1, 0) * 512.0
            intFlagValue += IIf(chk509Flags11.Checked, 1, 0) * 1024.0
            intFlagValue += IIf(chk509Flags12.Checked, 1, 0) * 2048.0

            ' The whole mask is compared at once, so toggling any single flag writes one log entry
            ' with the old and new totals. For example, adding flag 2 to 2053 logs a change from
            ' 2053 to 2055.
            If m_oFICAMOption.X509Flags <> intFlagValue Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("'X509 Certificate Verification Flags' is changed from " & m_oFICAMOption.X509Flags.ToString() & " to " & intFlagValue.ToString(), "FICAM Configuration", 0, "", "")
                End If
                m_oFICAMOption.X509Flags = intFlagValue
            End If

            ' Saving runs once after all FICAM options and the flag mask have been set, so either
            ' every change in this method is persisted together or, after an exception, none is.
            m_oFICAMOption.SaveConfigData()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Gives a control focus and, for a plain TextBox, selects all of its text, so the user's next
    ''' keystroke replaces the old value. On Error Resume Next makes every failure in this routine
    ''' silent, and execution carries on with the next statement. The type test uses Is on the exact
    ''' type, so controls of classes derived from TextBox get focus but no selection.
    ''' </summary>
    Private Sub SetFocus(ByVal c As System.Windows.Forms.Control)
        On Error Resume Next
        c.Focus()
        If c.GetType Is GetType(System.Windows.Forms.TextBox) Then
            Dim txt As System.Windows.Forms.TextBox
            txt = CType(c, System.Windows.Forms.TextBox)
            ' An empty box is skipped because there is nothing to select.
            If txt.Text <> "" Then
                txt.SelectionStart = 0
                txt.SelectionLength = Len(txt.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The delete button is enabled only while a URL is selected; a SelectedIndex of -1 means no
    ''' selection.
    ''' </summary>
    Private Sub CheckOcspButtonEnabled()
        If lstOcspUrls.SelectedIndex > -1 Then
            btnDeleteUrl.Enabled = True
        Else
            btnDeleteUrl.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the reader list box from the NORNETRO reader dictionary, one line per reader, in
    ''' the dictionary's enumeration order. The optional index is reselected only when it lies
    ''' between 0 and Count-1. The default of -1, or an index past the end after a removal, leaves
    ''' nothing selected. When the dictionary is Nothing, the list is left empty.
    ''' </summary>
    Private Sub ShowNornetroReaderConfig(Optional ByVal intIndex As Integer = -1)
        'Put it into the list box
        lstNornetro.Items.Clear()

        'NORNETRO Configuration
        If m_oNORNETROConfig.NornetroReaders IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, CConfigData.NORNETROReader) In m_oNORNETROConfig.NornetroReaders
                lstNornetro.Items.Add(kvp.Value.GetUIText())
            Next
            ' And evaluates both comparisons, which is harmless here because neither has side
            ' effects.
            If intIndex > -1 And intIndex < lstNornetro.Items.Count Then
                lstNornetro.SelectedIndex = intIndex
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins the list box items into one string separated by "|" and skips empty items. For
    ''' example, items "A", "" and "B" give "A|B". An empty list, or a list of only empty items,
    ''' gives an empty string. The separator is added only once the builder already holds text, so
    ''' no leading or doubled "|" appears.
    ''' </summary>
    Private Function GetOcspUrlsValue(ByVal lst As ListBox) As String
        Dim builder As New StringBuilder
        If lst.Items.Count > 0 Then
            For j As Integer = 0 To lst.Items.Count - 1
                Dim strValue As String = lst.Items(j).ToString
                'Don't save empty URL
                If strValue <> "" Then
                    If builder.ToString <> "" Then
                        builder.Append("|")
                    End If
                    builder.Append(strValue)
                End If
            Next
        End If
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Does the reverse of GetOcspUrlsValue: it clears the OCSP list and refills it from a
    ''' "|"-separated string. Empty pieces are dropped, so "A||B" or "A|B|" both load as the two
    ''' entries A and B, and saving them again gives "A|B". Because "|" is the separator, each
    ''' stored value must not contain it, or it will load back as two entries.
    ''' </summary>
    Private Sub SetOcspUrlListValues(ByVal strConfigValue As String)
        lstOcspUrls.Items.Clear()

        If strConfigValue <> "" Then
            Dim strArray As String()
            strArray = Split(strConfigValue, "|")
            For j As Integer = 0 To UBound(strArray)
                If strArray(j) <> "" Then
                    lstOcspUrls.Items.Add(strArray(j))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Assigning NumericUpDown.Value throws when the number lies outside the control's Minimum to
    ''' Maximum range. In that case the control falls back to 0; for example, a stored 500 with a
    ''' Maximum of 255 is shown as 0. The Long argument is converted to Decimal implicitly.
    ''' </summary>
    Private Sub SetUdfValue(ByVal num As NumericUpDown, ByVal lngUDF As Long)
        Try
            num.Value = lngUDF
        Catch ex As Exception
            num.Value = 0
        End Try
    End Sub

End Class
