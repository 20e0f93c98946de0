' Runs the worker-thread side of the listener: it collects a person's user-defined fields, checks
' and copies UDF settings for a new thread, forwards incoming XML transactions to m_objListener,
' and logs errors. The two Send subs are thread entry points that unpack a Collection, check the
' XML, apply a gate and then forward the data. They share the thread counter: each one calls
' IncrementThreadCount first and must reach DecrementThreadCount on every exit. The Write and Log
' helpers write to the event log and the log file, and record events through the CertSdk LogEvent
' calls using the connection values held in a CDb.
Imports System.Threading
Imports EnrollListener
Imports AlveZa
Imports VelocityCertCheck
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Text
Imports System.ServiceModel
Imports CertSdk

Partial Friend Class ServiceFunctions

    ''' <summary>
    ''' Walks the twelve fixed person properties in case order and keeps only those that are
    ''' non-null with FieldNo &gt; 0. It returns them as two parallel arrays in the same order.
    ''' Example: if only Agency and PI have positive FieldNo, arrFields = {Agency, PI},
    ''' arrFieldNames = {"Agency", "PI"}, and the result is True. A null person or no usable field
    ''' gives Nothing for both and False.
    ''' </summary>
    Private Function GetPersonInfoUserDefinedFields(objPerson As IPersonInfo, ByRef arrFields As IUserDefinedField(), ByRef arrFieldNames As String()) As Boolean
        Dim lngIndex As Integer
        ' Collections grow one item at a time, so they gather matches before the fixed-size arrays
        ' are made; they are 1-based.
        Dim objColFields As New Collection
        Dim objColFieldNames As New Collection

        ' Cleared first so a False result always leaves both out parameters Nothing, even if the
        ' caller passed filled arrays.
        arrFields = Nothing
        arrFieldNames = Nothing

        If objPerson IsNot Nothing Then
            'find user defined fields (increment if new udf added!)
            For lngIndex = 1 To 12
                Dim objField As IUserDefinedField = Nothing
                Dim strFieldName As String = ""

                'MAKE SURE CASES MATCH CFascnUDF.eField enum; increment loop counter if new udf added
                Select Case lngIndex
                    Case 1
                        objField = objPerson.Affiliation1
                        strFieldName = "Affiliation1"

                    Case 2
                        objField = objPerson.Affiliation2
                        strFieldName = "Affiliation2"

                    Case 3
                        objField = objPerson.Agency
                        strFieldName = "Agency"

                    Case 4
                        objField = objPerson.CredentialNo
                        strFieldName = "CredentialNo"

                    Case 5
                        objField = objPerson.CS
                        strFieldName = "CS"

                    Case 6
                        objField = objPerson.Expiration
                        strFieldName = "Expiration"

                    Case 7
                        objField = objPerson.ICI
                        strFieldName = "ICI"

                    Case 8
                        objField = objPerson.OC
                        strFieldName = "OC"

                    Case 9
                        objField = objPerson.OI
                        strFieldName = "OI"

                    Case 10
                        objField = objPerson.PI
                        strFieldName = "PI"

                    Case 11
                        objField = objPerson.POA
                        strFieldName = "POA"

                    Case 12
                        objField = objPerson.SystemCode
                        strFieldName = "SystemCode"

                End Select

                ' A FieldNo of zero or below counts as not configured, so that property is left
                ' out of both outputs.
                If objField IsNot Nothing Then
                    If objField.FieldNo > 0 Then
                        ' Both collections are added to together, so position i in one always
                        ' names the field at position i in the other.
                        objColFields.Add(objField)
                        objColFieldNames.Add(strFieldName)
                    End If
                End If
            Next
        End If

        If objColFields.Count > 0 Then
            ' Sized Count - 1 because VB arrays are zero-based and ReDim takes the upper bound;
            ' three matches give indexes 0 to 2.
            ReDim arrFields(objColFields.Count - 1)
            ReDim arrFieldNames(objColFields.Count - 1)

            ' Collection.Item is 1-based, hence the shift: collection item 1 lands in array slot
            ' 0.
            For lngIndex = 1 To objColFields.Count
                arrFields(lngIndex - 1) = objColFields.Item(lngIndex)
                arrFieldNames(lngIndex - 1) = objColFieldNames.Item(lngIndex)
            Next
        End If

        objColFields = Nothing
        objColFieldNames = Nothing

        If arrFields IsNot Nothing Then
            GetPersonInfoUserDefinedFields = True
        Else
            GetPersonInfoUserDefinedFields = False
        End If
    End Function

    ''' <summary>
    ''' Fails on a null array, or on the first entry whose m_lngUdf is zero or negative, naming that
    ''' entry's FieldName in strError. A non-null empty array passes, because the loop never runs.
    ''' </summary>
    Private Function ValidFascnUdfsFound(arrFascnUdfs() As CConfig.CFascnUDF, ByRef strError As String) As Boolean
        Dim objUdf As CConfig.CFascnUDF

        strError = ""

        If arrFascnUdfs Is Nothing Then
            strError = "FASCN udfs required: udfs not found"
            ValidFascnUdfsFound = False
            Exit Function
        End If

        ' Stops at the first bad entry, so only one invalid UDF is reported even when several are
        ' wrong.
        For Each objUdf In arrFascnUdfs
            If objUdf.m_lngUdf <= 0 Then
                strError = "Invalid UDF number found for FASCN udf with type: '" & objUdf.FieldName & "'; number must be > 0"
                ValidFascnUdfsFound = False
                Exit Function
            End If
        Next

        ValidFascnUdfsFound = True

    End Function

    ''' <summary>
    ''' Same rule for the single UUID UDF: it must exist and its m_lngUdf must be greater than zero;
    ''' strError is reset to "" on entry.
    ''' </summary>
    Private Function ValidUuidUdfFound(objUuidUdf As CConfig.CUuidUDF, ByRef strError As String) As Boolean

        strError = ""

        If objUuidUdf Is Nothing Then
            strError = "UUID udf is null"
            ValidUuidUdfFound = False
            Exit Function
        End If

        If objUuidUdf.m_lngUdf <= 0 Then
            strError = "Invalid UDF number found for UUID udf; number must be > 0"
            ValidUuidUdfFound = False
            Exit Function
        End If

        ValidUuidUdfFound = True

    End Function

    ''' <summary>
    ''' The Object parameter fits a parameterized thread start. Item 1 of the Collection is the
    ''' transaction data, item 2 a Thread and item 3 an array of message numbers allowed to be
    ''' forwarded. The received XML string is forwarded unchanged only when its messageNumber is in
    ''' that array; every outcome is written to the log.
    ''' </summary>
    Private Sub SendNORNETROListenerTransaction(objCollection As Object)

        Dim sbInfo As New StringBuilder
        Dim objNornetroTransactionData As CListener.CNornetroTransactionData
        Dim objThread As Thread
        Dim objXmlDoc As System.Xml.XmlDocument
        Dim ndRoot As System.Xml.XmlNode
        Dim lngMessageNumber As Long
        Dim fMessageNumberFound As Boolean
        Dim arrMessageNumbers() As Long
        Dim lngIndex As Long
        Dim strError As String
        Dim strClientIp As String
        Dim intClientPort As Integer
        Dim strClientInfo As String

        sbInfo.AppendLine("Sending NORNETRO Transaction from event received at: " & Now.ToString)

        ' Incremented before any check, so every Exit Sub below pairs with a DecrementThreadCount;
        ' a new early exit without one would leave the count too high.
        IncrementThreadCount()

        ' The item order is a contract with whoever builds the Collection; swapping items fails at
        ' the conversions from Object.
        With CType(objCollection, Collection)
            objNornetroTransactionData = .Item(1)

            objThread = .Item(2)

            arrMessageNumbers = .Item(3)
        End With

        objCollection = Nothing

        strError = ""
        strClientIp = ""
        intClientPort = 0
        strClientInfo = ""

        ' strClientInfo is still "" at this point, so this error is logged with a blank client
        ' description.
        If objNornetroTransactionData Is Nothing Then
            strError = "CNornetroTransactionData instance is NULL"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        strClientIp = objNornetroTransactionData.m_strNornetroIP
        intClientPort = objNornetroTransactionData.m_intNornetroPort
        strClientInfo = "(client IP=" & strClientIp & ", port=" & intClientPort & ")"

        sbInfo.AppendLine("Client connection info is: " & strClientInfo)

        ' In VB a Nothing string compares equal to "", so a missing XML string is also caught
        ' here.
        If objNornetroTransactionData.m_strTransactionXml = "" Then
            strError = "CNornetroTransactionData transaction xml string is blank"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        'load xml data; we don't care about LCV data so validation of xml data is not required
        'but makes sure we have valid xml
        objXmlDoc = Nothing
        ' On failure the whole received string is copied into the error text, so the log shows
        ' exactly what arrived.
        If LoadXmlDoc(objNornetroTransactionData.m_strTransactionXml, objXmlDoc, False) = False Then
            strError = "Unexpected error: CNornetroTransactionData transaction xml is not valid xml; received data is '" & objNornetroTransactionData.m_strTransactionXml & "'"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        ndRoot = GetRootNode(objXmlDoc, False)
        If ndRoot Is Nothing Then
            strError = "Unexpected error: root node not found in incoming xml data"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        sbInfo.AppendLine("Received the following xml data: " & ndRoot.OuterXml & vbCrLf)

        ' On failure LoadMessageNumber has already filled strError; it is wrapped here with the
        ' function name for the log.
        If LoadMessageNumber(ndRoot, lngMessageNumber, strError) = False Then
            strError = "LoadMessageNumber failed with error: " & strError
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        'see if current message number is in thread's list of numbers configured to be forwarded
        'if thread numbers collection doesn't contain number, ignore current event
        fMessageNumberFound = False
        ' If the array is Nothing, no number can match and the transaction is ignored. Example:
        ' allowed {5, 12} with message 12 matches at index 1; message 7 is ignored.
        If arrMessageNumbers IsNot Nothing Then
            ' UBound of a zero-length array is -1, so the loop does not run and the message is
            ' ignored.
            For lngIndex = 0 To UBound(arrMessageNumbers)
                If arrMessageNumbers(lngIndex) = lngMessageNumber Then
                    fMessageNumberFound = True
                    Exit For
                End If
            Next
        End If

        ' An unlisted number is normal, not an error: it goes to the log file only, not the event
        ' log.
        If fMessageNumberFound = False Then
            sbInfo.AppendLine("Current NORNETRO Message number is '" & lngMessageNumber & "'; this number is not configured for EnrollmentListener forwarding.  This transaction is being ignored")
            WriteAllThreadInfo(sbInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        strError = ""
        ' Exceptions from forwarding become strError, so control still reaches
        ' DecrementThreadCount instead of leaving the thread with the count raised.
        Try
            m_objListener.ForwardNornetroTransaction(objNornetroTransactionData.m_strTransactionXml)

        Catch ex As Exception
            strError = "ForwardNornetroTransaction exception: " & ex.Message

        End Try

        If strError <> "" Then
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        sbInfo.AppendLine("ForwardNornetroTransaction completed successfully")
        WriteAllThreadInfo(sbInfo)
        sbInfo = Nothing
        DecrementThreadCount()
    End Sub

    ''' <summary>
    ''' Thread entry like the sub above, but the Collection carries only the data (item 1) and a
    ''' Thread (item 2). It gates on the accessGranted value instead of a message number. Denied
    ''' transactions are dropped; granted ones get messageNumber and messageDescription elements
    ''' appended to the root before forwarding.
    ''' </summary>
    Private Sub SendBraveVanTransaction(objCollection As Object)

        Dim sbInfo As New StringBuilder
        Dim objDalrivexTransactionData As CListener.CDalrivexTransactionData
        Dim objThread As Thread
        Dim objXmlDoc As System.Xml.XmlDocument
        Dim ndRoot As System.Xml.XmlNode
        Dim fAccessGranted As Boolean
        Dim strError As String
        Dim strClientIp As String
        Dim intClientPort As Integer
        Dim strClientInfo As String

        sbInfo.AppendLine("Sending DalriVex Transaction from event received at: " & Now.ToString)

        IncrementThreadCount()

        With CType(objCollection, Collection)
            objDalrivexTransactionData = .Item(1)
            objThread = .Item(2)

        End With

        objCollection = Nothing

        strError = ""
        strClientIp = ""
        intClientPort = 0
        strClientInfo = ""

        If objDalrivexTransactionData Is Nothing Then
            strError = "CDalrivexTransactionData instance is NULL"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        strClientIp = objDalrivexTransactionData.m_strDalrivexIP
        intClientPort = objDalrivexTransactionData.m_intDalrivexPort
        strClientInfo = "(client IP=" & strClientIp & ", port=" & intClientPort & ")"

        sbInfo.AppendLine("Client connection info is: " & strClientInfo)

        ' A Nothing string also matches "" here, so absent XML is reported as blank.
        If objDalrivexTransactionData.m_strTransactionXml = "" Then
            strError = "CDalrivexTransactionData transaction xml string is blank"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        'load xml data; we don't care about LCV data so validation of xml data is not required
        'but makes sure we have valid xml
        objXmlDoc = Nothing
        If LoadXmlDoc(objDalrivexTransactionData.m_strTransactionXml, objXmlDoc, False) = False Then
            strError = "Unexpected error: CDalrivexTransactionData transaction xml is not valid xml; received data is '" & objDalrivexTransactionData.m_strTransactionXml & "'"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        ndRoot = GetRootNode(objXmlDoc, False)
        If ndRoot Is Nothing Then
            strError = "Unexpected error: root node not found in incoming xml data"
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        sbInfo.AppendLine("Received the following xml data: " & ndRoot.OuterXml & vbCrLf)

        ' LoadAccessGranted leaves fAccessGranted False on any failure, but the failure path exits
        ' here before that value is read.
        If LoadAccessGranted(ndRoot, fAccessGranted, strError) = False Then
            strError = "LoadAccessGranted failed with error: " & strError
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        ' A denial is logged as information only, with no event log entry, the same as an unlisted
        ' number above.
        If fAccessGranted = False Then
            sbInfo.AppendLine("Current DalriVex transaction is ACCESS DENIED. This transaction is being ignored")
            WriteAllThreadInfo(sbInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If


        'add DalriVex Message Number/s to outgoing event - we need this to let the
        'enrollment station known if the transaction was authorized. 

        Dim strAccessAllowedMessageNumber As String
        Dim strAccessDeniedMessageNumber As String
        Dim messageNumber As String
        Dim messageDescription As String

        ' The numbers are text placed in the appended element: "100" goes with "Access Granted"
        ' and "101" with "Access Denied".
        strAccessAllowedMessageNumber = "100"
        strAccessDeniedMessageNumber = "101"

        If fAccessGranted = True Then
            messageNumber = strAccessAllowedMessageNumber
            messageDescription = "Access Granted"
        Else
            messageNumber = strAccessDeniedMessageNumber
            messageDescription = "Access Denied"
        End If

        ' AppendChild adds the element as the root's last child and does not replace one that
        ' already exists, so input that already has messageNumber ends up with two.
        Dim ndDalriVexMsgNum As System.Xml.XmlNode = objXmlDoc.CreateElement("messageNumber")
        ndDalriVexMsgNum.InnerText = messageNumber
        ndRoot.AppendChild(ndDalriVexMsgNum)
        sbInfo.AppendLine("messageNumber=" & ndDalriVexMsgNum.InnerText & " was added to xml data to be forwarded!")

        ' The variable is reused for the second element; the first element stays in the tree
        ' because it was already appended to ndRoot.
        ndDalriVexMsgNum = objXmlDoc.CreateElement("messageDescription")
        ndDalriVexMsgNum.InnerText = messageDescription
        ndRoot.AppendChild(ndDalriVexMsgNum)
        sbInfo.AppendLine("messageDescription=" & ndDalriVexMsgNum.InnerText & " was added to xml data to be forwarded!")


        strError = ""
        Try
            ' Forwards the edited root, unlike the NORNETRO path, so the added messageNumber and
            ' messageDescription travel with it.
            m_objListener.ForwardDalriVexTransaction(ndRoot.OuterXml)

        Catch ex As Exception
            strError = "ForwardDalriVexTransaction exception: " & ex.Message

        End Try

        If strError <> "" Then
            WriteThreadError(sbInfo, strError, strClientInfo)
            sbInfo = Nothing
            DecrementThreadCount()
            Exit Sub
        End If

        sbInfo.AppendLine("ForwardDalriVexTransaction completed successfully")
        WriteAllThreadInfo(sbInfo)
        sbInfo = Nothing
        DecrementThreadCount()
    End Sub

    ''' <summary>
    ''' Reads a messageNumber element that must be a direct child of ndRoot, since SelectSingleNode
    ''' with a bare name searches only the children. Example:
    ''' &lt;tx&gt;&lt;messageNumber&gt;12&lt;/messageNumber&gt;&lt;/tx&gt; gives 12. The text must
    ''' be accepted by GetLong.
    ''' </summary>
    Private Function LoadMessageNumber(ndRoot As XmlNode, ByRef lngMessageNumber As Long, ByRef strError As String) As Boolean

        Dim ndMessageNumber As XmlNode

        strError = ""
        ' Preset to -1 so a failed read leaves a known value rather than the caller's old one.
        lngMessageNumber = -1

        If ndRoot Is Nothing Then
            strError = "xml data not found"
            LoadMessageNumber = False
            Exit Function
        End If

        ndMessageNumber = ndRoot.SelectSingleNode("messageNumber")
        If ndMessageNumber Is Nothing Then
            strError = "'messageNumber' not found in xml data"
            LoadMessageNumber = False
            Exit Function
        End If

        If GetLong(ndMessageNumber.InnerText, lngMessageNumber) = False Then
            strError = "Unrecognized NORNETRO Message Number value '" & ndMessageNumber.InnerText & "'"
            LoadMessageNumber = False
            Exit Function
        End If

        LoadMessageNumber = True
    End Function

    ''' <summary>
    ''' Reads a direct-child accessGranted element and parses its text with GetBool. A missing node,
    ''' missing element or unparsable text returns False with fAccessGranted left False.
    ''' </summary>
    Private Function LoadAccessGranted(ndRoot As XmlNode, ByRef fAccessGranted As Boolean, ByRef strError As String) As Boolean

        Dim ndNode As XmlNode

        strError = ""
        fAccessGranted = False

        If ndRoot Is Nothing Then
            strError = "xml data not found"
            LoadAccessGranted = False
            Exit Function
        End If

        ndNode = ndRoot.SelectSingleNode("accessGranted")
        If ndNode Is Nothing Then
            strError = "'accessGranted' not found in xml data"
            LoadAccessGranted = False
            Exit Function
        End If

        If GetBool(ndNode.InnerText, fAccessGranted) = False Then
            strError = "Unrecognized accessGranted value '" & ndNode.InnerText & "'"
            LoadAccessGranted = False
            Exit Function
        End If

        LoadAccessGranted = True
    End Function

    ''' <summary>
    ''' Builds new CFascnUDF objects from the table's values, so the new thread holds its own
    ''' instances rather than the ones stored in the table. The order follows Hashtable key
    ''' enumeration, which is not specified. A Nothing or empty table returns Nothing, which
    ''' ValidFascnUdfsFound then rejects.
    ''' </summary>
    Private Function GetFascnUdfsForNewThread(htOrigUdfs As Hashtable) As CConfig.CFascnUDF()
        Dim objOrigUdf As CConfig.CFascnUDF
        Dim objNewUdf As CConfig.CFascnUDF
        Dim arrNewUdfs() As CConfig.CFascnUDF = Nothing
        Dim lngIndex As Long
        Dim objKey As Object

        If htOrigUdfs IsNot Nothing Then
            If htOrigUdfs.Count > 0 Then
                ' Sized to the table's Count and filled in key order; lngIndex runs from 0 to
                ' Count - 1.
                ReDim arrNewUdfs(htOrigUdfs.Count - 1)
                lngIndex = 0
                For Each objKey In htOrigUdfs.Keys
                    objOrigUdf = CType(htOrigUdfs(objKey), CConfig.CFascnUDF)
                    ' Only m_eField and m_lngUdf are carried over into the new instance.
                    objNewUdf = New CConfig.CFascnUDF(objOrigUdf.m_eField, objOrigUdf.m_lngUdf)
                    arrNewUdfs(lngIndex) = objNewUdf
                    lngIndex = lngIndex + 1
                    objNewUdf = Nothing
                Next
            End If

        End If

        GetFascnUdfsForNewThread = arrNewUdfs
    End Function

    ''' <summary>
    ''' Makes a new CUuidUDF holding only m_lngUdf. Nothing in gives Nothing out, which
    ''' ValidUuidUdfFound reports as "UUID udf is null".
    ''' </summary>
    Private Function GetUuidUdfForNewThread(objOrigUdf As CConfig.CUuidUDF) As CConfig.CUuidUDF
        Dim objNewUdf As CConfig.CUuidUDF = Nothing

        If objOrigUdf IsNot Nothing Then
            objNewUdf = New CConfig.CUuidUDF(objOrigUdf.m_lngUdf)
        End If

        GetUuidUdfForNewThread = objNewUdf
    End Function

    ''' <summary>
    ''' The event log gets only the one-line error. The log file gets the accumulated sbInfo first
    ''' and then the same error line, so the file shows the steps that led to the failure.
    ''' </summary>
    Private Sub WriteThreadError(sbInfo As StringBuilder, strError As String, strClientInfo As String)
        WriteToEventLog("ERROR for client " & strClientInfo & "; " & strError, EventLogEntryType.Error)
        ' Skipped when nothing was gathered, so no empty entry is written to the log file.
        If sbInfo.ToString <> "" Then
            WriteToLog(sbInfo.ToString, True)
        End If
        WriteToLog("ERROR for client " & strClientInfo & "; " & strError & vbCrLf, True)
    End Sub

    ''' <summary>
    ''' Writes the gathered lines to the log file as one entry; used for successful and ignored
    ''' transactions.
    ''' </summary>
    Private Sub WriteAllThreadInfo(sbInfo As StringBuilder)
        WriteToLog(sbInfo.ToString, True)
    End Sub

    ''' <summary>
    ''' Does the same local logging as WriteThreadError, then records a registration-failed event
    ''' with the client id as text. If recording the event fails, that is only written to the log
    ''' file, so a logging failure never stops the caller.
    ''' </summary>
    Private Sub WriteEnrollmentThreadAndVelocityEventError(sbInfo As StringBuilder, strError As String, intVelocityClientId As Integer, strClientInfo As String, objDb As CDb)
        'write to event log, local info (if any) and error message
        WriteToEventLog("ERROR for client " & strClientInfo & "; " & strError, EventLogEntryType.Error)
        If sbInfo.ToString <> "" Then
            WriteToLog(sbInfo.ToString, True)
        End If
        WriteToLog("ERROR for client " & strClientInfo & "; " & strError & vbCrLf, True)

        'log event to velocity
        Dim strTemp, strTemp2 As String
        strTemp = ""
        strTemp2 = ""
        ' The first argument is the fixed source text "EnrollmentListener"; CStr turns the numeric
        ' client id into the string the event constructor takes.
        Dim objEvent = New CertSdk.CUIEnrollmentEvent.CRegistrationFailedEvent("EnrollmentListener", CStr(intVelocityClientId), strError)
        If LogEnrollmentErrorToVelocity(objDb, objEvent, strTemp) = False Then
            strTemp = "LogEnrollmentErrorToVelocity failed for client " & strClientInfo & "; " & strTemp
            WriteToLog(strTemp & vbCrLf, True)
        End If
    End Sub

    ''' <summary>
    ''' Same as the enrollment variant but records an update-certs-failed event, passed straight to
    ''' LogEnrollmentEventToVelocity as its base event type.
    ''' </summary>
    Private Sub WriteUpdateCertsAndVelocityEventError(sbInfo As StringBuilder, strError As String, intVelocityClientId As Integer, strClientInfo As String, objDb As CDb)
        'write to event log, local info (if any) and error message
        WriteToEventLog("ERROR for client " & strClientInfo & "; " & strError, EventLogEntryType.Error)
        If sbInfo.ToString <> "" Then
            WriteToLog(sbInfo.ToString, True)
        End If
        WriteToLog("ERROR for client " & strClientInfo & "; " & strError & vbCrLf, True)

        'log event to velocity
        Dim strTemp, strTemp2 As String
        strTemp = ""
        strTemp2 = ""
        Dim objEvent = New CertSdk.CUIEnrollmentEvent.CUpdateCertsFailedEvent("EnrollmentListener", CStr(intVelocityClientId), strError)
        If LogEnrollmentEventToVelocity(objDb, objEvent, strTemp) = False Then
            strTemp = "LogEnrollmentEventToVelocity failed for client " & strClientInfo & "; " & strTemp
            WriteToLog(strTemp & vbCrLf, True)
        End If
    End Sub

    ''' <summary>
    ''' Typed wrapper: accepts only a registration-failed event and delegates to the general
    ''' enrollment logger.
    ''' </summary>
    Private Function LogEnrollmentErrorToVelocity(objDb As CDb, objEvent As CertSdk.CUIEnrollmentEvent.CRegistrationFailedEvent, ByRef strError As String) As Boolean
        LogEnrollmentErrorToVelocity = LogEnrollmentEventToVelocity(objDb, objEvent, strError)
    End Function

    ''' <summary>
    ''' Fails with "Velocity data not found" when objDb is Nothing. Otherwise it passes the server,
    ''' database and app-role password held in objDb to CUIEnrollmentEvent.LogEvent, and puts a
    ''' "LogEvent failed" prefix on that call's error text.
    ''' </summary>
    Private Function LogEnrollmentEventToVelocity(objDb As CDb, objEvent As CertSdk.CUIEnrollmentEvent, ByRef strError As String) As Boolean
        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            LogEnrollmentEventToVelocity = False
            Exit Function
        End If

        If CertSdk.CUIEnrollmentEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError) = False Then
            strError = "LogEvent failed with error: " & strError
            LogEnrollmentEventToVelocity = False
            Exit Function
        End If

        LogEnrollmentEventToVelocity = True
    End Function


    ''' <summary>
    ''' Same pattern for certificate-check events, delegating to CCertCheckEvent.LogEvent with the
    ''' connection values held in objDb.
    ''' </summary>
    Private Function LogCertCheckEventToVelocity(objDb As CDb, objEvent As CCertCheckEvent, ByRef strError As String) As Boolean
        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            LogCertCheckEventToVelocity = False
            Exit Function
        End If

        If CertSdk.CCertCheckEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError) = False Then
            strError = "LogEvent failed with error: " & strError
            LogCertCheckEventToVelocity = False
            Exit Function
        End If

        LogCertCheckEventToVelocity = True
    End Function

    ''' <summary>
    ''' Same pattern for certificate checks made by XML command, using
    ''' CCertCheckByXmlEvent.LogEvent.
    ''' </summary>
    Private Function LogXmlCommandCertCheckEventToVelocity(objDb As CDb, objEvent As CCertCheckByXmlEvent, ByRef strError As String) As Boolean
        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            LogXmlCommandCertCheckEventToVelocity = False
            Exit Function
        End If

        If CertSdk.CCertCheckByXmlEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError) = False Then
            strError = "LogEvent failed with error: " & strError
            LogXmlCommandCertCheckEventToVelocity = False
            Exit Function
        End If

        LogXmlCommandCertCheckEventToVelocity = True
    End Function

    ''' <summary>
    ''' Typed wrappers from here on only narrow the event type and pass everything through to the
    ''' matching general logger.
    ''' </summary>
    Private Function LogCheckCertErrorToVelocity(objDb As CDb, objEvent As CertSdk.CCertCheckEvent.CCertCheckErrorEvent, ByRef strError As String) As Boolean
        LogCheckCertErrorToVelocity = LogCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogXmlCommandCheckCertErrorToVelocity(objDb As CDb, objEvent As CCertCheckByXmlEvent.CCertCheckErrorEvent, ByRef strError As String) As Boolean
        LogXmlCommandCheckCertErrorToVelocity = LogXmlCommandCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogValidCertFoundToVelocity(objDb As CDb, objEvent As CertSdk.CCertCheckEvent.CValidCertEvent, ByRef strError As String) As Boolean
        LogValidCertFoundToVelocity = LogCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogInvalidCertFailedToVelocity(objDb As CDb, objEvent As CertSdk.CCertCheckEvent.CInvalidCertEvent, ByRef strError As String) As Boolean
        LogInvalidCertFailedToVelocity = LogCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    Private Function LogXmlCommandInvalidCertFailedToVelocity(objDb As CDb, objEvent As CertSdk.CCertCheckByXmlEvent.CInvalidCertEvent, ByRef strError As String) As Boolean
        LogXmlCommandInvalidCertFailedToVelocity = LogXmlCommandCertCheckEventToVelocity(objDb, objEvent, strError)
    End Function

    ''' <summary>
    ''' Same null check and error prefix, delegating to CPamEvent.LogEvent.
    ''' </summary>
    Private Function LogPamEventToVelocity(objDb As CDb, objEvent As CertSdk.CPamEvent, ByRef strError As String) As Boolean

        strError = ""
        If objDb Is Nothing Then
            strError = "Velocity data not found"
            LogPamEventToVelocity = False
            Exit Function
        End If

        If CertSdk.CPamEvent.LogEvent(objEvent, objDb.m_strSqlServerName, objDb.m_strDbName, objDb.m_strAppRolePassword, strError) = False Then
            strError = "LogEvent failed with error: " & strError
            LogPamEventToVelocity = False
            Exit Function
        End If

        LogPamEventToVelocity = True
    End Function

    ''' <summary>
    ''' Its signature fits the AppDomain UnhandledException event; it only writes the exception text
    ''' to the event log and does not stop the process.
    ''' </summary>
    Private Sub CatchUnhandledDomainException(Sender As Object, e As System.UnhandledExceptionEventArgs)
        WriteToEventLog("Unhandled Domain Exception:" & vbCrLf & e.ExceptionObject.ToString, EventLogEntryType.Error)
    End Sub


End Class
