' Lets the user edit one application's section of an XML configuration document, plus its related
' connection, FASCN UDF, UUID UDF and cert check sections. On load, ShowConfigData fetches the
' document and its section nodes through GetConfigData, keeps them in the m_nd fields and fills
' the controls from them. On OK, SaveConfigData writes the controls back into those same nodes and
' saves the whole document to config.xml under AppPath(), so loading must come first. Each
' control's Tag names its element within its section; that name is used both to read the element
' and to create it when it is absent. Controls with help text are registered in two parallel
' collections, and the Enter handler uses matching positions in them to show that text in the
' status bar.
Imports AlveZa.CConfig
Imports CertConfig.CConfig
Imports System.Text
Imports System.Xml

Public Class frmConfigEnrollmentListener
    Dim m_docConfig As XmlDocument = Nothing '--- holds config xmldoc until it can be saved to disk
    Dim m_colControls As New Collection '--- collection of control objects
    Dim m_colControlInfo As New Collection '--- collection of corresponding control info labels
    Dim m_ndSolutionRoot As XmlNode = Nothing '--- root config node for solution (contains one or more apps)
    Dim m_ndAppRoot As XmlNode = Nothing '--- root config node for app's config data
    ''' <summary>
    ''' These four section nodes and m_ndAppRoot are set once in ShowConfigData, and SaveConfigData
    ''' writes into them directly. If any of them is Nothing, every save is refused.
    ''' </summary>
    Dim m_ndFascnConfigRoot As XmlNode = Nothing
    Dim m_ndVelocityConfigRoot As XmlNode = Nothing
    Dim m_ndUuidConfigRoot As XmlNode = Nothing
    Dim m_ndCertCheckRoot As XmlNode = Nothing

    ''' <summary>
    ''' Load happens once per form instance, so the Enter/Leave handlers and collection entries
    ''' added by ShowConfigData are registered only once.
    ''' </summary>
    Private Sub frmConfigEnrollmentListener_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowConfigData()
    End Sub

    ''' <summary>
    ''' On a failed save the message is shown and the dialog stays open with the user's edits
    ''' intact. Only a fully successful save closes it with OK.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim strError As String = ""

        If Not SaveConfigData(strError) Then
            ShowError(strError, "Save Error")
            Exit Sub
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The dialog is disposed explicitly because a form shown with ShowDialog is hidden, not
    ''' disposed, when it closes. An empty m_strUrl is ignored. The list is not checked for
    ''' duplicates, so the same URL can be added twice.
    ''' </summary>
    Private Sub btnAddUrl_Click(sender As Object, e As EventArgs) Handles btnAddUrl.Click
        Dim dlg As New frmAddUrl
        If dlg.ShowDialog = DialogResult.OK Then
            Dim strUrl As String = dlg.m_strUrl
            If strUrl <> "" Then
                Me.lstOcspUrls.Items.Add(strUrl)
                CheckOcspButtonEnabled()
            End If
        End If
        dlg.Dispose()
    End Sub

    Private Sub btnDeleteUrl_Click(sender As Object, e As EventArgs) Handles btnDeleteUrl.Click
        ' After the removal, CheckOcspButtonEnabled re-reads SelectedIndex so the delete button
        ' follows whatever selection remains.
        If Me.lstOcspUrls.SelectedIndex > -1 Then
            Me.lstOcspUrls.Items.RemoveAt(Me.lstOcspUrls.SelectedIndex)
            CheckOcspButtonEnabled()
        End If
    End Sub

    Private Sub cmbCertApi_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCertApi.SelectedIndexChanged
        ' This event is the only place the Evsator group's Enabled state is set. If the cert
        ' check section is missing, the combo is never set and the group keeps its designer state.
        If Me.cmbCertApi.SelectedIndex = 0 Then
            '--- "Corestreet" is selected (disabled Evsator APi settings)
            Me.grpEvsatorApi.Enabled = False
            ' Only index 0 disables the group. SelectedIndex -1, as with no selection, falls
            ' through to the enabled branch.
            Exit Sub
        End If

        '--- "Evsator" is selected (enable Evsator API settings)
        Me.grpEvsatorApi.Enabled = True
    End Sub

    Private Sub lstOcspUrls_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstOcspUrls.SelectedIndexChanged
        CheckOcspButtonEnabled()
    End Sub

    ''' <summary>
    ''' Delete is enabled only while a URL is selected. This runs after every add, every delete and
    ''' every selection change.
    ''' </summary>
    Private Sub CheckOcspButtonEnabled()
        If Me.lstOcspUrls.SelectedIndex > -1 Then
            Me.btnDeleteUrl.Enabled = True
        Else
            Me.btnDeleteUrl.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Loads every section that exists into its controls. A section node that is Nothing is skipped
    ''' entirely: its controls keep their designer values and are never registered for help text.
    ''' </summary>
    Private Sub ShowConfigData()
        Dim docConfig As XmlDocument = Nothing
        Dim ndSolutionRoot As XmlNode = Nothing
        Dim ndAppRoot As XmlNode = Nothing
        Dim ndFascnConfigRoot As XmlNode = Nothing
        Dim ndVelocityConfigRoot As XmlNode = Nothing
        Dim ndUuidConfigRoot As XmlNode = Nothing
        Dim ndCertCheckRoot As XmlNode = Nothing
        Dim strAppName As String = ""
        Dim ndOtherRoot As XmlNode = Nothing

        '--- get config doc and root nodes for easy reference
        GetConfigData(enCertApplication.Enrollment, docConfig, ndSolutionRoot, ndAppRoot, ndCertCheckRoot, ndVelocityConfigRoot, ndFascnConfigRoot, strAppName, ndOtherRoot, ndUuidConfigRoot)
        ' The fields are what SaveConfigData later writes into. A Nothing copied here for any
        ' section makes SaveConfigData refuse to save.
        m_docConfig = docConfig
        m_ndSolutionRoot = ndSolutionRoot
        m_ndAppRoot = ndAppRoot
        m_ndFascnConfigRoot = ndFascnConfigRoot
        m_ndVelocityConfigRoot = ndVelocityConfigRoot
        m_ndUuidConfigRoot = ndUuidConfigRoot
        m_ndCertCheckRoot = ndCertCheckRoot
        '--- this variable/reference is used during config data load only so the generic name makes more sense when
        '--- there are numerous nodes with the same basic purpose; there are so many different XmlDocuments and nodes
        '--- floating in the object space, it's best to nuke all references to avoid accidental resuse down the line
        docConfig = Nothing

        '--- set controls
        If Not m_ndAppRoot Is Nothing Then
            ' Each section uses the same loop pattern. An index picks a control, its help text and
            ' its default; the control is registered; then the element named by its Tag is read. A
            ' missing element or one with empty text takes the default, and with no default the
            ' control is blanked.
            Dim i As Long
            Dim ctl As Control = Nothing
            Dim ndControl As XmlNode
            Dim strDefault, strInfo, strValue As String
            Dim fBool As Boolean

            For i = 1 To 4
                strDefault = ""
                strInfo = ""
                Select Case i
                    Case 1
                        ctl = txtIP
                        strInfo = "IP Address to listen on for incoming EnrollmentListener client connections"
                    Case 2
                        ctl = txtPort
                        strInfo = "Port to listen on for incoming EnrollmentListener client connections"
                    Case 3
                        ctl = txtCertCheckPort
                        strInfo = "Port to listen on for incoming xml cert check connections"
                    Case 4
                        ctl = chkCheckCerts
                        strInfo = "Check certs on card during enrollment"
                        strDefault = "true"
                End Select
                ' Both collections are appended together, so position x in m_colControls always
                ' pairs with position x in m_colControlInfo. ShowControlInfo depends on that
                ' pairing.
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ' The Tag must work as an XPath for this read and also as a valid element name,
                ' because SaveConfigData calls CreateElement with the same Tag when the element is
                ' absent.
                ndControl = m_ndAppRoot.SelectSingleNode(CStr(ctl.Tag))
                strValue = ""
                If Not ndControl Is Nothing Then
                    strValue = ndControl.InnerText
                End If

                ' Example: for chkCheckCerts, an absent or empty element gives strValue "true",
                ' which is then passed to GetBool.
                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If

                ' The exact type comparison means only a plain CheckBox takes this branch. If
                ' GetBool returns False, the box keeps its designer state.
                If ctl.GetType Is GetType(CheckBox) Then
                    '--- only check box controls
                    If GetBool(strValue, fBool) Then
                        CType(ctl, CheckBox).Checked = fBool
                    End If
                Else
                    ctl.Text = strValue
                End If
            Next
        End If

        '--- velocity connection settings
        If Not m_ndVelocityConfigRoot Is Nothing Then
            ' Connection settings. txtDb and txtAppRole fall back to their defaults when empty.
            ' The password is stored encrypted in the file and is decrypted here before it is
            ' shown.
            Dim i As Long
            Dim ctl As Control = Nothing
            Dim ndControl As XmlNode
            Dim strDefault, strInfo, strValue, strConfigValue As String

            For i = 1 To 4
                strDefault = ""
                strInfo = ""
                Select Case i
                    Case 1
                        ctl = txtSqlServer
                        strInfo = "Name of Velocity SQL Server instance"
                    Case 2
                        ctl = txtDb
                        strDefault = "Velocity"
                        strInfo = "Name of Velocity database"
                    Case 3
                        ctl = txtAppRole
                        strDefault = "Velocity Users"
                        strInfo = "Name of Velocity Application Role"
                    Case 4
                        ctl = txtAppRolePassword
                        strInfo = "Password for Velocity Application Role"
                End Select
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ndControl = m_ndVelocityConfigRoot.SelectSingleNode(CStr(ctl.Tag))
                strValue = ""
                If Not ndControl Is Nothing Then
                    strValue = ndControl.InnerText
                End If

                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If

                ' EncryptString with fDecrypt True decrypts, and its result is used only when
                ' strDecrypt comes back empty. On failure the error is shown and both password
                ' boxes are cleared, so a save without retyping writes an empty element.
                If ctl Is txtAppRolePassword Then
                    '--- decrypt the password
                    If strValue <> "" Then
                        Dim strDecrypt As String = ""
                        strConfigValue = EncryptString(strValue, strDecrypt, True)
                        If strDecrypt <> "" Then
                            ShowError("Error decrypting AppRolePassword: " & strDecrypt, "DecryptError")
                            strValue = ""
                        Else
                            strValue = strConfigValue
                        End If
                    End If
                    ctl.Text = strValue
                    ' The confirmation box gets the same text, so an unchanged password passes the
                    ' match check in SaveConfigData.
                    txtAppRolePassword2.Text = strValue
                Else
                    ctl.Text = strValue
                End If
            Next
        End If

        '--- set FASCN UDFs
        If Not m_ndFascnConfigRoot Is Nothing Then
            ' Each element child of fascnUdfs is parsed by LoadFascnUdfNode into a field type and
            ' a UDF number. Non-element children such as comments are skipped, and a type with no
            ' case here is ignored. If two entries share a type, the later one sets the control.
            Dim ndFascnUdf As Object = GetChildNode(m_ndFascnConfigRoot, "fascnUdfs")
            If Not ndFascnUdf Is Nothing Then
                For Each ndUdf As XmlNode In ndFascnUdf.ChildNodes
                    If ndUdf.NodeType = XmlNodeType.Element Then
                        Dim udfType As enFascnFields
                        Dim lngUdf As Long
                        If LoadFascnUdfNode(ndUdf, udfType, lngUdf) Then
                            Select Case udfType
                                Case enFascnFields.ffAgencyCode 'cmbAgencyCode "Agency Code;
                                    SetUdfValue(cmbAgencyCode, lngUdf)
                                Case enFascnFields.ffCredentialCode 'cmbCredentialCode "Credential Code;
                                    SetUdfValue(cmbCredentialCode, lngUdf)
                                Case enFascnFields.ffCredentialNumber 'cmbCredentialNumber "Credential Number;
                                    SetUdfValue(cmbCredentialNumber, lngUdf)
                                Case enFascnFields.ffCredentialSeries 'cmbCredentialSeries "Credential Series;
                                    SetUdfValue(cmbCredentialSeries, lngUdf)
                                Case enFascnFields.ffOrgCategory 'cmbOrgCategory "Organizational Category;
                                    SetUdfValue(cmbOrgCategory, lngUdf)
                                Case enFascnFields.ffOrgId 'cmbOrgId "Organizational Identifier";
                                    SetUdfValue(cmbOrgId, lngUdf)
                                Case enFascnFields.ffPersonId 'cmbPersonId Person ID;
                                    SetUdfValue(cmbPersonId, lngUdf)
                                Case enFascnFields.ffPersonOrgAssoc 'cmbPersonOrgAssoc "Person/Organization Association);
                                    SetUdfValue(cmbPersonOrgAssoc, lngUdf)
                                Case enFascnFields.ffSystemCode 'cmbSystemCode "System Code;
                                    SetUdfValue(cmbSystemCode, lngUdf)
                            End Select
                        End If
                    End If
                Next
            End If

            '--- set udf status info
            SetAllUDFControlsStatusInfo()
        End If

        '--- set uuid unique udf
        If Not m_ndUuidConfigRoot Is Nothing Then
            ' Every element child of uuidUdfs is written to the single cmbUuid control, so with
            ' several entries the last one loaded wins.
            Dim ndUuidUdfRoot As XmlNode = GetChildNode(m_ndUuidConfigRoot, "uuidUdfs")
            If Not ndUuidUdfRoot Is Nothing Then
                For Each ndUdf As XmlNode In ndUuidUdfRoot.ChildNodes
                    If ndUdf.NodeType = XmlNodeType.Element Then
                        Dim lngUdf As Long
                        If LoadUuidUdfNode(ndUdf, lngUdf) Then
                            SetUdfValue(cmbUuid, lngUdf)
                        End If
                    End If
                Next
            End If

            '--- set udf status info
            Dim strInfo As String = "UDF in Velocity for each user's unique UUID field value"
            ' cmbUuid and chkUuidAgencyCode are registered only when the UUID section exists,
            ' since this code runs inside that check.
            SetUdfStatusInfo(cmbUuid, strInfo)
            Dim i As Long
            Dim ctl As Control = Nothing
            Dim fBool As Boolean

            ' The single-pass loop keeps the same shape as the other sections. chkUuidAgencyCode
            ' defaults to unchecked when its element is missing or empty.
            For i = 1 To 1
                Dim strDefault As String = ""
                strInfo = ""
                Select Case i
                    Case 1
                        ctl = chkUuidAgencyCode
                        strInfo = "Check agency code only to determine UUID cards"
                        strDefault = "false"
                End Select
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                Dim ndControl As XmlNode = m_ndUuidConfigRoot.SelectSingleNode(CStr(ctl.Tag))
                Dim strValue As String = ""
                If Not ndControl Is Nothing Then
                    strValue = ndControl.InnerText
                End If

                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If

                If ctl.GetType Is GetType(CheckBox) Then
                    '--- only check box controls
                    If GetBool(strValue, fBool) Then
                        CType(ctl, CheckBox).Checked = fBool
                    End If
                Else
                    ctl.Text = strValue
                End If
            Next

        End If

        '--- set certCheck settings
        If Not m_ndCertCheckRoot Is Nothing Then
            ' Cert check settings. The two combos and the OCSP list go through helpers that map
            ' stored text to an index or to list items; the other controls take the text directly.
            ' Example: a missing timeout element shows "30" in txtCertCheckTimeout.
            Dim i As Long
            Dim ctl As Control = Nothing
            Dim ndControl As XmlNode
            Dim strDefault, strInfo, strValue As String

            For i = 1 To 6
                strDefault = ""
                strInfo = ""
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
                        strDefault = "30"
                    Case 5
                        ctl = txtScvpUrl
                        strInfo = "Url for SCVP server used when checking certificates with SCVP"
                    Case 6
                        ctl = lstOcspUrls
                        strInfo = "Url(s) for OCSP servers used when checking certificates with OCSP"
                End Select

                ndControl = m_ndCertCheckRoot.SelectSingleNode(CStr(ctl.Tag))
                strValue = ""
                If Not ndControl Is Nothing Then
                    strValue = ndControl.InnerText
                End If

                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If

                If ctl Is cmbCertApi Then
                    SetCertApiCombo(strValue)
                ElseIf ctl Is cmbCertCheckType Then
                    SetCertCheckTypeCombo(strValue)
                ElseIf ctl Is lstOcspUrls Then
                    ' Example: stored "a|b" fills the list with two entries.
                    SetOcspUrlListValues(strValue)
                Else
                    ctl.Text = strValue
                End If

                ' Here registration follows the value assignment, unlike the other sections. The
                ' pairing of the two collections is unaffected because both are still appended
                ' together.
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo
            Next
        End If

    End Sub

    ''' <summary>
    ''' The nine FASCN controls share one help text, but each gets its own entry in both
    ''' collections.
    ''' </summary>
    Private Sub SetAllUDFControlsStatusInfo()
        Dim strInfo As String
        strInfo = "UDF in Velocity for each user's unique FASCN field value"
        SetUdfStatusInfo(cmbAgencyCode, strInfo)
        SetUdfStatusInfo(cmbCredentialCode, strInfo)
        SetUdfStatusInfo(cmbCredentialNumber, strInfo)
        SetUdfStatusInfo(cmbCredentialSeries, strInfo)
        SetUdfStatusInfo(cmbOrgCategory, strInfo)
        SetUdfStatusInfo(cmbOrgId, strInfo)
        SetUdfStatusInfo(cmbPersonId, strInfo)
        SetUdfStatusInfo(cmbPersonOrgAssoc, strInfo)
        SetUdfStatusInfo(cmbSystemCode, strInfo)
    End Sub

    ''' <summary>
    ''' Registers a NumericUpDown the same way as the other controls, so entering it shows strInfo
    ''' in the status bar.
    ''' </summary>
    Private Sub SetUdfStatusInfo(num As NumericUpDown, strInfo As String)
        m_colControls.Add(num)
        m_colControlInfo.Add(strInfo)
        AddHandler num.Enter, AddressOf ShowControlInfo
        AddHandler num.Leave, AddressOf HideControlInfo
    End Sub

    ''' <summary>
    ''' Assigning a value outside the control's Minimum to Maximum range throws, and the catch falls
    ''' back to 0. A stored UDF above Maximum therefore shows as 0 and is written back as 0 on OK
    ''' unless the user changes it.
    ''' </summary>
    Private Sub SetUdfValue(num As NumericUpDown, lngUDF As Long)
        Try
            num.Value = lngUDF
        Catch ex As Exception
            num.Value = 0
        End Try
    End Sub

    ''' <summary>
    ''' Index order must match the designer's item list: 0 is Corestreet and 1 is Evsator. No
    ''' selection saves an empty string.
    ''' </summary>
    Private Function GetCertApiComboValue(cmb As ComboBox) As String
        If cmb.SelectedIndex = 0 Then
            Return "Corestreet"
        ElseIf cmb.SelectedIndex = 1 Then
            Return "Evsator"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Joins the non-empty items with "|" in list order. A separator is added only once the builder
    ''' already holds text. Example: items "a", "", "b" give "a|b", and an empty list gives "".
    ''' SetOcspUrlListValues reverses this.
    ''' </summary>
    Private Function GetOcspUrlsValue(lst As ListBox) As String
        Dim sbUrls As New StringBuilder()
        If lst.Items.Count > 0 Then
            For i As Integer = 0 To lst.Items.Count - 1
                Dim strUrl As String = lst.Items.Item(i).ToString
                If strUrl <> "" Then
                    If sbUrls.ToString <> "" Then
                        sbUrls.Append("|")
                    End If
                    sbUrls.Append(strUrl)
                End If
            Next
        End If
        Return sbUrls.ToString
    End Function

    ''' <summary>
    ''' The index order must match the designer's item list: 0 is OCSP and 1 is SCVP. No selection
    ''' saves an empty string.
    ''' </summary>
    Private Function GetCertCheckTypeComboValue(cmb As ComboBox) As String
        If cmb.SelectedIndex = 0 Then
            Return "OCSP"
        ElseIf cmb.SelectedIndex = 1 Then
            Return "SCVP"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Matching is case-insensitive. Any value other than "evsator", including an empty one,
    ''' selects index 0 (Corestreet). Setting SelectedIndex raises cmbCertApi_SelectedIndexChanged,
    ''' which is what enables or disables the Evsator group.
    ''' </summary>
    Private Sub SetCertApiCombo(strConfigValue As String)
        strConfigValue = LCase(strConfigValue)
        If strConfigValue = "coresetreet" Then
            Me.cmbCertApi.SelectedIndex = 0
        ElseIf strConfigValue = "evsator" Then
            Me.cmbCertApi.SelectedIndex = 1
        Else
            Me.cmbCertApi.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The list is cleared first, so loading replaces entries rather than appending to them. Empty
    ''' segments from consecutive or trailing pipes are skipped, so "a||b|" yields two items.
    ''' </summary>
    Private Sub SetOcspUrlListValues(strConfigValue As String)
        Me.lstOcspUrls.Items.Clear()
        If strConfigValue <> "" Then
            Dim strUrls() As String = Split(strConfigValue, "|")
            For i As Integer = 0 To UBound(strUrls)
                If strUrls(i) <> "" Then
                    Me.lstOcspUrls.Items.Add(strUrls(i))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matching is case-insensitive, so "SCVP" or "scvp" selects index 1. Anything else, including
    ''' an empty value, selects index 0, so a missing element is saved back as "OCSP".
    ''' </summary>
    Private Sub SetCertCheckTypeCombo(strConfigValue As String)
        strConfigValue = LCase(strConfigValue)
        If strConfigValue = "ocsp" Then
            Me.cmbCertCheckType.SelectedIndex = 0
        ElseIf strConfigValue = "scvp" Then
            Me.cmbCertCheckType.SelectedIndex = 1
        Else
            Me.cmbCertCheckType.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Validates, then writes each section in a fixed order, returning False with strError at the
    ''' first failure. Writes go straight into m_docConfig, so a failure partway leaves earlier
    ''' sections changed in memory but not on disk. A later successful save writes every section
    ''' again.
    ''' </summary>
    Private Function SaveConfigData(ByRef strError As String) As Boolean
        strError = ""

        ' Select Case True runs the first case whose expression is True, so the earliest missing
        ' reference decides which message is reported.
        Select Case True

            Case m_docConfig Is Nothing
                strError = "config data not found"
                Return False

            Case m_ndAppRoot Is Nothing
                strError = "app root data not found"
                Return False

            Case m_ndFascnConfigRoot Is Nothing
                strError = "fascn root data not found"
                Return False

            Case m_ndVelocityConfigRoot Is Nothing
                strError = "velocity root data not found"
                Return False

            Case m_ndUuidConfigRoot Is Nothing
                strError = "uuid root data not found"
                Return False

            Case m_ndCertCheckRoot Is Nothing
                strError = "cert check root data not found"
                Return False

        End Select

        '--- save data to file

        Dim lngPort As Long
        Dim ctl As Control = Nothing
        Dim ndControl As XmlNode
        Dim i As Long
        ' Existing elements are updated in place, and missing ones are created from the Tag and
        ' appended to the section. Only txtPort and txtCertCheckPort are checked as integers, and
        ' only when they are not empty.
        For i = 1 To 4
            Dim fIntValue As Boolean = False
            Dim strName As String = ""
            Select Case i
                Case 1
                    ctl = txtIP
                    strName = "IP Address"
                Case 2
                    fIntValue = True
                    ctl = txtPort
                    strName = "Port"
                Case 3
                    fIntValue = True
                    ctl = txtCertCheckPort
                    strName = "CertCheck Port"
                Case 4
                    ctl = chkCheckCerts
                    strName = "Check Certs"
            End Select

            ndControl = m_ndAppRoot.SelectSingleNode(CStr(ctl.Tag))
            If ndControl Is Nothing Then
                ndControl = m_docConfig.CreateElement(CStr(ctl.Tag))
                m_ndAppRoot.AppendChild(ndControl)
            End If

            Dim strValue As String = ""
            If ctl.GetType Is GetType(CheckBox) Then
                ' Boolean.ToString writes "True" or "False", which is the text read back through
                ' GetBool on the next load.
                strValue = CType(ctl, CheckBox).Checked.ToString
            Else
                strValue = ctl.Text
            End If

            ' Example: a Port of "80x" fails GetLong and reports "Port must be an integer value".
            ' The text is focused and selected, and the function returns before later sections are
            ' written. lngPort only receives the parsed number; the original text is what gets
            ' stored.
            If strValue <> "" And fIntValue Then
                If Not GetLong(strValue, lngPort) Then
                    strError = strName & " must be an integer value"
                    SetFocus(ctl)
                    Return False

                End If
            End If

            ndControl.InnerText = strValue
        Next

        For i = 1 To 4
            Select Case i
                Case 1
                    ctl = txtSqlServer
                Case 2
                    ctl = txtDb
                Case 3
                    ctl = txtAppRole
                Case 4
                    ctl = txtAppRolePassword
            End Select

            ndControl = m_ndVelocityConfigRoot.SelectSingleNode(CStr(ctl.Tag))
            If ndControl Is Nothing Then
                ndControl = m_docConfig.CreateElement(CStr(ctl.Tag))
                m_ndVelocityConfigRoot.AppendChild(ndControl)
            End If

            Dim strValue As String = ""
            ' The match check runs before encryption. An empty password is stored as empty without
            ' calling EncryptString.
            If ctl Is txtAppRolePassword Then
                '--- data validate strings match
                If ctl.Text <> txtAppRolePassword2.Text Then
                    strError = "App Role Passwords don't match"
                    SetFocus(ctl)
                    Return False
                End If

                strValue = ctl.Text
                If strValue <> "" Then
                    ' strError is passed ByRef, so any error text from EncryptString lands in
                    ' strError directly and is then prefixed here.
                    Dim strConfigValue As String = EncryptString(strValue, strError, False)
                    If strError <> "" Then
                        strError = "Unable to encrypt App Role Password: " & strError
                        SetFocus(ctl)
                        Return False
                    End If
                    strValue = strConfigValue
                End If
            Else
                strValue = ctl.Text
            End If

            ndControl.InnerText = strValue
        Next



        '--- save fascn udfs
        Dim ndFascnUdfRoot As XmlNode = GetChildNode(m_ndFascnConfigRoot, "fascnUdfs")
        ' Removes existing fascnUdfs children one at a time until GetChildNode finds none. Any
        ' duplicates in the file therefore collapse into the single freshly built element below.
        Do While Not ndFascnUdfRoot Is Nothing
            ndFascnUdfRoot.ParentNode.RemoveChild(ndFascnUdfRoot)
            ndFascnUdfRoot = GetChildNode(m_ndFascnConfigRoot, "fascnUdfs")
        Loop

        ' The new element holds one child per FASCN field, each with a udf attribute taken from
        ' its control.
        ndFascnUdfRoot = m_docConfig.CreateElement("fascnUdfs")
        m_ndFascnConfigRoot.AppendChild(ndFascnUdfRoot)

        Dim udfType As enFascnFields
        For i = 1 To 9
            Dim strNode As String
            Dim udfCtl As NumericUpDown = Nothing
            Select Case i
                Case 1 'cmbAgencyCode "Agency Code;
                    udfType = enFascnFields.ffAgencyCode
                    udfCtl = cmbAgencyCode
                Case 2 'cmbCredentialCode "Credential Code;
                    udfType = enFascnFields.ffCredentialCode
                    udfCtl = cmbCredentialCode
                Case 3 'cmbCredentialNumber "Credential Number;
                    udfType = enFascnFields.ffCredentialNumber
                    udfCtl = cmbCredentialNumber
                Case 4 'cmbCredentialSeries "Credential Series;
                    udfType = enFascnFields.ffCredentialSeries
                    udfCtl = cmbCredentialSeries
                Case 5 'cmbOrgCategory "Organizational Category;
                    udfType = enFascnFields.ffOrgCategory
                    udfCtl = cmbOrgCategory
                Case 6 'cmbOrgId "Organizational Identifier";
                    udfType = enFascnFields.ffOrgId
                    udfCtl = cmbOrgId
                Case 7 'cmbPersonId Person ID;
                    udfType = enFascnFields.ffPersonId
                    udfCtl = cmbPersonId
                Case 8 'cmbPersonOrgAssoc "Person/Organization Association);
                    udfType = enFascnFields.ffPersonOrgAssoc
                    udfCtl = cmbPersonOrgAssoc
                Case 9 'cmbSystemCode "System Code;
                    udfType = enFascnFields.ffSystemCode
                    udfCtl = cmbSystemCode
            End Select

            ' GetConfigXmlFieldName supplies the element name, and a field for which it returns ""
            ' is left out of the file. CStr of the control's Decimal value turns 12 into "12".
            strNode = CFascnUDF.GetConfigXmlFieldName(udfType)
            If strNode <> "" Then
                Dim ndFascn As XmlNode = m_docConfig.CreateElement(strNode)
                ndFascnUdfRoot.AppendChild(ndFascn)
                Call SaveAttr(ndFascn, "udf", CStr(udfCtl.Value))
            End If
        Next

        ' The same variable is reused for uuidUdfs. That element is rebuilt the same way, with one
        ' "uuid" child holding cmbUuid.Value.
        ndFascnUdfRoot = GetChildNode(m_ndUuidConfigRoot, "uuidUdfs")
        Do While Not ndFascnUdfRoot Is Nothing
            ndFascnUdfRoot.ParentNode.RemoveChild(ndFascnUdfRoot)
            ndFascnUdfRoot = GetChildNode(m_ndUuidConfigRoot, "uuidUdfs")
        Loop

        ndFascnUdfRoot = m_docConfig.CreateElement("uuidUdfs")
        m_ndUuidConfigRoot.AppendChild(ndFascnUdfRoot)

        Dim strNodeName As String = "uuid"
        Dim ndUuid As XmlNode = m_docConfig.CreateElement(strNodeName)
        ndFascnUdfRoot.AppendChild(ndUuid)
        Call SaveAttr(ndUuid, "udf", CStr(cmbUuid.Value))

        ' chkUuidAgencyCode is stored as "True" or "False" in the element named by its Tag,
        ' created under the UUID section if missing.
        For i = 1 To 1
            Select Case i
                Case 1 'chkUuidAgencyCode Agency Code only;
                    ctl = chkUuidAgencyCode
            End Select

            ndControl = m_ndUuidConfigRoot.SelectSingleNode(CStr(ctl.Tag))
            If ndControl Is Nothing Then
                ndControl = m_docConfig.CreateElement(CStr(ctl.Tag))
                m_ndUuidConfigRoot.AppendChild(ndControl)
            End If

            Dim strValue As String = ""
            If ctl.GetType Is GetType(CheckBox) Then
                strValue = CType(ctl, CheckBox).Checked.ToString
            Else
                strValue = ctl.Text
            End If

            ndControl.InnerText = strValue
        Next


        ' Cert check values are saved through Get helpers that mirror the Set helpers used at
        ' load. Only txtCertCheckTimeout is checked as an integer, and only when it is not empty.
        Dim lngTimeout As Long
        For i = 1 To 6
            Dim fIntValue As Boolean = False
            Dim strName As String = ""
            Select Case i
                Case 1
                    ctl = cmbCertApi
                    strName = "Cert Check API"
                Case 2
                    ctl = txtEvsatorLicense
                    strName = "Evsator License"
                Case 3
                    '--- comboBox
                    ctl = cmbCertCheckType
                    strName = "Cert Check Type"
                Case 4
                    '--- text box
                    ctl = txtCertCheckTimeout
                    strName = "Cert Check Timeout"
                    fIntValue = True
                Case 5
                    ctl = txtScvpUrl
                    strName = "SCVP Url"
                Case 6
                    '--- listbox
                    ctl = lstOcspUrls
                    strName = "OCSP Urls"
            End Select

            ndControl = m_ndCertCheckRoot.SelectSingleNode(CStr(ctl.Tag))
            If ndControl Is Nothing Then
                ndControl = m_docConfig.CreateElement(CStr(ctl.Tag))
                m_ndCertCheckRoot.AppendChild(ndControl)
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
                If strValue <> "" And fIntValue Then
                    If Not GetLong(strValue, lngTimeout) Then
                        strError = strName & " must be an integer value"
                        SetFocus(ctl)
                        Return False

                    End If
                End If
            End If

            ndControl.InnerText = strValue
        Next

        ' Errors from Save are caught through Err, and the number and description are returned in
        ' strError. On that failure the dialog stays open.
        On Error Resume Next
        m_docConfig.Save(AppPath() & "config.xml")
        If Err.Number <> 0 Then
            strError = "Error saving config file; #" & CStr(Err.Number) & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Return True
    End Function

    ''' <summary>
    ''' Focuses the failing control and, for an exact TextBox holding text, selects all of it so the
    ''' user can retype. On Error Resume Next ignores any failure from Focus or from the selection.
    ''' </summary>
    Private Sub SetFocus(ByVal c As Control)
        On Error Resume Next
        c.Focus()
        If c.GetType Is GetType(TextBox) Then
            With CType(c, TextBox)
                If .Text <> "" Then
                    .SelectionStart = 0
                    .SelectionLength = Len(.Text)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Clears the status text first, then searches the 1-based m_colControls by reference for the
    ''' entering control and shows the paired text for the first match. A control that was never
    ''' registered leaves the status bar empty.
    ''' </summary>
    Private Sub ShowControlInfo(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim x As Integer

        Call HideStatus()

        For x = 1 To m_colControls.Count
            If sender Is m_colControls(x) Then
                Call ShowStatus(CStr(m_colControlInfo(x)))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clearing on Leave means help text shows only while its control has focus.
    ''' </summary>
    Private Sub HideControlInfo(ByVal sender As Object, ByVal e As System.EventArgs)
        Call HideStatus()
    End Sub

    Private Sub ShowStatus(ByVal str As String)
        '--- shows status bar w/ optional text
        sbarLabel.Text = str
        sbar.Refresh()
    End Sub

    Private Sub HideStatus()
        '--- clears status bar text (doesn't hide status bar if initially visible)
        sbarLabel.Text = ""
        sbar.Refresh()
    End Sub

    ''' <summary>
    ''' Shared and late-bound: it creates a COM object by ProgID and calls its encrypt or decrypt
    ''' method on strValue. Callers must test strError, not the return value. On any COM failure the
    ''' input comes back unchanged with strError set, so a failed decrypt returns the
    ''' still-encrypted text.
    ''' </summary>
    Public Shared Function EncryptString(ByVal strValue As String, ByRef strError As String, Optional ByVal fDecrypt As Boolean = False) As String
        strError = ""

        Dim result As String = ""
        Dim objVel As Object
        Dim strInput As Object = strValue

        On Error Resume Next
        objVel = CreateObject("CommonVMO.Velocity")
        If Err.Number <> 0 Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & CStr(Err.Number) & ", " & Err.Description
            Return strValue
        End If

        If fDecrypt Then
            result = objVel.DecryptApplicationRole(strInput)
        Else
            result = objVel.EncryptApplicationRole(strInput)
        End If
        ' Err is checked after the encrypt or decrypt call, and the COM reference is released
        ' before the unchanged input is returned.
        If Err.Number <> 0 Then
            If fDecrypt Then
                strError = "Error returned from DecryptApplicationRole; Error #" & CStr(Err.Number) & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & CStr(Err.Number) & ", " & Err.Description
            End If
            objVel = Nothing
            Return strValue
        End If
        On Error Resume Next

        Return result
    End Function

End Class
