' Loads the TouchSecure listener's settings from the shared config XML into a dialog, lets the
' user edit them and writes them back to config.xml. On Load, ShowConfigData fetches the document
' and its app and Velocity root nodes through CertConfig.CConfig.GetConfigData, keeps them in form
' fields and fills each control from the child element named by that control's Tag. It also
' registers each control with its help text so focus changes show that text in the status bar. On
' OK, SaveConfigData edits those same nodes in place, creating any missing elements, validates the
' port and password fields and saves the whole document. The App Role password is decrypted for
' display and re-encrypted for storage through the late-bound EncryptString helper.
#Region " Option Statements "

Option Explicit On
Option Infer Off

#End Region

#Region " Imports "

Imports System.Xml

#End Region

Public Class frmConfigTouchSecureListener

#Region " Class Data "

    ''' <summary>
    ''' Set only by ShowConfigData; SaveConfigData refuses to save while this or either root node
    ''' below is still Nothing.
    ''' </summary>
    Private m_docConfig As Xml.XmlDocument = Nothing
    Private m_ndSolutionRoot As Xml.XmlNode = Nothing
    Private m_ndAppRoot As Xml.XmlNode = Nothing
    Private m_ndCertCheckRoot As Xml.XmlNode = Nothing
    Private m_ndVelocityConfigRoot As Xml.XmlNode = Nothing
    ''' <summary>
    ''' Parallel 1-based collections: item i of m_colControlInfo is the help text for the control at
    ''' item i of m_colControls, which ShowControlInfo relies on when matching the focused control.
    ''' </summary>
    Private m_colControls As New Collection()
    Private m_colControlInfo As New Collection()

#End Region

#Region " Form Event handlers "

    Private Sub frmConfigTouchSecureListener_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call ShowConfigData()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click

        Dim strError As String = ""
        ' On a failed save the error is shown and the dialog stays open, so DialogResult becomes
        ' OK only once the file has been written.
        If Not SaveConfigData(strError) Then
            ShowError(strError, "Save Error")
            Return
        End If

        Me.DialogResult = DialogResult.OK

        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

#End Region

#Region " Data display mtds "

    Private Sub ShowConfigData()

        Dim fValue As Boolean
        Dim strError As String = ""
        Dim docConfig As XmlDocument = Nothing
        Dim ndSolutionRoot As XmlNode = Nothing
        Dim ndAppRoot As XmlNode = Nothing
        Dim ndCertCheckRoot As XmlNode = Nothing
        Dim ndVelocityConfigRoot As XmlNode = Nothing

        'Load the config data
        Call CertConfig.CConfig.GetConfigData(CertConfig.CConfig.enCertApplication.TouchSecureListener, docConfig,
            ndSolutionRoot, ndAppRoot, ndCertCheckRoot, ndVelocityConfigRoot, Nothing,
            "", Nothing, Nothing)

        ' The form keeps the same document and node references, so SaveConfigData edits exactly
        ' the nodes shown here and then saves the whole document.
        m_docConfig = docConfig
        m_ndSolutionRoot = ndSolutionRoot
        m_ndAppRoot = ndAppRoot
        m_ndCertCheckRoot = ndCertCheckRoot
        m_ndVelocityConfigRoot = ndVelocityConfigRoot
        docConfig = Nothing

        ' With no app root, none of these three controls is registered or filled, and they show no
        ' status help.
        If Not ndAppRoot Is Nothing Then

            Dim i As Long
            Dim ctl As Control = Nothing
            For i = 1 To 3

                'Init vars
                Dim strDefaultData As String = ""
                Dim strInfo As String = ""

                Select Case i

                    Case 1 'IP
                        ctl = txtIP
                        strInfo = "IP Address to listen on for incoming reader transactions"

                    Case 2 'Port
                        ctl = txtPort
                        strInfo = "Port to listen on for incoming reader transactions"

                    Case 3 'returnValidCertStatus
                        ctl = chkValidCerts
                        strInfo = "Check this to always return valid cert status"

                End Select

                ' Adding to both collections in the same step keeps their indexes aligned.
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                AddHandler ctl.Enter,
                    AddressOf Me.ShowControlInfo
                AddHandler ctl.Leave,
                    AddressOf Me.HideControlInfo

                ' Each control's Tag holds the element name, used here as an XPath relative to the
                ' root; a missing element leaves the value empty.
                Dim nd As XmlNode = ndAppRoot.SelectSingleNode(
                    CStr(ctl.Tag))
                Dim strValue As String = ""
                If Not nd Is Nothing Then strValue = nd.InnerText

                ' No case in this loop sets a default, so here the stored text is used unchanged.
                If strValue = strEMPTY And strDefaultData <> strEMPTY Then strValue = strDefaultData
                ' If GetBool cannot read the stored text as a boolean, Continue For skips the
                ' assignment and the checkbox keeps its designer state.
                If ctl Is chkValidCerts Then
                    'Always add this setting, default to false
                    If Not GetBool(strValue, fValue) Then Continue For
                    chkValidCerts.Checked = fValue
                Else
                    ctl.Text = strValue
                End If
            Next i

        End If

        If Not ndVelocityConfigRoot Is Nothing Then

            Dim i As Long
            Dim ctl As Control = Nothing
            For i = 1 To 4

                'Init vars
                Dim strDefaultData As String = ""
                Dim strInfo As String = ""

                Select Case i

                    Case 1 'SqlServer
                        ctl = txtVelocitySqlServer
                        strInfo = "Name of Velocity SQL Server instance"

                    Case 2 'Database
                        ctl = txtVelocityDb
                        strDefaultData = "Velocity"
                        strInfo = "Name of Velocity database"

                    Case 3 'App Role
                        ctl = txtAppRole
                        strDefaultData = "Velocity Users"
                        strInfo = "Name of Velocity Application Role"

                    Case 4 'AppRolePassword --- ENCRYPTED data, must decrypt first -----
                        ctl = txtAppRolePassword
                        strInfo = "Password for Velocity Application Role"

                End Select

                m_colControls.Add(ctl)
                m_colControlInfo.Add(strInfo)

                AddHandler ctl.Enter,
                    AddressOf Me.ShowControlInfo
                AddHandler ctl.Leave,
                    AddressOf Me.HideControlInfo

                Dim nd As XmlNode = ndVelocityConfigRoot.SelectSingleNode(
                    CStr(ctl.Tag))
                Dim strValue As String = ""
                If Not nd Is Nothing Then strValue = nd.InnerText

                ' Example: an empty Database element shows "Velocity" and an empty App Role shows
                ' "Velocity Users"; the server and password have no default.
                If strValue = strEMPTY And strDefaultData <> strEMPTY Then strValue = strDefaultData

                ' The stored password is encrypted; if decryption fails, the error is reported and
                ' both boxes are left blank rather than showing the encrypted text.
                If ctl Is txtAppRolePassword Then
                    'Password -> Decrypt
                    If strValue <> strEMPTY Then
                        Dim strError2 As String = ""
                        Dim strTemp As String = EncryptString(strValue, strError2, True)
                        If strError2 <> strEMPTY Then
                            ShowError("Error decrypting AppRolePassword: " & strError2, "DecryptError")
                            strValue = strEMPTY
                        Else
                            strValue = strTemp
                        End If
                    End If

                    'Set both textboxes
                    ctl.Text = strValue
                    ' The confirmation box gets the same value, so SaveConfigData's match check
                    ' passes when the user leaves the password unchanged.
                    txtAppRolePassword2.Text = strValue
                Else
                    ctl.Text = strValue
                End If
            Next i

        End If

    End Sub

    ''' <summary>
    ''' Returns False with strError set on the first failure. Edits made to earlier nodes before
    ''' that failure stay in the in-memory document, but nothing reaches disk unless every check
    ''' passes.
    ''' </summary>
    Private Function SaveConfigData(ByRef strError As String) As Boolean

        strError = ""
        ' Select Case True takes the first true case, so only the first missing piece is reported.
        Select Case True
            Case m_docConfig Is Nothing
                strError = "config data not found"
                Return False
            Case m_ndAppRoot Is Nothing
                strError = "app root data not found"
                Return False
            Case m_ndVelocityConfigRoot Is Nothing
                strError = "velocity root data not found"
                Return False
        End Select

        Dim ctl As Control = Nothing
        Dim nT As Long
        Dim i As Long
        'App settings
        For i = 1 To 3

            'NOTE: the ordering hero MUST match that in config.xml!
            Dim fIsNumeric As Boolean = False
            Dim strFieldType As String = ""

            Select Case i

                Case 1 'IP
                    ctl = txtIP
                    strFieldType = "IP Address"

                Case 2 'Port
                    fIsNumeric = True
                    ctl = txtPort
                    strFieldType = "Port"

                Case 3 'returnValidCertStatus
                    'A checkbox - always write value to file
                    ctl = chkValidCerts
                    strFieldType = "Return Valid Certs"

            End Select

            'Does node exist?
            Dim nd As XmlNode = m_ndAppRoot.SelectSingleNode(CStr(ctl.Tag))
            ' A missing element is created using the Tag as its name, so each Tag must be a plain
            ' element name as well as a valid XPath.
            If nd Is Nothing Then
                nd = m_docConfig.CreateElement(CStr(ctl.Tag))
                m_ndAppRoot.AppendChild(nd)
            End If

            'Store the value
            Dim strData As String = ""
            If ctl Is chkValidCerts Then
                ' Boolean.ToString writes "True" or "False", and it is written even when
                ' unchecked, so the setting is always present in the saved file.
                strData = chkValidCerts.Checked.ToString
            Else
                strData = ctl.Text
            End If
            ' An empty port is allowed; non-empty text must pass GetLong, otherwise focus returns
            ' to the field with its text selected.
            If strData <> strEMPTY And fIsNumeric Then
                If Not GetLong(strData, nT) Then
                    strError = strFieldType & " must be an integer value"
                    SetFocus(ctl)
                    Return False
                End If
            End If
            nd.InnerText = strData
        Next i

        'The TouchSecure listener has no CCPROC db - don't save anything for that
        'since its not needed

        'SQL Server (Velocity) settings
        For i = 1 To 4

            'NOTE: the ordering here MUST match that in the config.xml!
            Select Case i

                Case 1
                    ctl = txtVelocitySqlServer

                Case 2
                    ctl = txtVelocityDb

                Case 3
                    ctl = txtAppRole

                Case 4
                    ctl = txtAppRolePassword

            End Select

            'Does node exist?
            Dim nd As XmlNode = m_ndVelocityConfigRoot.SelectSingleNode(CStr(ctl.Tag))
            If nd Is Nothing Then
                nd = m_docConfig.CreateElement(CStr(ctl.Tag))
                m_ndVelocityConfigRoot.AppendChild(nd)
            End If

            Dim strText As String = ""
            If ctl Is txtAppRolePassword Then
                'Encrypted - first check that both passwords match
                If txtAppRolePassword.Text <> txtAppRolePassword2.Text Then
                    strError = "App Role Passwords don't match"
                    SetFocus(ctl)
                    Return False
                End If
                strText = ctl.Text

                ' An empty password is stored as empty text without encryption, matching
                ' ShowConfigData, which skips decryption when the stored value is empty.
                If strText <> strEMPTY Then

                    'Now encrypt the password for storage
                    Dim strTemp As String = EncryptString(
                        strText, strError, False)
                    ' EncryptString reports failure through strError and returns its input, so the
                    ' error text, not the result, is what is checked.
                    If strError <> strEMPTY Then
                        strError = "Unable to encrypt App Role Password: " & strError
                        SetFocus(ctl)
                        Return False
                    End If
                    strText = strTemp

                End If
            Else
                strText = ctl.Text
            End If

            'Store the value
            nd.InnerText = strText
        Next i

        'Save the completed xml doc to disk
        On Error Resume Next
        ' On Error Resume Next turns a failed Save into an Err value, which is then reported
        ' through strError.
        Call m_docConfig.Save(AppPath() & "config.xml")
        If Err.Number <> ERROR_SUCCESS Then
            strError = ("Error saving config file; " &
                "#" & CStr(Err.Number) & ", " & Err.Description)
            Return False
        End If
        On Error GoTo 0

        Return True

    End Function

    ''' <summary>
    ''' Focuses the control and, only when its type is exactly TextBox, selects all its text so the
    ''' user can retype the rejected value; errors are ignored.
    ''' </summary>
    Private Sub SetFocus(ByVal c As Control)
        On Error Resume Next
        c.Focus()
        If c.GetType Is GetType(TextBox) Then
            Dim txt As TextBox = CType(c, TextBox)
            If txt.Text <> strEMPTY Then
                txt.SelectionStart = 0
                txt.SelectionLength = Len(txt.Text)
            End If
        End If
        'NOTE: in VB.Net, Focus/Select methods don't throw exception
        ' if unsuccessful - just ignore errors for now.
    End Sub

    ''' <summary>
    ''' Clears the status first, then shows the help text of the registered control that matches the
    ''' sender by reference; an unregistered sender leaves the status blank.
    ''' </summary>
    Private Sub ShowControlInfo(sender As Object, e As System.EventArgs)
        Call HideStatus()
        Dim i As Integer
        For i = 1 To m_colControls.Count
            If sender Is CType(m_colControls(i), Control) Then
                Call ShowStatus(CStr(m_colControlInfo(i)))
                Return
            End If
        Next
    End Sub

    Private Sub HideControlInfo(sender As Object, e As System.EventArgs)
        Call HideStatus()
    End Sub

    ''' <summary>
    ''' Refresh repaints the status bar at once so the text appears as soon as the focus moves.
    ''' </summary>
    Private Sub ShowStatus(ByVal str As String)
        sbarLabel.Text = str
        sbar.Refresh()
    End Sub

    Private Sub HideStatus()
        sbarLabel.Text = strEMPTY
        sbar.Refresh()
    End Sub

    ''' <summary>
    ''' Creates the CommonVMO.Velocity COM object by ProgID and calls its Encrypt or Decrypt
    ''' ApplicationRole method through late binding. On any error it sets strError and returns the
    ''' input unchanged, so callers must check strError rather than the returned text.
    ''' </summary>
    Public Shared Function EncryptString(ByVal strValue As String, ByRef strError As String, Optional ByVal fDecrypt As Boolean = False) As String

        strError = ""
        Dim strResult As String = ""
        Dim objVelocity As Object
        Dim objValue As Object = strValue

        On Error Resume Next
        objVelocity = CreateObject("CommonVMO.Velocity")
        If Err.Number <> ERROR_SUCCESS Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & CStr(Err.Number) & ", " & Err.Description
            Return strValue
        End If

        If fDecrypt Then
            ' The string is passed in as an Object variable because the COM method is called
            ' late-bound.
            strResult = CStr(objVelocity.DecryptApplicationRole(objValue))
        Else
            strResult = CStr(objVelocity.EncryptApplicationRole(objValue))
        End If

        ' One Err check covers both the conversion and the COM call, since Resume Next lets
        ' execution continue after either fails.
        If Err.Number <> ERROR_SUCCESS Then
            If fDecrypt Then
                strError = "Error returned from DecryptApplicationRole; Error #" & CStr(Err.Number) & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & CStr(Err.Number) & ", " & Err.Description
            End If
            objVelocity = Nothing
            Return strValue
        End If
        On Error Resume Next

        Return strResult

    End Function

#End Region

End Class
