' Edits the listener's XML configuration in a dialog. ShowConfigData runs on load: it gets the
' document and its app, velocity and cert-check root nodes from CConfig.GetConfigData and copies
' their values into the controls. SaveConfigData runs on OK: it writes the controls back into the
' same in-memory nodes and then saves the document to disk. Each control's Tag holds the name of
' the XML element it maps to. Reader entries live in m_arrReaders as CNornetroReader objects, are
' edited through frmAddNornetro dialogs, and are listed in lstNornetro in array order. While a
' registered control has focus, its help text appears in the status bar.
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Collections
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports CertConfig
Imports EnrollmentListener

Public Class frmConfigNornetroListener

    ''' <summary>
    ''' Holds one reader's settings: m_objData for the reader itself and m_objXmlData for its
    ''' optional XML forwarding target. Instances live in m_arrReaders, and btnEditNornetro_Click
    ''' compares them by reference.
    ''' </summary>
    Private Class CNornetroReader
        ''' <summary>
        ''' This is Nothing only when the XML constructor failed. LoadNornetroReaderConfig drops
        ''' such objects, but the code that hashes readers still checks for Nothing.
        ''' </summary>
        Public m_objData As frmAddNornetro.CData
        ''' <summary>
        ''' When this is Nothing, SaveConfigData writes the reader without an xmlServer child.
        ''' </summary>
        Public m_objXmlData As frmAddNornetro.CData

        ''' <summary>
        ''' Used for readers entered through frmAddNornetro. The XML target defaults to Nothing when
        ''' none is given.
        ''' </summary>
        Public Sub New(ByVal objData As frmAddNornetro.CData, Optional ByVal objXmlData As frmAddNornetro.CData = Nothing)
            m_objData = objData
            m_objXmlData = objXmlData
        End Sub

        ''' <summary>
        ''' Builds a reader from a nornetroReader node. On failure strError is set and m_objData stays
        ''' Nothing, so callers must check strError before using the object.
        ''' </summary>
        Public Sub New(ByVal ndNornetroReader As XmlNode, ByRef strError As String)
            strError = ""
            m_objData = Nothing
            m_objXmlData = Nothing

            If (ndNornetroReader Is Nothing) Then
                strError = "node data is NULL"
                Exit Sub
            End If

            Dim strIP As String = ""
            Dim intPort As Integer
            Dim intTimezone As Integer
            If Not LoadIPAndPort(ndNornetroReader, strIP, intPort, strError, intTimezone) Then
                strError = "LoadIPAndPort failed for nornetroReader data: " & strError
                Exit Sub
            End If
            m_objData = New frmAddNornetro.CData(strIP, intPort, intTimezone)

            ' The xmlServer child is optional. A malformed one is skipped without setting
            ' strError, which leaves m_objXmlData Nothing, so the next save writes this reader
            ' without it.
            Dim ndXmlServer As XmlNode = ndNornetroReader.SelectSingleNode("xmlServer")
            If Not (ndXmlServer Is Nothing) Then
                Dim strXmlIP As String = ""
                Dim intXmlPort As Integer
                ' The optional arguments are omitted here, so any timezoneOffset on xmlServer is
                ' read into a throwaway value and the failure message is dropped.
                If LoadIPAndPort(ndXmlServer, strXmlIP, intXmlPort) Then
                    m_objXmlData = New frmAddNornetro.CData(strXmlIP, intXmlPort)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Reads the required ip and port attributes and the optional timezoneOffset from nd. It
        ''' returns False with a message on the first missing required value. timezoneOffset falls
        ''' back to 0 when absent or when GetIntAttribute reports failure, which matches
        ''' SaveConfigData writing it only when non-zero.
        ''' </summary>
        Private Function LoadIPAndPort(ByVal nd As XmlNode, ByRef strIP As String, ByRef intPort As Integer, Optional ByRef strError As String = "", Optional ByRef intTimezoneOffset As Integer = 0) As Boolean
            strError = ""

            ' A missing ip attribute and an empty one both count as no ip.
            If Not GetAttributeValue(nd, "ip", strIP, False) Then
                strError = "'ip' not found"
                Return False
            ElseIf (strIP = "") Then
                strError = "'ip' not found"
                Return False
            End If

            If Not GetIntAttribute(nd, "port", intPort) Then
                strError = "'port' not found"
                Return False
            End If

            ' Set before the lookup, so a failed read reports 0 rather than whatever value the
            ' caller passed in.
            intTimezoneOffset = 0
            Dim intTimezone As Integer
            If GetIntAttribute(nd, "timezoneOffset", intTimezone) Then
                intTimezoneOffset = intTimezone
            End If

            Return True
        End Function
    End Class


    Private Const CONFIG_FILE As String = "NornetroListenerConfig.xml"

    ''' <summary>
    ''' Kept from ShowConfigData so that SaveConfigData edits and saves the same document. The root
    ''' nodes below are nodes inside it, and saving stops unless the document and the app, velocity
    ''' and cert-check roots are all set.
    ''' </summary>
    Private m_docConfig As XmlDocument = Nothing
    Private m_ndSolutionRoot As XmlNode = Nothing
    Private m_ndAppRoot As XmlNode = Nothing
    Private m_ndCertCheckRoot As XmlNode = Nothing
    Private m_ndVelocityConfigRoot As XmlNode = Nothing

    Private m_colControls As New Collection
    Private m_colControlInfo As New Collection

    ''' <summary>
    ''' Nothing means no readers; the code never leaves an empty array here. The order matches the
    ''' lstNornetro rows, so a list index is also an array index.
    ''' </summary>
    Private m_arrReaders() As CNornetroReader = Nothing


    ''' <summary>
    ''' Fills every control from the config document and registers the help texts once, when the
    ''' form loads.
    ''' </summary>
    Private Sub frmConfigNornetroListener_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ShowConfigData()
    End Sub

    ''' <summary>
    ''' The dialog closes with OK only after SaveConfigData has written the file. On any error it
    ''' stays open, with focus on the control that SetFocus highlighted.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.EventArgs) Handles btnOk.Click
        Dim strError As String = ""
        If Not SaveConfigData(strError) Then
            ShowError(strError, "Save Error")
            Exit Sub
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' m_strUrl is read before the form is disposed, because a form shown with ShowDialog is hidden
    ''' rather than disposed when it closes. An empty URL is ignored.
    ''' </summary>
    Private Sub btnAddUrl_Click(sender As System.Object, e As System.EventArgs) Handles btnAddUrl.Click
        Dim objAddUrl As New frmAddUrl
        Dim dlgRet As DialogResult = objAddUrl.ShowDialog
        If (dlgRet = Windows.Forms.DialogResult.OK) Then
            Dim strUrl As String = objAddUrl.m_strUrl
            If (strUrl <> "") Then
                lstOcspUrls.Items.Add(strUrl)
                CheckOcspButtonEnabled()
            End If
        End If
        objAddUrl.Dispose()
    End Sub

    ''' <summary>
    ''' After the row is removed, the delete button is re-evaluated from whatever selection remains.
    ''' </summary>
    Private Sub btnDeleteUrl_Click(sender As System.Object, e As System.EventArgs) Handles btnDeleteUrl.Click
        If (lstOcspUrls.SelectedIndex > -1) Then
            lstOcspUrls.Items.RemoveAt(lstOcspUrls.SelectedIndex)
            CheckOcspButtonEnabled()
        End If
    End Sub

    ''' <summary>
    ''' Adds a reader from frmAddNornetro unless its IP is already used. Example: with a reader at
    ''' 'HostA' configured, entering 'hosta' is rejected because both are lowercased before the
    ''' lookup. The port plays no part in this check.
    ''' </summary>
    Private Sub btnAddNornetro_Click(sender As System.Object, e As System.EventArgs) Handles btnAddNornetro.Click
        Dim objAddNornetro As New frmAddNornetro
        Dim dlgRet As DialogResult = objAddNornetro.ShowDialog
        If (dlgRet = Windows.Forms.DialogResult.OK) Then
            Dim objReaderData As frmAddNornetro.CData = objAddNornetro.m_objReaderData
            Dim objXmlData As frmAddNornetro.CData = objAddNornetro.m_objXmlData
            If Not (objReaderData Is Nothing) Then
                '  build a hashtable of readers currently configured for faster lookup below
                Dim htReaders As New Hashtable
                Dim strHash As String = ""
                If Not (m_arrReaders Is Nothing) Then
                    For Each objReader As CNornetroReader In m_arrReaders
                        If Not (objReader.m_objData Is Nothing) Then
                            strHash = LCase(objReader.m_objData.m_strIP)
                            If Not htReaders.ContainsKey(strHash) Then
                                htReaders.Add(strHash, objReader)
                            End If
                        End If
                    Next
                End If

                Dim fAdd As Boolean = True
                strHash = LCase(objReaderData.m_strIP)
                If htReaders.ContainsKey(strHash) Then
                    ShowError("You have already configured an NORNETRO for ip '" & objReaderData.m_strIP & "'", "Duplicate Error")
                    fAdd = False
                End If

                If fAdd Then
                    '  link new reader
                    Dim lItem As Integer = 0
                    ' ReDim Preserve grows the array by one slot, or creates a one-item array when
                    ' it is Nothing. The new reader goes at the end, so the list indices of the
                    ' existing readers do not change.
                    If Not (m_arrReaders Is Nothing) Then lItem = m_arrReaders.Length
                    ReDim Preserve m_arrReaders(lItem)
                    Dim objReader As New CNornetroReader(objReaderData, objXmlData)
                    m_arrReaders(lItem) = objReader

                    ' Rebuilds the list and selects the new row.
                    ShowNornetroReaderConfig(lItem)
                End If
            End If
        End If
        objAddNornetro.Dispose()
        objAddNornetro = Nothing
    End Sub

    ''' <summary>
    ''' Edits the selected reader in place. The duplicate check skips the reader being edited,
    ''' compared by reference, so saving it with its own IP is allowed but taking another reader's
    ''' IP is not. On a duplicate, nothing is changed.
    ''' </summary>
    Private Sub btnEditNornetro_Click(sender As System.Object, e As System.EventArgs) Handles btnEditNornetro.Click
        Dim nItem As Integer
        nItem = Me.lstNornetro.SelectedIndex
        ' lstNornetro is rebuilt from m_arrReaders in the same order, so the list index is the array
        ' index. The count check guards against the two being out of step.
        If (nItem > -1) And Not (m_arrReaders Is Nothing) AndAlso (lstNornetro.Items.Count = m_arrReaders.Length) Then
            Dim objReader As CNornetroReader = m_arrReaders(nItem)
            Dim objAddNornetro As New frmAddNornetro
            objAddNornetro.InitForEdit(objReader.m_objData, objReader.m_objXmlData)

            Dim dlgRet As DialogResult = objAddNornetro.ShowDialog
            If (dlgRet = Windows.Forms.DialogResult.OK) Then
                Dim objReaderData As frmAddNornetro.CData = objAddNornetro.m_objReaderData
                Dim objXmlData As frmAddNornetro.CData = objAddNornetro.m_objXmlData

                '  build a hashtable of readers currently configured for faster lookup below
                Dim htReaders As New Hashtable
                Dim strHash As String = ""
                For Each objTemp As CNornetroReader In m_arrReaders
                    If Not (objTemp Is objReader) Then
                        If Not (objTemp.m_objData Is Nothing) Then
                            strHash = LCase(objTemp.m_objData.m_strIP)
                            If Not htReaders.ContainsKey(strHash) Then
                                htReaders.Add(strHash, objTemp)
                            End If
                        End If
                    End If
                Next


                Dim fAdd As Boolean = True
                strHash = LCase(objReaderData.m_strIP)
                If htReaders.ContainsKey(strHash) Then
                    ShowError("You have already configured an NORNETRO for ip '" & objReaderData.m_strIP & "'", "Duplicate Error")
                    fAdd = False
                End If

                If fAdd Then
                    ' Both parts are taken from the dialog exactly as it returns them, including a
                    ' Nothing XML target.
                    objReader.m_objData = objReaderData
                    objReader.m_objXmlData = objXmlData
                    ' Keeps the edited row selected after the list is rebuilt.
                    ShowNornetroReaderConfig(nItem)
                End If

            End If
            objAddNornetro.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Deletes by copying every other reader into a Collection and rebuilding the array from it,
    ''' mapping 1-based Collection items to 0-based array slots.
    ''' </summary>
    Private Sub btnDeleteNornetro_Click(sender As System.Object, e As System.EventArgs) Handles btnDeleteNornetro.Click
        Dim nItem As Integer
        nItem = Me.lstNornetro.SelectedIndex
        ' And and AndAlso have equal precedence and run left to right, so AndAlso skips reading
        ' m_arrReaders.Length when the array is Nothing.
        If (nItem > -1) And Not (m_arrReaders Is Nothing) AndAlso (lstNornetro.Items.Count = m_arrReaders.Length) Then

            Dim colNornetro As New Collection
            For I As Integer = 0 To m_arrReaders.Length - 1
                If (I <> nItem) Then
                    colNornetro.Add(m_arrReaders(I))
                End If
            Next

            If (colNornetro.Count = 0) Then
                ' Set to Nothing rather than an empty array, keeping the rule that Nothing means
                ' no readers.
                m_arrReaders = Nothing
            Else
                ReDim m_arrReaders(colNornetro.Count - 1)
                For I As Integer = 1 To colNornetro.Count
                    m_arrReaders(I - 1) = CType(colNornetro.Item(I), CNornetroReader)
                Next
            End If

            ' No index is passed, so the rebuilt list has no selected row.
            ShowNornetroReaderConfig()
        End If
    End Sub

    ''' <summary>
    ''' The chosen folder goes through GetValidPathString before display, the same call used when
    ''' the path is loaded and saved.
    ''' </summary>
    Private Sub btnChangePath_Click(sender As System.Object, e As System.EventArgs) Handles btnChangePath.Click
        Dim strPath As String = ""
        If ShowPickFolderDialog(Me.txtDebugFilePath.Text, strPath) Then
            txtDebugFilePath.Text = GetValidPathString(strPath)
        End If
    End Sub

    Private Sub btnClearPath_Click(sender As System.Object, e As System.EventArgs) Handles btnClearPath.Click
        txtDebugFilePath.Text = ""
    End Sub

    ''' <summary>
    ''' Returns True with strPath set only when the user confirms. Cancel returns False and leaves
    ''' strPath empty.
    ''' </summary>
    Private Function ShowPickFolderDialog(strCurrentPath As String, ByRef strPath As String) As Boolean
        strPath = ""

        strCurrentPath = GetValidPathString(strCurrentPath)

        Dim objSave As New FolderBrowserDialog
        With objSave
            .RootFolder = Environment.SpecialFolder.Desktop
            .Description = "Please select the debug file path"
            ' Errors from assigning the stored path are ignored, so an unusable path does not stop
            ' the dialog from opening.
            On Error Resume Next
            .SelectedPath = strCurrentPath
            On Error GoTo 0

            If (.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                strPath = .SelectedPath
                Return True
            End If

        End With

        Return False
    End Function


    Private Sub cmbCertApi_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbCertApi.SelectedIndexChanged
        ' Index 0 is Corestreet, for which the Evsator settings do not apply.
        If (Me.cmbCertApi.SelectedIndex = 0) Then
            grpEvsatorApi.Enabled = False
        Else
            grpEvsatorApi.Enabled = True
        End If
    End Sub

    Private Sub lstOcspUrls_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstOcspUrls.SelectedIndexChanged
        CheckOcspButtonEnabled()
    End Sub

    ''' <summary>
    ''' Keeps the edit and delete buttons and txtClientListener in step with the selected reader.
    ''' This also runs when ShowNornetroReaderConfig sets SelectedIndex.
    ''' </summary>
    Private Sub lstNornetro_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstNornetro.SelectedIndexChanged
        CheckNornetroButtonEnabled()
        ShowSelectedNornetroInfo()
    End Sub

    Private Sub CheckOcspButtonEnabled()
        If (Me.lstOcspUrls.SelectedIndex > -1) Then
            btnDeleteUrl.Enabled = True
        Else
            btnDeleteUrl.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Edit and delete act on the selected row, so both are enabled only while a reader is
    ''' selected.
    ''' </summary>
    Private Sub CheckNornetroButtonEnabled()
        If (Me.lstNornetro.SelectedIndex > -1) Then
            btnDeleteNornetro.Enabled = True
            btnEditNornetro.Enabled = True
        Else
            btnDeleteNornetro.Enabled = False
            btnEditNornetro.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected reader's XML target without a timezone, for example 'IP=host2,
    ''' Port=5000'. The box is cleared when nothing is selected, when the reader has no target, or
    ''' when the list and array differ in length.
    ''' </summary>
    Private Sub ShowSelectedNornetroInfo()
        Dim strData As String = ""

        Dim nItem As Integer
        nItem = Me.lstNornetro.SelectedIndex
        If (nItem > -1) And Not (m_arrReaders Is Nothing) AndAlso (lstNornetro.Items.Count = m_arrReaders.Length) Then
            Dim objReader As CNornetroReader = m_arrReaders(nItem)
            strData = ShowReaderData(objReader.m_objXmlData)
        End If

        txtClientListener.Text = strData
    End Sub

    ''' <summary>
    ''' Each of the three sections runs only when its root node was found; a missing root leaves its
    ''' controls at designer values with no help text. App-root values come from a 'value'
    ''' attribute, while velocity and cert-check values come from element inner text. SaveConfigData
    ''' writes each kind back the same way.
    ''' </summary>
    Private Sub ShowConfigData()
        Dim strError As String = ""

        Dim docConfig As XmlDocument = Nothing
        Dim ndSolutionRoot As XmlNode = Nothing
        Dim ndAppRoot As XmlNode = Nothing
        Dim ndCertCheckRoot As XmlNode = Nothing
        Dim ndVelocityRoot As XmlNode = Nothing
        Dim objApp As CConfig.enCertApplication = CConfig.enCertApplication.NornetroListener
        Dim ndUnusedRoot1 As XmlNode = Nothing
        Dim strUnused As String = ""
        Dim ndUnusedRoot2 As XmlNode = Nothing
        Dim ndUnusedRoot3 As XmlNode = Nothing
        ' Returns the document and its roots through ByRef arguments. Any root may come back
        ' Nothing, and the checks below handle that.
        CConfig.GetConfigData(objApp, _
                            docConfig, ndSolutionRoot, ndAppRoot, ndCertCheckRoot, ndVelocityRoot, ndUnusedRoot1, strUnused, ndUnusedRoot2, ndUnusedRoot3)

        m_docConfig = docConfig
        m_ndSolutionRoot = ndSolutionRoot
        m_ndAppRoot = ndAppRoot
        m_ndCertCheckRoot = ndCertCheckRoot
        m_ndVelocityConfigRoot = ndVelocityRoot

        docConfig = Nothing

        If Not (ndAppRoot Is Nothing) Then
            Dim ctl As Control = Nothing
            Dim ndConfig As XmlNode

            ' Each pass picks one control, its default and its help text. The control's Tag names
            ' the XML element read further down.
            For I As Long = 1 To 6
                Dim strDefValue As String = ""
                Dim strDesc As String = ""
                Select Case I
                    Case 1
                        ctl = txtIP
                        strDesc = "IP Address to listen on for incoming NORNETRO transactions"
                    Case 2
                        strDefValue = "2001"
                        ctl = txtPort
                        strDesc = "Port to listen on for incoming NORNETRO transactions"
                    Case 3
                        strDefValue = "2002"
                        ctl = txtOcspPort
                        strDesc = "Port to listen on for incoming OCSP NORNETRO transaction data"
                    Case 4
                        ctl = txtNornetroSqlServer
                        strDesc = "Name of SQL Server instance that contains NORNETRO Listener database"
                    Case 5
                        ctl = txtNornetroDb
                        strDesc = "Name of NORNETRO Listener database that stores all transaction data"
                    Case 6
                        ctl = chkDisableNornetroDb
                        strDesc = "Do not store transaction data to NORNETRO Listener database"
                End Select

                ' Added together so the help text sits at the same position as its control in the
                ' parallel collection.
                m_colControls.Add(ctl)
                m_colControlInfo.Add(strDesc)

                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ' The NORNETRO server and database have no tags of their own. Both come from the
                ' connString node and are filled on the txtNornetroSqlServer pass. The txtNornetroDb pass
                ' only registers its status text.
                If Not (ctl Is txtNornetroSqlServer) And Not (ctl Is txtNornetroDb) Then
                    ndConfig = ndAppRoot.SelectSingleNode(ctl.Tag)

                    Dim strValue As String = ""
                    If Not (ndConfig Is Nothing) Then
                        GetAttributeValue(ndConfig, "value", strValue, False)
                    End If

                    ' The default applies when the element is missing or its value is empty.
                    ' Example: with no port element, txtPort shows '2001', and SaveConfigData
                    ' later writes that value back.
                    If (strValue = "") And (strDefValue <> "") Then strValue = strDefValue

                    ' The checkbox is set only when GetBool returns True; otherwise it keeps its
                    ' designer state.
                    If (ctl Is chkDisableNornetroDb) Then
                        Dim fValue As Boolean
                        If GetBool(strValue, fValue) Then
                            chkDisableNornetroDb.Checked = fValue
                        End If
                    Else
                        ctl.Text = strValue
                    End If
                ElseIf (ctl Is txtNornetroSqlServer) Then
                    Dim ndConnString As XmlNode = ndAppRoot.SelectSingleNode("connString")
                    Dim strSqlServer As String = ""
                    Dim strDb As String = ""
                    If Not (ndConnString Is Nothing) Then
                        ParseConnString(ndConnString, strSqlServer, strDb)
                    Else
                        ' "NORNETROListener" is the default only when connString is absent. If
                        ' connString exists but lacks a Database entry, the box stays empty.
                        strDb = "NORNETROListener"
                    End If
                    txtNornetroSqlServer.Text = strSqlServer
                    txtNornetroDb.Text = strDb
                End If
            Next

            ' Fills m_arrReaders before ShowNornetroReaderConfig lists it below.
            LoadNornetroReaderConfig(ndAppRoot)

            ctl = lstNornetro
            m_colControls.Add(ctl)
            m_colControlInfo.Add("Readers that the NORNETROListener will receive transaction data from")

            AddHandler ctl.Enter, AddressOf ShowControlInfo
            AddHandler ctl.Leave, AddressOf HideControlInfo

            ctl = txtClientListener
            m_colControls.Add(ctl)
            m_colControlInfo.Add("IP and port to forward XML transaction data to for each reader.  This is optional")
            AddHandler ctl.Enter, AddressOf ShowControlInfo
            AddHandler ctl.Leave, AddressOf HideControlInfo

            ShowNornetroReaderConfig()

            Dim strNornetroReaderFilePath As String = ""
            Dim strXmlFilePath As String = ""
            Dim strDebugFilePath As String = ""
            GetDebugFileConfig(ndAppRoot, strNornetroReaderFilePath, strXmlFilePath, strDebugFilePath)

            ' The three path elements are tried in order, readerDataFilePath first, and the first
            ' with a non-empty GetValidPathString result is shown. SaveDebugFileConfig writes one
            ' path to all three, so they normally agree. If only xmlDataFilePath holds a path,
            ' that one is shown.
            Dim strDisplayPath As String = ""
            For I As Long = 1 To 3
                Dim strPath As String = ""
                Select Case I
                    Case 1
                        strPath = strNornetroReaderFilePath
                    Case 2
                        strPath = strXmlFilePath
                    Case 3
                        strPath = strDebugFilePath
                End Select

                strDisplayPath = GetValidPathString(strPath)
                If (strDisplayPath <> "") Then Exit For
            Next
            Me.txtDebugFilePath.Text = strDisplayPath

            ctl = txtDebugFilePath
            m_colControls.Add(ctl)
            m_colControlInfo.Add("Optional file path to save transaction debug files")
            AddHandler ctl.Enter, AddressOf ShowControlInfo
            AddHandler ctl.Leave, AddressOf HideControlInfo
        End If


        If Not (ndVelocityRoot Is Nothing) Then
            Dim ctl As Control = Nothing
            Dim ndConfig As XmlNode
            Dim strValue As String
            ' Same pattern as the app-root loop, but values come from element inner text, with
            ' defaults for the database and role names.
            For I As Long = 1 To 4
                Dim strDefault As String = ""
                Dim strDesc As String = ""
                Select Case I
                    Case 1
                        ctl = Me.txtVelocitySqlServer
                        strDesc = "Name of Velocity SQL Server instance"
                    Case 2
                        ctl = Me.txtVelocityDb
                        strDefault = "Velocity"
                        strDesc = "Name of Velocity database"
                    Case 3
                        ctl = Me.txtAppRole
                        strDefault = "Velocity Users"
                        strDesc = "Name of Velocity Application Role"
                    Case 4
                        ctl = Me.txtAppRolePassword
                        strDesc = "Password for Velocity Application Role"
                End Select

                m_colControls.Add(ctl)
                m_colControlInfo.Add(strDesc)
                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo

                ndConfig = ndVelocityRoot.SelectSingleNode(ctl.Tag)
                strValue = ""
                If Not (ndConfig Is Nothing) Then
                    strValue = ndConfig.InnerText
                End If

                If (strValue = "") And (strDefault <> "") Then strValue = strDefault

                ' The stored password is decrypted for display. Both password boxes get the same
                ' text, so the match check in SaveConfigData passes unless the user edits one of
                ' them. On a decrypt error both boxes are left empty after the message.
                If (ctl Is Me.txtAppRolePassword) Then
                    ' strValue contains encrypted value here
                    ' below we are trying to decrypt it
                    If (strValue <> "") Then
                        Dim strEncrypt As String = ""
                        ' EncryptString reports failure only through strEncrypt, so that is
                        ' checked rather than the returned text, which on failure is the input
                        ' unchanged.
                        Dim strDecrypt As String = EncryptString(strValue, strEncrypt, True)
                        If (strEncrypt <> "") Then
                            ShowError("Error decrypting AppRolePassword: " & strEncrypt, "DecryptError")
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

        ' The combo and list controls are set through helpers that translate stored text into
        ' selections. Setting cmbCertApi's index fires cmbCertApi_SelectedIndexChanged, which
        ' enables or disables grpEvsatorApi to match.
        If Not (ndCertCheckRoot Is Nothing) Then
            Dim ctl As Control = Nothing
            For I As Long = 1 To 6
                Dim strDefValue As String = ""
                Dim strDesc As String = ""
                Select Case I
                    Case 1
                        ctl = cmbCertApi
                        strDesc = "API to use when checking user certificates"
                    Case 2
                        ctl = txtEvsatorLicense
                        strDesc = "Evsator API license value"
                    Case 3
                        ctl = cmbCertCheckType
                        strDesc = "Method to use when checking user certificates"
                    Case 4
                        ctl = txtCertCheckTimeout
                        strDesc = "Timeout in seconds when checking user certificates"
                        ' The timeout becomes '30' when its element is missing or empty.
                        strDefValue = "30"
                    Case 5
                        ctl = txtScvpUrl
                        strDesc = "Url for SCVP server used when checking certificates with SCVP"
                    Case 6
                        ctl = lstOcspUrls
                        strDesc = "Url(s) for OCSP servers used when checking certificates with OCSP"
                End Select

                Dim ndConfig As XmlNode = ndCertCheckRoot.SelectSingleNode(ctl.Tag)

                Dim strConfigValue As String = ""
                If Not (ndConfig Is Nothing) Then
                    strConfigValue = ndConfig.InnerText
                End If

                If (strConfigValue = "") And (strDefValue <> "") Then
                    strConfigValue = strDefValue
                End If

                If (ctl Is cmbCertApi) Then
                    SetCertApiCombo(strConfigValue)
                ElseIf (ctl Is cmbCertCheckType) Then
                    SetCertCheckTypeCombo(strConfigValue)
                ElseIf (ctl Is lstOcspUrls) Then
                    SetOcspUrlListValues(strConfigValue)
                Else
                    ctl.Text = strConfigValue
                End If

                m_colControls.Add(ctl)
                m_colControlInfo.Add(strDesc)

                AddHandler ctl.Enter, AddressOf ShowControlInfo
                AddHandler ctl.Leave, AddressOf HideControlInfo
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the connection string from the node's value attribute and passes it to the string
    ''' overload. A Nothing node gives two empty results.
    ''' </summary>
    Public Shared Sub ParseConnString(ByVal ndConnString As XmlNode, ByRef strSqlServer As String, ByRef strDb As String)
        strSqlServer = ""
        strDb = ""

        If Not (ndConnString Is Nothing) Then
            Dim strConnString As String = ""
            GetAttributeValue(ndConnString, "value", strConnString, False)
            ParseConnString(strConnString, strSqlServer, strDb)
        End If
    End Sub

    ''' <summary>
    ''' Splits on ";" and then on "=". An entry is used only if it has exactly one "=". Labels are
    ''' trimmed and compared case-insensitively, and values are trimmed. Example: "Server=SQL1;
    ''' Database=NORNETRO;Trusted_Connection=yes" gives server "SQL1" and db "NORNETRO". Unknown labels are
    ''' ignored, and missing ones stay "".
    ''' </summary>
    Public Shared Sub ParseConnString(ByVal strConnString As String, ByRef strSqlServer As String, ByRef strDb As String)
        strSqlServer = ""
        strDb = ""

        If (strConnString <> "") Then
            ' Split always returns at least one element, so a string without ';' is handled as a
            ' single entry.
            Dim arrConfig() As Object = Split(strConnString, ";")
            For I As Integer = 0 To UBound(arrConfig)
                Dim strEntry As String = arrConfig(I)
                If (strEntry <> "") Then
                    Dim arrEntry() As Object = Split(strEntry, "=")
                    ' An entry such as 'Server=a=b' splits into three parts and is ignored
                    ' entirely.
                    If (UBound(arrEntry) = 1) Then
                        Dim strLabel As String = Trim(LCase(arrEntry(0)))
                        Dim strValue As String = Trim(arrEntry(1))

                        If (strLabel = "server") Then
                            strSqlServer = strValue
                        ElseIf (strLabel = "database") Then
                            strDb = strValue
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Clears lstNornetro and refills it from m_arrReaders in array order, which keeps each list
    ''' index equal to its array index. txtClientListener is cleared because the selection is lost.
    ''' When intIndex is in range, setting SelectedIndex raises lstNornetro_SelectedIndexChanged,
    ''' which fills the box again for that reader; the default of -1 leaves no row selected.
    ''' </summary>
    Private Sub ShowNornetroReaderConfig(Optional ByVal intIndex As Integer = -1)

        Me.lstNornetro.Items.Clear()
        txtClientListener.Text = ""

        If Not (m_arrReaders Is Nothing) Then
            For Each objReader As CNornetroReader In m_arrReaders
                lstNornetro.Items.Add(ShowReaderData(objReader.m_objData, True))
            Next

            If (intIndex > -1) And (intIndex < lstNornetro.Items.Count) Then
                lstNornetro.SelectedIndex = intIndex
            End If
        End If

    End Sub

    ''' <summary>
    ''' Formats a CData for display: 'IP=host1, Port=4000, TimezoneOffset=-5' with fShowTimezone, or
    ''' 'IP=host1, Port=4000' without it. Nothing gives an empty string.
    ''' </summary>
    Private Function ShowReaderData(ByVal obj As frmAddNornetro.CData, Optional ByVal fShowTimezone As Boolean = False) As String
        If Not (obj Is Nothing) Then
            If (fShowTimezone) Then
                Return "IP=" & obj.m_strIP & ", Port=" & obj.m_intPort & ", TimezoneOffset=" & obj.m_intTimezoneOffset
            Else
                Return "IP=" & obj.m_strIP & ", Port=" & obj.m_intPort
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Each output starts empty and is filled only when its element exists. The three tag names
    ''' must match those in SaveDebugFileConfig.
    ''' </summary>
    Private Sub GetDebugFileConfig(ByVal ndConfig As XmlNode, ByRef strReaderDataPath As String, ByRef strXmlFilePath As String, ByRef strDebugFilePath As String)
        strReaderDataPath = ""
        strXmlFilePath = ""
        strDebugFilePath = ""

        If Not (ndConfig Is Nothing) Then
            Dim ndFilePath As XmlNode
            For I As Integer = 1 To 3
                Dim strXmlTag As String = ""
                Select Case I
                    Case 1
                        strXmlTag = "readerDataFilePath"
                    Case 2
                        strXmlTag = "xmlDataFilePath"
                    Case 3
                        strXmlTag = "debugFilePath"
                End Select

                ndFilePath = ndConfig.SelectSingleNode(strXmlTag)
                If Not (ndFilePath Is Nothing) Then
                    Select Case I
                        Case 1
                            GetAttributeValue(ndFilePath, "value", strReaderDataPath, False)
                        Case 2
                            GetAttributeValue(ndFilePath, "value", strXmlFilePath, False)
                        Case 3
                            GetAttributeValue(ndFilePath, "value", strDebugFilePath, False)
                    End Select
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes the same path to all three path elements. For each tag, existing elements are removed
    ''' one at a time, looking again after each removal until GetChildNode returns Nothing. One new
    ''' element is then appended. An empty path still writes all three elements, each with an empty
    ''' value.
    ''' </summary>
    Private Sub SaveDebugFileConfig(ByVal ndConfig As XmlNode, ByVal strPath As String)
        If Not (ndConfig Is Nothing) Then
            strPath = GetValidPathString(strPath)

            Dim ndChild As XmlNode
            For I As Integer = 1 To 3
                Dim strXmlTag As String = ""
                Select Case I
                    Case 1
                        strXmlTag = "readerDataFilePath"
                    Case 2
                        strXmlTag = "xmlDataFilePath"
                    Case 3
                        strXmlTag = "debugFilePath"
                End Select

                ndChild = GetChildNode(ndConfig, strXmlTag)
                Do While Not (ndChild Is Nothing)
                    ndChild.ParentNode.RemoveChild(ndChild)
                    ndChild = GetChildNode(ndConfig, strXmlTag)
                Loop

                ndChild = ndConfig.OwnerDocument.CreateElement(strXmlTag)
                ndConfig.AppendChild(ndChild)
                SaveAttr(ndChild, "value", strPath)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds m_arrReaders from every nornetroReader child in document order. Entries that the
    ''' CNornetroReader constructor rejects are skipped without a message. A later entry whose IP
    ''' matches an earlier one, ignoring case, is reported and skipped, so the first one wins. With
    ''' no valid entries the array stays Nothing.
    ''' </summary>
    Private Sub LoadNornetroReaderConfig(ByVal ndConfig As XmlNode)
        m_arrReaders = Nothing

        If Not (ndConfig Is Nothing) Then
            Dim colReaders As New Collection
            Dim htKeys As New Hashtable

            Dim arrReaders As XmlNodeList = ndConfig.SelectNodes("nornetroReader")
            For Each ndReader As XmlNode In arrReaders
                Dim strError As String = ""
                Dim objReader As New CNornetroReader(ndReader, strError)
                If (strError = "") Then
                    Dim strHash As String = LCase(objReader.m_objData.m_strIP)
                    If htKeys.ContainsKey(strHash) Then
                        ShowError("Duplicate nornetroReader entry found for IP '" & objReader.m_objData.m_strIP & "' duplicate entry will not be loaded", "Duplicate Error")
                    Else
                        colReaders.Add(objReader)
                        htKeys.Add(strHash, objReader)
                    End If
                End If
            Next

            If (colReaders.Count > 0) Then
                ReDim m_arrReaders(colReaders.Count - 1)
                For I As Integer = 1 To colReaders.Count
                    m_arrReaders(I - 1) = CType(colReaders.Item(I), CNornetroReader)
                Next
            End If

            colReaders = Nothing
            htKeys = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Maps the combo index back to stored text: index 0 and index 1 each give an API name, and no
    ''' selection (-1) gives an empty string.
    ''' </summary>
    Private Function GetCertApiComboValue(ByVal cmb As ComboBox) As String
        If (cmb.SelectedIndex = 0) Then
            Return "Corestreet"
        ElseIf (cmb.SelectedIndex = 1) Then
            Return "Evsator"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Joins the non-empty list items with '|'. For example, items 'u1', '' and 'u2' become
    ''' 'u1|u2'. An empty list gives '', and SetOcspUrlListValues splits on the same character.
    ''' </summary>
    Private Function GetOcspUrlsValue(ByVal lst As ListBox) As String
        Dim strValue As New StringBuilder

        If (lst.Items.Count > 0) Then
            For I As Integer = 0 To lst.Items.Count - 1
                Dim strItem As String = lst.Items(I).ToString

                If (strItem <> "") Then
                    If (strValue.ToString <> "") Then strValue.Append("|")
                    strValue.Append(strItem)
                End If
            Next
        End If

        Return strValue.ToString
    End Function

    ''' <summary>
    ''' Index 0 gives 'OCSP', index 1 gives 'SCVP', and no selection gives ''. SetCertCheckTypeCombo
    ''' reverses this, ignoring case.
    ''' </summary>
    Private Function GetCertCheckTypeComboValue(ByVal cmb As ComboBox) As String
        If (cmb.SelectedIndex = 0) Then
            Return "OCSP"
        ElseIf (cmb.SelectedIndex = 1) Then
            Return "SCVP"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The match is case-insensitive. Any value other than "evsator" selects index 0.
    ''' </summary>
    Private Sub SetCertApiCombo(ByVal strConfigValue As String)
        strConfigValue = LCase(strConfigValue)
        If (strConfigValue = "coresetreet") Then
            Me.cmbCertApi.SelectedIndex = 0
        ElseIf (strConfigValue = "evsator") Then
            Me.cmbCertApi.SelectedIndex = 1
        Else
            Me.cmbCertApi.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The list is cleared first so that a reload does not append rows. Empty segments are skipped,
    ''' so 'u1||u2' and 'u1|u2' both give two rows.
    ''' </summary>
    Private Sub SetOcspUrlListValues(ByVal strConfigValue As String)
        lstOcspUrls.Items.Clear()

        If (strConfigValue <> "") Then
            Dim arrUrls() As String = Split(strConfigValue, "|")
            For I As Integer = 0 To UBound(arrUrls)
                If (arrUrls(I) <> "") Then lstOcspUrls.Items.Add(arrUrls(I))
            Next
        End If
    End Sub

    ''' <summary>
    ''' An unknown or empty value selects index 0, the same as 'ocsp'.
    ''' </summary>
    Private Sub SetCertCheckTypeCombo(ByVal strConfigValue As String)
        strConfigValue = LCase(strConfigValue)
        If (strConfigValue = "ocsp") Then
            Me.cmbCertCheckType.SelectedIndex = 0
        ElseIf (strConfigValue = "scvp") Then
            Me.cmbCertCheckType.SelectedIndex = 1
        Else
            Me.cmbCertCheckType.SelectedIndex = 0
        End If
    End Sub


    ''' <summary>
    ''' Copies the controls into the in-memory document in this order: app root, readers, debug
    ''' paths, velocity root, cert-check root; then it writes the file. Validation happens during
    ''' writing, so after a failure the nodes written earlier stay changed in m_docConfig and only
    ''' the file write is skipped. A failure returns False with strError set and focus on the
    ''' control at fault.
    ''' </summary>
    Private Function SaveConfigData(ByRef strError As String) As Boolean
        strError = ""

        ' Select Case True takes the first case that is True, so only the first missing piece is
        ' reported. If ShowConfigData found no velocity or cert-check root, saving always stops
        ' here.
        Select Case True
            Case (m_docConfig Is Nothing)
                strError = "config data not found"
                Return False
            Case (m_ndAppRoot Is Nothing)
                strError = "app root data not found"
                Return False
            Case (m_ndVelocityConfigRoot Is Nothing)
                strError = "velocity root data not found"
                Return False
            Case (m_ndCertCheckRoot Is Nothing)
                strError = "cert check root data not found"
                Return False
        End Select

        Dim ctl As Control = Nothing
        Dim ndConfig As XmlNode
        For I As Long = 1 To 6
            Dim fCheckInteger As Boolean = False
            Dim strDesc As String = ""
            Select Case I
                Case 1
                    ctl = txtIP
                    strDesc = "IP Address"
                Case 2
                    fCheckInteger = True
                    ctl = txtPort
                    strDesc = "Port"
                Case 3
                    fCheckInteger = True
                    ctl = txtOcspPort
                    strDesc = "OCSP Port"
                Case 4
                    ctl = txtNornetroSqlServer
                    strDesc = "SQL Server"
                Case 5
                    ctl = txtNornetroDb
                    strDesc = "Database Name"
                Case 6
                    ctl = chkDisableNornetroDb
                    strDesc = "Disable Database"
            End Select

            ' A missing element is created under the app root, named after the control's Tag, so
            ' every control ends up with a node.
            If Not (ctl Is txtNornetroSqlServer) And Not (ctl Is txtNornetroDb) Then
                ndConfig = m_ndAppRoot.SelectSingleNode(ctl.Tag)
                If (ndConfig Is Nothing) Then
                    ndConfig = m_docConfig.CreateElement(ctl.Tag)
                    m_ndAppRoot.AppendChild(ndConfig)
                End If

                Dim strValue As String = ""
                If (ctl Is chkDisableNornetroDb) Then
                    ' Boolean.ToString gives 'True' or 'False', the text that the load path later
                    ' passes to GetBool.
                    strValue = chkDisableNornetroDb.Checked.ToString
                Else
                    strValue = ctl.Text
                End If

                ' validate
                If (strValue <> "") And fCheckInteger Then
                    Dim lVal As Long
                    If Not GetLong(strValue, lVal) Then
                        strError = strDesc & " must be an integer value"
                        SetFocus(ctl)
                        Return False
                    End If
                End If

                SaveAttr(ndConfig, "value", strValue)
            ElseIf (ctl Is txtNornetroSqlServer) Then
                Dim ndConnString As XmlNode = m_ndAppRoot.SelectSingleNode("connString")
                If (ndConnString Is Nothing) Then
                    ndConnString = m_docConfig.CreateElement("connString")
                    m_ndAppRoot.AppendChild(ndConnString)
                End If

                Dim strServer As String = txtNornetroSqlServer.Text
                Dim strDb As String = txtNornetroDb.Text
                ' '=' and ';' are removed so that ParseConnString later splits the saved string
                ' back into the same server and database. Example: server 'SQL;1' and database
                ' 'Db=2' are saved as 'Server=SQL1;Database=Db2;Trusted_Connection=yes'.
                strServer = Replace(strServer, "=", "")
                strServer = Replace(strServer, ";", "")
                strDb = Replace(strDb, "=", "")
                strDb = Replace(strDb, ";", "")
                SaveAttr(ndConnString, "value", "Server=" & strServer & ";" & "Database=" & strDb & ";" & "Trusted_Connection=yes")
            End If
        Next

        ' All nornetroReader nodes are removed and then rebuilt from m_arrReaders. The saved order
        ' follows the list box order.
        Dim arrReaders As XmlNodeList = m_ndAppRoot.SelectNodes("nornetroReader")
        If (arrReaders.Count > 0) Then
            Dim ndReader As XmlNode
            For Each ndReader In arrReaders
                ndReader.ParentNode.RemoveChild(ndReader)
            Next
        End If
        arrReaders = Nothing

        ' Readers are appended after the other app-root children, in m_arrReaders order. An
        ' xmlServer child is added only when the reader has an XML target.
        If Not (m_arrReaders Is Nothing) Then
            For Each objReader As CNornetroReader In m_arrReaders
                If Not (objReader.m_objData Is Nothing) Then
                    Dim ndReader As XmlNode = m_docConfig.CreateElement("nornetroReader")
                    SaveAttr(ndReader, "ip", objReader.m_objData.m_strIP)
                    SaveAttr(ndReader, "port", objReader.m_objData.m_intPort)
                    ' A zero offset is left out. LoadIPAndPort reads a missing attribute as 0, so
                    ' the value survives the round trip.
                    If (objReader.m_objData.m_intTimezoneOffset <> 0) Then
                        SaveAttr(ndReader, "timezoneOffset", objReader.m_objData.m_intTimezoneOffset)
                    End If

                    If Not (objReader.m_objXmlData Is Nothing) Then
                        Dim ndXmlServer As XmlNode = m_docConfig.CreateElement("xmlServer")
                        ndReader.AppendChild(ndXmlServer)
                        SaveAttr(ndXmlServer, "ip", objReader.m_objXmlData.m_strIP)
                        SaveAttr(ndXmlServer, "port", objReader.m_objXmlData.m_intPort)
                    End If
                    m_ndAppRoot.AppendChild(ndReader)
                End If
            Next
        End If

        ' Writes the single text-box path to all three path elements.
        SaveDebugFileConfig(m_ndAppRoot, txtDebugFilePath.Text)


        ' Velocity values go into element inner text, matching how ShowConfigData reads them.
        For I As Long = 1 To 4
            Select Case I
                Case 1
                    ctl = Me.txtVelocitySqlServer
                Case 2
                    ctl = Me.txtVelocityDb
                Case 3
                    ctl = Me.txtAppRole
                Case 4
                    ctl = Me.txtAppRolePassword

            End Select

            ndConfig = m_ndVelocityConfigRoot.SelectSingleNode(ctl.Tag)
            If (ndConfig Is Nothing) Then
                ndConfig = m_docConfig.CreateElement(ctl.Tag)
                m_ndVelocityConfigRoot.AppendChild(ndConfig)
            End If

            Dim strValue As String = ""
            If (ctl Is Me.txtAppRolePassword) Then
                ' verify repeated password entry
                If (Me.txtAppRolePassword.Text <> Me.txtAppRolePassword2.Text) Then
                    strError = "App Role Passwords don't match"
                    SetFocus(Me.txtAppRolePassword)
                    Return False
                End If

                ' encrypt password
                strValue = Me.txtAppRolePassword.Text
                If (strValue <> "") Then
                    ' On failure EncryptString returns the input and sets strError. The method
                    ' returns before the assignment below, so the plain text is not written to
                    ' this node.
                    Dim strEncrypt As String = EncryptString(strValue, strError)
                    If (strError <> "") Then
                        strError = "Unable to encrypt App Role Password: " & strError
                        SetFocus(Me.txtAppRolePassword)
                        Return False
                    End If

                    strValue = strEncrypt
                End If
            Else
                strValue = ctl.Text
            End If

            ndConfig.InnerText = strValue
        Next

        For I As Long = 1 To 6
            Dim strDesc As String = ""
            Dim fCheckInteger As Boolean = False
            Select Case I
                Case 1
                    ctl = Me.cmbCertApi
                    strDesc = "Cert Check API"
                Case 2
                    ctl = Me.txtEvsatorLicense
                    strDesc = "Evsator License"
                Case 3
                    ctl = cmbCertCheckType
                    strDesc = "Cert Check Type"
                Case 4
                    ctl = txtCertCheckTimeout
                    strDesc = "Cert Check Timeout"
                    fCheckInteger = True
                Case 5
                    ctl = Me.txtScvpUrl
                    strDesc = "SCVP Url"
                Case 6
                    ctl = lstOcspUrls
                    strDesc = "OCSP Urls"
            End Select

            ' Cert-check values also go into inner text. The Get...Value helpers convert the
            ' combos and the URL list into stored text.
            ndConfig = m_ndCertCheckRoot.SelectSingleNode(ctl.Tag)
            If (ndConfig Is Nothing) Then
                ndConfig = m_docConfig.CreateElement(ctl.Tag)
                m_ndCertCheckRoot.AppendChild(ndConfig)
            End If

            Dim strConfigValue As String = ""
            If (ctl Is cmbCertApi) Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strConfigValue = GetCertApiComboValue(cmb)
            ElseIf (ctl Is cmbCertCheckType) Then
                Dim cmb As ComboBox = CType(ctl, ComboBox)
                strConfigValue = GetCertCheckTypeComboValue(cmb)
            ElseIf (ctl Is lstOcspUrls) Then
                Dim lst As ListBox = CType(ctl, ListBox)
                strConfigValue = GetOcspUrlsValue(lst)
            Else
                strConfigValue = ctl.Text

                Dim lVal As Long
                ' Only the timeout pass sets fCheckInteger. An empty timeout is saved as '' and
                ' reloads as '30'.
                If (strConfigValue <> "") And (fCheckInteger) Then
                    If Not GetLong(strConfigValue, lVal) Then
                        strError = strDesc & " must be an integer value"
                        SetFocus(ctl)
                        Return False
                    End If
                End If
            End If

            ndConfig.InnerText = strConfigValue
        Next

        ' Save errors are caught through Err, so a disk or permission failure returns False with
        ' the error number and description instead of raising. The target is 'config.xml' under
        ' the path that AppPath returns.
        On Error Resume Next
        m_docConfig.Save(AppPath() & "config.xml")
        If Err.Number <> 0 Then
            strError = "Error saving config file; #" & Err.Number & ", " & Err.Description
            Return False
        End If
        On Error GoTo 0

        Return True
    End Function

    ''' <summary>
    ''' Moves focus to the control that failed validation. For a control whose type is exactly
    ''' TextBox, it also selects all the text so the user can retype it. Errors from focusing are
    ''' ignored.
    ''' </summary>
    Private Sub SetFocus(ByVal c As Control)
        On Error Resume Next
        c.Focus()

        If (c.GetType Is GetType(TextBox)) Then
            Dim txt As TextBox = CType(c, TextBox)
            If (txt.Text <> "") Then
                txt.SelectionStart = 0
                txt.SelectionLength = Len(txt.Text)
            End If
        End If
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Finds the control that raised Enter by reference in m_colControls and shows the help text at
    ''' the same position. A control that is not found leaves the status bar empty, because
    ''' HideStatus ran first.
    ''' </summary>
    Private Sub ShowControlInfo(ByVal sender As Object, ByVal e As EventArgs)
        HideStatus()

        Dim nCount As Integer = m_colControls.Count
        For I As Integer = 1 To nCount
            If (sender Is m_colControls.Item(I)) Then
                ShowStatus(CType(m_colControlInfo.Item(I), String))
                Exit For
            End If
        Next
    End Sub

    Private Sub HideControlInfo(ByVal sender As Object, ByVal e As EventArgs)
        HideStatus()
    End Sub

    ''' <summary>
    ''' Refresh repaints the status bar at once rather than waiting for the next paint.
    ''' </summary>
    Private Sub ShowStatus(ByVal str As String)
        sbarLabel.Text = str
        sbar.Refresh()
    End Sub

    Private Sub HideStatus()
        sbarLabel.Text = ""
        sbar.Refresh()
    End Sub


    ''' <summary>
    ''' Encrypts, or with fDecrypt decrypts, through a late-bound COM object created by ProgID on
    ''' each call. On Error Resume Next traps errors, and Err is checked after creating the object
    ''' and after the method call. On either failure strError gets the error number and description
    ''' and the input comes back unchanged, so callers must test strError, not the result.
    ''' </summary>
    Public Shared Function EncryptString(ByVal strValue As String, ByRef strError As String, Optional ByVal fDecrypt As Boolean = False) As String
        strError = ""
        Dim strResult As String = ""

        Dim obj As Object
        Dim objValue As Object = strValue
        On Error Resume Next
        obj = CreateObject("CommonVMO.Velocity")
        If Err.Number <> 0 Then
            strError = "Error creating CommonVMO.Velocity object; Error #" & Err.Number & ", " & Err.Description
            Return strValue
        End If

        If fDecrypt Then
            strResult = obj.DecryptApplicationRole(objValue)
        Else
            strResult = obj.EncryptApplicationRole(objValue)
        End If

        If Err.Number <> 0 Then
            If fDecrypt Then
                strError = "Error returned from DecryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            Else
                strError = "Error returned from EncryptApplicationRole; Error #" & Err.Number & ", " & Err.Description
            End If
            obj = Nothing
            Return strValue
        End If
        On Error Resume Next

        Return strResult
    End Function

End Class
