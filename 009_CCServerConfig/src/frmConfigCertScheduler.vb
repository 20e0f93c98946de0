Imports System.Text

Public Class frmConfigCertScheduler

    ''' <summary>
    ''' Whole configuration document kept from load so SaveConfigData can edit its nodes and write
    ''' it out; while Nothing, saving is refused.
    ''' </summary>
    Dim m_docConfig As Xml.XmlDocument = Nothing
    ''' <summary>
    ''' Parallel 1-based collections: the control at position n in m_colControls has its help text
    ''' at position n in m_colControlInfo, and ShowControlInfo depends on that pairing.
    ''' </summary>
    Dim m_colControls As New Collection
    Dim m_colControlInfo As New Collection
    ''' <summary>
    ''' Section nodes captured at load. SaveConfigData appends new elements created by m_docConfig
    ''' to them and then saves m_docConfig, so they are expected to belong to that document.
    ''' </summary>
    Dim m_ndSolutionRoot As Xml.XmlNode = Nothing
    Dim m_ndAppRoot As Xml.XmlNode = Nothing
    Dim m_ndCertCheckRoot As Xml.XmlNode = Nothing
    Dim m_ndVelocityConfigRoot As Xml.XmlNode = Nothing
    ''' <summary>
    ''' Set by EncryptString when its last call failed.
    ''' </summary>
    Dim m_fCryptError As Boolean = False

    ''' <summary>
    ''' Loading runs ShowConfigData once, and that call also wires the Enter/Leave help handlers;
    ''' running it again would add the controls and handlers a second time.
    ''' </summary>
    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ShowConfigData()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The dialog closes only when the save succeeds; otherwise the error is shown and the form
    ''' stays open so the user can correct the focused field.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click

        Dim strError As String = ""

        If Not SaveConfigData(strError) Then
            ShowError(strError, "Save Error")
        Else
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The URL is read from the child form's field after it closes; an empty result or a cancel
    ''' adds nothing.
    ''' </summary>
    Private Sub btnAddUrl_Click(sender As Object, e As EventArgs) Handles btnAddUrl.Click

        Dim frm As New frmAddUrl
        Dim dr As DialogResult

        dr = frm.ShowDialog()

        If dr = Windows.Forms.DialogResult.OK Then
            Dim strUrl As String
            strUrl = frm.m_strUrl

            If strUrl <> "" Then
                lstOcspUrls.Items.Add(strUrl)
                CheckOcspButtonEnabled()
            End If
        End If

        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
        ' after its value has been read.
        frm.Dispose()

    End Sub

    Private Sub btnDeleteUrl_Click(sender As Object, e As EventArgs) Handles btnDeleteUrl.Click

        ' With nothing selected there is nothing to remove; afterwards the delete button is
        ' re-evaluated against the new selection.
        If lstOcspUrls.SelectedIndex > -1 Then
            lstOcspUrls.Items.RemoveAt(lstOcspUrls.SelectedIndex)
            CheckOcspButtonEnabled()
        End If
    End Sub

    ''' <summary>
    ''' Index 0 is Corestreet. Any other index, including -1, enables the Evsator settings. This
    ''' also runs during load, when SetCertApiCombo sets the index.
    ''' </summary>
    Private Sub cmbCertApi_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCertApi.SelectedIndexChanged
        Select Case cmbCertApi.SelectedIndex
            Case 0      'CoreStreet
                grpEvsatorApi.Enabled = False
            Case Else
                grpEvsatorApi.Enabled = True
        End Select
    End Sub

    Private Sub lstOcspUrls_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstOcspUrls.SelectedIndexChanged
        CheckOcspButtonEnabled()
    End Sub

    Private Sub CheckOcspButtonEnabled()

        ' The delete button is usable only while a URL is selected, so it cannot act on index -1.
        If lstOcspUrls.SelectedIndex > -1 Then
            btnDeleteUrl.Enabled = True
        Else
            btnDeleteUrl.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Reads each section only if its node was found, so a missing section leaves those controls at
    ''' their designer defaults and registers no help text for them.
    ''' </summary>
    Private Sub ShowConfigData()

        Dim docConfig As Xml.XmlDocument = Nothing
        Dim ndSolutionRoot As Xml.XmlNode = Nothing
        Dim ndAppRoot As Xml.XmlNode = Nothing
        Dim ndCertCheckRoot As Xml.XmlNode = Nothing
        Dim ndVelocityConfigRoot As Xml.XmlNode = Nothing
        Dim ndCertProfiles As Xml.XmlNode = Nothing
        Dim strComponentName As String = ""
        Dim ndCertificateReceiver As Xml.XmlNode = Nothing
        Dim ndCaReceiver As Xml.XmlNode = Nothing

        ' The variables passed here are read afterwards as the loaded document, the section nodes
        ' and the related values; only four of them are kept in members.
        Call CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.cscu_scheduler, docConfig, ndSolutionRoot, ndAppRoot,
            ndCertCheckRoot, ndVelocityConfigRoot, ndCertProfiles, strComponentName, ndCertificateReceiver, ndCaReceiver)

        m_docConfig = docConfig
        m_ndSolutionRoot = ndSolutionRoot
        m_ndAppRoot = ndAppRoot
        m_ndCertCheckRoot = ndCertCheckRoot
        m_ndVelocityConfigRoot = ndVelocityConfigRoot

        ' Only the local reference is cleared; m_docConfig still holds the document.
        docConfig = Nothing

        If Not ndAppRoot Is Nothing Then
            Dim i As Long
            Dim ctl As Control = Nothing

            ' Application section: eight controls. Each pass picks a control and its help text,
            ' registers them, reads the element named by the Tag and converts the text for that
            ' control type.
            For i = 1 To 8
                Dim strDefaultValue As String = ""
                Dim strInfo As String = ""

                Select Case i
                    Case 1
                        ctl = cmbCertType
                        strInfo = "Type of certificate to check"
                    Case 2
                        ctl = cmbMinutes
                        strInfo = "Number of minutes between consecutive certificate checks"
                    Case 3
                        ctl = cmbHours
                        strInfo = "Number of hours between consecutive certificate checks"
                    Case 4
                        ctl = cmbInvalidAction
                        strInfo = "Action to perform for invalid certificates"
                    Case 5
                        ctl = cmbValidAction
                        strInfo = "Action to perform for valid certificates"
                    Case 6
                        ctl = cmbCredentialDescriptions
                        strInfo = "Credentials to enable/disable based on certificate status for each user"
                    Case 7
                        ctl = txtIgnoreCredential
                        strInfo = "If set, credentials with this value in their description will be ignored"
                    Case 8
                        ctl = chkTextLog
                        strInfo = "Set to true to write debug log file"
                End Select

                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ' Tag serves as an XPath relative to the section node. A missing element gives an
                ' empty string, which each branch below treats as not set.
                Dim nd As Xml.XmlNode = ndAppRoot.SelectSingleNode(ctl.Tag)
                Dim strValue As String = ""

                If Not nd Is Nothing Then
                    strValue = nd.InnerText
                End If

                If strValue = "" And strDefaultValue <> "" Then
                    strValue = strDefaultValue
                End If

                If ctl Is cmbCertType Then
                    ' An unrecognised or empty cert type falls back to the first item, so the
                    ' combo never stays unselected.
                    If Not SetCertTypeCombo(strValue) Then
                        cmbCertType.SelectedIndex = 0
                    End If
                ElseIf ctl Is cmbMinutes Or ctl Is cmbHours Then
                    Dim lval As Long
                    Dim cr As NumericUpDown = CType(ctl, NumericUpDown)

                    If GetLong(strValue, lval) = True Then
                        ' NumericUpDown rejects a Value outside Minimum..Maximum, so an
                        ' out-of-range or non-integer stored value leaves the designer value in
                        ' place; for example, if Maximum were 59, a stored 90 is ignored.
                        If lval >= cr.Minimum And lval <= cr.Maximum Then
                            cr.Value = lval
                        End If
                    End If
                ElseIf ctl Is cmbInvalidAction Then
                    If Not SetInvalidActionCombo(strValue) Then
                        cmbInvalidAction.SelectedIndex = 0
                    End If
                ElseIf ctl Is cmbValidAction Then
                    If Not SetValidActionCombo(strValue) Then
                        cmbValidAction.SelectedIndex = 0
                    End If
                ElseIf ctl Is cmbCredentialDescriptions Then
                    ' Needs no fallback, because SetCredentialDescriptionsCombo always selects an
                    ' index.
                    SetCredentialDescriptionsCombo(strValue)
                ElseIf ctl Is chkTextLog Then
                    Dim f As Boolean
                    ' The checkbox keeps its designer state when the stored text is not a
                    ' recognised boolean.
                    If GetBool(strValue, f) Then
                        chkTextLog.Checked = f
                    End If
                Else
                    ctl.Text = strValue
                End If
            Next
        End If

        If Not ndVelocityConfigRoot Is Nothing Then
            Dim i As Long
            Dim ctl As Control = Nothing

            ' Velocity section: four text boxes, where database and role name have defaults and
            ' the password is normally stored encrypted.
            For i = 1 To 4
                Dim strDefaultValue As String = ""
                Dim fEncrypt As Boolean = False
                Dim strInfo As String = ""

                Select Case i
                    Case 1
                        ctl = txtSqlServer
                        strInfo = "Name of Velocity SQL Server instance"
                    Case 2
                        ctl = txtDb
                        ' Defaults apply only when the element is missing or empty, never in place
                        ' of a stored value.
                        strDefaultValue = "Velocity"
                        strInfo = "Name of Velocity database"
                    Case 3
                        ctl = txtAppRole
                        strDefaultValue = "Velocity Users"
                        strInfo = "Name of Velocity Application Role"
                    Case 4
                        ctl = txtAppRolePassword
                        fEncrypt = True
                        strInfo = "Password for Velocity Application Role"
                End Select

                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ' The confirmation box shares the password's help text and is placed directly
                ' after it in the collections, so both show the same hint.
                If ctl Is txtAppRolePassword Then
                    m_colControls.Add(txtAppRolePassword2)
                    m_colControlInfo.Add(strInfo)

                    AddHandler txtAppRolePassword2.Enter, AddressOf ShowControlInfo
                    AddHandler txtAppRolePassword2.Leave, AddressOf HideControlInfo
                End If

                Dim nd As Xml.XmlNode = ndVelocityConfigRoot.SelectSingleNode(ctl.Tag)
                Dim strValue As String = ""

                If Not nd Is Nothing Then
                    strValue = nd.InnerText

                    ' A password element marked plaintext="true" is shown as stored, without
                    ' decryption; any other attribute value or no attribute keeps the decrypt
                    ' step.
                    If fEncrypt = True Then
                        Dim fPlainText As Boolean
                        If GetBoolAttribute(nd, "plaintext", fPlainText) = True Then
                            If fPlainText = True Then
                                fEncrypt = False
                            End If
                        End If
                    End If
                End If

                If strValue = "" And strDefaultValue <> "" Then
                    strValue = strDefaultValue
                End If

                If fEncrypt = True Then
                    Dim strPassword As String

                    ' Called with fDecrypt = True, so this decrypts. On failure EncryptString
                    ' returns its input unchanged, so the box shows the stored text as it is.
                    strPassword = EncryptString(strValue, True)

                    ctl.Text = strPassword

                    If ctl Is txtAppRolePassword Then
                        ' Both password boxes are filled with the same text so that the match
                        ' check in SaveConfigData passes until the user edits one of them.
                        txtAppRolePassword2.Text = strPassword
                    End If
                Else
                    ctl.Text = strValue

                    If ctl Is txtAppRolePassword Then
                        txtAppRolePassword2.Text = strValue
                    End If
                End If
            Next i
        End If

        If Not ndCertCheckRoot Is Nothing Then
            Dim i As Long
            Dim ctl As Control = Nothing

            ' Certificate-check section: six controls, where the timeout defaults to "30" when
            ' empty and the OCSP URLs are held as one delimited string.
            For i = 1 To 6
                Dim strDefaultValue As String = ""
                Dim strInfo As String = ""

                Select Case i
                    Case 1
                        ctl = cmbCertApi
                        strInfo = "API to use when checking user certificates"
                    Case 2
                        ctl = txtEvsatorLicense
                        strInfo = "Evsator API license value"
                    Case 3
                        ctl = cmbCertCheckType
                        strInfo = "Method to use when checking user certificates"
                    Case 4
                        ctl = txtCertCheckTimeout
                        strInfo = "Timeout in seconds when checking user certificates"
                        strDefaultValue = "30"
                    Case 5
                        ctl = txtScvpUrl
                        strInfo = "Url for SCVP server used when checking certificates with SCVP"
                    Case 6
                        ctl = lstOcspUrls
                        strInfo = "Url(s) for OCSP servers used when checking certificates with OCSP"
                End Select

                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                Dim nd As Xml.XmlNode = ndCertCheckRoot.SelectSingleNode(ctl.Tag)
                Dim strValue As String = ""

                If Not nd Is Nothing Then
                    strValue = nd.InnerText
                End If

                If strValue = "" And strDefaultValue <> "" Then
                    strValue = strDefaultValue
                End If

                If ctl Is cmbCertApi Then
                    ' Setting the index here raises cmbCertApi_SelectedIndexChanged, which enables
                    ' or disables the Evsator group to match the loaded value.
                    SetCertApiCombo(strValue)
                ElseIf ctl Is cmbCertCheckType Then
                    SetCertCheckTypeCombo(strValue)
                ElseIf ctl Is lstOcspUrls Then
                    SetOcspUrlListValues(strValue)
                Else
                    ctl.Text = strValue
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Maps index 0 to "all" and 1 to "piv", the two keywords SetCredentialDescriptionsCombo reads
    ''' back; no selection stores an empty string.
    ''' </summary>
    Private Function GetCredentialDescriptionsComboValue(cmb As ComboBox) As String

        If cmb.SelectedIndex = 0 Then
            GetCredentialDescriptionsComboValue = "all"

        ElseIf cmb.SelectedIndex = 1 Then
            GetCredentialDescriptionsComboValue = "piv"

        Else
            GetCredentialDescriptionsComboValue = ""
        End If
    End Function

    ''' <summary>
    ''' Index 0 stores "Corestreet" and index 1 stores "Evsator"; on reload SetCertApiCombo compares
    ''' case-insensitively.
    ''' </summary>
    Private Function GetCertApiComboValue(cmb As ComboBox) As String

        If cmb.SelectedIndex = 0 Then
            GetCertApiComboValue = "Corestreet"

        ElseIf cmb.SelectedIndex = 1 Then
            GetCertApiComboValue = "Evsator"

        Else
            GetCertApiComboValue = ""
        End If
    End Function

    ''' <summary>
    ''' Joins the non-empty list entries with "|", adding a separator only once something is already
    ''' in the builder; the items "a", "" and "b" give "a|b", and an empty list gives "".
    ''' </summary>
    Private Function GetOcspUrlsValue(lst As ListBox) As String

        Dim sb As New StringBuilder
        Dim strUrl As String

        If lst.Items.Count > 0 Then

            For i As Integer = 0 To lst.Items.Count - 1
                strUrl = lst.Items.Item(i).ToString

                If strUrl <> "" Then
                    If sb.ToString <> "" Then
                        sb.Append("|")
                    End If

                    sb.Append(strUrl)
                End If
            Next

        End If

        GetOcspUrlsValue = sb.ToString
    End Function

    ''' <summary>
    ''' Stores "OCSP" or "SCVP", which SetCertCheckTypeCombo matches after lowercasing.
    ''' </summary>
    Private Function GetCertCheckTypeComboValue(cmb As ComboBox) As String

        If cmb.SelectedIndex = 0 Then
            GetCertCheckTypeComboValue = "OCSP"

        ElseIf cmb.SelectedIndex = 1 Then
            GetCertCheckTypeComboValue = "SCVP"

        Else
            GetCertCheckTypeComboValue = ""
        End If
    End Function

    ''' <summary>
    ''' Index 0 is the "do nothing" entry and is stored as an empty string. Any other item stores
    ''' the lowercased first word of its text; an item reading "Disable credential" would give
    ''' "disable".
    ''' </summary>
    Private Function GetActionComboValue(cmb As ComboBox) As String
        If cmb.SelectedIndex = -1 Or cmb.SelectedIndex = 0 Then
            GetActionComboValue = ""
        Else
            Dim strAction As String = cmb.Items(cmb.SelectedIndex).ToString

            If strAction <> "" Then
                strAction = LCase(Split(strAction, " ")(0))

                GetActionComboValue = strAction
            Else
                GetActionComboValue = ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Any value other than evsator, in any case, leaves index 0 selected.
    ''' </summary>
    Private Sub SetCertApiCombo(strConfigValue As String)

        ' Lowercasing makes the comparisons below case-insensitive.
        strConfigValue = LCase(strConfigValue)

        If strConfigValue = "coresetreet" Then
            cmbCertApi.SelectedIndex = 0

        ElseIf strConfigValue = "evsator" Then
            cmbCertApi.SelectedIndex = 1

        Else
            cmbCertApi.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch; splitting on "|" and skipping empty pieces turns "a||b" into
    ''' the two entries a and b.
    ''' </summary>
    Private Sub SetOcspUrlListValues(strConfigValue As String)

        lstOcspUrls.Items.Clear()

        If strConfigValue <> "" Then
            Dim vUrls() As String

            vUrls = Split(strConfigValue, "|")

            For i As Integer = 0 To UBound(vUrls)
                If vUrls(i) <> "" Then
                    lstOcspUrls.Items.Add(vUrls(i))
                End If
            Next
        End If
    End Sub

    Private Sub SetCertCheckTypeCombo(strConfigValue As String)

        strConfigValue = LCase(strConfigValue)

        If strConfigValue = "ocsp" Then
            cmbCertCheckType.SelectedIndex = 0

        ElseIf strConfigValue = "scvp" Then
            cmbCertCheckType.SelectedIndex = 1

        Else
            cmbCertCheckType.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Any value other than "all", including empty, selects index 1, the same index as "piv".
    ''' </summary>
    Private Sub SetCredentialDescriptionsCombo(strConfigValue As String)

        strConfigValue = LCase(strConfigValue)

        If strConfigValue = "all" Then
            cmbCredentialDescriptions.SelectedIndex = 0

        ElseIf strConfigValue = "piv" Then
            cmbCredentialDescriptions.SelectedIndex = 1

        Else
            cmbCredentialDescriptions.SelectedIndex = 1
        End If

    End Sub

    ''' <summary>
    ''' Empty, "do nothing" and "ignore" select index 0 and count as matched. Otherwise the first
    ''' item after index 0 whose text begins with "disable" is chosen if the stored value contains
    ''' "disable". For example, "disable" with items "Do nothing" and "Disable credential" selects
    ''' index 1. It returns False when nothing matches, and the caller then selects index 0.
    ''' </summary>
    Private Function SetInvalidActionCombo(strConfigValue As String) As Boolean

        strConfigValue = LCase(strConfigValue)

        If strConfigValue = "" Or
                strConfigValue = "do nothing" Or
                strConfigValue = "ignore" Then
            cmbInvalidAction.SelectedIndex = 0

            SetInvalidActionCombo = True

            Exit Function

        Else
            Dim strMust As String

            ' i runs from 2 to Count, and i - 1 is the zero-based item index, so item 0 is
            ' skipped.
            For i As Long = 2 To cmbInvalidAction.Items.Count
                strMust = ""
                Dim strValidAction As String = cmbInvalidAction.Items(i - 1).ToString

                ' InStr returns 1 only when the item text starts with the word, compared without
                ' regard to case.
                If InStr(strValidAction, "disable", vbTextCompare) = 1 Then
                    strMust = "disable"
                End If

                If strMust <> "" Then
                    If InStr(strConfigValue, strMust, vbTextCompare) > 0 Then
                        cmbInvalidAction.SelectedIndex = i - 1

                        SetInvalidActionCombo = True

                        Exit Function
                    End If
                End If
            Next
        End If

        SetInvalidActionCombo = False

    End Function

    ''' <summary>
    ''' Accepts only the exact lowercased keywords piv, cardauth, cardauthcert or both. Any other
    ''' value returns False so the caller can choose a default.
    ''' </summary>
    Private Function SetCertTypeCombo(strConfigValue As String) As Boolean

        strConfigValue = LCase(strConfigValue)

        If strConfigValue = "piv" Then
            cmbCertType.SelectedIndex = 0

        ElseIf strConfigValue = "cardauth" Or
                strConfigValue = "cardauthcert" Then
            cmbCertType.SelectedIndex = 1

        ElseIf strConfigValue = "both" Then
            cmbCertType.SelectedIndex = 2

        Else

            SetCertTypeCombo = False
            Exit Function
        End If

        SetCertTypeCombo = True

    End Function

    ''' <summary>
    ''' Stores the selected item's display text, not a keyword. Reloading recognises the value only
    ''' when that text, lowercased, equals one of the keywords SetCertTypeCombo accepts.
    ''' </summary>
    Private Function GetCertTypeComboValue(cmb As ComboBox) As String

        If cmb.SelectedIndex > -1 Then
            GetCertTypeComboValue = cmb.Items(cmb.SelectedIndex).ToString
        Else
            GetCertTypeComboValue = ""
        End If
    End Function

    ''' <summary>
    ''' Mirrors SetInvalidActionCombo, but it matches items that begin with "enable" and stored
    ''' values that contain "enable".
    ''' </summary>
    Private Function SetValidActionCombo(strConfigValue As String) As Boolean

        strConfigValue = LCase(strConfigValue)

        If strConfigValue = "" Or
                strConfigValue = "do nothing" Or
                strConfigValue = "ignore" Then
            cmbValidAction.SelectedIndex = 0

            SetValidActionCombo = True

            Exit Function

        Else
            Dim strMust As String

            For i As Long = 2 To cmbValidAction.Items.Count
                strMust = ""
                Dim strValidAction As String = cmbValidAction.Items(i - 1).ToString

                If InStr(strValidAction, "enable", vbTextCompare) = 1 Then
                    strMust = "enable"
                End If

                If strMust <> "" Then
                    If InStr(strConfigValue, strMust, vbTextCompare) > 0 Then
                        cmbValidAction.SelectedIndex = i - 1

                        SetValidActionCombo = True

                        Exit Function
                    End If
                End If
            Next
        End If

        SetValidActionCombo = False

    End Function

    ''' <summary>
    ''' Returns False with a message in strError on the first problem found. Controls are written
    ''' into the in-memory document as each loop runs, so a failure midway leaves earlier nodes
    ''' already changed; config.xml is written only after all three sections succeed.
    ''' </summary>
    Private Function SaveConfigData(ByRef strError As String) As Boolean

        strError = ""

        ' Select Case True tests the cases in order and reports only the first missing node:
        ' document, then app, cert-check and Velocity.
        Select Case True
            Case m_docConfig Is Nothing
                strError = "config data not found"
                SaveConfigData = False
                Exit Function

            Case m_ndAppRoot Is Nothing
                strError = "app root data not found"
                SaveConfigData = False
                Exit Function

            Case m_ndCertCheckRoot Is Nothing
                strError = "cert check root data not found"
                SaveConfigData = False
                Exit Function

            Case m_ndVelocityConfigRoot Is Nothing
                strError = "velocity root data not found"
                SaveConfigData = False
                Exit Function
        End Select

        Dim l As Long
        Dim ctl As Control = Nothing

        ' Application section, using the same controls and order as the load loop, so each value
        ' goes back to the element it came from.
        For l = 1 To 8
            Dim fIsNumber As Boolean = False
            Dim strType As String = ""

            Select Case l
                Case 1
                    ctl = cmbCertType
                    strType = "User Cert Type"
                Case 2
                    ctl = cmbMinutes
                    strType = "Minutes"
                Case 3
                    ctl = cmbHours
                    strType = "Hours"
                Case 4
                    ctl = cmbInvalidAction
                    strType = "For Invalid Certificates"
                Case 5
                    ctl = cmbValidAction
                    strType = "For Valid Certificates"
                Case 6
                    ctl = cmbCredentialDescriptions
                    strType = "Credentials to Process"
                Case 7
                    ctl = txtIgnoreCredential
                    strType = "Credential Description to Ignore"
                Case 8
                    ctl = chkTextLog
                    strType = "Write Text Log"
            End Select

            ' A missing element is created with the Tag as its name, so each Tag must be a valid
            ' XML element name and not a path; otherwise CreateElement throws.
            Dim nd As Xml.XmlNode = m_ndAppRoot.SelectSingleNode(ctl.Tag)

            If nd Is Nothing Then
                nd = m_docConfig.CreateElement(ctl.Tag)
                m_ndAppRoot.AppendChild(nd)
            End If

            Dim strValue As String = ""

            If ctl Is cmbCertType Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strValue = GetCertTypeComboValue(cmb)

            ElseIf ctl Is cmbMinutes Or ctl Is cmbHours Then
                Dim cn As NumericUpDown = CType(ctl, NumericUpDown)
                ' The Decimal value is converted implicitly to text, so 15 is stored as "15".
                strValue = cn.Value

            ElseIf ctl Is cmbInvalidAction Or ctl Is cmbValidAction Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strValue = GetActionComboValue(cmb)

            ElseIf ctl Is cmbCredentialDescriptions Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strValue = GetCredentialDescriptionsComboValue(cmb)

            ElseIf ctl Is chkTextLog Then
                ' Boolean.ToString stores "True" or "False".
                strValue = chkTextLog.Checked.ToString

            Else
                strValue = ctl.Text

                If strValue <> "" And fIsNumber Then
                    Dim lVal As Long

                    If GetLong(strValue, lVal) = False Then
                        strError = strType & " must be an integer value"
                        SetFocus(ctl)
                        SaveConfigData = False
                        Exit Function
                    End If
                End If
            End If

            nd.InnerText = strValue

        Next l

        For l = 1 To 4
            Dim fIsNumber As Boolean = False
            Dim fIsPassword As Boolean = False
            Dim strType As String = ""

            Select Case l
                Case 1
                    ctl = txtSqlServer
                    strType = "Velocity SQL Server"
                Case 2
                    ctl = txtDb
                    strType = "Database Name"
                Case 3
                    ctl = txtAppRole
                    strType = "App Role"
                Case 4
                    ctl = txtAppRolePassword
                    fIsPassword = True
                    strType = "App Role Password"
            End Select

            ' Velocity section; only the password gets special handling.
            Dim nd As Xml.XmlNode = m_ndVelocityConfigRoot.SelectSingleNode(ctl.Tag)
            Dim strValue As String = ""

            If nd Is Nothing Then
                nd = m_docConfig.CreateElement(ctl.Tag)
                m_ndVelocityConfigRoot.AppendChild(nd)
            End If

            If ctl Is txtAppRolePassword Then
                ' The two password boxes must match exactly, and focus moves to the first box so
                ' the user can retype.
                If txtAppRolePassword.Text <> txtAppRolePassword2.Text Then
                    strError = "App Role Passwords don't match"
                    SetFocus(ctl)
                    SaveConfigData = False
                    Exit Function
                End If

                strValue = ctl.Text

                If strValue <> "" Then
                    ' An empty password is stored empty and is not encrypted. When encryption
                    ' fails, m_fCryptError stops the save before the input, returned unchanged,
                    ' could be written.
                    strValue = EncryptString(strValue)
                    If m_fCryptError Then
                        strError = "App Role Password could not be encrypted"
                        SetFocus(ctl)
                        SaveConfigData = False
                        Exit Function
                    End If
                    ' The value is now encrypted, so a leftover plaintext marker would stop the
                    ' next load from decrypting it.
                    RemoveAttribute(nd, "plaintext")
                End If
            Else
                strValue = ctl.Text

                If strValue <> "" And fIsPassword Then
                    strValue = EncryptString(strValue)
                    RemoveAttribute(nd, "plaintext")
                ElseIf strValue <> "" And fIsNumber Then
                    Dim lVal As Long

                    If GetLong(strValue, lVal) = False Then
                        strError = strType & " must be an integer value"
                        SetFocus(ctl)
                        SaveConfigData = False
                        Exit Function
                    End If
                End If
            End If

            nd.InnerText = strValue
        Next l

        ' Certificate-check section; only the timeout must parse as an integer, and an empty
        ' timeout is stored empty.
        For l = 1 To 6
            Dim fIsNumber As Boolean = False
            Dim strType As String = ""

            Select Case l
                Case 1
                    ctl = cmbCertApi
                    strType = "Cert Check API"
                Case 2
                    ctl = txtEvsatorLicense
                    strType = "Evsator License"
                Case 3
                    ctl = cmbCertCheckType
                    strType = "Cert Check Type"
                Case 4
                    ctl = txtCertCheckTimeout
                    strType = "Cert Check Timeout"
                    fIsNumber = True
                Case 5
                    ctl = txtScvpUrl
                    strType = "SCVP Url"
                Case 6
                    ctl = lstOcspUrls
                    strType = "OCSP Urls"
            End Select

            Dim nd As Xml.XmlNode = m_ndCertCheckRoot.SelectSingleNode(ctl.Tag)

            If nd Is Nothing Then
                nd = m_docConfig.CreateElement(ctl.Tag)
                m_ndCertCheckRoot.AppendChild(nd)
            End If

            Dim strValue As String = ""

            If ctl Is cmbCertApi Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strValue = GetCertApiComboValue(cmb)

            ElseIf ctl Is cmbCertCheckType Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strValue = GetCertCheckTypeComboValue(cmb)

            ElseIf ctl Is lstOcspUrls Then
                Dim lst As ListBox = CType(ctl, ListBox)
                strValue = GetOcspUrlsValue(lst)

            Else
                strValue = ctl.Text

                If strValue <> "" And fIsNumber Then
                    Dim lVal As Long

                    ' GetLong decides what counts as an integer; on failure the message is built
                    ' from strType, as in "Cert Check Timeout must be an integer value".
                    If GetLong(strValue, lVal) = False Then
                        strError = strType & " must be an integer value"
                        SetFocus(ctl)
                        SaveConfigData = False
                        Exit Function
                    End If
                End If
            End If

            nd.InnerText = strValue
        Next

        ' Save errors are caught through Err, and the message carries the error number and
        ' description for the dialog.
        On Error Resume Next
        ' The file name is config.xml in the folder returned by AppPath.
        m_docConfig.Save(AppPath() & "config.xml")
        If Err.Number <> 0 Then
            strError = "Error saving config file; #" & Err.Number & ", " & Err.Description
            SaveConfigData = False
            Exit Function
        End If
        On Error GoTo 0

        SaveConfigData = True
    End Function

    ''' <summary>
    ''' Errors from focusing are ignored because this runs only to point the user at a field during
    ''' error reporting.
    ''' </summary>
    Private Sub SetFocus(c As Control)

        On Error Resume Next

        c.Focus()

        ' The type test is exact, so only a plain TextBox has its text fully selected, ready to be
        ' overwritten.
        If c.GetType Is GetType(TextBox) Then
            Dim txt = CType(c, TextBox)

            If txt.Text <> "" Then
                txt.SelectionStart = 0
                txt.SelectionLength = Len(txt.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Encrypts, or decrypts when fDecrypt is True, through a late-bound COM object. Each call
    ''' clears m_fCryptError first; on any failure it sets the flag, shows the error and returns the
    ''' input unchanged, so callers must check the flag to tell a failure from a result.
    ''' </summary>
    Private Function EncryptString(strValue As String, Optional fDecrypt As Boolean = False) As String

        Dim strError As String = ""
        Dim oVMO As Object
        Dim strEncryptedValue As String
        Dim varValue As Object = strValue

        m_fCryptError = False

        On Error Resume Next
        ' Creating the object by ProgID fails when the component is not registered; Err is checked
        ' because On Error Resume Next is active.
        oVMO = CreateObject("CommonVMO.Velocity")
        If Err.Number <> 0 Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & Err.Number & ", " & Err.Description
            m_fCryptError = True
            ShowError(strError, "Encrypt Error")
            EncryptString = strValue
            Exit Function
        End If

        If fDecrypt = True Then
            ' Late-bound calls on an Object; the string is passed as an Object to suit the COM
            ' method's argument.
            strEncryptedValue = oVMO.DecryptApplicationRole(varValue)
        Else
            strEncryptedValue = oVMO.EncryptApplicationRole(varValue)
        End If
        If Err.Number <> 0 Then
            If fDecrypt = True Then
                strError = "Error returned from DecryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            End If

            m_fCryptError = True
            oVMO = Nothing
            ShowError(strError, "Encrypt Error")
            EncryptString = strValue
            Exit Function
        End If
        On Error Resume Next

        EncryptString = strEncryptedValue
    End Function

    ''' <summary>
    ''' Finds the sender in m_colControls and shows the help text at the same position; a control
    ''' that is not registered leaves the status bar empty.
    ''' </summary>
    Private Sub ShowControlInfo(sender As Object, e As EventArgs)
        HideStatus()
        For i As Integer = 1 To m_colControls.Count
            If sender Is m_colControls.Item(i) Then
                ShowStatus(m_colControlInfo.Item(i))
                Exit Sub
            End If
        Next
    End Sub

    Private Sub HideControlInfo(sender As Object, e As EventArgs)
        HideStatus()
    End Sub

    Private Sub ShowStatus(str As String)
        ' Refresh repaints the status bar at once instead of waiting for the next paint message.
        sbarLabel.Text = str
        sbar.Refresh()
    End Sub

    Private Sub HideStatus()
        sbarLabel.Text = ""
        sbar.Refresh()
    End Sub

End Class
