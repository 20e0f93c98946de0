' A Windows Forms dialog that loads the application's XML configuration, shows four groups of
' settings in controls, and writes the edits back to disk. On Load, ShowConfigData calls
' GetConfigData once and keeps the document and its section nodes in fields. It fills each control
' from the child element named by that control's Tag and registers the control with a help string.
' On Ok, SaveConfigData validates the numeric and password fields, writes every control's value
' back into those same section nodes (creating any missing elements) and saves the document; the
' form closes only when it returns True. The stored application role password is decrypted for
' display and encrypted for storage through EncryptString, which uses a late-bound COM object.
Imports System.Xml
Imports CertConfig
Imports CertConfig.CConfig

Public Class frmConfigBraveVan

#Region "Private Constants"
    Const CONFIG_FILE As String = "BraveVanConfig.xml"
#End Region

#Region "Private Members"
    'Variables related to the configuration file
    Private m_docConfig As XmlDocument = Nothing             'XML document object containing the configuration data
    Private m_ndSolutionRoot As XmlNode = Nothing            'XML node object for the solution data
    Private m_ndAppRoot As XmlNode = Nothing                 'XML node object for the application data
    ''' <summary>
    ''' Section node for the certificate checking settings; SaveConfigData refuses to save while it
    ''' is Nothing.
    ''' </summary>
    Private m_ndCertCheckRoot As XmlNode = Nothing
    ''' <summary>
    ''' Section node for the database connection and application role settings; it must also be set
    ''' before SaveConfigData will save.
    ''' </summary>
    Private m_ndVelocityConfigRoot As XmlNode = Nothing

    Private m_colControls As New Collection                  'Collection of data/entry controls for data display
    ''' <summary>
    ''' ShowConfigData adds to both collections in the same step, so index i in each refers to the
    ''' same control; ShowControlInfo finds a control's help text by that shared 1-based index.
    ''' </summary>
    Private m_colControlInfo As New Collection               'Collection of control info. strings (parallel with control collection)
#End Region


#Region "Events"
    Private Sub frmConfigBraveVan_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Fills every section whose node exists. Controls in a section whose node is Nothing keep
        ' their designer values and get no help text.
        ShowConfigData()

    End Sub


    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click

        Dim strMsg As String = ""

        ' On failure the form stays open with the message shown, and SetFocus has already moved to
        ' the offending control. On success the caller sees DialogResult.OK.
        If Not SaveConfigData(strMsg) Then
            ShowError(strMsg, "Save Error")
        Else
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' Nothing is written to disk on this path, because only SaveConfigData saves the document.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub


    Private Sub btnAddUrl_Click(sender As Object, e As EventArgs) Handles btnAddUrl.Click

        Dim dlg As New frmAddUrl()
        Dim result As DialogResult = dlg.ShowDialog()
        Dim strUrl As String = ""

        If result = Windows.Forms.DialogResult.OK Then
            ' m_strUrl is read from the closed dialog before it is disposed. An empty result adds
            ' nothing to the list.
            strUrl = dlg.m_strUrl

            If strUrl <> "" Then
                lstOcspUrls.Items.Add(strUrl)
                CheckOcspButtonEnabled()
            End If
        End If

        ' Forms shown with ShowDialog are not disposed when closed, so the dialog is released
        ' here.
        dlg.Dispose()

    End Sub


    Private Sub btnDeleteUrl_Click(sender As Object, e As EventArgs) Handles btnDeleteUrl.Click

        ' -1 means no item is selected, so the click does nothing in that case.
        If lstOcspUrls.SelectedIndex > -1 Then
            lstOcspUrls.Items.RemoveAt(lstOcspUrls.SelectedIndex)
            CheckOcspButtonEnabled()
        End If

    End Sub


    Private Sub btnChangePath_Click(sender As Object, e As EventArgs) Handles btnChangePath.Click

        Dim strPath As String = ""

        ' The current box text is offered as the starting folder. A cancelled dialog leaves the
        ' text unchanged.
        If ShowPickFolderDialog(txtDebugFilePath.Text, strPath) Then
            txtDebugFilePath.Text = GetValidPathString(strPath)
        End If

    End Sub


    Private Sub btnClearPath_Click(sender As Object, e As EventArgs) Handles btnClearPath.Click

        ' The cleared value reaches SaveDebugFileConfig on Ok, which writes it into both path
        ' elements.
        txtDebugFilePath.Text = ""

    End Sub


    Private Function ShowPickFolderDialog(ByVal strCurrentPath As String, ByRef strPath As String) As Boolean

        'Purpose : This routine displays the Set Folder dialog allowing the user
        '               to specify the folder path.
        'Inputs : strCurrentPath - str - current folder path (Project Path)
        'Outputs : strPath - Str - Passed by reference; contains the folder path
        'Returns : True if OK, False if Cancel.

        Dim dlg As New FolderBrowserDialog

        ' Cleared first so that a cancel returns an empty out value along with False.
        strPath = ""
        strCurrentPath = GetValidPathString(strCurrentPath)

        With dlg
            .RootFolder = Environment.SpecialFolder.Desktop
            .Description = "Please select the debug file path"

            'Set the current path.
            On Error Resume Next
            ' Because this assignment runs under On Error Resume Next, a path the dialog rejects
            ' is skipped and the dialog opens at its default location instead of raising an error.
            .SelectedPath = strCurrentPath
            On Error GoTo 0

            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                strPath = .SelectedPath
                Return True

            Else
                Return False

            End If

        End With

    End Function


    Private Sub cmbCertApi_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCertApi.SelectedIndexChanged

        ' Index 0 is Corestreet, which makes no use of the Evsator settings, so that group is
        ' disabled. If the cert check section never loads, the combo keeps index -1 and the group
        ' stays enabled.
        If cmbCertApi.SelectedIndex = 0 Then
            grpEvsatorApi.Enabled = False
        Else
            grpEvsatorApi.Enabled = True
        End If

    End Sub


    Private Sub lstOcspUrls_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstOcspUrls.SelectedIndexChanged

        CheckOcspButtonEnabled()

    End Sub
#End Region


#Region "Methods"
    Private Sub CheckOcspButtonEnabled()

        ' Delete is usable only while a URL is selected. Add, delete and selection changes all
        ' call this method, so the button follows the current selection.
        If lstOcspUrls.SelectedIndex > -1 Then
            btnDeleteUrl.Enabled = True
        Else
            btnDeleteUrl.Enabled = False
        End If

    End Sub


    Private Sub ShowConfigData()

        Dim strError As String = ""
        Dim conf As XmlDocument = Nothing
        Dim ndSolutionRoot As XmlNode = Nothing
        Dim ndAppRoot As XmlNode = Nothing
        Dim ndCertCheckRoot As XmlNode = Nothing
        Dim ndVelocityConfigRoot As XmlNode = Nothing

        ' Only the first four out parameters are used here; the remaining arguments are passed as
        ' Nothing or as an empty string.
        GetConfigData(CConfig.enCertApplication.BraveVan, conf, ndSolutionRoot,
                      ndAppRoot, ndCertCheckRoot, ndVelocityConfigRoot, Nothing, "", Nothing, Nothing)

        'Global config data
        m_docConfig = conf
        m_ndSolutionRoot = ndSolutionRoot
        m_ndAppRoot = ndAppRoot
        m_ndCertCheckRoot = ndCertCheckRoot
        m_ndVelocityConfigRoot = ndVelocityConfigRoot

        ' Drops only the local reference. m_docConfig still holds the document that SaveConfigData
        ' later edits and saves.
        conf = Nothing

        'Show App Root Child data
        If Not m_ndAppRoot Is Nothing Then

            Dim i As Long
            Dim ctl As Control = Nothing
            Dim strConfigValue As String

            ' Each pass binds one control, records its help text, adds its Enter/Leave handlers,
            ' then loads its value from the child element named by ctl.Tag. Tag must therefore
            ' hold that element name.
            For i = 1 To 4
                Dim strDefault As String = ""
                Dim strInfo As String = ""

                Select Case i
                    Case 1
                        ctl = txtIP
                        strInfo = "IP Address to listen on for incoming DalriVex transactions"
                    Case 2
                        ctl = txtPort
                        strInfo = "Port to listen on for incoming DalriVex transactions"
                    Case 3
                        ctl = txtCertCheckPort
                        strInfo = "Port to listen for incoming DalriVex cert validation requests"
                    Case 4
                        ctl = chkListenAllIps
                        strInfo = "Listen on other detected IPs, (may be required for mobile units)"
                End Select

                'Save info about the control
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                'Add event handlers
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                Dim ndChild As XmlNode
                ndChild = m_ndAppRoot.SelectSingleNode(ctl.Tag)

                strConfigValue = ""
                If Not ndChild Is Nothing Then
                    strConfigValue = ndChild.InnerText
                End If
                ' strDefault is empty for all four controls in this section, so an absent or empty
                ' element shows as blank.
                If strConfigValue = "" And strDefault <> "" Then strConfigValue = strDefault
                If ctl Is chkListenAllIps Then
                    Dim fListenAllIps As Boolean = False

                    ' The stored text is turned into a Boolean by GetBool. SaveConfigData writes
                    ' it back as the text of Checked, that is "True" or "False".
                    GetBool(strConfigValue, fListenAllIps)
                    chkListenAllIps.Checked = fListenAllIps
                Else
                    ctl.Text = strConfigValue
                End If
            Next

            Dim strXmlFilePath As String = ""
            Dim strDebugFilePath As String = ""

            ' Two elements may hold a path. The first one that GetValidPathString turns into a
            ' non-empty string is shown, trying the XML data path before the debug path. For
            ' example, an empty xmlDataFilePath and a set debugFilePath show the debug path's
            ' result.
            GetDebugFileConfig(m_ndAppRoot, strXmlFilePath, strDebugFilePath)
            Dim strGoodPath As String = ""

            For i = 1 To 2
                Dim strPath As String = ""

                Select Case i
                    Case 1 : strPath = strXmlFilePath
                    Case 2 : strPath = strDebugFilePath
                End Select
                strGoodPath = GetValidPathString(strPath)
                If strGoodPath <> "" Then Exit For
            Next
            txtDebugFilePath.Text = strGoodPath

            'Save info about the control
            ctl = txtDebugFilePath
            ' Registered after the loop, so its help entry comes after the four controls above in
            ' both collections.
            m_colControls.Add(ctl)
            m_colControlInfo.Add("Optional file path to save transaction debug files")

            'Add event handlers
            AddHandler ctl.Enter, AddressOf ShowControlInfo
            AddHandler ctl.Leave, AddressOf HideControlInfo
        End If

        'Show Velocity SQL Config Root Child data
        If Not m_ndVelocityConfigRoot Is Nothing Then

            Dim ctl As Control = Nothing
            Dim strConfigValue As String

            ' Same pattern as the section above, but the database and role name boxes show a
            ' hard-coded default when their element is absent or empty. That default is saved back
            ' on Ok unless the user edits it.
            For i As Long = 1 To 4
                Dim strDefault As String = ""
                Dim strInfo As String = ""

                Select Case i
                    Case 1
                        ctl = txtVelocitySqlServer
                        strInfo = "Name of Velocity SQL Server instance"
                    Case 2
                        ctl = txtVelocityDb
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

                'Save info about the control
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                'Add event handlers
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                Dim ndChild As XmlNode
                ndChild = m_ndVelocityConfigRoot.SelectSingleNode(ctl.Tag)

                strConfigValue = ""
                If Not ndChild Is Nothing Then
                    strConfigValue = ndChild.InnerText
                End If
                If strConfigValue = "" And strDefault <> "" Then strConfigValue = strDefault

                ' The stored password is encrypted text. It is decrypted by calling EncryptString
                ' with fDecrypt True. The same plain value goes into both password boxes, so the
                ' match check in SaveConfigData passes when neither box is edited.
                If ctl Is txtAppRolePassword Then
                    If strConfigValue <> "" Then
                        Dim strError2 As String = ""
                        Dim str As String = ""

                        str = EncryptString(strConfigValue, strError2, True)
                        ' EncryptString reports failure only through strError and then returns its
                        ' input, so this check, not the return value, decides the outcome. On
                        ' failure both boxes are left blank rather than showing the encrypted
                        ' text.
                        If strError2 <> "" Then
                            ShowError("Error decrypting AppRolePassword: " & strError2, "DecryptError")
                            strConfigValue = ""
                        Else
                            strConfigValue = str
                        End If
                    End If
                    ctl.Text = strConfigValue
                    txtAppRolePassword2.Text = strConfigValue
                Else
                    ctl.Text = strConfigValue
                End If
            Next
        End If

        'Show cert check config data
        If Not m_ndCertCheckRoot Is Nothing Then
            Dim ctl As Control = Nothing

            ' Here each value is loaded before its control is registered. The two combos and the
            ' list box need their own setters instead of Text.
            For i As Long = 1 To 6
                Dim strDefault As String = ""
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
                        strDefault = "30"
                    Case 5
                        ctl = txtScvpUrl
                        strInfo = "Url for SCVP server used when checking certificates with SCVP"
                    Case 6
                        ctl = lstOcspUrls
                        strInfo = "Url(s) for OCSP servers used when checking certificates with OCSP"
                End Select

                Dim ndChild As XmlNode
                ndChild = m_ndCertCheckRoot.SelectSingleNode(ctl.Tag)
                Dim strConfigValue As String = ""
                If Not ndChild Is Nothing Then
                    strConfigValue = ndChild.InnerText
                End If
                ' Only the timeout has a default in this section, so an empty or missing timeout
                ' element shows 30.
                If strConfigValue = "" And strDefault <> "" Then strConfigValue = strDefault
                If ctl Is cmbCertApi Then
                    SetCertApiCombo(strConfigValue)
                ElseIf ctl Is cmbCertCheckType Then
                    SetCertCheckTypeCombo(strConfigValue)
                ElseIf ctl Is lstOcspUrls Then
                    SetOcspUrlListValues(strConfigValue)
                Else
                    ctl.Text = strConfigValue
                End If

                'Save info about the control
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                'Add event handlers
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo
            Next
        End If

    End Sub


    Private Sub GetDebugFileConfig(ByVal ndConfig As XmlNode, ByRef strXmlFilePath As String, ByRef strDebugFilePath As String)

        'Purpose : This function reads the info for the debug and xml file path in
        '               XML format.
        'Inputs : ndConfig - XMLNode - application config root node object
        'Outputs : strXmlFilePath - String - file path for XML data files
        '          strDebugFilePath - String - file path for debug data
        'Returns : None

        Const XML_FILEPATH As String = "xmlDataFilePath"
        Const DEBUG_FILEPATH As String = "debugFilePath"
        Dim ndPath As XmlNode = Nothing
        Dim i As Integer = 0
        Dim strNodeName As String

        ' Both outputs start empty, so a Nothing node or a missing element yields empty strings
        ' rather than whatever the caller passed in.
        strXmlFilePath = ""
        strDebugFilePath = ""

        If Not ndConfig Is Nothing Then
            For i = 1 To 2
                strNodeName = ""
                Select Case i
                    Case 1
                        strNodeName = XML_FILEPATH
                    Case 2
                        strNodeName = DEBUG_FILEPATH

                End Select
                ' SelectSingleNode returns only the first match when an element name appears more
                ' than once.
                ndPath = ndConfig.SelectSingleNode(strNodeName)
                If Not ndPath Is Nothing Then
                    Select Case i
                        Case 1
                            strXmlFilePath = ndPath.InnerText

                        Case 2
                            strDebugFilePath = ndPath.InnerText

                    End Select
                End If

            Next
        End If

    End Sub


    Private Sub SaveDebugFileConfig(ByVal ndConfig As XmlNode, ByVal strPath As String)

        'Purpose : This function saves the info for the debug and xml file path in
        '               XML format.
        'Inputs : ndConfig - XmlNode - application config root node object
        '              strPath - String - file path for debug and xml data
        'Outputs : ndConfig - XmlNode - application config root node with updated values
        'Returns : None

        Const XML_FILEPATH As String = "xmlDataFilePath"
        Const DEBUG_FILEPATH As String = "debugFilePath"

        Dim ndPath As XmlNode = Nothing
        Dim ndT As XmlNode = Nothing
        Dim i As Integer = 0
        Dim strNodeName As String

        If Not ndConfig Is Nothing Then
            ' The one normalised path is written to both elements, so after a save they agree and
            ' the fallback in ShowConfigData gets the same value from either element.
            strPath = GetValidPathString(strPath)
            For i = 1 To 2
                strNodeName = ""
                Select Case i
                    Case 1
                        strNodeName = XML_FILEPATH
                    Case 2
                        strNodeName = DEBUG_FILEPATH

                End Select

                'Clear all of the existing nodes
                ndPath = GetChildNode(ndConfig, strNodeName)
                ' Loops until no child of that name remains, so duplicates collapse to a single
                ' element. The replacement is appended at the end of the section.
                Do While Not ndPath Is Nothing
                    ndPath.ParentNode.RemoveChild(ndPath)
                    ndPath = GetChildNode(ndConfig, strNodeName)
                Loop

                'Create a new node
                ndT = ndConfig.OwnerDocument.CreateElement(strNodeName)
                ndConfig.AppendChild(ndT)
                ndT.InnerText = strPath
            Next
        End If

    End Sub


    Private Function GetCertApiComboValue(cmb As ComboBox) As String

        ' The index order must match the designer items "Corestreet", "Evsator". No selection
        ' (-1) saves an empty string.
        If cmb.SelectedIndex = 0 Then
            Return "Corestreet"
        ElseIf cmb.SelectedIndex = 1 Then
            Return "Evsator"
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Joins the non-empty items with "|"; for example, items "a", "" and "b" give "a|b".
    ''' SetOcspUrlListValues splits the same format, so a save followed by a load keeps the order.
    ''' </summary>
    Private Function GetOcspUrlsValue(lst As ListBox) As String

        Dim sb As New Text.StringBuilder

        If lst.Items.Count > 0 Then
            For i As Integer = 0 To lst.Items.Count - 1
                Dim strItem As String = lst.Items(i).ToString
                If strItem <> "" Then
                    ' The separator is added only after something has been appended, so the result
                    ' never starts with "|".
                    If sb.ToString <> "" Then sb.Append("|")
                    sb.Append(strItem)
                End If
            Next
        End If

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Index 0 maps to OCSP and index 1 to SCVP, the reverse of SetCertCheckTypeCombo. No selection
    ''' gives an empty string.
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


    Private Sub SetCertApiCombo(strConfigValue As String)

        ' Lower-casing makes the match case-insensitive, so "Evsator" as written by
        ' GetCertApiComboValue matches "evsator".
        strConfigValue = LCase(strConfigValue)

        ' Any value that does not match "evsator" leaves index 0 selected, so an empty or
        ' unrecognised stored value shows the first API. Setting SelectedIndex here fires
        ' cmbCertApi_SelectedIndexChanged, which enables or disables the Evsator group to match.
        If strConfigValue = "coresetreet" Then
            cmbCertApi.SelectedIndex = 0
        ElseIf strConfigValue = "evsator" Then
            cmbCertApi.SelectedIndex = 1
        Else
            cmbCertApi.SelectedIndex = 0
        End If

    End Sub


    Private Sub SetOcspUrlListValues(strConfigValue As String)

        ' Cleared first so that loading replaces any items already in the list.
        lstOcspUrls.Items.Clear()

        If strConfigValue <> "" Then
            ' Empty pieces from doubled or trailing separators are skipped; for example, "a||b|"
            ' adds two items.
            Dim astr() As String = Split(strConfigValue, "|")
            For i As Integer = 0 To UBound(astr)
                If astr(i) <> "" Then
                    lstOcspUrls.Items.Add(astr(i))
                End If
            Next
        End If

    End Sub


    Private Sub SetCertCheckTypeCombo(strConfigValue As String)

        ' Case-insensitive. Anything other than "scvp", including an empty string, selects index
        ' 0, so that value is saved as OCSP on the next Ok.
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
    ''' Writes in three passes (app, database, cert check) and stops at the first validation
    ''' failure, with strError set and focus moved. Elements written before the failure stay changed
    ''' in m_docConfig, but nothing reaches disk until the final Save.
    ''' </summary>
    Private Function SaveConfigData(ByRef strError As String) As Boolean

        Dim i As Long
        Dim ctl As Control = Nothing
        Dim strConfigValue As String
        Dim fIsNumber As Boolean

        strError = ""
        ' Select Case True runs the first case whose expression is True. The checks therefore
        ' happen in this order, and only the first missing node is reported.
        Select Case (True)
            Case m_docConfig Is Nothing : strError = "config data not found" : Return False
            Case m_ndAppRoot Is Nothing : strError = "app root data not found" : Return False
            Case m_ndVelocityConfigRoot Is Nothing : strError = "velocity root data not found" : Return False
            Case m_ndCertCheckRoot Is Nothing : strError = "cert check root data not found" : Return False
        End Select

        ctl = Nothing

        For i = 1 To 4
            Dim fNumericValue As Boolean = False


            Dim strText As String = ""
            Select Case i
                Case 1
                    ctl = txtIP
                    strText = "IP Address"
                Case 2
                    fNumericValue = True
                    ctl = txtPort
                    strText = "Port"
                Case 3
                    fNumericValue = True
                    ctl = txtCertCheckPort
                    strText = "CertCheck Port"
                Case 4
                    ctl = chkListenAllIps
                    strText = "Listen All IPs"
            End Select


            Dim ndChild As XmlNode
            ndChild = m_ndAppRoot.SelectSingleNode(ctl.Tag)
            If ndChild Is Nothing Then
                ' A missing element is created with the Tag as its name and appended to the
                ' section, so a save fills in any elements the file lacked.
                ndChild = m_docConfig.CreateElement(ctl.Tag)
                m_ndAppRoot.AppendChild(ndChild)
            End If

            strConfigValue = ""
            If ctl Is chkListenAllIps Then
                ' Assigning a Boolean to a String gives "True" or "False".
                strConfigValue = chkListenAllIps.Checked
                ndChild.InnerText = strConfigValue
            Else
                strConfigValue = ctl.Text
                Dim lValue As Long
                ' An empty numeric field is allowed and is stored as an empty element. Only
                ' non-empty text must pass GetLong, and a rejected value stops the save here.
                If strConfigValue <> "" And fNumericValue = True Then

                    fIsNumber = GetLong(strConfigValue, lValue)
                    If Not fIsNumber Then
                        strError = strText & " must be an integer value"
                        SetFocus(ctl)
                        Return False
                    End If
                End If
                ndChild.InnerText = strConfigValue
            End If
        Next

        'Save the Debug File Path value
        SaveDebugFileConfig(m_ndAppRoot, txtDebugFilePath.Text)

        For i = 1 To 4
            Select Case i
                Case 1 : ctl = txtVelocitySqlServer
                Case 2 : ctl = txtVelocityDb
                Case 3 : ctl = txtAppRole
                Case 4 : ctl = txtAppRolePassword
            End Select

            Dim ndChild As XmlNode
            ndChild = m_ndVelocityConfigRoot.SelectSingleNode(ctl.Tag)
            If ndChild Is Nothing Then
                ndChild = m_docConfig.CreateElement(ctl.Tag)
                m_ndVelocityConfigRoot.AppendChild(ndChild)
            End If

            strConfigValue = ""
            If ctl Is txtAppRolePassword Then
                ' Both boxes must match exactly before anything is encrypted. A mismatch stops the
                ' save with focus on the first box.
                If ctl.Text <> txtAppRolePassword2.Text Then
                    strError = "App Role Passwords don't match"
                    SetFocus(ctl)
                    Return False

                Else
                    strConfigValue = ctl.Text
                    ' An empty password is stored empty, without creating the COM object.
                    If strConfigValue <> "" Then
                        Dim strNewValue As String = EncryptString(strConfigValue, strError)

                        ' strError doubles as EncryptString's out parameter, so its text is
                        ' prefixed here before returning.
                        If strError <> "" Then
                            strError = "Unable to encrypt App Role Password: " & strError
                            SetFocus(ctl)
                            Return False

                        Else
                            strConfigValue = strNewValue
                        End If
                    End If
                End If

            Else
                strConfigValue = ctl.Text
            End If

            ndChild.InnerText = strConfigValue
        Next

        For i = 1 To 6

            Dim strText As String = ""
            Dim fNumericValue As Boolean = False

            Select Case i
                Case 1
                    ctl = cmbCertApi
                    strText = "Cert Check API"
                Case 2
                    ctl = txtEvsatorLicense
                    strText = "Evsator License"
                Case 3
                    ctl = cmbCertCheckType
                    strText = "Cert Check Type"
                Case 4
                    ctl = txtCertCheckTimeout
                    strText = "Cert Check Timeout"
                    fNumericValue = True
                Case 5
                    ctl = txtScvpUrl
                    strText = "SCVP Url"
                Case 6
                    ctl = lstOcspUrls
                    strText = "OCSP Urls"
            End Select

            Dim ndChild As XmlNode
            ndChild = m_ndCertCheckRoot.SelectSingleNode(ctl.Tag)
            If ndChild Is Nothing Then
                ndChild = m_docConfig.CreateElement(ctl.Tag)
                m_ndCertCheckRoot.AppendChild(ndChild)
            End If

            strConfigValue = ""
            If ctl Is cmbCertApi Then
                ' Combo and list values go through their mapping helpers, which return fixed
                ' strings or the joined URLs, so they get no numeric check.
                strConfigValue = GetCertApiComboValue(ctl)
            ElseIf ctl Is cmbCertCheckType Then
                strConfigValue = GetCertCheckTypeComboValue(ctl)
            ElseIf ctl Is lstOcspUrls Then
                strConfigValue = GetOcspUrlsValue(ctl)
            Else
                strConfigValue = ctl.Text
                Dim lValue As Long = 0
                ' Only the timeout is numeric in this pass. An empty timeout is saved empty, not
                ' as the 30 that ShowConfigData displays.
                If strConfigValue <> "" And fNumericValue = True Then
                    fIsNumber = GetLong(strConfigValue, lValue)
                    If Not fIsNumber Then
                        strError = strText & " must be an integer value"
                        SetFocus(ctl)
                        Return False
                    End If
                End If
            End If
            ndChild.InnerText = strConfigValue
        Next

        'Save configuration file
        On Error Resume Next
        ' On Error Resume Next turns an exception from Save into an Err number checked next. A
        ' write failure then returns False with the error text instead of throwing.
        m_docConfig.Save(AppPath() & "config.xml")
        If Err.Number <> 0 Then
            strError = "Error saving config file; #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Return True

    End Function


    Private Sub SetFocus(ByVal c As Control)

        'Purpose : This function sets the focus for the passed control.
        '               If the control is a Textbox, then the text selection is modified
        'Inputs : c - Control
        'Outputs : None
        'Returns : None

        On Error Resume Next

        ' Under On Error Resume Next, a control that cannot take focus does not interrupt the
        ' error path in SaveConfigData.
        c.Focus()
        ' Exact type comparison, so only a plain TextBox gets its text selected and the user can
        ' retype the rejected value at once. Other controls just receive focus.
        If c.GetType Is GetType(TextBox) Then
            Dim txt As TextBox = CType(c, TextBox)

            If txt.Text <> "" Then
                txt.SelectionStart = 0
                txt.SelectionLength = Len(txt.Text)
            End If
        End If

    End Sub


#Region "Help routine"
    Private Sub ShowControlInfo(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Purpose : This function shows the info for the selected control.
        '               This works for all controls in the data collection.
        'Inputs : sender - object
        '              e - EventArgs
        'Outputs : None
        'Returns : None

        HideStatus()

        ' Linear search by reference over the 1-based Collection; the same index in
        ' m_colControlInfo holds the help string. Because HideStatus runs first, a sender that is
        ' not registered leaves the status empty.
        For i As Integer = 1 To m_colControls.Count
            If sender Is m_colControls(i) Then
                ShowStatus(CStr(m_colControlInfo(i)))
                Exit For
            End If
        Next

    End Sub


    Private Sub HideControlInfo(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Purpose : This function hides the info for the selected control.
        '               This works for all controls in the data collection.
        'Inputs : sender - object
        '              e - EventArgs
        'Outputs : None
        'Returns : None

        HideStatus()

    End Sub


    Private Sub ShowStatus(ByVal str As String)

        'Purpose : This routine displays the talking status message (Form or Report).
        'Inputs : str - String - Message to display in status bar
        'Outputs : None
        'Returns : None

        sbarLabel.Text = str
        ' Refresh repaints the status strip at once rather than waiting for the next paint cycle.
        sbar.Refresh()

    End Sub


    Private Sub HideStatus()

        'Purpose : This routine erases the status message (Form or Report)
        'Inputs : none
        'Outputs : none
        'Returns : none

        sbarLabel.Text = ""
        sbar.Refresh()

    End Sub
#End Region


#Region "Static Methods"

    ''' <summary>
    ''' Shared, so it can be called without a form instance; fDecrypt True makes it decrypt instead
    ''' of encrypt. The COM object is created late-bound by its ProgID on every call.
    ''' </summary>
    Public Shared Function EncryptString(strValue As String, ByRef strError As String, Optional fDecrypt As Boolean = False) As String

        Dim strResult As String = ""
        Dim objEncrypted As Object = strValue
        Dim objV As Object

        strError = ""

        On Error Resume Next
        ' If the object cannot be created, the input comes back unchanged with strError set.
        ' Callers must test strError, because the return value alone looks like a result.
        objV = CreateObject("CommonVMO.Velocity")
        If Err.Number <> 0 Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & Err.Number & ", " & Err.Description
            Return strValue
        End If

        If fDecrypt = True Then
            strResult = objV.DecryptApplicationRole(objEncrypted)

        Else
            strResult = objV.EncryptApplicationRole(objEncrypted)

        End If

        ' Under On Error Resume Next a failing method call leaves Err set. The message names which
        ' direction failed, and the input is returned unchanged.
        If Err.Number <> 0 Then
            If fDecrypt = True Then
                strError = "Error returned from DecryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            End If
            objV = Nothing
            Return strValue
        End If
        On Error Resume Next

        Return strResult

    End Function


#End Region

#End Region

End Class
