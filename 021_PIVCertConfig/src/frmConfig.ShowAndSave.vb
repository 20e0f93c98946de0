' Lets a settings form edit its lists, load stored configuration into its controls and write the
' controls back. Add, edit and delete handlers change the OCSP URL list box and the NORNETRO
' reader dictionary, which is keyed by lowercased IP. After each reader change,
' ShowNornetroReaderConfig rebuilds lstNornetro from m_oNORNETROConfig.NornetroReaders. The Show
' routines fill the controls from the config objects and register status-bar help text through
' AddControlInfo. The Enter and Leave handlers use that help text. CheckConfigData checks two
' listen addresses, and the Save routines copy control values into the config objects before
' calling their SaveConfigData.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DalbeTia.Common
Imports DalbeTia.Common.Log

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region "URLs"

    ''' <summary>
    ''' Shows frmAddUrl modally. A URL is appended only when the dialog returns OK and its m_strUrl
    ''' is non-empty; otherwise the list and button state are left as they were.
    ''' </summary>
    Private Sub btnAddUrl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddUrl.Click
        Dim frmAdd As frmAddUrl
        Dim str As String

        frmAdd = New frmAddUrl
        If frmAdd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            str = frmAdd.m_strUrl
            If str <> "" Then
                lstOcspUrls.Items.Add(str)

                ' Check for enabling/disabling Add/Delete Url buttons
                CheckOcspButtonEnabled()

            End If
        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here on
        ' every path, OK or not.
        frmAdd.Dispose()

    End Sub

    ''' <summary>
    ''' With no selection (SelectedIndex -1) nothing is removed and the button state is not
    ''' rechecked.
    ''' </summary>
    Private Sub btnDeleteUrl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteUrl.Click

        If lstOcspUrls.SelectedIndex > -1 Then
            lstOcspUrls.Items.RemoveAt(lstOcspUrls.SelectedIndex)

            ' Check for enabling/disabling Add/Delete Url buttons
            CheckOcspButtonEnabled()

        End If

    End Sub

#End Region

#Region "NORNETRO Readers"

    ''' <summary>
    ''' Adds a reader from the dialog's m_objReaderData after checking that no entry has the same
    ''' lowercased IP. A cancelled dialog or a Nothing result leaves the dictionary and the list
    ''' unchanged.
    ''' </summary>
    Private Sub btnAddNornetro_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim frmAdd As frmAddNornetro
        Dim objReaderData As PIVCertConfig.CConfigData.NORNETROReader
        Dim objXmlData As PIVCertConfig.CConfigData.NORNETROReader
        Dim bContinue As Boolean
        Dim strKey As String


        frmAdd = New frmAddNornetro
        If frmAdd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            objReaderData = frmAdd.m_objReaderData
            objXmlData = frmAdd.m_objXmlData
            If Not (objReaderData Is Nothing) Then
                bContinue = True
                ' Lowercasing makes the key match regardless of letter case, so an IP typed as
                ' "Host-A" is stored under "host-a" and collides with "HOST-A".
                strKey = LCase(objReaderData.IP)
                ' The duplicate check runs only when NornetroReaders exists; otherwise it is
                ' created for this first reader.
                If Not (m_oNORNETROConfig.NornetroReaders Is Nothing) Then
                    ' Check for duplicate
                    If m_oNORNETROConfig.NornetroReaders.ContainsKey(strKey) Then
                        MyFunctions.ShowError("You have already configured an NORNETRO for ip '" & objReaderData.IP & "'", "Duplicate Error")
                        bContinue = False
                    End If
                Else
                    m_oNORNETROConfig.NornetroReaders = New Dictionary(Of String, PIVCertConfig.CConfigData.NORNETROReader)
                End If

                If bContinue = True Then
                    ' Save Nornetro data
                    m_oNORNETROConfig.NornetroReaders.Add(strKey, objReaderData)
                    ' Refresh display
                    ShowNornetroReaderConfig(-1)
                End If
            End If


        End If
        frmAdd.Dispose()
        frmAdd = Nothing

    End Sub

    ''' <summary>
    ''' Edits the selected reader in place. The old entry is replaced only when the edited IP does
    ''' not clash with another reader.
    ''' </summary>
    Private Sub btnEditNornetro_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim iIndex As Integer
        Dim objReaderData As PIVCertConfig.CConfigData.NORNETROReader
        Dim strKey As String = ""
        Dim frmEdit As frmAddNornetro


        iIndex = lstNornetro.SelectedIndex
        ' The dialog is created before the selection test and disposed at the end even when
        ' nothing was selected.
        frmEdit = New frmAddNornetro


        If lstNornetro.SelectedIndex <> -1 Then

            Dim objXmlData As PIVCertConfig.CConfigData.NORNETROReader

            strKey = lstNornetro.Text.Split(","c)(0).Split("="c)(1)
            ' This lookup has no ContainsKey check, so the key taken from the list line must exist
            ' in NornetroReaders.
            objReaderData = m_oNORNETROConfig.NornetroReaders(strKey)
            ' Fills the dialog with the existing reader so the user edits the current values.
            frmEdit.InitForEdit(objReaderData, Nothing)
            If frmEdit.ShowDialog() = Windows.Forms.DialogResult.OK Then

                Dim objTmpReaderData As PIVCertConfig.CConfigData.NORNETROReader
                Dim strTmpKey As String = ""
                objTmpReaderData = frmEdit.m_objReaderData
                objXmlData = frmEdit.m_objXmlData

                Dim bContinue As Boolean = True
                ' The edited IP is lowercased the same way as in the add handler, so keys stay
                ' comparable.
                strTmpKey = LCase(objTmpReaderData.IP)

                ' Check for duplicates
                For Each objKeyValuePair As KeyValuePair(Of String, PIVCertConfig.CConfigData.NORNETROReader) In m_oNORNETROConfig.NornetroReaders
                    If objKeyValuePair.Value IsNot objReaderData And objKeyValuePair.Key = strTmpKey Then
                        MyFunctions.ShowError("You have already configured an NORNETRO for ip '" & objTmpReaderData.IP & "'", "Duplicate Error")
                        bContinue = False
                        Exit For
                    End If
                Next

                If bContinue Then
                    ' The old key is removed before the new one is added. If the IP did not
                    ' change, both keys are equal, and adding first would throw because the key
                    ' already exists.
                    m_oNORNETROConfig.NornetroReaders.Remove(strKey)
                    m_oNORNETROConfig.NornetroReaders.Add(strTmpKey, objTmpReaderData)
                    ' Passes the row index captured before the dialog opened, unlike the add and
                    ' delete refreshes, which pass -1.
                    ShowNornetroReaderConfig(iIndex)
                End If

            End If
        End If
        frmEdit.Dispose()

    End Sub

    ''' <summary>
    ''' Removes the reader named by the selected list line. ContainsKey skips keys that are missing
    ''' from the dictionary.
    ''' </summary>
    Private Sub btnDeleteNornetro_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim strKey As String


        If lstNornetro.SelectedIndex > -1 And Not (m_oNORNETROConfig.NornetroReaders Is Nothing) Then
            strKey = lstNornetro.Text.Split(","c)(0).Split("="c)(1)
            If m_oNORNETROConfig.NornetroReaders.ContainsKey(strKey) Then
                m_oNORNETROConfig.NornetroReaders.Remove(strKey)
            End If

        End If
        ' The list is rebuilt even when nothing was selected or nothing was removed.
        ShowNornetroReaderConfig(-1)

    End Sub

#End Region

#Region "Display/Save"

    ''' <summary>
    ''' Each enum value is cast directly to a combo index, so the enum order must match the order of
    ''' the combo items. A stored value beyond the item count makes SelectedIndex throw. The catch
    ''' then shows and logs the error, and the controls after it are neither filled nor registered.
    ''' </summary>
    Private Sub ShowGeneralConfig()

        Try
            cmbCertApi.SelectedIndex = CInt(m_oAPIConfig.ApiType)
            AddControlInfo(cmbCertApi, "API to use when checking user certificates")

            txtEvsatorLicense.Text = m_oAPIConfig.License
            AddControlInfo(txtEvsatorLicense, "Evsator API license value")

            cmbCertCheckType.SelectedIndex = CInt(m_oAPIConfig.CertCheckType)
            AddControlInfo(cmbCertCheckType, "Method to use when checking user certificates")

            txtCertCheckTimeout.Text = m_oAPIConfig.TimeOut
            AddControlInfo(txtCertCheckTimeout, "Timeout in seconds when checking user certificates")

            txtScvpUrl.Text = m_oAPIConfig.EvsatorScvpUrl
            AddControlInfo(txtScvpUrl, "Url for SCVP server used when checking certificates with SCVP")

            ' SetOcspUrlListValues turns the stored string into list items. SaveAPIConfigData
            ' converts the list back with GetOcspUrlsValue and compares the result with the stored
            ' string to detect a change.
            SetOcspUrlListValues(m_oAPIConfig.EvsatorOcspUrls)
            AddControlInfo(lstOcspUrls, "Url(s) for OCSP servers used when checking certificates with OCSP")

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    Private Sub ShowNORNETROConfigData()

        Try

            chkNornetroListener.Checked = m_oNORNETROConfig.Enabled
            AddControlInfo(chkNornetroListener, "Enable NORNETRO Listener (waits for NORNETRO transaction data)")

            txtIP.Text = m_oNORNETROConfig.IP
            If (Trim(txtIP.Text) = "" Or Trim(txtIP.Text) = "0.0.0.0") Then
                txtIP.Text = LocalIPAddress()
            End If
            AddControlInfo(txtIP, "IP Address to listen on for incoming NORNETRO transactions")

            txtPort.Text = m_oNORNETROConfig.Port
            AddControlInfo(txtPort, "Port to listen on for incoming NORNETRO transactions")

            txtOcspPort.Text = m_oNORNETROConfig.OCSPPort
            AddControlInfo(txtOcspPort, "Port to listen on for incoming OCSP NORNETRO transaction data")

            ShowNornetroReaderConfig(-1)
            AddControlInfo(lstNornetro, "Readers that the NORNETROListener will receive transaction data from")

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the DalriVex controls. The listener checkbox for this section is chkBraveVan, and the
    ''' address box is txtMiYIP.
    ''' </summary>
    Private Sub ShowDalriVexConfigData()

        Try

            chkBraveVan.Checked = m_oDalriVexConfig.Enabled
            AddControlInfo(chkBraveVan, "Enable BraveVan (waits for DalriVex transaction data)")

            txtMiYIP.Text = m_oDalriVexConfig.IP
            AddControlInfo(txtMiYIP, "IP Address to listen on for incoming DalriVex transactions")
            ' Same fallback as the NORNETRO address. SaveDalriVexConfigData writes the shown value.
            If (Trim(txtMiYIP.Text) = "" Or Trim(txtMiYIP.Text) = "0.0.0.0") Then
                txtMiYIP.Text = LocalIPAddress()
            End If

            txtDalriVexPort.Text = m_oDalriVexConfig.Port
            AddControlInfo(txtDalriVexPort, "Port to listen on for incoming DalriVex transactions")

            txtDalriVexCertCheckPort.Text = m_oDalriVexConfig.CertCheckPort
            AddControlInfo(txtDalriVexCertCheckPort, "Port to listen for incoming DalriVex cert validation requests")

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    Private Sub ShowSchedulerConfigData()

        Try

            chkCertScheduler.Checked = m_oSchedulerConfig.Enabled
            AddControlInfo(chkCertScheduler, "Enable Scheduled User Certificate Checking")

            cmbCertType.SelectedIndex = CInt(m_oSchedulerConfig.UserCertType)
            AddControlInfo(cmbCertType, "Type of certificate to check")

            ' The hour and minute values are stored as text and parsed with GetLong. If parsing
            ' fails, the control keeps whatever value it already had.
            Dim iValue As Long

            If MyFunctions.GetLong(m_oSchedulerConfig.IntervalHours, iValue) Then
                ' The range test keeps the assignment within the control's bounds. An out-of-range
                ' value falls back to Minimum, not to the nearer bound: with bounds 0 to 23, a
                ' stored 30 shows as 0.
                If (iValue >= cmbHours.Minimum) And (iValue <= cmbHours.Maximum) Then
                    cmbHours.Value = iValue
                Else
                    cmbHours.Value = cmbHours.Minimum
                End If
            End If
            AddControlInfo(cmbHours, "Number of hours between consecutive certificate checks")

            If MyFunctions.GetLong(m_oSchedulerConfig.IntervalMinutes, iValue) Then
                If (iValue >= cmbMinutes.Minimum) And (iValue <= cmbMinutes.Maximum) Then
                    cmbMinutes.Value = iValue
                Else
                    cmbMinutes.Value = cmbMinutes.Minimum
                End If
            End If
            AddControlInfo(cmbMinutes, "Number of minutes between consecutive certificate checks")

            cmbInvalidAction.SelectedIndex = CInt(m_oSchedulerConfig.InvalidCertCheckAction)
            AddControlInfo(cmbInvalidAction, "Action to perform for invalid certificates")

            cmbValidAction.SelectedIndex = CInt(m_oSchedulerConfig.ValidCertCheckAction)
            AddControlInfo(cmbValidAction, "Action to perform for valid certificates")

            ' IncludeCreds is also used directly as a combo index, so the same ordering rule
            ' applies.
            cmbCredentialDescriptions.SelectedIndex = CInt(m_oSchedulerConfig.IncludeCreds)
            AddControlInfo(cmbCredentialDescriptions, "Credentials to enable/disable based on certificate status for each user")

            txtIgnoreCredential.Text = m_oSchedulerConfig.IgnoreCreds
            AddControlInfo(txtIgnoreCredential, "If set, credentials with this value in their description will be ignored")

            chkTextLog.Checked = m_oSchedulerConfig.TextLog
            AddControlInfo(chkTextLog, "Set to true to write debug log file")

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the enrollment listener settings. It then selects, for each of the nine FASCN fields,
    ''' the stored UDF in its own combo through SetUdfValue.
    ''' </summary>
    Private Sub ShowEnrollmentConfigData()

        Try

            chkEnrollmentListener.Checked = m_oEnrollmentConfig.Enabled
            AddControlInfo(chkEnrollmentListener, "Enable Enrollment Listener (waits for client apps to connect)")

            txtEnrollIP.Text = m_oEnrollmentConfig.IP
            AddControlInfo(txtEnrollIP, "IP Address to listen on for incoming EnrollmentListener client connections")
            If (Trim(txtEnrollIP.Text) = "" Or Trim(txtEnrollIP.Text) = "0.0.0.0") Then
                txtEnrollIP.Text = LocalIPAddress()
            End If

            txtEnrollPort.Text = m_oEnrollmentConfig.Port
            AddControlInfo(txtEnrollPort, "Port to listen on for incoming EnrollmentListener client connections")

            chkCheckCerts.Checked = m_oEnrollmentConfig.EnrollmentCertCheck

            AddControlInfo(chkCheckCerts, "Check certs on card during enrollment")

            txtCertCheckPort.Text = m_oEnrollmentConfig.CertCheckPort
            AddControlInfo(txtCertCheckPort, "Port to listen on for incoming Cert Check client connections")

            chkPAM.Checked = m_oEnrollmentConfig.PamEnrollment
            AddControlInfo(chkPAM, "Enroll PAM PIV Credential")

            ' All nine FASCN combos share this single help text.
            Dim strDescription As String
            strDescription = "UDF in Velocity for each user's unique FASCN field value"

            SetUdfValue(cmbAgencyCode, m_oEnrollmentConfig.FASCN_AgencyCode)
            AddControlInfo(cmbAgencyCode, strDescription)

            SetUdfValue(cmbSystemCode, m_oEnrollmentConfig.FASCN_SystemCode)
            AddControlInfo(cmbSystemCode, strDescription)

            SetUdfValue(cmbCredentialNumber, m_oEnrollmentConfig.FASCN_CredentialNumber)
            AddControlInfo(cmbCredentialNumber, strDescription)

            SetUdfValue(cmbCredentialSeries, m_oEnrollmentConfig.FASCN_CredentialSeries)
            AddControlInfo(cmbCredentialSeries, strDescription)

            SetUdfValue(cmbCredentialCode, m_oEnrollmentConfig.FASCN_CredentialCode)
            AddControlInfo(cmbCredentialCode, strDescription)


            SetUdfValue(cmbPersonId, m_oEnrollmentConfig.FASCN_PersonID)
            AddControlInfo(cmbPersonId, strDescription)

            SetUdfValue(cmbOrgCategory, m_oEnrollmentConfig.FASCN_OrgCategory)
            AddControlInfo(cmbOrgCategory, strDescription)

            SetUdfValue(cmbOrgId, m_oEnrollmentConfig.FASCN_OrgID)
            AddControlInfo(cmbOrgId, strDescription)

            SetUdfValue(cmbPersonOrgAssoc, m_oEnrollmentConfig.FASCN_PersonOrgAssoc)
            AddControlInfo(cmbPersonOrgAssoc, strDescription)

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the TouchSecure listener controls, with the same address fallback.
    ''' </summary>
    Private Sub ShowTouchSecureConfigData()

        Try
            chkTouchSecureListener.Checked = m_oTouchSecureConfig.Enabled
            AddControlInfo(chkTouchSecureListener, "Enable TouchSecure Listener (waits for TouchSecure transaction data)")


            txtTouchIP.Text = m_oTouchSecureConfig.IP
            AddControlInfo(txtTouchIP, "IP Address to listen on for incoming TouchSecure transactions")
            If (Trim(txtTouchIP.Text) = "" Or Trim(txtTouchIP.Text) = "0.0.0.0") Then
                txtTouchIP.Text = LocalIPAddress()
            End If

            txtTouchPort.Text = m_oTouchSecureConfig.Port
            AddControlInfo(txtTouchPort, "Port to listen on for incoming TouchSecure transactions")

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Check boxes are paired with options by position, not by number. CheckBox16 follows
    ''' CheckBox4, and CheckBox17 follows CheckBox9, so check this mapping before adding or renaming
    ''' boxes. None of these controls are registered with AddControlInfo.
    ''' </summary>
    Private Sub ShowFICAMOptionsData()

        Try

            CheckBox1.Checked = m_oFICAMOption.RequiredDataValidator_PIV

            CheckBox2.Checked = m_oFICAMOption.RequiredDataValidator_CAC
            CheckBox3.Checked = m_oFICAMOption.RequiredDataValidator_CHUID
            CheckBox4.Checked = m_oFICAMOption.RequiredDataValidator_PHOTO
            CheckBox16.Checked = m_oFICAMOption.RequiredDataValidator_SECURITYOBJ
            CheckBox5.Checked = m_oFICAMOption.CertExpiryAfterChuidExpiryValidator
            CheckBox6.Checked = m_oFICAMOption.CHUIDExpiryValidator
            CheckBox7.Checked = m_oFICAMOption.CHUIDToCertValidator
            CheckBox8.Checked = m_oFICAMOption.CHUIDSignatureInvalidValidator
            CheckBox9.Checked = m_oFICAMOption.PhotoSignatureInvalidValidator
            CheckBox17.Checked = m_oFICAMOption.SecurityObjectSignatureInvalidValidator
            CheckBox10.Checked = m_oFICAMOption.PAKCertCheck
            CheckBox11.Checked = m_oFICAMOption.CAKCertCheck
            CheckBox12.Checked = m_oFICAMOption.CHUIDCertCheck
            CheckBox13.Checked = m_oFICAMOption.PHOTOCertCheck
            CheckBox14.Checked = m_oFICAMOption.UseStrictAKIDSKIDChaining
            CheckBox15.Checked = m_oFICAMOption.UseStrictNameChaining


            ' LogLevel is used directly as the combo index.
            cmbLogLevel.SelectedIndex = m_oFICAMOption.LogLevel

            ' Each chk509FlagsN mirrors bit N-1 of X509Flags, with the value 2^(N-1). For example,
            ' X509Flags = 5 (binary 101) checks boxes 1 and 3 only. Bits above 2048 have no box.
            chk509Flags1.Checked = (1L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags2.Checked = (2L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags3.Checked = (4L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags4.Checked = (8L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags5.Checked = (16L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags6.Checked = (32L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags7.Checked = (64L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags8.Checked = (128L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags9.Checked = (256L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags10.Checked = (512L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags11.Checked = (1024L And m_oFICAMOption.X509Flags) <> 0L
            chk509Flags12.Checked = (2048L And m_oFICAMOption.X509Flags) <> 0L

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Searches the 1-based control collection for the sender. It shows the text stored at the same
    ''' position in the parallel info collection, and the first match wins. The status is cleared
    ''' first, so an unregistered control leaves it blank.
    ''' </summary>
    Private Sub ShowControlInfo(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim i As Integer

        HideStatus()
        For i = 1 To m_colControls.Count
            If sender Is m_colControls.Item(i) Then
                ShowStatus(CStr(m_colControlInfo.Item(i)))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Leave clears the help text that Enter showed.
    ''' </summary>
    Private Sub HideControlInfo(ByVal sender As Object, ByVal e As System.EventArgs)
        HideStatus()
    End Sub

    ''' <summary>
    ''' Adds the control and its text at the same position in the two collections, which
    ''' ShowControlInfo relies on. Registering a control again adds a second entry and a second pair
    ''' of handlers. The lookup still stops at the first entry, so the earlier text is the one
    ''' shown.
    ''' </summary>
    Private Sub AddControlInfo(ByVal c As Control, ByVal strInfo As String)

        m_colControls.Add(c)
        m_colControlInfo.Add(strInfo)
        AddHandler c.Enter, AddressOf ShowControlInfo
        AddHandler c.Leave, AddressOf HideControlInfo

    End Sub

    Private Sub ShowStatus(ByVal str As String)
        sbarLabel.Text = str
        ' Refresh repaints the status bar at once instead of waiting for the next paint message.
        sbar.Refresh()
    End Sub

    Private Sub HideStatus()

        sbarLabel.Text = ""
        sbar.Refresh()
    End Sub

    ''' <summary>
    ''' Returns True when both listen addresses are filled in. On failure it sets strError, moves
    ''' focus to the offending box and returns False. The Enrollment and TouchSecure addresses are
    ''' not checked.
    ''' </summary>
    Private Function CheckConfigData(ByRef strError As String) As Boolean

        Dim tabId As String
        tabId = CStr(0)

        ' A box left empty reads "..." after trimming. Only the NORNETRO and DalriVex addresses are checked
        ' here, the NORNETRO one first.
        If txtIP.Text.Trim() = "..." Then

            strError = "Please enter IP Address to listen on for incoming NORNETRO transactions"
            SetFocus(txtIP)
            Return False
        ElseIf (txtMiYIP.Text.Trim() = "...") Then
            strError = "Please enter IP Address to listen on for incoming DalriVex transactions"
            SetFocus(txtMiYIP)
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Copies the untrimmed text of the controls into the NORNETRO config and saves it. Reader
    ''' entries are not read from lstNornetro here, because the add, edit and delete handlers
    ''' already changed NornetroReaders on this same object.
    ''' </summary>
    Private Sub SaveNORNETROConfigData()

        Try
            m_oNORNETROConfig.Enabled = chkNornetroListener.Checked
            m_oNORNETROConfig.IP = txtIP.Text
            m_oNORNETROConfig.Port = txtPort.Text
            m_oNORNETROConfig.OCSPPort = txtOcspPort.Text

            m_oNORNETROConfig.SaveConfigData()

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Each API setting is compared with its control, and only changed values are assigned. When
    ''' m_bDetailedLoggingEnabled is set, each change is logged with its old and new values.
    ''' SaveConfigData runs whether or not anything changed. Text values are trimmed before both the
    ''' comparison and the assignment.
    ''' </summary>
    Private Sub SaveAPIConfigData()

        Try

            If CInt(m_oAPIConfig.ApiType) <> cmbCertApi.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    ' Enum.GetName turns the stored value and the new combo index into member
                    ' names. For example, a change from index 0 to 1 logs the names of members 0
                    ' and 1. An index with no matching member concatenates as an empty name.
                    MyFunctions.DetailLogEvent("Cert Check API is changed from " & System.Enum.GetName(GetType(CConfigData.enCertCheckAPI), m_oAPIConfig.ApiType) & " to " & System.Enum.GetName(GetType(CConfigData.enCertCheckAPI), cmbCertApi.SelectedIndex), "FICAM Configuration", 0L, "", "")
                End If
                m_oAPIConfig.ApiType = CType(cmbCertApi.SelectedIndex, CConfigData.enCertCheckAPI)
            End If

            If CInt(m_oAPIConfig.CertCheckType) <> cmbCertCheckType.SelectedIndex Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Cert Check Type is changed from " & System.Enum.GetName(GetType(CConfigData.enCertCheckType), m_oAPIConfig.CertCheckType) & " to " & System.Enum.GetName(GetType(CConfigData.enCertCheckType), cmbCertCheckType.SelectedIndex), "FICAM Configuration", 0L, "", "")
                End If
                m_oAPIConfig.CertCheckType = CType(cmbCertCheckType.SelectedIndex, CConfigData.enCertCheckType)
            End If

            ' A license change is logged without its old or new value, unlike the other fields.
            If m_oAPIConfig.License <> txtEvsatorLicense.Text.Trim() Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Evsator License is changed", "FICAM Configuration", 0L, "", "")
                End If
                m_oAPIConfig.License = txtEvsatorLicense.Text.Trim()
            End If

            If m_oAPIConfig.TimeOut <> txtCertCheckTimeout.Text.Trim() Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("Cert Check Timeout is changed from " & m_oAPIConfig.TimeOut & " to " & txtCertCheckTimeout.Text.Trim(), "FICAM Configuration", 0L, "", "")
                End If
                m_oAPIConfig.TimeOut = txtCertCheckTimeout.Text.Trim()
            End If

            If m_oAPIConfig.EvsatorScvpUrl <> txtScvpUrl.Text.Trim() Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("SCVP URL is changed from '" & m_oAPIConfig.EvsatorScvpUrl & "' to '" & txtScvpUrl.Text.Trim() & "'", "FICAM Configuration", 0L, "", "")
                End If
                m_oAPIConfig.EvsatorScvpUrl = txtScvpUrl.Text.Trim()
            End If

            ' GetOcspUrlsValue is called again for the log and for the assignment. Each call reads
            ' the same list, so all three calls return the same string.
            If m_oAPIConfig.EvsatorOcspUrls <> GetOcspUrlsValue(lstOcspUrls) Then
                If m_bDetailedLoggingEnabled Then
                    MyFunctions.DetailLogEvent("OCSP URLs is changed from '" & m_oAPIConfig.EvsatorOcspUrls & "' to '" & GetOcspUrlsValue(lstOcspUrls) & "'", "FICAM Configuration", 0L, "", "")
                End If
                m_oAPIConfig.EvsatorOcspUrls = GetOcspUrlsValue(lstOcspUrls)
            End If

            m_oAPIConfig.SaveConfigData()

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the DalriVex controls untrimmed into its config, including any address substituted by
    ''' ShowDalriVexConfigData, and saves them. Errors are shown and logged instead of being passed
    ''' to the caller.
    ''' </summary>
    Private Sub SaveDalriVexConfigData()

        Try
            m_oDalriVexConfig.Enabled = chkBraveVan.Checked
            m_oDalriVexConfig.IP = txtMiYIP.Text
            m_oDalriVexConfig.Port = txtDalriVexPort.Text
            m_oDalriVexConfig.CertCheckPort = txtDalriVexCertCheckPort.Text

            m_oDalriVexConfig.SaveConfigData()

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Logger.Instance.WriteException(ex)
        End Try

    End Sub

#End Region

End Class
