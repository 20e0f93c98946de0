Imports System.Reflection
Imports System.Xml

Imports CertConfig
Imports CertConfig.MyFunctions
Imports CertConfig.MyXmlFunctions
Imports CertConfig.MySqlFunctions

''' <summary>
''' Main settings form with four tabs: select components, open one component's settings dialog,
''' install the database, and fetch a temporary validator license. m_docConfig holds the whole
''' document that OK writes back to config.xml.
''' </summary>
Public Class frmConfig
    '// stores the filled in xml document
    Dim m_docConfig As System.Xml.XmlDocument = Nothing

    Private Sub frmConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '// show the current solution config data
        ShowConfigData()

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        '// attempt to save the config data
        Dim strError As String = ""
        ' On failure the form stays open, and the error text names the error number and
        ' description.
        If (Not SaveConfigData(strError)) Then
            ShowError(strError, "Save Error")
            Return
        End If

        '// we are done
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        '// close this dialog now
        Me.Close()

    End Sub

    Private Sub btnConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfig.Click
        '// initialize
        Dim dr As System.Windows.Forms.DialogResult = Windows.Forms.DialogResult.None

        '// is NORNETRO Listener checked?
        Select Case True
            Case rdoNornetroListener.Checked
                '// show it
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New frmConfigNornetroListener
                dr = frm.ShowDialog(Me)
                frm.Dispose()
                Me.Cursor = Cursors.Default

            Case rdoBraveVan.Checked
                '// show it
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New frmConfigBraveVan
                dr = frm.ShowDialog(Me)
                frm.Dispose()
                Me.Cursor = Cursors.Default

            Case rdoTouchSecureListener.Checked
                '// show it
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New frmConfigTouchSecureListener
                dr = frm.ShowDialog(Me)
                frm.Dispose()
                Me.Cursor = Cursors.Default

            Case rdoUnattendedEnrollment.Checked
                '// show it
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New frmConfigUnattendedEnrollment
                dr = frm.ShowDialog(Me)
                frm.Dispose()
                Me.Cursor = Cursors.Default

            Case rdoCertScheduler.Checked
                '// show it
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New frmConfigCertScheduler
                dr = frm.ShowDialog(Me)
                frm.Dispose()
                Me.Cursor = Cursors.Default

            Case rdoEnrollmentListener.Checked
                '// show it
                Me.Cursor = Cursors.WaitCursor
                Dim frm As New frmConfigEnrollmentListener
                dr = frm.ShowDialog(Me)
                frm.Dispose()
                Me.Cursor = Cursors.Default

        End Select

        '// did we make changes?
        If (dr = Windows.Forms.DialogResult.OK) Then
            '// we need to reload the config data
            Dim strFile As String = AppPath() & "config.xml"
            ' SaveConfigData writes m_docConfig back whole, so it is reloaded here. Otherwise the
            ' copy loaded at startup would overwrite whatever the component dialog stored in the
            ' file.
            If (Not LoadXmlDoc(strFile, m_docConfig, True)) Then
                ShowError("Unable to reload updated solution config file", "Load Error")
                Return
            End If

        End If

    End Sub

    Private Sub btnDb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDb.Click
        Dim strSqlServer As String
        Dim strDatabase As String
        Dim strAppRole As String
        Dim strAppRolePassword As String
        Dim bDisableNornetroListener As Boolean
        Dim strNornetroListenerConnString As String

        Dim strInfo As String = ""

        strSqlServer = ""
        strDatabase = ""
        strAppRole = ""
        strAppRolePassword = ""
        bDisableNornetroListener = False
        strNornetroListenerConnString = ""

        '// try to get velocity connection
        Dim docConfig As System.Xml.XmlDocument = Nothing
        Dim nodeVelocityDb As System.Xml.XmlNode = Nothing
        Dim nodeNornetroListener As System.Xml.XmlNode = Nothing
        ' The document returned here replaces m_docConfig, so pressing OK afterwards saves onto
        ' this document. If the call returns no document, SaveConfigData starts a bare one.
        CConfig.GetConfigData(CConfig.enCertApplication._UNATTENDED_ENROLLMENT, docConfig, Nothing, nodeNornetroListener, Nothing, nodeVelocityDb, Nothing, "", Nothing, Nothing)

        '// store this
        m_docConfig = docConfig
        docConfig = Nothing

        '// velocity config must be loaded
        If (nodeVelocityDb Is Nothing) Then
            strInfo = "Unable to get velocity connection data; please make sure the velocity connection settings are configured " &
                "by setting them in the Unattended NORNETRO User Enrollment, or the Scheduled User Certificate configuration forms"
            ShowError(strInfo, "DB Config Error")
            Return
        End If

        '// we need NORNETROListener config data too
        If (nodeNornetroListener Is Nothing) Then
            strInfo = "Unable to get NORNETROListener config data.  This is required to initialize the NORNETROListener database that's used " &
                "to store all NORNETRO transaction data; please save these settings by using the NORNETRO Listener configuration form"
            ShowError(strInfo, "DB Config Error")
            Return
        End If


        ' Steps 1 to 4 read element text from the velocity node. Steps 5 and 6 read the "value"
        ' attribute from the NORNETRO listener node.
        For i As Integer = 1 To 6
            '// initialize
            Dim nodeTmp As System.Xml.XmlNode = nodeVelocityDb
            Dim bShowValue As Boolean = False
            Dim strTmp, strName As String
            strTmp = ""
            strName = ""
            Dim bEncrypted As Boolean = False

            Select Case i
                Case 1
                    strName = "sqlServer"
                Case 2
                    strName = "database"
                Case 3
                    strName = "appRole"
                Case 4
                    '// get from config
                    strName = "appRolePassword"
                    bEncrypted = True
                Case 5
                    strName = "disableNornetroDb"
                    nodeTmp = nodeNornetroListener
                    bShowValue = True
                Case 6
                    strName = "connString"
                    nodeTmp = nodeNornetroListener
                    bShowValue = True
            End Select

            '// get corresponding config value
            Dim nodeVal As System.Xml.XmlNode = nodeTmp.SelectSingleNode(strName)

            '// is it installed?
            strTmp = ""
            If (nodeVal IsNot Nothing) Then
                '// are we to use a value?
                If (bShowValue) Then
                    GetAttributeValue(nodeVal, "value", strTmp, False)
                Else
                    '// we are to just return the entire node
                    strTmp = nodeVal.InnerText
                End If
            End If

            '// found it?
            If (strTmp <> "") Then
                If (bEncrypted) Then
                    Dim strDecrypted As String = ""
                    ' A non-empty second argument signals failure. The password is then blanked
                    ' and the steps go on, so the dialog can still open without it.
                    Dim strPlainText As String = frmConfigEnrollmentListener.EncryptString(strTmp, strDecrypted, True)
                    If (strDecrypted <> "") Then
                        '// error
                        ShowError("Error decrypting AppRolePassword: " & strDecrypted, "DecryptError")
                        strTmp = ""
                    Else
                        strTmp = strPlainText
                    End If
                End If
            End If

            '// save
            Select Case i
                Case 1
                    strSqlServer = strTmp
                Case 2
                    strDatabase = strTmp
                Case 3
                    strAppRole = strTmp
                Case 4
                    strAppRolePassword = strTmp
                Case 5
                    ' GetBool's result is ignored, so a missing or unreadable flag leaves
                    ' bDisableNornetroListener False, and the connection string is then required.
                    GetBool(strTmp, bDisableNornetroListener)
                Case 6
                    strNornetroListenerConnString = strTmp
            End Select
        Next

        '// make sure we have data
        strInfo = ""
        ' Only the server, the database and (unless the NORNETRO database is disabled) the connection
        ' string are required. The app role and its password may be blank.
        If (strSqlServer = "") Then
            strInfo = "SQL Server Name was not loaded from Velocity Config data"
        ElseIf (strDatabase = "") Then
            strInfo = "Database Name was not loaded from Velocity Config data"
        ElseIf (strNornetroListenerConnString = "" And bDisableNornetroListener = False) Then
            strInfo = "NORNETROListener connection string not loaded from config data"
        End If

        If (strInfo <> "") Then
            ShowError("Unable to connect to database with the current configuration values: " & strInfo & "; " &
                      "please make sure the velocity connection settings are configured " &
                      "by setting them in the Unattended NORNETRO User Enrollment, or the Scheduled User Certificate configuration forms", "DB Config Error")
            Return
        End If

        '// now we are ready to show the dialog
        Dim frm As New frmDb
        frm.InitForDialog _
            (strSqlServer, strDatabase, strAppRole, strAppRolePassword, strNornetroListenerConnString, bDisableNornetroListener)

        frm.ShowDialog()
        ' The dialog is modal, so it can be disposed as soon as ShowDialog returns.
        frm.Dispose()

    End Sub

    Private Sub btnEvsatorLicense_Click(sender As Object, e As EventArgs) Handles btnEvsatorLicense.Click

        ' The file name is appended directly, so the folder string must end with a separator. The
        ' default "CertValidator\" does.
        Dim strCertValidatorAssemblyFile As String = GetCertValidatorPath() & "CertValidator.dll"

        Dim strLicense As String = ""
        Dim strError As String = ""

        '// try to get the temp Evsator license
        Me.Cursor = Cursors.WaitCursor
        If (Not GetTempEvsatorLicense(strCertValidatorAssemblyFile, strLicense, strError)) Then
            Me.Cursor = Cursors.Default
            ShowError("Error getting license: " & strError, "License Error")
            Return
        End If

        Me.Cursor = Cursors.Default

        '// show the license text
        txtEvsatorLicense.Text = strLicense
        ' The box is filled and enabled before the blank check, so an empty result is still shown.
        txtEvsatorLicense.ReadOnly = True
        txtEvsatorLicense.Enabled = True

        ' A blank license keeps the button enabled so it can be tried again. Only a non-blank
        ' license disables it.
        If (strLicense = "") Then
            ShowError("Blank license value returned from server", "License Error")
            Return
        End If

        '// show message
        ShowInfo("License successfully retrieved", "Evsator License")

        '// disable the getLicense button
        btnEvsatorLicense.Enabled = False

    End Sub

    Private Function GetCertValidatorPath() As String
        Dim strPath As Object = AppPath() & "CertValidator\"

        '// get data
        Dim nodeEvsatorValidator As XmlNode = Nothing
        ' Falls back to the CertValidator folder under the application path when the node, its
        ' certValidatorPath element, or its cleaned value is missing or empty.
        CConfig.GetConfigData(CConfig.enCertApplication._CERT_VALIDATOR, Nothing, nodeEvsatorValidator, Nothing, Nothing, Nothing, Nothing, "", Nothing, Nothing)
        If (nodeEvsatorValidator IsNot Nothing) Then
            Dim nodeCertValidatorPath As XmlNode = nodeEvsatorValidator.SelectSingleNode("certValidatorPath")
            If (nodeCertValidatorPath IsNot Nothing) Then
                Dim strCertValidatorPath As String = nodeCertValidatorPath.InnerText
                strCertValidatorPath = GetValidPathString(strCertValidatorPath)
                If (strCertValidatorPath <> "") Then
                    strPath = strCertValidatorPath
                End If
            End If
        End If
        Return strPath

    End Function

    ''' <summary>
    ''' Loads the validator assembly from the given file, creates CEvsatorValidator, and asks it
    ''' for a temporary license. On False, strError names the stage that failed and strLicense is
    ''' empty unless GetTempLicense filled it.
    ''' </summary>
    Public Shared Function GetTempEvsatorLicense _
        (ByVal strCertValidatorAssemblyFile As String, ByRef strLicense As String, ByRef strError As String) As Boolean

        '// initialize
        strError = ""
        strLicense = ""

        '// load the class

        '// load it
        Dim AssemblyBase As Assembly = Nothing
        If (Not CAsmFuncs.LoadAssemblyFile(strCertValidatorAssemblyFile, AssemblyBase, strError)) Then
            strError = "LoadAssemblyFile failed: " & strError
            Return False
        End If

        Dim strClass As String = "CEvsatorValidator"
        Dim objValidator As Object = Nothing

        '// get it
        Dim AllArgs() As Object = {"", Nothing, "", ""}
        ' The call to GetTempLicense below is late bound, so a missing or mismatched method shows
        ' up as an exception and is reported through strError.
        If (Not CAsmFuncs.GetAssemblyClass(AssemblyBase, strClass, AllArgs, objValidator, strError)) Then
            strError = "GetAssemblyClass failed: " & strError
            AssemblyBase = Nothing
            Return False
        End If

        '// success
        Try
            '// get the license
            Dim bResult As Boolean = objValidator.GetTempLicense(strLicense, strError)
            If (Not bResult) Then
                strError = "GetTempLicense failed with error: " & strError
                Return False
            End If

        Catch ex As Exception
            strError = "GetTempLicense exception: " & ex.Message
            objValidator = Nothing
            AssemblyBase = Nothing
            Return False

        End Try

        '// success
        objValidator = Nothing
        AssemblyBase = Nothing
        Return True

    End Function


    ''' <summary>
    ''' If config.xml is missing, fails to load, or its root is not named "config", a new document
    ''' holding only a bare config root is used. Saving with OK then replaces the file with that
    ''' root plus the six flags.
    ''' </summary>
    Private Sub ShowConfigData()
        Dim bBool As Boolean

        '// load the doc
        Dim docConfig As System.Xml.XmlDocument = Nothing
        Dim strFile As String = AppPath() & "config.xml"
        If (LoadXmlDoc(strFile, docConfig, True)) Then
            '// get the root node, and make sure this is our config
            Dim bOk As Boolean = False
            Dim nodeRoot As System.Xml.XmlNode = GetRootNode(docConfig)
            If (Not nodeRoot Is Nothing) Then
                If (nodeRoot.Name = "config") Then
                    '// NOTE: for now we assume that this root name is enough
                    bOk = True
                End If
            End If

            If (Not bOk) Then
                docConfig = Nothing
            End If
        End If

        '// error?
        If (docConfig Is Nothing) Then
            '// no file exists; create a new document
            docConfig = New XmlDocument
            docConfig.AppendChild(docConfig.CreateElement("config"))
        End If

        '// store this
        m_docConfig = docConfig
        docConfig = Nothing

        '// we want to see NornetroListener by default
        chkNornetroListener.Checked = True

        ' The NORNETRO listener box was checked just above, so it stays on when its element is absent.
        Dim nodeConfigRoot As System.Xml.XmlNode = GetRootNode(m_docConfig)
        If (nodeConfigRoot IsNot Nothing) Then
            '// loop thru
            For i As Long = 1 To 6
                '// initialize
                Dim obj As Control = Nothing
                Dim strDefault As String = ""

                '// depends on the control
                Select Case i
                    Case 1
                        obj = chkNornetroListener
                    Case 2
                        obj = chkBraveVan
                    Case 3
                        obj = chkTouchSecureListener
                    Case 4
                        obj = chkUnattendedEnrollment
                    Case 5
                        obj = chkCertScheduler
                    Case 6
                        obj = chkEnrollmentListener
                End Select

                '// get corresponding value
                Dim nodeVal As System.Xml.XmlNode = nodeConfigRoot.SelectSingleNode(obj.Tag)
                Dim strValue As String = ""
                If (Not nodeVal Is Nothing) Then strValue = nodeVal.InnerText

                '// set default?
                If (strValue = "") Then
                    If (strDefault <> "") Then
                        strValue = strDefault
                    End If
                End If

                '// set it
                If (obj.GetType() Is GetType(CheckBox)) Then
                    Dim chk As CheckBox = CType(obj, CheckBox)
                    ' If the value is missing or GetBool rejects it, the box keeps its current
                    ' state: the NORNETRO listener box stays checked and the others keep their designer
                    ' state.
                    If (GetBool(strValue, bBool)) Then
                        chk.Checked = bBool
                    End If

                Else
                    obj.Text = strValue
                End If
            Next
        End If

    End Sub

    Private Function SaveConfigData(ByRef strError As String) As Boolean
        '// initialize
        strError = ""

        ' When no document is held, a bare config root is created so the six flags can still be
        ' saved.
        Dim nodeRoot As System.Xml.XmlNode = GetRootNode(m_docConfig)
        If (nodeRoot Is Nothing) Then
            '// create
            m_docConfig = New XmlDocument
            nodeRoot = m_docConfig.CreateElement("config")
            m_docConfig.AppendChild(nodeRoot)
        End If

        '// loop thru
        For i As Long = 1 To 6
            '// initialize
            Dim obj As Control = Nothing
            Dim strDefault As String = ""

            '// depends on the control
            Select Case i
                Case 1
                    obj = chkNornetroListener
                Case 2
                    obj = chkBraveVan
                Case 3
                    obj = chkTouchSecureListener
                Case 4
                    obj = chkUnattendedEnrollment
                Case 5
                    obj = chkCertScheduler
                Case 6
                    obj = chkEnrollmentListener
            End Select

            '// get corresponding value
            Dim nodeVal As System.Xml.XmlNode = nodeRoot.SelectSingleNode(obj.Tag)
            ' Missing elements are created, so a new document still ends up with all six flags.
            If (nodeVal Is Nothing) Then
                nodeVal = Me.m_docConfig.CreateElement(obj.Tag)
                nodeRoot.AppendChild(nodeVal)
            End If

            '// get it
            Dim strValue As String = ""
            If (obj.GetType() Is GetType(CheckBox)) Then
                Dim chk As CheckBox = CType(obj, CheckBox)
                ' Writes "True" or "False", which ShowConfigData reads back through GetBool.
                strValue = chk.Checked.ToString
            Else
                strValue = obj.Text
            End If

            '// set it
            nodeVal.InnerText = strValue
        Next

        '// save the file
        On Error Resume Next
        m_docConfig.Save(AppPath() & "config.xml")
        If (Err.Number <> 0) Then
            strError = "Error saving config file; #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        '// success
        Return True

    End Function

    ''' <summary>
    ''' Focus errors are ignored. A TextBox with text gets all of it selected, so typing replaces
    ''' the value.
    ''' </summary>
    Private Sub SetFocus(ByVal c As Control)
        On Error Resume Next
        c.Focus()

        If (c.GetType() Is GetType(TextBox)) Then
            Dim t As TextBox = CType(c, TextBox)
            If (t.Text <> "") Then
                t.SelectionStart = 0
                t.SelectionLength = Len(t.Text)
            End If
        End If

    End Sub

End Class
