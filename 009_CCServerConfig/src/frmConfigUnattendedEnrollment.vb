' Loads server settings from an XML configuration document into the dialog's controls, lets the
' user edit them, and writes them back to config.xml when OK is pressed. ShowConfigData runs on
' Load. It keeps the document and its five section nodes in fields, fills each control from the
' element named by that control's Tag, and registers every control with its help text in two
' parallel collections. The Enter and Leave handlers use those collections to drive the status
' bar. SaveConfigData reuses the same fields, so it can only succeed after a load that found every
' section. The app role password is decrypted for display and encrypted before saving through a
' late-bound COM object.
Imports CertConfig
Imports System.Xml
Imports AlveZa

Public Class frmConfigUnattendedEnrollment
    Private Sub frmConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' This is the only caller of ShowConfigData, so the control collections and Enter/Leave
        ' handlers are filled once per form instance.
        ShowConfigData()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Dim strError As String = ""
        ' On failure the dialog stays open with DialogResult unset; SaveConfigData has usually
        ' already moved focus to the control that failed.
        If Not SaveConfigData(strError) Then
            ShowError(strError, "Save Error")
            Exit Sub
        End If
        ' Setting DialogResult before Close lets a ShowDialog caller see OK once the modal loop
        ' ends.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    ''' <summary>
    ''' Shared by load and save: the section nodes below all belong to this document, so new
    ''' elements are created from it before being appended to them.
    ''' </summary>
    Private m_docConfig As XmlDocument = Nothing
    ''' <summary>
    ''' Parallel 1-based collections: item n of m_colControlInfo is the status-bar text for item n
    ''' of m_colControls, so both must always be added to together.
    ''' </summary>
    Private m_colControls As New Collection
    Private m_colControlInfo As New Collection
    Private m_ndSolutionRoot As XmlNode = Nothing
    Private m_ndAppRoot As XmlNode = Nothing
    Private m_ndFascnConfigRoot As XmlNode = Nothing
    Private m_ndUuidConfigRoot As XmlNode = Nothing
    Private m_ndVelocityConfigRoot As XmlNode = Nothing

    Private Sub ShowConfigData()
        Dim strError As String = ""
        Dim xmlDoc As XmlDocument = Nothing
        Dim ndSolutionRoot As XmlNode = Nothing
        Dim ndAppRoot As XmlNode = Nothing
        Dim ndFascnRoot As XmlNode = Nothing
        Dim ndUuidRoot As XmlNode = Nothing
        Dim ndVelocityRoot As XmlNode = Nothing
        Dim ndAuthRoot As XmlNode = Nothing
        Dim strLogDir As String = ""
        Dim ndALL As XmlNode = Nothing
        ' Every ByRef argument is filled by GetConfigData; any section may come back Nothing, in
        ' which case that block below is skipped and SaveConfigData later refuses to save.
        CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.CC_SERVERCONFIG, xmlDoc, ndSolutionRoot, ndAppRoot, ndAuthRoot, ndVelocityRoot, ndFascnRoot, strLogDir, ndALL, ndUuidRoot)
        m_docConfig = xmlDoc
        m_ndSolutionRoot = ndSolutionRoot
        m_ndAppRoot = ndAppRoot
        m_ndFascnConfigRoot = ndFascnRoot
        m_ndVelocityConfigRoot = ndVelocityRoot
        m_ndUuidConfigRoot = ndUuidRoot
        ' Only the local reference is cleared; m_docConfig still holds the document for saving.
        xmlDoc = Nothing

        If Not ndAppRoot Is Nothing Then
            Dim ctl As Control = Nothing
            ' Each index picks one control with its numeric flag, default and help text; the same
            ' nine controls appear in the same order in SaveConfigData's first loop.
            For ix As Integer = 1 To 9
                Dim strDefault As String = ""
                Dim fIsNumericText As Boolean = False
                Dim strControlInfo As String = ""
                Select Case ix
                    Case 1
                        ctl = txtCredentialTemplateId
                        fIsNumericText = True
                        strControlInfo = "Template ID to create PIV credential defined in Velocity"
                    Case 2
                        ctl = txtPivICredentialTemplateId
                        fIsNumericText = True
                        strControlInfo = "Template ID to create PIV-I credential defined in Velocity"
                    Case 3
                        ctl = txtNewUserPersonGroup
                        strDefault = ""
                        strControlInfo = "Person Group for new users added to Velocity, may be left blank"
                    Case 4
                        ctl = chkCheckCert
                        strControlInfo = "Select if you want to check for valid PIV AuthCert before registering"
                    Case 5
                        ctl = chkCheckCardCert
                        strControlInfo = "Select if you want to check for valid Card AuthCert before registering"
                    Case 6
                        ctl = chkUpdateExistingCerts
                        strControlInfo = "Select if you want to update cert data in Velocity for existing users"
                    Case 7
                        ctl = chkLogAll
                        strControlInfo = "Log all transaction data received by NORNETROListener service, whether or not its valid for user registration"
                    Case 8
                        ctl = txtMaxLogSize
                        strControlInfo = "Max size in MB before log gets cleared"
                        fIsNumericText = True
                        strDefault = "100"
                    Case 9
                        ctl = cmbLogBackup
                        strControlInfo = "Number of log backup files to keep when log gets cleared"
                        fIsNumericText = True
                        strDefault = "1"
                End Select

                ' Registration happens before the value is read, so help text works even when the
                ' element is missing from the file.
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strControlInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                Dim strValue As String = ""
                ' The control's Tag doubles as the XML element name, both here and when
                ' SaveConfigData creates missing elements.
                Dim ndThis As XmlNode = MyXmlFunctions.GetChildNode(ndAppRoot, ctl.Tag)
                If Not ndThis Is Nothing Then
                    strValue = ndThis.InnerText
                End If
                ' A default applies only when the element is missing or empty; for example, with
                ' no MaxLogSize element, strValue becomes "100".
                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If
                If fIsNumericText Then
                    Dim lng As Long
                    ' Numeric fields show only a parsed integer: a stored "100" displays as "100",
                    ' while an unparsable value such as "abc" clears the box.
                    If MyFunctions.GetLong(strValue, lng) Then
                        If ctl Is cmbLogBackup Then
                            ' Assigning a Value outside the control's allowed range throws, and
                            ' the exception is swallowed, so the control keeps its designer value.
                            Try
                                cmbLogBackup.Value = lng
                            Catch ex As Exception

                            End Try
                        Else
                            ctl.Text = CStr(lng)
                        End If
                    Else
                        ctl.Text = ""
                    End If
                ElseIf ctl Is txtAppRolePassword Then
                    If strValue <> "" Then
                        Dim strAppRolePassword As String = ""
                        Dim strDecrypt As String = EncryptString(strValue, strAppRolePassword, True)
                        If strAppRolePassword <> "" Then
                            ShowError("Error decrypting AppRolePassword: " & strAppRolePassword, "DecryptError")
                            strValue = ""
                        Else
                            strValue = strDecrypt
                        End If
                    End If
                    ctl.Text = strValue
                    txtAppRolePassword2.Text = strValue
                ElseIf ctl.GetType Is GetType(CheckBox) Then
                    Dim fChecked As Boolean
                    If MyFunctions.GetBool(strValue, fChecked) Then
                        CType(ctl, CheckBox).Checked = fChecked
                    End If
                Else
                    ctl.Text = strValue
                End If

            Next
        End If

        If Not ndVelocityRoot Is Nothing Then
            Dim ctl As Control = Nothing
            ' Four connection settings, in the same order as SaveConfigData's second loop.
            For ix As Integer = 1 To 4
                Dim strDefault As String = ""
                Dim strControlInfo As String = ""
                Select Case ix
                    Case 1
                        ctl = txtSqlServer
                        strControlInfo = "Name of Velocity SQL Server instance"
                    Case 2
                        ctl = txtDb
                        strDefault = "Velocity"
                        strControlInfo = "Name of Velocity database"
                    Case 3
                        ctl = txtAppRole
                        strDefault = "Velocity Users"
                        strControlInfo = "Name of Velocity Application Role"
                    Case 4
                        ctl = txtAppRolePassword
                        strControlInfo = "Password for Velocity Application Role"
                End Select
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strControlInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo
                ' The confirmation box is registered right after the password box with the same
                ' help text, so either one shows it when focused.
                If ctl Is txtAppRolePassword Then
                    m_colControls.Add(txtAppRolePassword2)
                    m_colControlInfo.Add(strControlInfo)
                    AddHandler txtAppRolePassword2.Enter, AddressOf ShowControlInfo
                    AddHandler txtAppRolePassword2.Leave, AddressOf HideControlInfo
                End If

                Dim strValue As String = ""
                Dim ndThis As XmlNode = MyXmlFunctions.GetChildNode(ndVelocityRoot, ctl.Tag)
                If Not ndThis Is Nothing Then
                    strValue = ndThis.InnerText
                End If
                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If
                ' EncryptString with fDecrypt True returns the decrypted text; its error comes
                ' back through strAppRolePassword. On failure both boxes are blanked. Both boxes
                ' always get the same value, so the match check at save passes if neither is
                ' edited.
                If ctl Is txtAppRolePassword Then
                    If strValue <> "" Then
                        Dim strAppRolePassword As String = ""
                        Dim strDecrypt As String = EncryptString(strValue, strAppRolePassword, True)
                        If strAppRolePassword <> "" Then
                            ShowError("Error decrypting AppRolePassword: " & strAppRolePassword, "DecryptError")
                            strValue = ""
                        Else
                            strValue = strDecrypt
                        End If
                    End If
                    ctl.Text = strValue
                    txtAppRolePassword2.Text = strValue
                Else
                    ctl.Text = strValue
                End If
            Next
        End If

        If Not ndFascnRoot Is Nothing Then
            ' Only element children are processed; comments and whitespace nodes under fascnUdfs
            ' are skipped by the NodeType test.
            Dim ndParent As Object = MyXmlFunctions.GetChildNode(ndFascnRoot, "fascnUdfs")
            If Not ndParent Is Nothing Then
                For Each nodeFascn As XmlNode In ndParent.ChildNodes
                    If nodeFascn.NodeType = XmlNodeType.Element Then
                        Dim enField As AlveZa.CConfig.enFascnFields
                        Dim lng As Long
                        ' LoadFascnUdfNode yields which field the element maps to and its UDF
                        ' number. When it returns False, or the field has no case here, the
                        ' element is ignored and the control keeps its designer value.
                        If AlveZa.CConfig.LoadFascnUdfNode(nodeFascn, enField, lng) Then
                            Select Case enField
                                Case AlveZa.CConfig.enFascnFields.ffAgencyCode
                                    SetUdfValue(cmbAgencyCode, lng)
                                Case AlveZa.CConfig.enFascnFields.ffCredentialCode
                                    SetUdfValue(cmbCredentialCode, lng)
                                Case AlveZa.CConfig.enFascnFields.ffCredentialNumber
                                    SetUdfValue(cmbCredentialNumber, lng)
                                Case AlveZa.CConfig.enFascnFields.ffCredentialSeries
                                    SetUdfValue(cmbCredentialSeries, lng)
                                Case AlveZa.CConfig.enFascnFields.ffOrgCategory
                                    SetUdfValue(cmbOrgCategory, lng)
                                Case AlveZa.CConfig.enFascnFields.ffOrgId
                                    SetUdfValue(cmbOrgId, lng)
                                Case AlveZa.CConfig.enFascnFields.ffPersonId
                                    SetUdfValue(cmbPersonId, lng)
                                Case AlveZa.CConfig.enFascnFields.ffPersonOrgAssoc
                                    SetUdfValue(cmbPersonOrgAssoc, lng)
                                Case AlveZa.CConfig.enFascnFields.ffSystemCode
                                    SetUdfValue(cmbSystemCode, lng)
                            End Select
                        End If
                    End If
                Next
            End If

            ' FASCN controls are registered for help text even when fascnUdfs is absent, as long
            ' as the section itself exists.
            SetAllUDFControlsStatusInfo()
        End If

        If Not ndUuidRoot Is Nothing Then

            Dim strControlInfo As String = ""
            Dim ndParent As XmlNode = MyXmlFunctions.GetChildNode(ndUuidRoot, "uuidUdfs")
            If Not ndParent Is Nothing Then
                ' Every element is loaded into the same control, so with several valid elements
                ' the last one wins.
                For Each nodeUuid As XmlNode In ndParent.ChildNodes
                    If nodeUuid.NodeType = XmlNodeType.Element Then
                        Dim lng As Long
                        If AlveZa.CConfig.LoadUuidUdfNode(nodeUuid, lng) Then
                            SetUdfValue(cmbUuid, lng)
                        End If
                    End If
                Next
            End If
            strControlInfo = "UDF in Velocity for each user's unique UUID field value"
            ' cmbUuid is registered whether or not uuidUdfs was found.
            SetUdfStatusInfo(cmbUuid, strControlInfo)

            Dim ctl As Control = Nothing
            ' A single-iteration loop mirroring the one in SaveConfigData, so more UUID-section
            ' controls can be added as extra cases.
            For ix As Integer = 1 To 1
                Dim strDefault As String = ""
                strControlInfo = ""
                If ix = 1 Then
                    ctl = chkUuidAgencyCode
                    strControlInfo = "Check agency code only to determine UUID cards"
                    strDefault = "false"
                End If
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strControlInfo)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ' Unlike the other sections, the Tag is evaluated as an XPath expression relative
                ' to the UUID root; a plain element name matches a direct child.
                Dim ndThis As XmlNode = ndUuidRoot.SelectSingleNode(ctl.Tag)
                Dim strValue As String = ""
                If Not ndThis Is Nothing Then
                    strValue = ndThis.InnerText
                End If
                If strValue = "" And strDefault <> "" Then
                    strValue = strDefault
                End If

                If ctl.GetType Is GetType(CheckBox) Then
                    Dim fChecked As Boolean
                    If MyFunctions.GetBool(strValue, fChecked) Then
                        CType(ctl, CheckBox).Checked = fChecked
                    End If
                Else
                    ctl.Text = strValue
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' The bar is cleared first, so a control without an entry leaves it blank. The sender is
    ''' matched by reference with a linear scan, and the first match wins.
    ''' </summary>
    Private Sub ShowControlInfo(sender As Object, e As EventArgs)
        HideStatus()
        For ix As Integer = 1 To m_colControls.Count
            If sender Is m_colControls(ix) Then
                ShowStatus(CStr(m_colControlInfo(ix)))
                Exit Sub
            End If
        Next
    End Sub

    Private Sub HideControlInfo(sender As Object, e As EventArgs)
        HideStatus()
    End Sub

    ''' <summary>
    ''' Returns False with a message in strError. The in-memory document is edited as the function
    ''' goes, so a later failure leaves earlier changes in m_docConfig unsaved on disk but present
    ''' for the next attempt.
    ''' </summary>
    Private Function SaveConfigData(ByRef strError As String) As Boolean
        strError = ""
        ' Select Case True takes the first case that is True, so only the first missing section is
        ' reported.
        Select Case True
            Case (m_docConfig Is Nothing)
                strError = "config data not found"
                Return False
            Case (m_ndAppRoot Is Nothing)
                strError = "app root data not found"
                Return False
            Case (m_ndFascnConfigRoot Is Nothing)
                strError = "fascn root data not found"
                Return False
            Case (m_ndVelocityConfigRoot Is Nothing)
                strError = "velocity root data not found"
                Return False
            Case (m_ndUuidConfigRoot Is Nothing)
                strError = "uuid root data not found"
                Return False
        End Select

        Dim ctl As Control = Nothing
        For ix As Integer = 1 To 9
            Dim fIsNumericText As Boolean = False
            Dim strDescr As String = ""
            Select Case ix
                Case 1
                    ctl = txtCredentialTemplateId
                    fIsNumericText = True
                    strDescr = "PIV Credential Template ID"
                Case 2
                    ctl = txtPivICredentialTemplateId
                    fIsNumericText = True
                    strDescr = "PIV-I Credential Template ID"
                Case 3
                    ctl = txtNewUserPersonGroup
                    strDescr = "New User Person Group"
                Case 4
                    ctl = chkCheckCert
                    strDescr = "Check PIV AuthCert"
                Case 5
                    ctl = chkCheckCardCert
                    strDescr = "Check Card AuthCert"
                Case 6
                    ctl = chkUpdateExistingCerts
                    strDescr = "Update Existing User Certs"
                Case 7
                    ctl = chkLogAll
                    strDescr = "Log All Transactions"
                Case 8
                    ctl = txtMaxLogSize
                    strDescr = "Max Log File Size"
                    fIsNumericText = True
                Case 9
                    ctl = cmbLogBackup
                    strDescr = "Max Backup Log Files to Keep"
                    fIsNumericText = True
            End Select

            ' A missing element is created with the Tag as its name and appended at the end of the
            ' app section.
            Dim ndThis As XmlNode = MyXmlFunctions.GetChildNode(m_ndAppRoot, ctl.Tag)
            If ndThis Is Nothing Then
                ndThis = m_docConfig.CreateElement(ctl.Tag)
                m_ndAppRoot.AppendChild(ndThis)
            End If

            Dim strText As String = ""
            ' Checkboxes are stored as "True"/"False" and NumericUpDown values as their decimal
            ' text (a Value of 2 gives "2"); other controls store Text.
            If ctl.GetType Is GetType(CheckBox) Then
                strText = CType(ctl, CheckBox).Checked.ToString
            ElseIf ctl.GetType Is GetType(NumericUpDown) Then
                strText = CStr(CType(ctl, NumericUpDown).Value)
            Else
                strText = ctl.Text
            End If

            ' An empty numeric field is accepted and stored empty; on the next load an empty
            ' MaxLogSize shows the default "100". Text such as "12a" stops the save with "Max Log
            ' File Size must be a valid integer value" and focuses the box.
            If fIsNumericText And strText <> "" Then
                Dim lng As Long
                If Not MyFunctions.GetLong(strText, lng) Then
                    strError = strDescr & " must be a valid integer value"
                    SetFocus(ctl)
                    Return False
                End If
            End If

            ndThis.InnerText = strText
        Next

        For ix As Integer = 1 To 4
            Select Case ix
                Case 1
                    ctl = txtSqlServer
                Case 2
                    ctl = txtDb
                Case 3
                    ctl = txtAppRole
                Case 4
                    ctl = txtAppRolePassword
            End Select

            Dim ndThis As XmlNode = MyXmlFunctions.GetChildNode(m_ndVelocityConfigRoot, ctl.Tag)
            If ndThis Is Nothing Then
                ndThis = m_docConfig.CreateElement(ctl.Tag)
                m_ndVelocityConfigRoot.AppendChild(ndThis)
            End If

            Dim strText As String = ""
            If ctl Is txtAppRolePassword Then
                ' A mismatch aborts before this element is written, but the three connection
                ' values before it have already been updated in the document.
                If ctl.Text <> txtAppRolePassword2.Text Then
                    strError = "App Role Passwords don't match"
                    SetFocus(ctl)
                    Return False
                Else
                    strText = ctl.Text
                    If strText <> "" Then
                        ' strError doubles as EncryptString's error output; empty text skips
                        ' encryption and stores an empty element.
                        Dim strEncrypt As String = EncryptString(strText, strError)

                        If strError <> "" Then
                            strError = "Unable to encrypt App Role Password: " & strError
                            SetFocus(ctl)
                            Return False
                        Else
                            strText = strEncrypt
                        End If
                    End If
                End If
            Else
                strText = ctl.Text
            End If

            ndThis.InnerText = strText
        Next

        Dim ndParent As XmlNode

        'save fascn UDFs
        ndParent = MyXmlFunctions.GetChildNode(m_ndFascnConfigRoot, "fascnUdfs")
        ' Every existing fascnUdfs element is removed, so duplicates collapse and the list is
        ' rebuilt from scratch on each save.
        Do While Not ndParent Is Nothing
            ndParent.ParentNode.RemoveChild(ndParent)
            ndParent = MyXmlFunctions.GetChildNode(m_ndFascnConfigRoot, "fascnUdfs")
        Loop
        ndParent = m_docConfig.CreateElement("fascnUdfs")
        m_ndFascnConfigRoot.AppendChild(ndParent)
        ' For example, with cmbOrgId at 7, an element named by GetConfigXmlFieldName(ffOrgId) is
        ' written with udf="7"; a field whose name comes back empty is skipped.
        For i As Integer = 1 To 9
            Dim cmb As NumericUpDown = Nothing
            Dim strFascn As String = ""
            Select Case i
                Case 1
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffAgencyCode)
                    cmb = cmbAgencyCode
                Case 2
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffCredentialCode)
                    cmb = cmbCredentialCode
                Case 3
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffCredentialNumber)
                    cmb = cmbCredentialNumber
                Case 4
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffCredentialSeries)
                    cmb = cmbCredentialSeries
                Case 5
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffOrgCategory)
                    cmb = cmbOrgCategory
                Case 6
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffOrgId)
                    cmb = cmbOrgId
                Case 7
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffPersonId)
                    cmb = cmbPersonId
                Case 8
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffPersonOrgAssoc)
                    cmb = cmbPersonOrgAssoc
                Case 9
                    strFascn = AlveZa.CConfig.CFascnUDF.GetConfigXmlFieldName(AlveZa.CConfig.enFascnFields.ffSystemCode)
                    cmb = cmbSystemCode
            End Select
            If strFascn <> "" Then
                Dim ndThis As XmlNode = m_docConfig.CreateElement(strFascn)
                ndParent.AppendChild(ndThis)
                MyXmlFunctions.SaveAttr(ndThis, "udf", CStr(cmb.Value))
            End If
        Next

        'save Uuid UDF
        ndParent = MyXmlFunctions.GetChildNode(m_ndUuidConfigRoot, "uuidUdfs")
        ' Same rebuild as for fascnUdfs: all old uuidUdfs elements go, and one new element with a
        ' single uuid child is written.
        Do While Not ndParent Is Nothing
            ndParent.ParentNode.RemoveChild(ndParent)
            ndParent = MyXmlFunctions.GetChildNode(m_ndUuidConfigRoot, "uuidUdfs")
        Loop
        ndParent = m_docConfig.CreateElement("uuidUdfs")
        m_ndUuidConfigRoot.AppendChild(ndParent)
        Dim strUuid As String = "uuid"
        Dim ndUuid As XmlNode = m_docConfig.CreateElement(strUuid)
        ndParent.AppendChild(ndUuid)
        MyXmlFunctions.SaveAttr(ndUuid, "udf", CStr(cmbUuid.Value))

        For ix As Integer = 1 To 1
            Select Case ix
                Case 1
                    ctl = chkUuidAgencyCode
            End Select

            Dim ndThis As XmlNode = m_ndUuidConfigRoot.SelectSingleNode(ctl.Tag)
            If ndThis Is Nothing Then
                ndThis = m_docConfig.CreateElement(ctl.Tag)
                m_ndUuidConfigRoot.AppendChild(ndThis)
            End If

            Dim strText As String = ""
            If ctl.GetType Is GetType(CheckBox) Then
                strText = CType(ctl, CheckBox).Checked.ToString
            Else
                strText = ctl.Text
            End If

            ndThis.InnerText = strText
        Next

        ' Resume Next turns a failing Save into Err, reported with its number and description;
        ' GoTo 0 restores normal exception handling on success.
        On Error Resume Next
        m_docConfig.Save(MyFunctions.AppPath() & "config.xml")
        If Err.Number <> 0 Then
            strError = "Error saving config file; #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Return True
    End Function

    ''' <summary>
    ''' A value outside the control's range throws on assignment, and the control falls back to 0.
    ''' </summary>
    Private Sub SetUdfValue(num As NumericUpDown, lngUDF As Long)
        Try
            num.Value = lngUDF
        Catch ex As Exception
            num.Value = 0
        End Try
    End Sub

    ''' <summary>
    ''' All nine FASCN UDF controls share one help text.
    ''' </summary>
    Private Sub SetAllUDFControlsStatusInfo()
        Dim strControlInfo = "UDF in Velocity for each user's unique FASCN field value"
        SetUdfStatusInfo(cmbAgencyCode, strControlInfo)
        SetUdfStatusInfo(cmbCredentialCode, strControlInfo)
        SetUdfStatusInfo(cmbCredentialNumber, strControlInfo)
        SetUdfStatusInfo(cmbCredentialSeries, strControlInfo)
        SetUdfStatusInfo(cmbOrgCategory, strControlInfo)
        SetUdfStatusInfo(cmbOrgId, strControlInfo)
        SetUdfStatusInfo(cmbPersonId, strControlInfo)
        SetUdfStatusInfo(cmbPersonOrgAssoc, strControlInfo)
        SetUdfStatusInfo(cmbSystemCode, strControlInfo)
    End Sub

    Private Sub SetUdfStatusInfo(num As NumericUpDown, strInfo As String)
        m_colControls.Add(num)
        m_colControlInfo.Add(strInfo)
        AddHandler num.Enter, AddressOf ShowControlInfo
        AddHandler num.Leave, AddressOf HideControlInfo
    End Sub

    ''' <summary>
    ''' Focus errors are ignored. For a non-empty TextBox, all of its text is selected so the user
    ''' can retype it directly; the exact type is compared, so subclasses are not selected.
    ''' </summary>
    Private Sub SetFocus(c As Control)
        On Error Resume Next
        c.Focus()
        If c.GetType Is GetType(TextBox) Then
            Dim txt As TextBox = CType(c, TextBox)
            If txt.Text <> "" Then
                txt.SelectionStart = 0
                txt.SelectionLength = Len(txt.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared, so it can be used without a form instance; it shows a modal message box with a
    ''' critical icon.
    ''' </summary>
    Public Shared Sub ShowError(strError As String, strTitle As String)
        MsgBox(strError, MsgBoxStyle.Critical, strTitle)
    End Sub

    ''' <summary>
    ''' Refresh repaints the status bar immediately instead of waiting for the next paint cycle.
    ''' </summary>
    Private Sub ShowStatus(str As String)
        sbarLabel.Text = str
        sbar.Refresh()
    End Sub

    Private Sub HideStatus()
        sbarLabel.Text = ""
        sbar.Refresh()
    End Sub

    ''' <summary>
    ''' Encrypts, or with fDecrypt decrypts, through a COM object created by ProgID for each call.
    ''' On any failure it returns the input unchanged and sets strError, so callers must test
    ''' strError rather than the return value.
    ''' </summary>
    Public Shared Function EncryptString(strValue As String, ByRef strError As String, Optional fDecrypt As Boolean = False) As String
        strError = ""
        Dim strReturn As String = ""
        Dim o As Object
        Dim strUnencrypted As Object = strValue
        On Error Resume Next
        o = CreateObject("CommonVMO.Velocity")
        If Err.Number <> 0 Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & Err.Number & ", " & Err.Description
            Return strValue
        End If

        If fDecrypt Then
            strReturn = o.DecryptApplicationRole(strUnencrypted)
        Else
            strReturn = o.EncryptApplicationRole(strUnencrypted)
        End If

        ' Err here reflects the late-bound method call; the direction chosen picks which message
        ' is reported.
        If Err.Number <> 0 Then
            If fDecrypt = True Then
                strError = "Error returned from DecryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            End If
            o = Nothing
            Return strValue
        End If
        On Error Resume Next
        Return strReturn
    End Function
End Class
