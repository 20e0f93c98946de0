Imports System.IO

''' <summary>
''' Main window. It loads the reader and OCSP logs and the transactions for the picked date range,
''' and saves the selected message's data to files. Combo indexes map directly onto
''' m_arrTransactions and onto each transaction's m_arrMessages.
''' </summary>
Public Class frmMain


    'the SQL Server connection string
    Private m_strConn As String = ""

    'the CDb we will be using for all db functions
    Private m_objDb As CDb = Nothing

    'set to true during load
    Private m_fLoading As Boolean = False

    'the transactions in m_arrTransactions
    Private m_arrTransactions() As CDb.CReaderTransaction = Nothing

    ''' <summary>
    ''' Load only sets the flag; the first query waits for Activated.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_fLoading = True
        DoInit()

    End Sub
    ''' <summary>
    ''' Activated fires every time the form regains focus. The flag limits the refresh to the first
    ''' activation, after the form is on screen, so the window appears before the database queries
    ''' run.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        'do nothing unless in load
        If Not m_fLoading Then Exit Sub
        ' Cleared before RefreshForm, because closing an error box from the refresh reactivates
        ' the form and would otherwise start another refresh.
        m_fLoading = False

        RefreshForm()

    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        RefreshForm()
    End Sub

    Private Sub btnParsedData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnParsedData.Click
        Dim fOkClicked As Boolean
        Dim strNewFile As String
        Dim strError As String
        Dim objData As CDb.CReaderMessage

        objData = GetCurrentMessageObject()
        If objData Is Nothing Then
            MyFunctions.ShowError("Current data not found", "Data Error", Nothing)
            Exit Sub
        End If

        'if no parsed data then bail
        If objData.m_docParsedData Is Nothing Then
            MyFunctions.ShowError("Parsed data not found", "Data Error", Nothing)
            Exit Sub
        End If

        'get the file name from the user
        strNewFile = ""
        ShowSaveXmlFileDlg(strNewFile, fOkClicked)
        If Not fOkClicked Then Exit Sub

        'if the file already exists, warn the user
        If Dir(strNewFile) <> "" Then
            ' SaveFileDialog also prompts on overwrite by default, so an existing file is
            ' confirmed twice.
            Dim msgRes As MsgBoxResult = MsgBox("This file already exists.  Are you sure you want to overwrite it?", MsgBoxStyle.OkCancel, "Overwrite File")
            If msgRes <> MsgBoxResult.Ok Then
                Exit Sub
            End If
        End If

        'save the file
        strError = ""
        Try
            objData.m_docParsedData.Save(strNewFile)
        Catch ex As Exception
            MyFunctions.ShowError("Error saving file '" & strNewFile & "': " & ex.Message, "Save Error", Nothing)
            Exit Sub
        End Try

        'let user know it was saved
        MyFunctions.ShowInfo("File Successfully Saved", "Parsed Data")

        'open the file
        If Not StartProcess(strNewFile, strError) Then
            MyFunctions.ShowError("Error opening file '" & strNewFile & "': " & strError, "File Open Error", Nothing)
        End If

    End Sub

    Private Sub btnBinaryRequest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBinaryRequest.Click
        Dim fOkClicked As Boolean
        Dim strNewFile As String
        Dim strError As String
        Dim objData As CDb.CReaderMessage

        objData = GetCurrentMessageObject()
        If objData Is Nothing Then
            MyFunctions.ShowError("Current data not found", "Data Error", Nothing)
            Exit Sub
        End If

        'if no binary data then bail
        If objData.m_bRequest Is Nothing Then
            MyFunctions.ShowError("Binary request data not found", "Data Error", Nothing)
            Exit Sub
        End If

        'get the file name from the user
        strNewFile = ""
        ShowSaveBinaryFileDlg(strNewFile, fOkClicked)
        If Not fOkClicked Then Exit Sub

        'if the file already exists, warn the user
        If Dir(strNewFile) <> "" Then
            Dim msgRes As MsgBoxResult = MsgBox("This file already exists.  Are you sure you want to overwrite it?", MsgBoxStyle.OkCancel, "Overwrite File")
            If msgRes <> MsgBoxResult.Ok Then
                Exit Sub
            End If
        End If

        'save the file
        strError = ""
        ' On failure the message comes back in strError and is shown as is. Unlike the parsed
        ' data, the saved binary file is not opened.
        If Not MyFunctions.WriteBinaryFile(strNewFile, objData.m_bRequest, strError) Then
            MyFunctions.ShowError(strError, "Save Error", Nothing)
            Exit Sub
        End If

        'let user know it was saved
        MyFunctions.ShowInfo("File Successfully Saved", "Binary Request Data")

    End Sub

    Private Sub btnBinaryResponse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBinaryResponse.Click
        Dim fOkClicked As Boolean
        Dim strNewFile As String
        Dim strError As String
        Dim objData As CDb.CReaderMessage

        objData = GetCurrentMessageObject()
        If objData Is Nothing Then
            MyFunctions.ShowError("Current data not found", "Data Error", Nothing)
            Exit Sub
        End If

        'if no binary data then bail
        If objData.m_bResponse Is Nothing Then
            MyFunctions.ShowError("Binary response data not found", "Data Error", Nothing)
            Exit Sub
        End If

        'get the file name from the user
        strNewFile = ""
        ShowSaveBinaryFileDlg(strNewFile, fOkClicked)
        If Not fOkClicked Then Exit Sub

        'if the file already exists, warn the user
        If Dir(strNewFile) <> "" Then
            Dim msgRes As MsgBoxResult = MsgBox("This file already exists.  Are you sure you want to overwrite it?", MsgBoxStyle.OkCancel, "Overwrite File")
            If msgRes <> MsgBoxResult.Ok Then
                Exit Sub
            End If
        End If

        'save the file
        strError = ""
        If Not MyFunctions.WriteBinaryFile(strNewFile, objData.m_bResponse, strError) Then
            MyFunctions.ShowError(strError, "Save Error", Nothing)
            Exit Sub
        End If

        'let user know it was saved
        MyFunctions.ShowInfo("File Successfully Saved", "Binary Response Data")

    End Sub

    Private Sub cmbMessages_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMessages.SelectedIndexChanged

        Dim objData As CDb.CReaderMessage

        objData = GetCurrentMessageObject()
        ShowMessageData(objData)
    End Sub

    Private Sub cmbTransactions_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTransactions.SelectedIndexChanged

        Dim i As Long = cmbTransactions.SelectedIndex
        ' -1 means nothing is selected. An index past the array's end also shows no messages
        ' instead of throwing.
        If i = -1 Or m_arrTransactions Is Nothing Then
            ShowTransactionMessages(Nothing)
        Else
            If i < m_arrTransactions.Length Then ShowTransactionMessages(m_arrTransactions(i)) Else ShowTransactionMessages(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected, no transactions are loaded, or the index is past
    ''' the array's end, so callers must check.
    ''' </summary>
    Private Function GetCurrentTransactionObject() As CDb.CReaderTransaction

        If cmbTransactions.SelectedIndex > -1 And Not m_arrTransactions Is Nothing Then
            If cmbTransactions.SelectedIndex < m_arrTransactions.Length Then
                GetCurrentTransactionObject = m_arrTransactions(cmbTransactions.SelectedIndex)
                Exit Function
            End If
        End If
        'If we get to here, some data was not found
        GetCurrentTransactionObject = Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing unless both a transaction and one of its messages are selected and in range.
    ''' </summary>
    Private Function GetCurrentMessageObject() As CDb.CReaderMessage
        Dim objTran As CDb.CReaderTransaction

        objTran = GetCurrentTransactionObject()
        If Not objTran Is Nothing And cmbMessages.SelectedIndex > -1 Then
            If Not objTran.m_arrMessages Is Nothing Then
                If cmbMessages.SelectedIndex < objTran.m_arrMessages.Length Then
                    GetCurrentMessageObject = objTran.m_arrMessages(cmbMessages.SelectedIndex)
                    Exit Function
                End If
            End If
        End If

        'If we get to here, some data was not found
        GetCurrentMessageObject = Nothing
    End Function

    Private Sub DoInit()

        Dim dtStart As DateTime
        Dim dtEnd As DateTime
        Dim strConnStringErr As String = ""
        Dim strSqlServer As String = ""
        Dim strDb As String = ""

        'init the datetimepickers
        dtStart = DateTime.Parse(GetMonthDayYear() & " 12:00:00 AM", Globalization.CultureInfo.InvariantCulture)
        ' Both bounds are month/day/year text converted to DateTime with the invariant culture,
        ' which reads them month-first. The end bound of 11:59:59 PM covers the whole
        ' day, even though the pickers show only minutes.
        dtEnd = DateTime.Parse(GetMonthDayYear() & " 11:59:59 PM", Globalization.CultureInfo.InvariantCulture)
        SetDate(Me.dtStart, dtStart)
        SetDate(Me.dtEnd, dtEnd)

        'load config file
        LoadConfig()

        'get sql server name from connection string
        strSqlServer = ""
        strDb = ""
        ' m_objDb is created below whatever the config gave, because RefreshForm and the query
        ' methods use it with no Nothing check.
        If m_strConn = "" Then
            MyFunctions.ShowError("Connection string could not be loaded from config file, this application will not be able to query the NORNETROListener database", "ConnectionString Error", Nothing)
        Else
            ParseConnString(m_strConn, strSqlServer, strDb)
            If strDb = "" Then
                MyFunctions.ShowWarning("'Database' value could not be loaded from config file's connection string; 'NORNETROListener' database name will be used", "ConnectionString Warning")
            End If
        End If
        'if Db name is still empty then use NORNETROListener
        If strDb = "" Then
            strDb = "NORNETROListener"
        End If

        'create CDb object
        m_objDb = New CDb(strDb, m_strConn)


    End Sub
    Private Function GetMonthDayYear() As String
        Dim dtNow As DateTime = Now()
        ' Parts are not zero-padded: month 3, day 7 gives "3/7/" followed by the four-digit year.
        GetMonthDayYear = DatePart(DateInterval.Month, dtNow) & "/" & DatePart(DateInterval.Day, dtNow) & "/" & DatePart(DateInterval.Year, dtNow)
    End Function
    Private Sub SetDate(ByVal c As DateTimePicker, ByVal dt As DateTime)
        'extra damn effort here
        On Error Resume Next
        ' A value outside the picker's MinDate..MaxDate raises an error. It is ignored and the
        ' picker keeps its previous value.
        c.Value = dt
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Reads the NORNETROListener connection string (nornetroListenerConfig/connString/@value) from the
    ''' service's config.xml next to this program, or from the config file the user picks.
    ''' </summary>
    Private Sub LoadConfig()
        Dim strFile As String = MyFunctions.AppPath() & "config.xml"
        Dim fOkClicked As Boolean = True
        If Dir(strFile) = "" Then ShowOpenConfigFileDialog(strFile, fOkClicked)
        If Not fOkClicked Then Exit Sub

        Dim doc As New Xml.XmlDocument
        Try
            doc.Load(strFile)
        Catch ex As Exception
            MyFunctions.ShowError("Error loading config file '" & strFile & "': " & ex.Message, "Config Error", Nothing)
            Exit Sub
        End Try
        Dim nd As Xml.XmlNode = doc.SelectSingleNode("config/nornetroListenerConfig/connString")
        If Not nd Is Nothing Then MyXmlFunctions.GetAttributeValue(nd, "value", m_strConn)
    End Sub
    Private Sub ShowOpenConfigFileDialog(ByRef strFile As String, ByRef fOkClicked As Boolean)

        'show the dialog box
        'init out vars
        strFile = ""
        fOkClicked = False

        'create dialog
        Dim oFD As New OpenFileDialog

        With oFD

            'make sure it looks the way we want
            .Filter = "Velocity CertCheckService Config file (*.xml)|*.xml"
            .Title = "Choose CertCheckService Config File"

            'get the last directory that was in use
            .RestoreDirectory = True

            'show it!
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                strFile = .FileName
                fOkClicked = True
            End If
        End With

        'done
        oFD = Nothing

    End Sub
    Private Sub ShowSaveBinaryFileDlg(ByRef strNewFile As String, ByRef fOkClicked As Boolean)

        'show the dialog box
        'init out vars
        strNewFile = ""
        fOkClicked = False

        'create dialog
        Dim oFD As New SaveFileDialog

        With oFD

            'make sure it looks the way we want
            .Filter = "Binary File (*.bin)|*.bin"
            .Title = "Save As"

            'get the last directory that was in use
            .RestoreDirectory = True

            'show it!
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                strNewFile = .FileName
                fOkClicked = True
            End If
        End With

        'done
        oFD = Nothing

    End Sub
    Private Sub ShowSaveXmlFileDlg(ByRef strNewFile As String, ByRef fOkClicked As Boolean)

        'show the dialog box
        'init out vars
        strNewFile = ""
        fOkClicked = False

        'create dialog
        Dim oFD As New SaveFileDialog

        With oFD

            'make sure it looks the way we want
            .Filter = "Xml File (*.xml)|*.xml"
            .Title = "Save As"

            'get the last directory that was in use
            .RestoreDirectory = True

            'show it!
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                strNewFile = .FileName
                fOkClicked = True
            End If
        End With

        'done
        oFD = Nothing

    End Sub
    Private Sub RefreshForm()

        'show the log files for the chosen dates, in the tabs
        ShowLogsForDates()
        'show the OCSP messages for the chosen dates
        ShowMessageDataForDates()

    End Sub
    Private Sub ClearTransactionDataControls()

        txtDateTime.Text = ""
        txtMessageNumber.Text = ""
        txtReaderIP.Text = ""
        txtReaderPort.Text = ""
        btnParsedData.Enabled = False
        btnBinaryRequest.Enabled = False
        txtMessageError.Text = ""
        txtResponseDescription.Text = ""
        btnBinaryResponse.Enabled = False
        txtCertName.Text = ""
        txtCertMessage.Text = ""
        txtCertMessageType.Text = ""

    End Sub
    Private Sub ShowMessageData(ByVal obj As CDb.CReaderMessage)

        'show individual OCSPrequest/OCSPresponse data
        With obj

            txtDateTime.Text = .m_strDateTime
            ' The Long values are converted to text implicitly.
            txtMessageNumber.Text = .m_lngMessageNumber
            txtReaderIP.Text = .m_strReaderIP
            txtReaderPort.Text = .m_lngReaderPort
            EnableDataButton(.m_docParsedData, btnParsedData)
            EnableDataButton(.m_bRequest, btnBinaryRequest)
            txtMessageError.Text = .m_strMessageError
            txtResponseDescription.Text = .m_strResponseDescription
            EnableDataButton(.m_bResponse, btnBinaryResponse)
            txtCertName.Text = .m_strCertName
            txtCertMessage.Text = .m_strCertMsg
            txtCertMessageType.Text = .m_strCertMsgType
        End With

    End Sub
    ''' <summary>
    ''' A button is enabled only when its data is not Nothing. The click handlers still recheck,
    ''' since they read the current selection at click time.
    ''' </summary>
    Private Sub EnableDataButton(ByVal objData As Object, ByVal btn As Button)
        If objData Is Nothing Then
            btn.Enabled = False
        Else
            btn.Enabled = True
        End If
    End Sub
    Private Sub ShowLogsForDates()

        'get the log data for the current date range and show it in the tabs
        Dim strError As String = ""
        Dim sbOutput As System.Text.StringBuilder = Nothing

        ShowWait()

        'get the reader log
        If Not m_objDb.GetReaderLog(dtStart.Value, dtEnd.Value, sbOutput, strError) Then
            MyFunctions.ShowError("GetReaderLog failed: " & strError, "DB Error", Me)
            ShowWait()
            txtReaderLog.Text = ""
        Else
            'show output
            txtReaderLog.Text = sbOutput.ToString()
        End If

        'get the OCSP log
        If Not m_objDb.GetOcspLog(dtStart.Value, dtEnd.Value, sbOutput, strError) Then
            MyFunctions.ShowError("GetOcspLog failed: " & strError, "DB Error", Me)
            ShowWait()
            txtOcspLog.Text = ""
        Else
            'show output
            txtOcspLog.Text = sbOutput.ToString()
        End If

        ' Reached on both success and failure, so the wait cursor is always reset.
        ShowDefault()

    End Sub
    Private Sub ShowWait()
        Me.Cursor = Cursors.WaitCursor
    End Sub
    Private Sub ShowDefault()
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub ShowMessageDataForDates()

        'loads the transactions for the current dates into the combobox; and information about the first transaction
        Dim strError As String = ""
        Dim i As Long

        'init out var
        m_arrTransactions = Nothing

        ShowWait()

        'clear the combo box
        cmbTransactions.Items.Clear()
        cmbMessages.Items.Clear()
        ClearTransactionDataControls()

        'get the OCSPrequest/OCSPresponse messages
        If Not m_objDb.GetOcspMessageData(dtStart.Value, dtEnd.Value, m_arrTransactions, strError) Then
            MyFunctions.ShowError("GetOcspMessageData failed: " & strError, "DB Error", Me)
            ShowWait()
        ElseIf Not m_arrTransactions Is Nothing Then
            'add items into the combo box
            For i = 0 To UBound(m_arrTransactions, 1)
                ' Items are added in array order, so a combo index is also the index into
                ' m_arrTransactions.
                cmbTransactions.Items.Add("Transcation ID: " & m_arrTransactions(i).m_lngReaderTransactionId)
            Next
            ' Selecting the first transaction fires cmbTransactions_SelectedIndexChanged. That
            ' lists its messages and selects the first one, which in turn shows that message's
            ' data.
            cmbTransactions.SelectedIndex = 0
        End If

        ' Reached whether or not the query succeeded, so the wait cursor set above is always
        ' cleared.
        ShowDefault()

    End Sub
    Private Sub ShowTransactionMessages(ByVal objTran As CDb.CReaderTransaction)

        Dim i As Long

        ' Clearing first disables the save buttons, so no button stays enabled for a message that
        ' is no longer shown.
        ClearTransactionDataControls()

        'clear the combo box
        cmbMessages.Items.Clear()

        If objTran Is Nothing Then
            'this means that there are no current transactions
            lblMessages.Text = "0 total messages"
            Exit Sub
        End If

        With objTran
            If Not .m_arrMessages Is Nothing Then
                'add items into the combo box
                For i = 0 To UBound(.m_arrMessages, 1)
                    ' Shown numbers are 1-based, but item i still maps to m_arrMessages(i).
                    cmbMessages.Items.Add("Message #" & (i + 1))
                Next

                If .m_arrMessages.Length = 1 Then
                    lblMessages.Text = "1 total message"
                Else
                    lblMessages.Text = .m_arrMessages.Length & " total messages"
                End If

                '--indicate that the first message should be selected
                cmbMessages.SelectedIndex = 0

            Else
                'show the"no messages" message
                lblMessages.Text = "0 total messages"

            End If
        End With

    End Sub

    ''' <summary>
    ''' Returns True once the process has been started. It does not wait for it or check how it
    ''' ends.
    ''' </summary>
    Private Function StartProcess(ByVal strFile As String, ByRef strError As String) As Boolean

        'starts a process
        'returns TRUE on success, else FALSE and sets strError
        Dim oProc As New System.Diagnostics.Process

        strError = ""
        Try
            With oProc
                ' With the default UseShellExecute, the saved file opens in whatever program is
                ' associated with its extension. A missing association raises an error, which
                ' lands in the Catch.
                .StartInfo.FileName = strFile
                .Start()
            End With
        Catch ex As Exception
            strError = ex.Message
            oProc = Nothing
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Both outputs are set to "" first, so a key that is not found leaves "" rather than a value
    ''' from an earlier call.
    ''' </summary>
    Private Sub ParseConnString(ByVal strConnString As String, ByRef strSqlServer As String, ByRef strDb As String)
        Dim arrParams() As Object
        Dim strParam As String
        Dim arrParts() As Object
        Dim strValue As String
        Dim strKey As String
        Dim i As Integer

        strSqlServer = ""
        strDb = ""
        If strConnString <> "" Then
            arrParams = Split(strConnString, ";")
            For i = 0 To UBound(arrParams)
                strParam = arrParams(i)
                If strParam <> "" Then
                    arrParts = Split(strParam, "=")
                    ' Only pieces with exactly one "=" are used, and keys match case-insensitively
                    ' after trimming. For "Server=db1; Database = Logs;" this yields "db1" and
                    ' "Logs", and the trailing empty piece is skipped above. Aliases such as "Data
                    ' Source" or "Initial Catalog" are not recognised, so the database name then
                    ' falls back to the default.
                    If UBound(arrParts) = 1 Then
                        strKey = Trim(LCase(arrParts(0)))
                        strValue = Trim(CStr(arrParts(1)))
                        If strKey = "server" Then
                            strSqlServer = strValue
                        ElseIf strKey = "database" Then
                            strDb = strValue
                        End If
                    End If
                End If
            Next
        End If

    End Sub
End Class
